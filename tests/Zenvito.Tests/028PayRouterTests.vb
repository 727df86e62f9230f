Imports System.IO
Imports System.Xml
Imports Xunit
Imports Zenvito.Library.Common
Imports Zenvito.Library.PayRouter
Imports Zenvito.Library.TransactionData

' Payments through PayRouterProcessor against the stand-in switch (stubs/PayRouterSwitch), run
' in this process on a free loopback port. The comms read loops call Application.DoEvents: run
' with DISPLAY set (Xvfb).
Public Class PayRouterTests
    Implements IDisposable

    Private Const MerchantId As String = "1001"
    Private Const ClientId As String = "1"
    Private Const Password As String = "secret"
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "payrouter-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
    Private ReadOnly _switch As PayRouterSwitch.SwitchServer
    Private Shared ReadOnly Timeouts() As String = {"Connect", "Login", "Logout", "CardEnquiry", "AuthTransaction", "ConfirmTransaction",
        "CancelTransaction", "ReceiptInfo", "GenerateReport", "GetReportRecord", "Ping", "EndSession"}

    Public Sub New()
        Directory.CreateDirectory(_folder) : ApplicationLog.InitialiseLogging(ApplicationLog.LogOutputType.ToConsole, "") 'DEBUG
        Dim settings As New PayRouterSwitch.SwitchSettings()
        settings.AddMerchant(MerchantId, ClientId, Password)
        _switch = New PayRouterSwitch.SwitchServer(settings)
        _switch.Start()
        File.WriteAllText(_folder & "PrclientConfig.xml",
            "<PRCLIENTCONFIGURATION><TCPIPCOMMUNICATIONS><IPAddress1>127.0.0.1</IPAddress1><PortNo1>" & _switch.Port & "</PortNo1></TCPIPCOMMUNICATIONS>" &
            "<TIMEOUTSANDATTEMPTS><ConnectAttempts>1</ConnectAttempts>" & String.Concat(Timeouts.Select(Function(t) "<" & t & "Timeout>10</" & t & "Timeout>")) & "</TIMEOUTSANDATTEMPTS>" &
            "<SMARTMANAGER><InternalComms>TRUE</InternalComms><ConfigFileLocation>" & _folder & "</ConfigFileLocation>" &
            "<TransFileLocation>" & _folder & "</TransFileLocation></SMARTMANAGER></PRCLIENTCONFIGURATION>")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _switch.Stop()
        Directory.Delete(_folder, True)
    End Sub

    ' A processor that keeps its login, as the Guardian server (027) makes it, logging its XML.
    Private Function LoggedInProcessor() As PayRouterProcessor
        Dim processor As New PayRouterProcessor(True, _folder & "PrclientConfig.xml", True, _folder & "log.xml")
        Assert.Equal(MethodReturnCodes.MethodReturnCode.Success, processor.LoginClient(MerchantId, ClientId, Password, Nothing))
        Return processor
    End Function

    Private Shared Function KeyedSale(amount As String) As TransactionInfo
        Dim transaction As New TransactionInfo With {.TransType = TransactionInfo.TransactionType.Sale, .TransMode = TransactionInfo.TransactionMode.CustomerPresent,
            .DataEntry = TransactionInfo.DataEntryType.Keyed, .CardNumber = "4111111111111111", .ExpiryDate = Date.Today.AddYears(2).ToString("MMyy"),
            .CurrencyCode = "GBP", .TransactionAmount = amount}
        Return transaction
    End Function

    Private Function Authorise(processor As PayRouterProcessor, amount As String) As TransactionInfo
        Dim transaction As TransactionInfo = KeyedSale(amount)
        Assert.Equal(MethodReturnCodes.MethodReturnCode.Success, processor.AuthoriseTransaction(MerchantId, ClientId, Password, Nothing, transaction))
        Return transaction
    End Function

    <Fact>
    Public Sub PaymentIsEnquiredAuthorisedAndConfirmed()
        Dim processor As PayRouterProcessor = LoggedInProcessor()
        Dim transaction As TransactionInfo = KeyedSale("1250")
        transaction.DataEntry = TransactionInfo.DataEntryType.Manual

        Assert.Equal(MethodReturnCodes.MethodReturnCode.Success, processor.CardEnquiry(MerchantId, ClientId, Password, Nothing, transaction, New CurrencyInfo, getEntryOnPed:=False))
        Assert.Equal("VISA", transaction.CardScheme)
        Assert.Equal(MethodReturnCodes.MethodReturnCode.Success, processor.AuthoriseTransaction(MerchantId, ClientId, Password, Nothing, transaction))
        Assert.Equal(TransactionInfo.TransactionState.Authorised, transaction.CurrentTransactionState)
        Assert.Equal(PayRouterProcessor.PerformAction.NoAction, processor.NextActionToPerform)
        Assert.Matches("^[0-9]{6}$", transaction.AuthorisationCode)
        Assert.True(transaction.TransactionReference > 0)

        Assert.Equal(MethodReturnCodes.MethodReturnCode.Success, processor.ConfirmTransaction(MerchantId, ClientId, Password, ClientId, Nothing, transaction, PayRouterProcessor.ConfirmationType.ConfirmAsAuthorised))
        Assert.True(_switch.Ledger.Transactions().Single(Function(t) t.RefNo = transaction.TransactionReference).Captured)
        Assert.Equal(MethodReturnCodes.MethodReturnCode.Success, processor.LogoutClient())
    End Sub

    <Fact>
    Public Sub AmountAboveTheSwitchLimitIsDeclined()
        Dim transaction As TransactionInfo = Authorise(LoggedInProcessor(), "250000")
        Assert.Equal(TransactionInfo.TransactionState.Declined, transaction.CurrentTransactionState)
        Assert.Equal("", transaction.AuthorisationCode)
    End Sub

    <Fact>
    Public Sub AuthorisedPaymentIsVoided()
        Dim processor As PayRouterProcessor = LoggedInProcessor()
        Dim transaction As TransactionInfo = Authorise(processor, "990")
        Assert.Equal(MethodReturnCodes.MethodReturnCode.Success, processor.CancelTransaction(MerchantId, ClientId, Password, Nothing, transaction))
        Assert.Equal(TransactionInfo.TransactionState.Cancelled, transaction.CurrentTransactionState)
        Assert.True(_switch.Ledger.Transactions().Single(Function(t) t.RefNo = transaction.TransactionReference).Cancelled)
    End Sub

    <Fact>
    Public Sub CsvDetailReportIsWrittenToTheFile()
        Dim processor As PayRouterProcessor = LoggedInProcessor()
        Dim transaction As TransactionInfo = Authorise(processor, "4321")
        Dim today As String = Date.Now.ToString("yyyyMMdd")
        Assert.Equal(MethodReturnCodes.MethodReturnCode.Success, processor.CsvDetailReport(MerchantId, ClientId, Password, Nothing, _folder, "detail.csv", ClientId, today & "000000", today & "235959", False))
        Assert.Equal({"Merchant ID,Client ID,Transaction Mode,Cash Amount,Card Scheme,RRN", "1001,1,P,0,VISA,"}, File.ReadAllLines(_folder & "detail.csv"))
    End Sub

    <Fact>
    Public Sub CallsAreLoggedAsStartAndEndNodes()
        Dim processor As PayRouterProcessor = LoggedInProcessor()
        Authorise(processor, "100")
        Dim endLog As New XmlDocument
        endLog.Load(Directory.GetFiles(_folder, "logEnd_*.xml").Single())
        Assert.Equal("True", endLog.SelectSingleNode("/Test_results/LoginClient/LoggedInStatus").InnerText)
        Assert.Equal("0", endLog.SelectSingleNode("/Test_results/LoginClient/MethodReturnCode/MethodReturnCodeValue").InnerText)
        Assert.NotNull(endLog.SelectSingleNode("/Test_results/AuthoriseTransaction"))
    End Sub

End Class
