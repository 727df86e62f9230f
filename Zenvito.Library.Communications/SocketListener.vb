' Listens for TCP connections on a configured port and wraps each accepted socket in a connected
' Device. StartServer creates and starts the TcpListener and posts one asynchronous accept.
' AcceptConnections completes that accept, builds the Device, hands it to the optional callback
' and posts the next accept, so accepting continues as a chain of callbacks. StopServer ends the
' chain by setting _stopServer before stopping the listener. _tcpServer doubles as the running
' flag, so StartServer does nothing while a listener exists.
Imports System.Net
Imports System.Net.Sockets
Imports Zenvito.Library.Common
Imports Zenvito.Library.Common.ApplicationPaths
Imports Zenvito.Library.Common.ApplicationLog

Public Class SocketListener

#Region " Class Variable Declarations "
    ''' <summary>
    ''' Stays Nothing unless a constructor received non-null parameters with a nonzero port.
    ''' </summary>
    Private _connectionInfo As SocketListenerParameters
    Private _socketDeviceParameters As SocketDeviceParameters
    ''' <summary>
    ''' Any makes the listener accept connections on every local interface.
    ''' </summary>
    Private IPAddress As System.Net.IPAddress = System.Net.IPAddress.Any
    Private _tcpServer As System.Net.Sockets.TcpListener = Nothing
    Private _socketListenerArray As ArrayList = Nothing
    Private _stopPurging As Boolean = False
    Private _stopServer As Boolean = False
    Private _acceptIncoming As AcceptIncomingSocket 'AcceptSocket
    ''' <summary>
    ''' Receives each newly connected Device; AcceptConnections discards the Integer it returns.
    ''' </summary>
    Public Delegate Function AcceptIncomingSocket(ByRef socketListener As Device) As Integer
#End Region

    '================================================================================
    ' Method: New
    '================================================================================
    '
    '================================================================================
    Sub New(ByVal connectionInfo As SocketListenerParameters)
        ' With Nothing or port 0 the fields stay unset, so a later StartServer throws reading
        ' PortNumber and only logs the exception.
        If Not connectionInfo Is Nothing AndAlso Not connectionInfo.PortNumber = 0 Then
            _connectionInfo = connectionInfo
        End If
    End Sub

    Sub New(ByVal connectionInfo As SocketListenerParameters, ByVal acceptConnection As AcceptIncomingSocket)
        ' The callback is kept only when the parameters pass the same check, so rejected
        ' parameters also drop the callback.
        If Not connectionInfo Is Nothing AndAlso Not connectionInfo.PortNumber = 0 Then
            _connectionInfo = connectionInfo
            _acceptIncoming = acceptConnection
        End If
    End Sub
    '--------------------------------------------------------------------------------
    ' End Method: New
    '--------------------------------------------------------------------------------

    '================================================================================
    ' Method: StartServer
    '================================================================================
    Public Sub StartServer()
        Try
            ' Prevents a second listener on the same port while one is already running.
            If _tcpServer Is Nothing = True Then
                _socketListenerArray = New ArrayList
                _tcpServer = New TcpListener(IPAddress, _connectionInfo.PortNumber)
                ' Reset so that accepting works again after an earlier StopServer.
                _stopServer = False
                _tcpServer.Start()
                ' Returns as soon as the first accept is posted; connections are then handled on
                ' thread-pool callback threads.
                ServerStartThread()
            End If
        Catch ex As Exception
            ApplicationLog.Log(LogFileSeverity._error, "Exception Occurred in SocketListener.StartServer." & ex.Message, 0, Nothing, -1)
        End Try
    End Sub
    '--------------------------------------------------------------------------------
    ' End Method: StartServer
    '--------------------------------------------------------------------------------

    '================================================================================
    ' Method: StopServer
    '================================================================================
    Public Sub StopServer()
        Try
            If _tcpServer Is Nothing = False Then
                ' Set before Stop because stopping completes the pending accept; AcceptConnections
                ' then sees the flag and neither ends that accept nor posts another.
                _stopServer = True
                _tcpServer.Stop()
                _stopPurging = True
                ' Clearing the listener lets a later StartServer create a new one.
                _tcpServer = Nothing
            End If
        Catch ex As Exception
            ApplicationLog.Log(LogFileSeverity._error, "Exception Occurred in SocketListener.StopServer." & ex.Message, 0, Nothing, -1)
        End Try
    End Sub
    '--------------------------------------------------------------------------------
    ' End Method: StopServer
    '--------------------------------------------------------------------------------

    Private Sub ServerStartThread()
        ListenForClient()
    End Sub

    Private Sub ListenForClient()
        Try
            Dim obj As Object = Nothing
            ' The state object is Nothing because AcceptConnections reads only the listener field.
            _tcpServer.BeginAcceptSocket(AddressOf AcceptConnections, obj)
        Catch ex As Exception
            ApplicationLog.Log(LogFileSeverity._error, "Exception Occurred in SocketListener.ListenForClient." & ex.Message, 0, Nothing, -1)
        End Try
    End Sub

    Private Sub AcceptConnections(ByVal result As System.IAsyncResult)
        Dim socket As Socket = Nothing
        ' Once StopServer has run, this callback returns without reposting, which ends the accept
        ' chain.
        If _stopServer = False Then
            Try
                socket = _tcpServer.EndAcceptSocket(result)
                ' Close will wait up to one second for unsent data before the connection is reset.
                socket.LingerState = New LingerOption(True, 1)
                ' This single field is rebuilt for every connection; calls do not overlap because
                ' the next accept is posted only after this one finishes.
                _socketDeviceParameters = New SocketDeviceParameters
                _socketDeviceParameters.Socket = socket
                _socketDeviceParameters.ListenerDevice = True
                ' CleanPacket is passed to the Device as its packet callback.
                Dim dev As New Device(_socketDeviceParameters, AddressOf CleanPacket)
                dev.Configure()
                dev.Connect()
                If _acceptIncoming Is Nothing = False Then
                    _acceptIncoming.Invoke(dev)
                End If
            Catch ex As Exception
                ApplicationLog.Log(LogFileSeverity._error, "Exception Occurred in SocketListener.AcceptConnections" & ex.Message, 0, Nothing, -1)
                ' The socket exists only if EndAcceptSocket succeeded; closing it keeps a failed
                ' setup from leaving the connection open.
                If socket Is Nothing = False Then
                    socket.Close()
                End If
            End Try
            ' The next accept is posted whether or not the steps above succeeded.
            ListenForClient()
        End If
    End Sub

    Public Sub AcceptClient(ByVal result As System.IAsyncResult)

    End Sub

    Private Function CleanPacket(ByVal inPacket As String, ByRef outPacket As String) As Integer
        Return 0
    End Function

End Class
