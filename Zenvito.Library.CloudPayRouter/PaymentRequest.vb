''' <summary>
''' Data model for starting a payment: a header, the amount and currency details, and a target
''' terminal, each created with the request.
''' </summary>
Public Class PaymentRequest
    Public Property Header As New MessageHeader
    Public Property Detail As New PaymentRequestDetails
    Public Property TargetTerminal As New TargetTerminal
End Class

Public Class PaymentRequestDetails
    Public Property ReferenceData As String = String.Empty
    Public Property TransactionAmount As Int32 = 0
    Public Property TransactionCurrency As String = String.Empty
    ''' <summary>
    ''' This is the only detail with a non-empty default, so it is sent as "P" unless the caller
    ''' changes it.
    ''' </summary>
    Public Property TransactionMode As String = "P"
    Public Property TransactionType As String = String.Empty
End Class
