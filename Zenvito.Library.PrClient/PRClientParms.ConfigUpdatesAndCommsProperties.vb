Option Strict On
Option Explicit On

Imports System.IO
Imports System.Xml
Imports Zenvito.Library.Common
Imports Zenvito.Library.Encryption
Imports Zenvito.Library.TransactionData

Partial Public Class PRClientParms

#Region " Details for calling parameters "

#Region " UpdateConnectionInfoSection "

    ''' <summary>
    ''' Overwrites the first three server addresses and ports in the client's XML configuration
    ''' file. Only the file changes: this object's address and port properties keep their
    ''' current values, and addresses and ports four to ten are not touched. Nothing is
    ''' returned, so a failure shows only as a log entry.
    ''' </summary>
    Public Sub UpdateConnectionInfoSection(ByVal configFileLocation As String, ByVal configFileName As String,
           ByVal ipAddress1 As String, ByVal ipAddress2 As String, ByVal ipAddress3 As String, ByVal portNumber1 As Integer,
           ByVal portNumber2 As Integer, ByVal portNumber3 As Integer)

        ' The ports are value types and cannot be Nothing, so only the string arguments are
        ' checked. Empty strings pass this check and are written as empty elements. Or
        ' evaluates every operand, which does no harm here because each is a plain Nothing
        ' test.
        If (configFileLocation Is Nothing) Or
              (configFileName Is Nothing) Or
              (ipAddress1 Is Nothing) Or
              (ipAddress2 Is Nothing) Or
              (ipAddress3 Is Nothing) Then
            ' The message does not say which argument was Nothing, so all five have to be checked
            ' when reading the log. The entry is logged as a warning, and the method returns
            ' without touching the file.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.SerrWarning, "Null value(s) passed", 0, New ErrorInfo, -1)
            ' Leaving here happens before any XML object is made, so a call with a Nothing
            ' argument costs only the log entry, and the caller gets no other sign of it.
            Exit Sub
        End If

        ' This object is used only for the existence check below; reading goes through XmlReader
        ' and writing through XmlDocument.Save.
        Dim fs As New Library.Common.FileSystem
        ' sPath is assigned from the normalised folder and the file name before anything reads it,
        ' so its empty starting value is never used as a path.
        Dim sPath As String = ""

        ' With no resolver, the document does not fetch external entities or schemas while
        ' loading.
        Dim xmlOutputFile As New XmlDocument With {.XmlResolver = Nothing}

        ' The document is loaded through this reader, so the reader's own settings decide how DTDs
        ' and external references are handled during the load, not the document's resolver alone.
        Dim settings As New XmlReaderSettings
        ' A file that contains a DOCTYPE makes the reader throw an XmlException, which is
        ' caught below and logged, and the file is left unchanged.
        settings.DtdProcessing = DtdProcessing.Prohibit
        ' With no resolver on the reader as well as the document, nothing outside the named file
        ' is opened while it is parsed.
        settings.XmlResolver = Nothing

        ' The folder is normalised before the path is built, so the existence check, the load
        ' and the save all use the same path.
        configFileLocation = FileSystem.ParsePath(configFileLocation, FileSystem.OS.Windows)

        ' From here on sPath is the one path used by the reader, the save and the warning text, so
        ' all three refer to the same file.
        sPath = TextUtils.Concatenate(configFileLocation, configFileName, "", "", "", "", "", "", "", "", "", "", "", "", "")
        ' A missing file is only logged as a warning; this method never creates a new
        ' configuration file.
        If Not fs.DoesFileExist(TextUtils.Concatenate(configFileLocation, configFileName, "", "", "", "", "", "", "", "", "", "", "", "", "")) Then
            ' The path is placed between square brackets in the message, so an empty path, or one
            ' with leading or trailing spaces, is still visible in the log.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.SerrWarning, TextUtils.Concatenate("Configuration file does not exist [", sPath, "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
            ' The caller is not told that nothing was written; the log entry is the only trace.
            Exit Sub
        End If

        ' The handler covers only the steps inside this block. An exception from ParsePath or from
        ' the existence check above would reach the caller instead of the log.
        Try

            ' The Using block closes the reader before the same file is saved at the end;
            ' saving while the reader still held the file open could fail.
            Using reader As XmlReader = XmlReader.Create(sPath, settings)
                ' Load reads the whole file into memory, so the edits below work on this copy and
                ' the disk is touched again only by the save. If the file disappears between the
                ' existence check and this point, the exception is caught and logged like any
                ' other.
                xmlOutputFile.Load(reader)
            End Using
            ' Each path is relative to the document, so PRCLIENTCONFIGURATION must be the root
            ' element. The double slashes match at any depth, and names are case-sensitive. If
            ' several elements match, only the first in document order is changed. A missing
            ' element makes SelectSingleNode return Nothing, and the assignment then throws
            ' before the save, so the file on disk keeps all its old values.
            xmlOutputFile.SelectSingleNode("PRCLIENTCONFIGURATION//TCPIPCOMMUNICATIONS//IPAddress1").InnerText = ipAddress1
            ' This uses the same lookup pattern as the line above. The argument text replaces the
            ' element's content, so an empty ipAddress2 leaves an empty element.
            xmlOutputFile.SelectSingleNode("PRCLIENTCONFIGURATION//TCPIPCOMMUNICATIONS//IPAddress2").InnerText = ipAddress2
            ' Setting InnerText replaces every child node of the element with a single text node,
            ' so any markup nested under IPAddress3 is lost.
            xmlOutputFile.SelectSingleNode("PRCLIENTCONFIGURATION//TCPIPCOMMUNICATIONS//IPAddress3").InnerText = ipAddress3
            ' CStr writes the Integer as plain decimal digits, so 8080 becomes "8080". No
            ' range check is made, so 0 or a negative number is written as given.
            xmlOutputFile.SelectSingleNode("PRCLIENTCONFIGURATION//TCPIPCOMMUNICATIONS//PortNo1").InnerText = CStr(portNumber1)
            ' The second port uses the same conversion; for example, portNumber2 = -1 is written
            ' as "-1" and 65536 as "65536".
            xmlOutputFile.SelectSingleNode("PRCLIENTCONFIGURATION//TCPIPCOMMUNICATIONS//PortNo2").InnerText = CStr(portNumber2)
            ' As with the addresses, only the first three port elements are set; any other port
            ' elements in the file keep the values they held.
            xmlOutputFile.SelectSingleNode("PRCLIENTCONFIGURATION//TCPIPCOMMUNICATIONS//PortNo3").InnerText = CStr(portNumber3)

            ' The save comes only after every element has been set, so a failure in any
            ' assignment above leaves the file exactly as it was.
            xmlOutputFile.Save(sPath)
        Catch ex As Exception
            ' Every error from reading, locating elements or saving ends here, and the caller
            ' is not told.
            ApplicationLog.LogException(ex, 0, New ErrorInfo, -1)
        End Try

    End Sub

