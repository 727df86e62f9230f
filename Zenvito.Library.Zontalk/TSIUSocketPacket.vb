''' <summary>
''' Wraps a serial port and a socket connection to a terminal behind the same pattern. Connect
''' retries up to a configured number of attempts, returns 0 or 1, and leaves the last error in
''' lErrorCode and strErrorMessage. TTmsAppDownload depends on an already connected TIsoProtocol. It
''' first reads download.txt from the application folder, then sends each listed file as open,
''' chunked write and close packets built by TZontalkPacket, and ends with a session-success packet.
''' It exposes the current file name, size and bytes sent as progress. TTmsEnquiryPacket rewrites or
''' inspects fields of comma-separated packets by position.
''' </summary>
Public Class TSerialComms

    ''' <summary>
    ''' Error code and message of the most recent failure, set by Connect and Disconnect; callers
    ''' read them through the properties after a nonzero return.
    ''' </summary>
    Private m_lErrorCode As Integer
    Private m_strErrorMessage As String
    Private m_oComPort As Communications.Device
    Private m_oDeviceParameters As Communications.SerialDeviceParameters
    ''' <summary>
    ''' Set True by a successful Connect and False by a successful Disconnect; while True a second
    ''' Connect returns 0 at once, and while False Disconnect does nothing.
    ''' </summary>
    Private m_bConnected As Boolean
    Private m_strConnectionData As String
    Private m_oLog As TPRClientLog

    ' Initiates communications with a given terminal via serial port
    Public Function Connect(ByRef oConnInfo As TConnectionInfo,
                            ByRef olog As TPRClientLog) As Integer

        ' Returns 0 on success and 1 otherwise; a trapped runtime error reaches CatchAllError with
        ' the return still 1 and the error fields set to the general trapped-error code.
        On Error GoTo CatchAllError

        Dim lRetries As Integer

        '  Initialise variables
        Connect = 1
        lRetries = 1

        '  Check if already connected
        If m_bConnected = True Then
            ' A repeat call while connected returns 0 without touching the port or replacing the
            ' stored log.
            Connect = 0
            Exit Function
        End If

        ' Stored for Disconnect, which logs through it; Disconnect only reaches that code when a
        ' Connect has succeeded and so has set this field.
        m_oLog = olog

        '  Check configuration values
        If oConnInfo.lConnectionAttempts <= 0 Then
            m_strErrorMessage = "Connection Attempts configuration value is invalid"
            m_lErrorCode = ERRNO_PRCONFIG_CONNECTIONATTEMPTS
            Exit Function
        End If

        '  Configure comport
        Call ConfigureComPort(oConnInfo)

        '  Connect to the terminal
        lRetries = 1
        ' ConfigureComPort must run first because the device is built from m_oDeviceParameters; an
        ' error it raises again lands in this method's CatchAllError.
        m_oComPort = New Communications.Device(m_oDeviceParameters, Nothing)
        m_oComPort.Configure()

        ' Each pass is one attempt. With lConnectionAttempts = 3 the port is tried at most three
        ' times, pausing 250 ms after every failure including the last, so a fully failed Connect
        ' spends at least 750 ms sleeping.
        While m_bConnected = False And lRetries <= oConnInfo.lConnectionAttempts
            ' A True result from the device's Connect is handled as failure and False as success;
            ' the message comes from the device but the code is fixed to the open-port error.
            If m_oComPort.Connect() Then
                m_strErrorMessage = m_oComPort.ErrorInformation.ErrorMessage
                m_lErrorCode = ERRNO_PRSCOMMS_OPENPORT
                lRetries = lRetries + 1
                m_oLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
                Call Threading.Thread.Sleep(250)
            Else
                m_bConnected = True
                Connect = 0
            End If
        End While

Exit Function
CatchAllError:
        m_strErrorMessage = "TSerialComms.Connect() Failed - " & Err.Description
        m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR

    End Function

    Public Sub ConfigureComPort(ByRef oConnInfo As TConnectionInfo)

        ' Errors here are raised again to the caller, so Connect reports them and stops.
        On Error GoTo CatchAllError

        '  Configure comport device object
        m_oDeviceParameters = New Communications.SerialDeviceParameters()
        ' Port name and baud rate are copied unchecked; the four Select Case blocks below map this
        ' class's enumerations onto the device's own.
        m_oDeviceParameters.ComPort = oConnInfo.strComPort
        m_oDeviceParameters.BaudRate = oConnInfo.lBaudRate
        ' A parity, data-bit, stop-bit or flow-control value matching no case leaves that setting
        ' at the default of a new SerialDeviceParameters.
        Select Case oConnInfo.lParity
            Case TConnectionInfo.CONNECTIONINFO_SERIALPARITY.CONNECTIONINFO_SP_EVEN
                m_oDeviceParameters.Parity = Communications.SerialDeviceParameters.SerialParity.Even
            Case TConnectionInfo.CONNECTIONINFO_SERIALPARITY.CONNECTIONINFO_SP_MARK
                m_oDeviceParameters.Parity = Communications.SerialDeviceParameters.SerialParity.Mark
            Case TConnectionInfo.CONNECTIONINFO_SERIALPARITY.CONNECTIONINFO_SP_NONE
                m_oDeviceParameters.Parity = Communications.SerialDeviceParameters.SerialParity.None
            Case TConnectionInfo.CONNECTIONINFO_SERIALPARITY.CONNECTIONINFO_SP_ODD
                m_oDeviceParameters.Parity = Communications.SerialDeviceParameters.SerialParity.Odd
            Case TConnectionInfo.CONNECTIONINFO_SERIALPARITY.CONNECTIONINFO_SP_SPACE
                m_oDeviceParameters.Parity = Communications.SerialDeviceParameters.SerialParity.Space
        End Select
        Select Case oConnInfo.lDatabits
            Case TConnectionInfo.CONNECTIONINFO_DATABITS.CONNECTIONINFO_DB_4DATABITS
                m_oDeviceParameters.Databits = Communications.SerialDeviceParameters.SerialDataBits.FourDataBits
            Case TConnectionInfo.CONNECTIONINFO_DATABITS.CONNECTIONINFO_DB_5DATABITS
                m_oDeviceParameters.Databits = Communications.SerialDeviceParameters.SerialDataBits.FiveDataBits
            Case TConnectionInfo.CONNECTIONINFO_DATABITS.CONNECTIONINFO_DB_6DATABITS
                m_oDeviceParameters.Databits = Communications.SerialDeviceParameters.SerialDataBits.SixDataBits
            Case TConnectionInfo.CONNECTIONINFO_DATABITS.CONNECTIONINFO_DB_7DATABITS
                m_oDeviceParameters.Databits = Communications.SerialDeviceParameters.SerialDataBits.SevenDataBits
            Case TConnectionInfo.CONNECTIONINFO_DATABITS.CONNECTIONINFO_DB_8DATABITS
                m_oDeviceParameters.Databits = Communications.SerialDeviceParameters.SerialDataBits.EightDataBits
        End Select
        Select Case oConnInfo.lStopbit
            Case TConnectionInfo.CONNECTIONINFO_STOPBIT.CONNECTIONINFO_SB_15STOPBITS
                m_oDeviceParameters.Stopbit = Communications.SerialDeviceParameters.SerialStopBit.StopBit15
            Case TConnectionInfo.CONNECTIONINFO_STOPBIT.CONNECTIONINFO_SB_1STOPBIT
                m_oDeviceParameters.Stopbit = Communications.SerialDeviceParameters.SerialStopBit.StopBit1
            Case TConnectionInfo.CONNECTIONINFO_STOPBIT.CONNECTIONINFO_SB_2STOPBITS
                m_oDeviceParameters.Stopbit = Communications.SerialDeviceParameters.SerialStopBit.StopBit2
        End Select
        Select Case oConnInfo.lFlowControl
            Case TConnectionInfo.CONNECTIONINFO_FLOWCONTROL.CONNECTIONINFO_FC_DTRDSR
                m_oDeviceParameters.FlowControl = Communications.SerialDeviceParameters.SerialFlowControl.DtrDsr
            Case TConnectionInfo.CONNECTIONINFO_FLOWCONTROL.CONNECTIONINFO_FC_NONE
                m_oDeviceParameters.FlowControl = Communications.SerialDeviceParameters.SerialFlowControl.None
            Case TConnectionInfo.CONNECTIONINFO_FLOWCONTROL.CONNECTIONINFO_FC_RTSCTS
                m_oDeviceParameters.FlowControl = Communications.SerialDeviceParameters.SerialFlowControl.RtsCts
            Case TConnectionInfo.CONNECTIONINFO_FLOWCONTROL.CONNECTIONINFO_FC_XONXOFF
                m_oDeviceParameters.FlowControl = Communications.SerialDeviceParameters.SerialFlowControl.XonXoff
        End Select

        ' The configured timeout is multiplied by 1000 for the serial device, so a configured 30
        ' becomes 30000; the socket class passes its value unscaled.
        m_oDeviceParameters.ConnectTimeout = (oConnInfo.lConnectTimeout * 1000)
        m_oDeviceParameters.ConnectionAttempts = oConnInfo.lConnectionAttempts
        ' Serial reads and sends get a fixed three attempts each, whatever the configuration says.
        m_oDeviceParameters.ReadAttempts = 3
        m_oDeviceParameters.SendAttempts = 3

Exit Sub
CatchAllError:
        ' Raising with the original number, source and description lets Connect's message carry
        ' the underlying cause.
        Err.Raise(Err.Number, Err.Source, Err.Description)

    End Sub

    Public Sub SetBaudRate(ByRef oConnInfo As TConnectionInfo)

        On Error GoTo CatchAllError

        ' Only the stored parameter object changes; nothing here reconfigures a device that
        ' already exists. If ConfigureComPort has not run, m_oDeviceParameters is Nothing and the
        ' resulting error is ignored by the empty handler.
        m_oDeviceParameters.BaudRate = oConnInfo.lBaudRate

Exit Sub
CatchAllError:

    End Sub

    ''' <summary>
    ''' Produces one readable line, e.g. "Port=COM1, BaudRate=9600, Parity=None ,Databits=8
    ''' ,Stopbit=1 ,Flowcontrol=None". A setting that matches no case leaves nothing after its
    ''' equals sign.
    ''' </summary>
    Private Function BuildPortSettingsStringForLogFile(ByRef oConnInfo As TConnectionInfo) As String

        Dim strPort As String

        strPort = "Port=" & oConnInfo.strComPort & ", BaudRate=" & oConnInfo.lBaudRate & ", Parity="
        Select Case oConnInfo.lParity
            Case TConnectionInfo.CONNECTIONINFO_SERIALPARITY.CONNECTIONINFO_SP_EVEN
                strPort = strPort & "Even"
            Case TConnectionInfo.CONNECTIONINFO_SERIALPARITY.CONNECTIONINFO_SP_MARK
                strPort = strPort & "Mark"
            Case TConnectionInfo.CONNECTIONINFO_SERIALPARITY.CONNECTIONINFO_SP_NONE
                strPort = strPort & "None"
            Case TConnectionInfo.CONNECTIONINFO_SERIALPARITY.CONNECTIONINFO_SP_ODD
                strPort = strPort & "Odd"
            Case TConnectionInfo.CONNECTIONINFO_SERIALPARITY.CONNECTIONINFO_SP_SPACE
                strPort = strPort & "Space"
        End Select
        strPort = strPort & " ,Databits="
        Select Case oConnInfo.lDatabits
            Case TConnectionInfo.CONNECTIONINFO_DATABITS.CONNECTIONINFO_DB_4DATABITS
                strPort = strPort & "4"
            Case TConnectionInfo.CONNECTIONINFO_DATABITS.CONNECTIONINFO_DB_5DATABITS
                strPort = strPort & "5"
            Case TConnectionInfo.CONNECTIONINFO_DATABITS.CONNECTIONINFO_DB_6DATABITS
                strPort = strPort & "6"
            Case TConnectionInfo.CONNECTIONINFO_DATABITS.CONNECTIONINFO_DB_7DATABITS
                strPort = strPort & "7"
            Case TConnectionInfo.CONNECTIONINFO_DATABITS.CONNECTIONINFO_DB_8DATABITS
                strPort = strPort & "8"
        End Select
        strPort = strPort & " ,Stopbit="
        Select Case oConnInfo.lStopbit
            Case TConnectionInfo.CONNECTIONINFO_STOPBIT.CONNECTIONINFO_SB_15STOPBITS
                strPort = strPort & "1.5"
            Case TConnectionInfo.CONNECTIONINFO_STOPBIT.CONNECTIONINFO_SB_1STOPBIT
                strPort = strPort & "1"
            Case TConnectionInfo.CONNECTIONINFO_STOPBIT.CONNECTIONINFO_SB_2STOPBITS
                strPort = strPort & "2"
        End Select
        strPort = strPort & " ,Flowcontrol="
        Select Case oConnInfo.lFlowControl
            Case TConnectionInfo.CONNECTIONINFO_FLOWCONTROL.CONNECTIONINFO_FC_DTRDSR
                strPort = strPort & "DtrDsr"
            Case TConnectionInfo.CONNECTIONINFO_FLOWCONTROL.CONNECTIONINFO_FC_NONE
                strPort = strPort & "None"
            Case TConnectionInfo.CONNECTIONINFO_FLOWCONTROL.CONNECTIONINFO_FC_RTSCTS
                strPort = strPort & "RtsCts"
            Case TConnectionInfo.CONNECTIONINFO_FLOWCONTROL.CONNECTIONINFO_FC_XONXOFF
                strPort = strPort & "XonXoff"
        End Select
        BuildPortSettingsStringForLogFile = strPort

    End Function

    ''' <summary>
    ''' Returns 0 when the port closed or was never open, and 1 when the device reports a close
    ''' failure or an error is trapped. On a close failure m_bConnected stays True, so a later call
    ''' tries again.
    ''' </summary>
    Public Function Disconnect()

        On Error GoTo CatchAllError

        '  Delete comport device
        If m_bConnected = True Then
            ' As in Connect, a True result from the device means the close failed.
            If m_oComPort.Disconnect() Then
                m_strErrorMessage = m_oComPort.ErrorInformation.ErrorMessage
                m_lErrorCode = ERRNO_PRSCOMMS_CLOSEPORT
                m_oLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
                Disconnect = 1
                Exit Function
            End If
            m_bConnected = False
            ' Releasing the device means the next Connect builds a fresh one from newly configured
            ' parameters.
            m_oComPort = Nothing
            Disconnect = 0
        Else
            Disconnect = 0
        End If

Exit Function
CatchAllError:
        m_strErrorMessage = "TSerialComms.Disconnect() Failed - " & Err.Description
        m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
        Disconnect = 1

    End Function

    Public ReadOnly Property lErrorCode() As Integer
        Get
            lErrorCode = m_lErrorCode
        End Get
    End Property

    Public ReadOnly Property strErrorMessage() As String
        Get
            strErrorMessage = m_strErrorMessage
        End Get
    End Property

    Public ReadOnly Property strConnectionData() As String
        Get
            strConnectionData = m_strConnectionData
        End Get
    End Property

    ''' <summary>
    ''' Closes the port if it is open and releases the device, discarding any error. Unlike
    ''' Disconnect, it leaves m_bConnected unchanged.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()

        On Error GoTo CatchAllError

        '  Delete comport device
        If m_bConnected = True Then
            m_oComPort.Disconnect()
        End If
        m_oComPort = Nothing

