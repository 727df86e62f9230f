''' <summary>
''' Helpers shared by the program's screens.
''' </summary>
Public Module ZontalkCommon

    ''' <summary>
    ''' The results of RunZontalkProfile.RunProfile.
    ''' </summary>
    Public Enum enumeratorRun
        Completed = 0
        Failed = 1
        Cancelled = 2
        InvalidApplication = 3
    End Enum

    Public Sub gEnableDisableField(enable As Boolean, field As Control)
        field.Enabled = enable
    End Sub

End Module
