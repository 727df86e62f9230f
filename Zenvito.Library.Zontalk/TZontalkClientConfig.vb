' Holds one connection profile's settings in private fields and moves them to and from a
' ZontalkConfiguration, whose ReadConfiguration and SaveConfiguration methods load and write the
' whole stored configuration. GetConfiguration copies the profile whose section is PROFILE_ plus
' the given id into the fields, turning serial and mode enums into the plain numbers and uppercase
' text the properties expose. SaveConfiguration and CopyCofiguration turn those fields back into
' profile values and either update a stored profile, append a new one, or add a fresh profile to a
' caller's collection. The Set...ForProfile methods change a single value directly in the stored
' configuration without touching the fields. ReadApplications and GetProfileNamesAndCount read
' ZontalkClient.ini item by item through IniFileReadWrite, and every method returning Integer
' gives 0 on success and 1 on failure with the reason left in ErrorMessage and ErrorCode.
Imports System.IO
Imports Zenvito.Library.Common
Imports Zenvito.Library.Database
Imports Zenvito.Library.Communications
Public Class TZontalkClientConfig

#Region "Declarations"


    ''' <summary>
    ''' Text of the last trapped failure, written by each Integer-returning method when it fails and
    ''' never cleared on success, so after a later successful call it can still describe an earlier
    ''' one.
    ''' </summary>
    Private m_strErrorMessage As String
    ''' <summary>
    ''' Set to ERRNO_GENERAL_TRAPPEDERROR on every trapped failure; like the message it keeps that
    ''' value across later successful calls.
    ''' </summary>
    Private m_lErrorCode As Integer

    ''' <summary>
    ''' Section and item names for ZontalkClient.ini; GENERAL with Profilecount, PROFILE_ with
    ''' ProfileName, and APPLICATION drive the direct ini reads below.
    ''' </summary>
    Private Const SECTION_GENERAL = "GENERAL"
    ''' <summary>
    ''' Prefix joined with a profile number to form a section name, so id 3 gives PROFILE_3;
    ''' GetConfiguration, SaveConfiguration and every Set...ForProfile method find their profile by
    ''' exact equality with this string.
    ''' </summary>
    Private Const SECTION_PROFILE = "PROFILE_"
    Private Const SECTION_PLATFORM = "PLATFORMS"
    Private Const SECTION_APPLICATION = "APPLICATION"

    Private Const ITEM_PROFILECOUNT = "Profilecount"
    Private Const ITEM_PROFILENAME = "ProfileName"
    Private Const ITEM_OPERATINGMODE = "Mode"
    Private Const ITEM_TMSAPPLISTFILE = "TmsAppListFile"
    Private Const ITEM_TMSAPPFOLDER = "TmsAppFolder"
    Private Const ITEM_WORKINGFOLDER = "WorkingFolder"
    Private Const ITEM_PLATFORMNAME = "PlatformName"
    Private Const ITEM_DOWNLOADTYPE = "DownloadType"
    Private Const ITEM_APPLICATIONID = "ApplicationID"
    Private Const ITEM_TERMINALID = "TerminalID"
    Private Const ITEM_PTID = "PTID"
    Private Const ITEM_EPROMID = "EpromID"
    Private Const ITEM_BLOCKSIZE = "BlockSize"
    Private Const ITEM_LOGPATH = "LogFilePath"
    Private Const ITEM_LOGFILENAME = "LogFileName"
    Private Const ITEM_LOGENABLED = "LoggingEnabled"
    Private Const ITEM_LOGCONTROLPKTS = "LogControlPackets"
    Private Const ITEM_LOGPROCESSPKTS = "LogProcessingPackets"
    Private Const ITEM_FOLDERPERDOWNLOAD = "FolderPerDownloadAttempt"
    Private Const ITEM_DELETEFOLDER = "DeleteFolderAfterDownloadAttempt"
    Private Const ITEM_SCRIPTFILENAME = "ScriptFileName"
    Private Const ITEM_EXECUTESCRIPTFILE = "ExecuteScriptFile"
    Private Const ITEM_MEMORY = "MemorySize"
    Private Const ITEM_CLAIMCOMPORTFILEDIR = "ClaimComPortFileDir"
    Private Const ITEM_SLEEPBEFORECOMRELEASE = "SleepBeforeComPortRelease"
    Private Const ITEM_AUTOBAUD = "Autobaud"
    Private Const ITEM_INJECTPUBLICKEYFILE = "InjectPublicKeyFile"
    Private Const ITEM_PUBLICKEYFILELOC = "PublicKeyFileLocation"
    Private Const ITEM_SERVERMODE = "ServerMode"
    Private Const ITEM_SERVERIPADDR1 = "ServerIPAddress1"
    Private Const ITEM_SERVERIPADDR2 = "ServerIPAddress2"
    Private Const ITEM_SERVERIPADDR3 = "ServerIPAddress3"
    Private Const ITEM_SERVERPORT1 = "ServerPortNo1"
    Private Const ITEM_SERVERPORT2 = "ServerPortNo2"
    Private Const ITEM_SERVERPORT3 = "ServerPortNo3"
    Private Const ITEM_SERVERBLOCKEDSOCKET = "ServerBlockedSocket"
    Private Const ITEM_SERVERCOMPORT = "ServerComPort"
    Private Const ITEM_SERVERBAUDRATE = "ServerBaudRate"
    Private Const ITEM_SERVERPARITY = "ServerParity"
    Private Const ITEM_SERVERDATABITS = "ServerDatabits"
    Private Const ITEM_SERVERSTOPBIT = "ServerStopbit"
    Private Const ITEM_SERVERFLOWCONTROL = "ServerFlowControl"
    Private Const ITEM_SERVERCONNECTTIME = "ServerConnectTimeout"
    Private Const ITEM_CLIENTMODE = "ClientMode"
    Private Const ITEM_CLIENTIPADDR1 = "ClientIPAddress1"
    Private Const ITEM_CLIENTIPADDR2 = "ClientIPAddress2"
    Private Const ITEM_CLIENTIPADDR3 = "ClientIPAddress3"
    Private Const ITEM_CLIENTPORT1 = "ClientPortNo1"
    Private Const ITEM_CLIENTPORT2 = "ClientPortNo2"
    Private Const ITEM_CLIENTPORT3 = "ClientPortNo3"
    Private Const ITEM_CLIENTBLOCKEDSOCKET = "ClientBlockedSocket"
    Private Const ITEM_CLIENTCOMPORT = "ClientComPort"
    Private Const ITEM_CLIENTBAUDRATE = "ClientBaudRate"
    Private Const ITEM_CLIENTPARITY = "ClientParity"
    Private Const ITEM_CLIENTDATABITS = "ClientDatabits"
    Private Const ITEM_CLIENTSTOPBIT = "ClientStopbit"
    Private Const ITEM_CLIENTFLOWCONTROL = "ClientFlowControl"
    Private Const ITEM_CLIENTCONNECTTIME = "ClientConnectTimeout"
    Private Const ITEM_CONFIGTITLE = "ConfigTitle"
    Private Const ITEM_RELEASETITLE = "ReleaseTitle"
    Private Const ITEM_READPACKETATTEMPTS = "ReadPacketAttempts"
    Private Const ITEM_SENDPACKETATTEMPTS = "SendPacketAttempts"
    Private Const ITEM_CHARTIMEOUT = "CharTimeout"
    Private Const ITEM_CONNATTEMPTS = "ConnectAttempts"
    Private Const ITEM_READPACKETTIMEOUT = "ReadPacketTimeout"
    Private Const ITEM_PASSTHRUTYPE = "PassThruType"
    Private Const ITEM_UPLOADFILETYPE = "UploadFileTypes"
    Private Const ITEM_PEDDOWNLOAD = "PedDownLoad"
    Private Const ITEM_FORCEAPPLICATIONSWAP = "ForceApplicationSwap"

    ''' <summary>
    ''' Passed together with the folder to IniFileReadWrite in ReadApplications and
    ''' GetProfileNamesAndCount; the ZontalkConfiguration calls receive only strConfigFileLoc.
    ''' </summary>
    Private Const CONFIG_FILENAME = "ZontalkClient.ini"

    ''' <summary>
    ''' Numbers 0 to 3; SaveConfiguration and CopyCofiguration convert them to ZontalkProfile.Modes
    ''' by plain numeric cast, so the numbering has to line up with that enum.
    ''' </summary>
    Public Enum ZONTALKCONFIG_OPERATINGMODE
        ZONTALKCONFIG_OM_ZONTALKSERICECLIENT = 0
        ZONTALKCONFIG_OM_VERIFONETERMINALCLIENT
        ZONTALKCONFIG_OM_VERIFONETOZONTALKSERICEPASSTHRU
        ZONTALKCONFIG_OM_vERIFONETOVERIFONEPASSTHRU = 3
    End Enum

    ''' <summary>
    ''' Full is 0 and partial 1; GetConfiguration and CopyCofiguration both treat any nonzero value
    ''' as partial.
    ''' </summary>
    Public Enum ZONTALKCONFIG_DOWNLOADTYPE
        ZONTALKCONFIG_DT_FULL = 0
        ZONTALKCONFIG_DT_PARTIAL
    End Enum

    ''' <summary>
    ''' CopyCofiguration casts this to ZontalkProfile.CommunicationMode by number. GetServerMode and
    ''' GetCommunicationMode map it member by member.
    ''' </summary>
    Public Enum ZONTALKCONFIG_COMMSMODE
        ZONTALKCONFIG_CM_TCPIP = 0
        ZONTALKCONFIG_CM_SERIAL
    End Enum

    ''' <summary>
    ''' CopyCofiguration casts this to ZontalkProfile.PassThruType by number, SaveConfiguration maps
    ''' it member by member through GetPassThroughType, and GetConfiguration assigns the stored
    ''' value straight back by number.
    ''' </summary>
    Public Enum ZONTALKCONFIG_PASSTHRUTYPE
        ZONTALKCONFIG_PT_DOWNLOADFILESTODEVICE = 0
        ZONTALKCONFIG_PT_UPLOADFILESFROMDEVICE
        ZONTALKCONFIG_PT_FORCEFULLDOWNLOAD
    End Enum

    ''' <summary>
    ''' Bit flags combined into m_lUploadFileType by AddUploadFileType, so 2 and 4 together make 6,
    ''' while 1 replaces any other bits instead of joining them.
    ''' </summary>
    Public Enum ZONTALKCONFIG_UPLOADFILETYPE
        ZONTALKCONFIG_UT_UPLOADALLFILES = 1
        ZONTALKCONFIG_UT_LOGFILES = 2
        ZONTALKCOFNIG_UT_OFFLINETRANSACTIONFILE = 4
    End Enum


    ''' <summary>
    ''' Per-platform record in which each string array has its own count of used entries beside it.
    ''' </summary>
    Private Structure ZONTALKCONFIG_PLATFORM
        Public strPlatform As String
        Public strEpromIds() As String
        Public lEpromCount As Integer
        Public strApplicationNames() As String
        Public lAppNameCount As Integer
    End Structure


    'Private file directories stuff here
    Private m_strWorkingFolder As String
    Private m_strPlatformName As String
    ''' <summary>
    ''' Held as the enum, yet CopyCofiguration tests it against 0 and SaveConfiguration casts it by
    ''' number.
    ''' </summary>
    Private m_lDownloadType As ZONTALKCONFIG_DOWNLOADTYPE
    Private m_strApplicationID As String
    Private m_strTerminalID As String
    Private m_strPTID As String
    Private m_strEpromID As String
    Private m_lBlockSize As Integer
    ''' <summary>
    ''' Filled from the profile's ZontalkMode and written back by numeric cast to
    ''' ZontalkProfile.Modes.
    ''' </summary>
    Private m_lOperatingMode As ZONTALKCONFIG_OPERATINGMODE
    Private m_strTmsAppListFile As String
    Private m_strTmsAppFolder As String


    'Private Comms stuff here
    Private m_lServerMode As ZONTALKCONFIG_COMMSMODE
    ''' <summary>
    ''' The three server addresses and ports map one to one onto the profile's ServerIPAddress,
    ''' ServerIPAddress2, ServerIPAddress3 and ServerPortNo to ServerPortNo3; no order or fallback
    ''' between them is applied here.
    ''' </summary>
    Private m_strServerIPAddress1 As String
    Private m_strServerIPAddress2 As String
    Private m_strServerIPAddress3 As String
    Private m_lServerPort1 As Integer
    Private m_lServerPort2 As Integer
    Private m_lServerPort3 As Integer
    ''' <summary>
    ''' Kept as a Short here but stored in the profile as text, written with CStr(CInt(...)) and
    ''' read back with CShort.
    ''' </summary>
    Private m_iServerComPort As Short
    Private m_lServerBaudRate As Integer
    ''' <summary>
    ''' Uppercase parity text, one of EVEN, ODD, MARK, SPACE or NONE, as produced by ReturnsUIParity
    ''' when loading.
    ''' </summary>
    Private m_strServerParity As String
    ''' <summary>
    ''' Plain data-bits number, 5 to 8 for recognised values or 4 when GetUIDataBits meets anything
    ''' else.
    ''' </summary>
    Private m_iServerDatabits As Short
    ''' <summary>
    ''' Stop bits as the Double 1, 1.5 or 2; GetStopbit compares against these exact values when
    ''' saving.
    ''' </summary>
    Private m_dServerStopBit As Double
    ''' <summary>
    ''' Flow-control number read back through GetFlowControl; values outside 0 to 2 save as None.
    ''' </summary>
    Private m_iServerFlowControl As Short
    Private m_bServerBlockedSocket As Boolean
    Private m_lServerConnectTimeout As Integer
    ''' <summary>
    ''' Uses the same enum and the same conversions as the server mode, including GetServerMode on
    ''' load.
    ''' </summary>
    Private m_lClientMode As ZONTALKCONFIG_COMMSMODE
    Private m_strClientIPAddress1 As String
    Private m_strClientIPAddress2 As String
    Private m_strClientIPAddress3 As String
    ''' <summary>
    ''' Port 1 is an Integer in the profile as well, while ports 2 and 3 are held there as text.
    ''' </summary>
    Private m_lClientPort1 As Integer
    Private m_lClientPort2 As Integer
    Private m_lClientPort3 As Integer
    Private m_iClientComPort As Short
    Private m_lClientBaudRate As Integer
    Private m_strClientParity As String
    Private m_iClientDatabits As Short
    Private m_dClientStopBit As Double
    Private m_iClientFlowControl As Short
    Private m_bClientBlockedSocket As Boolean
    Private m_lClientConnectTimeout As Integer

    'Timeouts etc.
    Private m_lConnectAttempts As Integer
    Private m_lReadPacketAttempts As Integer
    Private m_lSendPacketAttempts As Integer
    Private m_lReadPacketTimeout As Integer
    Private m_lCharTimeout As Integer

    'Private Logging stuff here
    Private m_strLogFilePath As String
    Private m_strLogFileName As String
    Private m_bLoggingEnabled As Boolean
    Private ReadOnly m_bLogPingPackets As Boolean
    Private ReadOnly m_bLogDelayPackets As Boolean
    Private m_bLogControlPackets As Boolean
    Private m_bLogProcessingPackets As Boolean
    Private m_bFolderPerDownloadAttempt As Boolean
    Private m_bDeleteFolderPerDownloadAttempt As Boolean

    'script file filename
    Private m_strScriptFileName As String
    Private m_bExecuteScriptFile As Boolean

    'Platforms and Application names
    Private ReadOnly m_lPlatformCount As Integer
    Private ReadOnly m_stPlatform() As ZONTALKCONFIG_PLATFORM

    'Memory
    Private m_lMemory As Integer

    Private m_strProfileName As String
    Private ReadOnly m_lNewProfileId As Integer

    Private m_bAutoBaud As Boolean
    Private m_strConfigTitle As String
    Private m_strReleaseTitle As String

    Private m_bInjectPublicKeyFile As Boolean
    Private m_strPublickeyLocation As String
    Private m_lPassThruType As ZONTALKCONFIG_PASSTHRUTYPE
    ''' <summary>
    ''' Integer bitmask of ZONTALKCONFIG_UPLOADFILETYPE flags, copied to and from the profile's
    ''' UploadFileTypes without conversion.
    ''' </summary>
    Private m_lUploadFileType As Integer
    Private m_bPedDownload As Boolean

    Private m_bForceApplicationSwap As Boolean

#End Region

#Region "Procedures and Functions"

    ''' <summary>
    ''' Walks ZontalkClient.ini record by record and collects every non-empty item value found under
    ''' the APPLICATION section into strApplications, setting lNoApplications to how many were kept.
    ''' The array grows by one slot per kept value and is left as the caller passed it when none are
    ''' found, so callers should loop on lNoApplications rather than the array bounds. Returns 0 on
    ''' success; any runtime error jumps to the handler, which records the message and returns 1.
    ''' </summary>
    Public Function ReadApplications(ByVal strConfigFileLoc As String, ByRef strApplications() As String, ByRef lNoApplications As Integer) As Integer


        ' Unstructured handling: any runtime error from here on, including in InitialiseFile or
        ' ReadRecord, transfers control straight to CatchAllErrorHandler.
        On Error GoTo CatchAllErrorHandler
        ReadApplications = 1
        Dim objIniFile As New IniFileReadWrite
        Dim strValue As String
        Dim bEof As Boolean
        Dim strSection As String = ""

        ' The count doubles as the next free array index and, plus one, as the item key handed to
        ' ReadRecord.
        lNoApplications = 0

        objIniFile.InitialiseFile(strConfigFileLoc, CONFIG_FILENAME, True)
        'Read the general section

        bEof = False
        ' Runs until ReadRecord reports end of file; the loop relies on ReadRecord updating
        ' strSection with the current section so that item records can be tested against it.
        While (Not bEof)
            ' Cleared before each call so a record that supplies no value is seen as empty and
            ' skipped below.
            strValue = ""
            Select Case objIniFile.ReadRecord(strSection, CStr(lNoApplications + 1), strValue)

                Case IniFileReadWrite.IniFileRecordType.IniProfileSectionRecord

                    ' Section names are compared after ToUpper, so application and Application
                    ' both match; any other section header just moves on to the next record.
                    If (strSection.ToUpper() <> SECTION_APPLICATION) Then
                        Continue While
                    End If

                Case IniFileReadWrite.IniFileRecordType.IniEofRecord
                    bEof = True

                Case IniFileReadWrite.IniFileRecordType.IniCompleteItemRecord

                    ' Items count only while the current section is APPLICATION. For example,
                    ' three non-empty items there give strApplications(0) to (2) and
                    ' lNoApplications 3, while an item with an empty value is dropped without
                    ' moving the count.
                    If (strSection.ToUpper() = SECTION_APPLICATION) Then
                        If strValue.Length > 0 Then
                            ' ReDim Preserve keeps the earlier entries while adding one slot, so
                            ' index lNoApplications is the new last element.
                            ReDim Preserve strApplications(lNoApplications)
                            strApplications(lNoApplications) = strValue
                            lNoApplications = lNoApplications + 1
                        End If
                    End If

            End Select

        End While

        objIniFile.CloseFile()


        ReadApplications = 0
        Exit Function

