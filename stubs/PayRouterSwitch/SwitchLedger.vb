' STAND-IN PayRouter switch (see PayRouterSwitch.vb, whose top lists the rules applied here): the
' merchants, the transactions it has authorised or stored, and the answers to each request type.

Imports System.Globalization
Imports Zenvito.Library.Encryption

Public Class SwitchTransaction
    Public RefNo As Integer
    Public MerchantId As String = ""
    Public ClientId As String = ""
    Public TransDate As String = ""
    Public TransTime As String = ""
    Public TypeCode As String = "A"
    Public DataEntry As String = ""
    Public Mode As String = ""
    Public Currency As String = ""
    Public Sale As Long
    Public Cash As Long
    Public Gratuity As Long
    Public Pan As String = ""
    Public StartDate As String = ""
    Public ExpiryDate As String = ""
    Public IssueNo As String = ""
    Public PostCode As String = ""
    Public UserRef(3) As String
    Public Scheme As String = ""
    Public CardClass As String = ""
    Public AuthCode As String = ""
    Public Message As String = ""
    Public AuthSource As String = "1"
    Public ResponseCode As String = ""
    Public Cv2Result As String = ""
    Public ClientSequenceNo As String = ""
    Public UniqueId As String = Guid.NewGuid().ToString("N")
    Public Captured As Boolean
    Public Cancelled As Boolean
    Public SettleTime As String = ""
    Public BatchNo As Integer
    Public ShiftNo As Integer

    Public ReadOnly Property Total As Long
        Get
            Return Sale + Cash + Gratuity
        End Get
    End Property

    Public ReadOnly Property IsRefund As Boolean
        Get
            Return TypeCode = "F" OrElse TypeCode = "N" OrElse TypeCode = "O"
        End Get
    End Property

    ''' <summary>The type letter as the client reads it: cancelled types have their own letters.</summary>
    Public ReadOnly Property TypeLetter As String
        Get
            If Not Cancelled Then Return TypeCode
            Dim index As Integer = "ABCDEFGNO".IndexOf(TypeCode)
            If index < 0 Then Return TypeCode
            Return "HIJMHLKPL".Substring(index, 1)
        End Get
    End Property
End Class

Public Class SwitchLedger

    Public Class ClientSession
        Public MerchantId As String = ""
        Public ClientId As String = ""
        ''' <summary>Whether the connection this session belongs to is still open.</summary>
        Public IsOpen As Func(Of Boolean) = Function() True
    End Class

    Private ReadOnly _settings As SwitchSettings
    Private ReadOnly _transactions As New List(Of SwitchTransaction)
    Private ReadOnly _loggedIn As New Dictionary(Of String, ClientSession)
    Private ReadOnly _instructionsFetched As New HashSet(Of String)
    Private ReadOnly _shifts As New Dictionary(Of String, Integer)
    Private ReadOnly _reports As New Dictionary(Of String, List(Of String))
    Private _nextRef As Integer = 10001
    Private _nextBatch As Integer = 1
    Private _nextReport As Integer = 1
    ''' <summary>Tax free forms by "merchant:form number", as the ":" answer lists their fields.</summary>
    Private ReadOnly _taxfreeForms As New Dictionary(Of String, String())

    ''' <summary>Turns a card number stored offline under this switch's RSA key ("index:ciphertext") back into the number.</summary>
    Public StoredPanDecryptor As Func(Of String, String)

    Public Sub New(ByVal settings As SwitchSettings)
        _settings = settings
    End Sub

    ''' <summary>A copy of the transactions held, to look at.</summary>
    Public Function Transactions() As List(Of SwitchTransaction)
        SyncLock Me
            Return New List(Of SwitchTransaction)(_transactions)
        End SyncLock
    End Function

#Region "Login"

    Public Function Login(ByVal session As ClientSession, ByVal request As SwitchPacket) As SwitchPacket
        Dim f() As String = SwitchPacket.Fields(request.Payload)
        If f.Length < 4 Then Return request.Reply("E", "Invalid number of fields in login request", 30039)
        Dim key As String = request.MerchantId & ":" & request.ClientId
        Dim result As String = "A"
        Dim password As String = Nothing
        Dim sent As Date
        If Not _settings.Merchants.TryGetValue(key, password) OrElse Not SameHash(password, f(0), f(1), f(2)) Then
            result = "D"
        ElseIf Not Date.TryParseExact(f(0) & f(1), "yyyyMMddHHmmss", CultureInfo.InvariantCulture, DateTimeStyles.None, sent) _
                OrElse Math.Abs((sent - Date.UtcNow).TotalMinutes) > 5 Then
            result = "R"
        Else
            SyncLock Me
                Dim owner As ClientSession = Nothing
                If _loggedIn.TryGetValue(key, owner) AndAlso owner IsNot session AndAlso owner.IsOpen() Then
                    result = "M"
                Else
                    _loggedIn(key) = session
                    session.MerchantId = request.MerchantId
                    session.ClientId = request.ClientId
                End If
            End SyncLock
        End If
        Dim now As Date = Date.UtcNow
        ' response, GMT date, GMT time, privileges, POS features, privileges 2, random data, key
        ' slot, terminal instruction trigger, online PIN index, POS features 2, card schemes, PIN
        ' slots, merchant flags, unsupported data entries.
        Return request.Reply("L", SwitchPacket.Csv(result, now.ToString("yyyyMMdd"), now.ToString("HHmmss"),
            CStr(If(result = "A", Privileges(f(3)), 0)), "0", "0", "", "0", PendingInstructionType(key), "0", "0", "", "", "0", ""))
    End Function

    Private Shared Function SameHash(ByVal password As String, ByVal gmtDate As String, ByVal gmtTime As String, ByVal sentHash As String) As Boolean
        Dim hasher As New Hash
        Dim passwordHash As String = ""
        Dim expected As String = ""
        If hasher.GenerateHash(Hash.HashType.SHA256, password, passwordHash) <> 0 Then Return False
        If hasher.GenerateHash(Hash.HashType.SHA512, passwordHash & gmtDate & gmtTime, expected) <> 0 Then Return False
        Return String.Equals(expected, sentHash, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>The privilege bits of 029's PRClientLogin for each client type letter.</summary>
    Private Shared Function Privileges(ByVal clientType As String) As Integer
        Const TERMINAL As Integer = 2 Or 16 Or 32 Or 64 Or 128 Or 512 Or 4096 Or 8192 Or 65536 Or 262144 Or 1048576 Or 4194304
        Select Case clientType
            Case "P" : Return TERMINAL
            Case "C" : Return TERMINAL Or 1 Or 4 Or 8
            Case "W" : Return 4 Or 16 Or 512 Or 4194304
            Case Else : Return 1024 Or 16384 Or 131072 Or 8388608
        End Select
    End Function

    Public Function IsLoggedIn(ByVal session As ClientSession, ByVal request As SwitchPacket) As Boolean
        Return session.MerchantId <> "" AndAlso session.MerchantId = request.MerchantId AndAlso session.ClientId = request.ClientId
    End Function

    Public Function IsKnownClient(ByVal request As SwitchPacket) As Boolean
        Return _settings.Merchants.ContainsKey(request.MerchantId & ":" & request.ClientId)
    End Function

    Public Function Logout(ByVal session As ClientSession, ByVal request As SwitchPacket) As SwitchPacket
        Logout(session)
        Return request.Reply("o", "")
    End Function

    Public Sub Logout(ByVal session As ClientSession)
        SyncLock Me
            Dim owner As ClientSession = Nothing
            If _loggedIn.TryGetValue(session.MerchantId & ":" & session.ClientId, owner) AndAlso owner Is session Then
                _loggedIn.Remove(session.MerchantId & ":" & session.ClientId)
            End If
        End SyncLock
        session.MerchantId = ""
        session.ClientId = ""
    End Sub

    Private Function PendingInstructionType(ByVal key As String) As String
        SyncLock Me
            If _settings.Instruction = "" OrElse _instructionsFetched.Contains(key) Then Return ""
        End SyncLock
        Return _settings.Instruction.Split(":"c)(0)
    End Function

    Public Function TerminalInstruction(ByVal request As SwitchPacket) As SwitchPacket
        Dim key As String = request.MerchantId & ":" & request.ClientId
        Dim type As String = PendingInstructionType(key)
        Dim details As String = ""
        If type <> "" Then
            details = _settings.Instruction.Substring(type.Length).TrimStart(":"c)
            SyncLock Me
                _instructionsFetched.Add(key)
            End SyncLock
        End If
        Return request.Reply("TI", SwitchPacket.Csv(type, details))
    End Function

#End Region

#Region "Card rules"

    ''' <summary>Applies the card rules; returns 0 and the scheme and class, or the error code and text.</summary>
    Private Shared Function CheckCard(ByVal pan As String, ByVal expiry As String, ByRef scheme As String, ByRef cardClass As String, ByRef message As String) As Integer
        If Not ValidCardNumber(pan) Then
            message = "Invalid card number"
            Return 2800
        End If
        Dim two As Integer = CInt(pan.Substring(0, 2))
        Dim four As Integer = CInt(pan.Substring(0, 4))
        If pan.StartsWith("4") Then
            scheme = "VISA" : cardClass = "C"
        ElseIf (two >= 51 AndAlso two <= 55) OrElse (four >= 2221 AndAlso four <= 2720) Then
            scheme = "MASTERCARD" : cardClass = "C"
        ElseIf two = 34 OrElse two = 37 Then
            scheme = "AMEX" : cardClass = "C"
        ElseIf two = 50 OrElse (two >= 56 AndAlso two <= 69) Then
            scheme = "MAESTRO" : cardClass = "D"
        Else
            message = "Card not accepted"
            Return 2801
        End If
        If (expiry.Length = 4 OrElse expiry.Length = 6) AndAlso expiry.All(AddressOf Char.IsDigit) Then
            If CInt(expiry.Substring(0, 4)) < CInt(Date.Today.ToString("yyMM")) Then
                message = "Card expired"
                Return 2900
            End If
        ElseIf expiry <> "" Then
            message = "Invalid expiry date"
            Return 2901
        End If
        Return 0
    End Function

    ''' <summary>13 to 19 digits with a valid Luhn check digit.</summary>
    Friend Shared Function ValidCardNumber(ByVal pan As String) As Boolean
        Return pan.Length >= 13 AndAlso pan.Length <= 19 AndAlso pan.All(AddressOf Char.IsDigit) AndAlso LuhnValid(pan)
    End Function

    Public Shared Function LuhnValid(ByVal pan As String) As Boolean
        Dim sum As Integer = 0
        For i As Integer = 0 To pan.Length - 1
            Dim digit As Integer = AscW(pan(pan.Length - 1 - i)) - 48
            If i Mod 2 = 1 Then digit = If(digit * 2 > 9, digit * 2 - 9, digit * 2)
            sum += digit
        Next
        Return sum Mod 10 = 0
    End Function

    Private Shared Function Amount(ByVal text As String) As Long
        Dim value As Long
        Long.TryParse(text, value)
        Return value
    End Function

    ''' <summary>
    ''' The accepted currencies as a card enquiry answer carries them (028 ProcessCurrencyList):
    ''' each ISO alpha code followed by its one-digit exponent, e.g. GBP2EUR2.
    ''' </summary>
    Private Function CurrencyList() As String
        Return String.Concat(_settings.Currencies.Split(":"c).Select(Function(code) code & CStr(
            CultureInfo.GetCultures(CultureTypes.SpecificCultures).Where(Function(c) New RegionInfo(c.Name).ISOCurrencySymbol = code).
                Select(Function(c) c.NumberFormat.CurrencyDecimalDigits).DefaultIfEmpty(2).First())))
    End Function

    Private Shared Function Field(ByVal f() As String, ByVal index As Integer) As String
        Return If(index < f.Length AndAlso f(index) IsNot Nothing, f(index), "")
    End Function

#End Region

#Region "Card enquiry, authorise, save, cancel, confirm"

    Public Function CardEnquiry(ByVal request As SwitchPacket) As SwitchPacket
        Dim f() As String = SwitchPacket.Fields(request.Payload)
        Dim mode As String = Field(f, 0), entry As String = Field(f, 1), pan As String = Field(f, 2)
        If pan = "" AndAlso Field(f, 3) <> "" Then pan = Field(f, 3).TrimStart(";"c).Split("="c)(0)
        ' Neither number nor track: the card is the one in the terminal's reader, as it was presented.
        ' A swiped card's track 2 goes back with the answer, as the till authorises a swiped card by it.
        Dim reader() As String = _settings.ReaderCard.Split(":"c), expiry As String = "", track As String = Field(f, 3)
        If pan = "" AndAlso reader.Length = 3 Then entry = reader(0) : pan = reader(1) : expiry = reader(2) : track = If(entry = "S", ";" & pan & "=" & expiry & "101?", "")
        Dim scheme As String = "", cardClass As String = "", message As String = ""
        Dim code As Integer = CheckCard(pan, "", scheme, cardClass, message)
        If code <> 0 Then Return request.Reply("E", message, code)

        ' Allowed: sale, pre-auth, final sale, refunds; debit cards also sale with cash and cash advance.
        Dim allowed As Integer = 1 Or 8 Or 16 Or 32 Or 64 Or 128 Or If(cardClass = "D", 2 Or 4, 0)
        ' Keyed cards need the expiry; CV2 is asked for when the customer is not present. A card the
        ' reader holds is present, and the reader has read its expiry: nothing is asked for.
        Dim dataFields As Integer = If(expiry <> "", 0, If(entry = "K", 2, 0) Or If(mode <> "P", 256, 0))
        Dim last As SwitchTransaction
        SyncLock Me
            last = _transactions.LastOrDefault(Function(t) t.Pan = pan AndAlso t.MerchantId = request.MerchantId)
        End SyncLock
        Return request.Reply("C", SwitchPacket.Csv(CStr(allowed), CStr(dataFields), pan, expiry, "", "", cardClass, scheme, "",
            CurrencyList(), "", If(last Is Nothing, "0", CStr(last.RefNo)), If(last?.TransDate, ""), If(last?.TransTime, ""),
            If(last?.ResponseCode, ""), If(last?.TransDate, ""), entry, track, "", "", "", "", "", "", "0", "0", ""))
    End Function

    ''' <summary>"F" A (add card): a card that passes the card rules gets a token, the same each time: "TK"
    ''' and 16 hex digits of the SHA-1 of merchant, number and expiry. Other actions get an error.</summary>
    Public Function CardToken(ByVal request As SwitchPacket) As SwitchPacket
        Dim f() As String = SwitchPacket.Fields(request.Payload)
        If Field(f, 2) <> "A" Then Return request.Reply("E", "Token action not supported by this switch", 30002)
        Dim scheme As String = "", cardClass As String = "", message As String = ""
        Dim code As Integer = CheckCard(Field(f, 0), Field(f, 1), scheme, cardClass, message)
        If code <> 0 Then Return request.Reply("E", message, code)
        Return request.Reply("F", CardTokenOf(request.MerchantId, Field(f, 0), Field(f, 1)))
    End Function

    Private Shared Function CardTokenOf(ByVal merchantId As String, ByVal pan As String, ByVal expiry As String) As String
        Dim digest As String = ""
        Call New Hash().GenerateHash(Hash.HashType.Sha1Hash, merchantId & pan & expiry, digest)
        Return "TK" & digest.Substring(0, 16).ToUpperInvariant()
    End Function

    ''' <summary>"1": the reader's state by the card in it: N none, I inserted, Q swiped, W tapped, Z keyed;
    ''' no failed reads; the card's class.</summary>
    Public Function CardReaderStatus(ByVal request As SwitchPacket) As SwitchPacket
        Dim reader() As String = _settings.ReaderCard.Split(":"c)
        Dim scheme As String = "", cardClass As String = "U", message As String = ""
        If reader.Length <> 3 Then Return request.Reply("1", SwitchPacket.Csv("N", "0", cardClass))
        CheckCard(reader(1), "", scheme, cardClass, message)
        Return request.Reply("1", SwitchPacket.Csv("IQWZ".Substring(Math.Max(0, "DSCK".IndexOf(reader(0))), 1), "0", cardClass))
    End Function

    Public Function Authorise(ByVal request As SwitchPacket) As SwitchPacket
        Dim f() As String = SwitchPacket.Fields(request.Payload)
        Dim t As SwitchTransaction = NewTransaction(request, f)
        t.RefNo = NextRef()
        t.Pan = Field(f, 14)
        If t.Pan = "" AndAlso Field(f, 18) <> "" Then t.Pan = Field(f, 18).TrimStart(";"c).Split("="c)(0)
        t.StartDate = Field(f, 15) : t.ExpiryDate = Field(f, 16) : t.IssueNo = Field(f, 17)
        ' Neither number nor track (a tapped card the till made no enquiry for): the card in the terminal's reader.
        Dim reader() As String = _settings.ReaderCard.Split(":"c)
        If t.Pan = "" AndAlso reader.Length = 3 Then t.Pan = reader(1) : t.ExpiryDate = reader(2)
        Dim cv2 As String = Field(f, 20)
        t.PostCode = Field(f, 21)
        For i As Integer = 0 To 3
            t.UserRef(i) = Field(f, 23 + i)
        Next
        t.ClientSequenceNo = Field(f, 43)
        Dim message As String = ""
        Dim code As Integer = CheckCard(t.Pan, t.ExpiryDate, t.Scheme, t.CardClass, message)
        If cv2 <> "" Then t.Cv2Result = If(cv2 = "000", "N", "M")

        If code <> 0 Then
            t.ResponseCode = "D" : t.Message = message.ToUpperInvariant()
        ElseIf t.Currency <> "" AndAlso Not _settings.Currencies.Split(":"c).Contains(t.Currency) Then
            t.ResponseCode = "D" : t.Message = "CURRENCY NOT ACCEPTED"
        ElseIf (t.Total <= 0 AndAlso t.TypeCode <> "V") OrElse t.Total > _settings.AmountLimit Then
            t.ResponseCode = "D" : t.Message = "AMOUNT NOT ACCEPTED"
        ElseIf t.Cv2Result = "N" Then
            t.ResponseCode = "D" : t.Message = "CV2 NOT MATCHED"
        ElseIf t.Cash > 0 AndAlso t.CardClass = "C" Then
            t.ResponseCode = "D" : t.Message = "NO CASHBACK ON CREDIT CARD"
        Else
            t.ResponseCode = "A"
            t.AuthCode = ((CLng(t.RefNo) * 7919 + t.Total) Mod 1000000).ToString("000000")
            t.Message = "AUTH CODE:" & t.AuthCode
        End If
        Add(t)
        Return request.Reply("A", SwitchPacket.Csv(AuthResponseFields(t)))
    End Function

    Private Function NewTransaction(ByVal request As SwitchPacket, ByVal f() As String) As SwitchTransaction
        Dim t As New SwitchTransaction With {.MerchantId = request.MerchantId, .ClientId = request.ClientId,
            .TransDate = Field(f, 0), .TransTime = Field(f, 1), .TypeCode = Field(f, 2), .DataEntry = Field(f, 3), .Mode = Field(f, 4),
            .Currency = Field(f, 6), .Sale = Amount(Field(f, 9)), .Cash = Amount(Field(f, 10)), .Gratuity = Amount(Field(f, 11))}
        If t.TransDate = "" Then t.TransDate = Date.Now.ToString("yyyyMMdd")
        If t.TransTime = "" Then t.TransTime = Date.Now.ToString("HHmmss")
        Return t
    End Function

    Private Function NextRef() As Integer
        SyncLock Me
            _nextRef += 1
            Return _nextRef - 1
        End SyncLock
    End Function

    Private Sub Add(ByVal t As SwitchTransaction)
        SyncLock Me
            _transactions.Add(t)
        End SyncLock
    End Sub

    ''' <summary>Merchant receipt: last 4 digits, expiry, signature, auth source; customer: last 4, auth source.</summary>
    Private Shared Function ReceiptPrintInfo(ByVal t As SwitchTransaction) As String
        Return "PR4:E:" & If(t.Mode = "P", "S:", "") & "A=PR4:A"
    End Function

    Private Shared Function AuthResponseFields(ByVal t As SwitchTransaction) As String()
        Dim f(53) As String
        f(0) = t.TypeLetter : f(1) = CStr(t.RefNo) : f(2) = CStr(t.Sale) : f(3) = CStr(t.Cash)
        f(4) = ObscureData.ObscureCardNumber(t.Pan) : f(5) = t.StartDate : f(6) = t.ExpiryDate : f(7) = t.IssueNo
        f(8) = t.AuthCode : f(9) = t.Message : f(10) = t.AuthSource : f(11) = t.ResponseCode
        f(13) = "M" & t.MerchantId : f(14) = TerminalId(t) : f(15) = t.Scheme : f(16) = ReceiptPrintInfo(t)
        f(17) = t.Cv2Result : f(20) = t.DataEntry : f(26) = If(t.Mode = "P", "S", "")
        f(37) = PanHash(t.Pan) : f(42) = "-1" : f(46) = "826" : f(47) = "0" : f(49) = t.UniqueId
        f(51) = Date.Now.ToString("yyyyMMddHHmmss") : f(53) = "0"
        Return f
    End Function

    Private Shared Function TerminalId(ByVal t As SwitchTransaction) As String
        Return "2" & t.ClientId.PadLeft(7, "0"c)
    End Function

    Private Shared Function PanHash(ByVal pan As String) As String
        Dim result As String = ""
        If pan <> "" Then Call New Hash().GenerateHash(Hash.HashType.Sha1Hash, pan, result)
        Return result
    End Function

    ''' <summary>S captures the matching authorisation; ! (an offline upload) stores the transaction.</summary>
    Public Function Save(ByVal request As SwitchPacket) As SwitchPacket
        Dim f() As String = SwitchPacket.Fields(request.Payload)
        Dim authCode As String = Field(f, 30)
        Dim t As SwitchTransaction
        SyncLock Me
            If request.Type = "!" Then
                t = _transactions.FirstOrDefault(Function(x) x.MerchantId = request.MerchantId AndAlso x.ClientId = request.ClientId _
                    AndAlso x.AuthSource <> "1" AndAlso Field(f, 26) <> "" AndAlso x.UserRef(3) = Field(f, 26))
            Else
                t = _transactions.FirstOrDefault(Function(x) x.MerchantId = request.MerchantId AndAlso x.ClientId = request.ClientId _
                    AndAlso x.AuthCode = authCode AndAlso x.Sale = Amount(Field(f, 9)) AndAlso Not x.Captured AndAlso Not x.Cancelled)
            End If
        End SyncLock
        If t Is Nothing Then
            If request.Type <> "!" AndAlso authCode = "" Then Return request.Reply("E", "Original authorisation not found", 16500)
            t = NewTransaction(request, f)
            t.Pan = Field(f, 14) : t.StartDate = Field(f, 15) : t.ExpiryDate = Field(f, 16) : t.IssueNo = Field(f, 17)
            If t.Pan.Contains(":") AndAlso StoredPanDecryptor IsNot Nothing Then t.Pan = If(StoredPanDecryptor(t.Pan), t.Pan)
            For i As Integer = 0 To 3
                t.UserRef(i) = Field(f, 23 + i)
            Next
            t.Scheme = Field(f, 27) : t.AuthCode = authCode : t.Message = Field(f, 31) : t.AuthSource = Field(f, 32)
            t.ResponseCode = Field(f, 33) : t.ClientSequenceNo = Field(f, 61)
            Dim ignored As String = ""
            If t.Scheme = "" Then CheckCard(t.Pan, "", t.Scheme, t.CardClass, ignored)
            t.RefNo = NextRef()
            Add(t)
        End If
        t.Captured = True
        Return request.Reply(request.Type, SwitchPacket.Csv(CStr(t.RefNo), ReceiptPrintInfo(t), "", "", "0", "", t.UniqueId, "",
            Date.Now.ToString("yyyyMMddHHmmss")))
    End Function

    Private Function Find(ByVal request As SwitchPacket, ByVal refNo As Integer) As SwitchTransaction
        SyncLock Me
            Return _transactions.FirstOrDefault(Function(x) x.RefNo = refNo AndAlso x.MerchantId = request.MerchantId)
        End SyncLock
    End Function

    Public Function Cancel(ByVal request As SwitchPacket) As SwitchPacket
        Dim t As SwitchTransaction = Find(request, TextUtils.ConvertToInt(request.Payload.Trim()))
        If t Is Nothing Then Return request.Reply("E", "Transaction not found", 16500)
        If t.BatchNo > 0 Then Return request.Reply("E", "Transaction already settled", 16501)
        t.Cancelled = True
        Return request.Reply("X", SwitchPacket.Csv("O", "", "TRANSACTION CANCELLED"))
    End Function

    ''' <summary>Confirm (A) captures, decline (D) and cancel (C) void, on hold (H) leaves it as it is.</summary>
    Public Function Confirm(ByVal request As SwitchPacket) As SwitchPacket
        Dim f() As String = SwitchPacket.Fields(request.Payload)
        Dim t As SwitchTransaction = Find(request, TextUtils.ConvertToInt(Field(f, 1)))
        If t Is Nothing Then Return request.Reply("E", "Transaction not found", 16500)
        Dim message As String = "TRANSACTION ON HOLD"
        Select Case Field(f, 2)
            Case "A"
                t.Captured = True
                message = "TRANSACTION CONFIRMED"
            Case "D", "C"
                If t.BatchNo > 0 Then Return request.Reply("E", "Transaction already settled", 16501)
                t.Cancelled = True
                message = "TRANSACTION CANCELLED"
        End Select
        Dim fields(16) As String
        fields(0) = "O" : fields(1) = "" : fields(2) = message
        Return request.Reply(request.Type, SwitchPacket.Csv(fields))
    End Function

