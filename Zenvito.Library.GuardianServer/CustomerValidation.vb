' Reads a payment card through a PayRouterProcessor, then either authorises a sale or obtains a
' token for the card. Validate drives the sequence: it builds and logs in a new processor, calls
' ReadInsertedOrSwipedCard and then AuthoriseTransaction, and finally logs out. Every step returns
' 0 for success and 1 for failure. Progress text is kept in _statusMessage for the caller to poll
' through GetStatusMessage. A Forms timer refreshes that text from the processor while the long
' calls run. AbortTransaction sets a flag that only the card-wait loop checks.
Imports Zenvito.Library.Common
Imports Zenvito.Library.PayRouter
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.GuardianConfiguration
Imports System.ComponentModel
Imports System.Windows.Forms

Public Class CustomerValidation
    ''' <summary>
    ''' Passed to each ApplicationLog.Log call and exposed, as a copy, through ErrorInformation.
    ''' </summary>
    Private _errorInfo As ErrorInfo
    Private _configuration As GuardianConfig = Nothing
    ''' <summary>
    ''' Replaced by each Validate call. The private helpers and the timer handler all use it and
    ''' expect Validate to have set it first.
    ''' </summary>
    Private _transactionProcessor As PayRouterProcessor
    Private _tillInformation As TillInformation

    ''' <summary>
    ''' Set by AbortTransaction and cleared at the start of Validate. Only the card-wait loop and
    ''' the check just after it read this flag.
    ''' </summary>
    Private _abortTransaction As Boolean = False
    Private _statusMessage As String = ""
    Private _statusMessageTimer As Timer

    ''' <summary>
    ''' Fixed prompts assigned to _statusMessage as card reading moves from one stage to the next.
    ''' </summary>
    Private MSG_INSERTORSWIPE As String = "INSERT OR SWIPE CARD"
    Private MSG_REMOVECARD As String = "WAITING FOR CARD REMOVAL"
    Private MSG_WAITINGCVV As String = "WAITING FOR CVV ENTRY ON CARD MACHINE"

    ''' <summary>
    ''' Both arguments must be non-null. Otherwise the call logs a warning and returns, leaving
    ''' _configuration and _tillInformation as Nothing.
    ''' </summary>
    Public Sub New(ByRef configuration As GuardianConfig, ByRef tillInformation As TillInformation)
        If configuration Is Nothing Or tillInformation Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Sub
        End If

        _configuration = configuration
        _tillInformation = tillInformation
    End Sub

    ''' <summary>
    ''' Each call creates a new Forms timer that polls the processor every 200 ms. Its ticks arrive
    ''' through the thread's message queue, so the handler runs only while messages are being
    ''' processed.
    ''' </summary>
    Private Sub StartStatusMessageTimer()
        _statusMessage = "PROCESSING ..."

        _statusMessageTimer = New Timer()
        AddHandler _statusMessageTimer.Tick, AddressOf HandleStatusMessageTimerEvent
        _statusMessageTimer.Interval = 200
        _statusMessageTimer.Enabled = True
    End Sub

    ''' <summary>
    ''' Accepts a missing timer, so it can be called again after an earlier branch has already ended
    ''' it. Because it blanks _statusMessage, any prompt meant to show afterwards must be assigned
    ''' after this call.
    ''' </summary>
    Private Sub EndStatusMessageTimer()
        _statusMessage = ""

        If Not (_statusMessageTimer Is Nothing) Then
            _statusMessageTimer.Stop()
        End If
        _statusMessageTimer = Nothing
    End Sub

    ''' <summary>
    ''' Does nothing until a processor exists. Empty text from the processor falls back to
    ''' PROCESSING ...
    ''' </summary>
    Private Sub HandleStatusMessageTimerEvent(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not (_transactionProcessor Is Nothing) Then
            Dim statusMessage As String = ""

            'Get our status message from the transaction processor...
            statusMessage = _transactionProcessor.GetStatusMessage()
            If statusMessage.Length = 0 Then
                'Revert to default messages...
                _statusMessage = "PROCESSING ..."
            Else
                _statusMessage = statusMessage
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 only when a card was read, the card enquiry succeeded and, where asked for, CV2
    ''' was collected. Every other path returns 1.
    ''' </summary>
    Private Function ReadInsertedOrSwipedCard(ByRef transactionInfo As TransactionInfo, ByVal promptForCv2 As Boolean) As Integer
        Dim statusCode As Integer = 1
        Dim currentMode As TransactionInfo.TransactionMode = TransactionInfo.TransactionMode.Sale

        If transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed", 0, _errorInfo, -1)
            EndStatusMessageTimer()
            Return statusCode
        End If

        Dim endTransaction As Boolean = False
        Dim readTrackData As Boolean = False

        ' The deadline is fixed before StartTransaction, so the time spent starting counts toward
        ' the two minutes.
        Dim timeout As DateTime = DateTime.Now.AddSeconds(120)  '2 minutes

        'Before we start a transaction, set the allowed data entry types....
        transactionInfo.AddStartTransactionDataEntryType(TransactionInfo.DataEntryType.Chipped_and_pinned)
        transactionInfo.AddStartTransactionDataEntryType(TransactionInfo.DataEntryType.Mag_Stripe)

        _statusMessage = MSG_INSERTORSWIPE

        ' If StartTransaction does not succeed, the reader is never polled and the method returns
        ' 1.
        If _transactionProcessor.StartTransaction(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, _configuration.AdminConfig.PedLanguage, Nothing, transactionInfo, _tillInformation) <> MethodReturnCodes.MethodReturnCode.Success Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "StartTransaction processsing failed", 0, _errorInfo, -1)
        Else
            ' Polls until one of the statuses below ends the wait, AbortTransaction is called, or
            ' the deadline passes. Statuses not listed leave endTransaction False, so the loop
            ' carries on. DoEvents lets UI events, including an AbortTransaction call, run between
            ' polls.
            Do While Not endTransaction And Not _abortTransaction
                Application.DoEvents()

                'Keep reading/watching card reader....
                Dim status As PayRouterProcessor.CurrentCardReaderStatus = _transactionProcessor.GetCardReaderStatus(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, Nothing, Nothing)
                ' Insert and Swipe record Chipped_and_pinned, Tap records Contactless, and
                ' KeyEntered, Available and Removed record Mag_Stripe; these six go on to the card
                ' enquiry. Unknown, AbortByCustomer and Unsupported end the wait with
                ' readTrackData False, so the method returns 1.
                Select Case status
                    Case PayRouterProcessor.CurrentCardReaderStatus.Unknown
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Card Reader is unavailable.. aborting transaction", 0, _errorInfo, -1)
                        endTransaction = True
                    Case PayRouterProcessor.CurrentCardReaderStatus.Insert, PayRouterProcessor.CurrentCardReaderStatus.Swipe
                        transactionInfo.DataEntry = TransactionInfo.DataEntryType.Chipped_and_pinned

                        endTransaction = True
                        readTrackData = True
                    Case PayRouterProcessor.CurrentCardReaderStatus.Tap
                        transactionInfo.DataEntry = TransactionInfo.DataEntryType.Contactless
                        endTransaction = True
                        readTrackData = True

                    Case PayRouterProcessor.CurrentCardReaderStatus.KeyEntered, PayRouterProcessor.CurrentCardReaderStatus.Available, PayRouterProcessor.CurrentCardReaderStatus.Removed
                        transactionInfo.DataEntry = TransactionInfo.DataEntryType.Mag_Stripe
                        endTransaction = True
                        readTrackData = True

                    Case PayRouterProcessor.CurrentCardReaderStatus.AbortByCustomer
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Customer wished to abort transaction...", 0, _errorInfo, -1)
                        endTransaction = True

                    Case PayRouterProcessor.CurrentCardReaderStatus.Unsupported
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Card not accepted", 0, _errorInfo, -1)
                        endTransaction = True

                End Select

                'Have we timed out ? If so then end transaction...
                If Not endTransaction AndAlso (DateTime.Compare(DateTime.Now, timeout) > 0) Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "System timeout waiting for card to be inserted/tapped/swiped", 0, _errorInfo, -1)
                    endTransaction = True
                End If
                Application.DoEvents()
            Loop

            ' An abort that arrives in the same pass that ended the wait still skips the enquiry.
            If readTrackData And Not _abortTransaction Then
                ' The caller's mode is saved and the enquiry runs in TokeniseCard mode. Whatever
                ' the enquiry returns, the saved mode is put back after the Select.
                StartStatusMessageTimer()

                'Save our current transactionMode...
                currentMode = transactionInfo.TransMode

                'Force into tokenise card mode...
                transactionInfo.TransMode = TransactionInfo.TransactionMode.TokeniseCard

                'Lets validate our card using card enquiry...
                Dim responseCode As MethodReturnCodes.MethodReturnCode = _transactionProcessor.CardEnquiry(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, Nothing, transactionInfo, New CurrencyInfo(), False, False, False, True)
                ' Failed and Warning are handled alike: stop the timer, ask for card removal,
                ' reset the chip and PIN device, and keep statusCode at 1. Any other return code
                ' also leaves 1, but without a reset.
                Select Case responseCode
                    Case MethodReturnCodes.MethodReturnCode.Failed
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Card Enquiry request failed", 0, _errorInfo, -1)
                        EndStatusMessageTimer()
                        _statusMessage = MSG_REMOVECARD

                        _transactionProcessor.ResetChipAndPinDevice()

                    Case MethodReturnCodes.MethodReturnCode.Warning
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Card Enquiry request failed", 0, _errorInfo, -1)
                        EndStatusMessageTimer()
                        _statusMessage = MSG_REMOVECARD
                        _transactionProcessor.ResetChipAndPinDevice()

                    Case MethodReturnCodes.MethodReturnCode.Success
                        EndStatusMessageTimer()
                        _statusMessage = MSG_REMOVECARD

                        ' The mode is restored first so the next test sees the caller's mode. For
                        ' example, a Sale caller with promptForCv2 True gets 0 only if
                        ' GetCv2DataEntry succeeds, while a caller already in TokeniseCard mode
                        ' gets 0 with no CV2 prompt. DataEntry becomes KeyEntered, the same value
                        ' AuthoriseTransaction sets.
                        transactionInfo.TransMode = currentMode
                        transactionInfo.DataEntry = TransactionInfo.DataEntryType.KeyEntered
                        If transactionInfo.TransMode <> TransactionInfo.TransactionMode.TokeniseCard Then   'Don't need to collect cv2 for tokenise card...

                            If promptForCv2 Then
                                _statusMessage = MSG_WAITINGCVV
                                If _transactionProcessor.GetCv2DataEntry(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, Nothing, 0, 4, transactionInfo) <> MethodReturnCodes.MethodReturnCode.Success Then
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Failed getting cv2 data entry", 0, _errorInfo, -1)
                                Else
                                    statusCode = 0
                                End If
                            Else
                                statusCode = 0
                            End If
                        Else
                            statusCode = 0
                        End If

                End Select

                'Restore transaction mode...
                transactionInfo.TransMode = currentMode
            End If
        End If

        ' Blanks whatever prompt was set above, so the status text is empty when the method
        ' returns.
        EndStatusMessageTimer()
        Return statusCode
    End Function

    ''' <summary>
    ''' Returns 0 on success and 1 otherwise. DataEntry is forced to KeyEntered and TrackData is
    ''' emptied before either request. Only Sale mode is authorised. Every other mode, not just
    ''' TokeniseCard, requests a token with TokenAction.Get and, on success, marks the transaction
    ''' Completed.
    ''' </summary>
    Private Function AuthoriseTransaction(ByRef transactionInfo As TransactionInfo) As Integer
        Dim statusCode As Integer = 1

        If transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed", 0, _errorInfo, -1)
            Return statusCode
        End If

        'Do a pre-authorisation...
        transactionInfo.DataEntry = TransactionInfo.DataEntryType.KeyEntered
        transactionInfo.TrackData = ""

        StartStatusMessageTimer()
        If transactionInfo.TransMode = TransactionInfo.TransactionMode.Sale Then
            GuardianServerUtils.StoreVersionInfoInTransactionInfoObject(_tillInformation, transactionInfo)

            If _transactionProcessor.AuthoriseTransaction(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, Nothing, transactionInfo, False, False, False, False) <> MethodReturnCodes.MethodReturnCode.Success Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Transaction authorisation failed", 0, _errorInfo, -1)
            Else
                statusCode = 0
            End If
        Else
            'Tokenise card...
            transactionInfo.TokenCardAction = TransactionInfo.TokenAction.Get
            If _transactionProcessor.TokenAction(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, Nothing, transactionInfo) <> MethodReturnCodes.MethodReturnCode.Success Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Failed tokenising card number", 0, _errorInfo, -1)
            Else
                transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Completed
                statusCode = 0
            End If
        End If
        EndStatusMessageTimer()

        Return statusCode

    End Function

    ''' <summary>
    ''' Each call builds and logs in a new PayRouterProcessor, so nothing carries over between calls
    ''' except the objects given to the constructor. Returns 0 only if the card read and the
    ''' authorisation or tokenisation both succeed.
    ''' </summary>
    Public Function Validate(ByRef transactionInfo As TransactionInfo, ByVal promptForCv2 As Boolean) As Integer
        Dim statusCode As Integer = 1

        If transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed", 0, _errorInfo, -1)
            _statusMessage = ""
            Return statusCode
        End If

        _statusMessage = ""
        ' Clearing the flag here means an AbortTransaction call made between runs does not cancel
        ' the next one.
        _abortTransaction = False

        _transactionProcessor = New PayRouterProcessor(True, TextUtils.Concatenate(FileSystem.ParsePath(_configuration.ServerConfig.ConfigFileLocation, FileSystem.OS.Windows), _configuration.ServerConfig.ConfigFileName, "", "", "", "", "", "", "", "", "", "", "", "", ""))
        _transactionProcessor.SetLocale(_configuration.ServerConfig.MerchantLanguageCode, _configuration.ServerConfig.PrLocaleId)

        If _transactionProcessor.LoginClient(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, Nothing, True) <> MethodReturnCodes.MethodReturnCode.Success Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Connection/Login failed", 0, _errorInfo, -1)
        Else
            ' The helpers return Integer, which If converts to Boolean: 1 is True and takes the
            ' failure branch, and 0 is False and continues. AuthoriseTransaction therefore runs
            ' only after a card was read.
            If ReadInsertedOrSwipedCard(transactionInfo, promptForCv2) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Failed to obtain card details", 0, _errorInfo, -1)
            Else
                If AuthoriseTransaction(transactionInfo) Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Authorisation failed", 0, _errorInfo, -1)
                Else
                    statusCode = 0
                End If
            End If
        End If
        ' Runs whether or not login and the card steps succeeded.
        _transactionProcessor.LogoutClient(True)

        _statusMessage = ""
        Return statusCode
    End Function

    ''' <summary>
    ''' Takes effect only while ReadInsertedOrSwipedCard waits for a card. Once the enquiry or
    ''' authorisation has started, the flag is not read again until the next Validate clears it.
    ''' </summary>
    Public Sub AbortTransaction()
        _abortTransaction = True
    End Sub

    ''' <summary>
    ''' Empty before and after a Validate run. During one, it holds a stage prompt or the
    ''' processor's own text.
    ''' </summary>
    Public Function GetStatusMessage() As String
        Return _statusMessage
    End Function

    ''' <summary>
    ''' Returns a copy, or a new ErrorInfo when none exists, so callers cannot change the instance
    ''' held here.
    ''' </summary>
    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            If _errorInfo Is Nothing Then
                Return New ErrorInfo
            End If
            Return _errorInfo.GetCopy
        End Get
    End Property

End Class
