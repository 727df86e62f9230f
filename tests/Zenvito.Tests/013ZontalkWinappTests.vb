Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports Zenvito.Library.Common
Imports Zenvito.Library.Zontalk
Imports Zenvito.Winapp.Zontalk

' Part 013: the profile screen over the shipped lookups and profiles (read from the working folder,
' as the program's configfileLocation "." does), under the test display.
Public Class ZontalkWinappTests
    Implements IDisposable

    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "zontalkui-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _previousFolder As String = Environment.CurrentDirectory
    Private ReadOnly _lookups As ZontalkClientProfileLookups

    Public Sub New()
        Directory.CreateDirectory(_folder)
        For Each name As String In {"ZontalkClient.xml", "ZontalkClientLookups.xml", "MerchantLanguages.xml"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), Path.Combine(_folder, name))
        Next
        Environment.CurrentDirectory = _folder
        ZontalkClnt.goConfig = New TZontalkClientConfig
        _lookups = New ZontalkClientProfileLookups().DeserializeObject(File.ReadAllText("ZontalkClientLookups.xml"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = _previousFolder
        Directory.Delete(_folder, True)
    End Sub

    <Fact>
    Public Sub ShippedLookupsOfferEveryOperatingMode()
        Assert.Equal([Enum].GetValues(GetType(ZontalkProfile.Modes)).Cast(Of ZontalkProfile.Modes)().Distinct().OrderBy(Function(x) x),
                     _lookups.OperatingModes.Select(Function(x) x.Key).OrderBy(Function(x) x))
        Assert.NotEmpty(_lookups.PlatformInfos)
    End Sub

    <Fact>
    Public Sub ScreenFollowsTheOperatingMode()
        Using form As New ZontalkConfig("PROFILE_2", _lookups)
            form.Show()
            Assert.Equal("TMS enquiry", form.txtProfileName.Text)
            Assert.Contains("(TMS Enquiry)", form.capDescription.Text)
            Assert.False(form.cmdClientComms.Enabled)

            form.cboOperatingMode.SelectedValue = ZontalkProfile.Modes.VerifoneToZontalkServicePassThru
            form.cboPassThruType.SelectedValue = ZontalkProfile.PassThruType.UploadFilesFromTerminal
            Assert.True(form.cmdClientComms.Enabled)
            Assert.True(form.chkUploadAllFiles.Enabled)
            form.cboPassThruType.SelectedValue = ZontalkProfile.PassThruType.ForceFullTMSEnquiry
            Assert.False(form.chkUploadAllFiles.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub AddedProfileIsSavedToZontalkClientXml()
        Using form As New ZontalkConfig("", _lookups), closer As New Timer With {.Interval = 200}
            ' Apply reports the save in a message box; this closes it.
            AddHandler closer.Tick, Sub() Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot form).ToList().ForEach(Sub(f) f.Close())
            form.Show()
            form.txtProfileName.Text = "Added"
            form.cboOperatingMode.SelectedValue = ZontalkProfile.Modes.ZontalkServiceClientUploadFiles
            closer.Start()
            form.cmdApply.PerformClick()
            closer.Stop()
            Assert.False(form.cmdApply.Enabled)
        End Using
        Dim config As New ZontalkConfiguration
        config.ReadConfiguration(_folder)
        Dim added As ZontalkProfile = config.Profiles.Last()
        Assert.Equal(("PROFILE_4", "Added", ZontalkProfile.Modes.ZontalkServiceClientUploadFiles), (added.ProfileSection, added.ProfileName, added.ZontalkMode))
        Assert.Equal("127.0.0.1", config.GetProfileSection("PROFILE_1").ServerIPAddress)
    End Sub

End Class
