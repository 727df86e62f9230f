' Converts the fixed nine-field, comma-separated header that starts each packet to and from the
' values held in this object. BuildPacket takes the packet type, direction, attempt, header error
' code, client and merchant IDs and payload length from the properties. It turns the type and
' direction enums into short wire codes, picks a protocol version from the owning session's
' parameters and joins the fields through CSVRecord. BreakOutPacket reverses this, splitting a
' received header and mapping the codes back to enums. CheckForCSVHeader scans a raw receive
' buffer to tell whether a whole header has arrived and where the payload starts. Build and parse
' both return 0 on success; otherwise they return 1 and leave a message and code in the error
' properties.
Option Strict Off
Option Explicit On

Imports Zenvito.Library.Common

''' <summary>
''' One instance holds the header for one packet. Its values are filled either by the caller through
''' the properties before BuildPacket, or by BreakOutPacket from received text. BuildPacket needs
''' the session passed to the constructor, because the protocol version is read from it on every
''' build.
''' </summary>
Friend Class TPRHeaderPkt

#Region "Methods"
    'PRHEADERPKT_PACKETTYPE enumerations
    Public Enum PRHEADERPKT_PACKETTYPE
        ''' <summary>
        ''' Members without an explicit value count up by one from UNKNOWN = 0, so LOGIN is 1, BATCH
        ''' 4, GRATUITY 8 and TERMINALINSTRUCTION 89.
        ''' </summary>
        PRHDRPKT_PT_UNKNOWN = 0
        PRHDRPKT_PT_LOGIN
        PRHDRPKT_PT_PASSWORD
        PRHDRPKT_PT_AUTHORISE
        PRHDRPKT_PT_BATCH
        PRHDRPKT_PT_CARDENQUIRY
        PRHDRPKT_PT_DELAY
        PRHDRPKT_PT_ERROR
        PRHDRPKT_PT_GRATUITY
        PRHDRPKT_PT_FETCHFILE
        PRHDRPKT_PT_SAVETRANS
        PRHDRPKT_PT_REPORT
        PRHDRPKT_PT_INFORMATION
        PRHDRPKT_PT_ARCHIVE
        PRHDRPKT_PT_DCCENQUIRY
        PRHDRPKT_PT_DCCNOTIFICATION
        PRHDRPKT_PT_PING
        PRHDRPKT_PT_BATCHENQUIRY
        PRHDRPKT_PT_TERMINATE
        PRHDRPKT_PT_UPDATESOFTWARE
        PRHDRPKT_PT_DOWNLOADSOFTWARE
        PRHDRPKT_PT_SESSIONENQUIRY
        PRHDRPKT_PT_CANCELTRANS
        PRHDRPKT_PT_ENCRYPTED
        PRHDRPKT_PT_PUBLICKEY
        PRHDRPKT_PT_SESSIONKEY
        PRHDRPKT_PT_LOGOUT
        PRHDRPKT_PT_SESSIONEND
        PRHDRPKT_PT_STARTPAYROUTER
        PRHDRPKT_PT_PREAUTHINFO
        PRHDRPKT_PT_STATUSMSG
        PRHDRPKT_PT_SMCARDINFO
        PRHDRPKT_PT_SMADDAMOUNT
        PRHDRPKT_PT_SMPREONLINE
        PRHDRPKT_PT_SMAUTHREQ
        PRHDRPKT_PT_SMAUTHRSP
        PRHDRPKT_PT_SMCLOSE
        ''' <summary>
        ''' SMSHOWTEXT has no wire code. GetPacketTypeIDStr returns an empty string for it and
        ''' GetPacketTypeEnum can never produce it, yet GetProtocolVersion still lists it among the
        ''' types that follow the offline setting.
        ''' </summary>
        PRHDRPKT_PT_SMSHOWTEXT
        PRHDRPKT_PT_SMTAGS
        PRHDRPKT_PT_SMPINBYPASS
        PRHDRPKT_PT_RECEIPTINFO
        PRHDRPKT_PT_SMFALLBACK
        PRHDRPKT_PT_PETROLENQUIRY
        PRHDRPKT_PT_PETROLPRICELOOKUP
        PRHDRPKT_PT_PETROLAUTH
        PRHDRPKT_PT_PETROLSAVE
        PRHDRPKT_PT_PETROLCANCEL
        PRHDRPKT_PT_CARDREADERSTATUS
        PRHDRPKT_PT_LIMITSENQUIRY
        PRHDRPKT_PT_PRIVATESAVE
        PRHDRPKT_PT_CONFIRMTX
        PRHDRPKT_PT_REMOVECARD
        PRHDRPKT_PT_GIFTCARDADMIN
        PRHDRPKT_PT_PRIVATECONFIRM
        PRHDRPKT_PT_TOPUPENQUIRY
        PRHDRPKT_PT_TOPUPAUTH
        PRHDRPKT_PT_ACTIVATION
        PRHDRPKT_PT_PINVERIFY
        PRHDRPKT_PT_TFSSAVE
        PRHDRPKT_PT_TFSCONFIRM
        PRHDRPKT_PT_TFSRECEIPTINFO
        PRHDRPKT_PT_TFSREFUNDDATA
        PRHDRPKT_PT_CARDTOKEN
        ''' <summary>
        ''' PUBLICKEYSESSIONDECLINED is sent with the same "k" code as PUBLICKEY, so after a round
        ''' trip through BuildPacket and BreakOutPacket it reads back as PUBLICKEY.
        ''' </summary>
        PRHDRPKT_PT_PUBLICKEYSESSIONDECLINED
        PRHDRPKT_PT_STANDINCHECK
        PRHDRPKT_PT_STARTTRANSACTION
        PRHDRPKT_PT_SMNOTIFYCONFIRM
        PRHDRPKT_PT_SMDCCPROMPT    'SmartMisc
        PRHDRPKT_PT_CHECKPAYMENT   'SmartMisc
        PRHDRPKT_PT_PAYMENT        'SmartMisc
        PRHDRPKT_PT_SMGETDATA      'SmartMisc
        PRHDRPKT_PT_PAYROUTERADMIN
        PRHDRPKT_PT_SMCHIPFUELREQUIREMENT
        PRHDRPKT_PT_TFELLIGIBILITY
        ''' <summary>
        ''' Referred to by this exact spelling in both mapping functions, where it pairs with "RD".
        ''' </summary>
        PRHSRPKT_PT_RENDEREDRECEIPT      'SmartMisc
        PRHDRPKT_PT_TFPRODUCTINFO
        PRHDRPKT_PT_TFTOKENLOOKUP
        PRHDRPKT_PT_SMPEDREFERRAL        'SmartMisc
        PRHDRPKT_PT_SMPEDDEVICEINFO      'SmartMisc
        PRHDRPKT_PT_BULKTOKEN
        PRHDRPKT_PT_BULKPAN
        PRHDRPKT_PT_OPENSCAN
        PRHDRPKT_PT_READBARCODE
        PRHDRPKT_PT_CLOSESCAN
        PRHDRPKT_PT_SMCONTACTLESSINFO
        PRHDRPKT_PT_GETBULKCLOUDPAYMENTS
        PRHDRPKT_PT_SMPEDCONFIGREQUEST
        PRHDRPKT_PT_SMPEDCONFIGUPDATE
        PRHDRPKT_PT_CERTIFICATEVALIDATION
        PRHDRPKT_PT_TERMINALINSTRUCTION
        ''' <summary>
        ''' The fixed values 90 to 92 follow straight on from TERMINALINSTRUCTION at 89. Adding an
        ''' unvalued member anywhere above would push TERMINALINSTRUCTION to 90, giving two names
        ''' one value. The Select Case blocks would then resolve both to whichever case is listed
        ''' first.
        ''' </summary>
        PRHDRPKT_PT_GRATUITYAMOUNTREQUEST = 90
        PRHDRPKT_PT_DONATIONENQUIRY = 91
        PRHDRPKT_PT_SMPEDDONATIONPROMPT = 92
        ' Other spellings of the types above, with the same values.
        PRHDRPKT_PT_NULL = PRHDRPKT_PT_UNKNOWN
        ''' <summary>
        ''' The aliases add no new values, because each equals an earlier member.
        ''' REVERSETRANSACTION, for example, selects the SMADDAMOUNT case and is sent as "a", and a
        ''' parsed "a" compares equal to either name.
        ''' </summary>
        PRHDRPKT_PT_BTRANSBATCH = PRHDRPKT_PT_BATCH
        ''' <summary>
        ''' Equals GRATUITY, which is 8 by the count above.
        ''' </summary>
        PRHDRPKT_PT_SEPPACKETSTYPEMIN = PRHDRPKT_PT_GRATUITY
        PRHDRPKT_PT_REVERSETRANSACTION = PRHDRPKT_PT_SMADDAMOUNT
        PRHDRPKT_PT_PETROLAUTHREQUEST = PRHDRPKT_PT_PETROLAUTH
        PRHDRPKT_PT_PETROLSAVEREQUEST = PRHDRPKT_PT_PETROLSAVE
        PRHDRPKT_PT_OPENSCANRSP = PRHDRPKT_PT_OPENSCAN
        PRHDRPKT_PT_READBARCODERSP = PRHDRPKT_PT_READBARCODE
        PRHDRPKT_PT_CLOSESCANRSP = PRHDRPKT_PT_CLOSESCAN
    End Enum
    'PRHEADERPKT_PACKETDIRECTION enumerations
    Public Enum PRHEADERPKT_PACKETDIRECTION
        ''' <summary>
        ''' REQUEST is 0 and RESPONSE 1; GetPacketDirectionStr and GetPacketDirectionEnum turn them
        ''' into "Q" and "P" and back.
        ''' </summary>
        PRHDRPKT_PD_REQUEST = 0
        PRHDRPKT_PD_RESPONSE
    End Enum

    'PktID defintions
    Private Const PKTID_LOGIN As String = "L"
    ''' <summary>
    ''' These codes are matched by Select Case string comparison below. Several differ only by
    ''' letter case ("p"/"P", "s"/"S", "e"/"E", "c"/"C"), so they stay distinct only while that
    ''' comparison is case-sensitive, and each must keep its exact case.
    ''' </summary>
    Private Const PKTID_PASSWORD As String = "p"
    Private Const PKTID_AUTHORISE As String = "A"
    Private Const PKTID_BATCH As String = "B"
    Private Const PKTID_CARDENQUIRY As String = "C"
    Private Const PKTID_DELAY As String = "D"
    Private Const PKTID_ERROR As String = "E"
    Private Const PKTID_GRATUITY As String = "G"
    Private Const PKTID_FETCHFILE As String = "H"
    Private Const PKTID_SAVETRANS As String = "S"
    Private Const PKTID_REPORT As String = "R"
    Private Const PKTID_INFORMATION As String = "I"
    Private Const PKTID_ARCHIVE As String = "M"
    Private Const PKTID_DCCENQUIRY As String = "N"
    Private Const PKTID_PING As String = "P"
    Private Const PKTID_BATCHENQUIRY As String = "Q"
    Private Const PKTID_TERMINATE As String = "T"
    Private Const PKTID_UPDATESOFTWARE As String = "U"
    Private Const PKTID_DOWNLOADSOFTWARE As String = "V"
    Private Const PKTID_SESSIONENQUIRY As String = "W"
    Private Const PKTID_CANCELTRANS As String = "X"
    Private Const PKTID_ENCRYPTED As String = "Y"
    Private Const PKTID_PUBLICKEY As String = "k"
    Private Const PKTID_SESSIONKEY As String = "s"
    Private Const PKTID_LOGOUT As String = "o"
    Private Const PKTID_SESSIONEND As String = "e"
    Private Const PKTID_STARTPAYROUTER As String = "i"
    ''' <summary>
    ''' "PA" is two characters, and Select Case compares whole strings, so it never matches the "P"
    ''' used for PING.
    ''' </summary>
    Private Const PKTID_PREAUTHINFO As String = "PA"
    Private Const PKTID_STATUSMSG As String = "n"
    Private Const PKTID_SMCARDINFO As String = "c"
    Private Const PKTID_SMADDAMOUNT As String = "a"
    Private Const PKTID_SMPREONLINE As String = "q"
    Private Const PKTID_SMAUTHREQ As String = "u"
    Private Const PKTID_SMAUTHRSP As String = "v"
    Private Const PKTID_SMCLOSE As String = "f"
    Private Const PKTID_SMTAGS As String = "t"
    Private Const PKTID_SMPINBYPASS As String = "y"
    Private Const PKTID_RECEIPTINFO As String = "z"
    Private Const PKTID_SMFALLBACK As String = "x"
    Private Const PKTID_PETROLENQUIRY As String = "6"
    Private Const PKTID_PETROLPRICELOOKUP As String = "0"
    Private Const PKTID_PETROLAUTH As String = "7"
    Private Const PKTID_PETROLSAVE As String = "8"
    Private Const PKTID_PETROLCANCEL As String = "9"
    Private Const PKTID_CARDREADERSTATUS As String = "1"
    Private Const PKTID_LIMITSENQUIRY As String = "2"
    Private Const PKTID_PRIVATESAVE As String = "!"
    Private Const PKTID_CONFIRMTX As String = "$"
    Private Const PKTID_REMOVECARD As String = "&"
    Private Const PKTID_GIFTCARDADMIN As String = "g"
    Private Const PKTID_PRIVATECONFIRM As String = "_"
    Private Const PKTID_TOPUPENQUIRY As String = "?"
    ''' <summary>
    ''' This code is a single character outside ASCII, so the bytes sent for it depend on the text
    ''' encoding used wherever the header string is written and read.
    ''' </summary>
    Private Const PKTID_TOPUPAUTH As String = "£"
    Private Const PKTID_ACTIVATION As String = "#"
    Private Const PKTID_PINVERIFY As String = "*"
    Private Const PKTID_TFSSAVE As String = ";"
    Private Const PKTID_TFSRECEIPTINFO As String = ":"
    Private Const PKTID_TFSCONFIRM As String = "~"
    Private Const PKTID_TFSREFUNDDATA As String = "("
    Private Const PKTID_CARDTOKEN As String = "F" 'Not receipted
    Private Const PKTID_STANDINCHECK As String = "@"
    Private Const PKTID_STARTTRANSACTION As String = "."
    Private Const PKTID_SMNOTIFYCONFIRM As String = "/"
    Private Const PKTID_SMDCCPROMPT As String = "d"
    Private Const PKTID_CHECKPAYMENT As String = "PS"
    Private Const PKTID_PAYMENT As String = "PU"
    Private Const PKTID_SMGETDATA As String = "GD"
    ''' <summary>
    ''' "H" is also FETCHFILE's code. GetPacketTypeEnum has a case only for this constant, so a
    ''' parsed "H" always yields PAYROUTERADMIN.
    ''' </summary>
    Private Const PKTID_PAYROUTERADMIN As String = "H"
    Private Const PKTID_SMCHIPFUELREQUIREMENT As String = "FC"
    Private Const PKTID_TFELLIGIBILITY As String = "+"
    Private Const PKTID_RENDEREDRECEIPT As String = "RD"
    Private Const PKTID_TFPRODUCTINFO As String = "]"
    Private Const PKTID_TFTOKENLOOKUP As String = "["
    Private Const PKTID_PEDREFERRAL As String = "VA"
    Private Const PKTID_PEDDEVICEINFO As String = "SP"
    Private Const PKTID_BULKTOKEN As String = "BT"
    Private Const PKTID_BULKPAN As String = "BP"
    Private Const PKTID_BARCODE_OPENSCAN As String = "BO"
    Private Const PKTID_BARCODE_CLOSESCAN As String = "BC"
    Private Const PKTID_BARCODE_READ As String = "BR"
    ''' <summary>
    ''' Two lowercase letters; it matches only the full string "ci", never the single "c" of
    ''' SMCARDINFO.
    ''' </summary>
    Private Const PKTID_SMCONTACTLESSINFO As String = "ci"

    'Packet Direction
    Private Const PKTDIR_REQUEST As String = "Q"
    Private Const PKTDIR_RESPONSE As String = "P"

    'PktID defintions
    Private Const PKTID_GETBULKCLOUDPAYMENTS As String = "BD"
    Private Const PKTID_PEDCONFIGREQUEST As String = "CR"
    Private Const PKTID_PEDCONFIGUPDATE As String = "CU"
    Private Const PKTID_CERTIFICATEVALIDATION As String = "CV"
    Private Const PKTID_TERMINALINSTRUCTION As String = "TI"
    
    Private Const PKTID_GRATUITYAMOUNTREQUEST As String = "GA"
    Private Const PKTID_DONATIONENQUIRYREQUEST As String = "DE"
    Private Const PKTID_SMDONATIONPROMPT As String = "DP"

    'PRHEADERPKT_FIELDINDICES enumerations
    Private Const HDR_FLDCNT As Short = 9
    Private Const FLDID_PROTOCOLVER As Short = 0
    Private Const FLDID_PACKETLEN As Short = 1
    Private Const FLDID_PACKETTYPE As Short = 2
    Private Const FLDID_PACKETDIR As Short = 3
    Private Const FLDID_ATTEMPT As Short = 4
    Private Const FLDID_ERRORCODE As Short = 5
    Private Const FLDID_CLIENTID As Short = 6
    Private Const FLDID_MERCHANTID As Short = 7

    ''' <summary>
    ''' A null session is only logged. The instance is still created with _session left as Nothing,
    ''' so a later BuildPacket throws inside GetProtocolVersion and reports it through its catch
    ''' block as ERRNO_GENERAL_TRAPPEDERROR.
    ''' </summary>
    Public Sub New(ByRef session As PRClientSession)
        If (session Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo, -1)
        Else
            _session = session
        End If
    End Sub

    ''' <summary>
    ''' Serialises the current property values into strPacket and returns 0 on success or 1 on
    ''' failure. On failure the reason is left in strErrorMessage and lErrorCode. The length field
    ''' is copied from lPayLoadLength as the caller set it, so it must already match the payload
    ''' that follows; nothing here measures the payload.
    ''' </summary>
    Public Function BuildPacket(ByRef strPacket As String, Optional ByVal bForceSmPacket As Boolean = False) As Integer
        ' Declared with upper bound HDR_FLDCNT, so the array has ten slots (0 to 9). Only 0 to 8
        ' are filled, and HDR_FLDCNT (9) is passed as the field count.
        Dim strFields(HDR_FLDCNT) As String
        Dim CSVRecord As CSVRecord

        Try

            ' Start at failure, so every exit returns 1 unless the success branch overwrites it.
            BuildPacket = 1

            CSVRecord = New CSVRecord
            ' The version is worked out afresh from the packet type and the session on every
            ' build. The strProtocolVersion value that BreakOutPacket fills is not used here.
            strFields(FLDID_PROTOCOLVER) = GetProtocolVersion(m_lPacketType, bForceSmPacket)
            ' Written straight from the property as decimal text, with no check against any
            ' payload.
            strFields(FLDID_PACKETLEN) = CStr(m_lPayloadLength)
            ' A type with no code, such as UNKNOWN or SMSHOWTEXT, gives an empty type field rather
            ' than an error.
            strFields(FLDID_PACKETTYPE) = GetPacketTypeIDStr(m_lPacketType)
            strFields(FLDID_PACKETDIR) = GetPacketDirectionStr(m_lPacketDirection)
            ' The attempt and the header error code go out as plain decimal text via CStr; the
            ' client and merchant IDs are copied as given.
            strFields(FLDID_ATTEMPT) = CStr(m_lAttempt)
            strFields(FLDID_ERRORCODE) = CStr(m_lPktErrorCode)
            strFields(FLDID_CLIENTID) = m_strClientID
            strFields(FLDID_MERCHANTID) = m_strMerchantID
            ' The ninth field is left empty so the header always carries nine fields.
            strFields(8) = ""

            ' A non-zero result from CSVRecord means failure, and its message is appended to ours.
            ' On zero the result is set to False, which Option Strict Off converts to the Integer
            ' 0 that marks success.
            If CSVRecord.BuildPacket(strFields, HDR_FLDCNT, strPacket) <> 0 Then
                m_strErrorMessage = "Error building Payrouter header packet - " & CSVRecord.ErrorInformation.ErrorMessage
                m_lErrorCode = ERRNO_PRHEADERPKT_BUILDPACKET
            Else
                'Success
                BuildPacket = False
                Exit Function
            End If

            ' Reached only after the CSVRecord failure branch, so it returns the 1 set at the
            ' start.
            Exit Function

        Catch ex As Exception
            ' Any exception, including the one a null session causes, becomes
            ' ERRNO_GENERAL_TRAPPEDERROR with the exception text. strPacket is not cleared here.
            m_strErrorMessage = "TPRHeaderPkt.BuildPacket() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildPacket = 1 'Failure
        End Try
    End Function

    ''' <summary>
    ''' Parses a received header string into the properties and returns 0 on success or 1 on
    ''' failure. A split failure or too few fields is rejected before any property changes, so the
    ''' previous header values stay in place. Fields beyond the ninth are ignored, so a longer
    ''' record is accepted.
    ''' </summary>
    Public Function BreakOutPacket(ByVal strPacket As String) As Integer
        Dim CSVRecord As CSVRecord
        ' Starts with one slot. It is handed to BreakOutFields along with i to receive the split
        ' fields and their count.
        Dim strFields(0) As String
        Dim i As Integer
        Dim iNumberOfFields As Short

        Try
            BreakOutPacket = 1

            CSVRecord = New CSVRecord
            If CSVRecord.BreakOutFields(strFields, i, strPacket) <> 0 Then
                ' The whole received string goes into the message, to show what failed to split.
                m_strErrorMessage = "Error breaking out PayRouter header packet - " & strPacket
                m_lErrorCode = ERRNO_PRHEADERPKT_BREAKOUTHDR
                Exit Function
            Else
                iNumberOfFields = i
            End If

            ' A record of eight fields fails here with ERRNO_PRHEADERPKT_INVALINOFIELDS; nine or
            ' more pass.
            If (iNumberOfFields < (HDR_FLDCNT)) Then
                m_strErrorMessage = "Invalid number of field in PayRouter header packet - " & CStr(iNumberOfFields)

                m_lErrorCode = ERRNO_PRHEADERPKT_INVALINOFIELDS
                Exit Function
            End If

            ' Index 8 and anything after it are not read. The protocol version is kept as text,
            ' whereas BuildPacket derives it again from the session.
            m_strProtocolVersion = strFields(FLDID_PROTOCOLVER)
            ' Length, attempt and header error code are turned back into integers through
            ' TextUtils.ConvertToInt.
            m_lPayloadLength = TextUtils.ConvertToInt(strFields(FLDID_PACKETLEN))
            ' An unrecognised code becomes UNKNOWN (0) instead of failing the parse, so a caller
            ' that needs a known type has to test for that value.
            m_lPacketType = GetPacketTypeEnum(strFields(FLDID_PACKETTYPE))
            m_lPacketDirection = GetPacketDirectionEnum(strFields(FLDID_PACKETDIR))
            m_lAttempt = TextUtils.ConvertToInt(strFields(FLDID_ATTEMPT))
            m_lPktErrorCode = TextUtils.ConvertToInt(strFields(FLDID_ERRORCODE))
            m_strClientID = strFields(FLDID_CLIENTID)
            m_strMerchantID = strFields(FLDID_MERCHANTID)

            ' False converts to 0, the success value. Any error message and code left by an
            ' earlier failure are not cleared.
            BreakOutPacket = False

            Exit Function

        Catch ex As Exception
            m_strErrorMessage = "TPRHeaderPkt.BreakOutPacket() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BreakOutPacket = 1 'Failure
        End Try
    End Function

    ''' <summary>
    ''' Only an exact "Q" means request. Every other value, including an empty field, defaults to
    ''' response, so this mapping never fails.
    ''' </summary>
    Private Function GetPacketDirectionEnum(ByVal strType As String) As PRHEADERPKT_PACKETDIRECTION
        Select Case strType
            Case PKTDIR_REQUEST
                GetPacketDirectionEnum = PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
            Case Else
                GetPacketDirectionEnum = PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_RESPONSE 'Default
        End Select
    End Function

    ''' <summary>
    ''' Any value other than REQUEST, including an out-of-range number cast to the enum, is written
    ''' as "P".
    ''' </summary>
    Private Function GetPacketDirectionStr(ByVal lType As PRHEADERPKT_PACKETDIRECTION) As String
        Select Case lType
            Case PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                GetPacketDirectionStr = PKTDIR_REQUEST
            Case Else
                GetPacketDirectionStr = PKTDIR_RESPONSE
        End Select
    End Function

    ''' <summary>
    ''' Maps a received type code to the enum by whole-string match, first matching case winning. No
    ''' case exists for FETCHFILE, SMSHOWTEXT or PUBLICKEYSESSIONDECLINED, so parsing never yields
    ''' them. The codes they share resolve to PAYROUTERADMIN and PUBLICKEY.
    ''' </summary>
    Private Function GetPacketTypeEnum(ByVal strType As String) As PRHEADERPKT_PACKETTYPE
        Select Case strType
            Case PKTID_LOGIN
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_LOGIN
            Case PKTID_PASSWORD
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PASSWORD
            Case PKTID_AUTHORISE
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_AUTHORISE
            Case PKTID_BATCH
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_BATCH
            Case PKTID_CARDENQUIRY
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CARDENQUIRY
            Case PKTID_DELAY
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_DELAY
            Case PKTID_ERROR
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
            Case PKTID_GRATUITY
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_GRATUITY
            Case PKTID_SAVETRANS
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SAVETRANS
            Case PKTID_REPORT
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_REPORT
            Case PKTID_INFORMATION
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_INFORMATION
            Case PKTID_ARCHIVE
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ARCHIVE
            Case PKTID_DCCENQUIRY
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_DCCENQUIRY
            Case PKTID_PING
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PING
            Case PKTID_BATCHENQUIRY
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_BATCHENQUIRY
            Case PKTID_TERMINATE
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
            Case PKTID_UPDATESOFTWARE
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_UPDATESOFTWARE
            Case PKTID_DOWNLOADSOFTWARE
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_DOWNLOADSOFTWARE
            Case PKTID_SESSIONENQUIRY
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SESSIONENQUIRY
            Case PKTID_CANCELTRANS
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CANCELTRANS
            Case PKTID_ENCRYPTED
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ENCRYPTED
            Case PKTID_PUBLICKEY
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PUBLICKEY
            Case PKTID_SESSIONKEY
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SESSIONKEY
            Case PKTID_LOGOUT
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_LOGOUT
            Case PKTID_SESSIONEND
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SESSIONEND
            Case PKTID_STARTPAYROUTER
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_STARTPAYROUTER
            Case PKTID_PREAUTHINFO
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PREAUTHINFO
            Case PKTID_STATUSMSG
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_STATUSMSG
            Case PKTID_SMCARDINFO
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCARDINFO
            Case PKTID_SMADDAMOUNT
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMADDAMOUNT
            Case PKTID_SMPREONLINE
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPREONLINE
            Case PKTID_SMAUTHREQ
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMAUTHREQ
            Case PKTID_SMAUTHRSP
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMAUTHRSP
            Case PKTID_SMCLOSE
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCLOSE
            Case PKTID_SMTAGS
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMTAGS
            Case PKTID_SMPINBYPASS
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPINBYPASS
            Case PKTID_RECEIPTINFO
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_RECEIPTINFO
            Case PKTID_SMFALLBACK
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMFALLBACK
            Case PKTID_PETROLENQUIRY
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLENQUIRY
            Case PKTID_PETROLPRICELOOKUP
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLPRICELOOKUP
            Case PKTID_PETROLAUTH
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLAUTH
            Case PKTID_PETROLSAVE
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLSAVE
            Case PKTID_PETROLCANCEL
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLCANCEL
            Case PKTID_CARDREADERSTATUS
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CARDREADERSTATUS
            Case PKTID_LIMITSENQUIRY
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_LIMITSENQUIRY
            Case PKTID_PRIVATESAVE
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PRIVATESAVE
            Case PKTID_CONFIRMTX
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CONFIRMTX
            Case PKTID_REMOVECARD
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_REMOVECARD
            Case PKTID_GIFTCARDADMIN
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_GIFTCARDADMIN
            Case PKTID_PRIVATECONFIRM
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PRIVATECONFIRM
            Case PKTID_TOPUPENQUIRY
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TOPUPENQUIRY
            Case PKTID_TOPUPAUTH
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TOPUPAUTH
            Case PKTID_ACTIVATION
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ACTIVATION
            Case PKTID_PINVERIFY
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PINVERIFY
            Case PKTID_TFSCONFIRM
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFSCONFIRM
            Case PKTID_TFSRECEIPTINFO
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFSRECEIPTINFO
            Case PKTID_TFSREFUNDDATA
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFSREFUNDDATA
            Case PKTID_TFSSAVE
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFSSAVE
            Case PKTID_CARDTOKEN
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CARDTOKEN
            Case PKTID_STANDINCHECK
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_STANDINCHECK
            Case PKTID_STARTTRANSACTION
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_STARTTRANSACTION
            Case PKTID_SMNOTIFYCONFIRM
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMNOTIFYCONFIRM
            Case PKTID_SMDCCPROMPT
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMDCCPROMPT
            Case PKTID_CHECKPAYMENT
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CHECKPAYMENT
            Case PKTID_PAYMENT
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PAYMENT
            Case PKTID_SMGETDATA
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMGETDATA
            ' The only case for "H", which FETCHFILE also sends.
            Case PKTID_PAYROUTERADMIN
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PAYROUTERADMIN
            Case PKTID_SMCHIPFUELREQUIREMENT
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCHIPFUELREQUIREMENT
            Case PKTID_TFELLIGIBILITY
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFELLIGIBILITY
            Case PKTID_RENDEREDRECEIPT
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHSRPKT_PT_RENDEREDRECEIPT
            Case PKTID_TFPRODUCTINFO
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFPRODUCTINFO
            Case PKTID_TFTOKENLOOKUP
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFTOKENLOOKUP
            Case PKTID_PEDREFERRAL
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDREFERRAL
            Case PKTID_PEDDEVICEINFO
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDDEVICEINFO
            Case PKTID_BULKTOKEN
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_BULKTOKEN
            Case PKTID_BULKPAN
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_BULKPAN
            Case PKTID_BARCODE_OPENSCAN
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_OPENSCAN
            Case PKTID_BARCODE_READ
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_READBARCODE
            Case PKTID_BARCODE_CLOSESCAN
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CLOSESCAN
            Case PKTID_SMCONTACTLESSINFO
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCONTACTLESSINFO
            Case PKTID_GETBULKCLOUDPAYMENTS
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_GETBULKCLOUDPAYMENTS
            Case PKTID_PEDCONFIGREQUEST
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDCONFIGREQUEST
            Case PKTID_PEDCONFIGUPDATE
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDCONFIGUPDATE
            Case PKTID_CERTIFICATEVALIDATION
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CERTIFICATEVALIDATION
            Case PKTID_TERMINALINSTRUCTION
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINALINSTRUCTION
            Case PKTID_GRATUITYAMOUNTREQUEST
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_GRATUITYAMOUNTREQUEST
            Case PKTID_DONATIONENQUIRYREQUEST
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_DONATIONENQUIRY
            Case PKTID_SMDONATIONPROMPT
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDDONATIONPROMPT
            ' Empty or unknown codes come back as UNKNOWN. A header built for SMSHOWTEXT, whose
            ' type field is empty, therefore parses back as UNKNOWN.
            Case Else
                GetPacketTypeEnum = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_UNKNOWN
        End Select
    End Function

    ''' <summary>
    ''' Inverse of GetPacketTypeEnum, used by BuildPacket for the type field. Alias members take the
    ''' same case as the member they equal, because Select Case compares values, not names.
    ''' </summary>
    Public Function GetPacketTypeIDStr(ByVal lType As PRHEADERPKT_PACKETTYPE) As String
        Select Case lType
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_LOGIN
                GetPacketTypeIDStr = PKTID_LOGIN
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PASSWORD
                GetPacketTypeIDStr = PKTID_PASSWORD
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_AUTHORISE
                GetPacketTypeIDStr = PKTID_AUTHORISE
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_BATCH
                GetPacketTypeIDStr = PKTID_BATCH
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CARDENQUIRY
                GetPacketTypeIDStr = PKTID_CARDENQUIRY
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_DELAY
                GetPacketTypeIDStr = PKTID_DELAY
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                GetPacketTypeIDStr = PKTID_ERROR
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_GRATUITY
                GetPacketTypeIDStr = PKTID_GRATUITY
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_FETCHFILE
                GetPacketTypeIDStr = PKTID_FETCHFILE
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SAVETRANS
                GetPacketTypeIDStr = PKTID_SAVETRANS
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_REPORT
                GetPacketTypeIDStr = PKTID_REPORT
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_INFORMATION
                GetPacketTypeIDStr = PKTID_INFORMATION
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ARCHIVE
                GetPacketTypeIDStr = PKTID_ARCHIVE
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_DCCENQUIRY
                GetPacketTypeIDStr = PKTID_DCCENQUIRY
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PING
                GetPacketTypeIDStr = PKTID_PING
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_BATCHENQUIRY
                GetPacketTypeIDStr = PKTID_BATCHENQUIRY
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                GetPacketTypeIDStr = PKTID_TERMINATE
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_UPDATESOFTWARE
                GetPacketTypeIDStr = PKTID_UPDATESOFTWARE
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_DOWNLOADSOFTWARE
                GetPacketTypeIDStr = PKTID_DOWNLOADSOFTWARE
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SESSIONENQUIRY
                GetPacketTypeIDStr = PKTID_SESSIONENQUIRY
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CANCELTRANS
                GetPacketTypeIDStr = PKTID_CANCELTRANS
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ENCRYPTED
                GetPacketTypeIDStr = PKTID_ENCRYPTED
            ' Both the public-key member and its declined variant send "k", so the receiving side
            ' cannot tell them apart from the header alone.
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PUBLICKEY, PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PUBLICKEYSESSIONDECLINED
                GetPacketTypeIDStr = PKTID_PUBLICKEY
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SESSIONKEY
                GetPacketTypeIDStr = PKTID_SESSIONKEY
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_LOGOUT
                GetPacketTypeIDStr = PKTID_LOGOUT
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SESSIONEND
                GetPacketTypeIDStr = PKTID_SESSIONEND
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_STARTPAYROUTER
                GetPacketTypeIDStr = PKTID_STARTPAYROUTER
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PREAUTHINFO
                GetPacketTypeIDStr = PKTID_PREAUTHINFO
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_STATUSMSG
                GetPacketTypeIDStr = PKTID_STATUSMSG
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCARDINFO
                GetPacketTypeIDStr = PKTID_SMCARDINFO
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMADDAMOUNT
                GetPacketTypeIDStr = PKTID_SMADDAMOUNT
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPREONLINE
                GetPacketTypeIDStr = PKTID_SMPREONLINE
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMAUTHREQ
                GetPacketTypeIDStr = PKTID_SMAUTHREQ
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMAUTHRSP
                GetPacketTypeIDStr = PKTID_SMAUTHRSP
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCLOSE
                GetPacketTypeIDStr = PKTID_SMCLOSE
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMTAGS
                GetPacketTypeIDStr = PKTID_SMTAGS
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPINBYPASS
                GetPacketTypeIDStr = PKTID_SMPINBYPASS
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_RECEIPTINFO
                GetPacketTypeIDStr = PKTID_RECEIPTINFO
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMFALLBACK
                GetPacketTypeIDStr = PKTID_SMFALLBACK
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLENQUIRY
                GetPacketTypeIDStr = PKTID_PETROLENQUIRY
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLPRICELOOKUP
                GetPacketTypeIDStr = PKTID_PETROLPRICELOOKUP
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLAUTH
                GetPacketTypeIDStr = PKTID_PETROLAUTH
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLSAVE
                GetPacketTypeIDStr = PKTID_PETROLSAVE
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLCANCEL
                GetPacketTypeIDStr = PKTID_PETROLCANCEL
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CARDREADERSTATUS
                GetPacketTypeIDStr = PKTID_CARDREADERSTATUS
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_LIMITSENQUIRY
                GetPacketTypeIDStr = PKTID_LIMITSENQUIRY
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PRIVATESAVE
                GetPacketTypeIDStr = PKTID_PRIVATESAVE
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CONFIRMTX
                GetPacketTypeIDStr = PKTID_CONFIRMTX
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_REMOVECARD
                GetPacketTypeIDStr = PKTID_REMOVECARD
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_GIFTCARDADMIN
                GetPacketTypeIDStr = PKTID_GIFTCARDADMIN
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PRIVATECONFIRM
                GetPacketTypeIDStr = PKTID_PRIVATECONFIRM
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TOPUPENQUIRY
                GetPacketTypeIDStr = PKTID_TOPUPENQUIRY
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TOPUPAUTH
                GetPacketTypeIDStr = PKTID_TOPUPAUTH
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ACTIVATION
                GetPacketTypeIDStr = PKTID_ACTIVATION
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PINVERIFY
                GetPacketTypeIDStr = PKTID_PINVERIFY
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFSCONFIRM
                GetPacketTypeIDStr = PKTID_TFSCONFIRM
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFSRECEIPTINFO
                GetPacketTypeIDStr = PKTID_TFSRECEIPTINFO
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFSREFUNDDATA
                GetPacketTypeIDStr = PKTID_TFSREFUNDDATA
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFSSAVE
                GetPacketTypeIDStr = PKTID_TFSSAVE
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CARDTOKEN
                GetPacketTypeIDStr = PKTID_CARDTOKEN
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_STANDINCHECK
                GetPacketTypeIDStr = PKTID_STANDINCHECK
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_STARTTRANSACTION
                GetPacketTypeIDStr = PKTID_STARTTRANSACTION
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMNOTIFYCONFIRM
                GetPacketTypeIDStr = PKTID_SMNOTIFYCONFIRM
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMDCCPROMPT
                GetPacketTypeIDStr = PKTID_SMDCCPROMPT
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CHECKPAYMENT
                GetPacketTypeIDStr = PKTID_CHECKPAYMENT
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PAYMENT
                GetPacketTypeIDStr = PKTID_PAYMENT
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMGETDATA
                GetPacketTypeIDStr = PKTID_SMGETDATA
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PAYROUTERADMIN
                GetPacketTypeIDStr = PKTID_PAYROUTERADMIN
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCHIPFUELREQUIREMENT
                GetPacketTypeIDStr = PKTID_SMCHIPFUELREQUIREMENT
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFELLIGIBILITY
                GetPacketTypeIDStr = PKTID_TFELLIGIBILITY
            Case PRHEADERPKT_PACKETTYPE.PRHSRPKT_PT_RENDEREDRECEIPT
                GetPacketTypeIDStr = PKTID_RENDEREDRECEIPT
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFPRODUCTINFO
                GetPacketTypeIDStr = PKTID_TFPRODUCTINFO
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFTOKENLOOKUP
                GetPacketTypeIDStr = PKTID_TFTOKENLOOKUP
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDREFERRAL
                GetPacketTypeIDStr = PKTID_PEDREFERRAL
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDDEVICEINFO
                GetPacketTypeIDStr = PKTID_PEDDEVICEINFO
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_BULKTOKEN
                GetPacketTypeIDStr = PKTID_BULKTOKEN
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_BULKPAN
                GetPacketTypeIDStr = PKTID_BULKPAN
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_OPENSCAN
                GetPacketTypeIDStr = PKTID_BARCODE_OPENSCAN
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_READBARCODE
                GetPacketTypeIDStr = PKTID_BARCODE_READ
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CLOSESCAN
                GetPacketTypeIDStr = PKTID_BARCODE_CLOSESCAN
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCONTACTLESSINFO
                GetPacketTypeIDStr = PKTID_SMCONTACTLESSINFO
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_GETBULKCLOUDPAYMENTS
                GetPacketTypeIDStr = PKTID_GETBULKCLOUDPAYMENTS
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDCONFIGREQUEST
                GetPacketTypeIDStr = PKTID_PEDCONFIGREQUEST
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDCONFIGUPDATE
                GetPacketTypeIDStr = PKTID_PEDCONFIGUPDATE
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CERTIFICATEVALIDATION
                GetPacketTypeIDStr = PKTID_CERTIFICATEVALIDATION
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINALINSTRUCTION
                GetPacketTypeIDStr = PKTID_TERMINALINSTRUCTION
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_GRATUITYAMOUNTREQUEST
                GetPacketTypeIDStr = PKTID_GRATUITYAMOUNTREQUEST
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_DONATIONENQUIRY
                GetPacketTypeIDStr = PKTID_DONATIONENQUIRYREQUEST
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDDONATIONPROMPT
                GetPacketTypeIDStr = PKTID_SMDONATIONPROMPT
            ' Reached for UNKNOWN, SMSHOWTEXT and any value outside the enum; the empty result is
            ' not treated as an error.
            Case Else
                GetPacketTypeIDStr = ""
        End Select
    End Function

    ''' <summary>
    ''' Checks whether strbuf already holds a whole header. It returns 1 while fewer than eight
    ''' commas have arrived, 0 once the header is complete, and -1 if the buffer cannot be split
    ''' into fields. On 0, strHeader gets the text up to and including the eighth comma, strPayload
    ''' the rest, and lPayLoadLength the length field's value, which the caller can compare with
    ''' strPayload's length. On 1 none of the ByRef outputs change; on -1 strHeader and strPayload
    ''' are set but lPayLoadLength is not.
    ''' </summary>
    Public Function CheckForCSVHeader(ByVal strbuf As String, ByRef strHeader As String, ByRef strPayload As String, ByRef lPayLoadLength As Integer) As Integer
        Dim blnCompleteHdr As Boolean
        Dim lLenBuf As Integer
        Dim i As Integer
        Dim iFldCnt As Short
        Dim strFields(0) As String
        Dim iFldCountHdr As Short

        Dim CSVRecord As CSVRecord

        lLenBuf = VB6Wrapper.Len(strbuf)
        i = 1
        blnCompleteHdr = False

        iFldCnt = 0

        ' Walks the buffer one character at a time using 1-based positions. It counts every comma,
        ' quoted or not, and stops after the character that brings the count to HDR_FLDCNT - 1 =
        ' 8.
        Do While blnCompleteHdr = False And i <= lLenBuf
            If VB6Wrapper.Mid(strbuf, i, 1) = "," Then
                iFldCnt = iFldCnt + 1
            End If

            ' Example: in "3,5,P,Q,1,0,C1,M1,hello" the eighth comma is character 18. strHeader
            ' becomes "3,5,P,Q,1,0,C1,M1," and the loop exits with i = 19.
            If iFldCnt = HDR_FLDCNT - 1 Then
                blnCompleteHdr = True
                strHeader = VB6Wrapper.Mid(strbuf, 1, i)
            End If

            i = i + 1
        Loop

        If blnCompleteHdr = True Then
            ' i now points just past the eighth comma, so in the example the payload starts at
            ' character 19 and is "hello". If that comma is the last character, i exceeds the
            ' length and the payload is empty.
            If i <= lLenBuf Then
                strPayload = VB6Wrapper.Mid(strbuf, i, -1)
            Else
                strPayload = ""
            End If

            CSVRecord = New CSVRecord
            ' The whole buffer, payload included, is split here rather than strHeader, so commas
            ' in the payload add to iFldCountHdr. Only index 1 is read afterwards.
            If CSVRecord.BreakOutFields(strFields, iFldCountHdr, strbuf) <> 0 Then
                CheckForCSVHeader = -1
                Exit Function
            End If

            ' In the example the length field is "5", matching the five characters of "hello".
            lPayLoadLength = TextUtils.ConvertToInt(strFields(FLDID_PACKETLEN))
            CheckForCSVHeader = 0
            Exit Function
        Else
            ' Fewer than eight commas so far, as in "3,5,P,Q": the header is incomplete and the
            ' buffer needs more data before a later call can succeed.
            CheckForCSVHeader = 1
        End If

    End Function

    ''' <summary>
    ''' Chooses which session protocol version number goes into the first header field. In offline
    ''' mode every type gets lSmProtocolVersion. Online, BATCH gets lSmProtocolVersion when
    ''' lE2EEMode is anything but PRPARMS_E2EE_DISABLED, and every other online case gets
    ''' lPrProtocolVersion.
    ''' </summary>
    Private Function GetProtocolVersion(ByVal lPacketType As PRHEADERPKT_PACKETTYPE, ByVal bForceSmPacket As Boolean) As String
        Select Case lPacketType
            Case PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCARDINFO, PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMADDAMOUNT, PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPREONLINE,
                 PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMAUTHREQ, PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMAUTHRSP, PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCLOSE,
                 PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMSHOWTEXT, PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMTAGS, PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPINBYPASS,
                 PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMFALLBACK,
                 PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CARDREADERSTATUS, PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_REMOVECARD,
                 PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PINVERIFY, PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_STARTTRANSACTION, PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMNOTIFYCONFIRM,
                 PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMDCCPROMPT,
                 PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMGETDATA,
                 PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCHIPFUELREQUIREMENT,
                 PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDREFERRAL, PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDDEVICEINFO,
                 PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCONTACTLESSINFO,
                 PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDCONFIGREQUEST, PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDCONFIGUPDATE,
                 PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_GRATUITYAMOUNTREQUEST,
                 PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDDONATIONPROMPT
                ' The offline flag is read on every call, so a change to the session's state
                ' between builds changes the version written. This throws if _session is Nothing,
                ' and BuildPacket catches it.
                If _session.InOfflineMode Then
                    GetProtocolVersion = _session.Parameters.lSmProtocolVersion.ToString
                Else
                    GetProtocolVersion = _session.Parameters.lPrProtocolVersion.ToString
                End If
            Case Else
                ' And binds tighter than Or, so this reads (BATCH and lE2EEMode not disabled) or
                ' offline. VB And and Or do not short-circuit, so all three session values are
                ' read each time. Example: online BATCH with PRPARMS_E2EE_DISABLED gets
                ' lPrProtocolVersion, and any offline type gets lSmProtocolVersion.
                If lPacketType = PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_BATCH And _session.Parameters.lE2EEMode <> PRClientParms.PRPARMS_E2EEMODE.PRPARMS_E2EE_DISABLED Or _session.InOfflineMode Then
                    GetProtocolVersion = _session.Parameters.lSmProtocolVersion.ToString
                Else
                    GetProtocolVersion = _session.Parameters.lPrProtocolVersion.ToString
                End If
        End Select
    End Function
#End Region

#Region "Properties"
    'strProtocolVersion property
    Public Property strProtocolVersion() As String
        Get
            ' Holds the version text from the last BreakOutPacket or from this setter; BuildPacket
            ' ignores it and computes its own.
            strProtocolVersion = m_strProtocolVersion
        End Get
        Set(ByVal Value As String)
            m_strProtocolVersion = Value
        End Set
    End Property

    'lPayLoadLength property
    Public Property lPayLoadLength() As Integer
        Get
            ' Written into field 1 as text on build and filled from field 1 on parse.
            lPayLoadLength = m_lPayloadLength
        End Get
        Set(ByVal Value As Integer)
            m_lPayloadLength = Value
        End Set
    End Property

    'lPacketType property
    Public Property lPacketType() As PRHEADERPKT_PACKETTYPE
        Get
            ' Drives both the type code and the protocol version that BuildPacket chooses.
            lPacketType = m_lPacketType
        End Get
        Set(ByVal Value As PRHEADERPKT_PACKETTYPE)
            m_lPacketType = Value
        End Set
    End Property

    'lPacketDirection property
    Public Property lPacketDirection() As PRHEADERPKT_PACKETDIRECTION
        Get
            ' A new instance starts at REQUEST (0), which is written as "Q".
            lPacketDirection = m_lPacketDirection
        End Get
        Set(ByVal Value As PRHEADERPKT_PACKETDIRECTION)
            m_lPacketDirection = Value
        End Set
    End Property

    'lAttempt property
    Public Property lAttempt() As Integer
        Get
            ' Carried in field 4. Only the setter and BreakOutPacket change it; nothing here
            ' increments it.
            lAttempt = m_lAttempt
        End Get
        Set(ByVal Value As Integer)
            m_lAttempt = Value
        End Set
    End Property

    'lPktErrorCode property
    Public Property lPktErrorCode() As Integer
        Get
            ' The error code carried in the header itself (field 5). It is separate from
            ' lErrorCode, which reports this object's own build or parse failures.
            lPktErrorCode = m_lPktErrorCode
        End Get
        Set(ByVal Value As Integer)
            m_lPktErrorCode = Value
        End Set
    End Property

    'strClientId property
    Public Property strClientId() As String
        Get
            ' Copied unchanged as text in both directions (field 6).
            strClientId = m_strClientID
        End Get
        Set(ByVal Value As String)
            m_strClientID = Value
        End Set
    End Property

    'strMerchantId property
    Public Property strMerchantId() As String
        Get
            ' Copied unchanged as text in both directions (field 7).
            strMerchantId = m_strMerchantID
        End Get
        Set(ByVal Value As String)
            m_strMerchantID = Value
        End Set
    End Property

    'strErrorMessage property
    Public ReadOnly Property strErrorMessage() As String
        Get
            ' Set only by failures in BuildPacket and BreakOutPacket and never cleared, so it
            ' describes the current call only when that call returned 1. CheckForCSVHeader does
            ' not set it.
            strErrorMessage = m_strErrorMessage
        End Get

    End Property

    'lErrorCode property
    Public Property lErrorCode() As Integer
        Get
            ' Holds the ERRNO_ value from the last failure. Unlike the message, the caller can
            ' reset it, for example to 0 before a new call.
            lErrorCode = m_lErrorCode
        End Get
        Set(ByVal Value As Integer)
            m_lErrorCode = Value
        End Set
    End Property

    ''' <summary>
    ''' String fields start empty and the numeric and enum ones at 0. An untouched header therefore
    ''' builds with an empty type code (UNKNOWN), direction "Q" (REQUEST), and zero length, attempt
    ''' and error code.
    ''' </summary>
    Private m_strProtocolVersion As String = ""
    Private m_lPayloadLength As Integer
    Private m_lPacketType As PRHEADERPKT_PACKETTYPE
    Private m_lPacketDirection As PRHEADERPKT_PACKETDIRECTION
    Private m_lAttempt As Integer
    Private m_lPktErrorCode As Integer
    Private m_strClientID As String = ""
    Private m_strMerchantID As String = ""
    ''' <summary>
    ''' Supplied by the caller and only read here, for the offline flag and the protocol parameters.
    ''' </summary>
    Private _session As PRClientSession
    'Variable used to store error param
    Private m_strErrorMessage As String
    Private m_lErrorCode As Integer
#End Region
End Class
