' Shows one prompt described by a RequestDetails and reports the user's choice back through
' read-only flags and ValueReturned. The caller sets RequestDetails and GuardianConfig before the
' window is shown, because the Activated, Deactivated and Loaded handlers and PositionForm read
' both. Loaded chooses which controls appear for the request type, stacks the visible side buttons
' with OrderButtons, places the window with PositionForm and GetBoundsofBackground, then styles
' every button from the config. Each button handler sets its flag and then hides or collapses the
' window rather than closing it. For GetAnswer and GetPasswordNEW requests, Loaded opens a modal
' AlphaKeyPad and passes its result through ButtonYes_Click or ButtonNo_Click, so the same length
' rules apply to it.
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows
Imports System.Drawing
Imports Zenvito.Library.Common
Imports Zenvito.Library.Localisation
Imports Zenvito.Library.GuardianConfiguration

Public Class MainWindow

#Region "Member Variables"

    ''' <summary>
    ''' Copied from txtEntry by ButtonYes_Click before the length checks run, so it can hold a
    ''' too-short entry even while the window stays open.
    ''' </summary>
    Private _inputToReturn As String = ""
    ''' <summary>
    ''' Starts as a fresh RequestDetails and is normally replaced through the RequestDetails
    ''' property. Loaded, ButtonYes_Click, the keypad handlers and UpdateMessage all read whichever
    ''' object is held when they run.
    ''' </summary>
    Private _request As New RequestDetails
    ''' <summary>
    ''' Reset in Loaded and ButtonNo_Click. ButtonYes_Click sets it before validating, so it can be
    ''' True while the window is still waiting for valid input.
    ''' </summary>
    Private _okClicked As Boolean = False
    Private _reprintClicked As Boolean = False
    Private _alphaKeyDisplayed As Boolean = True
    ''' <summary>
    ''' Has no default. The Activated, Deactivated and Loaded handlers use it without a null check,
    ''' so it must be assigned before the window is first activated.
    ''' </summary>
    Private _guardianConfig As GuardianConfig
    ''' <summary>
    ''' Set only by ButtonCancel_Click and never cleared here, so one instance reports a cancel for
    ''' the rest of its life.
    ''' </summary>
    Private _cancelPressed As Boolean = False
    Private _displayKeyPadPressed As Boolean = False
    Private _keyCardButtonPressed As Boolean = False
    Private _startUpLeft As Double = 0
    Private _startUpTop As Double = 0
    ''' <summary>
    ''' Set by ButtonSplitTenders_Click, and writable from outside, so a caller can clear it before
    ''' reusing the window.
    ''' </summary>
    Private _splitTenderPressed As Boolean = False


#End Region

#Region "Constructor"

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call. 
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Loaded reads the request once to build the layout. Assigning a new request after Loaded does
    ''' not redraw the window, except through UpdateMessage and the caption refresh on activation.
    ''' </summary>
    Public Property RequestDetails() As RequestDetails
        Get
            Return _request
        End Get
        Set(ByVal Value As RequestDetails)
            _request = Value
        End Set
    End Property

    ''' <summary>
    ''' True only when the Yes path or the alphabetic keypad's OK reached ButtonYes_Click. Check it
    ''' together with the window's visibility to know whether the entry passed validation.
    ''' </summary>
    Public ReadOnly Property OKClicked() As Boolean
        Get
            Return _okClicked
        End Get
    End Property

    Public ReadOnly Property RePrintClicked() As Boolean
        Get
            Return _reprintClicked
        End Get
    End Property

    ''' <summary>
    ''' Read this after the window hides. It holds the text that was in txtEntry when Yes was last
    ''' pressed.
    ''' </summary>
    Public Property ValueReturned() As String
        Get
            Return _inputToReturn
        End Get
        Set(ByVal value As String)
            _inputToReturn = value
        End Set
    End Property

    Public Property GuardianConfig() As GuardianConfig
        Get
            Return _guardianConfig
        End Get
        Set(ByVal value As GuardianConfig)
            _guardianConfig = value
        End Set
    End Property

    Public ReadOnly Property UserCancelledTransaction() As Boolean
        Get
            Return _cancelPressed
        End Get
    End Property

    Public ReadOnly Property UserPressedKeypadButton() As Boolean
        Get
            Return _displayKeyPadPressed
        End Get
    End Property

    Public ReadOnly Property UserPressedKeyCardButton() As Boolean
        Get
            Return _keyCardButtonPressed
        End Get
    End Property

    Public Property StartUpLeft() As Double
        Get
            Return _startUpLeft
        End Get
        Set(ByVal Value As Double)
            _startUpLeft = Value
        End Set
    End Property

    Public Property StartUpTop() As Double
        Get
            Return _startUpTop
        End Get
        Set(ByVal Value As Double)
            _startUpTop = Value
        End Set
    End Property

    Public Property SplitTenderPressed() As Boolean
        Get
            Return _splitTenderPressed
        End Get
        Set(ByVal value As Boolean)
            _splitTenderPressed = value
        End Set
    End Property

#End Region

#Region "Event Handlers"

#Region "Deactivated - Activation Events"

    Private Sub MainWindow_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        Finalize()
    End Sub

    ''' <summary>
    ''' When the window loses focus it restores the normal state, reapplies Topmost if configured,
    ''' and calls Activate to take focus back. That also raises Activated, which refreshes the
    ''' captions again.
    ''' </summary>
    Private Sub MainWindow_Deactivated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivated

        'If we are supposed to be always on top then re-enabling TopMost will bring this window 
        'back into focus.
        WindowState = WindowState.Normal

        If _guardianConfig.ClientConfig.AlwaysOnTop = True Then
            Topmost = True
        End If

        Activate()

    End Sub


    Private Sub MainWindow_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated

        'If we are supposed to be always on top then re-enabling TopMost will bring this window 
        'back into focus.
        If _guardianConfig.ClientConfig.AlwaysOnTop = True Then
            Topmost = True
        End If

        ' This runs on every activation; OK and Re-enter keep the request's override captions,
        ' which Loaded sets.
        GetLocalisationStrings()

        ' Undoes a minimise each time the window regains focus.
        WindowState = WindowState.Normal


    End Sub

    ''' <summary>
    ''' Builds the layout from the request. It first sets the visibility of the optional buttons
    ''' from the request flags, then applies the per-type layout, which may override them, then
    ''' applies OrderButtons, PositionForm and the config styling. The order matters because
    ''' OrderButtons only stacks buttons that are Visible at that moment.
    ''' </summary>
    Private Sub MainWindow_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

        ' Clears any OK result left from an earlier showing of the same instance.
        _okClicked = False

        If _request.DisplayCancelButton = True Then
            ButtonCancel.Visibility = Windows.Visibility.Visible
        Else
            ButtonCancel.Visibility = Windows.Visibility.Hidden
        End If

        ' Cancel is enabled only when the request both displays it and enables it. A displayed but
        ' not enabled request gives a visible, greyed button.
        If (_request.EnableCancelButton = True) And (ButtonCancel.Visibility = Windows.Visibility.Visible) Then
            ButtonCancel.IsEnabled = True
        Else
            ButtonCancel.IsEnabled = False
        End If

        If _request.DisplayKeyCardButton = True Then
            ButtonKeyCard.Visibility = Windows.Visibility.Visible
        Else
            ButtonKeyCard.Visibility = Windows.Visibility.Hidden
        End If

        ' Key card, split tender, keypad and reprint have no separate enable flag, so each one is
        ' enabled exactly when it is displayed.
        If (_request.DisplayKeyCardButton = True) And (ButtonKeyCard.Visibility = Windows.Visibility.Visible) Then
            ButtonKeyCard.IsEnabled = True
        Else
            ButtonKeyCard.IsEnabled = False
        End If

        If _request.DisplaySplitTenderButton = True Then
            ButtonSplitTenders.Visibility = Windows.Visibility.Visible
        Else
            ButtonSplitTenders.Visibility = Windows.Visibility.Hidden
        End If

        If (_request.DisplaySplitTenderButton = True) And (ButtonSplitTenders.Visibility = Windows.Visibility.Visible) Then
            ButtonSplitTenders.IsEnabled = True
        Else
            ButtonSplitTenders.IsEnabled = False
        End If

        If _request.DisplayKeyPadButton = True Then
            ButtonKeypad.Visibility = Windows.Visibility.Visible
        Else
            ButtonKeypad.Visibility = Windows.Visibility.Hidden
        End If

        If (_request.DisplayKeyPadButton = True) And (ButtonKeypad.Visibility = Windows.Visibility.Visible) Then
            ButtonKeypad.IsEnabled = True
        Else
            ButtonKeypad.IsEnabled = False
        End If

        If _request.DisplayReceiptPrintButton = True Then
            ButtonReprint.Visibility = Windows.Visibility.Visible
        Else
            ButtonReprint.Visibility = Windows.Visibility.Hidden
        End If

        If (_request.DisplayReceiptPrintButton = True) And (ButtonReprint.Visibility = Windows.Visibility.Visible) Then
            ButtonReprint.IsEnabled = True
        Else
            ButtonReprint.IsEnabled = False
        End If

        'set the buttons text to that required in the request
        If _request.OverrideYesCaption.Trim <> "" Then
            ButtonYes.Content = _request.OverrideYesCaption.Trim()
        End If

        If _request.OverrideNoCaption.Trim <> "" Then
            ButtonNo.Content = _request.OverrideNoCaption.Trim()
        End If

        ' Collapsed, not Hidden, so OrderButtons skips it and the next visible button moves up
        ' into its slot. The type branches below can still change the state of No.
        If (_request.GetAnswerDisplayOkOnly = True) Then
            ButtonNo.Visibility = Windows.Visibility.Collapsed
        Else
            ButtonNo.Visibility = Windows.Visibility.Visible

            If _request.OverrideNoCaption.Trim <> "" Then
                ButtonNo.Content = _request.OverrideNoCaption.Trim()
            End If

            ButtonNo.IsEnabled = True
        End If

        ' Each request type sets the visibility of the entry box, Yes/No, numeric keypad, auth
        ' labels and alphabetic keypad button. A type that matches none of the branches keeps the
        ' XAML defaults plus the flag settings above.
        If (_request.TypeofRequest = RequestConstants.RequestType.GetPassword) Then
            InputGrid.Visibility = Windows.Visibility.Visible
            txtEntry.Visibility = Windows.Visibility.Hidden
            ButtonYes.IsEnabled = False
            ButtonNo.IsEnabled = False
            ButtonYes.Visibility = Windows.Visibility.Hidden
            ButtonNo.Visibility = Windows.Visibility.Hidden
            InputLabel.Content = _request.Message
            Keypad.Visibility = Windows.Visibility.Collapsed
            AuthLabel1.Visibility = Windows.Visibility.Visible
            AuthLabel1.Content = _request.AuthMessage1
            AuthLabel2.Visibility = Windows.Visibility.Visible
            AuthLabel2.Content = _request.AuthMessage2
            AuthLabel3.Visibility = Windows.Visibility.Visible
            AuthLabel3.Content = _request.AuthMessage3
            AlphaKeyPad.Visibility = Windows.Visibility.Collapsed

        ElseIf (_request.TypeofRequest = RequestConstants.RequestType.GetNumber) Then
            InputGrid.Visibility = Windows.Visibility.Visible
            txtEntry.Visibility = Windows.Visibility.Visible
            ' A MaxLength of 0 removes the TextBox limit. The request's limit replaces it only
            ' when it is positive. This limit applies to typing, while the keypad paths enforce
            ' their own limit on text set in code.
            txtEntry.MaxLength = 0

            If _request.InputMaxLength > 0 Then
                txtEntry.MaxLength = _request.InputMaxLength
            End If

            InputLabel.Content = _request.Message
            ButtonYes.IsEnabled = True
            ButtonNo.IsEnabled = True
            ButtonYes.Visibility = Windows.Visibility.Visible
            ButtonNo.Visibility = Windows.Visibility.Visible
            Keypad.Visibility = Windows.Visibility.Visible
            AuthLabel1.Visibility = Windows.Visibility.Visible
            AuthLabel1.Content = _request.AuthMessage1
            AuthLabel2.Visibility = Windows.Visibility.Visible
            AuthLabel2.Content = _request.AuthMessage2
            AuthLabel3.Visibility = Windows.Visibility.Visible
            AuthLabel3.Content = _request.AuthMessage3
            AlphaKeyPad.Visibility = Windows.Visibility.Collapsed

            ' Gives the entry box keyboard focus so that hardware digits reach txtEntry_KeyDown
            ' without a click.
            txtEntry.Focus()

        ElseIf (_request.TypeofRequest = RequestConstants.RequestType.DisplayMessage) Or (_request.TypeofRequest = RequestConstants.RequestType.DisplayInsertCard) Then
            InputGrid.Visibility = Windows.Visibility.Visible
            txtEntry.Visibility = Windows.Visibility.Collapsed
            ButtonYes.IsEnabled = True
            ButtonYes.Visibility = Windows.Visibility.Visible
            InputLabel.Content = _request.Message
            Keypad.Visibility = Windows.Visibility.Collapsed
            AuthLabel1.Visibility = Windows.Visibility.Visible
            AuthLabel1.Content = _request.AuthMessage1
            AuthLabel2.Visibility = Windows.Visibility.Visible
            AuthLabel2.Content = _request.AuthMessage2
            AuthLabel3.Visibility = Windows.Visibility.Visible
            AuthLabel3.Content = _request.AuthMessage3
            AlphaKeyPad.Visibility = Windows.Visibility.Collapsed

            ' Insert-card prompts always get a visible, enabled reprint button, whatever
            ' DisplayReceiptPrintButton says.
            If (_request.TypeofRequest = RequestConstants.RequestType.DisplayInsertCard) Then
                ButtonReprint.IsEnabled = True
                ButtonReprint.Visibility = Windows.Visibility.Visible
            End If

        ElseIf (_request.TypeofRequest = RequestConstants.RequestType.GetAnswer) Then
            ' Here the alphabetic keypad dialog does the input, so this window hides its own entry
            ' box, Yes/No and auth labels and only shows the message behind the dialog.
            InputGrid.Visibility = Windows.Visibility.Visible
            txtEntry.Visibility = Windows.Visibility.Collapsed
            InputLabel.Content = _request.Message
            PositionForm()
            ButtonYes.IsEnabled = True
            ButtonNo.IsEnabled = True
            ButtonYes.Visibility = Windows.Visibility.Collapsed
            ButtonNo.Visibility = Windows.Visibility.Collapsed
            Keypad.Visibility = Windows.Visibility.Collapsed
            AuthLabel1.Visibility = Windows.Visibility.Collapsed
            AuthLabel2.Visibility = Windows.Visibility.Collapsed
            AuthLabel3.Visibility = Windows.Visibility.Collapsed

            Dim alphaKeyPadForm As New AlphaKeyPad
            alphaKeyPadForm.GuardianConfig = _guardianConfig
            alphaKeyPadForm.Left = Left
            alphaKeyPadForm.Top = Top
            alphaKeyPadForm.MaxLength = _request.InputMaxLength
            alphaKeyPadForm.MinLength = _request.InputMinLength
            alphaKeyPadForm.EntryMandatory = _request.EntryMandatory
            alphaKeyPadForm.Owner = Me
            alphaKeyPadForm.WindowStartupLocation = WindowStartupLocation.CenterOwner


            ' ShowDialog blocks inside Loaded until the keypad closes. The rest of Loaded
            ' (ordering, positioning, styling) runs only afterwards, by which time ButtonYes_Click
            ' may already have collapsed this window.
            alphaKeyPadForm.ShowDialog()
            ' The keypad's text goes into txtEntry first, because ButtonYes_Click reads txtEntry
            ' and not the dialog, and checks it against this window's InputMinLength and
            ' EntryMandatory.
            txtEntry.Text = alphaKeyPadForm.ValueReturned

            If alphaKeyPadForm.OKClicked = True Then
                'user has clicked on Ok button for the form
                ButtonYes_Click(Me, New RoutedEventArgs)
            Else
                'user has clicked on Cancel button for the form
                ButtonNo_Click(Me, New RoutedEventArgs)
            End If

            alphaKeyPadForm = Nothing

        ElseIf (_request.TypeofRequest = RequestConstants.RequestType.GetPasswordNEW) Then
            ' Same dialog flow as GetAnswer, except that the three auth labels stay visible with
            ' the request's auth messages while the keypad is open.
            InputGrid.Visibility = Windows.Visibility.Visible
            txtEntry.Visibility = Windows.Visibility.Collapsed
            InputLabel.Content = _request.Message
            PositionForm()
            ButtonYes.IsEnabled = True
            ButtonNo.IsEnabled = True
            ButtonYes.Visibility = Windows.Visibility.Collapsed
            ButtonNo.Visibility = Windows.Visibility.Collapsed
            Keypad.Visibility = Windows.Visibility.Collapsed
            AuthLabel1.Visibility = Windows.Visibility.Visible
            AuthLabel2.Visibility = Windows.Visibility.Visible
            AuthLabel3.Visibility = Windows.Visibility.Visible
            AuthLabel1.Content = _request.AuthMessage1
            AuthLabel2.Content = _request.AuthMessage2
            AuthLabel3.Content = _request.AuthMessage3

            Dim alphaKeyPadForm As New AlphaKeyPad
            alphaKeyPadForm.GuardianConfig = _guardianConfig
            alphaKeyPadForm.Left = Left
            alphaKeyPadForm.Top = Top
            alphaKeyPadForm.MaxLength = _request.InputMaxLength
            alphaKeyPadForm.MinLength = _request.InputMinLength
            alphaKeyPadForm.EntryMandatory = _request.EntryMandatory
            alphaKeyPadForm.Owner = Me
            alphaKeyPadForm.WindowStartupLocation = WindowStartupLocation.CenterOwner


            alphaKeyPadForm.ShowDialog()
            txtEntry.Text = alphaKeyPadForm.ValueReturned

            If alphaKeyPadForm.OKClicked = True Then
                'user has clicked on Ok button for the form
                ButtonYes_Click(Me, New RoutedEventArgs)
            Else
                'user has clicked on Cancel button for the form
                ButtonNo_Click(Me, New RoutedEventArgs)
            End If

            alphaKeyPadForm = Nothing

        ElseIf _request.TypeofRequest = RequestConstants.RequestType.AuthoriseTran Or _request.TypeofRequest = RequestConstants.RequestType.GetVoucherNumber _
        Or _request.TypeofRequest = RequestConstants.RequestType.GetString Or _request.TypeofRequest = RequestConstants.RequestType.GetDigitsISO8583 Or _request.TypeofRequest = RequestConstants.RequestType.GetInteger Or _request.TypeofRequest = RequestConstants.RequestType.GetCVV2 Or _request.TypeofRequest = RequestConstants.RequestType.GetExpDate _
        Or _request.TypeofRequest = RequestConstants.RequestType.GetZeros2 Or _request.TypeofRequest = RequestConstants.RequestType.GetMoneyNegative Or _request.TypeofRequest = RequestConstants.RequestType.GetZeros4 Or _request.TypeofRequest = RequestConstants.RequestType.GetVoucherNumberds Or _request.TypeofRequest = RequestConstants.RequestType.GetCVV2transarm Then

            ' Display-only layout for these input types: the message shows, but the entry box,
            ' Yes/No and numeric keypad are hidden. Input for these requests therefore does not go
            ' through this window's entry box, and only the flag-driven side buttons can end it.
            InputGrid.Visibility = Windows.Visibility.Visible
            txtEntry.Visibility = Windows.Visibility.Hidden
            InputLabel.Content = _request.Message
            ButtonYes.IsEnabled = True
            ButtonNo.IsEnabled = True
            ButtonYes.Visibility = Windows.Visibility.Hidden
            ButtonNo.Visibility = Windows.Visibility.Hidden
            Keypad.Visibility = Windows.Visibility.Hidden
            AuthLabel1.Visibility = Windows.Visibility.Collapsed
            AuthLabel2.Visibility = Windows.Visibility.Collapsed
            AuthLabel3.Visibility = Windows.Visibility.Collapsed
            AlphaKeyPad.Visibility = Windows.Visibility.Collapsed
        End If

        ' Must follow every visibility change above, since hidden and collapsed buttons are
        ' skipped when the column is stacked.
        OrderButtons()

        PositionForm()

        'Select the appropriate back colour according to the config data as long as 
        'it is a known colour.
        '---------------------------------------------------------------------------
        Dim colour As System.Windows.Media.Color

        If _guardianConfig.ClientConfig.ButtonColor <> "" Then
            ' Only names that System.Drawing knows as colours pass, e.g. Red or Control. A hex value such
            ' as #FF0000 is not a known colour name and leaves the buttons unchanged.
            Dim known As System.Drawing.Color = System.Drawing.Color.FromName(_guardianConfig.ClientConfig.ButtonColor)
            If known.IsKnownColor Then
                colour = System.Windows.Media.Color.FromArgb(known.A, known.R, known.G, known.B)
                ' FindVisualChildren returns every Button in the window's visual tree, so the
                ' colour reaches the keypad and side buttons alike. The tree is complete by
                ' Loaded, which is why styling happens here.
                For Each btn In FindVisualChildren(Of System.Windows.Controls.Button)(Me)
                    btn.Background = New SolidColorBrush(colour)
                Next btn
            End If
        End If

        'Set the font for all the buttons to that specified in the config (or leave 
        'alone if it is not a valid font)
        '-----------------------------------------------------------------------------
        If _guardianConfig.ClientConfig.ButtonFont <> "" Then
            ' System.Drawing.Font substitutes a default family when the name is not installed, so
            ' the family only changes when the created font keeps the configured name. Size 8 is
            ' used only for this probe.
            If (New System.Drawing.Font(_guardianConfig.ClientConfig.ButtonFont, 8)).Name = _guardianConfig.ClientConfig.ButtonFont Then
                For Each btn In FindVisualChildren(Of System.Windows.Controls.Button)(Me)
                    btn.FontFamily = New System.Windows.Media.FontFamily(_guardianConfig.ClientConfig.ButtonFont)
                Next btn
            End If
        End If

        'Set the font size for all the buttons to that specified in the config (or leave 
        'alone if it is not a valid font size)
        '-----------------------------------------------------------------------------------
        If _guardianConfig.ClientConfig.ButtonFontSize > 0 Then
            ' The clamp writes back into the shared config object, so a configured size of 20
            ' becomes 16 for every later reader of that config. Sizes of 1 to 16 pass unchanged,
            ' and 0 or less leaves the XAML size.
            If _guardianConfig.ClientConfig.ButtonFontSize > 16 Then
                _guardianConfig.ClientConfig.ButtonFontSize = 16
            End If
            For Each btn In FindVisualChildren(Of System.Windows.Controls.Button)(Me)
                btn.FontSize = _guardianConfig.ClientConfig.ButtonFontSize
            Next btn
        End If

        If _guardianConfig.ClientConfig.AlwaysOnTop = True Then
            Topmost = True
        End If

    End Sub

