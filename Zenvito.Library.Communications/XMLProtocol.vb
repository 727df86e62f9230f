' Carries XML text over a Device. SendPacket encodes the text as UTF-8 and, when the parameters
' mark an OPI implementation, puts a 4-byte length prefix with the high byte first in front of it.
' ReadPacket polls the device until the buffered bytes decode to text from which a schema name can
' be extracted; it strips the same 4-byte prefix when it sees one. Cancel sets a shared flag that
' ReadPacket checks on every poll and clears after reporting it. CleanPacket is a separate helper
' that trims received text down to its XML part.
Option Explicit On
Option Strict On
Option Infer On

Imports System.Windows.Forms
Imports Zenvito.Library.Common

Public Class XmlProtocol
    Implements IProtocol

#Region "Class Level"

    ''' <summary>
    ''' This field is passed to ApplicationLog.Log on most error paths. ErrorInformation returns
    ''' what GetCopy gives for it, or a new ErrorInfo while it is still Nothing.
    ''' </summary>
    Private _errorInfo As ErrorInfo
    Private _device As Device
    Private _parameters As XmlProtocolParameters
    ''' <summary>
    ''' Cancel sets this flag and the ReadPacket loop reads it; ReadPacket resets it after returning
    ''' status 2.
    ''' </summary>
    Private _cancel As Boolean = False

#End Region

