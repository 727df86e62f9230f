Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml
Imports Xunit
Imports Zenvito.Library.Common
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.GuardianServer
Imports Zenvito.Library
Imports Zenvito.Library.IfsfPacket
Imports Zenvito.Library.TransactionData

''' <summary>
''' A till for the Guardian server's tests: a drive folder holding the shipped configuration (its
''' ports moved to free ones, the schemas and simulator test cases of this build), a listener that
''' answers the server's DeviceRequests, and IFSF requests sent to the server's port. The socket
''' read loops call Application.DoEvents: run with DISPLAY set (Xvfb).
''' </summary>
Public Class GuardianTill
    Implements IDisposable

    ''' <summary>
    ''' Drive ends with a directory separator, so file names can be appended to it directly, and
    ''' LoadConfig hands it on as DefaultDrive.
    ''' </summary>
    Public ReadOnly Drive As String = Path.Combine(Path.GetTempPath(), "guardian-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
    ''' <summary>
    ''' This is the server's IFSF port. It is written into the configuration as ListenerPort and
    ''' dialled by Send.
    ''' </summary>
    Public ReadOnly ServerPort As Integer = FreePort()
    ''' <summary>
    ''' Holds every DeviceRequest the till has received, in arrival order. The answering thread adds
    ''' to it under a lock on the list, and PromptTexts reads under the same lock.
    ''' </summary>
    Public ReadOnly Prompts As New List(Of DeviceRequest)
    ''' <summary>The till's answer to a prompt: the text typed, "Y"/"N" for a question.</summary>
    Public Answer As Func(Of DeviceRequest, String) = Function(request) "Y"
    ''' <summary>
    ''' Port 0 lets the system pick a free port. The number is read after Start and written as
    ''' DeviceRequestPort, so the server sends its prompts here.
    ''' </summary>
    Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 0)
    ''' <summary>
    ''' Dispose clears this flag so the answering loop ends and swallows the exception thrown by its
    ''' stopped listener.
    ''' </summary>
    Private _running As Boolean = True

    ''' <summary>
    ''' Order matters. The folders and the copied configuration must exist before SetConfig edits
    ''' GuardianConfig.xml, and the listener must be started before its port can be read. The
    ''' answering thread starts last, once the port is in the file.
    ''' </summary>
    Public Sub New()
        Dim config As String = Path.Combine(Drive, "norsato", "guardian", "config")
        Directory.CreateDirectory(config)
        For Each folder As String In {"logfiles", "receipts", "reports"}
            Directory.CreateDirectory(Path.Combine(Drive, "norsato", "guardian", folder))
        Next
        For Each shipped As String In Directory.GetFiles(Path.Combine(Bin, "norsato", "guardian", "config"))
            File.Copy(shipped, Path.Combine(config, Path.GetFileName(shipped)))
        Next
        _listener.Start()
        ' ReadPacketTimeout becomes 3000, and XsdLocation becomes the output's Schemas folder with
        ' a trailing separator.
        SetConfig("ServerConfig/ListenerPort", ServerPort.ToString, "ServerConfig/DeviceRequestPort", CType(_listener.LocalEndpoint, IPEndPoint).Port.ToString,
            "ServerConfig/XsdLocation", Path.Combine(Bin, "Schemas") & Path.DirectorySeparatorChar, "ServerConfig/ReadPacketTimeout", "3000")
        ' A background thread does not keep the test process alive if Dispose is never reached.
        Dim thread As New Threading.Thread(AddressOf AnswerPrompts) With {.IsBackground = True}
        thread.Start()
    End Sub

    ''' <summary>
    ''' The test output folder, which holds the shipped configuration, the Schemas folder and the
    ''' TestCases folder.
    ''' </summary>
    Public Shared ReadOnly Property Bin As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' Binding port 0 and stopping at once returns a port number the system just handed out, which
    ''' is free again when the function returns.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    ''' <summary>Sets GuardianConfig.xml values, given as pairs of a path below the root and a value.</summary>
    Public Sub SetConfig(ParamArray pairs() As String)
        Dim file As String = Path.Combine(Drive, "norsato", "guardian", "config", "GuardianConfig.xml")
        Dim doc As New XmlDocument
        doc.Load(file)
        For i As Integer = 0 To pairs.Length - 1 Step 2
            doc.SelectSingleNode("GuardianConfig/" & pairs(i)).InnerText = pairs(i + 1)
        Next
        doc.Save(file)
    End Sub

    ''' <summary>
    ''' After loading, DefaultDrive is overwritten with Drive (separator included), so the server
    ''' works inside this till's folder.
    ''' </summary>
    Public Function LoadConfig() As GuardianConfig
        Dim config As GuardianConfig = Nothing
        Assert.Equal(0, GuardianConfigConstants.LoadGuardianConfig(config, Drive))
        config.AdminConfig.DefaultDrive = Drive
        Return config
    End Function

    ''' <summary>A simulator test case shipped with 015, by name.</summary>
    Public Shared Function TestCase(name As String) As String
        ' A rooted name wins in Path.Combine, so a full path such as the drive's "Cashback"
        ' becomes that path plus ".xml". Tests use this to point at test cases they wrote
        ' themselves.
        Return Path.Combine(Bin, "TestCases", name & ".xml")
    End Function

    ''' <summary>
    ''' Each connection carries exactly one request. It is read up to &lt;/DeviceRequest&gt;,
    ''' recorded, answered with Success echoing its RequestType and RequestID, and then closed.
    ''' </summary>
    Private Sub AnswerPrompts()
        While _running
            Try
                Using client As TcpClient = _listener.AcceptTcpClient()
                    Dim stream As NetworkStream = client.GetStream()
                    Dim request As DeviceRequest = CType(Read(stream, "</DeviceRequest>"), DeviceRequest)
                    SyncLock Prompts
                        Prompts.Add(request)
                    End SyncLock
                    Dim response As New DeviceResponse With {.RequestType = request.RequestType, .ApplicationSender = "POS", .WorkstationID = "1",
                        .RequestID = request.RequestID, .OverallResult = RequestResultType1.Success}
                    ' Only a request with an Input part gets an answer text; any other request
                    ' gets just the success response.
                    If request.Input IsNot Nothing Then
                        Dim text As String = Answer(request)
                        ' InBoolean is true only for "Y". InNumber is filled when the text parses
                        ' as a decimal: "1230" gives InNumber 1230 with InNumberSpecified set,
                        ' while "Y" leaves it unset.
                        Dim value As New InputValueType With {.InString = text, .InBoolean = (text = "Y")}
                        If Decimal.TryParse(text, value.InNumber) Then value.InNumberSpecified = True
                        response.Input = New DeviceResponseInput With {.InDeviceTarget = DeviceType.PosDevice, .InResult = RequestResultType1.Success, .InputValue = value}
                    End If
                    Write(stream, response, "DeviceResponse")
                    Threading.Thread.Sleep(100)
                End Using
            Catch ex As Exception When Not _running
            Catch ex As Exception
            End Try
        End While
    End Sub

    ''' <summary>The texts of the prompts shown on the till so far.</summary>
    Public Function PromptTexts() As String
        SyncLock Prompts
            ' Every text line of every output of every prompt is joined with "|". Prompts with
            ' lines "A", "B" and "C" give "A|B|C" for Contains checks.
            Return String.Join("|", Prompts.SelectMany(Function(p) p.Output.SelectMany(Function(o) o.TextLine.Select(Function(t) t.Value))))
        End SyncLock
    End Function

    ''' <summary>
    ''' The message is serialised with the schema name as its root and sent as raw UTF-8 with no
    ''' length prefix, unlike the four-byte framing used by the Android PED below.
    ''' </summary>
    Private Shared Sub Write(stream As NetworkStream, message As Object, schema As String)
        Dim utils As New IFSFUtils
        utils.CreateXMLFromObject(message, schema)
        Dim bytes() As Byte = Encoding.UTF8.GetBytes(utils.ResponseXML)
        stream.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>Reads one message up to its closing tag; Nothing when none comes within the time.</summary>
    Private Shared Function Read(stream As NetworkStream, closingTag As String, Optional seconds As Integer = 60) As Object
        Dim text As New StringBuilder
        Dim buffer(8191) As Byte
        stream.ReadTimeout = seconds * 1000
        Try
            ' Chunks are appended until the text, ignoring trailing whitespace, ends with the
            ' closing tag. A Read of 0 bytes means the peer closed the connection.
            While Not text.ToString.TrimEnd.EndsWith(closingTag)
                Dim count As Integer = stream.Read(buffer, 0, buffer.Length)
                If count = 0 Then Exit While
                text.Append(Encoding.UTF8.GetString(buffer, 0, count))
            End While
        Catch ex As IOException
        End Try
        If Not text.ToString.TrimEnd.EndsWith(closingTag) Then Return Nothing
        Dim utils As New IFSFUtils
        ' A message that arrived whole must also parse, so BreakoutPacket has to return 0.
        Assert.Equal(0, utils.BreakoutPacket(text.ToString))
        Return utils.DeserializedObject
    End Function

    ''' <summary>Sends one request on a new connection and reads the answer of the given root.</summary>
    Public Function Send(request As Object, schema As String, Optional seconds As Integer = 60) As Object
        ' Each request uses a new connection. A CardRequest is answered under CardServiceResponse;
        ' any other schema is answered under ServiceResponse.
        Using client As New TcpClient("127.0.0.1", ServerPort)
            Write(client.GetStream(), request, schema)
            Return Read(client.GetStream(), If(schema = "CardRequest", "</CardServiceResponse>", "</ServiceResponse>"), seconds)
        End Using
    End Function

    ''' <summary>A card request: with POSdata the card is keyed (on the till), without it read at the PED.</summary>
    Public Function Card(type As CardRequestType, amount As Decimal, Optional scenario As String = "Approve", Optional refNo As String = "", Optional cashback As Decimal = 0, Optional keyed As Boolean = False, Optional seconds As Integer = 60) As CardServiceResponse
        ' RequestID carries the clock ticks so requests in one test differ. The scenario becomes
        ' the test case path, and refNo and cashback travel in PrivateData.
        Dim request As New CardServiceRequest With {.RequestType = type, .ApplicationSender = "POS", .WorkstationID = "1", .POPID = "1", .RequestID = "POS-" & Now.Ticks,
            .TotalAmount = New CardServiceRequestTotalAmount With {.Value = amount},
            .PrivateData = New CardServiceRequestPrivateData With {.TestCaseId = TestCase(scenario), .TransactionRefNo = refNo, .CashbackAmount = cashback}}
        ' POSdata marks the card as keyed on the till; without it the card is read at the PED.
        If keyed Then request.POSdata = New CardServiceRequestPOSdata With {.POSTimeStamp = Now}
        Return CType(Send(request, "CardRequest", seconds:=seconds), CardServiceResponse)
    End Function

    Public Function Service(type As ServiceRequestType) As ServiceResponse
        Dim request As New ServiceRequest With {.RequestType = type, .ApplicationSender = "POS", .WorkstationID = "1", .RequestID = "9",
            .POSdata = New ServiceRequestPOSdata With {.POSTimeStamp = Now}}
        Return CType(Send(request, "ServiceRequest"), ServiceResponse)
    End Function

    ''' <summary>The stand-in switch on a free port, named in the configuration's PrClientConfig.xml as the
    ''' switch and as the terminal (PED), and the client activated with it (its RSA key in prkeyfile.xml),
    ''' as the configuration tools leave it.</summary>
    Public Function StartSwitch() As PayRouterSwitch.SwitchServer
        Dim settings As New PayRouterSwitch.SwitchSettings()
        settings.AddMerchant("1001", "1", "secret")
        ' The key is the merchant and client ids joined by a colon, matching the ids passed to
        ' GenerateEncryptionKeyFile.
        settings.ActivationCodes("1001:1") = "ACT-1"
        Dim switch As New PayRouterSwitch.SwitchServer(settings)
        switch.Start()
        Dim folder As String = Path.Combine(Drive, "norsato", "guardian", "config") & Path.DirectorySeparatorChar
        Dim doc As New XmlDocument
        doc.Load(folder & "PrClientConfig.xml")
        ' The switch serves both as the PayRouter link and as the SMARTMANAGER terminal, so both
        ' ports point at it.
        doc.SelectSingleNode("//TCPIPCOMMUNICATIONS/PortNo1").InnerText = switch.Port.ToString
        doc.SelectSingleNode("//SMARTMANAGER/PortNo").InnerText = switch.Port.ToString
        ' An ENCRYPTION section with a KeyFileLocation is added under the root so the loop below
        ' can set it.
        doc.DocumentElement.AppendChild(doc.CreateElement("ENCRYPTION")).AppendChild(doc.CreateElement("KeyFileLocation"))
        ' The key file, the SMARTMANAGER files and the log all go to the config folder, so a
        ' test's files stay inside its drive.
        For Each setting As String In {"ENCRYPTION/KeyFileLocation", "SMARTMANAGER/ConfigFileLocation", "SMARTMANAGER/TransFileLocation", "LOGFILEINFO/FilePath"}
            doc.SelectSingleNode("//" & setting).InnerText = folder
        Next
        doc.SelectSingleNode("//LOGFILEINFO").AppendChild(doc.CreateElement("FileName")).InnerText = "PRClient.log"
        ' Each logged-in processor's idle timer ticks on the thread that pumps messages, here the test thread,
        ' and its read nests inside whatever read runs there: the idle reads are kept short.
        doc.SelectSingleNode("//TIMEOUTSANDATTEMPTS/PingTimeout").InnerText = "1"
        doc.Save(folder & "PrClientConfig.xml")
        ' An empty PRKeyFile root is in place before the key is generated.
        File.WriteAllText(folder & "prkeyfile.xml", "<PRKeyFile />")
        Dim parameters As New PrClient.PRClientParms
        parameters.SetSettingsFromConfigFile(folder, "PrClientConfig.xml")
        Assert.Equal(0, New PrClient.PRClientSession().GenerateEncryptionKeyFile(parameters, "1001", "1", "ACT-1"))
        ' Simulation is switched off so requests go to the switch, and KeyCardOnTill makes the
        ' till's prompts supply the card.
        SetConfig("AdminConfig/SimulationMode", "false", "ServerConfig/KeyCardOnTill", "true")
        Return switch
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' _running is cleared first so that the exception AcceptTcpClient raises when the listener
        ' stops is swallowed and the loop ends.
        _running = False
        _listener.Stop()
        Try
            ' A file still held open makes deletion throw IOException, which is ignored, so the
            ' folder can remain.
            Directory.Delete(Drive, True)
        Catch ex As IOException
        End Try
    End Sub

End Class

' The Guardian server (027) on loopback, as the service starts it, against the simulator (015),
' the stand-in switch (stubs/PayRouterSwitch) and the retail cloud stand-in (stubs/RetailCloudEndpoint).
Public Class GuardianServerTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own till, drive and ports,
    ''' and Dispose runs after it.
    ''' </summary>
    Private ReadOnly _till As New GuardianTill()
    Private _server As GuardianServer

    ''' <summary>
    ''' The configuration is read when the server is built, so any SetConfig call must come before
    ''' this.
    ''' </summary>
    Private Sub StartServer()
        _server = New GuardianServer(_till.LoadConfig())
        _server.StartTCPListener()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _server IsNot Nothing Then _server.StopTCPListener()
        _till.Dispose()
    End Sub

    Private Function StartSwitch() As PayRouterSwitch.SwitchServer
        ' KeyedCard answers the card number, expiry and CV2 prompts the till receives once
        ' KeyCardOnTill is on.
        _till.Answer = AddressOf KeyedCard
        Return _till.StartSwitch()
    End Function

    ''' <summary>The till operator keys a card, its expiry and CV2, and accepts the rest.</summary>
    Private Function KeyedCard(prompt As DeviceRequest) As String
        ' Only the first text line of the first output is checked, upper-cased. "Enter expiry
        ' date" yields "1230", and any prompt naming neither card number, expiry nor CV2 gets "Y".
        Dim text As String = prompt.Output(0).TextLine(0).Value.ToUpper
        Return If(text.Contains("CARD NUMBER"), "4111111111111111", If(text.Contains("EXPIRY"), "1230", If(text.Contains("CV2"), "123", "Y")))
    End Function

    <Fact>
    Public Sub PayRouterPurchaseIsVoidedAndReported()
        Dim switch As PayRouterSwitch.SwitchServer = StartSwitch()
        Try
            StartServer()
            Dim purchase As CardServiceResponse = _till.Card(CardRequestType.Purchase, 12.5D, keyed:=True)
            Assert.Equal(RequestResultType.Success, purchase.OverallResult)
            Assert.Equal("VISA", purchase.Tender.Authorization.CardCircuit)
            Dim refNo As String = purchase.Tender.Authorization.TransactionRefNo
            ' The reference the till received identifies exactly one ledger transaction, and the
            ' purchase left it captured.
            Assert.True(switch.Ledger.Transactions().Single(Function(t) t.RefNo.ToString = refNo).Captured)
            _till.Card(CardRequestType.Purchase, 7.25D, keyed:=True)

            Dim report As ServiceResponse = _till.Service(ServiceRequestType.XReport)
            Assert.Equal(RequestResultType.Success, report.OverallResult)
            ' Single requires both purchases to fall under one card circuit total: 12.50 plus 7.25
            ' gives 1975 over 2 payments.
            Dim visa As ServiceResponseReconciliationTotalAmount = report.Reconciliation.TotalAmount.Single()
            Assert.Equal(1975D, visa.Value) ' minor units, as the report totals are kept
            Assert.Equal("2", visa.NumberPayments)

            Dim void As CardServiceResponse = _till.Card(CardRequestType.PaymentVoid, 0, refNo:=refNo)
            Assert.Equal(RequestResultType.Success, void.OverallResult)
            ' Voiding by reference cancels that same ledger transaction.
            Assert.True(switch.Ledger.Transactions().Single(Function(t) t.RefNo.ToString = refNo).Cancelled)

            report = _till.Service(ServiceRequestType.ZReport)
            Assert.Equal(RequestResultType.Success, report.OverallResult)
            ' After the void only the 7.25 purchase counts, so the Z report total is 725.
            Assert.Equal(725D, report.Reconciliation.TotalAmount.Single().Value)
            ' Running the Z report leaves at least one file in the reports folder.
            Assert.NotEmpty(Directory.GetFiles(Path.Combine(_till.Drive, "norsato", "guardian", "reports")))
        Finally
            switch.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub CloudPurchaseIsApproved()
        Using cloud As New RetailCloudEndpoint.RetailCloudEndpoint()
            cloud.Start()
            Dim json As String = Path.Combine(_till.Drive, "norsato", "guardian", "config", "CloudPayRouterConfiguration.json")
            ' The copied JSON names a fixed local endpoint. That exact text is replaced with the
            ' running endpoint's Url, so the file must contain it unchanged.
            File.WriteAllText(json, File.ReadAllText(json).Replace("http://127.0.0.1:8701/", cloud.Url))
            ' The configuration mode is given by its display text. With UseRetailCloud on and
            ' simulation off, the purchase goes to the cloud endpoint, with the card read at the
            ' PED.
            _till.SetConfig("AdminConfig/SimulationMode", "false", "AdminConfig/UseRetailCloud", "true", "ServerConfig/ConfigurationMode", "Semi Integrated (TCPIP) (Rendered Receipts)")
            StartServer()
            Dim response As CardServiceResponse = _till.Card(CardRequestType.Purchase, 12.5D)
            Assert.Equal(RequestResultType.Success, response.OverallResult)
        End Using
    End Sub

    <Fact>
    Public Sub FuelBalanceEnquiryIsAnswered()
        StartServer()
        ' The amount is 0, and the response keeps the FuelBalanceEnquiry type.
        Dim response As CardServiceResponse = _till.Card(CardRequestType.FuelBalanceEnquiry, 0)
        Assert.Equal(RequestResultType.Success, response.OverallResult)
        Assert.Equal(CardRequestType.FuelBalanceEnquiry, response.RequestType)
        Assert.Equal("VISA", response.Tender.Authorization.CardCircuit)
    End Sub

    <Fact>
    Public Sub UnknownAndMalformedRequestsGetNoAnswer()
        StartServer()
        ' A request type the server does not handle gets no answer within 5 seconds, so Read
        ' returns Nothing.
        Assert.Null(_till.Card(CardRequestType.TicketReprint, 1D, seconds:=5))
        Using client As New TcpClient("127.0.0.1", _till.ServerPort)
            Dim bytes() As Byte = Encoding.UTF8.GetBytes("<?xml version=""1.0""?><CardServiceRequest RequestType=""Bogus"">")
            client.GetStream().Write(bytes, 0, bytes.Length)
            client.GetStream().ReadTimeout = 5000
            ' Within the 5-second ReadTimeout the server neither answers nor closes the
            ' connection. Read throws IOException on a timeout, whereas a closed connection would
            ' make it return 0.
            Assert.Throws(Of IOException)(Function() client.GetStream().Read(bytes, 0, bytes.Length))
        End Using
        ' The server still serves a normal purchase after both bad requests.
        Assert.Equal(RequestResultType.Success, _till.Card(CardRequestType.Purchase, 1D).OverallResult)
    End Sub

    ''' <summary>A plain stand-in for the Android PED: it answers one CardServiceRequest (4-byte length
    ''' framed, as the server sends it) with an approval for the amount asked.</summary>
    Private Shared Sub AnswerAsAndroidPed(listener As TcpListener, seen As List(Of CardServiceRequest))
        Using client As TcpClient = listener.AcceptTcpClient()
            Dim stream As NetworkStream = client.GetStream()
            Dim header(3) As Byte
            ' The first two header bytes are ignored, and bytes 2 and 3 give the body length high
            ' byte first. For example, 1 and 44 mean 1*256+44 = 300 bytes, so a body holds at most
            ' 65535.
            stream.Read(header, 0, 4)
            ' A VB array bound is its last index, so the "- 1" gives exactly the length read from
            ' the header.
            Dim body(header(2) * 256 + header(3) - 1) As Byte
            Dim read As Integer = 0
            ' Reading loops because a single Read may return only part of the body.
            While read < body.Length
                read += stream.Read(body, read, body.Length - read)
            End While
            Dim utils As New IFSFUtils
            utils.BreakoutPacket(Encoding.UTF8.GetString(body))
            Dim request As CardServiceRequest = CType(utils.DeserializedObject, CardServiceRequest)
            seen.Add(request)
            Dim response As New CardServiceResponse With {.RequestType = request.RequestType, .RequestID = request.RequestID, .OverallResult = RequestResultType.Success,
                .Terminal = New CardServiceResponseTerminal With {.TerminalID = "PED1"},
                .Tender = New CardServiceResponseTender With {.TotalAmount = New CardServiceResponseTenderTotalAmount With {.Value = request.TotalAmount.Value},
                    .Authorization = New CardServiceResponseTenderAuthorization With {.ApprovalCode = "654321", .TransactionRefNo = "42", .CardCircuit = "VISA",
                        .CardPAN = "0119", .PanIIN = "476173", .MethodOfPay = "Tap", .ResponseCode = "A"}}}
            utils.CreateXMLFromObject(response, "CardResponse")
            Dim answer() As Byte = Encoding.UTF8.GetBytes(utils.ResponseXML)
            ' The answer gets the same framing: a 300-byte body is prefixed with 0, 0, 1, 44.
            Dim framed() As Byte = New Byte() {0, 0, CByte(answer.Length \ 256), CByte(answer.Length Mod 256)}.Concat(answer).ToArray()
            stream.Write(framed, 0, framed.Length)
            Threading.Thread.Sleep(500)
        End Using
    End Sub

    <Fact>
    Public Sub AndroidPedAnswersThePurchase()
        Dim ped As New TcpListener(IPAddress.Loopback, 0)
        ped.Start()
        Dim seen As New List(Of CardServiceRequest)
        Dim pedThread As New Threading.Thread(Sub() AnswerAsAndroidPed(ped, seen)) With {.IsBackground = True}
        pedThread.Start()
        Try
            ' Setting the device to Android and ChipAndPinPort to this listener sends the card
            ' request here. GuardianListenerPort gets a free port of its own, and ClientConfig
            ' XsdLocation gets the Schemas folder.
            _till.SetConfig("ServerConfig/ChipAndPinDevice", "Android", "ServerConfig/ChipAndPinPort", CType(ped.LocalEndpoint, IPEndPoint).Port.ToString,
                "ServerConfig/GuardianListenerPort", GuardianTill.FreePort().ToString, "ClientConfig/XsdLocation", Path.Combine(GuardianTill.Bin, "Schemas"))
            StartServer()
            Dim response As CardServiceResponse = _till.Card(CardRequestType.Purchase, 12.5D)
            ' The PED sees the amount as "12.5", the text of the 12.5D the till sent. Its approval
            ' code and reference come back to the till unchanged.
            Assert.Equal("12.5", seen.Single().TotalAmount.Value)
            Assert.Equal(RequestResultType.Success, response.OverallResult)
            Assert.Equal("654321", response.Tender.Authorization.ApprovalCode)
            Assert.Equal("42", response.Tender.Authorization.TransactionRefNo)
        Finally
            ped.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub DeclineReferralRejectionAndCashbackAreAnswered()
        ' With referrals handled on the PED, the Referral scenario ends approved once the till
        ' answers its question with "Y".
        _till.SetConfig("ServerConfig/ReferralHandling", "ON_PED")
        StartServer()
        Dim response As CardServiceResponse = _till.Card(CardRequestType.Purchase, 10D, "Decline")
        Assert.Equal(RequestResultType.Failure, response.OverallResult)
        ' The Decline scenario fails the purchase with response code "C".
        Assert.Equal("C", response.Tender.Authorization.ResponseCode)

        response = _till.Card(CardRequestType.Purchase, 10D, "Referral")
        Assert.Equal(RequestResultType.Success, response.OverallResult)
        Assert.Equal("654321", response.Tender.Authorization.ApprovalCode)

        ' A new Answer applies from the next prompt the listener gets. Answering "N" to the
        ' default scenario's question fails the purchase.
        _till.Answer = Function(prompt) "N"
        response = _till.Card(CardRequestType.Purchase, 10D)
        Assert.Equal(RequestResultType.Failure, response.OverallResult)

        _till.Answer = Function(prompt) "Y"
        response = _till.Card(CardRequestType.Purchase, 50D, cashback:=20D)
        Assert.Equal(RequestResultType.Success, response.OverallResult)
        ' A purchase with cashback comes back as CashWithdrawal. The tender total is the 50 asked
        ' less the 20 cashback, "30.00", with "20.00" as its cashback.
        Assert.Equal(CardRequestType.CashWithdrawal, response.RequestType)
        Assert.Equal("30.00", response.Tender.TotalAmount.Value)
        Assert.Equal("20.00", response.Tender.TotalAmount.CashBackAmount)
    End Sub

    ''' <summary>The till in the host's process, for the engines called directly: it keys a card, accepts
    ''' every question but a card based tax free refund, keeps the receipts printed and offers the split
    ''' tenders in _tendersToOffer.</summary>
    Private ReadOnly _printed As New List(Of String)
    ''' <summary>
    ''' Amount texts, offered one per split-tender entry request in the order they were queued.
    ''' </summary>
    Private ReadOnly _tendersToOffer As New Queue(Of String)

    ''' <summary>
    ''' Called for each device request of the engines under test; the request is changed in place
    ''' and also returned.
    ''' </summary>
    Private Function TillHandler(ByRef request As RequestDetails) As RequestDetails
        If request.TypeofRequest = RequestConstants.RequestType.SplitTenderentry AndAlso _tendersToOffer.Count > 0 Then
            ' Each offered tender gets the next ID after the tenders already present, so the first
            ' is "1" and the second "2". Once the queue is empty, no tender is added.
            request.Tenders.Add(New RequestConstants.Tender With {.ID = CStr(request.Tenders.Count + 1), .Amount = _tendersToOffer.Dequeue(), .TransactionInProgress = True})
        ElseIf request.TypeofRequest = RequestConstants.RequestType.PrintReceipt Then
            _printed.Add(String.Join(vbLf, request.ReceiptTextLines))
        End If
        Dim text As String = request.Message.ToUpper
        ' Card number, expiry and CV2 prompts get keyed values; any other prompt gets an empty
        ' text. Every question is answered Yes except one naming CARD BASED.
        request.ReturnValue = If(text.Contains("CARD NUMBER"), "4111111111111111", If(text.Contains("EXPIRY"), "1230", If(text.Contains("CV2"), "123", "")))
        request.QuestionResponse = If(text.Contains("CARD BASED"), RequestConstants.SecurityAnswerResponse.No, RequestConstants.SecurityAnswerResponse.Yes)
        ' Every request is reported handled and sent, so no engine step fails for lack of an
        ' answer from the till.
        request.Success = True
        request.RequestSuccessfullySent = True
        Return request
    End Function

    Private Shared Function KeyedSale(amount As String) As TransactionInfo
        ' The amount is passed as text in the engines' form, for example "1250".
        Return New TransactionInfo With {.TransType = TransactionInfo.TransactionType.Sale, .TransMode = TransactionInfo.TransactionMode.KEY,
            .DataEntry = TransactionInfo.DataEntryType.Keyed, .CardNumber = "4111111111111111", .ExpiryDate = "1230", .CurrencyCode = "EUR", .TransactionAmount = amount}
    End Function

    <Fact>
    Public Sub NonGuiSaleIsVoidedLookedUpAndReprinted()
        Dim switch As PayRouterSwitch.SwitchServer = StartSwitch()
        Try
            _till.SetConfig("ServerConfig/PrintReceipts", "1")
            Dim config As GuardianConfig = _till.LoadConfig()
            Dim steps As New NonGuiTransaction(config, config.CommonConfig.TillInformation)
            Assert.Equal(0, steps.StartTransaction())
            Dim sale As TransactionInfo = KeyedSale("1250")
            Assert.Equal(TRANSACTION_RETURNCODE.RETURNCODE_SUCCESS, steps.AuthoriseTransaction(sale))
            Assert.Equal(TransactionInfo.TransactionState.Authorised, sale.CurrentTransactionState)
            ' The step API names a sale by its receipt file: reference, date and time.
            Dim stored As String = Path.GetFileNameWithoutExtension(Directory.GetFiles(config.ServerConfig.ReceiptFileLocation, "*" & sale.TransactionReference & "_*.rcpt").Single())
            ' Confirming with the receipt name captures the transaction at the switch.
            Assert.True(steps.ConfirmTransaction(TRANSACTION_CONFIRMTYPE.CONFIRMTYPE_AUTHORISED, stored, sale.AuthorisationCode, sale))
            Assert.True(switch.Ledger.Transactions().Single().Captured)
            ' Voiding after capture cancels the only ledger transaction.
            Assert.True(steps.VoidTransaction(sale))
            Assert.True(switch.Ledger.Transactions().Single().Cancelled)
            steps.EndTransaction()
            Assert.Equal(GuardianConfigConstants.IntegrationType.IFSF, config.CommonConfig.IntegrationType)

            Dim found As New TransactionInfo With {.TransactionReference = sale.TransactionReference}
            ' The lookup fills the transaction from the stored one by reference alone, bringing
            ' back the authorisation code and amount "1250".
            Assert.Equal(0, New TransactionLookup(config).ProcessRequest(found))
            Assert.Equal(sale.AuthorisationCode, found.AuthorisationCode)
            Assert.Equal("1250", found.TransactionAmount)
            ' DuplicateReceipt prints through TillHandler, with Nothing as its second handler. Two
            ' receipts come out, both marked as duplicates, and the first is the merchant copy.
            Assert.Equal(0, New DuplicateReceipt(AddressOf TillHandler, Nothing, config, config.CommonConfig.TillInformation).ProcessRequest(found))
            Assert.Equal(2, _printed.Count)
            Assert.All(_printed, Sub(receipt) Assert.Contains("DUPLICATE RECEIPT", receipt))
            Assert.Contains("MERCHANT COPY", _printed(0))
        Finally
            switch.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub FuelBalanceEnquiryReadsTheCardInThePedAndItsBalanceAtTheSwitch()
        Dim switch As PayRouterSwitch.SwitchServer = StartSwitch()
        Try
            Dim code As PayRouter.PayRouterProcessor.GiftCardAdminResponseCode, balance As Integer
            ' PayRouterProcessor reads the PrClientConfig.xml that StartSwitch wrote, so it
            ' reaches the same switch with the same key.
            Assert.Equal(MethodReturnCodes.MethodReturnCode.Success, New PayRouter.PayRouterProcessor(False, Path.Combine(_till.Drive, "norsato", "guardian", "config", "PrClientConfig.xml")).GiftCardAdmin(
                "1001", "1", "secret", Nothing, PayRouter.PayRouterProcessor.GiftCardAdminFunction.IssueCard, "6759649826438453", "", "EUR", 4500, "FUEL", code, balance))
            ' ReaderCard sets the card the switch reports as read in the PED; its number is the
            ' card issued above.
            switch.Settings.ReaderCard = "S:6759649826438453:3012"
            StartServer()
            Dim enquiry As CardServiceResponse = _till.Card(CardRequestType.FuelBalanceEnquiry, 0)
            Assert.Equal(RequestResultType.Success, enquiry.OverallResult)
            Assert.Equal(4500D, enquiry.Tender.Authorization.CardBalance)
        Finally
            switch.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub NonGuiCardEnquiryReadsTheCardInThePed()
        Dim switch As PayRouterSwitch.SwitchServer = StartSwitch()
        Try
            switch.Settings.ReaderCard = "D:4111111111111111:3012"
            Dim config As GuardianConfig = _till.LoadConfig()
            Dim steps As New NonGuiTransaction(config, config.CommonConfig.TillInformation)
            Assert.Equal(0, steps.StartTransaction())
            Dim sale As New TransactionInfo With {.TransType = TransactionInfo.TransactionType.Sale, .CurrencyCode = "EUR", .TransactionAmount = "1250"}
            ' Chip-or-swipe entry reads the card the switch reports and fills in the sale's card
            ' number and scheme.
            Assert.Equal(TRANSACTION_RETURNCODE.RETURNCODE_SUCCESS, steps.CardEnquiry(sale, TRANSACTION_DATAENTRY.DATAENTRY_CHIPORSWIPE))
            Assert.Equal("4111111111111111", sale.CardNumber)
            Assert.Equal("VISA", sale.CardScheme)
            steps.EndTransaction()
        Finally
            switch.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub CustomerValidationTokenisesTheCardInThePed()
        Dim switch As PayRouterSwitch.SwitchServer = StartSwitch()
        Try
            switch.Settings.ReaderCard = "C:5555555555554444:3012"
            Dim config As GuardianConfig = _till.LoadConfig()
            Dim check As New TransactionInfo With {.TransType = TransactionInfo.TransactionType.CardValidationCheck,
                .TransMode = TransactionInfo.TransactionMode.CustomerNotPresent, .CurrencyCode = "EUR", .TransactionAmount = "0"}
            ' Validate returns 0, completes the check and fills Token from the card read at the
            ' PED.
            Assert.Equal(0, New CustomerValidation(config, config.CommonConfig.TillInformation).Validate(check, False))
            Assert.Equal(TransactionInfo.TransactionState.Completed, check.CurrentTransactionState)
            Assert.NotEmpty(check.Token)
        Finally
            switch.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub TaxfreeFormIsIssuedForACashRefundAndVoided()
        Dim switch As PayRouterSwitch.SwitchServer = StartSwitch()
        Try
            ' Taxfree provider 1 is chosen, so the form is issued through the switch.
            _till.SetConfig("ServerConfig/TaxfreeProvider", "1")
            Dim config As GuardianConfig = _till.LoadConfig()
            Dim form As New TransactionInfo With {.CurrencyCode = "EUR", .TransactionAmount = "12000"}
            ' The price of 12000 includes VAT at rate "20", so the VAT is 12000 × 20 / 120 = 2000.
            form.TaxFreeProductInfo.AddProductInfo("W1", "WATCH", "20", 1, 12000)
            ' TillHandler answers No to the card-based question, which makes the refund a cash
            ' one.
            Assert.Equal(0, New TaxfreeOperation(AddressOf TillHandler, config, config.CommonConfig.TillInformation, False).ProcessOperation(form, GuardianServerUtils.TaxfreeOperation.IssueNewForm))
            ' The switch records the issued form under merchant 1001 with state "A", and the void
            ' below changes it to "C".
            Assert.Equal("A", switch.Ledger.TaxfreeFormState("1001", form.TaxFreeFormNumber))
            Assert.Equal("1600", form.TaxFreeRefundAmount) ' the VAT of 2000 held in 12000 less a fee of 400

            Assert.Equal(0, New TaxfreeOperation(AddressOf TillHandler, config, config.CommonConfig.TillInformation, False).ProcessOperation(form, GuardianServerUtils.TaxfreeOperation.VoidForm))
            Assert.Equal("C", switch.Ledger.TaxfreeFormState("1001", form.TaxFreeFormNumber))
        Finally
            switch.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub SplitTendersAreAuthorisedAndConfirmedAndTheBatchIsClosed()
        Dim switch As PayRouterSwitch.SwitchServer = StartSwitch()
        Try
            Dim config As GuardianConfig = _till.LoadConfig()
            ' Tenders of 5.00 and 7.50 make up the 1250 total passed to the controller.
            _tendersToOffer.Enqueue("5.00")
            _tendersToOffer.Enqueue("7.50")
            Dim sale As New TransactionInfo With {.TransType = TransactionInfo.TransactionType.Sale, .TransMode = TransactionInfo.TransactionMode.KEY, .CurrencyCode = "EUR"}
            Dim split As New SplitTenderController(AddressOf TillHandler, AddressOf ReceiptHandler, config, sale, config.CommonConfig.TillInformation, 1250, False)
            Assert.Equal(0, split.ProcessSplitTransactions(sale))
            ' The ledger holds 5.00 and 7.50 as 500 and 750, in the order they were offered.
            Assert.Equal({500L, 750L}, switch.Ledger.Transactions().Select(Function(t) t.Sale))
            Assert.All(switch.Ledger.Transactions(), Sub(t) Assert.True(t.Captured))

            ' Closing the batch gives every ledger transaction a batch number above 0.
            Call New RunTask(config).Run(RunTask.GUARDIAN_TASKTYPE.TASK_CLOSEBATCH)
            Assert.All(switch.Ledger.Transactions(), Sub(t) Assert.True(t.BatchNo > 0))
        Finally
            switch.Stop()
        End Try
    End Sub

    Private Sub ReceiptHandler(receiptType As GuardianServerUtils.ReceiptType, receiptData As String, cardNumber As String, signatureVerification As Boolean)
        _printed.Add(receiptData)
    End Sub

    <Fact>
    Public Sub ReceiptsArePickedByStateCopyAndPrintSetting()
        Dim config As New GuardianConfig
        ' 2 Or 32 gives 34. With this setting the merchant authorised copy prints, the customer
        ' authorised copy does not, and the customer declined copy does.
        config.ServerConfig.PrintReceipts = 2 Or 32
        Dim sale As New TransactionInfo With {.TransType = TransactionInfo.TransactionType.Sale, .CurrentTransactionState = TransactionInfo.TransactionState.Authorised}
        ' Passing True as the second argument picks the merchant copy; leaving it out picks the
        ' customer copy for the state.
        Assert.Equal(GuardianServerUtils.ReceiptType.MerchantAuthorised, GuardianServerUtils.GetReceiptType(sale, True))
        Assert.Equal(GuardianServerUtils.ReceiptType.CustomerAuthorised, GuardianServerUtils.GetReceiptType(sale))
        Assert.True(GuardianServerUtils.IsReceiptPrintingRequired(config, sale, GuardianServerUtils.ReceiptType.MerchantAuthorised))
        Assert.False(GuardianServerUtils.IsReceiptPrintingRequired(config, sale, GuardianServerUtils.ReceiptType.CustomerAuthorised))

        sale.CurrentTransactionState = TransactionInfo.TransactionState.Cancelled
        Assert.Equal(GuardianServerUtils.ReceiptType.CustomerCancelled, GuardianServerUtils.GetReceiptType(sale))
        sale.CurrentTransactionState = TransactionInfo.TransactionState.Referred
        ' A referred sale gets the customer declined receipt.
        Assert.Equal(GuardianServerUtils.ReceiptType.CustomerDeclined, GuardianServerUtils.GetReceiptType(sale))
        Assert.True(GuardianServerUtils.IsReceiptPrintingRequired(config, sale, GuardianServerUtils.ReceiptType.CustomerDeclined))

        ' Without the merchant bit a signed sale, or a refund when so set, still prints the merchant copy.
        config.ServerConfig.PrintReceipts = 0
        sale.CustomerVerificationMethod = TransactionInfo.CustomerVerification.CustomerVerifiedBySignature
        Assert.True(GuardianServerUtils.IsReceiptPrintingRequired(config, sale, GuardianServerUtils.ReceiptType.MerchantAuthorised))
        Dim refund As New TransactionInfo With {.TransType = TransactionInfo.TransactionType.Refund}
        ' With setting 0, a refund prints no merchant copy until RefundSigNoMerchantReceipt is
        ' turned on.
        Assert.False(GuardianServerUtils.IsReceiptPrintingRequired(config, refund, GuardianServerUtils.ReceiptType.MerchantAuthorised))
        config.ServerConfig.RefundSigNoMerchantReceipt = True
        Assert.True(GuardianServerUtils.IsReceiptPrintingRequired(config, refund, GuardianServerUtils.ReceiptType.MerchantAuthorised))
        config.ServerConfig.PrintReceipts = 1
        ' With PrintReceipts 1, a refund's customer cancelled copy prints.
        Assert.True(GuardianServerUtils.IsReceiptPrintingRequired(config, refund, GuardianServerUtils.ReceiptType.CustomerCancelled))
    End Sub

    <Fact>
    Public Sub IntegratedListenerAsksTheHostsHandler()
        Dim asked As New List(Of String)
        Dim handler As GuardianServerUtils.HandleDeviceRequest =
            Function(ByRef request As RequestDetails) As RequestDetails
                asked.Add(request.Message)
                ' Any question whose message holds "reject" is answered No, which fails the
                ' purchase.
                request.QuestionResponse = If(request.Message.Contains("reject"), RequestConstants.SecurityAnswerResponse.No, RequestConstants.SecurityAnswerResponse.Yes)
                request.Success = True
                request.RequestSuccessfullySent = True
                Return request
            End Function
        _server = New GuardianServer(_till.LoadConfig(), handler) With {.IsIntegratedListener = True}
        _server.StartTCPListener()
        Dim response As CardServiceResponse = _till.Card(CardRequestType.Purchase, 10D)
        Assert.Contains(asked, Function(message) message.Contains("reject"))
        Assert.Empty(_till.Prompts)
        Assert.Equal(RequestResultType.Failure, response.OverallResult)
    End Sub

    <Fact>
    Public Sub FailedCv2EntryIsNotClearedByTheAddressDigitsPrompt()
        Dim asked As New List(Of String)
        ' CV2 and address digits are both mandatory, and entry fails at the CV2 prompt. The
        ' purchase must then fail without the address digits ever being asked for.
        Dim response As CardServiceResponse = PurchaseEnteringData("<Cv2Number>MANDATORY</Cv2Number><AddressDigits>MANDATORY</AddressDigits>", "CV2", asked)
        Assert.Contains(asked, Function(message) message.Contains("CV2"))
        Assert.DoesNotContain(asked, Function(message) message.Contains("ADDRESS DIGITS"))
        Assert.Equal(RequestResultType.Failure, response.OverallResult)
    End Sub

    <Fact>
    Public Sub ProductRestrictionEnteredAtItsPromptLetsThePurchaseGoOn()
        Dim asked As New List(Of String)
        ' With failedPrompt empty every entry succeeds, and answering the product restriction
        ' prompt with 12 lets the purchase be approved.
        Dim response As CardServiceResponse = PurchaseEnteringData("<ProductRestriction>MANDATORY</ProductRestriction>", "", asked)
        Assert.Contains(asked, Function(message) message.Contains("PRODUCT RESTRICTION"))
        Assert.Equal(RequestResultType.Success, response.OverallResult)
    End Sub

    ' A till that is gone when the cashback amount is to be asked for fails the purchase instead of
    ' being asked again and again; a second ask is answered (no cashback), so a loop still ends.
    <Fact>
    Public Sub CashbackAmountThatCannotBeAskedForFailsThePurchase()
        ' The test case is written in the drive's root. Card passes this rooted path through
        ' TestCase, which only adds ".xml".
        Dim testCase As String = Path.Combine(_till.Drive, "Cashback")
        ' The Approve case is copied with an AllowedTransactionTypes element added right after
        ' CardScheme.
        File.WriteAllText(testCase & ".xml", File.ReadAllText(GuardianTill.TestCase("Approve")).Replace("</CardScheme>", "</CardScheme><AllowedTransactionTypes>65</AllowedTransactionTypes>"))
        ' FIXED_NO_CENT turns cashback on, so the cashback amount is asked for.
        _till.SetConfig("ServerConfig/CashbackEnabled", "FIXED_NO_CENT")
        Dim asked As Integer = 0
        Dim handler As GuardianServerUtils.HandleDeviceRequest =
            Function(ByRef request As RequestDetails) As RequestDetails
                Dim cashback As Boolean = request.DataEntryType = RequestDetails.RequestDetailsDataEntryType.DE_CASHBACK
                If cashback Then asked += 1
                request.QuestionResponse = RequestConstants.SecurityAnswerResponse.Yes
                request.Success = True
                ' The first cashback request reports that it was not sent, while any later one
                ' would report sent. So asked = 1 shows the server gave up after the first
                ' failure.
                request.RequestSuccessfullySent = Not cashback OrElse asked > 1
                Return request
            End Function
        _server = New GuardianServer(_till.LoadConfig(), handler) With {.IsIntegratedListener = True}
        _server.StartTCPListener()

        ' The 30 seconds bound the wait in case the server keeps asking.
        Dim response As CardServiceResponse = _till.Card(CardRequestType.Purchase, 10D, testCase, seconds:=30)
        Assert.Equal(1, asked)
        Assert.Equal(RequestResultType.Failure, response.OverallResult)
    End Sub

    ''' <summary>
    ''' A purchase whose card enquiry asks for the given data fields. The till answers each prompt with 12, and the
    ''' entry fails at the prompt whose text holds failedPrompt (at none when it is "").
    ''' </summary>
    Private Function PurchaseEnteringData(requirements As String, failedPrompt As String, asked As List(Of String)) As CardServiceResponse
        Dim testCase As String = Path.Combine(_till.Drive, "DataEntry")
        ' The requirements go in as a DataFieldRequirements element, right after CardScheme, in a
        ' copy of the Approve case.
        File.WriteAllText(testCase & ".xml", File.ReadAllText(GuardianTill.TestCase("Approve")).Replace("</CardScheme>",
            "</CardScheme><DataFieldRequirements>" & requirements & "</DataFieldRequirements>"))
        Dim handler As GuardianServerUtils.HandleDeviceRequest =
            Function(ByRef request As RequestDetails) As RequestDetails
                asked.Add(request.Message)
                request.QuestionResponse = RequestConstants.SecurityAnswerResponse.Yes
                request.ReturnValue = "12"
                ' Entry fails only at a prompt whose text holds failedPrompt; with "" every entry
                ' succeeds.
                request.Success = failedPrompt = "" OrElse Not request.Message.Contains(failedPrompt)
                request.RequestSuccessfullySent = True
                Return request
            End Function
        _server = New GuardianServer(_till.LoadConfig(), handler) With {.IsIntegratedListener = True}
        _server.StartTCPListener()
        Return _till.Card(CardRequestType.Purchase, 10D, testCase)
    End Function

    <Fact>
    Public Sub ReceiptIsPrintedOnTheTillBelowItsMessageLine()
        ' PrintReceipts 16 makes the server print the receipt on the till, as a DeviceRequest with
        ' the Printer target.
        _till.SetConfig("ServerConfig/PrintReceipts", "16")
        StartServer()
        Assert.Equal(RequestResultType.Success, _till.Card(CardRequestType.Purchase, 12.5D).OverallResult)
        ' Exactly one stored customer receipt, C_*.rcpt, is expected in the receipts folder.
        Dim stored() As String = File.ReadAllLines(Directory.GetFiles(Path.Combine(_till.Drive, "norsato", "guardian", "receipts"), "C_*.rcpt").Single())
        Dim printed As DeviceRequest = _till.Prompts.Single(Function(p) p.Output(0).OutDeviceTarget = DeviceType.Printer)
        ' The till (004 ClientIFSFHandler) shows the first line and prints the lines after it.
        Assert.Equal(stored, printed.Output(0).TextLine.Skip(1).Select(Function(line) If(line.Value, "")))
    End Sub

    <Fact>
    Public Sub PurchaseAndRefundArePromptedOnTheTillAndApproved()
        ' Receipts older than DeleteReceiptDays (10) and reports older than DeleteReportDays (60) go after each transaction.
        Dim kept As New Dictionary(Of String, Integer) From {{"receipts/old.rcpt", -11}, {"receipts/new.rcpt", -9}, {"reports/old.txt", -61}, {"reports/new.txt", -59}}
        For Each file As KeyValuePair(Of String, Integer) In kept
            Dim name As String = Path.Combine(_till.Drive, "norsato", "guardian", file.Key)
            IO.File.WriteAllText(name, "")
            IO.File.SetLastWriteTime(name, Now.AddDays(file.Value))
        Next
        ' The deletion runs after the transaction, so the files must be written before the server
        ' starts.
        StartServer()
        Dim response As CardServiceResponse = _till.Card(CardRequestType.Purchase, 12.5D)

        Assert.Equal(RequestResultType.Success, response.OverallResult)
        ' A Purchase comes back typed CardPayment, and a Refund comes back typed PaymentRefund.
        Assert.Equal(CardRequestType.CardPayment, response.RequestType)
        ' The Approve scenario's approval code appears both in the response and in the prompts
        ' shown on the till.
        Assert.Equal("123456", response.Tender.Authorization.ApprovalCode)
        ' The amount comes back with two decimals, so 12.5 becomes "12.50".
        Assert.Equal("12.50", response.Tender.TotalAmount.Value)
        Assert.Contains("AUTH CODE:123456", _till.PromptTexts())
        Assert.Equal({False, True, False, True}, kept.Keys.Select(Function(name) IO.File.Exists(Path.Combine(_till.Drive, "norsato", "guardian", name))))

        response = _till.Card(CardRequestType.Refund, 3D)
        Assert.Equal(RequestResultType.Success, response.OverallResult)
        Assert.Equal(CardRequestType.PaymentRefund, response.RequestType)
    End Sub

End Class
