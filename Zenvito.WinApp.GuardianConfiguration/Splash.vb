Imports System.Reflection

Public Class Splash

    ''' <summary>
    ''' Fills the label and logo when the form loads, before it is first shown.
    ''' </summary>
    Private Sub Splash_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        SplashLabel.Text = "Guardian " & vbCrLf & vbCrLf
        ' Appends the running assembly's version number below the title line and blank line.
        SplashLabel.Text &= System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString

        PictureBox1.Image = My.Resources.Lorberio_primary_logo_Color_570

    End Sub

End Class
