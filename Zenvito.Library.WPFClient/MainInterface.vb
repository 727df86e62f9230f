' Serves one request at a time by showing WPF windows, writing each outcome (Success,
' QuestionResponse, ReturnValue) back into the RequestDetails object the caller set. GetInputValue
' sends each request, by its type and tax-free flag, to a transaction window, a tax-free window, a
' split-payment dialog or a token-selection dialog. Window references live in fields across calls,
' so a run of non-modal requests can update the window already on screen; modal windows are
' dropped after each request. Button and cancel states read from the windows are cached in fields,
' and some properties re-read a live window before falling back to the cache. Callers set Request,
' Config and OwnerForm before GetInputValue; the close and cancel functions drop a window and
' clear _displayed.
Imports System.Environment
Imports System.Windows
Imports Zenvito.Library.Common
Imports Zenvito.Library.Common.RequestConstants
Imports Zenvito.Library.Common.MessageConstants
Imports Zenvito.Library.Localisation

Public Class MainInterface

    ''' <summary>
    ''' Request being served; GetInputValue and the handlers write results into this same object, so
    ''' the caller reads them from the instance it assigned.
    ''' </summary>
    Private _request As RequestDetails
    ''' <summary>
    ''' Transaction window kept between calls while non-modal requests are running; set to Nothing
    ''' after a modal request and by CancelDisplayMessage or CloseTransForm.
    ''' </summary>
    Private _Transaction As MainWindow
    ''' <summary>
    ''' Holds the OK state read from the last transaction or tax-free window; GetInputValue clears
    ''' it before each request.
    ''' </summary>
    Private _okClicked As Boolean = False
    Private _reprintClicked As Boolean = False
    ''' <summary>
    ''' True once the current non-modal window has been shown. While it is True, later non-modal
    ''' requests change button or message state on that window instead of only showing it. Every
    ''' close or cancel function here sets it back to False.
    ''' </summary>
    Private _displayed As Boolean = False
    ''' <summary>
    ''' Window created and shown by StartUpDisplay; kept apart from _ownerForm, which the caller
    ''' supplies as the owner of the other windows.
    ''' </summary>
    Private _background As Background
    Private _guardianConfig As Zenvito.Library.GuardianConfiguration.GuardianConfig
    ''' <summary>
    ''' Cached cancel state; filled from the transaction window after each request and set True by
    ''' the split-payment handler when all tenders are cancelled.
    ''' </summary>
    Private _transCancelled As Boolean = False
    Private _displayKeyPadPressed As Boolean = False
    Private _keyCardButtonPressed As Boolean = False
    Private _splitTenderPressed As Boolean = False
    Private _taxfreeIssuePressed As Boolean = False
    Private _taxfreeVoidPressed As Boolean = False
    Private _taxfreeRePrintPressed As Boolean = False
    Private _taxfreeReIssuePressed As Boolean = False
    Private _taxfreeCancelPressed As Boolean = False
    ''' <summary>
    ''' Tax-free window, kept between non-modal tax-free requests and dropped after modal ones, the
    ''' same way as _Transaction.
    ''' </summary>
    Private _taxfreeWindow As TaxFree
    Private _splitPaymentWindow As SplitPayment
    Private _taxfreeTokenWindow As TaxfreeTokenSelection
    Private _startUpLeft As Double = 0
    Private _startUpTop As Double = 0
    ''' <summary>
    ''' Set by HandleSplitPaymentsWindow when the dialog reports that tender; this class only ever
    ''' sets these to True, so a True stays for later requests.
    ''' </summary>
    Private _processSplitTender1 As Boolean = False
    Private _processSplitTender2 As Boolean = False
    Private _processSplitTender3 As Boolean = False
    Private _validTenderSelected As Boolean = False
    Private _splitTenderAllCancelled As Boolean = False
    Private _gbCardPressed As Boolean = False
    Private _phoneNumberPressed As Boolean = False
    Private _passportPressed As Boolean = False

    ''' <summary>
    ''' Owner given to the transaction, tax-free and split-payment windows; the transaction and
    ''' tax-free windows use CenterOwner, so they open centred on it.
    ''' </summary>
    Private _ownerForm As Background

    Public Property StartUpLeft As Double
        Get
            Return _startUpLeft
        End Get
        Set(value As Double)
            _startUpLeft = value
        End Set
    End Property

    Public Property StartUpTop As Double
        Get
            Return _startUpTop
        End Get
        Set(value As Double)
            _startUpTop = value
        End Set
    End Property

    Public Property Request() As RequestDetails
        Get
            Return _request
        End Get
        Set(ByVal value As RequestDetails)
            _request = value
        End Set
    End Property

    Public Property OkClicked() As Boolean
        Get
            Return _okClicked
        End Get
        Set(ByVal clicked As Boolean)
            _okClicked = clicked
        End Set
    End Property

    Public Property Displayed() As Boolean
        Get
            Return _displayed
        End Get
        Set(ByVal value As Boolean)
            _displayed = value
        End Set
    End Property

    Public Property Config() As Zenvito.Library.GuardianConfiguration.GuardianConfig
        Get
            Return _guardianConfig
        End Get
        Set(ByVal value As Zenvito.Library.GuardianConfiguration.GuardianConfig)
            _guardianConfig = value
        End Set
    End Property

    ''' <summary>
    ''' Prefers the live transaction window, then the live tax-free window, and only then the cached
    ''' field. A value set through the setter is therefore overwritten on the next read while either
    ''' window exists. After a modal request drops the window, it returns what GetInputValue copied
    ''' before dropping it.
    ''' </summary>
    Public Property TransactionCancelled() As Boolean
        Get
            If _Transaction IsNot Nothing Then
                _transCancelled = _Transaction.UserCancelledTransaction
            ElseIf _taxfreeWindow IsNot Nothing Then
                _transCancelled = _taxfreeWindow.UserCancelledTransaction
            End If
            Return _transCancelled
        End Get
        Set(ByVal cancel As Boolean)
            _transCancelled = cancel
        End Set
    End Property

    ''' <summary>
    ''' Same lookup order as TransactionCancelled: live transaction window, then tax-free window,
    ''' then the cached value.
    ''' </summary>
    Public Property KeyPadDisplayed() As Boolean
        Get
            If _Transaction IsNot Nothing Then
                _displayKeyPadPressed = _Transaction.UserPressedKeypadButton
            ElseIf _taxfreeWindow IsNot Nothing Then
                _displayKeyPadPressed = _taxfreeWindow.UserPressedKeypadButton
            End If
            Return _displayKeyPadPressed
        End Get
        Set(ByVal keypad As Boolean)
            _displayKeyPadPressed = keypad
        End Set
    End Property

    ''' <summary>
    ''' Same lookup order as TransactionCancelled, for the key-card button.
    ''' </summary>
    Public Property KeyCardPressed() As Boolean
        Get
            If _Transaction IsNot Nothing Then
                _keyCardButtonPressed = _Transaction.UserPressedKeyCardButton
            ElseIf _taxfreeWindow IsNot Nothing Then
                _keyCardButtonPressed = _taxfreeWindow.UserPressedKeyCardButton
            End If
            Return _keyCardButtonPressed
        End Get
        Set(ByVal keycard As Boolean)
            _keyCardButtonPressed = keycard
        End Set
    End Property

    ''' <summary>
    ''' Set only after a tax-free request that reads the window's state. Until the next such
    ''' request, it keeps the value from the last one.
    ''' </summary>
    Public ReadOnly Property TaxfreeIssuePressed() As Boolean
        Get
            Return _taxfreeIssuePressed
        End Get
    End Property

    Public ReadOnly Property TaxfreeVoidPressed() As Boolean
        Get
            Return _taxfreeVoidPressed
        End Get
    End Property

    Public ReadOnly Property TaxfreeRePrintPressed() As Boolean
        Get
            Return _taxfreeRePrintPressed
        End Get
    End Property

    Public ReadOnly Property TaxfreeReIssuePressed() As Boolean
        Get
            Return _taxfreeReIssuePressed
        End Get
    End Property

    ''' <summary>
    ''' Holds the tax-free window's UserCancelledTransaction flag as read after the last tax-free
    ''' request. It is separate from TransactionCancelled.
    ''' </summary>
    Public ReadOnly Property TaxfreeCancelPressed() As Boolean
        Get
            Return _taxfreeCancelPressed
        End Get
    End Property

    ''' <summary>
    ''' Consults only the transaction window; without one it returns the value cached at the end of
    ''' GetInputValue.
    ''' </summary>
    Public ReadOnly Property SplitTenderPressed() As Boolean
        Get
            If _Transaction IsNot Nothing Then
                _splitTenderPressed = _Transaction.SplitTenderPressed
            End If
            Return _splitTenderPressed
        End Get
    End Property

    ''' <summary>
    ''' The split-payment window is not dropped after use, so this normally reads the dialog's
    ''' current flag. It uses the cache only after CloseSplitTenderForm has cleared the window.
    ''' </summary>
    Public ReadOnly Property ValidTenderSelected() As Boolean
        Get
            If _splitPaymentWindow IsNot Nothing Then
                _validTenderSelected = _splitPaymentWindow.ValidTenderSelected
            End If
            Return _validTenderSelected
        End Get
    End Property

    Public ReadOnly Property AllSplitTendersCancelled() As Boolean
        Get
            If _splitPaymentWindow IsNot Nothing Then
                _splitTenderAllCancelled = _splitPaymentWindow.AllTendersCancelled
            End If
            Return _splitTenderAllCancelled
        End Get
    End Property

    ''' <summary>
    ''' Set by HandleTaxfreeTokenWindow from the last token selection; the token window itself is
    ''' discarded right after.
    ''' </summary>
    Public ReadOnly Property GBCardPressed() As Boolean
        Get
            Return _gbCardPressed
        End Get
    End Property

    Public ReadOnly Property PhoneNumberPressed() As Boolean
        Get
            Return _phoneNumberPressed
        End Get
    End Property

    Public ReadOnly Property PassportPressed() As Boolean
        Get
            Return _passportPressed
        End Get
    End Property


    Public Property OwnerForm() As Background
        Get
            Return _ownerForm
        End Get
        Set(ByVal form As Background)
            _ownerForm = form
        End Set
    End Property

    ''' <summary>
    ''' Shows the window for the current request and returns the string the user entered. It returns
    ''' an empty string when the request type shows nothing, when the split or token dialogs handle
    ''' it, or when an exception occurs. Request must be set first; with Request Nothing, the first
    ''' access throws and is logged.
    ''' </summary>
    Public Function GetInputValue() As String
        Dim returnedString As String = ""
        Dim not_modal As Boolean = False

        Try

            ' Reset so that an OK from an earlier request cannot count for this one, including on
            ' the branches that never read a window.
            _okClicked = False

            ' The request's TaxfreeWindow flag overrides its type. Even a TaxfreeTokenSelection
            ' request goes through HandleTaxFreeRequests when the flag is set, instead of the
            ' branch below.
            If _request.TypeofRequest = RequestType.TaxFreeMessage OrElse _request.TaxfreeWindow Then
                HandleTaxFreeRequests(returnedString)

            ElseIf _request.TypeofRequest <= 0 Then
                ' A zero or negative type shows nothing and is reported as successful at once.
                _request.Success = True


            ElseIf _request.TypeofRequest = RequestType.SplitTenders Then
                ' Split and token dialogs put their results in fields only; returnedString stays
                ' empty on these two paths.
                HandleSplitPaymentsWindow()

            ElseIf _request.TypeofRequest = RequestType.TaxfreeTokenSelection Then
                HandleTaxfreeTokenWindow()

            Else
                ' Reuses the live window so a run of non-modal requests keeps acting on the window
                ' already on screen.
                If _Transaction Is Nothing Then
                    _Transaction = New MainWindow
                End If
                _Transaction.RequestDetails = _request
                _Transaction.GuardianConfig = _guardianConfig
                _Transaction.Owner = _ownerForm
                _Transaction.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner

                'Messages / Informations that are check on CheckTicket call that should be non modal.
                If _request.TypeofRequest = RequestType.CardDetailsRequest OrElse _request.TypeofRequest = RequestType.ShowHideCancelButton _
                    OrElse _request.TypeofRequest = RequestType.PromptAndRequestAsync OrElse _request.TypeofRequest = RequestType.CardDetailsRequestAsync _
                    OrElse _request.TypeofRequest = RequestType.ShowHideKeyCardButton OrElse _request.TypeofRequest = RequestType.CardDetailsKeyCardRequestAsync _
                    OrElse _request.TypeofRequest = RequestType.CardDetailsKeyCardRequest OrElse _request.TypeofRequest = RequestType.ShowHideKeyPadButton _
                    OrElse _request.TypeofRequest = RequestType.CardDetailsKeyPadRequestAsync OrElse _request.TypeofRequest = RequestType.CardDetailsKeyPadRequest _
                    OrElse _request.TypeofRequest = RequestType.ShowHideSplitTenderButton OrElse _request.TypeofRequest = RequestType.SplitTenderAsyncLoyaltyCard _
                    OrElse _request.TypeofRequest = RequestType.SplitTenderAsync Then

                    ' These types open the window with Show rather than ShowDialog, so the call
                    ' returns at once. Success is then reported True whether or not OK was
                    ' pressed, and the window stays referenced for later updates.
                    not_modal = True

                    ' The first non-modal request only shows the window, which builds itself from
                    ' RequestDetails. Later ones apply that type's display and enable flags to the
                    ' open window. For example, ShowHideCancelButton arriving second calls
                    ' ShowHideCancelButton with DisplayCancelButton and EnableCancelButton.
                    If _displayed = True Then
                        Select Case _request.TypeofRequest

                            Case RequestType.ShowHideCancelButton
                                _Transaction.ShowHideCancelButton(_request.DisplayCancelButton, _request.EnableCancelButton)

                            Case RequestType.ShowHideKeyCardButton
                                _Transaction.ShowHideKeyCardButton(_request.DisplayKeyCardButton, _request.EnableKeyCardButton)

                            Case RequestType.ShowHideKeyPadButton
                                _Transaction.ShowHideKeyPadButton(_request.DisplayKeyPadButton, _request.EnableKeyPadButton)

                            Case RequestType.PromptAndRequestAsync, RequestType.CardDetailsRequestAsync
                                _Transaction.CancelButtonEnableDisable(_request.EnableCancelButton, _request.DisplayCancelButton)

                            Case RequestType.CardDetailsKeyCardRequestAsync, RequestType.CardDetailsKeyCardRequest
                                _Transaction.KeyCardButtonEnableDisable(_request.EnableKeyCardButton, _request.DisplayKeyCardButton)

                            Case RequestType.CardDetailsKeyPadRequest, RequestType.CardDetailsKeyPadRequestAsync
                                _Transaction.KeyPadButtonEnableDisable(_request.EnableKeyPadButton, _request.DisplayKeyPadButton)

                            Case RequestType.ShowHideSplitTenderButton
                                _Transaction.ShowHideSplitTenderButton(_request.DisplaySplitTenderButton, _request.EnableSplitTenderButton)

                            Case RequestType.CardDetailsRequest
                                _Transaction.UpdateMessage(_request.Message)
                            Case RequestType.SplitTenderAsync, RequestType.SplitTenderAsyncLoyaltyCard
                                _Transaction.SplitTenderButtonEnableDisable(_request.EnableSplitTenderButton, _request.DisplaySplitTenderButton)


                        End Select

                        _Transaction.Show()

                    Else

                        _Transaction.Show()
                        _displayed = True

                    End If

                Else

                    ' Every other type is modal: this blocks until the user closes the window.
                    _Transaction.ShowDialog()

                End If

                ' For non-modal requests this is read straight after Show, so it is the window's
                ' OK state at that moment.
                _okClicked = _Transaction.OKClicked

                ' Example: a non-modal request with no OK gives Success True; a modal window
                ' closed without OK gives Success False.
                If (_okClicked = True) Then
                    _request.Success = True
                ElseIf (not_modal = True) Then
                    _request.Success = True
                Else
                    _request.Success = False
                End If

                'some messages expect the application to return true or false, here are the requests which depend on the user pressing okay or cancel
                If _request.TypeofRequest = RequestType.Question OrElse _request.TypeofRequest = RequestType.PromptAndRequest Then  'question
                    ' Question and PromptAndRequest always end with Success True; the answer is in
                    ' QuestionResponse, 0 for OK and 1 for anything else.
                    If _okClicked = True Then
                        _request.QuestionResponse = 0
                        _request.Success = True
                    Else
                        _request.QuestionResponse = 1
                        _request.Success = True
                    End If
                End If

                If _request.TypeofRequest = RequestType.CardExpiredTaxFreeId Then  'question
                    ' Reprint is checked first, so it wins over OK: reprint gives 2, OK gives 0,
                    ' anything else gives 1, and Success is True in all three cases.
                    _reprintClicked = _Transaction.RePrintClicked
                    If _reprintClicked = True Then
                        _request.QuestionResponse = 2
                        _request.Success = True
                    ElseIf _okClicked = True Then
                        _request.QuestionResponse = 0
                        _request.Success = True
                    Else
                        _request.QuestionResponse = 1
                        _request.Success = True
                    End If
                End If

                ' Copied before the window may be dropped below, so the cancel, keypad, key-card
                ' and split-tender properties still report this request afterwards.
                _transCancelled = _Transaction.UserCancelledTransaction
                _displayKeyPadPressed = _Transaction.UserPressedKeypadButton
                _keyCardButtonPressed = _Transaction.UserPressedKeyCardButton
                _splitTenderPressed = _Transaction.SplitTenderPressed

                returnedString = _Transaction.ValueReturned
                ' The entered value is both returned and stored in ReturnValue, so callers can use
                ' either.
                _request.ReturnValue = _Transaction.ValueReturned

                'Only display the single input box. The other GUIs are displayed directly when required
                If not_modal = False Then
                    ' Only modal windows are discarded; the next modal request builds a new one. A
                    ' non-modal window stays for further updates until a close or cancel call.
                    _Transaction = Nothing
                End If

            End If

        Catch ex As Exception
            ' The exception is logged and swallowed. The caller gets whatever returnedString held,
            ' and Success may still carry its earlier value.
            ApplicationLog.LogException(ex, 0, New ErrorInfo(), -1)
        End Try

        GetInputValue = returnedString

    End Function

    ''' <summary>
    ''' Closes and forgets the transaction window only; the tax-free and split windows are
    ''' untouched. Always returns 0.
    ''' </summary>
    Public Function CancelDisplayMessage() As Integer
        If (_Transaction IsNot Nothing) Then
            _Transaction.Close()
            _Transaction = Nothing
            _displayed = False
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Tax-free counterpart of CancelDisplayMessage; clearing _displayed means the next non-modal
    ''' request shows its window fresh.
    ''' </summary>
    Public Function CancelTaxFreeDisplayMessage() As Integer
        If (_taxfreeWindow IsNot Nothing) Then
            _taxfreeWindow.Close()
            _taxfreeWindow = Nothing
            _displayed = False
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Returns 1 even when creating or showing the background fails, since returnValue is never
    ''' changed; failures only reach the log.
    ''' </summary>
    Public Function StartUpDisplay() As Integer
        Dim returnValue As Integer = 1
        Try
            _background = New Background()
            _background.GuardianConfig = _guardianConfig
            _background.Show()
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, New ErrorInfo(), -1)
        End Try
        Return returnValue
    End Function

    Public Function EndDisplay() As Integer
        Dim returnValue As Integer = 1
        Try
            ' Finds the background window by its Name, compared in upper case, so the name's
            ' letter case does not matter. An error here, including SingleOrDefault finding more
            ' than one match, is logged, and the function still returns 1.
            Dim mainWindow = Application.Current.Windows.OfType(Of Window)().SingleOrDefault(Function(w) w.Name.ToUpper = "BACKGROUNDSPLASH")
            mainWindow.Close()
            _displayed = False
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, New ErrorInfo(), -1)
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Creates the transaction window without showing it, but marks it as displayed. The next
    ''' non-modal GetInputValue call therefore takes the update branch and then calls Show. Owner
    ''' and centring are set by GetInputValue, not here.
    ''' </summary>
    Public Function DisplayInputBox() As Integer
        Dim returnValue As Integer = 1
        Try
            If (_Transaction Is Nothing) Then
                _Transaction = New MainWindow
                _Transaction.RequestDetails = _request
                _Transaction.GuardianConfig = _guardianConfig
                _displayed = True
            End If
        Catch ex As Exception

        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Returns 0 on both paths. With no window, it creates and shows one built from the current
    ''' request. With a window present, it only replaces the message text.
    ''' </summary>
    Public Function UpdateTxDisplay() As Integer
        Dim returnValue As Integer = 0
        If _Transaction Is Nothing Then
            _Transaction = New MainWindow
            _Transaction.RequestDetails = _request
            _Transaction.Owner = _ownerForm
            _Transaction.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
            _Transaction.Show()
            _displayed = True
            Return returnValue
        Else
            _displayed = True
            _Transaction.UpdateMessage(_request.Message)
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Returns 0 when there is no window or the close succeeds, and 1 if Close throws.
    ''' </summary>
    Public Function CloseTransForm() As Integer
        Dim returnValue As Integer = 1
        Try
            If (_Transaction IsNot Nothing) Then
                _Transaction.Close()
                _Transaction = Nothing
                _displayed = False
            End If
            returnValue = 0
        Catch ex As Exception
            returnValue = 1
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Closing drops the dialog, so ValidTenderSelected and AllSplitTendersCancelled then return
    ''' their cached values.
    ''' </summary>
    Public Function CloseSplitTenderForm() As Integer
        Dim returnValue As Integer = 1
        Try
            If (_splitPaymentWindow IsNot Nothing) Then
                _splitPaymentWindow.Close()
                _splitPaymentWindow = Nothing
                _displayed = False
            End If
            returnValue = 0
        Catch ex As Exception
            returnValue = 1
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Tax-free counterpart of GetInputValue's window branch. returnedString is ByRef so the value
    ''' from the tax-free window becomes GetInputValue's return. The function's own result is always
    ''' 1.
    ''' </summary>
    Private Function HandleTaxFreeRequests(ByRef returnedString As String) As Integer
        Dim returnValue As Integer = 1
        Dim not_modal As Boolean = False
        Dim handled As Boolean = False
        Try

            ' A zero or negative type shows nothing here and leaves Success unchanged.
            If _request.TypeofRequest > 0 Then


                If _request.TypeofRequest = RequestType.TaxfreeTokenSelection Then
                    ' Success becomes True when one of the three token buttons was pressed, or
                    ' when _transCancelled is already True from earlier state; otherwise Success
                    ' keeps its earlier value.
                    HandleTaxfreeTokenWindow()

                    If _gbCardPressed = True OrElse _passportPressed = True OrElse _phoneNumberPressed = True OrElse _transCancelled = True Then
                        _request.Success = True
                    End If
                Else
                    ' Reuses the live tax-free window so non-modal tax-free requests act on the
                    ' window already shown.
                    If _taxfreeWindow Is Nothing Then
                        _taxfreeWindow = New TaxFree()
                    End If

                    _taxfreeWindow.RequestDetails = _request
                    _taxfreeWindow.GuardianConfig = _guardianConfig
                    _taxfreeWindow.Owner = _ownerForm
                    _taxfreeWindow.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner

                    'all Taxfree requests that are nonmodal
                    If _request.TypeofRequest = RequestType.CardDetailsRequest OrElse _request.TypeofRequest = RequestType.ShowHideTaxFreeCancelButton _
                        OrElse _request.TypeofRequest = RequestType.TaxfreeCardDetailsRequest OrElse _request.TypeofRequest = RequestType.TaxfreeCardDetailsRequestAsync _
                        OrElse _request.TypeofRequest = RequestType.ShowHideTaxFreeIssueButton OrElse _request.TypeofRequest = RequestType.TaxfreeIssueAsync _
                        OrElse _request.TypeofRequest = RequestType.TaxfreeIssueAsyncNew OrElse _request.TypeofRequest = RequestType.ShowHideTaxFreeRePrintButton _
                        OrElse _request.TypeofRequest = RequestType.TaxfreeReprintAsyncNew OrElse _request.TypeofRequest = RequestType.TaxfreeReprintAsync _
                        OrElse _request.TypeofRequest = RequestType.ShowHideTaxFreeVoidButton OrElse _request.TypeofRequest = RequestType.TaxfreeVoidAsyncNew _
                        OrElse _request.TypeofRequest = RequestType.TaxfreeVoidAsync OrElse _request.TypeofRequest = RequestType.ShowHideTaxFreeReIssueButton _
                        OrElse _request.TypeofRequest = RequestType.TaxfreeReissueAsync OrElse _request.TypeofRequest = RequestType.TaxfreeReissueAsyncNew _
                        OrElse _request.TypeofRequest = RequestType.ShowHideCancelButton OrElse _request.TypeofRequest = RequestType.PromptAndRequestAsync _
                        OrElse _request.TypeofRequest = RequestType.CardDetailsRequestAsync OrElse _request.TypeofRequest = RequestType.ShowHideKeyCardButton _
                        OrElse _request.TypeofRequest = RequestType.CardDetailsKeyCardRequest OrElse _request.TypeofRequest = RequestType.CardDetailsKeyCardRequestAsync Then

                        ' Non-modal tax-free types: shown with Show, reported successful, and the
                        ' window stays referenced for later updates.
                        not_modal = True

                        ' The same first-show versus update rule as GetInputValue's non-modal
                        ' branch, but calling the tax-free window's methods.
                        If _displayed = True Then
                            Select Case _request.TypeofRequest

                                Case RequestType.ShowHideCancelButton
                                    _taxfreeWindow.ShowHideCancelButton(_request.DisplayCancelButton, _request.EnableCancelButton)

                                Case RequestType.ShowHideTaxFreeCancelButton
                                    _taxfreeWindow.ShowHideCancelButton(_request.DisplayTaxFreeCancelButton, _request.EnableTaxFreeCancelButton)

                                Case RequestType.ShowHideTaxFreeIssueButton
                                    _taxfreeWindow.ShowHideIssueButton(_request.DisplayTaxFreeIssueButton, _request.EnableTaxFreeIssueButton)

                                Case RequestType.ShowHideTaxFreeReIssueButton
                                    _taxfreeWindow.ShowHideReIssueButton(_request.DisplayTaxFreeReIssueButton, _request.EnableTaxFreeReIssueButton)

                                Case RequestType.ShowHideTaxFreeRePrintButton
                                    _taxfreeWindow.ShowHideRePrintButton(_request.DisplayTaxFreeRePrintButton, _request.EnableTaxFreeRePrintButton)

                                Case RequestType.ShowHideTaxFreeVoidButton
                                    _taxfreeWindow.ShowHideVoidButton(_request.DisplayTaxFreeVoidButton, _request.EnableTaxFreeVoidbutton)

                                Case RequestType.TaxfreeCardDetailsRequestAsync, RequestType.TaxfreeCardDetailsRequest
                                    _taxfreeWindow.EnableTaxFreeCancelButton(_request.EnableTaxFreeCancelButton, _request.DisplayTaxFreeCancelButton)

                                Case RequestType.PromptAndRequestAsync, RequestType.CardDetailsRequestAsync
                                    _taxfreeWindow.EnableTaxFreeCancelButton(_request.EnableCancelButton, _request.DisplayCancelButton)

                                Case RequestType.TaxfreeIssueAsync, RequestType.TaxfreeIssueAsyncNew
                                    _taxfreeWindow.EnableTaxFreeIssueButton(_request.EnableTaxFreeIssueButton, _request.DisplayTaxFreeIssueButton)

                                Case RequestType.TaxfreeReissueAsync, RequestType.TaxfreeReissueAsyncNew
                                    _taxfreeWindow.EnableTaxFreeReIssueButton(_request.EnableTaxFreeReIssueButton, _request.DisplayTaxFreeReIssueButton)

                                Case RequestType.TaxfreeReprintAsync, RequestType.TaxfreeReprintAsyncNew
                                    _taxfreeWindow.EnableTaxFreeRePrintButton(_request.EnableTaxFreeRePrintButton, _request.DisplayTaxFreeRePrintButton)

                                Case RequestType.TaxfreeVoidAsync, RequestType.TaxfreeVoidAsyncNew
                                    _taxfreeWindow.EnableTaxFreeVoidButton(_request.EnableTaxFreeVoidbutton, _request.DisplayTaxFreeVoidButton)

                                Case RequestType.ShowHideKeyCardButton
                                    _taxfreeWindow.ShowHideKeyCardButton(_request.DisplayKeyCardButton, _request.EnableKeyCardButton)

                                Case RequestType.CardDetailsKeyCardRequestAsync, RequestType.CardDetailsKeyCardRequest
                                    _taxfreeWindow.KeyCardButtonEnableDisable(_request.EnableKeyCardButton, _request.DisplayKeyCardButton)

                                Case RequestType.CardDetailsRequest
                                    ' Unlike the transaction window, the tax-free window also
                                    ' receives AuthMessage1 with the message.
                                    _taxfreeWindow.UpdateMessage(_request.Message, _request.AuthMessage1)
                            End Select

                            _taxfreeWindow.Show()

                        Else

                            _taxfreeWindow.Show()
                            _displayed = True

                        End If

                    ElseIf _request.TypeofRequest = RequestType.ShowHideKeyPadButton OrElse _request.TypeofRequest = RequestType.CardDetailsKeyPadRequest _
                        OrElse _request.TypeofRequest = RequestType.CardDetailsKeyPadRequest OrElse _request.TypeofRequest = RequestType.Receipt Then

                        ' These types show nothing. Success is set at once, and handled makes the
                        ' code skip reading the window's state. The window has still been created
                        ' and configured, and since not_modal is True it stays referenced.
                        not_modal = True
                        _request.Success = True
                        handled = True
                    Else
                        ' Any other tax-free type is modal and blocks until the window closes.
                        _taxfreeWindow.ShowDialog()
                    End If

                    If handled = False Then

                        _okClicked = _taxfreeWindow.OKClicked

                        If (_okClicked = True) Then
                            _request.Success = True
                        ElseIf (not_modal = True) Then
                            _request.Success = True
                        ElseIf (_request.TypeofRequest = RequestType.InvalidCardText) Then
                            _request.Success = True
                        Else
                            _request.Success = False
                        End If

                        'some messages expect the application to return true or false, here are the requests which depend on the user pressing okay or cancel
                        If _request.TypeofRequest = RequestType.Question OrElse _request.TypeofRequest = RequestType.PromptAndRequest Then   'question
                            If _okClicked = True Then
                                _request.QuestionResponse = 0
                                _request.Success = True
                            Else
                                _request.QuestionResponse = 1
                                _request.Success = True
                            End If
                        End If

                        ' These copies feed the TaxfreeXPressed properties, which, unlike the
                        ' cancel and keypad properties, never re-read the window.
                        _taxfreeIssuePressed = _taxfreeWindow.UserPressedIssueButton
                        _taxfreeVoidPressed = _taxfreeWindow.UserPressedVoidButton
                        _taxfreeRePrintPressed = _taxfreeWindow.UserPressedRePrintButton
                        _taxfreeReIssuePressed = _taxfreeWindow.UserPressedReIssueButton
                        _taxfreeCancelPressed = _taxfreeWindow.UserCancelledTransaction
                        returnedString = _taxfreeWindow.ValueReturned
                        _request.ReturnValue = _taxfreeWindow.ValueReturned

                    End If


                    'Only display the single input box. The other GUIs are displayed directly when required
                    If not_modal = False Then
                        ' As in GetInputValue, only modal tax-free windows are discarded after
                        ' use.
                        _taxfreeWindow = Nothing
                    End If

                End If

                handled = False

            Else
                handled = True
            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, New ErrorInfo(), -1)
        End Try

        Return returnValue


    End Function

    ''' <summary>
    ''' Shows the split-payment dialog modally and keeps the window afterwards. It reuses one
    ''' instance across calls, resetting its RequestDetails and Owner each time. Results are copied
    ''' into fields only when True, so no flag is ever cleared here. Always returns 1.
    ''' </summary>
    Private Function HandleSplitPaymentsWindow() As Integer
        Dim returnValue As Integer = 1

        If _splitPaymentWindow Is Nothing Then
            _splitPaymentWindow = New SplitPayment()
        End If
        _splitPaymentWindow.RequestDetails = _request
        _splitPaymentWindow.Owner = _ownerForm

        _splitPaymentWindow.ShowDialog()

        ' All tenders cancelled also marks the transaction as cancelled. A live transaction or
        ' tax-free window still takes priority when TransactionCancelled is read.
        If _splitPaymentWindow.AllTendersCancelled = True Then
            _transCancelled = True
        End If

        If _splitPaymentWindow.ProcessTender1 = True Then
            _processSplitTender1 = True
        End If

        If _splitPaymentWindow.ProcessTender2 = True Then
            _processSplitTender2 = True
        End If

        If _splitPaymentWindow.ProcessTender3 = True Then
            _processSplitTender3 = True
        End If

        If _splitPaymentWindow.ValidTenderSelected = True Then
            _validTenderSelected = True
        End If

        If _splitPaymentWindow.AllTendersCancelled = True Then
            _splitTenderAllCancelled = True
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Shows the token dialog and copies its three button flags into fields; GBCardPressed,
    ''' PhoneNumberPressed and PassportPressed read them. Always returns 1.
    ''' </summary>
    Private Function HandleTaxfreeTokenWindow() As Integer
        Dim returnValue As Integer = 1

        If _taxfreeTokenWindow Is Nothing Then
            _taxfreeTokenWindow = New TaxfreeTokenSelection()
        End If

        _taxfreeTokenWindow.RequestDetails = _request
        ' Blocks until a choice is made. The closed window is dropped so the next call builds a fresh one.
        _taxfreeTokenWindow.ShowDialog()

        ' Read before the reference is cleared below, since the flags exist only on this window.
        _gbCardPressed = _taxfreeTokenWindow.GBCardPressed
        _phoneNumberPressed = _taxfreeTokenWindow.PhoneNumberPressed
        _passportPressed = _taxfreeTokenWindow.PassportPressed
        _taxfreeTokenWindow = Nothing

        Return returnValue

    End Function

End Class