#End Region

#Region "Receipt info"

    Public Function ReceiptInfo(ByVal request As SwitchPacket) As SwitchPacket
        Dim f() As String = SwitchPacket.Fields(request.Payload)
        Dim refNo As Integer = TextUtils.ConvertToInt(Field(f, 1))
        Dim t As SwitchTransaction
        SyncLock Me
            t = _transactions.FirstOrDefault(Function(x) x.MerchantId = request.MerchantId AndAlso
                ((refNo > 0 AndAlso x.RefNo = refNo) OrElse (Field(f, 3) <> "" AndAlso x.ClientSequenceNo = Field(f, 3)) OrElse
                 (Field(f, 6) <> "" AndAlso x.UniqueId = Field(f, 6))))
        End SyncLock
        If t Is Nothing Then Return request.Reply("E", "Transaction not found", 16500)
        Dim r(82) As String
        r(0) = t.TransDate : r(1) = t.TransTime : r(2) = t.TypeLetter : r(3) = t.DataEntry : r(4) = t.Mode
        r(6) = t.Currency : r(7) = "2" : r(11) = CStr(t.Sale) : r(12) = CStr(t.Cash) : r(13) = CStr(t.Gratuity)
        r(16) = ObscureData.ObscureCardNumber(t.Pan) : r(17) = t.StartDate : r(18) = t.ExpiryDate : r(19) = t.IssueNo
        For i As Integer = 0 To 3
            r(21 + i) = t.UserRef(i)
        Next
        r(25) = t.Scheme : r(26) = TerminalId(t) : r(30) = t.AuthCode : r(31) = t.Message : r(32) = t.AuthSource
        r(33) = t.ResponseCode : r(35) = "M" & t.MerchantId : r(36) = ReceiptPrintInfo(t) : r(37) = t.Cv2Result
        r(45) = CStr(t.RefNo) : r(65) = t.ClientSequenceNo : r(71) = "-1" : r(77) = "0" : r(78) = "0"
        Return request.Reply("z", SwitchPacket.Csv(r))
    End Function

