''' <summary>
''' Members carry explicit integer values; renumbering or reordering changes the meaning of any
''' stored or exchanged value.
''' </summary>
Public Module GuardianServerConstants

    Public Enum TRANSACTION_CONFIRMTYPE
        CONFIRMTYPE_AUTHORISED
        CONFIRMTYPE_DECLINED
        CONFIRMTYPE_CANCELLED
    End Enum

    Public Enum TRANSACTION_DATAENTRY
        DATAENTRY_CHIPORSWIPE
        DATAENTRY_CHIPORSWIPEORTAP
    End Enum

    Public Enum TRANSACTION_RETURNCODE
        RETURNCODE_SUCCESS
        RETURNCODE_FAILED
        RETURNCODE_MAGSTRIPEFALLBACK
        RETURNCODE_CASHBACKALLOWED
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
