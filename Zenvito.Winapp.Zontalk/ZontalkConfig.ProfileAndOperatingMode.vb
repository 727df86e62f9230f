' Provides the profile and operating-mode part of the Zontalk configuration form. It declares the
' form's controls, holds the configuration, profile section name, client lookups and profile for
' the form, and reacts to operating-mode changes. When the operating-mode combo changes by typing
' or by selection, one shared routine reads the chosen mode. It then enables or disables the comms
' buttons, the client frame and section, public-key injection and the pass-thru type. Finally it
' re-runs the pass-thru handler and enables Apply.
Imports Zenvito.Library.Common
Imports Zenvito.Library.Zontalk
Imports Zenvito.Library.Communications

Partial Public Class ZontalkConfig
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Declared WithEvents so that Handles clauses in this class can attach to the controls'
    ''' events.
    ''' </summary>
    Public WithEvents chkInjectPublicKey As System.Windows.Forms.CheckBox
    Public WithEvents fraPublicKey As System.Windows.Forms.GroupBox
    Public WithEvents cmdKeyFileLoc As System.Windows.Forms.Button
    Public WithEvents txtKeyFileLoc As System.Windows.Forms.TextBox
    Public WithEvents lblPublicKeyFile As System.Windows.Forms.Label
    Public WithEvents chkDeleteFolder As System.Windows.Forms.CheckBox
    Public WithEvents cmdBrowse As System.Windows.Forms.Button
    Public WithEvents txtBaseFolder As System.Windows.Forms.TextBox
    Public WithEvents chkNewFolder As System.Windows.Forms.CheckBox
    Public WithEvents txtScriptFileName As System.Windows.Forms.TextBox
    Public WithEvents chkExecuteScript As System.Windows.Forms.CheckBox
    Public WithEvents lblBaseFolder As System.Windows.Forms.Label
    Public WithEvents lblScriptFileName As System.Windows.Forms.Label
    Public WithEvents lblFolder As System.Windows.Forms.Label
    Public WithEvents txtFolder As System.Windows.Forms.TextBox
    Public WithEvents cmdFolderBrowse As System.Windows.Forms.Button
    Public WithEvents txtFileName As System.Windows.Forms.TextBox
    Public WithEvents lblFileName As System.Windows.Forms.Label
    Public WithEvents chkIncludeToolsVersion As System.Windows.Forms.CheckBox
    Public WithEvents cmdComponentFolder As System.Windows.Forms.Button
    Public WithEvents txtComponentFile As System.Windows.Forms.TextBox
    Public WithEvents lblComponentFileName As System.Windows.Forms.Label
    Public WithEvents txtComponentFolder As System.Windows.Forms.TextBox
    Public WithEvents lblComponentFolder As System.Windows.Forms.Label
    Public WithEvents cboPlatformType As System.Windows.Forms.ComboBox
    Public WithEvents Label3 As System.Windows.Forms.Label
    Public WithEvents cboLocale As System.Windows.Forms.ComboBox
    Public WithEvents Label11 As System.Windows.Forms.Label
    Public WithEvents txtCountryCode As System.Windows.Forms.TextBox
    Public WithEvents Label19 As System.Windows.Forms.Label
    Public WithEvents txtCurrencyCode As System.Windows.Forms.TextBox
    Public WithEvents Label22 As System.Windows.Forms.Label
    Public WithEvents txtSerialNumber As System.Windows.Forms.TextBox
    Public WithEvents Label24 As System.Windows.Forms.Label
    Public WithEvents cboDlType As System.Windows.Forms.ComboBox
    Public WithEvents Label10 As System.Windows.Forms.Label

    ''' <summary>
    ''' Set to a new empty ZontalkConfiguration by the constructor, so it is not Nothing afterwards
    ''' unless a caller assigns Nothing.
    ''' </summary>
    Public Property ZontalkConfiguration() As ZontalkConfiguration
        Get
            Return _ZontalkConfiguration
        End Get
        Set(value As ZontalkConfiguration)
            _ZontalkConfiguration = value
        End Set
    End Property

