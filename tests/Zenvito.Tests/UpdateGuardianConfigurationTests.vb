Imports System.IO
Imports System.Xml
Imports Xunit

' UpdateGuardianConfiguration.exe runs as users start it: a copy of the program beside its own
' app.config (defaultdrive: a temp folder holding the shipped configuration), its libraries from
' the test's folder.
Public Class UpdateGuardianConfigurationTests

    Private Shared Function ShippedCopy(folder As String) As String
        Directory.CreateDirectory(folder)
        For Each shipped As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "norsato", "guardian", "config"))
            File.Copy(shipped, Path.Combine(folder, Path.GetFileName(shipped)))
        Next
        Return folder & Path.DirectorySeparatorChar
    End Function

    Private Shared Function Run(drive As String, arguments As String) As Integer
        Dim exe As String = Path.Combine(drive, "UpdateGuardianConfiguration.exe")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UpdateGuardianConfiguration.exe"), exe, True)
        File.WriteAllText(exe & ".config", "<configuration><appSettings><add key=""defaultdrive"" value=""" & drive & """/></appSettings>" &
                          "<runtime><legacyUnhandledExceptionPolicy enabled=""1""/></runtime></configuration>")
        Dim start As New ProcessStartInfo("mono", """" & exe & """ " & arguments) With {.UseShellExecute = False}
        start.EnvironmentVariables("MONO_PATH") = AppDomain.CurrentDomain.BaseDirectory
        Using program As Process = Process.Start(start)
            Assert.True(program.WaitForExit(60000))
            Return program.ExitCode
        End Using
    End Function

    <Fact>
    Public Sub RewritesTheFilesOfAConfigurationFolderFromGuardianConfigAndFailsWhereItCannot()
        Dim drive As String = Path.Combine(Path.GetTempPath(), "zt017-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Dim driveConfig As String = ShippedCopy(Path.Combine(drive, "norsato", "guardian", "config"))
        File.WriteAllText(driveConfig & "GuardianConfig.xml", File.ReadAllText(driveConfig & "GuardianConfig.xml").Replace("<ChipAndPinPort>20009<", "<ChipAndPinPort>20031<").Replace("<ChipandPinComPort>1<", "<ChipandPinComPort>3<"))
        Dim folder As String = ShippedCopy(Path.Combine(drive, "copy"))

        Assert.Equal(0, Run(drive, "-guardianconfigfolder """ & folder & """ -logfile """ & drive & "update.log"""))
        ' GuardianConfig.xml is written back where it was loaded from, its locations filled in.
        Assert.Contains("<ConfigFileLocation>" & driveConfig & "</ConfigFileLocation>", File.ReadAllText(driveConfig & "GuardianConfig.xml"))

        ' GuardianConfig.xml comes from the drive; the folder's own files are rewritten.
        Dim prClient As New XmlDocument
        prClient.Load(folder & "PrClientConfig.xml")
        Assert.Equal("20031", prClient.SelectSingleNode("PRCLIENTCONFIGURATION/SMARTMANAGER/PortNo").InnerText)
        Assert.Equal("TRUE", prClient.SelectSingleNode("PRCLIENTCONFIGURATION/SMARTMANAGER/ExternalSwipe").InnerText)
        Assert.Equal(driveConfig, prClient.SelectSingleNode("PRCLIENTCONFIGURATION/SMARTMANAGER/ConfigFileLocation").InnerText)
        Assert.Null(prClient.SelectSingleNode("PRCLIENTCONFIGURATION/ENCRYPTION"))   ' not activated: the session stays plain
        Assert.Contains("ServerPortNo1=4545", File.ReadAllText(folder & "ZontalkClient.ini"))
        Assert.Contains("Const CONFIGFILEDIR=""" & folder & """", File.ReadAllText(folder & "tmscall.vbs"))
        ' The script's port is the number of "COM" plus the configured port.
        Assert.Contains("Const COMPORT=3", File.ReadAllText(folder & "tmscall.vbs"))

        Assert.Equal(1, Run(drive, "-guardianconfigfolder """ & Path.Combine(drive, "missing") & """ -logfile """ & drive & "missing.log"""))
        Assert.Contains("Folder does not exist", File.ReadAllText(drive & "missing.log"))
        ' A folder without a client file to write, or a GuardianConfig.xml that does not load, fails.
        Dim empty As String = Path.Combine(drive, "empty")
        Directory.CreateDirectory(empty)
        Assert.Equal(1, Run(drive, "-guardianconfigfolder """ & empty & """"))
        File.WriteAllText(driveConfig & "GuardianConfig.xml", "<GuardianConfig><ServerConfig>")
        Assert.Equal(1, Run(drive, "-guardianconfigfolder """ & folder & """"))
    End Sub

End Class
