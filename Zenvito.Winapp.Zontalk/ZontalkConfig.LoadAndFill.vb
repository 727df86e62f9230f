' Loads a Zontalk profile into the controls of this form and keeps dependent controls consistent
' while the user edits. On load it shows only the first tab frame, reads the configuration file
' named by the "configfileLocation" app setting, and resets the controls through InitFields. When
' ProfileSection is set, FillFields then copies the stored profile into the controls; otherwise
' the form starts from a new ZontalkProfile. The upload and public-key checkbox handlers share one
' rule based on the pass-through type and operating mode combos, and they are also called directly
' so the enabled states follow programmatic changes. Closing the form reloads goConfig for
' glProfileId.
Imports Zenvito.Library.Zontalk
Imports Zenvito.Library.Common
Imports System.Configuration

Partial Public Class ZontalkConfig
	Inherits System.Windows.Forms.Form

#Region "Windows Form Designer generated code "
#End Region

#Region "Evts"

	''' <summary>
	''' Upload checkboxes are usable only when the mode is Kimono and the pass-through type is none
	''' of pttNone, pttFTPS or pttEmail. In that case chkInjectPublicKey is disabled; otherwise it
	''' is enabled. Its handler is then re-run so the controls that depend on it follow.
	''' </summary>
	Private Sub PassThruType_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboPassThruType.SelectedIndexChanged
		Try
			Dim mPassThru As ZontalkProfile.PassThruType
			Dim mOpMode As ZontalkProfile.Modes

			' SelectedValue is the "Key" member of the bound lookup. A value that does not parse
			' as the enum throws, and the Catch only logs the error, leaving the checkboxes as
			' they were.
			mPassThru = [Enum].Parse(GetType(ZontalkProfile.PassThruType), cboPassThruType.SelectedValue)
			mOpMode = [Enum].Parse(GetType(ZontalkProfile.Modes), cboOperatingMode.SelectedValue)

			' Example: mode Kimono with pttNone still takes this branch, because any one of the
			' four tests is enough.
			If mPassThru = ZontalkProfile.PassThruType.pttNone Or mPassThru = ZontalkProfile.PassThruType.pttFTPS Or
				mPassThru = ZontalkProfile.PassThruType.pttEmail Or mOpMode <> ZontalkProfile.Modes.Kimono Then

				chkUploadAllFiles.Enabled = False
				chkUploadLogFiles.Enabled = False
				chkUploadTransactionFile.Enabled = False

				chkInjectPublicKey.Enabled = True
				InjectPublicKey_CheckStateChanged(chkInjectPublicKey, New System.EventArgs())
			Else
				' Only the all-files box is enabled here. The log and transaction boxes are
				' enabled by the UploadAllFiles handler called below, depending on whether
				' all-files is checked.
				chkUploadAllFiles.Enabled = True
				chkInjectPublicKey.Enabled = False
				InjectPublicKey_CheckStateChanged(chkInjectPublicKey, New System.EventArgs())
			End If
			' This runs in both branches so the three upload boxes always end up matching the
			' current combos and the all-files check.
			UploadAllFiles_CheckStateChanged(chkUploadAllFiles, New System.EventArgs())
			cmdApply.Enabled = True
		Catch ex As Exception
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.ToString(), 0, Nothing, -1)
		End Try
	End Sub

	''' <summary>
	''' Repeats the mode and pass-through rule so this handler gives the right result when it is
	''' called alone, as InitFields and FillFields do.
	''' </summary>
	Private Sub UploadAllFiles_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkUploadAllFiles.CheckStateChanged
		Try
			Dim mPassThru As ZontalkProfile.PassThruType
			Dim mOpMode As ZontalkProfile.Modes

			mPassThru = [Enum].Parse(GetType(ZontalkProfile.PassThruType), cboPassThruType.SelectedValue)
			mOpMode = [Enum].Parse(GetType(ZontalkProfile.Modes), cboOperatingMode.SelectedValue)

			If mPassThru = ZontalkProfile.PassThruType.pttNone Or mPassThru = ZontalkProfile.PassThruType.pttFTPS _
				Or mPassThru = ZontalkProfile.PassThruType.pttEmail Or mOpMode <> ZontalkProfile.Modes.Kimono Then

				chkUploadAllFiles.Enabled = False
				chkUploadLogFiles.Enabled = False
				chkUploadTransactionFile.Enabled = False

			Else
				' A checked all-files box disables and clears the log-files box. The transaction
				' box is only disabled, and its Checked value is left as is.
				If chkUploadAllFiles.Checked Then
					chkUploadLogFiles.Enabled = False
					chkUploadLogFiles.Checked = False
					chkUploadTransactionFile.Enabled = False
				Else
					chkUploadLogFiles.Enabled = True
					chkUploadTransactionFile.Enabled = True
				End If
			End If
			cmdApply.Enabled = True
		Catch ex As Exception
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.ToString(), 0, Nothing, -1)
		End Try
	End Sub

	''' <summary>
	''' This handler and the two below only mark the form as changed so Apply becomes available.
	''' </summary>
	Private Sub PedDownload_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkPedDownload.CheckStateChanged
		cmdApply.Enabled = True
	End Sub

	Private Sub UploadLogFiles_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkUploadLogFiles.CheckStateChanged
		cmdApply.Enabled = True
	End Sub


	Private Sub UploadTransactionFile_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkUploadTransactionFile.CheckStateChanged
		cmdApply.Enabled = True
	End Sub

	Private Sub ClientComms_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClientComms.Click
		Try
			' The current combo choice is copied into the shared Profile before the dialog opens,
			' so the dialog works from it. The dialog receives the same Profile object.
			Profile.ZontalkMode = [Enum].Parse(GetType(ZontalkProfile.Modes), cboOperatingMode.SelectedValue)

			Dim frmPTSerial As PTSerialConfig = New PTSerialConfig(ZontalkClientProfileLookups, Profile, False)
			frmPTSerial.ShowDialog()
			' Apply is enabled after the dialog closes, whatever the dialog returned.
			cmdApply.Enabled = True
		Catch ex As Exception
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.ToString(), 0, Nothing, -1)
		End Try
	End Sub

	Private Sub KeyFileLoc_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdKeyFileLoc.Click
		Try
			Dim fbd As New FolderBrowserDialog()
			fbd.RootFolder = Environment.SpecialFolder.Desktop
			fbd.Description = "Select public key file folder"
			' The dialog starts at c:\ rather than at the current txtKeyFileLoc text. Only an OK
			' result changes the text box and Apply.
			fbd.SelectedPath = "c:\"
			If fbd.ShowDialog() = DialogResult.OK Then
				txtKeyFileLoc.Text = fbd.SelectedPath
				cmdApply.Enabled = True
			End If

		Catch ex As Exception
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.ToString(), 0, Nothing, -1)
		End Try
	End Sub

	Private Sub ZontalkConfig_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		' Set when FillFields fails. Closing is deferred until after the focus call; in the Catch,
		' the form closes only if the flag was already set before the exception.
		Dim bCloseForm As Boolean = False

		Try
			gbProfileSaved = False
			fraGeneral.Visible = True
			fraComms.Visible = False
			fraClient.Visible = False
			fraLogging.Visible = False
			Me.TabStrip1.SelectedIndex = 0

			' This must run before FillFields, which fetches the profile through
			' ZontalkConfiguration.GetProfileSection.
			ZontalkConfiguration.ReadConfiguration(ConfigurationManager.AppSettings("configfileLocation"))

			'Initialise vars
			Call InitFields()

			'Show profile details.
			If Not String.IsNullOrEmpty(ProfileSection) Then
				'Fill all form fields.
				If Not FillFields() Then
					' mstrErrorMessage holds either goConfig.ErrorMessage or the exception message
					' recorded by FillFields.
					MsgBox("Failed filling form fields from application configuration file." + ControlChars.NewLine + mstrErrorMessage, MsgBoxStyle.Exclamation)
					bCloseForm = True
				Else
					cmdApply.Enabled = True
				End If
			Else
				'We have a clean slate.
				Profile = New ZontalkProfile
				' A new profile has no edits yet, so Apply stays off until one of the change
				' handlers enables it.
				cmdApply.Enabled = False
			End If
			txtProfileName.Select()
			If bCloseForm Then
				Me.Close()
			End If

		Catch ex As Exception
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.ToString(), 0, Nothing, -1)
			If bCloseForm Then
				Me.Close()
			End If
		End Try
	End Sub

	Private Sub ZontalkConfig_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
		' Re-reads the configuration for glProfileId from the same file on every close, whether or
		' not Apply was used.
		goConfig.GetConfiguration(ConfigurationManager.AppSettings("configfileLocation"), glProfileId)
		Me.Refresh()
	End Sub

	Private Sub TabStrip1_ClickEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles TabStrip1.Click
		Try
			' Each index 0 to 3 shows exactly one frame and hides the other three. Any other index
			' leaves visibility unchanged.
			Select Case TabStrip1.SelectedIndex
				Case 0
					fraGeneral.Visible = True
					fraComms.Visible = False
					fraClient.Visible = False
					fraLogging.Visible = False
				Case 1
					fraGeneral.Visible = False
					fraComms.Visible = True
					fraClient.Visible = False
					fraLogging.Visible = False
				Case 2
					fraGeneral.Visible = False
					fraComms.Visible = False
					fraClient.Visible = True
					fraLogging.Visible = False
				Case 3
					fraGeneral.Visible = False
					fraComms.Visible = False
					fraClient.Visible = False
					fraLogging.Visible = True
			End Select
		Catch ex As Exception
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.ToString(), 0, Nothing, -1)
		End Try
	End Sub

	''' <summary>
	''' Resets every control to its default and binds the lookup lists. Exceptions are rethrown, so
	''' the caller's Catch handles them.
	''' </summary>
	Private Sub InitFields()
		Try
			Dim aryLanguages As List(Of LookupValuePair(Of String, String))
			Dim lLanguage As LanguageList
			Dim platformNames As List(Of String)

			txtProfileName.Text = ""
			aryLanguages = New List(Of LookupValuePair(Of String, String))
			lLanguage = LocalisationUtils.LoadLanguageCodes(ConfigurationManager.AppSettings("configfileLocation"))
			For Each itm As Language In lLanguage.Languages
				' The key is LanguageCode and the value is PrLocaleId. cboLocale therefore
				' displays PrLocaleId, and its SelectedValue is LanguageCode.
				aryLanguages.Add(New LookupValuePair(Of String, String)(itm.LanguageCode, itm.PrLocaleId))
			Next

			' Application
			cboOperatingMode.DataSource = ZontalkClientProfileLookups.OperatingModes
			cboOperatingMode.DisplayMember = "Value"
			cboOperatingMode.ValueMember = "Key"
			' An empty lookup list makes this assignment throw, which ends InitFields. The same
			' applies to the other bound combos.
			cboOperatingMode.SelectedIndex = 0

			cboPassThruType.DataSource = ZontalkClientProfileLookups.PassthroughTypes
			cboPassThruType.DisplayMember = "Value"
			cboPassThruType.ValueMember = "Key"
			cboPassThruType.SelectedIndex = 0

			chkUploadAllFiles.CheckState = System.Windows.Forms.CheckState.Unchecked
			chkUploadLogFiles.CheckState = System.Windows.Forms.CheckState.Unchecked
			chkUploadTransactionFile.CheckState = System.Windows.Forms.CheckState.Unchecked
			' The boxes are cleared first, then both handlers are run so the enabled states match
			' the default mode and pass-through selections.
			UploadAllFiles_CheckStateChanged(chkUploadAllFiles, New System.EventArgs())
			PassThruType_SelectedIndexChanged(cboPassThruType, New System.EventArgs())
			chkPedDownload.CheckState = System.Windows.Forms.CheckState.Unchecked

			' DL config
			' Plt Combo
			platformNames = ZontalkClientProfileLookups.PlatformInfos.Select(
			 Function(x) x.PlatFormName).ToList()
			' Names are taken without Distinct, so a platform listed several times in
			' PlatformInfos appears several times. With no names, the existing items are not
			' cleared.
			If platformNames.Any() Then
				cboPlatForm.Items.Clear()
				cboPlatForm.Items.AddRange(platformNames.ToArray())
			End If
			If cboPlatForm.Items.Count > 0 Then
				cboPlatForm.SelectedIndex = 0
			End If
			' Called directly so the eprom and application lists follow the first platform. With
			' no platform selected, the handler does nothing.
			PlatForm_SelectedIndexChanged(cboPlatForm, New System.EventArgs())

			' DL type
			cboDlType.DataSource = ZontalkClientProfileLookups.DownloadTypes
			cboDlType.DisplayMember = "Value"
			cboDlType.ValueMember = "Key"
			cboDlType.SelectedIndex = 0

			' Platform type
			cboPlatformType.DataSource = ZontalkClientProfileLookups.PlatformTypes
			cboPlatformType.DisplayMember = "Value"
			cboPlatformType.ValueMember = "Key"
			cboPlatformType.SelectedIndex = 0

			'Language
			cboLocale.DataSource = aryLanguages
			cboLocale.DisplayMember = "Value"
			cboLocale.ValueMember = "Key"
			cboLocale.SelectedIndex = 0
			txtTid.Text = ""
			txtPTID.Text = ""
			txtBlockSize.Text = ""
			txtMemory.Text = ""
			txtConfigTitle.Text = ""
			txtReleaseTitle.Text = ""

			' comms 
			_txtComms_0.Text = ""
			_txtComms_1.Text = ""
			_txtComms_2.Text = ""
			_txtComms_3.Text = ""
			_txtComms_4.Text = ""
			txtCountryCode.Text = ""
			txtCurrencyCode.Text = ""

			'Enabled the check box, this will enable logging fields.
			chkLogging.CheckState = System.Windows.Forms.CheckState.Checked

			txtLogFileName.Text = ""
			txtLogPath.Text = ""
			chkLogControlPkt.CheckState = System.Windows.Forms.CheckState.Unchecked
			chkLogProcessPkt.CheckState = System.Windows.Forms.CheckState.Unchecked

			chkInjectPublicKey.CheckState = System.Windows.Forms.CheckState.Unchecked
			InjectPublicKey_CheckStateChanged(chkInjectPublicKey, New System.EventArgs())

			OperatingMode_SelectedIndexChanged(cboOperatingMode, New System.EventArgs())

		Catch ex As Exception
			Throw ex
		End Try
	End Sub

	''' <summary>
	''' Filters PlatformInfos by an exact, case-sensitive match on the combo text. It fills cboEprom
	''' and cboApp with the matching entries and selects the first of each. Example: two entries
	''' named X give two eprom items and two application items.
	''' </summary>
	Private Sub PlatForm_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboPlatForm.SelectedIndexChanged
		Try
			If cboPlatForm.SelectedIndex >= 0 Then

				Dim epromIds As List(Of String)
				epromIds = ZontalkClientProfileLookups.PlatformInfos.Where(Function(x) x.PlatFormName.Equals(cboPlatForm.Text)).Select(Function(y) y.EpromId).ToList()
				cboEprom.Items.Clear()
				If epromIds.Any() Then
					cboEprom.Items.AddRange(epromIds.ToArray())
				End If
				If cboEprom.Items.Count > 0 Then
					cboEprom.SelectedIndex = 0
				End If

				Dim applicationNames As List(Of String)
				applicationNames = ZontalkClientProfileLookups.PlatformInfos.Where(Function(x) x.PlatFormName.Equals(cboPlatForm.Text)).
					Select(Function(y) y.ApplicationName).ToList()
				cboApp.Items.Clear()
				If applicationNames.Any() Then
					cboApp.Items.AddRange(applicationNames.ToArray())
				End If
				If cboApp.Items.Count > 0 Then
					cboApp.SelectedIndex = 0
				End If
			End If
		Catch ex As Exception
			Throw ex
		End Try
	End Sub

	''' <summary>
	''' Returns True only when the profile named by ProfileSection is found and every field has been
	''' copied. An empty ProfileSection returns False and sets no message.
	''' </summary>
	Private Function FillFields() As Boolean
		Try
			FillFields = False

			If Not String.IsNullOrEmpty(ProfileSection) Then
				' Profile is replaced by the loaded object, which the Comms dialogs later edit
				' directly.
				Profile = ZontalkConfiguration.GetProfileSection(ProfileSection)
				If Profile Is Nothing Then
					mstrErrorMessage = goConfig.ErrorMessage
					FillFields = False
				Else
					txtProfileName.Text = Profile.ProfileName

					' Application
					cboOperatingMode.SelectedValue = Profile.ZontalkMode
					chkPedDownload.Checked = Profile.PedDownload
					' The mode handler runs right after the mode is set, before the platform lists
					' are rebuilt.
					OperatingMode_SelectedIndexChanged(cboOperatingMode, New System.EventArgs())

					cboPlatForm.Text = Profile.PlatformName
					' The handler rebuilds cboEprom and cboApp before the saved values are
					' applied. Calling it after these assignments would reset both combos to their
					' first item.
					PlatForm_SelectedIndexChanged(cboPlatForm, New System.EventArgs())
					cboEprom.Text = Profile.EpromId

					' A saved name already in the list is selected. Any other saved name is
					' appended and selected.
					If cboApp.Items.Contains(Profile.ApplicationName) Then
						cboApp.SelectedIndex = cboApp.Items.IndexOf(Profile.ApplicationName)
					Else
						cboApp.Items.Add(Profile.ApplicationName)
						cboApp.SelectedIndex = cboApp.Items.Count - 1
					End If

					txtPTID.Text = Profile.PTID
					txtTid.Text = Profile.TerminalId
					' Numeric profile values are shown as text in the text boxes.
					txtBlockSize.Text = Profile.BlockSize.ToString()
					txtMemory.Text = Profile.MemorySize.ToString()

					' DL Config 
					cboDlType.SelectedValue = Profile.ZontalkDownloadType
					txtBaseFolder.Text = Profile.WorkingFolder
					chkNewFolder.Checked = Profile.FolderPerDownloadAttemp
					chkDeleteFolder.Checked = Profile.DeleteFolderAfterDownloadAttempt
					txtScriptFileName.Text = Profile.ScriptFileName
					chkExecuteScript.Checked = Profile.ExecuteScriptFile
					txtConfigTitle.Text = Profile.ConfigTitle
					txtReleaseTitle.Text = Profile.ReleaseTitle

					cboPlatformType.SelectedValue = Profile.ZontalkPlatformType
					cboLocale.SelectedValue = Profile.LocaleId

					txtCountryCode.Text = Profile.CountryCode
					txtCurrencyCode.Text = Profile.CurrencyCode
					txtSerialNumber.Text = Profile.SerialNumber

					' Networks

					_txtComms_0.Text = Profile.SingleCharTimeout.ToString()
					_txtComms_1.Text = Profile.ReadPacketTimeout.ToString()
					_txtComms_2.Text = Profile.ConnectionAttempts.ToString()
					_txtComms_3.Text = Profile.ReadPacketAttempts.ToString()
					_txtComms_4.Text = Profile.SendPacketAttempts.ToString()

					' Logging
					chkLogging.Checked = Profile.LoggingEnabled
					txtLogPath.Text = Profile.LogFilePath
					txtLogFileName.Text = Profile.LogFileName
					chkLogControlPkt.Checked = Profile.LogControlPackets
					chkLogProcessPkt.Checked = Profile.LogProcessingPackets

					'Public Key file
					chkInjectPublicKey.Checked = Profile.InjectPublicKeyFile
					txtKeyFileLoc.Text = Profile.PublicKeyFile

					' The pass-through type is set before the upload boxes. The handlers at the
					' end then recompute enabled states from the loaded values.
					cboPassThruType.SelectedValue = Profile.ZontalkPassThruType

					' An UploadFileTypes value of 0 checks all-files. Any other value, for example
					' 2, checks only log-files. The transaction box keeps the unchecked state from
					' InitFields.
					If Profile.UploadFileTypes = 0 Then
						chkUploadAllFiles.CheckState = System.Windows.Forms.CheckState.Checked
						chkUploadLogFiles.CheckState = System.Windows.Forms.CheckState.Unchecked
					Else
						chkUploadLogFiles.CheckState = System.Windows.Forms.CheckState.Checked
						chkUploadAllFiles.CheckState = System.Windows.Forms.CheckState.Unchecked
					End If

					txtFolder.Text = Profile.UploadFolder
					txtFileName.Text = Profile.UploadFileName
					txtComponentFolder.Text = Profile.ComponentsFolder
					txtComponentFile.Text = Profile.ComponentFileName
					chkIncludeToolsVersion.Checked = Profile.IncludeTools
					UploadAllFiles_CheckStateChanged(chkUploadAllFiles, New System.EventArgs())
					' PassThruType_SelectedIndexChanged itself calls the UploadAllFiles handler
					' again, so the final state follows the pass-through rule.
					PassThruType_SelectedIndexChanged(cboPassThruType, New System.EventArgs())

					FillFields = True
				End If
			End If

		Catch ex As Exception
			' The message is kept for the MsgBox shown by the Load handler.
			mstrErrorMessage = ex.Message
			FillFields = False
		End Try
	End Function

	Private Sub Comms_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdComms.Click
		Try
			' The mode is copied into Profile first so the chosen dialog sees it.
			Profile.ZontalkMode = [Enum].Parse(GetType(ZontalkProfile.Modes), cboOperatingMode.SelectedValue)
			' SoftPay, Kimono, eParakaro and ECR open the network dialog. Every other mode opens
			' the serial dialog with True, where ClientComms_Click passes False.
			If Profile.ZontalkMode = ZontalkProfile.Modes.SoftPay Or Profile.ZontalkMode = ZontalkProfile.Modes.Kimono _
				Or Profile.ZontalkMode = ZontalkProfile.Modes.eParakaro Or Profile.ZontalkMode = ZontalkProfile.Modes.ECR _
				Then
				Dim frmPTNetwork As PTNetworkConfig = New PTNetworkConfig(Profile)
				frmPTNetwork.ShowDialog()
			Else
				Dim frmPTSerial As PTSerialConfig = New PTSerialConfig(ZontalkClientProfileLookups, Profile, True)
				frmPTSerial.ShowDialog()
			End If
			cmdApply.Enabled = True
		Catch ex As Exception
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.ToString(), 0, Nothing, -1)
		End Try
	End Sub

	Private Sub LogBrowse_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdLogBrowse.Click
		Try
			Dim fbd As New FolderBrowserDialog()
			fbd.RootFolder = Environment.SpecialFolder.Desktop
			fbd.Description = "Select Zontalk logfile folder"
			' The dialog starts at the current log path. Only an OK result updates the path and
			' enables Apply.
			fbd.SelectedPath = txtLogPath.Text
			If (fbd.ShowDialog = DialogResult.OK) Then
				txtLogPath.Text = fbd.SelectedPath
				cmdApply.Enabled = True
			End If

		Catch ex As Exception
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.ToString(), 0, Nothing, -1)
		End Try
	End Sub

	Private Sub Browse_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdBrowse.Click
		Try
			Dim fbd As New FolderBrowserDialog()
			fbd.RootFolder = Environment.SpecialFolder.Desktop
			fbd.Description = "Select Zontalk base folder"
			' The dialog starts at the current base folder. Only OK changes it and enables Apply.
			fbd.SelectedPath = txtBaseFolder.Text
			If (fbd.ShowDialog = DialogResult.OK) Then
				txtBaseFolder.Text = fbd.SelectedPath
				cmdApply.Enabled = True
			End If
		Catch ex As Exception
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.ToString(), 0, Nothing, -1)
		End Try
	End Sub

#End Region
End Class
