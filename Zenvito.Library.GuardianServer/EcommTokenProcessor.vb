' Runs one card transaction through an ecommerce gateway, then looks that transaction up on a
' second (MSP) service, writing each result into a shared TransactionInfo. ProcessTransaction
' builds a URL-encoded form whose fields depend on the transaction type, posts it, and parses the
' name=value reply. It then sets the reference, authorisation code and state.
' GetTransactionfromMsp posts a signed XML query keyed on the vendor transaction code that the
' first call generated. It deserialises the XML reply and, once that reply shows a non-zero
' amount, fills in card and receipt details. Both public calls return 0 for success and 1 for
' failure, and the lookup only carries a code if ProcessTransaction ran first on the same
' instance.
Imports Zenvito.Library.Common
Imports Zenvito.Library.Encryption
Imports Zenvito.Library.Communications
Imports Zenvito.Library.TransactionData
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization

''' <summary>
''' Each instance serves one transaction; the constructor's fields are read by every request
''' builder, and _vendorTxCode is the only field reassigned after construction.
''' </summary>
Public Class EcommTokenProcessor

#Region "Private Data Members"

    ''' <summary>
    ''' Passed to most error log calls and handed out, as a copy, through ErrorInformation.
    ''' </summary>
    Private _errorInfo As ErrorInfo
    Private _transactionInfo As TransactionInfo
    Private _ecommGatewayUrl As String = ""
    Private _ecommVendorId As String = ""
    Private _mspUrl As String = ""
    Private _mspUserId As String = ""
    Private _mspPassword As String = ""
    ''' <summary>
    ''' A value of 0 is replaced by MspDefaultRetryAttempts in the constructor; the lookup loop
    ''' makes this many attempts plus one.
    ''' </summary>
    Private _mspRetryattempts As Integer
    ''' <summary>
    ''' Generated by ConstructPostData for authorisations and refunds, then reused by
    ''' ConstructMSPPostData to identify the same transaction on the MSP service.
    ''' </summary>
    Private _vendorTxCode As String = ""
    ''' <summary>
    ''' When True, the gateway request uses protocol 4.0, gains four extra fields and sends a
    ''' different Apply3DSecure value.
    ''' </summary>
    Private _cofTransaction As Boolean = False
    ''' <summary>
    ''' Kept as "E" when the constructor receives an empty account type.
    ''' </summary>
    Private _ecommAccountType As String = "E"
    ''' <summary>
    ''' Records every request body sent and every reply body read, for both gateways.
    ''' </summary>
    Private _log As New CommunicationsLog(True, True, True)

    ''' <summary>
    ''' Relative paths that GetRequestUrl appends to the gateway base URL, chosen by transaction
    ''' type.
    ''' </summary>
    Private Const AuthorisationUrl As String = "vspdirect-register.vsp"
    Private Const RefundUrl As String = "directrefund.vsp"
    Private Const TokenUrl As String = "directtoken.vsp"
    ''' <summary>
    ''' Only MALFORMED, INVALID and ERROR make ProcessTransaction return 1; OK marks the transaction
    ''' Authorised, and any other status marks it Error while still returning 0.
    ''' </summary>
    Private Const StatusOk As String = "OK"
    Private Const StatusMalformed As String = "MALFORMED"
    Private Const StatusInvalid As String = "INVALID"
    Private Const StatusError As String = "ERROR"
    ''' <summary>
    ''' MSP ErrorCode value that counts as success; any other code sends the lookup loop on to its
    ''' next attempt.
    ''' </summary>
    Private Const MspSuccess As String = "0000"
    Private Const MspCommand As String = "getTransactionDetail"
    ''' <summary>
    ''' Used when the constructor is given 0 retry attempts.
    ''' </summary>
    Private Const MspDefaultRetryAttempts As Integer = 10

    ' Response dictionary Keys
    Private Const ResponseKeyStatus As String = "Status"
    ''' <summary>
    ''' Keys read from the parsed gateway reply; a key that is absent leaves the matching
    ''' EcommTransactionResponse field unset.
    ''' </summary>
    Private Const ResponseKeyStatusDetail As String = "StatusDetail"
    Private Const ResponseKeyTxAuthNo As String = "TxAuthNo"
    Private Const ResponseKeyBankAuthCode As String = "BankAuthCode"

    ' Request dictionary Keys
    Private Const RequestKeyProtocol As String = "VPSProtocol"
    Private Const RequestKeyVendor As String = "Vendor"
    Private Const RequestKeyCurrencyCode As String = "Currency"
    Private Const RequestKeyTxCode As String = "VendorTxCode"
    Private Const RequestKeyAmount As String = "Amount"
    Private Const RequestKeyDescription As String = "Description"
    Private Const RequestKeyAccountType As String = "AccountType"
    Private Const RequestKeyStoreToken As String = "StoreToken"
    Private Const RequestKeyToken As String = "Token"
    Private Const RequestKeyTxType As String = "TxType"
    Private Const RequestKeyBillingSurname As String = "BillingSurname"
    Private Const RequestKeyBillingFirstNames As String = "BillingFirstnames"
    Private Const RequestKeyBillingAddress1 As String = "BillingAddress1"
    Private Const RequestKeyBillingCity As String = "BillingCity"
    Private Const RequestKeyBillingPostCode As String = "BillingPostCode"
    Private Const RequestKeyBillingCountry As String = "BillingCountry"
    Private Const RequestKeyDeliverySurname As String = "DeliverySurname"
    Private Const RequestKeyDeliveryFirstnames As String = "DeliveryFirstnames"
    Private Const RequestKeyDeliveryAddress1 As String = "DeliveryAddress1"
    Private Const RequestKeyDeliveryCity As String = "DeliveryCity"
    Private Const RequestKeyDeliveryPostCode As String = "DeliveryPostCode"
    Private Const RequestKeyDeliveryCountry As String = "DeliveryCountry"
    Private Const RequestKeyApply3DSecure As String = "Apply3DSecure"
    Private Const RequestKeyApplyAVSCV2 As String = "ApplyAVSCV2"
    Private Const RequestKeyCardHolder As String = "CardHolder"
    Private Const RequestKeyCardNumber As String = "CardNumber"
    Private Const RequestKeyCV2 As String = "CV2"
    Private Const RequestKeyExpiryDate As String = "ExpiryDate"
    Private Const RequestKeyCardType As String = "CardType"
    Private Const RequestKeyCOFUsage As String = "COFUsage"
    Private Const RequestKeyInitiatedType As String = "InitiatedType"
    Private Const RequestKeyMITType As String = "MITType"
    Private Const RequestKeySchemeTraceId As String = "SchemeTraceID"

    ''' <summary>
    ''' TxType values sent: PAYMENT for authorisations, DIRECTREFUND for refunds, TOKEN for every
    ''' other transaction type.
    ''' </summary>
    Private Const TransactionTypePayment As String = "PAYMENT"
    Private Const TransactionTypeRefund As String = "DIRECTREFUND"
    Private Const TransactionTypeToken As String = "TOKEN"

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Stores the transaction and gateway settings. On any missing required value it logs and
    ''' leaves every field at its default.
    ''' </summary>
    Public Sub New(ByVal transactionInfo As TransactionInfo, ByVal ecommGatewayUrl As String, ByVal ecommVendorId As String, ByVal mspUrl As String, ByVal mspUserId As String, ByVal mspPassword As String, ByVal mspRetryAttempts As Integer, ByVal cofTransaction As Boolean, ByVal ecommAccountType As String)

        ' Or evaluates every operand, but each test here copes with Nothing; on failure
        ' _transactionInfo stays Nothing and the URLs stay empty, so both public methods stop at
        ' their first check and return 1.
        If (transactionInfo Is Nothing Or String.IsNullOrEmpty(ecommGatewayUrl) Or String.IsNullOrEmpty(ecommVendorId) Or String.IsNullOrEmpty(mspUrl) Or String.IsNullOrEmpty(mspUserId) Or String.IsNullOrEmpty(mspPassword) Or ecommAccountType Is Nothing) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null Values passed")
            Return
        Else
            _transactionInfo = transactionInfo
            _ecommGatewayUrl = ecommGatewayUrl
            _ecommVendorId = ecommVendorId
            _mspUrl = mspUrl
            _mspUserId = mspUserId
            _mspPassword = mspPassword
            _mspRetryattempts = mspRetryAttempts
            _cofTransaction = cofTransaction

            ' An empty string passes the null check above but keeps the default "E".
            If (ecommAccountType.Length > 0) Then _ecommAccountType = ecommAccountType

            ' For an Integer, Nothing compares as 0, so 0 becomes 10; a negative count is kept,
            ' and the lookup loop then never runs.
            If (_mspRetryattempts = Nothing) Then _mspRetryattempts = MspDefaultRetryAttempts
        End If

    End Sub

