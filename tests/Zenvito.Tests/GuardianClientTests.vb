Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml
Imports Xunit
Imports Zenvito.Library.Common
Imports Zenvito.Library.Communications
Imports Zenvito.Library.GuardianClient
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.IfsfPacket

' The Guardian client (004) used as a point-of-sale program uses it, against the Guardian server
' (027) started in this process on free loopback ports: sales through the simulator (015); voids,
' reports, lookups and the non-GUI session through the stand-in switch (stubs/PayRouterSwitch).
' The client's WPF screens (Direct mode, the hooks without a callback) cannot run under Mono.
' The socket read loops call Application.DoEvents: run with DISPLAY set (Xvfb).
Public Class GuardianClientTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own temporary drive root, ending in a separator and laid out under
    ''' norsato/guardian the way the server and hooks look for their files.
    ''' </summary>
    Private ReadOnly _drive As String = Path.Combine(Path.GetTempPath(), "client-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
    ''' <summary>
    ''' The switch and server are started in the constructor and stopped in Dispose, and xUnit
    ''' constructs the class afresh for every test, so no state carries over between tests.
    ''' </summary>
    Private ReadOnly _switch As PayRouterSwitch.SwitchServer
    Private ReadOnly _server As Zenvito.Library.GuardianServer.GuardianServer
    Private ReadOnly _till As New TillInformation With {.MerchantName = "Corner Shop", .Address1 = "1 High Street", .TillNumber = "1", .OperatorId = "7"}
    ''' <summary>
    ''' Every prompt the Answer callback received, kept for tests to inspect afterwards.
    ''' </summary>
    Private ReadOnly _prompts As New List(Of ClientInstruction)

    Private Shared ReadOnly Property Bin As String = AppDomain.CurrentDomain.BaseDirectory

    Public Sub New()
        Dim config As String = Path.Combine(_drive, "norsato", "guardian", "config")
        For Each folder As String In {"config", "logfiles", "receipts", "reports"}
            Directory.CreateDirectory(Path.Combine(_drive, "norsato", "guardian", folder))
        Next
        ' Copies every shipped configuration file, so the edits below don't touch the originals in
        ' the output directory.
        For Each shipped As String In Directory.GetFiles(Path.Combine(Bin, "norsato", "guardian", "config"))
            File.Copy(shipped, Path.Combine(config, Path.GetFileName(shipped)))
        Next
        ' Two free ports: one for the client's requests to the server, one for the server's device
        ' requests back to the client.
        Dim serverPort As Integer = FreePort(), promptPort As Integer = FreePort()
        Dim schemas As String = Path.Combine(Bin, "Schemas") & Path.DirectorySeparatorChar
        Dim doc As New XmlDocument
        doc.Load(Path.Combine(config, "GuardianConfig.xml"))
        ' Each pair is an XPath below GuardianConfig and its new text. ServerConfig/ListenerPort
        ' must equal ClientConfig/ServerPort, and ServerConfig/DeviceRequestPort must equal
        ' ClientConfig/ListenerPort, or the two sides miss each other.
        For Each pair As String() In {({"ServerConfig/ListenerPort", serverPort.ToString}), ({"ClientConfig/ServerPort", serverPort.ToString}),
                ({"ServerConfig/DeviceRequestPort", promptPort.ToString}), ({"ClientConfig/ListenerPort", promptPort.ToString}),
                ({"ServerConfig/XsdLocation", schemas}), ({"ClientConfig/XsdLocation", schemas}), ({"ClientConfig/ReadPacketTimeout", "3000"})}
            ' SelectSingleNode returns Nothing for a path the file lacks, and setting InnerText on
            ' it would then throw, so every path must exist in the shipped file.
            doc.SelectSingleNode("GuardianConfig/" & pair(0)).InnerText = pair(1)
        Next
        doc.Save(Path.Combine(config, "GuardianConfig.xml"))

        Dim settings As New PayRouterSwitch.SwitchSettings()
        ' The only merchant the switch accepts; SwitchSale logs in with these same values.
        settings.AddMerchant("1001", "1", "secret")
        _switch = New PayRouterSwitch.SwitchServer(settings)
        _switch.Start()
        ' Builds ConnectTimeout, LoginTimeout and so on, each holding 10, one element per name, 13
        ' in all.
        Dim timeouts As String = String.Concat({"Connect", "Login", "Logout", "CardEnquiry", "AuthTransaction", "ConfirmTransaction", "CancelTransaction",
            "ReceiptInfo", "GenerateReport", "GetReportRecord", "EndSession", "CardReaderStatus", "CardToken"}.Select(Function(t) "<" & t & "Timeout>10</" & t & "Timeout>"))
        ' Points both the TCPIPCOMMUNICATIONS and SMARTMANAGER sections at the switch's loopback
        ' port with a single attempt, and keeps their files and log in the config folder; the
        ' folder values end in / because file names are appended to them.
        File.WriteAllText(Path.Combine(config, "PrClientConfig.xml"), "<PRCLIENTCONFIGURATION><TCPIPCOMMUNICATIONS><IPAddress1>127.0.0.1</IPAddress1><PortNo1>" &
            _switch.Port & "</PortNo1></TCPIPCOMMUNICATIONS><TIMEOUTSANDATTEMPTS><ConnectAttempts>1</ConnectAttempts><PingTimeout>1</PingTimeout>" & timeouts & "</TIMEOUTSANDATTEMPTS>" &
            "<SMARTMANAGER><IPAddress>127.0.0.1</IPAddress><PortNo>" & _switch.Port & "</PortNo><ConnectionAttempts>1</ConnectionAttempts>" &
            "<ConnectionTimeout>10</ConnectionTimeout><GeneralTimeout>10</GeneralTimeout><ConfigFileLocation>" & config & "/</ConfigFileLocation><TransFileLocation>" & config &
            "/</TransFileLocation></SMARTMANAGER><LOGFILEINFO><FilePath>" & config & "/</FilePath><FileName>PRClient.log</FileName></LOGFILEINFO></PRCLIENTCONFIGURATION>")

        Dim serverConfig As New GuardianConfig
        ' DefaultDrive is the only setting made on this object; it gives the server the temporary
        ' tree that holds the edited files.
        serverConfig.AdminConfig.DefaultDrive = _drive
        _server = New Zenvito.Library.GuardianServer.GuardianServer(serverConfig)
        _server.StartTCPListener()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The listeners are stopped in reverse order of starting.
        _server.StopTCPListener()
        _switch.Stop()
        ' A failed delete surfaces as IOException and is swallowed, so cleanup never fails a
        ' finished test; the folder is then left behind.
        Try
            Directory.Delete(_drive, True)
        Catch ex As IOException
        End Try
    End Sub

    Private Shared Function FreePort() As Integer
        ' Port 0 asks the operating system for any free port, and the listener is stopped at once
        ' so the caller can bind that port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    ''' <summary>The point-of-sale program's callback: it shows the prompt and answers Yes.</summary>
    Private Sub Answer(ByRef instruction As ClientInstruction)
        ' SyncLock serialises additions to the shared list.
        SyncLock _prompts
            _prompts.Add(instruction)
        End SyncLock
        ' The change returns to the caller through ByRef, so every question is answered Yes.
        instruction.QuestionResponse = True
    End Sub

    ''' <summary>A keyed sale authorised at the switch, as another till would make it.</summary>
    Private Function SwitchSale(amount As String) As Zenvito.Library.TransactionData.TransactionInfo
        ' A second route to the switch that bypasses the Guardian server, reading the
        ' PrClientConfig.xml written in the constructor.
        Dim processor As New Zenvito.Library.PayRouter.PayRouterProcessor(True, Path.Combine(_drive, "norsato", "guardian", "config", "PrClientConfig.xml"))
        ' An expiry two years ahead in MMyy form keeps the keyed card valid.
        Dim sale As New Zenvito.Library.TransactionData.TransactionInfo With {.TransType = Zenvito.Library.TransactionData.TransactionInfo.TransactionType.Sale,
            .TransMode = Zenvito.Library.TransactionData.TransactionInfo.TransactionMode.CustomerPresent, .DataEntry = Zenvito.Library.TransactionData.TransactionInfo.DataEntryType.Keyed,
            .CardNumber = "4111111111111111", .ExpiryDate = Date.Today.AddYears(2).ToString("MMyy"), .CurrencyCode = "EUR", .TransactionAmount = amount}
        Assert.Equal(MethodReturnCodes.MethodReturnCode.Success, processor.LoginClient("1001", "1", "secret", Nothing))
        ' A successful authorisation fills sale with the switch's reference and authorisation
        ' code, which the callers then look up.
        Assert.Equal(MethodReturnCodes.MethodReturnCode.Success, processor.AuthoriseTransaction("1001", "1", "secret", Nothing, sale))
        processor.LogoutClient()
        Return sale
    End Function

    <Fact>
    Public Sub SaleAndRefundWithACallbackAreAuthorisedAndADeclineIsRefused()
        ' Each hook takes the drive root and the simulator test case that decides the outcome;
        ' Approve.xml approves.
        Dim hook As New TransactionHook(_drive, Path.Combine(Bin, "TestCases", "Approve.xml"), "")
        Dim info As TransactionInfo = Nothing

        Assert.True(hook.Process(TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_SALE, 1250, True, "REF1", _till, info, AddressOf Answer))
        Assert.Equal(TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_AUTHORISED, info.ResponseCode)
        Assert.Equal(1250, info.TransactionAmount)
        Assert.Equal("123456", info.AuthorisationCode)
        ' The approval reaches the till as a question whose second line carries the authorisation
        ' code.
        Assert.Contains(_prompts, Function(p) p.Instruction = ClientInstruction.InstructionType.AskQuestion AndAlso p.Message2 = "AUTH CODE:123456")

        ' The same hook runs a second transaction, and info is overwritten with the refund's
        ' result.
        Assert.True(hook.Process(TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_REFUND, 500, True, "REF2", _till, info, AddressOf Answer))
        Assert.Equal(500, info.TransactionAmount)

        Dim declining As New TransactionHook(_drive, Path.Combine(Bin, "TestCases", "Decline.xml"), "")
        ' Decline.xml makes Process return False, and the decline is also recorded in info.
        Assert.False(declining.Process(TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_SALE, 999, True, "REF3", _till, info, AddressOf Answer))
        Assert.Equal(TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_DECLINED, info.ResponseCode)
    End Sub

    <Fact>
    Public Sub VoidReachesTheSwitchAndAnUnknownReferenceIsRefused()
        Dim sale As Zenvito.Library.TransactionData.TransactionInfo = SwitchSale("700")
        Dim hook As New VoidTransactionHook(_drive)

        ' Voiding by the reference the switch issued makes the switch's ledger mark that sale
        ' cancelled.
        Assert.True(hook.Process(_till, sale.TransactionReference, AddressOf Answer))
        Assert.True(_switch.Ledger.Transactions().Single(Function(t) t.RefNo = sale.TransactionReference).Cancelled)
        ' An unknown reference fails, and the operator is shown a message with an OK button.
        Assert.False(hook.Process(_till, 999999, AddressOf Answer))
        Assert.Contains(_prompts, Function(p) p.Instruction = ClientInstruction.InstructionType.DisplayMessageWithOkButton AndAlso p.Message1 = "Unable to void transaction")
    End Sub

    <Fact>
    Public Sub XAndZReportsAreMadeByTheServer()
        Dim hook As New ReportHook(_drive)

        Assert.True(hook.Process(_till, ReportHook.REPORTHOOK_REPORTTYPE.REPORTHOOK_RT_XREPORT, AddressOf Answer))
        Assert.True(hook.Process(_till, ReportHook.REPORTHOOK_REPORTTYPE.REPORTHOOK_RT_ZREPORT, AddressOf Answer))
        ' Reports are saved in the reports folder the constructor made, under names starting with
        ' RPT_.
        Assert.NotEmpty(Directory.GetFiles(Path.Combine(_drive, "norsato", "guardian", "reports"), "RPT_*"))
        ' Each report reaches the callback once as PrintData, so there are two in all.
        Assert.Equal(2, _prompts.Where(Function(p) p.Instruction = ClientInstruction.InstructionType.PrintData).Count)
    End Sub

    <Fact>
    Public Sub TransactionInfoHookLooksUpATransactionAtTheSwitch()
        Dim sale As Zenvito.Library.TransactionData.TransactionInfo = SwitchSale("700")
        Dim found As TransactionInfo = Nothing

        ' The switch sale is looked up by its reference, and found is filled from the switch's
        ' record.
        Assert.True(New TransactionInfoHook(_drive).Process(sale.TransactionReference, found, "", ""))
        Assert.Equal(sale.AuthorisationCode, found.AuthorisationCode)
        Assert.Equal(TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_AUTHORISED, found.ResponseCode)
        ' The keyed card's scheme and last four digits come back along with the sale amount of
        ' 700.
        Assert.Equal("VISA", found.SchemeName)
        Assert.Equal("1111", found.PanLast4Digits)
        Assert.Equal(700, found.TransactionAmount)
        ' Reference 0 and a reference the switch never issued both fail.
        Assert.False(New TransactionInfoHook(_drive).Process(0, found, "", ""))
        Assert.False(New TransactionInfoHook(_drive).Process(999999, found, "", ""))
    End Sub

    ' The card at the terminal's reader as it was inserted, swiped (authorised by its track) or tapped (no enquiry).
    <Theory, InlineData("D", "4111111111111111"), InlineData("S", "4111111111111111"), InlineData("C", "5555555555554444")>
    Public Sub NonGuiSessionRunsStepByStepAtTheSwitch(entry As String, pan As String)
        ' The session runs through its steps in order: start, card enquiry, authorise, confirm,
        ' end.
        Dim hook As New NonGuiTransactionHook(_drive)
        Dim info As New TransactionInfo

        Assert.True(hook.StartTransaction(_till))
        ' ReaderCard is the entry mode, the PAN and a yyMM expiry two years ahead, joined by
        ' colons; it is set before CardEnquiry, the step that reads the card.
        _switch.Settings.ReaderCard = entry & ":" & pan & ":" & Date.Today.AddYears(2).ToString("yyMM")
        Assert.Equal(NonGuiTransactionHook.NONGUITRANSACTION_RETURNCODE.RETURNCODE_SUCCESS,
                     hook.CardEnquiry(TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_SALE, 1500, NonGuiTransactionHook.NONGUITRANSACTION_DATAENTRY.DATAENTRY_CHIPORSWIPE, info))
        Assert.Equal(NonGuiTransactionHook.NONGUITRANSACTION_RETURNCODE.RETURNCODE_SUCCESS, hook.AuthoriseTransaction(0, "REF4", info))
        Assert.Equal(TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_AUTHORISED, info.ResponseCode)
        ' Confirming with the hook's own TransactionReference captures the sale at the switch.
        Assert.True(hook.ConfirmTransaction(NonGuiTransactionHook.NONGUITRANSACTION_CONFIRMTYPE.CONFIRMTYPE_AUTHORISED, hook.TransactionReference, "", info))
        ' The ledger entry is found by the switch reference together with this row's PAN.
        Assert.True(_switch.Ledger.Transactions().Single(Function(t) t.RefNo = info.TransactionRefNo AndAlso t.Pan = pan).Captured)
        ' REF4, passed to AuthoriseTransaction, is printed on the merchant receipt.
        Assert.Contains("REF4", hook.MerchantReceipt)
        hook.EndTransaction()
    End Sub

    <Fact>
    Public Sub ReceiptProviderKeepsMerchantCopiesOnlyWhenAllowedAndShowsTheirCardNumberWhenMaskingIsOff()
        Const pan As String = "4111111111111111"
        ' The receipt text always carries this masked, space-grouped form, and gAddReceipt
        ' receives the full PAN separately. That method is reached by reflection and invoked with
        ' Nothing as its target, because module members are shared.
        Dim masked As String = TextUtils.InsertSpaceCharacters(ObscureData.ObscureCardNumber(pan, 4), 4)
        ' The in-process server hands each receipt to the client through this module (ReceiptDataHandler).
        Dim addReceipt = GetType(ReceiptProvider).Assembly.GetType("Zenvito.Library.GuardianClient.GuardianClientReceiptCommon").GetMethod("gAddReceipt")
        Dim config As New GuardianConfig
        config.ServerConfig.ObscureCardNumber = False
        ' InitialiseReceipts runs before any receipt is added, so the counts below start from
        ' zero.
        Dim provider As New ReceiptProvider

        provider.InitialiseReceipts()
        addReceipt.Invoke(Nothing, {True, ReceiptProvider.ZENVITO_RECEIPTTYPE.RECEIPTTYPE_MERCHANTAUTHORISED, "CARD " & masked, pan, True, config})
        addReceipt.Invoke(Nothing, {True, ReceiptProvider.ZENVITO_RECEIPTTYPE.RECEIPTTYPE_CUSTOMERAUTHORISED, "CARD " & masked, pan, False, config})
        ' With MakeReceiptsAvailabletoClient at its new-config value, the merchant copy was
        ' dropped and only the customer copy was stored.
        Assert.Equal(1, provider.GetReceiptCount())
        Assert.Equal(ReceiptProvider.ZENVITO_RECEIPTTYPE.RECEIPTTYPE_CUSTOMERAUTHORISED, provider.GetReceiptType(0))

        config.ServerConfig.MakeReceiptsAvailabletoClient = True
        ' Merchant copies are now kept, and with masking off this one shows the full PAN.
        addReceipt.Invoke(Nothing, {True, ReceiptProvider.ZENVITO_RECEIPTTYPE.RECEIPTTYPE_MERCHANTAUTHORISED, "CARD " & masked, pan, True, config})
        config.ServerConfig.ObscureCardNumber = True
        ' Masking is back on, so this merchant copy keeps the masked text.
        addReceipt.Invoke(Nothing, {True, ReceiptProvider.ZENVITO_RECEIPTTYPE.RECEIPTTYPE_MERCHANTDECLINED, "CARD " & masked, pan, False, config})
        Assert.Equal(3, provider.GetReceiptCount())
        ' Index 0 is the customer copy, still masked although masking was off when it was added.
        Assert.Equal("CARD " & masked, provider.GetReceiptText(0))
        ' The full PAN is spaced by InsertSpaceCharacters just like the masked form.
        Assert.Equal("CARD " & TextUtils.InsertSpaceCharacters(pan, 4), provider.GetReceiptText(1))
        ' This copy was added with True in the fifth argument.
        Assert.True(provider.IsSignatureRequired(1))
        Assert.Equal("CARD " & masked, provider.GetReceiptText(2))
        ' An index past the last receipt gives an empty string rather than an error.
        Assert.Equal("", provider.GetReceiptText(3))
    End Sub

    ''' <summary>
    ''' Every request the screen handler saw, in arrival order.
    ''' </summary>
    Private ReadOnly _handled As New List(Of RequestDetails)
    ''' <summary>What the screens return; empty when the operator cancelled.</summary>
    Private _returnValue As String = "4111"

    ''' <summary>
    ''' Plays the client's screens: it records the request, answers with _returnValue, and reports
    ''' failure when that value is empty.
    ''' </summary>
    Private Function HandleRequest(ByRef request As RequestDetails) As RequestDetails
        _handled.Add(request)
        request.ReturnValue = _returnValue
        request.Success = _returnValue <> ""
        Return request
    End Function

    ''' <summary>
    ''' SocketListener runs this for each accepted connection. A ClientIFSFHandler reads requests
    ''' until the connection ends and passes each one to HandleRequest, and then the socket is
    ''' closed.
    ''' </summary>
    Private Function AcceptPrompt(ByRef socket As Device) As Integer
        Dim parameters As New ClientIFSFParameters With {.XSDLocation = Path.Combine(Bin, "Schemas") & Path.DirectorySeparatorChar, .ReadPacketTimeout = 3000}
        Dim handler As New ClientIFSFHandler(parameters, socket, AddressOf HandleRequest)
        handler.StartReading()
        socket.Disconnect()
        Return 0
    End Function

    <Fact>
    Public Sub ClientIFSFHandlerHandsTheServersDeviceRequestsToTheScreensAndAnswersThem()
        Dim port As Integer = FreePort()
        Dim listener As New SocketListener(New SocketListenerParameters With {.PortNumber = port}, AddressOf AcceptPrompt)
        listener.StartServer()
        Try
            ' Exchange sends one request as the server would and waits for the answer, so the
            ' _handled entries line up with send order.
            Dim message As DeviceResponse = Exchange(port, DeviceRequestType.Output, DeviceType.CashierDisplay, Nothing, "Card declined", "Try another card")
            ' A two-line cashier-display output becomes an OK-button message whose AuthMessage1 is
            ' the second line.
            Assert.Equal(RequestConstants.RequestType.DisplayMessageWithOKButton, _handled(0).TypeofRequest)
            Assert.Equal("Try another card", _handled(0).AuthMessage1)
            Assert.Equal(RequestResultType1.Success, message.OverallResult)
            ' The handler's return value comes back as the response's input string, even for a
            ' display request.
            Assert.Equal("4111", message.Input.InputValue.InString)

            Dim card As DeviceResponse = Exchange(port, DeviceRequestType.Input, DeviceType.CashierDisplay, CommandType.CardNumber, "Enter card number")
            Assert.Equal(RequestConstants.RequestType.GetFuelCard, _handled(1).TypeofRequest)
            ' For a card-number command, the same 4111 is returned as a number.
            Assert.Equal(4111D, card.Input.InputValue.InNumber)

            Dim receipt As DeviceResponse = Exchange(port, DeviceRequestType.Output, DeviceType.Printer, Nothing, "MERCHANT COPY", "SALE 12.50")
            Assert.Equal(RequestConstants.RequestType.PrintReceipt, _handled(2).TypeofRequest)
            ' The printer's first line arrives blank in ReceiptTextLines, and the second is kept.
            Assert.Equal({"", "SALE 12.50"}, _handled(2).ReceiptTextLines)
            Assert.Equal(DeviceType.Printer, receipt.Output(0).OutDeviceTarget)
            ' Printer requests are answered with their output target echoed and no Input.
            Assert.Null(receipt.Input)
        Finally
            ' Stopping the listener in Finally frees the port even when an assertion fails.
            listener.StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub ClientIFSFHandlerAnswersACardNumberRequestTheOperatorCancelledAsFailed()
        ' An empty return value means the operator cancelled. xUnit's fresh instance per test
        ' keeps this value out of other tests.
        _returnValue = ""
        Dim port As Integer = FreePort()
        Dim listener As New SocketListener(New SocketListenerParameters With {.PortNumber = port}, AddressOf AcceptPrompt)
        listener.StartServer()
        Try
            Dim card As DeviceResponse = Exchange(port, DeviceRequestType.Input, DeviceType.CashierDisplay, CommandType.CardNumber, "Enter card number")
            Assert.Equal(RequestResultType1.Failure, card.OverallResult)
        Finally
            listener.StopServer()
        End Try
    End Sub

    ' The processor of the client's screens in IFSF mode, against the server: a sale whose product
    ' litres are not a number is refused at once, with nothing sent.
    <Fact>
    Public Sub SocketProcessorRefusesASaleWhoseProductCannotBeRead()
        Dim config As GuardianConfig = Nothing
        GuardianConfigConstants.LoadGuardianConfig(config, _drive)
        Dim sale As New Zenvito.Library.TransactionData.TransactionInfo With {.TransType = Zenvito.Library.TransactionData.TransactionInfo.TransactionType.Sale, .TransactionAmount = "1250"}
        sale.FuelProductInfo.AddSingleTransactionProduct("1", 1250, "ten")

        ' The processor returns 1 without HandleRequest ever being called, so no screen was shown.
        Assert.Equal(1, RunSocketProcessor(config, sale))
        Assert.Empty(_handled)
    End Sub

    ' A server that takes the card request and closes the connection without an answer fails the
    ' sale instead of leaving it waiting for ever.
    <Fact>
    Public Sub SocketProcessorFailsASaleWhoseServerClosesTheConnection()
        Dim config As GuardianConfig = Nothing
        GuardianConfigConstants.LoadGuardianConfig(config, _drive)
        ' A plain TCP listener plays a server that accepts the connection and then hangs up.
        Dim server As New TcpListener(IPAddress.Loopback, FreePort())
        server.Start()
        config.ClientConfig.ServerPort = CType(server.LocalEndpoint, IPEndPoint).Port
        Dim closer = Threading.Tasks.Task.Run(Sub()
                                                  Using client As TcpClient = server.AcceptTcpClient()
                                                      ' Reads up to 8192 bytes of the card request; the
                                                      ' Using block then closes the connection without
                                                      ' replying.
                                                      client.GetStream().Read(New Byte(8191) {}, 0, 8192)
                                                  End Using
                                              End Sub)
        Dim sale As New Zenvito.Library.TransactionData.TransactionInfo With {.TransType = Zenvito.Library.TransactionData.TransactionInfo.TransactionType.Sale, .TransactionAmount = "1250"}

        Assert.Equal(1, RunSocketProcessor(config, sale))
        ' The closer must have finished, which shows the processor connected and sent its request
        ' before failing.
        Assert.True(closer.Wait(10000))
        server.Stop()
    End Sub

    ' A sale whose server cannot be reached fails and frees the prompt listener's port for the next one.
    <Fact>
    Public Sub SocketProcessorFailsASaleWhoseServerIsNotListeningAndFreesItsListenerPort()
        Dim config As GuardianConfig = Nothing
        GuardianConfigConstants.LoadGuardianConfig(config, _drive)
        ' FreePort released this port, so nothing is listening there.
        config.ClientConfig.ServerPort = FreePort()
        Dim sale As New Zenvito.Library.TransactionData.TransactionInfo With {.TransType = Zenvito.Library.TransactionData.TransactionInfo.TransactionType.Sale, .TransactionAmount = "1250"}

        Assert.Equal(1, RunSocketProcessor(config, sale))
        ' Binding the client's prompt ListenerPort would throw a SocketException if the failed
        ' sale still held it.
        Dim listener As New TcpListener(IPAddress.Any, config.ClientConfig.ListenerPort)
        listener.Start()
        listener.Stop()
    End Sub

    ' Runs a sale through the client's socket processor, which must end within 30 s.
    Private Function RunSocketProcessor(config As GuardianConfig, sale As Zenvito.Library.TransactionData.TransactionInfo) As Integer
        ' Looked up by name through reflection; the processor is built from the screen handler, a
        ' blank till and config, in that order.
        Dim processorType As Type = GetType(TransactionHook).Assembly.GetType("Zenvito.Library.GuardianClient.SocketGuardianProcessor")
        Dim processor As Object = Activator.CreateInstance(processorType, {New Zenvito.Library.GuardianServer.GuardianServerUtils.HandleDeviceRequest(AddressOf HandleRequest), New Zenvito.Library.TransactionData.TillInformation, config})
        ' ProcessTransaction runs on a pool thread, so a hang is caught by the wait instead of
        ' stalling the whole run; its second argument here is False.
        Dim run = Threading.Tasks.Task.Run(Function() CInt(processorType.GetMethod("ProcessTransaction").Invoke(processor, {sale, False})))
        Assert.True(run.Wait(30000))
        ' Result rethrows any exception from the run, wrapped in an AggregateException.
        Return run.Result
    End Function

    <Fact>
    Public Sub ClientIFSFHandlerStopsReadingFromAConnectionThatIsClosed()
        Dim port As Integer = FreePort()
        Dim server As New TcpListener(IPAddress.Loopback, port)
        server.Start()
        Dim device As New Device(New SocketDeviceParameters With {.RemoteIpAddress = "127.0.0.1", .RemotePortNumber = port}, Nothing)
        ' Configure has to come before Connect; the device then acts as a client socket to the
        ' listener.
        device.Configure()
        device.Connect()
        ' The server side is closed at once, so the handler's first read meets the end of the
        ' stream.
        server.AcceptTcpClient().Close()
        Dim handler As New ClientIFSFHandler(New ClientIFSFParameters With {.ReadPacketTimeout = 3000}, device, AddressOf HandleRequest)

        ' StartReading must return within 10 s rather than keep looping on the dead connection.
        Assert.True(Threading.Tasks.Task.Run(AddressOf handler.StartReading).Wait(10000))
        server.Stop()
    End Sub

    ''' <summary>Sends one DeviceRequest as the server does and reads the client's DeviceResponse.</summary>
    Private Shared Function Exchange(port As Integer, type As DeviceRequestType, target As DeviceType, command As CommandType?, ParamArray lines() As String) As DeviceResponse
        ' The request is built the way the server builds it: sender GuardianServer, and one output
        ' with a text line for each argument.
        Dim request As New DeviceRequest With {.RequestType = type, .ApplicationSender = "GuardianServer", .WorkstationID = "1", .RequestID = "1",
            .Output = {New DeviceRequestOutput With {.OutDeviceTarget = target, .TextLine = lines.Select(Function(l) New DeviceRequestOutputTextLine With {.Value = l}).ToArray}}}
        ' Only input requests carry a command, and its Length is 0.
        If command.HasValue Then request.Input = New DeviceRequestInput With {.Command = New DeviceRequestInputCommand With {.Value = command.Value, .Length = "0"}}
        Dim utils As New IFSFUtils
        ' CreateXMLFromObject leaves the serialized packet in ResponseXML, which is sent
        ' unchanged.
        utils.CreateXMLFromObject(request, "DeviceRequest")
        Using client As New TcpClient("127.0.0.1", port)
            Dim bytes() As Byte = Encoding.UTF8.GetBytes(utils.ResponseXML)
            client.GetStream().Write(bytes, 0, bytes.Length)
            Dim text As New StringBuilder, buffer(8191) As Byte
            ' A read that waits longer than 30 s throws instead of blocking the test.
            client.GetStream().ReadTimeout = 30000
            ' Reads until the text ends with the closing DeviceResponse tag; a zero-byte read
            ' means the client closed the connection first.
            While Not text.ToString.TrimEnd.EndsWith("</DeviceResponse>")
                Dim count As Integer = client.GetStream().Read(buffer, 0, buffer.Length)
                If count = 0 Then Exit While
                text.Append(Encoding.UTF8.GetString(buffer, 0, count))
            End While
            ' BreakoutPacket returns 0 when the packet parsed, and DeserializedObject then holds
            ' the DeviceResponse.
            Assert.Equal(0, utils.BreakoutPacket(text.ToString))
        End Using
        Return CType(utils.DeserializedObject, DeviceResponse)
    End Function

End Class
