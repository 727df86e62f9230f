''' <summary>
''' Holds a cancel-payment reply as a header, completed-payment-style details and receipt data, each
''' created up front so none starts as Nothing, wrapped by a root class.
''' </summary>
Public Class CancelPaymentResponse
    Public Property Header As New MessageHeader()
    Public Property Detail As New CompletePaymentResponseDetails
    Public Property ReceiptData As New ReceiptData
End Class

Public Class CancelPaymentResponseRoot
    Public Property CancelPaymentResponse As New CancelPaymentResponse
End Class
