''' <summary>
''' A Module declared with no access modifier is Friend. These Public constants are therefore
''' visible only inside this assembly. Within the assembly they can be used by bare name wherever
''' this namespace is in scope or imported.
''' </summary>
Module PRClientError

#Region "General Erorrs (301**)"

    'PayRouter General error number
    Public Const ERRNO_PAYROUTERGENERAL As Integer = 99999


    'Swipe At Till Error
    Public Const ERRNO_PRSWIPEATTILL As Short = &H2F44
    ''' <summary>
    ''' 16800 is written in decimal, unlike the hex value on the line above. No ERRMSG_ constant in
    ''' this module pairs with it or with ERRNO_PRSWIPEATTILL.
    ''' </summary>
    Public Const ERRNO_PRCARDMUSTBECHIPPED As Short = 16800

    ''' <summary>
    ''' &amp;H7530 is 30000. The hex-written codes in this module start here and use every value up
    ''' to &amp;H7604 (30212) with no gap, so the next value above the run is &amp;H7605. The run
    ''' includes the shared pair &amp;H758D and &amp;H758E.
    ''' </summary>
    Public Const ERRNO_BASE As Short = &H7530
    ''' <summary>
    ''' This equals ERRNO_BASE, so a handler that tests for the base value also matches a trapped
    ''' error. It is Short while the codes after it are Integer. Short widens to Integer, so
    ''' comparing it with an Integer error number still works.
    ''' </summary>
    Public Const ERRNO_GENERAL_TRAPPEDERROR As Short = &H7530
    ''' <summary>
    ''' &amp;H7531 to &amp;H7537 are 30001 to 30007. The region heading says 301**, but the values
    ''' are in the 300xx range.
    ''' </summary>
    Public Const ERRNO_GENERAL_TERMINATE As Integer = &H7531
    ''' <summary>
    ''' &amp;H7532 is 30002, which is ERRNO_BASE plus 2. Any hex-written code below can be read as
    ''' an offset from ERRNO_BASE in the same way. For example, &amp;H7604 minus &amp;H7530 is
    ''' &amp;HD4, an offset of 212.
    ''' </summary>
    Public Const ERRNO_GENERAL_GOTUNEXPECTEDPKT As Integer = &H7532
    ''' <summary>
    ''' COMMSOBJNOTCREATED (30003) and CREATECOMMSOBJFAILED (30004) are two different states: the
    ''' object does not exist yet, or creating it was tried and failed. Their texts below keep the
    ''' same split, so a handler that picks a message has to match the exact number.
    ''' </summary>
    Public Const ERRNO_GENERAL_COMMSOBJNOTCREATED As Integer = &H7533
    Public Const ERRNO_GENERAL_CREATECOMMSOBJFAILED As Integer = &H7534
    ''' <summary>
    ''' DESTROYCOMMSOBJFAILED (30005) is the teardown code, one above the create failure. A range
    ''' test meant to catch any comms-object failure would need to cover 30003 to 30005 inclusive.
    ''' </summary>
    Public Const ERRNO_GENERAL_DESTROYCOMMSOBJFAILED As Integer = &H7535
    ''' <summary>
    ''' 30006 here and 30007 on the next line describe opposite login states.
    ''' ERRNO_PRPASSWORD_CURRENTLYLOGGEDIN (30043) has similar wording but a different value, so a
    ''' check against 30007 does not catch it.
    ''' </summary>
    Public Const ERRNO_GENERAL_CLIENTNOTLOGGEDIN As Integer = &H7536
    Public Const ERRNO_GENERAL_CLIENTCURRENTLYLOGGEDIN As Integer = &H7537

    ''' <summary>
    ''' An ERRMSG_ constant is tied to an ERRNO_ constant only by the suffix they share after the
    ''' prefix. Nothing in the module links them, and none of the strings contains its number, so
    ''' code that reports both must name both constants.
    ''' </summary>
    Public Const ERRMSG_GENERAL_COMMSOBJNOTCREATED As String = "Communications object not created. Must start client"
    Public Const ERRMSG_GENERAL_CREATECOMMSOBJFAILED As String = "Failed creating communications object"
    Public Const ERRMSG_GENERAL_DESTROYCOMMSOBJFAILED As String = "Failed destroying communications object"
    Public Const ERRMSG_GENERAL_CLIENTNOTLOGGEDIN As String = "Client not currently logged into PayRouter"

    ''' <summary>
    ''' The message lines in this region are not in the same order as the number lines. TERMINATE
    ''' has the lowest number (30001) but its text comes after the comms-object texts, so pairs must
    ''' be matched by name, not by position.
    ''' </summary>
    Public Const ERRMSG_GENERAL_TERMINATE As String = "Connection to PayRouter closed"
    Public Const ERRMSG_GENERAL_GOTUNEXPECTEDPKT As String = "Got unexpected packet from PayRouter"
    Public Const ERRMSG_GENERAL_CLIENTCURRENTLYLOGGEDIN As String = "Client is currently logged into PayRouter"

#End Region

#Region "Socket Error Messages (301**)"

    ''' <summary>
    ''' &amp;H7538 to &amp;H753F are 30008 to 30015.
    ''' </summary>
    Public Const ERRNO_SOCKET_STARTUPWSA As Integer = &H7538
    ''' <summary>
    ''' CREATESOCKET is 30009, RESOLVE2REMOTEPORT 30010 and TIMEOUTCONNECT 30011. Together with
    ''' STARTUPWSA at 30008, the numbers rise in the same order as the startup, create, resolve and
    ''' connect texts below.
    ''' </summary>
    Public Const ERRNO_SOCKET_CREATESOCKET As Integer = &H7539
    Public Const ERRNO_SOCKET_RESOLVE2REMOTEPORT As Integer = &H753A
    Public Const ERRNO_SOCKET_TIMEOUTCONNECT As Integer = &H753B
    ''' <summary>
    ''' CLOSESOCKET is 30012. READ (30013), SENDDATA (30014) and READNUMBYTES (30015) follow it.
    ''' READ and READNUMBYTES are separate codes with separate texts, so a handler that matches only
    ''' 30013 misses the failure reported as reading n bytes.
    ''' </summary>
    Public Const ERRNO_SOCKET_CLOSESOCKET As Integer = &H753C
    Public Const ERRNO_SOCKET_READ As Integer = &H753D
    Public Const ERRNO_SOCKET_SENDDATA As Integer = &H753E
    Public Const ERRNO_SOCKET_READNUMBYTES As Integer = &H753F
    ''' <summary>
    ''' &amp;H757A (30074) sits between the session code &amp;H7579 and the TermClient code
    ''' &amp;H757B. It is not next to the other socket codes, which run from 30008 to 30015, so a
    ''' range test over the socket block would miss it.
    ''' </summary>
    Public Const ERRNO_SOCKET_RESOLVEHOSTNAME As Integer = &H757A

    ''' <summary>
    ''' This text quotes the Windows Sockets startup call by name, so that call name reaches
    ''' wherever the message is displayed or logged.
    ''' </summary>
    Public Const ERRMSG_SOCKET_STARTUPWSA As String = "Windows sockets failed to start (WSAStartUp() Failed)"
    Public Const ERRMSG_SOCKET_CREATESOCKET As String = "Failed to create socket"
    Public Const ERRMSG_SOCKET_RESOLVE2REMOTEPORT As String = "Failed to resolve to remote port number"
    Public Const ERRMSG_SOCKET_TIMEOUTCONNECT As String = "Timed out waiting for connection to remote machine"
    Public Const ERRMSG_SOCKET_CLOSESOCKET As String = "Failed closing socket"
    Public Const ERRMSG_SOCKET_READ As String = "Failed reading from socket"
    Public Const ERRMSG_SOCKET_SENDDATA As String = "Failed sending data to socket"
    ''' <summary>
    ''' The "n" in this text is a literal letter, not a placeholder. The string has no
    ''' composite-format marker such as {0}, so String.Format leaves it unchanged, and a byte count
    ''' has to be appended by the caller.
    ''' </summary>
    Public Const ERRMSG_SOCKET_READNUMBYTES As String = "Failed reading n bytes from socket"
    ''' <summary>
    ''' This text is grouped with the other socket texts, but its number is 30074, far from theirs.
    ''' Grouping by region and grouping by numeric range therefore give different sets of socket
    ''' failures.
    ''' </summary>
    Public Const ERRMSG_SOCKET_RESOLVEHOSTNAME As String = "Unable to resolve host name"

#End Region

#Region "PayRouter Header Error Messages (302**)"

    ''' <summary>
    ''' &amp;H7540 to &amp;H7542 are 30016 to 30018.
    ''' </summary>
    Public Const ERRNO_PRHEADERPKT_BUILDPACKET As Integer = &H7540
    ''' <summary>
    ''' The header block runs build (30016), field count (30017), break out (30018). The first code
    ''' covers the outgoing packet and the other two cover parsing, as the texts below show.
    ''' </summary>
    Public Const ERRNO_PRHEADERPKT_INVALINOFIELDS As Integer = &H7541
    Public Const ERRNO_PRHEADERPKT_BREAKOUTHDR As Integer = &H7542

    ''' <summary>
    ''' The header texts are listed as break out, build, field count. The numbers run build, field
    ''' count, break out, so list order and number order differ in this block.
    ''' </summary>
    Public Const ERRMSG_PRHEADERPKT_BREAKOUTHDR As String = "Error breaking out PayRouter header packet"
    Public Const ERRMSG_PRHEADERPKT_BUILDPACKET As String = "Error building Payrouter header packet"
    Public Const ERRMSG_PRHEADERPKT_INVALINOFIELDS As String = "Invalid number of field in PayRouter header packet"

#End Region

#Region "PayRouter Batch Error Messages (302**)"

    ''' <summary>
    ''' &amp;H7543 to &amp;H7548 are 30019 to 30024.
    ''' </summary>
    Public Const ERRNO_PRBATCH_BUILDBATCHPAYLOAD As Integer = &H7543
    ''' <summary>
    ''' Batch and batch-enquiry codes are interleaved: 30019 build batch, 30020 build enquiry, 30021
    ''' break out batch, 30022 batch field count, 30023 break out enquiry, 30024 enquiry field
    ''' count. A range test for enquiry failures alone cannot be a single interval.
    ''' </summary>
    Public Const ERRNO_PRBATCH_BUILDBATCHENQPAYLOAD As Integer = &H7544
    Public Const ERRNO_PRBATCH_BREAKOUTBATCHPAYLOAD As Integer = &H7545
    Public Const ERRNO_PRBATCH_BATCHINVALIDNOFIELDS As Integer = &H7546
    Public Const ERRNO_PRBATCH_BREAKOUTBATCHENQPAYLOAD As Integer = &H7547
    Public Const ERRNO_PRBATCH_BATCHENQINVALIDNOFIELDS As Integer = &H7548

    ''' <summary>
    ''' Each text here shares its suffix with one number above, and each names which payload failed,
    ''' batch or batch enquiry. That lets a reader tell the two apart even though their numbers are
    ''' interleaved.
    ''' </summary>
    Public Const ERRMSG_PRBATCH_BUILDBATCHPAYLOAD As String = "Error building PayRouter Batch Payload Packet"
    Public Const ERRMSG_PRBATCH_BUILDBATCHENQPAYLOAD As String = "Error building PayRouter Batch Enquiry Payload Packet"
    Public Const ERRMSG_PRBATCH_BREAKOUTBATCHPAYLOAD As String = "Error breaking out PayRouter Batch Payload Packet"
    Public Const ERRMSG_PRBATCH_BATCHINVALIDNOFIELDS As String = "Invalid number of fields in PayRouter Batch Payload Packet"
    Public Const ERRMSG_PRBATCH_BREAKOUTBATCHENQPAYLOAD As String = "Error breaking out PayRouter Batch Enquiry Payload Packet"
    Public Const ERRMSG_PRBATCH_BATCHENQINVALIDNOFIELDS As String = "Invalid number of fields in PayRouter Batch Enquiry Payload Packet"

