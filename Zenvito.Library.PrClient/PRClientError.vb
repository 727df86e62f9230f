Option Explicit On
Option Strict On

''' <summary>
''' Pairs of error numbers (ERRNO_) and user-facing texts (ERRMSG_) shared across the client. The
''' module is Friend, so it is visible only inside this assembly. A number and its text are paired
''' only by name; nothing in the module links them. Numbers come from two schemes: ERRNO_BASE
''' (30000) plus an offset, and fixed values below 30000. Their declared types vary between Short,
''' Integer and Long, as noted below.
''' </summary>
Friend Module PRClientError
''' <summary>
''' 99999 is above Short's 32767 limit, which is why this constant is Integer. It is not derived
''' from ERRNO_BASE and lies above every ERRNO_BASE + n value here.
''' </summary>
Public Const ERRNO_PAYROUTERGENERAL As Integer = 99999
''' <summary>
''' These fixed Short values lie below ERRNO_BASE (30000) and are not derived from it. Moving the
''' base leaves them unchanged, and a range test from ERRNO_BASE upward never matches them.
''' </summary>
Public Const ERRNO_PRSWIPEATTILL As Short = 12100
''' <summary>
''' Like 12100 above, 16800 is a Short literal well inside Short's range of up to 32767. It widens
''' to Integer or Long without a cast under Option Strict On. No ERRMSG_PRCARDMUSTBECHIPPED is
''' declared in this module, so pairing by name finds no text for it here.
''' </summary>
Public Const ERRNO_PRCARDMUSTBECHIPPED As Short = 16800
''' <summary>
''' At 25600 this is the largest of the fixed values, and it is still below ERRNO_BASE. It can
''' therefore never equal an ERRNO_BASE + n number, since the smallest of those is 30000 + 0. This
''' module declares no ERRMSG_FALLFORWARD text to go with it.
''' </summary>
Public Const ERRNO_FALLFORWARD As Short = 25600

''' <summary>
''' This is the base for every number written as ERRNO_BASE + n. For example,
''' ERRNO_SOCKET_RESOLVEHOSTNAME is 30000 + 74 = 30074. Because the base is Short, it can never
''' exceed 32767. ERRNO_GENERAL_TRAPPEDERROR is also Short and needs 30000 + 0 to fit, so raising
''' the base past 32767 stops compilation at these two lines first.
''' </summary>
Public Const ERRNO_BASE As Short = 30000
''' <summary>
''' Short plus an Integer literal gives an Integer. Option Strict On still lets it be stored in a
''' Short only because it is a constant whose value, 30000, fits within 32767.
''' </summary>
Public Const ERRNO_GENERAL_TRAPPEDERROR As Short = ERRNO_BASE + 0
''' <summary>
''' ERRNO_BASE is Short but the literal 1 is Integer, so the sum is an Integer constant, 30001. That
''' is why most offset-based numbers below are Integer even though the base is Short.
''' </summary>
Public Const ERRNO_GENERAL_TERMINATE As Integer = ERRNO_BASE + 1
''' <summary>
''' This is 30002. The GENERAL numbers run in sequence from +1 to +7, but their texts below are
''' listed in a different order. Match a number to its text by the shared suffix, such as
''' GOTUNEXPECTEDPKT, not by position. ERRNO_GENERAL_TRAPPEDERROR (30000) has no ERRMSG_ partner in
''' this module.
''' </summary>
Public Const ERRNO_GENERAL_GOTUNEXPECTEDPKT As Integer = ERRNO_BASE + 2
''' <summary>
''' This is 30003. Its text tells the user to start the client, while the code for +4 (30004) is for
''' a creation attempt that failed. The two numbers separate "not yet created" from "creation went
''' wrong", and only the number tells a caller which case it has.
''' </summary>
Public Const ERRNO_GENERAL_COMMSOBJNOTCREATED As Integer = ERRNO_BASE + 3
Public Const ERRNO_GENERAL_CREATECOMMSOBJFAILED As Integer = ERRNO_BASE + 4
Public Const ERRNO_GENERAL_DESTROYCOMMSOBJFAILED As Integer = ERRNO_BASE + 5
''' <summary>
''' 30006 and 30007 are opposite states. CLIENTNOTLOGGEDIN reports that a login is needed, and
''' CLIENTCURRENTLYLOGGEDIN reports that one is already in place. The password group further down
''' has its own logged-in code, 30043, with a text naming the password change it blocks.
''' </summary>
Public Const ERRNO_GENERAL_CLIENTNOTLOGGEDIN As Integer = ERRNO_BASE + 6
Public Const ERRNO_GENERAL_CLIENTCURRENTLYLOGGEDIN As Integer = ERRNO_BASE + 7
Public Const ERRMSG_GENERAL_COMMSOBJNOTCREATED As String = "Communications object not created. Must start client"
Public Const ERRMSG_GENERAL_CREATECOMMSOBJFAILED As String = "Failed creating communications object"
Public Const ERRMSG_GENERAL_DESTROYCOMMSOBJFAILED As String = "Failed destroying communications object"
Public Const ERRMSG_GENERAL_CLIENTNOTLOGGEDIN As String = "Client not currently logged into PayRouter"
''' <summary>
''' The text for ERRNO_GENERAL_TERMINATE (30001) reports that the connection was closed, not that a
''' step failed. The numbers are declared in offset order, but here the terminate text sits fifth
''' among the texts.
''' </summary>
Public Const ERRMSG_GENERAL_TERMINATE As String = "Connection to PayRouter closed"
Public Const ERRMSG_GENERAL_GOTUNEXPECTEDPKT As String = "Got unexpected packet from PayRouter"
Public Const ERRMSG_GENERAL_CLIENTCURRENTLYLOGGEDIN As String = "Client is currently logged into PayRouter"

''' <summary>
''' The socket codes continue the GENERAL sequence at +8. ERRNO_SOCKET_STARTUPWSA is 30000 + 8 =
''' 30008, and ERRNO_SOCKET_READNUMBYTES is 30015, so offsets +1 to +15 run unbroken across the two
''' groups.
''' </summary>
Public Const ERRNO_SOCKET_STARTUPWSA As Integer = ERRNO_BASE + 8
Public Const ERRNO_SOCKET_CREATESOCKET As Integer = ERRNO_BASE + 9
Public Const ERRNO_SOCKET_RESOLVE2REMOTEPORT As Integer = ERRNO_BASE + 10
''' <summary>
''' This is 30011, a timeout while connecting. A timeout while waiting for a reply has its own
''' number, ERRNO_PRCOMMS_READTIMEOUT (30056), and each text names which wait ran out.
''' </summary>
Public Const ERRNO_SOCKET_TIMEOUTCONNECT As Integer = ERRNO_BASE + 11
Public Const ERRNO_SOCKET_CLOSESOCKET As Integer = ERRNO_BASE + 12
Public Const ERRNO_SOCKET_READ As Integer = ERRNO_BASE + 13
Public Const ERRNO_SOCKET_SENDDATA As Integer = ERRNO_BASE + 14
Public Const ERRNO_SOCKET_READNUMBYTES As Integer = ERRNO_BASE + 15
''' <summary>
''' Offsets are not in declaration order: +74 sits among +8 to +15. The last line of a block
''' therefore does not show the highest offset already used, so check the whole module before
''' picking a new one.
''' </summary>
Public Const ERRNO_SOCKET_RESOLVEHOSTNAME As Integer = ERRNO_BASE + 74
''' <summary>
''' The text names the Windows sockets start-up call, WSAStartup, which must succeed before any
''' socket can be created.
''' </summary>
Public Const ERRMSG_SOCKET_STARTUPWSA As String = "Windows sockets failed to start (WSAStartUp() Failed)"
Public Const ERRMSG_SOCKET_CREATESOCKET As String = "Failed to create socket"
Public Const ERRMSG_SOCKET_RESOLVE2REMOTEPORT As String = "Failed to resolve to remote port number"
Public Const ERRMSG_SOCKET_TIMEOUTCONNECT As String = "Timed out waiting for connection to remote machine"
Public Const ERRMSG_SOCKET_CLOSESOCKET As String = "Failed closing socket"
Public Const ERRMSG_SOCKET_READ As String = "Failed reading from socket"
Public Const ERRMSG_SOCKET_SENDDATA As String = "Failed sending data to socket"
''' <summary>
''' The "n" in this text is a literal letter and is not replaced by a byte count. It is the only
''' text that separates ERRNO_SOCKET_READNUMBYTES (30015) from the plain read failure,
''' ERRNO_SOCKET_READ (30013).
''' </summary>
Public Const ERRMSG_SOCKET_READNUMBYTES As String = "Failed reading n bytes from socket"
Public Const ERRMSG_SOCKET_RESOLVEHOSTNAME As String = "Unable to resolve host name"

''' <summary>
''' The header packet codes take +16 to +18 (30016 to 30018), straight after the last socket code at
''' +15. Of those, BUILDPACKET is for building the packet and BREAKOUTHDR and INVALINOFIELDS are for
''' taking a received one apart.
''' </summary>
Public Const ERRNO_PRHEADERPKT_BUILDPACKET As Integer = ERRNO_BASE + 16
''' <summary>
''' The number and its text both spell INVALINOFIELDS. Swapping ERRNO_ for ERRMSG_ therefore still
''' finds the text, even though other groups spell the suffix INVALIDNOFIELDS.
''' </summary>
Public Const ERRNO_PRHEADERPKT_INVALINOFIELDS As Integer = ERRNO_BASE + 17
Public Const ERRNO_PRHEADERPKT_BREAKOUTHDR As Integer = ERRNO_BASE + 18
''' <summary>
''' The texts in this group start with BREAKOUTHDR, while the numbers start with BUILDPACKET.
''' Declaration order has no meaning here, and only the suffix links each pair.
''' </summary>
Public Const ERRMSG_PRHEADERPKT_BREAKOUTHDR As String = "Error breaking out PayRouter header packet"
Public Const ERRMSG_PRHEADERPKT_BUILDPACKET As String = "Error building Payrouter header packet"
Public Const ERRMSG_PRHEADERPKT_INVALINOFIELDS As String = "Invalid number of field in PayRouter header packet"

''' <summary>
''' The batch codes take +19 to +24 (30019 to 30024) and cover two packet kinds, batch and batch
''' enquiry. Each kind has a build code, a break-out code and a field count code, and the two kinds'
''' codes are interleaved rather than grouped.
''' </summary>
Public Const ERRNO_PRBATCH_BUILDBATCHPAYLOAD As Integer = ERRNO_BASE + 19
Public Const ERRNO_PRBATCH_BUILDBATCHENQPAYLOAD As Integer = ERRNO_BASE + 20
Public Const ERRNO_PRBATCH_BREAKOUTBATCHPAYLOAD As Integer = ERRNO_BASE + 21
''' <summary>
''' This is 30022 and its enquiry counterpart is 30024. The two texts differ only in the word
''' "Enquiry", so a log line is told apart by its number or that one word.
''' </summary>
Public Const ERRNO_PRBATCH_BATCHINVALIDNOFIELDS As Integer = ERRNO_BASE + 22
Public Const ERRNO_PRBATCH_BREAKOUTBATCHENQPAYLOAD As Integer = ERRNO_BASE + 23
Public Const ERRNO_PRBATCH_BATCHENQINVALIDNOFIELDS As Integer = ERRNO_BASE + 24
Public Const ERRMSG_PRBATCH_BUILDBATCHPAYLOAD As String = "Error building PayRouter Batch Payload Packet"
Public Const ERRMSG_PRBATCH_BUILDBATCHENQPAYLOAD As String = "Error building PayRouter Batch Enquiry Payload Packet"
Public Const ERRMSG_PRBATCH_BREAKOUTBATCHPAYLOAD As String = "Error breaking out PayRouter Batch Payload Packet"
Public Const ERRMSG_PRBATCH_BATCHINVALIDNOFIELDS As String = "Invalid number of fields in PayRouter Batch Payload Packet"
Public Const ERRMSG_PRBATCH_BREAKOUTBATCHENQPAYLOAD As String = "Error breaking out PayRouter Batch Enquiry Payload Packet"
Public Const ERRMSG_PRBATCH_BATCHENQINVALIDNOFIELDS As String = "Invalid number of fields in PayRouter Batch Enquiry Payload Packet"

''' <summary>
''' The card enquiry codes are +25 to +27 (30025 to 30027). This group names its break-out step
''' BREAKPAYLOAD, while other groups use BREAKOUTPAYLOAD, BREAKOUTPACKET or BREAKOUTDATA. A search
''' for one verb finds only some of the break-out codes.
''' </summary>
Public Const ERRNO_PRCARDENQUIRY_BUILDPAYLOAD As Integer = ERRNO_BASE + 25
Public Const ERRNO_PRCARDENQUIRY_BREAKPAYLOAD As Integer = ERRNO_BASE + 26
Public Const ERRNO_PRCARDENQUIRY_INVALIDNOFIELDS As Integer = ERRNO_BASE + 27
Public Const ERRMSG_PRCARDENQUIRY_BUILDPAYLOAD As String = "Error building card enquiry payload packet"
Public Const ERRMSG_PRCARDENQUIRY_BREAKPAYLOAD As String = "Error breaking out card enquiry response payload packet"
Public Const ERRMSG_PRCARDENQUIRY_INVALIDNOFIELDS As String = "Invalid number of fields in card enquiry response payload packet"

