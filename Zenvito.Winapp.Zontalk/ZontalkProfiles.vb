' Lists the connection profiles read from the configuration file named by the "configfileLocation"
' app setting, and lets the user add, modify or delete them. On load, the file is read, the
' profiles are bound to the list by section, and the buttons are enabled to match. Add and Modify
' reuse one ZontalkConfig dialog: each sets its ProfileSection and the shared glProfileId and
' gbProfileSaved, then reloads the list only if the dialog set gbProfileSaved. Delete removes the
' selected section, writes the file back and reloads.
Option Strict Off
Option Explicit On

Imports Zenvito.Library.Common
Imports Zenvito.Library.Zontalk

Public Class ZontalkProfiles

	Public Property ProfileSection() As String
		Get
			Return _ProfileSection
		End Get
		Set(ByVal value As String)
			_ProfileSection = value
		End Set
	End Property
	Private _ProfileSection As String

	Public Property ZontalkConfiguration() As ZontalkConfiguration
		Get
			Return _ZontalkConfiguration
		End Get
		Set(ByVal value As ZontalkConfiguration)
			_ZontalkConfiguration = value
		End Set
	End Property
	Private _ZontalkConfiguration As ZontalkConfiguration

	Public Property ZontalkConfig() As ZontalkConfig
		Get
			Return _ZontalkConfig
		End Get
		Set(ByVal value As ZontalkConfig)
			_ZontalkConfig = value
		End Set
	End Property
	Private _ZontalkConfig As ZontalkConfig

	Public Property ZontalkClientProfileLookups() As ZontalkClientProfileLookups
		Get
			Return _ZontalkClientProfileLookups
		End Get
		Set(ByVal value As ZontalkClientProfileLookups)
			_ZontalkClientProfileLookups = value
		End Set
	End Property
	Private _ZontalkClientProfileLookups As ZontalkClientProfileLookups

	Public Sub New(ByVal section As String, ByVal clientProfileLookups As ZontalkClientProfileLookups)

		InitializeComponent()

		ProfileSection = section

		ZontalkConfiguration = New ZontalkConfiguration()
		' The dialog is built once here and shown repeatedly, so each caller must set its
		' ProfileSection before calling ShowDialog.
		ZontalkConfig = New ZontalkConfig(ProfileSection, clientProfileLookups)
		ZontalkClientProfileLookups = clientProfileLookups

	End Sub

	Private Sub Close_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click
		Try
			Me.Close()
		Catch ex As Exception
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.ToString, 0, Nothing, -1)
		End Try
	End Sub

	Private Sub ZontalkProfiles_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		Try

			FillProfiles()

		Catch ex As Exception
			' Exceptions rethrown by FillProfiles, such as a failure reading the file, are logged
			' here instead of stopping the form from opening.
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.ToString, 0, Nothing, -1)
		End Try
	End Sub

	Private Sub FillProfiles()

		Try

			ZontalkConfiguration.ReadConfiguration(System.Configuration.ConfigurationManager.AppSettings("configfileLocation"))

			' ToDictionary throws if two profiles share the same ProfileSection, which aborts the
			' whole fill.
			Dim dictProfiles = ZontalkConfiguration.Profiles.ToDictionary(
				Function(x) x.ProfileSection,
				Function(y) y.ProfileName
			)

			' Binds key-value pairs so the list shows each ProfileName, while SelectedValue yields
			' the ProfileSection used by Modify and Delete.
			lstProfiles.DataSource = dictProfiles.ToList()
			lstProfiles.DisplayMember = "Value"
			lstProfiles.ValueMember = "Key"

			If lstProfiles.Items.Count > 0 Then
				lstProfiles.SelectedIndex = 0
			End If

			EnableDisableButtons()

		Catch ex As Exception
			Throw ex
		End Try

	End Sub

	Private Sub EnableDisableButtons()

		Try
            ' Add stays available even with no profiles. Modify and Delete act on the selected
            ' item, so they are disabled when the list is empty.
            If lstProfiles.Items.Count > 0 Then
				cmdAdd.Enabled = True
				cmdModify.Enabled = True
				cmdDelete.Enabled = True
			Else
				cmdAdd.Enabled = True
				cmdModify.Enabled = False
				cmdDelete.Enabled = False
			End If
		Catch ex As Exception
			Throw ex
		End Try

	End Sub

	Private Sub Adds_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAdd.Click
		Try

			glProfileId = -1
			' Reset before the dialog opens so that only a save made in this dialog session
			' triggers the reload below.
			gbProfileSaved = False

			ProfileSection = String.Empty
			ZontalkConfig.ProfileSection = ProfileSection
			ZontalkConfig.ShowDialog()

			If gbProfileSaved Then
				FillProfiles()
			End If

		Catch ex As Exception
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.ToString, 0, Nothing, -1)
		End Try
	End Sub

	Private Sub Delete_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdDelete.Click
		Try

			ZontalkConfiguration.DeleteProfileByProfileSection(Convert.ToString(lstProfiles.SelectedValue))
			' Saves right after deleting, so the removal is written to the file without a
			' confirmation step.
			ZontalkConfiguration.SaveConfiguration(System.Configuration.ConfigurationManager.AppSettings("configfileLocation"))
			FillProfiles()

		Catch ex As Exception
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.ToString, 0, Nothing, -1)
		End Try
	End Sub

	Private Sub Modify_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdModify.Click
		Try

            ' Gives the one-based position in the list, so the first profile (index 0) gives 1.
            glProfileId = lstProfiles.SelectedIndex + 1

            gbProfileSaved = False

			ProfileSection = Convert.ToString(lstProfiles.SelectedValue)
			ZontalkConfig.ProfileSection = ProfileSection
			ZontalkConfig.ShowDialog()

			If gbProfileSaved Then
				FillProfiles()
			End If

		Catch ex As Exception
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.ToString, 0, Nothing, -1)
		End Try
	End Sub

End Class
