' Holds one payment's details as a plain data object. It defines enumerations for the operation,
' tender, transaction type and status, and single-value properties for the main tender. Parallel
' per-tender lists support split payments: callers fill them with the AddTo methods and read them
' back with the GetByIndex methods. Most string setters pass values through ConvertNothingToString
' before storing them, while the enum, Integer and Long properties store values as given. ToString
' writes the single-value fields as name=value lines and leaves out the per-tender lists, report
' filters and cloud data. ReceiptUtils is a separate helper that formats date strings by length
' and pads two amount strings to a common width before adding a currency code.
Imports Zenvito.Library.Common
Imports System.Text

Public Class PaymentInfo
#Region " Enumerations "
    Public Enum PaymentTransactionType
        TypeSale = 0
        TypeRefund = 1
        TypeNotSpecified = 2
        TypeFailed = 3
        TypeAuthOnly = 4
        ' 029's names, by the letter it sends or reads
        PAYMENT_TT_AUTHORISED = TypeSale
        AUTHANDCAPTURE = TypeSale
        PAYMENT_TT_FAILED = TypeFailed
        AUTHONLYFOLLOWEDBYCAPTURE = TypeAuthOnly
    End Enum

    Public Enum PaymentOperationType
        OperationAddPayment = 0
        OperationUpdatePayment = 1
        OperationDeletePayment = 2
        OperationSplitPayment = 3
        ' 029's names, by the letter it sends
        PAYMENT_OP_ADD = OperationAddPayment
        PAYMENT_OP_UPDATE = OperationUpdatePayment
        PAYMENT_OP_DELETE = OperationDeletePayment
        ''' <summary>
        ''' PAYMENT_OP_SALE equals OperationSplitPayment (3), which has no case in ToString, so such
        ''' a payment gets no PaymentOperation line.
        ''' </summary>
        PAYMENT_OP_SALE = OperationSplitPayment
    End Enum

    Public Enum PaymentTenderType
        TenderCash = 0
        TenderCard = 1
        TenderNotSpecified = 2
        TenderAccount = 3
        TenderBank = 4
        ' 029's names, by the letter it sends or reads
        AUTOMATIC = TenderAccount
        PAYMENT_TT_ACCOUNT = TenderAccount
        BACS = TenderBank
        PAYMENT_TT_BANK = TenderBank
        ''' <summary>
        ''' NOTTENDERED equals TenderNotSpecified, the starting value of _tenderType, so a new
        ''' object already reads as NOTTENDERED.
        ''' </summary>
        NOTTENDERED = TenderNotSpecified
    End Enum

    Public Enum PaymentStatusType
        StatusAuthorised = 0
        StatusDeclined = 1
        StatusUnprocessed = 2
        StatusUnconfirmed = 3
        StatusDeleted = 4
        StatusCancelled = 5
        StatusDuplicate = 6
        StatusCaptured = 7
        ' 029's names, by the letter it reads
        TX_SUCCESS = StatusAuthorised
        DUPLICATE_ORDER_NUMBER = StatusDuplicate
        NOT_NEEDED = StatusUnprocessed
        TX_UNKNOWN = StatusUnconfirmed
        TX_CANCELLED = StatusCancelled
        TX_CAPTURED = StatusCaptured
    End Enum

