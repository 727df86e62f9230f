Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml
Imports Xunit
Imports Zenvito.WinApp.GuardianConfiguration

' The configuration program's main form runs in an AppDomain of its own whose app.config points
' defaultdrive at a temp folder holding the shipped configuration; a timer answers each dialog with
' OK and notes its type. Run with DISPLAY set (Xvfb).
Public Class GuardianConfigurationAppTests

    ''' <summary>
    ''' Builds a fresh drive root under the temp folder, ending in a directory separator, so runs
    ''' never share files. It creates the config and logfiles folders and copies in the shipped
    ''' configuration, so every test starts from the same files.
    ''' </summary>
    Private Shared Function NewDrive() As String
        Dim drive As String = Path.Combine(Path.GetTempPath(), "zt019-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Dim configFolder As String = Path.Combine(drive, "norsato", "guardian", "config")
        Directory.CreateDirectory(configFolder)
        Directory.CreateDirectory(Path.Combine(drive, "norsato", "guardian", "logfiles"))
        ' Only files directly in the shipped folder are copied, not subfolders. File.Copy would
        ' throw if a target existed, but the folder was created just above, so no name can clash.
        For Each shipped As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "norsato", "guardian", "config"))
            File.Copy(shipped, Path.Combine(configFolder, Path.GetFileName(shipped)))
        Next
        Return drive
    End Function

    Private Shared Function ConfigFile(drive As String, name As String) As String
        Return Path.Combine(drive, "norsato", "guardian", "config", name)
    End Function

    ''' <summary>
    ''' Throws if the log has not been created yet, which is why the polling loop checks File.Exists
    ''' before calling this.
    ''' </summary>
    Private Shared Function Log(drive As String) As String
        Return File.ReadAllText(Path.Combine(drive, "norsato", "guardian", "logfiles", "GuardianConfiguration.log"))
    End Function

    ''' <summary>Runs scenario in a domain whose defaultdrive is drive; returns what it reports.</summary>
    Private Shared Function RunForm(drive As String, scenario As CrossAppDomainDelegate) As String
        ' The app.config sits in the drive root, so a scenario can recover the drive as the folder
        ' of its domain's configuration file.
        Dim config As String = Path.Combine(drive, "app.config")
        File.WriteAllText(config, "<configuration><appSettings><add key=""defaultdrive"" value=""" & drive & """/></appSettings></configuration>")
        ' The new domain loads assemblies from the test's own base directory, but reads its
        ' appSettings from the file just written. The form therefore sees this drive as
        ' defaultdrive.
        Dim domain As AppDomain = AppDomain.CreateDomain("019", Nothing, New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, .ConfigurationFile = config})
        Try
            ' The scenario runs inside the new domain, so the shared fields _form and _dialogs
            ' belong to that domain and start empty on each run. Only plain strings come back,
            ' through the domain's data slot.
            domain.DoCallBack(scenario)
            Return CStr(domain.GetData("report"))
        Finally
            ' The domain is unloaded even when the scenario throws, and the exception still
            ' reaches the test.
            AppDomain.Unload(domain)
        End Try
    End Function

    ' Inside the form's domain: the open form, its grid objects, its buttons, the dialogs answered.
    Private Shared _form As MainGuardianConfiguration
    ''' <summary>
    ''' Holds the type name of each dialog the timer answered, in order. Scenarios clear it between
    ''' Finish clicks so each attempt can be checked on its own.
    ''' </summary>
    Private Shared _dialogs As List(Of String)

    Private Shared Sub OpenForm()
        _dialogs = New List(Of String)
        _form = New MainGuardianConfiguration
        ' This is a Windows Forms timer, so it ticks only while a message loop pumps. No
        ' Application.Run is active here, so ticks arrive during the modal loops of dialogs opened
        ' from the form. Setting DialogResult then ends each dialog as if OK were pressed.
        Dim answer As New Timer With {.Interval = 100}
        AddHandler answer.Tick, Sub()
                                    ' The list is copied with ToArray before the loop, because
                                    ' closing a dialog removes it from Application.OpenForms while
                                    ' it is being enumerated.
                                    For Each dialog As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot _form).ToArray()
                                        _dialogs.Add(dialog.GetType().Name)
                                        dialog.DialogResult = DialogResult.OK
                                    Next
                                End Sub
        answer.Start()
        _form.Show()
    End Sub

    ''' <summary>
    ''' Searches all nested controls for the first one with this name, and throws if there is none.
    ''' It returns the object the PropertyGrid edits, so setting its properties changes the values
    ''' the form later saves, without going through the grid's UI.
    ''' </summary>
    Private Shared Function Grid(Of T)(name As String) As T
        Return DirectCast(DirectCast(_form.Controls.Find(name, True)(0), PropertyGrid).SelectedObject, T)
    End Function

    Private Shared Sub Click(name As String)
        ' Acts like a user click. Any modal dialog it opens is answered by the timer, so the call
        ' returns only after those dialogs have closed.
        DirectCast(_form.Controls.Find(name, True)(0), Button).PerformClick()
    End Sub

    Private Shared Sub Report(text As String)
        ' The report has the form "text|dialog names|form visible". Tests split it on "|", so the
        ' text itself must not contain "|", and scenarios join their own parts with ";" instead.
        AppDomain.CurrentDomain.SetData("report", text & "|" & String.Join(",", _dialogs) & "|" & _form.Visible)
    End Sub

    <Fact>
    Public Sub TheProgramStartsWithItsSplashOnTheShippedConfiguration()
        Dim drive As String = NewDrive()
        Dim folder As String = Path.Combine(drive, "bin")
        Directory.CreateDirectory(folder)
        Dim exe As String = Path.Combine(folder, "Zenvito.WinApp.GuardianConfiguration.exe")
        ' Runs the real program in a separate process. It uses a copy of the form's assembly,
        ' placed next to a matching .config that sets defaultdrive.
        File.Copy(GetType(MainGuardianConfiguration).Assembly.Location, exe)
        File.WriteAllText(exe & ".config", "<configuration><appSettings><add key=""defaultdrive"" value=""" & drive & """/></appSettings></configuration>")
        Dim start As New ProcessStartInfo("mono", """" & exe & """") With {.UseShellExecute = False}
        ' MONO_PATH lets the copied program find its dependencies in the test's base directory.
        start.EnvironmentVariables("MONO_PATH") = AppDomain.CurrentDomain.BaseDirectory
        Using program As Process = Process.Start(start)
            Dim deadline As DateTime = DateTime.Now.AddSeconds(60)
            Dim logFile As String = Path.Combine(drive, "norsato", "guardian", "logfiles", "GuardianConfiguration.log")
            ' Polls every 200 ms until the log holds the end-of-initialisation line, the 60-second
            ' deadline passes, or the program exits. Whichever comes first ends the wait.
            While Not (File.Exists(logFile) AndAlso Log(drive).Contains("Finished initilisation")) AndAlso DateTime.Now < deadline AndAlso Not program.HasExited
                Threading.Thread.Sleep(200)
            End While
            ' The program would otherwise keep waiting for a user, so it is killed once the wait
            ' ends. Disposing the Process alone would not stop it.
            If Not program.HasExited Then program.Kill()
        End Using
        Assert.Contains("Config File Loaded", Log(drive))
        Assert.Contains("Finished initilisation of config file and screen", Log(drive))
    End Sub

    Private Shared Sub EditAndFinish()
        OpenForm()
        Grid(Of CustomGeneralConfig)("GeneralConfig").MerchantName = "Corner Shop"
        Grid(Of CustomServerConfig)("ServerConfig").ChipAndPinPort = "20019"
        Click("btnOk")
        ' Reporting after the click lets report(2) show whether Finish closed the window.
        Report("")
    End Sub

    <Fact>
    Public Sub FinishWritesGuardianConfigPrClientConfigAndTheTmsScript()
        Dim drive As String = NewDrive()
        ' report(1) being exactly "TMSForm" means the TMS dialog was the only dialog shown during
        ' Finish.
        Dim report() As String = RunForm(drive, AddressOf EditAndFinish).Split("|"c)

        ' Fully Integrated: the TMS call dialog is shown, then the window closes.
        Assert.Equal("TMSForm", report(1))
        Assert.Equal("False", report(2))
        Dim config As String = File.ReadAllText(ConfigFile(drive, "GuardianConfig.xml"))
        Assert.Contains("<MerchantName>Corner Shop</MerchantName>", config)
        Assert.Contains("<ChipAndPinPort>20019</ChipAndPinPort>", config)
        Dim prClient As New XmlDocument
        prClient.Load(ConfigFile(drive, "PrClientConfig.xml"))
        ' The ChipAndPinPort typed into the server grid, 20019, also has to reach
        ' PrClientConfig.xml as the SmartManager port.
        Assert.Equal("20019", prClient.SelectSingleNode("PRCLIENTCONFIGURATION/SMARTMANAGER/PortNo").InnerText)
        Assert.Equal("0", prClient.SelectSingleNode("PRCLIENTCONFIGURATION/OPERATINGMODE/Mode").InnerText)
        Assert.Contains("Const PRMERCHANTID=""1001""", File.ReadAllText(ConfigFile(drive, "tmscall.vbs")))
        ' The VX820's download server comes from TmsConfig.xml.
        Dim zontalkIni As String = File.ReadAllText(ConfigFile(drive, "ZontalkClient.ini"))
        Assert.Contains("PlatformName=O3750", zontalkIni)
        Assert.Contains("ServerPortNo1=4545", zontalkIni)
    End Sub

    ''' <summary>
    ''' Three Finish attempts are made on the same open form, which only works because the first two
    ''' leave it open. The dialogs from the first attempt are saved before the list is cleared.
    ''' </summary>
    Private Shared Sub BreakTheRulesThenMendThem()
        OpenForm()
        Dim server = Grid(Of CustomServerConfig)("ServerConfig")
        Dim client = Grid(Of CustomClientConfig)("ClientConfig")
        server.GratuityPromptTypeOption = "3 - Preauth gratuity with percent"
        server.GratuityPromptTypePercentageValues = "10:15"
        Click("btnOk")
        Dim refused As String = String.Join(",", _dialogs)

        server.GratuityPromptTypePercentageValues = "10:12.5:15"
        client.DisplaySize = "Specify width and height twip values"
        client.HeightType = "Enter height"
        client.Height = 100
        client.StartupPosition = "Enter left and top twip values"
        client.LeftTwips = -1
        _dialogs.Clear()
        Click("btnOk")
        ' A CrossAppDomainDelegate takes no arguments, so the drive is recovered from the path of
        ' this domain's app.config.
        Dim drive As String = Path.GetDirectoryName(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
        ' The result is "dialog names;True or False", where False means the new percentages have
        ' not reached PrClientConfig.xml yet.
        Dim cancelled As String = String.Join(",", _dialogs) & ";" & File.ReadAllText(ConfigFile(drive, "PrClientConfig.xml")).Contains("10:12.5:15")

        client.LeftTwips = 0
        _dialogs.Clear()
        Click("btnOk")
        ' report(0) becomes "refused;second dialogs;written flag". For example,
        ' "MessageBoxForm;MessageBoxForm,MessageBoxForm;False" splits on ";" into the three values
        ' asserted below.
        Report(refused & ";" & cancelled)
    End Sub

    <Fact>
    Public Sub FinishRefusesBadGratuityPercentagesAndOffScreenPositionsAndRaisesASmallHeight()
        Dim drive As String = NewDrive()
        Dim report() As String = RunForm(drive, AddressOf BreakTheRulesThenMendThem).Split("|"c)
        Dim logText As String = Log(drive)

        ' Two percentages instead of three: one message, nothing written, the form stays open.
        Assert.Equal("MessageBoxForm", report(0).Split(";"c)(0))
        Assert.Contains("Invalid GratuityPromptTypePercentValues [10:15]", logText)
        ' A height under the minimum is raised when accepted; a left position off the screen cancels.
        Assert.Equal("MessageBoxForm,MessageBoxForm", report(0).Split(";"c)(1))
        Assert.Contains("Min Height [565]", logText)
        Assert.Contains("Save has been Cancelled", logText)
        ' The cancelled save wrote nothing; the saved one writes PrClientConfig.xml too.
        Assert.Equal("False", report(0).Split(";"c)(2))
        Assert.Contains(">10:12.5:15<", File.ReadAllText(ConfigFile(drive, "PrClientConfig.xml")))
        ' Mended, the third Finish saves and closes.
        Assert.Equal("False", report(2))
        Dim config As String = File.ReadAllText(ConfigFile(drive, "GuardianConfig.xml"))
        Assert.Contains("<GratuityPromptTypePercentValues>10:12.5:15</GratuityPromptTypePercentValues>", config)
        ' The entered height of 100 comes back as the minimum of 565 named in the log.
        Assert.Contains("<AddInHeight>565</AddInHeight>", config)
        Assert.Contains("<StartUpPosition>5</StartUpPosition>", config)
    End Sub

    ''' <summary>
    ''' Reads every displayed value through the grid objects' properties, which is the text the
    ''' grids show, before any Finish. It then saves them unchanged.
    ''' </summary>
    Private Shared Sub ReadTheGridsAndFinish()
        OpenForm()
        Dim general = Grid(Of CustomGeneralConfig)("GeneralConfig")
        Dim server = Grid(Of CustomServerConfig)("ServerConfig")
        Dim client = Grid(Of CustomClientConfig)("ClientConfig")
        Dim tms = Grid(Of CustomTMSConfig)("TMSConfig")
        ' Changing tab applies the integration type: Direct locks the IFSF rows.
        DirectCast(_form.Controls.Find("tabConfig", True)(0), TabControl).SelectedIndex = 2
        ' Reads read-only state through TypeDescriptor, so attributes that the configuration
        ' objects change at run time are taken into account.
        Dim locked = Function(o As Object, name As String) TypeDescriptor.GetProperties(o)(name).IsReadOnly
        ' Exactly 20 values are reported, in the same order as the expected array in the test.
        ' Booleans join as "True" or "False".
        Report(String.Join(";", general.IntegrationType, server.CashbackType, server.ReferralHandling, server.DCCEnabled, server.EcommIntegrationMode,
                           server.PrintCustCopyAuthorisedReceipts, server.PrintMerchCopyAuthorisedReceipts, server.PrintMerchCopyDeclinedReceipts,
                           server.NorsaToLiveID, server.ComPort, client.PrinterType, client.DirectPrinter.FlowControl, client.StartupPosition,
                           client.BackgroundType, tms.TaskEnabled, tms.TMSRunTime,
                           locked(client, "ListenerPort"), locked(server, "ListenerPort"), locked(client, "WindowsPrinter"), locked(client, "DirectPrinter")))
        ' The report is taken before clicking Finish and then restored afterwards. This way
        ' dialogs and visibility from Finish never overwrite the values shown.
        Dim shown As String = CStr(AppDomain.CurrentDomain.GetData("report"))
        Click("btnOk")
        AppDomain.CurrentDomain.SetData("report", shown)
    End Sub

    <Fact>
    Public Sub TheGridsShowGuardianConfigAsTextAndFinishWritesItBack()
        Dim drive As String = NewDrive()
        Dim file As String = ConfigFile(drive, "GuardianConfig.xml")
        ' The local variable named file hides the File type (Visual Basic names ignore case), so
        ' the type is reached as IO.File here.
        Dim original As String = IO.File.ReadAllText(file)
        ' Each Replace changes the text only if the shipped file matches it exactly. A mismatch
        ' leaves the value as shipped and shows up as a failed assertion below.
        IO.File.WriteAllText(file, original.Replace("<CashbackEnabled>NOT_ENABLED<", "<CashbackEnabled>FIXED_NO_CENT<").Replace("<ReferralHandling>ON_GUARDIAN_FRONTEND<", "<ReferralHandling>ON_PED<") _
            .Replace("<DCCEnabled>DCC_NOT_ENABLED<", "<DCCEnabled>DCC<").Replace("<EcommIntegrationMode>DIRECT<", "<EcommIntegrationMode>PI<").Replace("<PrintReceipts>0<", "<PrintReceipts>18<") _
            .Replace("<InstallationType>TEST<", "<InstallationType>LIVE<").Replace("<NorsaToID />", "<NorsaToID>SITE1</NorsaToID>").Replace("<ChipandPinComPort>1<", "<ChipandPinComPort>3<") _
            .Replace("<PrinterType>0<", "<PrinterType>2<").Replace("<PrinterFlowControl>NONE_<", "<PrinterFlowControl>XONXOFF<").Replace("<StartUpPosition>0<", "<StartUpPosition>4<") _
            .Replace("<BackgroundType>0<", "<BackgroundType>1<").Replace("<TMSCallType>0<", "<TMSCallType>2<").Replace("<TMSTaskWindow>1<", "<TMSTaskWindow>3<") _
            .Replace("<IntegrationType>IFSF<", "<IntegrationType>Direct<").Replace("<PrLocaleId>en_IE</PrLocaleId>", "<PrLocaleId />"))

        ' Only the text field is used, split on ";" into the 20 displayed values.
        Dim shown() As String = RunForm(drive, AddressOf ReadTheGridsAndFinish).Split("|"c)(0).Split(";"c)

        Assert.Equal({"Direct", "Enter amount in whole euros/pounds with no cent/pence entry", "Referral handling on PED", "True", "Pi",
                      "True", "True", "False", "SITE1", "COM3", "Print Direct Serial", "Xon/Xoff", "Bottom right of screen",
                      "Solid Brush background", "Perform TMS call after first transaction of the day", "3AM - 5AM",
                      "True", "True", "True", "False"}, shown)
        Dim written As String = IO.File.ReadAllText(file)
        ' Every changed value must survive a load and save unchanged. The emptied PrLocaleId comes
        ' back as en_IE.
        For Each element As String In {"<CashbackEnabled>FIXED_NO_CENT<", "<ReferralHandling>ON_PED<", "<DCCEnabled>DCC<", "<EcommIntegrationMode>PI<",
                                       "<PrintReceipts>18<", "<NorsaToID>SITE1<", "<ChipandPinComPort>3<", "<PrinterType>2<", "<PrinterFlowControl>XONXOFF<",
                                       "<StartUpPosition>4<", "<BackgroundType>1<", "<TMSCallType>2<", "<TMSTaskWindow>3<", "<IntegrationType>Direct<",
                                       "<PrLocaleId>en_IE<", "<MerchantsCurrencyName>European Euro<"}
            Assert.Contains(element, written)
        Next
    End Sub

    Private Shared Sub ClearTheTaxfreeProviderAndFinish()
        OpenForm()
        Dim server = Grid(Of CustomServerConfig)("ServerConfig")
        ' Captured before editing, so the assertion sees how an empty TaxfreeProvider element is
        ' first displayed.
        Dim shown As String = server.TaxfreeProvider & ";" & server.EcommIntegrationMode
        server.TaxfreeProvider = ""
        server.ReferralHandling = "Referral handling on PED"
        Click("btnOk")
        Report(shown)
    End Sub

    <Fact>
    Public Sub AnEmptyTaxfreeProviderIsShownAndSavedWithTheFieldsAfterIt()
        Dim drive As String = NewDrive()
        Dim file As String = ConfigFile(drive, "GuardianConfig.xml")
        ' Empties the TaxfreeProvider element and sets an ecommerce mode, so the test can check
        ' that values stored after that element still load and save.
        IO.File.WriteAllText(file, IO.File.ReadAllText(file).Replace("<TaxfreeProvider>0<", "<TaxfreeProvider><").Replace("<EcommIntegrationMode>DIRECT<", "<EcommIntegrationMode>PI<"))

        ' The empty provider is displayed as "0 - No Taxfree", and the PI mode stored after it
        ' still loads as "Pi".
        Assert.Equal("0 - No Taxfree;Pi", RunForm(drive, AddressOf ClearTheTaxfreeProviderAndFinish).Split("|"c)(0))
        Dim written As String = IO.File.ReadAllText(file)
        Assert.Contains("<ReferralHandling>ON_PED<", written)
        Assert.Contains("<EcommIntegrationMode>PI<", written)
    End Sub

    Private Shared Sub RunTmsCallNow()
        OpenForm()
        ' Tab index 4 is selected before the click, matching how a user reaches the run-now
        ' button.
        DirectCast(_form.Controls.Find("tabConfig", True)(0), TabControl).SelectedIndex = 4
        Click("btnRunTMS")
        ' Reporting before Close records the dialogs from the run-now click while the form is
        ' still open.
        Report("")
        _form.Close()
    End Sub

    <Fact>
    Public Sub RunTmsCallNowRewritesTheScriptAndAsksForTheCallType()
        Dim drive As String = NewDrive()
        Dim config As String = ConfigFile(drive, "GuardianConfig.xml")
        ' Sets COM port 4 and a fuel type, so the script rewrite has both to convert.
        File.WriteAllText(config, File.ReadAllText(config).Replace("<ChipandPinComPort>1<", "<ChipandPinComPort>4<").Replace("<MerchantsFuelType />", "<MerchantsFuelType>Diesel</MerchantsFuelType>"))
        ' A one-entry fuel list maps Diesel to DSL, which is the prefix expected in the script's
        ' fuel-files constant.
        File.WriteAllText(ConfigFile(drive, "fuelinfo.ini"), "[GENERAL]" & vbCrLf & "Count=1" & vbCrLf & "1=Diesel,DSL" & vbCrLf)
        Dim report() As String = RunForm(drive, AddressOf RunTmsCallNow).Split("|"c)

        Assert.Equal("TMSForm", report(1))
        Dim script As String = File.ReadAllText(ConfigFile(drive, "tmscall.vbs"))
        Assert.Contains("Const PRMERCHANTID=""1001""", script)
        ' The script's configuration folder is built from the drive and ends in a directory
        ' separator.
        Assert.Contains("Const CONFIGFILEDIR=""" & Path.Combine(drive, "norsato", "guardian", "config") & Path.DirectorySeparatorChar & """", script)
        Assert.Contains("Const APPLICATION_OFFLINEFILE=""TMSUIGEXML""", script)
        ' As on Finish: the port with its "COM" prefix, the fuel type as its Zontalk prefix.
        Assert.Contains("Const COMPORT=4", script)
        Assert.Contains("Const APPLICATION_FUELFILES=""DSLIFE""", script)
    End Sub

    <Fact>
    Public Sub ClosingTheTmsDialogWithoutChoosingAsksForNoCall()
        ' The dialog is shown modeless and closed without any choice, so TMSType keeps its no-call
        ' value of -1.
        Using dialog As New TMSForm
            dialog.Show()
            dialog.Close()
            Assert.Equal(-1, dialog.TMSType)
        End Using
    End Sub

    <Fact>
    Public Sub TurningIfsfOffHidesTheXsdLocationRow()
        ' Turning IFSF off makes XSDLocation non-browsable through TypeDescriptor, which is what a
        ' PropertyGrid uses to decide which rows to show.
        Dim client As New CustomClientConfig With {.IFSFEnabled = False}
        Assert.False(TypeDescriptor.GetProperties(client)("XSDLocation").IsBrowsable)
    End Sub

End Class
