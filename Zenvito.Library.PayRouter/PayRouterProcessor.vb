Imports System.Security
Imports Zenvito.Library.Common
Imports Zenvito.Library.Database
Imports Zenvito.Library.PrClient
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.Encryption
Imports System.Xml

''' <summary>
''' Maintain a single interface to PayRouter, irrespective of transaction type or device/tender type
''' </summary>
''' <remarks></remarks>
Partial Public Class PayRouterProcessor
    Implements ITransactionProcessor

    Private _errorInfo As ErrorInfo
    Private _login As PRClientLogin
    Private _session As PRClientSession
    Private _maintainConnection As Boolean = False
    Private _loggedIn As Boolean
    ''' <summary>
    ''' Stays "" unless a constructor taking configurationFile gets past its null check.
    ''' </summary>
    Private _configurationFile As String = ""
    ''' <summary>
    ''' Set only by the PASSWORDEXPIRED login response and cleared at the start of each login
    ''' attempt.
    ''' </summary>
    Private _passwordExpired As Boolean = False

    Private _performAction As PerformAction = PerformAction.NoAction

    Private _webClient As Boolean = False

    Private _logXmlTransaction As Boolean = False
    Private _xmlTransactionInfoParameters As XMLTransactionInfoParameters = Nothing
    Private _pathAndFileNameStart As String = ""
    Private _pathAndFileNameEnd As String = ""
    ''' <summary>
    ''' Holds the trigger from the last successful login, or from the terminal instruction
    ''' fetched after it.
    ''' </summary>
    Private _terminalInstructionTrigger As String = ""
    Private _merchantLanguageCode As String = ""
    Private _prLocaleId As String = ""
    ''' <summary>
    ''' Holds the caller's SecureString reference, so disposing or clearing it outside this
    ''' class affects this object too.
    ''' </summary>
    Private _securePass As Security.SecureString

    ''' <summary>
    ''' Each flag is a single bit, so flags can be combined with Or and tested with And. For
    ''' example, TF_TOPUP Or TF_DONATION = 1025. Short is signed, so 16384 is the highest bit
    ''' that still gives a positive value.
    ''' </summary>
    Private Const TF_NONE As Short = 0
    Private Const TF_TOPUP As Short = 1
    Private Const TF_NOCONFIRMATION As Short = 2
    Private Const TF_SCA_PERFORMED As Short = 4
    Private Const TF_SCA_SUPPORTED As Short = 8
    Private Const TF_DUAL_BRANDED As Short = 16
    Private Const TF_INTEGRATED_CLOUD As Short = 32
    Private Const TF_GRATUITYFROMTILL As Short = 64
    Private Const TF_CASHBACKFROMTILL As Short = 128
    Private Const TF_NEW_PREAUTH_INITITAL As Short = 256
    Private Const TF_MEDS_TOKEN As Short = 512
    Private Const TF_DONATION As Short = 1024

    ''' <summary>
    ''' This Constructor has been obsoleted - it is stil included here to support previous versions
    ''' </summary>
    ''' <param name="maintainConnection">Set to true if we wish to log on to the PayRouter and maintain the connection</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal maintainConnection As Boolean)
        ' With this constructor the configuration file stays "" and Xml logging stays off.
        _maintainConnection = maintainConnection
    End Sub

    ''' <summary>
    ''' This Constructor should be used when we wish to choose to log on to the PayRouter and maintain the connection or specify a
    ''' specific configuration file
    ''' </summary>
    ''' <param name="maintainConnection">Set to true if we wish to log on to the PayRouter and maintain the connection</param>
    ''' <param name="configurationFile">The specified configuration file</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal maintainConnection As Boolean, ByVal configurationFile As String)
        If configurationFile Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo())
            ' On Nothing the constructor returns early, so maintainConnection is not applied
            ' either and stays False.
            Exit Sub
        End If

        _maintainConnection = maintainConnection
        _configurationFile = configurationFile
    End Sub

    ''' <summary>
    ''' This Constructor should be used when we wish to choose to log on to the PayRouter and maintain the connection or specify the 
    ''' client type is a webclient (affects how report headers are saved)
    ''' </summary>
    ''' <param name="maintainConnection">Set to true if we wish to log on to the PayRouter and maintain the connection</param>
    ''' <param name="webClient">Set to true if we are a webClient, affects how report headers are saved</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal maintainConnection As Boolean, ByVal webClient As Boolean)
        _maintainConnection = maintainConnection
        _webClient = webClient

    End Sub

    ''' <summary>
    ''' This Constructor should be used when we wish to choose to log on to the PayRouter and maintain the connection or specify the 
    ''' client type is a webclient (affects how report headers are saved)
    ''' </summary>
    ''' <param name="maintainConnection">Set to true if we wish to log on to the PayRouter and maintain the connection</param>
    ''' <param name="webClient">Set to true if we are a webClient, affects how report headers are saved</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal maintainConnection As Boolean, ByVal webClient As Boolean, ByVal securePass As Security.SecureString)
        _maintainConnection = maintainConnection
        _webClient = webClient
        ' No configuration file or Xml logging is set up by this constructor.
        _securePass = securePass
    End Sub

    ''' <summary>
    ''' This Constructor should be used when we wish to log the Xml sent and received from the PayRouter ie enabling a developer thay can load the input / output into Sapphire (for debugging purposes)
    ''' </summary>
    ''' <param name="maintainConnection">Set to true if we wish to log on to the PayRouter and maintain the connection</param>
    ''' <param name="webClient">Set to true if we are a webClient, affects how report headers are saved</param>
    ''' <param name="logXmlTransaction">Set to true if we wish to log the Xml sent and received</param>
    ''' <param name="logXmlTransactionFile">File location where the Xml will be logged to (appets)</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal maintainConnection As Boolean, ByVal webClient As Boolean, ByVal logXmlTransaction As Boolean, ByVal logXmlTransactionFile As String)
        If (logXmlTransaction AndAlso logXmlTransactionFile Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo())
            ' On a missing file name the constructor returns early, so maintainConnection and
            ' webClient are not applied and Xml logging stays off.
            Exit Sub
        End If

        ' The flag is logged on every call, but the file name is logged only when logging is
        ' on.
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "logXmlTransaction = " & logXmlTransaction.ToString(), 0, Nothing)

        _logXmlTransaction = logXmlTransaction
        If _logXmlTransaction = True Then
            ' One timestamp feeds both file names, so the Start and End files of one instance
            ' always carry the same suffix. For example, log.xml becomes logStart_ plus a
            ' stamp in the dd-MMM-yyyy_HH-mm-ss-fff pattern plus .xml. MMM is the month
            ' abbreviation of the current culture.
            Dim currentDate As Date = Date.Now() 'used for filename

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "logXmlTransactionFile = " & logXmlTransactionFile, 0, Nothing)

            _xmlTransactionInfoParameters = New XMLTransactionInfoParameters

            If Not logXmlTransactionFile.EndsWith(".xml") Then logXmlTransactionFile &= ".xml"
            'Replace .xml at end of logXmlTransactionFile with "Start" + _currentDate + ".xml"
            _pathAndFileNameStart = logXmlTransactionFile.Insert(logXmlTransactionFile.LastIndexOf(".xml"), "Start_" & currentDate.ToString("dd-MMM-yyyy_HH-mm-ss-fff"))
            ' Only the final ".xml" is replaced, so a folder name holding ".xml" is kept. Both
            ' files are created here, before any transaction is sent.
            _xmlTransactionInfoParameters.CreateXmlFileForTransactionInfoParameters(_pathAndFileNameStart)

            'Replace .xml at end of logXmlTransactionFile with "End" + _currentDate + ".xml"
            _pathAndFileNameEnd = logXmlTransactionFile.Insert(logXmlTransactionFile.LastIndexOf(".xml"), "End_" & currentDate.ToString("dd-MMM-yyyy_HH-mm-ss-fff"))
            _xmlTransactionInfoParameters.CreateXmlFileForTransactionInfoParameters(_pathAndFileNameEnd)
        End If

        _maintainConnection = maintainConnection
        _webClient = webClient

    End Sub

    ''' <summary>
    ''' This Constructor should be used when we wish to log the Xml sent and received from the PayRouter ie enabling a developer thay can load the input / output into Sapphire (for debugging purposes)
    ''' </summary>
    ''' <param name="maintainConnection">Set to true if we wish to log on to the PayRouter and maintain the connection</param>
    ''' <param name="configurationFile">The specified configuration file</param>
    ''' <param name="logXmlTransaction">Set to true if we wish to log the Xml sent and received</param>
    ''' <param name="logXmlTransactionFile">File location where the Xml will be logged to (appets)</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal maintainConnection As Boolean, ByVal configurationFile As String, ByVal logXmlTransaction As Boolean, ByVal logXmlTransactionFile As String)
        ' configurationFile is required even when logging is off. logXmlTransactionFile is
        ' required only when logXmlTransaction is True.
        If (configurationFile Is Nothing Or (logXmlTransaction = True AndAlso logXmlTransactionFile Is Nothing)) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo())
            ' On Nothing the constructor logs and returns, so every field keeps its default:
            ' _maintainConnection False, no configuration file and no Xml logging.
            Exit Sub
        End If

        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "logXmlTransaction = " & logXmlTransaction.ToString(), 0, Nothing)

        _logXmlTransaction = logXmlTransaction
        If _logXmlTransaction = True Then
            ' The timestamp and naming rules are the same as in the other logging constructor,
            ' so the Start and End names share one suffix.
            Dim currentDate As Date = Date.Now() 'used for filename

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "logXmlTransactionFile = " & logXmlTransactionFile, 0, Nothing)

            _xmlTransactionInfoParameters = New XMLTransactionInfoParameters

            If Not logXmlTransactionFile.EndsWith(".xml") Then logXmlTransactionFile &= ".xml"
            'Replace .xml at end of logXmlTransactionFile with "Start" + _currentDate + ".xml"
            _pathAndFileNameStart = logXmlTransactionFile.Insert(logXmlTransactionFile.LastIndexOf(".xml"), "Start_" & currentDate.ToString("dd-MMM-yyyy_HH-mm-ss-fff"))
            _xmlTransactionInfoParameters.CreateXmlFileForTransactionInfoParameters(_pathAndFileNameStart)

            'Replace .xml at end of logXmlTransactionFile with "End" + _currentDate + ".xml"
            _pathAndFileNameEnd = logXmlTransactionFile.Insert(logXmlTransactionFile.LastIndexOf(".xml"), "End_" & currentDate.ToString("dd-MMM-yyyy_HH-mm-ss-fff"))
            _xmlTransactionInfoParameters.CreateXmlFileForTransactionInfoParameters(_pathAndFileNameEnd)
        End If

        _maintainConnection = maintainConnection
        _configurationFile = configurationFile
    End Sub

    Private Function InternalLogin(ByRef login As PRClientLogin, ByVal merchantId As String, ByVal clientId As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo) As MethodReturnCodes.MethodReturnCode
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.Failure

        ' Only merchantId is checked for zero length, so an empty clientId or password still
        ' reaches Login. Null or empty input returns Failure, while a rejection from the
        ' gateway returns LoginFailure.
        If merchantId Is Nothing Or clientId Is Nothing Or password Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo)
        ElseIf merchantId.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo)
        Else
            Dim clientType As PRClientLogin.PRLOGIN_CLIENTTYPE = PRClientLogin.PRLOGIN_CLIENTTYPE.PRLOGIN_CLIENTTYPE_STANDARD
            If _webClient Then
                clientType = PRClientLogin.PRLOGIN_CLIENTTYPE.PRLOGIN_CLIENTTYPE_WEBCLIENT
            End If

            ' Reset before every attempt so an expiry from an earlier call is not reported
            ' after a different outcome. Only the PASSWORDEXPIRED response sets it again.
            _passwordExpired = False
            login.PRLocaleId = _prLocaleId

            ' A response not listed below keeps returnCode at Failure and logs nothing.
            Select Case login.Login(merchantId, clientId, password, clientType)
                Case PRClientLogin.PRLOGIN_LOGINRESPONSE.PRLOGIN_LOGINRESPONSE_ALREADYLOGGEDIN
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Client already logged in", 0, _errorInfo)
                    returnCode = MethodReturnCodes.MethodReturnCode.LoginFailure
                Case PRClientLogin.PRLOGIN_LOGINRESPONSE.PRLOGIN_LOGINRESPONSE_INVALIDDATETIME
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Client's date/time is invalid relative to PayRouter server", 0, _errorInfo)
                    returnCode = MethodReturnCodes.MethodReturnCode.LoginFailure
                Case PRClientLogin.PRLOGIN_LOGINRESPONSE.PRLOGIN_LOGINRESPONSE_PASSWORDEXPIRED
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Client's password has expired", 0, _errorInfo)
                    _passwordExpired = True
                    returnCode = MethodReturnCodes.MethodReturnCode.LoginFailure
                Case PRClientLogin.PRLOGIN_LOGINRESPONSE.PRLOGIN_LOGINRESPONSE_INVALIDPASSWORD
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Client's password is invalid", 0, _errorInfo)
                    returnCode = MethodReturnCodes.MethodReturnCode.LoginFailure
                Case PRClientLogin.PRLOGIN_LOGINRESPONSE.PRLOGIN_LOGINRESPONSE_ERROR
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Error logging client in. ErrorMsg (PrClient.dll)=", login.strErrorMessage), 0, _errorInfo)
                    returnCode = MethodReturnCodes.MethodReturnCode.LoginFailure
                Case PRClientLogin.PRLOGIN_LOGINRESPONSE.PRLOGIN_LOGINRESPONSE_SUCCESS
                    _terminalInstructionTrigger = login.TerminalInstructionTrigger

                    ' Terminal instructions are fetched only when the trigger is exactly "T".
                    ' Any other value, including empty, is kept as is and counts as success.
                    If Not String.IsNullOrEmpty(_terminalInstructionTrigger) And _terminalInstructionTrigger = "T" Then
                        ' The instruction request is built on _session, not on the login
                        ' object passed in.
                        Dim terminalInstruction As New PRClientTerminalInstruction(_session)
                        ' A nonzero result from GetTerminalInstruction leaves returnCode at
                        ' Failure, not LoginFailure, even though the gateway accepted the
                        ' login. So Failure from this method can follow a successful login.
                        If terminalInstruction.GetTerminalInstruction() <> 0 Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Error occured in calling prClientTerminalInstruction.GetTerminalInstruction()", 0, Nothing)
                        Else
                            ' The trigger returned with the instruction replaces the one
                            ' received at login.
                            _terminalInstructionTrigger = terminalInstruction.TerminalInstructionTrigger
                            returnCode = MethodReturnCodes.MethodReturnCode.Success
                        End If
                    Else
                        returnCode = MethodReturnCodes.MethodReturnCode.Success
                    End If
            End Select
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' This overload follows the same flow as the String overload and differs only in the
    ''' password type. A change to either overload must be made to both to keep their results
    ''' alike.
    ''' </summary>
    Private Function InternalLogin(ByRef login As PRClientLogin, ByVal merchantId As String, ByVal clientId As String, ByVal password As Security.SecureString, ByRef connectionInfo As ConnectionInfo) As MethodReturnCodes.MethodReturnCode
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.Failure

        If merchantId Is Nothing Or clientId Is Nothing Or password Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo)
        ElseIf merchantId.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo)
        Else
            Dim clientType As PRClientLogin.PRLOGIN_CLIENTTYPE = PRClientLogin.PRLOGIN_CLIENTTYPE.PRLOGIN_CLIENTTYPE_STANDARD
            If _webClient Then
                clientType = PRClientLogin.PRLOGIN_CLIENTTYPE.PRLOGIN_CLIENTTYPE_WEBCLIENT
            End If

            _passwordExpired = False
            login.PRLocaleId = _prLocaleId

            Select Case login.Login(merchantId, clientId, password, clientType)
                Case PRClientLogin.PRLOGIN_LOGINRESPONSE.PRLOGIN_LOGINRESPONSE_ALREADYLOGGEDIN
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Client already logged in", 0, _errorInfo)
                    returnCode = MethodReturnCodes.MethodReturnCode.LoginFailure
                Case PRClientLogin.PRLOGIN_LOGINRESPONSE.PRLOGIN_LOGINRESPONSE_INVALIDDATETIME
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Client's date/time is invalid relative to PayRouter server", 0, _errorInfo)
                    returnCode = MethodReturnCodes.MethodReturnCode.LoginFailure
                Case PRClientLogin.PRLOGIN_LOGINRESPONSE.PRLOGIN_LOGINRESPONSE_PASSWORDEXPIRED
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Client's password has expired", 0, _errorInfo)
                    _passwordExpired = True
                    returnCode = MethodReturnCodes.MethodReturnCode.LoginFailure
                Case PRClientLogin.PRLOGIN_LOGINRESPONSE.PRLOGIN_LOGINRESPONSE_INVALIDPASSWORD
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Client's password is invalid", 0, _errorInfo)
                    returnCode = MethodReturnCodes.MethodReturnCode.LoginFailure
                Case PRClientLogin.PRLOGIN_LOGINRESPONSE.PRLOGIN_LOGINRESPONSE_ERROR
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Error logging client in. ErrorMsg (PrClient.dll)=", login.strErrorMessage), 0, _errorInfo)
                    returnCode = MethodReturnCodes.MethodReturnCode.LoginFailure
                Case PRClientLogin.PRLOGIN_LOGINRESPONSE.PRLOGIN_LOGINRESPONSE_SUCCESS
                    _terminalInstructionTrigger = login.TerminalInstructionTrigger

                    If Not String.IsNullOrEmpty(_terminalInstructionTrigger) And _terminalInstructionTrigger = "T" Then
                        Dim terminalInstruction As New PRClientTerminalInstruction(_session)
                        If terminalInstruction.GetTerminalInstruction() <> 0 Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Error occured in calling prClientTerminalInstruction.GetTerminalInstruction()", 0, Nothing)
                        Else
                            _terminalInstructionTrigger = terminalInstruction.TerminalInstructionTrigger
                            returnCode = MethodReturnCodes.MethodReturnCode.Success
                        End If
                    Else
                        returnCode = MethodReturnCodes.MethodReturnCode.Success
                    End If
            End Select
        End If

        Return returnCode
    End Function

End Class