#End Region

#Region "PayRouter Card Enquiry Error Messages (302**)"

    ''' <summary>
    ''' &amp;H7549 to &amp;H754B are 30025 to 30027.
    ''' </summary>
    Public Const ERRNO_PRCARDENQUIRY_BUILDPAYLOAD As Integer = &H7549
    ''' <summary>
    ''' Card enquiry uses the common three-step order: build at 30025, break out at 30026, field
    ''' count at 30027, each one above the last.
    ''' </summary>
    Public Const ERRNO_PRCARDENQUIRY_BREAKPAYLOAD As Integer = &H754A
    Public Const ERRNO_PRCARDENQUIRY_INVALIDNOFIELDS As Integer = &H754B

    ''' <summary>
    ''' The build text refers to the request payload. Both parse texts refer to the response
    ''' payload, which shows the direction each number covers.
    ''' </summary>
    Public Const ERRMSG_PRCARDENQUIRY_BUILDPAYLOAD As String = "Error building card enquiry payload packet"
    Public Const ERRMSG_PRCARDENQUIRY_BREAKPAYLOAD As String = "Error breaking out card enquiry response payload packet"
    Public Const ERRMSG_PRCARDENQUIRY_INVALIDNOFIELDS As String = "Invalid number of fields in card enquiry response payload packet"

#End Region

#Region "PayRouter Dcc Enquiry Error Message (302**)"

    ''' <summary>
    ''' &amp;H754C to &amp;H754E are 30028 to 30030.
    ''' </summary>
    Public Const ERRNO_PRDCCENQUIRY_BUILDPAYLOAD As Integer = &H754C
    ''' <summary>
    ''' Break out is 30029 and the field count check is 30030. The name says too few fields, but the
    ''' matching message says invalid number of fields, and the message is the wording a user sees.
    ''' </summary>
    Public Const ERRNO_PRDCCENQUIRY_BREAKOUTPAYLOAD As Integer = &H754D
    Public Const ERRNO_PRDCCENQUIRY_TOOFEWFIELDS As Integer = &H754E

    ''' <summary>
    ''' All three Dcc texts name the payload packet without saying request or response, unlike the
    ''' card enquiry texts, which make that split.
    ''' </summary>
    Public Const ERRMSG_PRDCCENQUIRY_BUILDPAYLOAD As String = "Error build PayRouter Dcc Enquiry Payload Packet"
    Public Const ERRMSG_PRDCCENQUIRY_BREAKOUTPAYLOAD As String = "Error breaking out PayRouter Dcc Enquiry Payload Packet"
    Public Const ERRMSG_PRDCCENQUIRY_TOOFEWFIELDS As String = "Invalid number of fields in PayRouter Dcc Enquiry Payload Packet"

#End Region

#Region "PayRouter Fetch File Error Message (302**)"

    ''' <summary>
    ''' &amp;H754F to &amp;H7551 are 30031 to 30033.
    ''' </summary>
    Public Const ERRNO_PRFETCHFILE_BUILDPAYLOAD As Integer = &H754F
    ''' <summary>
    ''' In this block the field count code (30032) comes before break out (30033). That is the
    ''' reverse of the card enquiry, Dcc and gratuity blocks, so deriving one code from another by a
    ''' fixed offset gives the wrong code here.
    ''' </summary>
    Public Const ERRNO_PRFETCHFILE_TOOFEWFIELDS As Integer = &H7550
    Public Const ERRNO_PRFETCHFILE_BREAKOUTPAYLOAD As Integer = &H7551

    ''' <summary>
    ''' The fetch-file messages follow the same order as their numbers: build, field count, break
    ''' out.
    ''' </summary>
    Public Const ERRMSG_PRFETCHFILE_BUILDPAYLOAD As String = "Error building PayRouter Fetch File Payload Packet"
    Public Const ERRMSG_PRFETCHFILE_TOOFEWFIELDS As String = "Invalid number of fields in PayRouter Fetch File Payload Packet"
    Public Const ERRMSG_PRFETCHFILE_BREAKOUTPAYLOAD As String = "Error breaking out PayRouter Fetch File Payload Packet"

#End Region

#Region "PayRouter Gratuity Error Message (302**)"

    ''' <summary>
    ''' &amp;H7552 to &amp;H7554 are 30034 to 30036.
    ''' </summary>
    Public Const ERRNO_PRGRATUITY_BUILDPAYLOAD As Integer = &H7552
    ''' <summary>
    ''' Gratuity follows the usual order: build at 30034, break out at 30035, too few fields at
    ''' 30036.
    ''' </summary>
    Public Const ERRNO_PRGRATUITY_BREAKOUTPAYLOAD As Integer = &H7553
    Public Const ERRNO_PRGRATUITY_TOOFEWFIELDS As Integer = &H7554

    Public Const ERRMSG_PRGRATUITY_BUILDPAYLOAD As String = "Error building PayRouter Gratuity Payload Packet"
    Public Const ERRMSG_PRGRATUITY_BREAKOUTPAYLOAD As String = "Error breaking out PayRouter Gratuity Payload Packet"
    Public Const ERRMSG_PRGRATUITY_TOOFEWFIELDS As String = "Invalid number of fields in PayRouter Gratuity Payload Packet"

#End Region

#Region "PayRouter Login Error Messages (302**)"

    ''' <summary>
    ''' No ERRMSG_ constant in this module pairs with ERRNO_PRLOGIN_PASSWORDHASH. The codes in this
    ''' region run from 30037 to 30041.
    ''' </summary>
    Public Const ERRNO_PRLOGIN_PASSWORDHASH As Integer = &H7555
    ''' <summary>
    ''' BREAKOUTPACKET is 30038 and INVALIDNOFIELDS is 30039. Their texts both place the failure in
    ''' the login response payload, not the request.
    ''' </summary>
    Public Const ERRNO_PRLOGIN_BREAKOUTPACKET As Integer = &H7556
    Public Const ERRNO_PRLOGIN_INVALIDNOFIELDS As Integer = &H7557
    ''' <summary>
    ''' UNKNOWNLOGINRESPCODE (30040) covers a response code outside the known set. It is separate
    ''' from the field count failure at 30039, so a handler can tell a malformed packet from an
    ''' unrecognised value.
    ''' </summary>
    Public Const ERRNO_PRLOGIN_UNKNOWNLOGINRESPCODE As Integer = &H7558
    ''' <summary>
    ''' GETGMTDATETIME (30041) closes the login block. Its text is about obtaining the GMT date and
    ''' time, not about a packet.
    ''' </summary>
    Public Const ERRNO_PRLOGIN_GETGMTDATETIME As Integer = &H7559

    ''' <summary>
    ''' The four login texts here follow their numbers in order, from 30038 to 30041.
    ''' </summary>
    Public Const ERRMSG_PRLOGIN_BREAKOUTPACKET As String = "Error breaking out login response payload packet"
    Public Const ERRMSG_PRLOGIN_INVALIDNOFIELDS As String = "Invalid number of fields in login response payload packet"
    Public Const ERRMSG_PRLOGIN_UNKNOWNLOGINRESPCODE As String = "Unknown login response code value in login response payload packet"
    Public Const ERRMSG_PRLOGIN_GETGMTDATETIME As String = "Error getting GMT date and time"

#End Region

#Region "PayRouter Password Error Messages (302**)"

    ''' <summary>
    ''' &amp;H755A and &amp;H755B are 30042 and 30043.
    ''' </summary>
    Public Const ERRNO_PRPASSWORD_UNKNOWNPASSRESPCODE As Integer = &H755A
    ''' <summary>
    ''' CURRENTLYLOGGEDIN (30043) refuses a password change while a session is open, according to
    ''' its text. It sits next to UNKNOWNPASSRESPCODE (30042).
    ''' </summary>
    Public Const ERRNO_PRPASSWORD_CURRENTLYLOGGEDIN As Integer = &H755B

    ''' <summary>
    ''' The unknown password response code (30042) mirrors the login block's unknown response code
    ''' at 30040. Both cover a value that the known set does not include.
    ''' </summary>
    Public Const ERRMSG_PRPASSWORD_UNKNOWNPASSRESPCODE As String = "Unknown Password response code value in password response payload packet"
    Public Const ERRMSG_PRPASSWORD_CURRENTLYLOGGEDIN As String = "Cannot change password as client is currently logged into PayRouter"

#End Region

#Region "PayRouter Report Error Messages (302**)"

    ''' <summary>
    ''' &amp;H755C to &amp;H7564 are 30044 to 30052.
    ''' </summary>
    Public Const ERRNO_PRREPORT_BUILDHEADER As Integer = &H755C
    ''' <summary>
    ''' BUILDPACKET (30045) and BUILDINFOPACKET (30046) follow BUILDHEADER (30044). The report
    ''' payload then has break out 30047 and field count 30048, and report info has break out 30049
    ''' and field count 30050.
    ''' </summary>
    Public Const ERRNO_PRREPORT_BUILDPACKET As Integer = &H755D
    Public Const ERRNO_PRREPORT_BUILDINFOPACKET As Integer = &H755E
    Public Const ERRNO_PRREPORT_BREAKREPORTPAYLOAD As Integer = &H755F
    Public Const ERRNO_PRREPORT_REPORTTOOFEWFIELDS As Integer = &H7560
    Public Const ERRNO_PRREPORT_BREAKREPORTINFOPAYLOAD As Integer = &H7561
    Public Const ERRNO_PRREPORT_REPORTINFOTOOFEWFIELDS As Integer = &H7562
    ''' <summary>
    ''' OPENREPORTFILE (30051) and WRITERPTRECORD (30052) are about the local report file, not a
    ''' packet, as their texts show.
    ''' </summary>
    Public Const ERRNO_PRREPORT_OPENREPORTFILE As Integer = &H7563
    Public Const ERRNO_PRREPORT_WRITERPTRECORD As Integer = &H7564

    ''' <summary>
    ''' The report texts follow the number order exactly, from the header build at 30044 to the
    ''' record write at 30052.
    ''' </summary>
    Public Const ERRMSG_PRREPORT_BUILDHEADER As String = "Error building Report Header"
    Public Const ERRMSG_PRREPORT_BUILDPACKET As String = "Error building PayRouter Report Payload Packet"
    Public Const ERRMSG_PRREPORT_BUILDINFOPACKET As String = "Error building PayRouter Report Information Payload Packet"
    Public Const ERRMSG_PRREPORT_BREAKREPORTPAYLOAD As String = "Error breaking out PayRouter Report Payload Packet"
    Public Const ERRMSG_PRREPORT_REPORTTOOFEWFIELDS As String = "Invalid number of fields in PayRouter Report Payload Packet"
    Public Const ERRMSG_PRREPORT_BREAKREPORTINFOPAYLOAD As String = "Error breaking out PauRouter Report information Payload Packet"
    Public Const ERRMSG_PRREPORT_REPORTINFOTOOFEWFIELDS As String = "Invalid number of fields in PayRouter Report Information Payload Packet"
    ''' <summary>
    ''' Neither report-file text includes a path or a record, so a caller that needs the file name
    ''' or record in the message must append it.
    ''' </summary>
    Public Const ERRMSG_PRREPORT_OPENREPORTFILE As String = "Error opening report file"
    Public Const ERRMSG_PRREPORT_WRITERPTRECORD As String = "Error writing record to report file"

