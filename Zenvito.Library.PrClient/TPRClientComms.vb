' Manages a single client link, over TCP/IP or a serial port, and the packets sent and read on it.
' Connect picks the serial or IP path from the flag given to the constructor. Each path builds a
' Device from the connection settings and keeps it in _device, which SendPacket and ReadPacket
' wrap in a fresh protocol object on every call. The IP path cycles through up to ten configured
' addresses and can first ping an existing link through StillConnected, which sends and reads
' using SendPacket and ReadPacket. ProcessIdleTime reads one incoming packet and classifies it.
' Failures are recorded in _errorInfo and exposed through the error properties.
Imports Zenvito.Library.Common
Imports Zenvito.Library.Communications

Friend Class TPRClientComms
    ''' <summary>
    ''' Success must stay 0, because Device.Connect results are compared against it. StillConnected
    ''' and ProcessIdleTime also return 2, outside this enum, when the peer sends a terminate
    ''' packet.
    ''' </summary>
    Private Enum ReturnValue
        Success = 0
        Failed = 1
    End Enum

    ''' <summary>
    ''' Holds the last error number and message. Connect failures and a failed ping build write it
    ''' here, and lErrorCode and strErrorMessage read it back.
    ''' </summary>
    Private _errorInfo As New ErrorInfo

    'Connection details
    Private _connected As Boolean = False
    ''' <summary>
    ''' Rebuilt by each connect attempt and shared by SendPacket and ReadPacket. Disconnect sets it
    ''' to Nothing, so a send or read needs a Connect first.
    ''' </summary>
    Private _device As Device
    ''' <summary>
    ''' Only the IP path sets this, to the address that accepted the connection. After a serial
    ''' connect it keeps its previous value.
    ''' </summary>
    Private _connectionData As String = ""
    ''' <summary>
    ''' When True, encrypted replies in StillConnected and ProcessIdleTime are unwrapped at level 3
    ''' instead of the session's configured encryption type.
    ''' </summary>
    Private _secureConnection As Boolean = False

    'Connection/transaction settings
    Private _maxReadTimeout As Integer = 0

    ''' <summary>
    ''' Source of every address, port, serial setting, timeout and attempt count used below.
    ''' InternalIpConnect writes back into it when it fills blank address slots.
    ''' </summary>
    Private _connectionInfo As TConnectionInfo

    Private _socketParameters As SocketDeviceParameters
    Private _serialParameters As SerialDeviceParameters

    ''' <summary>
    ''' Chooses between InternalSerialConnect and InternalIpConnect. It also forces the ISO protocol
    ''' when no two-byte header is configured.
    ''' </summary>
    Private _serialConnection As Boolean = False

    Private _session As PRClientSession

    ''' <summary>
    ''' Both connectionInfo and session must be supplied. If either is Nothing, the constructor logs
    ''' and returns with no fields set, so the object has no settings to connect with.
    ''' </summary>
    Public Sub New(ByRef connectionInfo As TConnectionInfo, ByVal serialConnection As Boolean, ByRef session As PRClientSession)

        If (connectionInfo Is Nothing) Or (session Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.SEVERITY_ERROR, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Sub
        End If

        _connectionInfo = connectionInfo
        _serialConnection = serialConnection
        _session = session

        ' Copied once at construction, so later edits to lMaxReadTimeout on the settings object
        ' are not picked up here.
        _maxReadTimeout = _connectionInfo.lMaxReadTimeout

    End Sub

    ''' <summary>
    ''' Handed to Device as a delegate. The session's payload object obscures sensitive data, and
    ''' outPacket receives inPacket as it stands after that call. It always reports Success.
    ''' </summary>
    Private Function SanitisePacket(ByVal inPacket As String, ByRef outPacket As String) As Integer

        Dim payLoad As TPRPayLoadPacket

        payLoad = New TPRPayLoadPacket(_session)
        payLoad.ObscureSensitiveDataInPacket(inPacket, False)
        outPacket = inPacket

        Return ReturnValue.Success

    End Function

    ''' <summary>
    ''' Returns Success at once when already connected. With doPingTest, it first pings the link and
    ''' disconnects if the ping does not return Success (a failure or a terminate both count), then
    ''' reconnects from scratch.
    ''' </summary>
    Private Function InternalIpConnect(Optional ByVal doPingTest As Boolean = False, Optional ByVal pingTimeout As Integer = 0) As Integer

        Dim sReturn As Integer = ReturnValue.Failed

        Dim lConnectionAttempt As Integer = 0

        Dim connectionAddress As String = ""
        Dim connectionPortNumber As Integer = 0

        If _connected Then
            If doPingTest Then
                If Me.StillConnected(pingTimeout) <> ReturnValue.Success Then
                    Me.Disconnect()
                End If
            End If
        End If

        If _connected Then
            sReturn = ReturnValue.Success
            Exit Function
        End If

        ' Zero or a negative count would skip the loop entirely, so it is rejected here with a
        ' logged configuration error.
        If _connectionInfo.lConnectionAttempts <= 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.SEVERITY_ERROR, "Connection Attempts configuration value is invalid", ERRNO_PRCONFIG_CONNECTIONATTEMPTS, _errorInfo, -1)
            Return sReturn
        End If

        lConnectionAttempt = 1

        'Initialise empty additional addresses to the first address

        If _connectionInfo.strIPAddress2 = "" Then
            _connectionInfo.strIPAddress2 = _connectionInfo.strIPAddress1
            _connectionInfo.lIPPortNo2 = _connectionInfo.lIPPortNo1
        End If

        If _connectionInfo.strIPAddress3 = "" Then
            _connectionInfo.strIPAddress3 = _connectionInfo.strIPAddress1
            _connectionInfo.lIPPortNo3 = _connectionInfo.lIPPortNo1
        End If

        If _connectionInfo.strIPAddress4 = "" Then
            _connectionInfo.strIPAddress4 = _connectionInfo.strIPAddress1
            _connectionInfo.lIPPortNo4 = _connectionInfo.lIPPortNo1
        End If

        If _connectionInfo.strIPAddress5 = "" Then
            _connectionInfo.strIPAddress5 = _connectionInfo.strIPAddress1
            _connectionInfo.lIPPortNo5 = _connectionInfo.lIPPortNo1
        End If

        If _connectionInfo.strIPAddress6 = "" Then
            _connectionInfo.strIPAddress6 = _connectionInfo.strIPAddress1
            _connectionInfo.lIPPortNo6 = _connectionInfo.lIPPortNo1
        End If

        If _connectionInfo.strIPAddress7 = "" Then
            _connectionInfo.strIPAddress7 = _connectionInfo.strIPAddress1
            _connectionInfo.lIPPortNo7 = _connectionInfo.lIPPortNo1
        End If

        If _connectionInfo.strIPAddress8 = "" Then
            _connectionInfo.strIPAddress8 = _connectionInfo.strIPAddress1
            _connectionInfo.lIPPortNo8 = _connectionInfo.lIPPortNo1
        End If

        If _connectionInfo.strIPAddress9 = "" Then
            _connectionInfo.strIPAddress9 = _connectionInfo.strIPAddress1
            _connectionInfo.lIPPortNo9 = _connectionInfo.lIPPortNo1
        End If

        If _connectionInfo.strIPAddress10 = "" Then
            _connectionInfo.strIPAddress10 = _connectionInfo.strIPAddress1
            _connectionInfo.lIPPortNo10 = _connectionInfo.lIPPortNo1
        End If

        ' ConnectionAttempts is 1 because the loop below does its own retries, moving to the next
        ' address on each failure.
        _socketParameters = New SocketDeviceParameters
        _socketParameters.ConnectionAttempts = 1
        _socketParameters.BlockedSocket = _connectionInfo.bBlockedSocket
        _socketParameters.CheckForConnectionBreak = False

        ' Attempt n uses slot n Mod 10. Attempts 1 to 9 use slots 1 to 9, attempt 10 gives 0 and
        ' uses slot 10, and attempt 11 wraps back to slot 1.
        While (Not _connected) And (lConnectionAttempt <= _connectionInfo.lConnectionAttempts)
            Select Case lConnectionAttempt Mod 10
                Case 1
                    connectionAddress = _connectionInfo.strIPAddress1
                    connectionPortNumber = _connectionInfo.lIPPortNo1
                Case 2
                    connectionAddress = _connectionInfo.strIPAddress2
                    connectionPortNumber = _connectionInfo.lIPPortNo2
                Case 3
                    connectionAddress = _connectionInfo.strIPAddress3
                    connectionPortNumber = _connectionInfo.lIPPortNo3
                Case 4
                    connectionAddress = _connectionInfo.strIPAddress4
                    connectionPortNumber = _connectionInfo.lIPPortNo4
                Case 5
                    connectionAddress = _connectionInfo.strIPAddress5
                    connectionPortNumber = _connectionInfo.lIPPortNo5
                Case 6
                    connectionAddress = _connectionInfo.strIPAddress6
                    connectionPortNumber = _connectionInfo.lIPPortNo6
                Case 7
                    connectionAddress = _connectionInfo.strIPAddress7
                    connectionPortNumber = _connectionInfo.lIPPortNo7
                Case 8
                    connectionAddress = _connectionInfo.strIPAddress8
                    connectionPortNumber = _connectionInfo.lIPPortNo8
                Case 9
                    connectionAddress = _connectionInfo.strIPAddress9
                    connectionPortNumber = _connectionInfo.lIPPortNo9
                Case 0
                    connectionAddress = _connectionInfo.strIPAddress10
                    connectionPortNumber = _connectionInfo.lIPPortNo10
            End Select
            'create connection object
            _socketParameters.RemoteIpAddress = connectionAddress
            _socketParameters.RemotePortNumber = connectionPortNumber

            If _connectionInfo.bEncryptedSocket Then
                _socketParameters.Encrypted = True
            Else
                _socketParameters.Encrypted = False
            End If

            ' A new Device is built for every attempt. It receives SanitisePacket as a delegate,
            ' plus whether connection and traffic logging are enabled in the session parameters.
            _device = New Device(_socketParameters,
                                 AddressOf SanitisePacket,
                                 _session.Parameters.IsLoggingTypeEnabled(PRClientParms.PRPARMS_LOGBITMAP.PRPARMS_LB_CONNECTION),
                                 _session.Parameters.IsLoggingTypeEnabled(PRClientParms.PRPARMS_LOGBITMAP.PRPARMS_LB_TRAFFIC),
                                 False)

            _device.Configure()
            ' On success the loop condition ends the loop. On failure only the attempt counter
            ' moves, so the next pass takes the next address.
            If _device.Connect() = ReturnValue.Success Then
                _connected = True
                _connectionData = connectionAddress
                sReturn = ReturnValue.Success
            Else
                lConnectionAttempt += 1
            End If

        End While

        ' Reached after every attempt has failed. The error number 30000 is shared with the serial
        ' path and with the send and read log entries.
        If Not _connected Then
            _errorInfo.ErrorNumber = 30000
            _errorInfo.ErrorMessage = "Socket connection failed"
        End If

        Return sReturn

    End Function

    ''' <summary>
    ''' Only the IP path uses doPingTest and pingTimeout. When already connected, Exit Function
    ''' returns the function's implicit Integer result, 0, which equals Success.
    ''' </summary>
    Private Function InternalSerialConnect(Optional ByVal doPingTest As Boolean = False, Optional ByVal pingTimeout As Integer = 0) As Integer

        Dim sReturn As Integer = ReturnValue.Failed

        If _connected Then
            sReturn = ReturnValue.Success
            Exit Function
        End If

        _serialParameters = New SerialDeviceParameters

        _serialParameters.BaudRate = _connectionInfo.lBaudRate

        ' A setting that matches no case leaves the SerialDeviceParameters default in place. The
        ' same applies to the data bits, stop bit and flow control mappings below.
        Select Case _connectionInfo.lParity
            Case TConnectionInfo.CONNECTIONINFO_SERIALPARITY.CONNECTIONINFO_SP_EVEN
                _serialParameters.Parity = SerialDeviceParameters.SerialParity.Even
            Case TConnectionInfo.CONNECTIONINFO_SERIALPARITY.CONNECTIONINFO_SP_MARK
                _serialParameters.Parity = SerialDeviceParameters.SerialParity.Mark
            Case TConnectionInfo.CONNECTIONINFO_SERIALPARITY.CONNECTIONINFO_SP_NONE
                _serialParameters.Parity = SerialDeviceParameters.SerialParity.None
            Case TConnectionInfo.CONNECTIONINFO_SERIALPARITY.CONNECTIONINFO_SP_ODD
                _serialParameters.Parity = SerialDeviceParameters.SerialParity.Odd
            Case TConnectionInfo.CONNECTIONINFO_SERIALPARITY.CONNECTIONINFO_SP_SPACE
                _serialParameters.Parity = SerialDeviceParameters.SerialParity.Space
        End Select

        Select Case _connectionInfo.lDatabits
            Case TConnectionInfo.CONNECTIONINFO_DATABITS.CONNECTIONINFO_DB_4DATABITS
                _serialParameters.Databits = SerialDeviceParameters.SerialDataBits.bit4
            Case TConnectionInfo.CONNECTIONINFO_DATABITS.CONNECTIONINFO_DB_5DATABITS
                _serialParameters.Databits = SerialDeviceParameters.SerialDataBits.bit5
            Case TConnectionInfo.CONNECTIONINFO_DATABITS.CONNECTIONINFO_DB_6DATABITS
                _serialParameters.Databits = SerialDeviceParameters.SerialDataBits.bit6
            Case TConnectionInfo.CONNECTIONINFO_DATABITS.CONNECTIONINFO_DB_7DATABITS
                _serialParameters.Databits = SerialDeviceParameters.SerialDataBits.bit7
            Case TConnectionInfo.CONNECTIONINFO_DATABITS.CONNECTIONINFO_DB_8DATABITS
                _serialParameters.Databits = SerialDeviceParameters.SerialDataBits.bit8

        End Select

        Select Case _connectionInfo.lStopbit
            Case TConnectionInfo.CONNECTIONINFO_STOPBIT.CONNECTIONINFO_SB_15STOPBITS
                _serialParameters.Stopbit = SerialDeviceParameters.SerialStopBit.OnePointFive
            Case TConnectionInfo.CONNECTIONINFO_STOPBIT.CONNECTIONINFO_SB_1STOPBIT
                _serialParameters.Stopbit = SerialDeviceParameters.SerialStopBit.One
            Case TConnectionInfo.CONNECTIONINFO_STOPBIT.CONNECTIONINFO_SB_2STOPBITS
                _serialParameters.Stopbit = SerialDeviceParameters.SerialStopBit.Two
        End Select

        Select Case _connectionInfo.lFlowControl
            Case TConnectionInfo.CONNECTIONINFO_FLOWCONTROL.CONNECTIONINFO_FC_DTRDSR
                _serialParameters.FlowControl = SerialDeviceParameters.SerialFlowControl.DtrDsr
            Case TConnectionInfo.CONNECTIONINFO_FLOWCONTROL.CONNECTIONINFO_FC_NONE
                _serialParameters.FlowControl = SerialDeviceParameters.SerialFlowControl.None
            Case TConnectionInfo.CONNECTIONINFO_FLOWCONTROL.CONNECTIONINFO_FC_RTSCTS
                _serialParameters.FlowControl = SerialDeviceParameters.SerialFlowControl.RtsCts
            Case TConnectionInfo.CONNECTIONINFO_FLOWCONTROL.CONNECTIONINFO_FC_XONXOFF
                _serialParameters.FlowControl = SerialDeviceParameters.SerialFlowControl.XonXoff
        End Select

        ' Unlike the IP path, the serial device gets the configured attempt count itself, and
        ' there is no loop here.
        _serialParameters.ConnectionAttempts = _connectionInfo.lConnectionAttempts

        _serialParameters.ComPort = _connectionInfo.strComPort

        _device = New Device(_serialParameters,
                             AddressOf Me.SanitisePacket,
                             _session.Parameters.IsLoggingTypeEnabled(PRClientParms.PRPARMS_LOGBITMAP.PRPARMS_LB_CONNECTION),
                             _session.Parameters.IsLoggingTypeEnabled(PRClientParms.PRPARMS_LOGBITMAP.PRPARMS_LB_TRAFFIC),
                             False)

        _device.Configure()

        If _device.Connect() = ReturnValue.Success Then
            _connected = True
            sReturn = ReturnValue.Success
        Else
            _errorInfo.ErrorNumber = 30000
            _errorInfo.ErrorMessage = "Serial port connection failed"
        End If

        Return sReturn

    End Function

    ''' <summary>
    ''' Either path returns ReturnValue values. Callers read lErrorCode and strErrorMessage for the
    ''' cause of a failure.
    ''' </summary>
    Public Function Connect(Optional ByVal doPingTest As Boolean = False, Optional ByVal pingTimeout As Integer = 0) As Integer

        Dim sReturn As Integer = ReturnValue.Failed

        If _serialConnection Then
            sReturn = InternalSerialConnect(doPingTest, pingTimeout)
        Else
            sReturn = InternalIpConnect(doPingTest, pingTimeout)
        End If

        Return sReturn

    End Function

    ''' <summary>
    ''' The device is disconnected only when a connection was made. The device reference and the
    ''' flag are cleared every time, so calling this twice is harmless.
    ''' </summary>
    Public Function Disconnect() As Integer

        If _connected Then
            _device.Disconnect()
        End If

        _device = Nothing
        _connected = False

        Return ReturnValue.Success

    End Function

    ''' <summary>
    ''' Builds a new protocol around _device on every call. It uses the ISO protocol when the link
    ''' is serial or IP-to-serial and no two-byte header is configured, and the PayRouter protocol
    ''' otherwise.
    ''' </summary>
    Public Function SendPacket(ByVal packet As String) As Integer

        Dim sReturn As Integer = ReturnValue.Failed
        Dim protocol As IProtocol

        If packet Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.SEVERITY_ERROR, "Null value(s) passed", 0, _errorInfo, -1)
            Return sReturn
        End If

        If (_connectionInfo.bIpToSerial And Not _session.Parameters.bIncludeTwoByteHeader) Or (_serialConnection And Not _session.Parameters.bIncludeTwoByteHeader) Then
            Dim param As New IsoProcotocolParameters
            ' Example: lAckTimeout = 5 gives an AckTimeout of 5000.
            param.AckTimeout = _connectionInfo.lAckTimeout * 1000
            param.SendAttempts = _connectionInfo.lSendAttempts
            protocol = New IsoProtocol(_device, param, True)
        Else
            If _session.Parameters.bIncludeTwoByteHeader Then
                Dim c1 As Byte, c2 As Byte
                ' The length is split in base 255, not 256. Example: 600 characters gives c1 = 2
                ' and c2 = 90, because 2 × 255 + 90 = 600. The conversion to Byte throws once the
                ' length reaches 65280, where c1 would be 256.
                c1 = packet.Length \ 255
                c2 = packet.Length Mod 255
                packet = TextUtils.Concatenate(Chr(c1) & Chr(c2), packet, "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If
            Dim param As New PayRouterProtocolParameters
            protocol = New PayRouterProtocol(_device, param)
        End If

        ' The failure goes to the application log with code 30000. sReturn stays Failed.
        If protocol.SendPacket(packet) <> ReturnValue.Success Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.SEVERITY_ERROR, "Failed sending packet", 30000, _errorInfo, -1)
            Return sReturn
        End If

        sReturn = ReturnValue.Success

        Return sReturn

    End Function

    ''' <summary>
    ''' Picks the protocol with the same rule as SendPacket, scaling the timeout the same way, for
    ''' example 30 becomes 30000. RequestHandler reads the raw packet, and PayRouterPacket splits it
    ''' into header and payload. doEvents and exitOnZeroBytesRead are accepted but not passed on.
    ''' </summary>
    Public Function ReadPacket(ByVal timeout As Integer, ByRef inHeader As String, ByRef inPayLoad As String, ByVal doEvents As Boolean, ByVal exitOnDelayPacket As Boolean, ByVal exitOnZeroBytesRead As Boolean) As Integer

        Dim sReturn As Integer = ReturnValue.Failed
        Dim requestHandler As New RequestHandler
        Dim protocol As IProtocol
        Dim strIncomingPacket As String = ""
        Dim prDecoder As New PayRouterPacket

        If (_connectionInfo.bIpToSerial And Not _session.Parameters.bIncludeTwoByteHeader) Or (_serialConnection And Not _session.Parameters.bIncludeTwoByteHeader) Then
            Dim param As New IsoProcotocolParameters
            param.ReadPacketTimeout = timeout * 1000
            param.AckTimeout = _connectionInfo.lAckTimeout * 1000
            param.MaximumNakCount = _connectionInfo.lReadAttempts
            protocol = New IsoProtocol(_device, param, True)
        Else
            Dim param As New PayRouterProtocolParameters
            param.ReadPacketTimeout = timeout * 1000
            protocol = New PayRouterProtocol(_device, param)
        End If

        ' An empty request string is passed, so the handler only reads. exitOnDelayPacket lets it
        ' return on a delay packet.
        If requestHandler.HandleRequest(protocol, "", strIncomingPacket, exitOnDelayPacket) <> ReturnValue.Success Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.SEVERITY_ERROR, "Failed handling request", 30000, _errorInfo, -1)
            Return sReturn
        End If

        ' inHeader and inPayLoad are left unchanged on either failure. They are only assigned
        ' after a successful split.
        If prDecoder.BreakPacket(strIncomingPacket) <> ReturnValue.Success Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.SEVERITY_ERROR, "Failed breaking out packet", 30018, _errorInfo, -1)
            Return sReturn
        End If

        inHeader = prDecoder.Header
        inPayLoad = prDecoder.PayLoad

        sReturn = ReturnValue.Success

        Return sReturn

    End Function

    ''' <summary>
    ''' Sends a ping request with an empty payload and reads the reply. Any reply counts as Success
    ''' except a terminate, which returns 2. A failed send or read returns Failed (1).
    ''' </summary>
    Public Function StillConnected(ByVal readTimeout As Integer) As Integer

        Dim sReturn As Integer = ReturnValue.Failed

        Dim strIncomingHeader As String = ""
        Dim strIncomingPayLoad As String = ""
        Dim strOutgoingPacket As String = ""
        Dim prEncrypt As TPRClientEncrypt
        Dim strHeader As String = ""
        Dim strPayLoad As String = ""
        Dim prHeader As TPRHeaderPkt

        prHeader = New TPRHeaderPkt(_session)
        prEncrypt = New TPRClientEncrypt(_session)

        'ping packet
        prHeader.lAttempt = 1
        prHeader.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
        prHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PING
        prHeader.lPayLoadLength = 0
        prHeader.lPktErrorCode = 0
        prHeader.strClientId = ""
        prHeader.strMerchantId = ""

        ' The header object's error code and message are copied into _errorInfo, so the error
        ' properties show why the ping could not be built.
        If prHeader.BuildPacket(strOutgoingPacket, False) <> ReturnValue.Success Then
            _errorInfo.ErrorMessage = prHeader.strErrorMessage
            _errorInfo.ErrorNumber = prHeader.lErrorCode
            Return sReturn
        End If

        'process
        If _
            SendPacket(strOutgoingPacket) = ReturnValue.Success AndAlso
            ReadPacket(readTimeout, strIncomingHeader, strIncomingPayLoad, False, False, False) = ReturnValue.Success Then

            'break out packet

            prHeader.BreakOutPacket(strIncomingHeader)

            ' An encrypted reply is decrypted with the session's AES key and IV. The level depends
            ' on bSecureConnection, and the plain header and payload are only logged. The decrypt
            ' result is not checked, so any encrypted reply counts as connected.
            If prHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ENCRYPTED Then
                If _secureConnection Then
                    prEncrypt.BreakOutPacket(
                        TPRClientEncrypt.PRENCRYPT_ENCRYPTIONTYPES.PRENCRYPT_TYPE_LEVEL3,
                        strIncomingPayLoad,
                        strHeader,
                        strPayLoad,
                        _session.GetAesSessionKey(),
                        _session.GetAesInitVector())
                Else
                    prEncrypt.BreakOutPacket(
                        _session.Parameters.lEncryptionType,
                        strIncomingPayLoad,
                        strHeader,
                        strPayLoad,
                        _session.GetAesSessionKey(),
                        _session.GetAesInitVector())
                End If

                TPRClientLog.LogPacket(TextUtils.Concatenate(strHeader, strPayLoad, "", "", "", "", "", "", "", "", "", "", "", "", ""), False)

                sReturn = ReturnValue.Success

            ElseIf prHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE Then
                'we have received a terminate packet so we know that we aren’t connected
                sReturn = 2

            Else

                sReturn = ReturnValue.Success

            End If

        End If

        Return sReturn

    End Function

    ''' <summary>
    ''' Reads one packet, exiting on a delay packet or a zero-byte read. Encrypted packets are
    ''' decrypted, and their inner header replaces the outer one in prHeader. A terminate returns 2.
    ''' A delay, an error or any other type returns Success. A failed read or an unreadable header
    ''' returns Failed.
    ''' </summary>
    Public Function ProcessIdleTime(ByVal readTimeout As Integer) As Integer

        'variables
        Dim sReturn As Integer = ReturnValue.Failed
        Dim strIncomingHeaderPkt As String = ""
        Dim strIncomingPayLoadPkt As String = ""

        Dim prHeader As TPRHeaderPkt
        Dim prEncrypt As TPRClientEncrypt

        Dim strInnerHeader As String = ""
        Dim strInnerPayLoad As String = ""

        Dim bEncryptionError As Boolean = False

        prEncrypt = New TPRClientEncrypt(_session)

        If ReadPacket(readTimeout, strIncomingHeaderPkt, strIncomingPayLoadPkt, False, True, True) = ReturnValue.Success Then
            prHeader = New TPRHeaderPkt(_session)

            ' A corrupt outer header is logged with the header object's own error code and
            ' message, and Failed is returned.
            If prHeader.BreakOutPacket(strIncomingHeaderPkt) <> ReturnValue.Success Then
                'Warning: if for any reason we could not break out the header then
                'this could a condition if the server supplied a corrupted packet,
                'deal with this particular type of error as a comms error before exiting 
                TPRClientLog.LogErrorCodeAndMsg(prHeader.lErrorCode, prHeader.strErrorMessage)
                Return sReturn
            End If

            bEncryptionError = False
            If prHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ENCRYPTED Then

                ' The level is chosen as in StillConnected: level 3 for a secure connection,
                ' otherwise the session's encryption type.
                prEncrypt.BreakOutPacket(VB6Wrapper.Iif(_secureConnection,
                                                        PRClientParms.PRPARMS_ENCRYPTION.PRPARMS_EC_LEVEL3,
                                                        _session.Parameters.lEncryptionType),
                                         strIncomingPayLoadPkt,
                                         strInnerHeader,
                                         strInnerPayLoad,
                                         _session.GetAesSessionKey(),
                                         _session.GetAesInitVector())

                ' The inner header overwrites prHeader, so the Select below switches on the
                ' decrypted packet's type. If this parse fails, bEncryptionError skips the Select
                ' and Failed is returned.
                If prHeader.BreakOutPacket(strInnerHeader) <> ReturnValue.Success Then
                    TPRClientLog.LogErrorCodeAndMsg(prHeader.lErrorCode, prHeader.strErrorMessage)
                    bEncryptionError = True
                End If
            End If

            If Not bEncryptionError Then

                ' DELAY and ERROR give the same result as any other type. Only TERMINATE changes
                ' the outcome.
                Select Case prHeader.lPacketType
                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_DELAY
                        sReturn = ReturnValue.Success
                        Return sReturn
                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                        sReturn = 2
                        Return sReturn
                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                        sReturn = ReturnValue.Success
                        Return sReturn
                End Select

                sReturn = ReturnValue.Success

            End If

        End If

        Return sReturn

    End Function

    ''' <summary>
    ''' Exposes the number last written to _errorInfo. It is 0 until a failure records one.
    ''' </summary>
    Public ReadOnly Property lErrorCode() As Integer
        Get
            Return _errorInfo.ErrorNumber
        End Get

    End Property

    Public ReadOnly Property strErrorMessage() As String
        Get
            Return _errorInfo.ErrorMessage
        End Get
    End Property

    ''' <summary>
    ''' The IP address that accepted the last IP connection, as chosen by the round robin in
    ''' InternalIpConnect.
    ''' </summary>
    Public ReadOnly Property strConnectionData() As String
        Get
            Return _connectionData
        End Get
    End Property

    ''' <summary>
    ''' Set by the caller, and read by StillConnected and ProcessIdleTime to force level-3
    ''' decryption. Connecting does not change it.
    ''' </summary>
    Public Property bSecureConnection() As Boolean
        Get
            Return _secureConnection
        End Get
        Set(ByVal value As Boolean)
            _secureConnection = value
        End Set
    End Property

End Class
