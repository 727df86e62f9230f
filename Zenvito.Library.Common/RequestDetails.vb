''' <summary>
''' One prompt from the Guardian server to the till and the till's answer. The server fills the
''' request; the client (and its screens) writes Success, ReturnValue, QuestionResponse and the
''' button flags back onto the same object. QuestionResponse: 0 yes/OK, 1 no/cancel, 2 reprint.
''' Strings start empty, not Nothing, because the screens and the server trim them unchecked.
''' </summary>
Public Class RequestDetails

    ''' <summary>Sent over IFSF as its number (DeviceRequest.DataEntryType).</summary>
    Public Enum RequestDetailsDataEntryType
        DE_NORMAL = 0
        DE_ADDRESS_DIGITS
        DE_CARD_NUMBER
        DE_CASHBACK
        DE_CASHBACK_ZENVITO
        DE_CDTTRNO
        DE_CVV
        DE_DATE
        DE_DRIVER_CODE_MASKED
        DE_FIFTEEN_DIGITS
        DE_FUEL_CLIENT_REFERENCE
        DE_GET_AUTH_CODE
        DE_ODOMETER_READING
        DE_OPT_REF_1
        DE_OPT_REF_2
        DE_OPT_REF_3
        DE_OPT_REF_4
        DE_POSTAL_CODE
        DE_PRODUCT_RESTRICTION
        DE_SIGN_NUMBER
        DE_START_DATE
        DE_VEHICLE_CODE_MASKED
        TransactionReference
    End Enum

    ''' <summary>Sent over IFSF as its number; 0 means the request asks no question.</summary>
    Public Enum RequestDetailsQuestionType
        GetCustomerPresentResponse = 1
        GetKeyEntryAllowed
        GetYesNoUnknownAnswer
        QT_ACCEPT_DECLINE
        QT_ASKPIN
        QT_CASHBACK
        QT_CUSTOMER_SIGNATURE
        QT_PRINT_DEC_RECEIPT
        QT_PRINT_SALE_RECEIPT
    End Enum

    ''' <summary>Sent over IFSF as its number; 0 means the request carries no receipt.</summary>
    Public Enum RequestDetailsReceiptType
        CustomerReceipt = 1
        MerchantReceipt
        MerchantReceiptToBeReprinted
    End Enum

    ' The request
    Public Property TypeofRequest As RequestConstants.RequestType
    Public Property Message As String = ""
    Public Property AuthMessage1 As String = ""
    Public Property AuthMessage2 As String = ""
    Public Property AuthMessage3 As String = ""
    Public Property OverrideYesCaption As String = ""
    Public Property OverrideNoCaption As String = ""
    Public Property GetAnswerDisplayOkOnly As Boolean
    Public Property InputMinLength As Integer
    Public Property InputMaxLength As Integer
    Public Property DecimalPlaces As Integer
    Public Property EntryMandatory As Boolean
    Public Property DisplayKeyPad As Boolean
    Public Property DataEntryType As RequestDetailsDataEntryType
    Public Property QuestionType As RequestDetailsQuestionType
    Public Property ReceiptType As RequestDetailsReceiptType
    Public Property ReceiptTextLines As String()
    Public Property MerchantReceipt As Boolean
    Public Property Tenders As New List(Of RequestConstants.Tender)
    Public Property CardPresented As Boolean
    Public Property RetainLastMessage As Boolean
    Public Property TaxfreeWindow As Boolean

    ' Buttons of the prompt window and the tax-free window
    Public Property DisplayCancelButton As Boolean
    Public Property EnableCancelButton As Boolean
    Public Property DisplayKeyCardButton As Boolean
    Public Property EnableKeyCardButton As Boolean
    Public Property DisplayKeyPadButton As Boolean
    Public Property EnableKeyPadButton As Boolean
    Public Property DisplaySplitTenderButton As Boolean
    Public Property EnableSplitTenderButton As Boolean
    Public Property DisplayReceiptPrintButton As Boolean
    Public Property DisplayTaxFreeCancelButton As Boolean
    Public Property EnableTaxFreeCancelButton As Boolean
    Public Property DisplayTaxFreeIssueButton As Boolean
    Public Property EnableTaxFreeIssueButton As Boolean
    Public Property DisplayTaxFreeReIssueButton As Boolean
    Public Property EnableTaxFreeReIssueButton As Boolean
    Public Property DisplayTaxFreeRePrintButton As Boolean
    Public Property EnableTaxFreeRePrintButton As Boolean
    Public Property DisplayTaxFreeVoidButton As Boolean
    Public Property EnableTaxFreeVoidbutton As Boolean

    ' The answer
    Public Property Success As Boolean
    Public Property RequestSuccessfullySent As Boolean
    Public Property ReturnValue As String = ""
    Public Property QuestionResponse As Integer
    Public Property TransactionCancelled As Boolean
    Public Property KeyPadVisible As Boolean
    Public Property KeyCardButtonPressed As Boolean
    Public Property SplitTenderButtonPressed As Boolean
    Public Property TaxfreeCancelButtonPressed As Boolean
    Public Property TaxfreeIssueButtonPressed As Boolean
    Public Property TaxfreeReIssueButtonPressed As Boolean
    Public Property TaxfreeRePrintButtonPressed As Boolean
    Public Property TaxFreeVoidButtonPressed As Boolean
    Public Property TaxfreeTokenPassportPressed As Boolean
    Public Property TaxfreeTokenPhoneNumberPressed As Boolean

    ''' <summary>
    ''' One line for the log. The entered value can be a card number or CV2, so only its length is
    ''' written.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Concat("TypeofRequest=", TypeofRequest.ToString, "(", CInt(TypeofRequest), ")",
                             " Message=", Message, " AuthMessage=", AuthMessage1, "|", AuthMessage2, "|", AuthMessage3,
                             " DataEntryType=", DataEntryType.ToString, " QuestionType=", CInt(QuestionType),
                             " Success=", Success, " Sent=", RequestSuccessfullySent,
                             " QuestionResponse=", QuestionResponse, " ReturnValueLength=", If(ReturnValue Is Nothing, 0, ReturnValue.Length),
                             " Cancelled=", TransactionCancelled)
    End Function

End Class
