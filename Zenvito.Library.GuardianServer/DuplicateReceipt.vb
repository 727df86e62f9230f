' Reprints the receipts of an earlier card transaction on the till. A caller constructs
' DuplicateReceipt with the device request handler, the receipt data handler, the configuration
' and the till information, then calls ProcessRequest. ProcessRequest checks those members and
' builds a transaction processor through GetTransactionProcessorObject. If no transaction
' reference is set, it asks the device for one. It then fetches the receipt details from the
' processor and sends two prints through GuardianServerUtils.PrintReceipt. Failures return
' ERROR_GENERAL, most of them after logging through ApplicationLog, and a completed reprint
' returns OK.
Imports Zenvito.Library.Common
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.PayRouter

Public Class DuplicateReceipt

#Region "Class Variable Declarations"
    Private _errorInfo As ErrorInfo = Nothing
    Private _configuration As GuardianConfig = Nothing
    Private _deviceRequestHandler As GuardianServerUtils.HandleDeviceRequest = Nothing
    ''' <summary>
    ''' The constructor does not check this handler, so it can still be Nothing when it is handed to
    ''' PrintReceipt.
    ''' </summary>
    Private _receiptDataHandler As GuardianServerUtils.HandleReceiptData
    Private _tillInformation As TillInformation = Nothing
#End Region

#Region "Public Functions"

