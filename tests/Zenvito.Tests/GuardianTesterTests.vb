Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Xml
Imports PayRouterSwitch
Imports Xunit
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.GuardianTester
Imports Zenvito.Library.OracleOPI
Imports Zenvito.Library.PayRouter

''' <summary>
''' The Guardian service as the tester's users run it beside the till: 027's GuardianServer on
''' loopback (simulator on) and 016's OPI listener, configured by a copy of the shipped
''' GuardianConfig.xml on free ports, with the stand-in PayRouter switch behind them. The forms'
''' hooks read the drive C:\: here the folder of that name in the working folder, which the fixture
''' sets for its tests.
''' </summary>
Public Class GuardianServiceFixture
    Implements IDisposable

    ''' <summary>
    ''' Each fixture gets its own folder under the temp path, named with a GUID in "N" form (32 hex
    ''' digits, no hyphens), so runs never share files; Dispose deletes the whole tree.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "guardiantester-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' A subfolder literally named "C:" inside Folder, ending in a separator so paths can be
    ''' appended directly; it is handed to the config loader and to the GuardianTester form as their
    ''' drive.
    ''' </summary>
    Public ReadOnly Drive As String = Path.Combine(Folder, "C:") & Path.DirectorySeparatorChar
    ''' <summary>
    ''' The port comes from FreePort, and the same URL is written into ServerConfig/Prefix below.
    ''' That way the OPI listener and the OPITester tests meet at one address.
    ''' </summary>
    Public ReadOnly OpiUrl As String = "http://127.0.0.1:" & FreePort() & "/"
    ''' <summary>
    ''' One switch for the whole test class, because xUnit builds a class fixture once. Tests script
    ''' it through Settings (Barcodes, ReaderCard), stop and restart it, and read its Ledger, so
    ''' each test must leave these as it found them.
    ''' </summary>
    Public ReadOnly Switch As New SwitchServer(New SwitchSettings)
    Private ReadOnly _server As Zenvito.Library.GuardianServer.GuardianServer
    Private ReadOnly _opi As OracleOPITransactionProcessor
    ''' <summary>
    ''' Captured at field initialisation, before the constructor changes the working folder, so
    ''' Dispose can put it back.
    ''' </summary>
    Private ReadOnly _previousFolder As String = Environment.CurrentDirectory

    Public Sub New()
        ' Two ports, used in pairs below: the first joins the server's ListenerPort to the
        ' client's ServerPort, and the second joins DeviceRequestPort to the client's
        ' ListenerPort.
        Dim ports As String() = {CStr(FreePort()), CStr(FreePort())}
        Dim schemas As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schemas")
        ' These credentials must match the ones SwitchSale and the barcode test log in with.
        Switch.Settings.AddMerchant("1001", "1", "secret")
        ' The switch is started before PrClientConfig.xml is written, because that file embeds
        ' Switch.Port.
        Switch.Start()
        Dim config As String = Path.Combine(Drive, "norsato", "guardian", "config")
        ' All four folders are made before the copy loop, which needs the config folder to exist.
        For Each name As String In {"config", "receipts", "reports", "logfiles"}
            Directory.CreateDirectory(Path.Combine(Drive, "norsato", "guardian", name))
        Next
        ' Every file from the config folder shipped beside the test binaries is copied in.
        ' File.Copy is called without overwrite, which is fine only because the folder is new.
        For Each file As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "norsato", "guardian", "config"))
            IO.File.Copy(file, Path.Combine(config, Path.GetFileName(file)))
        Next
        Dim doc As New XmlDocument
        doc.Load(Path.Combine(config, "GuardianConfig.xml"))
        ' Each pair is an XPath under /GuardianConfig and its new text. Every path must already
        ' exist in the shipped GuardianConfig.xml, or SelectSingleNode returns Nothing and the
        ' assignment throws.
        For Each setting As String() In {({"ServerConfig/ListenerPort", ports(0)}), ({"ClientConfig/ServerPort", ports(0)}),
                ({"ServerConfig/DeviceRequestPort", ports(1)}), ({"ClientConfig/ListenerPort", ports(1)}),
                ({"ServerConfig/XsdLocation", schemas}), ({"ClientConfig/XsdLocation", schemas}), ({"ServerConfig/Prefix", OpiUrl})}
            doc.SelectSingleNode("/GuardianConfig/" & setting(0)).InnerText = setting(1)
        Next
        doc.Save(Path.Combine(config, "GuardianConfig.xml"))
        ' Builds one element per name, e.g. "<ConnectTimeout>10</ConnectTimeout>", and joins all
        ' thirteen into a single string for the TIMEOUTSANDATTEMPTS section.
        Dim timeouts As String = String.Concat({"Connect", "Login", "Logout", "CardEnquiry", "AuthTransaction", "ConfirmTransaction", "CancelTransaction",
            "ReceiptInfo", "GenerateReport", "GetReportRecord", "EndSession", "CardReaderStatus", "CardToken"}.Select(Function(t) "<" & t & "Timeout>10</" & t & "Timeout>"))
        ' Written by hand rather than copied: both the TCP/IP and the SMARTMANAGER sections point
        ' at the switch on loopback with one attempt. The file locations are the config folder
        ' with a trailing "/".
        IO.File.WriteAllText(Path.Combine(config, "PrClientConfig.xml"), "<PRCLIENTCONFIGURATION><TCPIPCOMMUNICATIONS><IPAddress1>127.0.0.1</IPAddress1><PortNo1>" &
            Switch.Port & "</PortNo1></TCPIPCOMMUNICATIONS><TIMEOUTSANDATTEMPTS><ConnectAttempts>1</ConnectAttempts><BarCodeInterval>100</BarCodeInterval><PingTimeout>1</PingTimeout>" & timeouts &
            "</TIMEOUTSANDATTEMPTS><SMARTMANAGER><IPAddress>127.0.0.1</IPAddress><PortNo>" & Switch.Port & "</PortNo><ConnectionAttempts>1</ConnectionAttempts>" &
            "<ConnectionTimeout>10</ConnectionTimeout><GeneralTimeout>10</GeneralTimeout><ConfigFileLocation>" & config &
            "/</ConfigFileLocation><TransFileLocation>" & config & "/</TransFileLocation></SMARTMANAGER></PRCLIENTCONFIGURATION>")
        ' This setting is process-wide, so paths the forms resolve relative to the working folder
        ' land under Folder until Dispose restores it.
        Environment.CurrentDirectory = Folder
        ' The self-service and customer validation forms read c:\, which 018's build links as it links C:.
        Process.Start(New ProcessStartInfo("ln", "-sfn C: c:") With {.WorkingDirectory = Folder, .UseShellExecute = False}).WaitForExit()

        Dim guardianConfig As GuardianConfig = Nothing
        ' guardianConfig starts as Nothing and is used right after, so LoadGuardianConfig is
        ' expected to fill the variable it is given from the config under Drive.
        GuardianConfigConstants.LoadGuardianConfig(guardianConfig, Drive)
        ' Overridden after loading so the loaded value cannot point anywhere but the fixture's
        ' drive.
        guardianConfig.AdminConfig.DefaultDrive = Drive
        ' The server's TCP listener starts before the OPI processor, and Dispose stops them in the
        ' reverse order: OPI, server, then switch.
        _server = New Zenvito.Library.GuardianServer.GuardianServer(guardianConfig)
        _server.StartTCPListener()
        _opi = New OracleOPITransactionProcessor(guardianConfig)
        _opi.StartServer()
    End Sub

    Public Function TestCase(name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestCases", name)
    End Function

    ''' <summary>
    ''' Binding port 0 makes the OS pick a free loopback port. The port is read back, the listener
    ''' is stopped to release it, and the value is returned through the function name.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>
    ''' Listeners and the switch are stopped first so nothing still uses the files. The working
    ''' folder is restored before the recursive delete, so the process is no longer inside Folder
    ''' when it goes.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _opi.StopServer()
        _server.StopTCPListener()
        Switch.Stop()
        Environment.CurrentDirectory = _previousFolder
        Directory.Delete(Folder, True)
    End Sub
End Class

''' <summary>
''' Answers each message box that opens while it runs (Yes, or OK) and keeps its text, as the
''' operator would; a WinForms timer, so it runs inside the boxes' modal loops.
''' </summary>
Friend Class MessageBoxAnswerer
    Implements IDisposable

    ''' <summary>
    ''' Text of every message box answered, in the order the timer found them.
    ''' </summary>
    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly _dialog As Action(Of Form)
    ''' <summary>
    ''' HashSet.Add returns False for a form already seen, so a modal form still open across several
    ''' ticks is handled only once.
    ''' </summary>
    Private ReadOnly _answered As New HashSet(Of Form)
    ''' <summary>
    ''' A WinForms Timer ticks through the UI thread's message loop, so Answer runs only while
    ''' something pumps messages, such as a modal dialog's loop or Application.DoEvents.
    ''' </summary>
    Private WithEvents _timer As New Timer With {.Interval = 50}

    ''' <param name="dialog">Fills and closes any other dialog that opens.</param>
    Public Sub New(Optional dialog As Action(Of Form) = Nothing)
        _dialog = dialog
        _timer.Start()
    End Sub

    Private Sub Answer(sender As Object, e As EventArgs) Handles _timer.Tick
        ' ToList takes a snapshot first, because answering a box closes it and changes OpenForms.
        ' Only forms that are both modal and visible are considered.
        For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal AndAlso f.Visible AndAlso _answered.Add(f)).ToList()
            ' The message box form is recognised by its type name, and its text is read through
            ' the private field msgbox_text. If that field is absent, GetField returns Nothing and
            ' the tick throws.
            If box.GetType().Name = "MessageBoxForm" Then
                Messages.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                ' Setting DialogResult on a modal form ends its modal loop, so the code that
                ' showed it carries on with Yes.
                box.DialogResult = DialogResult.Yes
            ElseIf _dialog IsNot Nothing Then
                ' Any other modal form goes to the caller's callback. With no callback it stays
                ' open, and because it is already in _answered it is never looked at again.
                _dialog(box)
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Disposing the timer stops further ticks, so later tests are not answered by a leftover
        ' instance.
        _timer.Dispose()
    End Sub
