' Wraps one concrete device behind the IDevice interface and adds connection and traffic logging.
' A constructor picks the inner device from the parameter type: serial, plain socket, or encrypted
' socket when the socket parameters ask for encryption. It also creates the CommunicationsLog that
' records connection events and sanitised packets. Each IDevice member forwards to the inner
' device, and when that call fails the inner error information is copied into _errorInfo, which
' ErrorInformation hands out as a copy. If a constructor got Nothing, no inner device exists;
' later calls then yield FAIL, False, zero or an empty string, and most also log a failure.
Imports System.Net.Sockets
Imports System.Text
Imports Zenvito.Library.Common

Public Class Device
    Implements IDevice
    ''' <summary>
    ''' The inner device that all IDevice calls forward to; it stays Nothing when a constructor
    ''' received Nothing parameters.
    ''' </summary>
    Private _device As IDevice
    ''' <summary>
    ''' Set from the inner device after a failed Configure, Connect, Send, Receive or Disconnect; a
    ''' later success does not clear it.
    ''' </summary>
    Private _errorInfo As ErrorInfo
    Private _communicationsLog As CommunicationsLog


    ''' <summary>
    ''' The two-argument constructors log connection events and traffic without obscuring; the
    ''' five-argument ones take those three switches explicitly.
    ''' </summary>
    Public Sub New(connectionInfo As SerialDeviceParameters, sanitisePacketMethod As SanitisePacket)
        If (connectionInfo Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Failure, "Null value(s) passed", 0, _errorInfo)
        Else
            _device = New SerialDevice(connectionInfo)
            _sanitisePacketMethod = sanitisePacketMethod
            _communicationsLog = New CommunicationsLog(True, True, False)
        End If
    End Sub

    Public Sub New(connectionInfo As SerialDeviceParameters, sanitisePacketMethod As SanitisePacket, logConnection As Boolean, logTraffic As Boolean, obscureLog As Boolean)
        If (connectionInfo Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Failure, "Null value(s) passed", 0, _errorInfo)
        Else
            _device = New SerialDevice(connectionInfo)
            _sanitisePacketMethod = sanitisePacketMethod
            _communicationsLog = New CommunicationsLog(logConnection, logTraffic, obscureLog)
        End If
    End Sub

    Public Sub New(connectionInfo As SocketDeviceParameters, sanitisePacketMethod As SanitisePacket)
        If (connectionInfo Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Failure, "Null value(s) passed", 0, _errorInfo)
        Else
            If (connectionInfo.Encrypted) Then
                _device = New EncryptedSocketDevice(connectionInfo)
            Else
                _device = New SocketDevice(connectionInfo)
            End If
            _sanitisePacketMethod = sanitisePacketMethod
            _communicationsLog = New CommunicationsLog(True, True, False)
        End If
    End Sub

    Public Sub New(connectionInfo As SocketDeviceParameters, sanitisePacketMethod As SanitisePacket, logConnection As Boolean, logTraffic As Boolean, obscureLog As Boolean)
        If (connectionInfo Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Failure, "Null value(s) passed", 0, _errorInfo)
        Else
            If (connectionInfo.Encrypted) Then
                _device = New EncryptedSocketDevice(connectionInfo)
            Else
                _device = New SocketDevice(connectionInfo)
            End If
            _sanitisePacketMethod = sanitisePacketMethod
            _communicationsLog = New CommunicationsLog(logConnection, logTraffic, obscureLog)
        End If
    End Sub