''' <summary>
''' The codes here are +28 to +30 (30028 to 30030). The suffix TOOFEWFIELDS is paired with a text
''' that says "Invalid number of fields", so the name alone does not tell whether a count above the
''' limit is covered.
''' </summary>
Public Const ERRNO_PRDCCENQUIRY_BUILDPAYLOAD As Integer = ERRNO_BASE + 28
Public Const ERRNO_PRDCCENQUIRY_BREAKOUTPAYLOAD As Integer = ERRNO_BASE + 29
Public Const ERRNO_PRDCCENQUIRY_TOOFEWFIELDS As Integer = ERRNO_BASE + 30
Public Const ERRMSG_PRDCCENQUIRY_BUILDPAYLOAD As String = "Error build PayRouter Dcc Enquiry Payload Packet"
Public Const ERRMSG_PRDCCENQUIRY_BREAKOUTPAYLOAD As String = "Error breaking out PayRouter Dcc Enquiry Payload Packet"
Public Const ERRMSG_PRDCCENQUIRY_TOOFEWFIELDS As String = "Invalid number of fields in PayRouter Dcc Enquiry Payload Packet"

''' <summary>
''' The fetch file codes are +31 to +33 (30031 to 30033). In this group the field count code (+32)
''' comes before the break-out code (+33), the reverse of the card enquiry group, so offsets do not
''' follow a fixed step order across groups.
''' </summary>
Public Const ERRNO_PRFETCHFILE_BUILDPAYLOAD As Integer = ERRNO_BASE + 31
Public Const ERRNO_PRFETCHFILE_TOOFEWFIELDS As Integer = ERRNO_BASE + 32
Public Const ERRNO_PRFETCHFILE_BREAKOUTPAYLOAD As Integer = ERRNO_BASE + 33
Public Const ERRMSG_PRFETCHFILE_BUILDPAYLOAD As String = "Error building PayRouter Fetch File Payload Packet"
Public Const ERRMSG_PRFETCHFILE_TOOFEWFIELDS As String = "Invalid number of fields in PayRouter Fetch File Payload Packet"
Public Const ERRMSG_PRFETCHFILE_BREAKOUTPAYLOAD As String = "Error breaking out PayRouter Fetch File Payload Packet"

''' <summary>
''' The gratuity payload codes are +34 to +36 (30034 to 30036). A separate number much further down,
''' ERRNO_GRATUITY_REQUEST_ERROR, is for calling the gratuity request on the ped, not for a payload
''' packet.
''' </summary>
Public Const ERRNO_PRGRATUITY_BUILDPAYLOAD As Integer = ERRNO_BASE + 34
Public Const ERRNO_PRGRATUITY_BREAKOUTPAYLOAD As Integer = ERRNO_BASE + 35
Public Const ERRNO_PRGRATUITY_TOOFEWFIELDS As Integer = ERRNO_BASE + 36
Public Const ERRMSG_PRGRATUITY_BUILDPAYLOAD As String = "Error building PayRouter Gratuity Payload Packet"
Public Const ERRMSG_PRGRATUITY_BREAKOUTPAYLOAD As String = "Error breaking out PayRouter Gratuity Payload Packet"
Public Const ERRMSG_PRGRATUITY_TOOFEWFIELDS As String = "Invalid number of fields in PayRouter Gratuity Payload Packet"

''' <summary>
''' The login codes are +37 to +41 (30037 to 30041). ERRNO_PRLOGIN_PASSWORDHASH has no ERRMSG_
''' partner here, and the PRLOGIN prefix appears again at +173 for the training mode code.
''' </summary>
Public Const ERRNO_PRLOGIN_PASSWORDHASH As Integer = ERRNO_BASE + 37
Public Const ERRNO_PRLOGIN_BREAKOUTPACKET As Integer = ERRNO_BASE + 38
Public Const ERRNO_PRLOGIN_INVALIDNOFIELDS As Integer = ERRNO_BASE + 39
''' <summary>
''' This is 30040. Its text describes a response code value the client does not recognise inside an
''' otherwise broken-out login response. Failing to split the packet or count its fields gives 30038
''' or 30039 instead.
''' </summary>
Public Const ERRNO_PRLOGIN_UNKNOWNLOGINRESPCODE As Integer = ERRNO_BASE + 40
Public Const ERRNO_PRLOGIN_GETGMTDATETIME As Integer = ERRNO_BASE + 41
Public Const ERRMSG_PRLOGIN_BREAKOUTPACKET As String = "Error breaking out login response payload packet"
Public Const ERRMSG_PRLOGIN_INVALIDNOFIELDS As String = "Invalid number of fields in login response payload packet"
Public Const ERRMSG_PRLOGIN_UNKNOWNLOGINRESPCODE As String = "Unknown login response code value in login response payload packet"
Public Const ERRMSG_PRLOGIN_GETGMTDATETIME As String = "Error getting GMT date and time"

''' <summary>
''' The password codes are +42 and +43 (30042 and 30043). ERRNO_PRPASSWORD_CURRENTLYLOGGEDIN is a
''' separate number from ERRNO_GENERAL_CLIENTCURRENTLYLOGGEDIN (30007). Its text explains that the
''' password cannot change while logged in, so a caller can tell the two states apart.
''' </summary>
Public Const ERRNO_PRPASSWORD_UNKNOWNPASSRESPCODE As Integer = ERRNO_BASE + 42
Public Const ERRNO_PRPASSWORD_CURRENTLYLOGGEDIN As Integer = ERRNO_BASE + 43
Public Const ERRMSG_PRPASSWORD_UNKNOWNPASSRESPCODE As String = "Unknown Password response code value in password response payload packet"
Public Const ERRMSG_PRPASSWORD_CURRENTLYLOGGEDIN As String = "Cannot change password as client is currently logged into PayRouter"

''' <summary>
''' The nine report codes run from +44 to +52 (30044 to 30052). The first three are for building,
''' and the next four break out and count fields for two payload kinds: report and report
''' information. The last two are for the report file on disk.
''' </summary>
Public Const ERRNO_PRREPORT_BUILDHEADER As Integer = ERRNO_BASE + 44
Public Const ERRNO_PRREPORT_BUILDPACKET As Integer = ERRNO_BASE + 45
Public Const ERRNO_PRREPORT_BUILDINFOPACKET As Integer = ERRNO_BASE + 46
Public Const ERRNO_PRREPORT_BREAKREPORTPAYLOAD As Integer = ERRNO_BASE + 47
Public Const ERRNO_PRREPORT_REPORTTOOFEWFIELDS As Integer = ERRNO_BASE + 48
Public Const ERRNO_PRREPORT_BREAKREPORTINFOPAYLOAD As Integer = ERRNO_BASE + 49
Public Const ERRNO_PRREPORT_REPORTINFOTOOFEWFIELDS As Integer = ERRNO_BASE + 50
''' <summary>
''' This is 30051, and WRITERPTRECORD is 30052. Unlike the rest of the report group, their texts are
''' about opening the report file and writing a record to it, not about a packet.
''' </summary>
Public Const ERRNO_PRREPORT_OPENREPORTFILE As Integer = ERRNO_BASE + 51
Public Const ERRNO_PRREPORT_WRITERPTRECORD As Integer = ERRNO_BASE + 52
Public Const ERRMSG_PRREPORT_BUILDHEADER As String = "Error building Report Header"
Public Const ERRMSG_PRREPORT_BUILDPACKET As String = "Error building PayRouter Report Payload Packet"
Public Const ERRMSG_PRREPORT_BUILDINFOPACKET As String = "Error building PayRouter Report Information Payload Packet"
Public Const ERRMSG_PRREPORT_BREAKREPORTPAYLOAD As String = "Error breaking out PayRouter Report Payload Packet"
Public Const ERRMSG_PRREPORT_REPORTTOOFEWFIELDS As String = "Invalid number of fields in PayRouter Report Payload Packet"
Public Const ERRMSG_PRREPORT_BREAKREPORTINFOPAYLOAD As String = "Error breaking out PauRouter Report information Payload Packet"
Public Const ERRMSG_PRREPORT_REPORTINFOTOOFEWFIELDS As String = "Invalid number of fields in PayRouter Report Information Payload Packet"
Public Const ERRMSG_PRREPORT_OPENREPORTFILE As String = "Error opening report file"
Public Const ERRMSG_PRREPORT_WRITERPTRECORD As String = "Error writing record to report file"

''' <summary>
''' The session codes are +53 to +55 (30053 to 30055). GENSESSIONKEY and GENSESSIONIV have no texts
''' here. The PRSESSION prefix picks up again at +72 and +73 further down, so a search by position
''' finds only part of it.
''' </summary>
Public Const ERRNO_PRSESSION_GENSESSIONKEY As Integer = ERRNO_BASE + 53
Public Const ERRNO_PRSESSION_GENSESSIONIV As Integer = ERRNO_BASE + 54
Public Const ERRNO_PRSESSION_ALREADYSTARTED As Integer = ERRNO_BASE + 55
Public Const ERRMSG_PRSESSION_ALREADYSTARTED As String = "Client already started"

''' <summary>
''' The PRCOMMS codes are +56 and +57 (30056 and 30057). READTIMEOUT is the wait for a reply, as
''' distinct from ERRNO_SOCKET_TIMEOUTCONNECT (30011), which is the wait to connect.
''' </summary>
Public Const ERRNO_PRCOMMS_READTIMEOUT As Integer = ERRNO_BASE + 56
''' <summary>
''' This is 30057. Its text says the client is not stopped while communications are in progress, so
''' this code reports a refused stop request, not a failure during the stop.
''' </summary>
Public Const ERRNO_PRCOMMS_CANTSTOPCLIENTNOW As Integer = ERRNO_BASE + 57
Public Const ERRMSG_PRCOMMS_READTIMEOUT As String = "Timed out waiting for response from PayRouter"
Public Const ERRMSG_PRCOMMS_CANTSTOPCLIENTNOW As String = "Cant stop client as communications with PayRouter are currently in progress"

''' <summary>
''' The payload packet codes in this block run from +58 to +67 (30058 to 30067). The PRPAYLOADPACKET
''' prefix recurs at +96 to +107, +150 to +153, +161, +267 to +269, +298, +306, +307, +309, +310 and
''' +317. Check all of them before choosing a new offset under this prefix.
''' </summary>
Public Const ERRNO_PRPAYLOADPACKET_UNKNOWNTRANSTYPE As Integer = ERRNO_BASE + 58
Public Const ERRNO_PRPAYLOADPACKET_BUILDAUTHREQPKT As Integer = ERRNO_BASE + 59
Public Const ERRNO_PRPAYLOADPACKET_BREAKOUTAUTHPKT As Integer = ERRNO_BASE + 60
Public Const ERRNO_PRPAYLOADPACKET_AUTHPKTTOOFEWFIELDS As Integer = ERRNO_BASE + 61
''' <summary>
''' This is 30062. Both names spell INVALIPRINTFIELD, so the pair matches. Its text speaks of a
''' response payload packet of any kind, not only the auth response.
''' </summary>
Public Const ERRNO_PRPAYLOADPACKET_INVALIPRINTFIELD As Integer = ERRNO_BASE + 62
Public Const ERRNO_PRPAYLOADPACKET_BUILDSAVEREQPKT As Integer = ERRNO_BASE + 63
Public Const ERRNO_PRPAYLOADPACKET_BREAKOUTSAVEPKT As Integer = ERRNO_BASE + 64
Public Const ERRNO_PRPAYLOADPACKET_SAVEPKTTOOFEWFIELDS As Integer = ERRNO_BASE + 65
''' <summary>
''' The cancel response has only break-out (30066) and field count (30067) codes in this block.
''' There is no build code for a cancel request here, unlike the auth (30059) and save (30063)
''' requests.
''' </summary>
Public Const ERRNO_PRPAYLOADPACKET_BREAKOUTCANCELPKT As Integer = ERRNO_BASE + 66
Public Const ERRNO_PRPAYLOADPACKET_CANCELPKTTOOFEWFIELDS As Integer = ERRNO_BASE + 67
''' <summary>
''' +93 and +94 appear here, ahead of the block from +68 onward that follows. Offsets cannot be read
''' off by position in this file.
''' </summary>
Public Const ERRNO_PRPAYLOADPACKET_BREAKOUTRECIEPTINFO As Integer = ERRNO_BASE + 93
''' <summary>
''' The break-out pair above spells RECIEPT in both of its names, while this pair spells RECEIPT in
''' both. Each pair matches within itself, but a search for one spelling finds only one of the two.
''' </summary>
Public Const ERRNO_PRPAYLOADPACKET_RECEIPTINFOPKTTOOFEWFIELDS As Integer = ERRNO_BASE + 94
''' <summary>
''' This text names no packet, unlike the others in the group. A log line with it needs the number,
''' 30058, to show where the transaction type was rejected.
''' </summary>
Public Const ERRMSG_PRPAYLOADPACKET_UNKNOWNTRANSTYPE As String = "Unknown transaction type"
Public Const ERRMSG_PRPAYLOADPACKET_BUILDAUTHREQPKT As String = "Error building PayRouter Auth Request Payload Packet"
Public Const ERRMSG_PRPAYLOADPACKET_BREAKOUTAUTHPKT As String = "Error breaking out PayRouter Auth Response Payload Packet"
Public Const ERRMSG_PRPAYLOADPACKET_AUTHPKTTOOFEWFIELDS As String = "Too few fields in PayRouter Auth Response Payload Packet"
Public Const ERRMSG_PRPAYLOADPACKET_INVALIPRINTFIELD As String = "Invalid print field in PayRouter Response Payload Packet"
Public Const ERRMSG_PRPAYLOADPACKET_BUILDSAVEREQPKT As String = "Error building PayRouter Save Request Payload Packet"
Public Const ERRMSG_PRPAYLOADPACKET_BREAKOUTSAVEPKT As String = "Error breaking out PayRouter Save Response Payload Packet"
Public Const ERRMSG_PRPAYLOADPACKET_SAVEPKTTOOFEWFIELDS As String = "Too few fields in PayRouter Save Response Payload Packet"
Public Const ERRMSG_PRPAYLOADPACKET_BREAKOUTCANCELPKT As String = "Error breaking out PayRouter Cancel Response Payload Packet"
Public Const ERRMSG_PRPAYLOADPACKET_CANCELPKTTOOFEWFIELDS As String = "Too few fields in PayRouter Cancel Response Payload Packet"
Public Const ERRMSG_PRPAYLOADPACKET_BREAKOUTRECIEPTINFO As String = "Error breaking out PayRouter Receipt Info Response Packet"
Public Const ERRMSG_PRPAYLOADPACKET_RECEIPTINFOPKTTOOFEWFIELDS As String = "Too few fields in PayRouter Receipt Info Response Payload Packet"

''' <summary>
''' The encryption codes are +68 to +71 (30068 to 30071). ERRNO_PRENCRYPT_ENCRYPT has no ERRMSG_
''' text, so only the three break-out and field count codes have texts to show.
''' </summary>
Public Const ERRNO_PRENCRYPT_ENCRYPT As Integer = ERRNO_BASE + 68
''' <summary>
''' This number is spelled BRAKHEADER, while its message is ERRMSG_PRENCRYPT_BREAKHEADER. Swapping
''' ERRNO_ for ERRMSG_ in the name therefore does not find its text.
''' </summary>
Public Const ERRNO_PRENCRYPT_BRAKHEADER As Integer = ERRNO_BASE + 69
Public Const ERRNO_PRENCRYPT_BREAKOUTPKT As Integer = ERRNO_BASE + 70
Public Const ERRNO_PRENCRYPT_INVALIDNOFIELDS As Integer = ERRNO_BASE + 71
''' <summary>
''' This text places the header step after decryption. A failure splitting the header of a decrypted
''' packet is 30069, while a failure splitting the encrypted packet itself is 30070.
''' </summary>
Public Const ERRMSG_PRENCRYPT_BREAKHEADER As String = "Unable to break out header from decrypted PayRouter Packet"
Public Const ERRMSG_PRENCRYPT_BREAKOUTPKT As String = "Error breaking out PayRouter encrypted packet"
Public Const ERRMSG_PRENCRYPT_INVALIDNOFIELDS As String = "Invalid number of fields in PayRouter encrypted payload packet"

''' <summary>
''' This is 30072, and REJECTEDKEY is 30073. Only the rejected-key code has a text, which reports a
''' refusal from the other end rather than a local failure.
''' </summary>
Public Const ERRNO_PRSESSION_ENCRYPTKEY As Integer = ERRNO_BASE + 72
Public Const ERRNO_PRSESSION_REJECTEDKEY As Integer = ERRNO_BASE + 73
Public Const ERRMSG_PRSESSION_REJECTEDKEY As String = "Session key rejected by PayRouter"

''' <summary>
''' From here on, a message is often declared above its number. Constant declaration order in a
''' module has no effect, so a pair may be written in either order.
''' </summary>
Public Const ERRMSG_PRTERMCLIENT_BREAKOUTPACKET As String = "Error breaking out PayRouter End Session Payload Packet"
''' <summary>
''' The end-session codes start at +75 (30075), one past the +74 already taken by
''' ERRNO_SOCKET_RESOLVEHOSTNAME. They run to +77.
''' </summary>
Public Const ERRNO_PRTERMCLIENT_BREAKOUTPACKET As Integer = ERRNO_BASE + 75
''' <summary>
''' This is 30076. The name says INVALIDNOFIELDS while the text says "Too few fields", so the
''' wording a user sees is narrower than the name.
''' </summary>
Public Const ERRMSG_PRTERMCLIENT_INVALIDNOFIELDS As String = "Too few fields in PayRouter End Session Payload Packet"
Public Const ERRNO_PRTERMCLIENT_INVALIDNOFIELDS As Integer = ERRNO_BASE + 76
Public Const ERRMSG_PRTERMCLIENT_UNKNOWNTERMCLIENTRESPCODE As String = "Unknown PayRouter End Session Response Type"
Public Const ERRNO_PRTERMCLIENT_UNKNOWNTERMCLIENTRESPCODE As Integer = ERRNO_BASE + 77

''' <summary>
''' This is 30078, the only code under the PRSTARTPAYROUTER prefix. Its text is about the
''' initialisation response payload.
''' </summary>
Public Const ERRNO_PRSTARTPAYROUTER_INVALIDPAYLOAD As Integer = ERRNO_BASE + 78
Public Const ERRMSG_PRSTARTPAYROUTER_INVALIDPAYLOAD As String = "Invalid PayRouter Initialisation Response Payload"

''' <summary>
''' The serial port codes use the PRSCOMMS prefix at +79 to +82, +88 to +92 and +172, spread across
''' three places. This one is 30079, for opening the port.
''' </summary>
Public Const ERRNO_PRSCOMMS_OPENPORT As Integer = ERRNO_BASE + 79
Public Const ERRMSG_PRSCOMMS_OPENPORT As String = "Error opening port"

''' <summary>
''' This is 30080. The name says SETPORT and the text says "initialising", so the text is the
''' clearer guide to the step that failed.
''' </summary>
Public Const ERRNO_PRSCOMMS_SETPORT As Integer = ERRNO_BASE + 80
Public Const ERRMSG_PRSCOMMS_SETPORT As String = "Error initialising port"

Public Const ERRMSG_PRSCOMMS_PROTOCOLFAILED As String = "Serial protocol failure"
Public Const ERRNO_PRSCOMMS_PROTOCOLFAILED As Integer = ERRNO_BASE + 81

''' <summary>
''' This is 30082. Its text is about the structure of a received packet, unlike 30081, whose text is
''' about a serial protocol failure.
''' </summary>
Public Const ERRNO_PRSCOMMS_INVALIDPACKET As Integer = ERRNO_BASE + 82
Public Const ERRMSG_PRSCOMMS_INVALIDPACKET As String = "Invalid packet structure received"

''' <summary>
''' This is 30083. Its text reports a configuration value that is not valid, the connection attempts
''' setting, not a failed connection.
''' </summary>
Public Const ERRNO_PRCONFIG_CONNECTIONATTEMPTS As Integer = ERRNO_BASE + 83
Public Const ERRMSG_PRCONFIG_CONNECTIONATTEMPTS As String = "Connection Attempts configuration value is invalid"

''' <summary>
''' The preauth info codes are +84 to +86 (30084 to 30086). A build code for preauth info under a
''' different prefix, ERRNO_PREAUTHINFO_BUILDPACKET, sits at +318 further down. The two prefixes
''' differ only by PR.
''' </summary>
Public Const ERRNO_PRPREAUTHINFO_BUILDPAYLOAD As Integer = ERRNO_BASE + 84
Public Const ERRNO_PRPREAUTHINFO_BREAKPAYLOAD As Integer = ERRNO_BASE + 85
Public Const ERRNO_PRPREAUTHINFO_INVALIDNOFIELDS As Integer = ERRNO_BASE + 86
Public Const ERRMSG_PRPREAUTHINFO_BUILDPAYLOAD As String = "Error building preauth info payload packet"
Public Const ERRMSG_PRPREAUTHINFO_BREAKPAYLOAD As String = "Error breaking out preauth info response payload packet"
Public Const ERRMSG_PRPREAUTHINFO_INVALIDNOFIELDS As String = "Invalid number of fields in preauth info response payload packet"