#End Region

#Region "PayRouter Session Error Messages (302**)"

    ''' <summary>
    ''' &amp;H7565 to &amp;H7567 are 30053 to 30055. Only ALREADYSTARTED has an ERRMSG_ constant in
    ''' this module.
    ''' </summary>
    Public Const ERRNO_PRSESSION_GENSESSIONKEY As Integer = &H7565
    ''' <summary>
    ''' GENSESSIONIV (30054) is one above GENSESSIONKEY (30053). ALREADYSTARTED (30055) follows, and
    ''' its text refers to the client rather than the session.
    ''' </summary>
    Public Const ERRNO_PRSESSION_GENSESSIONIV As Integer = &H7566
    Public Const ERRNO_PRSESSION_ALREADYSTARTED As Integer = &H7567

    ''' <summary>
    ''' This text is about starting the client. The StartClient region further down uses a different
    ''' number, 30078, for a failure in the initialisation response.
    ''' </summary>
    Public Const ERRMSG_PRSESSION_ALREADYSTARTED As String = "Client already started"

#End Region

#Region "PayRouter Comms Error Messages (302**)"

    ''' <summary>
    ''' &amp;H7568 and &amp;H7569 are 30056 and 30057.
    ''' </summary>
    Public Const ERRNO_PRCOMMS_READTIMEOUT As Integer = &H7568
    ''' <summary>
    ''' CANTSTOPCLIENTNOW (30057) covers a stop request made while communication with PayRouter is
    ''' in progress, according to its text. READTIMEOUT (30056) covers waiting too long for a
    ''' response.
    ''' </summary>
    Public Const ERRNO_PRCOMMS_CANTSTOPCLIENTNOW As Integer = &H7569

    Public Const ERRMSG_PRCOMMS_READTIMEOUT As String = "Timed out waiting for response from PayRouter"
    Public Const ERRMSG_PRCOMMS_CANTSTOPCLIENTNOW As String = "Cant stop client as communications with PayRouter are currently in progress"

#End Region

#Region "PayRouter Payload Packet Error Messages (302**)"

    ''' <summary>
    ''' &amp;H756A to &amp;H7573 are 30058 to 30067. The last two codes in this region jump to 30093
    ''' and 30094.
    ''' </summary>
    Public Const ERRNO_PRPAYLOADPACKET_UNKNOWNTRANSTYPE As Integer = &H756A
    ''' <summary>
    ''' BUILDAUTHREQPKT is 30059, BREAKOUTAUTHPKT 30060 and AUTHPKTTOOFEWFIELDS 30061. The texts
    ''' place the build on the auth request and the two parse steps on the auth response.
    ''' </summary>
    Public Const ERRNO_PRPAYLOADPACKET_BUILDAUTHREQPKT As Integer = &H756B
    Public Const ERRNO_PRPAYLOADPACKET_BREAKOUTAUTHPKT As Integer = &H756C
    Public Const ERRNO_PRPAYLOADPACKET_AUTHPKTTOOFEWFIELDS As Integer = &H756D
    ''' <summary>
    ''' INVALIPRINTFIELD (30062) is about the print field in a response payload. Its text names no
    ''' particular request type.
    ''' </summary>
    Public Const ERRNO_PRPAYLOADPACKET_INVALIPRINTFIELD As Integer = &H756E
    ''' <summary>
    ''' The save request repeats the auth pattern: build 30063, break out 30064, too few fields
    ''' 30065.
    ''' </summary>
    Public Const ERRNO_PRPAYLOADPACKET_BUILDSAVEREQPKT As Integer = &H756F
    Public Const ERRNO_PRPAYLOADPACKET_BREAKOUTSAVEPKT As Integer = &H7570
    Public Const ERRNO_PRPAYLOADPACKET_SAVEPKTTOOFEWFIELDS As Integer = &H7571
    ''' <summary>
    ''' Cancel has only parse codes, break out 30066 and too few fields 30067. No cancel build code
    ''' appears in this module.
    ''' </summary>
    Public Const ERRNO_PRPAYLOADPACKET_BREAKOUTCANCELPKT As Integer = &H7572
    Public Const ERRNO_PRPAYLOADPACKET_CANCELPKTTOOFEWFIELDS As Integer = &H7573
    ''' <summary>
    ''' &amp;H758D (30093) is also the value of ERRNO_PRPAYLOADPACKET_BREAKPRCSV, and &amp;H758E on
    ''' the next line is also the value of ERRNO_PRPAYLOADPACKET_PRCSVTOOFEWFIELDS. Code that
    ''' branches on the number cannot tell a receipt-info failure from a Csv failure.
    ''' </summary>
    Public Const ERRNO_PRPAYLOADPACKET_BREAKOUTRECIEPTINFO As Integer = &H758D
    ''' <summary>
    ''' This is &amp;H758E, 30094. The payload codes jump here from 30067, so the values 30068 to
    ''' 30092 in between belong to other regions.
    ''' </summary>
    Public Const ERRNO_PRPAYLOADPACKET_RECEIPTINFOPKTTOOFEWFIELDS As Integer = &H758E

    ''' <summary>
    ''' The unknown transaction type text names no packet. It covers a transaction type outside the
    ''' known set rather than a parse step.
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

#End Region

#Region "PayRouter Encrypted Sub-Packet Error Messages (302**)"

    ''' <summary>
    ''' No ERRMSG_ constant in this module pairs with ERRNO_PRENCRYPT_ENCRYPT.
    ''' </summary>
    Public Const ERRNO_PRENCRYPT_ENCRYPT As Integer = &H7574
    ''' <summary>
    ''' The message for this number is ERRMSG_PRENCRYPT_BREAKHEADER. The two names are spelled
    ''' differently, so a search on either full name finds only one of the pair.
    ''' </summary>
    Public Const ERRNO_PRENCRYPT_BRAKHEADER As Integer = &H7575
    ''' <summary>
    ''' BREAKOUTPKT (30070) and INVALIDNOFIELDS (30071) follow the encrypt code (30068) and the
    ''' header code (30069) in this region.
    ''' </summary>
    Public Const ERRNO_PRENCRYPT_BREAKOUTPKT As Integer = &H7576
    Public Const ERRNO_PRENCRYPT_INVALIDNOFIELDS As Integer = &H7577

    ''' <summary>
    ''' This text says the header is broken out of a decrypted PayRouter packet, so the failure
    ''' coded 30069 is reported after decryption, not before it.
    ''' </summary>
    Public Const ERRMSG_PRENCRYPT_BREAKHEADER As String = "Unable to break out header from decrypted PayRouter Packet"
    Public Const ERRMSG_PRENCRYPT_BREAKOUTPKT As String = "Error breaking out PayRouter encrypted packet"
    Public Const ERRMSG_PRENCRYPT_INVALIDNOFIELDS As String = "Invalid number of fields in PayRouter encrypted payload packet"

#End Region

#Region "PayRouter Session Error Messages"

    ''' <summary>
    ''' &amp;H7578 and &amp;H7579 are 30072 and 30073. Only REJECTEDKEY has an ERRMSG_ constant in
    ''' this module.
    ''' </summary>
    Public Const ERRNO_PRSESSION_ENCRYPTKEY As Integer = &H7578
    ''' <summary>
    ''' REJECTEDKEY (30073) reports that PayRouter refused the session key, according to its text.
    ''' ENCRYPTKEY (30072) comes just before it.
    ''' </summary>
    Public Const ERRNO_PRSESSION_REJECTEDKEY As Integer = &H7579

    Public Const ERRMSG_PRSESSION_REJECTEDKEY As String = "Session key rejected by PayRouter"

#End Region

#Region "PayRouter TermClient Error Messages"

    ''' <summary>
    ''' In this region each text is written before its number, while most earlier regions list the
    ''' numbers first. The order of declarations has no effect on the values.
    ''' </summary>
    Public Const ERRMSG_PRTERMCLIENT_BREAKOUTPACKET As String = "Error breaking out PayRouter End Session Payload Packet"
    ''' <summary>
    ''' &amp;H757B to &amp;H757D are 30075 to 30077.
    ''' </summary>
    Public Const ERRNO_PRTERMCLIENT_BREAKOUTPACKET As Integer = &H757B
    ''' <summary>
    ''' INVALIDNOFIELDS is 30076. Its name says invalid number of fields, but its text says too few
    ''' fields, and the text is what gets shown.
    ''' </summary>
    Public Const ERRMSG_PRTERMCLIENT_INVALIDNOFIELDS As String = "Too few fields in PayRouter End Session Payload Packet"
    Public Const ERRNO_PRTERMCLIENT_INVALIDNOFIELDS As Integer = &H757C
    ''' <summary>
    ''' UNKNOWNTERMCLIENTRESPCODE (30077) is the end-session counterpart of the unknown response
    ''' codes for login (30040) and password (30042).
    ''' </summary>
    Public Const ERRMSG_PRTERMCLIENT_UNKNOWNTERMCLIENTRESPCODE As String = "Unknown PayRouter End Session Response Type"
    Public Const ERRNO_PRTERMCLIENT_UNKNOWNTERMCLIENTRESPCODE As Integer = &H757D

#End Region

#Region "PayRouter StartClient Error Messages"

    ''' <summary>
    ''' &amp;H757E is 30078.
    ''' </summary>
    Public Const ERRNO_PRSTARTPAYROUTER_INVALIDPAYLOAD As Integer = &H757E
    ''' <summary>
    ''' A single code and text cover the whole initialisation response check, whatever part of the
    ''' payload fails.
    ''' </summary>
    Public Const ERRMSG_PRSTARTPAYROUTER_INVALIDPAYLOAD As String = "Invalid PayRouter Initialisation Response Payload"

#End Region

#Region "PayRouter Com Port Error Messages"

    ''' <summary>
    ''' &amp;H757F to &amp;H7582 are 30079 to 30082. The same region name appears again further
    ''' down, with the codes at 30088.
    ''' </summary>
    Public Const ERRNO_PRSCOMMS_OPENPORT As Integer = &H757F
    ''' <summary>
    ''' OPENPORT (30079) and SETPORT (30080) concern preparing the port. PROTOCOLFAILED (30081) and
    ''' INVALIDPACKET (30082) concern data exchanged over it, as their texts show.
    ''' </summary>
    Public Const ERRMSG_PRSCOMMS_OPENPORT As String = "Error opening port"

    Public Const ERRNO_PRSCOMMS_SETPORT As Integer = &H7580
    Public Const ERRMSG_PRSCOMMS_SETPORT As String = "Error initialising port"

    ''' <summary>
    ''' Here the text is declared before its number, unlike OPENPORT and SETPORT just above. The
    ''' pairing is still by suffix only.
    ''' </summary>
    Public Const ERRMSG_PRSCOMMS_PROTOCOLFAILED As String = "Serial protocol failure"
    Public Const ERRNO_PRSCOMMS_PROTOCOLFAILED As Integer = &H7581

    Public Const ERRNO_PRSCOMMS_INVALIDPACKET As Integer = &H7582
    Public Const ERRMSG_PRSCOMMS_INVALIDPACKET As String = "Invalid packet structure received"

#End Region

#Region "PayRouter Config Error Messages"

    ''' <summary>
    ''' &amp;H7583 is 30083.
    ''' </summary>
    Public Const ERRNO_PRCONFIG_CONNECTIONATTEMPTS As Integer = &H7583
    ''' <summary>
    ''' This is the only config code in the module, and its text names the connection attempts value
    ''' as the one found invalid.
    ''' </summary>
    Public Const ERRMSG_PRCONFIG_CONNECTIONATTEMPTS As String = "Connection Attempts configuration value is invalid"

