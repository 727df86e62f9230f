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
    End Enum

End Module
