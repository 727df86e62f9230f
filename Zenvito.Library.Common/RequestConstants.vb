Public Module RequestConstants

    ''' <summary>
    ''' These numbers travel to the user interface, so existing values must not change. New codes
    ''' take the next free number, 72. The server (027), the client (004), its screens (030) and
    ''' 016 spell the codes their own way; each spelling below is an alias of the code with the
    ''' same meaning, judged by what the server sends and what the client and screens do with it.
    ''' </summary>
    Public Enum RequestType

        GetNumericValue = 1
        GetAlphaValue = 2
        GetAnswer = 3
        DisplayMessage = 4
        PrintReceipt = 5
        UnloadGui = 6
        GetAuthCode = 7
        StartUpDisplay = 8
        EndDisplay = 9


        ''' <summary>
        ''' Each button uses the same set of codes: change visibility, enable, disable and check
        ''' status.
        ''' </summary>
        ChangeCancelButtonVisibility = 10
        ChangeKeyCardButtonVisibility = 11
        ChangeKeyPadButtonVisibility = 12

        EnableCancelButton = 13
        DisableCancelButton = 14
        EnableKeyCardButton = 15
        DisableKeyCardButton = 16
        EnableKeyPadButton = 17
        DisableKeyPadButton = 18


        CheckCancelStatus = 19
        CheckKeyPadStatus = 20
        CheckKeyCardButtonStatus = 21

        ShowHideInputTextBox = 22
        ShowTaxFreeWindow = 23

        'Taxfree Methods
        TaxfreeGetAnswer = 24
        TaxfreeGetAlpha = 25
        TaxfreeGetNumeric = 26
        TaxFreeDisplayOptions = 27

        TaxfreeChangeIssueButtonVisibility = 28
        TaxfreeChangeReIssuebuttonVisibility = 29
        TaxfreeChangeVoidButtonVisibility = 30
        TaxfreeChangeRePrintButtonVisibility = 31
        TaxfreeChangeCancelButtonVisibility = 32

        TaxfreeIssueButtonEnable = 33
        TaxfreeReIssueButtonEnable = 34
        TaxfreeVoidButtonEnable = 35
        TaxfreeRePrintButtonEnable = 36
        TaxfreeCancelButtonEnable = 37

        TaxfreeIssueButtonDisable = 38
        TaxfreeReIssueButtonDisable = 39
        TaxfreeVoidButtonDisable = 40
        TaxfreeRePrintButtonDisable = 41
        TaxfreeCancelButtonDisable = 42

        TaxfreeCheckCancelStatus = 43
        TaxfreeCheckIssueStatus = 44
        TaxfreeCheckReIssueStatus = 45
        TaxfreeCheckRePrintStatus = 46
        TaxfreeCheckVoidStatus = 47

        PrintTaxfreeForm = 48

        'Tenders
        GetSplitPaymentTenders = 49

        'Split Tender
        CheckSplitTenderButtonStatus = 50
        ChangeSplitTenderButtonVisibility = 51
        EnableSplitTenderButton = 52
        DisableSplitTenderButton = 53
        UnloadSplitTenderForm = 54

        'get token from the prompt
        TaxfreeGetTokenType = 55

        DisableReprintButton = 56
        ''' <summary>
        ''' These are separate codes from TaxfreeRePrintButtonEnable and TaxfreeRePrintButtonDisable
        ''' (36 and 41).
        ''' </summary>
        EnableRePrintButton = 57
        GetAnswerWithReprint = 58

        'Number entry: 030 shows the numeric keypad (GetNumber, ReferenceInput in the tax-free window)
        GetNumber = GetNumericValue
        RT_DATAENTRY = GetNumericValue
        ReferenceInput = GetNumericValue
        Numeric = GetNumericValue
        GetFuelCard = GetNumericValue
        'Text entry: IFSF GetStringInput; 030 AuthInput opens the alphabetic keypad
        GetAlphaNumeric = GetAlphaValue
        GetString = GetAlphaValue
        RT_SCAN_BARCODE = GetAlphaValue
        REQUEST_EZI_STRING = GetAlphaValue
        AuthInput = GetAlphaValue
        GetCardReaderAccount = GetAlphaValue
        'Questions and OK prompts: the answer comes back in QuestionResponse (0 yes/OK, 1 no)
        GetConfirmation = GetAnswer
        Confirm = GetAnswer
        RT_QUESTION = GetAnswer
        REQUEST_EZI_CONFIRMACTION = GetAnswer
        Question = GetAnswer
        PromptAndRequest = GetAnswer
        Message = GetAnswer
        GetCardReaderCurrency = GetAnswer
        RequestCustomerSelection = GetAnswer
        DISPLAY_REQUEST_OPTION_YES_NO_RETURN_INT = GetAnswer
        DISPLAY_REQUEST_OPTION_RETURN_INT = GetAnswer
        DISPLAY_TAXFREE_RECEIPT_RETURN_INT = GetAnswer
        DISPLAY_RECEIPT_RETURN_INT = GetAnswer
        DISPLAY_HANG_RECEIPT_RETURN_INT = GetAnswer
        DISPLAY_TAXFREE_ALERT_RETURN_INT = GetAnswer
        'Messages that wait for no answer: 030 shows them without blocking (CardDetailsRequest)
        Display = DisplayMessage
        RT_DISPLAY = DisplayMessage
        CardDetailsRequest = DisplayMessage
        SHOW_MESSAGE = DisplayMessage
        Info = DisplayMessage
        MultiLineMessageDisplay = DisplayMessage
        Authorizing = DisplayMessage
        CallOffice = DisplayMessage
        CallOfficeOnStartUp = DisplayMessage
        DiagnosticErrorMessage = DisplayMessage
        Goodbye = DisplayMessage
        'Receipt lines to print (ReceiptTextLines)
        DisplayReceipt = PrintReceipt
        Receipt = PrintReceipt
        Print = PrintReceipt
        DISPLAY_RECEIPT = PrintReceipt
        PrintTaxfreeReceipt = PrintTaxfreeForm
        DISPLAY_TAXFREE_RECEIPT = PrintTaxfreeForm
        'Close the transaction screens
        FinishTransforUI = UnloadGui
        CLOSE_TRANSACTION_FORM = UnloadGui
        'Referral: auth code typed under the three authorisation messages (030 GetPasswordNEW)
        RT_REFERRAL = GetAuthCode
        VoiceReferral = GetAuthCode
        PinRequest = GetAuthCode
        GetPasswordNEW = GetAuthCode
        SHOW_SPLASH_FORM = StartUpDisplay
        EndDisplayMessage = EndDisplay
        CLOSE_SPLASH_FORM = EndDisplay
        ClearDisplay = EndDisplay
        'Show or hide a button and set its enabled state from the Display/Enable flags
        EnableDisableCancel = ChangeCancelButtonVisibility
        RT_DISPLAY_CANCEL_DELAY = ChangeCancelButtonVisibility
        ShowHideCancelButton = ChangeCancelButtonVisibility
        EnableDisableKeyCard = ChangeKeyCardButtonVisibility
        RT_DISPLAY_KEYCARD_DELAY = ChangeKeyCardButtonVisibility
        ShowHideKeyCardButton = ChangeKeyCardButtonVisibility
        ShowHideKeyPadButton = ChangeKeyPadButtonVisibility
        RT_DISPLAY_SPLIT_TENDER_STAGE = ChangeSplitTenderButtonVisibility
        ShowHideSplitTenderButton = ChangeSplitTenderButtonVisibility
        EnableDisableTaxfreeIssue = TaxfreeChangeIssueButtonVisibility
        ShowHideTaxFreeIssueButton = TaxfreeChangeIssueButtonVisibility
        ShowHideTaxFreeReIssueButton = TaxfreeChangeReIssuebuttonVisibility
        EnableDisableTaxfreeVoid = TaxfreeChangeVoidButtonVisibility
        ShowHideTaxFreeVoidButton = TaxfreeChangeVoidButtonVisibility
        EnableDisableTaxfreeReprint = TaxfreeChangeRePrintButtonVisibility
        ShowHideTaxFreeRePrintButton = TaxfreeChangeRePrintButtonVisibility
        EnableDisableTaxfreeCancel = TaxfreeChangeCancelButtonVisibility
        ShowHideTaxFreeCancelButton = TaxfreeChangeCancelButtonVisibility
        'Enable a button (or disable it when its Enable flag is False)
        PromptAndRequestAsync = EnableCancelButton
        CardDetailsRequestAsync = EnableCancelButton
        CardDetailsKeyCardRequest = EnableKeyCardButton
        CardDetailsKeyCardRequestAsync = EnableKeyCardButton
        CardDetailsKeyPadRequest = EnableKeyPadButton
        CardDetailsKeyPadRequestAsync = EnableKeyPadButton
        SplitTenderAsync = EnableSplitTenderButton
        SplitTenderAsyncLoyaltyCard = EnableSplitTenderButton
        TaxfreeIssueAsync = TaxfreeIssueButtonEnable
        TaxfreeIssueAsyncNew = TaxfreeIssueButtonEnable
        TaxfreeReissueAsync = TaxfreeReIssueButtonEnable
        TaxfreeReissueAsyncNew = TaxfreeReIssueButtonEnable
        TaxfreeVoidAsync = TaxfreeVoidButtonEnable
        TaxfreeVoidAsyncNew = TaxfreeVoidButtonEnable
        TaxfreeReprintAsync = TaxfreeRePrintButtonEnable
        TaxfreeReprintAsyncNew = TaxfreeRePrintButtonEnable
        TaxfreeCardDetailsRequest = TaxfreeCancelButtonEnable
        TaxfreeCardDetailsRequestAsync = TaxfreeCancelButtonEnable
        'Button and cancel status checks
        RT_GET_CANCEL_DELAY_STATUS = CheckCancelStatus
        REQUEST_EZI_CHECK_CANCEL_STATUS = CheckCancelStatus
        CheckTransactionCancelled = CheckCancelStatus
        PROCESS_TIMED_KEY_PRESS = CheckCancelStatus
        DISPLAY_QUERY_CARD = CheckCancelStatus
        CheckKeyPadVisible = CheckKeyPadStatus
        SHOW_KEYPAD_FORM = CheckKeyPadStatus
        RT_GET_KEYCARD_DELAY_STATUS = CheckKeyCardButtonStatus
        REQUEST_EZI_CHECK_KEYCARD_STATUS = CheckKeyCardButtonStatus
        CheckKeyCardButtonPressed = CheckKeyCardButtonStatus
        PROCESS_KEY_CARD_PRESS = CheckKeyCardButtonStatus
        RT_GET_SPLIT_TENDER_STATUS = CheckSplitTenderButtonStatus
        CheckSplitTenderPressed = CheckSplitTenderButtonStatus
        PROCESS_TAXFREE_ISSUE_KEY_PRESS = TaxfreeCheckIssueStatus
        PROCESS_TAXFREE_REISSUE_KEY_PRESS = TaxfreeCheckReIssueStatus
        PROCESS_TAXFREE_REPRINT_KEY_PRESS = TaxfreeCheckRePrintStatus
        PROCESS_TAXFREE_VOID_FORM_KEY_PRESS = TaxfreeCheckVoidStatus
        'Tax-free window with the Issue/Void/Reprint/Cancel buttons; the pressed button comes back
        DisplayTaxfreePopUp = ShowTaxFreeWindow
        REQUEST_EZI_TAXFREEWINDOW = ShowTaxFreeWindow
        TaxFreeMessage = ShowTaxFreeWindow
        TaxFreeEvatNumber = ShowTaxFreeWindow
        PROCESS_TAXFREE_TOKEN = ShowTaxFreeWindow
        'Tax-free data prompts that no server request uses (004 input branch, 030 message-only)
        DISPLAY_REQUEST_YES_NO = TaxfreeGetAnswer
        DISPLAY_STAMP_ISSUER_NAME = TaxfreeGetAlpha
        DISPLAY_TAXFREE_SERIAL_NUMBER = TaxfreeGetAlpha
        DISPLAY_REQUEST_PHONE_NO = TaxfreeGetAlpha
        DISPLAY_NATIONALITY = TaxfreeGetAlpha
        DISPLAY_PASSPORT_NO = TaxfreeGetAlpha
        DISPLAY_REQUEST_ITEM_DESC = TaxfreeGetAlpha
        DISPLAY_REQUEST_GI_ITEM = TaxfreeGetAlpha
        PASS_IN_READY_FORM_TO_ATTACH_VALUES = TaxfreeGetAlpha
        SET_REQUEST_OPERATOR_ID = TaxfreeGetAlpha
        SET_REQUEST_TRACK_DATA = TaxfreeGetAlpha
        SET_REQUEST_VERIFY_DATA = TaxfreeGetAlpha
        SET_REQUEST_PAN = TaxfreeGetAlpha
        SET_REQUEST_MERCHANT = TaxfreeGetAlpha
        SET_REQUEST_ACQUIRER_ATTR = TaxfreeGetAlpha
        SET_REQUEST_MODE = TaxfreeGetAlpha
        SET_REQUEST_EXPIRY_DATE = TaxfreeGetAlpha
        SET_REQUEST_TO_AUTO = TaxfreeGetAlpha
        DiscountCodeReasonCode = TaxfreeGetAlpha
        TextOtherData = TaxfreeGetAlpha
        TextBasicCANData = TaxfreeGetAlpha
        TextOptionalData = TaxfreeGetAlpha
        TextCustomerTypeData = TaxfreeGetAlpha
        DISPLAY_MONETARY_VALUE = TaxfreeGetNumeric
        DISPLAY_REQUEST_NUMBER = TaxfreeGetNumeric
        DISPLAY_REQUEST_ITEM_AMOUNT = TaxfreeGetNumeric
        DISPLAY_REQUEST_ITEM_VAT_RATE = TaxfreeGetNumeric
        NumericOtherData = TaxfreeGetNumeric
        NumericBasicCANData = TaxfreeGetNumeric
        NumericOptionalData = TaxfreeGetNumeric
        NumericCustomerTypeData = TaxfreeGetNumeric
        DISPLAY_REQUEST_ITEM_LIST = TaxFreeDisplayOptions
        DISPLAY_REQUEST_OPTION = TaxFreeDisplayOptions
        PickListOtherData = TaxFreeDisplayOptions
        PickListBasicCANData = TaxFreeDisplayOptions
        PickListOptionalData = TaxFreeDisplayOptions
        PickListCustomerTypeData = TaxFreeDisplayOptions
        'Split tender screen (Tenders in and out) and its close
        SplitTenderentry = GetSplitPaymentTenders
        SplitTenders = GetSplitPaymentTenders
        CheckAllSplitTendersCancelled = GetSplitPaymentTenders
        FinishTransaction = UnloadSplitTenderForm
        CancelSplitTender = UnloadSplitTenderForm
        'Passport / phone number / GB card choice
        GetTaxfreeTokenNumber = TaxfreeGetTokenType
        NIF_MODEL_INPUT_GET_TOKEN_DATA_REQUEST = TaxfreeGetTokenType
        TaxfreeTokenSelection = TaxfreeGetTokenType
        'Answer with a Reprint button: QuestionResponse 0 OK/accept, 1 reject, 2 reprint
        DisplayCompleteWithReprint = GetAnswerWithReprint
        RT_TWO_OPTION = GetAnswerWithReprint
        DisplayInsertCard = GetAnswerWithReprint
        CardExpiredTaxFreeId = GetAnswerWithReprint

        'Codes that a client or screen handles in a branch of its own and no server request sends
        SelectionMenu = 59
        'Data prompts of 004's input branch and of 030's message-only prompt
        GetVoucherNumber = 60
        OdometerEntryDetails = GetVoucherNumber
        GetPumpController = GetVoucherNumber
        GetBarcode = GetVoucherNumber
        GetRegistration = GetVoucherNumber
        GetVechicleNumber = GetVoucherNumber
        GetAmountEntry = GetVoucherNumber
        GetIntegerEntry = GetVoucherNumber
        SelectProduct = GetVoucherNumber
        GetAgeVerification = GetVoucherNumber
        GetRewardsCardNumber = GetVoucherNumber
        GetTaxfreeToken = GetVoucherNumber
        AuthoriseTran = GetVoucherNumber
        GetDigitsISO8583 = GetVoucherNumber
        GetInteger = GetVoucherNumber
        GetCVV2 = GetVoucherNumber
        GetCVV2transarm = GetVoucherNumber
        GetExpDate = GetVoucherNumber
        GetZeros2 = GetVoucherNumber
        GetZeros4 = GetVoucherNumber
        GetMoneyNegative = GetVoucherNumber
        GetVoucherNumberds = GetVoucherNumber
        'Prompts whose ReturnValue 004 copies back
        DecisionPoint = 61
        ChoicePoint = DecisionPoint
        GetToken = DecisionPoint
        GetInput = DecisionPoint
        CheckCancelPressed = 62
        CheckGetToken = 63
        GetProductCost = 64
        DisplayMessageWithOKButton = 65
        ConfirmationProcessing = 66
        SingleKeyPress = 67
        GetPassword = 68
        InvalidCardText = 69
        CallerDoesNotSpeakUnknownLanguage = 70
        Input = 71
    End Enum

    ''' <summary>
    ''' A value type, so assigning it copies every field. Amount is kept as text and parsing is left
    ''' to the caller. By default all flags are False and all strings are Nothing.
    ''' </summary>
    Public Structure Tender
        Dim ID As String
        Dim Amount As String
        Dim TransactionInProgress As Boolean
        Dim TransactionID As String
        Dim Processed As Boolean
        Dim Confirmed As Boolean
        Dim Cancelled As Boolean
    End Structure

    ''' <summary>Values of RequestDetails.QuestionResponse (0 yes/OK).</summary>
    Public Enum QuestionResponse
        ResponseYes = 0
    End Enum

    ''' <summary>Values of RequestDetails.QuestionResponse for a yes/no confirmation.</summary>
    Public Enum SecurityAnswerResponse
        Yes = 0
        No = 1
    End Enum
End Module

''' <summary>Values of RequestDetails.QuestionResponse: 0 yes/accept, 1 no/reject.</summary>
Public Enum RequestResponses
    RR_YES = 0
    RR_NO = 1
End Enum
