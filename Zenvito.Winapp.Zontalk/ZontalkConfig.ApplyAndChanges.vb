' Event handlers for the profile configuration form. Apply_Click copies every control into the
' shared Profile object, writes it back under ProfileSection, and saves the configuration file
' named by the "configfileLocation" app setting. cmdApply.Enabled works as the form's
' unsaved-changes flag: almost every TextChanged, SelectedIndexChanged and CheckStateChanged
' handler sets it, and a successful save clears it. Close_Click reads that flag to decide whether
' to prompt and whether to stay open. The KeyPress handlers all run typed keys through the same
' numeric filter. SetClientSectionVisible switches which folder and file controls are shown, based
' on the selected operating mode.
Imports System.ComponentModel
Imports Zenvito.Library.GPRS
Imports Zenvito.Library.Common
Imports Zenvito.Library.Common.CommonFunctions
Imports Zenvito.Library.Common.Validation
Imports Zenvito.Library.Communications
Imports Zenvito.Library.Zontalk

Partial Public Class ZontalkConfig
    Inherits System.Windows.Forms.Form

#Region "Windows Form Designer generated code "
#End Region

#Region "Events"

    ''' <summary>
    ''' Reads the controls in a fixed order and stops at the first exception, so Profile can be left
    ''' partly updated when a later field fails to convert. Nothing reaches the configuration until
    ''' UpdateProfileByProfileSection and SaveConfiguration run at the end.
    ''' </summary>
    Private Sub Apply_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdApply.Click

        Try
            Windows.Forms.Cursor.Current = Cursors.WaitCursor

            Profile.ProfileName = txtProfileName.Text

            ' Enum.Parse accepts an enum member name or a numeric string. A missing or unknown
            ' SelectedValue throws here and is reported by the Catch block below.
            Dim loMode As ZontalkProfile.Modes = CType(System.Enum.Parse(GetType(ZontalkProfile.Modes), Convert.ToString(cboOperatingMode.SelectedValue)), ZontalkProfile.Modes)
            Profile.ZontalkMode = loMode

            ' Only the listed modes change the communication modes. Any other mode, such as
            ' UploadReceipt, leaves both values as they were. ClientCommunicationsMode is set only
            ' for the two Gen modes and otherwise keeps its previous value.
            Select Case loMode
                Case ZontalkProfile.Modes.ReadCtlPktFromServer
                    Profile.ServerCommunicationsMode = ZontalkProfile.CommunicationMode.ASync
                Case ZontalkProfile.Modes.FullUnattended
                    Profile.ServerCommunicationsMode = ZontalkProfile.CommunicationMode.ASync
                Case ZontalkProfile.Modes.TableDownload
                    Profile.ServerCommunicationsMode = ZontalkProfile.CommunicationMode.Sync
                Case ZontalkProfile.Modes.GenCtlPktToServer
                    Profile.ServerCommunicationsMode = ZontalkProfile.CommunicationMode.ASync
                    Profile.ClientCommunicationsMode = ZontalkProfile.CommunicationMode.Sync
                Case ZontalkProfile.Modes.GenCtlPktToFile
                    Profile.ServerCommunicationsMode = ZontalkProfile.CommunicationMode.Sync
                    Profile.ClientCommunicationsMode = ZontalkProfile.CommunicationMode.Sync
            End Select

            Profile.PedDownload = chkPedDownload.Checked

            ' Only some text fields are trimmed before storing. EpromId, ApplicationName,
            ' TerminalId and PTID keep any surrounding spaces as typed.
            Profile.PlatformName = cboPlatForm.Text.Trim()
            Profile.EpromId = cboEprom.Text
            Profile.ApplicationName = cboApp.Text
            Profile.TerminalId = txtTid.Text
            Profile.PTID = txtPTID.Text

            ' Blank or whitespace-only text stores 0. Any other text must parse as an Int32: "512"
            ' gives 512, while text that is not a number, or a value above 2147483647, makes
            ' Convert.ToInt32 throw, and the save is abandoned through the Catch block.
            If Not String.IsNullOrEmpty(txtBlockSize.Text.Trim()) Then
                Profile.BlockSize = Convert.ToInt32(txtBlockSize.Text.Trim())
            Else
                Profile.BlockSize = 0
            End If

            ' Follows the same blank-means-0 rule as the block size above, with the same
            ' exceptions for text that will not convert.
            If Not String.IsNullOrEmpty(txtMemory.Text.Trim()) Then
                Profile.MemorySize = Convert.ToInt32(txtMemory.Text.Trim())
            Else
                Profile.MemorySize = 0
            End If

            Profile.SerialNumber = txtSerialNumber.Text
            Profile.ConfigTitle = txtConfigTitle.Text.Trim()
            Profile.ReleaseTitle = txtReleaseTitle.Text.Trim()
            Profile.InjectPublicKeyFile = chkInjectPublicKey.Checked
            Profile.PublicKeyFile = txtKeyFileLoc.Text.Trim()

            Profile.ZontalkDownloadType = CType([Enum].Parse(GetType(ZontalkProfile.DownloadType), Convert.ToString(cboDlType.SelectedValue)), ZontalkProfile.DownloadType)

            Profile.WorkingFolder = txtBaseFolder.Text.Trim()
            Profile.FolderPerDownloadAttemp = Me.chkNewFolder.Checked
            Profile.DeleteFolderAfterDownloadAttempt = chkDeleteFolder.Checked
            Profile.ScriptFileName = txtScriptFileName.Text.Trim()
            Profile.ExecuteScriptFile = chkExecuteScript.Checked

            ' The five comms boxes map in index order to the two timeouts and three attempt
            ' counts. Their text is converted by Str2Lng rather than Convert.ToInt32.
            Profile.SingleCharTimeout = ZenvitoString.Str2Lng(_txtComms_0.Text)
            Profile.ReadPacketTimeout = ZenvitoString.Str2Lng(_txtComms_1.Text)
            Profile.ConnectionAttempts = ZenvitoString.Str2Lng(_txtComms_2.Text)
            Profile.ReadPacketAttempts = ZenvitoString.Str2Lng(_txtComms_3.Text)
            Profile.SendPacketAttempts = ZenvitoString.Str2Lng(_txtComms_4.Text)
            Profile.LoggingEnabled = chkLogging.Checked
            Profile.LogFilePath = txtLogPath.Text.Trim()
            Profile.LogFileName = txtLogFileName.Text.Trim()
            Profile.LogControlPackets = chkLogControlPkt.Checked
            Profile.LogProcessingPackets = chkLogProcessPkt.Checked

            Profile.UploadFolder = txtFolder.Text.Trim()
            Profile.UploadFileName = txtFileName.Text.Trim()
            Profile.ComponentsFolder = txtComponentFolder.Text.Trim()
            Profile.ComponentFileName = txtComponentFile.Text.Trim()
            Profile.IncludeTools = chkIncludeToolsVersion.Checked

            Profile.CountryCode = txtCountryCode.Text
            Profile.CurrencyCode = txtCurrencyCode.Text

            Profile.ZontalkPassThruType = CType([Enum].Parse(GetType(ZontalkProfile.PassThruType), Convert.ToString(cboPassThruType.SelectedValue)), ZontalkProfile.PassThruType)

            ' When no locale is selected, SelectedValue is Nothing and LocaleId is stored as
            ' Nothing.
            Profile.LocaleId = CType(cboLocale.SelectedValue, String)

            Profile.ZontalkPlatformType = CType([Enum].Parse(GetType(ZontalkProfile.PlatformType), Convert.ToString(cboPlatformType.SelectedValue)), ZontalkProfile.PlatformType)

            ' Starts from All, and each checked box then overwrites the value. If both boxes are
            ' checked, the later LogsOnly assignment wins. If neither is checked, the result is
            ' still All.
            Profile.UploadFileTypes = ZontalkProfile.UploadFileType.All

            If chkUploadAllFiles.Checked Then
                Profile.UploadFileTypes = ZontalkProfile.UploadFileType.All
            End If

            If chkUploadLogFiles.Checked Then
                Profile.UploadFileTypes = ZontalkProfile.UploadFileType.LogsOnly
            End If

            ' Runs only after every field above has been copied, so the section receives the
            ' complete edited profile before the save call.
            ZontalkConfiguration.UpdateProfileByProfileSection(ProfileSection, Profile)

            ' A non-Success result leaves cmdApply enabled and gbProfileSaved untouched.
            ' Close_Click treats that as a failed save and keeps the form open.
            If ZontalkConfiguration.SaveConfiguration(System.Configuration.ConfigurationManager.AppSettings("configfileLocation")) <> ErrorCode.Success Then
                ' The error text comes from ZontalkClnt.goConfig, not from the
                ' ZontalkConfiguration object that performed the save.
                MsgBox("Failed saving application configuration." & vbNewLine &
                ZontalkClnt.goConfig.ErrorMessage, vbOKOnly Or vbExclamation)
            Else
                MsgBox("Application configuration successfully saved.", vbOKOnly Or vbInformation)
                ' A global id of -1 is replaced with NewProfileId, and only after a successful
                ' save. A profile that already has an id keeps it.
                If ZontalkClnt.glProfileId = -1 Then
                    ZontalkClnt.glProfileId = ZontalkClnt.goConfig.NewProfileId
                End If
                ' Disabling Apply marks the form as clean until the next edit re-enables it.
                cmdApply.Enabled = False
                ZontalkClnt.gbProfileSaved = True
            End If

        Catch ex As Exception
            ' Catches any exception from parsing, conversion or saving. The error is logged, the
            ' cursor is reset and a message is shown. Apply stays enabled, so the change still
            ' counts as unsaved.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.ToString, 0, Nothing, -1)
            Windows.Forms.Cursor.Current = Cursors.Arrow
            MsgBox("Failed saving application configuration." & vbNewLine & ex.Message, vbOKOnly Or vbExclamation)
        End Try

    End Sub

    ''' <summary>
    ''' Enables the key file text box and its browse button together with the checkbox, so the path
    ''' can be edited only while injection is on.
    ''' </summary>
    Private Sub InjectPublicKey_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkInjectPublicKey.CheckStateChanged
        If chkInjectPublicKey.Checked Then
            ZontalkCommon.gEnableDisableField(True, txtKeyFileLoc)
            cmdKeyFileLoc.Enabled = True
        Else
            ZontalkCommon.gEnableDisableField(False, txtKeyFileLoc)
            cmdKeyFileLoc.Enabled = False
        End If
        cmdApply.Enabled = True
    End Sub

    ''' <summary>
    ''' Apply_Click catches its own errors and reports a failed save only by message box. The form
    ''' therefore stays open after "Yes" when Apply is still enabled, meaning the save did not succeed.
    ''' </summary>
    Private Sub Close_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click
        If cmdApply.Enabled = True Then
            If MsgBox("Save changes to Zontalk Profile?", vbQuestion Or vbYesNo) = vbYes Then
                Apply_Click(cmdApply, New System.EventArgs())
                If cmdApply.Enabled = True Then
                    Exit Sub
                End If
            End If
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Converts the typed character to its code and passes it through NumericBox, then writes the
    ''' returned code back. A return of 0 is treated as a rejected key: Handled is set, so the
    ''' character never reaches the box.
    ''' </summary>
    Private Sub BlockSize_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtBlockSize.KeyPress
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        KeyAscii = TextBox.NumericBox(KeyAscii, 0, 0, 0)
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Each of the five comms boxes has its own copy of the same numeric key filter used for the
    ''' block size.
    ''' </summary>
    Private Sub TxtComms_0_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles _txtComms_0.KeyPress
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)

        KeyAscii = TextBox.NumericBox(KeyAscii, 0, 0, 0)
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    Private Sub TxtComms_1_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles _txtComms_1.KeyPress
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)

        KeyAscii = TextBox.NumericBox(KeyAscii, 0, 0, 0)
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    Private Sub TxtComms_2_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles _txtComms_2.KeyPress
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)

        KeyAscii = TextBox.NumericBox(KeyAscii, 0, 0, 0)
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    Private Sub TxtComms_3_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles _txtComms_3.KeyPress
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)

        KeyAscii = TextBox.NumericBox(KeyAscii, 0, 0, 0)
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    Private Sub TxtComms_4_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles _txtComms_4.KeyPress
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)

        KeyAscii = TextBox.NumericBox(KeyAscii, 0, 0, 0)
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Any edit to the title re-enables Apply, marking the profile as changed.
    ''' </summary>
    Private Sub ConfigTitle_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtConfigTitle.TextChanged
        cmdApply.Enabled = True
    End Sub

    ''' <summary>
    ''' Applies the same numeric key filter to the memory size box that Apply_Click later converts
    ''' with Convert.ToInt32.
    ''' </summary>
    Private Sub Memory_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtMemory.KeyPress
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        KeyAscii = TextBox.NumericBox(KeyAscii, 0, 0, 0)
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    Private Sub ProfileName_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtProfileName.TextChanged
        cmdApply.Enabled = True
    End Sub

    ''' <summary>
    ''' PTID is filtered to numeric keys here, but Apply_Click stores it as text without trimming or
    ''' converting.
    ''' </summary>
    Private Sub PTID_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtPTID.KeyPress
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        KeyAscii = TextBox.NumericBox(KeyAscii, 0, 0, 0)
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Selection changes and typed text in the application combo both mark the profile as changed;
    ''' App_TextChanged handles the text.
    ''' </summary>
    Private Sub App_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboApp.SelectedIndexChanged
        cmdApply.Enabled = True
    End Sub

    Private Sub DlType_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboDlType.SelectedIndexChanged
        cmdApply.Enabled = True
    End Sub

    Private Sub Eprom_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboEprom.SelectedIndexChanged
        cmdApply.Enabled = True
    End Sub

    Private Sub ExecuteScript_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkExecuteScript.CheckStateChanged
        cmdApply.Enabled = True
    End Sub

    Private Sub LogControlPkt_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkLogControlPkt.CheckStateChanged
        cmdApply.Enabled = True
    End Sub

    Private Sub Logging_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkLogging.CheckStateChanged
        cmdApply.Enabled = True
    End Sub

    Private Sub LogProcessPkt_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkLogProcessPkt.CheckStateChanged
        cmdApply.Enabled = True
    End Sub

    ''' <summary>
    ''' Deleting a per-attempt folder depends on creating one. Unchecking the new-folder option
    ''' clears and disables the delete option, so through this handler
    ''' DeleteFolderAfterDownloadAttempt cannot be saved as True while FolderPerDownloadAttemp is
    ''' False.
    ''' </summary>
    Private Sub NewFolder_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkNewFolder.CheckStateChanged
        If chkNewFolder.CheckState = CheckState.Checked Then
            chkDeleteFolder.Enabled = True
        Else
            chkDeleteFolder.Enabled = False
            chkDeleteFolder.CheckState = CheckState.Unchecked
        End If
        cmdApply.Enabled = True
    End Sub

    Private Sub BlockSize_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtBlockSize.TextChanged
        cmdApply.Enabled = True
    End Sub

    Private Sub TxtComms_0_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles _txtComms_0.TextChanged
        cmdApply.Enabled = True
    End Sub

    Private Sub TxtComms_1_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles _txtComms_1.TextChanged
        cmdApply.Enabled = True
    End Sub

    Private Sub TxtComms_2_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles _txtComms_2.TextChanged
        cmdApply.Enabled = True
    End Sub

    Private Sub TxtComms_3_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles _txtComms_3.TextChanged
        cmdApply.Enabled = True
    End Sub

    Private Sub TxtComms_4_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles _txtComms_4.TextChanged
        cmdApply.Enabled = True
    End Sub

    Private Sub LogFileName_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtLogFileName.TextChanged
        cmdApply.Enabled = True
    End Sub

    Private Sub LogPath_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtLogPath.TextChanged
        cmdApply.Enabled = True
    End Sub

    Private Sub Memory_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMemory.TextChanged
        cmdApply.Enabled = True
    End Sub

    Private Sub PTID_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtPTID.TextChanged
        cmdApply.Enabled = True
    End Sub

    Private Sub ReleaseTitle_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtReleaseTitle.TextChanged
        cmdApply.Enabled = True
    End Sub

    Private Sub ScriptFileName_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtScriptFileName.TextChanged
        cmdApply.Enabled = True
    End Sub

    Private Sub Tid_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtTid.TextChanged
        cmdApply.Enabled = True
    End Sub

    Private Sub DeleteFolder_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkDeleteFolder.CheckStateChanged
        cmdApply.Enabled = True
    End Sub

    ''' <summary>
    ''' Covers text typed into the application combo, which does not raise SelectedIndexChanged.
    ''' </summary>
    Private Sub App_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboApp.TextChanged
        cmdApply.Enabled = True
    End Sub

    ''' <summary>
    ''' First shows the client controls with setVisible and the upload folder and file controls with
    ''' the opposite value. It then re-applies visibility for two modes. Example with setVisible
    ''' True and UploadReceipt: the base folder, script and component controls end hidden,
    ''' chkExecuteScript is hidden even though it was shown above, the upload folder and file
    ''' controls end shown, and the public key controls stay shown. Modes other than these two leave
    ''' the component controls unchanged.
    ''' </summary>
    Private Sub SetClientSectionVisible(ByVal setVisible As Boolean)
        lblBaseFolder.Visible = setVisible
        lblScriptFileName.Visible = setVisible
        lblPublicKeyFile.Visible = setVisible

        txtBaseFolder.Visible = setVisible
        cmdBrowse.Visible = setVisible
        chkNewFolder.Visible = setVisible
        chkDeleteFolder.Visible = setVisible
        txtScriptFileName.Visible = setVisible
        chkExecuteScript.Visible = setVisible
        chkInjectPublicKey.Visible = setVisible
        txtKeyFileLoc.Visible = setVisible
        cmdKeyFileLoc.Visible = setVisible
        fraPublicKey.Visible = setVisible

        lblFolder.Visible = Not setVisible
        txtFolder.Visible = Not setVisible
        cmdFolderBrowse.Visible = Not setVisible
        lblFileName.Visible = Not setVisible
        txtFileName.Visible = Not setVisible

        ' Requires a selected operating mode. When SelectedValue is Nothing, Enum.Parse throws,
        ' and this method has no Catch of its own.
        Dim loMode As ZontalkProfile.Modes = CType([Enum].Parse(GetType(ZontalkProfile.Modes), CType(cboOperatingMode.SelectedValue, String)), ZontalkProfile.Modes)

        ' Reverses the client controls, except the public key group and the new-folder and
        ' delete-folder checkboxes, and shows the upload folder and file controls.
        If loMode = ZontalkProfile.Modes.UploadReceipt Then
            txtComponentFolder.Visible = Not setVisible
            txtComponentFile.Visible = Not setVisible
            chkIncludeToolsVersion.Visible = Not setVisible
            chkExecuteScript.Visible = Not setVisible

            lblComponentFolder.Visible = Not setVisible
            lblComponentFileName.Visible = Not setVisible
            cmdComponentFolder.Visible = Not setVisible

            lblBaseFolder.Visible = Not setVisible
            txtBaseFolder.Visible = Not setVisible
            cmdBrowse.Visible = Not setVisible

            lblScriptFileName.Visible = Not setVisible
            txtScriptFileName.Visible = Not setVisible

            lblFolder.Visible = setVisible
            txtFolder.Visible = setVisible
            cmdFolderBrowse.Visible = setVisible

            lblFileName.Visible = setVisible
            txtFileName.Visible = setVisible

        ElseIf loMode = ZontalkProfile.Modes.FullUnattended Then
            txtComponentFolder.Visible = setVisible
            txtComponentFile.Visible = setVisible
            chkIncludeToolsVersion.Visible = setVisible
            chkExecuteScript.Visible = setVisible

            lblComponentFolder.Visible = setVisible
            lblComponentFileName.Visible = setVisible
            cmdComponentFolder.Visible = setVisible

            lblFolder.Visible = Not setVisible
            txtFolder.Visible = Not setVisible
            cmdFolderBrowse.Visible = Not setVisible
            lblFileName.Visible = Not setVisible
            txtFileName.Visible = Not setVisible
        End If
    End Sub

    ''' <summary>
    ''' The dialog opens at the current folder text. Only an OK result changes anything. Any
    ''' exception is logged without a message to the user.
    ''' </summary>
    Private Sub FolderBrowse_Click(sender As Object, e As EventArgs) Handles cmdFolderBrowse.Click
        Try
            Dim dlgFolder As FolderBrowserDialog = New FolderBrowserDialog()
            dlgFolder.RootFolder = Environment.SpecialFolder.Desktop
            dlgFolder.Description = "Select upload files folder"
            dlgFolder.SelectedPath = Me.txtFolder.Text
            If dlgFolder.ShowDialog() = DialogResult.OK Then
                ' Setting the text raises Folder_TextChanged. The explicit enable on the next line
                ' still marks the profile as changed when the chosen path equals the current text
                ' and no TextChanged event fires.
                Me.txtFolder.Text = dlgFolder.SelectedPath
                cmdApply.Enabled = True
            End If
        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.ToString, 0, Nothing, -1)
        End Try
    End Sub

    Private Sub Folder_TextChanged(sender As Object, e As EventArgs) Handles txtFolder.TextChanged
        cmdApply.Enabled = True
    End Sub

    Private Sub FileName_TextChanged(sender As Object, e As EventArgs) Handles txtFileName.TextChanged
        cmdApply.Enabled = True
    End Sub

    ''' <summary>
    ''' Works like FolderBrowse_Click, including the silent logging of exceptions.
    ''' </summary>
    Private Sub ComponentFolder_Click(sender As Object, e As EventArgs) Handles cmdComponentFolder.Click
        Try
            Dim dlgFolder As FolderBrowserDialog = New FolderBrowserDialog()
            dlgFolder.RootFolder = Environment.SpecialFolder.Desktop
            dlgFolder.Description = "Select components folder"
            ' The dialog opens at the component folder text, and only the component folder box
            ' receives the chosen path.
            dlgFolder.SelectedPath = Me.txtComponentFolder.Text
            If dlgFolder.ShowDialog() = DialogResult.OK Then
                Me.txtComponentFolder.Text = dlgFolder.SelectedPath
                cmdApply.Enabled = True
            End If
        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.ToString, 0, Nothing, -1)
        End Try
    End Sub

    Private Sub TxtComponentFolder_TextChanged(sender As Object, e As EventArgs) Handles txtComponentFolder.TextChanged
        cmdApply.Enabled = True
    End Sub

    Private Sub ComponentFile_TextChanged(sender As Object, e As EventArgs) Handles txtComponentFile.TextChanged
        cmdApply.Enabled = True
    End Sub

    Private Sub IncludeToolsVersion_CheckedChanged(sender As Object, e As EventArgs) Handles chkIncludeToolsVersion.CheckedChanged
        cmdApply.Enabled = True
    End Sub

    ''' <summary>
    ''' Platform type and locale are parsed and stored only when Apply_Click runs. These handlers
    ''' only mark the profile as changed.
    ''' </summary>
    Private Sub PlatformType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboPlatformType.SelectedIndexChanged
        cmdApply.Enabled = True
    End Sub

    Private Sub Locale_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboLocale.SelectedIndexChanged
        cmdApply.Enabled = True
    End Sub

    ''' <summary>
    ''' The serial number uses the same numeric key filter, but Apply_Click stores its text
    ''' untrimmed.
    ''' </summary>
    Private Sub SerialNumber_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtSerialNumber.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        KeyAscii = TextBox.NumericBox(KeyAscii, 0, 0, 0)
        e.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub

#End Region

End Class
