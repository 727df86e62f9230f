Imports Zenvito.Library.Common

''' <summary>
''' Converts between the single-character codes stored for payment transactions and the enums below,
''' gives column names for DatabaseField members and builds display text. All members are Shared.
''' </summary>
Public Class PayRouterDatabaseFields
#Region "New enums"
    ''' <summary>
    ''' Values 1 to 19 are the plain transaction types and 20 to 29 are their cancelled forms. The
    ''' enum numbers are not what is stored: the stored form is the one-character code from
    ''' GetRealTransactionType.
    ''' </summary>
    Public Enum TransactionType
        ''' <summary>
        ''' Unknown is 0, the default of any TransactionType variable or field that is never
        ''' assigned, so such a value reads as Unknown. It has no stored code:
        ''' GetRealTransactionType turns it into "" and GetAbstractTransactionType turns "" back
        ''' into Unknown, with no log entry because "" is not Nothing.
        ''' </summary>
        Unknown = 0
        ''' <summary>
        ''' The numbering does not follow the stored letters. Sale (1) is "A", but Refund (4) is "F"
        ''' and PreauthSale (5) is "D", so sorting the stored codes gives a different order from
        ''' sorting these numbers.
        ''' </summary>
        Sale = 1
        SaleWithCash = 2
        CashAdvance = 3
        ''' <summary>
        ''' Refund is 4 and CancelRefund is 24, but Sale is 1 and CancelSale is 20. Adding 20 to
        ''' Sale gives 21, which is CancelSaleWithCash, so a cancelled type cannot be worked out by
        ''' arithmetic from its plain type.
        ''' </summary>
        Refund = 4
        PreauthSale = 5
        PreauthRefund = 6
        ''' <summary>
        ''' FinalSale, FinalRefund, Gratuity, Update, TfsRefund and the four gift types have no
        ''' cancelled member in this enum, so no stored code exists for cancelling them and none is
        ''' handled by the converters or the display text.
        ''' </summary>
        FinalSale = 7
        FinalRefund = 8
        ChequeAuth = 9
        Gratuity = 10
        Payment = 11
        Update = 12
        ''' <summary>
        ''' GiftTopup to GiftCashout are stored as the digit strings "1" to "4", not letters, so a
        ''' stored transaction-type code can be a digit. The converter takes a String, so the digit
        ''' must arrive as text.
        ''' </summary>
        GiftTopup = 13
        GiftBalanceEnquiry = 14
        GiftReversal = 15
        GiftCashout = 16
        TfsRefund = 17       'TaxFreeShopping
        ''' <summary>
        ''' LoyaltyEarn and LoyaltyRedeem are the only plain types stored in lower case, as "e" and
        ''' "r".
        ''' </summary>
        LoyaltyEarn = 18
        LoyaltyRedeem = 19
        ' Cancelled goods (invalidity code)
        CancelSale = 20
        ''' <summary>
        ''' The values 20 to 25, CancelSale to CancelPreauthSale, line up with the consecutive
        ''' stored letters "H" to "M". CancelPreauthRefund and Cancelpayment break the run with "P"
        ''' and "Z", and the two loyalty cancellations use lower-case "f" and "s".
        ''' </summary>
        CancelSaleWithCash = 21
        CancelCashAdvance = 22
        CancelChequeAuth = 23
        CancelRefund = 24
        CancelPreauthSale = 25
        CancelPreauthRefund = 26
        ''' <summary>
        ''' The member is spelt Cancelpayment with a lower-case p, and references must use that
        ''' exact spelling. It is stored as "Z", next to Payment's "Y".
        ''' </summary>
        Cancelpayment = 27
        ''' <summary>
        ''' CancelEarn and CancelRedeem are shown by InternalGetVerboseFieldValue as "Cancelled
        ''' Loyalty Earn" and "Cancelled Loyalty Redeem", which ties them to LoyaltyEarn and
        ''' LoyaltyRedeem.
        ''' </summary>
        CancelEarn = 28
        CancelRedeem = 29
    End Enum

    ''' <summary>
    ''' Stored as a single letter, not as this number. See GetRealTransactionMode.
    ''' </summary>
    Public Enum TransactionMode
        ''' <summary>
        ''' Unknown has no letter. GetRealTransactionMode gives "" for it, and
        ''' GetAbstractTransactionMode gives it back for Nothing, "" or any letter besides "P", "M",
        ''' "E" and "C".
        ''' </summary>
        Unknown = 0
        CustomerPresent = 1
        ''' <summary>
        ''' Stored as "M" and shown by GetVerboseFieldValue as "Mail Order", so the display text
        ''' does not echo the member name.
        ''' </summary>
        CustomerNotPresent = 2
        ''' <summary>
        ''' Ecommerce is stored as "E" and shown as "Electronic". ContinuousOrder is stored as "C"
        ''' and shown as "Continuous Authority".
        ''' </summary>
        Ecommerce = 3
        ContinuousOrder = 4
    End Enum

    ''' <summary>
    ''' Stored as a single letter, not as this number. See GetRealDataEntryType.
    ''' </summary>
    Public Enum DataEntryType
        ''' <summary>
        ''' Unknown has no letter, so GetRealDataEntryType gives "" for it. Passed through
        ''' GetVerboseFieldValue under DataEntryMethod, that "" becomes "None", because that branch
        ''' has a Case Else.
        ''' </summary>
        Unknown = 0
        Keyed = 1
        Swiped = 2
        ''' <summary>
        ''' Chipped is stored as "D" and shown as "Dipped". Tapped is stored as "C", the same letter
        ''' that means CashAdvance for a transaction type and ContinuousOrder for a transaction
        ''' mode, so a stored letter has meaning only together with its field.
        ''' </summary>
        Chipped = 3
        Tapped = 4
    End Enum

    ''' <summary>
    ''' Stored as a single letter, not as this number. See GetRealResponseCode.
    ''' </summary>
    Public Enum ResponseCode
        ''' <summary>
        ''' Unknown has no letter. GetRealResponseCode gives "" for it, and GetAbstractResponseCode
        ''' gives Unknown back for "", Nothing or any letter outside A, R, D, U, S, B and E.
        ''' </summary>
        Unknown = 0
        Authorised = 1
        Referred = 2
        Declined = 3
        Unconfirmed = 4
        Suspended = 5
        ''' <summary>
        ''' ReadyToBatch is stored as "B" and ErrorTransaction as "E", so the letters are not always
        ''' the initials of the member names. Take them from the converters rather than from the
        ''' names.
        ''' </summary>
        ReadyToBatch = 6
        ErrorTransaction = 7
    End Enum

    ''' <summary>
    ''' Numbering differs from the stored digit codes, and NotDetermined sits last at 8. Use
    ''' GetAbstractAuthSource and GetRealAuthSource to convert rather than arithmetic.
    ''' </summary>
    Public Enum AuthSource
        ''' <summary>
        ''' Unknown has no digit. "0" is a real stored code, LocalByPayRouter, so the absence of a
        ''' source is written as an empty string, not as "0".
        ''' </summary>
        Unknown = 0
        LocalByPayRouter = 1
        Online = 2
        VoicePayRouter = 3
        StandinPayRouter = 4
        PreAuthorised = 5
        LocalClient = 6
        VoiceClient = 7
        ''' <summary>
        ''' NotDetermined is stored as "5" and shown by InternalGetVerboseFieldValue as the text
        ''' "Unknown". That text is not the Unknown member: GetAbstractAuthSource("5") gives
        ''' NotDetermined (8), while Unknown (0) comes only from "", Nothing or an unlisted digit.
        ''' </summary>
        NotDetermined = 8
    End Enum

#End Region

#Region "Old enums"
    ''' <summary>
    ''' Members have no explicit values, so each takes the previous value plus one, starting from
    ''' Unknown = 0. Inserting a member anywhere but the end renumbers every member after it.
    ''' </summary>
    Public Enum DatabaseField
        ''' <summary>
        ''' Unknown is 0, and GetFieldName returns "" for it. Counting on from it, HeaderInfo is 1,
        ''' ClientName 2, MerchantName 3 and StartTime 4. TransactionType is 13, so a member added
        ''' above TransactionType would make it 14.
        ''' </summary>
        Unknown
        ' PayRouter device table fields
        HeaderInfo
        ClientName
        MerchantName

        ' BankcardTxn table fields
        StartTime
        EndTime
        BatchNumber
        ShiftNumber
        Batched
        BatchService
        TimeBatched

        TransactionDate
        TransactionTime

        ''' <summary>
        ''' This member shares its name with the nested TransactionType enum, as TransactionMode,
        ''' AuthSource and ResponseCode also do. Inside this class the bare name means the nested
        ''' enum, so GetFieldName and InternalGetVerboseFieldValue write the field with the
        ''' DatabaseField prefix.
        ''' </summary>
        TransactionType
        ''' <summary>
        ''' DataEntryMethod holds the letter that GetAbstractDataEntryType reads.
        ''' TrueDataEntryMethod, further down, is a separate member with its own column and no
        ''' branch in InternalGetVerboseFieldValue, so its value is shown as stored.
        ''' </summary>
        DataEntryMethod
        TransactionMode
        ForceOnline
        CurrencyCode
        DccCurrencyCode
        ExchangeRate
        SaleAmount
        CashAmount
        GratuityAmount
        DccAmount
        ''' <summary>
        ''' DccStatus has no enum or converter in this class. Its codes "0" to "3" are turned into
        ''' text only by InternalGetVerboseFieldValue.
        ''' </summary>
        DccStatus

        ''' <summary>
        ''' Pan, PanHash and the later PanKeyIndex, PanIIN, PanLastFour and PanLength are separate
        ''' members. GetFieldName maps each to its own column of the same name.
        ''' </summary>
        Pan
        StartDate
        ExpiryDate
        IssueNumber
        SwipedData

        Cv2Status
        Cv2
        PostCode
        AddressNumber

        UserReferenceText1
        UserReferenceText2
        UserReferenceText3
        UserReferenceText4

        CardScheme
        TerminalId
        MessageNumber
        EmvAID
        EmvPanSequence
        EmvTransCryptogram
        EmvCryptogramTransType
        EmvAIP
        EmvATC
        EmvUnpredictableNumber
        EmvTVR
        EmvIssuerAppData
        EmvCryptogramInfoData
        EmvCVMResults
        EmvAppVersion
        EmvTerminalType
        UniqueClientReference
        CardholderAuthValue
        SecurityAttempted
        SecurityResult
        TransactionId
        ECommerceIndicator
        TfsStatus
        IssuerKeyIndex

        ' BankcardTxn table fields
        TransactionReference
        AuthCode
        AuthMessage
        ''' <summary>
        ''' AuthSource and ResponseCode name the columns. The codes in them are converted by
        ''' GetAbstractAuthSource and GetAbstractResponseCode, and shown by GetVerboseFieldValue
        ''' under these same members.
        ''' </summary>
        AuthSource
        ResponseCode
        RefPhoneNumber
        MerchantNumber
        ReceiptPrintingRules
        Cv2Result
        AvsResult
        Cv2AvsResponseText
        EmvAppLabel
        EmvPreferredAppLabel
        CardholdersName
        ''' <summary>
        ''' CardholderVerification has no enum or converter here. Its letters are turned into text
        ''' only by InternalGetVerboseFieldValue, which shows "None" for any letter it does not
        ''' list.
        ''' </summary>
        CardholderVerification
        EmvIssuerAuthData
        EmvIssuerScriptData
        EmvResponseCode
        ResponseAdditionalData
        EmvTSI
        ReceiptCryptogram
        PanHash

        ReceiptMode
        CryptMethod
        AuthCertificate

        EmvCryptogramAmount
        EmvTerminalTransDate
        EmvAppUsageControl
        EmvTerminalCaps
        EmvIACDenial
        EmvIACOnline
        EmvIACDefault
        EmvDFName
        TrueDataEntryMethod
        DccExtraData

        ' New Fields for PayRouterSecure
        CardSchemeId
        PanKeyIndex
        PanIIN
        PanLastFour
        PanLength
        AuditTrail

        Token

        ' SPQueue fields
        RegistrationNumber
        DriverId
        ProductInformation
        ExtraFuelInfo
        PinInformation
        ThreadId

        ' CardSchemes
        CardSchemeName

        ' Clients table fields
        Description
        ClientType
        TimeLoggedIn

        ' Merchant
        MerchantFullName
        MerchantAddress

        ' Authhosts
        SagePayVendorName

        'Settlementhosts
        SettlementHostId

        ' Tax Free tables fields
        BintableId
        Serviceid
        RefundId
        DeskId
        MerchantId
        ClientId
        ShopNumber
        TaxfreeReferenceNumber
        ProductCategory
        Username
        Password
        Service
        TfMessageNumber
        PanTokenId
        CurrencyId
        IsoAlpha
        IsoNumeric
        CountryId
        CurrencyName
        Decimals
        Symbol
        TransferResultId
        TransferClientName
        StartDateTime
        FinishDateTime
        RunTimeInMilliSeconds
        Outcome
        OutcomeDescription
        Size
        BytesPerSecond
        Filename
        ArchiveFilename
        TargetFilename
        UploadFolder
        ArchiveFolder
        TargetFolder
        SettlementServiceName
        AcquirerName
        FileNumber
        Success
        RemainingCreditValue
        NumberOfCredits
        ValueOfCredits
        NumberOfDebits
        ValueOfDebits
        SettlementResultCode
        Basenames
        FileMode
        LinesAppended
        Hostname
        EndToEndId
        TimeSynched
        Notes
        ReceiptFile
        ReceiptData


        ' Cashoffice
        SubmissionStatus
        SubmissionInfoId
        FileGenerationTime
        FileSubmissionTime
        FileGenerationStartTime
        FileGenerationEndTime
        FileSubmissionStartTime
        FileSubmissionEndTime
        ExpectedSubmissionId
        MinimumTransactionCount
        ConfigBitmap
        AuditTrailId
        Person
        Action
        ''' <summary>
        ''' The member is named DateTime, but as an enum member it is reached only as
        ''' DatabaseField.DateTime, so elsewhere in this class the bare name DateTime does not refer
        ''' to it.
        ''' </summary>
        DateTime
        Method
        CaseNumber
        OldValue
        NewValue
        Edited
        IntermediateSubmissionHostname
        SubmissionInfoInsertionTime
        ExpectedSubmissionStatus
        ExpectedFileGenStartTime
        ExpectedFileGenEndTime
        ExpectedFileSubmitStartTime
        ExpectedFileSubmitEndTime
        ExpectedConfigBitmap
        ExpectedIntermediateSubmitHostname
        ExpectedMinTransactionCount

        EmvFormFactor

        ' CashOffice Client Manager
        Locked
        LoggedIn
        LastIPAddress
        ClientMode
        Checksum

        ' Maintenance pending
        SessionID
        PosFeature


        ' New Additions for generic lookup

        ServiceName
        RegKey
        QManager
        LimitMerchID

        LookupName
        CardType
        CardClass
        ''' <summary>
        ''' None is not a column. GetFieldName turns it into the literal "-1".
        ''' </summary>
        None

        AuthHost
        AcquirerID
        AcquirerIdId
        LimitsID
        HostProfileID
        ExtraFieldsID
        LookupValue
        TransferSuccess
        StartRange
        EndRange
        CardRange
        StartLength
        EndLength
        CardClassName
        FloorLimit
        CashFloorLimit
        StandInFloorLimit
        CashStandInFloorLimit
        MaxTransaction
        MaxCashAmount
        AuthID
        TermSerialNum
        ReferralPhoneNum
        ReferralText
        FieldsBitmap
        DataEntryBitmap
        TransModeBitmap
        TransTypesBitmap
        VoiceauthAllowed
        ForceAcceptAllowed
        CardTypeName
        IssueNumberPosition
        IssueNumberLength
        ValidityPeriodPosition
        StartDatePosition
        ChecksBitmap
        RID
        PIX

        '----------------------Added after the imported functions started using the new field values
        ManuallyConfirmed
        TerminalPtid
        SerialNumber
        LastAuthTime
        LastBatchTime
        ZontalkTerminalId
        BankDetails
        ProductType
        MerchantGroupId
        LimitsMerchantId
        TimeLastSettled
        MerchantFeatures
        TimeCreated
        TimeSuspended
        TimeDeleted
        CloudTransReference
        PanTokenLifetime
        HomePayRouter
        VendorId
        CompanyId
        DateAndTime


        FileAcceptor
        ReceiptLocation
        ReceiptWaitTime
        DelayBeforeCheck
        ReceiptEnabled

        ApplicationName
        PlatFormName
        EpRomId
        RelTitle
        CfgTitle
        CommEngine
        ContactlessVersion
        ApplicationVersion
        FET
        VRKs
        EMVVersion
        CountryCode
        AcquirerCode
        PrMerchantId
        PrClientId
        ConnectionType
        ConnectionInfo
        VatNumber
        ShopName1
        ShopName2
        ShopAddress1
        ShopAddress2
        ShopPostCode
        ShopCity
        ClientsFeatures
        MinimumAmount
        TfRenderedChequeId
        CountryIso3Alpha
        TfReferenceNumber

        PedHardwareId
        PTID
        TimeLastused
        StatusBitmap
        MerchantGroupName
        TransRRN
        TimeFirstLoggedIn
        SREDKeySlot
        OPINKeySlot
        SREDTransCounter
        OPINTransCounter
        TimeConfirmed
        TimeLastUpdated
        ServiceCode
        ResponsedAdditionalData
        SettlementMode
        TrackingToken
        TransactionUniqueId
        FuelCompany
        BatchLabel
        ThirdPartyIdentifier
        MerchantGroupType
        AuthorisationId

        ''' <summary>
        ''' TransactionDateTime is a separate member and column from TransactionDate and
        ''' TransactionTime near the top of the enum.
        ''' </summary>
        TransactionDateTime
        NonPciOPINKeySlot
        DonationAmount
        CardClassId
    End Enum

    ''' <summary>
    ''' Maps a DatabaseField to the column name used in queries. Most members return their own name,
    ''' but several differ in spelling or case. Some also share a column: TaxfreeReferenceNumber and
    ''' TfReferenceNumber, LimitMerchID and LimitsMerchantId, CardClass and CardClassId, AuthID and
    ''' AuthorisationId, TransferSuccess and Success. Renaming such a column means changing every
    ''' case that returns it.
    ''' </summary>
    Public Shared Function GetFieldName(ByVal field As DatabaseField) As String
        ' A member with no Case here, such as Unknown, leaves this empty string as the result.
        Dim returnValue As String = ""

        ' Each Case compares the enum's numeric value, and no member appears in more than one
        ' Case, so the order of the Case blocks has no effect. What ties a member to a column is
        ' only its Case here, so moving a member within the enum changes its number but not its
        ' column.
        Select Case field
                ' PayRouter device table fields
            Case DatabaseField.HeaderInfo
                ' Most cases return the member name unchanged. Where a column is spelt
                ' differently, only the Case for that member needs changing.
                returnValue = "HeaderInfo"
            Case DatabaseField.ClientName
                returnValue = "ClientName"
            Case DatabaseField.MerchantName
                returnValue = "MerchantName"

                ' BankcardTxn table fields
            Case DatabaseField.StartTime
                returnValue = "StartTime"
            Case DatabaseField.EndTime
                returnValue = "EndTime"
            Case DatabaseField.BatchNumber
                returnValue = "BatchNumber"
            Case DatabaseField.ShiftNumber
                returnValue = "ShiftNumber"
            Case DatabaseField.Batched
                returnValue = "Batched"
            Case DatabaseField.BatchService
                returnValue = "BatchService"
            Case DatabaseField.TimeBatched
                returnValue = "TimeBatched"
            Case DatabaseField.TransactionDate
                returnValue = "TransactionDate"
            Case DatabaseField.TransactionTime
                returnValue = "TransactionTime"
            Case DatabaseField.TransactionType
                ' This is the column that holds the code read by GetAbstractTransactionType and
                ' shown as text by InternalGetVerboseFieldValue.
                returnValue = "TransactionType"
            Case DatabaseField.DataEntryMethod
                returnValue = "DataEntryMethod"
            Case DatabaseField.TransactionMode
                returnValue = "TransactionMode"
            Case DatabaseField.ForceOnline
                returnValue = "ForceOnline"
            Case DatabaseField.CurrencyCode
                returnValue = "CurrencyCode"
            Case DatabaseField.DccCurrencyCode
                returnValue = "DccCurrencyCode"
            Case DatabaseField.ExchangeRate
                returnValue = "ExchangeRate"
            Case DatabaseField.SaleAmount
                returnValue = "SaleAmount"
            Case DatabaseField.CashAmount
                returnValue = "CashAmount"
            Case DatabaseField.GratuityAmount
                returnValue = "GratuityAmount"
            Case DatabaseField.DccAmount
                returnValue = "DccAmount"
            Case DatabaseField.DccStatus
                returnValue = "DccStatus"

                ' CardInformation table fields
            Case DatabaseField.Pan
                returnValue = "Pan"
            Case DatabaseField.StartDate
                returnValue = "StartDate"
            Case DatabaseField.ExpiryDate
                returnValue = "ExpiryDate"
            Case DatabaseField.IssueNumber
                returnValue = "IssueNumber"
            Case DatabaseField.SwipedData
                returnValue = "SwipedData"
            Case DatabaseField.Cv2Status
                returnValue = "Cv2Status"
            Case DatabaseField.Cv2
                returnValue = "Cv2"
            Case DatabaseField.PostCode
                returnValue = "PostCode"
            Case DatabaseField.AddressNumber
                returnValue = "AddressNumber"
            Case DatabaseField.UserReferenceText1
                returnValue = "UserReferenceText1"
            Case DatabaseField.UserReferenceText2
                returnValue = "UserReferenceText2"
            Case DatabaseField.UserReferenceText3
                returnValue = "UserReferenceText3"
            Case DatabaseField.UserReferenceText4
                returnValue = "UserReferenceText4"
            Case DatabaseField.CardScheme
                returnValue = "CardScheme"
            Case DatabaseField.TerminalId
                returnValue = "TerminalId"
            Case DatabaseField.MessageNumber
                returnValue = "MessageNumber"
            Case DatabaseField.EmvAID
                returnValue = "EmvAID"
            Case DatabaseField.EmvPanSequence
                returnValue = "EmvPanSequence"
            Case DatabaseField.EmvTransCryptogram
                returnValue = "EmvTransCryptogram"
            Case DatabaseField.EmvCryptogramTransType
                returnValue = "EmvCryptogramTransType"
            Case DatabaseField.EmvAIP
                returnValue = "EmvAIP"
            Case DatabaseField.EmvATC
                returnValue = "EmvATC"
            Case DatabaseField.EmvUnpredictableNumber
                returnValue = "EmvUnpredictableNumber"
            Case DatabaseField.EmvTVR
                returnValue = "EmvTVR"
            Case DatabaseField.EmvIssuerAppData
                returnValue = "EmvIssuerAppData"
            Case DatabaseField.EmvCryptogramInfoData
                returnValue = "EmvCryptogramInfoData"
            Case DatabaseField.EmvCVMResults
                returnValue = "EmvCVMResults"
            Case DatabaseField.EmvAppVersion
                returnValue = "EmvAppVersion"
            Case DatabaseField.EmvTerminalType
                returnValue = "EmvTerminalType"
            Case DatabaseField.UniqueClientReference
                returnValue = "UniqueClientReference"
            Case DatabaseField.CardholderAuthValue
                returnValue = "CardholderAuthValue"
            Case DatabaseField.SecurityAttempted
                returnValue = "SecurityAttempted"
            Case DatabaseField.SecurityResult
                returnValue = "SecurityResult"
            Case DatabaseField.TransactionId
                returnValue = "TransactionId"
            Case DatabaseField.ECommerceIndicator
                returnValue = "ECommerceIndicator"
            Case DatabaseField.TfsStatus
                returnValue = "TfsStatus"
            Case DatabaseField.IssuerKeyIndex
                returnValue = "IssuerKeyIndex"

            Case DatabaseField.TransactionReference
                returnValue = "TransactionReference"
            Case DatabaseField.AuthCode
                returnValue = "AuthCode"
            Case DatabaseField.AuthMessage
                returnValue = "AuthMessage"
            Case DatabaseField.AuthSource
                returnValue = "AuthSource"
            Case DatabaseField.ResponseCode
                returnValue = "ResponseCode"
            Case DatabaseField.RefPhoneNumber
                returnValue = "RefPhoneNumber"
            Case DatabaseField.MerchantNumber
                returnValue = "MerchantNumber"
            Case DatabaseField.ReceiptPrintingRules
                returnValue = "ReceiptPrintingRules"
            Case DatabaseField.Cv2Result
                returnValue = "Cv2Result"
            Case DatabaseField.AvsResult
                returnValue = "AvsResult"
            Case DatabaseField.Cv2AvsResponseText
                returnValue = "Cv2AvsResponseText"
            Case DatabaseField.EmvAppLabel
                returnValue = "EmvAppLabel"
            Case DatabaseField.EmvPreferredAppLabel
                returnValue = "EmvPreferredAppLabel"
            Case DatabaseField.CardholdersName
                returnValue = "CardholdersName"
            Case DatabaseField.CardholderVerification
                returnValue = "CardholderVerification"
            Case DatabaseField.EmvIssuerAuthData
                returnValue = "EmvIssuerAuthData"
            Case DatabaseField.EmvIssuerScriptData
                returnValue = "EmvIssuerScriptData"
            Case DatabaseField.EmvResponseCode
                returnValue = "EmvResponseCode"
            Case DatabaseField.ResponseAdditionalData
                returnValue = "ResponseAdditionalData"
            Case DatabaseField.EmvTSI
                returnValue = "EmvTSI"
            Case DatabaseField.ReceiptCryptogram
                returnValue = "ReceiptCryptogram"
            Case DatabaseField.PanHash
                returnValue = "PanHash"
            Case DatabaseField.ReceiptMode
                returnValue = "ReceiptMode"
            Case DatabaseField.CryptMethod
                returnValue = "CryptMethod"
            Case DatabaseField.AuthCertificate
                returnValue = "AuthCertificate"
            Case DatabaseField.EmvCryptogramAmount
                returnValue = "EmvCryptogramAmount"
            Case DatabaseField.EmvTerminalTransDate
                returnValue = "EmvTerminalTransDate"
            Case DatabaseField.EmvAppUsageControl
                returnValue = "EmvAppUsageControl"
            Case DatabaseField.EmvTerminalCaps
                returnValue = "EmvTerminalCaps"
            Case DatabaseField.EmvIACDenial
                returnValue = "EmvIACDenial"
            Case DatabaseField.EmvIACOnline
                returnValue = "EmvIACOnline"
            Case DatabaseField.EmvIACDefault
                returnValue = "EmvIACDefault"
            Case DatabaseField.EmvDFName
                returnValue = "EmvDFName"
            Case DatabaseField.TrueDataEntryMethod
                ' TrueDataEntryMethod maps to its own column, distinct from DataEntryMethod's.
                returnValue = "TrueDataEntryMethod"

            Case DatabaseField.DccExtraData
                returnValue = "DccExtraData"

            Case DatabaseField.CardSchemeId
                returnValue = "CardSchemeId"
            Case DatabaseField.PanKeyIndex
                returnValue = "PanKeyIndex"
            Case DatabaseField.PanIIN
                returnValue = "PanIIN"
            Case DatabaseField.PanLastFour
                returnValue = "PanLastFour"
            Case DatabaseField.PanLength
                returnValue = "PanLength"
            Case DatabaseField.AuditTrail
                returnValue = "AuditTrail"

            Case DatabaseField.Token
                returnValue = "Token"


                ' Spqueue table fields
            Case DatabaseField.RegistrationNumber
                ' RegistrationNumber is its own column. RegKey, further down, maps to
                ' "RegistrationKey", a different column.
                returnValue = "RegistrationNumber"
            Case DatabaseField.DriverId
                returnValue = "DriverId"
            Case DatabaseField.ProductInformation
                returnValue = "ProductInformation"
            Case DatabaseField.ExtraFuelInfo
                returnValue = "ExtraFuelInfo"
            Case DatabaseField.PinInformation
                returnValue = "PinInformation"
            Case DatabaseField.ThreadId
                returnValue = "ThreadId"

                ' CardSchemes table fields
            Case DatabaseField.CardSchemeName
                ' CardSchemeName, CardScheme and CardSchemeId map to three different columns.
                returnValue = "CardSchemeName"

                ' Clients table fields
            Case DatabaseField.Description
                returnValue = "Description"
            Case DatabaseField.ClientType
                returnValue = "ClientType"
            Case DatabaseField.TimeLoggedIn
                returnValue = "TimeLoggedIn"

                ' Merchants table fields
            Case DatabaseField.MerchantFullName
                returnValue = "MerchantFullName"
            Case DatabaseField.MerchantAddress
                returnValue = "MerchantAddress"

                ' Authhosts table fields
            Case DatabaseField.SagePayVendorName
                ' The column is spelt with a lower-case p, unlike the enum member.
                returnValue = "SagepayVendorName"
                'To adjust the field name in the query [SettlementHosts] table
            Case DatabaseField.SettlementHostId
                returnValue = "SettlementHostId"

                ' Bintable Table Field
            Case DatabaseField.BintableId
                ' The column carries a Tf prefix that the member name lacks. The same applies to
                ' Serviceid below.
                returnValue = "TfBintableId"

                ' Serviceid Table Field
            Case DatabaseField.Serviceid
                returnValue = "TfServiceid"

                ' Refund Table Field
            Case DatabaseField.RefundId
                returnValue = "RefundId"

                ' Desks table fields
            Case DatabaseField.DeskId
                returnValue = "DeskId"

                ' Merchant Table field
            Case DatabaseField.MerchantId
                ' MerchantId and PrMerchantId map to different columns, "MerchantId" and
                ' "PRMerchantID". Likewise ClientId and PrClientId give "ClientId" and
                ' "PRClientID".
                returnValue = "MerchantId"

                ' Client table field
            Case DatabaseField.ClientId
                returnValue = "ClientId"
            Case DatabaseField.ShopNumber
                returnValue = "ShopNumber"
            Case DatabaseField.TaxfreeReferenceNumber
                ' Same column as DatabaseField.TfReferenceNumber.
                returnValue = "TfReferenceNumber"
            Case DatabaseField.ProductCategory
                returnValue = "ProductCategory"
            Case DatabaseField.Username
                returnValue = "Username"
            Case DatabaseField.Password
                returnValue = "Password"
            Case DatabaseField.Service
                returnValue = "Service"
            Case DatabaseField.TfMessageNumber
                returnValue = "TfMessageNumber"
            Case DatabaseField.PanTokenId
                returnValue = "PanTokenId"
            Case DatabaseField.CurrencyId
                returnValue = "CurrencyId"
            Case DatabaseField.IsoAlpha
                returnValue = "IsoAlpha"
            Case DatabaseField.IsoNumeric
                returnValue = "IsoNumeric"
            Case DatabaseField.CountryId
                ' The column is spelt with a lower-case i.
                returnValue = "Countryid"
                ' NEW CURRENCY FIELDS
            Case DatabaseField.CurrencyName
                returnValue = "CurrencyName"
            Case DatabaseField.Decimals
                returnValue = "Decimals"
            Case DatabaseField.Symbol
                returnValue = "Symbol"
                ' END
            Case DatabaseField.TransferResultId
                returnValue = "TransferResultId"
            Case DatabaseField.TransferClientName
                returnValue = "TransferClientName"
            Case DatabaseField.StartDateTime
                returnValue = "StartDateTime"
            Case DatabaseField.FinishDateTime
                returnValue = "FinishDateTime"
            Case DatabaseField.RunTimeInMilliSeconds
                returnValue = "RunTimeInMilliSeconds"
            Case DatabaseField.Outcome
                returnValue = "Outcome"
            Case DatabaseField.OutcomeDescription
                returnValue = "OutcomeDescription"
            Case DatabaseField.Size
                returnValue = "Size"
            Case DatabaseField.BytesPerSecond
                returnValue = "BytesPerSecond"
            Case DatabaseField.Filename
                returnValue = "Filename"
            Case DatabaseField.ArchiveFilename
                returnValue = "ArchiveFilename"
            Case DatabaseField.TargetFilename
                returnValue = "TargetFilename"
            Case DatabaseField.UploadFolder
                returnValue = "UploadFolder"
            Case DatabaseField.ArchiveFolder
                returnValue = "ArchiveFolder"
            Case DatabaseField.TargetFolder
                returnValue = "TargetFolder"
            Case DatabaseField.SettlementServiceName
                returnValue = "SettlementServiceName"
            Case DatabaseField.AcquirerName
                returnValue = "AcquirerName"
            Case DatabaseField.FileNumber
                returnValue = "FileNumber"
            Case DatabaseField.Success
                returnValue = "Success"
            Case DatabaseField.RemainingCreditValue
                returnValue = "RemainingCreditValue"
            Case DatabaseField.NumberOfCredits
                returnValue = "NumberOfCredits"
            Case DatabaseField.ValueOfCredits
                returnValue = "ValueOfCredits"
            Case DatabaseField.NumberOfDebits
                returnValue = "NumberOfDebits"
            Case DatabaseField.ValueOfDebits
                returnValue = "ValueOfDebits"
            Case DatabaseField.SettlementResultCode
                returnValue = "SettlementResultCode"
            Case DatabaseField.Basenames
                returnValue = "Basenames"
            Case DatabaseField.FileMode
                returnValue = "FileMode"
            Case DatabaseField.LinesAppended
                returnValue = "LinesAppended"
            Case DatabaseField.Hostname
                returnValue = "Hostname"
            Case DatabaseField.EndToEndId
                returnValue = "EndToEndId"
            Case DatabaseField.TimeSynched
                returnValue = "TimeSynched"
            Case DatabaseField.Notes
                returnValue = "Notes"
            Case DatabaseField.ReceiptFile
                returnValue = "ReceiptFile"
            Case DatabaseField.ReceiptData
                returnValue = "ReceiptData"

            Case DatabaseField.SubmissionStatus
                returnValue = "SubmissionStatus"
            Case DatabaseField.SubmissionInfoId
                returnValue = "SubmissionInfoId"
            Case DatabaseField.FileGenerationTime
                returnValue = "FileGenerationTime"
            Case DatabaseField.FileSubmissionTime
                returnValue = "FileSubmissionTime"
            Case DatabaseField.FileGenerationStartTime
                returnValue = "FileGenerationStartTime"
            Case DatabaseField.FileGenerationEndTime
                returnValue = "FileGenerationEndTime"
            Case DatabaseField.FileSubmissionStartTime
                returnValue = "FileSubmissionStartTime"
            Case DatabaseField.FileSubmissionEndTime
                returnValue = "FileSubmissionEndTime"
            Case DatabaseField.ExpectedSubmissionId
                returnValue = "ExpectedSubmissionId"
            Case DatabaseField.MinimumTransactionCount
                returnValue = "MinimumTransactionCount"
            Case DatabaseField.ConfigBitmap
                returnValue = "ConfigBitmap"
            Case DatabaseField.AuditTrailId
                returnValue = "AuditTrailId"
            Case DatabaseField.Person
                returnValue = "Person"
            Case DatabaseField.Action
                returnValue = "Action"
            Case DatabaseField.DateTime
                returnValue = "DateTime"
            Case DatabaseField.Method
                returnValue = "Method"
            Case DatabaseField.CaseNumber
                returnValue = "CaseNumber"
            Case DatabaseField.OldValue
                returnValue = "OldValue"
            Case DatabaseField.NewValue
                returnValue = "NewValue"
            Case DatabaseField.Edited
                returnValue = "Edited"
            Case DatabaseField.IntermediateSubmissionHostname
                returnValue = "IntermediateSubmissionHostname"
            Case DatabaseField.SubmissionInfoInsertionTime
                returnValue = "SubmissionInfoInsertionTime"
            Case DatabaseField.ExpectedSubmissionStatus
                returnValue = "ExpectedSubmissionStatus"
            Case DatabaseField.ExpectedFileGenStartTime
                returnValue = "ExpectedFileGenStartTime"
            Case DatabaseField.ExpectedFileGenEndTime
                returnValue = "ExpectedFileGenEndTime"
            Case DatabaseField.ExpectedFileSubmitStartTime
                returnValue = "ExpectedFileSubmitStartTime"
            Case DatabaseField.ExpectedFileSubmitEndTime
                returnValue = "ExpectedFileSubmitEndTime"
            Case DatabaseField.ExpectedConfigBitmap
                returnValue = "ExpectedConfigBitmap"
            Case DatabaseField.ExpectedIntermediateSubmitHostname
                returnValue = "ExpectedIntermediateSubmitHostname"
            Case DatabaseField.ExpectedMinTransactionCount
                returnValue = "ExpectedMinTransactionCount"

            Case DatabaseField.EmvFormFactor
                returnValue = "EmvFormFactor"

                ' CashOffice Client Manager
            Case DatabaseField.Locked
                ' Locked, LoggedIn, LastIPAddress, ClientMode and Checksum, together with
                ' TimeLoggedIn, ClientName and ClientType above, are the DatabaseField members
                ' that share names with the eight ClientsT members. ClientsT has no lookup of its
                ' own here, so its values must be matched to these members by name, not by number.
                returnValue = "Locked"
            Case DatabaseField.LoggedIn
                returnValue = "LoggedIn"
            Case DatabaseField.LastIPAddress
                ' The column uses "Ip", not "IP".
                returnValue = "LastIpAddress"
            Case DatabaseField.ClientMode
                returnValue = "ClientMode"
            Case DatabaseField.Checksum
                returnValue = "Checksum"

            Case DatabaseField.ServiceName
                returnValue = "ServiceName"
            Case DatabaseField.RegKey
                ' RegKey and QManager map to longer column names: RegistrationKey and the
                ' all-lower-case queuemanager.
                returnValue = "RegistrationKey"
            Case DatabaseField.QManager
                returnValue = "queuemanager"

            Case DatabaseField.SessionID
                ' Returns "SessionId", without the member's upper-case D. HostProfileID,
                ' ExtraFieldsID, AcquirerID and LimitsID do the same, and their columns end in
                ' "Id".
                returnValue = "SessionId"
            Case DatabaseField.PosFeature
                ' The column name is plural, unlike the member.
                returnValue = "PosFeatures"

                ' new keys for generic lookup
            Case DatabaseField.LimitMerchID
                ' Same column as DatabaseField.LimitsMerchantId.
                returnValue = "LimitsMerchantId"
            Case DatabaseField.LookupName
                returnValue = "LookupName"

            Case DatabaseField.CardType
                ' CardType and CardClass map to the Id columns. CardClass gives the same name as
                ' DatabaseField.CardClassId.
                returnValue = "CardTypeId"
            Case DatabaseField.CardClass
                returnValue = "CardClassId"
            Case DatabaseField.None
                ' Returns the literal text "-1" rather than a column name, so callers must test
                ' for that string.
                returnValue = "-1"
            Case DatabaseField.AuthHost
                ' AuthHost maps to the Id column "AuthHostId" rather than to a column of its own
                ' name. CardType and CardRange do the same.
                returnValue = "AuthHostId"
            Case DatabaseField.AcquirerID
                returnValue = "AcquirerId"
            Case DatabaseField.AcquirerIdId
                ' AcquirerIdId is a different column from AcquirerId, which the case above returns
                ' for AcquirerID.
                returnValue = "AcquirerIdId"
            Case DatabaseField.HostProfileID
                returnValue = "HostProfileId"
            Case DatabaseField.ExtraFieldsID
                returnValue = "ExtraFieldsId"
            Case DatabaseField.LookupValue
                returnValue = "LookupValue"

            Case DatabaseField.TransferSuccess
                ' Same column as DatabaseField.Success.
                returnValue = "Success"
            Case DatabaseField.StartRange
                returnValue = "StartRange"
            Case DatabaseField.EndRange
                returnValue = "EndRange"
            Case DatabaseField.CardRange
                ' Returns the Id column "CardRangeId", in the same way as AuthHost and CardType.
                returnValue = "CardRangeId"
                'Some new fields added in the db for updation of the lookups
            Case DatabaseField.StartLength
                returnValue = "StartLength"
            Case DatabaseField.EndLength
                returnValue = "EndLength"

            Case DatabaseField.CardClassName
                returnValue = "CardClassName"
                'AuthHosts fields
            Case DatabaseField.FloorLimit
                returnValue = "FloorLimit"
            Case DatabaseField.CashFloorLimit
                returnValue = "CashFloorLimit"
            Case DatabaseField.StandInFloorLimit
                returnValue = "StandInFloorLimit"
            Case DatabaseField.CashStandInFloorLimit
                returnValue = "CashStandInFloorLimit"
            Case DatabaseField.MaxTransaction
                returnValue = "MaxTransaction"
            Case DatabaseField.MaxCashAmount
                returnValue = "MaxCashAmount"
                'Clients Table
            Case DatabaseField.AuthID
                ' Same column as DatabaseField.AuthorisationId.
                returnValue = "AuthorisationId"
            Case DatabaseField.TermSerialNum
                ' Abbreviated members map to full column names here and in ReferralPhoneNum below.
                returnValue = "TerminalSerialNumber"
            Case DatabaseField.ReferralPhoneNum
                returnValue = "ReferralPhoneNumber"
            Case DatabaseField.ReferralText
                returnValue = "ReferralText"
            Case DatabaseField.FieldsBitmap
                returnValue = "FieldsBitmap"
            Case DatabaseField.DataEntryBitmap
                returnValue = "DataEntryBitmap"
            Case DatabaseField.TransModeBitmap
                returnValue = "TransModeBitmap"
            Case DatabaseField.TransTypesBitmap
                returnValue = "TransTypesBitmap"
            Case DatabaseField.VoiceauthAllowed
                ' The column capitalises Auth, unlike the member.
                returnValue = "VoiceAuthAllowed"
            Case DatabaseField.ForceAcceptAllowed
                returnValue = "ForceAcceptAllowed"
                'CardTypes
            Case DatabaseField.CardTypeName
                returnValue = "CardTypeName"
            Case DatabaseField.IssueNumberPosition
                returnValue = "IssueNumberPosition"
            Case DatabaseField.IssueNumberLength
                returnValue = "IssueNumberLength"
            Case DatabaseField.ValidityPeriodPosition
                returnValue = "ValidityPeriodPosition"
            Case DatabaseField.StartDatePosition
                returnValue = "StartDatePosition"
            Case DatabaseField.ChecksBitmap
                returnValue = "ChecksBitmap"
                'Emv Aids
            Case DatabaseField.RID
                returnValue = "RID"
            Case DatabaseField.PIX
                returnValue = "PIX"
            Case DatabaseField.LimitsID
                ' LimitsID sits after PIX, away from the other limits members. The position of a
                ' Case has no effect, since each compares one value.
                returnValue = "LimitsId"

                '---------------New Additions for the values after seeing the dynamic registration returns for getting registration key and the imported files from app server

            Case DatabaseField.ManuallyConfirmed
                returnValue = "ManuallyConfirmed"
            Case DatabaseField.TerminalPtid
                returnValue = "TerminalPtid"
            Case DatabaseField.SerialNumber
                returnValue = "SerialNumber"
            Case DatabaseField.LastAuthTime
                returnValue = "LastAuthTime"
            Case DatabaseField.LastBatchTime
                returnValue = "LastBatchTime"
            Case DatabaseField.ZontalkTerminalId
                returnValue = "ZontalkTerminalId"
            Case DatabaseField.BankDetails
                returnValue = "BankDetails"
            Case DatabaseField.ProductType
                returnValue = "ProductType"
            Case DatabaseField.MerchantGroupId
                returnValue = "MerchantGroupId"
            Case DatabaseField.LimitsMerchantId
                ' "LimitsMerchantId" is also what LimitMerchID returns further up, so both members
                ' name one column.
                returnValue = "LimitsMerchantId"
            Case DatabaseField.TimeLastSettled
                returnValue = "TimeLastSettled"
            Case DatabaseField.MerchantFeatures
                returnValue = "MerchantFeatures"
            Case DatabaseField.TimeCreated
                returnValue = "TimeCreated"
            Case DatabaseField.TimeSuspended
                returnValue = "TimeSuspended"
            Case DatabaseField.TimeDeleted
                returnValue = "TimeDeleted"
            Case DatabaseField.CloudTransReference
                returnValue = "CloudTransReference"
            Case DatabaseField.PanTokenLifetime
                returnValue = "PanTokenLifetime"
            Case DatabaseField.HomePayRouter
                returnValue = "HomePayRouter"
            Case DatabaseField.VendorId
                returnValue = "VendorId"
            Case DatabaseField.CompanyId
                returnValue = "CompanyId"
            Case DatabaseField.DateAndTime
                returnValue = "DateAndTime"


            Case DatabaseField.FileAcceptor
                returnValue = "FileAcceptor"
            Case DatabaseField.ReceiptLocation
                returnValue = "ReceiptLocation"
            Case DatabaseField.ReceiptWaitTime
                returnValue = "ReceiptWaitTime"
            Case DatabaseField.DelayBeforeCheck
                returnValue = "DelayBeforeCheck"
            Case DatabaseField.ReceiptEnabled
                ' ReceiptEnabled is stored in a column with an unrelated name.
                returnValue = "CheckForReceipts"

            Case DatabaseField.ApplicationName
                returnValue = "ApplicationName"
            Case DatabaseField.PlatFormName
                ' Returned with the capital F the member has, as "PlatFormName".
                returnValue = "PlatFormName"
            Case DatabaseField.EpRomId
                ' The column spells Eprom with a lower-case r.
                returnValue = "EpromId"
            Case DatabaseField.RelTitle
                returnValue = "RelTitle"
            Case DatabaseField.CfgTitle
                returnValue = "CfgTitle"
            Case DatabaseField.CommEngine
                returnValue = "CommEngine"
            Case DatabaseField.ContactlessVersion
                returnValue = "ContactlessVersion"
            Case DatabaseField.ApplicationVersion
                returnValue = "ApplicationVersion"
            Case DatabaseField.FET
                ' FET, VRKs and EMVVersion are returned exactly as the members are spelt, capitals
                ' included.
                returnValue = "FET"
            Case DatabaseField.VRKs
                returnValue = "VRKs"
            Case DatabaseField.EMVVersion
                returnValue = "EMVVersion"
            Case DatabaseField.CountryCode
                returnValue = "CountryCode"
            Case DatabaseField.AcquirerCode
                returnValue = "AcquirerCode"
            Case DatabaseField.PrMerchantId
                ' The column uses upper-case PR and ID.
                returnValue = "PRMerchantID"
            Case DatabaseField.PrClientId
                returnValue = "PRClientID"
            Case DatabaseField.ConnectionType
                returnValue = "ConnectionType"
            Case DatabaseField.ConnectionInfo
                returnValue = "ConnectionInfo"
            Case DatabaseField.VatNumber
                returnValue = "VatNumber"
            Case DatabaseField.ShopName1
                returnValue = "ShopName1"
            Case DatabaseField.ShopName2
                returnValue = "ShopName2"
            Case DatabaseField.ShopAddress1
                returnValue = "ShopAddress1"
            Case DatabaseField.ShopAddress2
                returnValue = "ShopAddress2"
            Case DatabaseField.ShopPostCode
                returnValue = "ShopPostCode"
            Case DatabaseField.ShopCity
                returnValue = "ShopCity"
            Case DatabaseField.ClientsFeatures
                returnValue = "ClientsFeatures"
            Case DatabaseField.MinimumAmount
                returnValue = "MinimumAmount"
            Case DatabaseField.TfRenderedChequeId
                returnValue = "TfRenderedChequeId"
            Case DatabaseField.CountryIso3Alpha
                returnValue = "CountryIso3Alpha"
            Case DatabaseField.TfReferenceNumber
                returnValue = "TfReferenceNumber"
            Case DatabaseField.PedHardwareId
                returnValue = "PedHardwareId"
            Case DatabaseField.PTID
                returnValue = "PTID"
            Case DatabaseField.TimeLastused
                ' Returned with the lower-case u the member has, as "TimeLastused".
                returnValue = "TimeLastused"
            Case DatabaseField.StatusBitmap
                returnValue = "StatusBitmap"
            Case DatabaseField.MerchantGroupName
                returnValue = "MerchantGroupName"
            Case DatabaseField.TransRRN
                returnValue = "TransRRN"
            Case DatabaseField.TimeFirstLoggedIn
                returnValue = "TimeFirstLoggedIn"
            Case DatabaseField.SREDKeySlot
                returnValue = "SREDKeySlot"
            Case DatabaseField.OPINKeySlot
                returnValue = "OPINKeySlot"
            Case DatabaseField.SREDTransCounter
                returnValue = "SREDTransCounter"
            Case DatabaseField.OPINTransCounter
                returnValue = "OPINTransCounter"
            Case DatabaseField.TimeConfirmed
                returnValue = "TimeConfirmed"
            Case DatabaseField.TimeLastUpdated
                returnValue = "TimeLastUpdated"
            Case DatabaseField.ServiceCode
                returnValue = "ServiceCode"
            Case DatabaseField.SettlementMode
                returnValue = "SettlementMode"
            Case DatabaseField.TrackingToken
                returnValue = "TrackingToken"
            Case DatabaseField.TransactionUniqueId
                returnValue = "TransactionUniqueId"
            Case DatabaseField.FuelCompany
                returnValue = "FuelCompany"
            Case DatabaseField.BatchLabel
                returnValue = "BatchLabel"
            Case DatabaseField.ThirdPartyIdentifier
                returnValue = "ThirdPartyIdentifier"
            Case DatabaseField.MerchantGroupType
                returnValue = "MerchantGroupType"
            Case DatabaseField.AuthorisationId
                returnValue = "AuthorisationId"
            Case DatabaseField.TransactionDateTime
                returnValue = "TransactionDateTime"
            Case DatabaseField.NonPciOPINKeySlot
                ' NonPciOPINKeySlot is a separate column from OPINKeySlot.
                returnValue = "NonPciOPINKeySlot"
            Case DatabaseField.DonationAmount
                returnValue = "DonationAmount"
            Case DatabaseField.CardClassId
                returnValue = "CardClassId"
        End Select

        ' The result is one of three kinds: a column name, "-1" for None, or "" for a member
        ' without a Case. Only the first is a column, so a caller that builds a query from the
        ' result needs to handle the other two.
        Return returnValue
    End Function

