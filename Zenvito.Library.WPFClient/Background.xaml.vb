' Provides a WPF window that serves as a configurable backdrop, sized, positioned and painted from
' the GuardianConfig assigned through its property. The config has to be set before the window
' loads, because the Loaded and ContentRendered handlers read ClientConfig from it straight away.
' Loaded resizes the window for add-in mode and then calls PositionForm, which relies on that
' final size. It then builds the background brush from the stored colour integers or image path,
' sets the logo's visibility and applies always-on-top. After the first render, ContentRendered
' adjusts the border margin for centre-owner placement, and the two interface methods return 1
' without doing anything else.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Zenvito.Library.GuardianConfiguration
Imports System.Windows.Threading
Imports System.Windows.Media.Animation

Partial Public Class Background

#Region "Variables"

    ''' <summary>
    ''' Set through the GuardianConfig property. Every layout, colour and position decision in this
    ''' class reads its ClientConfig.
    ''' </summary>
    Private _guardianConfig As GuardianConfig
    ''' <summary>
    ''' Backs UserCancelledTransaction and starts as False.
    ''' </summary>
    Private _cancelPressed As Boolean = False
    Private _displayKeyPadPressed As Boolean = False

#End Region

#Region "Form Operations"

    Private Sub MainWindow_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        Finalize()

    End Sub

    ''' <summary>
    ''' Runs after the first render, which comes after Loaded. For centre-owner placement it keeps
    ''' the left margin, moves the border down 8 units, sets the right margin to 0 and adds 2 to the
    ''' bottom margin. For example, a margin of (10,20,10,5) becomes (10,28,0,7). Any exception here
    ''' is caught and ignored.
    ''' </summary>
    Private Sub Background_ContentRendered(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ContentRendered
        Try
            Dim x As Double = 0
            Dim y As Double = 0

            ' The margin adjustment only happens for automatic placements. The corner cases make
            ' no change here.
            If _guardianConfig.ClientConfig.StartUpPosition <> StartupPositioning.Manual Then
                Me.WindowStartupLocation = WindowStartupLocation.Manual
                Select Case _guardianConfig.ClientConfig.StartUpPosition
                    Case StartupPositioning.POS_ID_CENTREOWNER
                        x = Me.MainBorder.Margin.Left
                        y = Me.MainBorder.Margin.Top

                        Me.MainBorder.Margin = New Windows.Thickness(x, y + 8, 0, Me.MainBorder.Margin.Bottom + 2)

                    Case StartupPositioning.Top_Left_Screen_Position

                    Case StartupPositioning.Top_Right_Screen_Position

                    Case StartupPositioning.Bottom_Left_Screen_Position

                    Case StartupPositioning.Bottom_Right_Screen_Position

                End Select

            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub Background_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Only add-in mode resizes the window. Compact and full-screen modes keep the size given
        ' in markup.
        Select Case _guardianConfig.ClientConfig.DisplayMode
            Case DISPLAYMODE.DISPLAYMODE_COMPACT

            Case DISPLAYMODE.FullScreen

            Case DISPLAYMODE.AddIn
                ' Width type is compared with the exact literal "Screen width". Otherwise the
                ' configured width is raised to at least 630, so 500 becomes 630 and 800 stays
                ' 800.
                If _guardianConfig.ClientConfig.AddInWidthType = "Screen width" Then
                    Me.Width = System.Windows.SystemParameters.FullPrimaryScreenWidth
                Else
                    If _guardianConfig.ClientConfig.AddInWidth < 630 Then
                        Me.Width = 630
                    Else
                        Me.Width = _guardianConfig.ClientConfig.AddInWidth
                    End If

                End If

                ' Works the same way as the width, with the exact literal "Screen height" and a
                ' floor of 565, so 400 becomes 565.
                If _guardianConfig.ClientConfig.AddInHeightType = "Screen height" Then
                    Me.Height = System.Windows.SystemParameters.FullPrimaryScreenHeight
                Else
                    If _guardianConfig.ClientConfig.AddInHeight < 565 Then
                        Me.Height = 565
                    Else
                        Me.Height = _guardianConfig.ClientConfig.AddInHeight
                    End If

                End If


        End Select

        ' Must run after the sizing above, because the corner placements subtract Me.Width and
        ' Me.Height from the screen size.
        PositionForm()

        Dim startColour As String
        Dim endColour As String

        ' Colours are stored as ARGB integers. Each one is turned into a System.Drawing colour and
        ' then into an HTML colour string, which the WPF ColorConverter parses back into a WPF
        ' Color below.
        startColour = System.Drawing.ColorTranslator.ToHtml(System.Drawing.Color.FromArgb(_guardianConfig.ClientConfig.StartColor))
        endColour = System.Drawing.ColorTranslator.ToHtml(System.Drawing.Color.FromArgb(_guardianConfig.ClientConfig.EndColor))
        Dim solidColour As String = System.Drawing.ColorTranslator.ToHtml(System.Drawing.Color.FromArgb(_guardianConfig.ClientConfig.SolidBackgroundColor))

        If _guardianConfig.ClientConfig.BackgroundType = BackgroundType.BackgroundGradient Then

            Dim gradientBrush As LinearGradientBrush = New LinearGradientBrush()
            ' Runs the gradient horizontally from the left edge to the right edge in relative
            ' brush coordinates: the start colour sits at offset 0 and the end colour at offset 1.
            Dim endPoint As Point = New Point(1, 0.5)
            Dim startPoint As Point = New Point(0, 0.5)
            gradientBrush.StartPoint = startPoint
            gradientBrush.EndPoint = endPoint
            gradientBrush.GradientStops.Add(New GradientStop((CType(ColorConverter.ConvertFromString(startColour), Color)), 0))
            gradientBrush.GradientStops.Add(New GradientStop((CType(ColorConverter.ConvertFromString(endColour), Color)), 1))
            BackgroundSplash.Background = gradientBrush

        ElseIf _guardianConfig.ClientConfig.BackgroundType = BackgroundType.BackgroundSolid Then

            Dim solidBrush As SolidColorBrush = New SolidColorBrush((CType(ColorConverter.ConvertFromString(solidColour), Color)))
            BackgroundSplash.Background = solidBrush

        ElseIf _guardianConfig.ClientConfig.BackgroundType = BackgroundType.BackgroundImage Then

            Dim brush As ImageBrush = New ImageBrush()
            ' The Uri constructor throws for a relative string, and Loaded has no handler, so
            ' ImageLocation needs to be an absolute path or URI.
            brush.ImageSource = New BitmapImage(New Uri(_guardianConfig.ClientConfig.ImageLocation))
            Me.BackgroundSplash.Background = brush
        End If

        ' Any value other than False shows the logo.
        If _guardianConfig.ClientConfig.DisplayNorsatoLogo = False Then
            Me.SagePayLogo.Visibility = Windows.Visibility.Hidden
        Else
            Me.SagePayLogo.Visibility = Windows.Visibility.Visible
        End If

        ' This can only switch Topmost on. A False setting leaves whatever the markup set.
        If _guardianConfig.ClientConfig.AlwaysOnTop = True Then
            Me.Topmost = True
        End If

    End Sub

    ''' <summary>
    ''' Sets Left and Top from the configuration. Manual placement assigns the stored LeftTwips and
    ''' TopTwips values to Left and Top without any unit conversion. Exceptions are caught and
    ''' ignored.
    ''' </summary>
    Private Sub PositionForm()

        Try

            If _guardianConfig.ClientConfig.StartUpPosition = StartupPositioning.Manual Then

                ' In add-in mode, a dimension that spans the full screen pins that edge to 0,
                ' whatever the stored coordinate is.
                If _guardianConfig.ClientConfig.DisplayMode = DISPLAYMODE.AddIn Then
                    If _guardianConfig.ClientConfig.AddInWidthType = "Screen width" Then
                        Me.Left = 0
                    Else
                        Me.Left = _guardianConfig.ClientConfig.LeftTwips
                    End If

                    If _guardianConfig.ClientConfig.AddInHeightType = "Screen height" Then
                        Me.Top = 0
                    Else
                        Me.Top = _guardianConfig.ClientConfig.TopTwips
                    End If

                    Me.MainBorder.HorizontalAlignment = HorizontalAlignment.Center
                    Me.MainBorder.VerticalAlignment = VerticalAlignment.Center

                Else
                    Me.Left = _guardianConfig.ClientConfig.LeftTwips
                    Me.Top = _guardianConfig.ClientConfig.TopTwips
                End If

            Else

                ' Every non-manual placement below computes Left and Top explicitly.
                Me.WindowStartupLocation = WindowStartupLocation.Manual

                Select Case _guardianConfig.ClientConfig.StartUpPosition

                    Case StartupPositioning.Top_Left_Screen_Position
                        Me.Top = 0
                        Me.Left = 0

                    Case StartupPositioning.Top_Right_Screen_Position
                        Me.Top = 0
                        ' Right-aligns the window. For example, a 1920-wide screen and a 630-wide
                        ' window give Left = 1290.
                        Me.Left = System.Windows.SystemParameters.FullPrimaryScreenWidth - Me.Width

                        ' A full-screen-width add-in cannot be right-aligned, so Left falls back
                        ' to 0.
                        If (_guardianConfig.ClientConfig.DisplayMode = DISPLAYMODE.AddIn And _guardianConfig.ClientConfig.AddInWidthType = "Screen width") Then

                            Me.Left = 0
                        End If

                    Case StartupPositioning.Bottom_Left_Screen_Position
                        ' Bottom-aligns the window. For example, a 1080-high screen and a 565-high
                        ' window give Top = 515.
                        Me.Top = System.Windows.SystemParameters.FullPrimaryScreenHeight - Me.Height
                        Me.Left = 0

                        If (_guardianConfig.ClientConfig.DisplayMode = DISPLAYMODE.AddIn And _guardianConfig.ClientConfig.AddInHeightType = "Screen height") Then
                            Me.Top = 0
                        End If

                    ' Combines the right and bottom formulas, then pins either axis to 0 when an
                    ' add-in fills that dimension.
                    Case StartupPositioning.Bottom_Right_Screen_Position
                        Me.Top = System.Windows.SystemParameters.FullPrimaryScreenHeight - Me.Height
                        Me.Left = System.Windows.SystemParameters.FullPrimaryScreenWidth - Me.Width

                        If (_guardianConfig.ClientConfig.DisplayMode = DISPLAYMODE.AddIn And _guardianConfig.ClientConfig.AddInWidthType = "Screen width") Then
                            Me.Left = 0
                        End If

                        If (_guardianConfig.ClientConfig.DisplayMode = DISPLAYMODE.AddIn And _guardianConfig.ClientConfig.AddInHeightType = "Screen height") Then
                            Me.Top = 0
                        End If

                    Case StartupPositioning.POS_ID_CENTREOWNER
                        ' In add-in mode, centre-owner only pins the full-screen dimensions to 0.
                        ' Any other axis keeps its current position.
                        If _guardianConfig.ClientConfig.DisplayMode = DISPLAYMODE.AddIn Then

                            If (_guardianConfig.ClientConfig.DisplayMode = DISPLAYMODE.AddIn And _guardianConfig.ClientConfig.AddInWidthType = "Screen width") Then
                                Me.Left = 0
                            End If

                            If (_guardianConfig.ClientConfig.DisplayMode = DISPLAYMODE.AddIn And _guardianConfig.ClientConfig.AddInHeightType = "Screen height") Then
                                Me.Top = 0
                            End If

                        Else
                            ' Starts from the working-area origin of the first entry in
                            ' AllScreens. It then adds half of the difference between the primary
                            ' screen size and the window size. For example, origin (0,0), screen
                            ' 1920x1080 and window 630x565 give Left 645 and Top 257.5.
                            Dim screens As System.Windows.Forms.Screen() = System.Windows.Forms.Screen.AllScreens
                            Me.Left = screens(0).WorkingArea.X
                            Me.Top = screens(0).WorkingArea.Y

                            Dim screenWidth As Double = System.Windows.SystemParameters.PrimaryScreenWidth
                            Dim screenHeight As Double = System.Windows.SystemParameters.PrimaryScreenHeight
                            Dim windowWidth As Double = Me.Width
                            Dim windowHeight As Double = Me.Height
                            Me.Left += screenWidth / 2 - windowWidth / 2
                            Me.Top = Me.Top + screenHeight / 2 - windowHeight / 2
                            Me.WindowStartupLocation = WindowStartupLocation.CenterScreen

                        End If

                    Case Else


                End Select
            End If

            ' In add-in mode the border is always centred within the window, whatever the
            ' placement.
            If _guardianConfig.ClientConfig.DisplayMode = DISPLAYMODE.AddIn Then
                Me.MainBorder.HorizontalAlignment = HorizontalAlignment.Center
                Me.MainBorder.VerticalAlignment = VerticalAlignment.Center
            End If


        Catch ex As Exception

        End Try

    End Sub

#End Region

#Region "IGuardian Interface Methods"

    ''' <summary>
    ''' Returns 1 and ignores the modally argument.
    ''' </summary>
    Public Function ShowKeyPad(ByVal modally As Boolean) As Integer

        Return 1
    End Function

    ''' <summary>
    ''' Returns 1 and ignores the message.
    ''' </summary>
    Public Function UpdateDisplay(ByVal message As String) As Integer

        Return 1
    End Function

#End Region

#Region "Properties"

    ''' <summary>
    ''' Must be assigned before the window's Loaded event fires. Loaded dereferences it outside any
    ''' exception handler.
    ''' </summary>
    Public Property GuardianConfig() As GuardianConfig
        Get
            Return _guardianConfig
        End Get
        Set(ByVal value As GuardianConfig)
            _guardianConfig = value
        End Set
    End Property

    ''' <summary>
    ''' Reports the value of _cancelPressed.
    ''' </summary>
    Public ReadOnly Property UserCancelledTransaction() As Boolean
        Get
            Return _cancelPressed
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Receives mouse presses on the window without acting on them.
    ''' </summary>
    Private Sub Background_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDown

    End Sub
End Class