#End Region

#Region "Reports"

    Private Class ReportColumn
        Public Name As String
        Public Bitmap As Integer
        Public Bit As Integer
        Public Value As Func(Of SwitchTransaction, String)
    End Class

    ''' <summary>The detail columns in 029's PRClientReport order; the full report stops at Shift Number.</summary>
    Private Shared ReadOnly Columns As ReportColumn() = {
        Col("Transaction Time", 1, 1, Function(t) t.TransDate & t.TransTime), Col("Settlement Time", 1, 2, Function(t) t.SettleTime),
        Col("Settled", 1, 4, Function(t) If(t.BatchNo > 0, "Y", "N")), Col("Transaction Type", 1, 16, Function(t) t.TypeLetter),
        Col("Transaction Name", 2, 2, Function(t) If(t.IsRefund, "Refund", "Sale")), Col("Data Entry", 1, 32, Function(t) t.DataEntry),
        Col("Transaction Mode", 1, 64, Function(t) t.Mode), Col("Currency Code", 1, 128, Function(t) t.Currency),
        Col("DCC Currency Code", 1, 256, Function(t) ""), Col("Exchange Rate", 1, 512, Function(t) ""),
        Col("Sale Amount", 1, 1024, Function(t) CStr(t.Sale)), Col("Cash Amount", 1, 2048, Function(t) CStr(t.Cash)),
        Col("Gratuity Amount", 1, 4096, Function(t) CStr(t.Gratuity)), Col("DCC Amount", 1, 8192, Function(t) ""),
        Col("Card Number", 1, 16384, Function(t) ObscureData.ObscureCardNumber(t.Pan)), Col("Start Date", 1, 32768, Function(t) t.StartDate),
        Col("Expiry Date", 1, 65536, Function(t) t.ExpiryDate), Col("Issue Number", 1, 131072, Function(t) t.IssueNo),
        Col("Post Code", 1, 262144, Function(t) t.PostCode), Col("Reference Text 1", 1, 524288, Function(t) t.UserRef(0)),
        Col("Reference Text 2", 1, 1048576, Function(t) t.UserRef(1)), Col("Reference Text 3", 1, 1073741824, Function(t) t.UserRef(2)),
        Col("Reference Text 4", 1, &H80000000, Function(t) t.UserRef(3)), Col("Auth Code", 1, 2097152, Function(t) t.AuthCode),
        Col("Auth Message", 1, 4194304, Function(t) t.Message), Col("Auth Source", 1, 8388608, Function(t) t.AuthSource),
        Col("Response Code", 1, 16777216, Function(t) t.ResponseCode), Col("Reference No", 1, 33554432, Function(t) CStr(t.RefNo)),
        Col("Merchant No", 1, 67108864, Function(t) "M" & t.MerchantId), Col("Terminal ID", 1, 134217728, Function(t) TerminalId(t)),
        Col("Card Scheme", 1, 268435456, Function(t) t.Scheme), Col("Batch Number", 1, 536870912, Function(t) CStr(t.BatchNo)),
        Col("Shift Number", 2, 1, Function(t) CStr(t.ShiftNo)), Col("RRN", 2, 16, Function(t) ""), Col("DCC Status", 2, 8, Function(t) ""),
        Col("PRN", 2, 32, Function(t) ""), Col("Transaction Unique Id", 2, 64, Function(t) t.UniqueId), Col("Donation Amount", 2, 128, Function(t) "")}

    Private Shared Function Col(ByVal name As String, ByVal bitmap As Integer, ByVal bit As Integer, ByVal value As Func(Of SwitchTransaction, String)) As ReportColumn
        Return New ReportColumn With {.Name = name, .Bitmap = bitmap, .Bit = bit, .Value = value}
    End Function

    ''' <summary>The CA_* bit of 029's PRClientReport for the transaction's type.</summary>
    Private Shared Function TypeBit(ByVal t As SwitchTransaction) As Integer
        Dim index As Integer = "ABCDEFNOGHIJMLPK".IndexOf(t.TypeLetter)
        Return If(index < 0, 0, 1 << index)
    End Function

    ''' <summary>Builds the report the request asks for and keeps its lines for the I requests.</summary>
    Public Function Report(ByVal request As SwitchPacket) As SwitchPacket
        Dim f() As String = SwitchPacket.Fields(request.Payload)
        Dim fromTime As String = Field(f, 1).PadRight(14, "0"c), toTime As String = If(Field(f, 2) = "", "", Field(f, 2).PadRight(14, "9"c))
        Dim selected As List(Of SwitchTransaction)
        SyncLock Me
            selected = _transactions.Where(Function(t) t.MerchantId = request.MerchantId _
                AndAlso String.CompareOrdinal(t.TransDate & t.TransTime, fromTime) >= 0 _
                AndAlso (toTime = "" OrElse String.CompareOrdinal(t.TransDate & t.TransTime, toTime) <= 0) _
                AndAlso (Field(f, 5) = "" OrElse (Field(f, 5) = "S") = (t.BatchNo > 0)) _
                AndAlso (TextUtils.ConvertToInt(Field(f, 6)) = 0 OrElse t.BatchNo = TextUtils.ConvertToInt(Field(f, 6))) _
                AndAlso (Field(f, 9) = "" OrElse t.ClientId = Field(f, 9)) _
                AndAlso (Field(f, 10) = "" OrElse t.Scheme = Field(f, 10)) _
                AndAlso (Field(f, 11) = "" OrElse t.Currency = Field(f, 11)) _
                AndAlso (TextUtils.ConvertToInt(Field(f, 12)) = 0 OrElse (TypeBit(t) And TextUtils.ConvertToInt(Field(f, 12))) <> 0) _
                AndAlso (Field(f, 13) = "" OrElse t.DataEntry = Field(f, 13)) _
                AndAlso (Field(f, 14) = "" OrElse t.ResponseCode = Field(f, 14)) _
                AndAlso (TextUtils.ConvertToInt(Field(f, 21)) = 0 OrElse t.RefNo = TextUtils.ConvertToInt(Field(f, 21)))).ToList()
        End SyncLock

        Dim lines As New List(Of String)
        If Field(f, 0) = "F" Then
            Dim fields1 As Integer = TextUtils.ConvertToInt(Field(f, 22)), fields2 As Integer = TextUtils.ConvertToInt(Field(f, 23))
            Dim wanted As List(Of ReportColumn) = If(fields1 = 0, Columns.Take(33).ToList(),
                Columns.Where(Function(c) ((If(c.Bitmap = 1, fields1, fields2)) And c.Bit) <> 0).ToList())
            For Each t As SwitchTransaction In selected
                lines.Add(SwitchPacket.Csv({t.MerchantId, t.ClientId}.Concat(wanted.Select(Function(c) c.Value(t))).ToArray()))
            Next
        Else
            For Each g In selected.Where(Function(t) t.ResponseCode = "A" AndAlso Not t.Cancelled).GroupBy(Function(t) String.Join("|", t.ClientId, t.Currency, t.Scheme, t.DataEntry, t.TypeLetter))
                Dim first As SwitchTransaction = g.First()
                lines.Add(SwitchPacket.Csv(first.MerchantId, first.ClientId, first.Currency, first.Scheme, first.DataEntry, first.TypeLetter,
                    CStr(g.Count()), CStr(g.Sum(Function(t) t.Sale)), CStr(g.Sum(Function(t) t.Cash)), CStr(g.Sum(Function(t) t.Gratuity)), "0"))
            Next
        End If
        Dim id As String
        SyncLock Me
            id = "RPT" & _nextReport
            _nextReport += 1
            _reports(id) = lines
        End SyncLock
        Return request.Reply("R", SwitchPacket.Csv(id, CStr(lines.Count), Date.Now.AddHours(1).ToString("yyyyMMddHHmmss")))
    End Function

    Public Function ReportLine(ByVal request As SwitchPacket) As SwitchPacket
        Dim f() As String = SwitchPacket.Fields(request.Payload)
        Dim lines As List(Of String) = Nothing
        Dim lineNo As Integer = TextUtils.ConvertToInt(Field(f, 1))
        SyncLock Me
            _reports.TryGetValue(Field(f, 0), lines)
        End SyncLock
        If lines Is Nothing OrElse lineNo < 0 OrElse lineNo >= lines.Count Then Return request.Reply("E", "Report line not found", 17000)
        Return request.Reply("I", SwitchPacket.Csv(lines(lineNo)))
    End Function

#End Region

#Region "Batches"

    Private Function Batchable(ByVal request As SwitchPacket, ByVal mode As String) As List(Of SwitchTransaction)
        Return _transactions.Where(Function(t) t.BatchNo = 0 AndAlso t.Captured AndAlso t.ResponseCode = "A" AndAlso Not t.Cancelled _
            AndAlso (mode = "A" OrElse t.MerchantId = request.MerchantId) AndAlso (mode = "A" OrElse mode = "M" OrElse t.ClientId = request.ClientId)).ToList()
    End Function

    Private Shared Function Totals(ByVal batch As List(Of SwitchTransaction)) As String()
        Dim credits = batch.Where(Function(t) t.IsRefund), debits = batch.Where(Function(t) Not t.IsRefund)
        Return {CStr(credits.Count()), CStr(credits.Sum(Function(t) t.Total)), CStr(debits.Count()), CStr(debits.Sum(Function(t) t.Total))}
    End Function

    Public Function Batch(ByVal request As SwitchPacket) As SwitchPacket
        Dim f() As String = SwitchPacket.Fields(request.Payload)
        Dim mode As String = Field(f, 0)
        Dim key As String = request.MerchantId & ":" & request.ClientId
        SyncLock Me
            Dim settled As List(Of SwitchTransaction) = Batchable(request, mode)
            Dim batchNo As Integer = _nextBatch
            _nextBatch += 1
            Dim shift As Integer = 1
            _shifts.TryGetValue(key, shift)
            shift = Math.Max(shift, 1)
            For Each t As SwitchTransaction In settled
                t.BatchNo = batchNo
                t.ShiftNo = shift
                t.SettleTime = Date.Now.ToString("yyyyMMddHHmmss")
            Next
            If mode = "S" Then _shifts(key) = shift + 1
            Dim lastDate As String = If(settled.Count = 0, "", settled.Max(Function(t) t.TransDate))
            Return request.Reply("B", SwitchPacket.Csv({CStr(batchNo)}.Concat(Totals(settled)).Concat({lastDate, CStr(shift)}).ToArray()))
        End SyncLock
    End Function

    Public Function BatchEnquiry(ByVal request As SwitchPacket) As SwitchPacket
        Dim f() As String = SwitchPacket.Fields(request.Payload)
        SyncLock Me
            Return request.Reply("Q", SwitchPacket.Csv({CStr(_nextBatch)}.Concat(Totals(Batchable(request, Field(f, 0)))).ToArray()))
        End SyncLock
    End Function

#End Region

#Region "Tax free forms"

    ''' <summary>"(": the VAT held in the purchase at the rate sent (20 when none), a fifth of it kept as
    ''' the admin fee, the rest refunded.</summary>
    Public Function TaxfreeRefundData(ByVal request As SwitchPacket) As SwitchPacket
        Dim f() As String = SwitchPacket.Fields(request.Payload)
        Dim rate As Decimal
        If Not Decimal.TryParse(Field(f, 5), NumberStyles.Number, CultureInfo.InvariantCulture, rate) OrElse rate <= 0 Then rate = 20D
        Dim vat As Long = CLng(Math.Round(Amount(Field(f, 0)) * rate / (100D + rate)))
        Return request.Reply("(", SwitchPacket.Csv("1", CStr(vat - vat \ 5), CStr(vat \ 5), rate.ToString("0.0", CultureInfo.InvariantCulture), CStr(vat)))
    End Function

    ''' <summary>";": declined (D) when the purchase is not above 0 or its currency not accepted, else a new
    ''' form (U) with its number and the form rendered from the request (lines split by #).</summary>
    Public Function TaxfreeSave(ByVal request As SwitchPacket) As SwitchPacket
        Dim f() As String = SwitchPacket.Fields(request.Payload)
        If Amount(Field(f, 5)) <= 0 OrElse Not _settings.Currencies.Split(":"c).Contains(Field(f, 4)) Then
            Return request.Reply(";", SwitchPacket.Csv("D", "", "", "", Field(f, 6), Field(f, 8)))
        End If
        Dim number As String = "TF" & request.MerchantId & NextRef().ToString("000000")
        Dim form() As String = {Field(f, 0), Field(f, 1), "T", Field(f, 3), Field(f, 4), Field(f, 5), Field(f, 6), Field(f, 7), Field(f, 8), Field(f, 9),
            Field(f, 10), Field(f, 11), Field(f, 14), number, "A", CStr(NextRef()), Field(f, 12), Field(f, 13), Field(f, 19), "",
            String.Join("#", "TAX FREE FORM " & number, "PURCHASE " & Field(f, 5) & " " & Field(f, 4), "VAT " & Field(f, 6), "ADMIN FEE " & Field(f, 7),
                "REFUND " & Field(f, 8) & If(Field(f, 3) = "C", " CASH", " CARD"), Field(f, 11)), Field(f, 25)}
        SyncLock Me
            _taxfreeForms(request.MerchantId & ":" & number) = form
        End SyncLock
        Return request.Reply(";", SwitchPacket.Csv("U", number, "", form(20), Field(f, 6), Field(f, 8)))
    End Function

    ''' <summary>":": the form of the merchant by its number, with its state (A, or C once cancelled).</summary>
    Public Function TaxfreeReceiptInfo(ByVal request As SwitchPacket) As SwitchPacket
        Dim form() As String = Nothing
        SyncLock Me
            If Not _taxfreeForms.TryGetValue(request.MerchantId & ":" & Field(SwitchPacket.Fields(request.Payload), 0), form) Then
                Return request.Reply("E", "Tax free form not found", 16500)
            End If
            Return request.Reply(":", SwitchPacket.Csv(form))
        End SyncLock
    End Function

    ''' <summary>"~": confirms (A) or cancels (C) the form of the merchant by its number.</summary>
    Public Function TaxfreeConfirm(ByVal request As SwitchPacket) As SwitchPacket
        Dim f() As String = SwitchPacket.Fields(request.Payload)
        Dim form() As String = Nothing
        SyncLock Me
            If Not _taxfreeForms.TryGetValue(request.MerchantId & ":" & Field(f, 0), form) Then Return request.Reply("E", "Tax free form not found", 16500)
            If Field(f, 2) = "C" Then form(14) = "C"
            Return request.Reply("~", SwitchPacket.Csv(form(13), form(14), form(15)))
        End SyncLock
    End Function

    ''' <summary>The state of a form (A or C) by its number, to look at; Nothing when there is none.</summary>
    Public Function TaxfreeFormState(ByVal merchantId As String, ByVal number As String) As String
        Dim form() As String = Nothing
        SyncLock Me
            Return If(_taxfreeForms.TryGetValue(merchantId & ":" & number, form), form(14), Nothing)
        End SyncLock
    End Function

#End Region

End Class
