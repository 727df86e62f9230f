' Main window of the Zontalk client, built with the lookups loaded at startup. Its menu handlers
' open modal dialogs for choosing or editing profiles, passing both dialogs the same lookups
' object. One handler runs a configured profile directly and then empties the file list.
' Exceptions in the load, resize and action handlers are logged rather than raised.
Imports Zenvito.Library.Common
Imports Zenvito.Library.Communications
Imports Zenvito.Library.Zontalk
Public Class ZontalkClient
    ''' <summary>
    ''' Set once by the constructor and passed to both the profile selection and profile editing
    ''' dialogs, so they share the same lookup data.
    ''' </summary>
    Public Property ZontalkClientProfileLookups As ZontalkClientProfileLookups
    Sub New(profileLookups As ZontalkClientProfileLookups)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        '' Add any initialization after the InitializeComponent() call.
        Me.ZontalkClientProfileLookups = profileLookups
    End Sub

    Private Sub ZontalkClient_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Try
            ' Show version details with application title
            Me.Text = Me.Text & " v" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision
        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, ex.ToString)
        End Try
    End Sub

    Private Sub ZontalkClient_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Resize
        Try

            ' Keeps the list a fixed margin inside the form, so an 800 by 600 form gives a 790 by
            ' 550 list.
            Me.lstFiles.Width = Me.Width - 10
            Me.lstFiles.Height = Me.Height - 50
        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, ex.ToString)
        End Try
    End Sub

    Private Sub MnuActionItem_RunZontalkProfile_Click(sender As Object, e As EventArgs) Handles _mnuActionItem_RunZontalkProfile.Click
        Try
            Dim frm As New SelectProfile(String.Empty, ZontalkClientProfileLookups) ' Is used to select which profile to run
            ' Resets the shared profile index in ZontalkClnt to -1 before the dialog opens, so the
            ' dialog does not start from a value left by an earlier run.
            ZontalkClnt.glProfileId = -1
            frm.ShowDialog()

        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, ex.ToString)
        End Try
    End Sub


    Private Sub MnuActionItem_Configuration_Click(sender As Object, e As EventArgs) Handles mnuActionItem_Configuration.Click
        Try
            Dim frm As New ZontalkProfiles(String.Empty, ZontalkClientProfileLookups)
            frm.ShowDialog()
        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, ex.ToString)
        End Try
    End Sub

    Private Sub MnuActionItem_ClearItemsInList_Click(sender As Object, e As EventArgs) Handles _mnuActionItem_ClearItemsInList.Click
        Try
            ' Read the configuration, run the profile at index 4 and clear the content of the list
            Dim cnfg As New ZontalkConfiguration
            Dim profile As ZontalkProfile
            Dim profileRunner As New RunZontalkProfile
            ' Reads the configuration from a fixed folder and runs the profile at index 4 before
            ' emptying the list; if reading or running throws, the list is left unchanged.
            cnfg.ReadConfiguration("c:\sagepay\guardian\config\")
            profile = cnfg.GetProfileByIndex(4)
            profileRunner.RunProfile(profile)
            Me.lstFiles.Items.Clear()

        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, ex.ToString)
        End Try
    End Sub

    ' END OF MNU ACTION

    Private Sub MnuActionItem_Quit_Click(sender As Object, e As EventArgs) Handles _mnuActionItem_Quit.Click
        ' This will quit the Application.
        Me.Close()
    End Sub


    Private Sub MainMenu1_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles MainMenu1.ItemClicked
    End Sub

    Private Sub LstFiles_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstFiles.SelectedIndexChanged
    End Sub
End Class
