' Bridges a terminal to a download server and rewrites the terminal's download requests on the way
' through. RunProfile builds a serial-side and a socket-side device. PutClientIntoTMSMode pings
' the terminal, relays the login and version exchange, then classifies and rewrites the terminal's
' VFI request before forwarding it. RunProfile then relays packets both ways and tracks file
' progress until a session result arrives, repeating until a partial request completes.
' _currentPacketType decides which path the next PutClientIntoTMSMode call takes, and
' _componentsDownloaded records whether component blocks were requested.
Imports System.Windows.Forms
Imports Zenvito.Library.Common
Imports Zenvito.Library.Communications
Imports Zenvito.Library.Database

''' <summary>
''' Handles the business logic of downloading a file or files (vfi packets) to a terminal 
''' </summary>
Public Class DownloadTerminal
    Implements IRunProfile

    ''' <summary>
    ''' Passed to every error-level ApplicationLog.Log call in this class; ErrorInformation reads
    ''' it.
    ''' </summary>
    Private _errorInfo As ErrorInfo
    ''' <summary>
    ''' Progress state exposed through the IRunProfile properties; RunProfile updates these three
    ''' from the open, append and write packets it relays.
    ''' </summary>
    Private _currentFile As String
    Private _currentFileSize As Long
    Private _currentFilePosition As Long
    ''' <summary>
    ''' Holds the text of the last message packet relayed during a session.
    ''' </summary>
    Private _statusMessage As String
    ''' <summary>
    ''' Chooses the path of the next PutClientIntoTMSMode call: only TmsEnquiry makes it ping the
    ''' terminal first, and VfiRebootCommand tells RunProfile to wait for a restart instead of
    ''' relaying a session.
    ''' </summary>
    Private _currentPacketType As PacketType
    ''' <summary>
    ''' Set when the terminal requests an XCDL or XCDLF component block, and cleared when a "="
    ''' login packet is rewritten; RunProfile reads it after a partial download to decide whether to
    ''' take the terminal through one more login exchange.
    ''' </summary>
    Private _componentsDownloaded As Boolean
    ''' <summary>
    ''' Polled only at the heads of the loops in RunProfile and WaitForTerminalToReboot, so a send
    ''' or read already under way finishes before cancelling takes effect.
    ''' </summary>
    Private _cancel As Boolean

    ''' <summary>
    ''' Kinds of request handled; VfiFinalComponent is forwarded under the XCDL name, so only this
    ''' value keeps it apart from VfiComponent.
    ''' </summary>
    Private Enum PacketType
        None
        TmsEnquiry
        VfiPartial
        VfiFull
        VfiComponent
        VfiFinalComponent
        VfiRebootCommand
    End Enum

    ''' <summary>
    ''' Starts with no file, no progress and no pending packet type; RunProfile sets TmsEnquiry
    ''' before its first bridging call.
    ''' </summary>
    Sub New()

        _currentFile = ""
        _currentFileSize = 0
        _currentFilePosition = 0
        _statusMessage = ""
        _currentPacketType = PacketType.None
        _componentsDownloaded = False
        _cancel = False


    End Sub

    ''' <summary>
    ''' After sending a reboot command to the terminal this call will allow the library to wait for the terminal to 
    ''' restart and come back online again
    ''' </summary>
    ''' <remarks>
    '''  warning-  this will have to block the thread until it is reconnected!!!!!
    ''' </remarks>
    Private Function WaitForTerminalToReboot(ByRef device As Communications.Device, ByRef profile As ZontalkProfile) As Integer

        ' The result stays 1 unless an "R" reply arrives: null arguments, cancellation and an "E"
        ' reply all end the call with 1, which RunProfile reports as a failed wait.
        Dim iRetVal As Integer = 1
        If device Is Nothing Or profile Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Null value(s) passed", 0, _errorInfo, -1)
            Return iRetVal
        End If

        ' Only the ISO protocol wrapper over device is used to poll the terminal here.
        Dim ppIso8583 As New IsoProcotocolParameters
        Dim ppZontalk As New ZontalkProtocolParameters
        Dim objIsoProtocol As New IsoProtocol(device, ppIso8583, False)

        Dim strEnquiryResponse As String = ""
        Dim iSentEnquiryCount As Integer = 0
        Dim blnIsTerminalBackOnline As Boolean = False

        ' Loops until one of the two recognised replies arrives or the run is cancelled. Send and
        ' read failures are logged and the enquiry is retried on the next cycle.
        While Not blnIsTerminalBackOnline And Not _cancel

            'send an enq packet every 5 seconds
            iSentEnquiryCount = 0
            ' Five one-second sleeps give about five seconds between enquiries;
            ' Application.DoEvents keeps the Windows Forms message queue serviced while this
            ' thread blocks.
            While iSentEnquiryCount < 5
                Threading.Thread.Sleep(1000)
                Application.DoEvents()
                iSentEnquiryCount += 1
            End While

            'now send packet - 
            If objIsoProtocol.SendPacket("5.9,0,LS,Q,0,0,,,") <> 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Failed sending packet to device", 0, _errorInfo, -1)
            Else
                ' A read is attempted only after a successful send; either failure is logged, and
                ' the outer loop sends the enquiry again after the next five-second wait.
                If objIsoProtocol.ReadPacket(strEnquiryResponse) <> 0 Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Failed reading packet to device", 0, _errorInfo, -1)
                Else
                    Dim objCsvRecord As New CSVRecord
                    Dim strEnquiryResponseFields(-1) As String
                    Dim iEnquiryResponseFieldsLength As Integer = 0

                    ' Splits the reply into CSV fields; the field-count checks below keep a short
                    ' reply from being indexed past its end.
                    objCsvRecord.BreakOutFields(strEnquiryResponseFields, iEnquiryResponseFieldsLength, strEnquiryResponse)

                    'expecting a E (error) response 
                    If iEnquiryResponseFieldsLength >= 3 AndAlso strEnquiryResponseFields(2) = "E" Then

                        ' Ends the wait, but the result is left at 1.
                        blnIsTerminalBackOnline = True

                        'expecting L - R (reset/restart)
                    ElseIf iEnquiryResponseFieldsLength >= 9 AndAlso strEnquiryResponseFields(8) = "R" Then
                        ' Field 8 equal to "R" is the only reply that returns 0; for example, a
                        ' reply of nine or more fields with "R" at index 8 stops the loop with 0.
                        blnIsTerminalBackOnline = True
                        iRetVal = 0
                    End If
                End If
            End If

        End While

        Return iRetVal

    End Function

    ''' <summary>
    ''' Returns 0 when the terminal's request has been forwarded and the reply relayed back, when
    ''' the terminal asks for a reboot, or, with exitOnTmsEnquiryPacket, once the login exchange is
    ''' done. Returns 2 when the opening ping is answered with "E", and 1 otherwise. The opening
    ''' pings go to clientDevice, and RunProfile passes its serial device in that role. packet is
    ''' overwritten during the exchange.
    ''' </summary>
    Private Function PutClientIntoTMSMode(ByRef clientDevice As Communications.Device, ByRef serverDevice As Communications.Device, ByRef profile As ZontalkProfile, ByRef packet As Byte(), Optional ByVal exitOnTmsEnquiryPacket As Boolean = False) As Integer

        Dim iRetVal As Integer = 1

        If clientDevice Is Nothing Or serverDevice Is Nothing Or profile Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Null value(s) passed", 0, _errorInfo, -1)
            Return iRetVal
        End If

        ' The opening ping uses the ISO protocol on clientDevice; the Zontalk protocols are
        ' created only after it has succeeded.
        Dim ppIso8583 As New IsoProcotocolParameters
        Dim objIsoProtocol As New IsoProtocol(clientDevice, ppIso8583, False)
        Dim ppZontalk As ZontalkProtocolParameters

        Dim objProtocolClient As ZontalkProtocol
        Dim objProtocolServer As ZontalkProtocol
        Dim objFields As New CSVRecord
        Dim strFields(-1) As String
        Dim iFieldCount As Integer = 0
        Dim blnExit As Boolean = False
        Dim iZontalkVersionCount As Integer = 0
        Dim strZontalkVersionInfoToTerminal As String = ""
        Dim strEnquiryResponse As String = ""

        ' Only the first call of a cycle pings the terminal; later calls from RunProfile's loop
        ' keep a VFI type here and go straight to reading the terminal's packet.
        If _currentPacketType = PacketType.TmsEnquiry Then

            'info for first ping to initiaite download - tell terminal to download release or config files - F=full, P=partial 

            Select Case profile.ZontalkPassThruType
                ' A pass-through type not listed here leaves the letter empty, so the ping carries
                ' an empty field.
                Case ZontalkProfile.PassThruType.DownloadFilesToTerminal
                    strZontalkVersionInfoToTerminal = "T"
                Case ZontalkProfile.PassThruType.ForceFullDownloadToTerminal
                    strZontalkVersionInfoToTerminal = "F"
                Case ZontalkProfile.PassThruType.ForceFullTMSEnquiry
                    strZontalkVersionInfoToTerminal = "R"
            End Select

            ' Up to three pings: an "E" reply returns 2, and a "U" reply with "A" or "H" at index
            ' 8 moves on to the Zontalk exchange. Three replies of any other kind end with 1, and
            ' a send or read failure ends at once.
            While iZontalkVersionCount < 3 And Not blnExit

                'send initial ping to terminal
                If objIsoProtocol.SendPacket(TextUtils.Concatenate("5.9,2,U,Q,0,0,,,", strZontalkVersionInfoToTerminal, ",", "", "", "", "", "", "", "", "", "", "", "", "")) <> 0 Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Failed sending packet to device", 0, _errorInfo, -1)
                    blnExit = True
                Else
                    If objIsoProtocol.ReadPacket(strEnquiryResponse) <> 0 Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Failed reading packet to device", 0, _errorInfo, -1)
                        blnExit = True
                    Else

                        objFields.BreakOutFields(strFields, iFieldCount, strEnquiryResponse)

                        'expecting a E response
                        If iFieldCount >= 3 AndAlso strFields(2) = "E" Then
                            ' Waits a second and flushes the terminal's input before returning 2,
                            ' so stray bytes are not left for the next read.
                            System.Threading.Thread.Sleep(1000)
                            'flush any junk that might be in the buffer
                            clientDevice.FlushInputBuffer(True)
                            iRetVal = 2
                            iZontalkVersionCount = 3

                            'expecting a U response back wiht an "H" or A"
                        ElseIf iFieldCount >= 9 AndAlso strFields(2) = "U" Then
                            ' A "U" reply with any other value at index 8 logs and fails; setting
                            ' the count to 3 ends the loop in both cases.
                            If strFields(8) <> "A" And strFields(8) <> "H" Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Unidentified TMS response", 0, _errorInfo, -1)
                                blnExit = True
                            End If
                            iZontalkVersionCount = 3
                        Else
                            iZontalkVersionCount += 1
                            If iZontalkVersionCount >= 3 Then
                                blnExit = True
                            End If
                        End If
                    End If
                End If

            End While

        End If

        If Not blnExit And iRetVal <> 2 Then

            'set up our SDK protocol for communication with terminal
            ppZontalk = New ZontalkProtocolParameters
            ' Both Zontalk protocols are built over this one parameter object, which the steps
            ' below change between sends.
            profile.SetZontalkProtocolParameters(ppZontalk)
            ppZontalk.PassThruMode = True

            'set up protocols  - we wont write anything until we have succseful connected to both the server first
            'this is important - so that when this dll bridges the devices they are blocked
            objProtocolClient = New ZontalkProtocol(clientDevice, ppZontalk)
            objProtocolServer = New ZontalkProtocol(serverDevice, ppZontalk)

            ' Cleared before the first Zontalk read from the terminal.
            packet = Nothing

            'the terminal will start the download process - the first packet from the terminal is always the enq packet
            If objProtocolClient.ReadPacket(packet) <> 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Failed reading packet from device", 0, _errorInfo, -1)

            ElseIf packet.Length = 3 AndAlso packet(2) = 4 Then
                'terminal has requested a reboot after download is complete
                _currentPacketType = PacketType.VfiRebootCommand
                ' A three-byte packet whose byte at index 2 is 4 is the terminal's reboot request;
                ' returning 0 with VfiRebootCommand set makes RunProfile wait for the restart.
                iRetVal = 0

            ElseIf packet.Length > 4 Then

                ' Decodes the packet as UTF-8 after passing offset 2 and Length - 3 to Extract, so
                ' the leading bytes are not parsed as fields.
                strEnquiryResponse = System.Text.Encoding.UTF8.GetString(ByteArrayUtils.Extract(packet, 2, packet.Length - 3))
                objFields.BreakOutFields(strFields, iFieldCount, strEnquiryResponse)

                ' Reset so that a packet matching none of the cases below leaves the type at None,
                ' and nothing is sent onward.
                _currentPacketType = PacketType.None

                ' The branches below read fields up to index 11, so a packet of 12 fields or fewer
                ' is dropped with result 1.
                If iFieldCount > 12 Then

                    'TERMINAL LOOKS TO BE INITIATING A DOWNLOAD
                    If strFields(2) = "=" Then
                        ' A "=" packet is the terminal's login. The profile's application name and
                        ' terminal id replace fields 10 and 8, and field 1 is recomputed from
                        ' fields 8 onward because those replacements change that text's length.
                        _componentsDownloaded = False
                        strFields(10) = profile.ApplicationName
                        strFields(8) = profile.TerminalId
                        strFields(1) = GetPayloadLength(strFields)
                        objFields.BuildPacket(strFields, iFieldCount, strEnquiryResponse)
                        packet = System.Text.Encoding.UTF8.GetBytes(strEnquiryResponse)

                        'set pass thru to false while loging in BUT we need to add the headers and trailor to the packet
                        ppZontalk.PassThruModeButAddHeaderAndTrailor = True


                        ' Connect, StartProtocol and the send run in that order; the first failure
                        ' stops the chain and sets blnExit, so the request handling below is
                        ' skipped.
                        If serverDevice.Connect <> 0 Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Failed connecting to server", 0, _errorInfo, -1)
                            blnExit = True
                        ElseIf objProtocolServer.StartProtocol <> 0 Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Failed reading ENQ characater from server", 0, _errorInfo, -1)
                            blnExit = True

                            'send through version information
                        ElseIf objProtocolServer.SendPacket(packet) <> 0 Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Failed sending packet to server", 0, _errorInfo, -1)
                            blnExit = True
                        Else

                            'remove the headers and trailor to the packet
                            ppZontalk.PassThruModeButAddHeaderAndTrailor = False

                            'read tms version information
                            If objProtocolServer.ReadPacket(packet) <> 0 Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Failed reading packet from server", 0, _errorInfo, -1)
                                blnExit = True
                            ElseIf objProtocolClient.SendPacket(packet) <> 0 Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Failed sending packet to client", 0, _errorInfo, -1)
                                blnExit = True

                                'read the next packet (download request) from server
                            ElseIf objProtocolServer.ReadPacket(packet) <> 0 Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Failed reading packet from server", 0, _errorInfo, -1)
                                blnExit = True
                            ElseIf objProtocolClient.SendPacket(packet) <> 0 Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Failed sending packet to client", 0, _errorInfo, -1)
                                blnExit = True

                                'read the next packet (confirm download request) from client
                            ElseIf objProtocolClient.ReadPacket(packet) <> 0 Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Failed reading packet from client", 0, _errorInfo, -1)
                                blnExit = True
                            ElseIf objProtocolServer.SendPacket(packet) <> 0 Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Failed sending packet to server", 0, _errorInfo, -1)
                                blnExit = True
                                'read the next packet (confirm download request) from client
                            ElseIf objProtocolClient.ReadPacket(packet) <> 0 Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Failed reading packet from client", 0, _errorInfo, -1)
                                blnExit = True
                            Else


                                'we have successfully put the client into zontalk mode - for both the server and client it looks like they have performed a login to the tms server

                                'at this point we could disconnect from server/tms - depends on the radio
                                serverDevice.Disconnect()

                                ' The chain above relays two server packets to the terminal and
                                ' one terminal packet to the server. The second terminal packet is
                                ' not forwarded; it is parsed here as the download request, with
                                ' the same offset-2 decoding as the login packet.
                                strEnquiryResponse = System.Text.Encoding.UTF8.GetString(ByteArrayUtils.Extract(packet, 2, packet.Length - 3))
                                objFields.BreakOutFields(strFields, iFieldCount, strEnquiryResponse)

                                If exitOnTmsEnquiryPacket Then
                                    ' With exitOnTmsEnquiryPacket the call ends after the login
                                    ' exchange, returning 0 without forwarding any request;
                                    ' RunProfile uses this after a partial download that included
                                    ' components.
                                    iRetVal = 0
                                End If

                            End If
                        End If
                    End If


                    ' Handles a request parsed from either the first packet or the one read after
                    ' login; it is skipped after a failure and when the caller asked to stop at
                    ' the login.
                    If (Not blnExit AndAlso packet.Length > 4) And Not exitOnTmsEnquiryPacket Then

                        _currentPacketType = PacketType.None

                        If iFieldCount > 12 Then

                            ' In every VFI case fields 4, 5 and 7 are overwritten from the
                            ' profile, while the release and config titles at 10 and 11 are filled
                            ' only when the terminal left them empty.
                            If strFields(0) = "VFI" And strFields(2) = "XDL" And strFields(3) = "F" Then
                                'info for first ping to initiaite download - tell terminal to download release or config files - F=full, P=partial 
                                strFields(4) = profile.ApplicationName
                                strFields(5) = profile.TerminalId

                                'insert block size
                                strFields(7) = profile.BlockSize

                                If strFields(10) = "" Then strFields(10) = profile.ReleaseTitle
                                If strFields(11) = "" Then strFields(11) = profile.ConfigTitle

                                _currentPacketType = PacketType.VfiFull

                            ElseIf strFields(0) = "VFI" And strFields(2) = "XDL" And strFields(3) = "P" Then
                                'info for first ping to initiaite download - tell terminal to download release or config files - F=full, P=partial 
                                strFields(4) = profile.ApplicationName
                                strFields(5) = profile.TerminalId

                                'insert block size
                                strFields(7) = profile.BlockSize

                                If strFields(10) = "" Then strFields(10) = profile.ReleaseTitle
                                If strFields(11) = "" Then strFields(11) = profile.ConfigTitle

                                _currentPacketType = PacketType.VfiPartial

                            ElseIf strFields(0) = "VFI" And strFields(2) = "XCDL" Then

                                strFields(4) = profile.ApplicationName
                                strFields(5) = profile.TerminalId

                                'insert block size
                                strFields(7) = profile.BlockSize

                                If strFields(10) = "" Then strFields(10) = profile.ReleaseTitle
                                If strFields(11) = "" Then strFields(11) = profile.ConfigTitle

                                _currentPacketType = PacketType.VfiComponent
                                _componentsDownloaded = True

                            ElseIf strFields(0) = "VFI" And strFields(2) = "XCDLF" Then

                                'this is the last packet for the download - as the length is less than the blocksize
                                strFields(2) = "XCDL"

                                strFields(4) = profile.ApplicationName
                                strFields(5) = profile.TerminalId

                                'insert block size
                                strFields(7) = profile.BlockSize

                                If strFields(10) = "" Then strFields(10) = profile.ReleaseTitle
                                If strFields(11) = "" Then strFields(11) = profile.ConfigTitle
                                ' XCDLF has already been renamed to XCDL for forwarding; only
                                ' _currentPacketType remembers that it was the final block.
                                _currentPacketType = PacketType.VfiFinalComponent
                                _componentsDownloaded = True

                            Else
                                ' An unrecognised request is logged and the type stays None, so
                                ' the rebuilt packet below is never sent and the result stays 1.
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Unknown packet type received from terminal", 0, _errorInfo, -1)

                            End If

                            ' Rebuilds the rewritten fields into text; only partial requests are
                            ' also saved to vfi.txt in the working folder.
                            objFields.BuildPacket(strFields, iFieldCount, strEnquiryResponse)
                            If _currentPacketType = PacketType.VfiPartial Then
                                WriteVFIPacket(profile.WorkingFolder, strEnquiryResponse)
                            End If

                            packet = System.Text.Encoding.UTF8.GetBytes(strEnquiryResponse)

                            'set pass thru to false while loging in BUT we need to add the headers and trailor to the packet
                            ppZontalk.PassThruModeButAddHeaderAndTrailor = True

                        End If

                        ' The server link is closed at this point after the login exchange,
                        ' because of the disconnect that follows it, so it is reopened and the
                        ' protocol restarted before the request is sent.
                        If _currentPacketType <> PacketType.None Then
                            If Not serverDevice.Connected Then
                                If serverDevice.Connect <> 0 Then
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Failed connecting to server", 0, _errorInfo, -1)
                                    blnExit = True
                                ElseIf objProtocolServer.StartProtocol <> 0 Then
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Failed reading ENQ characater from server", 0, _errorInfo, -1)
                                    blnExit = True
                                End If
                            End If

                            'send
                            If Not blnExit Then

                                If objProtocolServer.SendPacket(packet) <> 0 Then
                                    ' A failed send or relay here is logged without setting
                                    ' blnExit; the result simply stays 1.
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Failed sending packet to server", 0, _errorInfo, -1)
                                Else

                                    'remove the headers and trailor to the packet
                                    ppZontalk.PassThruModeButAddHeaderAndTrailor = False

                                    If objProtocolServer.ReadPacket(packet) <> 0 Then
                                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Failed reading packet from server", 0, _errorInfo, -1)
                                    ElseIf objProtocolClient.SendPacket(packet) <> 0 Then
                                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Failed sending packet to client", 0, _errorInfo, -1)
                                    Else
                                        ' The modified request reached the server and its reply
                                        ' reached the terminal.
                                        iRetVal = 0
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        Return iRetVal


    End Function

    ''' <summary>
    ''' Returns 0 once a partial VFI download finishes, 3 when the terminal answers the opening ping
    ''' with "E", and 2 when cancelled, which overrides any other result. Returns 1 on a null
    ''' profile and on other failures.
    ''' </summary>
    Public Function RunProfile(ByRef profile As ZontalkProfile) As Integer Implements IRunProfile.RunProfile

        Dim iRetVal As Integer = 1

        If profile Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Null value(s) passed", 0, _errorInfo, -1)
            Return iRetVal
        End If

        ' client is built from the socket parameters and server from the serial parameters; they
        ' are passed to PutClientIntoTMSMode in swapped order, so the serial device fills its
        ' clientDevice role.
        Dim client As Communications.Device = New Communications.Device(profile.GetSocketDeviceParametersObjcet(True), Nothing)
        Dim server As Communications.Device = New Communications.Device(profile.GetSerialDeviceParametersObjcet(False), Nothing)

        Dim protocolParameters As New ZontalkProtocolParameters
        Dim protocolClient As ZontalkProtocol
        Dim protocolServer As ZontalkProtocol

        Dim blnInError As Boolean = False
        Dim packetFromClient() As Byte = Nothing
        Dim packetFromServer() As Byte = Nothing
        Dim blnSessionSuccess As Boolean = False
        Dim objPacket As New TZontalkPacket
        Dim blnIsVFIPacket As Boolean = False
        Dim blnHasResumeDownloadBeenSent As Boolean = False
        Dim blnReadPacket As Boolean = False
        Dim strPacketContent As String = ""

        ' One parameter object, set to pass-through and then filled from the profile, is given to
        ' both protocols.
        protocolParameters.PassThruMode = True
        profile.SetZontalkProtocolParameters(protocolParameters)

        protocolClient = New ZontalkProtocol(client, protocolParameters)
        protocolServer = New ZontalkProtocol(server, protocolParameters)

        server.Configure()
        client.Configure()

        ' Starting in TmsEnquiry makes the first bridging call ping the terminal.
        _currentPacketType = PacketType.TmsEnquiry

        ' Only the serial device is connected here; the socket device is connected inside
        ' PutClientIntoTMSMode once the terminal has sent its request.
        If server.Connect <> 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Failed connecting to terminal/ped", 0, _errorInfo, -1)
            Return iRetVal
        End If

        ' Each pass makes one bridging call and, when it succeeds, relays one session. It repeats
        ' for further VFI requests until a partial request completes, an error occurs or the run
        ' is cancelled.
        Do While Not blnInError And Not blnIsVFIPacket And Not _cancel

            'download thread initates a request tms session with terminal

            Select Case PutClientIntoTMSMode(server, client, profile, packetFromClient)

                Case 1
                    'failed putting terminal into zontalk connection
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Failed putting client into tms mode", 0, _errorInfo, -1)
                    blnInError = True

                Case 2
                    'most likely the client isnt configured correctly
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Application is not two byte header compliant", 0, _errorInfo, -1)
                    ' Code 2 from the bridging call is reported to the caller as 3.
                    iRetVal = 3
                    blnInError = True

                Case 0 'we are in zontalk tms session - terminal should now wait for reponse 

                    If _currentPacketType = PacketType.VfiRebootCommand Then
                        ' After a reboot request the loop waits for the terminal to come back,
                        ' then resets to TmsEnquiry and drops the socket link, so the next pass
                        ' starts the whole exchange again.
                        If WaitForTerminalToReboot(server, profile) <> 0 Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Failed waiting for device to reboot", 0, _errorInfo, -1)
                            blnInError = True
                        Else
                            _currentPacketType = PacketType.TmsEnquiry
                            If client.Connected Then client.Disconnect()
                        End If

                    Else

                        ' Reset for each session, so each forwarded request gets its own relay
                        ' loop.
                        blnSessionSuccess = False

                        ' Each round reads one packet from the socket side, forwards it to the
                        ' serial side, reads the serial side's reply and forwards that back; the
                        ' socket-side packet is then parsed for progress.
                        While Not blnInError And Not blnSessionSuccess And Not _cancel

                            'read all zontalk packets from terminal
                            If protocolClient.ReadPacket(packetFromServer) <> 0 Then 'reply to enquiry - file download (configuration/release)
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Failed reading packet from server", 0, _errorInfo, -1)
                                blnInError = True
                            ElseIf protocolServer.SendPacket(packetFromServer) <> 0 Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Failed sending packet to client", 0, _errorInfo, -1)
                                blnInError = True
                            ElseIf protocolServer.ReadPacket(packetFromClient) <> 0 Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Failed reading packet to client", 0, _errorInfo, -1)
                                blnInError = True
                            ElseIf protocolClient.SendPacket(packetFromClient) <> 0 Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Failed reading packet from server", 0, _errorInfo, -1)
                                blnInError = True
                            Else

                                blnReadPacket = True

                                ' The resume check runs only until the first resume reply is seen
                                ' in this RunProfile call; the flag is not reset between passes,
                                ' and that round is not parsed for progress.
                                If Not blnHasResumeDownloadBeenSent Then
                                    ' The packet type is taken from the serial side's reply, as
                                    ' two characters read at offset 2.
                                    strPacketContent = System.Text.Encoding.UTF8.GetString(ByteArrayUtils.Extract(packetFromClient, 2, 2))

                                    If objPacket.GetPacketType(strPacketContent) = TZontalkPacket.ZONTALK_PACKETTYPE.ZONTALK_PT_RESUMEFILE Then

                                        ' On a resume, one extra packet goes from client to server.
                                        ' That round is not parsed for progress.
                                        If protocolClient.ReadPacket(packetFromServer) <> 0 OrElse protocolServer.SendPacket(packetFromServer) <> 0 Then
                                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Failed relaying resume packet", 0, _errorInfo, -1)
                                            blnInError = True
                                        End If

                                        blnHasResumeDownloadBeenSent = True
                                        blnReadPacket = False
                                    End If
                                End If

                                If blnReadPacket Then
                                    strPacketContent = System.Text.Encoding.UTF8.GetString(ByteArrayUtils.Extract(packetFromServer, 2, packetFromServer.Length - 3))
                                    objPacket.BreakOutPacket(strPacketContent)
                                    Select Case objPacket.GetPacketType(strPacketContent)
                                        Case TZontalkPacket.ZONTALK_PACKETTYPE.ZONTALK_PT_SETDIRECTORY
                                        ' OPENFILE starts a file at position 0, APPENDTOFILE
                                        ' resumes at the packet's offset, and each WRITEDATA adds
                                        ' its data size; for example, an append at offset 512
                                        ' followed by two 256-byte writes gives position 1024.
                                        Case TZontalkPacket.ZONTALK_PACKETTYPE.ZONTALK_PT_OPENFILE
                                            _currentFile = objPacket.strFilename
                                            _currentFilePosition = 0
                                            _currentFileSize = objPacket.lFileSize
                                        Case TZontalkPacket.ZONTALK_PACKETTYPE.ZONTALK_PT_APPENDTOFILE
                                            _currentFile = objPacket.strFilename
                                            _currentFilePosition = objPacket.lDataOffset
                                            _currentFileSize = objPacket.lFileSize
                                        Case TZontalkPacket.ZONTALK_PACKETTYPE.ZONTALK_PT_WRITEDATA
                                            _currentFilePosition += objPacket.lDataSize
                                        Case TZontalkPacket.ZONTALK_PACKETTYPE.ZONTALK_PT_MESSAGE
                                            _statusMessage = objPacket.strData
                                        Case TZontalkPacket.ZONTALK_PACKETTYPE.ZONTALK_PT_SESSIONSUCCESS
                                            ' Success ends the relay loop; the outer loop then
                                            ' checks whether this session was for a partial
                                            ' download.
                                            blnSessionSuccess = True
                                        Case TZontalkPacket.ZONTALK_PACKETTYPE.ZONTALK_PT_SESSIONUNSUCCESSFUL
                                            blnInError = True
                                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Download process failed - exiting", 0, _errorInfo, -1)
                                        Case Else

                                    End Select
                                End If
                            End If
                        End While
                    End If

            End Select

            ' The socket link is dropped after every pass; the next bridging call reconnects it
            ' before forwarding anything.
            client.Disconnect()

            ' A completed partial request ends the run with 0. If component blocks were requested,
            ' the terminal is first taken through one more login exchange that stops at the login.
            If Not blnInError And Not _cancel AndAlso _currentPacketType = PacketType.VfiPartial Then
                If _componentsDownloaded Then
                    _currentPacketType = PacketType.TmsEnquiry
                    PutClientIntoTMSMode(server, client, profile, packetFromClient, True)
                End If

                blnIsVFIPacket = True
                iRetVal = 0

            End If
        Loop

        If _cancel Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.WarningSeverity, "Run Zontalk Profile Cancelled by User", 0, Nothing, -1)
            iRetVal = 2
        End If

        ' After the loop, both links are closed whatever the result.
        If server.Connected Then server.Disconnect()
        If client.Connected Then client.Disconnect()

        Return iRetVal

    End Function

    ''' <summary>
    ''' Measures the CSV text of fields 8 onward. For example, with 13 fields, indices 8 to 12 are
    ''' copied into a 5-element array and rebuilt with BuildPacket, and the length of that text is
    ''' returned.
    ''' </summary>
    Private Function GetPayloadLength(ByVal fields() As String) As Integer

        Dim objFields As New CSVRecord
        Dim iFieldCount As Integer = 0
        Dim strFields(-1) As String
        Dim strPacket As String = ""

        ' Sized to fields.Length - 8 elements, so at least 8 fields are required; the only caller
        ' passes more than 12, so the copy is never empty.
        ReDim strFields(fields.Length() - 8 - 1)

        For iCount As Integer = 8 To fields.Length - 1
            strFields(iFieldCount) = fields(iCount)
            iFieldCount += 1
        Next

        objFields.BuildPacket(strFields, strFields.Length, strPacket)

        Return strPacket.Length

    End Function

