' Lets the user pick a task from a combo box and exposes the choice through Task and
' FormCancelled, which the caller reads after the form closes.
Imports Zenvito.Library.GuardianClient

Friend Class frmSelectTask
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Nothing gives the enum's zero value, so closing the window without either button leaves Task
    ''' at zero and FormCancelled False.
    ''' </summary>
    Private _task As RunTaskHook.GUARDIAN_TASKTYPE = Nothing
    Private _formCancelled As Boolean = False

    Private Sub frmSelectTask_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        cboTask.Items.Add("Upload offline transactions")
        cboTask.Items.Add("TMS call")
        cboTask.Items.Add("Close Batch")
        ' Preselecting the first item keeps SelectedIndex from being -1 when OK is clicked.
        cboTask.SelectedIndex = 0

    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        _formCancelled = True
        Me.Close()
    End Sub
    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        ' The combo position is cast straight to the enum, so items must stay in the order of the
        ' enum's values.
        _task = CType(cboTask.SelectedIndex, RunTaskHook.GUARDIAN_TASKTYPE)
        Me.Close()
    End Sub

    Public ReadOnly Property Task() As RunTaskHook.GUARDIAN_TASKTYPE
        Get
            Return _task
        End Get
    End Property

    Public ReadOnly Property FormCancelled() As Boolean
        Get
            Return _formCancelled
        End Get
    End Property


End Class
