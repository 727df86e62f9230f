' Windows Forms test screen that runs a customer validation through GuardianClient and shows its
' progress and result. On load it fills a till record with fixed test merchant details. Each
' Validate click creates a new processor and starts a 200 ms timer whose ticks copy the
' processor's status message into the status box. It then calls Validate with the shared
' transaction and till records, shows the result and fills the results list, and stops the timer
' even if a step throws.
Imports Zenvito.Library.GuardianClient
Imports Zenvito.Library.Common

Public Class CustomerValidation
    Private _transactionProcessor As GuardianClient.CustomerValidation
    Private _transactionInfo As New TransactionInfo
    Private _tillInformation As TillInformation
    Private _statusMessageTimer As Timer

#Region "Status Message"
    Private Sub StartStatusMessageTimer()
        ' The placeholder shows at once, because the first tick only arrives after one 200 ms
        ' interval.
        txtStatusMessage.Text = "PROCESSING..."

        ' create the timer
        _statusMessageTimer = New Timer

        ' attach the status message handler
        AddHandler _statusMessageTimer.Tick, AddressOf HandleStatusMessageTimerEvent

        'Set the interval -- 200 milliseconds
        _statusMessageTimer.Interval = 200
        _statusMessageTimer.Enabled = True
    End Sub

    Private Sub EndStatusMessageTimer()
        txtStatusMessage.Text = ""

        ' The guard lets this run safely when no timer was started. Clearing the field makes the
        ' next start build a new timer.
        If Not (_statusMessageTimer Is Nothing) Then
            _statusMessageTimer.Stop()
        End If

        _statusMessageTimer = Nothing
    End Sub

    Private Sub HandleStatusMessageTimerEvent(ByVal sender As Object, ByVal e As EventArgs)


        Dim statusMessage As String = ""

        ' make sure we are in a valid state to be receiving these events
        ' like the validation processor is still active
        If Not (_transactionProcessor Is Nothing) Then
            ' get the current status message and show it
            statusMessage = _transactionProcessor.StatusMessage

            ' An empty processor message falls back to the placeholder, so the box never goes
            ' blank while the processor exists.
            If statusMessage.Length = 0 Then
                txtStatusMessage.Text = "PROCESSING ..."
            Else
                txtStatusMessage.Text = statusMessage
            End If

        End If
    End Sub

#End Region

#Region " Private Methods "

    'Load to populate merchant name and address fields
    Private Sub CustomerValidation_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        txtStatusMessage.Text = ""
        lstResults.Items.Clear()
        ' These fixed till values are set once per form load and reused on every Validate click.
        _tillInformation = New TillInformation
        _tillInformation.MerchantName = "TEST MERCHANT"
        _tillInformation.Address1 = "Addr1"
        _tillInformation.Address2 = "Addr2"
        _tillInformation.Address3 = "Addr3"
    End Sub

    Private Sub cmdValidate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdValidate.Click
        Dim validationResult As Boolean = False
        Dim promptForCvv As Boolean = False
        Dim customerPresent As Boolean = False
        ' A fresh processor is created on each click. The tick handler reads its StatusMessage.
        _transactionProcessor = New GuardianClient.CustomerValidation

        StartStatusMessageTimer()
        Try

        If (chkCvv.CheckState = CheckState.Checked) Then promptForCvv = True
        If (chkCustomerPresent.CheckState = CheckState.Checked) Then customerPresent = True
        ' The same TransactionInfo instance is passed on every click. The post code is trimmed,
        ' and each checkbox becomes True only when it is fully checked.
        validationResult = _transactionProcessor.Validate(_transactionInfo, _tillInformation, customerPresent, txtPostCode.Text.Trim, promptForCvv)

        MessageBox.Show(TextUtils.Concatenate("Customer Validated=", CStr(validationResult)))

        FillList(lstResults, _transactionInfo)

        Finally
            ' This runs on both success and exception, so the status box is cleared and the timer
            ' stops. Any exception still propagates.
            EndStatusMessageTimer()
        End Try
    End Sub

#End Region

End Class
