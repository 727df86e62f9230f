''' <summary>
''' Lets the user pick one of four TMS request types from a combo box and shows a description of the
''' highlighted type. On confirm it stores the combo index in TMSType and closes. On Cancel it
''' stores -1. Load fills the combo and selects the first item so a description is visible from the
''' start. The caller reads TMSType after the form has closed.
''' </summary>
Public Class TMSForm

#Region "Interface"

    ''' <summary>
    ''' Holds 0 to 3 for the chosen combo index, or -1 after Cancel. Closing the form any other way
    ''' leaves the value as it was, which is -1 unless it was set.
    ''' </summary>
    Private _tmsType As Integer = -1

    Public Property TMSType() As Integer
        Get
            Return _tmsType
        End Get
        Set(ByVal value As Integer)
            _tmsType = value
        End Set
    End Property

#End Region

#Region "Menu and Toolbar Events"

    Private Sub btnTMS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTMS.Click
        ' The value is the position in the order Load adds the items, so reordering or inserting
        ' items changes what each returned number means to callers.
        _tmsType = cboTmsType.SelectedIndex
        Close()
    End Sub

#End Region

#Region "Control Events"

    Private Sub cboTmsType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboTmsType.SelectedIndexChanged
        ' Clearing first leaves the label empty for any index outside 0 to 3, such as -1 when no
        ' item is selected.
        lblDesc.Text = ""
        Select Case cboTmsType.SelectedIndex
            Case 0 'Standard TMS Call
                lblDesc.Text = "If ped already has an application on board, a check will be made with Sage Pay server to check if there are any updates for the ped. If ped has no application on board then a full application download to the ped will be performed."
            Case 1 'Force full download to ped
                lblDesc.Text = "If there is an application on board the ped and if the application is at a minimum version then this option will force a full application download to the ped."
            Case 2 'Upload log files from ped
                lblDesc.Text = "If there is an application on board the ped and if the application is at a minimum version then this option will force the ped to upload it's log files to Sage Pay server."
            Case 3 'Force full TMS enquiry
                lblDesc.Text = "A full application download to the ped will be performed."
        End Select

    End Sub

#End Region

#Region "Private Procedures"

    Private Sub TMSForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Clearing keeps the list at exactly these four entries, replacing any items set up
        ' beforehand.
        cboTmsType.Items.Clear()
        cboTmsType.Items.Add("Standard TMS Call")
        cboTmsType.Items.Add("Force full download to ped")
        cboTmsType.Items.Add("Upload log files from ped")
        cboTmsType.Items.Add("Force full TMS enquiry")
        cboTmsType.SelectedIndex = 0
        ' Calling the handler directly shows the description for item 0 when the form first
        ' appears; if the event already ran, the same text is just written again.
        cboTmsType_SelectedIndexChanged(sender, e)
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' This overwrites any value set earlier through TMSType, so a caller always sees -1 after
        ' Cancel.
        _tmsType = -1
        Me.Close()
    End Sub
#End Region

End Class
