' Shows a tax-free prompt built from a RequestDetails object, then reports what the user did
' through read-only flags and the entered text. The caller assigns RequestDetails and
' GuardianConfig before the window loads. TaxfreeForm_Loaded then sets button visibility from the
' request flags, lays out the input area for the request type, positions the window and styles
' every button from the client config. It finishes by stacking the visible buttons with
' OrderButtons. Most action buttons only set a flag and hide the window, so the caller reads the
' flags afterwards; the public Show/Hide and Enable methods change single buttons while the window
' is up and restack the column.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Automation
Imports Zenvito.Library.Common
Imports Zenvito.Library.GuardianConfiguration

''' <summary>
''' Interaction logic for TaxFree.xaml
''' </summary>
Partial Public Class TaxFree
    ''' <summary>
    ''' Text returned through ValueReturned. ButtonYes_Click fills it from txtEntry.Text even when
    ''' its length checks then keep the window open.
    ''' </summary>
    Private _inputToReturn As String = ""
    ''' <summary>
    ''' TaxfreeForm_Loaded reads every display flag, caption and request type from this object, so
    ''' the caller must replace it through RequestDetails before the window loads.
    ''' </summary>
    Private _request As New RequestDetails
    ''' <summary>
    ''' Only ButtonYes_Click sets this to true, and ButtonNo_Click resets it. It becomes true before
    ''' ButtonYes_Click's length checks, so it can be true while the window is still showing.
    ''' </summary>
    Private _okClicked As Boolean = False
    Private _alphaKeyDisplayed As Boolean = True
    ''' <summary>
    ''' TaxfreeForm_Loaded, PositionForm and GetBoundsofBackground all read ClientConfig from this.
    ''' PositionForm catches its own exceptions, but the styling block in TaxfreeForm_Loaded does
    ''' not, so it must be assigned before the window loads.
    ''' </summary>
    Private _guardianConfig As GuardianConfig
    ''' <summary>
    ''' This flag and the ones below are set by their click handlers (cancel also by the AuthInput
    ''' path in TaxfreeForm_Loaded) and are never cleared by this class, so one window instance
    ''' serves one prompt.
    ''' </summary>
    Private _cancelPressed As Boolean = False
    Private _issueFormButtonPressed As Boolean = False
    Private _voidButtonPressed As Boolean = False
    Private _reprintButtonPressed As Boolean = False
    Private _reissueButtonPressed As Boolean = False
    Private _displayKeyPadPressed As Boolean = False
    Private _keyCardButtonPressed As Boolean = False

    Private _optionButtons As New List(Of String)
    Private _generalButtons As New List(Of String)

    ''' <summary>
    ''' Values passed to ShowTaxfreeFormButtons. Only its first argument affects the layout: Issue,
    ''' Void, RePrint and Cancel select the option-button column, and every other value selects the
    ''' Yes/No column.
    ''' </summary>
    Private Enum ButtonType
        IssueButton
        RePrintButton
        VoidButton
        CancelButton
        YesButton
        NoButton
        KeyCardButton
        KeyPadButton
    End Enum

    Public Property RequestDetails As RequestDetails
        Get
            Return _request
        End Get
        Set(value As RequestDetails)
            _request = value
        End Set
    End Property

    Public ReadOnly Property OKClicked As Boolean
        Get
            Return _okClicked
        End Get
    End Property
    ''' <summary>
    ''' Setting this does not put text into txtEntry. ButtonYes_Click overwrites it with
    ''' txtEntry.Text whenever Yes is pressed or the alpha keypad path completes.
    ''' </summary>
    Public Property ValueReturned As String
        Get
            Return _inputToReturn
        End Get
        Set(value As String)
            _inputToReturn = value
        End Set
    End Property

    Public Property GuardianConfig As GuardianConfig
        Get
            Return _guardianConfig
        End Get
        Set(value As GuardianConfig)
            _guardianConfig = value
        End Set
    End Property

    ''' <summary>
    ''' True after the Cancel button is clicked, or after the AuthInput alpha keypad dialog closes
    ''' with CancelClicked set or without OK.
    ''' </summary>
    Public ReadOnly Property UserCancelledTransaction As Boolean
        Get
            Return _cancelPressed
        End Get
    End Property

    Public ReadOnly Property UserPressedIssueButton As Boolean
        Get
            Return _issueFormButtonPressed
        End Get
    End Property

    Public ReadOnly Property UserPressedVoidButton As Boolean
        Get
            Return _voidButtonPressed
        End Get
    End Property

    Public ReadOnly Property UserPressedRePrintButton As Boolean
        Get
            Return _reprintButtonPressed
        End Get
    End Property

    Public ReadOnly Property UserPressedReIssueButton As Boolean
        Get
            Return _reissueButtonPressed
        End Get
    End Property

    Public ReadOnly Property UserPressedKeypadButton As Boolean
        Get
            Return _displayKeyPadPressed
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other action flags, ButtonKeyCard_Click sets this without hiding the window, so
    ''' the caller must read it while the window is still shown.
    ''' </summary>
    Public ReadOnly Property UserPressedKeyCardButton As Boolean
        Get
            Return _keyCardButtonPressed
        End Get
    End Property

    ''' <summary>
    ''' Builds the whole layout in a fixed order: visibility from the request flags, the
    ''' request-type branch, positioning, styling, and finally OrderButtons. OrderButtons reads the
    ''' final Visibility of each button, so it must stay last. Buttons turned off here use Hidden
    ''' rather than Collapsed; OrderButtons only tests for Visible, so the hidden buttons are left
    ''' out of the stack either way.
    ''' </summary>
    Private Sub TaxfreeForm_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles TaxfreeForm.Loaded
        If _request.DisplayTaxFreeIssueButton Then
            ButtonIssue.Visibility = Windows.Visibility.Visible
        Else
            ButtonIssue.Visibility = Windows.Visibility.Hidden
        End If

        If _request.DisplayTaxFreeVoidButton Then
            ButtonVoid.Visibility = Windows.Visibility.Visible
        Else
            ButtonVoid.Visibility = Windows.Visibility.Hidden
        End If

        If _request.DisplayTaxFreeRePrintButton Then
            ButtonReprint.Visibility = Windows.Visibility.Visible
        Else
            ButtonReprint.Visibility = Windows.Visibility.Hidden
        End If

        If _request.DisplayTaxFreeReIssueButton Then
            ButtonReIssue.Visibility = Windows.Visibility.Visible
        Else
            ButtonReIssue.Visibility = Windows.Visibility.Hidden
        End If

        ' Cancel is shown when either the tax-free flag or the general display flag is set.
        If _request.DisplayTaxFreeCancelButton OrElse _request.DisplayCancelButton Then
            ButtonCancel.Visibility = Windows.Visibility.Visible
        Else
            ButtonCancel.Visibility = Windows.Visibility.Hidden
        End If

        ' A hidden Cancel button always stays disabled, even when an enable flag is set. The
        ' Visibility test therefore depends on the step above running first.
        If (_request.EnableCancelButton OrElse _request.EnableTaxFreeCancelButton) AndAlso ButtonCancel.Visibility = Windows.Visibility.Visible Then
            ButtonCancel.IsEnabled = True
        Else
            ButtonCancel.IsEnabled = False
        End If

        ' Caption overrides apply only when they are non-blank after trimming; otherwise the
        ' captions defined in the window's markup stay.
        If Not (_request.OverrideYesCaption.Trim = "") Then
            ButtonYes.Content = _request.OverrideYesCaption.Trim
        End If

        If Not (_request.OverrideNoCaption.Trim = "") Then
            ButtonNo.Content = _request.OverrideNoCaption.Trim
        End If

        If _request.DisplayKeyCardButton Then
            ButtonKeyCard.Visibility = Windows.Visibility.Visible
        Else
            ButtonKeyCard.Visibility = Windows.Visibility.Hidden
        End If

        ' The Visibility test adds nothing new here because visibility was just set from the same
        ' flag. In effect, the key card button is enabled exactly when it is displayed.
        If _request.DisplayKeyCardButton AndAlso ButtonKeyCard.Visibility = Windows.Visibility.Visible Then
            ButtonKeyCard.IsEnabled = True
        Else
            ButtonKeyCard.IsEnabled = False
        End If

        If _request.DisplayKeyPadButton Then
            ButtonKeypad.Visibility = Windows.Visibility.Visible
        Else
            ButtonKeypad.Visibility = Windows.Visibility.Hidden
        End If

        If _request.DisplayKeyPadButton AndAlso ButtonKeypad.Visibility = Windows.Visibility.Visible Then
            ButtonKeypad.IsEnabled = True
        Else
            ButtonKeypad.IsEnabled = False
        End If

        ' For these four request types, No is collapsed when only an OK answer is wanted and shown
        ' otherwise. All other types hide both Yes and No. Later branches can override this:
        ' AuthInput collapses both buttons again. Message never touches No, so, for example, a
        ' Message request with GetAnswerDisplayOkOnly ends with Yes visible and No collapsed.
        If _request.TypeofRequest = RequestConstants.RequestType.AuthInput OrElse
                _request.TypeofRequest = RequestConstants.RequestType.Message OrElse
                _request.TypeofRequest = RequestConstants.RequestType.CallerDoesNotSpeakUnknownLanguage OrElse
                _request.TypeofRequest = RequestConstants.RequestType.ReferenceInput Then
            If _request.GetAnswerDisplayOkOnly Then
                ButtonNo.Visibility = Windows.Visibility.Collapsed
            Else
                ButtonNo.Visibility = Windows.Visibility.Visible
                If Not (_request.OverrideNoCaption.Trim = "") Then
                    ButtonNo.Content = _request.OverrideNoCaption.Trim
                End If
                ButtonNo.IsEnabled = True
            End If
        Else
            ButtonYes.Visibility = Windows.Visibility.Hidden
            ButtonNo.Visibility = Windows.Visibility.Hidden
        End If

        ' Input and TaxFreeEvatNumber requests show only the two labels. The text box, Yes, No and
        ' both keypads are hidden, so the prompt ends only through the option buttons or the
        ' caller.
        If _request.TypeofRequest = RequestConstants.RequestType.Input Or
            _request.TypeofRequest = RequestConstants.RequestType.TaxFreeEvatNumber Then
            Me.InputGrid.Visibility = Windows.Visibility.Visible
            txtEntry.Visibility = Windows.Visibility.Hidden

            ButtonYes.IsEnabled = False
            ButtonNo.IsEnabled = False
            ButtonYes.Visibility = Windows.Visibility.Hidden
            ButtonNo.Visibility = Windows.Visibility.Hidden

            Keypad.Visibility = Windows.Visibility.Collapsed
            AlphaKeyPad.Visibility = Windows.Visibility.Collapsed
            TaxFreeLabel1.Content = _request.Message
            TaxFreeLabel2.Content = _request.AuthMessage1

        ElseIf _request.TypeofRequest = RequestConstants.RequestType.ReferenceInput Then

            Me.InputGrid.Visibility = Windows.Visibility.Visible
            txtEntry.Visibility = Windows.Visibility.Visible
            ' A TextBox MaxLength of 0 means no limit. Resetting it first means a zero or negative
            ' InputMaxLength leaves entry unlimited, while a positive value, for example 10, caps
            ' it at 10 characters.
            txtEntry.MaxLength = 0

            If _request.InputMaxLength > 0 Then
                txtEntry.MaxLength = _request.InputMaxLength
            End If

            ButtonYes.IsEnabled = True
            ButtonNo.IsEnabled = True
            ButtonYes.Visibility = Windows.Visibility.Visible
            ButtonNo.Visibility = Windows.Visibility.Visible

            Keypad.Visibility = Windows.Visibility.Visible
            AlphaKeyPad.Visibility = Windows.Visibility.Collapsed
            TaxFreeLabel1.Content = _request.Message
            TaxFreeLabel2.Content = _request.AuthMessage1

            ' Focus goes to txtEntry so physical key presses reach txtEntry_KeyDown, which filters
            ' digits through the same helper as the on-screen keypad.
            txtEntry.Focus()

        ElseIf _request.TypeofRequest = RequestConstants.RequestType.Message Then
            Me.InputGrid.Visibility = Windows.Visibility.Visible
            txtEntry.Visibility = Windows.Visibility.Collapsed
            ButtonYes.IsEnabled = True
            ButtonYes.Visibility = Windows.Visibility.Visible
            Keypad.Visibility = Windows.Visibility.Collapsed
            AlphaKeyPad.Visibility = Windows.Visibility.Collapsed
            TaxFreeLabel1.Content = _request.Message
            TaxFreeLabel2.Content = _request.AuthMessage1
        ElseIf _request.TypeofRequest = RequestConstants.RequestType.AuthInput Then
            Me.InputGrid.Visibility = Windows.Visibility.Visible
            txtEntry.Visibility = Windows.Visibility.Collapsed
            TaxFreeLabel1.Content = _request.Message
            TaxFreeLabel2.Content = _request.AuthMessage1
            ' PositionForm runs here, before the keypad dialog is created, so the dialog can copy
            ' this window's Left and Top. The call at the end of this handler runs it again.
            PositionForm()
            ButtonYes.IsEnabled = True
            ButtonNo.IsEnabled = True
            ButtonYes.Visibility = Windows.Visibility.Collapsed
            ButtonNo.Visibility = Windows.Visibility.Collapsed
            Keypad.Visibility = Windows.Visibility.Collapsed
            Dim alphaKeyPadForm As New AlphaKeyPad
            alphaKeyPadForm.GuardianConfig = _guardianConfig
            alphaKeyPadForm.Left = Me.Left
            alphaKeyPadForm.Top = Me.Top
            alphaKeyPadForm.MaxLength = _request.InputMaxLength
            alphaKeyPadForm.MinLength = _request.InputMinLength
            alphaKeyPadForm.EntryMandatory = _request.EntryMandatory
            alphaKeyPadForm.Owner = Me
            alphaKeyPadForm.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
            ' ShowDialog blocks TaxfreeForm_Loaded until the keypad closes; the rest of the
            ' handler runs only after that. The keypad receives the request's length limits and
            ' mandatory flag, and its result then goes through either the Cancel handler or the
            ' Yes handler, and both of those hide this window.
            alphaKeyPadForm.ShowDialog()
            txtEntry.Text = alphaKeyPadForm.ValueReturned
            ' Anything other than an explicit OK counts as a cancel, so _cancelPressed is set even
            ' when CancelClicked is false.
            If alphaKeyPadForm.CancelClicked OrElse alphaKeyPadForm.OKClicked = False Then
                _cancelPressed = True
                alphaKeyPadForm = Nothing
                ButtonCancel_Click(Me, New RoutedEventArgs())
            Else
                alphaKeyPadForm = Nothing
                ButtonYes_Click(Me, New RoutedEventArgs())
            End If
        ElseIf _request.TypeofRequest = RequestConstants.RequestType.CallerDoesNotSpeakUnknownLanguage Then
            ' Only the input grid and the AlphaKeyPad button are shown for this type; the labels
            ' keep their existing content. Clicking that button runs AlphaKeyPad_Click_1.
            Me.InputGrid.Visibility = Windows.Visibility.Visible
            AlphaKeyPad.Visibility = Windows.Visibility.Visible
        ElseIf _request.TypeofRequest = RequestConstants.RequestType.Authorizing OrElse
        _request.TypeofRequest = RequestConstants.RequestType.CallOffice OrElse
        _request.TypeofRequest = RequestConstants.RequestType.CallOfficeOnStartUp OrElse
        _request.TypeofRequest = RequestConstants.RequestType.DiscountCodeReasonCode OrElse
        _request.TypeofRequest = RequestConstants.RequestType.DiagnosticErrorMessage OrElse
        _request.TypeofRequest = RequestConstants.RequestType.Goodbye OrElse
        _request.TypeofRequest = RequestConstants.RequestType.NumericOtherData OrElse
        _request.TypeofRequest = RequestConstants.RequestType.TextOtherData OrElse
        _request.TypeofRequest = RequestConstants.RequestType.PickListOtherData OrElse
        _request.TypeofRequest = RequestConstants.RequestType.NumericBasicCANData OrElse
        _request.TypeofRequest = RequestConstants.RequestType.TextBasicCANData OrElse
        _request.TypeofRequest = RequestConstants.RequestType.PickListBasicCANData OrElse
        _request.TypeofRequest = RequestConstants.RequestType.NumericOptionalData OrElse
        _request.TypeofRequest = RequestConstants.RequestType.TextOptionalData OrElse
        _request.TypeofRequest = RequestConstants.RequestType.PickListOptionalData OrElse
        _request.TypeofRequest = RequestConstants.RequestType.NumericCustomerTypeData OrElse
        _request.TypeofRequest = RequestConstants.RequestType.TextCustomerTypeData OrElse
        _request.TypeofRequest = RequestConstants.RequestType.PickListCustomerTypeData Then
            ' Information-only request types: both labels are filled, and there is no text box,
            ' keypad, Yes or No. The option buttons or the caller's methods end the prompt.
            InputGrid.Visibility = Windows.Visibility.Visible
            txtEntry.Visibility = Windows.Visibility.Hidden
            ButtonYes.IsEnabled = True
            ButtonNo.IsEnabled = True
            ButtonYes.Visibility = Windows.Visibility.Hidden
            ButtonNo.Visibility = Windows.Visibility.Hidden
            Keypad.Visibility = Windows.Visibility.Hidden
            AlphaKeyPad.Visibility = Windows.Visibility.Collapsed
            TaxFreeLabel1.Content = _request.Message
            TaxFreeLabel2.Content = _request.AuthMessage1
        End If

        ' Runs for every request type, so AuthInput requests reach PositionForm twice.
        PositionForm()

        Dim buttonBackColour As System.Drawing.Color
        Dim mediaColour As System.Windows.Media.Color

        ' Color.FromName returns a color for any name, but IsKnownColor is false when the name is
        ' not recognised. In that case the button backgrounds from the markup stay. For "Red", for
        ' example, ARGB 255,255,0,0 is copied into a WPF brush and applied to every Button in the
        ' visual tree.
        If _guardianConfig.ClientConfig.ButtonColor <> "" Then
            buttonBackColour = System.Drawing.Color.FromName(_guardianConfig.ClientConfig.ButtonColor)
            If buttonBackColour.IsKnownColor() = True Then
                mediaColour = System.Windows.Media.Color.FromArgb(buttonBackColour.A, buttonBackColour.R, buttonBackColour.G, buttonBackColour.B)
                For Each btn In Me.FindVisualChildren(Of Button)(Me)
                    btn.Background = New SolidColorBrush(mediaColour)
                Next
            End If
        End If

        If _guardianConfig.ClientConfig.ButtonFont <> "" Then
            ' System.Drawing.Font substitutes a default family when the requested one is not
            ' installed. Comparing Name with the configured text therefore detects a missing font;
            ' the size 8 plays no part in the check.
            Dim testFont = New System.Drawing.Font(_guardianConfig.ClientConfig.ButtonFont, 8)
            If testFont.Name = _guardianConfig.ClientConfig.ButtonFont Then
                For Each btn In Me.FindVisualChildren(Of Button)(Me)
                    btn.FontFamily = New FontFamily(_guardianConfig.ClientConfig.ButtonFont)
                Next
            End If
        End If

        If _guardianConfig.ClientConfig.ButtonFontSize > 0 Then
            ' Sizes above 16 are capped, and the cap is written back into the shared config, so
            ' later readers of the same GuardianConfig also see 16. For example, a configured 20
            ' becomes 16; zero or negative leaves the markup sizes.
            If _guardianConfig.ClientConfig.ButtonFontSize > 16 Then
                _guardianConfig.ClientConfig.ButtonFontSize = 16
            End If
            For Each btn In Me.FindVisualChildren(Of Button)(Me)
                btn.FontSize = _guardianConfig.ClientConfig.ButtonFontSize
            Next
        End If

        ' Only TaxFreeEvatNumber stacks the option column (Issue, Void, Reprint, Cancel); every
        ' other request type stacks the Yes/No column.
        If _request.TypeofRequest = RequestConstants.RequestType.TaxFreeEvatNumber Then
            Me.OrderButtons(True)
        Else
            Me.OrderButtons(False)
        End If
    End Sub

    ''' <summary>
    ''' With Manual start-up, LeftTwips and TopTwips are assigned directly to Left and Top, except
    ''' in AddIn mode. For the four corner positions, the window is placed inside the background
    ''' rectangle from GetBoundsofBackground. Any exception leaves the window wherever it already
    ''' was.
    ''' </summary>
    Private Sub PositionForm()
        Dim backgroundHeight As Double = 0.0
        Dim backgroundWidth As Double = 0.0
        Dim backgroundTop As Double = 0.0
        Dim backgroundLeft As Double = 0.0

        Try

            ' In AddIn mode neither branch sets Left or Top; only the AddIn block at the end moves
            ' the window.
            If _guardianConfig.ClientConfig.StartUpPosition = StartupPositioning.Manual Then 'device specified
                If _guardianConfig.ClientConfig.DisplayMode <> DISPLAYMODE.AddIn Then 'if not addin
                    Me.Left = _guardianConfig.ClientConfig.LeftTwips
                    Me.Top = _guardianConfig.ClientConfig.TopTwips
                End If
            Else
                Me.WindowStartupLocation = Windows.WindowStartupLocation.Manual
                GetBoundsofBackground(backgroundHeight, backgroundWidth, backgroundTop, backgroundLeft)
                If _guardianConfig.ClientConfig.DisplayMode <> DISPLAYMODE.AddIn Then 'if not addin
                    Select Case _guardianConfig.ClientConfig.StartUpPosition
                        Case StartupPositioning.Bottom_Left_Screen_Position, StartupPositioning.Bottom_Right_Screen_Position 'bottom left, bottom right
                            'bottom
                            If backgroundHeight > 565 Then
                                Me.Top = backgroundTop + 13
                            Else
                                Me.Top = backgroundTop + 13
                            End If
                            'left
                            If backgroundWidth > 630 Then
                                ' A background wider than 630 centres the window as if it were 584
                                ' wide, then shifts it 13 left. For example, a background left of
                                ' 0 and width 1000 gives (1000 - 584) / 2 - 13 = 195. Otherwise
                                ' the window sits 13 in from the background's left edge.
                                Me.Left = backgroundLeft + (backgroundWidth - 584) / 2 - 13
                            Else
                                Me.Left = backgroundLeft + 13
                            End If
                        Case StartupPositioning.Top_Left_Screen_Position 'top left
                            'top 
                            Me.Top = 15
                            'left
                            If backgroundWidth > 630 Then
                                Me.Left = backgroundLeft + (backgroundWidth - 584) / 2 - 13
                            Else
                                Me.Left = backgroundLeft + 13
                            End If
                        Case StartupPositioning.Top_Right_Screen_Position 'top right
                            'top 
                            Me.Top = 15
                            'left
                            If backgroundWidth > 630 Then
                                Me.Left = backgroundLeft + (backgroundWidth - 584) / 2 - 13
                            Else
                                Me.Left = backgroundLeft + 13
                            End If
                    End Select
                End If
            End If

            ' The 26 offset is added to the current Top on every call, so repeated calls move the
            ' window further down.
            If _guardianConfig.ClientConfig.DisplayMode = DISPLAYMODE.AddIn Then 'if addin
                Me.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
                Me.Top = Me.Top + 26
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the size and top-left corner of the background area through its ByRef arguments.
    ''' FullScreen uses a fixed 630 by 565. AddIn uses the primary screen dimension when the width
    ''' or height type text is "Screen width" or "Screen height"; otherwise it uses the configured
    ''' size with a minimum of 630 by 565. For example, an AddInWidth of 500 becomes 630 and 800
    ''' stays 800.
    ''' </summary>
    Private Sub GetBoundsofBackground(ByRef backgroundHeight As Double, ByRef backgroundWidth As Double, ByRef backgroundTop As Double, ByRef backgroundLeft As Double)

        Select Case _guardianConfig.ClientConfig.DisplayMode
            Case DISPLAYMODE.FullScreen 'default display mode
                backgroundWidth = 630
                backgroundHeight = 565
            Case DISPLAYMODE.AddIn 'add-in display mode
                If _guardianConfig.ClientConfig.DisplayMode = DISPLAYMODE.AddIn And (_guardianConfig.ClientConfig.AddInWidthType = "Screen width" Or _guardianConfig.ClientConfig.AddInHeightType = "Screen height") Then
                    ' When only one dimension uses the screen size, the other keeps the value
                    ' passed in, which is 0 from PositionForm.
                    If _guardianConfig.ClientConfig.AddInWidthType = "Screen width" Then
                        backgroundWidth = SystemParameters.FullPrimaryScreenWidth
                    End If
                    If _guardianConfig.ClientConfig.AddInHeightType = "Screen height" Then
                        backgroundHeight = SystemParameters.FullPrimaryScreenHeight
                    End If
                Else
                    If _guardianConfig.ClientConfig.AddInWidth < 630 Then
                        backgroundWidth = 630
                    Else
                        backgroundWidth = _guardianConfig.ClientConfig.AddInWidth
                    End If
                    If _guardianConfig.ClientConfig.AddInHeight < 565 Then
                        backgroundHeight = 565
                    Else
                        backgroundHeight = _guardianConfig.ClientConfig.AddInHeight
                    End If
                End If
        End Select

        ' Manual takes the corner straight from the config. The other positions anchor the
        ' background to a corner of the primary screen. For example, Bottom_Right in FullScreen on
        ' a 1920 by 1080 screen gives a top of 515 and a left of 1290.
        If _guardianConfig.ClientConfig.StartUpPosition = StartupPositioning.Manual Then 'device specified
            backgroundLeft = _guardianConfig.ClientConfig.LeftTwips
            backgroundTop = _guardianConfig.ClientConfig.TopTwips
        Else
            Me.WindowStartupLocation = Windows.WindowStartupLocation.Manual
            Select Case _guardianConfig.ClientConfig.StartUpPosition
                Case StartupPositioning.Bottom_Left_Screen_Position 'bottom left
                    backgroundTop = SystemParameters.FullPrimaryScreenHeight - backgroundHeight
                    backgroundLeft = 0
                Case StartupPositioning.Bottom_Right_Screen_Position 'bottom right
                    backgroundTop = SystemParameters.FullPrimaryScreenHeight - backgroundHeight
                    backgroundLeft = SystemParameters.FullPrimaryScreenWidth - backgroundWidth
                Case StartupPositioning.Top_Left_Screen_Position 'top left
                    backgroundTop = 0
                    backgroundLeft = 0
                Case StartupPositioning.Top_Right_Screen_Position 'top right
                    backgroundTop = 0
                    backgroundLeft = SystemParameters.FullPrimaryScreenWidth - backgroundWidth
            End Select
        End If
    End Sub

    ''' <summary>
    ''' The window is hidden only when the text is non-blank and its untrimmed length reaches
    ''' InputMinLength, or when the text is blank, entry is not mandatory and InputMinLength is 0 or
    ''' less. For example, with InputMinLength 4, "12" leaves the window visible and "1234" hides
    ''' it. Blank text with EntryMandatory true also keeps the window visible. In those cases
    ''' OKClicked and ValueReturned are already updated.
    ''' </summary>
    Private Sub ButtonYes_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ButtonYes.Click
        _okClicked = True
        _inputToReturn = txtEntry.Text

        ' Spaces count toward the length in the second test because Length is taken before
        ' trimming; only the blank check trims.
        If Not (_inputToReturn.Trim = "") OrElse (_request.EntryMandatory = False AndAlso _request.InputMinLength <= 0) Then
            If _inputToReturn.Trim = "" OrElse _inputToReturn.Length >= _request.InputMinLength Then
                InputGrid.Visibility = Windows.Visibility.Collapsed
                TaxFreeLabel1.Content = ""
                TaxFreeLabel2.Content = ""
                Me.Visibility = Windows.Visibility.Collapsed
            End If
        End If
    End Sub

    ''' <summary>
    ''' ValueReturned is not cleared, so it keeps whatever an earlier Yes stored.
    ''' </summary>
    Private Sub ButtonNo_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ButtonNo.Click
        _okClicked = False
        Me.Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Handles all ten on-screen digit buttons. The sender's string form, which for a WPF button
    ''' includes its content, tells the helper which digit was pressed. The edited text is read back
    ''' from value and written to the box.
    ''' </summary>
    Private Sub Number_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Number0.Click, Number1.Click, Number2.Click, Number3.Click, Number4.Click, Number5.Click, Number6.Click, Number7.Click, Number8.Click, Number9.Click
        Dim value As String = ""
        value = txtEntry.Text
        Call WPFConstants.ProcessNumericKeyPress(sender.ToString(), Me._request.DecimalPlaces, Me._request.InputMaxLength, value, txtEntry.SelectionStart)
        txtEntry.Text = value
    End Sub

    ''' <summary>
    ''' Removes a character through the shared helper, which also receives DecimalPlaces and the
    ''' caret position, and writes the edited text back.
    ''' </summary>
    Private Sub Delete_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Delete.Click
        Dim value As String = ""

        value = txtEntry.Text
        Call WPFConstants.ProcessDeleteKey(value, _request.DecimalPlaces, txtEntry.SelectionStart)
        txtEntry.Text = value
    End Sub

    ''' <summary>
    ''' Issue, Void, ReIssue, Reprint and Cancel all follow one pattern: set their own flag and hide
    ''' the window. The caller tells them apart only by which flag is true.
    ''' </summary>
    Private Sub ButtonIssue_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ButtonIssue.Click
        _issueFormButtonPressed = True
        Me.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub ButtonVoid_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ButtonVoid.Click
        _voidButtonPressed = True
        Me.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub ButtonReIssue_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ButtonReIssue.Click
        _reissueButtonPressed = True
        Me.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub ButtonReprint_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ButtonReprint.Click
        _reprintButtonPressed = True
        Me.Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Also called directly from TaxfreeForm_Loaded when the AuthInput keypad ends without OK, with
    ''' this window as sender.
    ''' </summary>
    Private Sub ButtonCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ButtonCancel.Click
        _cancelPressed = True
        Me.Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Hides the input area while the modal keypad dialog is open and forwards any caption
    ''' overrides. Unlike the AuthInput path, no length limits or position are passed. On cancel,
    ''' the grid and text box come back. Otherwise the text goes through ButtonYes_Click's
    ''' validation; if that keeps the window open, InputGrid stays collapsed as set above.
    ''' </summary>
    Private Sub AlphaKeyPad_Click_1(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles AlphaKeyPad.Click
        InputGrid.Visibility = Windows.Visibility.Collapsed
        txtEntry.Visibility = Windows.Visibility.Collapsed
        Dim alphaKeyPadForm As New AlphaKeyPad

        If Not (_request.OverrideYesCaption.Trim = "") Then
            alphaKeyPadForm.OverrideYes = _request.OverrideYesCaption
        End If

        If Not (_request.OverrideNoCaption.Trim = "") Then
            alphaKeyPadForm.OverrideNo = _request.OverrideNoCaption.Trim
        End If

        alphaKeyPadForm.GuardianConfig = Me.GuardianConfig
        alphaKeyPadForm.ShowDialog()
        txtEntry.Text = alphaKeyPadForm.ValueReturned

        If alphaKeyPadForm.CancelClicked Then
            InputGrid.Visibility = Windows.Visibility.Visible
            txtEntry.Visibility = Windows.Visibility.Visible
            alphaKeyPadForm = Nothing
        Else
            alphaKeyPadForm = Nothing
            ButtonYes_Click(Me, New RoutedEventArgs())
        End If
    End Sub

    Private Sub txtEntry_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtEntry.KeyDown
        Dim keyText As String
        Dim isNumberKey As Boolean = False
        Dim currentText As String = ""
        Dim converter As KeyConverter = New KeyConverter

        ' KeyConverter gives the digit text "0" to "9" for the top-row digit keys, so the first
        ' character's code falls between 48 and 57. Numpad keys convert to names such as
        ' "NumPad7", which start with a letter, so they are matched separately.
        keyText = converter.ConvertToString(e.Key)

        If Asc(keyText) >= 48 AndAlso Asc(keyText) <= 57 Then
            isNumberKey = True
        ElseIf e.Key = Key.NumPad0 OrElse e.Key = Key.NumPad1 OrElse e.Key = Key.NumPad2 OrElse
               e.Key = Key.NumPad3 OrElse e.Key = Key.NumPad4 OrElse e.Key = Key.NumPad5 OrElse
               e.Key = Key.NumPad6 OrElse e.Key = Key.NumPad7 OrElse e.Key = Key.NumPad8 OrElse
               e.Key = Key.NumPad9 Then
            isNumberKey = True
            ' The digit is the last character of the key name; for example, Key.NumPad7 gives "7".
            keyText = Right(e.Key.ToString, 1)
        End If

        ' Only digits go through ProcessNumericKeyPress, which is given DecimalPlaces and
        ' InputMaxLength, and are marked handled so the TextBox does not insert them again.
        ' Other keys are left to the TextBox.
        If isNumberKey Then
            currentText = txtEntry.Text
            ' The "BUTTON" prefix plus the digit gives the helper the same kind of key string as
            ' the on-screen keypad path, so one set of rules handles both.
            Call WPFConstants.ProcessNumericKeyPress("BUTTON" + keyText, Me._request.DecimalPlaces, Me._request.InputMaxLength, currentText, txtEntry.SelectionStart)
            txtEntry.Text = currentText
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Label 1 is made visible only when message1 is non-blank; a blank message leaves its
    ''' visibility unchanged. Yes and No are hidden without restacking, and label 2 is refilled from
    ''' the request's AuthMessage1 each time.
    ''' </summary>
    Public Sub UpdateMessage(ByVal message1 As String, ByVal message2 As String)
        If Not (message1.Trim = "") Then
            TaxFreeLabel1.Content = ""
            TaxFreeLabel1.Visibility = Windows.Visibility.Visible
        End If

        TaxFreeLabel1.Content = message1.Trim
        ButtonYes.Visibility = Windows.Visibility.Hidden
        ButtonNo.Visibility = Windows.Visibility.Hidden
        TaxFreeLabel2.Content = _request.AuthMessage1.Trim
    End Sub

    ''' <summary>
    ''' Passing true shows, enables and restacks the button. Passing false only disables it, and
    ''' hides it as well when displayButton is false, so a displayed but disabled button keeps its
    ''' slot. Because Cancel is passed first to ShowTaxfreeFormButtons, enabling it switches the
    ''' window to the option-button column even for Yes/No requests.
    ''' </summary>
    Public Sub EnableTaxFreeCancelButton(ByVal enableCancel As Boolean, ByVal displayButton As Boolean)

        If enableCancel Then
            ButtonCancel.Visibility = System.Windows.Visibility.Visible
            ButtonCancel.IsEnabled = True
            ButtonCancel.BringIntoView()
            ShowTaxfreeFormButtons(ButtonType.CancelButton, ButtonType.KeyCardButton)
        Else
            ButtonCancel.IsEnabled = False
            If Not displayButton Then
                ButtonCancel.Visibility = System.Windows.Visibility.Hidden
            End If
        End If

    End Sub

    ''' <summary>
    ''' Visibility and enabled state are set independently. Hiding the button does not restack, so
    ''' the other buttons keep their margins until something calls OrderButtons again.
    ''' </summary>
    Public Sub ShowHideCancelButton(ByVal buttonVisible As Boolean, ByVal enableButton As Boolean)
        If buttonVisible Then
            ButtonCancel.Visibility = System.Windows.Visibility.Visible
            ShowTaxfreeFormButtons(ButtonType.CancelButton, ButtonType.KeyCardButton)
        Else
            ButtonCancel.Visibility = System.Windows.Visibility.Hidden
        End If
        ButtonCancel.IsEnabled = enableButton
    End Sub

    ''' <summary>
    ''' Same pattern as EnableTaxFreeCancelButton; a true argument restacks the option column.
    ''' </summary>
    Public Sub EnableTaxFreeIssueButton(ByVal enableIssue As Boolean, ByVal displayButton As Boolean)
        If enableIssue Then
            ButtonIssue.Visibility = System.Windows.Visibility.Visible
            ButtonIssue.IsEnabled = True
            ShowTaxfreeFormButtons(ButtonType.IssueButton, ButtonType.YesButton)
        Else
            ButtonIssue.IsEnabled = False
            If Not displayButton Then
                ButtonIssue.Visibility = System.Windows.Visibility.Hidden
            End If
        End If
    End Sub

    Public Sub ShowHideIssueButton(ByVal buttonVisible As Boolean, ByVal enableButton As Boolean)
        If buttonVisible Then
            ButtonIssue.Visibility = System.Windows.Visibility.Visible
            ShowTaxfreeFormButtons(ButtonType.IssueButton, ButtonType.YesButton)
        Else
            ButtonIssue.Visibility = System.Windows.Visibility.Hidden
        End If
        ButtonIssue.IsEnabled = enableButton
    End Sub

    ''' <summary>
    ''' Same show, enable and restack pattern as the Issue button, using the option column.
    ''' </summary>
    Public Sub EnableTaxFreeVoidButton(ByVal enableVoid As Boolean, ByVal displayButton As Boolean)
        If enableVoid Then
            ButtonVoid.Visibility = System.Windows.Visibility.Visible
            ButtonVoid.IsEnabled = True
            ShowTaxfreeFormButtons(ButtonType.VoidButton, ButtonType.NoButton)
        Else
            ButtonVoid.IsEnabled = False
            If Not displayButton Then
                ButtonVoid.Visibility = System.Windows.Visibility.Hidden
            End If
        End If
    End Sub

    Public Sub ShowHideVoidButton(ByVal buttonVisible As Boolean, ByVal enableButton As Boolean)
        If buttonVisible Then
            ButtonVoid.Visibility = System.Windows.Visibility.Visible
            ShowTaxfreeFormButtons(ButtonType.VoidButton, ButtonType.NoButton)
        Else
            ButtonVoid.Visibility = System.Windows.Visibility.Hidden
        End If
        ButtonVoid.IsEnabled = enableButton
    End Sub

    ''' <summary>
    ''' Reprint restacks the option column because it is passed first to ShowTaxfreeFormButtons.
    ''' </summary>
    Public Sub EnableTaxFreeRePrintButton(ByVal enableRePrint As Boolean, ByVal displayButton As Boolean)
        If enableRePrint Then
            ButtonReprint.Visibility = System.Windows.Visibility.Visible
            ButtonReprint.IsEnabled = True
            ShowTaxfreeFormButtons(ButtonType.RePrintButton, ButtonType.KeyPadButton)
        Else
            ButtonReprint.IsEnabled = False
            If Not displayButton Then
                ButtonReprint.Visibility = System.Windows.Visibility.Hidden
            End If
        End If
    End Sub

    Public Sub ShowHideRePrintButton(ByVal buttonVisible As Boolean, ByVal enableButton As Boolean)
        If buttonVisible Then
            ButtonReprint.Visibility = System.Windows.Visibility.Visible
            ShowTaxfreeFormButtons(ButtonType.RePrintButton, ButtonType.KeyPadButton)
        Else
            ButtonReprint.Visibility = System.Windows.Visibility.Hidden
        End If
        ButtonReprint.IsEnabled = enableButton
    End Sub


    ''' <summary>
    ''' ReIssue never triggers a restack, and OrderButtons never positions ButtonReIssue, so it
    ''' keeps the margin from the window's markup.
    ''' </summary>
    Public Sub EnableTaxFreeReIssueButton(ByVal enableReIssue As Boolean, ByVal displayButton As Boolean)
        If enableReIssue Then
            ButtonReIssue.Visibility = System.Windows.Visibility.Visible
            ButtonReIssue.IsEnabled = True
        Else
            ButtonReIssue.IsEnabled = False
            If Not displayButton Then
                ButtonReIssue.Visibility = System.Windows.Visibility.Hidden
            End If
        End If
    End Sub

    Public Sub ShowHideReIssueButton(ByVal buttonVisible As Boolean, ByVal enableButton As Boolean)
        If buttonVisible Then
            ButtonReIssue.Visibility = System.Windows.Visibility.Visible
        Else
            ButtonReIssue.Visibility = System.Windows.Visibility.Hidden
        End If
        ButtonReIssue.IsEnabled = enableButton
    End Sub

    ''' <summary>
    ''' Key card changes restack the Yes/No column, where the key card sits between Keypad and
    ''' Cancel.
    ''' </summary>
    Public Sub ShowHideKeyCardButton(ByVal showKeyCard As Boolean, ByVal enableButton As Boolean)
        If showKeyCard Then
            ButtonKeyCard.Visibility = System.Windows.Visibility.Visible
            ShowTaxfreeFormButtons(ButtonType.KeyCardButton, ButtonType.CancelButton)
        Else
            ButtonKeyCard.Visibility = System.Windows.Visibility.Hidden
        End If
        ButtonKeyCard.IsEnabled = enableButton
    End Sub
    ''' <summary>
    ''' Same enable and display rules as the other Enable methods, restacking the Yes/No column when
    ''' enabled.
    ''' </summary>
    Public Sub KeyCardButtonEnableDisable(ByVal enableKeyCard As Boolean, ByVal displayButton As Boolean)

        If enableKeyCard Then
            ButtonKeyCard.Visibility = System.Windows.Visibility.Visible
            ButtonKeyCard.IsEnabled = True
            ShowTaxfreeFormButtons(ButtonType.KeyCardButton, ButtonType.CancelButton)
        Else
            ButtonKeyCard.IsEnabled = False
            If Not displayButton Then
                ButtonKeyCard.Visibility = System.Windows.Visibility.Hidden
            End If
        End If

    End Sub

    ''' <summary>
    ''' Showing the keypad button restacks the Yes/No column; hiding it leaves the other buttons
    ''' where they are.
    ''' </summary>
    Public Sub ShowHideKeyPadButton(ByVal showKeyPad As Boolean, ByVal enableButton As Boolean)
        If showKeyPad Then
            ButtonKeypad.Visibility = System.Windows.Visibility.Visible
            ShowTaxfreeFormButtons(ButtonType.KeyPadButton, ButtonType.RePrintButton)
        Else
            ButtonKeypad.Visibility = System.Windows.Visibility.Hidden
        End If
        ButtonKeypad.IsEnabled = enableButton
    End Sub

    ''' <summary>
    ''' When disabled with displayButton true, the button stays visible and keeps its slot in the
    ''' stack.
    ''' </summary>
    Public Sub KeyPadButtonEnableDisable(ByVal enableKayPadButton As Boolean, ByVal displayButton As Boolean)

        If enableKayPadButton Then
            ButtonKeypad.Visibility = System.Windows.Visibility.Visible
            ButtonKeypad.IsEnabled = True
            ShowTaxfreeFormButtons(ButtonType.KeyPadButton, ButtonType.RePrintButton)
        Else
            ButtonKeypad.IsEnabled = False
            If Not displayButton Then
                ButtonKeypad.Visibility = System.Windows.Visibility.Hidden
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sets the flag only; the window stays visible, unlike the other action buttons.
    ''' </summary>
    Private Sub ButtonKeyCard_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ButtonKeyCard.Click
        _keyCardButtonPressed = True
    End Sub

    ''' <summary>
    ''' Only showButton decides the layout. Each button's visibility is left as the caller set it.
    ''' </summary>
    Private Sub ShowTaxfreeFormButtons(ByVal showButton As ButtonType, ByVal hideButton As ButtonType)
        Select Case showButton
            Case ButtonType.IssueButton, ButtonType.VoidButton, ButtonType.RePrintButton, ButtonType.CancelButton
                OrderButtons(True)
            Case Else
                OrderButtons(False)

        End Select

    End Sub

    ''' <summary>
    ''' Stacks the visible buttons of one column at left 395, 71 units apart, skipping hidden ones
    ''' so there are no gaps. The option column runs Issue, Void, Reprint, Cancel; the other runs
    ''' Yes, No, Keypad, KeyCard, Cancel. Buttons outside the chosen column keep their margins.
    ''' </summary>
    Private Sub OrderButtons(ByVal optionButtons As Boolean)

        Dim tpos As New Thickness(395, 51, 0, 0)
        Dim buttonOffset As Integer = 71
        Dim positionTop As Double = 0

        If optionButtons Then
            If ButtonIssue.Visibility = Windows.Visibility.Visible Then
                ButtonIssue.Margin = tpos
                tpos = New Thickness(395, ButtonIssue.Margin.Top + buttonOffset, 0, 0)
                positionTop = CInt(ButtonIssue.Margin.Top + buttonOffset)
            Else
                ' Without Issue, the option stack starts at 81, not 51. For example, with Void and
                ' Cancel visible, Void goes to 81 and Cancel to 152.
                positionTop = 81
            End If

            If ButtonVoid.Visibility = Windows.Visibility.Visible Then
                tpos = New Thickness(395, positionTop, 0, 0)
                ButtonVoid.Margin = tpos
                positionTop += buttonOffset
            Else
                positionTop = positionTop
            End If

            If ButtonReprint.Visibility = Windows.Visibility.Visible Then
                tpos = New Thickness(395, positionTop, 0, 0)
                ButtonReprint.Margin = tpos
                positionTop += buttonOffset
            Else
                positionTop = positionTop
            End If

            If ButtonCancel.Visibility = Windows.Visibility.Visible Then
                tpos = New Thickness(395, positionTop, 0, 0)
                ButtonCancel.Margin = tpos
                positionTop += buttonOffset
            Else
                positionTop = positionTop
            End If
        Else
            If ButtonYes.Visibility = Windows.Visibility.Visible Then
                ButtonYes.Margin = tpos
                tpos = New Thickness(395, ButtonYes.Margin.Top + buttonOffset, 0, 0)
                ' With Yes, No and Cancel visible, the tops are 51, 122 and 193.
                positionTop = CInt(ButtonYes.Margin.Top + buttonOffset)
            Else
                ' Without Yes, the next visible button takes the first slot at 51.
                positionTop = 51
            End If

            If ButtonNo.Visibility = Windows.Visibility.Visible Then
                tpos = New Thickness(395, positionTop, 0, 0)
                ButtonNo.Margin = tpos
                positionTop += buttonOffset
                ButtonNo.Visibility = Windows.Visibility.Visible
            Else
                positionTop = positionTop
            End If

            If ButtonKeypad.Visibility = Windows.Visibility.Visible Then
                tpos = New Thickness(395, positionTop, 0, 0)
                ButtonKeypad.Margin = tpos
                positionTop += buttonOffset
            Else
                positionTop = positionTop
            End If

            If ButtonKeyCard.Visibility = Windows.Visibility.Visible Then
                tpos = New Thickness(395, positionTop, 0, 0)
                ButtonKeyCard.Margin = tpos
                positionTop += buttonOffset
            Else
                positionTop = positionTop
            End If


            If ButtonCancel.Visibility = Windows.Visibility.Visible Then
                tpos = New Thickness(395, positionTop, 0, 0)
                ButtonCancel.Margin = tpos
                positionTop += buttonOffset
            Else
                positionTop = positionTop
            End If
        End If

    End Sub

    ''' <summary>
    ''' Walks the visual tree depth-first and collects every descendant of type T in pre-order,
    ''' excluding depObj itself. The result is a new list, empty when depObj is Nothing or has no
    ''' matches. Only elements present in the visual tree are found, which is why TaxfreeForm_Loaded
    ''' does its styling there.
    ''' </summary>
    Private Function FindVisualChildren(Of T As DependencyObject)(depObj As DependencyObject) As IEnumerable(Of T)
        Dim children As New List(Of T)
        Dim i As Integer

        If Not depObj Is Nothing Then
            For i = 0 To VisualTreeHelper.GetChildrenCount(depObj) - 1
                Dim child As DependencyObject = VisualTreeHelper.GetChild(depObj, i)
                If Not child Is Nothing AndAlso TypeOf child Is T Then
                    children.Add(child)
                End If
                For Each childOfChild In FindVisualChildren(Of T)(child)
                    children.Add(childOfChild)
                Next
            Next
        End If

        Return children
    End Function

    Private Sub ButtonKeypad_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ButtonKeypad.Click

    End Sub
End Class
