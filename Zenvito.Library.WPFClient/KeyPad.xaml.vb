' Collects a line of text through on-screen digit and letter buttons or the physical keyboard, and
' reports how the window was closed. The caller sets GuardianConfig and any caption, length and
' mandatory options before the window loads. The Loaded handler then positions the window from the
' client configuration and applies captions, the length cap and styling to every button in the
' visual tree. Button clicks and key presses both go through ProcessKeyPress, which inserts one
' character into txtEntry and keeps the caret at the end. After closing, OKClicked, CancelClicked
' and ValueReturned tell the caller which button closed the window and what text was accepted.
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Zenvito.Library.GuardianConfiguration

''' <summary>
''' Interaction logic for KeyPad.xaml
''' </summary>
Partial Public Class AlphaKeyPad
    Inherits Window

    ''' <summary>
    ''' True only after Yes accepts the entry; No sets it back to False and Cancel leaves it alone,
    ''' so a caller tells No from Cancel through CancelClicked.
    ''' </summary>
    Private _okClicked As Boolean = False
    ''' <summary>
    ''' Holds the untrimmed text accepted by Yes; until then, it holds whatever ValueReturned was
    ''' set to, starting empty.
    ''' </summary>
    Private _inputToReturn As String = ""

    ''' <summary>
    ''' Must be set before the window loads, since the Loaded handler reads its ClientConfig without
    ''' a null check.
    ''' </summary>
    Private _guardianConfig As GuardianConfig
    Private _cancelClicked As Boolean = False
    ''' <summary>
    ''' Blank or whitespace-only captions keep the buttons' own content.
    ''' </summary>
    Private _overrideYesCaption As String = ""
    Private _overrideNoCaption As String = ""
    Private _minLength As Integer = 0
    ''' <summary>
    ''' Zero means txtEntry gets no cap at load; ProcessKeyPress then replaces zero with 100 through
    ''' MaxLength on the first press.
    ''' </summary>
    Private _maxLength As Integer = 0

    Private _entryMandatory As Boolean = False

