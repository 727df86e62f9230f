' Handles client login and logout against the router server for a PRClientSession assigned through
' the Session property, and answers privilege queries from the masks a login leaves behind. Login
' runs a fixed chain of checks: session present, connection intact, automatic response, already
' logged in, Ped device info, offline mode. Only after those does it build a CSV request whose
' field count, password-and-time hash and optional fields depend on the negotiated protocol
' version. The reply header is parsed, and for a login packet BreakOutPayload maps the response
' letter to PRLOGIN_LOGINRESPONSE and copies version-gated fields into this object and the
' session. Failures are reported through m_strErrorMessage and m_lErrorCode, while m_lPrivileges,
' _privileges2 and the feature fields feed ClientPrivilege and the read-only properties. Logout
' mirrors the login exchange with a smaller payload and marks the session logged out only when it
' returns zero.
Option Explicit On

Imports System.Security
Imports Zenvito.Library.Common
Imports Zenvito.Library.Communications

#Region "PRClientLogin - Zenvito PayRouter Client Login Class"
''' <summary>
''' The ComClass attribute exposes this class to COM under the three GUIDs declared just below, so
''' changing any of them changes the identity that COM callers bind to.
''' </summary>
<Microsoft.VisualBasic.ComClass(PRClientLogin.ClassId, PRClientLogin.InterfaceId, PRClientLogin.EventsId)> _
Public Class PRClientLogin

    ''' <summary>
    ''' Class, interface and events identifiers for the COM registration; they are fixed strings
    ''' that must stay in step with the attribute above.
    ''' </summary>
    Public Const ClassId As String = "85E8F955-90B6-40C1-AED2-AA29EF267289"
    Public Const InterfaceId As String = "BF5763BD-C024-44E7-BE26-880C61E0FC92"
    Public Const EventsId As String = "A0E96324-59C1-471B-93A5-EBD88C6DECF4"

    ''' <summary>
    ''' Number of CSV fields in the login request for each protocol band. GetPayload picks the
    ''' highest band the negotiated version reaches and sizes its array to that count. For example,
    ''' version 7.8 gives 11 fields (indices 0 to 10), so RequestFields.FieldPrLocaleId (11) is only
    ''' written from 8.0.
    ''' </summary>
    Private Enum LoginRequesrFieldCount As Integer
        FieldCount_v36 = 8 'covers protocol versions 3.6, 3.7, 3.8 and 3.9
        FieldCount_v55 = 10 'covers protocol versions 5.5 and above
        FieldCount_v78 = 11 'covers protocol versions 7.8 and above
        FieldCount_v80 = 12 'covers protocol versions 8.0 and above
    End Enum

    ''' <summary>
    ''' Minimum number of CSV fields BreakOutPayload accepts in a login reply, chosen by the same
    ''' highest-band rule. A reply with extra trailing fields still passes the check.
    ''' </summary>
    Private Enum LoginResponseFieldCount As Integer
        FieldCount_v36 = 4 'covers protocol versions 3.6 and above
        FieldCount_v39 = 5 'covers protocol versions 3.9 and above
        ''' <summary>
        ''' Same count as the 3.9 band; BreakOutPayload selects it for versions from 4.3 up to just
        ''' below 4.6.
        ''' </summary>
        FieldCount_v43 = 5 'covers protocol versions 4.3 and above
        FieldCount_v46 = 8 'covers protocol versions 4.6 and above
        FieldCount_v50 = 9 'covers protocol versions 5.0 and above
        FieldCount_v60 = 10 'covers protocol versions 6.0 and above
        FieldCount_v69 = 11 'covers protocol versions 6.9 and above
        FieldCount_v77 = 12 'covers protocol versions 7.7 and above
        FieldCount_v79 = 13 'covers protocol versions 7.9 and above
        FieldCount_v86 = 14 'covers protocol versions 8.6 and above
        FieldCount_v95 = 15 'covers protocol versions 9.5 and above
    End Enum

    ' Private Login Access
    Private m_strErrorMessage As String = ""
    ''' <summary>
    ''' Error code paired with m_strErrorMessage. Whichever step fails in Login, Logout,
    ''' BreakOutPayload or GetPayload sets it, and those calls do not clear it when they start, so
    ''' read it only after a failing result.
    ''' </summary>
    Private m_lErrorCode As Integer
    Private m_strGMTdate As String = ""
    Private m_strGMTtime As String = ""
    ''' <summary>
    ''' Main privilege bitmask, one bit per PRIV_ constant. It is filled from reply field 3 online,
    ''' passed to GetOfflineClientDetails in offline mode, or built by BuildPrivilegesValue on an
    ''' automatic response login; ClientPrivilege tests bits against it.
    ''' </summary>
    Private m_lPrivileges As Integer
    ''' <summary>
    ''' Set True at the start of every Login call; otherwise only read or changed through the
    ''' bNoRetry property.
    ''' </summary>
    Private m_bNoRetry As Boolean
    ''' <summary>
    ''' Held only for the iRetryIndex property; no method here reads or changes it.
    ''' </summary>
    Private m_iRetryIndex As Short
    ''' <summary>
    ''' The session every exchange goes through. It must be assigned through the Session property
    ''' before Login or Logout, which otherwise fail with ERRNO_GENERAL_COMMSOBJNOTCREATED.
    ''' </summary>
    Private _session As PRClientSession
    ''' <summary>
    ''' First POS feature mask from the login reply (protocol 3.6 and up); BreakOutPayload also
    ''' pushes the same value into the session with SetPosFeatures.
    ''' </summary>
    Private _posFeatures As Integer = 0
    ''' <summary>
    ''' Second privilege mask from reply field 5 (4.3 and up). ClientPrivilege tests only its lowest
    ''' bit, as PRIV_CLOUDPAYMENT.
    ''' </summary>
    Private _privileges2 As Integer = 0
    ''' <summary>
    ''' Error code sent as the first logout field from protocol 4.6. It stays 0 until
    ''' SetStartTransactionErrorCode is called and keeps its last value across logins.
    ''' </summary>
    Private _startTransactionErrorCode As Integer = 0
    ''' <summary>
    ''' Raw text of reply field 8 (5.0 and up), kept as received; the TerminalInstructionTrigger
    ''' property can also overwrite it.
    ''' </summary>
    Private _terminalInstructionTrigger As String = ""
    ''' <summary>
    ''' Ped serial number, filled with _ptid by GetPedDeviceInfo before the request payload is
    ''' built; GetPayload sends both as request fields 8 and 9 from protocol 5.5. When device info
    ''' is skipped they keep their earlier values, which are empty on a new object.
    ''' </summary>
    Private _serialNumber As String = ""
    Private _ptid As String = ""
    ''' <summary>
    ''' Reply field 9 converted to an integer (6.0 and up), also handed to the session through
    ''' SetOnlinePinIndex.
    ''' </summary>
    Private _onlinePinIndex As Integer
    Private _posfeatures2 As Integer = 0
    Private _smartManagerVersion As String = ""
    ''' <summary>
    ''' Locale identifier sent as request field 11 from protocol 8.0. Only the PRLocaleId property
    ''' sets it, so it must be assigned before Login to be sent.
    ''' </summary>
    Private _prLocaleId As String = ""
    ''' <summary>
    ''' Merchant flags integer from reply field 13 (8.6 and up), exposed read-only by MerchantFlags.
    ''' </summary>
    Private _merchantFlags As Integer = 0

    ' > Added for certification process
    Private Const CONFIG_FILE As String = "PrclientConfig.xml"

    ''' <summary>
    ''' Stores the code that BuildLogoutPayload later sends as the first logout field; it must be
    ''' called before Logout for the code to go out.
    ''' </summary>
    Friend Sub SetStartTransactionErrorCode(ByVal errorCode As Integer)
        _startTransactionErrorCode = errorCode
    End Sub

#Region "Object Constants"

    ' PayRouter login responses
    Public Enum PRLOGIN_LOGINRESPONSE
        ''' <summary>
        ''' Values returned by Login and BreakOutPayload. Only LOGGEDIN triggers the session updates
        ''' after login, and ERROR is also what any caught exception yields. The LOGINRESPONSE names
        ''' below are aliases with the same numbers, so either set compares equal.
        ''' </summary>
        PRLOGIN_LR_ERROR = 0
        PRLOGIN_LR_LOGGEDIN = 1
        PRLOGIN_LR_INVALIDDATETIME = 2
        PRLOGIN_LR_PASSWORDINVALID = 3
        PRLOGIN_LR_PASSWORDEXPIRED = 4
        PRLOGIN_LR_ALREADYLOGGEDIN = 5
        ' Aliases of 028
        PRLOGIN_LOGINRESPONSE_ERROR = PRLOGIN_LR_ERROR
        PRLOGIN_LOGINRESPONSE_SUCCESS = PRLOGIN_LR_LOGGEDIN
        PRLOGIN_LOGINRESPONSE_INVALIDDATETIME = PRLOGIN_LR_INVALIDDATETIME
        PRLOGIN_LOGINRESPONSE_INVALIDPASSWORD = PRLOGIN_LR_PASSWORDINVALID
        PRLOGIN_LOGINRESPONSE_PASSWORDEXPIRED = PRLOGIN_LR_PASSWORDEXPIRED
        PRLOGIN_LOGINRESPONSE_ALREADYLOGGEDIN = PRLOGIN_LR_ALREADYLOGGEDIN
    End Enum

    ' Units can log in from different types of clients
    Public Enum PRLOGIN_CLIENTTYPE
        ''' <summary>
        ''' Client type passed to Login; GetPayload turns it into a single letter in request field
        ''' 3. REPORTONLY and any out-of-range value both send the report-only letter. STANDARD and
        ''' WEBCLIENT equal the integrated COM and web values.
        ''' </summary>
        PRSESSION_CT_PAYTERMINAL = 0
        PRSESSION_CT_COMINTEGRATED = 1
        PRSESSION_CT_REPORTONLY = 2
        PRSESSION_CT_WEB = 3
        ' Aliases of 028
        PRLOGIN_CLIENTTYPE_STANDARD = PRSESSION_CT_COMINTEGRATED
        PRLOGIN_CLIENTTYPE_WEBCLIENT = PRSESSION_CT_WEB
    End Enum

    ' Client Privileges are passed at login
    Public Enum PRLOGIN_PRIVILEGES
        ''' <summary>
        ''' Ordinal privilege numbers for ClientPrivilege. These are positions, not masks:
        ''' ClientPrivilege maps each one to its PRIV_ bit. Numbers 0 to 27 map to 2^n, but
        ''' ACTIVATECLIENT (28) maps to 2^30, TFREFUND (29) to bit 31, and CLOUDPAYMENT (30) to bit
        ''' 0 of the second mask.
        ''' </summary>
        PRLOGIN_PRIV_MAILORDER = 0
        PRLOGIN_PRIV_CUSTOMERPRESENT = 1
        PRLOGIN_PRIV_ECOMMERCE = 2
        PRLOGIN_PRIV_CONTINUOUSORDER = 3
        PRLOGIN_PRIV_KEYENTRY = 4
        PRLOGIN_PRIV_SWIPEENTRY = 5
        PRLOGIN_PRIV_DIPPEDENTRY = 6
        PRLOGIN_PRIV_GRATUITYCLIENTONLY = 7
        PRLOGIN_PRIV_GRATUOTYALL = 8
        PRLOGIN_PRIV_REPORTCLIENTONLY = 9
        PRLOGIN_PRIV_REPORTALL = 10
        PRLOGIN_PRIV_ARCHIVEDATABASE = 11
        PRLOGIN_PRIV_BATCHUPLOAD = 12
        PRLOGIN_PRIV_BATCHENQUIRYCLIENTONLY = 13
        PRLOGIN_PRIV_BATCHENQQUIRYALL = 14
        PRLOGIN_PRIV_CLIENTCONFIGURATION = 15
        PRLOGIN_PRIV_SEARCHTRANSCLIENTONLY = 16
        PRLOGIN_PRIV_SEARCHTRANSALL = 17
        PRLOGIN_PRIV_CONFIRMTRANSCLIENTONLY = 18
        PRLOGIN_PRIV_CONFIRMTRANSALL = 19
        PRLOGIN_PRIV_ENDSESSIONCLIENTONLY = 20
        PRLOGIN_PRIV_ENDSESSIONALL = 21
        PRLOGIN_PRIV_RECEIPTINFOCLIENTONLY = 22
        PRLOGIN_PRIV_RECEIPTINFOALL = 23
        PRLOGIN_PRIV_DCC = 24
        PRLOGIN_PRIV_GIFTCARD = 25
        PRLOGIN_PRIV_NODATAENTRY = 26
        PRLOGIN_PRIV_TOPUP = 27
        PRLOGIN_PRIV_ACTIVATECLIENT = 28
        PRLOGIN_PRIV_TFREFUND = 29
        PRLOGIN_PRIV_CLOUDPAYMENT = 30
    End Enum

#End Region

#Region "Object Variables"

    ''' <summary>
    ''' Single-bit masks for m_lPrivileges. For example, a mask of 48 (16 Or 32) reports key entry
    ''' and swipe entry as allowed and mail order as not. Values up to 16384 fit in Short; from
    ''' 32768 upward they exceed Short's limit of 32767 and are declared Integer.
    ''' </summary>
    Private Const PRIV_MAILORDER As Short = 1
    Private Const PRIV_CUSTOMERPRESENT As Short = 2
    Private Const PRIV_ECOMMERCE As Short = 4
    Private Const PRIV_CONTINUOUSORDER As Short = 8
    Private Const PRIV_KEYENTRY As Short = 16
    Private Const PRIV_SWIPEENTRY As Short = 32
    Private Const PRIV_DIPPEDENTRY As Short = 64
    Private Const PRIV_GRATUITYCLIENTONLY As Short = 128
    Private Const PRIV_GRATUITYALL As Short = 256
    Private Const PRIV_REPORTCLIENTONLY As Short = 512
    Private Const PRIV_REPORTALL As Short = 1024
    Private Const PRIV_ARCHIVEDATABASE As Short = 2048
    Private Const PRIV_BATCHUPLOAD As Short = 4096
    Private Const PRIV_BATCHENQUIRYCLIENTONLY As Short = 8192
    Private Const PRIV_BATCHENQUIRYALL As Short = 16384
    Private Const PRIV_CLIENTCONFIGURATION As Integer = 32768
    Private Const PRIV_SEARCHTRANSCLIENTONLY As Integer = 65536
    Private Const PRIV_SEARCHTRANSALL As Integer = 131072
    Private Const PRIV_CONFIRMTRANSCLIENTONLY As Integer = 262144
    Private Const PRIV_CONFIRMTRANSALL As Integer = 524288
    Private Const PRIV_ENDSESSIONCLIENTONLY As Integer = 1048576
    Private Const PRIV_ENDSESSIONALL As Integer = 2097152
    Private Const PRIV_RECEIPTINFOCLIENTONLY As Integer = 4194304
    Private Const PRIV_RECEIPTINFOALL As Integer = 8388608
    Private Const PRIV_DCC As Integer = 16777216
    Private Const PRIV_GIFTCARD As Integer = 33554432
    Private Const PRIV_NODATAENTRY As Integer = 67108864
    Private Const PRIV_TOPUP As Integer = 134217728
    ''' <summary>
    ''' Bit 30; bit 29 (536870912) has no constant here, so no privilege query reads it.
    ''' </summary>
    Private Const PRIV_ACTIVATECLIENT As Integer = 1073741824
    ''' <summary>
    ''' Bit 31 is the Integer sign bit, so this mask is the most negative Integer. And-ing it with
    ''' m_lPrivileges is non-zero, and therefore True, only when m_lPrivileges itself is negative.
    ''' </summary>
    Private Const PRIV_TFREFUND As Integer = -2147483648 'this must be done so that the function returning Integers knows it is negative
    ''' <summary>
    ''' Bit 0 again, but tested against _privileges2 rather than m_lPrivileges, so it does not clash
    ''' with PRIV_MAILORDER.
    ''' </summary>
    Private Const PRIV_CLOUDPAYMENT As Integer = &H1

    Private Const FLDCNT_PAYLOAD As Short = 4

    ''' <summary>
    ''' Positions of the fields in the split login reply. Each position after FLDID_PRIVILEGES is
    ''' only read once the protocol version reaches the level at which BreakOutPayload starts using
    ''' it, from 3.6 for POS features up to 9.5 for supported data entries.
    ''' </summary>
    Private Const FLDID_RESPONSE As Short = 0
    Private Const FLDID_GMTDATE As Short = 1
    Private Const FLDID_GMTTIME As Short = 2
    Private Const FLDID_PRIVILEGES As Short = 3
    Private Const FLDID_POSFEATURES As Short = 4
    Private Const FLDID_PRIVILEGES2 As Short = 5
    Private Const FLDID_RANDOMDATA1 As Short = 6
    Private Const FLDID_KEYSLOTINDEX As Short = 7
    Private Const FLDID_TERMINALINSTRUCTIONTRIGGER As Short = 8
    Private Const FLDID_ONLINEPININDEX As Short = 9
    Private Const FLDID_POSFEATURES2 As Short = 10
    Private Const FLDID_SUPPORTEDCARDSCHEMES As Short = 11
    Private Const FLDID_CARDSCHEMEPINSLOTS As Short = 12
    Private Const FLDID_MERCHANTFLAGS As Short = 13
    Private Const FLDID_SUPPORTEDDATAENTRIES As Short = 14

    ''' <summary>
    ''' Single-letter codes in reply field 0 that BreakOutPayload maps to PRLOGIN_LOGINRESPONSE; any
    ''' other text counts as an unknown response and gives ERROR.
    ''' </summary>
    Private Const RSP_LOGGEDIN As String = "A"
    Private Const RSP_INVALIDDATETIME As String = "R"
    Private Const RSP_INVALIDPASSWORD As String = "D"
    Private Const RSP_PASSWORDEXPIRED As String = "P"
    Private Const RSP_ALREADYLOGGEDIN As String = "M"

    ''' <summary>
    ''' Logout request field counts; BuildLogoutPayload sends an empty payload for the 0 band.
    ''' </summary>
    Private Enum LogOutRequesrFieldCount As Integer
        FieldCount_v36 = 0 'feildCount for v3.6 to v4.4 is 0 as functionality was disabled
        FieldCount_v46 = 1 'covers protocol versions 4.6 and above
        FieldCount_v55 = 3 'covers protocol versions 5.5 and above
    End Enum

    ''' <summary>
    ''' Positions in the logout payload: the stored start-transaction error code first, then the Ped
    ''' serial number and PTID, which only 5.5 and later carry.
    ''' </summary>
    Private Enum RequestLogoutFields
        FieldErrorCode = 0
        FieldSerialNumber = 1
        FieldPTID = 2
    End Enum

    ''' <summary>
    ''' Positions in the login request array built by GetPayload. Date, time, hash and client type
    ''' are always filled, 4 to 7 depend on the operating mode, and 8 to 11 exist only when the
    ''' version's field count reaches them.
    ''' </summary>
    Private Enum RequestFields
        FieldDate = 0
        FieldTime = 1
        FieldHash = 2
        FieldClientType = 3
        FieldSourceIpDetails = 4
        FieldDestinationHost = 5
        FieldDestinationPort = 6
        FieldPayRouterIndex = 7
        FieldSerialNumber = 8
        FieldPTID = 9
        FieldSmartManagerProtocolVersion = 10
        FieldPrLocaleId = 11
    End Enum

    ''' <summary>
    ''' Letters sent in request field 3 for each PRLOGIN_CLIENTTYPE.
    ''' </summary>
    Private Const CLIENTTYPE_PAYTERMINAL As String = "P"
    Private Const CLIENTTYPE_INTEGRATEDCOM As String = "C"
    Private Const CLIENTTYPE_REPORTONLY As String = "R"
    Private Const CLIENTTYPE_WEB As String = "W"

    Private Const MAX_COMPUTERNAME_LENGTH As Short = 32

#End Region

#Region "Object Manipulation Functions"

    ''' <summary>
    ''' Resets the error fields and the login result fields to their empty state. It leaves
    ''' _session, the retry index and the newer feature fields untouched, so it does not undo an
    ''' earlier Login on a reused object.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        m_strErrorMessage = ""
        m_lErrorCode = 0
        m_strGMTdate = ""
        m_strGMTtime = ""
        m_lPrivileges = 0
        m_bNoRetry = False
    End Sub

    ''' <summary>
    ''' Creates an object with no session; Session must be assigned before any exchange.
    ''' </summary>
    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

