' Classes that hold payment response data, payment request data and terminal options, with no
' logic of their own. Each nested object property is created with New, so a freshly built root
' already has a complete object tree of non-Nothing parts that callers can fill in or read without
' null checks.
#Region " PAYMENT REQUEST RESPONSE "
''' <summary>
''' Wraps the response under one PaymentResponse property, which is created when the root is
''' constructed.
''' </summary>
Public Class PaymentRequestResponseRoot
    Public Property PaymentResponse As New PaymentRequestResponse
End Class

Public Class PaymentRequestResponse
    Public Property Header As New MessageHeader
    Public Property Detail As New PaymentResponseDetails
    Public Property DccAcceptance As New DccAcceptance
    Public Property ReceiptData As New ReceiptData
End Class

''' <summary>
''' Text fields start as empty strings and amounts start at 0.0, so a field that was never set reads
''' as empty or zero rather than Nothing.
''' </summary>
Public Class PaymentResponseDetails
    Public Property AuthCode As String = String.Empty
    Public Property AvsResponse As String = String.Empty
    Public Property CashbackAmount As Double = 0.0
    Public Property CharityDonationAmount As Double = 0.0
    Public Property CustomerVerification As String = String.Empty
    Public Property Cv2AvsMessage As String = String.Empty
    Public Property Cv2Response As String = String.Empty
    Public Property DataEntryMode As String = String.Empty
    Public Property DccStatus As String = String.Empty
    Public Property GratuityAmount As Double = 0.0
    Public Property MerchantNumber As String = String.Empty
    Public Property ReferenceData As String = String.Empty
    Public Property ResponseCode As String = String.Empty
    Public Property ResponseMessage As String = String.Empty
    Public Property TerminalId As String = String.Empty
    Public Property TransactionAmount As Double = 0.0
    Public Property TransactionCurrency As String = String.Empty
    Public Property TransactionMode As String = String.Empty
    Public Property TransactionRRN As String = String.Empty
    Public Property TransactionType As String = String.Empty
End Class

Public Class ReceiptData
    Public Property CustomerReceipt As String = String.Empty
    Public Property MerchantReceipt As String = String.Empty
End Class
#End Region

#Region " PAYMENT REQUEST - EXACTLY THE SAME AS SLAVE COMMAND "


''' <summary>
''' Holds a single PaymentRequest, which is created at construction.
''' </summary>
Public Class PaymentRequestRoot
    Public Property PaymentRequest As New PaymentRequest
End Class


#End Region

#Region " TARGET TERMINAL EXTENDED "
''' <summary>
''' Every Allow flag defaults to False, so a new terminal permits no cashback, charity donation, DCC
''' or gratuity unless each is enabled explicitly.
''' </summary>
Public Class TargetTerminal
    Public Property AllowCashback As Boolean = False
    Public Property AllowCharityDonation As Boolean = False
    Public Property AllowDcc As Boolean = False
    Public Property AllowGratuity As Boolean = False
    Public Property TerminalName As String = String.Empty
End Class
#End Region
