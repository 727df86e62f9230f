''' <summary>
''' Holds no state or members; constructing one has no effect.
''' </summary>
Public Class CriticalSection

#Region "Methods"

    Public Sub New()
        ' ---- does nothing
    End Sub

#End Region

End Class
