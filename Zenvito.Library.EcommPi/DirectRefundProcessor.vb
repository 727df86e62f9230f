Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData
Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' Refunds a card-not-present transaction straight through the gateway's direct interface
''' (EcommDirectGatewayUrl). The Guardian server uses it when the reporting service did not find the
''' original transaction; transactionInfo.Token then holds the card identifier that the Pi lookup
''' returned. The request is a form post of TxType, Vendor, VendorTxCode, Amount (major units),
''' Currency, Token and AccountType; the reply holds one Name=Value pair a line, of which Status (OK,
''' NOTAUTHED or an error), StatusDetail, TransactionId and AuthCode are read. Both methods return
''' PROCESS_OK or DO_NOT_PROCESS.
''' </summary>
Public Class DirectRefundProcessor

    ''' <summary>
    ''' Given to every log call in this class, so failures from both methods are recorded in one
    ''' place.
    ''' </summary>
    Private _errorInfo As New ErrorInfo
    Private _transactionInfo As TransactionInfo
    Private _url As String = ""
    Private _vendorName As String = ""
    Private _accountType As String = ""

    ''' <summary>
    ''' Must return PROCESS_OK before ProcessTransaction does anything. On rejection the fields keep
    ''' their earlier values.
    ''' </summary>
    Public Function Initialise(ByRef transactionInfo As TransactionInfo, ByVal url As String, ByVal vendorName As String, ByVal accountType As String) As Integer
        If transactionInfo Is Nothing Or url Is Nothing Or vendorName Is Nothing Or accountType Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Null value(s) passed", 0, _errorInfo)
            Return DO_NOT_PROCESS
        End If
        ' accountType may be empty, since only Nothing is refused above. Token is required because
        ' it is the only card reference sent.
        If url.Length = 0 Or vendorName.Length = 0 Or String.IsNullOrEmpty(transactionInfo.Token) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Zero length value(s) passed", 0, _errorInfo)
            Return DO_NOT_PROCESS
        End If

        ' The reference is kept, so ProcessTransaction writes the outcome into the caller's
        ' object.
        _transactionInfo = transactionInfo
        _url = url
        _vendorName = vendorName
        _accountType = accountType
        Return PROCESS_OK
    End Function

    ''' <summary>
    ''' A declined refund still returns PROCESS_OK, with CurrentTransactionState Declined.
    ''' </summary>
    Public Function ProcessTransaction() As Integer
        ' Only the OK and NOTAUTHED replies change this. Every error path returns DO_NOT_PROCESS.
        Dim Answer As Integer = DO_NOT_PROCESS

        If _transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "DirectRefundProcessor not initialised", 0, _errorInfo)
            Return Answer
        End If

        Try
            ' Minor units become major units with two decimals. For example, "1250" gives 1250 /
            ' 100D = 12.5, formatted as "12.50". Invariant culture keeps the "." separator
            ' whatever the server's locale.
            Dim amount As String = (TextUtils.ConvertToLong(_transactionInfo.TransactionAmount) / 100D).ToString("0.00", Globalization.CultureInfo.InvariantCulture)
            ' Free-text values are percent-escaped, and a null CurrencyCode is sent as empty.
            ' Amount needs no escaping because it holds only digits and a point.
            Dim fields As String = String.Join("&", {"TxType=REFUND",
                                                     "Vendor=" & Uri.EscapeDataString(_vendorName),
                                                     "VendorTxCode=" & Uri.EscapeDataString(PiUtils.GenerateVendorTransactionCode),
                                                     "Amount=" & amount,
                                                     "Currency=" & Uri.EscapeDataString(If(_transactionInfo.CurrencyCode, "")),
                                                     "Token=" & Uri.EscapeDataString(_transactionInfo.Token),
                                                     "AccountType=" & Uri.EscapeDataString(_accountType)})
            ' ContentLength must be the encoded byte count, not the string length, so it is taken
            ' from this array.
            Dim body As Byte() = Encoding.UTF8.GetBytes(fields)
            Dim request As HttpWebRequest = CType(WebRequest.Create(_url), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            request.ContentLength = body.Length
            ' Milliseconds, so 30 seconds; when it expires a WebException is thrown.
            request.Timeout = 30000
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, TextUtils.Concatenate("HTTP POST: ", _url))
            ' The body is written and the stream closed before GetResponse, which then sends the
            ' completed request.
            Using requestStream As Stream = request.GetRequestStream()
                requestStream.Write(body, 0, body.Length)
            End Using

            ' Case-insensitive keys, so "status" and "Status" are read the same way.
            Dim reply As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
                ' Accepts CRLF or bare LF line ends and drops blank lines.
                For Each line As String In reader.ReadToEnd().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    ' Splits at the first "=", so a value containing "=" stays whole. Lines
                    ' without "=" are skipped, and a repeated name keeps its last value.
                    If line.Contains("=") Then reply(line.Substring(0, line.IndexOf("="c)).Trim()) = line.Substring(line.IndexOf("="c) + 1).Trim()
                Next
            End Using

            ' A reply with no Status line gives "", which falls into Case Else.
            Dim status As String = If(reply.ContainsKey("Status"), reply("Status"), "")
            Dim statusDetail As String = If(reply.ContainsKey("StatusDetail"), reply("StatusDetail"), "")
            ' ToUpperInvariant lets "ok" or "NotAuthed" match, whatever the server culture.
            Select Case status.ToUpperInvariant()
                Case "OK"
                    _transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Authorised
                    _transactionInfo.AuthorisationCode = If(reply.ContainsKey("AuthCode"), reply("AuthCode"), "")
                    _transactionInfo.AuthorisationMessage = TextUtils.Concatenate("AUTH CODE :", _transactionInfo.AuthorisationCode)
                    Answer = PROCESS_OK
                Case "NOTAUTHED"
                    _transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Declined
                    _transactionInfo.AuthorisationMessage = "NOT AUTHORISED"
                    Answer = PROCESS_OK
                Case Else
                    ' Any other status leaves the transaction state untouched and only logs it
                    ' together with StatusDetail.
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, TextUtils.Concatenate("Error response received to direct refund request. Status=", status, ". StatusDetail=", statusDetail), 0, _errorInfo)
            End Select

        Catch we As WebException
            ' Also raised when the server answers with an HTTP error status or the timeout
            ' expires; the transaction state is unchanged.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, TextUtils.Concatenate("Request Failed. Http Error=", we.Message), 0, _errorInfo)
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo)
        End Try

        Return Answer
    End Function

End Class
