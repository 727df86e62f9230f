''' <summary>
''' Data model for a request that completes an earlier payment. The root object nests one request,
''' which carries a header, the details that identify the original transaction, and the name of the
''' terminal to target. Every nested object is created along with its owner, so none is Nothing
''' after construction.
''' </summary>
Public Class CompletePaymentRequest
    Public Property Header As PaymentMessageHeader = New PaymentMessageHeader()
    Public Property Detail As CompletePaymentRequestDetails = New CompletePaymentRequestDetails()
    Public Property TargetTerminal As New PaymentTargetTerminal
End Class

Public Class PaymentTargetTerminal
    Public Property TerminalName As String = String.Empty
End Class

Public Class PaymentMessageHeader
    Public Property Attempt As Integer = 1
    ''' <summary>
    ''' This is set from the local clock when the header is constructed, not when it is sent, in a
    ''' form such as "yyyy-MM-ddTHH:mm:ss +01:00".
    ''' </summary>
    Public Property ClientDateTime As String = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss zzz")
    Public Property ClientTransactionReference As String = String.Empty
    Public Property MerchantId As String = String.Empty
    Public Property PosID As String = String.Empty
    Public Property ProtocolVersion As Double = 1
End Class

Public Class CompletePaymentRequestDetails
    Public Property TransactionRRN As String = String.Empty
    Public Property ConfirmType As String = String.Empty
    Public Property VoiceAuthCode As String = String.Empty
    Public Property OriginalClientReference As String = String.Empty
    Public Property OriginalTransactionAmount As Int64 = 0
    Public Property OriginalClientDateTime As String = String.Empty
End Class

Public Class CompletePaymentRequestRoot
    Public Property CompletePaymentRequest As New CompletePaymentRequest
End Class
