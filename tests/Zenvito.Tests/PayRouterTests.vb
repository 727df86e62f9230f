Imports System.Data.Odbc
Imports System.IO
Imports System.Xml
Imports Xunit
Imports Zenvito.Library.Common
Imports Zenvito.Library.Database
Imports Zenvito.Library.Encryption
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
    ''' <summary>
    ''' A GUID makes the folder unique, and the trailing separator lets file names be joined to it
    ''' with &amp;. xUnit builds a new instance for each test, so each test gets its own folder and
    ''' its own switch.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "payrouter-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
    Private ReadOnly _switch As PayRouterSwitch.SwitchServer
    ''' <summary>
    ''' Stems of the timeout elements. The constructor turns each stem into a
    ''' &lt;stemTimeout&gt;10&lt;/stemTimeout&gt; element, so "Login" becomes
    ''' &lt;LoginTimeout&gt;10&lt;/LoginTimeout&gt;.
    ''' </summary>
    Private Shared ReadOnly Timeouts() As String = {"Connect", "Login", "Logout", "CardEnquiry", "AuthTransaction", "ConfirmTransaction",
        "CancelTransaction", "ReceiptInfo", "GenerateReport", "GetReportRecord", "EndSession"}

    ''' <summary>
    ''' The switch is started before the config file is written, because the file takes its port
    ''' from _switch.Port.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(_folder)
        Dim settings As New PayRouterSwitch.SwitchSettings()
        settings.AddMerchant(MerchantId, ClientId, Password)
        _switch = New PayRouterSwitch.SwitchServer(settings)
        _switch.Start()
        ' The config points the client at loopback and the switch's port with one connect attempt.
        ' It sets 10 for every stem in Timeouts and 1 for the ping timeout. Both the config and
        ' trans file locations are set to the test folder.
        File.WriteAllText(_folder & "PrclientConfig.xml",
            "<PRCLIENTCONFIGURATION><TCPIPCOMMUNICATIONS><IPAddress1>127.0.0.1</IPAddress1><PortNo1>" & _switch.Port & "</PortNo1></TCPIPCOMMUNICATIONS>" &
            "<TIMEOUTSANDATTEMPTS><ConnectAttempts>1</ConnectAttempts>" & String.Concat(Timeouts.Select(Function(t) "<" & t & "Timeout>10</" & t & "Timeout>")) & "<PingTimeout>1</PingTimeout></TIMEOUTSANDATTEMPTS>" &
            "<SMARTMANAGER><InternalComms>TRUE</InternalComms><ConfigFileLocation>" & _folder & "</ConfigFileLocation>" &
            "<TransFileLocation>" & _folder & "</TransFileLocation></SMARTMANAGER></PRCLIENTCONFIGURATION>")
    End Sub

    ''' <summary>
    ''' The steps run in this order: processors log out while the switch is still up, then the
    ''' switch stops, then the folder and every log in it are deleted.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' A processor left logged in keeps its connection's idle timer, which later tests' reads would run.
        _processors.ForEach(Sub(processor) processor.LogoutClient())
        _switch.Stop()
        Directory.Delete(_folder, True)
    End Sub

    ' The processors made by LoggedInProcessor, logged out when the class is done.
    Private ReadOnly _processors As New List(Of PayRouterProcessor)

    ' A processor that keeps its login, as the Guardian server (027) makes it, logging its XML.
    Private Function LoggedInProcessor() As PayRouterProcessor
        ' The processor is added to the list before the login assert, so Dispose still logs it out
        ' when the login fails.
        Dim processor As New PayRouterProcessor(True, _folder & "PrclientConfig.xml", True, _folder & "log.xml")
        _processors.Add(processor)
        Assert.Equal(MethodReturnCodes.MethodReturnCode.Success, processor.LoginClient(MerchantId, ClientId, Password, Nothing))
        Return processor
    End Function

    ''' <summary>
    ''' The card number is fixed. The expiry is today plus two years in MMyy form, so it is always
    ''' in the future. The amount string is passed through unchanged, as minor units with no
    ''' separator.
    ''' </summary>
    Private Shared Function KeyedSale(amount As String) As TransactionInfo
        Dim transaction As New TransactionInfo With {.TransType = TransactionInfo.TransactionType.Sale, .TransMode = TransactionInfo.TransactionMode.CustomerPresent,
            .DataEntry = TransactionInfo.DataEntryType.Keyed, .CardNumber = "4111111111111111", .ExpiryDate = Date.Today.AddYears(2).ToString("MMyy"),
            .CurrencyCode = "GBP", .TransactionAmount = amount}
        Return transaction
    End Function

    ''' <summary>
    ''' Success here means only that the call completed. A decline still returns Success and shows
    ''' up in CurrentTransactionState, as AmountAboveTheSwitchLimitIsDeclined checks.
    ''' </summary>
    Private Function Authorise(processor As PayRouterProcessor, amount As String) As TransactionInfo
        Dim transaction As TransactionInfo = KeyedSale(amount)
        Assert.Equal(MethodReturnCodes.MethodReturnCode.Success, processor.AuthoriseTransaction(MerchantId, ClientId, Password, Nothing, transaction))
        Return transaction
    End Function

    <Fact>
    Public Sub PaymentIsEnquiredAuthorisedAndConfirmed()
        Dim processor As PayRouterProcessor = LoggedInProcessor()
        Dim transaction As TransactionInfo = KeyedSale("1250")
        ' Only the data entry changes from the keyed sale: the enquiry is sent as Manual.
        transaction.DataEntry = TransactionInfo.DataEntryType.Manual

        ' CardEnquiry writes the scheme into the same TransactionInfo, and AuthoriseTransaction
        ' then sends that object on.
        Assert.Equal(MethodReturnCodes.MethodReturnCode.Success, processor.CardEnquiry(MerchantId, ClientId, Password, Nothing, transaction, New CurrencyInfo, getEntryOnPed:=False))
        Assert.Equal("VISA", transaction.CardScheme)
        Assert.Equal(MethodReturnCodes.MethodReturnCode.Success, processor.AuthoriseTransaction(MerchantId, ClientId, Password, Nothing, transaction))
        Assert.Equal(TransactionInfo.TransactionState.Authorised, transaction.CurrentTransactionState)
        Assert.Equal(PayRouterProcessor.PerformAction.NoAction, processor.NextActionToPerform)
        ' The auth code must be exactly six digits. The positive TransactionReference is the key
        ' used to find the row in the switch ledger.
        Assert.Matches("^[0-9]{6}$", transaction.AuthorisationCode)
        Assert.True(transaction.TransactionReference > 0)

        Assert.Equal(MethodReturnCodes.MethodReturnCode.Success, processor.ConfirmTransaction(MerchantId, ClientId, Password, ClientId, Nothing, transaction, PayRouterProcessor.ConfirmationType.ConfirmAsAuthorised))
        ' Single fails if no ledger row, or more than one, has this RefNo. Captured is set only
        ' after the confirm.
        Assert.True(_switch.Ledger.Transactions().Single(Function(t) t.RefNo = transaction.TransactionReference).Captured)
        Assert.Equal(MethodReturnCodes.MethodReturnCode.Success, processor.LogoutClient())
    End Sub

    <Fact>
    Public Sub AmountAboveTheSwitchLimitIsDeclined()
        ' "250000" is over the switch's limit. The call still returns Success, but the state is
        ' Declined and no auth code is set.
        Dim transaction As TransactionInfo = Authorise(LoggedInProcessor(), "250000")
        Assert.Equal(TransactionInfo.TransactionState.Declined, transaction.CurrentTransactionState)
        Assert.Equal("", transaction.AuthorisationCode)
    End Sub

    <Fact>
    Public Sub AuthorisedPaymentIsVoided()
        Dim processor As PayRouterProcessor = LoggedInProcessor()
        Dim transaction As TransactionInfo = Authorise(processor, "990")
        Assert.Equal(TransactionInfo.TransactionState.Authorised, transaction.CurrentTransactionState)
        ' The cancel works on the already authorised transaction object. It sets the local state
        ' to Cancelled and marks the ledger row.
        Assert.Equal(MethodReturnCodes.MethodReturnCode.Success, processor.CancelTransaction(MerchantId, ClientId, Password, Nothing, transaction))
        Assert.Equal(TransactionInfo.TransactionState.Cancelled, transaction.CurrentTransactionState)
        Assert.True(_switch.Ledger.Transactions().Single(Function(t) t.RefNo = transaction.TransactionReference).Cancelled)
    End Sub

    <Fact>
    Public Sub CsvDetailReportIsWrittenToTheFile()
        Dim processor As PayRouterProcessor = LoggedInProcessor()
        Dim transaction As TransactionInfo = Authorise(processor, "4321")
        ' The bounds are today & "000000" and today & "235959", in yyyyMMddHHmmss form, so they
        ' cover the whole local day.
        Dim today As String = Date.Now.ToString("yyyyMMdd")
        Assert.Equal(MethodReturnCodes.MethodReturnCode.Success, processor.CsvDetailReport(MerchantId, ClientId, Password, Nothing, _folder, "detail.csv", ClientId, today & "000000", today & "235959", False))
        ' The file must hold exactly a header and one row. That holds because this test's switch
        ' is fresh and saw only the 4321 sale. The amount is written as given, and the donation
        ' column is empty.
        Assert.Equal({"Merchant ID,Client ID,Transaction Type,Sale Amount,Cash Amount,Gratuity Amount,Card Scheme,Donation Amount", "1001,1,A,4321,0,0,VISA,"}, File.ReadAllLines(_folder & "detail.csv"))
    End Sub

    <Fact>
    Public Sub PerCallCashbackThatThePedDoesNotGiveIsAnError()
        ' The per-call login succeeds; the PED read after it fails (no SmartManager is set), and
        ' the call must not report the login's Success.
        Dim processor As New PayRouterProcessor(False, _folder & "PrclientConfig.xml")
        ' The arguments 1, 4 and 5000 go with a keyed sale of "100". CriticalError must come back,
        ' not Success.
        Assert.Equal(MethodReturnCodes.MethodReturnCode.CriticalError, processor.GetCashbackOnTerminal(MerchantId, ClientId, Password, Nothing, 1, 4, 5000, KeyedSale("100")))
    End Sub

    <Fact>
    Public Sub ConnectionInfoIsReadFromTheConfigurationFile()
        Dim connection As New ConnectionInfo
        ' The config file written by the constructor is parsed into ConnectionInfo. A return of
        ' PASS means it was read.
        Assert.Equal(PASS, connection.SetFieldValuesFromConfigurationFile(_folder & "PrclientConfig.xml"))
        Assert.Equal("127.0.0.1", connection.GetFieldValue(ConnectionInfo.ConnectionInfoFields.IPAddress1))
        ' The port is stored as text, so it is compared with CStr of the integer port.
        Assert.Equal(CStr(_switch.Port), connection.GetFieldValue(ConnectionInfo.ConnectionInfoFields.IPPortNo1))
        ' "10" is the value the constructor wrote for the AuthTransaction stem.
        Assert.Equal("10", connection.GetFieldValue(ConnectionInfo.ConnectionInfoFields.AuthTransactionTimeout))
        ' A missing file is reported as FAIL, not thrown.
        Assert.Equal(FAIL, New ConnectionInfo().SetFieldValuesFromConfigurationFile(_folder & "missing.xml"))
    End Sub

    <Fact>
    Public Sub CallsAreLoggedAsStartAndEndNodes()
        Dim processor As PayRouterProcessor = LoggedInProcessor()
        Authorise(processor, "100")
        Dim endLog As New XmlDocument
        ' The end log is found by the pattern logEnd_*.xml in the folder of the given log.xml.
        ' Single needs exactly one such file.
        endLog.Load(Directory.GetFiles(_folder, "logEnd_*.xml").Single())
        ' The login that LoggedInProcessor made is logged under the root Test_results. A
        ' successful login's return code is logged as "0".
        Assert.Equal("True", endLog.SelectSingleNode("/Test_results/LoginClient/LoggedInStatus").InnerText)
        Assert.Equal("0", endLog.SelectSingleNode("/Test_results/LoginClient/MethodReturnCode/MethodReturnCodeValue").InnerText)
        Assert.NotNull(endLog.SelectSingleNode("/Test_results/AuthoriseTransaction"))
    End Sub

    <Fact>
    Public Sub RecordFilesAreMadeInAFolderWhoseNameHoldsXml()
        ' The folder's name contains ".xml", so the record file names must be built without being
        ' misled by it.
        Dim records As String = _folder & "records.xml" & Path.DirectorySeparatorChar
        Directory.CreateDirectory(records)
        Dim processor As New PayRouterProcessor(False, _folder & "PrclientConfig.xml", True, records & "trace.log")
        ' Constructing the processor makes exactly two files matching trace.log*_*.xml, with no
        ' call made.
        Assert.Equal(2, Directory.GetFiles(records, "trace.log*_*.xml").Length)
    End Sub

    <Fact>
    Public Sub NodesRemovedFromTheLogStayRemovedAfterTheNextCall()
        Dim log As String = _folder & "calls.xml"
        Dim parameters As New XMLTransactionInfoParameters
        ' Steps: create the log, add First, remove the children of the root, add Second. The
        ' reloaded file must hold only Second, so the removal was written to disk and the later
        ' add did not restore it.
        parameters.CreateXmlFileForTransactionInfoParameters(log)
        parameters.AddMethodReturnCodeNode(log, "First", MethodReturnCodes.MethodReturnCode.Success)
        parameters.RemoveChildNodes(log, "Test_results")
        parameters.AddMethodReturnCodeNode(log, "Second", MethodReturnCodes.MethodReturnCode.Success)
        Dim xml As New XmlDocument
        xml.Load(log)
        Assert.Equal({"Second"}, xml.DocumentElement.ChildNodes.Cast(Of XmlNode)().Select(Function(node) node.Name))
    End Sub

    <Fact>
    Public Sub DccCurrencyNameIsReadFromTheDccFieldsOfTheSimulatorConfig()
        ' The simulator config has one allowed currency (GBP) and DCC allowed. Its DccFields carry
        ' the values the transaction should take on.
        File.WriteAllText(_folder & "simulator.xml", "<Simulator_config><Sale><AllowedCurrencyCount>1</AllowedCurrencyCount>" &
            "<AllowedCurrency Id=""0""><IsoCurrencyCode>GBP</IsoCurrencyCode><CurrencyName>Pound</CurrencyName><CurrencyExponent>2</CurrencyExponent></AllowedCurrency>" &
            "<DccAllowed>True</DccAllowed><DccFields><DccAmount>1500</DccAmount><DccCurrencyCode>USD</DccCurrencyCode><DccCurrencyExponent>2</DccCurrencyExponent>" &
            "<DccCurrencyName>US Dollar</DccCurrencyName><ExchangeRate>1.25</ExchangeRate><DccMargin>3</DccMargin><DccReceiptTrailor>T</DccReceiptTrailor>" &
            "<DccNarrative>N</DccNarrative><DccRateSourceTimeStamp>20240101</DccRateSourceTimeStamp><DccRateSource>S</DccRateSource><DccDisplayOptions>0</DccDisplayOptions>" &
            "<DccRateDisplayDecimals>4</DccRateDisplayDecimals><DccMarkupTrailerText>M</DccMarkupTrailerText></DccFields></Sale></Simulator_config>")
        Dim parameters As New XMLTransactionInfoParameters
        Dim transaction As TransactionInfo = KeyedSale("1200")
        ' SetSimulatorConfig loads the file. UpdateSectorParameters then copies the "Sale"
        ' section's DCC fields into the transaction.
        Assert.Equal(XMLTransactionInfoParameters.PARSEFILETYPE.PARSE_OK, parameters.SetSimulatorConfig(_folder & "simulator.xml"))
        Assert.Equal(XMLTransactionInfoParameters.PARSEFILETYPE.PARSE_OK, parameters.UpdateSectorParameters(transaction, Nothing, "Sale"))
        ' The enum member DccCurencyCode is used as spelt.
        Assert.Equal("USD", transaction.GetDccFieldValue(TransactionInfo.DccFields.DccCurencyCode))
        Assert.Equal("US Dollar", transaction.GetDccFieldValue(TransactionInfo.DccFields.DccCurrencyName))
        ' The transaction log keeps it: a step written and read back has the same DCC name.
        parameters.CreateXmlFileForTransactionInfoParameters(_folder & "log.xml")
        ' The transaction is written as a "Sale" node under Test_results with an empty ErrorInfo
        ' and Success. ReadTransactionInfoSection fills a new TransactionInfo from that node.
        parameters.AddTransactionInfoNode(_folder & "log.xml", "Sale", transaction, New ErrorInfo, MethodReturnCodes.MethodReturnCode.Success)
        Dim readBack As New TransactionInfo
        Assert.Equal(XMLTransactionInfoParameters.PARSEFILETYPE.PARSE_OK, parameters.ReadTransactionInfoSection(_folder & "log.xml", "Test_results", "Sale", readBack))
        Assert.Equal("US Dollar", readBack.GetDccFieldValue(TransactionInfo.DccFields.DccCurrencyName))
    End Sub