''' <summary>
''' This is 30087, the only status message code. Its text covers a field count that does not match
''' and nothing else.
''' </summary>
Public Const ERRNO_PRSTATUSMSG_INVALIDNOFIELDS As Integer = ERRNO_BASE + 87
Public Const ERRMSG_PRSTATUSMSG_INVALIDNOFIELDS As String = "Invalid number of fields in status message packet"

''' <summary>
''' This is 30088, for closing the port. It has no ERRMSG_ partner here. WRITEPACKET (30089) has
''' one.
''' </summary>
Public Const ERRNO_PRSCOMMS_CLOSEPORT As Integer = ERRNO_BASE + 88
Public Const ERRNO_PRSCOMMS_WRITEPACKET As Integer = ERRNO_BASE + 89
Public Const ERRMSG_PRSCOMMS_WRITEPACKET As String = "Failed writing packet to com port"

''' <summary>
''' These are 30090 and 30091, read and write data over the port. Neither has a text here, while
''' READPACKET (30092) does.
''' </summary>
Public Const ERRNO_PRSCOMMS_READDATA As Integer = ERRNO_BASE + 90
Public Const ERRNO_PRSCOMMS_WRITEDATA As Integer = ERRNO_BASE + 91
Public Const ERRNO_PRSCOMMS_READPACKET As Integer = ERRNO_BASE + 92
Public Const ERRMSG_PRSCOMMS_READPACKET As String = "Failed reading packet from com port"

Public Const ERRMSG_PRPAYLOADPACKET_BREAKPRCSV As String = "Error breaking out PayRouter Csv packet"
Public Const ERRNO_PRPAYLOADPACKET_BREAKPRCSV As Integer = ERRNO_BASE + 93
Public Const ERRMSG_PRPAYLOADPACKET_PRCSVTOOFEWFIELDS As String = "Too few fields in PayRouter Csv packet"
Public Const ERRNO_PRPAYLOADPACKET_PRCSVTOOFEWFIELDS As Integer = ERRNO_BASE + 94

''' <summary>
''' This is 30095. The GENERAL prefix, last used at +7, resumes here far from its first block. Its
''' text limits offline mode by request type.
''' </summary>
Public Const ERRMSG_GENERAL_OFFLINENOTSUPPORTED As String = "Offline mode not supported for this request type"
Public Const ERRNO_GENERAL_OFFLINENOTSUPPORTED As Integer = ERRNO_BASE + 95

''' <summary>
''' The SM card codes from +96 to +107 come in steps of three per operation. Open card is 30096 to
''' 30098, add amount 30099 to 30101, pre-online 30102 to 30104 and close card 30105 to 30107. In
''' each step the build code comes first, then break-out, then field count.
''' </summary>
Public Const ERRMSG_PRPAYLOADPACKET_BUILDOPENCARD As String = "Error building Smart Manager open card request packet"
Public Const ERRNO_PRPAYLOADPACKET_BUILDOPENCARD As Integer = ERRNO_BASE + 96

Public Const ERRMSG_PRPAYLOADPACKET_BREAKOUTOPENCARD As String = "Error breaking out Smart Manager open card response packet"
Public Const ERRNO_PRPAYLOADPACKET_BREAKOUTOPENCARD As Integer = ERRNO_BASE + 97

Public Const ERRMSG_PRPAYLOADPACKET_OPENCARDINVALIDNOFIELDS As String = "Invalid number of fields in Smart Manager open card response packet"
Public Const ERRNO_PRPAYLOADPACKET_OPENCARDINVALIDNOFIELDS As Integer = ERRNO_BASE + 98

Public Const ERRMSG_PRPAYLOADPACKET_BUILDADDAMOUNT As String = "Error building Smart Manager add amount request packet"
Public Const ERRNO_PRPAYLOADPACKET_BUILDADDAMOUNT As Integer = ERRNO_BASE + 99

Public Const ERRMSG_PRPAYLOADPACKET_BREAKOUTADDAMOUNT As String = "Error breaking out Smart Manager add amount response packet"
Public Const ERRNO_PRPAYLOADPACKET_BREAKOUTADDAMOUNT As Integer = ERRNO_BASE + 100

Public Const ERRMSG_PRPAYLOADPACKET_ADDAMOUNTINVALIDNOFIELDS As String = "Invalid number of fields in Smart Manager add amount response packet"
Public Const ERRNO_PRPAYLOADPACKET_ADDAMOUNTINVALIDNOFIELDS As Integer = ERRNO_BASE + 101

''' <summary>
''' This is 30102, the first of the pre-online triple. With the add amount triple ending at 30101,
''' the next operation would start at 30108. That offset is in fact taken by the transaction file
''' group.
''' </summary>
Public Const ERRMSG_PRPAYLOADPACKET_BUILDPREONLINE As String = "Error building Smart Manager pre-online request packet"
Public Const ERRNO_PRPAYLOADPACKET_BUILDPREONLINE As Integer = ERRNO_BASE + 102

Public Const ERRMSG_PRPAYLOADPACKET_BREAKOUTPREONLINE As String = "Error breaking out Smart Manager pre-online response packet"
Public Const ERRNO_PRPAYLOADPACKET_BREAKOUTPREONLINE As Integer = ERRNO_BASE + 103

Public Const ERRMSG_PRPAYLOADPACKET_PREONLINEINVALIDNOFIELDS As String = "Invalid number of fields in Smart Manager pre-online response packet"
Public Const ERRNO_PRPAYLOADPACKET_PREONLINEINVALIDNOFIELDS As Integer = ERRNO_BASE + 104

Public Const ERRMSG_PRPAYLOADPACKET_BUILDCLOSECARD As String = "Error building Smart Manager close card request packet"
Public Const ERRNO_PRPAYLOADPACKET_BUILDCLOSECARD As Integer = ERRNO_BASE + 105

Public Const ERRMSG_PRPAYLOADPACKET_BREAKOUTCLOSECARD As String = "Error breaking out Smart Manager close card response packet"
Public Const ERRNO_PRPAYLOADPACKET_BREAKOUTCLOSECARD As Integer = ERRNO_BASE + 106

Public Const ERRMSG_PRPAYLOADPACKET_CLOSECARDINVALIDNOFIELDS As String = "Invalid number of fields in Smart Manager close card response packet"
Public Const ERRNO_PRPAYLOADPACKET_CLOSECARDINVALIDNOFIELDS As Integer = ERRNO_BASE + 107

''' <summary>
''' The transaction file codes take +108 to +121 (30108 to 30121). The confirm file codes later use
''' the same suffixes in the same order, each 71 higher. For example, DELETETMPFILE is 30110 here
''' and 30181 under CONFIRMFILE.
''' </summary>
Public Const ERRMSG_TRANSFILE_EMPTYFILELOC As String = "Transaction file location is an empty string"
Public Const ERRNO_TRANSFILE_EMPTYFILELOC As Integer = ERRNO_BASE + 108

Public Const ERRMSG_TRANSFILE_EMPTYBACKUPFILELOC As String = "Backup transaction file location is an empty string"
Public Const ERRNO_TRANSFILE_EMPTYBACKUPFILELOC As Integer = ERRNO_BASE + 109

''' <summary>
''' This is 30110. Together with FAILOPENTMPFILE (30115), COPYTMPTOTRANS (30119) and
''' COPYTRANSTOBACKUP (30120), the texts describe a temporary file copied onto the transaction file,
''' which is then copied to a backup location.
''' </summary>
Public Const ERRMSG_TRANSFILE_DELETETMPFILE As String = "Error deleting temporary transaction file"
Public Const ERRNO_TRANSFILE_DELETETMPFILE As Integer = ERRNO_BASE + 110

Public Const ERRMSG_TRANSFILE_TRANSDIRNOTEXIST As String = "Transaction file location does not exist"
Public Const ERRNO_TRANSFILE_TRANSDIRNOTEXIST As Integer = ERRNO_BASE + 111

Public Const ERRMSG_TRANSFILE_BACKUPTRANSDIRNOTEXIST As String = "Backup transaction file location does not exist"
Public Const ERRNO_TRANSFILE_BACKUPTRANSDIRNOTEXIST As Integer = ERRNO_BASE + 112

