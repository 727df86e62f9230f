' Holds the values of one card transaction in a COM-visible object: card data, amounts, codes, EMV
' strings, currency conversion figures, fuel details and receipt print flags, each behind its own
' public property. The nested enums supply the codes, and many of them give several alias names to
' one number, so a value read back cannot show which alias set it. Every property reads and writes
' only its own private field; six string setters pass the value through
' TextUtils.ConvertNothingToString first, and the rest store what they are given unchecked.
' InitFields resets the fields declared from m_lDataEntry through m_lTfsStatus so an instance can
' be reused, while fields declared after that keep their values across the call.
Imports Zenvito.Library.Common

''' <summary>
''' ComClass exposes the class's public members to COM under the three identifiers defined just
''' below. Registered COM clients bind to those identifiers, so changing any of them makes existing
''' registrations refer to a class or interface this code no longer provides.
''' </summary>
<ComClass(PRClientTransInfo.ClassId, PRClientTransInfo.InterfaceId, PRClientTransInfo.EventsId)> _
Public Class PRClientTransInfo

#Region "COM GUIDs"
    ''' <summary>
    ''' Attribute arguments must be constant expressions, which is why these are Const strings and
    ''' not read-only fields. Keep the three values distinct and unchanged once clients are
    ''' registered against them.
    ''' </summary>
    Public Const ClassId As String = "6F889AAC-CAAD-42D4-AC8D-F7E3EFFC8B48"
    Public Const InterfaceId As String = "5E93C00E-821A-48FF-B94B-23B849A9D774"
    Public Const EventsId As String = "95BF0B96-EF06-4FAD-9B30-07B4C69D6663"
