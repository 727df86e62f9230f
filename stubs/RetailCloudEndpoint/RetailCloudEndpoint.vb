' STAND-IN: a small working replacement for the retail cloud PayRouter REST endpoint, which can't be
' had here. Part 012 (CloudPayRouterProcessor) is its client: it posts one JSON document per request
' to the URL in CloudPayRouterConfiguration.json (CloudEndPoint) with Basic authentication. This
' server listens on http://127.0.0.1:<port>/, tells the request by its top-level key and answers
' 200 with the matching root:
'   PaymentRequest -> PaymentResponse, CancelPaymentRequest -> CancelPaymentResponse,
'   CompletePaymentRequest -> CompletePaymentResponse, PaymentInquiryRequest -> PaymentInquiryResponse.
' Payments are kept in memory (by RRN and by the header's ClientTransactionReference) for the life of
' the process.
'
' Response codes, computed from the request:
'   payment   E when the amount is not above 0, the currency is empty or the type is not one of
'             the cloud's codes; D when the amount is above -limit (minor units, default 100000);
'             R when the amount ends in 01; C (cancelled on the terminal) when it ends in 02;
'             else A, with a 6-digit auth code made from the reference and the amount and a
'             12-digit RRN.
'   cancel    E when no payment has the TransactionRRN; D when it was not approved, was already
'             cancelled or OriginalTransactionAmount differs; else A, and the payment is cancelled.
'   complete  E when no payment has the TransactionRRN (or OriginalClientReference); ConfirmType A
'             gives A when the payment was approved, else D; D gives D; C cancels it and gives C;
'             any other ConfirmType gives E.
'   inquiry   E when no payment has the TransactionRRN (or OriginalClientReference); else the
'             payment's current code (A, D, R or C) and its details, receipts marked DUPLICATE when
'             DuplicateReceipt is true.
' Every reply carries receipts built from the payment. A request without Basic credentials, or
' with others than -user/-password when these are given, gets 401; a body that is not JSON or has
' none of the four keys gets 400. With -busy N, a request whose Header.Attempt is below N+1 gets
' 502, 503 and 504 in turn (attempt 1, 2, 3, ...), so the client's retries can be seen.
'
' Start:  mono RetailCloudEndpoint.exe -port 8701 [-user guardian -password secret] [-limit 100000] [-busy 0]
' It runs until the process is stopped (Ctrl+C).

Imports System.Net
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