#End Region

#Region " UpdateConfigurationFolders "

    ''' <summary>
    ''' Points six folder settings at one folder: configuration, transaction, confirmation, fuel
    ''' configuration, encryption key and log file. The new folder is neither checked for
    ''' existence nor normalised; only the location of the configuration file itself passes
    ''' through ParsePath.
    ''' </summary>
    Public Sub UpdateConfigurationFolders(ByVal configFileLocation As String, ByVal configFileName As String, ByVal newConfigFolder As String)

        ' Empty strings pass this check, so an empty newConfigFolder is written into all six
        ' elements.
        If (configFileLocation Is Nothing) Or
           (configFileName Is Nothing) Or
           (newConfigFolder Is Nothing) Then
            ' This is the same generic warning as in UpdateConnectionInfoSection, and it does not
            ' say which of the three arguments was Nothing.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.SerrWarning, "Null value(s) passed", 0, New ErrorInfo, -1)
            ' The method returns before reading anything, so the file is unchanged and the caller
            ' gets no result.
            Exit Sub
        End If

        ' Used only for the existence check below.
        Dim fs As New Library.Common.FileSystem
        ' Filled in from the normalised folder and the file name before any use.
        Dim sPath As String = ""

        ' The document's resolver is cleared as in UpdateConnectionInfoSection, so loading fetches
        ' nothing external.
        Dim xmlOutputFile As New XmlDocument With {.XmlResolver = Nothing}

        ' These reader settings match the method above: a DOCTYPE in the file raises an
        ' XmlException, which the handler below logs, and the file is left as it was.
        Dim settings As New XmlReaderSettings
        settings.DtdProcessing = DtdProcessing.Prohibit
        ' Without a resolver, the reader opens nothing beyond the file named by sPath.
        settings.XmlResolver = Nothing

        ' Only the location of the file being edited is normalised here; the folder text written
        ' into the document is used exactly as the caller passed it.
        configFileLocation = FileSystem.ParsePath(configFileLocation, FileSystem.OS.Windows)

        ' sPath serves the reader, the save and the warning message below.
        sPath = TextUtils.Concatenate(configFileLocation, configFileName, "", "", "", "", "", "", "", "", "", "", "", "", "")
        ' A missing configuration file ends the method with a warning; no file is created to hold
        ' the new folder settings.
        If Not fs.DoesFileExist(TextUtils.Concatenate(configFileLocation, configFileName, "", "", "", "", "", "", "", "", "", "", "", "", "")) Then
            ' The bracketed path in the message shows exactly which file was looked for.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.SerrWarning, TextUtils.Concatenate("Configuration file does not exist [", sPath, "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
            ' The caller is not told that the folders were not changed.
            Exit Sub
        End If

        ' The handler covers the load, the six edits and the save; exceptions from the checks
        ' above this block are not caught here.
        Try

            ' The reader is closed at End Using, before the save rewrites the same file.
            Using reader As XmlReader = XmlReader.Create(sPath, settings)
                xmlOutputFile.Load(reader)
            End Using

            ' If any of the six elements is missing, the exception stops the method before the
            ' save, and none of the six changes reach the file.
            xmlOutputFile.SelectSingleNode("PRCLIENTCONFIGURATION//SMARTMANAGER//ConfigFileLocation").InnerText = newConfigFolder
            ' The transaction folder in SMARTMANAGER gets the same text as the configuration
            ' folder. For example, newConfigFolder "D:\Cfg\" is written with its trailing
            ' backslash, and "D:\Cfg" is written without one.
            xmlOutputFile.SelectSingleNode("PRCLIENTCONFIGURATION//SMARTMANAGER//TransFileLocation").InnerText = newConfigFolder
            ' This element is in a different section, TRANSACTIONCONFIRMATION, so that section
            ' must also exist under the root, or the whole update fails.
            xmlOutputFile.SelectSingleNode("PRCLIENTCONFIGURATION//TRANSACTIONCONFIRMATION//ConfirmFileLocation").InnerText = newConfigFolder
            ' The element name ends in "Filelocation" with a lower-case l, and the XPath match is
            ' case-sensitive, so the file must use that exact spelling.
            xmlOutputFile.SelectSingleNode("PRCLIENTCONFIGURATION//FUELPROCESSING//FuelConfigFilelocation").InnerText = newConfigFolder
            ' Only the key folder setting changes; the key file itself is neither copied nor
            ' checked in the new folder.
            xmlOutputFile.SelectSingleNode("PRCLIENTCONFIGURATION//ENCRYPTION//KeyFileLocation").InnerText = newConfigFolder
            ' Only FilePath in LOGFILEINFO is changed; any other elements in that section keep
            ' their values.
            xmlOutputFile.SelectSingleNode("PRCLIENTCONFIGURATION//LOGFILEINFO//FilePath").InnerText = newConfigFolder

            ' Save writes the whole in-memory document back to sPath. Elements not edited above
            ' keep their values, although insignificant whitespace may differ from the file as it
            ' was read.
            xmlOutputFile.Save(sPath)
        Catch ex As Exception
            ' Any failure is only logged; the method has no return value to report it.
            ApplicationLog.LogException(ex, 0, New ErrorInfo, -1)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Sets the automatic currency-conversion flag in the CLIENTINFO section of the file. This
    ''' object's own flag is not changed.
    ''' </summary>
    Public Sub UpdateClientInfoSection(ByVal configFileLocation As String, ByVal configFileName As String, ByVal automaticDcc As Boolean)

        ' The Boolean argument cannot be Nothing, so only the two path strings are checked.
        If (configFileLocation Is Nothing) Or
           (configFileName Is Nothing) Then
            ' Apart from this warning, the caller gets no sign that the flag was not written.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.SerrWarning, "Null value(s) passed", 0, New ErrorInfo, -1)
            ' The method returns before any file access, so the stored flag keeps its previous
            ' value.
            Exit Sub
        End If

        ' Used only for the existence check below.
        Dim fs As New Library.Common.FileSystem
        Dim sPath As String = ""

        ' The resolver is cleared as in the two methods above, so the load fetches nothing
        ' external.
        Dim xmlOutputFile As New XmlDocument With {.XmlResolver = Nothing}

        ' The same DTD prohibition applies here: a DOCTYPE makes the load throw into the handler
        ' below.
        Dim settings As New XmlReaderSettings
        settings.DtdProcessing = DtdProcessing.Prohibit
        settings.XmlResolver = Nothing

        ' Normalising the folder first keeps the existence check, the load and the save on the
        ' same path.
        configFileLocation = FileSystem.ParsePath(configFileLocation, FileSystem.OS.Windows)

        sPath = TextUtils.Concatenate(configFileLocation, configFileName, "", "", "", "", "", "", "", "", "", "", "", "", "")
        ' A missing file means the flag is not stored anywhere, because this method creates no
        ' file.
        If Not fs.DoesFileExist(TextUtils.Concatenate(configFileLocation, configFileName, "", "", "", "", "", "", "", "", "", "", "", "", "")) Then
            ' The full path appears in brackets, so the log shows which file was expected.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.SerrWarning, TextUtils.Concatenate("Configuration file does not exist [", sPath, "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
            Exit Sub
        End If

        ' The handler catches failures from the load, the element lookup and the save.
        Try

            ' The reader is released before Save opens the same file for writing.
            Using reader As XmlReader = XmlReader.Create(sPath, settings)
                xmlOutputFile.Load(reader)
            End Using

            ' The value is written as upper-case "TRUE" or "FALSE", not in the "True"/"False"
            ' form that Boolean.ToString gives, so whatever reads the file must accept this
            ' form.
            If automaticDcc Then
                ' The element name automaticdcc is lower case, unlike the upper-case section
                ' names, and the lookup is case-sensitive, so the file must use this exact
                ' spelling.
                xmlOutputFile.SelectSingleNode("PRCLIENTCONFIGURATION//CLIENTINFO//automaticdcc").InnerText = "TRUE"
            Else
                ' If the element is missing, SelectSingleNode returns Nothing and this assignment
                ' throws. The save below is then skipped, which leaves the file as it was.
                xmlOutputFile.SelectSingleNode("PRCLIENTCONFIGURATION//CLIENTINFO//automaticdcc").InnerText = "FALSE"
            End If

            ' As in the other update methods, the whole file is rewritten from the loaded
            ' document only after the element was found and set.
            xmlOutputFile.Save(sPath)
        Catch ex As Exception
            ' Failures are only logged, so the caller cannot tell whether the flag reached the
            ' file.
            ApplicationLog.LogException(ex, 0, New ErrorInfo, -1)
        End Try

    End Sub

