' Voids a previous card transaction through an Android IFSF processor, a cloud processor or a
' PayRouter processor, showing progress and errors on the device and printing receipts. The
' constructor stores the device request handler, configuration, till information and an optional
' receipt handler, and ProcessRequest checks each one before use. Android devices are handed off
' whole to ProcessAndroidIFSFTransaction. Otherwise the code logs in and follows one of two paths
' chosen by configuration mode; each path fetches receipt info, cancels, and prints two receipts.
' Any logged-in processor is logged out at the end, and the result is 0 on success and 1
' otherwise.
Imports Zenvito.Library.Common
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.PayRouter
Imports Zenvito.Library.TransactionData

Public Class VoidTransaction
    Private _errorInfo As ErrorInfo = Nothing
    Private _configuration As GuardianConfig = Nothing
    ''' <summary>
    ''' Used for every on-screen message, the reference prompt and printing.
    ''' </summary>
    Private _deviceRequestHandler As GuardianServerUtils.HandleDeviceRequest = Nothing
    Private _tillInformation As TillInformation = Nothing
    ''' <summary>
    ''' Optional; may stay Nothing and is still passed to each PrintReceipt call as is.
    ''' </summary>
    Private _receiptHandler As GuardianServerUtils.HandleReceiptData = Nothing

#Region "New Instance"

    ''' <summary>
    ''' If any of the three required arguments is Nothing, every field, the receipt handler
    ''' included, stays Nothing, and ProcessRequest then returns 1 at its null checks.
    ''' </summary>
    Public Sub New(ByRef requestHandler As GuardianServerUtils.HandleDeviceRequest,
                   ByRef configuration As GuardianConfig,
                   ByRef tillInformation As TillInformation,
                   Optional ByRef receiptHandler As GuardianServerUtils.HandleReceiptData = Nothing)
        If requestHandler Is Nothing Or configuration Is Nothing Or tillInformation Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Null value(s) passed", 0, _errorInfo, -1)
            Return
        End If

        _deviceRequestHandler = requestHandler
        _configuration = configuration
        _tillInformation = tillInformation
        _receiptHandler = receiptHandler

    End Sub

#End Region

