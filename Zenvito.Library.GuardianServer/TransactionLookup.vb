' Looks up an existing transaction's receipt details (a duplicate receipt) through either a cloud
' or a PayRouter transaction processor. The constructor stores the Guardian configuration, and
' ProcessRequest relies on it for everything it does. ProcessRequest checks its input and then
' picks a processor through GetTransactionProcessorObject. It sets the locale, requires at least
' one transaction reference, and hands transactionInfo to ReceiptInfo. It returns 0 only when
' ReceiptInfo reports success and 1 in every other case, while ErrorInformation exposes the error
' state passed to each log call.
Imports Zenvito.Library.Common
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.PayRouter
Imports Zenvito.Library.TransactionData

Public Class TransactionLookup
    ''' <summary>
    ''' Passed to every ApplicationLog.Log call; while it is Nothing, ErrorInformation hands out a
    ''' new empty ErrorInfo instead.
    ''' </summary>
    Private _errorInfo As ErrorInfo = Nothing
    Private _configuration As GuardianConfig = Nothing

#Region "New Instance"

    ''' <summary>
    ''' On a null configuration the constructor logs and returns without storing anything, so
    ''' ProcessRequest on that instance later stops at the configuration check and returns 1.
    ''' </summary>
    Public Sub New(ByRef configuration As GuardianConfig)
        If configuration Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Null value(s) passed", 0, _errorInfo, -1)
            Return
        End If

        _configuration = configuration
    End Sub

#End Region

#Region "Process Request"

    ''' <summary>
    ''' Result 0 matches RetCodes.RET_CODE_OK; 1 covers null input, missing configuration, no usable
    ''' reference and a failed ReceiptInfo call.
    ''' </summary>
    Public Function ProcessRequest(ByRef transactionInfo As TransactionInfo) As Integer
        Const RETURN_VALUE_DEFAULT = 1

        Dim returnValue As Integer = RETURN_VALUE_DEFAULT
        Dim cancelTransaction As Boolean = False

        If transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Null values(s) passed", 0, _errorInfo, -1)
            Return (returnValue)
        ElseIf _configuration Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Configuration member is nothing", 0, _errorInfo, -1)
            Return (returnValue)
        End If

        ' The processor is built before the reference check below, so a request rejected there has
        ' still constructed one.
        Dim transactionProcessor As ITransactionProcessor = GetTransactionProcessorObject(transactionInfo)

        Dim connectionInfo As New Zenvito.Library.PayRouter.ConnectionInfo()

        Dim startTime As Date = Now

        transactionProcessor.SetLocale(_configuration.ServerConfig.MerchantLanguageCode, _configuration.ServerConfig.PrLocaleId)

        ' At least one of three references must be present: a TransactionReference other than
        ' Nothing (its default value), a merchant reference number, or a cloud client GUID. For
        ' example, reference Nothing, merchant reference "" and GUID "X" passes. `And` evaluates
        ' all three tests, each of which is harmless to run.
        If transactionInfo.TransactionReference = Nothing And
           String.IsNullOrEmpty(transactionInfo.MerchantReferenceNumber) And
           String.IsNullOrEmpty(transactionInfo.CloudClientTransactionReferenceGuid) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Invalid transaction reference", 0, _errorInfo, -1)
            Return (returnValue)
        End If

        'DuplicateReceipt

        If Not cancelTransaction Then
            ' No LoginClient call precedes this; merchant ID, client ID and password go in with
            ' the call itself, along with a new empty CurrencyInfo. Any code other than
            ' METHODRETURNCODE_SUCCESS leaves returnValue at 1.
            If transactionProcessor.ReceiptInfo(_configuration.ServerConfig.PayrouterMerchantID, _
                                                _configuration.ServerConfig.PayrouterClientID, _
                                                _configuration.ServerConfig.PayrouterPassword, _
                                                _configuration.ServerConfig.PayrouterClientID, _
                                                connectionInfo, _
                                                transactionInfo, _
                                                New Zenvito.Library.TransactionData.CurrencyInfo(), _
                                                False) <> MethodReturnCodes.MethodReturnCode.METHODRETURNCODE_SUCCESS Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Failed duplicate receipt processing", 0, _errorInfo, -1)
            Else
                returnValue = 0
            End If
        End If

        Return (returnValue)

    End Function

#End Region

#Region "Others"

    ''' <summary>
    ''' UseRetailCloud selects the cloud processor, which also receives the DCC, cashback and
    ''' donations flags plus a gratuity flag that is True whenever GratuityPromptTypeOption is
    ''' non-empty. Both processors get the config file path built from the parsed (Windows) location
    ''' joined with the file name. PayRouterProcessor's first argument is False here, whereas
    ''' VoidTransaction passes True.
    ''' </summary>
    Private Function GetTransactionProcessorObject(ByRef transactionInfo As TransactionInfo) As ITransactionProcessor
        If _configuration.AdminConfig.UseRetailCloud Then
            Return (New Zenvito.Library.CloudPayRouter.CloudPayRouterProcessor(TextUtils.Concatenate(Zenvito.Library.Common.FileSystem.ParsePath(_configuration.ServerConfig.ConfigFileLocation, Zenvito.Library.Common.FileSystem.OS.Windows), _
                                                                                                                    _configuration.ServerConfig.ConfigFileName, "", "", "", "", "", "", "", "", "", "", "", "", ""), _
                                                                                                                    _configuration.ServerConfig.LogXmlTransaction, _
                                                                                                                    _configuration.ServerConfig.LogXmlTransactionFile, _
                                                                                                                    _configuration.ServerConfig.DCCEnabled, _
                                                                                                                    Not String.IsNullOrEmpty(_configuration.ServerConfig.GratuityPromptTypeOption), _
                                                                                                                    _configuration.ServerConfig.CashbackEnabled, _
                                                                                                                    _configuration.ServerConfig.DonationsEnabled))
        Else
            Return (New Zenvito.Library.PayRouter.PayRouterProcessor(False, TextUtils.Concatenate(Zenvito.Library.Common.FileSystem.ParsePath(_configuration.ServerConfig.ConfigFileLocation, Zenvito.Library.Common.FileSystem.OS.Windows), _
                                                                                               _configuration.ServerConfig.ConfigFileName, "", "", "", "", "", "", "", "", "", "", "", "", ""), _
                                                                                               _configuration.ServerConfig.LogXmlTransaction, _
                                                                                               _configuration.ServerConfig.LogXmlTransactionFile))

        End If
    End Function

#End Region

#Region "Property Exposers"

    ''' <summary>
    ''' Callers never receive Nothing: they get _errorInfo.GetCopy() when the field is set, or a new
    ''' ErrorInfo otherwise.
    ''' </summary>
    ReadOnly Property ErrorInformation() As Zenvito.Library.Common.ErrorInfo
        Get
            If _errorInfo Is Nothing Then
                Return (New Zenvito.Library.Common.ErrorInfo())
            Else
                Return (_errorInfo.GetCopy())
            End If
        End Get
    End Property

#End Region

End Class