#Region "Interface"

    Public ReadOnly Property CurrentFile() As String Implements IRunProfile.CurrentFile
        Get
            Return _currentFile
        End Get
    End Property
    Public ReadOnly Property CurrentFileSize() As Long Implements IRunProfile.CurrentFileSize
        Get
            Return _currentFileSize
        End Get
    End Property

    Public ReadOnly Property CurrentFilePosition() As Long Implements IRunProfile.CurrentFilePosition
        Get
            Return _currentFilePosition
        End Get
    End Property

    Public ReadOnly Property StatusMessage() As String Implements IRunProfile.StatusMessage
        Get
            Return _statusMessage
        End Get
    End Property

    Public ReadOnly Property ErrorInformation() As ErrorInfo Implements IRunProfile.ErrorInformation
        Get
            ' Returns a new ErrorInfo while _errorInfo is Nothing, so callers always get an
            ' object.
            If _errorInfo Is Nothing Then
                Return New ErrorInfo
            Else
                Return _errorInfo.GetCopy
            End If
        End Get
    End Property

    Public Property Cancel() As Boolean Implements IRunProfile.Cancel
        Get
            Return _cancel
        End Get
        Set(ByVal Value As Boolean)
            ' Setting this to True makes the running loops stop at their next check, and
            ' RunProfile then returns 2.
            _cancel = Value
        End Set
    End Property

    Private Sub WriteVFIPacket(ByVal strConfigFileLoc As String, ByVal strPacket As String)

        Dim objWriteFile As Common.FileSystem
        Dim lFileHandle As Integer

        ' Writes the request as one line to vfi.txt under the folder, after the folder path is
        ' passed through ParsePath for Windows; text without "VFI" is not written.
        If InStr(strPacket, "VFI") > 0 Then

            objWriteFile = New Common.FileSystem

            strConfigFileLoc = Common.FileSystem.ParsePath(strConfigFileLoc, Common.FileSystem.OS.Windows)

            lFileHandle = objWriteFile.OpenFile(strConfigFileLoc & "vfi.txt", Common.FileSystem.OpenFileMode.WriteOnly)

            objWriteFile.WriteLineToFile(lFileHandle, strPacket)

            objWriteFile.CloseFile(lFileHandle)

        End If


    End Sub


#End Region

End Class