#Region "Methods"


    Public Function Configure() As Integer Implements IDevice.Configure
        Dim retVal As Integer = FAIL

        If (_device Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Failure, "Device object is nothing", 0, _errorInfo)
        Else
            If (_device.Configure() <> PASS) Then
                _errorInfo = _device.ErrorInformation
            Else
                retVal = PASS
            End If
        End If

        Return retVal
    End Function

    Public Sub FlushInputBuffer(flushLogicalBufferAlso As Boolean) Implements IDevice.FlushInputBuffer
        If (_device Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Failure, "Device object is nothing", 0, _errorInfo)
        Else
            _device.FlushInputBuffer(flushLogicalBufferAlso)
        End If
    End Sub

    Public Sub FlushOutputBuffer() Implements IDevice.FlushOutputBuffer
        If (_device Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Failure, "Device object is nothing", 0, _errorInfo)
        Else
            _device.FlushOutputBuffer()
        End If
    End Sub


    ''' <summary>
    ''' A socket device marked as a listener is logged as waiting for an incoming connection rather
    ''' than as an outgoing attempt, while serial devices always take the outgoing path. TypeOf ...
    ''' Is also matches classes derived from SocketDevice.
    ''' </summary>
    Public Function Connect() As Integer Implements IDevice.Connect
        Dim retVal As Integer = FAIL
        Dim retCode As Integer = PASS
        Dim socketDev As SocketDevice = Nothing
        Dim isListenerSocket As Boolean = False

        If (_device Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Failure, "Device object is nothing", 0, _errorInfo)
        Else
            If (TypeOf (_device) Is SocketDevice) Then
                socketDev = TryCast(_device, SocketDevice)
                If (socketDev IsNot Nothing) Then
                    If (socketDev.IsListenerDevice) Then
                        isListenerSocket = True
                    End If
                End If
            Else
                isListenerSocket = False
            End If

            If (isListenerSocket = True) Then
                _communicationsLog.LogWaitBeginConnection(_device.GetConnectionString())
            Else
                _communicationsLog.LogBeginConnection(_device.GetConnectionString())
            End If
            ' On failure, the error is copied before the failure entry is logged. On success, the
            ' log entry adds the inner device's connection identifier to the connection string.
            retCode = _device.Connect()
            If (retCode <> PASS) Then
                _errorInfo = _device.ErrorInformation
                _communicationsLog.LogConnectionFailed(_device.GetConnectionString())
            Else
                If (isListenerSocket = True) Then
                    _communicationsLog.LogWaitConnected(_device.GetConnectionString(), _device.GetConnectionIdentifier())
                Else
                    _communicationsLog.LogConnected(_device.GetConnectionString(), _device.GetConnectionIdentifier())
                End If

                retVal = PASS
            End If
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Passes the bytes on unchanged and writes no traffic entry; traffic reaches the log only
    ''' through LogData.
    ''' </summary>
    Public Function Send(outgoingData As Byte()) As Integer Implements IDevice.Send
        Dim retVal As Integer = FAIL
        Dim retCode As Integer = FAIL

        If (_device Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Failure, "Device object is nothing", 0, _errorInfo)
        Else
            If (_device.Send(outgoingData) <> PASS) Then
                _errorInfo = _device.ErrorInformation
            Else
                retCode = PASS
            End If
            retVal = retCode
        End If

        Return retVal
    End Function


    Public Function Receive() As Integer Implements IDevice.Receive
        Dim retVal As Integer = FAIL

        If (_device Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Failure, "Device object is nothing", 0, _errorInfo)
        Else
            If (_device.Receive() <> PASS) Then
                _errorInfo = _device.ErrorInformation
            Else
                retVal = PASS
            End If
        End If

        Return retVal
    End Function


    ''' <summary>
    ''' Returns 0 when there is no inner device, so a caller polling this value sees an empty buffer
    ''' rather than an error code.
    ''' </summary>
    Public Function InputBufferSize() As Integer Implements IDevice.InputBufferSize
        Dim retVal As Integer = 0

        If (_device Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Failure, "Device object is nothing", 0, _errorInfo)
        Else
            retVal = _device.InputBufferSize()
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' The inner return code is passed straight back, and unlike Send and Receive, no error
    ''' information is copied into _errorInfo here.
    ''' </summary>
    Public Function ReadFromInputBuffer(ByRef inputData As Byte(), bytesToRead As Integer) As Integer Implements IDevice.ReadFromInputBuffer
        Dim retVal As Integer = FAIL

        If (_device Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Failure, "Device object is nothing", 0, _errorInfo)
        Else
            retVal = _device.ReadFromInputBuffer(inputData, bytesToRead)
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' The close is logged only after the inner disconnect succeeds. If no communications log
    ''' exists, the inner Disconnect is not called at all and FAIL is returned.
    ''' </summary>
    Public Function Disconnect() As Integer Implements IDevice.Disconnect
        Dim retVal As Integer = FAIL

        If (_device Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Failure, "Device object is nothing", 0, _errorInfo)
        Else
            If (_communicationsLog Is Nothing) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Failure, "Communications log object is nothing", 0, _errorInfo)
            Else
                If (_device.Disconnect() <> PASS) Then
                    _errorInfo = _device.ErrorInformation
                Else
                    _communicationsLog.LogConnectionClosed(_device.GetConnectionString(), _device.GetConnectionIdentifier())
                    retVal = PASS
                End If
            End If
        End If

        Return retVal
    End Function

    Public Function GetConnectionIdentifier() As String Implements IDevice.GetConnectionIdentifier
        Dim retVal As String = ""

        If (_device Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Failure, "Device object is nothing", 0, _errorInfo)
        Else
            retVal = _device.GetConnectionIdentifier()
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Unlike the other members, a missing inner device gives False here without a log entry.
    ''' </summary>
    Public Function Connected() As Boolean Implements IDevice.Connected
        Dim retVal As Boolean = False

        If (_device IsNot Nothing) Then
            retVal = _device.Connected()
        End If

        Return retVal
    End Function

    Public Function GetConnectionString() As String Implements IDevice.GetConnectionString
        Dim retVal As String = ""

        If (_device Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Failure, "device object is nothing", 0, _errorInfo)
        Else
            retVal = _device.GetConnectionString()
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Logs text traffic as header + data + trailor under the device's connection identifier. The
    ''' sanitiser receives data both as input and as its ByRef output, so whatever it writes
    ''' replaces data before concatenation. With no sanitiser, the text is logged as given.
    ''' </summary>
    Public Sub LogData(logType As LogCommunicationsType, header As String, data As String, trailor As String)
        If (data Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Failure, "Null value(s) passed", 0, _errorInfo)
        Else
            If (_device Is Nothing) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Failure, "Device object is nothing", 0, _errorInfo)
            Else
                If (_communicationsLog Is Nothing) Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Failure, "Communications log object is nothing", 0, _errorInfo)
                Else
                    If (_sanitisePacketMethod IsNot Nothing) Then
                        _sanitisePacketMethod(data, data)
                    End If

                    ' A logType outside the two listed values writes nothing.
                    Select Case (logType)
                        Case LogCommunicationsType.LogSentData
                            _communicationsLog.LogSentData(_device.GetConnectionIdentifier(), TextUtils.Concatenate(header, data, trailor))
                        Case LogCommunicationsType.LogReadData
                            _communicationsLog.LogReadData(_device.GetConnectionIdentifier(), TextUtils.Concatenate(header, data, trailor))
                    End Select
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The optional check character is appended to the trailer first, and the data is decoded as
    ''' UTF-8 only so the sanitiser can read it. When the sanitiser leaves its output empty, the
    ''' original bytes are logged unchanged; otherwise its text is re-encoded as UTF-8 and replaces
    ''' them, possibly with a different length.
    ''' </summary>
    Public Sub LogData(logType As LogCommunicationsType, header As Byte(), data As Byte(), trailor As Byte(), Optional checkCharacter As Byte() = Nothing)
        If (data Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Failure, "Null value(s) passed", 0, _errorInfo)
        Else
            If (_device Is Nothing) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Failure, "Device object is nothing", 0, _errorInfo)
            Else
                If (_communicationsLog Is Nothing) Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Failure, "Communications log object is nothing", 0, _errorInfo)
                Else
                    Dim sanitisedPacket As String = ""

                    trailor = ByteArrayUtils.Concatenate(trailor, checkCharacter, Nothing)
                    If (_sanitisePacketMethod IsNot Nothing) Then
                        _sanitisePacketMethod(Encoding.UTF8.GetString(data), sanitisedPacket)
                        If (Not String.IsNullOrEmpty(sanitisedPacket)) Then
                            data = TextUtils.GetUtf8ByteArray(sanitisedPacket)
                        End If
                    End If

                    Select Case (logType)
                        Case LogCommunicationsType.LogSentData
                            _communicationsLog.LogSentData(_device.GetConnectionIdentifier(), ByteArrayUtils.Concatenate(header, data, trailor))
                        Case LogCommunicationsType.LogReadData
                            _communicationsLog.LogReadData(_device.GetConnectionIdentifier(), ByteArrayUtils.Concatenate(header, data, trailor))
                    End Select
                End If
            End If
        End If
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Returns a copy so callers cannot change the stored error. When nothing has failed yet, a new
    ''' empty ErrorInfo is returned instead of Nothing.
    ''' </summary>
    Public ReadOnly Property ErrorInformation As ErrorInfo Implements IDevice.ErrorInformation
        Get
            If (_errorInfo Is Nothing) Then
                Return New ErrorInfo
            Else
                Return _errorInfo.GetCopy()
            End If
        End Get
    End Property

    ''' <summary>
    ''' Only socket devices carry this flag; serial devices and a missing inner device report False.
    ''' </summary>
    Public ReadOnly Property IsMarkedForDeletion As Boolean
        Get
            Dim retVal As Boolean
            Dim socketDev As SocketDevice = Nothing

            If (TypeOf (_device) Is SocketDevice) Then
                socketDev = TryCast(_device, SocketDevice)
                If (socketDev IsNot Nothing) Then
                    retVal = socketDev.IsMarkedForDeletion
                End If
            Else
                retVal = False
            End If

            Return retVal
        End Get
    End Property
#End Region

#Region "Constants, enumerations, variables and types"

    Public Enum LogCommunicationsType
        LogSentData
        LogReadData
    End Enum

    ''' <summary>
    ''' Supplied by the owner to rewrite packet text before it is logged; LogData does not look at
    ''' its Integer result.
    ''' </summary>
    Public Delegate Function SanitisePacket(inputPacket As String, ByRef outputPacket As String) As Integer
    ''' <summary>
    ''' May be Nothing; both LogData overloads check before calling it.
    ''' </summary>
    Private _sanitisePacketMethod As SanitisePacket

#End Region

End Class
