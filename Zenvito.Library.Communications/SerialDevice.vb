' Wraps a System.IO.Ports.SerialPort as an IDevice whose methods return 0 on success and 1 on
' failure, and log problems instead of throwing them. Configure builds and sets up the port from
' the SerialDeviceParameters given to the constructor. Connect then opens it with retries, and
' Send, Receive and Disconnect act on the open port. Receive moves whatever the driver holds into
' a private GenericQueue, and callers take bytes from it with InputBufferSize and
' ReadFromInputBuffer. Failures go through ApplicationLog with the shared _errorInfo object, which
' ErrorInformation hands back to callers.
Imports System.IO.Ports
Imports System.Threading
Imports Zenvito.Library.Common

''' <summary>
''' Class that abstracts the serialport handling. All data access should be through this class
''' </summary>
Friend Class SerialDevice : Implements IDevice

#Region " Private data "

    ''' <summary>
    ''' Logical receive queue. InternalRead appends each chunk taken from the driver,
    ''' ReadFromInputBuffer removes bytes from the front, and FlushInputBuffer can empty it. It
    ''' stays Nothing when the constructor got no parameters.
    ''' </summary>
    Private _inputBuffer As GenericQueue
    ''' <summary>
    ''' Set only by the constructor. When it is Nothing, nearly every method logs and returns
    ''' failure before touching the port.
    ''' </summary>
    Private _connectionInfo As SerialDeviceParameters
    ''' <summary>
    ''' Created by Configure and Nothing until then, so Configure must run before Connect, Send,
    ''' Receive or either flush can work.
    ''' </summary>
    Private _port As SerialPort
    ''' <summary>
    ''' Passed to every ApplicationLog call in this class and exposed through ErrorInformation.
    ''' </summary>
    Private _errorInfo As ErrorInfo
    ''' <summary>
    ''' Set True only when Connect opens the port, and back to False only when Disconnect closes it
    ''' without error. The port's own open state is never consulted.
    ''' </summary>
    Private _connected As Boolean = False

#End Region 'Private data

#Region " Constructors "

    ''' <summary>
    ''' Initializes a new instance of the SerialDevice class
    ''' </summary>
    Public Sub New(connectionInfo As SerialDeviceParameters)
        ' A missing parameter object is logged, not thrown. Both _connectionInfo and _inputBuffer
        ' stay Nothing, so later calls fail through their own checks.
        If connectionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Null value(s) passed", 0, _errorInfo, -1)
        Else
            _connectionInfo = connectionInfo
            _inputBuffer = New GenericQueue()
        End If
    End Sub

#End Region 'Constructors

