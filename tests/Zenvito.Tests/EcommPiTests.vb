Imports System.IO
Imports Xunit
Imports Zenvito.Library.EcommPi
Imports Zenvito.Library.TransactionData
Imports Gateway = EcommPiGateway.EcommPiGateway

' E-commerce token payments, refunds and lookups through 025 against the gateway stand-in
' (stubs/EcommPiGateway), run in this process on a free loopback port, as the Guardian server's
' ProcessEcommPiTransaction (027) drives them.
Public Class EcommPiTests
    Implements IDisposable

    ''' <summary>
    ''' The gateway's integration credentials KEY:PW match the key and password given to Initialise,
    ''' and the reporting ones, reports:secret, match those passed to GetTransactionId.
    ''' </summary>
    Private ReadOnly _gateway As New Gateway() With {.IntegrationCredentials = "KEY:PW", .MspCredentials = "reports:secret", .Vendor = "shop"}
    Private ReadOnly _pi As New PiProcessor
    Private ReadOnly _token As String

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own gateway and its own
    ''' deferred payment.
    ''' </summary>
    Public Sub New()
        _gateway.Start()
        ' A deferred payment of 1250 GBP on a card ending 0006 is registered, and its token goes
        ' into every transaction the tests build.
        _token = _gateway.AddDeferred(1250, "GBP", "4929000000006", "1230")
        ' The defaults file shipped beside GuardianConfig.xml.
        Dim defaults As PiDefaultFieldValues = New PiDefaultFieldValues().LoadEcommPiDefaults(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "norsato", "guardian", "config"))
        ' Checking a known default shows the defaults file was found in the output folder.
        Assert.Equal("Guardian", defaults.CustomerFirstName)
        ' The gateway URL ends in a slash, which later calls rely on when appending
        ' gateway/refund, so it is trimmed only for Initialise.
        Assert.Equal(0, _pi.Initialise(defaults, _gateway.Url.TrimEnd("/"c), "shop", "KEY", "PW"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _gateway.Dispose()
    End Sub

    ''' <summary>
    ''' Every transaction built here carries the constructor's token, GBP and the given amount
    ''' string.
    ''' </summary>
    Private Function Transaction(type As TransactionInfo.TransactionType, amount As String) As TransactionInfo
        Return New TransactionInfo With {.TransType = type, .TransactionAmount = amount, .CurrencyCode = "GBP", .Token = _token}
    End Function

    <Fact>
    Public Sub TokenPaymentIsAuthorised()
        Dim sale As TransactionInfo = Transaction(TransactionInfo.TransactionType.Sale, "1250")
        ' A return of 0 means the exchange completed; the outcome is read from
        ' CurrentTransactionState, which is why the decline of 200000 below also returns 0 but
        ' ends Failed.
        Assert.Equal(0, _pi.CompleteTransaction(sale))
        Assert.Equal(TransactionInfo.TransactionState.Authorised, sale.CurrentTransactionState)
        Assert.Equal(6, sale.AuthorisationCode.Length)
        Assert.EndsWith("0006", sale.CardNumber)

        ' The token is used up: the second completion looks the card up and pays afresh.
        Dim again As TransactionInfo = Transaction(TransactionInfo.TransactionType.Sale, "1250")
        Assert.Equal(0, _pi.CompleteTransaction(again))
        Assert.Equal(TransactionInfo.TransactionState.Authorised, again.CurrentTransactionState)
        Assert.NotEqual(sale.AuthorisationCode, again.AuthorisationCode)

        Dim declined As TransactionInfo = Transaction(TransactionInfo.TransactionType.Sale, "200000")
        Assert.Equal(0, _pi.CompleteTransaction(declined))
        Assert.Equal(TransactionInfo.TransactionState.Failed, declined.CurrentTransactionState)
    End Sub

    <Fact>
    Public Sub RefundFindsThePaymentThroughReporting()
        Assert.Equal(0, _pi.CompleteTransaction(Transaction(TransactionInfo.TransactionType.Sale, "1250")))

        Dim refund As TransactionInfo = Transaction(TransactionInfo.TransactionType.Refund, "1000")
        ' GetTransactionId finds the payment of 1250 through the reporting credentials and
        ' replaces the refund's token with that payment's id.
        Assert.Equal(0, New MspGetTransactionId().GetTransactionId(refund, _gateway.Url, "shop", "reports", "secret"))
        Assert.NotEqual(_token, refund.Token)
        Assert.Equal(0, _pi.RefundTransaction(refund))
        Assert.Equal(TransactionInfo.TransactionState.Authorised, refund.CurrentTransactionState)

        ' What is left of the payment is less than a second refund of 1000.
        Dim second As TransactionInfo = Transaction(TransactionInfo.TransactionType.Refund, "1000")
        ' After the first refund of 1000, 250 of the 1250 is left, so this refund of 1000 is
        ' refused and the one of 250 goes through.
        Assert.Equal(0, New MspGetTransactionId().GetTransactionId(second, _gateway.Url, "shop", "reports", "secret"))
        Assert.NotEqual(0, _pi.RefundTransaction(second))
        Dim rest As TransactionInfo = Transaction(TransactionInfo.TransactionType.Refund, "250")
        Assert.Equal(0, New MspGetTransactionId().GetTransactionId(rest, _gateway.Url, "shop", "reports", "secret"))
        Assert.Equal(0, _pi.RefundTransaction(rest))
        ' No related payment covers a larger amount.
        Assert.NotEqual(0, New MspGetTransactionId().GetTransactionId(Transaction(TransactionInfo.TransactionType.Refund, "5000"), _gateway.Url, "shop", "reports", "secret"))
    End Sub

    <Fact>
    Public Sub LookupGivesTheCardForADirectRefund()
        Dim refund As TransactionInfo = Transaction(TransactionInfo.TransactionType.Refund, "700")
        Dim cardIdentifier As String = ""
        ' The lookup fills the card identifier and card number but runs no transaction, so the
        ' state stays NoTransactionState.
        Assert.Equal(0, _pi.GetTransactionDetails(refund, cardIdentifier))
        Assert.NotEmpty(cardIdentifier)
        Assert.EndsWith("0006", refund.CardNumber)
        Assert.Equal(TransactionInfo.TransactionState.NoTransactionState, refund.CurrentTransactionState)

        ' The card identifier from the lookup serves as the token for the direct refund sent to
        ' the gateway/refund endpoint.
        refund.Token = cardIdentifier
        Dim direct As New DirectRefundProcessor
        Assert.Equal(0, direct.Initialise(refund, _gateway.Url & "gateway/refund", "shop", "E"))
        Assert.Equal(0, direct.ProcessTransaction())
        Assert.Equal(TransactionInfo.TransactionState.Authorised, refund.CurrentTransactionState)
        Assert.Equal(6, refund.AuthorisationCode.Length)

        refund.Token = "unknown"
        ' The same processor is initialised again with an unknown token, and processing then
        ' returns non-zero.
        Assert.Equal(0, direct.Initialise(refund, _gateway.Url & "gateway/refund", "shop", "E"))
        Assert.NotEqual(0, direct.ProcessTransaction())
    End Sub

End Class
