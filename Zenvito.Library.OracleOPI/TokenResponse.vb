' Holds a token response: its sequence number, type, response code and text, plus the CardInfo
' items added one at a time through AddToCardInfo while the result is built.
Imports System.Xml.Serialization

Public Class TokenResponse
    Private _sequenceNo As String = ""
    Private _transType As String = ""
    Private _respCode As String = ""
    Private _respText As String = ""

    ''' <summary>
    ''' Created empty so AddToCardInfo works at once; replacing the list with Nothing through the
    ''' setter would make AddToCardInfo throw.
    ''' </summary>
    Private _cardInfoList As New List(Of CardInfo)

    Public Property SequenceNo() As String
        Get
            Return _sequenceNo
        End Get
        Set(ByVal value As String)
            _sequenceNo = value
        End Set
    End Property

    Public Property TransType() As String
        Get
            Return _transType
        End Get
        Set(ByVal value As String)
            _transType = value
        End Set
    End Property

    Public Property RespCode() As String
        Get
            Return _respCode
        End Get
        Set(ByVal value As String)
            _respCode = value
        End Set
    End Property

    Public Property RespText() As String
        Get
            Return _respText
        End Get
        Set(ByVal value As String)
            _respText = value
        End Set
    End Property

    ''' <summary>
    ''' Serialized as repeated CardInfo elements without a wrapper, the same layout TokenRequest
    ''' uses.
    ''' </summary>
    <XmlElement("CardInfo")>
    Public Property CardInfoList() As List(Of CardInfo)
        Get
            Return _cardInfoList
        End Get
        Set(ByVal value As List(Of CardInfo))
            _cardInfoList = value
        End Set
    End Property

    Public Sub AddToCardInfo(ByVal cardInfo As CardInfo)
        _cardInfoList.Add(cardInfo)
    End Sub
End Class
