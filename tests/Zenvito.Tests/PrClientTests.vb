Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Xunit
Imports Zenvito.Library.Encryption
Imports Zenvito.Library.PrClient

' The PayRouter client's rules: packets built and read per protocol version, status message
' texts, and the offline engine's card checks, floor limits and confirmations. Every test has its
' own folder for the client's files. The comms read loops call Application.DoEvents: run with
' DISPLAY set (Xvfb).
Public Class PrClientTests
    Implements IDisposable

    Private Const MerchantId As String = "M100"
    Private Const ClientId As String = "C01"
    Private Const GoodCard As String = "4111111111111111"
    ''' <summary>
    ''' The GUID gives every test instance its own folder, and the trailing separator is there
    ''' because callers append file names with &amp; and no separator of their own.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "prclient-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar

    ''' <summary>
    ''' xUnit builds a new instance of the class for each fact, so each test creates and later
    ''' deletes a folder of its own and sees no files left by another test.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(_folder)
    End Sub

    ''' <summary>
    ''' The delete is recursive, so everything the client wrote into the folder goes with it:
    ''' configs, offline status, sequence numbers and the key file.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_folder, True)
    End Sub

    ' PrclientConfig.xml pointing at a local port, and the session started with it.
    Private Function StartSession(port As Integer, version As String, forceOffline As Boolean, Optional sections As String = "", Optional smartManagerPort As Integer = 0) As PRClientSession
        ' The folder serves as both the config and the transaction file location, so the offline
        ' files a test writes here are the ones the client reads. One connect attempt and
        ' five-second timeouts bound the wait on a port with no peer. sections is spliced in just
        ' before the closing tag, which is how StartOffline adds its ENCRYPTION section.
        ' smartManagerPort lands in the SMARTMANAGER section's PortNo.
        File.WriteAllText(_folder & "PrclientConfig.xml",
            "<PRCLIENTCONFIGURATION><OPERATINGMODE><Mode>0</Mode></OPERATINGMODE>" &
            "<TCPIPCOMMUNICATIONS><IPAddress1>127.0.0.1</IPAddress1><PortNo1>" & port & "</PortNo1></TCPIPCOMMUNICATIONS>" &
            "<TIMEOUTSANDATTEMPTS><ConnectTimeout>5</ConnectTimeout><ConnectAttempts>1</ConnectAttempts><LoginTimeout>5</LoginTimeout><LogoutTimeout>5</LogoutTimeout></TIMEOUTSANDATTEMPTS>" &
            "<SMARTMANAGER><InternalComms>TRUE</InternalComms><OfflineModeEnabled>TRUE</OfflineModeEnabled>" &
            "<ConfigFileLocation>" & _folder & "</ConfigFileLocation><TransFileLocation>" & _folder & "</TransFileLocation>" &
            "<EncryptTransFile>FALSE</EncryptTransFile><IPAddress>127.0.0.1</IPAddress><PortNo>" & smartManagerPort & "</PortNo><ConnectionAttempts>1</ConnectionAttempts><ConnectionTimeout>5</ConnectionTimeout></SMARTMANAGER>" &
            "<PROTOCOLVERSION><UseConfiguredPRProtocolVersion>TRUE</UseConfiguredPRProtocolVersion><PayRouterVersion>" & version & "</PayRouterVersion></PROTOCOLVERSION>" &
            sections & "</PRCLIENTCONFIGURATION>")
        Dim parms As New PRClientParms
        parms.SetSettingsFromConfigFile(_folder, "PrclientConfig.xml")
        Dim session As New PRClientSession
        ' Both 0 and 2 are accepted as a started session; any other result fails here with the
        ' session's error message.
        Dim started As Integer = session.StartClient(parms, forceOffline, False)
        Assert.True(started = 0 Or started = 2, session.strErrorMessage)
        Return session
    End Function

    ''' <summary>
    ''' The login result is not checked here; tests that care about it read lErrorCode from the
    ''' returned object.
    ''' </summary>
    Private Shared Function SignIn(session As PRClientSession) As PRClientLogin
        Dim prLogin As New PRClientLogin With {.Session = session}
        prLogin.Login(MerchantId, ClientId, "secret", PRClientLogin.PRLOGIN_CLIENTTYPE.PRSESSION_CT_COMINTEGRATED)
        Return prLogin
    End Function

    ' A PayRouter peer for one connection: it records each packet the client sends and answers
    ' it with the packets that answer() returns for it.
    Private NotInheritable Class Peer
        ''' <summary>
        ''' The port is read back only after Start, because listening on port 0 lets the system pick
        ''' a free port.
        ''' </summary>
        Public ReadOnly Port As Integer
        ''' <summary>
        ''' The worker thread adds to this list under a lock on the list itself. Tests read it only
        ''' after the exchange they assert on has finished.
        ''' </summary>
        Public ReadOnly Received As New List(Of String)
        Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 0)

        Public Sub New(answer As Func(Of String, String()))
            _listener.Start()
            Port = CType(_listener.LocalEndpoint, IPEndPoint).Port
            ' The worker accepts exactly one connection, so a test that starts a second session
            ' needs a new Peer. It loops reading a packet, recording it and writing the replies.
            ' It ends when ReadPacket returns Nothing or on any exception, including the one
            ' AcceptTcpClient raises once Stop closes the listener. As a background thread it does
            ' not keep the test process alive.
            Dim worker As New Thread(
                Sub()
                    Try
                        Using client As TcpClient = _listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
                            Do
                                Dim packet As String = ReadPacket(stream)
                                If packet Is Nothing Then Exit Do
                                SyncLock Received
                                    Received.Add(packet)
                                End SyncLock
                                ' Several replies are written back to back on the same stream. In
                                ' StatusMessagesTakeTheMerchantsText, for example, a status packet
                                ' goes out before the login response.
                                For Each reply As String In answer(packet)
                                    Dim data() As Byte = Encoding.ASCII.GetBytes(reply)
                                    stream.Write(data, 0, data.Length)
                                Next
                            Loop
                        End Using
                    Catch ex As Exception
                    End Try
                End Sub) With {.IsBackground = True}
            worker.Start()
        End Sub

        ' The nine-field header (its length is field 1) and then the payload.
        Private Shared Function ReadPacket(stream As NetworkStream) As String
            ' Bytes are read one at a time until eight commas are seen. That covers the eight
            ' header fields; the ninth field is the text after the eighth comma, which Packet
            ' leaves empty so the payload begins there.
            Dim text As New StringBuilder
            Dim commas As Integer = 0
            While commas < 8
                Dim b As Integer = stream.ReadByte()
                If b < 0 Then Return Nothing
                text.Append(ChrW(b))
                If b = AscW(","c) Then commas += 1
            End While
            ' Field 1 holds the payload length in characters. Each byte is appended as one char,
            ' so the count matches only for single-byte text such as the ASCII used here.
            Dim length As Integer = CInt(text.ToString().Split(","c)(1))
            ' Exactly length more bytes are read, so the next packet on the stream starts cleanly
            ' at its own header.
            For i As Integer = 1 To length
                text.Append(ChrW(stream.ReadByte()))
            Next
            Return text.ToString()
        End Function

        Public Sub [Stop]()
            _listener.Stop()
        End Sub
    End Class

    ''' <summary>
    ''' The header's last field is empty, so the payload follows the eighth comma directly. For
    ''' example, Packet("3.6", "L", "A,20250101,120000,0,0") gives
    ''' "3.6,21,L,P,1,0,C01,M100,A,20250101,120000,0,0", and 21 is the payload's length.
    ''' </summary>
    Private Shared Function Packet(version As String, type As String, payload As String) As String
        Return String.Join(",", version, payload.Length, type, "P", 1, 0, ClientId, MerchantId, "") & payload
    End Function

    ''' <summary>
    ''' Every comma splits, payload commas included. Indexes 0 to 7 are the header and payload field
    ''' n sits at 8 + n, so Length - 8 is the number of payload fields.
    ''' </summary>
    Private Shared Function Fields(packet As String) As String()
        Return packet.Split(","c)
    End Function

    <Fact>
    Public Sub LoginPacketsFollowTheProtocolVersion()
        ' 3.6: an eight-field request, and four response fields are enough.
        Dim peer As New Peer(Function(r) {Packet("3.6", "L", "A,20250101,120000,0,0")})
        ' Received(0) is the login request, since login is the first packet the client sends on
        ' the connection.
        Dim session As PRClientSession = StartSession(peer.Port, "3.6", False)
        Dim login As PRClientLogin = SignIn(session)
        session.StopClient()
        peer.Stop()
        Dim sent As String = peer.Received(0)
        Assert.StartsWith("3.6,", sent)
        Assert.Equal("L", Fields(sent)(2))
        ' A 3.6 request should carry eight payload fields once the eight header fields are taken
        ' away.
        Assert.Equal(8, Fields(sent).Length - 8)
        Assert.Equal(0, login.lErrorCode)

        ' 8.0: twelve request fields, and a login response needs thirteen.
        peer = New Peer(Function(r) {Packet("8.0", "L", "A,20250101,120000,0,0")})
        session = StartSession(peer.Port, "8.0", False)
        login = SignIn(session)
        session.StopClient()
        peer.Stop()
        sent = peer.Received(0)
        Assert.StartsWith("8.0,", sent)
        Assert.Equal(12, Fields(sent).Length - 8)
        Assert.Equal(30039, login.lErrorCode)
    End Sub

    <Fact>
    Public Sub StatusMessagesTakeTheMerchantsText()
        ' The merchant's file maps code 7 to its own text and has no entry for code 8.
        File.WriteAllText(_folder & "StatusMessages.xml", "<STATUSMESSAGES><Message>7=Karte einstecken</Message></STATUSMESSAGES>")
        ' The login request is answered with status code 7 followed by the login response. Any
        ' other request, here the logout, is answered with status code 8 followed by an "o"
        ' packet. A status payload is the text followed by the code.
        Dim peer As New Peer(Function(request) If(Fields(request)(2) = "L",
            {Packet("4.6", "n", "Insert card,7"), Packet("4.6", "L", "A,20250101,120000,0,0,0,R,0")},
            {Packet("4.6", "n", "Enter PIN,8"), Packet("4.6", "o", "")}))
        Dim session As PRClientSession = StartSession(peer.Port, "4.6", False)
        Dim login As PRClientLogin = SignIn(session)
        Dim code As Integer, text As String = ""
        session.GetStatusCodeAndMessage(code, text)
        Assert.Equal(7, code)
        Assert.Equal("Karte einstecken", text)

        ' A code without a text of the merchant's keeps PayRouter's.
        login.Logout()
        ' The last status read came with the logout reply. Code 8 has no merchant text, so
        ' PayRouter's own text is kept.
        session.GetStatusCodeAndMessage(code, text)
        session.StopClient()
        peer.Stop()
        Assert.Equal(8, code)
        Assert.Equal("Enter PIN", text)
    End Sub

    <Fact>
    Public Sub ReceiptInfoKeepsTheCardTokenAsSent()
        ' 5.7: the receipt info response carries the PAN replacement token in field 78.
        Dim receipt(78) As String
        ' The array has 79 slots, 0 to 78. Slots left unset are Nothing, which String.Join writes
        ' as empty, so the reply still has all 79 fields and the token sits in the last one.
        receipt(0) = "20250101" : receipt(1) = "120000" : receipt(2) = "A" : receipt(3) = "K" : receipt(4) = "P"
        receipt(6) = "GBP" : receipt(7) = "2" : receipt(11) = "1250" : receipt(36) = "PR4:E:A=PR4:A" : receipt(45) = "7"
        receipt(78) = "TK00A1B2C3D4E5F6"
        Dim peer As New Peer(Function(r) If(Fields(r)(2) = "L",
            {Packet("5.7", "L", "A,20250101,120000,0,0,0,R,0,0")}, {Packet("5.7", "z", String.Join(",", receipt))}))
        Dim session As PRClientSession = StartSession(peer.Port, "5.7", False)
        SignIn(session)
        ' Each request type has its own timeout in the session parameters, set here to 5 after
        ' sign-in and before the request is made.
        session.Parameters.lReceiptInfoTimeout = 5
        Dim info As New PRClientTransInfo
        Dim lookup As New PRClientReceiptInfo With {.Session = session}
        Dim result As Integer = lookup.ReceiptInfo(ClientId, 7, "", info)
        session.StopClient()
        peer.Stop()
        Assert.True(0 = result, lookup.lErrorCode & " " & lookup.strErrorMessage)
        Assert.Equal("TK00A1B2C3D4E5F6", info.strToken)
    End Sub

    ' From 5.6 a gratuity request carries the merchant reference number as its sixth field.
    <Fact>
    Public Sub GratuitySendsTheMerchantReferenceFromV56()
        Dim peer As New Peer(Function(r) If(Fields(r)(2) = "L",
            {Packet("5.7", "L", "A,20250101,120000,0,0,0,R,0,0")}, {Packet("5.7", "G", "Tip accepted,A")}))
        Dim session As PRClientSession = StartSession(peer.Port, "5.7", False)
        SignIn(session)
        session.Parameters.lGratuityTimeout = 5
        Dim tip As New PRClientGratuity With {.Session = session, .strTransactionClientID = ClientId, .lTransactionRefNo = 7,
            .strGratuityAmount = "150", .strTransactionAmount = "1250", .strAuthCode = "123456", .MerchantReferenceNumber = 42}
        Dim result As Integer = tip.Gratuity()
        session.StopClient()
        peer.Stop()
        Assert.True(0 = result, tip.lErrorCode & " " & tip.strErrorMessage)
        ' Received(0) is the login, so Received(1) is the gratuity request. Index 8 + 5 is payload
        ' field 5, which is the sixth field and should hold 42.
        Assert.Equal({"G", "42"}, {Fields(peer.Received(1))(2), Fields(peer.Received(1))(8 + 5)})
    End Sub

    ' An empty card number list requests nothing and is no success.
    <Fact>
    Public Sub BulkTokensForNoCardsFail()
        ' No session is given, so the call returns 1 without a connection; an empty list alone
        ' decides the result.
        Assert.Equal(1, New PrClientBulkToken(Nothing).GetBulkTokens(New String() {}))
    End Sub

    ' A bulk cloud payments request that could not be made is no success.
    <Fact>
    Public Sub BulkCloudPaymentsStatusWithoutItsPaymentInfoFails()
        Dim peer As New Peer(Function(r) {Packet("3.6", "L", "A,20250101,120000,0,0")})
        Dim session As PRClientSession = StartSession(peer.Port, "3.6", False)
        SignIn(session)
        ' Nothing is passed where the payment info belongs, and the call reports 1 rather than a
        ' success.
        Dim result As Integer = New PRClientBulkCloudPaymentsStatus With {.Session = session}.BulkCloudPaymentsStatus(Nothing)
        session.StopClient()
        peer.Stop()
        Assert.Equal(1, result)
    End Sub

    ' PayRouter's "D" to a fuel card balance enquiry is card not supported, not a decline.
    <Fact>
    Public Sub FuelCardBalanceTellsACardNotSupported()
        Dim peer As New Peer(Function(r) If(Fields(r)(2) = "L",
            {Packet("3.6", "L", "A,20250101,120000,0,0")}, {Packet("3.6", "g", "D,0,0,,,7,0")}))
        Dim session As PRClientSession = StartSession(peer.Port, "3.6", False)
        SignIn(session)
        session.Parameters.lGiftCardAdminTimeout = 5
        Dim balance As New PRClientFuelCardBalance With {.Session = session}
        ' Expiry dates are written as YYMM, so "3012" is December 2030. Amounts in these tests are
        ' in minor units.
        Dim result As Integer = balance.FuelCardBalance(GoodCard, "GBP", "3012")
        session.StopClient()
        peer.Stop()
        Assert.True(0 = result, balance.lErrorCode & " " & balance.strErrorMessage)
        Assert.Equal(PRClientFuelCardBalance.PRFUELCARD_RESPONSECODE.PRFUELCARD_RC_CARDNOTSUPPORTED, balance.lResponseCode)
    End Sub

    ' A token rejected after an accepted one, on the same lookup, is not valid.
    <Fact>
    Public Sub TfsTokenLookupRejectsAfterAnAcceptedToken()
        ' Replies are taken from the queue in request order: "A,0" for the first non-login request
        ' and "R,0" for the second. A third request would empty the queue and end the peer's
        ' worker.
        Dim answers As New Queue(Of String)({"A,0", "R,0"})
        Dim peer As New Peer(Function(r) If(Fields(r)(2) = "L",
            {Packet("3.6", "L", "A,20250101,120000,0,0")}, {Packet("3.6", "[", answers.Dequeue())}))
        Dim session As PRClientSession = StartSession(peer.Port, "3.6", False)
        SignIn(session)
        session.Parameters.lTfsTimeout = 5
        Dim lookup As New PRClientTfsTokenLookup With {.Session = session, .TokenValue = "T1"}
        Assert.Equal(0, lookup.ValidateToken())
        Assert.True(lookup.SuccessfulValidation)
        ' The same lookup object is reused, so the second result shows SuccessfulValidation is set
        ' again from the new reply and not carried over from the first.
        lookup.TokenValue = "T2"
        Dim result As Integer = lookup.ValidateToken()
        session.StopClient()
        peer.Stop()
        Assert.Equal(0, result)
        Assert.False(lookup.SuccessfulValidation)
    End Sub

    <Fact>
    Public Sub SqlServiceResponseHashCoversTheFieldsOfItsVersion()
        ' The hash is SHA-1 over rows, salt, names and the count "3", concatenated in that order.
        ' The response carries rows, the hash, names and the count as four comma-separated fields.
        Dim sha1 As String = ""
        Dim hasher As New Hash
        hasher.GenerateHash(Hash.HashType.SHA1, "rows" & "salt" & "names" & "3", sha1)
        Dim response As String = String.Join(",", "rows", sha1, "names", "3")

        ' From 4.8 the record count is part of the hash; 4.0 hashes without it.
        Dim packet As New SqlServicePacket
        ' Each BreakOutResponsePacket call uses a new SqlServicePacket, so no state from a
        ' previous parse affects the result. At 4.0 the count is left out of the hash, so the hash
        ' built above does not match and 1 is returned.
        Assert.Equal(0, packet.BreakOutResponsePacket(New ProtocolVersion("4.8"), response, "salt"))
        Assert.Equal("3", packet.GetResponseField(SqlServicePacket.ResponseFields.RecordCount))
        Assert.Equal(1, New SqlServicePacket().BreakOutResponsePacket(New ProtocolVersion("4.0"), response, "salt"))
        ' A 4.8 response short of the fields its hash covers is refused, not thrown on.
        Assert.Equal(1, New SqlServicePacket().BreakOutResponsePacket(New ProtocolVersion("4.8"), "rows," & sha1, "salt"))
    End Sub

    ' A fuel card batch asks for the fuel card class: "P" in payload field 7.
    <Fact>
    Public Sub FuelBatchIsSentWithTheFuelCardClass()
        ' Every request after the login gets an "E" reply. Only the outgoing batch request is
        ' asserted on, so the Batch result itself goes unchecked.
        Dim peer As New Peer(Function(r) If(Fields(r)(2) = "L", {Packet("3.6", "L", "A,20250101,120000,0,0")}, {Packet("3.6", "E", "refused")}))
        Dim session As PRClientSession = StartSession(peer.Port, "3.6", False)
        SignIn(session)
        session.Parameters.lBatchTimeout = 5
        ' Call lets a method be invoked on a New expression as a statement of its own.
        Call New PRClientBatch With {.Session = session, .lCardClass = PRClientBatch.PRBATCH_CARDCLASS.PRBATCHCARD_FUELCARD}.Batch()
        session.StopClient()
        peer.Stop()
        Assert.Equal("B", Fields(peer.Received(1))(2))
        ' Received(1) is the batch request after the login, and index 8 + 7 is its payload field
        ' 7.
        Assert.Equal("P", Fields(peer.Received(1))(8 + 7))
    End Sub

    ' A petrol authorisation for a national card asks for national capture: "N" in payload field 18.
    <Fact>
    Public Sub PetrolAuthAsksForNationalCaptureOfANationalCard()
        Dim peer As New Peer(Function(r) If(Fields(r)(2) = "L", {Packet("3.6", "L", "A,20250101,120000,0,0")}, {Packet("3.6", "E", "refused")}))
        Dim session As PRClientSession = StartSession(peer.Port, "3.6", False)
        SignIn(session)
        session.Parameters.bFuelProcessingEnabled = True
        session.Parameters.bIgnoreFuelChecks = True
        session.Parameters.lAuthTransactionTimeout = 5
        Dim tx As PRClientTransInfo = KeyedSale(GoodCard, "3012", "1000")
        tx.lCardClass = PRClientTransInfo.PRTRANSINFO_CARDCLASS.PRTRANSINFO_CC_PETROL
        tx.lInternationalCard = PRClientTransInfo.PRTRANSINFO_INTERNATIONALCARD.PRTRANSINFO_IC_NATIONAL
        Call New PRClientTransaction With {.Session = session}.AuthTransaction(tx)
        session.StopClient()
        peer.Stop()
        ' Index 8 + 18 is payload field 18 of the authorisation request, the packet after the
        ' login.
        Assert.Equal("N", Fields(peer.Received(1))(8 + 18))
    End Sub

    ' An add-amount reply whose payload cannot be read is no success.
    <Fact>
    Public Sub AddAmountWithAnUnreadableReplyFails()
        ' PayRouter's port is set to 1 and the session is forced offline, so the only peer here
        ' listens on the SmartManager port. Its "a" reply carries the single payload field "K",
        ' and the request fails with 30101.
        Dim smartManager As New Peer(Function(r) {Packet("3.6", "a", "K")})
        Dim session As PRClientSession = StartSession(1, "3.6", True, smartManagerPort:=smartManager.Port)
        session.Parameters.lSmartManagerGeneralTimeout = 5
        Dim addAmount As New PRClientAddAmount With {.Session = session}
        Dim result As Integer = addAmount.PerformAddAmountRequest(KeyedSale(GoodCard, "3012", "1000"))
        session.StopClient()
        smartManager.Stop()
        Assert.Equal(1, result)
        Assert.Equal(30101, addAmount.lErrorCode)
    End Sub

    ' A fuel card enquiry whose fuel checks ask for the client reference (bit 33) reads back its data fields.
    <Fact>
    Public Sub FuelCardEnquiryKeepsTheRequirementsAboveBit31()
        ' Index 21 of the 26 reply fields holds the requirement flags. The expected value
        ' 8589934592 is 2^33, which does not fit in 32 bits, so the assertion fails if those flags
        ' are cut to a 32-bit Integer anywhere along the way.
        Dim reply() As String = Enumerable.Repeat("", 26).ToArray()
        reply(0) = "1" : reply(1) = "0" : reply(2) = GoodCard : reply(6) = "P" : reply(16) = "K" : reply(21) = "32768"
        Dim peer As New Peer(Function(r) If(Fields(r)(2) = "L",
            {Packet("6.0", "L", "A,20250101,120000,0,0,0,R,0,0,0")}, {Packet("6.0", "C", String.Join(",", reply))}))
        Dim session As PRClientSession = StartSession(peer.Port, "6.0", False)
        SignIn(session)
        session.Parameters.bServerSideFuelProcessingEnabled = True
        session.Parameters.lCardEnquiryTimeout = 5
        Dim enquiry As New PRClientCardEnquiry With {.Session = session, .GetEntryOnPed = False}
        Dim result As Integer = enquiry.CardEnquiry(PRClientCardEnquiry.PRCARDENQUIRY_TRANSACTIONMODE.PRCARDENQUIRY_TM_CUSTOMERPRESENT, GoodCard, "",
            PRClientCardEnquiry.PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_KEYED, PRClientCardEnquiry.PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_PETROL)
        session.StopClient()
        peer.Stop()
        Assert.True(0 = result, enquiry.lErrorCode & " " & enquiry.strErrorMessage)
        Assert.Equal(8589934592L, enquiry.lDataFields)
    End Sub

    ' From 8.3 a confirm request carries the client sequence number and features at 22 and 23; a
    ' confirm-file record keeps its EMV amount and date there and so carries them after its EMV data.
    <Fact>
    Public Sub ConfirmRequestsKeepTheSequenceNumberApartFromTheEmvData()
        ' No peer is used: the session is forced offline against port 1, and the packet is only
        ' built and read back in memory.
        Dim session As PRClientSession = StartSession(1, "8.3", True)
        ' The type is looked up by its full name through the library assembly. The calls on built
        ' and read are therefore resolved at run time on Object.
        Dim confirmPacket As Type = GetType(PRClientSession).Assembly.GetType("Zenvito.Library.PrClient.TPrConfirmPacket")
        ' Each round builds a request with one instance and reads it into a fresh
        ' PRClientTransInfo using a second instance, so only what travelled in the request string
        ' can come back. The EMV amount and date return only when confirmFile is True, while the
        ' sequence number and features return in both cases.
        For Each confirmFile As Boolean In {False, True}
            Dim built As Object = Activator.CreateInstance(confirmPacket, session)
            built.oTxInfo = New PRClientTransInfo With {.strEmvCryptogramAmount = "1250", .strEmvTerminalTransDate = "250101",
                .strClientSequenceNumber = "S7", .TransactionFeatures = "F1"}
            Dim request As String = ""
            Assert.Equal(0, built.BuildRequestPacket(request, confirmFile, False))
            Dim read As Object = Activator.CreateInstance(confirmPacket, session)
            Dim info As New PRClientTransInfo
            read.oTxInfo = info
            Assert.Equal(0, read.BreakOutRequestPacket(request))
            Assert.Equal({If(confirmFile, "1250", ""), If(confirmFile, "250101", ""), "S7", "F1"},
                {info.strEmvCryptogramAmount, info.strEmvTerminalTransDate, info.strClientSequenceNumber, info.TransactionFeatures})
        Next
    End Sub

    ' The merchant's offline card configuration: Visa cards, Luhn and expiry checked, approved
    ' offline up to 50.00, 100.00 at most, voice referral allowed above 50.00. PANs are stored
    ' under PayRouter's RSA key.
    Private Function StartOffline() As PRClientTransaction
        ' The offline card configuration is written under the merchant ID's file name in the
        ' config folder.
        File.WriteAllText(_folder & MerchantId & ".xml",
            "<OFFLINECARDCONFIGURATION><GENERAL><ClientPrivileges>0</ClientPrivileges></GENERAL>" &
            "<CARDRANGE><R>VISA,400000,499999,13,19,C,VISACR</R></CARDRANGE><CARDTYPE><R>VISACR,0,0,0,0,3</R></CARDTYPE>" &
            "<SCHEMERULES><R>VISA,255,255,65535,Y,N</R></SCHEMERULES><LIMITS><R>VISA,GBP,255,65535,0,5000,0,0,10000,0</R></LIMITS>" &
            "<ACQUIRER><R>VISA,GBP,MID1,TID1,0800123456,CALL FOR AUTH,255</R></ACQUIRER><EXTRAFIELDS><R>VISA,0,255,255</R></EXTRAFIELDS>" &
            "<CURRENCY><R>GBP,2,826</R></CURRENCY></OFFLINECARDCONFIGURATION>")
        ' Sequence numbers start at 1 and go up to 9999. Offline transaction reference numbers are
        ' consecutive: the second sale in OfflineApprovalKeepsToTheFloorLimit gets the first one's
        ' plus one.
        File.WriteAllText(_folder & "OfflineSeqNo.xml", "<TOfflineSeqNo><StartSeqNo>1</StartSeqNo><MaxSeqNo>9999</MaxSeqNo><CurrentSeqNo>1</CurrentSeqNo></TOfflineSeqNo>")
        ' A fresh 1024-bit RSA key pair is made, and only its public half (ToXmlString(False)) is
        ' serialised as a PRKeyFile into prkeyfile.xml. The ENCRYPTION section added below points
        ' the client at that folder.
        Using rsa As New System.Security.Cryptography.RSACryptoServiceProvider(1024), writer As New StreamWriter(_folder & "prkeyfile.xml")
            Dim key As New PRKeyFile With {.RsaKey = rsa.ToXmlString(False), .RsaKeyExpiryDate = "20991231", .RsaKeyIndex = 1, .RsaKeySize = 1024}
            Call New System.Xml.Serialization.XmlSerializer(GetType(PRKeyFile)).Serialize(writer, key)
        End Using
        Dim session As PRClientSession = StartSession(1, "3.6", True, "<ENCRYPTION><KeyFileLocation>" & _folder & "</KeyFileLocation></ENCRYPTION>")
        ' The session must already be offline, so the login below is answered by the client itself
        ' and returns LOGGEDIN.
        Assert.True(session.InOfflineMode())
        Assert.Equal(PRClientLogin.PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_LOGGEDIN,
            New PRClientLogin With {.Session = session}.Login(MerchantId, ClientId, "secret", PRClientLogin.PRLOGIN_CLIENTTYPE.PRSESSION_CT_COMINTEGRATED))
        Return New PRClientTransaction With {.Session = session}
    End Function

    ''' <summary>
    ''' The helper builds a keyed, customer-present sale in GBP. Amount strings are in pence: "5000"
    ''' is 50.00.
    ''' </summary>
    Private Shared Function KeyedSale(pan As String, expiry As String, amount As String) As PRClientTransInfo
        Return New PRClientTransInfo With {.strPan = pan, .strExpiryDate = expiry, .strSaleAmount = amount, .strISOCode = "GBP",
            .lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED,
            .lTransactionMode = PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_CUSTPRESENT,
            .lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SALE}
    End Function

    <Fact>
    Public Sub OfflineApprovalKeepsToTheFloorLimit()
        Dim transaction As PRClientTransaction = StartOffline()

        ' 5000 is exactly the 50.00 floor limit and is approved offline with a five-character
        ' generated auth code. 5001, one penny over, is referred with the acquirer's phone number
        ' and message. 10001 is above the 100.00 maximum and fails with 2600.
        Dim under As PRClientTransInfo = KeyedSale(GoodCard, "3012", "5000")
        Assert.Equal(0, transaction.AuthTransaction(under))
        Assert.Equal(PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED, under.lResponseCode)
        Assert.Equal(PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_OFFLINEDEVGEN, under.lAuthSource)
        Assert.Equal(5, under.strAuthCode.Length)

        Dim over As PRClientTransInfo = KeyedSale(GoodCard, "3012", "5001")
        Assert.Equal(0, transaction.AuthTransaction(over))
        Assert.Equal(PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_REFERRED, over.lResponseCode)
        Assert.Equal("0800123456", over.strRefTelNo)
        Assert.Equal("CALL FOR AUTH", over.strMessage)
        Assert.Equal(under.lTransRefNo + 1, over.lTransRefNo)

        ' Above the maximum nothing is approved.
        Assert.NotEqual(0, transaction.AuthTransaction(KeyedSale(GoodCard, "3012", "10001")))
        Assert.Equal(2600, transaction.lErrorCode)
        ' Cash above its maximum (0 here) is refused, with a sale or alone.
        For Each type As PRClientTransInfo.PRTRANSINFO_TRANSTYPES In {PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SWC, PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_CASHADV}
            ' A sale with cash is 1.00 of goods plus 1.00 cash, and a cash advance is 0 of goods
            ' plus 1.00 cash. The cash maximum is 0, so both are refused with 2602.
            Dim cash As PRClientTransInfo = KeyedSale(GoodCard, "3012", If(type = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SWC, "100", "0"))
            cash.strCashAmount = "100"
            cash.lTransactionType = type
            Assert.NotEqual(0, transaction.AuthTransaction(cash))
            Assert.Equal(2602, transaction.lErrorCode)
        Next
    End Sub

    <Fact>
    Public Sub OfflineCardChecksRefuseBadCards()
        Dim transaction As PRClientTransaction = StartOffline()
        ' 4111111111111111 passes the Luhn check, and changing its last digit to 2 makes it fail,
        ' which gives 2800. Expiry "2001" is in the past and "3013" has month 13; both give 2900.
        Assert.NotEqual(0, transaction.AuthTransaction(KeyedSale("4111111111111112", "3012", "100")))
        Assert.Equal(2800, transaction.lErrorCode)
        Assert.NotEqual(0, transaction.AuthTransaction(KeyedSale(GoodCard, "2001", "100")))
        Assert.Equal(2900, transaction.lErrorCode)
        ' Month 13 is no date, not January of the next year.
        Assert.NotEqual(0, transaction.AuthTransaction(KeyedSale(GoodCard, "3013", "100")))
        Assert.Equal(2900, transaction.lErrorCode)
    End Sub

    <Fact>
    Public Sub OfflineSaleIsRefusedWhenItsRunningTotalsCannotBeKept()
        Dim transaction As PRClientTransaction = StartOffline()
        ' Totals that cannot be read leave the offline limits unchecked.
        File.WriteAllText(_folder & "offlinestatus.xml", "not xml")
        Assert.NotEqual(0, transaction.AuthTransaction(KeyedSale(GoodCard, "3012", "100")))
        Assert.Equal(30000, transaction.lErrorCode)
        ' Totals that can be read but not written would not grow with the sale.
        File.Delete(_folder & "offlinestatus.xml")
        ' With no status file the sale is approved, and that approval must create the file,
        ' because the FileMode.Open just below fails on a missing file.
        Assert.Equal(0, transaction.AuthTransaction(KeyedSale(GoodCard, "3012", "100")))
        ' The file stays open with FileShare.Read only, so the client can read the totals but not
        ' write them back. The sale inside the Using is refused with 30000.
        Using reader As New FileStream(_folder & "offlinestatus.xml", FileMode.Open, FileAccess.Read, FileShare.Read)
            Assert.NotEqual(0, transaction.AuthTransaction(KeyedSale(GoodCard, "3012", "100")))
        End Using
        Assert.Equal(30000, transaction.lErrorCode)
    End Sub

    <Fact>
    Public Sub OfflineReferralIsConfirmedWithTheVoiceAuthCode()
        Dim transaction As PRClientTransaction = StartOffline()
        ' 60.00 is above the 50.00 floor limit and below the 100.00 maximum, so it is referred. It
        ' is then saved so the confirmation can find it by its reference number.
        Dim referred As PRClientTransInfo = KeyedSale(GoodCard, "3012", "6000")
        Assert.Equal(0, transaction.AuthTransaction(referred))
        Assert.Equal(PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_REFERRED, referred.lResponseCode)
        Assert.Equal(0, transaction.SaveTransaction(referred))

        Dim confirm As New PRClientConfirmTransaction With {.Session = transaction.Session}
        Dim ok As PRClientConfirmTransaction.PRCONFIRMTRANS_CONFIRMTYPE = PRClientConfirmTransaction.PRCONFIRMTRANS_CONFIRMTYPE.PRCONFIRMTRANS_CONFIRMTYPE_OK
        ' A referral needs the auth code the voice centre gave.
        Assert.NotEqual(0, confirm.ConfirmTransaction(ClientId, referred.lTransRefNo, ok, "", False, New PRClientTransInfo))
        Dim confirmed As New PRClientTransInfo
        Assert.Equal(0, confirm.ConfirmTransaction(ClientId, referred.lTransRefNo, ok, "4321", False, confirmed))
        Assert.Equal(PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED, confirmed.lResponseCode)
        Assert.Equal("4321", confirmed.strAuthCode)
        ' Once authorised it can be neither authorised nor declined again.
        Assert.NotEqual(0, confirm.ConfirmTransaction(ClientId, referred.lTransRefNo, PRClientConfirmTransaction.PRCONFIRMTRANS_CONFIRMTYPE.PRCONFIRMTRANS_CONFIRMTYPE_DECLINED, "", False, New PRClientTransInfo))
        Assert.Equal(30171, confirm.lErrorCode)
    End Sub
End Class