Public Const ERRMSG_TRANSFILE_FAILOPENFILE As String = "Failed opening transaction file"
Public Const ERRNO_TRANSFILE_FAILOPENFILE As Integer = ERRNO_BASE + 113

Public Const ERRMSG_TRANSFILE_FAILREADHEADER As String = "Failed reading transaction file header record"
Public Const ERRNO_TRANSFILE_FAILREADHEADER As Integer = ERRNO_BASE + 114

Public Const ERRMSG_TRANSFILE_FAILOPENTMPFILE As String = "Failed opening temporary transaction file"
Public Const ERRNO_TRANSFILE_FAILOPENTMPFILE As Integer = ERRNO_BASE + 115

''' <summary>
''' This is 30116. Its text says "file" without naming which one. The confirm file version (30187)
''' names the confirm transaction file, so only the number tells these two writes apart.
''' </summary>
Public Const ERRMSG_TRANSFILE_WRITEDATAFILE As String = "Failed writing data to file"
Public Const ERRNO_TRANSFILE_WRITEDATAFILE As Integer = ERRNO_BASE + 116

Public Const ERRMSG_TRANSFILE_READDATAFILE As String = "Failed reading data from file"
Public Const ERRNO_TRANSFILE_READDATAFILE As Integer = ERRNO_BASE + 117

''' <summary>
''' This is 30118, and DECRYPTTRANSREC is 30121. The texts speak of encrypting and decrypting
''' transaction records, separate from the read and write failures at 30117 and 30116.
''' </summary>
Public Const ERRMSG_TRANSFILE_ENCRYPTTRANS As String = "Failed encrypting transaction record"
Public Const ERRNO_TRANSFILE_ENCRYPTTRANS As Integer = ERRNO_BASE + 118

Public Const ERRMSG_TRANSFILE_COPYTMPTOTRANS As String = "Failed copying temporary file to transaction file"
Public Const ERRNO_TRANSFILE_COPYTMPTOTRANS As Integer = ERRNO_BASE + 119

Public Const ERRMSG_TRANSFILE_COPYTRANSTOBACKUP As String = "Failed copying transactiuon file to backup location"
Public Const ERRNO_TRANSFILE_COPYTRANSTOBACKUP As Integer = ERRNO_BASE + 120

Public Const ERRMSG_TRANSFILE_DECRYPTTRANSREC As String = "Failed decrypting transaction record"
Public Const ERRNO_TRANSFILE_DECRYPTTRANSREC As Integer = ERRNO_BASE + 121

Public Const ERRMSG_SWIPEDATA_INVALIDTRACK2 As String = "Failed retrieving Pan ans Expiry date from swiped data"
''' <summary>
''' 4200 is a fixed Short value, not an ERRNO_BASE offset, even though it sits among the
''' offset-based transaction file and offline codes.
''' </summary>
Public Const ERRNO_SWIPEDATA_INVALIDTRACK2 As Short = 4200

''' <summary>
''' The offline codes from +122 to +136 are Integer offsets. The OFFLINETX prefix also covers fixed
''' Short values (11900 to 14800, 2600, 2602 and 7000) and further offsets at +166 to +171, +194,
''' +195, +236 and +248. The prefix alone does not tell which scheme a number follows.
''' </summary>
Public Const ERRMSG_OFFLINETX_CONFIGFAILURE As String = "Failure. Check offline configuration file settings"
Public Const ERRNO_OFFLINETX_CONFIGFAILURE As Integer = ERRNO_BASE + 122

Public Const ERRMSG_OFFLINETX_NOCURRENCIES As String = "No currencies configured for this card scheme"
Public Const ERRNO_OFFLINETX_NOCURRENCIES As Integer = ERRNO_BASE + 123

''' <summary>
''' From +124 to +134 (30124 to 30134), each code names one input field: date, time, transaction
''' type, data entry, transaction mode, force online, currency code, sale amount, cash, CV2 status
''' and CV2 value.
''' </summary>
Public Const ERRMSG_OFFLINETX_INVALIDDATE As String = "Invalid date field"
Public Const ERRNO_OFFLINETX_INVALIDDATE As Integer = ERRNO_BASE + 124

Public Const ERRMSG_OFFLINETX_INVALIDTIME As String = "Invalid time field"
Public Const ERRNO_OFFLINETX_INVALIDTIME As Integer = ERRNO_BASE + 125

Public Const ERRMSG_OFFLINETX_INVALIDTRANSTYPE As String = "Invalid transaction type field"
Public Const ERRNO_OFFLINETX_INVALIDTRANSTYPE As Integer = ERRNO_BASE + 126

Public Const ERRMSG_OFFLINETX_INVALIDDATAENTRY As String = "Invalid data entry field"
Public Const ERRNO_OFFLINETX_INVALIDDATAENTRY As Integer = ERRNO_BASE + 127

Public Const ERRMSG_OFFLINETX_INVALIDTRANSMODE As String = "Invalid transaction mode field"
Public Const ERRNO_OFFLINETX_INVALIDTRANSMODE As Integer = ERRNO_BASE + 128

Public Const ERRMSG_OFFLINETX_INVALIDFORCEONLINE As String = "Invalid force online field"
Public Const ERRNO_OFFLINETX_INVALIDFORCEONLINE As Integer = ERRNO_BASE + 129

Public Const ERRMSG_OFFLINETX_INVALIDCURRCODE As String = "Invalid currency code field"
Public Const ERRNO_OFFLINETX_INVALIDCURRCODE As Integer = ERRNO_BASE + 130

''' <summary>
''' This is 30131. The name says SALEFIELD while the text says "amount field". A search for "sale"
''' in user-facing texts does not find it.
''' </summary>
Public Const ERRMSG_OFFLINETX_INVALIDSALEFIELD As String = "Invalid amount field value"
Public Const ERRNO_OFFLINETX_INVALIDSALEFIELD As Integer = ERRNO_BASE + 131

Public Const ERRMSG_OFFLINETX_INVALIDCASHFIELD As String = "Invalid cash field value"
Public Const ERRNO_OFFLINETX_INVALIDCASHFIELD As Integer = ERRNO_BASE + 132

Public Const ERRMSG_OFFLINETX_INVALIDCV2STATUS As String = "Invalid CV2 status field"
Public Const ERRNO_OFFLINETX_INVALIDCV2STATUS As Integer = ERRNO_BASE + 133

Public Const ERRMSG_OFFLINETX_INVALIDCV2VALUE As String = "Invalid CV2 field value"
Public Const ERRNO_OFFLINETX_INVALIDCV2VALUE As Integer = ERRNO_BASE + 134

Public Const ERRMSG_OFFLINETX_UNKNOWNTRANSSTATE As String = "Unknown transaction state"
Public Const ERRNO_OFFLINETX_UNKNOWNTRANSSTATE As Integer = ERRNO_BASE + 135

''' <summary>
''' This is 30136. The name mentions voice auth, but the text only says the card cannot be accepted
''' offline, so a user sees no mention of voice authorisation.
''' </summary>
Public Const ERRMSG_OFFLINETX_VOICEAUTHNOTALLOWED As String = "Card cannot be accepted in offline mode"
Public Const ERRNO_OFFLINETX_VOICEAUTHNOTALLOWED As Integer = ERRNO_BASE + 136

