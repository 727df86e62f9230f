Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Xml
Imports Xunit
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.GuardianTester

''' <summary>
''' The Guardian service as the tester's users run it beside the till: 027's GuardianServer on
''' loopback (simulator on), configured by a copy of the shipped GuardianConfig.xml on free ports.
''' The client hooks read the drive C:\ (the self-service form c:\): here folders of that name in
''' the working folder, which the fixture sets for its tests.
''' </summary>
Public Class GuardianServiceFixture
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "guardiantester-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Drive As String = Path.Combine(Folder, "C:") & Path.DirectorySeparatorChar
    Public ReadOnly OpiPort As Integer = FreePort()
    Private ReadOnly _server As Zenvito.Library.GuardianServer.GuardianServer
    Private ReadOnly _previousFolder As String = Environment.CurrentDirectory

    Public Sub New()
        Dim serverPort As Integer = FreePort()
        Dim devicePort As Integer = FreePort()
        For Each driveName As String In {"C:", "c:"}
            Dim config As String = Path.Combine(Folder, driveName, "norsato", "guardian", "config")
            Directory.CreateDirectory(config)
            For Each name As String In {"receipts", "reports", "logfiles"}
                Directory.CreateDirectory(Path.Combine(Folder, driveName, "norsato", "guardian", name))
            Next
            For Each file As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "norsato", "guardian", "config"))
                IO.File.Copy(file, Path.Combine(config, Path.GetFileName(file)))
            Next
            Dim doc As New XmlDocument
            doc.Load(Path.Combine(config, "GuardianConfig.xml"))
            Dim schemas As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schemas")
            For Each setting As String() In {({"ServerConfig/ListenerPort", CStr(serverPort)}), ({"ServerConfig/DeviceRequestPort", CStr(devicePort)}),
                    ({"ClientConfig/ServerPort", CStr(serverPort)}), ({"ClientConfig/ListenerPort", CStr(devicePort)}),
                    ({"ServerConfig/XsdLocation", schemas}), ({"ClientConfig/XsdLocation", schemas}),
                    ({"ServerConfig/LogFileLocation", Folder & Path.DirectorySeparatorChar}), ({"ClientConfig/LogFileLocation", Folder & Path.DirectorySeparatorChar}),
                    ({"ServerConfig/Prefix", "http://127.0.0.1:" & OpiPort & "/"})}
                doc.SelectSingleNode("/GuardianConfig/" & setting(0)).InnerText = setting(1)
            Next
            doc.Save(Path.Combine(config, "GuardianConfig.xml"))
        Next
        Environment.CurrentDirectory = Folder

        Dim guardianConfig As GuardianConfig = Nothing
        GuardianConfigConstants.LoadGuardianConfig(guardianConfig, Drive)
        guardianConfig.AdminConfig.DefaultDrive = Drive
        _server = New Zenvito.Library.GuardianServer.GuardianServer(guardianConfig)
        _server.StartTCPListener()
    End Sub

    Public Function TestCase(name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestCases", name)
    End Function

    Private Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _server.StopTCPListener()
        Environment.CurrentDirectory = _previousFolder
        Console.WriteLine(Folder) 'Directory.Delete(Folder, True)
    End Sub
End Class

''' <summary>
''' Answers each message box that opens while it runs (Yes, or OK) and keeps its text, as the
''' operator would; a WinForms timer, so it runs inside the boxes' modal loops.
''' </summary>
Friend Class MessageBoxAnswerer
    Implements IDisposable

    Public ReadOnly Messages As New List(Of String)
    ''' <summary>What is typed into an input box.</summary>
    Public Entry As String = ""
    Private ReadOnly _dialog As Action(Of Form)
    Private WithEvents _timer As New Timer With {.Interval = 50}

    ''' <param name="dialog">Fills and closes any other dialog that opens.</param>
    Public Sub New(Optional dialog As Action(Of Form) = Nothing)
        _dialog = dialog
        _timer.Start()
    End Sub

    Private Sub Answer(sender As Object, e As EventArgs) Handles _timer.Tick
        For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList()
            If box.GetType().Name = "MessageBoxForm" Then
                Messages.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                box.DialogResult = DialogResult.Yes
            ElseIf box.GetType() Is GetType(Form) Then
                ' Visual Basic's InputBox
                Messages.Add(box.Controls.OfType(Of Label)().First().Text)
                box.Controls.OfType(Of TextBox)().First().Text = Entry
                box.DialogResult = DialogResult.OK
            ElseIf _dialog IsNot Nothing Then
                _dialog(box)
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Dispose()
    End Sub
End Class

' Each job of the Guardian tester's forms (002), driven through the form's own handler as its
' button would, against the Guardian server on loopback. Run with DISPLAY set (Xvfb).
Public Class GuardianTesterTests
    Implements IClassFixture(Of GuardianServiceFixture)

    Private ReadOnly _service As GuardianServiceFixture

    Public Sub New(service As GuardianServiceFixture)
        _service = service
    End Sub

    Friend Shared Function Find(Of T As Control)(form As Form, name As String) As T
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    Friend Shared Sub Click(form As Form, handler As String)
        form.GetType().GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {form, EventArgs.Empty})
    End Sub

    <Fact>
    Public Sub IfsfTesterSellsFuelProductsAnsweringThePrompts()
        Dim log As String = Path.Combine(_service.Folder, "ifsf.xml")
        Using form As New IFSFTester, answerer As New MessageBoxAnswerer(AddressOf AddProduct)
            form.InitialiseClassVariables(True, log)
            form.Show()
            Click(form, "cmdAddProduct_Click")
            Click(form, "cmdCalc_Click")
            Find(Of TextBox)(form, "txtTestCaseId").Text = _service.TestCase("Approve.xml")
            Click(form, "cmdProcess_Click")
            Dim results As String = String.Join("|", Find(Of ListBox)(form, "lstResults").Items.Cast(Of String))
            Console.WriteLine(results)
            Console.WriteLine(String.Join("|", answerer.Messages))
            Assert.Contains("=AUTHORISED", results)
            Assert.Contains("TransactionAmount      =1250", results)
        End Using
    End Sub

    ''' <summary>The fuel product dialog: product 1, 12.50 for 10 litres.</summary>
    Private Shared Sub AddProduct(dialog As Form)
        Find(Of TextBox)(dialog, "txtProd").Text = "1"
        Find(Of TextBox)(dialog, "txtAmount").Text = "1250"
        Find(Of TextBox)(dialog, "txtLitres").Text = "1000"
        Click(dialog, "cmdOK_Click")
    End Sub

    <Fact>
    Public Sub IfsfTesterVoidsAndReports()
        Using form As New IFSFTester, answerer As New MessageBoxAnswerer With {.Entry = "1"}
            form.Show()
            Find(Of TextBox)(form, "txtAmount").Text = "500"
            Find(Of TextBox)(form, "txtTestCaseId").Text = _service.TestCase("Approve.xml")
            Click(form, "cmdProcess_Click")
            Click(form, "cmdVoidTransaction_Click")
            Click(form, "cmdXReport_Click")
            Console.WriteLine(String.Join("|", answerer.Messages))
            Assert.Contains("Transaction successfully voided", answerer.Messages)
            Assert.Contains("X-Report successfully created", answerer.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub SelfServiceStartsEnquiresAuthorisesAndAccepts()
        Using form As New frmSelfService, answerer As New MessageBoxAnswerer
            form.Show()
            Find(Of TextBox)(form, "txtAmount").Text = "1250"
            Click(form, "cmdProcess_Click")
            Click(form, "cmdAccept_Click")
            Dim results As String = String.Join("|", Find(Of ListBox)(form, "lstResults").Items.Cast(Of String))
            Console.WriteLine(results)
            Console.WriteLine(String.Join("|", answerer.Messages))
            Assert.Contains("=AUTHORISED", results)
        End Using
    End Sub

    <Fact>
    Public Sub CustomerValidationValidates()
        Using form As New CustomerValidation, answerer As New MessageBoxAnswerer
            form.Show()
            Find(Of TextBox)(form, "txtPostCode").Text = "AB1 2CD"
            Click(form, "cmdValidate_Click")
            Console.WriteLine(String.Join("|", answerer.Messages))
            Assert.Contains("Customer Validated=True", answerer.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub ProcessingRefusesAnEmptyAmount()
        Using form As New GuardianTester(_service.Drive), answerer As New MessageBoxAnswerer
            form.Show()
            Click(form, "cmdPayByCard_Click")
            Assert.Equal({"Amount not specified"}, answerer.Messages)
            Assert.Empty(Find(Of ListBox)(form, "lstResults").Items)
        End Using
    End Sub

    <Fact>
    Public Sub IfsfTesterProcessesASaleAnsweringItsPrompts()
        Dim log As String = Path.Combine(_service.Folder, "ifsf.xml")
        Using form As New IFSFTester, answerer As New MessageBoxAnswerer
            form.InitialiseClassVariables(True, log)
            form.Show()
            Find(Of TextBox)(form, "txtAmount").Text = "1250"
            Find(Of TextBox)(form, "txtTestCaseId").Text = _service.TestCase("Approve.xml")
            Click(form, "cmdProcess_Click")
            Dim results As String = String.Join("|", Find(Of ListBox)(form, "lstResults").Items.Cast(Of String))
            Console.WriteLine(results)
            Console.WriteLine(String.Join("|", answerer.Messages))
            Assert.Contains("=AUTHORISED", results)
        End Using
    End Sub

End Class
