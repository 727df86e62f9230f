''' <summary>
''' Declares a logging contract that accepts either text or raw bytes.
''' </summary>
Interface ILog
    Sub Log(ByVal logData As String)
    Sub Log(ByVal logData As Byte())
End Interface
