' Exchanges text packets with a device through the Device object: outgoing text is sent as UTF-8
' bytes, and incoming bytes are built up until the length given in the header is reached. The
' constructor stores the device and parameters. Every text send or read first checks that both are
' set and that the device is connected, and returns 1 if not. ReadPacket polls until the packet is
' complete, the timeout from the parameters passes, a read fails, or Cancel sets the shared
' _cancel flag. Traffic is logged through the device, with packets marked as encrypted shown only
' by their header part.
Imports System.Windows.Forms
Imports Zenvito.Library.Common

''' <summary>
''' Implements IProtocol for PayRouter devices
''' </summary>
''' <remarks></remarks>
Public Class PayRouterProtocol
    Implements IProtocol
    ''' <summary>
    ''' Only passed to ApplicationLog.Log in this class; ErrorInformation hands out a copy of it, or
    ''' a new ErrorInfo while it is Nothing.
    ''' </summary>
    Private _errorInfo As ErrorInfo
    Private _device As Device
    Private _parameters As PayRouterProtocolParameters

    ''' <summary>
    ''' Set by Cancel and checked by the ReadPacket loop; ReadPacket clears it only when it reports
    ''' a cancellation.
    ''' </summary>
    Private _cancel As Boolean = False
    ''' <summary>
    ''' On a null argument it logs and returns with both fields left Nothing, so every later send or
    ''' read fails with 1.
    ''' </summary>
    Public Sub New(ByRef device As Device, ByRef parameters As PayRouterProtocolParameters)
        If ((device Is Nothing) Or (parameters Is Nothing)) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Sub
        End If
        _device = device
        _parameters = parameters
    End Sub
    ''' <summary>
    ''' Needs no setup; always reports success with 0.
    ''' </summary>
    Public Function Configure() As Integer Implements IProtocol.Configure
        Return 0
    End Function
    Public Function StartProtocol() As Integer Implements IProtocol.StartProtocol
        Return 0
    End Function
    ''' <summary>
    ''' Returns 0 with packet set on success, 2 when cancelled, and 1 on any other failure or
    ''' timeout.
    ''' </summary>
    Public Function ReadPacket(ByRef packet As String) As Integer Implements IProtocol.ReadPacket

        Dim returnCode As Integer = 1
        If (_device Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Device object is nothing", 0, _errorInfo, -1)
        ElseIf (_parameters Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Parameters object is nothing", 0, _errorInfo, -1)
        ElseIf (Not _device.Connected()) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Not connected", 0, _errorInfo, -1)
        Else

            Dim incomingMessage = ""
            Dim inputBytesArray() As Byte
            Dim incomingByteList As New List(Of Byte)

            Dim readError As Boolean = False
            Dim bodyLength = -1
            Dim headerLength = -1
            Dim commandReceived = False
            Dim inputIndex As Integer = 0
            Dim bytesAvailable As Integer = 0
            Dim messageBody As String = ""
            Dim isEncryptedPacket As Boolean = False
            packet = ""
            ' ReadPacketTimeout is in milliseconds; the default of 30000 gives a 30-second
            ' deadline.
            Dim readPacketExpiryDate As Date = Date.Now.AddMilliseconds(_parameters.ReadPacketTimeout)
            While ((DateTime.Compare(Date.Now, readPacketExpiryDate) < 0) And (Not readError) And (Not commandReceived) And (Not _cancel))
                ' Lets the UI handle events during the loop, which is how a Cancel call from the
                ' UI thread can reach _cancel.
                Application.DoEvents()
                ' Read device
                If (_device.Receive() <> 0) Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Failed reading from device", 0, _errorInfo, -1)
                    readError = True
                Else
                    ' Parse protocol
                    bytesAvailable = _device.InputBufferSize()
                    ' When nothing is buffered, the outer loop polls again until the deadline.
                    If bytesAvailable > 0 Then
                        ' Read the bytes remaining in buffer one at a time
                        inputIndex = 0
                        inputBytesArray = Nothing
                        ' Reads at most the byte count taken before the loop, and stops at the end
                        ' of the packet so later bytes stay in the device buffer.
                        While ((inputIndex < bytesAvailable) And (Not commandReceived))
                            If (_device.ReadFromInputBuffer(inputBytesArray, 1) <> 0) Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Failed reading from input buffer", 0, _errorInfo, -1)
                                readError = True
                            Else
                                incomingByteList.AddRange(inputBytesArray)
                                ' The whole byte list is decoded again after each byte, so a
                                ' character split across reads decodes correctly once its last
                                ' byte arrives.
                                incomingMessage = TextUtils.ConvertByteArrayToUTF8String(incomingByteList.ToArray())
                                ' Read body length from header
                                If bodyLength = -1 Then
                                    CommunicationUtils.ReadHeader(incomingMessage, bodyLength, headerLength, messageBody, isEncryptedPacket)
                                End If

                                ' A zero body length means the header alone is the whole packet.
                                If bodyLength = 0 Then
                                    packet = incomingMessage
                                    commandReceived = True
                                ElseIf (bodyLength > 0) Then

                                    ' Lengths are counted in decoded characters. For example, with
                                    ' a 10-character header and a body length of 25, the packet is
                                    ' complete once 35 characters are decoded. A character whose
                                    ' bytes have not all come yet decodes as a stand-in character,
                                    ' so the bytes must also encode back to the same count.
                                    If incomingMessage.Substring(headerLength).Length = bodyLength AndAlso
                                        System.Text.Encoding.UTF8.GetByteCount(incomingMessage) = incomingByteList.Count Then
                                        packet = incomingMessage
                                        commandReceived = True
                                    End If

                                End If
                            End If

                            ' Counts attempts, including failed ones, so the inner loop always
                            ' ends after bytesAvailable steps.
                            inputIndex += 1
                        End While
                    End If
                End If
            End While

            ' A timeout and a read error both leave returnCode at 1; a read error was already
            ' logged inside the loop.
            If (Not readError And Not commandReceived And Not _cancel) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Timed out reading packet from device", 0, _errorInfo, -1)
            ElseIf (_cancel) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationWarning, "Read cancelled", 0, Nothing, -1)
                _cancel = False
                returnCode = 2
            ElseIf commandReceived Then
                ' For encrypted packets only messageBody from ReadHeader is logged, with a marker
                ' in place of the rest.
                If isEncryptedPacket = False Then
                    _device.LogData(Device.LogCommunicationsType.LogReadData, "", packet, "")
                Else
                    _device.LogData(Device.LogCommunicationsType.LogReadData, "", TextUtils.Concatenate(messageBody, " ... (encrypted packet)", "", "", "", "", "", "", "", "", "", "", "", "", ""), "")
                End If
                returnCode = 0


            End If
        End If
        Return returnCode
    End Function

    ''' <summary>
    ''' Reads only after a successful send; a failed send returns 1 and incomingPacket is left
    ''' untouched.
    ''' </summary>
    Public Function SendAndReadPacket(ByVal outgoingPacket As String, ByRef incomingPacket As String) As Integer Implements IProtocol.SendAndReadPacket
        Dim returnCode As Integer = 1
        If (SendPacket(outgoingPacket) = 0) Then
            returnCode = ReadPacket(incomingPacket)
        End If
        Return returnCode
    End Function

    Public Function SendPacket(ByVal packet As String) As Integer Implements IProtocol.SendPacket
        Dim returnCode As Integer = 1
        Dim header As String = ""
        Dim isEncryptedPacket As Boolean = False
        Dim bodyLength As Integer = 0
        Dim headerLength As Integer = 0
        If packet Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf (_device Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Device object is nothing", 0, _errorInfo, -1)
        ElseIf (_parameters Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Parameters object is nothing", 0, _errorInfo, -1)
        ElseIf (Not _device.Connected()) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Not connected", 0, _errorInfo, -1)
        Else

            ' Called only to get the header text and the encryption flag for logging; the packet
            ' is sent unchanged.
            CommunicationUtils.ReadHeader(packet, headerLength, bodyLength, header, isEncryptedPacket)

            If _device.Send(TextUtils.GetUtf8ByteArray(packet)) = 0 Then

                If (isEncryptedPacket = False) Then
                    _device.LogData(Device.LogCommunicationsType.LogSentData, "", packet, "")
                Else
                    _device.LogData(Device.LogCommunicationsType.LogSentData, "", TextUtils.Concatenate(header, " ... (encrypted packet)", "", "", "", "", "", "", "", "", "", "", "", "", ""), "")
                End If

                returnCode = 0

            Else
                ' Unlike the checks above, this passes Nothing rather than _errorInfo to the log.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Failed sending packet", 0, Nothing, -1)
            End If
        End If
        Return returnCode
    End Function
    ''' <summary>
    ''' Byte payloads are not sent; the call reports failure with 1.
    ''' </summary>
    Public Function SendPacket(ByVal packet As Byte()) As Integer Implements IProtocol.SendPacket
        Return 1
    End Function
    Public Function SendAndReadPacket(ByVal outgoingPacket As Byte(), ByRef incomingPacket As Byte()) As Integer Implements IProtocol.SendAndReadPacket

    End Function
    Public Function ReadPacket(ByRef packet As Byte()) As Integer Implements IProtocol.ReadPacket

    End Function
    ''' <summary>
    ''' Only raises the flag; the ReadPacket loop sees it the next time it checks its condition.
    ''' </summary>
    Public Sub Cancel() Implements IProtocol.Cancel
        _cancel = True
    End Sub

    ReadOnly Property ErrorInformation() As ErrorInfo Implements IProtocol.ErrorInformation
        Get
            ' Callers get a copy, so changing it cannot alter this object's own error state.
            Return If(_errorInfo Is Nothing, New ErrorInfo, _errorInfo.GetCopy)
        End Get
    End Property
End Class
