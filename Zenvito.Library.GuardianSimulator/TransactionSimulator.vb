' Answers each ITransactionProcessor call from values obtained through a simulator configuration
' that the constructor parses once. When asked, the constructor also creates a Start and an End
' XML log file that share one timestamp. Most calls then follow the same path: check the
' arguments, check the login flag, and write the incoming state to the Start file. Next they have
' the shared XMLTransactionInfoParameters object refresh the shared ProcessorParameters under the
' call's own name, read the result from it, and write the outgoing state to the End file. Only
' LoginClient and LogoutClient assign the login flag, so LoginClient has to yield a logged-in
' result before the gated calls can return anything but FAIL.
Imports Zenvito.Library.Common
Imports Zenvito.Library.PrClient
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.PayRouter
Imports Zenvito.Library.GuardianConfiguration

''' <summary>
''' Each method passes its own name as a string to UpdateSectorParameters and to the XML log calls.
''' That string, not the .NET method name, is the only per-call identifier those calls receive, so
''' renaming it changes which configured values and log entries a call is tied to.
''' </summary>
Public Class TransactionSimulator
    Implements ITransactionProcessor

    ''' <summary>
    ''' This is handed to every ApplicationLog.Log error call and to AddTransactionInfoNode, and
    ''' ErrorInformation exposes it. No statement in this class assigns it directly, so it starts as
    ''' Nothing.
    ''' </summary>
    Dim _errorInfo As ErrorInfo
    ''' <summary>
    ''' Gate for most calls: each method with a 'Client not logged in' check returns FAIL while this
    ''' is False. It changes only through the LoggedIn value the refreshed parameters report inside
    ''' LoginClient or LogoutClient.
    ''' </summary>
    Dim _loggedIn As Boolean = False
    ''' <summary>
    ''' Nothing in this class assigns it after the False initializer, so IsPasswordExpired reports
    ''' False.
    ''' </summary>
    Dim _passwordExpired As Boolean = False
    ''' <summary>
    ''' Never assigned here, so NextActionToPerform returns the default value of the PerformAction
    ''' enum.
    ''' </summary>
    Dim _performAction As PayRouterProcessor.PerformAction
    ''' <summary>
    ''' One instance is shared by every call and is overwritten by each UpdateSectorParameters call.
    ''' For that reason each method reads its ReturnCode, ReturnValue, LoggedIn, ReturnString or
    ''' CurrentCardReaderStatus result right after its own refresh, before another simulated call
    ''' can replace it.
    ''' </summary>
    Dim _processorParameters As ProcessorParameters
    ''' <summary>
    ''' Copied from the constructor argument and never changed afterwards. When False, no method
    ''' writes Start or End nodes, and the two path fields keep their empty initial values.
    ''' </summary>
    Dim _logXmlTransaction As Boolean = False
    ''' <summary>
    ''' Parses the configuration, refreshes _processorParameters for each call and writes the XML
    ''' log nodes. It stays Nothing only when the constructor returns at its null check.
    ''' </summary>
    Dim _xmlTransactionInfoParameters As XMLTransactionInfoParameters = Nothing
    ''' <summary>
    ''' Receives the node each logged call writes before its refresh. Every method that writes here
    ''' also writes the End file after its refresh, so the two files hold matching entries call by
    ''' call.
    ''' </summary>
    Dim _pathAndFileNameStart As String = ""
    Dim _pathAndFileNameEnd As String = ""
    ''' <summary>
    ''' Stored and returned by the TerminalInstructionTrigger property only; no simulated call reads
    ''' it.
    ''' </summary>
    Dim _terminalInstructionTrigger As String = ""
    ''' <summary>
    ''' Empty unless the configuration parse fails, in which case it holds the message built in the
    ''' constructor and GetErrorString returns it.
    ''' </summary>
    Dim _errorString As String = ""

    ''' <summary>
    ''' transactionInfo is accepted ByRef but is neither read nor changed here. A failed parse does
    ''' not stop construction: it is logged and kept in _errorString, and the XML log files are
    ''' still created when logging is requested.
    ''' </summary>
    Public Sub New(autoTestConfigurationFile As String, ByRef transactionInfo As TransactionInfo, logXmlTransaction As Boolean, logXmlTransactionFile As String)
        ' Starts as PARSE_PASS but is overwritten by the parse result before it is tested.
        Dim responseCode As XMLTransactionInfoParameters.PARSEFILETYPE = XMLTransactionInfoParameters.PARSEFILETYPE.PARSE_PASS
        ' logXmlTransactionFile is required only when logging is on, so a Nothing file name with
        ' logging off passes. Returning here leaves both helper objects as Nothing. Most simulated
        ' calls below go through _xmlTransactionInfoParameters, so they rely on construction
        ' getting past this check.
        If ((autoTestConfigurationFile Is Nothing) Or (logXmlTransaction AndAlso (logXmlTransactionFile Is Nothing))) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return
        End If
        ' Created before the parse so that SetSimulatorConfig has an instance to run on. The same
        ' object is then reused by every later call for both the refresh and the log nodes.
        _xmlTransactionInfoParameters = New XMLTransactionInfoParameters
        'Parse xml config file
        _processorParameters = New ProcessorParameters
        ' 'Simulator_config' is the same literal passed here and to every UpdateSectorParameters
        ' call below, so any change to it must be made in all of those places together.
        responseCode = _xmlTransactionInfoParameters.SetSimulatorConfig(autoTestConfigurationFile, "Simulator_config")
        ' Only a result other than PARSE_PASS is reported. A missing file gets its own message
        ' that names the path, and any other failure code is given by its enum member name through
        ' ToString.
        If responseCode <> XMLTransactionInfoParameters.PARSEFILETYPE.PARSE_PASS Then
            If responseCode = XMLTransactionInfoParameters.PARSEFILETYPE.PARSE_FILE_NOT_FOUND Then
                _errorString = "Parsing Simulator Config file '" & autoTestConfigurationFile & "' not found"
            Else
                _errorString = "Parsing Simulator Config file failed with error: " & responseCode.ToString
            End If
            ' Logged at error level, but construction carries on. Callers learn of the failure
            ' only through GetErrorString or the application log.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, _errorString)
        End If

        ' Logged at info level whatever its value, so the application log shows whether XML
        ' recording was requested even when it is off.
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "logXmlTransaction = " & logXmlTransaction.ToString)
        _logXmlTransaction = logXmlTransaction
        ' Both log files are created here, before any simulated call runs, so their names are
        ' fixed for the lifetime of this instance.
        If _logXmlTransaction Then
            ' Read once, so the Start and End file names carry the identical timestamp and can be
            ' matched as a pair.
            Dim time As DateTime = DateTime.Now
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "logXmlTransactionFile = " & logXmlTransactionFile)
            ' EndsWith here is case-sensitive, so a name ending in .XML gains a second, lowercase
            ' .xml. For example, run.XML becomes run.XML.xml, and the insertions below then use
            ' the final .xml.
            If Not logXmlTransactionFile.EndsWith(".xml") Then logXmlTransactionFile &= ".xml"
            'Create file for recording transaction info parameters
            _pathAndFileNameStart = logXmlTransactionFile.Insert(logXmlTransactionFile.LastIndexOf(".xml"), "Start_" & time.ToString("dd-MMM-yyyy_HH-mm-ss-fff"))
            ' The stamp is inserted just before the last '.xml'. For example, run or run.xml
            ' becomes runStart_ followed by a dd-MMM-yyyy_HH-mm-ss-fff stamp and then .xml.
            ' Because the stamp includes milliseconds, two instances give different names unless
            ' they are created in the same millisecond.
            _xmlTransactionInfoParameters.CreateXmlFileForTransactionInfoParameters(_pathAndFileNameStart)
            ' Same insertion with End_ and the same time value, so the End file sits beside its
            ' Start file, for example runEnd_ with the same stamp and then .xml.
            _pathAndFileNameEnd = logXmlTransactionFile.Insert(logXmlTransactionFile.LastIndexOf(".xml"), "End_" & time.ToString("dd-MMM-yyyy_HH-mm-ss-fff"))
            _xmlTransactionInfoParameters.CreateXmlFileForTransactionInfoParameters(_pathAndFileNameEnd)
        End If

    End Sub

    ''' <summary>
    ''' Returns the parse error text built in the constructor. It returns an empty string when the
    ''' parse passed or when the constructor returned early at its null check.
    ''' </summary>
    Public Function GetErrorString() As String
        Return _errorString
    End Function

    ''' <summary>
    ''' SecureString overload: the password is turned into a plain string through NetworkCredential
    ''' and passed to the String overload. A Nothing password stays Nothing, so the null check there
    ''' returns FAIL.
    ''' </summary>
    Public Function LoginClient(merchantId As String, clientId As String, password As System.Security.SecureString, ByRef connectionInfo As ConnectionInfo, Optional disableDcc As Boolean = False) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.LoginClient
        Return LoginClient(merchantId, clientId, If(password Is Nothing, Nothing, New System.Net.NetworkCredential("", password).Password), connectionInfo, disableDcc)
    End Function

    ''' <summary>
    ''' The credentials are checked only for Nothing and, for merchantId, for zero length; they are
    ''' never passed on. Whether the login succeeds therefore depends only on the LoggedIn and
    ''' ReturnCode values the refresh for LoginClient produces. connectionInfo and disableDcc are
    ''' not used.
    ''' </summary>
    Public Function LoginClient(merchantId As String, clientId As String, password As String, ByRef connectionInfo As ConnectionInfo, Optional disableDcc As Boolean = False) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.LoginClient
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "LoginClient"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        ' Or evaluates every operand, which gives the same result as OrElse here because each
        ' operand is only an Is Nothing test. Any Nothing returns FAIL before anything is written
        ' to the XML files.
        If merchantId Is Nothing Or clientId Is Nothing Or password Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        ' Only merchantId is tested for zero length; an empty clientId or password passes.
        If merchantId.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If

        'Log received parameter values
        If _logXmlTransaction Then
            ' The Start node records the login flag as it stood before this call, together with
            ' the initial FAIL code. For example, a second login after a successful one shows True
            ' with FAIL.
            _xmlTransactionInfoParameters.AddLoggedinStatusNode(_pathAndFileNameStart, functionName, _loggedIn, returnCode)
        End If

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(Nothing, _processorParameters, functionName, "Simulator_config")

        ' The flag is replaced by whatever the refreshed parameters report. A configured LoggedIn
        ' of False therefore leaves the client logged out even though LoginClient was called, and
        ' this holds even if it was logged in before.
        _loggedIn = _processorParameters.LoggedIn
        ' This code is read separately from the flag just set. The caller sees only this code,
        ' while the flag alone decides whether later gated calls pass.
        returnCode = _processorParameters.ReturnCode

        'Log sent parameter values
        If _logXmlTransaction Then
            ' The End node records the flag and code this call produced, so comparing it with the
            ' Start node shows the login transition.
            _xmlTransactionInfoParameters.AddLoggedinStatusNode(_pathAndFileNameEnd, functionName, _loggedIn, returnCode)
        End If

        Return returnCode

    End Function

    ''' <summary>
    ''' Unlike LoginClient, it checks no arguments and writes nothing to the XML files, and
    ''' sendRemoveCardRequest is ignored. The flag is simply taken from the configured LoggedIn
    ''' value, so a configuration can leave the client logged in after LogoutClient.
    ''' </summary>
    Public Function LogoutClient(Optional sendRemoveCardRequest As Boolean = False) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.LogoutClient
        Dim functionName As String = "LogoutClient"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(Nothing, _processorParameters, functionName, "Simulator_config")

        ' Setting the flag here means a LoggedIn of False makes every gated call return FAIL until
        ' a later LoginClient yields True.
        _loggedIn = _processorParameters.LoggedIn
        Return _processorParameters.ReturnCode
    End Function

    ''' <summary>
    ''' Not gated by the login flag and not logged to XML. The result is whatever ReturnCode the
    ''' refresh under this name leaves in _processorParameters.
    ''' </summary>
    Public Function ResetChipAndPinDevice() As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.ResetChipAndPinDevice
        Dim functionName As String = "ResetChipAndPinDevice"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(Nothing, _processorParameters, functionName, "Simulator_config")

        Return _processorParameters.ReturnCode
    End Function

    ''' <summary>
    ''' None of the passwords is read and _passwordExpired is not changed, so IsPasswordExpired is
    ''' unaffected by a simulated password change. Only the configured ReturnCode comes back, with
    ''' or without a login.
    ''' </summary>
    Public Function ChangePassword(merchantId As String, clientId As String, currentPassword As System.Security.SecureString, newPassword As System.Security.SecureString, ByRef connectionInfo As ConnectionInfo) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.ChangePassword
        Dim functionName As String = "ChangePassword"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(Nothing, _processorParameters, functionName, "Simulator_config")

        Return _processorParameters.ReturnCode
    End Function

    ''' <summary>
    ''' The privilege asked for is ignored, so the same configured ReturnValue answers every
    ''' privilege. The call also works without a login.
    ''' </summary>
    Public Function GetClientPrivilege(privilege As PayRouterProcessor.LoginPrivilege) As Boolean Implements ITransactionProcessor.GetClientPrivilege
        Dim returnValue As Boolean = False
        Dim functionName As String = "GetClientPrivilege"

        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        'Log received parameter values
        If _logXmlTransaction Then
            ' returnValue still holds its False initializer here, so the Start node for this call
            ' always shows False.
            _xmlTransactionInfoParameters.AddReturnValueNode(_pathAndFileNameStart, functionName, returnValue)
        End If

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(Nothing, _processorParameters, functionName, "Simulator_config")
        ' ReturnValue, not ReturnCode, supplies the answer here; InOfflineMode reads the same
        ' member after its own refresh.
        returnValue = _processorParameters.ReturnValue

        'Log sent parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddReturnValueNode(_pathAndFileNameEnd, functionName, returnValue)
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Needs a logged-in client and non-Nothing transactionInfo and currencyInfo. Only
    ''' transactionInfo goes into the refresh and the log nodes. currencyInfo is checked but not
    ''' passed on, and the DCC, validation, country code and PED entry flags are not read.
    ''' </summary>
    Public Function CardEnquiry(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo, ByRef currencyInfo As CurrencyInfo, Optional dccLookup As Boolean = False, Optional validateCurrencies As Boolean = False, Optional getCustomerCountryCode As Boolean = False, Optional getEntryOnPed As Boolean = True) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.CardEnquiry
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "CardEnquiry"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        ' Any Nothing among these five returns FAIL before the Start node is written, so a
        ' rejected call leaves no entry in either XML file.
        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Or currencyInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        ' merchantid is the only string tested for length. Because this test follows the null
        ' test, .Length is never read on Nothing.
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        ' Checked after the argument tests, so a Nothing argument is reported as such even when no
        ' client is logged in.
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If

        'Log received parameter values
        If _logXmlTransaction Then
            ' returnCode is still FAIL here, so the Start node shows FAIL alongside
            ' transactionInfo as the caller supplied it.
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(transactionInfo, _processorParameters, functionName, "Simulator_config")

        ' The configured ReturnCode replaces FAIL. transactionInfo was handed to the refresh
        ' above, and the End node below is written from that same object afterwards, so it records
        ' the object's state after the refresh.
        returnCode = _processorParameters.ReturnCode

        'Log sent parameter values
        If _logXmlTransaction Then
            ' Written whatever code the configuration gives, so every call that passes the checks
            ' leaves one Start and one End node.
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        Return returnCode

    End Function

    ''' <summary>
    ''' This is the only call that logs the test case id and the merchant and client ids. It is also
    ''' the only call that reports the error information held by the refreshed parameters. The
    ''' confirm, PIN bypass and save-request flags are not read.
    ''' </summary>
    Public Function AuthoriseTransaction(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo, Optional autoConfirmTransaction As Boolean = False, Optional proessAsPinBypass As Boolean = False, Optional allowPinBypass As Boolean = False, Optional convertoToSaveRequest As Boolean = False) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.AuthoriseTransaction
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "AuthoriseTransaction"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        ' Placed after the null check because it reads transactionInfo.TestCaseId; above that
        ' check, a Nothing transactionInfo would throw NullReferenceException.
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "TestCaseId: " + transactionInfo.TestCaseId)
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If

        'Log received parameter values
        If _logXmlTransaction Then
            ' transactionInfo is recorded before the refresh; the End node below is written from
            ' the same object after it.
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        ' Only the merchant and client ids are written here; the password is left out of the log
        ' line.
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "merchantid = " & merchantid & ", clientid " & clientid)

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(transactionInfo, _processorParameters, functionName, "Simulator_config")

        ' IsNothing guards the ErrorNumber read. Only a positive ErrorNumber is logged, so an
        ' ErrorNumber of 0 logs nothing. Either way the returned code is unaffected.
        If Not IsNothing(_processorParameters.GetErrorInformation()) AndAlso _processorParameters.GetErrorInformation().ErrorNumber > 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, _processorParameters.GetErrorInformation().ErrorMessage, _processorParameters.GetErrorInformation().ErrorNumber, _errorInfo)
        End If

        ' The error information above is only logged; this assignment alone decides what the
        ' method returns.
        returnCode = _processorParameters.ReturnCode

        'Log sent parameter values
        If _logXmlTransaction Then
            ' The End node pairs with the Start node written before the refresh, letting the two
            ' XML files be compared call by call.
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        Return returnCode

    End Function

    ''' <summary>
    ''' Same guarded, logged shape as AuthoriseTransaction but without the id logging or the
    ''' error-information check. It returns FAIL for a Nothing argument, an empty merchantid or no
    ''' login; otherwise it returns the configured ReturnCode, with Start and End nodes written
    ''' around the refresh.
    ''' </summary>
    Public Function AuthoriseTaxfreeTransaction(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.AuthoriseTaxfreeTransaction
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "AuthoriseTaxfreeTransaction"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If

        'Log received parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(transactionInfo, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode

        'Log sent parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        Return returnCode

    End Function

    ''' <summary>
    ''' Follows the same guarded and logged pattern. No authorisation code is passed in, so nothing
    ''' the caller supplies beyond transactionInfo takes part in the refresh.
    ''' </summary>
    Public Function VoiceAuthoriseTransaction(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.VoiceAuthoriseTransaction
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "VoiceAuthoriseTransaction"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If

        'Log received parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(transactionInfo, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode

        'Log sent parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        Return returnCode

    End Function

    ''' <summary>
    ''' ownerClientId defaults to an empty string and is neither checked nor used. This class keeps
    ''' no record of earlier authorisations, so a cancel succeeds or fails only as the refresh for
    ''' this name reports.
    ''' </summary>
    Public Function CancelTransaction(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo, Optional ownerClientId As String = "") As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.CancelTransaction
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "CancelTransaction"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If

        'Log received parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(transactionInfo, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode

        'Log sent parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        Return returnCode

    End Function

    Public Function InOfflineMode() As Boolean Implements ITransactionProcessor.InOfflineMode
        Dim functionName As String = "InOfflineMode"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(Nothing, _processorParameters, functionName, "Simulator_config")

        Return _processorParameters.ReturnValue
    End Function

    ''' <summary>
    ''' Same guarded, logged shape as CancelTransaction, without the optional owner argument.
    ''' </summary>
    Public Function CancelTaxFreeTransaction(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.CancelTaxFreeTransaction
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "CancelTaxFreeTransaction"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If

        'Log received parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(transactionInfo, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode

        'Log sent parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        Return returnCode

    End Function

    ''' <summary>
    ''' ownerClientId must be non-Nothing here, unlike CancelTransaction where it is optional, yet
    ''' it is not used afterwards. confirmType is not read, so every confirmation type gets the same
    ''' configured result.
    ''' </summary>
    Public Function ConfirmTransaction(merchantid As String, clientid As String, password As String, ownerClientId As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo, confirmType As PayRouterProcessor.ConfirmationType) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.ConfirmTransaction
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "ConfirmTransaction"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Or ownerClientId Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If

        'Log received parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(transactionInfo, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode

        'Log sent parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        Return returnCode

    End Function

    ''' <summary>
    ''' Guarded and logged like the other transactionInfo calls; the token outcome comes only from
    ''' the refresh under this name.
    ''' </summary>
    Public Function TokenAction(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.TokenAction
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "TokenAction"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If

        'Log received parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(transactionInfo, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode

        'Log sent parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        Return returnCode

    End Function

    ''' <summary>
    ''' Same pattern. The product information reaches the refresh only through transactionInfo.
    ''' </summary>
    Public Function ValidateTaxfreeProductInformation(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.ValidateTaxfreeProductInformation
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "ValidateTaxfreeProductInformation"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If

        'Log received parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(transactionInfo, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode

        'Log sent parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        Return returnCode

    End Function

    ''' <summary>
    ''' Gated and null-checked like the transaction calls, but it writes no XML nodes and passes
    ''' Nothing to the refresh, so no caller data reaches that step. serviceProvider is not checked
    ''' or used.
    ''' </summary>
    Public Function UpdateTaxfreeProductFile(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, serviceProvider As Integer, tfsMerchantID As String, tfsClientID As String) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.UpdateTaxfreeProductFile
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "UpdateTaxfreeProductFile"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or tfsMerchantID Is Nothing Or tfsClientID Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(Nothing, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode

        Return returnCode

    End Function

    ''' <summary>
    ''' Uses OrElse, so checking stops at the first Nothing, with the same result as Or because each
    ''' operand is a plain Is Nothing test. tokenType and tokenValue affect nothing beyond the null
    ''' check.
    ''' </summary>
    Public Function ValidateTaxfreeToken(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, tokenType As PRClientTfsSave.PRTFSSAVE_TOKENTYPE, tokenValue As String, tfsMerchantID As String, tfsClientID As String) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.ValidateTaxfreeToken
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "ValidateTaxfreeToken"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        If merchantid Is Nothing OrElse clientid Is Nothing OrElse password Is Nothing OrElse tokenValue Is Nothing OrElse tfsMerchantID Is Nothing OrElse tfsClientID Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(Nothing, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode

        Return returnCode

    End Function

    ''' <summary>
    ''' Same guarded, logged pattern as the other tax-free calls that take transactionInfo.
    ''' </summary>
    Public Function TaxfreeElligibility(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.TaxfreeElligibility
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "TaxfreeElligibility"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If

        'Log received parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(transactionInfo, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode

        'Log sent parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        Return returnCode

    End Function

    ''' <summary>
    ''' languageCode and tillInformation are neither checked nor used; only transactionInfo takes
    ''' part in the refresh and the logs.
    ''' </summary>
    Public Function StartTransaction(merchantid As String, clientid As String, password As String, languageCode As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo, ByRef tillInformation As TillInformation) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.StartTransaction
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "StartTransaction"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If

        'Log received parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(transactionInfo, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode

        'Log sent parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        Return returnCode

    End Function

    ''' <summary>
    ''' languageCode, tillInformation and the header and duplicate flags are ignored, so an original
    ''' and a duplicate receipt request get the same configured result.
    ''' </summary>
    Public Function ReceiptData(merchantid As String, clientid As String, password As String, languageCode As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo, ByRef tillInformation As TillInformation, printMerchantHeader As Boolean, printCustomerHeader As Boolean, duplicateReceipt As Boolean) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.ReceiptData
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "ReceiptData"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If

        'Log received parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(transactionInfo, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode

        'Log sent parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        Return returnCode

    End Function

    ''' <summary>
    ''' paymentInfo must be non-Nothing but is not passed on. The refresh gets Nothing and no XML
    ''' nodes are written, so this method leaves the caller's paymentInfo untouched.
    ''' </summary>
    Public Function CheckPaymentStatus(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, ByRef paymentInfo As PaymentInfo) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.CheckPaymentStatus
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "CheckPaymentStatus"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or paymentInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(Nothing, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode
        Return returnCode

    End Function

    ''' <summary>
    ''' Same shape as CheckPaymentStatus: paymentInfo is checked for Nothing only, and the
    ''' configured ReturnCode is the whole outcome.
    ''' </summary>
    Public Function PaymentAction(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, ByRef paymentInfo As PaymentInfo) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.PaymentAction
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "PaymentAction"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or paymentInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(Nothing, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode

        Return returnCode

    End Function

    ''' <summary>
    ''' Guarded and logged. transactionInfo is the only argument that reaches the refresh.
    ''' </summary>
    Public Function DccEnquiry(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.DccEnquiry
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "DccEnquiry"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If

        'Log received parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(transactionInfo, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode

        'Log sent parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' refundIdentifier is not used, so every identifier gets the same configured answer.
    ''' </summary>
    Public Function TaxFreeRefundDataEnquiry(merchantid As String, clientid As String, password As String, refundIdentifier As Integer, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.TaxFreeRefundDataEnquiry
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "TaxFreeRefundDataEnquiry"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If

        'Log received parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(transactionInfo, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode

        'Log sent parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' ownerClientid must be non-Nothing but is not used further; the outcome depends on the
    ''' refresh under this name.
    ''' </summary>
    Public Function TaxFreeFormNumberInfo(merchantid As String, clientid As String, password As String, ownerClientid As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.TaxFreeFormNumberInfo
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "TaxFreeFormNumberInfo"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Or ownerClientid Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If

        'Log received parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(transactionInfo, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode

        'Log sent parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Like ConfirmTransaction, confirmType is ignored and ownerClientid is checked only for
    ''' Nothing.
    ''' </summary>
    Public Function TaxFreeConfirmation(merchantid As String, clientid As String, password As String, ownerClientid As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo, confirmType As PayRouterProcessor.ConfirmationType) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.TaxFreeConfirmation
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "TaxFreeConfirmation"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Or ownerClientid Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If

        'Log received parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(transactionInfo, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode

        'Log sent parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' transactionReference and gratuityAmount are not read. voiceAuthorisationCode must be
    ''' non-Nothing even though it is unused, so a caller without a code has to pass an empty
    ''' string.
    ''' </summary>
    Public Function GratuityTransaction(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, owningClient As String, transactionReference As Integer, gratuityAmount As Integer, voiceAuthorisationCode As String) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.GratuityTransaction
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "GratuityTransaction"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or owningClient Is Nothing Or voiceAuthorisationCode Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(Nothing, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode
        Return returnCode
    End Function

    ''' <summary>
    ''' The four ByRef totals are never assigned, so the caller sees the values it passed in. For
    ''' example, counts that start at 0 stay 0 whatever ReturnCode the configuration gives.
    ''' </summary>
    Public Function CloseTransactionBatch(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, fuelTransactions As Boolean, ByRef creditCount As Integer, ByRef debitCount As Integer, ByRef creditValue As Integer, ByRef debitValue As Integer) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.CloseTransactionBatch
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "CloseTransactionBatch"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(Nothing, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode
        Return returnCode
    End Function

    ''' <summary>
    ''' transactionInfo and balanceInfo must be non-Nothing, yet the refresh receives Nothing and
    ''' neither object is written here, so balanceInfo keeps the caller's values.
    ''' </summary>
    Public Function FuelBalanceEnquiry(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, transactionInfo As TransactionInfo, ByRef balanceInfo As FuelBalanceInfo) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.FuelBalanceEnquiry
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "FuelBalanceEnquiry"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Or balanceInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If


        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(Nothing, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode
        Return returnCode
    End Function

    ''' <summary>
    ''' responseCode and availableBalance are ByRef outputs that this method never assigns, and
    ''' adminFunction, the card details and amount are ignored. Only the configured ReturnCode
    ''' reflects the outcome.
    ''' </summary>
    Public Function GiftCardAdmin(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, adminFunction As PayRouterProcessor.GiftCardAdminFunction, cardDetails1 As String, cardDetails2 As String, currencyCode As String, amount As Integer, referenceText As String, ByRef responseCode As PayRouterProcessor.GiftCardAdminResponseCode, ByRef availableBalance As Integer) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.GiftCardAdmin
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "GiftCardAdmin"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or cardDetails1 Is Nothing Or cardDetails2 Is Nothing Or currencyCode Is Nothing Or referenceText Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If


        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(Nothing, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode
        Return returnCode
    End Function

    ''' <summary>
    ''' currencyInfo is neither checked nor passed on, unlike CardEnquiry which requires it, and
    ''' validateCurrencies is ignored. owningClient must be non-Nothing.
    ''' </summary>
    Public Function ReceiptInfo(merchantid As String, clientid As String, password As String, owningClient As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo, ByRef currencyInfo As CurrencyInfo, validateCurrencies As Boolean) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.ReceiptInfo
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "ReceiptInfo"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Or owningClient Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If

        'Log received parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(transactionInfo, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode

        'Log sent parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        Return returnCode

    End Function

    ''' <summary>
    ''' The location, name, client id and date strings are only checked for Nothing and are not
    ''' passed on; the result is the configured ReturnCode.
    ''' </summary>
    Public Function FormattedDetailReport(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, reportLocation As String, reportName As String, reportClientId As String, transactionStartDate As String, transactionEndDate As String, settledTransactions As Boolean) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.FormattedDetailReport
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "FormattedDetailReport"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or reportLocation Is Nothing Or reportName Is Nothing Or reportClientId Is Nothing Or transactionStartDate Is Nothing Or transactionEndDate Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(Nothing, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode

        Return returnCode

    End Function

    ''' <summary>
    ''' Takes the same arguments and checks as FormattedDetailReport. The two calls differ only in
    ''' the name string handed to the refresh.
    ''' </summary>
    Public Function CsvDetailReport(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, reportLocation As String, reportName As String, reportClientId As String, transactionStartDate As String, transactionEndDate As String, settledTransactions As Boolean) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.CsvDetailReport
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "CsvDetailReport"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or reportLocation Is Nothing Or reportName Is Nothing Or reportClientId Is Nothing Or transactionStartDate Is Nothing Or transactionEndDate Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If


        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(Nothing, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode

        Return returnCode

    End Function

    ''' <summary>
    ''' Guarded and logged like the other transactionInfo calls.
    ''' </summary>
    Public Function FuelProductEnquiry(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.FuelProductEnquiry
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "FuelProductEnquiry"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If

        'Log received parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(transactionInfo, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode

        'Log sent parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        Return returnCode

    End Function

    ''' <summary>
    ''' Returns a card-reader status rather than a method return code, and performs no argument or
    ''' login checks. The Start node shows CRFAULTY, the initial value, and the End node shows the
    ''' configured status. transactionInfo is optional and unused.
    ''' </summary>
    Public Function GetCardReaderStatus(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, Optional ByRef transactionInfo As TransactionInfo = Nothing) As PayRouterProcessor.CurrentCardReaderStatus Implements ITransactionProcessor.GetCardReaderStatus
        Dim returnCode As PayRouterProcessor.CurrentCardReaderStatus = PayRouterProcessor.CurrentCardReaderStatus.CRFAULTY
        Dim functionName As String = "GetCardReaderStatus"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        'Log received parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddCurrentCardReaderStatusNode(_pathAndFileNameStart, functionName, returnCode)
        End If

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(Nothing, _processorParameters, functionName, "Simulator_config")

        ' The status comes from CurrentCardReaderStatus, not ReturnCode.
        returnCode = _processorParameters.CurrentCardReaderStatus

        'Log sent parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddCurrentCardReaderStatusNode(_pathAndFileNameEnd, functionName, returnCode)
        End If

        Return returnCode
    End Function

    Public Function GetCv2DataEntry(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, minimumLength As Integer, maximumLength As Integer, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.GetCv2DataEntry
        ' This call has no argument or login checks, and transactionInfo is passed on even when
        ' Nothing. COMMAND_UNSUPPORTED is only what the Start record shows. The configured
        ' ReturnCode is what gets returned. The minimum and maximum lengths are not used.
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.COMMAND_UNSUPPORTED
        Dim functionName As String = "GetCv2DataEntry"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        'Log received parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, functionName, transactionInfo, _errorInfo, returnCode)
        End If
        _xmlTransactionInfoParameters.UpdateSectorParameters(transactionInfo, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode

        'Log sent parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Answers COMMAND_UNSUPPORTED at once, with no logging, no refresh and no login check, so no
    ''' configuration value can change this result.
    ''' </summary>
    Public Function GetCashbackOnTerminal(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, minimumLength As Integer, maximumLength As Integer, maximumValue As Integer, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.GetCashbackOnTerminal
        Return MethodReturnCodes.MethodReturnCode.COMMAND_UNSUPPORTED
    End Function

    ''' <summary>
    ''' Shaped like GetCv2DataEntry: no argument or login checks, COMMAND_UNSUPPORTED only as the
    ''' Start-node value, and the configured ReturnCode as the result.
    ''' </summary>
    Public Function GetExpiryDateEntry(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.GetExpiryDateEntry
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.COMMAND_UNSUPPORTED
        Dim functionName As String = "GetExpiryDateEntry"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        'Log received parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, functionName, transactionInfo, _errorInfo, returnCode)
        End If
        _xmlTransactionInfoParameters.UpdateSectorParameters(transactionInfo, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode

        'Log sent parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' referralPassword is neither checked nor used. As with the other entry calls, the outcome is
    ''' the configured ReturnCode, and a logged-out client is not rejected.
    ''' </summary>
    Public Function PedReferral(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo, referralPassword As String) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.PedReferral
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.COMMAND_UNSUPPORTED
        Dim functionName As String = "PedReferral"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        'Log received parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, functionName, transactionInfo, _errorInfo, returnCode)
        End If
        _xmlTransactionInfoParameters.UpdateSectorParameters(transactionInfo, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode

        'Log sent parameter values
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, functionName, transactionInfo, _errorInfo, returnCode)
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' No checks at all and no XML nodes. tokenInfo is never written, so the caller's object comes
    ''' back unchanged alongside the configured ReturnCode.
    ''' </summary>
    Public Function GetBulkPanTokens(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, ByRef tokenInfo As TokenInfo) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.GetBulkPanTokens
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "GetBulkPanTokens"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(Nothing, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode
        Return returnCode

    End Function

    ''' <summary>
    ''' Returns FAIL without logging or refreshing. dccNotAvailable and the other ByRef arguments
    ''' keep the caller's values.
    ''' </summary>
    Public Function PreAuthStatus(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo, ByRef currencyInfo As CurrencyInfo, validateCurrencies As Boolean, ByRef dccNotAvailable As Boolean) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.PreAuthStatus
        Return MethodReturnCodes.MethodReturnCode.FAIL
    End Function

    ''' <summary>
    ''' Same shape as CheckPaymentStatus: paymentInfo is checked for Nothing but not passed on, and
    ''' no XML nodes are written.
    ''' </summary>
    Public Function BulkCloudPaymentsStatus(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, ByRef paymentInfo As PaymentInfo) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.BulkCloudPaymentsStatus
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.FAIL
        Dim functionName As String = "BulkCloudPaymentsStatus"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or paymentInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Zero length value(s) passed", 0, _errorInfo)
            Return returnCode
        End If
        If Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Client not logged in", 0, _errorInfo)
            Return returnCode
        End If

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(Nothing, _processorParameters, functionName, "Simulator_config")

        returnCode = _processorParameters.ReturnCode

        Return returnCode

    End Function

    ''' <summary>
    ''' No checks and no logging. The text is taken from ReturnString after a refresh under this
    ''' name, so each call reads a fresh value rather than one left by an earlier call.
    ''' </summary>
    Public Function GetStatusMessage() As String Implements ITransactionProcessor.GetStatusMessage
        Dim functionName As String = "GetStatusMessage"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(Nothing, _processorParameters, functionName, "Simulator_config")

        Return _processorParameters.ReturnString
    End Function

    Public Sub SetRemoveCardStatusToError() Implements ITransactionProcessor.SetRemoveCardStatusToError

    End Sub

    Public Sub SetLocale(languageCode As String, prLocaleId As String) Implements ITransactionProcessor.SetLocale

    End Sub

    Public Function FindTransactionReport(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, reportLocation As String, reportName As String, reportClientId As String, transactionStartDate As String, transactionEndDate As String, transactionAmount As Double, firstSixDigits As String, lastFourDigits As String, authCode As String, sRRNCode As String) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.FindTransactionReport

    End Function

    ''' <summary>
    ''' Callers never get Nothing: without stored error information a new ErrorInfo is returned, and
    ''' otherwise the result of GetCopy rather than the field itself.
    ''' </summary>
    Public ReadOnly Property ErrorInformation As ErrorInfo Implements ITransactionProcessor.ErrorInformation
        Get
            If _errorInfo Is Nothing Then
                Return New ErrorInfo
            Else
                Return _errorInfo.GetCopy()
            End If
        End Get
    End Property

    Public ReadOnly Property IsPasswordExpired As Boolean Implements ITransactionProcessor.IsPasswordExpired
        Get
            Return _passwordExpired
        End Get
    End Property

    Public ReadOnly Property NextActionToPerform As PayRouterProcessor.PerformAction Implements ITransactionProcessor.NextActionToPerform
        Get
            Return _performAction
        End Get
    End Property

    ''' <summary>
    ''' Reflects the flag taken from the configured LoggedIn value by LoginClient or LogoutClient;
    ''' before either has run it is False.
    ''' </summary>
    Public ReadOnly Property LoggedIn As Boolean Implements ITransactionProcessor.LoggedIn
        Get
            Return _loggedIn
        End Get
    End Property

    Public Property TerminalInstructionTrigger As String Implements ITransactionProcessor.TerminalInstructionTrigger
        Get
            Return _terminalInstructionTrigger
        End Get
        Set(value As String)
            _terminalInstructionTrigger = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other transactionInfo calls, it has no argument or login checks and writes no XML
    ''' nodes, though transactionInfo is still handed to the refresh.
    ''' </summary>
    Public Function DonationEnquiry(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.DonationEnquiry
        Dim functionName As String = "DonationEnquiry"
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Simulator:" & functionName)

        'Populate object with parameter values
        _xmlTransactionInfoParameters.UpdateSectorParameters(transactionInfo, _processorParameters, functionName, "Simulator_config")

        ' The configured ReturnCode is returned even when no client is logged in.
        Return _processorParameters.ReturnCode
    End Function
End Class
