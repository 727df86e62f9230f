' Request message for XmlSerializer: serializing an instance yields a vspaccess root with one
' lower-case child element per property. Each property only stores and returns its private field,
' with no checks or defaults, so any value the caller leaves unset stays Nothing.
Imports System.Xml.Serialization

<XmlRoot("vspaccess")> Public Class MspTransactionRequest

    Private _Command As String
    <XmlElement("command")> Public Property Command() As String
        Get
            Return _Command
        End Get
        Set(ByVal value As String)
            _Command = value
        End Set
    End Property

    Private _Vendor As String
    <XmlElement("vendor")> Public Property Vendor() As String
        Get
            Return _Vendor
        End Get
        Set(ByVal value As String)
            _Vendor = value
        End Set
    End Property

    Private _User As String
    <XmlElement("user")> Public Property User() As String
        Get
            Return _User
        End Get
        Set(ByVal value As String)
            _User = value
        End Set
    End Property

    Private _VendorTxCode As String
    <XmlElement("vendortxcode")> Public Property VendorTxCode() As String
        Get
            Return _VendorTxCode
        End Get
        Set(ByVal value As String)
            _VendorTxCode = value
        End Set
    End Property

    Private _VpsTxId As String
    ''' <summary>
    ''' Unset identifiers stay Nothing, and XmlSerializer writes no element for a Nothing string, so
    ''' the caller decides which identifiers the message carries.
    ''' </summary>
    <XmlElement("vpstxid")> Public Property VpsTxId() As String
        Get
            Return _VpsTxId
        End Get
        Set(ByVal value As String)
            _VpsTxId = value
        End Set
    End Property

    Private _Signature As String
    <XmlElement("signature")> Public Property Signature() As String
        Get
            Return _Signature
        End Get
        Set(ByVal value As String)
            _Signature = value
        End Set
    End Property

End Class