#End Region

#Region "PayRouter PreAuth Info Error Messages"

    ''' <summary>
    ''' &amp;H7584 to &amp;H7586 are 30084 to 30086.
    ''' </summary>
    Public Const ERRNO_PRPREAUTHINFO_BUILDPAYLOAD As Integer = &H7584
    ''' <summary>
    ''' PreAuth info uses the same order as card enquiry: build 30084, break out 30085, field count
    ''' 30086.
    ''' </summary>
    Public Const ERRNO_PRPREAUTHINFO_BREAKPAYLOAD As Integer = &H7585
    Public Const ERRNO_PRPREAUTHINFO_INVALIDNOFIELDS As Integer = &H7586

    ''' <summary>
    ''' The build text names the request payload. The break-out and field count texts name the
    ''' response payload.
    ''' </summary>
    Public Const ERRMSG_PRPREAUTHINFO_BUILDPAYLOAD As String = "Error building preauth info payload packet"
    Public Const ERRMSG_PRPREAUTHINFO_BREAKPAYLOAD As String = "Error breaking out preauth info response payload packet"
    Public Const ERRMSG_PRPREAUTHINFO_INVALIDNOFIELDS As String = "Invalid number of fields in preauth info response payload packet"

#End Region

#Region "Status Message Error Messages"

    ''' <summary>
    ''' &amp;H7587 is 30087.
    ''' </summary>
    Public Const ERRNO_PRSTATUSMSG_INVALIDNOFIELDS As Integer = &H7587
    ''' <summary>
    ''' 30087 is the only status message code in the module. Its text speaks of an invalid number of
    ''' fields rather than too few.
    ''' </summary>
    Public Const ERRMSG_PRSTATUSMSG_INVALIDNOFIELDS As String = "Invalid number of fields in status message packet"

#End Region

#Region "PayRouter Com Port Error Messages"

    ''' <summary>
    ''' These com port codes run from 30088 to 30092 and continue the earlier com port block at
    ''' 30079 to 30082. CLOSEPORT, READDATA and WRITEDATA have no ERRMSG_ constant in this module.
    ''' </summary>
    Public Const ERRNO_PRSCOMMS_CLOSEPORT As Integer = &H7588

    ''' <summary>
    ''' WRITEPACKET (30089), READDATA (30090), WRITEDATA (30091) and READPACKET (30092) give
    ''' packet-level and data-level transfers separate numbers. A handler that wants any com port
    ''' write failure needs both 30089 and 30091.
    ''' </summary>
    Public Const ERRNO_PRSCOMMS_WRITEPACKET As Integer = &H7589
    Public Const ERRMSG_PRSCOMMS_WRITEPACKET As String = "Failed writing packet to com port"
    Public Const ERRNO_PRSCOMMS_READDATA As Integer = &H758A
    Public Const ERRNO_PRSCOMMS_WRITEDATA As Integer = &H758B
    Public Const ERRNO_PRSCOMMS_READPACKET As Integer = &H758C
    Public Const ERRMSG_PRSCOMMS_READPACKET As String = "Failed reading packet from com port"

#End Region

#Region "PayRouter Payload Packet Error Messages (302**)"

    ''' <summary>
    ''' This text names the Csv packet. By wording it is the break-out message for the Csv case of
    ''' 30093, as opposed to the receipt info text for the same number.
    ''' </summary>
    Public Const ERRMSG_PRPAYLOADPACKET_BREAKPRCSV As String = "Error breaking out PayRouter Csv packet"
    ''' <summary>
    ''' &amp;H758D and &amp;H758E below are the same values as
    ''' ERRNO_PRPAYLOADPACKET_BREAKOUTRECIEPTINFO and
    ''' ERRNO_PRPAYLOADPACKET_RECEIPTINFOPKTTOOFEWFIELDS. A Select Case with one branch for each
    ''' name would put the same value in two Case clauses.
    ''' </summary>
    Public Const ERRNO_PRPAYLOADPACKET_BREAKPRCSV As Integer = &H758D

    ''' <summary>
    ''' This text names the Csv packet. By wording it is the too-few-fields message for the Csv case
    ''' of 30094, as opposed to the receipt info text for the same number.
    ''' </summary>
    Public Const ERRMSG_PRPAYLOADPACKET_PRCSVTOOFEWFIELDS As String = "Too few fields in PayRouter Csv packet"
    Public Const ERRNO_PRPAYLOADPACKET_PRCSVTOOFEWFIELDS As Integer = &H758E

#End Region

#Region "General Erorrs (302***)"


    ''' <summary>
    ''' This text refers to a request type that offline mode does not support. Its number, 30095,
    ''' comes straight after the shared pair 30093 and 30094, so the run has no gap here.
    ''' </summary>
    Public Const ERRMSG_GENERAL_OFFLINENOTSUPPORTED As String = "Offline mode not supported for this request type"

    ''' <summary>
    ''' &amp;H758F is 30095.
    ''' </summary>
    Public Const ERRNO_GENERAL_OFFLINENOTSUPPORTED As Integer = &H758F

#End Region

