' Wraps a card-payment REST API so that transactions recorded in a TransactionInfo can be
' completed, refunded and looked up. Initialise must succeed first. It stores the endpoint, the
' Basic-auth credentials and the default billing fields, and each public method checks that
' configuration before doing anything. Requests are built from the TransactionInfo, serialized to
' JSON with Newtonsoft and sent by SendAndReceive over HttpWebRequest. Replies are deserialized
' into PiPaymentResponse, and BreakOutPaymentResponse copies their card and status fields back
' onto the TransactionInfo. CompleteTransaction falls back from an authorise request to a lookup
' followed by a full payment request, and every method reports PROCESS_OK or DO_NOT_PROCESS,
' logging failures through ApplicationLog instead of throwing.
Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.Communications
Imports System.IO
Imports Newtonsoft.Json
Imports System.Net

''' <summary>
''' Configuration lives in instance fields set by Initialise, so an instance talks to one endpoint
''' with one credential pair until Initialise succeeds again with new values.
''' </summary>
Public Class PiProcessor

#Region "Private members"
    ''' <summary>
    ''' Passed to each ApplicationLog fault, warning and exception call in the class and read back
    ''' through ErrorInformation.
    ''' </summary>
    Private _errorInfo As ErrorInfo

    ''' <summary>
    ''' These start empty and only a successful Initialise fills them; IsObjectConfigured treats an
    ''' empty endpoint, key or password as not configured.
    ''' </summary>
    Private _endpoint As String = ""
    Private _integrationKey As String = ""
    Private _integrationPassword As String = ""
    Private _vendorName As String = ""
    ''' <summary>
    ''' The default of 3 is replaced by Initialise only when a positive attempts value is supplied.
    ''' </summary>
    Private _attempts As Integer = 3
    ''' <summary>
    ''' Supplies the customer name and billing address for payment requests built from a transaction
    ''' lookup; it stays Nothing until Initialise succeeds.
    ''' </summary>
    Private _defaultValues As PiDefaultFieldValues

    ''' <summary>
    ''' POST target that the serialized request bodies are sent to, appended directly to _endpoint.
    ''' </summary>
    Private Uri_Authorise As String = "/api/v1/transactions"
    ''' <summary>
    ''' Ends with a slash so the transaction token can be appended, e.g. token T1 gives
    ''' /api/v1/transactions/T1 after the endpoint.
    ''' </summary>
    Private Uri_GetTransactionDetails As String = "/api/v1/transactions/"

    ''' <summary>
    ''' Selects the HTTP verb in SendAndReceive; only httpPost writes a request body.
    ''' </summary>
    Private Enum HttpType
        httpPost
        httpGet
    End Enum
#End Region

#Region "Private functions"

    ''' <summary>
    ''' Parses the reply as a PiError and hands the parsed object back through errorResponse, so
    ''' callers can log its code and description; a parse exception is logged and leaves
    ''' errorResponse as it was passed in.
    ''' </summary>
    Private Function IsErrorResponse(ByVal jsonResponse As String, ByRef errorResponse As PiError) As Boolean

        Dim Answer As Boolean = False

        ' The caller must pass an existing PiError rather than Nothing, even though a successful
        ' parse overwrites it.
        If jsonResponse Is Nothing Or errorResponse Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Null value(s) passed", 0, _errorInfo)
        Else

            Try
                errorResponse = JsonConvert.DeserializeObject(Of PiError)(jsonResponse)
            Catch ex As Exception
                ApplicationLog.LogException(ex, 0, _errorInfo)

            End Try

        End If

        Return Answer
    End Function

    ''' <summary>
    ''' Returns True only when the endpoint, key and password are all non-empty, so a missing or
    ''' rejected Initialise stops every public operation before any request is sent.
    ''' </summary>
    Private Function IsObjectConfigured() As Boolean
        Dim Answer As Boolean

        If _endpoint.Length > 0 And _integrationKey.Length > 0 And _integrationPassword.Length > 0 Then
            Answer = True

        Else
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "PiProcessor not initialised", 0, _errorInfo)
            Answer = False
        End If

        Return Answer
    End Function

    ''' <summary>
    ''' Fills a request the caller created: a freshly generated vendor code, the transaction's Token
    ''' as the transaction being referenced, and the amount. Nothing is touched when either argument
    ''' is Nothing.
    ''' </summary>
    Private Function BuildAuthoriseRequest(ByRef transactionInfo As TransactionInfo, ByRef authoriseRequest As PiAuthoriseRequest) As Integer

        Dim Answer As Integer = DO_NOT_PROCESS

        If transactionInfo Is Nothing Or authoriseRequest Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Null value(s) passed", 0, _errorInfo)
        Else

            authoriseRequest.vendorTxCode = PiUtils.GenerateVendorTransactionCode
            authoriseRequest.referenceTransactionId = transactionInfo.Token
            ' CInt rounds any fractional amount to the nearest whole number with halves going to
            ' even, e.g. 1050.5 becomes 1050 and 1051.5 becomes 1052.
            authoriseRequest.amount = CInt(transactionInfo.TransactionAmount)

            Answer = PROCESS_OK


        End If
        Return Answer
    End Function

    ''' <summary>
    ''' Same shape as BuildAuthoriseRequest: the original transaction's Token becomes the referenced
    ''' transaction and a new vendor code identifies the refund itself.
    ''' </summary>
    Private Function BuildRefundRequest(ByRef transactionInfo As TransactionInfo, ByRef refundRequest As PiRefundRequest) As Integer

        Dim Answer As Integer = DO_NOT_PROCESS

        If transactionInfo Is Nothing Or refundRequest Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Null value(s) passed", 0, _errorInfo)
        Else

            refundRequest.vendorTxCode = PiUtils.GenerateVendorTransactionCode
            refundRequest.referenceTransactionId = transactionInfo.Token
            refundRequest.amount = CInt(transactionInfo.TransactionAmount)

            Answer = PROCESS_OK


        End If
        Return Answer
    End Function

    ''' <summary>
    ''' Serializes the request and POSTs it. When the send succeeds, the reply replaces
    ''' paymentResponse; because the parameter is ByRef, the caller's variable ends up holding the
    ''' deserialized object, not the one it created.
    ''' </summary>
    Private Function ProcessAuthoriseRequest(ByRef authoriseRequest As PiAuthoriseRequest, ByRef paymentResponse As PiPaymentResponse) As Integer
        Dim Answer As Integer = DO_NOT_PROCESS

        If authoriseRequest Is Nothing Or paymentResponse Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Null value(s) passed", 0, _errorInfo)
        Else

            Try
                Dim iRequest As String = JsonConvert.SerializeObject(authoriseRequest)
                Dim response As String = ""
                Dim iError As New PiError

                ' A non-success HTTP status also arrives here as a failure, because SendAndReceive
                ' returns PROCESS_OK only when GetResponse completes without a WebException.
                If SendAndReceive(Uri_Authorise, iRequest, response, HttpType.httpPost) <> PROCESS_OK Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Failed authorising transaction", 0, _errorInfo)
                Else
                    ' IsErrorResponse replaces iError with the PiError parsed from this same body,
                    ' so the logged code and description come from the reply.
                    If IsErrorResponse(response, iError) Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, TextUtils.Concatenate("Error response received to authorise request. Error Code=", CStr(iError.code), ". Description=", iError.description), 0, _errorInfo)
                    Else
                        ' A deserialization exception falls into the Catch below and leaves Answer
                        ' as DO_NOT_PROCESS.
                        paymentResponse = JsonConvert.DeserializeObject(Of PiPaymentResponse)(response)
                        Answer = PROCESS_OK
                    End If

                End If

            Catch ex As Exception
                ApplicationLog.LogException(ex, 0, _errorInfo)
            End Try

        End If
        Return Answer
    End Function

    ''' <summary>
    ''' Mirrors ProcessAuthoriseRequest for a refund body; on success the parsed reply replaces the
    ''' caller's paymentResponse.
    ''' </summary>
    Private Function ProcessRefundRequest(ByRef refundRequest As PiRefundRequest, ByRef paymentResponse As PiPaymentResponse) As Integer
        Dim Answer As Integer = DO_NOT_PROCESS

        If refundRequest Is Nothing Or paymentResponse Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Null value(s) passed", 0, _errorInfo)
        Else

            Try
                Dim iRequest As String = JsonConvert.SerializeObject(refundRequest)
                Dim response As String = ""
                Dim iError As New PiError

                If SendAndReceive(Uri_Authorise, iRequest, response, HttpType.httpPost) <> PROCESS_OK Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Failed refunding transaction", 0, _errorInfo)
                Else
                    If IsErrorResponse(response, iError) Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, TextUtils.Concatenate("Error response received to refund request. Error Code=", CStr(iError.code), ". Description=", iError.description), 0, _errorInfo)
                    Else
                        paymentResponse = JsonConvert.DeserializeObject(Of PiPaymentResponse)(response)
                        Answer = PROCESS_OK
                    End If

                End If

            Catch ex As Exception
                ApplicationLog.LogException(ex, 0, _errorInfo)
            End Try

        End If
        Return Answer
    End Function


    ''' <summary>
    ''' transactionInfo is only null-checked here; the body sent is the request that
    ''' ProcessTransactionInquiryRequest prepared.
    ''' </summary>
    Private Function ProcessPaymentRequest(ByRef transactionInfo As TransactionInfo, ByRef paymentRequest As PiPaymentRequest, ByRef paymentResponse As PiPaymentResponse) As Integer
        Dim Answer As Integer = DO_NOT_PROCESS

        If transactionInfo Is Nothing Or paymentRequest Is Nothing Or paymentResponse Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Null value(s) passed", 0, _errorInfo)
        Else


            Try
                Dim iRequest As String = JsonConvert.SerializeObject(paymentRequest)
                Dim response As String = ""
                Dim iError As New PiError

                If SendAndReceive(Uri_Authorise, iRequest, response, HttpType.httpPost) <> PROCESS_OK Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Failed payment transaction", 0, _errorInfo)
                Else
                    If IsErrorResponse(response, iError) Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, TextUtils.Concatenate("Error response received to payment request. Error Code=", CStr(iError.code), ". Description=", iError.description), 0, _errorInfo)
                    Else
                        paymentResponse = JsonConvert.DeserializeObject(Of PiPaymentResponse)(response)
                        Answer = PROCESS_OK
                    End If

                End If

            Catch ex As Exception
                ApplicationLog.LogException(ex, 0, _errorInfo)
            End Try
        End If

        Return Answer
    End Function

    ''' <summary>
    ''' Builds a full payment request for the fallback path. It GETs the stored transaction by Token
    ''' and takes its card identifier, fills the amount, currency and a new vendor code from
    ''' transactionInfo, and takes the customer and address from _defaultValues. The caller's
    ''' paymentRequest is replaced by a new object, so the one passed in only needs to be non-null.
    ''' </summary>
    Private Function ProcessTransactionInquiryRequest(ByRef transactionInfo As TransactionInfo, ByRef paymentRequest As PiPaymentRequest) As Integer
        Dim Answer As Integer = DO_NOT_PROCESS

        If transactionInfo Is Nothing Or paymentRequest Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Null value(s) passed", 0, _errorInfo)
        Else

            Dim response As String = ""
            Dim paymentResponse As PiPaymentResponse
            Dim iError As New PiError

            ' A GET sends no body; the empty string only satisfies SendAndReceive's non-null
            ' check.
            If SendAndReceive(TextUtils.Concatenate(Uri_GetTransactionDetails, transactionInfo.Token), "", response, HttpType.httpGet) <> PROCESS_OK Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, TextUtils.Concatenate("Failed getting transaction details for transactionid=", transactionInfo.Token), 0, _errorInfo)

            Else
                Try

                    If IsErrorResponse(response, iError) Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, TextUtils.Concatenate("Error response received to get transaction detail request. Error Code=", CStr(iError.code), ". Description=", iError.description), 0, _errorInfo)
                    Else
                        paymentResponse = JsonConvert.DeserializeObject(Of PiPaymentResponse)(response)

                        ' The code comes from the PiError that IsErrorResponse parsed from this
                        ' same body; when it is non-zero, the reply's status fields are logged and
                        ' no request is built.
                        If iError.code = 0 Then

                            paymentRequest = New PiPaymentRequest
                            paymentRequest.paymentMethod.card.cardIdentifier = paymentResponse.paymentMethod.card.cardIdentifier
                            paymentRequest.vendorTxCode = PiUtils.GenerateVendorTransactionCode
                            ' Unlike the request builders, the amount here goes through
                            ' TextUtils.ConvertToInt rather than CInt.
                            paymentRequest.amount = TextUtils.ConvertToInt(transactionInfo.TransactionAmount)
                            paymentRequest.currency = transactionInfo.CurrencyCode

                            'Get the default address/customer information from PiDefaultFieldValues
                            paymentRequest.customerFirstName = _defaultValues.CustomerFirstName
                            ' _defaultValues is set in the same successful Initialise that
                            ' satisfies IsObjectConfigured, so it is present for the public
                            ' callers.
                            paymentRequest.customerLastName = _defaultValues.CustomerLastName
                            paymentRequest.billingAddress.address1 = _defaultValues.Address1
                            paymentRequest.billingAddress.address2 = _defaultValues.Address2
                            paymentRequest.billingAddress.address3 = _defaultValues.Address3
                            paymentRequest.billingAddress.city = _defaultValues.City
                            paymentRequest.billingAddress.postalCode = _defaultValues.PostalCode
                            paymentRequest.billingAddress.country = _defaultValues.Country
                            paymentRequest.billingAddress.state = _defaultValues.State

                            Answer = PROCESS_OK

                        Else
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, TextUtils.Concatenate("Error processing get transaction detail request. Status Code=", paymentResponse.statusCode, ". StatusDetail=", paymentResponse.statusDetail), 0, _errorInfo)
                        End If

                    End If

                Catch ex As Exception
                    ApplicationLog.LogException(ex, 0, _errorInfo)
                End Try
            End If
        End If

        Return Answer
    End Function