#End Region

#Region "Object Functions"

    ''' <summary>
    ''' Logs the client in and returns a PRLOGIN_LOGINRESPONSE; ERROR means m_strErrorMessage and
    ''' m_lErrorCode explain why. The checks run in order and the first match decides: missing
    ''' session, broken connection, automatic response, already logged in, Ped device info failure,
    ''' offline mode, and finally the online exchange. A server answer such as PASSWORDINVALID is
    ''' returned as is, without the session updates that only LOGGEDIN gets.
    ''' </summary>
    Public Function Login(ByVal strMerchantId As String, ByVal strClientId As String, ByVal strPassword As String, ByVal lClientType As PRLOGIN_CLIENTTYPE) As PRLOGIN_LOGINRESPONSE
        Dim lResLogin As PRLOGIN_LOGINRESPONSE
        Dim objPktHdr As TPRHeaderPkt
        Dim strHeader As String = ""
        Dim strPayload As String = ""
        Dim strResponsePacket As String = ""
        Dim strResponsePayload As String = ""

        Try

            ' Starts as ERROR so that any branch that fails without setting it reports ERROR. This
            ' includes a failed GetPayload, which skips the whole online block.
            lResLogin = PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_ERROR
            objPktHdr = New TPRHeaderPkt(_session)
            m_bNoRetry = True

            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED
            ElseIf _session.IsConnectionIntact("") <> 0 Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
            ElseIf _session.AutoResponseLogin() = True Then
                BuildPrivilegesValue()
                _session.SetClientAsLoggedIn(strMerchantId, strClientId)
                lResLogin = PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_LOGGEDIN 'We are automatically logged in
            ElseIf _session.IsClientLoggedIn = True Then
                ' can only login a client once
                m_strErrorMessage = "Client is currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTCURRENTLYLOGGEDIN
            ElseIf GetPedDeviceInfo() <> 0 Then
                m_strErrorMessage = "Failed getting device info from Ped"
                m_lErrorCode = ERRNO_PEDDEVICEINFO_FAILEDGETTINGDEVICEINFO
            ElseIf _session.InOfflineMode() Then
                Dim intcurrentPosfeatures As Integer = 0
                Dim IntkeySlotIndex As Integer = 0
                ' Clear-text card data is wiped at the start of an offline login so values from an
                ' earlier client are not reused.
                _session.strClearTextCardNumber = ""
                _session.strClearTextTrack2data = ""
                _session.SetPedAuthenticationData("")
                _session.SetPedPtid("")
                _session.SetPedPtid("")
                _session.EmptyCardHolderTlvData()
                _session.SetSupportedCardScheme("")
                _session.SetCardSchemePinSlots("")
                _session.SetUnSupportedDataEntryTypes("")
                Dim strSupportedCardSchemes As String = ""
                Dim strCardSchemePinSlots As String = ""
                Dim strSupportedDataEntries As String = ""
                If _session.GetOfflineClientDetails(intcurrentPosfeatures, m_lPrivileges, IntkeySlotIndex, strClientId, strMerchantId, strSupportedCardSchemes, strCardSchemePinSlots, strSupportedDataEntries) <> 0 Then
                    m_strErrorMessage = _session.strErrorMessage
                    m_lErrorCode = _session.lErrorCode
                Else
                    ' These values reach the session through the Set methods only; unlike the
                    ' online path, the Update methods are not called here.
                    _session.SetPosFeatures(intcurrentPosfeatures)
                    _session.SetClientAsLoggedIn(strMerchantId, strClientId)
                    _session.SetLoginInfo(strPassword, lClientType)
                    _session.SetKeySlotIndex(IntkeySlotIndex)
                    _session.SetSupportedCardScheme(strSupportedCardSchemes)
                    _session.SetCardSchemePinSlots(strCardSchemePinSlots)
                    _session.SetUnSupportedDataEntryTypes(strSupportedDataEntries)
                    lResLogin = PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_LOGGEDIN
                End If
            ElseIf GetPayload(strMerchantId, strClientId, strPassword, lClientType, strPayload) = 0 Then
                ' clearing the card inforamtion
                _session.SetPedAuthenticationData("")
                _session.SetPedPtid("")
                _session.SetPedPtid("")
                ' Build the header packet
                objPktHdr.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_LOGIN
                objPktHdr.lPayLoadLength = Len(strPayload)
                objPktHdr.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                objPktHdr.lAttempt = 1
                objPktHdr.lPktErrorCode = 0
                objPktHdr.strClientId = strClientId
                objPktHdr.strMerchantId = strMerchantId
                ' 6.1. build the packet header
                If objPktHdr.BuildPacket(strHeader, False) <> 0 Then
                    m_strErrorMessage = objPktHdr.strErrorMessage
                    m_lErrorCode = objPktHdr.lErrorCode
                Else
                    ' 6.2. send the login request and wait for the response
                    If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_LOGIN, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_LOGIN, strHeader & strPayload, strResponsePacket, strResponsePayload, False, Nothing) <> 0 Then
                        m_strErrorMessage = _session.strErrorMessage
                        m_lErrorCode = _session.lErrorCode
                    Else
                        ' Parses the reply header into objPktHdr, overwriting the request values
                        ' set above, so lPacketType is afterwards the reply's type.
                        If objPktHdr.BreakOutPacket(strResponsePacket) <> 0 Then
                            m_strErrorMessage = objPktHdr.strErrorMessage
                            m_lErrorCode = objPktHdr.lErrorCode
                        Else
                            ' Only a reply of login type carries a response code; an error packet,
                            ' a terminate packet or anything else leaves lResLogin at ERROR.
                            Select Case objPktHdr.lPacketType
                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                                    ' On an error packet, the payload text becomes the message and
                                    ' the header's error code becomes the code. If even the error
                                    ' payload cannot be parsed, the session's own error is used
                                    ' instead.
                                    If _session.BreakoutErrorMessage(strResponsePayload, m_strErrorMessage) <> 0 Then
                                        m_strErrorMessage = _session.strErrorMessage
                                        m_lErrorCode = _session.lErrorCode
                                    Else
                                        m_lErrorCode = objPktHdr.lPktErrorCode
                                    End If
                                    ' FilterPayRouterError receives the same two fields as both
                                    ' inputs and outputs, so what it produces replaces the message
                                    ' and code.
                                    _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)
                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                    m_strErrorMessage = "Connection to PayRouter closed"
                                    m_lErrorCode = ERRNO_GENERAL_TERMINATE
                                ' Got the response, so extract the parameters responded back
                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_LOGIN
                                    'Breakout the login payload response packet
                                    lResLogin = Me.BreakOutPayload(strResponsePayload)
                                Case Else
                                    m_strErrorMessage = "Got unexpected packet from PayRouter"
                                    m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                            End Select
                        End If
                    End If
                End If

                ' Post-login work, for LOGGEDIN only. The values BreakOutPayload placed in the
                ' session (POS features, key slot, schemes, pin slots, data entries) are read back
                ' and passed to the Update methods together with the merchant and client ids.
                If lResLogin = PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_LOGGEDIN Then
                    ' Returns 0 without doing anything, so this call has no effect on the login
                    ' result.
                    GetCertificateConfigurations(strMerchantId, strClientId)

                    ' Merchant, client, password and client type are stored in the session only
                    ' after the server accepted them; a failed online login does not reach these
                    ' calls.
                    _session.SetClientAsLoggedIn(strMerchantId, strClientId)
                    _session.SetLoginInfo(strPassword, lClientType)
                    _session.UpdatePosFeatures(_session.GetPosFeatures(), strMerchantId, strClientId)
                    _session.UpdatekeySlotIndex(_session.GetKeySlotIndex(), strMerchantId, strClientId)
                    _session.UpdateSupportedCardScheme(_session.SupportedCardSchemes, strMerchantId, strClientId)
                    _session.UpdateCardSchemePinSlots(_session.CardSchemePinSlots, strMerchantId, strClientId)
                    ' Card holder TLV data is emptied between the Update calls, so no card data
                    ' from before the login survives it.
                    _session.EmptyCardHolderTlvData()
                    _session.UpdateUnSupportedDataEntryTypes(_session.SupportedDataEntries, strMerchantId, strClientId)
                    'TEMPORARY FIX: Add call to avoid price data getting out of the sync.
                    Dim pInfo As New PRClientProductInfo(_session)
                    ' A product info failure (result 1) is only logged as a warning; the login
                    ' result stays LOGGEDIN.
                    If pInfo.GetPetrolProductInfo() = 1 Then ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Error occured while calling PRClientProductInfo.GetPetrolProductInfo()", 0, Nothing, -1)
                End If
            End If

            ' Only ERROR is written to the client log here; BreakOutPayload already logged the
            ' other non-success responses with code 100.
            If lResLogin = PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_ERROR Then
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            End If
        Catch ex As Exception
            ' Any exception in the chain ends here with the generic trapped-error code and ERROR,
            ' whichever branch had been reached.
            m_strErrorMessage = "TPRClientLogin.Login() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lResLogin = PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_ERROR
        End Try
        Return lResLogin
    End Function

    ''' <summary>
    ''' Same flow as the string overload, but the password stays in a SecureString: it goes to
    ''' GetPayload for hashing and to SetLoginInfo on success, including in offline mode. A change
    ''' to the check order or to the post-login steps has to be made in both overloads.
    ''' </summary>
    Public Function Login(ByVal strMerchantId As String, ByVal strClientId As String, ByVal secureString As SecureString, ByVal lClientType As PRLOGIN_CLIENTTYPE) As PRLOGIN_LOGINRESPONSE
        Dim lResLogin As PRLOGIN_LOGINRESPONSE
        Dim objPktHdr As TPRHeaderPkt
        Dim strHeader As String = ""
        Dim strPayload As String = ""
        Dim strResponsePacket As String = ""
        Dim strResponsePayload As String = ""
        Try
            lResLogin = PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_ERROR
            objPktHdr = New TPRHeaderPkt(_session)
            m_bNoRetry = True

            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED
            ElseIf _session.IsConnectionIntact("") <> 0 Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
            ElseIf _session.AutoResponseLogin() = True Then
                BuildPrivilegesValue()
                _session.SetClientAsLoggedIn(strMerchantId, strClientId)
                lResLogin = PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_LOGGEDIN 'We are automatically logged in
            ElseIf _session.IsClientLoggedIn = True Then
                ' can only login a client once
                m_strErrorMessage = "Client is currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTCURRENTLYLOGGEDIN
            ElseIf GetPedDeviceInfo() <> 0 Then
                m_strErrorMessage = "Failed getting device info from Ped"
                m_lErrorCode = ERRNO_PEDDEVICEINFO_FAILEDGETTINGDEVICEINFO
            ElseIf _session.InOfflineMode() Then
                Dim intcurrentPosfeatures As Integer = 0
                Dim IntkeySlotIndex As Integer = 0
                _session.strClearTextCardNumber = ""
                _session.strClearTextTrack2data = ""
                _session.SetPedAuthenticationData("")
                _session.SetPedPtid("")
                _session.SetPedPtid("")
                _session.EmptyCardHolderTlvData()
                _session.SetSupportedCardScheme("")
                _session.SetCardSchemePinSlots("")
                _session.SetUnSupportedDataEntryTypes("")
                Dim strSupportedCardSchemes As String = ""
                Dim strCardSchemePinSlots As String = ""
                Dim strSupportedDataEntries As String = ""
                If _session.GetOfflineClientDetails(intcurrentPosfeatures, m_lPrivileges, IntkeySlotIndex, strClientId, strMerchantId, strSupportedCardSchemes, strCardSchemePinSlots, strSupportedDataEntries) <> 0 Then
                    m_strErrorMessage = _session.strErrorMessage
                    m_lErrorCode = _session.lErrorCode
                Else
                    _session.SetPosFeatures(intcurrentPosfeatures)
                    _session.SetClientAsLoggedIn(strMerchantId, strClientId)
                    _session.SetLoginInfo(secureString, lClientType)
                    _session.SetKeySlotIndex(IntkeySlotIndex)
                    _session.SetSupportedCardScheme(strSupportedCardSchemes)
                    _session.SetCardSchemePinSlots(strCardSchemePinSlots)
                    _session.SetUnSupportedDataEntryTypes(strSupportedDataEntries)
                    lResLogin = PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_LOGGEDIN
                End If
            ElseIf GetPayload(strMerchantId, strClientId, secureString, lClientType, strPayload) = 0 Then
                ' clearing the card inforamtion
                _session.SetPedAuthenticationData("")
                _session.SetPedPtid("")
                _session.SetPedPtid("")
                ' Build the header packet
                objPktHdr.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_LOGIN
                objPktHdr.lPayLoadLength = Len(strPayload)
                objPktHdr.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                objPktHdr.lAttempt = 1
                objPktHdr.lPktErrorCode = 0
                objPktHdr.strClientId = strClientId
                objPktHdr.strMerchantId = strMerchantId
                ' 6.1. build the packet header
                If objPktHdr.BuildPacket(strHeader, False) <> 0 Then
                    m_strErrorMessage = objPktHdr.strErrorMessage
                    m_lErrorCode = objPktHdr.lErrorCode
                Else
                    ' 6.2. send the login request and wait for the response
                    If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_LOGIN, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_LOGIN, strHeader & strPayload, strResponsePacket, strResponsePayload, False, Nothing) <> 0 Then
                        m_strErrorMessage = _session.strErrorMessage
                        m_lErrorCode = _session.lErrorCode
                    Else
                        If objPktHdr.BreakOutPacket(strResponsePacket) <> 0 Then
                            m_strErrorMessage = objPktHdr.strErrorMessage
                            m_lErrorCode = objPktHdr.lErrorCode
                        Else
                            Select Case objPktHdr.lPacketType
                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                                    If _session.BreakoutErrorMessage(strResponsePayload, m_strErrorMessage) <> 0 Then
                                        m_strErrorMessage = _session.strErrorMessage
                                        m_lErrorCode = _session.lErrorCode
                                    Else
                                        m_lErrorCode = objPktHdr.lPktErrorCode
                                    End If
                                    _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)
                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                    m_strErrorMessage = "Connection to PayRouter closed"
                                    m_lErrorCode = ERRNO_GENERAL_TERMINATE
                                ' Got the response, so extract the parameters responded back
                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_LOGIN
                                    'Breakout the login payload response packet
                                    lResLogin = Me.BreakOutPayload(strResponsePayload)
                                Case Else
                                    m_strErrorMessage = "Got unexpected packet from PayRouter"
                                    m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                            End Select
                        End If
                    End If
                End If

                If lResLogin = PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_LOGGEDIN Then
                    GetCertificateConfigurations(strMerchantId, strClientId)

                    _session.SetClientAsLoggedIn(strMerchantId, strClientId)
                    _session.SetLoginInfo(secureString, lClientType)
                    _session.UpdatePosFeatures(_session.GetPosFeatures(), strMerchantId, strClientId)
                    _session.UpdatekeySlotIndex(_session.GetKeySlotIndex(), strMerchantId, strClientId)
                    _session.UpdateSupportedCardScheme(_session.SupportedCardSchemes, strMerchantId, strClientId)
                    _session.UpdateCardSchemePinSlots(_session.CardSchemePinSlots, strMerchantId, strClientId)
                    _session.EmptyCardHolderTlvData()
                    _session.UpdateUnSupportedDataEntryTypes(_session.SupportedDataEntries, strMerchantId, strClientId)
                    'TEMPORARY FIX: Add call to avoid price data getting out of the sync.
                    Dim pInfo As New PRClientProductInfo(_session)
                    If pInfo.GetPetrolProductInfo() = 1 Then ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Error occured while calling PRClientProductInfo.GetPetrolProductInfo()", 0, Nothing, -1)
                End If
            End If

            If lResLogin = PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_ERROR Then
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            End If
        Catch ex As Exception
            m_strErrorMessage = "TPRClientLogin.Login() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lResLogin = PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_ERROR
        End Try
        Return lResLogin
    End Function

    ''' <summary>
    ''' Logs the client out and returns 0 for success or 1 for failure, with the reason in
    ''' m_strErrorMessage and m_lErrorCode. Automatic response and offline modes succeed without any
    ''' traffic; otherwise a logout packet is exchanged, and only a reply of logout type counts as
    ''' success.
    ''' </summary>
    Public Function Logout() As Integer
        Dim objPktHdr As TPRHeaderPkt
        Dim strPayload As String = ""
        Dim strHeader As String = ""
        Dim strResponsePacket As String = ""
        Dim strResponsePayload As String = ""

        Try

            ' Assigning to the function name sets the return value. It starts at 1, so every
            ' branch that does not explicitly succeed reports failure.
            Logout = 1
            objPktHdr = New TPRHeaderPkt(_session)

            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED
            ElseIf _session.IsConnectionIntact("") <> 0 Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
            ElseIf _session.AutoResponseLogout() = True Then
                Logout = 0
            ElseIf _session.IsClientLoggedIn() <> True Then
                ' not logged in so return no error i.e.: done
                m_strErrorMessage = "Client not currently logged into PayRouter"
                ' Calling Logout while not logged in ends with result 1 and
                ' ERRNO_GENERAL_CLIENTNOTLOGGEDIN, and is logged like any other failure.
                m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
            ElseIf _session.InOfflineMode() Then
                ' Offline mode needs no server exchange, so logout succeeds at once.
                Logout = 0
            ElseIf BuildLogoutPayload(strPayload) = 0 Then
                ' 1. Build the package and exit with error if failed
                ' 1.1. the header
                objPktHdr.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_LOGOUT
                ' Below protocol 4.6 the payload is empty and its length is 0, so the header alone
                ' forms the request.
                objPktHdr.lPayLoadLength = Len(strPayload)
                objPktHdr.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                objPktHdr.lAttempt = 1
                objPktHdr.lPktErrorCode = 0
                ' The ids come from the session's current login rather than from arguments, so
                ' they match what Login stored.
                objPktHdr.strClientId = _session.GetCurrentClientID
                objPktHdr.strMerchantId = _session.GetCurrentMerchantID
                If objPktHdr.BuildPacket(strHeader, False) <> 0 Then
                    m_strErrorMessage = objPktHdr.strErrorMessage
                    m_lErrorCode = objPktHdr.lErrorCode
                Else
                    ' 6.2. Send the login request and wait for the response
                    If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_LOGOUT, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_LOGOUT, strHeader & strPayload, strResponsePacket, strResponsePayload, False, Nothing) <> 0 Then
                        m_strErrorMessage = _session.strErrorMessage
                        m_lErrorCode = _session.lErrorCode
                    Else
                        ' 6.3 Breakout the packet and check
                        If objPktHdr.BreakOutPacket(strResponsePacket) <> 0 Then
                            m_strErrorMessage = objPktHdr.strErrorMessage
                            m_lErrorCode = objPktHdr.lErrorCode
                        Else
                            Select Case objPktHdr.lPacketType
                                ' 6.4 Check for unexpected response
                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                                    If _session.BreakoutErrorMessage(strResponsePayload, m_strErrorMessage) <> 0 Then
                                        m_strErrorMessage = _session.strErrorMessage
                                        m_lErrorCode = _session.lErrorCode
                                    Else
                                        m_lErrorCode = objPktHdr.lPktErrorCode
                                    End If
                                    _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)
                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                    m_strErrorMessage = "Connection to PayRouter closed"
                                    m_lErrorCode = ERRNO_GENERAL_TERMINATE
                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_LOGOUT
                                    ' Only a reply of logout type sets success; error, terminate
                                    ' and unexpected packets keep the failure value.
                                    Logout = 0
                                Case Else
                                    m_strErrorMessage = "Got unexpected packet from PayRouter"
                                    m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                            End Select
                        End If
                    End If
                End If
            End If

            ' SetClientAsLoggedOut runs on every success, including the automatic response and
            ' offline paths, and never after a failure.
            If Logout = 0 Then
                _session.SetClientAsLoggedOut()
            End If

            If Logout = 1 Then
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            End If
        Catch ex As Exception
            m_strErrorMessage = "PRClientLogin.Logout() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Logout = 1
        End Try

        Return Logout

    End Function

    ''' <summary>
    ''' Answers whether one privilege was granted by testing the PRIV_ bit that the ordinal maps to
    ''' against m_lPrivileges, or against _privileges2 for cloud payment. Before any login both
    ''' masks are 0, so every query is False. For example, with m_lPrivileges = 528,
    ''' REPORTCLIENTONLY (512) and KEYENTRY (16) give True and REPORTALL gives False.
    ''' </summary>
    Public Function ClientPrivilege(ByVal lPrivilege As PRLOGIN_PRIVILEGES) As Boolean
        Dim ltype As PRLOGIN_PRIVILEGES
        Try
            ltype = lPrivilege
            Select Case ltype
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_MAILORDER
                    ' CBool turns the And result into True for any non-zero value, which also
                    ' covers the negative result for PRIV_TFREFUND.
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_MAILORDER)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_CUSTOMERPRESENT
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_CUSTOMERPRESENT)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_ECOMMERCE
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_ECOMMERCE)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_CONTINUOUSORDER
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_CONTINUOUSORDER)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_KEYENTRY
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_KEYENTRY)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_SWIPEENTRY
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_SWIPEENTRY)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_DIPPEDENTRY
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_DIPPEDENTRY)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_GRATUITYCLIENTONLY
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_GRATUITYCLIENTONLY)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_GRATUOTYALL
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_GRATUITYALL)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_REPORTCLIENTONLY
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_REPORTCLIENTONLY)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_REPORTALL
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_REPORTALL)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_ARCHIVEDATABASE
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_ARCHIVEDATABASE)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_BATCHUPLOAD
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_BATCHUPLOAD)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_BATCHENQUIRYCLIENTONLY
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_BATCHENQUIRYCLIENTONLY)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_BATCHENQQUIRYALL
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_BATCHENQUIRYALL)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_CLIENTCONFIGURATION
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_CLIENTCONFIGURATION)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_CONFIRMTRANSCLIENTONLY
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_CONFIRMTRANSCLIENTONLY)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_CONFIRMTRANSALL
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_CONFIRMTRANSALL)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_SEARCHTRANSCLIENTONLY
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_SEARCHTRANSCLIENTONLY)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_SEARCHTRANSALL
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_SEARCHTRANSALL)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_ENDSESSIONCLIENTONLY
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_ENDSESSIONCLIENTONLY)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_ENDSESSIONALL
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_ENDSESSIONALL)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_RECEIPTINFOCLIENTONLY
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_RECEIPTINFOCLIENTONLY)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_RECEIPTINFOALL
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_RECEIPTINFOALL)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_DCC
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_DCC)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_GIFTCARD
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_GIFTCARD)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_NODATAENTRY
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_NODATAENTRY)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_TOPUP
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_TOPUP)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_ACTIVATECLIENT
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_ACTIVATECLIENT)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_TFREFUND
                    ClientPrivilege = CBool(m_lPrivileges And PRIV_TFREFUND)
                Case PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_CLOUDPAYMENT
                    ClientPrivilege = CBool(_privileges2 And PRIV_CLOUDPAYMENT)
                ' Values outside the enum give False rather than an error.
                Case Else
                    ClientPrivilege = False
            End Select
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Parses a login reply payload into a PRLOGIN_LOGINRESPONSE and side data. The minimum field
    ''' count comes from the protocol version, and too few fields or a split failure gives ERROR
    ''' with a specific error code. Otherwise field 0 picks the response, and the other fields are
    ''' read for every response code, including errors, each gated by the version that introduced
    ''' it.
    ''' </summary>
    Public Function BreakOutPayload(ByVal strPayload As String) As PRLOGIN_LOGINRESPONSE
        Dim astrFields(0) As String
        Dim lFields As Short
        Dim lFieldNoValue As Integer = 0

        Try
            ' Default result, kept when the payload fails the checks below.
            BreakOutPayload = PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_ERROR
            Dim oCsvRecord As New CSVRecord()

            ' Find out how many delimiters there should be  
            If Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v9_5 Then
                ' The tests run from the newest band down, so the first match is the highest band
                ' the version reaches. For example, 7.8 stops at the 7.7 test and requires 12
                ' fields.
                lFieldNoValue = LoginResponseFieldCount.FieldCount_v95
            ElseIf Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v8_6 Then
                lFieldNoValue = LoginResponseFieldCount.FieldCount_v86
            ElseIf Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_9 Then
                lFieldNoValue = LoginResponseFieldCount.FieldCount_v79
            ElseIf Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_7 Then
                lFieldNoValue = LoginResponseFieldCount.FieldCount_v77
            ElseIf Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_9 Then
                lFieldNoValue = LoginResponseFieldCount.FieldCount_v69
            ElseIf Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_0 Then
                lFieldNoValue = LoginResponseFieldCount.FieldCount_v60
            ElseIf (Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_0) Then
                lFieldNoValue = LoginResponseFieldCount.FieldCount_v50
            ElseIf (Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_6) Then
                lFieldNoValue = LoginResponseFieldCount.FieldCount_v46
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_3 Then
                lFieldNoValue = LoginResponseFieldCount.FieldCount_v43
            ElseIf _session.Parameters.lPrProtocolVersion.Version = ProtocolVersion.SupportedVersions.v3_9 Then
                ' Only exactly 3.9 selects 5 here; any other version below 4.3, such as 4.0, falls
                ' through to the 4-field minimum.
                lFieldNoValue = LoginResponseFieldCount.FieldCount_v39
            Else
                lFieldNoValue = LoginResponseFieldCount.FieldCount_v36
            End If

            ' Break it out and check for errors
            If oCsvRecord.BreakOutFields(astrFields, lFields, strPayload) <> 0 Then
                ' The whole payload text is included in the message to show what failed to split.
                m_strErrorMessage = "Error breaking out login response payload packet - " & strPayload
                m_lErrorCode = ERRNO_PRLOGIN_BREAKOUTPACKET
            ElseIf lFields < lFieldNoValue Then
                ' The check is a minimum: a reply with more fields than required is accepted and
                ' the extras are ignored.
                m_strErrorMessage = "Invalid number of fields in login response payload packet"
                m_lErrorCode = ERRNO_PRLOGIN_INVALIDNOFIELDS
            Else
                ' Field 0 is compared as it arrives, without trimming, so a padded code such as "A
                ' " falls into Case Else.
                Select Case astrFields(FLDID_RESPONSE)
                    Case RSP_LOGGEDIN
                        BreakOutPayload = PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_LOGGEDIN
                    Case RSP_INVALIDDATETIME
                        BreakOutPayload = PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_INVALIDDATETIME
                        ' Non-success codes are logged here with code 100, which is why Login logs
                        ' only plain ERROR results.
                        TPRClientLog.LogErrorCodeAndMsg(100, "Invalid Client Date/Time")
                    Case RSP_INVALIDPASSWORD
                        BreakOutPayload = PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_PASSWORDINVALID
                        TPRClientLog.LogErrorCodeAndMsg(100, "Invalid Password")
                    Case RSP_PASSWORDEXPIRED
                        BreakOutPayload = PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_PASSWORDEXPIRED
                        TPRClientLog.LogErrorCodeAndMsg(100, "Password Expired")
                    Case RSP_ALREADYLOGGEDIN
                        BreakOutPayload = PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_ALREADYLOGGEDIN
                        TPRClientLog.LogErrorCodeAndMsg(100, "Client Already Logged In")
                    Case Else
                        ' An unknown code still lets the field copying below run, so the GMT date,
                        ' time and privileges are updated even though ERROR is returned.
                        BreakOutPayload = PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_ERROR
                        m_strErrorMessage = "Unknown login response code value in login response payload packet"
                        m_lErrorCode = ERRNO_PRLOGIN_UNKNOWNLOGINRESPCODE
                End Select

                ' GMT date, time and the privilege mask are taken for every protocol version,
                ' because the minimum count always includes fields 0 to 3.
                m_strGMTdate = Trim(astrFields(FLDID_GMTDATE))
                m_strGMTtime = Trim(astrFields(FLDID_GMTTIME))
                ' The privilege text is trimmed before conversion; the later numeric fields are
                ' converted without trimming.
                m_lPrivileges = TextUtils.ConvertToInt(Trim(astrFields(FLDID_PRIVILEGES)))
                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v3_6 Then
                    ' Every version check below uses >=, so a newer version picks up all the older
                    ' fields too.
                    _posFeatures = TextUtils.ConvertToInt(astrFields(FLDID_POSFEATURES))
                    _session.SetPosFeatures(_posFeatures)
                End If
                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_3 Then
                    _privileges2 = TextUtils.ConvertToInt(astrFields(FLDID_PRIVILEGES2))
                End If
                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_6 Then
                    ' The same random data field goes to the session twice, once as random data
                    ' and once as Ped authentication data, together with the key slot index from
                    ' field 7.
                    _session.SetRandomData(astrFields(FLDID_RANDOMDATA1))
                    _session.SetPedAuthenticationData(astrFields(FLDID_RANDOMDATA1))
                    _session.SetKeySlotIndex(TextUtils.ConvertToInt(astrFields(FLDID_KEYSLOTINDEX)))
                End If
                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_0 Then
                    _terminalInstructionTrigger = astrFields(FLDID_TERMINALINSTRUCTIONTRIGGER)
                End If
                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_0 Then
                    _onlinePinIndex = TextUtils.ConvertToInt(astrFields(FLDID_ONLINEPININDEX))
                    _session.SetOnlinePinIndex(_onlinePinIndex)
                End If
                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_9 Then
                    _posfeatures2 = TextUtils.ConvertToInt(astrFields(FLDID_POSFEATURES2))
                End If

                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_7 Then
                    ' Scheme and pin slot strings are stored raw in the session; Login later
                    ' passes them to the Update methods after a successful login.
                    _session.SupportedCardSchemes = astrFields(FLDID_SUPPORTEDCARDSCHEMES)
                End If

                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_9 Then
                    _session.CardSchemePinSlots = astrFields(FLDID_CARDSCHEMEPINSLOTS)
                End If

                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v8_6 Then
                    _merchantFlags = TextUtils.ConvertToInt(astrFields(FLDID_MERCHANTFLAGS))
                End If

                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v9_5 Then
                    _session.SupportedDataEntries = astrFields(FLDID_SUPPORTEDDATAENTRIES)
                End If

            End If
        Catch ex As Exception
            ' Any exception, such as an index beyond the split array, lands here and gives ERROR
            ' with the trapped-error code.
            m_strErrorMessage = "PRClientLogin.BreakOutPayload() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Return PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_ERROR
        End Try

    End Function

    ''' <summary>
    ''' Builds m_lPrivileges from local parameter flags when the session answers logins
    ''' automatically. Each boolean flag adds its bit. Each Self/All setting adds the client-only
    ''' bit for PRPARMS_LP_SELF or the all bit for PRPARMS_LP_ALL, and any other value adds neither.
    ''' For example, key entry on and report set to Self gives 16 Or 512 = 528. _privileges2 is not
    ''' touched.
    ''' </summary>
    Private Sub BuildPrivilegesValue()
        Try
            ' Starting from 0 means bits from an earlier login do not carry over.
            m_lPrivileges = 0
            If _session.Parameters.bLocalPrivMailOrder Then m_lPrivileges = m_lPrivileges Or PRIV_MAILORDER
            If _session.Parameters.bLocalPrivCustomerPresent Then m_lPrivileges = m_lPrivileges Or PRIV_CUSTOMERPRESENT
            If _session.Parameters.bLocalPrivECommerce Then m_lPrivileges = m_lPrivileges Or PRIV_ECOMMERCE
            If _session.Parameters.bLocalPrivContinuousOrder Then m_lPrivileges = m_lPrivileges Or PRIV_CONTINUOUSORDER
            If _session.Parameters.bLocalPrivKeyEntry Then m_lPrivileges = m_lPrivileges Or PRIV_KEYENTRY
            If _session.Parameters.bLocalPrivSwipeEntry Then m_lPrivileges = m_lPrivileges Or PRIV_SWIPEENTRY
            If _session.Parameters.bLocalPrivDipEntry Then m_lPrivileges = m_lPrivileges Or PRIV_DIPPEDENTRY
            If _session.Parameters.bLocalPrivConfiguration Then m_lPrivileges = m_lPrivileges Or PRIV_CLIENTCONFIGURATION

            If _session.Parameters.bLocalPrivArchive Then m_lPrivileges = m_lPrivileges Or PRIV_ARCHIVEDATABASE
            If _session.Parameters.bLocalPrivBatch Then m_lPrivileges = m_lPrivileges Or PRIV_BATCHUPLOAD


            Select Case _session.Parameters.lLocalPrivGratuity
                Case PRClientParms.PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_SELF
                    m_lPrivileges = m_lPrivileges Or PRIV_GRATUITYCLIENTONLY
                Case PRClientParms.PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_ALL
                    m_lPrivileges = m_lPrivileges Or PRIV_GRATUITYALL
            End Select

            Select Case _session.Parameters.lLocalPrivReport
                Case PRClientParms.PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_SELF
                    m_lPrivileges = m_lPrivileges Or PRIV_REPORTCLIENTONLY
                Case PRClientParms.PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_ALL
                    m_lPrivileges = m_lPrivileges Or PRIV_REPORTALL
            End Select

            Select Case _session.Parameters.lLocalPrivBatchEnquiry
                Case PRClientParms.PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_SELF
                    m_lPrivileges = m_lPrivileges Or PRIV_BATCHENQUIRYCLIENTONLY
                Case PRClientParms.PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_ALL
                    m_lPrivileges = m_lPrivileges Or PRIV_BATCHENQUIRYALL
            End Select

            Select Case _session.Parameters.lLocalPrivSearchTransaction
                Case PRClientParms.PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_SELF
                    m_lPrivileges = m_lPrivileges Or PRIV_SEARCHTRANSCLIENTONLY
                Case PRClientParms.PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_ALL
                    m_lPrivileges = m_lPrivileges Or PRIV_SEARCHTRANSALL
            End Select

            ' The cancel transaction setting drives the confirm transaction bits.
            Select Case _session.Parameters.lLocalPrivCancelTransaction
                Case PRClientParms.PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_SELF
                    m_lPrivileges = m_lPrivileges Or PRIV_CONFIRMTRANSCLIENTONLY
                Case PRClientParms.PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_ALL
                    m_lPrivileges = m_lPrivileges Or PRIV_CONFIRMTRANSALL
            End Select

            Select Case _session.Parameters.lLocalPrivEndSession
                Case PRClientParms.PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_SELF
                    m_lPrivileges = m_lPrivileges Or PRIV_ENDSESSIONCLIENTONLY
                Case PRClientParms.PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_ALL
                    m_lPrivileges = m_lPrivileges Or PRIV_ENDSESSIONALL
            End Select

            Select Case _session.Parameters.lLocalPrivReceiptInfoLookup
                Case PRClientParms.PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_SELF
                    m_lPrivileges = m_lPrivileges Or PRIV_RECEIPTINFOCLIENTONLY
                Case PRClientParms.PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_ALL
                    m_lPrivileges = m_lPrivileges Or PRIV_RECEIPTINFOALL
            End Select

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the machine name through strName; if reading it throws, strName keeps its incoming
    ''' value.
    ''' </summary>
    Private Sub GetLocalComputerName(ByRef strName As String)
        Try
            strName = System.Environment.MachineName.ToString
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds the CSV login request into strOutPayload and returns 0, or returns 1 with an error
    ''' set when hashing fails. The password is hashed with SHA-256, and that digest followed by the
    ''' GMT date and time is hashed again with SHA-512. The value sent therefore changes every
    ''' second and is tied to the date and time sent beside it in fields 0 and 1. The merchant and
    ''' client ids travel in the header that Login builds, not in this payload.
    ''' </summary>
    Public Function GetPayload(ByVal strMerchantId As String, ByVal strClientId As String, ByVal strPassword As String, ByVal lClientType As PRLOGIN_CLIENTTYPE, ByRef strOutPayload As String) As Integer
        Dim hash As Encryption.Hash
        Dim strHashedPassword As String = ""
        Dim currentgmtDateTime As Date
        Dim strgmtDate As String
        Dim strgmtTime As String
        Dim oCsvRecord As New CSVRecord
        Dim intQuantityOfReqFields As Integer = 0
        Dim arrRequestFields() As String = {}
        Dim strHashDateTime As String = ""

        Try
            ' Starts as failure so that the early Exit Function after a hash error returns 1.
            GetPayload = 1

            'Determine the number of fields that the request will consist
            If Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v8_0 Then
                intQuantityOfReqFields = LoginRequesrFieldCount.FieldCount_v80
            ElseIf Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_8 Then
                intQuantityOfReqFields = LoginRequesrFieldCount.FieldCount_v78
            ElseIf Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_5 Then
                intQuantityOfReqFields = LoginRequesrFieldCount.FieldCount_v55
            Else
                intQuantityOfReqFields = LoginRequesrFieldCount.FieldCount_v36
            End If

            ' The array length equals the field count; elements not assigned below stay Nothing
            ' and are passed to BuildPacket that way.
            ReDim arrRequestFields(intQuantityOfReqFields - 1)

            ' 2. Build the time packet - already in GMT
            currentgmtDateTime = DateTimeUtils.DateToGmtDate(Date.Now)
            ' Eight-digit date and six-digit 24-hour time, both from one GMT-converted reading.
            ' The same strings are hashed and sent; formatting the clock twice could straddle a
            ' second and make the hash disagree with the fields.
            strgmtDate = currentgmtDateTime.ToString("yyyyMMdd")
            strgmtTime = currentgmtDateTime.ToString("HHmmss")

            ' 3. update the password hash
            hash = New Encryption.Hash
            ' first do a "blind" hash the password text to get the password
            If hash.GenerateHash(Encryption.Hash.HashType.HASH_SHA256, strPassword, strHashedPassword) <> 0 Then
                ' A hash error reports the hash object's own message under
                ' ERRNO_PRLOGIN_PASSWORDHASH and leaves strOutPayload unset.
                m_strErrorMessage = hash.ErrorInformation.ErrorMessage
                m_lErrorCode = ERRNO_PRLOGIN_PASSWORDHASH
                Exit Function
            End If

            ' now build the unique hash
            If hash.GenerateHash(Encryption.Hash.HashType.HASH_SHA512, strHashedPassword & strgmtDate & strgmtTime, strHashDateTime) <> 0 Then
                m_strErrorMessage = hash.ErrorInformation.ErrorMessage
                m_lErrorCode = ERRNO_PRLOGIN_PASSWORDHASH
                Exit Function
            End If

            ' Populate the Payload with DateTimeHash
            arrRequestFields(RequestFields.FieldDate) = strgmtDate
            arrRequestFields(RequestFields.FieldTime) = strgmtTime
            arrRequestFields(RequestFields.FieldHash) = strHashDateTime

            ' Pay terminal, integrated COM and web get their own letters; REPORTONLY and any
            ' unknown value get R.
            Select Case lClientType
                Case PRLOGIN_CLIENTTYPE.PRSESSION_CT_PAYTERMINAL
                    arrRequestFields(RequestFields.FieldClientType) = CLIENTTYPE_PAYTERMINAL
                Case PRLOGIN_CLIENTTYPE.PRSESSION_CT_COMINTEGRATED
                    arrRequestFields(RequestFields.FieldClientType) = CLIENTTYPE_INTEGRATEDCOM
                Case PRLOGIN_CLIENTTYPE.PRSESSION_CT_WEB
                    arrRequestFields(RequestFields.FieldClientType) = CLIENTTYPE_WEB
                Case Else
                    arrRequestFields(RequestFields.FieldClientType) = CLIENTTYPE_REPORTONLY
            End Select

            ' 4. get the Source IP details and add to the payload if
            ' in simplex mode
            If CInt(_session.Parameters.lOperatingMode) = 0 Then
                ' Source IP, destination host, port and router index are filled only when
                ' lOperatingMode is 0. In other modes host and port are set to empty strings, and
                ' source IP and index stay Nothing.
                arrRequestFields(RequestFields.FieldSourceIpDetails) = CommunicationUtils.GetIpAddress("")

                ' Fill IP address and port 
                Select Case _session.GetPayRouterIndex
                    ' Index 2 or 3 chooses the second or third configured host; 1 or any other
                    ' index falls back to the first.
                    Case 2
                        arrRequestFields(RequestFields.FieldDestinationHost) = _session.Parameters.strIPAddress2
                        arrRequestFields(RequestFields.FieldDestinationPort) = CStr(_session.Parameters.lPort2)
                    Case 3
                        arrRequestFields(RequestFields.FieldDestinationHost) = _session.Parameters.strIPAddress3
                        arrRequestFields(RequestFields.FieldDestinationPort) = CStr(_session.Parameters.lPort3)
                    Case Else
                        arrRequestFields(RequestFields.FieldDestinationHost) = _session.Parameters.strIPAddress1
                        arrRequestFields(RequestFields.FieldDestinationPort) = CStr(_session.Parameters.lPort1)
                End Select

                arrRequestFields(RequestFields.FieldPayRouterIndex) = CStr(_session.GetPayRouterIndex)
            Else
                arrRequestFields(RequestFields.FieldDestinationHost) = ""
                arrRequestFields(RequestFields.FieldDestinationPort) = ""
            End If

            ' Serial number and PTID come from GetPedDeviceInfo, which Login runs before this
            ' method; calling GetPayload on its own sends whatever those fields last held.
            If Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_5 Then
                arrRequestFields(RequestFields.FieldSerialNumber) = _serialNumber
                arrRequestFields(RequestFields.FieldPTID) = _ptid
            End If

            ' lSmProtocolVersion is sent as its ToString text.
            If Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_8 Then
                arrRequestFields(RequestFields.FieldSmartManagerProtocolVersion) = Session.Parameters.lSmProtocolVersion.ToString
            End If

            If Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v8_0 Then
                arrRequestFields(RequestFields.FieldPrLocaleId) = _prLocaleId
            End If

            ' Joins the array into the CSV payload using the field count chosen above.
            oCsvRecord.BuildPacket(arrRequestFields, intQuantityOfReqFields, strOutPayload)

            GetPayload = 0

        Catch ex As Exception

            m_strErrorMessage = "TPRClientLogin.GetPayload() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' SecureString version of the payload builder. Only the first hash differs: it takes the
    ''' SecureString directly, so this method never holds the password in a plain String.
    ''' </summary>
    Public Function GetPayload(ByVal strMerchantId As String, ByVal strClientId As String, ByVal secureString As SecureString, ByVal lClientType As PRLOGIN_CLIENTTYPE, ByRef strOutPayload As String) As Integer
        Dim hash As Encryption.Hash
        Dim strHashedPassword As String = ""
        Dim currentgmtDateTime As Date
        Dim strgmtDate As String
        Dim strgmtTime As String
        Dim oCsvRecord As New CSVRecord
        Dim intQuantityOfReqFields As Integer = 0
        Dim arrRequestFields() As String = {}
        Dim strHashDateTime As String = ""

        Try
            GetPayload = 1

            'Determine the number of fields that the request will consist
            If Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v8_0 Then
                intQuantityOfReqFields = LoginRequesrFieldCount.FieldCount_v80
            ElseIf Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_8 Then
                intQuantityOfReqFields = LoginRequesrFieldCount.FieldCount_v78
            ElseIf Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_5 Then
                intQuantityOfReqFields = LoginRequesrFieldCount.FieldCount_v55
            Else
                intQuantityOfReqFields = LoginRequesrFieldCount.FieldCount_v36
            End If

            ReDim arrRequestFields(intQuantityOfReqFields - 1)

            ' 2. Build the time packet - already in GMT
            currentgmtDateTime = DateTimeUtils.DateToGmtDate(Date.Now)
            strgmtDate = currentgmtDateTime.ToString("yyyyMMdd")
            strgmtTime = currentgmtDateTime.ToString("HHmmss")

            ' 3. update the password hash
            hash = New Encryption.Hash
            ' first do a "blind" hash the password text to get the password
            If hash.GenerateHash(Encryption.Hash.HashType.HASH_SHA256, secureString, strHashedPassword) <> 0 Then
                m_strErrorMessage = hash.ErrorInformation.ErrorMessage
                m_lErrorCode = ERRNO_PRLOGIN_PASSWORDHASH
                Exit Function
            End If

            ' now build the unique hash
            If hash.GenerateHash(Encryption.Hash.HashType.HASH_SHA512, strHashedPassword & strgmtDate & strgmtTime, strHashDateTime) <> 0 Then
                m_strErrorMessage = hash.ErrorInformation.ErrorMessage
                m_lErrorCode = ERRNO_PRLOGIN_PASSWORDHASH
                Exit Function
            End If

            ' Populate the Payload with DateTimeHash
            arrRequestFields(RequestFields.FieldDate) = strgmtDate
            arrRequestFields(RequestFields.FieldTime) = strgmtTime
            arrRequestFields(RequestFields.FieldHash) = strHashDateTime

            Select Case lClientType
                Case PRLOGIN_CLIENTTYPE.PRSESSION_CT_PAYTERMINAL
                    arrRequestFields(RequestFields.FieldClientType) = CLIENTTYPE_PAYTERMINAL
                Case PRLOGIN_CLIENTTYPE.PRSESSION_CT_COMINTEGRATED
                    arrRequestFields(RequestFields.FieldClientType) = CLIENTTYPE_INTEGRATEDCOM
                Case PRLOGIN_CLIENTTYPE.PRSESSION_CT_WEB
                    arrRequestFields(RequestFields.FieldClientType) = CLIENTTYPE_WEB
                Case Else
                    arrRequestFields(RequestFields.FieldClientType) = CLIENTTYPE_REPORTONLY
            End Select

            ' 4. get the Source IP details and add to the payload if
            ' in simplex mode
            If CInt(_session.Parameters.lOperatingMode) = 0 Then
                arrRequestFields(RequestFields.FieldSourceIpDetails) = CommunicationUtils.GetIpAddress("")

                ' Fill IP address and port 
                Select Case _session.GetPayRouterIndex
                    Case 2
                        arrRequestFields(RequestFields.FieldDestinationHost) = _session.Parameters.strIPAddress2
                        arrRequestFields(RequestFields.FieldDestinationPort) = CStr(_session.Parameters.lPort2)
                    Case 3
                        arrRequestFields(RequestFields.FieldDestinationHost) = _session.Parameters.strIPAddress3
                        arrRequestFields(RequestFields.FieldDestinationPort) = CStr(_session.Parameters.lPort3)
                    Case Else
                        arrRequestFields(RequestFields.FieldDestinationHost) = _session.Parameters.strIPAddress1
                        arrRequestFields(RequestFields.FieldDestinationPort) = CStr(_session.Parameters.lPort1)
                End Select

                arrRequestFields(RequestFields.FieldPayRouterIndex) = CStr(_session.GetPayRouterIndex)
            Else
                arrRequestFields(RequestFields.FieldDestinationHost) = ""
                arrRequestFields(RequestFields.FieldDestinationPort) = ""
            End If

            If Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_5 Then
                arrRequestFields(RequestFields.FieldSerialNumber) = _serialNumber
                arrRequestFields(RequestFields.FieldPTID) = _ptid
            End If

            If Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_8 Then
                arrRequestFields(RequestFields.FieldSmartManagerProtocolVersion) = Session.Parameters.lSmProtocolVersion.ToString
            End If

            If Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v8_0 Then
                arrRequestFields(RequestFields.FieldPrLocaleId) = _prLocaleId
            End If

            oCsvRecord.BuildPacket(arrRequestFields, intQuantityOfReqFields, strOutPayload)

            GetPayload = 0

        Catch ex As Exception

            m_strErrorMessage = "TPRClientLogin.GetPayload() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Builds the logout payload and returns 0. Below protocol 4.6 the payload is empty. From 4.6
    ''' it carries the stored start-transaction error code, and from 5.5 also the Ped serial number
    ''' and PTID read from the session.
    ''' </summary>
    Private Function BuildLogoutPayload(ByRef outPayLoad As String) As Integer
        Dim lStatus As Integer = 1
        Dim objCSV As New CSVRecord
        Dim intQuantityOfReqFields As Integer = 0
        Dim arrRequestFields() As String = {}

        Try
            ' Cleared first so the empty-payload case needs no further assignment.
            outPayLoad = ""

            If Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_5 Then
                intQuantityOfReqFields = LogOutRequesrFieldCount.FieldCount_v55
            ElseIf Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_6 Then
                intQuantityOfReqFields = LogOutRequesrFieldCount.FieldCount_v46
            Else
                intQuantityOfReqFields = LogOutRequesrFieldCount.FieldCount_v36
            End If

            ' if protocol is less than 4.6 then the payload contains no information.
            If intQuantityOfReqFields = LogOutRequesrFieldCount.FieldCount_v36 Then
                lStatus = 0
            Else
                ReDim arrRequestFields(intQuantityOfReqFields - 1)
                If Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_6 Then
                    ' This version test always passes inside this branch, since the field count is
                    ' non-zero only from 4.6.
                    arrRequestFields(RequestLogoutFields.FieldErrorCode) = CStr(_startTransactionErrorCode)
                End If

                If Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_5 Then
                    ' Taken from the session, where GetPedDeviceInfo stored them during login,
                    ' rather than from this object's own fields.
                    arrRequestFields(RequestLogoutFields.FieldSerialNumber) = _session.GetpedSerialNumber
                    arrRequestFields(RequestLogoutFields.FieldPTID) = _session.GetpedPtid
                End If

                objCSV.BuildPacket(arrRequestFields, intQuantityOfReqFields, outPayLoad)
                lStatus = 0
            End If

            Return lStatus

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Asks the Ped for device info and returns 0 unless that request fails. It is skipped, still
    ''' returning 0, when bInternalSmartManagerComms is off or either protocol version is below 5.5.
    ''' On success it stores the serial number and PTID here and in the session, and raises the
    ''' session's lSmProtocolVersion when IsSMProtocolUpdateNeeded allows it.
    ''' </summary>
    Private Function GetPedDeviceInfo() As Integer
        Dim returnValue As Integer = 1

        If Not Session.Parameters.bInternalSmartManagerComms Then
            ' When Internal Comms is disabled the worflow is handled externally/manually.
            Return 0
        End If

        ' Do not get device info if the external payment protocol is less than 5.5 because external Payment 
        ' applications would not be using it. Do not get device info if the PayRouter Protocol version is not 5.5 or greated
        If Session.Parameters.lSmProtocolVersion.Version < ProtocolVersion.SupportedVersions.v5_5 Or Session.Parameters.lPrProtocolVersion.Version < ProtocolVersion.SupportedVersions.v5_5 Then
            ' Skipping is not an error, so Login goes on to its next check.
            TPRClientLog.Logit("Not doing Ped device info because the protovol version is less than 5.5", False)
            Return 0
        End If

        Dim pedDeviceInfo As New PRClientPedDeviceInfo(_session)
        If pedDeviceInfo.ProcessDeviceInfo() <> 0 Then
            TPRClientLog.LogErrorCodeAndMsg(0, "Failed getting Device Info from Ped")
            ' Returns 1, which Login turns into ERRNO_PEDDEVICEINFO_FAILEDGETTINGDEVICEINFO.
            Return returnValue
        End If

        _serialNumber = pedDeviceInfo.SerialNumber
        _ptid = pedDeviceInfo.PtId
        Session.SetPedSerialNumber(_serialNumber)
        Session.SetPedPtid(_ptid)

        ' Raised only when the Ped's version is above the current one but not above
        ' lMaxSmProtocolVersion, so the session version never goes past the configured maximum
        ' through this call.
        If IsSMProtocolUpdateNeeded(pedDeviceInfo.SmartManagerVersion) Then
            ' Register the max Smart Manager Version the Ped supports and set it as Sm protocl version
            Session.SetSmProtocolVersion(pedDeviceInfo.SmartManagerVersion)
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Returns 0 without using its arguments, so the call in Login has no effect.
    ''' </summary>
    Private Function GetCertificateConfigurations(ByVal strMerchantId As String, ByVal strClientId As String) As Integer
        Dim lStatus As Integer = 1

        lStatus = 0
        Return lStatus

    End Function

    ''' <summary>
    ''' Returns 0 when the time since lLastupdateTime reaches the update window, else 1.
    ''' lUpdateWindow is multiplied by 24 before GetSecondsFromHours, so a value of 2 compares the
    ''' elapsed time with the result for 48 hours.
    ''' </summary>
    Private Function CheckCertificationUpdateWindow() As Integer
        Dim lStatus As Integer = 1

        ' UTC time from GMT, but at thios stage any value can be used
        If DateTimeUtils.DateToUtc(DateTime.Now) - Session.Parameters.lLastupdateTime >= DateTimeUtils.GetSecondsFromHours(CInt(Session.Parameters.lUpdateWindow * 24)) Then
            lStatus = 0
        End If

        Return lStatus
    End Function

    ''' <summary>
    ''' Writes maxSmartManagerVersion into the SmartManagerVersion element of the config file. Empty
    ''' input, no session or a missing file returns before anything is loaded. An existing element
    ''' is replaced only when IsSMProtocolUpdateNeeded says the value is newer than the session's
    ''' current version. Load, save and parse failures are logged, not thrown.
    ''' </summary>
    Private Function UpdateMaxSmartManagerVersion(ByVal maxSmartManagerVersion As String) As Integer
        Dim lStatus As Integer = 1

        If String.IsNullOrEmpty(maxSmartManagerVersion) Then
            Return lStatus
        End If

        Dim configFileSystem As New Zenvito.Library.Common.FileSystem
        Dim configFilePath As String = ""
        Dim prClientConfigXmlDoc As New Xml.XmlDocument()

        If Session Is Nothing Then
            Return lStatus
        End If

        ' The file path is strConfigFileLocation, parsed as a Windows path, joined with
        ' CONFIG_FILE.
        configFilePath = System.IO.Path.Combine(Zenvito.Library.Common.FileSystem.ParsePath(Session.Parameters.strConfigFileLocation, Zenvito.Library.Common.FileSystem.OS.Windows), CONFIG_FILE)

        ' A missing file is logged as a warning and left alone; this method never creates it.
        If Not configFileSystem.DoesFileExist(configFilePath) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, TextUtils.Concatenate("Configuration file does not exist [", configFilePath, "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo(), -1)
            Return lStatus
        End If

        Try
            prClientConfigXmlDoc.Load(configFilePath)

            Dim pv As New ProtocolVersion(maxSmartManagerVersion)
            ' The double slashes match each element at any depth beneath the previous one.
            Dim smartManagerVersionNode As Xml.XmlNode = prClientConfigXmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//PROTOCOLVERSION//SmartManagerVersion")
            ' A config without the element gets PROTOCOLVERSION and SmartManagerVersion appended
            ' under PRCLIENTCONFIGURATION and is saved at once, with no version comparison.
            If smartManagerVersionNode Is Nothing Then
                Dim root As Xml.XmlElement = prClientConfigXmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION", Nothing)
                Dim protocolVersionNode As Xml.XmlElement = prClientConfigXmlDoc.CreateNode(Xml.XmlNodeType.Element, "PROTOCOLVERSION", Nothing)
                Dim smartManagerNode As Xml.XmlElement = prClientConfigXmlDoc.CreateNode(Xml.XmlNodeType.Element, "SmartManagerVersion", Nothing)
                smartManagerNode.InnerText = maxSmartManagerVersion
                protocolVersionNode.AppendChild(smartManagerNode)
                root.AppendChild(protocolVersionNode)
                prClientConfigXmlDoc.Save(configFilePath)
            ElseIf IsSMProtocolUpdateNeeded(maxSmartManagerVersion) = True Then
                ' The comparison behind this update is against the session's lSmProtocolVersion,
                ' not the value already in the file.
                prClientConfigXmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//PROTOCOLVERSION//SmartManagerVersion").InnerText = maxSmartManagerVersion
                prClientConfigXmlDoc.Save(configFilePath)
            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, New ErrorInfo(), -1)
        End Try

        Return lStatus
    End Function

    ''' <summary>
    ''' Returns True only when the given version is above the session's current lSmProtocolVersion
    ''' and not above lMaxSmProtocolVersion. With max 8.0 and current 7.0, a Ped version of 7.5
    ''' gives True, 9.0 gives False for exceeding the maximum, and 6.0 gives False for being older.
    ''' Empty input or a missing session also give False.
    ''' </summary>
    Private Function IsSMProtocolUpdateNeeded(ByVal smartManagerVersion As String) As Boolean
        Dim returnValue As Boolean = False

        If String.IsNullOrEmpty(smartManagerVersion) Then
            Return returnValue
        End If

        If Session Is Nothing Then
            Return returnValue 'False
        End If

        ' Parsed into ProtocolVersion so the comparisons use Version values rather than text.
        Dim currentSmartManagerVersion As New ProtocolVersion(smartManagerVersion)

        If Session.Parameters.lMaxSmProtocolVersion.Version >= currentSmartManagerVersion.Version Then
            'NOTE: if the current Ped SM version is up to date then Sm change the protocol version type
            '      in the prclient configuration

            If Session.Parameters.lSmProtocolVersion.Version < currentSmartManagerVersion.Version Then returnValue = True
        Else
            returnValue = False
        End If

        Return returnValue

    End Function

