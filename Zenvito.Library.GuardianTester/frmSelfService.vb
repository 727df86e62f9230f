' Drives a card payment through the transaction hook from a test form, one transaction at a time.
' Process starts the transaction and runs a card enquiry. With the check box clear, authorisation
' follows at once; with it ticked, it waits for the Authorise button. The authorisation result
' decides the next buttons: Accept/Cancel, Voice Authorise/Decline for a referral, or an immediate
' finish on decline. Every finishing path reads the receipts, ends the transaction, resets the
' buttons and stops the timer that polls the processor's status text into the status box.
Imports Zenvito.Library.GuardianClient
Imports Zenvito.Library.Common

Public Class frmSelfService

    ''' <summary>
    ''' Created anew on each valid Process click, replacing any earlier instance, and shared by
    ''' every later handler until the next Process click.
    ''' </summary>
    Private _transactionProcessor As NonGuiTransactionHook
    ''' <summary>
    ''' Built once at form load and passed to StartTransaction for every transaction.
    ''' </summary>
    Private _tillInformation As TillInformation
    ''' <summary>
    ''' Filled by authorisation and confirmation; its receipt and the list contents are read from it
    ''' after each confirm call.
    ''' </summary>
    Private _transactionInfo As TransactionInfo
    ''' <summary>
    ''' Set only while a transaction is in progress; Nothing otherwise, which EndStatusMessageTimer
    ''' relies on.
    ''' </summary>
    Private _statusMessageTimer As Timer

    ''' <summary>
    ''' Full reset used at load and after any failure. It leaves cmdProcess untouched, so callers
    ''' that need it re-enabled must set it themselves.
    ''' </summary>
    Private Sub InitialiseFields()
        txtAmount.Text = ""
        txtAuthCode.Text = ""
        txtStatusMessage.Text = ""
        txtmerchantReceipt.Text = ""
        txtCustomerReceipt.Text = ""
        lstResults.Items.Clear()
        chkPassportTech.CheckState = CheckState.Unchecked
        cmdVoiceAuthorise.Enabled = False
        cmdVoiceDecline.Enabled = False
        cmdAbortTransaction.Enabled = False
        cmdAccept.Enabled = False
        cmdCancel.Enabled = False
        cmdAuthorise.Enabled = False
        cmdClose.Enabled = True
        EnableDisableField(False, txtAuthCode)
    End Sub

    ''' <summary>
    ''' Clears only the results of the previous run so a new Process click starts with empty
    ''' receipts and list while the amount is kept.
    ''' </summary>
    Private Sub InitialiseOutputFields()
        lstResults.Items.Clear()
        txtmerchantReceipt.Text = ""
        txtCustomerReceipt.Text = ""
    End Sub

    ''' <summary>
    ''' Resets buttons after a transaction finishes normally. Unlike InitialiseFields it keeps the
    ''' entered amount and does not touch cmdAuthorise or the auth code box.
    ''' </summary>
    Private Sub InitialiseButtons()
        cmdVoiceAuthorise.Enabled = False
        cmdVoiceDecline.Enabled = False
        cmdAccept.Enabled = False
        cmdCancel.Enabled = False
        cmdAbortTransaction.Enabled = False
        cmdClose.Enabled = True
        cmdProcess.Enabled = True
    End Sub

    Private Sub StartStatusMessageTimer()
        txtStatusMessage.Text = "PROCESSING..."
        ' A new timer is created for each transaction; EndStatusMessageTimer stops it and drops
        ' the reference.
        _statusMessageTimer = New Timer
        AddHandler _statusMessageTimer.Tick, AddressOf HandleStatusMessageTimerEvent
        ' Polls the processor's status text every 200 ms; Tick runs on the form's thread, so the
        ' handler can write to the text box directly.
        _statusMessageTimer.Interval = 200
        _statusMessageTimer.Enabled = True
    End Sub

    Private Sub EndStatusMessageTimer()
        txtStatusMessage.Text = ""
        If _statusMessageTimer IsNot Nothing Then
            _statusMessageTimer.Stop()
        End If

        _statusMessageTimer = Nothing
    End Sub


    ''' <summary>
    ''' Copies the processor's current status message into the status box, falling back to a
    ''' processing text when the message is empty.
    ''' </summary>
    Private Sub HandleStatusMessageTimerEvent(ByVal sender As Object, ByVal e As EventArgs)
        If _transactionProcessor IsNot Nothing Then
            Dim message As String = ""
            message = _transactionProcessor.StatusMessage

            If message.Length = 0 Then
                txtStatusMessage.Text = "PROCESSING ..."
            Else
                txtStatusMessage.Text = message
            End If
        End If
    End Sub


    Private Sub frmSelfService_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitialiseFields()

        _tillInformation = New TillInformation
        _tillInformation.MerchantName = "TEST MERCHANT"
        _tillInformation.Address1 = "Addr1"
        _tillInformation.Address2 = "Addr2"
        _tillInformation.Address3 = "Addr3"
    End Sub

    ''' <summary>
    ''' Returns 1 when the hook reports invalid or error, else 0. A decline also returns 0 because
    ''' this function has already shown receipts and ended the transaction itself, so callers must
    ''' not run their error cleanup a second time.
    ''' </summary>
    Private Function AuthoriseTransaction() As Integer
        Dim functionReturnValue As Integer = 1
        Dim bError As Boolean = False
        ' Starts as error so an unexpected return value is never mistaken for success.
        Dim lReturnCodeAuth As NonGuiTransactionHook.NONGUITRANSACTION_RETURNCODE = NonGuiTransactionHook.NONGUITRANSACTION_RETURNCODE.NONGUITRANSACTION_error
        ' Disabled first so the same transaction cannot be authorised twice from the button.
        cmdAuthorise.Enabled = False
        ' The ticked mode sends a sale with the entered amount, e.g. "150" becomes 150 via
        ' ConvertToInt. The clear mode uses the other overload with 0 and the current time in UTC,
        ' since the amount was already given to CardEnquiry.
        If chkPassportTech.CheckState = CheckState.Checked Then
            lReturnCodeAuth = _transactionProcessor.AuthoriseTransaction(TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.TRANSACTIONHOOK_sale, TextUtils.ConvertToInt(txtAmount.Text), 0, "", _transactionInfo)

        Else
            lReturnCodeAuth = _transactionProcessor.AuthoriseTransaction(0, DateTimeUtils.DateToUtc(DateTime.Now), _transactionInfo)
        End If


        Select Case lReturnCodeAuth
            Case NonGuiTransactionHook.NONGUITRANSACTION_RETURNCODE.NONGUITRANSACTION_invalid
                MessageBox.Show("Invalid auth response", "GuardianTester", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                bError = True
            Case NonGuiTransactionHook.NONGUITRANSACTION_RETURNCODE.NONGUITRANSACTION_error
                MessageBox.Show(_transactionProcessor.ErrorMessage, "GuardianTester", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                bError = True
            Case NonGuiTransactionHook.NONGUITRANSACTION_RETURNCODE.NONGUITRANSACTION_ok
                ' The response code is read only when the call itself succeeded. Any code other
                ' than authorise or referred is handled as a decline.
                Select Case _transactionInfo.ResponseCode
                    Case TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_authorise
                        MessageBox.Show("Transaction was authorised. Accept or reject transaction", "GuardianTester", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        cmdAccept.Enabled = True
                        cmdCancel.Enabled = True
                    Case TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_ReferredAuthorise
                        MessageBox.Show("Transaction was referred. Enter auth code to accept transaction or decline transaction.", "GuardianTester", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        ' A referral needs a manual auth code, so the code box and the two voice
                        ' buttons become the only way to finish.
                        EnableDisableField(True, txtAuthCode)
                        cmdVoiceAuthorise.Enabled = True
                        cmdVoiceDecline.Enabled = True
                    Case Else
                        MessageBox.Show("Transaction was declined", "GuardianTester", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        txtmerchantReceipt.Text = _transactionProcessor.MerchantReceipt
                        txtCustomerReceipt.Text = _transactionInfo.CustomerReceipt
                        FillList(lstResults, _transactionInfo)
                        ' Ends the transaction here, since no confirm step follows a decline.
                        _transactionProcessor.EndTransaction()
                        InitialiseButtons()
                        EndStatusMessageTimer()
                End Select
        End Select

        If bError = False Then
            functionReturnValue = 0
        End If

        ' Assigning to the function name sets its return value.
        AuthoriseTransaction = functionReturnValue
    End Function

    ''' <summary>
    ''' Starts a transaction for the entered amount and runs the card enquiry. Every failure jumps
    ''' to SkipToStoreAndExit with bError set, where the transaction is ended and the form reset.
    ''' </summary>
    Private Sub cmdProcess_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdProcess.Click
        Dim bError As Boolean = False
        Dim lReturnCode As NonGuiTransactionHook.NONGUITRANSACTION_RETURNCODE = NonGuiTransactionHook.NONGUITRANSACTION_RETURNCODE.NONGUITRANSACTION_error
        Dim ti As TransactionInfo = Nothing

        InitialiseOutputFields()
        ' A blank or non-numeric amount skips everything and only shows a message. bError stays
        ' False, so the cleanup at the label does nothing.
        If (txtAmount.Text.Trim.Length > 0) AndAlso (TextUtils.IsNumeric(txtAmount.Text, False)) Then
            _transactionProcessor = New NonGuiTransactionHook("c:\")
            _transactionInfo = New TransactionInfo
            StartStatusMessageTimer()
            ' Abort is enabled only once a transaction exists to abort.
            cmdAbortTransaction.Enabled = True
            cmdAuthorise.Enabled = False
            If (_transactionProcessor.StartTransaction(_tillInformation) = False) Then
                bError = True
                GoTo SkipToStoreAndExit
            End If

            If chkPassportTech.CheckState = CheckState.Checked Then
                ' A separate info object receives the enquiry result so its Token can be shown.
                ' _transactionInfo is kept for the later authorisation.
                ti = New TransactionInfo()
                ' A card check carries amount 0; the real amount is sent later by
                ' AuthoriseTransaction.
                lReturnCode = _transactionProcessor.CardEnquiry(TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.TRANSACTIONHOOK_CardCheck, 0, GuardianClient.NonGuiTransactionHook.NONGUITRANSACTION_DATAENTRY.NONGUITRANSACTION_chip, ti)
            Else
                lReturnCode = _transactionProcessor.CardEnquiry(TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.TRANSACTIONHOOK_sale, TextUtils.ConvertToInt(txtAmount.Text), GuardianClient.NonGuiTransactionHook.NONGUITRANSACTION_DATAENTRY.NONGUITRANSACTION_chip)
            End If
            Select Case lReturnCode
                Case NonGuiTransactionHook.NONGUITRANSACTION_RETURNCODE.NONGUITRANSACTION_error
                    MessageBox.Show(_transactionProcessor.ErrorMessage, "GuardianTester", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    bError = True
                    GoTo SkipToStoreAndExit
                ' Invalid is treated like ok here, so an invalid enquiry still proceeds to
                ' authorisation.
                Case NonGuiTransactionHook.NONGUITRANSACTION_RETURNCODE.NONGUITRANSACTION_invalid, NonGuiTransactionHook.NONGUITRANSACTION_RETURNCODE.NONGUITRANSACTION_ok
                    If chkPassportTech.CheckState = CheckState.Unchecked Then
                        ' Clear mode authorises straight away; a return of 1 means the hook
                        ' reported invalid or error.
                        If AuthoriseTransaction() = 1 Then
                            bError = True
                            GoTo SkipToStoreAndExit
                        End If
                    Else
                        ' Ticked mode stops here. Process is disabled and Authorise enabled, so
                        ' the user must click Authorise to continue the same transaction.
                        cmdProcess.Enabled = False
                        cmdAuthorise.Enabled = True
                        MessageBox.Show("Card Enquiry stage has been completed successfully. Token=" + ti.Token, "GuardianTester", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
            End Select
        Else
            MessageBox.Show("Amount is Not numeric", "GuardianTester", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If

' Reached both by GoTo and by falling through; only the bError path ends the transaction and
' resets the form.
SkipToStoreAndExit:
        If bError Then
            EndStatusMessageTimer()
            _transactionProcessor.EndTransaction()
            InitialiseFields()
        End If
    End Sub

    ''' <summary>
    ''' Confirms an authorised transaction as accepted. Unlike the other handlers, it stops the
    ''' status timer even when the processor or info object is missing.
    ''' </summary>
    Private Sub cmdAccept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAccept.Click
        If _transactionProcessor Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Transaction Processor object is nothing", 0, New ErrorInfo, -1)
        ElseIf _transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Transaction Info object is nothing", 0, New ErrorInfo, -1)
        Else
            _transactionProcessor.ConfirmTransaction(NonGuiTransactionHook.NONGUITRANSACTION_CONFIRMTYPE.NONGUITRANSACTION_accept, _transactionProcessor.TransactionReference, "", _transactionInfo)
            txtmerchantReceipt.Text = _transactionProcessor.MerchantReceipt
            txtCustomerReceipt.Text = _transactionInfo.CustomerReceipt
            FillList(lstResults, _transactionInfo)
            _transactionProcessor.EndTransaction()
            InitialiseButtons()
        End If
        EndStatusMessageTimer()
    End Sub

    ''' <summary>
    ''' Reverses an authorised transaction instead of accepting it, then finishes the same way as
    ''' Accept.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        If _transactionProcessor Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Transaction Processor object is nothing", 0, New ErrorInfo, -1)
            Return
        End If

        If _transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Transaction Info object is nothing", 0, New ErrorInfo, -1)
            Return
        End If


        _transactionProcessor.ConfirmTransaction(NonGuiTransactionHook.NONGUITRANSACTION_CONFIRMTYPE.NONGUITRANSACTION_reverse, _transactionProcessor.TransactionReference, "", _transactionInfo)
        txtmerchantReceipt.Text = _transactionProcessor.MerchantReceipt
        txtCustomerReceipt.Text = _transactionInfo.CustomerReceipt
        FillList(lstResults, _transactionInfo)
        _transactionProcessor.EndTransaction()
        InitialiseButtons()
        EndStatusMessageTimer()
    End Sub

    ''' <summary>
    ''' Completes a referred transaction with the auth code typed by the user.
    ''' </summary>
    Private Sub cmdVoiceAuthorise_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdVoiceAuthorise.Click
        If _transactionProcessor Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Transaction Processor object is nothing", 0, New ErrorInfo, -1)
            Return
        End If

        If _transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Transaction Info object is nothing", 0, New ErrorInfo, -1)
            Return
        End If

        ' The code must be 2 to 8 characters long: "AB" passes, while "A" or a 9-character code
        ' shows the message. The transaction then stays open for another try.
        If (((txtAuthCode.Text.Length < 2)) Or ((txtAuthCode.Text.Length > 8))) Then
            MessageBox.Show("Auth code value must be between 2 and 8chars in length", "GuardianTester", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        _transactionProcessor.ConfirmTransaction(NonGuiTransactionHook.NONGUITRANSACTION_CONFIRMTYPE.NONGUITRANSACTION_accept, _transactionProcessor.TransactionReference, txtAuthCode.Text, _transactionInfo)
        txtmerchantReceipt.Text = _transactionProcessor.MerchantReceipt
        txtCustomerReceipt.Text = _transactionInfo.CustomerReceipt
        FillList(lstResults, _transactionInfo)
        _transactionProcessor.EndTransaction()
        EnableDisableField(False, txtAuthCode)
        InitialiseButtons()
        EndStatusMessageTimer()
    End Sub

    ''' <summary>
    ''' Rejects a referred transaction, so no auth code is sent.
    ''' </summary>
    Private Sub cmdVoiceDecline_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdVoiceDecline.Click
        If _transactionProcessor Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Transaction Processor object is nothing", 0, New ErrorInfo, -1)
            Return
        End If

        If _transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Transaction Info object is nothing", 0, New ErrorInfo, -1)
            Return
        End If

        _transactionProcessor.ConfirmTransaction(NonGuiTransactionHook.NONGUITRANSACTION_CONFIRMTYPE.NONGUITRANSACTION_reject, _transactionProcessor.TransactionReference, "", _transactionInfo)
        txtmerchantReceipt.Text = _transactionProcessor.MerchantReceipt
        txtCustomerReceipt.Text = _transactionInfo.CustomerReceipt
        FillList(lstResults, _transactionInfo)
        _transactionProcessor.EndTransaction()
        EnableDisableField(False, txtAuthCode)
        InitialiseButtons()
        EnableDisableField(False, txtAuthCode)
        EndStatusMessageTimer()
    End Sub


    ''' <summary>
    ''' Only asks the processor to abort. Any UI reset depends on the in-progress call returning an
    ''' error into the paths above.
    ''' </summary>
    Private Sub cmdAbortTransaction_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAbortTransaction.Click
        If _transactionProcessor IsNot Nothing Then
            _transactionProcessor.AbortTransaction()
        End If
    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' No action; the check box state is read when Process and Authorise run, not when it changes.
    ''' </summary>
    Private Sub chkPassportTech_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkPassportTech.CheckedChanged

    End Sub

    ''' <summary>
    ''' Second step of the ticked mode. On a hook error, it ends the transaction, resets the form
    ''' and re-enables Process, which InitialiseFields leaves alone.
    ''' </summary>
    Private Sub cmdAuthorise_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAuthorise.Click
        If AuthoriseTransaction() = 1 Then
            EndStatusMessageTimer()
            _transactionProcessor.EndTransaction()
            InitialiseFields()
            cmdProcess.Enabled = True
        End If

    End Sub
End Class