Public Class RetailCloudEndpoint
    Implements IDisposable

    Private ReadOnly _listener As New HttpListener
    Private ReadOnly _payments As New Dictionary(Of String, JObject)
    Private ReadOnly _lock As New Object
    Private _thread As Thread
    Private _rrn As Long = 0

    Public ReadOnly Property Port As Integer
    Public ReadOnly Property Url As String
    Public Property UserName As String = ""
    Public Property Password As String = ""
    Public Property AmountLimit As Long = 100000
    ''' <summary>Attempts 1 to Busy of a request get 502, 503, 504 in turn.</summary>
    Public Property Busy As Integer = 0
    ''' <summary>The Header.Attempt of every request received, in order.</summary>
    Public ReadOnly Property Attempts As New List(Of Integer)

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

    Private Sub Listen()
        While _listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = _listener.GetContext()
            Catch
                Return
            End Try
            Try
                Serve(context)
            Catch ex As Exception
                Reply(context, 500, ex.Message)
            End Try
        End While
    End Sub

    Private Sub Serve(context As HttpListenerContext)
        If Not Authorised(context.Request.Headers("Authorization")) Then
            context.Response.AddHeader("WWW-Authenticate", "Basic")
            Reply(context, 401, "")
            Return
        End If
        Dim body As String
        Using reader As New IO.StreamReader(context.Request.InputStream, Encoding.UTF8)
            body = reader.ReadToEnd()
        End Using
        Dim request As JObject
        Try
            request = JObject.Parse(body)
        Catch
            Reply(context, 400, "not JSON")
            Return
        End Try
        Dim key As String = (From p In request.Properties() Select p.Name).FirstOrDefault()
        Dim message As JObject = TryCast(request(If(key, "")), JObject)
        If message Is Nothing Then
            Reply(context, 400, "no request")
            Return
        End If
        Dim header As JObject = If(TryCast(message("Header"), JObject), New JObject)
        Dim attempt As Integer = If(header.Value(Of Integer?)("Attempt"), 1)
        Dim busyStatus As Integer
        SyncLock _lock
            Attempts.Add(attempt)
            busyStatus = If(attempt <= Busy, {502, 503, 504}((attempt - 1) Mod 3), 0)
        End SyncLock
        If busyStatus <> 0 Then
            Reply(context, busyStatus, "busy")
            Return
        End If
        Dim detail As JObject = If(TryCast(message("Detail"), JObject), New JObject)
        Dim answer As JObject
        SyncLock _lock
            Select Case key
                Case "PaymentRequest" : answer = New JObject(New JProperty("PaymentResponse", Payment(header, detail)))
                Case "CancelPaymentRequest" : answer = New JObject(New JProperty("CancelPaymentResponse", Cancel(header, detail)))
                Case "CompletePaymentRequest" : answer = New JObject(New JProperty("CompletePaymentResponse", Complete(header, detail)))
                Case "PaymentInquiryRequest" : answer = New JObject(New JProperty("PaymentInquiryResponse", Inquiry(header, detail)))
                Case Else
                    Reply(context, 400, "unknown request " & key)
                    Return
            End Select
        End SyncLock
        Reply(context, 200, answer.ToString(Newtonsoft.Json.Formatting.None), "application/json")
    End Sub

    Private Function Authorised(authorization As String) As Boolean
        If authorization Is Nothing OrElse Not authorization.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase) Then Return False
        Dim credentials As String
        Try
            credentials = Encoding.UTF8.GetString(Convert.FromBase64String(authorization.Substring(6).Trim()))
        Catch
            Return False
        End Try
        Dim colon As Integer = credentials.IndexOf(":"c)
        If colon < 0 Then Return False
        Return UserName.Length = 0 OrElse (credentials.Substring(0, colon) = UserName AndAlso credentials.Substring(colon + 1) = Password)
    End Function

    Private Shared Sub Reply(context As HttpListenerContext, status As Integer, text As String, Optional contentType As String = "text/plain")
        Dim bytes() As Byte = Encoding.UTF8.GetBytes(text)
        context.Response.StatusCode = status
        context.Response.ContentType = contentType
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    Private Function Payment(header As JObject, detail As JObject) As JObject
        Dim amount As Long = If(detail.Value(Of Long?)("TransactionAmount"), 0)
        Dim currency As String = If(detail.Value(Of String)("TransactionCurrency"), "")
        Dim type As String = If(detail.Value(Of String)("TransactionType"), "")
        Dim reference As String = If(header.Value(Of String)("ClientTransactionReference"), "")
        Dim code As String
        If amount <= 0 OrElse currency.Length = 0 OrElse type.Length <> 1 OrElse Not "ABCDEFGNOQV".Contains(type) Then
            code = "E"
        ElseIf amount > AmountLimit Then
            code = "D"
        ElseIf amount Mod 100 = 1 Then
            code = "R"
        ElseIf amount Mod 100 = 2 Then
            code = "C"
        Else
            code = "A"
        End If
        _rrn += 1
        Dim stored As New JObject From {
            {"ResponseCode", code},
            {"ResponseMessage", ResponseText(code)},
            {"AuthCode", If(code = "A", ((Math.Abs(CLng(reference.GetHashCode())) + amount) Mod 1000000).ToString("000000"), "")},
            {"TransactionRRN", (DateTime.Now.ToString("yyMMdd") & _rrn.ToString("000000"))},
            {"TerminalId", "9" & (Math.Abs(CLng(If(header.Value(Of String)("PosID"), "").GetHashCode())) Mod 10000000).ToString("0000000")},
            {"MerchantNumber", If(header.Value(Of String)("MerchantId"), "")},
            {"TransactionAmount", amount},
            {"TransactionCurrency", currency},
            {"TransactionType", type},
            {"TransactionMode", "P"},
            {"DataEntryMode", "D"},
            {"CustomerVerification", "P"},
            {"ReferenceData", If(detail.Value(Of String)("ReferenceData"), "")},
            {"CashbackAmount", 0}, {"GratuityAmount", 0}, {"CharityDonationAmount", 0},
            {"Cv2Response", ""}, {"AvsResponse", ""}, {"Cv2AvsMessage", ""}, {"DccStatus", ""}}
        Dim record As New JObject From {{"Header", header}, {"Detail", stored}}
        _payments("rrn:" & stored.Value(Of String)("TransactionRRN")) = record
        If reference.Length > 0 Then _payments("ref:" & reference) = record
        Return Answer(header, stored, False)
    End Function

    Private Function Cancel(header As JObject, detail As JObject) As JObject
        Dim record As JObject = Find(detail)
        Dim code As String
        If record Is Nothing Then
            code = "E"
        ElseIf record("Detail").Value(Of String)("ResponseCode") <> "A" OrElse
               record("Detail").Value(Of Long)("TransactionAmount") <> If(detail.Value(Of Long?)("OriginalTransactionAmount"), -1) Then
            code = "D"
        Else
            code = "A"
            record("Detail")("ResponseCode") = "C"
            record("Detail")("ResponseMessage") = ResponseText("C")
        End If
        Return Answer(header, New JObject From {{"ResponseCode", code}, {"ResponseMessage", ResponseText(code)}}, False, record)
    End Function

    Private Function Complete(header As JObject, detail As JObject) As JObject
        Dim record As JObject = Find(detail)
        Dim code As String
        If record Is Nothing Then
            code = "E"
        Else
            Select Case detail.Value(Of String)("ConfirmType")
                Case "A" : code = If(record("Detail").Value(Of String)("ResponseCode") = "A", "A", "D")
                Case "D" : code = "D"
                Case "C"
                    code = "C"
                    record("Detail")("ResponseCode") = "C"
                    record("Detail")("ResponseMessage") = ResponseText("C")
                Case Else : code = "E"
            End Select
        End If
        Return Answer(header, New JObject From {{"ResponseCode", code}, {"ResponseMessage", ResponseText(code)}}, False, record)
    End Function

    Private Function Inquiry(header As JObject, detail As JObject) As JObject
        Dim record As JObject = Find(detail)
        If record Is Nothing Then
            Return Answer(header, New JObject From {{"ResponseCode", "E"}, {"ResponseMessage", ResponseText("E")}}, False)
        End If
        ' The inquiry answers with the original payment's header, as the client keeps its date
        ' and reference.
        Return Answer(CType(record("Header"), JObject), CType(record("Detail").DeepClone(), JObject),
                      If(detail.Value(Of Boolean?)("DuplicateReceipt"), False), record)
    End Function

    ''' <summary>The payment named by TransactionRRN, else by OriginalClientReference.</summary>
    Private Function Find(detail As JObject) As JObject
        Dim rrn As String = If(detail.Value(Of String)("TransactionRRN"), "")
        Dim reference As String = If(detail.Value(Of String)("OriginalClientReference"), "")
        Dim record As JObject = Nothing
        If rrn.Length > 0 AndAlso _payments.TryGetValue("rrn:" & rrn, record) Then Return record
        If reference.Length > 0 AndAlso _payments.TryGetValue("ref:" & reference, record) Then Return record
        Return Nothing
    End Function

    Private Shared Function Answer(header As JObject, detail As JObject, duplicate As Boolean, Optional record As JObject = Nothing) As JObject
        Dim payment As JObject = If(record Is Nothing, New JObject From {{"Detail", detail}}, record)
        Return New JObject From {
            {"Header", header},
            {"Detail", detail},
            {"DccAcceptance", New JObject From {{"DccAmount", 0}, {"DccGratuityAmount", 0}, {"DccCurrencyCode", ""}, {"DccCurrencyExponent", ""}, {"DccExchangeRate", ""}}},
            {"ReceiptData", New JObject From {{"CustomerReceipt", Receipt(payment, detail, "CUSTOMER COPY", duplicate)},
                                              {"MerchantReceipt", Receipt(payment, detail, "MERCHANT COPY", duplicate)}}}}
    End Function

    Private Shared Function Receipt(payment As JObject, result As JObject, copy As String, duplicate As Boolean) As String
        Dim original As JObject = CType(payment("Detail"), JObject)
        Dim lines As New List(Of String)
        If duplicate Then lines.Add("*** DUPLICATE ***")
        lines.Add(copy)
        lines.Add("MID: " & original.Value(Of String)("MerchantNumber") & "  TID: " & original.Value(Of String)("TerminalId"))
        lines.Add("TYPE: " & original.Value(Of String)("TransactionType") & "  RRN: " & original.Value(Of String)("TransactionRRN"))
        lines.Add("AMOUNT: " & (original.Value(Of Long)("TransactionAmount") / 100.0).ToString("0.00", Globalization.CultureInfo.InvariantCulture) & " " & original.Value(Of String)("TransactionCurrency"))
        If original.Value(Of String)("AuthCode") <> "" Then lines.Add("AUTH CODE: " & original.Value(Of String)("AuthCode"))
        lines.Add(result.Value(Of String)("ResponseMessage"))
        Return String.Join(vbCrLf, lines)
    End Function

    Private Shared Function ResponseText(code As String) As String
        Select Case code
            Case "A" : Return "AUTHORISED"
            Case "D" : Return "DECLINED"
            Case "R" : Return "REFERRAL"
            Case "C" : Return "CANCELLED"
            Case Else : Return "ERROR"
        End Select
    End Function
End Class

Public Module RetailCloudEndpointProgram
    Public Sub Main(args() As String)
        Dim settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To args.Length - 2 Step 2
            settings(args(i)) = args(i + 1)
        Next
        Dim value As String = Nothing
        Dim endpoint As New RetailCloudEndpoint(If(settings.TryGetValue("-port", value), CInt(value), 8701))
        If settings.TryGetValue("-user", value) Then endpoint.UserName = value
        If settings.TryGetValue("-password", value) Then endpoint.Password = value
        If settings.TryGetValue("-limit", value) Then endpoint.AmountLimit = CLng(value)
        If settings.TryGetValue("-busy", value) Then endpoint.Busy = CInt(value)
        endpoint.Start()
        Console.WriteLine("RetailCloudEndpoint listening on " & endpoint.Url)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