#End Region

    ''' <summary>
    ''' Base codes run 0 to 13 with no gaps, the alias names below reuse those numbers, and 14 to 21
    ''' are assigned after them so nothing collides. Example: PR_TT_GRATUITY and
    ''' PRTRANSINFO_TRANSTYPE_COMPLETION both equal 5, so after either is stored lTransactionType
    ''' returns the same value as PRTRANSINFO_TT_FINALSALE. Enum.ToString on a shared value returns
    ''' one of the names that share it, not necessarily the one that was assigned.
    ''' </summary>
    Public Enum PRTRANSINFO_TRANSTYPES
        PRTRANSINFO_TT_NONE = 0
        PRTRANSINFO_TT_SALE = 1
        PRTRANSINFO_TT_SWC = 2
        PRTRANSINFO_TT_CASHADV = 3
        PRTRANSINFO_TT_PREAUTHSALE = 4
        PRTRANSINFO_TT_FINALSALE = 5
        PRTRANSINFO_TT_REFUND = 6
        PRTRANSINFO_TT_CHEQUEAUTH = 7
        PRTRANSINFO_TT_PREAUTHREFUND = 8
        PRTRANSINFO_TT_FINALREFUND = 9
        PRTRANSINFO_TT_PAYMENT = 10
        PRTRANSINFO_TT_PREAUTHPARTIAL = 11
        PRTRANSINFO_TT_FINALSALEADVISE = 12
        PRTRANSINFO_TT_ACCOUNTVERIFICATION = 13
        ' Other spellings of the types above, with the same values.
        PRTRANSINFO_TT_UNKNOWN = PRTRANSINFO_TT_NONE
        ''' <summary>
        ''' PREAUTH_REFUND and FINAL_REFUND are underscore spellings of 8 and 9. Code that compares
        ''' against either spelling gets the same result for the same stored value.
        ''' </summary>
        PRTRANSINFO_TT_PREAUTH_REFUND = PRTRANSINFO_TT_PREAUTHREFUND
        PRTRANSINFO_TT_FINAL_REFUND = PRTRANSINFO_TT_FINALREFUND
        ' Aliases of 028
        PRTRANSINFO_TRANSTYPE_SALE = PRTRANSINFO_TT_SALE
        ''' <summary>
        ''' Four names here all resolve to 1, the same as PRTRANSINFO_TT_SALE. In a VB Select Case,
        ''' only the first Case that matches runs, so listing two of these aliases as separate Cases
        ''' leaves the second one unreachable.
        ''' </summary>
        PRTRANSINFO_TRANS_PURCHASE = PRTRANSINFO_TT_SALE
        PRTRANSINFO_TRANSTYPE_REPEAT_SALE = PRTRANSINFO_TT_SALE
        ''' <summary>
        ''' Four different names resolve to 4 (PRTRANSINFO_TT_PREAUTHSALE), including REPEAT_AUTH. A
        ''' repeat authorisation is therefore stored exactly like a first preauthorisation.
        ''' </summary>
        PRTRANSINFO_TRANSTYPE_PREAUTH = PRTRANSINFO_TT_PREAUTHSALE
        PRTRANSINFO_TRANS_PREAUTH = PRTRANSINFO_TT_PREAUTHSALE
        PRTRANSINFO_TRANSTYPE_PREAUTH_SALE = PRTRANSINFO_TT_PREAUTHSALE
        PRTRANSINFO_TRANSTYPE_REPEAT_AUTH = PRTRANSINFO_TT_PREAUTHSALE
        PRTRANSINFO_TRANSTYPE_COMPLETION = PRTRANSINFO_TT_FINALSALE
        ''' <summary>
        ''' These four refund names, including CREDIT_RECEIPT_VOUCHER, all equal 6. Nothing stored
        ''' in this class lets a reader tell a referenced refund from a plain one.
        ''' </summary>
        PRTRANSINFO_TRANSTYPE_REFUND = PRTRANSINFO_TT_REFUND
        PRTRANSINFO_TRANSTYPE_REFUND_REFERENCED = PRTRANSINFO_TT_REFUND
        PRTRANSINFO_TRANSTYPE_REPEAT_REFUND = PRTRANSINFO_TT_REFUND
        PRTRANSINFO_TRANSTYPE_CREDIT_RECEIPT_VOUCHER = PRTRANSINFO_TT_REFUND
        PRTRANSINFO_TRANSTYPE_CASHADVANCE = PRTRANSINFO_TT_CASHADV
        ' types with no code of their own
        PRTRANSINFO_TRANSTYPE_VOID = 14
        PRTRANSINFO_TRANSTYPE_BACKGROUND = 15
        PRTRANSINFO_TRANSTYPE_INSTALMENTPAYMENT = 16
        PRTRANSINFO_TRANSTYPE_RECURRINGPAYMENT = 17
        PRTRANSINFO_TRANSTYPE_DEPOSIT = 18
        PRTRANSINFO_TRANSTYPE_PARTIAL_REFUND = 19
        PRTRANSINFO_TRANSTYPE_OPENTAB = 20
        PRTRANSINFO_TRANSTYPE_TERMINAL_PARTPAY = 21
        ' 012's spellings; a gratuity goes to the cloud as a final sale.
        PR_TT_SALE = PRTRANSINFO_TT_SALE
        PR_TT_SWC = PRTRANSINFO_TT_SWC
        PR_TT_CASHADV = PRTRANSINFO_TT_CASHADV
        PR_TT_PREAUTH = PRTRANSINFO_TT_PREAUTHSALE
        PR_TT_FINAL_SALE = PRTRANSINFO_TT_FINALSALE
        PR_TT_GRATUITY = PRTRANSINFO_TT_FINALSALE
        PR_TT_REFUND = PRTRANSINFO_TT_REFUND
        PR_TT_CHEQUEAUTH = PRTRANSINFO_TT_CHEQUEAUTH
        PR_TT_PREAUTHREFUND = PRTRANSINFO_TT_PREAUTHREFUND
        PR_TT_PREAUTHPARTIAL = PRTRANSINFO_TT_PREAUTHPARTIAL
        PR_TT_ACCOUNTVERIFICATION = PRTRANSINFO_TT_ACCOUNTVERIFICATION
    End Enum
    ''' <summary>
    ''' Base codes run 0 to 6, the aliases reuse 1 and 3, and 7 to 9 follow after them. CONFIRMED,
    ''' ACCEPTED and AUTHORISED all equal 1, so the stored number alone does not say whether a
    ''' payment or a prompt produced it. That depends on the request that was made.
    ''' </summary>
    Public Enum PRTRANSINFO_RESPONSECODE
        PRTRANSINFO_RC_NONE = 0
        PRTRANSINFO_RC_AUTHORISED = 1
        PRTRANSINFO_RC_REFERRED = 2
        PRTRANSINFO_RC_DECLINED = 3
        PRTRANSINFO_RC_RECEIPTINFOERROR = 4
        PRTRANSINFO_RC_UNCONFIRMED = 5
        PRTRANSINFO_RC_FALLFORWARD = 6
        ' Aliases of 028
        PRTRANSINFO_RESPONSECODE_ACCEPTED = PRTRANSINFO_RC_AUTHORISED
        PRTRANSINFO_RESPONSECODE_DECLINED = PRTRANSINFO_RC_DECLINED
        ' the answer to a donation prompt
        PRTRANSINFO_RESPONSECODE_CONFIRMED = PRTRANSINFO_RC_AUTHORISED
        ' states the authorisation response does not carry
        PRTRANSINFO_RESPONSECODE_OFFLINE_REFERRAL = 7
        PRTRANSINFO_RESPONSECODE_SYS_FAILURE = 8
        PRTRANSINFO_RESPONSECODE_COMMS_FAILURE = 9
    End Enum
    ''' <summary>
    ''' No member has the value 4. The ResponseReason property is typed Integer, not this enum, so
    ''' compare by converting. For example, CType(info.ResponseReason, PRTRANSINFO_RESPONSE_REASON)
    ''' = FALLFORWARDTAP holds for a stored 3, while a stored 4 converts to a value that has no
    ''' name.
    ''' </summary>
    Public Enum PRTRANSINFO_RESPONSE_REASON
        NONE = 0
        FALLFORWARDINSERT = 1
        INCORRECTIN = 2
        FALLFORWARDTAP = 3
        FALLFORWARDINSERTORSWIPE = 5
        FALLFORWARDFROMKEYENTRY = 6
    End Enum


    ''' <summary>
    ''' KEYED is 0 and NONE is 4, so a zero here means keyed, not unset. That is why the field
    ''' initializer names PRTRANSINFO_DE_NONE explicitly. The EMV alias equals DIPPED (2) and
    ''' CONTACTLESS equals TAPPED (3).
    ''' </summary>
    Public Enum PRTRANSINFO_DATAENTRY
        PRTRANSINFO_DE_KEYED = 0
        PRTRANSINFO_DE_SWIPED = 1
        PRTRANSINFO_DE_DIPPED = 2
        PRTRANSINFO_DE_TAPPED = 3
        PRTRANSINFO_DE_NONE = 4
        ' Aliases of 028
        PRTRANSINFO_DATAENTRY_KEYED = PRTRANSINFO_DE_KEYED
        PRTRANSINFO_DATAENTRY_SWIPED = PRTRANSINFO_DE_SWIPED
        PRTRANSINFO_DATAENTRY_EMV = PRTRANSINFO_DE_DIPPED
        PRTRANSINFO_DATAENTRY_CONTACTLESS = PRTRANSINFO_DE_TAPPED
        PRTRANSINFO_DATAENTRY_NONE = PRTRANSINFO_DE_NONE
        PRTRANSINFO_DATAENTRY_NOT_GIVEN = PRTRANSINFO_DE_NONE
        ' the prompts of a start transaction, not card entry methods
        PRTRANSINFO_DATAENTRY_TIP = 5
        PRTRANSINFO_DATAENTRY_NAME = 6
        PRTRANSINFO_DATAENTRY_MESSAGE_ACKNOWLEDGEMENT = 7
        PRTRANSINFO_DATAENTRY_CARDSWIPE = 8
    End Enum
    ''' <summary>
    ''' MAILORDER is 0, and so is the PHONE alias, so a field left at zero reads as mail order.
    ''' NORMAL and POS both equal CUSTPRESENT (1).
    ''' </summary>
    Public Enum PRTRANSINFO_TRANSMODE
        PRTRANSINFO_TM_MAILORDER = 0
        PRTRANSINFO_TM_CUSTPRESENT = 1
        PRTRANSINFO_TM_ELECTRONIC = 2
        PRTRANSINFO_TM_CAUTHORITY = 3
        ' Aliases of 028
        PRTRANSINFO_TRANSMODE_NORMAL = PRTRANSINFO_TM_CUSTPRESENT
        PRTRANSINFO_TRANSMODE_POS = PRTRANSINFO_TM_CUSTPRESENT
        PRTRANSINFO_TRANSMODE_MAIL_ORDER = PRTRANSINFO_TM_MAILORDER
        PRTRANSINFO_TRANSMODE_PHONE = PRTRANSINFO_TM_MAILORDER
        PRTRANSINFO_TRANSMODE_ECOMMERCE = PRTRANSINFO_TM_ELECTRONIC
    End Enum
    Public Enum PRTRANSINFO_AUTHSOURCE
        PRTRANSINFO_AS_NONE = 0
        PRTRANSINFO_AS_DEVICEGENAUTH = 1
        PRTRANSINFO_AS_ONLINEAUTH = 2
        PRTRANSINFO_AS_VOICEAUTH = 3
        PRTRANSINFO_AS_OFFLINEPREAUTH = 4
        PRTRANSINFO_AS_STANDINDEVGEN = 5
        PRTRANSINFO_AS_OFFLINEDEVGEN = 6
        PRTRANSINFO_AS_OFFLINEVOICE = 7
        ' Aliases of 028
        PRTRANSINFO_AUTHSOURCE_OFFLINE = PRTRANSINFO_AS_OFFLINEDEVGEN
        PRTRANSINFO_AUTHSOURCE_TERMINAL = PRTRANSINFO_AS_DEVICEGENAUTH
        PRTRANSINFO_AUTHSOURCE_FALLBACK = PRTRANSINFO_AS_STANDINDEVGEN
    End Enum
    ''' <summary>
    ''' There are no aliases here. Zero (PRDECIDE) is the value set both by the field initializer
    ''' and by InitFields, so a fresh or reset object carries no forced outcome.
    ''' </summary>
    Public Enum PRTRANSINFO_FORCEONLINE
        PRTRANSINFO_FO_PRDECIDE = 0
        PRTRANSINFO_FO_FORCE = 1
        PRTRANSINFO_FO_DONTFORCE = 2
        PRTRANSINFO_FO_FORCEREFERRAL = 3
        PRTRANSINFO_FO_FORCEDECLINE = 4
        PRTRANSINFO_FO_FORCEAUTHORSE = 5
        PRTRANSINFO_FO_FALLBACKTOMAGSTRIPE = 6
        PRTRANSINFO_FO_ICC = 7
        PRTRANSINFO_FO_CAD = 8
        PRTRANSINFO_FO_CARDEXPIRED = 9
        PRTRANSINFO_FO_PREVALIDCARD = 10
        PRTRANSINFO_FO_NEWCARD = 11
        PRTRANSINFO_FO_OVERFLOORLIMIT = 12
        PRTRANSINFO_FO_CADRANDOM = 13
    End Enum
    ''' <summary>
    ''' NOTREQUIRED is 0 and is the starting value, so an object that was never given a CV2 status
    ''' reports that none is needed.
    ''' </summary>
    Public Enum PRTRANSINFO_CV2STATUS
        PRTRANSINFO_CV2STATUS_NOTREQUIRED = 0
        PRTRANSINFO_CV2STATUS_PROVIDED = 1
        PRTRANSINFO_CV2STATUS_ILLEGIBLE = 2
        PRTRANSINFO_CV2STATUS_NOIMPRINT = 3
        PRTRANSINFO_CV2STATUS_BYPASS = 4
    End Enum


    ''' <summary>
    ''' BYZENVITO is 0, and it is the value both at construction and after InitFields.
    ''' </summary>
    Public Enum PRTRANSINFO_PINVALIDATION
        PRTRANSINFO_PV_BYZENVITO = 0
        PRTRANSINFO_PV_BYTILL = 1
        PRTRANSINFO_PV_BYPASSED = 2
    End Enum

    ''' <summary>
    ''' Several aliases collapse onto one number. CVM and CVM_ENCRYPTED both equal 5 and cannot be
    ''' told apart once stored. PIN maps to OFFLINEPIN (2) and PIN_ENCRYPTED to ONLINEPIN (1).
    ''' </summary>
    Public Enum PRTRANSINFO_CUSTOMERVERIFICATION
        PRTRANSINFO_CV_NONE = 0
        PRTRANSINFO_CV_ONLINEPIN = 1
        PRTRANSINFO_CV_OFFLINEPIN = 2
        PRTRANSINFO_CV_SIGNATURE = 3
        PRTRANSINFO_CV_PINANDSIGNATURE = 4
        PRTRANSINFO_CV_CARDHOLDERDEVICE = 5
        PRTRANSINFO_CV_NOVERIFICATION = 6
        ' Aliases of 028
        PRTRANSINFO_CUSTVERIFICATION_PIN = PRTRANSINFO_CV_OFFLINEPIN
        PRTRANSINFO_CUSTVERIFICATION_PIN_ENCRYPTED = PRTRANSINFO_CV_ONLINEPIN
        PRTRANSINFO_CUSTVERIFICATION_CVM = PRTRANSINFO_CV_CARDHOLDERDEVICE
        PRTRANSINFO_CUSTVERIFICATION_CVM_ENCRYPTED = PRTRANSINFO_CV_CARDHOLDERDEVICE
        PRTRANSINFO_CUSTVERIFICATION_NOVERIFICATION = PRTRANSINFO_CV_NOVERIFICATION
        PRTRANSINFO_CUSTVERIFICATION_SIG = PRTRANSINFO_CV_SIGNATURE
    End Enum

    ''' <summary>
    ''' NORESULT is 0, but the backing field starts at NOTCHECKED (3), both from its initializer and
    ''' from InitFields. A caller testing for 0 on a fresh object therefore gets False.
    ''' </summary>
    Public Enum PRTRANSINFO_CV2RESPCODE
        PRTRANSINFO_CV2RESP_NORESULT = 0
        PRTRANSINFO_CV2RESP_MATCHED = 1
        PRTRANSINFO_CV2RESP_NOTMATCHED = 2
        PRTRANSINFO_CV2RESP_NOTCHECKED = 3
    End Enum

    ''' <summary>
    ''' Like the CV2 codes, the field for this enum starts at NOTCHECKED (3) and not at the zero
    ''' value NORESULT. PARTIALMATCH (4) exists only here and has no CV2 counterpart.
    ''' </summary>
    Public Enum PRTRANSINFO_AVSRESPCODE
        PRTRANSINFO_AVSRESP_NORESULT = 0
        PRTRANSINFO_AVSRESP_MATCHED = 1
        PRTRANSINFO_AVSRESP_NOTMATCHED = 2
        PRTRANSINFO_AVSRESP_NOTCHECKED = 3
        PRTRANSINFO_AVSRESP_PARTIALMATCH = 4
    End Enum

    ''' <summary>
    ''' NOTAVAILABLE (0) is the starting value and the value InitFields restores. REJECTEDBYCUSTOMER
    ''' is 1.
    ''' </summary>
    Public Enum PRTRANSINFO_DCCSTATUS
        PRTRANSINFO_DCC_NOTAVAILABLE = 0
        PRTRANSINFO_DCC_REJECTEDBYCUSTOMER = 1
        PRTRANSINFO_DCC_ACCEPTEDBYCUSTOMER = 2
        ' Aliases of 028, which takes its DCC amounts for this status (PayRouterProcessor.ReceiptInfo)
        PRTRANSINFO_DCCSTATUS_NOTPROCESSED = PRTRANSINFO_DCC_ACCEPTEDBYCUSTOMER
    End Enum

    ''' <summary>
    ''' UNKNOWN is 0 and is the initial value, so national or international has to be set
    ''' explicitly.
    ''' </summary>
    Public Enum PRTRANSINFO_INTERNATIONALCARD
        PRTRANSINFO_IC_UNKNOWN = 0
        PRTRANSINFO_IC_NATIONAL = 1
        PRTRANSINFO_IC_INTERNATIONAL = 2
    End Enum

    ''' <summary>
    ''' PE_NONE is a second name for PIN_NONE (0). METHOD1 to METHOD4 are plain 1 to 4, and OTHER
    ''' (5) is the highest value.
    ''' </summary>
    Public Enum PRTRANSINFO_PINENCRYPTIONMETHOD
        PRTRANSINFO_PIN_NONE = 0
        PRTRANSINFO_PIN_METHOD1 = 1
        PRTRANSINFO_PIN_METHOD2 = 2
        PRTRANSINFO_PIN_METHOD3 = 3
        PRTRANSINFO_PIN_METHOD4 = 4
        PRTRANSINFO_PIN_OTHER = 5
        PRTRANSINFO_PE_NONE = PRTRANSINFO_PIN_NONE
    End Enum

    ''' <summary>
    ''' CREDITDEBIT is 0 and is the starting class. PETROL and LOYALTY have to be set explicitly.
    ''' </summary>
    Public Enum PRTRANSINFO_CARDCLASS
        PRTRANSINFO_CC_CREDITDEBIT = 0
        PRTRANSINFO_CC_PETROL = 1
        PRTRANSINFO_CC_LOYALTY = 2
    End Enum

    Public Enum PRTRANSINFO_MCVISASECURITY
        PRTRANSINFO_SEC_NOSECURITY = 0
        PRTRANSINFO_SEC_SSL = 1
        PRTRANSINFO_SEC_VBV = 2
        PRTRANSINFO_SEC_MCSECURECODE = 3
        PRTRANSINFO_SEC_SSLVBV = 4
        PRTRANSINFO_SEC_SSLMCSECURECODE = 5
        PRTRANSINFO_SEC_SECURITYEXEMPTED = 6
    End Enum

    ''' <summary>
    ''' NORESULT (0) is the starting value, and InitFields restores it.
    ''' </summary>
    Public Enum PRTRANSINFO_MCVISASECURITYRESULT
        PRTRANSINFO_SECRES_NORESULT = 0
        PRTRANSINFO_SECRES_AUTHSUCCESSFUL = 1
        PRTRANSINFO_SECRES_AUTHATTEMPTED = 2
        PRTRANSINFO_SECRES_UNABLETOVERIFY = 3
    End Enum
    ''' <summary>
    ''' NOTSUPPORTED (0) is the starting value. The member names are spelled INELIGABLE, and callers
    ''' must use that spelling as it stands.
    ''' </summary>
    Public Enum PRTRANSINFO_TFSSTATUS
        PRTRANSINFO_TFS_NOTSUPPORTED = 0
        PRTRANSINFO_TFS_INELIGABLEAMOUNT = 1
        PRTRANSINFO_TFS_INELIGABLECOUNTRY = 2
        PRTRANSINFO_TFS_INELIGABLEBIN = 3
        PRTRANSINFO_TFS_REJECTEDBYOPERATOR = 4
        PRTRANSINFO_TFS_ACCEPTEDBYOPERATOR = 5
    End Enum
    ''' <summary>
    ''' NOT_SPECIFIED (0) is the starting value for CardOnFileTransactionInitiatedBy. InitFields
    ''' does not reset it.
    ''' </summary>
    Public Enum CARD_ON_FILE_TRANS_INITIATED_BY
        NOT_SPECIFIED = 0
        MERCHANT_INITIATED = 1
        CUSTOMER_INITIATED = 2
    End Enum
    ''' <summary>
    ''' These members share the PRTRANSINFO_TFS_ prefix with PRTRANSINFO_TFSSTATUS but belong to a
    ''' separate enum. A value of one type is not the other even where the numbers match, for
    ''' example both have a member equal to 0.
    ''' </summary>
    Public Enum PRTRANSINFO_RECURRINGPAYMENT
        PRTRANSINFO_TFS_NOTRECURRING = 0
        PRTRANSINFO_TFS_FIRSTPAYMENTFUTUREADHOC = 1
        PRTRANSINFO_TFS_FIRSTPAYMENTFUTURERECURRING = 2
        PRTRANSINFO_TFS_RECURRINGPAYMENT = 3
        PRTRANSINFO_TFS_ADHOCPAYMENT = 4
    End Enum
    ''' <summary>
    ''' Field initializers run on construction, so a new object starts with DE_NONE (4). InitFields
    ''' instead sets DE_SWIPED (1), which means a fresh object and a reset object differ in this one
    ''' field.
    ''' </summary>
    Private m_lDataEntry As PRTRANSINFO_DATAENTRY = PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_NONE
    ''' <summary>
    ''' Starting at MAILORDER (0) means a transaction whose mode is never set is treated as mail
    ''' order, not as customer present.
    ''' </summary>
    Private m_lTransMode As PRTRANSINFO_TRANSMODE = PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_MAILORDER
    Private m_lForceOnline As PRTRANSINFO_FORCEONLINE = PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_PRDECIDE
    ''' <summary>
    ''' Card data strings start as "" rather than Nothing, so the getters return an empty string
    ''' until a caller stores something else.
    ''' </summary>
    Private m_strPAN As String = ""
    Private m_strTrack2 As String = ""
    Private m_strExpiryDate As String = ""
    Private m_strStartDate As String = ""
    Private m_strIssueNo As String = ""
    ''' <summary>
    ''' The transaction type starts at NONE (0). That value also equals the UNKNOWN alias.
    ''' </summary>
    Private m_lTransactionType As PRTRANSINFO_TRANSTYPES = PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_NONE
    Private m_strSaleAmount As String = ""
    Private m_strCashAmount As String = ""
    ''' <summary>
    ''' The response code starts at RC_NONE (0), which lets a reader tell "no response stored yet"
    ''' apart from AUTHORISED (1).
    ''' </summary>
    Private m_lResponseCode As PRTRANSINFO_RESPONSECODE = PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_NONE
    Private m_strAuthCode As String = ""
    Private m_strMessage As String = ""
    ''' <summary>
    ''' The transaction reference number starts at 0. It is an Integer, unlike most identifiers in
    ''' this class, which are strings.
    ''' </summary>
    Private m_lTransRefNo As Integer = 0
    Private m_strRefTelNo As String = ""
    Private m_lAuthSource As PRTRANSINFO_AUTHSOURCE = PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_NONE
    Private m_strTerminalID As String = ""
    Private m_strMerchantNo As String = ""
    Private m_strScheme As String = ""
    Private m_strISOCode As String = ""
    Private m_strCVV As String = ""
    Private m_strPostalCode As String = ""
    Private m_strAddressDigits As String = ""
    Private m_strGratuityAmount As String = ""
    Private m_strDccCurrCode As String = ""
    Private m_strDccAmount As String = ""
    Private m_strExchangeRate As String = ""
    Private m_strUserRef1 As String = ""
    Private m_strUserRef2 As String = ""
    Private m_lCV2Status As PRTRANSINFO_CV2STATUS = PRTRANSINFO_CV2STATUS.PRTRANSINFO_CV2STATUS_NOTREQUIRED
    ''' <summary>
    ''' The receipt and print flags from here to m_bMCPrintAuthSource all start False. InitFields
    ''' sets them False again.
    ''' </summary>
    Private m_bPrintMerchantReceipt As Boolean = False
    Private m_bPrintCustomerReceipt As Boolean = False
    Private m_bCCRJustify As Boolean = False
    ''' <summary>
    ''' A Short, so the stored count is limited to the Short range. Nothing here checks that it is
    ''' positive.
    ''' </summary>
    Private m_iCCPANChars As Short = 0
    Private m_bCCPrintExpDate As Boolean = False
    Private m_bCCPrintStartDate As Boolean = False
    Private m_bCCPrintIssueNo As Boolean = False
    Private m_bCCPrintSignatureLine As Boolean = False
    Private m_bCCPrintGratuityLine As Boolean = False
    Private m_bCCPrintCustomerName As Boolean = False
    Private m_bCCPrintAuthSource As Boolean = False
    Private m_bMCRJustify As Boolean = False
    Private m_iMCPANChars As Short = 0
    Private m_bMCPrintExpDate As Boolean = False
    Private m_bMCPrintStartDate As Boolean = False
    Private m_bMCPrintIssueNo As Boolean = False
    Private m_bMCPrintSignatureLine As Boolean = False
    Private m_bMCPrintGratuityLine As Boolean = False
    Private m_bMCPrintCustomerName As Boolean = False
    Private m_bMCPrintAuthSource As Boolean = False
    ''' <summary>
    ''' These two start at NOTCHECKED (3), not at the enum's zero value.
    ''' </summary>
    Private m_lCV2RespCode As PRTRANSINFO_CV2RESPCODE = PRTRANSINFO_CV2RESPCODE.PRTRANSINFO_CV2RESP_NOTCHECKED
    Private m_lAVSRespCode As PRTRANSINFO_AVSRESPCODE = PRTRANSINFO_AVSRESPCODE.PRTRANSINFO_AVSRESP_NOTCHECKED
    Private m_strCV2AVSRespMsg As String = ""
    Private m_strUserRef3 As String = ""
    Private m_strUserRef4 As String = ""
    Private m_strCardHolderName As String = ""
    Private m_lCustomerVerification As PRTRANSINFO_CUSTOMERVERIFICATION = PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_NONE
    Private m_bExternalEmvTransaction As Boolean = False
    Private m_strEmvApplicationIdentifier As String = ""
    Private m_strEmvApplicationLabel As String = ""
    Private m_strEmvPreferredApplicationLabel As String = ""
    Private m_strEmvTransCryptogram As String = ""
    Private m_strEmvTvr As String = ""
    Private m_strEmvResponseCode As String = ""
    Private m_strEmvCryptogramAmount As String = ""
    Private m_strEmvCryptogramTransType As String = ""
    Private m_strEmvTerminalTransDate As String = ""
    Private m_strEmvAip As String = ""
    Private m_strEmvAtc As String = ""
    Private m_strEmvUnpredictableNumber As String = ""
    Private m_strEmvIad As String = ""
    Private m_strEmvAuc As String = ""
    Private m_strEmvCid As String = ""
    Private m_strEmvCvmr As String = ""
    Private m_strEmvAppVersion As String = ""
    Private m_strEmvTsi As String = ""
    Private m_strEmvTerminalType As String = ""
    Private m_strEmvTerminalCapabilities As String = ""
    Private m_strEmvIacDenial As String = ""
    Private m_strEmvIacOnline As String = ""
    Private m_strEmvIacDefault As String = ""
    Private m_strEmvDfName As String = ""
    Private m_strEmvPanSequenceNo As String = ""
    ''' <summary>
    ''' The DCC status starts NOTAVAILABLE (0). Nothing ties it to the DCC amount, rate or currency
    ''' strings above it.
    ''' </summary>
    Private m_lDccStatus As PRTRANSINFO_DCCSTATUS = PRTRANSINFO_DCCSTATUS.PRTRANSINFO_DCC_NOTAVAILABLE
    ''' <summary>
    ''' The Integer message number is a separate field from m_strApacs30MessageNumber below. Setting
    ''' one leaves the other unchanged.
    ''' </summary>
    Private m_lApacs30MessageNumber As Integer = 0
    Private m_strTransactionDate As String = ""
    Private m_strTransactionTime As String = ""
    Private m_lCurrencyExponent As Integer = 0
    Private m_lDccCurrencyExponent As Integer = 0
    Private m_bTransactionCancelled As Boolean = False
    Private m_lOdometerReading As Integer = 0
    Private m_strRegistrationNo As String = ""
    Private m_strCardIdentityText As String = ""
    Private m_strProductRestriction As String = ""
    Private m_strPIN As String = ""
    Private m_lInternationalCard As PRTRANSINFO_INTERNATIONALCARD = PRTRANSINFO_INTERNATIONALCARD.PRTRANSINFO_IC_UNKNOWN
    Private m_lPinEncryptionMethod As PRTRANSINFO_PINENCRYPTIONMETHOD = PRTRANSINFO_PINENCRYPTIONMETHOD.PRTRANSINFO_PIN_NONE
    ''' <summary>
    ''' PIN validation starts at BYZENVITO (0).
    ''' </summary>
    Private m_lPinValidation As PRTRANSINFO_PINVALIDATION = PRTRANSINFO_PINVALIDATION.PRTRANSINFO_PV_BYZENVITO
    Private m_bUnattendedDevice As Boolean = False
    Private m_strPetrolProductInfo As String = ""
    Private m_lCardClass As PRTRANSINFO_CARDCLASS = PRTRANSINFO_CARDCLASS.PRTRANSINFO_CC_CREDITDEBIT
    Private m_strEmvIssuerAuthData As String = ""
    Private m_strEmvIssuerScriptData As String = ""
    Private m_strClientSequenceNumber As String = ""
    Private m_strEmvRespAdditionalData As String = ""
    Private m_strReceiptCryptogram As String = ""
    Private m_strDccTrailor As String = ""
    Private m_strCardHolderAuthentication As String = ""
    Private m_lSecurityAttempted As PRTRANSINFO_MCVISASECURITY = PRTRANSINFO_MCVISASECURITY.PRTRANSINFO_SEC_NOSECURITY
    Private m_lSecurityResult As PRTRANSINFO_MCVISASECURITYRESULT = PRTRANSINFO_MCVISASECURITYRESULT.PRTRANSINFO_SECRES_NORESULT
    Private m_strAuthenticationTransId As String = ""
    Private m_strECommerceIndicator As String = ""
    ''' <summary>
    ''' m_lTfsStatus is the last field InitFields resets. Any new field that has to be cleared
    ''' between transactions needs an assignment added there as well.
    ''' </summary>
    Private m_lTfsStatus As PRTRANSINFO_TFSSTATUS = PRTRANSINFO_TFSSTATUS.PRTRANSINFO_TFS_NOTSUPPORTED
    ''' <summary>
    ''' From this field down, InitFields assigns nothing. These values survive a reset and keep
    ''' whatever the previous transaction stored until a caller overwrites them.
    ''' </summary>
    Private m_strApacs30MessageNumber As String = ""
    Private m_lHoursEngineRun As Integer = 0
    Private m_strEmvIssuerKeyIndex As String = ""
    Private m_strPanHash As String = ""
    Private m_strToken As String = ""
    Private m_strBankNetReference As String = ""
    Private m_strAvailableOfflineSpend As String = ""
    Private m_strEmvFormFactor As String = ""
    Private m_strEmvCustomerExclusiveData As String = ""
    Private m_strEmvTransactionInfo As String = ""
    ''' <summary>
    ''' These two print flags start True, unlike every other print flag here, and InitFields leaves
    ''' them alone, so a reset object still has them True unless they were changed.
    ''' </summary>
    Private m_bMCPrintCvm As Boolean = True
    Private m_bCCPrintCvm As Boolean = True
    Private m_strHardwareInfo As String = ""
    Private m_strFuelValidationResults As String = ""
    Private m_strExtraDccInfo As String = ""
    Private m_strRandomData2 As String = ""
    Private m_strTlvData As String = ""
    Private m_strSupplementaryId As String = ""
    Private m_strExtraFuelInfo As String = ""
    Private m_strEmvIssuerScriptResult As String = ""
    Private m_strCountryCode As String = ""
    Private m_strReceiptData As String = ""
    Private _merchantReferenceNumber As String = ""
    Private _instructionTrigger As String = ""
    Private _transactionFeatures As String = ""
    Private _vehicleCode As String = ""
    Private _driverCode As String = ""
    Private _batchNumber As Integer = 0
    Private _clientBatchNumber As Integer = 0
    Private _emvVisaTTQ As String = ""
    Private _allowedfuelProducts As String = ""
    Private _digitalWallet As String = ""
    ''' <summary>
    ''' Recurring payment starts at NOTRECURRING (0), and InitFields does not touch it.
    ''' </summary>
    Private _recurringPayment As PRTRANSINFO_RECURRINGPAYMENT = PRTRANSINFO_RECURRINGPAYMENT.PRTRANSINFO_TFS_NOTRECURRING
    Private _transactionUniqueId As String = ""
    Private _trackingToken As String = ""
    Private _hostDateAndTime As String = ""
    Private _dccMargin As String = ""
    ''' <summary>
    ''' Stored as Integer, so any number is accepted, including ones with no name in
    ''' PRTRANSINFO_RESPONSE_REASON.
    ''' </summary>
    Private _responseReason As Integer = 0
    Private _3DSProtocol As String = ""
    Private _3DSTransactionId As String = ""
    Private _scaExemptionIndicator As String = ""
    Private m_strRateSource As String = ""
    ''' <summary>
    ''' This field and the three after it have no initializer. The Integers start at 0, and the
    ''' String fields start as Nothing, not "".
    ''' </summary>
    Private m_lDCCDisplayOptions As Integer
    ''' <summary>
    ''' Because this field starts as Nothing, strMarkupTrailerText returns Nothing until set.
    ''' Callers that concatenate or measure it should not assume an empty string.
    ''' </summary>
    Private m_strMarkupTrailerText As String
    Private m_lExchangeRateDisplayDecimals As Integer
    ''' <summary>
    ''' Starts as Nothing, the same as m_strMarkupTrailerText, and the getter returns it unchanged.
    ''' </summary>
    Private m_strForeignSourceTimeStamp As String
    Private m_strDCCExtraData As String = ""
    Private m_strTransPRN As String = ""
    Private m_strTerminalInstructionType As String = ""
    Private m_strTerminalInstructionDetails As String = ""
    Private _cardOnFileTransactionInitiatedBy As CARD_ON_FILE_TRANS_INITIATED_BY = CARD_ON_FILE_TRANS_INITIATED_BY.NOT_SPECIFIED
    Private _opinBlock As String = ""
    Private _donationAmount As String = ""
    Private _charityName As String = ""
    Private _tokenCryptogram As String = ""
    Private _fuelClientReference As String = ""
    Private m_bFuelBunkerCard As Boolean = False
    Private _additionalInfo As String = ""
    Private _deliveryNote As Boolean = False
    Private _unEncryptedId As String = ""
    Private _workOrder As String = ""

    ''' <summary>
    ''' COM clients can only create the class through a public parameterless constructor. In VB the
    ''' field initializers run right after the MyBase.New call, so every field has its starting
    ''' value before the constructor returns.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Puts fields m_lDataEntry through m_lTfsStatus back to their starting values so one instance
    ''' can carry a new transaction. It does not reset the fields declared after m_lTfsStatus, such
    ''' as strToken, strPanHash or the DCC display settings.
    ''' </summary>
    Public Sub InitFields()
        ' The Catch discards any exception, so InitFields gives the caller no sign of failure. If
        ' an assignment did throw, the fields before it would be reset and those after it would
        ' keep their old values.
        Try
            ' Swiped (1) here, while the field initializer uses NONE (4). After InitFields,
            ' lDataEntry reports swiped until a caller sets it.
            Me.m_lDataEntry = PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED
            Me.m_lTransMode = PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_MAILORDER
            Me.m_lForceOnline = PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_PRDECIDE
            Me.m_strPAN = ""
            Me.m_strTrack2 = ""
            Me.m_strExpiryDate = ""
            Me.m_strStartDate = ""
            Me.m_strIssueNo = ""
            Me.m_lTransactionType = PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_NONE
            Me.m_strSaleAmount = ""
            Me.m_strCashAmount = ""
            Me.m_lResponseCode = PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_NONE
            Me.m_strAuthCode = ""
            Me.m_strMessage = ""
            Me.m_lTransRefNo = 0
            Me.m_strRefTelNo = ""
            Me.m_lAuthSource = PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_NONE
            Me.m_strTerminalID = ""
            Me.m_strMerchantNo = ""
            Me.m_strScheme = ""
            Me.m_strISOCode = ""
            Me.m_strCVV = ""
            Me.m_strPostalCode = ""
            Me.m_strAddressDigits = ""
            Me.m_strGratuityAmount = ""
            Me.m_strDccCurrCode = ""
            Me.m_strDccAmount = ""
            Me.m_strExchangeRate = ""
            Me.m_strUserRef1 = ""
            Me.m_strUserRef2 = ""
            Me.m_lCV2Status = PRTRANSINFO_CV2STATUS.PRTRANSINFO_CV2STATUS_NOTREQUIRED
            Me.m_bPrintMerchantReceipt = False
            Me.m_bPrintCustomerReceipt = False
            Me.m_bCCRJustify = False
            Me.m_iCCPANChars = 0
            Me.m_bCCPrintExpDate = False
            Me.m_bCCPrintStartDate = False
            Me.m_bCCPrintIssueNo = False
            Me.m_bCCPrintSignatureLine = False
            Me.m_bCCPrintGratuityLine = False
            Me.m_bCCPrintCustomerName = False
            Me.m_bCCPrintAuthSource = False
            Me.m_bMCRJustify = False
            Me.m_iMCPANChars = 0
            Me.m_bMCPrintExpDate = False
            Me.m_bMCPrintStartDate = False
            Me.m_bMCPrintIssueNo = False
            Me.m_bMCPrintSignatureLine = False
            Me.m_bMCPrintGratuityLine = False
            Me.m_bMCPrintCustomerName = False
            Me.m_bMCPrintAuthSource = False
            Me.m_lCV2RespCode = PRTRANSINFO_CV2RESPCODE.PRTRANSINFO_CV2RESP_NOTCHECKED
            Me.m_lAVSRespCode = PRTRANSINFO_AVSRESPCODE.PRTRANSINFO_AVSRESP_NOTCHECKED
            Me.m_strCV2AVSRespMsg = ""
            Me.m_strUserRef3 = ""
            Me.m_strUserRef4 = ""
            Me.m_strCardHolderName = ""
            Me.m_lCustomerVerification = PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_NONE
            Me.m_bExternalEmvTransaction = False
            Me.m_strEmvApplicationIdentifier = ""
            Me.m_strEmvApplicationLabel = ""
            Me.m_strEmvPreferredApplicationLabel = ""
            Me.m_strEmvTransCryptogram = ""
            Me.m_strEmvTvr = ""
            Me.m_strEmvResponseCode = ""
            Me.m_strEmvCryptogramAmount = ""
            Me.m_strEmvCryptogramTransType = ""
            Me.m_strEmvTerminalTransDate = ""
            Me.m_strEmvAip = ""
            Me.m_strEmvAtc = ""
            Me.m_strEmvUnpredictableNumber = ""
            Me.m_strEmvIad = ""
            Me.m_strEmvAuc = ""
            Me.m_strEmvCid = ""
            Me.m_strEmvCvmr = ""
            Me.m_strEmvAppVersion = ""
            Me.m_strEmvTsi = ""
            Me.m_strEmvTerminalType = ""
            Me.m_strEmvTerminalCapabilities = ""
            Me.m_strEmvIacDenial = ""
            Me.m_strEmvIacOnline = ""
            Me.m_strEmvIacDefault = ""
            Me.m_strEmvDfName = ""
            Me.m_strEmvPanSequenceNo = ""
            Me.m_lDccStatus = PRTRANSINFO_DCCSTATUS.PRTRANSINFO_DCC_NOTAVAILABLE
            Me.m_lApacs30MessageNumber = 0
            Me.m_strTransactionDate = ""
            Me.m_strTransactionTime = ""
            Me.m_lCurrencyExponent = 0
            Me.m_lDccCurrencyExponent = 0
            Me.m_bTransactionCancelled = False
            Me.m_lOdometerReading = 0
            Me.m_strRegistrationNo = ""
            Me.m_strCardIdentityText = ""
            Me.m_strProductRestriction = ""
            Me.m_strPIN = ""
            Me.m_lInternationalCard = PRTRANSINFO_INTERNATIONALCARD.PRTRANSINFO_IC_UNKNOWN
            Me.m_lPinEncryptionMethod = PRTRANSINFO_PINENCRYPTIONMETHOD.PRTRANSINFO_PIN_NONE
            Me.m_lPinValidation = PRTRANSINFO_PINVALIDATION.PRTRANSINFO_PV_BYZENVITO
            Me.m_bUnattendedDevice = False
            Me.m_strPetrolProductInfo = ""
            Me.m_lCardClass = PRTRANSINFO_CARDCLASS.PRTRANSINFO_CC_CREDITDEBIT
            Me.m_strEmvIssuerAuthData = ""
            Me.m_strEmvIssuerScriptData = ""
            Me.m_strClientSequenceNumber = ""
            Me.m_strEmvRespAdditionalData = ""
            Me.m_strReceiptCryptogram = ""
            Me.m_strDccTrailor = ""
            Me.m_strCardHolderAuthentication = ""
            Me.m_lSecurityAttempted = PRTRANSINFO_MCVISASECURITY.PRTRANSINFO_SEC_NOSECURITY
            Me.m_lSecurityResult = PRTRANSINFO_MCVISASECURITYRESULT.PRTRANSINFO_SECRES_NORESULT
            Me.m_strAuthenticationTransId = ""
            Me.m_strECommerceIndicator = ""
            Me.m_lTfsStatus = PRTRANSINFO_TFSSTATUS.PRTRANSINFO_TFS_NOTSUPPORTED

        Catch ex As System.Exception
        End Try

    End Sub

    ''' <summary>
    ''' Like most older properties here, the getter returns its value by assigning to the property
    ''' name, which VB treats the same as Return. The setter stores any value, including numbers
    ''' with no name in the enum, because VB does not restrict an enum variable to its members.
    ''' </summary>
    Public Property lDataEntry() As PRTRANSINFO_DATAENTRY
        Get
            lDataEntry = m_lDataEntry
        End Get
        Set(ByVal Value As PRTRANSINFO_DATAENTRY)
            m_lDataEntry = Value
        End Set
    End Property

    ''' <summary>
    ''' The property name differs from its field m_lTransMode. Searches for the field name will not
    ''' find the public property.
    ''' </summary>
    Public Property lTransactionMode() As PRTRANSINFO_TRANSMODE
        Get
            lTransactionMode = m_lTransMode
        End Get
        Set(ByVal Value As PRTRANSINFO_TRANSMODE)
            m_lTransMode = Value
        End Set
    End Property

    ''' <summary>
    ''' The value is stored as given. Nothing in this class acts on it.
    ''' </summary>
    Public Property lForceOnline() As PRTRANSINFO_FORCEONLINE
        Get
            lForceOnline = m_lForceOnline
        End Get
        Set(ByVal Value As PRTRANSINFO_FORCEONLINE)
            m_lForceOnline = Value
        End Set
    End Property

    ''' <summary>
    ''' The PAN is stored unchanged, with no trimming, length check or masking. It is not derived
    ''' from or kept in step with strTrack2Data, and strPanHash is not computed from it here.
    ''' </summary>
    Public Property strPan() As String
        Get
            strPan = m_strPAN
        End Get
        Set(ByVal Value As String)
            m_strPAN = Value
        End Set
    End Property

    ''' <summary>
    ''' Track 2 data is held as an independent string. Setting it does not fill strPan,
    ''' strExpiryDate or any other field.
    ''' </summary>
    Public Property strTrack2Data() As String
        Get
            strTrack2Data = m_strTrack2
        End Get
        Set(ByVal Value As String)
            m_strTrack2 = Value
        End Set
    End Property

    Public Property strExpiryDate() As String
        Get
            strExpiryDate = m_strExpiryDate
        End Get
        Set(ByVal Value As String)
            m_strExpiryDate = Value
        End Set
    End Property

    Public Property strStartDate() As String
        Get
            strStartDate = m_strStartDate
        End Get
        Set(ByVal Value As String)
            m_strStartDate = Value
        End Set
    End Property

    Public Property strIssueNo() As String
        Get
            strIssueNo = m_strIssueNo
        End Get
        Set(ByVal Value As String)
            m_strIssueNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Because of the aliases, reading this back gives only the number. For example, setting
    ''' PR_TT_PREAUTH returns a value equal to PRTRANSINFO_TT_PREAUTHSALE (4).
    ''' </summary>
    Public Property lTransactionType() As PRTRANSINFO_TRANSTYPES
        Get
            lTransactionType = m_lTransactionType
        End Get
        Set(ByVal Value As PRTRANSINFO_TRANSTYPES)
            m_lTransactionType = Value
        End Set
    End Property

    ''' <summary>
    ''' Amounts are stored as strings and not parsed, so both "12.50" and "1250" are accepted as
    ''' given. The format, and any scaling by lCurrencyExponent, is left to the code that reads the
    ''' value.
    ''' </summary>
    Public Property strSaleAmount() As String
        Get
            strSaleAmount = m_strSaleAmount
        End Get
        Set(ByVal Value As String)
            m_strSaleAmount = Value
        End Set
    End Property

    ''' <summary>
    ''' The cash amount is independent of strSaleAmount. This class neither adds the two nor checks
    ''' one against the other.
    ''' </summary>
    Public Property strCashAmount() As String
        Get
            strCashAmount = m_strCashAmount
        End Get
        Set(ByVal Value As String)
            m_strCashAmount = Value
        End Set
    End Property

    ''' <summary>
    ''' Any PRTRANSINFO_RESPONSECODE value is stored as given. Setting
    ''' PRTRANSINFO_RESPONSECODE_CONFIRMED stores 1, the same as an authorisation.
    ''' </summary>
    Public Property lResponseCode() As PRTRANSINFO_RESPONSECODE
        Get
            lResponseCode = m_lResponseCode
        End Get
        Set(ByVal Value As PRTRANSINFO_RESPONSECODE)
            m_lResponseCode = Value
        End Set
    End Property

    Public Property strAuthCode() As String
        Get
            strAuthCode = m_strAuthCode
        End Get
        Set(ByVal Value As String)
            m_strAuthCode = Value
        End Set
    End Property

    Public Property strMessage() As String
        Get
            strMessage = m_strMessage
        End Get
        Set(ByVal Value As String)
            m_strMessage = Value
        End Set
    End Property

    Public Property strRefTelNo() As String
        Get
            strRefTelNo = m_strRefTelNo
        End Get
        Set(ByVal Value As String)
            m_strRefTelNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as Integer, and both negative numbers and 0 are accepted. InitFields puts it back to
    ''' 0.
    ''' </summary>
    Public Property lTransRefNo() As Integer
        Get
            lTransRefNo = m_lTransRefNo
        End Get
        Set(ByVal Value As Integer)
            m_lTransRefNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Reading back PRTRANSINFO_AUTHSOURCE_FALLBACK gives 5, the same as
    ''' PRTRANSINFO_AS_STANDINDEVGEN.
    ''' </summary>
    Public Property lAuthSource() As PRTRANSINFO_AUTHSOURCE
        Get
            lAuthSource = m_lAuthSource
        End Get
        Set(ByVal Value As PRTRANSINFO_AUTHSOURCE)
            m_lAuthSource = Value
        End Set
    End Property

    Public Property strTerminalID() As String
        Get
            strTerminalID = m_strTerminalID
        End Get
        Set(ByVal Value As String)
            m_strTerminalID = Value
        End Set
    End Property

    Public Property strMerchantNo() As String
        Get
            strMerchantNo = m_strMerchantNo
        End Get
        Set(ByVal Value As String)
            m_strMerchantNo = Value
        End Set
    End Property

    Public Property strScheme() As String
        Get
            strScheme = m_strScheme
        End Get
        Set(ByVal Value As String)
            m_strScheme = Value
        End Set
    End Property

    Public Property strISOCode() As String
        Get
            strISOCode = m_strISOCode
        End Get
        Set(ByVal Value As String)
            m_strISOCode = Value
        End Set
    End Property

    Public Property strCVV() As String
        Get
            strCVV = m_strCVV
        End Get
        Set(ByVal Value As String)
            m_strCVV = Value
        End Set
    End Property

    Public Property strPostalCode() As String
        Get
            strPostalCode = m_strPostalCode
        End Get
        Set(ByVal Value As String)
            m_strPostalCode = Value
        End Set
    End Property

    Public Property strAddressDigits() As String
        Get
            strAddressDigits = m_strAddressDigits
        End Get
        Set(ByVal Value As String)
            m_strAddressDigits = Value
        End Set
    End Property

    ''' <summary>
    ''' The property name strGratuity differs from its field m_strGratuityAmount. The value is a
    ''' string that is not parsed, like the other amounts.
    ''' </summary>
    Public Property strGratuity() As String
        Get
            strGratuity = m_strGratuityAmount
        End Get
        Set(ByVal Value As String)
            m_strGratuityAmount = Value
        End Set
    End Property

    ''' <summary>
    ''' The DCC currency, amount and rate fields are separate strings. This class does not compute
    ''' the DCC amount from strSaleAmount and strExchangeRate, so callers must keep the three
    ''' consistent themselves.
    ''' </summary>
    Public Property strDccCurrCode() As String
        Get
            strDccCurrCode = m_strDccCurrCode
        End Get
        Set(ByVal Value As String)
            m_strDccCurrCode = Value
        End Set
    End Property

    Public Property strDccAmount() As String
        Get
            strDccAmount = m_strDccAmount
        End Get
        Set(ByVal Value As String)
            m_strDccAmount = Value
        End Set
    End Property

    Public Property strExchangeRate() As String
        Get
            strExchangeRate = m_strExchangeRate
        End Get
        Set(ByVal Value As String)
            m_strExchangeRate = Value
        End Set
    End Property

    Public Property strUserRef1() As String
        Get
            strUserRef1 = m_strUserRef1
        End Get
        Set(ByVal Value As String)
            m_strUserRef1 = Value
        End Set
    End Property

    Public Property strUserRef2() As String
        Get
            strUserRef2 = m_strUserRef2
        End Get
        Set(ByVal Value As String)
            m_strUserRef2 = Value
        End Set
    End Property

    ''' <summary>
    ''' Any PRTRANSINFO_CV2STATUS value is stored without regard to whether strCVV is empty.
    ''' </summary>
    Public Property lCV2Status() As PRTRANSINFO_CV2STATUS
        Get
            lCV2Status = m_lCV2Status
        End Get
        Set(ByVal Value As PRTRANSINFO_CV2STATUS)
            m_lCV2Status = Value
        End Set
    End Property

    ''' <summary>
    ''' This begins the first of two parallel groups of receipt settings, marked CC and MC. Each
    ''' flag in one group has a twin in the other, and setting one does not change its twin.
    ''' </summary>
    Public Property bCCRJustify() As Boolean
        Get
            bCCRJustify = m_bCCRJustify
        End Get
        Set(ByVal Value As Boolean)
            m_bCCRJustify = Value
        End Set
    End Property

    ''' <summary>
    ''' Any Short value is stored, including zero or negatives. Nothing here limits it to the length
    ''' of strPan.
    ''' </summary>
    Public Property iCCPANChars() As Short
        Get
            iCCPANChars = m_iCCPANChars
        End Get
        Set(ByVal Value As Short)
            m_iCCPANChars = Value
        End Set
    End Property

    Public Property bCCPrintExpDate() As Boolean
        Get
            bCCPrintExpDate = m_bCCPrintExpDate
        End Get
        Set(ByVal Value As Boolean)
            m_bCCPrintExpDate = Value
        End Set
    End Property

    Public Property bCCPrintStartDate() As Boolean
        Get
            bCCPrintStartDate = m_bCCPrintStartDate
        End Get
        Set(ByVal Value As Boolean)
            m_bCCPrintStartDate = Value
        End Set
    End Property

    Public Property bCCPrintIssueNo() As Boolean
        Get
            bCCPrintIssueNo = m_bCCPrintIssueNo
        End Get
        Set(ByVal Value As Boolean)
            m_bCCPrintIssueNo = Value
        End Set
    End Property

    ''' <summary>
    ''' This is the counterpart of bCCRJustify in the other settings group, and it is stored
    ''' independently of it.
    ''' </summary>
    Public Property bMCRJustify() As Boolean
        Get
            bMCRJustify = m_bMCRJustify
        End Get
        Set(ByVal Value As Boolean)
            m_bMCRJustify = Value
        End Set
    End Property

    ''' <summary>
    ''' This is the counterpart of iCCPANChars. It has the same Short range and the same lack of
    ''' checks.
    ''' </summary>
    Public Property iMCPANChars() As Short
        Get
            iMCPANChars = m_iMCPANChars
        End Get
        Set(ByVal Value As Short)
            m_iMCPANChars = Value
        End Set
    End Property

    Public Property bMCPrintExpDate() As Boolean
        Get
            bMCPrintExpDate = m_bMCPrintExpDate
        End Get
        Set(ByVal Value As Boolean)
            m_bMCPrintExpDate = Value
        End Set
    End Property

    Public Property bMCPrintStartDate() As Boolean
        Get
            bMCPrintStartDate = m_bMCPrintStartDate
        End Get
        Set(ByVal Value As Boolean)
            m_bMCPrintStartDate = Value
        End Set
    End Property

    Public Property bMCPrintIssueNo() As Boolean
        Get
            bMCPrintIssueNo = m_bMCPrintIssueNo
        End Get
        Set(ByVal Value As Boolean)
            m_bMCPrintIssueNo = Value
        End Set
    End Property

    ''' <summary>
    ''' The property is named lCV2ResponseCode while its field is m_lCV2RespCode. The value starts
    ''' at NOTCHECKED (3).
    ''' </summary>
    Public Property lCV2ResponseCode() As PRTRANSINFO_CV2RESPCODE
        Get
            lCV2ResponseCode = m_lCV2RespCode
        End Get
        Set(ByVal Value As PRTRANSINFO_CV2RESPCODE)
            m_lCV2RespCode = Value
        End Set
    End Property

    ''' <summary>
    ''' The value starts at NOTCHECKED (3). PARTIALMATCH (4) is accepted here and has no equivalent
    ''' in the CV2 codes.
    ''' </summary>
    Public Property lAVSResponseCode() As PRTRANSINFO_AVSRESPCODE
        Get
            lAVSResponseCode = m_lAVSRespCode
        End Get
        Set(ByVal Value As PRTRANSINFO_AVSRESPCODE)
            m_lAVSRespCode = Value
        End Set
    End Property

    ''' <summary>
    ''' One message string covers both the CV2 and AVS results, because the class keeps no separate
    ''' message for each.
    ''' </summary>
    Public Property strCV2AVSRespMessage() As String
        Get
            strCV2AVSRespMessage = m_strCV2AVSRespMsg
        End Get
        Set(ByVal Value As String)
            m_strCV2AVSRespMsg = Value
        End Set
    End Property

    Public Property strUserRef3() As String
        Get
            strUserRef3 = m_strUserRef3
        End Get
        Set(ByVal Value As String)
            m_strUserRef3 = Value
        End Set
    End Property

    Public Property strUserRef4() As String
        Get
            strUserRef4 = m_strUserRef4
        End Get
        Set(ByVal Value As String)
            m_strUserRef4 = Value
        End Set
    End Property

    ''' <summary>
    ''' The EMV values from here on are opaque strings. The class does no hex or tag parsing, so
    ''' their content and encoding are whatever the caller supplies.
    ''' </summary>
    Public Property strEmvApplicationIdentifier() As String
        Get
            strEmvApplicationIdentifier = m_strEmvApplicationIdentifier
        End Get
        Set(ByVal Value As String)
            m_strEmvApplicationIdentifier = Value
        End Set
    End Property

    Public Property strEmvApplicationLabel() As String
        Get
            strEmvApplicationLabel = m_strEmvApplicationLabel
        End Get
        Set(ByVal Value As String)
            m_strEmvApplicationLabel = Value
        End Set
    End Property

    Public Property strEmvPreferredApplicationLabel() As String
        Get
            strEmvPreferredApplicationLabel = m_strEmvPreferredApplicationLabel
        End Get
        Set(ByVal Value As String)
            m_strEmvPreferredApplicationLabel = Value
        End Set
    End Property
    ''' <summary>
    ''' The cardholder name is stored as given. Whether it is printed depends on the caller's use of
    ''' bCCPrintCustomerName or bMCPrintCustomerName, not on this class.
    ''' </summary>
    Public Property strCardHolderName() As String
        Get
            strCardHolderName = m_strCardHolderName
        End Get

        Set(ByVal Value As String)
            m_strCardHolderName = Value
        End Set
    End Property

    Public Property strEmvTransCryptogram() As String
        Get
            strEmvTransCryptogram = m_strEmvTransCryptogram
        End Get
        Set(ByVal Value As String)
            m_strEmvTransCryptogram = Value
        End Set
    End Property

    Public Property bCCPrintSignatureLine() As Boolean
        Get
            bCCPrintSignatureLine = m_bCCPrintSignatureLine
        End Get
        Set(ByVal Value As Boolean)
            m_bCCPrintSignatureLine = Value
        End Set
    End Property

    Public Property bCCPrintGratuityLine() As Boolean
        Get
            bCCPrintGratuityLine = m_bCCPrintGratuityLine
        End Get
        Set(ByVal Value As Boolean)
            m_bCCPrintGratuityLine = Value
        End Set
    End Property

    Public Property bCCPrintCustomerName() As Boolean
        Get
            bCCPrintCustomerName = m_bCCPrintCustomerName
        End Get
        Set(ByVal Value As Boolean)
            m_bCCPrintCustomerName = Value
        End Set
    End Property

    Public Property bMCPrintSignatureLine() As Boolean
        Get
            bMCPrintSignatureLine = m_bMCPrintSignatureLine
        End Get
        Set(ByVal Value As Boolean)
            m_bMCPrintSignatureLine = Value
        End Set
    End Property

    Public Property bMCPrintGratuityLine() As Boolean
        Get
            bMCPrintGratuityLine = m_bMCPrintGratuityLine
        End Get
        Set(ByVal Value As Boolean)
            m_bMCPrintGratuityLine = Value
        End Set
    End Property

    Public Property bMCPrintCustomerName() As Boolean
        Get
            bMCPrintCustomerName = m_bMCPrintCustomerName
        End Get
        Set(ByVal Value As Boolean)
            m_bMCPrintCustomerName = Value
        End Set
    End Property

    ''' <summary>
    ''' The receipt flags only record a choice. No printing happens in this class.
    ''' </summary>
    Public Property bPrintMerchantReceipt() As Boolean
        Get
            bPrintMerchantReceipt = m_bPrintMerchantReceipt
        End Get
        Set(ByVal Value As Boolean)
            m_bPrintMerchantReceipt = Value
        End Set
    End Property

    Public Property bPrintCustomerReceipt() As Boolean
        Get
            bPrintCustomerReceipt = m_bPrintCustomerReceipt
        End Get
        Set(ByVal Value As Boolean)
            m_bPrintCustomerReceipt = Value
        End Set
    End Property

    ''' <summary>
    ''' Reading back an alias gives the base value. For example,
    ''' PRTRANSINFO_CUSTVERIFICATION_CVM_ENCRYPTED returns 5, the same as
    ''' PRTRANSINFO_CV_CARDHOLDERDEVICE.
    ''' </summary>
    Public Property lCustomerVerification() As PRTRANSINFO_CUSTOMERVERIFICATION
        Get
            lCustomerVerification = m_lCustomerVerification
        End Get
        Set(ByVal Value As PRTRANSINFO_CUSTOMERVERIFICATION)
            m_lCustomerVerification = Value
        End Set
    End Property

    Public Property strEmvTvr() As String
        Get
            strEmvTvr = m_strEmvTvr
        End Get
        Set(ByVal Value As String)
            m_strEmvTvr = Value
        End Set
    End Property

    Public Property strEmvResponseCode() As String
        Get
            strEmvResponseCode = m_strEmvResponseCode
        End Get
        Set(ByVal Value As String)
            m_strEmvResponseCode = Value
        End Set
    End Property

    Public Property strEmvCryptogramAmount() As String
        Get
            strEmvCryptogramAmount = m_strEmvCryptogramAmount
        End Get
        Set(ByVal Value As String)
            m_strEmvCryptogramAmount = Value
        End Set
    End Property

    Public Property strEmvCryptogramTransType() As String
        Get
            strEmvCryptogramTransType = m_strEmvCryptogramTransType
        End Get
        Set(ByVal Value As String)
            m_strEmvCryptogramTransType = Value
        End Set
    End Property

    Public Property strEmvTerminalTransDate() As String
        Get
            strEmvTerminalTransDate = m_strEmvTerminalTransDate
        End Get
        Set(ByVal Value As String)
            m_strEmvTerminalTransDate = Value
        End Set
    End Property

    Public Property strEmvAip() As String
        Get
            strEmvAip = m_strEmvAip
        End Get
        Set(ByVal Value As String)
            m_strEmvAip = Value
        End Set
    End Property

    Public Property strEmvAtc() As String
        Get
            strEmvAtc = m_strEmvAtc
        End Get
        Set(ByVal Value As String)
            m_strEmvAtc = Value
        End Set
    End Property

    Public Property strEmvUnpredictableNumber() As String
        Get
            strEmvUnpredictableNumber = m_strEmvUnpredictableNumber
        End Get
        Set(ByVal Value As String)
            m_strEmvUnpredictableNumber = Value
        End Set
    End Property

    Public Property strEmvIad() As String
        Get
            strEmvIad = m_strEmvIad
        End Get
        Set(ByVal Value As String)
            m_strEmvIad = Value
        End Set
    End Property

    Public Property strEmvAuc() As String
        Get
            strEmvAuc = m_strEmvAuc
        End Get
        Set(ByVal Value As String)
            m_strEmvAuc = Value
        End Set
    End Property

    Public Property strEmvCid() As String
        Get
            strEmvCid = m_strEmvCid
        End Get
        Set(ByVal Value As String)
            m_strEmvCid = Value
        End Set
    End Property

    Public Property strEmvCvmr() As String
        Get
            strEmvCvmr = m_strEmvCvmr
        End Get
        Set(ByVal Value As String)
            m_strEmvCvmr = Value
        End Set
    End Property

    Public Property strEmvAppVersion() As String
        Get
            strEmvAppVersion = m_strEmvAppVersion
        End Get
        Set(ByVal Value As String)
            m_strEmvAppVersion = Value
        End Set
    End Property

    Public Property strEmvTerminalCapabilities() As String
        Get
            strEmvTerminalCapabilities = m_strEmvTerminalCapabilities
        End Get
        Set(ByVal Value As String)
            m_strEmvTerminalCapabilities = Value
        End Set
    End Property

    Public Property strEmvIacDenial() As String
        Get
            strEmvIacDenial = m_strEmvIacDenial
        End Get
        Set(ByVal Value As String)
            m_strEmvIacDenial = Value
        End Set
    End Property

    Public Property strEmvIacOnline() As String
        Get
            strEmvIacOnline = m_strEmvIacOnline
        End Get
        Set(ByVal Value As String)
            m_strEmvIacOnline = Value
        End Set
    End Property

    Public Property strEmvIacDefault() As String
        Get
            strEmvIacDefault = m_strEmvIacDefault
        End Get
        Set(ByVal Value As String)
            m_strEmvIacDefault = Value
        End Set
    End Property

    Public Property strEmvDfName() As String
        Get
            strEmvDfName = m_strEmvDfName
        End Get
        Set(ByVal Value As String)
            m_strEmvDfName = Value
        End Set
    End Property

    ''' <summary>
    ''' This flag is not linked to the EMV strings. Setting it neither clears nor requires them.
    ''' </summary>
    Public Property bExternalEmvTransaction() As Boolean
        Get
            bExternalEmvTransaction = m_bExternalEmvTransaction
        End Get
        Set(ByVal Value As Boolean)
            m_bExternalEmvTransaction = Value
        End Set
    End Property

    Public Property strEmvTsi() As String
        Get
            strEmvTsi = m_strEmvTsi
        End Get
        Set(ByVal Value As String)
            m_strEmvTsi = Value
        End Set
    End Property

    Public Property strEmvTerminalType() As String
        Get
            strEmvTerminalType = m_strEmvTerminalType
        End Get
        Set(ByVal Value As String)
            m_strEmvTerminalType = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting PRTRANSINFO_DCCSTATUS_NOTPROCESSED stores 2, so this getter then returns the same
    ''' value as ACCEPTEDBYCUSTOMER.
    ''' </summary>
    Public Property lDccStatus() As PRTRANSINFO_DCCSTATUS
        Get
            lDccStatus = m_lDccStatus
        End Get
        Set(ByVal Value As PRTRANSINFO_DCCSTATUS)
            m_lDccStatus = Value
        End Set
    End Property

    Public Property strEmvPanSequenceNo() As String
        Get
            strEmvPanSequenceNo = m_strEmvPanSequenceNo
        End Get
        Set(ByVal Value As String)
            m_strEmvPanSequenceNo = Value
        End Set
    End Property

    ''' <summary>
    ''' The Integer message number. InitFields resets it to 0, but the String version
    ''' strApacs30MessageNumber is not reset.
    ''' </summary>
    Public Property lApacs30MessageNumber() As Integer
        Get
            lApacs30MessageNumber = m_lApacs30MessageNumber
        End Get
        Set(ByVal Value As Integer)
            m_lApacs30MessageNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' Date and time are kept as two separate unparsed strings. No DateTime conversion or
    ''' validation happens here.
    ''' </summary>
    Public Property strTransactionDate() As String
        Get
            strTransactionDate = m_strTransactionDate
        End Get
        Set(ByVal Value As String)
            m_strTransactionDate = Value
        End Set
    End Property

    Public Property strTransactionTime() As String
        Get
            strTransactionTime = m_strTransactionTime
        End Get
        Set(ByVal Value As String)
            m_strTransactionTime = Value
        End Set
    End Property

    ''' <summary>
    ''' Both currency exponents are plain Integers that start at 0. The class applies neither of
    ''' them to any amount string.
    ''' </summary>
    Public Property lCurrencyExponent() As Integer
        Get
            lCurrencyExponent = m_lCurrencyExponent
        End Get
        Set(ByVal Value As Integer)
            m_lCurrencyExponent = Value
        End Set
    End Property

    Public Property lDccCurrencyExponent() As Integer
        Get
            lDccCurrencyExponent = m_lDccCurrencyExponent
        End Get
        Set(ByVal Value As Integer)
            m_lDccCurrencyExponent = Value
        End Set
    End Property

    ''' <summary>
    ''' Only records the flag. Setting it True does not clear the response code or any other field.
    ''' </summary>
    Public Property bTransactionCancelled() As Boolean
        Get
            bTransactionCancelled = m_bTransactionCancelled
        End Get
        Set(ByVal Value As Boolean)
            m_bTransactionCancelled = Value
        End Set
    End Property

    ''' <summary>
    ''' Any Integer is accepted, including negatives. InitFields puts it back to 0.
    ''' </summary>
    Public Property lOdometerReading() As Integer
        Get
            lOdometerReading = m_lOdometerReading
        End Get
        Set(ByVal Value As Integer)
            m_lOdometerReading = Value
        End Set
    End Property

    Public Property strRegistrationNo() As String
        Get
            strRegistrationNo = m_strRegistrationNo
        End Get
        Set(ByVal Value As String)
            m_strRegistrationNo = Value
        End Set
    End Property

    Public Property strCardIdentityText() As String
        Get
            strCardIdentityText = m_strCardIdentityText
        End Get
        Set(ByVal Value As String)
            m_strCardIdentityText = Value
        End Set
    End Property

    Public Property strProductRestriction() As String
        Get
            strProductRestriction = m_strProductRestriction
        End Get
        Set(ByVal Value As String)
            m_strProductRestriction = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored exactly as given, with no processing. InitFields clears it to "".
    ''' </summary>
    Public Property strPin() As String
        Get
            strPin = m_strPIN
        End Get
        Set(ByVal Value As String)
            m_strPIN = Value
        End Set
    End Property

    Public Property lInternationalCard() As PRTRANSINFO_INTERNATIONALCARD
        Get
            lInternationalCard = m_lInternationalCard
        End Get
        Set(ByVal Value As PRTRANSINFO_INTERNATIONALCARD)
            m_lInternationalCard = Value
        End Set
    End Property

    Public Property lPinEncryptionMethod() As PRTRANSINFO_PINENCRYPTIONMETHOD
        Get
            lPinEncryptionMethod = m_lPinEncryptionMethod
        End Get
        Set(ByVal Value As PRTRANSINFO_PINENCRYPTIONMETHOD)
            m_lPinEncryptionMethod = Value
        End Set
    End Property

    Public Property lPinValidation() As PRTRANSINFO_PINVALIDATION
        Get
            lPinValidation = m_lPinValidation
        End Get
        Set(ByVal Value As PRTRANSINFO_PINVALIDATION)
            m_lPinValidation = Value
        End Set
    End Property

    Public Property bUnattendedDevice() As Boolean
        Get
            bUnattendedDevice = m_bUnattendedDevice
        End Get
        Set(ByVal Value As Boolean)
            m_bUnattendedDevice = Value
        End Set
    End Property

    Public Property strPetrolProductInfo() As String
        Get
            strPetrolProductInfo = m_strPetrolProductInfo
        End Get
        Set(ByVal Value As String)
            m_strPetrolProductInfo = Value
        End Set
    End Property

    ''' <summary>
    ''' The card class starts at CREDITDEBIT (0), and InitFields restores that value.
    ''' </summary>
    Public Property lCardClass() As PRTRANSINFO_CARDCLASS
        Get
            lCardClass = m_lCardClass
        End Get
        Set(ByVal Value As PRTRANSINFO_CARDCLASS)
            m_lCardClass = Value
        End Set
    End Property

    Public Property strEmvIssuerAuthData() As String
        Get
            strEmvIssuerAuthData = m_strEmvIssuerAuthData
        End Get
        Set(ByVal Value As String)
            m_strEmvIssuerAuthData = Value
        End Set
    End Property

    Public Property strEmvIssuerScriptData() As String
        Get
            strEmvIssuerScriptData = m_strEmvIssuerScriptData
        End Get
        Set(ByVal Value As String)
            m_strEmvIssuerScriptData = Value
        End Set
    End Property

    Public Property strClientSequenceNumber() As String
        Get
            strClientSequenceNumber = m_strClientSequenceNumber
        End Get
        Set(ByVal Value As String)
            m_strClientSequenceNumber = Value
        End Set
    End Property

    Public Property strEmvRespAdditionalData() As String
        Get
            strEmvRespAdditionalData = m_strEmvRespAdditionalData
        End Get
        Set(ByVal Value As String)
            m_strEmvRespAdditionalData = Value
        End Set
    End Property

    Public Property strReceiptCryptogram() As String
        Get
            strReceiptCryptogram = m_strReceiptCryptogram
        End Get
        Set(ByVal Value As String)
            m_strReceiptCryptogram = Value
        End Set
    End Property

    Public Property strDccTrailor() As String
        Get
            strDccTrailor = m_strDccTrailor
        End Get
        Set(ByVal Value As String)
            m_strDccTrailor = Value
        End Set
    End Property

    Public Property bCCPrintAuthSource() As Boolean
        Get
            bCCPrintAuthSource = m_bCCPrintAuthSource
        End Get
        Set(ByVal Value As Boolean)
            m_bCCPrintAuthSource = Value
        End Set
    End Property

    Public Property bMCPrintAuthSource() As Boolean
        Get
            bMCPrintAuthSource = m_bMCPrintAuthSource
        End Get
        Set(ByVal Value As Boolean)
            m_bMCPrintAuthSource = Value
        End Set
    End Property

    Public Property strCardHolderAuthentication() As String
        Get
            strCardHolderAuthentication = m_strCardHolderAuthentication
        End Get
        Set(ByVal Value As String)
            m_strCardHolderAuthentication = Value
        End Set
    End Property

    ''' <summary>
    ''' Any PRTRANSINFO_MCVISASECURITY value is stored, and lSecurityResult is not checked against
    ''' it.
    ''' </summary>
    Public Property lSecurityAttempted() As PRTRANSINFO_MCVISASECURITY
        Get
            lSecurityAttempted = m_lSecurityAttempted
        End Get
        Set(ByVal Value As PRTRANSINFO_MCVISASECURITY)
            m_lSecurityAttempted = Value
        End Set
    End Property

    Public Property lSecurityResult() As PRTRANSINFO_MCVISASECURITYRESULT
        Get
            lSecurityResult = m_lSecurityResult
        End Get
        Set(ByVal Value As PRTRANSINFO_MCVISASECURITYRESULT)
            m_lSecurityResult = Value
        End Set
    End Property

    Public Property strAuthenticationTransId() As String
        Get
            strAuthenticationTransId = m_strAuthenticationTransId
        End Get
        Set(ByVal Value As String)
            m_strAuthenticationTransId = Value
        End Set
    End Property

    Public Property strECommerceIndicator() As String
        Get
            strECommerceIndicator = m_strECommerceIndicator
        End Get
        Set(ByVal Value As String)
            m_strECommerceIndicator = Value
        End Set
    End Property

    ''' <summary>
    ''' This is the last property whose field InitFields resets.
    ''' </summary>
    Public Property lTfsStatus() As PRTRANSINFO_TFSSTATUS
        Get
            lTfsStatus = m_lTfsStatus
        End Get
        Set(ByVal Value As PRTRANSINFO_TFSSTATUS)
            m_lTfsStatus = Value
        End Set
    End Property

    ''' <summary>
    ''' The String message number has its own field, separate from lApacs30MessageNumber. InitFields
    ''' does not clear it, so it keeps its previous value across a reset.
    ''' </summary>
    Public Property strApacs30MessageNumber() As String
        Get
            strApacs30MessageNumber = m_strApacs30MessageNumber
        End Get
        Set(ByVal Value As String)
            m_strApacs30MessageNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts at 0 but is not reset by InitFields, unlike lOdometerReading.
    ''' </summary>
    Public Property lHoursEngineRun() As Integer
        Get
            lHoursEngineRun = m_lHoursEngineRun
        End Get
        Set(ByVal Value As Integer)
            m_lHoursEngineRun = Value
        End Set
    End Property

    Public Property strEmvIssuerKeyIndex() As String
        Get
            strEmvIssuerKeyIndex = m_strEmvIssuerKeyIndex
        End Get
        Set(ByVal Value As String)
            m_strEmvIssuerKeyIndex = Value
        End Set
    End Property

    ''' <summary>
    ''' A plain stored string. It is not computed from strPan here and is not cleared by InitFields.
    ''' </summary>
    Public Property strPanHash() As String
        Get
            strPanHash = m_strPanHash
        End Get
        Set(ByVal Value As String)
            m_strPanHash = Value
        End Set
    End Property

    ''' <summary>
    ''' The token is not cleared by InitFields, so a reused instance still returns the previous
    ''' transaction's token until it is overwritten.
    ''' </summary>
    Public Property strToken() As String
        Get
            strToken = m_strToken
        End Get
        Set(ByVal Value As String)
            m_strToken = Value
        End Set
    End Property

    Public Property strBankNetReference() As String
        Get
            strBankNetReference = m_strBankNetReference
        End Get
        Set(ByVal Value As String)
            m_strBankNetReference = Value
        End Set
    End Property

    Public Property strAvailableOfflineSpend() As String
        Get
            strAvailableOfflineSpend = m_strAvailableOfflineSpend
        End Get
        Set(ByVal Value As String)
            m_strAvailableOfflineSpend = Value
        End Set
    End Property
    Public Property strEmvFormfactor() As String
        Get
            strEmvFormfactor = m_strEmvFormFactor
        End Get
        Set(ByVal Value As String)
            m_strEmvFormFactor = Value
        End Set
    End Property
    Public Property strEmvCustomerExclusiveData() As String
        Get
            strEmvCustomerExclusiveData = m_strEmvCustomerExclusiveData
        End Get
        Set(ByVal Value As String)
            m_strEmvCustomerExclusiveData = Value
        End Set
    End Property
    Public Property strEmvTransactionInfo() As String
        Get
            strEmvTransactionInfo = m_strEmvTransactionInfo
        End Get
        Set(ByVal Value As String)
            m_strEmvTransactionInfo = Value
        End Set
    End Property
    ''' <summary>
    ''' Starts True, and InitFields does not reset it. It is the only MC print flag that defaults to
    ''' True.
    ''' </summary>
    Public Property bMCPrintCvm() As Boolean
        Get
            bMCPrintCvm = m_bMCPrintCvm
        End Get
        Set(ByVal Value As Boolean)
            m_bMCPrintCvm = Value
        End Set
    End Property
    ''' <summary>
    ''' Starts True and is left unchanged by InitFields, like bMCPrintCvm.
    ''' </summary>
    Public Property bCCPrintCvm() As Boolean
        Get
            bCCPrintCvm = m_bCCPrintCvm
        End Get
        Set(ByVal Value As Boolean)
            m_bCCPrintCvm = Value
        End Set
    End Property
    ''' <summary>
    ''' From here on the getters use Return instead of assigning to the property name. The effect is
    ''' the same.
    ''' </summary>
    Public Property strHardwareInfo() As String
        Get
            Return m_strHardwareInfo
        End Get
        Set(ByVal Value As String)
            m_strHardwareInfo = Value
        End Set
    End Property
    Public Property strFuelValidationResults() As String
        Get
            Return m_strFuelValidationResults
        End Get
        Set(ByVal Value As String)
            m_strFuelValidationResults = Value
        End Set
    End Property
    Public Property strExtraDccInfo() As String
        Get
            Return m_strExtraDccInfo
        End Get
        Set(ByVal Value As String)
            m_strExtraDccInfo = Value
        End Set
    End Property
    Public Property strRandomData2() As String
        Get
            Return m_strRandomData2
        End Get
        Set(ByVal Value As String)
            m_strRandomData2 = Value
        End Set
    End Property
    Public Property strTlvData() As String
        Get
            Return m_strTlvData
        End Get
        Set(ByVal Value As String)
            m_strTlvData = Value
        End Set
    End Property
    Public Property strSupplementaryId() As String
        Get
            Return m_strSupplementaryId
        End Get
        Set(ByVal Value As String)
            m_strSupplementaryId = Value
        End Set
    End Property
    Public Property strExtraFuelInfo() As String
        Get
            Return m_strExtraFuelInfo
        End Get
        Set(ByVal Value As String)
            m_strExtraFuelInfo = Value
        End Set
    End Property
    Public Property strEmvissuerScriptResult() As String
        Get
            Return m_strEmvIssuerScriptResult
        End Get
        Set(ByVal Value As String)
            m_strEmvIssuerScriptResult = Value
        End Set
    End Property
    ''' <summary>
    ''' This is free-form receipt text stored as given, and it is not built from the print flags
    ''' above.
    ''' </summary>
    Public Property strReceiptData() As String
        Get
            Return m_strReceiptData
        End Get
        Set(ByVal Value As String)
            m_strReceiptData = Value
        End Set
    End Property

    Public Property strCountryCode() As String
        Get
            Return m_strCountryCode
        End Get
        Set(ByVal Value As String)
            m_strCountryCode = Value
        End Set
    End Property

    ''' <summary>
    ''' The properties from here on use names without a type prefix, and their fields begin with an
    ''' underscore. All of them keep their values through InitFields.
    ''' </summary>
    Public Property MerchantReferenceNumber() As String
        Get
            Return _merchantReferenceNumber
        End Get
        Set(ByVal Value As String)
            _merchantReferenceNumber = Value
        End Set
    End Property
    Public Property InstructionTrigger() As String
        Get
            Return _instructionTrigger
        End Get
        Set(ByVal Value As String)
            _instructionTrigger = Value
        End Set
    End Property
    Public Property TransactionFeatures() As String
        Get
            Return _transactionFeatures
        End Get
        Set(ByVal Value As String)
            _transactionFeatures = Value
        End Set
    End Property

    Public Property VehicleCode() As String
        Get
            Return _vehicleCode
        End Get
        Set(ByVal Value As String)
            _vehicleCode = Value
        End Set
    End Property

    Public Property DriverCode() As String
        Get
            Return _driverCode
        End Get
        Set(ByVal Value As String)
            _driverCode = Value
        End Set
    End Property

    Public Property EmvVisaTTQ() As String
        Get
            Return _emvVisaTTQ
        End Get
        Set(ByVal value As String)
            _emvVisaTTQ = value
        End Set
    End Property

    ''' <summary>
    ''' BatchNumber and ClientBatchNumber are independent Integers that both start at 0. Neither is
    ''' derived from the other.
    ''' </summary>
    Public Property BatchNumber() As Integer

        Get
            Return _batchNumber
        End Get
        Set(ByVal value As Integer)
            _batchNumber = value
        End Set
    End Property

    Public Property ClientBatchNumber() As Integer
        Get
            Return _clientBatchNumber
        End Get
        Set(ByVal value As Integer)
            _clientBatchNumber = value
        End Set
    End Property

    Public Property AllowedFuelProducts() As String
        Get
            Return _allowedfuelProducts
        End Get
        Set(ByVal value As String)
            _allowedfuelProducts = value
        End Set
    End Property

    Public Property DigitalWallet() As String
        Get
            Return _digitalWallet
        End Get
        Set(ByVal value As String)
            _digitalWallet = value
        End Set
    End Property

    Public Property RecurringPayment() As PRTRANSINFO_RECURRINGPAYMENT
        Get
            Return _recurringPayment
        End Get
        Set(ByVal value As PRTRANSINFO_RECURRINGPAYMENT)
            _recurringPayment = value
        End Set
    End Property

    Public Property TransactionUniqueId() As String
        Get
            Return _transactionUniqueId
        End Get
        Set(ByVal value As String)
            _transactionUniqueId = value
        End Set
    End Property

    Public Property TrackingToken() As String
        Get
            Return _trackingToken
        End Get
        Set(ByVal value As String)
            _trackingToken = value
        End Set
    End Property

    Public Property HostDateAndTime() As String
        Get
            Return _hostDateAndTime
        End Get
        Set(ByVal value As String)
            _hostDateAndTime = value
        End Set
    End Property

    Public Property DccMargin() As String
        Get
            Return _dccMargin
        End Get
        Set(ByVal value As String)
            _dccMargin = value
        End Set
    End Property

    ''' <summary>
    ''' Typed Integer rather than PRTRANSINFO_RESPONSE_REASON, so any number is stored. Convert it
    ''' to the enum to compare it by name.
    ''' </summary>
    Public Property ResponseReason() As Integer
        Get
            Return _responseReason
        End Get
        Set(ByVal value As Integer)
            _responseReason = value
        End Set
    End Property

    ''' <summary>
    ''' The property spells out Three because a VB identifier cannot start with a digit. The field
    ''' can begin with _3 because of its leading underscore.
    ''' </summary>
    Public Property ThreeDSProtocol() As String
        Get
            Return _3DSProtocol
        End Get
        Set(ByVal value As String)
            _3DSProtocol = value
        End Set
    End Property

    Public Property ThreeDSTransactionId() As String
        Get
            Return _3DSTransactionId
        End Get
        Set(ByVal value As String)
            _3DSTransactionId = value
        End Set
    End Property

    Public Property ScaExemptionIndicator() As String
        Get
            Return _scaExemptionIndicator
        End Get
        Set(ByVal value As String)
            _scaExemptionIndicator = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike most setters, this one stores the result of TextUtils.ConvertNothingToString(value)
    ''' rather than the value itself.
    ''' </summary>
    Public Property strRateSource() As String
        Get
            Return m_strRateSource
        End Get
        Set(ByVal value As String)
            m_strRateSource = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    ''' <summary>
    ''' Its field has no initializer, so the value is 0 until set, and InitFields does not touch it.
    ''' </summary>
    Public Property lDccDisplayOptions() As Integer
        Get
            lDccDisplayOptions = m_lDCCDisplayOptions
        End Get
        Set(ByVal Value As Integer)
            m_lDCCDisplayOptions = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing, not "", until a caller assigns a value, because its field has no
    ''' initializer.
    ''' </summary>
    Public Property strMarkupTrailerText() As String
        Get
            strMarkupTrailerText = m_strMarkupTrailerText
        End Get
        Set(ByVal Value As String)
            m_strMarkupTrailerText = Value
        End Set
    End Property

    Public Property lExchangeRateDisplayDecimals() As Integer
        Get
            lExchangeRateDisplayDecimals = m_lExchangeRateDisplayDecimals
        End Get
        Set(ByVal Value As Integer)
            m_lExchangeRateDisplayDecimals = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing until set, for the same reason as strMarkupTrailerText.
    ''' </summary>
    Public Property strForeignSourceTimestamp() As String
        Get
            strForeignSourceTimestamp = m_strForeignSourceTimeStamp
        End Get
        Set(ByVal Value As String)
            m_strForeignSourceTimeStamp = Value
        End Set
    End Property
    Public Property DCCExtraData() As String
        Get
            Return m_strDCCExtraData
        End Get
        Set(ByVal Value As String)
            m_strDCCExtraData = Value
        End Set
    End Property
    Public Property TransPRN() As String
        Get
            Return m_strTransPRN
        End Get
        Set(ByVal Value As String)
            m_strTransPRN = Value
        End Set
    End Property

    Public Property TerminalInstructionType() As String
        Get
            Return m_strTerminalInstructionType
        End Get
        Set(ByVal Value As String)
            m_strTerminalInstructionType = Value
        End Set
    End Property

    Public Property TerminalInstructionDetails() As String
        Get
            Return m_strTerminalInstructionDetails
        End Get
        Set(ByVal Value As String)
            m_strTerminalInstructionDetails = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts at NOT_SPECIFIED (0) and is not reset by InitFields.
    ''' </summary>
    Public Property CardOnFileTransactionInitiatedBy() As CARD_ON_FILE_TRANS_INITIATED_BY
        Get
            Return _cardOnFileTransactionInitiatedBy
        End Get
        Set(ByVal value As CARD_ON_FILE_TRANS_INITIATED_BY)
            _cardOnFileTransactionInitiatedBy = value
        End Set
    End Property

    ''' <summary>
    ''' The value goes through TextUtils.ConvertNothingToString before it is stored.
    ''' </summary>
    Public Property OPINBlock() As String
        Get
            Return _opinBlock
        End Get
        Set(ByVal value As String)
            _opinBlock = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    ''' <summary>
    ''' The donation amount is a string, separate from strSaleAmount. The class does not add it to
    ''' any other amount.
    ''' </summary>
    Public Property DonationAmount() As String
        Get
            Return _donationAmount
        End Get
        Set(ByVal value As String)
            _donationAmount = value
        End Set
    End Property

    Public Property CharityName() As String
        Get
            Return _charityName
        End Get
        Set(ByVal value As String)
            _charityName = value
        End Set
    End Property

    Public Property TokenCryptogram() As String
        Get
            Return _tokenCryptogram
        End Get
        Set(ByVal value As String)
            _tokenCryptogram = value
        End Set
    End Property
    ''' <summary>
    ''' Stored through TextUtils.ConvertNothingToString, like the other five converted setters.
    ''' </summary>
    Public Property FuelClientReference() As String
        Get
            Return _fuelClientReference
        End Get
        Set(ByVal value As String)
            _fuelClientReference = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property FuelBunkerCard() As Boolean
        Get
            Return m_bFuelBunkerCard
        End Get
        Set(ByVal Value As Boolean)
            m_bFuelBunkerCard = Value
        End Set
    End Property
    ''' <summary>
    ''' Callers must use the name AddtionalInfo exactly as declared. Renaming it changes the member
    ''' that COM and late-bound clients look up. The setter converts its value through
    ''' TextUtils.ConvertNothingToString.
    ''' </summary>
    Public Property AddtionalInfo() As String
        Get
            Return _additionalInfo
        End Get
        Set(ByVal Value As String)
            _additionalInfo = TextUtils.ConvertNothingToString(Value)
        End Set
    End Property

    ''' <summary>
    ''' Starts False and keeps its value across InitFields.
    ''' </summary>
    Public Property DeliveryNote() As Boolean
        Get
            Return _deliveryNote
        End Get
        Set(ByVal value As Boolean)
            _deliveryNote = value
        End Set
    End Property
    ''' <summary>
    ''' Stored through TextUtils.ConvertNothingToString and kept across InitFields.
    ''' </summary>
    Public Property UnEncryptedId() As String
        Get
            Return _unEncryptedId
        End Get
        Set(ByVal value As String)

            _unEncryptedId = TextUtils.ConvertNothingToString(value)
        End Set
    End Property
    ''' <summary>
    ''' This is the last of the six setters that use TextUtils.ConvertNothingToString. Its value
    ''' also survives InitFields.
    ''' </summary>
    Public Property WorkOrder() As String
        Get
            Return _workOrder
        End Get
        Set(ByVal value As String)
            _workOrder = TextUtils.ConvertNothingToString(value)
        End Set
    End Property
End Class
