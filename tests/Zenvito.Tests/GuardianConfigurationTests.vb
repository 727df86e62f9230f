Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports Xunit
Imports Zenvito.Library
Imports Zenvito.Library.Common
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.Zontalk

''' <summary>
''' Each test works on its own temporary drive folder, built from the configuration files copied to
''' the test output, so tests never share or change each other's files; the folders stay in the temp
''' directory afterwards.
''' </summary>
Public Class GuardianConfigurationTests

    ''' <summary>A drive folder holding the shipped GuardianConfig.xml and TaxfreeProviders.xml.</summary>
    Private Shared Function NewDrive() As String
        ' The GUID in "N" form is 32 hex digits with no dashes, so each call gets its own folder;
        ' unlike GuardianTill.Drive, this path has no trailing separator.
        Dim drive As String = Path.Combine(Path.GetTempPath(), "zt-" & Guid.NewGuid().ToString("N"))
        Dim configFolder As String = Path.Combine(drive, "norsato", "guardian", "config")
        Directory.CreateDirectory(configFolder)
        ' Every file of the output's norsato/guardian/config folder is copied without overwrite.
        ' That works because the target folder was created empty just above. The tests edit the
        ' copies, never the output originals.
        For Each shipped As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "norsato", "guardian", "config"))
            File.Copy(shipped, Path.Combine(configFolder, Path.GetFileName(shipped)))
        Next
        Return drive
    End Function

    ''' <summary>
    ''' The assertion on the return code stops the test here when loading fails, with 0 meaning
    ''' success, instead of failing later on a Nothing configuration.
    ''' </summary>
    Private Shared Function LoadShipped(drive As String) As GuardianConfig
        Dim config As GuardianConfig = Nothing
        Assert.Equal(0, GuardianConfigConstants.LoadGuardianConfig(config, drive))
        Return config
    End Function

    ''' <summary>
    ''' "PRCLIENTCONFIGURATION//" plus the given name matches the first element of that name at any
    ''' depth below the root. A name used in more than one section must therefore be qualified, as
    ''' "SMARTMANAGER//IPAddress" and "ENCRYPTION//Type" are. With no match, SelectSingleNode gives
    ''' Nothing and reading InnerText throws.
    ''' </summary>
    Private Shared Function NodeText(file As String, xpath As String) As String
        Dim doc As New XmlDocument
        doc.Load(file)
        Return doc.SelectSingleNode("PRCLIENTCONFIGURATION//" & xpath).InnerText
    End Function

    <Fact>
    Public Sub LoadLowersCapitalBooleansPicksTheTaxfreeProviderAndWritesBackTheNames019Writes()
        Dim drive As String = NewDrive()
        Dim configFile As String = Path.Combine(drive, "norsato", "guardian", "config", "GuardianConfig.xml")
        ' Both replacements need the copied file to hold exactly "<SimulationMode>true<" and
        ' "<TaxfreeProvider>0<". They give the loader an upper-case boolean and provider number 2
        ' to work on.
        File.WriteAllText(configFile, File.ReadAllText(configFile).Replace("<SimulationMode>true<", "<SimulationMode>TRUE<").Replace("<TaxfreeProvider>0<", "<TaxfreeProvider>2<"))

        Dim config As GuardianConfig = Nothing
        ' A separate variable is passed because the loader hands back the drive in parsed form
        ' through this argument, and the next assertion compares it with FileSystem.ParsePath of
        ' the folder.
        Dim driveLetter As String = drive
        Assert.Equal(0, GuardianConfigConstants.LoadGuardianConfig(config, driveLetter))
        Assert.Equal(FileSystem.ParsePath(drive), driveLetter)
        ' The upper-case boolean is gone from the file itself, so loading writes the normalised
        ' configuration back to disk and does not only fix the object.
        Assert.DoesNotContain(">TRUE<", File.ReadAllText(configFile))
        Assert.True(config.AdminConfig.SimulationMode)
        Assert.Equal(GuardianConfigConstants.IntegrationType.IFSF, config.CommonConfig.IntegrationType)
        ' Provider number 2 is resolved to its entry in the copied TaxfreeProviders.xml, and that
        ' entry's name lands in TaxFreeProviderDetails.
        Assert.Equal("Premier Services", config.CommonConfig.TaxFreeProviderDetails.Name)
        ' The config and log folders are derived from the drive, as config or logfiles below
        ' norsato/guardian, in ParsePath form.
        Assert.Equal(FileSystem.ParsePath(Path.Combine(drive, "norsato", "guardian", "config")), config.ServerConfig.ConfigFileLocation)
        Assert.Equal(FileSystem.ParsePath(Path.Combine(drive, "norsato", "guardian", "logfiles")), config.ClientConfig.LogFileLocation)

        ' Other callers' names are aliases: the file holds the configuration tool's names.
        config.ServerConfig.CashbackEnabled = GuardianConfigConstants.CASHBACKENTRY.ENQUEUE
        config.ServerConfig.ReferralHandling = GuardianConfigConstants.ReferralHandling.REFERRAL_PED_AUTOMATIC
        config.ClientConfig.PrinterFlowControl = GuardianConfigConstants.CONNECTIONINFO_FLOWCONTROL.CI_FC_XON_XOFF
        config.ServerConfig.MerchantsCurrency = "GBP"
        ' WriteConfigFile returns 0 on success and writes each enum under the configuration tool's
        ' name. For example, ENQUEUE is written as FREEENTRY_INCLUDE_CENT and
        ' REFERRAL_PED_AUTOMATIC as ON_PED, which the Contains checks read back as raw text.
        Assert.Equal(0, GuardianConfigConstants.WriteConfigFile(drive, config))
        Dim written As String = File.ReadAllText(configFile)
        Assert.Contains("<CashbackEnabled>FREEENTRY_INCLUDE_CENT</CashbackEnabled>", written)
        Assert.Contains("<ReferralHandling>ON_PED</ReferralHandling>", written)
        Assert.Contains("<PrinterFlowControl>XONXOFF</PrinterFlowControl>", written)

        ' Loading the written file maps FREEENTRY_INCLUDE_CENT back to ENQUEUE and keeps the
        ' currency, so the two names form a round trip.
        config = LoadShipped(drive)
        Assert.Equal("GBP", config.ServerConfig.MerchantsCurrency)
        Assert.Equal(GuardianConfigConstants.CASHBACKENTRY.ENQUEUE, config.ServerConfig.CashbackEnabled)

        ' This folder is never created, so there is no GuardianConfig.xml to read and the loader
        ' returns 1.
        Dim emptyDrive As String = Path.Combine(Path.GetTempPath(), "zt-" & Guid.NewGuid().ToString("N"))
        Assert.Equal(1, GuardianConfigConstants.LoadGuardianConfig(config, emptyDrive))
    End Sub

    <Fact>
    Public Sub EncryptPasswordsEncryptsOnlyPlainPasswords()
        Dim config As New GuardianConfig
        Dim cloudPassword As String = "cloud"
        ' The cloud password goes through encryption before it is set, so the last assertion
        ' checks that an encrypted value passes EncryptPasswords unchanged.
        EncryptionUtils.EncrytPassword(cloudPassword)
        config.ServerConfig.MSPPassword = "msp-secret"
        config.ServerConfig.IntegrationPassword = ""
        config.ServerConfig.RetailCloudPassword = cloudPassword

        GuardianConfigConstants.EncryptPasswords(config)

        Assert.True(EncryptionUtils.IsPasswordEncrypted(config.ServerConfig.MSPPassword))
        ' Decrypting gives back the plain text, so the stored value is a real encryption of it.
        Assert.Equal("msp-secret", EncryptionUtils.DecryptPassword(config.ServerConfig.MSPPassword))
        Assert.Equal("", config.ServerConfig.IntegrationPassword)
        Assert.Equal(cloudPassword, config.ServerConfig.RetailCloudPassword)
    End Sub

    <Fact>
    Public Sub UpdatePrClientFileRewritesTheSectionsForEachMode()
        Dim drive As String = NewDrive()
        Dim folder As String = Path.Combine(drive, "norsato", "guardian", "config")
        Dim prClientFile As String = Path.Combine(folder, "PrClientConfig.xml")
        ' The skeleton holds, all empty, every element the updater is checked against, and it
        ' replaces the copied PrClientConfig.xml.
        File.WriteAllText(prClientFile, "<PRCLIENTCONFIGURATION><OPERATINGMODE><Mode/></OPERATINGMODE>" &
            "<LOCALRESPONSES><Login/><Logout/><ChangePassword/><EndSession/></LOCALRESPONSES>" &
            "<ENCRYPTION><MakeSecure/><Type/><KeyFileLocation/></ENCRYPTION><CLIENTINFO><automaticdcc/></CLIENTINFO>" &
            "<SERIALCOMMUNICATIONS><ComPort/></SERIALCOMMUNICATIONS>" &
            "<TCPIPCOMMUNICATIONS><IPAddress1/><IPAddress2/><IPAddress3/><PortNo1/><PortNo2/><PortNo3/></TCPIPCOMMUNICATIONS>" &
            "<SMARTMANAGER><SMOperatingMode/><SMComPort/><ExternalSwipe/><OfflineModeEnabled/><E2EEMode/><StoreOfflineTransactionsOnPed/>" &
            "<IPAddress/><PortNo/><ConfigFileLocation/><TransFileLocation/></SMARTMANAGER>" &
            "<TRANSACTIONCONFIRMATION><LocalConfirmationEnabled/><ConfirmFileLocation/></TRANSACTIONCONFIRMATION>" &
            "<FUELPROCESSING><FuelConfigFilelocation/></FUELPROCESSING><LOGFILEINFO><FilePath/></LOGFILEINFO></PRCLIENTCONFIGURATION>")
        ' Count gives the number of entries. Each numbered entry holds a number, a site id, three
        ' addresses and three ports. The id is matched without regard to case: "testsite" selects
        ' TESTSITE.
        File.WriteAllText(Path.Combine(folder, "connectioninfo.ini"), "[GENERAL]" & vbCrLf & "Count=2" & vbCrLf &
            "1=0,LIVESITE,10.0.0.1,10.0.0.2,10.0.0.3,1,2,3" & vbCrLf & "2=1,TESTSITE,127.0.0.1,127.0.0.2,127.0.0.3,9100,9101,9102" & vbCrLf)
        ' The update copies this file to prkeyfile.xml, as the check after the first rewrite
        ' shows.
        File.WriteAllText(Path.Combine(folder, "prkeyfile_test.xml"), "<test/>")
        Dim config As GuardianConfig = LoadShipped(drive)
        Dim files As New GuardianConfigurationFiles

        ' Fully integrated: the PayRouter link comes from connectioninfo.ini by the site's id.
        config.ServerConfig.NorsaToID = "testsite"
        config.ServerConfig.DCCEnabled = GuardianConfigConstants.DCCTYPE.DCCTYPE_OFFERONPED
        Assert.Equal(0, files.UpdatePrClientFile(config, folder, drive))
        Assert.Equal("0", NodeText(prClientFile, "Mode"))
        Assert.Equal("FALSE", NodeText(prClientFile, "Login"))
        Assert.Equal("3", NodeText(prClientFile, "ENCRYPTION//Type"))
        Assert.Equal("TRUE", NodeText(prClientFile, "automaticdcc"))
        Assert.Equal("3", NodeText(prClientFile, "SMOperatingMode"))
        ' SMARTMANAGER takes the first address of the TESTSITE entry. The TCP/IP section takes all
        ' three addresses and ports of that entry, so IPAddress2 is its second address and PortNo3
        ' its third port, 9102.
        Assert.Equal("127.0.0.1", NodeText(prClientFile, "SMARTMANAGER//IPAddress"))
        Assert.Equal("127.0.0.2", NodeText(prClientFile, "IPAddress2"))
        Assert.Equal("9102", NodeText(prClientFile, "PortNo3"))
        ' The key file and log paths are the folders the loader derived from the drive, copied as
        ' they stand.
        Assert.Equal(config.ServerConfig.ConfigFileLocation, NodeText(prClientFile, "KeyFileLocation"))
        Assert.Equal(config.ClientConfig.LogFileLocation, NodeText(prClientFile, "FilePath"))
        Assert.Equal("<test/>", File.ReadAllText(Path.Combine(folder, "prkeyfile.xml")))

        ' Semi-integrated over TCP/IP: local responses, no encryption, the till's own address.
        config.ServerConfig.ConfigurationMode = GuardianConfigConstants.CFGMODE_SEMI_TCPIP_RENDERED_RECEIPT
        Assert.Equal(0, files.UpdatePrClientFile(config, folder, drive))
        Assert.Equal("2", NodeText(prClientFile, "Mode"))
        Assert.Equal("TRUE", NodeText(prClientFile, "EndSession"))
        Assert.Equal("FALSE", NodeText(prClientFile, "MakeSecure"))
        ' LocalConfirmationEnabled is written as "True" while the other booleans are "TRUE". The
        ' comparison is case-sensitive, so this casing is itself being checked.
        Assert.Equal("True", NodeText(prClientFile, "LocalConfirmationEnabled"))
        ' In this mode the first TCP/IP address and port come from the till's semi-integrated
        ' settings, not from the connectioninfo.ini entry.
        Assert.Equal(config.ServerConfig.SemiIntegratedTCPIPAddress, NodeText(prClientFile, "IPAddress1"))
        Assert.Equal(config.ServerConfig.SemiIntegratedTCPIPPort, NodeText(prClientFile, "PortNo1"))

        config.ServerConfig.SemiIntegratedTCPIPPort = "no port"
        ' A port that is not a number makes the update fail with 1.
        Assert.Equal(1, files.UpdatePrClientFile(config, folder, drive))
    End Sub

    <Fact>
    Public Sub UpdateZontalkClientConfigurationPicksTheServerByDeviceAndInstallationType()
        Dim drive As String = NewDrive()
        Dim configFolder As String = Path.Combine(drive, "norsato", "guardian", "config")
        Dim iniFolder As String = Path.Combine(drive, "tms")
        Directory.CreateDirectory(iniFolder)
        Dim iniFile As String = Path.Combine(iniFolder, "ZontalkClient.ini")
        ' The ini starts with its three keys empty under [CLIENT], so any value found afterwards
        ' was written by the update.
        File.WriteAllText(iniFile, "[CLIENT]" & vbCrLf & "PlatformName=" & vbCrLf & "ServerIPAddress1=" & vbCrLf & "ServerPortNo1=" & vbCrLf)
        ' Each device family has a test pair and a live pair with distinct ports, so each
        ' assertion shows which of the six pairs was chosen.
        Dim tms As New TmsConfig With {.VX820TestServerIP = "127.0.0.11", .VX820TestServerPort = "7011", .VX820LiveServerIP = "127.0.0.12", .VX820LiveServerPort = "7012",
                                       .EngageTestServerIP = "127.0.0.21", .EngageTestServerPort = "7021", .EngageLiveServerIP = "127.0.0.22", .EngageLiveServerPort = "7022",
                                       .Engage2BHTestServerIP = "127.0.0.31", .Engage2BHTestServerPort = "7031", .Engage2BHLiveServerIP = "127.0.0.32", .Engage2BHLiveServerPort = "7032"}
        Using writer As New StreamWriter(Path.Combine(configFolder, "TmsConfig.xml"))
            Call New XmlSerializer(GetType(TmsConfig)).Serialize(writer, tms)
        End Using
        Dim profiles As New ZontalkClientProfiles
        ' A single Download profile is enough. After the live update for DEVICE_ENGAGE, it carries
        ' the Engage2BH live server, not the one written to the ini.
        profiles.ZontalkProfiles.Add(New ZontalkProfile With {.ProfileName = "Download"})
        Using writer As New StreamWriter(Path.Combine(configFolder, "ZontalkClient.xml"))
            Call New XmlSerializer(GetType(ZontalkClientProfiles)).Serialize(writer, profiles)
        End Using
        Dim config As GuardianConfig = LoadShipped(drive)
        Dim files As New GuardianConfigurationFiles

        config.ServerConfig.ChipAndPinDevice = GuardianConfigConstants.DEVICE_VX820
        config.ServerConfig.InstallationType = GuardianConfigConstants.INSTALLTYPE_TEST
        ' DEVICE_VX820 with INSTALLTYPE_TEST picks the VX820 test pair (port 7011) and its
        ' platform name.
        files.UpdateZontalkClientConfiguration(iniFolder, config, drive)
        Dim ini As String = File.ReadAllText(iniFile)
        Assert.Contains("PlatformName=O3750", ini)
        Assert.Contains("ServerIPAddress1=127.0.0.11", ini)
        Assert.Contains("ServerPortNo1=7011", ini)

        config.ServerConfig.ChipAndPinDevice = GuardianConfigConstants.DEVICE_ENGAGE
        config.ServerConfig.InstallationType = GuardianConfigConstants.INSTALLTYPE_LIVE
        ' DEVICE_ENGAGE with INSTALLTYPE_LIVE picks the Engage live pair (port 7022), and the same
        ' ini is rewritten in place.
        files.UpdateZontalkClientConfiguration(iniFolder, config, drive)
        ini = File.ReadAllText(iniFile)
        Assert.Contains("PlatformName=P400Plus", ini)
        Assert.Contains("ServerIPAddress1=127.0.0.22", ini)
        Assert.Contains("ServerPortNo1=7022", ini)
        Using reader As New StreamReader(Path.Combine(configFolder, "ZontalkClient.xml"))
            Dim profile As ZontalkProfile = DirectCast(New XmlSerializer(GetType(ZontalkClientProfiles)).Deserialize(reader), ZontalkClientProfiles).ZontalkProfiles.Single()
            Assert.Equal("127.0.0.32", profile.ServerIPAddress)
            Assert.Equal(7032, profile.ServerPortNo)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateTmsScriptRewritesTheConstLines()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "zt-" & Guid.NewGuid().ToString("N"), "config")
        Directory.CreateDirectory(folder)
        Dim script As String = Path.Combine(folder, "tmscall.vbs")
        File.WriteAllLines(script, {"' TMS call", "Const ZONTALKEXE=""""", "Const CONFIGFILEDIR=""""", "Const PRMERCHANTID=""old""", "Const PRCLIENTID=""old""",
                                    "Const APPLICATION_DOWNLOADVX810=""old""", "Const APPLICATION_FUELFILES=""""", "Const APPLICATION_OFFLINEFILE=""ABCUUGEXML""",
                                    "Const COMPORT=1", "WScript.Quit 0"})

        ' The expected lines show M1 going to PRMERCHANTID, C1 to PRCLIENTID, the folder to
        ' CONFIGFILEDIR and "COM3" to COMPORT=3, the port number without its prefix.
        Call New TmsCall().UpdateTmsScript("M1", "C1", folder, "EUR", "AIB", "Maxol", False, "COM3", "Engage", False, False)

        Dim location As String = FileSystem.ParsePath(folder)
        Dim lines As String() = File.ReadAllLines(script)
        ' ZONTALKEXE is the folder's parent with tms/bin below it. The executable name is appended
        ' straight to ParsePath's result, so that result ends with a separator. Comparing whole
        ' arrays also fixes the upper-case CONST keyword written for APPLICATION_DOWNLOADVX810.
        Assert.Equal({"' TMS call",
                      "Const ZONTALKEXE=""" & FileSystem.ParsePath(Path.Combine(Path.GetDirectoryName(folder), "tms", "bin")) & "zontalkclient.exe""",
                      "Const CONFIGFILEDIR=""" & location & """", "Const PRMERCHANTID=""M1""", "Const PRCLIENTID=""C1""",
                      "CONST APPLICATION_DOWNLOADVX810=""C51IAP""", "Const APPLICATION_FUELFILES=""MaxolIFE""", "Const APPLICATION_OFFLINEFILE=""ABCUIGEXML""",
                      "Const COMPORT=3", "WScript.Quit 0"}, lines)
    End Sub

    <Fact>
    Public Sub WithNoTaxfreeProviderChosenTheClientStillConfiguresItsOposPrinter()
        Dim config As GuardianConfig = LoadShipped(NewDrive())
        config.ClientConfig.PrinterType = 1
        Dim printer As Zenvito.Library.Printer.IPrinter = Nothing
        Assert.True(New Zenvito.Library.GuardianClient.GuardianClientUtils().ConfigurePrinterObject(printer, config))
        Assert.IsType(Of Zenvito.Library.Printer.OposPrinter)(printer)
    End Sub

    ''' <summary>The shipped PrClientConfig.xml reaches the stand-in switch before any activation: its
    ''' session is plain, since it has no ENCRYPTION section.</summary>
    <Fact>
    Public Sub TheShippedPrClientConfigLogsInToTheSwitchWithoutActivation()
        ' The folder ends with a separator because it is joined to file names by plain
        ' concatenation below.
        Dim folder As String = Path.Combine(NewDrive(), "norsato", "guardian", "config") & Path.DirectorySeparatorChar
        Dim settings As New PayRouterSwitch.SwitchSettings()
        settings.AddMerchant("1001", "1", "secret")
        Dim switch As New PayRouterSwitch.SwitchServer(settings)
        switch.Start()
        Try
            ' The copied file names port 9100 for the switch; that exact text is replaced with the
            ' port the switch actually listens on.
            File.WriteAllText(folder & "PrClientConfig.xml", File.ReadAllText(folder & "PrClientConfig.xml").Replace("<PortNo1>9100<", "<PortNo1>" & switch.Port & "<"))
            Dim parms As New PrClient.PRClientParms
            parms.SetSettingsFromConfigFile(folder, "PrClientConfig.xml")
            Dim session As New PrClient.PRClientSession
            ' StartClient returns 0 on success; on failure the session's error message becomes the
            ' assertion text.
            Assert.True(0 = session.StartClient(parms, False, False), session.strErrorMessage)
            Dim login As New PrClient.PRClientLogin With {.Session = session}
            Assert.Equal(PrClient.PRClientLogin.PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_LOGGEDIN, login.Login("1001", "1", "secret", PrClient.PRClientLogin.PRLOGIN_CLIENTTYPE.PRSESSION_CT_COMINTEGRATED))
            login.Logout()
            session.StopClient()
        Finally
            switch.Stop()
        End Try
    End Sub

End Class
