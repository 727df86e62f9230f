Public Module MethodReturnCodes
    ''' <summary>
    ''' Success is 0, so an unassigned value of this enum reads as Success.
    ''' </summary>
    Public Enum MethodReturnCode
        Success = 0
        FatalError = 1
        NonFatalError = 2
    End Enum

End Module
