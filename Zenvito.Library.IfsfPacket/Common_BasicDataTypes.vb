' Defines the enumerations that the IFSF packet classes use for XML attributes and text;
' XmlSerializer writes a member's name, not its number, on the wire. Members are numbered by
' position from zero unless they give a value, and the members added for callers continue that
' numbering. Aliases reuse an existing value under a second name. Because an alias equals its
' target, code cannot tell them apart at run time, and one alias name can stand for different
' values in different enums. Enums with an XmlType namespace belong to IXRetail; the others carry
' none.
Imports System.Xml.Serialization

''' <summary>
''' Position gives CashierDisplay 0 through CashierTerminal 12, so None = 13 is simply the next
''' value and no standard member shares it. Like DeviceRequestType and CommandType, this enum has no
''' XmlType namespace, unlike the card and service enums further down.
''' </summary>
<System.Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038")>  _
Public Enum DeviceType
    CashierDisplay
    CustomerDisplay
    Printer
    ICCrw
    CardReader
    PinEntryDeviceCardReader
    PinPad
    PEDReaderPrinter
    MSR
    RFID
    BarcodeScanner
    CashierKeyboard
    CashierTerminal
    ' No device: the target of the Android PED's answers, written on the wire as None.
    None = 13
    ' The callers' names for the members above; XmlIgnore keeps the standard names on the wire.
    <XmlIgnore> ApplicationScreen = CashierDisplay
    ''' <summary>
    ''' Display and CashierDisplay are both 0, so ToString or a debugger may show any of the names
    ''' that share a value; compare values, not names.
    ''' </summary>
    <XmlIgnore> Display = CashierDisplay
    <XmlIgnore> PosDevice = CashierKeyboard
    <XmlIgnore> Keypad = CashierKeyboard
    <XmlIgnore> Terminal = CashierTerminal
    <XmlIgnore> CardReceiptPrinter = Printer
    <XmlIgnore> Docket = Printer
End Enum

<System.Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038")>  _
Public Enum CardReadType
    Magstripe
    ICC
    EMV
End Enum

''' <summary>
''' Input to AbortOutput take 0 to 5 by position, and Status = 6 carries the numbering on, so each
''' added kind up to DeviceDisplayMessage = 16 has its own value.
''' </summary>
<System.Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038")>  _
Public Enum DeviceRequestType
    Input
    Output
    SecureInput
    SecureOutput
    AbortInput
    AbortOutput
    ' Further request kinds the clients use; written on the wire under these names.
    Status = 6
    StatusRequestSupport = 7
    StatusReport = 8
    BeginSession = 9
    EndSession = 10
    CurrentStatus = 11
    CurrentError = 12
    DeviceDisplayMerchantReceipt = 13
    DeviceDisplayCustomerReceipt = 14
    DeviceDisplayErrorReceipt = 15
    DeviceDisplayMessage = 16
    ' The callers' names for the members above; XmlIgnore keeps the standard names on the wire.
    <XmlIgnore> GetString = Input
    <XmlIgnore> GetNumber = Input
    <XmlIgnore> GetConfirmation = Input
    <XmlIgnore> GetData = Input
    <XmlIgnore> AuthorisationRequest = Input
    <XmlIgnore> DeviceInput = Input
    <XmlIgnore> Display = Output
    <XmlIgnore> Print = Output
    <XmlIgnore> printOutputText = Output
    <XmlIgnore> customOutputText = Output
    <XmlIgnore> CurrentActivity = Output
    <XmlIgnore> DeviceOutput = Output
    <XmlIgnore> DeviceAbort = AbortInput
End Enum

''' <summary>
''' Position gives GetDecimals 0 through Other 14, so CardNumber = 15 is the next free value and the
''' three warning-tone members take 18 to 20.
''' </summary>
<System.Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038")>  _
Public Enum CommandType
    GetDecimals
    GetChar
    GetMenu
    GetAmount
    GetConfirmation
    GetAnyKey
    CheckPIN
    ProcessPIN
    RequestCard
    ReadCard
    TransferData
    ValidateMAC
    CalculateMAC
    UpdateKeys
    Other
    ' Further request kinds the clients use; written on the wire under these names.
    CardNumber = 15
    AccountNumber = 16
    Currency = 17
    displayWarningTonePatternSelection0 = 18
    displayWarningTonePatternSelection1 = 19
    displayWarningTonePatternSelection4 = 20
    ' The callers' names for the members above; XmlIgnore keeps the standard names on the wire.
    <XmlIgnore> Numeric = GetDecimals
    <XmlIgnore> GetCurrencyInput = GetDecimals
    <XmlIgnore> GetNumber = GetDecimals
    <XmlIgnore> Alphanumeric = GetChar
    <XmlIgnore> GetStringInput = GetChar
    <XmlIgnore> GetString = GetChar
    <XmlIgnore> Question = GetConfirmation
    ''' <summary>
    ''' GetIntegerInput and Question both equal GetConfirmation (4), while Numeric, GetNumber and
    ''' GetCurrencyInput all equal GetDecimals (0).
    ''' </summary>
    <XmlIgnore> GetIntegerInput = GetConfirmation
    <XmlIgnore> MsgOk = GetAnyKey
    <XmlIgnore> GetOKOnly = GetAnyKey
    <XmlIgnore> GetDisplay = GetAnyKey
End Enum

''' <summary>
''' AnonymousType maps this enum to an unnamed schema type in the IXRetail namespace, whose only
''' names are S and F.
''' </summary>
<System.Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>  _
Public Enum CardServiceRequestPOSdataServiceLevel
    S
    F
End Enum

<System.Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>  _
Public Enum EventTypes
    CardRead
    DispenserSelected
End Enum

''' <summary>
''' Position gives CardPayment 0 through RepeatLastMessage 28, so PaymentVoid 29, CashWithdrawal 30
''' and Other 31 follow without clashing. Inserting a member before RepeatLastMessage would shift
''' every later value and change what stored integers mean.
''' </summary>
<System.Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>  _
Public Enum CardRequestType
    CardPayment
    CardSwipe
    LoyaltySwipe
    CardPaymentLoyaltyAward
    LoyaltyAward
    CardPreAuthorisation
    CardFinancialAdvice
    CardPreAuthorisationLoyaltySwipe
    CardFinancialAdviceLoyaltyAward
    LoyaltyRedemption
    CardPaymentLoyaltyRedemption
    PaymentReversal
    PaymentLoyaltyReversal
    PaymentRefund
    PaymentLoyaltyRefund
    LoyaltyAwardReversal
    LoyaltyRedemptionReversal
    LoyaltyBalanceQuery
    LoyaltyLinkCard
    LoyaltyPointsTransfer
    PINchange
    TicketReprint
    AbortRequest
    StoreValueInCard
    RefundValueFromCard
    CardActivate
    CardStop
    CardBalanceQuery
    RepeatLastMessage
    ' Further request kinds the clients use; written on the wire under these names.
    PaymentVoid = 29
    CashWithdrawal = 30
    Other = 31
    ' The callers' names for the members above; XmlIgnore keeps the standard names on the wire.
    <XmlIgnore> Purchase = CardPayment
    <XmlIgnore> CardService = CardPayment
    <XmlIgnore> AuthorisationRequestAndCompletion = CardPayment
    <XmlIgnore> Refund = PaymentRefund
    <XmlIgnore> MerchandiseReturn = PaymentRefund
    <XmlIgnore> Preauthorisation = CardPreAuthorisation
    <XmlIgnore> PreAuth = CardPreAuthorisation
    <XmlIgnore> AuthorisationRequest = CardPreAuthorisation
    <XmlIgnore> PreauthComplete = CardFinancialAdvice
    <XmlIgnore> AuthorisationCompletionRequest = CardFinancialAdvice
    <XmlIgnore> VoidOfLastSale = PaymentVoid
    <XmlIgnore> CancelTransaction = PaymentVoid
    <XmlIgnore> FuelBalanceEnquiry = CardBalanceQuery
