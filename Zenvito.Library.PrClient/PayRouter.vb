''' <summary>
''' The PayRouter.PR_* result and error numbers that the Smart Manager requests use, on the
''' client's own error numbers.
''' </summary>
Friend Module PayRouter
    Public Const PR_SUCCESS As Integer = 0
    Public Const PR_ERROR_NOINIT As Integer = ERRNO_GENERAL_COMMSOBJNOTCREATED
    Public Const PR_ERROR_NOTLOGGEDIN As Integer = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
    Public Const PR_ERROR_CONNCLOSE As Integer = ERRNO_GENERAL_TERMINATE
    Public Const PR_ERROR_INVALIDPACKET As Integer = ERRNO_GENERAL_GOTUNEXPECTEDPKT
End Module
