''' <summary>
''' Holds card and connection settings as plain property bags with no validation or transformation;
''' each setter stores exactly the value it receives. CardInfo carries five string values for one
''' card, each reading as an empty string until set. OracleOPIParameters carries log file, prefix
''' and client-certificate settings.
''' </summary>
Public Class CardInfo
    Public Sub New()

    End Sub
    Private _record As String = ""

    Property Record() As String
        Get
            Return _record
        End Get
        Set(ByVal Value As String)
            _record = Value
        End Set
    End Property

    Private _transToken As String = ""

    Property TransToken() As String
        Get
            Return _transToken
        End Get
        Set(ByVal Value As String)
            _transToken = Value
        End Set
    End Property

    Private _issuerId As String = ""

    Property IssuerId() As String
        Get
            Return _issuerId
        End Get
        Set(ByVal Value As String)
            _issuerId = Value
        End Set
    End Property

    Private _pan As String = ""

    ''' <summary>
    ''' The card number is kept as a plain string exactly as assigned; no masking or format check
    ''' happens here.
    ''' </summary>
    Property PAN() As String
        Get
            Return _pan
        End Get
        Set(ByVal Value As String)
            _pan = Value
        End Set
    End Property

    Private _expiryDate As String = ""

    ''' <summary>
    ''' Stored as raw text with no date parsing, so its format is whatever the caller supplies.
    ''' </summary>
    Property ExpiryDate() As String
        Get
            Return _expiryDate
        End Get
        Set(ByVal Value As String)
            _expiryDate = Value
        End Set
    End Property
End Class
Public Class OracleOPIParameters
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Has no initializer, so LogFile returns Nothing until assigned, unlike the empty-string
    ''' defaults in CardInfo; Prefix behaves the same way.
    ''' </summary>
    Private _logfile As String
    Private _prefix As String
    Private _PortNumber As Integer = 0
    Private _certificateFile As String = ""

    Private _certificateName As String = ""

    Private _rootCertificateFile As String = ""
    Private _rootCertificateName As String = ""

    ''' <summary>
    ''' Defaults to False, so client certificates stay off unless ClientCertificateEnabled is set.
    ''' </summary>
    Private _clientCertificateEnabled As Boolean = False

    Property LogFile() As String
        Get
            Return _logfile
        End Get
        Set(ByVal Value As String)
            _logfile = Value
        End Set
    End Property

    Property Prefix() As String
        Get
            Return _prefix
        End Get
        Set(ByVal Value As String)
            _prefix = Value
        End Set
    End Property

    Property ClientCertificateEnabled() As Boolean
        Get
            Return _clientCertificateEnabled
        End Get
        Set(ByVal Value As Boolean)
            _clientCertificateEnabled = Value
        End Set
    End Property
End Class
