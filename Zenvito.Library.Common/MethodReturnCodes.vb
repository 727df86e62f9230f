Public Module MethodReturnCodes
    ''' <summary>Integer results of the device and utility methods: 0 passes, any other value fails.</summary>
    Public Const PASS As Integer = 0
    Public Const FAIL As Integer = 1

    ''' <summary>
    ''' Success is 0, so an unassigned value of this enum reads as Success.
    ''' </summary>
    Public Enum MethodReturnCode
        Success = 0
        FatalError = 1
        NonFatalError = 2
        ' The PayRouter processor's spellings (028). 1 is the unrecoverable result that drops a
        ' held PayRouter connection; 2 is a failure reported by PayRouter or its connection.
        Successful = Success
        Failure = FatalError
        GeneralFail = FatalError
        InternalError = FatalError
        UnexpectedError = FatalError
        UNDEFINED_ERROR = FatalError
        CriticalError = FatalError
        ProcessingError = FatalError
        GeneralError = FatalError
        UnhandledError = FatalError
        UnrecoverableCommsError = FatalError
        LoggingRequired = FatalError
        LoginFailure = NonFatalError
        ConnectionFailure = NonFatalError
        CommunicationError = NonFatalError
        VALUE_ERROR = NonFatalError
        TransactionError = NonFatalError
        GeneralFailure = NonFatalError
        CommsError = NonFatalError
        Fail = NonFatalError
        ' 027's spellings: MRC_ERROR, Failed and the bare METHODRETURNCODE_ERROR stop the job;
        ' MRC_SPECIAL_TREATMENT and Warning are PayRouter's own refusals, which it may retry.
        MRC_OK = Success
        METHODRETURNCODE_SUCCESS = Success
        MRC_ERROR = FatalError
        Failed = FatalError
        MRC_SPECIAL_TREATMENT = NonFatalError
        Warning = NonFatalError
        ' 012's and 015's spellings.
        MrcSuccess = Success
        MrcGeneralError = FatalError
        COMMAND_UNSUPPORTED = NonFatalError
    End Enum

    ' 027's module-level names of the same codes (TaxfreeOperation, ProcessReport, RunTask).
    Public Const METHODRETURNCODE_SUCCESS As MethodReturnCode = MethodReturnCode.Success
    Public Const METHODRETURNCODE_ERROR As MethodReturnCode = MethodReturnCode.FatalError
    Public Const EXIT_SUCCESS As MethodReturnCode = MethodReturnCode.Success
    Public Const EXIT_ERROR_ERL As MethodReturnCode = MethodReturnCode.FatalError
    Public Const EXIT_ERROR_SERVER As MethodReturnCode = MethodReturnCode.NonFatalError

End Module
