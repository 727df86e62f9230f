' Shows a WPF window where the user picks how to identify for a tax-free transaction (GB card,
' phone number or passport) or cancels. Before showing it, the caller assigns RequestDetails and
' GuardianConfig. When the window loads, it fills its two labels from the request and positions
' itself against a background area derived from the client configuration. Each button sets its own
' flag and hides the window without closing it. The caller then reads the choice through the
' read-only properties.
Imports System.ComponentModel
Imports System.Windows
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.Common
Imports System.Windows.Automation
Imports System.Windows.Threading

Public Class TaxfreeTokenSelection

    Private _inputToReturn As String = ""
    ''' <summary>
    ''' Starts as an empty RequestDetails, so the Loaded handler has an object to read messages from
    ''' even if the caller never assigns one.
    ''' </summary>
    Private _request As New RequestDetails
    ''' <summary>
    ''' Each choice flag is set only by its matching button handler and is never cleared, so a
    ''' reused instance keeps earlier selections.
    ''' </summary>
    Private _gbCardPressed As Boolean = False
    Private _phoneNumberPressed As Boolean = False
    Private _passportPressed As Boolean = False
    ''' <summary>
    ''' Must be assigned before the window loads, because PositionForm reads the client
    ''' configuration from it.
    ''' </summary>
    Private _guardianConfig As GuardianConfig
    Private _cancelPressed As Boolean = False



    Public Property RequestDetails() As RequestDetails
        Get
            Return _request
        End Get
        Set(ByVal value As RequestDetails)
            _request = value
        End Set
    End Property

    Public ReadOnly Property GBCardPressed() As Boolean
        Get
            Return _gbCardPressed
        End Get
       
    End Property


    Public Property GuardianConfig() As GuardianConfig
        Get
            Return _guardianConfig
        End Get
        Set(ByVal value As GuardianConfig)
            _guardianConfig = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the cancel flag, which is true once the Cancel button has been clicked.
    ''' </summary>
    Public ReadOnly Property UserCancelledTransaction() As Boolean
        Get
            Return _cancelPressed
        End Get
    End Property

    Public ReadOnly Property [PhoneNumberPressed]() As Boolean
        Get
            Return Me._phoneNumberPressed
        End Get
    End Property

    Public ReadOnly Property [PassportPressed]() As Boolean
        Get
            Return Me._passportPressed
        End Get
    End Property

    Dim _startUpLeft As Double = 0
    Dim _startUpTop As Double = 0

    ''' <summary>
    ''' Sets or returns the left of the form if it was started in Twips
    ''' </summary>
    ''' <value>The left of the form in twips as a double</value>
    ''' <returns>The left of the form in twips as a double</returns>
    Public Property StartUpLeft() As Double
        Get
            Return _startUpLeft
        End Get
        Set(ByVal value As Double)
            _startUpLeft = value
        End Set
    End Property

    ''' <summary>
    ''' Sets or returns the top of the form if it was started in Twips
    ''' </summary>
    ''' <value>The top of the form in twips as a double</value>
    ''' <returns>The top of the form in twips as a double</returns>
    Public Property StartUpTop() As Double
        Get
            Return _startUpTop
        End Get
        Set(ByVal value As Double)
            _startUpTop = value
        End Set
    End Property

    ''' <summary>
    ''' Positions the form according to the start-up position of the client configuration
    ''' </summary>
    Private Sub PositionForm()
        ' These locals receive the background size and origin by reference; for
        ' POS_ID_CENTREOWNER, top and left are then replaced with screen-centred values.
        Dim backgroundWidth As Double = 0
        Dim backgroundHeight As Double = 0
        Dim left As Double = 0
        Dim top As Double = 0
        ' Any exception raised below, including one from an unassigned GuardianConfig, is
        ' swallowed, so the window keeps whatever position it already had.
        Try

            ' In Manual mode the configured coordinates are applied directly and no background
            ' lookup is done.
            If _guardianConfig.ClientConfig.StartUpPosition = StartupPositioning.Manual Then
                Me.Left = _guardianConfig.ClientConfig.LeftTwips
                Me.Top = _guardianConfig.ClientConfig.TopTwips
            Else
                Me.WindowStartupLocation = WindowStartupLocation.Manual
                Call GetBoundsofBackground(backgroundHeight, backgroundWidth, top, left)

                Select Case _guardianConfig.ClientConfig.StartUpPosition
                    Case StartupPositioning.Bottom_Left_Screen_Position  'Bottom Left 
                        ' Either branch gives the background top plus 13; for example, a 768-high
                        ' screen with a 565-high area gives top 203, so Top becomes 216.
                        If backgroundHeight > 565 Then
                            Me.Top = top + 13
                        Else
                            Me.Top = (top) + 13

                        End If
                        If backgroundWidth > 630 Then
                            ' An area wider than 630 centres a 584-wide block inside it; for
                            ' example, an AddIn width of 800 at left 0 gives 0 + 108 - 13 = 95.
                            Me.Left = left + (backgroundWidth - 584) / 2 - 13
                        Else
                            Me.Left = (left) + 13

                        End If

                    Case StartupPositioning.Bottom_Right_Screen_Position  'bottom Right
                        If backgroundHeight > 565 Then
                            Me.Top = top + 13
                        Else
                            Me.Top = (top) + 13

                        End If
                        If backgroundWidth > 630 Then
                            Me.Left = left + (backgroundWidth - 584) / 2 - 13
                        Else
                            Me.Left = (left) + 13

                        End If

                    Case StartupPositioning.POS_ID_CENTREOWNER
                        ' The window is centred on the primary screen using its own size; for
                        ' example, a 1024-wide screen and a 600-wide window give left 212, and a
                        ' 630-wide background then gives Left 199.
                        left = (SystemParameters.FullPrimaryScreenWidth() - Me.Width) / 2
                        top = (SystemParameters.FullPrimaryScreenHeight() - Me.Height) / 2
                        If backgroundHeight > 565 Then
                            Me.Top = top + 13
                        Else
                            Me.Top = (top) + 13

                        End If
                        If backgroundWidth > 630 Then
                            Me.Left = left + (backgroundWidth - 584) / 2 - 15
                        Else
                            Me.Left = left - 13
                        End If

                    Case StartupPositioning.Top_Left_Screen_Position 'Top Left
                        ' The top corners pin the window 15 units from the screen top, whatever
                        ' the background height; only the horizontal offset follows the
                        ' background.
                        Me.Top = 15
                        If backgroundWidth > 630 Then
                            Me.Left = left + (backgroundWidth - 584) / 2 - 13
                        Else
                            Me.Left = (left) + 13
                        End If

                    Case StartupPositioning.Top_Right_Screen_Position  'Top Right
                        Me.Top = 15
                        ' For example, a 1024-wide screen and a 630-wide area give background left
                        ' 394, so Left becomes 407.
                        If backgroundWidth > 630 Then
                            Me.Left = left + (backgroundWidth - 584) / 2 - 13
                        Else
                            Me.Left = (left) + 13
                        End If
                End Select
            End If
        Catch ex As Exception
            'First time on a POS you can get old resolutions if you reboot after an update via the roll back protection therefore catch this exception and use default co-ordinates
        End Try

    End Sub

    ''' <summary>
    ''' Returns the width, height and top-left corner of the area the window is placed against, all
    ''' through the ByRef parameters.
    ''' </summary>
    Private Sub GetBoundsofBackground(ByRef backgroundHeight As Double, ByRef backgroundWidth As Double, ByRef backgroundTop As Double, ByRef backgroundLeft As Double)

        ' FullScreen uses a fixed 630 by 565 area, and AddIn uses the configured size but never
        ' less than that minimum. Any other mode leaves the size as passed in, which is zero when
        ' called from PositionForm.
        Select Case _guardianConfig.ClientConfig.DisplayMode
            Case DISPLAYMODE.FullScreen 'Standard
                backgroundWidth = 630
                backgroundHeight = 565
            Case DISPLAYMODE.AddIn ' AddIn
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
        End Select

        ' In Manual mode the configured coordinates become the background origin and the method
        ' returns before any screen-edge calculation.
        If _guardianConfig.ClientConfig.StartUpPosition = StartupPositioning.Manual Then
            backgroundLeft = _guardianConfig.ClientConfig.LeftTwips
            backgroundTop = _guardianConfig.ClientConfig.TopTwips
            Exit Sub
        Else
            Me.WindowStartupLocation = WindowStartupLocation.Manual

            ' Bottom corners place the area on the screen's lower edge, and right corners place it
            ' on the right edge. Positions without a case here, such as POS_ID_CENTREOWNER, leave
            ' top and left as the caller passed them.
            Select Case _guardianConfig.ClientConfig.StartUpPosition
                Case StartupPositioning.Bottom_Left_Screen_Position  'Bottom Left 
                    backgroundTop = SystemParameters.FullPrimaryScreenHeight - backgroundHeight
                    backgroundLeft = 0
                Case StartupPositioning.Bottom_Right_Screen_Position  'bottom Right
                    backgroundTop = SystemParameters.FullPrimaryScreenHeight - backgroundHeight
                    backgroundLeft = SystemParameters.FullPrimaryScreenWidth - backgroundWidth
                Case StartupPositioning.Top_Left_Screen_Position 'Top Left
                    backgroundTop = 0
                    backgroundLeft = 0
                Case StartupPositioning.Top_Right_Screen_Position
                    backgroundTop = 0
                    backgroundLeft = SystemParameters.FullPrimaryScreenWidth - backgroundWidth
            End Select
        End If
    End Sub


    ''' <summary>
    ''' Runs once the window has loaded, so the caller must set RequestDetails and GuardianConfig
    ''' before showing it.
    ''' </summary>
    Private Sub TaxfreeTokenSelection_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Me.TaxFreeLabel1.Content = _request.Message

        Me.TaxFreeLabel2.Content = _request.AuthMessage1

        PositionForm()
    End Sub

    Private Sub ButtonGBCard_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonGBCard.Click
        ' The window is hidden rather than closed, so the caller can still read the choice flags
        ' from this instance.
        _gbCardPressed = True
        Me.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub ButtonPhoneNumber_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonPhoneNumber.Click
        ' Same pattern as the GB card button: set this choice's flag, then hide the window for the
        ' caller to inspect.
        _phoneNumberPressed = True
        Me.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub ButtonPassport_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonPassport.Click
        ' Same pattern as the GB card button: set this choice's flag, then hide the window for the
        ' caller to inspect.
        _passportPressed = True
        Me.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonCancel.Click
        'User has opted for cancel
        _cancelPressed = True

        ' Hidden like the other choices; the caller tells a cancel apart through
        ' UserCancelledTransaction rather than through the window's state.
        Me.Visibility = Windows.Visibility.Hidden
    End Sub


   
End Class
