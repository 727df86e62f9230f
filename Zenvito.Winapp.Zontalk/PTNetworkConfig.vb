' Dialog for editing the server network settings held in a ZontalkProfile: three address and port
' pairs, a connect timeout and a socket flag tied to the chkNonBlock box. On load the controls are
' cleared and then filled from the profile. OK copies every control back into the profile and
' closes, while Cancel closes without writing anything. Exceptions from load and OK are logged at
' Fatal severity rather than shown to the user.
#Region "Imports"

Imports Zenvito.Library.Zontalk
Imports Zenvito.Library.Common
#End Region

Public Class PTNetworkConfig
	Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
    ''' <summary>
    ''' The profile is stored after InitializeComponent and must be set before the Load event,
    ''' because FillFields reads it there.
    ''' </summary>
    Public Sub New(ByRef profile As ZontalkProfile)
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        Me.Profile = profile
    End Sub
#End Region
#Region "Members"
    Private _Profile As ZontalkProfile
    Public Property Profile() As ZontalkProfile
        Get
            Return _Profile
        End Get
        Set(ByVal Value As ZontalkProfile)
            _Profile = Value
        End Set
    End Property
#End Region

    Private Sub PTNetworkConfig_Load(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles MyBase.Load
        Try
            InitFields()
            FillFields()
        Catch ex As Exception
            ' InitFields and FillFields rethrow their errors so that this single handler logs
            ' them.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fatal, ex.ToString, 0, Nothing, -1)
        End Try
    End Sub

    Private Sub InitFields()
        Try
            txtIP1.Text = ""
            txtIP2.Text = ""
            txtIP3.Text = ""
            txtPort1.Text = ""
            txtPort2.Text = ""
            txtPort3.Text = ""
            txtConnTimeout.Text = ""
            chkNonBlock.CheckState = System.Windows.Forms.CheckState.Unchecked
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Sub FillFields()
        Try
            txtIP1.Text = Profile.ServerIPAddress
            txtIP2.Text = Profile.ServerIPAddress2
            txtIP3.Text = Profile.ServerIPAddress3
            ' A port of 0 is shown as an empty box, so 0 gives "" and 8080 gives "8080".
            txtPort1.Text = If(Profile.ServerPortNo = 0, String.Empty, Profile.ServerPortNo.ToString)
            txtPort2.Text = If(Profile.ServerPortNo2 = 0, String.Empty, Profile.ServerPortNo2.ToString)
            txtPort3.Text = If(Profile.ServerPortNo3 = 0, String.Empty, Profile.ServerPortNo3.ToString)
            txtConnTimeout.Text = Profile.ServerConnectTimeout.ToString
            ' The checkbox takes its state straight from ServerBlockedSocket.
            chkNonBlock.Checked = Profile.ServerBlockedSocket
            ' InitFields already left the box Unchecked, so a False profile value fires no
            ' CheckStateChanged event. This explicit call makes sure the timeout box is cleared
            ' and disabled in that case too.
            ChkNonBlock_CheckStateChanged(chkNonBlock, New System.EventArgs)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Sub OK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Try
            Profile.ServerIPAddress = txtIP1.Text
            Profile.ServerIPAddress2 = txtIP2.Text
            Profile.ServerIPAddress3 = txtIP3.Text
            Profile.ServerPortNo = ZenvitoString.Str2Lng(txtPort1.Text)
            Profile.ServerPortNo2 = ZenvitoString.Str2Lng(txtPort2.Text)
            Profile.ServerPortNo3 = ZenvitoString.Str2Lng(txtPort3.Text)
            Profile.ServerConnectTimeout = ZenvitoString.Str2Lng(txtConnTimeout.Text)
            ' Assignments run in order, so an exception partway through leaves the earlier fields
            ' already written to the profile.
            Profile.ServerBlockedSocket = chkNonBlock.Checked
            Close()
        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fatal, ex.ToString, 0, Nothing, -1)
            ' The dialog closes even after a failure, once the error is logged.
            Close()
        End Try
    End Sub

    Private Sub PTNetworkConfig_FormClosed(ByVal eventSender As Object, ByVal eventArgs As FormClosedEventArgs) Handles MyBase.FormClosed
    End Sub

    Private Sub Cancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Close()
    End Sub

    Private Sub TxtConnTimeout_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtConnTimeout.KeyPress
        ' Setting Handled to True swallows the key, so only digits and control keys such as
        ' Backspace reach the box.
        eventArgs.Handled = Not (Char.IsDigit(eventArgs.KeyChar) OrElse Char.IsControl(eventArgs.KeyChar))
    End Sub

    Private Sub TxtPort1_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtPort1.KeyPress
        eventArgs.Handled = Not (Char.IsDigit(eventArgs.KeyChar) OrElse Char.IsControl(eventArgs.KeyChar))
    End Sub

    Private Sub TxtPort2_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtPort2.KeyPress
        eventArgs.Handled = Not (Char.IsDigit(eventArgs.KeyChar) OrElse Char.IsControl(eventArgs.KeyChar))
    End Sub

    Private Sub TxtPort3_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtPort3.KeyPress
        eventArgs.Handled = Not (Char.IsDigit(eventArgs.KeyChar) OrElse Char.IsControl(eventArgs.KeyChar))
    End Sub

    Private Sub ChkNonBlock_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkNonBlock.CheckStateChanged
        If Me.chkNonBlock.CheckState = System.Windows.Forms.CheckState.Checked Then
            Me.txtConnTimeout.Enabled = True
        Else
            ' Unchecking erases the timeout text, so OK then saves whatever Str2Lng returns for an
            ' empty string.
            Me.txtConnTimeout.Text = String.Empty
            Me.txtConnTimeout.Enabled = False
        End If
    End Sub

End Class