#Region "PayRouter Payload Packet Error Messages (302**)"

    ''' <summary>
    ''' Each Smart Manager text in this region is declared just before the number that shares its
    ''' suffix.
    ''' </summary>
    Public Const ERRMSG_PRPAYLOADPACKET_BUILDOPENCARD As String = "Error building Smart Manager open card request packet"
    ''' <summary>
    ''' &amp;H7590 to &amp;H759B are 30096 to 30107. They come in sets of three per request (build,
    ''' break out, field count), in the order open card, add amount, pre-online, close card.
    ''' </summary>
    Public Const ERRNO_PRPAYLOADPACKET_BUILDOPENCARD As Integer = &H7590

    Public Const ERRMSG_PRPAYLOADPACKET_BREAKOUTOPENCARD As String = "Error breaking out Smart Manager open card response packet"
    Public Const ERRNO_PRPAYLOADPACKET_BREAKOUTOPENCARD As Integer = &H7591

    Public Const ERRMSG_PRPAYLOADPACKET_OPENCARDINVALIDNOFIELDS As String = "Invalid number of fields in Smart Manager open card response packet"
    Public Const ERRNO_PRPAYLOADPACKET_OPENCARDINVALIDNOFIELDS As Integer = &H7592

    Public Const ERRMSG_PRPAYLOADPACKET_BUILDADDAMOUNT As String = "Error building Smart Manager add amount request packet"
    ''' <summary>
    ''' Add amount is the second set of three: build 30099, break out 30100, field count 30101. The
    ''' nth request (counting from zero) builds at 30096 + 3n, so n = 1 gives 30099 (&amp;H7593).
    ''' </summary>
    Public Const ERRNO_PRPAYLOADPACKET_BUILDADDAMOUNT As Integer = &H7593

    Public Const ERRMSG_PRPAYLOADPACKET_BREAKOUTADDAMOUNT As String = "Error breaking out Smart Manager add amount response packet"
    Public Const ERRNO_PRPAYLOADPACKET_BREAKOUTADDAMOUNT As Integer = &H7594

    Public Const ERRMSG_PRPAYLOADPACKET_ADDAMOUNTINVALIDNOFIELDS As String = "Invalid number of fields in Smart Manager add amount response packet"
    Public Const ERRNO_PRPAYLOADPACKET_ADDAMOUNTINVALIDNOFIELDS As Integer = &H7595

    Public Const ERRMSG_PRPAYLOADPACKET_BUILDPREONLINE As String = "Error building Smart Manager pre-online request packet"
    ''' <summary>
    ''' Pre-online is the third set: build 30102, break out 30103, field count 30104.
    ''' </summary>
    Public Const ERRNO_PRPAYLOADPACKET_BUILDPREONLINE As Integer = &H7596

    Public Const ERRMSG_PRPAYLOADPACKET_BREAKOUTPREONLINE As String = "Error breaking out Smart Manager pre-online response packet"
    Public Const ERRNO_PRPAYLOADPACKET_BREAKOUTPREONLINE As Integer = &H7597

    Public Const ERRMSG_PRPAYLOADPACKET_PREONLINEINVALIDNOFIELDS As String = "Invalid number of fields in Smart Manager pre-online response packet"
    Public Const ERRNO_PRPAYLOADPACKET_PREONLINEINVALIDNOFIELDS As Integer = &H7598

    Public Const ERRMSG_PRPAYLOADPACKET_BUILDCLOSECARD As String = "Error building Smart Manager close card request packet"
    ''' <summary>
    ''' Close card is the fourth set, n = 3: 30096 + 9 gives 30105 (&amp;H7599). Break out is 30106
    ''' and field count is 30107, the last Smart Manager code.
    ''' </summary>
    Public Const ERRNO_PRPAYLOADPACKET_BUILDCLOSECARD As Integer = &H7599

    Public Const ERRMSG_PRPAYLOADPACKET_BREAKOUTCLOSECARD As String = "Error breaking out Smart Manager close card response packet"
    Public Const ERRNO_PRPAYLOADPACKET_BREAKOUTCLOSECARD As Integer = &H759A

    Public Const ERRMSG_PRPAYLOADPACKET_CLOSECARDINVALIDNOFIELDS As String = "Invalid number of fields in Smart Manager close card response packet"
    Public Const ERRNO_PRPAYLOADPACKET_CLOSECARDINVALIDNOFIELDS As Integer = &H759B

#End Region

#Region "TransFile Error Messages"

    ''' <summary>
    ''' &amp;H759C to &amp;H75A9 are 30108 to 30121. The confirm-file codes at &amp;H75E3 follow the
    ''' same steps in the same order, each 71 higher. For example, FAILOPENFILE is &amp;H75A1 here
    ''' and &amp;H75E8 there.
    ''' </summary>
    Public Const ERRMSG_TRANSFILE_EMPTYFILELOC As String = "Transaction file location is an empty string"
    ''' <summary>
    ''' The location checks come first: empty main location is 30108 and empty backup location is
    ''' 30109.
    ''' </summary>
    Public Const ERRNO_TRANSFILE_EMPTYFILELOC As Integer = &H759C

    Public Const ERRMSG_TRANSFILE_EMPTYBACKUPFILELOC As String = "Backup transaction file location is an empty string"
    Public Const ERRNO_TRANSFILE_EMPTYBACKUPFILELOC As Integer = &H759D

    Public Const ERRMSG_TRANSFILE_DELETETMPFILE As String = "Error deleting temporary transaction file"
    ''' <summary>
    ''' DELETETMPFILE is 30110. The directory checks follow, main at 30111 and backup at 30112, each
    ''' one after the matching empty-location code.
    ''' </summary>
    Public Const ERRNO_TRANSFILE_DELETETMPFILE As Integer = &H759E

    Public Const ERRMSG_TRANSFILE_TRANSDIRNOTEXIST As String = "Transaction file location does not exist"
    Public Const ERRNO_TRANSFILE_TRANSDIRNOTEXIST As Integer = &H759F

    Public Const ERRMSG_TRANSFILE_BACKUPTRANSDIRNOTEXIST As String = "Backup transaction file location does not exist"
    Public Const ERRNO_TRANSFILE_BACKUPTRANSDIRNOTEXIST As Integer = &H75A0

    Public Const ERRMSG_TRANSFILE_FAILOPENFILE As String = "Failed opening transaction file"
    ''' <summary>
    ''' FAILOPENFILE is 30113. The header read (30114) and the temporary file open (30115) follow
    ''' it.
    ''' </summary>
    Public Const ERRNO_TRANSFILE_FAILOPENFILE As Integer = &H75A1

    Public Const ERRMSG_TRANSFILE_FAILREADHEADER As String = "Failed reading transaction file header record"
    Public Const ERRNO_TRANSFILE_FAILREADHEADER As Integer = &H75A2

    Public Const ERRMSG_TRANSFILE_FAILOPENTMPFILE As String = "Failed opening temporary transaction file"
    Public Const ERRNO_TRANSFILE_FAILOPENTMPFILE As Integer = &H75A3

    Public Const ERRMSG_TRANSFILE_WRITEDATAFILE As String = "Failed writing data to file"
    ''' <summary>
    ''' WRITEDATAFILE (30116), READDATAFILE (30117) and ENCRYPTTRANS (30118) follow. Their texts
    ''' name no file, so they do not say whether the main or temporary file was involved.
    ''' </summary>
    Public Const ERRNO_TRANSFILE_WRITEDATAFILE As Integer = &H75A4

    Public Const ERRMSG_TRANSFILE_READDATAFILE As String = "Failed reading data from file"
    Public Const ERRNO_TRANSFILE_READDATAFILE As Integer = &H75A5

    Public Const ERRMSG_TRANSFILE_ENCRYPTTRANS As String = "Failed encrypting transaction record"
    Public Const ERRNO_TRANSFILE_ENCRYPTTRANS As Integer = &H75A6

    Public Const ERRMSG_TRANSFILE_COPYTMPTOTRANS As String = "Failed copying temporary file to transaction file"
    ''' <summary>
    ''' COPYTMPTOTRANS (30119) copies the temporary file to the transaction file, and
    ''' COPYTRANSTOBACKUP (30120) copies the transaction file to the backup, according to their
    ''' texts. The confirm counterpart of 30119 is 30119 + 71 = 30190 (&amp;H75EE).
    ''' </summary>
    Public Const ERRNO_TRANSFILE_COPYTMPTOTRANS As Integer = &H75A7

    Public Const ERRMSG_TRANSFILE_COPYTRANSTOBACKUP As String = "Failed copying transactiuon file to backup location"
    Public Const ERRNO_TRANSFILE_COPYTRANSTOBACKUP As Integer = &H75A8

    Public Const ERRMSG_TRANSFILE_DECRYPTTRANSREC As String = "Failed decrypting transaction record"
    ''' <summary>
    ''' DECRYPTTRANSREC (30121) is the last transaction-file code. Adding 71 gives 30192
    ''' (&amp;H75F0), which is ERRNO_CONFIRMFILE_DECRYPTTRANSREC.
    ''' </summary>
    Public Const ERRNO_TRANSFILE_DECRYPTTRANSREC As Integer = &H75A9
#End Region

#Region "SwipeData Error Messages "

    ''' <summary>
    ''' The text names the Pan and the expiry date as the values that could not be taken from the
    ''' swiped data.
    ''' </summary>
    Public Const ERRMSG_SWIPEDATA_INVALIDTRACK2 As String = "Failed retrieving Pan ans Expiry date from swiped data"
    ''' <summary>
    ''' 4200 is a decimal Short, below the hex run.
    ''' </summary>
    Public Const ERRNO_SWIPEDATA_INVALIDTRACK2 As Short = 4200

#End Region

#Region "OffLineTx Error Messages"

    ''' <summary>
    ''' This text sends the reader to the offline configuration file. Its number, 30122, starts the
    ''' offline run.
    ''' </summary>
    Public Const ERRMSG_OFFLINETX_CONFIGFAILURE As String = "Failure. Check offline configuration file settings"
    ''' <summary>
    ''' &amp;H75AA to &amp;H75B8 are 30122 to 30136. More offline codes follow at 30166 to 30171.
    ''' </summary>
    Public Const ERRNO_OFFLINETX_CONFIGFAILURE As Integer = &H75AA

    Public Const ERRMSG_OFFLINETX_NOCURRENCIES As String = "No currencies configured for this card scheme"
    ''' <summary>
    ''' NOCURRENCIES is 30123. Its text limits it to the card scheme in use, not the whole
    ''' configuration.
    ''' </summary>
    Public Const ERRNO_OFFLINETX_NOCURRENCIES As Integer = &H75AB

    Public Const ERRMSG_OFFLINETX_INVALIDDATE As String = "Invalid date field"
    ''' <summary>
    ''' The field checks run in this order: INVALIDDATE 30124, INVALIDTIME 30125, TRANSTYPE 30126,
    ''' DATAENTRY 30127, TRANSMODE 30128, FORCEONLINE 30129, CURRCODE 30130.
    ''' </summary>
    Public Const ERRNO_OFFLINETX_INVALIDDATE As Integer = &H75AC

    Public Const ERRMSG_OFFLINETX_INVALIDTIME As String = "Invalid time field"
    Public Const ERRNO_OFFLINETX_INVALIDTIME As Integer = &H75AD

    Public Const ERRMSG_OFFLINETX_INVALIDTRANSTYPE As String = "Invalid transaction type field"
    Public Const ERRNO_OFFLINETX_INVALIDTRANSTYPE As Integer = &H75AE

    Public Const ERRMSG_OFFLINETX_INVALIDDATAENTRY As String = "Invalid data entry field"
    Public Const ERRNO_OFFLINETX_INVALIDDATAENTRY As Integer = &H75AF

    Public Const ERRMSG_OFFLINETX_INVALIDTRANSMODE As String = "Invalid transaction mode field"
    Public Const ERRNO_OFFLINETX_INVALIDTRANSMODE As Integer = &H75B0

    Public Const ERRMSG_OFFLINETX_INVALIDFORCEONLINE As String = "Invalid force online field"
    Public Const ERRNO_OFFLINETX_INVALIDFORCEONLINE As Integer = &H75B1

    Public Const ERRMSG_OFFLINETX_INVALIDCURRCODE As String = "Invalid currency code field"
    Public Const ERRNO_OFFLINETX_INVALIDCURRCODE As Integer = &H75B2

    Public Const ERRMSG_OFFLINETX_INVALIDSALEFIELD As String = "Invalid amount field value"
    ''' <summary>
    ''' SALEFIELD (30131) and CASHFIELD (30132) cover the two amount values. The CV2 checks that
    ''' follow split status (30133) from value (30134).
    ''' </summary>
    Public Const ERRNO_OFFLINETX_INVALIDSALEFIELD As Integer = &H75B3

    Public Const ERRMSG_OFFLINETX_INVALIDCASHFIELD As String = "Invalid cash field value"
    Public Const ERRNO_OFFLINETX_INVALIDCASHFIELD As Integer = &H75B4

    Public Const ERRMSG_OFFLINETX_INVALIDCV2STATUS As String = "Invalid CV2 status field"
    Public Const ERRNO_OFFLINETX_INVALIDCV2STATUS As Integer = &H75B5

    Public Const ERRMSG_OFFLINETX_INVALIDCV2VALUE As String = "Invalid CV2 field value"
    Public Const ERRNO_OFFLINETX_INVALIDCV2VALUE As Integer = &H75B6

    Public Const ERRMSG_OFFLINETX_UNKNOWNTRANSSTATE As String = "Unknown transaction state"
    ''' <summary>
    ''' UNKNOWNTRANSSTATE is 30135. Its text names a transaction state outside the known set.
    ''' </summary>
    Public Const ERRNO_OFFLINETX_UNKNOWNTRANSSTATE As Integer = &H75B7

    Public Const ERRMSG_OFFLINETX_VOICEAUTHNOTALLOWED As String = "Card cannot be accepted in offline mode"
    ''' <summary>
    ''' 30136 ends the first offline run. Its text says the card cannot be accepted in offline mode.
    ''' The offline codes resume at 30166.
    ''' </summary>
    Public Const ERRNO_OFFLINETX_VOICEAUTHNOTALLOWED As Integer = &H75B8

    ''' <summary>
    ''' The Short codes from here to 514 are written in decimal (11900 and 13800 to 14800). Their
    ''' messages are upper case, unlike the mixed-case messages elsewhere in the module.
    ''' </summary>
    Public Const ERRMSG_OFFLINETX_INVALIDCARDNO As String = "CARD NOT SUPPORTED"
    ''' <summary>
    ''' Sorted, the upper-case decimal codes are: 11900 card, 13800 data entry, 13900 transaction
    ''' type, 14400 keyed, 14500 magstripe, 14600 chip, 14700 mail order, 14800 transaction not
    ''' supported.
    ''' </summary>
    Public Const ERRNO_OFFLINETX_INVALIDCARDNO As Short = 11900

    Public Const ERRMSG_OFFLINETX_TRANSNOTSUPPORTED As String = "TRANSACTION NOT SUPPORTED ON THIS CARD"
    ''' <summary>
    ''' 14800 is the highest of the run 14400 to 14800. It is declared first but is numerically
    ''' last.
    ''' </summary>
    Public Const ERRNO_OFFLINETX_TRANSNOTSUPPORTED As Short = 14800

    Public Const ERRMSG_OFFLINETX_KEYEDENTRYNOTSUPPORTED As String = "KEYED ENTRY NOT SUPPORTED ON THIS CARD"
    ''' <summary>
    ''' Keyed entry (14400), magstripe (14500) and chip (14600) take one step of 100 per entry
    ''' method, so a test on 14400 to 14600 covers all three entry-method refusals.
    ''' </summary>
    Public Const ERRNO_OFFLINETX_KEYEDENTRYNOTSUPPORTED As Short = 14400

    Public Const ERRMSG_OFFLINETX_SWIPEENTRYNOTSUPPORTED As String = "MAGSTRIPE ENTRY NOT SUPPORTED ON THIS CARD"
    Public Const ERRNO_OFFLINETX_SWIPEENTRYNOTSUPPORTED As Short = 14500

    Public Const ERRMSG_OFFLINETX_CHIPENTRYNOTSUPPORTED As String = "CHIP ENTRY NOT SUPPORTED ON THIS CARD"
    Public Const ERRNO_OFFLINETX_CHIPENTRYNOTSUPPORTED As Short = 14600

    Public Const ERRMSG_OFFLINETX_MAILORDERNOTSUPPORTED As String = "MAILORDER TRANSACTIONS NOT SUPPORTED ON THIS CARD"
    Public Const ERRNO_OFFLINETX_MAILORDERNOTSUPPORTED As Short = 14700

    ''' <summary>
    ''' This text and DATAENTRYNOTPERMITTED below end in "FOR" with no trailing space. Text appended
    ''' directly runs into that last word.
    ''' </summary>
    Public Const ERRMSG_OFFLINETX_TRANSTYPENOTPREMITTED As String = "NOT PERMITTED FOR"
    ''' <summary>
    ''' 13900 is one step of 100 above the data-entry code, 13800, declared just below it.
    ''' </summary>
    Public Const ERRNO_OFFLINETX_TRANSTYPENOTPREMITTED As Short = 13900

    Public Const ERRMSG_OFFLINETX_DATAENTRYNOTPERMITTED As String = "DATA ENTRY NOT PERMITTED FOR"
    Public Const ERRNO_OFFLINETX_DATAENTRYNOTPERMITTED As Short = 13800

    Public Const ERRMSG_OFFLINETX_AMTEXCEEDSLIMIT As String = "Transaction amount exceeds permitted limit"
    ''' <summary>
    ''' Every decimal Short code in the module is below 30000, so none can equal a hex-written code.
    ''' The largest is 16800, and Short cannot go above 32767.
    ''' </summary>
    Public Const ERRNO_OFFLINETX_AMTEXCEEDSLIMIT As Short = 2600

    ''' <summary>
    ''' 2602 sits next to 2600 above. No ERRMSG_ constant in this module pairs with it.
    ''' </summary>
    Public Const ERRNO_OFFLINETX_CASHAMTEXCEEDSLIMIT As Short = 2602
#End Region

#Region "OfflineTransMgr Error Messages "

    ''' <summary>
    ''' 7000 is the only code in this region. Its text refers to cancelling a transaction a second
    ''' time.
    ''' </summary>
    Public Const ERRMSG_OFFLINETX_TRANSALREADYCANCELLED As String = "This transaction has already been cancelled"
    ''' <summary>
    ''' 7000 is a decimal Short, below the hex run.
    ''' </summary>
    Public Const ERRNO_OFFLINETX_TRANSALREADYCANCELLED As Short = 7000

#End Region

#Region "CardConfig Error Messages "

    ''' <summary>
    ''' Card config begins at 30137 with the missing configuration file, before any record inside it
    ''' is read.
    ''' </summary>
    Public Const ERRMSG_CARDCONFIG_FILENOTEXIST As String = "Card Configuration file does not exist"
    ''' <summary>
    ''' &amp;H75B9 to &amp;H75C0 are 30137 to 30144.
    ''' </summary>
    Public Const ERRNO_CARDCONFIG_FILENOTEXIST As Integer = &H75B9

    Public Const ERRMSG_CARDCONFIG_RANGENOTFOUND As String = "Card range not found"
    ''' <summary>
    ''' RANGENOTFOUND is 30138. The range record then has break out 30139 and field count 30140, and
    ''' the limit record has break out 30141 and field count 30142.
    ''' </summary>
    Public Const ERRNO_CARDCONFIG_RANGENOTFOUND As Integer = &H75BA

    Public Const ERRMSG_CARDCONFIG_BREAKOUTRANGEREC As String = "Failed breaking out card range record"
    Public Const ERRNO_CARDCONFIG_BREAKOUTRANGEREC As Integer = &H75BB

    Public Const ERRMSG_CARDCONFIG_INVALIDRANGEFLDCNT As String = "Invalid number of fields in card range record"
    Public Const ERRNO_CARDCONFIG_INVALIDRANGEFLDCNT As Integer = &H75BC

    Public Const ERRMSG_CARDCONFIG_BREAKOUTLIMITREC As String = "Failed breaking out limit record"
    Public Const ERRNO_CARDCONFIG_BREAKOUTLIMITREC As Integer = &H75BD

    Public Const ERRMSG_CARDCONFIG_INVALIDLIMITFLDCNT As String = "Invalid number of fields in limit record"
    Public Const ERRNO_CARDCONFIG_INVALIDLIMITFLDCNT As Integer = &H75BE

    Public Const ERRMSG_CARDCONFIG_INVALIDTRANSREFNOINFILE As String = "Transaction reference number in card configuration file is invalid"
    ''' <summary>
    ''' INVALIDTRANSREFNOINFILE (30143) reports an invalid transaction reference number read from
    ''' the card configuration file, according to its text.
    ''' </summary>
    Public Const ERRNO_CARDCONFIG_INVALIDTRANSREFNOINFILE As Integer = &H75BF

    Public Const ERRMSG_CARDCONFIG_CURRNOTFOUND As String = "Currency not found"
    ''' <summary>
    ''' CURRNOTFOUND (30144) ends the card config block. It differs from
    ''' ERRNO_OFFLINETX_NOCURRENCIES (30123), whose text means no currencies are configured for a
    ''' scheme at all.
    ''' </summary>
    Public Const ERRNO_CARDCONFIG_CURRNOTFOUND As Integer = &H75C0

#End Region

#Region "OffLineCardCheck Error Messages "

    ''' <summary>
    ''' Sorted, the card check codes are: 2800 card number, 2900 expiry, 3100 start date, 3300
    ''' service code, 3500 cashback, 3600 cash advance only, 4100 issue number.
    ''' </summary>
    Public Const ERRMSG_CARDCHECK_INVALIEXPDATE As String = "Expiry date invalid"
    ''' <summary>
    ''' The card check codes are decimal Shorts from 2800 to 4100. None of them equals an offline
    ''' limit code (2600 or 2602).
    ''' </summary>
    Public Const ERRNO_CARDCHECK_INVALIEXPDATE As Short = 2900

    Public Const ERRMSG_CARDCHECK_LUHNFAILURE As String = "Card number is invalid"
    ''' <summary>
    ''' 2800 is the lowest card check code. Its text speaks only of an invalid card number and gives
    ''' no reason.
    ''' </summary>
    Public Const ERRNO_CARDCHECK_LUHNFAILURE As Short = 2800

    Public Const ERRMSG_CARDCHECK_ISSUENOINVALID As String = "Failed reading issue number"
    Public Const ERRNO_CARDCHECK_ISSUENOINVALID As Short = 4100

    Public Const ERRMSG_CARDCHECK_SRVCODEINVALID As String = "Invalid service code"
    Public Const ERRNO_CARDCHECK_SRVCODEINVALID As Short = 3300

    Public Const ERRMSG_CARDCHECK_SRVCODECASHNOTALLOWED As String = "Cashback not allowed"
    ''' <summary>
    ''' The service-code results 3300, 3500 and 3600 are all multiples of 100. No constant in this
    ''' module has the value 3400.
    ''' </summary>
    Public Const ERRNO_CARDCHECK_SRVCODECASHNOTALLOWED As Short = 3500

    Public Const ERRMSG_CARDCHECK_SRVCODECASHADVONLY As String = "Cash advance only allowed with this card"
    Public Const ERRNO_CARDCHECK_SRVCODECASHADVONLY As Short = 3600

    Public Const ERRMSG_CARDCHECK_INVALIDSTARTDATE As String = "Start date invalid"
    Public Const ERRNO_CARDCHECK_INVALIDSTARTDATE As Short = 3100

#End Region

#Region "Petrol Product Enquiry Error Messages "

    ''' <summary>
    ''' Petrol product enquiry runs build 30145, break out 30146, field count 30147.
    ''' </summary>
    Public Const ERRMSG_PETROLENQ_BUILDPACKET As String = "Error building Petrol product enquiry request packet"
    ''' <summary>
    ''' &amp;H75C1 to &amp;H75C3 are 30145 to 30147.
    ''' </summary>
    Public Const ERRNO_PETROLENQ_BUILDPACKET As Integer = &H75C1

    Public Const ERRMSG_PETROLENQ_BREAKOUTPACKET As String = "Error breaking out Petrol product enquiry response packet"
    Public Const ERRNO_PETROLENQ_BREAKOUTPACKET As Integer = &H75C2

    Public Const ERRMSG_PETROLENQ_INVALIDNOFIELDS As String = "Too few fields in Petrol product enquiry response packet"
    Public Const ERRNO_PETROLENQ_INVALIDNOFIELDS As Integer = &H75C3

#End Region

#Region "Petrol Price Lookup Error Messages "

    ''' <summary>
    ''' Price lookup has only build (30148) and break out (30149). It has no field count code.
    ''' </summary>
    Public Const ERRMSG_PETROLPRICELOOKUP_BUILDPACKET As String = "Error building Petrol price lookup request packet"
    ''' <summary>
    ''' &amp;H75C4 and &amp;H75C5 are 30148 and 30149.
    ''' </summary>
    Public Const ERRNO_PETROLPRICELOOKUP_BUILDPACKET As Integer = &H75C4

    Public Const ERRMSG_PETROLPRICELOOKUP_BREAKOUTPACKET As String = "Error breaking out Petrol price lookup response packet"
    Public Const ERRNO_PETROLPRICELOOKUP_BREAKOUTPACKET As Integer = &H75C5

#End Region

#Region "Petrol Authorise packet Error Messages "")"

    ''' <summary>
    ''' Petrol authorisation runs build 30150, break out 30151 and too few fields 30152. The petrol
    ''' save build follows at 30153, and no save parse code comes after it.
    ''' </summary>
    Public Const ERRMSG_PRPAYLOADPACKET_BUILDPETROLAUTHREQPKT As String = "Error building Petrol authorisation request packet"
    ''' <summary>
    ''' &amp;H75C6 to &amp;H75C9 are 30150 to 30153.
    ''' </summary>
    Public Const ERRNO_PRPAYLOADPACKET_BUILDPETROLAUTHREQPKT As Integer = &H75C6

    Public Const ERRMSG_PRPAYLOADPACKET_BREAKOUTPETROLAUTHPKT As String = "Error breaking out Petrol authorisation response packet"
    Public Const ERRNO_PRPAYLOADPACKET_BREAKOUTPETROLAUTHPKT As Integer = &H75C7

    Public Const ERRMSG_PRPAYLOADPACKET_PETROLAUTHPKTTOOFEWFIELDS As String = "Too few fields in Petrol authorisation response packet"
    Public Const ERRNO_PRPAYLOADPACKET_PETROLAUTHPKTTOOFEWFIELDS As Integer = &H75C8

    Public Const ERRMSG_PRPAYLOADPACKET_BUILDPETROLSAVEREQPKT As String = "Error building Petrol save request packet"
    Public Const ERRNO_PRPAYLOADPACKET_BUILDPETROLSAVEREQPKT As Integer = &H75C9


#End Region

#Region "Get Card Reader Status Error Messages "

    ''' <summary>
    ''' Card reader status has break out (30154) and too few fields (30155) but no build code. Both
    ''' texts refer to the response packet.
    ''' </summary>
    Public Const ERRMSG_CARDREADERSTSTUS_BREAKOUTPACKET As String = "Error breaking out Get card reader status response packet"
    ''' <summary>
    ''' &amp;H75CA and &amp;H75CB are 30154 and 30155. The first name is spelled CARDREADERSTSTUS
    ''' and the second CARDREADERSTATUS.
    ''' </summary>
    Public Const ERRNO_CARDREADERSTSTUS_BREAKOUTPACKET As Integer = &H75CA

    Public Const ERRMSG_CARDREADERSTATUS_TOOFEWFIELDS As String = "Too few fields in Get card reader status response packet"
    Public Const ERRNO_CARDREADERSTATUS_TOOFEWFIELDS As Integer = &H75CB

#End Region
#Region "PetrolProductInfo Error Messages "

    ''' <summary>
    ''' The product info codes, 30156 for list length and 30157 for product index, check values
    ''' rather than packet structure.
    ''' </summary>
    Public Const ERRMSG_PETROLPRODINFO_INVALIDLISTLEN As String = "Product list length is invalid"
    ''' <summary>
    ''' &amp;H75CC and &amp;H75CD are 30156 and 30157.
    ''' </summary>
    Public Const ERRNO_PETROLPRODINFO_INVALIDLISTLEN As Integer = &H75CC

    Public Const ERRMSG_PETROLPRODINFO_INVALIDPRODUCTINDEX As String = "Product index value is invalid"
    Public Const ERRNO_PETROLPRODINFO_INVALIDPRODUCTINDEX As Integer = &H75CD

#End Region

#Region "Transaction Limits Error Messages "

    ''' <summary>
    ''' Transaction limits runs build 30158, break out 30159, too few fields 30160.
    ''' </summary>
    Public Const ERRMSG_PRTRANSLIMITS_BUILDPACKET As String = "Error building Transaction limits request packet"
    ''' <summary>
    ''' &amp;H75CE to &amp;H75D0 are 30158 to 30160.
    ''' </summary>
    Public Const ERRNO_PRTRANSLIMITS_BUILDPACKET As Integer = &H75CE

    Public Const ERRMSG_PRTRANSLIMITS_BREAKOUTDATA As String = "Error breaking out Transaction limits response packet"
    Public Const ERRNO_PRTRANSLIMITS_BREAKOUTDATA As Integer = &H75CF

    Public Const ERRMSG_PRTRANSLIMITS_TOOFEWFIELDS As String = "too few fields in Transaction limits response packet"
    Public Const ERRNO_PRTRANSLIMITS_TOOFEWFIELDS As Integer = &H75D0
#End Region

#Region "Clear Fallback Error Messages "

    ''' <summary>
    ''' The clear fallback build code (30161) uses the PRPAYLOADPACKET_ prefix, while its break out
    ''' code (30162) uses PRCLEARFALLBACK_. A search on one prefix finds only one of the pair.
    ''' </summary>
    Public Const ERRMSG_PRPAYLOADPACKET_BUILDSMFALLBACKREQPKT As String = "Error building Clear Fallback request packet"
    ''' <summary>
    ''' &amp;H75D1 and &amp;H75D2 are 30161 and 30162.
    ''' </summary>
    Public Const ERRNO_PRPAYLOADPACKET_BUILDSMFALLBACKREQPKT As Integer = &H75D1

    Public Const ERRMSG_PRCLEARFALLBACK_BREAKOUTDATA As String = "Error breaking out Clear Fallback response packet"
    Public Const ERRNO_PRCLEARFALLBACK_BREAKOUTDATA As Integer = &H75D2

#End Region

#Region "Confirm Transaction Error Messages "

    ''' <summary>
    ''' Confirm transaction runs build 30163, break out 30164, too few fields 30165. The two
    ''' request-side codes come later, at 30177 and 30178.
    ''' </summary>
    Public Const ERRMSG_PRCONFIRMTX_BUILDPACKET As String = "Error building Confirm Transaction request packet"
    ''' <summary>
    ''' &amp;H75D3 to &amp;H75D5 are 30163 to 30165. The Confirm Transaction codes continue at 30177
    ''' and 30178.
    ''' </summary>
    Public Const ERRNO_PRCONFIRMTX_BUILDPACKET As Integer = &H75D3

    Public Const ERRMSG_PRCONFIRMTX_BREAKOUTPACKET As String = "Error breaking out Confirm Transaction response packet"
    Public Const ERRNO_PRCONFIRMTX_BREAKOUTPACKET As Integer = &H75D4

    Public Const ERRMSG_PRCONFIRMTX_TOOFEWFIELDS As String = "Too few fields in Confirm Transaction response packet"
    Public Const ERRNO_PRCONFIRMTX_TOOFEWFIELDS As Integer = &H75D5

#End Region

#Region "OffLineTx Error Messages (Continued From Offline Trans Error Messages"

    ''' <summary>
    ''' NOTAREFERREDTX (30166) and NOTANUNCONFIRMTX (30167) reject a transaction in the wrong state
    ''' before any confirm is tried.
    ''' </summary>
    Public Const ERRMSG_OFFLINETX_NOTAREFERREDTX As String = "Transaction is not a referred transaction"
    ''' <summary>
    ''' &amp;H75D6 to &amp;H75DB are 30166 to 30171. They continue the offline codes that end at
    ''' 30136.
    ''' </summary>
    Public Const ERRNO_OFFLINETX_NOTAREFERREDTX As Integer = &H75D6

    Public Const ERRMSG_OFFLINETX_NOTANUNCONFIRMTX As String = "Transaction is not an unconfirmed transaction"
    Public Const ERRNO_OFFLINETX_NOTANUNCONFIRMTX As Integer = &H75D7

    Public Const ERRMSG_OFFLINETX_CONFIRMNOTALLOWED As String = "Confirm Transaction not allowed for this transaction"
    ''' <summary>
    ''' CONFIRMNOTALLOWED is 30168 and ALREADYAUTHORISED is 30169. Their texts separate a blocked
    ''' confirm from an attempt to confirm something already authorised.
    ''' </summary>
    Public Const ERRNO_OFFLINETX_CONFIRMNOTALLOWED As Integer = &H75D8

    Public Const ERRMSG_OFFLINETX_ALREADYAUTHORISED As String = "Cannot confirm an already authorised transaction"
    Public Const ERRNO_OFFLINETX_ALREADYAUTHORISED As Integer = &H75D9

    Public Const ERRMSG_OFFLINETX_EMPTYAUTHCODE As String = "Authorisation code is empty"
    ''' <summary>
    ''' EMPTYAUTHCODE (30170) and CANNOTDECLINEAUTH (30171) end the second offline run. The second
    ''' covers declining rather than confirming.
    ''' </summary>
    Public Const ERRNO_OFFLINETX_EMPTYAUTHCODE As Integer = &H75DA

    Public Const ERRMSG_OFFLINETX_CANNOTDECLINEAUTH As String = "Cannot decline an already authorised transaction"
    Public Const ERRNO_OFFLINETX_CANNOTDECLINEAUTH As Integer = &H75DB

#End Region

#Region "PayRouter Com Port - No Ack Reponse After Send Error Msgs"

    ''' <summary>
    ''' 30172 is a com port code that sits outside both com port regions (30079 to 30082 and 30088
    ''' to 30092).
    ''' </summary>
    Public Const ERRMSG_PRSCOMMS_NOACKTOREQUEST As String = "Timed out waiting for ACK from server"
    ''' <summary>
    ''' &amp;H75DC is 30172.
    ''' </summary>
    Public Const ERRNO_PRSCOMMS_NOACKTOREQUEST As Integer = &H75DC