#End Region

#Region " Construction / Destruction "

    ''' <summary>
    ''' String settings start empty, so their getters return "" rather than Nothing until
    ''' something sets them. Where a field is assigned more than once below, every assignment
    ''' gives the same value.
    ''' </summary>
    Public Sub New()
        ' The base constructor runs before any field here is set.
        MyBase.New()
        ' Nothing in this constructor reads a configuration file, so every value below stays at
        ' its default until a property setter or other code changes it.
        m_strMerchantID = ""
        m_strClientID = ""
        ' All ten addresses start empty, matching the ten port fields that are set to 0 further
        ' down.
        m_strIPAddress1 = ""
        m_strIPAddress2 = ""
        m_strIPAddress3 = ""
        m_strIPAddress4 = ""
        m_strIPAddress5 = ""
        m_strIPAddress6 = ""
        m_strIPAddress7 = ""
        m_strIPAddress8 = ""
        m_strIPAddress9 = ""
        m_strIPAddress10 = ""
        m_strLogFilePath = ""
        m_strLogFileName = ""
        m_strFilterErrorFilePath = ""
        m_strParity = ""
        m_strSmartManagerIPAddress = ""
        m_strStatusFileLocation = ""
        m_strOfflineConfigFileLocation = ""
        m_strOfflineTransFileLocation = ""
        m_strOfflineBackupTransFileLocation = ""
        ' Folder and file-name settings start empty. UpdateConfigurationFolders changes folder
        ' elements in the file on disk but never these fields.
        m_strConfigFileLocation = ""
        m_strConfigFileName = ""
        m_strConfirmFileLocation = ""
        m_strBackupConfirmFileLocation = ""
        m_strEncryptionKeyFileLocation = ""
        m_strSmartManagerParity = ""
        m_strFuelConfigFileLocation = ""

        ' Initialize flag bitmaps ...
        m_lLoggingBitmap = 0
        ' Both protocol versions start at 3.6, while the upper limit for SmartManager is built
        ' from the string "9.6".
        m_lPrProtocolVersion = New ProtocolVersion(ProtocolVersion.SupportedVersions.v3_6)
        m_lSmProtocolVersion = New ProtocolVersion(ProtocolVersion.SupportedVersions.v3_6)
        m_lMaxSmProtocolVersion = New ProtocolVersion("9.6")
        ' Both flags start off. UpdateClientInfoSection writes the automaticdcc element in the
        ' file but does not change m_bAutomaticDcc.
        m_bSaveConfirmsForReferrals = False
        m_bAutomaticDcc = False


        m_bNotifyConfirm = False

        m_bContactlessRefunds = False

        ' Initailize strings holding time out values
        m_lPaymentTimeout = 0
        ' Flag bitmaps start at zero, meaning no bit is set.
        m_lPromptOnTillBitmap = 0
        m_bUseAuthPacketForFuel = False
        ' The chip swipe mode starts at 1, the only Integer field in this constructor given a
        ' value other than 0.
        m_lChipSwipeMode = 1
        m_lBarcodeInterval = 0
        ' The update window and the last update time both start at 0.
        m_lUpdateWindow = 0
        m_lLastUpdateTime = 0
        ' Unlike the other Boolean settings here, the PED beep starts switched on.
        m_bPedBeep = True
        m_terminalInstructionTimeOut = 0
        m_strRemoveCardTransErrorMessage = ""


        ' The gratuity settings, including the amounts, are held as strings and start empty rather
        ' than as numbers.
        m_strGratuityPromptTypeOption = ""
        m_strGratuityPromptTypePercentValues = ""
        m_strGratuityAmount = ""
        m_strGratuityPromptTypeAdditionalText = ""
        m_strGratuityMaxAmount = ""
        ' The gratuity and donation request flags start cleared, as does the contactless pre-auth
        ' flag.
        m_bGratuityRequestSent = False
        m_bContactlessPreAuthAllowed = False
        _donationRequestSent = False
        ' Assigning Nothing gives the default of the field's type: zero or False for a value type,
        ' and no object for a reference type.
        _donationPromptTimeout = Nothing
        _donationAccepted = Nothing
        'Ethernet
        m_strClientID = ""
        m_strMerchantID = ""
        m_strIPAddress1 = ""
        m_strIPAddress2 = ""
        m_strIPAddress3 = ""
        m_strIPAddress4 = ""
        m_strIPAddress5 = ""
        m_strIPAddress6 = ""
        m_strIPAddress7 = ""
        m_strIPAddress8 = ""
        m_strIPAddress9 = ""
        m_strIPAddress10 = ""
        ' Ports one to ten start at 0, and no range check is made here or in their setters.
        m_lPort1 = 0
        m_lPort2 = 0
        m_lPort3 = 0
        m_lPort4 = 0
        m_lPort5 = 0
        m_lPort6 = 0
        m_lPort7 = 0
        m_lPort8 = 0
        m_lPort9 = 0
        m_lPort10 = 0
        ' The connection timeout and the attempt count start at 0, like the per-operation timeouts
        ' that follow.
        m_lConnectTimeout = 0
        m_lConnectAttempts = 0
        ' Every timeout from here down to the ping timeout starts at 0.
        m_lPublicKeyTimeout = 0
        m_lSessionKeyTimeout = 0
        m_lLoginTimeout = 0
        m_lLogoutTimeout = 0
        m_lChangePasswordTimeout = 0
        m_lArchiveTimeout = 0
        m_lBatchTimeout = 0
        m_lBatchEnquiryTimeout = 0
        m_lCardEnquiryTimeout = 0
        m_lDccEnquiryTimeout = 0
        m_lFetchFileTimeout = 0
        m_lGratuityTimeout = 0
        m_lGenerateReportTimeout = 0
        m_lReportRecordTimeout = 0
        m_lAuthTransactionTimeout = 0
        m_lSaveTransactionTimeout = 0
        m_lCancelTransactionTimeout = 0
        m_lPingTimeout = 0

        m_strLogFilePath = ""
        m_strLogFileName = ""
        ' Logging starts disabled. This Boolean is separate from m_lLoggingBitmap, which is the
        ' value IsLoggingTypeEnabled reads.
        m_bLoggingEnabled = False

    End Sub

#End Region

    ''' <summary>
    ''' The check is a bitwise And of the stored bitmap with the flag value, and any shared bit
    ''' gives True. For example, a bitmap of 5 (binary 101) with a flag value of 4 gives 4, so True,
    ''' while a flag value of 2 gives 0, so False. Passing several flags combined returns True if
    ''' any one of them is set, and a value of 0 always returns False. Because the constructor sets
    ''' the bitmap to 0, every type reports False until the bitmap is changed.
    ''' </summary>
    Public Function IsLoggingTypeEnabled(ByVal lType As PRPARMS_LOGBITMAP) As Boolean
        ' The result depends only on the bitmap; bLoggingEnabled is not consulted.
        Return ((m_lLoggingBitmap And lType) <> 0)
    End Function

