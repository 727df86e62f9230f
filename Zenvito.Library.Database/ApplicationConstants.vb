''' <summary>
''' Constants shared by the database callers.
''' </summary>
Public Class ApplicationConstants

    ''' <summary>
    ''' SQL service protocol versions as they stand in PROTOCOLVERSION= of the connection string
    ''' (version times ten). Any other value selects the current protocol.
    ''' </summary>
    Public Class SqlServiceConstants
        Public Const VERSION_3_6 As Integer = 36
        Public Const VERSION_3_7 As Integer = 37
        Public Const VERSION_3_8 As Integer = 38
        Public Const VERSION_3_9 As Integer = 39
        Public Const VERSION_4_0 As Integer = 40
    End Class

End Class
