' STAND-IN: a small working replacement for the e-commerce payment gateway, which can't be had here:
' its Pi REST API, its MSP reporting service and its direct refund interface. Part 025 (PiProcessor,
' MspGetTransactionId, DirectRefundProcessor) is its client, called by 027 for ECOMMINTEGRATIONMODE PI
' with the settings EcommGatewayUrl, MSPUrl and EcommDirectGatewayUrl. It listens on
' http://127.0.0.1:<port>/ and keeps its transactions in memory for the life of the process:
'
'   POST /api/v1/transactions   JSON with transactionType Authorise, Refund or Payment, Basic
'                               authentication (integration key and password) -> 201 and the
'                               transaction as JSON (statusCode "0000" authorised, "2000" declined).
'   GET  /api/v1/transactions/{id} -> 200 and the transaction, with its card's cardIdentifier.
'   POST .../access/access.htm  form body XML=<vspaccess><command>getRelatedTransactions</command>
'                               ...<signature/></vspaccess> -> <vspaccess> XML reply.
'   POST any other path         form body TxType=REFUND&Vendor&VendorTxCode&Amount&Currency&Token
'                               &AccountType -> Status=...lines (the direct refund).
'
' Rules, computed from the request:
'   Authorise  referenceTransactionId must name a Deferred transaction (404 code 1004 when unknown,
'              422 code 1005 when it is no Deferred, was authorised already, failed, or the amount
'              is above its amount); the card and currency are the Deferred one's.
'   Payment    paymentMethod.card.cardIdentifier must be a card this gateway knows (422 code 1007)
'              and a currency must be given (422 code 1003).
'   Refund     referenceTransactionId must name a successful Authorise or Payment (404 code 1004,
'              422 code 1005), and the amount may not exceed what is left of it (422 code 1006).
'   Every amount (minor units) must be above 0 (422 code 1003); an Authorise or Payment above
'   -limit (default 100000) is declined ("2000"); else "0000" with a 6-digit auth code. Other
'   transaction types get 422 code 1008; missing or wrong Basic credentials (when -key is given)
'   get 401 code 1001; a body that is not JSON gets 400 code 1000.
'   Reporting  with -msp USER:PASSWORD, the user must match and the signature must be the SHA-1 hex
'              of the fields before <signature> followed by <password>PASSWORD</password>, else
'              errorcode 2; with -vendor, the vendor must match (errorcode 2); a command other than
'              getRelatedTransactions gives errorcode 3, an unknown vpstxid errorcode 4; else
'              errorcode 0 and every transaction of the vpstxid's chain (the first transaction and
'              those that refer to it) made since startdate, with its type in capitals, SUCCESS or
'              FAILURE, the amount in major units (12.50) and its id.
'   Direct     Status=INVALID when TxType is not REFUND, the vendor differs from -vendor, the Token is
'              no card identifier it knows or the amount is not above 0; NOTAUTHED above -limit;
'              else OK, with TransactionId and AuthCode.
' The web shop's Deferred transactions are made with -deferred (or AddDeferred in-process); each
' prints its transaction id.
'
' Start:  mono EcommPiGateway.exe -port 8702 [-key KEY:PASSWORD] [-msp USER:PASSWORD] [-vendor NAME]
'         [-limit 100000] [-deferred AMOUNT:CURRENCY:CARDNUMBER:EXPIRY ...]
' It runs until the process is stopped (Ctrl+C).

Imports System.Globalization
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports Newtonsoft.Json.Linq

Public Class PiCardRecord
    Public Identifier As String = Guid.NewGuid().ToString().ToUpperInvariant()
    Public CardType As String = ""
    Public LastFourDigits As String = ""
    Public ExpiryDate As String = ""
End Class

Public Class PiTransactionRecord
    Public Id As String = Guid.NewGuid().ToString().ToUpperInvariant()
    Public TransactionType As String = ""
    Public Amount As Long
    Public Currency As String = ""
    Public StatusCode As String = "0000"
    Public AuthCode As String = ""
    Public ReferenceId As String = ""
    Public Card As PiCardRecord
    Public Refunded As Long
    Public Authorised As Boolean
    Public Created As DateTime = DateTime.Now
End Class

Public Class EcommPiGateway
    Implements IDisposable

    Private ReadOnly _listener As New HttpListener
    Private ReadOnly _transactions As New Dictionary(Of String, PiTransactionRecord)
    Private ReadOnly _cards As New Dictionary(Of String, PiCardRecord)
    Private ReadOnly _lock As New Object
    Private _thread As Thread

    Public ReadOnly Property Port As Integer
    Public ReadOnly Property Url As String
    ''' <summary>"KEY:PASSWORD" the Pi API requires; empty takes any Basic credentials.</summary>
    Public Property IntegrationCredentials As String = ""
    ''' <summary>"USER:PASSWORD" whose signature the reporting service checks; empty checks none.</summary>
    Public Property MspCredentials As String = ""
    Public Property Vendor As String = ""
    Public Property AmountLimit As Long = 100000

    ''' <param name="port">0 takes a free port.</param>
    Public Sub New(Optional port As Integer = 0)
        If port = 0 Then
            Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            port = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
        End If
        Me.Port = port
        Url = "http://127.0.0.1:" & port & "/"
        _listener.Prefixes.Add(Url)
    End Sub

    Public Sub Start()
        _listener.Start()
        _thread = New Thread(AddressOf Listen) With {.IsBackground = True}
        _thread.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            _listener.Close()
        Catch
        End Try
    End Sub

    ''' <summary>A web shop's Deferred (reserved) transaction; returns its transaction id.</summary>
    Public Function AddDeferred(amount As Long, currency As String, cardNumber As String, expiryDate As String) As String
        Dim card As New PiCardRecord With {.LastFourDigits = Right(cardNumber, 4), .ExpiryDate = expiryDate,
                                           .CardType = If(cardNumber.StartsWith("4"), "Visa", If(cardNumber.StartsWith("5") Or cardNumber.StartsWith("2"), "MasterCard", If(cardNumber.StartsWith("3"), "AmericanExpress", "Unknown")))}
        Dim deferred As New PiTransactionRecord With {.TransactionType = "Deferred", .Amount = amount, .Currency = currency, .Card = card}
        SyncLock _lock
            _cards(card.Identifier) = card
            _transactions(deferred.Id) = deferred
        End SyncLock
        Return deferred.Id
    End Function

    Private Sub Listen()
        While _listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = _listener.GetContext()
            Catch
                Return
            End Try
            Try
                Dim path As String = context.Request.Url.AbsolutePath
                While path.Contains("//")
                    path = path.Replace("//", "/")
                End While
                Dim body As String
                Using reader As New IO.StreamReader(context.Request.InputStream, Encoding.UTF8)
                    body = reader.ReadToEnd()
                End Using
                SyncLock _lock
                    If path.StartsWith("/api/v1/transactions", StringComparison.OrdinalIgnoreCase) Then
                        ServePi(context, path, body)
                    ElseIf path.EndsWith("access/access.htm", StringComparison.OrdinalIgnoreCase) Then
                        Reply(context, 200, Reporting(Uri.UnescapeDataString(body.Replace("+", " "))), "text/xml")
                    Else
                        Reply(context, 200, DirectRefund(body), "text/plain")
                    End If
                End SyncLock
            Catch ex As Exception
                Reply(context, 500, ex.Message, "text/plain")
            End Try
        End While
    End Sub

    Private Shared Sub Reply(context As HttpListenerContext, status As Integer, text As String, contentType As String)
        Dim bytes() As Byte = Encoding.UTF8.GetBytes(text)
        context.Response.StatusCode = status
        context.Response.ContentType = contentType
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    Private Shared Sub PiError(context As HttpListenerContext, status As Integer, code As Integer, description As String)
        Reply(context, status, New JObject From {{"code", code}, {"description", description}}.ToString(Newtonsoft.Json.Formatting.None), "application/json")
    End Sub

    Private Sub ServePi(context As HttpListenerContext, path As String, body As String)
        Dim authorization As String = If(context.Request.Headers("Authorization"), "")
        Dim credentials As String = ""
        Try
            If authorization.StartsWith("Basic ") Then credentials = Encoding.UTF8.GetString(Convert.FromBase64String(authorization.Substring(6).Trim()))
        Catch
        End Try
        If Not credentials.Contains(":") OrElse (IntegrationCredentials.Length > 0 AndAlso credentials <> IntegrationCredentials) Then
            PiError(context, 401, 1001, "Authentication values are missing or invalid")
            Return
        End If

        Dim record As PiTransactionRecord = Nothing
        If context.Request.HttpMethod = "GET" Then
            If _transactions.TryGetValue(path.Substring(path.LastIndexOf("/"c) + 1), record) Then
                Reply(context, 200, Describe(record), "application/json")
            Else
                PiError(context, 404, 1004, "Transaction not found")
            End If
            Return
        End If

        Dim request As JObject
        Try
            request = JObject.Parse(body)
        Catch
            PiError(context, 400, 1000, "Invalid JSON")
            Return
        End Try
        Dim amount As Long = If(request.Value(Of Long?)("amount"), 0)
        Dim reference As PiTransactionRecord = Nothing
        _transactions.TryGetValue(If(request.Value(Of String)("referenceTransactionId"), ""), reference)
        If amount <= 0 Then
            PiError(context, 422, 1003, "Invalid amount")
            Return
        End If

        Dim created As New PiTransactionRecord With {.TransactionType = If(request.Value(Of String)("transactionType"), ""), .Amount = amount}
        Select Case created.TransactionType
            Case "Authorise", "Refund"
                If reference Is Nothing Then
                    PiError(context, 404, 1004, "Transaction not found")
                    Return
                End If
                If reference.StatusCode <> "0000" OrElse
                   If(created.TransactionType = "Authorise",
                      reference.TransactionType <> "Deferred" OrElse reference.Authorised OrElse amount > reference.Amount,
                      reference.TransactionType <> "Authorise" AndAlso reference.TransactionType <> "Payment") Then
                    PiError(context, 422, 1005, "The referenced transaction can't be used for a " & created.TransactionType)
                    Return
                End If
                If created.TransactionType = "Refund" AndAlso amount > reference.Amount - reference.Refunded Then
                    PiError(context, 422, 1006, "The refund amount exceeds the amount left to refund")
                    Return
                End If
                created.ReferenceId = reference.Id
                created.Card = reference.Card
                created.Currency = reference.Currency
            Case "Payment"
                Dim card As PiCardRecord = Nothing
                If Not _cards.TryGetValue(If(request.SelectToken("paymentMethod.card.cardIdentifier")?.ToString(), ""), card) Then
                    PiError(context, 422, 1007, "Card identifier not found")
                    Return
                End If
                created.Card = card
                created.Currency = If(request.Value(Of String)("currency"), "")
                If created.Currency.Length = 0 Then
                    PiError(context, 422, 1003, "Invalid currency")
                    Return
                End If
            Case Else
                PiError(context, 422, 1008, "Unknown transactionType")
                Return
        End Select

        If created.TransactionType <> "Refund" AndAlso amount > AmountLimit Then
            created.StatusCode = "2000"
        Else
            created.AuthCode = AuthCode(created.Id)
            If created.TransactionType = "Authorise" Then reference.Authorised = True
            If created.TransactionType = "Refund" Then reference.Refunded += amount
        End If
        _transactions(created.Id) = created
        Reply(context, 201, Describe(created), "application/json")
    End Sub

    Private Shared Function AuthCode(id As String) As String
        Return (Math.Abs(CLng(id.GetHashCode())) Mod 1000000).ToString("000000")
    End Function

    Private Shared Function Describe(record As PiTransactionRecord) As String
        Dim ok As Boolean = record.StatusCode = "0000"
        Return New JObject From {
            {"statusCode", record.StatusCode},
            {"statusDetail", If(ok, "The " & record.TransactionType & " was successful", "Declined by the bank")},
            {"transactionId", record.Id},
            {"transactionType", record.TransactionType},
            {"retrievalReference", Math.Abs(CLng(record.Id.GetHashCode()))},
            {"bankResponseCode", If(ok, "00", "05")},
            {"bankAuthorisationCode", record.AuthCode},
            {"paymentMethod", New JObject From {{"card", New JObject From {
                {"cardType", record.Card.CardType}, {"lastFourDigits", record.Card.LastFourDigits},
                {"expiryDate", record.Card.ExpiryDate}, {"cardIdentifier", record.Card.Identifier}, {"reusable", True}}}}},
            {"amount", New JObject From {{"totalAmount", record.Amount}, {"saleAmount", record.Amount}, {"surchargeAmount", 0}}},
            {"currency", record.Currency},
            {"status", If(ok, "Ok", "NotAuthed")}}.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    Private Function Reporting(body As String) As String
        Dim xml As String = If(body.StartsWith("XML="), body.Substring(4), body)
        Dim document As New XmlDocument
        Try
            document.LoadXml(xml)
        Catch
            Return ReportingReply(1, "The request is not XML", Nothing)
        End Try
        Dim field = Function(name As String) If(document.SelectSingleNode("/vspaccess/" & name)?.InnerText, "")
        If MspCredentials.Length > 0 Then
            Dim userAndPassword() As String = MspCredentials.Split({":"c}, 2)
            Dim start As Integer = xml.IndexOf("<vspaccess>") + "<vspaccess>".Length
            Dim signed As String = xml.Substring(start, Math.Max(0, xml.IndexOf("<signature>") - start)) & "<password>" & userAndPassword(1) & "</password>"
            Dim expected As String = BitConverter.ToString(SHA1.Create().ComputeHash(Encoding.UTF8.GetBytes(signed))).Replace("-", "")
            If field("user") <> userAndPassword(0) OrElse Not String.Equals(field("signature"), expected, StringComparison.OrdinalIgnoreCase) Then
                Return ReportingReply(2, "Authentication failed", Nothing)
            End If
        End If
        If Vendor.Length > 0 AndAlso field("vendor") <> Vendor Then Return ReportingReply(2, "Authentication failed", Nothing)
        If field("command") <> "getRelatedTransactions" Then Return ReportingReply(3, "Unknown command", Nothing)
        Dim record As PiTransactionRecord = Nothing
        If Not _transactions.TryGetValue(field("vpstxid"), record) Then Return ReportingReply(4, "Transaction not found", Nothing)

        Dim since As DateTime = DateTime.MinValue
        DateTime.TryParseExact(field("startdate"), "dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, since)
        Dim first As String = ChainStart(record)
        Return ReportingReply(0, "", (From t In _transactions.Values Where ChainStart(t) = first AndAlso t.Created >= since Order By t.Created).ToList())
    End Function

    Private Function ChainStart(record As PiTransactionRecord) As String
        While record.ReferenceId.Length > 0 AndAlso _transactions.ContainsKey(record.ReferenceId)
            record = _transactions(record.ReferenceId)
        End While
        Return record.Id
    End Function

    Private Shared Function ReportingReply(errorCode As Integer, description As String, rows As List(Of PiTransactionRecord)) As String
        Dim reply As New StringBuilder("<?xml version=""1.0"" encoding=""utf-8""?><vspaccess>")
        reply.Append("<errorcode>").Append(errorCode).Append("</errorcode><description>").Append(System.Security.SecurityElement.Escape(description)).Append("</description>")
        reply.Append("<totalrows>").Append(If(rows Is Nothing, 0, rows.Count)).Append("</totalrows><transactions>")
        For Each row As PiTransactionRecord In If(rows, New List(Of PiTransactionRecord))
            reply.Append("<transaction><transactiontype>").Append(row.TransactionType.ToUpperInvariant()).Append("</transactiontype>")
            reply.Append("<result>").Append(If(row.StatusCode = "0000", "SUCCESS", "FAILURE")).Append("</result>")
            reply.Append("<amount>").Append((row.Amount / 100D).ToString("0.00", CultureInfo.InvariantCulture)).Append("</amount>")
            reply.Append("<vpstxid>").Append(row.Id).Append("</vpstxid></transaction>")
        Next
        Return reply.Append("</transactions></vspaccess>").ToString()
    End Function

    Private Function DirectRefund(body As String) As String
        Dim fields As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each pair As String In body.Trim().Split("&"c)
            Dim equals As Integer = pair.IndexOf("="c)
            If equals > 0 Then fields(Uri.UnescapeDataString(pair.Substring(0, equals).Replace("+", " "))) = Uri.UnescapeDataString(pair.Substring(equals + 1).Replace("+", " "))
        Next
        Dim value = Function(name As String) If(fields.ContainsKey(name), fields(name), "")
        Dim card As PiCardRecord = Nothing
        Dim amount As Decimal = 0
        Decimal.TryParse(value("Amount"), NumberStyles.Number, CultureInfo.InvariantCulture, amount)
        If value("TxType").ToUpperInvariant() <> "REFUND" Then Return "Status=INVALID" & vbCrLf & "StatusDetail=Unknown TxType"
        If Vendor.Length > 0 AndAlso value("Vendor") <> Vendor Then Return "Status=INVALID" & vbCrLf & "StatusDetail=Unknown Vendor"
        If Not _cards.TryGetValue(value("Token"), card) Then Return "Status=INVALID" & vbCrLf & "StatusDetail=Unknown Token"
        If amount <= 0 Then Return "Status=INVALID" & vbCrLf & "StatusDetail=Invalid Amount"
        If amount * 100 > AmountLimit Then Return "Status=NOTAUTHED" & vbCrLf & "StatusDetail=Declined by the bank"
        Dim refund As New PiTransactionRecord With {.TransactionType = "Refund", .Amount = CLng(amount * 100), .Currency = value("Currency"), .Card = card}
        refund.AuthCode = AuthCode(refund.Id)
        _transactions(refund.Id) = refund
        Return String.Join(vbCrLf, {"Status=OK", "StatusDetail=The Refund was successful", "TransactionId=" & refund.Id, "AuthCode=" & refund.AuthCode})
    End Function
End Class

Public Module EcommPiGatewayProgram
    Public Sub Main(args() As String)
        Dim settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim deferred As New List(Of String)
        For i As Integer = 0 To args.Length - 2 Step 2
            If args(i).ToLowerInvariant() = "-deferred" Then deferred.Add(args(i + 1)) Else settings(args(i)) = args(i + 1)
        Next
        Dim value As String = Nothing
        Dim gateway As New EcommPiGateway(If(settings.TryGetValue("-port", value), CInt(value), 8702))
        If settings.TryGetValue("-key", value) Then gateway.IntegrationCredentials = value
        If settings.TryGetValue("-msp", value) Then gateway.MspCredentials = value
        If settings.TryGetValue("-vendor", value) Then gateway.Vendor = value
        If settings.TryGetValue("-limit", value) Then gateway.AmountLimit = CLng(value)
        For Each entry As String In deferred
            Dim parts() As String = entry.Split(":"c)
            Console.WriteLine("Deferred " & entry & " -> transaction id " & gateway.AddDeferred(CLng(parts(0)), parts(1), parts(2), parts(3)))
        Next
        gateway.Start()
        Console.WriteLine("EcommPiGateway listening on " & gateway.Url)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
