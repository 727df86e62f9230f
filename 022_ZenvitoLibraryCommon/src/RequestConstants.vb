Public Module RequestConstants

    ''' <summary>
    ''' These numbers travel to the user interface, so existing values must not change. New codes
    ''' take the next free number, 59.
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

        'CDC 2610
        DisableReprintButton = 56
        ''' <summary>
        ''' These are separate codes from TaxfreeRePrintButtonEnable and TaxfreeRePrintButtonDisable
        ''' (36 and 41).
        ''' </summary>
        EnableRePrintButton = 57
        GetAnswerWithReprint = 58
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
End Module