#Region "Constructors"

    Public Sub New(ByRef device As Device, ByRef parameters As XmlProtocolParameters)
        MyBase.New()

        ' Or evaluates both tests. If either argument is null, the fields stay Nothing, so later
        ' send and read calls log an error and return 1 instead of throwing.
        If device Is Nothing Or parameters Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Sub
        End If

        _device = device
        _parameters = parameters
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' This protocol has nothing to configure or negotiate, so Configure and StartProtocol both
    ''' report 0.
    ''' </summary>
    Public Function Configure() As Integer Implements IProtocol.Configure
        Return 0
    End Function

    Public Function StartProtocol() As Integer Implements IProtocol.StartProtocol
        Return 0
    End Function

    ''' <summary>
    ''' Returns 0 when text with an extractable schema name arrives, 2 when Cancel has been called,
    ''' and 3 on timeout with no such text read. A device or buffer read error gives 1.
    ''' </summary>
    Public Function ReadPacket(ByRef packet As String) As Integer Implements IProtocol.ReadPacket

        ' The status stays 1 when a precondition fails or the device reports an error; only the
        ' branches after the loop change it.
        Dim status As Integer = 1
        Dim cleantext As New System.Text.StringBuilder("")
        Dim inputData() As Byte = Nothing
        Dim rawData() As Byte = Nothing
        Dim packetRead As Boolean = False
        Dim timeoutTime As DateTime
        Dim packetDetected As Boolean = False
        Dim byteIndex As Integer = 0
        Dim bufferLength As Integer = 0
        Dim schemaName As String = ""

        If _device Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Device object is nothing", 0, _errorInfo, -1)
        ElseIf _parameters Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Parameters object is nothing", 0, _errorInfo, -1)
        ElseIf Not _device.Connected Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Not connected", 0, _errorInfo, -1)
        Else

            ' packet is reset only after the preconditions pass; if a precondition fails, the
            ' caller's value is left unchanged.
            packet = ""

            'Work out the cutOffTime
            timeoutTime = DateTime.Now.AddMilliseconds(_parameters.ReadPacketTimeout)

            'Keep polling until we get a packet or we've hit the timeout or there is a serious error
            While DateTime.Compare(DateTime.Now, timeoutTime) < 0 And Not packetRead And Not _cancel

                ' DoEvents processes pending UI events between polls, so an event handler on this
                ' thread that calls Cancel can stop the loop.
                Application.DoEvents()

                ' A Receive failure sets packetRead, which ends the loop and leaves status at 1
                ' unless a packet was also detected.
                If _device.Receive() <> 0 Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Failed reading from device", 0, _errorInfo, -1)
                    packetRead = True
                Else

                    'Read the input buffer
                    bufferLength = _device.InputBufferSize

                    If bufferLength > 0 Then
                        byteIndex = 0

                        ' Bytes are pulled one at a time and appended to rawData. rawData is not
                        ' cleared between polls, so each pass decodes everything read since the
                        ' call started.
                        While byteIndex < bufferLength
                            If _device.ReadFromInputBuffer(inputData, 1) <> 0 Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Failed reading from input buffer", 0, _errorInfo, -1)
                                packetRead = True
                            Else
                                rawData = ByteArrayUtils.Concatenate(rawData, inputData, Nothing)
                            End If
                            byteIndex = byteIndex + 1
                        End While

                        ' A zero byte at index 0 with "<" at index 4 matches the prefix SendPacket
                        ' adds in OPI mode, so bytes 0 to 3 are dropped. For example, 00 00 01 2C
                        ' followed by "<?xml" is decoded from the "<" onward.
                        If (Not rawData Is Nothing AndAlso rawData.Length > 4 AndAlso rawData(0) = 0 AndAlso rawData(4) = AscW("<"c)) Then
                            packet = TextUtils.ConvertByteArrayToUTF8String(ByteArrayUtils.Extract(rawData, 4, rawData.Length - 1))
                        Else
                            packet = TextUtils.ConvertByteArrayToUTF8String(rawData)
                        End If

                        ' Text that is only whitespace is skipped without logging. Otherwise the
                        ' raw bytes are logged before the schema check.
                        If packet.Trim <> "" Then

                            'CLF
                            _device.LogData(Device.LogCommunicationsType.LogReadData, Nothing, rawData, Nothing, Nothing)

                            ' Only a successful schema-name extraction ends the loop; ValidateXML
                            ' runs, but its result does not affect the status. Text without a
                            ' schema name is logged as not well-formed and polling continues,
                            ' decoding the growing rawData again on the next pass.
                            If CommunicationUtils.ExtractSchemaName(packet, schemaName) = 0 Then
                                CommunicationUtils.ValidateXML(packet, _parameters.XSDLocation, schemaName)
                                packetDetected = True
                                Exit While
                            End If

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "XML Document is not well-formed", 0, _errorInfo, -1)

                        End If

                    End If

                End If

            End While

            ' The order of these tests matters. A cancellation is tested before packetDetected, so
            ' a Cancel that arrives during a successful read still returns 2. A device error with
            ' nothing detected reaches none of these branches and returns 1.
            If Not packetRead And Not packetDetected And Not _cancel Then
                status = 3
            ElseIf _cancel Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Read cancelled", 0, Nothing, -1)
                status = 2
                _cancel = False
            ElseIf packetDetected Then
                status = 0
            End If

        End If

        Return status

    End Function

    ''' <summary>
    ''' Cuts everything before the first "&lt;?xml", replaces the first "&lt;ASCII...&gt;" tag with
    ''' the literal "GBP", and then drops every character below code 32, including tab, CR and LF.
    ''' For example, two junk characters, then an XML document, then a CRLF comes back starting at
    ''' "&lt;?xml" with no line break. The ByRef argument itself is not modified.
    ''' </summary>
    Public Function CleanPacket(ByRef packet As String) As String

        Dim tempPacket As String = ""
        Dim result As String = ""
        Dim xmlMarkerPos As Integer
        Dim startTagPos, endTagPos As Integer

        'Strip to the XML bit - in case of leading protocol cruft (e.g. BSTE sync etc)
        xmlMarkerPos = InStr(packet, "<?xml")
        If xmlMarkerPos > 0 Then
            tempPacket = Mid(packet, xmlMarkerPos)
        Else
            tempPacket = packet
        End If

        'Remove any <ASCII tags embedded in the XML (temporary fix - these should be removed)
        If tempPacket.Contains("<ASCII") Then
            startTagPos = InStr(tempPacket, "<ASCII")
            ' InStr is 1-based, and the search for ">" starts at the tag's position. Left and Mid
            ' splice the text around that tag, so only the first <ASCII tag is replaced.
            endTagPos = InStr(startTagPos, tempPacket, ">")
            tempPacket = Left(tempPacket, startTagPos - 1) & "GBP" & Mid(tempPacket, endTagPos + 1)
        End If

        'Remove any weird characters
        Dim cleanText As New System.Text.StringBuilder()

        For Each c As Char In tempPacket
            If (Convert.ToUInt16(c) >= 32) Then
                cleanText.Append(c)
            End If
        Next
        result = cleanText.ToString

        Return result

    End Function

    ''' <summary>
    ''' A failed send returns 1 without reading; otherwise the result is ReadPacket's 0, 1, 2 or 3.
    ''' </summary>
    Public Function SendAndReadPacket(outgoingPacket As String, ByRef incomingPacket As String) As Integer _
        Implements IProtocol.SendAndReadPacket

        Dim status As Integer = 1

        If SendPacket(outgoingPacket) = 0 Then
            status = ReadPacket(incomingPacket)
        End If

        Return status

    End Function

    Public Function SendPacket(packet As String) As Integer Implements IProtocol.SendPacket

        Dim status As Integer = 1
        Dim output As String = ""
        Dim encrypted As Boolean = False
        Dim data() As Byte = Nothing
        Dim sizeInBytes() As Byte

        If packet Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf _device Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Device object is nothing", 0, _errorInfo, -1)
        ElseIf _parameters Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Parameters object is nothing", 0, _errorInfo, -1)
        ElseIf Not _device.Connected Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Not connected", 0, _errorInfo, -1)
        Else

            ' The prefix is the byte count of the UTF-8 text as an Int32, reversed from
            ' BitConverter's little-endian order. For example, 300 gives 2C 01 00 00, which is
            ' sent as 00 00 01 2C.
            If (_parameters.IsOPIImplementation) Then
                data = TextUtils.GetUtf8ByteArray(packet)
                sizeInBytes = BitConverter.GetBytes(data.Length)
                sizeInBytes = ReverseBytes(sizeInBytes)

                data = ByteArrayUtils.Concatenate(sizeInBytes, data, Nothing)
            Else
                data = TextUtils.GetUtf8ByteArray(packet)
            End If

            ' Status becomes 0 as soon as Send reports 0, and no acknowledgement is awaited. In
            ' OPI mode the logged bytes include the length prefix.
            If _device.Send(data) = 0 Then

                If Not encrypted Then
                    'CLF
                    _device.LogData(Device.LogCommunicationsType.LogSentData, Nothing, data, Nothing, Nothing)
                Else

                    'CMF - encrypted
                    _device.LogData(Device.LogCommunicationsType.LogSentData,
                                    "",
                                    TextUtils.Concatenate(output, " ... (encrypted packet)", "", "", "", "",
                                                          "", "", "", "", "", "", "", "", ""), "")

                End If

                status = 0

            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Failed sending packet", 0, Nothing, -1)
            End If

        End If

        Return status

    End Function

    ''' <summary>
    ''' Reverses the array in place and returns the same instance. For four bytes, i runs from 0 to
    ''' 1, swapping indexes 0 and 3 and then 1 and 2. The loop bound highIndex \ 2 is fixed at loop
    ''' entry even though highIndex shrinks inside the loop.
    ''' </summary>
    Private Function ReverseBytes(inArray As Byte()) As Byte()
        Dim temp As Byte
        Dim highIndex As Integer = inArray.Length - 1

        For i As Integer = 0 To highIndex \ 2
            temp = inArray(i)
            inArray(i) = inArray(highIndex)
            inArray(highIndex) = temp
            highIndex = highIndex - 1
        Next i

        Return inArray
    End Function


    ''' <summary>
    ''' The flag is cleared once a read has reported the cancellation.
    ''' </summary>
    Public Sub Cancel() Implements IProtocol.Cancel
        ' Only ReadPacket reads this flag; SendPacket never checks it.
        _cancel = True
    End Sub

    Public Function SendPacket(packet As Byte()) As Integer Implements IProtocol.SendPacket
        Return 1
    End Function

    Public Function SendAndReadPacket(outgoingPacket As Byte(), ByRef incomingPacket As Byte()) As Integer _
        Implements IProtocol.SendAndReadPacket
    End Function

    Public Function ReadPacket(ByRef packet As Byte()) As Integer Implements IProtocol.ReadPacket
    End Function

#End Region

#Region "Properties"

    Public ReadOnly Property ErrorInformation() As ErrorInfo Implements IProtocol.ErrorInformation

        Get
            If _errorInfo Is Nothing Then
                Return New ErrorInfo
            Else
                Return _errorInfo.GetCopy
            End If
        End Get

    End Property

    ''' <summary>
    ''' Returns the device's connection string unchanged, so it depends on the constructor having
    ''' received a device.
    ''' </summary>
    Public ReadOnly Property ConnInfo() As String

        Get
            Return _device.GetConnectionString()
        End Get

    End Property

#End Region

End Class 'XMLProtocol----------------------------------------------------------------------------------------------
