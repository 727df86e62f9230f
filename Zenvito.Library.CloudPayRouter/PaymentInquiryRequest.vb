' Data model for asking about an earlier payment, nested under a root property named after the
' message. It carries the original client reference, the RRN and a duplicate-receipt flag.
Imports Zenvito.Library.PayRouter
Imports Newtonsoft.Json

Public Class PaymentInquiryRequest
    Public Property Detail As New PaymentInquiryRequestDetail
    Public Property Header As New PaymentMessageHeader
End Class

Public Class PaymentInquiryRequestDetail
    ''' <summary>
    ''' NullValueHandling.Ignore drops a field only when it is Nothing, so the empty-string defaults
    ''' are still written, and the Boolean is always written.
    ''' </summary>
    <JsonProperty("OriginalClientReference", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property OriginalClientReference As String = String.Empty
    <JsonProperty("TransactionRRN", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property TransactionRRN As String = String.Empty
    <JsonProperty("DuplicateReceipt", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property DuplicateReceipt As Boolean = False
End Class

Public Class PaymentInquiryRequestRoot
    Public Property PaymentInquiryRequest As New PaymentInquiryRequest
End Class