#End Region

#Region "Login Response - Offline Error Messages"

    ''' <summary>
    ''' 30173 is a single login code. Its text rules out training mode while the till is offline.
    ''' </summary>
    Public Const ERRMSG_PRLOGIN_NOOFFLINETRAINMODE As String = "Training mode not permitted when till is in offline mode"
    ''' <summary>
    ''' &amp;H75DD is 30173.
    ''' </summary>
    Public Const ERRNO_PRLOGIN_NOOFFLINETRAINMODE As Integer = &H75DD

#End Region

#Region "GiftCardOnlinePacket - Gift Card Admin Error Messages"

    ''' <summary>
    ''' The gift card texts are declared before their numbers. They pair by suffix with 30174 to
    ''' 30176.
    ''' </summary>
    Public Const ERRMSG_PRGIFTCARDADMIN_BUILDPAYLOAD As String = "Error building giftcard admin payload packet"
    Public Const ERRMSG_PRGIFTCARDADMIN_BREAKPAYLOAD As String = "Error breaking out giftcard admin response payload packet"
    Public Const ERRMSG_PRGIFTCARDADMIN_INVALIDNOFIELDS As String = "Invalid number of fields in giftcard admin response payload packet"

    ''' <summary>
    ''' &amp;H75DE to &amp;H75E0 are 30174 to 30176.
    ''' </summary>
    Public Const ERRNO_PRGIFTCARDADMIN_BUILDPAYLOAD As Integer = &H75DE
    ''' <summary>
    ''' Break out is 30175 and field count is 30176, the same order as the card enquiry block.
    ''' </summary>
    Public Const ERRNO_PRGIFTCARDADMIN_BREAKPAYLOAD As Integer = &H75DF
    Public Const ERRNO_PRGIFTCARDADMIN_INVALIDNOFIELDS As Integer = &H75E0