#End Region

#Region "Ecomm Transaction Process"

    ''' <summary>
    ''' Posts the transaction to the ecomm gateway and maps its reply onto _transactionInfo. Returns
    ''' 0 once a reply has been parsed and not rejected, and 1 otherwise.
    ''' </summary>
    Public Function ProcessTransaction() As Integer

        ' Assigning the function name sets the value that each bare early Return hands back, so
        ' every exit before the end reports 1.
        ProcessTransaction = 1

        Dim strResponse As String = ""

        ' Repeated here because a failed constructor leaves this field empty.
        If String.IsNullOrEmpty(_ecommGatewayUrl) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Ecomm Gateway Url is nothing", 0, _errorInfo)
            Return ProcessTransaction
        End If

        If String.IsNullOrEmpty(_ecommVendorId) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Ecomm Vendor Id is nothing", 0, _errorInfo)
            Return ProcessTransaction
        End If

        ' Created before the request so that ProcessResponse can fill it; if a reply lacks a key,
        ' that field stays unset.
        Dim ecommTransResponse As New EcommTransactionResponse()

        ' Send POST message to the Ecomm gateway
        If (SendPostRequest(strResponse) <> 0) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Post request to Ecomm gateway failed", 0, _errorInfo)
            Return ProcessTransaction

        ElseIf (ProcessResponse(strResponse, ecommTransResponse) <> 0) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed processing response from ecomm gateway", 0, _errorInfo)
            Return ProcessTransaction
        Else
            ' A reply with one of these three statuses is rejected before any TransactionInfo
            ' field is touched.
            If ecommTransResponse.StatusCode = StatusMalformed Or ecommTransResponse.StatusCode = StatusInvalid Or ecommTransResponse.StatusCode = StatusError Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate(" Process transaction Failed - Reponse Status Code - ", ecommTransResponse.StatusCode, " Status Detail - ", ecommTransResponse.StatusDetail), 0, _errorInfo)
                Return ProcessTransaction
            End If
        End If

        ' set the transaction reference
        _transactionInfo.TransactionReference = TextUtils.ConvertToInt(ecommTransResponse.TxAuthNo)

        ' set the authorisation code
        _transactionInfo.AuthorisationCode = ecommTransResponse.BankAuthCode

        ' set the transaction state based on the status response
        If ecommTransResponse.StatusCode = StatusOk Then
            _transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Authorised
        Else
            ' Any other status, including an empty one when the reply had no Status line, lands
            ' here and still returns 0, so callers must read CurrentTransactionState as well as
            ' the return code.
            _transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.[Error]
        End If

        ProcessTransaction = 0

    End Function

