Imports System.IO
Imports Xunit
Imports Zenvito.Library.Common
Imports Zenvito.Library.GuardianSimulator
Imports Zenvito.Library.PayRouter
Imports Zenvito.Library.TransactionData

' The simulation-mode test cases shipped with 015 (TestCases/*.xml), played through the
' ITransactionProcessor calls that the Guardian server (027) makes for a sale.
Public Class GuardianSimulatorTests

    ''' <summary>
    ''' Each row names a case file, the state expected after AuthoriseTransaction and the final
    ''' state. Only Referral.xml differs between the two: the sale is first referred, and
    ''' PedReferral then turns it into Authorised.
    ''' </summary>
    <Theory>
    <InlineData("Approve.xml", TransactionInfo.TransactionState.Authorised, TransactionInfo.TransactionState.Authorised)>
    <InlineData("Decline.xml", TransactionInfo.TransactionState.Declined, TransactionInfo.TransactionState.Declined)>
    <InlineData("Referral.xml", TransactionInfo.TransactionState.Referred, TransactionInfo.TransactionState.Authorised)>
    Public Sub TestCaseGivesItsResultThroughTheServersCalls(testCase As String, authorised As TransactionInfo.TransactionState, final As TransactionInfo.TransactionState)
        Dim transactionInfo As New TransactionInfo With {.TransType = TransactionInfo.TransactionType.Sale, .TransactionAmount = "1250"}
        ' TestCaseId is the full path of the case file in the TestCases folder beside the test
        ' assembly, and the simulator is built with that same path.
        transactionInfo.TestCaseId = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestCases", testCase)
        Dim processor As ITransactionProcessor = New TransactionSimulator(transactionInfo.TestCaseId, transactionInfo, False, Nothing)
        Dim success As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.Success

        ' An empty error string shows that construction recorded no error, unlike the missing-file
        ' case in MissingTestCaseIsReported.
        Assert.Equal("", CType(processor, TransactionSimulator).GetErrorString())
        ' Nothing works before the login.
        Assert.NotEqual(success, processor.StartTransaction("1001", "1", "pw", "en", Nothing, transactionInfo, New TillInformation))
        Assert.Equal(success, processor.LoginClient("1001", "1", "pw", Nothing))
        Assert.True(processor.LoggedIn)
        Assert.Equal(success, processor.StartTransaction("1001", "1", "pw", "en", Nothing, transactionInfo, New TillInformation))
        ' The reader reports keyed entry, and CardEnquiry must fill ExpiryDate on the same
        ' TransactionInfo object, here with 1230.
        Assert.Equal(PayRouterProcessor.CurrentCardReaderStatus.CRS_KEYED, processor.GetCardReaderStatus("1001", "1", "pw", Nothing, transactionInfo))
        Assert.Equal(success, processor.CardEnquiry("1001", "1", "pw", Nothing, transactionInfo, New CurrencyInfo))
        Assert.Equal("1230", transactionInfo.ExpiryDate)
        Assert.Equal(success, processor.AuthoriseTransaction("1001", "1", "pw", Nothing, transactionInfo))
        Assert.Equal(authorised, transactionInfo.CurrentTransactionState)
        If authorised = TransactionInfo.TransactionState.Referred Then
            Assert.Equal(success, processor.PedReferral("1001", "1", "pw", Nothing, transactionInfo, "referral"))
        End If
        Assert.Equal(final, transactionInfo.CurrentTransactionState)
        ' The authorisation code has six characters exactly when the final state is Authorised.
        ' For Decline the code must still exist, since Length is read, but must not be six long.
        Assert.Equal(final = TransactionInfo.TransactionState.Authorised, transactionInfo.AuthorisationCode.Length = 6)
        ' Confirmation and receipt must succeed for every case, the declined one included. Logging
        ' out must then clear LoggedIn.
        Assert.Equal(success, processor.ConfirmTransaction("1001", "1", "pw", "1", Nothing, transactionInfo, PayRouterProcessor.ConfirmationType.CONFIRM_REP))
        Assert.Equal(success, processor.ReceiptData("1001", "1", "pw", "", Nothing, transactionInfo, New TillInformation, True, True, False))
        Assert.Equal(success, processor.LogoutClient())
        Assert.False(processor.LoggedIn)

        ' The SecureString login gives what the String one gives.
        Dim password As New Security.SecureString
        password.AppendChar("p"c)
        Assert.Equal(success, processor.LoginClient("1001", "1", password, Nothing))
        Assert.True(processor.LoggedIn)
        ' Logging in again on the same processor succeeds with a one-character SecureString. A
        ' Nothing SecureString gives a failure code rather than an exception, since an exception
        ' would fail the test.
        Assert.NotEqual(success, processor.LoginClient("1001", "1", CType(Nothing, Security.SecureString), Nothing))
    End Sub

    <Fact>
    Public Sub MissingTestCaseIsReported()
        Dim transactionInfo As New TransactionInfo
        ' A random file name in the temp folder gives a path that is not expected to exist. The
        ' constructor records the failure in its error string instead of throwing.
        Dim simulator As New TransactionSimulator(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xml"), transactionInfo, False, Nothing)
        Assert.Contains("not found", simulator.GetErrorString())
    End Sub

End Class
