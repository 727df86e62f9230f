Imports System.IO
Imports PayRouterSwitch
Imports Xunit
Imports Zenvito.Library.Database
Imports Zenvito.Library.PrClient

''' <summary>The stand-in PayRouter switch, one for the test class, listening on a free loopback port.</summary>
Public Class PayRouterSwitchFixture
    Implements IDisposable

    ''' <summary>
    ''' xUnit shares this one server across every test in PrClientJobsTests, so its ledger builds up
    ''' across them. Tests therefore filter with Single by reference or compare with &gt;= instead
    ''' of expecting an empty ledger.
    ''' </summary>
    Public ReadOnly Server As SwitchServer

    ''' <summary>
    ''' Each setting matches a test. Instruction leads with the trigger "U" that login reports.
    ''' AmountLimit 50000 makes 50001 decline. SqlSalt "pepper" matches the salt
    ''' SqlServiceRunsTheCommandsOnTheDatabase sends. ACT-1 is the activation code for merchant 1001
    ''' client 1.
    ''' </summary>
    Public Sub New()
        Dim settings As New SwitchSettings With {.Instruction = "U:Update software", .AmountLimit = 50000,
            .OdbcConnectionString = "DSN=payrouter;UID=zenvito;PWD=zenvito", .SqlSalt = "pepper"}
        settings.AddMerchant("1001", "1", "secret")
        settings.AddMerchant("1001", "2", "secret")
        settings.ActivationCodes("1001:1") = "ACT-1"
        Server = New SwitchServer(settings)
        Server.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server stops once, after the last test of the class.
        Server.Stop()
    End Sub
End Class

