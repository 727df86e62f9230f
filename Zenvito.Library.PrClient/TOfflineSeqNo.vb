''' <summary>
''' Plain container of three public Long sequence-number fields, with no logic.
''' </summary>
Public Class TOfflineSeqNo
    Public StartSeqNo As Long
    Public MaxSeqNo As Long
    Public CurrentSeqNo As Long
    Public Sub New()
        ' Nothing required
    End Sub
End Class
