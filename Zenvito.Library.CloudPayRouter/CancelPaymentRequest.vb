Public Class CancelPaymentRequest
    Public Property Header As PaymentMessageHeader = New PaymentMessageHeader()
    Public Property Detail As CancelPaymentRequestDetails = New CancelPaymentRequestDetails()
    Public Property TargetTerminal As New PaymentTargetTerminal
End Class

''' <summary>
''' The original payment is addressed by TransactionRRN; OriginalClientReference is sent as null.
''' </summary>
Public Class CancelPaymentRequestDetails
    Public Property TransactionRRN As String = String.Empty
    Public Property OriginalClientReference As String = String.Empty
    Public Property OriginalTransactionAmount As Int64 = 0
    Public Property OriginalClientDateTime As String = String.Empty
End Class

''' <summary>
''' Serializes as {"CancelPaymentRequest": {...}}.
''' </summary>
Public Class CancelPaymentRequestRoot
    Public Property CancelPaymentRequest As New CancelPaymentRequest
End Class
