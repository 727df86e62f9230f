' Manages a PayRouter session that fetches a batch of PAN tokens using merchant credentials held
' in a GuardianConfig. Callers construct it with the configuration, then call
' CreatePayrouterConnection to build the processor and log in. They then call GetBulkPanTokens to
' hand a TokenInfo to the processor and finish with EndTransaction to log out. Failures are
' reported as fixed text through ErrorMessage, which reads the shared _errorMessage field.
Imports Zenvito.Library.Common
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.PayRouter
Imports Zenvito.Library.TransactionData

Public Class BulkPanTokens

    ''' <summary>
    ''' Set only by the constructor; every PayRouter path, locale and credential is read from its
    ''' ServerConfig.
    ''' </summary>
    Private _configuration As GuardianConfig = Nothing


    ''' <summary>
    ''' Nothing until CreatePayrouterConnection runs, so that method must be called before
    ''' GetBulkPanTokens.
    ''' </summary>
    Private _transactionProcessor As PayRouterProcessor = Nothing

    Private _errorInfo As ErrorInfo

    ''' <summary>
    ''' Holds the text of the most recent failure; no method clears it, so a later success leaves
    ''' the earlier message in place.
    ''' </summary>
    Private _errorMessage As String = ""

    Private Const ERR_CONNECTIONFAILED = "SERVER CONNECTION FAILED"
    Private Const ERR_GETPANTOKENSFAILED = "GET PANTOKENS FAILED"

    ''' <summary>
    ''' initialiser for class BulkPanTokens
    ''' </summary>
    ''' <param name="configuration">(input) main guardian configuration </param>
    Public Sub New(ByRef configuration As GuardianConfig)

        ' On a null configuration the call is logged and the field stays Nothing.
        If configuration Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Important, "Null value(s) passed", 0, _errorInfo)
            Exit Sub
        End If

        _configuration = configuration


    End Sub

    Public Function CreatePayrouterConnection() As Integer

        ' Returns 0 on successful login and 1 otherwise, the opposite sense to the Boolean
        ' returned by GetBulkPanTokens.
        Dim nResult As Integer = 1

        ' The config file path joins the parsed folder location with the file name; each call
        ' replaces any earlier processor.
        _transactionProcessor = New PayRouterProcessor(True, TextUtils.Concatenate(FileSystem.ParsePath(_configuration.ServerConfig.ConfigFileLocation), _configuration.ServerConfig.ConfigFileName))

        _transactionProcessor.SetLocale(_configuration.ServerConfig.MerchantLanguageCode, _configuration.ServerConfig.PrLocaleId)

        ' Login uses the same merchant ID, client ID and password that GetBulkPanTokens sends
        ' again with its request.
        If _transactionProcessor.LoginClient(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, Nothing) = MethodReturnCodes.MethodReturnCode.SUCCESS Then
            nResult = 0
        Else
            _errorMessage = ERR_CONNECTIONFAILED
        End If

        CreatePayrouterConnection = nResult

    End Function

    Public Function GetBulkPanTokens(ByRef tokenInfo As TokenInfo) As Boolean

        ' Stays False for a null tokenInfo, so the caller receives False in that case.
        Dim bIsSuccess As Boolean = False

        If tokenInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Important, "Null value(s) passed", 0, _errorInfo)
            Exit Function

        End If

        ' The credentials are sent again with the request, and tokenInfo is passed on to the
        ' processor by reference.
        Dim nRetCode As MethodReturnCodes.MethodReturnCode = _transactionProcessor.GetBulkPanTokens(_configuration.ServerConfig.PayrouterMerchantID, _
                                                                                  _configuration.ServerConfig.PayrouterClientID, _
                                                                                  _configuration.ServerConfig.PayrouterPassword, _
                                                                                  Nothing, tokenInfo)

        If nRetCode <> MethodReturnCodes.MethodReturnCode.SUCCESS Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Important, "GetBulkPantokens failed", 0, _errorInfo)
            _errorMessage = ERR_GETPANTOKENSFAILED
        Else
            bIsSuccess = True
        End If

        GetBulkPanTokens = bIsSuccess

    End Function

    Public Sub EndTransaction()

        ' The guard lets EndTransaction be called even when no connection was ever created.
        If _transactionProcessor IsNot Nothing Then

            _transactionProcessor.LogoutClient()
        End If


    End Sub

    ''' <summary>
    ''' get error message if getbulkpantokens failed
    ''' </summary>
    Public ReadOnly Property ErrorMessage As String
        Get
            ErrorMessage = _errorMessage
        End Get
    End Property

End Class