Exit Sub
CatchAllError:

    End Sub

End Class

''' <summary>
''' Socket counterpart of TSerialComms with the same 0/1 return and error-field pattern, but it
''' cycles through up to three configured server addresses.
''' </summary>
Public Class TSocketComms

    Private m_lErrorCode As Integer
    Private m_strErrorMessage As String
    Private m_oSocket As Communications.Device
    Private m_oDeviceParameters As Communications.SocketDeviceParameters
    ''' <summary>
    ''' Reset to -1 by Disconnect.
    ''' </summary>
    Private m_lSocketNo As Integer
    Private m_bConnected As Boolean
    ''' <summary>
    ''' Holds the address that accepted the connection, read back through strConnectionData.
    ''' </summary>
    Private m_strConnectionData As String
    Private m_oLog As TPRClientLog

    '  Initiates communications with a given terminal via GPRS
    Public Function Connect(ByRef oConnInfo As TConnectionInfo,
                            ByRef olog As TPRClientLog) As Integer

        ' Returns 0 once a connection succeeds; it stays 1 on invalid configuration, exhausted
        ' attempts or a trapped error.
        On Error GoTo CatchAllError

        Dim lRetries As Integer, lIpPort As Integer
        Dim strServer As String

        '  Initialise variables
        Connect = 1
        lRetries = 1
        strServer = ""

        '  Check if already connected
        If m_bConnected = True Then
            Connect = 0
            Exit Function
        End If

        m_oLog = olog

        '  Check configuration values
        If oConnInfo.lConnectionAttempts <= 0 Then
            m_strErrorMessage = "Connection Attempts configuration value is invalid"
            m_lErrorCode = ERRNO_PRCONFIG_CONNECTIONATTEMPTS
            Exit Function
        End If

        '  Configure socket device
        m_oDeviceParameters = New Communications.SocketDeviceParameters
        ' The timeout is passed as configured, without the serial class's scaling. Read and send
        ' attempts are fixed at one, and connection-break checks are off.
        m_oDeviceParameters.ConnectionAttempts = oConnInfo.lConnectionAttempts
        m_oDeviceParameters.ConnectTimeout = oConnInfo.lConnectTimeout
        m_oDeviceParameters.BlockedSocket = oConnInfo.bBlockedSocket
        m_oDeviceParameters.ReadAttempts = 1
        m_oDeviceParameters.SendAttempts = 1
        m_oDeviceParameters.CheckForConnectionBreak = False

        '  Connect to the terminal
        lRetries = 1
        ' A blank second or third address falls back to the first address and port. Because
        ' oConnInfo is ByRef, the caller's object keeps these filled-in values after the call.
        If oConnInfo.strIPAddress2 = "" Then
            oConnInfo.strIPAddress2 = oConnInfo.strIPAddress1
            oConnInfo.lIPPortNo2 = oConnInfo.lIPPortNo1
        End If
        If oConnInfo.strIPAddress3 = "" Then
            oConnInfo.strIPAddress3 = oConnInfo.strIPAddress1
            oConnInfo.lIPPortNo3 = oConnInfo.lIPPortNo1
        End If

        ' The device is created once; the loop then rewrites the remote address and port on the
        ' same parameter object before each Connect.
        m_oSocket = New Communications.Device(m_oDeviceParameters, Nothing)
        m_oSocket.Configure()

        ' Attempt n uses address (n Mod 3), where 0 selects the third. With 5 attempts the order
        ' is address 1, 2, 3, 1, 2. There is no pause between attempts, unlike the serial class.
        While m_bConnected = False And lRetries <= oConnInfo.lConnectionAttempts

            ' Depending on number of attempts, select ip address and port adress
            Select Case lRetries Mod 3
                Case 1
                    strServer = oConnInfo.strIPAddress1
                    lIpPort = oConnInfo.lIPPortNo1
                Case 2
                    strServer = oConnInfo.strIPAddress2
                    lIpPort = oConnInfo.lIPPortNo2
                Case 0
                    strServer = oConnInfo.strIPAddress3
                    lIpPort = oConnInfo.lIPPortNo3
            End Select

            m_oDeviceParameters.RemoteIpAddress = strServer
            m_oDeviceParameters.RemotePortNumber = lIpPort
            m_oLog.Logit("Attempting connection to " & strServer & ", Port " & lIpPort & ", Connection attempt " & lRetries, False)
            ' True means failure. Here the code is the device's own error number rather than a
            ' fixed constant, so after exhausted attempts lErrorCode holds what the device
            ' reported last.
            If m_oSocket.Connect() Then
                lRetries = lRetries + 1
                m_lErrorCode = m_oSocket.ErrorInformation.ErrorNumber
                m_strErrorMessage = m_oSocket.ErrorInformation.ErrorMessage
                m_oLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            Else
                m_strConnectionData = strServer
                m_bConnected = True
                Connect = 0
            End If
        End While

