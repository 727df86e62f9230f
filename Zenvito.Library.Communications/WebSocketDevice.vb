Imports System.Net.WebSockets

Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports Zenvito.Library.Common


Public Class WebSocketDevice
  Implements IDevice

  'WebSocket interface
  Private _inputBuffer As Zenvito.Library.Common.GenericQueue
  Private _connectionInfo As WebSocketDeviceParameters
  Private _socket As Net.Sockets.Socket
  Private _webSocket As System.Net.WebSockets.ClientWebSocket
  Private _errorInfo As Zenvito.Library.Common.ErrorInfo
  Private _connected As Boolean = False
  Private _socketNumber As Integer = 0
  Private _markedForDeletion As Boolean = False
  Private _isListenerDevice As Boolean = False
  Private _communicationsLog As CommunicationsLog
  Private _pendingReceive As System.Threading.Tasks.Task(Of System.Net.WebSockets.WebSocketReceiveResult)
  Private _pendingBuffer As ArraySegment(Of Byte)

  Public Sub New(ByVal connectionInfo As WebSocketDeviceParameters)

    If (connectionInfo Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
      Return
    End If

    _connectionInfo = connectionInfo
    _inputBuffer = New Zenvito.Library.Common.GenericQueue()
    _isListenerDevice = connectionInfo.ListenerDevice
    _webSocket = New System.Net.WebSockets.ClientWebSocket
    _communicationsLog = New CommunicationsLog(True, True, False)

  End Sub

  Public Sub New(ByVal connectionInfo As WebSocketDeviceParameters, ByVal sanitisePacketMethod As SanitisePacket)

    If (connectionInfo Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
      Return
    End If

    _connectionInfo = connectionInfo
    _inputBuffer = New Zenvito.Library.Common.GenericQueue()
    _isListenerDevice = connectionInfo.ListenerDevice
    _webSocket = New System.Net.WebSockets.ClientWebSocket
    _sanitisePacketMethod = sanitisePacketMethod
    _communicationsLog = New CommunicationsLog(True, True, False)

  End Sub

  Private Function InternalConnect(ByVal address As IPAddress) As Integer

    Dim result As Integer = 1

    If (_connectionInfo Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Connection info object is nothing", 0, _errorInfo, -1)
      Return result
    End If

    If (_webSocket Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Socket object is nothing", 0, _errorInfo, -1)
      Return result
    End If

    ' make sure the remote IP address has been set 
    _connectionInfo.RemoteIpAddress = address.ToString()

    ' make a new URI object containing the websocket URI. ToString gives only a display string.

    Dim websocketURI As Uri = New UriBuilder(If(_connectionInfo.Encrypted, "wss", "ws"), _connectionInfo.RemoteIpAddress, _connectionInfo.RemotePortNumber).Uri

    ' make a new cancellation token. We'll need this for the websocket call [Yes this is the preferred way of doing this]
    Dim cts As Object = New CancellationTokenSource
    cts.CancelAfter(_connectionInfo.ConnectTimeout)

    Try

      ' establish the connection asynchronously
      _webSocket.ConnectAsync(websocketURI, cts.Token).Wait()
      result = 0

    Catch ex As OperationCanceledException

      ApplicationLog.LogException(ex, 0, _errorInfo, -1)

    Catch ex As ObjectDisposedException

      ApplicationLog.LogException(ex, 0, _errorInfo, -1)

    Catch ex As ArgumentOutOfRangeException

      ApplicationLog.LogException(ex, 0, _errorInfo, -1)

    Catch ex As AggregateException

      ApplicationLog.LogException(ex, 0, _errorInfo, -1)

    Catch ex As Exception
      ApplicationLog.LogException(ex, 0, _errorInfo, -1)

    End Try

    Return result

  End Function

  Private Function InternalSend(ByVal outputData As Byte(), ByVal offset As Integer) As Integer

    Dim result As Integer = -1

    If (outputData Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
      Return result
    End If

    If (_connectionInfo Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Connection info object is nothing", 0, _errorInfo, -1)
      Return result
    End If

    If (_webSocket Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Socket object is nothing", 0, _errorInfo, -1)
      Return result
    End If

    If (outputData.Length <= offset) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Invalid offset value. Output data length=", CStr(outputData.Length), ", offset=)", CStr(offset), "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
      Return result
    End If

    'Here the outgoing data is converted to match the websocket format. 
    Try
      'Here the timeout cancellation token is created. 
      Dim cts As Object = New CancellationTokenSource
      cts.CancelAfter(_connectionInfo.ConnectTimeout)

      'Convert the data to send to websocket1 (ArraySegment format. 
      Dim packetToSend As New ArraySegment(Of Byte)(outputData)

      'Send the outgoing data. The ArraySegment data format is converted to a byte array.
      _webSocket.SendAsync(packetToSend, 0, True, cts.Token).Wait()

      'The number of bytes that have been sent is equal to the number of data bytes from the array segment.
      result = packetToSend.Count

    Catch ex As OperationCanceledException

      ApplicationLog.LogException(ex, 0, _errorInfo, -1)

    Catch ex As ObjectDisposedException

      ApplicationLog.LogException(ex, 0, _errorInfo, -1)
      result = 0

    Catch ex As ArgumentOutOfRangeException

      ApplicationLog.LogException(ex, 0, _errorInfo, -1)
      result = 0


    Catch ex As AggregateException

      ApplicationLog.LogException(ex, 0, _errorInfo, -1)
      result = 0

    Catch ex As Exception
      ApplicationLog.LogException(ex, 0, _errorInfo, -1)
      result = 0

    End Try

    Return result
  End Function

  Private Function IsSocketIntact() As Boolean

    Dim connectionIntact As Boolean = False

    If (Not _connectionInfo.CheckForConnectionBreak) Then
      connectionIntact = True
    Else
      connectionIntact = (_webSocket.State = WebSocketState.Open)
    End If

    Return connectionIntact

  End Function

  Private Function InternalRead(ByVal addToInternalQueue As Boolean) As Integer

    Dim result As Integer = 1
    If (_connectionInfo Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Connection info object is nothing", 0, _errorInfo, -1)
      Return result
    End If

    If (_webSocket Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Socket object is nothing", 0, _errorInfo, -1)
      Return result
    End If

    If (Not IsSocketIntact()) Then
      'If the socket is found to be closed or no longer connected, just return a failure
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Socket is not connected", 0, _errorInfo, -1)
      Return result
    End If

    Dim receivedData As Object = New Byte(49) {}
    Dim totalBytesReceived As Object = 0
    Dim BlockSize As Object = 50


    Try

      Dim receiveStatus As System.Threading.Tasks.Task(Of System.Net.WebSockets.WebSocketReceiveResult)
      Do

        Dim receiveBuffer As New ArraySegment(Of Byte)(receivedData, totalBytesReceived, BlockSize)
        ' Reading in from the websocket. A receive still pending from an earlier read is waited on again,
        ' with the buffer it reads into, because cancelling a receive would abort the websocket.
        If (_pendingReceive Is Nothing) Then
          receiveStatus = _webSocket.ReceiveAsync(receiveBuffer, CancellationToken.None)
        Else
          receiveStatus = _pendingReceive
          receiveBuffer = _pendingBuffer
          receivedData = receiveBuffer.Array
          totalBytesReceived = receiveBuffer.Offset
          _pendingReceive = Nothing
        End If

        If (Not receiveStatus.Wait(_connectionInfo.ConnectTimeout)) Then
          _pendingReceive = receiveStatus
          _pendingBuffer = receiveBuffer
          Return result
        End If

        totalBytesReceived += receiveStatus.Result.Count

        'Read while the end of message is not yet reached
        If (receiveStatus.Result.EndOfMessage) Then Exit Do
        Array.Resize(receivedData, receivedData.Length + BlockSize)

      Loop

      If (totalBytesReceived > 0 And addToInternalQueue) Then
        Array.Resize(receivedData, totalBytesReceived)
        _inputBuffer.AddToQueue(receivedData)

      End If

      result = 0

    Catch ex As OperationCanceledException

      ApplicationLog.LogException(ex, 0, _errorInfo, -1)


    Catch ex As ObjectDisposedException

      ApplicationLog.LogException(ex, 0, _errorInfo, -1)


    Catch ex As ArgumentOutOfRangeException

      ApplicationLog.LogException(ex, 0, _errorInfo, -1)


    Catch ex As AggregateException

      ApplicationLog.LogException(ex, 0, _errorInfo, -1)

    Catch ex As Exception
      ApplicationLog.LogException(ex, 0, _errorInfo, -1)

    End Try

    Return result

  End Function

  '*************************************************************************
  'Configure
  'This method does any configuration needed for a WebSocket
  'Returns 0 on success
  '*************************************************************************
  Public Function Configure() As Integer Implements IDevice.Configure

    Dim result As Integer = 1

    'Validate that all the objects are setup
    If (_connectionInfo Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Connection info object is nothing", 0, _errorInfo, -1)
      Return result
    End If

    result = 0
    Return result

  End Function

  '*************************************************************************
  'FlushInputBuffer
  'This method is used to clear the WebSocket's input buffer by reading
  'all the data available.
  '*************************************************************************
  Public Sub FlushInputBuffer(ByVal flushLogicalBufferAlso As Boolean) Implements IDevice.FlushInputBuffer

    Dim flushConditionMet As Boolean = False
    Dim flushAttempt As Integer = 0

    'Validate that all the objects are setup
    If (_connectionInfo Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Connection info object is nothing", 0, _errorInfo, -1)
      Return
    End If

    If (_webSocket Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "WebClientSocket object is nothing", 0, _errorInfo, -1)
      Return
    End If

    If (_connectionInfo.ReadAttempts <= 0) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Read attempts value is invalid (", CStr(_connectionInfo.ReadAttempts), ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
      Return

    End If

    Do While (Not flushConditionMet And flushAttempt < _connectionInfo.ReadAttempts)

      If (InternalRead(False) = 0) Then
        If (_socket IsNot Nothing AndAlso Not (_socket.Available = 0)) Then
          flushConditionMet = False
        Else
          flushConditionMet = True
        End If
      Else
        flushConditionMet = True
      End If

    Loop

  End Sub

  '*************************************************************************
  'FlushOutputBuffer
  'This method does nothing. The WebSocket does not have an output buffer 
  'that can be flushed!
  '*************************************************************************
  Public Sub FlushOutputBuffer() Implements IDevice.FlushOutputBuffer
    ' nothing to do here!
  End Sub

  '*************************************************************************
  'Connect
  'This method is used to connect to a websocket
  'Returns 0 on success
  '*************************************************************************
  Public Function Connect() As Integer Implements IDevice.Connect

    Dim result As Integer = 1

    Dim ipAddresses As IPAddress()

    Dim attemptCount As Integer = 0
    Dim maxAttempts As Integer = 0
    Dim address As IPAddress = Nothing

    'Validate that all the objects are setup
    If (_connectionInfo Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Connection info oject is nothing", 0, _errorInfo, -1)
      Return result
    End If

    Try

      'Check if this is a Listener device
      If (_connectionInfo.ListenerDevice) Then

        If (Not (_connectionInfo.Socket) Is Nothing) Then

          _webSocket = _connectionInfo.Socket
          If (_webSocket.State = WebSocketState.None) Then
            _webSocket.Options.KeepAliveInterval = New TimeSpan(0, 0, 0, _connectionInfo.ConnectTimeout)
          End If

          If (_webSocket.State = WebSocketState.Open) Then
            _connected = True
            result = 0
          End If

        End If
      Else
        ' Check if the remote IP address is correct
        If (IPAddress.TryParse(_connectionInfo.RemoteIpAddress, address)) Then
          ipAddresses = New IPAddress(0) {}
          ipAddresses(0) = address
        Else
          ipAddresses = Dns.GetHostEntry(_connectionInfo.RemoteIpAddress).AddressList()
        End If

        If (ipAddresses.Length = 0) Then
          ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Unable to resolve host name [", _connectionInfo.RemoteIpAddress, "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
          Return result
        End If

        maxAttempts = (ipAddresses.Length - 1)

        'Try to connect to a websocket
        Do While ((attemptCount < _connectionInfo.ConnectionAttempts) And (result = 1))

          _webSocket = New System.Net.WebSockets.ClientWebSocket
          _webSocket.Options.KeepAliveInterval = New TimeSpan(0, 0, 0, _connectionInfo.ConnectTimeout)

          If (InternalConnect(ipAddresses(maxAttempts - attemptCount Mod (maxAttempts + 1))) <> 0) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Connection attempt (", CStr(attemptCount + 1), ") failed.", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
          Else
            _connected = True
            result = 0
          End If

          attemptCount = (attemptCount + 1)

        Loop
      End If

    Catch ex As ArgumentNullException
      ApplicationLog.LogException(ex, 0, _errorInfo, -1)

    Catch ex As ArgumentOutOfRangeException
      ApplicationLog.LogException(ex, 0, _errorInfo, -1)

    Catch ex As ArgumentException
      ApplicationLog.LogException(ex, 0, _errorInfo, -1)

    Catch ex As OperationCanceledException
      ApplicationLog.LogException(ex, 0, _errorInfo, -1)

    Catch ex As ObjectDisposedException
      ApplicationLog.LogException(ex, 0, _errorInfo, -1)

    Catch ex As AggregateException
      ApplicationLog.LogException(ex, 0, _errorInfo, -1)

    Catch ex As Exception
      ApplicationLog.LogException(ex, 0, _errorInfo, -1)

    End Try

    Return result

  End Function

  '*************************************************************************
  'Send
  'This method is used to send data to a connected socket
  'Returns 0 on success
  '*************************************************************************
  Public Function Send(ByVal outgoingData As Byte()) As Integer Implements IDevice.Send

    Dim result As Integer = 1
    Dim sendAttemptCount As Integer = 0
    Dim bytesSent As Integer = 0

    'Validate that all the objects are setup
    If (outgoingData Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
      Return result
    End If

    If (_connectionInfo Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Connection info object is nothing", 0, _errorInfo, -1)
      Return result
    End If

    If (_webSocket Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Socket object is nothing", 0, _errorInfo, -1)
      Return result
    End If

    If (_connectionInfo.SendAttempts <= 0) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Send attempts value is invalid (", CStr(_connectionInfo.SendAttempts), ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
      Return result
    End If

    'Send the data
    bytesSent = InternalSend(outgoingData, 0)
    If (bytesSent <= 0) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed sending data", 0, _errorInfo, -1)
      Return result
    ElseIf (bytesSent = outgoingData.Length) Then
      result = 0
    Else
      'At least some data has been sent. Let's wait a little longer to see if the rest
      'of the data is sent
      Do While ((sendAttemptCount < _connectionInfo.SendAttempts) And (result = 1))

        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Debug, "Waiting for data to be sent", 0, Nothing, -1)
        If (_connectionInfo.MaxWriteTimeout > 0) Then
          Thread.Sleep(_connectionInfo.MaxWriteTimeout)
        End If

        sendAttemptCount += 1

      Loop

      result = 0

    End If

    Return result

  End Function


  Public Function Receive() As Integer Implements IDevice.Receive

    Dim result As Integer = 1
    Dim readAttemptCount As Integer = 0

    ' check to see that we have access to the required objects

    If (_connectionInfo Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Connection info object is nothing", 0, _errorInfo, -1)
      Return result
    End If

    If (_webSocket Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Socket object is nothing", 0, _errorInfo, -1)
      Return result
    End If

    If (_connectionInfo.ReadAttempts <= 0) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Read attempts value is invalid (", CStr(_connectionInfo.ReadAttempts), ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
      Return result
    End If

    If (InternalRead(True) = 0) Then

      If (_socket IsNot Nothing AndAlso _socket.Available > 0) Then
        Do While ((readAttemptCount < _connectionInfo.ReadAttempts) And (result = 1))
          If (_connectionInfo.MaxReadTimeout > 0) Then
            Thread.Sleep(_connectionInfo.MaxReadTimeout)
          End If
          If ((InternalRead(True) = 0) And (_socket.Available = 0)) Then
            result = 0
          End If
          readAttemptCount += 1
        Loop
        result = 0
        _socket.Blocking = False

      Else
        'No more data is available
        result = 0
      End If
    End If

    Return result

  End Function

  '*************************************************************************
  'InputBufferSize
  'This method returns the current size of the internal input buffer
  '*************************************************************************
  Public Function InputBufferSize() As Integer Implements IDevice.InputBufferSize

    Dim size As Integer = 0

    If (_inputBuffer Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Internal input buffer is nothing", 0, _errorInfo, -1)
      Return size
    End If

    size = _inputBuffer.GetCount

    Return size

  End Function

  '*************************************************************************
  'ReadFromInputBuffer
  'This method returns the requested number of bytes from the input buffer
  'Returns 0 on success
  '*************************************************************************
  Public Function ReadFromInputBuffer(ByRef inputData As Byte(), ByVal bytesToRead As Integer) As Integer Implements IDevice.ReadFromInputBuffer

    Dim result As Integer = 1

    ' Validate that the input buffer is setup.
    If (_inputBuffer Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Internal input buffer is nothing", 0, _errorInfo, -1)
      Return result
    End If

    If (_inputBuffer.GetCount < bytesToRead) Then
      bytesToRead = _inputBuffer.GetCount
    End If

    'Read the requested data.
    inputData = _inputBuffer.ReadFromQueue(bytesToRead)

    If (inputData Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Failed reading ", CStr(bytesToRead), " from queue", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
      Return result
    End If

    result = 0
    Return result

  End Function

  '*************************************************************************
  'Connected
  'This method is used to check if the websocket is currently connected 
  'Returns true if the socket is connected
  '*************************************************************************
  Public Function Connected() As Boolean Implements IDevice.Connected
    Return _connected
  End Function

  '*************************************************************************
  'Disconnect
  'This method is used to disconnect from the websocket
  'Returns 0 on success
  '*************************************************************************
  Public Function Disconnect() As Integer Implements IDevice.Disconnect

    Dim result As Integer = 1

    'Validate that all the objects are setup

    If (_webSocket Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Serial port object is nothing", 0, _errorInfo, -1)
      Return result
    End If

    Try
      ' close the websocket operation. 
      Dim cts As Object = New CancellationTokenSource
      cts.CancelAfter(_connectionInfo.ConnectTimeout)

      _webSocket.CloseAsync(WebSocketCloseStatus.NormalClosure, "Disconnect", cts.Token).Wait()

      _connected = False
      result = 0

    Catch ex As Exception
      ApplicationLog.LogException(ex, 0, _errorInfo, -1)

    End Try

    Return result

  End Function

  Public Function ShutdownSocket() As Integer
    Dim result As Integer = 1

    'Validate that all the objects are setup

    If (_webSocket Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Serial port object is nothing", 0, _errorInfo, -1)
      Return result
    End If

    Try
      ' close the websocket operation. 
      Dim cts As Object = New CancellationTokenSource
      cts.CancelAfter(_connectionInfo.ConnectTimeout)

      _webSocket.CloseAsync(WebSocketCloseStatus.Empty, Nothing, cts.Token).Wait()

      result = 0

    Catch ex As Exception
      ApplicationLog.LogException(ex, 0, _errorInfo, -1)

    End Try

    Return result

  End Function


  ''------------------------------------------------------------------------------------------------------
  '' Get Connection Indentifier
  '' This method returns a string that identifies the connection.
  '' ----------------------------------------------------------------------------------------------------
  Public Function GetConnectionIdentifier() As String Implements IDevice.GetConnectionIdentifier

    Dim identifier As String = ""

    If (_socketNumber > 0) Then
      identifier = _socketNumber
    End If

    Return identifier

  End Function

  Public Function GetConnectionString() As String Implements IDevice.GetConnectionString

    Dim connectionString As String = ""

    If (_connectionInfo Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Connection info object is nothing", 0, _errorInfo, -1)
      Return connectionString
    End If

    If (_isListenerDevice) Then
      'Make sure the connected socket is still active
      If (IsSocketIntact()) Then
        connectionString = _connectionInfo.ToString
      End If
    Else
      connectionString = _connectionInfo.ToString()
    End If

    Return connectionString

  End Function

  Public Enum LogCommunicationsType As Integer

    LogSentData = 0
    LogReadData = 1

  End Enum

  Public Sub LogData(ByVal logType As LogCommunicationsType, ByVal header As String, ByVal data As String, ByVal trailor As String)

    ' Make sure that a non nothing packet was passed 

    If (data Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
      Return
    End If

    ' Make sure the device object is not nothing

    If (_webSocket Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Device object is nothing", 0, _errorInfo, -1)
      Return
    End If

    ' Make sure the communications log object is not nothing

    If (_communicationsLog Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Communications log object is nothing", 0, _errorInfo, -1)
      Return
    End If

    ' Check to see if a sanitisation function exists
    If (Not _sanitisePacketMethod Is Nothing) Then
      _sanitisePacketMethod(data, data)
    End If

    Select Case logType
      'Now perform the requested logging action

      Case LogCommunicationsType.LogSentData

        _communicationsLog.LogSentData(_connectionInfo.ToString(), Zenvito.Library.Common.TextUtils.Concatenate(header, data, trailor, "", "", "", "", "", "", "", "", "", "", "", ""))

      Case LogCommunicationsType.LogReadData


        _communicationsLog.LogReadData(_connectionInfo.ToString(), Zenvito.Library.Common.TextUtils.Concatenate(header, data, trailor, "", "", "", "", "", "", "", "", "", "", "", ""))

    End Select

  End Sub

    Public Delegate Function SanitisePacket(ByVal inputPacket As String, ByRef outputPacket As String) As Integer

    Private _sanitisePacketMethod As SanitisePacket

    Public Sub LogData(ByVal logType As LogCommunicationsType, ByVal header As Byte(), ByVal data As Byte(), ByVal trailor As Byte(), Optional ByVal checkCharacter As Byte() = Nothing)

    ' Make sure that a non nothing packet was passed 

    If (data Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
      Return
    End If

    ' Make sure the device object is not nothing

    If (_webSocket Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Device object is nothing", 0, _errorInfo, -1)
      Return
    End If

    ' Make sure the communications log object is not nothing

    If (_communicationsLog Is Nothing) Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Communications log object is nothing", 0, _errorInfo, -1)
      Return
    End If

    trailor = ByteArrayUtils.Concatenate(trailor, checkCharacter, Nothing)

    Select Case logType
      'Now perform the requested logging action

      Case LogCommunicationsType.LogSentData

        _communicationsLog.LogSentData(_connectionInfo.ToString(), ByteArrayUtils.Concatenate(header, data, trailor))

      Case LogCommunicationsType.LogReadData

        _communicationsLog.LogReadData(_connectionInfo.ToString(), ByteArrayUtils.Concatenate(header, data, trailor))

    End Select

  End Sub

  Public ReadOnly Property ErrorInformation As Zenvito.Library.Common.ErrorInfo Implements IDevice.ErrorInformation
    Get
      If (_errorInfo Is Nothing) Then
        Return New Zenvito.Library.Common.ErrorInfo()
      Else
        Return _errorInfo.GetCopy
      End If
    End Get
  End Property

  Public ReadOnly Property IsMarkedForDeletion As Boolean
    Get
      Return _markedForDeletion
    End Get
  End Property

  Public Property IsListenerDevice As Boolean
    Get
      Return _isListenerDevice
    End Get
    Set(ByVal value As Boolean)
      _isListenerDevice = value
    End Set
  End Property

End Class
