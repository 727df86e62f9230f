' Implements IProtocol over a Device using framed packets: start byte, payload, end byte, then one
' check character. The receiver of a packet answers ACK (6) or NAK (21). InternalSendPacket frames
' and sends a payload, then waits up to AckTimeout for an ACK and resends on NAK up to
' SendAttempts times. InternalReadPacket polls the device one byte at a time through a state
' machine, checks the check character, and replies ACK, or NAK and restarts, up to
' MaximumNakCount. The public string and byte overloads convert with UTF-8 and delegate to these
' two. Failures are reported as ErrorInfo return codes plus application log entries.
Imports System.Text
Imports System.Windows.Forms
Imports Zenvito.Library.Common

Public Class IsoProtocol
    Implements IProtocol

    ''' <summary>
    ''' Bytes before the start byte are logged and dropped, and bytes up to the end byte form the
    ''' payload. The single byte after the end byte is the check character.
    ''' </summary>
    Private Enum ReadPacketState
        WaitStartIdentifier
        WaitEndIdentifier
        WaitCheckCharacter
        PacketRead
    End Enum

    Private _errorInfo As ErrorInfo
    Private _device As Device
    Private _parameters As IsoProcotocolParameters
    ''' <summary>
    ''' One-element arrays let the framing bytes be passed to LogData alongside the payload and
    ''' check-character arrays.
    ''' </summary>
    Private _headerIdentifier(0) As Byte
    Private _trailerIdentifier(0) As Byte
    ''' <summary>
    ''' When set, the payload header is parsed for logging only, so that encrypted payloads are
    ''' logged as a placeholder.
    ''' </summary>
    Private _usingPayRouterPackets As Boolean = False

    ''' <summary>
    ''' On Nothing input only a log entry is written and the fields stay unset. The Internal methods
    ''' then return PaymentsError from their Nothing checks.
    ''' </summary>
    Public Sub New(ByRef device As Device, ByRef parameters As IsoProcotocolParameters, ByVal usingPayRouterPackets As Boolean)
        If device Is Nothing Or parameters Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.important, "Null value(s) passed", , _errorInfo)
            Exit Sub
        End If

        _device = device
        _parameters = parameters
        ' The Int16 setting is narrowed to Byte, so a value outside 0–255 throws OverflowException
        ' here.
        _headerIdentifier(0) = _parameters.StartCharacter
        _trailerIdentifier(0) = _parameters.EndCharacter
        _usingPayRouterPackets = usingPayRouterPackets
    End Sub

    ''' <summary>
    ''' Resizes the output to one element and fills it. Only Lrc is computed, from the payload and
    ''' the end byte; the start byte is not included. Any other method is logged and returns
    ''' PaymentsError, which makes a send fail before transmitting and a read stop with an error.
    ''' </summary>
    Private Function CalculateCheckCharacters(ByVal packet() As Byte, ByRef calculatedCheckCharacters() As Byte) As Integer
        Dim returnValue As Integer = ErrorInfo.PaymentsError

        ' A read whose end byte directly follows its start byte still has a Nothing packet, so it
        ' lands here and ends with an error.
        If packet Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.important, "Null value(s) passed", , _errorInfo)
            Return returnValue
        End If

        ReDim calculatedCheckCharacters(0)

        Select Case _parameters.PacketValidationMethod
            Case IsoProcotocolParameters.PacketValidation.Lrc
                calculatedCheckCharacters(0) = CheckCharacters.CalculateLrc(packet, _trailerIdentifier(0))
                returnValue = ErrorInfo.NoError
            Case Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.important, TextUtils.Concatenate("Packet validation method (", CInt(_parameters.PacketValidationMethod), ")"), , _errorInfo)
        End Select

        Return returnValue
    End Function

    Private Function InternalReadPacket(ByRef packet() As Byte) As Integer
        Dim returnValue As Integer = ErrorInfo.PaymentsError
        Dim currentState As ReadPacketState = ReadPacketState.WaitStartIdentifier
        Dim timeout As DateTime
        Dim errorReadingPacket As Boolean = False
        Dim bufferRead(-1) As Byte
        Dim headerTrailerCheckCharacters(0) As Byte
        ' Counts bad packets received, starting at 1, and is compared with MaximumNakCount before
        ' each NAK.
        Dim nakCount As Integer = 1
        Dim packetLength As Integer = 0
        Dim ackIdentifier() As Byte = New Byte() {6} ' ACK
        Dim nakIdentifier() As Byte = New Byte() {21} ' NAK
        Dim inputBufferSize As Integer = 0
        Dim n As Integer = 0

        If _device Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.important, "Device object is nothing", , _errorInfo)
            Return returnValue
        End If

        If _parameters Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.important, "Parameters object is nothing", , _errorInfo)
            Return returnValue
        End If

        If Not _device.Connected Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.important, "Not connected", , _errorInfo)
            Return returnValue
        End If

        If _parameters.ReadPacketTimeout <= 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.important, TextUtils.Concatenate("Invalid read packet timeout value (", _parameters.ReadPacketTimeout, ")"), , _errorInfo)
            Return returnValue
        End If

        ' Zero is accepted: with zero or one, the first bad check character fails the read without
        ' any NAK.
        If _parameters.MaximumNakCount < 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.important, TextUtils.Concatenate("Invalid maximum nak count value (", _parameters.MaximumNakCount, ")"), , _errorInfo)
            Return returnValue
        End If

        ' The deadline is pushed forward whenever a start or end byte arrives, so it limits each
        ' phase, not the whole read. With 2000 ms, a sender may take up to 2000 ms to begin and
        ' another 2000 ms to reach the end byte. Payload bytes do not extend it.
        timeout = DateTime.Now.AddMilliseconds(_parameters.ReadPacketTimeout)
        ' Cleared so that ReDim Preserve grows the payload from empty and stale bytes from the
        ' caller cannot mix in.
        packet = Nothing

        Do Until errorReadingPacket = True Or currentState = ReadPacketState.PacketRead Or DateTime.Compare(DateTime.Now, timeout) >= 0
            ' Pumps Windows messages on each poll so that a UI thread calling this stays
            ' responsive during the wait.
            Application.DoEvents()
            If _device.Receive <> ErrorInfo.NoError Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.important, "Failed reading from device", , _errorInfo)
                errorReadingPacket = True
            Else
                inputBufferSize = _device.InputBufferSize
                n = 0
                ' At most the bytes counted before this pass are consumed. The loop stops once a
                ' packet is complete, so any later bytes stay in the device buffer for the next
                ' read.
                Do While n < inputBufferSize And errorReadingPacket = False And currentState <> ReadPacketState.PacketRead
                    ' A failed single-byte read is only logged, and the loop moves on to the next
                    ' byte count.
                    If _device.ReadFromInputBuffer(bufferRead, 1) <> ErrorInfo.NoError Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.important, "Failed reading from input buffer", , _errorInfo)
                    Else
                        If bufferRead IsNot Nothing Then
                            Select Case currentState
                                Case ReadPacketState.WaitStartIdentifier
                                    If bufferRead(0) = _headerIdentifier(0) Then
                                        timeout = DateTime.Now.AddMilliseconds(_parameters.ReadPacketTimeout)
                                        currentState = ReadPacketState.WaitEndIdentifier
                                    Else
                                        _device.LogData(Device.LogCommunicationsType.LogReadData, Nothing, bufferRead, Nothing, Nothing)
                                    End If
                                Case ReadPacketState.WaitEndIdentifier
                                    If bufferRead(0) = _trailerIdentifier(0) Then
                                        timeout = DateTime.Now.AddMilliseconds(_parameters.ReadPacketTimeout)
                                        currentState = ReadPacketState.WaitCheckCharacter
                                    Else
                                        ' The start byte is not stored. Since the end byte closes
                                        ' the frame, its value can never appear inside a payload.
                                        ReDim Preserve packet(packetLength)
                                        packet(packetLength) = bufferRead(0)
                                        packetLength += 1
                                    End If
                                Case ReadPacketState.WaitCheckCharacter
                                    If CalculateCheckCharacters(packet, headerTrailerCheckCharacters) <> ErrorInfo.NoError Then
                                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.important, "Error calculating check character", , _errorInfo)
                                        errorReadingPacket = True
                                    Else

                                        If _usingPayRouterPackets Then
                                            Dim packetType As String = ""
                                            Dim isEncryptedPacket As Boolean = False
                                            Dim packetVersion As Integer = 0
                                            Dim index As Integer = 0

                                            ' The header is parsed only to choose what gets
                                            ' logged; the packet returned to the caller is left
                                            ' unchanged.
                                            CommunicationUtils.ReadHeader(TextUtils.ConvertByteArrayToUTF8String(packet), index, packetVersion, packetType, isEncryptedPacket)
                                            'check to make sure that its not an encrypted packet
                                            If Not isEncryptedPacket Then
                                                _device.LogData(Device.LogCommunicationsType.LogReadData, _headerIdentifier, packet, _trailerIdentifier, bufferRead)
                                            Else
                                                _device.LogData(Device.LogCommunicationsType.LogReadData, _headerIdentifier, System.Text.Encoding.UTF8.GetBytes(TextUtils.Concatenate(packetType, " ... (encrypted packet) ... ")), _trailerIdentifier, bufferRead)
                                            End If
                                        Else
                                            _device.LogData(Device.LogCommunicationsType.LogReadData, _headerIdentifier, packet, _trailerIdentifier, bufferRead)
                                        End If

                                        ' A match sends ACK and sets PacketRead, which ends both
                                        ' loops.
                                        If headerTrailerCheckCharacters(0) = bufferRead(0) Then
                                            If _device.Send(ackIdentifier) <> ErrorInfo.NoError Then
                                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.important, "Failed sending ACK character", , _errorInfo)
                                                errorReadingPacket = True
                                            Else
                                                currentState = ReadPacketState.PacketRead
                                                _device.LogData(Device.LogCommunicationsType.LogSentData, Nothing, ackIdentifier, Nothing, Nothing)
                                            End If
                                        Else
                                            If nakCount < _parameters.MaximumNakCount Then
                                                If _device.Send(nakIdentifier) <> ErrorInfo.NoError Then
                                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.important, "Failed sending NAK character", , _errorInfo)
                                                    errorReadingPacket = True
                                                Else
                                                    ' After a NAK the buffer is reset to one element and
                                                    ' packetLength to 0, so the next payload byte
                                                    ' overwrites index 0 and the array grows again from
                                                    ' there.
                                                    ReDim packet(0)
                                                    packetLength = 0
                                                    currentState = ReadPacketState.WaitStartIdentifier
                                                    _device.LogData(Device.LogCommunicationsType.LogSentData, Nothing, nakIdentifier, Nothing, Nothing)
                                                    nakCount += 1
                                                End If
                                            Else
                                                ' The NAK limit is reached, so no NAK is sent and
                                                ' the read fails.
                                                errorReadingPacket = True
                                            End If
                                        End If
                                    End If
                            End Select
                        End If
                    End If
                    n = n + 1
                Loop
            End If
        Loop

        ' If there was no error and no complete packet, the deadline passed. Only the PacketRead
        ' state yields NoError, whichever way the loop ended.
        If errorReadingPacket = False And currentState <> ReadPacketState.PacketRead Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.important, "Timed out reading packet from device", , _errorInfo)
        Else
            If currentState = ReadPacketState.PacketRead Then
                returnValue = ErrorInfo.NoError
            End If
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' The payload is sent unframed by the caller; framing and the check character are added here.
    ''' </summary>
    Public Function InternalSendPacket(ByVal packet() As Byte) As Integer
        Dim returnValue As Integer = ErrorInfo.PaymentsError
        Dim checkCharacter(0) As Byte
        Dim timeout As DateTime
        Dim errorReadingPacket As Boolean = False
        Dim sendIteration As Integer = 1
        Dim ackReceived As Boolean = False
        Dim bufferRead() As Byte = {}
        Dim writeBuffer() As Byte = {}

        If packet Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.important, "Null value(s) passed", , _errorInfo)
            Return returnValue
        End If

        If _device Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.important, "Device object is nothing", , _errorInfo)
            Return returnValue
        End If

        If _parameters Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.important, "Parameters object is nothing", , _errorInfo)
            Return returnValue
        End If

        If Not _device.Connected() Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.important, "Not connected", , _errorInfo)
            Return returnValue
        End If

        If CalculateCheckCharacters(packet, checkCharacter) <> ErrorInfo.NoError Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.important, "Failed calculating packet check characters", , _errorInfo)
            Return returnValue
        End If

        ' VB sizes arrays by upper bound, so this gives Length + 3 elements. A 4-byte payload uses
        ' index 0 for the start byte, 1–4 for the payload, 5 for the end byte and 6 for the check
        ' character.
        ReDim writeBuffer(packet.Length + 2)  '2 is the length of the header and trailor
        writeBuffer(0) = _parameters.StartCharacter
        packet.CopyTo(writeBuffer, 1)
        writeBuffer(packet.Length + 1) = _parameters.EndCharacter
        writeBuffer(packet.Length + 2) = checkCharacter(0)

        If _device.Send(writeBuffer) <> ErrorInfo.NoError Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.important, "Failed sending packet", , _errorInfo)
            Return returnValue
        End If

        ' Only the logged copy is replaced with a placeholder; writeBuffer was built earlier, so
        ' resends still carry the real bytes.
        If _usingPayRouterPackets Then
            Dim packetType As String = ""
            Dim isEncryptedPacket As Boolean = False
            Dim packetVersion As Integer = 0
            Dim index As Integer = 0

            CommunicationUtils.ReadHeader(TextUtils.ConvertByteArrayToUTF8String(packet), index, packetVersion, packetType, isEncryptedPacket)
            'check to make sure that its not an encrypted packet
            If isEncryptedPacket Then
                packet = TextUtils.GetUtf8ByteArray(TextUtils.Concatenate(packetType, " ... (encrypted packet) ... "))
            End If
        End If

        ByteArrayUtils.Concatenate(ByteArrayUtils.Concatenate(_headerIdentifier, packet, _trailerIdentifier), checkCharacter, Nothing)
        _device.LogData(Device.LogCommunicationsType.LogSentData, _headerIdentifier, packet, _trailerIdentifier, checkCharacter)
        ' Set once and never extended, so the first send and every resend share a single
        ' AckTimeout window. With 5000 ms, all three attempts must be answered within 5 seconds in
        ' total.
        timeout = DateTime.Now.AddMilliseconds(_parameters.AckTimeout)

        Do Until errorReadingPacket = True Or ackReceived = True Or DateTime.Compare(DateTime.Now, timeout) >= 0
            If _device.Receive() <> ErrorInfo.NoError Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.important, "Failed reading from device", , _errorInfo)
                errorReadingPacket = True
            Else
                ' One byte is taken per pass. Bytes other than ACK or NAK are logged and ignored.
                If _device.InputBufferSize > 0 Then
                    If _device.ReadFromInputBuffer(bufferRead, 1) <> ErrorInfo.NoError Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.important, "Failed reading from input buffer", , _errorInfo)
                    Else
                        If bufferRead IsNot Nothing Then
                            _device.LogData(Device.LogCommunicationsType.LogReadData, Nothing, bufferRead, Nothing, Nothing)

                            Select Case bufferRead(0)
                                Case 6 ' ACK
                                    ackReceived = True
                                Case 21 ' NAK
                                    ' sendIteration counts transmissions, so with SendAttempts 3
                                    ' the third NAK ends the send with an error.
                                    If sendIteration < _parameters.SendAttempts Then
                                        If _device.Send(writeBuffer) <> ErrorInfo.NoError Then
                                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.important, "Failed sending packet", , _errorInfo)
                                            errorReadingPacket = True
                                        Else
                                            _device.LogData(Device.LogCommunicationsType.LogSentData, _headerIdentifier, packet, _trailerIdentifier, checkCharacter)
                                            sendIteration += 1
                                        End If
                                    Else
                                        errorReadingPacket = True
                                    End If
                            End Select
                        End If
                    End If
                End If
            End If
        Loop

        ' With no error and no ACK, the ACK deadline passed; NoError comes only from a received
        ' ACK.
        If errorReadingPacket = False And ackReceived = False Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.important, "Timed out reading ACK from device", , _errorInfo)
        Else
            If ackReceived = True Then
                returnValue = ErrorInfo.NoError
            End If
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Configure and StartProtocol do no work. The device must already be connected, because the
    ''' send and read paths check Connected.
    ''' </summary>
    Public Function Configure() As Integer Implements IProtocol.Configure
        Return ErrorInfo.NoError
    End Function

    Public Function StartProtocol() As Integer Implements IProtocol.StartProtocol
        Return ErrorInfo.NoError
    End Function

    Public Function ReadPacket(ByRef packet() As Byte) As Integer Implements IProtocol.ReadPacket
        Return InternalReadPacket(packet)
    End Function

    ''' <summary>
    ''' packet stays "" unless a non-empty payload was read, and it is decoded as UTF-8.
    ''' </summary>
    Public Function ReadPacket(ByRef packet As String) As Integer Implements IProtocol.ReadPacket
        Dim returnValue As Integer = ErrorInfo.PaymentsError
        Dim internalPacket() As Byte = {}

        packet = ""

        If InternalReadPacket(internalPacket) = ErrorInfo.NoError Then
            If internalPacket IsNot Nothing Then
                If internalPacket.Length > 0 Then
                    packet = System.Text.UTF8Encoding.UTF8.GetString(internalPacket)
                    returnValue = ErrorInfo.NoError
                End If
            End If
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' The reply is read only after the outgoing packet is ACKed, and its ReadPacketTimeout window
    ''' starts at that point.
    ''' </summary>
    Public Function SendAndReadPacket(ByVal outgoingPacket As String, ByRef incomingPacket As String) As Integer Implements IProtocol.SendAndReadPacket
        Dim returnValue As Integer = ErrorInfo.PaymentsError
        Dim internalPacket() As Byte = {}

        incomingPacket = ""

        If InternalSendPacket(TextUtils.GetUtf8ByteArray(outgoingPacket)) <> ErrorInfo.NoError Then
            Return returnValue
        Else
            If InternalReadPacket(internalPacket) = ErrorInfo.NoError Then
                If internalPacket IsNot Nothing Then
                    If internalPacket.Length > 0 Then
                        incomingPacket = UTF8Encoding.UTF8.GetString(internalPacket)
                        returnValue = ErrorInfo.NoError
                    End If
                End If
            End If
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Unlike the string overload, this returns the read result directly, with no check on the
    ''' reply's length.
    ''' </summary>
    Public Function SendAndReadPacket(ByVal outgoingPacket() As Byte, ByRef incomingPacket() As Byte) As Integer Implements IProtocol.SendAndReadPacket
        Dim returnValue As Integer = ErrorInfo.PaymentsError

        If InternalSendPacket(outgoingPacket) <> ErrorInfo.NoError Then
            Return returnValue
        Else
            returnValue = InternalReadPacket(incomingPacket)
        End If

        Return returnValue
    End Function

    Public Function SendPacket(ByVal packet() As Byte) As Integer Implements IProtocol.SendPacket
        Return InternalSendPacket(packet)
    End Function

    Public Function SendPacket(ByVal packet As String) As Integer Implements IProtocol.SendPacket
        Return InternalSendPacket(TextUtils.GetUtf8ByteArray(packet))
    End Function

    ''' <summary>
    ''' Does nothing, so a read or send in progress runs until it finishes, errors or times out.
    ''' </summary>
    Public Sub Cancel() Implements IProtocol.Cancel

    End Sub

    ''' <summary>
    ''' Returns a new ErrorInfo when none is held and otherwise a copy, so callers never receive the
    ''' stored instance.
    ''' </summary>
    Public ReadOnly Property ErrorInformation() As ErrorInfo Implements IProtocol.ErrorInformation
        Get
            If _errorInfo Is Nothing Then
                Return New ErrorInfo
            Else
                Return _errorInfo.GetCopy
            End If
        End Get
    End Property

End Class