''' <summary>
''' This group uses fixed Short values below ERRNO_BASE, mostly in steps of 100 (11900, 13800,
''' 13900, 14400 to 14800). Unlike the messages elsewhere, the texts are in upper case.
''' </summary>
Public Const ERRMSG_OFFLINETX_INVALIDCARDNO As String = "CARD NOT SUPPORTED"
Public Const ERRNO_OFFLINETX_INVALIDCARDNO As Short = 11900

Public Const ERRMSG_OFFLINETX_TRANSNOTSUPPORTED As String = "TRANSACTION NOT SUPPORTED ON THIS CARD"
''' <summary>
''' 14800 is declared before 14400 to 14700, so the order of declarations is not the order of values
''' here. Keyed (14400), magstripe (14500), chip (14600) and mail order (14700) entry methods are
''' 100 apart.
''' </summary>
Public Const ERRNO_OFFLINETX_TRANSNOTSUPPORTED As Short = 14800

Public Const ERRMSG_OFFLINETX_KEYEDENTRYNOTSUPPORTED As String = "KEYED ENTRY NOT SUPPORTED ON THIS CARD"
Public Const ERRNO_OFFLINETX_KEYEDENTRYNOTSUPPORTED As Short = 14400

Public Const ERRMSG_OFFLINETX_SWIPEENTRYNOTSUPPORTED As String = "MAGSTRIPE ENTRY NOT SUPPORTED ON THIS CARD"
Public Const ERRNO_OFFLINETX_SWIPEENTRYNOTSUPPORTED As Short = 14500

Public Const ERRMSG_OFFLINETX_CHIPENTRYNOTSUPPORTED As String = "CHIP ENTRY NOT SUPPORTED ON THIS CARD"
Public Const ERRNO_OFFLINETX_CHIPENTRYNOTSUPPORTED As Short = 14600

Public Const ERRMSG_OFFLINETX_MAILORDERNOTSUPPORTED As String = "MAILORDER TRANSACTIONS NOT SUPPORTED ON THIS CARD"
Public Const ERRNO_OFFLINETX_MAILORDERNOTSUPPORTED As Short = 14700

''' <summary>
''' This text, and DATAENTRYNOTPERMITTED below, ends with "FOR" and no object. It only reads as a
''' sentence once something is appended after it.
''' </summary>
Public Const ERRMSG_OFFLINETX_TRANSTYPENOTPREMITTED As String = "NOT PERMITTED FOR"
''' <summary>
''' This is 13900, and DATAENTRYNOTPERMITTED is 13800. Both texts end in "FOR", so whatever a caller
''' adds after them decides which transaction type or entry method the user sees named.
''' </summary>
Public Const ERRNO_OFFLINETX_TRANSTYPENOTPREMITTED As Short = 13900

Public Const ERRMSG_OFFLINETX_DATAENTRYNOTPERMITTED As String = "DATA ENTRY NOT PERMITTED FOR"
Public Const ERRNO_OFFLINETX_DATAENTRYNOTPERMITTED As Short = 13800

''' <summary>
''' One message serves two numbers: 2600 for the amount limit and 2602 for the cash amount limit.
''' Only the number tells the two cases apart.
''' </summary>
Public Const ERRMSG_OFFLINETX_AMTEXCEEDSLIMIT As String = "Transaction amount exceeds permitted limit"
Public Const ERRNO_OFFLINETX_AMTEXCEEDSLIMIT As Short = 2600
''' <summary>
''' 2602 is the only fixed value here that is not a step of 100. It is paired by the text above with
''' 2600, so a caller must choose which of the two numbers to return.
''' </summary>
Public Const ERRNO_OFFLINETX_CASHAMTEXCEEDSLIMIT As Short = 2602

Public Const ERRMSG_OFFLINETX_TRANSALREADYCANCELLED As String = "This transaction has already been cancelled"
''' <summary>
''' 7000 is a fixed Short. Its text reports that the transaction was already cancelled, so a cancel
''' that repeats one already done gives this number rather than an offset-based one.
''' </summary>
Public Const ERRNO_OFFLINETX_TRANSALREADYCANCELLED As Short = 7000

''' <summary>
''' The card configuration codes are +137 to +144 (30137 to 30144). FILENOTEXIST is the only one
''' about the file as a whole. The rest concern range records, limit records, the transaction
''' reference number and currency lookup.
''' </summary>
Public Const ERRMSG_CARDCONFIG_FILENOTEXIST As String = "Card Configuration file does not exist"
Public Const ERRNO_CARDCONFIG_FILENOTEXIST As Integer = ERRNO_BASE + 137

Public Const ERRMSG_CARDCONFIG_RANGENOTFOUND As String = "Card range not found"
Public Const ERRNO_CARDCONFIG_RANGENOTFOUND As Integer = ERRNO_BASE + 138

''' <summary>
''' This is 30139, and INVALIDRANGEFLDCNT is 30140. The limit record has the same break-out and
''' field count pair at 30141 and 30142, one pair per record kind.
''' </summary>
Public Const ERRMSG_CARDCONFIG_BREAKOUTRANGEREC As String = "Failed breaking out card range record"
Public Const ERRNO_CARDCONFIG_BREAKOUTRANGEREC As Integer = ERRNO_BASE + 139

Public Const ERRMSG_CARDCONFIG_INVALIDRANGEFLDCNT As String = "Invalid number of fields in card range record"
Public Const ERRNO_CARDCONFIG_INVALIDRANGEFLDCNT As Integer = ERRNO_BASE + 140

Public Const ERRMSG_CARDCONFIG_BREAKOUTLIMITREC As String = "Failed breaking out limit record"
Public Const ERRNO_CARDCONFIG_BREAKOUTLIMITREC As Integer = ERRNO_BASE + 141

Public Const ERRMSG_CARDCONFIG_INVALIDLIMITFLDCNT As String = "Invalid number of fields in limit record"
Public Const ERRNO_CARDCONFIG_INVALIDLIMITFLDCNT As Integer = ERRNO_BASE + 142

''' <summary>
''' This is 30143. Its text is about the transaction reference number stored in the card
''' configuration file, not one supplied with a request.
''' </summary>
Public Const ERRMSG_CARDCONFIG_INVALIDTRANSREFNOINFILE As String = "Transaction reference number in card configuration file is invalid"
Public Const ERRNO_CARDCONFIG_INVALIDTRANSREFNOINFILE As Integer = ERRNO_BASE + 143

Public Const ERRMSG_CARDCONFIG_CURRNOTFOUND As String = "Currency not found"
Public Const ERRNO_CARDCONFIG_CURRNOTFOUND As Integer = ERRNO_BASE + 144

''' <summary>
''' The card check codes are fixed Shorts declared out of value order: 2900, 2800, 4100, 3300, 3500,
''' 3600, 3100. Both the number and the text spell INVALIEXPDATE, so the pair matches.
''' </summary>
Public Const ERRMSG_CARDCHECK_INVALIEXPDATE As String = "Expiry date invalid"
Public Const ERRNO_CARDCHECK_INVALIEXPDATE As Short = 2900

''' <summary>
''' LUHN in the name refers to the Luhn check digit test, a standard test for card numbers. The user
''' text only says the number is invalid and does not name the test.
''' </summary>
Public Const ERRMSG_CARDCHECK_LUHNFAILURE As String = "Card number is invalid"
Public Const ERRNO_CARDCHECK_LUHNFAILURE As Short = 2800

Public Const ERRMSG_CARDCHECK_ISSUENOINVALID As String = "Failed reading issue number"
Public Const ERRNO_CARDCHECK_ISSUENOINVALID As Short = 4100

''' <summary>
''' 3300, 3500 and 3600 are the three service code results: a code that is not valid, cashback
''' refused, and cash advance as the only use allowed.
''' </summary>
Public Const ERRMSG_CARDCHECK_SRVCODEINVALID As String = "Invalid service code"
Public Const ERRNO_CARDCHECK_SRVCODEINVALID As Short = 3300

Public Const ERRMSG_CARDCHECK_SRVCODECASHNOTALLOWED As String = "Cashback not allowed"
Public Const ERRNO_CARDCHECK_SRVCODECASHNOTALLOWED As Short = 3500

Public Const ERRMSG_CARDCHECK_SRVCODECASHADVONLY As String = "Cash advance only allowed with this card"
Public Const ERRNO_CARDCHECK_SRVCODECASHADVONLY As Short = 3600

Public Const ERRMSG_CARDCHECK_INVALIDSTARTDATE As String = "Start date invalid"
Public Const ERRNO_CARDCHECK_INVALIDSTARTDATE As Short = 3100

''' <summary>
''' The petrol enquiry codes are +145 to +147 (30145 to 30147). Price lookup follows at +148 and
''' +149 with build and break-out codes only, and no field count code of its own.
''' </summary>
Public Const ERRMSG_PETROLENQ_BUILDPACKET As String = "Error building Petrol product enquiry request packet"
Public Const ERRNO_PETROLENQ_BUILDPACKET As Integer = ERRNO_BASE + 145

Public Const ERRMSG_PETROLENQ_BREAKOUTPACKET As String = "Error breaking out Petrol product enquiry response packet"
Public Const ERRNO_PETROLENQ_BREAKOUTPACKET As Integer = ERRNO_BASE + 146

Public Const ERRMSG_PETROLENQ_INVALIDNOFIELDS As String = "Too few fields in Petrol product enquiry response packet"
Public Const ERRNO_PETROLENQ_INVALIDNOFIELDS As Integer = ERRNO_BASE + 147

Public Const ERRMSG_PETROLPRICELOOKUP_BUILDPACKET As String = "Error building Petrol price lookup request packet"
Public Const ERRNO_PETROLPRICELOOKUP_BUILDPACKET As Integer = ERRNO_BASE + 148

Public Const ERRMSG_PETROLPRICELOOKUP_BREAKOUTPACKET As String = "Error breaking out Petrol price lookup response packet"
Public Const ERRNO_PETROLPRICELOOKUP_BREAKOUTPACKET As Integer = ERRNO_BASE + 149

''' <summary>
''' These are 30150 to 30152. Petrol authorisation uses the PRPAYLOADPACKET prefix like the general
''' auth codes 30059 to 30061, but with PETROL in the suffix to tell them apart.
''' </summary>
Public Const ERRMSG_PRPAYLOADPACKET_BUILDPETROLAUTHREQPKT As String = "Error building Petrol authorisation request packet"
Public Const ERRNO_PRPAYLOADPACKET_BUILDPETROLAUTHREQPKT As Integer = ERRNO_BASE + 150

Public Const ERRMSG_PRPAYLOADPACKET_BREAKOUTPETROLAUTHPKT As String = "Error breaking out Petrol authorisation response packet"
Public Const ERRNO_PRPAYLOADPACKET_BREAKOUTPETROLAUTHPKT As Integer = ERRNO_BASE + 151

Public Const ERRMSG_PRPAYLOADPACKET_PETROLAUTHPKTTOOFEWFIELDS As String = "Too few fields in Petrol authorisation response packet"
Public Const ERRNO_PRPAYLOADPACKET_PETROLAUTHPKTTOOFEWFIELDS As Integer = ERRNO_BASE + 152

''' <summary>
''' This is 30153. Petrol save has only a build code. There are no petrol-specific break-out or
''' field count codes for the save response in this module.
''' </summary>
Public Const ERRMSG_PRPAYLOADPACKET_BUILDPETROLSAVEREQPKT As String = "Error building Petrol save request packet"
Public Const ERRNO_PRPAYLOADPACKET_BUILDPETROLSAVEREQPKT As Integer = ERRNO_BASE + 153

''' <summary>
''' This pair is spelled STSTUS, while the pair below is spelled STATUS. A search for one spelling
''' finds only half of the card reader status codes.
''' </summary>
Public Const ERRMSG_CARDREADERSTSTUS_BREAKOUTPACKET As String = "Error breaking out Get card reader status response packet"
Public Const ERRNO_CARDREADERSTSTUS_BREAKOUTPACKET As Integer = ERRNO_BASE + 154


Public Const ERRMSG_CARDREADERSTATUS_TOOFEWFIELDS As String = "Too few fields in Get card reader status response packet"
Public Const ERRNO_CARDREADERSTATUS_TOOFEWFIELDS As Integer = ERRNO_BASE + 155

'Petrol info
Public Const ERRMSG_PETROLPRODINFO_INVALIDLISTLEN As String = "Product list length is invalid"
''' <summary>
''' The petrol product info codes are +156 and +157 (30156 and 30157). They concern the product list
''' length and a product index, not a packet.
''' </summary>
Public Const ERRNO_PETROLPRODINFO_INVALIDLISTLEN As Integer = ERRNO_BASE + 156

Public Const ERRMSG_PETROLPRODINFO_INVALIDPRODUCTINDEX As String = "Product index value is invalid"
Public Const ERRNO_PETROLPRODINFO_INVALIDPRODUCTINDEX As Integer = ERRNO_BASE + 157

Public Const ERRMSG_PRTRANSLIMITS_BUILDPACKET As String = "Error building Transaction limits request packet"
Public Const ERRNO_PRTRANSLIMITS_BUILDPACKET As Integer = ERRNO_BASE + 158

Public Const ERRMSG_PRTRANSLIMITS_BREAKOUTDATA As String = "Error breaking out Transaction limits response packet"
Public Const ERRNO_PRTRANSLIMITS_BREAKOUTDATA As Integer = ERRNO_BASE + 159

Public Const ERRMSG_PRTRANSLIMITS_TOOFEWFIELDS As String = "too few fields in Transaction limits response packet"
Public Const ERRNO_PRTRANSLIMITS_TOOFEWFIELDS As Integer = ERRNO_BASE + 160

''' <summary>
''' This is 30161, for building the clear fallback request under the PRPAYLOADPACKET prefix. Its
''' break-out code, 30162, is under PRCLEARFALLBACK instead, so the two halves of the exchange sit
''' under different prefixes.
''' </summary>
Public Const ERRMSG_PRPAYLOADPACKET_BUILDSMFALLBACKREQPKT As String = "Error building Clear Fallback request packet"
Public Const ERRNO_PRPAYLOADPACKET_BUILDSMFALLBACKREQPKT As Integer = ERRNO_BASE + 161

Public Const ERRMSG_PRCLEARFALLBACK_BREAKOUTDATA As String = "Error breaking out Clear Fallback response packet"
Public Const ERRNO_PRCLEARFALLBACK_BREAKOUTDATA As Integer = ERRNO_BASE + 162

''' <summary>
''' The confirm transaction codes are +163 to +165 for the response. Codes for breaking out the
''' confirm request itself follow at +177 and +178 (30177 and 30178).
''' </summary>
Public Const ERRMSG_PRCONFIRMTX_BUILDPACKET As String = "Error building Confirm Transaction request packet"
Public Const ERRNO_PRCONFIRMTX_BUILDPACKET As Integer = ERRNO_BASE + 163

Public Const ERRMSG_PRCONFIRMTX_BREAKOUTPACKET As String = "Error breaking out Confirm Transaction response packet"
Public Const ERRNO_PRCONFIRMTX_BREAKOUTPACKET As Integer = ERRNO_BASE + 164

Public Const ERRMSG_PRCONFIRMTX_TOOFEWFIELDS As String = "Too few fields in Confirm Transaction response packet"
Public Const ERRNO_PRCONFIRMTX_TOOFEWFIELDS As Integer = ERRNO_BASE + 165

''' <summary>
''' These six offline codes, +166 to +171 (30166 to 30171), cover the rules for confirming or
''' declining. They apply to a transaction that is not referred or not unconfirmed, that is already
''' authorised, or that has an empty authorisation code.
''' </summary>
Public Const ERRMSG_OFFLINETX_NOTAREFERREDTX As String = "Transaction is not a referred transaction"
Public Const ERRNO_OFFLINETX_NOTAREFERREDTX As Integer = ERRNO_BASE + 166

Public Const ERRMSG_OFFLINETX_NOTANUNCONFIRMTX As String = "Transaction is not an unconfirmed transaction"
Public Const ERRNO_OFFLINETX_NOTANUNCONFIRMTX As Integer = ERRNO_BASE + 167

Public Const ERRMSG_OFFLINETX_CONFIRMNOTALLOWED As String = "Confirm Transaction not allowed for this transaction"
Public Const ERRNO_OFFLINETX_CONFIRMNOTALLOWED As Integer = ERRNO_BASE + 168

Public Const ERRMSG_OFFLINETX_ALREADYAUTHORISED As String = "Cannot confirm an already authorised transaction"
Public Const ERRNO_OFFLINETX_ALREADYAUTHORISED As Integer = ERRNO_BASE + 169

Public Const ERRMSG_OFFLINETX_EMPTYAUTHCODE As String = "Authorisation code is empty"
Public Const ERRNO_OFFLINETX_EMPTYAUTHCODE As Integer = ERRNO_BASE + 170

Public Const ERRMSG_OFFLINETX_CANNOTDECLINEAUTH As String = "Cannot decline an already authorised transaction"
Public Const ERRNO_OFFLINETX_CANNOTDECLINEAUTH As Integer = ERRNO_BASE + 171

''' <summary>
''' This is 30172, under the PRSCOMMS prefix. It is a wait for an acknowledgement, not for a full
''' reply as in ERRNO_PRCOMMS_READTIMEOUT (30056).
''' </summary>
Public Const ERRMSG_PRSCOMMS_NOACKTOREQUEST As String = "Timed out waiting for ACK from server"
Public Const ERRNO_PRSCOMMS_NOACKTOREQUEST As Integer = ERRNO_BASE + 172

''' <summary>
''' This is 30173. It reuses the PRLOGIN prefix from +37 to +41. Its text forbids training mode
''' while the till is offline.
''' </summary>
Public Const ERRMSG_PRLOGIN_NOOFFLINETRAINMODE As String = "Training mode not permitted when till is in offline mode"
Public Const ERRNO_PRLOGIN_NOOFFLINETRAINMODE As Integer = ERRNO_BASE + 173

''' <summary>
''' The gift card admin codes are +174 to +176 (30174 to 30176), with the usual build, break-out and
''' field count steps.
''' </summary>
Public Const ERRMSG_PRGIFTCARDADMIN_BUILDPAYLOAD As String = "Error building giftcard admin payload packet"
Public Const ERRNO_PRGIFTCARDADMIN_BUILDPAYLOAD As Integer = ERRNO_BASE + 174

Public Const ERRMSG_PRGIFTCARDADMIN_BREAKPAYLOAD As String = "Error breaking out giftcard admin response payload packet"
Public Const ERRNO_PRGIFTCARDADMIN_BREAKPAYLOAD As Integer = ERRNO_BASE + 175

Public Const ERRMSG_PRGIFTCARDADMIN_INVALIDNOFIELDS As String = "Invalid number of fields in giftcard admin response payload packet"
Public Const ERRNO_PRGIFTCARDADMIN_INVALIDNOFIELDS As Integer = ERRNO_BASE + 176

''' <summary>
''' This is 30177. Unlike ERRNO_PRCONFIRMTX_BREAKOUTPACKET (30164), which is for the response, this
''' code and 30178 are for breaking out and counting fields in the confirm request packet.
''' </summary>
Public Const ERRNO_PRCONFIRMTX_BREAKCONFIRMREQUEST As Integer = ERRNO_BASE + 177
Public Const ERRMSG_PRCONFIRMTX_BREAKCONFIRMREQUEST As String = "Error breaking out Confirm transaction request packet"

Public Const ERRMSG_PRCONFIRMTX_TOOFEWFIELDSREQUESTPACKET As String = "Too few fields in Confirm Transaction request packet"
Public Const ERRNO_PRCONFIRMTX_TOOFEWFIELDSREQUESTPACKET As Integer = ERRNO_BASE + 178

''' <summary>
''' The confirm file codes are +179 to +193. Each suffix shared with the TRANSFILE group is 71
''' higher. For example, EMPTYFILELOC is 30108 there and 30179 here, and DECRYPTTRANSREC is 30121
''' there and 30192 here.
''' </summary>
Public Const ERRMSG_CONFIRMFILE_EMPTYFILELOC As String = "Confirm transaction file location is an empty string"
Public Const ERRNO_CONFIRMFILE_EMPTYFILELOC As Integer = ERRNO_BASE + 179

Public Const ERRMSG_CONFIRMFILE_EMPTYBACKUPFILELOC As String = "Backup confirm transaction file location is an empty string"
Public Const ERRNO_CONFIRMFILE_EMPTYBACKUPFILELOC As Integer = ERRNO_BASE + 180

Public Const ERRMSG_CONFIRMFILE_DELETETMPFILE As String = "Error deleting temporary confirm transaction file"
Public Const ERRNO_CONFIRMFILE_DELETETMPFILE As Integer = ERRNO_BASE + 181

Public Const ERRMSG_CONFIRMFILE_TRANSDIRNOTEXIST As String = "Confirm transaction file location does not exist"
Public Const ERRNO_CONFIRMFILE_TRANSDIRNOTEXIST As Integer = ERRNO_BASE + 182

Public Const ERRMSG_CONFIRMFILE_BACKUPTRANSDIRNOTEXIST As String = "Backup confirm transaction file location does not exist"
Public Const ERRNO_CONFIRMFILE_BACKUPTRANSDIRNOTEXIST As Integer = ERRNO_BASE + 183

Public Const ERRMSG_CONFIRMFILE_FAILOPENFILE As String = "Failed opening confirm transaction file"
Public Const ERRNO_CONFIRMFILE_FAILOPENFILE As Integer = ERRNO_BASE + 184

Public Const ERRMSG_CONFIRMFILE_FAILREADHEADER As String = "Failed reading confirm transaction file header record"
Public Const ERRNO_CONFIRMFILE_FAILREADHEADER As Integer = ERRNO_BASE + 185

Public Const ERRMSG_CONFIRMFILE_FAILOPENTMPFILE As String = "Failed opening temporary confirm transaction file"
Public Const ERRNO_CONFIRMFILE_FAILOPENTMPFILE As Integer = ERRNO_BASE + 186

Public Const ERRMSG_CONFIRMFILE_WRITEDATAFILE As String = "Failed writing data to confirm transaction file"
Public Const ERRNO_CONFIRMFILE_WRITEDATAFILE As Integer = ERRNO_BASE + 187

Public Const ERRMSG_CONFIRMFILE_READDATAFILE As String = "Failed reading data from confirm transaction file"
Public Const ERRNO_CONFIRMFILE_READDATAFILE As Integer = ERRNO_BASE + 188

Public Const ERRMSG_CONFIRMFILE_ENCRYPTTRANS As String = "Failed encrypting confirm transaction record"
Public Const ERRNO_CONFIRMFILE_ENCRYPTTRANS As Integer = ERRNO_BASE + 189

Public Const ERRMSG_CONFIRMFILE_COPYTMPTOTRANS As String = "Failed copying temporary file to confirm transaction file"
Public Const ERRNO_CONFIRMFILE_COPYTMPTOTRANS As Integer = ERRNO_BASE + 190

Public Const ERRMSG_CONFIRMFILE_COPYTRANSTOBACKUP As String = "Failed copying confirm transaction file to backup location"
Public Const ERRNO_CONFIRMFILE_COPYTRANSTOBACKUP As Integer = ERRNO_BASE + 191

Public Const ERRMSG_CONFIRMFILE_DECRYPTTRANSREC As String = "Failed decrypting confirm transaction record"
Public Const ERRNO_CONFIRMFILE_DECRYPTTRANSREC As Integer = ERRNO_BASE + 192

''' <summary>
''' This is 30193. TOOFEWFIELDS has no TRANSFILE counterpart, so the +71 step between the two file
''' groups stops at DECRYPTTRANSREC (30192).
''' </summary>
Public Const ERRMSG_CONFIRMFILE_TOOFEWFIELDS As String = "Too few fields in confirm file record packet"
Public Const ERRNO_CONFIRMFILE_TOOFEWFIELDS As Integer = ERRNO_BASE + 193

''' <summary>
''' These are 30194, for a missing offline transaction file, and 30195, for a file that exists but
''' lacks the transaction.
''' </summary>
Public Const ERRMSG_OFFLINETX_FILENOTFOUND As String = "Offline transaction file not found"
Public Const ERRNO_OFFLINETX_FILENOTFOUND As Integer = ERRNO_BASE + 194

Public Const ERRMSG_OFFLINETX_TRANSNOTFOUND As String = "Offline transaction not found in offline transaction file"
Public Const ERRNO_OFFLINETX_TRANSNOTFOUND As Integer = ERRNO_BASE + 195

''' <summary>
''' The encryption key file codes are +196 to +200 (30196 to 30200). Their texts end with a full
''' stop, unlike most texts here, so adding text after one gives two sentences.
''' </summary>
Public Const ERRNO_ENCRYPTKEYFILE_FILENOTFOUND As Integer = ERRNO_BASE + 196
Public Const ERRMSG_ENCRYPTKEYFILE_FILENOTFOUND As String = "Encryption key file not found."
Public Const ERRNO_ENCRYPTKEYFILE_INVALIDKEYINDEX As Integer = ERRNO_BASE + 197
Public Const ERRMSG_ENCRYPTKEYFILE_INVALIDKEYINDEX As String = "Invalid encryption key index."
Public Const ERRNO_ENCRYPTKEYFILE_INVALIDKEYSIZE As Integer = ERRNO_BASE + 198
Public Const ERRMSG_ENCRYPTKEYFILE_INVALIDKEYSIZE As String = "Invalid encryption key size."
Public Const ERRNO_ENCRYPTKEYFILE_INVALIDEXPDATE As Integer = ERRNO_BASE + 199
Public Const ERRMSG_ENCRYPTKEYFILE_INVALIDEXPDATE As String = "Invaliid encryption expiry date."
''' <summary>
''' This is 30200. A key of zero length has its own code, separate from the key size check at 30198,
''' so a caller can report an empty key apart from a key of the wrong size.
''' </summary>
Public Const ERRNO_ENCRYPTKEYFILE_ZEROLENGTHKEY As Integer = ERRNO_BASE + 200
Public Const ERRMSG_ENCRYPTKEYFILE_ZEROLENGTHKEY As String = "Zero length encryption key."

''' <summary>
''' The public key codes are +201 to +203 (30201 to 30203). Both names spell INVALINUMFIELDS, so
''' that pair matches.
''' </summary>
Public Const ERRNO_PRPUBLICKEY_BREAKOUTFIELDS As Integer = ERRNO_BASE + 201
Public Const ERRMSG_PRPUBLICKEY_BREAKOUTFIELDS As String = "Failed breaking out public key response packet."
Public Const ERRNO_PRPUBLICKEY_INVALINUMFIELDS As Integer = ERRNO_BASE + 202
Public Const ERRMSG_PRPUBLICKEY_INVALINUMFIELDS As String = "Invalid number of fields in public key response packet."
Public Const ERRNO_PRPUBLICKEY_INVALIDEXPDATE As Integer = ERRNO_BASE + 203
Public Const ERRMSG_PRPUBLICKEY_INVALIDEXPDATE As String = "Invalid key expiry date in public key response packet."

''' <summary>
''' Top-up enquiry is +204 to +206 and top-up auth is +207 to +209. The two groups use the same
''' three suffixes, so the same suffix is 3 apart: BREAKPAYLOAD is 30205 and 30208.
''' </summary>
Public Const ERRNO_PRTOPUPENQUIRY_BUILDPAYLOAD As Integer = ERRNO_BASE + 204
Public Const ERRNO_PRTOPUPENQUIRY_BREAKPAYLOAD As Integer = ERRNO_BASE + 205
Public Const ERRNO_PRTOPUPENQUIRY_INVALIDNOFIELDS As Integer = ERRNO_BASE + 206
Public Const ERRMSG_PRTOPUPENQUIRY_BUILDPAYLOAD As String = "Error building topup enquiry payload packet"
Public Const ERRMSG_PRTOPUPENQUIRY_BREAKPAYLOAD As String = "Error breaking out topup enquiry response payload packet"
Public Const ERRMSG_PRTOPUPENQUIRY_INVALIDNOFIELDS As String = "Invalid number of fields in topup enquiry response payload packet"

Public Const ERRNO_PRTOPUPAUTH_BUILDPAYLOAD As Integer = ERRNO_BASE + 207
Public Const ERRNO_PRTOPUPAUTH_BREAKPAYLOAD As Integer = ERRNO_BASE + 208
Public Const ERRNO_PRTOPUPAUTH_INVALIDNOFIELDS As Integer = ERRNO_BASE + 209
Public Const ERRMSG_PRTOPUPAUTH_BUILDPAYLOAD As String = "Error building topup authorisation payload packet"
Public Const ERRMSG_PRTOPUPAUTH_BREAKPAYLOAD As String = "Error breaking out topup authorisation response payload packet"
Public Const ERRMSG_PRTOPUPAUTH_INVALIDNOFIELDS As String = "Invalid number of fields in topup authorisation response payload packet"

''' <summary>
''' These are 30210 and 30211. A third EVOUCHER code, CONFIGFILENOTFOUND, is at +249 (30249), far
''' from these two.
''' </summary>
Public Const ERRNO_EVOUCHER_GETTINGINFO As Integer = ERRNO_BASE + 210
Public Const ERRNO_EVOUCHER_INVALIDINFO As Integer = ERRNO_BASE + 211
''' <summary>
''' Both EVoucher texts end with a space, so anything appended directly is separated from the word
''' "line".
''' </summary>
Public Const ERRMSG_EVOUCHER_GETTINGINFO As String = "Error getting EVoucher info line "
Public Const ERRMSG_EVOUCHER_INVALIDINFO As String = "Invalid EVoucher info line "

''' <summary>
''' This is 30212. Its text is about finding an offline confirmation, under a prefix used nowhere
''' else in the module.
''' </summary>
Public Const ERRNO_DISCONNECTEDCONFIRM_NOTFOUND As Integer = ERRNO_BASE + 212
Public Const ERRMSG_DISCONNECTEDCONFIRM_NOTFOUND As String = "Failed finding offline confirmation"

''' <summary>
''' This is 30213, the build code for the activation request.
''' </summary>
Public Const ERRNO_ACTIVATION_FAILEDBUILDPACKET As Integer = ERRNO_BASE + 213
Public Const ERRMSG_ACTIVATION_FAILEDBUILDPACKET As String = "Failed building activation request payload packet"
Public Const ERRNO_ACTIVATION_BREAKOUTPAYLOAD As Integer = ERRNO_BASE + 214
Public Const ERRMSG_ACTIVATION_BREAKOUTPAYLOAD As String = "Failed breaking out activation response payload packet"
Public Const ERRNO_ACTIVATION_UNKNOWNRESPONSECODE As Integer = ERRNO_BASE + 214
Public Const ERRMSG_ACTIVATION_UNKNOWNRESPONSECODE As String = "Unknown response code in activation response payload packet"

''' <summary>
''' The PIN verification codes are +215 to +217 (30215 to 30217). Only the first has its text
''' declared above its number.
''' </summary>
Public Const ERRMSG_PRPINVERIFY_FAILEDBUILDPACKET As String = "Failed building pin verification request packet"
Public Const ERRNO_PRPINVERIFY_FAILEDBUILDPACKET As Integer = ERRNO_BASE + 215
Public Const ERRNO_PRPINVERIFY_BREAKOUTPAYLOAD As Integer = ERRNO_BASE + 216
Public Const ERRMSG_PRPINVERIFY_BREAKOUTPAYLOAD As String = "Failed breaking out pin verification response payload packet"
Public Const ERRNO_PRPINVERIFY_UNKNOWNRESPONSECODE As Integer = ERRNO_BASE + 217
Public Const ERRMSG_PRPINVERIFY_UNKNOWNRESPONSECODE As String = "Unknown response code in pin verification response payload packet"

''' <summary>
''' The fuel file codes are +218 to +225 (30218 to 30225). The record checks name a header record, a
''' version number record and a trailer record, three kinds in all, which fits the minimum of three
''' records stated in the 30219 text.
''' </summary>
Public Const ERRMSG_FUELFILE_CANTOPEN As String = "Failed opening fuel configuration file"
Public Const ERRNO_FUELFILE_CANTOPEN As Integer = ERRNO_BASE + 218
''' <summary>
''' This number and message are spelled FULEFILE, while the rest of the group uses FUELFILE. The
''' text tells the user that the fuel configuration file needs at least 3 records.
''' </summary>
Public Const ERRMSG_FULEFILE_INVALIDLINECOUNT As String = "Invalid number of records in fuel configuration file. Must be 3 records minimum."
Public Const ERRNO_FULEFILE_INVALIDLINECOUNT As Integer = ERRNO_BASE + 219
Public Const ERRMSG_FUELFILE_READRECORD As String = "Failed reading record from fule configuation file"
Public Const ERRNO_FUELFILE_READRECORD As Integer = ERRNO_BASE + 220
Public Const ERRMSG_FUELFILE_INVALIDHEADER As String = "Invalid header record in fuel configuration file"
Public Const ERRNO_FUELFILE_INVALIDHEADER As Integer = ERRNO_BASE + 221
Public Const ERRMSG_FUELFILE_INVALIDVERSIONREC As String = "Invalid version number record in fuel configuration file"
Public Const ERRNO_FUELFILE_INVALIDVERSIONREC As Integer = ERRNO_BASE + 222
Public Const ERRMSG_FUELFILE_INVALIDTRAILOR As String = "Invalid trailor record in fuel configuration file"
Public Const ERRNO_FUELFILE_INVALIDTRAILOR As Integer = ERRNO_BASE + 223
Public Const ERRMSG_FUELFILE_BREAKOUTRECORD As String = "Failed breaking out fule configuration file record"
Public Const ERRNO_FUELFILE_BREAKOUTRECORD As Integer = ERRNO_BASE + 224
Public Const ERRMSG_FUELFILE_INVALIDFIELDCOUNT As String = "Invalid number of fields in fuel configuration record"
Public Const ERRNO_FUELFILE_INVALIDFIELDCOUNT As Integer = ERRNO_BASE + 225

''' <summary>
''' The fuel check codes for bad input run from +226 to +231 (30226 to 30231): account code, country
''' code, registration, mileage, release code and PIN. Other FUELCHECK codes follow at +232 to +235
''' and +250.
''' </summary>
Public Const ERRMSG_FUELCHECK_INVALIDACCOUNTCODE As String = "Invalid account code"
Public Const ERRNO_FUELCHECK_INVALIDACCOUNTCODE As Integer = ERRNO_BASE + 226
Public Const ERRMSG_FUELCHECK_INVALIDCOUNTRYCODE As String = "Invalid country code"
Public Const ERRNO_FUELCHECK_INVALIDCOUNTRYCODE As Integer = ERRNO_BASE + 227
Public Const ERRMSG_FUELCHECK_INVALIDREGISTRATION As String = "Invalid registration"
Public Const ERRNO_FUELCHECK_INVALIDREGISTRATION As Integer = ERRNO_BASE + 228
Public Const ERRMSG_FUELCHECK_INVALIDMILAGE As String = "Invalid milage"
Public Const ERRNO_FUELCHECK_INVALIDMILAGE As Integer = ERRNO_BASE + 229
Public Const ERRMSG_FUELCHECK_INVALIDRELEASECODE As String = "Invalid release code"
Public Const ERRNO_FUELCHECK_INVALIDRELEASECODE As Integer = ERRNO_BASE + 230

Public Const ERRMSG_FUELCHECK_INVALIDPIN As String = "Invalid pin"
Public Const ERRNO_FUELCHECK_INVALIDPIN As Integer = ERRNO_BASE + 231
Public Const ERRNO_FUELCHECK_NOFUELPROCESSING As Integer = ERRNO_BASE + 232
Public Const ERRMSG_FUELCHECK_NOFUELPROCESSING As String = "Client not enabled for fuel processing"
Public Const ERRNO_FUELCHECK_DATAENTRYNOSUPPORTED As Integer = ERRNO_BASE + 233
Public Const ERRMSG_FUELCHECK_DATAENTRYNOSUPPORTED As String = "Data entry type not supported"
''' <summary>
''' This is 30234. PIN entry has four separate outcomes: a PIN that is not valid (30231), a timeout
''' (30234), a device failure (30235) and a cancel by the customer (30250). Each has its own text.
''' </summary>
Public Const ERRMSG_FUELCHECK_PINTIMEOUT As String = "Timed out waiting for pin entry"
Public Const ERRNO_FUELCHECK_PINTIMEOUT As Integer = ERRNO_BASE + 234
Public Const ERRMSG_FUELCHECK_GETPINFAILED As String = "Failed getting pin entry from device - possible problem with device"
Public Const ERRNO_FUELCHECK_GETPINFAILED As Integer = ERRNO_BASE + 235
Public Const ERRMSG_FUELCHECK_KEYEDENTRYPINBYPASS As String = "Pin bypass not allowed for keyed entry"
Public Const ERRNO_FUELCHECK_KEYEDENTRYPINBYPASS As Integer = ERRNO_BASE + 251
''' <summary>
''' This is 30236. Its text reports that the maximum amount of offline processing has been reached,
''' a count-based stop unlike the field checks in the same prefix.
''' </summary>
Public Const ERRMSG_OFFLINETX_MAXLIMITREACHED As String = "Maximum offline transaction processing reached"
Public Const ERRNO_OFFLINETX_MAXLIMITREACHED As Integer = ERRNO_BASE + 236
''' <summary>
''' The TFS codes run from +237 to +247. Save, receipt info, cancel and refund data each have a
''' break-out and field count pair (30237 to 30244). Confirm has build, break-out and field count
''' (30245 to 30247).
''' </summary>
Public Const ERRMSG_TFSSAVE_BREAKOUTPACKET As String = "Failed breaking out tfs save response packet"
Public Const ERRNO_TFSSAVE_BREAKOUTPACKET As Integer = ERRNO_BASE + 237
Public Const ERRMSG_TFSSAVE_TOOFEWFIELDS As String = "Too few fields in tfs save response packet"
Public Const ERRNO_TFSSAVE_TOOFEWFIELDS As Integer = ERRNO_BASE + 238

Public Const ERRMSG_TFSRECEIPTINFO_BREAKOUTPAYLOAD As String = "Failed breaking out tfs receipt info response"
Public Const ERRNO_TFSRECEIPTINFO_BREAKOUTPAYLOAD As Integer = ERRNO_BASE + 239
Public Const ERRMSG_TFSRECEIPTINFO_TOOFEWFIELDS As String = "Too few fields in tfs receipt info response"
Public Const ERRNO_TFSRECEIPTINFO_TOOFEWFIELDS As Integer = ERRNO_BASE + 240
Public Const ERRMSG_TFSCANCEL_BREAKOUTPAYLOAD As String = "Failed breaking out tfs cancel response"
Public Const ERRNO_TFSCANCEL_BREAKOUTPAYLOAD As Integer = ERRNO_BASE + 241
Public Const ERRMSG_TFSCANCEL_TOOFEWFIELDS As String = "Too few fields in tfs cancel response packet"
Public Const ERRNO_TFSCANCEL_TOOFEWFIELDS As Integer = ERRNO_BASE + 242
Public Const ERRMSG_TFSREFUNDDATA_BREAKOUTPAYLOAD As String = "Failed breaking out tfs refund data response packet"
Public Const ERRNO_TFSREFUNDDATA_BREAKOUTPAYLOAD As Integer = ERRNO_BASE + 243
Public Const ERRMSG_TFSREFUNDDATA_TOOFEWFIELDS As String = "Too few fields in tfs refund data response packet"
Public Const ERRNO_TFSREFUNDDATA_TOOFEWFIELDS As Integer = ERRNO_BASE + 244
Public Const ERRMSG_TFSCONFIRM_BUILDPACKET As String = "Failed building tfs confirm packet"
Public Const ERRNO_TFSCONFIRM_BUILDPACKET As Integer = ERRNO_BASE + 245
Public Const ERRMSG_TFSCONFIRM_BREAKOUTPACKET As String = "Failed breaing out tfs confrim packet"
Public Const ERRNO_TFSCONFIRM_BREAKOUTPACKET As Integer = ERRNO_BASE + 246
Public Const ERRMSG_TFSCONFIRM_TOOFEWFIELDS As String = "Too few fields in tfs confirm response packet"
Public Const ERRNO_TFSCONFIRM_TOOFEWFIELDS As Integer = ERRNO_BASE + 247
''' <summary>
''' This is 30248, for reading the offline configuration file. ERRNO_OFFLINETX_CONFIGFAILURE (30122)
''' also concerns that file, but its text points at the settings in it.
''' </summary>
Public Const ERRMSG_OFFLINETX_READFILEFAILURE As String = "Failed reading offline configuration file"
Public Const ERRNO_OFFLINETX_READFILEFAILURE As Integer = ERRNO_BASE + 248
Public Const ERRMSG_EVOUCHER_CONFIGFILENOTFOUND As String = "EVoucher configuration file not found"
Public Const ERRNO_EVOUCHER_CONFIGFILENOTFOUND As Integer = ERRNO_BASE + 249
Public Const ERRMSG_FUELCHECK_PINENTRYCANCELLED As String = "Pin entry cancelled by customer"
Public Const ERRNO_FUELCHECK_PINENTRYCANCELLED As Integer = ERRNO_BASE + 250

Public Const ERRMSG_FUELBALANCE_BUILDPAYLOAD As String = "Failed building fuel card balance payload"
Public Const ERRNO_FUELBALANCE_BUILDPAYLOAD As Integer = ERRNO_BASE + 251
Public Const ERRMSG_FUELBALANCE_BREAKOUTPACKET As String = "Failed breaking out fuel card balance payload"
Public Const ERRNO_FUELBALANCE_BREAKOUTPACKET As Integer = ERRNO_BASE + 252
Public Const ERRMSG_FUELBALANCE_TOOFEWFIELDS As String = "Too few fields in fuel card balacse response payload"
Public Const ERRNO_FUELBALANCE_TOOFEWFIELDS As Integer = ERRNO_BASE + 253

''' <summary>
''' "(ResponseCode=None)" is fixed text inside the constant, not a value filled in at run time.
''' </summary>
Public Const ERRMSG_PRAUTH_NORESPONSECODE As String = "Failed processing transaction (ResponseCode=None)"
Public Const ERRNO_PRAUTH_NORESPONSECODE As Integer = ERRNO_BASE + 254

''' <summary>
''' The card token codes are +255 to +257 (30255 to 30257). In offset order they are build, field
''' count, then break-out.
''' </summary>
Public Const ERRNO_CARDTOKEN_BUILDPAYLOAD As Integer = ERRNO_BASE + 255
Public Const ERRMSG_CARDTOKEN_BUILDPAYLOAD As String = "Failed building card token payload"
Public Const ERRNO_CARDTOKEN_TOOFEWFIELDS As Integer = ERRNO_BASE + 256
Public Const ERRMSG_CARDTOKEN_TOOFEWFIELDS As String = "Too few fields in card token payload response"
Public Const ERRNO_CARDTOKEN_BREAKOUTPAYLOAD As Integer = ERRNO_BASE + 257
Public Const ERRMSG_CARDTOKEN_BREAKOUTPAYLOAD As String = "Failed breaking out card token payload response"

''' <summary>
''' This one is Long, unlike its Integer neighbours. Its value is still 30258, but any non-constant
''' arithmetic with it produces a Long. Under Option Strict On, that result needs an explicit
''' conversion before it can go into an Integer.
''' </summary>
Public Const ERRNO_CARDTOKEN_OFFLINETXNNOTALLOWED As Long = ERRNO_BASE + 258
Public Const ERRMSG_CARDTOKEN_OFFLINETXNNOTALLOWED As String = "Token transaction not allowed in offline mode"

''' <summary>
''' The number is spelled TIMOUT and its message TIMEOUT_MAZREADTIMEOUT, so swapping the prefix does
''' not pair them. Like the numbers from 732 onward, it is declared Long.
''' </summary>
Public Const ERRNO_TIMOUT_MAXREADTIMEOUT As Long = ERRNO_BASE + 259
Public Const ERRMSG_TIMEOUT_MAZREADTIMEOUT As String = "Max serial or tcpip read time out has been reached"

Public Const ERRNO_FUEL_PRODUCTINFO As Long = ERRNO_BASE + 260
Public Const ERRMSG_FUEL_PRODUCTINFO As String = "Product information string value is invalid"
''' <summary>
''' Its text states a rule: the sale amount must equal the sum of the fuel product values. For
''' example, products of 10.00 and 5.50 need a sale amount of 15.50, and anything else is reported
''' with 30261.
''' </summary>
Public Const ERRMSG_FUEL_INVALIDAMOUNT As String = "Sale amount field does not equal sum of fuel product values"
Public Const ERRNO_FUEL_INVALIDAMOUNT As Long = ERRNO_BASE + 261

''' <summary>
''' This is 30262, declared Long like its neighbours from +258. The Integer type comes back at +270,
''' so the declared type follows each line and not an offset range.
''' </summary>
Public Const ERRMSG_STARTTXN_RESPCODEINVALID As String = "Invalid response code in start transaction response packet"
Public Const ERRNO_STARTTXN_RESPCODEINVALID As Long = ERRNO_BASE + 262

Public Const ERRMSG_PRPAYLOADPACKET_BREAKNOTIFYCONFIRM As String = "Error breaking Smart Manager notify confirm packet"
''' <summary>
''' This is 30317, declared among +262 to +269. Offsets +263 to +266 are used nowhere in this
''' module.
''' </summary>
Public Const ERRNO_PRPAYLOADPACKET_BREAKNOTIFYCONFIRM As Long = ERRNO_BASE + 317

Public Const ERRMSG_PRPAYLOADPACKET_BUILDSTARTTRANSACTION As String = "Error building Smart Manager strat transaction packet"
''' <summary>
''' These are 30267 to 30269, all Long. Start transaction has build and break-out codes, and the DCC
''' prompt has a break-out code only.
''' </summary>
Public Const ERRNO_PRPAYLOADPACKET_BUILDSTARTTRANSACTION As Long = ERRNO_BASE + 267

Public Const ERRMSG_PRPAYLOADPACKET_BREAKSTARTTRANSACTION As String = "Error breaking Smart Manager start transaction packet"
Public Const ERRNO_PRPAYLOADPACKET_BREAKSTARTTRANSACTION As Long = ERRNO_BASE + 268

Public Const ERRMSG_PRPAYLOADPACKET_BREAKDCCPROMPT As String = "Error breaking dcc prompt packet"
Public Const ERRNO_PRPAYLOADPACKET_BREAKDCCPROMPT As Long = ERRNO_BASE + 269

Public Const ERRMSG_PRPAYMENTSTATUS_TOOFEWFIELDS As String = "Too few fields in Payment Status response packet"
Public Const ERRNO_PRPAYMENTSTATUS_TOOFEWFIELDS As Integer = ERRNO_BASE + 270

Public Const ERRMSG_PRPAYMENT_INVALIDFIELDVALUE As String = "Invalid payment field value"
Public Const ERRNO_PRPAYMENT_INVALIDFIELDVALUE As Integer = ERRNO_BASE + 271

''' <summary>
''' These are 30272 and 30273, the general get data codes. The per-field get data codes follow at
''' +274, with more declared further down: supplementary id at +286 and vehicle code at +308.
''' </summary>
Public Const ERRMSG_SMGETDATA_INVALIDFIELDSCOUNTRESPONSE As String = "Invalid number of fields in get data response packet"
Public Const ERRNO_SMGETDATA_INVALIDFIELDSCOUNTRESPONSE As Integer = ERRNO_BASE + 272

Public Const ERRMSG_SMGETDATA_FAILEDGETTINGDATAFROMPED As String = "Failed getting data entry on ped"
Public Const ERRNO_SMGETDATA_FAILEDGETTINGDATAFROMPED As Integer = ERRNO_BASE + 273

''' <summary>
''' No ERRNO_OFFLINETX_TAPPEDENTRYNOTSUPPORTED is declared, unlike the keyed, magstripe and chip
''' texts, which pair with 14400, 14500 and 14600.
''' </summary>
Public Const ERRMSG_OFFLINETX_TAPPEDENTRYNOTSUPPORTED As String = "TAPPED ENTRY NOT SUPPORTED ON THIS CARD"

''' <summary>
''' The messages for these codes are declared as one block, and their numbers follow in the same
''' order: +274 for EXIRYDATE through +283 for ADDITIONALINFO. Pairing is by name, so when adding
''' one, add to both lists.
''' </summary>
Public Const ERRMSG_SMGETDATA_EXIRYDATE As String = "Failed getting expiry date entered"
Public Const ERRMSG_SMGETDATA_STARTDATE As String = "Failed getting start date entered"
Public Const ERRMSG_SMGETDATA_CV2 As String = "Failed getting cv2 entered"
Public Const ERRMSG_SMGETDATA_ISSUENUMBER As String = "Failed getting issue number entered"
Public Const ERRMSG_SMGETDATA_MILEAGE As String = "Failed getting mileage entered"
Public Const ERRMSG_SMGETDATA_REGISTRATION As String = "Failed getting registration entered"
Public Const ERRMSG_SMGETDATA_ADDRESSDIGITS As String = "Failed getting address digits entered"
Public Const ERRMSG_SMGETDATA_POSTCODE As String = "Failed getting postcode entered"
Public Const ERRMSG_SMGETDATA_CLIENTREFERENCE As String = "Failed getting clientreference entered"
Public Const ERRMSG_SMGETDATA_ADDITIONALINFO As String = "Failed getting Additional Info entered"

Public Const ERRNO_SMGETDATA_EXIRYDATE As Integer = ERRNO_BASE + 274
Public Const ERRNO_SMGETDATA_STARTDATE As Integer = ERRNO_BASE + 275
Public Const ERRNO_SMGETDATA_CV2 As Integer = ERRNO_BASE + 276
Public Const ERRNO_SMGETDATA_ISSUENUMBER As Integer = ERRNO_BASE + 277
Public Const ERRNO_SMGETDATA_MILEAGE As Integer = ERRNO_BASE + 278
Public Const ERRNO_SMGETDATA_REGISTRATION As Integer = ERRNO_BASE + 279
Public Const ERRNO_SMGETDATA_ADDRESSDIGITS As Integer = ERRNO_BASE + 280
Public Const ERRNO_SMGETDATA_POSTCODE As Integer = ERRNO_BASE + 281
Public Const ERRNO_SMGETDATA_CLIENTREFERENCE As Integer = ERRNO_BASE + 282
Public Const ERRNO_SMGETDATA_ADDITIONALINFO As Integer = ERRNO_BASE + 283

''' <summary>
''' No ERRMSG_ text in this module shares the suffix UNECNRYPTEDID or WORKORDER, so only the numbers
''' exist for these two get data fields.
''' </summary>
Public Const ERRNO_SMGETDATA_UNECNRYPTEDID As Integer = ERRNO_BASE + 284
Public Const ERRNO_SMGETDATA_WORKORDER As Integer = ERRNO_BASE + 285

Public Const ERRMSG_PAYROUTERADMIN_INVALIDRESPONSECODE As String = "Payrouter admin function not authorised"
Public Const ERRNO_PAYROUTERADMIN_INVALIDRESPONSECODE As Integer = ERRNO_BASE + 282

Public Const ERRMSG_SMCHIPFUELREQ_INVALIDFIELDSCOUNTRESPONSE As String = "Invalid number of fields in chip fuel requirement response packet"
Public Const ERRNO_SMCHIPFUELREQ_INVALIDFIELDSCOUNTRESPONSE As Integer = ERRNO_BASE + 283

Public Const ERRMSG_ALLSTAR_INVALIDVALIDATIONDATA As String = "Invalid allstar validation data"
Public Const ERRNO_ALLSTAR_INVALIDVALIDATIONDATA As Integer = ERRNO_BASE + 284

Public Const ERRMSG_ALLSTAR_INVALIDDATTIMERESTRICT As String = "Invalid allstar date/time restriction"
Public Const ERRNO_ALLSTAR_INVALIDDATTIMERESTRICT As Integer = ERRNO_BASE + 285

''' <summary>
''' This is 30286. It is another get data field code, declared apart from the block of ten above, so
''' a list of get data fields needs this line and the vehicle code line as well.
''' </summary>
Public Const ERRMSG_SMGETDATA_SUPPLEMENTARYID As String = "Failed getting supplementary id entered"
Public Const ERRNO_SMGETDATA_SUPPLEMENTARYID As Integer = ERRNO_BASE + 286

Public Const ERRMSG_TFSVALIDPRODUCT_INVALIDPRODUCTCODE As String = "Invalid tax free product code"
Public Const ERRNO_TFSVALIDPRODUCT_INVALIDPRODUCTCODE As Integer = ERRNO_BASE + 287

''' <summary>
''' Rendered receipt (30288), TF product info (30289) and TF token lookup (30290) each have only a
''' field count code, with no build or break-out code.
''' </summary>
Public Const ERRMSG_RENDEREDRECEIPT_INVALIDFIELDCOUNT As String = "Invalid number of fields in rendered receipt response packet"
Public Const ERRNO_RENDEREDRECEIPT_INVALIDFIELDCOUNT As Integer = ERRNO_BASE + 288

Public Const ERRMSG_TFPRODUCTINFO_INVALIDFIELDCOUNT As String = "Invalid number of fields in tf product info response packet"
Public Const ERRNO_TFPRODUCTINFO_INVALIDFIELDCOUNT As Integer = ERRNO_BASE + 289

Public Const ERRMSG_TFTOKENLOOKUP_INVALIDFIELDCOUNT As String = "Invalid number of fields in tf token lookup response packet"
Public Const ERRNO_TFTOKENLOOKUP_INVALIDFIELDCOUNT As Integer = ERRNO_BASE + 290

''' <summary>
''' These are 30291 for the ped referral response and 30292 and 30293 for ped device info. The
''' second device info code is for failing to get the info from the ped at all.
''' </summary>
Public Const ERRMSG_PEDREFERRAL_INVALIDFIELDCOUNT As String = "Invalid number of fields in ped referral response packet"
Public Const ERRNO_PEDREFERRAL_INVALIDFIELDCOUNT As Integer = ERRNO_BASE + 291

Public Const ERRMSG_PEDDEVICEINFO_INVALIDFIELDCOUNT As String = "Invalid number of fields in ped devioe info response packet"
Public Const ERRNO_PEDDEVICEINFO_INVALIDFIELDCOUNT As Integer = ERRNO_BASE + 292

Public Const ERRMSG_PEDDEVICEINFO_FAILEDGETTINGDEVICEINFO As String = "Failed getting device info from Ped"
Public Const ERRNO_PEDDEVICEINFO_FAILEDGETTINGDEVICEINFO As Integer = ERRNO_BASE + 293

''' <summary>
''' This is 30318, the highest ERRNO_BASE offset in the module, so a new offset has to be above +318
''' to clear every existing one.
''' </summary>
Public Const ERRMSG_PREAUTHINFO_BUILDPACKET As String = "Failed build preauth info request packet"
Public Const ERRNO_PREAUTHINFO_BUILDPACKET As Integer = ERRNO_BASE + 318

''' <summary>
''' The text states the rule for this response: its field count must equal the request's field
''' count. The Bulk Pan and Barcode texts below state the same rule.
''' </summary>
Public Const ERRMSG_BULKTOKEN_INVALIDFIELDCOUNT As String = "Field count of Get Bulk Token response packet does not match with field count of request packet"
''' <summary>
''' Bulk token, bulk pan and barcode are 30294 to 30296. Their texts require the response field
''' count to equal the request count, so both too many and too few fields give these codes.
''' </summary>
Public Const ERRNO_BULKTOKEN_INVALIDFIELDCOUNT As Integer = ERRNO_BASE + 294

Public Const ERRMSG_BULKPAN_INVALIDFIELDCOUNT As String = "Field count of Get Bulk Pan response packet does not match with field count of request packet"
Public Const ERRNO_BULKPAN_INVALIDFIELDCOUNT As Integer = ERRNO_BASE + 295

Public Const ERRMSG_BARCODE_INVALIDFIELDCOUNT As String = "Field count of Barcode response packet does not match with field count of request packet"
Public Const ERRNO_BARCODE_INVALIDFIELDCOUNT As Integer = ERRNO_BASE + 296

''' <summary>
''' This is 30298. Offset +297 is used nowhere in this module.
''' </summary>
Public Const ERRMSG_PRPAYLOADPACKET_CONTACTLESSINFOINVALIDNOFIELDS As String = "Invalid number of fields in Smart Manager contactess info response packet"
Public Const ERRNO_PRPAYLOADPACKET_CONTACTLESSINFOINVALIDNOFIELDS As Integer = ERRNO_BASE + 298

Public Const ERRMSG_EMV_CONFIGUPDATE As String = "Failed updating EMV Config"
Public Const ERRNO_EMV_CONFIGUPDATE As Integer = ERRNO_BASE + 299

Public Const ERRMSG_CERTVALIDATION_INVALIDFIELDCOUNT As String = "Invalid number of fields in Certificate validation response packet"
Public Const ERRNO_CERTVALIDATION_INVALIDFIELDCOUNT As Integer = ERRNO_BASE + 300

''' <summary>
''' This is 30301. Its text is about an EMV config request packet, not a response, unlike most field
''' count codes here.
''' </summary>
Public Const ERRMSG_CONFIGREQUEST_INVALIDFIELDCOUNT As String = "Invalid number of fields in EMV Config request packet"
''' <summary>
''' The number name has a double underscore before INVALIDFIELDCOUNT, while its message name has a
''' single one.
''' </summary>
Public Const ERRNO_CONFIGREQUEST__INVALIDFIELDCOUNT As Integer = ERRNO_BASE + 301

''' <summary>
''' These are 30302 and 30303. The second uses the prefix OFFLINE rather than OFFLINETX, so a search
''' for OFFLINETX misses it.
''' </summary>
Public Const ERRMSG_FUEL_OFFLINENOTALLOWED As String = "Offline fuel card processing is not allowed"
Public Const ERRNO_FUEL_OFFLINENOTALLOWED As Integer = ERRNO_BASE + 302

Public Const ERRMSG_OFFLINE_FALLBACKNOTALLOWED As String = "Fallback not allowed in offline mode"
Public Const ERRNO_OFFLINE_FALLBACKNOTALLOWED As Integer = ERRNO_BASE + 303


''' <summary>
''' This is 30304. Together with ERRNO_BARCODE_INVALIDFIELDCOUNT (30296), these are the two BARCODE
''' codes: one for opening the scanner and one for the response field count.
''' </summary>
Public Const ERRMSG_BARCODE_OPENSCANNERFAILED As String = "Open scanner failed"
Public Const ERRNO_BARCODE_OPENSCANNERFAILED As Integer = ERRNO_BASE + 304

Public Const ERRMSG_FUEL_FUELMISCONFIGURATION As String = "Misconfigured fuel settings - check configuration"
Public Const ERRNO_FUEL_FUELMISCONFIGURATION As Integer = ERRNO_BASE + 305

''' <summary>
''' This is 30306. KT appears in both the number name and the text name of this pair, so swapping
''' the prefix pairs them.
''' </summary>
Public Const ERRMSG_PRPAYLOADPACKET_BREAKOUTPETROLPRODUCTINFOKT As String = "Error breaking out Petrol Product Info response packet"
Public Const ERRNO_PRPAYLOADPACKET_BREAKOUTPETROLPRODUCTINFOKT As Integer = ERRNO_BASE + 306

Public Const ERRMSG_PRPAYLOADPACKET_PETROLPRODUCTINFOTOOFEWFIELDS As String = "Too few fields in Petrol Product Info response packet"
''' <summary>
''' The number name has KT before TOOFEWFIELDS and its message name does not. The Terminal
''' Instruction pair below follows the same pattern.
''' </summary>
Public Const ERRNO_PRPAYLOADPACKET_PETROLPRODUCTINFOKTTOOFEWFIELDS As Integer = ERRNO_BASE + 307

Public Const ERRMSG_SMGETDATA_VEHICLECODE As String = "Failed getting vehicle code entered"
Public Const ERRNO_SMGETDATA_VEHICLECODE As Integer = ERRNO_BASE + 308

''' <summary>
''' This is 30309. As with the petrol product info break-out code, KT is in both names here, so this
''' pair matches.
''' </summary>
Public Const ERRMSG_PRPAYLOADPACKET_BREAKOUTTERMINALINSTRUCTIONKT As String = "Error breaking out Terminal Instruction response packet"
Public Const ERRNO_PRPAYLOADPACKET_BREAKOUTTERMINALINSTRUCTIONKT As Integer = ERRNO_BASE + 309

Public Const ERRMSG_PRPAYLOADPACKET_TERMINALINSTRUCTIONTOOFEWFIELDS As String = "Too few fields in Terminal Instruction response packet"
Public Const ERRNO_PRPAYLOADPACKET_TERMINALINSTRUCTIONKTTOOFEWFIELDS As Integer = ERRNO_BASE + 310

Public Const ERRMSG_GRATUITY_REQUEST_ERROR As String = "Error Occured in calling Gratuity Request to Ped"
Public Const ERRNO_GRATUITY_REQUEST_ERROR As Integer = ERRNO_BASE + 311

Public Const ERRMSG_ERRORRESPONSE_BREAKOUTPAYLOAD As String = "Failed breaking out Error response packet"
''' <summary>
''' The number ends in BREAKOUT_ERROR but its message ends in BREAKOUTPAYLOAD, so swapping the
''' prefix does not pair them.
''' </summary>
Public Const ERRNO_ERRORRESPONSE_BREAKOUT_ERROR As Integer = ERRNO_BASE + 312

''' <summary>
''' This is 30313, for a field count that does not match in an error response packet.
''' </summary>
Public Const ERRMSG_ERRORRESPONSE_INVALIDFIELDCOUNT As String = "Invalid number of fields in Error response packet"
Public Const ERRNO_ERRORRESPONSE_INVALIDFIELDCOUNT As Integer = ERRNO_BASE + 313

''' <summary>
''' The protocol version in this text, and 8.7 in the preauth status text below, is part of the
''' literal string and not built from a version value. If the version changes, the string must be
''' edited by hand.
''' </summary>
Public Const ERRMSG_GETDATAREQUEST_CASHBACKPROMPT As String = "Cashback prompt not supported for SmartManager protocol version less than 8.1"
''' <summary>
''' This is 30314. By its text, 8.1 is the lowest protocol version that supports the cashback
''' prompt: 8.0 gets this error, and 8.1 or above does not.
''' </summary>
Public Const ERRNO_GETDATAREQUEST_CASHBACKPROMPT As Integer = ERRNO_BASE + 314


Public Const ERRMSG_PREAUTHSTATUS_REQUEST As String = "Preauth status request not supported for payrouter protocol version less than 8.7"
Public Const ERRNO_PREAUTHSTATUS_REQUEST As Integer = ERRNO_BASE + 315

''' <summary>
''' This is 30316, for a field count that does not match in a donation enquiry response.
''' </summary>
Public Const ERRMSG_DONATIONENQUIRY_INVALIDFIELDCOUNT As String = "Invalid number of fields in donation enquiry response packet"
Public Const ERRNO_DONATIONENQUIRY_INVALIDFIELDCOUNT As Integer = ERRNO_BASE + 316

Public Const ERRMSG_DONATIONPROMPT_REQUEST_ERROR As String = "Error Occured in calling Donation prompt Request to Ped"
Public Const ERRNO_DONATIONPROMPT_REQUEST_ERROR As Integer = ERRNO_BASE + 311

Public Const ERRMSG_DONATIONPROMPT_INVALIDFIELDCOUNT As String = "Invalid number of fields in donation prompt response packet"
Public Const ERRNO_DONATIONPROMPT_INVALIDFIELDCOUNT As Integer = ERRNO_BASE + 312

End Module
