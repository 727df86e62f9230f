Imports System.IO
Imports System.Xml
Imports Xunit
Imports Zenvito.Library.Common
Imports Zenvito.Library.GuardianAutomationTesting
Imports Zenvito.Library.GuardianAutomationTesting.HandleXML
Imports Zenvito.Library.GuardianClient
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.GuardianSimulator

' Process against the Guardian service (002's fixture: 027 on loopback in simulation mode).
Public Class GuardianAutomationProcessTests
    Implements IClassFixture(Of GuardianServiceFixture)

    ''' <summary>
    ''' One fixture instance is shared by every test in the class, so its service and folder outlive
    ''' any single test.
    ''' </summary>
    Private ReadOnly _service As GuardianServiceFixture

    Public Sub New(service As GuardianServiceFixture)
        _service = service
    End Sub

    <Fact>
    Public Sub ProcessRunsTheSaleAtTheServiceAndRecordsIt()
        ' A fresh GUID in the name keeps this log apart from anything else written in the shared
        ' fixture folder.
        Dim log As String = Path.Combine(_service.Folder, "replay-" & Guid.NewGuid().ToString("N") & ".xml")
        Dim handler As New HandleXML
        Dim info As New TransactionInfo
        Dim parameters As New TransactionParameters With {.Amount = 1250, .CustomerPresent = True, .Reference = "REPLAY"}
        ' Index 0 holds the reply True to the question text the service asks, and Process later
        ' reads it back from the log.
        parameters.SetQuestionAndReply(0, "Accept or reject the transaction", "True")
        ' The log has to exist before nodes can be appended, since adding to a missing log fails
        ' with FILE_NOT_FOUND.
        handler.CreateXmlFileWithTillInformation(log, New TillInformation With {.MerchantName = "REPLAY"})
        handler.AddTransactionParameterNode(log, parameters)
        ' Points the simulator at the Approve test case, so the service approves the sale.
        Assert.Equal(PARSEFILETYPE.PARSE_OK, handler.SetSimulatorConfiguration(_service.TestCase("Approve.xml")))

        ' log is passed last, so the run's instructions, result and TestFinished are appended to
        ' the same file that holds the parameters.
        Dim authorised As Boolean = handler.Process(TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_SALE, 1250, True, "REPLAY", New TillInformation, info, log)
        ' Authorised with the answer to the question taken from the file.
        Assert.True(authorised)
        Dim doc As New XmlDocument
        doc.Load(log)
        ' The question's node records both the reply read from the file and the service's second
        ' message line.
        Assert.Equal("True", doc.SelectSingleNode("/*/ClientInstruction[Message1='Accept or reject the transaction']/QuestionResponse").InnerText)
        Assert.Equal("AUTH CODE:123456", doc.SelectSingleNode("/*/ClientInstruction[Message1='Accept or reject the transaction']/Message2").InnerText)
        ' Callback IDs written during the run start at 1.
        Assert.NotNull(doc.SelectSingleNode("/*/ClientInstruction[@CallbackID='1']"))
        ' TestFinished's Result holds the response code as text, the same value Process returned
        ' in info.
        Assert.Equal(info.ResponseCode.ToString, doc.SelectSingleNode("/*/TestFinished/@Result").Value)
        Assert.Equal("1250", doc.SelectSingleNode("/*/TransactionInfo/TransactionAmount").InnerText)
        Assert.Equal("REPLAY", doc.SelectSingleNode("/*/TillInformation/MerchantName").InnerText)
    End Sub

End Class

