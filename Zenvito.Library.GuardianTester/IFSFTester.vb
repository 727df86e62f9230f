' Runs payment test transactions from a Windows form through a client library, passing each
' transaction, void or report hook the ProcessInstruction callback. The library calls back with
' instructions. ProcessRequest shows them to the operator as labels, a yes/no box, an input box or
' a receipt, and writes the answers into the shared _clientInstruction field. Fuel product lines
' live in an array with a separate count; they are edited through a dialog and compacted on
' removal. InitialiseClassVariables must run before Load, because Load creates the XML handler
' only when logging is on; each logged transaction then writes a timestamped XML file. Option
' Compare Text makes the string comparisons below, including the Select Case on the transaction
' type, case-insensitive.
Option Compare Text
Imports Zenvito.Library.Common
Imports Zenvito.Library.GuardianClient
Imports Zenvito.Library.GuardianClient.ClientInstruction
Imports Zenvito.Library.GuardianClient.GuardianClientUtils
Imports Zenvito.Library.GuardianAutomationTesting
Imports Zenvito.Library.GuardianAutomationTesting.HandleXML
Public Class IFSFTester

#Region "Member Objetcs"

    ''' <summary>
    ''' The instruction now being answered: ProcessInstruction stores it here, ProcessRequest reads
    ''' and updates it, and the updated value is handed back to the library through the ByRef
    ''' argument.
    ''' </summary>
    Private _clientInstruction As Zenvito.Library.GuardianClient.ClientInstruction
    ''' <summary>
    ''' Number of entries in _fuelProductInfo that the loops visit; with a count of zero they never
    ''' touch the array, which stays Nothing until the product dialog first returns one.
    ''' </summary>
    Private _fuelProductInfoCount As Integer = 0
    Private _fuelProductInfo As FuelProductInformation()
    Private _logXml As Boolean = False
    ''' <summary>
    ''' Created in Load only when _logXml is True; every use below sits behind the same _logXml
    ''' check.
    ''' </summary>
    Private _handleXml As HandleXML
    Private _outputXmlFileName As String = ""
    ''' <summary>
    ''' Per-transaction file name built from _outputXmlFileName in cmdProcess_Click and reused by
    ''' every callback logged during that transaction.
    ''' </summary>
    Private _outputXmlFile As String = ""
#End Region

#Region "Methods"

    ''' <summary>
    ''' Set values for private variables that will be used within this form.
    ''' </summary>
    ''' <param name="logXml"></param>
    ''' <param name="outputXmlFileName"></param>
    ''' <remarks></remarks>
    Public Sub InitialiseClassVariables(logXml As Boolean, outputXmlFileName As String)
        ' Load reads _logXml, so a later call only changes the flag and leaves _handleXml unset.
        _logXml = logXml
        _outputXmlFileName = outputXmlFileName
    End Sub


    ''' <summary>
    ''' Initialise form elements.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub IFSFTester_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If _logXml = True Then
            _handleXml = New HandleXML
        End If

        ' Clears the message labels and the amount, cashback and token boxes before the
        ' transaction types are offered, with SALE selected by default.
        InitialiseControls()
        Me.cboTransType.Items.Add("SALE")
        Me.cboTransType.Items.Add("REFUND")
        Me.cboTransType.Items.Add("PREAUTH")
        Me.cboTransType.Items.Add("COMPLETION")
        Me.cboTransType.SelectedIndex = 0
        ' Only the receipt pop-up is suppressed; ProcessRequest still saves each receipt to a
        ' file.
        chkDisableReceiptDisplay.Checked = True
    End Sub

    ''' <summary>
    ''' Close form when cancel button is clicked.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub txtAmount_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtAmount.TextChanged
    End Sub

    ''' <summary>
    ''' Handle key press for amount text box.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub txtAmount_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtAmount.KeyPress
        ' The key is turned into its character code and passed to NumericBox; a returned code of
        ' zero marks the key as rejected, and setting Handled stops it reaching the box.
        Dim Keyascii As Short = CShort(TextUtils.GetAsciiCode(CStr(e.KeyChar)))
        Keyascii = TextBox.NumericBox(Keyascii, 0, 0, 0)
        e.KeyChar = Convert.ToChar(Keyascii)
        If Keyascii = 0 Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Process transaction - initiate tokenised or non-tokenised transaction and check value of coaction code.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmdProcess_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdProcess.Click
        Dim tokenisedTransaction As TokenTransactionHook
        Dim nonTokenisedTransaction As TransactionHook
        Dim tillInfo As TillInformation = New TillInformation
        Dim transInfo As TransactionInfo = New TransactionInfo
        Dim transType As TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE
        Dim transMode As TokenTransactionHook.TOKENTRANSACTIONHOOK_TRANSACTIONMODE
        Dim cnp As Boolean = True
        Dim transactionDateTime As DateTime = Nothing

        ' Not x <> 0 is the same as x = 0, so processing stops whenever the amount text converts
        ' to zero.
        If Not TextUtils.ConvertToInt(Me.txtAmount.Text) <> 0 Then
            MessageBox.Show("Amount not specified", "IFSFTester", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        If _logXml = True Then
            transactionDateTime = DateTime.Now
            ' The timestamp goes in front of the extension, e.g. "tests.xml" becomes
            ' "tests_dd-MMM-yyyy_HH-mm-ss.xml" with the current time filled in; String.Replace
            ' matches only the exact lowercase ".xml".
            _outputXmlFile = _outputXmlFileName.Replace(".xml", transactionDateTime.ToString("_dd-MMM-yyyy_HH-mm-ss") & ".xml")

            'Create XML file and store TillInformation parameters
            _handleXml.CreateXmlFileWithTillInformation(_outputXmlFile, tillInfo)

            'Add timestamp for when test started 
            _handleXml.AddTestStartTimestamp(_outputXmlFile)
        End If


            ' If the combo text matches none of the four cases, transType keeps its default enum
            ' value.
            lstResults.Items.Clear()
            Select Case cboTransType.Text
                Case "SALE" : transType = TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.TRANSACTIONHOOK_TRANSACTIONTYPE_SALE
                Case "REFUND" : transType = TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.TRANSACTIONHOOK_TRANSACTIONTYPE_REFUND
                Case "PREAUTH" : transType = TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.TRANSACTIONHOOK_TRANSACTIONTYPE_PREAUTHORISATION
                Case "COMPLETION" : transType = TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.TRANSACTIONHOOK_TRANSACTIONTYPE_COMPLETION
            End Select
        ' A non-empty token selects the tokenised path, which ignores product lines, cashback, the
        ' card-not-present box and the RRN.
        If txtToken.Text <> "" Then
            If txtTestCaseId.Text <> "" Then
                ' With a test case id, that id and the config id go to the constructor, whose
                ' first argument is left empty.
                tokenisedTransaction = New TokenTransactionHook("", Me.txtTestCaseId.Text, txtGuardianConfigId.Text)
            Else
                tokenisedTransaction = New TokenTransactionHook
            End If

            transMode = TokenTransactionHook.TOKENTRANSACTIONHOOK_TRANSACTIONMODE.TOKENTRANSACTIONHOOK_TRANSACTIONMODE_USESUPPLIEDTOKEN

            tokenisedTransaction.Process(transType, transMode, CInt(txtAmount.Text), txtToken.Text, txtExpiryDate.Text, txtPosRef.Text, tillInfo, transInfo, AddressOf ProcessInstruction)

        Else
            Dim index As Integer

            If txtTestCaseId.Text <> "" Then
                nonTokenisedTransaction = New TransactionHook("", Me.txtTestCaseId.Text, txtGuardianConfigId.Text)
            Else
                nonTokenisedTransaction = New TransactionHook
            End If

            ' The hook's product list is reset before the lines are added, and entries flagged
            ' Deleted are skipped.
            nonTokenisedTransaction.InitialiseProductInfo()

            For index = 0 To _fuelProductInfoCount - 1
                If _fuelProductInfo(index).Deleted = False Then
                    nonTokenisedTransaction.AddProductInfo(_fuelProductInfo(index).ProductCode, _fuelProductInfo(index).Amount, _fuelProductInfo(index).Litres, TextUtils.ConvertToInt(_fuelProductInfo(index).Quantity))
                End If
            Next index

            ' The hook receives Not cnp, so it gets True when the card-not-present box is
            ' unchecked.
            cnp = False
            If chkCnp.Checked = True Then
                cnp = True
            End If

            nonTokenisedTransaction.Process(transType, CInt(Me.txtAmount.Text), TextUtils.ConvertToInt(txtCashBackAmount.Text), Not cnp, txtPosRef.Text, tillInfo, transInfo, AddressOf ProcessInstruction, txtRRN.Text)


        End If

        'Used for automation
        Dim testParameters As TransactionParameters
        ' transMode is assigned only on the tokenised path; on the other path its default value is
        ' what gets logged.
        If _logXml = True Then

            testParameters = New TransactionParameters
            _handleXml.AddFuelParameterNode(_outputXmlFile, _fuelProductInfo, _fuelProductInfoCount)

            testParameters.TransactionType = transType
            testParameters.TransactionMode = transMode
            testParameters.Token = txtToken.Text
            testParameters.Amount = TextUtils.ConvertToInt(txtAmount.Text)
            testParameters.ExpiryDate = txtExpiryDate.Text
            testParameters.Reference = txtTransReference.Text
            ' CustomerPresent is the inverse of the card-not-present box, matching the value sent
            ' to the non-tokenised hook.
            If chkCnp.CheckState = CheckState.Checked Then
                testParameters.CustomerPresent = False
            Else
                testParameters.CustomerPresent = True
            End If

            _handleXml.AddTransactionParameterNode(_outputXmlFile, testParameters)
        End If

        ' Runs only after every text box has been read for the request and the log, because it
        ' empties the amount and token boxes.
        InitialiseControls()
        FillList(lstResults, transInfo)

        If _logXml = True Then
            ' The finish marker with the response code is written before the full transaction
            ' details.
            _handleXml.AddTestFinished(_outputXmlFile, transInfo.ResponseCode.ToString)
            _handleXml.AddTransactionInfoNode(transInfo, _outputXmlFile)
        End If
    End Sub

    ''' <summary>
    ''' Delegate for Zenvito Guardian Library in form Process Instruction.
    ''' </summary>
    ''' <param name="instruction"></param>
    ''' <remarks></remarks>
    Private Sub ProcessInstruction(ByRef instruction As ClientInstruction)

        ' ProcessRequest takes no arguments and may re-run itself through Invoke, so the
        ' instruction goes through the field. Copying it back afterwards returns QuestionResponse
        ' and EnterdValue to the library.
        _clientInstruction = instruction
        ProcessRequest()
        instruction = _clientInstruction

    End Sub

    ''' <summary>
    ''' Reset control values in main form.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitialiseControls()
        lblMessage1.Text = ""
        lblMessage2.Text = ""
        lblMessage3.Text = ""
        lblMessage4.Text = ""
        txtAmount.Text = ""
        txtCashBackAmount.Text = ""
        txtToken.Text = ""
    End Sub

    ''' <summary>
    ''' Handle request from interpreter.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ProcessRequest()
        Dim messageBuffer As New Text.StringBuilder("")
        Dim returnString As String = ""
        Dim validValue As Boolean = False
        Dim callBackId As Integer = 0

        ' Prompts may arrive on a thread other than the UI thread. The request is re-run through
        ' Invoke so that message boxes and labels are only touched on the form's own thread; that
        ' run logs it.
        If InvokeRequired = True Then
            ' Invoke waits until the UI thread has finished the call, so _clientInstruction is
            ' already updated when this background call exits and ProcessInstruction copies it
            ' back.
            Invoke(New MethodInvoker(AddressOf ProcessRequest))
            Exit Sub

        Else

            'Add messages together
            If _clientInstruction.Message1 <> "" Then
                messageBuffer.Append(_clientInstruction.Message1)
                messageBuffer.Append(AsciiCharacter.LfCr)
            End If
            If _clientInstruction.Message2 <> "" Then
                messageBuffer.Append(_clientInstruction.Message2)
                messageBuffer.Append(AsciiCharacter.LfCr)
            End If
            If _clientInstruction.Message3 <> "" Then
                messageBuffer.Append(_clientInstruction.Message3)
                messageBuffer.Append(AsciiCharacter.LfCr)
            End If
            If _clientInstruction.Message4 <> "" Then
                messageBuffer.Append(_clientInstruction.Message4)
                messageBuffer.Append(AsciiCharacter.LfCr)
            End If


            Select Case _clientInstruction.Instruction

                ' Labels only; control returns to the library at once without waiting for the
                ' operator.
                Case InstructionType.CLIENTINSTRUCTION_INSTRUCTIONTYPE_DISPLAYONLY
                    lblMessage1.Text = _clientInstruction.Message1
                    lblMessage2.Text = _clientInstruction.Message2
                    lblMessage3.Text = _clientInstruction.Message3
                    lblMessage4.Text = _clientInstruction.Message4

                Case InstructionType.CLIENTINSTRUCTION_INSTRUCTIONTYPE_ASKQUESTION
                    ' A Yes click sets QuestionResponse to True; closing the box any other way
                    ' sets it to False.
                    If MessageBox.Show(messageBuffer.ToString, "IFSF Tester", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                        _clientInstruction.QuestionResponse = True
                    Else
                        _clientInstruction.QuestionResponse = False
                    End If

                Case InstructionType.CLIENTINSTRUCTION_INSTRUCTIONTYPE_ENTERVALUE
                    ' The prompt repeats until a value is accepted. An empty entry, which is also
                    ' what InputBox returns on Cancel, fails the Length > 0 test and is accepted
                    ' as "". With a minimum of 4 and a maximum of 6, "123" and "1234567" are
                    ' rejected and "1234" is stored.
                    While Not validValue
                        returnString = InputBox(messageBuffer.ToString, "IFSF Tester")

                        If returnString.Length > 0 AndAlso (returnString.Length < _clientInstruction.MinValueLength _
                        Or returnString.Length > _clientInstruction.MaxValueLength) Then
                            MessageBox.Show("Enter a valid Value", "IFSF Tester")
                        Else
                            validValue = True
                            _clientInstruction.EnterdValue = returnString
                        End If
                    End While

                ' Shows the same labels as the display-only case, then blocks on a modal box until
                ' the operator clicks OK.
                Case InstructionType.CLIENTINSTRUCTION_INSTRUCTIONTYPE_DISPLAYMESSAGE
                    lblMessage1.Text = _clientInstruction.Message1
                    lblMessage2.Text = _clientInstruction.Message2
                    lblMessage3.Text = _clientInstruction.Message3
                    lblMessage4.Text = _clientInstruction.Message4
                    MessageBox.Show("Wait for operator to ok this")

                Case InstructionType.CLIENTINSTRUCTION_INSTRUCTIONTYPE_DISPLAYRECEIPT
                    ' The receipt is written to a file whether or not its display is disabled.
                    SaveReceipt(_clientInstruction.PrintData)
                    If chkDisableReceiptDisplay.Checked = False Then
                        MessageBox.Show(_clientInstruction.PrintData, "IFSF Tester")
                    End If

            End Select

        End If

        ' Runs after every instruction, whatever its type, on the thread that does not take the
        ' Invoke branch.
        If _logXml = True Then
            'Add ClientInstruction to XML file
            callBackId = _handleXml.ReadMaxCallBackID(_outputXmlFile)
            callBackId = callBackId + 1
            _handleXml.AddClientInstructionNode(callBackId, _outputXmlFile, _clientInstruction)
        End If

    End Sub

    ''' <summary>
    ''' Add values to fuel products list.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub FillFuelProducts()
        Dim index As Integer = 0
        Dim formattedValue As String = ""
        Dim litresAndQuantity As String = ""
        Dim padExtractor As PadExtract = New PadExtract
        padExtractor = New PadExtract
        lstFuel.Items.Clear()

        ' Builds one list row for each entry not flagged Deleted, in array order;
        ' cmdRemoveProduct_Click relies on that order to map the selected row back to an array
        ' index.
        For index = 0 To _fuelProductInfoCount - 1
            If _fuelProductInfo(index).Deleted = False Then
                ' A positive litre value shows litres, otherwise the quantity is shown, e.g.
                ' litres "0" with quantity "2" gives "QTY=2".
                If TextUtils.ConvertToInt(_fuelProductInfo(index).Litres) > 0 Then
                    litresAndQuantity = TextUtils.Concatenate("LTR=", _fuelProductInfo(index).Litres, "", "", "", "", "", "", "", "", "", "", "", "", "")
                Else
                    litresAndQuantity = TextUtils.Concatenate("QTY=", _fuelProductInfo(index).Quantity, "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If
                ' A row reads "PROD=" followed by the code padded to 5, then " AMT=" followed by
                ' the amount padded to 8, then the litres or quantity text; the trailing empty
                ' strings fill Concatenate's remaining parameters.
                formattedValue = TextUtils.Concatenate("PROD=", padExtractor.PadString(_fuelProductInfo(index).ProductCode, PadExtract.PaddingType.PADTYPE_RIGHT, 5), " ", _
                    "AMT=" & padExtractor.PadString(_fuelProductInfo(index).Amount, PadExtract.PaddingType.PADTYPE_RIGHT, 8), " ", _
                    litresAndQuantity, "", "", "", "", "", "", "", "", "")

                lstFuel.Items.Add(formattedValue)
            End If
            ' Selection is reset to the first row each time round, so after the loop the first row
            ' is selected whenever the list has any rows.
            If lstFuel.Items.Count > 0 Then
                lstFuel.SelectedIndex = 0
            End If
        Next index

    End Sub

    ''' <summary>
    ''' Only clean full product information if an item has actually been deleted.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CleanFuelproductInfo()
        ' Compacts the array: each entry not flagged Deleted is copied into a new object in a
        ' fresh array, which ReDim Preserve grows by one per kept entry. Deleted is not copied, so
        ' the new objects hold that property's default. If every entry is deleted, the result is
        ' an empty array and a count of 0.
        Dim tempFuelProductInfo As FuelProductInformation() = {}
        Dim index As Integer = 0
        Dim productInfoCount As Integer = 0

        For index = 0 To _fuelProductInfoCount - 1
            If Not _fuelProductInfo(index).Deleted = True Then
                ReDim Preserve tempFuelProductInfo(productInfoCount)
                tempFuelProductInfo(productInfoCount) = New FuelProductInformation
                tempFuelProductInfo(productInfoCount).Amount = _fuelProductInfo(index).Amount
                tempFuelProductInfo(productInfoCount).Description = _fuelProductInfo(index).Description
                tempFuelProductInfo(productInfoCount).Litres = _fuelProductInfo(index).Litres
                tempFuelProductInfo(productInfoCount).ProductCode = _fuelProductInfo(index).ProductCode
                tempFuelProductInfo(productInfoCount).Quantity = _fuelProductInfo(index).Quantity
                tempFuelProductInfo(productInfoCount).VatRate = _fuelProductInfo(index).VatRate

                productInfoCount = productInfoCount + 1
            End If

        Next index

        _fuelProductInfoCount = productInfoCount
        _fuelProductInfo = tempFuelProductInfo
    End Sub

    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' Add product to be processed to existing product information, list and return values.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmdAddProduct_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddProduct.Click

        ' The dialog gets the current array and count; on cancel the form's state is left
        ' unchanged.
        Dim fuelProduct As frmFuelProduct = New frmFuelProduct(_fuelProductInfo, _fuelProductInfoCount)

        fuelProduct.ShowDialog()

        If Not fuelProduct.FormCancelled Then
            _fuelProductInfo = fuelProduct.FuelProductInfo
            _fuelProductInfoCount = fuelProduct.FuelProductInfoCount
            FillFuelProducts()

        End If

        fuelProduct = Nothing
    End Sub

    ''' <summary>
    ''' Remove selected product from product information.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmdRemoveProduct_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRemoveProduct.Click
        ' The selected row index is used directly as an array index. This holds because
        ' CleanFuelproductInfo leaves no deleted entries and FillFuelProducts lists the rest in
        ' order, so rows and array entries line up.
        If _fuelProductInfoCount > 0 _
            AndAlso lstFuel.SelectedIndex >= 0 Then
            _fuelProductInfo(lstFuel.SelectedIndex).Deleted = True
            CleanFuelproductInfo()
            FillFuelProducts()
        End If
    End Sub

    ''' <summary>
    ''' Calculate value of all chosen products.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmdCalc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCalc.Click
        Dim index As Integer = 0
        Dim total As Integer = 0

        ' Sums the converted amounts of the entries not flagged Deleted, e.g. "1000" and "250"
        ' give 1250; with an empty list the amount box is left as it is.
        If lstFuel.Items.Count > 0 Then
            total = 0
            For index = 0 To _fuelProductInfoCount - 1
                If _fuelProductInfo(index).Deleted = False Then
                    total = total + TextUtils.ConvertToInt(_fuelProductInfo(index).Amount)
                End If
            Next index

            txtAmount.Text = CStr(total)
        End If
    End Sub


    ''' <summary>
    ''' Process voided  transaction.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmdVoidTransaction_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdVoidTransaction.Click
        Dim voidTransactionRequest As New VoidTransactionHook
        Dim tillInfo As TillInformation = New TillInformation
        Dim returnValue As Boolean = False

        lstResults.Items.Clear()

        ' InitialiseControls does not clear the RRN or transaction reference boxes, so they can
        ' still be read below.
        InitialiseControls()

        ' A non-empty RRN voids by RRN and passes the related-transactions option; otherwise the
        ' void is requested by the transaction reference converted to an integer.
        If Not String.IsNullOrEmpty(txtRRN.Text) Then
            returnValue = voidTransactionRequest.Process(tillInfo, txtRRN.Text, AddressOf ProcessInstruction, chkVoidRelatedTransactions.Checked)
        Else
            returnValue = voidTransactionRequest.Process(tillInfo, TextUtils.ConvertToInt(txtTransReference.Text), AddressOf ProcessInstruction)
        End If

        If returnValue = True Then
            MessageBox.Show("Transaction successfully voided")
        Else
            MessageBox.Show("Failed voiding transaction")
        End If
    End Sub


    ''' <summary>
    ''' Process X-Report.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmdXReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdXReport.Click
        Dim xReportRequest As New ReportHook
        Dim tillInfo As TillInformation = New TillInformation
        Dim returnValue As Boolean = False
        ' default is Z report
        lstResults.Items.Clear()

        InitialiseControls()

        ' Requests an X-report through the same instruction callback used by transactions.
        returnValue = xReportRequest.Process(tillInfo, ReportHook.REPORTHOOK_REPORTTYPE.REPORTHOOK_REPORTTYPE_XREPORT, AddressOf ProcessInstruction)

        If returnValue = True Then
            MessageBox.Show("X-Report successfully created")
        Else
            MessageBox.Show("Failed creating X-Report")
        End If
    End Sub

    ''' <summary>
    ''' Process Z - Report.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmdZReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdZReport.Click
        Dim xReportRequest As New ReportHook
        Dim tillInfo As TillInformation = New TillInformation
        Dim returnValue As Boolean = False
        ' default is Z report
        lstResults.Items.Clear()

        InitialiseControls()

        ' Identical to the X-report handler except for the report type passed to the hook.
        returnValue = xReportRequest.Process(tillInfo, ReportHook.REPORTHOOK_REPORTTYPE.REPORTHOOK_REPORTTYPE_ZREPORT, AddressOf ProcessInstruction)

        If returnValue = True Then
            MessageBox.Show("Z-Report successfully created")
        Else
            MessageBox.Show("Failed creating Z-Report")
        End If
    End Sub

    ''' <summary>
    ''' Save receipt output.
    ''' </summary>
    ''' <param name="receiptData"></param>
    ''' <remarks></remarks>
    Private Sub SaveReceipt(ByVal receiptData As String)
        ' File names look like IFSFCLIENT_yyyyMMdd_HHmmss.rcpt, built from the current time at
        ' one-second resolution.
        Dim filename As New System.Text.StringBuilder("IFSFCLIENT_")
        Dim receiptFileSystem As New FileSystem
        Dim fileId As Integer

        Dim receiptTime As DateTime = DateTime.Now
        filename.Append(receiptTime.ToString("yyyyMMdd"))
        filename.Append("_")
        filename.Append(receiptTime.ToString("HHmmss"))
        filename.Append(".rcpt")

        fileId = receiptFileSystem.OpenFile(TextUtils.Concatenate("c:\norsato\guardian\receipts\", filename.ToString, "", "", "", "", "", "", "", "", "", "", "", "", ""), FileSystem.OpenFileMode.FILEMODE_WRITE)
        ' A positive file id means the file was opened, and only then is the receipt written;
        ' CloseFile is called either way.
        If fileId > 0 Then
            receiptFileSystem.WriteLineToFile(fileId, receiptData)
        End If

        receiptFileSystem.CloseFile(fileId)
    End Sub


#End Region

#Region "Event Handlers"

#End Region

    Private Sub chkCnp_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkCnp.CheckedChanged

    End Sub

    Private Sub Label12_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label12.Click

    End Sub

    Private Sub chkVoidRelatedTransactions_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkVoidRelatedTransactions.CheckedChanged

    End Sub
End Class
