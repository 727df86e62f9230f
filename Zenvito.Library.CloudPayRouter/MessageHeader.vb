''' <summary>
''' Header shared by payment messages, holding an attempt count that starts at 1, references, and a
''' ClientDateTime stamped from the local clock when the object is created.
''' </summary>
Public Class MessageHeader
    Public Property Attempt As Integer = 1
    Public Property ClientTransactionReference As String = String.Empty
    Public Property MerchantId As String = String.Empty
    Public Property PosID As String = String.Empty
    Public Property ProtocolVersion As Double = 1
    Public Property ClientDateTime As String = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss zzz")
End Class
