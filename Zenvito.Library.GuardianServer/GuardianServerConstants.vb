''' <summary>
''' Members carry explicit integer values; renumbering or reordering changes the meaning of any
''' stored or exchanged value.
''' </summary>
Public Module GuardianServerConstants

    Public Enum TRANSACTION_CONFIRMTYPE
        CONFIRMTYPE_AUTHORISED
        CONFIRMTYPE_DECLINED
        CONFIRMTYPE_CANCELLED
        ' 004 AddinLog's names
        TRANSACTION_CONFIRM_AUTHORISE = CONFIRMTYPE_AUTHORISED
        TRANSACTION_CONFIRM_DECLINE = CONFIRMTYPE_DECLINED
    End Enum

    Public Enum TRANSACTION_DATAENTRY
        DATAENTRY_CHIPORSWIPE
        DATAENTRY_CHIPORSWIPEORTAP
        ' NonGuiTransaction.CardEnquiry: prompts for card details and offers no tap
        DATAENTRY_MANUALONLY
    End Enum

    Public Enum TRANSACTION_RETURNCODE
        RETURNCODE_SUCCESS
        RETURNCODE_FAILED
        RETURNCODE_MAGSTRIPEFALLBACK
        RETURNCODE_CASHBACKALLOWED
        ' 004 NonGuiTransactionHook's names: it passes FALLFORWARD on as cashback allowed and
        ' CANCELLED as failed.
        RETURNCODE_FALLFORWARD = RETURNCODE_CASHBACKALLOWED
        RETURNCODE_CANCELLED = RETURNCODE_FAILED
    End Enum

    ''' <summary>
    ''' The fall-forward values of TransactionInfo.ResponseReason that PayRouter sends with a
    ''' FallForward action (PrClient's PRTRANSINFO_RESPONSE_REASON): the card is read again.
    ''' </summary>
    Public Enum ActionCode
        CARD_NOT_PRESENT = 1        ' insert (chip only)
        SWIPE_SCHEMED_CARD = 3      ' tap
        ASSUME = 5                  ' insert or swipe
        FALL_FORWARD_ALL = 6        ' from key entry to a card read
    End Enum

    Public Enum ZENVITO_TRANSACTIONTYPE
        INT_TT_SALE = 0
        INT_TT_REFUND = 1
        INT_TT_PREAUTH = 2
        INT_TT_FINALAUTH = 3
        INT_TT_PREAUTHPARTIAL = 4
        INT_TT_FINALAUTHADVISE = 5
    End Enum

    ''' <summary>
    ''' Explicit values as above; add new printer kinds without changing existing numbers.
    ''' </summary>
    Public Enum PRINTER_TYPE
        PRINTERTYPE_WINDOWS = 0
        PRINTERTYPE_OPOS = 1
        PRINTERTYPE_DIRECT = 2
    End Enum

End Module

''' <summary>Results of TransactionLookup.ProcessRequest (004 TransactionInfoHook).</summary>
Public Enum RetCodes
    RET_CODE_OK = 0
End Enum

''' <summary>
''' PayRouter error numbers (ErrorInfo.ErrorNumber) for a merchant or terminal set-up fault, on
''' which an Ecomm card wait is not restarted. The switch's numbers are not in this repository;
''' these take a block of their own.
''' </summary>
Public NotInheritable Class ErrorConstants
    Public Const ERRNUM_MERCHANT_UNKNOW As Integer = 27100
    Public Const ERRNUM_NO_SELECTED_CURRENCIES_FROM_TRM As Integer = 27101
    Public Const ERRNUM_AUTHENTIFICATION_FAILED_TRM_MISSING As Integer = 27102
    Public Const ERRNUM_TRM_MERCHANT_CANDIDATE As Integer = 27103
End Class