CatchAllErrorHandler:
        ' Err.Description carries the runtime error text into the stored message.
        m_strErrorMessage = "TZontalkClientConfig.ReadApplications() Failed - " & Err.Description
        m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
        ReadApplications = 1
    End Function


    ''' <summary>
    ''' Reads Profilecount from the GENERAL section, then the ProfileName item of PROFILE_1 up to
    ''' PROFILE_n, storing them at indexes 0 to n-1. For a count of 3, strProfileNames becomes three
    ''' slots filled from PROFILE_1, PROFILE_2 and PROFILE_3. A count of zero or below leaves the
    ''' array as passed and lProfileCount holding that value; errors return 1 with the message
    ''' recorded.
    ''' </summary>
    Public Function GetProfileNamesAndCount(ByVal strConfigFileLoc As String, ByRef strProfileNames() As String, ByRef lProfileCount As Integer) As Integer


        On Error GoTo CatchAllErrorHandler
        GetProfileNamesAndCount = 1
        Dim objIniFile As New IniFileReadWrite
        Dim i As Integer

        lProfileCount = 0
        ' An empty default is passed, so a missing Profilecount item reaches Str2Lng as empty
        ' text.
        lProfileCount = ZenvitoString.Str2Lng(objIniFile.GetSectionValue(strConfigFileLoc, CONFIG_FILENAME, SECTION_GENERAL, ITEM_PROFILECOUNT, ""))

        If (lProfileCount > 0) Then
            ' ReDim without Preserve discards whatever array the caller passed in.
            ReDim strProfileNames(lProfileCount - 1)

            For i = 1 To lProfileCount
                ' Section numbers start at 1, hence the i - 1 index; a section without ProfileName
                ' yields the empty default.
                strProfileNames(i - 1) = objIniFile.GetSectionValue(strConfigFileLoc, CONFIG_FILENAME, SECTION_PROFILE & i, ITEM_PROFILENAME, "")
            Next

        End If

        GetProfileNamesAndCount = 0
        Exit Function

CatchAllErrorHandler:
        m_strErrorMessage = "TZontalkClientConfig.GetProfileNamesAndCount() Failed - " & Err.Description
        m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
        GetProfileNamesAndCount = 1
    End Function

    ''' <summary>
    ''' Loads the whole configuration, picks the profile whose ProfileSection equals PROFILE_
    ''' followed by lProfileId, and copies its values into the fields, converting enums to the
    ''' numbers and text the properties use. If no profile matches, nothing is copied and 0 is still
    ''' returned, so the fields keep whatever they held before. Any exception is logged through
    ''' ApplicationLog, stored in ErrorMessage and ErrorCode, and turned into 1.
    ''' </summary>
    Public Function GetConfiguration(ByVal strConfigFileLoc As String, ByVal lProfileId As Integer) As Integer

        Dim config As ZontalkConfiguration = New ZontalkConfiguration()
        Try
            ' Preset to 1; the Return statements below decide the actual result.
            GetConfiguration = 1

            config.ReadConfiguration(strConfigFileLoc)

            ' Exact string equality, so id 2 looks for "PROFILE_2"; FirstOrDefault gives Nothing
            ' when no section matches and the first one when several do.
            Dim profile As ZontalkProfile = config.ZontalkClientProfiles.ZontalkProfiles.Where(Function(x) x.ProfileSection = String.Format("{0}{1}", SECTION_PROFILE, lProfileId)).FirstOrDefault()

            If Not profile Is Nothing Then

                ' General Section
                Dim section As String = profile.ProfileSection
                m_strProfileName = profile.ProfileName
                m_lOperatingMode = profile.ZontalkMode
                m_strWorkingFolder = profile.WorkingFolder
                m_strPlatformName = profile.PlatformName
                ' Only 0 gives full; any other stored value, not just 1, becomes partial.
                If profile.ZontalkDownloadType = 0 Then
                    m_lDownloadType = ZONTALKCONFIG_DOWNLOADTYPE.ZONTALKCONFIG_DT_FULL
                Else
                    m_lDownloadType = ZONTALKCONFIG_DOWNLOADTYPE.ZONTALKCONFIG_DT_PARTIAL
                End If
                m_strApplicationID = profile.ApplicationName
                m_strTerminalID = profile.TerminalId
                m_strPTID = profile.PTID
                m_strEpromID = profile.EpromId
                m_lBlockSize = profile.BlockSize
                m_bFolderPerDownloadAttempt = profile.FolderPerDownloadAttemp
                m_bDeleteFolderPerDownloadAttempt = profile.DeleteFolderAfterDownloadAttempt
                m_strScriptFileName = profile.ScriptFileName
                m_bExecuteScriptFile = profile.ExecuteScriptFile
                m_lMemory = profile.MemorySize
                m_strPlatformName = profile.PlatformName
                m_strTmsAppListFile = profile.TmsAppListFile
                m_strTmsAppFolder = profile.TmsApplicationFolder
                ' LOGGING
                m_strLogFilePath = profile.LogFilePath
                m_strLogFileName = profile.LogFileName
                m_bLoggingEnabled = profile.LoggingEnabled
                m_bLogControlPackets = profile.LogControlPackets
                m_bLogProcessingPackets = profile.LogProcessingPackets
                m_lServerMode = GetServerMode(profile.ServerCommunicationsMode)
                m_strServerIPAddress1 = profile.ServerIPAddress
                m_strServerIPAddress2 = profile.ServerIPAddress2
                m_strServerIPAddress3 = profile.ServerIPAddress3
                m_lServerPort1 = profile.ServerPortNo
                m_lServerPort2 = profile.ServerPortNo2
                m_lServerPort3 = profile.ServerPortNo3
                m_bServerBlockedSocket = profile.ServerBlockedSocket
                ' CShort throws on text that is not a number within Short range; the load then
                ' ends with 1, and the fields assigned above keep their new values.
                m_iServerComPort = CShort(profile.ServerComPort)
                m_lServerBaudRate = profile.ServerBaudRate
                ' Parity enum turned into uppercase text, with unlisted values becoming NONE.
                m_strServerParity = ReturnsUIParity(profile.ServerParity)
                m_iServerDatabits = GetUIDataBits(profile.ServerDatabits)
                ' Stop bits become 1, 1.5 or 2, and anything unrecognised is read as 1.
                m_dServerStopBit = GetUIStopbit(profile.ServerStopbit)
                ' Flow control is held as 0 for none, 1 for XonXoff and 2 for RtsCts, matching the
                ' numbers that GetFlowControl reads back.
                m_iServerFlowControl = GetUIFlowControl(profile.ServerFlowControl)
                m_lServerConnectTimeout = profile.ServerConnectTimeout

                ' GetServerMode depends only on the value passed, so it serves the client side as
                ' well.
                m_lClientMode = GetServerMode(profile.ClientCommunicationsMode)
                m_strClientIPAddress1 = profile.ClientIPAddress
                m_strClientIPAddress2 = profile.ClientIPAddress2
                m_strClientIPAddress3 = profile.ClientIPAddress3
                m_lClientPort1 = profile.ClientPortNo
                ' CInt converts the stored text; blank or non-numeric text throws, and the method
                ' returns 1.
                m_lClientPort2 = CInt(profile.ClientPortNo2)
                m_lClientPort3 = CInt(profile.ClientPortNo3)
                m_bClientBlockedSocket = profile.ClientBlockedSocket
                m_iClientComPort = CShort(profile.ClientComPort)
                m_lClientBaudRate = profile.ClientBaudRate
                m_strClientParity = ReturnsUIParity(profile.ClientParity)
                m_iClientDatabits = GetUIDataBits(profile.ClientDatabits)
                m_dClientStopBit = GetUIStopbit(profile.ClientStopbit)
                m_iClientFlowControl = GetUIFlowControl(profile.ClientFlowControl)
                m_lClientConnectTimeout = profile.ClientConnectTimeout

                ' TIMEOUTS ETC
                m_lReadPacketAttempts = profile.ReadPacketAttempts
                m_lSendPacketAttempts = profile.SendPacketAttempts
                m_lCharTimeout = profile.SingleCharTimeout
                m_lConnectAttempts = profile.ConnectionAttempts
                m_lReadPacketTimeout = profile.ReadPacketTimeout
                m_strConfigTitle = profile.ConfigTitle
                m_strReleaseTitle = profile.ReleaseTitle
                m_bAutoBaud = profile.Autobaud

                m_bInjectPublicKeyFile = profile.InjectPublicKeyFile
                m_strPublickeyLocation = profile.PublicKeyFile
                ' Assigned straight from the profile's pass-through type, relying on the two enums
                ' sharing numbers.
                m_lPassThruType = profile.ZontalkPassThruType
                m_lUploadFileType = profile.UploadFileTypes
                m_bPedDownload = profile.PedDownload
                m_bForceApplicationSwap = profile.ForceApplicationSwap
            End If

            Return 0

        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogFileSeverity_Errors, ex.ToString, 0, Nothing, -1)
            m_strErrorMessage = "TZontalkClientConfig.GetConfiguration() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Maps a profile communication mode onto this class's enum member by member: Serial gives
    ''' SERIAL, and TcpIp or any other value gives TCPIP, the preset default.
    ''' </summary>
    Private Function GetServerMode(ByVal communicationsMode As ZontalkProfile.CommunicationMode) As ZONTALKCONFIG_COMMSMODE
        GetServerMode = ZONTALKCONFIG_COMMSMODE.ZONTALKCONFIG_CM_TCPIP
        Select Case communicationsMode
            Case ZontalkProfile.CommunicationMode.Serial
                GetServerMode = ZONTALKCONFIG_COMMSMODE.ZONTALKCONFIG_CM_SERIAL
            Case ZontalkProfile.CommunicationMode.TcpIp
                GetServerMode = ZONTALKCONFIG_COMMSMODE.ZONTALKCONFIG_CM_TCPIP
        End Select
    End Function

    ''' <summary>
    ''' Builds a new ZontalkProfile from the current fields and appends it to the caller's
    ''' collection; the stored file is not touched and ProfileSection is not set. Unlike
    ''' SaveConfiguration, it converts the operating mode, comms modes and pass-through type by
    ''' numeric cast and parses parity with Enum.Parse. Every field is read as it stands, so call
    ''' GetConfiguration or set the properties first.
    ''' </summary>
    Public Sub CopyCofiguration(ByRef zontalkClientProfiles As ZontalkClientProfiles)
        Dim profile = New ZontalkProfile With {
            .ProfileName = m_strProfileName,
            .ZontalkMode = CType(m_lOperatingMode, ZontalkProfile.Modes),
            .WorkingFolder = m_strWorkingFolder,
            .PlatformName = m_strPlatformName}
        ' Zero means full; any other value, not just 1, becomes partial.
        If m_lDownloadType = 0 Then
            profile.ZontalkDownloadType = ZontalkProfile.DownloadType.FullDownload
        Else
            profile.ZontalkDownloadType = ZontalkProfile.DownloadType.PartialDownload
        End If
        profile.ApplicationName = m_strApplicationID
        profile.TerminalId = m_strTerminalID
        profile.PTID = m_strPTID
        profile.EpromId = m_strEpromID
        profile.BlockSize = m_lBlockSize
        profile.FolderPerDownloadAttemp = m_bFolderPerDownloadAttempt
        profile.DeleteFolderAfterDownloadAttempt = m_bDeleteFolderPerDownloadAttempt
        profile.ScriptFileName = m_strScriptFileName
        profile.ExecuteScriptFile = m_bExecuteScriptFile
        profile.MemorySize = m_lMemory
        profile.TmsApplicationFolder = m_strTmsAppFolder
        profile.TmsAppListFile = m_strTmsAppListFile

        ' LOGGING
        profile.LogFileName = m_strLogFileName
        profile.LogFilePath = m_strLogFilePath
        profile.LoggingEnabled = m_bLoggingEnabled
        profile.LogControlPackets = m_bLogControlPackets
        profile.LogProcessingPackets = m_bLogProcessingPackets

        Dim serverComMode = m_lServerMode
        profile.ServerCommunicationsMode = CType(serverComMode, ZontalkProfile.CommunicationMode)
        profile.ServerIPAddress = m_strServerIPAddress1
        profile.ServerIPAddress2 = m_strServerIPAddress2
        profile.ServerIPAddress3 = m_strServerIPAddress3
        profile.ServerPortNo = m_lServerPort1
        profile.ServerPortNo2 = m_lServerPort2
        profile.ServerPortNo3 = m_lServerPort3
        profile.ServerBlockedSocket = m_bServerBlockedSocket
        profile.ServerComPort = CStr(CInt(m_iServerComPort))
        profile.ServerBaudRate = m_lServerBaudRate
        ' Empty or Nothing parity text leaves ServerParity at the value a new ZontalkProfile
        ' starts with, so Enum.Parse never sees empty text.
        If Not String.IsNullOrEmpty(m_strServerParity) Then
            profile.ServerParity = GetSerialParity(m_strServerParity)
        End If
        profile.ServerStopbit = GetStopbit(m_dServerStopBit)
        profile.ServerDatabits = GetDataBits(m_iServerDatabits)
        profile.ServerFlowControl = GetFlowControl(m_iServerFlowControl)
        profile.ServerConnectTimeout = m_lServerConnectTimeout

        Dim clientComMode = m_lClientMode
        profile.ClientCommunicationsMode = CType(clientComMode, ZontalkProfile.CommunicationMode)
        profile.ClientIPAddress = m_strClientIPAddress1
        profile.ClientIPAddress2 = m_strClientIPAddress2
        profile.ClientIPAddress3 = m_strClientIPAddress3
        profile.ClientPortNo = m_lClientPort1
        ' Client ports 2 and 3 go into the profile as text, so 0 becomes "0".
        profile.ClientPortNo2 = CStr(m_lClientPort2)
        profile.ClientPortNo3 = CStr(m_lClientPort3)
        profile.ClientBlockedSocket = m_bClientBlockedSocket
        profile.ClientComPort = CStr(CInt(m_iClientComPort))
        profile.ClientBaudRate = m_lClientBaudRate
        ' On the client side NONE is skipped as well, so both NONE and empty text leave
        ' ClientParity at the new profile's starting value rather than parsing it.
        If Not String.IsNullOrEmpty(m_strClientParity) And m_strClientParity <> "NONE" Then
            profile.ClientParity = GetSerialParity(m_strClientParity)
        End If
        profile.ClientDatabits = GetDataBits(m_iClientDatabits)
        profile.ClientStopbit = GetStopbit(m_dClientStopBit)
        profile.ClientFlowControl = GetFlowControl(m_iClientFlowControl)
        profile.ClientConnectTimeout = m_lClientConnectTimeout

        ' TIMEOUTS ETC
        profile.ReadPacketAttempts = m_lReadPacketAttempts
        profile.SendPacketAttempts = m_lSendPacketAttempts
        profile.SingleCharTimeout = m_lCharTimeout
        profile.ConnectionAttempts = m_lConnectAttempts
        profile.ReadPacketTimeout = m_lReadPacketTimeout
        profile.ConfigTitle = m_strConfigTitle
        profile.ReleaseTitle = m_strReleaseTitle
        profile.Autobaud = m_bAutoBaud

        profile.InjectPublicKeyFile = m_bInjectPublicKeyFile
        profile.PublicKeyFile = m_strPublickeyLocation
        ' Cast by number rather than through GetPassThroughType, so the result matches
        ' SaveConfiguration only while the two enums keep the same values.
        profile.ZontalkPassThruType = CType(m_lPassThruType, ZontalkProfile.PassThruType)
        profile.UploadFileTypes = m_lUploadFileType
        profile.PedDownload = m_bPedDownload
        profile.ForceApplicationSwap = m_bForceApplicationSwap
        ' Added last, so the caller's collection receives the profile only once every property is
        ' filled.
        zontalkClientProfiles.ZontalkProfiles.Add(profile)
    End Sub

    ''' <summary>
    ''' Exact Double comparison: 1 gives One, 1.5 OnePointFive and 2 Two; any other value, such as 0
    ''' from a field never set or 1.25, gives One. 1.5 is exactly representable as a Double, so
    ''' values produced by GetUIStopbit match their case.
    ''' </summary>
    Private Function GetStopbit(stopBit As Double) As SerialDeviceParameters.SerialStopBit
        GetStopbit = SerialDeviceParameters.SerialStopBit.One
        Select Case stopBit
            Case 1
                GetStopbit = SerialDeviceParameters.SerialStopBit.One
            Case 1.5
                GetStopbit = SerialDeviceParameters.SerialStopBit.OnePointFive
            Case 2
                GetStopbit = SerialDeviceParameters.SerialStopBit.Two
        End Select
    End Function


    ''' <summary>
    ''' Reverse of GetStopbit; members outside the three listed come back as 1, so a round trip
    ''' turns them into One.
    ''' </summary>
    Private Function GetUIStopbit(stopBit As SerialDeviceParameters.SerialStopBit) As Double
        GetUIStopbit = 1
        Select Case stopBit
            Case SerialDeviceParameters.SerialStopBit.One
                GetUIStopbit = 1
            Case SerialDeviceParameters.SerialStopBit.OnePointFive
                GetUIStopbit = 1.5
            Case SerialDeviceParameters.SerialStopBit.Two
                GetUIStopbit = 2
        End Select
    End Function

    Private Function GetSerialParity(serverParity As String) As SerialDeviceParameters.SerialParity
        ' Enum.Parse ignores case here and needs text that names a SerialParity member.
        ' Any other text throws ArgumentException, and CopyCofiguration does not catch it.
        Return CType([Enum].Parse(GetType(SerialDeviceParameters.SerialParity), serverParity, True), SerialDeviceParameters.SerialParity)
    End Function

    ''' <summary>
    ''' 0, 1 and 2 map to None, XonXoff and RtsCts; any other number, negative ones included, falls
    ''' back to None.
    ''' </summary>
    Private Function GetFlowControl(flowControl As Short) As SerialDeviceParameters.SerialFlowControl
        GetFlowControl = SerialDeviceParameters.SerialFlowControl.None
        Select Case flowControl
            Case 0
                GetFlowControl = SerialDeviceParameters.SerialFlowControl.None
            Case 1
                GetFlowControl = SerialDeviceParameters.SerialFlowControl.XonXoff
            Case 2
                GetFlowControl = SerialDeviceParameters.SerialFlowControl.RtsCts
        End Select
    End Function

    ''' <summary>
    ''' Reverse of GetFlowControl; unlisted members give 0, which maps back to None on save.
    ''' </summary>
    Private Function GetUIFlowControl(flowControl As SerialDeviceParameters.SerialFlowControl) As Short
        GetUIFlowControl = 0
        Select Case flowControl
            Case SerialDeviceParameters.SerialFlowControl.None
                GetUIFlowControl = 0
            Case SerialDeviceParameters.SerialFlowControl.XonXoff
                GetUIFlowControl = 1
            Case SerialDeviceParameters.SerialFlowControl.RtsCts
                GetUIFlowControl = 2
        End Select
    End Function

    ''' <summary>
    ''' Maps 5 to 8 onto the matching members; other numbers, including 0 from a field that was
    ''' never set, leave the result at Nothing.
    ''' </summary>
    Private Function GetDataBits(databits As Short) As SerialDeviceParameters.SerialDataBits
        GetDataBits = Nothing
        Select Case databits
            Case 5
                GetDataBits = SerialDeviceParameters.SerialDataBits.Five
            Case 6
                GetDataBits = SerialDeviceParameters.SerialDataBits.Six
            Case 7
                GetDataBits = SerialDeviceParameters.SerialDataBits.Seven
            Case 8
                GetDataBits = SerialDeviceParameters.SerialDataBits.Eight
        End Select
    End Function

    ''' <summary>
    ''' Turns the profile's data-bits member back into the plain number held in the data-bits
    ''' fields.
    ''' </summary>
    Private Function GetUIDataBits(Databits As SerialDeviceParameters.SerialDataBits) As Short
        ' 4 is returned for any data-bits value not listed. GetDataBits does not map 4, so
        ' saving it back stores the enum's zero value.
        GetUIDataBits = 4
        Select Case Databits
            Case SerialDeviceParameters.SerialDataBits.Five
                GetUIDataBits = 5
            Case SerialDeviceParameters.SerialDataBits.Six
                GetUIDataBits = 6
            Case SerialDeviceParameters.SerialDataBits.Seven
                GetUIDataBits = 7
            Case SerialDeviceParameters.SerialDataBits.Eight
                GetUIDataBits = 8
        End Select
    End Function

    ''' <summary>
    ''' Reads the whole configuration, changes only the client baud rate of profile PROFILE_ plus
    ''' lProfileId, and saves the whole configuration back; the fields of this object are left
    ''' unchanged. An unknown id saves nothing. Exceptions are rethrown to the caller instead of
    ''' being recorded in ErrorMessage.
    ''' </summary>
    Public Sub SetBaudRateForProfile(ByVal strConfigFileLoc As String, ByVal lProfileId As Integer, ByVal lBaudRate As Integer)
        Try
            Dim config As ZontalkConfiguration = New ZontalkConfiguration()
            config.ReadConfiguration(strConfigFileLoc)

            Dim profile As ZontalkProfile = config.ZontalkClientProfiles.ZontalkProfiles.Where(Function(x) x.ProfileSection = String.Format("{0}{1}", SECTION_PROFILE, lProfileId)).FirstOrDefault()

            If Not profile Is Nothing Then
                profile.ClientBaudRate = lBaudRate
                config.SaveConfiguration(strConfigFileLoc)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Same read, change and save pattern, writing one port number as text to both the client and
    ''' the server com port of the matching profile; any Integer is stored as its decimal text.
    ''' </summary>
    Public Sub SetComPortForProfile(ByVal strConfigFileLoc As String, ByVal lProfileId As Integer, ByVal lComPort As Integer)
        Try
            Dim config As ZontalkConfiguration = New ZontalkConfiguration()
            config.ReadConfiguration(strConfigFileLoc)
            Dim profile As ZontalkProfile = config.ZontalkClientProfiles.ZontalkProfiles.Where(Function(x) x.ProfileSection = String.Format("{0}{1}", SECTION_PROFILE, lProfileId)).FirstOrDefault()
            If Not profile Is Nothing Then
                profile.ClientComPort = CStr(lComPort)
                profile.ServerComPort = CStr(lComPort)
                config.SaveConfiguration(strConfigFileLoc)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Same read, change and save pattern for the terminal id, which GetConfiguration later reads
    ''' into TerminalId; an empty id is stored as given.
    ''' </summary>
    Public Sub SetZontalkTerminalIdForProfile(strConfigFileLoc As String, lProfileId As Integer, strZonTermId As String)
        Try
            Dim config As ZontalkConfiguration = New ZontalkConfiguration()
            config.ReadConfiguration(strConfigFileLoc)
            Dim profile As ZontalkProfile = config.ZontalkClientProfiles.ZontalkProfiles.Where(Function(x) x.ProfileSection = String.Format("{0}{1}", SECTION_PROFILE, lProfileId)).FirstOrDefault()
            If Not profile Is Nothing Then
                profile.TerminalId = strZonTermId
                config.SaveConfiguration(strConfigFileLoc)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for the application name, which GetConfiguration later reads into
    ''' ApplicationID.
    ''' </summary>
    Public Sub SetApplicationForProfile(strConfigFileLoc As String, lProfileId As Integer, strApplication As String)
        Try
            Dim config As ZontalkConfiguration = New ZontalkConfiguration()
            config.ReadConfiguration(strConfigFileLoc)
            Dim profile As ZontalkProfile = config.ZontalkClientProfiles.ZontalkProfiles.Where(Function(x) x.ProfileSection = String.Format("{0}{1}", SECTION_PROFILE, lProfileId)).FirstOrDefault()
            If Not profile Is Nothing Then
                profile.ApplicationName = strApplication
                config.SaveConfiguration(strConfigFileLoc)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Writes the current fields into the stored configuration, either into the existing profile
    ''' PROFILE_ plus lProfileId or, when bNewProfile is True, into a freshly appended profile, then
    ''' saves the whole configuration. Conversions go member by member through ReturnsParity,
    ''' GetCommunicationMode and GetPassThroughType. When bNewProfile is False and no profile
    ''' matches, the configuration is saved unchanged and 0 is returned. Failures are logged,
    ''' recorded in ErrorMessage and ErrorCode, and return 1.
    ''' </summary>
    Public Function SaveConfiguration(ByVal strConfigFileLoc As String, ByVal lProfileId As Integer, ByVal bNewProfile As Boolean) As Integer

        Try
            SaveConfiguration = 1
            Dim objProfile As ZontalkProfile = Nothing

            ' Read the whole config.
            Dim config As ZontalkConfiguration = New ZontalkConfiguration()
            ' The whole configuration is read first, so every other profile is written back as it
            ' was by the save below.
            config.ReadConfiguration(strConfigFileLoc)

            If bNewProfile Then
                ' Create new section.
                objProfile = New ZontalkProfile()
                ' Added before the section name is built, so the name uses config.ProfileCount as
                ' it stands after the Add; lProfileId plays no part for a new profile.
                config.ZontalkClientProfiles.ZontalkProfiles.Add(objProfile)
                objProfile.ProfileSection = SECTION_PROFILE & config.ProfileCount.ToString()
            Else
                objProfile = config.ZontalkClientProfiles.ZontalkProfiles.Where(Function(x) x.ProfileSection = String.Format("{0}{1}", SECTION_PROFILE, lProfileId)).FirstOrDefault()
            End If

            If Not objProfile Is Nothing Then
                ' GENERAL
                objProfile.ProfileName = m_strProfileName
                objProfile.ZontalkMode = CType(m_lOperatingMode, ZontalkProfile.Modes)
                objProfile.PedDownload = m_bPedDownload
                objProfile.WorkingFolder = m_strWorkingFolder
                objProfile.PlatformName = m_strPlatformName
                ' Cast by number, whereas GetConfiguration only tests for 0.
                objProfile.ZontalkDownloadType = CType(m_lDownloadType, ZontalkProfile.DownloadType)
                objProfile.ApplicationName = m_strApplicationID
                objProfile.TerminalId = m_strTerminalID
                objProfile.PTID = m_strPTID
                objProfile.EpromId = m_strEpromID
                objProfile.BlockSize = m_lBlockSize
                objProfile.FolderPerDownloadAttemp = m_bFolderPerDownloadAttempt
                objProfile.DeleteFolderAfterDownloadAttempt = m_bDeleteFolderPerDownloadAttempt
                objProfile.ScriptFileName = m_strScriptFileName
                objProfile.ExecuteScriptFile = m_bExecuteScriptFile
                objProfile.MemorySize = m_lMemory
                objProfile.TmsAppListFile = m_strTmsAppListFile
                objProfile.TmsApplicationFolder = m_strTmsAppFolder

                ' LOGGING
                objProfile.LogFilePath = m_strLogFilePath
                objProfile.LogFileName = m_strLogFileName
                objProfile.LoggingEnabled = m_bLoggingEnabled
                objProfile.LogControlPackets = m_bLogControlPackets
                objProfile.LogProcessingPackets = m_bLogProcessingPackets
                Dim serverComMode = m_lServerMode
                objProfile.ServerCommunicationsMode = GetCommunicationMode(serverComMode)
                objProfile.ServerIPAddress = m_strServerIPAddress1
                objProfile.ServerIPAddress2 = m_strServerIPAddress2
                objProfile.ServerIPAddress3 = m_strServerIPAddress3
                objProfile.ServerPortNo = m_lServerPort1
                objProfile.ServerPortNo2 = m_lServerPort2
                objProfile.ServerPortNo3 = m_lServerPort3
                objProfile.ServerBlockedSocket = m_bServerBlockedSocket
                objProfile.ServerComPort = CStr(CInt(m_iServerComPort))
                objProfile.ServerBaudRate = m_lServerBaudRate
                ' ReturnsParity matches only exact uppercase names; anything else, including empty
                ' text, is stored as None.
                objProfile.ServerParity = ReturnsParity(m_strServerParity)
                objProfile.ServerStopbit = GetStopbit(m_dServerStopBit)
                objProfile.ServerDatabits = GetDataBits(m_iServerDatabits)
                objProfile.ServerFlowControl = GetFlowControl(m_iServerFlowControl)
                objProfile.ServerConnectTimeout = m_lServerConnectTimeout

                Dim clientComMode = m_lClientMode
                objProfile.ClientCommunicationsMode = GetCommunicationMode(clientComMode)
                objProfile.ClientIPAddress = m_strClientIPAddress1
                objProfile.ClientIPAddress2 = m_strClientIPAddress2
                objProfile.ClientIPAddress3 = m_strClientIPAddress3
                objProfile.ClientPortNo = m_lClientPort1
                ' Client ports 2 and 3 are written as text, matching the CInt used when loading.
                objProfile.ClientPortNo2 = CStr(m_lClientPort2)
                objProfile.ClientPortNo3 = CStr(m_lClientPort3)
                objProfile.ClientBlockedSocket = m_bClientBlockedSocket
                objProfile.ClientComPort = CStr(CInt(m_iClientComPort))
                objProfile.ClientBaudRate = m_lClientBaudRate
                objProfile.ClientParity = ReturnsParity(m_strClientParity)
                objProfile.ClientStopbit = GetStopbit(m_dClientStopBit)
                objProfile.ClientDatabits = GetDataBits(m_iClientDatabits)
                objProfile.ClientFlowControl = GetFlowControl(m_iClientFlowControl)
                objProfile.ClientConnectTimeout = m_lClientConnectTimeout

                ' TIMEOUTS ETC
                objProfile.ReadPacketAttempts = m_lReadPacketAttempts
                objProfile.SendPacketAttempts = m_lSendPacketAttempts
                objProfile.SingleCharTimeout = m_lCharTimeout
                objProfile.ConnectionAttempts = m_lConnectAttempts
                objProfile.ReadPacketTimeout = m_lReadPacketTimeout
                objProfile.ConfigTitle = m_strConfigTitle
                objProfile.ReleaseTitle = m_strReleaseTitle
                objProfile.Autobaud = m_bAutoBaud
                objProfile.InjectPublicKeyFile = m_bInjectPublicKeyFile
                objProfile.PublicKeyFile = m_strPublickeyLocation
                ' Mapped member by member, with DownloadFilesToTerminal as the fallback.
                objProfile.ZontalkPassThruType = GetPassThroughType(m_lPassThruType)
                objProfile.UploadFileTypes = m_lUploadFileType
                objProfile.ForceApplicationSwap = m_bForceApplicationSwap

            End If
            ' Reached whether or not a profile was found above, so the file is rewritten in both
            ' cases.
            config.SaveConfiguration(strConfigFileLoc)
            SaveConfiguration = 0

        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogFileSeverity_Errors, ex.ToString, 0, Nothing, -1)
            m_strErrorMessage = "TZontalkClientConfig.SaveConfiguration() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            SaveConfiguration = 1
        End Try
    End Function

    ''' <summary>
    ''' Converts the pass-through type member by member; a value outside the enum, such as a number
    ''' cast in from elsewhere, becomes DownloadFilesToTerminal.
    ''' </summary>
    Private Function GetPassThroughType(ByVal lPassThruType As ZONTALKCONFIG_PASSTHRUTYPE) As ZontalkProfile.PassThruType
        GetPassThroughType = ZontalkProfile.PassThruType.DownloadFilesToTerminal
        Select Case lPassThruType
            Case ZONTALKCONFIG_PASSTHRUTYPE.ZONTALKCONFIG_PT_DOWNLOADFILESTODEVICE
                GetPassThroughType = ZontalkProfile.PassThruType.DownloadFilesToTerminal
            Case ZONTALKCONFIG_PASSTHRUTYPE.ZONTALKCONFIG_PT_FORCEFULLDOWNLOAD
                GetPassThroughType = ZontalkProfile.PassThruType.ForceFullDownloadToTerminal
            Case ZONTALKCONFIG_PASSTHRUTYPE.ZONTALKCONFIG_PT_UPLOADFILESFROMDEVICE
                GetPassThroughType = ZontalkProfile.PassThruType.UploadFilesFromTerminal
        End Select
    End Function

    ''' <summary>
    ''' TCPIP and SERIAL map to TcpIp and Serial; Case Else turns any other number into TcpIp, the
    ''' same as the preset default.
    ''' </summary>
    Private Function GetCommunicationMode(ByVal mode As ZONTALKCONFIG_COMMSMODE) As ZontalkProfile.CommunicationMode
        GetCommunicationMode = ZontalkProfile.CommunicationMode.TcpIp
        Select Case mode
            Case ZONTALKCONFIG_COMMSMODE.ZONTALKCONFIG_CM_TCPIP
                GetCommunicationMode = ZontalkProfile.CommunicationMode.TcpIp
            Case ZONTALKCONFIG_COMMSMODE.ZONTALKCONFIG_CM_SERIAL
                GetCommunicationMode = ZontalkProfile.CommunicationMode.Serial
            Case Else
                GetCommunicationMode = ZontalkProfile.CommunicationMode.TcpIp
        End Select
    End Function

    ''' <summary>
    ''' Turns parity text into the enum by exact, case-sensitive match against the five uppercase
    ''' names; anything else, such as Even, empty text or Nothing, gives None. Being Shared, it
    ''' needs no configuration instance.
    ''' </summary>
    Public Shared Function ReturnsParity(ByVal m_strClientParity As String) As SerialDeviceParameters.SerialParity
        Select Case m_strClientParity
            Case "EVEN"
                Return SerialDeviceParameters.SerialParity.Even
            Case "ODD"
                Return SerialDeviceParameters.SerialParity.Odd
            Case "MARK"
                Return SerialDeviceParameters.SerialParity.Mark
            Case "SPACE"
                Return SerialDeviceParameters.SerialParity.Space
            Case "NONE"
                Return SerialDeviceParameters.SerialParity.None
            Case Else
                Return SerialDeviceParameters.SerialParity.None
        End Select
    End Function

    ''' <summary>
    ''' Reverse of ReturnsParity, giving the five uppercase names; every branch returns, and
    ''' unlisted values give "NONE", so the String.Empty preset is never the result.
    ''' </summary>
    Public Shared Function ReturnsUIParity(ByVal parity As SerialDeviceParameters.SerialParity) As String
        ReturnsUIParity = String.Empty
        Select Case parity
            Case SerialDeviceParameters.SerialParity.Even
                Return "EVEN"
            Case SerialDeviceParameters.SerialParity.Odd
                Return "ODD"
            Case SerialDeviceParameters.SerialParity.Mark
                Return "MARK"
            Case SerialDeviceParameters.SerialParity.Space
                Return "SPACE"
            Case SerialDeviceParameters.SerialParity.None
                Return "NONE"
            Case Else
                Return "NONE"
        End Select
    End Function

    ''' <summary>
    ''' Updates the upload bitmask. ZONTALKCONFIG_UT_UPLOADALLFILES (1) overwrites the whole mask
    ''' with 1, while ZONTALKCONFIG_UT_LOGFILES (2) and ZONTALKCOFNIG_UT_OFFLINETRANSACTIONFILE (4)
    ''' are ORed in. Starting from 0, adding 2 then 4 gives 6; adding 1 afterwards gives 1; adding 2
    ''' to that gives 3. Any other value leaves the mask alone, so use UploadFileType to clear it.
    ''' </summary>
    Public Sub AddUploadFileType(lFileType As ZONTALKCONFIG_UPLOADFILETYPE)
        Select Case lFileType
            Case ZONTALKCONFIG_UPLOADFILETYPE.ZONTALKCONFIG_UT_UPLOADALLFILES
                m_lUploadFileType = lFileType
            Case ZONTALKCONFIG_UPLOADFILETYPE.ZONTALKCONFIG_UT_LOGFILES
                m_lUploadFileType = m_lUploadFileType Or lFileType
            Case ZONTALKCONFIG_UPLOADFILETYPE.ZONTALKCOFNIG_UT_OFFLINETRANSACTIONFILE
                m_lUploadFileType = m_lUploadFileType Or lFileType
                Exit Select
            Case Else
                Exit Select
        End Select
    End Sub