#End Region

#Region "New functions"
    ''' <summary>
    ''' Turns a stored transaction-type code into the enum, for example "A" gives Sale and "H" gives
    ''' CancelSale. Nothing is logged as a warning. Nothing and any unlisted code both return
    ''' Unknown.
    ''' </summary>
    Public Shared Function GetAbstractTransactionType(ByVal value As String) As TransactionType
        ' Unknown is the result whenever no case below matches.
        Dim transactionTypeCode As TransactionType = TransactionType.Unknown

        ' Only Nothing is logged. The result is Unknown either way, so this branch changes nothing
        ' but the log. An empty string skips the branch and also yields Unknown.
        If value Is Nothing Then

            ' The message, severity and arguments are the same as in the other five null checks in
            ' this class: the four other GetAbstract functions and GetVerboseFieldValue. A log
            ' entry therefore does not show which function or field received Nothing.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed", 0, New ErrorInfo(), -1)

        Else

            ' Exact match only. An empty string, an unlisted letter or a code with surrounding
            ' spaces falls through and returns Unknown without any log entry. Only Nothing is
            ' logged.
            Select Case value
                ' Worked round trip: GetRealTransactionType(TransactionType.Sale) gives "A", and
                ' "A" here gives Sale again. The 29 cases here mirror the 29 in
                ' GetRealTransactionType one to one, so every member except Unknown survives the
                ' round trip.
                Case "A"
                    transactionTypeCode = TransactionType.Sale
                Case "B"
                    transactionTypeCode = TransactionType.SaleWithCash
                Case "C"
                    transactionTypeCode = TransactionType.CashAdvance
                Case "D"
                    transactionTypeCode = TransactionType.PreauthSale
                Case "E"
                    transactionTypeCode = TransactionType.FinalSale
                Case "F"
                    transactionTypeCode = TransactionType.Refund
                Case "G"
                    transactionTypeCode = TransactionType.ChequeAuth
                Case "N"
                    transactionTypeCode = TransactionType.PreauthRefund
                Case "O"
                    transactionTypeCode = TransactionType.FinalRefund
                ' Plain types use A to G, N, O, Q, T, U and Y, plus the digits and lower-case e
                ' and r. Cancelled types use H to M, P, Z, f and s. No letter range alone marks a
                ' code as cancelled.
                Case "Q"
                    transactionTypeCode = TransactionType.Gratuity
                Case "Y"
                    transactionTypeCode = TransactionType.Payment
                Case "U"
                    transactionTypeCode = TransactionType.Update
                Case "1"
                    transactionTypeCode = TransactionType.GiftTopup
                Case "2"
                    transactionTypeCode = TransactionType.GiftBalanceEnquiry
                Case "3"
                    transactionTypeCode = TransactionType.GiftReversal
                Case "4"
                    transactionTypeCode = TransactionType.GiftCashout
                Case "T"
                    transactionTypeCode = TransactionType.TfsRefund
                ' Upper- and lower-case codes are different types: "e" is LoyaltyEarn while "E" is
                ' FinalSale, and "f" is CancelEarn while "F" is Refund. This Select relies on
                ' case-sensitive string comparison. Under a text comparison, "e" would match the
                ' "E" case first.
                Case "e"
                    transactionTypeCode = TransactionType.LoyaltyEarn
                Case "r"
                    transactionTypeCode = TransactionType.LoyaltyRedeem
                Case "H"
                    transactionTypeCode = TransactionType.CancelSale
                Case "I"
                    transactionTypeCode = TransactionType.CancelSaleWithCash
                Case "J"
                    transactionTypeCode = TransactionType.CancelCashAdvance
                Case "K"
                    transactionTypeCode = TransactionType.CancelChequeAuth
                Case "L"
                    transactionTypeCode = TransactionType.CancelRefund
                Case "M"
                    transactionTypeCode = TransactionType.CancelPreauthSale
                Case "P"
                    transactionTypeCode = TransactionType.CancelPreauthRefund
                Case "Z"
                    transactionTypeCode = TransactionType.Cancelpayment
                Case "f"
                    transactionTypeCode = TransactionType.CancelEarn
                Case "s"
                    transactionTypeCode = TransactionType.CancelRedeem
            End Select

        End If

        ' Callers cannot tell an unrecognised code from Nothing by the result alone, since both
        ' give Unknown.
        Return transactionTypeCode
    End Function

    ''' <summary>
    ''' Inverse of GetAbstractTransactionType. For example, CancelRedeem gives "s". Unknown, or any
    ''' value outside the enum, gives an empty string.
    ''' </summary>
    Public Shared Function GetRealTransactionType(ByVal value As TransactionType) As String
        ' An empty string is what is returned for Unknown.
        Dim transactionTypeCode As String = ""

        ' Each member from Sale to CancelRedeem has exactly one Case here. A new member needs a
        ' Case here, in GetAbstractTransactionType and in InternalGetVerboseFieldValue, or it is
        ' written as "" and shown as "".
        Select Case value
            Case PayRouterDatabaseFields.TransactionType.Sale
                transactionTypeCode = "A"
            Case PayRouterDatabaseFields.TransactionType.SaleWithCash
                transactionTypeCode = "B"
            Case PayRouterDatabaseFields.TransactionType.CashAdvance
                transactionTypeCode = "C"
            Case PayRouterDatabaseFields.TransactionType.PreauthSale
                transactionTypeCode = "D"
            Case PayRouterDatabaseFields.TransactionType.FinalSale
                transactionTypeCode = "E"
            Case PayRouterDatabaseFields.TransactionType.Refund
                transactionTypeCode = "F"
            Case PayRouterDatabaseFields.TransactionType.ChequeAuth
                transactionTypeCode = "G"
            Case PayRouterDatabaseFields.TransactionType.PreauthRefund
                transactionTypeCode = "N"
            Case PayRouterDatabaseFields.TransactionType.FinalRefund
                transactionTypeCode = "O"
            Case PayRouterDatabaseFields.TransactionType.Gratuity
                transactionTypeCode = "Q"
            Case PayRouterDatabaseFields.TransactionType.Payment
                transactionTypeCode = "Y"
            Case PayRouterDatabaseFields.TransactionType.Update
                transactionTypeCode = "U"
            Case PayRouterDatabaseFields.TransactionType.GiftTopup
                transactionTypeCode = "1"
            Case PayRouterDatabaseFields.TransactionType.GiftBalanceEnquiry
                transactionTypeCode = "2"
            Case PayRouterDatabaseFields.TransactionType.GiftReversal
                transactionTypeCode = "3"
            Case PayRouterDatabaseFields.TransactionType.GiftCashout
                transactionTypeCode = "4"
            Case PayRouterDatabaseFields.TransactionType.TfsRefund
                transactionTypeCode = "T"
            Case PayRouterDatabaseFields.TransactionType.LoyaltyEarn
                transactionTypeCode = "e"
            Case PayRouterDatabaseFields.TransactionType.LoyaltyRedeem
                transactionTypeCode = "r"
            Case PayRouterDatabaseFields.TransactionType.CancelSale
                transactionTypeCode = "H"
            Case PayRouterDatabaseFields.TransactionType.CancelSaleWithCash
                transactionTypeCode = "I"
            Case PayRouterDatabaseFields.TransactionType.CancelCashAdvance
                transactionTypeCode = "J"
            Case PayRouterDatabaseFields.TransactionType.CancelChequeAuth
                transactionTypeCode = "K"
            Case PayRouterDatabaseFields.TransactionType.CancelRefund
                transactionTypeCode = "L"
            Case PayRouterDatabaseFields.TransactionType.CancelPreauthSale
                transactionTypeCode = "M"
            Case PayRouterDatabaseFields.TransactionType.CancelPreauthRefund
                transactionTypeCode = "P"
            Case PayRouterDatabaseFields.TransactionType.Cancelpayment
                transactionTypeCode = "Z"
            Case PayRouterDatabaseFields.TransactionType.CancelEarn
                transactionTypeCode = "f"
            Case PayRouterDatabaseFields.TransactionType.CancelRedeem
                transactionTypeCode = "s"
        End Select

        ' The result is never Nothing: it starts as "" and every Case assigns a literal.
        Return transactionTypeCode

    End Function

    ''' <summary>
    ''' Stored mode letter to enum. "P", "M", "E" and "C" are recognised. Nothing is logged, and it
    ''' and anything else give Unknown.
    ''' </summary>
    Public Shared Function GetAbstractTransactionMode(ByVal value As String) As TransactionMode
        ' Unknown is kept when value is Nothing or matches none of the four letters.
        Dim transactionModeCode As TransactionMode = TransactionMode.Unknown

        If value Is Nothing Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed", 0, New ErrorInfo(), -1)

        Else

            ' Exact, case-sensitive match. Lower-case "p" gives Unknown.
            Select Case value
                ' "P" here is CustomerPresent, while as a transaction type "P" is
                ' CancelPreauthRefund. Callers must choose the converter for the column the letter
                ' came from.
                Case "P"
                    transactionModeCode = TransactionMode.CustomerPresent
                Case "M"
                    transactionModeCode = TransactionMode.CustomerNotPresent
                Case "E"
                    transactionModeCode = TransactionMode.Ecommerce
                Case "C"
                    transactionModeCode = TransactionMode.ContinuousOrder
            End Select

        End If

        ' Worked round trip: Ecommerce goes to "E" through GetRealTransactionMode, and "E" comes
        ' back here as Ecommerce.
        Return transactionModeCode
    End Function

    ''' <summary>
    ''' Inverse of GetAbstractTransactionMode. Unknown gives "".
    ''' </summary>
    Public Shared Function GetRealTransactionMode(ByVal value As TransactionMode) As String
        Dim transactionModeCode As String = ""

        ' Four Cases mirror the four letters in GetAbstractTransactionMode. Unknown and any value
        ' outside the enum leave "".
        Select Case value
            Case PayRouterDatabaseFields.TransactionMode.CustomerPresent
                transactionModeCode = "P"
            Case PayRouterDatabaseFields.TransactionMode.CustomerNotPresent
                transactionModeCode = "M"
            Case PayRouterDatabaseFields.TransactionMode.Ecommerce
                transactionModeCode = "E"
            Case PayRouterDatabaseFields.TransactionMode.ContinuousOrder
                transactionModeCode = "C"
        End Select

        Return transactionModeCode
    End Function

    ''' <summary>
    ''' Stored entry-method letter to enum. Nothing is logged, and it and any unlisted letter give
    ''' Unknown.
    ''' </summary>
    Public Shared Function GetAbstractDataEntryType(ByVal value As String) As DataEntryType
        Dim dataEntryTypeCode As DataEntryType = DataEntryType.Unknown

        If value Is Nothing Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed", 0, New ErrorInfo(), -1)

        Else

            ' Exact, case-sensitive match. A lower-case "k" or a padded " K" gives Unknown with no
            ' log entry.
            Select Case value
                Case "K"
                    dataEntryTypeCode = DataEntryType.Keyed
                Case "S"
                    dataEntryTypeCode = DataEntryType.Swiped
                Case "D"
                    ' The member is Chipped, but InternalGetVerboseFieldValue shows the same "D"
                    ' as "Dipped".
                    dataEntryTypeCode = DataEntryType.Chipped
                Case "C"
                    dataEntryTypeCode = DataEntryType.Tapped
            End Select

        End If

        Return dataEntryTypeCode
    End Function

    ''' <summary>
    ''' Enum to stored entry-method letter. Unknown gives "".
    ''' </summary>
    Public Shared Function GetRealDataEntryType(ByVal value As DataEntryType) As String
        Dim dataEntryTypeCode As String = ""

        ' Mirrors GetAbstractDataEntryType. For example, Tapped gives "C" and "C" comes back as
        ' Tapped.
        Select Case value
            Case PayRouterDatabaseFields.DataEntryType.Keyed
                dataEntryTypeCode = "K"
            Case PayRouterDatabaseFields.DataEntryType.Swiped
                dataEntryTypeCode = "S"
            Case PayRouterDatabaseFields.DataEntryType.Chipped
                dataEntryTypeCode = "D"
            Case PayRouterDatabaseFields.DataEntryType.Tapped
                dataEntryTypeCode = "C"
        End Select

        ' Never Nothing. Unknown gives "", which GetVerboseFieldValue would show as "None" for
        ' DataEntryMethod.
        Return dataEntryTypeCode
    End Function

    ''' <summary>
    ''' Stored authorisation-source digit to enum. Nothing is logged, and it and any unlisted digit
    ''' give Unknown.
    ''' </summary>
    Public Shared Function GetAbstractAuthSource(ByVal value As String) As AuthSource
        Dim authsourceCode As AuthSource = AuthSource.Unknown

        If value Is Nothing Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed", 0, New ErrorInfo(), -1)

        Else

            ' "0" is a valid code here. An empty string from GetRealAuthSource(Unknown) comes back
            ' as Unknown, while "0" comes back as LocalByPayRouter.
            Select Case value
                Case "0"
                    ' Worked example: "0" gives LocalByPayRouter (1) and "1" gives Online (2). The
                    ' digit is one lower than the enum value for "0" to "4".
                    authsourceCode = AuthSource.LocalByPayRouter
                Case "1"
                    authsourceCode = AuthSource.Online
                Case "2"
                    authsourceCode = AuthSource.VoicePayRouter
                Case "3"
                    authsourceCode = AuthSource.StandinPayRouter
                Case "4"
                    authsourceCode = AuthSource.PreAuthorised
                Case "5"
                    authsourceCode = AuthSource.NotDetermined                'not sure
                ' The stored digit is not the enum's number: "5" means NotDetermined, whose value
                ' is 8, and "0" means LocalByPayRouter, whose value is 1. Convert through these
                ' functions and never cast between the digit and the enum.
                Case "6"
                    ' From "6" on, the digit equals the enum value: "6" is LocalClient (6) and "7"
                    ' is VoiceClient (7).
                    authsourceCode = AuthSource.LocalClient
                Case "7"
                    authsourceCode = AuthSource.VoiceClient
            End Select

        End If

        Return authsourceCode
    End Function

    ''' <summary>
    ''' Inverse of GetAbstractAuthSource. The digits here are one lower than the enum values, except
    ''' at NotDetermined (8 becomes "5") and LocalClient and VoiceClient (6 and 7 become "6" and
    ''' "7"). Unknown gives "".
    ''' </summary>
    Public Shared Function GetRealAuthSource(ByVal value As AuthSource) As String
        Dim authSourceCode As String = ""

        ' Each of the eight members other than Unknown has one Case, mirroring
        ' GetAbstractAuthSource, so all eight survive a round trip through both functions.
        Select Case value
            Case PayRouterDatabaseFields.AuthSource.LocalByPayRouter
                authSourceCode = "0"
            Case PayRouterDatabaseFields.AuthSource.Online
                authSourceCode = "1"
            Case PayRouterDatabaseFields.AuthSource.VoicePayRouter
                authSourceCode = "2"
            Case PayRouterDatabaseFields.AuthSource.StandinPayRouter
                authSourceCode = "3"
            Case PayRouterDatabaseFields.AuthSource.PreAuthorised
                authSourceCode = "4"
            Case PayRouterDatabaseFields.AuthSource.NotDetermined
                authSourceCode = "5"    'not sure
            Case PayRouterDatabaseFields.AuthSource.LocalClient
                authSourceCode = "6"
            Case PayRouterDatabaseFields.AuthSource.VoiceClient
                authSourceCode = "7"
        End Select

        ' Never Nothing. Unknown and out-of-range values give "".
        Return authSourceCode
    End Function

    ''' <summary>
    ''' Stored response letter to enum. Nothing is logged, and it and any unlisted letter give
    ''' Unknown.
    ''' </summary>
    Public Shared Function GetAbstractResponseCode(ByVal value As String) As ResponseCode
        Dim responseCodeCode As ResponseCode = ResponseCode.Unknown

        If value Is Nothing Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed", 0, New ErrorInfo(), -1)

        Else

            ' "D" here is Declined. The same letter is PreauthSale as a transaction type and
            ' Chipped as an entry method.
            Select Case value
                Case "A"
                    responseCodeCode = ResponseCode.Authorised
                Case "R"
                    responseCodeCode = ResponseCode.Referred
                Case "D"
                    responseCodeCode = ResponseCode.Declined
                Case "U"
                    responseCodeCode = ResponseCode.Unconfirmed
                Case "S"
                    responseCodeCode = ResponseCode.Suspended
                Case "B"
                    responseCodeCode = ResponseCode.ReadyToBatch
                Case "E"
                    responseCodeCode = ResponseCode.ErrorTransaction
            End Select

        End If

        Return responseCodeCode
    End Function

    ''' <summary>
    ''' Inverse of GetAbstractResponseCode. Unknown gives "".
    ''' </summary>
    Public Shared Function GetRealResponseCode(ByVal value As ResponseCode) As String
        Dim responseCodeCode As String = ""

        ' Suspended comes before Unconfirmed here, the reverse of GetAbstractResponseCode. Case
        ' order has no effect, because each member matches only one Case.
        Select Case value
            Case PayRouterDatabaseFields.ResponseCode.Authorised
                responseCodeCode = "A"
            Case PayRouterDatabaseFields.ResponseCode.Referred
                responseCodeCode = "R"
            Case PayRouterDatabaseFields.ResponseCode.Declined
                responseCodeCode = "D"
            Case PayRouterDatabaseFields.ResponseCode.Suspended
                responseCodeCode = "S"
            Case PayRouterDatabaseFields.ResponseCode.Unconfirmed
                responseCodeCode = "U"
            Case PayRouterDatabaseFields.ResponseCode.ReadyToBatch
                responseCodeCode = "B"
            Case PayRouterDatabaseFields.ResponseCode.ErrorTransaction
                responseCodeCode = "E"
        End Select

        ' Never Nothing. Unknown gives "", which GetAbstractResponseCode maps back to Unknown
        ' without logging.
        Return responseCodeCode
    End Function

    ''' <summary>
    ''' Turns a stored code into display text for the handful of fields listed. Any other field, and
    ''' any code not listed under a field, returns fieldValue unchanged. The exceptions are
    ''' DataEntryMethod and CardholderVerification, which fall to "None" instead.
    ''' </summary>
    Private Shared Function InternalGetVerboseFieldValue(ByVal field As DatabaseField, ByVal fieldValue As String) As String
        ' Starts as the raw value so unmatched fields and codes are shown as stored.
        Dim returnValue As String = fieldValue

        ' Seven fields have text here: TransactionType, DataEntryMethod, TransactionMode,
        ' AuthSource, ResponseCode, DccStatus and CardholderVerification. For any other field,
        ' such as Pan, the value passed in is returned unchanged.
        Select Case field
            Case DatabaseField.TransactionType
                ' These labels are kept apart from GetAbstractTransactionType, so a new
                ' transaction-type code needs a Case here too, or its raw letter is shown. There
                ' is no Case Else, so "" is returned as "".
                Select Case fieldValue
                    ' "$" is shown as Sale here as well as "A". GetAbstractTransactionType has no
                    ' "$" case and returns Unknown for it.
                    Case "A", "$"
                        returnValue = "Sale"
                    Case "B"
                        returnValue = "Sale With Cash"
                    Case "C"
                        returnValue = "Cash Advance"
                    Case "D"
                        returnValue = "Pre-Auth Sale"
                    Case "E"
                        returnValue = "Final Sale"
                    Case "F"
                        returnValue = "Refund"
                    Case "G"
                        returnValue = "Cheque Auth"
                    Case "N"
                        returnValue = "Pre-Auth Refund"
                    Case "O"
                        returnValue = "Final Refund"
                    Case "Q"
                        returnValue = "Gratuity"
                    Case "Y"
                        returnValue = "Payment"
                    Case "U"
                        returnValue = "Update"
                    Case "1"
                        returnValue = "Gift Topup"
                    Case "2"
                        returnValue = "Gift Balance Enquiry"
                    Case "3"
                        returnValue = "Gift Reversal"
                    Case "4"
                        returnValue = "Gift Cashout"
                    Case "T"
                        returnValue = "Tfs Refund"
                    ' The lower-case codes "e", "r", "f" and "s" show loyalty text, while
                    ' upper-case "E" above shows "Final Sale".
                    Case "e"
                        returnValue = "Loyalty Earn"
                    Case "r"
                        returnValue = "Loyalty Redeem"
                    Case "H"
                        returnValue = "Cancelled Sale"
                    Case "I"
                        returnValue = "Cancelled Sale With Cash"
                    Case "J"
                        returnValue = "Cancelled Cash Advance"
                    Case "K"
                        returnValue = "Cancelled Cheque Auth"
                    Case "L"
                        returnValue = "Cancelled Refund"
                    Case "M"
                        returnValue = "Cancelled Pre-Auth Sale"
                    Case "P"
                        returnValue = "Cancelled Pre-Auth Refund"
                    Case "Z"
                        returnValue = "Cancelled Payment"
                    Case "f"
                        returnValue = "Cancelled Loyalty Earn"
                    Case "s"
                        returnValue = "Cancelled Loyalty Redeem"
                End Select

            Case DatabaseField.DataEntryMethod
                ' Worked example: "K" gives "Keyed", while "k", "X" or "" all reach the Case Else
                ' and give "None".
                Select Case fieldValue
                    Case "K"
                        returnValue = "Keyed"
                    Case "S"
                        returnValue = "Swiped"
                    Case "D"
                        ' The enum member for this letter is Chipped, but the text shown is
                        ' "Dipped".
                        returnValue = "Dipped"
                    Case "C"
                        returnValue = "Tapped"
                    ' Any unlisted entry code, including an empty string, is shown as "None"
                    ' rather than echoed back.
                    Case Else
                        returnValue = "None"
                End Select

            Case DatabaseField.TransactionMode
                ' This branch has no Case Else, unlike DataEntryMethod, so an unlisted mode such
                ' as "X" is returned as "X".
                Select Case fieldValue
                    Case "M"
                        returnValue = "Mail Order"
                    Case "P"
                        returnValue = "Customer Present"
                    Case "E"
                        returnValue = "Electronic"
                    Case "C"
                        returnValue = "Continuous Authority"
                End Select

            Case DatabaseField.AuthSource
                Select Case fieldValue
                    Case "0"
                        returnValue = "Locally Generated"
                    Case "1"
                        returnValue = "Online to Acquirer"
                    Case "2"
                        returnValue = "Voice to Acquirer"
                    Case "3"
                        returnValue = "Stand-in Floor limit"
                    Case "4"
                        returnValue = "Pre-authorised"
                    ' The text "Unknown" here is for the stored "5", which GetAbstractAuthSource
                    ' maps to NotDetermined. A value with no Case, such as "", is returned as
                    ' stored, not as "Unknown".
                    Case "5"
                        returnValue = "Unknown"               'not sure
                    Case "6"
                        returnValue = "Locally Generated (By Client)"
                    Case "7"
                        returnValue = "Voice to Acquirer (By Client)"
                End Select

            Case DatabaseField.ResponseCode
                ' The letters match GetAbstractResponseCode. Only ReadyToBatch and
                ' ErrorTransaction get text that differs from the member names, "Ready to Batch"
                ' and "Error Transaction".
                Select Case fieldValue
                    Case "A"
                        returnValue = "Authorised"
                    Case "R"
                        returnValue = "Referred"
                    Case "D"
                        returnValue = "Declined"
                    Case "U"
                        returnValue = "Unconfirmed"
                    Case "S"
                        returnValue = "Suspended"
                    Case "B"
                        returnValue = "Ready to Batch"
                    Case "E"
                        returnValue = "Error Transaction"
                End Select

            ' DCC status codes run from "0" to "3". Any other value is shown as stored.
            Case DatabaseField.DccStatus
                Select Case fieldValue
                    Case "0"
                        returnValue = "Local Card"
                    Case "1"
                        returnValue = "No Dcc Available"
                    Case "2"
                        returnValue = "Dcc Rejected"
                    Case "3"
                        returnValue = "Dcc Accepted"
                End Select

            Case DatabaseField.CardholderVerification
                ' Worked example: "B" gives "Pin & Signature" and "X" gives "None". Here "B" does
                ' not mean ReadyToBatch as it does for a response code.
                Select Case fieldValue
                    Case "N"
                        returnValue = "Online Pin"
                    Case "F"
                        returnValue = "Offline Pin"
                    Case "S"
                        returnValue = "Signature"
                    Case "B"
                        returnValue = "Pin & Signature"
                    Case "D"
                        returnValue = "Cardholder Device"
                    ' Any unlisted verification code, including an empty string, is shown as
                    ' "None".
                    Case Else
                        returnValue = "None"
                End Select
        End Select

        ' For fields outside the seven, and for unmatched codes in the five branches without Case
        ' Else, this is still the fieldValue passed in.
        Return returnValue
    End Function

    ''' <summary>
    ''' Public entry point for display text. Nothing is logged and gives an empty string. Any other
    ''' value, including "", goes on to the internal lookup.
    ''' </summary>
    Public Shared Function GetVerboseFieldValue(ByVal field As DatabaseField, ByVal fieldValue As String) As String
        ' Starts as "" so that Nothing gives an empty string rather than Nothing.
        Dim returnValue As String = ""

        ' Because of this check, InternalGetVerboseFieldValue never sees Nothing. For
        ' DataEntryMethod, Nothing gives "" plus a warning, while "" gives "None".
        If fieldValue Is Nothing Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed", 0, New ErrorInfo(), -1)

        Else
            ' Any non-Nothing string, "" included, goes through the field's branch.
            returnValue = InternalGetVerboseFieldValue(field, fieldValue)
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Picks the lookup table that belongs to a configuration section. It returns the search table
    ''' and also sets tableName through ByRef, and both are set on every path. The result is given
    ''' by assigning to the function name.
    ''' </summary>
    Public Shared Function GetPrincipalTable(ByVal eSection As SectionManager.section, ByRef tableName As PayRouterDatabaseTables.DatabaseTable) As SectionManager.SearchTable

        ' The result is set by assigning to the function name, so a Case that set only tableName
        ' would return the zero value of SearchTable. Every Case here sets both outputs.
        Select Case eSection

            ' Worked example: CARDRANGE_SECTION sets tableName to CardRanges and returns
            ' CARDRANGES. Eight sections are listed, and they lead to seven distinct tables.
            Case SectionManager.section.CARDRANGE_SECTION

                tableName = PayRouterDatabaseTables.DatabaseTable.CardRanges
                GetPrincipalTable = SectionManager.SearchTable.CARDRANGES

            Case SectionManager.section.LIMITS_SECTION

                tableName = PayRouterDatabaseTables.DatabaseTable.Limits
                GetPrincipalTable = SectionManager.SearchTable.LIMITS

            ' The currency section shares the Limits table with the limits section.
            Case SectionManager.section.CURRENCY_SECTION

                tableName = PayRouterDatabaseTables.DatabaseTable.Limits
                GetPrincipalTable = SectionManager.SearchTable.LIMITS

            ' The acquirer section uses the AcquirerIds table and search table.
            Case SectionManager.section.ACQUIRER_SECTION

                tableName = PayRouterDatabaseTables.DatabaseTable.AcquirerIds
                GetPrincipalTable = SectionManager.SearchTable.ACQUIRERIDS

            Case SectionManager.section.EXTRAFIELDS_SECTION

                tableName = PayRouterDatabaseTables.DatabaseTable.ExtraField
                GetPrincipalTable = SectionManager.SearchTable.EXTRAFIELDS

            Case SectionManager.section.SCHEMERULES_SECTION

                tableName = PayRouterDatabaseTables.DatabaseTable.SchemeRule
                GetPrincipalTable = SectionManager.SearchTable.SCHEMERULES

            Case SectionManager.section.CARDTYPE_SECTION

                tableName = PayRouterDatabaseTables.DatabaseTable.CardType
                GetPrincipalTable = SectionManager.SearchTable.CARDTYPES

            Case SectionManager.section.EMVAIDS_SECTION

                tableName = PayRouterDatabaseTables.DatabaseTable.EmvAids
                GetPrincipalTable = SectionManager.SearchTable.EMVAIDS

            ' For an unlisted section, the return value is SearchTable.NONE and a Debug entry is
            ' logged. Callers should test the return value. tableName is still set here, so it
            ' cannot by itself show that no match was found.
            Case Else

                'To a non existent table
                tableName = PayRouterDatabaseTables.DatabaseTable.TaxfreeMerchants

                ' NONE is the only result here that does not pair with a real section. It is the
                ' value callers can test to detect an unlisted section.
                GetPrincipalTable = SectionManager.SearchTable.NONE

                ' Unlike the null checks, this entry uses Debug severity and passes Nothing where
                ' they pass New ErrorInfo(). The section is joined into the message text with &.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Debug, "In getPrincipalTable, could not find section " & eSection, 0, Nothing, -1)

        End Select

    End Function
#End Region

    ''' <summary>
    ''' ClientsT numbers its members from 0 independently of DatabaseField. ClientsT.Locked is 0,
    ''' which as a DatabaseField is Unknown, so values must not be cast from one enum to the other.
    ''' </summary>
    Public Enum ClientsT
        ''' <summary>
        ''' Worked example: ClientsT.ClientName is 4, but DatabaseField.ClientName is 2, and
        ''' DatabaseField value 4 is StartTime. GetFieldName gives "LastIpAddress" for the
        ''' DatabaseField member matching LastIPAddress.
        ''' </summary>
        Locked
        TimeLoggedIn
        LoggedIn
        LastIPAddress
        ClientName
        ClientType
        ClientMode

        ''' <summary>
        ''' Checksum is 7. The blank line above it does not affect numbering.
        ''' </summary>
        Checksum
    End Enum
    ''' <summary>
    ''' Plain value holder. All three members, including Selected, are strings, so any flag in
    ''' Selected is text, not Boolean.
    ''' </summary>
    Public Structure OfflineMerchants
        ''' <summary>
        ''' Dim inside a Structure declares a Public field. In a new OfflineMerchants all three
        ''' strings are Nothing until assigned.
        ''' </summary>
        Dim MerchantID As String
        Dim ClientID As String
        Dim Selected As String
    End Structure
End Class
