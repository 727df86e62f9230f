' Applies the settings held in a GuardianConfig to configuration files on disk, and creates or
' removes a daily scheduled task. UpdatePrClientFile turns ServerConfig strings into flags, then
' runs a fixed series of private section updaters on one XML file. Each updater loads the file,
' edits some elements and saves it again, so each step sees the changes saved by the steps before
' it. Connection and fuel details come from CSV lines in connectioninfo.ini and fuelinfo.ini.
' Public methods catch failures and log them rather than throwing.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports Microsoft.Win32
Imports Zenvito.Library.Common
Imports Zenvito.Library.Common.ErrorInfo
Imports Zenvito.Library.Common.FileSystem
Imports Zenvito.Library.Zontalk

''' <summary>
''' Holds only constants, and every method creates its own readers, documents and helpers. Calls on
''' one instance share no state; they affect each other only through the files they read and write.
''' </summary>
Public Class GuardianConfigurationFiles


#Region "Constants"
    ''' <summary>
    ''' File names, INI keys and INI values used when rewriting the client INI file and the PrClient
    ''' XML. The two platform constants are the values written under the PlatformName key, one for
    ''' each supported device string.
    ''' </summary>
    Private Const ZontalkClientIni As String = "ZontalkClient.ini"
    Private Const ServerPortNo1 As String = "ServerPortNo1"
    Private Const ServerIP As String = "ServerIPAddress1"
    Private Const PlatFormName As String = "PlatformName"
    Private Const EngagePlatform As String = "P400Plus"
    Private Const VX820Platform As String = "O3750"
    Private Const PRClientConfigXml As String = "PrClientConfig.xml"
#End Region

#Region "Update ZontalkClient.ini"
    ''' <summary>
    ''' Reads TmsConfig.xml from the config folder under _configDrive. It then sets the platform,
    ''' server address and port keys in the client INI file inside _configFileLocation. For the
    ''' second device type it also rewrites every profile in ZontalkClient.xml. The INI is written
    ''' back at the end, whichever device is selected.
    ''' </summary>
    Public Sub UpdateZontalkClientConfiguration(_configFileLocation As String, _configClass As GuardianConfig, _configDrive As String)

        Dim objIniFileReadWrite As New Zenvito.Library.Common.IniFileReadWrite
        Dim tmsConfigFileLocation As String = ""
        Dim zontalkConfigFileLocation As String = ""
        Dim objReader As StreamReader
        Dim objReaderZontalkClient As StreamReader
        Dim Serializer As XmlSerializer
        Dim SerializerZontalkClient As XmlSerializer
        Dim objWriter As StreamWriter
        Dim tmsConfig As TmsConfig
        Dim zontalkClientProfiles As ZontalkClientProfiles

        Try
            '' Read TMS Config XML
            Dim guardianConfigFolder As String = ParsePath(TextUtils.Concatenate(FileSystem.ParsePath(_configDrive, FileSystem.OS.Windows), "norsato\guardian\", _
                               "config\", "", "", "", "", "", "", "", "", "", "", "", ""), FileSystem.OS.Windows)

            ' File names are appended to the folder with no separator, so the folder string built
            ' above must already end with one; ParsePath is applied to both the drive and the
            ' joined result.
            tmsConfigFileLocation = guardianConfigFolder & "TmsConfig.xml"

            zontalkConfigFileLocation = guardianConfigFolder & "ZontalkClient.xml"

            ' The reader is closed in Finally so that the file handle is released even when
            ' deserialization throws. The cast is done only after the close.
            objReader = New StreamReader(tmsConfigFileLocation)
            Dim o As Object
            Try
                Serializer = New XmlSerializer(GetType(TmsConfig))
                o = Serializer.Deserialize(objReader)
            Finally
                objReader.Close()
            End Try
            ' DirectCast passes Nothing through unchanged, so an empty deserialization result
            ' reaches the null check below instead of failing here.
            tmsConfig = DirectCast(o, TmsConfig)


            'Read zontalkClient.ini file
            objIniFileReadWrite.StoreIni(ParsePath(_configFileLocation, FileSystem.OS.Windows), ZontalkClientIni)
            ' The INI object was loaded from the same folder and file name that WriteIniFile
            ' writes after this block, so the UpdateIni calls below take effect only when that
            ' final write is reached. If TmsConfig is Nothing, or the device string matches
            ' neither case, no keys are changed but the file is still written.
            If (Not (tmsConfig Is Nothing)) Then
                ' Device names are compared exactly, including case and spacing. Any other value
                ' falls through both branches.
                If (_configClass.ServerConfig.ChipAndPinDevice = "VeriFone VX820") Then
                    objIniFileReadWrite.UpdateIni(PlatFormName, VX820Platform)
                    ' InstallationType must be exactly "TEST" to select the test address and port.
                    ' Any other value, including an empty one, selects the live pair.
                    If _configClass.ServerConfig.InstallationType = "TEST" Then
                        objIniFileReadWrite.UpdateIni(ServerIP, tmsConfig.VX820TestServerIP)
                        objIniFileReadWrite.UpdateIni(ServerPortNo1, tmsConfig.VX820TestServerPort)
                    Else
                        objIniFileReadWrite.UpdateIni(ServerIP, tmsConfig.VX820LiveServerIP)
                        objIniFileReadWrite.UpdateIni(ServerPortNo1, tmsConfig.VX820LiveServerPort)
                    End If
                ElseIf (_configClass.ServerConfig.ChipAndPinDevice = "Engage") Then
                    ' The profiles XML is read before any INI key is changed in this branch. If
                    ' the file is missing or invalid, the exception skips the INI write at the end
                    ' as well, and neither file is modified.
                    objReaderZontalkClient = New StreamReader(zontalkConfigFileLocation)
                    Try
                        SerializerZontalkClient = New XmlSerializer(GetType(ZontalkClientProfiles))
                        zontalkClientProfiles = DirectCast(SerializerZontalkClient.Deserialize(objReaderZontalkClient), ZontalkClientProfiles)
                    Finally
                        objReaderZontalkClient.Close()
                    End Try

                    objIniFileReadWrite.UpdateIni(PlatFormName, EngagePlatform)
                    If _configClass.ServerConfig.InstallationType = "TEST" Then
                        objIniFileReadWrite.UpdateIni(ServerIP, tmsConfig.EngageTestServerIP)
                        objIniFileReadWrite.UpdateIni(ServerPortNo1, tmsConfig.EngageTestServerPort)
                    Else
                        objIniFileReadWrite.UpdateIni(ServerIP, tmsConfig.EngageLiveServerIP)
                        objIniFileReadWrite.UpdateIni(ServerPortNo1, tmsConfig.EngageLiveServerPort)
                    End If

                    ''Edit the zontalk client.xml file here 
                    For Each c As ZontalkProfile In zontalkClientProfiles.ZontalkProfiles
                        ' Every profile receives the same address and port, taken from a different
                        ' pair of TmsConfig fields from those written to the INI. The port text is
                        ' converted to an integer for the ServerPortNo property.
                        If _configClass.ServerConfig.InstallationType = "TEST" Then
                            c.ServerIPAddress = tmsConfig.Engage2BHTestServerIP
                            c.ServerPortNo = TextUtils.ConvertToInt(tmsConfig.Engage2BHTestServerPort)
                        Else
                            c.ServerIPAddress = tmsConfig.Engage2BHLiveServerIP
                            c.ServerPortNo = TextUtils.ConvertToInt(tmsConfig.Engage2BHLiveServerPort)
                        End If
                    Next

                    ' The StreamWriter replaces the whole profiles file. The serializer created
                    ' for reading is reused, so the file is written with the same type that was
                    ' read.
                    objWriter = New StreamWriter(zontalkConfigFileLocation)
                    SerializerZontalkClient.Serialize(objWriter, zontalkClientProfiles)
                    objWriter.Close()

                End If
            End If

            objIniFileReadWrite.WriteIniFile(ParsePath(_configFileLocation, FileSystem.OS.Windows), ZontalkClientIni, True)

        Catch ex As Exception
            ' Only the exception message is logged. Callers get no indication of failure, because
            ' this method returns nothing.
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.Message, 0, Nothing, -1)
        End Try

    End Sub
#End Region

#Region "Update PrClientConfig Dependant fields "

    ''' <summary>
    ''' Sets the fuel-processing flag and three gratuity prompt settings in PrClientConfig.xml
    ''' inside configFileLocation. It creates each gratuity element under SMARTMANAGER when it is
    ''' absent. Unlike the section updaters below, it does not first check that the file exists; a
    ''' missing file throws on load and is logged.
    ''' </summary>
    Public Sub UpdatePRClientConfigDependentFields(configFileLocation As String, _
                                               configClass As GuardianConfig, _
                                               configDrive As String)

        Dim isFuelTypeSelected As Boolean
        Dim isConfigUpdated As Boolean
        Dim prClientConfigFile As String = ""


        Try
            ' Any non-empty fuel type, including whitespace, counts as selected.
            isFuelTypeSelected = Not (String.IsNullOrEmpty(configClass.ServerConfig.MerchantsFuelType))
            isConfigUpdated = False

            ' An empty or Nothing location skips all work without logging anything.
            If Not (String.IsNullOrEmpty(configFileLocation)) Then
                Dim objFileSystem As Zenvito.Library.Common.FileSystem = New Zenvito.Library.Common.FileSystem
                Dim xmlDoc As New XmlDocument()
                ' Path.Combine inserts a separator only when configFileLocation lacks one. This
                ' differs from the other updaters, which call ParsePath and then concatenate.
                prClientConfigFile = Path.Combine(configFileLocation, PRClientConfigXml)


                Dim xmlReaderSettings As New XmlReaderSettings()
                ' With DTD processing prohibited, a file that contains a DOCTYPE makes Load throw
                ' XmlException. The exception is caught below and the file is left unchanged. Both
                ' resolvers are cleared so that no external resources are fetched while reading or
                ' editing.
                xmlReaderSettings.DtdProcessing = DtdProcessing.Prohibit
                xmlDoc.XmlResolver = Nothing
                xmlReaderSettings.XmlResolver = Nothing

                Using objReader As XmlReader = XmlReader.Create(prClientConfigFile, xmlReaderSettings)
                    xmlDoc.Load(objReader)
                End Using

                'UpdateFuelProcessingSection
                Dim fuelEnabledNode As XmlNode
                ' The double slashes are XPath descendant steps, so the element may sit at any
                ' depth below its parent. SelectSingleNode returns the first match in document
                ' order.
                fuelEnabledNode = xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//FUELPROCESSING//FuelProcessingEnabled")
                If Not fuelEnabledNode Is Nothing Then
                    ' Boolean.ToString gives "True" or "False", and ToUpper makes it "TRUE" or
                    ' "FALSE", the form used elsewhere in this file.
                    fuelEnabledNode.InnerText = isFuelTypeSelected.ToString.ToUpper()
                    isConfigUpdated = True
                End If


                'UpdateSmartManager section
                Dim siteElement As XmlElement
                ' siteElement is used only when a gratuity element has to be created. If
                ' SMARTMANAGER is absent and any gratuity element is missing, AppendChild throws
                ' NullReferenceException. Nothing is then saved, because the save comes last.
                siteElement = DirectCast(xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//SMARTMANAGER", Nothing), XmlElement)
                Dim gratuityPromptTypeOption As XmlNode
                gratuityPromptTypeOption = xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//SMARTMANAGER//GratuityPromptTypeOption")
                ' Each gratuity setting is written in place when present. Otherwise a new element
                ' with no namespace is created and appended as the last child of SMARTMANAGER.
                ' Running the method twice therefore updates the elements and does not duplicate
                ' them.
                If Not gratuityPromptTypeOption Is Nothing Then
                    gratuityPromptTypeOption.InnerText = configClass.ServerConfig.GratuityPromptTypeOption
                    isConfigUpdated = True
                Else
                    Dim prPromptType As XmlElement
                    prPromptType = DirectCast(xmlDoc.CreateNode(XmlNodeType.Element, "GratuityPromptTypeOption", Nothing), XmlElement)
                    prPromptType.InnerText = configClass.ServerConfig.GratuityPromptTypeOption
                    siteElement.AppendChild(prPromptType)
                    isConfigUpdated = True
                End If

                Dim gratuityPromptTypePercentValues As XmlNode
                gratuityPromptTypePercentValues = xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//SMARTMANAGER//GratuityPromptTypePercentValues")
                If Not gratuityPromptTypePercentValues Is Nothing Then
                    gratuityPromptTypePercentValues.InnerText = configClass.ServerConfig.GratuityPromptTypePercentValues
                    isConfigUpdated = True
                Else
                    Dim prPromptValues As XmlElement
                    prPromptValues = DirectCast(xmlDoc.CreateNode(XmlNodeType.Element, "GratuityPromptTypePercentValues", Nothing), XmlElement)
                    prPromptValues.InnerText = configClass.ServerConfig.GratuityPromptTypePercentValues
                    siteElement.AppendChild(prPromptValues)
                    isConfigUpdated = True
                End If

                Dim gratuityPromptAdditionalText As XmlNode
                gratuityPromptAdditionalText = xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//SMARTMANAGER//GratuityPromptAdditionalText")
                If Not gratuityPromptAdditionalText Is Nothing Then
                    gratuityPromptAdditionalText.InnerText = configClass.ServerConfig.GratuityPromptAdditionalText
                    isConfigUpdated = True
                Else
                    Dim prPromptBoxText As XmlElement
                    prPromptBoxText = DirectCast(xmlDoc.CreateNode(XmlNodeType.Element, "GratuityPromptAdditionalText", Nothing), XmlElement)
                    prPromptBoxText.InnerText = configClass.ServerConfig.GratuityPromptAdditionalText
                    siteElement.AppendChild(prPromptBoxText)
                    isConfigUpdated = True
                End If

                ' Every gratuity branch sets the flag, so the document is saved whenever execution
                ' reaches this point.
                If (isConfigUpdated) Then
                    xmlDoc.Save(prClientConfigFile)
                End If

            End If
        Catch ex As Exception
            ' ToString is logged here rather than Message, so the log entry also holds the
            ' exception type and stack trace.
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.ToString(), 0, Nothing, -1)
        End Try

    End Sub

#End Region

#Region "Update PrClientFile"
    ''' <summary>
    ''' Returns ErrorCodes.Success when every step ran without an exception escaping and the target
    ''' file exists afterwards. The steps are the section updates, the folder update and the
    ''' key-file copy; otherwise it returns Failure. The updaters log their own errors and return
    ''' normally, so a section that failed to save can still end in Success.
    ''' </summary>
    Public Function UpdatePrClientFile(guardianConfig As Zenvito.Library.GuardianConfiguration.GuardianConfig, path As String, defaultDrive As String) As Integer

        ' Failure is the default result, so any path that leaves early without setting a result
        ' reports failure.
        UpdatePrClientFile = ErrorCodes.Failure

        Dim fullyIntegrated As Boolean = False
        Dim automaticLocalConfirm As Boolean = False
        Dim automaticDcc As Boolean = False
        Dim externalSwipe As Boolean = False
        Dim sc5000 As Boolean = False
        Dim conInfo As New GuardianConfigConstants.CONNINFO
        Dim prClientConfigName As String = ""
        Dim semiIntegratedSerial As Boolean = False


        Try
            ' Derives the flags from exact mode strings. "Fully Integrated" sets both
            ' fullyIntegrated and automaticLocalConfirm. The four "(Print on Till)" and "(Rendered
            ' Receipts)" variants set only automaticLocalConfirm. The plain "Semi Integrated
            ' (Serial)" and "Semi Integrated (TCPIP)" strings match neither branch, so they leave
            ' local confirmation False.
            If guardianConfig.ServerConfig.ConfigurationMode = "Fully Integrated" Then
                fullyIntegrated = True
                automaticLocalConfirm = True
            ElseIf (guardianConfig.ServerConfig.ConfigurationMode = "Semi Integrated (Serial) (Print on Till)" _
                    Or guardianConfig.ServerConfig.ConfigurationMode = "Semi Integrated (TCPIP) (Print on Till)" _
                    Or guardianConfig.ServerConfig.ConfigurationMode = "Semi Integrated (Serial) (Rendered Receipts)" _
                    Or guardianConfig.ServerConfig.ConfigurationMode = "Semi Integrated (TCPIP) (Rendered Receipts)") Then
                automaticLocalConfirm = True
            Else
                automaticLocalConfirm = False
            End If

            ' Only the DCCTYPE_OFFERONPED value turns on automatic DCC; every other DCC setting
            ' writes FALSE later.
            If guardianConfig.ServerConfig.DCCEnabled = GuardianConfigConstants.DCCTYPE.DCCTYPE_OFFERONPED Then
                automaticDcc = True
            End If

            If guardianConfig.ServerConfig.CardSwipeLocation = "Card is swiped on chip and pin device" Then
                externalSwipe = True
            End If

            If guardianConfig.ServerConfig.ChipAndPinDevice = "VeriFone SC5000" Then
                sc5000 = True
            End If

            ' The file name comes from ServerConfig and is joined to path separately by every step
            ' below, so all steps edit the same file.
            prClientConfigName = guardianConfig.ServerConfig.ConfigFileName
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Updating operating mode section in PrClientConfig.xml", 0, Nothing, -1)
            ' The logged mode is 0 for fully integrated and 1 for everything else.
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Mode=" & CInt(IIf(guardianConfig.ServerConfig.ConfigurationMode = "Fully Integrated", "0", "1")), 0, Nothing, -1)
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "COM Port=" & guardianConfig.ServerConfig.ChipandPinComPort, 0, Nothing, -1)

            ' Three serial mode strings select Mode 1 in the operating-mode section. The
            ' non-fully-integrated modes not listed here get Mode 2.
            If guardianConfig.ServerConfig.ConfigurationMode = "Semi Integrated (Serial)" Or
                guardianConfig.ServerConfig.ConfigurationMode = "Semi Integrated (Serial) (Print on Till)" Or
                guardianConfig.ServerConfig.ConfigurationMode = "Semi Integrated (Serial) (Rendered Receipts)" Then
                semiIntegratedSerial = True
            End If

            ' The steps run in sequence, and each one loads and saves the file itself. The
            ' smart-manager step later writes OfflineModeEnabled again from the same
            ' OfflineModeEnabled setting, so its value replaces the one written here. For example,
            ' a semi-integrated site with offline mode on ends with TRUE.
            UpdateOperatingModeSection(path, prClientConfigName, fullyIntegrated, guardianConfig.ServerConfig.OfflineModeEnabled, semiIntegratedSerial)

            UpdateSerialCommSection(path, prClientConfigName, guardianConfig.ServerConfig.ChipandPinComPort)

            UpdateConfirmationSection(path, prClientConfigName, automaticLocalConfirm)

            UpdateClientInfoSection(path, prClientConfigName, automaticDcc)

            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Updating SmartManager section in PrClientConfig.xml", 0, Nothing, -1)
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Device=" & guardianConfig.ServerConfig.ChipAndPinDevice, 0, Nothing, -1)
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "COM Port=" & guardianConfig.ServerConfig.ChipandPinComPort, 0, Nothing, -1)
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "External Swipe=" & externalSwipe, 0, Nothing, -1)

            ' The two False arguments fix StoreOfflineTransactionsOnPed at FALSE. They also make
            ' an E2EE-enabled site get E2EEMode 2, never 1.
            UpdateSmartManagerSection(path, prClientConfigName, sc5000,
                                          guardianConfig.ServerConfig.ChipandPinComPort, externalSwipe,
                                          guardianConfig.ServerConfig.OfflineModeEnabled,
                                          guardianConfig.ServerConfig.E2EEEnabled,
                                          False, False, guardianConfig.ServerConfig.ChipAndPinCommunicationType, guardianConfig.ServerConfig.ChipAndPinIPAddress, guardianConfig.ServerConfig.ChipAndPinPort)


            ' The lookup runs for every mode, even when the TCP/IP branch ignores its result. A
            ' Nothing NorsaToID makes Trim throw inside the lookup. That exception is caught
            ' below, and the remaining steps are skipped.
            conInfo = GetConnectionInfo(path, guardianConfig.ServerConfig.NorsaToID)

            If guardianConfig.ServerConfig.ConfigurationMode = "Semi Integrated (TCPIP)" OrElse
                guardianConfig.ServerConfig.ConfigurationMode = "Semi Integrated (TCPIP) (Rendered Receipts)" OrElse
                guardianConfig.ServerConfig.ConfigurationMode = "Semi Integrated (TCPIP) (Print on Till)" Then
                ' TCP/IP semi-integrated modes write one address and port, with empty second and
                ' third addresses and zero ports. CInt throws on a non-numeric port, which ends
                ' the method with Failure after the earlier sections have already been saved.
                UpdateConnectionInfoSection(path, prClientConfigName, guardianConfig.ServerConfig.SemiIntegratedTCPIPAddress,
                                            "",
                                            "",
                                            CInt(guardianConfig.ServerConfig.SemiIntegratedTCPIPPort),
                                            0,
                                            0)
            Else

                ' Other modes copy all three address and port pairs of the connectioninfo.ini
                ' entry whose name matches NorsaToID.
                UpdateConnectionInfoSection(path, prClientConfigName, conInfo.strIpaddress1,
                                            conInfo.strIpAddress2,
                                            conInfo.strIpAddress3,
                                            conInfo.lPortNo1,
                                            conInfo.lPortNo2,
                                            conInfo.lPortNo3)
            End If


            ' Folders are rebuilt under defaultDrive and end in a path separator, whatever folder
            ' path points to.
            UpdateFolders(path, prClientConfigName, ParsePath(ParsePath(defaultDrive, FileSystem.OS.Windows) & "norsato\guardian\config\", FileSystem.OS.Windows), ParsePath(ParsePath(defaultDrive, FileSystem.OS.Windows) & "norsato\guardian\logfiles\", FileSystem.OS.Windows))

            ' The key-file copy has no handler of its own, so a copy error reaches the Catch below
            ' and returns Failure.
            SetPrKeyFile(path, guardianConfig)

            ' Success means that no exception escaped here and the file was there to update; other
            ' failures inside the Update steps are logged but not returned.
            If Not File.Exists(IO.Path.Combine(path, prClientConfigName)) Then Return ErrorCodes.Failure
            Return ErrorCodes.Success


        Catch ex As Exception
            ' Sections saved before the exception stay on disk. Nothing is rolled back.
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.Message, 0, Nothing, -1)
            Return ErrorCodes.Failure
        End Try


    End Function

    ''' <summary>
    ''' Writes the operating mode, the four local-response flags, the encryption flags when present,
    ''' and the offline flag. All values are written as fixed strings. Like the other updaters, it
    ''' checks for Nothing arguments and for the file before opening it, and logs and returns
    ''' without throwing.
    ''' </summary>
    Private Sub UpdateOperatingModeSection(configFileLocation As String, configFileName As String, fullyIntegrated As Boolean, offlineMode As Boolean, semiIntegratedSerial As Boolean)

        If configFileLocation Is Nothing Or configFileName Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo(), -1)
            Exit Sub
        End If

        Dim objFileSystem As Zenvito.Library.Common.FileSystem = New Zenvito.Library.Common.FileSystem
        Dim prClientConfigFile As String = ""
        Dim xmlDoc As New XmlDocument()
        Dim xmlReaderSettings As New XmlReaderSettings()

        xmlDoc.XmlResolver = Nothing
        xmlReaderSettings.DtdProcessing = DtdProcessing.Prohibit
        xmlReaderSettings.XmlResolver = Nothing

        configFileLocation = ParsePath(configFileLocation, FileSystem.OS.Windows)
        ' The file name is concatenated directly to the ParsePath result, so that result must end
        ' in a separator for the path to be correct.
        prClientConfigFile = TextUtils.Concatenate(configFileLocation, configFileName, "", "", "", "", "", "", "", "", "", "", "", "", "")

        'Check file exists
        If Not (objFileSystem.DoesFileExist(TextUtils.Concatenate(configFileLocation, configFileName, "", "", "", "", "", "", "", "", "", "", "", "", ""))) Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Configuration file does not exist [", prClientConfigFile, "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo(), -1)
            Exit Sub
        End If

        Try
            ' A DOCTYPE in the file makes the reader throw. The exception is logged by the handler
            ' below, and the file is not written.
            Using objReader As XmlReader = XmlReader.Create(prClientConfigFile, xmlReaderSettings)
                xmlDoc.Load(objReader)
            End Using

            ' Mode is 0 when fully integrated, 1 for semi-integrated serial and 2 for other
            ' semi-integrated modes. Every selected element must already exist, but for the
            ' ENCRYPTION section, which only a site that activated its encrypted session has. A
            ' missing one throws NullReferenceException before Save, so none of this section's
            ' changes are written.
            Dim activatedSite As Boolean = xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//ENCRYPTION") IsNot Nothing
            ' Example: with fullyIntegrated True and offlineMode False, this writes Mode 0, four
            ' local responses FALSE, MakeSecure TRUE and Type 3 if ENCRYPTION exists, and
            ' OfflineModeEnabled FALSE.
            If fullyIntegrated Then
                'Fully Integrated
                xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//OPERATINGMODE//Mode").InnerText = "0"
                xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//LOCALRESPONSES//Login").InnerText = "FALSE"
                xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//LOCALRESPONSES//Logout").InnerText = "FALSE"
                xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//LOCALRESPONSES//ChangePassword").InnerText = "FALSE"
                xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//LOCALRESPONSES//EndSession").InnerText = "FALSE"
                If activatedSite Then
                    xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//ENCRYPTION//MakeSecure").InnerText = "TRUE"
                    xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//ENCRYPTION//Type").InnerText = "3"
                End If
                If offlineMode Then
                    xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//SMARTMANAGER//OfflineModeEnabled").InnerText = "TRUE"
                Else
                    xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//SMARTMANAGER//OfflineModeEnabled").InnerText = "FALSE"
                End If
            Else
                'Semi Integrated
                If semiIntegratedSerial Then
                    xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//OPERATINGMODE//Mode").InnerText = "1"
                Else
                    xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//OPERATINGMODE//Mode").InnerText = "2"
                End If
                xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//LOCALRESPONSES//Login").InnerText = "TRUE"
                xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//LOCALRESPONSES//Logout").InnerText = "TRUE"
                xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//LOCALRESPONSES//ChangePassword").InnerText = "TRUE"
                xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//LOCALRESPONSES//EndSession").InnerText = "TRUE"

                If activatedSite Then
                    xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//ENCRYPTION//MakeSecure").InnerText = "FALSE"
                    xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//ENCRYPTION//Type").InnerText = "0"
                End If
                ' Semi-integrated sites always get FALSE here, whatever offlineMode says. The
                ' smart-manager step may still replace it later.
                xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//SMARTMANAGER//OfflineModeEnabled").InnerText = "FALSE"
            End If
            ' Save overwrites the same path that was read, and happens only when every selection
            ' above found its element.
            xmlDoc.Save(prClientConfigFile)

        Catch Exception As System.Exception
            Call ApplicationLog.LogException(Exception, 0, New ErrorInfo(), -1)
        End Try
    End Sub

    ''' <summary>
    ''' Copies comPort into the SERIALCOMMUNICATIONS ComPort element. Nothing arguments are rejected
    ''' with a log entry, while an empty string is written as it is.
    ''' </summary>
    Private Sub UpdateSerialCommSection(configFileLocation As String, configFileName As String, comPort As String)

        If configFileLocation Is Nothing Or configFileName Is Nothing OrElse comPort Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo(), -1)
            Exit Sub
        End If

        Dim objFileSystem As Zenvito.Library.Common.FileSystem = New Zenvito.Library.Common.FileSystem
        Dim prClientConfigFile As String = ""
        Dim xmlDoc As New XmlDocument()

        xmlDoc.XmlResolver = Nothing
        configFileLocation = ParsePath(configFileLocation, FileSystem.OS.Windows)
        prClientConfigFile = TextUtils.Concatenate(configFileLocation, configFileName, "", "", "", "", "", "", "", "", "", "", "", "", "")

        Dim xmlReaderSettings As New XmlReaderSettings()
        xmlReaderSettings.DtdProcessing = DtdProcessing.Prohibit
        xmlReaderSettings.XmlResolver = Nothing

        'Check file exists
        If Not (objFileSystem.DoesFileExist(TextUtils.Concatenate(configFileLocation, configFileName, "", "", "", "", "", "", "", "", "", "", "", "", ""))) Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Configuration file does not exist [", prClientConfigFile, "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo(), -1)
            Exit Sub
        End If

        Try
            Using objReader As XmlReader = XmlReader.Create(prClientConfigFile, xmlReaderSettings)
                xmlDoc.Load(objReader)
            End Using

            ' The value is not checked or reformatted. The same string is also written to
            ' SMComPort by the smart-manager step.
            xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//SERIALCOMMUNICATIONS//ComPort").InnerText = comPort
            xmlDoc.Save(prClientConfigFile)
        Catch Exception As System.Exception
            Call ApplicationLog.LogException(Exception, 0, New ErrorInfo(), -1)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the local-confirmation flag into TRANSACTIONCONFIRMATION, after the same null and
    ''' existence checks as the other updaters.
    ''' </summary>
    Private Sub UpdateConfirmationSection(configFileLocation As String, configFileName As String, localConfirmEnabled As Boolean)

        If configFileLocation Is Nothing Or configFileName Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo(), -1)
            Exit Sub
        End If

        Dim objFileSystem As Zenvito.Library.Common.FileSystem = New Zenvito.Library.Common.FileSystem
        Dim prClientConfigFile As String = ""
        Dim xmlDoc As New XmlDocument()
        Dim xmlReaderSettings As New XmlReaderSettings()


        xmlDoc.XmlResolver = Nothing
        xmlReaderSettings.DtdProcessing = DtdProcessing.Prohibit
        xmlReaderSettings.XmlResolver = Nothing

        configFileLocation = ParsePath(configFileLocation, FileSystem.OS.Windows)
        prClientConfigFile = TextUtils.Concatenate(configFileLocation, configFileName, "", "", "", "", "", "", "", "", "", "", "", "", "")


        'Check file exists
        If Not (objFileSystem.DoesFileExist(TextUtils.Concatenate(configFileLocation, configFileName, "", "", "", "", "", "", "", "", "", "", "", "", ""))) Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Configuration file does not exist [", prClientConfigFile, "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo(), -1)
            Exit Sub
        End If

        Try
            Using objReader As XmlReader = XmlReader.Create(prClientConfigFile, xmlReaderSettings)
                xmlDoc.Load(objReader)
            End Using

            ' Boolean.ToString writes "True" or "False" in mixed case here, unlike the upper-case
            ' values written by the other updaters.
            xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//TRANSACTIONCONFIRMATION//LocalConfirmationEnabled").InnerText = localConfirmEnabled.ToString()
            xmlDoc.Save(prClientConfigFile)
        Catch Exception As System.Exception
            Call ApplicationLog.LogException(Exception, 0, New ErrorInfo(), -1)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the automaticdcc element of CLIENTINFO to TRUE or FALSE. The element name is lower
    ''' case, and XPath matching is case-sensitive.
    ''' </summary>
    Private Sub UpdateClientInfoSection(configFileLocation As String, configFileName As String, automaticDcc As Boolean)

        If configFileLocation Is Nothing Or configFileName Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo(), -1)
            Exit Sub
        End If

        Dim objFileSystem As Zenvito.Library.Common.FileSystem = New Zenvito.Library.Common.FileSystem
        Dim prClientConfigFile As String = ""
        Dim xmlDoc As New XmlDocument()
        Dim xmlReaderSettings As New XmlReaderSettings()


        xmlDoc.XmlResolver = Nothing
        xmlReaderSettings.DtdProcessing = DtdProcessing.Prohibit
        xmlReaderSettings.XmlResolver = Nothing

        configFileLocation = ParsePath(configFileLocation, FileSystem.OS.Windows)
        prClientConfigFile = TextUtils.Concatenate(configFileLocation, configFileName, "", "", "", "", "", "", "", "", "", "", "", "", "")


        'Check file exists
        If Not (objFileSystem.DoesFileExist(TextUtils.Concatenate(configFileLocation, configFileName, "", "", "", "", "", "", "", "", "", "", "", "", ""))) Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Configuration file does not exist [", prClientConfigFile, "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo(), -1)
            Exit Sub
        End If

        Try
            Using objReader As XmlReader = XmlReader.Create(prClientConfigFile, xmlReaderSettings)
                xmlDoc.Load(objReader)
            End Using

            ' A missing automaticdcc element makes either branch throw NullReferenceException,
            ' which is caught and logged, and the file is not saved.
            If automaticDcc Then
                xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//CLIENTINFO//automaticdcc").InnerText = "TRUE"
            Else
                xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//CLIENTINFO//automaticdcc").InnerText = "FALSE"
            End If
            xmlDoc.Save(prClientConfigFile)
        Catch Exception As System.Exception
            Call ApplicationLog.LogException(Exception, 0, New ErrorInfo(), -1)
        End Try
    End Sub


    ''' <summary>
    ''' Writes the device operating mode, the port or IP details, the external-swipe flag, the
    ''' offline flag, the E2EE mode and the store-offline flag into SMARTMANAGER. All of them are
    ''' saved together at the end. The null check covers the location, the file name and comPort,
    ''' not the PED address or port.
    ''' </summary>
    Private Sub UpdateSmartManagerSection(configFileLocation As String, configFileName As String, sc5000 As Boolean, comPort As String, externalSwipe As Boolean, offlineMode As Boolean, e2eeMode As Boolean, storeOfflineTransactionOnPed As Boolean, printCardNumberInOfflineMode As Boolean, pedCommsType As String, pedIpAddress As String, pedPort As String)

        If configFileLocation Is Nothing Or configFileName Is Nothing Or comPort Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo(), -1)
            Exit Sub
        End If

        Dim objFileSystem As Zenvito.Library.Common.FileSystem = New Zenvito.Library.Common.FileSystem
        Dim prClientConfigFile As String = ""
        Dim xmlDoc As New XmlDocument()
        Dim xmlReaderSettings As New XmlReaderSettings()


        xmlDoc.XmlResolver = Nothing
        xmlReaderSettings.DtdProcessing = DtdProcessing.Prohibit
        xmlReaderSettings.XmlResolver = Nothing

        configFileLocation = ParsePath(configFileLocation, FileSystem.OS.Windows)
        prClientConfigFile = TextUtils.Concatenate(configFileLocation, configFileName, "", "", "", "", "", "", "", "", "", "", "", "", "")


        'Check file exists
        If Not (objFileSystem.DoesFileExist(TextUtils.Concatenate(configFileLocation, configFileName, "", "", "", "", "", "", "", "", "", "", "", "", ""))) Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Configuration file does not exist [", prClientConfigFile, "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo(), -1)
            Exit Sub
        End If

        Try
            Using objReader As XmlReader = XmlReader.Create(prClientConfigFile, xmlReaderSettings)
                xmlDoc.Load(objReader)
            End Using

            ' The sc5000 flag takes precedence over pedCommsType. With it set, SMOperatingMode
            ' becomes 0, and the IPAddress and PortNo elements keep their previous values.
            If sc5000 Then
                xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//SMARTMANAGER//SMOperatingMode").InnerText = "0"
            Else
                ' pedCommsType must be exactly "IP" to write the PED address and port with mode 3.
                ' Any other value, including Nothing, gives mode 1 and leaves the address elements
                ' as they were.
                If pedCommsType = "IP" Then
                    xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//SMARTMANAGER//IPAddress").InnerText = pedIpAddress
                    xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//SMARTMANAGER//PortNo").InnerText = pedPort
                    xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//SMARTMANAGER//SMOperatingMode").InnerText = "3"
                Else
                    xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//SMARTMANAGER//SMOperatingMode").InnerText = "1"
                End If

            End If
            ' SMComPort is written in every branch, including the IP branch, so a COM port value
            ' is still required there.
            xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//SMARTMANAGER//SMComPort").InnerText = comPort

            If externalSwipe Then
                xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//SMARTMANAGER//ExternalSwipe").InnerText = "TRUE"
            Else
                xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//SMARTMANAGER//ExternalSwipe").InnerText = "FALSE"
            End If

            'Copy to PrClientConfig.xml (offline tab: smart manager)
            If offlineMode Then
                xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//SMARTMANAGER//OfflineModeEnabled").InnerText = "TRUE"
            Else
                xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//SMARTMANAGER//OfflineModeEnabled").InnerText = "FALSE"
            End If

            ' E2EEMode is 0 when E2EE is off. When it is on, the value is 1 if card numbers are
            ' printed in offline mode, otherwise 2. With the arguments UpdatePrClientFile passes,
            ' an enabled site always gets 2.
            If e2eeMode Then
                If printCardNumberInOfflineMode Then
                    xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//SMARTMANAGER//E2EEMode").InnerText = "1"
                Else
                    xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//SMARTMANAGER//E2EEMode").InnerText = "2"
                End If
            Else
                xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//SMARTMANAGER//E2EEMode").InnerText = "0"
            End If

            ' Both branches select the same element, so the file must contain it even when the
            ' flag is False. Otherwise the exception discards every change made above.
            If storeOfflineTransactionOnPed Then
                xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//SMARTMANAGER//StoreOfflineTransactionsOnPed").InnerText = "TRUE"
            Else
                xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//SMARTMANAGER//StoreOfflineTransactionsOnPed").InnerText = "FALSE"
            End If

            xmlDoc.Save(prClientConfigFile)
        Catch Exception As System.Exception
            Call ApplicationLog.LogException(Exception, 0, New ErrorInfo(), -1)
        End Try
    End Sub


    ''' <summary>
    ''' Returns the first connectioninfo.ini entry whose name matches connectionName, ignoring case
    ''' and surrounding spaces. When nothing matches, the freshly created CONNINFO is returned. If
    ''' its address strings are Nothing, UpdateConnectionInfoSection logs a null error and leaves
    ''' the TCP/IP section unchanged.
    ''' </summary>
    Private Function GetConnectionInfo(path As String, connectionName As String) As GuardianConfigConstants.CONNINFO
        Dim connectionDetails As GuardianConfigConstants.CONNINFO
        Dim details As GuardianConfigConstants.CONNINFO() = New GuardianConfigConstants.CONNINFO() {}
        Dim c As GuardianConfigConstants.CONNINFO
        connectionDetails = New GuardianConfigConstants.CONNINFO

        details = ReadConfiguration(path)
        For Each c In details
            ' A Nothing connectionName or entry name makes Trim throw. This method does not catch
            ' it, so the exception goes to the caller.
            If c.strName.Trim().ToUpper() = connectionName.Trim().ToUpper() Then
                connectionDetails = c
                Exit For
            End If
        Next

        Return connectionDetails

    End Function

    ''' <summary>
    ''' Parses connectioninfo.ini in path. The GENERAL section holds a Count key and numbered keys
    ''' "1" to Count, each a CSV line. A line with at least eight fields becomes one entry: a test
    ''' flag, a name, three addresses and three ports. Shorter lines are skipped, so the result has
    ''' no gaps. Any exception is logged and the array built so far is returned.
    ''' </summary>
    Public Function ReadConfiguration(path As String) As GuardianConfigConstants.CONNINFO()

        Dim lctr As Integer = 0
        Dim objCSV As Zenvito.Library.Common.CSVRecord
        Dim strLineIni As String = ""
        Dim astrFields(-1) As String
        Dim lCount As Integer = 0
        Dim objIniFileReadWrite As Zenvito.Library.Common.IniFileReadWrite
        Dim indx As Integer = 0
        Dim returnValue As GuardianConfigConstants.CONNINFO() = New GuardianConfigConstants.CONNINFO() {}

        Try
            indx = 0
            objIniFileReadWrite = New Zenvito.Library.Common.IniFileReadWrite
            ' Adds a trailing backslash so that the INI reader receives a folder path ending in a
            ' separator.
            If Mid(path, Len(path), 1) <> "\" Then
                path = path & "\"
            End If

            ' A missing Count key yields an empty string, which CInt rejects with
            ' InvalidCastException. The method then logs the error and returns an empty array.
            lCount = CInt(objIniFileReadWrite.GetFieldValue(path, "connectioninfo.ini", "GENERAL", "Count", ""))
            If (lCount > 0) Then
                objCSV = New Zenvito.Library.Common.CSVRecord
                ' The For bound is fixed when the loop starts. Reusing lCount below for each
                ' line's field count therefore does not change how many lines are read.
                For lctr = 0 To lCount - 1
                    ' Keys are 1-based. With Count 2, the keys "1" and "2" are read.
                    strLineIni = objIniFileReadWrite.GetFieldValue(path, "connectioninfo.ini", "GENERAL", CStr(lctr + 1), "")
                    Call objCSV.BreakOutFields(astrFields, lCount, strLineIni)
                    ' Example: "1,NAME,a1,a2,a3,100,200,300" has eight fields and becomes a
                    ' test-mode entry named NAME with ports 100, 200 and 300. A seven-field line
                    ' is skipped.
                    If lCount >= 8 Then
                        ReDim Preserve returnValue(indx)
                        ' Only the exact text "1" marks test mode; "0", "true" or an empty field
                        ' all give False.
                        If astrFields(0) = "1" Then
                            returnValue(indx).bTestMode = True
                        Else
                            returnValue(indx).bTestMode = False
                        End If


                        returnValue(indx).strName = astrFields(1)
                        returnValue(indx).strIpaddress1 = astrFields(2)
                        returnValue(indx).strIpAddress2 = astrFields(3)
                        returnValue(indx).strIpAddress3 = astrFields(4)
                        ' A non-numeric port throws here after the array has already grown. The
                        ' returned array then ends with this partly filled entry.
                        returnValue(indx).lPortNo1 = CInt(astrFields(5))
                        returnValue(indx).lPortNo2 = CInt(astrFields(6))
                        returnValue(indx).lPortNo3 = CInt(astrFields(7))

                        indx = indx + 1
                    End If
                Next lctr
            End If
        Catch Exception As System.Exception
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "GuardianConfiguration.ReadConfiguration() Failed - " & Exception.Message, 0, Nothing, -1)
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Writes three addresses and three ports into TCPIPCOMMUNICATIONS. The null check covers the
    ''' address strings, so empty strings pass and are written, as the TCP/IP branch of
    ''' UpdatePrClientFile does.
    ''' </summary>
    Private Sub UpdateConnectionInfoSection(configFileLocation As String, configFileName As String, ipAddress1 As String, ipAddress2 As String, ipAddress3 As String, portNumber1 As Integer, portNumber2 As Integer, portNumber3 As Integer)

        If configFileLocation Is Nothing Or configFileName Is Nothing Or ipAddress1 Is Nothing Or ipAddress2 Is Nothing Or ipAddress3 Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo(), -1)
            Exit Sub
        End If


        Dim objFileSystem As Zenvito.Library.Common.FileSystem = New Zenvito.Library.Common.FileSystem
        Dim prClientConfigFile As String = ""
        Dim xmlDoc As New XmlDocument()

        xmlDoc.XmlResolver = Nothing
        configFileLocation = ParsePath(configFileLocation, FileSystem.OS.Windows)
        prClientConfigFile = TextUtils.Concatenate(configFileLocation, configFileName, "", "", "", "", "", "", "", "", "", "", "", "", "")

        Dim xmlReaderSettings As New XmlReaderSettings()
        xmlReaderSettings.DtdProcessing = DtdProcessing.Prohibit
        xmlReaderSettings.XmlResolver = Nothing

        'Check file exists
        If Not (objFileSystem.DoesFileExist(TextUtils.Concatenate(configFileLocation, configFileName, "", "", "", "", "", "", "", "", "", "", "", "", ""))) Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Configuration file does not exist [", prClientConfigFile, "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo(), -1)
            Exit Sub
        End If

        Try
            Using objReader As XmlReader = XmlReader.Create(prClientConfigFile, xmlReaderSettings)
                xmlDoc.Load(objReader)
            End Using

            xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//TCPIPCOMMUNICATIONS//IPAddress1").InnerText = ipAddress1
            xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//TCPIPCOMMUNICATIONS//IPAddress2").InnerText = ipAddress2
            xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//TCPIPCOMMUNICATIONS//IPAddress3").InnerText = ipAddress3

            ' Ports are written as decimal text, so the zero ports passed for TCP/IP mode appear
            ' as "0".
            xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//TCPIPCOMMUNICATIONS//PortNo1").InnerText = CStr(portNumber1)
            xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//TCPIPCOMMUNICATIONS//PortNo2").InnerText = CStr(portNumber2)
            xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//TCPIPCOMMUNICATIONS//PortNo3").InnerText = CStr(portNumber3)
            xmlDoc.Save(prClientConfigFile)
        Catch Exception As System.Exception
            Call ApplicationLog.LogException(Exception, 0, New ErrorInfo(), -1)
        End Try
    End Sub

    ''' <summary>
    ''' Points the config, transaction, confirmation and fuel file locations at newConfigFolder, the
    ''' key file location too when ENCRYPTION exists, and the log path at newLogFolder. newLogFolder
    ''' is not included in the null check.
    ''' </summary>
    Private Sub UpdateFolders(configFileLocation As String, configFileName As String, newConfigFolder As String, newLogFolder As String)

        If configFileLocation Is Nothing Or configFileName Is Nothing Or newConfigFolder Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo(), -1)
            Exit Sub
        End If

        Dim objFileSystem As Zenvito.Library.Common.FileSystem = New Zenvito.Library.Common.FileSystem
        Dim prClientConfigFile As String = ""
        Dim xmlDoc As New XmlDocument()

        xmlDoc.XmlResolver = Nothing
        configFileLocation = ParsePath(configFileLocation, FileSystem.OS.Windows)
        prClientConfigFile = TextUtils.Concatenate(configFileLocation, configFileName, "", "", "", "", "", "", "", "", "", "", "", "", "")
        Dim xmlReaderSettings As New XmlReaderSettings()
        xmlReaderSettings.DtdProcessing = DtdProcessing.Prohibit
        xmlReaderSettings.XmlResolver = Nothing

        'Check file exists
        If Not (objFileSystem.DoesFileExist(TextUtils.Concatenate(configFileLocation, configFileName, "", "", "", "", "", "", "", "", "", "", "", "", ""))) Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Configuration file does not exist [", prClientConfigFile, "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo(), -1)
            Exit Sub
        End If


        Try
            Using objReader As XmlReader = XmlReader.Create(prClientConfigFile, xmlReaderSettings)
                xmlDoc.Load(objReader)
            End Using

            'Config folders
            xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//SMARTMANAGER//ConfigFileLocation").InnerText = newConfigFolder

            ' The same folder is written to every location element. Each one must exist, or the
            ' save is skipped.
            xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//SMARTMANAGER//TransFileLocation").InnerText = newConfigFolder
            xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//TRANSACTIONCONFIRMATION//ConfirmFileLocation").InnerText = newConfigFolder
            xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//FUELPROCESSING//FuelConfigFilelocation").InnerText = newConfigFolder
            ' KeyFileLocation is touched only when the ENCRYPTION section exists. The
            ' operating-mode step uses the same test for its encryption elements.
            If xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//ENCRYPTION") IsNot Nothing Then xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//ENCRYPTION//KeyFileLocation").InnerText = newConfigFolder

            'Log file folder
            xmlDoc.SelectSingleNode("PRCLIENTCONFIGURATION//LOGFILEINFO//FilePath").InnerText = newLogFolder
            ' The save is reached only if every selection above succeeded, so a single missing
            ' element leaves all folder paths unchanged.
            xmlDoc.Save(prClientConfigFile)

        Catch Exception As System.Exception
            Call ApplicationLog.LogException(Exception, 0, New ErrorInfo(), -1)
        End Try

    End Sub

    ''' <summary>
    ''' Copies prkeyfile_test.xml or prkeyfile_live.xml in configPath to prkeyfile.xml in the same
    ''' folder. This method has no exception handler, so a failed copy goes to the caller.
    ''' </summary>
    Private Sub SetPrKeyFile(configPath As String, guardianConfig As GuardianConfig)

        If configPath Is Nothing Or guardianConfig Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo(), -1)
            Exit Sub
        End If

        Dim objFileSystem As Zenvito.Library.Common.FileSystem = New Zenvito.Library.Common.FileSystem

        configPath = ParsePath(configPath, FileSystem.OS.Windows)

        ' Only the exact value "TEST" selects the test key file; any other installation type
        ' copies the live one.
        If guardianConfig.ServerConfig.InstallationType = "TEST" Then
            objFileSystem.CopyFile(TextUtils.Concatenate(configPath, "prkeyfile_test.xml", "", "", "", "", "", "", "", "", "", "", "", "", ""), TextUtils.Concatenate(configPath, "prkeyfile.xml", "", "", "", "", "", "", "", "", "", "", "", "", ""))
        Else
            objFileSystem.CopyFile(TextUtils.Concatenate(configPath, "prkeyfile_live.xml", "", "", "", "", "", "", "", "", "", "", "", "", ""), TextUtils.Concatenate(configPath, "prkeyfile.xml", "", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If

    End Sub

#End Region

#Region "Task Scheduler"

    ''' <summary>
    ''' Returns True when the DailyTMSCall task in the root folder was deleted or did not exist, and
    ''' False after logging any exception.
    ''' </summary>
    Public Function DeleteTask() As Boolean
        DeleteTask = False
        Try
            Using objTaskScheduler As New TaskScheduler.TaskService
                ' Passing False to DeleteTask in this task-scheduler library suppresses the
                ' exception for a task that does not exist.
                objTaskScheduler.RootFolder.DeleteTask("DailyTMSCall", False)
            End Using
            DeleteTask = True

        Catch Exception As System.Exception
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, Exception.Message, 0, Nothing, -1)
            DeleteTask = False
        End Try

    End Function

    ''Create Scheduled TMS Task 

    Public Function CreateScheduledTMSTask(configClass As GuardianConfig, configFileLocation As String) As Integer

        ' Registers a task named DailyTMSCall that runs tmscall.vbs from configFileLocation once a
        ' day. It starts at a random minute inside the window chosen by TMSTaskWindow. Returns
        ' Success or Failure, and logs any exception.
        CreateScheduledTMSTask = Zenvito.Library.Common.ErrorInfo.ErrorCodes.Failure

        Dim intervalMinutes As Integer = 0
        Dim taskHour As Integer = 0

        Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Creating scheduled TMS Task", 0, Nothing, -1)

        ' The Select has no Case Else, so a window value outside the three cases leaves taskHour
        ' at 0. The task then starts between 00:01 and 01:58.
        Try
            'Gets the Time based on the tmsTaskWindow value
            Select Case configClass.ServerConfig.TMSTaskWindow
                Case GuardianConfigConstants.TMSCallTimes.elevenToOne
                    taskHour = 23
                Case GuardianConfigConstants.TMSCallTimes.oneToThree
                    taskHour = 1
                Case GuardianConfigConstants.TMSCallTimes.threeToFive
                    taskHour = 3
            End Select

            Dim intervals As New Random()
            ' A new Random is created on each call, so each registration picks a fresh offset.
            ' That spreads the daily start times of different installations across the two-hour
            ' window.
            intervalMinutes = intervals.Next(1, 119) 'Generates a random number of minutes between 1 and 118

            'Gets today's Date and places Hour and Interval as Time
            Dim taskDateObj As DateTime = DateTime.Now
            ' The trigger uses today's date with the chosen hour, at zero minutes and seconds.
            Dim trigger As New DateTime(taskDateObj.Year, taskDateObj.Month, taskDateObj.Day, taskHour, 0, 0, 0)

            ' AddMinutes rolls over into the next day when needed. For example, the 23:00 window
            ' plus 75 minutes gives a start of 00:15 the following day.
            trigger = trigger.AddMinutes(intervalMinutes) 'Adds the Random number of minute generated to the trigger.

            'creating task service
            Using ts As New TaskScheduler.TaskService()
                ' The action path is configFileLocation followed directly by the script name, and
                ' the same folder is the working directory. configFileLocation must therefore end
                ' in a separator. The task is registered in the root folder under the name
                ' DeleteTask removes.
                Dim td As TaskScheduler.TaskDefinition = ts.NewTask()
                td.RegistrationInfo.Description = "Run Daily TMS Call"

                'setting up the task to run once in a day
                Dim dt As New TaskScheduler.DailyTrigger(1)
                ' StartBoundary sets the first run and the time of day for later runs.
                ' DaysInterval 1 repeats the task every day.
                dt.StartBoundary = trigger
                dt.DaysInterval = 1
                td.Triggers.Add(dt)

                'running the tmscall.vbs script from the config folder
                td.Actions.Add(configFileLocation & "tmscall.vbs", Nothing, configFileLocation)

                'registering the above created task
                ts.RootFolder.RegisterTaskDefinition("DailyTMSCall", td)
            End Using

            ' Success is set only after the task service has been disposed without error.
            CreateScheduledTMSTask = Zenvito.Library.Common.ErrorInfo.ErrorCodes.Success
        Catch ex As Exception
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.Message, 0, Nothing, -1)
            CreateScheduledTMSTask = Zenvito.Library.Common.ErrorInfo.ErrorCodes.Failure
        End Try
    End Function
#End Region


    ''' <summary>
    ''' Returns the prefix paired with applicationName in fuelinfo.ini, or an empty string when an
    ''' argument is Nothing, the name is empty or nothing matches. Nothing arguments are logged; the
    ''' other cases return silently.
    ''' </summary>
    Public Function GetZontalkAppPrefix(path As String, applicationName As String) As String
        Dim zontalkPrefix As String
        Dim fuelInfo As GuardianConfigConstants.FUELINFO()
        Dim lCTR As Integer

        zontalkPrefix = ""
        If applicationName Is Nothing Or path Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo(), -1)
        Else
            If applicationName.Length > 0 Then
                lCTR = 0
                fuelInfo = ReadFuelInfo(path)
                Dim blnFound As Boolean = False
                If Not (fuelInfo Is Nothing) Then
                    ' The search stops at the first entry whose name equals applicationName
                    ' exactly, case included. A duplicate name later in the file is never used.
                    Do While lCTR < fuelInfo.Length And Not blnFound
                        If fuelInfo(lCTR).fuelName = applicationName Then
                            zontalkPrefix = fuelInfo(lCTR).zontalkAppPrefix
                            blnFound = True
                        End If
                        lCTR += 1
                    Loop
                End If
            End If
        End If
        ' The blank placeholder entry at the start of the array can never match, because an empty
        ' applicationName returns before the search.
        GetZontalkAppPrefix = zontalkPrefix
    End Function

    ''' <summary>
    ''' Parses fuelinfo.ini in path into name and prefix pairs. It reads the GENERAL section's Count
    ''' key and numbered CSV lines in the same way ReadConfiguration does. Lines with fewer than two
    ''' fields are skipped. Exceptions are logged and the entries built so far are returned.
    ''' </summary>
    Public Function ReadFuelInfo(path As String) As GuardianConfigConstants.FUELINFO()
        Dim lctr As Integer = 0
        Dim objCSV As Zenvito.Library.Common.CSVRecord
        Dim strLineIni As String = ""
        Dim astrFields(-1) As String
        Dim lCount As Integer = 0
        Dim objIniFileReadWrite As Zenvito.Library.Common.IniFileReadWrite
        Dim indx As Integer = 0
        Dim fuelInfo As GuardianConfigConstants.FUELINFO() = New GuardianConfigConstants.FUELINFO() {}

        Try
            indx = 0
            objIniFileReadWrite = New Zenvito.Library.Common.IniFileReadWrite
            If Mid(path, Len(path), 1) <> "\" Then
                path = path & "\"
            End If

            ' A missing or non-numeric Count throws before the placeholder is added, so the result
            ' is an empty array in that case.
            lCount = CInt(objIniFileReadWrite.GetFieldValue(path, "fuelinfo.ini", "GENERAL", "Count", ""))
            ' Index 0 always holds an empty name and prefix, so real entries start at index 1.
            ' Example: Count 2 with lines "NAME1,P1" and "bad" returns two elements, the blank one
            ' and (NAME1, P1).
            ReDim Preserve fuelInfo(indx)
            fuelInfo(indx).fuelName = ""
            fuelInfo(indx).zontalkAppPrefix = ""
            indx += 1
            If (lCount > 0) Then
                objCSV = New Zenvito.Library.Common.CSVRecord
                For lctr = 0 To lCount - 1
                    strLineIni = objIniFileReadWrite.GetFieldValue(path, "fuelinfo.ini", "GENERAL", CStr(lctr + 1), "")
                    ' lCount is reused for the field count of each line. The loop bound was
                    ' already fixed when the loop started, so this does not change how many lines
                    ' are read.
                    Call objCSV.BreakOutFields(astrFields, lCount, strLineIni)
                    ' Only the first two fields are used; any extra fields on a line are ignored.
                    If lCount >= 2 Then
                        ReDim Preserve fuelInfo(indx)
                        fuelInfo(indx).fuelName = astrFields(0)
                        fuelInfo(indx).zontalkAppPrefix = astrFields(1)
                        indx = indx + 1
                    End If
                Next lctr
            End If
        Catch Exception As System.Exception
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "GuardianConfiguration.ReadFuelInfo() Failed - " & Exception.Message, 0, Nothing, -1)
        End Try

        ' The array is returned even after an exception, holding the placeholder and any entries
        ' parsed before the failure.
        Return fuelInfo


    End Function
End Class