End Enum

''' <summary>
''' Position gives VISA 0 through Other 28. ServiceResponseReconciliationTotalAmount keeps its
''' CardCircuit as a String, so that attribute is not limited to these names.
''' </summary>
<System.Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>  _
Public Enum CardCircuitType
    VISA
    MasterCard
    EuroCard
    Maestro
    NationalDebit
    Amex
    Diners
    JCB
    Aurore
    euroShell
    EssoCard
    BP
    Aral
    DKV
    Routex
    UTA
    Lomo
    AgipCard
    DealerCard
    SiteCard
    EUTRAF
    ICPINIT
    ICPNAT
    GDB
    BFTCRD
    DEA
    DKVSEL
    DKVSVG
    Other
End Enum

''' <summary>
''' Codes are in alphabetical order and numbered by position, so the integer is not a currency's
''' numeric code: ADP is 0 and AED is 1. Adding a code in its alphabetical place would renumber
''' every code after it.
''' </summary>
<System.Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>  _
Public Enum CurrencyCode
    ADP
    AED
    AFA
    ALL
    AMD
    ANG
    AOA
    ARS
    ATS
    AUD
    AWG
    AZM
    BAM
    BBD
    BDT
    BEF
    BGL
    BGN
    BHD
    BIF
    BMD
    BND
    BOB
    BOV
    BRL
    BSD
    BTN
    BWP
    BYR
    BZD
    CAD
    CDF
    CHF
    CLF
    CLP
    CNY
    COP
    CRC
    CUP
    CVE
    CYP
    CZK
    DEM
    DJF
    DKK
    DOP
    DZD
    ECS
    ECV
    EEK
    EGP
    ERN
    ESP
    ETB
    EUR
    FIM
    FJD
    FKP
    FRF
    GBP
    GEL
    GHC
    GIP
    GMD
    GNF
    GRD
    GTQ
    GWP
    GYD
    HKD
    HNL
    HRK
    HTG
    HUF
    IDR
    IEP
    ILS
    INR
    IQD
    IRR
    ISK
    ITL
    JMD
    JOD
    JPY
    KES
    KGS
    KHR
    KMF
    KPW
    KRW
    KWD
    KYD
    KZT
    LAK
    LBP
    LKR
    LRD
    LSL
    LTL
    LUF
    LVL
    LYD
    MAD
    MDL
    MGF
    MKD
    MMK
    MNT
    MOP
    MRO
    MTL
    MUR
    MVR
    MWK
    MXN
    MXV
    MYR
    MZM
    NAD
    NGN
    NIO
    NLG
    NOK
    NPR
    NZD
    OMR
    PAB
    PEN
    PGK
    PHP
    PKR
    PLN
    PTE
    PYG
    QAR
    ROL
    RUB
    RUR
    RWF
    SAR
    SBD
    SCR
    SDD
    SEK
    SGD
    SHP
    SIT
    SKK
    SLL
    SOS
    SRG
    STD
    SVC
    SYP
    SZL
    THB
    TJS
    TMM
    TND
    TOP
    TPE
    TRL
    TTD
    TWD
    TZS
    UAH
    UGX
    USD
    USN
    USS
    UYU
    UZS
    VEB
    VND
    VUV
    WST
    XAF
    XAG
    XAU
    XBA
    XBB
    XBC
    XCD
    XDR
    XFO
    XFU
    XOF
    XPD
    XPF
    XPT
    XTS
    YER
    YUM
    ZAR
    ZMK
    ZWD
End Enum

<System.Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>  _
Public Enum AgentOnlineType
    MobilePhonePrepaid
End Enum

''' <summary>
''' Success is 0, the default of any unset field of this type, so an object whose result was never
''' assigned reports Success (as do the aliases Approved and Resolved).
''' </summary>
<System.Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>  _
Public Enum RequestResultType
    Success
    PartialFailure
    Failure
    DeviceUnavailable
    Aborted
    TimedOut
    FormatError
    ParsingError
    ValidationError
    MissingMandatoryData
    ' The callers' names for the members above; XmlIgnore keeps the standard names on the wire.
    <XmlIgnore> Approved = Success
    <XmlIgnore> Resolved = Success
End Enum

<System.Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038")>  _
Public Enum CharStyleType
    Normal
    Bold
    Italic
    Underlined
End Enum

<System.Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038")>  _
Public Enum ColorType
    White
    Black
    Red
    Green
    Yellow
    Blue
    Grey
    Brown
End Enum

<System.Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038")>  _
Public Enum AlignmentType
    Left
    Right
    Center
    Justified
End Enum

''' <summary>
''' Single and Double are bracketed only because they are Visual Basic keywords; the brackets are
''' not part of the names, so the XML reads Single and Double.
''' </summary>
<System.Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038")>  _
Public Enum HeightType
    [Single]
    [Double]
    Half
End Enum

''' <summary>
''' Two-letter language codes numbered by position; as, is, or and to are bracketed as Visual Basic
''' keywords and serialize without brackets.
''' </summary>
<System.Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>  _
Public Enum LanguageCodeType
    aa
    ab
    af
    am
    ar
    [as]
    ay
    az
    ba
    be
    bg
    bh
    bi
    bn
    bo
    br
    ca
    co
    cs
    cy
    da
    de
    dz
    el
    en
    eo
    es
    et
    eu
    fa
    fi
    fj
    fo
    fr
    fy
    ga
    gd
    gl
    gn
    gu
    ha
    he
    hi
    hr
    hu
    hy
    ia
    id
    ie
    ik
    [is]
    it
    iu
    ja
    jw
    ka
    kk
    kl
    km
    kn
    ko
    ks
    ku
    ky
    la
    ln
    lo
    lt
    lv
    mg
    mi
    mk
    ml
    mn
    mo
    mr
    ms
    mt
    my
    na
    ne
    nl
    no
    oc
    om
    [or]
    pa
    pl
    ps
    pt
    qu
    rm
    rn
    ro
    ru
    rw
    sa
    sd
    sg
    sh
    si
    sk
    sl
    sm
    sn
    so
    sq
    sr
    ss
    st
    su
    sv
    sw
    ta
    te
    tg
    th
    ti
    tk
    tl
    tn
    [to]
    tr
    ts
    tt
    tw
    ug
    uk
    ur
    uz
    vi
    vo
    wo
    xh
    yi
    yo
    za
    zh
    zu
End Enum

''' <summary>
''' Unknown is 0 here and in DeviceReceiptType and DeviceDataEntryType, so an unset field reads
''' Unknown rather than a real question, receipt or entry kind.
''' </summary>
<System.Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038")>  _
Public Enum DeviceQuestionType
    Unknown
    CheckSignature
    NoCheckSignature
    TappedAuthorisedReceipt
    TappedDeclinedReceipt
    KeyEntryAllowed
    CustomerPresent
    DoesCustomerWantCashback
    Other
End Enum

<System.Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038")>  _
Public Enum DeviceReceiptType
    Unknown
    MerchantReceiptCheckSignature
    MerchantReceiptNoCheckSignature
    CustomerReceipt
    Other
End Enum

<System.Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038")>  _
Public Enum DeviceDataEntryType
    Unknown
    CashbackDecimal
    CashbackCent
    CashbackWhole
    VoiceAuthcode
    ExpiryDate
    CV2
    AddressDigits
    PostCode
    IssueNo
    StartDate
    Odometer
    ProductRestriction
    Reftext1
    Reftext2
    Reftext3
    Reftext4
    Registration
    SupplementaryId
    DriverCode
    VehicleCode
    FuelClientReference
    AdditionalInfo
    UnEncryptedId
    WorkOrder
    Other
End Enum
