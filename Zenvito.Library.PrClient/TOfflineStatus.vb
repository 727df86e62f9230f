''' <summary>
''' Plain holder of offline value, transaction count and start date; the date starts empty.
''' </summary>
Public Class TOfflineStatus
    Public lOfflineValue As Long
    Public lNumOfflineTransactions As Long
    Public strOfflineStartDate As String

    Public Sub New()
        strOfflineStartDate = ""
    End Sub
End Class
