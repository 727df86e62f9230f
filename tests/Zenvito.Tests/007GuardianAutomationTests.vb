Imports System.IO
Imports System.Xml
Imports Xunit
Imports Zenvito.Library.Common
Imports Zenvito.Library.GuardianAutomationTesting
Imports Zenvito.Library.GuardianClient

' The transaction log XML that the IFSF tester (002) writes through 007's HandleXML, in the order
' the tester writes it.
Public Class GuardianAutomationTests
    Implements IDisposable

    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "automation-" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(_folder) Then Directory.Delete(_folder, True)
    End Sub

    <Fact>
    Public Sub LogHoldsTheWholeTransaction()
        Dim log As String = Path.Combine(_folder, "logs", "run.xml")
        Dim handler As New HandleXML
        Dim products() As FuelProductInformation = {New FuelProductInformation With {.ProductCode = "1", .Amount = "1000", .Litres = "800"},
                                                     New FuelProductInformation With {.ProductCode = "2", .Amount = "250"}}
        Dim parameters As New TransactionParameters With {.Amount = 1250, .CustomerPresent = True}
        parameters.SetQuestionAndReply(0, "Accept?", "False")

        handler.CreateXmlFileWithTillInformation(log, New TillInformation With {.MerchantName = "TEST MERCH"})
        handler.AddTestStartTimestamp(log)
        Assert.Equal(HandleXML.PARSEFILETYPE.PARSE_OK, handler.AddFuelParameterNode(log, products, 1))
        handler.AddTransactionParameterNode(log, parameters)
        For Each message As String In {"INSERT CARD", "Accept or reject the transaction"}
            handler.AddClientInstructionNode(handler.ReadMaxCallBackID(log) + 1, log, New ClientInstruction With {.Message1 = message, .QuestionResponse = True})
        Next
        handler.AddTestFinished(log, "AUTHORISED")
        Dim result As New TransactionInfo With {.ResponseCode = TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_AUTHORISED, .AuthorisationCode = "123456"}
        Assert.Equal(HandleXML.PARSEFILETYPE.PARSE_OK, handler.AddTransactionInfoNode(result, log))

        Dim doc As New XmlDocument
        doc.Load(log)
        Assert.Equal({"TillInformation", "TestStarted", "FuelProducts", "TransactionParameters", "ClientInstruction", "ClientInstruction", "TestFinished", "TransactionInfo"},
                     doc.DocumentElement.ChildNodes.Cast(Of XmlNode).Select(Function(n) n.Name).ToArray())
        Assert.Equal("TEST MERCH", doc.SelectSingleNode("/*/TillInformation/MerchantName").InnerText)
        Assert.Equal("1", doc.SelectSingleNode("/*/FuelProducts/FuelProduct/ProductCode").InnerText)
        Assert.Equal(1, doc.SelectNodes("/*/FuelProducts/FuelProduct").Count)
        Assert.Equal("1250", doc.SelectSingleNode("/*/TransactionParameters/Amount").InnerText)
        Assert.Equal("False", doc.SelectSingleNode("/*/TransactionParameters/QuestionReply[@Message='Accept?']/@Reply").Value)
        Assert.Equal("Accept or reject the transaction", doc.SelectSingleNode("/*/ClientInstruction[@CallbackID='2']/Message1").InnerText)
        Assert.Equal(2, handler.ReadMaxCallBackID(log))
        Assert.Equal("AUTHORISED", doc.SelectSingleNode("/*/TestFinished/@Result").Value)
        Assert.Equal("1", doc.SelectSingleNode("/*/TransactionInfo/ResponseCode").InnerText)
        Assert.Equal("123456", doc.SelectSingleNode("/*/TransactionInfo/AuthorisationCode").InnerText)
    End Sub

    <Fact>
    Public Sub NodesAreNotAddedWithoutALog()
        Dim log As String = Path.Combine(_folder, "missing.xml")
        Dim handler As New HandleXML
        Assert.Equal(HandleXML.PARSEFILETYPE.FILE_NOT_FOUND, handler.AddFuelParameterNode(log, Nothing))
        Assert.Equal(0, handler.ReadMaxCallBackID(log))
        Assert.False(File.Exists(log))
    End Sub

    ''' <summary>A run recorded as the IFSF tester records it, read back.</summary>
    <Fact>
    Public Sub RecordedRunIsReadBack()
        Dim log As String = Path.Combine(_folder, "run.xml")
        Dim handler As New HandleXML
        Dim products() As FuelProductInformation = {New FuelProductInformation With {.ProductCode = "7", .Amount = "1000", .Deleted = True}}
        handler.CreateXmlFileWithTillInformation(log, New TillInformation With {.MerchantName = "TEST MERCH", .TillNumber = "3"})
        handler.AddFuelParameterNode(log, products)
        handler.AddTransactionParameterNode(log, New TransactionParameters With {.Amount = 1250, .TransactionType = TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.TRANSACTIONHOOK_TRANSACTIONTYPE_REFUND})
        For Each instruction As ClientInstruction In {New ClientInstruction With {.Instruction = ClientInstruction.InstructionType.AskQuestion, .Message1 = "Accept?", .QuestionResponse = False},
                                                      New ClientInstruction With {.Instruction = ClientInstruction.InstructionType.AskQuestion, .Message1 = "Signature OK?", .QuestionResponse = True},
                                                      New ClientInstruction With {.Instruction = ClientInstruction.InstructionType.GetValue, .Message1 = "Enter PIN", .EnterdValue = "1234"}}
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
        Assert.True(handler.ReadQuestionResponse(log, "Signature OK?"))
        Assert.False(handler.ReadQuestionResponse(log, "Accept?"))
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
        File.WriteAllLines(logFile, {"2026-01-01 10:00:00.000 EXCEPTION System.Exception: before", "   at Before()",
                                     "2026-01-01 10:00:01.000 ERROR Card declined", "2026-01-01 10:00:02.000 ERROR Socket closed",
                                     "2026-01-01 10:00:03.000 INFO Exception text in a message", "2026-01-01 10:00:09.000 EXCEPTION System.Exception: after"})
        File.WriteAllText(errorCheckFile, "<ErrorCheck><ExpectedError>Card declined</ExpectedError><IgnoredError>Socket</IgnoredError></ErrorCheck>")
        Dim start As Long = handler.GetUnixDateTimeInMilliSeconds("2026-01-01 10:00:00.500")
        Dim finish As Long = handler.GetUnixDateTimeInMilliSeconds("2026-01-01 10:00:05.000")
        Assert.Equal(4500, finish - start)

        Assert.Equal(HandleXML.PARSEFILETYPE.PARSE_OK, handler.CheckLogFile(logFile, start, finish, errorCheckFile))
        Assert.Equal(HandleXML.PARSEFILETYPE.ERROR_FOUND, handler.CheckLogFile(logFile, start, finish))
        Assert.Contains("Socket closed", handler.GetCheckLogFileErrorAndException())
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
        Assert.Equal(HandleXML.PARSEFILETYPE.DATE_TIME_NOT_SET, handler.CheckForExceptionAndErrorInLogFiles(logFile))
        handler.SetTestStartDateTime()
        Assert.Equal(HandleXML.PARSEFILETYPE.PARSE_OK, handler.CheckForExceptionAndErrorInLogFiles(logFile))
        File.AppendAllLines(logFile, {handler.GetDateStamp() & " ERROR New fault"})
        Assert.Equal(HandleXML.PARSEFILETYPE.ERROR_FOUND, handler.CheckForExceptionAndErrorInLogFiles(logFile))
        Assert.Equal(handler.GetCheckLogFileErrorAndException().Trim(), File.ReadAllLines(logFile)(1))
    End Sub

End Class
