Imports Zenvito.Library.Common


''' <summary>
''' Error numbers and message texts used by the comms, Zontalk and TMS code. Each ERRNO constant
''' usually sits next to the ERRMSG text that describes it, so a caller can log the pair together.
''' Every number is an offset added to the general trapped-error code, so changing ERRNO_BASE moves
''' all of them at once.
''' </summary>
Public Module CommsErrors
    ''' <summary>
    ''' All codes in the module derive from this value, so they start at 1000000. For example, the
    ''' socket read failure is 1000000 + 6 = 1000006.
    ''' </summary>
    Private Const ERRNO_BASE As Integer = 1000000


    'General
    Public Const ERRNO_GENERAL_TRAPPEDERROR As Integer = ERRNO_BASE '1000000

    'Socket error codes
    Public Const ERRNO_SOCKET_STARTUPWSA As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 1  '1000001
    Public Const ERRMSG_SOCKET_STARTUPWSA As String = "Windows sockets failed to start (WSAStartUp() Failed)"
    ''' <summary>
    ''' From here on the codes are typed Decimal, although they are computed from an Integer
    ''' constant. The Integer sum is converted when compiling, and comparing one of these codes with
    ''' an Integer widens the Integer to Decimal.
    ''' </summary>
    Public Const ERRNO_SOCKET_CREATESOCKET As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 2  '1000002
    Public Const ERRMSG_SOCKET_CREATESOCKET As String = "Failed to create socket"
    Public Const ERRNO_SOCKET_RESOLVE2REMOTEPORT As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 3  '1000003
    Public Const ERRMSG_SOCKET_RESOLVE2REMOTEPORT As String = "Failed to resolve to remote port number"
    Public Const ERRNO_SOCKET_TIMEOUTCONNECT As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 4  '1000004
    Public Const ERRMSG_SOCKET_TIMEOUTCONNECT As String = "Timed out waiting for connection to remote machine"
    Public Const ERRNO_SOCKET_CLOSESOCKET As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 5  '1000005
    Public Const ERRMSG_SOCKET_CLOSESOCKET As String = "Failed closing socket"
    Public Const ERRNO_SOCKET_READ As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 6  '1000006
    Public Const ERRMSG_SOCKET_READ As String = "Failed reading from socket"
    Public Const ERRNO_SOCKET_SENDDATA As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 7  '1000007
    Public Const ERRMSG_SOCKET_SENDDATA As String = "Failed sending data to socket"
    Public Const ERRNO_SOCKET_READNUMBYTES As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 8  '1000008
    Public Const ERRMSG_SOCKET_READNUMBYTES As String = "Failed reading n bytes from socket"
    Public Const ERRNO_SOCKET_RESOLVEHOSTNAME As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 9  '1000009
    Public Const ERRMSG_SOCKET_RESOLVEHOSTNAME As String = "Unable to resolve host name"
    ''' <summary>
    ''' Offset 10 gives 1000010. ERRNO_PRCONFIG_CONNECTIONATTEMPTS below also evaluates to 1000010,
    ''' so code that switches on the number alone treats the two as one case.
    ''' </summary>
    Public Const ERRNO_SOCKET_READONEBYTE As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 10 '1000010
    Public Const ERRMSG_SOCKET_READONEBYTE As String = "Failed reading 1 byte from socket"

    'Comms Profile Config
    Public Const ERRNO_PRCONFIG_CONNECTIONATTEMPTS As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 10 '1000010
    ''' <summary>
    ''' The code paired with this text is 1000010, the same value as ERRNO_SOCKET_READONEBYTE.
    ''' Telling them apart needs the message text or the calling context.
    ''' </summary>
    Public Const ERRMSG_PRCONFIG_CONNECTIONATTEMPTS As String = "Connection Attempts configuration value is invalid"

    ' '' Serial Comms Errors
    Public Const ERRNO_ISOCOMMS_READTIMEOUT As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 11 '1000011
    ''' <summary>
    ''' The ISO packet read errors continue the sequence at 1000011 and 1000012.
    ''' </summary>
    Public Const ERRMSG_ISOCOMMS_READTIMEOUT As String = "Timed out reading ISO packet"
    Public Const ERRNO_ISOCOMMS_NOENQ As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 12 '1000012
    ''' <summary>
    ''' ENQ is the ASCII enquiry control character.
    ''' </summary>
    Public Const ERRMSG_ISOCOMMS_NOENQ As String = "Failed reading ENQ character"

    'Serial data link errors
    Public Const ERRNO_PRSCOMMS_CLOSEPORT As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 13 '1000013
    Public Const ERRNO_PRSCOMMS_WRITEPACKET As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 14 '1000014
    Public Const ERRMSG_PRSCOMMS_WRITEPACKET As String = "Failed writing packet to com port"
    Public Const ERRNO_PRSCOMMS_READDATA As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 15 '1000015
    Public Const ERRNO_PRSCOMMS_WRITEDATA As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 16 '1000016
    Public Const ERRNO_PRSCOMMS_READPACKET As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 17 '1000017
    Public Const ERRMSG_PRSCOMMS_READPACKET As String = "Failed reading packet from com port"
    Public Const ERRNO_PRSCOMMS_OPENPORT As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 18 '1000018
    Public Const ERRMSG_PRSCOMMS_OPENPORT As String = "Error opening port"
    Public Const ERRNO_PRSCOMMS_SETPORT As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 19 '1000019
    Public Const ERRMSG_PRSCOMMS_SETPORT As String = "Error initialising port"
    Public Const ERRNO_PRSCOMMS_PROTOCOLFAILED As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 20 '1000020
    Public Const ERRMSG_PRSCOMMS_PROTOCOLFAILED As String = "Serial protocol failure"
    Public Const ERRNO_PRSCOMMS_INVALIDPACKET As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 21 '1000021
    Public Const ERRMSG_PRSCOMMS_INVALIDPACKET As String = "Invalid packet structure received"

    'Zontalk packet errors
    Public Const ERRNO_ZONPKT_UNKNOWNPKT As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 22 '1000022
    ''' <summary>
    ''' Zontalk packet parsing errors use 1000022 for an unrecognised type and 1000023 for a bad
    ''' length.
    ''' </summary>
    Public Const ERRMSG_ZONPKT_UNKNOWNPKT As String = "Unknown zontalk packet type"
    Public Const ERRNO_ZONPKT_INVALIDPACKETLEN As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 23 '1000023
    Public Const ERRMSG_ZONPKT_INVALIDPACKETLEN As String = "Invalid zontalk pakcet length"

    'Zontalk protocol errors
    Public Const ERRNO_ZONPROT_OPENCONFIGSYS As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 24 '1000024
    ''' <summary>
    ''' Codes 1000024 to 1000033 cover config-system-file and folder/file operations, the overall
    ''' download and upload outcome, user cancellation and refused uploads.
    ''' </summary>
    Public Const ERRMSG_ZONPROT_OPENCONFIGSYS As String = "Failed opening config system file"
    Public Const ERRNO_ZONPROT_WRITECONFIGSYS As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 25 '1000025
    Public Const ERRMSG_ZONPROT_WRITECONFIGSYS As String = "Failed writing to config system file"
    Public Const ERRNO_ZONPROT_CREATEFOLDER As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 26 '1000026
    Public Const ERRMSG_ZONPROT_CREATEFOLDER As String = "Failed creating folder"
    Public Const ERRNO_ZONPROT_OPENFILE As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 27 '1000027
    Public Const ERRMSG_ZONPROT_OPENFILE As String = "Failed opening file"
    Public Const ERRNO_ZONPROT_WRITEFILE As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 28 '1000028
    Public Const ERRMSG_ZONPROT_WRITEFILE As String = "Failed writing to file."
    Public Const ERRNO_ZONPROT_DELETEFOLDER As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 29 '1000029
    Public Const ERRMSG_ZONPROT_DELETEFOLDER As String = "Failed deleting folder."
    Public Const ERRNO_ZONPKT_DOWNLOADFAIL As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 30 '1000030
    Public Const ERRMSG_ZONPKT_DOWNLOADFAIL As String = "Zontalk download failed."
    Public Const ERRNO_ZONPROT_USERCANCEL As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 31 '1000031
    ''' <summary>
    ''' The value is 1000031, which ERRNO_TMS_FAILEDOPENLISTFILE below also evaluates to.
    ''' </summary>
    Public Const ERRMSG_ZONPROT_USERCANCEL As String = "Communications aborted by user"
    Public Const ERRNO_UPLOAD_NOTAUTHORISED As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 32 '1000032
    ''' <summary>
    ''' The value is 1000032, which ERRNO_TMS_NOFILESFOUND below also evaluates to.
    ''' </summary>
    Public Const ERRMSG_UPLOAD_NOTAUTHORISED As String = "SmartManager does not authorise upload of files"
    Public Const ERRNO_ZONPKT_UPLOADFAIL As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 33 '1000033
    Public Const ERRMSG_ZONPKT_UPLOADFAIL As String = "Zontalk upload failed."

    'TMS specific errors
    Public Const ERRNO_TMS_FAILEDOPENLISTFILE As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 31 '1000031
    ''' <summary>
    ''' The TMS codes reuse offsets 31 and 32. As a result, the list-file failure and the no-files
    ''' case share numbers with user cancel and the upload-authorisation error. Of the three TMS
    ''' codes, only the TMS-file open failure at 1000034 has a number of its own.
    ''' </summary>
    Public Const ERRMSG_TMS_FAILEDOPENLISTFILE As String = "Failed opening TMS application list file"
    Public Const ERRNO_TMS_NOFILESFOUND As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 32 '1000032
    Public Const ERRMSG_TMS_NOFILESFOUND As String = "No files found from list file"
    Public Const ERRNO_TMS_FAILEDOPENTMSFILE As Decimal = ERRNO_GENERAL_TRAPPEDERROR + 34 '1000034
    Public Const ERRMSG_TMS_FAILEDOPENTMSFILE As String = "Failed opening TMS file for download"

End Module