' The transaction log XML that the IFSF tester (002) writes through 007's HandleXML, in the order
' the tester writes it.
Public Class GuardianAutomationTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own folder, removed in
    ''' Dispose. Some tests create it themselves; the others rely on HandleXML creating it when the
    ''' log is first written.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "automation-" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete clears every file a test wrote, and the check covers tests that
        ' wrote none.
        If Directory.Exists(_folder) Then Directory.Delete(_folder, True)
    End Sub

    <Fact>
    Public Sub CompareFindsADifferingNodeAndTakesAKeywordsValue()
        Dim log As String = Path.Combine(_folder, "run.xml")
        Dim template As String = Path.Combine(_folder, "template.xml")
        Dim handler As New HandleXML
        handler.CreateXmlFileWithTillInformation(log, New TillInformation With {.MerchantName = "TEST MERCH"})
        handler.AddTestStartTimestamp(log)
        handler.AddTestFinished(log, "AUTHORISED")
        ' The template's MetaData declares keyword STAMP with a timestamp ParseFormat and
        ' Read=true, so each $STAMP$ accepts any value in that format and records it instead of
        ' comparing the text.
        File.WriteAllText(template, "<TransactionTest><MetaData><Keyword Name=""STAMP"" ParseFormat=""yyyy-MM-dd HH:mm:ss.fff"" Read=""true"" /></MetaData>" &
            "<TillInformation><MerchantName>OTHER MERCH</MerchantName></TillInformation><TestStarted>$STAMP$</TestStarted><TestFinished Result=""AUTHORISED"">$STAMP$</TestFinished></TransactionTest>")

        ' Only the merchant name differs, so the count of differences is 1.
        Assert.Equal(1, handler.CompareXmlFiles(template, log))
        Dim difference As XmlCompareErrorData = handler.GetAllXmlCompareErrorFoundList().Single()
        Assert.Equal(COMPARE_ERROR_TYPE.TEXT_ERROR, difference.ErrorType())
        ' A difference names the node, its parent and its grandparent, then the template's value
        ' before the log's.
        Assert.Equal({"MerchantName", "TillInformation", "TransactionTest", "OTHER MERCH", "TEST MERCH"},
                     {difference.Node(), difference.ParentNode(), difference.GrandParentNode(), difference.File1Value(), difference.File2Value()})
        Assert.Contains("MerchantName", handler.GetFirstCompareError())
        ' Read keywords are reported in document order, one per placeholder.
        Assert.Equal({"TestStarted", "TestFinished"}, handler.GetReadKeywordDataList().Select(Function(read) read.Node()).ToArray())
    End Sub

    <Fact>
    Public Sub ResultsDifferOnlyWhereTheMetaDataAllows()
        Dim handler As New HandleXML
        Dim results As String() = {Path.Combine(_folder, "first.xml"), Path.Combine(_folder, "second.xml"), Path.Combine(_folder, "meta.xml")}
        Directory.CreateDirectory(_folder)
        File.WriteAllText(results(0), "<TransactionTest><TestStarted>2026-01-01 10:00:00.000</TestStarted><Amount>1250</Amount></TransactionTest>")
        File.WriteAllText(results(1), "<TransactionTest><TestStarted>2026-01-02 11:30:00.000</TestStarted><Amount>1250</Amount></TransactionTest>")
        ' Compare=false lets TestStarted differ as long as it matches the RegEx and has 23
        ' characters, the length of yyyy-MM-dd HH:mm:ss.fff (4+1+2+1+2+1+2+1+2+1+2+1+3).
        File.WriteAllText(results(2), "<MetaData><Keyword Name=""TestStarted"" RegEx=""^2026-"" Length=""23"" Compare=""false"" /></MetaData>")

        ' With the meta file, only the timestamps differ, and the meta file allows that, so the
        ' result is 0.
        Assert.Equal(0, handler.CompareResultXmlFiles(results(0), results(1), results(2)))
        ' Without a meta file, the differing TestStarted counts as one error.
        Assert.Equal(1, handler.CompareResultXmlFiles(results(0), results(1), ""))
        ' The new second file has a ten-character TestStarted, which fails both the length and the
        ' RegEx, and it has no Amount node.
        File.WriteAllText(results(1), "<TransactionTest><TestStarted>2025-01-02</TestStarted></TransactionTest>")
        Assert.Equal(2, handler.CompareResultXmlFiles(results(0), results(1), results(2)))
        ' The failed rule is reported as PARSING_ERROR and the missing Amount as NODE_NOT_FOUND,
        ' in that order, which makes the count of 2 above.
        Assert.Equal({COMPARE_ERROR_TYPE.PARSING_ERROR, COMPARE_ERROR_TYPE.NODE_NOT_FOUND}, handler.GetAllXmlCompareErrorFoundList().Select(Function(e) e.ErrorType()).ToArray())
    End Sub

    <Fact>
    Public Sub SimulatorTestCaseIsWrittenAsTheSimulatorReadsIt()
        Dim handler As New HandleXML
        Dim items As New List(Of CreateConfigFileItem) From {New CreateConfigFileItem("0", "MethodReturnCodeValue", "MethodReturnCode", "LoginClient", "Simulator_config", ""),
                                                             New CreateConfigFileItem("true", "LoggedInStatus", "LoginClient", "", "", "")}
        Directory.CreateDirectory(_folder)
        Assert.Equal(PARSEFILETYPE.PARSE_OK, handler.CreateSimulatorXmlFile(_folder, "Login.xml", items))

        ' Reading the written file through the simulator itself proves its layout: no parse error
        ' is reported and LoginClient succeeds.
        Dim simulator As New TransactionSimulator(Path.Combine(_folder, "Login.xml"), New Zenvito.Library.TransactionData.TransactionInfo, False, Nothing)
        Assert.Equal("", simulator.GetErrorString())
        Assert.Equal(MethodReturnCodes.MethodReturnCode.Success, simulator.LoginClient("1001", "1", "secret", Nothing))
        ' The same file is accepted as a simulator configuration but rejected as a Guardian server
        ' one with NODE_MISSING.
        Assert.Equal(PARSEFILETYPE.PARSE_OK, handler.SetSimulatorConfiguration(Path.Combine(_folder, "Login.xml")))
        Assert.Equal(PARSEFILETYPE.NODE_MISSING, handler.SetGuardianServerConfiguration(Path.Combine(_folder, "Login.xml")))
        ' CreateSimulatorXmlFile doesn't create a missing folder; it reports DIRECTORY_NOT_FOUND.
        Assert.Equal(PARSEFILETYPE.DIRECTORY_NOT_FOUND, handler.CreateSimulatorXmlFile(Path.Combine(_folder, "missing"), "Login.xml", items))
    End Sub

    <Fact>
    Public Sub TillInformationIsWrittenIntoTheGuardianConfiguration()
        ' The shipped configuration beside the test binaries is the source, and the result is
        ' written to a separate path.
        Dim shipped As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "norsato", "guardian", "config", "GuardianConfig.xml")
        Dim written As String = Path.Combine(_folder, "GuardianConfig.xml")
        Dim handler As New HandleXML
        Assert.Equal(PARSEFILETYPE.PARSE_OK, handler.UpdateConfigFile(shipped, written, New TillInformation With {.MerchantName = "REPLAY SHOP"}, Nothing, Nothing))

        Dim config As GuardianConfig = Nothing
        ' Loading the written file with the server's test loader checks that it is still a valid
        ' Guardian configuration and carries the new merchant name.
        Assert.Equal(0, GuardianConfigConstants.LoadGuardianServerTestConfig(config, written))
        Assert.Equal("REPLAY SHOP", config.CommonConfig.TillInformation.MerchantName)
        Assert.True(config.AdminConfig.SimulationMode)
        Assert.Equal(PARSEFILETYPE.PARSE_OK, handler.SetGuardianServerConfiguration(written))
    End Sub

    <Fact>
    Public Sub ErrorCheckFileTakesTheErrorsGiven()
        Dim handler As New HandleXML
        Dim source As String = Path.Combine(_folder, "check.xml"), written As String = Path.Combine(_folder, "written.xml")
        Directory.CreateDirectory(_folder)
        ' The source already lists an expected error and an ignored error, both of which the
        ' update must drop.
        File.WriteAllText(source, "<ErrorCheck><ExpectedError>Old</ExpectedError><IgnoredError>Card removed</IgnoredError></ErrorCheck>")
        Dim parameters As New ErrorCheckingParameters
        parameters.ExpectedErrors.Add("Declined")
        ' UpdateErrorCheckFile writes the lists from parameters in place of the source's lists; it
        ' does not add to them.
        Assert.Equal(PARSEFILETYPE.PARSE_OK, handler.UpdateErrorCheckFile(source, written, parameters))

        Dim read As ErrorCheckingParameters = Nothing
        Assert.Equal(PARSEFILETYPE.PARSE_OK, handler.ReadErrorCheckParameters(written, read))
        Assert.Equal({"Declined"}, read.ExpectedErrors)
        ' IgnoredErrors was empty in parameters, so the written file has none, although the source
        ' had one.
        Assert.Empty(read.IgnoredErrors)
    End Sub

    <Fact>
    Public Sub LogHoldsTheWholeTransaction()
        Dim log As String = Path.Combine(_folder, "logs", "run.xml")
        Dim handler As New HandleXML
        ' Two products are offered, but the count of 1 given to AddFuelParameterNode writes only
        ' the first.
        Dim products() As FuelProductInformation = {New FuelProductInformation With {.ProductCode = "1", .Amount = "1000", .Litres = "800"},
                                                     New FuelProductInformation With {.ProductCode = "2", .Amount = "250"}}
        Dim parameters As New TransactionParameters With {.Amount = 1250, .CustomerPresent = True}
        parameters.SetQuestionAndReply(0, "Accept?", "False")

        ' The log sits in a logs subfolder that doesn't exist yet, so creating the file also
        ' creates the folder.
        handler.CreateXmlFileWithTillInformation(log, New TillInformation With {.MerchantName = "TEST MERCH"})
        handler.AddTestStartTimestamp(log)
        Assert.Equal(HandleXML.PARSEFILETYPE.PARSE_OK, handler.AddFuelParameterNode(log, products, 1))
        handler.AddTransactionParameterNode(log, parameters)
        ' Each callback ID is taken from the log itself: the current maximum plus 1 gives 1, then
        ' 2.
        For Each message As String In {"INSERT CARD", "Accept or reject the transaction"}
            handler.AddClientInstructionNode(handler.ReadMaxCallBackID(log) + 1, log, New ClientInstruction With {.Message1 = message, .QuestionResponse = True})
        Next
        handler.AddTestFinished(log, "AUTHORISED")
        Dim result As New TransactionInfo With {.ResponseCode = TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_AUTHORISED, .AuthorisationCode = "123456"}
        Assert.Equal(HandleXML.PARSEFILETYPE.PARSE_OK, handler.AddTransactionInfoNode(result, log))

        Dim doc As New XmlDocument
        doc.Load(log)
        ' The root's children appear in exactly the order the Add calls were made.
        Assert.Equal({"TillInformation", "TestStarted", "FuelProducts", "TransactionParameters", "ClientInstruction", "ClientInstruction", "TestFinished", "TransactionInfo"},
                     doc.DocumentElement.ChildNodes.Cast(Of XmlNode).Select(Function(n) n.Name).ToArray())
        Assert.Equal("TEST MERCH", doc.SelectSingleNode("/*/TillInformation/MerchantName").InnerText)
        Assert.Equal("1", doc.SelectSingleNode("/*/FuelProducts/FuelProduct/ProductCode").InnerText)
        ' Only one FuelProduct node is written, as the count limited it.
        Assert.Equal(1, doc.SelectNodes("/*/FuelProducts/FuelProduct").Count)
        Assert.Equal("1250", doc.SelectSingleNode("/*/TransactionParameters/Amount").InnerText)
        Assert.Equal("False", doc.SelectSingleNode("/*/TransactionParameters/QuestionReply[@Message='Accept?']/@Reply").Value)
        Assert.Equal("Accept or reject the transaction", doc.SelectSingleNode("/*/ClientInstruction[@CallbackID='2']/Message1").InnerText)
        Assert.Equal(2, handler.ReadMaxCallBackID(log))
        Assert.Equal("AUTHORISED", doc.SelectSingleNode("/*/TestFinished/@Result").Value)
        ' TRANSINFO_RC_AUTHORISED is written as its numeric value, 1.
        Assert.Equal("1", doc.SelectSingleNode("/*/TransactionInfo/ResponseCode").InnerText)
        Assert.Equal("123456", doc.SelectSingleNode("/*/TransactionInfo/AuthorisationCode").InnerText)
    End Sub

    <Fact>
    Public Sub NodesAreNotAddedWithoutALog()
        Dim log As String = Path.Combine(_folder, "missing.xml")
        Dim handler As New HandleXML
        ' Nodes are only appended to an existing log; a missing one is never created here.
        Assert.Equal(HandleXML.PARSEFILETYPE.FILE_NOT_FOUND, handler.AddFuelParameterNode(log, Nothing))
        ' A missing log reads as maximum callback ID 0, so the first instruction would get ID 1.
        Assert.Equal(0, handler.ReadMaxCallBackID(log))
        Assert.False(File.Exists(log))
    End Sub

    ''' <summary>A run recorded as the IFSF tester records it, read back.</summary>
    <Fact>
    Public Sub RecordedRunIsReadBack()
        Dim log As String = Path.Combine(_folder, "run.xml")
        Dim handler As New HandleXML
        ' Deleted=True must survive the round trip; it reads back as the text True.
        Dim products() As FuelProductInformation = {New FuelProductInformation With {.ProductCode = "7", .Amount = "1000", .Deleted = True}}
        handler.CreateXmlFileWithTillInformation(log, New TillInformation With {.MerchantName = "TEST MERCH", .TillNumber = "3"})
        ' With no count given, every product in the array is written.
        handler.AddFuelParameterNode(log, products)
        handler.AddTransactionParameterNode(log, New TransactionParameters With {.Amount = 1250, .TransactionType = TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.TRANSACTIONHOOK_TRANSACTIONTYPE_REFUND})
        For Each instruction As ClientInstruction In {New ClientInstruction With {.Instruction = ClientInstruction.InstructionType.AskQuestion, .Message1 = "Accept?", .QuestionResponse = False},
                                                      New ClientInstruction With {.Instruction = ClientInstruction.InstructionType.AskQuestion, .Message1 = "Signature OK?", .QuestionResponse = True},
                                                      New ClientInstruction With {.Instruction = ClientInstruction.InstructionType.GetValue, .Message1 = "Enter PIN", .EnterdValue = "1234"}}
            ' The three instructions get IDs 1 to 3: two questions with opposite answers and one
            ' entered value.
            handler.AddClientInstructionNode(handler.ReadMaxCallBackID(log) + 1, log, instruction)
        Next

        Dim till As TillInformation = Nothing
        Dim read() As FuelProductInformation = Nothing
        Dim parameters As TransactionParameters = Nothing
        Dim root As String = ""
        Assert.Equal(HandleXML.PARSEFILETYPE.PARSE_OK, handler.ReadTillInfo(log, till, True))
        Assert.Equal({"TEST MERCH", "3"}, {till.MerchantName, till.TillNumber})
        Assert.Equal(HandleXML.PARSEFILETYPE.PARSE_OK, handler.ReadFuelInfo(log, read, True))
        Assert.Equal({"7", "1000", "True"}, {read(0).ProductCode, read(0).Amount, CStr(read(0).Deleted)})
        Assert.Equal(HandleXML.PARSEFILETYPE.PARSE_OK, handler.ReadTransactionParameters(log, parameters))
        Assert.Equal(1250, parameters.Amount)
        Assert.Equal(TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.TRANSACTIONHOOK_TRANSACTIONTYPE_REFUND, parameters.TransactionType)
        ' ReadQuestionResponse finds the answer by the instruction's Message1 text.
        Assert.True(handler.ReadQuestionResponse(log, "Signature OK?"))
        Assert.False(handler.ReadQuestionResponse(log, "Accept?"))
        ' ReadTransactionPromptData returns the EnterdValue recorded for the GetValue prompt with
        ' that message.
        Assert.Equal("1234", handler.ReadTransactionPromptData(log, "Enter PIN"))
        Assert.Equal(HandleXML.PARSEFILETYPE.PARSE_OK, handler.ObtainRootNodeName(log, root))
        Assert.Equal("TransactionTest", root)
        Assert.Equal(HandleXML.PARSEFILETYPE.FILE_NOT_FOUND, handler.ReadTillInfo(Path.Combine(_folder, "none.xml"), till))
    End Sub

    ''' <summary>Entries outside the window are not checked; expected and ignored errors don't count.</summary>
    <Fact>
    Public Sub LogCheckFindsErrorsAndExceptionsInTheWindow()
        Dim logFile As String = Path.Combine(_folder, "guardian.log")
        Dim errorCheckFile As String = Path.Combine(_folder, "errorcheck.xml")
        Dim handler As New HandleXML
        Directory.CreateDirectory(_folder)
        ' Relative to the first entry, the file holds an EXCEPTION with a stack-trace line at 0 s,
        ' ERROR lines at 1 s and 2 s, an INFO line mentioning Exception at 3 s, and another
        ' EXCEPTION at 9 s.
        File.WriteAllLines(logFile, {"2026-01-01 10:00:00.000 EXCEPTION System.Exception: before", "   at Before()",
                                     "2026-01-01 10:00:01.000 ERROR Card declined", "2026-01-01 10:00:02.000 ERROR Socket closed",
                                     "2026-01-01 10:00:03.000 INFO Exception text in a message", "2026-01-01 10:00:09.000 EXCEPTION System.Exception: after"})
        File.WriteAllText(errorCheckFile, "<ErrorCheck><ExpectedError>Card declined</ExpectedError><IgnoredError>Socket</IgnoredError></ErrorCheck>")
        ' The window runs from 0.5 s to 5 s after the first entry, so only the entries at 1, 2 and
        ' 3 seconds fall inside it.
        Dim start As Long = handler.GetUnixDateTimeInMilliSeconds("2026-01-01 10:00:00.500")
        Dim finish As Long = handler.GetUnixDateTimeInMilliSeconds("2026-01-01 10:00:05.000")
        ' GetUnixDateTimeInMilliSeconds counts milliseconds: 5.000 s minus 0.500 s is 4500.
        Assert.Equal(4500, finish - start)

        ' Inside the window, Card declined is expected, Socket closed contains the ignored text
        ' Socket, and the INFO line is not an error despite its wording, so nothing is reported.
        Assert.Equal(HandleXML.PARSEFILETYPE.PARSE_OK, handler.CheckLogFile(logFile, start, finish, errorCheckFile))
        ' With no error-check file, both ERROR lines count.
        Assert.Equal(HandleXML.PARSEFILETYPE.ERROR_FOUND, handler.CheckLogFile(logFile, start, finish))
        Assert.Contains("Socket closed", handler.GetCheckLogFileErrorAndException())
        ' Starting 1000 ms earlier, 0.5 s before the first entry, brings the first EXCEPTION into
        ' the window, while the one at 9 s stays outside.
        Assert.Equal(HandleXML.PARSEFILETYPE.EXCEPTION_FOUND, handler.CheckLogFile(logFile, start - 1000, finish, errorCheckFile))
        Assert.Contains("before", handler.GetCheckLogFileException())
        Assert.DoesNotContain("after", handler.GetCheckLogFileException())
        ' An expected error that is not in the window is an error too.
        Assert.Equal(HandleXML.PARSEFILETYPE.ERROR_FOUND, handler.CheckLogFile(logFile, start + 1000, finish, errorCheckFile))
    End Sub

    ''' <summary>The run's window starts at SetTestStartDateTime and ends now.</summary>
    <Fact>
    Public Sub LogFilesAreCheckedFromTheTestStart()
        Dim logFile As String = Path.Combine(_folder, "guardian.log")
        Dim handler As New HandleXML
        Directory.CreateDirectory(_folder)
        File.WriteAllLines(logFile, {"2026-01-01 10:00:01.000 ERROR Old fault"})
        ' Without a test start there is no window, so the check refuses to run and returns
        ' DATE_TIME_NOT_SET.
        Assert.Equal(HandleXML.PARSEFILETYPE.DATE_TIME_NOT_SET, handler.CheckForExceptionAndErrorInLogFiles(logFile))
        handler.SetTestStartDateTime()
        ' The existing entry is older than the start just set, so it lies outside the window.
        Assert.Equal(HandleXML.PARSEFILETYPE.PARSE_OK, handler.CheckForExceptionAndErrorInLogFiles(logFile))
        ' GetDateStamp gives the current time in the log's own format, so this entry lies after
        ' the start and is checked.
        File.AppendAllLines(logFile, {handler.GetDateStamp() & " ERROR New fault"})
        Assert.Equal(HandleXML.PARSEFILETYPE.ERROR_FOUND, handler.CheckForExceptionAndErrorInLogFiles(logFile))
        ' The reported text, once trimmed, is exactly the offending line, the second in the file.
        Assert.Equal(handler.GetCheckLogFileErrorAndException().Trim(), File.ReadAllLines(logFile)(1))
    End Sub

End Class