Exit Function
CatchAllError:
        m_strErrorMessage = "TSocketComms.Connect() Failed - " & Err.Description
        m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR

    End Function

    Public Function Disconnect()

        On Error GoTo CatchAllError

        '  Delete socket object
        If m_bConnected = True Then
            ' A True result means the close failed; m_bConnected stays True so the caller may
            ' retry.
            If m_oSocket.Disconnect() Then
                m_strErrorMessage = m_oSocket.ErrorInformation.ErrorMessage
                m_lErrorCode = m_oSocket.ErrorInformation.ErrorNumber
                m_oLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
                Disconnect = 1
                Exit Function
            End If
            m_bConnected = False
            m_lSocketNo = -1
            m_oSocket = Nothing
            Disconnect = 0
        Else
            Disconnect = 0
        End If

Exit Function
CatchAllError:
        m_strErrorMessage = "TSocketComms.Disconnect() Failed - " & Err.Description
        m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
        Disconnect = 1

    End Function

    Public ReadOnly Property lErrorCode() As Integer
        Get
            lErrorCode = m_lErrorCode
        End Get
    End Property

    Public ReadOnly Property strErrorMessage() As String
        Get
            strErrorMessage = m_strErrorMessage
        End Get
    End Property

    Public ReadOnly Property strConnectionData() As String
        Get
            strConnectionData = m_strConnectionData
        End Get
    End Property