#End Region

#Region "Pi wrapper functions"

    ''' <summary>
    ''' Runs for each request's server certificate and accepts it only when the platform reported no
    ''' SSL policy errors; a name mismatch or an untrusted chain returns False and the request fails
    ''' with a WebException.
    ''' </summary>
    Private Function ValidateCertificate(ByVal sender As Object, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Single transport for every call. It builds the URL as _endpoint followed by resource, adds a
    ''' Basic Authorization header, sends the JSON body for POST and returns the reply text through
    ''' jsonResponse. It returns PROCESS_OK only when a full success reply was read.
    ''' </summary>
    Private Function SendAndReceive(ByVal resource As String, ByVal jsonRequest As String, ByRef jsonResponse As String, ByVal type As HttpType) As Integer
        Dim Answer As Integer = DO_NOT_PROCESS

        ' Callers must pass an initialised jsonResponse such as an empty string, because Nothing
        ' is rejected before any request is made.
        If resource Is Nothing Or jsonRequest Is Nothing Or jsonResponse Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Null value(s) passed", 0, _errorInfo)
        Else
            Try

                ' Cleared first so that when a failure comes before any reply is read, the caller
                ' sees an empty string rather than its earlier value.
                jsonResponse = ""


                ' No separator is inserted, so an endpoint ending in a slash would give a double
                ' slash before the api path.
                Dim iWebRequest As HttpWebRequest = DirectCast(WebRequest.Create(TextUtils.Concatenate(_endpoint, resource)), HttpWebRequest)
                ' The credentials are key:password encoded as UTF-8 and then Base64; e.g. key K
                ' and password P give K:P, bytes 4B 3A 50, and the header value Basic SzpQ.
                Dim iAuth As String = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(TextUtils.Concatenate(_integrationKey, ":", _integrationPassword)))
                iWebRequest.ServerCertificateValidationCallback = AddressOf ValidateCertificate

                iWebRequest.ContentType = "application/json"
                iWebRequest.Headers.Add("Authorization", TextUtils.Concatenate("Basic ", iAuth))

                If type = HttpType.httpGet Then
                    iWebRequest.Method = "GET"
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, TextUtils.Concatenate("HTTP GET: ", _endpoint, resource))
                Else
                    iWebRequest.Method = "POST"
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, TextUtils.Concatenate("HTTP POST: ", _endpoint, resource))

                    ' The body must be written and the stream closed before GetResponse sends the
                    ' request; WriteLine adds a line terminator after the JSON.
                    Dim requestWriter As New StreamWriter(iWebRequest.GetRequestStream)

                    requestWriter.WriteLine(jsonRequest)
                    requestWriter.Close()
                    ' Request and reply bodies are logged at Security severity, separately from
                    ' the Information line that gives the method and URL.
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Security, TextUtils.Concatenate("--> ", jsonRequest))

                End If

                ' GetResponse throws WebException for non-success HTTP statuses, so execution only
                ' continues past this point with a success reply.
                Dim responseObject As HttpWebResponse = DirectCast(iWebRequest.GetResponse, HttpWebResponse)
                Dim responseStream As Stream = responseObject.GetResponseStream
                Dim responseReader As New StreamReader(responseStream)

                jsonResponse = responseReader.ReadToEnd()
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Security, TextUtils.Concatenate("<-- ", jsonResponse))

                responseReader.Close()
                responseStream.Close()
                responseObject.Close()

                Answer = PROCESS_OK

            Catch we As WebException
                If Not we.Response Is Nothing Then
                    ' get the response stream if one was returned
                    Dim stream As Stream = we.Response.GetResponseStream()
                    Dim reader As New StreamReader(stream)

                    jsonResponse = reader.ReadToEnd()
                    reader.Close()
                End If

                If Not jsonResponse Is Nothing And jsonResponse.Length > 0 Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Security, TextUtils.Concatenate("<-- ", jsonResponse))
                End If

                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, TextUtils.Concatenate("Request Failed. Http Error=", we.Message), 0, _errorInfo)

            Catch ex As Exception
                ' Exceptions other than WebException are logged here and also leave Answer as
                ' DO_NOT_PROCESS.
                ApplicationLog.LogException(ex, 0, _errorInfo)

            End Try
        End If

        Return Answer
    End Function

    Private Function GetCardIdentifierFromResponse(ByVal jsonResponse As String, ByRef cardIdentifier As String) As Integer

        Dim Answer As Integer = DO_NOT_PROCESS

        If jsonResponse Is Nothing Or cardIdentifier Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Null value(s) passed", 0, _errorInfo)
        End If

        Return Answer
    End Function

    ''' <summary>
    ''' Copies the card details from a reply onto transactionInfo and sets the receipt rules for
    ''' both receipts. When transactionDetails is False it also sets the authorisation state from
    ''' statusCode; GetTransactionDetails passes True, so a lookup never changes the transaction
    ''' state.
    ''' </summary>
    Private Function BreakOutPaymentResponse(ByRef transactionInfo As TransactionInfo, ByRef paymentResponse As PiPaymentResponse, Optional ByVal transactionDetails As Boolean = False) As Integer
        Dim Answer As Integer = DO_NOT_PROCESS

        If transactionInfo Is Nothing Or paymentResponse Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Null value(s) passed", 0, _errorInfo)
        Else

            Dim customerReceiptRules As ReceiptRules = New ReceiptRules
            Dim merchantReceiptRules As ReceiptRules = New ReceiptRules

            transactionInfo.CardScheme(False) = paymentResponse.paymentMethod.card.cardType
            ' ObscuredCardNumber comes from ObscureData, while CardNumber is built below with
            ' twelve asterisks before the last four digits, e.g. 1234 gives ************1234,
            ' sixteen characters.
            transactionInfo.ObscuredCardNumber = ObscureData.ConstructCardNumber("******", paymentResponse.paymentMethod.card.lastFourDigits, 16)
            transactionInfo.ExpiryDate = paymentResponse.paymentMethod.card.expiryDate
            transactionInfo.DataEntry = TransactionInfo.DataEntryType.Credential_On_File
            transactionInfo.AuthSource = TransactionInfo.AuthorisationSource.Acquirer

            ' Every transaction handled by this class gets this same fixed terminal id.
            transactionInfo.TerminalId = "00000001"
            transactionInfo.CardNumber = TextUtils.Concatenate("************", paymentResponse.paymentMethod.card.lastFourDigits)
            ' Both rule sets obscure digits on the left with a count of 4 and print the card
            ' number, signature line and CVM. They differ only in whether the expiry date, start
            ' date and issue number are printed.
            customerReceiptRules.ObscureDigits = True
            customerReceiptRules.ObscureDigitsLeft = True
            customerReceiptRules.ObscureDigitCount = 4
            customerReceiptRules.PrintCardNumber = True
            customerReceiptRules.PrintExpiryDate = True
            customerReceiptRules.PrintStartDate = True
            customerReceiptRules.PrintIssueNumber = True
            customerReceiptRules.PrintSignatureLine = True
            customerReceiptRules.PrintCvm = True

            merchantReceiptRules.ObscureDigits = True
            merchantReceiptRules.ObscureDigitsLeft = True
            merchantReceiptRules.ObscureDigitCount = 4
            merchantReceiptRules.PrintCardNumber = True
            merchantReceiptRules.PrintExpiryDate = False
            merchantReceiptRules.PrintStartDate = False
            merchantReceiptRules.PrintIssueNumber = False
            merchantReceiptRules.PrintSignatureLine = True
            merchantReceiptRules.PrintCvm = True

            ' SetReceiptRules's first argument is forMerchant, so True stores
            ' customerReceiptRules as the merchant rules and False stores merchantReceiptRules as
            ' the customer rules.
            transactionInfo.SetReceiptRules(True, customerReceiptRules)
            transactionInfo.SetReceiptRules(False, merchantReceiptRules)

            If Not transactionDetails Then

                ' Only the exact status string 0000 counts as authorised; any other value,
                ' including Nothing, marks the transaction Failed and sets no authorisation code.
                If paymentResponse.statusCode = "0000" Then
                    transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Authorised
                    transactionInfo.AuthorisationCode = paymentResponse.bankAuthorisationCode
                    transactionInfo.AuthorisationMessage = TextUtils.Concatenate("AUTH CODE :", paymentResponse.bankAuthorisationCode)
                Else
                    transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Failed
                    transactionInfo.AuthorisationMessage = "NOT AUTHORISED"

                End If

            End If

            ' Returns PROCESS_OK whenever both arguments are non-null, whatever the status, so the
            ' payment outcome must be read from CurrentTransactionState.
            Answer = PROCESS_OK
        End If
        Return Answer
    End Function

