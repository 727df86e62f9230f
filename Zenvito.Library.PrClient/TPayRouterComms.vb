' Manages two links for a client: a main PayRouter link and a SmartManager link, each a
' TPRClientComms built from a TConnectionInfo that is filled in from session parameters for TCP/IP
' or serial use. StartClient builds and connects the main link and starts a ten-second idle timer
' whose ticks test that link. The SmartManager link is only created there; it is connected when a
' packet has to go to it. SendAndReceive runs a state machine that relays packets between the two
' links, encrypting and decrypting PayRouter traffic, until it reaches an exit state, while
' SmSendAndReceive talks to SmartManager alone. Every path shares the busy flag
' m_bBlockCommunications: exchanges set it and stop the timer, idle checks skip while it is set,
' StopClient refuses while it is set, and so it must be cleared before StopClient is called.
Imports Zenvito.Library.Communications
Imports Zenvito.Library.Common

Friend Class TPayRouterComms

    ''' <summary>
    ''' Number of idle read timeouts that triggers an active StillConnected probe. They are counted
    ''' since the monitor last started or the link last answered a probe. With the 10-second timer,
    ''' three timeouts take at least 30 seconds.
    ''' </summary>
    Private Const IDLETIMEMONITOR_MAXEMPTYREADS As Short = 3

    ''' <summary>
    ''' Main PayRouter link and the settings it was built from. StartClient replaces both with new
    ''' objects each time it connects to the server. CheckConnection, Connected and SendAndReceive
    ''' use the link directly, so they rely on StartClient having run with bConnectToServer set.
    ''' </summary>
    Private m_oComm As TPRClientComms
    Private m_oConnInfo As TConnectionInfo

    ''' <summary>
    ''' SmartManager link and its settings, built by StartClient only when bInitialiseSmartManager
    ''' is set. The SmartManager states of SendAndReceive and all of SmSendAndReceive connect it on
    ''' demand and read m_oSmConnInfo.lMaxReadTimeout, so they rely on that set-up having happened.
    ''' </summary>
    Private m_oSmComm As TPRClientComms
    Private m_oSmConnInfo As TConnectionInfo

    ''' <summary>
    ''' Last failure text and code, written by each failing path and read through the public
    ''' properties. Nothing here resets them after a success, so callers should read them only after
    ''' a nonzero return.
    ''' </summary>
    Private m_strErrorMessage As String = ""
    Private m_lErrorCode As Integer

    ''' <summary>
    ''' Windows Forms timer that calls CheckConnection every 10 seconds between exchanges. Its Tick
    ''' is raised through the message loop of the thread that owns it, so idle checks only run while
    ''' that thread pumps messages.
    ''' </summary>
    Private m_tmrIdleTimeMonitor As System.Windows.Forms.Timer
    ''' <summary>
    ''' Idle read timeouts counted by CheckConnection; zeroed whenever the monitor starts and
    ''' whenever a StillConnected probe finds the link alive.
    ''' </summary>
    Private m_lIdleTimeEmptyReadCntr As Integer
    ''' <summary>
    ''' Set True by StopClient and just before StartClient reconnects, and cleared only after a
    ''' successful server connect. It starts False, so the first StartClient calls StopClient, which
    ''' with no comms objects yet simply returns 0.
    ''' </summary>
    Private m_bConnectionClosed As Boolean
    ''' <summary>
    ''' Busy flag for the main link: exchanges and probes set it while they use m_oComm. While it is
    ''' set, CheckConnection skips its tick, Connected reports True without probing, and StopClient
    ''' refuses to run.
    ''' </summary>
    Private m_bBlockCommunications As Boolean

    ''' <summary>
    ''' Which configured address the main link reached: the explicit index passed to StartClient,
    ''' the address number matched by SetConnectionIndex, or 1 for serial.
    ''' </summary>
    Private m_lConnectionIndex As PRCOMMS_CONNECTIONINDEX

    ''' <summary>
    ''' When True, PayRouter packets are encrypted and decrypted at level 3 instead of the
    ''' configured lEncryptionType.
    ''' </summary>
    Private m_bSecureConnection As Boolean

    ''' <summary>
    ''' Set True on the first successful server connect and not cleared anywhere in this class, so
    ''' until then StartIdleTimeMonitor and StopIdleTimeMonitor do nothing.
    ''' </summary>
    Private m_bUseIdleTimer As Boolean

    ''' <summary>
    ''' Session that supplies parameters, AES keys, the IP controller and status reporting; almost
    ''' every method reads it.
    ''' </summary>
    Private _session As PRClientSession
    ''' <summary>
    ''' First three characters of the header of a SMPINBYPASS reply from SmartManager, saved by
    ''' SendAndReceive; empty until such a reply arrives.
    ''' </summary>
    Private _PinbypassProtocolVersion As String = ""

    ''' <summary>
    ''' Keeps the session reference. On Nothing it logs an error and returns without storing it,
    ''' which leaves _session as Nothing.
    ''' </summary>
    Sub New(ByRef session As PRClientSession)
        If (session Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Null value(s) passed", 0, New ErrorInfo(), -1)
            Return
        End If
        _session = session
    End Sub

    ''' <summary>
    ''' Connects the main link when bConnectToServer is set and builds the SmartManager link when
    ''' bInitialiseSmartManager is set. Returns 0 on success and 1 when the server connect fails.
    ''' The catch block records the error but leaves the return value as it was. A positive
    ''' lConnectionIndex picks a fixed address with one attempt. Zero leaves the address to the IP
    ''' controller, and the index is then worked out from the address actually reached.
    ''' </summary>
    Public Function StartClient(ByVal bConnectToServer As Boolean, ByVal bInitialiseSmartManager As Boolean,
                                ByVal lConnectionIndex As Integer, Optional ByVal bForceIndex As Boolean = False) As Integer

        Try

            'Start PayRouterComms if bConnectToServer = true
            StartClient = 1

            ' Reconnecting first tears down a live link. m_bConnectionClosed is then forced True,
            ' so the class reports closed if the connect below fails.
            If bConnectToServer = True Then
                If m_bConnectionClosed = False Then StopClient()
                m_bConnectionClosed = True
            Else
                ' When only SmartManager is being set up again, any existing SmartManager link is
                ' dropped first, ignoring errors, because the code below replaces it with a new
                ' object.
                If bInitialiseSmartManager Then
                    Try
                        If Not m_oSmConnInfo Is Nothing Then m_oSmComm.Disconnect()
                    Catch ex As Exception
                        'Do nothing
                    End Try
                End If
            End If

            If bConnectToServer Then
                m_oConnInfo = New TConnectionInfo()

                ' Only the plain TCP/IP and IP-to-serial modes go through the IP controller; every
                ' other operating mode takes the serial branch below.
                If (_session.Parameters.lOperatingMode = PRClientParms.PRPARMS_OPERATINGMODE.PRPARMS_OM_TCPIPCOMMS) _
                    Or (_session.Parameters.lOperatingMode = PRClientParms.PRPARMS_OPERATINGMODE.PRPARMS_OM_IPTOSERIALCOMMS) Then

                    ' The controller must be initialised with the chosen index before
                    ' GetTcpIpSettings, which asks it for the connection details to use.
                    _session.IpController.InitialiseController(_session.Parameters, _session.Parameters.strConfigFileLocation,
                    _session.Parameters.strConfigFileName, lConnectionIndex, bForceIndex)

                    GetTcpIpSettings(m_oConnInfo, True)

                    m_oComm = New TPRClientComms(m_oConnInfo, False, _session)
                Else
                    'Serial comms
                    GetSerialSettings(m_oConnInfo, True)
                    m_oComm = New TPRClientComms(m_oConnInfo, True, _session)
                End If

                ' A fixed index means one attempt only, overriding the lConnectAttempts value that
                ' the settings call copied in. For example, with lConnectAttempts 3 and index 2
                ' the connect is tried once.
                If lConnectionIndex > 0 Then m_oConnInfo.lConnectionAttempts = 1

                ' On a failed connect the link's error is copied and StartClient stays 1. The idle
                ' timer is therefore not started and m_bConnectionClosed remains True.
                If m_oComm.Connect(False, 0) <> 0 Then
                    m_strErrorMessage = m_oComm.strErrorMessage
                    m_lErrorCode = m_oComm.lErrorCode
                Else
                    'Connection established
                    If (_session.Parameters.lOperatingMode = PRClientParms.PRPARMS_OPERATINGMODE.PRPARMS_OM_SERIALCOMMS) Then
                        ' Serial mode has a single port, so the index is always 1.
                        m_lConnectionIndex = PRCOMMS_CONNECTIONINDEX.PRCOMMS_CI_1
                    Else
                        If lConnectionIndex > 0 Then
                            m_lConnectionIndex = CType(lConnectionIndex, PRCOMMS_CONNECTIONINDEX)
                        Else
                            ' No index was given, so the address the link reports is compared
                            ' against strIPAddress1 to strIPAddress10.
                            SetConnectionIndex(m_oComm.strConnectionData)
                        End If
                    End If

                    ' Only plain TCP/IP passes the connected address back to the controller;
                    ' IP-to-serial does not.
                    If _session.Parameters.lOperatingMode = PRClientParms.PRPARMS_OPERATINGMODE.PRPARMS_OM_TCPIPCOMMS Then
                        _session.IpController.SetConnectionDetails(m_oComm.strConnectionData)
                    End If

                    StartClient = 0
                End If
            Else
                ' With no server connect requested the result is 0, and nothing in the
                ' SmartManager set-up below changes it.
                StartClient = 0
            End If

            'Start SmartManagerComms if bInitialiseSmartManager = true
            If bInitialiseSmartManager Then

                ' The SmartManager link is only built here, not connected; SendAndReceive and
                ' SmSendAndReceive call Connect when they need it.
                m_oSmConnInfo = New TConnectionInfo()

                ' Unlike the main link, SmartManager also accepts TLS over TCP/IP, which
                ' GetTcpIpSettings turns into an encrypted socket.
                If (_session.Parameters.lSmartManagerOperatingMode = PRClientParms.PRPARMS_OPERATINGMODE.PRPARMS_OM_TCPIPCOMMS) _
                    Or (_session.Parameters.lSmartManagerOperatingMode = PRClientParms.PRPARMS_OPERATINGMODE.PRPARMS_OM_IPTOSERIALCOMMS) _
                    Or (_session.Parameters.lSmartManagerOperatingMode = PRClientParms.PRPARMS_OPERATINGMODE.PRPARMS_OM_TLSTCPIPCOMMS) Then

                    GetTcpIpSettings(m_oSmConnInfo, False)
                    m_oSmComm = New TPRClientComms(m_oSmConnInfo, False, _session)
                Else
                    GetSerialSettings(m_oSmConnInfo, False)
                    m_oSmComm = New TPRClientComms(m_oSmConnInfo, True, _session)
                End If
            End If

            ' The idle monitor starts only after a real server connect. m_bUseIdleTimer is set
            ' first because StartIdleTimeMonitor does nothing while it is False.
            If (StartClient = 0) And bConnectToServer = True Then
                m_bUseIdleTimer = True
                StartIdleTimeMonitor()
                m_bConnectionClosed = False
            End If

        Catch ex As Exception
            ' Any exception is recorded as a trapped error; m_bConnectionClosed keeps whatever
            ' value it had reached.
            m_strErrorMessage = "TPayRouterComms.StartClient() Failed - " + ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
        End Try

    End Function

    ''' <summary>
    ''' Fills a connection-info object for TCP/IP. For the main link the controller supplies the
    ''' connection details and session parameters supply the limits. For SmartManager, its single
    ''' address, port, attempts and connect timeout come from the SmartManager parameters, while the
    ''' read and ACK timeouts are shared with the main link.
    ''' </summary>
    Private Sub GetTcpIpSettings(ByRef oConnInfo As TConnectionInfo, ByVal bPayRouterComms As Boolean)

        If bPayRouterComms Then
            'Set the ip address, port number and connection timeout to the values read from the ip addresses file
            _session.IpController.GetConnectionDetails(oConnInfo)

            ' These assignments run after GetConnectionDetails, so the parameter values override
            ' anything the controller put in the same fields.
            oConnInfo.lConnectionAttempts = _session.Parameters.lConnectAttempts
            oConnInfo.lConnectTimeout = _session.Parameters.lConnectTimeout
            oConnInfo.bBlockedSocket = _session.Parameters.bBlockedSocket
            oConnInfo.lMaxReadTimeout = CInt(_session.Parameters.lMaxReadTimeout)
            oConnInfo.lAckTimeout = _session.Parameters.lSerialACKTimeout

            If _session.Parameters.lOperatingMode = PRClientParms.PRPARMS_OPERATINGMODE.PRPARMS_OM_IPTOSERIALCOMMS Then
                oConnInfo.bIpToSerial = True
            Else
                oConnInfo.bIpToSerial = False
            End If

        Else

            oConnInfo.strIPAddress1 = _session.Parameters.strSmartManagerIPAddress
            oConnInfo.lIPPortNo1 = _session.Parameters.lSmartManagerPortNo
            oConnInfo.lConnectionAttempts = _session.Parameters.lSmartManagerConnectionAttempts
            oConnInfo.lConnectTimeout = _session.Parameters.lSmartManagerConnectionTimeout
            oConnInfo.lMaxReadTimeout = CInt(_session.Parameters.lMaxReadTimeout)
            oConnInfo.lAckTimeout = _session.Parameters.lSerialACKTimeout
            ' Only the TLS SmartManager mode asks for an encrypted socket.
            If _session.Parameters.lSmartManagerOperatingMode = PRClientParms.PRPARMS_OPERATINGMODE.PRPARMS_OM_TLSTCPIPCOMMS Then
                oConnInfo.bEncryptedSocket = True
            Else
                oConnInfo.bEncryptedSocket = False
            End If
            If _session.Parameters.lSmartManagerOperatingMode = PRClientParms.PRPARMS_OPERATINGMODE.PRPARMS_OM_IPTOSERIALCOMMS Then
                oConnInfo.bIpToSerial = True
            Else
                oConnInfo.bIpToSerial = False
            End If

        End If

    End Sub

    ''' <summary>
    ''' Fills a connection-info object for serial use. Port, baud, parity, data bits, stop bits and
    ''' flow control come from the main or SmartManager parameters according to bPayRouterComms. The
    ''' attempts, timeouts and packet options at the end come from the main parameters for both
    ''' links.
    ''' </summary>
    Private Sub GetSerialSettings(ByRef oConnInfo As TConnectionInfo, ByVal bPayRouterComms As Boolean)

        Dim iDataBits As Short
        Dim dStopBits As Double

        ' IIf evaluates both arguments, so both port numbers are read either way. The chosen
        ' number is appended to COM; for example, port 3 gives COM3.
        oConnInfo.strComPort = "COM" & IIf(bPayRouterComms, _session.Parameters.iComPort, _session.Parameters.iSmartManagerComPort)
        oConnInfo.lBaudRate = IIf(bPayRouterComms, _session.Parameters.lBaudRate, _session.Parameters.lSmartManagerBaudRate)
        ' Only the first letter of the parity text counts, compared without case, so Even, even
        ' and E all give even parity. Any letter other than E, N, S or M gives odd.
        Select Case CStr(IIf(bPayRouterComms, Mid(_session.Parameters.strParity, 1, 1), Mid(_session.Parameters.strSmartManagerParity, 1, 1))).ToUpper()
            Case "E" : oConnInfo.lParity = TConnectionInfo.CONNECTIONINFO_SERIALPARITY.CONNECTIONINFO_SP_EVEN
            Case "N" : oConnInfo.lParity = TConnectionInfo.CONNECTIONINFO_SERIALPARITY.CONNECTIONINFO_SP_NONE
            Case "S" : oConnInfo.lParity = TConnectionInfo.CONNECTIONINFO_SERIALPARITY.CONNECTIONINFO_SP_SPACE
            Case "M" : oConnInfo.lParity = TConnectionInfo.CONNECTIONINFO_SERIALPARITY.CONNECTIONINFO_SP_MARK
            Case Else : oConnInfo.lParity = TConnectionInfo.CONNECTIONINFO_SERIALPARITY.CONNECTIONINFO_SP_ODD
        End Select

        ' Data bits 4 to 7 map directly; any other value, 8 included, gives 8 data bits.
        iDataBits = IIf(bPayRouterComms, _session.Parameters.iDatabits, _session.Parameters.iSmartManagerDatabits)
        Select Case iDataBits
            Case 4 : oConnInfo.lDatabits = TConnectionInfo.CONNECTIONINFO_DATABITS.CONNECTIONINFO_DB_4DATABITS
            Case 5 : oConnInfo.lDatabits = TConnectionInfo.CONNECTIONINFO_DATABITS.CONNECTIONINFO_DB_5DATABITS
            Case 6 : oConnInfo.lDatabits = TConnectionInfo.CONNECTIONINFO_DATABITS.CONNECTIONINFO_DB_6DATABITS
            Case 7 : oConnInfo.lDatabits = TConnectionInfo.CONNECTIONINFO_DATABITS.CONNECTIONINFO_DB_7DATABITS
            Case Else : oConnInfo.lDatabits = TConnectionInfo.CONNECTIONINFO_DATABITS.CONNECTIONINFO_DB_8DATABITS
        End Select

        ' Exactly 1 or 1.5 stop bits are kept as given; any other value, such as 2 or 0, gives two
        ' stop bits.
        dStopBits = IIf(bPayRouterComms, _session.Parameters.dStopbit, _session.Parameters.dSmartManagerStopbit)
        Select Case dStopBits
            Case 1 : oConnInfo.lStopbit = TConnectionInfo.CONNECTIONINFO_STOPBIT.CONNECTIONINFO_SB_1STOPBIT
            Case 1.5 : oConnInfo.lStopbit = TConnectionInfo.CONNECTIONINFO_STOPBIT.CONNECTIONINFO_SB_15STOPBITS
            Case Else : oConnInfo.lStopbit = TConnectionInfo.CONNECTIONINFO_STOPBIT.CONNECTIONINFO_SB_2STOPBITS
        End Select

        ' iDataBits is reused here to hold the flow control code: 0 is none, 1 is XON/XOFF, 2 is
        ' RTS/CTS, and anything else is DTR/DSR.
        iDataBits = IIf(bPayRouterComms, _session.Parameters.iFlowControl, _session.Parameters.iSmartManagerFlowControl)
        Select Case iDataBits
            Case 0 : oConnInfo.lFlowControl = TConnectionInfo.CONNECTIONINFO_FLOWCONTROL.CONNECTIONINFO_FC_NONE
            Case 1 : oConnInfo.lFlowControl = TConnectionInfo.CONNECTIONINFO_FLOWCONTROL.CONNECTIONINFO_FC_XONXOFF
            Case 2 : oConnInfo.lFlowControl = TConnectionInfo.CONNECTIONINFO_FLOWCONTROL.CONNECTIONINFO_FC_RTSCTS
            Case Else : oConnInfo.lFlowControl = TConnectionInfo.CONNECTIONINFO_FLOWCONTROL.CONNECTIONINFO_FC_DTRDSR
        End Select

        oConnInfo.bDelayPackets = _session.Parameters.bSerialExpectDelayPackets
        oConnInfo.lConnectionAttempts = _session.Parameters.lConnectAttempts
        oConnInfo.lAckTimeout = _session.Parameters.lSerialACKTimeout
        ' The same packet attempt count limits both reads and sends.
        oConnInfo.lReadAttempts = _session.Parameters.lSerialPacketAttempts
        oConnInfo.lSendAttempts = _session.Parameters.lSerialPacketAttempts
        oConnInfo.lConnectTimeout = _session.Parameters.lConnectTimeout
        oConnInfo.lMaxReadTimeout = CInt(_session.Parameters.lMaxReadTimeout)

    End Sub

    ''' <summary>
    ''' Starts a fresh 10-second timer whose ticks run CheckConnection, and zeroes the empty-read
    ''' counter. Both exchange methods call this on the way out, pairing with StopIdleTimeMonitor on
    ''' the way in.
    ''' </summary>
    Private Sub StartIdleTimeMonitor()

        Try

            If m_bUseIdleTimer Then
                m_lIdleTimeEmptyReadCntr = 0
                m_tmrIdleTimeMonitor = New System.Windows.Forms.Timer()
                AddHandler m_tmrIdleTimeMonitor.Tick, AddressOf m_tmrIdleTimeMonitor_Tick
                m_tmrIdleTimeMonitor.Interval = 10000
                m_tmrIdleTimeMonitor.Enabled = True
                m_tmrIdleTimeMonitor.Start()
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Timer callback: each tick runs one idle check of the main link.
    ''' </summary>
    Private Sub m_tmrIdleTimeMonitor_Tick(ByVal sender As Object, ByVal e As EventArgs)
        CheckConnection()
    End Sub

    ''' <summary>
    ''' Stops and drops the idle timer so that no CheckConnection tick lands during an exchange. It
    ''' does nothing if the timer was never used or is already gone.
    ''' </summary>
    Private Sub StopIdleTimeMonitor()

        Try

            If m_bUseIdleTimer Then
                If Not m_tmrIdleTimeMonitor Is Nothing Then
                    m_tmrIdleTimeMonitor.Stop()
                    m_tmrIdleTimeMonitor.Enabled = False
                    m_tmrIdleTimeMonitor = Nothing
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Closes both links and stops the idle monitor. Returns 1 and does nothing else while an
    ''' exchange or probe holds the busy flag. Otherwise it returns the main link's Disconnect
    ''' result, or 0 if that link was never created. Exceptions are swallowed and leave the return
    ''' value as already set.
    ''' </summary>
    Public Function StopClient() As Integer

        Try

            If m_bBlockCommunications Then
                StopClient = 1
                m_strErrorMessage = "Cant stop client as communications with PayRouter are currently in progress"
                m_lErrorCode = ERRNO_PRCOMMS_CANTSTOPCLIENTNOW
            Else

                StopIdleTimeMonitor()
                Try
                    ' SmartManager disconnect errors are ignored so they cannot prevent the main
                    ' link from being closed next.
                    If Not m_oSmComm Is Nothing Then m_oSmComm.Disconnect()
                Catch ex As Exception
                    'Do nothing
                End Try
                If Not m_oComm Is Nothing Then
                    StopClient = m_oComm.Disconnect()
                Else
                    StopClient = 0
                End If
                ' The link is marked closed even when Disconnect reports a failure, so
                ' IsClientStarted turns False either way.
                m_bConnectionClosed = True

            End If

        Catch ex As Exception
            'Do nothing
        End Try

    End Function

    ''' <summary>
    ''' Idle check run by the timer. It lets the main link process idle time with the ping timeout
    ''' and counts read timeouts; at the third it asks StillConnected. A result of 2 from idle
    ''' processing, or 1 or 2 from the probe, stops the client. The whole check is skipped while an
    ''' exchange holds the busy flag, and exceptions are swallowed.
    ''' </summary>
    Public Sub CheckConnection()

        Try

            If m_bBlockCommunications = False Then

                Dim lRet As Integer
                Dim bDisconnect As Boolean = False

                m_bBlockCommunications = True
                lRet = m_oComm.ProcessIdleTime(GetTimeout(PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_PING))
                Select Case lRet

                    Case 1
                        ' Only read timeouts advance the counter. A result of 0 does not reset it,
                        ' so the count covers all timeouts since the monitor started or the link
                        ' last answered, not strictly adjacent ticks.
                        If m_oComm.lErrorCode = ERRNO_PRCOMMS_READTIMEOUT Then

                            'Possible reset of PayRouter - wait for no data 3 times in a row before checking connection
                            m_lIdleTimeEmptyReadCntr = m_lIdleTimeEmptyReadCntr + 1
                            ' Tested with equality: when the count reaches 3 the probe runs. For
                            ' example, timeouts on the ticks at 10, 20 and 30 seconds trigger a
                            ' probe at 30 seconds. If the probe stops the client, the counter is
                            ' zeroed when the monitor next starts.
                            If m_lIdleTimeEmptyReadCntr = IDLETIMEMONITOR_MAXEMPTYREADS Then

                                Select Case m_oComm.StillConnected(GetTimeout(PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_PING))
                                    Case 1
                                        bDisconnect = True
                                    Case 2
                                        bDisconnect = True
                                    Case Else
                                        ' The link answered, so the timeout count starts over.
                                        m_lIdleTimeEmptyReadCntr = 0
                                End Select

                            End If

                        End If

                    Case 2
                        bDisconnect = True

                    Case 0
                        'Do nothing
                End Select

                ' Cleared before StopClient, which would otherwise refuse to run while the flag is
                ' set.
                m_bBlockCommunications = False

                If bDisconnect Then StopClient()

            End If

        Catch ex As Exception
            'Do nothing
        End Try

    End Sub

    ''' <summary>
    ''' Runs one full request and reply exchange, relaying through SmartManager when the session
    ''' uses internal SmartManager comms. The loop sends to PayRouter, reads its reply, forwards
    ''' SmartManager commands, reads SmartManager's answer and sends it back to PayRouter, until an
    ''' exit state. Returns 0 when a final packet is in strInHeader and strInPayload, and 1 on
    ''' failure. DecryptPacket rewrites lPacketType to each reply's type, so later cases act on the
    ''' packet just received.
    ''' </summary>
    Public Function SendAndReceive(ByVal lPacketType As TPRHeaderPkt.PRHEADERPKT_PACKETTYPE, ByVal lPacketTimeoutType As PRCOMMS_TIMEOUT,
                                   ByVal strOutPacket As String, ByRef strInHeader As String, ByRef strInPayload As String, Optional ByRef oTxInfo As PRClientTransInfo = Nothing) As Integer

        Dim strOutHeader As String = ""
        Dim strOutPayload As String = ""
        Dim strOutPacketAll As String = ""
        Dim bCardReaderStatusCommand As Boolean
        Dim dSMStartDateTime As Date
        Dim oStatusMessage As TPRClientStatusMsgPkt
        Dim lCommsState As PRCOMMS_COMMSSTATE
        Dim bPinBypassResponseActive As Boolean

        Try

            ' Defaults to failure, then stops the idle timer and sets the busy flag so that no
            ' idle check or StopClient interferes until the exchange ends.
            SendAndReceive = 1
            StopIdleTimeMonitor()
            m_bBlockCommunications = True
            _session.InitialiseStatusCodeAndMessage()

            oStatusMessage = New TPRClientStatusMsgPkt()
            Dim oHdr As New TPRHeaderPkt(_session)
            bPinBypassResponseActive = False
            ' Card reader status and PIN bypass requests go straight to SmartManager when it is
            ' handled internally; everything else starts with a send to PayRouter.
            ' bCardReaderStatusCommand later selects the card reader status timeout and suppresses
            ' the relaying of delay packets.
            If ((lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPINBYPASS) Or (lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CARDREADERSTATUS)) And
                    _session.Parameters.bInternalSmartManagerComms Then
                bCardReaderStatusCommand = IIf(lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CARDREADERSTATUS, True, False)

                ' When starting transaction the protocol version of pinBypass may be upgraded , but when requesting merchant password, 
                'we still have to use the original low version (the only version terminal recognises at this stage)
                If lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PINVERIFY Then
                    If _PinbypassProtocolVersion <> "" Then
                        strOutPacket = _PinbypassProtocolVersion & Mid(strOutPacket, 4)
                    End If
                End If

                lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_SMSEND
            Else
                lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_PRSEND
            End If

            ' Each state moves to another state or to EXIT. The delay and status cases leave
            ' lCommsState unchanged, so the next pass reads again.
            Do While Not (lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_EXIT)

                Select Case lCommsState

                    Case PRCOMMS_COMMSSTATE.PRCOMMS_CS_PRSEND

                        TPRClientLog.SetCommsLink(TPRClientLog.PRLOG_COMMSLINK.PRLOG_CL_PAYROUTER)
                        ' An encryption failure keeps the error set by EncryptPacket and ends with
                        ' result 1.
                        If EncryptPacket(strOutPacket, strOutPacketAll, lPacketType) <> 0 Then
                            lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_EXIT
                        Else
                            ' A send or read failure on the main link is logged with the link's
                            ' own error and reported to the caller as a terminate error.
                            If m_oComm.SendPacket(strOutPacketAll) <> 0 Then
                                TPRClientLog.LogErrorCodeAndMsg(m_oComm.lErrorCode, m_oComm.strErrorMessage)
                                m_strErrorMessage = "Connection to PayRouter closed"
                                m_lErrorCode = ERRNO_GENERAL_TERMINATE
                                m_bBlockCommunications = False
                                lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_EXIT
                            Else
                                lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_PRRECEIVE
                            End If
                        End If

                    Case PRCOMMS_COMMSSTATE.PRCOMMS_CS_PRRECEIVE
                        TPRClientLog.SetCommsLink(TPRClientLog.PRLOG_COMMSLINK.PRLOG_CL_PAYROUTER)
                        strInHeader = ""
                        strInPayload = ""
                        ' The outputs are cleared before each read so they don't still hold the
                        ' previous packet going in.
                        If m_oComm.ReadPacket(GetTimeout(lPacketTimeoutType), strInHeader, strInPayload, True, True, False) <> 0 Then
                            TPRClientLog.LogErrorCodeAndMsg(m_oComm.lErrorCode, m_oComm.strErrorMessage)
                            m_strErrorMessage = "Connection to PayRouter closed"
                            m_lErrorCode = ERRNO_GENERAL_TERMINATE
                            m_bBlockCommunications = False
                            lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_EXIT
                        Else
                            ' A decryption failure ends with result 1 and the error from
                            ' DecryptPacket. On success the decrypted header and payload replace
                            ' the raw ones.
                            If DecryptPacket(strInHeader, strInPayload, strOutHeader, strOutPayload, lPacketType, False) <> 0 Then
                                lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_EXIT
                            Else
                                strInHeader = strOutHeader
                                strInPayload = strOutPayload
                                Select Case lPacketType
                                    ' Delay from PayRouter: the state stays PRRECEIVE, so the loop
                                    ' reads again with the same timeout.
                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_DELAY
                                        'Delay packet from PayRouter - keep reading

                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ENCRYPTED
                                        'echoing back, but coming from other smartmanagers
                                        If _session.Parameters.bInternalSmartManagerComms Then
                                            ' An encrypted packet that DecryptPacket recognised as
                                            ' SmartManager's own is forwarded to SmartManager as
                                            ' raw header plus payload. Without internal
                                            ' SmartManager comms it is returned to the caller as
                                            ' it is.
                                            strOutPacket = strInHeader & strInPayload
                                            lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_SMSEND
                                        Else
                                            lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_EXIT
                                            SendAndReceive = 0
                                        End If
                                    ' A status message updates the session status, and the loop
                                    ' keeps reading for the real reply.
                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_STATUSMSG
                                        oStatusMessage.BreakOutPacket(strOutPayload)
                                        _session.SetStatusCodeAndMessage(oStatusMessage.strStatusMessage, oStatusMessage.lStatusCode)

                                    ' A PIN bypass packet coming back from PayRouter ends the
                                    ' exchange successfully.
                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPINBYPASS
                                        lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_EXIT
                                        SendAndReceive = 0

                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCARDINFO, TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMADDAMOUNT,
                                             TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPREONLINE, TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMAUTHREQ,
                                                 TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMAUTHRSP, TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCLOSE,
                                                     TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMSHOWTEXT, TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMTAGS,
                                                         TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CARDREADERSTATUS, TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PINVERIFY,
                                                             TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMNOTIFYCONFIRM, TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMDCCPROMPT,
                                                                 TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMGETDATA, TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCONTACTLESSINFO

                                        ' When PayRouter sends a card reader status command,
                                        ' SmartManager's answer has to go back to PayRouter
                                        ' instead of the caller. This flag tells the SMRECEIVE
                                        ' state to do that.
                                        If lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CARDREADERSTATUS Then
                                            bPinBypassResponseActive = True
                                        End If

                                        'Received response from PayRouter is passed as a command to Smartmanager over the smartmanager connection
                                        If _session.Parameters.bInternalSmartManagerComms Then
                                            strOutPacket = strInHeader & strInPayload
                                            lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_SMSEND
                                        Else
                                            lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_EXIT
                                            SendAndReceive = 0
                                        End If

                                    ' A fallback reply whose header parses with response direction
                                    ' is the final answer for the caller. A request, or a header
                                    ' that fails to parse, is forwarded to SmartManager.
                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMFALLBACK
                                        If _session.Parameters.bInternalSmartManagerComms Then

                                            'If sending back the response, or if no card account selected,
                                            'then no need to send back to SmartManager - just return response to caller
                                            If (oHdr.BreakOutPacket(strInHeader) = 0) And
                                                (oHdr.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_RESPONSE) Then
                                                lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_EXIT
                                                SendAndReceive = 0
                                            Else
                                                'Received NOT IMPLEMENTED response from FALLBACK transaction check is passed as a command to Smartmanager
                                                strOutPacket = strInHeader & strInPayload
                                                lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_SMSEND
                                            End If

                                        Else
                                            lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_EXIT
                                            SendAndReceive = 0
                                        End If

                                    Case Else
                                        'Unexepected response from PayRouter
                                        If (lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PUBLICKEY) Or (lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SESSIONKEY) Then
                                            oHdr.BreakOutPacket(strInHeader)
                                            If oHdr.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST Then
                                                strOutPacket = strInHeader & strInPayload
                                                lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_SMSEND
                                            Else
                                                lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_EXIT
                                                SendAndReceive = 0
                                            End If
                                        Else
                                            lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_EXIT
                                            SendAndReceive = 0
                                        End If

                                End Select
                            End If
                        End If

                    Case PRCOMMS_COMMSSTATE.PRCOMMS_CS_SMSEND
                        TPRClientLog.SetCommsLink(TPRClientLog.PRLOG_COMMSLINK.PRLOG_CL_SMARTMANAGER)
                        ' Deadline for the SmartManager read phase, reset each time a packet is
                        ' forwarded. With lMaxReadTimeout 60 it falls 60 seconds from this point,
                        ' and it is checked only when SmartManager sends delay packets.
                        dSMStartDateTime = Date.Now.AddSeconds(m_oSmConnInfo.lMaxReadTimeout)

                        ' The first Connect argument is False when the SmartManager connection
                        ' mode is non-zero or the current packet is PIN bypass, delay or status,
                        ' and True otherwise. For example, mode 0 forwarding an SMCARDINFO command
                        ' passes True. The ping timeout bounds the connect.
                        If m_oSmComm.Connect(IIf((_session.Parameters.lSmartManagerConnectionMode <> 0) Or
                               (lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPINBYPASS) Or
                               (lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_DELAY) Or
                               (lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_STATUSMSG),
                               False, True), GetTimeout(PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_PING)) <> 0 Then
                            ' A connect or send failure leads to the SMERROR state, which reports
                            ' to PayRouter instead of leaving the loop.
                            m_strErrorMessage = m_oSmComm.strErrorMessage
                            m_lErrorCode = m_oSmComm.lErrorCode
                            lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_SMERROR
                        Else
                            If m_oSmComm.SendPacket(strOutPacket) <> 0 Then
                                m_strErrorMessage = m_oSmComm.strErrorMessage
                                m_lErrorCode = m_oSmComm.lErrorCode
                                lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_SMERROR
                            Else
                                lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_SMRECEIVE
                            End If
                        End If

                    Case PRCOMMS_COMMSSTATE.PRCOMMS_CS_SMRECEIVE
                        TPRClientLog.SetCommsLink(TPRClientLog.PRLOG_COMMSLINK.PRLOG_CL_SMARTMANAGER)
                        strInHeader = ""
                        strInPayload = ""
                        'Read response from Smartmanager over the SmartManager connection
                        Dim lReadTimeout As Integer
                        ' Card reader status exchanges wait with their own timeout; all other
                        ' SmartManager reads use the general SmartManager timeout. CInt is needed
                        ' because IIf returns Object.
                        lReadTimeout = CInt(IIf(bCardReaderStatusCommand,
                                GetTimeout(PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_CARDREADERSTATUS),
                                GetTimeout(PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_SMGENERAL)))
                        If m_oSmComm.ReadPacket(lReadTimeout, strInHeader, strInPayload, True, True, False) <> 0 Then
                            m_strErrorMessage = m_oSmComm.strErrorMessage
                            m_lErrorCode = m_oSmComm.lErrorCode
                            ' With connection mode 0 the SmartManager link is closed after each
                            ' failed or finished read; the branches below follow the same rule.
                            If _session.Parameters.lSmartManagerConnectionMode = 0 Then
                                m_oSmComm.Disconnect()
                            End If
                            lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_SMERROR
                        Else
                            If DecryptPacket(strInHeader, strInPayload, strOutHeader, strOutPayload, lPacketType, False) <> 0 Then
                                If _session.Parameters.lSmartManagerConnectionMode = 0 Then
                                    m_oSmComm.Disconnect()
                                End If
                                lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_SMERROR
                            Else
                                strInHeader = strOutHeader
                                strInPayload = strOutPayload
                                Select Case lPacketType
                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ENCRYPTED
                                        'scenario found, if receiving a SMPaymentAccounts / EndOfTrans with an ensmasher response packet
                                        'payrouter should be ABLE to send back the raw receipt data, but a 3rd party app? would still need to send back the raw
                                        'receipt data, and the smartmanager would decrypt the receipt data, and send the receipt data back in raw format
                                        If _session.Parameters.lSmartManagerConnectionMode = 0 Then
                                            m_oSmComm.Disconnect()
                                        End If
                                        ' SmartManager's encrypted answer goes on to PayRouter,
                                        ' and EncryptPacket passes packets typed ENCRYPTED through
                                        ' untouched.
                                        strOutPacket = strOutHeader & strOutPayload
                                        lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_PRSEND

                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_DELAY
                                        ' A delay from SmartManager is sent to PayRouter as the
                                        ' header only, straight to the main link without
                                        ' EncryptPacket, and the state stays SMRECEIVE. Card
                                        ' reader status exchanges skip both the relay and the
                                        ' deadline check.
                                        If Not bCardReaderStatusCommand Then
                                            'Receive a DELAY packet from SmartManager so pass it back to PayRouter to keep the PayRouter connection active
                                            TPRClientLog.SetCommsLink(TPRClientLog.PRLOG_COMMSLINK.PRLOG_CL_PAYROUTER)
                                            m_oComm.SendPacket(strInHeader)
                                            TPRClientLog.SetCommsLink(TPRClientLog.PRLOG_COMMSLINK.PRLOG_CL_SMARTMANAGER)
                                            ' An lMaxReadTimeout of 0 disables the deadline.
                                            ' Otherwise, the first delay packet after the deadline
                                            ' turns the exchange into an SMERROR.
                                            If (m_oSmConnInfo.lMaxReadTimeout > 0) Then
                                                If (Date.Now.CompareTo(dSMStartDateTime) > 0) Then
                                                    m_strErrorMessage = "Max serial or tcpip read time out has been reached"
                                                    m_lErrorCode = ERRNO_TIMOUT_MAXREADTIMEOUT
                                                    lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_SMERROR
                                                    TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
                                                End If
                                            End If
                                        End If

                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_STATUSMSG
                                        oStatusMessage.BreakOutPacket(strOutPayload)
                                        _session.SetStatusCodeAndMessage(oStatusMessage.strStatusMessage, oStatusMessage.lStatusCode)

                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPINBYPASS
                                        ' The first three characters of the answer's header are
                                        ' saved in _PinbypassProtocolVersion and the exchange
                                        ' ends. In this case the SmartManager link is left open,
                                        ' even in mode 0.
                                        _PinbypassProtocolVersion = Mid(strInHeader, 1, 3)
                                        lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_EXIT
                                        SendAndReceive = 0

                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CARDREADERSTATUS
                                        ' Card reader status answer: clearing the flag makes later
                                        ' reads use the general timeout. The answer goes back to
                                        ' PayRouter only when PayRouter asked for it; otherwise it
                                        ' is the caller's result.
                                        bCardReaderStatusCommand = False
                                        If _session.Parameters.lSmartManagerConnectionMode = 0 Then
                                            m_oSmComm.Disconnect()
                                        End If
                                        If bPinBypassResponseActive Then
                                            strOutPacket = strOutHeader & strOutPayload
                                            lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_PRSEND
                                            bPinBypassResponseActive = False
                                        Else
                                            lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_EXIT
                                            SendAndReceive = 0
                                        End If

                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR, TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCARDINFO,
                                            TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMADDAMOUNT, TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPREONLINE,
                                                TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMAUTHREQ, TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMAUTHRSP,
                                                    TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCLOSE, TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMSHOWTEXT,
                                                        TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMTAGS, TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMFALLBACK,
                                                            TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PINVERIFY, TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMNOTIFYCONFIRM,
                                                                TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMDCCPROMPT, TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMGETDATA,
                                                                    TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCONTACTLESSINFO

                                        ' When settlement is not done by PayRouter, the close-card
                                        ' answer is also parsed into oTxInfo, the caller's
                                        ' transaction info, before it is forwarded.
                                        If (lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCLOSE) And (_session.Parameters.bSettlementNotByPayRouter = True) Then

                                            Dim tPayLoad = New TPRPayLoadPacket(_session)
                                            Dim oExtraPktData As New TPRExtraPacketData
                                            tPayLoad.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVCLOSECARDRESPONSE, oTxInfo, strOutPayload, oExtraPktData)
                                        End If

                                        'Any other packet is passed through to PayRouter
                                        strOutPacket = strOutHeader & strOutPayload
                                        If _session.Parameters.lSmartManagerConnectionMode = 0 Then
                                            m_oSmComm.Disconnect()
                                        End If
                                        lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_PRSEND

                                    ' Public key or session key generated by SmartManager is passed to PayRouter
                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PUBLICKEY, TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SESSIONKEY
                                        strOutPacket = strOutHeader & strOutPayload
                                        If _session.Parameters.lSmartManagerConnectionMode = 0 Then
                                            m_oSmComm.Disconnect()
                                        End If
                                        lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_PRSEND

                                    ' Any other SmartManager answer ends the exchange with result
                                    ' 0 and leaves that answer in the caller's strings.
                                    Case Else
                                        'Unexepected response from SmartManager
                                        If _session.Parameters.lSmartManagerConnectionMode = 0 Then
                                            m_oSmComm.Disconnect()
                                        End If
                                        lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_EXIT
                                        SendAndReceive = 0
                                End Select
                            End If
                        End If

                    Case PRCOMMS_COMMSSTATE.PRCOMMS_CS_SMERROR
                        ' sends a packet to PayRouter to notify of the failure
                        If _session.Parameters.lSmartManagerConnectionMode = 0 Then
                            m_oSmComm.Disconnect()
                        End If
                        ' The SmartManager failure is wrapped in an error packet built from the
                        ' stored message and code, then sent to PayRouter, whose reply decides the
                        ' outcome. EncryptPacket leaves error packets unencrypted.
                        strOutPacket = BuildErrorPacket(m_strErrorMessage, m_lErrorCode)
                        lCommsState = PRCOMMS_COMMSSTATE.PRCOMMS_CS_PRSEND

                End Select

            Loop

            ' On a normal exit the busy flag is released and idle monitoring restarts; the log
            ' link is set back to PayRouter for later entries.
            m_bBlockCommunications = False
            StartIdleTimeMonitor()

            TPRClientLog.SetCommsLink(TPRClientLog.PRLOG_COMMSLINK.PRLOG_CL_PAYROUTER)

        Catch ex As Exception

            ' On an exception the result is forced to 1 and the same clean-up as a normal exit
            ' runs, which restores the timer and the busy flag.
            m_strErrorMessage = "TPayRouterComms.SendAndReceive() Failed - " + ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            SendAndReceive = 1
            StartIdleTimeMonitor()
            m_bBlockCommunications = False
            TPRClientLog.SetCommsLink(TPRClientLog.PRLOG_COMMSLINK.PRLOG_CL_PAYROUTER)

        End Try

    End Function

    ''' <summary>
    ''' Produces the wire form of an outgoing packet. Session key, declined public-key session,
    ''' already encrypted and error packets pass through unchanged. All others are wrapped by
    ''' TPRClientEncrypt at a level chosen from the header and settings. SmartManager packets
    ''' (bSmPacket) use level 4 with the SmartManager key and vector. Returns 0 on success, or 1
    ''' with the error stored.
    ''' </summary>
    Private Function EncryptPacket(ByVal strInPacket As String, ByRef strOutPacket As String,
                                   ByVal lPacketType As TPRHeaderPkt.PRHEADERPKT_PACKETTYPE, Optional ByVal bSmPacket As Boolean = False) As Integer

        Dim strErrMsg As String = ""

        Try

            EncryptPacket = 1
            strOutPacket = ""
            Dim bUseLevel As Boolean = False

            If (lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SESSIONKEY) Or
               (lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PUBLICKEYSESSIONDECLINED) Or
               (lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ENCRYPTED) Or
               (lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR) Then
                strOutPacket = strInPacket
                EncryptPacket = 0
            Else
                Dim oClientEncrypt As New TPRClientEncrypt(_session)
                Dim oHdr As New TPRHeaderPkt(_session)
                Dim eEncryptionLevel As TPRClientEncrypt.PRENCRYPT_ENCRYPTIONTYPES

                oHdr.BreakOutPacket(strInPacket)
                ' A public key request that carries both a merchant ID and a client ID uses level
                ' 2. It also switches the session's configured encryption type to level 2, so
                ' later packets sent without a secure connection stay at level 2.
                If (oHdr.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PUBLICKEY) And
                    (oHdr.strMerchantId <> "") And (oHdr.strClientId <> "") Then
                    bUseLevel = True
                    _session.Parameters.lEncryptionType = PRClientParms.PRPARMS_ENCRYPTION.PRPARMS_EC_LEVEL2
                    eEncryptionLevel = TPRClientEncrypt.PRENCRYPT_ENCRYPTIONTYPES.PRENCRYPT_TYPE_LEVEL2
                Else
                    ' Otherwise the level is 3 on a secure connection, or else the configured
                    ' type. The PRClientParms value is converted to a TPRClientEncrypt level by
                    ' its number, so the two enumerations must keep matching values.
                    eEncryptionLevel = CType(IIf(m_bSecureConnection, PRClientParms.PRPARMS_ENCRYPTION.PRPARMS_EC_LEVEL3, _session.Parameters.lEncryptionType),
                                             TPRClientEncrypt.PRENCRYPT_ENCRYPTIONTYPES)

                End If
                ' The direction flag passed is True for anything that is not a request. The
                ' session supplies the keys: SmartManager ones when bSmPacket is set, PayRouter
                ' ones otherwise.
                If oClientEncrypt.BuildPacket(CType(IIf(bSmPacket, TPRClientEncrypt.PRENCRYPT_ENCRYPTIONTYPES.PRENCRYPT_TYPE_LEVEL4, eEncryptionLevel),
                                          TPRClientEncrypt.PRENCRYPT_ENCRYPTIONTYPES), strInPacket, strOutPacket,
                                          CStr(IIf(bSmPacket, _session.GetSmAesSessionKey(), _session.GetAesSessionKey())),
                                          CStr(IIf(bSmPacket, _session.GetSmAesInitVector(), _session.GetAesInitVector())),
                                          CBool(IIf(oHdr.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST, False, True)),
                                          oHdr.strMerchantId, oHdr.strClientId, bUseLevel, bSmPacket) <> 0 Then
                    m_strErrorMessage = oClientEncrypt.strErrorMessage
                    m_lErrorCode = oClientEncrypt.lErrorCode
                Else
                    ' Only after a successful build is a copy with sensitive data obscured written
                    ' to the log; strErrMsg holds that copy here, not an error.
                    SanitisePacket(strInPacket, strErrMsg)
                    TPRClientLog.Logit("ABOUT TO SEND PACKET : " & strErrMsg, False)
                    EncryptPacket = 0
                End If
            End If

        Catch ex As Exception
            m_strErrorMessage = "TPayRouterComms.EncryptPacket() Failed - " + ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            EncryptPacket = 1
        End Try

    End Function

    ''' <summary>
    ''' Turns a received header and payload into plain form and reports the packet's type through
    ''' lPacketType. Unencrypted packets pass through with the header's type. Encrypted packets that
    ''' TPRClientEncrypt identifies as SmartManager's own also pass through, typed ENCRYPTED, so
    ''' that callers forward them. Others are decrypted with the PayRouter key and vector and typed
    ''' from the inner header. Returns 0 on success, or 1 with the error stored.
    ''' </summary>
    Private Function DecryptPacket(ByVal strInHeader As String, ByVal strInPayload As String, ByRef strOutHeader As String, ByRef strOutPayload As String,
                                   ByRef lPacketType As TPRHeaderPkt.PRHEADERPKT_PACKETTYPE, ByRef bEncryptedPacket As Boolean) As Integer
        Dim strErrMsg As String = ""

        Try

            DecryptPacket = 1
            Dim oHdr As New TPRHeaderPkt(_session)

            strOutHeader = ""
            strOutPayload = ""

            ' An outer header that cannot be parsed fails at once and leaves both outputs empty.
            If oHdr.BreakOutPacket(strInHeader) <> 0 Then
                m_strErrorMessage = oHdr.strErrorMessage
                m_lErrorCode = oHdr.lErrorCode
            Else
                If oHdr.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ENCRYPTED Then

                    Dim oClientEncrypt As New TPRClientEncrypt(_session)

                    If oClientEncrypt.IsSmartManagerEncryptedPacket(strInPayload) Then
                        strOutHeader = strInHeader
                        strOutPayload = strInPayload
                        lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ENCRYPTED
                        DecryptPacket = 0
                        TPRClientLog.Logit("RECEIVED PACKET : SmartManager encrypted packet", False)
                    Else

                        ' Same level rule as EncryptPacket, without the public-key case: level 3
                        ' on a secure connection, or else the configured type.
                        If oClientEncrypt.BreakOutPacket(CType(IIf(m_bSecureConnection, PRClientParms.PRPARMS_ENCRYPTION.PRPARMS_EC_LEVEL3, _session.Parameters.lEncryptionType),
                                                               TPRClientEncrypt.PRENCRYPT_ENCRYPTIONTYPES), strInPayload, strOutHeader, strOutPayload,
                                                               _session.GetAesSessionKey(), _session.GetAesInitVector()) <> 0 Then
                            m_strErrorMessage = oClientEncrypt.strErrorMessage
                            m_lErrorCode = oClientEncrypt.lErrorCode
                        Else
                            ' Set only once decryption succeeds; nothing in this method sets it
                            ' back to False.
                            bEncryptedPacket = True
                            ' The inner header is parsed again so that lPacketType reflects the
                            ' decrypted packet rather than the ENCRYPTED wrapper.
                            If oHdr.BreakOutPacket(strOutHeader) <> 0 Then
                                m_strErrorMessage = oHdr.strErrorMessage
                                m_lErrorCode = oHdr.lErrorCode
                            Else
                                lPacketType = oHdr.lPacketType
                                SanitisePacket(strOutHeader & strOutPayload, strErrMsg)
                                TPRClientLog.Logit("RECEIVED PACKET : " & strErrMsg, False)
                                DecryptPacket = 0
                            End If
                        End If
                    End If

                    oClientEncrypt = Nothing

                Else
                    strOutHeader = strInHeader
                    strOutPayload = strInPayload
                    lPacketType = oHdr.lPacketType
                    DecryptPacket = 0
                End If

            End If

            oHdr = Nothing

        Catch ex As Exception
            m_strErrorMessage = "TPayRouterComms.DecryptPacket() Failed - " + ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            DecryptPacket = 1
        End Try

    End Function

    ''' <summary>
    ''' Sends one packet straight to SmartManager and waits for its answer, without involving
    ''' PayRouter. When E2EE mode is on, most packet types are encrypted with SmartManager keys, and
    ''' encrypted answers are decrypted with the SmartManager key and vector. Delay and status
    ''' packets are consumed while reading continues, and any other packet ends the loop with result
    ''' 0. The busy flag and idle timer are handled as in SendAndReceive.
    ''' </summary>
    Public Function SmSendAndReceive(ByVal lPacketTimeoutType As PRCOMMS_TIMEOUT, ByVal strOutPacket As String, ByRef strInHeader As String, ByRef strInPayload As String) As Integer
        Dim strOutHeader As String = ""
        Dim strOutPayload As String = ""
        Dim bDisconnect As Boolean
        Dim oHdr As New TPRHeaderPkt(_session)
        Dim oStatusMessage As TPRClientStatusMsgPkt
        Dim oClientEncrypt As TPRClientEncrypt
        Dim bPinBypassResponse As Boolean = False
        Dim strOutPacketAll As String = ""
        Dim dSMStartDateTime As Date
        Dim strErrMsg As String = ""

        Try

            SmSendAndReceive = 1
            StopIdleTimeMonitor()
            m_bBlockCommunications = True
            _session.InitialiseStatusCodeAndMessage()

            oStatusMessage = New TPRClientStatusMsgPkt()
            oClientEncrypt = New TPRClientEncrypt(_session)

            TPRClientLog.SetCommsLink(TPRClientLog.PRLOG_COMMSLINK.PRLOG_CL_SMARTMANAGER)

            ' The deadline starts before encryption and connect, so they count against
            ' lMaxReadTimeout. With 30, for example, reading stops at the first delay or status
            ' packet arriving more than 30 seconds after this point.
            dSMStartDateTime = Date.Now.AddSeconds(m_oSmConnInfo.lMaxReadTimeout)
            ' The outgoing header is parsed so its type can be tested against the packet types
            ' that this method never end-to-end encrypts.
            oHdr.BreakOutPacket(strOutPacket)

            'If E2EE Encryption for SmartManager communication is enabled.
            If ((_session.Parameters.lE2EEMode <> PRClientParms.PRPARMS_E2EEMODE.PRPARMS_E2EE_DISABLED) And
                (oHdr.lPacketType <> TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CARDREADERSTATUS) And
                (oHdr.lPacketType <> TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_REMOVECARD) And
                (oHdr.lPacketType <> TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPINBYPASS) And
                (oHdr.lPacketType <> TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PRIVATESAVE) And
                (oHdr.lPacketType <> TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CONFIRMTX) And
                (oHdr.lPacketType <> TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SAVETRANS) And
                (oHdr.lPacketType <> TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PRIVATESAVE) And
                (oHdr.lPacketType <> TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_BATCH) And
                (oHdr.lPacketType <> TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PINVERIFY) And
                (oHdr.lPacketType <> TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMDCCPROMPT) And
                (oHdr.lPacketType <> TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMNOTIFYCONFIRM) And
                                        (oHdr.lPacketType <> TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PUBLICKEY) And
                                        (oHdr.lPacketType <> TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_STARTTRANSACTION) And
                                        (oHdr.lPacketType <> TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMGETDATA) And
                (oHdr.lPacketType <> TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCHIPFUELREQUIREMENT) And
                (oHdr.lPacketType <> TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDREFERRAL) And
                (oHdr.lPacketType <> TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDDEVICEINFO)) Then

                ' Level 4 SmartManager encryption. On failure the method restores the busy flag,
                ' idle timer and log link itself, because Exit Function skips the clean-up at the
                ' end, and returns 1.
                If EncryptPacket(strOutPacket, strOutPacketAll, oHdr.lPacketType, True) <> 0 Then
                    m_bBlockCommunications = False
                    StartIdleTimeMonitor()
                    TPRClientLog.SetCommsLink(TPRClientLog.PRLOG_COMMSLINK.PRLOG_CL_PAYROUTER)
                    Exit Function
                End If
                strOutPacket = strOutPacketAll

            End If

            ' This path always passes False as the first Connect argument.
            If m_oSmComm.Connect(False, GetTimeout(PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_PING)) <> 0 Then
                m_strErrorMessage = m_oSmComm.strErrorMessage
                m_lErrorCode = m_oSmComm.lErrorCode
            Else

                If m_oSmComm.SendPacket(strOutPacket) <> 0 Then
                    m_strErrorMessage = m_oSmComm.strErrorMessage
                    m_lErrorCode = m_oSmComm.lErrorCode
                Else

                    bDisconnect = False
                    bPinBypassResponse = False

                    ' Reads until a final packet arrives, a read or decryption fails, or the
                    ' deadline passes; each failure keeps result 1 with the error stored.
                    Do While bDisconnect = False

                        If m_oSmComm.ReadPacket(GetTimeout(lPacketTimeoutType), strInHeader, strInPayload, True, True, False) <> 0 Then
                            m_strErrorMessage = m_oSmComm.strErrorMessage
                            m_lErrorCode = m_oSmComm.lErrorCode
                            bDisconnect = True
                        Else
                            'Possible senario, being sent a SMPaymentAccounts / EndOfTrans command (SMCARDINFO) and then SmartManager needs to decrypt to 
                            'check BIN range, therefore passing a ensmasher receipt packet back as a SMCardInfo response, therefore the smartmanager has decrypted the receipt packet
                            'and needing to be sent back it's raw SMCardInfo response.
                            Dim oHdrAll As New TPRHeaderPkt(_session)
                            ' The answer's header decides how it is handled. An ENCRYPTED answer
                            ' is decrypted at level 3 with the SmartManager key and vector, and
                            ' its inner header is parsed again so later checks see the real type.
                            oHdrAll.BreakOutPacket(strInHeader)
                            If (oHdrAll.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ENCRYPTED) Then
                                If oClientEncrypt.BreakOutPacket(TPRClientEncrypt.PRENCRYPT_ENCRYPTIONTYPES.PRENCRYPT_TYPE_LEVEL3, strInPayload,
                                                                               strOutHeader, strOutPayload, _session.GetSmAesSessionKey(), _session.GetSmAesInitVector()) <> 0 Then
                                    m_strErrorMessage = oClientEncrypt.strErrorMessage
                                    m_lErrorCode = oClientEncrypt.lErrorCode
                                    bDisconnect = True
                                Else
                                    oHdrAll.BreakOutPacket(strOutHeader)
                                    strInHeader = strOutHeader
                                    strInPayload = strOutPayload

                                    SanitisePacket(strInHeader & strInPayload, strErrMsg)
                                    TPRClientLog.Logit("RECEIVED PACKET : " & strErrMsg, False)
                                End If
                            Else
                                strOutHeader = strInHeader
                                strOutPayload = strInPayload
                            End If

                            If Not bDisconnect Then
                                If (oHdrAll.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_DELAY) Then
                                    'Delay packet - keep reading

                                ElseIf (oHdrAll.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_STATUSMSG) Then

                                    ' A status packet that fails to parse is logged and clears the
                                    ' session status to empty text and code 0, without failing the
                                    ' exchange.
                                    If oStatusMessage.BreakOutPacket(strOutPayload) <> 0 Then
                                        TPRClientLog.LogErrorCodeAndMsg(oStatusMessage.lErrorCode, oStatusMessage.strErrorMessage)
                                        _session.SetStatusCodeAndMessage("", 0)
                                    Else
                                        _session.SetStatusCodeAndMessage(oStatusMessage.strStatusMessage, oStatusMessage.lStatusCode)
                                    End If

                                Else
                                    ' Any other type is the answer. A PIN bypass answer is
                                    ' remembered so the link stays open afterwards.
                                    bPinBypassResponse = IIf(oHdrAll.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPINBYPASS, True, False)
                                    bDisconnect = True
                                    SmSendAndReceive = 0
                                End If
                            End If
                        End If

                        ' The deadline is checked only while still reading, so a final answer that
                        ' arrives late is still accepted.
                        If ((m_oSmConnInfo.lMaxReadTimeout > 0) And (bDisconnect = False)) Then
                            If (Date.Now.CompareTo(dSMStartDateTime) > 0) Then
                                bDisconnect = True
                                m_strErrorMessage = "Max serial or tcpip read time out has been reached"
                                m_lErrorCode = ERRNO_TIMOUT_MAXREADTIMEOUT
                                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
                                SmSendAndReceive = 1
                            End If
                        End If

                    Loop
                End If
                ' Unless the answer was PIN bypass, the link is closed when the mode is
                ' disconnect-after-response; this also runs after a failed send.
                If Not bPinBypassResponse Then
                    If _session.Parameters.lSmartManagerConnectionMode = PRClientParms.PRPARMS_SMCONNECTIONMODE.PRPARMS_CM_DISCONNECTAFTERRESPONSE Then
                        m_oSmComm.Disconnect()
                    End If
                End If
            End If

            m_bBlockCommunications = False
            StartIdleTimeMonitor()

            TPRClientLog.SetCommsLink(TPRClientLog.PRLOG_COMMSLINK.PRLOG_CL_PAYROUTER)

        Catch ex As Exception
            TPRClientLog.SetCommsLink(TPRClientLog.PRLOG_COMMSLINK.PRLOG_CL_PAYROUTER)
            m_strErrorMessage = "TPayRouterComms.SmSendAndReceive() Failed - " + ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            SmSendAndReceive = 1
            StartIdleTimeMonitor()
            m_bBlockCommunications = False
        End Try

    End Function

    ''' <summary>
    ''' Builds a plain error response packet for PayRouter. The header is marked response and error
    ''' and carries lErrCode, attempt 1 and the current merchant and client IDs; strErrMsg follows
    ''' as the payload. Returns an empty string if anything throws.
    ''' </summary>
    Private Function BuildErrorPacket(ByVal strErrMsg As String, ByVal lErrCode As Integer) As String
        Dim oHeader As TPRHeaderPkt
        Dim strHeader As String = ""
        Try
            BuildErrorPacket = ""

            oHeader = New TPRHeaderPkt(_session)
            oHeader.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_RESPONSE
            oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
            oHeader.lPktErrorCode = lErrCode
            oHeader.lAttempt = 1
            oHeader.strMerchantId = _session.GetCurrentMerchantID()
            oHeader.strClientId = _session.GetCurrentClientID()
            ' Payload length is the message length; for example, an 18-character message gives 18.
            oHeader.lPayLoadLength = Len(strErrMsg)
            oHeader.BuildPacket(strHeader, False)
            BuildErrorPacket = strHeader & strErrMsg

        Catch ex As Exception
            BuildErrorPacket = ""
        End Try
    End Function

    ''' <summary>
    ''' Reports whether the main link is up. While an exchange holds the busy flag it answers True
    ''' without probing, and after StopClient it answers False. Otherwise it asks StillConnected
    ''' with the ping timeout; on 1 or 2 it stops the client and answers False. An exception clears
    ''' the busy flag and returns the value set so far.
    ''' </summary>
    Public Function Connected() As Boolean
        Dim lRet As Integer
        Dim bDisconnect As Boolean = False

        Try

            If m_bBlockCommunications Then
                Connected = True
            Else

                Connected = False
                If m_bConnectionClosed = False Then
                    m_bBlockCommunications = True
                    lRet = m_oComm.StillConnected(GetTimeout(PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_PING))
                    Select Case lRet
                        Case 1 : bDisconnect = True
                        Case 2 : bDisconnect = True
                        Case Else : Connected = True
                    End Select
                    ' The flag is released before StopClient, which refuses to run while it is
                    ' set.
                    m_bBlockCommunications = False
                    If bDisconnect Then StopClient()
                End If

            End If

        Catch ex As Exception
            m_bBlockCommunications = False
        End Try
    End Function

    ''' <summary>
    ''' Maps a timeout kind to its configured value in session parameters, in whatever unit those
    ''' parameters hold. Kinds not listed give 0.
    ''' </summary>
    Private Function GetTimeout(ByVal lTimeout As PRCOMMS_TIMEOUT) As Integer

        Select Case lTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_PUBLICKEY
                GetTimeout = _session.Parameters.lPublicKeyTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_SESSIONKEY
                GetTimeout = _session.Parameters.lSessionKeyTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_LOGIN
                GetTimeout = _session.Parameters.lLoginTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_LOGOUT
                GetTimeout = _session.Parameters.lLogoutTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_CHANGEPASSWORD
                GetTimeout = _session.Parameters.lChangePasswordTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_ARCHIVE
                GetTimeout = _session.Parameters.lArchiveTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_BATCH
                GetTimeout = _session.Parameters.lBatchTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_BATCHENQUIRY
                GetTimeout = _session.Parameters.lBatchEnquiryTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_CARDENQUIRY
                GetTimeout = _session.Parameters.lCardEnquiryTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_DCCENQUIRY
                GetTimeout = _session.Parameters.lDccEnquiryTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_GRATUITY
                GetTimeout = _session.Parameters.lGratuityTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_GENERATEREPORT
                GetTimeout = _session.Parameters.lGenerateReportTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_GETREPORTRECORD
                GetTimeout = _session.Parameters.lReportRecordTimeout
            ' Petrol authorise, save and cancel share the general transaction timeouts.
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_AUTHORISE, PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_PETROLAUTH
                GetTimeout = _session.Parameters.lAuthTransactionTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_SAVE, PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_PETROLSAVE
                GetTimeout = _session.Parameters.lSaveTransactionTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_CANCEL, PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_PETROLCANCEL
                GetTimeout = _session.Parameters.lCancelTransactionTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_PING
                GetTimeout = _session.Parameters.lPingTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_FETCHFILE
                GetTimeout = _session.Parameters.lFetchFileTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_ENDSESSION
                GetTimeout = _session.Parameters.lEndSessionTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_STARTPAYROUTER
                GetTimeout = _session.Parameters.lStartPayRouterTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_SMGENERAL
                GetTimeout = _session.Parameters.lSmartManagerGeneralTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_RECEIPTINFO
                GetTimeout = _session.Parameters.lReceiptInfoTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_PETROLENQUIRY
                GetTimeout = _session.Parameters.lPetrolProductEnquiryTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_PETROLPRICELOOKUP
                GetTimeout = _session.Parameters.lPetrolPriceLookupTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_LIMITSENQUIRY
                GetTimeout = _session.Parameters.lLimitsEnquiryTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_CARDREADERSTATUS
                GetTimeout = _session.Parameters.lCardReaderStatusTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_CONFIRMTRANS
                GetTimeout = _session.Parameters.lConfirmTransTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_TERMINATE
                GetTimeout = _session.Parameters.lTerminateServerTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_PREAUTHINFO
                GetTimeout = _session.Parameters.lPreAuthInfoTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_GIFTCARDADMIN
                GetTimeout = _session.Parameters.lGiftCardAdminTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_TOPUPENQUIRY
                GetTimeout = _session.Parameters.lTopupEnquiryTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_TOPUPAUTH
                GetTimeout = _session.Parameters.lTopupAuthTimeout
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_TFS
                GetTimeout = CInt(_session.Parameters.lTfsTimeout)
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_CARDTOKEN
                GetTimeout = CInt(_session.Parameters.lCardTokenTimeout)
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_PAYMENT
                GetTimeout = CInt(_session.Parameters.lPaymentTimeout)
            Case PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_TERMINALINSTRUCTION
                GetTimeout = _session.Parameters.lTerminalInstrctionTimeOut
            Case Else
                GetTimeout = 0
        End Select

    End Function

    ''' <summary>
    ''' Finds which of the ten configured addresses equals the address the link connected to, using
    ''' exact string comparison. The first match wins, and no match leaves the previous index
    ''' unchanged.
    ''' </summary>
    Private Sub SetConnectionIndex(ByVal strConnectionData As String)
        If strConnectionData = _session.Parameters.strIPAddress1 Then
            m_lConnectionIndex = PRCOMMS_CONNECTIONINDEX.PRCOMMS_CI_1
        ElseIf strConnectionData = _session.Parameters.strIPAddress2 Then
            m_lConnectionIndex = PRCOMMS_CONNECTIONINDEX.PRCOMMS_CI_2
        ElseIf strConnectionData = _session.Parameters.strIPAddress3 Then
            m_lConnectionIndex = PRCOMMS_CONNECTIONINDEX.PRCOMMS_CI_3
        ElseIf strConnectionData = _session.Parameters.strIPAddress4 Then
            m_lConnectionIndex = PRCOMMS_CONNECTIONINDEX.PRCOMMS_CI_4
        ElseIf strConnectionData = _session.Parameters.strIPAddress5 Then
            m_lConnectionIndex = PRCOMMS_CONNECTIONINDEX.PRCOMMS_CI_5
        ElseIf strConnectionData = _session.Parameters.strIPAddress6 Then
            m_lConnectionIndex = PRCOMMS_CONNECTIONINDEX.PRCOMMS_CI_6
        ElseIf strConnectionData = _session.Parameters.strIPAddress7 Then
            m_lConnectionIndex = PRCOMMS_CONNECTIONINDEX.PRCOMMS_CI_7
        ElseIf strConnectionData = _session.Parameters.strIPAddress8 Then
            m_lConnectionIndex = PRCOMMS_CONNECTIONINDEX.PRCOMMS_CI_8
        ElseIf strConnectionData = _session.Parameters.strIPAddress9 Then
            m_lConnectionIndex = PRCOMMS_CONNECTIONINDEX.PRCOMMS_CI_9
        ElseIf strConnectionData = _session.Parameters.strIPAddress10 Then
            m_lConnectionIndex = PRCOMMS_CONNECTIONINDEX.PRCOMMS_CI_10
        End If
    End Sub

    ''' <summary>
    ''' True until StopClient or a reconnect marks the link closed.
    ''' </summary>
    Public Function IsClientStarted() As Boolean
        IsClientStarted = Not m_bConnectionClosed
    End Function

    ''' <summary>
    ''' Passes the packet through the payload packet's sensitive-data obscuring and returns the text
    ''' in outPacket; the callers here log outPacket.
    ''' </summary>
    Private Function SanitisePacket(ByVal inPacket As String, ByRef outPacket As String) As Integer
        Dim oPayLoadPacket As New TPRPayLoadPacket(_session)
        Call oPayLoadPacket.ObscureSensitiveDataInPacket(inPacket, False)
        outPacket = inPacket
    End Function

    ''' <summary>
    ''' States of the SendAndReceive loop: send to PayRouter, read from PayRouter, send to
    ''' SmartManager, read from SmartManager, report a SmartManager failure to PayRouter, and exit.
    ''' </summary>
    Private Enum PRCOMMS_COMMSSTATE
        PRCOMMS_CS_PRSEND = 0
        PRCOMMS_CS_PRRECEIVE = 1
        PRCOMMS_CS_SMSEND = 2
        PRCOMMS_CS_SMRECEIVE = 3
        PRCOMMS_CS_SMERROR = 4
        PRCOMMS_CS_EXIT = 5
    End Enum

    ''' <summary>
    ''' Address slots 1 to 10, matching strIPAddress1 to strIPAddress10. A positive index passed to
    ''' StartClient is cast straight to this type.
    ''' </summary>
    Public Enum PRCOMMS_CONNECTIONINDEX
        PRCOMMS_CI_1 = 1
        PRCOMMS_CI_2 = 2
        PRCOMMS_CI_3 = 3
        PRCOMMS_CI_4 = 4
        PRCOMMS_CI_5 = 5
        PRCOMMS_CI_6 = 6
        PRCOMMS_CI_7 = 7
        PRCOMMS_CI_8 = 8
        PRCOMMS_CI_9 = 9
        PRCOMMS_CI_10 = 10
    End Enum

    ''' <summary>
    ''' Timeout kinds understood by GetTimeout. Each one picks a session parameter, and several
    ''' petrol kinds share the general ones.
    ''' </summary>
    Public Enum PRCOMMS_TIMEOUT
        PRCOMMS_TIMEOUT_PUBLICKEY = 0
        PRCOMMS_TIMEOUT_SESSIONKEY = 1
        PRCOMMS_TIMEOUT_LOGIN = 2
        PRCOMMS_TIMEOUT_LOGOUT = 3
        PRCOMMS_TIMEOUT_CHANGEPASSWORD = 4
        PRCOMMS_TIMEOUT_ARCHIVE = 5
        PRCOMMS_TIMEOUT_BATCH = 6
        PRCOMMS_TIMEOUT_BATCHENQUIRY = 7
        PRCOMMS_TIMEOUT_CARDENQUIRY = 8
        PRCOMMS_TIMEOUT_DCCENQUIRY = 9
        PRCOMMS_TIMEOUT_GRATUITY = 10
        PRCOMMS_TIMEOUT_GENERATEREPORT = 11
        PRCOMMS_TIMEOUT_GETREPORTRECORD = 12
        PRCOMMS_TIMEOUT_AUTHORISE = 13
        PRCOMMS_TIMEOUT_SAVE = 14
        PRCOMMS_TIMEOUT_CANCEL = 15
        PRCOMMS_TIMEOUT_PING = 16
        PRCOMMS_TIMEOUT_FETCHFILE = 17
        PRCOMMS_TIMEOUT_ENDSESSION = 18
        PRCOMMS_TIMEOUT_STARTPAYROUTER = 19
        PRCOMMS_TIMEOUT_PREAUTHINFO = 20
        PRCOMMS_TIMEOUT_SMGENERAL = 21
        PRCOMMS_TIMEOUT_RECEIPTINFO = 22
        PRCOMMS_TIMEOUT_PETROLENQUIRY = 23
        PRCOMMS_TIMEOUT_PETROLPRICELOOKUP = 24
        PRCOMMS_TIMEOUT_PETROLAUTH = 25
        PRCOMMS_TIMEOUT_PETROLSAVE = 26
        PRCOMMS_TIMEOUT_PETROLCANCEL = 27
        PRCOMMS_TIMEOUT_CARDREADERSTATUS = 28
        PRCOMMS_TIMEOUT_LIMITSENQUIRY = 29
        PRCOMMS_TIMEOUT_CONFIRMTRANS = 30
        PRCOMMS_TIMEOUT_TERMINATE = 31
        PRCOMMS_TIMEOUT_GIFTCARDADMIN = 32
        PRCOMMS_TIMEOUT_TOPUPENQUIRY = 33
        PRCOMMS_TIMEOUT_TOPUPAUTH = 34
        PRCOMMS_TIMEOUT_TFS = 35
        PRCOMMS_TIMEOUT_CARDTOKEN = 36
        PRCOMMS_TIMEOUT_PAYMENT = 37
        PRCOMMS_TIMEOUT_TERMINALINSTRUCTION = 38
    End Enum

#Region "Public Properties"

    ''' <summary>
    ''' Last error text; it is current only after a call has returned nonzero.
    ''' </summary>
    Public ReadOnly Property strErrorMessage() As String
        Get
            Return m_strErrorMessage
        End Get
    End Property

    Public ReadOnly Property lErrorCode() As Integer
        Get
            Return m_lErrorCode
        End Get
    End Property

    ''' <summary>
    ''' True once the main link has been stopped or while a reconnect is under way.
    ''' </summary>
    Public ReadOnly Property bConnectionClosed() As Boolean
        Get
            Return m_bConnectionClosed
        End Get
    End Property

    Public ReadOnly Property lConnectionIndex() As PRCOMMS_CONNECTIONINDEX
        Get
            Return m_lConnectionIndex
        End Get
    End Property

    ''' <summary>
    ''' Set by the owner to switch PayRouter encryption to level 3 in both directions. SmartManager
    ''' level 4 and the level 2 public-key case are not affected.
    ''' </summary>
    Public Property bSecureConnection() As Boolean
        Get
            Return m_bSecureConnection
        End Get
        Set(ByVal Value As Boolean)
            m_bSecureConnection = Value
        End Set
    End Property

#End Region

End Class