#Region "Window Load and Button Click Handlers"

    ''' <summary>
    ''' The button's ToString text is passed on, so the character it ends with is what gets
    ''' inserted; the click is marked handled when ProcessKeyPress returns 0.
    ''' </summary>
    Private Sub Number_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles AlphaNumber1.Click, AlphaNumber2.Click, AlphaNumber3.Click, AlphaNumber4.Click, AlphaNumber5.Click, _
        AlphaNumber6.Click, AlphaNumber7.Click, AlphaNumber8.Click, AlphaNumber9.Click, AlphaNumber0.Click

        If ProcessKeyPress(sender.ToString) = 0 Then
            e.Handled = True
        End If


    End Sub

    Private Sub Letter_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles LetterQ.Click, LetterW.Click, LetterE.Click, LetterR.Click, LetterT.Click, _
        LetterY.Click, LetterU.Click, LetterI.Click, LetterO.Click, LetterP.Click, LetterA.Click, LetterS.Click, LetterD.Click, LetterF.Click, LetterG.Click, _
        LetterH.Click, LetterJ.Click, LetterK.Click, LetterL.Click, LetterZ.Click, LetterX.Click, LetterC.Click, LetterV.Click, LetterB.Click, LetterN.Click, LetterM.Click
        ' Same path as Number_Click; letter and digit buttons differ only in the final character
        ' of the text passed.
        If ProcessKeyPress(sender.ToString) = 0 Then
            e.Handled = True
        End If
    End Sub


    ''' <summary>
    ''' Removes the last character, not the one before the caret, and puts the caret at the end;
    ''' focus returns to txtEntry even when the text was already empty.
    ''' </summary>
    Private Sub DeleteChar_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles DeleteChar.Click

        'delete the character from the end of the screen then deposit the cursor there in case the operator wants to use the mouse
        If txtEntry.Text.Length > 0 Then
            txtEntry.Text = txtEntry.Text.Substring(0, txtEntry.Text.Length - 1)
            txtEntry.SelectionStart = txtEntry.Text.Length
        End If
        txtEntry.Focus()

    End Sub

    ''' <summary>
    ''' Closes without storing the text, so ValueReturned keeps its previous value.
    ''' </summary>
    Private Sub ButtonNo_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonNo.Click
        _okClicked = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Validation example with MinLength 4 and EntryMandatory False: blank text is accepted, "ab"
    ''' is rejected and "abcd" is accepted. "  ab" also passes, because length is measured before
    ''' trimming. With EntryMandatory True, blank or whitespace-only text is rejected whatever
    ''' MinLength is. A rejected entry only reactivates the window and leaves it open.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonYes.Click

        'Reject entry if less than minlength...or blank and required
        If (Me.txtEntry.Text.Trim = "" AndAlso (_entryMandatory OrElse (_minLength > 0 And _entryMandatory))) OrElse (Me.txtEntry.Text.Trim <> "" AndAlso Me.txtEntry.Text.Length < _minLength) Then
            Me.Activate()
        Else
            _okClicked = True
            _inputToReturn = Me.txtEntry.Text
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Returns 0 when a character was inserted or the text is already at MaxLength, and 1 when
    ''' nothing was inserted because the name's last character is blank. Example: in "BUTTON7",
    ''' positions 1 to 6 read UTTON7, so it takes the letter branch and inserts "7". Only a name
    ''' that reads NUMBER there, in any case, takes the digit branch, and that test needs a name of
    ''' at least seven characters.
    ''' </summary>
    Private Function ProcessKeyPress(ByVal ButtonName As String) As Integer
        Dim NumberEntered As Integer = 99
        Dim LetterEntered As String = ""
        Dim returnValue As Integer = 1
        Dim tempString As String


        ' Writes back through the property, so the fallback of 100 persists for later presses;
        ' txtEntry.MaxLength, which is set only at load, is not updated.
        If Me.MaxLength = 0 Then
            Me.MaxLength = 100
        End If

        ' At the cap nothing is inserted, yet 0 is returned, so the click handlers still mark the
        ' event handled.
        If txtEntry.Text.Length >= MaxLength Then
            txtEntry.Text = txtEntry.Text
            returnValue = 0
        Else
            If (ButtonName.Substring(1, 6)).ToUpper = "NUMBER" Then
                ' CInt throws if the last character is not a digit, so the range check only tests
                ' a value that converted.
                NumberEntered = CInt(Right(ButtonName, 1))
                If NumberEntered >= 0 AndAlso NumberEntered <= 9 Then
                    tempString = ""
                    tempString = txtEntry.Text
                    ' Inserts at the caret, which can sit inside the text after a mouse click.
                    tempString = tempString.Insert(txtEntry.SelectionStart, NumberEntered.ToString)

                    txtEntry.Text = tempString
                    returnValue = 0
                End If
            Else
                LetterEntered = Right(ButtonName, 1)
                If LetterEntered.Trim <> "" Then
                    tempString = ""
                    tempString = txtEntry.Text
                    tempString = tempString.Insert(txtEntry.SelectionStart, LetterEntered)
                    txtEntry.Text = tempString
                    returnValue = 0
                End If
            End If
        End If

        ' The caret always moves to the end afterwards, even after an insert in the middle of the
        ' text.
        txtEntry.Focus()
        txtEntry.SelectionStart = txtEntry.Text.Length

        Return (returnValue)

    End Function


    ''' <summary>
    ''' Corner positions are computed from the area returned by GetBoundsofBackground, and only for
    ''' non-AddIn display modes. A Manual position puts the window at the configured coordinates, 5
    ''' further right, also only outside AddIn mode. Any exception is swallowed and leaves the
    ''' window where it is.
    ''' </summary>
    Private Sub PositionForm()

        'Positions the keypad according to configuration
        Dim BackgroundLeft As Double = 0 'Must be initialized to zero
        Dim BackgroundTop As Double = 0
        Dim BackgroundWidth As Double = 0
        Dim BackgroundHeight As Double = 0

        Try


            'This code ensures the keypad is positioned using the adder versus the center of the screen.
            If _guardianConfig.ClientConfig.StartUpPosition = StartupPositioning.Manual Then

                If _guardianConfig.ClientConfig.DisplayMode <> DISPLAYMODE.AddIn Then
                    Me.Left = _guardianConfig.ClientConfig.LeftTwips + 5
                    Me.Top = _guardianConfig.ClientConfig.TopTwips

                End If
            Else
                Me.WindowStartupLocation = Windows.WindowStartupLocation.Manual

                ' Worked example, FullScreen at Bottom_Right on a 1920 by 1080 primary screen: the
                ' area is 630 by 565 at top 515, left 1290. The window goes to Top 528 and, since
                ' the width is not above 630, to Left 1303.
                GetBoundsofBackground(BackgroundHeight, BackgroundWidth, BackgroundTop, BackgroundLeft)
                If _guardianConfig.ClientConfig.DisplayMode <> DISPLAYMODE.AddIn Then
                    Select Case _guardianConfig.ClientConfig.StartUpPosition
                        Case StartupPositioning.Bottom_Left_Screen_Position
                            ' Both branches give the same top, 13 below the area's top edge.
                            If BackgroundHeight > 565 Then
                                Me.Top = BackgroundTop + 13
                            Else
                                Me.Top = BackgroundTop + 13
                            End If

                            If BackgroundWidth > 630 Then
                                ' Centres a 584-wide span in the area and moves it 13 left; for a
                                ' 1000-wide area at left 0 this gives 208 - 13 = 195.
                                Me.Left = BackgroundLeft + ((BackgroundWidth - 584) / 2) - 13
                            Else
                                Me.Left = BackgroundLeft + 13
                            End If
                        Case StartupPositioning.Bottom_Right_Screen_Position
                            If BackgroundHeight > 565 Then
                                Me.Top = BackgroundTop + 13
                            Else
                                Me.Top = BackgroundTop + 13
                            End If

                            If BackgroundWidth > 630 Then
                                Me.Left = BackgroundLeft + ((BackgroundWidth - 584) / 2) - 13
                            Else
                                Me.Left = BackgroundLeft + 13
                            End If
                        Case StartupPositioning.Top_Left_Screen_Position
                            ' Top corners use a fixed screen Top of 15 rather than the area's top.
                            Me.Top = 15
                            If BackgroundWidth > 630 Then
                                Me.Left = BackgroundLeft + ((BackgroundWidth - 584) / 2) - 13
                            Else
                                Me.Left = BackgroundLeft + 13
                            End If
                        Case StartupPositioning.Top_Right_Screen_Position
                            Me.Top = 15
                            If BackgroundWidth > 630 Then
                                Me.Left = BackgroundLeft + ((BackgroundWidth - 584) / 2) - 13
                            Else
                                Me.Left = BackgroundLeft + 13
                            End If
                    End Select


                End If
            End If
            ' Applied after the explicit placement above, in every display mode except FullScreen.
            If _guardianConfig.ClientConfig.DisplayMode <> DISPLAYMODE.FullScreen Then Me.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Fills in the area the keypad is placed against. FullScreen uses a fixed 630 by 565; AddIn
    ''' uses screen dimensions or configured sizes, with 630 and 565 as minimums; any other display
    ''' mode leaves width and height at 0. The origin comes from the configured corner of the
    ''' primary screen.
    ''' </summary>
    Private Sub GetBoundsofBackground(ByRef backgroundHeight As Double, ByRef backgroundWidth As Double, ByRef backgroundTop As Double, ByRef backgroundLeft As Double)

        Select Case _guardianConfig.ClientConfig.DisplayMode
            Case DISPLAYMODE.FullScreen
                backgroundWidth = 630
                backgroundHeight = 565
            Case DISPLAYMODE.AddIn

                ' If only one of the two types names the screen, the other dimension stays 0
                ' rather than taking its configured size.
                If _guardianConfig.ClientConfig.DisplayMode = DISPLAYMODE.AddIn And (_guardianConfig.ClientConfig.AddInWidthType = "Screen width" Or _guardianConfig.ClientConfig.AddInHeightType = "Screen height") Then

                    If _guardianConfig.ClientConfig.AddInWidthType = "Screen width" Then backgroundWidth = SystemParameters.FullPrimaryScreenWidth
                    If _guardianConfig.ClientConfig.AddInHeightType = "Screen height" Then backgroundHeight = SystemParameters.FullPrimaryScreenHeight

                Else

                    If _guardianConfig.ClientConfig.AddInWidth < 630 Then backgroundWidth = 630 Else backgroundWidth = _guardianConfig.ClientConfig.AddInWidth

                    If _guardianConfig.ClientConfig.AddInHeight < 565 Then backgroundHeight = 565 Else backgroundHeight = _guardianConfig.ClientConfig.AddInHeight

                End If


        End Select

        If _guardianConfig.ClientConfig.StartUpPosition = StartupPositioning.Manual Then
            backgroundLeft = _guardianConfig.ClientConfig.LeftTwips
            backgroundTop = _guardianConfig.ClientConfig.TopTwips

        Else
            Me.WindowStartupLocation = Windows.WindowStartupLocation.Manual

            Select Case _guardianConfig.ClientConfig.StartUpPosition
                Case StartupPositioning.Bottom_Left_Screen_Position
                    ' Bottom corners subtract the area's height from the screen height, so the
                    ' area sits flush with the bottom edge.
                    backgroundTop = SystemParameters.FullPrimaryScreenHeight - backgroundHeight
                    backgroundLeft = 0
                Case StartupPositioning.Bottom_Right_Screen_Position
                    backgroundTop = SystemParameters.FullPrimaryScreenHeight - backgroundHeight
                    backgroundLeft = SystemParameters.FullPrimaryScreenWidth - backgroundWidth
                Case StartupPositioning.Top_Left_Screen_Position
                    backgroundTop = 0
                    backgroundLeft = 0
                Case StartupPositioning.Top_Right_Screen_Position
                    backgroundTop = 0
                    backgroundLeft = SystemParameters.FullPrimaryScreenWidth - backgroundWidth
            End Select
        End If

    End Sub
    ''' <summary>
    ''' Runs once the visual tree exists, so FindVisualChildren can reach every button; each styling
    ''' option is skipped when it is empty or zero.
    ''' </summary>
    Private Sub AlphaKeyPad_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim oButtonColor As System.Windows.Media.Color
        PositionForm()

        If _overrideYesCaption.Trim <> "" Then
            Me.ButtonYes.Content = _overrideYesCaption
        End If

        If _overrideNoCaption.Trim <> "" Then
            Me.ButtonNo.Content = _overrideNoCaption
        End If

        ' TextBox MaxLength does not limit text set from code, so ProcessKeyPress checks its own
        ' cap for keypad input.
        If _maxLength > 0 Then txtEntry.MaxLength = _maxLength

        If _guardianConfig.ClientConfig.ButtonColor <> "" Then


            ' ButtonColor must be a system colour name, such as Control, or a string ColorConverter
            ' accepts, such as a colour name or #AARRGGBB; a failed conversion is not caught here.
            Dim known As System.Drawing.Color = System.Drawing.Color.FromName(_guardianConfig.ClientConfig.ButtonColor)
            oButtonColor = If(known.IsSystemColor, System.Windows.Media.Color.FromArgb(known.A, known.R, known.G, known.B), ColorConverter.ConvertFromString(_guardianConfig.ClientConfig.ButtonColor))

            For Each btn As Button In FindVisualChildren(Of Button)(Me)
                btn.Background = New SolidColorBrush(oButtonColor)
            Next
        End If
        If _guardianConfig.ClientConfig.ButtonFont <> "" Then
            For Each btn As Button In FindVisualChildren(Of Button)(Me)
                btn.FontFamily = New FontFamily(_guardianConfig.ClientConfig.ButtonFont)
            Next

        End If

        If _guardianConfig.ClientConfig.ButtonFontSize > 0 Then
            For Each btn As Button In FindVisualChildren(Of Button)(Me)
                btn.FontSize = _guardianConfig.ClientConfig.ButtonFontSize
            Next
        End If

        If _guardianConfig.ClientConfig.AlwaysOnTop Then
            Me.Topmost = True
        End If

        Me.txtEntry.Focus()
    End Sub

    ''' <summary>
    ''' Sets only CancelClicked; OKClicked stays False and ValueReturned is untouched.
    ''' </summary>
    Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonCancel.Click
        _cancelClicked = True
        Me.Close()
    End Sub

