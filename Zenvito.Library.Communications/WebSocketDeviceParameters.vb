' Holds the settings for a WebSocket connection: remote host and port, a ws or wss choice, a
' client socket object and two flags. ToString turns these settings into a connection description,
' and it is the only member with logic; every property simply reads or writes its backing field.
Option Explicit On
Option Strict On
Option Infer On

Public Class WebSocketDeviceParameters
    Inherits DeviceParameters

    Private _remoteIpAddress As String = ""
    Private _remotePortNumber As Integer = 0
    Private _blockedSocket As Boolean = False
    ''' <summary>
    ''' The client socket is only stored and returned here; nothing in this class opens or disposes
    ''' it.
    ''' </summary>
    Private _socket As System.Net.WebSockets.ClientWebSocket
    Private _listenerDevice As Boolean = False
    Private _encrypted As Boolean = False

#Region "Constructors"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Public Methods"

    Public Overrides Function ToString() As String

        Dim hostEntry As System.Net.IPHostEntry
        Dim hostIpAddress As String = ""
        Dim ipAddress As System.Net.IPAddress = Nothing
        Dim connectionString As New System.Text.StringBuilder("")

        If _encrypted Then
            connectionString.Append("wss://")
        Else
            connectionString.Append("ws://")
        End If

        If Not String.IsNullOrEmpty(_remoteIpAddress) Then

            ' Any exception inside this block is caught and ignored, which leaves only the scheme
            ' in the result.
            Try

                ' An address that parses as an IP literal is written as given, with no DNS lookup.
                ' For example, port 8080 gives a space, then the literal followed by ":8080"
                ' inside square brackets.
                If System.Net.IPAddress.TryParse(_remoteIpAddress, ipAddress) Then
                    connectionString.Append(String.Format(" [{0}:{1}]", _remoteIpAddress, _remotePortNumber))
                Else

                    ' Host names are resolved through DNS, which can block, and which can throw
                    ' when the name does not resolve.
                    hostEntry = System.Net.Dns.GetHostEntry(_remoteIpAddress)

                    If hostEntry IsNot Nothing Then
                        ' With one resolved address, that address is used, and with several, the
                        ' last one in the list is used. With none, hostIpAddress stays empty, so
                        ' the brackets hold only ":" and the port.
                        If hostEntry.AddressList.Length = 1 Then
                            hostIpAddress = hostEntry.AddressList(0).ToString()
                        ElseIf hostEntry.AddressList.Length > 1 Then
                            hostIpAddress = hostEntry.AddressList(hostEntry.AddressList.Length - 1).ToString()
                        End If

                        connectionString.Append(String.Format(" [{0}:{1}]", hostIpAddress, _remotePortNumber))
                    End If
                End If

            Catch ex As Exception
            End Try

        End If

        Return connectionString.ToString()

    End Function

#End Region

#Region "Properties"

    Public Property RemoteIpAddress() As String
        Get
            Return _remoteIpAddress
        End Get
        Set(ByVal value As String)
            _remoteIpAddress = value
        End Set
    End Property

    Public Property RemotePortNumber() As Integer
        Get
            Return _remotePortNumber
        End Get
        Set(ByVal value As Integer)
            _remotePortNumber = value
        End Set
    End Property

    Public Property BlockedSocket() As Boolean
        Get
            Return _blockedSocket
        End Get
        Set(ByVal value As Boolean)
            _blockedSocket = value
        End Set
    End Property

    Public Property Socket() As System.Net.WebSockets.ClientWebSocket
        Get
            Return _socket
        End Get
        Set(ByVal value As System.Net.WebSockets.ClientWebSocket)
            _socket = value
        End Set
    End Property

    Public Property ListenerDevice() As Boolean
        Get
            Return _listenerDevice
        End Get
        Set(ByVal value As Boolean)
            _listenerDevice = value
        End Set
    End Property

    Public Property Encrypted() As Boolean
        Get
            Return _encrypted
        End Get
        Set(value As Boolean)
            _encrypted = value
        End Set
    End Property

#End Region

End Class
