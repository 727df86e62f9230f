''' <summary>
''' A Windows form that displays one transaction's details read-only: the constructor stores the
''' supplied TransactionInfo, and the Load handler copies each of its values into a label, turning
''' enum codes into readable text. The object must be passed in before the form is shown, because
''' Load reads the stored field and nothing else fills it.
''' </summary>
Public Class TransactionLookup
    ''' <summary>
    ''' Set once in the constructor and only read afterwards; Load dereferences it without a Nothing
    ''' check, so a form built with Nothing fails when it loads.
    ''' </summary>
    Private _transactionInfo As Library.GuardianClient.TransactionInfo

    ''' <summary>
    ''' InitializeComponent must run first so the labels exist before Load writes to them; storing
    ''' the info here is what makes it available to Load.
    ''' </summary>
    Public Sub New(ByVal transactionInfo As Library.GuardianClient.TransactionInfo)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        _transactionInfo = transactionInfo
    End Sub

    ''' <summary>
    ''' Each label is filled in one pass. Plain values are assigned as they are and converted to
    ''' text by the label's Text property, while enum values go through Select Case blocks.
    ''' </summary>
    Private Sub TransactionLookup_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' With no Case Else here, any other card class leaves the label showing its designer text.
        Select Case _transactionInfo.CardClass
            Case Library.GuardianClient.TransactionInfo.TRANSINFO_CARDCLASS.CreditDebitCard
                Me.lblCardClass.Text = "Credit/Debit Card"
            Case Library.GuardianClient.TransactionInfo.TRANSINFO_CARDCLASS.FuelCard
                Me.lblCardClass.Text = "Fuel Card"
        End Select
        ' Like the card class, an AVS value not listed here leaves lblAvsResult unchanged.
        Select Case _transactionInfo.AvsResuklt
            Case Library.GuardianClient.TransactionInfo.TRANSINFO_AVSRESULT.NoResult
                Me.lblAvsResult.Text = "No Result"
            Case Library.GuardianClient.TransactionInfo.TRANSINFO_AVSRESULT.NotMatched
                Me.lblAvsResult.Text = "Not Matched"
            Case Library.GuardianClient.TransactionInfo.TRANSINFO_AVSRESULT.Matched
                Me.lblAvsResult.Text = "Matched"
            Case Library.GuardianClient.TransactionInfo.TRANSINFO_AVSRESULT.NotChecked
                Me.lblAvsResult.Text = "Not Checked"
            Case Library.GuardianClient.TransactionInfo.TRANSINFO_AVSRESULT.PartialMatch
                Me.lblAvsResult.Text = "Partial Match"
        End Select
        Me.lblCashback.Text = _transactionInfo.CashbackAmount
        Me.lblCurrencyCode.Text = _transactionInfo.CurrencyCode
        ' Unlike the AVS and CVV blocks, this one has a Case Else, so every unlisted value shows
        ' "NO VERIFICATION" instead of designer text.
        Select Case _transactionInfo.CustomerVerification
            Case Library.GuardianClient.TransactionInfo.TRANSINFO_CUSTOMERVERIFICATION.PinVerified
                Me.lblCustomerVerification.Text = "PIN VERIFIED"
            Case Library.GuardianClient.TransactionInfo.TRANSINFO_CUSTOMERVERIFICATION.Signature
                ' A signature verification is shown only when the transaction was not declined.
                ' For example, Signature with ResponseCode Declined gives an empty label, while
                ' Signature with Authorised shows "SIGNATURE".
                If _transactionInfo.ResponseCode <> Library.GuardianClient.TransactionInfo.TRANSINFO_RESPONSECODE.Declined Then
                    Me.lblCustomerVerification.Text = "SIGNATURE"
                Else
                    Me.lblCustomerVerification.Text = ""
                End If
            Case Library.GuardianClient.TransactionInfo.TRANSINFO_CUSTOMERVERIFICATION.PinAndSignature
                Me.lblCustomerVerification.Text = "PIN AND SIGNATURE"
            Case Library.GuardianClient.TransactionInfo.TRANSINFO_CUSTOMERVERIFICATION.CardholderDevice
                Me.lblCustomerVerification.Text = "CARDHOLDER DEVICE"
            Case Else
                Me.lblCustomerVerification.Text = "NO VERIFICATION"
        End Select
        ' An unlisted CVV value leaves the label unchanged because there is no Case Else.
        Select Case _transactionInfo.CvvResult
            Case Library.GuardianClient.TransactionInfo.TRANSINFO_CVVRESULT.NoResult
                Me.lblCVVResult.Text = "No result"
            Case Library.GuardianClient.TransactionInfo.TRANSINFO_CVVRESULT.Matched
                Me.lblCVVResult.Text = "Matched"
            Case Library.GuardianClient.TransactionInfo.TRANSINFO_CVVRESULT.NotMatched
                Me.lblCVVResult.Text = "Not Matched"
            Case Library.GuardianClient.TransactionInfo.TRANSINFO_CVVRESULT.NotChecked
                Me.lblCVVResult.Text = "Not Checked"
        End Select
        ' An unlisted entry method also leaves lblDataEntry with its designer text.
        Select Case _transactionInfo.DataEntryMethod
            Case Library.GuardianClient.TransactionInfo.TRANSINFO_DATAENTRYMETHOD.Chipped
                Me.lblDataEntry.Text = "Chipped"
            Case Library.GuardianClient.TransactionInfo.TRANSINFO_DATAENTRYMETHOD.Keyed
                Me.lblDataEntry.Text = "Keyed"
            Case Library.GuardianClient.TransactionInfo.TRANSINFO_DATAENTRYMETHOD.Swiped
                Me.lblDataEntry.Text = "Swiped"
            Case Library.GuardianClient.TransactionInfo.TRANSINFO_DATAENTRYMETHOD.Tapped
                Me.lblDataEntry.Text = "Tapped"
        End Select
        Me.lblDccCurrencyCode.Text = _transactionInfo.DccCurrencyCode
        Me.lblDccAmount.Text = _transactionInfo.DccAmount
        Me.lblDisallowedFuelProducts.Text = _transactionInfo.DisallowedFuelProducts
        Me.lblEmvApplicationId.Text = _transactionInfo.EmvAppicationId
        Me.lblEmvApplicationLabel.Text = _transactionInfo.EmvAppicationLabel
        Me.LblExchangeRate.Text = _transactionInfo.ExchangeRate
        Me.lblMerchantNo.Text = _transactionInfo.MerchantNo
        Me.lblPanFirst6.Text = _transactionInfo.PanFirst6Digits
        Me.lblPanLast4.Text = _transactionInfo.PanLast4Digits
        ' The Case Else makes any response code other than these four display "None", so this
        ' label is always overwritten.
        Select Case _transactionInfo.ResponseCode
            Case Library.GuardianClient.TransactionInfo.TRANSINFO_RESPONSECODE.Authorised
                Me.lblResponseCode.Text = "Authorised"
            Case Library.GuardianClient.TransactionInfo.TRANSINFO_RESPONSECODE.Cancelled
                Me.lblResponseCode.Text = "Cancelled"
            Case Library.GuardianClient.TransactionInfo.TRANSINFO_RESPONSECODE.Declined
                Me.lblResponseCode.Text = "Declined"
            Case Library.GuardianClient.TransactionInfo.TRANSINFO_RESPONSECODE.Referred
                Me.lblResponseCode.Text = "Referred"
            Case Else
                Me.lblResponseCode.Text = "None"
        End Select
        Me.lblSchemeName.Text = _transactionInfo.SchemeName
        Me.lblTerminalId.Text = _transactionInfo.TerminalId
        Me.lblToken.Text = _transactionInfo.Token
        Me.lblTransactionAmount.Text = _transactionInfo.TransactionAmount
        Me.lblTransactionReference.Text = _transactionInfo.TransactionRefNo
    End Sub

    ''' <summary>
    ''' Closes this dialog only; the TransactionInfo it was given is not changed here.
    ''' </summary>
    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub
End Class
