''' <summary>
''' Data model for the reply to a payment inquiry. The root holds a response whose header, detail,
''' Dcc figures and receipt data are all created with it. The detail reports the result code and the
''' original transaction's amounts, modes and references.
''' </summary>
Public Class PaymentInquiryResponse
    Public Property Header As New MessageHeader
    Public Property Detail As New PaymentInquiryResponseDetails
    Public Property DccAcceptance As New DccAcceptance
    Public Property ReceiptData As New ReceiptData
End Class

Public Class PaymentInquiryResponseDetails
    Public Property ResponseCode As String = String.Empty
    Public Property ResponseMessage As String = String.Empty
    Public Property TransactionType As String = String.Empty
    Public Property TransactionCurrency As String = String.Empty
    ''' <summary>
    ''' Amounts here are Double, while PaymentRequestDetails sends its amount as Int32, so a caller
    ''' comparing the two must convert.
    ''' </summary>
    Public Property TransactionAmount As Double = 0
    Public Property CashbackAmount As Double = 0
    Public Property GratuityAmount As Double = 0
    Public Property CharityDonationAmount As Double = 0
    Public Property TransactionMode As String = String.Empty
    Public Property DataEntryMode As String = String.Empty
    Public Property CustomerVerification As String = String.Empty
    Public Property TransactionRRN As String = String.Empty
    Public Property AuthCode As String = String.Empty
    Public Property MerchantNumber As String = String.Empty
    Public Property TerminalId As String = String.Empty
    Public Property ReferenceData As String = String.Empty
    Public Property Cv2Response As String = String.Empty
    Public Property AvsResponse As String = String.Empty
    Public Property Cv2AvsMessage As String = String.Empty
    Public Property DccStatus As String = String.Empty
End Class

Public Class PaymentInquiryResponseRoot
    ''' <summary>
    ''' Unlike the other root types, this property has no initializer, so it stays Nothing until it
    ''' is set or filled in from a reply; check it before use.
    ''' </summary>
    Public Property PaymentInquiryResponse As PaymentInquiryResponse
End Class