#End Region
    ''' <summary>
    ''' These start as "", so their getters and ToString give empty text rather than Nothing until a
    ''' value is set.
    ''' </summary>
    Private _TransactionDate As String = ""
    Private _TransactionTime As String = ""
    Private _paymentOperation As PaymentOperationType = PaymentOperationType.OperationAddPayment
    Private _tenderType As PaymentTenderType = PaymentTenderType.TenderNotSpecified
    Private _currencyCode As String = ""
    Private _amount As Integer = 0
    Private _operatorId As String = ""
    Private _departmentId As String = ""
    Private _deviceId As String = ""

    Private _paymentReference As Integer = 0
    Private _posReference As String = ""
    Private _receiptData As String = ""

    ''' <summary>
    ''' A new object starts as StatusUnprocessed with TypeSale, whichever operation is later chosen.
    ''' </summary>
    Private _paymentStatus As PaymentStatusType = PaymentStatusType.StatusUnprocessed
    Private _transactionType As PaymentTransactionType = PaymentTransactionType.TypeSale
    Private _authCode As String = ""
    Private _authMessage As String = ""
    Private _cardScheme As String = ""
    Private _token As String = ""
    ''' <summary>
    ''' Per-tender lists get one entry per AddTo call. Nothing ties their lengths together, so index
    ''' i refers to the same tender across lists only if callers add to every list for each tender,
    ''' in the same order.
    ''' </summary>
    Private _tenderTypeList As New List(Of PaymentTenderType)
    Private _amountList As New List(Of Integer)
    Private _authCodeList As New List(Of String)
    Private _authMessageList As New List(Of String)
    Private _cardSchemeList As New List(Of String)
    Private _tokenList As New List(Of String)
    Private _panIINList As New List(Of String)
    Private _panLastFourList As New List(Of String)
    Private _gratuityList As New List(Of Integer)

    ''' <summary>
    ''' These have no initializer and stay Nothing until set. None of them, nor the two fields
    ''' below, appear in ToString.
    ''' </summary>
    Private _ownerClientId As String
    Private _startTime As String
    Private _endTime As String
    Private _paymentStatusBitmap As Long
    Private _reportFieldsBitmap As Long
    Private _recordCount As Integer

    Private _cloudPaymentData As String
    Private _deletePaymentReference As String

    ''' <summary>
    ''' Appends one name=value line per field in a fixed order. Enum fields are turned into text by
    ''' Select Case on their value, so alias names print the same text as the member they equal.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim stringBuff As New StringBuilder("")
        ' Carriage return and line feed character
        Dim carriageReturn As Char = Convert.ToChar(13)
        Dim lineFeed As Char = Convert.ToChar(10)
        Dim crlf As String = Concatenate(lineFeed, carriageReturn)
        ' Build payment info data
        stringBuff.Append(Concatenate("TransactionDate=", _TransactionDate, crlf))
        stringBuff.Append(Concatenate("TransactionTime=", _TransactionTime, crlf))
        stringBuff.Append(Concatenate("CurrencyCode=", _currencyCode, crlf))
        stringBuff.Append(Concatenate("OperatorId=", _operatorId, crlf))
        stringBuff.Append(Concatenate("DepartmentId=", _departmentId, crlf))
        stringBuff.Append(Concatenate("DeviceId=", _deviceId, crlf))
        stringBuff.Append(Concatenate("PosReference=", _posReference, crlf))
        stringBuff.Append(Concatenate("ReceiptData=", _receiptData, crlf))
        stringBuff.Append(Concatenate("AuthCode=", _authCode, crlf))
        stringBuff.Append(Concatenate("AuthMessage=", _authMessage, crlf))
        stringBuff.Append(Concatenate("CardScheme=", _cardScheme, crlf))
        stringBuff.Append(Concatenate("Token=", _token, crlf))

        ' Payment data
        Select Case Me._paymentOperation
            ' There is no case for OperationSplitPayment, so no PaymentOperation line is written
            ' for it.
            Case PaymentOperationType.OperationAddPayment
                stringBuff.Append(Concatenate("PaymentOperation=Add payment", crlf))
            Case PaymentOperationType.OperationDeletePayment
                stringBuff.Append(Concatenate("PaymentOperation=Delete payment", crlf))
            Case PaymentOperationType.OperationUpdatePayment
                stringBuff.Append(Concatenate("PaymentOperation=Update payment", crlf))
        End Select

        ' Only cash and card get their own text. TenderAccount, TenderBank and TenderNotSpecified
        ' all print Not specified.
        Select Case _tenderType
            Case PaymentTenderType.TenderCash
                stringBuff.Append(Concatenate("TenderType=Cash", crlf))
            Case PaymentTenderType.TenderCard
                stringBuff.Append(Concatenate("TenderType=Card", crlf))
            Case Else
                stringBuff.Append(Concatenate("TenderType=Not specified", crlf))
        End Select
        ' Only the single Amount is written. Per-tender amounts from _amountList do not appear
        ' here.
        stringBuff.Append(Concatenate("Amount=", _amount, crlf))
        stringBuff.Append(Concatenate("PaymentReference=", _paymentReference, crlf))

        ' StatusDuplicate and StatusCaptured have no case, so a payment in either status gets no
        ' PaymentStatus line.
        Select Case _paymentStatus
            Case PaymentStatusType.StatusAuthorised
                stringBuff.Append(Concatenate("PaymentStatus=Authorised", crlf))
            Case PaymentStatusType.StatusDeclined
                stringBuff.Append(Concatenate("PaymentStatus=Declined", crlf))
            Case PaymentStatusType.StatusDeleted
                stringBuff.Append(Concatenate("PaymentStatus=Deleted", crlf))
            Case PaymentStatusType.StatusUnconfirmed
                stringBuff.Append(Concatenate("PaymentStatus=Unconfirmed", crlf))
            Case PaymentStatusType.StatusUnprocessed
                stringBuff.Append(Concatenate("PaymentStatus=Unprocessed", crlf))
            Case PaymentStatusType.StatusCancelled
                stringBuff.Append(Concatenate("PaymentStatus=Cancelled", crlf))
        End Select

        ' TypeFailed and TypeAuthOnly fall through to Else and print Not specified.
        Select Case _transactionType
            Case PaymentTransactionType.TypeSale
                stringBuff.Append(Concatenate("TrannsactionType=Sale", crlf))
            Case PaymentTransactionType.TypeRefund
                stringBuff.Append(Concatenate("TrannsactionType=Refund", crlf))
            Case Else
                stringBuff.Append(Concatenate("TrannsactionType=Not specified", crlf))
        End Select

        Return stringBuff.ToString
    End Function


#Region " Properties "

    ''' <summary>
    ''' Appends to the list whose count SplitCount reports.
    ''' </summary>
    Public Sub AddToTenderType(ByVal TenderType As PaymentTenderType)
        Me._tenderTypeList.Add(TenderType)
    End Sub

    ''' <summary>
    ''' Only the upper bound is tested. Past the end, the local keeps its default of 0, which is
    ''' TenderCash. For example, with two tenders added, index 2 returns TenderCash, not
    ''' TenderNotSpecified.
    ''' </summary>
    Public Function GetTenderTypeByIndex(ByVal index As Integer) As PaymentTenderType
        Dim tenderType As PaymentTenderType
        If index < _tenderTypeList.Count Then
            tenderType = _tenderTypeList.Item(index)
        End If
        Return tenderType
    End Function

    Public Sub AddToAmount(ByVal amount As Integer)
        Me._amountList.Add(amount)
    End Sub

    ''' <summary>
    ''' Past the end this returns 0, so a caller cannot tell a missing entry from a zero amount.
    ''' </summary>
    Public Function GetAmountByIndex(ByVal index As Integer) As Integer
        Dim amount As Integer
        If index < _amountList.Count Then
            amount = _amountList.Item(index)
        End If
        Return amount
    End Function

    Public Sub AddToAuthCode(ByVal authCode As String)
        Me._authCodeList.Add(authCode)
    End Sub

    ''' <summary>
    ''' Past the end this returns "", and the other string lists below behave the same way.
    ''' </summary>
    Public Function GetAuthCodeByIndex(ByVal index As Integer) As String
        Dim authCode As String = ""
        If index < _authCodeList.Count Then
            authCode = _authCodeList.Item(index)
        End If
        Return authCode
    End Function

    Public Sub AddToAuthMessage(ByVal authMessage As String)
        Me._authMessageList.Add(authMessage)
    End Sub

    Public Function GetAuthMessageByIndex(ByVal index As Integer) As String
        Dim authMessage As String = ""
        If index < _authMessageList.Count Then
            authMessage = _authMessageList.Item(index)
        End If
        Return authMessage
    End Function

    Public Sub AddToCardScheme(ByVal cardScheme As String)
        Me._cardSchemeList.Add(cardScheme)
    End Sub

    Public Function GetCardSchemeByIndex(ByVal index As Integer) As String
        Dim cardScheme As String = ""
        If index < _cardSchemeList.Count Then
            cardScheme = _cardSchemeList.Item(index)
        End If
        Return cardScheme
    End Function

    Public Sub AddToTokenList(ByVal token As String)
        Me._tokenList.Add(token)
    End Sub

    Public Function GetTokenByIndex(ByVal index As Integer) As String
        Dim token As String = ""
        If index < _tokenList.Count Then
            token = _tokenList.Item(index)
        End If
        Return token
    End Function

    Public Sub AddToPanIINList(ByVal panIIN As String)
        Me._panIINList.Add(panIIN)
    End Sub

    ''' <summary>
    ''' Reads the same way as the other per-tender lists, returning "" when index is at or beyond
    ''' the list's count.
    ''' </summary>
    Public Function GetPanIINByIndex(ByVal index As Integer) As String
        Dim panIin As String = ""
        If index < _panIINList.Count Then
            panIin = _panIINList.Item(index)
        End If
        Return panIin
    End Function

    Public Sub AddToPanLastFourList(ByVal panLastFour As String)
        Me._panLastFourList.Add(panLastFour)
    End Sub

    Public Function GetPanLastFourByIndex(ByVal index As Integer) As String
        Dim panLastFour As String = ""
        If index < _panLastFourList.Count Then
            panLastFour = _panLastFourList.Item(index)
        End If
        Return panLastFour
    End Function

    Public Sub AddToGratuityList(ByVal gratuity As Integer)
        Me._gratuityList.Add(gratuity)
    End Sub

    ''' <summary>
    ''' Past the end this returns 0, the same value as a recorded zero gratuity.
    ''' </summary>
    Public Function GetGratuityByIndex(ByVal index As Integer) As Integer
        Dim gratuity As Integer
        If index < _gratuityList.Count Then
            gratuity = _gratuityList.Item(index)
        End If
        Return gratuity
    End Function

    Public Property TransactionDate() As String
        Get
            Return _TransactionDate
        End Get

        Set(value As String)
            ' The value goes through ConvertNothingToString before it is stored, and the other
            ' string setters in this region do the same except CloudPaymentData and
            ' DeletePaymentReference.
            _TransactionDate = ConvertNothingToString(value)
        End Set
    End Property

    Public Property TransactionTime() As String
        Get
            Return _TransactionTime
        End Get

        Set(value As String)
            _TransactionTime = ConvertNothingToString(value)
        End Set
    End Property

    Public Property PaymentOperation() As PaymentOperationType
        Get
            Return _paymentOperation
        End Get

        Set(value As PaymentOperationType)
            _paymentOperation = value
        End Set
    End Property

    Public Property TenderType() As PaymentTenderType
        Get
            Return _tenderType
        End Get

        Set(value As PaymentTenderType)
            _tenderType = value
        End Set
    End Property

    ''' <summary>
    ''' This is the only public accessor for _currencyCode, under the name as written.
    ''' </summary>
    Public Property CurrenyCode() As String
        Get
            Return _currencyCode
        End Get

        Set(value As String)
            _currencyCode = ConvertNothingToString(value)
        End Set
    End Property

    Public Property Amount() As Integer
        Get
            Return _amount
        End Get

        Set(value As Integer)
            _amount = value
        End Set
    End Property

    Public Property OperatorId() As String
        Get
            Return _operatorId
        End Get

        Set(value As String)
            _operatorId = ConvertNothingToString(value)
        End Set
    End Property

    Public Property DepartmentId() As String
        Get
            Return _departmentId
        End Get

        Set(value As String)
            _departmentId = ConvertNothingToString(value)
        End Set
    End Property

    Public Property DeviceId() As String
        Get
            Return _deviceId
        End Get

        Set(value As String)
            _deviceId = ConvertNothingToString(value)
        End Set
    End Property

    Public Property PaymentReference() As Integer
        Get
            ' Visual Basic names are case-insensitive, so _PaymentReference is the same field as
            ' _paymentReference declared above.
            Return _PaymentReference
        End Get

        Set(value As Integer)
            _PaymentReference = value
        End Set
    End Property

    Public Property PosReference() As String
        Get
            Return _posReference
        End Get

        Set(value As String)
            _posReference = ConvertNothingToString(value)
        End Set
    End Property

    Public Property ReceiptData() As String
        Get
            Return _receiptData
        End Get

        Set(value As String)
            _receiptData = ConvertNothingToString(value)
        End Set
    End Property

    Public Property PaymentStatus() As PaymentStatusType
        Get
            Return _paymentStatus
        End Get

        Set(value As PaymentStatusType)
            _paymentStatus = value
        End Set
    End Property

    Public Property TransactionType() As PaymentTransactionType
        Get
            Return _transactionType
        End Get

        Set(value As PaymentTransactionType)
            _transactionType = value
        End Set
    End Property

    Public Property AuthCode() As String
        Get
            Return _authCode
        End Get

        Set(value As String)
            _authCode = ConvertNothingToString(value)
        End Set
    End Property

    Public Property AuthMessage() As String
        Get
            Return _authMessage
        End Get

        Set(value As String)
            _authMessage = ConvertNothingToString(value)
        End Set
    End Property

    Public Property CardScheme() As String
        Get
            Return _cardScheme
        End Get

        Set(value As String)
            _cardScheme = ConvertNothingToString(value)
        End Set
    End Property

    Public Property Token() As String
        Get
            Return _token
        End Get

        Set(value As String)
            _token = ConvertNothingToString(value)
        End Set
    End Property

    ' This - read only - property can be used to get the total number
    ' of tenders
    Public ReadOnly Property SplitCount() As Integer
        Get
            ' Counts tender-type entries only. The amount, auth and other per-tender lists are not
            ' checked, so they may hold a different number of entries.
            If _tenderTypeList IsNot Nothing Then
                Return _tenderTypeList.Count
            Else
                Return 0
            End If
        End Get
    End Property

    Public Property StartTime() As String
        Get
            Return _startTime
        End Get

        Set(value As String)
            _startTime = ConvertNothingToString(value)
        End Set
    End Property

    Public Property EndTime() As String
        Get
            Return _endTime
        End Get

        Set(value As String)
            _endTime = ConvertNothingToString(value)
        End Set
    End Property

    Public Property PaymentStatusBitmap() As Long
        Get
            ' The value is stored and returned as given. This class neither reads nor sets
            ' individual bits.
            Return _paymentStatusBitmap
        End Get

        Set(value As Long)
            _paymentStatusBitmap = value
        End Set
    End Property

    Public Property ReportFieldsBitmap() As Long
        Get
            Return _reportFieldsBitmap
        End Get

        Set(value As Long)
            _reportFieldsBitmap = value
        End Set
    End Property

    Public Property RecordCount() As Integer
        Get
            Return _recordCount
        End Get

        Set(value As Integer)
            _recordCount = value
        End Set
    End Property

    ' This property is used for passing back payment data in ZenvitoCloud
    ' mode. It contains a string representation of the payment and is
    ' analagous to the receipt data passed back in non-cloud mode
    Public Property CloudPaymentData() As String
        Get
            Return _cloudPaymentData
        End Get

        Set(value As String)
            ' The value is stored as given without ConvertNothingToString, so assigning Nothing
            ' leaves the field Nothing.
            _cloudPaymentData = value
        End Set
    End Property

    ' This property is used for when the PMS system wants to delete a payment
    Public Property DeletePaymentReference() As String
        Get
            Return _deletePaymentReference
        End Get

        Set(value As String)
            ' Stored as given like CloudPaymentData, and held as a String even though
            ' PaymentReference is an Integer.
            _deletePaymentReference = value
        End Set
    End Property

    Public Property OwnerClientId() As String
        Get
            Return _ownerClientId
        End Get

        Set(value As String)
            ' Uses ConvertNothingToString like most string setters. Until it is first set, the
            ' field is Nothing.
            _ownerClientId = ConvertNothingToString(value)
        End Set
    End Property

#End Region

End Class

' Class to provide utility functions for the Taxfree Receipt Creator
Friend Class ReceiptUtils

    ' Method to format a date value
    Public Shared Function FormatDate(ByVal dateValue As String) As String
        Dim formattedDate As String = ""

        ' Nothing is logged as a warning and the method returns "".
        If dateValue Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.WARNING_ERROR, "Null value(s) passed", 0, New ErrorInfo, -1)
        Else
            ' Progressively format the date
            Select Case dateValue.Length
                ' Splits by length. For example, "1225" becomes "12/25" and "010224" becomes
                ' "01/02/24".
                Case 4
                    formattedDate = Concatenate(dateValue.Substring(0, 2), "/", dateValue.Substring(2, 2))
                Case 6
                    formattedDate = Concatenate(dateValue.Substring(0, 2), "/", dateValue.Substring(2, 2), "/", dateValue.Substring(4, 2))
                Case Else
                    ' Any other length is returned unchanged, including "" and an eight-character
                    ' value such as "12345678".
                    formattedDate = dateValue
            End Select
        End If
        Return formattedDate
    End Function

    ''' <summary>
    ''' Both amount strings are ByRef and are rewritten in place. Neither is checked for Nothing
    ''' before .Length is read.
    ''' </summary>
    Public Shared Sub PadAmounts(currencyCode As String, ByRef amount As String, ByRef cashAmount As String)
        Dim padExtract As New PadExtract
        Dim length As Integer

        ' The shorter string is padded with PaddingType.PadZero to the longer one's length. For
        ' example, amount "1250" and cashAmount "50" lead to cashAmount being padded to length 4.
        ' When the lengths are equal, cashAmount is the one passed to PadString.
        If amount.Length >= cashAmount.Length Then
            length = amount.Length
            cashAmount = padExtract.PadString(cashAmount, PadExtract.PaddingType.PadZero, length)
        Else
            length = cashAmount.Length
            amount = padExtract.PadString(amount, PadExtract.PaddingType.PadZero, length)
        End If
        ' The currency code is added after padding, so it does not count toward the common width.
        amount = Concatenate(currencyCode, amount)
        cashAmount = Concatenate(currencyCode, cashAmount)
    End Sub

End Class