#Region "Process Request"

    ''' <summary>
    ''' bypassDeviceRequest suppresses only the two msgVoidTransaction displays; prompts, error
    ''' messages and the disconnect message still appear. bypassReceiptInfo is read only outside the
    ''' rendered-receipt modes, where it skips the ReceiptInfo lookup so the cancel works from
    ''' transactionInfo as passed in.
    ''' </summary>
    Public Function ProcessRequest(ByRef transactionInfo As TransactionInfo,
                                   Optional ByVal bypassDeviceRequest As Boolean = False,
                                   Optional ByVal bypassReceiptInfo As Boolean = False) As Integer
        Const RETURN_VALUE_DEFAULT = 1

        Dim returnValue As Integer = RETURN_VALUE_DEFAULT
        Dim cancellationEngine As ITransactionProcessor = Nothing
        Dim cancelTransaction As Boolean = False

        If transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Null values(s) passed", 0, _errorInfo, -1)
            Return (returnValue)
        ElseIf _configuration Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Configuration member is nothing", 0, _errorInfo, -1)
            Return (returnValue)
        ElseIf _deviceRequestHandler Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "DeviceRequestHandler member is nothing", 0, _errorInfo, -1)
            Return (returnValue)
        ElseIf _tillInformation Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "TillInformation member is nothing", 0, _errorInfo, -1)
            Return (returnValue)
        ElseIf _configuration.ServerConfig.ChipAndPinDevice = "Android" Then
            Return ProcessAndroidIFSFTransaction(transactionInfo)
        End If

        cancellationEngine = GetTransactionProcessorObject(transactionInfo)

        Dim connectionInfo As New Zenvito.Library.PayRouter.ConnectionInfo()
        Dim currencyInfo As New Zenvito.Library.TransactionData.CurrencyInfo()

        Dim startTime As Date = Now

        ' Locale is set on the processor before login and every PayRouter request that follows.
        cancellationEngine.SetLocale(_configuration.ServerConfig.MerchantLanguageCode, _configuration.ServerConfig.PrLocaleId)

        If Not bypassDeviceRequest Then
            ' The void message is shown both before and after the optional reference prompt, so it
            ' is back on screen once the prompt ends.
            GuardianServerUtils.DisplayMessage(_deviceRequestHandler, GuardianServerUtils.Message.msgVoidTransaction, "", False)
        End If

        ' The operator is prompted only when both the merchant reference is empty and
        ' TransactionReference is Nothing. A prompt that returns False marks the void cancelled,
        ' but login is still attempted below, and the method ends with logout and a result of 1.
        If String.IsNullOrEmpty(transactionInfo.MerchantReferenceNumber) AndAlso transactionInfo.TransactionReference = Nothing Then
            cancelTransaction = Not GuardianServerUtils.PromptForTransactionReferenceNumber(_deviceRequestHandler, transactionInfo)
        End If

        If Not bypassDeviceRequest Then
            GuardianServerUtils.DisplayMessage(_deviceRequestHandler, GuardianServerUtils.Message.msgVoidTransaction, "", False)
        End If

        ' Login runs even when cancelTransaction is already True. On failure it shows the
        ' connect-to-server error and cancels, and LoggedIn then decides whether logout happens at
        ' the end.
        If cancellationEngine.LoginClient(_configuration.ServerConfig.PayrouterMerchantID, _
                                          _configuration.ServerConfig.PayrouterClientID, _
                                          _configuration.ServerConfig.PayrouterPassword, _
                                          Nothing, _
                                          False) _
                                      <> MethodReturnCodes.MethodReturnCode.METHODRETURNCODE_SUCCESS Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Failed logging client into PayRouter", 0, _errorInfo, -1)
            GuardianServerUtils.DisplayErrorMessage(_deviceRequestHandler, GuardianServerUtils.ErrorMessage.errorMsgConnectToServer, "")
            cancelTransaction = True
        End If

        If Not cancelTransaction Then
            ' Only these two exact mode strings take the rendered-receipt path; every other mode
            ' falls to the Else branch.
            If _configuration.ServerConfig.ConfigurationMode = "Semi Integrated (Serial) (Rendered Receipts)" Or _
               _configuration.ServerConfig.ConfigurationMode = "Semi Integrated (TCPIP) (Rendered Receipts)" Then
                ' Receipt info is fetched first only when the reference is -1, a PRN is set or a
                ' cloud GUID is set. For example, reference 1234 with empty PRN and GUID goes
                ' straight to CancelTransaction. `Or` evaluates all three tests.
                If transactionInfo.TransactionReference = -1 Or
                        Not String.IsNullOrEmpty(transactionInfo.TransactionPRN) Or
                        Not String.IsNullOrEmpty(transactionInfo.CloudClientTransactionReferenceGuid) Then
                    If cancellationEngine.ReceiptInfo(_configuration.ServerConfig.PayrouterMerchantID, _
                                                      _configuration.ServerConfig.PayrouterClientID, _
                                                      _configuration.ServerConfig.PayrouterPassword, _
                                                      _configuration.ServerConfig.PayrouterClientID, _
                                                      connectionInfo, _
                                                      transactionInfo, _
                                                      currencyInfo, _
                                                      False) <> MethodReturnCodes.MethodReturnCode.METHODRETURNCODE_SUCCESS Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Receipt Info processing failed", 0, _errorInfo, -1)
                        GuardianServerUtils.DisplayErrorMessage(_deviceRequestHandler, GuardianServerUtils.ErrorMessage.errorMsgVoidTransaction, "")
                        cancelTransaction = True
                    End If
                End If

                If Not cancelTransaction Then
                    ' A failed cancel logs, shows the void error and leaves returnValue at 1, with
                    ' no receipt printed.
                    If cancellationEngine.CancelTransaction(_configuration.ServerConfig.PayrouterMerchantID, _
                                                            _configuration.ServerConfig.PayrouterClientID, _
                                                            _configuration.ServerConfig.PayrouterPassword, _
                                                            connectionInfo, _
                                                            transactionInfo, _
                                                            "") <> MethodReturnCodes.MethodReturnCode.METHODRETURNCODE_SUCCESS Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Failed cancelling transaction", 0, _errorInfo, -1)
                        GuardianServerUtils.DisplayErrorMessage(_deviceRequestHandler, GuardianServerUtils.ErrorMessage.errorMsgVoidTransaction, "")
                    Else
                        ' Receipt data, including till information and the header-print flags, is
                        ' fetched only after a successful cancel. If this call fails the method
                        ' returns 1 even though the cancel went through.
                        If cancellationEngine.ReceiptData(_configuration.ServerConfig.PayrouterMerchantID, _
                                                          _configuration.ServerConfig.PayrouterClientID, _
                                                          _configuration.ServerConfig.PayrouterPassword, _
                                                          "", _
                                                          Nothing, _
                                                          transactionInfo, _
                                                          _tillInformation, _
                                                          _configuration.ServerConfig.PrintMerchantHeader, _
                                                          _configuration.ServerConfig.PrintCustomerHeader, _
                                                          False) <> MethodReturnCodes.MethodReturnCode.METHODRETURNCODE_SUCCESS Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Failed getting receipt data", 0, _errorInfo, -1)
                            GuardianServerUtils.DisplayErrorMessage(_deviceRequestHandler, GuardianServerUtils.ErrorMessage.errorMsgVoidTransaction, "")
                        Else
                            ' Two receipts are printed from the same transactionInfo and
                            ' startTime, the first with the flag True and the second with False.
                            GuardianServerUtils.PrintReceipt(_configuration, _tillInformation, _deviceRequestHandler, _receiptHandler, transactionInfo, True, startTime, False, False, False)
                            GuardianServerUtils.PrintReceipt(_configuration, _tillInformation, _deviceRequestHandler, _receiptHandler, transactionInfo, False, startTime, False, False, False)
                            returnValue = 0
                        End If
                    End If
                End If

            Else
                ' Outside the rendered-receipt modes, ReceiptInfo runs unless bypassReceiptInfo is
                ' set, and its failure cancels the void.
                If Not bypassReceiptInfo Then
                    If cancellationEngine.ReceiptInfo(_configuration.ServerConfig.PayrouterMerchantID, _
                                                _configuration.ServerConfig.PayrouterClientID, _
                                                _configuration.ServerConfig.PayrouterPassword, _
                                                _configuration.ServerConfig.PayrouterClientID, _
                                                connectionInfo, _
                                                transactionInfo, _
                                                currencyInfo, _
                                                False) <> MethodReturnCodes.MethodReturnCode.METHODRETURNCODE_SUCCESS Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Receipt Info processing failed", 0, _errorInfo, -1)
                        GuardianServerUtils.DisplayErrorMessage(_deviceRequestHandler, GuardianServerUtils.ErrorMessage.errorMsgVoidTransaction, "")
                        cancelTransaction = True

                    Else
                        ' A transaction already in POSTSUBMISSION_AUTHORISED after the lookup is
                        ' printed and returns 0 here; the condition at the cancel step then fails,
                        ' so CancelTransaction is not called for it.
                        If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.POSTSUBMISSION_AUTHORISED Then
                            GuardianServerUtils.PrintReceipt(_configuration, _tillInformation, _deviceRequestHandler, _receiptHandler, transactionInfo, True, startTime, False, False, False)
                            GuardianServerUtils.PrintReceipt(_configuration, _tillInformation, _deviceRequestHandler, _receiptHandler, transactionInfo, False, startTime, False, False, False)
                            returnValue = 0
                        End If

                        ' When VoidAssociatedPreauths is set, TransactionPRN is copied into
                        ' MerchantReferenceNumber before the cancel, so CancelTransaction sees the
                        ' PRN as the merchant reference. This happens only after a successful
                        ' lookup.
                        If transactionInfo.VoidAssociatedPreauths Then
                            transactionInfo.MerchantReferenceNumber = transactionInfo.TransactionPRN
                        End If

                    End If
                End If

                ' `Not` applies to the whole comparison. With bypassReceiptInfo set, the state
                ' tested is whatever the caller passed in.
                If Not cancelTransaction And Not transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.POSTSUBMISSION_AUTHORISED Then
                    If cancellationEngine.CancelTransaction(_configuration.ServerConfig.PayrouterMerchantID, _
                                                            _configuration.ServerConfig.PayrouterClientID, _
                                                            _configuration.ServerConfig.PayrouterPassword, _
                                                            connectionInfo, _
                                                            transactionInfo, _
                                                            "") <> MethodReturnCodes.MethodReturnCode.METHODRETURNCODE_SUCCESS Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Failed cancelling transaction", 0, _errorInfo, -1)
                        GuardianServerUtils.DisplayErrorMessage(_deviceRequestHandler, GuardianServerUtils.ErrorMessage.errorMsgVoidTransaction, "")
                    Else
                        ' Receipts are printed straight after a successful cancel; no ReceiptData
                        ' call is made on this path.
                        GuardianServerUtils.PrintReceipt(_configuration, _tillInformation, _deviceRequestHandler, _receiptHandler, transactionInfo, True, startTime, False, False, False)
                        GuardianServerUtils.PrintReceipt(_configuration, _tillInformation, _deviceRequestHandler, _receiptHandler, transactionInfo, False, startTime, False, False, False)
                        returnValue = 0
                    End If
                End If
            End If
        End If
        ' Runs on every exit after processor creation, failures included. It logs out only when
        ' login actually succeeded, with a disconnect message shown first.
        If cancellationEngine IsNot Nothing AndAlso cancellationEngine.LoggedIn Then
            GuardianServerUtils.DisplayMessage(_deviceRequestHandler, GuardianServerUtils.Message.msgDisconnectFromServer, "", False)
            cancellationEngine.LogoutClient(False)
        End If

        Return (returnValue)
    End Function

    ''' <summary>
    ''' A new AndroidIFSFProcessor is built per call from transactionInfo, configuration, device
    ''' handler and till information; the receipt handler is not passed. Any nonzero result from its
    ''' VoidTransaction logs an error, shows the void error and returns 1.
    ''' </summary>
    Private Function ProcessAndroidIFSFTransaction(ByVal transactionInfo As TransactionInfo) As Integer
        Const RETURNVALUE_DEFAULT As Integer = 1

        Dim returnValue As Integer = RETURNVALUE_DEFAULT
        Dim androidProcessor As New AndroidIFSFProcessor(transactionInfo, _configuration, _deviceRequestHandler, _tillInformation)

        If (androidProcessor.VoidTransaction(transactionInfo) <> 0) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Failed processing Android IFSF Void transaction", 0, _errorInfo, -1)
            GuardianServerUtils.DisplayErrorMessage(_deviceRequestHandler, GuardianServerUtils.ErrorMessage.errorMsgVoidTransaction, "")
        Else
            returnValue = 0
        End If

        Return (returnValue)
    End Function

    ''' <summary>
    ''' Builds the processor the same way as TransactionLookup does, except that
    ''' PayRouterProcessor's first argument is True here.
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
            Return (New Zenvito.Library.PayRouter.PayRouterProcessor(True, TextUtils.Concatenate(Zenvito.Library.Common.FileSystem.ParsePath(_configuration.ServerConfig.ConfigFileLocation, Zenvito.Library.Common.FileSystem.OS.Windows), _
                                                                                               _configuration.ServerConfig.ConfigFileName, "", "", "", "", "", "", "", "", "", "", "", "", ""), _
                                                                                               _configuration.ServerConfig.LogXmlTransaction, _
                                                                                               _configuration.ServerConfig.LogXmlTransactionFile))

        End If
    End Function

#End Region

#Region "Property Exposers"

    ''' <summary>
    ''' Never returns Nothing: a new ErrorInfo when _errorInfo is unset, otherwise
    ''' _errorInfo.GetCopy().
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