#Region " Private functions "

    ''' <summary>
    ''' Internal connect function
    ''' </summary>
    Private Function InternalConnect() As Integer

        ' Starts as failure (1) and becomes 0 only once Open returns without throwing.
        Dim returnValue As Integer = 1

        If _connectionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Connection info object is nothing", 0, _errorInfo, -1)
        ElseIf _port Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Serial port object is nothing", 0, _errorInfo, -1)
        Else
            Try
                ' Every exception type caught here is logged and turned into a 1, so Connect sees
                ' a plain failure and can try again.
                _port.Open()
                returnValue = 0
            Catch ex As UnauthorizedAccessException
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            Catch ex As System.ArgumentOutOfRangeException
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            Catch ex As ArgumentException
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            Catch ex As System.IO.IOException
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            Catch ex As InvalidOperationException
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            End Try
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Internal send function
    ''' </summary>
    Private Function InternalSend(outputData As Byte()) As Integer

        Dim returnValue As Integer = 1

        If outputData Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf _connectionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Connection info object is nothing", 0, _errorInfo, -1)
        ElseIf _port Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Serial port object is nothing", 0, _errorInfo, -1)
        Else
            Try
                ' Writes the whole array in one call. With a WriteTimeout set, a write that cannot
                ' finish in time raises the TimeoutException handled below.
                _port.Write(outputData, 0, outputData.Length)
                returnValue = 0
            Catch ex As InvalidOperationException
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            Catch ex As ArgumentNullException
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            Catch ex As TimeoutException
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                ' A write timeout counts as failure here, since the unsent remainder is not
                ' written and Send must not report success.
                returnValue = 1
            End Try
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Internal read function
    ''' </summary>
    Private Function InternalRead() As Integer

        Dim returnValue As Integer = 1

        If _inputBuffer Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Internal input buffer is nothing", 0, _errorInfo, -1)
        ElseIf _connectionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Connection info object is nothing", 0, _errorInfo, -1)
        ElseIf _port Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Serial port object is nothing", 0, _errorInfo, -1)
        ElseIf _inputBuffer Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Internal input buffer is nothing", 0, _errorInfo, -1)
        ElseIf _port.BytesToRead > 0 Then
            ' Snapshot of the driver count. It sizes the array and, on a timeout, decides how much
            ' of it to keep.
            Dim numBytesToRead As Integer = _port.BytesToRead
            Dim inputB(numBytesToRead - 1) As Byte
            Dim count As Integer = 0
            Try
                ' Read may return fewer bytes than asked; with 10 waiting it can return 6.
                count = _port.Read(inputB, 0, numBytesToRead)
                If count > 0 Then
                    ' Trims the array to the bytes actually read. With count 6, the queued array
                    ' holds indices 0 to 5 and no trailing zeros.
                    ReDim Preserve inputB(0 To count - 1)
                    _inputBuffer.AddToQueue(inputB)
                End If

                ' A read that returns 0 bytes still counts as success, with nothing queued.
                returnValue = 0
            Catch ex As InvalidOperationException
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            Catch ex As ArgumentNullException
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            Catch ex As System.ArgumentOutOfRangeException
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            Catch ex As ArgumentException
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            Catch ex As TimeoutException
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                ' After a timeout, if the driver now holds fewer bytes than the snapshot, the
                ' difference is kept. With 10 in the snapshot and 4 still waiting, the first 6
                ' array entries are queued and the call reports success; otherwise it stays a
                ' failure.
                If _port.BytesToRead < numBytesToRead Then
                    ReDim Preserve inputB(0 To numBytesToRead - _port.BytesToRead - 1)
                    _inputBuffer.AddToQueue(inputB)
                    returnValue = 0
                End If
            End Try

        Else
            returnValue = 0
        End If

        Return returnValue

    End Function

#End Region 'Private functions

#Region " Public functions "

    ''' <summary>
    ''' Configures the device
    ''' </summary>
    Public Function Configure() As Integer Implements IDevice.Configure

        Dim returnValue As Integer = 1

        If _connectionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Connection info object is nothing", 0, _errorInfo, -1)
        Else
            Try
                ' A new SerialPort is built on every call from the stored parameters. It is only
                ' set up here; Connect opens it later.
                _port = New SerialPort(_connectionInfo.ComPort)
                _port.BaudRate = _connectionInfo.BaudRate

                ' DataBits8, its aliases and any value outside the enum all fall to Case Else and
                ' give 8.
                Select Case _connectionInfo.Databits
                    Case SerialDeviceParameters.SerialDataBits.DataBits4
                        _port.DataBits = 4
                    Case SerialDeviceParameters.SerialDataBits.DataBits5
                        _port.DataBits = 5
                    Case SerialDeviceParameters.SerialDataBits.DataBits6
                        _port.DataBits = 6
                    Case SerialDeviceParameters.SerialDataBits.DataBits7
                        _port.DataBits = 7
                    Case Else
                        _port.DataBits = 8
                End Select

                ' Odd has no case of its own, so it lands in Case Else along with any unknown
                ' value.
                Select Case _connectionInfo.Parity
                    Case SerialDeviceParameters.SerialParity.Even
                        _port.Parity = System.IO.Ports.Parity.Even
                    Case SerialDeviceParameters.SerialParity.Mark
                        _port.Parity = System.IO.Ports.Parity.Mark
                    Case SerialDeviceParameters.SerialParity.None
                        _port.Parity = System.IO.Ports.Parity.None
                    Case SerialDeviceParameters.SerialParity.Space
                        _port.Parity = System.IO.Ports.Parity.Space
                    Case Else
                        _port.Parity = System.IO.Ports.Parity.Odd
                End Select

                ' StopBit2, its aliases and anything unrecognised get StopBits.Two.
                Select Case _connectionInfo.Stopbit
                    Case SerialDeviceParameters.SerialStopBit.StopBit1
                        _port.StopBits = System.IO.Ports.StopBits.One
                    Case SerialDeviceParameters.SerialStopBit.StopBit15
                        _port.StopBits = System.IO.Ports.StopBits.OnePointFive
                    Case Else
                        _port.StopBits = System.IO.Ports.StopBits.Two
                End Select

                ' DtrDsr and its alias FlowControl_RTS have no case, so they land in Case Else and
                ' get RequestToSend, the same as RtsCts.
                Select Case _connectionInfo.FlowControl
                    Case SerialDeviceParameters.SerialFlowControl.None
                        _port.Handshake = System.IO.Ports.Handshake.None
                    Case SerialDeviceParameters.SerialFlowControl.XonXoff
                        _port.Handshake = System.IO.Ports.Handshake.XOnXOff
                    Case SerialDeviceParameters.SerialFlowControl.RtsCts
                        _port.Handshake = System.IO.Ports.Handshake.RequestToSend
                    Case Else
                        _port.Handshake = System.IO.Ports.Handshake.RequestToSend
                End Select

                ' Applied before Open, since SerialPort rejects a ReadBufferSize change on an open
                ' port. Both timeouts are in milliseconds.
                _port.ReadBufferSize = 8192
                _port.ReadTimeout = _connectionInfo.MaxReadTimeout
                _port.WriteTimeout = _connectionInfo.MaxWriteTimeout
                returnValue = 0
            Catch ex As System.IO.IOException
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            Catch ex As ArgumentOutOfRangeException
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            Catch ex As Exception
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            End Try
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Flush the input data
    ''' </summary>
    Public Sub FlushInputBuffer(flushLogicalBufferAlso As Boolean) Implements IDevice.FlushInputBuffer

        If _connectionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Connection info object is nothing", 0, _errorInfo, -1)
            Return
        End If

        If _port Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Serial port object is nothing", 0, _errorInfo, -1)
            Return
        End If

        ' Empties the logical queue by reading out exactly its current count and dropping the
        ' result. The earlier checks return first when the port is missing, so the queue is not
        ' flushed then.
        If flushLogicalBufferAlso Then
            If _inputBuffer Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Internal input buffer is nothing", 0, _errorInfo, -1)
            Else
                Dim inputBufferCount As Integer = _inputBuffer.GetCount
                _inputBuffer.ReadFromQueue(inputBufferCount)
            End If
        End If

        Try
            ' Discards bytes the driver has received but Receive has not yet moved into the queue.
            ' SerialPort throws InvalidOperationException on a closed port, and that is logged.
            _port.DiscardInBuffer()
        Catch ex As System.IO.IOException
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)
        Catch ex As InvalidOperationException
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)
        End Try

    End Sub

    ''' <summary>
    ''' Flush the output data
    ''' </summary>
    Public Sub FlushOutputBuffer() Implements IDevice.FlushOutputBuffer

        If _connectionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Connection info object is nothing", 0, _errorInfo, -1)
            Return
        End If

        If _port Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Serial port object is nothing", 0, _errorInfo, -1)
            Return
        End If

        Try
            ' Drops bytes still waiting in the driver's transmit buffer, so data handed to Send
            ' but not yet transmitted is lost.
            _port.DiscardOutBuffer()
        Catch ex As System.IO.IOException
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)
        Catch ex As InvalidOperationException
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)
        End Try

    End Sub

    ''' <summary>
    ''' Connects the device
    ''' </summary>
    Public Function Connect() As Integer Implements IDevice.Connect

        Dim returnValue As Integer = 1
        Dim connectionAttempts As Integer = 0

        If _connectionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Connection info object is nothing", 0, _errorInfo, -1)
        Else
            ' A zero or negative attempt count is rejected before any open is tried, so Connect
            ' returns 1 without touching the port.
            If _connectionInfo.ConnectionAttempts <= 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, _
                    TextUtils.Concatenate( _
                    "Invalid connection attempts value (", _connectionInfo.ConnectionAttempts, ")", _
                    "", "", "", "", "", "", "", "", "", "", "", ""), _
                     0, _errorInfo, -1)
            Else
                ' Tries to open up to ConnectionAttempts times, with no pause between tries, and
                ' stops at the first success. With 3 attempts and a busy port, Open is called
                ' three times and each failure is logged.
                Do While (connectionAttempts < _connectionInfo.ConnectionAttempts) And (returnValue = 1)

                    If InternalConnect() = 0 Then
                        returnValue = 0
                        _connected = True
                    Else
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, _
                            TextUtils.Concatenate( _
                            "Failed connecting to COM Port (", _
                            _connectionInfo.ComPort, ")", _
                            "", "", "", "", "", "", "", "", "", "", "", ""), _
                             0, _errorInfo, -1)
                    End If

                    connectionAttempts += 1

                Loop
            End If
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Sends the data
    ''' </summary>
    Public Function Send(outgoingData As Byte()) As Integer Implements IDevice.Send

        Dim returnValue As Integer = 1
        Dim sendAttempts As Integer = 0

        If outgoingData Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf _connectionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Connection info object is nothing", 0, _errorInfo, -1)
        ElseIf _port Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Serial port object is nothing", 0, _errorInfo, -1)
        ElseIf _connectionInfo.SendAttempts <= 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, _
                TextUtils.Concatenate( _
                "Send attempts value is invalid (", _connectionInfo.SendAttempts, ")", _
                "", "", "", "", "", "", "", "", "", "", "", ""), _
                 0, _errorInfo, -1)
        Else
            If InternalSend(outgoingData) = 0 Then
                ' Write can return while bytes still sit in the driver; BytesToWrite shows whether
                ' any remain.
                If _port.BytesToWrite > 0 Then
                    ' Polls the transmit buffer, sleeping MaxWriteTimeout milliseconds before each
                    ' check. With SendAttempts 3 and the default 10000, Send can wait 30 seconds
                    ' before logging a timeout and returning 1.
                    Do While (sendAttempts < _connectionInfo.SendAttempts) And (returnValue = 1)
                        'wait for data to be sent...
                        If _connectionInfo.MaxWriteTimeout > 0 Then
                            Thread.Sleep(_connectionInfo.MaxWriteTimeout)
                        End If
                        If _port.BytesToWrite = 0 Then
                            returnValue = 0
                        End If
                        sendAttempts += 1
                    Loop
                    If returnValue = 1 Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, _
                        "Timed out waiting for send of data to complete", _
                             0, _errorInfo, -1)
                    End If
                Else
                    returnValue = 0
                End If
            End If
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Reads the data
    ''' </summary>
    Public Function Receive() As Integer Implements IDevice.Receive

        Dim returnValue As Integer = 1
        Dim readAttempts As Integer = 0

        If _connectionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Connection info object is nothing", 0, _errorInfo, -1)
        ElseIf _port Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Serial port object is nothing", 0, _errorInfo, -1)
        ElseIf _connectionInfo.ReadAttempts <= 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, _
                TextUtils.Concatenate( _
                "Read attempts value is invalid (", _connectionInfo.ReadAttempts, ")", _
                "", "", "", "", "", "", "", "", "", "", "", ""), _
                 0, _errorInfo, -1)
        Else

            ' Only a failed first read leaves the result at 1. Once it succeeds, Receive reports 0
            ' whichever branch runs.
            If InternalRead() = 0 Then
                If _port.BytesToRead > 0 Then
                    ' Each pass sleeps MaxReadTimeout milliseconds and reads again. The loop ends
                    ' once a read succeeds with the driver empty, or after ReadAttempts passes;
                    ' with ReadAttempts 4 and 250 ms, that is at most one second of sleeping.
                    Do While (readAttempts < _connectionInfo.ReadAttempts) And (returnValue = 1)
                        'wait for data to be read...
                        If _connectionInfo.MaxReadTimeout > 0 Then
                            Thread.Sleep(_connectionInfo.MaxReadTimeout)
                        End If
                        If (InternalRead() = 0) And (_port.BytesToRead = 0) Then
                            returnValue = 0
                        End If
                        readAttempts += 1
                    Loop
                    returnValue = 0
                Else
                    returnValue = 0
                End If
            End If

        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Gives the length of the input buffer
    ''' </summary>
    Public Function InputBufferSize() As Integer Implements IDevice.InputBufferSize

        Dim count As Integer = 0

        If _inputBuffer Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Internal input buffer is nothing", 0, _errorInfo, -1)
        Else
            ' Counts only what the logical queue holds, not bytes still in the driver. Call
            ' Receive first to bring those in.
            count = _inputBuffer.GetCount
        End If

        Return count

    End Function

    ''' <summary>
    ''' Reads a specific length from the input buffer
    ''' </summary>
    Public Function ReadFromInputBuffer(ByRef inputData As Byte(), bytesToRead As Integer) As Integer Implements IDevice.ReadFromInputBuffer

        Dim returnValue As Integer = 1

        If _inputBuffer Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Internal input buffer is nothing", 0, _errorInfo, -1)
        Else
            ' A request larger than the queue is clamped: with 5 bytes queued and 8 requested, 5
            ' are read.
            If _inputBuffer.GetCount < bytesToRead Then
                bytesToRead = _inputBuffer.GetCount
            End If

            ' inputData is replaced by whatever ReadFromQueue returns, and a Nothing result counts
            ' as failure.
            inputData = _inputBuffer.ReadFromQueue(bytesToRead)

            If inputData Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, _
                    TextUtils.Concatenate( _
                    "Failed reading ", bytesToRead, " from queue", _
                    "", "", "", "", "", "", "", "", "", "", "", ""), _
                     0, _errorInfo, -1)
            Else
                returnValue = 0
            End If
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Disconnects the device
    ''' </summary>
    Public Function Disconnect() As Integer Implements IDevice.Disconnect

        Dim returnValue As Integer = 1

        If _port Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Serial port object is nothing", 0, _errorInfo, -1)
        Else
            Try
                ' _connected becomes False only when Close does not throw. Only IOException is
                ' caught here.
                _port.Close()
                _connected = False
                returnValue = 0
            Catch ex As System.IO.IOException
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            End Try
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Returns the connection indentifier
    ''' </summary>
    Public Function GetConnectionIdentifier() As String Implements IDevice.GetConnectionIdentifier

        Dim retValue As String = ""

        If _connectionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Connection info object is nothing", 0, _errorInfo, -1)
        Else
            ' The port name serves as the connection identifier.
            retValue = _connectionInfo.ComPort
        End If

        Return retValue

    End Function

    ''' <summary>
    ''' Returns the connection string
    ''' </summary>
    Public Function GetConnectionString() As String Implements IDevice.GetConnectionString

        Dim retvalue As String = ""

        If _connectionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Connection info object is nothing", 0, _errorInfo, -1)
        Else
            ' Uses the SerialDeviceParameters override, which lists port, baud rate, parity, data
            ' bits, stop bits and flow control.
            retvalue = _connectionInfo.ToString
        End If

        Return retvalue

    End Function

    ''' <summary>
    ''' Returns the connection status
    ''' </summary>
    Public Function Connected() As Boolean Implements IDevice.Connected

        ' Reflects only what Connect and Disconnect recorded.
        Return _connected

    End Function

    ''' <summary>
    ''' Returns a copy of the error information object in the device
    ''' </summary>
    Public ReadOnly Property ErrorInformation As ErrorInfo Implements IDevice.ErrorInformation
        Get
            ' Callers always receive an ErrorInfo object, a new one when none is held.
            If _errorInfo Is Nothing Then
                Return New ErrorInfo
            Else
                Return _errorInfo.GetCopy
            End If
        End Get
    End Property

#End Region 'Public functions

End Class 'SerialDevice