End Class

''' <summary>
''' Sends the files named in the TMS application folder's list file to the terminal, one after
''' another, over an already connected TIsoProtocol.
''' </summary>
Public Class TTmsAppDownload

    Private m_strErrorMessage As String
    Private m_lErrorCode As Integer
    ''' <summary>
    ''' One list entry: the name as written in the list, its size in bytes read from disk (0 for
    ''' special lines), and whether its extension marks it as a code file for the open-file packet.
    ''' </summary>
    Private Structure DOWNLOADFILES
        Dim strFilename As String
        Dim lFileSize As Integer
        Dim bCodeFile As Boolean
    End Structure
    ''' <summary>
    ''' Grown one entry per nonblank list line by ReadInListFile; m_lDownloadFileCount is the number
    ''' of filled entries.
    ''' </summary>
    Private m_stDownloadFiles() As DOWNLOADFILES
    Private m_lDownloadFileCount As Integer
    ''' <summary>
    ''' This and the next two fields report progress while Download runs; they are cleared to empty
    ''' and 0 once the file loop ends.
    ''' </summary>
    Private m_strDownloadFileName As String
    Private m_lDownloadFileSize As Integer
    Private m_lFileBytesDownloaded As Integer
    Private m_strStatusMessage As String

    '  Fetch the next chunk of data in file
    Private Function GetNextOutput(ByRef fileBytes As Byte(),
                                   ByRef lOffset As Integer,
                                   lMaxSize As Integer) As String

        ' Returns up to lMaxSize bytes from lOffset as a string, one character per byte via Chr,
        ' and advances lOffset past them. For a 2500-byte array and lMaxSize 1000, successive
        ' calls return 1000, 1000 and 500 characters (lOffset 1000, 2000, 2500), then an empty
        ' string, which Download treats as end of data.
        Dim strOutput As New Text.StringBuilder("")
        Dim lLoop As Integer

        lLoop = 0
        ' An offset at or past the end leaves the result empty and lOffset unchanged.
        If lOffset < fileBytes.Length Then
            ' The short-tail check compares against the literal 1000, which matches the chunk size
            ' Download passes.
            If fileBytes.Length - lOffset < 1000 Then
                lMaxSize = fileBytes.Length - lOffset
            End If
            For lLoop = 0 To lMaxSize - 1
                strOutput.Append(Chr(fileBytes(lOffset + lLoop)))
            Next
            lOffset = lOffset + lMaxSize
        End If

        '  Return the converted string
        GetNextOutput = strOutput.ToString()

    End Function

    ''' <summary>
    ''' Returns 0 only when every listed file and the final session packet were sent. It returns 1
    ''' on a list-file failure, any send failure or a trapped error; where a send failed, the error
    ''' fields are copied from oIso.
    ''' </summary>
    Public Function Download(ByRef oIso As TIsoProtocol,
                             ByRef oConfig As TZontalkClientConfig,
                             lBlockSize As Integer,
                             ByRef olog As TPRClientLog) As Integer

        Dim bDownLoadError As Boolean
        Dim strOutput As String
        Dim oPacket As TZontalkPacket
        Dim strOpenFilePacket As String = ""
        Dim strCloseFilePacket As String = ""
        Dim strConfigSysPacket As String = ""
        Dim lLoop As Integer
        Dim bEndOfFile As Boolean
        Dim lFileData() As Byte = {}
        Dim fileBytes As Byte() = {}
        Dim lPosition As Integer = 0
        Dim lOffset As Integer = 0

        On Error GoTo CatchAllError

        Download = 1

        '  Check format of app folder ensuring its terminated with backslah
        If oConfig.TmsAppFolder <> "" Then
            ' Appends a trailing backslash so that folder plus file name forms a path, e.g.
            ' "C:\Apps" becomes "C:\Apps\". The change is stored on oConfig itself.
            If Mid(oConfig.TmsAppFolder, Len(oConfig.TmsAppFolder), 1) <> "\" Then
                oConfig.TmsAppFolder = oConfig.TmsAppFolder & "\"
            End If
        End If

        '  Read list file and check for files and corresponding file sizes
        If ReadInListFile(oConfig.TmsAppFolder) Then
            ' ReadInListFile returns nonzero on failure, which If treats as True; it has already
            ' set this class's error fields, and only this log line is added here.
            olog.Logit("Failed reading tms client list file", False)
            Exit Function
        Else
            oPacket = New TZontalkPacket()
            lLoop = 0
            ' Every packet in the session is sent with acknowledgement switched on.
            oIso.bAckPackets = True
            ' The loop stops at the first error, so the files after the failed one are not sent.
            While lLoop < m_lDownloadFileCount And Not bDownLoadError

                ' DoEvents lets window messages, such as a progress display reading the download
                ' properties, be processed between files.
                System.Windows.Forms.Application.DoEvents()
                olog.Logit("Filename=" & m_stDownloadFiles(lLoop).strFilename & ", FileSize=" & m_stDownloadFiles(lLoop).lFileSize, False)

                '  Send open file command
                m_strDownloadFileName = m_stDownloadFiles(lLoop).strFilename
                m_lDownloadFileSize = m_stDownloadFiles(lLoop).lFileSize
                m_lFileBytesDownloaded = 0
                lPosition = 0
                ' A name containing * or # anywhere is sent as one config-sys packet, with no
                ' open, data or close packets. SETGROUP and SETDRIVE lines, though special in the
                ' list, take the open-file path below with size 0.
                If InStr(m_stDownloadFiles(lLoop).strFilename, "*") > 0 Or InStr(m_stDownloadFiles(lLoop).strFilename, "#") > 0 Then
                    strConfigSysPacket = ""
                    oPacket.BuildConfigSysPacket(strConfigSysPacket, m_stDownloadFiles(lLoop).strFilename)
                    ' Throughout Download, SendPacket returning True is treated as a failed send.
                    If oIso.SendPacket(strConfigSysPacket) Then
                        m_strErrorMessage = oIso.strErrorMessage
                        m_lErrorCode = oIso.lErrorCode
                        bDownLoadError = True
                    End If
                Else
                    ' The open and close packets are built together; the close packet is reused
                    ' for the empty-file, unreadable-file and end-of-data cases.
                    oPacket.BuildOpenFilePacket(strOpenFilePacket, _
                                                m_stDownloadFiles(lLoop).strFilename, _
                                                m_stDownloadFiles(lLoop).bCodeFile, _
                                                m_stDownloadFiles(lLoop).lFileSize, _
                                                False)
                    oPacket.BuildCloseFilePacket(strCloseFilePacket)
                    If oIso.SendPacket(strOpenFilePacket) Then
                        m_strErrorMessage = oIso.strErrorMessage
                        m_lErrorCode = oIso.lErrorCode
                        bDownLoadError = True
                    End If

                    ' Jump to next file immediately as empty file is create
                    If Not bDownLoadError Then
                        ' lPosition is 0 here, so this branch runs when the listed size is 0 or
                        ' less. The file is opened and closed with no data, which covers empty
                        ' files and SETGROUP/SETDRIVE lines.
                        If lPosition >= m_stDownloadFiles(lLoop).lFileSize Then
                            If oIso.SendPacket(strCloseFilePacket) Then
                                m_strErrorMessage = oIso.strErrorMessage
                                m_lErrorCode = oIso.lErrorCode
                                bDownLoadError = True
                            End If
                        Else
                            '  Send file data packets
                            Dim oFileSystem As New Common.FileSystem
                            lOffset = 0
                            ' The whole file is read into memory at once, from the application
                            ' folder plus the name as listed.
                            lFileData = oFileSystem.ReadFileToByteArray(oConfig.TmsAppFolder & m_stDownloadFiles(lLoop).strFilename)
                            ' A file that cannot be read is closed straight after being opened, so
                            ' no data is sent for it.
                            If lFileData Is Nothing Then
                                If oIso.SendPacket(strCloseFilePacket) Then
                                    m_strErrorMessage = oIso.strErrorMessage
                                    m_lErrorCode = oIso.lErrorCode
                                    bDownLoadError = True
                                Else
                                    bEndOfFile = True
                                End If
                            Else
                                bEndOfFile = False
                                ' Each pass sends one chunk of up to 1000 characters, tagged with
                                ' lPosition as its offset. For a 2500-byte file, writes go at 0,
                                ' 1000 and 2000; the next, empty chunk sends the close packet.
                                While bEndOfFile = False And bDownLoadError = False
                                    strConfigSysPacket = ""
                                    strOutput = GetNextOutput(lFileData, lOffset, 1000)
                                    olog.Logit("FilePosition=" & lPosition & ", lCharstoRead=" & strOutput.Length, False)
                                    ' An empty chunk means every byte has been sent; reaching it
                                    ' is the only normal way out of this loop.
                                    If strOutput.Length <= 0 Then
                                        If oIso.SendPacket(strCloseFilePacket) Then
                                            m_strErrorMessage = oIso.strErrorMessage
                                            m_lErrorCode = oIso.lErrorCode
                                            bDownLoadError = True
                                        Else
                                            bEndOfFile = True
                                        End If
                                    Else
                                        oPacket.BuildWriteDataToFilePacket(strConfigSysPacket, strOutput, lPosition)
                                        If oIso.SendPacket(strConfigSysPacket) Then
                                            m_strErrorMessage = oIso.strErrorMessage
                                            m_lErrorCode = oIso.lErrorCode
                                            bDownLoadError = True
                                        Else
                                            ' The position advances only after a successful send,
                                            ' so on failure it still holds the offset of the chunk
                                            ' that failed.
                                            lPosition = lPosition + Len(strOutput)
                                        End If
                                    End If
                                    ' Exposed through lFileBytesDownloaded for progress polling.
                                    m_lFileBytesDownloaded = lPosition
                                End While
                            End If
                        End If
                    End If
                End If
                lLoop = lLoop + 1
            End While
            m_strDownloadFileName = ""
            m_lDownloadFileSize = 0
            m_lFileBytesDownloaded = 0

            ' Send session success packet
            If Not bDownLoadError And m_lDownloadFileCount > 0 Then
                Call oPacket.BuildSessionSuccessfulPacket(strConfigSysPacket)
                If oIso.SendPacket(strConfigSysPacket) Then
                    m_strErrorMessage = oIso.strErrorMessage
                    m_lErrorCode = oIso.lErrorCode
                    bDownLoadError = True
                End If
            End If

            If bDownLoadError Then
                Exit Function
            Else
                Download = 0
            End If

        End If

Exit Function
CatchAllError:
        m_strErrorMessage = "TTmsAppDownload.Download() Failed - " & Err.Description
        m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR

    End Function

    ''' <summary>
    ''' Parses download.txt in the given folder: each nonblank, trimmed line becomes one entry, in
    ''' file order. Returns 0 when at least one entry was read, and 1 on an open failure, an empty
    ''' list or a trapped error.
    ''' </summary>
    Private Function ReadInListFile(ByVal strAppFolder As String) As Integer

        On Error GoTo CatchAllError

        ReadInListFile = 1

        Dim oFileSystem As New Common.FileSystem
        Dim strListFileName As String = strAppFolder & "download.txt"
        Dim lFileHandle As Integer
        Dim strOutput As String
        Dim bCompleted As Boolean
        Dim bSpecialFile As Boolean

        lFileHandle = oFileSystem.OpenFile(strListFileName, Common.FileSystem.OpenFileMode.K_OPEN_FILE_READONLY)
        ' A handle of 0 or less means the open failed; nothing was opened, so there is nothing to
        ' close.
        If lFileHandle <= 0 Then
            m_strErrorMessage = "Failed opening TMS application list file"
            m_lErrorCode = ERRNO_TMS_FAILEDOPENLISTFILE
            Exit Function
        End If

        bCompleted = False
        While oFileSystem.IsEndOfFile(lFileHandle) = False And Not bCompleted
            bSpecialFile = False
            strOutput = ""
            oFileSystem.ReadLineFromFile(lFileHandle, strOutput)
            strOutput = Trim(strOutput)
            If strOutput <> "" Then
                ' Lines starting with * or # are special: size 0, not a code file, and no disk
                ' lookup.
                If Mid(strOutput, 1, 1) = "*" Or Mid(strOutput, 1, 1) = "#" Then
                    bSpecialFile = True
                ElseIf Len(strOutput) > 8 Then
                    If UCase(Mid(strOutput, 1, 8)) = "SETGROUP" Or UCase(Mid(strOutput, 1, 8)) = "SETDRIVE" Then
                        bSpecialFile = True
                    End If
                End If
                ' ReDim Preserve to index m_lDownloadFileCount grows the array by one slot and
                ' keeps the earlier entries.
                ReDim Preserve m_stDownloadFiles(m_lDownloadFileCount)
                m_stDownloadFiles(m_lDownloadFileCount).strFilename = strOutput
                If bSpecialFile Then
                    m_stDownloadFiles(m_lDownloadFileCount).lFileSize = 0
                    m_stDownloadFiles(m_lDownloadFileCount).bCodeFile = False
                Else
                    ' The size on disk decides whether Download sends any data packets and is also
                    ' carried in the open-file packet.
                    m_stDownloadFiles(m_lDownloadFileCount).lFileSize = oFileSystem.GetFileSize(strAppFolder & strOutput)
                    strOutput = UCase(strOutput)
                    ' The upper-cased name counts as a code file if it contains any of these
                    ' extensions anywhere, e.g. "app.out" or "root.crt"; otherwise bCodeFile keeps
                    ' its default of False.
                    If InStr(strOutput, ".OUT") > 0 Or InStr(strOutput, ".LIB") > 0 Or _
                       InStr(strOutput, ".P7S") > 0 Or InStr(strOutput, ".OS") > 0 Or _
                       InStr(strOutput, ".SCM") > 0 Or InStr(strOutput, ".VSO") > 0 Or _
                       InStr(strOutput, ".CRT") > 0 Or InStr(strOutput, ".ZIP") > 0 Then
                        m_stDownloadFiles(m_lDownloadFileCount).bCodeFile = True
                    End If
                End If
                m_lDownloadFileCount = m_lDownloadFileCount + 1
            End If
        End While
        ' The file is closed before the empty-list check, so that failure path also releases the
        ' handle.
        Call oFileSystem.CloseFile(lFileHandle)

        '  Check if the cards list is empty
        If m_lDownloadFileCount = 0 Then
            m_strErrorMessage = "No files found from list file"
            m_lErrorCode = ERRNO_TMS_NOFILESFOUND
            Exit Function
        End If

        ReadInListFile = 0

Exit Function
CatchAllError:
        m_strErrorMessage = "TTmsAppDownload.ReadListFile() Failed - " & Err.Description
        m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR

    End Function

    Public ReadOnly Property strErrorMessage() As String
        Get
            strErrorMessage = m_strErrorMessage
        End Get
    End Property

    Public ReadOnly Property lErrorCode() As Integer
        Get
            lErrorCode = m_lErrorCode
        End Get
    End Property

    Public ReadOnly Property strDownloadFileName() As String
        Get
            strDownloadFileName = m_strDownloadFileName
        End Get
    End Property

    Public ReadOnly Property lDownloadFileSize() As Integer
        Get
            lDownloadFileSize = m_lDownloadFileSize
        End Get
    End Property

    Public ReadOnly Property lFileBytesDownloaded() As Integer
        Get
            lFileBytesDownloaded = m_lFileBytesDownloaded
        End Get
    End Property

    Public ReadOnly Property strStatusMessage() As String
        Get
            strStatusMessage = m_strStatusMessage
        End Get
    End Property

End Class

''' <summary>
''' Edits and inspects comma-separated packets by field position, using Common.CSVRecord to split
''' and rebuild them.
''' </summary>
Public Class TTmsEnquiryPacket

    Private m_strErrorMessage As String
    Private m_lErrorCode As Integer

    ''' <summary>
    ''' Replaces the field at zero-based index 8 (the ninth field) with the terminal id and rebuilds
    ''' strPacket in place. Any runtime error is ignored; if it occurs before BuildPacket, strPacket
    ''' is left as passed.
    ''' </summary>
    Public Sub SubstituteTerminalId(ByVal strTerminalId As String, ByRef strPacket As String)

        Dim lFieldCount As Short
        Dim strFields() As String = {}

        On Error GoTo CatchAllError

        Dim oCSVRecord As New Common.CSVRecord
        Dim oPadExtract As New PadExtract

        Call oCSVRecord.BreakOutFields(strFields, lFieldCount, strPacket)
        strFields(8) = strTerminalId
        Call oCSVRecord.BuildPacket(strFields, lFieldCount, strPacket)

' The normal path falls through this label to the same Exit Sub, so success and error leave the
' same way.
CatchAllError:
        Exit Sub

    End Sub

    ''' <summary>
    ''' Same as SubstituteTerminalId, but it replaces the field at index 10 (the eleventh field)
    ''' with the application id.
    ''' </summary>
    Public Sub SubstituteApplicationId(ByVal strApplicationID As String, ByRef strPacket As String)

        Dim lFieldCount As Short
        Dim strFields() As String = {}

        On Error GoTo CatchAllError

        Dim oCSVRecord As New Common.CSVRecord
        Dim oPadExtract As New PadExtract

        Call oCSVRecord.BreakOutFields(strFields, lFieldCount, strPacket)
        strFields(10) = strApplicationID
        Call oCSVRecord.BuildPacket(strFields, lFieldCount, strPacket)

CatchAllError:
        Exit Sub

    End Sub

    ''' <summary>
    ''' A packet is an error packet when it has at least three fields and the third (index 2) is
    ''' exactly "E". There is no error handler here, so a failure inside CSVRecord reaches the
    ''' caller.
    ''' </summary>
    Public Function IsErrorPacket(ByVal strPacket As String) As Boolean

        Dim lFieldCount As Short
        Dim strFields() As String = {}

        IsErrorPacket = False
        Dim oCSVRecord As New Common.CSVRecord
        Call oCSVRecord.BreakOutFields(strFields, lFieldCount, strPacket)

        If lFieldCount >= 3 Then
            If strFields(2) = "E" Then
                IsErrorPacket = True
                ' The UBound guard avoids an index error when an error packet has fewer than nine
                ' fields; in that case the previous message is kept.
                If UBound(strFields) >= 8 Then m_strErrorMessage = strFields(8)
            End If
        End If

    End Function

    Public ReadOnly Property strErrorMessage() As String
        Get
            strErrorMessage = m_strErrorMessage
        End Get
    End Property

End Class
