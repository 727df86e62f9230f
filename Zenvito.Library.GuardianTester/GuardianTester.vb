' Windows form for exercising the Guardian client hooks by hand. Buttons collect till details,
' amounts, fuel products and transaction references, call a payment, void, reprint, report, task
' or balance hook, and show the result. Till details come from ReadMerchantAddress, which fills
' blank configuration values with placeholder text, and payment results are written to lstResults
' through FillList. Around payment, void and reprint calls, a background thread runs
' CheckReceipts, polling the shared _receipt provider and marshalling each receipt into
' lstReceipts through AppendRow; the handler aborts that thread once the call returns. Option
' Compare Text makes every string comparison here, including the combo and button text checks,
' case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.Threading
Imports Zenvito.Library.Common
Imports Zenvito.Library.CommonForms
Imports Zenvito.Library.GuardianClient
Imports Zenvito.Library.GuardianConfiguration

Partial Public Class GuardianTester
    Inherits System.Windows.Forms.Form

    Private _reference As String = ""
    ''' <summary>
    ''' Zero means the number has not been loaded yet; GetReceiptNumber reads it from the ini file
    ''' on first use, and cmdPayByCard increments it after each completed transaction.
    ''' </summary>
    Private _receiptNumber As Integer = 0
    ''' <summary>
    ''' Works together with _fuelProductInfoCount. Every loop over products stops at the count
    ''' rather than the array length, and entries flagged Deleted are skipped everywhere.
    ''' </summary>
    Private _fuelProductInfo() As FuelProductInformation
    ''' <summary>
    ''' After CleanFuelproductInfo runs, this equals the number of array entries and none of them is
    ''' flagged Deleted.
    ''' </summary>
    Private _fuelProductInfoCount As Integer = 0
    ''' <summary>
    ''' The constructors replace this initial instance before loading settings into it.
    ''' </summary>
    Private _config As GuardianConfig = New GuardianConfig()
    ''' <summary>
    ''' Used both to load the configuration and to build the path of the configuration executable in
    ''' RunAddinConfiguration.
    ''' </summary>
    Private _configDrive As String = ""

    ''' <summary>
    ''' Runs CheckReceipts while a hook call is in progress; a new thread is created for each call
    ''' and aborted afterwards.
    ''' </summary>
    Private _receiptThread As Thread
    ''' <summary>
    ''' Shared between the UI thread and the CheckReceipts thread. It must be assigned before the
    ''' thread starts, because CheckReceipts reads it straight away.
    ''' </summary>
    Private _receipt As ReceiptProvider
    Private _receiptFound As Boolean
    Private _sigRequired As Boolean = False
    Private _receiptText As String = ""
    Private _receiptType As String = ""
    Private _outputXmlFileName As String = ""
    Private _logXml As Boolean = False
    Private _opiLogFile As String = ""
    Private _opiEndPoint As String = ""
    Private _opiXmlInputText As String = ""

    ''' <summary>
    ''' Loads the Guardian configuration from the given drive so that ReadMerchantAddress and the
    ''' installation-type checks have values to read.
    ''' </summary>
    Public Sub New(ByVal defaultDrive As String)
        MyBase.New()

        'This call is required by the designer.
        InitializeComponent()

        'Store the drive used to load this process
        _configDrive = defaultDrive

        'Load the guardian configuration class
        _config = New GuardianConfig()
        GuardianConfigConstants.LoadGuardianConfig(_config, _configDrive)

    End Sub

    ''' <summary>
    ''' Also keeps the XML logging and OPI settings for the IFSF and OPI tester dialogs. The output
    ''' file name is stored only when logXml is True; otherwise it stays empty.
    ''' </summary>
    Public Sub New(ByVal defaultDrive As String, ByVal logXml As Boolean, ByVal outputXmlFileName As String, ByVal opiLogFile As String,
        ByVal opiEndPoint As String, ByVal opiXmlInputText As String)
        MyBase.New()

        'This call is required by the designer.
        InitializeComponent()

        'Store the drive used to load this process
        _configDrive = defaultDrive
        _logXml = logXml
        If logXml Then _outputXmlFileName = outputXmlFileName
        _opiLogFile = opiLogFile
        _opiEndPoint = opiEndPoint
        _opiXmlInputText = opiXmlInputText

        'Load the guardian configuration class
        _config = New GuardianConfig()
        GuardianConfigConstants.LoadGuardianConfig(_config, _configDrive)
    End Sub

    ''' <summary>
    ''' Launches the separate configuration executable from the bin folder under the configuration
    ''' drive. TopMost is cleared first so this form does not stay above the launched window.
    ''' </summary>
    Private Sub RunAddinConfiguration()

        'Delegate the addin configuration to an executable
        Me.TopMost = False
        ProcessUtils.ShellProcess(TextUtils.Concatenate(FileSystem.ParsePath(_configDrive, FileSystem.OS.Windows), GuardianConfigConstants.SagePayFolder & "bin\", "Zenvito.WinApp.GuardianConfiguration.exe"), False)
    End Sub

    ''' <summary>
    ''' Rebuilds the product array without Deleted entries, copying six fields into new objects,
    ''' then replaces both the array and the count. For example, with three entries where index 1 is
    ''' deleted, the result holds the old entries 0 and 2 and the count becomes 2. If every entry is
    ''' deleted, the array is empty and the count is 0.
    ''' </summary>
    Private Sub CleanFuelproductInfo()

        Dim i As Integer
        Dim j As Integer
        Dim tmp() As FuelProductInformation

        tmp = New FuelProductInformation() {}

        j = 0
        For i = 0 To _fuelProductInfoCount - 1
            If Not _fuelProductInfo(i).Deleted Then

                ' ReDim Preserve grows the array by one slot for each kept entry, so j is both the
                ' next free index and the final count.
                ReDim Preserve tmp(j)
                tmp(j) = New FuelProductInformation()

                tmp(j).Amount = _fuelProductInfo(i).Amount
                tmp(j).Description = _fuelProductInfo(i).Description
                tmp(j).Litres = _fuelProductInfo(i).Litres
                tmp(j).ProductCode = _fuelProductInfo(i).ProductCode
                tmp(j).Quantity = _fuelProductInfo(i).Quantity
                tmp(j).VatRate = _fuelProductInfo(i).VatRate
                j = j + 1
            End If
        Next i
        _fuelProductInfoCount = j
        _fuelProductInfo = tmp
    End Sub

    ''' <summary>
    ''' Fills the till record passed ByRef. Each of the four fields uses the configured value when
    ''' it is not empty, or a fixed TEST placeholder when its length is zero, so every hook call
    ''' gets a non-empty merchant name and address.
    ''' </summary>
    Private Sub ReadMerchantAddress(ByRef till As TillInformation)

        If _config.CommonConfig.TillInformation.MerchantName.Length = 0 Then
            till.MerchantName = "TEST MERCH"
        Else
            till.MerchantName = _config.CommonConfig.TillInformation.MerchantName
        End If

        If _config.CommonConfig.TillInformation.Address1.Length = 0 Then
            till.Address1 = "TEST ADDR1"
        Else
            till.Address1 = _config.CommonConfig.TillInformation.Address1
        End If

        If _config.CommonConfig.TillInformation.Address2.Length = 0 Then
            till.Address2 = "TEST ADDR2"
        Else
            till.Address2 = _config.CommonConfig.TillInformation.Address2
        End If

        If _config.CommonConfig.TillInformation.Address3.Length = 0 Then
            till.Address3 = "TEST ADDR3"
        Else
            till.Address3 = _config.CommonConfig.TillInformation.Address3
        End If
    End Sub

    ''' <summary>
    ''' Returns the cached receipt number. Only on the first call is it read from the GENERAL
    ''' section of guardiantester.ini in the application folder. A value that converts to 0 becomes
    ''' 1. For example, a stored 0 gives 1, and after one completed payment cmdPayByCard raises it
    ''' to 2, which the next call returns without reading the file again.
    ''' </summary>
    Private Function GetReceiptNumber() As Integer

        Dim receiptNumber As Integer
        Dim objIniFile As IniFileReadWrite

        receiptNumber = 0
        If _receiptNumber = 0 Then
            objIniFile = New IniFileReadWrite()
            _receiptNumber = TextUtils.ConvertToInt(objIniFile.GetFieldValue(FileSystem.ParsePath(My.Application.Info.DirectoryPath, FileSystem.OS.Windows), "guardiantester.ini", "GENERAL", "ReceiptNumber", ""))
            If _receiptNumber = 0 Then
                _receiptNumber += 1
            End If
            receiptNumber = _receiptNumber
            objIniFile = Nothing
        Else
            receiptNumber = _receiptNumber
        End If
        Return receiptNumber
    End Function

    Private Sub UpdateRegistry()

    End Sub

    Private Sub cmdAddConfig_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAddConfig.Click

        RunAddinConfiguration()
    End Sub

    ''' <summary>
    ''' Passes the current products to the fuel product dialog. Only when the dialog is not
    ''' cancelled are the array and count taken back from it and the list redrawn.
    ''' </summary>
    Private Sub cmdAddProduct_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAddProduct.Click
        Dim frmFuel As frmFuelProduct

        frmFuel = New frmFuelProduct(_fuelProductInfo, _fuelProductInfoCount)
        frmFuel.ShowDialog()
        If Not frmFuel.FormCancelled Then
            _fuelProductInfo = frmFuel.FuelProductInfo
            _fuelProductInfoCount = frmFuel.FuelProductInfoCount
            FillFuelProducts()
        End If
        frmFuel = Nothing
    End Sub

    ''' <summary>
    ''' Redraws lstFuel with one line per non-deleted product, in array order. cmdRemoveProduct
    ''' relies on this order to use the list index as an array index.
    ''' </summary>
    Private Sub FillFuelProducts()

        Dim i As Integer
        Dim fullProduct As String = ""
        Dim volume As String = ""
        Dim oPadExtract As New PadExtract()


        lstFuel.Items.Clear()
        For i = 0 To _fuelProductInfoCount - 1
            If Not _fuelProductInfo(i).Deleted Then

                ' Litres are shown when they convert to a positive integer; otherwise the quantity
                ' is shown. For example, Litres "10" gives LTR=10, and Litres "" gives QTY=
                ' followed by the quantity.
                If TextUtils.ConvertToInt(_fuelProductInfo(i).Litres) > 0 Then
                    volume = TextUtils.Concatenate("LTR=", _fuelProductInfo(i).Litres)
                Else
                    volume = TextUtils.Concatenate("QTY=", _fuelProductInfo(i).Quantity)
                End If

                ' The line is built as PROD= plus the product code padded right to width 5, then
                ' AMT= plus the amount padded right to width 8, then the volume text.
                fullProduct = TextUtils.Concatenate("PROD=", oPadExtract.PadString(_fuelProductInfo(i).ProductCode, PadExtract.PaddingType.PadRight, 5), " ", "AMT=" & oPadExtract.PadString(_fuelProductInfo(i).Amount, PadExtract.PaddingType.PadRight, 8), " ", volume)

                lstFuel.Items.Add(fullProduct)

            End If

            ' Runs inside the loop, so the first row is selected again after each product is
            ' added.
            If lstFuel.Items.Count > 0 Then
                lstFuel.SelectedIndex = 0
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Totals the Amount of every non-deleted product into txtAmount. For example, amounts "500"
    ''' and "250" give 750. Nothing changes when the product list is empty.
    ''' </summary>
    Private Sub cmdCalc_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCalc.Click

        Dim i As Integer
        Dim amount As Integer = 0

        If lstFuel.Items.Count > 0 Then
            amount = 0
            For i = 0 To _fuelProductInfoCount - 1
                If Not _fuelProductInfo(i).Deleted Then
                    amount = amount + TextUtils.ConvertToInt(_fuelProductInfo(i).Amount)
                End If
            Next
            txtAmount.Text = amount
        End If
    End Sub

    Private Sub cmdConfirmAuth_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)

    End Sub

    Private Sub cmdConfirmCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)

    End Sub

    Private Sub cmdConfirmDecline_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Asks for a transaction reference. It then either looks up the stored transaction details or
    ''' asks the addin to reprint its receipts, capturing any receipts produced into lstReceipts.
    ''' </summary>
    Private Sub cmdDuplicate_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdDuplicate.Click

        Dim t As TillInformation
        Dim frmTransRef As TransRef
        Dim oReceiptHook As ReceiptHook
        Dim reprintResp As Boolean
        Dim frmTransDets As TransactionLookup
        Dim oTransactionInfo As TransactionInfo
        Dim oTransactionInfoHook As TransactionInfoHook

        t = New TillInformation()
        reprintResp = False
        oTransactionInfo = New TransactionInfo()

        frmTransRef = New TransRef()

        frmTransRef.ShowDialog()
        ' The dialog's properties are still read after Close, because the form object stays
        ' referenced until the end of the handler.
        frmTransRef.Close()
        If Not frmTransRef.FormCancelled Then

            If frmTransRef.TransactionLookup Then
                'Lookup the transaction information
                oTransactionInfoHook = New TransactionInfoHook()
                ' Process fills oTransactionInfo, which is then shown in the TransactionLookup
                ' dialog; the Boolean result is not shown in this branch.
                reprintResp = oTransactionInfoHook.Process(frmTransRef.TransactionReference, oTransactionInfo, frmTransRef.TransactionRRN, frmTransRef.CloudClientTransactionReference)

                frmTransDets = New TransactionLookup(oTransactionInfo)
                frmTransDets.ShowDialog()
                frmTransDets.Close()
            Else
                ReadMerchantAddress(t)
                _receipt = New ReceiptProvider()
                ' The polling thread starts before ReceiptHook.Process, so receipts the hook
                ' produces during the call reach lstReceipts.
                _receiptThread = New Thread(AddressOf CheckReceipts)
                _receiptThread.Start()

                'Now call the addin to give this information
                oReceiptHook = New ReceiptHook()
                reprintResp = oReceiptHook.Process(t, frmTransRef.TransactionReference, frmTransRef.TransactionRRN, frmTransRef.CloudClientTransactionReference)
                MessageBox.Show("Process() returned " & reprintResp.ToString, "GuardianTester", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Try
                    ' CheckReceipts loops forever, so aborting the thread is the only way it ends.
                    ' Any ThreadAbortException that reaches this point is ignored.
                    _receiptThread.Abort()
                Catch exThread As ThreadAbortException

                End Try
            End If
        End If

        frmTransRef = Nothing

    End Sub


    ''' <summary>
    ''' Lets the user pick a task in frmSelectTask and runs it through RunTaskHook, unless the
    ''' dialog was cancelled.
    ''' </summary>
    Private Sub cmdRunTask_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdRunTask.Click
        Dim frmSelect As frmSelectTask
        Dim rtHook As RunTaskHook

        frmSelect = New frmSelectTask()
        rtHook = New RunTaskHook()
        frmSelect.ShowDialog()
        frmSelect.Close()
        If Not frmSelect.FormCancelled Then
            rtHook.Run(frmSelect.Task)
        End If
        frmSelect = Nothing
    End Sub

    ''' <summary>
    ''' Voids a transaction chosen in the TransRef dialog, with receipt polling running for the
    ''' whole call, as in the reprint path of cmdDuplicate.
    ''' </summary>
    Private Sub cmdVoidTransaction_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdVoidTransaction.Click

        Dim ret As Boolean
        Dim t As TillInformation
        Dim frmTransRef As TransRef
        Dim oVoidTransactionHook As VoidTransactionHook

        t = New TillInformation()
        ret = False

        frmTransRef = New TransRef()

        frmTransRef.ShowDialog()
        frmTransRef.Close()
        If Not frmTransRef.FormCancelled Then

            ReadMerchantAddress(t)
            oVoidTransactionHook = New VoidTransactionHook()

            _receipt = New ReceiptProvider()
            _receiptThread = New Thread(AddressOf CheckReceipts)
            _receiptThread.Start()

            ' With related transactions ticked, only the RRN and the flag are passed. Otherwise
            ' the transaction reference, RRN and cloud client reference are passed.
            If frmTransRef.chkVoidRelatedTransactions.Checked Then
                ret = oVoidTransactionHook.Process(t, frmTransRef.TransactionRRN, frmTransRef.chkVoidRelatedTransactions.Checked)
            Else
                ret = oVoidTransactionHook.Process(t, frmTransRef.TransactionReference, frmTransRef.TransactionRRN, frmTransRef.CloudClientTransactionReference)

            End If
            MessageBox.Show("Process() returned " & ret.ToString, "GuardianTester", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Try
                _receiptThread.Abort()
            Catch exThread As ThreadAbortException

            End Try

        End If

        frmTransRef = Nothing
    End Sub

    ''' <summary>
    ''' Runs a card payment of the selected type. The button caption is the re-entry guard: it reads
    ''' "Processing" while a payment runs, a click with that caption does nothing, and the Finally
    ''' block puts back "Process" however the handler exits.
    ''' </summary>
    Private Sub cmdPayByCard_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdPayByCard.Click
        If cmdPayByCard.Text <> "Processing" Then
            Try

                Dim i As Integer
                Dim displayInfo As String
                Dim oTransactionHook As TransactionHook
                Dim oTransactionTokenHook As TokenTransactionHook
                Dim ret As Boolean
                Dim oTillInfo As TillInformation
                Dim oClientInfo As TransactionInfo
                Dim p As PadExtract
                Dim retString As String
                Dim tokenMode As TokenTransactionHook.TOKENTRANSACTIONHOOK_TRANSACTIONMODE
                Dim transType As TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE
                Dim transResp As Boolean = False


                cmdPayByCard.Text = "Processing"
                oTillInfo = New TillInformation()
                oClientInfo = New TransactionInfo()
                p = New PadExtract()
                displayInfo = ""
                ret = False
                i = 0

                lstResults.Items.Clear()

                ' ACCOUNT VERIFICATION is the only type allowed a zero amount, and SALE WITH CASH
                ' also needs a non-zero cashback. If either check fails, the warning is shown and
                ' no hook is called.
                If TextUtils.ConvertToInt(txtAmount.Text) = 0 And cboTransType.Text <> "ACCOUNT VERIFICATION" Then
                    MessageBox.Show("Amount not specified", "GuardianTester", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                ElseIf TextUtils.ConvertToInt(txtCashback.Text) = 0 And cboTransType.Text = "SALE WITH CASH" Then
                    MessageBox.Show("Cashback Amount not specified", "GuardianTester", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Else

                    'Now add till information
                    ReadMerchantAddress(oTillInfo)
                    oTillInfo.SiteNumber = ""
                    oTillInfo.TillNumber = "1"

                    ' Only a payment that gets past validation without an exception increments
                    ' _receiptNumber later, so a rejected or failed attempt reuses the same
                    ' number.
                    oTillInfo.ReceiptNumber = GetReceiptNumber()
                    ' The case texts must match the combo text, ignoring case because of Option
                    ' Compare Text. Two cases match texts that the Load handler does not add to
                    ' the combo. When no case matches, transType keeps the enum's default value.
                    Select Case cboTransType.Text
                        Case "SALE"
                            transType = TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.TRANSACTIONHOOK_PAYMENT
                        Case "SALE WITH CASH"
                            transType = TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.TRANSACTIONHOOK_PAYMENTWITHCASH
                        Case "REFUND"
                            transType = TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.TRANSACTIONHOOK_REFUND
                        Case "PRE-AUTHORISATION"
                            transType = TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.TRANSACTIONHOOK_FINALAUTH
                        Case "COMPLETION (FINAL-AUTHORISATION)"
                            transType = TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.TRANSACTIONHOOK_FINALAUTHCOMPLETION
                        Case "PRE-AUTHORISATION PARTIAL"
                            transType = TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.TRANSACTIONHOOK_PARTIALFINALAUTH
                        Case "COMPLETION (FINAL AUTHORISTION ADVISE)"
                            transType = TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.TRANSACTIONHOOK_FINALAUTHADVICE
                        Case "ACCOUNT VERIFICATION"
                            transType = TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.TRANSACTIONHOOK_ACCOUNTVERIFICATION
                    End Select
                    ' An empty token box selects the card-present TransactionHook path with
                    ' product lines and receipt polling. Any token text selects
                    ' TokenTransactionHook, which has no product lines and no polling thread.
                    If txtToken.Text = "" Then
                        oTransactionHook = New TransactionHook()
                        ' Product lines are reset and then re-added from the non-deleted entries,
                        ' so each payment sends only the products currently in lstFuel.
                        oTransactionHook.InitialiseProductInfo()
                        For i = 0 To _fuelProductInfoCount - 1
                            If Not _fuelProductInfo(i).Deleted Then
                                oTransactionHook.AddProductInfo(_fuelProductInfo(i).ProductCode, _fuelProductInfo(i).Amount, _fuelProductInfo(i).Litres, TextUtils.ConvertToInt(_fuelProductInfo(i).Quantity))
                            End If
                        Next
                        _receipt = New ReceiptProvider()
                        _receiptThread = New Thread(AddressOf CheckReceipts)
                        _receiptThread.Start()
                        Try

                        ' A cashback value can only be non-zero for SALE WITH CASH, because the
                        ' type combo clears it for every other type.
                        If TextUtils.ConvertToInt(txtGratuity.Text) > 0 Or TextUtils.ConvertToInt(txtCashback.Text) > 0 Then
                            ' Any gratuity or cashback selects the overload that takes the three
                            ' amounts. It has no mode, reference or RRN arguments, so those fields
                            ' are not sent in this case.
                            transResp = oTransactionHook.Process(transType, TextUtils.ConvertToInt(txtAmount.Text), TextUtils.ConvertToInt(txtGratuity.Text), TextUtils.ConvertToInt(txtCashback.Text), oTillInfo, oClientInfo)
                        Else
                            ' Only the exact mode "Customer Not Present", ignoring case, passes
                            ' False for the customer-present argument; every other mode passes
                            ' True. CInt raises an exception on text it cannot convert, and the
                            ' outer Catch shows its message.
                            If cboTransMode.Text = "Customer Not Present" Then
                                transResp = oTransactionHook.Process(transType, CInt(txtAmount.Text), False, txtRefText.Text, oTillInfo, oClientInfo, txtRRN.Text)
                            Else
                                transResp = oTransactionHook.Process(transType, CInt(txtAmount.Text), True, txtRefText.Text, oTillInfo, oClientInfo, txtRRN.Text)
                            End If
                        End If
                        Finally
                            ' The Finally block makes sure the polling thread is aborted even when
                            ' Process throws.
                            Try
                                _receiptThread.Abort()
                            Catch ex As ThreadAbortException

                            End Try
                        End Try
                    Else
                        'Use the token
                        oTransactionTokenHook = New TokenTransactionHook()

                        'Set the tokenMode
                        Select Case cboTransMode.Text
                            Case "Customer Not Present"
                                tokenMode = TokenTransactionHook.TOKENTRANSACTIONHOOK_TRANSACTIONMODE.TOKENTRANSACTIONHOOK_TRANSACTIONMODE_MOTO
                            ' This must keep the same spelling as the combo item added in
                            ' frmAddinTester_Load, or the customer-present mode is never chosen
                            ' here.
                            Case "Custmer Present"
                                tokenMode = TokenTransactionHook.TOKENTRANSACTIONHOOK_TRANSACTIONMODE.TOKENTRANSACTIONHOOK_TRANSACTIONMODE_CUSTOMERPRESENT
                            Case "Continuous Authority"
                                tokenMode = TokenTransactionHook.TOKENTRANSACTIONHOOK_TRANSACTIONMODE.TOKENTRANSACTIONHOOK_TRANSACTIONMODE_CONTINUOUSAUTHORITY
                            Case "E-commerce"
                                tokenMode = TokenTransactionHook.TOKENTRANSACTIONHOOK_TRANSACTIONMODE.TOKENTRANSACTIONHOOK_TRANSACTIONMODE_ECOMMERCE
                        End Select
                        transResp = oTransactionTokenHook.Process(transType, tokenMode, TextUtils.ConvertToInt(txtAmount.Text), txtToken.Text, txtExpiryDate.Text, txtRefText.Text, oTillInfo, oClientInfo)

                    End If


                    If transResp Then
                        retString = "TRUE"
                    Else
                        retString = "FALSE"
                    End If
                    ' The label is padded right to width 23, the same width FillList uses, so the
                    ' "=" signs line up in lstResults.
                    lstResults.Items.Add(p.PadString("Addin Return Value", PadExtract.PaddingType.PadRight, 23) & "=" & retString)
                    FillList(lstResults, oClientInfo)
                    _receiptNumber += 1
                End If

            Catch ex As Exception
                MessageBox.Show(ex.Message, "GuardianTester", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                If cmdPayByCard.Text = "Processing" Then cmdPayByCard.Text = "Process"
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Signature that lets AppendRow call itself on the UI thread through Control.Invoke.
    ''' </summary>
    Private Delegate Sub AppendRowDelegate(ByVal lV As ListView, ByVal type As String, ByVal text As String, ByVal sigRequired As Boolean)
    ''' <summary>
    ''' Adds one receipt row to the list view. When called from the polling thread, it re-invokes
    ''' itself on the control's thread and waits for that call to finish, so the row is added before
    ''' the next receipt is read.
    ''' </summary>
    Private Sub AppendRow(ByVal lV As ListView, ByVal type As String, ByVal text As String, ByVal sigRequired As Boolean)
        If lV.InvokeRequired Then
            lV.Invoke(New AppendRowDelegate(AddressOf AppendRow), New Object() {lV, type, text, sigRequired})
        Else
            ' The row takes the receipt type as its main text with image index 0, then the receipt
            ' text and the signature flag as sub-items, in the order of the three columns from
            ' CreateColumnHeaders.
            Dim lvi As ListViewItem = lV.Items.Add(type, 0)
            lvi.SubItems.Add(text)
            lvi.SubItems.Add(sigRequired.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Body of the polling thread. Every 250 ms it appends all receipts currently held by _receipt
    ''' to lstReceipts and then calls InitialiseReceipts on the provider. It never exits by itself
    ''' and ends only when a handler aborts the thread.
    ''' </summary>
    Private Sub CheckReceipts()
        While True
            If _receipt.GetReceiptCount() > 0 Then
                For i As Integer = 0 To _receipt.GetReceiptCount() - 1
                    ' The signature flag goes through ToString and back through CBool, so it
                    ' reaches AppendRow as a Boolean whatever type IsSignatureRequired returns,
                    ' provided its text converts.
                    AppendRow(lstReceipts, _receipt.GetReceiptType(i).ToString(), _receipt.GetReceiptText(i), CBool(_receipt.IsSignatureRequired(i).ToString()))
                Next i
                _receipt.InitialiseReceipts()
            End If
            Thread.Sleep(250)
        End While
    End Sub

    ''' <summary>
    ''' Switches lstReceipts to Details view, which is needed for the columns to show. It then adds
    ''' the three columns AppendRow fills: type, text and signature flag, at widths 206, 350 and
    ''' 104.
    ''' </summary>
    Private Sub CreateColumnHeaders()

        'Set the listview view property
        lstReceipts.View = View.Details

        'Now set the headers
        lstReceipts.Columns.Add(New ListviewColumnHeader("Receipt Type", 206, HorizontalAlignment.Left, True, ListviewColumnHeader.FieldType.TEXT))
        lstReceipts.Columns.Add(New ListviewColumnHeader("Receipt Text", 350, HorizontalAlignment.Left, True, ListviewColumnHeader.FieldType.TEXT))
        lstReceipts.Columns.Add(New ListviewColumnHeader("Signature Required", 104, HorizontalAlignment.Left, True, ListviewColumnHeader.FieldType.TEXT))

    End Sub

    ''' <summary>
    ''' Shared, so other forms can call it. Appends one "label=value" line per TransactionInfo
    ''' field, with each label padded right to width 23. Enum fields are turned into words, and the
    ''' function always returns 0.
    ''' </summary>
    Public Shared Function FillList(ByRef lstResults As ListBox, _
                                     ByRef transInfo As TransactionInfo) As Integer
        Dim p As PadExtract
        Dim cardClass As String = ""

        p = New PadExtract()

        'Fill the listResults with some information

        With transInfo
            ' A response code outside the five listed values is shown as UNKNOWN rather than being
            ' skipped.
            Select Case transInfo.ResponseCode
                Case TransactionInfo.TRANSINFO_RESPONSECODE.RESPONSECODE_NONE
                    lstResults.Items.Add(p.PadString("ResponseCode", PadExtract.PaddingType.PadRight, 23) & "=NONE")
                Case TransactionInfo.TRANSINFO_RESPONSECODE.RESPONSECODE_CANCELLED
                    lstResults.Items.Add(p.PadString("ResponseCode", PadExtract.PaddingType.PadRight, 23) & "=CANCELLED")
                Case TransactionInfo.TRANSINFO_RESPONSECODE.RESPONSECODE_DECLINED
                    lstResults.Items.Add(p.PadString("ResponseCode", PadExtract.PaddingType.PadRight, 23) & "=DECLINED")
                Case TransactionInfo.TRANSINFO_RESPONSECODE.RESPONSECODE_ACCEPTED
                    lstResults.Items.Add(p.PadString("ResponseCode", PadExtract.PaddingType.PadRight, 23) & "=AUTHORISED")
                Case TransactionInfo.TRANSINFO_RESPONSECODE.RESPONSECODE_REFERRED
                    lstResults.Items.Add(p.PadString("ResponseCode", PadExtract.PaddingType.PadRight, 23) & "=REFERRED")
                Case Else
                    lstResults.Items.Add(p.PadString("ResponseCode", PadExtract.PaddingType.PadRight, 23) & "=UNKNOWN")
            End Select
            lstResults.Items.Add(p.PadString("CashAmount", PadExtract.PaddingType.PadRight, 23) & "=" & transInfo.CashbackAmount)
            lstResults.Items.Add(p.PadString("TransactionAmount", PadExtract.PaddingType.PadRight, 23) & "=" & transInfo.TransactionAmount)
            lstResults.Items.Add(p.PadString("GratuityAmount", PadExtract.PaddingType.PadRight, 23) & "=" & transInfo.GratuityAmount)
            lstResults.Items.Add(p.PadString("DonationAmount", PadExtract.PaddingType.PadRight, 23) & "=" & transInfo.DonationAmount)
            Select Case transInfo.CustomerVerification
                Case TransactionInfo.TRANSINFO_CUSTOMERVERIFICATION.CUSTOMERVERIFICATION_NONE
                    lstResults.Items.Add(p.PadString("CustomerVerification", PadExtract.PaddingType.PadRight, 23) & "=NONE")
                Case TransactionInfo.TRANSINFO_CUSTOMERVERIFICATION.CUSTOMERVERIFICATION_PINUSED
                    lstResults.Items.Add(p.PadString("CustomerVerification", PadExtract.PaddingType.PadRight, 23) & "=PIN")
                Case TransactionInfo.TRANSINFO_CUSTOMERVERIFICATION.CUSTOMERVERIFICATION_PINANDSIGNATUREUSED
                    lstResults.Items.Add(p.PadString("CustomerVerification", PadExtract.PaddingType.PadRight, 23) & "=PIN AND SIGNATURE")
                Case TransactionInfo.TRANSINFO_CUSTOMERVERIFICATION.CUSTOMERVERIFICATION_SIGNATUREUSED
                    lstResults.Items.Add(p.PadString("CustomerVerification", PadExtract.PaddingType.PadRight, 23) & "=SIGNATURE")
                Case Else
                    lstResults.Items.Add(p.PadString("CustomerVerification", PadExtract.PaddingType.PadRight, 23) & "=UNKNOWN")
            End Select
            lstResults.Items.Add(p.PadString("TransactionRefNo", PadExtract.PaddingType.PadRight, 23) & "=" & transInfo.TransactionRefNo)
            lstResults.Items.Add(p.PadString("AuthorisationCode", PadExtract.PaddingType.PadRight, 23) & "=" & transInfo.AuthorisationCode)
            lstResults.Items.Add(p.PadString("CurrencyCode", PadExtract.PaddingType.PadRight, 23) & "=" & transInfo.CurrencyCode)
            lstResults.Items.Add(p.PadString("EmvApplicationId", PadExtract.PaddingType.PadRight, 23) & "=" & transInfo.EmvAppicationId)
            lstResults.Items.Add(p.PadString("EmvApplicationLabel", PadExtract.PaddingType.PadRight, 23) & "=" & transInfo.EmvAppicationLabel)
            lstResults.Items.Add(p.PadString("MerchantNo", PadExtract.PaddingType.PadRight, 23) & "=" & transInfo.MerchantNo)
            lstResults.Items.Add(p.PadString("TerminalId", PadExtract.PaddingType.PadRight, 23) & "=" & transInfo.TerminalId)
            lstResults.Items.Add(p.PadString("PanFirst6Digits", PadExtract.PaddingType.PadRight, 23) & "=" & transInfo.PanFirst6Digits)
            lstResults.Items.Add(p.PadString("PanLast4Digits", PadExtract.PaddingType.PadRight, 23) & "=" & transInfo.PanLast4Digits)
            lstResults.Items.Add(p.PadString("PanLength", PadExtract.PaddingType.PadRight, 23) & "=" & transInfo.PanLength)
            ' The entry method, CVV and AVS selects have no Case Else, so a value they do not list
            ' adds no line at all.
            Select Case transInfo.DataEntryMethod
                Case TransactionInfo.TRANSINFO_DATAENTRYMETHOD.DATAENTRYMETHOD_NONE
                    lstResults.Items.Add(p.PadString("DataEntryMethod", PadExtract.PaddingType.PadRight, 23) & "=NONE")
                Case TransactionInfo.TRANSINFO_DATAENTRYMETHOD.DATAENTRYMETHOD_KEYED
                    lstResults.Items.Add(p.PadString("DataEntryMethod", PadExtract.PaddingType.PadRight, 23) & "=KEYED")
                Case TransactionInfo.TRANSINFO_DATAENTRYMETHOD.DATAENTRYMETHOD_SWIPED
                    lstResults.Items.Add(p.PadString("DataEntryMethod", PadExtract.PaddingType.PadRight, 23) & "=SWIPED")
                Case TransactionInfo.TRANSINFO_DATAENTRYMETHOD.TRANSACTIONINFO_DATAENTRYMETHOD_CHIP
                    lstResults.Items.Add(p.PadString("DataEntryMethod", PadExtract.PaddingType.PadRight, 23) & "=CHIP")
                Case TransactionInfo.TRANSINFO_DATAENTRYMETHOD.TRANSACTIONINFO_DATAENTRYMETHOD_TAPPED
                    lstResults.Items.Add(p.PadString("DataEntryMethod", PadExtract.PaddingType.PadRight, 23) & "=TAPPED")
            End Select
            lstResults.Items.Add(p.PadString("CardScheme", PadExtract.PaddingType.PadRight, 23) & "=" & transInfo.SchemeName)
            ' Any card class other than standard is shown as FUEL. The cardClass variable is then
            ' reused to hold the TRUE or FALSE text of the next two Boolean fields.
            If transInfo.CardClass = TransactionInfo.TRANSINFO_CARDCLASS.TRANSINFO_CARDCLASS_STANDARD Then
                cardClass = "CREDIT / DEBIT"
            Else
                cardClass = "FUEL"
            End If
            lstResults.Items.Add(p.PadString("CardClass", PadExtract.PaddingType.PadRight, 23) & "=" & cardClass)
            If transInfo.FuelBunkerCard = True Then
                cardClass = "TRUE"
            Else
                cardClass = "FALSE"
            End If
            lstResults.Items.Add(p.PadString("FuelBunkerCard", PadExtract.PaddingType.PadRight, 23) & "=" & cardClass)
            If transInfo.PrintFuelBunkerTotal Then
                cardClass = "TRUE"
            Else
                cardClass = "FALSE"
            End If
            lstResults.Items.Add(p.PadString("FuelPrintBunkerTotal", PadExtract.PaddingType.PadRight, 23) & "=" & cardClass)
            lstResults.Items.Add(p.PadString("CustomerMileage", PadExtract.PaddingType.PadRight, 23) & "=" & transInfo.CustomerMileage)
            lstResults.Items.Add(p.PadString("CustomerRegistration", PadExtract.PaddingType.PadRight, 23) & "=" & transInfo.CustomerRegNo)
            lstResults.Items.Add(p.PadString("Token", PadExtract.PaddingType.PadRight, 23) & "=" & transInfo.Token)
            lstResults.Items.Add(p.PadString("DccCurrencyCode", PadExtract.PaddingType.PadRight, 23) & "=" & transInfo.DccCurrencyCode)
            lstResults.Items.Add(p.PadString("DccAmount", PadExtract.PaddingType.PadRight, 23) & "=" & transInfo.DccAmount)
            lstResults.Items.Add(p.PadString("ExchangeRate", PadExtract.PaddingType.PadRight, 23) & "=" & transInfo.ExchangeRate)

            Select Case transInfo.CvvResult
                Case TransactionInfo.TRANSINFO_CVVRESULT.CVVRESULT_CVVMATCHED
                    lstResults.Items.Add(p.PadString("CvvResult", PadExtract.PaddingType.PadRight, 23) & "=Cvv matched")
                Case TransactionInfo.TRANSINFO_CVVRESULT.CVVRESULT_CVVNOTCHECKED
                    lstResults.Items.Add(p.PadString("CvvResult", PadExtract.PaddingType.PadRight, 23) & "=Cvv Not checked")
                Case TransactionInfo.TRANSINFO_CVVRESULT.CVVRESULT_CVVNOTMATCHED
                    lstResults.Items.Add(p.PadString("CvvResult", PadExtract.PaddingType.PadRight, 23) & "=Cvv no matched")
                Case TransactionInfo.TRANSINFO_CVVRESULT.CVVRESULT_NONE
                    lstResults.Items.Add(p.PadString("CvvResult", PadExtract.PaddingType.PadRight, 23) & "=No cvv result")
            End Select

            Select Case transInfo.AvsResuklt
                Case TransactionInfo.TRANSINFO_AVSRESULT.AVSRESULT_NOTCHECKED
                    lstResults.Items.Add(p.PadString("Avsesult", PadExtract.PaddingType.PadRight, 23) & "=Avs not checked")
                Case TransactionInfo.TRANSINFO_AVSRESULT.AVSRESULT_MATCHED
                    lstResults.Items.Add(p.PadString("Avsesult", PadExtract.PaddingType.PadRight, 23) & "=Avs matched")
                Case TransactionInfo.TRANSINFO_AVSRESULT.AVSRESULT_NOTMATCHED
                    lstResults.Items.Add(p.PadString("AvsResult", PadExtract.PaddingType.PadRight, 23) & "=Avs not matched")
                Case TransactionInfo.TRANSINFO_AVSRESULT.AVSRESULT_PARTIALlMATCH
                    lstResults.Items.Add(p.PadString("AvsResult", PadExtract.PaddingType.PadRight, 23) & "=Avs partial match")
                Case TransactionInfo.TRANSINFO_AVSRESULT.AVSRESULT_NONE
                    lstResults.Items.Add(p.PadString("AvsResult", PadExtract.PaddingType.PadRight, 23) & "=No avs result")
            End Select
            lstResults.Items.Add(p.PadString("CardHolderName", PadExtract.PaddingType.PadRight, 23) & "=" & transInfo.CardHolderName)
            lstResults.Items.Add(p.PadString("TrackingToken", PadExtract.PaddingType.PadRight, 23) & "=" & transInfo.TrackingToken)
            lstResults.Items.Add(p.PadString("TransRRN", PadExtract.PaddingType.PadRight, 23) & "=" & transInfo.TransRRN)
            lstResults.Items.Add(p.PadString("ExchangeRate", PadExtract.PaddingType.PadRight, 23) & "=" & transInfo.ExchangeRate)
            lstResults.Items.Add(p.PadString("DccGratuityAmount", PadExtract.PaddingType.PadRight, 23) & "=" & transInfo.DccGratuityAmount)

        End With
        Return 0
    End Function

    ''' <summary>
    ''' Marks the selected product as deleted, compacts the array and redraws the list. Using
    ''' SelectedIndex as an array index is valid because lstFuel has one row per array entry in the
    ''' same order, and no entry is left flagged Deleted after CleanFuelproductInfo.
    ''' </summary>
    Private Sub cmdRemoveProduct_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdRemoveProduct.Click

        If _fuelProductInfoCount > 0 Then
            If lstFuel.SelectedIndex >= 0 Then
                _fuelProductInfo(lstFuel.SelectedIndex).Deleted = True
                CleanFuelproductInfo()
                FillFuelProducts()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Requests an X report through ReportHook and shows the report text only when Process returns
    ''' True.
    ''' </summary>
    Private Sub cmdXReport_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdXReport.Click

        Dim repHook As ReportHook
        Dim t As TillInformation
        Dim printResp As Boolean

        'Check the installation type
        If _config.ServerConfig.InstallationType = "Fully Integrated" Then
            MessageBox.Show("X-Report printing is not allowed in semi-integrated mode", "GuardianTester", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        'Get the merchant address
        t = New TillInformation()
        ReadMerchantAddress(t)

        repHook = New ReportHook()

        printResp = repHook.Process(t, ReportHook.REPORTHOOK_REPORTTYPE.REPORTHOOK_XREPORT)
        MessageBox.Show("Process() returned " & printResp.ToString, "GuardianTester", MessageBoxButtons.OK, MessageBoxIcon.Information)
        If printResp = True Then
            MessageBox.Show(repHook.Report)
        End If
    End Sub

    ''' <summary>
    ''' Requests a Z report for the till details. Unlike the X report, it has no installation-type
    ''' check before the call.
    ''' </summary>
    Private Sub cmdZReport_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdZReport.Click

        Dim t As TillInformation
        Dim repHook As ReportHook
        Dim reprintResp As Boolean
        Dim runTaskhook As RunTaskHook

        reprintResp = False

        runTaskhook = New RunTaskHook()

        repHook = New ReportHook()
        t = New TillInformation()

        ReadMerchantAddress(t)

        'Now call the addin to give this information
        reprintResp = repHook.Process(t, ReportHook.REPORTHOOK_REPORTTYPE.REPORTHOOK_ZREPORT)
        MessageBox.Show("Process() returned " & reprintResp.ToString, "GuardianTester", MessageBoxButtons.OK, MessageBoxIcon.Information)
        If reprintResp = True Then
            MessageBox.Show(repHook.Report)
        End If
    End Sub

    ''' <summary>
    ''' Fills both combos and selects their first items. Setting cboTransType.SelectedIndex raises
    ''' SelectedIndexChanged, which locks the cashback box for SALE. The receipt columns are created
    ''' here, before any receipt row can be added.
    ''' </summary>
    Private Sub frmAddinTester_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        cboTransType.Items.Add("SALE")
        cboTransType.Items.Add("SALE WITH CASH")
        cboTransType.Items.Add("REFUND")
        cboTransType.Items.Add("PRE-AUTHORISATION")
        cboTransType.Items.Add("COMPLETION (FINAL-AUTHORISATION)")
        cboTransType.Items.Add("ACCOUNT VERIFICATION")
        cboTransType.SelectedIndex = 0

        cboTransMode.Items.Add("Custmer Present")
        cboTransMode.Items.Add("Customer Not Present")
        cboTransMode.Items.Add("Continuous Authority")
        cboTransMode.Items.Add("E-commerce")
        cboTransMode.SelectedIndex = 0

        'Add the headers
        CreateColumnHeaders()
    End Sub

    Private Sub cmdProcessNonGui_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdProcessNonGui.Click
        Dim selfService As frmSelfService

        selfService = New frmSelfService()
        selfService.ShowDialog()
        selfService.Close()
    End Sub

    Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click

        Me.Close()
    End Sub

    ''' <summary>
    ''' Copies every receipt held by _receipt into lstReceipts, turning LfCr pairs into a literal
    ''' marker so each receipt fits on one row. The timer is disabled while it copies and enabled
    ''' again afterwards.
    ''' </summary>
    Private Sub tmrReceipt_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tmrReceipt.Tick

        Dim i As Integer
        Dim lV As ListViewItem

        tmrReceipt.Enabled = False
        If _receipt.GetReceiptCount > 0 Then
            For i = 0 To _receipt.GetReceiptCount - 1
                lV = lstReceipts.Items.Add("", 0)
                lV.SubItems.Add(_receipt.GetReceiptType(i).ToString)
                lV.SubItems.Add(_receipt.GetReceiptText(i).Replace(AsciiCharacter.LfCr, "<AsciiCharacter.lfcr>"))
                lV.SubItems.Add(_receipt.IsSignatureRequired(i).ToString)
            Next i
        End If
        tmrReceipt.Enabled = True
    End Sub

    ''' <summary>
    ''' Filters typed characters through NumericBox. A result of 0 marks the key as handled, so it
    ''' is not entered. The cashback and gratuity boxes use the same filter.
    ''' </summary>
    Private Sub txtAmount_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtAmount.KeyPress

        Dim KeyAscii As Short = CShort(TextUtils.GetAsciiCode(CStr(eventArgs.KeyChar)))
        KeyAscii = TextBox.NumericBox(KeyAscii)
        eventArgs.KeyChar = Convert.ToChar(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If

    End Sub

    Private Sub txtCashback_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtCashback.KeyPress

        Dim KeyAscii As Short = CShort(TextUtils.GetAsciiCode(CStr(eventArgs.KeyChar)))
        KeyAscii = TextBox.NumericBox(KeyAscii)
        eventArgs.KeyChar = Convert.ToChar(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If

    End Sub

    Private Sub txtGratuity_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtGratuity.KeyPress

        Dim KeyAscii As Short = CShort(TextUtils.GetAsciiCode(CStr(eventArgs.KeyChar)))
        KeyAscii = TextBox.NumericBox(KeyAscii)
        eventArgs.KeyChar = Convert.ToChar(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Shared helper that switches a text box between enabled with a white background and disabled
    ''' with a gray one.
    ''' </summary>
    Public Shared Sub EnableDisableField(ByVal bEnable As Boolean, ByRef oObj As System.Windows.Forms.TextBox)
        If bEnable Then
            oObj.Enabled = True
            oObj.BackColor = System.Drawing.Color.White
        Else
            oObj.Enabled = False
            oObj.BackColor = System.Drawing.Color.Gray
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        Dim oTaxFree As TaxFree
        oTaxFree = New TaxFree()
        oTaxFree.ShowDialog()

    End Sub

    Private Sub cmdCustomerValidation_Click(sender As Object, e As EventArgs) Handles cmdCustomerValidation.Click
        Dim oCustValidation As CustomerValidation
        oCustValidation = New CustomerValidation()
        oCustValidation.ShowDialog()
    End Sub

    Private Sub cmdBarcodeTester_Click(sender As Object, e As EventArgs) Handles cmdBarcodeTester.Click
        Dim oBarcode As BarcodeTester
        oBarcode = New BarcodeTester()
        oBarcode.ShowDialog()


    End Sub

    ''' <summary>
    ''' Runs a fuel card balance enquiry for the till details, behind the same installation-type
    ''' check as the X report. On success it shows the hook's ResponseCode and CardBalance.
    ''' </summary>
    Private Sub cmdBalanceEnquiry_Click(sender As Object, e As EventArgs) Handles cmdBalanceEnquiry.Click
        Dim balanceHook As FuelBalanceHook
        Dim TillInfo As TillInformation
        Dim balanceResponse As Boolean

        'Check the installation type
        If _config.ServerConfig.InstallationType = "Fully Integrated" Then
            MessageBox.Show("Fuel balance Enquiry is not allowed in semi-integrated mode", "GuardianTester", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        'Now call the addin to give this information
        TillInfo = New TillInformation()
        ReadMerchantAddress(TillInfo)
        balanceHook = New FuelBalanceHook()

        balanceResponse = balanceHook.Process(TillInfo)

        If Not balanceResponse Then
            MessageBox.Show("Balance Enquiry failed", "GuardianTester", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show("Response=" & balanceHook.ResponseCode.ToString() & ", balance=" & balanceHook.CardBalance, "GuardianTester", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub

    ''' <summary>
    ''' The XML logging settings from the constructor are passed to the IFSF tester only when
    ''' logging was requested; otherwise the dialog opens without them.
    ''' </summary>
    Private Sub cmdIFSFTester_Click(sender As Object, e As EventArgs) Handles cmdIFSFTester.Click
        Dim ifsfTesterForm As IFSFTester

        ifsfTesterForm = New IFSFTester()
        If Me._logXml Then ifsfTesterForm.InitialiseClassVariables(Me._logXml, Me._outputXmlFileName)
        ifsfTesterForm.ShowDialog()
    End Sub

    ''' <summary>
    ''' Passes the OPI log file, endpoint and input XML kept by the constructor; these are empty
    ''' strings when the single-argument constructor was used.
    ''' </summary>
    Private Sub BtnOpiTester_Click(sender As Object, e As EventArgs) Handles BtnOpiTester.Click
        Dim oOpiTesterForm As OPITester = New OPITester()
        oOpiTesterForm.InitialiseClassVariables(_opiLogFile, _opiEndPoint, _opiXmlInputText)
        oOpiTesterForm.ShowDialog()
    End Sub

    Private Sub cmdPreauthVoid_Click(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Cashback can be edited only for SALE WITH CASH. For any other type the box is cleared and
    ''' made read-only, which keeps cashback at zero for the payment branch choice in cmdPayByCard.
    ''' </summary>
    Private Sub cboTransType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboTransType.SelectedIndexChanged

        If cboTransType.Text = "SALE WITH CASH" Then
            txtCashback.ReadOnly = False
        Else
            txtCashback.Text = ""
            txtCashback.ReadOnly = True
        End If


    End Sub
End Class
