Imports System.Xml.Serialization
Imports Zenvito.Library.Communications

''' <summary>
''' One download profile: an element of ZontalkClient.xml. The server side is the Zontalk service
''' (or the serial device that acts as server), the client side the terminal of the pass-thru modes.
''' Timeouts are held in seconds, as the profile screens show them.
''' </summary>
<Serializable()>
Public Class ZontalkProfile

    ''' <summary>
    ''' The numbers follow TZontalkClientConfig.ZONTALKCONFIG_OPERATINGMODE (0 to 3), with upload
    ''' and TMS enquiry after them. The other members are the names the screens use for the same
    ''' modes.
    ''' </summary>
    Public Enum Modes
        ZontalkServiceClientDownloadFiles = 0
        VerifoneTerminalClientDownloadFiles = 1
        VerifoneToZontalkServicePassThru = 2
        VerifoneToVerifonePassThru = 3
        ZontalkServiceClientUploadFiles = 4
        ZontalkServiceClientTMSEnquiry = 5
        <XmlIgnore()> VerifoneToZontalkServiceClientDownloadFiles = ZontalkServiceClientDownloadFiles
        <XmlIgnore()> ZONTALK_SERVICE_CLIENT_FILE_DOWNLOAD = ZontalkServiceClientDownloadFiles
        <XmlIgnore()> VERIFONE_TERMINAL_CLIENT_FILE_DOWNLOAD = VerifoneTerminalClientDownloadFiles
        <XmlIgnore()> VERIFONE_SERIAL_TO_ZONTALK_SERVICE_PASSTHRU = VerifoneToZontalkServicePassThru
        <XmlIgnore()> VERIFONE_SERIAL_TO_VERIFONE_SERIAL_PASSTHRU = VerifoneToVerifonePassThru
        <XmlIgnore()> ZONTALK_SERVICE_CLIENT_FILE_UPLOAD = ZontalkServiceClientUploadFiles
        <XmlIgnore()> ZONTALK_SERVICE_CLIENT_TMS_ENQUIRY = ZontalkServiceClientTMSEnquiry
        ' ZontalkConfig's names, by what its screens do with them: SoftPay, Kimono, eParakaro
        ' and ECR open the network dialog (the service modes), Z9 the serial one; Kimono offers
        ' uploads from the terminal; the CtlPkt and TableDownload names set the TCP/IP (ASync) or
        ' serial (Sync) links; UploadReceipt shows the components, FullUnattended the upload folder.
        <XmlIgnore()> ReadCtlPktFromServer = ZontalkServiceClientDownloadFiles
        <XmlIgnore()> SoftPay = ZontalkServiceClientDownloadFiles
        <XmlIgnore()> TableDownload = VerifoneTerminalClientDownloadFiles
        <XmlIgnore()> Kimono = VerifoneToZontalkServicePassThru
        <XmlIgnore()> GenCtlPktToServer = VerifoneToZontalkServicePassThru
        <XmlIgnore()> Z9 = VerifoneToVerifonePassThru
        <XmlIgnore()> GenCtlPktToFile = VerifoneToVerifonePassThru
        <XmlIgnore()> UploadReceipt = ZontalkServiceClientTMSEnquiry
        <XmlIgnore()> eParakaro = ZontalkServiceClientUploadFiles
        <XmlIgnore()> FullUnattended = ZontalkServiceClientUploadFiles
        <XmlIgnore()> ECR = ZontalkServiceClientTMSEnquiry
    End Enum

    ''' <summary>
    ''' ASync and Sync are the names ZontalkConfig's Apply gives the TCP/IP and serial links.
    ''' </summary>
    Public Enum CommunicationMode
        TcpIp = 0
        Serial = 1
        <XmlIgnore()> ASync = TcpIp
        <XmlIgnore()> Sync = Serial
    End Enum

    Public Enum DownloadType
        FullDownload = 0
        PartialDownload = 1
    End Enum

    ''' <summary>
    ''' Follows TZontalkClientConfig.ZONTALKCONFIG_PASSTHRUTYPE, with the forced TMS enquiry after
    ''' it. pttNone, pttFTPS and pttEmail are ZontalkConfig's names for the types that send
    ''' nothing up from the terminal.
    ''' </summary>
    Public Enum PassThruType
        DownloadFilesToTerminal = 0
        UploadFilesFromTerminal = 1
        ForceFullDownloadToTerminal = 2
        ForceFullTMSEnquiry = 3
        <XmlIgnore()> pttNone = DownloadFilesToTerminal
        <XmlIgnore()> pttFTPS = ForceFullDownloadToTerminal
        <XmlIgnore()> pttEmail = ForceFullTMSEnquiry
    End Enum

    ''' <summary>
    ''' Sent as its number in component and TMS enquiry requests.
    ''' </summary>
    Public Enum PlatformType
        Unknown = 0
        Verifone = 1
    End Enum

    ''' <summary>
    ''' The profile screen shows 0 as "all files" and any other value as log files only.
    ''' </summary>
    Public Enum UploadFileType
        All = 0
        LogsOnly = 2
    End Enum

    Public Property ProfileSection As String = ""
    Public Property ProfileName As String = ""
    Public Property ZontalkMode As Modes
    Public Property ZontalkDownloadType As DownloadType
    Public Property ZontalkPassThruType As PassThruType
    Public Property ZontalkPlatformType As PlatformType
    Public Property PedDownload As Boolean

    Public Property WorkingFolder As String = ""
    Public Property PlatformName As String = ""
    Public Property ApplicationName As String = ""
    Public Property TerminalId As String = ""
    Public Property PTID As String = ""
    Public Property EpromId As String = ""
    Public Property BlockSize As Integer
    Public Property MemorySize As Integer
    Public Property ConfigTitle As String = ""
    Public Property ReleaseTitle As String = ""
    Public Property SerialNumber As String = ""
    Public Property CountryCode As String = ""
    Public Property CurrencyCode As String = ""
    Public Property LocaleId As String = ""

    Public Property FolderPerDownloadAttemp As Boolean
    Public Property DeleteFolderAfterDownloadAttempt As Boolean
    Public Property ExecuteScriptFile As Boolean
    Public Property ScriptFileName As String = ""
    Public Property TmsAppListFile As String = ""
    Public Property TmsApplicationFolder As String = ""
    Public Property InjectPublicKeyFile As Boolean
    Public Property PublicKeyFile As String = ""
    Public Property ForceApplicationSwap As Boolean
    Public Property UploadFileTypes As Integer
    Public Property UploadFolder As String = ""
    Public Property UploadFileName As String = ""
    Public Property ComponentsFolder As String = ""
    Public Property ComponentFileName As String = ""
    Public Property IncludeTools As Boolean

    Public Property LogFilePath As String = ""
    Public Property LogFileName As String = ""
    Public Property LoggingEnabled As Boolean
    Public Property LogControlPackets As Boolean
    Public Property LogProcessingPackets As Boolean

    Public Property ServerCommunicationsMode As CommunicationMode
    Public Property ServerIPAddress As String = ""
    Public Property ServerIPAddress2 As String = ""
    Public Property ServerIPAddress3 As String = ""
    Public Property ServerPortNo As Integer
    Public Property ServerPortNo2 As Integer
    Public Property ServerPortNo3 As Integer
    Public Property ServerBlockedSocket As Boolean
    Public Property ServerConnectTimeout As Integer
    Public Property ServerComPort As String = ""
    Public Property ServerBaudRate As Integer
    Public Property ServerParity As SerialDeviceParameters.SerialParity = SerialDeviceParameters.SerialParity.None
    Public Property ServerDatabits As SerialDeviceParameters.SerialDataBits = SerialDeviceParameters.SerialDataBits.DataBits8
    Public Property ServerStopbit As SerialDeviceParameters.SerialStopBit = SerialDeviceParameters.SerialStopBit.StopBit1
    Public Property ServerFlowControl As SerialDeviceParameters.SerialFlowControl = SerialDeviceParameters.SerialFlowControl.None

    Public Property ClientCommunicationsMode As CommunicationMode
    Public Property ClientIPAddress As String = ""
    Public Property ClientIPAddress2 As String = ""
    Public Property ClientIPAddress3 As String = ""
    Public Property ClientPortNo As Integer
    Public Property ClientPortNo2 As String = "0"
    Public Property ClientPortNo3 As String = "0"
    Public Property ClientBlockedSocket As Boolean
    Public Property ClientConnectTimeout As Integer
    Public Property ClientComPort As String = ""
    Public Property ClientBaudRate As Integer
    Public Property ClientParity As SerialDeviceParameters.SerialParity = SerialDeviceParameters.SerialParity.None
    Public Property ClientDatabits As SerialDeviceParameters.SerialDataBits = SerialDeviceParameters.SerialDataBits.DataBits8
    Public Property ClientStopbit As SerialDeviceParameters.SerialStopBit = SerialDeviceParameters.SerialStopBit.StopBit1
    Public Property ClientFlowControl As SerialDeviceParameters.SerialFlowControl = SerialDeviceParameters.SerialFlowControl.None
    Public Property Autobaud As Boolean

    Public Property ReadPacketAttempts As Integer
    Public Property SendPacketAttempts As Integer
    Public Property SingleCharTimeout As Integer
    Public Property ConnectionAttempts As Integer
    Public Property ReadPacketTimeout As Integer

    ''' <summary>
    ''' Copies the timeouts (seconds to milliseconds) and attempt counts that are set; a 0 keeps the
    ''' protocol's default.
    ''' </summary>
    Public Sub SetZontalkProtocolParameters(parameters As ZontalkProtocolParameters)
        If ReadPacketTimeout > 0 Then parameters.ReadPacketTimeout = ReadPacketTimeout * 1000
        If SingleCharTimeout > 0 Then parameters.AckTimeout = SingleCharTimeout * 1000
        If ReadPacketAttempts > 0 Then parameters.MaximumNakCount = ReadPacketAttempts
        If SendPacketAttempts > 0 Then parameters.SendAttempts = SendPacketAttempts
    End Sub

    ''' <summary>
    ''' The first address and port of the server side (the Zontalk service) or of the client side.
    ''' </summary>
    Public Function GetSocketDeviceParametersObjcet(isServer As Boolean) As SocketDeviceParameters
        Dim parameters As New SocketDeviceParameters
        Dim connectTimeout As Integer
        If isServer Then
            parameters.RemoteIpAddress = ServerIPAddress
            parameters.RemotePortNumber = ServerPortNo
            parameters.BlockedSocket = ServerBlockedSocket
            connectTimeout = ServerConnectTimeout
        Else
            parameters.RemoteIpAddress = ClientIPAddress
            parameters.RemotePortNumber = ClientPortNo
            parameters.BlockedSocket = ClientBlockedSocket
            connectTimeout = ClientConnectTimeout
        End If
        If connectTimeout > 0 Then parameters.ConnectTimeout = connectTimeout * 1000
        If ConnectionAttempts > 0 Then parameters.ConnectionAttempts = ConnectionAttempts
        Return parameters
    End Function

    ''' <summary>
    ''' The serial settings of the server side or of the client side (the terminal).
    ''' </summary>
    Public Function GetSerialDeviceParametersObjcet(isServer As Boolean) As SerialDeviceParameters
        Dim parameters As New SerialDeviceParameters
        If isServer Then
            parameters.ComPort = ServerComPort
            parameters.BaudRate = ServerBaudRate
            parameters.Parity = ServerParity
            parameters.Databits = ServerDatabits
            parameters.Stopbit = ServerStopbit
            parameters.FlowControl = ServerFlowControl
        Else
            parameters.ComPort = ClientComPort
            parameters.BaudRate = ClientBaudRate
            parameters.Parity = ClientParity
            parameters.Databits = ClientDatabits
            parameters.Stopbit = ClientStopbit
            parameters.FlowControl = ClientFlowControl
        End If
        If ConnectionAttempts > 0 Then parameters.ConnectionAttempts = ConnectionAttempts
        Return parameters
    End Function

End Class