#End Region

#Region "Confirm Transaction Error Messages (continued)"

    ''' <summary>
    ''' &amp;H75E1 and &amp;H75E2 are 30177 and 30178.
    ''' </summary>
    Public Const ERRNO_PRCONFIRMTX_BREAKCONFIRMREQUEST As Integer = &H75E1
    ''' <summary>
    ''' BREAKCONFIRMREQUEST (30177) covers parsing the confirm request packet. Break out 30164
    ''' covers the response.
    ''' </summary>
    Public Const ERRMSG_PRCONFIRMTX_BREAKCONFIRMREQUEST As String = "Error breaking out Confirm transaction request packet"

    Public Const ERRMSG_PRCONFIRMTX_TOOFEWFIELDSREQUESTPACKET As String = "Too few fields in Confirm Transaction request packet"
    ''' <summary>
    ''' 30178 is the request-side counterpart of TOOFEWFIELDS at 30165.
    ''' </summary>
    Public Const ERRNO_PRCONFIRMTX_TOOFEWFIELDSREQUESTPACKET As Integer = &H75E2

#End Region

#Region "ConfirmFile Error Messages "

    ''' <summary>
    ''' Each code here is its transaction-file counterpart plus 71, e.g. &amp;H759C + &amp;H47 =
    ''' &amp;H75E3. TOOFEWFIELDS at &amp;H75F1 (30193) is the only one without a counterpart.
    ''' </summary>
    Public Const ERRMSG_CONFIRMFILE_EMPTYFILELOC As String = "Confirm transaction file location is an empty string"
    ''' <summary>
    ''' EMPTYFILELOC is 30179, which is 30108 + 71, the transaction-file empty-location code.
    ''' </summary>
    Public Const ERRNO_CONFIRMFILE_EMPTYFILELOC As Integer = &H75E3

    Public Const ERRMSG_CONFIRMFILE_EMPTYBACKUPFILELOC As String = "Backup confirm transaction file location is an empty string"
    Public Const ERRNO_CONFIRMFILE_EMPTYBACKUPFILELOC As Integer = &H75E4

    Public Const ERRMSG_CONFIRMFILE_DELETETMPFILE As String = "Error deleting temporary confirm transaction file"
    Public Const ERRNO_CONFIRMFILE_DELETETMPFILE As Integer = &H75E5

    Public Const ERRMSG_CONFIRMFILE_TRANSDIRNOTEXIST As String = "Confirm transaction file location does not exist"
    Public Const ERRNO_CONFIRMFILE_TRANSDIRNOTEXIST As Integer = &H75E6

    Public Const ERRMSG_CONFIRMFILE_BACKUPTRANSDIRNOTEXIST As String = "Backup confirm transaction file location does not exist"
    Public Const ERRNO_CONFIRMFILE_BACKUPTRANSDIRNOTEXIST As Integer = &H75E7

    Public Const ERRMSG_CONFIRMFILE_FAILOPENFILE As String = "Failed opening confirm transaction file"
    Public Const ERRNO_CONFIRMFILE_FAILOPENFILE As Integer = &H75E8

    Public Const ERRMSG_CONFIRMFILE_FAILREADHEADER As String = "Failed reading confirm transaction file header record"
    Public Const ERRNO_CONFIRMFILE_FAILREADHEADER As Integer = &H75E9

    Public Const ERRMSG_CONFIRMFILE_FAILOPENTMPFILE As String = "Failed opening temporary confirm transaction file"
    Public Const ERRNO_CONFIRMFILE_FAILOPENTMPFILE As Integer = &H75EA

    Public Const ERRMSG_CONFIRMFILE_WRITEDATAFILE As String = "Failed writing data to confirm transaction file"
    ''' <summary>
    ''' WRITEDATAFILE is &amp;H75EB, 30187, which is 30116 + 71. Unlike its transaction-file
    ''' counterpart, its text names the file.
    ''' </summary>
    Public Const ERRNO_CONFIRMFILE_WRITEDATAFILE As Integer = &H75EB

    Public Const ERRMSG_CONFIRMFILE_READDATAFILE As String = "Failed reading data from confirm transaction file"
    Public Const ERRNO_CONFIRMFILE_READDATAFILE As Integer = &H75EC

    Public Const ERRMSG_CONFIRMFILE_ENCRYPTTRANS As String = "Failed encrypting confirm transaction record"
    Public Const ERRNO_CONFIRMFILE_ENCRYPTTRANS As Integer = &H75ED

    Public Const ERRMSG_CONFIRMFILE_COPYTMPTOTRANS As String = "Failed copying temporary file to confirm transaction file"
    Public Const ERRNO_CONFIRMFILE_COPYTMPTOTRANS As Integer = &H75EE

    Public Const ERRMSG_CONFIRMFILE_COPYTRANSTOBACKUP As String = "Failed copying confirm transaction file to backup location"
    Public Const ERRNO_CONFIRMFILE_COPYTRANSTOBACKUP As Integer = &H75EF

    Public Const ERRMSG_CONFIRMFILE_DECRYPTTRANSREC As String = "Failed decrypting confirm transaction record"
    Public Const ERRNO_CONFIRMFILE_DECRYPTTRANSREC As Integer = &H75F0

    Public Const ERRMSG_CONFIRMFILE_TOOFEWFIELDS As String = "Too few fields in confirm file record packet"
    ''' <summary>
    ''' TOOFEWFIELDS is 30193, the last confirm-file code. It is 71 above 30122, which is
    ''' ERRNO_OFFLINETX_CONFIGFAILURE, not a transaction-file code.
    ''' </summary>
    Public Const ERRNO_CONFIRMFILE_TOOFEWFIELDS As Integer = &H75F1

#End Region


#Region "Offline Tx File Error Messages"

    ''' <summary>
    ''' Offline file lookup has the file not found at 30194 and the transaction not found inside it
    ''' at 30195.
    ''' </summary>
    Public Const ERRMSG_OFFLINETX_FILENOTFOUND As String = "Offline transaction file not found"
    ''' <summary>
    ''' &amp;H75F2 and &amp;H75F3 are 30194 and 30195.
    ''' </summary>
    Public Const ERRNO_OFFLINETX_FILENOTFOUND As Integer = &H75F2

    Public Const ERRMSG_OFFLINETX_TRANSNOTFOUND As String = "Offline transaction not found in offline transaction file"
    Public Const ERRNO_OFFLINETX_TRANSNOTFOUND As Integer = &H75F3