#End Region

#Region "Properties"


    ''' <summary>
    ''' Text of the last trapped failure; since successful calls do not clear it, check a method's
    ''' return value before reading it.
    ''' </summary>
    Public ReadOnly Property ErrorMessage() As String
        Get
            ErrorMessage = m_strErrorMessage
        End Get
    End Property
    ''' <summary>
    ''' ERRNO_GENERAL_TRAPPEDERROR after any trapped failure, otherwise the value left by the last
    ''' one.
    ''' </summary>
    Public ReadOnly Property ErrorCode() As Integer
        Get
            ErrorCode = m_lErrorCode
        End Get
    End Property

    ''' <summary>
    ''' Plain field accessors from here on; values set through them reach the stored file only when
    ''' SaveConfiguration runs, or a caller's collection when CopyCofiguration runs.
    ''' </summary>
    Public Property WorkingFolder() As String
        Get
            WorkingFolder = m_strWorkingFolder
        End Get
        Set(ByVal Value As String)
            m_strWorkingFolder = Value
        End Set
    End Property
    Public Property PlatformName() As String
        Get
            PlatformName = m_strPlatformName
        End Get
        Set(ByVal Value As String)
            m_strPlatformName = Value
        End Set
    End Property
    ''' <summary>
    ''' Loaded as full only for a stored 0, and saved by numeric cast.
    ''' </summary>
    Public Property DownloadType() As ZONTALKCONFIG_DOWNLOADTYPE
        Get
            DownloadType = m_lDownloadType
        End Get
        Set(ByVal Value As ZONTALKCONFIG_DOWNLOADTYPE)
            m_lDownloadType = Value
        End Set
    End Property
    Public Property ApplicationID() As String
        Get
            ApplicationID = m_strApplicationID
        End Get
        Set(ByVal Value As String)
            m_strApplicationID = Value
        End Set
    End Property
    Public Property TerminalId() As String
        Get
            TerminalId = m_strTerminalID
        End Get
        Set(ByVal Value As String)
            m_strTerminalID = Value
        End Set
    End Property
    Public Property EpromID() As String
        Get
            EpromID = m_strEpromID
        End Get
        Set(ByVal Value As String)
            m_strEpromID = Value
        End Set
    End Property
    Public Property BlockSize() As Integer
        Get
            BlockSize = m_lBlockSize
        End Get
        Set(ByVal Value As Integer)
            m_lBlockSize = Value
        End Set
    End Property
    ''' <summary>
    ''' Saved by numeric cast to ZontalkProfile.Modes, so only 0 to 3 are meaningful.
    ''' </summary>
    Public Property OperatingMode() As ZONTALKCONFIG_OPERATINGMODE
        Get
            OperatingMode = m_lOperatingMode
        End Get
        Set(ByVal Value As ZONTALKCONFIG_OPERATINGMODE)
            m_lOperatingMode = Value
        End Set
    End Property


    ''' <summary>
    ''' Stored in the profile as ConnectionAttempts.
    ''' </summary>
    Public Property ConnectAttempts() As Integer
        Get
            ConnectAttempts = m_lConnectAttempts
        End Get
        Set(ByVal Value As Integer)
            m_lConnectAttempts = Value
        End Set
    End Property
    Public Property ReadPacketAttempts() As Integer
        Get
            ReadPacketAttempts = m_lReadPacketAttempts
        End Get
        Set(ByVal Value As Integer)
            m_lReadPacketAttempts = Value
        End Set
    End Property
    Public Property SendPacketAttempts() As Integer
        Get
            SendPacketAttempts = m_lSendPacketAttempts
        End Get
        Set(ByVal Value As Integer)
            m_lSendPacketAttempts = Value
        End Set
    End Property
    ''' <summary>
    ''' Stored in the profile as SingleCharTimeout.
    ''' </summary>
    Public Property CharTimeout() As Integer
        Get
            CharTimeout = m_lCharTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lCharTimeout = Value
        End Set
    End Property

    Public Property LogFilePath() As String
        Get
            LogFilePath = m_strLogFilePath
        End Get
        Set(ByVal Value As String)
            m_strLogFilePath = Value
        End Set
    End Property

    Public Property LogFileName() As String
        Get
            LogFileName = m_strLogFileName
        End Get
        Set(ByVal Value As String)
            m_strLogFileName = Value
        End Set
    End Property

    Public Property LoggingEnabled() As Boolean
        Get
            LoggingEnabled = m_bLoggingEnabled
        End Get
        Set(ByVal Value As Boolean)
            m_bLoggingEnabled = Value
        End Set
    End Property

    Public Property LogControlPackets() As Boolean
        Get
            LogControlPackets = m_bLogControlPackets
        End Get
        Set(ByVal Value As Boolean)
            m_bLogControlPackets = Value
        End Set
    End Property

    Public Property LogProcessingPackets() As Boolean
        Get
            LogProcessingPackets = m_bLogProcessingPackets
        End Get
        Set(ByVal Value As Boolean)
            m_bLogProcessingPackets = Value
        End Set
    End Property
    Public Property ReadPacketTimeout() As Integer
        Get
            ReadPacketTimeout = m_lReadPacketTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lReadPacketTimeout = Value
        End Set
    End Property

    ''' <summary>
    ''' Copied to and from the profile's PTID unchanged.
    ''' </summary>
    Public Property PTid() As String
        Get
            PTid = m_strPTID
        End Get
        Set(ByVal Value As String)
            m_strPTID = Value
        End Set
    End Property


    ''' <summary>
    ''' Stored in the profile as FolderPerDownloadAttemp.
    ''' </summary>
    Public Property FolderperDownloadAttempt() As Boolean
        Get
            FolderperDownloadAttempt = m_bFolderPerDownloadAttempt
        End Get
        Set(ByVal Value As Boolean)
            m_bFolderPerDownloadAttempt = Value
        End Set
    End Property

    Public Property ScriptFileName() As String
        Get
            ScriptFileName = m_strScriptFileName
        End Get
        Set(ByVal Value As String)
            m_strScriptFileName = Value
        End Set
    End Property


    Public Property ExecuteScriptFile() As Boolean
        Get
            ExecuteScriptFile = m_bExecuteScriptFile
        End Get
        Set(ByVal Value As Boolean)
            m_bExecuteScriptFile = Value
        End Set
    End Property
    Public ReadOnly Property PlatformCount() As Integer
        Get
            PlatformCount = m_lPlatformCount
        End Get
    End Property

    Public Property Memory() As Integer
        Get
            Memory = m_lMemory
        End Get
        Set(ByVal Value As Integer)
            m_lMemory = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored in the profile as DeleteFolderAfterDownloadAttempt.
    ''' </summary>
    Public Property DeleteFolderPerDownloadAttempt() As Boolean
        Get
            DeleteFolderPerDownloadAttempt = m_bDeleteFolderPerDownloadAttempt
        End Get
        Set(ByVal Value As Boolean)
            m_bDeleteFolderPerDownloadAttempt = Value
        End Set
    End Property
    ''' <summary>
    ''' Copied to the profile's ServerIPAddress, which has no number suffix.
    ''' </summary>
    Public Property ServerIPAddress1() As String
        Get
            ServerIPAddress1 = m_strServerIPAddress1
        End Get
        Set(ByVal Value As String)
            m_strServerIPAddress1 = Value
        End Set
    End Property

    Public Property ServerIPAddress2() As String
        Get
            ServerIPAddress2 = m_strServerIPAddress2
        End Get
        Set(ByVal Value As String)
            m_strServerIPAddress2 = Value
        End Set
    End Property

    Public Property ServerIPAddress3() As String
        Get
            ServerIPAddress3 = m_strServerIPAddress3
        End Get
        Set(ByVal Value As String)
            m_strServerIPAddress3 = Value
        End Set
    End Property
    ''' <summary>
    ''' Copied to the profile's ServerPortNo, which has no number suffix.
    ''' </summary>
    Public Property ServerPort1() As Integer
        Get
            ServerPort1 = m_lServerPort1
        End Get
        Set(ByVal Value As Integer)
            m_lServerPort1 = Value
        End Set
    End Property
    Public Property ServerPort2() As Integer
        Get
            ServerPort2 = m_lServerPort2
        End Get
        Set(ByVal Value As Integer)
            m_lServerPort2 = Value
        End Set
    End Property
    Public Property ServerPort3() As Integer
        Get
            ServerPort3 = m_lServerPort3
        End Get
        Set(ByVal Value As Integer)
            m_lServerPort3 = Value
        End Set
    End Property

    ''' <summary>
    ''' Saved as decimal text, so a negative port is stored with its minus sign.
    ''' </summary>
    Public Property ServerComPort() As Short
        Get
            ServerComPort = m_iServerComPort
        End Get
        Set(ByVal Value As Short)
            m_iServerComPort = Value
        End Set
    End Property

    Public Property ServerBaudRate() As Integer
        Get
            ServerBaudRate = m_lServerBaudRate
        End Get
        Set(ByVal Value As Integer)
            m_lServerBaudRate = Value
        End Set
    End Property

    ''' <summary>
    ''' Expect one of the uppercase names; SaveConfiguration stores anything else as None, while
    ''' CopyCofiguration parses it ignoring case.
    ''' </summary>
    Public Property ServerParity() As String
        Get
            ServerParity = m_strServerParity
        End Get
        Set(ByVal Value As String)
            m_strServerParity = Value
        End Set
    End Property

    ''' <summary>
    ''' Only 5 to 8 are recognised by GetDataBits when saving.
    ''' </summary>
    Public Property ServerDatabits() As Short
        Get
            ServerDatabits = m_iServerDatabits
        End Get
        Set(ByVal Value As Short)
            m_iServerDatabits = Value
        End Set
    End Property

    ''' <summary>
    ''' Only 1, 1.5 and 2 are recognised when saving; other values save as One.
    ''' </summary>
    Public Property ServerStopBit() As Double
        Get
            ServerStopBit = m_dServerStopBit
        End Get
        Set(ByVal Value As Double)
            m_dServerStopBit = Value
        End Set
    End Property

    ''' <summary>
    ''' 0 to 2 are recognised when saving; anything else saves as None.
    ''' </summary>
    Public Property ServerFlowControl() As Short
        Get
            ServerFlowControl = m_iServerFlowControl
        End Get
        Set(ByVal Value As Short)
            m_iServerFlowControl = Value
        End Set
    End Property

    Public Property ClientIPAddress1() As String
        Get
            ClientIPAddress1 = m_strClientIPAddress1
        End Get
        Set(ByVal Value As String)
            m_strClientIPAddress1 = Value
        End Set
    End Property

    Public Property ClientIPAddress2() As String
        Get
            ClientIPAddress2 = m_strClientIPAddress2
        End Get
        Set(ByVal Value As String)
            m_strClientIPAddress2 = Value
        End Set
    End Property

    Public Property ClientIPAddress3() As String
        Get
            ClientIPAddress3 = m_strClientIPAddress3
        End Get
        Set(ByVal Value As String)
            m_strClientIPAddress3 = Value
        End Set
    End Property
    ''' <summary>
    ''' Copied to the profile's ClientPortNo, an Integer like the server ports.
    ''' </summary>
    Public Property ClientPort1() As Integer
        Get
            ClientPort1 = m_lClientPort1
        End Get
        Set(ByVal Value As Integer)
            m_lClientPort1 = Value
        End Set
    End Property
    ''' <summary>
    ''' Saved as text and read back with CInt.
    ''' </summary>
    Public Property ClientPort2() As Integer
        Get
            ClientPort2 = m_lClientPort2
        End Get
        Set(ByVal Value As Integer)
            m_lClientPort2 = Value
        End Set
    End Property
    Public Property ClientPort3() As Integer
        Get
            ClientPort3 = m_lClientPort3
        End Get
        Set(ByVal Value As Integer)
            m_lClientPort3 = Value
        End Set
    End Property

    Public Property ClientComPort() As Short
        Get
            ClientComPort = m_iClientComPort
        End Get
        Set(ByVal Value As Short)
            m_iClientComPort = Value
        End Set
    End Property

    Public Property ClientBaudRate() As Integer
        Get
            ClientBaudRate = m_lClientBaudRate
        End Get
        Set(ByVal Value As Integer)
            m_lClientBaudRate = Value
        End Set
    End Property

    ''' <summary>
    ''' Same text rules as ServerParity, except that CopyCofiguration also leaves NONE unparsed.
    ''' </summary>
    Public Property ClientParity() As String
        Get
            ClientParity = m_strClientParity
        End Get
        Set(ByVal Value As String)
            m_strClientParity = Value
        End Set
    End Property

    ''' <summary>
    ''' Only 5 to 8 are recognised when saving.
    ''' </summary>
    Public Property ClientDatabits() As Short
        Get
            ClientDatabits = m_iClientDatabits
        End Get
        Set(ByVal Value As Short)
            m_iClientDatabits = Value
        End Set
    End Property

    ''' <summary>
    ''' Only 1, 1.5 and 2 are recognised when saving; other values save as One.
    ''' </summary>
    Public Property ClientStopBit() As Double
        Get
            ClientStopBit = m_dClientStopBit
        End Get
        Set(ByVal Value As Double)
            m_dClientStopBit = Value
        End Set
    End Property

    ''' <summary>
    ''' 0 to 2 are recognised when saving; anything else saves as None.
    ''' </summary>
    Public Property ClientFlowControl() As Short
        Get
            ClientFlowControl = m_iClientFlowControl
        End Get
        Set(ByVal Value As Short)
            m_iClientFlowControl = Value
        End Set
    End Property

    Public Property ServerBlockedSocket() As Boolean
        Get
            ServerBlockedSocket = m_bServerBlockedSocket
        End Get
        Set(ByVal Value As Boolean)
            m_bServerBlockedSocket = Value
        End Set
    End Property

    Public Property ClientBlockedSocket() As Boolean
        Get
            ClientBlockedSocket = m_bClientBlockedSocket
        End Get
        Set(ByVal Value As Boolean)
            m_bClientBlockedSocket = Value
        End Set
    End Property

    Public Property ServerConnectTimeout() As Integer
        Get
            ServerConnectTimeout = m_lServerConnectTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lServerConnectTimeout = Value
        End Set
    End Property

    Public Property ClientConnectTimeout() As Integer
        Get
            ClientConnectTimeout = m_lClientConnectTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lClientConnectTimeout = Value
        End Set
    End Property

    Public Property ProfileName() As String
        Get
            ProfileName = m_strProfileName
        End Get
        Set(ByVal Value As String)
            m_strProfileName = Value
        End Set
    End Property

    ''' <summary>
    ''' SaveConfiguration converts it through GetCommunicationMode, while CopyCofiguration casts it
    ''' by number.
    ''' </summary>
    Public Property ServerMode() As ZONTALKCONFIG_COMMSMODE
        Get
            ServerMode = m_lServerMode
        End Get
        Set(ByVal value As ZONTALKCONFIG_COMMSMODE)
            m_lServerMode = value
        End Set
    End Property

    ''' <summary>
    ''' Same conversions as ServerMode, applied to the client side.
    ''' </summary>
    Public Property ClientMode() As ZONTALKCONFIG_COMMSMODE
        Get
            ClientMode = m_lClientMode
        End Get
        Set(ByVal value As ZONTALKCONFIG_COMMSMODE)
            m_lClientMode = value
        End Set
    End Property
    Public ReadOnly Property NewProfileId() As Integer
        Get
            NewProfileId = m_lNewProfileId
        End Get
    End Property

    Public Property ConfigTitle() As String
        Get
            Return m_strConfigTitle
        End Get
        Set(value As String)
            m_strConfigTitle = value
        End Set
    End Property
    Public Property ReleaseTitle() As String
        Get
            Return m_strReleaseTitle
        End Get
        Set(value As String)
            m_strReleaseTitle = value
        End Set
    End Property

    Public Property AutoBaud() As Boolean
        Get
            Return m_bAutoBaud
        End Get
        Set(value As Boolean)
            m_bAutoBaud = value
        End Set
    End Property

    Public Property InjectPublicKeyFile() As Boolean
        Get
            Return m_bInjectPublicKeyFile
        End Get
        Set(value As Boolean)
            m_bInjectPublicKeyFile = value
        End Set
    End Property
    ''' <summary>
    ''' Stored in the profile as PublicKeyFile.
    ''' </summary>
    Public Property PublickeyLocation() As String
        Get
            Return m_strPublickeyLocation
        End Get
        Set(value As String)
            m_strPublickeyLocation = value
        End Set
    End Property
    ''' <summary>
    ''' SaveConfiguration maps it through GetPassThroughType; CopyCofiguration casts it by number.
    ''' </summary>
    Public Property PassThruType() As ZONTALKCONFIG_PASSTHRUTYPE
        Get
            Return m_lPassThruType
        End Get
        Set(value As ZONTALKCONFIG_PASSTHRUTYPE)
            m_lPassThruType = value
        End Set
    End Property
    ''' <summary>
    ''' Raw bitmask; setting it replaces every flag at once, so 0 clears what AddUploadFileType has
    ''' built up.
    ''' </summary>
    Public Property UploadFileType() As Integer
        Get
            Return m_lUploadFileType
        End Get
        Set(value As Integer)
            m_lUploadFileType = value
        End Set
    End Property
    Public Property TmsAppListFile() As String
        Get
            Return m_strTmsAppListFile
        End Get
        Set(value As String)
            m_strTmsAppListFile = value
        End Set
    End Property
    ''' <summary>
    ''' Stored in the profile as TmsApplicationFolder.
    ''' </summary>
    Public Property TmsAppFolder() As String
        Get
            Return m_strTmsAppFolder
        End Get
        Set(value As String)
            m_strTmsAppFolder = value
        End Set
    End Property
    Public Property PedDownload() As Boolean
        Get
            Return m_bPedDownload
        End Get
        Set(value As Boolean)
            m_bPedDownload = value
        End Set
    End Property

    ''' <summary>
    ''' Copied unchanged by GetConfiguration, SaveConfiguration and CopyCofiguration.
    ''' </summary>
    Public Property ForceApplicationSwap() As Boolean
        Get
            Return m_bForceApplicationSwap
        End Get
        Set(value As Boolean)
            m_bForceApplicationSwap = value
        End Set
    End Property

#End Region

End Class
