Imports System.Xml.Serialization

''' <summary>
''' The reporting service's reply to getRelatedTransactions, read with XmlSerializer:
''' &lt;vspaccess&gt;&lt;errorcode/&gt;&lt;description/&gt;&lt;totalrows/&gt;&lt;transactions&gt;&lt;transaction&gt;...
''' </summary>
<XmlRoot("vspaccess")>
Public Class MspGetRelatedTransactions
    <XmlElement("errorcode")>
    Public Property ErrorCode As Integer = 0
    <XmlElement("description")>
    Public Property Description As String = ""
    Public Property totalrows As Integer = 0
    <XmlElement("transactions")>
    Public Property Transactions As New MspTransactions
End Class

Public Class MspTransactions
    <XmlElement("transaction")>
    Public Property mspTransaction As MspTransaction() = {}
End Class

''' <summary>One related transaction; amount is in major units, e.g. "12.50".</summary>
Public Class MspTransaction
    Public Property transactiontype As String = ""
    Public Property result As String = ""
    Public Property amount As String = ""
    Public Property vpstxid As String = ""
End Class