#End Region

#Region "Msp Transaction Process"

    ''' <summary>
    ''' Polls the MSP service for the transaction that ProcessTransaction registered, retrying until
    ''' a usable reply arrives or the attempts run out. Returns 0 only after card and receipt
    ''' details have been written.
    ''' </summary>
    Public Function GetTransactionfromMsp() As Integer
        GetTransactionfromMsp = 1

        Dim strResponse As String = ""
        ' Zero-based; it is logged as iAttempt + 1.
        Dim iAttempt As Integer = 0

        If String.IsNullOrEmpty(_mspUrl) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Msp Url is nothing", 0, _errorInfo)
            Return GetTransactionfromMsp

        ElseIf String.IsNullOrEmpty(_mspUserId) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Msp UserId is nothing", 0, _errorInfo)
            Return GetTransactionfromMsp

        ElseIf String.IsNullOrEmpty(_mspPassword) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Msp Password is nothing", 0, _errorInfo)
            Return GetTransactionfromMsp
        End If

        ' Runs _mspRetryattempts + 1 times, so the default of 10 gives 11 attempts, each with a
        ' one-second pause plus up to one second of request timeout.
        While iAttempt <= _mspRetryattempts
            ' Pauses before every attempt, the first included, so no query is sent sooner than one
            ' second after the call.
            System.Threading.Thread.Sleep(1000)

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, TextUtils.Concatenate("Post to MSP, Attempt - ", CStr(iAttempt + 1), "", "", "", "", "", "", "", "", "", "", "", "", ""))

            ' A fresh response object per attempt keeps a failed attempt's data out of the next
            ' one.
            Dim mspTransResponse As New MspTransactionResponse()

            ' Send POST message to the MSP gateway
            If (SendMSPPostRequest(strResponse) <> 0) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Post request to MSP gateway failed", 0, _errorInfo)

            ElseIf (ProcessMSPResponse(strResponse, mspTransResponse) <> 0) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed processing response from MSP gateway", 0, _errorInfo)
            Else
                ' A non-success code is logged and the loop moves on to the next attempt rather
                ' than returning.
                If mspTransResponse.ErrorCode <> MspSuccess Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate(" Get Transaction Details from MSP Failed - Reponse Status Code - ", mspTransResponse.ErrorCode, " Status Detail - ", mspTransResponse.ErrorMessage), 0, _errorInfo)
                Else

                    ' A reply whose amount is zero or unparseable counts as not ready and also
                    ' leads to another attempt.
                    If IsValidMSPResponse(mspTransResponse) Then
                        Dim cardHolderReceiptRules As New ReceiptRules
                        Dim merchantReceiptRules As New ReceiptRules

                        ' Set the card details of the transaction
                        _transactionInfo.DataEntry = TransactionInfo.DataEntryType.Ecommerce
                        _transactionInfo.AuthSource = TransactionInfo.AuthorisationSource.TorlalorMSP
                        _transactionInfo.MerchantNumber = mspTransResponse.MerchantNumber
                        ' Fixed terminal id for every transaction looked up this way.
                        _transactionInfo.TerminalId = "00000001"
                        ' Twelve asterisks plus the last four digits: "1234" gives
                        ' "************1234", and the obscured number is set to the same string.
                        _transactionInfo.CardNumber = TextUtils.Concatenate("************", mspTransResponse.Last4Digits)
                        _transactionInfo.ObscuredCardNumber = _transactionInfo.CardNumber
                        ' Unrecognised or empty payment system names give an empty scheme.
                        _transactionInfo.CardScheme(False) = ConvertToCardScheme(mspTransResponse.PaymentSystem)

                        ' Set the card holder copy receipt rules
                        cardHolderReceiptRules.ObscureDigits = True
                        cardHolderReceiptRules.ObscureDigitsLeft = True
                        cardHolderReceiptRules.ObscureDigitCount = 4
                        cardHolderReceiptRules.PrintCardNumber = True
                        cardHolderReceiptRules.PrintExpiryDate = True
                        cardHolderReceiptRules.PrintStartDate = True
                        cardHolderReceiptRules.PrintIssueNumber = True
                        cardHolderReceiptRules.PrintSignatureLine = True
                        cardHolderReceiptRules.PrintCvm = True

                        ' Set the merchant copy receipt rules
                        merchantReceiptRules.ObscureDigits = True
                        merchantReceiptRules.ObscureDigitsLeft = True
                        merchantReceiptRules.ObscureDigitCount = 4
                        merchantReceiptRules.PrintCardNumber = True
                        ' The merchant copy differs from the cardholder copy only in leaving out
                        ' the expiry date, start date and issue number.
                        merchantReceiptRules.PrintExpiryDate = False
                        merchantReceiptRules.PrintStartDate = False
                        merchantReceiptRules.PrintIssueNumber = False
                        merchantReceiptRules.PrintSignatureLine = True
                        merchantReceiptRules.PrintCvm = True

                        ' True takes the cardholder rules and False the merchant rules, matching
                        ' how the two sets were built above.
                        _transactionInfo.SetReceiptRules(True, cardHolderReceiptRules)
                        _transactionInfo.SetReceiptRules(False, merchantReceiptRules)

                        ' Stops the retries; every failure path instead falls through to the
                        ' increment below.
                        GetTransactionfromMsp = 0
                        Exit While
                    End If

                End If
            End If

            ' Reached after each failed attempt; once it passes _mspRetryattempts the loop ends
            ' and the result stays 1.
            iAttempt += 1
        End While
    End Function

#End Region

#Region "Ecomm Process Request-Response"

    ''' <summary>
    ''' Post data to the Ecomm Gateway
    ''' </summary>
    ''' <returns>0 on success</returns>
    Private Function SendPostRequest(ByRef response As String) As Integer
        ' Returns 1 unless the whole round trip completes without an exception; the reply body
        ' comes back through response.
        SendPostRequest = 1
        Dim strRequestUri As String = ""
        Dim strPostData As String = ""

        Try
            ' Construct the url and the post data
            GetRequestUrl(strRequestUri)
            ' Besides building the form, this generates _vendorTxCode for authorisations and
            ' refunds, which the later MSP lookup depends on.
            ConstructPostData(strPostData)

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, TextUtils.Concatenate("Ecomm Gateway Url=", strRequestUri, ",", " Vendor=", _ecommVendorId))

            ' Log the data to be sent
            _log.LogSentData("HTTPS", strPostData)

            ' Create a new web request
            Dim encoding As New ASCIIEncoding()
            ' ASCII is enough because ConstructPostData percent-escapes every key and value.
            Dim bytePostData As Byte() = encoding.GetBytes(strPostData)
            Dim request As HttpWebRequest = CType(WebRequest.Create(strRequestUri), HttpWebRequest)

            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            ' Must equal the number of bytes written to the request stream below.
            request.ContentLength = bytePostData.Length

            Dim stream As Stream = request.GetRequestStream()
            stream.Write(bytePostData, 0, bytePostData.Length)
            ' Closing the stream completes the request body before GetResponse is called.
            stream.Close()

            ' A non-success HTTP status makes GetResponse throw a WebException, which the Catch
            ' turns into a return of 1.
            Using reply As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse), reader As New StreamReader(reply.GetResponseStream())
                response = reader.ReadToEnd()
            End Using
            _log.LogReadData("HTTPS", response)

            SendPostRequest = 0
        Catch ex As Exception
            ' Any failure in building, sending or reading ends here, and the function keeps its
            ' value of 1.
            ApplicationLog.LogException(ex, 0, _errorInfo)
        End Try
    End Function

    ''' <summary>
    ''' Joins the gateway base URL and the endpoint path with exactly one slash: a base of "gw" or
    ''' "gw/" with an authorisation both give "gw/vspdirect-register.vsp". Substring needs a
    ''' non-empty base, which ProcessTransaction checks first.
    ''' </summary>
    Private Sub GetRequestUrl(ByRef requesturl As String)
        Dim vspUrl As New StringBuilder("")
        Dim forwardSlash As String = "/"

        If (_ecommGatewayUrl.Substring(_ecommGatewayUrl.Length - 1, 1) <> forwardSlash) Then
            vspUrl.Append(_ecommGatewayUrl)
            vspUrl.Append(forwardSlash)
        Else
            vspUrl.Append(_ecommGatewayUrl)
        End If

        ' Authorisation and Refund get their own paths; every other transaction type goes to the
        ' token endpoint.
        If (_transactionInfo.TransType = TransactionInfo.TransactionType.Authorisation) Then
            requesturl = TextUtils.Concatenate(vspUrl.ToString(), AuthorisationUrl)
        ElseIf (_transactionInfo.TransType = TransactionInfo.TransactionType.Refund) Then
            requesturl = TextUtils.Concatenate(vspUrl.ToString(), RefundUrl)
        Else
            requesturl = TextUtils.Concatenate(vspUrl.ToString(), TokenUrl)
        End If

    End Sub

    ''' <summary>
    ''' Construct the data to send to the ecomm gateway
    ''' </summary>
    Private Sub ConstructPostData(ByRef postData As String)

        ' Builds the form body as escaped key=value pairs. The set of keys depends on the
        ' transaction type and the COF flag.
        Dim dicRequest As New Dictionary(Of String, String)

        If _cofTransaction = False Then
            ' The protocol version follows the COF flag: 3.0 without it and 4.0 with it.
            dicRequest.Add(RequestKeyProtocol, "3.0")
        Else
            dicRequest.Add(RequestKeyProtocol, "4.0")
        End If

        dicRequest.Add(RequestKeyVendor, _ecommVendorId)
        dicRequest.Add(RequestKeyCurrencyCode, _transactionInfo.CurrencyCode)

        If (_transactionInfo.TransType = TransactionInfo.TransactionType.Authorisation) Or (_transactionInfo.TransType = TransactionInfo.TransactionType.Refund) Then
            ' Vendor id followed by 17 digits of local time down to milliseconds; two calls within
            ' the same millisecond would produce the same code.
            _vendorTxCode = TextUtils.Concatenate(_ecommVendorId, DateTime.Now.ToString("yyyyMMddHHmmssfff"))
            dicRequest.Add(RequestKeyTxCode, _vendorTxCode)
            ' The transaction amount is held in minor units: "1250" becomes 12.5 and is sent as
            ' "12.5", "1999" as "19.99". The invariant culture keeps the decimal point a dot.
            dicRequest.Add(RequestKeyAmount, (TextUtils.ConvertToDouble(_transactionInfo.TransactionAmount) / 100).ToString("R", CultureInfo.InvariantCulture))
            dicRequest.Add(RequestKeyDescription, "first Auth request")
            dicRequest.Add(RequestKeyAccountType, _ecommAccountType)
            ' Authorisations and refunds both ask for the token to be stored and send the token
            ' held on the transaction.
            dicRequest.Add(RequestKeyStoreToken, "1")
            dicRequest.Add(RequestKeyToken, _transactionInfo.Token)
            If _cofTransaction = True Then
                dicRequest.Add(RequestKeyCOFUsage, "SUBSEQUENT")
                dicRequest.Add(RequestKeyInitiatedType, "MIT")
                dicRequest.Add(RequestKeyMITType, "UNSCHEDULED")
                ' SchemeTraceID is sent with an empty value.
                dicRequest.Add(RequestKeySchemeTraceId, "")
            End If

            If (_transactionInfo.TransType = TransactionInfo.TransactionType.Authorisation) Then
                dicRequest.Add(RequestKeyTxType, TransactionTypePayment)

                ' Billing and delivery details are fixed placeholder values, not taken from the
                ' transaction.
                dicRequest.Add(RequestKeyBillingSurname, "Not Required")
                dicRequest.Add(RequestKeyBillingFirstNames, "Not Required")
                dicRequest.Add(RequestKeyBillingAddress1, "Not Required")
                dicRequest.Add(RequestKeyBillingCity, "Not Required")
                dicRequest.Add(RequestKeyBillingPostCode, "")
                dicRequest.Add(RequestKeyBillingCountry, "IE")

                dicRequest.Add(RequestKeyDeliverySurname, "Not Required")
                dicRequest.Add(RequestKeyDeliveryFirstnames, "Not Required")
                dicRequest.Add(RequestKeyDeliveryAddress1, "Not Required")
                dicRequest.Add(RequestKeyDeliveryCity, "Not Required")
                dicRequest.Add(RequestKeyDeliveryPostCode, "")
                dicRequest.Add(RequestKeyDeliveryCountry, "IE")

                If _cofTransaction = False Then
                    ' Apply3DSecure is sent as 2 without COF and as 0 with it.
                    dicRequest.Add(RequestKeyApply3DSecure, "2")
                Else
                    dicRequest.Add(RequestKeyApply3DSecure, "0")
                End If

                dicRequest.Add(RequestKeyApplyAVSCV2, "2")
            Else
                dicRequest.Add(RequestKeyTxType, TransactionTypeRefund)
            End If
        Else
            ' Any other transaction type builds a token request with fixed card fields and no
            ' amount or vendor code, so _vendorTxCode keeps whatever it held before.
            dicRequest.Add(RequestKeyTxType, TransactionTypeToken)
            dicRequest.Add(RequestKeyCardHolder, "Test card holder")
            dicRequest.Add(RequestKeyCardNumber, "4319473029052054")
            dicRequest.Add(RequestKeyCV2, "123")
            dicRequest.Add(RequestKeyExpiryDate, "0923")
            dicRequest.Add(RequestKeyCardType, "VISA")
        End If

        ' Each pair is escaped and followed by "&", leaving a trailing "&": the description
        ' becomes "Description=first%20Auth%20request&". A value of Nothing makes EscapeDataString
        ' throw, and SendPostRequest catches that as failure.
        For Each pair As KeyValuePair(Of String, String) In dicRequest
            postData = postData & Uri.EscapeDataString(pair.Key) & "=" & Uri.EscapeDataString(pair.Value) & "&"
        Next
    End Sub

    ''' <summary>
    ''' Process the post response from the ecomm gateway
    ''' </summary>
    Private Function ProcessResponse(ByVal response As String, ByRef ecommResponse As EcommTransactionResponse) As Integer
        ' Parses the gateway's line-based name=value reply into ecommResponse and returns 0 unless
        ' parsing throws.
        ProcessResponse = 1

        Dim dicResponse As New Dictionary(Of String, String)
        ' Environment.NewLine is used as the split pattern, so the reply's lines must end that
        ' way; lines without "=" are dropped in the next step.
        Dim allMatches() As String = Regex.Split(response, System.Environment.NewLine)

        ' Each line splits at its first "=" only, so "StatusDetail=a=b" yields "a=b". A key that
        ' appears twice makes ToDictionary throw, and no handler in this class catches that.
        dicResponse = allMatches.Where(Function(value) value.Contains("=")) _
                   .Select(Function(value) value.Split(New Char() {"="c}, 2)) _
                   .ToDictionary(Function(pair) pair(0), Function(pair) pair(1))

        ' ToDictionary returns a dictionary or throws, so whenever execution gets this far the
        ' function returns 0.
        If Not IsNothing(dicResponse) Then
            If dicResponse.ContainsKey(ResponseKeyStatus) Then
                ' For a reply line "Status=OK", StatusCode becomes "OK".
                ecommResponse.StatusCode = dicResponse.Item(ResponseKeyStatus)
            End If

            If dicResponse.ContainsKey(ResponseKeyStatusDetail) Then
                ecommResponse.StatusDetail = dicResponse.Item(ResponseKeyStatusDetail)
            End If

            If dicResponse.ContainsKey(ResponseKeyTxAuthNo) Then
                ecommResponse.TxAuthNo = dicResponse.Item(ResponseKeyTxAuthNo)
            End If

            If dicResponse.ContainsKey(ResponseKeyBankAuthCode) Then
                ecommResponse.BankAuthCode = dicResponse.Item(ResponseKeyBankAuthCode)
            End If

            ProcessResponse = 0
        End If
    End Function