#Region "Constructors"
    ''' <summary>
    ''' When requestHandler, configuration or tillInformation is Nothing, the constructor only logs
    ''' and every field stays unset, so ProcessRequest fails its own member checks later instead of
    ''' the constructor throwing; otherwise receiptDataHandler is stored without a check.
    ''' </summary>
    Public Sub New(ByRef requestHandler As GuardianServerUtils.HandleDeviceRequest, ByRef receiptDataHandler As GuardianServerUtils.HandleReceiptData, ByRef configuration As GuardianConfig, ByRef tillInformation As TillInformation)

        If requestHandler Is Nothing Or configuration Is Nothing Or tillInformation Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
        Else
            _deviceRequestHandler = requestHandler
            _receiptDataHandler = receiptDataHandler
            _configuration = configuration
            _tillInformation = tillInformation
        End If
    End Sub
#End Region

    Public Function ProcessRequest(ByRef transactionInfo As TransactionInfo) As Integer

        Dim transProcessor As ITransactionProcessor

        Dim connection As New ConnectionInfo
        Dim transactionProcessed As Boolean = False
        ' Captured once, before any device prompt, and passed to both PrintReceipt calls, so both
        ' copies get the same time value.
        Dim processingTime = Now

        If transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null values(s) passed", 0, _errorInfo, -1)
            Return ErrorCodes.ERROR_GENERAL
        End If

        If _configuration Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Configuration member is nothing", 0, _errorInfo, -1)
            Return ErrorCodes.ERROR_GENERAL
        End If

        If _deviceRequestHandler Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "DeviceRequestHandler member is nothing", 0, _errorInfo, -1)
            Return ErrorCodes.ERROR_GENERAL
        End If

        If _tillInformation Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "TillInformation member is nothing", 0, _errorInfo, -1)
            Return ErrorCodes.ERROR_GENERAL
        End If

        ' Must follow the configuration check above, because GetTransactionProcessorObject reads
        ' _configuration without testing it for Nothing.
        transProcessor = GetTransactionProcessorObject(transactionInfo)
        transProcessor.SetLocale(_configuration.ServerConfig.MerchantLanguageCode _
                                 , _configuration.ServerConfig.PrLocaleId)

        GuardianServerUtils.DisplayMessage(_deviceRequestHandler, GuardianServerUtils.Message.msgDuplicateReceipt, "", False)

        If transactionInfo.TransactionReference = 0 Then

            ' The prompt's result is inverted. For example, if the prompt returns False the flag
            ' becomes True, the reprint block is skipped and the method returns ERROR_GENERAL with
            ' nothing printed; if it returns True the flag stays False and the reprint goes ahead.
            transactionProcessed = Not GuardianServerUtils.PromptForTransactionReferenceNumber(_deviceRequestHandler, transactionInfo)

        End If

        If transactionProcessed = False Then

            ' The mode is matched by exact string, so only these two rendered-receipt modes use
            ' ReceiptData; every other mode value, including a differently spelled one, goes to
            ' ReceiptInfo.
            If _configuration.ServerConfig.ConfigurationMode = "Semi Integrated (Serial) (Rendered Receipts)" Or _configuration.ServerConfig.ConfigurationMode = "Semi Integrated (TCPIP) (Rendered Receipts)" Then
                ' A True return from ReceiptData is treated as failure here. This call passes an
                ' empty string and Nothing where the other branch passes the client ID and a
                ' connection.
                If transProcessor.ReceiptData(_configuration.ServerConfig.PayrouterMerchantID _
                                              , _configuration.ServerConfig.PayrouterClientID _
                                              , _configuration.ServerConfig.PayrouterPassword _
                                              , "", Nothing _
                                              , transactionInfo, _tillInformation, _configuration.ServerConfig.PrintMerchantHeader _
                                              , _configuration.ServerConfig.PrintCustomerHeader, True) Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed getting receipt data", 0, _errorInfo, -1)
                    GuardianServerUtils.DisplayErrorMessage(_deviceRequestHandler, GuardianServerUtils.ErrorMessage.errorMsgDuplicateTransaction, "")
                    Return ErrorCodes.ERROR_GENERAL
                End If

                ' The two print calls differ only in the sixth argument, True and then False, the
                ' same order the other branch uses for its merchant and customer copies.
                GuardianServerUtils.PrintReceipt(_configuration, _tillInformation, _deviceRequestHandler, _receiptDataHandler _
                                            , transactionInfo, True, processingTime, False, False, True)

                GuardianServerUtils.PrintReceipt(_configuration, _tillInformation, _deviceRequestHandler, _receiptDataHandler _
                                                , transactionInfo, False, processingTime, False, False, True)

            Else

                ' As with ReceiptData, a True result means failure. The connection created at the
                ' top and a new CurrencyInfo are handed over, and the client ID is passed twice.
                If transProcessor.ReceiptInfo(_configuration.ServerConfig.PayrouterMerchantID _
                                              , _configuration.ServerConfig.PayrouterClientID _
                                              , _configuration.ServerConfig.PayrouterPassword _
                                              , _configuration.ServerConfig.PayrouterClientID, connection _
                                              , transactionInfo _
                                              , New CurrencyInfo, False) Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed duplicate receipt processing", 0, _errorInfo, -1)
                    GuardianServerUtils.DisplayErrorMessage(_deviceRequestHandler, GuardianServerUtils.ErrorMessage.errorMsgDuplicateTransaction, "")
                    Return ErrorCodes.ERROR_GENERAL
                End If

                'Print both merchant and customer receipt
                GuardianServerUtils.PrintReceipt(_configuration, _tillInformation, _deviceRequestHandler, _receiptDataHandler _
                                                    , transactionInfo, True, processingTime, False, False, True)

                GuardianServerUtils.PrintReceipt(_configuration, _tillInformation, _deviceRequestHandler, _receiptDataHandler _
                                            , transactionInfo, False, processingTime, False, False, True)


            End If

            Return ErrorCodes.OK

        End If

        ' Reached only when the reference prompt did not succeed, and no log entry is written on
        ' this path.
        Return ErrorCodes.ERROR_GENERAL

    End Function

#End Region

#Region "Private Members"

    ''' <summary>
    ''' Chooses the processor by AdminConfig.UseRetailCloud. Both branches build the config file
    ''' path the same way, from ConfigFileLocation parsed as a Windows path and then ConfigFileName.
    ''' </summary>
    Private Function GetTransactionProcessorObject(ByRef transactionInfo As TransactionInfo) As ITransactionProcessor

        If _configuration.AdminConfig.UseRetailCloud Then

            ' Only the cloud processor receives the DCC, cashback and donation switches. Gratuity
            ' is passed as enabled whenever GratuityPromptTypeOption is a non-empty string.
            Return New CloudPayRouter.CloudPayRouterProcessor( _
            TextUtils.Concatenate( _
                FileSystem.ParsePath(_configuration.ServerConfig.ConfigFileLocation, FileSystem.OS.Windows), _
                _configuration.ServerConfig.ConfigFileName, _
                "", "", "", "", "", "", "", "", "", "", "", "", ""), _
                _configuration.ServerConfig.LogXmlTransaction, _
                _configuration.ServerConfig.LogXmlTransactionFile, _
                _configuration.ServerConfig.DCCEnabled, _
                _configuration.ServerConfig.GratuityPromptTypeOption <> String.Empty, _
                _configuration.ServerConfig.CashbackEnabled, _
                _configuration.ServerConfig.DonationsEnabled)

        Else
            ' This processor takes only the config path and the XML logging settings after its
            ' fixed leading argument.
            Return New PayRouterProcessor(False, _
                TextUtils.Concatenate(FileSystem.ParsePath(_configuration.ServerConfig.ConfigFileLocation, FileSystem.OS.Windows), _
                _configuration.ServerConfig.ConfigFileName, _
                "", "", "", "", "", "", "", "", "", "", "", "", ""), _
                _configuration.ServerConfig.LogXmlTransaction, _
                _configuration.ServerConfig.LogXmlTransactionFile)

        End If

    End Function

#End Region

#Region "Properties"

    ''' <summary>
    ''' Never returns Nothing. When the field is unset it returns a new ErrorInfo; otherwise it
    ''' returns the result of GetCopy rather than the field itself.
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
