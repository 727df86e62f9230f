' Settings holder for devices, with fixed starting values: three connection, send and read
' attempts, a connect timeout of 1000, a read timeout of 300, a write timeout of 1000, and
' connection-break checking switched on. Each value is exposed through a read-write property.
Imports Zenvito.Library.Common

Public Class DeviceParameters
#Region "Methods"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Variables and constants"
    ''' <summary>
    ''' The field initialisers repeat the numbers in the Default constants below, so a new instance
    ''' starts at those defaults.
    ''' </summary>
    Private _connectionAttempts As Integer = 3
    Private _connectTimeout As Integer = 1000

    Private _sendAttempts As Integer = 3

    Private _readAttempts As Integer = 3
    Private _maxReadTimeout As Integer = 300
    Private _maxWriteTimeout As Integer = 1000

    Private _checkForConnectionBreak As Boolean = True

    Private Const DefaultConnectionAttempts As Integer = 3
    Private Const DefaultConnectionTimeout As Integer = 1000
    Private Const DefaultReadTimeout As Integer = 300
    Private Const DefaultWriteTimeout As Integer = 1000
    Private Const DefaultSendAttempts As Integer = 3
    Private Const DefaultReadAttempts As Integer = 3
#End Region

#Region "Properties"
    ''' <summary>
    ''' Setters store any value as given, with no range check, so zero or negative counts and
    ''' timeouts pass through unchanged to whatever code reads them.
    ''' </summary>
    Public Property ConnectionAttempts() As Integer
        Get
            Return _connectionAttempts
        End Get
        Set(ByVal value As Integer)
            _connectionAttempts = value
        End Set
    End Property

    Public Property ConnectTimeout() As Integer
        Get
            Return _connectTimeout
        End Get
        Set(ByVal value As Integer)
            _connectTimeout = value
        End Set
    End Property

    Public Property SendAttempts() As Integer
        Get
            Return _sendAttempts
        End Get
        Set(ByVal value As Integer)
            _sendAttempts = value
        End Set
    End Property

    Public Property ReadAttempts() As Integer
        Get
            Return _readAttempts
        End Get
        Set(ByVal value As Integer)
            _readAttempts = value
        End Set
    End Property

    Public Property MaxReadTimeout() As Integer
        Get
            Return _maxReadTimeout
        End Get
        Set(ByVal value As Integer)
            _maxReadTimeout = value
        End Set
    End Property

    Public Property CheckForConnectionBreak() As Boolean
        Get
            Return _checkForConnectionBreak
        End Get
        Set(ByVal value As Boolean)
            _checkForConnectionBreak = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other properties, this one is Overridable, so a derived parameter class can
    ''' replace how the write timeout is stored or returned.
    ''' </summary>
    Overridable Property MaxWriteTimeout() As Integer
        Get
            Return _maxWriteTimeout
        End Get
        Set(ByVal value As Integer)
            _maxWriteTimeout = value
        End Set
    End Property
#End Region
End Class
