Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Zenvito.Library.Common


''' <remarks>Transmission Control Protocol (TCP) IPv4 device</remarks>
Friend Class SocketDevice
    Implements IDevice


    ''' <summary>
    ''' Public members report 0 for success and 1 for failure, logging into _errorInfo instead of
    ''' throwing.
    ''' </summary>
    Private _inputBuffer As GenericQueue
    Private _connectionInfo As SocketDeviceParameters
    Private _socket As Net.Sockets.Socket
    Private _errorInfo As ErrorInfo
    ''' <summary>
    ''' Set only by a successful Connect and cleared only by Disconnect. A peer dropping the link
    ''' does not change it.
    ''' </summary>
    Private _connected As Boolean = False
    ''' <summary>
    ''' Zero means no handle was captured, and GetConnectionIdentifier then returns an empty string.
    ''' </summary>
    Private _socketNumber As Integer = 0
    Private _markedForDeletion As Boolean = False
    Private _isListenerDevice As Boolean = False


    ''' <summary>
    ''' On Nothing, both _connectionInfo and _inputBuffer stay Nothing. Every later call then logs
    ''' and fails, and InputBufferSize returns 0.
    ''' </summary>
    Public Sub New(ByVal connectionInfo As SocketDeviceParameters)
        If connectionInfo Is Nothing = True Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo)
        Else
            _connectionInfo = connectionInfo
            _inputBuffer = New GenericQueue
            _isListenerDevice = connectionInfo.ListenerDevice
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 once the socket is writable and 1 otherwise. With ConnectTimeout 3000, a
    ''' non-blocking connect is polled for up to about 3 s.
    ''' </summary>
    Private Function InternalConnect(ByVal address As IPAddress) As Integer
        Dim returnValue As Integer = 1
        Dim socketEndPoint As IPEndPoint
        Dim timeToStopAttempts As Date
        Dim connectException As SocketException
        Dim generalException As Exception
        Dim returnNow As Boolean = False


        If _connectionInfo Is Nothing = True Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Connection info object is nothing", 0, _errorInfo)
        ElseIf _socket Is Nothing = True Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Socket object is nothing", 0, _errorInfo)
        Else
            timeToStopAttempts = Date.Now.AddMilliseconds(_connectionInfo.ConnectTimeout)
            socketEndPoint = New IPEndPoint(address, _connectionInfo.RemotePortNumber)
            Try
                ' With a blocking socket a successful connection is indicated by a return from the Connect call. In this case, the socket will throw an exception if the connect attempt fails.
                _socket.Connect(socketEndPoint)
            Catch connectException
                ' Poll waits in microseconds, so each pass waits at most 0.1 ms.
                ' NotSupportedException ends the loop and skips the final check.
                ' ObjectDisposedException is only logged, and polling continues to the deadline.
                While (Date.Now <= timeToStopAttempts And returnNow = False)
                    Try
                        ' Allow a non-blocking socket a few seconds to try establishing a connection. If True is returned, this doesn't mean the connection completed successfully. It means only that the connection is closed, the connection attempt succeeded, or the connection attempt failed.
                        If _socket.Poll(100, SelectMode.SelectWrite) = True Then
                            Exit While
                        End If
                    Catch ex As SocketException
                        ' Poll() may throw a SocketException()
                    Catch ex As NotSupportedException
                        generalException = ex
                        ApplicationLog.LogException(generalException, 0, _errorInfo)
                        returnNow = True
                    Catch ex As ObjectDisposedException
                        generalException = ex
                        ApplicationLog.LogException(generalException, 0, _errorInfo)
                    End Try
                End While
            End Try


            ' This final check decides the result. A socket that is not writable, or that holds a
            ' connect error, is closed here, and Connect builds a fresh one for the next attempt.
            If returnNow = False Then
                Try
                    ' If True is returned, this doesn't mean the connection completed successfully. It means only that the connection is closed, the connection attempt succeeded, or the connection attempt failed.
                    ' A refused connection is writable too on Linux; the error set tells it apart.
                    If _socket.Poll(100, SelectMode.SelectWrite) = False OrElse _socket.Poll(0, SelectMode.SelectError) Then
                        _socket.Close()
                    Else
                        ' The raw handle value becomes the text returned by
                        ' GetConnectionIdentifier.
                        _socketNumber = TextUtils.ConvertToInt(CStr(CInt(_socket.Handle)))
                        returnValue = 0
                    End If
                Catch ex As SocketException
                    generalException = ex
                    ApplicationLog.LogException(generalException, 0, _errorInfo)
                Catch ex As NotSupportedException
                    generalException = ex
                    ApplicationLog.LogException(generalException, 0, _errorInfo)
                    returnNow = True
                Catch ex As ObjectDisposedException
                    generalException = ex
                    ApplicationLog.LogException(generalException, 0, _errorInfo)
                End Try
            End If
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Returns the byte count sent. It returns -1 after a rejected argument or an exception, and 0
    ''' after a TimeoutException.
    ''' </summary>
    Private Function InternalSend(ByVal outputData As Byte(), ByVal offset As Integer) As Integer
        ' outputData: array of bytes to send
        ' offset: location in the data buffer at which sending begins.Range from 0 to outputData.Length
        Dim bytesSent As Integer = -1
        Dim nullArgumentException As ArgumentNullException
        Dim sendSocketException As SocketException
        Dim generalException As Exception


        If outputData Is Nothing = True Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo)
        ElseIf _connectionInfo Is Nothing = True Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Connection info object is nothing", 0, _errorInfo)
        ElseIf _socket Is Nothing = True Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Socket object is nothing", 0, _errorInfo)
        ElseIf outputData.Length <= offset Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Invalid offset value. Output data length=", CStr(outputData.Length), ", offset=)", offset), 0, _errorInfo)
        Else
            ' Blocking stays True after this call, whatever mode Connect set.
            Try
                ' A blocking System.Net.Sockets.Socket will block until the requested number of bytes have been sent or a SocketException is thrown
                _socket.Blocking = True
                ' Send() will block until the complete message is sent or a SocketException is thrown
                bytesSent = _socket.Send(outputData)
            Catch nullArgumentException
                generalException = nullArgumentException
                ApplicationLog.LogException(generalException, 0, _errorInfo)
            Catch sendSocketException
                generalException = sendSocketException
                ApplicationLog.LogException(generalException, 0, _errorInfo)
            Catch sendTimeoutException As TimeoutException
                ' No data was sent
                generalException = sendTimeoutException
                ApplicationLog.LogException(generalException, 0, _errorInfo)
                bytesSent = 0
            End Try
        End If
        Return bytesSent
    End Function

    ''' <summary>
    ''' When CheckForConnectionBreak is False, this returns True without touching the socket.
    ''' Callers check _connectionInfo first, because it is read here unguarded.
    ''' </summary>
    Private Function IsSocketIntact() As Boolean
        Dim localSocketException As SocketException
        Dim localException As Exception
        Dim isConnected As Boolean = False
        Dim timeoutPeriod As Integer


        If _connectionInfo.CheckForConnectionBreak = False Then
            ' We do not care if the connection is still active
            isConnected = True
        ElseIf _socket Is Nothing = False Then
            ' Save the original timeout
            timeoutPeriod = _socket.ReceiveTimeout
            Try
                Dim buffer As Byte() = New Byte(0) {}
                _socket.ReceiveTimeout = 5
                ' The buffer is too small to read the data. Thus forcing a SocketException. According to MSDN Socket.Receive() throws the error WSAEMSGSIZE (10040) on such occations
                _socket.Receive(buffer, 0, SocketFlags.None)
                ' Socket.Connected reflects only the most recent operation, so the probe refreshes
                ' it before it is read. A closed connection leaves it True, but reads as readable
                ' with nothing to read.
                isConnected = _socket.Connected And Not (_socket.Poll(0, SelectMode.SelectRead) And _socket.Available = 0)
            Catch localSocketException
                ' 10060 is WSAETIMEDOUT: no data arrived within 5 ms, which alone does not mean
                ' the link is down. Any exception other than SocketException leaves the result
                ' False.
                If localSocketException.ErrorCode = 10060 Then
                    ' No data has arrived.Sometimes no data arrived but the stream is working fine
                    Dim data As Boolean = _socket.Connected
                    isConnected = _socket.Connected
                Else
                    isConnected = _socket.Connected
                End If
                ' Restore the original timeout
                _socket.ReceiveTimeout = timeoutPeriod
            Catch localException
                ' Ignore any other exception
            End Try
            ' Restore the original timeout
            _socket.ReceiveTimeout = timeoutPeriod
        End If
        Return isConnected
    End Function

    ''' <summary>
    ''' Takes only what Available reports at this moment, in one call with no waiting. It returns 0
    ''' when nothing is pending or the read completes. With addToInternalQueue False, the bytes are
    ''' read and discarded.
    ''' </summary>
    Private Function InternalRead(ByVal addToInternalQueue As Boolean) As Integer
        ' addToInternalQueue: assign True to keep all the data returned from the query in the internal input queue
        Dim returnValue As Integer = 1
        Dim available As Integer
        Dim inputData As Byte()
        Dim numberOfBytesRead As Integer = 0
        Dim nullArgumentException As ArgumentNullException
        Dim outOfRangeException As ArgumentOutOfRangeException
        Dim readSocketException As SocketException
        Dim disposedException As ObjectDisposedException
        Dim accessException As System.Security.SecurityException
        Dim generalException As Exception


        If _connectionInfo Is Nothing = True Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Connection info object is nothing", 0, _errorInfo)
        ElseIf _socket Is Nothing = True Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Socket object is nothing", 0, _errorInfo)
        ElseIf IsSocketIntact() = False Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Socket is not connected", 0, _errorInfo)
        Else
            If _socket.Available > 0 Then
                available = _socket.Available
                ' Sized from the Available snapshot, so 12 pending bytes give indices 0 to 11.
                ReDim inputData(available - 1)
                Try
                    ' A blocking System.Net.Sockets.Socket will block until the requested number of bytes are available
                    _socket.Blocking = True
                    ' Read the next block of data sent by the server. The requested number of bytes will be read into the socket buffer or a SocketException will be thrown
                    numberOfBytesRead = _socket.Receive(inputData, available, SocketFlags.None)
                    If numberOfBytesRead > 0 And addToInternalQueue = True Then
                        ' Trimmed to the bytes actually received, so 8 of 12 queues an 8-byte
                        ' array.
                        ReDim Preserve inputData(numberOfBytesRead - 1)
                        _inputBuffer.AddToQueue(inputData)
                    End If
                    returnValue = 0
                Catch nullArgumentException
                    generalException = nullArgumentException
                    ApplicationLog.LogException(generalException, 0, _errorInfo)
                Catch outOfRangeException
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("_socket.Available=", CStr(_socket.Available)), 0, _errorInfo)
                    generalException = outOfRangeException
                    ApplicationLog.LogException(generalException, 0, _errorInfo)
                Catch readSocketException
                    generalException = readSocketException
                    ApplicationLog.LogException(generalException, 0, _errorInfo)
                    ' The count kept is the snapshot minus what is still pending. For example, a
                    ' snapshot of 12 with 5 left queues 7 bytes.
                    If readSocketException.ErrorCode = 10060 AndAlso (_socket.Available < available And addToInternalQueue = True) Then
                        ' The data read is not expected
                        ReDim Preserve inputData(available - _socket.Available - 1)
                        _inputBuffer.AddToQueue(inputData)
                        returnValue = 0
                    End If
                Catch disposedException
                    generalException = disposedException
                    ApplicationLog.LogException(generalException, 0, _errorInfo)
                Catch accessException
                    generalException = accessException
                    ApplicationLog.LogException(generalException, 0, _errorInfo)
                End Try
            Else
                returnValue = 0
            End If
        End If
        Return returnValue
    End Function


    ''' <summary>
    ''' Only checks that settings exist. Socket options are applied in Connect.
    ''' </summary>
    Public Function Configure() As Integer Implements IDevice.Configure
        Dim returnValue As Integer = 1

        If _connectionInfo Is Nothing = True Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Connection info object is nothing", 0, _errorInfo)
        Else
            returnValue = 0
        End If
        Return returnValue
    End Function

    ''' <summary> Delete the socket input buffer </summary>
    Public Sub FlushInputBuffer(ByVal flushLogicalBufferAlso As Boolean) Implements IDevice.FlushInputBuffer
        Dim internalQueueEmpty As Boolean = False
        Dim readCounter As Integer = 0


        If _connectionInfo Is Nothing = True Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Connection info object is nothing", 0, _errorInfo)
        ElseIf _socket Is Nothing = True Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Serial port object is nothing", 0, _errorInfo)
        ElseIf _connectionInfo.ReadAttempts <= 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Read attempts value is invalid (", _connectionInfo.ReadAttempts, ")"), 0, _errorInfo)
        Else
            ' There is no pause between reads, so ReadAttempts 3 means at most three immediate
            ' reads.
            While (internalQueueEmpty = False And readCounter < _connectionInfo.ReadAttempts)
                If InternalRead(False) = 0 Then
                    If _socket.Available = 0 Then
                        internalQueueEmpty = True
                    End If
                Else
                    internalQueueEmpty = True
                End If
                readCounter += 1
            End While
        End If
    End Sub

    Public Sub FlushOutputBuffer() Implements IDevice.FlushOutputBuffer
    End Sub

    ''' <summary>
    ''' For a listener device, it adopts the accepted socket and succeeds only if that socket is
    ''' already connected. Otherwise it resolves the address and dials the last result up to
    ''' ConnectionAttempts times. Argument exceptions return 1 without logging. Exception types not
    ''' caught below reach the caller.
    ''' </summary>
    Public Function Connect() As Integer Implements IDevice.Connect
        Dim returnValue As Integer = 1
        Dim generalException As Exception
        Dim parsedAddress As IPAddress = Nothing


        If _connectionInfo Is Nothing = True Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Connection info oject is nothing", 0, _errorInfo)
        Else
            Try
                If _connectionInfo.ListenerDevice = True Then
                    If _connectionInfo.Socket Is Nothing = False Then
                        _socket = _connectionInfo.Socket
                        ' The socket should be a blocking socket
                        _socket.Blocking = _connectionInfo.BlockedSocket
                        _socket.SendTimeout = _connectionInfo.MaxWriteTimeout
                        _socket.ReceiveTimeout = _connectionInfo.MaxReadTimeout
                        ' If the Linger option is enabled with a zero time-out interval, Close() releases the port immediately. Pending data is not sent
                        _socket.LingerState = New LingerOption(_socket.LingerState.Enabled, 1)
                        ' This handle text serves as the connection identifier, as in
                        ' InternalConnect.
                        _socketNumber = TextUtils.ConvertToInt(CStr(CInt(_socket.Handle)))
                        If _socket.Connected = True Then
                            _connected = True
                            returnValue = 0
                        End If
                    End If
                Else
                    Dim serverInfo As IPAddress()
                    Dim attemptsCounter As Integer = 0
                    Dim host As Integer = 0
                    If IPAddress.TryParse(_connectionInfo.RemoteIpAddress, parsedAddress) = True Then
                        serverInfo = New IPAddress(0) {}
                        serverInfo(0) = parsedAddress
                    Else
                        ' A failed lookup throws a SocketException, which is logged below. The
                        ' length check covers a lookup that returns no addresses.
                        serverInfo = Dns.GetHostEntry(_connectionInfo.RemoteIpAddress).AddressList
                    End If
                    If serverInfo.Length = 0 Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Unable to resolve host name [", _connectionInfo.RemoteIpAddress, "]"), 0, _errorInfo)
                    Else
                        host = serverInfo.Length - 1
                        ' ConnectionAttempts of 0 or less makes no attempt and returns 1. Attempts
                        ' follow each other with no delay beyond the poll window.
                        While (attemptsCounter < _connectionInfo.ConnectionAttempts And returnValue = 1)
                            ' Always use a new socket after a failure. The socket may be in an unpredictable state and might not be reused to establish a connection
                            _socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                            ' The socket should be a blocking socket
                            _socket.Blocking = _connectionInfo.BlockedSocket
                            _socket.SendTimeout = _connectionInfo.MaxWriteTimeout
                            _socket.ReceiveTimeout = _connectionInfo.MaxReadTimeout
                            ' Attempts to connect to last IP address in the list
                            If InternalConnect(serverInfo(host)) <> 0 Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Connection attempt (", CStr(attemptsCounter + 1), ") failed."), 0, _errorInfo)
                            Else
                                _connected = True
                                returnValue = 0
                            End If
                            attemptsCounter += 1
                        End While
                    End If
                End If
            Catch ignore As ArgumentNullException
            Catch ignore As ArgumentOutOfRangeException
            Catch ignore As ArgumentException
            Catch socketExceptionLocal As SocketException
                generalException = socketExceptionLocal
                ApplicationLog.LogException(generalException, 0, _errorInfo)
            End Try
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Only InternalSend's -1 is reported as failure. SendAttempts and MaxWriteTimeout set the wait
    ''' after a short send, for example 3 × 500 ms.
    ''' </summary>
    Public Function Send(ByVal outgoingData As Byte()) As Integer Implements IDevice.Send
        Dim returnValue As Integer = 1
        Dim attemptsCounter As Integer = 0
        Dim bytesSent As Integer = 0


        If outgoingData Is Nothing = True Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo)
        ElseIf _connectionInfo Is Nothing = True Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Connection info object is nothing", 0, _errorInfo)
        ElseIf _socket Is Nothing = True Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Socket object is nothing", 0, _errorInfo)
        ElseIf _connectionInfo.SendAttempts <= 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Send attempts value is invalid (", _connectionInfo.SendAttempts, ")"), 0, _errorInfo)
        Else
            bytesSent = InternalSend(outgoingData, 0)
            If bytesSent = -1 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed sending data", 0, _errorInfo)
            ElseIf bytesSent = outgoingData.Length Then
                returnValue = 0
            Else
                While (attemptsCounter < _connectionInfo.SendAttempts And returnValue = 1)
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Waiting for data to be sent")
                    If _connectionInfo.MaxWriteTimeout > 0 Then
                        System.Threading.Thread.Sleep(_connectionInfo.MaxWriteTimeout)
                    End If
                    attemptsCounter += 1
                End While
                returnValue = 0
            End If
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' The first read queues whatever is pending. While more keeps arriving, it sleeps
    ''' MaxReadTimeout ms and reads again, up to ReadAttempts times. With 3 and 100, that adds about
    ''' 300 ms. It returns 1 only when the first read fails.
    ''' </summary>
    Public Function Receive() As Integer Implements IDevice.Receive
        Dim returnValue As Integer = 1
        Dim counter As Integer = 0


        If _connectionInfo Is Nothing = True Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Connection info object is nothing", 0, _errorInfo)
        ElseIf _socket Is Nothing = True Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Socket object is nothing", 0, _errorInfo)
        ElseIf _connectionInfo.ReadAttempts <= 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Read attempts value is invalid (", _connectionInfo.ReadAttempts, ")"), 0, _errorInfo)
        Else
            If InternalRead(True) = 0 Then
                If _socket.Available > 0 Then
                    While (counter < _connectionInfo.ReadAttempts And returnValue = 1)
                        ' Give a chance to the server to respond
                        If _connectionInfo.MaxReadTimeout > 0 Then
                            System.Threading.Thread.Sleep(_connectionInfo.MaxReadTimeout)
                        End If
                        If InternalRead(True) = 0 And _socket.Available = 0 Then
                            returnValue = 0
                        End If
                        counter += 1
                    End While
                    returnValue = 0
                    ' InternalRead and InternalSend set Blocking to True before their own I/O, so
                    ' this mode does not reach them.
                    _socket.Blocking = False
                Else
                    returnValue = 0
                End If
            End If
        End If
        Return returnValue
    End Function

    Public Function InputBufferSize() As Integer Implements IDevice.InputBufferSize
        Dim returnValue As Integer = 0


        If _inputBuffer Is Nothing = True Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Internal input buffer is nothing", 0, _errorInfo)
        Else
            ' This counts only what is already queued and does not read the socket.
            returnValue = _inputBuffer.GetCount()
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' The count is clamped to what is queued, so asking for 100 with 40 queued reads 40. Receive
    ''' must run first to fill the queue.
    ''' </summary>
    Public Function ReadFromInputBuffer(ByRef inputData() As Byte, ByVal bytesToRead As Integer) As Integer Implements IDevice.ReadFromInputBuffer
        Dim returnValue As Integer = 1


        If _inputBuffer Is Nothing = True Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Internal input buffer is nothing", 0, _errorInfo)
        Else
            If _inputBuffer.GetCount() < bytesToRead Then
                bytesToRead = _inputBuffer.GetCount()
            End If
            inputData = _inputBuffer.ReadFromQueue(bytesToRead)
            If inputData Is Nothing = True Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Failed reading ", bytesToRead, " from queue"), 0, _errorInfo)
            Else
                returnValue = 0
            End If
        End If
        Return returnValue
    End Function

    Public Function Connected() As Boolean Implements IDevice.Connected
        Return _connected
    End Function

    ''' <summary>
    ''' After success, _socket is Nothing, so Send and Receive log and fail until Connect builds or
    ''' adopts a socket again. Any exception leaves _socket, _connected and the deletion mark
    ''' unchanged and returns 1.
    ''' </summary>
    Public Function Disconnect() As Integer Implements IDevice.Disconnect
        Dim returnValue As Integer = 1
        Dim generalException As Exception

        If _socket Is Nothing = True Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Serial port object is nothing", 0, _errorInfo)
        Else
            Try
                ' Shutdown the socket and close it after releasing any managed resources. When the calling application is fully complete with the socket it must call Close() to close it.
                ' Retrieve any pending data before the close
                Try
                    _socket.Shutdown(SocketShutdown.Both)
                Catch ignore As SocketException
                    ' The link is already down or was never up; closing still proceeds
                End Try
                _socket.Blocking = True
                _socket.Close()
                _socket = Nothing
                _connected = False
                _markedForDeletion = True
                returnValue = 0
            Catch generalException
                ApplicationLog.LogException(generalException, 0, _errorInfo)
            End Try
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Only receiving is shut down here. Sending stays possible, and Disconnect is still needed to
    ''' close the socket.
    ''' </summary>
    Public Function ShutdownSocket() As Integer
        ' IMPORTANT: If shutdown is called before all the data has been read, then the recv call will still return the data. Therefore, it is not possible to make a client side network application stop reading when the socket is shutdown. Fortunately according to MSDN documentation SocketFlags Class (System.Net.Sockets) "Only send data to indicate the end of the response prior to calling the shutdown method in SocketShutdown mode".
        ' When the socket has completed shutting down, calling shutdown with either a SocketShutdown.Both is mandatory before closing the socket. Any pending data associated with the connection will be discarded.
        ' For the client side:
        ' Shutdown the socket and close it after releasing any managed resources. When the calling application is fully complete with a socket it must call Close() to close it.
        ' Retrieve any pending data before the close. Calling shutdown with reads enabled prevents data from being received on the socket other than pending data. In addition, the recv() on the socket will return 0 rather than WSAENOTCONN (10057) and
        ' has the effect of preventing the network application from reading from the socket after it closes. The shutdown() method is meant to enable data sent to the socket other than the pending data to be discarded after it is shutdown.
        ' Note that if shutdown is called before all the data has been read, then the recv call will still return the data. Therefore, it is not possible to make a client side network application stop reading when the socket is shutdown. Please note only that WinSock
        ' does read ahead on TCP sockets, making some of the stated functionality inoperable for TCP sockets as documented here.
        _socket.Shutdown(SocketShutdown.Receive)
    End Function

    ''' <summary>
    ''' The handle captured at connect time, as decimal text. It is empty before any successful
    ''' connect.
    ''' </summary>
    Public Function GetConnectionIdentifier() As String Implements IDevice.GetConnectionIdentifier
        Dim returnValue As String = ""


        If _socketNumber > 0 Then
            returnValue = _socketNumber
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' A listener device reports the local endpoint of its accepted socket, or an empty string once
    ''' that socket is not connected. Other devices use the settings' ToString, which may query DNS.
    ''' </summary>
    Public Function GetConnectionString() As String Implements IDevice.GetConnectionString
        Dim returnValue As String = ""


        If _connectionInfo Is Nothing = True Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Connection info object is nothing", 0, _errorInfo)
        ElseIf _isListenerDevice = True Then
            If _connectionInfo.Socket.Connected = True Then
                returnValue = _connectionInfo.Socket.LocalEndPoint.ToString
            End If
        Else
            returnValue = _connectionInfo.ToString
        End If
        Return returnValue
    End Function

    Public ReadOnly Property ErrorInformation As ErrorInfo Implements IDevice.ErrorInformation
        Get
            ' When no error has been recorded, a new ErrorInfo is returned.
            ErrorInformation = If(_errorInfo Is Nothing, New ErrorInfo, _errorInfo.GetCopy)
        End Get
    End Property

    ''' <summary> TRUE if somebody requested to remove this device from the device list </summary>
    Public ReadOnly Property IsMarkedForDeletion As Boolean
        Get
            ' Set only by a successful Disconnect.
            Return _markedForDeletion
        End Get
    End Property

    ''' <summary>
    ''' Copied from the settings at construction. Connect reads the settings' flag instead, so this
    ''' one affects only GetConnectionString.
    ''' </summary>
    Public Property IsListenerDevice As Boolean
        Get
            Return _isListenerDevice
        End Get
        Set(value As Boolean)
            _isListenerDevice = value
        End Set
    End Property
End Class
