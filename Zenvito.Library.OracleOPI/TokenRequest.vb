' Holds the fields of a token request as string properties plus a list of CardInfo items, shaped
' for XML serialization; OracleUtils.GetPanTransactionTypeId reads its TransType to choose between
' the bulk token and bulk PAN types.
Imports System.Xml.Serialization

Public Class TokenRequest
    'Maps to client OPI request

    Private _sequenceNo As String = ""
    Private _transType As String = ""
    Private _transDateTime As String = ""
    Private _siteId As String = ""
    Private _industryCode As String = ""
    Private _proxyInfo As String = ""
    Private _posInfo As String = ""

    ''' <summary>
    ''' The string fields start empty, but this list starts as Nothing and stays so until a caller
    ''' or the deserializer sets it, so readers must check for Nothing.
    ''' </summary>
    Private _cardInfoList As List(Of CardInfo)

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

    Public Property TransDateTime() As String
        Get
            Return _transDateTime
        End Get
        Set(ByVal value As String)
            _transDateTime = value
        End Set
    End Property

    Public Property SiteId() As String
        Get
            Return _siteId
        End Get
        Set(ByVal value As String)
            _siteId = value
        End Set
    End Property

    Public Property IndustryCode() As String
        Get
            Return _industryCode
        End Get
        Set(ByVal value As String)
            _industryCode = value
        End Set
    End Property

    Public Property ProxyInfo() As String
        Get
            Return _proxyInfo
        End Get
        Set(ByVal value As String)
            _proxyInfo = value
        End Set
    End Property

    Public Property POSInfo() As String
        Get
            Return _posInfo
        End Get
        Set(ByVal value As String)
            _posInfo = value
        End Set
    End Property

    ''' <summary>
    ''' XmlElement makes each list item serialize as a repeated CardInfo element directly inside the
    ''' request, with no wrapping list element.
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
End Class