#End Region

#Region "Public functions"

    ''' <summary>
    ''' Stores the settings only when all five references are non-null and the endpoint, key and
    ''' password are non-empty; any rejection leaves the earlier settings in place. An attempts
    ''' value of 0 or less keeps the current value, so the optional argument's default of 0 keeps 3.
    ''' </summary>
    Public Function Initialise(ByVal defaultValues As PiDefaultFieldValues, ByVal endPoint As String, ByVal vendorName As String, ByVal integrationKey As String, ByVal integrationPassword As String, Optional ByVal attempts As Integer = 0) As Integer
        Dim Answer As Integer = DO_NOT_PROCESS

        ' vendorName may be empty but not Nothing.
        If defaultValues Is Nothing Or endPoint Is Nothing Or integrationKey Is Nothing Or integrationPassword Is Nothing Or vendorName Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Null value(s) passed", 0, _errorInfo)


        ElseIf endPoint.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Zero length endPoint passed", 0, _errorInfo)

        ElseIf integrationKey.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Zero length integrationkey passed", 0, _errorInfo)

        ElseIf integrationPassword.Length = 0 Then
            ' Logged only as a warning, yet the call still returns DO_NOT_PROCESS without storing
            ' anything.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Zero length integrationPassword passed", 0, _errorInfo)


        Else

            _endpoint = endPoint
            _vendorName = vendorName
            _integrationKey = integrationKey
            _integrationPassword = integrationPassword

            If attempts > 0 Then
                _attempts = attempts
            End If

            _defaultValues = defaultValues

            Answer = PROCESS_OK

        End If

        Return Answer
    End Function

    ''' <summary>
    ''' Tries an authorise against the earlier transaction first. If that fails, it looks the
    ''' transaction up and sends a full payment request using the card identifier from the lookup.
    ''' Whichever request succeeds leaves its reply in paymentResponse for BreakOutPaymentResponse
    ''' to map back onto transactionInfo.
    ''' </summary>
    Public Function CompleteTransaction(ByRef transactionInfo As TransactionInfo) As Integer
        Dim Answer As Integer = DO_NOT_PROCESS

        If transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Null value(s) passed", 0, _errorInfo)

        ElseIf Not IsObjectConfigured() Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Object is not configured", 0, _errorInfo)

        Else
            Dim authoriseRequest As New PiAuthoriseRequest
            Dim paymentResponse As New PiPaymentResponse
            Dim paymentRequest As New PiPaymentRequest
            Dim completedOk As Boolean = False

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, TextUtils.Concatenate("Starting Pi transaction completion processing... ", PiUtils.BuildStartProcessingLogEntry(transactionInfo)))

            ' A build failure skips both the authorise and the fallback, because the fallback sits
            ' inside the Else branch.
            If BuildAuthoriseRequest(transactionInfo, authoriseRequest) <> PROCESS_OK Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Failed build authorise pi request", 0, _errorInfo)

                ' Let's try a PI authorise request
            Else
                ' Any DO_NOT_PROCESS result here, whether from a send failure or an exception
                ' while parsing, triggers the lookup and payment fallback.
                If ProcessAuthoriseRequest(authoriseRequest, paymentResponse) <> PROCESS_OK Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Failed processing authorise pi request - about to issue a payment pi request instead", 0, _errorInfo)

                    'Now let's try a PI payment request
                    'First we need to get all the data from a PI transcation inquiry request
                    If ProcessTransactionInquiryRequest(transactionInfo, paymentRequest) <> PROCESS_OK Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Faied processing transaction inquiry pi request", 0, _errorInfo)

                    Else
                        If ProcessPaymentRequest(transactionInfo, paymentRequest, paymentResponse) <> PROCESS_OK Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Faied processing payment pi request", 0, _errorInfo)
                        Else
                            completedOk = True
                        End If

                    End If

                Else
                    completedOk = True
                End If

                ' Answer becomes PROCESS_OK even when the reply's status marks the transaction
                ' Failed, so callers read CurrentTransactionState for the outcome.
                If completedOk Then
                    If BreakOutPaymentResponse(transactionInfo, paymentResponse) = PROCESS_OK Then
                        Answer = PROCESS_OK

                    Else
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Failed breaking our payment response", 0, _errorInfo)

                    End If
                End If

            End If

        End If
        ' Logged on every path, including the early rejections, with the final Answer.
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, TextUtils.Concatenate("Finished Pi transaction completion processing... ", PiUtils.BuildEndProcessingLogEntry(Answer, transactionInfo)))

        Return Answer
    End Function

    ''' <summary>
    ''' A single attempt with no fallback: build, POST and map the reply, with the refund outcome
    ''' taken from statusCode through BreakOutPaymentResponse.
    ''' </summary>
    Public Function RefundTransaction(ByRef transactionInfo As TransactionInfo) As Integer
        Dim Answer As Integer = DO_NOT_PROCESS

        If transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Null value(s) passed", 0, _errorInfo)

        ElseIf Not IsObjectConfigured() Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Object is not configured", 0, _errorInfo)

        Else
            Dim refundRequest As New PiRefundRequest
            Dim paymentResponse As New PiPaymentResponse

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, TextUtils.Concatenate("Starting Pi transaction refund processing... ", PiUtils.BuildStartProcessingLogEntry(transactionInfo)))

            If BuildRefundRequest(transactionInfo, refundRequest) <> PROCESS_OK Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Failed building refund pi request", 0, _errorInfo)

            Else
                If ProcessRefundRequest(refundRequest, paymentResponse) <> PROCESS_OK Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Failed processing refund pi request", 0, _errorInfo)

                Else
                    If BreakOutPaymentResponse(transactionInfo, paymentResponse) = PROCESS_OK Then
                        Answer = PROCESS_OK

                    Else
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Failed breaking our payment response", 0, _errorInfo)

                    End If
                End If
            End If

        End If
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, TextUtils.Concatenate("Finished Pi transaction refund processing... ", PiUtils.BuildEndProcessingLogEntry(Answer, transactionInfo)))

        Return Answer
    End Function

    ''' <summary>
    ''' Looks up the transaction by Token, returns its card identifier through cardIdentifier and
    ''' copies the card and receipt details onto transactionInfo without changing its transaction
    ''' state. cardIdentifier is written only after the reply parses with a zero error code.
    ''' </summary>
    Public Function GetTransactionDetails(ByRef transactionInfo As TransactionInfo, ByRef cardIdentifier As String) As Integer
        Dim Answer As Integer = DO_NOT_PROCESS

        If transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Null value(s) passed", 0, _errorInfo)

        ElseIf Not IsObjectConfigured() Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Object is not configured", 0, _errorInfo)

        Else


            Dim response As String = ""
            Dim paymentResponse As PiPaymentResponse
            Dim iError As New PiError

            ' This is the same GET that ProcessTransactionInquiryRequest sends; an HTTP error
            ' status returns here before any parsing.
            If SendAndReceive(TextUtils.Concatenate(Uri_GetTransactionDetails, transactionInfo.Token), "", response, HttpType.httpGet) <> PROCESS_OK Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, TextUtils.Concatenate("Failed getting transaction details for transactionid=", transactionInfo.Token), 0, _errorInfo)

            Else
                Try

                    If IsErrorResponse(response, iError) Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, TextUtils.Concatenate("Error response received to get transaction detail request. Error Code=", CStr(iError.code), ". Description=", iError.description), 0, _errorInfo)
                    Else
                        paymentResponse = JsonConvert.DeserializeObject(Of PiPaymentResponse)(response)

                        If iError.code = 0 Then

                            cardIdentifier = paymentResponse.paymentMethod.card.cardIdentifier

                            If BreakOutPaymentResponse(transactionInfo, paymentResponse, True) = PROCESS_OK Then
                                Answer = PROCESS_OK

                            Else
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fault, "Failed breaking our payment response", 0, _errorInfo)

                            End If
                        Else
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, TextUtils.Concatenate("Error processing get transaction detail request. Status Code=", paymentResponse.statusCode, ". StatusDetail=", paymentResponse.statusDetail), 0, _errorInfo)
                        End If

                    End If

                Catch ex As Exception
                    ApplicationLog.LogException(ex, 0, _errorInfo)
                End Try
            End If
        End If

        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, TextUtils.Concatenate("Finished Pi Get Transaction details processing... ", PiUtils.BuildEndProcessingLogEntry(Answer, transactionInfo)))

        Return Answer
    End Function

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Never returns Nothing: it gives a new ErrorInfo when none is held, and otherwise the result
    ''' of _errorInfo.GetCopy.
    ''' </summary>
    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            If _errorInfo Is Nothing Then
                Return New ErrorInfo
            Else
                Return _errorInfo.GetCopy
            End If

        End Get
    End Property

#End Region

End Class
