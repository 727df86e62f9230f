' Implements IDevice as a TLS client over TCP. Connect resolves the remote host and creates a new
' TcpClient for each attempt. It hands that client to InternalConnect, which connects, waits for
' the socket to become writable, and then runs a TLS 1.2 client handshake through an SslStream.
' Send and Receive wrap InternalSend and InternalRead with retry loops whose counts and sleeps
' come from SocketDeviceParameters. Received bytes are queued in _inputBuffer, which
' InputBufferSize and ReadFromInputBuffer drain. Public methods return 0 on success and 1 on
' failure, logging through ApplicationLog, and expect the order construct, Connect, then
' Send/Receive, then Disconnect.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports Zenvito.Library.Common

Partial Public Class EncryptedSocketDevice
    Implements IDevice

#Region "Private Types and Data"

    ''' <summary>
    ''' Holds decrypted bytes that InternalRead queues when asked to, in arrival order;
    ''' ReadFromInputBuffer takes them out.
    ''' </summary>
    Private _inputBuffer As GenericQueue
    ''' <summary>
    ''' Stays Nothing when the constructor receives Nothing, and every method that checks it then
    ''' returns its failure value.
    ''' </summary>
    Private _connectionInfo As SocketDeviceParameters
    ''' <summary>
    ''' Replaced by a new TcpClient on each connect attempt and set to Nothing by Disconnect, after
    ''' which the null checks in Send, Receive and FlushInputBuffer fail.
    ''' </summary>
    Private _socket As TcpClient
    ''' <summary>
    ''' All payload reads and writes go through this TLS stream, while the byte counts in
    ''' InternalRead, Receive and FlushInputBuffer come from the raw socket's Available.
    ''' </summary>
    Private _sslStream As SslStream
    ''' <summary>
    ''' Passed to every log call in this class; ErrorInformation hands out a copy of it.
    ''' </summary>
    Private _errorInfo As ErrorInfo
    ''' <summary>
    ''' Set True only when Connect succeeds and cleared by Disconnect; Connected reports it without
    ''' touching the socket.
    ''' </summary>
    Private _connected As Boolean = False

    ''' <summary>
    ''' OS handle of the connected socket as an integer, set only after a successful handshake;
    ''' while it is 0, GetConnectionIdentifier returns an empty string.
    ''' </summary>
    Private _socketNumber As Integer = 0
    Private _markedForDeletion As Boolean = False
    ''' <summary>
    ''' When True, GetConnectionString reports the local endpoint of the parameters' own Socket
    ''' instead of the parameters' text form.
    ''' </summary>
    Private _isListenerDevice As Boolean = False

#End Region ' Private Types and Data

#Region "Constructors"

    ''' <summary>
    ''' On Nothing it logs and returns early, so both _connectionInfo and _inputBuffer stay Nothing
    ''' and later calls fail their checks (InputBufferSize returns 0).
    ''' </summary>
    Public Sub New(connectionInfo As SocketDeviceParameters)
        'Validate
        If connectionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Sub
        End If

        _connectionInfo = connectionInfo

        _inputBuffer = New GenericQueue
    End Sub

#End Region ' Constructors

#Region "Private Methods"

    ''' <summary>
    ''' Returns 0 only when the TCP connect and the TLS handshake both succeed. On any failure after
    ''' the connect, the socket (and stream, if made) is closed, so Connect's next attempt must
    ''' build a fresh TcpClient.
    ''' </summary>
    Private Function InternalConnect(address As IPAddress) As Integer
        Dim result As Integer = 1
        Dim connectionTimeout As DateTime
        Dim exitLoop As Boolean = False
        'Validate
        If _connectionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Connection info object is nothing", 0, _errorInfo, -1)
            Return result
        End If
        If _socket Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Socket object is nothing", 0, _errorInfo, -1)
            Return result
        End If
        ' Deadline for the polling loop below; a ConnectTimeout of 3000 gives the current time
        ' plus three seconds.
        connectionTimeout = DateTime.Now.AddMilliseconds(_connectionInfo.ConnectTimeout)
        Dim ipLocalEp As New IPEndPoint(address, _connectionInfo.RemotePortNumber)
        Try
