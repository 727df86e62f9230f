Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Newtonsoft.Json
Imports System.IO
Imports System.Windows.Forms
Imports System.Security

''' <summary>
''' Implementation of the transaction processing for the CloudPayRouter system.
''' </summary>
Public Class CloudPayRouterProcessor
    Implements PayRouter.ITransactionProcessor

#Region " Private Declarations "
    ''' <summary>
    ''' Returned as a live reference by ErrorInformation. All four response mappers set its
    ''' ErrorMessage to "TRANSACTION ABORTED" when the service answers with response code "C". It is
    ''' also handed to the logger with the null-argument and empty-argument messages of the public
    ''' entry points.
    ''' </summary>
    Private _errorInfo As New Common.ErrorInfo
    ''' <summary>
    ''' Every use is guarded by a Nothing check. While it stays Nothing, SetRemoveCardStatusToError
    ''' has no effect and GetStatusMessage returns an empty string.
    ''' </summary>
    Private _session As PrClient.PRClientSession

    ''' <summary>
    ''' Set by LoginClient and cleared by LogoutClient. No entry point that sends a request checks
    ''' it, so authorise, cancel, confirm and inquiry calls go out whatever its value.
    ''' </summary>
    Private _loggedIn As Boolean
    ''' <summary>
    ''' Only its folder matters: LoadCloudPayRouterConfiguration looks for the fixed JSON file name
    ''' in the directory part of this path.
    ''' </summary>
    Private _configurationFile As String = ""
    ''' <summary>
    ''' Exposed unchanged through NextActionToPerform, starting as NoActionDefined.
    ''' </summary>
    Private _performAction As PayRouter.PayRouterProcessor.PerformAction = PayRouter.PayRouterProcessor.PerformAction.NoActionDefined

    ''' <summary>
    ''' When True, GetStatusMessage writes a node to both the Start and End XML files. The
    ''' constructors create those two files before any other field is stored.
    ''' </summary>
    Private _logXmlTransaction As Boolean = False
    ''' <summary>
    ''' Created only when XML logging is requested, so every use has to stay behind a test of
    ''' _logXmlTransaction, as in GetStatusMessage.
    ''' </summary>
    Private _xmlTransactionInfoParameters As PayRouter.XMLTransactionInfoParameters = Nothing
    ''' <summary>
    ''' Full paths of the pair of XML log files. They are built once per instance from the caller's
    ''' file name plus one shared timestamp.
    ''' </summary>
    Private _pathAndFileNameStart As String = ""
    Private _pathAndFileNameEnd As String = ""
    ''' <summary>
    ''' These two locale fields are filled only by SetLocale.
    ''' </summary>
    Private _merchantLanguageCode As String = ""
    Private _prLocaleId As String = ""
    ''' <summary>
    ''' These four flags are copied unchanged into the TargetTerminal of every payment request by
    ''' BuildPayRequestTargetTerminal. Cancel, complete and inquiry requests do not carry them.
    ''' </summary>
    Private _allowDcc As Boolean = False
    Private _allowCashback As Boolean = False
    Private _allowGratuity As Boolean = False
    Private _allowDonation As Boolean = False
    ''' <summary>
    ''' Supplies the endpoint, user name, password, timeout, retry count, terminal name, protocol
    ''' version and receipt compression flag. Once a constructor finishes it is not Nothing, because
    ''' a failed load is replaced by a default instance.
    ''' </summary>
    Private _cloudPayRouterConfiguration As CloudPayRouterConfiguration

#End Region

#Region "Transaction Types"
    ''' <summary>
    ''' Sale transaction 
    ''' </summary>
    Public Const TT_SALE As String = "A"
    ''' <summary>
    '''  SaleWithCash transaction 
    ''' </summary>
    Public Const TT_SWC As String = "B"
    ''' <summary>
    '''  CashAdvance transaction 
    ''' </summary>
    Public Const TT_CASHADV As String = "C"
    ''' <summary>
    '''  PreAuth transaction 
    ''' </summary>
    Public Const TT_PREAUTH As String = "D"
    ''' <summary>
    '''  FinalSale transaction 
    ''' </summary>
    Public Const TT_FINALSALE As String = "E"
    ''' <summary>
    '''  Refund transaction 
    ''' </summary>
    Public Const TT_REFUND As String = "F"
    ''' <summary>
    '''  Cheque Auth transaction 
    ''' </summary>
    Public Const TT_CHEQUEAUTH As String = "G"
    ''' <summary>
    '''  PreAuthRefund transaction 
    ''' </summary>
    Public Const TT_PREAUTHREFUND As String = "N"
    ''' <summary>
    '''  FinalRefund transaction 
    ''' </summary>
    Public Const TT_FINALREFUND As String = "O"
    ''' <summary>
    '''  Gratuity transaction
    ''' </summary>
    Public Const TT_GRATUITY As String = "Q"
    ''' <summary>
    '''  Cancel Sale transaction 
    ''' </summary>
    Public Const TT_CANCELSALE As String = "H"
    ''' <summary>
    '''  Cancel Sale With Cash transaction 
    ''' </summary>
    Public Const TT_CANCELSALEWCASH As String = "I"
    ''' <summary>
    '''  Cancel Cash Advance transaction 
    ''' </summary>
    Public Const TT_CANCELCASHADV As String = "J"
    ''' <summary>
    '''  Cancel Chque Auth transaction 
    ''' </summary>
    Public Const TT_CANCELCHEQUEAUTH As String = "K"
    ''' <summary>
    '''  Cancel Refund transaction 
    ''' </summary>
    Public Const TT_CANCELREFUND As String = "L"
    ''' <summary>
    '''  Cancel PreAuth Sale transaction 
    ''' </summary>
    Public Const TT_CANCELPREAUTHSALE As String = "M"
    ''' <summary>
    '''  Cancel PreAuth Refund transaction 
    ''' </summary>
    Public Const TT_CANCELPREAUTHREFUND As String = "P"
    ''' <summary>
    '''  PAYMENT transaction 
    ''' </summary>
    Public Const TT_PAYMENT As String = "Y"
    ''' <summary>
    '''  Cancel PAYMENT transaction 
    ''' </summary>
    Public Const TT_CANCELPAYMENT As String = "Z"
    ''' <summary>
    '''  PreAuth Part transaction 
    ''' </summary>
    Public Const TT_PREAUTHPARTIAL As String = "!"
    ''' <summary>
    '''  FinalSaleAdvise transaction 
    ''' </summary>
    Public Const TT_FINALSALEADVISE As String = "$"
    ''' <summary>
    '''  Cancel PreAuth Part Sale transaction 
    ''' </summary>
    Public Const TT_CANCELPREAUTHPARTIAL As String = "M"
    ''' <summary>
    '''  Cancel FinalSaleAdvise transaction 
    ''' </summary>
    Public Const TT_CANCELFINALSALEADVISE As String = "H"
    ''' <summary>
    '''  Account Verification transaction
    ''' </summary>
    Public Const TT_ACCOUNTVERIFICATION As String = "V"