End Class

Public Class PayRouterRulesTests

    ''' <summary>
    ''' 30006 maps to UnrecoverableCommsError, while 30007 and 100 both give Unknown. A number
    ''' outside the mapped values falls back to Unknown.
    ''' </summary>
    <Theory>
    <InlineData(100, PayRouterErrors.PayRouterErrorCode.Unknown)>
    <InlineData(2850, PayRouterErrors.PayRouterErrorCode.InvalidCardNumber)>
    <InlineData(2950, PayRouterErrors.PayRouterErrorCode.InvalidExpiryDate)>
    <InlineData(16550, PayRouterErrors.PayRouterErrorCode.TransactionNotFound)>
    <InlineData(30006, PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError)>
    <InlineData(30007, PayRouterErrors.PayRouterErrorCode.Unknown)>
    Public Sub PrClientErrorNumbersAreConverted(errorNumber As Integer, expected As PayRouterErrors.PayRouterErrorCode)
        Assert.Equal(expected, PayRouterErrors.ConvertErrorCode(errorNumber))
    End Sub

    <Fact>
    Public Sub CardSchemesAreFoundByTerminalIdAndName()
        Dim schemes As New CardScheme
        ' Terminal ids are matched by case: "G" gives Gift and "g" gives Overdrive. A
        ' two-character id such as "VV" gives Other.
        Assert.Equal(CardScheme.CardSchemeId.Visa, schemes.GetCardSchemeIDFromPayTerminalId("V"))
        Assert.Equal(CardScheme.CardSchemeId.Gift, schemes.GetCardSchemeIDFromPayTerminalId("G"))
        Assert.Equal(CardScheme.CardSchemeId.Overdrive, schemes.GetCardSchemeIDFromPayTerminalId("g"))
        Assert.Equal(CardScheme.CardSchemeId.Other, schemes.GetCardSchemeIDFromPayTerminalId("VV"))
        ' The name lookup accepts "debit mastercard" but returns Other for "Visa". The reverse
        ' lookup returns lowercase "amex".
        Assert.Equal(CardScheme.CardSchemeId.DebitMastercard, schemes.GetCardSchemeIdFromSchemeName("debit mastercard"))
        Assert.Equal(CardScheme.CardSchemeId.Other, schemes.GetCardSchemeIdFromSchemeName("Visa"))
        Assert.Equal("amex", schemes.GetSchemeNameFromSchemeId(CardScheme.CardSchemeId.Amex))
    End Sub

