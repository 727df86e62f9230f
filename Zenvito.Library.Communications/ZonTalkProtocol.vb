' Implements a framed exchange over a Device. Each frame is a 2-byte length header, read high byte
' first, followed by a payload and, outside pass-through mode, a 2-byte CRC16. InternalSendPacket
' frames a payload, sends it and waits up to AckTimeout for a one-byte ACK, resending the frame on
' any other reply. InternalReadPacket reads the header and then the body, checks the CRC, and
' answers with a framed ACK or NAK. Both methods retry at most MaximumNakCount times, every public
' send and read overload ends in one of them, and every polling loop calls DoEvents and stops once
' _cancel is set.
Option Explicit On
Option Strict On
Option Infer On

Imports System.Windows.Forms
Imports Zenvito.Library.Common

Public Class ZontalkProtocol
    Implements IProtocol

#Region "Class Level"

    Private _errorInfo As ErrorInfo
    Private _device As Device
    Private _parameters As ZontalkProtocolParameters
    ''' <summary>
    ''' Only Cancel sets this flag, and all three polling loops test it. Nothing in this class
    ''' clears it, so after one Cancel every later loop here ends on its first test.
    ''' </summary>
    Private _cancel As Boolean = False

#End Region

#Region "Constructors"

    Public Sub New(ByRef device As Device, ByRef parameters As ZontalkProtocolParameters)

        MyBase.New()

        ' If either argument is null, the fields stay Nothing, and InternalSendPacket and
        ' InternalReadPacket then log an error and return 1.
        If device Is Nothing Or parameters Is Nothing Then
            'failure
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Sub
        End If

        _device = device
        _parameters = parameters

    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Reads the header high byte first: 01 2C gives 1 * 256 + 44 = 300, and 00 05 gives 5. A null
    ''' header or one that is not 2 bytes long is logged and yields 0.
    ''' </summary>
    Private Function GetPacketLengthFrom2ByteHeader(header As Byte()) As Integer

        Dim length As Integer = 0

        If header Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, New ErrorInfo, -1)
        ElseIf header.Length <> 2 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Invalid 2-Byte header length", 0, New ErrorInfo, -1)
        Else
            length = CInt(header(0)) * 256 + CInt(header(1))
        End If

        Return length

    End Function

    ''' <summary>
    ''' Frames a payload as a header followed by the payload, with no CRC. InternalReadPacket uses
    ''' it for the one-byte ACK and NAK replies.
    ''' </summary>
    Private Function Construct2BHPacket(packet As Byte()) As Byte()

        Dim header() As Byte = CheckCharacters.CalculateTwoByteHeader(packet)

        Return ByteArrayUtils.Concatenate(header, packet, Nothing)

    End Function

    ''' <summary>
    ''' Logs traffic through the device while keeping write-packet contents out of the log. A
    ''' payload that starts with "W" is replaced by fixed placeholder text, while the header and
    ''' trailer are still passed on.
    ''' </summary>
    Private Sub LogData(logType As Device.LogCommunicationsType,
                        header As Byte(),
                        data As Byte(),
                        trailer As Byte())

        If data Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Sub
        End If

        If _device Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Device object is nothing", 0, _errorInfo, -1)
            Exit Sub
        End If

        ' data.Length > 1 means a lone "W" byte is logged as it is.
        If data.Length > 1 AndAlso Convert.ToChar(data(0)) = "W" Then
            _device.LogData(logType, header, System.Text.Encoding.UTF8.GetBytes("W (Zontalk write packet) ..."), trailer, Nothing)
        ElseIf header Is Nothing AndAlso data.Length > 3 AndAlso Convert.ToChar(data(2)) = "W" Then
            'rare scenario but can happen if the write packet is read first - the CLI or CMI could have a packet like this
            'W<nul><nul><data>     Note: instead of  <2-byte header><W><data>
            'the <null> bytes could be confused with the 2 null control bytes which are part of the protocol
            _device.LogData(logType,
                            ByteArrayUtils.Extract(data, 0, 2),
                            System.Text.Encoding.UTF8.GetBytes("W (Zontalk write packet) ..."),
                            trailer,
                            Nothing)
        Else
            ' Everything else, including ACK and NAK replies, is logged unchanged.
            _device.LogData(logType, header, data, trailer, Nothing)
        End If

    End Sub

#End Region

#Region "Public Methods"

    Public Function Configure() As Integer Implements IProtocol.Configure
        Return 0
    End Function

    ''' <summary>
    ''' Waits up to ReadPacketTimeout for a byte of value 5, reading and logging buffered bytes one
    ''' at a time. Returns 0 once that byte arrives, and 1 on timeout, device error or cancel.
    ''' </summary>
    Public Function StartProtocol() As Integer Implements IProtocol.StartProtocol

        Dim status As Integer = 1
        Dim inputData() As Byte = Nothing
        Dim packetRead As Boolean = False
        Dim timeoutTime As DateTime
        Dim packetDetected As Boolean = False
        Dim byteIndex As Integer = 0
        Dim bufferLength As Integer = 0

        'Work out the cutOffTime
        timeoutTime = DateTime.Now.AddMilliseconds(_parameters.ReadPacketTimeout)

        'Keep polling until we get a packet or we've hit the timeout or there is a serious error
        While DateTime.Compare(DateTime.Now, timeoutTime) < 0 And Not packetRead And Not packetDetected And Not _cancel

            Application.DoEvents()

            If _device.Receive() <> 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Failed reading from device", 0, _errorInfo, -1)
                packetRead = True
            Else

                'Read the input buffer
                bufferLength = _device.InputBufferSize

                If bufferLength > 0 Then
                    byteIndex = 0

                    ' The byte loop stops at the start byte, so any bytes after it in the same
                    ' buffer stay unread for the next read.
                    While byteIndex < bufferLength And Not packetDetected
                        _device.ReadFromInputBuffer(inputData, 1)
                        LogData(Device.LogCommunicationsType.LogReadData, Nothing, inputData, Nothing)

                        If inputData(0) = &H5 Then
                            packetDetected = True
                            status = 0
                        End If

                        byteIndex = byteIndex + 1
                    End While
                End If

            End If

        End While

        Return status

    End Function

    ''' <summary>
    ''' Reads one frame: header, body, CRC check, then an ACK or NAK reply. Returns 0 with the
    ''' payload minus its CRC, or with header plus body in pass-through mode. Returns 2 on cancel,
    ''' and 1 on a failed precondition, device error, timeout or too many bad frames.
    ''' </summary>
    Private Function InternalReadPacket(ByRef packet As Byte()) As Integer

        Dim status As Integer = 1
        Dim inputData() As Byte = Nothing
        Dim packetRead As Boolean = False
        Dim expectedPacketSize As Integer = -1
        Dim timeoutTime As DateTime
        Dim packetDetected As Boolean = False
        ' arrCrc holds the last two body bytes as received. arrActualCrc is computed over the rest
        ' of the body and stays Nothing when the body is too short to carry a CRC.
        Dim arrCrc(1) As Byte    'package Crc
        Dim arrActualCrc() As Byte = Nothing  'calculated  Crc
        Dim nakCount As Integer = 0
        Dim tempBuffer() As Byte = Nothing
        Dim ACK() As Byte = New Byte() {6}
        Dim NAK() As Byte = New Byte() {21}

        If _device Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Device object is nothing", 0, _errorInfo, -1)
        ElseIf _parameters Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Parameters object is nothing", 0, _errorInfo, -1)
        ElseIf Not _device.Connected Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Not connected", 0, _errorInfo, -1)
        Else

            ' packet is cleared only after the preconditions pass, so a failed precondition leaves
            ' the caller's array as it was.
            packet = Nothing

            'Work out the cutOffTime
            timeoutTime = DateTime.Now.AddMilliseconds(_parameters.ReadPacketTimeout)

            'Keep polling until we get a packet or we've hit the timeout or there is a serious error
            While DateTime.Compare(DateTime.Now, timeoutTime) < 0 And Not packetRead And Not packetDetected And Not _cancel

                Application.DoEvents()

                If _device.Receive() <> 0 Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Failed reading from device", 0, _errorInfo, -1)
                    packetRead = True
                Else

                    'extract 2 bh and packet itself

                    'Read the input buffer
                    If _device.InputBufferSize > 2 OrElse tempBuffer IsNot Nothing Then

                        'We have enough bytes. 2BH not extracted yet
                        If tempBuffer Is Nothing Then
                            ' The header is read once more than two bytes are buffered, and
                            ' tempBuffer keeps it across polls until the body arrives. For a
                            ' header of 00 0A, the body is read once at least 10 bytes are
                            ' buffered.
                            _device.ReadFromInputBuffer(tempBuffer, 2)
                            'get expected pactket length from 2BH
                            expectedPacketSize = GetPacketLengthFrom2ByteHeader(tempBuffer)
                        End If

                        'enough bytes to extract packet
                        If _device.InputBufferSize >= expectedPacketSize Then
                            ' The body is read in one call, and only when the whole declared
                            ' length is buffered.
                            _device.ReadFromInputBuffer(inputData, expectedPacketSize)
                            LogData(Device.LogCommunicationsType.LogReadData, tempBuffer, inputData, Nothing)
                            packetDetected = True
                        End If

                    End If

                    If packetDetected Then
                        ' Pass-through frames carry no CRC, so the header and body are returned
                        ' together and no reply is sent.
                        If _parameters.PassThruMode Then
                            'there is no CRC and no trailer in this mode but there is a 2-byte header
                            packet = ByteArrayUtils.Concatenate(tempBuffer, inputData, Nothing)
                            packetDetected = True
                        ElseIf Not inputData Is Nothing Then
                            arrActualCrc = Nothing

                            ' The last two body bytes are the CRC and the rest is the payload: a
                            ' 10-byte body has its CRC in bytes 8 and 9 and its payload in bytes 0
                            ' to 7. A body of two bytes or fewer leaves arrActualCrc as Nothing
                            ' and is handled as a bad frame.
                            If inputData.Length > 2 Then
                                arrCrc = ByteArrayUtils.Extract(inputData, inputData.Length - 2, inputData.Length - 1)
                                arrActualCrc = CheckCharacters.CalculateCRC16(ByteArrayUtils.Extract(inputData, 0,
                                                                                                     inputData.Length - 3),
                                                                              CheckCharacters.Crc16Type.Standard)
                            End If

                            If arrActualCrc IsNot Nothing _
                                AndAlso (arrCrc.SequenceEqual(arrActualCrc)) Then
                                ' A matching CRC is answered with a framed ACK, and the payload is
                                ' returned without its CRC.
                                _device.Send(Construct2BHPacket(ACK))
                                LogData(Device.LogCommunicationsType.LogSentData, Nothing, Construct2BHPacket(ACK), Nothing)
                                packet = ByteArrayUtils.Extract(inputData, 0, inputData.Length - 3)
                                packetDetected = True
                            ElseIf nakCount < _parameters.MaximumNakCount Then
                                ' On a mismatch the input is flushed and a framed NAK is sent, and
                                ' tempBuffer is cleared so that the resent frame's own header is
                                ' read. With MaximumNakCount 3, three NAKs are sent and the fourth
                                ' bad frame ends the read with status 1.
                                _device.FlushInputBuffer(True)
                                _device.Send(Construct2BHPacket(NAK))
                                LogData(Device.LogCommunicationsType.LogSentData, Nothing, NAK, Nothing)
                                nakCount = nakCount + 1
                                'reset packet size because the device will re-send the data alnong with a fresh desired packet length in 2bh
                                tempBuffer = Nothing
                                packet = Nothing
                                packetDetected = False
                            Else
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Maximum NAK count reached", 0, _errorInfo, -1)
                                packet = Nothing
                                packetDetected = False
                                packetRead = True
                            End If

                        End If
                    End If

                End If

            End While

            'Error Handling:
            If Not packetRead And Not packetDetected And Not _cancel Then
                'We've not encountered any errors and we've not read anything from the input buffer 
                'so this is a "silence error" (device sending bytes but not giving us a packet).
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Timed out reading packet from device", 0, _errorInfo, -1)
            ElseIf _cancel Then
                ' A timeout only logs, so the status stays 1. A cancel is reported as 2 even after
                ' a frame was handled, because it is tested before packetDetected.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Read cancelled", 0, Nothing, -1)
                status = 2
            ElseIf packetDetected Then
                status = 0
            End If

        End If

        Return status

    End Function

    ''' <summary>
    ''' Goes through the String overloads, so the text is sent as UTF-8 and the reply is decoded as
    ''' UTF-8. A cancelled read comes back as 1 here rather than 2.
    ''' </summary>
    Public Function SendAndReadPacket(outgoingPacket As String, ByRef incomingPacket As String) As Integer _
        Implements IProtocol.SendAndReadPacket

        Dim status As Integer = 1

        If SendPacket(outgoingPacket) = 0 Then
            status = ReadPacket(incomingPacket)
        End If

        Return status

    End Function

    ''' <summary>
    ''' Returns 0 on an ACK or on any pass-through send that succeeds. Returns 1 on invalid input, a
    ''' framing failure, a send failure, a timeout, a cancel, or once resends run out.
    ''' </summary>
    Private Function InternalSendPacket(packet As Byte()) As Integer

        Dim status As Integer = 1
        Dim expectedPacketSize As Integer = 0

        Dim nakCount As Integer = 0
        Dim badPacket As Boolean = False
        Dim timeoutTime As DateTime
        Dim packetDetected As Boolean = False
        Dim bufferLength As Integer = 0
        Dim checksumReceivedPacket() As Byte = Nothing
        Dim ByteArrayCrc() As Byte = Nothing
        Dim header() As Byte = Nothing

        If packet Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf packet.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Packet is zero length", 0, _errorInfo, -1)
        ElseIf _device Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Device object is nothing", 0, _errorInfo, -1)
        ElseIf _parameters Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Parameters object is nothing", 0, _errorInfo, -1)
        ElseIf Not _device.Connected Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Not connected", 0, _errorInfo, -1)
        Else

            ' Framing is skipped only when pass-through is on and
            ' PassThruModeButAddHeaderAndTrailor is off; the second flag has no effect while
            ' PassThruMode is off.
            If Not _parameters.PassThruMode _
                Or (_parameters.PassThruMode And _parameters.PassThruModeButAddHeaderAndTrailor) Then

                ' The CRC covers only the payload, and the header is then computed over payload
                ' plus CRC, so an 8-byte payload goes out as 2 + 8 + 2 = 12 bytes.
                ByteArrayCrc = CheckCharacters.CalculateCRC16(packet, CheckCharacters.Crc16Type.Standard)

                If ByteArrayCrc Is Nothing Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Failed calculating crc", 0, New ErrorInfo, -1)
                    badPacket = True
                ElseIf ByteArrayCrc.Length <> 2 Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Crc is not two bytes", 0, New ErrorInfo, -1)
                    badPacket = True
                Else

                    'append crc to the package
                    packet = ByteArrayUtils.Concatenate(packet, ByteArrayCrc, Nothing)

                    'get the 2 byte header
                    header = CheckCharacters.CalculateTwoByteHeader(packet)

                    If header Is Nothing Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Failed calculating 2BH", 0, New ErrorInfo, -1)
                        badPacket = True
                    ElseIf header.Length <> 2 Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "2BH is not two bytes", 0, New ErrorInfo, -1)
                        badPacket = True
                    Else
                        'append 2bh to the aggregated package
                        packet = ByteArrayUtils.Concatenate(header, packet, Nothing)
                    End If

                End If
            End If

            If Not badPacket Then

                ' If the first send fails, the method returns 1 without waiting for a reply.
                If _device.Send(packet) = 0 Then
                    LogData(Device.LogCommunicationsType.LogSentData, Nothing, packet, Nothing)

                    ' In pass-through mode, framed or not, no reply is awaited and the status
                    ' becomes 0 right after the send.
                    If Not _parameters.PassThruMode Then

                        'Work out the cutOffTime
                        timeoutTime = DateTime.Now.AddMilliseconds(_parameters.AckTimeout)
                        ' header is reused to hold the reply's header, so it is reset before the
                        ' wait.
                        header = Nothing

                        'Keep polling until we get a packet or we've hit the timeout or there is a serious error
                        While DateTime.Compare(DateTime.Now, timeoutTime) < 0 And Not badPacket And Not packetDetected _
                            And Not _cancel

                            Application.DoEvents()

                            If _device.Receive() <> 0 Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Failed reading from device", 0, _errorInfo, -1)
                                badPacket = True
                            Else
                                bufferLength = _device.InputBufferSize

                                If bufferLength > 0 Then
                                    'extract 2 bh and packet itself

                                    'We have enough bytes. 2BH not extracted yet
                                    If bufferLength > 2 AndAlso header Is Nothing Then
                                        _device.ReadFromInputBuffer(header, 2)
                                        'get expected pactket length from 2BH
                                        expectedPacketSize = GetPacketLengthFrom2ByteHeader(header)
                                    End If

                                    'enough bytes to extract packet
                                    If _device.InputBufferSize >= expectedPacketSize Then
                                        _device.ReadFromInputBuffer(checksumReceivedPacket, expectedPacketSize)
                                        packetDetected = True
                                    End If

                                End If

                                If packetDetected Then
                                    LogData(Device.LogCommunicationsType.LogReadData, header, checksumReceivedPacket, Nothing)

                                    ' Only a one-byte reply of value 6 counts as an
                                    ' acknowledgement. Any other reply, a NAK included, triggers a
                                    ' resend of the whole framed packet while nakCount is below
                                    ' MaximumNakCount. Past that limit no branch runs, so
                                    ' packetDetected stays True and the loop ends with status 1.
                                    If Not checksumReceivedPacket Is Nothing AndAlso checksumReceivedPacket.Length = 1 _
                                        AndAlso checksumReceivedPacket(0) = 6 Then
                                        packetDetected = True
                                        status = 0
                                    ElseIf nakCount < _parameters.MaximumNakCount Then
                                        _device.FlushInputBuffer(True)
                                        _device.Send(packet)
                                        LogData(Device.LogCommunicationsType.LogSentData, Nothing, packet, Nothing)
                                        nakCount = nakCount + 1
                                        ' Clearing the reply and its header makes the next reply
                                        ' be read from its header again.
                                        checksumReceivedPacket = New Byte() {}
                                        header = Nothing
                                        packetDetected = False
                                    End If
                                End If

                            End If

                        End While
                    Else
                        'pass through mode is on
                        status = 0
                    End If

                Else
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Failed sending packet", 0, Nothing, -1)
                    'status remains 1
                End If
            End If

        End If

        Return status

    End Function

    Public Sub Cancel() Implements IProtocol.Cancel
        _cancel = True
    End Sub

    Public Function SendPacket(packet As Byte()) As Integer Implements IProtocol.SendPacket
        Return InternalSendPacket(packet)
    End Function

    Public Function SendPacket(packet As String) As Integer Implements IProtocol.SendPacket
        Return InternalSendPacket(TextUtils.GetUtf8ByteArray(packet))
    End Function

    ''' <summary>
    ''' Uses the byte paths directly, so the reply is the raw payload and a cancelled read keeps its
    ''' status of 2.
    ''' </summary>
    Public Function SendAndReadPacket(outgoingPacket As Byte(), ByRef incomingPacket As Byte()) As Integer _
        Implements IProtocol.SendAndReadPacket

        Dim status As Integer = 1

        If InternalSendPacket(outgoingPacket) = 0 Then
            status = InternalReadPacket(incomingPacket)
        End If

        Return status

    End Function

    Public Function ReadPacket(ByRef packet As Byte()) As Integer Implements IProtocol.ReadPacket
        Return InternalReadPacket(packet)
    End Function

    ''' <summary>
    ''' Returns 0 only when a frame was read and its payload is not empty, and then decodes the
    ''' payload as UTF-8. A cancelled read and an empty payload both give 1, with packet left as an
    ''' empty string.
    ''' </summary>
    Public Function ReadPacket(ByRef packet As String) As Integer Implements IProtocol.ReadPacket
        Dim status As Integer = 1
        Dim bytepacket As Byte() = New Byte() {}
        packet = ""

        If InternalReadPacket(bytepacket) = 0 AndAlso bytepacket IsNot Nothing AndAlso bytepacket.Length > 0 Then
            packet = System.Text.Encoding.UTF8.GetString(bytepacket)
            status = 0
        End If

        Return status
    End Function

#End Region

#Region "Properties"

    ''' <summary>
    ''' Callers get what GetCopy returns for the stored error, or a new ErrorInfo while none is
    ''' stored.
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

#End Region

End Class
