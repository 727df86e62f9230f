''' <summary>
''' Plain mutable settings record; no code here reads, checks or limits its fields.
''' </summary>
Public Class TIPFallback
    Public Enabled As Boolean
    Public MaxTransactions As Long
    Public CurrentTransactionCount As Long
    Public IpAddress As String = ""

End Class