' Each job family of the PayRouter client (029), run through the real client against the stand-in
' switch, as a point-of-sale program would. The comms read loops call Application.DoEvents: run
' with DISPLAY set (Xvfb).
Public Class PrClientJobsTests
    Implements IClassFixture(Of PayRouterSwitchFixture), IDisposable

    Private Const Visa As String = "4111111111111111"
    ''' <summary>
    ''' The switch is shared, but _folder is made fresh for each test instance.
    ''' </summary>
    Private ReadOnly _switch As SwitchServer
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "prjobs-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar

    Public Sub New(fixture As PayRouterSwitchFixture)
        _switch = fixture.Server
        Directory.CreateDirectory(_folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_folder, True)
    End Sub

    ''' <summary>PRClientParms from a PrclientConfig.xml pointed at the switch. Secure: the ENCRYPTION
    ''' section, which over TCP/IP means level 3 with the key exchange.</summary>
    Private Function Config(secure As Boolean, Optional sections As String = "") As PRClientParms
        ' Each name becomes <nameTimeout>10</nameTimeout>, so "Batch" gives
        ' <BatchTimeout>10</BatchTimeout>.
        Dim timeouts As String = String.Concat({"Connect", "PublicKey", "SessionKey", "Login", "Logout", "Batch", "BatchEnquiry", "CardEnquiry",
            "GenerateReport", "GetReportRecord", "AuthTransaction", "SaveTransaction", "CancelTransaction", "ReceiptInfo",
            "ConfirmTransaction", "PetrolProductEnquiry", "GiftCardAdmin"}.Select(Function(n) "<" & n & "Timeout>10</" & n & "Timeout>"))
        ' The file is rewritten on every call with the switch's current port, so a Config made
        ' after a restart carries the port then in use. Offline mode is enabled and the trans file
        ' is not encrypted. The protocol version is fixed by configuration. Any sections text goes
        ' just before the closing tag.
        File.WriteAllText(_folder & "PrclientConfig.xml",
            "<PRCLIENTCONFIGURATION><OPERATINGMODE><Mode>0</Mode></OPERATINGMODE>" &
            "<TCPIPCOMMUNICATIONS><IPAddress1>127.0.0.1</IPAddress1><PortNo1>" & _switch.Port & "</PortNo1></TCPIPCOMMUNICATIONS>" &
            "<TIMEOUTSANDATTEMPTS>" & timeouts & "<PingTimeout>1</PingTimeout><TerminalInstructionTimeOut>10</TerminalInstructionTimeOut><ConnectAttempts>1</ConnectAttempts></TIMEOUTSANDATTEMPTS>" &
            "<SMARTMANAGER><InternalComms>TRUE</InternalComms><OfflineModeEnabled>TRUE</OfflineModeEnabled><EncryptTransFile>FALSE</EncryptTransFile>" &
            "<ConfigFileLocation>" & _folder & "</ConfigFileLocation><TransFileLocation>" & _folder & "</TransFileLocation></SMARTMANAGER>" &
            If(secure, "<ENCRYPTION><KeyFileLocation>" & _folder & "</KeyFileLocation></ENCRYPTION>", "") &
            "<PROTOCOLVERSION><UseConfiguredPRProtocolVersion>TRUE</UseConfiguredPRProtocolVersion><PayRouterVersion>10.1</PayRouterVersion></PROTOCOLVERSION>" &
            sections & "</PRCLIENTCONFIGURATION>")
        Dim result As New PRClientParms
        ' The folder and the file name are passed separately. The method's return value is not
        ' checked.
        result.SetSettingsFromConfigFile(_folder, "PrclientConfig.xml")
        Return result
    End Function

    Private Function LogIn(parms As PRClientParms, Optional clientId As String = "1") As PRClientSession
        Dim session As New PRClientSession
        ' The assert message carries the session's error code and text, so a failed start shows
        ' why.
        Assert.True(0 = session.StartClient(parms, False, False), session.lErrorCode & " " & session.strErrorMessage)
        Assert.Equal(PRClientLogin.PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_LOGGEDIN,
            New PRClientLogin With {.Session = session}.Login("1001", clientId, "secret", PRClientLogin.PRLOGIN_CLIENTTYPE.PRSESSION_CT_COMINTEGRATED))
        Return session
    End Function

    ''' <summary>
    ''' The expiry "3012" is fixed. An empty cv2 is sent unless a value is given.
    ''' </summary>
    Private Shared Function KeyedSale(pan As String, amount As String, Optional cv2 As String = "") As PRClientTransInfo
        Return New PRClientTransInfo With {.strPan = pan, .strExpiryDate = "3012", .strSaleAmount = amount, .strISOCode = "GBP", .strCVV = cv2,
            .lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED,
            .lTransactionMode = PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_CUSTPRESENT,
            .lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SALE}
    End Function

    ''' <summary>Authorises and saves a keyed sale; returns it with the switch's reference.</summary>
    Private Shared Function Sale(session As PRClientSession, amount As String) As PRClientTransInfo
        ' Both calls must return 0. That checks completion, not approval. After AuthTransaction,
        ' tx holds the switch's lTransRefNo.
        Dim tx As PRClientTransInfo = KeyedSale(Visa, amount)
        Dim transaction As New PRClientTransaction With {.Session = session}
        Assert.True(0 = transaction.AuthTransaction(tx), transaction.lErrorCode & " " & transaction.strErrorMessage)
        Assert.True(0 = transaction.SaveTransaction(tx), transaction.lErrorCode & " " & transaction.strErrorMessage)
        Return tx
    End Function

    ''' <summary>Activation writes the switch's RSA key into prkeyfile.xml, which the secure session needs.</summary>
    Private Sub Activate()
        ' An empty key file is written first. GenerateEncryptionKeyFile then stores the key into
        ' it, in the KeyFileLocation that Config(True) sets to _folder.
        File.WriteAllText(_folder & "prkeyfile.xml", "<PRKeyFile />")
        Assert.Equal(0, New PRClientSession().GenerateEncryptionKeyFile(Config(True), "1001", "1", "ACT-1"))
    End Sub

    <Fact>
    Public Sub KeyedSaleIsAuthorisedAndCapturedOverTheSecureSession()
        Activate()
        Dim session As New PRClientSession
        Assert.Equal(0, session.StartClient(Config(True), False, False))
        Dim login As New PRClientLogin With {.Session = session}
        Assert.Equal(PRClientLogin.PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_LOGGEDIN, login.Login("1001", "1", "secret", PRClientLogin.PRLOGIN_CLIENTTYPE.PRSESSION_CT_COMINTEGRATED))
        ' The switch grants this client key entry but not report-all.
        Assert.True(login.ClientPrivilege(PRClientLogin.PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_KEYENTRY))
        Assert.False(login.ClientPrivilege(PRClientLogin.PRLOGIN_PRIVILEGES.PRLOGIN_PRIV_REPORTALL))

        Dim tx As PRClientTransInfo = KeyedSale(Visa, "1250")
        Dim transaction As New PRClientTransaction With {.Session = session}
        Assert.Equal(0, transaction.AuthTransaction(tx))
        Assert.Equal(PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED, tx.lResponseCode)
        Assert.Equal(6, tx.strAuthCode.Length)
        Assert.Equal("VISA", tx.strScheme)
        Assert.Equal(0, transaction.SaveTransaction(tx))
        Assert.Equal(0, login.Logout())
        Assert.Equal(0, session.StopClient())

        ' Single by RefNo picks out this sale in the shared ledger. The "1250" string arrives as
        ' the integer 1250.
        Dim held As SwitchTransaction = _switch.Ledger.Transactions().Single(Function(t) t.RefNo = tx.lTransRefNo)
        Assert.True(held.Captured)
        Assert.Equal(1250, held.Sale)
    End Sub

    <Fact>
    Public Sub LoginIsRefusedForAWrongPasswordAndAnnouncesTheTerminalInstruction()
        Dim session As New PRClientSession
        Assert.Equal(0, session.StartClient(Config(False), False, False))
        Dim login As New PRClientLogin With {.Session = session}
        ' The same PRClientLogin object fails with a wrong password and then logs in with the
        ' right one.
        Assert.Equal(PRClientLogin.PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_PASSWORDINVALID, login.Login("1001", "2", "wrong", PRClientLogin.PRLOGIN_CLIENTTYPE.PRSESSION_CT_PAYTERMINAL))
        Assert.Equal(PRClientLogin.PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_LOGGEDIN, login.Login("1001", "2", "secret", PRClientLogin.PRLOGIN_CLIENTTYPE.PRSESSION_CT_PAYTERMINAL))
        ' "U" is the part of the fixture's Instruction before the colon.
        Assert.Equal("U", login.TerminalInstructionTrigger)
        ' A separate instruction request on the same session reports the same trigger.
        Dim instruction As New PRClientTerminalInstruction(session)
        Assert.Equal(0, instruction.GetTerminalInstruction())
        Assert.Equal("U", instruction.TerminalInstructionTrigger)
        session.StopClient()
    End Sub

    <Fact>
    Public Sub DeclinesComeBackAsDeclinedTransactions()
        Dim session As PRClientSession = LogIn(Config(False))
        Dim transaction As New PRClientTransaction With {.Session = session}
        ' 50001 is one above the fixture's AmountLimit of 50000. The call returns 0, and the
        ' decline is in lResponseCode.
        Dim overLimit As PRClientTransInfo = KeyedSale(Visa, "50001")
        Assert.Equal(0, transaction.AuthTransaction(overLimit))
        Assert.Equal(PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_DECLINED, overLimit.lResponseCode)
        ' CV2 "000" is declined, and the CV2 response code says not matched.
        Dim badCv2 As PRClientTransInfo = KeyedSale(Visa, "100", "000")
        Assert.Equal(0, transaction.AuthTransaction(badCv2))
        Assert.Equal(PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_DECLINED, badCv2.lResponseCode)
        Assert.Equal(PRClientTransInfo.PRTRANSINFO_CV2RESPCODE.PRTRANSINFO_CV2RESP_NOTMATCHED, badCv2.lCV2ResponseCode)
        session.StopClient()
    End Sub

    <Fact>
    Public Sub CardEnquiryOverLevelOneReadsSchemeClassAndLastUse()
        Dim parms As PRClientParms = Config(False)
        ' Level 1 encryption is set on the parms after they are read, which overrides the
        ' non-secure config.
        parms.lEncryptionType = PRClientParms.PRPARMS_ENCRYPTION.PRPARMS_EC_LEVEL1
        Dim session As PRClientSession = LogIn(parms)
        ' A sale made just before makes this card's last-use reference known to the test.
        Dim used As PRClientTransInfo = Sale(session, "300")
        Dim enquiry As New PRClientCardEnquiry With {.Session = session, .GetEntryOnPed = False}
        ' SINGLEPURPOSE is passed in as the card class, yet the enquiry reports CREDIT for the
        ' Visa number. Cash back is not allowed for it.
        Assert.Equal(0, enquiry.CardEnquiry(PRClientCardEnquiry.PRCARDENQUIRY_TRANSACTIONMODE.PRCARDENQUIRY_TM_CUSTOMERPRESENT, Visa, "",
            PRClientCardEnquiry.PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_KEYED, PRClientCardEnquiry.PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_SINGLEPURPOSE))
        Assert.Equal("VISA", enquiry.strSchemeName)
        Assert.Equal(PRClientCardEnquiry.PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_CREDIT, enquiry.lCardClass)
        Assert.False(enquiry.IsTransactionTypeAllowed(PRClientCardEnquiry.PRCARDENQUIRY_ALLOWEDTRANSACTIONS.PRCARDENQUIRY_AT_SALEWCASH))
        Assert.Equal(used.lTransRefNo, enquiry.lLastTransactionRefNo)

        ' The 6759 number is reported as DEBIT, and sale with cash is allowed.
        Assert.Equal(0, enquiry.CardEnquiry(PRClientCardEnquiry.PRCARDENQUIRY_TRANSACTIONMODE.PRCARDENQUIRY_TM_CUSTOMERPRESENT, "6759000000000000", "",
            PRClientCardEnquiry.PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_KEYED, PRClientCardEnquiry.PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_SINGLEPURPOSE))
        Assert.Equal(PRClientCardEnquiry.PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_DEBIT, enquiry.lCardClass)
        Assert.True(enquiry.IsTransactionTypeAllowed(PRClientCardEnquiry.PRCARDENQUIRY_ALLOWEDTRANSACTIONS.PRCARDENQUIRY_AT_SALEWCASH))
        ' The four-digit "1234" makes the enquiry fail with lErrorCode 2800.
        Assert.NotEqual(0, enquiry.CardEnquiry(PRClientCardEnquiry.PRCARDENQUIRY_TRANSACTIONMODE.PRCARDENQUIRY_TM_CUSTOMERPRESENT, "1234", "",
            PRClientCardEnquiry.PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_KEYED, PRClientCardEnquiry.PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_SINGLEPURPOSE))
        Assert.Equal(2800, enquiry.lErrorCode)
        session.StopClient()
    End Sub

    <Fact>
    Public Sub CancelledAndConfirmedTransactionsShowInTheirReceiptInfo()
        Dim session As PRClientSession = LogIn(Config(False))
        Dim cancelled As PRClientTransInfo = Sale(session, "400")
        Assert.Equal(0, New PRClientTransaction With {.Session = session}.CancelTransaction(cancelled))
        Dim receipt As New PRClientReceiptInfo With {.Session = session}
        Dim info As New PRClientTransInfo
        ' ReceiptInfo fills a new PRClientTransInfo by client id and reference. The amount comes
        ' back as the string "400".
        Assert.Equal(0, receipt.ReceiptInfo("1", cancelled.lTransRefNo, "", info))
        Assert.True(info.bTransactionCancelled)
        Assert.Equal("400", info.strSaleAmount)

        Dim authorised As PRClientTransInfo = KeyedSale(Visa, "500")
        ' This sale is only authorised, not saved, so the ConfirmTransaction with its auth code is
        ' what captures it.
        Assert.Equal(0, New PRClientTransaction With {.Session = session}.AuthTransaction(authorised))
        Dim confirm As New PRClientConfirmTransaction With {.Session = session}
        Assert.Equal(0, confirm.ConfirmTransaction("1", authorised.lTransRefNo, PRClientConfirmTransaction.PRCONFIRMTRANS_CONFIRMTYPE.PRCONFIRMTRANS_CONFIRMTYPE_OK,
            authorised.strAuthCode, False, New PRClientTransInfo))
        Assert.True(_switch.Ledger.Transactions().Single(Function(t) t.RefNo = authorised.lTransRefNo).Captured)

        ' A lookup of reference 1 returns 1, not 0, and sets lErrorCode to 16500.
        Assert.Equal(1, receipt.ReceiptInfo("1", 1, "", New PRClientTransInfo))
        Assert.Equal(16500, receipt.lErrorCode)
        session.StopClient()
    End Sub

    <Fact>
    Public Sub GiftCardIsActivatedLoadedAndRedeemedAgainstItsBalance()
        Dim session As PRClientSession = LogIn(Config(False))
        Const card As String = "6759649826438453"
        Dim admin As New PRClientGiftCardAdmin With {.Session = session}
        ' run asserts that the call itself returned 0 and hands back the switch's response code,
        ' so each later line checks only the response.
        Dim run = Function(fn As PRClientGiftCardAdmin.PRGIFTCARD_ADMINFUNCTION, amount As Integer) As PRClientGiftCardAdmin.PRGIFTCARD_RESPONSECODE
                      Assert.True(0 = admin.GiftcardAdmin(fn, card, "", "GBP", amount, "GIFT"), admin.lErrorCode & " " & admin.strErrorMessage)
                      Return admin.lResponseCode
                  End Function
        ' Balance trace: an enquiry before issue gives not issued. Issue 2000, top up 500 to make
        ' 2500, then -700 leaves 1800. -1801 would go below zero and is refused, so the balance
        ' stays 1800.
        Assert.Equal(PRClientGiftCardAdmin.PRGIFTCARD_RESPONSECODE.PRGIFTCARD_RC_CARDNOTISSUED, run(PRClientGiftCardAdmin.PRGIFTCARD_ADMINFUNCTION.PRGIFTCARD_AF_BALANCEENQUIRY, 0))
        Assert.Equal(PRClientGiftCardAdmin.PRGIFTCARD_RESPONSECODE.PRGIFTCARD_RC_AUTHORISED, run(PRClientGiftCardAdmin.PRGIFTCARD_ADMINFUNCTION.PRGIFTCARD_AF_ISSUENEWCARD, 2000))
        Assert.Equal(PRClientGiftCardAdmin.PRGIFTCARD_RESPONSECODE.PRGIFTCARD_RC_AUTHORISED, run(PRClientGiftCardAdmin.PRGIFTCARD_ADMINFUNCTION.PRGIFTCARD_AF_TOPUPCARD, 500))
        Assert.Equal(PRClientGiftCardAdmin.PRGIFTCARD_RESPONSECODE.PRGIFTCARD_RC_AUTHORISED, run(PRClientGiftCardAdmin.PRGIFTCARD_ADMINFUNCTION.PRGIFTCARD_AF_SETCARDBALANCE, -700))
        Assert.Equal(PRClientGiftCardAdmin.PRGIFTCARD_RESPONSECODE.PRGIFTCARD_RC_INSUFFICIENTFUNDS, run(PRClientGiftCardAdmin.PRGIFTCARD_ADMINFUNCTION.PRGIFTCARD_AF_SETCARDBALANCE, -1801))
        Assert.Equal(PRClientGiftCardAdmin.PRGIFTCARD_RESPONSECODE.PRGIFTCARD_RC_AUTHORISED, run(PRClientGiftCardAdmin.PRGIFTCARD_ADMINFUNCTION.PRGIFTCARD_AF_BALANCEENQUIRY, 0))
        Assert.Equal(1800, admin.lCardBalance)
        session.StopClient()
    End Sub

    <Fact>
    Public Sub DetailReportIsWrittenLineByLine()
        ' Client 2 is used with two sales of 700 and 800.
        Dim session As PRClientSession = LogIn(Config(False), "2")
        Dim first As PRClientTransInfo = Sale(session, "700")
        Sale(session, "800")
        ' The detail report asks for the fields in lReportFields. The file's header then has the
        ' four columns checked below.
        Dim report As New PRClientReport With {.Session = session, .lReportType = PRClientReport.PRREPORT_REPORTTYPE.PRREPORT_RPT_DETAIL,
            .strClientID = "2", .lReportFields = 1024 Or 33554432}
        Assert.Equal(0, report.GenerateReport(True, _folder, "report.csv"))
        Dim lines() As String = File.ReadAllLines(_folder & "report.csv")
        Assert.Equal("Merchant ID,Client ID,Sale Amount,Reference No", lines(0))
        ' The file holds one header line plus lNoReportLines data lines.
        Assert.Equal(report.lNoReportLines + 1, lines.Length)
        Assert.Contains("1001,2,700," & first.lTransRefNo, lines)
        session.StopClient()
    End Sub

    <Fact>
    Public Sub BatchSettlesWhatTheEnquiryCounted()
        Dim session As PRClientSession = LogIn(Config(False), "2")
        Sale(session, "900")
        ' The enquiry counts before settling. The batch must settle the same count and value, and
        ' a second enquiry finds nothing left.
        Dim batch As New PRClientBatch With {.Session = session, .lBatchMode = PRClientBatch.PRBATCH_BATCHMODE.PRBATCH_BM_CLIENTMERCHTRANSACTIONS}
        Assert.Equal(0, batch.BatchEnquiry())
        Dim count As Integer = batch.lDebitRecordCount, value As Integer = batch.lDebitRecordValue
        ' The shared switch may hold client 2 sales from other tests, so only lower bounds are
        ' checked.
        Assert.True(count >= 1 AndAlso value >= 900)
        Assert.Equal(0, batch.Batch())
        Assert.Equal(count, batch.lDebitRecordCount)
        Assert.Equal(value, batch.lDebitRecordValue)
        Assert.Equal(0, batch.BatchEnquiry())
        Assert.Equal(0, batch.lDebitRecordCount)
        session.StopClient()
    End Sub

    <Fact>
    Public Sub OfflineApprovalIsUploadedWhenTheSwitchIsBack()
        Activate()
        ' The offline card configuration and the sequence-number file are written beside the
        ' config, where the offline session reads them.
        File.WriteAllText(_folder & "1001.xml",
            "<OFFLINECARDCONFIGURATION><GENERAL><ClientPrivileges>0</ClientPrivileges></GENERAL>" &
            "<CARDRANGE><R>VISA,400000,499999,13,19,C,VISACR</R></CARDRANGE><CARDTYPE><R>VISACR,0,0,0,0,3</R></CARDTYPE>" &
            "<SCHEMERULES><R>VISA,255,255,65535,Y,N</R></SCHEMERULES><LIMITS><R>VISA,GBP,255,65535,0,5000,0,0,10000,0</R></LIMITS>" &
            "<ACQUIRER><R>VISA,GBP,MID1,TID1,0800123456,CALL FOR AUTH,255</R></ACQUIRER><EXTRAFIELDS><R>VISA,0,255,255</R></EXTRAFIELDS>" &
            "<CURRENCY><R>GBP,2,826</R></CURRENCY></OFFLINECARDCONFIGURATION>")
        File.WriteAllText(_folder & "OfflineSeqNo.xml", "<TOfflineSeqNo><StartSeqNo>1</StartSeqNo><MaxSeqNo>9999</MaxSeqNo><CurrentSeqNo>1</CurrentSeqNo></TOfflineSeqNo>")

        ' Stopping the switch forces the next start into offline mode. That is allowed because
        ' Config sets OfflineModeEnabled.
        _switch.Stop()
        Dim offline As New PRClientSession
        Try
            Assert.Equal(PRClientSession.CommsResult.PRRES_INOFFLINEMODE, CType(offline.StartClient(Config(True), False, False), PRClientSession.CommsResult))
            Assert.Equal(PRClientLogin.PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_LOGGEDIN,
                New PRClientLogin With {.Session = offline}.Login("1001", "1", "secret", PRClientLogin.PRLOGIN_CLIENTTYPE.PRSESSION_CT_COMINTEGRATED))
            Dim tx As PRClientTransInfo = Sale(offline, "2500")
            ' The offline sale still returns 0 from auth and save, and it is marked as generated
            ' on the device.
            Assert.Equal(PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_OFFLINEDEVGEN, tx.lAuthSource)
            offline.StopClient()
        Finally
            ' Finally restarts the shared switch even when an assert fails, so later tests can
            ' reach it.
            _switch.Start()
        End Try

        ' Back online, the start of the next session uploads it.
        Dim online As New PRClientSession
        ' Config is called again after the restart, so it carries the port in use. Starting this
        ' session uploads the stored offline sale.
        Assert.Equal(0, online.StartClient(Config(True), False, False))
        online.StopClient()
        ' The uploaded row is found by its auth source "6" and the 2500 amount, since the
        ' reference was made offline.
        Dim uploaded As SwitchTransaction = _switch.Ledger.Transactions().Single(Function(t) t.AuthSource = "6" AndAlso t.Sale = 2500)
        Assert.Equal(Visa, uploaded.Pan)
        Assert.True(uploaded.Captured)
    End Sub

    ' 024's SqlService provider: its SQL_SERVICE packets run on the database CI starts (MariaDB, DSN payrouter).
    <Fact>
    Public Sub SqlServiceRunsTheCommandsOnTheDatabase()
        ' The database connection goes through the switch's port with the fixture's salt "pepper".
        ' The database name is "payrouter".
        Dim db As New DatabaseAccessor(New DatabaseConnectionInfo("127.0.0.1", _switch.Port, 10000, "pepper", "", "payrouter", False))
        Assert.Equal(0, db.Connect())
        Dim name As New QueryParameters
        ' A unique name keeps this row apart from rows of other runs. The same parameter set is
        ' reused for the select and the delete.
        name.AddParameter("@name", SqlFieldDefinition.FieldType.FieldTypeString, "prjobs-" & Guid.NewGuid().ToString("N"))
        db.BeginTransaction()
        Dim insert As New QueryParameters
        insert.AddParameters(name)
        insert.AddParameter("@value", SqlFieldDefinition.FieldType.FieldTypeString, "42")
        ' The insert runs inside a transaction that is committed before the read.
        Assert.Equal(1, db.ExecuteNonQuery("INSERT INTO LookupTable_T (LookupName, LookupValue) VALUES (@name, @value)", False, insert))
        db.CommitTransaction()

        Dim reader As IDatabaseReader = db.GetDatabaseReader()
        Assert.Equal(0, reader.ExecuteReader("SELECT LookupValue FROM LookupTable_T WHERE LookupName = @name", False, Nothing, name))
        ' The reader yields one record and then Nothing.
        Assert.Equal("42", reader.GetRecord().GetStringValue("LookupValue"))
        Assert.Null(reader.GetRecord())
        reader.CloseReader()
        ' The delete must remove exactly the one inserted row.
        Assert.Equal(1, db.ExecuteNonQuery("DELETE FROM LookupTable_T WHERE LookupName = @name", False, name))
        db.Disconnect()
    End Sub

    ' Starting PayRouter needs no login: the switch opens its database with the user and password sent.
    <Fact>
    Public Sub StartPayRouterOpensTheDatabaseWithTheUserSent()
        Dim parms As PRClientParms = Config(False)
        ' A start timeout is set on the parms before the session starts.
        parms.lStartPayRouterTimeout = 10
        Dim session As New PRClientSession
        Assert.Equal(0, session.StartClient(parms, False, False))
        Dim start As New PRClientStartPayRouter With {.Session = session}
        ' Each call returns 0, and the outcome is in lResponseType. The wrong database password
        ' "wrong" fails first, then "zenvito" succeeds, then a repeat reports already logged in.
        Assert.Equal(0, start.StartPayRouter(parms, "1001", "2", "secret", "zenvito", "wrong", "phrase"))
        Assert.Equal(PRClientStartPayRouter.PRSTARTPAYROUTER_RESPONSETYPE.PRSTARTPAYROUTER_RT_DBCONNECTIONFAILED, start.lResponseType)
        Assert.Equal(0, start.StartPayRouter(parms, "1001", "2", "secret", "zenvito", "zenvito", "phrase"))
        Assert.Equal(PRClientStartPayRouter.PRSTARTPAYROUTER_RESPONSETYPE.PRSTARTPAYROUTER_RT_SUCCEEDED, start.lResponseType)
        Assert.Equal(0, start.StartPayRouter(parms, "1001", "2", "secret", "zenvito", "zenvito", "phrase"))
        Assert.Equal(PRClientStartPayRouter.PRSTARTPAYROUTER_RESPONSETYPE.PRSTARTPAYROUTER_RT_ALREADYLOGGEDIN, start.lResponseType)
        session.StopClient()
    End Sub

    <Fact>
    Public Sub AWrongActivationCodeWritesNoKey()
        File.WriteAllText(_folder & "prkeyfile.xml", "<PRKeyFile />")
        ' ACT-2 is not a code the switch knows. The call fails, and the key file keeps its exact
        ' earlier text.
        Assert.NotEqual(0, New PRClientSession().GenerateEncryptionKeyFile(Config(True), "1001", "1", "ACT-2"))
        Assert.Equal("<PRKeyFile />", File.ReadAllText(_folder & "prkeyfile.xml"))
    End Sub

    ' Key generation that cannot reach the switch is no success.
    <Fact>
    Public Sub KeyGenerationWithoutTheSwitchFails()
        File.WriteAllText(_folder & "prkeyfile.xml", "<PRKeyFile />")
        ' Config runs before the switch stops, because Config reads the switch's port.
        Dim parms As PRClientParms = Config(True)
        _switch.Stop()
        Try
            Assert.NotEqual(0, New PRClientSession().GenerateEncryptionKeyFile(parms, "1001", "1", "ACT-1"))
        Finally
            _switch.Start()
        End Try
    End Sub

    <Fact>
    Public Sub GiftCardAdminTellsWhyTheSwitchCouldNotBeReached()
        Dim session As PRClientSession = LogIn(Config(False))
        ' The session logs in while the switch is up. The switch is stopped before the admin call.
        Dim admin As New PRClientGiftCardAdmin With {.Session = session}
        _switch.Stop()
        Try
            ' The call fails, and it leaves both a non-zero lErrorCode and a message.
            Assert.NotEqual(0, admin.GiftcardAdmin(PRClientGiftCardAdmin.PRGIFTCARD_ADMINFUNCTION.PRGIFTCARD_AF_BALANCEENQUIRY, "6280000000000000", "", "GBP", 0, ""))
            Assert.NotEqual(0, admin.lErrorCode)
            Assert.NotEmpty(admin.strErrorMessage)
        Finally
            _switch.Start()
        End Try
        session.StopClient()
    End Sub

    ' A failed exchange reports the session's comms error, not the empty one of the header packet.
    <Theory>
    <InlineData("auth")>
    <InlineData("limits")>
    Public Sub RequestsTellWhyTheSwitchCouldNotBeReached(request As String)
        Dim session As PRClientSession = LogIn(Config(False))
        ' Both request objects are made before the switch stops, so either branch fails only on
        ' the exchange.
        Dim transaction As New PRClientTransaction With {.Session = session}
        Dim limits As New PRClientTransactionLimits With {.Session = session}
        _switch.Stop()
        Try
            If request = "auth" Then
                Assert.NotEqual(0, transaction.AuthTransaction(KeyedSale(Visa, "100")))
                ' 30001 is the comms error the session reports for the failed exchange.
                Assert.Equal(30001, transaction.lErrorCode)
            Else
                Assert.NotEqual(0, limits.LimitsEnquiry())
                Assert.Equal(30001, limits.lErrorCode)
            End If
        Finally
            _switch.Start()
        End Try
        session.StopClient()
    End Sub

    ' A client id shorter than the "-TM" suffix gets its local confirmation, and no error.
    <Fact>
    Public Sub ShortClientIdSaleWritesItsLocalConfirmation()
        ' The extra section turns on local confirmation into _folder. Client "2" is the short
        ' client id.
        Dim session As PRClientSession = LogIn(Config(False, "<TRANSACTIONCONFIRMATION><LocalConfirmationEnabled>TRUE</LocalConfirmationEnabled><ConfirmFileLocation>" &
            _folder & "</ConfirmFileLocation></TRANSACTIONCONFIRMATION>"), "2")
        Dim transaction As New PRClientTransaction With {.Session = session}
        Dim tx As PRClientTransInfo = KeyedSale(Visa, "700")
        Assert.Equal(0, transaction.AuthTransaction(tx))
        ' An empty error message shows the authorisation raised no error.
        Assert.Equal("", transaction.strErrorMessage)
        session.StopClient()
        ' After StopClient, PrClientConfirm.csv must hold a line for merchant 1001 and client 2.
        Assert.Contains(File.ReadAllLines(_folder & "PrClientConfirm.csv"), Function(line) line.Contains(",1001,2,"))
    End Sub
End Class