#End Region

    ''' <summary>
    ''' Initialises values used by the class.
    ''' </summary>
    ''' <param name="configurationFile">PathAndFileName of a configuration file. The file
    ''' CloudPayRouterConfiguration.json is loaded from the same folder.</param>
    Public Sub New(configurationFile As String, logXmlTransaction As Boolean, logXmlTransactionFile As String, allowDcc As Boolean,
                   allowGratuity As Boolean, allowCashback As Boolean,
                   allowDonation As Boolean, logFileName As String)
        ' Or and And evaluate both sides, but each side is only a Nothing test, so this check
        ' behaves as intended. When it fails, no field is assigned, yet configuration loading
        ' below still runs with _configurationFile left empty.
        If configurationFile Is Nothing Or (logXmlTransaction = True And logXmlTransactionFile Is Nothing) Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error,
                                      "Null value(s) passed", 0, New Common.ErrorInfo)
        Else
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Debug, "logXmlTransaction = " + logXmlTransaction.ToString, 0, Nothing)
            _logXmlTransaction = logXmlTransaction
            If _logXmlTransaction Then
                ' The time is captured once so that the Start and End names carry identical
                ' timestamp text down to milliseconds. Reading DateTime.Now twice could give the
                ' pair different suffixes.
                Dim dateOfNow As DateTime = DateTime.Now
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Debug, "logXmlTransactionFile = " + logXmlTransactionFile, 0, Nothing)
                _xmlTransactionInfoParameters = New PayRouter.XMLTransactionInfoParameters
                ' Start and end files share one timestamp, so a pair can be matched. For example,
                ' "trans.xml" becomes "transStart_<timestamp>.xml". A name not ending in ".xml"
                ' gets it first, so the two files never share a path.
                If Not logXmlTransactionFile.EndsWith(".xml") Then logXmlTransactionFile &= ".xml"
                ' Insert puts the text just before the last ".xml". EndsWith and LastIndexOf are
                ' case-sensitive, so "trace.XML" is first extended to "trace.XML.xml" and then
                ' becomes "trace.XMLStart_<timestamp>.xml".
                _pathAndFileNameStart = logXmlTransactionFile.Insert(logXmlTransactionFile.LastIndexOf(".xml"), "Start_" & dateOfNow.ToString("dd-MMM-yyyy_HH-mm-ss-fff"))
                _xmlTransactionInfoParameters.CreateXmlFileForTransactionInfoParameters(_pathAndFileNameStart)
                _pathAndFileNameEnd = logXmlTransactionFile.Insert(logXmlTransactionFile.LastIndexOf(".xml"), "End_" & dateOfNow.ToString("dd-MMM-yyyy_HH-mm-ss-fff"))
                _xmlTransactionInfoParameters.CreateXmlFileForTransactionInfoParameters(_pathAndFileNameEnd)
            End If

            _configurationFile = configurationFile
            _allowDonation = allowDonation
            _allowCashback = allowCashback
            _allowDcc = allowDcc
            _allowGratuity = allowGratuity

        End If

        ' Logging is started before the configuration load, so that the load's debug and error
        ' lines go to logFileName. The Log calls above this point run before this initialisation,
        ' and the other constructor does not make this call at all.
        Common.ApplicationLog.InitialiseLogging(Common.ApplicationLog.LogOutputType.File,
            logFileName, True, Common.ApplicationLog.LogFileSeverity.All, 26,
            True, False, True, 1048576, True)
        ' A non-zero result means the JSON was missing, unreadable or not parsed. A fresh default
        ' CloudPayRouterConfiguration then replaces whatever the load left behind, which may be
        ' Nothing, and no Guardian password is read.
        If LoadCloudPayRouterConfiguration() <> 0 Then
            _cloudPayRouterConfiguration = New CloudPayRouterConfiguration()

        Else
            ' On success the JSON supplies every setting except the password. The password is
            ' overwritten with the decrypted RetailCloudPassword from the Guardian configuration,
            ' and GetPayRouterResponse sends it in the Basic authorization header.
            Dim config As New GuardianConfiguration.GuardianConfig()
            ' The two-argument If returns the app setting unless it is Nothing. A missing
            ' "defaultdrive" key therefore falls back to "C:\", while an empty setting value is
            ' kept as it is.
            Dim defaultDrive As String = If(System.Configuration.ConfigurationManager.AppSettings("defaultdrive"), "C:\")
            GuardianConfiguration.GuardianConfigConstants.LoadGuardianConfig(config, defaultDrive)
            _cloudPayRouterConfiguration.Password = GuardianConfiguration.EncryptionUtils.DecryptPassword(config.ServerConfig.RetailCloudPassword)
        End If


    End Sub

    ''' <summary>
    ''' Performs the same steps as the constructor above, except that it does not initialise file
    ''' logging before loading the configuration.
    ''' </summary>
    Public Sub New(configurationFile As String, logXmlTransaction As Boolean, logXmlTransactionFile As String, allowDcc As Boolean,
                   allowGratuity As Boolean, allowCashback As Boolean,
                   allowDonation As Boolean)
        If configurationFile Is Nothing Or (logXmlTransaction = True And logXmlTransactionFile Is Nothing) Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error,
                                      "Null value(s) passed", 0, New Common.ErrorInfo)
        Else
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Debug, "logXmlTransaction = " + logXmlTransaction.ToString, 0, Nothing)
            _logXmlTransaction = logXmlTransaction
            If _logXmlTransaction Then
                Dim dateOfNow As DateTime = DateTime.Now
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Debug, "logXmlTransactionFile = " + logXmlTransactionFile, 0, Nothing)
                _xmlTransactionInfoParameters = New PayRouter.XMLTransactionInfoParameters
                If Not logXmlTransactionFile.EndsWith(".xml") Then logXmlTransactionFile &= ".xml"
                _pathAndFileNameStart = logXmlTransactionFile.Insert(logXmlTransactionFile.LastIndexOf(".xml"), "Start_" & dateOfNow.ToString("dd-MMM-yyyy_HH-mm-ss-fff"))
                _xmlTransactionInfoParameters.CreateXmlFileForTransactionInfoParameters(_pathAndFileNameStart)
                _pathAndFileNameEnd = logXmlTransactionFile.Insert(logXmlTransactionFile.LastIndexOf(".xml"), "End_" & dateOfNow.ToString("dd-MMM-yyyy_HH-mm-ss-fff"))
                _xmlTransactionInfoParameters.CreateXmlFileForTransactionInfoParameters(_pathAndFileNameEnd)
            End If

            _configurationFile = configurationFile
            _allowDonation = allowDonation
            _allowCashback = allowCashback
            _allowDcc = allowDcc
            _allowGratuity = allowGratuity

        End If

        ' As in the other constructor, a failed load gives default settings and a successful load
        ' gets its password from the Guardian configuration.
        If LoadCloudPayRouterConfiguration() <> 0 Then
            _cloudPayRouterConfiguration = New CloudPayRouterConfiguration()

        Else
            Dim config As New GuardianConfiguration.GuardianConfig()
            Dim defaultDrive As String = If(System.Configuration.ConfigurationManager.AppSettings("defaultdrive"), "C:\")
            GuardianConfiguration.GuardianConfigConstants.LoadGuardianConfig(config, defaultDrive)
            _cloudPayRouterConfiguration.Password = GuardianConfiguration.EncryptionUtils.DecryptPassword(config.ServerConfig.RetailCloudPassword)
        End If


    End Sub

    ''' <summary>
    ''' This gets the configuration information for the selected terminal.
    ''' </summary>
    ''' <returns>0 for success or non zero for failure</returns>
    Public Function LoadCloudPayRouterConfiguration() As Integer
        ' Stays -1 unless the file is found and parsed. The constructors only test the result for
        ' non-zero.
        Dim returnValue As Integer = -1

        Try
            Dim fsys As New Common.FileSystem
            ' Only the folder part of _configurationFile is used; the JSON file name itself is
            ' fixed.
            Dim pathOfFile As String = Common.FileSystem.ExtractPathFromFile(_configurationFile)
            Dim configurationFileName As String = "CloudPayRouterConfiguration.json"

            ' And evaluates both operands, so DoesFolderExist is called even when pathOfFile is
            ' empty. Any exception it throws is caught below and the method returns -1.
            If Not String.IsNullOrEmpty(pathOfFile) And fsys.DoesFolderExist(pathOfFile) Then

                configurationFileName = Common.FileSystem.Combine(pathOfFile, configurationFileName)
                If fsys.DoesFileExist(configurationFileName) Then
                    Dim configurationContent As String = System.IO.File.ReadAllText(configurationFileName)
                    ' Json.NET fills only the members present in the file; missing ones keep the
                    ' defaults of CloudPayRouterConfiguration. If the content deserialises to
                    ' Nothing, for example an empty file, the log line below throws. The catch
                    ' then logs it and -1 is returned with the field left Nothing, which the
                    ' constructor replaces.
                    _cloudPayRouterConfiguration = JsonConvert.DeserializeObject(Of CloudPayRouterConfiguration)(configurationContent)
                    Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Debug, $"_cloudPayRouterConfiguration.RequestTimeout: {_cloudPayRouterConfiguration.RequestTimeout}", 0)
                    returnValue = 0
                End If

            End If

        Catch ex As Exception
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, ex.ToString(), 0)
        End Try

        Return returnValue
    End Function

#Region "0. Properties"

    ''' <summary>
    ''' Both accessors throw NotImplementedException, so callers must not touch this property on
    ''' this processor.
    ''' </summary>
    Public Property TerminalInstructionTrigger As String Implements PayRouter.ITransactionProcessor.TerminalInstructionTrigger
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' Returns the field itself rather than a copy. A caller holding it therefore sees later
    ''' changes, such as the aborted message written by the response mappers.
    ''' </summary>
    Public ReadOnly Property ErrorInformation() As Common.ErrorInfo Implements PayRouter.ITransactionProcessor.ErrorInformation
        Get
            Return _errorInfo
        End Get
    End Property

    ''' <summary>
    ''' Throws on every read, so callers must not query password expiry through this processor.
    ''' </summary>
    Public ReadOnly Property IsPasswordExpired() As Boolean Implements PayRouter.ITransactionProcessor.IsPasswordExpired
        Get
            Throw New NotImplementedException
        End Get
    End Property

    ''' <summary>
    ''' Returns the action that should be performed in response to a message.
    ''' </summary>
    Public ReadOnly Property NextActionToPerform() As PayRouter.PayRouterProcessor.PerformAction Implements PayRouter.ITransactionProcessor.NextActionToPerform
        Get
            Return _performAction
        End Get
    End Property

    ''' <summary>
    ''' Returns whether the client is logged in
    ''' </summary>
    Public ReadOnly Property LoggedIn() As Boolean Implements PayRouter.ITransactionProcessor.LoggedIn
        Get
            Return _loggedIn
        End Get
    End Property

    ''' <summary>
    ''' Required to tell the processor that the remove card message has timed out. This
    ''' ensures that a future login is not prevented.
    ''' </summary>
    Public Sub SetRemoveCardStatusToError() Implements PayRouter.ITransactionProcessor.SetRemoveCardStatusToError
        ' Forwards the call only when a session object exists; otherwise it has no effect.
        If _session IsNot Nothing Then
            _session.SetRemoveCardStatusToError()
        End If
    End Sub

    ''' <summary>
    ''' Stores both values as given, with no validation.
    ''' </summary>
    Public Sub SetLocale(languageCode As String, prLocaleId As String) Implements PayRouter.ITransactionProcessor.SetLocale
        _merchantLanguageCode = languageCode
        _prLocaleId = prLocaleId
    End Sub

#End Region

#Region "1 & 2. Logging In & Reset PIN Block"

    ''' <summary>
    ''' Marks the client as logged in and reports success without contacting the service or checking
    ''' the arguments. Cloud requests authenticate with the configured user name and password, not
    ''' with these.
    ''' </summary>
    Public Function LoginClient(merchantId As String, clientId As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, Optional disableDcc As Boolean = False) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.LoginClient
        _loggedIn = True
        Return Common.MethodReturnCodes.MethodReturnCode.MrcSuccess
    End Function

    ''' <summary>
    ''' The SecureString overload behaves the same way: the password is not read, and the call
    ''' always succeeds.
    ''' </summary>
    Public Function LoginClient(merchantId As String, clientId As String, password As System.Security.SecureString, ByRef connectionInfo As PayRouter.ConnectionInfo, Optional disableDcc As Boolean = False) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.LoginClient
        _loggedIn = True
        Return Common.MethodReturnCodes.MethodReturnCode.MrcSuccess
    End Function
    ''' <summary>
    ''' Only clears the logged-in flag and returns success; no request is sent.
    ''' </summary>
    Public Function LogoutClient(Optional sendRemoveCardRequest As Boolean = False) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.LogoutClient
        _loggedIn = False
        Return Common.MethodReturnCodes.MethodReturnCode.MrcSuccess
    End Function

    ''' <summary>
    ''' This is not used and will be obsoleted.
    ''' </summary>
    Public Function ResetChipAndPinDevice() As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.ResetChipAndPinDevice
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' This method is not used and will be obsoleted.
    ''' </summary>
    Public Function ChangePassword(merchantId As String, clientId As String, currentSecPass As SecureString, newSecurePass As SecureString, ByRef connectionInfo As PayRouter.ConnectionInfo) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.ChangePassword
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' This method is not used and will be obsoleted.
    ''' </summary>
    Public Function GetClientPrivilege(privilege As PayRouter.PayRouterProcessor.LoginPrivilege) As Boolean Implements PayRouter.ITransactionProcessor.GetClientPrivilege
        Throw New NotImplementedException
    End Function