#Region "Helper Properties"
    ''' <summary>
    ''' Holds the profile section name passed to the constructor.
    ''' </summary>
    Public Property ProfileSection() As String
        Get
            Return _ProfileSection
        End Get
        Set(value As String)
            _ProfileSection = value
        End Set
    End Property

    Public Property ZontalkClientProfileLookups() As ZontalkClientProfileLookups
        Get
            Return _ZontalkClientProfileLookups
        End Get
        Set(value As ZontalkClientProfileLookups)
            _ZontalkClientProfileLookups = value
        End Set
    End Property

    ''' <summary>
    ''' Like ZontalkConfiguration, this starts as a new empty ZontalkProfile created in the
    ''' constructor.
    ''' </summary>
    Public Property Profile() As ZontalkProfile
        Get
            Return _Profile
        End Get
        Set(value As ZontalkProfile)
            _Profile = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Standard constructor method.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Sub New(profileSectionName As String, clientProfileLookups As ZontalkClientProfileLookups)
        ' The controls are built first, then the properties are set. The section name and lookups
        ' come from the caller, while the configuration and profile start as fresh instances.
        MyBase.New()

        '   This call is required by the Windows Form Designer.
        InitializeComponent()
        ProfileSection = profileSectionName
        ZontalkConfiguration = New ZontalkConfiguration
        ZontalkClientProfileLookups = clientProfileLookups
        Profile = New ZontalkProfile

    End Sub

    ''' <summary>
    ''' Typing in the combo changes Text, and picking an item changes the index, so both events run
    ''' the same routine. Exceptions are logged here instead of escaping into the form's event loop.
    ''' </summary>
    Private Sub OperatingMode_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboOperatingMode.TextChanged
        Try
            OperatingModeChanged()
        Catch Ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, Ex.ToString, 0, Nothing, -1)
        End Try
    End Sub

    ''' <summary>
    ''' One selection may raise both this event and TextChanged, so the mode routine can run twice.
    ''' The control states it sets directly depend only on the current mode.
    ''' </summary>
    Private Sub OperatingMode_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboOperatingMode.SelectedIndexChanged
        Try
            OperatingModeChanged()
        Catch Ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, Ex.ToString, 0, Nothing, -1)
        End Try
    End Sub

    ''' <summary>
    ''' Updates the form's controls to suit the mode now shown in cboOperatingMode. Errors are
    ''' rethrown to the calling event handler, which logs them.
    ''' </summary>
    Private Sub OperatingModeChanged()
        Try
            ' With an empty combo nothing is changed, and Apply is not enabled.
            If Not String.IsNullOrEmpty(cboOperatingMode.Text) Then
                Dim OpModeVal As ZontalkProfile.Modes
                ' The item's SelectedValue must be a member name or numeric string of Modes.
                ' Otherwise Enum.Parse throws, and the exception reaches the event handler's log.
                OpModeVal = [Enum].Parse(GetType(ZontalkProfile.Modes), cboOperatingMode.SelectedValue)

                ' The three Zontalk service client modes and the Verifone terminal download mode
                ' disable cmdClientComms. Every other mode, including both pass-thru modes,
                ' enables it. cmdComms is enabled in both branches.
                If OpModeVal = ZontalkProfile.Modes.ZONTALK_SERVICE_CLIENT_FILE_DOWNLOAD _
                Or OpModeVal = ZontalkProfile.Modes.ZONTALK_SERVICE_CLIENT_FILE_UPLOAD _
                Or OpModeVal = ZontalkProfile.Modes.VERIFONE_TERMINAL_CLIENT_FILE_DOWNLOAD _
                Or OpModeVal = ZontalkProfile.Modes.ZONTALK_SERVICE_CLIENT_TMS_ENQUIRY Then
                    cmdComms.Enabled = True
                    cmdClientComms.Enabled = False
                Else
                    cmdComms.Enabled = True
                    cmdClientComms.Enabled = True
                End If


                ' A mode not listed in these cases leaves the description and the client, key and
                ' pass-thru controls as they were. The pass-thru refresh and Apply enabling below
                ' still run.
                Select Case OpModeVal
                    Case ZontalkProfile.Modes.ZONTALK_SERVICE_CLIENT_FILE_DOWNLOAD
                        capDescription.Text = DESC_ZONTALKSERVICECLIENT
                        fraClient.Enabled = True
                        SetClientSectionVisible(True)
                        ' chkInjectPublicKey is enabled only in the two pass-thru modes.
                        chkInjectPublicKey.Enabled = False
                        ZontalkCommon.gEnableDisableField(False, cboPassThruType)

                    Case ZontalkProfile.Modes.ZONTALK_SERVICE_CLIENT_FILE_UPLOAD
                        capDescription.Text = DESC_ZONTALKSERVICECLIENTUPLOADFILE
                        fraClient.Enabled = True
                        SetClientSectionVisible(False)
                        chkInjectPublicKey.Enabled = False
                        ZontalkCommon.gEnableDisableField(False, cboPassThruType)

                    Case ZontalkProfile.Modes.ZONTALK_SERVICE_CLIENT_TMS_ENQUIRY
                        capDescription.Text = DESC_ZONTALKSERVICECLIENTTMSENQUIRY
                        fraClient.Enabled = True
                        SetClientSectionVisible(False)
                        chkInjectPublicKey.Enabled = False
                        ZontalkCommon.gEnableDisableField(False, cboPassThruType)

                    Case ZontalkProfile.Modes.VERIFONE_TERMINAL_CLIENT_FILE_DOWNLOAD
                        capDescription.Text = DESC_VERIFONETERMINALCLIENT
                        fraClient.Enabled = True
                        SetClientSectionVisible(True)
                        chkInjectPublicKey.Enabled = False
                        ZontalkCommon.gEnableDisableField(False, cboPassThruType)

                    ' Zontalk service pass-thru is the only case that enables cboPassThruType. For
                    ' example, choosing it enables both comms buttons, the client frame, key
                    ' injection and the pass-thru type.
                    Case ZontalkProfile.Modes.VERIFONE_SERIAL_TO_ZONTALK_SERVICE_PASSTHRU
                        capDescription.Text = DESC_VERIFONETOZONTALKSERVICEPASSTHRU
                        fraClient.Enabled = True
                        SetClientSectionVisible(True)
                        chkInjectPublicKey.Enabled = True
                        ZontalkCommon.gEnableDisableField(True, cboPassThruType)

                    ' Verifone-to-Verifone pass-thru disables the client frame but still shows the
                    ' client section. It allows key injection and keeps the pass-thru type
                    ' disabled.
                    Case ZontalkProfile.Modes.VERIFONE_SERIAL_TO_VERIFONE_SERIAL_PASSTHRU
                        capDescription.Text = DESC_VERIFONETOVERIFONEPASSTHRU
                        fraClient.Enabled = False
                        SetClientSectionVisible(True)
                        chkInjectPublicKey.Enabled = True
                        ZontalkCommon.gEnableDisableField(False, cboPassThruType)

                End Select

                ' Runs after cboPassThruType has been enabled or disabled above. The pass-thru
                ' handler is called as if the user had changed that combo, so it sees the new
                ' state.
                PassThruType_SelectedIndexChanged(cboPassThruType, New System.EventArgs)
                ' Apply becomes available only after a non-empty mode has been parsed and applied
                ' without error.
                cmdApply.Enabled = True
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Sub


End Class
