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

    Public ReadOnly Drive As String = Path.Combine(Path.GetTempPath(), "guardian-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
    Public ReadOnly ServerPort As Integer = FreePort()
    Public ReadOnly Prompts As New List(Of DeviceRequest)
    ''' <summary>The till's answer to a prompt: the text typed, "Y"/"N" for a question.</summary>
    Public Answer As Func(Of DeviceRequest, String) = Function(request) "Y"
    Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 0)
    Private _running As Boolean = True

    Public Sub New(ParamArray settings() As String)
        Dim config As String = Path.Combine(Drive, "norsato", "guardian", "config")
        Directory.CreateDirectory(config)
        For Each folder As String In {"logfiles", "receipts", "reports"}
            Directory.CreateDirectory(Path.Combine(Drive, "norsato", "guardian", folder))
        Next
        For Each shipped As String In Directory.GetFiles(Path.Combine(Bin, "norsato", "guardian", "config"))
            File.Copy(shipped, Path.Combine(config, Path.GetFileName(shipped)))
        Next
        _listener.Start()
        Dim values As New List(Of String) From {
            "ServerConfig/ListenerPort", ServerPort.ToString, "ServerConfig/DeviceRequestPort", CType(_listener.LocalEndpoint, IPEndPoint).Port.ToString,
            "ServerConfig/XsdLocation", Path.Combine(Bin, "Schemas") & Path.DirectorySeparatorChar, "ServerConfig/ReadPacketTimeout", "3000"}
        values.AddRange(settings)
        SetConfig(values.ToArray)
        Dim thread As New Threading.Thread(AddressOf AnswerPrompts) With {.IsBackground = True}
        thread.Start()
    End Sub

    Public Shared ReadOnly Property Bin As String = AppDomain.CurrentDomain.BaseDirectory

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

    Public Function LoadConfig() As GuardianConfig
        Dim config As GuardianConfig = Nothing
        Assert.Equal(0, GuardianConfigConstants.LoadGuardianConfig(config, Drive))
        config.AdminConfig.DefaultDrive = Drive
        Return config
    End Function

    Public Shared Function TestCase(name As String) As String
        Return Path.Combine(Bin, "TestCases", name & ".xml")
    End Function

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
                    If request.Input IsNot Nothing Then
                        Dim text As String = Answer(request)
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
            Return String.Join("|", Prompts.SelectMany(Function(p) p.Output.SelectMany(Function(o) o.TextLine.Select(Function(t) t.Value))))
        End SyncLock
    End Function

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
            While Not text.ToString.TrimEnd.EndsWith(closingTag)
                Dim count As Integer = stream.Read(buffer, 0, buffer.Length)
                If count = 0 Then Exit While
                text.Append(Encoding.UTF8.GetString(buffer, 0, count))
            End While
        Catch ex As IOException
        End Try
        If Not text.ToString.TrimEnd.EndsWith(closingTag) Then Return Nothing
        Dim utils As New IFSFUtils
        Assert.Equal(0, utils.BreakoutPacket(text.ToString))
        Return utils.DeserializedObject
    End Function

    ''' <summary>Sends one request on a new connection and reads the answer of the given root.</summary>
    Public Function Send(request As Object, schema As String, Optional port As Integer = 0, Optional seconds As Integer = 60) As Object
        Using client As New TcpClient("127.0.0.1", If(port = 0, ServerPort, port))
            Write(client.GetStream(), request, schema)
            Return Read(client.GetStream(), If(schema = "CardRequest", "</CardServiceResponse>", "</ServiceResponse>"), seconds)
        End Using
    End Function

    ''' <summary>A card request: with POSdata the card is keyed (on the till), without it read at the PED.</summary>
    Public Function Card(type As CardRequestType, amount As Decimal, Optional scenario As String = "Approve", Optional refNo As String = "", Optional cashback As Decimal = 0, Optional keyed As Boolean = False) As CardServiceResponse
        Dim request As New CardServiceRequest With {.RequestType = type, .ApplicationSender = "POS", .WorkstationID = "1", .POPID = "1", .RequestID = "POS-" & Now.Ticks,
            .TotalAmount = New CardServiceRequestTotalAmount With {.Value = amount},
            .PrivateData = New CardServiceRequestPrivateData With {.TestCaseId = TestCase(scenario), .TransactionRefNo = refNo, .CashbackAmount = cashback}}
        If keyed Then request.POSdata = New CardServiceRequestPOSdata With {.POSTimeStamp = Now}
        Return CType(Send(request, "CardRequest"), CardServiceResponse)
    End Function

    Public Function Service(type As ServiceRequestType) As ServiceResponse
        Dim request As New ServiceRequest With {.RequestType = type, .ApplicationSender = "POS", .WorkstationID = "1", .RequestID = "9",
            .POSdata = New ServiceRequestPOSdata With {.POSTimeStamp = Now}}
        Return CType(Send(request, "ServiceRequest"), ServiceResponse)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _running = False
        _listener.Stop()
        Try
            Directory.Delete(Drive, True)
        Catch ex As IOException
        End Try
    End Sub

End Class

' The Guardian server (027) on loopback, as the service starts it, against the simulator (015),
' the stand-in switch (stubs/PayRouterSwitch) and the retail cloud stand-in (stubs/RetailCloudEndpoint).
Public Class GuardianServerTests
    Implements IDisposable

    Private ReadOnly _till As New GuardianTill()
    Private _server As GuardianServer

    Private Sub StartServer()
        _server = New GuardianServer(_till.LoadConfig())
        _server.StartTCPListener()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _server IsNot Nothing Then _server.StopTCPListener()
        _till.Dispose()
    End Sub

    ''' <summary>The stand-in switch on a free port, named in the configuration's PrClientConfig.xml, and
    ''' the client activated with it (its RSA key in prkeyfile.xml), as the configuration tools leave it.</summary>
    Private Function StartSwitch() As PayRouterSwitch.SwitchServer
        Dim settings As New PayRouterSwitch.SwitchSettings()
        settings.AddMerchant("1001", "1", "secret")
        settings.ActivationCodes("1001:1") = "ACT-1"
        Dim switch As New PayRouterSwitch.SwitchServer(settings)
        switch.Start()
        Dim folder As String = Path.Combine(_till.Drive, "norsato", "guardian", "config") & Path.DirectorySeparatorChar
        Dim doc As New XmlDocument
        doc.Load(folder & "PrClientConfig.xml")
        doc.SelectSingleNode("//TCPIPCOMMUNICATIONS/PortNo1").InnerText = switch.Port.ToString
        For Each setting As String In {"ENCRYPTION/KeyFileLocation", "SMARTMANAGER/ConfigFileLocation", "SMARTMANAGER/TransFileLocation", "LOGFILEINFO/FilePath"}
            doc.SelectSingleNode("//" & setting).InnerText = folder
        Next
        doc.SelectSingleNode("//CLIENTINFO").AppendChild(doc.CreateElement("PromptOnTillBitmap")).InnerText = "243"
        Dim timeouts As XmlNode = doc.DocumentElement.AppendChild(doc.CreateElement("TIMEOUTSANDATTEMPTS"))
        timeouts.AppendChild(doc.CreateElement("ConnectAttempts")).InnerText = "1"
        For Each timeout As String In {"Connect", "PublicKey", "SessionKey", "Login", "Logout", "Batch", "BatchEnquiry", "CardEnquiry", "GenerateReport",
                "GetReportRecord", "AuthTransaction", "SaveTransaction", "CancelTransaction", "Ping", "ReceiptInfo", "ConfirmTransaction", "TerminalInstruction"}
            timeouts.AppendChild(doc.CreateElement(timeout & "Timeout")).InnerText = "10"
        Next
        doc.SelectSingleNode("//LOGFILEINFO").AppendChild(doc.CreateElement("FileName")).InnerText = "PRClient.log"
        doc.SelectSingleNode("//LOGFILEINFO").AppendChild(doc.CreateElement("Enabled")).InnerText = "TRUE"
        doc.Save(folder & "PrClientConfig.xml")
        File.WriteAllText(folder & "prkeyfile.xml", "<PRKeyFile />")
        Dim parameters As New PrClient.PRClientParms
        parameters.SetSettingsFromConfigFile(folder, "PrClientConfig.xml")
        Assert.Equal(0, New PrClient.PRClientSession().GenerateEncryptionKeyFile(parameters, "1001", "1", "ACT-1"))
        _till.SetConfig("AdminConfig/SimulationMode", "false", "ServerConfig/KeyCardOnTill", "true")
        _till.Answer = AddressOf KeyedCard
        Return switch
    End Function

    ''' <summary>The till operator keys a card, its expiry and CV2, and accepts the rest.</summary>
    Private Function KeyedCard(prompt As DeviceRequest) As String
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
            Assert.True(switch.Ledger.Transactions().Single(Function(t) t.RefNo.ToString = refNo).Captured)
            Dim second As CardServiceResponse = _till.Card(CardRequestType.Purchase, 7.25D, keyed:=True)

            Dim report As ServiceResponse = _till.Service(ServiceRequestType.XReport)
            Assert.Equal(RequestResultType.Success, report.OverallResult)
            Dim visa As ServiceResponseReconciliationTotalAmount = report.Reconciliation.TotalAmount.Single()
            Assert.Equal(19.75D, visa.Value)
            Assert.Equal("2", visa.NumberPayments)

            Dim void As CardServiceResponse = _till.Card(CardRequestType.PaymentVoid, 0, refNo:=refNo)
            Assert.Equal(RequestResultType.Success, void.OverallResult)
            Assert.True(switch.Ledger.Transactions().Single(Function(t) t.RefNo.ToString = refNo).Cancelled)

            report = _till.Service(ServiceRequestType.ZReport)
            Assert.Equal(RequestResultType.Success, report.OverallResult)
            Assert.Equal(7.25D, report.Reconciliation.TotalAmount.Single().Value)
            Assert.NotEmpty(Directory.GetFiles(Path.Combine(_till.Drive, "norsato", "guardian", "reports")))
        Finally
            switch.Stop()
            Console.WriteLine(_till.PromptTexts())
            For Each f In Directory.GetFiles(Path.Combine(_till.Drive, "norsato", "guardian"), "*.log", SearchOption.AllDirectories)
                Console.WriteLine(f & vbLf & File.ReadAllText(f))
            Next
        End Try
    End Sub

    <Fact>
    Public Sub PurchaseAndRefundArePromptedOnTheTillAndApproved()
        StartServer()
        Dim response As CardServiceResponse = _till.Card(CardRequestType.Purchase, 12.5D)

        Assert.Equal(RequestResultType.Success, response.OverallResult)
        Assert.Equal(CardRequestType.CardPayment, response.RequestType)
        Assert.Equal("123456", response.Tender.Authorization.ApprovalCode)
        Assert.Equal(12.5D, response.Tender.TotalAmount.Value)
        Assert.Contains("AUTH CODE:123456", _till.PromptTexts())

        response = _till.Card(CardRequestType.Refund, 3D)
        Assert.Equal(RequestResultType.Success, response.OverallResult)
        Assert.Equal(CardRequestType.PaymentRefund, response.RequestType)
    End Sub

End Class
