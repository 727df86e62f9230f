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

    ''' <summary>
    ''' Each test instance works in its own temp folder, and the current folder is captured at
    ''' construction, before it is changed.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "zontalkui-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _previousFolder As String = Environment.CurrentDirectory
    Private ReadOnly _lookups As ZontalkClientProfileLookups

    Public Sub New()
        Directory.CreateDirectory(_folder)
        ' The shipped XML files are copied from the test output folder, so tests change copies
        ' only.
        For Each name As String In {"ZontalkClient.xml", "ZontalkClientLookups.xml", "MerchantLanguages.xml"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), Path.Combine(_folder, name))
        Next
        ' The screen reads its files relative to the current folder, so "." resolves to the
        ' copies; Dispose restores the previous folder so later tests see it.
        Environment.CurrentDirectory = _folder
        ' goConfig is shared, so each test gets a fresh one and settings loaded by one test cannot
        ' carry into another.
        ZontalkClnt.goConfig = New TZontalkClientConfig
        _lookups = New ZontalkClientProfileLookups().DeserializeObject(File.ReadAllText("ZontalkClientLookups.xml"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = _previousFolder
        Directory.Delete(_folder, True)
    End Sub

    <Fact>
    Public Sub ShippedLookupsOfferEveryOperatingMode()
        ' Distinct collapses enum names that share a value, so each value is expected exactly once
        ' among the lookup keys.
        Assert.Equal([Enum].GetValues(GetType(ZontalkProfile.Modes)).Cast(Of ZontalkProfile.Modes)().Distinct().OrderBy(Function(x) x),
                     _lookups.OperatingModes.Select(Function(x) x.Key).OrderBy(Function(x) x))
        Assert.NotEmpty(_lookups.PlatformInfos)
    End Sub

    <Fact>
    Public Sub ScreenFollowsTheOperatingMode()
        ' In the shipped profiles PROFILE_2 is the TMS enquiry profile, for which client comms are
        ' off.
        Using form As New ZontalkConfig("PROFILE_2", _lookups)
            form.Show()
            Assert.Equal("TMS enquiry", form.txtProfileName.Text)
            Assert.Contains("(TMS Enquiry)", form.capDescription.Text)
            Assert.False(form.cmdClientComms.Enabled)

            form.cboOperatingMode.SelectedValue = ZontalkProfile.Modes.VerifoneToZontalkServicePassThru
            form.cboPassThruType.SelectedValue = ZontalkProfile.PassThruType.UploadFilesFromTerminal
            ' Pass-thru uploading from the terminal enables client comms and the upload-all
            ' choice; forcing a full enquiry then disables upload-all again.
            Assert.True(form.cmdClientComms.Enabled)
            Assert.True(form.chkUploadAllFiles.Enabled)
            form.cboPassThruType.SelectedValue = ZontalkProfile.PassThruType.ForceFullTMSEnquiry
            Assert.False(form.chkUploadAllFiles.Enabled)
        End Using
    End Sub

    ''' <summary>
    ''' Clicks the button and closes the message boxes it shows (every form but the given one).
    ''' </summary>
    Private Shared Sub Click(form As Form, button As Button)
        ' A Forms timer ticks through the message loop, which a modal message box still runs while
        ' PerformClick blocks, so the tick can close the boxes the click opened.
        Using closer As New Timer With {.Interval = 200}
            AddHandler closer.Tick, Sub() Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot form).ToList().ForEach(Sub(f) f.Close())
            closer.Start()
            button.PerformClick()
        End Using
    End Sub

    <Fact>
    Public Sub AddedProfileIsSavedToZontalkClientXml()
        Using form As New ZontalkConfig("", _lookups)
            form.Show()
            form.txtProfileName.Text = "Added"
            form.cboOperatingMode.SelectedValue = ZontalkProfile.Modes.ZontalkServiceClientUploadFiles
            Click(form, form.cmdApply)
            ' A save disables Apply until something changes.
            Assert.False(form.cmdApply.Enabled)
        End Using
        Dim config As New ZontalkConfiguration
        config.ReadConfiguration(_folder)
        ' The shipped file holds three profiles, so the one added becomes PROFILE_4.
        Dim added As ZontalkProfile = config.Profiles.Last()
        Assert.Equal(("PROFILE_4", "Added", ZontalkProfile.Modes.ZontalkServiceClientUploadFiles), (added.ProfileSection, added.ProfileName, added.ZontalkMode))
        ' The existing profiles survive the save, as PROFILE_1 keeps its address.
        Assert.Equal("127.0.0.1", config.GetProfileSection("PROFILE_1").ServerIPAddress)
    End Sub

    <Fact>
    Public Sub AFailedSaveOnCloseKeepsTheScreenOpen()
        Using form As New ZontalkConfig("PROFILE_2", _lookups)
            form.Show()
            ' 3000000000 is past the Integer maximum of 2147483647, so saving the block size
            ' fails.
            form.txtBlockSize.Text = "3000000000"
            ' Answers Yes to "Save changes?" and closes the failure message.
            Using yes As New Timer With {.Interval = 200}
                ' Setting DialogResult closes a modal box with that answer, so Yes answers the
                ' save question and also closes the failure message.
                AddHandler yes.Tick, Sub() Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot form).ToList().ForEach(Sub(f) f.DialogResult = DialogResult.Yes)
                yes.Start()
                form.cmdClose.PerformClick()
            End Using
            Assert.True(form.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub SerialSettingsWithoutADataBitsChoiceTellTheUser()
        ' The answerer collects the text of every message box shown while it is alive.
        Using form As New PTSerialConfig(_lookups, New ZontalkProfile, True), answerer As New MessageBoxAnswerer
            form.Show()
            ' No selection, as .NET leaves it for a profile whose data bits are not among the choices.
            form.cboDatabits.SelectedIndex = -1
            ' The save is refused with a message, and the screen stays open.
            form.cmdOK.PerformClick()
            Assert.StartsWith("Failed saving serial settings.", answerer.Messages.Single())
            Assert.True(form.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub DownloadTypeChangedAfterASaveCanBeSavedAgain()
        Using form As New ZontalkConfig("PROFILE_2", _lookups)
            form.Show()
            Click(form, form.cmdApply)
            Assert.False(form.cmdApply.Enabled)
            ' 1 - index switches between 0 and 1, so the download type changes whichever of the
            ' two is selected.
            form.cboDlType.SelectedIndex = 1 - form.cboDlType.SelectedIndex
            Assert.True(form.cmdApply.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub TmsEnquiryProfileMadeInTheScreenFetchesOnlyWhatChanged()
        Directory.CreateDirectory(Path.Combine(_folder, "served", "LIB"))
        File.WriteAllText(Path.Combine(_folder, "served", "LIB", "lib.dat"), "component")
        Dim server As New ZontalkServer.ZontalkServer(Path.Combine(_folder, "served"))
        server.Start(0)
        Try
            Using form As New ZontalkConfig("", _lookups)
                form.Show()
                form.txtProfileName.Text = "Enquiry"
                form.cboOperatingMode.SelectedValue = ZontalkProfile.Modes.ZontalkServiceClientTMSEnquiry
                form.TabStrip1.SelectedIndex = 2
                ' OnClick is protected, so it is raised through reflection; the screen's tab
                ' handler runs as for a user's click and shows the component fields instead of the
                ' folder.
                GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form.TabStrip1, {EventArgs.Empty})
                Assert.Equal((False, True, True), (form.txtFolder.Visible, form.txtComponentFolder.Visible, form.txtComponentFile.Visible))
                form.txtComponentFolder.Text = "components"
                form.txtComponentFile.Text = "components.txt"
                ' What the network dialog sets.
                form.Profile.ServerIPAddress = "127.0.0.1"
                form.Profile.ServerPortNo = server.Port
                Click(form, form.cmdApply)
            End Using
            Dim config As New ZontalkConfiguration
            config.ReadConfiguration(_folder)
            ' The relative "components" folder resolves against the test folder, and the second
            ' run fetches nothing, as the deleted file stays gone.
            Assert.Equal(0, New RunZontalkProfile().RunProfile(config.Profiles.Last()))
            File.Delete(Path.Combine(_folder, "components", "lib.dat"))
            Assert.Equal(0, New RunZontalkProfile().RunProfile(config.Profiles.Last()))
            Assert.False(File.Exists(Path.Combine(_folder, "components", "lib.dat")))
        Finally
            server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub DeletedProfileIsGoneFromZontalkClientXml()
        Using form As New ZontalkProfiles("", _lookups)
            form.Show()
            ' Selects the second of the three shipped profiles; Click closes the confirmation and
            ' any other box, and the list drops to two.
            form.lstProfiles.SetSelected(1, True)
            Click(form, form.cmdDelete)
            Assert.Equal(2, form.lstProfiles.Items.Count)
        End Using
        Assert.DoesNotContain("PROFILE_2", File.ReadAllText(Path.Combine(_folder, "ZontalkClient.xml")))
    End Sub

End Class
