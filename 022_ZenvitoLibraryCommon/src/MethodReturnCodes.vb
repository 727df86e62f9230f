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
    End Enum

End Module