#End Region

#Region "Msp Process Request-Response"

    ''' <summary>
    ''' Post data to the Msp Gateway
    ''' </summary>
    ''' <returns>0 on success</returns>
    Private Function SendMSPPostRequest(ByRef response As String) As Integer
        ' Same round trip as SendPostRequest, but to the fixed MSP URL with an XML payload and a
        ' one-second timeout.
        SendMSPPostRequest = 1
        Dim strPostData As String = ""

        Try
            ' Construct the post data
            ConstructMSPPostData(strPostData)

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, TextUtils.Concatenate("Msp Url=", _mspUrl))

            ' Log the data to be sent
            _log.LogSentData("HTTPS", strPostData)

            ' Create a new web request
            Dim encoding As New ASCIIEncoding()
            Dim bytePostData As Byte() = encoding.GetBytes(strPostData)
            Dim request As HttpWebRequest = CType(WebRequest.Create(_mspUrl), HttpWebRequest)

            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            request.ContentLength = bytePostData.Length
            ' A timeout throws a WebException, which is caught below and returns 1, so the calling
            ' loop moves on to its next attempt.
            request.Timeout = 1000

            Dim stream As Stream = request.GetRequestStream()
            stream.Write(bytePostData, 0, bytePostData.Length)
            stream.Close()

            Using reply As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse), reader As New StreamReader(reply.GetResponseStream())
                response = reader.ReadToEnd()
            End Using
            _log.LogReadData("HTTPS", response)

            SendMSPPostRequest = 0
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo)
        End Try
    End Function

    ''' <summary>
    ''' Construct the data to send to the Msp gateway
    ''' </summary>
    Private Sub ConstructMSPPostData(ByRef postData As String)
        ' Builds "XML=<vspaccess>…</vspaccess>" from four tagged fields plus a signature computed
        ' over those fields and the password.
        Dim vspaccessData As String = ""

        Dim stringbuilder As New StringBuilder("")
        Dim hash As New Hash()
        Dim signature As String = ""
        Dim signatureString As String = ""

        Dim mspRequest As New MspTransactionRequest()

        mspRequest.Command = MspCommand
        mspRequest.Vendor = _ecommVendorId
        mspRequest.User = _mspUserId
        ' Empty unless ProcessTransaction has already run an authorisation or refund on this
        ' instance.
        mspRequest.VendorTxCode = _vendorTxCode

        ' Build the string for the hash without the password
        stringbuilder.Append(TextUtils.Concatenate("<command>", MspCommand, "</command>"))
        stringbuilder.Append(TextUtils.Concatenate("<vendor>", _ecommVendorId, "</vendor>"))
        stringbuilder.Append(TextUtils.Concatenate("<user>", _mspUserId, "</user>"))
        stringbuilder.Append(TextUtils.Concatenate("<vendortxcode>", _vendorTxCode, "</vendortxcode>"))
        ' Captured before the password is appended, so the posted XML carries the four fields but
        ' never the password.
        signatureString = stringbuilder.ToString()

        ' Add the password to the end of the hash string
        stringbuilder.Append(TextUtils.Concatenate("<password>", _mspPassword, "</password>"))

        ' SHA-1 over the four tags followed by the password tag; the password reaches the service
        ' only through this signature.
        hash.GenerateHash(Hash.HashType.SHA__1, stringbuilder.ToString(), signature)
        mspRequest.Signature = signature

        ' Build the string containing the request data
        vspaccessData = "<vspaccess>" & signatureString & "<signature>" & signature & "</signature></vspaccess>"

        ' Build the post string
        postData = TextUtils.Concatenate("XML=", vspaccessData)
    End Sub

    ''' <summary>
    ''' Deserialises the MSP XML reply into mspResponse, replacing the caller's object through
    ''' ByRef. Returns 0 only when a non-Nothing object results.
    ''' </summary>
    Private Function ProcessMSPResponse(ByVal response As String, ByRef mspResponse As MspTransactionResponse) As Integer
        ProcessMSPResponse = 1

        Dim mspTransDetailResponse As New XmlSerializer(GetType(MspTransactionResponse))

        ' Empty or Nothing replies are rejected before the serializer is used.
        If String.IsNullOrEmpty(response) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo)
            Return ProcessMSPResponse
        End If

        Try
            Using reader As TextReader = New StringReader(response)
                ' XML that does not match MspTransactionResponse makes Deserialize throw, which
                ' the Catch below turns into a return of 1.
                mspResponse = CType(mspTransDetailResponse.Deserialize(reader), MspTransactionResponse)
            End Using

            If Not mspResponse Is Nothing Then
                ProcessMSPResponse = 0
            End If
        Catch ex As Exception
            ' Logged at Severe with a new ErrorInfo rather than _errorInfo.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Severe, ex.Message, 0, New ErrorInfo())
        End Try
    End Function

    ''' <summary>
    ''' Maps the MSP payment system name to the card scheme text stored on the transaction. The
    ''' match ignores case, and unknown or empty names give "".
    ''' </summary>
    Private Function ConvertToCardScheme(ByVal paymentSystem As String) As String
        ConvertToCardScheme = ""

        If String.IsNullOrEmpty(paymentSystem) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo)
            Return ConvertToCardScheme
        End If

        ' convert the ecomm cards to our cards
        Select Case paymentSystem.ToUpper()

            Case "VISA"
                ConvertToCardScheme = "visa"
            Case "AMEX"
                ConvertToCardScheme = "american express"
            Case "DELTA"
                ConvertToCardScheme = "visa debit"
            Case "DC"
                ConvertToCardScheme = "diners club / discover"
            Case "MC"
                ConvertToCardScheme = "mastercard"
            Case "SOLO"
                ConvertToCardScheme = "solo"
            Case "LASER"
                ConvertToCardScheme = "laser"
            Case "SWITCH"
                ' SWITCH and MAESTRO both map to "maestro".
                ConvertToCardScheme = "maestro"
            Case "UKE"
                ConvertToCardScheme = "visa electron"
            Case "MAESTRO"
                ConvertToCardScheme = "maestro"
            Case "MCDEBIT"
                ConvertToCardScheme = "debit mastercard"

        End Select

    End Function

    ''' <summary>
    ''' Decides whether an MSP reply carries a real transaction; a Nothing reply counts as invalid.
    ''' </summary>
    Private Function IsValidMSPResponse(mspResponse As MspTransactionResponse) As Boolean
        IsValidMSPResponse = False

        If mspResponse Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo)
            Return IsValidMSPResponse
        End If

        ' Any non-zero amount passes, negatives included, while "0" or "0.00" fails and makes the
        ' lookup loop try again.
        If TextUtils.ConvertToDouble(mspResponse.Amount) <> 0 Then IsValidMSPResponse = True

    End Function

#End Region

#Region "Properties"

    ''' <summary>
    ''' The error information
    ''' </summary>
    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            ' Hands out a copy so that callers cannot change the stored instance; when none exists
            ' a new empty ErrorInfo is returned.
            If _errorInfo Is Nothing Then
                Return New ErrorInfo()
            Else
                Return _errorInfo.GetCopy()
            End If
        End Get
    End Property

#End Region

End Class