End Class

' The PayRouter database tools against the MariaDB that .ci/run starts (ODBC DSN payrouter). The
' tests seed merchant PR028M, client PR028C and the card, limit and acquirer rows around them, and
' delete them again.
Public Class PayRouterDatabaseToolsTests
    Implements IDisposable

    ''' <summary>
    ''' Raw ODBC string used by Execute for seeding and checks. The library code gets the same DSN
    ''' and user through _db with the ODBC provider.
    ''' </summary>
    Private Const Odbc As String = "DSN=payrouter;UID=zenvito;PWD=zenvito"
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "payrouterdb-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
    ''' <summary>
    ''' Rows layout: item 0 is the table, item 1 is a comma-separated column list, and the rest are
    ''' values in column order. The value count must match the column count.
    ''' </summary>
    Private ReadOnly _db As New DatabaseConnectionInfo("payrouter", "payrouter", "zenvito", "zenvito", "", False, False, DatabaseAccessor.Provider.ODBC)

    ' Table, columns, values; the row is deleted again by its first column.
    Private Shared ReadOnly Rows()() As Object = {
        New Object() {"LookupTable_T", "LookupValue,LookupName", "28:1:1:0", "ReceiptPrintingRules"},
        New Object() {"Currencies_T", "CurrencyId,IsoAlpha,IsoNumeric,Countryid,CurrencyName,Decimals", 2826, "GBP", 826, 2826, "Pound", 2},
        New Object() {"CardClasses_T", "CardClassId,CardClassName", 2801, "Credit"},
        New Object() {"CardSchemes_T", "Description,CardSchemeId,CardSchemeName,CardClassId", "PR028 Visa", 6, "visa", 2801},
        New Object() {"CardTypes_T", "CardTypeId,CardTypeName,CardSchemeId,IssueNumberPosition,IssueNumberLength,ValidityPeriodPosition,StartDatePosition", 2891, "PR028 CREDIT", 6, 0, 0, 0, 0},
        New Object() {"CardRanges_T", "CardRangesId,CardTypeId,StartRange,EndRange,StartLength,EndLength,Countryid", 2891, 2891, "400000", "499999", 16, 16, 2826},
        New Object() {"Checks_T", "CardTypeId,ChecksBitmap", 2891, 3},
        New Object() {"Limits_T", "LimitsId,MerchantId,CardSchemeId,CurrencyId,DataEntryMethod,TransactionType,FloorLimit,StandInFloorLimit,CashFloorLimit,CashStandInFloorLimit,MaxTransaction,MaxCashAmount", 2801, 28001, 6, 2826, "K", "A", 5000, 2500, 0, 0, 100000, 0},
        New Object() {"AcquirerIds_T", "AcquirerIdId,MerchantId,ClientId,CardSchemeId,CurrencyId,AuthorisationId,CompanyId,TransactionMode", 2801, 28001, 28002, 6, 2826, "28000001", "PR028CO", "P"},
        New Object() {"ExtraFields_T", "ExtraFieldsId,MerchantId,ClientId,CardSchemeId,FieldsBitmap,DataEntryMethod,TransactionMode", 2801, 28001, 28002, 6, 3, "K", "P"},
        New Object() {"CardSchemeRules_T", "ForceAcceptAllowed,CardSchemeId,DataEntryBitmap,TransModeBitmap,TransTypesBitmap,VoiceAuthAllowed", 28, 6, 7, 3, 1, 1},
        New Object() {"EmvAids_T", "PIX,RID,CardSchemeName", "2801", "A000000003", "visa"},
        New Object() {"HostProfiles_T", "HostProfileId,MerchantId,CurrencyId,CardSchemeId,AuthHostId", 2801, 28001, 2826, 6, 2891},
        New Object() {"AuthHosts_T", "AuthHostId,AcquirerId", 2891, 2892},
        New Object() {"Acquirers_T", "AcquirerId,ReferralPhoneNumber,ReferralText", 2892, "0800 028 028", "Call PR028"},
        New Object() {"Terminals_T", "TerminalSerialNumber,MerchantId,ClientId,AuthHostId,CurrencyId", "28000002", 28001, 28002, 2891, 2826},
        New Object() {"Merchants_T", "MerchantId,MerchantName,MerchantFullName,MerchantAddress,CurrencyId,Countryid,LimitsMerchantId,TimeDeleted", 28001, "PR028M", "PR028 Merchant", "1 High Street", 2826, 2826, 28001, 0},
        New Object() {"Clients_T", "ClientId,MerchantId,ClientName,ClientMode,ClientType,Locked,LoggedIn,LastIpAddress,TimeLoggedIn,Countryid,TimeDeleted", 28002, 28001, "PR028C", 1, 2, 1, 1, "10.0.0.9", 55, 2826, 0},
        New Object() {"ServerInfo_T", "ServiceName,queuemanager,RegistrationKey", "queuemanagerPR028", "QM1", "PR028KEY"}}

    ''' <summary>
    ''' Leftover rows from an earlier interrupted run are deleted first, so the inserts do not
    ''' collide with them. Rows are then inserted in array order.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(_folder)
        DeleteRows()
        For Each row As Object() In Rows
            Dim columns() As String = CStr(row(1)).Split(","c)
            ' One "?" per column, so Checks_T becomes "(CardTypeId,ChecksBitmap) VALUES (?,?)"
            ' bound to 2891 and 3.
            Execute("INSERT INTO " & CStr(row(0)) & " (" & CStr(row(1)) & ") VALUES (" & String.Join(",", columns.Select(Function(c) "?")) & ")", row.Skip(2).ToArray())
        Next
    End Sub

    ''' <summary>
    ''' The rows are deleted again even when a test changed them, because the delete matches only
    ''' the first column.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        DeleteRows()
        Directory.Delete(_folder, True)
    End Sub

    Private Sub DeleteRows()
        For Each row As Object() In Rows
            ' Each delete matches the first listed column against the first value. For
            ' CardSchemes_T that is Description = "PR028 Visa", not the scheme id 6.
            Execute("DELETE FROM " & CStr(row(0)) & " WHERE " & CStr(row(1)).Split(","c)(0) & " = ?", row(2))
        Next
    End Sub

    ''' <summary>
    ''' ExecuteReader is used for every statement. For INSERT, UPDATE and DELETE the returned table
    ''' is empty. The Using block disposes both the connection and the command.
    ''' </summary>
    Private Shared Function Execute(sql As String, ParamArray values() As Object) As DataTable
        Using connection As New OdbcConnection(Odbc), command As New OdbcCommand(sql, connection)
            For Each value As Object In values
                ' ODBC binds ? markers by position, so parameters must be added in value order.
                ' The p0, p1 names are only labels.
                command.Parameters.AddWithValue("p" & command.Parameters.Count, value)
            Next
            connection.Open()
            Dim table As New DataTable
            Using reader As OdbcDataReader = command.ExecuteReader()
                table.Load(reader)
            End Using
            Return table
        End Using
    End Function

    <Fact>
    Public Sub OfflineCardConfigurationIsWrittenAndConvertedToXml()
        ' With ConfigFilePerClient set, the output is named merchant-client.cfg, here
        ' PR028M-PR028C.cfg in _folder.
        Dim writer As New OfflineFileWriter(_db) With {.OutputPath = _folder, .ConfigFilePerClient = True}
        writer.SetClient("PR028M", "PR028C")
        Assert.Equal(0, writer.WriteFile())
        Dim config As String = File.ReadAllText(_folder & "PR028M-PR028C.cfg")
        ' The card range line carries the seeded range 400000 to 499999 and lengths 16 and 16
        ' under the scheme name "visa".
        Assert.Contains("=visa,400000,499999,16,16,", config)
        ' The trailing NewLine makes the limits record end right after the last Limits_T value.
        Assert.Contains("=visa,GBP,1,1,5000,2500,0,0,100000,0" & Environment.NewLine, config)
        ' The acquirer line joins the AuthorisationId, the terminal serial and the referral phone
        ' and text from the seeded rows.
        Assert.Contains("=visa,GBP,28000001,28000002,0800 028 028,Call PR028,1" & Environment.NewLine, config)

        Dim converter As New ConvertFiletoXML
        ' The converter reads the cfg from the folder and records the XML file's name in
        ' OutputFileName.
        Assert.Equal(PASS, converter.ConvertCfgFileToXml(_folder, "PR028M-PR028C.cfg"))
        Dim xml As New XmlDocument
        xml.Load(_folder & converter.OutputFileName)
        ' Each cfg record becomes a RECORD element whose text is the part after "=". The GENERAL
        ' value comes from the LookupTable_T row.
        Assert.Equal("visa,GBP,1,1,5000,2500,0,0,100000,0", xml.SelectSingleNode("/OFFLINECARDCONFIGURATION/LIMITS/RECORD").InnerText)
        Assert.Equal("28:1:1:0", xml.SelectSingleNode("/OFFLINECARDCONFIGURATION/GENERAL/ReceiptRules").InnerText)
    End Sub

    <Fact>
    Public Sub UpperCaseConfigurationIsConvertedBesideItWithItsTextEscaped()
        ' The ACQUIRER record contains an "&", which must be escaped in the XML.
        Dim source() As String = {"[GENERAL]", "TransRefNo=1", "ClientPrivileges=0", "ReceiptRules=28:1:1:0", "PosFeatures=0", "MaxValue=0", "MaxTransactions=0", "MaxDays=0", "",
            "[ACQUIRER]", "1=visa,GBP,28000001,28000002,0800 028 028,Call Smith & Co,1"}
        File.WriteAllLines(_folder & "SITE.CFG", source)
        Dim converter As New ConvertFiletoXML
        Assert.Equal(PASS, converter.ConvertCfgFileToXml(_folder, "SITE.CFG"))
        ' The source file must be left exactly as written, so the XML is a separate file.
        Assert.Equal(source, File.ReadAllLines(_folder & "SITE.CFG"))
        Dim xml As New XmlDocument
        xml.Load(_folder & converter.OutputFileName)
        ' XmlDocument loads only if the "&" was escaped. InnerText gives the unescaped text back.
        Assert.Equal("visa,GBP,28000001,28000002,0800 028 028,Call Smith & Co,1", xml.SelectSingleNode("/OFFLINECARDCONFIGURATION/ACQUIRER/RECORD").InnerText)
    End Sub

    <Fact>
    Public Sub SiteManagerExportListsTheMerchantsClientsAndTerminals()
        ' 6 is the CardSchemeId seeded for the merchant's card rows. A return of 0 means the file
        ' was written. The file has a first line "H,1", one AUM record and a last line "T,1".
        Assert.Equal(0, New SiteManagerImportFile().CreateFile(_db, 6, "PR028M", "PR028C", _folder))
        Assert.Equal({"H,1", "AUM,TEMPLATEMERCHANT,TEMPLATECLIENT,PR028M,PR028 Merchant,1 High Street,,,PR028C,1,,,,,28000001,PR028CO,,,,,,,,0,,1,28000002,2826-2891-:visa", "T,1"},
                     File.ReadAllLines(Directory.GetFiles(_folder, "PREXPORT_*.csv").Single()))
    End Sub

    <Fact>
    Public Sub SiteManagerExportDropsTheCommasOfAMerchantNameUsedForAnEmptyAddress()
        ' A full name containing a comma and an address of a single comma: the export writes the
        ' name without its comma in both columns.
        Execute("UPDATE Merchants_T SET MerchantFullName = ?, MerchantAddress = ? WHERE MerchantId = ?", "PR028 Merchant, Ltd", ",", 28001)
        Assert.Equal(0, New SiteManagerImportFile().CreateFile(_db, 6, "PR028M", "PR028C", _folder))
        Assert.StartsWith("AUM,TEMPLATEMERCHANT,TEMPLATECLIENT,PR028M,PR028 Merchant Ltd,PR028 Merchant Ltd,,,PR028C,1,",
                          File.ReadAllLines(Directory.GetFiles(_folder, "PREXPORT_*.csv").Single())(1))
    End Sub

    <Fact>
    Public Sub SiteManagerExportStopsAtAMerchantWithoutAcquirerNumbers()
        Execute("DELETE FROM AcquirerIds_T WHERE AcquirerIdId = ?", 2801)
        ' With the acquirer row gone, CreateFile returns 1 and writes no export file.
        Assert.Equal(1, New SiteManagerImportFile().CreateFile(_db, 6, "PR028M", "PR028C", _folder))
        Assert.Empty(Directory.GetFiles(_folder, "PREXPORT_*.csv"))
    End Sub

    <Fact>
    Public Sub LockedClientIsUnlockedWithANewChecksum()
        Dim unlock As New UnlockPRClient
        Assert.Equal(0, unlock.GetClientstoUnlock(_db, "PR028M", "PR028C"))
        ' The second call must give the same counts, so the merchant and client lists are rebuilt
        ' on each call, not appended to.
        Assert.Equal(0, unlock.GetClientstoUnlock(_db, "PR028M", "PR028C"))   ' again: the lists start afresh
        Assert.Equal({1, 1}, {unlock.NumberofMerchants, unlock.NumberofClients})
        ' Index (0, 0) is the first client of the first merchant.
        Assert.Equal(28002, unlock.GetClientId(0, 0))
        Assert.Equal(0, unlock.UnlockClient(_db, 28001, 28002))
        ' Unlocking a client that is already unlocked still returns 0.
        Assert.Equal(0, unlock.UnlockClient(_db, 28001, 28002))   ' already unlocked: still a success

        Dim client As DataRow = Execute("SELECT Locked, LoggedIn, Checksum FROM Clients_T WHERE ClientId = ?", 28002).Rows(0)
        ' Both flags were seeded as 1, and the unlock cleared both.
        Assert.Equal(0, CInt(client("Locked")))
        Assert.Equal(0, CInt(client("LoggedIn")))
        Dim checksum As String = ""
        ' Call lets a method run on a new instance as a statement. Decrypt fills checksum through
        ' its second argument.
        Call New VisibleCharacter().Decrypt(CStr(client("Checksum")), checksum)
        Assert.Equal("PR028C:2:28001:0:PR028KEY:0:0:0:1", checksum)
    End Sub

End Class
