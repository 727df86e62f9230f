' Lets the user pick a configuration profile, optionally set an application name and terminal id
' for it, and then opens a status dialog for that profile. On load it reads the file named by the
' "configfileLocation" app setting, lists the profiles by section, and fills the application combo
' from the lookups. Select reloads the configuration, applies any overrides to the chosen section
' and hands the resulting profile to frmZontalkStatus.
Imports System.Configuration
Imports Zenvito.Library.Common
Imports Zenvito.Library.Zontalk

Public Class SelectProfile

    Property ProfileSection As String
    Property ZontalkConfiguration As ZontalkConfiguration
    Property ZontalkClientProfileLookups As ZontalkClientProfileLookups


    Public Sub New(profileSection As String, zontalkClientProfileLookups As ZontalkClientProfileLookups)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.ProfileSection = profileSection
        Me.ZontalkConfiguration = New ZontalkConfiguration
        Me.ZontalkClientProfileLookups = zontalkClientProfileLookups

    End Sub

    Private Sub SelectProfile_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Try
            ZontalkConfiguration.ReadConfiguration(ConfigurationManager.AppSettings("configfileLocation"))

            Dim zontalkprofiles = ZontalkConfiguration.Profiles
            ' A duplicate ProfileSection makes ToDictionary throw; the catch only logs it, so the
            ' list and combo stay unfilled.
            Dim dctprofiles As Dictionary(Of String, String) = zontalkprofiles.ToDictionary(Function(x) x.ProfileSection, Function(y) y.ProfileName)
            lstProfile.DataSource = dctprofiles.ToList()
            ' Profile names are shown, while SelectedValue yields the section key that
            ' Select_Click reads.
            lstProfile.DisplayMember = "Value"
            lstProfile.ValueMember = "Key"

            If ZontalkConfiguration.profileCount > 0 Then
                lstProfile.SelectedIndex = 0
            End If

            Dim lstapps = ZontalkClientProfileLookups.PlatformInfos.Select(Function(x) x.ApplicationName).Distinct.ToArray
            cboAppName.Items.Clear()
            ' The empty entry at index 0 means no application override.
            cboAppName.Items.Add("")
            If lstapps.Any Then
                cboAppName.Items.AddRange(lstapps.ToArray)
            End If
            cboAppName.SelectedIndex = 0

        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.ToString(), 0, Nothing, -1)
        End Try
    End Sub

    Private Sub Cancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Try
            ' The section is cleared so a cancelled form exposes no chosen profile through
            ' ProfileSection.
            ProfileSection = String.Empty
            Me.Close()
        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.ToString(), 0, Nothing, -1)
        End Try
    End Sub

    Private Sub Select_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSelect.Click
        Try
            Dim cfg As ZontalkProfile = New ZontalkProfile
            ProfileSection = Convert.ToString(lstProfile.SelectedValue)
            ' The file is read again here, so the overrides start from its contents rather than
            ' the state left from load.
            ZontalkConfiguration.ReadConfiguration(ConfigurationManager.AppSettings("configfileLocation"))
            If (cboAppName.Text <> "") Or (txtTid.Text <> "") Then
                If cboAppName.Text <> "" Then
                    ZontalkConfiguration.SetApplicationForProfile(ProfileSection, cboAppName.Text)
                End If
                If txtTid.Text <> "" Then
                    ZontalkConfiguration.SetZontalkTerminalIdForProfile(ProfileSection, txtTid.Text)
                End If
            End If

            cfg = ZontalkConfiguration.GetProfileSection(ProfileSection)

            Dim frm As New frmZontalkStatus(cfg)
            ' ShowDialog blocks, so this form closes only after the status window does.
            frm.ShowDialog()

            Me.Close()
        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.ToString(), 0, Nothing, -1)
        End Try
    End Sub

End Class