End Class

' Each job of the Guardian tester's forms (002), driven through the form's own handler as its
' button would, against the Guardian server on loopback. Run with DISPLAY set (Xvfb).
Public Class GuardianTesterTests
    Implements IClassFixture(Of GuardianServiceFixture)

    ''' <summary>
    ''' The one fixture shared by every test in the class, so its switch settings and folders carry
    ''' over between tests.
    ''' </summary>
    Private ReadOnly _service As GuardianServiceFixture

    Public Sub New(service As GuardianServiceFixture)
        _service = service
    End Sub

    ''' <summary>
    ''' Controls.Find with True searches all nested controls and the first match is used. No match
    ''' throws IndexOutOfRangeException, and the wrong control type throws InvalidCastException,
    ''' either of which fails the test.
    ''' </summary>
    Friend Shared Function Find(Of T As Control)(form As Form, name As String) As T
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>
    ''' The private handler is invoked by name with the form as sender and EventArgs.Empty, so it
    ''' runs synchronously on the test thread, as a click would. A misspelt name makes GetMethod
    ''' return Nothing and the call throw.
    ''' </summary>
    Friend Shared Sub Click(form As Form, handler As String)
        form.GetType().GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {form, EventArgs.Empty})
    End Sub

    <Fact>
    Public Sub IfsfTesterSellsFuelProductsAnsweringThePrompts()
        ' The form names its log from this path plus the start time, which is why the check below
        ' looks for ifsf_*.xml rather than this exact file.
        Dim log As String = Path.Combine(_service.Folder, "ifsf.xml")
        ' AddProduct fills the modal product dialog that cmdAddProduct opens, and message boxes
        ' raised during processing are answered and recorded.
        Using form As New IFSFTester, answerer As New MessageBoxAnswerer(AddressOf AddProduct)
            form.InitialiseClassVariables(True, log)
            form.Show()
            ' The steps follow the operator's order: add the product, calculate, choose the test
            ' case file, then process.
            Click(form, "cmdAddProduct_Click")
            Click(form, "cmdCalc_Click")
            Find(Of TextBox)(form, "txtTestCaseId").Text = _service.TestCase("Approve.xml")
            Click(form, "cmdProcess_Click")
            ' The result lines are joined with "|" so each Contains check looks for a substring
            ' anywhere in one string.
            Dim results As String = String.Join("|", Find(Of ListBox)(form, "lstResults").Items.Cast(Of String))
            Assert.Contains("ResponseCode           =AUTHORISED", results)
            ' 1250 is the amount AddProduct types, 12.50 in hundredths.
            Assert.Contains("TransactionAmount      =1250", results)
            Assert.Contains("Accept or reject the transaction" & vbCrLf & "AUTH CODE:123456" & vbCrLf, answerer.Messages)
        End Using
        ' The run's log (007), named with the time it started.
        Dim doc As New XmlDocument
        ' Single fails if no log or more than one log matches in Folder.
        doc.Load(Directory.GetFiles(_service.Folder, "ifsf_*.xml").Single())
        ' The logged litres, 1000, are the hundredths AddProduct entered for 10 litres.
        Assert.Equal("1000", doc.SelectSingleNode("/*/FuelProducts/FuelProduct[ProductCode='1']/Litres").InnerText)
        ' Each prompt is logged once.
        Assert.Equal(1, doc.SelectNodes("/*/ClientInstruction[Message1='Accept or reject the transaction']").Count)
        ' The same code, 123456, that the prompt message showed.
        Assert.Equal("123456", doc.SelectSingleNode("/*/TransactionInfo/AuthorisationCode").InnerText)
    End Sub

    ''' <summary>The fuel product dialog: product 1, 12.50 for 10 litres.</summary>
    Private Shared Sub AddProduct(dialog As Form)
        ' Amount and litres are typed in hundredths: "1250" is 12.50 and "1000" is 10 litres.
        Find(Of TextBox)(dialog, "txtProd").Text = "1"
        Find(Of TextBox)(dialog, "txtAmount").Text = "1250"
        Find(Of TextBox)(dialog, "txtLitres").Text = "1000"
        ' OK closes the dialog, which ends its modal loop and returns control to
        ' cmdAddProduct_Click.
        Click(dialog, "cmdOK_Click")
    End Sub

    <Fact>
    Public Sub ProcessingRefusesAnEmptyAmount()
        Using form As New GuardianTester(_service.Drive), answerer As New MessageBoxAnswerer
            form.Show()
            ' The amount box is left empty, so the handler warns and stops before anything reaches
            ' the result list.
            Click(form, "cmdPayByCard_Click")
            ' xUnit compares the array and the list as sequences, so exactly one message, with
            ' this text, is required.
            Assert.Equal({"Amount not specified"}, answerer.Messages)
            Assert.Empty(Find(Of ListBox)(form, "lstResults").Items)
        End Using
    End Sub

    <Fact>
    Public Sub BarcodeTesterListsWhatTheScannerReads()
        Using form As New BarcodeTester
            form.Show()
            ' The config path is the PrClientConfig.xml the fixture wrote, pointing at the switch,
            ' and the merchant credentials are those added to the switch.
            For Each field As String() In {({"txtConfigFile", Path.Combine(_service.Drive, "norsato", "guardian", "config", "PrClientConfig.xml")}),
                    ({"txtMerchantId", "1001"}), ({"txtClientId", "1"}), ({"txtPassword", "secret"}), ({"txtSessionId", "S1"})}
                Find(Of TextBox)(form, field(0)).Text = field(1)
            Next
            Dim read As ListBox = Find(Of ListBox)(form, "lstBarcodes")
            ' Each scan queues a barcode at the switch, then pumps messages for up to 10 seconds
            ' until the form lists it. The form only updates through the message loop that
            ' DoEvents runs.
            Dim scan = Sub(barcode As String)
                           _service.Switch.Settings.Barcodes.Enqueue(barcode)
                           Dim deadline As Date = Date.Now.AddSeconds(10)
                           While Not read.Items.Contains(barcode) AndAlso Date.Now < deadline
                               Application.DoEvents()
                           End While
                           ' Read by the polling, not handed over later by the stop.
                           Assert.Contains(barcode, read.Items.Cast(Of String)())
                       End Sub
            Click(form, "cmdStart_Click")
            scan("5012345678900")
            ' The batch ends the polling (Aptos mode), as a stop does: each restart polls again.
            Click(form, "cmdRestart_Click")
            scan("4006381333931")
            Click(form, "cmdStop_Click")
            Click(form, "cmdRestart_Click")
            scan("9780201379624")
            Click(form, "cmdStop_Click")
            ' Start and each restart add one "=0" result line, and the stops add nothing, so six
            ' items stand in this exact order.
            Assert.Equal({"StartScanner=0", "5012345678900", "RestartScanner=0", "4006381333931", "RestartScanner=0", "9780201379624"}, read.Items.Cast(Of String)().ToArray())
            ' The form is closed through its own handler before Using disposes it.
            Click(form, "cmdClose_Click")
        End Using
    End Sub

    <Fact>
    Public Sub CustomerValidationValidatesTheCardInTheReader()
        ' The card is given as "C:", the PAN, then the expiry as yyMM two years ahead, so the card
        ' is unexpired whenever the test runs.
        _service.Switch.Settings.ReaderCard = "C:5555555555554444:" & Date.Today.AddYears(2).ToString("yyMM")
        Try
            Using form As New CustomerValidation, answerer As New MessageBoxAnswerer
                form.Show()
                ' The customer-present box must be checked before validating.
                Find(Of CheckBox)(form, "chkCustomerPresent").Checked = True
                Click(form, "cmdValidate_Click")
                Assert.Equal({"Customer Validated=True"}, answerer.Messages)
            End Using
        Finally
            ' Cleared in Finally so later tests on the shared switch see no card in the reader,
            ' even if this one fails.
            _service.Switch.Settings.ReaderCard = ""
        End Try
    End Sub

    <Fact>
    Public Sub SelfServiceShowsNoProgressOnceASaleIsDeclined()
        _service.Switch.Settings.ReaderCard = "C:5555555555554444:" & Date.Today.AddYears(2).ToString("yyMM")
        Try
            Using form As New frmSelfService, answerer As New MessageBoxAnswerer
                form.Show()
                ' The assertion below shows the switch declines this amount.
                Find(Of TextBox)(form, "txtAmount").Text = "200000"
                Click(form, "cmdProcess_Click")
                Assert.Contains("Transaction was declined", answerer.Messages)
                ' Pumping for a full second lets any late posted update reach the status box
                ' before checking that it stays empty.
                Dim deadline As Date = Date.Now.AddSeconds(1)
                While Date.Now < deadline
                    Application.DoEvents()
                End While
                Assert.Equal("", Find(Of TextBox)(form, "txtStatusMessage").Text)
            End Using
        Finally
            ' Cleared even on failure, as in the tests above, because the switch is shared.
            _service.Switch.Settings.ReaderCard = ""
        End Try
    End Sub

    <Fact>
    Public Sub SelfServiceCanStartAgainWhenAPassportTechAuthorisationFails()
        _service.Switch.Settings.ReaderCard = "C:5555555555554444:" & Date.Today.AddYears(2).ToString("yyMM")
        Try
            Using form As New frmSelfService, answerer As New MessageBoxAnswerer
                form.Show()
                Find(Of TextBox)(form, "txtAmount").Text = "1000"
                ' The PassportTech option splits the sale into the card check (cmdProcess) and a
                ' separate authorisation step (cmdAuthorise).
                Find(Of CheckBox)(form, "chkPassportTech").Checked = True
                Click(form, "cmdProcess_Click")
                ' The switch goes down between the card check and the authorisation.
                _service.Switch.Stop()
                Try
                    Click(form, "cmdAuthorise_Click")
                Finally
                    ' Restarted in Finally so the shared switch is running for later tests even if
                    ' authorisation throws.
                    _service.Switch.Start()
                End Try
                ' The failed authorisation must leave the process button usable so the operator
                ' can start again.
                Assert.True(Find(Of Button)(form, "cmdProcess").Enabled)
            End Using
        Finally
            _service.Switch.Settings.ReaderCard = ""
        End Try
    End Sub

    ''' <summary>A keyed sale authorised at the switch, as another till would make it.</summary>
    Private Function SwitchSale(amount As String) As Zenvito.Library.TransactionData.TransactionInfo
        ' This client reads the fixture's PrClientConfig.xml, so it reaches the same switch the
        ' forms use.
        Dim processor As New PayRouterProcessor(True, Path.Combine(_service.Drive, "norsato", "guardian", "config", "PrClientConfig.xml"))
        Dim sale As New Zenvito.Library.TransactionData.TransactionInfo With {.TransType = Zenvito.Library.TransactionData.TransactionInfo.TransactionType.Sale,
            .DataEntry = Zenvito.Library.TransactionData.TransactionInfo.DataEntryType.Keyed, .CardNumber = "4111111111111111",
            .ExpiryDate = Date.Today.AddYears(2).ToString("MMyy"), .CurrencyCode = "EUR", .TransactionAmount = amount}
        processor.LoginClient("1001", "1", "secret", Nothing)
        ' The reference is read from sale after this call, so AuthoriseTransaction must write it
        ' into the object it is given.
        processor.AuthoriseTransaction("1001", "1", "secret", Nothing, sale)
        processor.LogoutClient()
        Return sale
    End Function

    <Fact>
    Public Sub TransactionLookupShowsASaleOfTheSwitch()
        Dim sale As Zenvito.Library.TransactionData.TransactionInfo = SwitchSale("900")
        Dim shown As New List(Of String)
        ' The callback handles two dialogs in turn: first the reference entry dialog, then
        ' whichever dialog shows the lookup result.
        Using form As New GuardianTester(_service.Drive), answerer As New MessageBoxAnswerer(
                Sub(dialog)
                    If dialog.GetType().Name = "TransRef" Then
                        Find(Of RadioButton)(dialog, "optEnterTransRef").Checked = True
                        Find(Of TextBox)(dialog, "txtTransRef").Text = CStr(sale.TransactionReference)
                        Find(Of CheckBox)(dialog, "chkTransactionLookup").Checked = True
                        Click(dialog, "cmdOk_Click")
                    Else
                        ' Each result dialog is recorded as response code plus reference, then
                        ' closed so the lookup can finish.
                        shown.Add(Find(Of Label)(dialog, "lblResponseCode").Text & " " & Find(Of Label)(dialog, "lblTransactionReference").Text)
                        dialog.Close()
                    End If
                End Sub)
            form.Show()
            Click(form, "cmdDuplicate_Click")
        End Using
        ' Exactly one result dialog is expected, showing "Authorised" and the switch's reference.
        Assert.Equal({"Authorised " & sale.TransactionReference}, shown)
    End Sub

    <Fact>
    Public Sub IfsfTesterVoidsASaleAndMakesAnXReport()
        Dim sale As Zenvito.Library.TransactionData.TransactionInfo = SwitchSale("700")
        Using form As New IFSFTester, answerer As New MessageBoxAnswerer
            form.Show()
            Find(Of TextBox)(form, "txtTransReference").Text = CStr(sale.TransactionReference)
            ' The void is made by the reference of a sale created on the switch by another client,
            ' not by this form.
            Click(form, "cmdVoidTransaction_Click")
            Click(form, "cmdXReport_Click")
            Assert.Contains("Transaction successfully voided", answerer.Messages)
            Assert.Contains("X-Report successfully created", answerer.Messages)
            ' The ledger must hold exactly one entry with that reference, and it must be marked
            ' cancelled.
            Assert.True(_service.Switch.Ledger.Transactions().Single(Function(t) t.RefNo = sale.TransactionReference).Cancelled)
        End Using
    End Sub

    <Fact>
    Public Sub OpiTesterPostsItsXmlAndShowsTheResponse()
        Using form As New OPITester
            ' The request carries an XML declaration, sequence 000001 and currency 978, and is
            ' posted to the fixture's OPI URL.
            form.InitialiseClassVariables("", _service.OpiUrl, "<?xml version=""1.0"" encoding=""UTF-8""?><TransactionRequest><SequenceNo>000001</SequenceNo>" &
                "<TransType>01</TransType><TransAmount>1000</TransAmount><TransCurrency>978</TransCurrency><SiteId>1</SiteId><WSNo>1</WSNo></TransactionRequest>")
            form.Show()
            Dim previous As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
            ' The form's background work posts its completions through the current context.
            ' Swapping in FormContext routes them to the form, where DoEvents below runs them.
            Threading.SynchronizationContext.SetSynchronizationContext(New FormContext(form))
            Try
                Dim status As TextBox = Find(Of TextBox)(form, "TxtResultStatus")
                ' The second run starts as soon as the first shows, while its progress indicator is still winding down.
                For Each run As Integer In {1, 2}
                    Click(form, "BtnProcessOpiXml_Click")
                    Dim deadline As Date = Date.Now.AddSeconds(60)
                    ' Up to 60 seconds of pumping until the status box shows a result.
                    While status.Text = "" AndAlso Date.Now < deadline
                        Application.DoEvents()
                    End While
                    ' This service's OPI listener has no PayRouter session, so it answers the sale with response code 06,
                    ' and the tester shows that as an error.
                    Assert.Contains("<RespCode>06</RespCode>", Find(Of RichTextBox)(form, "RichTxtOpiXmlResult").Text)
                    ' The status line the tester shows for that error answer.
                    Assert.Equal("1 = Error", status.Text)
                    ' The response echoes the request's sequence number.
                    Assert.Contains("<SequenceNo>000001</SequenceNo>", Find(Of RichTextBox)(form, "RichTxtOpiXmlResult").Text)
                Next
            Finally
                ' Restored in Finally so later tests on this thread see the context they had
                ' before.
                Threading.SynchronizationContext.SetSynchronizationContext(previous)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub OpiTesterShowsARequestWithoutDeclarationOnce()
        Using form As New OPITester
            form.InitialiseClassVariables("", _service.OpiUrl, "<TransactionRequest><SequenceNo>000003</SequenceNo></TransactionRequest>")
            form.Show()
            ' Formatting indents with a tab, ends lines with LF, and adds no declaration to a
            ' request that had none.
            Click(form, "BtnRichFormat_Click")
            Assert.Equal("<TransactionRequest>" & vbLf & vbTab & "<SequenceNo>000003</SequenceNo>" & vbLf & "</TransactionRequest>",
                         Find(Of RichTextBox)(form, "RichTxtOpiXmlInput").Text)
        End Using
    End Sub

    <Fact>
    Public Sub OpiTesterOffersItsButtonAgainAfterABadRequest()
        Using form As New OPITester, answerer As New MessageBoxAnswerer
            ' The input lacks its closing root tag and the endpoint is not a URL, so the first
            ' click fails at parsing.
            form.InitialiseClassVariables("", "not a url", "<TransactionRequest><SequenceNo>000001</SequenceNo>")
            form.Show()
            Dim button As Button = Find(Of Button)(form, "BtnProcessOpiXml")
            ' Malformed XML, then a well-formed request to an endpoint that is no URL: each is told and may be tried again.
            Click(form, "BtnProcessOpiXml_Click")
            ' After the failure the button must be visible again, so the operator can retry.
            Assert.True(button.Visible)
            ' Now well-formed, so the failure moves on to the endpoint.
            Find(Of RichTextBox)(form, "RichTxtOpiXmlInput").Text = "<?xml version=""1.0""?><TransactionRequest><SequenceNo>000001</SequenceNo></TransactionRequest>"
            Click(form, "BtnProcessOpiXml_Click")
            Assert.True(button.Visible)
            ' Without the transaction time set, the request is still sent.
            Find(Of CheckBox)(form, "CheckBoxSetTransTime").Checked = False
            Click(form, "BtnProcessOpiXml_Click")
            ' One message per click: the malformed XML, the bad endpoint, and the bad endpoint
            ' again.
            Assert.Equal(3, answerer.Messages.Count)
        End Using
    End Sub

    ''' <summary>
    ''' Hands the form's background workers' results to the form's own thread, which the test pumps, as Application.Run's
    ''' context does in 018. Mono's WindowsFormsSynchronizationContext hands them to the thread that made the process's
    ''' first control, which need not be the thread this test runs on.
    ''' </summary>
    Private NotInheritable Class FormContext
        Inherits Threading.SynchronizationContext
        ''' <summary>
        ''' Only Post is overridden; Send keeps the base SynchronizationContext behaviour of running
        ''' the callback at once on the caller's thread.
        ''' </summary>
        Private ReadOnly _form As Form

        Public Sub New(form As Form)
            _form = form
        End Sub

        Public Overrides Sub Post(d As Threading.SendOrPostCallback, state As Object)
            ' BeginInvoke queues the callback on the thread that owns the form's handle, and it
            ' runs only when that thread pumps messages.
            _form.BeginInvoke(d, New Object() {state})
        End Sub
    End Class

End Class
