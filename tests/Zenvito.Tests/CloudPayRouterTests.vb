Imports System.IO
Imports Xunit
Imports Zenvito.Library.CloudPayRouter
Imports Zenvito.Library.Common
Imports Zenvito.Library.PayRouter
Imports Zenvito.Library.TransactionData
Imports CloudEndpoint = RetailCloudEndpoint.RetailCloudEndpoint

' Payments through CloudPayRouterProcessor against the retail cloud stand-in
' (stubs/RetailCloudEndpoint), run in this process on a free loopback port. Each attempt calls
' Application.DoEvents: run with DISPLAY set (Xvfb).
Public Class CloudPayRouterTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own temporary folder, because xUnit builds a new class instance for every
    ''' test; Dispose deletes the folder recursively.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "cloud-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The endpoint is started in the constructor and disposed after each test. As a result, Busy
    ''' and Attempts set by one test never carry over into another.
    ''' </summary>
    Private ReadOnly _endpoint As New CloudEndpoint()
    Private Const Success As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.Success

    Public Sub New()
        Directory.CreateDirectory(_folder)
        _endpoint.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _endpoint.Dispose()
        Directory.Delete(_folder, True)
    End Sub

    ' A processor as the Guardian server (027) makes it, its CloudPayRouterConfiguration.json
    ' beside the configuration file.
    Private Function NewProcessor(Optional retryCount As Integer = 3) As ITransactionProcessor
        ' The JSON is rewritten on every call, so each new processor reads the RetryCount that was
        ' requested for it.
        File.WriteAllText(Path.Combine(_folder, "CloudPayRouterConfiguration.json"),
            "{""CloudEndPoint"":""" & _endpoint.Url & """,""UserName"":""guardian"",""TerminalName"":""POS01"",""RequestTimeout"":10,""RetryCount"":" & retryCount & "}")
        Dim processor As New CloudPayRouterProcessor(Path.Combine(_folder, "PrClientConfig.xml"), False, Nothing, False, False, False, False)
        ' A failed login fails the test here, so every payment test starts from a logged-in
        ' processor.
        Assert.Equal(Success, processor.LoginClient("1001", "POS01", "", Nothing))
        Return processor
    End Function

    Private Shared Function Sale(amount As String) As TransactionInfo
        Return New TransactionInfo With {.TransType = TransactionInfo.TransactionType.Sale, .TransactionAmount = amount, .CurrencyCode = "826"}
    End Function

    <Fact>
    Public Sub PaymentIsAuthorisedAndConfirmed()
        Dim processor As ITransactionProcessor = NewProcessor()
        Dim transactionInfo As TransactionInfo = Sale("1250")

        ' Success only means an answer came back. Whether the payment was approved is read from
        ' CurrentTransactionState.
        Assert.Equal(Success, processor.AuthoriseTransaction("1001", "POS01", "pw", Nothing, transactionInfo))
        Assert.Equal(TransactionInfo.TransactionState.Authorised, transactionInfo.CurrentTransactionState)
        ' The authorisation code is six characters long and must appear on the customer receipt.
        Assert.Equal(6, transactionInfo.AuthorisationCode.Length)
        Assert.Contains("AUTH CODE: " & transactionInfo.AuthorisationCode, transactionInfo.CustomerRenderedReceipt)
        ' Confirming the payment leaves its state at Authorised.
        Assert.Equal(Success, processor.ConfirmTransaction("1001", "POS01", "pw", "POS01", Nothing, transactionInfo, PayRouterProcessor.ConfirmationType.CONFIRM_REP))
        Assert.Equal(TransactionInfo.TransactionState.Authorised, transactionInfo.CurrentTransactionState)

        ' Declines and referrals are answers, not failures: the state tells them apart.
        Dim declined As TransactionInfo = Sale("200000")
        Assert.Equal(Success, processor.AuthoriseTransaction("1001", "POS01", "pw", Nothing, declined))
        Assert.Equal(TransactionInfo.TransactionState.Declined, declined.CurrentTransactionState)
        ' The endpoint's answer depends on the amount: 200000 comes back Declined and 1201 comes
        ' back Referred.
        Dim referred As TransactionInfo = Sale("1201")
        Assert.Equal(Success, processor.AuthoriseTransaction("1001", "POS01", "pw", Nothing, referred))
        Assert.Equal(TransactionInfo.TransactionState.Referred, referred.CurrentTransactionState)
    End Sub

    <Fact>
    Public Sub CancelledPaymentReadsBackCancelled()
        Dim processor As ITransactionProcessor = NewProcessor()
        Dim transactionInfo As TransactionInfo = Sale("1250")
        Assert.Equal(Success, processor.AuthoriseTransaction("1001", "POS01", "pw", Nothing, transactionInfo))

        ' The cancel call itself leaves the state at Authorised. Only the receipt inquiry that
        ' follows reads it back as Cancelled.
        Assert.Equal(Success, processor.CancelTransaction("1001", "POS01", "pw", Nothing, transactionInfo))
        Assert.Equal(TransactionInfo.TransactionState.Authorised, transactionInfo.CurrentTransactionState)
        ' After a cancel the receipts come from a payment inquiry.
        Assert.Equal(Success, processor.ReceiptData("1001", "POS01", "pw", "", Nothing, transactionInfo, New TillInformation, True, True, True))
        Assert.Equal(TransactionInfo.TransactionState.Cancelled, transactionInfo.CurrentTransactionState)
        ' Receipts fetched after the cancel carry the DUPLICATE marking.
        Assert.Contains("DUPLICATE", transactionInfo.MerchantRenderedReceipt)
        ' A second cancel of the same payment is refused.
        Assert.Equal(Success, processor.CancelTransaction("1001", "POS01", "pw", Nothing, transactionInfo))
        Assert.Equal(TransactionInfo.TransactionState.Declined, transactionInfo.CurrentTransactionState)
        ' Without an RRN nothing is sent.
        transactionInfo.MerchantReferenceNumber = ""
        ' With an empty reference number the call returns something other than Success. By
        ' contrast, the refused second cancel above still returns Success, with the state set to
        ' Declined.
        Assert.NotEqual(Success, processor.CancelTransaction("1001", "POS01", "pw", Nothing, transactionInfo))
    End Sub

    <Fact>
    Public Sub RetriesOnBadGatewayUnavailableAndTimeout()
        ' Busy = 2 has the endpoint turn away the first two attempts. With three tries the third
        ' one is authorised, so Attempts records 1, 2 and 3.
        _endpoint.Busy = 2
        Dim transactionInfo As TransactionInfo = Sale("1250")
        Assert.Equal(Success, NewProcessor(3).AuthoriseTransaction("1001", "POS01", "pw", Nothing, transactionInfo))
        Assert.Equal(TransactionInfo.TransactionState.Authorised, transactionInfo.CurrentTransactionState)
        Assert.Equal({1, 2, 3}, _endpoint.Attempts)

        ' Attempts is cleared so the check below counts only the second processor. With RetryCount
        ' 2 it gives up after two attempts, and the payment does not succeed.
        _endpoint.Attempts.Clear()
        Assert.NotEqual(Success, NewProcessor(2).AuthoriseTransaction("1001", "POS01", "pw", Nothing, Sale("1250")))
        Assert.Equal({1, 2}, _endpoint.Attempts)
    End Sub

End Class