#End Region

    Public Function CardEnquiry(merchantid As String, clientid As String, password As String,
                                ByRef connectionInfo As PayRouter.ConnectionInfo,
                                ByRef transactionInfo As TransactionData.TransactionInfo,
                                ByRef currencyInfo As TransactionData.CurrencyInfo,
                                Optional dccLookup As Boolean = False,
                                Optional validateCurrencies As Boolean = False,
                                Optional getCustomerCountryCode As Boolean = False,
                                Optional getEntryOnPed As Boolean = True) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.CardEnquiry
        ' Card enquiry is not offered by this processor, so any call fails with an exception
        ' rather than a return code.
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Generic POST helper shared by the four cloud operations: T is the request root and U is the
    ''' reply root. It returns 0 only after an HTTP 200 whose body was deserialised into
    ''' payRouterResponse. Any other outcome returns 1 and leaves payRouterResponse as the caller
    ''' passed it. Every exception is logged and caught, so failure is reported only through the
    ''' return value.
    ''' </summary>
    Private Function GetPayRouterResponse(Of T, U)(payrouterRequest As T, ByRef payRouterResponse As U) As Integer
        ' 1 means failure, and only the OK branch changes it. Retries stop as soon as OK is seen,
        ' so a later pass cannot undo a success.
        Dim returnValue As Integer = 1
        ' Counts finished attempts, including the first one, and is compared with RetryCount after
        ' each attempt.
        Dim retry As Integer = 0
        Dim KeepRetry As Boolean = False
        Try


            ' Do...Loop While tests at the bottom, so at least one request is sent even when
            ' RetryCount is 0 or negative.
            Do

                Try
                    ' Lets the Windows Forms message loop handle pending events before each
                    ' attempt. The .Result calls below block the calling thread until the reply
                    ' arrives or the timeout expires.
                    Application.DoEvents()
                    ' A new HttpClient for each attempt means the headers and timeout below are
                    ' set afresh every time. Using disposes it at the end of the attempt,
                    ' including when an exception is thrown.
                    Using client As HttpClient = New HttpClient()
                    ' A malformed or missing CloudEndPoint throws here. The general catch handles
                    ' it like a network failure and retries.
                    Dim uri As New Uri(_cloudPayRouterConfiguration.CloudEndPoint)

                    ' Basic authentication: the user name and password are joined by a colon,
                    ' encoded as UTF-8 and then as Base64. For user "pos" and password "pw", the
                    ' header value becomes "Basic cG9zOnB3".
                    Dim base64authorization As String = Convert.ToBase64String(Encoding.UTF8.GetBytes(Common.TextUtils.Concatenate(_cloudPayRouterConfiguration.UserName, ":", _cloudPayRouterConfiguration.Password)))

                    client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                    client.DefaultRequestHeaders.Add("Authorization", Common.TextUtils.Concatenate("Basic ", base64authorization))
                    ' This serialisation is only for the debug log; CreateHttpContent serialises
                    ' the request again for the body. Both happen after any earlier pass has
                    ' incremented Attempt, so the log and the body show the same attempt number.
                    Dim payrouterContent As String = JsonConvert.SerializeObject(payrouterRequest, MicrosoftDateFormatSettings)
                    Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Debug, Common.TextUtils.Concatenate("Request:", payrouterContent), 0)


                    ' RequestTimeout is read as whole seconds, so a value of 30 gives a 30-second
                    ' limit. A request that runs longer fails on .Result and is retried by the
                    ' general catch. HttpClient rejects a zero value when the timeout is assigned,
                    ' and that exception also goes to the general catch.
                    client.Timeout = New TimeSpan(0, 0, _cloudPayRouterConfiguration.RequestTimeout)
                    ' .Result blocks until the POST completes, and a failure arrives wrapped in an
                    ' AggregateException. So it is the general Exception catch, not the
                    ' WebException or HttpRequestException catch, that normally handles it. All
                    ' three catches set KeepRetry, so the result is the same.
                    Using response As HttpResponseMessage = client.PostAsync(uri.ToString(), CreateHttpContent(Of T)(payrouterRequest)).Result

                    ' Only 502, 503 and 504 ask for a retry. A 400, a 500 or any other non-200
                    ' status ends the loop at once with a return value of 1. The response body is
                    ' logged in every branch.
                    Select Case response.StatusCode
                        Case HttpStatusCode.OK
                            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Debug, $"response.StatusCode:{response.StatusCode.ToString()}", 0)
                            Dim result As String = response.Content.ReadAsStringAsync().Result
                            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Debug, Common.TextUtils.Concatenate("Response:", result), 0)
                            ' If Json.NET throws on the body, returnValue has not yet been set to
                            ' 0. The general catch then retries as if the request had failed, and
                            ' the service receives the same request again with a higher Attempt.
                            payRouterResponse = JsonConvert.DeserializeObject(Of U)(result)
                            returnValue = 0
                            KeepRetry = False
                        Case HttpStatusCode.BadRequest
                            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, $"response.StatusCode:{response.StatusCode.ToString()}", 0)
                            Dim result As String = response.Content.ReadAsStringAsync().Result
                            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Debug, result, 0)
                            KeepRetry = False
                        Case HttpStatusCode.InternalServerError
                            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, $"response.StatusCode:{response.StatusCode.ToString()}", 0)
                            Dim result As String = response.Content.ReadAsStringAsync().Result
                            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Debug, result, 0)
                            KeepRetry = False
                        Case HttpStatusCode.BadGateway, HttpStatusCode.ServiceUnavailable, HttpStatusCode.GatewayTimeout
                            'Retry
                            KeepRetry = True
                            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, $"response.StatusCode:{response.StatusCode.ToString()}", 0)
                            Dim result As String = response.Content.ReadAsStringAsync().Result
                            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Debug, result, 0)
                        Case Else
                            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, $"response.StatusCode:{response.StatusCode.ToString()}", 0)
                            Dim result As String = response.Content.ReadAsStringAsync().Result
                            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Debug, result, 0)
                            KeepRetry = False
                    End Select
                    End Using
                    End Using
                Catch ex As Net.WebException
                    Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, ex.ToString(), 0)
                    ' Every exception type leads to a retry, including failures that come from
                    ' local setup rather than from the network.
                    KeepRetry = True
                Catch ex As Net.Http.HttpRequestException
                    Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, ex.ToString(), 0)
                    KeepRetry = True
                Catch ex As Exception
                    Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, ex.ToString(), 0)
                    KeepRetry = True
                End Try

                ' Each request root keeps its Attempt counter in its own header, so the generic
                ' request is matched by its runtime type and cast to reach that header. A retry
                ' keeps the same ClientTransactionReference and ClientDateTime; only Attempt
                ' changes, counting 1, 2, 3.
                If KeepRetry Then
                    ' A request root type not listed here is resent with its Attempt unchanged.
                    Select Case GetType(T)
                        Case GetType(PaymentRequestRoot)
                            ' The cast goes through Object to reach the concrete root type from
                            ' the generic parameter.
                            CType(CType(payrouterRequest, Object), PaymentRequestRoot).PaymentRequest.Header.Attempt += 1
                        Case GetType(CancelPaymentRequestRoot)
                            CType(CType(payrouterRequest, Object), CancelPaymentRequestRoot).CancelPaymentRequest.Header.Attempt += 1
                        Case GetType(CompletePaymentRequestRoot)
                            CType(CType(payrouterRequest, Object), CompletePaymentRequestRoot).CompletePaymentRequest.Header.Attempt += 1
                        Case GetType(PaymentInquiryRequestRoot)
                            CType(CType(payrouterRequest, Object), PaymentInquiryRequestRoot).PaymentInquiryRequest.Header.Attempt += 1

                    End Select
                End If
                ' Loop condition below: with RetryCount 3 and three 503 replies, attempts 1, 2 and
                ' 3 are sent, retry reaches 3, and the method returns 1. With RetryCount 1, only a
                ' single request is ever sent.
                retry += 1

            Loop While retry < _cloudPayRouterConfiguration.RetryCount And KeepRetry
        Catch ex As Exception
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, ex.ToString(), 0)
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Sends a payment request built from transactionInfo and then fills transactionInfo from the
    ''' reply. The request is built only from merchantid, clientid, transactionInfo and the
    ''' configuration; password, connectionInfo and the optional flags are not read beyond the
    ''' Nothing check.
    ''' </summary>
    Public Function AuthoriseTransaction(merchantid As String, clientid As String, password As String,
                                         ByRef connectionInfo As PayRouter.ConnectionInfo,
                                         ByRef transactionInfo As TransactionData.TransactionInfo,
                                         Optional autoConfirmTransaction As Boolean = False,
                                         Optional proessAsPinBypass As Boolean = False,
                                         Optional allowPinBypass As Boolean = False,
                                         Optional convertoToSaveRequest As Boolean = False) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.AuthoriseTransaction

        Dim returnValue As Common.MethodReturnCodes.MethodReturnCode = Common.MethodReturnCodes.MethodReturnCode.MrcGeneralError ' Assume failure.

        ' Or evaluates all four tests. Only merchantid is checked for being empty, so empty
        ' clientid or password strings still go on to the service.
        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error,
                "Null value(s) passed", 0, _errorInfo)

        ElseIf merchantid.Length = 0 Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error,
                "Zero length value(s) passed", 0, _errorInfo)
        Else
            ' The builders write into the nested PaymentRequest, Header, Detail and TargetTerminal
            ' members without creating them, so these must already exist after New. If one is
            ' missing, the build step throws inside its own catch and returns 1.
            Dim paymentRequestRoot As New PaymentRequestRoot()
            Dim paymentResponseRoot As New PaymentRequestResponseRoot

            ' A build failure stops before any network call. transactionInfo may already hold the
            ' new GUID and time if the failure came after UpdateTransactionInfoWithHeaderInfo.
            If BuildPaymentRequest(merchantid, clientid, transactionInfo, paymentRequestRoot) <> 0 Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, "Failed in call to BuildPaymentRequest", 0)
                returnValue = Common.MethodReturnCodes.MethodReturnCode.MrcGeneralError
            ElseIf GetPayRouterResponse(Of PaymentRequestRoot, PaymentRequestResponseRoot)(paymentRequestRoot, paymentResponseRoot) <> 0 Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, "Failed in GetPaymentResponse", 0)
                returnValue = Common.MethodReturnCodes.MethodReturnCode.MrcGeneralError
            Else
                ' The mapper returns 0 for declined and referred replies, so those count as
                ' MrcSuccess, and the caller reads the outcome from CurrentTransactionState. Only
                ' error and aborted states give MrcGeneralError here, and the state test tells
                ' them apart for the log.
                If UpdateTransactionInfoBasedOnPaymentReponse(transactionInfo, paymentResponseRoot) <> 0 Then
                    If transactionInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.TransactionAborted Then
                        Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, "Transaction is cancelled", 0)
                    ElseIf transactionInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.TransactionError Then
                        Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, "Error occured in processing a transaction", 0)
                    Else
                        Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, "Failed in UpdateTransactionInfoBasedOnPaymentReponse see detail in exception ", 0)
                    End If
                    returnValue = Common.MethodReturnCodes.MethodReturnCode.MrcGeneralError
                Else

                    returnValue = Common.MethodReturnCodes.MethodReturnCode.MrcSuccess

                End If
            End If

        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Fills the header for a new payment. The POS id comes from the configured TerminalName, while
    ''' the terminal that takes the card is named by clientid in TargetTerminal; the clientid
    ''' parameter is not written to the header.
    ''' </summary>
    Private Sub BuildPaymentHeader(ByRef messageHeader As MessageHeader, merchantid As String, clientid As String, attempt As Integer)

        messageHeader.Attempt = attempt
        ' Local time with its UTC offset, shaped like "...T14:05:09+01:00".
        ' UpdateTransactionInfoWithHeaderInfo stores this string as TransactionDateTime, and
        ' cancel and complete requests later send it back as OriginalClientDateTime.
        messageHeader.ClientDateTime = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:sszzz")
        messageHeader.MerchantId = merchantid
        messageHeader.PosID = _cloudPayRouterConfiguration.TerminalName
        messageHeader.ProtocolVersion = _cloudPayRouterConfiguration.CloudProtocolVersion
        ' Each call of this builder creates a new GUID, so every payment gets a distinct
        ' reference. Retries reuse the header, and therefore the same GUID.
        messageHeader.ClientTransactionReference = Guid.NewGuid().ToString()

    End Sub
    ''' <summary>
    ''' Returns 0 when all four steps finish. Any exception, for example from a missing nested
    ''' object, is logged and gives 1.
    ''' </summary>
    Private Function BuildPaymentRequest(merchantid As String, clientid As String, ByRef transactionInfo As TransactionData.TransactionInfo, ByRef paymentRequestRoot As PaymentRequestRoot) As Integer
        Dim returnValue As Integer = 1
        Try


            BuildPaymentHeader(paymentRequestRoot.PaymentRequest.Header, merchantid, clientid, 1)
            ' Must follow the header build: it copies the header's new GUID and client time into
            ' transactionInfo, where later complete, cancel and inquiry requests find them.
            UpdateTransactionInfoWithHeaderInfo(transactionInfo, paymentRequestRoot.PaymentRequest.Header)
            BuildPaymentRequestDetail(paymentRequestRoot.PaymentRequest.Detail, transactionInfo)
            BuildPayRequestTargetTerminal(paymentRequestRoot.PaymentRequest.TargetTerminal, clientid)
            returnValue = 0
        Catch ex As Exception
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, ex.ToString(), 0)
        End Try

        Return returnValue

    End Function

    ''' <summary>
    ''' A two-step mapping: the TransactionInfo type is first turned into a PrClient transaction
    ''' type, and then into the one-letter code sent to the cloud. Gratuity and FinalSaleAdvice both
    ''' end as TT_FINALSALE ("E"), and PreAuthorisation and PreAuthPartial both end as TT_PREAUTH
    ''' ("D").
    ''' </summary>
    Private Sub BuildPaymentRequestDetail(ByRef paymentRequestDetail As PaymentRequestDetails, transactionInfo As TransactionData.TransactionInfo)
        Dim PRCtranstype As PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES
        ' A transaction type with no case here leaves PRCtranstype at the enum's zero value.
        Select Case transactionInfo.TransType
            Case TransactionData.TransactionInfo.TransactionType.CashAdvance
                PRCtranstype = PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PR_TT_CASHADV

            Case TransactionData.TransactionInfo.TransactionType.ChequeAuthorisation
                PRCtranstype = PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PR_TT_CHEQUEAUTH

            Case TransactionData.TransactionInfo.TransactionType.FinalSaleAdvice
                PRCtranstype = PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PR_TT_FINAL_SALE

            Case TransactionData.TransactionInfo.TransactionType.Gratuity
                PRCtranstype = PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PR_TT_GRATUITY

            Case TransactionData.TransactionInfo.TransactionType.PreAuthRefund
                PRCtranstype = PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PR_TT_PREAUTHREFUND

            Case TransactionData.TransactionInfo.TransactionType.PreAuthorisation
                PRCtranstype = PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PR_TT_PREAUTH

            Case TransactionData.TransactionInfo.TransactionType.PreAuthPartial
                PRCtranstype = PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PR_TT_PREAUTHPARTIAL

            Case TransactionData.TransactionInfo.TransactionType.Refund
                PRCtranstype = PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PR_TT_REFUND

            Case TransactionData.TransactionInfo.TransactionType.Sale
                PRCtranstype = PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PR_TT_SALE

            Case TransactionData.TransactionInfo.TransactionType.SaleWithCash
                PRCtranstype = PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PR_TT_SWC

            Case TransactionData.TransactionInfo.TransactionType.AccountVerification
                PRCtranstype = PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PR_TT_ACCOUNTVERIFICATION
        End Select
        Select Case PRCtranstype
            Case PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PR_TT_SALE
                paymentRequestDetail.TransactionType = TT_SALE
            Case PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PR_TT_SWC
                paymentRequestDetail.TransactionType = TT_SWC
            Case PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PR_TT_CASHADV
                paymentRequestDetail.TransactionType = TT_CASHADV
            Case PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PR_TT_FINAL_SALE, PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PR_TT_GRATUITY
                paymentRequestDetail.TransactionType = TT_FINALSALE
            Case PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PR_TT_PREAUTH, PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PR_TT_PREAUTHPARTIAL
                paymentRequestDetail.TransactionType = TT_PREAUTH
            Case PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PR_TT_PREAUTHREFUND
                paymentRequestDetail.TransactionType = TT_PREAUTHREFUND
            Case PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PR_TT_REFUND
                paymentRequestDetail.TransactionType = TT_REFUND
            Case PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PR_TT_ACCOUNTVERIFICATION
                paymentRequestDetail.TransactionType = TT_ACCOUNTVERIFICATION
        End Select


        ' The amount sent is the sum of the sale, cashback, gratuity and donation amounts after
        ' conversion by Common.TextUtils; for 1000, 500, 0 and 100 the request carries 1600. The
        ' payment mapper later writes separate TransactionAmount, CashAmount, GratuityAmount and
        ' DonationAmount values from the reply over these fields.
        paymentRequestDetail.TransactionAmount = (Common.TextUtils.ConvertToInt(transactionInfo.TransactionAmount) + Common.TextUtils.ConvertToInt(transactionInfo.CashAmount) + Common.TextUtils.ConvertToInt(transactionInfo.GratuityAmount) + Common.TextUtils.ConvertToLong(transactionInfo.DonationAmount))
        paymentRequestDetail.TransactionCurrency = transactionInfo.CurrencyCode
        ' ReferenceText1 goes out as ReferenceData, and the payment mapper overwrites the same
        ' field with the ReferenceData from the reply.
        paymentRequestDetail.ReferenceData = transactionInfo.ReferenceText1

    End Sub

    ''' <summary>
    ''' Records on the transaction the values that later requests use to find it. The configured
    ''' receipt compression flag is copied onto it as well.
    ''' </summary>
    Private Sub UpdateTransactionInfoWithHeaderInfo(ByRef transactionInfo As TransactionData.TransactionInfo, Header As MessageHeader)
        ' This GUID is what BuildCompleteRequestDetail sends as OriginalClientReference, and what
        ' BuildPaymentInquiryRequest falls back to when no RRN is known.
        transactionInfo.CloudClientTransactionReferenceGuid = Header.ClientTransactionReference
        transactionInfo.IsReceiptDataCompressed = _cloudPayRouterConfiguration.IsReceiptDataCompressed
        transactionInfo.TransactionDateTime = Header.ClientDateTime
    End Sub
    ''' <summary>
    ''' clientid names the terminal that should take the card, and the allow flags come from the
    ''' constructor arguments.
    ''' </summary>
    Private Sub BuildPayRequestTargetTerminal(ByRef targetTerminal As TargetTerminal, clientid As String)
        targetTerminal.TerminalName = clientid
        targetTerminal.AllowDcc = _allowDcc
        targetTerminal.AllowCashback = _allowCashback
        targetTerminal.AllowGratuity = _allowGratuity
        targetTerminal.AllowCharityDonation = _allowDonation
    End Sub
    ''' <summary>
    ''' Unlike the cancel, complete and inquiry mappers, this one has no Try block. An exception
    ''' here, for example from a missing reply section, propagates out of AuthoriseTransaction to
    ''' its caller.
    ''' </summary>
    Private Function UpdateTransactionInfoBasedOnPaymentReponse(ByRef transactionInfo As TransactionData.TransactionInfo, paymentResponseRoot As PaymentRequestResponseRoot) As Integer
        ' 1 signals that the reply reported an error or an abort; it becomes 0 at the end for any
        ' other state.
        Dim returnValue As Integer = 1
        ' Cleared so that a following ReceiptData call returns success without an inquiry; the
        ' cancel mapper sets this flag instead.
        transactionInfo.IsPaymentEnquiryRequired = False
        ' If turns a Nothing AuthCode into "" before Trim is called, so a missing code gives an
        ' empty string instead of an exception.
        transactionInfo.AuthorisationCode = If(paymentResponseRoot.PaymentResponse.Detail.AuthCode, "").Trim()

        ' VB string comparison treats Nothing as equal to "", so a missing AvsResponse also
        ' selects AvsNoResult. Any other letter leaves AvsCheckResult unchanged.
        Select Case paymentResponseRoot.PaymentResponse.Detail.AvsResponse
            Case "M"
                transactionInfo.AvsCheckResult = TransactionData.TransactionInfo.AvsResult.AvsMatch

            Case "N"
                transactionInfo.AvsCheckResult = TransactionData.TransactionInfo.AvsResult.AvsNoMatch

            Case "C"
                transactionInfo.AvsCheckResult = TransactionData.TransactionInfo.AvsResult.AvsNoAlgorithm

            Case "P"
                transactionInfo.AvsCheckResult = TransactionData.TransactionInfo.AvsResult.AvsNotPerfomed

            Case ""
                transactionInfo.AvsCheckResult = TransactionData.TransactionInfo.AvsResult.AvsNoResult

        End Select

        ' Cashback, donation and, further down, gratuity are taken from the reply and replace the
        ' values the request was built from.
        transactionInfo.CashAmount = paymentResponseRoot.PaymentResponse.Detail.CashbackAmount
        transactionInfo.DonationAmount = paymentResponseRoot.PaymentResponse.Detail.CharityDonationAmount

        ' "P" and "S" both map to CVM_PIN, and "N" and "F" both map to CVM_NONE. Unknown or
        ' missing codes give CVM_UNKNOWN.
        Select Case paymentResponseRoot.PaymentResponse.Detail.CustomerVerification
            Case "P"
                transactionInfo.CustomerVerificationMethod = TransactionData.TransactionInfo.CustomerVerification.CVM_PIN
            Case "N", "F"
                transactionInfo.CustomerVerificationMethod = TransactionData.TransactionInfo.CustomerVerification.CVM_NONE
            Case "S"
                transactionInfo.CustomerVerificationMethod = TransactionData.TransactionInfo.CustomerVerification.CVM_PIN
            Case "B"
                transactionInfo.CustomerVerificationMethod = TransactionData.TransactionInfo.CustomerVerification.CVM_SIGNATURE
            Case "X"
                transactionInfo.CustomerVerificationMethod = TransactionData.TransactionInfo.CustomerVerification.CVM_UNKNOWN
            Case "D"
                transactionInfo.CustomerVerificationMethod = TransactionData.TransactionInfo.CustomerVerification.CVM_CDCVM
            Case Else
                transactionInfo.CustomerVerificationMethod = TransactionData.TransactionInfo.CustomerVerification.CVM_UNKNOWN

        End Select

        transactionInfo.Cv2AvsMessage = paymentResponseRoot.PaymentResponse.Detail.Cv2AvsMessage

        ' Unlike AVS, a missing or unknown CV2 code still sets a value, Cv2NotProcessed, rather
        ' than keeping the old one.
        Select Case paymentResponseRoot.PaymentResponse.Detail.Cv2Response
            Case "1"
                transactionInfo.Cv2CheckResult = TransactionData.TransactionInfo.Cv2Result.Cv2Match

            Case "2"
                transactionInfo.Cv2CheckResult = TransactionData.TransactionInfo.Cv2Result.Cv2NoMatch

            Case "3"
                transactionInfo.Cv2CheckResult = TransactionData.TransactionInfo.Cv2Result.Cv2NoAlgorithm

            Case Else
                transactionInfo.Cv2CheckResult = TransactionData.TransactionInfo.Cv2Result.Cv2NotProcessed

        End Select

        ' An unrecognised or missing mode keeps the DataEntry value that transactionInfo already
        ' had.
        Select Case paymentResponseRoot.PaymentResponse.Detail.DataEntryMode
            Case "K"
                transactionInfo.DataEntry = TransactionData.TransactionInfo.DataEntryType.DET_KEYED

            Case "S"
                transactionInfo.DataEntry = TransactionData.TransactionInfo.DataEntryType.DET_SWIPED

            Case "C"
                transactionInfo.DataEntry = TransactionData.TransactionInfo.DataEntryType.DET_CONTACTLESS

            Case "D"
                transactionInfo.DataEntry = TransactionData.TransactionInfo.DataEntryType.DET_CHIP_AND_PIN
            Case Else
                'Do nothing
        End Select

        ' Only "3" counts as accepted. DccAccepted then decides below whether the DCC values are
        ' applied.
        Select Case paymentResponseRoot.PaymentResponse.Detail.DccStatus
            Case "3"
                transactionInfo.DccAccepted = True
            Case Else
                transactionInfo.DccAccepted = False
        End Select

        transactionInfo.GratuityAmount = paymentResponseRoot.PaymentResponse.Detail.GratuityAmount
        transactionInfo.MerchantNumber = paymentResponseRoot.PaymentResponse.Detail.MerchantNumber
        transactionInfo.ReferenceText1 = paymentResponseRoot.PaymentResponse.Detail.ReferenceData


        ' An unrecognised or missing code leaves CurrentTransactionState as it was before the
        ' call. The return value at the end then depends on that earlier state.
        Select Case paymentResponseRoot.PaymentResponse.Detail.ResponseCode
            Case "A"
                transactionInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.TransactionApproved
            Case "D"
                transactionInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.TransactionDeclined
            Case "R"
                transactionInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.TransactionReferred
            Case "C"
                transactionInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.TransactionAborted
                _errorInfo.ErrorMessage = "TRANSACTION ABORTED"
            Case "E"
                transactionInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.TransactionError
        End Select

        transactionInfo.AuthorisationMessage = paymentResponseRoot.PaymentResponse.Detail.ResponseMessage
        transactionInfo.TerminalId = paymentResponseRoot.PaymentResponse.Detail.TerminalId
        ' These overwrite the request values, so a later cancel or complete sends the service's
        ' TransactionAmount as OriginalTransactionAmount.
        transactionInfo.TransactionAmount = paymentResponseRoot.PaymentResponse.Detail.TransactionAmount
        transactionInfo.CurrencyCode = paymentResponseRoot.PaymentResponse.Detail.TransactionCurrency

        Select Case paymentResponseRoot.PaymentResponse.Detail.TransactionMode
            Case "M"
                transactionInfo.TransMode = TransactionData.TransactionInfo.TransactionMode.TM_MANUAL
            Case "P"
                transactionInfo.TransMode = TransactionData.TransactionInfo.TransactionMode.TM_PED
            Case "C"
                transactionInfo.TransMode = TransactionData.TransactionInfo.TransactionMode.TM_CONTACTLESS
            Case "E"
                transactionInfo.TransMode = TransactionData.TransactionInfo.TransactionMode.TM_EMBEDDED
        End Select


        ' BuildCancelPaymentRequest requires this RRN and BuildPaymentInquiryRequest prefers it.
        ' If the reply leaves it empty, a later cancel fails before anything is sent.
        transactionInfo.MerchantReferenceNumber = paymentResponseRoot.PaymentResponse.Detail.TransactionRRN

        ' CustomerReceipt and CustomerRenderedReceipt both receive the customer receipt, while the
        ' merchant receipt goes only into MerchantRenderedReceipt.
        transactionInfo.CustomerReceipt = paymentResponseRoot.PaymentResponse.ReceiptData.CustomerReceipt
        transactionInfo.CustomerRenderedReceipt = paymentResponseRoot.PaymentResponse.ReceiptData.CustomerReceipt
        transactionInfo.MerchantRenderedReceipt = paymentResponseRoot.PaymentResponse.ReceiptData.MerchantReceipt


        ' DccAcceptance is read only when DccStatus was "3". The two empty strings fill
        ' SetDccValues parameters for which this reply has no value.
        If transactionInfo.DccAccepted Then

            transactionInfo.SetDccValues(paymentResponseRoot.PaymentResponse.DccAcceptance.DccCurrencyCode, paymentResponseRoot.PaymentResponse.DccAcceptance.DccExchangeRate,
                                         paymentResponseRoot.PaymentResponse.DccAcceptance.DccAmount, paymentResponseRoot.PaymentResponse.DccAcceptance.DccCurrencyExponent,
                                         "", "", paymentResponseRoot.PaymentResponse.DccAcceptance.DccGratuityAmount)
        End If

        ' Both comparisons are evaluated. The result is 0 for approved, declined, referred or any
        ' other state except error and aborted.
        If transactionInfo.CurrentTransactionState <> TransactionData.TransactionInfo.TransactionState.TransactionError And
            transactionInfo.CurrentTransactionState <> TransactionData.TransactionInfo.TransactionState.TransactionAborted Then
            returnValue = 0
        End If

        Return returnValue

    End Function


    ''' <summary>
    ''' Builds a new settings object on every read, so callers cannot change a shared instance. With
    ''' these settings, DateTime members serialise in the \/Date(...)\/ form.
    ''' </summary>
    Protected Shared ReadOnly Property MicrosoftDateFormatSettings() As JsonSerializerSettings
        Get
            Return New JsonSerializerSettings() With {.DateFormatHandling = DateFormatHandling.MicrosoftDateFormat}
        End Get
    End Property

    ''' <summary>
    ''' Uses the same settings as the logged copy in GetPayRouterResponse, so the logged JSON
    ''' matches the body text. The body is sent as UTF-8 with content type application/json.
    ''' </summary>
    Protected Function CreateHttpContent(Of T)(content As T) As HttpContent
        Return New StringContent(JsonConvert.SerializeObject(content, MicrosoftDateFormatSettings), Encoding.UTF8, "application/json")
    End Function

    Public Function AuthoriseTaxfreeTransaction(merchantid As String, clientid As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, ByRef transactionInfo As TransactionData.TransactionInfo) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.AuthoriseTaxfreeTransaction
        Throw New NotImplementedException()
    End Function

    Public Function VoiceAuthoriseTransaction(merchantid As String, clientid As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, ByRef transactionInfo As TransactionData.TransactionInfo) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.VoiceAuthoriseTransaction
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Cancels an earlier payment, identified by its RRN. ownerClientId, password and
    ''' connectionInfo take no part in the request.
    ''' </summary>
    Public Function CancelTransaction(merchantid As String, clientid As String, password As String,
                                      ByRef connectionInfo As PayRouter.ConnectionInfo,
                                      ByRef transactionInfo As TransactionData.TransactionInfo,
                                      Optional ownerClientId As String = "") As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.CancelTransaction
        Dim returnValue As Common.MethodReturnCodes.MethodReturnCode = Common.MethodReturnCodes.MethodReturnCode.MrcGeneralError ' Assume failure.

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error,
                "Null value(s) passed", 0, _errorInfo)

        ElseIf merchantid.Length = 0 Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error,
                "Zero length value(s) passed", 0, _errorInfo)
        Else
            Dim cancelPaymentRequestRoot As New CancelPaymentRequestRoot
            Dim cancelPaymentResponseRoot As New CancelPaymentResponseRoot

            ' Fails before anything is sent when transactionInfo has no MerchantReferenceNumber,
            ' because the cancel is addressed by RRN only.
            If BuildCancelPaymentRequest(merchantid, clientid, transactionInfo, cancelPaymentRequestRoot) <> 0 Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, "Failed building Cancel Payment request", 0, _errorInfo)
                returnValue = Common.MethodReturnCodes.MethodReturnCode.MrcGeneralError
            ElseIf GetPayRouterResponse(Of CancelPaymentRequestRoot, CancelPaymentResponseRoot)(cancelPaymentRequestRoot, cancelPaymentResponseRoot) <> 0 Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, "Failed building Cancel Payment request", 0, _errorInfo)
                returnValue = Common.MethodReturnCodes.MethodReturnCode.MrcGeneralError
            Else
                ' The cancel mapper returns 0 for any reply it can read, including declined or
                ' aborted ones. MrcSuccess here therefore means only that a reply was received and
                ' mapped; CurrentTransactionState holds the outcome.
                If UpdateTransactionInfoBasedOnCancelPaymentResponse(transactionInfo, cancelPaymentResponseRoot) <> 0 Then
                    returnValue = Common.MethodReturnCodes.MethodReturnCode.MrcGeneralError
                Else

                    returnValue = Common.MethodReturnCodes.MethodReturnCode.MrcSuccess

                End If
            End If

        End If

        Return returnValue
    End Function
    ''' <summary>
    ''' Unlike the payment mapper, this sets IsPaymentEnquiryRequired. The next ReceiptData call
    ''' therefore runs a payment inquiry that refreshes the transaction and its receipts from the
    ''' service.
    ''' </summary>
    Private Function UpdateTransactionInfoBasedOnCancelPaymentResponse(transactionInfo As TransactionData.TransactionInfo, cancelPaymentResponseRoot As CancelPaymentResponseRoot) As Integer
        Dim returnValue As Integer = 1
        transactionInfo.IsPaymentEnquiryRequired = True

        Try

            ' Uses the same response-code table as the other mappers; an unknown code keeps the
            ' previous state.
            Select Case cancelPaymentResponseRoot.CancelPaymentResponse.Detail.ResponseCode
                Case "A"
                    transactionInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.TransactionApproved
                Case "D"
                    transactionInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.TransactionDeclined
                Case "R"
                    transactionInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.TransactionReferred
                Case "C"
                    transactionInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.TransactionAborted
                    _errorInfo.ErrorMessage = "TRANSACTION ABORTED"
                Case "E"
                    transactionInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.TransactionError
            End Select

            transactionInfo.AuthorisationMessage = cancelPaymentResponseRoot.CancelPaymentResponse.Detail.ResponseMessage
            transactionInfo.CustomerReceipt = cancelPaymentResponseRoot.CancelPaymentResponse.ReceiptData.CustomerReceipt
            transactionInfo.CustomerRenderedReceipt = cancelPaymentResponseRoot.CancelPaymentResponse.ReceiptData.CustomerReceipt
            transactionInfo.MerchantRenderedReceipt = cancelPaymentResponseRoot.CancelPaymentResponse.ReceiptData.MerchantReceipt
            transactionInfo.IsReceiptDataCompressed = _cloudPayRouterConfiguration.IsReceiptDataCompressed

            ' Reached only if every field access succeeded. A reply missing Detail or ReceiptData
            ' throws, is logged, and gives 1.
            returnValue = 0
        Catch ex As Exception
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, ex.ToString(), 0)
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' The cancel quotes the original client time and amount that authorisation or an inquiry left
    ''' on transactionInfo, together with the RRN.
    ''' </summary>
    Private Function BuildCancelPaymentRequest(merchantid As String, clientid As String, transactionInfo As TransactionData.TransactionInfo, ByRef cancelPaymentRequestRoot As CancelPaymentRequestRoot) As Integer
        Dim returnValue As Integer = 1
        Try
            ' Builds a header with Attempt 1 and a fresh GUID, so the cancel has its own reference
            ' instead of reusing the payment's.
            BuildPaymentMessageHeader(cancelPaymentRequestRoot.CancelPaymentRequest.Header, merchantid, 1)

            cancelPaymentRequestRoot.CancelPaymentRequest.Detail.OriginalClientDateTime = transactionInfo.TransactionDateTime
            cancelPaymentRequestRoot.CancelPaymentRequest.Detail.OriginalTransactionAmount = transactionInfo.TransactionAmount

            ' OriginalClientReference is set to Nothing, so the RRN alone identifies the
            ' transaction being cancelled.
            If Not String.IsNullOrEmpty(transactionInfo.MerchantReferenceNumber) Then
                cancelPaymentRequestRoot.CancelPaymentRequest.Detail.OriginalClientReference = Nothing
                cancelPaymentRequestRoot.CancelPaymentRequest.Detail.TransactionRRN = transactionInfo.MerchantReferenceNumber
            Else
                ' This Return inside the Try exits with 1 and skips the TargetTerminal assignment;
                ' no exception is involved.
                Return returnValue
            End If

            cancelPaymentRequestRoot.CancelPaymentRequest.TargetTerminal.TerminalName = clientid
            returnValue = 0
        Catch ex As Exception
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, ex.ToString(), 0)
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Reports the processor as online without any test.
    ''' </summary>
    Public Function InOfflineMode() As Boolean Implements PayRouter.ITransactionProcessor.InOfflineMode
        Return False
    End Function

    Public Function CancelTaxFreeTransaction(merchantid As String, clientid As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, ByRef transactionInfo As TransactionData.TransactionInfo) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.CancelTaxFreeTransaction
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Sends a complete-payment request that confirms, reverses or voids an earlier payment,
    ''' depending on confirmType. ownerClientId, password and connectionInfo are not part of the
    ''' request.
    ''' </summary>
    Public Function ConfirmTransaction(merchantid As String, clientid As String, password As String, ownerClientId As String, ByRef connectionInfo As PayRouter.ConnectionInfo, ByRef transactionInfo As TransactionData.TransactionInfo, confirmType As PayRouter.PayRouterProcessor.ConfirmationType) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.ConfirmTransaction
        Dim returnValue As Common.MethodReturnCodes.MethodReturnCode = Common.MethodReturnCodes.MethodReturnCode.MrcGeneralError ' Assume failure.

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error,
                "Null value(s) passed", 0, _errorInfo)

        ElseIf merchantid.Length = 0 Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error,
                "Zero length value(s) passed", 0, _errorInfo)
        Else
            Dim completePaymentRoot As New CompletePaymentRequestRoot()
            Dim completePaymentResponseRoot As New CompletePaymentResponseRoot()

            If BuildCompletePaymentRequest(merchantid, clientid, transactionInfo, completePaymentRoot, confirmType) <> 0 Then
                returnValue = Common.MethodReturnCodes.MethodReturnCode.MrcGeneralError
            ElseIf GetPayRouterResponse(Of CompletePaymentRequestRoot, CompletePaymentResponseRoot)(completePaymentRoot, completePaymentResponseRoot) <> 0 Then
                returnValue = Common.MethodReturnCodes.MethodReturnCode.MrcGeneralError
            Else
                ' As with cancel, MrcSuccess means the reply was mapped; the confirmed, declined
                ' or aborted outcome is in CurrentTransactionState.
                If UpdateTransactionInfoBasedOnCompletePaymentResponse(transactionInfo, completePaymentResponseRoot) <> 0 Then
                    returnValue = Common.MethodReturnCodes.MethodReturnCode.MrcGeneralError
                Else

                    returnValue = Common.MethodReturnCodes.MethodReturnCode.MrcSuccess


                End If
            End If

        End If

        Return returnValue
    End Function
    ''' <summary>
    ''' Maps only the state, the message and the two rendered receipts. Amounts, codes and
    ''' CustomerReceipt keep the values from the authorisation.
    ''' </summary>
    Private Function UpdateTransactionInfoBasedOnCompletePaymentResponse(ByRef transactionInfo As TransactionData.TransactionInfo, completePaymentResponseRoot As CompletePaymentResponseRoot) As Integer
        Dim returnValue As Integer = 1
        ' Cleared so that ReceiptData after a completion does not trigger an inquiry.
        transactionInfo.IsPaymentEnquiryRequired = False
        Try

            Select Case completePaymentResponseRoot.CompletePaymentResponse.Detail.ResponseCode
                Case "A"
                    transactionInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.TransactionApproved
                Case "D"
                    transactionInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.TransactionDeclined
                Case "R"
                    transactionInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.TransactionReferred
                Case "C"
                    transactionInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.TransactionAborted
                    _errorInfo.ErrorMessage = "TRANSACTION ABORTED"
                Case "E"
                    transactionInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.TransactionError
            End Select

            transactionInfo.AuthorisationMessage = completePaymentResponseRoot.CompletePaymentResponse.Detail.ResponseMessage
            transactionInfo.CustomerRenderedReceipt = completePaymentResponseRoot.CompletePaymentResponse.ReceiptData.CustomerReceipt
            transactionInfo.MerchantRenderedReceipt = completePaymentResponseRoot.CompletePaymentResponse.ReceiptData.MerchantReceipt

            returnValue = 0
        Catch ex As Exception
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, ex.ToString(), 0)
        End Try

        Return returnValue
    End Function

    Private Function BuildCompletePaymentRequest(merchantid As String, clientid As String, transactionInfo As TransactionData.TransactionInfo, ByRef completePaymentRoot As CompletePaymentRequestRoot, confirmType As PayRouter.PayRouterProcessor.ConfirmationType) As Integer
        Dim returnValue As Integer = 1
        Try
            ' The complete request gets a new GUID in its own header, while its detail quotes the
            ' original payment's GUID.
            BuildPaymentMessageHeader(completePaymentRoot.CompletePaymentRequest.Header, merchantid, 1)
            BuildCompleteRequestDetail(transactionInfo, completePaymentRoot.CompletePaymentRequest.Detail, confirmType)
            completePaymentRoot.CompletePaymentRequest.TargetTerminal.TerminalName = clientid
            returnValue = 0
        Catch ex As Exception
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, ex.ToString(), 0)
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Identifies the original payment by two values: the client reference GUID stored by
    ''' UpdateTransactionInfoWithHeaderInfo during authorisation, and the RRN from the payment
    ''' reply. Both are sent even when empty, whereas the cancel and inquiry builders use only one
    ''' of them.
    ''' </summary>
    Private Sub BuildCompleteRequestDetail(ByRef transactionInfo As TransactionData.TransactionInfo, ByRef completePaymentRequestDetail As CompletePaymentRequestDetails, confirmType As PayRouter.PayRouterProcessor.ConfirmationType)
        completePaymentRequestDetail.OriginalClientReference = transactionInfo.CloudClientTransactionReferenceGuid
        completePaymentRequestDetail.TransactionRRN = transactionInfo.MerchantReferenceNumber

        ' Reversal maps to "A", VoidTransaction to "D" and Confirmation to "C". Any other
        ' ConfirmationType leaves ConfirmType at its default.
        Select Case confirmType
            Case PayRouter.PayRouterProcessor.ConfirmationType.Reversal
                completePaymentRequestDetail.ConfirmType = "A"
            Case PayRouter.PayRouterProcessor.ConfirmationType.VoidTransaction
                completePaymentRequestDetail.ConfirmType = "D"
            Case PayRouter.PayRouterProcessor.ConfirmationType.Confirmation
                completePaymentRequestDetail.ConfirmType = "C"
        End Select

        ' The voice authorisation code is sent only when AuthSource is V. Trim throws if
        ' AuthorisationCode is Nothing, and BuildCompletePaymentRequest's catch turns that into a
        ' return of 1.
        If transactionInfo.AuthSource = TransactionData.TransactionInfo.AuthorisationSource.V Then
            completePaymentRequestDetail.VoiceAuthCode = transactionInfo.AuthorisationCode.Trim
        End If

        ' These send back the client time captured at authorisation and the TransactionAmount
        ' taken from the payment reply.
        completePaymentRequestDetail.OriginalClientDateTime = transactionInfo.TransactionDateTime
        completePaymentRequestDetail.OriginalTransactionAmount = transactionInfo.TransactionAmount


    End Sub

    ''' <summary>
    ''' Does the same work as BuildPaymentHeader, but for the PaymentMessageHeader type used by
    ''' cancel, complete and inquiry requests. Each call creates a new GUID and local time for the
    ''' header.
    ''' </summary>
    Private Sub BuildPaymentMessageHeader(ByRef Header As PaymentMessageHeader, merchantid As String, attempt As Integer)

        Header.Attempt = attempt
        Header.ClientDateTime = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:sszzz")
        Header.MerchantId = merchantid
        Header.PosID = _cloudPayRouterConfiguration.TerminalName
        Header.ProtocolVersion = _cloudPayRouterConfiguration.CloudProtocolVersion
        Header.ClientTransactionReference = Guid.NewGuid().ToString()

    End Sub

    Public Function TokenAction(merchantid As String, clientid As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, ByRef transactionInfo As TransactionData.TransactionInfo) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.TokenAction
        Throw New NotImplementedException()

    End Function

    Public Function ValidateTaxfreeProductInformation(merchantid As String, clientid As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, ByRef transactionInfo As TransactionData.TransactionInfo) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.ValidateTaxfreeProductInformation
        Throw New NotImplementedException()
    End Function

    Public Function UpdateTaxfreeProductFile(merchantid As String, clientid As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, serviceProvider As Integer, tfsMerchantID As String, tfsClientID As String) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.UpdateTaxfreeProductFile
        Throw New NotImplementedException()
    End Function

    Public Function ValidateTaxfreeToken(merchantid As String, clientid As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, tokenType As PrClient.PRClientTfsSave.PRTFSSAVE_TOKENTYPE, tokenValue As String, tfsMerchantID As String, tfsClientID As String) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.ValidateTaxfreeToken
        Throw New NotImplementedException()
    End Function

    Public Function TaxfreeElligibility(merchantid As String, clientid As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, ByRef transactionInfo As TransactionData.TransactionInfo) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.TaxfreeElligibility
        Throw New NotImplementedException()
    End Function

    Public Function StartTransaction(merchantid As String, clientid As String, password As String, languageCode As String, ByRef connectionInfo As PayRouter.ConnectionInfo, ByRef transactionInfo As TransactionData.TransactionInfo, ByRef tillInformation As TransactionData.TillInformation) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.StartTransaction
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Queries the service only when a previous step flagged the transaction, as the cancel mapper
    ''' does. Otherwise it returns success without a request, and the receipts already on
    ''' transactionInfo stand.
    ''' </summary>
    Public Function ReceiptData(merchantid As String, clientid As String, password As String, languageCode As String, ByRef connectionInfo As PayRouter.ConnectionInfo, ByRef transactionInfo As TransactionData.TransactionInfo, ByRef tillInformation As TransactionData.TillInformation, printMerchantHeader As Boolean, printCustomerHeader As Boolean, duplicateReceipt As Boolean) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.ReceiptData
        Dim returnValue As Common.MethodReturnCodes.MethodReturnCode
        If transactionInfo.IsPaymentEnquiryRequired Then
            ' Stored on transactionInfo because BuildPaymentInquiryRequest reads the duplicate
            ' flag from there.
            transactionInfo.DuplicateReceipt = duplicateReceipt
            ' A new CurrencyInfo is passed only to pass ReceiptInfo's Nothing check; ReceiptInfo
            ' does not read it otherwise. owningClient is given as "".
            returnValue = ReceiptInfo(merchantid, clientid, password, "", connectionInfo, transactionInfo, New TransactionData.CurrencyInfo, False)
        Else
            returnValue = Common.MethodReturnCodes.MethodReturnCode.MrcSuccess
        End If
        Return returnValue
    End Function

    Public Function CheckPaymentStatus(merchantid As String, clientid As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, ByRef paymentInfo As TransactionData.PaymentInfo) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.CheckPaymentStatus
        Throw New NotImplementedException()
    End Function

    Public Function PaymentAction(merchantid As String, clientid As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, ByRef paymentInfo As TransactionData.PaymentInfo) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.PaymentAction
        Throw New NotImplementedException()
    End Function

    Public Function DccEnquiry(merchantid As String, clientid As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, ByRef transactionInfo As TransactionData.TransactionInfo) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.DccEnquiry
        Throw New NotImplementedException()
    End Function

    Public Function TaxFreeRefundDataEnquiry(merchantid As String, clientid As String, password As String, refundIdentifier As Integer, ByRef connectionInfo As PayRouter.ConnectionInfo, ByRef transactionInfo As TransactionData.TransactionInfo) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.TaxFreeRefundDataEnquiry
        Throw New NotImplementedException()
    End Function

    Public Function TaxFreeFormNumberInfo(merchantid As String, clientid As String, password As String, ownerClientid As String, ByRef connectionInfo As PayRouter.ConnectionInfo, ByRef transactionInfo As TransactionData.TransactionInfo) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.TaxFreeFormNumberInfo
        Throw New NotImplementedException()
    End Function

    Public Function TaxFreeConfirmation(merchantid As String, clientid As String, password As String, ownerClientid As String, ByRef connectionInfo As PayRouter.ConnectionInfo, ByRef transactionInfo As TransactionData.TransactionInfo, confirmType As PayRouter.PayRouterProcessor.ConfirmationType) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.TaxFreeConfirmation
        Throw New NotImplementedException()
    End Function

    Public Function GratuityTransaction(merchantid As String, clientid As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, owningClient As String, transactionReference As Integer, gratuityAmount As Integer, voiceAuthorisationCode As String) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.GratuityTransaction
        Throw New NotImplementedException()
    End Function

    Public Function CloseTransactionBatch(merchantid As String, clientid As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, fuelTransactions As Boolean, ByRef creditCount As Integer, ByRef debitCount As Integer, ByRef creditValue As Integer, ByRef debitValue As Integer) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.CloseTransactionBatch
        Throw New NotImplementedException()
    End Function

    Public Function FuelBalanceEnquiry(merchantid As String, clientid As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, transactionInfo As TransactionData.TransactionInfo, ByRef balanceInfo As TransactionData.FuelBalanceInfo) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.FuelBalanceEnquiry
        Throw New NotImplementedException()
    End Function

    Public Function GiftCardAdmin(merchantid As String, clientid As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, adminFunction As PayRouter.PayRouterProcessor.GiftCardAdminFunction, cardDetails1 As String, cardDetails2 As String, currencyCode As String, amount As Integer, referenceText As String, ByRef responseCode As PayRouter.PayRouterProcessor.GiftCardAdminResponseCode, ByRef availableBalance As Integer) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.GiftCardAdmin
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Queries the service for a stored payment and refreshes transactionInfo from the reply,
    ''' receipts included. It returns MrcSuccess whenever the reply could be mapped, whatever its
    ''' response code.
    ''' </summary>
    Public Function ReceiptInfo(merchantid As String, clientid As String, password As String, owningClient As String, ByRef connectionInfo As PayRouter.ConnectionInfo, ByRef transactionInfo As TransactionData.TransactionInfo, ByRef currencyInfo As TransactionData.CurrencyInfo, validateCurrencies As Boolean) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.ReceiptInfo
        Dim returnValue As Common.MethodReturnCodes.MethodReturnCode = Common.MethodReturnCodes.MethodReturnCode.MrcGeneralError ' Assume failure.

        ' Unlike the other entry points, this one also requires currencyInfo to be non-Nothing.
        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Or currencyInfo Is Nothing Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error,
                "Null value(s) passed", 0, _errorInfo)

        ElseIf merchantid.Length = 0 Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error,
                "Zero length value(s) passed", 0, _errorInfo)
        Else
            Dim paymentInquiryRequestRoot As New PaymentInquiryRequestRoot()
            Dim paymentInquiryResponseRoot As New PaymentInquiryResponseRoot()

            ' Fails before anything is sent when transactionInfo has neither an RRN nor a client
            ' reference GUID.
            If BuildPaymentInquiryRequest(merchantid, clientid, transactionInfo, paymentInquiryRequestRoot) <> 0 Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, "Failed in CloudPayRouterProcessor.BuildPaymentInquiryRequest", 0)
                returnValue = Common.MethodReturnCodes.MethodReturnCode.MrcGeneralError
            ElseIf GetPayRouterResponse(Of PaymentInquiryRequestRoot, PaymentInquiryResponseRoot)(paymentInquiryRequestRoot, paymentInquiryResponseRoot) <> 0 Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, "Failed in GetPaymentInquiryResponse see detail in exception ", 0)
                returnValue = Common.MethodReturnCodes.MethodReturnCode.MrcGeneralError
            ElseIf UpdateTransactionInfoBasedOnPaymentInquiryResponse(transactionInfo, paymentInquiryResponseRoot) <> 0 Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, "Failed in UpdateTransactionInfoBasedOnPaymentReponse see detail in exception ", 0)
                returnValue = Common.MethodReturnCodes.MethodReturnCode.MrcGeneralError
            Else
                returnValue = Common.MethodReturnCodes.MethodReturnCode.MrcSuccess
            End If

        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Mirrors the payment mapper but also restores the reference fields, so a transaction
    ''' refreshed by inquiry can be cancelled or completed afterwards. Unlike the payment mapper, it
    ''' catches its own exceptions and returns 1, and it returns 0 even for error or aborted
    ''' replies.
    ''' </summary>
    Private Function UpdateTransactionInfoBasedOnPaymentInquiryResponse(ByRef transactionInfo As TransactionData.TransactionInfo, paymentInquiryResponseRoot As PaymentInquiryResponseRoot) As Integer
        Dim returnValue As Integer = 1
        Try
            transactionInfo.AuthorisationCode = If(paymentInquiryResponseRoot.PaymentInquiryResponse.Detail.AuthCode, "").Trim()
            transactionInfo.AuthorisationMessage = paymentInquiryResponseRoot.PaymentInquiryResponse.Detail.ResponseMessage

            ' Same AVS rule as the payment mapper: Nothing matches "", and any other letter keeps
            ' the old value.
            Select Case paymentInquiryResponseRoot.PaymentInquiryResponse.Detail.AvsResponse
                Case "M"
                    transactionInfo.AvsCheckResult = TransactionData.TransactionInfo.AvsResult.AvsMatch

                Case "N"
                    transactionInfo.AvsCheckResult = TransactionData.TransactionInfo.AvsResult.AvsNoMatch

                Case "C"
                    transactionInfo.AvsCheckResult = TransactionData.TransactionInfo.AvsResult.AvsNoAlgorithm

                Case "P"
                    transactionInfo.AvsCheckResult = TransactionData.TransactionInfo.AvsResult.AvsNotPerfomed

                Case ""
                    transactionInfo.AvsCheckResult = TransactionData.TransactionInfo.AvsResult.AvsNoResult

            End Select

            ' Amounts from the inquiry replace the local values, as they do in the payment mapper.
            transactionInfo.TransactionAmount = paymentInquiryResponseRoot.PaymentInquiryResponse.Detail.TransactionAmount
            transactionInfo.CurrencyCode = paymentInquiryResponseRoot.PaymentInquiryResponse.Detail.TransactionCurrency
            transactionInfo.CashAmount = paymentInquiryResponseRoot.PaymentInquiryResponse.Detail.CashbackAmount
            transactionInfo.GratuityAmount = paymentInquiryResponseRoot.PaymentInquiryResponse.Detail.GratuityAmount
            transactionInfo.DonationAmount = paymentInquiryResponseRoot.PaymentInquiryResponse.Detail.CharityDonationAmount

            Select Case paymentInquiryResponseRoot.PaymentInquiryResponse.Detail.CustomerVerification
                Case "P"
                    transactionInfo.CustomerVerificationMethod = TransactionData.TransactionInfo.CustomerVerification.CVM_PIN
                Case "N", "F"
                    transactionInfo.CustomerVerificationMethod = TransactionData.TransactionInfo.CustomerVerification.CVM_NONE
                Case "S"
                    transactionInfo.CustomerVerificationMethod = TransactionData.TransactionInfo.CustomerVerification.CVM_PIN
                Case "B"
                    transactionInfo.CustomerVerificationMethod = TransactionData.TransactionInfo.CustomerVerification.CVM_SIGNATURE
                Case "X"
                    transactionInfo.CustomerVerificationMethod = TransactionData.TransactionInfo.CustomerVerification.CVM_UNKNOWN
                Case "D"
                    transactionInfo.CustomerVerificationMethod = TransactionData.TransactionInfo.CustomerVerification.CVM_CDCVM
                Case Else
                    transactionInfo.CustomerVerificationMethod = TransactionData.TransactionInfo.CustomerVerification.CVM_UNKNOWN

            End Select

            transactionInfo.Cv2AvsMessage = paymentInquiryResponseRoot.PaymentInquiryResponse.Detail.Cv2AvsMessage

            Select Case paymentInquiryResponseRoot.PaymentInquiryResponse.Detail.Cv2Response
                Case "1"
                    transactionInfo.Cv2CheckResult = TransactionData.TransactionInfo.Cv2Result.Cv2Match

                Case "2"
                    transactionInfo.Cv2CheckResult = TransactionData.TransactionInfo.Cv2Result.Cv2NoMatch

                Case "3"
                    transactionInfo.Cv2CheckResult = TransactionData.TransactionInfo.Cv2Result.Cv2NoAlgorithm

                Case Else
                    transactionInfo.Cv2CheckResult = TransactionData.TransactionInfo.Cv2Result.Cv2NotProcessed

            End Select

            Select Case paymentInquiryResponseRoot.PaymentInquiryResponse.Detail.DataEntryMode
                Case "K"
                    transactionInfo.DataEntry = TransactionData.TransactionInfo.DataEntryType.DET_KEYED

                Case "S"
                    transactionInfo.DataEntry = TransactionData.TransactionInfo.DataEntryType.DET_SWIPED

                Case "C"
                    transactionInfo.DataEntry = TransactionData.TransactionInfo.DataEntryType.DET_CONTACTLESS

                Case "D"
                    transactionInfo.DataEntry = TransactionData.TransactionInfo.DataEntryType.DET_CHIP_AND_PIN
            End Select

            Select Case paymentInquiryResponseRoot.PaymentInquiryResponse.Detail.DccStatus
                Case "3"
                    transactionInfo.DccAccepted = True
                Case Else
                    transactionInfo.DccAccepted = False
            End Select

            transactionInfo.MerchantNumber = paymentInquiryResponseRoot.PaymentInquiryResponse.Detail.MerchantNumber
            transactionInfo.ReferenceText1 = paymentInquiryResponseRoot.PaymentInquiryResponse.Detail.ReferenceData

            Select Case paymentInquiryResponseRoot.PaymentInquiryResponse.Detail.ResponseCode
                Case "A"
                    transactionInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.TransactionApproved
                Case "D"
                    transactionInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.TransactionDeclined
                Case "R"
                    transactionInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.TransactionReferred
                Case "C"
                    transactionInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.TransactionAborted
                    _errorInfo.ErrorMessage = "TRANSACTION ABORTED"
                Case "E"
                    transactionInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.TransactionError
            End Select

            ' Overwriting the RRN, and below the GUID, with the reply's values points later cancel
            ' and complete requests at the transaction the service reports.
            transactionInfo.MerchantReferenceNumber = paymentInquiryResponseRoot.PaymentInquiryResponse.Detail.TransactionRRN
            transactionInfo.TerminalId = paymentInquiryResponseRoot.PaymentInquiryResponse.Detail.TerminalId

            Select Case paymentInquiryResponseRoot.PaymentInquiryResponse.Detail.TransactionMode
                Case "M"
                    transactionInfo.TransMode = TransactionData.TransactionInfo.TransactionMode.TM_MANUAL
                Case "P"
                    transactionInfo.TransMode = TransactionData.TransactionInfo.TransactionMode.TM_PED
                Case "C"
                    transactionInfo.TransMode = TransactionData.TransactionInfo.TransactionMode.TM_CONTACTLESS
                Case "E"
                    transactionInfo.TransMode = TransactionData.TransactionInfo.TransactionMode.TM_EMBEDDED
            End Select

            transactionInfo.CustomerReceipt = paymentInquiryResponseRoot.PaymentInquiryResponse.ReceiptData.CustomerReceipt
            transactionInfo.CustomerRenderedReceipt = paymentInquiryResponseRoot.PaymentInquiryResponse.ReceiptData.CustomerReceipt
            transactionInfo.MerchantRenderedReceipt = paymentInquiryResponseRoot.PaymentInquiryResponse.ReceiptData.MerchantReceipt
            ' Taken from the reply's Header rather than its Detail. Later cancel and complete
            ' requests send these values back as the original client time and reference.
            transactionInfo.TransactionDateTime = paymentInquiryResponseRoot.PaymentInquiryResponse.Header.ClientDateTime
            transactionInfo.CloudClientTransactionReferenceGuid = paymentInquiryResponseRoot.PaymentInquiryResponse.Header.ClientTransactionReference
            transactionInfo.IsReceiptDataCompressed = _cloudPayRouterConfiguration.IsReceiptDataCompressed

            ' DCC values are applied only when the reply's DccStatus is "3". Otherwise
            ' SetDccValues is not called, and whatever DCC values transactionInfo held stay in
            ' place.
            If transactionInfo.DccAccepted Then

                transactionInfo.SetDccValues(paymentInquiryResponseRoot.PaymentInquiryResponse.DccAcceptance.DccCurrencyCode, paymentInquiryResponseRoot.PaymentInquiryResponse.DccAcceptance.DccExchangeRate,
                                             paymentInquiryResponseRoot.PaymentInquiryResponse.DccAcceptance.DccAmount, paymentInquiryResponseRoot.PaymentInquiryResponse.DccAcceptance.DccCurrencyExponent,
                                             "", "", paymentInquiryResponseRoot.PaymentInquiryResponse.DccAcceptance.DccGratuityAmount)
            End If

            returnValue = 0
        Catch ex As Exception
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, ex.ToString(), 0)
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Chooses how to address the inquiry: by RRN when one exists, otherwise by client reference
    ''' GUID. The field not used is set to Nothing, and the value used is trimmed.
    ''' </summary>
    Private Function BuildPaymentInquiryRequest(merchantid As String, clientid As String, transactionInfo As TransactionData.TransactionInfo, paymentInquiryRequestRoot As PaymentInquiryRequestRoot) As Integer
        Dim returnValue As Integer = 1
        Try
            BuildPaymentMessageHeader(paymentInquiryRequestRoot.PaymentInquiryRequest.Header, merchantid, 1)

            ' Set by ReceiptData when the call comes through it; otherwise it is whatever
            ' transactionInfo already holds.
            paymentInquiryRequestRoot.PaymentInquiryRequest.Detail.DuplicateReceipt = transactionInfo.DuplicateReceipt

            If Not String.IsNullOrEmpty(transactionInfo.MerchantReferenceNumber) Then
                paymentInquiryRequestRoot.PaymentInquiryRequest.Detail.TransactionRRN = transactionInfo.MerchantReferenceNumber.Trim()
                paymentInquiryRequestRoot.PaymentInquiryRequest.Detail.OriginalClientReference = Nothing
            ElseIf Not String.IsNullOrEmpty(transactionInfo.CloudClientTransactionReferenceGuid) Then
                paymentInquiryRequestRoot.PaymentInquiryRequest.Detail.OriginalClientReference = transactionInfo.CloudClientTransactionReferenceGuid.Trim()
                paymentInquiryRequestRoot.PaymentInquiryRequest.Detail.TransactionRRN = Nothing
            Else
                ' With neither reference there is nothing to query, so it returns 1 without
                ' raising an exception.
                Return returnValue
            End If

            returnValue = 0
        Catch ex As Exception
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, ex.ToString(), 0)
        End Try
        Return returnValue
    End Function

    Public Function PreAuthStatus(merchantid As String, clientid As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, ByRef transactionInfo As TransactionData.TransactionInfo, ByRef currencyInfo As TransactionData.CurrencyInfo, validateCurrencies As Boolean, ByRef dccnotAvailable As Boolean) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.PreAuthStatus
        Throw New NotImplementedException()
    End Function

    Public Function FormattedDetailReport(merchantid As String, clientid As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, reportLocation As String, reportName As String, reportClientId As String, transactionStartDate As String, transactionEndDate As String, settledTransactions As Boolean) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.FormattedDetailReport
        Throw New NotImplementedException()
    End Function

    Public Function CsvDetailReport(merchantid As String, clientid As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, reportLocation As String, reportName As String, reportClientId As String, transactionStartDate As String, transactionEndDate As String, settledTransactions As Boolean) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.CsvDetailReport
        Throw New NotImplementedException()
    End Function

    Public Function FuelProductEnquiry(merchantid As String, clientid As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, ByRef transactionInfo As TransactionData.TransactionInfo) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.FuelProductEnquiry
        Throw New NotImplementedException()
    End Function

    Public Function GetCardReaderStatus(merchantid As String, clientid As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, Optional ByRef transactionInfo As TransactionData.TransactionInfo = Nothing) As PayRouter.PayRouterProcessor.CurrentCardReaderStatus Implements PayRouter.ITransactionProcessor.GetCardReaderStatus
        Throw New NotImplementedException()
    End Function

    Public Function GetCv2DataEntry(merchantid As String, clientid As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, minimumLength As Integer, maximumLength As Integer, ByRef transactionInfo As TransactionData.TransactionInfo) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.GetCv2DataEntry
        Throw New NotImplementedException()
    End Function

    Public Function GetExpiryDateEntry(merchantid As String, clientid As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, ByRef transactionInfo As TransactionData.TransactionInfo) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.GetExpiryDateEntry
        Throw New NotImplementedException()
    End Function

    Public Function GetCashbackOnTerminal(merchantid As String, clientid As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, minimumLength As Integer, maximumLength As Integer, maximumValue As Integer, ByRef transactionInfo As TransactionData.TransactionInfo) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.GetCashbackOnTerminal
        Throw New NotImplementedException()
    End Function

    Public Function PedReferral(merchantid As String, clientid As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, ByRef transactionInfo As TransactionData.TransactionInfo, referralPassword As String) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.PedReferral
        Throw New NotImplementedException()
    End Function

    Public Function GetBulkPanTokens(merchantid As String, clientid As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, ByRef tokenInfo As TransactionData.TokenInfo) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.GetBulkPanTokens
        Throw New NotImplementedException()
    End Function

    Public Function BulkCloudPaymentsStatus(merchantid As String, clientid As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, ByRef paymentInfo As TransactionData.PaymentInfo) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.BulkCloudPaymentsStatus
        Throw New NotImplementedException()
    End Function

    Public Function FindTransactionReport(merchantid As String, clientid As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, reportLocation As String, reportName As String, reportClientId As String, transactionStartDate As String, transactionEndDate As String, transactionAmount As Double, firstSixDigits As String, lastFourDigits As String, authCode As String, sRRNCode As String) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.FindTransactionReport
        Throw New NotImplementedException()
    End Function

    Public Function DonationEnquiry(merchantid As String, clientid As String, password As String, ByRef connectionInfo As PayRouter.ConnectionInfo, ByRef transactionInfo As TransactionData.TransactionInfo) As Common.MethodReturnCodes.MethodReturnCode Implements PayRouter.ITransactionProcessor.DonationEnquiry
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Returns "" unless a session exists. With XML logging on, the Start file records the call
    ''' with an empty string before the message is fetched, and the End file records the message
    ''' returned.
    ''' </summary>
    Public Function GetStatusMessage() As String Implements PayRouter.ITransactionProcessor.GetStatusMessage
        Dim statusMessage As String = ""
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddReturnStringNode(_pathAndFileNameStart, "GetStatusMessage", statusMessage)
        End If

        If _session IsNot Nothing Then
            Dim message As String = ""
            Dim statusCode As Integer = 0
            _session.GetStatusCodeAndMessage(statusCode, message)
            statusMessage = message
        End If

        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddReturnStringNode(_pathAndFileNameEnd, "GetStatusMessage", statusMessage)
        End If
        Return statusMessage
    End Function

End Class