#End Region

#Region "Encryption Key File Error Message Codes."

    ''' <summary>
    ''' &amp;H75F4 to &amp;H75F8 are 30196 to 30200.
    ''' </summary>
    Public Const ERRNO_ENCRYPTKEYFILE_FILENOTFOUND As Integer = &H75F4
    ''' <summary>
    ''' The encryption key texts end with a full stop, as do the public key texts below. Any text
    ''' appended directly follows that stop.
    ''' </summary>
    Public Const ERRMSG_ENCRYPTKEYFILE_FILENOTFOUND As String = "Encryption key file not found."
    Public Const ERRNO_ENCRYPTKEYFILE_INVALIDKEYINDEX As Integer = &H75F5
    Public Const ERRMSG_ENCRYPTKEYFILE_INVALIDKEYINDEX As String = "Invalid encryption key index."
    ''' <summary>
    ''' INVALIDKEYSIZE is 30198, INVALIDEXPDATE 30199 and ZEROLENGTHKEY 30200. A key of length zero
    ''' has its own code, apart from the size check.
    ''' </summary>
    Public Const ERRNO_ENCRYPTKEYFILE_INVALIDKEYSIZE As Integer = &H75F6
    Public Const ERRMSG_ENCRYPTKEYFILE_INVALIDKEYSIZE As String = "Invalid encryption key size."
    Public Const ERRNO_ENCRYPTKEYFILE_INVALIDEXPDATE As Integer = &H75F7
    Public Const ERRMSG_ENCRYPTKEYFILE_INVALIDEXPDATE As String = "Invaliid encryption expiry date."
    Public Const ERRNO_ENCRYPTKEYFILE_ZEROLENGTHKEY As Integer = &H75F8
    Public Const ERRMSG_ENCRYPTKEYFILE_ZEROLENGTHKEY As String = "Zero length encryption key."

#End Region

#Region "PR Public Key Error Message Codes."

    ''' <summary>
    ''' &amp;H75F9 to &amp;H75FB are 30201 to 30203.
    ''' </summary>
    Public Const ERRNO_PRPUBLICKEY_BREAKOUTFIELDS As Integer = &H75F9
    ''' <summary>
    ''' Public key runs break out 30201, field count 30202, expiry 30203. All three texts refer to
    ''' the response packet.
    ''' </summary>
    Public Const ERRMSG_PRPUBLICKEY_BREAKOUTFIELDS As String = "Failed breaking out public key response packet."
    Public Const ERRNO_PRPUBLICKEY_INVALINUMFIELDS As Integer = &H75FA
    Public Const ERRMSG_PRPUBLICKEY_INVALINUMFIELDS As String = "Invalid number of fields in public key response packet."
    ''' <summary>
    ''' 30203 is the expiry date from the public key response. ERRNO_ENCRYPTKEYFILE_INVALIDEXPDATE
    ''' (30199) is the expiry date from the key file.
    ''' </summary>
    Public Const ERRNO_PRPUBLICKEY_INVALIDEXPDATE As Integer = &H75FB
    Public Const ERRMSG_PRPUBLICKEY_INVALIDEXPDATE As String = "Invalid key expiry date in public key response packet."

#End Region

#Region "TOPUP Enquiry Error Messages "

    ''' <summary>
    ''' &amp;H75FC to &amp;H75FE are 30204 to 30206.
    ''' </summary>
    Public Const ERRNO_PRTOPUPENQUIRY_BUILDPAYLOAD As Integer = &H75FC
    ''' <summary>
    ''' Topup enquiry runs build 30204, break out 30205, field count 30206.
    ''' </summary>
    Public Const ERRNO_PRTOPUPENQUIRY_BREAKPAYLOAD As Integer = &H75FD
    Public Const ERRNO_PRTOPUPENQUIRY_INVALIDNOFIELDS As Integer = &H75FE

    Public Const ERRMSG_PRTOPUPENQUIRY_BUILDPAYLOAD As String = "Error building topup enquiry payload packet"
    Public Const ERRMSG_PRTOPUPENQUIRY_BREAKPAYLOAD As String = "Error breaking out topup enquiry response payload packet"
    Public Const ERRMSG_PRTOPUPENQUIRY_INVALIDNOFIELDS As String = "Invalid number of fields in topup enquiry response payload packet"

#End Region

#Region "TOPUP Auth Error"

    ''' <summary>
    ''' &amp;H75FF to &amp;H7601 are 30207 to 30209.
    ''' </summary>
    Public Const ERRNO_PRTOPUPAUTH_BUILDPAYLOAD As Integer = &H75FF
    ''' <summary>
    ''' &amp;H7600 (30208) comes right after &amp;H75FF (30207), where the third hex digit rolls
    ''' over. The field count code follows at &amp;H7601 (30209).
    ''' </summary>
    Public Const ERRNO_PRTOPUPAUTH_BREAKPAYLOAD As Integer = &H7600
    Public Const ERRNO_PRTOPUPAUTH_INVALIDNOFIELDS As Integer = &H7601

    Public Const ERRMSG_PRTOPUPAUTH_BUILDPAYLOAD As String = "Error building topup authorisation payload packet"
    Public Const ERRMSG_PRTOPUPAUTH_BREAKPAYLOAD As String = "Error breaking out topup authorisation response payload packet"
    Public Const ERRMSG_PRTOPUPAUTH_INVALIDNOFIELDS As String = "Invalid number of fields in topup authorisation response payload packet"

#End Region


#Region "Voucher Data Error Messages "
    ''' <summary>
    ''' &amp;H7602 and &amp;H7603 are 30210 and 30211.
    ''' </summary>
    Public Const ERRNO_EVOUCHER_GETTINGINFO As Integer = &H7602
    ''' <summary>
    ''' GETTINGINFO (30210) covers reading an EVoucher info line and INVALIDINFO (30211) covers its
    ''' content, according to their texts.
    ''' </summary>
    Public Const ERRNO_EVOUCHER_INVALIDINFO As Integer = &H7603
    ''' <summary>
    ''' Both EVoucher messages end in a space, so text appended to them is separated from the word
    ''' "line".
    ''' </summary>
    Public Const ERRMSG_EVOUCHER_GETTINGINFO As String = "Error getting EVoucher info line "
    Public Const ERRMSG_EVOUCHER_INVALIDINFO As String = "Invalid EVoucher info line "
#End Region

#Region "Disconnected confirmattion Error Message Codes."

    ''' <summary>
    ''' &amp;H7604 (30212) is the highest hex-written code in this module.
    ''' </summary>
    Public Const ERRNO_DISCONNECTEDCONFIRM_NOTFOUND As Integer = &H7604
    ''' <summary>
    ''' This text speaks of an offline confirmation that could not be found. It is the only code in
    ''' this region.
    ''' </summary>
    Public Const ERRMSG_DISCONNECTEDCONFIRM_NOTFOUND As String = "Failed finding offline confirmation"

#End Region

End Module