#End Region

#Region "Properties"
    Public ReadOnly Property OKClicked() As Boolean
        Get
            Return _okClicked
        End Get
    End Property

    ''' <summary>
    ''' Settable, so a caller can preset a value that stays in place if the user closes with No or
    ''' Cancel.
    ''' </summary>
    Public Property ValueReturned() As String
        Get
            Return _inputToReturn
        End Get
        Set(ByVal Value As String)
            _inputToReturn = Value
        End Set

    End Property

    Public Property GuardianConfig() As GuardianConfig
        Get
            Return _guardianConfig
        End Get
        Set(ByVal Value As GuardianConfig)
            _guardianConfig = Value
        End Set
    End Property

    Public ReadOnly Property CancelClicked() As Boolean
        Get
            Return _cancelClicked
        End Get
    End Property


    Public Property OverrideYes() As String
        Get
            Return _overrideYesCaption
        End Get
        Set(ByVal Value As String)
            _overrideYesCaption = Value
        End Set

    End Property
    Public Property OverrideNo() As String
        Get
            Return _overrideNoCaption
        End Get
        Set(ByVal Value As String)
            _overrideNoCaption = Value
        End Set

    End Property

    ''' <summary>
    ''' Checked only when Yes is pressed with non-blank text; key entry does not enforce it.
    ''' </summary>
    Public Property MinLength() As Integer
        Get
            Return _minLength
        End Get
        Set(ByVal Value As Integer)
            _minLength = Value
        End Set

    End Property

    ''' <summary>
    ''' Also read and written by ProcessKeyPress, which replaces 0 with 100.
    ''' </summary>
    Public Property MaxLength() As Integer
        Get
            Return _maxLength
        End Get
        Set(ByVal Value As Integer)
            _maxLength = Value
        End Set

    End Property


    ''' <summary>
    ''' When True, Yes refuses blank or whitespace-only text.
    ''' </summary>
    Public Property EntryMandatory() As Boolean
        Get
            Return _entryMandatory
        End Get
        Set(ByVal Value As Boolean)
            _entryMandatory = Value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' Maps top-row digits, numeric keypad digits and letter keys to a "BUTTON" name and passes it
    ''' to ProcessKeyPress. Letters arrive as the converter's upper-case key name, so Shift does not
    ''' change the case inserted. Every key that reaches this handler is marked handled, so text
    ''' changes come only through ProcessKeyPress.
    ''' </summary>
    Private Sub txtEntry_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtEntry.KeyDown

        Dim myConverter As New KeyConverter()
        Dim SentButton As String = myConverter.ConvertToString(e.Key)
        Dim AllowKey As Boolean = False
        Dim clickedButton As String = ""


        'Retrieve the text from the button just clicked
        If Asc(SentButton) >= 48 AndAlso Asc(SentButton) <= 57 Then
            'number key pressed...

            AllowKey = True
            clickedButton = "AlphaNumber" & SentButton

        ElseIf e.Key = Key.NumPad0 OrElse e.Key = Key.NumPad1 OrElse e.Key = Key.NumPad2 OrElse e.Key = Key.NumPad3 OrElse e.Key = Key.NumPad4 OrElse e.Key = Key.NumPad5 OrElse e.Key = Key.NumPad6 OrElse e.Key = Key.NumPad7 OrElse e.Key = Key.NumPad8 OrElse e.Key = Key.NumPad9 Then

            AllowKey = True
            ' NumPad key names end in their digit; for example, NumPad7 gives "7".
            SentButton = Right(e.Key.ToString, 1)
            clickedButton = "AlphaNumber" & SentButton


        ElseIf e.Key = Key.A OrElse e.Key = Key.B OrElse e.Key = Key.C OrElse e.Key = Key.D OrElse e.Key = Key.E OrElse e.Key = Key.F OrElse e.Key = Key.G OrElse e.Key = Key.H OrElse e.Key = Key.I OrElse e.Key = Key.J OrElse e.Key = Key.K OrElse e.Key = Key.L OrElse e.Key = Key.M OrElse e.Key = Key.N OrElse e.Key = Key.O OrElse e.Key = Key.P OrElse e.Key = Key.Q OrElse e.Key = Key.R OrElse e.Key = Key.S OrElse e.Key = Key.T OrElse e.Key = Key.U OrElse e.Key = Key.V OrElse e.Key = Key.W OrElse e.Key = Key.X OrElse e.Key = Key.Y OrElse e.Key = Key.Z Then
            'Letter...


            AllowKey = True
            clickedButton = "Letter" & SentButton


        End If

        If AllowKey = True Then
            ProcessKeyPress("BUTTON" & SentButton)

        End If

        e.Handled = True

    End Sub
    ''' <summary>
    ''' Depth-first walk of the visual tree that returns every descendant of type T, each parent
    ''' before its children. The starting object itself is not included, and Nothing yields an empty
    ''' list.
    ''' </summary>
    Private Function FindVisualChildren(Of T As DependencyObject)(ByVal depObj As DependencyObject) As IEnumerable(Of T)
        Dim retValue As New List(Of T)
        If Not depObj Is Nothing Then
            For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(depObj) - 1
                Dim child As DependencyObject = VisualTreeHelper.GetChild(depObj, i)
                If Not child Is Nothing AndAlso TypeOf child Is T Then
                    retValue.Add(child)
                End If
                For Each childOfChild As T In FindVisualChildren(Of T)(child)
                    retValue.Add(childOfChild)
                Next
            Next
        End If
        Return retValue
    End Function

End Class