#Region " Calling Parameters ... Properties "

#Region " Ethernet "

    ' IP Addresses & Ports
    Public Property strIPAddress1() As String
        Get
            ' Setters in this class store the value as given; Nothing, empty strings and
            ' out-of-range numbers are not rejected.
            Return m_strIPAddress1
        End Get
        Set(ByVal Value As String)
            m_strIPAddress1 = Value
        End Set
    End Property

    ''' <summary>
    ''' Like strIPAddress1, this stores the value exactly as given.
    ''' </summary>
    Public Property strIPAddress2() As String
        Get
            Return m_strIPAddress2
        End Get
        Set(ByVal Value As String)
            m_strIPAddress2 = Value
        End Set
    End Property

    Public Property strIPAddress3() As String
        Get
            Return m_strIPAddress3
        End Get
        Set(ByVal Value As String)
            m_strIPAddress3 = Value
        End Set
    End Property

    ''' <summary>
    ''' Addresses four to ten exist only on this object. UpdateConnectionInfoSection writes just the
    ''' first three to the file, and no method here writes these.
    ''' </summary>
    Public Property strIPAddress4() As String
        Get
            Return m_strIPAddress4
        End Get
        Set(ByVal Value As String)
            m_strIPAddress4 = Value
        End Set
    End Property

    Public Property strIPAddress5() As String
        Get
            Return m_strIPAddress5
        End Get
        Set(ByVal Value As String)
            m_strIPAddress5 = Value
        End Set
    End Property

    Public Property strIPAddress6() As String
        Get
            Return m_strIPAddress6
        End Get
        Set(ByVal Value As String)
            m_strIPAddress6 = Value
        End Set
    End Property

    Public Property strIPAddress7() As String
        Get
            Return m_strIPAddress7
        End Get
        Set(ByVal Value As String)
            m_strIPAddress7 = Value
        End Set
    End Property

    Public Property strIPAddress8() As String
        Get
            Return m_strIPAddress8
        End Get
        Set(ByVal Value As String)
            m_strIPAddress8 = Value
        End Set
    End Property

    Public Property strIPAddress9() As String
        Get
            Return m_strIPAddress9
        End Get
        Set(ByVal Value As String)
            m_strIPAddress9 = Value
        End Set
    End Property

    Public Property strIPAddress10() As String
        Get
            Return m_strIPAddress10
        End Get
        Set(ByVal Value As String)
            m_strIPAddress10 = Value
        End Set
    End Property

    ''' <summary>
    ''' Ports are held as Integer with no check against the 0 to 65535 range.
    ''' </summary>
    Public Property lPort1() As Integer
        Get
            Return m_lPort1
        End Get
        Set(ByVal Value As Integer)
            ' Setting a port here does not change the file. UpdateConnectionInfoSection takes its
            ' ports as arguments instead of reading these properties.
            m_lPort1 = Value
        End Set
    End Property

    Public Property lPort2() As Integer
        Get
            Return m_lPort2
        End Get
        Set(ByVal Value As Integer)
            m_lPort2 = Value
        End Set
    End Property

    Public Property lPort3() As Integer
        Get
            Return m_lPort3
        End Get
        Set(ByVal Value As Integer)
            m_lPort3 = Value
        End Set
    End Property

    ''' <summary>
    ''' Ports four to ten, like addresses four to ten, are held only in memory by the code here.
    ''' </summary>
    Public Property lPort4() As Integer
        Get
            Return m_lPort4
        End Get
        Set(ByVal Value As Integer)
            m_lPort4 = Value
        End Set
    End Property

    Public Property lPort5() As Integer
        Get
            Return m_lPort5
        End Get
        Set(ByVal Value As Integer)
            m_lPort5 = Value
        End Set
    End Property

    Public Property lPort6() As Integer
        Get
            Return m_lPort6
        End Get
        Set(ByVal Value As Integer)
            m_lPort6 = Value
        End Set
    End Property

    Public Property lPort7() As Integer
        Get
            Return m_lPort7
        End Get
        Set(ByVal Value As Integer)
            m_lPort7 = Value
        End Set
    End Property

    Public Property lPort8() As Integer
        Get
            Return m_lPort8
        End Get
        Set(ByVal Value As Integer)
            m_lPort8 = Value
        End Set
    End Property

    Public Property lPort9() As Integer
        Get
            Return m_lPort9
        End Get
        Set(ByVal Value As Integer)
            m_lPort9 = Value
        End Set
    End Property

    Public Property lPort10() As Integer
        Get
            Return m_lPort10
        End Get
        Set(ByVal Value As Integer)
            m_lPort10 = Value
        End Set
    End Property

    Public Property strMerchantId() As String
        Get
            Return m_strMerchantID
        End Get
        Set(ByVal Value As String)
            m_strMerchantID = Value
        End Set
    End Property

    Public Property strClientId() As String
        Get
            Return m_strClientID
        End Get
        Set(ByVal Value As String)
            m_strClientID = Value
        End Set
    End Property

    ' Timeout periods
    Public Property lConnectTimeout() As Integer
        Get
            ' The timeouts and attempt counts start at 0 from the constructor; how 0 is
            ' treated is decided by the code that reads them.
            Return m_lConnectTimeout
        End Get
        Set(ByVal Value As Integer)
            ' A timeout value is stored unchanged, so 0 or a negative number set here reaches
            ' whatever reads it.
            m_lConnectTimeout = Value
        End Set
    End Property

    Public Property lConnectAttempts() As Integer
        Get
            Return m_lConnectAttempts
        End Get
        Set(ByVal Value As Integer)
            ' The attempt count is a plain Integer, and no minimum of one is enforced.
            m_lConnectAttempts = Value
        End Set
    End Property

    Public Property lPublicKeyTimeout() As Integer
        Get
            Return m_lPublicKeyTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lPublicKeyTimeout = Value
        End Set
    End Property

    Public Property lSessionKeyTimeout() As Integer
        Get
            Return m_lSessionKeyTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lSessionKeyTimeout = Value
        End Set
    End Property

    Public Property lLoginTimeout() As Integer
        Get
            Return m_lLoginTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lLoginTimeout = Value
        End Set
    End Property

    Public Property lLogoutTimeout() As Integer
        Get
            Return m_lLogoutTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lLogoutTimeout = Value
        End Set
    End Property

    Public Property lChangePasswordTimeout() As Integer
        Get
            Return m_lChangePasswordTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lChangePasswordTimeout = Value
        End Set
    End Property

    Public Property lArchiveTimeout() As Integer
        Get
            Return m_lArchiveTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lArchiveTimeout = Value
        End Set
    End Property

    Public Property lBatchTimeout() As Integer
        Get
            Return m_lBatchTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lBatchTimeout = Value
        End Set
    End Property

    Public Property lBatchEnquiryTimeout() As Integer
        Get
            Return m_lBatchEnquiryTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lBatchEnquiryTimeout = Value
        End Set
    End Property

    Public Property lCardEnquiryTimeout() As Integer
        Get
            Return m_lCardEnquiryTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lCardEnquiryTimeout = Value
        End Set
    End Property

    Public Property lDccEnquiryTimeout() As Integer
        Get
            Return m_lDccEnquiryTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lDccEnquiryTimeout = Value
        End Set
    End Property

    Public Property lGratuityTimeout() As Integer
        Get
            Return m_lGratuityTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lGratuityTimeout = Value
        End Set
    End Property

    Public Property lGenerateReportTimeout() As Integer
        Get
            Return m_lGenerateReportTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lGenerateReportTimeout = Value
        End Set
    End Property

    Public Property lReportRecordTimeout() As Integer
        Get
            Return m_lReportRecordTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lReportRecordTimeout = Value
        End Set
    End Property

    Public Property lAuthTransactionTimeout() As Integer
        Get
            Return m_lAuthTransactionTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lAuthTransactionTimeout = Value
        End Set
    End Property

    Public Property lSaveTransactionTimeout() As Integer
        Get
            Return m_lSaveTransactionTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lSaveTransactionTimeout = Value
        End Set
    End Property

    Public Property lCancelTransactionTimeout() As Integer
        Get
            Return m_lCancelTransactionTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lCancelTransactionTimeout = Value
        End Set
    End Property

#End Region

#Region " Logging information "

    ''' <summary>
    ''' UpdateConfigurationFolders writes the log folder into the FilePath element of the file but
    ''' leaves this property as it was.
    ''' </summary>
    Public Property strLogFilePath() As String
        Get
            Return m_strLogFilePath
        End Get
        Set(ByVal Value As String)
            m_strLogFilePath = Value
        End Set
    End Property

    ''' <summary>
    ''' None of the update methods here write the log file name to the file.
    ''' </summary>
    Public Property strLogFileName() As String
        Get
            Return m_strLogFileName
        End Get
        Set(ByVal Value As String)
            m_strLogFileName = Value
        End Set
    End Property

    ''' <summary>
    ''' This flag and the bitmap behind IsLoggingTypeEnabled are set independently; turning this on
    ''' sets no bitmap bit.
    ''' </summary>
    Public Property bLoggingEnabled() As Boolean
        Get
            Return m_bLoggingEnabled
        End Get
        Set(ByVal Value As Boolean)
            m_bLoggingEnabled = Value
        End Set
    End Property