#If OSNamespace = "Posix" Then
            _socket.Connect(ipLocalEp)
#Else
            _socket.Connect(ipLocalEp)
#End If
        Catch ex As System.ArgumentNullException
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)
        Catch ex As SocketException
            ' A SocketException from Connect is not final. The socket is polled for writability in
            ' 100 microsecond slices until it is writable, the deadline passes, or a
            ' NotSupportedException sets exitLoop; SocketExceptions raised by Poll are swallowed
            ' so polling continues.
            Do Until (DateTime.Now > connectionTimeout) Or exitLoop
                Try
                    If _socket.Client.Poll(100, SelectMode.SelectWrite) Then
                        Exit Do
                    End If
                Catch exc1 As SocketException
                Catch exc2 As NotSupportedException
                    ApplicationLog.LogException(exc2, 0, _errorInfo, -1)
                    exitLoop = True
                Catch exc3 As ObjectDisposedException
                    ApplicationLog.LogException(exc3, 0, _errorInfo, -1)
                End Try
            Loop
        Catch exc As ObjectDisposedException
            ApplicationLog.LogException(exc, 0, _errorInfo, -1)
        Catch exGen As Exception
            ApplicationLog.LogException(exGen, 0, _errorInfo, -1)
        End Try

        ' exitLoop is True only after Poll raised NotSupportedException, in which case no
        ' handshake is tried and the result stays 1.
        If exitLoop = False Then
            Try
                ' This final writability check decides the outcome: a socket that is not writable
                ' is closed and the result stays 1.
                If _socket.Client.Poll(100, SelectMode.SelectWrite) = False Then
                    _socket.Close()
                Else
                    Try
                        ' Server certificates are judged by ValidateServerCertificate, and
                        ' leaveInnerStreamOpen is False, so closing this stream also closes the
                        ' underlying network stream.
                        _sslStream = New SslStream(_socket.GetStream, False, New RemoteCertificateValidationCallback(AddressOf Me.ValidateServerCertificate), Nothing)
                        ' Handshake restricted to TLS 1.2, with no client certificates and no
                        ' revocation check; a rejected certificate surfaces here as
                        ' AuthenticationException.
                        _sslStream.AuthenticateAsClient("guardian_self_signed", Nothing, System.Security.Authentication.SslProtocols.Tls12, False)
                        ' The handle is converted to an integer through its string form;
                        ' GetConnectionIdentifier later returns it.
                        _socketNumber = TextUtils.ConvertToInt(CStr(CInt(_socket.Client.Handle)))

                        result = 0
                    Catch exAuth As System.Security.Authentication.AuthenticationException
                        ' The inner exception often carries the concrete handshake cause, so its
                        ' message is logged first at Information level.
                        If (exAuth.InnerException IsNot Nothing) Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Inner exception: " & exAuth.InnerException.Message, 0, Nothing, -1)
                        End If
                        ApplicationLog.LogException(exAuth, 0, _errorInfo, -1)
                    Catch exInv As InvalidOperationException
                        ApplicationLog.LogException(exInv, 0, _errorInfo, -1)
                    Catch ex As Exception
                        ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                    End Try
                    ' A failed handshake closes both the stream and the socket, leaving nothing
                    ' open for the next attempt in Connect.
                    If result <> 0 Then
                        If _sslStream IsNot Nothing Then _sslStream.Close()
                        _socket.Close()
                    End If
                End If
            Catch err As SocketException
                ApplicationLog.LogException(err, 0, _errorInfo, -1)
            Catch exc2 As NotSupportedException
                ApplicationLog.LogException(exc2, 0, _errorInfo, -1)
                exitLoop = True
            Catch exc3 As ObjectDisposedException
                ApplicationLog.LogException(exc3, 0, _errorInfo, -1)
            Catch exGen As Exception
                ApplicationLog.LogException(exGen, 0, _errorInfo, -1)
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Requires offset to be less than the array length, so an empty array is rejected even at
    ''' offset 0; for example, length 4 with offset 4 logs and returns 1. Other exception types than
    ''' those caught propagate to the caller.
    ''' </summary>
    Private Function InternalSend(outputData() As Byte, offset As Integer) As Integer
        Dim result As Integer = 1
        'Validate
        If outputData Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
            Return result
        End If
        If _connectionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Connection info object is nothing", 0, _errorInfo, -1)
            Return result
        End If
        If _socket Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Socket object is nothing", 0, _errorInfo, -1)
            Return result
        End If
        If outputData.Length <= offset Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Invalid offset value. Output data length=", outputData.Length, ", offset=)", offset, "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
            Return result
        End If

        Try
            ' Receive can leave the socket non-blocking, so blocking mode is restored here so the
            ' write waits within SendTimeout.
            _socket.Client.Blocking = True
            _sslStream.Write(outputData)

            result = 0
        Catch err As ArgumentNullException
            ApplicationLog.LogException(err, 0, _errorInfo, -1)
        Catch err As IOException
            ApplicationLog.LogException(err, 0, _errorInfo, -1)
        Catch err As NotSupportedException
            ApplicationLog.LogException(err, 0, _errorInfo, -1)
        Catch err As ObjectDisposedException
            ApplicationLog.LogException(err, 0, _errorInfo, -1)
        Catch err As InvalidOperationException
            ApplicationLog.LogException(err, 0, _errorInfo, -1)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns 0 when bytes were read and also when none were available; it returns 1 when
    ''' validation fails, the connection check fails, or the read throws. With addToInternalQueue
    ''' False, the decrypted bytes are read and discarded, which FlushInputBuffer relies on.
    ''' </summary>
    Private Function InternalRead(addToInternalQueue As Boolean) As Integer
        Dim result As Integer = 1
        Dim numOfBytesRead As Integer = 0
        'Validate
        If _connectionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Connection info object is nothing", 0, _errorInfo, -1)
            Return result
        End If
        If _socket Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Socket object is nothing", 0, _errorInfo, -1)
            Return result
        End If
        ' With CheckForConnectionBreak set, this peeks the socket, so a closed peer is detected
        ' before reading.
        If Not IsSocketIntact() Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Socket is not connected", 0, _errorInfo, -1)
            Return result
        End If
        '
        If _socket.Available > 0 Then
            ' Sized from the raw socket's count of encrypted bytes, so SslStream.Read can return
            ' fewer decrypted bytes.
            Dim buffer(_socket.Available - 1) As Byte

            Try
                _socket.Client.Blocking = True
                numOfBytesRead = _sslStream.Read(buffer, 0, buffer.Length)

                If numOfBytesRead > 0 And addToInternalQueue Then
                    ' Trims to the bytes actually read: Available 100 and a read of 60 queue a
                    ' 60-byte array.
                    ReDim Preserve buffer(numOfBytesRead - 1)
                    _inputBuffer.AddToQueue(buffer)
                End If

                result = 0
            Catch err As ArgumentNullException
                ApplicationLog.LogException(err, 0, _errorInfo, -1)
            Catch err As ArgumentException
                ' Logs the socket's current Available value next to the exception to show what the
                ' buffer was sized from.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("_socket.Available=", _socket.Available, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                ApplicationLog.LogException(err, 0, _errorInfo, -1)
            Catch err As IOException
                ApplicationLog.LogException(err, 0, _errorInfo, -1)
            Catch err As NotSupportedException
                ApplicationLog.LogException(err, 0, _errorInfo, -1)
            Catch err As ObjectDisposedException
                ApplicationLog.LogException(err, 0, _errorInfo, -1)
            End Try
        Else
            result = 0
        End If

        Return result
    End Function

    ''' <summary>
    ''' Without CheckForConnectionBreak this returns True without any I/O. Otherwise it peeks one
    ''' byte with a 5 ms receive timeout and returns True only if a byte is present and the client
    ''' reports connected. A timeout or other SocketException falls back to TcpClient.Connected, and
    ''' any other exception yields False.
    ''' </summary>
    Private Function IsSocketIntact() As Boolean
        Dim result As Boolean = False
        Dim origCaptureTO As Integer
        If _connectionInfo.CheckForConnectionBreak = False Then
            result = True
        Else
            If _socket IsNot Nothing Then
                ' Saved so the temporary 5 ms timeout does not affect later reads.
                origCaptureTO = _socket.ReceiveTimeout
                Try
                    Dim buf(0) As Byte
                    _socket.ReceiveTimeout = 5 'Millisec.
                    ' A peek that finds no byte means the other end has closed the connection.
                    result = _socket.Client.Receive(buf, 0, buf.Length, SocketFlags.Peek) > 0 And _socket.Connected
                Catch ex As SocketException
                    If ex.ErrorCode = 10060 Then '10060 = connection timeout
                        result = _socket.Connected
                    Else
                        result = _socket.Connected
                    End If
                    _socket.ReceiveTimeout = origCaptureTO
                Catch exGen As Exception
                End Try
                ' Restores the original timeout on every path, including after the general catch.
                _socket.ReceiveTimeout = origCaptureTO
            End If
        End If
        Return result
    End Function

