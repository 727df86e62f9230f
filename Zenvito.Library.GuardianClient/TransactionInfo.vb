''' <summary>
''' Holds the outcome of one card transaction as a plain data object exposed to COM. Every public
''' property is a direct get/set over a private field, with no validation, conversion or cross-field
''' check, so whatever a caller assigns is returned unchanged. The nested enums give codes for the
''' response, customer verification, data entry, card class, and CVV and AVS results. Each enum also
''' has alias names that share the values of its base members. The class has no behaviour or call
''' order of its own: other code fills an instance, and callers read the properties back.
''' </summary>
<Microsoft.VisualBasic.ComClass("28DA08E7-AD59-4F9C-B7DD-892C1B223985", "0AC04392-A62E-4E19-997E-236F2D710594", "A74C875B-B98E-4A01-ACD0-3BFA5EAD04AC")>
Public Class TransactionInfo
    ''' <summary>
    ''' These three constants must stay character-for-character identical to the class, interface
    ''' and events arguments of the ComClass attribute above. The attribute takes literal strings
    ''' and does not read these constants, so editing only one side puts them out of step.
    ''' </summary>
    Public Const ClassId As String = "28DA08E7-AD59-4F9C-B7DD-892C1B223985"
    Public Const InterfaceId As String = "0AC04392-A62E-4E19-997E-236F2D710594"
    Public Const EventsId As String = "A74C875B-B98E-4A01-ACD0-3BFA5EAD04AC"

    <System.Runtime.InteropServices.ComVisible(True)>
    Enum TRANSINFO_AVSRESULT
        ''' <summary>
        ''' The five base members take the implicit values 0 to 4 in declaration order, so NoResult
        ''' and AVSRESULT_NONE are 0 and PartialMatch is 4. Reordering these lines renumbers every
        ''' alias too, and changes the integers COM callers receive.
        ''' </summary>
        TRANSINFO_CVV_NOAVSRESULT
        TRANSINFO_CVV_AVSMATCHED
        TRANSINFO_CVV_AVSNOTMATCHED
        TRANSINFO_CVV_AVSNOTCHECKED
        TRANSINFO_CVV_AVSPARTIALMATCH
        ' Aliases of 002 (tester forms)
        AVSRESULT_NONE = TRANSINFO_CVV_NOAVSRESULT
        AVSRESULT_MATCHED = TRANSINFO_CVV_AVSMATCHED
        AVSRESULT_NOTMATCHED = TRANSINFO_CVV_AVSNOTMATCHED
        AVSRESULT_NOTCHECKED = TRANSINFO_CVV_AVSNOTCHECKED
        AVSRESULT_PARTIALlMATCH = TRANSINFO_CVV_AVSPARTIALMATCH
        NoResult = TRANSINFO_CVV_NOAVSRESULT
        Matched = TRANSINFO_CVV_AVSMATCHED
        NotMatched = TRANSINFO_CVV_AVSNOTMATCHED
        NotChecked = TRANSINFO_CVV_AVSNOTCHECKED
        PartialMatch = TRANSINFO_CVV_AVSPARTIALMATCH
    End Enum


    <System.Runtime.InteropServices.ComVisible(True)>
    Enum TRANSINFO_CARDCLASS
        ''' <summary>
        ''' TRANSINFO_CC_CREDITDEBIT is 0, which is also the value of an unset TRANSINFO_CARDCLASS
        ''' field. A new instance therefore reports a credit/debit card rather than an unknown
        ''' class.
        ''' </summary>
        TRANSINFO_CC_CREDITDEBIT
        TRANSINFO_CC_FUEL
        ' Aliases of 002 (tester forms)
        TRANSINFO_CARDCLASS_STANDARD = TRANSINFO_CC_CREDITDEBIT
        CreditDebitCard = TRANSINFO_CC_CREDITDEBIT
        FuelCard = TRANSINFO_CC_FUEL
    End Enum
    <System.Runtime.InteropServices.ComVisible(True)>
    Enum TRANSINFO_CUSTOMERVERIFICATION
        TRANSINFO_CV_NONE
        TRANSINFO_CV_PIN
        TRANSINFO_CV_SIGNATURE
        TRANSINFO_CV_PINANDSIGNATURE
        ''' <summary>
        ''' TRANSINFO_CV_CARDHOLDERDEVICE is 4 and has no CUSTOMERVERIFICATION_ alias; only the
        ''' short CardholderDevice name maps to it.
        ''' </summary>
        TRANSINFO_CV_CARDHOLDERDEVICE
        ' Aliases of 002 (tester forms)
        CUSTOMERVERIFICATION_NONE = TRANSINFO_CV_NONE
        CUSTOMERVERIFICATION_PINUSED = TRANSINFO_CV_PIN
        CUSTOMERVERIFICATION_SIGNATUREUSED = TRANSINFO_CV_SIGNATURE
        CUSTOMERVERIFICATION_PINANDSIGNATUREUSED = TRANSINFO_CV_PINANDSIGNATURE
        PinVerified = TRANSINFO_CV_PIN
        Signature = TRANSINFO_CV_SIGNATURE
        PinAndSignature = TRANSINFO_CV_PINANDSIGNATURE
        CardholderDevice = TRANSINFO_CV_CARDHOLDERDEVICE
    End Enum

    <System.Runtime.InteropServices.ComVisible(True)>
    Enum TRANSINFO_CVVRESULT
        ''' <summary>
        ''' The base values run 0 to 3. The short names NoResult, Matched, NotMatched and NotChecked
        ''' also appear in the AVS enum with the same numbers, but the two enums are separate types.
        ''' </summary>
        TRANSINFO_CVV_NOCVVRESULT
        TRANSINFO_CVV_CVVMATCHED
        TRANSINFO_CVV_CVVNOTMATCH
        TRANSINFO_CVV_CVVNOTCHECKED
        ' Aliases of 002 (tester forms)
        CVVRESULT_NONE = TRANSINFO_CVV_NOCVVRESULT
        CVVRESULT_CVVMATCHED = TRANSINFO_CVV_CVVMATCHED
        CVVRESULT_CVVNOTMATCHED = TRANSINFO_CVV_CVVNOTMATCH
        CVVRESULT_CVVNOTCHECKED = TRANSINFO_CVV_CVVNOTCHECKED
        NoResult = TRANSINFO_CVV_NOCVVRESULT
        Matched = TRANSINFO_CVV_CVVMATCHED
        NotMatched = TRANSINFO_CVV_CVVNOTMATCH
        NotChecked = TRANSINFO_CVV_CVVNOTCHECKED
    End Enum

    <System.Runtime.InteropServices.ComVisible(True)>
    Enum TRANSINFO_DATAENTRYMETHOD
        ''' <summary>
        ''' TRANSINFO_DE_NONE is 0. It has a DATAENTRYMETHOD_NONE alias but no short alias, unlike
        ''' Keyed (1) through Tapped (4).
        ''' </summary>
        TRANSINFO_DE_NONE
        TRANSINFO_DE_KEYED
        TRANSINFO_DE_SWIPED
        TRANSINFO_DE_CHIP
        TRANSINFO_DE_TAPPED
        ' Aliases of 002 (tester forms)
        DATAENTRYMETHOD_NONE = TRANSINFO_DE_NONE
        DATAENTRYMETHOD_KEYED = TRANSINFO_DE_KEYED
        DATAENTRYMETHOD_SWIPED = TRANSINFO_DE_SWIPED
        TRANSACTIONINFO_DATAENTRYMETHOD_CHIP = TRANSINFO_DE_CHIP
        TRANSACTIONINFO_DATAENTRYMETHOD_TAPPED = TRANSINFO_DE_TAPPED
        Keyed = TRANSINFO_DE_KEYED
        Swiped = TRANSINFO_DE_SWIPED
        Chipped = TRANSINFO_DE_CHIP
        Tapped = TRANSINFO_DE_TAPPED
    End Enum

    <System.Runtime.InteropServices.ComVisible(True)>
    Enum TRANSINFO_RESPONSECODE
        TRANSINFO_RC_NONE
        TRANSINFO_RC_AUTHORISED
        TRANSINFO_RC_DECLINED
        TRANSINFO_RC_CANCELLED
        TRANSINFO_RC_REFERRED
        ' Aliases of 002 (tester forms)
        RESPONSECODE_NONE = TRANSINFO_RC_NONE
        ''' <summary>
        ''' RESPONSECODE_ACCEPTED maps to TRANSINFO_RC_AUTHORISED, so an accepted response and an
        ''' authorised one are the same code, 1.
        ''' </summary>
        RESPONSECODE_ACCEPTED = TRANSINFO_RC_AUTHORISED
        RESPONSECODE_DECLINED = TRANSINFO_RC_DECLINED
        RESPONSECODE_CANCELLED = TRANSINFO_RC_CANCELLED
        RESPONSECODE_REFERRED = TRANSINFO_RC_REFERRED
        ''' <summary>
        ''' These two names are further aliases: TRANSINFO_authorise equals 1, the same as
        ''' Authorised, and TRANSINFO_ReferredAuthorise equals 4, the same as Referred.
        ''' </summary>
        TRANSINFO_authorise = TRANSINFO_RC_AUTHORISED
        TRANSINFO_ReferredAuthorise = TRANSINFO_RC_REFERRED
        Authorised = TRANSINFO_RC_AUTHORISED
        Declined = TRANSINFO_RC_DECLINED
        Cancelled = TRANSINFO_RC_CANCELLED
        Referred = TRANSINFO_RC_REFERRED
    End Enum
    ''' <summary>
    ''' String fields start as empty strings rather than Nothing, so an untouched instance returns
    ''' "" for them. The setters do not check for Nothing, so a caller can still store it.
    ''' </summary>
    Private _authorisationCode As String = ""
    ''' <summary>
    ''' Amounts, the reference number and the mileage are plain Integer fields with no range or sign
    ''' check; any scale convention belongs to the code that fills them.
    ''' </summary>
    Private _transactionRefNo As Integer = 0
    Private _transactionAmount As Integer = 0
    Private _cashbackAmount As Integer = 0
    Private _gratuityAmount As Integer = 0
    ''' <summary>
    ''' Enum fields have no initializer, so they start at 0, the first member of each type:
    ''' TRANSINFO_RC_NONE, TRANSINFO_CV_NONE, TRANSINFO_DE_NONE, TRANSINFO_CC_CREDITDEBIT,
    ''' TRANSINFO_CVV_NOCVVRESULT and TRANSINFO_CVV_NOAVSRESULT.
    ''' </summary>
    Private _responseCode As TRANSINFO_RESPONSECODE
    ''' <summary>
    ''' The first and last PAN digits are two separate strings. Nothing checks that they are 6 and 4
    ''' characters long, or that they agree with _panLength.
    ''' </summary>
    Private _panFirst6Digits As String = ""
    Private _panLast4Digits As String = ""
    Private _schemeName As String = ""
    Private _emvAppicationLabel As String = ""
    Private _emvAppicationId As String = ""
    Private _merchantNo As String = ""
    Private _terminalID As String = ""
    Private _currencyCode As String = ""
    Private _customerVerification As TRANSINFO_CUSTOMERVERIFICATION
    Private _dataEntryMethod As TRANSINFO_DATAENTRYMETHOD
    Private _cardClass As TRANSINFO_CARDCLASS
    Private _fuelBunkerCard As Boolean = False
    Private _printFuelBunkerTotal As Boolean = False
    Private _customerMileage As Integer = 0
    Private _customerRegNo As String = ""
    Private _customerReceipt As String = ""
    Private _token As String = ""
    Private _taxfreeElligible As Boolean = False
    Private _cvvResult As TRANSINFO_CVVRESULT
    Private _avsResult As TRANSINFO_AVSRESULT
    Private _panLength As Integer = 0
    ''' <summary>
    ''' The DCC currency, exchange rate, DCC amount and DCC gratuity are strings, unlike the Integer
    ''' amounts. They are stored exactly as the producer formatted them and are never parsed here.
    ''' </summary>
    Private _dccCurrencyCode As String = ""
    Private _exchangeRate As String = ""
    Private _dccAmount As String = ""
    Private _cardHolderName As String = ""
    Private _disallowedFuelProducts As String = ""
    Private _trackingToken As String = ""
    Private _donationAmount As Integer = 0
    Private _transRRN As String = ""
    Private _dccGratuityAmount As String = ""

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property AuthorisationCode As String
        Get
            Return _authorisationCode
        End Get
        Set(value As String)
            _authorisationCode = value
        End Set
    End Property

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property TransactionRefNo As Integer
        Get
            Return _transactionRefNo
        End Get
        Set(value As Integer)
            _transactionRefNo = value
        End Set
    End Property

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property ResponseCode As TRANSINFO_RESPONSECODE
        Get
            ' This property returns TRANSINFO_RC_NONE until it is set, so a reader cannot tell an
            ' unset instance from an explicit "none" response.
            Return _responseCode
        End Get
        Set(value As TRANSINFO_RESPONSECODE)
            _responseCode = value
        End Set
    End Property

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property PanFirst6Digits As String
        Get
            Return _panFirst6Digits
        End Get
        Set(value As String)
            _panFirst6Digits = value
        End Set
    End Property

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property PanLast4Digits As String
        Get
            Return _panLast4Digits
        End Get
        Set(value As String)
            _panLast4Digits = value
        End Set
    End Property

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property SchemeName As String
        Get
            Return _schemeName
        End Get
        Set(value As String)
            _schemeName = value
        End Set
    End Property
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property EmvAppicationLabel As String
        Get
            Return _emvAppicationLabel
        End Get
        Set(value As String)
            _emvAppicationLabel = value
        End Set
    End Property

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property EmvAppicationId As String
        Get
            Return _emvAppicationId
        End Get
        Set(value As String)
            _emvAppicationId = value
        End Set
    End Property

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property MerchantNo As String
        Get
            Return _merchantNo
        End Get
        Set(value As String)
            _merchantNo = value
        End Set
    End Property

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property TerminalId As String
        Get
            Return _terminalID
        End Get
        Set(value As String)
            _terminalID = value
        End Set
    End Property

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property CurrencyCode As String
        Get
            Return _currencyCode
        End Get
        Set(value As String)
            _currencyCode = value
        End Set
    End Property

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property CustomerVerification As TRANSINFO_CUSTOMERVERIFICATION
        Get
            Return _customerVerification
        End Get
        Set(value As TRANSINFO_CUSTOMERVERIFICATION)
            _customerVerification = value
        End Set
    End Property

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property CashbackAmount As Integer
        Get
            Return _cashbackAmount
        End Get
        Set(value As Integer)
            _cashbackAmount = value
        End Set
    End Property

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property GratuityAmount As Integer
        Get
            Return _gratuityAmount
        End Get
        Set(value As Integer)
            _gratuityAmount = value
        End Set
    End Property

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property TransactionAmount As Integer
        Get
            Return _transactionAmount
        End Get
        Set(value As Integer)
            _transactionAmount = value
        End Set
    End Property

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property DataEntryMethod As TRANSINFO_DATAENTRYMETHOD
        Get
            Return _dataEntryMethod
        End Get
        Set(value As TRANSINFO_DATAENTRYMETHOD)
            _dataEntryMethod = value
        End Set
    End Property

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property CardClass As TRANSINFO_CARDCLASS
        Get
            ' An unset instance reports credit/debit because that member is 0. FuelBunkerCard and
            ' the other fuel fields are separate values, and nothing keeps them in step with this
            ' setting.
            Return _cardClass
        End Get
        Set(value As TRANSINFO_CARDCLASS)
            _cardClass = value
        End Set
    End Property

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property FuelBunkerCard As Boolean
        Get
            Return _fuelBunkerCard
        End Get
        Set(value As Boolean)
            _fuelBunkerCard = value
        End Set
    End Property

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property PrintFuelBunkerTotal As Boolean
        Get
            Return _printFuelBunkerTotal
        End Get
        Set(value As Boolean)
            _printFuelBunkerTotal = value
        End Set
    End Property

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property CustomerMileage As Integer
        Get
            Return _customerMileage
        End Get
        Set(value As Integer)
            _customerMileage = value
        End Set
    End Property

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property CustomerRegNo As String
        Get
            Return _customerRegNo
        End Get
        Set(value As String)
            _customerRegNo = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike most properties here, CustomerReceipt has no explicit ComVisible attribute; the same
    ''' is true of TrackingToken and TransRRN.
    ''' </summary>
    Public Property CustomerReceipt As String
        Get
            Return _customerReceipt
        End Get
        Set(value As String)
            _customerReceipt = value
        End Set
    End Property

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property Token As String
        Get
            Return _token
        End Get
        Set(value As String)
            _token = value
        End Set
    End Property

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property TaxfreeElligible As Boolean
        Get
            Return _taxfreeElligible
        End Get
        Set(value As Boolean)
            _taxfreeElligible = value
        End Set
    End Property
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property CvvResult As TRANSINFO_CVVRESULT
        Get
            Return _cvvResult
        End Get
        Set(value As TRANSINFO_CVVRESULT)
            _cvvResult = value
        End Set
    End Property
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property AvsResuklt As TRANSINFO_AVSRESULT
        Get
            Return _avsResult
        End Get
        Set(value As TRANSINFO_AVSRESULT)
            _avsResult = value
        End Set
    End Property
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property DccCurrencyCode As String
        Get
            Return _dccCurrencyCode
        End Get
        Set(value As String)
            _dccCurrencyCode = value
        End Set
    End Property

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property DccAmount As String
        Get
            Return _dccAmount
        End Get
        Set(value As String)
            _dccAmount = value
        End Set
    End Property
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property ExchangeRate As String
        Get
            Return _exchangeRate
        End Get
        Set(value As String)
            _exchangeRate = value
        End Set
    End Property
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property PanLength As Integer
        Get
            ' This value is stored independently of PanFirst6Digits and PanLast4Digits and is
            ' never derived from those strings.
            Return _panLength
        End Get
        Set(value As Integer)
            _panLength = value
        End Set
    End Property

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property CardHolderName As String
        Get
            Return _cardHolderName
        End Get
        Set(value As String)
            _cardHolderName = value
        End Set
    End Property

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property DisallowedFuelProducts As String
        Get
            ' The value is held as one string; any list format inside it is set by whoever assigns
            ' it and is not split or checked here.
            Return _disallowedFuelProducts
        End Get
        Set(value As String)
            _disallowedFuelProducts = value
        End Set
    End Property

    Public Property TrackingToken As String
        Get
            Return _trackingToken
        End Get
        Set(value As String)
            _trackingToken = value
        End Set
    End Property

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property DonationAmount As Integer
        Get
            Return _donationAmount
        End Get
        Set(value As Integer)
            _donationAmount = value
        End Set
    End Property

    Public Property TransRRN As String
        Get
            Return _transRRN
        End Get
        Set(value As String)
            _transRRN = value
        End Set
    End Property

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Property DccGratuityAmount As String
        Get
            Return _dccGratuityAmount
        End Get
        Set(value As String)
            ' This value is a string alongside DccAmount, kept separate from the Integer
            ' GratuityAmount with no conversion between the two.
            _dccGratuityAmount = value
        End Set
    End Property

End Class
