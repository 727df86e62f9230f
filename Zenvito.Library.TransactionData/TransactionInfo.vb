' Holds the state of one card payment as it passes between callers and the payment processing
' code: card and entry data, amounts and currencies, authorisation results, EMV values, DCC,
' tax-free, e-commerce and fuel details, and the receipts that come back. Configuration calls fill
' bit masks and a currency list that the later checks and calculations read, so they must run
' first. Those calls are AddTransactionType, AddAllowedCurrency, AddDataFieldRequirement,
' SetReferenceTextAsNumeric and AddDccInformation. The readers are ValidateObject,
' CalculateDccAmount, GetFormattedAmount and GetBaseCurrencyExponent. Many enums carry alias
' members, so each caller's own name for a value resolves to the same number. Tax-free helpers
' derive VAT, fees, refunds, a check-digited form number and a product string from stored amounts,
' and the three decoded-receipt functions share one decoder that can decompress and reformat
' rendered receipt text.
Imports Zenvito.Library.Common

''' <summary>
''' There is no constructor, so a New instance starts from the field initialisers: a keyed,
''' customer-not-present sale with no allowed transaction types, no allowed currencies and no data
''' field requirements. ValidateObject with authorisation checks rejects such an object until the
''' configuration methods have run.
''' </summary>
Public Class TransactionInfo

    ''' <summary>
    ''' The five primary states take 0 to 4 by position. Every alias below reuses one of those
    ''' numbers, so a stored value cannot tell which name a caller used, and an Enum name lookup of
    ''' a shared value may return any of its names. ToString writes a line for four of them and none
    ''' for StandinAuthorised.
    ''' </summary>
    Public Enum AuthorisationSource
        NoAuthorisationSource
        OnlineAuthorised
        LocalAuthorised
        VoiceAuthorised
        StandinAuthorised
        ' The callers' other names
        Online = OnlineAuthorised
        Acquirer = OnlineAuthorised
        TorlalorMSP = OnlineAuthorised
        AS_PAYROUTER = OnlineAuthorised
        Offline = LocalAuthorised
        Manual = LocalAuthorised
        Guardian_OffLine = LocalAuthorised
        Host_OffLine = StandinAuthorised
        VoiceAuth = VoiceAuthorised
        V = VoiceAuthorised
        AUTHSOURCE_NOTAUTHORISED = NoAuthorisationSource
    End Enum

    ''' <summary>
    ''' The five primary results take 0 to 4 by position and the alias groups only rename them.
    ''' AvsNotPerfomed and AvsNoAlgorithm both land on AvsNotChecked, so anyone reading
    ''' AvsCheckResult sees one "not checked" value for either cause.
    ''' </summary>
    Public Enum AvsResult
        NoAvsResult
        AvsMatched
        AvsNotMatched
        AvsNotChecked
        AvsPartialMatch
        ' The callers' other names
        AvsNoResult = NoAvsResult
        AvsMatch = AvsMatched
        AvsNoMatch = AvsNotMatched
        AvsNotPerfomed = AvsNotChecked
        AvsNoAlgorithm = AvsNotChecked
        ' 004's names
        eMatched = AvsMatched
        eNotMatched = AvsNotMatched
        eNotChecked = AvsNotChecked
        ePartiallyMatched = AvsPartialMatch
    End Enum

    ''' <summary>
    ''' Values 0 to 2 by position; the field of this type starts at NOT_SPECIFIED, and only the
    ''' CardOnFileTransactionInitiatedBy setter changes it.
    ''' </summary>
    Public Enum CARD_ON_FILE_TRANS_INITIATED_BY
        NOT_SPECIFIED
        MERCHANT_INITIATED
        CUSTOMER_INITIATED
    End Enum

    ''' <summary>
    ''' CreditCard to Other take 0 to 5 by position and Commercial is pinned at 6, so inserting a
    ''' member before Other would collide with it unless the explicit value moves too. ToString
    ''' names the first five and prints "Unknown" for Other, Commercial and anything else.
    ''' </summary>
    Public Enum CardClass
        CreditCard
        DebitCard
        FuelCard
        GiftCard
        LoyaltyCard
        Other
        Commercial = 6
        ' The callers' other names
        CC_CREDIT_CARD = CreditCard
        NonFuel = CreditCard
        CC_DEBIT_CARD = DebitCard
        DebitOrChequeCard = DebitCard
        CC_FUEL_CARD = FuelCard
        CARDCLASS_FUEL = FuelCard
        Fuel = FuelCard
        FleetCard = FuelCard
        FoodStampCard = Other
        TicketRetrieval = Other
        ReaderlessConsumerInputs = Other
        TokenOnly = Other
        NotDefined = Other
        Unknown = Other
        ' 004's names; Taxonly is its name for any card that is not a fuel card
        eCreditCard = CreditCard
        eDebitCard = DebitCard
        eFuelCard = FuelCard
        eGiftCard = GiftCard
        eLoyaltyCard = LoyaltyCard
        Taxonly = CreditCard
    End Enum

    ''' <summary>
    ''' Numbered 0 to 4 by position. CardOnFileIndicator starts at NotCardOnFile and is stored as
    ''' given, with no check against TransactionMode or CARD_ON_FILE_TRANS_INITIATED_BY.
    ''' </summary>
    Public Enum CardOnFile
        NotCardOnFile
        InitialTransactionFutureRecurring
        InitialTransactionFutureAdhoc
        RecurringTransaction
        AdhocTransaction
    End Enum

    ''' <summary>
    ''' NoVerification to CardHolderDevice take 0 to 4 by position, and the two after are pinned at
    ''' 5 and 6 so they stay put if members move. The field of this type has no initialiser, so it
    ''' starts at 0, NoVerification. ToString prints a line only for none, signature, PIN, and PIN
    ''' with signature.
    ''' </summary>
    Public Enum CustomerVerification
        NoVerification
        SignatureVerification
        PinVerification
        PinAndSignature
        CardHolderDevice
        ManualVerification = 5
        ' Verified by a card validation code (PayRouter's CVM verification)
        CardValidationMethod = 6
        ' The callers' other names
        None = NoVerification
        NoCVM = NoVerification
        NotAsked = NoVerification
        CVM_NONE = NoVerification
        CVM_UNKNOWN = NoVerification
        Signature = SignatureVerification
        CVM_SIGNATURE = SignatureVerification
        CV_SIGNATURE = SignatureVerification
        CustomerVerifiedBySignature = SignatureVerification
        CARDVERIFIED_BYSIGNATURE = SignatureVerification
        PIN = PinVerification
        CVM_PIN = PinVerification
        Pinpad_PinEntry = PinVerification
        CustomerVerifiedByPIN = PinVerification
        CARDVERIFIED_PIN = PinVerification
        SignatureAndPin = PinAndSignature
        CustomerVerifiedByPINAndSignature = PinAndSignature
        CARDVERIFIED_PIN_SIGNATURE = PinAndSignature
        Device = CardHolderDevice
        CVM_CDCVM = CardHolderDevice
        CARDVERIFIED_CARDHOLDER_DEVICE = CardHolderDevice
        CV_MANUAL = ManualVerification
        ' 004's names
        eNoVerification = NoVerification
        ePin = PinVerification
        eSignature = SignatureVerification
        ePinAndSignature = PinAndSignature
        eCardholderDevice = CardHolderDevice
    End Enum

    ''' <summary>
    ''' Four results numbered 0 to 3. The aliases fold "not processed" and "no algorithm" into
    ''' Cv2NotChecked, the value ToString reports as "CV2 Result=Not Checked".
    ''' </summary>
    Public Enum Cv2Result
        NoCv2Result
        Cv2Matched
        Cv2NotMatched
        Cv2NotChecked
        ' The callers' other names
        Cv2Match = Cv2Matched
        Cv2NoMatch = Cv2NotMatched
        Cv2NotProcessed = Cv2NotChecked
        Cv2NoAlgorithm = Cv2NotChecked
        ' 004's names
        eMatched = Cv2Matched
        eNotMatched = Cv2NotMatched
        eNotChecked = Cv2NotChecked
    End Enum

    ''' <summary>
    ''' Values are single bits, so several can share the start-transaction mask, while DataEntry
    ''' holds exactly one. Unknown is 0: adding it to the mask changes nothing because 0 And
    ''' anything is 0, so IsStartTransactionDataEntryTypeAllowed(Unknown) is always False.
    ''' </summary>
    Public Enum DataEntryType
        Unknown = 0
        Keyed = 1
        Swiped = 2
        Chipped = 4
        Tapped = 8
        ' Prompts PayRouter offers at the start of a transaction (start-transaction mask only)
        Tip = 16
        Name = 32
        Message = 64
        LoyaltyCardSwipe = 128
        ' The callers' other names
        None = Unknown
        DE_KEYED = Keyed
        DATAENTRY_KEYED = Keyed
        DET_KEYED = Keyed
        EntryTypeKeyed = Keyed
        KeyEntered = Keyed
        Key = Keyed
        Manual = Keyed
        ManualCardEntry = Keyed
        Ecommerce = Keyed
        Credential_On_File = Keyed
        DE_SWIPED = Swiped
        DATAENTRY_SWIPE = Swiped
        DATAENTRY_SWIPED = Swiped
        DATAENTRY_SWIPED_WITHPIN = Swiped
        DET_SWIPED = Swiped
        EntryTypeSwiped = Swiped
        Swipe = Swiped
        SwipeCardEntry = Swiped
        Mag_Stripe = Swiped
        Magnetic_Stripe = Swiped
        Track2 = Swiped
        DE_CHIP = Chipped
        DATAENTRY_CHIP = Chipped
        DET_CHIP_AND_PIN = Chipped
        EntryTypeChipAndPin = Chipped
        Chipped_and_pinned = Chipped
        ChipPin = Chipped
        Emv = Chipped
        Emv_Chip = Chipped
        Contactless = Tapped
        DE_CONTACTLESS = Tapped
        DATAENTRY_CONTACTLESS = Tapped
        DATAENTRY_TAPPED = Tapped
        DET_CONTACTLESS = Tapped
        EntryTypeContactless = Tapped
        PosTapped = Tapped
        Wave = Tapped
        ' 004's names; a silent swipe is a swipe
        eKeyed = Keyed
        eSwiped = Swiped
        eSilentSwiped = Swiped
        MagStripe = Swiped
        eICCChip = Chipped
        InsertedChip = Chipped
        eCTLSTapped = Tapped
        ContactlessOrRFID = Tapped
    End Enum

    ''' <summary>
    ''' NoTokenAction to GetMiddleDigits take 0 to 4 by position and AllocateCVVToken is pinned at
    ''' 5. CardTokenAction and TokenCardAction both read and write the one field of this type.
    ''' ToString names four actions and prints no line for GetMiddleDigits or AllocateCVVToken.
    ''' </summary>
    Public Enum TokenAction
        NoTokenAction
        AddCardNumber
        LookupToken
        DeleteToken
        GetMiddleDigits

        AllocateCVVToken = 5
        ' The callers' other names
        AllocateToken = AddCardNumber
        TOKENACTION_NEWCARD = AddCardNumber
        ''' <summary>
        ''' Square brackets let the keyword Get serve as a member name; it is the same value as
        ''' AddCardNumber, 1.
        ''' </summary>
        [Get] = AddCardNumber
        DeallocateToken = DeleteToken
    End Enum

    ''' <summary>
    ''' Bit flags kept in _transactionFeatures: 4, 8, 256 and &amp;H800 (2048). DeliveryNote is the
    ''' same bit as DeliveryNoteOnReceipt, and neither is tied to the separate DeliveryNote Boolean
    ''' property.
    ''' </summary>
    Public Enum TransactionFeatures
        SCATransaction = 4
        SCASupportAlwaysOn = 8
        CancelPreAuth = 256
        DeliveryNoteOnReceipt = &H800
        DeliveryNote = DeliveryNoteOnReceipt
    End Enum

    ''' <summary>
    ''' The numbers look like flags, but TransMode holds a single value that ValidateObject and
    ''' ToString compare with "=". Unknown is written out of order but pinned to 0, so its position
    ''' does not matter. ToString prints only the customer present, customer not present, continuous
    ''' authority and e-commerce modes.
    ''' </summary>
    Public Enum TransactionMode
        CustomerNotPresent = 1
        CustomerPresent = 2
        ECommerce = 4
        ContinuousAuthority = 8
        Unknown = 0
        Contactless = 16
        TokeniseCard = 32
        ' The callers' other names
        CardNotPresent = CustomerNotPresent
        KEY = CustomerNotPresent
        MailOrder = CustomerNotPresent
        Phone = CustomerNotPresent
        PR_TRANS_MOTO = CustomerNotPresent
        TM_MOTO = CustomerNotPresent
        TM_MANUALENTRY = CustomerNotPresent
        TRANS_MODE_CUST_NOT_IN_ATTENDANCE = CustomerNotPresent
        ' MANUAL is key entry on the PED with the customer there (027 FullyIntegratedTransaction)
        MANUAL = CustomerPresent
        Normal = CustomerPresent
        Sale = CustomerPresent
        Emv = CustomerPresent
        EFT = CustomerPresent
        AttendedRetail = CustomerPresent
        PR_TRANS_SECOND = CustomerPresent
        TM_PRESENT = CustomerPresent
        TM_MANUAL = CustomerPresent
        TM_PED = CustomerPresent
        TM_EMBEDDED = CustomerPresent
        TRANS_MODE_CUST_IN_ATTENDANCE = CustomerPresent
        TM_CONTACTLESS = Contactless
        TM_ECOMMERCE = ECommerce
        TM_CONTINUOUSAUTHORITY = ContinuousAuthority
        ' 004 IfsfGuardianProcessor sends mode "E" for it, which 027 reads as e-commerce
        SaleOrRefundFromECR = ECommerce
        ' 004 TaxfreeHook's mode for a tax-free form operation, done with the customer at the till
        TFOperationRequest = CustomerPresent
    End Enum

    ''' <summary>
    ''' Bit flags kept in _transactionSetting by AddTransactionSettings. The TransactionSettings
    ''' property reports only one of them, by a fixed priority.
    ''' </summary>
    Public Enum TransactionSetting
        SCAReInsert = 1
        SCAReTap = 2
        SCAReInserOrSwipe = 4
    End Enum

    ''' <summary>
    ''' The seven primary states take 0 to 6 by position and POSTSUBMISSION_AUTHORISED is pinned at
    ''' 7. ToString writes a line only for authorised, cancelled, declined, no state and referred,
    ''' so Unconfirmed, ErrorTransaction and 7 leave no "Transaction State" line.
    ''' </summary>
    Public Enum TransactionState
        NoTransactionState
        Authorised
        Referred
        Declined
        Cancelled
        Unconfirmed
        ErrorTransaction
        ' Already submitted by the gateway, so a void reprints it rather than cancelling it (027
        ' VoidTransaction); no processor here reports it
        POSTSUBMISSION_AUTHORISED = 7
        ' The callers' other names
        None = NoTransactionState
        NotProcessed = NoTransactionState
        TRANSTATE_NONE = NoTransactionState
        TRANSTATE_UNKNONWN = NoTransactionState
        Approved = Authorised
        TransactionApproved = Authorised
        TransactionSuccessful = Authorised
        Successful = Authorised
        OK = Authorised
        Accepted = Authorised
        Refunded = Authorised
        Complete = Authorised
        Completed = Authorised
        TS_ACCEPTED = Authorised
        tsAUTHORISED = Authorised
        TRANSTATE_AUTHORISED = Authorised
        TRANSACTIONSTATE_AUTHORISED = Authorised
        TransactionReferred = Referred
        TS_REFERRAL = Referred
        TRANSTATE_REFERRED = Referred
        TRANSACTIONSTATE_REFER = Referred
        TransactionDeclined = Declined
        NotApproved = Declined
        Refused = Declined
        tsREJECTED = Declined
        TS_DECLINED = Declined
        TS_BLOCKED = Declined
        TRANSTATE_DECLINED = Declined
        TRANSACTIONSTATE_DECLINED = Declined
        TransactionCancelled = Cancelled
        TransactionAborted = Cancelled
        VoidedCancelled = Cancelled
        Voided = Cancelled
        TS_CANCELLED = Cancelled
        TRANSTATE_CANCELLED = Cancelled
        TransactionError = ErrorTransaction
        [Error] = ErrorTransaction
        Failed = ErrorTransaction
        SystemFailure = ErrorTransaction
        CommsFailure = ErrorTransaction
        TransactionNoConnection = ErrorTransaction
        ' 004 IfsfGuardianProcessor's names: a void committed to the host is authorised; it sets
        ' Unknown for response code D and AwaitingVoid for C, which 027 sends for cancelled and
        ' not approved transactions
        CommittedToHostStatus = Authorised
        Unknown = Cancelled
        AwaitingVoid = Declined
    End Enum

    ''' <summary>
    ''' Each primary member is a distinct power of two, from 1 (2^0) to 536870912 (2^29), so any set
    ''' of them fits in _allowedTransactionTypes, an Integer. One more bit, 2^30, would still fit,
    ''' but 2^31 exceeds Integer. TransType itself holds one value at a time.
    ''' </summary>
    Public Enum TransactionType
        Sale = 1
        Refund = 2
        PreauthSale = 4
        FinalSale = 8
        PreauthRefund = 16
        FinalRefund = 32
        SaleWithCash = 64
        CashAdvance = 128
        PreauthSalePartial = 256
        FinalSaleAdvise = 512
        AccountVerification = 1024
        BalanceEnquiry = 2048
        ' PayRouter's other transaction types
        RefundVoid = 4096
        Void = 8192
        Activate = 16384
        Registration = 32768
        TopUp = 65536
        LoadReversal = 131072
        Background = 262144
        InstalmentPayment = 524288
        RecurringPayment = 1048576
        CreditAuthorisation = 2097152
        PartialRefund = 4194304
        OpenTab = 8388608
        TerminalPartPay = 16777216
        ChequeGuaranteeCardCheck = 33554432
        ChequeWithCard = 67108864
        CreditPurchase = 134217728
        GetCardType = 268435456
        VoucherPurchase = 536870912
        ' The callers' other names
        Purchase = Sale
        purchaseSale = Sale
        purchaseSaleWithMerchantCategorySupplement = Sale
        ttSALE = Sale
        TT_SALE = Sale
        TT_SALEWITHECR = Sale
        TRAN_SALE = Sale
        TRANS_TYPE_CR_PAYMENT = Sale
        StoredCredentialSale = Sale
        TT_REFUND = Refund
        TRAN_REFUND = Refund
        TRANS_TYPE_CR_REFUND = Refund
        refundcomplete = Refund
        ReferencedRefund = Refund
        MoneySend = Refund
        StoredCredentialMoneySend = Refund
        CreditReceiptVoucher = Refund
        ' 027 FullyIntegratedTransaction treats these three as refunds (registrations/refunds with
        ' a merchant reference for the cheque ones)
        TRAN_CHQCSREF = Refund
        TRAN_CHQREFIDENT = Refund
        TRAN_PSSREFUND = Refund
        TRAN_CHQCS = AccountVerification
        PreAuth = PreauthSale
        PreAuthorisation = PreauthSale
        Authorisation = PreauthSale
        Auth = PreauthSale
        StoredCredentialAuth = PreauthSale
        TT_PREAUTH = PreauthSale
        TRANS_TYPE_CR_PREAUTH = PreauthSale
        PreAuthPartial = PreauthSalePartial
        TT_PREAUTHPARTIAL = PreauthSalePartial
        TRANS_TYPE_CR_PREAUTH_PARTIAL = PreauthSalePartial
        Completion = FinalSale
        Payment = FinalSale
        PreAuthCompletion = FinalSale
        EmvTransactionCapture = FinalSale
        TT_FINALAUTH = FinalSale
        TRANS_TYPE_CR_FINAL_AUTH = FinalSale
        FinalSaleAdvice = FinalSaleAdvise
        Gratuity = FinalSaleAdvise
        TT_FINALAUTHADVISE = FinalSaleAdvise
        TRANS_TYPE_CR_FINAL_AUTH_ADVISE = FinalSaleAdvise
        purchaseWithCashback = SaleWithCash
        CashNoSurcharge = SaleWithCash
        CashOut = SaleWithCash
        ShowCashBack = SaleWithCash
        TRAN_CASHONLY = SaleWithCash
        TRANSACTIONTYPE_CASHBACK = SaleWithCash
        TT_SALEWITHCASH = SaleWithCash
        TRANS_TYPE_DR_PAYMENT_WITH_CASHOUT = SaleWithCash
        ' 027 AndroidIFSFProcessor adds Purchase to CashBack to get a sale with cash
        CashBack = SaleWithCash - Sale
        CardCheck = AccountVerification
        CardValidationCheck = AccountVerification
        ZeroValueAuthorisation = AccountVerification
        TT_ACCOUNTVERIFICATION = AccountVerification
        TRANS_TYPE_DR_ACCOUNT_VERIFICATION = AccountVerification
        CardBalance = BalanceEnquiry
        CheckBalance = BalanceEnquiry
        TRAN_FUEL_BAL_ENQ = BalanceEnquiry
        Cancellation = Void
        PreAuthCancellation = Void
        ChequeAuthorisation = ChequeGuaranteeCardCheck
        ' 004's names: a completion, a cancellation (void), and the sale-like types whose
        ' pump details it logs
        Preauth_Complete = FinalSale
        PreauthorisationCompletion = FinalSale
        AuthorisationOnly = PreauthSale
        Cancelled = Void
        LoyaltyRedemptionOnly = Sale
        TaxfreeTransaction = Sale
    End Enum

    '
    ' data field requirement
    '
    Public Enum DataFieldRequirement
        DatafieldNotRequired
        DatafieldRequired
        DataFieldOptional
        ' The callers' other names
        NOT_REQUIRED = DatafieldNotRequired
        NotUsed = DatafieldNotRequired
        MANDATORY = DatafieldRequired
        [Optional] = DataFieldOptional
    End Enum

    ''' <summary>
    ''' Members are consecutive positions used only as Select Case keys in AddDataFieldRequirement
    ''' and GetDataFieldRequirement. The bit each field really uses comes from the Private constants
    ''' further down, so these numbers are not masks and must not be OR-ed together.
    ''' </summary>
    Public Enum DataFields
        '
        ' Card validation fields
        '
        ExpiryDate
        StartDate
        IssueNumber 
        Cv2Number
        PostalCode
        AddressDigits 
        '
        ' Reference text 1-4 fields
        '
        ReferenceText1
        ReferenceText2
        ReferenceText3
        ReferenceText4
        '
        ' Fuel data fields
        '
        RegistrationNumber
        OdometerReading
        SupplementaryId
        ProductRestriction
        Identity
        InterchangeDesignator
        VehicleCode
        DriverCode
        FuelClientReference
        '
        ' Add transaction info field
        '
        AdditionalInfo
        '
        ' Add in security fields
        '
        UnEncryptedId
        WorkOrder

        DriverCodeLongFormat
        VehicleCodeLongFormat
        ' Fields PayRouter can ask for that no prompt collects; they report as not required
        CardHolderName
        CustomerReferenceNumber
        FuelUserRegistration
        InvoiceNumber
        CostCentre
        ' The callers' other names
        EXPIRY_DATE = ExpiryDate
        START_DATE = StartDate
        ISSUE_NUMBER = IssueNumber
        CV2 = Cv2Number
        POSTAL_CODE = PostalCode
        PostCode = PostalCode
        ADDRESS_DIGITS = AddressDigits
        REFERENCE_1 = ReferenceText1
        REFERENCE_2 = ReferenceText2
        REFERENCE_3 = ReferenceText3
        REFERENCE_4 = ReferenceText4
        REGISTRATION_NUMBER = RegistrationNumber
        ODOMETER_READING = OdometerReading
        OdoHubo = OdometerReading
        SUPPLEMENTARY_ID = SupplementaryId
        FUEL_PRODUCT_RESTRICTION = ProductRestriction
        ' 027 asks "Check Driver ID?" and "Is international card?" for these two
        DRIVER_ID = Identity
        INTERNATIONAL_CARD = InterchangeDesignator
        VEHICLE_CODE = VehicleCode
        DRIVER_CODE = DriverCode
        FUEL_CLIENT_REFERENCE = FuelClientReference
        ADDITIONAL_INFO = AdditionalInfo
        UNENCRYPTED_ID = UnEncryptedId
        WORK_ORDER = WorkOrder
        ' 027 prompts these as a driver and a vehicle code and stores them there
        ORDER_ID = DriverCodeLongFormat
        VEHICLE_REGISTRATION = VehicleCodeLongFormat
    End Enum

    ''' <summary>
    ''' Keys for GetDccFieldValue; the primary members take 0 to 14 by position. Each alias resolves
    ''' to the same Case as its target, so ForeignAmount and DccFields_Amount both return the DCC
    ''' amount.
    ''' </summary>
    Public Enum DccFields
        ExchangeRate
        DccNarrative
        DccReceiptTrailor
        DccCurencyCode
        DccCurrencyName
        DccCurrencyExponent
        DccAmount
        DccFormattedAmount
        DccMargin
        DccRateSourceTimeStamp
        DccRateSource
        DccDisplayOptions
        DccRateDisplayDecimals
        DccMarkuptrailerText
        DccGratuityAmount
        ' The callers' other names
        DCCCurrencyCode = DccCurencyCode
        DccFields_CurrenyCode = DccCurencyCode
        ForeignCurrency = DccCurencyCode
        DCCConversionRate = ExchangeRate
        DccFields_FX = ExchangeRate
        DCCMarkup = DccMargin
        MarkupIndicator = DccDisplayOptions
        ForeignAmount = DccAmount
        DccFields_Amount = DccAmount
        ' 004's names
        eDccCurrencyCode = DccCurencyCode
        eDccTransactionAmount = DccAmount
        eDccExchangeRate = ExchangeRate
        eDccGratuityAmount = DccGratuityAmount
    End Enum

    ''' <summary>
    ''' Stored as a plain Integer in ResponseReason. There is no member with value 4, and nothing
    ''' here checks that a stored value is one of these.
    ''' </summary>
    Public Enum PRTRANSINFO_RESPONSE_REASON
        NONE = 0
        FALLFORWARDINSERT = 1
        INCORRECTIN = 2
        FALLFORWARDTAP = 3
        FALLFORWARDINSERTORSWIPE = 5
    End Enum

    ''' <summary>
    ''' 027 NonGuiTransaction's names for the ResponseReason of a referral, by the entry methods
    ''' each leaves: chip only, tap only, or chip and swipe.
    ''' </summary>
    Public Enum ReferralReason
        REFERRALREASON_NOSCHEME = PRTRANSINFO_RESPONSE_REASON.FALLFORWARDINSERT
        REFERRALREASON_SWIPE = PRTRANSINFO_RESPONSE_REASON.FALLFORWARDTAP
        REFERRALREASON_CHIP = PRTRANSINFO_RESPONSE_REASON.FALLFORWARDINSERTORSWIPE
        REFERRALREASON_CONTACTLESS = PRTRANSINFO_RESPONSE_REASON.FALLFORWARDINSERTORSWIPE
    End Enum

    ''' <summary>
    ''' Bit flags tested by IsDCCDisplayOptionsEnabled against the mask AddDccInformation stores. A
    ''' mask of 5 holds DisplayRateSource (1) and DisplayMarkup (4) but not PrintRateSource (2).
    ''' </summary>
    Public Enum DCCDisplayOptions
        DisplayRateSource = 1
        PrintRateSource = 2
        DisplayMarkup = 4
        PrintMarkup = 8
        DisplayEcbMessage = 16
        UserMargin = 32
        PrintEcbMessage = 64
    End Enum

    ''' <summary>
    ''' Bits 0 to 9 mark the six card-validation fields and the four reference texts as required, in
    ''' DataFields order. Each optional bit below is 1024 times its required partner:
    ''' ExpiryDateRequired 1 pairs with ExpiryDateOptional 1024, and ReferenceText4Required 512 with
    ''' ReferenceText4Optional 524288.
    ''' </summary>
    Private Const ExpiryDateRequired As Long = 1
    Private Const StartDateRequired As Long = 2
    Private Const IssueNumberRequired As Long = 4
    Private Const Cv2NumberRequired As Long = 8
    Private Const PostalCodeRequired As Long = 16
    Private Const AddressDigitsRequired As Long = 32
    Private Const ReferenceText1Required As Long = 64
    Private Const ReferenceText2Required As Long = 128
    Private Const ReferenceText3Required As Long = 256
    Private Const ReferenceText4Required As Long = 512
    '
    ' indicates data field is optional
    '
    Private Const ExpiryDateOptional As Long = 1024
    Private Const StartDateOptional As Long = 2048
    Private Const IssueNumberOptional As Long = 4096
    Private Const Cv2NumberOptional As Long = 8192
    Private Const PostalCodeOptional As Long = 16384
    Private Const AddressDigitsOptional As Long = 32768
    Private Const ReferenceText1Optional As Long = 65536
    Private Const ReferenceText2Optional As Long = 131072
    Private Const ReferenceText3Optional As Long = 262144
    Private Const ReferenceText4Optional As Long = 524288
    '
    ' Indicates if reference text value is numeric only
    '
    Private Const ReferenceText1NumericOnly As Long = 1048576
    Private Const ReferenceText2NumericOnly As Long = 2097152
    Private Const ReferenceText3NumericOnly As Long = 4194304
    Private Const ReferenceText4NumericOnly As Long = 8388608

    ''' <summary>
    ''' From bit 24 the fuel fields take adjacent required and optional pairs: RegistrationNumber at
    ''' 2^24 and 2^25, up to ProductRestriction at 2^36 and 2^37.
    ''' </summary>
    Private Const RegistrationNumberRequired As Long = 16777216
    Private Const RegistrationNumberOptional As Long = 33554432
    Private Const OdometerRequired As Long = 67108864
    Private Const OdometerOptional As Long = 134217728
    Private Const IdentityRequired As Long = 268435456
    Private Const IdentityOptional As Long = 536870912
    Private Const InterchangeDesignatorRequired As Long = 1073741824
    ''' <summary>
    ''' 2147483648 is 2^31, one past the largest Integer, so from here the L suffix keeps each
    ''' literal a Long. The whole mask is held in a Long for the same reason; an Integer could not
    ''' store these bits.
    ''' </summary>
    Private Const InterchangeDesignatorOptional As Long = 2147483648L
    Private Const VehicleCodeRequired As Long = 4294967296L
    Private Const VehicleCodeOptional As Long = 8589934592L
    Private Const DriverCodeRequired As Long = 17179869184L
    Private Const DriverCodeOptional As Long = 34359738368L
    Private Const ProductRestrictionRequired As Long = 68719476736L
    Private Const ProductRestrictionOptional As Long = 137438953472L
    ''' <summary>
    ''' From ClientReferenceRequired (2^38) on, fields have only a required bit.
    ''' AddDataFieldRequirement therefore drops an optional request for them, and
    ''' GetDataFieldRequirement can only report required or not required.
    ''' </summary>
    Private Const ClientReferenceRequired As Long = 274877906944L
    Private Const AdditionalInfoRequired As Long = 549755813888L
    '
    ' Security fields
    '
    Private Const UnEncryptedIdRequired As Long = 1099511627776L
    Private Const WorkOrderRequired As Long = 2199023255552L
    Private Const DriverCodeLongFormatRequired As Long = 4398046511104L
    Private Const VehicleCodeLongFormatRequired As Long = 8796093022208L

    ''' <summary>
    ''' Positions of the fields in the transaction record that 027 SerialiseTransInfo writes and
    ''' reads, in the order it writes them. Slots 2 and 30, 64 and 66 (the EMV terminal serial
    ''' number and transaction currency) and 89 to 91 and 95 hold no field.
    ''' </summary>
    Public Const DataEntryIndex As Integer = 0
    Public Const TransModeIndex As Integer = 1
    Public Const MaskedCardNumberIndex As Integer = 3
    Public Const TrackTwoDataIndex As Integer = 4
    Public Const TrackOneDataIndex As Integer = 5
    Public Const ExpiryDateIndex As Integer = 6
    Public Const IssueNoIndex As Integer = 7
    Public Const TransTypeIndex As Integer = 8
    Public Const TransAmountIndex As Integer = 9
    Public Const CashAmountIndex As Integer = 10
    Public Const TransStateIndex As Integer = 11
    Public Const AuthCodeIndex As Integer = 12
    Public Const AuthMessageIndex As Integer = 13
    Public Const TransRefIndex As Integer = 14
    Public Const ReferralPhoneNumIndex As Integer = 15
    Public Const AuthSourceIndex As Integer = 16
    Public Const TerminalIdIndex As Integer = 17
    Public Const MerchantNumIndex As Integer = 18
    Public Const CardSchemeIndex As Integer = 19
    Public Const CurrencyCodeIndex As Integer = 20
    Public Const ExchangeRateIndex As Integer = 21
    Public Const ConvertedAmountIndex As Integer = 22
    Public Const MarginRateIndex As Integer = 23
    Public Const ProviderScriptIndex As Integer = 24
    Public Const DccCurrencyCodeIndex As Integer = 25
    Public Const DccConversionRateIndex As Integer = 26
    Public Const DccMarkupIndex As Integer = 27
    Public Const ReferenceText1Index As Integer = 28
    Public Const ReferenceText2Index As Integer = 29
    Public Const ReceiptThisTerminalMerchIndex As Integer = 31
    Public Const ReceiptThisTerminalCustIndex As Integer = 32
    Public Const ReceiptThisTerminalMerchObscureDigitsLeftIndex As Integer = 33
    Public Const ReceiptThisTerminalMerchObscureDigitCountIndex As Integer = 34
    Public Const ReceiptThisTerminalMerchPrintExpiryDateIndex As Integer = 35
    Public Const ReceiptThisTerminalMerchPrintStartDateIndex As Integer = 36
    Public Const ReceiptThisTerminalMerchPrintIssueNumberIndex As Integer = 37
    Public Const ReceiptThisTerminalMerchPrintSignatureLineIndex As Integer = 38
    Public Const ReceiptThisTerminalMerchPrintGratuityIndex As Integer = 39
    Public Const ReceiptThisTerminalMerchSuppressCustNumIndex As Integer = 40
    Public Const ReceiptThisTerminalMerchPrintAuthSourceIndex As Integer = 41
    Public Const ReceiptThisTerminalCustObscureDigitsLeftIndex As Integer = 42
    Public Const ReceiptThisTerminalCustObscureDigitCountIndex As Integer = 43
    Public Const ReceiptThisTerminalCustPrintExpiryDateIndex As Integer = 44
    Public Const ReceiptThisTerminalCustPrintStartDateIndex As Integer = 45
    Public Const ReceiptThisTerminalCustPrintIssueNumberIndex As Integer = 46
    Public Const ReceiptThisTerminalCustPrintSignatureLineIndex As Integer = 47
    Public Const ReceiptThisTerminalCustPrintGratuityIndex As Integer = 48
    Public Const ReceiptThisTerminalCustSuppressCustNumIndex As Integer = 49
    Public Const ReceiptThisTerminalCustPrintAuthSourceIndex As Integer = 50
    Public Const GreaterReportNameIndex As Integer = 51
    Public Const GreaterReportIdIndex As Integer = 52
    Public Const ReportInfoDisplayModeIndex As Integer = 53
    Public Const ReferenceText3Index As Integer = 54
    Public Const ReferenceText4Index As Integer = 55
    Public Const OdometerMandatoryIndex As Integer = 56
    Public Const CustomerVerificationMethodIndex As Integer = 57
    Public Const ApplicationLabelIndex As Integer = 58
    Public Const ApplicationPreferredNameIndex As Integer = 59
    Public Const ApplicationLabelIndexIndex As Integer = 60
    Public Const TransactionCryptogramValueIndex As Integer = 61
    Public Const TerminalVerificationResultsIndex As Integer = 62
    Public Const TransactionResponseCodeIndex As Integer = 63
    Public Const EmvTransactionTypeIndex As Integer = 65
    Public Const Emv_Aip As Integer = 67
    Public Const Emv_Atc As Integer = 68
    Public Const Emv_UnpredictableNumber As Integer = 69
    Public Const Emv_Iad As Integer = 70
    Public Const Emv_Auc As Integer = 71
    Public Const Emv_Cid As Integer = 72
    Public Const Emv_Cvmr As Integer = 73
    Public Const Emv_AppVersion As Integer = 74
    Public Const Emv_Tsi As Integer = 75
    Public Const Emv_TerminalType As Integer = 76
    Public Const Emv_TerminalCapabilities As Integer = 77
    Public Const Emv_IacDenial As Integer = 78
    Public Const Emv_IacOnline As Integer = 79
    Public Const Emv_IacDefault As Integer = 80
    Public Const Emv_DfName As Integer = 81
    Public Const Emv_PanSequenceNumber As Integer = 82
    Public Const ObjectVersionNumberIndex As Integer = 83
    Public Const CvmStringIndex As Integer = 84
    Public Const InputModeIndex As Integer = 85
    Public Const CreditAmountIndex As Integer = 86
    Public Const BaseCurrencyExponentIndex As Integer = 87
    Public Const DccCurrencyExponentIndex As Integer = 88
    ''' <summary>
    ''' TransComplete, Odometer and the Emv_ names lack the Index suffix, but they are slots in the
    ''' same record as the other constants here.
    ''' </summary>
    Public Const TransComplete As Integer = 92
    Public Const Odometer As Integer = 93
    Public Const RegistrationNumberIndex As Integer = 94
    Public Const ClassificationIndex As Integer = 96
    Public Const DccMarkupIndicatorIndex As Integer = 97

    ''' <summary>
    ''' Chooses which rendered receipt field DecodeReceiptData reads. CustomerReceipt is reached
    ''' through Case Else, so any value other than the first two reads the customer receipt.
    ''' </summary>
    Private Enum EncodedReceiptType
        TaxfreeForm
        MerchantReceipt
        CustomerReceipt
    End Enum

    ''' <summary>
    ''' Numbered 0 to 6 by position; ToString prints a line for every member except
    ''' SecurityExempted.
    ''' </summary>
    Public Enum EcommerceSecurityAttempted
        NoSecurity
        SslSecurity
        VbvSecurity
        McSecureCodeSecurity
        SslVbvSecurity
        SslMcSecureCodeSecurity
        SecurityExempted
    End Enum

    ''' <summary>
    ''' Numbered 0 to 3 by position; ToString writes one line for each value.
    ''' </summary>
    Public Enum EcommerceSecurityResult
        SecurityNoResult
        SecurityAuthSuccessful
        SecurityAuthAttempted
        SecurityUnableToVerify
    End Enum

    ''' <summary>
    ''' Numbered 0 to 13 by position. ForceOnlineReason starts at PrDecides (0), and this class only
    ''' stores the value, never acts on it.
    ''' </summary>
    Public Enum ForceOnline
        PrDecides
        SuspiciousMerchant
        ForceOffline
        ForceReferral
        ForceDecline
        ForceAuthorise
        FallbacktoMagstripe
        Icc
        Cad
        CardExpired
        PrevalidCard
        NewCard
        OverFloorLimit
        CadRandom
    End Enum

    ''' <summary>
    ''' No member is 0: ProviderGBTaxFree is 1, the next two follow as 2 and 3, and
    ''' ProviderProcessor is pinned at 4. ConstructAndSetFormNumber builds a number only for
    ''' ProviderGBTaxFree, and ToString prints a provider line for 1 to 3 but none for 4.
    ''' </summary>
    Public Enum TaxFreeProvider
        ProviderGBTaxFree = 1
        ProviderEuroRefund
        ProviderGBIso
        ' Tax free run by the payment processor itself
        ProviderProcessor = 4
        ' The callers' other names
        GLOBALBLUE = ProviderGBTaxFree
        PREMIER_SERVICES = ProviderEuroRefund
        TAXFREE_GENERAL = ProviderProcessor
        Processor = ProviderProcessor
    End Enum

    ''' <summary>
    ''' RefundTypeCash and RefundTypeCard take 0 and 1, VatOnly and NonVat are pinned at 2 and 3,
    ''' and Normal is another name for 0.
    ''' </summary>
    Public Enum TaxFreeRefundType
        RefundTypeCash
        RefundTypeCard
        ' PayRouter's refund types of a tax free receipt
        VatOnly = 2
        NonVat = 3
        ' The callers' other names; a refund type not given is a normal refund
        Normal = RefundTypeCash
        RefundToCash = RefundTypeCash
        RefundToCard = RefundTypeCard
    End Enum

    ''' <summary>
    ''' The first three take 0 to 2 by position and the last three are pinned at 3 to 5.
    ''' CalculateTaxFreeAmounts handles 0 and 1 explicitly; every other value, including 3 to 5,
    ''' falls into its percentage branch.
    ''' </summary>
    Public Enum TaxFreeRefundCalcType
        CalcTypeFixedRefundAmount
        CalcTypeFixedAdminFee
        CalcTypeRefundAmoutPercentage
        ' PayRouter's calculation types
        Basic = 3
        Exct = 4
        Premi = 5
    End Enum

    ''' <summary>
    ''' Numbered 0 to 4. ToString prints "None" through Case Else for TokenTypeNoTokenLookup and for
    ''' any value outside the enum.
    ''' </summary>
    Public Enum TaxFreeTokenType
        TokenTypeGlobalBlueCard
        TokenTypeOtherCard
        TokenTypePhoneNumber
        TokenTypePassword
        TokenTypeNoTokenLookup
    End Enum

    ''' <summary>
    ''' A Structure, so values are copied on assignment. Entries in _allowedCurrencies are changed
    ''' in place through the array index, and the members of _dccCurrency are set directly on the
    ''' field; a copy taken into a local would not write back.
    ''' </summary>
    Private Structure CurrencyInfo
        Dim isoCurrencyCode As String
        Dim currencyName As String
        Dim currencyExponent As Integer
    End Structure


    ''' <summary>
    ''' Passed to ApplicationLog.Log by ValidateObject, CalculateTaxFreeAmounts and
    ''' IsCurrencyAllowed, and returned by GetErrorInformation. The other methods log with a New
    ''' ErrorInfo instead.
    ''' </summary>
    Private _errorInfo As ErrorInfo
    ' transaction info
    Private _allowedTransactionTypes As Integer = 0
    ''' <summary>
    ''' The exact CV2 length ValidateObject demands. With the default 0, a required CV2 passes the
    ''' length test only when it is empty.
    ''' </summary>
    Private _cv2Length As Integer = 0
    ''' <summary>
    ''' The issue number follows the same rule: when required, or when an optional one is supplied,
    ''' its length must equal this value exactly.
    ''' </summary>
    Private _issueNumberLength As Integer = 0
    ''' <summary>
    ''' Holds every required, optional and numeric-only bit from the constants above. Bits are only
    ''' ever OR-ed in; nothing in this class clears them.
    ''' </summary>
    Private _dataFieldRequirements As Long = 0
    ''' <summary>
    ''' Grows by one element per accepted AddAllowedCurrency call, so its Length always equals
    ''' _allowedCurrencyCount. Some loops are bounded by one and some by the other, which is
    ''' equivalent only while that holds.
    ''' </summary>
    Private _allowedCurrencies() As CurrencyInfo = {}
    Private _allowedCurrencyCount As Integer = 0
    ' Dcc data
    Private _dccAllowed As Boolean = False
    Private _exchangeRate As String = ""
    Private _dccNarrative As String = ""
    Private _dccReceiptTrailor As String = ""
    ''' <summary>
    ''' Holds the DCC currency code, name and exponent. SetDccValues sets the code and exponent but
    ''' leaves any name stored by an earlier AddDccInformation.
    ''' </summary>
    Private _dccCurrency As CurrencyInfo
    Private _dccAmount As String = ""
    Private _dccFormattedAmount As String = ""
    ''' <summary>
    ''' When True, ValidateObject also requires a DCC currency code, a decimal exchange rate and a
    ''' non-empty DCC amount.
    ''' </summary>
    Private _dccAccepted As Boolean = False
    ' card data fields
    Private _cardNumber As String = ""
    Private _expiryDate As String = ""
    Private _issueNumber As String = ""
    Private _startDate As String = ""
    Private _cv2Number As String = ""
    Private _postalCode As String = ""
    Private _addressDigits As String = ""
    ''' <summary>
    ''' The transaction currency code. It is the key looked up in _allowedCurrencies to find the
    ''' exponent for validation, formatting and DCC conversion.
    ''' </summary>
    Private _currencyCode As String = ""
    '
    ' reference text fields
    '
    Private _referenceText1 As String = ""
    Private _referenceText2 As String = ""
    Private _referenceText3 As String = ""
    Private _referenceText4 As String = ""
    Private _transactionMode As TransactionMode = TransactionMode.CustomerNotPresent
    Private _dataEntryType As DataEntryType = DataEntryType.Keyed
    Private _transactionType As TransactionType = TransactionType.Sale
    Private _transactionState As TransactionState = TransactionState.NoTransactionState
    Private _authCode As String = ""
    Private _authMessage As String = ""
    Private _cv2AvsMessage As String = ""
    Private _authSource As AuthorisationSource = AuthorisationSource.NoAuthorisationSource
    ''' <summary>
    ''' Text holding the amount in minor units; the DCC and tax-free calculations convert it to a
    ''' number each time they run.
    ''' </summary>
    Private _transactionAmount As String = ""
    Private _cashAmount As String = ""
    Private _trackData As String = ""
    ''' <summary>
    ''' Written only while empty, so the first non-empty value assigned through CardScheme is kept.
    ''' The getter can strip an "S:" prefix from it in place.
    ''' </summary>
    Private _cardScheme As String = ""
    Private _transactionReference As Integer = 0
    Private _merchantNumber As String = ""
    Private _terminalId As String = ""
    Private _transactionDate As String = ""
    Private _transactionTime As String = ""
    Private _gratuityAmount As String = ""
    Private _dccGratuityAmount As String = ""
    ''' <summary>
    ''' References to ReceiptRules objects stored by SetReceiptRules. They are Nothing until then,
    ''' and GetReceiptRules returns them as stored.
    ''' </summary>
    Private _merchantReceiptRules As ReceiptRules
    Private _customerReceiptRules As ReceiptRules
    ''' <summary>
    ''' No initialiser, so it starts at 0, CustomerVerification.NoVerification.
    ''' </summary>
    Private _customerVerification As CustomerVerification
    Private _referralPhoneNo As String = ""
    Private _tokenAction As TokenAction = TokenAction.NoTokenAction
    Private _cv2CheckResult As Cv2Result = Cv2Result.NoCv2Result
    Private _avsCheckResult As AvsResult = AvsResult.NoAvsResult
    Private _token As String = ""
    Private _obscuredCardNumber As String = ""
    ' taxfree settings
    Private _taxFreeSiteId As String = ""
    Private _taxFreeTillId As String = ""
    Private _taxFreeRefundType As TaxFreeRefundType = TaxFreeRefundType.RefundTypeCash
    Private _taxFreeQuantity As Integer = 0
    Private _taxFreeTouristName As String = ""
    ''' <summary>
    ''' Protected so subclasses can reach it. It is Nothing until the TaxFreeProductInfo property
    ''' creates it, which is why ToString checks for Nothing first.
    ''' </summary>
    Protected _taxFreeProductInfo As TaxfreeProductInfo
    Private _taxFreeVatRate As String = ""
    Private _taxFreeVatAmount As String = ""
    Private _taxFreeAdminFee As String = ""
    Private _taxFreeRefundAmount As String = ""
    Private _taxFreeFormNumber As String = ""
    Private _taxfreeFormNumber2 As String = ""
    ''' <summary>
    ''' Starts at ProviderGBTaxFree, the one provider ConstructAndSetFormNumber handles.
    ''' </summary>
    Private _taxFreeProvider As TaxFreeProvider = TaxFreeProvider.ProviderGBTaxFree
    ''' <summary>
    ''' Starts at the fixed-refund type, so CalculateTaxFreeAmounts derives the admin fee unless the
    ''' type is changed first.
    ''' </summary>
    Private _taxFreeRefundCalculationType As TaxFreeRefundCalcType = TaxFreeRefundCalcType.CalcTypeFixedRefundAmount
    Private _taxfreeActualVatRate As String = ""
    Private _taxFreeMerchantId As String = ""
    Private _taxFreeClientId As String = ""
    Private _taxFreeReferenceNumber As Integer = 0
    Private _taxFreeCardData As String = ""
    Private _taxFreeRenderedReceipt As String = ""
    Private _taxFreeTokenLookupType As TaxFreeTokenType = TaxFreeTokenType.TokenTypeNoTokenLookup
    Private _taxFreeToken As String = ""
    Private _taxFreeOperatorId As String = ""
    Private _taxfreeTransaction As Boolean = False
    Private _taxfreeElligible As Boolean = False
    Private _customerCountryCode As String = ""
    '
    ' ecommerce settings
    '
    Private _ecommerceCardHolderAuthValue As String = ""
    Private _ecommerceSecurityAttempted As EcommerceSecurityAttempted = EcommerceSecurityAttempted.NoSecurity
    Private _ecommerceSecurityResult As EcommerceSecurityResult = EcommerceSecurityResult.SecurityNoResult
    Private _ecommerceTransactionId As String = ""
    Private _ecommerceIndicator As String = ""

    Private _emvApplicationIdentifier As String = ""
    Private _emvPanSequenceNo As String = ""
    Private _emvTransactionCryptogram As String = ""
    Private _emvAip As String = ""
    Private _emvAtc As String = ""
    Private _emvUnpredictableNumber As String = ""
    Private _emvTvr As String = ""
    Private _emvIad As String = ""
    Private _emvCid As String = ""
    Private _emvCvmr As String = ""
    Private _emvAppVersion As String = ""
    Private _emvTerminalType As String = ""
    Private _emvTerminalCapabilities As String = ""
    Private _emvIssuerAuthData As String = ""
    Private _emvIssuerScriptData As String = ""
    Private _emvResponseCode As String = ""
    Private _emvTsi As String = ""
    Private _emvApplicationLabel As String = ""
    Private _emvPreferredApplicationLabel As String = ""
    Private _emvAuc As String = ""
    Private _emvIacDenial As String = ""
    Private _emvIacOnline As String = ""
    Private _emvIacDefault As String = ""
    Private _emvDfName As String = ""
    Private _emvTransactionType As String = ""
    Private _emvIssuerkeyIndex As String = ""
    Private _emvOfflineAuthCode As String = ""
    Private _emvCryptogramAmount As String = ""
    Private _emvTerminalTransactionDate As String = ""
    '
    ' Fuel card fields
    '
    Private _cardClass As CardClass = CardClass.CreditCard
    Private _contactlessAvailableOfflineSpend As String = ""
    Private _registrationNumber As String = ""
    Private _odometerReading As Integer = 0
    Private _supplementaryId As String = ""
    Private _productRestriction As String = ""
    Private _vehicleCode As String = ""
    Private _driverCode As String = ""
    Private _fuelClientReference As String = ""
    ''' <summary>
    ''' Same lazy pattern as _taxFreeProductInfo: created on the first read of FuelProductInfo and
    ''' deep-copied by CopyObject.
    ''' </summary>
    Protected _fuelProductInfo As FuelProductInfo
    Private _fuelCardPinVerified As Boolean = False
    Private _fuelBunkerCard As Boolean = False
    Private _fuelPrintBunkerTotal As Boolean = False
    Private _forceOnline As ForceOnline = ForceOnline.PrDecides
    ''' <summary>
    ''' Bit mask of DataEntryType values kept by the StartTransactionDataEntryType methods; ToString
    ''' prints it as a plain number.
    ''' </summary>
    Private _startTransactionDataEntryTypes As Integer = 0
    Private _startTransactionAcceptedByPed As Boolean = False
    Private _customerReceipt As String = ""
    Private _taxfreeMerchantReceipt As String = ""
    Private _taxfreeCustomerReceipt As String = ""
    Private _merchantRenderedReceipt As String = ""
    Private _customerRenderedReceipt As String = ""
    '
    ' payment address service (PAS) fields
    '
    Private _cardHolderName As String = ""
    Private _uniqueClientReference As String = ""
    Private _merchantReferenceNumber As String = ""
    Private _transactionUniqueId As String = ""
    Private _cardOnFileIndicator As CardOnFile = CardOnFile.NotCardOnFile
    Private _schemeReference As String = ""
    Private _dccMargin As String = ""
    Private _haveOnlineFuelAllowedProducts As Boolean = False
    Private _eCommProcessing As Boolean = False

    ''' <summary>
    ''' Starts with SCASupportAlwaysOn (8) set. The TransactionFeaturess getter reports just that 8
    ''' unless one of the other three features has been added.
    ''' </summary>
    Private _transactionFeatures As Integer = TransactionFeatures.SCASupportAlwaysOn
    Private _transactionSetting As Integer = 0
    Private _responseReason As Integer = 0
    Private _trackingToken As String = ""
    Private _transactionSettled As Boolean = False
    Private _testCaseId As String = ""
    Private _guardianConfigId As String = ""

    Private _dccRateSourceName As String = ""
    ''' <summary>
    ''' No initialiser, so it is 0 (no display options) until AddDccInformation stores a mask;
    ''' _dccRateDisplayDecimals on the next line likewise starts at 0.
    ''' </summary>
    Private _dccDisplayOptions As Integer
    Private _dccRateDisplayDecimals As Integer
    Private _dccMarkupTrailerText As String = ""
    Private _dccRateSourceTime As String = ""

    Private _cardOnFileTransactionInitiatedBy As CARD_ON_FILE_TRANS_INITIATED_BY = CARD_ON_FILE_TRANS_INITIATED_BY.NOT_SPECIFIED
    Private m_bGratuityRequestSent As Boolean = False

    Private _deviceSerialNumber As String = ""
    Private _sredBlock As String = ""
    Private _opinBlock As String = ""
    Private _emvFormFactor As String = ""
    Private _transactionPRN As String = ""

    Private _cancelPreAuths As Boolean = False

    'Donation Details
    Private _donationAmount As String = ""
    Private _charityName As String = ""
    Private _donationAccepted As Boolean = False

    'Original request ID
    Private _originalRequestId As String = ""

    '  AutoVoid for Preauth
    Private _voidAssociatedPreAuths As Boolean = False

    Private _cloudClientTransactionReferenceGuid As String = ""
    Private _transactionDateTime As String = ""
    ''' <summary>
    ''' Defaults to True, so DecodeReceiptData tries to decompress every rendered receipt unless a
    ''' caller clears it.
    ''' </summary>
    Private _isReceiptDataCompressed As Boolean = True
    Private _isPaymentEnquiryRequired As Boolean = False

    Private _duplicateReceipt As Boolean = False
    Private _additionalInfo As String = ""

    Private _unEncryptedId As String = ""
    Private _workOrder As String = ""
    Private _deliveryNote As Boolean = False

    ''' <summary>
    ''' The only way to clear settings, since there is no single-flag removal. To drop one setting,
    ''' reset and add the others again.
    ''' </summary>
    Public Sub ResetTransactionSettings()
        _transactionSetting = 0
    End Sub

    ''' <summary>
    ''' Adds the flag only when none of its bits is already set, so for a single flag this acts as a
    ''' bitwise OR. With mask 1, adding SCAReTap (2) gives 3, and adding 2 again leaves 3. A
    ''' combined value sharing any bit with the mask is ignored entirely.
    ''' </summary>
    Public Sub AddTransactionSettings(ByVal setting As TransactionSetting)
        If (_transactionSetting And setting) = 0 Then
            _transactionSetting += setting
        End If
    End Sub

    ''' <summary>
    ''' True when any bit of the argument is in the mask; for a single flag, that means the flag was
    ''' added.
    ''' </summary>
    Public Function IsTransactionSettingsEnabled(ByVal setting As TransactionSetting) As Boolean
        Return (_transactionSetting And setting) <> 0
    End Function

    ''' <summary>
    ''' Same add-once rule as AddTransactionSettings. A feature can only be removed by replacing the
    ''' whole mask through the TransactionFeaturess setter.
    ''' </summary>
    Public Sub AddTransactionFeatures(ByVal feature As TransactionFeatures)
        If (_transactionFeatures And feature) = 0 Then
            _transactionFeatures += feature
        End If
    End Sub

    Public Function IsTransactionFeaturesEnabled(ByVal feature As TransactionFeatures) As Boolean
        Return (_transactionFeatures And feature) <> 0
    End Function

    ''' <summary>
    ''' Tests against the mask AddDccInformation stored. Options 5 enable DisplayMarkup (4) but not
    ''' PrintMarkup (8).
    ''' </summary>
    Public Function IsDCCDisplayOptionsEnabled(ByVal displayOptions As DCCDisplayOptions) As Boolean
        Return (_dccDisplayOptions And displayOptions) <> 0
    End Function

    Public Property TransactionFeaturess As String
        Get
            ' Unless SCATransaction (4), CancelPreAuth (256) or DeliveryNoteOnReceipt (2048) is
            ' set, the getter reports "8" whatever else the mask holds, even after the setter
            ' stored "0". With SCATransaction added to the default, the mask 8 + 4 = 12 is
            ' reported as "12".
            If Not (IsTransactionFeaturesEnabled(TransactionFeatures.SCATransaction) Or IsTransactionFeaturesEnabled(TransactionFeatures.CancelPreAuth) Or IsTransactionFeaturesEnabled(TransactionFeatures.DeliveryNoteOnReceipt)) Then
                Return CInt(TransactionFeatures.SCASupportAlwaysOn).ToString
            End If
            Return Convert.ToInt32(_transactionFeatures).ToString
        End Get
        Set(ByVal value As String)
            ' Replaces the whole mask with the number ConvertToInt reads from the text, so earlier
            ' AddTransactionFeatures calls are lost.
            _transactionFeatures = TextUtils.ConvertToInt(value)
        End Set
    End Property

    Public ReadOnly Property TransactionSettings As String
        Get

            ' Reports a single setting by priority even when several bits are set: SCAReTap (2)
            ' beats SCAReInsert (1), which beats SCAReInserOrSwipe (4). A mask of 3 gives "2", a
            ' mask of 5 gives "1", and an empty mask gives "0".
            Dim retVal As Integer
            If Me.IsTransactionSettingsEnabled(TransactionSetting.SCAReTap) Then
                retVal = 2
            ElseIf Me.IsTransactionSettingsEnabled(TransactionSetting.SCAReInsert) Then
                retVal = 1
            ElseIf Me.IsTransactionSettingsEnabled(TransactionSetting.SCAReInserOrSwipe) Then
                retVal = 4
            Else
                retVal = 0
            End If
            Return Convert.ToInt32(retVal).ToString
        End Get

    End Property

    ''' <summary>
    ''' A raw Integer, normally one of the PRTRANSINFO_RESPONSE_REASON values, but never checked
    ''' against them.
    ''' </summary>
    Public Property ResponseReason As Integer
        Get
            Return _responseReason
        End Get
        Set(ByVal value As Integer)
            _responseReason = value
        End Set
    End Property


    Public Property TrackingToken As String
        Get
            Return _trackingToken
        End Get
        Set(ByVal value As String)
            _trackingToken = value
        End Set
    End Property

    Public Property TransactionSettled As Boolean
        Get
            Return _transactionSettled
        End Get
        Set(ByVal value As Boolean)
            _transactionSettled = value
        End Set
    End Property

    Public Property TestCaseId As String
        Get
            Return _testCaseId
        End Get
        Set(ByVal value As String)
            _testCaseId = value
        End Set
    End Property

    Public Property GuardianConfigId As String
        Get
            Return _guardianConfigId
        End Get
        Set(ByVal value As String)
            _guardianConfigId = value
        End Set
    End Property

    '  Holds card on file instruction flag
    Public Property CardOnFileTransactionInitiatedBy As CARD_ON_FILE_TRANS_INITIATED_BY
        Get
            Return _cardOnFileTransactionInitiatedBy
        End Get
        Set(ByVal value As CARD_ON_FILE_TRANS_INITIATED_BY)
            _cardOnFileTransactionInitiatedBy = value
        End Set
    End Property

    Public Property GratuityRequestSent() As Boolean
        Get
            Return m_bGratuityRequestSent
        End Get
        Set(ByVal Value As Boolean)
            m_bGratuityRequestSent = Value
        End Set
    End Property

    Public Property DeviceSerialNumber As String
        Get
            Return _deviceSerialNumber
        End Get
        Set(ByVal value As String)
            ' Like most string setters in this class, it turns Nothing into an empty string
            ' through ConvertNothingToString, so readers can take Length without a Nothing check.
            _deviceSerialNumber = TextUtils.ConvertNothingToString(value)
        End Set
    End Property
    Public Property SREDBlock As String
        Get
            Return _sredBlock
        End Get
        Set(ByVal value As String)
            _sredBlock = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property OPINBlock As String
        Get
            Return _opinBlock
        End Get
        Set(ByVal value As String)
            _opinBlock = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property EmvFormFactor As String
        Get
            Return _emvFormFactor
        End Get
        Set(ByVal value As String)
            _emvFormFactor = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property TransactionPRN As String
        Get
            Return _transactionPRN
        End Get
        Set(ByVal value As String)
            _transactionPRN = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    ''' <summary>
    ''' Stores its own Boolean and does not touch the CancelPreAuth bit in the transaction features
    ''' mask.
    ''' </summary>
    Public Property CancelPreauths As Boolean
        Get
            Return _cancelPreAuths
        End Get
        Set(ByVal value As Boolean)
            _cancelPreAuths = value
        End Set
    End Property

    Public Property DonationAmount As String
        Get
            Return _donationAmount
        End Get
        Set(ByVal value As String)
            _donationAmount = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property CharityName As String
        Get
            Return _charityName
        End Get
        Set(ByVal value As String)
            ' Unlike the setters that use ConvertNothingToString, this stores the value as given,
            ' so Nothing can be read back.
            _charityName = value
        End Set
    End Property

    Public Property DonationAccepted As Boolean
        Get
            Return _donationAccepted
        End Get
        Set(ByVal value As Boolean)
            _donationAccepted = value
        End Set
    End Property

    Public Property OriginalRequestId As String
        Get
            Return _originalRequestId
        End Get
        Set(ByVal value As String)
            ' Stored as given, with no Nothing-to-empty conversion.
            _originalRequestId = value
        End Set
    End Property

    '  Resend properties for AutoVoid for preauth
    Public Property VoidAssociatedPreauths As Boolean
        Get
            Return _voidAssociatedPreAuths
        End Get
        Set(ByVal value As Boolean)
            _voidAssociatedPreAuths = value
        End Set
    End Property

    Public Property CloudClientTransactionReferenceGuid As String
        Get
            Return _cloudClientTransactionReferenceGuid
        End Get
        Set(ByVal value As String)
            ' Stored as given, Nothing included; the same holds for TransactionDateTime below.
            _cloudClientTransactionReferenceGuid = value
        End Set
    End Property

    Public Property TransactionDateTime As String
        Get
            Return _transactionDateTime
        End Get
        Set(ByVal value As String)
            _transactionDateTime = value
        End Set
    End Property

    Public Property IsReceiptDataCompressed As Boolean
        Get
            Return _isReceiptDataCompressed
        End Get
        Set(ByVal value As Boolean)
            ' Read by DecodeReceiptData to choose between decompressing a rendered receipt and
            ' using its text directly.
            _isReceiptDataCompressed = value
        End Set
    End Property

    Public Property IsPaymentEnquiryRequired As Boolean
        Get
            Return _isPaymentEnquiryRequired
        End Get
        Set(value As Boolean)
            _isPaymentEnquiryRequired = value
        End Set
    End Property

    Public Property DuplicateReceipt As Boolean
        Get
            Return _duplicateReceipt
        End Get
        Set(value As Boolean)
            _duplicateReceipt = value
        End Set
    End Property

    Public Property AdditionalInfo As String
        Get
            Return _additionalInfo
        End Get
        Set(value As String)
            _additionalInfo = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property DeliveryNote() As Boolean
        Get
            Return _deliveryNote
        End Get
        Set(value As Boolean)
            ' A separate Boolean from the DeliveryNoteOnReceipt feature bit; setting one does not
            ' change the other.
            _deliveryNote = value
        End Set
    End Property

    Public Property UnEncryptedId As String
        Get
            Return _unEncryptedId
        End Get
        Set(value As String)
            ' Only stored here. AddDataFieldRequirement can mark it required, but ValidateObject
            ' never checks it.
            _unEncryptedId = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property WorkOrder As String
        Get
            Return _workOrder
        End Get
        Set(value As String)
            ' As with UnEncryptedId, a required-field bit exists for this value, but no validation
            ' in this class reads it.
            _workOrder = TextUtils.ConvertNothingToString(value)
        End Set
    End Property
    ''' <summary>
    ''' Decodes the encoded taxfree receipt.
    ''' </summary>
    ''' <param name="type">The type of encoded receipt.</param>
    ''' <returns>A string containing the decoded receipt information.</returns>
    Private Function DecodeReceiptData(type As EncodedReceiptType) As String

        ' receipt stays empty unless a step below succeeds, so every failure path returns an empty
        ' string.
        Dim receipt As String = ""
        Dim renderedReceipt As String = ""
        Dim compressedReceipt As Boolean = False

        Try

            '
            ' Decode the receipt depending on the type.
            '
            Select Case type

                ' Picks the rendered text for the requested receipt; the customer receipt is the
                ' Case Else.
                Case EncodedReceiptType.TaxfreeForm
                    renderedReceipt = _taxFreeRenderedReceipt

                Case EncodedReceiptType.MerchantReceipt
                    renderedReceipt = _merchantRenderedReceipt

                Case Else
                    renderedReceipt = _customerRenderedReceipt

            End Select

            '
            ' Decompress the data if required
            '
            If Me.IsReceiptDataCompressed Then

                ' An empty rendered receipt skips decompression and gives an empty result.
                If renderedReceipt.Length > 0 Then

                    ' A leading ".." marks text that needs no decompression: it is stripped and
                    ' DecompressReceipt receives True as its second argument. Any other start
                    ' counts as compressed and passes False. A one-character receipt makes
                    ' Substring(0, 2) throw, which the Catch logs, leaving an empty result.
                    If renderedReceipt.Substring(0, 2) = ".." Then

                        '
                        ' strip the extra, uncompressed, characters off the beginning of the string returned by PR.
                        '
                        renderedReceipt = renderedReceipt.Substring(2)
                        compressedReceipt = False

                    Else

                        compressedReceipt = True

                    End If

                    '
                    ' Decompress the receipt string
                    '
                    Dim TRCompressor As New TaxfreeReceiptCompression
                    ' The decompressed text is taken only when DecompressReceipt reports
                    ' ERROR_SUCCESS; with any other code the receipt stays empty.
                    If TRCompressor.DecompressReceipt(renderedReceipt, Not compressedReceipt) = ErrorCodes.ERROR_SUCCESS Then

                        receipt = TRCompressor.DecompressedReceiptString

                    End If

                    TRCompressor = Nothing

                End If

            Else
                '
                ' assume that there is enough data in the ESP, taxfree/merchant receipt strings to create the
                ' rendered taxfree/merchant strings
                '
                receipt = renderedReceipt

            End If

        Catch ex As Exception

            ' Exceptions raised while decoding are logged and not rethrown; the caller only sees
            ' an empty result.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, ex.Message)

        End Try

        '
        ' Remove line feed characters from ESP passed (or generated) data.
        '
        If receipt.Length > 0 Then

            ' Runs for both the decompressed and the plain paths. NUL characters are removed and
            ' each "#" becomes AsciiCharacter.LfCr, so "A#B" comes out as "A", the line-break
            ' pair, then "B".
            receipt = receipt.Replace(Convert.ToChar(0), "")
            receipt = receipt.Replace(Convert.ToChar("#"), AsciiCharacter.LfCr)

        End If

        Return receipt

    End Function

    Public Function CopyObject() As TransactionInfo

        Dim newObject As New TransactionInfo

        ' MemberwiseClone copies every field value into the new object. Strings are immutable, so
        ' a later assignment on one object does not show in the other, and the CurrencyInfo in
        ' _dccCurrency is copied as a value.
        newObject = Me.MemberwiseClone
        ' Reference fields other than the four replaced below, such as _allowedCurrencies and
        ' _errorInfo, still point at the same objects as the source. An AddAllowedCurrency on
        ' either object gets its own array, because ReDim Preserve allocates a new one.
        If Not (_merchantReceiptRules Is Nothing) Then

            ' Each object gets its own ReceiptRules through CopyObject, so changes made through
            ' GetReceiptRules on the copy do not reach the source.
            newObject.SetReceiptRules(True, _merchantReceiptRules.CopyObject)

        End If

        If Not (_customerReceiptRules Is Nothing) Then

            newObject.SetReceiptRules(False, _customerReceiptRules.CopyObject)

        End If

        ' need to copy an array of fuel product info objects
        ' since we are treating the array as an object in this class
        If Not (_fuelProductInfo Is Nothing) Then

            ' Copied only when already created. If FuelProductInfo has not been read yet, each
            ' object creates its own list on its first read.
            newObject._fuelProductInfo = _fuelProductInfo.CopyObject

        End If

        ' need to copy an array of taxfree product info objects since 

        ' we are treating the array as an object in this class.

        If Not (_taxFreeProductInfo Is Nothing) Then

            ' Same rule for the tax-free product list: copied if it exists, otherwise created
            ' separately on first read of TaxFreeProductInfo.
            newObject._taxFreeProductInfo = _taxFreeProductInfo.CopyObject

        End If

        Return newObject

    End Function

    'Find the Guid in PAN if it exists and add new expiry date.
    Public Sub ConvertPanToGuidFormat(ByVal monthCount As Integer)

        ' And evaluates both sides; _cardNumber is never Nothing because its setter converts
        ' Nothing. Any "-" plus at least 32 characters qualifies, such as "TOK:" followed by a
        ' 36-character hyphenated value, while a plain 16-digit card number does not.
        If _cardNumber.Contains("-") And _cardNumber.Length >= 32 Then

            ' Removes "TOK:" wherever it occurs, then wraps the rest in the fixed "TRANS:" prefix
            ' and suffix. The result still contains "-" and is longer, so a second call would wrap
            ' it again.
            _cardNumber = _cardNumber.Replace("TOK:", "")
            _cardNumber = TextUtils.Concatenate("TRANS:", _cardNumber, ":201901")

        End If

    End Sub

    ' Methods for maintaining Start Transaction allowed DataEntry Types
    Public Sub AddStartTransactionDataEntryType(ByVal type As DataEntryType)
        ' Adds the bit only when it is absent, so repeated adds keep a single copy; mask 4 plus
        ' Tapped (8) gives 12.
        If (_startTransactionDataEntryTypes And type) = 0 Then
            _startTransactionDataEntryTypes += type
        End If
    End Sub
    Public Sub RemoveStartTransactionDataEntryType(ByVal type As DataEntryType)
        ' Subtracts only when the bit is present, so removing an absent type leaves the mask
        ' unchanged. For a single flag, the subtraction clears exactly that bit.
        If (_startTransactionDataEntryTypes And type) <> 0 Then
            _startTransactionDataEntryTypes -= type
        End If
    End Sub
    Public Function IsStartTransactionDataEntryTypeAllowed(ByVal type As DataEntryType) As Boolean
        ' True when any bit of the argument is in the mask.
        Return (_startTransactionDataEntryTypes And type) <> 0
    End Function

    Public Sub CalculateDccAmount()

        '
        '	This function will calculate the Dcc Amount if the following are set up;-
        '
        '	Exchange Rate
        '	Currency Code Exponent
        '	Allowed Currency Count
        '	Dcc Rate Amount
        '
        '	Pass back a value if there is sufficient data set up for Dcc amount calculation
        '
        ' set default for dccAmount
        _dccAmount = ""

        ' All conditions must hold: DCC allowed, a non-empty numeric transaction amount, an
        ' exchange rate, at least one allowed currency and a transaction currency code. Otherwise
        ' _dccAmount stays empty while _dccFormattedAmount keeps whatever it held before.
        If _dccAllowed And _transactionAmount.Length > 0 And TextUtils.IsNumeric(_transactionAmount) _
            And _exchangeRate.Length > 0 And _allowedCurrencyCount > 0 And _currencyCode.Length > 0 Then

            Dim cnt As Integer = 0
            ' CDbl parses the rate with the current culture's number format. AddDccInformation
            ' checks the rate with IsDecimalValue, but SetDccValues stores it unchecked.
            Dim exchangeRate As Double = CDbl(_exchangeRate)
            Dim ConvDccAmount As Double = 0.0
            Dim bMatchFound As Boolean = False
            Dim cardCurrencyExponent As Integer = 0
            Dim UndividedCardAmount As Double = 0.0
            ' Finds the transaction currency's exponent in the allowed list. The first match wins,
            ' and with no match neither amount is computed.
            While cnt < _allowedCurrencyCount And Not bMatchFound
                If _allowedCurrencies(cnt).isoCurrencyCode = _currencyCode Then
                    cardCurrencyExponent = _allowedCurrencies(cnt).currencyExponent
                    bMatchFound = True
                End If
                cnt += 1
            End While

            If bMatchFound Then
                ' Worked example: amount "1234" with exponent 2 gives 12.34, and a rate of 1.1
                ' gives about 13.574. A DCC exponent of 2 scales that to about 1357.4, whose text
                ' ConvertToInt turns into the DCC amount, and FormatAmount then formats it with
                ' the same exponent.
                UndividedCardAmount = CDbl(_transactionAmount) / (10 ^ cardCurrencyExponent)
                ConvDccAmount = exchangeRate * UndividedCardAmount
                ' Uses _dccCurrency's exponent, set by AddDccInformation or SetDccValues, so one
                ' of them must run first. With no DCC currency set, the exponent is 0 and the
                ' result is not scaled.
                _dccAmount = TextUtils.ConvertToInt(CStr(ConvDccAmount * (10 ^ _dccCurrency.currencyExponent)))
                _dccFormattedAmount = CurrencyUtils.FormatAmount(_dccAmount, _dccCurrency.currencyExponent)
            End If


        End If

    End Sub

    Public Sub AddTransactionType(ByVal type As TransactionType)

        ' Adds only when none of the type's bits is set, so for one flag this is an OR. A combined
        ' value such as CashBack (63) that shares any bit with the mask is ignored as a whole.
        If (_allowedTransactionTypes And type) = 0 Then

            _allowedTransactionTypes += type

        End If

    End Sub

    Public Sub RemoveTransactionType(ByVal type As TransactionType)

        ' The Integer result of And is the condition, true when any bit is shared. For a single
        ' flag that means it is set, so subtracting clears exactly that bit.
        If _allowedTransactionTypes And type Then

            _allowedTransactionTypes -= type

        End If

    End Sub

    ''' <summary>
    ''' Calculates the VAT, Admin Fee and Refund amounts for a Taxfree Transaction.
    ''' </summary>
    ''' <remarks>
    '''
    ''' <para>
    ''' All calculations are carried out based on the Taxfree Refund Calculation type
    ''' with the following calculation methods:-
    ''' </para>
    ''' 
    ''' <para>
    ''' Refund Amount = Transaction Amount – Admin Fee – VAT;
    ''' </para>
    ''' 
    ''' <para>
    ''' VAT Amount = Transaction Amount * VAT Rate;
    ''' </para>
    ''' 
    ''' <para>
    ''' Admin Fee = Transaction Amount – Refund Amount – VAT
    ''' </para>
    ''' 
    ''' </remarks>
    Public Sub CalculateTaxFreeAmounts()

        '
        ' Check for invalid transaction amount in the transaction object
        '
        If _transactionAmount.Length = 0 Then

            ' Each of the three checks logs one warning and skips the calculation, leaving every
            ' tax-free amount unchanged. Only the first failing check is reported, and the message
            ' for an empty amount says "zero".
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, "Transaction amount is zero", 0, _errorInfo)

        ElseIf Not TextUtils.IsNumeric(_transactionAmount) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Transaction amount is not numeric (", _transactionAmount, ")"), 0, _errorInfo)

            '
            ' Check for invalid vat rate in the transaction object
            '
        ElseIf (_taxFreeVatRate.Length > 0) AndAlso (Not TextUtils.IsNumeric(_taxFreeVatRate)) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Taxfree vat rate is not numeric (", _taxFreeVatRate, ")"), 0, _errorInfo)

        Else

            '
            ' Otherwise, initialise variables
            '
            Dim vatAmount As Integer = 0

            '
            ' Calculate vat amount if the vat rate is set
            '
            If _taxFreeVatRate.Length > 0 Then

                ' Amounts are in minor units and the VAT rate is the percentage times 100, hence
                ' the division by 10000: amount 10000 at rate 2000 gives 2000. Math.Round rounds
                ' halves to even by default, so 125 at rate 1000 (12.5) gives 12 and 135 (13.5)
                ' gives 14.
                vatAmount = TextUtils.ConvertToInt(CStr(Math.Round(CDbl(_transactionAmount) * CDbl(_taxFreeVatRate) / 10000)))
                ' Written only when a rate is set. With no rate, vatAmount stays 0 for the
                ' branches below and _taxFreeVatAmount keeps its previous value.
                _taxFreeVatAmount = CStr(vatAmount)

            End If

            '
            ' Do the amount calculations based on the calculation type
            '
            Select Case _taxFreeRefundCalculationType

                Case TaxFreeRefundCalcType.CalcTypeFixedRefundAmount

                    ' The refund amount is the input here and the fee is VAT minus refund: VAT
                    ' 2000 and refund "1500" give an admin fee of "500".
                    _taxFreeAdminFee = CStr(vatAmount - TextUtils.ConvertToInt(_taxFreeRefundAmount))

                Case TaxFreeRefundCalcType.CalcTypeFixedAdminFee

                    ' The admin fee is the input and the refund is VAT minus fee: VAT 2000 and fee
                    ' "300" give a refund of "1700".
                    _taxFreeRefundAmount = CStr(vatAmount - TextUtils.ConvertToInt(_taxFreeAdminFee))

                ' Covers CalcTypeRefundAmoutPercentage and also the pinned values 3 to 5, which
                ' have no branch of their own.
                Case Else

                    ' Here _taxFreeRefundAmount is read as a rate times 100 and then overwritten
                    ' with an amount: transaction 20000 with "1500" gives 20000 × 1500 / 10000 =
                    ' 3000. A second call would read "3000" as the rate and give 6000, so the rate
                    ' must be set again before each call.
                    Dim nRefundAmount As Double = (CDbl(TextUtils.ConvertToInt(_transactionAmount)) * TextUtils.ConvertToInt(_taxFreeRefundAmount)) / 10000
                    _taxFreeRefundAmount = TextUtils.ConvertToInt(CStr(nRefundAmount)).ToString
                    ' The fee follows as VAT minus the new refund: with VAT 4000 and refund 3000,
                    ' the fee is "1000".
                    _taxFreeAdminFee = CStr(vatAmount - TextUtils.ConvertToInt(_taxFreeRefundAmount))

            End Select

        End If

    End Sub

    Public Sub AddDataFieldRequirement(ByVal field As DataFields, ByVal requirement As DataFieldRequirement)

        ' DatafieldNotRequired does nothing, so no requirement can be cleared here; the bits only
        ' accumulate.
        If requirement <> DataFieldRequirement.DatafieldNotRequired Then

            ' Fields with no Case, such as SupplementaryId, CardHolderName or InvoiceNumber, set
            ' nothing and so read back as not required. Asking for both required and optional on
            ' one field leaves both bits set, and GetDataFieldRequirement then reports required.
            Select Case field

                Case DataFields.ExpiryDate
                    If requirement = DataFieldRequirement.DatafieldRequired Then

                        ' Required and optional bits are combined with Or, so a repeated call
                        ' leaves the mask unchanged.
                        _dataFieldRequirements = _dataFieldRequirements Or ExpiryDateRequired

                    Else

                        _dataFieldRequirements = _dataFieldRequirements Or ExpiryDateOptional

                    End If

                Case DataFields.StartDate
                    If requirement = DataFieldRequirement.DatafieldRequired Then

                        _dataFieldRequirements = _dataFieldRequirements Or StartDateRequired

                    Else

                        _dataFieldRequirements = _dataFieldRequirements Or StartDateOptional

                    End If

                Case DataFields.IssueNumber
                    If requirement = DataFieldRequirement.DatafieldRequired Then

                        _dataFieldRequirements = _dataFieldRequirements Or IssueNumberRequired

                    Else

                        _dataFieldRequirements = _dataFieldRequirements Or IssueNumberOptional

                    End If

                Case DataFields.Cv2Number
                    If requirement = DataFieldRequirement.DatafieldRequired Then

                        _dataFieldRequirements = _dataFieldRequirements Or Cv2NumberRequired

                    Else

                        _dataFieldRequirements = _dataFieldRequirements Or Cv2NumberOptional

                    End If

                Case DataFields.PostalCode
                    If requirement = DataFieldRequirement.DatafieldRequired Then

                        _dataFieldRequirements = _dataFieldRequirements Or PostalCodeRequired

                    Else

                        _dataFieldRequirements = _dataFieldRequirements Or PostalCodeOptional

                    End If

                Case DataFields.AddressDigits
                    If requirement = DataFieldRequirement.DatafieldRequired Then

                        _dataFieldRequirements = _dataFieldRequirements Or AddressDigitsRequired

                    Else

                        _dataFieldRequirements = _dataFieldRequirements Or AddressDigitsOptional

                    End If

                Case DataFields.ReferenceText1
                    If requirement = DataFieldRequirement.DatafieldRequired Then

                        _dataFieldRequirements = _dataFieldRequirements Or ReferenceText1Required

                    Else

                        _dataFieldRequirements = _dataFieldRequirements Or ReferenceText1Optional

                    End If

                Case DataFields.ReferenceText2
                    If requirement = DataFieldRequirement.DatafieldRequired Then

                        _dataFieldRequirements = _dataFieldRequirements Or ReferenceText2Required

                    Else

                        _dataFieldRequirements = _dataFieldRequirements Or ReferenceText2Optional

                    End If

                Case DataFields.ReferenceText3
                    If requirement = DataFieldRequirement.DatafieldRequired Then

                        _dataFieldRequirements = _dataFieldRequirements Or ReferenceText3Required

                    Else

                        _dataFieldRequirements = _dataFieldRequirements Or ReferenceText3Optional

                    End If

                Case DataFields.ReferenceText4
                    If requirement = DataFieldRequirement.DatafieldRequired Then

                        _dataFieldRequirements = _dataFieldRequirements Or ReferenceText4Required

                    Else

                        _dataFieldRequirements = _dataFieldRequirements Or ReferenceText4Optional

                    End If

                Case DataFields.RegistrationNumber
                    If requirement = DataFieldRequirement.DatafieldRequired Then

                        _dataFieldRequirements = _dataFieldRequirements Or RegistrationNumberRequired

                    Else

                        _dataFieldRequirements = _dataFieldRequirements Or RegistrationNumberOptional

                    End If

                Case DataFields.OdometerReading
                    If requirement = DataFieldRequirement.DatafieldRequired Then

                        _dataFieldRequirements = _dataFieldRequirements Or OdometerRequired

                    Else

                        _dataFieldRequirements = _dataFieldRequirements Or OdometerOptional

                    End If

                Case DataFields.Identity
                    If requirement = DataFieldRequirement.DatafieldRequired Then

                        _dataFieldRequirements = _dataFieldRequirements Or IdentityRequired

                    Else

                        _dataFieldRequirements = _dataFieldRequirements Or IdentityOptional

                    End If

                Case DataFields.InterchangeDesignator
                    If requirement = DataFieldRequirement.DatafieldRequired Then

                        _dataFieldRequirements = _dataFieldRequirements Or InterchangeDesignatorRequired

                    Else

                        _dataFieldRequirements = _dataFieldRequirements Or InterchangeDesignatorOptional

                    End If

                Case DataFields.VehicleCode
                    If requirement = DataFieldRequirement.DatafieldRequired Then

                        _dataFieldRequirements = _dataFieldRequirements Or VehicleCodeRequired

                    Else

                        _dataFieldRequirements = _dataFieldRequirements Or VehicleCodeOptional

                    End If

                Case DataFields.DriverCode
                    If requirement = DataFieldRequirement.DatafieldRequired Then

                        _dataFieldRequirements = _dataFieldRequirements Or DriverCodeRequired

                    Else

                        _dataFieldRequirements = _dataFieldRequirements Or DriverCodeOptional

                    End If

                Case DataFields.ProductRestriction
                    If requirement = DataFieldRequirement.DatafieldRequired Then

                        _dataFieldRequirements = _dataFieldRequirements Or ProductRestrictionRequired

                    Else

                        _dataFieldRequirements = _dataFieldRequirements Or ProductRestrictionOptional

                    End If

                ' From here on only a required request sets a bit; an optional one is dropped
                ' because these fields have no optional constant.
                Case DataFields.FuelClientReference
                    If requirement = DataFieldRequirement.DatafieldRequired Then
                        _dataFieldRequirements = _dataFieldRequirements Or ClientReferenceRequired
                    End If
                Case DataFields.AdditionalInfo
                    If requirement = DataFieldRequirement.DatafieldRequired Then
                        _dataFieldRequirements = _dataFieldRequirements Or AdditionalInfoRequired
                    End If
                Case DataFields.UnEncryptedId
                    If requirement = DataFieldRequirement.DatafieldRequired Then
                        _dataFieldRequirements = _dataFieldRequirements Or UnEncryptedIdRequired
                    End If
                Case DataFields.WorkOrder
                    If requirement = DataFieldRequirement.DatafieldRequired Then
                        _dataFieldRequirements = _dataFieldRequirements Or WorkOrderRequired
                    End If
                Case DataFields.DriverCodeLongFormat
                    If requirement = DataFieldRequirement.DatafieldRequired Then
                        _dataFieldRequirements = _dataFieldRequirements Or DriverCodeLongFormatRequired
                    End If
                Case DataFields.VehicleCodeLongFormat
                    If requirement = DataFieldRequirement.DatafieldRequired Then
                        _dataFieldRequirements = _dataFieldRequirements Or VehicleCodeLongFormatRequired
                    End If
            End Select

        End If

    End Sub

    Public Function GetFormattedAmount() As String

        Dim formattedAmount As String = ""

        ' The amount-length test is true for any string, so only a non-empty currency code
        ' decides. An empty code returns "", and an empty amount still reaches FormatAmount.
        If _transactionAmount.Length >= 0 And _currencyCode.Length > 0 Then

            Dim cnt As Integer = 0
            Dim bMatchFound As Boolean = False
            Dim txnCurrencyExponent As Integer = 0
            ' Takes the exponent of the first allowed currency whose code matches. When none
            ' matches, the exponent stays 0 and the amount is formatted with exponent 0.
            While cnt < _allowedCurrencyCount And Not bMatchFound
                If _allowedCurrencies(cnt).isoCurrencyCode = _currencyCode Then
                    txnCurrencyExponent = _allowedCurrencies(cnt).currencyExponent
                    bMatchFound = True
                End If
                cnt += 1
            End While
            formattedAmount = CurrencyUtils.FormatAmount(_transactionAmount, txnCurrencyExponent)

        End If
        Return formattedAmount

    End Function

    ''' <summary>
    ''' Returns the shared _errorInfo reference that ValidateObject, CalculateTaxFreeAmounts and
    ''' IsCurrencyAllowed pass to the logger.
    ''' </summary>
    Public Function GetErrorInformation() As ErrorInfo

        Return _errorInfo

    End Function

    Public Sub SetReceiptRules(ByVal forMerchant As Boolean, ByRef receiptRules As ReceiptRules)

        If forMerchant Then

            ' Stores the caller's object itself, not a copy, so changes the caller later makes to
            ' it show through GetReceiptRules; CopyObject passes copies here.
            _merchantReceiptRules = New ReceiptRules
            _merchantReceiptRules = receiptRules

        Else

            _customerReceiptRules = New ReceiptRules
            _customerReceiptRules = receiptRules

        End If

    End Sub

    Public Sub SetReferenceTextAsNumeric(ByVal index As Integer)

        ' Only indices 1 to 4 are valid; any other index logs a warning and jumps to Abort,
        ' changing nothing. Once set, the numeric-only flag cannot be cleared by this class.
        If index < 1 Or index > 4 Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Invalid reference text index (", CStr(index), ")"), 0, New ErrorInfo)
            GoTo Abort

        End If

        Select Case index

            Case 1
                _dataFieldRequirements = _dataFieldRequirements Or ReferenceText1NumericOnly
            Case 2
                _dataFieldRequirements = _dataFieldRequirements Or ReferenceText2NumericOnly
            Case 3
                _dataFieldRequirements = _dataFieldRequirements Or ReferenceText3NumericOnly
            Case 4
                _dataFieldRequirements = _dataFieldRequirements Or ReferenceText4NumericOnly

        End Select

Abort:

    End Sub

    Public Sub AddAllowedCurrency(ByVal isoCode As String, ByVal currencyName As String, ByVal currencyExponent As Integer)

        ' Checks run in order, and the first failure logs and adds nothing: both strings present,
        ' a code of exactly three characters, a non-blank name, and a non-negative exponent. Or
        ' evaluates both tests, but they only use Is Nothing and cannot throw.
        If isoCode Is Nothing Or currencyName Is Nothing Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, "Null value(s) passed", 0, New ErrorInfo)

        ElseIf isoCode.Length <> 3 Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Iso code is not 3 characters. value=", isoCode), 0, New ErrorInfo)

        ElseIf currencyName.Trim.Length = 0 Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, "Zero length currency name", 0, New ErrorInfo)

        ElseIf currencyExponent < 0 Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Exponent is negative. value=", currencyExponent), 0, New ErrorInfo)

        Else

            ' ReDim Preserve grows the array to _allowedCurrencyCount + 1 elements, and the new
            ' last element is filled in place: with two currencies stored, the third goes in index
            ' 2 and the count becomes 3. Codes are not checked for duplicates, and lookups stop at
            ' the first match.
            ReDim Preserve _allowedCurrencies(_allowedCurrencyCount)
            _allowedCurrencies(_allowedCurrencyCount).isoCurrencyCode = isoCode
            _allowedCurrencies(_allowedCurrencyCount).currencyName = currencyName
            _allowedCurrencies(_allowedCurrencyCount).currencyExponent = currencyExponent
            _allowedCurrencyCount += 1

        End If

    End Sub

    ''' <summary>
    ''' Sets the Dcc values in the transaction object.
    ''' </summary>
    ''' <param name="currencyCode">Contains the Dcc currency code.</param>
    ''' <param name="exchangeRate">Contains the Dcc exchange rate.</param>
    ''' <param name="dccAmount">Contains the Dcc Amount.</param>
    ''' <param name="dccExponent">Contains the Dcc decimal exponent.</param>
    ''' <param name="dccReceiptTrailor">Contains the Dcc receipt trailor line.</param>
    ''' <param name="dccMargin">Contains the Dcc margin information.</param>
    ''' <param name="dccGratuityAmount">Contains the gratuity amount for dcc transactions.</param>
    ''' <remarks>This method can be used to set the Dcc values for a transaction before getting 
    ''' a Dcc amount component.</remarks>
    Public Sub SetDccValues(ByVal currencyCode As String, ByVal exchangeRate As String, ByVal dccAmount As String, _
                            ByVal dccExponent As Integer, Optional ByVal dccReceiptTrailor As String = "", _
                            Optional ByVal dccMargin As String = "", Optional ByVal dccGratuityAmount As String = "")

        ' Stores values without validation and without setting _dccAllowed, so CalculateDccAmount
        ' still needs AddDccInformation or the DccAllowed setter. The currency name from any
        ' earlier AddDccInformation is kept.
        _exchangeRate = TextUtils.ConvertNothingToString(exchangeRate)
        _dccCurrency.isoCurrencyCode = TextUtils.ConvertNothingToString(currencyCode)
        _dccCurrency.currencyExponent = dccExponent
        _dccAmount = TextUtils.ConvertNothingToString(dccAmount)
        ' dccMargin is stored as given, without the Nothing conversion the other arguments get.
        _dccMargin = dccMargin

        ' Reading Length means dccReceiptTrailor must not be Nothing. An empty trailer keeps the
        ' one already stored instead of clearing it.
        If dccReceiptTrailor.Length > 0 Then

            _dccReceiptTrailor = dccReceiptTrailor

        End If

        _dccGratuityAmount = TextUtils.ConvertNothingToString(dccGratuityAmount)

    End Sub

    Public Sub AddDccInformation(ByVal exchangeRate As String, ByVal dccNarrative As String, _
                                 ByVal dccReceiptTrailor As String, ByVal isoCode As String, _
                                 ByVal currencyName As String, ByVal currencyExponent As Integer, _
                                 ByVal rateSourceTime As String, ByVal rateSourceName As String, _
                                 ByVal dccDisplayOptions As Integer, ByVal rateDisplayDecimals As Integer, _
                                 ByVal markupTrailerText As String)

        ' The five text arguments checked for Nothing are tested first. rateSourceTime,
        ' rateSourceName and markupTrailerText are not checked and are stored as given.
        If exchangeRate Is Nothing Or dccNarrative Is Nothing Or dccReceiptTrailor Is Nothing Or isoCode Is Nothing Or currencyName Is Nothing Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, "Null value(s) passed", 0, New ErrorInfo)

        ElseIf exchangeRate.Length = 0 Or isoCode.Length = 0 Then

            ' The remaining checks run in order: a non-empty rate and code, a code of exactly
            ' three characters, a non-negative exponent, and a rate IsDecimalValue accepts. The
            ' first failure logs a warning and leaves all DCC state unchanged.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, "Zero length value(s) passed", 0, New ErrorInfo)

        ElseIf isoCode.Length <> 3 Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Iso currency code must be 3 charcacters exactly. value=", isoCode), 0, New ErrorInfo)

        ElseIf currencyExponent < 0 Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Exponent is negative. value=", currencyExponent), 0, New ErrorInfo)

        ElseIf Not TextUtils.IsDecimalValue(exchangeRate) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Exchange rate is not a valid decimal value (", exchangeRate, ")"), 0, New ErrorInfo)

        Else

            ' Only a fully valid call switches DCC on. The ConvertNothingToString calls below
            ' cannot meet Nothing here because of the checks above.
            _dccAllowed = True
            _exchangeRate = TextUtils.ConvertNothingToString(exchangeRate)
            _dccNarrative = TextUtils.ConvertNothingToString(dccNarrative)
            _dccReceiptTrailor = TextUtils.ConvertNothingToString(dccReceiptTrailor)
            _dccCurrency.isoCurrencyCode = TextUtils.ConvertNothingToString(isoCode)
            _dccCurrency.currencyName = TextUtils.ConvertNothingToString(currencyName)
            _dccCurrency.currencyExponent = currencyExponent
            _dccRateSourceTime = rateSourceTime
            _dccRateSourceName = rateSourceName
            _dccDisplayOptions = dccDisplayOptions
            _dccRateDisplayDecimals = rateDisplayDecimals
            _dccMarkupTrailerText = markupTrailerText

        End If

    End Sub

    Public Function ValidateObject(ByVal authorisationValidation As Boolean) As Integer

        ' Starts as 1, the failure result; only the two ERROR_SUCCESS assignments below change it.
        Dim retVal As Integer = 1

        ' These two checks sit outside the failedValidation chain and run whatever
        ' authorisationValidation is: a customer-not-present transaction must be keyed, and a
        ' keyed one needs a card number. A new object, keyed and customer-not-present by default,
        ' fails here until CardNumber is set.
        If _transactionMode = TransactionMode.CustomerNotPresent And _dataEntryType <> DataEntryType.Keyed Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, "Data entry type is invalid for transaction mode of 'customer not present'", 0, _errorInfo)

        ElseIf _dataEntryType = DataEntryType.Keyed And _cardNumber.Length = 0 Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, "Card number cannot be empty for data entry type of 'keyed'", 0, _errorInfo)

        ElseIf authorisationValidation = False Then

            ' With authorisationValidation False nothing else is checked and nothing is cleared.
            retVal = ErrorCodes.ERROR_SUCCESS

        Else

            '
            ' carry out authorisation datafield validation
            '
            Dim failedValidation As Boolean = False

            '
            ' validate address digits first
            '
            Select Case GetDataFieldRequirement(DataFields.AddressDigits)

                ' Each field below is checked according to its requirement bits: a required field
                ' must be present and well formed, an optional one is checked only when present,
                ' and a field with no requirement is cleared. Checking stops at the first failure.
                Case DataFieldRequirement.DatafieldRequired

                    If _addressDigits.Length = 0 Then

                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, "Address digit field is empty", 0, _errorInfo)
                        failedValidation = True

                    ElseIf Not TextUtils.IsNumeric(_addressDigits) Then

                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Address digit field is not numeric (", _addressDigits, ")"), 0, _errorInfo)
                        failedValidation = True

                    End If

                Case DataFieldRequirement.DataFieldOptional

                    If (_addressDigits.Length > 0 AndAlso Not TextUtils.IsNumeric(_addressDigits)) Then

                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Address digit field is not numeric (", _addressDigits, ")"), 0, _errorInfo)
                        failedValidation = True

                    End If

                Case Else

                    ' A field with no requirement is emptied, so authorisation validation with no
                    ' requirements configured wipes any address digits, CV2, expiry, issue number,
                    ' start date, postal code and reference texts that were set. Fields after the
                    ' first failure keep their values, because their checks are skipped.
                    _addressDigits = ""

            End Select

            '
            ' Validate cv2 number
            '
            If failedValidation = False Then

                Select Case GetDataFieldRequirement(DataFields.Cv2Number)

                    Case DataFieldRequirement.DatafieldRequired

                        ' The CV2 must have exactly Cv2NumberLength characters and be numeric:
                        ' with a length of 3, "123" passes while "12" or "12A" fails.
                        If _cv2Number.Length <> _cv2Length Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("CV2 number length is ", _cv2Number.Length, ". Length should be ", _cv2Length), 0, _errorInfo)
                            failedValidation = True

                        ElseIf Not TextUtils.IsNumeric(_cv2Number) Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, "CV2 number is not numeric", 0, _errorInfo)
                            failedValidation = True

                        End If

                    Case DataFieldRequirement.DataFieldOptional

                        ' An optional CV2 is checked only when present, by the same length and
                        ' numeric rules.
                        If _cv2Number.Length > 0 AndAlso _cv2Number.Length <> _cv2Length Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("CV2 number length is ", _cv2Number.Length, ". Length should be ", _cv2Length), 0, _errorInfo)
                            failedValidation = True

                        ElseIf _cv2Number.Length > 0 AndAlso Not TextUtils.IsNumeric(_cv2Number) Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, "CV2 number is not numeric", 0, _errorInfo)
                            failedValidation = True

                        End If

                    Case Else

                        _cv2Number = ""

                End Select

            End If

            '
            ' Validate expiry date
            '
            If failedValidation = False Then

                Select Case GetDataFieldRequirement(DataFields.ExpiryDate)

                    Case DataFieldRequirement.DatafieldRequired

                        ' A required expiry date must be exactly four characters and numeric; the
                        ' date itself is not checked.
                        If _expiryDate.Length <> 4 Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Expiry date length is ", _expiryDate.Length, ". Length should be 4"), 0, _errorInfo)
                            failedValidation = True

                        ElseIf Not TextUtils.IsNumeric(_expiryDate) Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Expiry date is not numeric (", _expiryDate, ")"), 0, _errorInfo)
                            failedValidation = True

                        End If

                    Case DataFieldRequirement.DataFieldOptional

                        ' An optional expiry date is checked only when present, with the same
                        ' rules.
                        If _expiryDate.Length > 0 AndAlso _expiryDate.Length <> 4 Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Expiry date length is ", _expiryDate.Length, ". Length should be 4"), 0, _errorInfo)
                            failedValidation = True

                        ElseIf _expiryDate.Length > 0 AndAlso Not TextUtils.IsNumeric(_expiryDate) Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Expiry date is not numeric (", _expiryDate, ")"), 0, _errorInfo)
                            failedValidation = True

                        End If

                    Case Else

                        _expiryDate = ""

                End Select

            End If

            '
            ' Validate issue number
            '
            If failedValidation = False Then

                Select Case GetDataFieldRequirement(DataFields.IssueNumber)

                    Case DataFieldRequirement.DatafieldRequired

                        ' The issue number uses IssueNumberLength the way the CV2 uses
                        ' Cv2NumberLength.
                        If _issueNumber.Length <> _issueNumberLength Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Issue number length is ", _issueNumber.Length, ". Length should be ", _issueNumberLength), 0, _errorInfo)
                            failedValidation = True

                        ElseIf Not TextUtils.IsNumeric(_issueNumber) Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, "Issue number is not numeric", 0, _errorInfo)
                            failedValidation = True

                        End If

                    Case DataFieldRequirement.DataFieldOptional

                        If _issueNumber.Length > 0 AndAlso _issueNumber.Length <> _issueNumberLength Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Issue number length is ", _issueNumber.Length, ". Length should be ", _issueNumberLength), 0, _errorInfo)
                            failedValidation = True

                        ElseIf _issueNumber.Length > 0 AndAlso Not TextUtils.IsNumeric(_issueNumber) Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, "Issue number is not numeric", 0, _errorInfo)
                            failedValidation = True

                        End If

                    Case Else

                        _issueNumber = ""

                End Select

            End If

            '
            ' Validate start date
            '
            If failedValidation = False Then

                Select Case GetDataFieldRequirement(DataFields.StartDate)

                    Case DataFieldRequirement.DatafieldRequired

                        ' The start date follows the expiry date rules: four numeric characters
                        ' when required or supplied.
                        If _startDate.Length <> 4 Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Start date length is ", _startDate.Length, ". Length should be 4"), 0, _errorInfo)
                            failedValidation = True

                        ElseIf Not TextUtils.IsNumeric(_startDate) Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Start date is not numeric (", _startDate, ")"), 0, _errorInfo)
                            failedValidation = True

                        End If

                    Case DataFieldRequirement.DataFieldOptional

                        If _startDate.Length > 0 AndAlso _startDate.Length <> 4 Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Start date length is ", _startDate.Length, ". Length should be 4"), 0, _errorInfo)
                            failedValidation = True

                        ElseIf _startDate.Length > 0 AndAlso Not TextUtils.IsNumeric(_startDate) Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Start date is not numeric (", _startDate, ")"), 0, _errorInfo)
                            failedValidation = True

                        End If

                    Case Else

                        _startDate = ""

                End Select

            End If

            '
            ' Validate postal code
            '
            If failedValidation = False Then

                Select Case GetDataFieldRequirement(DataFields.PostalCode)

                    Case DataFieldRequirement.DatafieldRequired

                        ' A required postal code must be 1 to 8 characters long; its content is
                        ' not checked.
                        If _postalCode.Length < 1 Or _postalCode.Length > 8 Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Postal code length (", _postalCode.Length, ") is invalid"), 0, _errorInfo)
                            failedValidation = True

                        End If

                    Case DataFieldRequirement.DataFieldOptional

                        ' An optional postal code fails only when it is longer than 8 characters.
                        If _postalCode.Length > 0 AndAlso _postalCode.Length > 8 Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Postal code length (", _postalCode.Length, ") is invalid"), 0, _errorInfo)
                            failedValidation = True

                        End If

                    Case Else

                        _postalCode = ""

                End Select

            End If

            '
            ' Validate reference text 1
            '
            If failedValidation = False Then

                Select Case GetDataFieldRequirement(DataFields.ReferenceText1)

                    Case DataFieldRequirement.DatafieldRequired

                        ' A required reference text must be non-empty, and it must also be numeric
                        ' when SetReferenceTextAsNumeric(1) was called.
                        If _referenceText1.Length = 0 Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, "Reference text 1 value is empty", 0, _errorInfo)
                            failedValidation = True

                        ElseIf IsReferenceTextFieldNumericOnly(1) AndAlso Not TextUtils.IsNumeric(_referenceText1) Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Reference text 1 must be numeric (", _referenceText1, ")"), 0, _errorInfo)
                            failedValidation = True

                        End If

                    Case DataFieldRequirement.DataFieldOptional

                        ' An optional reference text is checked only when present, and then only
                        ' for the numeric-only rule; the ReferenceText1 property read here returns
                        ' the same value as the field.
                        If ReferenceText1.Length > 0 AndAlso IsReferenceTextFieldNumericOnly(1) AndAlso Not TextUtils.IsNumeric(_referenceText1) Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Reference text 1 must be numeric (", _referenceText1, ")"), 0, _errorInfo)
                            failedValidation = True

                        End If

                    Case Else

                        _referenceText1 = ""

                End Select

            End If

            '
            ' Validate reference text 2
            '
            If failedValidation = False Then

                Select Case GetDataFieldRequirement(DataFields.ReferenceText2)

                    Case DataFieldRequirement.DatafieldRequired

                        ' Reference texts 2 to 4 follow the same rules as text 1, each with its
                        ' own numeric-only flag.
                        If _referenceText2.Length = 0 Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, "Reference text 2 value is empty", 0, _errorInfo)
                            failedValidation = True

                        ElseIf IsReferenceTextFieldNumericOnly(2) AndAlso Not TextUtils.IsNumeric(_referenceText2) Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Reference text 2 must be numeric (", _referenceText2, ")"), 0, _errorInfo)
                            failedValidation = True

                        End If

                    Case DataFieldRequirement.DataFieldOptional

                        If ReferenceText2.Length > 0 AndAlso IsReferenceTextFieldNumericOnly(2) AndAlso Not TextUtils.IsNumeric(_referenceText2) Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Reference text 2 must be numeric (", _referenceText2, ")"), 0, _errorInfo)
                            failedValidation = True

                        End If

                    Case Else

                        _referenceText2 = ""

                End Select

            End If

            '
            ' Validate reference text 3
            '
            If failedValidation = False Then

                Select Case GetDataFieldRequirement(DataFields.ReferenceText3)

                    Case DataFieldRequirement.DatafieldRequired

                        If _referenceText3.Length = 0 Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, "Reference text 3 value is empty", 0, _errorInfo)
                            failedValidation = True

                        ElseIf IsReferenceTextFieldNumericOnly(3) AndAlso Not TextUtils.IsNumeric(_referenceText3) Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Reference text 3 must be numeric (", _referenceText3, ")"), 0, _errorInfo)
                            failedValidation = True

                        End If

                    Case DataFieldRequirement.DataFieldOptional

                        If ReferenceText3.Length > 0 AndAlso IsReferenceTextFieldNumericOnly(3) AndAlso Not TextUtils.IsNumeric(_referenceText3) Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Reference text 3 must be numeric (", _referenceText3, ")"), 0, _errorInfo)
                            failedValidation = True

                        End If

                    Case Else

                        _referenceText3 = ""

                End Select

            End If

            '
            ' Validate reference text 4
            '
            If failedValidation = False Then

                Select Case GetDataFieldRequirement(DataFields.ReferenceText4)

                    Case DataFieldRequirement.DatafieldRequired

                        If _referenceText4.Length = 0 Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, "Reference text 4 value is empty", 0, _errorInfo)
                            failedValidation = True

                        ElseIf IsReferenceTextFieldNumericOnly(4) AndAlso Not TextUtils.IsNumeric(_referenceText4) Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Reference text 4 must be numeric (", _referenceText4, ")"), 0, _errorInfo)
                            failedValidation = True

                        End If

                    Case DataFieldRequirement.DataFieldOptional

                        If ReferenceText4.Length > 0 AndAlso IsReferenceTextFieldNumericOnly(4) AndAlso Not TextUtils.IsNumeric(_referenceText4) Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Reference text 4 must be numeric (", _referenceText4, ")"), 0, _errorInfo)
                            failedValidation = True

                        End If

                    Case Else

                        _referenceText4 = ""

                End Select

            End If


            '
            ' validate transaction type
            '
            If failedValidation = False AndAlso Not IsTransactionTypeAllowed(_transactionType) Then

                ' The current TransType must have its bit in the allowed mask built by
                ' AddTransactionType.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, "Transaction type not allowed for this card", 0, _errorInfo)
                failedValidation = True

            End If

            '
            ' validate currency code
            '
            If failedValidation = False Then

                ' The currency code must be three characters long and appear in the allowed list
                ' built by AddAllowedCurrency.
                If _currencyCode.Length <> 3 Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Currency code length is invalid (", _currencyCode.Length, "). Length should be 3"), 0, _errorInfo)
                    failedValidation = True

                ElseIf IsCurrencyAllowed(_currencyCode) = False Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Currency not allowed (", _currencyCode, ")"), 0, _errorInfo)
                    failedValidation = True

                End If

            End If

            '
            ' validate transaction amount
            '
            If failedValidation = False Then

                ' The amount must be non-empty and numeric; no range is checked.
                If _transactionAmount.Length = 0 Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, "Transaction amount is empty", 0, _errorInfo)
                    failedValidation = True

                ElseIf Not TextUtils.IsNumeric(_transactionAmount) Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Transaction amount is not numeric (", _transactionAmount, ")"), 0, _errorInfo)
                    failedValidation = True

                End If

            End If

            '
            ' validat cash amount if this transaction type requires it.
            '
            If failedValidation = False And _transactionType = TransactionType.SaleWithCash Then

                ' A cash amount is checked only for SaleWithCash; other types skip this check even
                ' when a cash amount is set.
                If _cashAmount.Length = 0 Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, "Cash amount is empty", 0, _errorInfo)
                    failedValidation = True

                ElseIf Not TextUtils.IsNumeric(_cashAmount) Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Cash amount is not numeric (", _cashAmount, ")"), 0, _errorInfo)
                    failedValidation = True

                End If

            End If

            '
            ' validate Dcc if required
            '
            If failedValidation = False And _dccAccepted = True Then

                ' With DCC accepted, a DCC currency code, an exchange rate that is a valid decimal
                ' and a non-empty DCC amount must all be present, checked in that order.
                If String.IsNullOrEmpty(_dccCurrency.isoCurrencyCode) Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, "Dcc not allowed for this transaction", 0, _errorInfo)
                    failedValidation = True

                ElseIf _exchangeRate.Length = 0 Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, "Exchange rate is empty", 0, _errorInfo)
                    failedValidation = True

                ElseIf Not TextUtils.IsDecimalValue(_exchangeRate) Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Exhcnage rate value is invalid (", _exchangeRate, ")"), 0, _errorInfo)
                    failedValidation = True

                ElseIf _dccAmount.Length = 0 Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, "Dcc amount is empty", 0, _errorInfo)
                    failedValidation = True

                End If

            End If

            If failedValidation = False Then

                ' Reached only when every check above passed.
                retVal = ErrorCodes.ERROR_SUCCESS

            End If

        End If

        Return retVal

    End Function

    Public Function IsCurrencyAllowed(ByVal isoCurrencyCode As String) As Boolean

        Dim currencyFound As Boolean = False

        ' Nothing logs a warning and returns False; an empty list returns False without a warning.
        If isoCurrencyCode Is Nothing Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, "Null value(s) passed", 0, _errorInfo)
            GoTo Abort

        ElseIf _allowedCurrencies.Length = 0 Then

            GoTo Abort

        Else

            Dim currencyIndex As Integer = 0

            ' The loop is bounded by the array length, which equals _allowedCurrencyCount, and
            ' codes are compared with "=".
            While currencyIndex < _allowedCurrencies.Length AndAlso currencyFound = False

                If isoCurrencyCode = _allowedCurrencies(currencyIndex).isoCurrencyCode Then

                    currencyFound = True

                Else

                    currencyIndex += 1

                End If

            End While

        End If

Abort:
        Return currencyFound

    End Function

    Public Function GetBaseCurrencyExponent() As Integer

        Dim retVal As Integer = 0

        ' Returns 0 for a code that is not three characters long and for one missing from the
        ' allowed list, so those cases look the same as a currency whose exponent really is 0.
        If _currencyCode.Length <> 3 Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Currency code value is invalid (", _currencyCode, ")"), 0, New ErrorInfo)

        Else
            Dim currencyIndex As Integer = 0
            Dim currencyFound As Boolean = False

            While currencyIndex < _allowedCurrencies.Length AndAlso currencyFound = False

                If _currencyCode = _allowedCurrencies(currencyIndex).isoCurrencyCode Then

                    currencyFound = True

                Else

                    currencyIndex += 1

                End If

            End While
            If currencyFound Then
                ' The first matching entry supplies the exponent, as in CalculateDccAmount and
                ' GetFormattedAmount.
                retVal = _allowedCurrencies(currencyIndex).currencyExponent
            End If

        End If

        Return retVal

    End Function

    Public Function GetReceiptRules(ByVal forMerchant As Boolean) As ReceiptRules

        Dim receiptRules As ReceiptRules

        ' Returns the stored reference, which is Nothing if SetReceiptRules was never called for
        ' that side.
        If forMerchant Then

            receiptRules = _merchantReceiptRules

        Else

            receiptRules = _customerReceiptRules

        End If

        Return receiptRules

    End Function

    Public Function IsTransactionTypeAllowed(ByVal type As TransactionType) As Boolean

        ' The Integer from And is converted to Boolean, with nonzero giving True. For a combined
        ' value such as CashBack (63), any one of its bits being allowed is enough.
        Return _allowedTransactionTypes And type

    End Function

    Public Function GetDataFieldRequirement(ByVal field As DataFields) As DataFieldRequirement

        ' Defaults to not required, so fields with no bits set, and DataFields members with no
        ' Case, report DatafieldNotRequired.
        Dim requirements As DataFieldRequirement = DataFieldRequirement.DatafieldNotRequired

        Select Case field

            Case DataFields.ExpiryDate
                ' The required bit is tested first, so a field with both bits set reports
                ' required. The masked Long converts to True when nonzero.
                If _dataFieldRequirements And ExpiryDateRequired Then
                    requirements = DataFieldRequirement.DatafieldRequired
                ElseIf _dataFieldRequirements And ExpiryDateOptional Then
                    requirements = DataFieldRequirement.DataFieldOptional
                End If
            Case DataFields.StartDate
                If _dataFieldRequirements And StartDateRequired Then
                    requirements = DataFieldRequirement.DatafieldRequired
                ElseIf _dataFieldRequirements And StartDateOptional Then
                    requirements = DataFieldRequirement.DataFieldOptional
                End If
            Case DataFields.IssueNumber
                If _dataFieldRequirements And IssueNumberRequired Then
                    requirements = DataFieldRequirement.DatafieldRequired
                ElseIf _dataFieldRequirements And IssueNumberOptional Then
                    requirements = DataFieldRequirement.DataFieldOptional
                End If
            Case DataFields.Cv2Number
                If _dataFieldRequirements And Cv2NumberRequired Then
                    requirements = DataFieldRequirement.DatafieldRequired
                ElseIf _dataFieldRequirements And Cv2NumberOptional Then
                    requirements = DataFieldRequirement.DataFieldOptional
                End If
            Case DataFields.PostalCode
                If _dataFieldRequirements And PostalCodeRequired Then
                    requirements = DataFieldRequirement.DatafieldRequired
                ElseIf _dataFieldRequirements And PostalCodeOptional Then
                    requirements = DataFieldRequirement.DataFieldOptional
                End If
            Case DataFields.AddressDigits
                If _dataFieldRequirements And AddressDigitsRequired Then
                    requirements = DataFieldRequirement.DatafieldRequired
                ElseIf _dataFieldRequirements And AddressDigitsOptional Then
                    requirements = DataFieldRequirement.DataFieldOptional
                End If
            Case DataFields.ReferenceText1
                If _dataFieldRequirements And ReferenceText1Required Then
                    requirements = DataFieldRequirement.DatafieldRequired
                ElseIf _dataFieldRequirements And ReferenceText1Optional Then
                    requirements = DataFieldRequirement.DataFieldOptional
                End If
            Case DataFields.ReferenceText2
                If _dataFieldRequirements And ReferenceText2Required Then
                    requirements = DataFieldRequirement.DatafieldRequired
                ElseIf _dataFieldRequirements And ReferenceText2Optional Then
                    requirements = DataFieldRequirement.DataFieldOptional
                End If
            Case DataFields.ReferenceText3
                If _dataFieldRequirements And ReferenceText3Required Then
                    requirements = DataFieldRequirement.DatafieldRequired
                ElseIf _dataFieldRequirements And ReferenceText3Optional Then
                    requirements = DataFieldRequirement.DataFieldOptional
                End If
            Case DataFields.ReferenceText4
                If _dataFieldRequirements And ReferenceText4Required Then
                    requirements = DataFieldRequirement.DatafieldRequired
                ElseIf _dataFieldRequirements And ReferenceText4Optional Then
                    requirements = DataFieldRequirement.DataFieldOptional
                End If
            Case DataFields.RegistrationNumber
                If _dataFieldRequirements And RegistrationNumberRequired Then
                    requirements = DataFieldRequirement.DatafieldRequired
                ElseIf _dataFieldRequirements And RegistrationNumberOptional Then
                    requirements = DataFieldRequirement.DataFieldOptional
                End If
            Case DataFields.OdometerReading
                If _dataFieldRequirements And OdometerRequired Then
                    requirements = DataFieldRequirement.DatafieldRequired
                ElseIf _dataFieldRequirements And OdometerOptional Then
                    requirements = DataFieldRequirement.DataFieldOptional
                End If
            Case DataFields.Identity
                If _dataFieldRequirements And IdentityRequired Then
                    requirements = DataFieldRequirement.DatafieldRequired
                ElseIf _dataFieldRequirements And IdentityOptional Then
                    requirements = DataFieldRequirement.DataFieldOptional
                End If
            Case DataFields.InterchangeDesignator
                If _dataFieldRequirements And InterchangeDesignatorRequired Then
                    requirements = DataFieldRequirement.DatafieldRequired
                ElseIf _dataFieldRequirements And InterchangeDesignatorOptional Then
                    requirements = DataFieldRequirement.DataFieldOptional
                End If
            Case DataFields.VehicleCode
                If _dataFieldRequirements And VehicleCodeRequired Then
                    requirements = DataFieldRequirement.DatafieldRequired
                ElseIf _dataFieldRequirements And VehicleCodeOptional Then
                    requirements = DataFieldRequirement.DataFieldOptional
                End If
            Case DataFields.DriverCode
                If _dataFieldRequirements And DriverCodeRequired Then
                    requirements = DataFieldRequirement.DatafieldRequired
                ElseIf _dataFieldRequirements And DriverCodeOptional Then
                    requirements = DataFieldRequirement.DataFieldOptional
                End If
            Case DataFields.ProductRestriction
                If _dataFieldRequirements And ProductRestrictionRequired Then
                    requirements = DataFieldRequirement.DatafieldRequired
                ElseIf _dataFieldRequirements And ProductRestrictionOptional Then
                    requirements = DataFieldRequirement.DataFieldOptional
                End If
            Case DataFields.FuelClientReference
                If _dataFieldRequirements And ClientReferenceRequired Then
                    requirements = DataFieldRequirement.DatafieldRequired
                End If
            Case DataFields.AdditionalInfo
                If _dataFieldRequirements And AdditionalInfoRequired Then
                    requirements = DataFieldRequirement.DatafieldRequired
                End If
            Case DataFields.UnEncryptedId
                If _dataFieldRequirements And UnEncryptedIdRequired Then
                    requirements = DataFieldRequirement.DatafieldRequired
                End If
            Case DataFields.WorkOrder
                If _dataFieldRequirements And WorkOrderRequired Then
                    requirements = DataFieldRequirement.DatafieldRequired
                End If
            Case DataFields.DriverCodeLongFormat
                If _dataFieldRequirements And DriverCodeLongFormatRequired Then
                    requirements = DataFieldRequirement.DatafieldRequired
                End If
            Case DataFields.VehicleCodeLongFormat
                If _dataFieldRequirements And VehicleCodeLongFormatRequired Then
                    requirements = DataFieldRequirement.DatafieldRequired
                End If
        End Select

        Return requirements

    End Function

    Public Function GetDccFieldValue(ByVal field As DccFields) As String

        ' An unlisted field returns "". Numeric fields come back as decimal text, so a DCC
        ' exponent of 2 gives "2" and display options 5 give "5".
        Dim fieldData As String = ""

        Select Case field

            Case DccFields.ExchangeRate

                fieldData = _exchangeRate

            Case DccFields.DccNarrative

                fieldData = _dccNarrative

            Case DccFields.DccReceiptTrailor

                fieldData = _dccReceiptTrailor

            Case DccFields.DccCurencyCode

                fieldData = _dccCurrency.isoCurrencyCode

            Case DccFields.DccCurrencyName

                fieldData = _dccCurrency.currencyName

            Case DccFields.DccAmount

                fieldData = _dccAmount

            Case DccFields.DccCurrencyExponent

                fieldData = CStr(_dccCurrency.currencyExponent)

            Case DccFields.DccFormattedAmount

                fieldData = _dccFormattedAmount

            Case DccFields.DccMargin

                fieldData = _dccMargin

            Case DccFields.DccRateSourceTimeStamp

                fieldData = _dccRateSourceTime

            Case DccFields.DccRateSource

                fieldData = _dccRateSourceName

            Case DccFields.DccDisplayOptions

                fieldData = CStr(_dccDisplayOptions)

            Case DccFields.DccRateDisplayDecimals

                fieldData = CStr(_dccRateDisplayDecimals)

            Case DccFields.DccMarkuptrailerText

                fieldData = _dccMarkupTrailerText

            Case DccFields.DccGratuityAmount

                fieldData = _dccGratuityAmount

        End Select

        Return fieldData

    End Function

    Public Sub GetAllowedCurrencyInfo(ByVal currencyIndex As Integer, ByRef isoCurrencyCode As String, ByRef currencyName As String, ByRef currencyExponent As Integer)

        ' Valid indices run from 0 to AllowedCurrencyCount - 1. On a bad index a warning is logged
        ' and the ByRef arguments keep whatever the caller passed in.
        If currencyIndex < 0 Or currencyIndex >= _allowedCurrencyCount Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Invalid currency index (", CStr(currencyIndex), ")"), 0, New ErrorInfo)

        Else

            isoCurrencyCode = _allowedCurrencies(currencyIndex).isoCurrencyCode
            currencyName = _allowedCurrencies(currencyIndex).currencyName
            currencyExponent = _allowedCurrencies(currencyIndex).currencyExponent

        End If

    End Sub

    Public Function IsReferenceTextFieldNumericOnly(ByVal index As Integer) As Boolean

        Dim retVal As Boolean = False

        ' Out-of-range indices log a warning and return False; in range, the masked Long converts
        ' to True when its bit is set.
        If index < 1 Or index > 4 Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Invalid reference text index (", CStr(index), ")"), 0, New ErrorInfo)

        Else

            Select Case index

                Case 1
                    retVal = _dataFieldRequirements And ReferenceText1NumericOnly
                Case 2
                    retVal = _dataFieldRequirements And ReferenceText2NumericOnly
                Case 3
                    retVal = _dataFieldRequirements And ReferenceText3NumericOnly
                Case 4
                    retVal = _dataFieldRequirements And ReferenceText4NumericOnly

            End Select

        End If

        Return retVal

    End Function

    Public Overrides Function ToString() As String

        Dim sb As New System.Text.StringBuilder("")
        Dim detail As System.Text.StringBuilder
        ' Nl is a line feed followed by a carriage return, in that order, and it ends every line
        ' of the dump.
        Dim Nl As String = TextUtils.Concatenate(Convert.ToChar(10), Convert.ToChar(13))
        Dim cnt As Integer = 0

        '
        ' Transaction type settings
        '
        detail = New System.Text.StringBuilder("Allowed Transaction Types=")
        ' Only the first ten TransactionType flags are listed, so types from RefundVoid upwards
        ' never appear even when allowed.
        If IsTransactionTypeAllowed(TransactionType.Sale) Then detail.Append("Sale ")
        If IsTransactionTypeAllowed(TransactionType.Refund) Then detail.Append("Refund ")
        If IsTransactionTypeAllowed(TransactionType.PreauthSale) Then detail.Append("PreAuthSale ")
        If IsTransactionTypeAllowed(TransactionType.PreauthRefund) Then detail.Append("PreAuthRefund ")
        If IsTransactionTypeAllowed(TransactionType.FinalSale) Then detail.Append("FinalSale ")
        If IsTransactionTypeAllowed(TransactionType.FinalRefund) Then detail.Append("FinalRefund ")
        If IsTransactionTypeAllowed(TransactionType.SaleWithCash) Then detail.Append("SaleWithCash ")
        If IsTransactionTypeAllowed(TransactionType.CashAdvance) Then detail.Append("CashAdvance ")
        If IsTransactionTypeAllowed(TransactionType.PreauthSalePartial) Then detail.Append("PreauthSalePartial ")
        If IsTransactionTypeAllowed(TransactionType.FinalSaleAdvise) Then detail.Append("FinalSaleAdvise ")
        sb.Append(detail.ToString)
        sb.Append(Nl)

        '
        ' Cv2 number setting
        '
        detail = New System.Text.StringBuilder("CV2Number=")

        Select Case GetDataFieldRequirement(DataFields.Cv2Number)

            Case DataFieldRequirement.DatafieldRequired
                detail.Append("Required, value=")
            Case DataFieldRequirement.DataFieldOptional
                detail.Append("Optional, value=")
            Case DataFieldRequirement.DatafieldNotRequired
                detail.Append("Not Required, value=")

        End Select

        detail.Append(_cv2Number)
        detail.Append(", Required Length=")
        detail.Append(_cv2Length)
        sb.Append(detail.ToString)
        sb.Append(Nl)

        '
        ' Address digits setting
        '
        detail = New System.Text.StringBuilder("AddressDigits=")

        Select Case GetDataFieldRequirement(DataFields.AddressDigits)

            Case DataFieldRequirement.DatafieldRequired
                detail.Append("Required, value=")
            Case DataFieldRequirement.DataFieldOptional
                detail.Append("Optional, value=")
            Case DataFieldRequirement.DatafieldNotRequired
                detail.Append("Not Required, value=")

        End Select

        detail.Append(_addressDigits)
        sb.Append(detail.ToString)
        sb.Append(Nl)

        '
        ' Expiry date settings
        '
        detail = New System.Text.StringBuilder("ExpiryDate=")

        Select Case GetDataFieldRequirement(DataFields.ExpiryDate)

            Case DataFieldRequirement.DatafieldRequired
                detail.Append("Required, value=")
            Case DataFieldRequirement.DataFieldOptional
                detail.Append("Optional, value=")
            Case DataFieldRequirement.DatafieldNotRequired
                detail.Append("Not Required, value=")

        End Select

        detail.Append(_expiryDate)
        sb.Append(detail.ToString)
        sb.Append(Nl)

        '
        ' Issue number setting
        '
        detail = New System.Text.StringBuilder("IssueNumber=")

        Select Case GetDataFieldRequirement(DataFields.IssueNumber)

            Case DataFieldRequirement.DatafieldRequired
                detail.Append("Required, value=")
            Case DataFieldRequirement.DataFieldOptional
                detail.Append("Optional, value=")
            Case DataFieldRequirement.DatafieldNotRequired
                detail.Append("Not Required, value=")

        End Select

        detail.Append(_issueNumber)
        detail.Append(", Required Length=")
        detail.Append(_issueNumberLength)
        sb.Append(detail.ToString)
        sb.Append(Nl)

        '
        ' Postal code setting
        '
        detail = New System.Text.StringBuilder("PostalCode=")

        Select Case GetDataFieldRequirement(DataFields.PostalCode)

            Case DataFieldRequirement.DatafieldRequired
                detail.Append("Required, value=")
            Case DataFieldRequirement.DataFieldOptional
                detail.Append("Optional, value=")
            Case DataFieldRequirement.DatafieldNotRequired
                detail.Append("Not Required, value=")

        End Select

        detail.Append(_postalCode)
        sb.Append(detail.ToString)
        sb.Append(Nl)

        '
        ' Reference text 1 setting
        '
        detail = New System.Text.StringBuilder("ReferenceText1=")

        Select Case GetDataFieldRequirement(DataFields.ReferenceText1)

            Case DataFieldRequirement.DatafieldRequired
                detail.Append("Required, value=")
            Case DataFieldRequirement.DataFieldOptional
                detail.Append("Optional, value=")
            Case DataFieldRequirement.DatafieldNotRequired
                detail.Append("Not Required, value=")

        End Select

        detail.Append(_referenceText1)
        If IsReferenceTextFieldNumericOnly(1) Then
            detail.Append(", Numeric Only Allowed")
        Else
            detail.Append(", Alphanumeric Allowed")
        End If
        sb.Append(detail.ToString)
        sb.Append(Nl)

        '
        ' Reference text 2 setting
        '
        detail = New System.Text.StringBuilder("ReferenceText2=")

        Select Case GetDataFieldRequirement(DataFields.ReferenceText2)

            Case DataFieldRequirement.DatafieldRequired
                detail.Append("Required, value=")
            Case DataFieldRequirement.DataFieldOptional
                detail.Append("Optional, value=")
            Case DataFieldRequirement.DatafieldNotRequired
                detail.Append("Not Required, value=")

        End Select

        detail.Append(_referenceText2)

        If IsReferenceTextFieldNumericOnly(2) Then
            detail.Append(", Numeric Only Allowed")
        Else
            detail.Append(", Alphanumeric Allowed")
        End If
        sb.Append(detail.ToString)
        sb.Append(Nl)

        '
        ' Reference text 3 setting
        '
        detail = New System.Text.StringBuilder("ReferenceText3=")

        Select Case GetDataFieldRequirement(DataFields.ReferenceText3)

            Case DataFieldRequirement.DatafieldRequired
                detail.Append("Required, value=")
            Case DataFieldRequirement.DataFieldOptional
                detail.Append("Optional, value=")
            Case DataFieldRequirement.DatafieldNotRequired
                detail.Append("Not Required, value=")

        End Select

        detail.Append(_referenceText3)

        If IsReferenceTextFieldNumericOnly(3) Then
            detail.Append(", Numeric Only Allowed")
        Else
            detail.Append(", Alphanumeric Allowed")
        End If
        sb.Append(detail.ToString)
        sb.Append(Nl)

        '
        ' Reference text 4 setting
        '
        detail = New System.Text.StringBuilder("ReferenceText4=")

        Select Case GetDataFieldRequirement(DataFields.ReferenceText4)

            Case DataFieldRequirement.DatafieldRequired
                detail.Append("Required, value=")
            Case DataFieldRequirement.DataFieldOptional
                detail.Append("Optional, value=")
            Case DataFieldRequirement.DatafieldNotRequired
                detail.Append("Not Required, value=")

        End Select

        detail.Append(_referenceText4)

        If IsReferenceTextFieldNumericOnly(4) Then
            detail.Append(", Numeric Only Allowed")
        Else
            detail.Append(", Alphanumeric Allowed")
        End If
        sb.Append(detail.ToString)
        sb.Append(Nl)

        '
        ' Start Date settings
        '
        detail = New System.Text.StringBuilder("StartDate=")

        Select Case GetDataFieldRequirement(DataFields.StartDate)

            Case DataFieldRequirement.DatafieldRequired
                detail.Append("Required, value=")
            Case DataFieldRequirement.DataFieldOptional
                detail.Append("Optional, value=")
            Case DataFieldRequirement.DatafieldNotRequired
                detail.Append("Not Required, value=")

        End Select

        detail.Append(_startDate)
        sb.Append(detail.ToString)
        sb.Append(Nl)

        '
        ' Fuel data fields
        '
        detail = New System.Text.StringBuilder("OdometerReading=")

        Select Case GetDataFieldRequirement(DataFields.OdometerReading)

            Case DataFieldRequirement.DatafieldRequired
                detail.Append("Required, value=")
            Case DataFieldRequirement.DataFieldOptional
                detail.Append("Optional, value=")
            Case DataFieldRequirement.DatafieldNotRequired
                detail.Append("Not Required, value=")

        End Select

        detail.Append(_odometerReading)
        sb.Append(detail.ToString)
        sb.Append(Nl)

        detail = New System.Text.StringBuilder("RegistrationNumber=")

        Select Case GetDataFieldRequirement(DataFields.RegistrationNumber)

            Case DataFieldRequirement.DatafieldRequired
                detail.Append("Required, value=")
            Case DataFieldRequirement.DataFieldOptional
                detail.Append("Optional, value=")
            Case DataFieldRequirement.DatafieldNotRequired
                detail.Append("Not Required, value=")

        End Select

        detail.Append(_registrationNumber)
        sb.Append(detail.ToString)
        sb.Append(Nl)

        '
        ' Allowed Currency information.
        '
        detail = New System.Text.StringBuilder("Allowed Currencies=")
        ' Lists codes only, each followed by a space; currency names and exponents are not
        ' printed.
        For cnt = 0 To _allowedCurrencies.Length - 1
            detail.Append(TextUtils.Concatenate(_allowedCurrencies(cnt).isoCurrencyCode, " "))
        Next cnt
        sb.Append(detail.ToString)
        sb.Append(Nl)
        '
        ' Dcc Info
        '
        detail = New System.Text.StringBuilder("DccAllowed=")
        If _dccAllowed Then

            detail.Append("YES, ")

        Else

            detail.Append("NO, ")

        End If

        detail.Append(TextUtils.Concatenate("ExchangeRate=", _exchangeRate, _
                                    ", Dcc Currency=", _dccCurrency.isoCurrencyCode, _
                                    ", Dcc Amount=", _dccAmount))

        If _dccAccepted Then
            detail.Append(", Dcc Accepted=YES")
        Else
            detail.Append(", Dcc Accepted=NO")
        End If

        detail.Append(TextUtils.Concatenate(", Dcc Trailor=", _dccReceiptTrailor))
        detail.Append(TextUtils.Concatenate(", Dcc Narrative=", _dccNarrative))
        detail.Append(TextUtils.Concatenate(", Formatted Dcc Amount=", _dccFormattedAmount))
        sb.Append(detail.ToString)
        sb.Append(Nl)

        sb.Append(TextUtils.Concatenate("Currency Code=", _currencyCode, Nl))

        '
        ' Transaction Mode setting
        '
        Select Case _transactionMode

            ' Each Select below writes a line only for the values it names; any other value, such
            ' as TransactionMode.Contactless or DataEntryType.Unknown, leaves no line at all.
            Case TransactionMode.CustomerNotPresent

                sb.Append(TextUtils.Concatenate("Transaction Mode=Customer Not Present", Nl))

            Case TransactionMode.CustomerPresent

                sb.Append(TextUtils.Concatenate("Transaction Mode=Customer Present", Nl))

            Case TransactionMode.ContinuousAuthority

                sb.Append(TextUtils.Concatenate("Transaction Mode=Continuous Authority", Nl))

            Case TransactionMode.ECommerce

                sb.Append(TextUtils.Concatenate("Transaction Mode=ECommerce", Nl))

        End Select

        '
        ' data entry settinhg
        '
        Select Case _dataEntryType

            Case DataEntryType.Keyed

                sb.Append(TextUtils.Concatenate("Data Entry=Keyed", Nl))

            Case DataEntryType.Swiped

                sb.Append(TextUtils.Concatenate("Data Entry=Swiped", Nl))

            Case DataEntryType.Chipped

                sb.Append(TextUtils.Concatenate("Data Entry=Chipped", Nl))

            Case DataEntryType.Tapped

                sb.Append(TextUtils.Concatenate("Data Entry=Tapped", Nl))

        End Select

        '
        ' transaction type setting
        '
        Select Case _transactionType

            Case TransactionType.FinalRefund

                sb.Append(TextUtils.Concatenate("Transaction Type=Final Refund", Nl))

            Case TransactionType.FinalSale

                sb.Append(TextUtils.Concatenate("Transaction Type=Final Sale", Nl))

            Case TransactionType.PreauthRefund

                sb.Append(TextUtils.Concatenate("Transaction Type=PreAuth Refund", Nl))

            Case TransactionType.PreauthSale

                sb.Append(TextUtils.Concatenate("Transaction Type=PreAuth Sale", Nl))

            Case TransactionType.Refund

                sb.Append(TextUtils.Concatenate("Transaction Type=Refund", Nl))

            Case TransactionType.Sale

                sb.Append(TextUtils.Concatenate("Transaction Type=Sale", Nl))

            Case TransactionType.PreauthSalePartial

                sb.Append(TextUtils.Concatenate("Transaction Type=preauth Sale Partial", Nl))

            Case TransactionType.FinalSaleAdvise

                sb.Append(TextUtils.Concatenate("Transaction Type=Final Sale Advise", Nl))

        End Select

        '
        ' Transaction state
        '
        Select Case _transactionState

            Case TransactionState.Authorised

                sb.Append(TextUtils.Concatenate("Transaction State=Authorised", Nl))

            Case TransactionState.Cancelled

                sb.Append(TextUtils.Concatenate("Transaction State=Cancelled", Nl))

            Case TransactionState.Declined

                sb.Append(TextUtils.Concatenate("Transaction State=Declined", Nl))

            Case TransactionState.NoTransactionState

                sb.Append(TextUtils.Concatenate("Transaction State=No Transaction State", Nl))

            Case TransactionState.Referred

                sb.Append(TextUtils.Concatenate("Transaction State=Referred", Nl))

        End Select

        '
        ' Auth source setting
        '
        Select Case _authSource

            Case AuthorisationSource.LocalAuthorised

                sb.Append(TextUtils.Concatenate("Authorisation Source=Local", Nl))

            Case AuthorisationSource.NoAuthorisationSource

                sb.Append(TextUtils.Concatenate("Authorisation Source=No Source", Nl))

            Case AuthorisationSource.OnlineAuthorised

                sb.Append(TextUtils.Concatenate("Authorisation Source=Online", Nl))

            Case AuthorisationSource.VoiceAuthorised

                sb.Append(TextUtils.Concatenate("Authorisation Source=Voice", Nl))

        End Select

        '
        ' customer verification setting
        '
        Select Case _customerVerification

            Case CustomerVerification.NoVerification

                sb.Append(TextUtils.Concatenate("Customer Verification=None", Nl))

            Case CustomerVerification.PinAndSignature

                sb.Append(TextUtils.Concatenate("Customer Verification=Pin And Signature", Nl))

            Case CustomerVerification.PinVerification

                sb.Append(TextUtils.Concatenate("Customer Verification=Pin Verification", Nl))

            Case CustomerVerification.SignatureVerification

                sb.Append(TextUtils.Concatenate("Customer Verification=Signature Verification", Nl))

        End Select

        '
        ' Auth code
        '
        sb.Append(TextUtils.Concatenate("Authorisation Code=", _authCode, Nl))

        '
        ' Auth message
        '
        sb.Append(TextUtils.Concatenate("Authorisation Message=", _authMessage, Nl))

        '
        ' cv2/avs message
        '
        sb.Append(TextUtils.Concatenate("CV2/AVS Message=", _cv2AvsMessage, Nl))

        '
        ' Transaction amount
        '
        sb.Append(TextUtils.Concatenate("Transaction Amount=", _transactionAmount, Nl))

        '
        ' Cash amount
        '
        sb.Append(TextUtils.Concatenate("Cash Amount=", _cashAmount, Nl))

        '
        ' card number
        '
        sb.Append(TextUtils.Concatenate("card Number=", _cardNumber, Nl))

        '
        ' track data
        '
        sb.Append(TextUtils.Concatenate("Track Data=", _trackData, Nl))

        '
        ' card scheme
        '
        sb.Append(TextUtils.Concatenate("Card Scheme=", _cardScheme, Nl))

        '
        ' merchant number
        '
        sb.Append(TextUtils.Concatenate("Merchant Number=", _merchantNumber, Nl))

        '
        ' terminal id
        '
        sb.Append(TextUtils.Concatenate("Terminal Id=", _terminalId, Nl))

        '
        ' transaction date
        '
        sb.Append(TextUtils.Concatenate("Transaction Date=", _transactionDate, Nl))

        '
        ' transaction time
        '
        sb.Append(TextUtils.Concatenate("Transaction Time=", _transactionTime, Nl))

        '
        ' Token actions
        '
        Select Case _tokenAction

            Case TokenAction.NoTokenAction

                sb.Append(TextUtils.Concatenate("Token Action=No Token Action", Nl))

            Case TokenAction.AddCardNumber

                sb.Append(TextUtils.Concatenate("Token Action=Add Card Number", Nl))

            Case TokenAction.DeleteToken

                sb.Append(TextUtils.Concatenate("Token Action=Delete Token", Nl))

            Case TokenAction.LookupToken

                sb.Append(TextUtils.Concatenate("Token Action=Lookup Token", Nl))

        End Select

        '
        ' cv2 results
        '
        Select Case _cv2CheckResult

            Case Cv2Result.NoCv2Result

                sb.Append(TextUtils.Concatenate("CV Result=No result", Nl))

            Case Cv2Result.Cv2Matched

                sb.Append(TextUtils.Concatenate("CV Result=Matched", Nl))

            Case Cv2Result.Cv2NotMatched

                sb.Append(TextUtils.Concatenate("CV Result=Not Matched", Nl))

            Case Cv2Result.Cv2NotChecked

                sb.Append(TextUtils.Concatenate("CV2 Result=Not Checked", Nl))

        End Select

        '
        ' AVS check Result
        '
        Select Case _avsCheckResult

            Case AvsResult.NoAvsResult

                sb.Append(TextUtils.Concatenate("AVS Result=No Result", Nl))

            Case AvsResult.AvsNotMatched

                sb.Append(TextUtils.Concatenate("AVS Result=Not Matched", Nl))

            Case AvsResult.AvsMatched

                sb.Append(TextUtils.Concatenate("AVS Result=matched", Nl))

            Case AvsResult.AvsNotChecked

                sb.Append(TextUtils.Concatenate("AVS Result=Not Checked", Nl))

            Case AvsResult.AvsPartialMatch

                sb.Append(TextUtils.Concatenate("AVS Result=Partial Match", Nl))

        End Select

        '
        ' token value
        '
        sb.Append(TextUtils.Concatenate("Token=", _token, Nl))

        '
        ' Add taxfree information if required
        '
        sb.Append(TextUtils.Concatenate("Taxfree Site ID=", _taxFreeSiteId, Nl))
        sb.Append(TextUtils.Concatenate("Taxfree Till ID=", _taxFreeTillId, Nl))

        If _taxFreeRefundType = TaxFreeRefundType.RefundTypeCard Then

            sb.Append(TextUtils.Concatenate("Taxfree Refund Type=Cash", Nl))

        Else

            sb.Append(TextUtils.Concatenate("Taxfree Refund Type=Card", Nl))

        End If

        sb.Append(TextUtils.Concatenate("Taxfree Quantity=", _taxFreeQuantity, Nl))
        sb.Append(TextUtils.Concatenate("Taxfree Tourist Name=", _taxFreeTouristName, Nl))

        ' Guards against Nothing because the product lists are created only on the first read of
        ' their properties.
        If Not _taxFreeProductInfo Is Nothing Then

            For cnt = 0 To _taxFreeProductInfo.ProductCount - 1

                sb.Append(TextUtils.Concatenate("Taxfree Product(", cnt, ")=", _
                                                   _taxFreeProductInfo.GetProductDescription(cnt), ",", _
                                                   _taxFreeProductInfo.GetProductCode(cnt), ",", _
                                                   _taxFreeProductInfo.GetProductvatRate(cnt)))
                sb.Append(Nl)

            Next cnt

        End If

        sb.Append(TextUtils.Concatenate("Taxfree Vat Rate=", _taxFreeVatRate, Nl))
        sb.Append(TextUtils.Concatenate("Taxfree Vat Amount=", _taxFreeVatAmount, Nl))
        sb.Append(TextUtils.Concatenate("Taxfree Admin Fee=", _taxFreeAdminFee, Nl))
        sb.Append(TextUtils.Concatenate("Taxfree Refund Amount=", _taxFreeRefundAmount, Nl))
        sb.Append(TextUtils.Concatenate("Taxfree Form Number=", _taxFreeFormNumber, Nl))
        sb.Append(TextUtils.Concatenate("Taxfree Form Number2=", _taxfreeFormNumber2, Nl))

        Select Case _taxFreeProvider

            Case TaxFreeProvider.ProviderEuroRefund

                sb.Append(TextUtils.Concatenate("Taxfree Provider=EuroRefund", Nl))

            Case TaxFreeProvider.ProviderGBIso

                sb.Append(TextUtils.Concatenate("Taxfree Provider=GBISO", Nl))

            Case TaxFreeProvider.ProviderGBTaxFree

                sb.Append(TextUtils.Concatenate("Taxfree Provider=GBTaxFree", Nl))

        End Select

        sb.Append(TextUtils.Concatenate("Taxfree Merchant Id=", _taxFreeMerchantId, Nl))
        sb.Append(TextUtils.Concatenate("Taxfree Client Id=", _taxFreeClientId, Nl))
        sb.Append(TextUtils.Concatenate("Taxfree RenderedCheck=", _taxFreeRenderedReceipt, Nl))
        sb.Append(TextUtils.Concatenate("Taxfree Reference Number=", _taxFreeReferenceNumber, Nl))
        sb.Append(TextUtils.Concatenate("Taxfree Card Data=", _taxFreeCardData, Nl))
        sb.Append(TextUtils.Concatenate("Taxfree Token=", _taxFreeToken, Nl))
        sb.Append(TextUtils.Concatenate("Taxfree Operator Id=", _taxFreeOperatorId, Nl))

        sb.Append(TextUtils.Concatenate("TaxFree Merchant Receipt=", _taxfreeMerchantReceipt, Nl))
        sb.Append(TextUtils.Concatenate("TaxFree Customer Receipt=", _taxfreeCustomerReceipt, Nl))

        '
        ' Taxfree token type
        '
        Select Case _taxFreeTokenLookupType

            Case TaxFreeTokenType.TokenTypeGlobalBlueCard

                sb.Append(TextUtils.Concatenate("Taxfree Token Type=GlobalBlueCard", Nl))

            Case TaxFreeTokenType.TokenTypeOtherCard

                sb.Append(TextUtils.Concatenate("Taxfree Token Type=OtherCard", Nl))

            Case TaxFreeTokenType.TokenTypePassword

                sb.Append(TextUtils.Concatenate("Taxfree Token Type=Password", Nl))

            Case TaxFreeTokenType.TokenTypePhoneNumber

                sb.Append(TextUtils.Concatenate("Taxfree Token Type=PhoneNumber", Nl))

            Case Else

                sb.Append(TextUtils.Concatenate("Taxfree Token Type=None", Nl))

        End Select

        If _taxfreeTransaction Then

            sb.Append(TextUtils.Concatenate("Taxfree Transaction=TRUE", Nl))

        Else

            sb.Append(TextUtils.Concatenate("Taxfree Transaction=FALSE", Nl))

        End If

        If _taxfreeElligible Then

            sb.Append(TextUtils.Concatenate("Taxfree Elligible=TRUE", Nl))

        Else

            sb.Append(TextUtils.Concatenate("Taxfree Elligible=FALSE", Nl))

        End If

        sb.Append(TextUtils.Concatenate("Customer Country Code=", _customerCountryCode, Nl))

        '
        ' Add ecommerce information if required.
        '
        sb.Append(TextUtils.Concatenate("Ecommerce CardHolder Auth Value=", _ecommerceCardHolderAuthValue, Nl))
        sb.Append(TextUtils.Concatenate("Ecommerce TransactionId=", _ecommerceTransactionId, Nl))
        sb.Append(TextUtils.Concatenate("Ecommerce Indicator=", _ecommerceIndicator, Nl))

        Select Case _ecommerceSecurityAttempted

            Case EcommerceSecurityAttempted.NoSecurity

                sb.Append(TextUtils.Concatenate("Ecommerce Security Attempted=No Security", Nl))

            Case EcommerceSecurityAttempted.McSecureCodeSecurity

                sb.Append(TextUtils.Concatenate("Ecommerce Security Attempted=Mastercard Secure Code Security", Nl))

            Case EcommerceSecurityAttempted.SslMcSecureCodeSecurity

                sb.Append(TextUtils.Concatenate("Ecommerce Security Attempted=SSL Mastercard Secure Code Security", Nl))

            Case EcommerceSecurityAttempted.SslSecurity

                sb.Append(TextUtils.Concatenate("Ecommerce Security Attempted=SSL Security", Nl))

            Case EcommerceSecurityAttempted.SslVbvSecurity

                sb.Append(TextUtils.Concatenate("Ecommerce Security Attempted=SSL Verified By Visa Security", Nl))

            Case EcommerceSecurityAttempted.VbvSecurity

                sb.Append(TextUtils.Concatenate("Ecommerce Security Attempted=Verified By Visa Security", Nl))

        End Select

        Select Case _ecommerceSecurityResult

            Case EcommerceSecurityResult.SecurityNoResult

                sb.Append(TextUtils.Concatenate("Ecommerce Security Result=No Result", Nl))

            Case EcommerceSecurityResult.SecurityAuthSuccessful

                sb.Append(TextUtils.Concatenate("Ecommerce Security Result=Authorisation Successful", Nl))

            Case EcommerceSecurityResult.SecurityAuthAttempted

                sb.Append(TextUtils.Concatenate("Ecommerce Security Result=Authorisation Attempted", Nl))

            Case EcommerceSecurityResult.SecurityUnableToVerify

                sb.Append(TextUtils.Concatenate("Ecommerce Security Result=Unable to Verify", Nl))

        End Select

        '
        ' Add emv information if available
        '
        sb.Append(TextUtils.Concatenate("EmvApplicationIdentifier=", _emvApplicationIdentifier, Nl))
        sb.Append(TextUtils.Concatenate("EmvPanSequenceNo=", _emvPanSequenceNo, Nl))
        sb.Append(TextUtils.Concatenate("EmvTransactionCryptogram=", _emvTransactionCryptogram, Nl))
        sb.Append(TextUtils.Concatenate("EmvAip=", _emvAip, Nl))
        sb.Append(TextUtils.Concatenate("EmvAtc=", _emvAtc, Nl))
        sb.Append(TextUtils.Concatenate("EemvUnpredictableNumber=", _emvUnpredictableNumber, Nl))
        sb.Append(TextUtils.Concatenate("EmvTvr=", _emvTvr, Nl))
        sb.Append(TextUtils.Concatenate("EmvIad=", _emvIad, Nl))
        sb.Append(TextUtils.Concatenate("EmvCid=", _emvCid, Nl))
        sb.Append(TextUtils.Concatenate("EmvCvmr=", _emvCvmr, Nl))
        sb.Append(TextUtils.Concatenate("EmvAppVersion=", _emvAppVersion, Nl))
        sb.Append(TextUtils.Concatenate("EmvTerminalType=", _emvTerminalType, Nl))
        sb.Append(TextUtils.Concatenate("EmvTerminalCapabilities=", _emvTerminalCapabilities, Nl))
        sb.Append(TextUtils.Concatenate("EmvIssuerAuthData=", _emvIssuerAuthData, Nl))
        sb.Append(TextUtils.Concatenate("EmvIssuerScriptData=", _emvIssuerScriptData, Nl))
        sb.Append(TextUtils.Concatenate("EmvResponseCode=", _emvResponseCode, Nl))
        sb.Append(TextUtils.Concatenate("EmvTsi=", _emvTsi, Nl))
        sb.Append(TextUtils.Concatenate("EmvApplicationLabel=", _emvApplicationLabel, Nl))
        sb.Append(TextUtils.Concatenate("EmvPreferredApplicationLabel=", _emvPreferredApplicationLabel, Nl))
        sb.Append(TextUtils.Concatenate("EmvAuc=", _emvAuc, Nl))
        sb.Append(TextUtils.Concatenate("EmvIacDenial=", _emvIacDenial, Nl))
        sb.Append(TextUtils.Concatenate("EmvIacOnline=", _emvIacOnline, Nl))
        sb.Append(TextUtils.Concatenate("EmvIacDefault", _emvIacDefault, Nl))
        sb.Append(TextUtils.Concatenate("EmvDfName", _emvDfName, Nl))
        sb.Append(TextUtils.Concatenate("EmvTransactionType", _emvTransactionType, Nl))
        sb.Append(TextUtils.Concatenate("EmvIssuerKeyindex", _emvIssuerkeyIndex, Nl))
        sb.Append(TextUtils.Concatenate("EmvOfflineAuthCode", _emvOfflineAuthCode, Nl))
        '
        ' add fuel specific information if it is available
        '
        sb.Append(TextUtils.Concatenate("VehicleCode", _vehicleCode, Nl))
        sb.Append(TextUtils.Concatenate("DriverCode", _driverCode, Nl))
        Select Case _cardClass
            Case CardClass.CreditCard

                sb.Append(TextUtils.Concatenate("Card Class=Credit Card", Nl))

            Case CardClass.DebitCard

                sb.Append(TextUtils.Concatenate("Card Class=Debit Card", Nl))

            Case CardClass.FuelCard

                sb.Append(TextUtils.Concatenate("Card Class=Fuel Card", Nl))

            Case CardClass.GiftCard

                sb.Append(TextUtils.Concatenate("Card Class=Gift Card", Nl))

            Case CardClass.LoyaltyCard

                sb.Append(TextUtils.Concatenate("Card Class=Loyalty Card", Nl))

            Case Else

                sb.Append(TextUtils.Concatenate("Card Class=Unknown", Nl))

        End Select

        ' Lists allowed fuel products by code and description, then transaction products by code,
        ' amount, litres and quantity.
        If Not _fuelProductInfo Is Nothing Then

            For cnt = 0 To _fuelProductInfo.AllowedProductCount - 1

                sb.Append(TextUtils.Concatenate("Allowed Fuel Product(", cnt, ")=", _
                                                   _fuelProductInfo.GetAllowedProductField(cnt, FuelProductInfo.AllowedFuelProductFields.ProductCode), ",", _
                                                   _fuelProductInfo.GetAllowedProductField(cnt, FuelProductInfo.AllowedFuelProductFields.Description)))
                sb.Append(Nl)

            Next cnt

            For cnt = 0 To _fuelProductInfo.TransactionProductCount - 1

                sb.Append(TextUtils.Concatenate("Transaction Fuel Product(", cnt, ")=", _
                                                   _fuelProductInfo.GetTransactionProductField(cnt, FuelProductInfo.FuelTransactionProductFields.ProductCode), ",", _
                                                   _fuelProductInfo.GetTransactionProductField(cnt, FuelProductInfo.FuelTransactionProductFields.Amount), ",", _
                                                   _fuelProductInfo.GetTransactionProductField(cnt, FuelProductInfo.FuelTransactionProductFields.Litres), ",", _
                                                   _fuelProductInfo.GetTransactionProductField(cnt, FuelProductInfo.FuelTransactionProductFields.Quantity)))
                sb.Append(Nl)

            Next cnt

        End If

        ' The start-transaction mask is printed as its number, e.g. 12 for Chipped and Tapped.
        sb.Append(TextUtils.Concatenate("StartTransaction Allowed DataEntry Types=", _startTransactionDataEntryTypes))
        sb.Append(Nl)
        If _startTransactionAcceptedByPed Then
            sb.Append("StartTransaction Accepted by ped=TRUE")
        Else
            sb.Append("StartTransaction Accepted by ped=FALSE")
        End If

        sb.Append(Nl)

        If _fuelBunkerCard Then
            sb.Append("Fuel Bunker Card=TRUE")
        Else
            sb.Append("Fuel Bunker Card=FALSE")
        End If

        sb.Append(Nl)

        If _fuelPrintBunkerTotal Then
            sb.Append("Fuel Print Bunker Total=TRUE")
        Else
            sb.Append("Fuel Print Bunker Total=FALSE")
        End If

        sb.Append(Nl)

        Return sb.ToString

    End Function

    Public Function ConstructAndSetFormNumber() As Integer

        ' retVal 1 is the failure result. For ProviderGBTaxFree it always ends as ERROR_SUCCESS,
        ' so only other providers return 1.
        Dim retVal As Integer = 1
        Dim formNumber As New System.Text.StringBuilder("")
        Dim padExtractor As New PadExtract
        Dim authCodeStr As String = ""
        Dim clientId() As String = {}

        Select Case _taxFreeProvider

            Case TaxFreeProvider.ProviderGBTaxFree


                ' Breaks the client id into its "-"-separated parts; part 0 is never used.
                clientId = TextUtils.BreakoutListOfFieldValues(_taxFreeClientId, "-")

                ' Needs at least four parts, with parts 1 to 3 reading as positive numbers;
                ' AndAlso stops before indexing when there are fewer parts. For "X-123-45-6" the
                ' parts are "X", "123", "45" and "6".
                If clientId.Length >= 4 AndAlso TextUtils.ConvertToInt(clientId(1)) > 0 AndAlso _
                    TextUtils.ConvertToInt(clientId(2)) > 0 AndAlso TextUtils.ConvertToInt(clientId(3)) > 0 Then


                    ' Parts 1, 2 and 3 are padded with PadString to widths 5, 4 and 3, so the
                    ' example gives "00123", "0045" and "006".
                    formNumber.Append(padExtractor.PadString(clientId(1), PadExtract.PaddingType.PadLeadingZeros, 5))
                    formNumber.Append(padExtractor.PadString(clientId(2), PadExtract.PaddingType.PadLeadingZeros, 4))
                    formNumber.Append(padExtractor.PadString(clientId(3), PadExtract.PaddingType.PadLeadingZeros, 3))
                    ' Substring(3, 1) takes the fourth character of the year, its last digit for a
                    ' four-digit year. The day of the year follows as three digits, so day 45
                    ' becomes "045".
                    formNumber.Append(Date.Now.Year.ToString.Substring(3, 1))
                    formNumber.Append(padExtractor.PadString(Date.Now.DayOfYear.ToString, PadExtract.PaddingType.PadLeadingZeros, 3))

                    ' The text of DateToUtc(Date.Now) is cut to its last eight characters when
                    ' longer, then padded to eight.
                    authCodeStr = DateTimeUtils.DateToUtc(Date.Now).ToString
                    If authCodeStr.Length > 8 Then authCodeStr = authCodeStr.Substring(authCodeStr.Length - 8)
                    formNumber.Append(padExtractor.PadString(authCodeStr, PadExtract.PaddingType.PadLeadingZeros, 8))
                    ' A check digit from CalculateLuhnDigit over everything appended so far ends
                    ' the number. When every width is met exactly, the number is 5 + 4 + 3 + 1 + 3
                    ' + 8 + 1 = 25 characters long.
                    formNumber.Append(CStr(CheckCharacters.CalculateLuhnDigit(formNumber.ToString)))

                    '
                    ' Save provider siteid in _taxfreesiteid, and form number in _taxfreeFormnumber
                    '
                    _taxFreeSiteId = clientId(1)
                    _taxFreeFormNumber = formNumber.ToString
                    retVal = ErrorCodes.ERROR_SUCCESS

                End If

                ' A client id that cannot be parsed empties the form number and still returns
                ' ERROR_SUCCESS, so callers can only tell the cases apart by an empty
                ' TaxFreeFormNumber.
                If retVal <> ErrorCodes.ERROR_SUCCESS Then

                    _taxFreeFormNumber = ""
                    retVal = ErrorCodes.ERROR_SUCCESS

                End If

            Case Else

                ' Any other provider logs a warning, keeps the current form number and returns 1.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warnings, TextUtils.Concatenate("Taxfree provider not supported for form number construction. Provider=", CInt(_taxFreeProvider), ")"), 0, New ErrorInfo)

        End Select

        Return retVal

    End Function

    ''' <summary>
    ''' Decodes the encoded taxfree receipt.
    ''' </summary>
    ''' <returns>A string containing the decoded receipt information.</returns>
    Public Function GetDecodedTaxfreeReceipt() As String

        ' The three decoded-receipt functions differ only in which rendered field
        ' DecodeReceiptData reads: TaxfreeRenderedReceipt here, then MerchantRenderedReceipt and
        ' CustomerRenderedReceipt.
        Return DecodeReceiptData(EncodedReceiptType.TaxfreeForm)

    End Function

    ''' <summary>
    ''' Decodes the encoded merchant receipt.
    ''' </summary>
    ''' <returns>A string containing the decoded receipt information.</returns>
    Public Function GetDecodedMerchantReceipt() As String

        Return DecodeReceiptData(EncodedReceiptType.MerchantReceipt)

    End Function

    ''' <summary>
    ''' Decodes the encoded customer receipt.
    ''' </summary>
    ''' <returns>A string containing the decoded receipt information.</returns>
    Public Function GetDecodedCustomerReceipt() As String

        Return DecodeReceiptData(EncodedReceiptType.CustomerReceipt)

    End Function

    Public Function ConstructGBISOProductInformation() As String

        Dim formattedData As New System.Text.StringBuilder("")
        Dim cnt As Integer = 0
        Dim productDescription As String = ""

        ' Reads the field directly, not the lazy TaxFreeProductInfo property, so the product list
        ' must exist before this call, for instance through a read of that property; otherwise the
        ' loop fails on Nothing. An empty list gives an empty string.
        For cnt = 0 To _taxFreeProductInfo.ProductCount - 1

            ' After the first entry the buffer always holds at least the "~" separators, so "@"
            ' goes before every entry except the first.
            If formattedData.ToString.Trim <> "" Then

                formattedData.Append("@")

            End If

            ' Descriptions longer than 15 characters are cut to their first 15.
            If _taxFreeProductInfo.GetProductDescription(cnt).Length > 15 Then

                productDescription = _taxFreeProductInfo.GetProductDescription(cnt).Substring(0, 15)

            Else
                productDescription = _taxFreeProductInfo.GetProductDescription(cnt)

            End If

            ' One entry is description, quantity, VAT rate and sale amount joined by "~"; two
            ' products might give "Shirt~2~2000~5000@Hat~1~2000~1500".
            formattedData.Append((productDescription) & "~" & _
                                          _taxFreeProductInfo.GetProductQuantity(cnt) & "~" & _
                                          _taxFreeProductInfo.GetProductvatRate(cnt) & "~" & _
                                          _taxFreeProductInfo.GetSaleAmount(cnt))
        Next cnt

        Return formattedData.ToString

    End Function

    '
    ' proeprties
    '

   
    Public Property DccAccepted() As Boolean
        Get
            ' Read only by ValidateObject and ToString in this class; True adds the DCC checks to
            ' authorisation validation.
            Return _dccAccepted
        End Get

        Set(ByVal value As Boolean)
            _dccAccepted = value
        End Set
    End Property

    Public Property DccAllowed() As Boolean
        Get
            Return _dccAllowed
        End Get

        Set(ByVal value As Boolean)
            ' Setting True lets CalculateDccAmount run without AddDccInformation, in which case
            ' the rate and currency must come from SetDccValues.
            _dccAllowed = value
        End Set
    End Property

    Public Property CardNumber() As String
        Get
            Return _cardNumber
        End Get
        Set(ByVal value As String)
            ' ValidateObject needs this non-empty for keyed entry, and ConvertPanToGuidFormat
            ' rewrites it in place.
            _cardNumber = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property ExpiryDate() As String
        Get
            Return _expiryDate
        End Get
        Set(ByVal value As String)
            ' Checked by ValidateObject as four numeric characters when required or supplied, and
            ' emptied there when not required.
            _expiryDate = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property StartDate() As String
        Get
            Return _startDate
        End Get
        Set(ByVal value As String)
            ' Validated like the expiry date, and likewise emptied by authorisation validation
            ' when not required.
            _startDate = TextUtils.ConvertNothingToString(value)
        End Set
    End Property


    Public Property IssueNumber() As String
        Get
            Return _issueNumber
        End Get
        Set(ByVal value As String)
            ' Must match IssueNumberLength exactly when required or supplied.
            _issueNumber = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property Cv2Number() As String
        Get
            Return _cv2Number
        End Get
        Set(ByVal value As String)
            ' Must match Cv2NumberLength exactly and be numeric when required or supplied.
            _cv2Number = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property PostalCode() As String
        Get
            Return _postalCode
        End Get
        Set(ByVal value As String)
            ' Accepted by ValidateObject at up to eight characters of any content.
            _postalCode = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property AddressDigits() As String
        Get
            Return _addressDigits
        End Get
        Set(ByVal value As String)
            ' Must be numeric when required or supplied; this is the first field ValidateObject
            ' checks.
            _addressDigits = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property CurrencyCode() As String
        Get
            Return _currencyCode
        End Get
        Set(ByVal value As String)
            ' Looked up in the allowed list by ValidateObject, CalculateDccAmount,
            ' GetFormattedAmount and GetBaseCurrencyExponent to find its exponent.
            _currencyCode = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

   
    Public Property ReferenceText1() As String
        Get
            Return _referenceText1
        End Get
        Set(ByVal value As String)
            _referenceText1 = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property ReferenceText2() As String
        Get
            Return _referenceText2
        End Get
        Set(ByVal value As String)
            _referenceText2 = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property ReferenceText3() As String
        Get
            Return _referenceText3
        End Get
        Set(ByVal value As String)
            _referenceText3 = TextUtils.ConvertNothingToString(value)
        End Set
    End Property
    Public Property ReferenceText4() As String
        Get
            Return _referenceText4
        End Get
        Set(ByVal value As String)
            _referenceText4 = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property TransactionAmount() As String
        Get
            Return _transactionAmount
        End Get
        Set(ByVal value As String)
            ' Text in minor units: ValidateObject needs it numeric, CalculateDccAmount divides it
            ' by 10 to the currency exponent, and CalculateTaxFreeAmounts multiplies it by the VAT
            ' rate and divides by 10000.
            _transactionAmount = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property CashAmount() As String
        Get
            Return _cashAmount
        End Get
        Set(ByVal value As String)
            ' Checked by ValidateObject only when TransType is SaleWithCash.
            _cashAmount = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property TransMode() As TransactionMode
        Get
            Return _transactionMode
        End Get
        Set(ByVal Value As TransactionMode)
            ' A single value; CustomerNotPresent, the default, makes ValidateObject demand keyed
            ' entry.
            _transactionMode = Value
        End Set
    End Property

    Public Property TransType() As TransactionType
        Get
            Return _transactionType
        End Get
        Set(ByVal Value As TransactionType)
            ' A single value whose bit must be in the allowed mask for authorisation validation to
            ' pass.
            _transactionType = Value
        End Set
    End Property

    Public Property DataEntry() As DataEntryType
        Get
            Return _dataEntryType
        End Get
        Set(ByVal Value As DataEntryType)
            _dataEntryType = Value
        End Set
    End Property

    Public Property AuthSource() As AuthorisationSource
        Get
            Return _authSource
        End Get
        Set(ByVal Value As AuthorisationSource)
            _authSource = Value
        End Set
    End Property

    Public Property CardTokenAction() As TokenAction
        Get
            Return _tokenAction
        End Get
        Set(ByVal Value As TokenAction)
            _tokenAction = Value
        End Set
    End Property

    Public Property Cv2AvsMessage() As String
        Get
            Return _cv2AvsMessage
        End Get
        Set(ByVal value As String)
            _cv2AvsMessage = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property AuthorisationMessage() As String
        Get
            Return _authMessage
        End Get
        Set(ByVal value As String)
            _authMessage = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public ReadOnly Property AllowedCurrencyCount() As Integer
        Get
            ' Equals the length of the internal currency array; valid indices for
            ' GetAllowedCurrencyInfo run from 0 to this value minus 1.
            Return _allowedCurrencyCount
        End Get

    End Property

    Public Property TransactionReference() As Integer
        Get
            Return _transactionReference
        End Get
        Set(ByVal Value As Integer)
            _transactionReference = Value
        End Set
    End Property

    Public Property CurrentTransactionState() As TransactionState
        Get
            Return _transactionState
        End Get
        Set(ByVal Value As TransactionState)
            _transactionState = Value
        End Set
    End Property

    Public Property TrackData() As String
        Get
            Return _trackData
        End Get
        Set(ByVal value As String)
            _trackData = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    ''' <summary>
    ''' Contains the authorisation code that will be returned when
    ''' settling this transaction. Values of up to 6 characters long
    ''' are accepted.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AuthorisationCode() As String
        Get
            Return _authCode
        End Get
        Set(ByVal value As String)
            _authCode = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property CardScheme(Optional ByVal returnSubScheme As Boolean = False) As String
        Get
            If Not returnSubScheme Then
                ' Unless the sub-scheme is asked for, a value longer than three characters
                ' starting "S:" or "s:" loses the prefix in the stored field itself. "S:AB"
                ' becomes "AB", and later calls, even with returnSubScheme True, get "AB"; "S:A"
                ' stays as it is.
                If _cardScheme.Length > 3 AndAlso _cardScheme.Substring(0, 2).ToUpper = "S:" Then
                    _cardScheme = _cardScheme.Substring(2)
                End If
            End If
            Return _cardScheme
        End Get
        Set(ByVal value As String)
            ' Only an empty scheme can be set, so the first non-empty value stays for the life of
            ' the object. Assigning Nothing or "" while empty stores "".
            If String.IsNullOrEmpty(_cardScheme) Then
                _cardScheme = TextUtils.ConvertNothingToString(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The card's name as receipts print it: the scheme name, e.g. "VISA".
    ''' </summary>
    Public ReadOnly Property CardName() As String
        Get
            ' Calls CardScheme with returnSubScheme False, so reading CardName strips any "S:"
            ' prefix from the stored scheme.
            Return CardScheme
        End Get
    End Property

  
    Public Property TerminalId() As String
        Get
            Return _terminalId
        End Get
        Set(ByVal value As String)
            _terminalId = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property MerchantNumber() As String
        Get
            Return _merchantNumber
        End Get
        Set(ByVal value As String)
            _merchantNumber = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property TransactionDate() As String
        Get
            Return _transactionDate
        End Get
        Set(ByVal value As String)
            _transactionDate = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property TransactionTime() As String
        Get
            Return _transactionTime
        End Get
        Set(ByVal value As String)
            _transactionTime = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property GratuityAmount() As String
        Get
            Return _gratuityAmount
        End Get
        Set(ByVal value As String)
            _gratuityAmount = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property DccGratuityAmount() As String
        Get
            Return _dccGratuityAmount
        End Get
        Set(ByVal value As String)
            ' Also written by SetDccValues, which stores "" when that argument is omitted.
            _dccGratuityAmount = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property CustomerVerificationMethod() As CustomerVerification
        Get
            Return _customerVerification
        End Get
        Set(ByVal Value As CustomerVerification)
            _customerVerification = Value
        End Set
    End Property

    Public Property ReferralPhoneNumber() As String
        Get
            Return _referralPhoneNo
        End Get
        Set(ByVal value As String)
            _referralPhoneNo = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property Cv2NumberLength() As Integer
        Get
            Return _cv2Length
        End Get
        Set(ByVal Value As Integer)
            ' The exact length ValidateObject demands of a CV2; it starts at 0.
            _cv2Length = Value
        End Set
    End Property

    Public Property IssueNumberLength() As Integer
        Get
            Return _issueNumberLength
        End Get
        Set(ByVal Value As Integer)
            ' The exact length ValidateObject demands of an issue number; it starts at 0.
            _issueNumberLength = Value
        End Set
    End Property

    Public Property TokenCardAction() As TokenAction
        Get
            Return _tokenAction
        End Get
        Set(ByVal Value As TokenAction)
            ' Same field as CardTokenAction, so either property reads what the other wrote.
            _tokenAction = Value
        End Set
    End Property

    Public Property Cv2CheckResult() As Cv2Result
        Get
            Return _cv2CheckResult
        End Get
        Set(ByVal Value As Cv2Result)
            _cv2CheckResult = Value
        End Set
    End Property

    Public Property AvsCheckResult() As AvsResult
        Get
            Return _avsCheckResult
        End Get
        Set(ByVal Value As AvsResult)
            _avsCheckResult = Value
        End Set
    End Property

    Public Property Token() As String
        Get
            Return _token
        End Get
        Set(ByVal value As String)
            _token = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property ObscuredCardNumber() As String
        Get
            Return _obscuredCardNumber
        End Get
        Set(ByVal value As String)
            _obscuredCardNumber = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    ''' <summary>Gets or sets Taxfree site ID. </summary>
    ''' <value>A string containing the Taxfree site ID.</value>
    ''' <remarks>Only used for the GB ISO taxfree protocol.  
    ''' All other providers use client_id 
    ''' field. </remarks>
    Public Property TaxFreeSiteId() As String
        Get
            Return _taxFreeSiteId
        End Get
        Set(ByVal value As String)
            ' ConstructAndSetFormNumber overwrites this with part 1 of the client id when it
            ' builds a number.
            _taxFreeSiteId = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    ''' <summary>Gets or sets Taxfree till ID. </summary>
    ''' <value>A string containing the Taxfree till ID, usually 00.</value>
    ''' <remarks></remarks>
    Public Property TaxFreeTillId() As String
        Get
            Return _taxFreeTillId
        End Get
        Set(ByVal value As String)
            _taxFreeTillId = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    ''' <summary>Gets or sets whether the refund should be in cash or card. </summary>
    ''' <value><see cref="TaxFreeRefundType"/> values.</value>
    ''' <remarks> </remarks>
    Public Property TaxFreeTypeOfRefund() As TaxFreeRefundType
        Get
            Return _taxFreeRefundType
        End Get
        Set(ByVal value As TaxFreeRefundType)
            _taxFreeRefundType = value
        End Set
    End Property

    ''' <summary>Gets or sets quantity of goods, specific to Macedonian Taxfree Provider. </summary>
    ''' <value>The number of goods purchased.</value>
    ''' <remarks></remarks>
    Public Property TaxFreeQuatity() As Integer
        Get
            Return _taxFreeQuantity
        End Get
        Set(ByVal value As Integer)
            _taxFreeQuantity = value
        End Set
    End Property

    ''' <summary>Gets or sets Taxfree Tourist Name. </summary>
    ''' <value>String containing the tourist name.</value>
    ''' <remarks></remarks>
    Public Property TaxFreeTouristName() As String
        Get
            Return _taxFreeTouristName
        End Get
        Set(ByVal value As String)
            _taxFreeTouristName = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    ''' <summary>Gets Taxfree product information. </summary>
    ''' <value><see cref="TaxfreeProductInfo"/> object containing the taxfree product details.</value>
    ''' <remarks>Multiple products can be added, or various items can be removed 
    ''' or all products removed the property set to nothing. To use, first get the 
    ''' property as an array, then access product information as array element value.
    ''' Use <see cref="TaxfreeProductInfo"/> to add or remove new products, or use the product
    ''' count property to determine validity of indexing. </remarks>
    Public ReadOnly Property TaxFreeProductInfo() As TaxfreeProductInfo
        Get
            ' Creates the product list on first read, so this property never returns Nothing; the
            ' object is kept and deep-copied by CopyObject.
            If _taxFreeProductInfo Is Nothing Then
                _taxFreeProductInfo = New TaxfreeProductInfo
            End If
            Return _taxFreeProductInfo
        End Get
        
    End Property

    ''' <summary>Gets or sets Taxfree VAT rate.</summary>
    ''' <value>String containing the taxfree vat rate as a percentage of tax*100 or a specific amount
    ''' depending on the provider.</value>
    ''' <remarks>See the <see cref="TaxFreeProvider">Provider</see> property and ordering required for the 
    ''' number magnitude and <see cref="TaxFreeProductInfo">Product Information</see> property use of this 
    ''' value.</remarks>
    Public Property TaxFreeVatRate() As String
        Get
            Return _taxFreeVatRate
        End Get
        Set(ByVal value As String)
            ' CalculateTaxFreeAmounts reads this as a percentage times 100 (2000 for 20%) and
            ' refuses non-numeric text.
            _taxFreeVatRate = TextUtils.ConvertNothingToString(value)
        End Set
    End Property


    Public Property TaxFreeVatAmount() As String
        Get
            Return _taxFreeVatAmount
        End Get
        Set(ByVal value As String)
            ' Written by CalculateTaxFreeAmounts only when a VAT rate is set; otherwise it keeps
            ' what a caller stored.
            _taxFreeVatAmount = TextUtils.ConvertNothingToString(value)
        End Set
    End Property


    Public Property TaxFreeAdminFee() As String
        Get
            Return _taxFreeAdminFee
        End Get
        Set(ByVal value As String)
            ' An input to CalculateTaxFreeAmounts for CalcTypeFixedAdminFee and an output for the
            ' other types.
            _taxFreeAdminFee = TextUtils.ConvertNothingToString(value)
        End Set
    End Property


    Public Property TaxFreeRefundAmount() As String
        Get
            Return _taxFreeRefundAmount
        End Get
        Set(ByVal value As String)
            ' For CalcTypeFixedRefundAmount this is an input amount and for CalcTypeFixedAdminFee
            ' an output. For the other types it holds a rate times 100, which the calculation
            ' replaces with an amount.
            _taxFreeRefundAmount = TextUtils.ConvertNothingToString(value)
        End Set
    End Property


    Public Property TaxFreeFormNumber() As String
        Get
            Return _taxFreeFormNumber
        End Get
        Set(ByVal value As String)
            ' Set by ConstructAndSetFormNumber for ProviderGBTaxFree, and cleared there when the
            ' client id cannot be parsed.
            _taxFreeFormNumber = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property TaxFreeProvidedBy() As TaxFreeProvider
        Get
            Return _taxFreeProvider
        End Get
        Set(ByVal value As TaxFreeProvider)
            ' Decides whether ConstructAndSetFormNumber builds a number; only ProviderGBTaxFree
            ' does.
            _taxFreeProvider = value
        End Set
    End Property

    Public Property TaxFreeRefundCalculationType() As TaxFreeRefundCalcType
        Get
            Return _taxFreeRefundCalculationType
        End Get
        Set(ByVal Value As TaxFreeRefundCalcType)
            ' Selects the branch CalculateTaxFreeAmounts takes, so set it before calling.
            _taxFreeRefundCalculationType = Value
        End Set
    End Property

    Public Property TaxFreeActualVatRate() As String
        Get
            Return _taxfreeActualVatRate
        End Get
        Set(ByVal value As String)
            _taxfreeActualVatRate = TextUtils.ConvertNothingToString(value)
        End Set
    End Property
    '
    ' ecommerce properties
    '


    Public Property EcommerceCardHolderAuthValue() As String
        Get
            Return _ecommerceCardHolderAuthValue
        End Get
        Set(ByVal value As String)
            _ecommerceCardHolderAuthValue = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property EcommerceTransactionId() As String
        Get
            Return _ecommerceTransactionId
        End Get
        Set(ByVal value As String)
            _ecommerceTransactionId = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property EcommerceIndicator() As String
        Get
            Return _ecommerceIndicator
        End Get
        Set(ByVal value As String)
            _ecommerceIndicator = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property EcommSecurityAttempted() As EcommerceSecurityAttempted
        Get
            Return _ecommerceSecurityAttempted
        End Get
        Set(ByVal Value As EcommerceSecurityAttempted)
            _ecommerceSecurityAttempted = Value
        End Set
    End Property

    Public Property EcommSecurityResult() As EcommerceSecurityResult
        Get
            Return _ecommerceSecurityResult
        End Get
        Set(ByVal Value As EcommerceSecurityResult)
            _ecommerceSecurityResult = Value
        End Set
    End Property

    '
    ' Emv properties
    '

   

    Public Property EmvAip() As String
        Get
            ' The EMV properties from here on store text as given, with Nothing turned into "",
            ' and nothing in this class parses them; ToString prints most of them.
            Return _emvAip
        End Get
        Set(ByVal value As String)
            _emvAip = TextUtils.ConvertNothingToString(value)
        End Set
    End Property


    Public Property EmvAtc() As String
        Get
            Return _emvAtc
        End Get
        Set(ByVal value As String)
            _emvAtc = TextUtils.ConvertNothingToString(value)
        End Set
    End Property


    Public Property EmvUnpredictableNumber() As String
        Get
            Return _emvUnpredictableNumber
        End Get
        Set(ByVal value As String)
            _emvUnpredictableNumber = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property EmvIad() As String
        Get
            Return _emvIad
        End Get
        Set(ByVal value As String)
            _emvIad = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property EmvCid() As String
        Get
            Return _emvCid
        End Get
        Set(ByVal value As String)
            _emvCid = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property EmvCvmr() As String
        Get
            Return _emvCvmr
        End Get
        Set(ByVal value As String)
            _emvCvmr = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property EmvAppVersion() As String
        Get
            Return _emvAppVersion
        End Get
        Set(ByVal value As String)
            _emvAppVersion = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property EmvTerminalType() As String
        Get
            Return _emvTerminalType
        End Get
        Set(ByVal value As String)
            _emvTerminalType = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property EmvTerminalCapabilities() As String
        Get
            Return _emvTerminalCapabilities
        End Get
        Set(ByVal value As String)
            _emvTerminalCapabilities = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property EmvIssuerAuthData() As String
        Get
            Return _emvIssuerAuthData
        End Get
        Set(ByVal value As String)
            _emvIssuerAuthData = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property EmvIssuerScriptData() As String
        Get
            Return _emvIssuerScriptData
        End Get
        Set(ByVal value As String)
            _emvIssuerScriptData = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property EmvResponseCode() As String
        Get
            Return _emvResponseCode
        End Get
        Set(ByVal value As String)
            _emvResponseCode = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property EmvTsi() As String
        Get
            Return _emvTsi
        End Get
        Set(ByVal value As String)
            _emvTsi = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property EmvAuc() As String
        Get
            Return _emvAuc
        End Get
        Set(ByVal value As String)
            _emvAuc = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property EmvIacDenial() As String
        Get
            Return _emvIacDenial
        End Get
        Set(ByVal value As String)
            _emvIacDenial = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property EmvIacOnline() As String
        Get
            Return _emvIacOnline
        End Get
        Set(ByVal value As String)
            _emvIacOnline = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property EmvIacDefault() As String
        Get
            Return _emvIacDefault
        End Get
        Set(ByVal value As String)
            _emvIacDefault = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property EmvDfName() As String
        Get
            Return _emvDfName
        End Get
        Set(ByVal value As String)
            _emvDfName = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property EmvApplicationIdentifier() As String
        Get
            Return _emvApplicationIdentifier
        End Get
        Set(ByVal value As String)
            _emvApplicationIdentifier = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property EmvApplicationLabel() As String
        Get
            Return _emvApplicationLabel
        End Get
        Set(ByVal value As String)
            _emvApplicationLabel = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property EmvPreferredApplicationLabel() As String
        Get
            Return _emvPreferredApplicationLabel
        End Get
        Set(ByVal value As String)
            _emvPreferredApplicationLabel = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property EmvTransactionCryptogram() As String
        Get
            Return _emvTransactionCryptogram
        End Get
        Set(ByVal value As String)
            _emvTransactionCryptogram = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property EmvTvr() As String
        Get
            Return _emvTvr
        End Get
        Set(ByVal value As String)
            _emvTvr = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property EmvPanSequenceNumber() As String
        Get
            Return _emvPanSequenceNo
        End Get
        Set(ByVal value As String)
            _emvPanSequenceNo = TextUtils.ConvertNothingToString(value)
        End Set
    End Property


    Public Property EmvTransactionType() As String
        Get
            Return _emvTransactionType
        End Get
        Set(ByVal value As String)
            _emvTransactionType = TextUtils.ConvertNothingToString(value)
        End Set
    End Property


    Public Property EmvIssuerKeyIndex() As String
        Get
            Return _emvIssuerkeyIndex
        End Get
        Set(ByVal value As String)
            _emvIssuerkeyIndex = TextUtils.ConvertNothingToString(value)
        End Set
    End Property


    Public Property EmvOfflineAuthCode() As String
        Get
            Return _emvOfflineAuthCode
        End Get
        Set(ByVal value As String)
            _emvOfflineAuthCode = TextUtils.ConvertNothingToString(value)
        End Set
    End Property


    Public Property EmvCryptogramAmount() As String
        Get
            Return _emvCryptogramAmount
        End Get
        Set(ByVal value As String)
            _emvCryptogramAmount = TextUtils.ConvertNothingToString(value)
        End Set
    End Property


    Public Property EmvTerminalTransactionDate() As String
        Get
            Return _emvTerminalTransactionDate
        End Get
        Set(ByVal value As String)
            _emvTerminalTransactionDate = TextUtils.ConvertNothingToString(value)
        End Set
    End Property
    '
    ' Fuel card properties
    '

    Public Property CardClassification() As CardClass
        Get
            Return _cardClass
        End Get
        Set(ByVal Value As CardClass)
            ' Starts at CreditCard; ToString prints Unknown for classes it does not name.
            _cardClass = Value
        End Set
    End Property

    Public Property ContactlessAvailableOfflineSpend() As String
        Get
            Return _contactlessAvailableOfflineSpend
        End Get
        Set(ByVal value As String)
            _contactlessAvailableOfflineSpend = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property RegistrationNumber() As String
        Get
            Return _registrationNumber
        End Get
        Set(ByVal value As String)
            _registrationNumber = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property OdometerReading() As Integer
        Get
            Return _odometerReading
        End Get
        Set(ByVal Value As Integer)
            ' An Integer that starts at 0, so ToString prints 0 when no reading was stored.
            _odometerReading = Value
        End Set
    End Property

    Public Property SupplemntaryId() As String
        Get
            Return _supplementaryId
        End Get
        Set(ByVal value As String)
            _supplementaryId = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property ProductRestriction() As String
        Get
            Return _productRestriction
        End Get
        Set(ByVal value As String)
            _productRestriction = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public ReadOnly Property FuelProductInfo() As FuelProductInfo
        Get
            ' Created on first read and then kept, so this never returns Nothing; CopyObject
            ' deep-copies it once it exists.
            If _fuelProductInfo Is Nothing Then
                _fuelProductInfo = New FuelProductInfo
            End If
            Return _fuelProductInfo
        End Get
    End Property

    Public Property FuelCardPinVerified() As Boolean
        Get
            Return _fuelCardPinVerified
        End Get
        Set(ByVal Value As Boolean)
            _fuelCardPinVerified = Value
        End Set
    End Property

    Public Property ForceOnlineReason() As ForceOnline
        Get
            Return _forceOnline
        End Get
        Set(ByVal Value As ForceOnline)
            _forceOnline = Value
        End Set
    End Property

    Public Property StartTransactionAcceptedByPed() As Boolean
        Get
            Return _startTransactionAcceptedByPed
        End Get
        Set(ByVal Value As Boolean)
            ' A stored flag only; ToString prints it as TRUE or FALSE.
            _startTransactionAcceptedByPed = Value
        End Set
    End Property

    Public Property FuelBunkerCard() As Boolean
        Get
            Return _fuelBunkerCard
        End Get
        Set(ByVal Value As Boolean)
            _fuelBunkerCard = Value
        End Set
    End Property

    Public Property FuelPrintBunkerTotal() As Boolean
        Get
            Return _fuelPrintBunkerTotal
        End Get
        Set(ByVal Value As Boolean)
            _fuelPrintBunkerTotal = Value
        End Set
    End Property

    Public Property CustomerReceipt() As String
        Get
            Return _customerReceipt
        End Get
        Set(ByVal value As String)
            ' Separate from CustomerRenderedReceipt; the decoders read only the rendered fields.
            _customerReceipt = TextUtils.ConvertNothingToString(value)
        End Set
    End Property
    Public Property TaxfreeMerchantId() As String
        Get
            Return _taxFreeMerchantId
        End Get
        Set(ByVal value As String)
            _taxFreeMerchantId = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property TaxfreeClientId() As String
        Get
            Return _taxFreeClientId
        End Get
        Set(ByVal value As String)
            ' Parsed by ConstructAndSetFormNumber as "-"-separated parts, of which parts 1 to 3
            ' must be positive numbers.
            _taxFreeClientId = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property TaxfreeRenderedReceipt() As String
        Get
            Return _taxFreeRenderedReceipt
        End Get
        Set(ByVal value As String)
            ' Source text for GetDecodedTaxfreeReceipt; a leading ".." marks it as not compressed.
            _taxFreeRenderedReceipt = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property TaxfreeCardData() As String
        Get
            Return _taxFreeCardData
        End Get
        Set(ByVal value As String)
            _taxFreeCardData = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property TaxfreeReferenceNumber() As Integer
        Get
            Return _taxFreeReferenceNumber
        End Get
        Set(ByVal value As Integer)
            _taxFreeReferenceNumber = value
        End Set
    End Property

    Public Property TaxfreeToken() As String
        Get
            Return _taxFreeToken
        End Get
        Set(ByVal value As String)
            _taxFreeToken = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property TaxfreeOperatorId() As String
        Get
            Return _taxFreeOperatorId
        End Get
        Set(ByVal value As String)
            _taxFreeOperatorId = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property TaxfreeTokenLookup() As TaxFreeTokenType
        Get
            Return _taxFreeTokenLookupType
        End Get
        Set(ByVal value As TaxFreeTokenType)
            _taxFreeTokenLookupType = value
        End Set
    End Property


    Public Property TaxfreeCustomerReceipt() As String
        Get
            Return _taxfreeCustomerReceipt
        End Get
        Set(ByVal value As String)
            _taxfreeCustomerReceipt = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property TaxfreeTransaction() As Boolean
        Get
            Return _taxfreeTransaction
        End Get
        Set(ByVal value As Boolean)
            _taxfreeTransaction = value
        End Set
    End Property

    Public Property TaxfreeMerchantReceipt() As String
        Get
            Return _taxfreeMerchantReceipt
        End Get
        Set(ByVal value As String)
            _taxfreeMerchantReceipt = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property CustomerCountryCode() As String
        Get
            Return _customerCountryCode
        End Get
        Set(ByVal value As String)
            _customerCountryCode = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property TaxfreeElligible() As Boolean
        Get
            Return _taxfreeElligible
        End Get
        Set(ByVal value As Boolean)
            _taxfreeElligible = value
        End Set
    End Property

    Public Property TaxfreeFormNumber2() As String
        Get
            Return _taxfreeFormNumber2
        End Get
        Set(ByVal value As String)
            _taxfreeFormNumber2 = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property MerchantRenderedReceipt() As String
        Get
            Return _merchantRenderedReceipt
        End Get
        Set(ByVal value As String)
            ' Source for GetDecodedMerchantReceipt, with the same ".." convention as the tax-free
            ' receipt.
            _merchantRenderedReceipt = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property CustomerRenderedReceipt() As String
        Get
            Return _customerRenderedReceipt
        End Get
        Set(ByVal value As String)
            ' Source for GetDecodedCustomerReceipt, decoded the same way.
            _customerRenderedReceipt = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property CardHolderName() As String
        Get
            Return _cardHolderName
        End Get
        Set(ByVal value As String)
            _cardHolderName = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property UniqueClientReference() As String
        Get
            Return _uniqueClientReference
        End Get
        Set(ByVal value As String)
            _uniqueClientReference = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property VehicleCode() As String
        Get
            Return _vehicleCode
        End Get
        Set(ByVal value As String)
            _vehicleCode = TextUtils.ConvertNothingToString(value)
        End Set
    End Property
    Public Property DriverCode() As String
        Get
            Return _driverCode
        End Get
        Set(ByVal value As String)
            _driverCode = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property FuelClientReference() As String
        Get
            Return _fuelClientReference
        End Get
        Set(ByVal value As String)
            _fuelClientReference = TextUtils.ConvertNothingToString(value)
        End Set
    End Property

    Public Property MerchantReferenceNumber() As String
        Get
            Return _merchantReferenceNumber
        End Get
        Set(ByVal value As String)
            ' Stored as given, Nothing included, as are TransactionUniqueId and SchemeReference
            ' below.
            _merchantReferenceNumber = value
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

    Public Property CardOnFileIndicator() As CardOnFile
        Get
            Return _cardOnFileIndicator
        End Get
        Set(ByVal value As CardOnFile)
            _cardOnFileIndicator = value
        End Set
    End Property

    Public Property SchemeReference() As String
        Get
            Return _schemeReference
        End Get
        Set(ByVal value As String)
            _schemeReference = value
        End Set
    End Property

    Public Property HaveOnlineFuelAllowedProducts() As Boolean
        Get
            Return _haveOnlineFuelAllowedProducts
        End Get
        Set(ByVal Value As Boolean)
            ' Only stored; no method in this class reads it.
            _haveOnlineFuelAllowedProducts = Value
        End Set
    End Property

    Public Property EcommProcessing() As Boolean
        Get
            Return _eCommProcessing
        End Get
        Set(ByVal Value As Boolean)
            _eCommProcessing = Value
        End Set
    End Property



End Class