#End Region

#Region " Obsolete parameters "

    ''' <summary>
    ''' The constructor sets this field to 0, and the property stays fully readable and writable.
    ''' </summary>
    Public Property lPingTimeout() As Integer
        Get
            Return m_lPingTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lPingTimeout = Value
        End Set
    End Property

    ''' <summary>
    ''' Like the ping timeout, this field is set to 0 by the constructor.
    ''' </summary>
    Public Property lFetchFileTimeout() As Integer
        Get
            Return m_lFetchFileTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lFetchFileTimeout = Value
        End Set
    End Property

    ''' <summary>
    ''' The constructor does not assign m_bFilterErrors, so it keeps whatever value the field has
    ''' when the object is created.
    ''' </summary>
    Public Property bFilterErrors() As Boolean
        Get
            Return m_bFilterErrors
        End Get
        Set(ByVal Value As Boolean)
            m_bFilterErrors = Value
        End Set
    End Property

    ''' <summary>
    ''' The constructor sets this path to "", so the getter returns an empty string until a value is
    ''' assigned.
    ''' </summary>
    Public Property strFilterErrorFilePath() As String
        Get
            Return m_strFilterErrorFilePath
        End Get
        Set(ByVal Value As String)
            m_strFilterErrorFilePath = Value
        End Set
    End Property

    ''' <summary>
    ''' The constructor assigns neither this timeout nor the start timeout below.
    ''' </summary>
    Public Property lEndSessionTimeout() As Integer
        Get
            Return m_lEndSessionTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lEndSessionTimeout = Value
        End Set
    End Property

    Public Property lStartPayRouterTimeout() As Integer
        Get
            Return m_lStartPayRouterTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lStartPayRouterTimeout = Value
        End Set
    End Property

    ''' <summary>
    ''' Control-packet and processing-packet logging are separate Booleans, not bits of the bitmap
    ''' read by IsLoggingTypeEnabled.
    ''' </summary>
    Public Property bLogControlPackets() As Boolean
        Get
            Return m_bLogControlPackets
        End Get
        Set(ByVal Value As Boolean)
            m_bLogControlPackets = Value
        End Set
    End Property

    Public Property bLogProcessingPackets() As Boolean
        Get
            Return m_bLogProcessingPackets
        End Get
        Set(ByVal Value As Boolean)
            m_bLogProcessingPackets = Value
        End Set
    End Property

#End Region

#Region " Serial Information "

    ''' <summary>
    ''' An enum-typed property accepts any value of the enum's underlying type converted to it,
    ''' including one with no named member, because the setter makes no check.
    ''' </summary>
    Public Property lEncryptionType() As PRClientParms.PRPARMS_ENCRYPTION
        Get
            Return m_lEncryptionType
        End Get
        Set(ByVal Value As PRClientParms.PRPARMS_ENCRYPTION)
            m_lEncryptionType = Value
        End Set
    End Property

    Public Property lOperatingMode() As PRClientParms.PRPARMS_OPERATINGMODE
        Get
            Return m_lOperatingMode
        End Get
        Set(ByVal Value As PRClientParms.PRPARMS_OPERATINGMODE)
            m_lOperatingMode = Value
        End Set
    End Property

    ''' <summary>
    ''' A Short holds -32768 to 32767, and nothing here ties the value to a port that exists.
    ''' </summary>
    Public Property iComPort() As Short
        Get
            Return m_iComPort
        End Get
        Set(ByVal Value As Short)
            m_iComPort = Value
        End Set
    End Property

    ''' <summary>
    ''' The baud rate is stored as given; no list of allowed rates is checked.
    ''' </summary>
    Public Property lBaudRate() As Integer
        Get
            Return m_lBaudRate
        End Get
        Set(ByVal Value As Integer)
            m_lBaudRate = Value
        End Set
    End Property

    ''' <summary>
    ''' Parity is held as text, starts as "" from the constructor, and is not matched against any
    ''' set of allowed values.
    ''' </summary>
    Public Property strParity() As String
        Get
            Return m_strParity
        End Get
        Set(ByVal Value As String)
            m_strParity = Value
        End Set
    End Property

    ''' <summary>
    ''' The data bit count is stored without a range check.
    ''' </summary>
    Public Property iDatabits() As Short
        Get
            Return m_iDatabits
        End Get
        Set(ByVal Value As Short)
            m_iDatabits = Value
        End Set
    End Property

    ''' <summary>
    ''' A Double can hold 1.5 as well as whole stop-bit counts.
    ''' </summary>
    Public Property dStopbit() As Double
        Get
            Return m_dStopBit
        End Get
        Set(ByVal Value As Double)
            m_dStopBit = Value
        End Set
    End Property

    ''' <summary>
    ''' Flow control is a Short code, and its meaning is decided by the code that reads it.
    ''' </summary>
    Public Property iFlowControl() As Short
        Get
            Return m_iFlowControl
        End Get
        Set(ByVal Value As Short)
            m_iFlowControl = Value
        End Set
    End Property

    ''' <summary>
    ''' The serial attempt count is stored as given, so 0 is accepted.
    ''' </summary>
    Public Property lSerialPacketAttempts() As Integer
        Get
            Return m_lSerialPacketAttempts
        End Get
        Set(ByVal Value As Integer)
            m_lSerialPacketAttempts = Value
        End Set
    End Property

    ''' <summary>
    ''' The auto-response flags, like the Boolean local privileges below, are not assigned by the
    ''' constructor.
    ''' </summary>
    Public Property bAutoResponseLogin() As Boolean
        Get
            Return m_bAutoResponseLogin
        End Get
        Set(ByVal Value As Boolean)
            m_bAutoResponseLogin = Value
        End Set
    End Property

    Public Property bAutoResponseLogout() As Boolean
        Get
            Return m_bAutoResponseLogout
        End Get
        Set(ByVal Value As Boolean)
            m_bAutoResponseLogout = Value
        End Set
    End Property

    Public Property bAutoResponseChangePassword() As Boolean
        Get
            Return m_bAutoResponseChangePassword
        End Get
        Set(ByVal Value As Boolean)
            m_bAutoResponseChangePassword = Value
        End Set
    End Property

    Public Property bAutoResponseEndSession() As Boolean
        Get
            Return m_bAutoResponseEndSession
        End Get
        Set(ByVal Value As Boolean)
            m_bAutoResponseEndSession = Value
        End Set
    End Property

    ''' <summary>
    ''' Each local privilege below is a separate field with no link to the others; setting one
    ''' changes none of the rest.
    ''' </summary>
    Public Property bLocalPrivMailOrder() As Boolean
        Get
            Return m_bLocalPrivMailOrder
        End Get
        Set(ByVal Value As Boolean)
            m_bLocalPrivMailOrder = Value
        End Set
    End Property

    Public Property bLocalPrivCustomerPresent() As Boolean
        Get
            Return m_bLocalPrivCustomerPresent
        End Get
        Set(ByVal Value As Boolean)
            m_bLocalPrivCustomerPresent = Value
        End Set
    End Property

    Public Property bLocalPrivECommerce() As Boolean
        Get
            Return m_bLocalPrivECommerce
        End Get
        Set(ByVal Value As Boolean)
            m_bLocalPrivECommerce = Value
        End Set
    End Property

    Public Property bLocalPrivContinuousOrder() As Boolean
        Get
            Return m_bLocalPrivContinuousOrder
        End Get
        Set(ByVal Value As Boolean)
            m_bLocalPrivContinuousOrder = Value
        End Set
    End Property

    Public Property bLocalPrivKeyEntry() As Boolean
        Get
            Return m_bLocalPrivKeyEntry
        End Get
        Set(ByVal Value As Boolean)
            m_bLocalPrivKeyEntry = Value
        End Set
    End Property

    Public Property bLocalPrivSwipeEntry() As Boolean
        Get
            Return m_bLocalPrivSwipeEntry
        End Get
        Set(ByVal Value As Boolean)
            m_bLocalPrivSwipeEntry = Value
        End Set
    End Property

    Public Property bLocalPrivDipEntry() As Boolean
        Get
            Return m_bLocalPrivDipEntry
        End Get
        Set(ByVal Value As Boolean)
            m_bLocalPrivDipEntry = Value
        End Set
    End Property

    Public Property bLocalPrivConfiguration() As Boolean
        Get
            Return m_bLocalPrivConfiguration
        End Get
        Set(ByVal Value As Boolean)
            m_bLocalPrivConfiguration = Value
        End Set
    End Property

    ''' <summary>
    ''' The gratuity, report, batch enquiry, search, cancel and end-session privileges use the
    ''' PRPARMS_LOCALPRIVILEGE enum rather than True or False.
    ''' </summary>
    Public Property lLocalPrivGratuity() As PRClientParms.PRPARMS_LOCALPRIVILEGE
        Get
            Return m_lLocalPrivGratuity
        End Get
        Set(ByVal Value As PRClientParms.PRPARMS_LOCALPRIVILEGE)
            m_lLocalPrivGratuity = Value
        End Set
    End Property

    Public Property lLocalPrivReport() As PRClientParms.PRPARMS_LOCALPRIVILEGE
        Get
            Return m_lLocalPrivReport
        End Get
        Set(ByVal Value As PRClientParms.PRPARMS_LOCALPRIVILEGE)
            m_lLocalPrivReport = Value
        End Set
    End Property

    Public Property bLocalPrivArchive() As Boolean
        Get
            Return m_bLocalPrivArchive
        End Get
        Set(ByVal Value As Boolean)
            m_bLocalPrivArchive = Value
        End Set
    End Property

    Public Property bLocalPrivBatch() As Boolean
        Get
            Return m_bLocalPrivBatch
        End Get
        Set(ByVal Value As Boolean)
            m_bLocalPrivBatch = Value
        End Set
    End Property

    Public Property lLocalPrivBatchEnquiry() As PRClientParms.PRPARMS_LOCALPRIVILEGE
        Get
            Return m_lLocalPrivBatchEnquiry
        End Get
        Set(ByVal Value As PRClientParms.PRPARMS_LOCALPRIVILEGE)
            m_lLocalPrivBatchEnquiry = Value
        End Set
    End Property

    Public Property lLocalPrivSearchTransaction() As PRClientParms.PRPARMS_LOCALPRIVILEGE
        Get
            Return m_lLocalPrivSearchTransaction
        End Get
        Set(ByVal Value As PRClientParms.PRPARMS_LOCALPRIVILEGE)
            m_lLocalPrivSearchTransaction = Value
        End Set
    End Property

    Public Property lLocalPrivCancelTransaction() As PRClientParms.PRPARMS_LOCALPRIVILEGE
        Get
            Return m_lLocalPrivCancelTransaction
        End Get
        Set(ByVal Value As PRClientParms.PRPARMS_LOCALPRIVILEGE)
            m_lLocalPrivCancelTransaction = Value
        End Set
    End Property

    Public Property lLocalPrivEndSession() As PRClientParms.PRPARMS_LOCALPRIVILEGE
        Get
            Return m_lLocalPrivEndSession
        End Get
        Set(ByVal Value As PRClientParms.PRPARMS_LOCALPRIVILEGE)
            m_lLocalPrivEndSession = Value
        End Set
    End Property

    ''' <summary>
    ''' The serial acknowledgement timeout is not set by the constructor.
    ''' </summary>
    Public Property lSerialACKTimeout() As Integer
        Get
            Return m_lSerialACKTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lSerialACKTimeout = Value
        End Set
    End Property

    Public Property bSerialExpectDelayPackets() As Boolean
        Get
            Return m_bSerialExpectDelayPackets
        End Get
        Set(ByVal Value As Boolean)
            m_bSerialExpectDelayPackets = Value
        End Set
    End Property

    ''' <summary>
    ''' The pre-auth info timeout is not set by the constructor either.
    ''' </summary>
    Public Property lPreAuthInfoTimeout() As Integer
        Get
            Return m_lPreAuthInfoTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lPreAuthInfoTimeout = Value
        End Set
    End Property

#End Region

#Region " Report Conversion information "

    ''' <summary>
    ''' The two report conversion flags are stored independently of each other.
    ''' </summary>
    Public Property bConvertReportDates() As Boolean
        Get
            Return m_bConvertReportDates
        End Get
        Set(ByVal Value As Boolean)
            m_bConvertReportDates = Value
        End Set
    End Property

    Public Property bConvertReportFieldsToVerbose() As Boolean
        Get
            Return m_bConvertReportFieldsToVerbose
        End Get
        Set(ByVal Value As Boolean)
            m_bConvertReportFieldsToVerbose = Value
        End Set
    End Property

