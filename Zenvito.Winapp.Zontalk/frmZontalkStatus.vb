' Runs one Zontalk profile and shows its progress in a status form. Load clears and disables the
' three text fields, sets the title and enables tmrStart. On its first tick, tmrStart_Tick starts
' tmrUpdate at 100 ms and calls RunProfile, then reports the result in a message box and closes
' the form. tmrUpdate_Tick copies the runner's status, file name and size into the fields and
' scales the file position onto the progress bar. Command1 asks the same runner to cancel.
Imports Zenvito.Library.Common
Imports Zenvito.Library.Communications
Imports Zenvito.Library.Zontalk

Public Class frmZontalkStatus
	'****************************************************************************
	' Description: Download Zontalk Profile Status
    '****************************************************************************

	Private _blockUnload As Boolean
	Private _filesDownloaded As Integer
	''' <summary>
	''' The constructor replaces this instance with the profile passed in.
	''' </summary>
	Private _zontalkProfile As New ZontalkProfile
	''' <summary>
	''' The one runner used by tmrStart_Tick, tmrUpdate_Tick and Command1_Click, so the update and
	''' cancel handlers work on the run that tmrStart_Tick started.
	''' </summary>
	Private _runZontalkProfile As New RunZontalkProfile

	'**************************************************************************************************
	'*  Description: CONSTRUCTOR
	'**************************************************************************************************
	Public Sub New(ByVal zontalkProfile As ZontalkProfile)
		MyBase.New()

		' Load uses this profile's name for the caption, and tmrStart_Tick passes it to
		' RunProfile.
		_zontalkProfile = zontalkProfile

		'This call is required by the Windows Form Designer.
		InitializeComponent()

	End Sub

	Private Sub Command1_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command1.Click
		Dim message As String

		Try
			' Any exception is only logged and the form stays open.
			_runZontalkProfile.CancelRunProfile()

		Catch ex As Exception

			message = ex.ToString
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, message, 0, Nothing, -1)
		End Try

	End Sub

	Private Sub frmZontalkStatus_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		Dim message As String

		Try
			_blockUnload = False

			_txtZontalk_0.Text = ""
			_txtZontalk_2.Text = ""
			_txtZontalk_3.Text = ""

			Me.Text = "Running Profile [" & _zontalkProfile.ProfileName & "]"

			' The fields display status only, so the user cannot edit them.
			ZontalkCommon.gEnableDisableField(False, _txtZontalk_0)
			ZontalkCommon.gEnableDisableField(False, _txtZontalk_2)
			ZontalkCommon.gEnableDisableField(False, _txtZontalk_3)

			' The run is not started here, so Load can return first and the run begins on a later
			' timer tick.
			tmrStart.Enabled = True

		Catch ex As Exception

			message = ex.ToString
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, message, 0, Nothing, -1)
		End Try

	End Sub


    Private Sub tmrUpdate_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tmrUpdate.Tick
        Dim message As String

        Try
            _txtZontalk_0.Text = _runZontalkProfile.StatusMessage
            _txtZontalk_2.Text = _runZontalkProfile.CurrentFile
            _txtZontalk_3.Text = _runZontalkProfile.CurrentFileSize

            ' The bar's range is 0 to 100, so its value is the percentage of the current file's
            ' position against its size.
            UpdateProgressBar(ProgressBar1, 0, 100, _runZontalkProfile.CurrentFilePosition, _runZontalkProfile.CurrentFileSize)

        Catch ex As Exception

            message = ex.ToString
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, message, 0, Nothing, -1)
        End Try

    End Sub

    ' Set the value for the progress bar.
    Private Sub UpdateProgressBar(ByRef brProgress As Object, ByVal lMin As Integer, ByVal lMax As Integer, ByVal lCurrentValue As Integer, ByVal lMaxValue As Integer)
        Dim message As String

        Try
            ' Set the minimum and maximum value the progress bar can take.
            brProgress.Minimum = lMin
            brProgress.Maximum = lMax

            ' Ensure that the current value is less than its maximum value.
            If (lMaxValue > 0 And lCurrentValue / lMaxValue * lMax <= lMax) Then
                ' Set the position value of the progress bar.
                brProgress.Value = lCurrentValue / lMaxValue * lMax
            End If

        Catch ex As Exception

            message = ex.ToString
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, message, 0, Nothing, -1)
        End Try

    End Sub

    Private Sub tmrStart_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tmrStart.Tick
		Dim message As String

		'Disable the timer.
		Try
			' The timer is turned off first so that the profile is started on one tick only.
			tmrStart.Enabled = False

			_blockUnload = True

			'Set the interval until update of the "Files downloaded" text field.
			tmrUpdate.Interval = 100
			tmrUpdate.Enabled = True

			_filesDownloaded = 0

			' Each result has its own message. Any other value shows nothing before the form
			' closes.
			Select Case _runZontalkProfile.RunProfile(_zontalkProfile)

				Case ZontalkCommon.enumeratorRun.Completed
					MsgBox("Run Zontalk Profile completed successfully", MsgBoxStyle.Information)

				Case ZontalkCommon.enumeratorRun.Failed
					MsgBox("Run Zontalk Profile failed." & vbCrLf & _runZontalkProfile.ErrorInformation.ErrorMessage, MsgBoxStyle.Exclamation)

				Case ZontalkCommon.enumeratorRun.Cancelled
					MsgBox("Run Zontalk Profile cancelled by user", MsgBoxStyle.Information)

				Case ZontalkCommon.enumeratorRun.InvalidApplication
					MsgBox("Applicaton is not two byte header compliant", MsgBoxStyle.Information)

			End Select

		Catch ex As Exception

			message = ex.ToString
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, message, 0, Nothing, -1)
            ' If RunProfile throws, the exception is logged with no message box.
            _blockUnload = False
        End Try

        ' This call is outside the Try, so the form closes whether the run returned a result or
        ' threw.
        Me.Close()
    End Sub


    Private Sub frmZontalkStatus_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

    End Sub

    Private Sub _txtZontalk_3_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _txtZontalk_3.TextChanged

    End Sub

    Private Sub Label5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label5.Click

    End Sub
End Class
