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

End Class
