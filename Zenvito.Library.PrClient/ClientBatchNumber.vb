''' <summary>
''' The record kept in ClientBatchNumber.xml by PRClientBatchNumber.
''' </summary>
Public Class ClientBatchNumber
    Public Property StartBatchNo As Long
    Public Property CurrentBatchNo As Long
    Public Property MaxBatchNo As Long
End Class
