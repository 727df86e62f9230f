''' <summary>
''' Data model for the reply to a completion request. A root object nests a response that carries a
''' header, a response code and message, and receipt data.
''' </summary>
Public Class CompletePaymentResponse
    Public Property Header As New MessageHeader()
    Public Property Detail As New CompletePaymentResponseDetails
    Public Property ReceiptData As New ReceiptData
End Class

Public Class CompletePaymentResponseDetails
    Public Property ResponseCode As String = String.Empty
    Public Property ResponseMessage As String = String.Empty
End Class

Public Class CompletePaymentResponseRoot
    Public Property CompletePaymentResponse As New CompletePaymentResponse
End Class
