''' <summary>
''' The results of the Pi and direct refund calls. The Guardian server treats any value above 0 as
''' a failure.
''' </summary>
Friend Module PiConstants
    Public Const PROCESS_OK As Integer = 0
    Public Const DO_NOT_PROCESS As Integer = 1
End Module