#End Region

#Region " SmartManager Information "

    ''' <summary>
    ''' This flag is stored as given, and nothing here checks it against the SmartManager address or
    ''' port.
    ''' </summary>
    Public Property bInternalSmartManagerComms() As Boolean
        Get
            Return m_bInternalSmartManagerComms
        End Get
        Set(ByVal Value As Boolean)
            m_bInternalSmartManagerComms = Value
        End Set
    End Property

    ''' <summary>
    ''' This address and the port below are separate from addresses one to ten and are not written
    ''' by UpdateConnectionInfoSection. The constructor sets the address to "" but does not assign
    ''' the port.
    ''' </summary>
    Public Property strSmartManagerIPAddress() As String
        Get
            Return m_strSmartManagerIPAddress
        End Get
        Set(ByVal Value As String)
            m_strSmartManagerIPAddress = Value
        End Set
    End Property

    ''' <summary>
    ''' The port is an Integer with no 0 to 65535 range check.
    ''' </summary>
    Public Property lSmartManagerPortNo() As Integer
        Get
            Return m_lSmartManagerPortNo
        End Get
        Set(ByVal Value As Integer)
            m_lSmartManagerPortNo = Value
        End Set
    End Property

    Public Property lSmartManagerGeneralTimeout() As Integer
        Get
            Return m_lSmartManagerGeneralTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lSmartManagerGeneralTimeout = Value
        End Set
    End Property

    Public Property lSmartManagerConnectionAttempts() As Integer
        Get
            Return m_lSmartManagerConnectionAttempts
        End Get
        Set(ByVal Value As Integer)
            m_lSmartManagerConnectionAttempts = Value
        End Set
    End Property

    Public Property lSmartManagerConnectionTimeout() As Integer
        Get
            Return m_lSmartManagerConnectionTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lSmartManagerConnectionTimeout = Value
        End Set
    End Property

    ''' <summary>
    ''' Like the other enum-typed properties, this accepts any converted value of the enum's
    ''' underlying type.
    ''' </summary>
    Public Property lSmartManagerConnectionMode() As PRClientParms.PRPARMS_SMCONNECTIONMODE
        Get
            Return m_lSmartManagerConnectionMode
        End Get
        Set(ByVal Value As PRClientParms.PRPARMS_SMCONNECTIONMODE)
            m_lSmartManagerConnectionMode = Value
        End Set
    End Property

#End Region

#End Region

End Class