#End Region


#Region "Control Button Event Handlers"


    ''' <summary>
    ''' Validates the entry and collapses the window when it is acceptable. Otherwise it returns
    ''' with the window still visible so the user can keep typing.
    ''' </summary>
    Private Sub ButtonYes_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonYes.Click

        _okClicked = True
        _inputToReturn = txtEntry.Text

        ' Whitespace-only text counts as blank here, but the length check below uses the untrimmed
        ' text. With InputMinLength 4, "123" keeps the window open and "1234" closes it. Blank
        ' text closes it only when entry is optional.
        If _inputToReturn.Trim <> "" Then
            'The ok button has been pressed, check that the minimum number of characters has been input
            'before closing the form.
            If _inputToReturn.Length >= _request.InputMinLength Then
                GoTo CloseForm
            Else
                GoTo end_of_function
            End If
        Else
            If (_request.EntryMandatory = False) Then
                GoTo CloseForm
            Else
                GoTo end_of_function
            End If
        End If

CloseForm:

        ' Clears the prompt before collapsing the window, so a later UpdateMessage or re-show
        ' starts from an empty label.
        InputGrid.Visibility = Windows.Visibility.Collapsed
        InputLabel.Content = ""
        Visibility = Windows.Visibility.Collapsed

end_of_function:

    End Sub

    ''' <summary>
    ''' Handles a digit typed on the keyboard. The digit is the last character of buttonName, as
    ''' built by txtEntry_KeyDown. A non-digit last character makes CInt throw, and the exception is
    ''' logged and ignored.
    ''' </summary>
    Private Sub ProcessNumericKeyPress(ByVal buttonName As String)

        Dim textReturned As String = ""
        Dim digit As Integer = 99
        Dim stringEntered As String = ""


        Dim integerEntry As Boolean = False
        Dim maxLen As Integer


        Try


            ' Zero decimal places means plain digit insertion. Any other value hands formatting to
            ' WPFConstants.ExpFormat.
            If _request.DecimalPlaces = 0 Then
                integerEntry = True
            End If

            maxLen = _request.InputMaxLength


            ' A request with no maximum length allows up to 10 characters in this path.
            If (maxLen = 0) Then
                maxLen = 10
            End If

            digit = CInt(Right(buttonName, 1))

            If integerEntry = True Then
                ' At the limit the key is ignored. For example, with maxLen 10 and ten digits
                ' shown, nothing changes.
                If txtEntry.Text.Length >= maxLen Then
                    txtEntry.Text = txtEntry.Text

                Else
                    Dim strToAddTo As String = ""

                    strToAddTo = txtEntry.Text

                    ' Inserts at the caret. With text "12", the caret at 1 and key 5, the result
                    ' is "152", and the caret is then moved to the end.
                    strToAddTo = strToAddTo.Insert(txtEntry.SelectionStart, digit.ToString())
                    txtEntry.Text = strToAddTo
                End If
            Else
                stringEntered = txtEntry.Text

                ' The branches differ only in the digit string passed on. Since digit is always 0
                ' to 9 here, one branch always runs and textReturned is always replaced.
                Select Case digit

                    Case (0)
                        textReturned = WPFConstants.ExpFormat(2, stringEntered, "0", maxLen, integerEntry, txtEntry.SelectionStart)

                    Case (1)
                        textReturned = WPFConstants.ExpFormat(2, stringEntered, "1", maxLen, integerEntry, txtEntry.SelectionStart)

                    Case (2)
                        textReturned = WPFConstants.ExpFormat(2, stringEntered, "2", maxLen, integerEntry, txtEntry.SelectionStart)

                    Case (3)
                        textReturned = WPFConstants.ExpFormat(2, stringEntered, "3", maxLen, integerEntry, txtEntry.SelectionStart)

                    Case (4)
                        textReturned = WPFConstants.ExpFormat(2, stringEntered, "4", maxLen, integerEntry, txtEntry.SelectionStart)

                    Case (5)
                        textReturned = WPFConstants.ExpFormat(2, stringEntered, "5", maxLen, integerEntry, txtEntry.SelectionStart)

                    Case (6)
                        textReturned = WPFConstants.ExpFormat(2, stringEntered, "6", maxLen, integerEntry, txtEntry.SelectionStart)

                    Case (7)
                        textReturned = WPFConstants.ExpFormat(2, stringEntered, "7", maxLen, integerEntry, txtEntry.SelectionStart)

                    Case (8)
                        textReturned = WPFConstants.ExpFormat(2, stringEntered, "8", maxLen, integerEntry, txtEntry.SelectionStart)

                    Case (9)
                        textReturned = WPFConstants.ExpFormat(2, stringEntered, "9", maxLen, integerEntry, txtEntry.SelectionStart)

                End Select

                txtEntry.Text = textReturned
            End If

            ' Puts the caret at the end, so the next integer-mode insertion appends unless the
            ' user moves the caret.
            txtEntry.SelectionStart = txtEntry.Text.Length

        Catch exc As Exception
            Dim errorInfo As New ErrorInfo
            ApplicationLog.LogException(exc, 0, errorInfo, -1)


        End Try

    End Sub

    ''' <summary>
    ''' Handles the on-screen digit buttons. It passes the sender's ToString text to the shared
    ''' helper, which gets the raw InputMaxLength with no default of 10, and writes back the
    ''' textReturned value after the call.
    ''' </summary>
    Private Sub Number_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Number8.Click, Number9.Click, Number6.Click, Number5.Click, Number4.Click, Number3.Click, Number2.Click, Number1.Click, Number0.Click, Number7.Click

        Dim textReturned As String = ""

        Try

            textReturned = txtEntry.Text

            WPFConstants.ProcessNumericKeyPress(sender.ToString, _request.DecimalPlaces, _request.InputMaxLength, textReturned, txtEntry.SelectionStart)

            txtEntry.Text = textReturned

            txtEntry.SelectionStart = txtEntry.Text.Length

        Catch exc As Exception
            Dim errorInfo As New ErrorInfo
            ApplicationLog.LogException(exc, 0, errorInfo, -1)

        End Try

    End Sub


    ''' <summary>
    ''' Applies the shared delete rule at the caret. Unlike the digit handlers, it leaves the caret
    ''' where the TextBox puts it after Text is replaced.
    ''' </summary>
    Private Sub Delete_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Delete.Click

        Dim textToReturn As String = ""

        Try

            textToReturn = txtEntry.Text

            WPFConstants.ProcessDeleteKey(textToReturn, _request.DecimalPlaces, txtEntry.SelectionStart)

            txtEntry.Text = textToReturn

        Catch exc As Exception
            Dim errorInfo As New ErrorInfo
            ApplicationLog.LogException(exc, 0, errorInfo, -1)


        End Try


    End Sub


    ''' <summary>
    ''' Clears the entry and hides the numeric keypad. No Handles clause wires it in this code.
    ''' </summary>
    Private Sub AlphaKeyPad_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)


        txtEntry.Text = ""
        Keypad.Visibility = Windows.Visibility.Collapsed


    End Sub

    ''' <summary>
    ''' Hides the window without touching txtEntry or _inputToReturn, so ValueReturned keeps
    ''' whatever the last Yes stored.
    ''' </summary>
    Private Sub ButtonNo_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonNo.Click
        _okClicked = False
        Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Hides the entry area while the alphabetic keypad is open and shows it again after. Any
    ''' close but CancelClicked is treated as OK and goes through ButtonYes_Click, so the length
    ''' rules apply to the returned text.
    ''' </summary>
    Private Sub AlphaKeyPad_Click_1(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles AlphaKeyPad.Click


        InputGrid.Visibility = Windows.Visibility.Collapsed
        txtEntry.Visibility = Windows.Visibility.Collapsed


        ' Unlike the Loaded keypad paths, this dialog gets no MaxLength, MinLength or
        ' EntryMandatory. The request's length rules are checked only afterwards, by
        ' ButtonYes_Click.
        Dim alphaKeyPadForm As New AlphaKeyPad

        If _request.OverrideYesCaption.Trim <> "" Then
            alphaKeyPadForm.OverrideYes = _request.OverrideYesCaption
        End If

        If _request.OverrideNoCaption.Trim <> "" Then
            alphaKeyPadForm.OverrideNo = _request.OverrideNoCaption.Trim()
        End If

        alphaKeyPadForm.GuardianConfig = GuardianConfig
        alphaKeyPadForm.Owner = Me
        alphaKeyPadForm.WindowStartupLocation = WindowStartupLocation.CenterOwner

        alphaKeyPadForm.ShowDialog()
        txtEntry.Text = alphaKeyPadForm.ValueReturned

        ' Either way the entry area is shown again. Only the non-cancel path goes on to validate
        ' and possibly close this window.
        If alphaKeyPadForm.CancelClicked = True Then
            InputGrid.Visibility = Windows.Visibility.Visible
            txtEntry.Visibility = Windows.Visibility.Visible
            alphaKeyPadForm = Nothing
        Else
            alphaKeyPadForm = Nothing
            InputGrid.Visibility = Windows.Visibility.Visible
            txtEntry.Visibility = Windows.Visibility.Visible
            ButtonYes_Click(Me, New RoutedEventArgs)
        End If

    End Sub

    ''' <summary>
    ''' Only the flag and the window's visibility change. The entry text is left as it was.
    ''' </summary>
    Private Sub ButtonCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonCancel.Click
        'If we get here then the user pressed the cancel button
        _cancelPressed = True
        Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Shows the numeric keypad inside this window, and also records the press so the caller can
    ''' tell that the user asked for it.
    ''' </summary>
    Private Sub ButtonKeypad_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonKeypad.Click
        If Keypad.Visibility <> Windows.Visibility.Visible Then
            Keypad.Visibility = Windows.Visibility.Visible
        End If

        _displayKeyPadPressed = True

    End Sub

    ''' <summary>
    ''' Only records the press. The window stays visible, so the caller must check
    ''' UserPressedKeyCardButton while the window is still showing.
    ''' </summary>
    Private Sub ButtonKeyCard_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonKeyCard.Click
        _keyCardButtonPressed = True
    End Sub

    ''' <summary>
    ''' Hides the key card, cancel and split tender buttons before hiding the window, so if this
    ''' instance is shown again without a new Loaded they stay hidden.
    ''' </summary>
    Private Sub ButtonSplitTenders_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonSplitTenders.Click
        _splitTenderPressed = True
        ButtonKeyCard.Visibility = Windows.Visibility.Hidden
        ButtonCancel.Visibility = Windows.Visibility.Hidden
        ButtonSplitTenders.Visibility = Windows.Visibility.Hidden
        Visibility = Windows.Visibility.Hidden
    End Sub

#End Region

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Places the window from the config. Manual placement uses the configured coordinates. The
    ''' corner options place it relative to the background area from GetBoundsofBackground. AddIn
    ''' mode centres it on its owner and moves it down 26 units. Any exception is swallowed, which
    ''' leaves the window where it was.
    ''' </summary>
    Private Sub PositionForm()

        Dim backgroundLeft As Double = 0
        Dim backgroundTop As Double = 0
        Dim backgroundWidth As Double = 0
        Dim backgroundHeight As Double = 0

        Try

            'Calling GetBoundsofBackground for the background prompts and this will now be in the correct position.
            '-------------------------------------------------------------------------------------------------------------
            'background prompt
            If _guardianConfig.ClientConfig.StartUpPosition = StartupPositioning.Manual Then
                If Not _guardianConfig.ClientConfig.DisplayMode = DISPLAYMODE.AddIn Then
                    ' The configured values are used directly as WPF coordinates, with no unit
                    ' conversion.
                    Me.Left = _guardianConfig.ClientConfig.LeftTwips
                    Me.Top = _guardianConfig.ClientConfig.TopTwips
                End If
            Else
                Me.WindowStartupLocation = Windows.WindowStartupLocation.Manual
                ' Fills the four locals by reference. They stay 0 for display modes and start-up
                ' positions that GetBoundsofBackground does not handle.
                GetBoundsofBackground(backgroundHeight, backgroundWidth, backgroundTop, backgroundLeft)

                If Not _guardianConfig.ClientConfig.DisplayMode = DISPLAYMODE.AddIn Then
                    Select Case _guardianConfig.ClientConfig.StartUpPosition

                        Case StartupPositioning.POS_ID_CENTREOWNER
                            'do nothing
                        Case StartupPositioning.Bottom_Left_Screen_Position
                            'bottom left
                            If backgroundHeight > 565 Then 'This applies to merchjpeg and print voucher
                                ' Both height branches give the same top. For example, in full
                                ' screen mode on a 1080-unit-high screen the background top is
                                ' 1080 − 565 = 515, so Top becomes 528.
                                Me.Top = backgroundTop + 13
                            Else
                                Me.Top = backgroundTop + 13
                            End If

                            If backgroundWidth > 630 Then 'This applies to merchjpeg and print voucher
                                ' A background wider than 630 centres a 584-unit-wide column and
                                ' then shifts it 13 left. A width of exactly 630, as in full
                                ' screen mode, takes the Else branch and gives Left = background
                                ' left + 13.
                                Me.Left = backgroundLeft + ((backgroundWidth - 584) / 2) - 13
                            Else
                                Me.Left = backgroundLeft + 13
                            End If

                        Case StartupPositioning.Bottom_Right_Screen_Position
                            'bottom right
                            If backgroundHeight > 565 Then 'This applies to merchjpeg and print voucher
                                Me.Top = backgroundTop + 13
                            Else
                                Me.Top = backgroundTop + 13
                            End If

                            If backgroundWidth > 630 Then 'This applies to merchjpeg and print voucher
                                Me.Left = backgroundLeft + ((backgroundWidth - 584) / 2) - 13
                            Else
                                Me.Left = backgroundLeft + 13
                            End If

                        Case StartupPositioning.Top_Left_Screen_Position
                            'top left
                            Me.Top = 15

                            If backgroundWidth > 630 Then 'This applies to merchjpeg and print voucher
                                Me.Left = backgroundLeft + ((backgroundWidth - 584) / 2) - 13
                            Else
                                Me.Left = backgroundLeft + 13
                            End If

                        Case StartupPositioning.Top_Right_Screen_Position
                            'top right
                            Me.Top = 15

                            If backgroundWidth > 630 Then 'This applies to merchjpeg and print voucher
                                Me.Left = backgroundLeft + ((backgroundWidth - 584) / 2) - 13
                            Else
                                Me.Left = backgroundLeft + 13
                            End If
                    End Select
                End If
            End If


            If _guardianConfig.ClientConfig.DisplayMode = DISPLAYMODE.AddIn Then
                Me.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner

                Me.Top = Me.Top + 26
            End If

        Catch exc As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the size and top-left of the area the window is placed over through its ByRef
    ''' arguments. Values for cases not handled here are left as the caller passed them, which is 0
    ''' from PositionForm.
    ''' </summary>
    Private Sub GetBoundsofBackground(ByRef backgroundHeight As Double, ByRef backgroundWidth As Double, ByRef backgroundTop As Double, ByRef backgroundLeft As Double)

        Select Case _guardianConfig.ClientConfig.DisplayMode

            'full screen
            Case DISPLAYMODE.FullScreen
                ' Full screen mode uses a fixed 630 × 565 area, matching the 630 and 565
                ' thresholds in PositionForm.
                backgroundWidth = 630
                backgroundHeight = 565

                'companion
            Case DISPLAYMODE.AddIn
                ' The width and height types are matched as exact strings. If only one of them is
                ' "Screen width" or "Screen height", the other dimension is not set here and stays
                ' at its incoming value.
                If (_guardianConfig.ClientConfig.DisplayMode = DISPLAYMODE.AddIn) And ((_guardianConfig.ClientConfig.AddInWidthType = "Screen width") Or (_guardianConfig.ClientConfig.AddInHeightType = "Screen height")) Then
                    If (_guardianConfig.ClientConfig.AddInWidthType = "Screen width") Then
                        backgroundWidth = SystemParameters.FullPrimaryScreenWidth
                    End If
                    If (_guardianConfig.ClientConfig.AddInHeightType = "Screen height") Then
                        backgroundHeight = SystemParameters.FullPrimaryScreenHeight
                    End If
                Else
                    ' Configured sizes have a floor of 630 × 565. For example, an AddInWidth of
                    ' 500 gives 630 and 800 gives 800.
                    If (_guardianConfig.ClientConfig.AddInWidth < 630) Then
                        backgroundWidth = 630
                    Else
                        backgroundWidth = _guardianConfig.ClientConfig.AddInWidth
                    End If

                    If (_guardianConfig.ClientConfig.AddInHeight < 565) Then
                        backgroundHeight = 565
                    Else
                        backgroundHeight = _guardianConfig.ClientConfig.AddInHeight
                    End If
                End If

        End Select

        If _guardianConfig.ClientConfig.StartUpPosition = StartupPositioning.Manual Then
            backgroundLeft = _guardianConfig.ClientConfig.LeftTwips
            backgroundTop = _guardianConfig.ClientConfig.TopTwips
        Else
            ' Besides computing bounds, this switches the window to manual start-up placement, so
            ' the Left and Top set afterwards are used.
            Me.WindowStartupLocation = Windows.WindowStartupLocation.Manual
            Select Case _guardianConfig.ClientConfig.StartUpPosition
                Case StartupPositioning.POS_ID_CENTREOWNER
                    'do nothing
                Case StartupPositioning.Bottom_Left_Screen_Position
                    'bottom left
                    backgroundTop = SystemParameters.FullPrimaryScreenHeight - backgroundHeight
                    backgroundLeft = 0

                Case StartupPositioning.Bottom_Right_Screen_Position
                    'bottom right
                    backgroundTop = SystemParameters.FullPrimaryScreenHeight - backgroundHeight
                    backgroundLeft = SystemParameters.FullPrimaryScreenWidth - backgroundWidth

                Case StartupPositioning.Top_Left_Screen_Position
                    'top left
                    backgroundTop = 0
                    backgroundLeft = 0

                Case StartupPositioning.Top_Right_Screen_Position
                    'top right
                    backgroundTop = 0
                    backgroundLeft = SystemParameters.FullPrimaryScreenWidth - backgroundWidth
            End Select
        End If
    End Sub


    ''' <summary>
    ''' Appends one character taken from the end of buttonName and returns 0 when it did, or 1 when
    ''' nothing was added or an exception occurred. The check skips the first character, so
    ''' "BNumber7" appends 7, while "ButtonA" appends A. A name shorter than seven characters
    ''' throws, and the error is logged and 1 is returned.
    ''' </summary>
    Private Function ProcessKeyPress(ByVal buttonName As String) As Integer

        Dim digit As Integer = 99
        Dim letterDisplayed As String = ""
        Dim maxLen As Integer

        ProcessKeyPress = 1

        Try

            If buttonName.Substring(1, 6).ToUpper = "NUMBER" Then
                digit = CInt(Right(buttonName, 1))
                If digit <= 9 Then
                    txtEntry.Text = txtEntry.Text + digit.ToString()
                    ProcessKeyPress = 0
                End If
            Else
                letterDisplayed = Right(buttonName, 1)
                If letterDisplayed.Trim <> "" Then
                    txtEntry.Text = txtEntry.Text + letterDisplayed
                    ProcessKeyPress = 0
                End If

            End If

        Catch exc As Exception
            Dim errorInfo As New ErrorInfo
            ApplicationLog.LogException(exc, 0, errorInfo, -1)
        End Try

    End Function


    ''' <summary>
    ''' Turns top-row and numeric-pad digit keys into a digit character and sends it to
    ''' ProcessNumericKeyPress, so keyboard input follows the same length and decimal rules as the
    ''' keypad.
    ''' </summary>
    Private Sub txtEntry_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtEntry.KeyDown

        Dim converter As New System.Windows.Input.KeyConverter()
        Dim stringEntered As String = converter.ConvertToString(e.Key)
        Dim numericKeyDetected As Boolean = False

        ' KeyConverter gives "0" to "9" for the top-row digit keys. Asc reads the first character,
        ' so multi-letter key names such as "A" or "Space" fall outside 48 to 57.
        If Asc(stringEntered) >= 48 And Asc(stringEntered) <= 57 Then
            numericKeyDetected = True

        ElseIf (e.Key = Key.NumPad0 Or e.Key = Key.NumPad1 Or e.Key = Key.NumPad2 Or e.Key = Key.NumPad3 _
                Or e.Key = Key.NumPad4 Or e.Key = Key.NumPad5 Or e.Key = Key.NumPad6 Or e.Key = Key.NumPad7 _
                Or e.Key = Key.NumPad8 Or e.Key = Key.NumPad9) Then

            numericKeyDetected = True

            ' Numeric-pad keys convert to names such as "NumPad5", so the last character is the
            ' digit.
            stringEntered = Right(e.Key.ToString, 1)

        End If

        If numericKeyDetected = True Then
            ProcessNumericKeyPress("BUTTON" & stringEntered)
        End If

        ' Every key that reaches this handler is marked handled, so the TextBox does not insert
        ' the typed character itself. Letters never appear, and digits appear only through
        ' ProcessNumericKeyPress.
        e.Handled = True

    End Sub


    ''' <summary>
    ''' Stacks the visible side buttons in a column at x 395, 71 units apart, in a fixed order: Yes,
    ''' No, Keypad, Reprint, Split tenders, Key card, Cancel. Hidden or collapsed buttons keep their
    ''' old margin and take no slot.
    ''' </summary>
    Private Sub OrderButtons()

        Dim margin As New Thickness(395, 54, 0, 0)
        Dim nextBtnSpace As Integer = 71
        Dim lastBtntop As Double = 0

        If ButtonYes.Visibility = Windows.Visibility.Visible Then
            ButtonYes.Margin = margin
            margin = New Thickness(395, ButtonYes.Margin.Top + nextBtnSpace, 0, 0)
            lastBtntop = CInt(ButtonYes.Margin.Top + nextBtnSpace)
        Else
            ' Without Yes the column starts at 81 instead of 54. For example, with No and Cancel
            ' visible, No is at 81 and Cancel at 152. With Yes and Cancel visible, they are at 54
            ' and 125.
            lastBtntop = 81
        End If

        If ButtonNo.Visibility = Windows.Visibility.Visible Then
            margin = New Thickness(395, lastBtntop, 0, 0)
            ButtonNo.Margin = margin
            lastBtntop = lastBtntop + nextBtnSpace
        Else
            lastBtntop = lastBtntop
        End If

        If ButtonKeypad.Visibility = Windows.Visibility.Visible Then
            margin = New Thickness(395, lastBtntop, 0, 0)
            ButtonKeypad.Margin = margin
            lastBtntop = lastBtntop + nextBtnSpace
        Else
            lastBtntop = lastBtntop
        End If

        If ButtonReprint.Visibility = Windows.Visibility.Visible Then
            margin = New Thickness(395, lastBtntop, 0, 0)
            ButtonReprint.Margin = margin
            lastBtntop = lastBtntop + nextBtnSpace
        Else
            lastBtntop = lastBtntop
        End If

        If ButtonSplitTenders.Visibility = Windows.Visibility.Visible Then
            margin = New Thickness(395, lastBtntop, 0, 0)
            ButtonSplitTenders.Margin = margin
            lastBtntop = lastBtntop + nextBtnSpace
        Else
            lastBtntop = lastBtntop
        End If

        If ButtonKeyCard.Visibility = Windows.Visibility.Visible Then
            margin = New Thickness(395, lastBtntop, 0, 0)
            ButtonKeyCard.Margin = margin
            lastBtntop = lastBtntop + nextBtnSpace
        Else
            lastBtntop = lastBtntop
        End If

        If ButtonCancel.Visibility = Windows.Visibility.Visible Then
            margin = New Thickness(395, lastBtntop, 0, 0)
            ButtonCancel.Margin = margin
            lastBtntop = lastBtntop + nextBtnSpace
        Else
            lastBtntop = lastBtntop
        End If

    End Sub


    ''' <summary>
    ''' Enabling always makes Cancel visible and re-stacks the column. Disabling keeps a visible
    ''' button in place, greyed out, unless displayButton is False. Hiding does not re-stack, so the
    ''' other buttons keep their positions.
    ''' </summary>
    Public Sub CancelButtonEnableDisable(ByVal enableCancel As Boolean, ByVal displayButton As Boolean)
        If enableCancel = True Then
            ButtonCancel.Visibility = Windows.Visibility.Visible
            ButtonCancel.IsEnabled = True
            OrderButtons()
        Else
            ButtonCancel.IsEnabled = False

            If displayButton = False Then
                ButtonCancel.Visibility = Windows.Visibility.Hidden
                'No need to order the buttons here

            End If
        End If
    End Sub

    ''' <summary>
    ''' Visibility and enabled state are set independently, so a caller can leave the button hidden
    ''' but enabled, or shown but disabled. Only showing it re-stacks the column.
    ''' </summary>
    Public Sub ShowHideCancelButton(ByVal buttonVisible As Boolean, ByVal enableButton As Boolean)

        'Hide or show the cancel button
        '-------------------------------
        If buttonVisible = True Then
            ButtonCancel.Visibility = Windows.Visibility.Visible
            OrderButtons()
        Else
            ButtonCancel.Visibility = Windows.Visibility.Hidden

        End If

        'Enable or disable the cancel button
        '-----------------------------------
        ButtonCancel.IsEnabled = enableButton

    End Sub

    ''' <summary>
    ''' Same pattern as ShowHideCancelButton, for the key card button.
    ''' </summary>
    Public Sub ShowHideKeyCardButton(ByVal showKeyCard As Boolean, ByVal enableButton As Boolean)


        'Hide or show the key card button
        '-------------------------------
        If showKeyCard = True Then
            ButtonKeyCard.Visibility = Windows.Visibility.Visible
            OrderButtons()
        Else
            ButtonKeyCard.Visibility = Windows.Visibility.Hidden

        End If

        'Enable or disable the key card button
        '-----------------------------------
        ButtonKeyCard.IsEnabled = enableButton

    End Sub

    ''' <summary>
    ''' Same pattern as CancelButtonEnableDisable, for the key card button. Disabling with
    ''' displayButton True leaves a hidden button hidden.
    ''' </summary>
    Public Sub KeyCardButtonEnableDisable(ByVal enableKeyCard As Boolean, ByVal displayButton As Boolean)
        If enableKeyCard = True Then
            ButtonKeyCard.Visibility = Windows.Visibility.Visible
            ButtonKeyCard.IsEnabled = True
            OrderButtons()
        Else
            ButtonKeyCard.IsEnabled = False

            If displayButton = False Then
                ButtonKeyCard.Visibility = Windows.Visibility.Hidden
                'No need to order buttons here.
            End If
        End If
    End Sub

    ''' <summary>
    ''' Controls only the side button that opens the keypad, not the numeric keypad panel itself.
    ''' </summary>
    Public Sub ShowHideKeyPadButton(ByVal showKeyPad As Boolean, ByVal enableButton As Boolean)
        'Hide or show the keypad button
        '-------------------------------
        If showKeyPad = True Then
            ButtonKeypad.Visibility = Windows.Visibility.Visible
            OrderButtons()
        Else
            ButtonKeypad.Visibility = Windows.Visibility.Hidden
        End If

        'Enable or disable the keypad button
        '-----------------------------------
        ButtonKeypad.IsEnabled = enableButton

    End Sub

    ''' <summary>
    ''' Same pattern as CancelButtonEnableDisable, for the keypad button.
    ''' </summary>
    Public Sub KeyPadButtonEnableDisable(ByVal enableKayPadButton As Boolean, ByVal displayButton As Boolean)
        If enableKayPadButton = True Then
            ButtonKeypad.Visibility = Windows.Visibility.Visible
            ButtonKeypad.IsEnabled = True
            OrderButtons()
        Else
            ButtonKeypad.IsEnabled = False

            If displayButton = False Then
                ButtonKeypad.Visibility = Windows.Visibility.Hidden
                'No need to order buttons here.
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as ShowHideCancelButton, for the split tender button.
    ''' </summary>
    Public Sub ShowHideSplitTenderButton(ByVal showSplitTender As Boolean, ByVal enableButton As Boolean)
        'Hide or show the split tender button
        '-------------------------------
        If showSplitTender = True Then
            ButtonSplitTenders.Visibility = Windows.Visibility.Visible
            OrderButtons()
        Else
            ButtonSplitTenders.Visibility = Windows.Visibility.Hidden

        End If

        'Enable or disable the split tender button
        '-----------------------------------
        ButtonSplitTenders.IsEnabled = enableButton
    End Sub

    ''' <summary>
    ''' Same pattern as CancelButtonEnableDisable, for the split tender button.
    ''' </summary>
    Public Sub SplitTenderButtonEnableDisable(ByVal enableSplitTenderButton As Boolean, ByVal displayButton As Boolean)
        If enableSplitTenderButton = True Then
            ButtonSplitTenders.Visibility = Windows.Visibility.Visible
            ButtonSplitTenders.IsEnabled = True
            OrderButtons()
        Else
            ButtonSplitTenders.IsEnabled = False

            If displayButton = False Then
                ButtonSplitTenders.Visibility = Windows.Visibility.Hidden
                'No need to order buttons here.
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lets the caller change the prompt while the window is up. Yes and No are hidden, and the
    ''' auth labels are reloaded from the current request.
    ''' </summary>
    Public Sub UpdateMessage(ByVal message As String)

        ' A non-blank message makes the label visible. A blank one still clears the label below
        ' but leaves its visibility unchanged.
        If message.Trim() <> "" Then
            InputLabel.Content = ""
            InputLabel.Visibility = Windows.Visibility.Visible
        End If

        InputLabel.Content = message.Trim()
        ' Yes and No are hidden without calling OrderButtons, so the remaining side buttons keep
        ' their current positions.
        ButtonYes.Visibility = Windows.Visibility.Hidden
        ButtonNo.Visibility = Windows.Visibility.Hidden
        AuthLabel1.Content = _request.AuthMessage1.Trim()
        AuthLabel2.Content = _request.AuthMessage2.Trim()
        AuthLabel3.Content = _request.AuthMessage3.Trim()

    End Sub

    ''' <summary>
    ''' Depth-first walk of the visual tree that lists each match before its own descendants. A null
    ''' root gives an empty list. Only elements already in the visual tree are found, which is why
    ''' the styling in Loaded can rely on it.
    ''' </summary>
    Private Function FindVisualChildren(Of T As DependencyObject)(depObj As DependencyObject) As IEnumerable(Of T)
        Dim child As DependencyObject
        Dim children As New List(Of T)

        If depObj IsNot Nothing Then
            For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(depObj) - 1
                child = VisualTreeHelper.GetChild(depObj, i)
                If child IsNot Nothing AndAlso TypeOf child Is T Then
                    children.Add(child)
                End If

                For Each childOfChild In FindVisualChildren(Of T)(child)
                    children.Add(childOfChild)
                Next childOfChild

            Next i
        End If

        Return children

    End Function


#End Region

    ''' <summary>
    ''' Records the reprint choice and hides the window. The caller reads RePrintClicked afterwards.
    ''' </summary>
    Private Sub ButtonReprint_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonReprint.Click
        _reprintClicked = True
        Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Runs on every activation. Cancel and key card always get the localised caption, so a request
    ''' cannot give them other text. Yes and No are localised only when the request has no override
    ''' caption.
    ''' </summary>
    Private Sub GetLocalisationStrings()

        ButtonCancel.Content = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.PrintCancelButton)
        If _request.OverrideYesCaption.Trim = "" Then ButtonYes.Content = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.PrintOkButton)
        ButtonKeyCard.Content = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.PrintKeyCardButton)
        If _request.OverrideNoCaption.Trim = "" Then ButtonNo.Content = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.PrintReEnterButton)


    End Sub

End Class
