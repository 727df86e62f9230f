Imports Zenvito.Library.Common
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.GuardianConfiguration.GuardianConfigConstants
Imports Microsoft.Win32.TaskScheduler
Imports Zenvito.Library.Zontalk
Imports System.IO
Imports System.Xml.Serialization
Imports Zenvito.Library.TransactionData

''' <summary>
''' Setup form for the Guardian settings. Five property grids edit copies of the loaded config, and
''' Finish checks them and writes them back.
''' </summary>
Public Class MainGuardianConfiguration

    ''' <summary>
    ''' This holds the settings as read and written. The five objects below are the editable copies
    ''' shown in the grids.
    ''' </summary>
    Private _configClass As GuardianConfig
    ''' <summary>
    ''' The five grid objects are created with the form and keep their class defaults until
    ''' MapOriginalToCustomConfig fills them. If the config file fails to load, they are never bound
    ''' to a grid.
    ''' </summary>
    Private _customServerConfig As New CustomServerConfig
    Private _customClientConfig As New CustomClientConfig
    Private _customGeneralConfig As New CustomGeneralConfig
    Private _customTMSConfig As New CustomTMSConfig
    Private _customAdminConfig As New CustomAdminConfig

    ''' <summary>
    ''' Connection list read from the config folder during Load. It is handed to the server grid
    ''' object as its ConnInfo before that object is bound.
    ''' </summary>
    Private _connInfo As GuardianConfigConstants.CONNINFO()

    ''' <summary>
    ''' Set once in Load from the drive root. The save path, the TMS script and the scheduled task
    ''' action all build their paths from this folder.
    ''' </summary>
    Private _configFileLocation As String = ""
    ''' <summary>
    ''' Drive root taken from the "defaultdrive" app setting. It is passed to LoadGuardianConfig,
    ''' WriteConfigFile and the other file helpers so they resolve the same folders.
    ''' </summary>
    Private _configDrive As String = ""
    Private _logFileFolder As String = ""

    ''' <summary>
    ''' These are the lower bounds offered when an entered window height or width is too small.
    ''' </summary>
    Private _minimumScreenHeight As Integer = 565
    Private _minimumScreenWidth As Integer = 630

    ''' <summary>
    ''' INI file name and key names used with IniFileReadWrite when the client INI template is
    ''' loaded, edited and written back in UpdateZontalkClientConfiguration.
    ''' </summary>
    Const ZontalkClientIni As String = "ZontalkClient.ini"
    Const GeneralSection As String = "GENERAL"
    Const ProfileCount As String = "ProfileCount"
    ''' <summary>
    ''' Key for the first server port entry in the client INI. It is written with a port taken from
    ''' TmsConfig.xml for the chosen device and install type.
    ''' </summary>
    Const ServerPortNo1 As String = "ServerPortNo1"
    ''' <summary>
    ''' Key for the first server address entry in the client INI. Like the port, its value comes
    ''' from TmsConfig.xml, not from the constants below.
    ''' </summary>
    Const ServerIP As String = "ServerIPAddress1"
    ''' <summary>
    ''' Key under which one of the two platform constants is written, depending on the device
    ''' string.
    ''' </summary>
    Const PlatFormName As String = "PlatformName"

    Const EngageServerPort As String = "4545"
    Const TestEngageServerPort As String = "4452"
    ''' <summary>
    ''' Platform value written under PlatFormName when ChipAndPinDevice is exactly "Engage".
    ''' </summary>
    Const EngagePlatform As String = "P400Plus"
    Const VX820ServerPort As String = "4480"
    Const TestVX820ServerPort As String = "4451"
    ''' <summary>
    ''' Platform value written under PlatFormName when ChipAndPinDevice is exactly "VeriFone VX820".
    ''' </summary>
    Const VX820Platform As String = "O3750"
    Const ServerLive As String = "zontalk1.hub.example"
    Const ServerTest As String = "203.0.113.15"
    Const PRClientConfigXml As String = "PrClientConfig.xml"
    ''' <summary>
    ''' These three texts match the names of the gratuity properties on ServerConfig that the grid
    ''' edits and the validation reads.
    ''' </summary>
    Const GRATUITY_PROMPT_TYPE_OPTION As String = "GratuityPromptTypeOption"
    Const GRATUITY_PROMPT_TYPE_PERCENTVALUES As String = "GratuityPromptTypePercentValues"
    Const GRATUITY_PROMPT_ADDITIONAL_TEXT As String = "GratuityPromptAdditionalText"

    ''' <summary>
    ''' Runs once when the form opens. It resolves the folders, starts logging, loads the config,
    ''' and binds the grids only if that load succeeds. If the load fails, Finish works on whatever
    ''' the mapping leaves behind.
    ''' </summary>
    Private Sub MainGuardianConfiguration_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The "defaultdrive" app setting picks the drive root. When it is missing or empty, C:\ is
        ' used.
        _configDrive = System.Configuration.ConfigurationManager.AppSettings.Item("defaultdrive")
        If _configDrive Is Nothing OrElse _configDrive = "" Then
            _configDrive = "C:\"
        End If

        ' Config and log folders are both fixed under <drive>norsato\guardian\. The logging
        ' set-up and the save path both rely on these.
        _configFileLocation = FileSystem.ParsePath(TextUtils.Concatenate(FileSystem.ParsePath(_configDrive), "norsato\guardian\", "config\"))
        ' Both folders take the same drive root with different sub-paths, so config and logfiles
        ' sit side by side under one guardian folder.
        _logFileFolder = FileSystem.ParsePath(TextUtils.Concatenate(FileSystem.ParsePath(_configDrive), "norsato\guardian\", "logfiles\"))

        ' Intialise logging in the default location 
        ApplicationLog.InitialiseLogging(ApplicationLog.LogOutputType.File, _logFileFolder & "GuardianConfiguration.log", True, -1, 18, True, True, True, 1048576, False)

        ' Logo and version label are set before the first log entry, so the version text can be
        ' written to the log.
        pictureAbout.Image = My.Resources.Lorberio_primary_logo_Color_570
        ' Version.ToString gives all four dot-separated parts of the executing assembly's version.
        AboutLabel.Text = "Guardian v" + System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        ' Each run of the tool starts its log section with the version text, which ties later
        ' entries to a build.
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Starting " & AboutLabel.Text, 0, Nothing)
        ConfigPicture.Image = My.Resources.Lorberio_primary_logo_Color

        ' The grids are bound only when the file loads with result 0. Otherwise every tab stays
        ' empty.
        If LoadGuardianConfig(_configClass, _configDrive) = 0 Then

            ' Logged only on the success path. A failed load leaves no such line, which helps tell
            ' the two cases apart in the log.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Config File Loaded", 0, Nothing)
            ' The connection list is read before mapping and given to the server grid object
            ' before that object is bound.
            _connInfo = New GuardianConfigurationFiles().ReadConfiguration(_configFileLocation)
            ' Mapping must run before SelectedObject is set so each grid opens showing the loaded
            ' values.
            MapOriginalToCustomConfig()
            _customServerConfig.ConnInfo = _connInfo
            ' From here each grid edits its object directly. Nothing reaches _configClass until
            ' Finish runs MapCustomToOriginalConfig, so closing the form discards every grid edit.
            ServerConfig.SelectedObject = _customServerConfig
            ClientConfig.SelectedObject = _customClientConfig
            GeneralConfig.SelectedObject = _customGeneralConfig
            TMSConfig.SelectedObject = _customTMSConfig
            AdminConfig.SelectedObject = _customAdminConfig
        End If

        ' The form is TopMost. It is also brought to the front here and again in Shown so it is
        ' not left behind other windows at start-up.
        Me.BringToFront()
        ' Written on both the loaded and the not-loaded path.
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Finished initilisation of config file and screen", 0, Nothing)

    End Sub

    ''' <summary>
    ''' Finish handler. It copies grid edits into _configClass, validates the gratuity values,
    ''' encrypts passwords, checks window size and position, then writes the files. Only in Fully
    ''' Integrated mode does it also refresh the scheduled task and run the TMS script and call. The
    ''' order matters because each check reads the mapped _configClass.
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        ' One helper instance serves the dependent-field update, the client file update, the
        ' Zontalk files, the task delete and create, and the fuel-type prefix lookup.
        Dim configFiles As New GuardianConfigurationFiles
        ' Local copy of the config folder. It gets a trailing backslash for DoTmsCall without
        ' changing the field used elsewhere.
        Dim configFileLocation As String = ""
        ' Set by any size or position dialog that refuses the value. It is checked once before
        ' writing, so several problems can each show a dialog before the save is blocked.
        Dim displayError As Boolean = False
        ' Window height and width used for the startup position check. They are filled after the
        ' size checks, so a clamped height or width is what gets tested.
        Dim screenBoundsHeight As Integer = 0
        Dim screenBoundsWidth As Integer = 0

        Try
            ' Both buttons are disabled while saving so a second click cannot start a second save
            ' or close the form mid-write. Each path that leaves the form open turns them back on.
            btnCancel.Enabled = False
            btnOk.Enabled = False
            ' Set back to Default only in the branch where both file writes succeed.
            Cursor.Current = Cursors.WaitCursor
            ' Grid edits have to be copied into _configClass before any check or write. Every
            ' check below reads _configClass, not the grids.
            MapCustomToOriginalConfig()

            ' Runs before anything is encrypted or written, so a bad value stops the save with
            ' nothing changed on disk.
            Dim validGratuityPromptTypePercentValues = IsValidGratuityPromptTypePercentValues()

            If Not validGratuityPromptTypePercentValues Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Invalid GratuityPromptTypePercentValues [" &
                                   _configClass.ServerConfig.GratuityPromptTypePercentValues & "] ")
                ' A box with only an OK button returns OK even when closed from the title bar, so
                ' the buttons are always re-enabled here.
                If MessageBox.Show("Please set colon separated decimal values", "Guardian", MessageBoxButtons.OK) = System.Windows.Forms.DialogResult.OK Then
                    btnCancel.Enabled = True
                    btnOk.Enabled = True
                End If
                ' Returns with the buttons enabled again so the user can correct the value and
                ' press Finish again.
                Return
            End If

            ' Encryption happens before the files are written, so the copy of the settings that
            ' gets written holds encrypted passwords.
            EncryptPasswords(_configClass)

            ' The width and height limits apply only to display mode 2, where the user enters
            ' their own size. Modes 0 and 1 skip straight to the position check.
            If _configClass.ClientConfig.DisplayMode = 2 Then
                'Check that the available display height is not larger than the screen bounds
                If _configClass.ClientConfig.AddInHeightType = "Enter height" AndAlso _configClass.ClientConfig.AddInHeight > Screen.PrimaryScreen.Bounds.Height Then
                    ' Both the entered and the available value are logged before the dialog, so
                    ' the log keeps the bad value even when OK then clamps it.
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Screen Height Invalid - Entered Height [" & _configClass.ClientConfig.AddInHeight & "] Available Height [" & Screen.PrimaryScreen.Bounds.Height & "]")
                    ' Choosing OK clamps the value to the primary screen height, so 1200 on a
                    ' 1080-high screen becomes 1080. Cancel only sets displayError, which skips
                    ' the write further down and keeps the form open.
                    If MessageBox.Show("The Screen Height Value [" & _configClass.ClientConfig.AddInHeight & "] is greater than the screen bounds." & vbCrLf & vbCrLf & "The Screen Height will be set to the maximum height available [" & Screen.PrimaryScreen.Bounds.Height & "]" & vbCrLf & vbCrLf & "Click Ok to Accept this value or Cancel to reset the value manually",
                                   "Guardian", MessageBoxButtons.OKCancel) = DialogResult.OK Then
                        _configClass.ClientConfig.AddInHeight = Screen.PrimaryScreen.Bounds.Height
                    Else
                        displayError = True
                    End If
                ElseIf _configClass.ClientConfig.AddInHeightType = "Enter height" AndAlso _configClass.ClientConfig.AddInHeight < _minimumScreenHeight Then
                    ' Entered heights below 565 are offered the minimum instead. For example, 400
                    ' becomes 565 when OK is chosen. This is reached only when the height is not
                    ' above the screen height, because of the ElseIf.
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Screen Height Invalid - Entered Height [" & _configClass.ClientConfig.AddInHeight & "] Min Height [" & _minimumScreenHeight & "]")
                    If MessageBox.Show("The Screen Height Value [" & _configClass.ClientConfig.AddInHeight & "] is less than the minimum screen height." & vbCrLf & vbCrLf & "The Screen Height will be set to the minimum permissable Screen Height [" & _minimumScreenHeight & "]" & vbCrLf & vbCrLf & "Click Ok to Accept this value or Cancel to reset the value manually",
                                   "Guardian", MessageBoxButtons.OKCancel) = DialogResult.OK Then
                        ' The clamped value is written to _configClass only. The grid object still
                        ' shows the old number until the form is reloaded.
                        _configClass.ClientConfig.AddInHeight = _minimumScreenHeight
                    Else
                        displayError = True
                    End If

                End If



                ' Width follows the same rules as height, checked separately, so two dialogs can
                ' appear. Cancelling either one blocks the save.
                If _configClass.ClientConfig.AddInWidthType = "Enter width" AndAlso _configClass.ClientConfig.AddInWidth > Screen.PrimaryScreen.Bounds.Width Then
                    ' Width check, mirroring the height check. The upper bound is the primary
                    ' screen width.
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Screen Width Invalid - Entered Width [" & _configClass.ClientConfig.AddInWidth & "] Available Width [" & Screen.PrimaryScreen.Bounds.Width & "]")
                    If MessageBox.Show("The Screen Width Value [" & _configClass.ClientConfig.AddInWidth & "] is greater than the screen bounds." & vbCrLf & vbCrLf & "The Screen Width will be set to the maximum height available [" & Screen.PrimaryScreen.Bounds.Width & "]" & vbCrLf & vbCrLf & "Click Ok to Accept this value or Cancel to reset the value manually",
                                   "Guardian", MessageBoxButtons.OKCancel) = DialogResult.OK Then
                        ' OK clamps to the screen width. An entered 2000 on a 1920-wide screen
                        ' becomes 1920.
                        _configClass.ClientConfig.AddInWidth = Screen.PrimaryScreen.Bounds.Width
                    Else
                        displayError = True
                    End If
                ElseIf _configClass.ClientConfig.AddInWidthType = "Enter width" AndAlso _configClass.ClientConfig.AddInWidth < _minimumScreenWidth Then
                    ' Entered widths under 630 are offered the minimum. An entered 500 becomes 630
                    ' on OK.
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Screen Width Invalid - Entered Width [" & _configClass.ClientConfig.AddInWidth & "] Min Width [" & _minimumScreenWidth & "]")
                    If MessageBox.Show("The Screen Width Value [" & _configClass.ClientConfig.AddInWidth & "] is less than the minimum screen Width." & vbCrLf & vbCrLf & "The Screen Width will be set to the minimum permissable Screen Width [" & _minimumScreenWidth & "]" & vbCrLf & vbCrLf & "Click Ok to Accept this value or Cancel to reset the value manually",
                                   "Guardian", MessageBoxButtons.OKCancel) = DialogResult.OK Then
                        ' Like the height, the clamped width goes to _configClass only. The
                        ' position check below uses this new value.
                        _configClass.ClientConfig.AddInWidth = _minimumScreenWidth
                    Else
                        displayError = True
                    End If

                End If

            End If

            ' This is the window size used for the position check. It defaults to the full primary
            ' screen, and an entered width or height replaces it only when the matching "Enter"
            ' type is chosen.
            screenBoundsWidth = Screen.PrimaryScreen.Bounds.Width
            screenBoundsHeight = Screen.PrimaryScreen.Bounds.Height
            ' Standard display mode (0) uses the fixed minimum size instead of the screen or any
            ' entered size. On a 1920-wide screen, Left may then be from 0 to 1290.
            If _configClass.ClientConfig.DisplayMode = 0 Then
                screenBoundsWidth = _minimumScreenWidth
                screenBoundsHeight = _minimumScreenWidth
            Else
                ' Compact mode (1) and mode 2 use the entered width only when its type is "Enter
                ' width". Otherwise the full screen width is used, and Left can only be 0.
                If _configClass.ClientConfig.AddInWidthType = "Enter width" Then
                    screenBoundsWidth = _configClass.ClientConfig.AddInWidth
                End If

                ' The same rule applies to the height, using the type "Enter height".
                If _configClass.ClientConfig.AddInHeightType = "Enter height" Then
                    screenBoundsHeight = _configClass.ClientConfig.AddInHeight
                End If
            End If

            ' Applies only when startup position 5 (entered left and top values) is chosen. Left
            ' must lie between 0 and screen width minus window width. On a 1920-wide screen with
            ' an 800-wide window that is 0 to 1120. When the window fills the screen, only 0 is
            ' allowed.
            If _configClass.ClientConfig.StartUpPosition = 5 Then
                'Enter left and top twip values
                If (_configClass.ClientConfig.LeftTwips > (Screen.PrimaryScreen.Bounds.Width - screenBoundsWidth)) OrElse _configClass.ClientConfig.LeftTwips < 0 Then
                    ' The upper bound logged and shown is primary screen width minus window width.
                    ' It can be negative if the window is wider than the screen, and then no Left
                    ' value passes.
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Startup Left Twips Value - Entered Left [" & _configClass.ClientConfig.LeftTwips & "] Available Bounds [0 - " & (Screen.PrimaryScreen.Bounds.Width - screenBoundsWidth) & "]")
                    ' The dialog offers only OK, so any out-of-range value always blocks the save.
                    If MessageBox.Show("The Startup Left Twips Value [" & _configClass.ClientConfig.LeftTwips & "] is outside the screen bounds." & vbCrLf & vbCrLf &
                                       "Available Bounds [0 to " & (Screen.PrimaryScreen.Bounds.Width - screenBoundsWidth) & "]" & vbCrLf & vbCrLf &
                                       "Please set this value to within the screen bounds", "Guardian", MessageBoxButtons.OK) = DialogResult.OK Then
                        displayError = True
                    End If
                End If
            End If
            ' Top is checked the same way against the height. On a 1080-high screen with a
            ' 700-high window the range is 0 to 380.
            If _configClass.ClientConfig.StartUpPosition = 5 Then
                'Enter left and top twip values
                If (_configClass.ClientConfig.TopTwips > (Screen.PrimaryScreen.Bounds.Height - screenBoundsHeight)) OrElse _configClass.ClientConfig.TopTwips < 0 Then
                    ' Top gets the same treatment against the height. A failure here also only
                    ' sets displayError, so Left and Top can each show a dialog in one Finish.
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Startup Top Twips Value - Entered Top [" & _configClass.ClientConfig.TopTwips & "] Available Bounds [0 - " & (Screen.PrimaryScreen.Bounds.Height - screenBoundsHeight) & "]")
                    If MessageBox.Show("The Startup Top Twips Value [" & _configClass.ClientConfig.TopTwips & "] is outside the screen bounds.  " & vbCrLf & vbCrLf &
                                       "Available Bounds [0 to " & (Screen.PrimaryScreen.Bounds.Height - screenBoundsHeight) & "]" & vbCrLf & vbCrLf &
                                       "Please set this value to within the screen bounds", "Guardian", MessageBoxButtons.OK) = DialogResult.OK Then
                        displayError = True
                    End If
                End If

            End If

            If Not validGratuityPromptTypePercentValues Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info,
                                   "Invalid GratuityPromptTypePercentValues [" & _configClass.ServerConfig.GratuityPromptTypePercentValues & "] ")
                If MessageBox.Show("Please set colon separated decimal values", "Guardian", MessageBoxButtons.OK) = System.Windows.Forms.DialogResult.OK Then
                    btnCancel.Enabled = True
                    btnOk.Enabled = True
                End If
                Return
            End If

            ' Files are written only if no dialog above blocked the save. UpdatePrClientFile runs
            ' only when WriteConfigFile returned 0.
            If Not displayError Then
                ' This runs before WriteConfigFile and receives _configClass, so whatever it sets
                ' on that object is in place when the main file is written.
                configFiles.UpdatePRClientConfigDependentFields(_configFileLocation, _configClass, _configDrive)
                ' The logged target is GuardianConfig.xml in the config folder. WriteConfigFile
                ' itself receives the drive root rather than this path.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Writing Configuration to " & TextUtils.Concatenate(FileSystem.ParsePath(_configFileLocation), "GuardianConfig.xml"), 0, Nothing)
                ' A non-zero result means failure. Its text is read from
                ' ConfigErrorInfo.ErrorMessage, which is set outside this form.
                If WriteConfigFile(_configDrive, _configClass) <> 0 Then
                    MsgBox("Configuration and installation failed." & vbCrLf & ConfigErrorInfo.ErrorMessage)
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Configuration and installation failed [" & ConfigErrorInfo.ErrorMessage & "]")
                ElseIf configFiles.UpdatePrClientFile(_configClass, _configFileLocation, _configDrive) <> 0 Then
                    ' On this failure the main config file has already been written, so disk now
                    ' holds the new settings without the client file update.
                    MsgBox("Configuration failed." & vbCrLf & ConfigErrorInfo.ErrorMessage)
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Configuration failed [" & ConfigErrorInfo.ErrorMessage & "]")
                Else
                    Cursor.Current = Cursors.Default
                    ' The Zontalk client files are updated only for these two devices. The device
                    ' string must match exactly.
                    If _configClass.ServerConfig.ChipAndPinDevice = "Engage" Or _configClass.ServerConfig.ChipAndPinDevice = "VeriFone VX820" Then
                        configFiles.UpdateZontalkClientConfiguration(_configFileLocation, _configClass, _configDrive)
                    End If

                    ' Only "Fully Integrated" mode touches the scheduled task and the TMS script.
                    ' Other modes finish straight after the files are written.
                    If _configClass.ServerConfig.ConfigurationMode <> "Fully Integrated" Then
                        ' Non-integrated modes end here without touching the scheduled task, the
                        ' TMS script or the TMS call.
                        MsgBox("Configuration and installation successful.")
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Configuration and installation successful")
                    Else

                        ' The existing task is removed first. Switching away from call type 1, or
                        ' turning DailyTMSCall off, therefore leaves no daily task behind.
                        configFiles.DeleteTask()
                        ' The task is recreated only when both call type 1 and DailyTMSCall are
                        ' set.
                        If _configClass.ServerConfig.TMSCallType = TMSCallTypes.Scheduled AndAlso _configClass.ServerConfig.DailyTMSCall = True Then
                            ' The task is built from the saved settings and the config folder,
                            ' after the old one was removed above.
                            configFiles.CreateScheduledTMSTask(_configClass, _configFileLocation)
                        End If

                        ' Starts False and is set below from the exact card swipe text. Any other
                        ' text, including empty, counts as needing the swipe form.
                        Dim runSwipeCardForm As Boolean = False
                        ' The swipe form is needed unless the card is swiped on the till. The
                        ' negated value is what the script receives.
                        If _configClass.ServerConfig.CardSwipeLocation = "Card is swiped on till" Then
                            runSwipeCardForm = False
                        Else
                            runSwipeCardForm = True
                        End If

                        ' The script is updated on every Fully Integrated save, whether or not a
                        ' daily task was created.
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Updating TMS Script")

                        ' The same instance writes the script and later makes the call.
                        Dim tms As New TmsCall
                        ' The fuel type goes through GetZontalkAppPrefix, and the port gets its
                        ' "COM" prefix back before the script is written.
                        tms.UpdateTmsScript(_configClass.ServerConfig.PayrouterMerchantID, _configClass.ServerConfig.PayrouterClientID,
                                            _configFileLocation, _configClass.ServerConfig.MerchantsCurrency, _configClass.ServerConfig.MerchantsAcquirer,
                                            configFiles.GetZontalkAppPrefix(_configFileLocation, _configClass.ServerConfig.MerchantsFuelType), Not runSwipeCardForm, "COM" & _configClass.ServerConfig.ChipandPinComPort, _configClass.ServerConfig.ChipAndPinDevice, _configClass.ServerConfig.P2PEped, _configClass.ServerConfig.OnlinePin)
                        ' Modal dialog that asks which TMS call to make. Its TMSType is read after
                        ' it closes.
                        Dim tmsTypeForm As New TMSForm
                        tmsTypeForm.ShowDialog()
                        ' Copied into the local variable so the trailing backslash is added here
                        ' without changing _configFileLocation.
                        configFileLocation = _configFileLocation
                        ' DoTmsCall receives the config folder with a trailing backslash added
                        ' when missing.
                        If Library.Common.VB6Wrapper.Right(configFileLocation, 1) <> "\" Then
                            ' A folder such as "C:\x\config" becomes "C:\x\config\". A folder that
                            ' already ends in a backslash is left as is.
                            configFileLocation = configFileLocation & "\"
                        End If

                        ' A TMSType of -1 or below from the dialog means no call is made.
                        If tmsTypeForm.TMSType > -1 Then
                            ' The call runs with the chosen type after the script was rewritten
                            ' above, and before the window closes.
                            tms.DoTmsCall(configFileLocation, tmsTypeForm.TMSType)
                        End If
                        ' Logged once the Fully Integrated steps finish, whether or not a TMS call
                        ' was made.
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Configuration and installation successful")

                    End If

                End If
                ' The window closes after either failure message as well as after success. The
                ' user sees the error only in the message box and the log.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Closing Window and Exiting")
                btnCancel.Enabled = True
                btnOk.Enabled = True
                Me.Close()

            Else
                ' Reached when any size or position dialog set displayError. Nothing was written,
                ' but _configClass keeps the mapped, encrypted and clamped values until the next
                ' Finish re-maps from the grids.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Save has been Cancelled")
                btnCancel.Enabled = True
                btnOk.Enabled = True
            End If
        Catch ex As Exception
            ' Any exception from mapping, checks, writes or the TMS steps lands here. The form
            ' stays open with both buttons usable, so Finish can be pressed again.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.Message)
            MsgBox("Configuration failed." & vbCrLf & ex.Message)
            btnCancel.Enabled = True
            btnOk.Enabled = True
        End Try

    End Sub

    ''' <summary>
    ''' Only gratuity options 3 and 5 need percent values. They must be exactly three
    ''' colon-separated entries, and each one must parse as a Decimal. "10:15:20" passes, while
    ''' "10:15", "10::20" and an empty string fail. Every other option is always valid.
    ''' </summary>
    Private Function IsValidGratuityPromptTypePercentValues() As Boolean
        ' Starts False, so an option 3 or 5 value that fails either check returns False without a
        ' further branch.
        Dim validGratuityPromptTypePercentValues = False

        ' Option 5 is matched with an en dash in its text. A hyphen would not match, and the
        ' values would then count as valid without checks.
        If _configClass.ServerConfig.GratuityPromptTypeOption = "3 - Preauth gratuity with percent" Or
           _configClass.ServerConfig.GratuityPromptTypeOption = "5 – Preauth gratuity with percent and additional text" Then
            ' Split keeps empty entries. "10::20" gives three entries, one of them empty, and that
            ' empty entry then fails TryParse.
            Dim percentageValues = _configClass.ServerConfig.GratuityPromptTypePercentValues.Split(":"c)

            ' Exactly three entries are needed. "10:15:20:25" gives four and fails, as does a
            ' single value with no colon.
            If percentageValues.Count = 3 Then
                ' One variable is shared by every TryParse call. Only the success flags are kept.
                Dim parsedValue As Decimal = 0
                ' Passes only when no entry fails TryParse. The parsed numbers are thrown away,
                ' and parsing follows the current culture's number format.
                If percentageValues.Select(Function(x) Decimal.TryParse(x, parsedValue)).
                                Where(Function(y) Not y).Count = 0 Then
                    ' Reached only when all three entries parsed, for example "5:10.5:15" in a
                    ' culture that uses a dot for decimals.
                    validGratuityPromptTypePercentValues = True
                End If
            End If
        Else

            ' Any other option text, including empty, needs no percent values, and its stored
            ' values are not checked.
            validGratuityPromptTypePercentValues = True
        End If

        ' Read once by btnOk_Click before any password is encrypted.
        Return validGratuityPromptTypePercentValues
    End Function

    ''' <summary>
    ''' Copies the loaded settings into the grid objects. A Select Case with no match leaves the
    ''' grid property at its current value. An exception ends the mapping early, and the fields
    ''' after it keep their defaults.
    ''' </summary>
    Private Sub MapOriginalToCustomConfig()
        ' Paired with the closing log line, so a missing "Finished" line is not proof of an
        ' exception, because the catch logs the error and the final line still runs.
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Mapping Config File to Display Property Grid")
        Try

            ' Guardian Configuration
            Select Case _configClass.CommonConfig.IntegrationType
                Case IntegrationType.IFSF
                    ' Enum-to-text mapping. MapCustomToOriginalConfig reverses it with the same
                    ' four strings, so any text change has to be made in both places or the value
                    ' stops round-tripping.
                    _customGeneralConfig.IntegrationType = "IFSF"
                Case IntegrationType.IFSFOPI
                    _customGeneralConfig.IntegrationType = "IFSF - OPI"
                Case IntegrationType.DIRECT
                    _customGeneralConfig.IntegrationType = "Direct"
                Case IntegrationType.OracleOPI
                    _customGeneralConfig.IntegrationType = "Oracle OPI"
            End Select
            ' Till details are copied one to one and come back the same way on save.
            _customGeneralConfig.Address1 = _configClass.CommonConfig.TillInformation.Address1
            _customGeneralConfig.Address2 = _configClass.CommonConfig.TillInformation.Address2
            _customGeneralConfig.Address3 = _configClass.CommonConfig.TillInformation.Address3
            _customGeneralConfig.Address4 = _configClass.CommonConfig.TillInformation.Address4
            _customGeneralConfig.MerchantName = _configClass.CommonConfig.TillInformation.MerchantName
            _customGeneralConfig.PhoneNumber = _configClass.CommonConfig.TillInformation.PhoneNumber
            ' An older file may have no admin section. An empty one is created so the reads below
            ' and the later save have an object.
            If _configClass.AdminConfig Is Nothing Then _configClass.AdminConfig = New AdminConfig
            ' Admin values are read only after the section is known to exist.
            _customAdminConfig.PedLanguage = _configClass.AdminConfig.PedLanguage
            _customAdminConfig.LogLevel = _configClass.AdminConfig.LogLevel
            _customAdminConfig.DefaultDrive = _configClass.AdminConfig.DefaultDrive
            _customAdminConfig.UseRetailCloud = _configClass.AdminConfig.UseRetailCloud


            ' Most server fields below are plain one-to-one copies. Each one has a matching line
            ' in MapCustomToOriginalConfig that writes it back.
            _customServerConfig.AutoAcceptOnPinVerification = _configClass.ServerConfig.AutoAcceptOnPinVerification
            _customServerConfig.AutoAcceptTappedNoVerification = _configClass.ServerConfig.AutoAcceptTappedNoVerification
            _customServerConfig.AutorunReports = _configClass.ServerConfig.AutoRunReport

            ' Map the Available Currency to the Custom Server Config
            _customServerConfig.AvailableCurrency = _configClass.ServerConfig.MerchantsCurrency
            ' The fuel type is shown as stored. On a Fully Integrated save it is passed through
            ' GetZontalkAppPrefix before going into the TMS script.
            _customServerConfig.AvailableFuelType = _configClass.ServerConfig.MerchantsFuelType
            ' Card swipe text is compared exactly with "Card is swiped on till" in both TMS paths,
            ' so the grid must offer that exact string.
            _customServerConfig.CardSwipeLocation = _configClass.ServerConfig.CardSwipeLocation
            _customServerConfig.LogXmlTransactionFile = _configClass.ServerConfig.LogXmlTransactionFile

            _customServerConfig.LogXmlTransaction = _configClass.ServerConfig.LogXmlTransaction


            ' The three gratuity fields are shown as stored. On save the percent values are
            ' cleared when no option is set, and the additional text is kept only for option 5.
            _customServerConfig.GratuityPromptTypeOption = _configClass.ServerConfig.GratuityPromptTypeOption
            _customServerConfig.GratuityPromptTypePercentageValues = _configClass.ServerConfig.GratuityPromptTypePercentValues
            _customServerConfig.GratuityPromptAdditionalText = _configClass.ServerConfig.GratuityPromptAdditionalText

            Select Case _configClass.ServerConfig.CashbackEnabled
                ' Each cashback member gets a fixed text that the save mapping looks for. A stored
                ' value outside these four leaves the grid's default text.
                Case CASHBACKENTRY.NOT_ENABLED
                    _customServerConfig.CashbackType = "Cashback not enabled"
                Case CASHBACKENTRY.FREEENTRY_INCLUDE_CENT
                    _customServerConfig.CashbackType = "Enter amount (including cent/pence) and display decimal separator"
                Case CASHBACKENTRY.FREEENTRY_EXCLUDE_CENT
                    _customServerConfig.CashbackType = "Enter amount (including cent/pence) and do not display decimal separator"
                Case CASHBACKENTRY.FIXED_NO_CENT
                    _customServerConfig.CashbackType = "Enter amount in whole euros/pounds with no cent/pence entry"
            End Select

            ' Set before the TCP/IP test, because the test reads ConfigMode back from the grid
            ' object rather than from _configClass.
            _customServerConfig.ConfigMode = _configClass.ServerConfig.ConfigurationMode
            ' The TCP/IP address and port apply only to the three semi-integrated TCP/IP modes.
            ' For other modes the grid keeps its defaults, and saving leaves the stored values
            ' unchanged.
            If _customServerConfig.ConfigMode = "Semi Integrated (TCPIP)" OrElse _customServerConfig.ConfigMode = "Semi Integrated (TCPIP) (Print on Till)" OrElse _customServerConfig.ConfigMode = "Semi Integrated (TCPIP) (Rendered Receipts)" Then
                ' The same three mode texts gate the copy back on save, so both places must list
                ' the same strings.
                _customServerConfig.SemiIntegratedTCPIPAddress = _configClass.ServerConfig.SemiIntegratedTCPIPAddress
                _customServerConfig.SemiIntegratedTCPIPPort = _configClass.ServerConfig.SemiIntegratedTCPIPPort
            End If
            ' Plain copies of batch, customer-not-present and daily TMS flags. DailyTMSCall is one
            ' of the two conditions for recreating the scheduled task on save.
            _customServerConfig.CloseBatch = _configClass.ServerConfig.CloseBatch
            _customServerConfig.ConfigMode = _configClass.ServerConfig.ConfigurationMode
            _customServerConfig.CustomerNotPresentEnabled = _configClass.ServerConfig.CustomerNotPresentEnabled
            _customServerConfig.DailyTMSCall = _configClass.ServerConfig.DailyTMSCall
            ' The grid has a single true/false DCC setting. Only DCCTYPE.DCC shows as true, and
            ' saving writes back either DCC or DCC_NOT_ENABLED.
            If _configClass.ServerConfig.DCCEnabled = DCCTYPE.DCC Then
                _customServerConfig.DCCEnabled = True
            Else
                _customServerConfig.DCCEnabled = False
            End If

            ' The device text is shown as stored. Finish compares it exactly with two device
            ' strings to decide on the Zontalk client update.
            _customServerConfig.DeviceTypes = _configClass.ServerConfig.ChipAndPinDevice
            ' The stored port is a bare number and the grid shows it with "COM" in front, so "3"
            ' is shown as "COM3".
            _customServerConfig.ComPort = "COM" & _configClass.ServerConfig.ChipandPinComPort
            _customServerConfig.E2EEEnabled = _configClass.ServerConfig.E2EEEnabled
            _customServerConfig.P2pePed = _configClass.ServerConfig.P2PEped
            _customServerConfig.OnlinePin = _configClass.ServerConfig.OnlinePin
            ' Epos type, install type and the next two fields copy straight across. InstallType
            ' must read exactly "LIVE" for the Live ID field to be used.
            _customServerConfig.EposType = _configClass.ServerConfig.EposType
            _customServerConfig.InstallType = _configClass.ServerConfig.InstallationType
            _customServerConfig.PartialFuelAuthorisaton = _configClass.ServerConfig.PartialFuelAuthorisation
            _customServerConfig.PrintReports = _configClass.ServerConfig.PrintReports
            ' A single stored ID is shown in the Live or the Test field depending on install type.
            ' Saving takes it from whichever field matches the install type at that moment.
            If _customServerConfig.InstallType = "LIVE" Then
                _customServerConfig.NorsaToLiveID = _configClass.ServerConfig.NorsaToID
            Else
                _customServerConfig.NorsaToTestID = _configClass.ServerConfig.NorsaToID
            End If
            ' Acquirer, obscure-card and offline flags copy straight across. The acquirer is also
            ' passed into the TMS script.
            _customServerConfig.MerchantsAcquirer = _configClass.ServerConfig.MerchantsAcquirer
            _customServerConfig.ObscureCardNumber = _configClass.ServerConfig.ObscureCardNumber
            _customServerConfig.OfflineModeEnabled = _configClass.ServerConfig.OfflineModeEnabled
            ' A blank or whitespace-only client ID is shown as "", so "   " becomes "". Other
            ' values are shown as stored, untrimmed.
            _customServerConfig.PayrouterClienID = IIf(_configClass.ServerConfig.PayrouterClientID.Trim = "", "", _configClass.ServerConfig.PayrouterClientID).ToString()
            ' The merchant IDs and the second client ID are not trimmed on the way in or out,
            ' unlike the first client ID.
            _customServerConfig.PayrouterMerchantID = _configClass.ServerConfig.PayrouterMerchantID
            _customServerConfig.PayrouterMerchantID2 = _configClass.ServerConfig.PayrouterMerchantID2
            _customServerConfig.PayrouterClientID2 = _configClass.ServerConfig.PayrouterClientID2
            ' Plain copy of the customer-not-present auto-accept flag.
            _customServerConfig.AutoAcceptCustomerNotPresent = _configClass.ServerConfig.AutoAcceptCustomerNotPresent

            ' PrintReceipts is a bit set. Customer copies use 16 for authorised, 32 for declined
            ' and 64 for cancelled. Merchant copies use 2 for authorised, 4 for declined and 8 for
            ' cancelled. For example, 18 means merchant authorised plus customer authorised.
            _customServerConfig.PrintCustCopyAuthorisedReceipts = ((_configClass.ServerConfig.PrintReceipts And 16) <> 0)
            _customServerConfig.PrintCustCopyCancelledReceipts = ((_configClass.ServerConfig.PrintReceipts And 64) <> 0)
            _customServerConfig.PrintCustCopyDeclinedReceipts = ((_configClass.ServerConfig.PrintReceipts And 32) <> 0)
            ' The two header flags are plain booleans and are not part of the PrintReceipts bit
            ' set.
            _customServerConfig.PrintCustomerHeader = _configClass.ServerConfig.PrintCustomerHeader

            ' Plain copy. The grid name and the stored name differ, so this property pair only
            ' matches by these two lines.
            _customServerConfig.PrintCustomerReceiptFirst = _configClass.ServerConfig.CustomerReceiptFirstIfPinVerified
            _customServerConfig.PrintMerchantHeader = _configClass.ServerConfig.PrintMerchantHeader


            ' Merchant bits are tested the same way. A value of 14 ticks all three merchant boxes
            ' and none of the customer ones.
            _customServerConfig.PrintMerchCopyAuthorisedReceipts = ((_configClass.ServerConfig.PrintReceipts And 2) <> 0)
            _customServerConfig.PrintMerchCopyCancelledReceipts = ((_configClass.ServerConfig.PrintReceipts And 8) <> 0)
            _customServerConfig.PrintMerchCopyDeclinedReceipts = ((_configClass.ServerConfig.PrintReceipts And 4) <> 0)


            ' These receipt and tender options are plain copies. Each one has a matching line in
            ' the save mapping.
            _customServerConfig.PrintRefundSignature = _configClass.ServerConfig.RefundSigNoMerchantReceipt
            _customServerConfig.PromptPrintTappedReceipt = _configClass.ServerConfig.PromptTappedCustomerReceipt
            _customServerConfig.ReceiptConfirmMode = _configClass.ServerConfig.ReceiptConfirmMode
            _customServerConfig.ReceiptInfoMode = _configClass.ServerConfig.ReceiptInfoMode
            _customServerConfig.ReprintReceipt = _configClass.ServerConfig.RePrintReceipt
            _customServerConfig.SplitCardTendering = _configClass.ServerConfig.SplitCardTendering
            _customServerConfig.TenderValuesAsDecimal = _configClass.ServerConfig.TenderValueasDecimal
            _customServerConfig.Track2EndId = _configClass.ServerConfig.Track2EndID
            _customServerConfig.Track2StartId = _configClass.ServerConfig.Track2StartID
            ' Server listener port, log paths, XSD and device request address copy straight across
            ' with no format checks here.
            _customServerConfig.ListenerPort = _configClass.ServerConfig.ListenerPort
            _customServerConfig.LogfileLocation = _configClass.ServerConfig.LogFileLocation
            _customServerConfig.LogfileName = _configClass.ServerConfig.LogFileName
            _customServerConfig.XSDLocation = _configClass.ServerConfig.XsdLocation
            _customServerConfig.ClientIPAddress = _configClass.ServerConfig.DeviceRequestIPAddress
            _customServerConfig.ClientPortNumber = _configClass.ServerConfig.DeviceRequestPort
            ' Config file name and location are the values held in the config, not the folder this
            ' form reads from.
            _customServerConfig.ConfigFileName = _configClass.ServerConfig.ConfigFileName
            _customServerConfig.ConfigFileLocation = _configClass.ServerConfig.ConfigFileLocation
            _customServerConfig.ReceiptFileLocation = _configClass.ServerConfig.ReceiptFileLocation
            _customServerConfig.ReportLocation = _configClass.ServerConfig.ReportLocation
            _customServerConfig.ObscureCardNumberInE2eeOfflineMode = _configClass.ServerConfig.ObscureCardNumberInE2eeOfflineMode
            _customServerConfig.ObscureCardNumberInOfflineMode = _configClass.ServerConfig.ObscureCardNumberInOfflineMode
            ' Each referral member gets a fixed text that the save mapping looks for. Unknown
            ' values leave the grid's default.
            Select Case _configClass.ServerConfig.ReferralHandling
                Case ReferralHandling.ON_GUARDIAN_FRONTEND
                    _customServerConfig.ReferralHandling = "Referral handling on Guardian Front End"
                Case ReferralHandling.ON_PED
                    _customServerConfig.ReferralHandling = "Referral handling on PED"
                Case ReferralHandling.ON_AUTODECLINE_AUTOREFERRED
                    _customServerConfig.ReferralHandling = "Auto Decline Auto referred Transactions"
            End Select
            ' The password is copied exactly as held in _configClass after loading.
            _customServerConfig.ReferralPassword = _configClass.ServerConfig.ReferralPassword
            ' Key entry, prefix and receipt availability copy straight across.
            _customServerConfig.AutoKeyEntry = _configClass.ServerConfig.AutoKeyEntryOnPed
            _customServerConfig.Prefix = _configClass.ServerConfig.Prefix
            _customServerConfig.MakeReceiptsAvailabletoClient = _configClass.ServerConfig.MakeReceiptsAvailabletoClient
            ' Ecomm, integration and MSP settings are plain copies, including the two passwords,
            ' which pass through unchanged here.
            _customServerConfig.EcommGatewayUrl = _configClass.ServerConfig.EcommGatewayUrl
            _customServerConfig.EcommVendorId = _configClass.ServerConfig.EcommVendorId
            _customServerConfig.EcommMID = _configClass.ServerConfig.EcommMID
            _customServerConfig.IntegrationKey = _configClass.ServerConfig.IntegrationKey
            _customServerConfig.IntegrationPassword = _configClass.ServerConfig.IntegrationPassword
            _customServerConfig.MspUrl = _configClass.ServerConfig.MSPUrl
            _customServerConfig.MspUserId = _configClass.ServerConfig.MSPUserId
            _customServerConfig.MspPassword = _configClass.ServerConfig.MSPPassword
            _customServerConfig.EcommDirectGatewayUrl = _configClass.ServerConfig.EcommDirectGatewayUrl
            _customServerConfig.DisableKeyEntryOnUI = _configClass.ServerConfig.DisableKeyEntryOnUI

            ' Chip and PIN connection settings and the Guardian listener port copy straight
            ' across.
            _customServerConfig.ChipAndPinCommunicationType = _configClass.ServerConfig.ChipAndPinCommunicationType
            _customServerConfig.ChipAndPinIPAddress = _configClass.ServerConfig.ChipAndPinIPAddress
            _customServerConfig.ChipAndPinPort = _configClass.ServerConfig.ChipAndPinPort
            _customServerConfig.GuardianListenerPort = _configClass.ServerConfig.GuardianListenerPort

            ' Provider 0, or none, is shown with its label so the grid and the save path above agree. Saving
            ' cuts the label back to "0".
            _customServerConfig.TaxfreeProvider = IIf(Val(_configClass.ServerConfig.TaxfreeProvider) = 0, "0 - No Taxfree", _configClass.ServerConfig.TaxfreeProvider)
            ' Taxfree IDs, file location and print flags copy straight across. Only the provider
            ' is transformed.
            _customServerConfig.TaxfreeMerchantID = _configClass.ServerConfig.TaxfreeMerchantID
            _customServerConfig.TaxfreeClientID = _configClass.ServerConfig.TaxfreeClientID
            _customServerConfig.TaxFreeProductFileLocation = _configClass.ServerConfig.TaxFreeProductFileLocation

            _customServerConfig.PrintTaxfreeForm = _configClass.ServerConfig.PrintTaxfreeForm
            _customServerConfig.PrintMerchantTaxfreeReceipt = _configClass.ServerConfig.PrintMerchantTaxfreeReceipt
            _customServerConfig.PrintCustomerTaxFreeReceipt = _configClass.ServerConfig.PrintCustomerTaxFreeReceipt
            ' The language code is shown as stored. On save it also drives PrLocaleId through
            ' GetPRLocaleId.
            _customServerConfig.MerchantLanguageCode = _configClass.ServerConfig.MerchantLanguageCode

            ' Plain copy of the donations flag.
            _customServerConfig.DonationsEnabled = _configClass.ServerConfig.DonationsEnabled

            ' Plain copy of the retail cloud password.
            _customServerConfig.RetailCloudPassword = _configClass.ServerConfig.RetailCloudPassword

            Select Case _configClass.ServerConfig.EcommIntegrationMode
                Case ECOMMINTEGRATIONMODE.DIRECT
                    ' Only two ecomm modes have text. Any other stored value leaves the grid's
                    ' default.
                    _customServerConfig.EcommIntegrationMode = "Direct"
                Case ECOMMINTEGRATIONMODE.PI
                    _customServerConfig.EcommIntegrationMode = "Pi"
            End Select

            ' Client Configuration
            Select Case _configClass.ClientConfig.DisplayMode
                Case 0
                    ' Display modes 0, 1 and 2 matter in btnOk_Click: 2 enables the size checks,
                    ' and 0 uses the fixed minimum size for the position check.
                    _customClientConfig.DisplaySize = "Standard"
                Case 1
                    _customClientConfig.DisplaySize = "Compact"
                Case 2
                    _customClientConfig.DisplaySize = "Specify width and height twip values"
            End Select
            ' Starts empty, so a stored position outside 0 to 5 is shown as an empty choice and
            ' saves back as 0.
            Dim startupPosition As String = ""
            Select Case _configClass.ClientConfig.StartUpPosition
                Case 3
                    startupPosition = "Bottom left of screen"
                Case 4
                    startupPosition = "Bottom right of screen"
                Case 0
                    startupPosition = "Centered on screen"
                Case 5
                    ' Position 5 is the only one that makes btnOk_Click check Left and Top against
                    ' the screen.
                    startupPosition = "Enter left and top twip values"
                Case 1
                    startupPosition = "Top left of screen"
                Case 2
                    startupPosition = "Top right of screen"
            End Select
            ' Text for the startup position. The twip values and size fields below copy straight
            ' across.
            _customClientConfig.StartupPosition = startupPosition
            _customClientConfig.LeftTwips = _configClass.ClientConfig.LeftTwips
            _customClientConfig.TopTwips = _configClass.ClientConfig.TopTwips
            _customClientConfig.AlwaysOnTop = _configClass.ClientConfig.AlwaysOnTop
            ' Height and width are shown as stored. Clamping happens only in btnOk_Click, and only
            ' for display mode 2.
            _customClientConfig.HeightType = _configClass.ClientConfig.AddInHeightType
            _customClientConfig.Height = _configClass.ClientConfig.AddInHeight
            _customClientConfig.Width = _configClass.ClientConfig.AddInWidth
            _customClientConfig.WidthType = _configClass.ClientConfig.AddInWidthType

            ' Starts empty, so a stored background type outside 0 to 2 shows as an empty choice
            ' and saves as 0.
            Dim backgroundtype As String = ""
            Select Case _configClass.ClientConfig.BackgroundType
                Case 0
                    backgroundtype = "Linear GradientBrush background"
                Case 1
                    backgroundtype = "Solid Brush background"
                Case 2
                    backgroundtype = "Image as background"
            End Select

            ' Text for the background choice. Save maps the same three strings back to 0, 1 and 2.
            _customClientConfig.BackgroundType = backgroundtype
            ' Colours are stored as ARGB integers, and ToArgb on save gives back the same integer.
            _customClientConfig.StartColour = Drawing.Color.FromArgb(_configClass.ClientConfig.StartColor)
            _customClientConfig.EndColour = Drawing.Color.FromArgb(_configClass.ClientConfig.EndColor)
            ' Opaque white, for example, is stored as -1, because its ARGB value fills all 32 bits
            ' of the signed integer.
            _customClientConfig.SolidColour = Drawing.Color.FromArgb(_configClass.ClientConfig.SolidBackgroundColor)
            ' Image path, line feed, paper cut, logo and bold settings copy straight across.
            _customClientConfig.BackgroundImage = _configClass.ClientConfig.ImageLocation
            _customClientConfig.AlwaysOnTop = _configClass.ClientConfig.AlwaysOnTop
            _customClientConfig.AppendLineFeed = _configClass.ClientConfig.AppendLineFeed
            _customClientConfig.CutPaperAfterCustomerReceipt = _configClass.ClientConfig.CutPaperAfterCustomerCopy
            _customClientConfig.CutPaperAfterMerchantReceipt = _configClass.ClientConfig.CutPaperAfterMerchantCopy
            _customClientConfig.DisplayLogo = _configClass.ClientConfig.DisplayNorsatoLogo
            _customClientConfig.LineFeedsBeforePapercut = _configClass.ClientConfig.LineFeedsBeforePaperCut
            _customClientConfig.PrintBoldControl = _configClass.ClientConfig.PrintBoldControl
            ' Client listener port, log paths, server address and port, and XSD copy straight
            ' across.
            _customClientConfig.ListenerPort = _configClass.ClientConfig.ListenerPort
            _customClientConfig.LogfileLocation = _configClass.ClientConfig.LogFileLocation
            _customClientConfig.LogfileName = _configClass.ClientConfig.LogFileName
            _customClientConfig.ServerIPAddress = _configClass.ClientConfig.ServerIPAddress
            _customClientConfig.ServerPortNumber = _configClass.ClientConfig.ServerPort
            _customClientConfig.XSDLocation = _configClass.ClientConfig.XsdLocation
            ' Starts empty, so an unknown printer type shows as an empty choice and saves as the
            ' Windows printer.
            Dim printerType As String = ""
            Select Case _configClass.ClientConfig.PrinterType
                Case PrinterTypes.Direct
                    printerType = "Print Direct Serial"
                Case PrinterTypes.OPOS
                    printerType = "OPOS Printer"
                Case PrinterTypes.Windows
                    printerType = "Windows Printer"
            End Select
            _customClientConfig.PrinterType = printerType
            ' The four Windows printer fields are grouped into one object so the grid can show
            ' them as a single expandable entry. Save reads them back through its properties.
            Dim windowsPrinter As New WindowsPrinter(_configClass.ClientConfig.WindowsPrinterName,
                                                     _configClass.ClientConfig.WindowsPrinterFontName,
                                                     _configClass.ClientConfig.WindowsFontBold,
                                                     _configClass.ClientConfig.WindowsFontSize)
            _customClientConfig.WindowsPrinter = windowsPrinter

            ' Plain copy of the OPOS printer device name.
            _customClientConfig.OPOSPrinterName = _configClass.ClientConfig.OPOSPrinterDeviceName
            ' Starts empty, so an unknown flow control is shown as empty.
            Dim flowcontrol As String = ""
            Select Case _configClass.ClientConfig.PrinterFlowControl
                Case CONNECTIONINFO_FLOWCONTROL.XONXOFF
                    flowcontrol = "Xon/Xoff"
                Case CONNECTIONINFO_FLOWCONTROL.HARDWARE
                    flowcontrol = "Hardware"
                Case CONNECTIONINFO_FLOWCONTROL.NONE_
                    flowcontrol = "None"
            End Select
            ' The serial printer settings are grouped into one object, with flow control as text.
            ' Save maps the text back to the enum.
            Dim directPrinter As New PrinterDirectSerial(_configClass.ClientConfig.PrinterPort,
                                                         _configClass.ClientConfig.PrinterBaudRate,
                                                         _configClass.ClientConfig.PrinterParity,
                                                         _configClass.ClientConfig.PrinterDatabits,
                                                         _configClass.ClientConfig.PrinterStopBit,
                                                         flowcontrol,
                                                         _configClass.ClientConfig.PrinterCutPaperSequence)
            _customClientConfig.DirectPrinter = directPrinter
            ' Taxfree logo name and location copy straight across.
            _customClientConfig.TaxfreeLogoFileName = _configClass.ClientConfig.TaxfreeLogoFileName
            _customClientConfig.TaxfreeLogoFileLocation = _configClass.ClientConfig.TaxfreeLogoFileLocation

            ' TMS Settings

            _customTMSConfig.TaskName = _configClass.ServerConfig.TMSTaskName
            ' Task name and description are shown as stored and copied back on save.
            _customTMSConfig.TaskDescription = _configClass.ServerConfig.TMSTaskDescription
            Select Case _configClass.ServerConfig.TMSCallType
                Case TMSCallTypes.None
                    ' Call type 0 shows as an empty choice. On save, any text not listed there
                    ' maps back to 0.
                    _customTMSConfig.TaskEnabled = ""
                Case TMSCallTypes.Scheduled
                    ' Of these call types, only Scheduled, together with DailyTMSCall, makes
                    ' Finish create a Windows task.
                    _customTMSConfig.TaskEnabled = "Scheduled TMS call as Windows Task"
                Case TMSCallTypes.AfterFist
                    _customTMSConfig.TaskEnabled = "Perform TMS call after first transaction of the day"
                Case TMSCallTypes.IFSFService
                    _customTMSConfig.TaskEnabled = "Allow IFSF service to perfom TMS call"
            End Select

            ' Only three windows have text. Any other stored value leaves the grid's default and,
            ' on save, the stored window unchanged.
            Select Case _configClass.ServerConfig.TMSTaskWindow
                Case TMSCallTimes.elevenToOne
                    _customTMSConfig.TMSRunTime = "11PM - 1AM"
                Case TMSCallTimes.oneToThree
                    _customTMSConfig.TMSRunTime = "1AM - 3AM"
                Case TMSCallTimes.threeToFive
                    _customTMSConfig.TMSRunTime = "3AM - 5AM"
            End Select

        Catch ex As Exception
            ' Only the message is logged. Load still binds the grids afterwards, so fields past
            ' the failing line show their defaults.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.Message)
        End Try
        ' Logged whether or not the mapping completed.
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Finished mapping Config File to Display Property Grid")

    End Sub

    ''' <summary>
    ''' Copies the grid values back into _configClass. If an exception is thrown part way, it is
    ''' logged and Finish still goes on with whatever was copied so far.
    ''' </summary>
    Private Sub MapCustomToOriginalConfig()

        ' Runs first in Finish. Every later check and file write reads the values this method puts
        ' into _configClass.
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Mapping Display Property Grid back to Config file")

        Try
            ' Working values for the mapped choices. Each is set before its Select Case so that
            ' text with no match stores a known default.
            Dim backgroundtype As Integer
            Dim printerType As Integer
            Dim startupPosition As Integer
            Dim flowControl As CONNECTIONINFO_FLOWCONTROL
            ' A missing common section is created so the integration type and till details have
            ' somewhere to go.
            If _configClass.CommonConfig Is Nothing Then _configClass.CommonConfig = New CommonConfig
            ' Text with no match leaves the stored integration type unchanged.
            Select Case _customGeneralConfig.IntegrationType
                Case "IFSF"
                    _configClass.CommonConfig.IntegrationType = IntegrationType.IFSF
                Case "IFSF - OPI"
                    _configClass.CommonConfig.IntegrationType = IntegrationType.IFSFOPI
                Case "Direct"
                    _configClass.CommonConfig.IntegrationType = IntegrationType.DIRECT
                Case "Oracle OPI"
                    _configClass.CommonConfig.IntegrationType = IntegrationType.OracleOPI
            End Select
            ' Till details are written straight back to the common section.
            _configClass.CommonConfig.TillInformation.Address1 = _customGeneralConfig.Address1
            _configClass.CommonConfig.TillInformation.Address2 = _customGeneralConfig.Address2
            _configClass.CommonConfig.TillInformation.Address3 = _customGeneralConfig.Address3
            _configClass.CommonConfig.TillInformation.Address4 = _customGeneralConfig.Address4
            _configClass.CommonConfig.TillInformation.MerchantName = _customGeneralConfig.MerchantName
            _configClass.CommonConfig.TillInformation.PhoneNumber = _customGeneralConfig.PhoneNumber
            ' Guarded the same way as in Load, in case the admin section is still missing.
            If _configClass.AdminConfig Is Nothing Then _configClass.AdminConfig = New AdminConfig
            _configClass.AdminConfig.PedLanguage = _customAdminConfig.PedLanguage
            _configClass.AdminConfig.LogLevel = _customAdminConfig.LogLevel
            _configClass.AdminConfig.DefaultDrive = _customAdminConfig.DefaultDrive
            _configClass.AdminConfig.UseRetailCloud = _customAdminConfig.UseRetailCloud

            ' Auto-accept, report and currency fields come straight from the grid. The currency is
            ' then used below to pick the currency name.
            _configClass.ServerConfig.AutoAcceptOnPinVerification = _customServerConfig.AutoAcceptOnPinVerification
            _configClass.ServerConfig.AutoAcceptTappedNoVerification = _customServerConfig.AutoAcceptTappedNoVerification
            _configClass.ServerConfig.AutoRunReport = _customServerConfig.AutorunReports
            _configClass.ServerConfig.MerchantsCurrency = _customServerConfig.AvailableCurrency


            ' Plain copies of the two XML transaction logging settings.
            _configClass.ServerConfig.LogXmlTransactionFile = _customServerConfig.LogXmlTransactionFile
            _configClass.ServerConfig.LogXmlTransaction = _customServerConfig.LogXmlTransaction

            ' The option is stored first because the two conditions below read it from
            ' _configClass.
            _configClass.ServerConfig.GratuityPromptTypeOption = _customServerConfig.GratuityPromptTypeOption
            ' The percent values are kept whenever any gratuity option is set. When the option is
            ' empty they are stored as "".
            If Not String.IsNullOrEmpty(_configClass.ServerConfig.GratuityPromptTypeOption) Then
                _configClass.ServerConfig.GratuityPromptTypePercentValues = _customServerConfig.GratuityPromptTypePercentageValues
            Else
                _configClass.ServerConfig.GratuityPromptTypePercentValues = ""
            End If

            ' The option text uses an en dash, not a hyphen. It has to match the grid value
            ' exactly or the additional text is cleared. The same text appears in
            ' IsValidGratuityPromptTypePercentValues.
            If _configClass.ServerConfig.GratuityPromptTypeOption = "5 – Preauth gratuity with percent and additional text" Then
                _configClass.ServerConfig.GratuityPromptAdditionalText = _customServerConfig.GratuityPromptAdditionalText
            Else
                _configClass.ServerConfig.GratuityPromptAdditionalText = ""
            End If

            ' Any currency other than EUR is saved as British Pound. Both use exponent 2, meaning
            ' two decimal places.
            If _configClass.ServerConfig.MerchantsCurrency = "EUR" Then
                _configClass.ServerConfig.MerchantsCurrencyName = "European Euro"
                _configClass.ServerConfig.MerchantsCurrencyExponent = 2
            Else
                _configClass.ServerConfig.MerchantsCurrencyName = "British Pound"
                _configClass.ServerConfig.MerchantsCurrencyExponent = 2
            End If
            ' Fuel type and card swipe text copy straight across. Both feed the TMS script on a
            ' Fully Integrated save.
            _configClass.ServerConfig.MerchantsFuelType = _customServerConfig.AvailableFuelType

            _configClass.ServerConfig.CardSwipeLocation = _customServerConfig.CardSwipeLocation

            ' Text with no match leaves the stored cashback value unchanged.
            Select Case _customServerConfig.CashbackType
                Case "Enter amount in whole euros/pounds with no cent/pence entry"
                    _configClass.ServerConfig.CashbackEnabled = CASHBACKENTRY.FIXED_NO_CENT
                Case "Enter amount (including cent/pence) and display decimal separator"
                    _configClass.ServerConfig.CashbackEnabled = CASHBACKENTRY.FREEENTRY_INCLUDE_CENT
                Case "Enter amount (including cent/pence) and do not display decimal separator"
                    _configClass.ServerConfig.CashbackEnabled = CASHBACKENTRY.FREEENTRY_EXCLUDE_CENT
                Case "Cashback not enabled"
                    _configClass.ServerConfig.CashbackEnabled = CASHBACKENTRY.NOT_ENABLED
            End Select
            _configClass.ServerConfig.ConfigurationMode = _customServerConfig.ConfigMode
            ' When the mode is not one of the three TCP/IP modes, the stored address and port are
            ' left as they were, so switching back later shows them again.
            If _customServerConfig.ConfigMode = "Semi Integrated (TCPIP)" OrElse _customServerConfig.ConfigMode = "Semi Integrated (TCPIP) (Print on Till)" OrElse _customServerConfig.ConfigMode = "Semi Integrated (TCPIP) (Rendered Receipts)" Then
                _configClass.ServerConfig.SemiIntegratedTCPIPAddress = _customServerConfig.SemiIntegratedTCPIPAddress
                _configClass.ServerConfig.SemiIntegratedTCPIPPort = _customServerConfig.SemiIntegratedTCPIPPort
            End If
            ' Batch, customer-not-present and daily TMS flags copy straight back.
            _configClass.ServerConfig.CloseBatch = _customServerConfig.CloseBatch
            _configClass.ServerConfig.ConfigurationMode = _customServerConfig.ConfigMode
            _configClass.ServerConfig.CustomerNotPresentEnabled = _customServerConfig.CustomerNotPresentEnabled
            _configClass.ServerConfig.DailyTMSCall = _customServerConfig.DailyTMSCall
            ' Only true and false map here, so the stored value is always one of these two
            ' members.
            If _customServerConfig.DCCEnabled = False Then
                _configClass.ServerConfig.DCCEnabled = DCCTYPE.DCC_NOT_ENABLED
            Else
                _configClass.ServerConfig.DCCEnabled = DCCTYPE.DCC
            End If
            ' The device text is stored as chosen, and Finish compares it exactly when deciding on
            ' the Zontalk client update.
            _configClass.ServerConfig.ChipAndPinDevice = _customServerConfig.DeviceTypes
            ' Mid from position 4 drops the "COM" prefix: "COM3" becomes "3" and "COM12" becomes
            ' "12". Text of three characters or fewer stores "".
            _configClass.ServerConfig.ChipandPinComPort = Mid(_customServerConfig.ComPort, 4)
            ' Encryption, PED, PIN, Epos and install type copy straight back.
            _configClass.ServerConfig.E2EEEnabled = _customServerConfig.E2EEEnabled
            _configClass.ServerConfig.P2PEped = _customServerConfig.P2pePed
            _configClass.ServerConfig.OnlinePin = _customServerConfig.OnlinePin
            _configClass.ServerConfig.EposType = _customServerConfig.EposType
            _configClass.ServerConfig.InstallationType = _customServerConfig.InstallType
            _configClass.ServerConfig.PartialFuelAuthorisation = _customServerConfig.PartialFuelAuthorisaton
            _configClass.ServerConfig.PrintReports = _customServerConfig.PrintReports
            If _customServerConfig.InstallType = "LIVE" Then
                _configClass.ServerConfig.NorsaToID = _customServerConfig.NorsaToLiveID
            Else
                _configClass.ServerConfig.NorsaToID = _customServerConfig.NorsaToTestID
            End If

            ' Acquirer, obscure-card and offline flags copy straight back.
            _configClass.ServerConfig.MerchantsAcquirer = _customServerConfig.MerchantsAcquirer
            _configClass.ServerConfig.ObscureCardNumber = _customServerConfig.ObscureCardNumber
            _configClass.ServerConfig.OfflineModeEnabled = _customServerConfig.OfflineModeEnabled
            ' Whitespace-only input is stored as "". Other input is stored untrimmed.
            _configClass.ServerConfig.PayrouterClientID = IIf(_customServerConfig.PayrouterClienID.Trim = "", "", _customServerConfig.PayrouterClienID).ToString()
            ' Merchant IDs, the second client ID and the customer-not-present flag are stored
            ' untrimmed.
            _configClass.ServerConfig.PayrouterMerchantID = _customServerConfig.PayrouterMerchantID
            _configClass.ServerConfig.PayrouterMerchantID2 = _customServerConfig.PayrouterMerchantID2
            _configClass.ServerConfig.PayrouterClientID2 = _customServerConfig.PayrouterClientID2
            _configClass.ServerConfig.AutoAcceptCustomerNotPresent = _customServerConfig.AutoAcceptCustomerNotPresent

            ' PrintReceipts is rebuilt from zero, so only the six flags the grid shows survive a
            ' save. Any other bit read from the file is dropped. With all three merchant boxes and
            ' customer authorised ticked, the value is 2+4+8+16 = 30.
            _configClass.ServerConfig.PrintReceipts = 0
            ' Customer copies take bits 16, 64 and 32 for authorised, cancelled and declined.
            If _customServerConfig.PrintCustCopyAuthorisedReceipts = True Then
                _configClass.ServerConfig.PrintReceipts = _configClass.ServerConfig.PrintReceipts Or 16
            End If

            If _customServerConfig.PrintCustCopyCancelledReceipts = True Then
                _configClass.ServerConfig.PrintReceipts = _configClass.ServerConfig.PrintReceipts Or 64
            End If

            If _customServerConfig.PrintCustCopyDeclinedReceipts = True Then
                _configClass.ServerConfig.PrintReceipts = _configClass.ServerConfig.PrintReceipts Or 32
            End If

            ' The header and first-receipt flags are plain booleans stored between the two groups
            ' of bit updates.
            _configClass.ServerConfig.PrintCustomerHeader = _customServerConfig.PrintCustomerHeader
            _configClass.ServerConfig.CustomerReceiptFirstIfPinVerified = _customServerConfig.PrintCustomerReceiptFirst
            _configClass.ServerConfig.PrintMerchantHeader = _customServerConfig.PrintMerchantHeader

            ' Bits are combined with Or, so the order does not matter. Merchant authorised,
            ' cancelled and declined add 2, 8 and 4.
            If _customServerConfig.PrintMerchCopyAuthorisedReceipts = True Then
                _configClass.ServerConfig.PrintReceipts = _configClass.ServerConfig.PrintReceipts Or 2
            End If

            If _customServerConfig.PrintMerchCopyCancelledReceipts = True Then
                _configClass.ServerConfig.PrintReceipts = _configClass.ServerConfig.PrintReceipts Or 8
            End If

            If _customServerConfig.PrintMerchCopyDeclinedReceipts = True Then
                _configClass.ServerConfig.PrintReceipts = _configClass.ServerConfig.PrintReceipts Or 4
            End If
            ' Receipt, tender and track settings copy straight back.
            _configClass.ServerConfig.RefundSigNoMerchantReceipt = _customServerConfig.PrintRefundSignature
            _configClass.ServerConfig.PromptTappedCustomerReceipt = _customServerConfig.PromptPrintTappedReceipt
            _configClass.ServerConfig.ReceiptConfirmMode = _customServerConfig.ReceiptConfirmMode
            _configClass.ServerConfig.ReceiptInfoMode = _customServerConfig.ReceiptInfoMode
            _configClass.ServerConfig.RePrintReceipt = _customServerConfig.ReprintReceipt
            _configClass.ServerConfig.SplitCardTendering = _customServerConfig.SplitCardTendering
            _configClass.ServerConfig.TenderValueasDecimal = _customServerConfig.TenderValuesAsDecimal
            _configClass.ServerConfig.Track2EndID = _customServerConfig.Track2EndId
            _configClass.ServerConfig.Track2StartID = _customServerConfig.Track2StartId
            ' Server listener port, log paths, XSD and device request address copy straight back
            ' with no checks.
            _configClass.ServerConfig.ListenerPort = _customServerConfig.ListenerPort
            _configClass.ServerConfig.LogFileLocation = _customServerConfig.LogfileLocation
            _configClass.ServerConfig.LogFileName = _customServerConfig.LogfileName
            _configClass.ServerConfig.XsdLocation = _customServerConfig.XSDLocation
            _configClass.ServerConfig.DeviceRequestIPAddress = _customServerConfig.ClientIPAddress
            _configClass.ServerConfig.DeviceRequestPort = _customServerConfig.ClientPortNumber
            ' Config, receipt and report locations and the obscure-card flags copy straight back.
            _configClass.ServerConfig.ConfigFileName = _customServerConfig.ConfigFileName
            _configClass.ServerConfig.ConfigFileLocation = _customServerConfig.ConfigFileLocation
            _configClass.ServerConfig.ReceiptFileLocation = _customServerConfig.ReceiptFileLocation
            _configClass.ServerConfig.ReportLocation = _customServerConfig.ReportLocation
            _configClass.ServerConfig.ObscureCardNumberInE2eeOfflineMode = _customServerConfig.ObscureCardNumberInE2eeOfflineMode
            _configClass.ServerConfig.ObscureCardNumberInOfflineMode = _customServerConfig.ObscureCardNumberInOfflineMode
            _configClass.ServerConfig.MakeReceiptsAvailabletoClient = _customServerConfig.MakeReceiptsAvailabletoClient
            ' Only the first character of the provider is stored, so "0 - No Taxfree" becomes "0"
            ' and "3 - Something" becomes "3". An empty value is stored empty, which counts as 0.
            _configClass.ServerConfig.TaxfreeProvider = Strings.Left(_customServerConfig.TaxfreeProvider, 1)
            ' Taxfree IDs, file location and print flags copy straight back.
            _configClass.ServerConfig.TaxfreeMerchantID = _customServerConfig.TaxfreeMerchantID
            _configClass.ServerConfig.TaxfreeClientID = _customServerConfig.TaxfreeClientID
            _configClass.ServerConfig.TaxFreeProductFileLocation = _customServerConfig.TaxFreeProductFileLocation

            _configClass.ServerConfig.PrintTaxfreeForm = _customServerConfig.PrintTaxfreeForm
            _configClass.ServerConfig.PrintMerchantTaxfreeReceipt = _customServerConfig.PrintMerchantTaxfreeReceipt
            _configClass.ServerConfig.PrintCustomerTaxFreeReceipt = _customServerConfig.PrintCustomerTaxFreeReceipt

            ' Text with no match leaves the stored referral handling unchanged.
            Select Case _customServerConfig.ReferralHandling
                Case "Referral handling on Guardian Front End"
                    _configClass.ServerConfig.ReferralHandling = ReferralHandling.ON_GUARDIAN_FRONTEND
                Case "Referral handling on PED"
                    _configClass.ServerConfig.ReferralHandling = ReferralHandling.ON_PED
                Case "Auto Decline Auto referred Transactions"
                    _configClass.ServerConfig.ReferralHandling = ReferralHandling.ON_AUTODECLINE_AUTOREFERRED
            End Select

            ' Passwords are stored as plain grid values here. Finish runs EncryptPasswords
            ' afterwards, on this same object.
            _configClass.ServerConfig.ReferralPassword = _customServerConfig.ReferralPassword
            _configClass.ServerConfig.AutoKeyEntryOnPed = _customServerConfig.AutoKeyEntry
            _configClass.ServerConfig.Prefix = _customServerConfig.Prefix
            ' Ecomm, integration and MSP settings, the key-entry flag and the chip and PIN
            ' connection values copy straight back.
            _configClass.ServerConfig.EcommGatewayUrl = _customServerConfig.EcommGatewayUrl
            _configClass.ServerConfig.EcommVendorId = _customServerConfig.EcommVendorId
            _configClass.ServerConfig.EcommMID = _customServerConfig.EcommMID
            _configClass.ServerConfig.IntegrationKey = _customServerConfig.IntegrationKey
            _configClass.ServerConfig.IntegrationPassword = _customServerConfig.IntegrationPassword
            _configClass.ServerConfig.MSPUrl = _customServerConfig.MspUrl
            _configClass.ServerConfig.MSPUserId = _customServerConfig.MspUserId
            _configClass.ServerConfig.MSPPassword = _customServerConfig.MspPassword
            _configClass.ServerConfig.EcommDirectGatewayUrl = _customServerConfig.EcommDirectGatewayUrl
            _configClass.ServerConfig.DisableKeyEntryOnUI = _customServerConfig.DisableKeyEntryOnUI
            _configClass.ServerConfig.ChipAndPinCommunicationType = _customServerConfig.ChipAndPinCommunicationType
            _configClass.ServerConfig.ChipAndPinIPAddress = _customServerConfig.ChipAndPinIPAddress
            _configClass.ServerConfig.ChipAndPinPort = _customServerConfig.ChipAndPinPort
            _configClass.ServerConfig.GuardianListenerPort = _customServerConfig.GuardianListenerPort
            ' The language code is stored before the locale ID is derived from the same grid
            ' value.
            _configClass.ServerConfig.MerchantLanguageCode = _customServerConfig.MerchantLanguageCode
            ' The locale ID is derived from the language code on every save, so it follows the
            ' language chosen in the grid.
            _configClass.ServerConfig.PrLocaleId = GuardianConfigurationLibrary.GetPRLocaleId(_customServerConfig.MerchantLanguageCode)
            ' Plain copy of the donations flag.
            _configClass.ServerConfig.DonationsEnabled = _customServerConfig.DonationsEnabled

            ' Text with no match leaves the stored ecomm mode unchanged.
            Select Case _customServerConfig.EcommIntegrationMode
                Case "Direct"
                    _configClass.ServerConfig.EcommIntegrationMode = ECOMMINTEGRATIONMODE.DIRECT
                Case "Pi"
                    _configClass.ServerConfig.EcommIntegrationMode = ECOMMINTEGRATIONMODE.PI
            End Select

            ' Plain copy of the retail cloud password.
            _configClass.ServerConfig.RetailCloudPassword = _customServerConfig.RetailCloudPassword


            ' Client Configuration

            Select Case _customClientConfig.DisplaySize
                ' Text with no match leaves the stored display mode unchanged. That mode then
                ' decides which size checks Finish runs.
                Case "Standard"
                    _configClass.ClientConfig.DisplayMode = 0
                Case "Compact"
                    _configClass.ClientConfig.DisplayMode = 1
                Case "Specify width and height twip values"
                    _configClass.ClientConfig.DisplayMode = 2
            End Select

            ' Text that matches no case saves as 0, which is "Centered on screen".
            startupPosition = 0
            ' Positions 1 to 5 follow the order used in the load mapping. Only 5 triggers the Left
            ' and Top checks in Finish.
            Select Case _customClientConfig.StartupPosition
                Case "Bottom left of screen"
                    startupPosition = 3
                Case "Bottom right of screen"
                    startupPosition = 4
                Case "Centered on screen"
                    startupPosition = 0
                Case "Enter left and top twip values"
                    startupPosition = 5
                Case "Top left of screen"
                    startupPosition = 1
                Case "Top right of screen"
                    startupPosition = 2
            End Select
            ' Stored before Finish reads it for the twip range check.
            _configClass.ClientConfig.StartUpPosition = startupPosition
            ' Twip values and sizes are stored as entered. Finish may then clamp the sizes, but it
            ' never changes Left or Top.
            _configClass.ClientConfig.LeftTwips = _customClientConfig.LeftTwips
            _configClass.ClientConfig.TopTwips = _customClientConfig.TopTwips
            _configClass.ClientConfig.AlwaysOnTop = _customClientConfig.AlwaysOnTop
            _configClass.ClientConfig.AddInHeightType = _customClientConfig.HeightType
            _configClass.ClientConfig.AddInHeight = _customClientConfig.Height
            _configClass.ClientConfig.AddInWidth = _customClientConfig.Width
            _configClass.ClientConfig.AddInWidthType = _customClientConfig.WidthType


            ' Text that matches no case saves as 0, the gradient background.
            backgroundtype = 0
            ' Maps the three texts back to 0, 1 and 2, matching the load mapping.
            Select Case _customClientConfig.BackgroundType
                Case "Linear GradientBrush background"
                    backgroundtype = 0
                Case "Solid Brush background"
                    backgroundtype = 1
                Case "Image as background"
                    backgroundtype = 2
            End Select

            ' Stored as an integer code.
            _configClass.ClientConfig.BackgroundType = backgroundtype
            ' ToArgb gives the signed 32-bit value the load mapping reads with FromArgb.
            _configClass.ClientConfig.StartColor = _customClientConfig.StartColour.ToArgb
            _configClass.ClientConfig.EndColor = _customClientConfig.EndColour.ToArgb
            _configClass.ClientConfig.SolidBackgroundColor = _customClientConfig.SolidColour.ToArgb
            ' Image path, line feed, paper cut, logo and bold settings copy straight back.
            _configClass.ClientConfig.ImageLocation = _customClientConfig.BackgroundImage
            _configClass.ClientConfig.AppendLineFeed = _customClientConfig.AppendLineFeed
            _configClass.ClientConfig.CutPaperAfterCustomerCopy = _customClientConfig.CutPaperAfterCustomerReceipt
            _configClass.ClientConfig.CutPaperAfterMerchantCopy = _customClientConfig.CutPaperAfterMerchantReceipt
            _configClass.ClientConfig.DisplayNorsatoLogo = _customClientConfig.DisplayLogo
            _configClass.ClientConfig.LineFeedsBeforePaperCut = _customClientConfig.LineFeedsBeforePapercut
            _configClass.ClientConfig.PrintBoldControl = _customClientConfig.PrintBoldControl
            ' Client listener port, log paths, server address and port, and XSD copy straight
            ' back.
            _configClass.ClientConfig.ListenerPort = _customClientConfig.ListenerPort
            _configClass.ClientConfig.LogFileLocation = _customClientConfig.LogfileLocation
            _configClass.ClientConfig.LogFileName = _customClientConfig.LogfileName
            _configClass.ClientConfig.ServerIPAddress = _customClientConfig.ServerIPAddress
            _configClass.ClientConfig.ServerPort = _customClientConfig.ServerPortNumber
            _configClass.ClientConfig.XsdLocation = _customClientConfig.XSDLocation

            ' Text that matches no case saves as 0, the Windows printer.
            printerType = PrinterTypes.Windows
            ' These three texts match the ones the load mapping produces from PrinterTypes.
            Select Case _customClientConfig.PrinterType
                Case "Print Direct Serial"
                    printerType = PrinterTypes.Direct
                Case "OPOS Printer"
                    printerType = PrinterTypes.OPOS
                Case "Windows Printer"
                    printerType = PrinterTypes.Windows
            End Select

            ' Stored as an integer code.
            _configClass.ClientConfig.PrinterType = printerType
            ' The Windows printer fields are read from the nested grid object the load mapping
            ' built. If that object is missing, this line throws and the catch ends the mapping.
            _configClass.ClientConfig.WindowsPrinterName = _customClientConfig.WindowsPrinter.WindowsPrinterName
            _configClass.ClientConfig.WindowsPrinterFontName = _customClientConfig.WindowsPrinter.WindowsFontName
            _configClass.ClientConfig.WindowsFontBold = _customClientConfig.WindowsPrinter.FontBold
            _configClass.ClientConfig.WindowsFontSize = _customClientConfig.WindowsPrinter.FontSize

            ' Plain copy of the OPOS device name.
            _configClass.ClientConfig.OPOSPrinterDeviceName = _customClientConfig.OPOSPrinterName
            ' Text that matches no case leaves flowControl at the enum member with value 0.
            Select Case _customClientConfig.DirectPrinter.FlowControl
                ' These three texts match the ones the load mapping produces from the enum.
                Case "Xon/Xoff"
                    flowControl = CONNECTIONINFO_FLOWCONTROL.XONXOFF
                Case "Hardware"
                    flowControl = CONNECTIONINFO_FLOWCONTROL.HARDWARE
                Case "None"
                    flowControl = CONNECTIONINFO_FLOWCONTROL.NONE_
            End Select
            ' Stored as the enum value.
            _configClass.ClientConfig.PrinterFlowControl = flowControl
            ' Serial port settings and the cut sequence are read from the nested serial printer
            ' object.
            _configClass.ClientConfig.PrinterPort = _customClientConfig.DirectPrinter.PrinterPort
            _configClass.ClientConfig.PrinterBaudRate = _customClientConfig.DirectPrinter.BaudRate
            _configClass.ClientConfig.PrinterParity = _customClientConfig.DirectPrinter.Parity
            _configClass.ClientConfig.PrinterDatabits = _customClientConfig.DirectPrinter.Databit
            _configClass.ClientConfig.PrinterStopBit = _customClientConfig.DirectPrinter.Stopbit
            _configClass.ClientConfig.PrinterCutPaperSequence = _customClientConfig.DirectPrinter.PaperCutSequence
            ' Taxfree logo name and location copy straight back.
            _configClass.ClientConfig.TaxfreeLogoFileName = _customClientConfig.TaxfreeLogoFileName
            _configClass.ClientConfig.TaxfreeLogoFileLocation = _customClientConfig.TaxfreeLogoFileLocation


            ' TMS  Settings

            _configClass.ServerConfig.TMSTaskName = _customTMSConfig.TaskName
            ' Task name and description copy straight back.
            _configClass.ServerConfig.TMSTaskDescription = _customTMSConfig.TaskDescription

            ' Any other text, including the empty choice, saves as call type 0.
            Select Case _customTMSConfig.TaskEnabled
                ' Only this text, with DailyTMSCall on, leads Finish to create the daily Windows
                ' task.
                Case "Scheduled TMS call as Windows Task"
                    _configClass.ServerConfig.TMSCallType = TMSCallTypes.Scheduled
                Case "Perform TMS call after first transaction of the day"
                    _configClass.ServerConfig.TMSCallType = TMSCallTypes.AfterFist
                Case "Allow IFSF service to perfom TMS call"
                    _configClass.ServerConfig.TMSCallType = TMSCallTypes.IFSFService
                Case Else
                    _configClass.ServerConfig.TMSCallType = TMSCallTypes.None
            End Select

            ' Text that matches no case leaves the stored window unchanged.
            Select Case _customTMSConfig.TMSRunTime
                ' These three texts match the load mapping. They decide the start hour used when
                ' the task is created.
                Case "11PM - 1AM"
                    _configClass.ServerConfig.TMSTaskWindow = TMSCallTimes.elevenToOne
                Case "1AM - 3AM"
                    _configClass.ServerConfig.TMSTaskWindow = TMSCallTimes.oneToThree
                Case "3AM - 5AM"
                    _configClass.ServerConfig.TMSTaskWindow = TMSCallTimes.threeToFive
            End Select


        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.Message)
        End Try
        ' Logged whether or not the mapping finished. The catch above logs any error first.
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Finished mapping Display Property Grid back to Config file")

    End Sub

    ''' <summary>
    ''' Closes without mapping or writing, so all grid edits are lost. The button is disabled while
    ''' Finish is saving.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Registers a daily task that runs tmscall.vbs from the config folder at a random minute
    ''' inside the chosen window. It returns 0 on success and 1 on any exception.
    ''' </summary>
    Private Function CreateScheduledTMSTask() As Integer
        ' Starts at 1, so any exception before the final assignment reports failure.
        Dim result As Integer = 1
        Dim taskHour As Integer = 0
        Dim taskMinute As Integer = 0
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Creating scheduled TMS Task")
        Try

            ' Window start hours are 23, 1 and 3. A window with no match leaves the hour at 0,
            ' which is midnight.
            Select Case _configClass.ServerConfig.TMSTaskWindow
                Case TMSCallTimes.elevenToOne
                    taskHour = 23
                Case TMSCallTimes.oneToThree
                    taskHour = 1
                Case TMSCallTimes.threeToFive
                    taskHour = 3
            End Select

            ' Next's upper bound is exclusive, so the offset is 1 to 118 minutes, which spreads
            ' calls across a window of about two hours.
            taskMinute = New Random().Next(1, 119)

            ' The date part comes from today, and the time from the window hour.
            Dim timenow As DateTime = DateTime.Now()
            Dim taskStart As New DateTime(timenow.Year, timenow.Month, timenow.Day, taskHour, 0, 0, 0)
            ' AddMinutes rolls past midnight. In the 11PM window with an offset of 90 the start is
            ' 00:30 on the next day, and in the 1AM window an offset of 75 gives 02:15.
            taskStart = taskStart.AddMinutes(taskMinute)


            ' Connects to the local Task Scheduler. This instance is not placed in a Using block.
            Dim ts As New TaskService

            ' The new definition is filled in below and only takes effect when registered.
            Dim task As TaskDefinition = ts.NewTask
            task.RegistrationInfo.Description = ("Run Daily TMS Call")

            ' Daily trigger starting at the computed time.
            Dim daily As New DailyTrigger()
            daily.StartBoundary = taskStart
            ' One day between runs, so the call repeats every day at the same time.
            daily.DaysInterval = 1
            task.Triggers.Add(daily)

            ' The script path is the config folder text followed directly by tmscall.vbs. The same
            ' folder is given as the working directory.
            task.Actions.Add(_configFileLocation & "tmscall.vbs", Nothing, _configFileLocation)

            ' Registered in the root folder under the same name that DeleteTask removes.
            ts.RootFolder.RegisterTaskDefinition("DailyTMSCall", task)
            result = 0
        Catch ex As Exception
            ' Only the message is logged, and the caller gets 1.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.Message)
            result = 1
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Removes the root-folder task named DailyTMSCall. Passing False as the second argument stops
    ''' the library from throwing when no such task exists.
    ''' </summary>
    Private Function DeleteTask() As Boolean
        Dim result As Boolean = False

        Try
            ' Using disposes the TaskService connection once the delete is done.
            Using ts As New TaskService
                ts.RootFolder.DeleteTask("DailyTMSCall", False)
            End Using
        Catch ex As Exception
            ' Other errors, such as missing rights, are logged and not passed on.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.Message)
            result = False
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Updates the Zontalk client INI from its template with a platform name and server details
    ''' taken from TmsConfig.xml, picked by device and install type. For one device it also rewrites
    ''' the server details in every profile in ZontalkClient.xml, and any exception is only logged.
    ''' </summary>
    Private Sub UpdateZontalkClientConfiguration()

        ' Holds the INI template in memory between StoreIni and WriteIniFile. Every UpdateIni call
        ' edits that copy.
        Dim objIniHandler As New IniFileReadWrite
        Dim tmsConfigFile As String = ""
        Dim clientProfileFile As String = ""

        Try
            ' Get location of config files
            Dim configFolder As String = FileSystem.ParsePath(TextUtils.Concatenate(FileSystem.ParsePath(_configDrive), "norsato\guardian\",
                                                                                          "config\"))
            ' Both XML files are read from the config folder under the drive root.
            tmsConfigFile = configFolder & "TmsConfig.xml"
            ' Client profile file. It is read and rewritten only in the "Engage" branch.
            clientProfileFile = configFolder & "ZontalkClient.xml"

            ' Read TMS Config contents
            Dim readerTmsConfig As New StreamReader(tmsConfigFile)
            ' The serializer turns TmsConfig.xml into a TmsConfig object. A missing or malformed
            ' file throws and ends the method before anything is written.
            Dim serializerTmsConfig As New XmlSerializer(GetType(TmsConfig))
            Dim tmsConfigResult As Object
            ' Deserialize returns Object, so the cast below is needed.
            tmsConfigResult = serializerTmsConfig.Deserialize(readerTmsConfig)
            ' The reader is closed before the INI template is opened.
            readerTmsConfig.Close()

            ' Get config values
            Dim tmsConfigObject As TmsConfig
            ' DirectCast requires the deserialized object to actually be a TmsConfig.
            tmsConfigObject = DirectCast(tmsConfigResult, TmsConfig)


            ' Load from template file
            objIniHandler.StoreIni(FileSystem.ParsePath(_configFileLocation), ZontalkClientIni)

            ' When nothing was read, no key is changed, but the template is still written out
            ' below.
            If Not tmsConfigObject Is Nothing Then


                ' The device string must match exactly. Any other device leaves the INI keys as in
                ' the template.
                If _configClass.ServerConfig.ChipAndPinDevice = "VeriFone VX820" Then

                    ' Platform name first, then server address and port, all in the in-memory INI
                    ' copy.
                    objIniHandler.UpdateIni(PlatFormName, VX820Platform)
                    ' Only an exact "TEST" takes the test server. "LIVE", an empty value or any
                    ' other text takes the live server.
                    If _configClass.ServerConfig.InstallationType = "TEST" Then
                        ' Test server address and port for this device come from TmsConfig.xml.
                        objIniHandler.UpdateIni(ServerIP, tmsConfigObject.VX820TestServerIP)
                        objIniHandler.UpdateIni(ServerPortNo1, tmsConfigObject.VX820TestServerPort)
                    Else
                        ' Live server address and port for this device come from TmsConfig.xml.
                        objIniHandler.UpdateIni(ServerIP, tmsConfigObject.VX820LiveServerIP)
                        objIniHandler.UpdateIni(ServerPortNo1, tmsConfigObject.VX820LiveServerPort)
                    End If

                ElseIf _configClass.ServerConfig.ChipAndPinDevice = "Engage" Then

                    ' Load Zontalk Client profile
                    Dim readerClientProfile As New StreamReader(clientProfileFile)
                    ' This serializer is reused below to write the changed profiles back to the
                    ' same file.
                    Dim serializerClientProfiles As New XmlSerializer(GetType(ZontalkClientProfiles))
                    Dim clientProfiles As ZontalkClientProfiles
                    ' Read fully and closed before the file is opened for writing.
                    clientProfiles = DirectCast(serializerClientProfiles.Deserialize(readerClientProfile), ZontalkClientProfiles)
                    readerClientProfile.Close()

                    ' Platform name for this device, followed by the test or live server keys
                    ' picked by the same "TEST" rule.
                    objIniHandler.UpdateIni(PlatFormName, EngagePlatform)
                    If _configClass.ServerConfig.InstallationType = "TEST" Then
                        objIniHandler.UpdateIni(ServerIP, tmsConfigObject.EngageTestServerIP)
                        objIniHandler.UpdateIni(ServerPortNo1, tmsConfigObject.EngageTestServerPort)
                    Else
                        objIniHandler.UpdateIni(ServerIP, tmsConfigObject.EngageLiveServerIP)
                        objIniHandler.UpdateIni(ServerPortNo1, tmsConfigObject.EngageLiveServerPort)
                    End If

                    ' Update E2BH details in Zontalk client profiles config
                    For Each profile As ZontalkProfile In clientProfiles.ZontalkProfiles
                        ' Every profile gets the same server address and port, chosen by install
                        ' type.
                        If _configClass.ServerConfig.InstallationType = "TEST" Then
                            profile.ServerIPAddress = tmsConfigObject.Engage2BHTestServerIP
                            ' The port is held as text in TmsConfig.xml and is converted to an
                            ' integer for the profile.
                            profile.ServerPortNo = TextUtils.ConvertToInt(tmsConfigObject.Engage2BHTestServerPort)
                        Else
                            profile.ServerIPAddress = tmsConfigObject.Engage2BHLiveServerIP
                            profile.ServerPortNo = TextUtils.ConvertToInt(tmsConfigObject.Engage2BHLiveServerPort)
                        End If
                    Next

                    ' Write profiles to zontalk file
                    Dim writerClientProfile As New StreamWriter(clientProfileFile)
                    ' StreamWriter overwrites the file, so only what the serializer writes
                    ' remains.
                    serializerClientProfiles.Serialize(writerClientProfile, clientProfiles)
                    ' Closed before the INI is written, so both files are complete once the method
                    ' returns normally.
                    writerClientProfile.Close()
                End If
            End If
            ' Write template file to live location
            objIniHandler.WriteIniFile(FileSystem.ParsePath(_configFileLocation), ZontalkClientIni, True)
        Catch ex As Exception
            ' Only the message is logged. The caller is not told that the update failed.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Uses _configClass as it was last loaded or mapped. Grid edits not yet passed through
    ''' MapCustomToOriginalConfig by Finish are not used for this call.
    ''' </summary>
    Private Sub btnRunTMS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRunTMS.Click
        ' Local copy of the folder that gets a trailing backslash for DoTmsCall.
        Dim configFileLocation As String = ""
        ' Same swipe rule as in Finish: only the exact text "Card is swiped on till" leaves this
        ' False.
        Dim runSwipeCardForm As Boolean = False
        ' The card is swiped on the till unless this text matches exactly. The flag is negated
        ' when passed to the script.
        If _configClass.ServerConfig.CardSwipeLocation = "Card is swiped on till" Then
            runSwipeCardForm = False
        Else
            runSwipeCardForm = True
        End If

        ' Writes the script from the current settings, then runs the call type chosen in the
        ' dialog.
        Dim tms As New TmsCall
        ' The script gets the folder as stored, while DoTmsCall below gets it with a trailing
        ' backslash.
        tms.UpdateTmsScript(_configClass.ServerConfig.PayrouterMerchantID, _configClass.ServerConfig.PayrouterClientID,
                                      _configFileLocation, _configClass.ServerConfig.MerchantsCurrency, _configClass.ServerConfig.MerchantsAcquirer,
                                      New GuardianConfigurationFiles().GetZontalkAppPrefix(_configFileLocation, _configClass.ServerConfig.MerchantsFuelType), Not runSwipeCardForm, "COM" & _configClass.ServerConfig.ChipandPinComPort, _configClass.ServerConfig.ChipAndPinDevice, _configClass.ServerConfig.P2PEped, _configClass.ServerConfig.OnlinePin)
        ' Modal dialog. TMSType is read after it closes.
        Dim tmsTypeForm As New TMSForm
        tmsTypeForm.ShowDialog()
        configFileLocation = _configFileLocation
        ' Adds the backslash only when the folder does not already end with one.
        If VB6Wrapper.Right(configFileLocation, 1) <> "\" Then
            configFileLocation = configFileLocation & "\"
        End If

        ' A TMSType of -1 or below means the dialog was closed without choosing a call.
        If tmsTypeForm.TMSType > -1 Then
            ' Runs only when the dialog returned 0 or more.
            tms.DoTmsCall(configFileLocation, tmsTypeForm.TMSType)
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the IFSF flag from the General tab. Both IFSF integration types count. The server
    ''' and client grids then reflect the latest choice.
    ''' </summary>
    Private Sub ServerConfig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ServerConfig.Click
        ' The same test runs in tabConfig_Selecting. Both must list the same integration texts, or
        ' the flag will differ depending on which event fired last.
        If _customGeneralConfig.IntegrationType = "IFSF" Or _customGeneralConfig.IntegrationType = "IFSF - OPI" Then
            _customServerConfig.IFSFEnabled = True
            _customClientConfig.IFSFEnabled = True
        Else
            _customServerConfig.IFSFEnabled = False
            _customClientConfig.IFSFEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Runs on every tab change, so moving to another tab picks up a change made on the General
    ''' tab.
    ''' </summary>
    Private Sub tabConfig_Selecting(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TabControlCancelEventArgs) Handles tabConfig.Selecting
        ' Both IFSF texts set the flag on the server and client grid objects. Any other text
        ' clears it.
        If _customGeneralConfig.IntegrationType = "IFSF" Or _customGeneralConfig.IntegrationType = "IFSF - OPI" Then
            _customServerConfig.IFSFEnabled = True
            _customClientConfig.IFSFEnabled = True
        Else
            _customServerConfig.IFSFEnabled = False
            _customClientConfig.IFSFEnabled = False
        End If

    End Sub

    ''' <summary>
    ''' When the selected grid item's display name, upper-cased, is anything other than
    ''' CLIENTBACKGROUNDIMAGE, the form's own OnMouseDown is called with the grid's mouse arguments.
    ''' </summary>
    Private Sub ClientConfig_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ClientConfig.MouseDown
        If ClientConfig.SelectedGridItem.PropertyDescriptor.DisplayName.ToUpper() <> "CLIENTBACKGROUNDIMAGE" Then
            MyBase.OnMouseDown(e)
        End If
    End Sub

    ''' <summary>
    ''' Second bring-to-front, after the form is first shown.
    ''' </summary>
    Private Sub MainGuardianConfiguration_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Me.BringToFront()
    End Sub

    ''' <summary>
    ''' Redraws the grid after each edit so values and attributes that depend on the changed
    ''' property are read again.
    ''' </summary>
    Private Sub ServerConfig_PropertyValueChanged(ByVal s As Object, ByVal e As System.Windows.Forms.PropertyValueChangedEventArgs) Handles ServerConfig.PropertyValueChanged
        Try
            ' Refresh makes the grid read its object again, so fields whose display depends on the
            ' edited value update at once. A failure is logged in full and the edit is kept.
            ServerConfig.Refresh()
        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.ToString)
        End Try
    End Sub
End Class