#End Region

#Region "Object Properties"

    ''' <summary>
    ''' Text of the last failure. A successful call does not clear it, so read it only after a
    ''' failing result.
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

    Public ReadOnly Property strGmtDate() As String
        Get
            Return m_strGMTdate
        End Get
    End Property

    Public ReadOnly Property strGmtTime() As String
        Get
            Return m_strGMTtime
        End Get
    End Property

    ''' <summary>
    ''' Raw main privilege mask; ClientPrivilege gives the per-privilege view of it.
    ''' </summary>
    Public ReadOnly Property lPrivileges() As Integer
        Get
            Return m_lPrivileges
        End Get
    End Property

    ''' <summary>
    ''' Login sets this to True each time it runs, overriding any earlier value written here.
    ''' </summary>
    Public Property bNoRetry() As Boolean
        Get
            Return m_bNoRetry
        End Get
        Set(ByVal value As Boolean)
            m_bNoRetry = value
        End Set
    End Property

    Public Property iRetryIndex() As Short
        Get
            Return m_iRetryIndex
        End Get
        Set(ByVal value As Short)
            m_iRetryIndex = value
        End Set
    End Property

    ''' <summary>
    ''' The session that every exchange uses; set it before Login or Logout.
    ''' </summary>
    Public Property Session() As PRClientSession
        Get
            Return _session
        End Get
        Set(ByVal value As PRClientSession)
            _session = value
        End Set
    End Property

    ''' <summary>
    ''' POS feature mask from the last online login reply; offline and automatic logins leave it
    ''' unchanged.
    ''' </summary>
    Public ReadOnly Property Posfeatures() As Integer
        Get
            Return _posFeatures
        End Get
    End Property

    Public ReadOnly Property Posfeatures2() As Integer
        Get
            Return _posfeatures2
        End Get
    End Property

    ''' <summary>
    ''' Holds reply field 8 after a login at 5.0 or later; a value set here lasts until the next
    ''' such reply overwrites it.
    ''' </summary>
    Public Property TerminalInstructionTrigger() As String
        Get
            Return _terminalInstructionTrigger
        End Get
        Set(ByVal value As String)
            _terminalInstructionTrigger = value
        End Set
    End Property

    ''' <summary>
    ''' Must be set before Login for the locale to be sent; GetPayload includes it only from
    ''' protocol 8.0.
    ''' </summary>
    Public Property PRLocaleId() As String
        Get
            Return _prLocaleId
        End Get
        Set(ByVal value As String)
            _prLocaleId = value
        End Set
    End Property

    ''' <summary>
    ''' Stays 0 until a login reply at protocol 8.6 or later supplies field 13.
    ''' </summary>
    Public ReadOnly Property MerchantFlags() As Integer
        Get
            Return _merchantFlags
        End Get
    End Property

#End Region

End Class
#End Region