#End Region 'Private Methods

#Region "Public Interface"

    ''' <summary>
    ''' Discards incoming data by reading without queueing, for at most ReadAttempts rounds,
    ''' stopping early once the socket reports nothing left or a read fails. With ReadAttempts 3 and
    ''' data still arriving, it does three reads and stops.
    ''' </summary>
    Public Sub FlushInputBuffer(flushLogiicalBufferAlso As Boolean) Implements IDevice.FlushInputBuffer
        Dim allDone As Boolean = False
        Dim loopCounter As Integer = 0
        'Validate
        If _connectionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Connection info object is nothing", 0, _errorInfo, -1)
            Exit Sub
        End If
        If _socket Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Serial port object is nothing", 0, _errorInfo, -1)
            Exit Sub
        End If
        ' Zero or negative attempt counts are rejected before the loop.
        If _connectionInfo.ReadAttempts <= 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Read attempts value is invalid (", _connectionInfo.ReadAttempts, ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
            Exit Sub
        End If
        '
        Do Until allDone Or loopCounter >= _connectionInfo.ReadAttempts
            If InternalRead(False) = 0 Then
                If _socket.Available = 0 Then
                    allDone = True
                End If
            Else
                allDone = True
            End If

            loopCounter += 1
        Loop
    End Sub

    Public Sub FlushOutputBuffer() Implements IDevice.FlushOutputBuffer

    End Sub

    ''' <summary>
    ''' Only checks that parameters exist; it applies no settings.
    ''' </summary>
    Public Function Configure() As Integer Implements IDevice.Configure
        Dim result As Integer = 1
        'Validate
        If _connectionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Connection info object is nothing", 0, _errorInfo, -1)
            Return result
        End If

        result = 0

        Return result
    End Function

    ''' <summary>
    ''' Returns 0 on the first attempt whose InternalConnect succeeds. Resolution failures caught
    ''' below, or an empty address list, return 1 without any attempt.
    ''' </summary>
    Public Function Connect() As Integer Implements IDevice.Connect
        Dim result As Integer = 1
        Dim addressList() As IPAddress
        Dim attempts As Integer = 0
        Dim ipIdx As Integer = 0
        Dim ipAddress As IPAddress = Nothing
        'Validate
        If _connectionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Connection info oject is nothing", 0, _errorInfo, -1)
            Return result
        End If

        Try
            ' Determine the remote address
            If IPAddress.TryParse(_connectionInfo.RemoteIpAddress, ipAddress) Then
                addressList = New IPAddress(0) {}
                addressList(0) = ipAddress
            Else
                addressList = Dns.GetHostEntry(_connectionInfo.RemoteIpAddress).AddressList
            End If

            If addressList.Length = 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Unable to resolve host name [", _connectionInfo.RemoteIpAddress, "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                Return result
            End If

            ' Each attempt uses the last address in the resolved list; with three addresses, index
            ' 2 is used every time.
            ipIdx = addressList.Length - 1

            ' Stops at the first success or after ConnectionAttempts tries; a value of 0 makes no
            ' attempt and returns 1.
            Do While attempts < _connectionInfo.ConnectionAttempts And result = 1
                'Create socket
                _socket = New TcpClient
                _socket.Client.Blocking = True
                ' Timeouts in milliseconds from the parameters; they apply to blocking operations
                ' on this client.
                _socket.SendTimeout = _connectionInfo.MaxWriteTimeout
                _socket.ReceiveTimeout = _connectionInfo.MaxReadTimeout
                If InternalConnect(addressList(ipIdx)) <> 0 Then
                    ' attempts is zero-based, so the log shows 1 for the first try.
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Connection attempt (", attempts + 1, ") failed.", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                Else
                    _connected = True
                    result = 0
                End If

                attempts += 1
            Loop
        Catch ex1 As ArgumentNullException
            ApplicationLog.LogException(ex1, 0, _errorInfo, -1)
        Catch ex2 As ArgumentOutOfRangeException
            ApplicationLog.LogException(ex2, 0, _errorInfo, -1)
        Catch ex3 As ArgumentException
            ApplicationLog.LogException(ex3, 0, _errorInfo, -1)
        Catch exBase As SocketException
            ApplicationLog.LogException(exBase, 0, _errorInfo, -1)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' SocketException from Shutdown is ignored so the socket is still closed. Afterwards _socket
    ''' is Nothing, so Send, Receive and FlushInputBuffer fail their checks until Connect runs
    ''' again.
    ''' </summary>
    Public Function Disconnect() As Integer Implements IDevice.Disconnect
        Dim result As Integer = 1
        'Validate
        If _socket Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Serial port object is nothing", 0, _errorInfo, -1)
            Return result
        End If

        Try
            Try
                _socket.Client.Shutdown(SocketShutdown.Both)
            Catch ignore As SocketException
                ' The link is already down; closing still proceeds
            End Try
            _socket.Client.Blocking = True
            _socket.Close()

            _socket = Nothing
            _connected = False
            ' Set here at disconnect.
            _markedForDeletion = True

            result = 0
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Writes once, then retries only while writes fail.
    ''' </summary>
    Public Function Send(outgoingData() As Byte) As Integer Implements IDevice.Send
        Dim result As Integer = 1
        Dim attempts As Integer = 0
        'Validate
        If outgoingData Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
            Return result
        End If
        If _connectionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Connection info object is nothing", 0, _errorInfo, -1)
            Return result
        End If
        If _socket Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Socket object is nothing", 0, _errorInfo, -1)
            Return result
        End If
        ' SendAttempts must be positive even though the first write happens regardless, so at most
        ' SendAttempts + 1 writes are made; a value of 3 allows 4.
        If _connectionInfo.SendAttempts <= 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Send attempts value is invalid (", _connectionInfo.SendAttempts, ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
            Return result
        End If

        result = InternalSend(outgoingData, 0)
        ' Runs only after a failed write, sleeping MaxWriteTimeout ms before each new write.
        ' Example: 3 attempts at 200 ms wait up to 600 ms.
        Do While attempts < _connectionInfo.SendAttempts And result = 1
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Waiting for data to be sent", 0, Nothing, -1)
            If _connectionInfo.MaxWriteTimeout > 0 Then Thread.Sleep(_connectionInfo.MaxWriteTimeout)
            result = InternalSend(outgoingData, 0)
            attempts += 1
        Loop

        Return result
    End Function

    ''' <summary>
    ''' Accepts the server certificate only when the policy reports no errors. Otherwise it logs
    ''' each chain status and its text and returns False, which makes AuthenticateAsClient throw
    ''' AuthenticationException in InternalConnect.
    ''' </summary>
    Private Function ValidateServerCertificate(sender As Object, certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As Boolean
        Dim result As Boolean

        If sslPolicyErrors = SslPolicyErrors.None Then
            result = True
        Else
            For Each byandby As X509ChainStatus In chain.ChainStatus
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, byandby.Status.ToString, 0, Nothing, -1)
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, byandby.StatusInformation, 0, Nothing, -1)
            Next
            result = False
        End If

        Return result
    End Function

    ''' <summary>
    ''' Queues whatever is available. If bytes remain afterwards, it sleeps MaxReadTimeout and reads
    ''' again, for up to ReadAttempts rounds, stopping when a read succeeds and nothing is left. It
    ''' returns 1 only when the first InternalRead fails.
    ''' </summary>
    Public Function Receive() As Integer Implements IDevice.Receive
        Dim result As Integer = 1
        Dim attempts As Integer = 0
        'Validate
        If _connectionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Connection info object is nothing", 0, _errorInfo, -1)
            Return result
        End If
        If _socket Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Socket object is nothing", 0, _errorInfo, -1)
            Return result
        End If
        If _connectionInfo.ReadAttempts <= 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Read attempts value is invalid (", _connectionInfo.ReadAttempts, ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
            Return result
        End If

        If InternalRead(True) = 0 Then
            If _socket.Available > 0 Then
                ' With ReadAttempts 2, MaxReadTimeout 50 and data still arriving, this makes two
                ' 50 ms sleeps and three reads in total.
                Do While attempts < _connectionInfo.ReadAttempts And result = 1
                    If _connectionInfo.MaxReadTimeout > 0 Then Thread.Sleep(_connectionInfo.MaxReadTimeout)

                    If InternalRead(True) = 0 And _socket.Available = 0 Then
                        result = 0
                    End If
                    attempts += 1
                Loop

                ' Success is reported once the first read worked, whatever the retry rounds
                ' returned.
                result = 0
                ' Leaves the socket non-blocking; InternalRead and InternalSend set Blocking back
                ' to True before touching the stream.
                _socket.Client.Blocking = False
            Else
                result = 0
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Number of queued bytes; 0 is also returned when the queue was never created.
    ''' </summary>
    Public Function InputBufferSize() As Integer Implements IDevice.InputBufferSize
        Dim result As Integer = 0
        'Validate
        If _inputBuffer Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Internal input buffer is nothing", 0, _errorInfo, -1)
            Return result
        End If

        result = _inputBuffer.GetCount()

        Return result
    End Function

    ''' <summary>
    ''' Clamps the request to the queued count: with 10 bytes queued and 32 requested, 10 are
    ''' returned. bytesToRead is passed ByVal, so the caller's value is unchanged. The result is 1
    ''' when ReadFromQueue gives Nothing.
    ''' </summary>
    Public Function ReadFromInputBuffer(ByRef inputData() As Byte, bytesToRead As Integer) As Integer Implements IDevice.ReadFromInputBuffer
        Dim result As Integer = 1
        'Validate
        If _inputBuffer Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Internal input buffer is nothing", 0, _errorInfo, -1)
            Return result
        End If
        '
        If _inputBuffer.GetCount < bytesToRead Then
            bytesToRead = _inputBuffer.GetCount
        End If
        inputData = _inputBuffer.ReadFromQueue(bytesToRead)
        If inputData Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Failed reading ", bytesToRead, " from queue", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
        Else
            result = 0
        End If

        Return result
    End Function

    Public Function GetConnectionIdentifier() As String Implements IDevice.GetConnectionIdentifier
        Dim result As String = ""
        ' The integer handle is converted to its decimal string; before a successful connect the
        ' result is empty.
        If _socketNumber > 0 Then result = _socketNumber
        Return result
    End Function

    ''' <summary>
    ''' Reflects the last Connect or Disconnect, not a live check; IsSocketIntact does the live
    ''' test.
    ''' </summary>
    Public Function Connected() As Boolean Implements IDevice.Connected
        Return _connected
    End Function

    ''' <summary>
    ''' For a listener device it returns the local endpoint only while the parameters' socket is
    ''' connected, otherwise an empty string. Other devices use the parameters' ToString.
    ''' </summary>
    Public Function GetConnectionString() As String Implements IDevice.GetConnectionString
        Dim result As String = ""

        If _connectionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Connection info object is nothing", 0, _errorInfo, -1)
        ElseIf _isListenerDevice Then
            If _connectionInfo.Socket.Connected Then
                result = _connectionInfo.Socket.LocalEndPoint.ToString
            End If
        Else
            result = _connectionInfo.ToString()
        End If

        Return result
    End Function

    Public ReadOnly Property ErrorInformation As ErrorInfo Implements IDevice.ErrorInformation
        Get
            ' Hands out the result of GetCopy rather than the field itself, or a new ErrorInfo
            ' when none exists, so callers never receive Nothing.
            Return If(_errorInfo Is Nothing, New ErrorInfo, _errorInfo.GetCopy)
        End Get
    End Property

#End Region ' Public Interface

End Class
