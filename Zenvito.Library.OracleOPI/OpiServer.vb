' Runs an HTTPS endpoint that takes XML request bodies, decides whether each one is a token
' request or a payment request, deserializes it and hands it to a handler supplied by the host.
' The handler's result is serialized back to XML as the reply. The constructor stores the
' parameters and the two handler delegates; StartHTTPListener then binds an HttpSSLListener with
' ProcessRequest as its callback, so every incoming body flows through ProcessRequest.
' isTokenRequest does the routing and four Convert methods do the XML conversions, reporting
' failure as a return code of 1 or as an unchanged reply string. TransactionRequest is the payment
' shape that the serializer fills.
Imports Zenvito.Library.PayRouter
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.Common
Imports Zenvito.Library.Communications
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO

Public Class OracleOPIServer

    ''' <summary>
    ''' Handler for payment requests. ProcessRequest calls it with the deserialized body and
    ''' serializes whatever it returns as the reply.
    ''' </summary>
    Public Delegate Function ProcessTransaction(ByVal request As TransactionRequest) As TransactionResponse
    ''' <summary>
    ''' Handler for token requests. It is used in the same way as ProcessTransaction, but on the
    ''' branch chosen when isTokenRequest finds a TokenRequest element.
    ''' </summary>
    Public Delegate Function GetPanTokens(ByVal request As TokenRequest) As TokenResponse

    Private _oracleOPIParameters As OracleOPIParameters
    ''' <summary>
    ''' Created only by StartHTTPListener, so StopHTTPListener and IsTransactionInProgress both
    ''' depend on a start having run first.
    ''' </summary>
    Private _httpListener As HttpSSLListener
    Private _httpListenerParams As HttpListenerParameters
    Private _processTransaction As ProcessTransaction
    Private _getPantokens As GetPanTokens
    Private _errorInfo As ErrorInfo
    Private _isTransactioninProgress As Boolean
    ''' <summary>
    ''' This is an HTML page, not XML. It is sent when a body is not well-formed XML or cannot be
    ''' deserialized into the matching request type.
    ''' </summary>
    Const ERROR_RESPONSE As String = "<HTML><BODY>Bad Request</BODY></HTML>"
    ''' <summary>
    ''' Element name that isTokenRequest looks for anywhere in the parsed document, not only at the
    ''' root.
    ''' </summary>
    Const TAGNAME As String = "TokenRequest"
    ''' <summary>
    ''' When the parameters are Nothing, the early exit comes before every assignment. All three
    ''' fields are then left unset, including delegates that were passed in.
    ''' </summary>
    Sub New(oracleOPIParameters As OracleOPIParameters, ByVal processTransaction As ProcessTransaction, ByVal getPanTokens As GetPanTokens)

        If oracleOPIParameters Is Nothing Then

            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed", 0, _errorInfo)
            Exit Sub
        End If

        _oracleOPIParameters = oracleOPIParameters
        _processTransaction = processTransaction
        _getPantokens = getPanTokens

    End Sub

    ''' <summary>
    ''' Callback given to HttpSSLListener; its return value is the reply body. A parse or
    ''' deserialize failure yields ERROR_RESPONSE. A Nothing request, a Nothing handler result or a
    ''' serialization failure yields an empty string, because retVal starts as "" and only the
    ''' Convert-to-response methods overwrite it.
    ''' </summary>
    Private Function ProcessRequest(ByVal request As String) As String

        Dim needRequest As New TransactionRequest
        Dim needResponse As New TransactionResponse

        Dim needTokenRequest As New TokenRequest
        Dim needTokenResponse As New TokenResponse

        Dim retVal As String = ""
        If request Is Nothing Then

            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed", 0, _errorInfo)
            Return retVal
        End If
        ' isTokenRequest parses the whole body: malformed XML or a DTD gets ERROR_RESPONSE.
        Dim tokenRequest As Boolean
        Try
            ' Any XmlException from isTokenRequest lands here, including an empty body (no root
            ' element) and a body that contains a DTD.
            tokenRequest = isTokenRequest(request)
        Catch ex As Exception
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.Message, 0, New ErrorInfo)
            Return ERROR_RESPONSE
        End Try
        If tokenRequest Then
            ' Zero means the body deserialized to a non-Nothing TokenRequest; any other result
            ' skips the handler entirely.
            If ConvertPMSRequestToTokenRequest(request, needTokenRequest) = 0 Then
                needTokenResponse = _getPantokens(needTokenRequest)
                ConvertResponseToPMSResponse(retVal, needTokenResponse)
            Else
                '---Return Error Response---------
                retVal = ERROR_RESPONSE
            End If
        Else
            '-----This is payment request-------------------
            If ConvertRequestToOracleService(request, needRequest) = 0 Then

                ' Reached only after a successful deserialize, so the handler never sees the blank
                ' TransactionRequest created above.
                needResponse = _processTransaction(needRequest)
                ConvertOracleServiceToResponse(retVal, needResponse)

            Else

                retVal = ERROR_RESPONSE

            End If
        End If

        Return retVal

    End Function

    ''' <summary>
    ''' Returns 0 on success and 1 otherwise, delivering the object through the ByRef argument. On
    ''' failure the caller keeps whatever instance it passed in. With no XML attributes on
    ''' TransactionRequest, XmlSerializer expects a root element named TransactionRequest whose
    ''' child element names match the property names.
    ''' </summary>
    Private Function ConvertRequestToOracleService(ByVal request As String, ByRef transactionRequest As TransactionRequest) As Integer

        Dim myXmlSerializer As XmlSerializer = New XmlSerializer(GetType(TransactionRequest))

        Dim retVal As Integer = 1
        ' In Visual Basic, comparing a string to "" is also true when it is Nothing, so this
        ' single test covers both cases.
        If request = "" Then

            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed", 0, _errorInfo)
            Return retVal
        End If
        Try
            Using textReader As TextReader = New StringReader(request)
                transactionRequest = CType(myXmlSerializer.Deserialize(textReader), TransactionRequest)
            End Using
            ' The Nothing check keeps a deserializer result of Nothing from counting as success.
            If transactionRequest IsNot Nothing Then
                retVal = 0
            End If
        Catch ex As Exception
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.Message, 0, New ErrorInfo)
        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' Writes the XML form of the handler's response into the caller's string. On Nothing input or
    ''' on any exception the string is left as it was, which in ProcessRequest means "".
    ''' </summary>
    Private Sub ConvertOracleServiceToResponse(ByRef response As String, ByVal transactionResponse As TransactionResponse)

        Dim myXmlSerializer As XmlSerializer = New XmlSerializer(GetType(TransactionResponse))
        Dim myXmlSerializerNamespace As XmlSerializerNamespaces = New XmlSerializerNamespaces

        If transactionResponse Is Nothing Then

            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed", 0, _errorInfo)
            Exit Sub
        End If
        'Add an empty namespace
        myXmlSerializerNamespace.Add("", "")

        ' Mapping the empty prefix to the empty namespace stops XmlSerializer from adding its
        ' default xmlns:xsi and xmlns:xsd declarations to the root element.
        Try
            Using stringWriter As StringWriter = New StringWriter()
                Using writer As XmlWriter = XmlWriter.Create(stringWriter)
                    Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Debug, writer.Settings.Encoding.ToString, 0)
                    ' The declaration is written by hand, declaring UTF-8, before the serializer
                    ' writes the root element, even though the text is being collected in a
                    ' StringWriter.
                    writer.WriteProcessingInstruction("xml", "version='1.0' encoding='UTF-8'")
                    myXmlSerializer.Serialize(writer, transactionResponse, myXmlSerializerNamespace)
                    ' This is the only assignment to the reply, so an exception anywhere above
                    ' leaves the caller's value untouched.
                    response = stringWriter.ToString()
                End Using
            End Using
        Catch ex As Exception
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.Message, 0, New ErrorInfo)
        End Try


    End Sub

    ''' <summary>
    ''' Same pattern and return codes as ConvertRequestToOracleService, applied to TokenRequest: 0
    ''' only when deserialization yields a non-Nothing object.
    ''' </summary>
    Private Function ConvertPMSRequestToTokenRequest(ByVal request As String, ByRef tokenRequest As TokenRequest) As Integer

        Dim myXmlSerializer As XmlSerializer = New XmlSerializer(GetType(TokenRequest))
        Dim retVal As Integer = 1

        If request = "" Then

            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed", 0, _errorInfo)
            Return retVal
        End If

        Try
            Using textReader As TextReader = New StringReader(request)
                tokenRequest = CType(myXmlSerializer.Deserialize(textReader), TokenRequest)
            End Using
            If tokenRequest IsNot Nothing Then
                retVal = 0
            End If

        Catch ex As Exception
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.Message, 0, New ErrorInfo)
        End Try


        Return retVal

    End Function

    ''' <summary>
    ''' Token-side twin of ConvertOracleServiceToResponse, using the same empty-namespace and
    ''' hand-written-declaration steps. The reply is left unchanged on Nothing input or on error.
    ''' </summary>
    Private Sub ConvertResponseToPMSResponse(ByRef response As String, tokenresponse As TokenResponse)

        Dim myXmlSerializer As XmlSerializer = New XmlSerializer(GetType(TokenResponse))
        Dim myXmlSerializerNamespace As XmlSerializerNamespaces = New XmlSerializerNamespaces

        If tokenresponse Is Nothing Then

            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed", 0, _errorInfo)
            Exit Sub
        End If
        'Add an empty namespace
        myXmlSerializerNamespace.Add("", "")
        Try
            Using stringWriter As StringWriter = New StringWriter()
                Using writer As XmlWriter = XmlWriter.Create(stringWriter)
                    Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Debug, writer.Settings.Encoding.ToString, 0)

                    writer.WriteProcessingInstruction("xml", "version='1.0' encoding='UTF-8'")
                    myXmlSerializer.Serialize(writer, tokenresponse, myXmlSerializerNamespace)
                    response = stringWriter.ToString()
                End Using

            End Using
        Catch ex As Exception
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.Message, 0, New ErrorInfo)
        End Try

    End Sub

    ''' <summary>
    ''' Parses the entire body, so it doubles as the well-formedness check for both routes.
    ''' Exceptions are not caught here; ProcessRequest handles them.
    ''' </summary>
    Private Function isTokenRequest(ByVal request As String) As Boolean

        Dim istokenReq As Boolean = False
        Dim xmlDoc As XmlDocument = New XmlDocument
        ' With both resolvers set to Nothing, no external entities or referenced resources are
        ' fetched while loading.
        xmlDoc.XmlResolver = Nothing
        Dim settings As XmlReaderSettings = New XmlReaderSettings()
        ' A body that carries a DTD raises an XmlException instead of being processed.
        settings.DtdProcessing = DtdProcessing.Prohibit
        settings.XmlResolver = Nothing

        Using reader As XmlReader = XmlReader.Create(New StringReader(request), settings)
            xmlDoc.Load(reader)
        End Using

        ' GetElementsByTagName matches at every depth. A body whose root is something else but
        ' which contains a nested TokenRequest element still takes the token route, and its
        ' deserialization then decides the outcome.
        Dim nodes As XmlNodeList = xmlDoc.GetElementsByTagName(TAGNAME)
        If nodes.Count > 0 Then
            istokenReq = True
        End If

        Return istokenReq

    End Function

    ''' <summary>
    ''' Blocks until the listener binds or the retries run out. It returns normally in both cases,
    ''' so a failed start shows up only in the log.
    ''' </summary>
    Public Sub StartHTTPListener()

        Try
            Const RETRIES As Integer = 20
            Const WAIT_BETWEEN_RETRIES_IN_MS As Integer = 3000
            Dim retryCount As Integer = 0
            Dim successful As Boolean = False

            ' Logging is initialised first so that every bind failure below goes to the configured
            ' log file.
            Call ApplicationLog.InitialiseLogging(ApplicationLog.LogOutputType.ToLogFile, _oracleOPIParameters.LogFile, True, ApplicationLog.LogFileSeverity.All, 26, True, False, True)

            _httpListenerParams = New HttpListenerParameters
            _httpListenerParams.Prefix = _oracleOPIParameters.Prefix
            _httpListenerParams.ClientCertificateEnabled = _oracleOPIParameters.ClientCertificateEnabled

            '---We keep on trying to bind to the required socket (prefix) until we have succeeeded or we have exceeded the max number of retries.
            '---This ensures that the start-up is synchronous
            While Not successful And retryCount < RETRIES

                Try

                    ' Each attempt builds a fresh listener with ProcessRequest as its request
                    ' handler. successful is set only when StartServer returns without throwing.
                    _httpListener = New HttpSSLListener(_httpListenerParams, AddressOf ProcessRequest)
                    Call _httpListener.StartServer()
                    successful = True

                Catch ex As Exception

                    Call ApplicationLog.LogException(ex, 0, New ErrorInfo)

                    '---Wait a few seconds before trying again
                    Threading.Thread.Sleep(WAIT_BETWEEN_RETRIES_IN_MS)

                    ' The count is raised after the wait, so the last failure also sleeps. At
                    ' worst that is 20 attempts × 3000 ms = 60 seconds of waiting, plus the time
                    ' spent binding.
                    retryCount = retryCount + 1
                    If retryCount = RETRIES Then
                        ' After this message the While condition fails and the method returns
                        ' without raising anything to the caller.
                        Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Debug, TextUtils.Concatenate("Giving up attempting to bind to ", _oracleOPIParameters.Prefix), 0)
                    End If

                End Try

            End While

        Catch ex As Exception

            ' Catches failures outside the retry loop, such as errors while initialising logging
            ' or reading the parameters.
            Call ApplicationLog.LogException(ex, 0, New ErrorInfo)

        End Try


    End Sub

    Public Sub StopHTTPListener()


        Try

            ' If StartHTTPListener never created a listener, the NullReferenceException that
            ' follows is logged here and not rethrown.
            Call _httpListener.StopServer()

        Catch ex As Exception

            Call ApplicationLog.LogException(ex, 0, New ErrorInfo)

        End Try

    End Sub

    ''' <summary>
    ''' Reads straight through to the listener with no Try, so it throws if no listener has been
    ''' created yet.
    ''' </summary>
    Public ReadOnly Property IsTransactionInProgress() As Boolean
        Get


            Return _httpListener.IsTransactionInProgress

        End Get
    End Property

