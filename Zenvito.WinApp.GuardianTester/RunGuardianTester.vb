' Reads six settings from the application configuration file and hands them to a GuardianTester
' form, which is then shown modally as the program's entry point.
Imports System.Configuration
Imports System.Windows.Forms
Imports Zenvito.Library.GuardianTester


Module RunGuardianTester

    ''' <summary>
    ''' Windows Forms needs a single-threaded apartment for its dialogs and COM-based controls.
    ''' </summary>
    <STAThread()>
    Sub Main()

        ' The setting must be Boolean or numeric text, or CBool throws InvalidCastException.
        Dim logXml As Boolean = CBool(ConfigurationManager.AppSettings("logXml"))
        Dim outputXmlFileName As String = ConfigurationManager.AppSettings("outputXmlFileName")
        Dim drive As String = ConfigurationManager.AppSettings("defaultdrive")
        Dim opiLogfile As String = ConfigurationManager.AppSettings("opiLogfile")
        Dim opiEndPoint As String = ConfigurationManager.AppSettings("opiEndPoint")
        Dim opiXmlInputText As String = ConfigurationManager.AppSettings("opiXmlInputText")

        Dim form As System.Windows.Forms.Form
        form = New Library.GuardianTester.GuardianTester(drive, logXml, outputXmlFileName, opiLogfile, opiEndPoint, opiXmlInputText)
        ' Blocks until the user closes the dialog.
        form.ShowDialog()
        form.Close()
    End Sub

End Module