End Class

''' <summary>
''' Payment request shape that XmlSerializer fills from the body. It needs the implicit
''' parameterless constructor and public read/write properties, and each property maps to a child
''' element of the same name.
''' </summary>
Public Class TransactionRequest

    ''' <summary>
    ''' Fields start as "" because XmlSerializer leaves a member at its initial value when its
    ''' element is missing. Absent fields therefore read as "" rather than Nothing.
    ''' </summary>
    Private _sequenceNo As String = ""
    Private _transType As String = ""
    ''' <summary>
    ''' Amounts are kept as text; nothing in this class parses or checks their format.
    ''' </summary>
    Private _transAmount As String = ""
    Private _otherAmount As String = ""
    Private _transCurrency As String = ""
    Private _transToken As String = ""
    Private _issuerId As String = ""
    Private _pan As String = ""
    Private _expiryDate As String = ""
    Private _taxAmount As String = ""
    Private _originalRRN As String = ""
    Private _transDateTime As String = ""
    Private _originalType As String = ""
    Private _originalTime As String = ""
    Private _cardPresent As String = ""
    Private _partialAuthFlag As String = ""
    Private _saf As String = ""
    Private _siteId = ""
    Private _wsNo As String = ""
    Private _operator As String = ""
    Private _guestNo As String = ""
    Private _chargeInfo As String = ""
    Private _industryCode As String = ""
    Private _proxyInfo As String = ""
    Private _posInfo As String = ""
    Private _tipAmount As String = ""
    ''' <summary>
    ''' This is the only field without an initializer, so it stays Nothing when its element is
    ''' absent. XmlSerializer omits a Nothing string when writing.
    ''' </summary>
    Private _newIncrementalAuth As String

    Public Property SequenceNo() As String

        Get
            Return _sequenceNo
        End Get


        Set(ByVal value As String)
            _sequenceNo = value
        End Set


    End Property


    Public Property TransType() As String

        Get
            Return _transType
        End Get


        Set(ByVal value As String)
            _transType = value
        End Set


    End Property


    Public Property TransAmount() As String

        Get
            Return _transAmount
        End Get


        Set(ByVal value As String)
            _transAmount = value
        End Set


    End Property


    Public Property OtherAmount() As String

        Get
            Return _otherAmount
        End Get


        Set(ByVal value As String)
            _otherAmount = value
        End Set


    End Property


    Public Property TransCurrency() As String

        Get
            Return _transCurrency
        End Get


        Set(ByVal value As String)
            _transCurrency = value
        End Set


    End Property


    Public Property TransToken() As String

        Get
            Return _transToken
        End Get


        Set(ByVal value As String)
            _transToken = value
        End Set


    End Property


    Public Property IssuerId() As String

        Get
            Return _issuerId
        End Get


        Set(ByVal value As String)
            _issuerId = value
        End Set


    End Property


    Public Property PAN() As String

        Get
            Return _pan
        End Get


        Set(ByVal value As String)
            _pan = value
        End Set


    End Property


    Public Property ExpiryDate() As String

        Get
            Return _expiryDate
        End Get


        Set(ByVal value As String)
            _expiryDate = value
        End Set


    End Property


    Public Property TaxAmount() As String

        Get
            Return _taxAmount
        End Get


        Set(ByVal value As String)
            _taxAmount = value
        End Set


    End Property


    Public Property OriginalRRN() As String

        Get
            Return _originalRRN
        End Get


        Set(ByVal value As String)
            _originalRRN = value
        End Set


    End Property


    Public Property TransDateTime() As String

        Get
            Return _transDateTime
        End Get


        Set(ByVal value As String)
            _transDateTime = value
        End Set


    End Property


    Public Property OriginalType() As String

        Get
            Return _originalType
        End Get


        Set(ByVal value As String)
            _originalType = value
        End Set


    End Property


    Public Property OriginalTime() As String

        Get
            Return _originalTime
        End Get


        Set(ByVal value As String)
            _originalTime = value
        End Set


    End Property


    Public Property CardPresent() As String

        Get
            Return _cardPresent
        End Get


        Set(ByVal value As String)
            _cardPresent = value
        End Set


    End Property


    Public Property PartialAuthFlag() As String

        Get
            Return _partialAuthFlag
        End Get


        Set(ByVal value As String)
            _partialAuthFlag = value
        End Set


    End Property


    Public Property SAF() As String

        Get
            Return _saf
        End Get


        Set(ByVal value As String)
            _saf = value
        End Set


    End Property


    Public Property SiteId() As String

        Get
            Return _siteId
        End Get


        Set(ByVal value As String)
            _siteId = value
        End Set


    End Property


    Public Property WSNo() As String

        Get
            Return _wsNo
        End Get


        Set(ByVal value As String)
            _wsNo = value
        End Set


    End Property

    ''' <summary>
    ''' The brackets are needed because Operator is a Visual Basic keyword; the serialized element
    ''' name is still Operator.
    ''' </summary>
    Public Property [Operator]() As String

        Get
            Return _operator
        End Get


        Set(ByVal value As String)
            _operator = value
        End Set


    End Property


    Public Property GuestNo() As String

        Get
            Return _guestNo
        End Get


        Set(ByVal value As String)
            _guestNo = value
        End Set


    End Property


    Public Property ChargeInfo() As String

        Get
            Return _chargeInfo
        End Get


        Set(ByVal value As String)
            _chargeInfo = value
        End Set


    End Property


    Public Property IndustryCode() As String

        Get
            Return _industryCode
        End Get


        Set(ByVal value As String)
            _industryCode = value
        End Set


    End Property


    Public Property ProxyInfo() As String

        Get
            Return _proxyInfo
        End Get


        Set(ByVal value As String)
            _proxyInfo = value
        End Set


    End Property


    Public Property POSInfo() As String

        Get
            Return _posInfo
        End Get


        Set(ByVal value As String)
            _posInfo = value
        End Set


    End Property


    Public Property TipAmount() As String

        Get
            Return _tipAmount
        End Get


        Set(ByVal value As String)
            _tipAmount = value
        End Set


    End Property

    ''' <summary>
    ''' Unlike the other properties, this one returns Nothing rather than "" when the body did not
    ''' include the element.
    ''' </summary>
    Public Property NewIncrementalAuth() As String

        Get
            Return _newIncrementalAuth
        End Get


        Set(ByVal value As String)
            _newIncrementalAuth = value
        End Set


    End Property


End Class
