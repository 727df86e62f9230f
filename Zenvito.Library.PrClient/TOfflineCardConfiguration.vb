' Loads an offline card configuration XML file into memory and writes single GENERAL values back
' to it. ReadConfiguration must run first: it fills the scalar fields from the first GENERAL
' element and, unless told to stop there, fills one string array and one count per record section
' through ReadSection. Callers then read scalars through the read-only properties and records
' through GetRecord, bounding indices by the matching count property. Each Update method reloads
' the file from disk, edits one GENERAL element and saves. Only after that does it copy the new
' value into the matching field, so the cache follows the file when a save succeeds.
Imports System.Xml
Imports Zenvito.Library.Common

Friend Class TOfflineCardConfiguration

    ''' <summary>
    ''' Only failures in ReadConfiguration set these two fields, and a later successful read leaves
    ''' the earlier message and code in place.
    ''' </summary>
    Private m_strErrorMessage As String = ""
    Private m_lErrorCode As Long = 0
    Private m_lClientPrivilege As Long = 0
    Private m_lPosFeatures As Long = 0
    Private m_strReceiptRules As String = ""
    ''' <summary>
    ''' Each record array starts with one empty entry, so GetRecord with index 0 returns an empty
    ''' string before any read, while the matching count stays 0.
    ''' </summary>
    Private m_strCardRanges() As String = {""}
    Private m_lCardRangeCount As Long = 0
    Private m_strLimits() As String = {""}
    Private m_lLimitsCount As Long = 0
    Private m_strCurrencies() As String = {""}
    Private m_lCurrencyCount As Long = 0
    Private m_strAcquirers() As String = {""}
    Private m_lAcquirerCount As Long = 0
    Private m_strExtraFields() As String = {""}
    Private m_lExtraFieldsCount As Long = 0
    Private m_strCardSchemeRules() As String = {""}
    Private m_lCardSchemeRuleCount As Long = 0
    Private m_strCardTypes() As String = {""}
    Private m_lCardTypeCount As Long = 0
    Private m_strEmvAids() As String = {""}
    Private m_lEmvAidCount As Long = 0
    ''' <summary>
    ''' These three fields are filled from GENERAL MaxTransactions, MaxValue and MaxDays, in that
    ''' order, and stay 0 until a read finds those elements.
    ''' </summary>
    Private m_lMaxOfflineTxnCount As Long
    Private m_lMaxOfflineAmount As Long
    Private m_lMaxOfflineDays As Long
    ''' <summary>
    ''' This field is declared Integer but is exposed as Long by lkeySlotIndex.
    ''' </summary>
    Private m_lKeySlotIndex As Integer
    Private m_strSupportedCardScheme As String = ""
    Private m_strUnSupportedDataEntryTypes As String = ""
    Private m_strCardSchemePinSlots As String = ""
    ''' <summary>
    ''' Selects which cached record array GetRecord reads; each value pairs with one section tag
    ''' that ReadSection loads.
    ''' </summary>
    Public Enum OFFLINE_SECTION
        OFFLINE_SECT_CARDRANGE = 0
        OFFLINE_SECT_LIMITS = 1
        OFFLINE_SECT_CURRENCY = 2
        OFFLINE_SECT_ACQUIRER = 3
        OFFLINE_SECT_EXTRAFIELDS = 4
        OFFLINE_SECT_SCHEMERULES = 5
        OFFLINE_SECT_CARDTYPE = 6
        OFFLINE_SECT_EMVAIDS = 7
    End Enum

    Private Const CONFIGFILE_EXTENSION As String = ".xml"

    ''' <summary>
    ''' These section names go to GetElementsByTagName, which matches case-sensitively and takes the
    ''' first element with that name anywhere in the document.
    ''' </summary>
    Private Const SECTION_GENERAL As String = "GENERAL"
    Private Const SECTION_CARDRANGE As String = "CARDRANGE"
    Private Const SECTION_LIMITS As String = "LIMITS"
    Private Const SECTION_CURRENCY As String = "CURRENCY"
    Private Const SECTION_ACQUIRER As String = "ACQUIRER"
    Private Const SECTION_EXTRAFIELDS As String = "EXTRAFIELDS"
    Private Const SECTION_SCHEMERULES As String = "SCHEMERULES"
    Private Const SECTION_CARDTYPE As String = "CARDTYPE"
    Private Const SECTION_EMVAIDS As String = "EMVAIDS"

    ''' <summary>
    ''' These are child element names inside GENERAL. ReadConfiguration compares them upper-cased,
    ''' so their case in the file does not matter, while the Update methods match them
    ''' case-sensitively in XPath.
    ''' </summary>
    Private Const ITEM_PRIVILEGES As String = "ClientPrivileges"
    Private Const ITEM_POSFEATURES As String = "PosFeatures"
    Private Const ITEM_RECEIPTINFO As String = "ReceiptRules"
    Private Const ITEM_KEYSLOTINDEX As String = "KeySlotIndex"
    Private Const ITEM_SUPPORTEDCARDSCHEME As String = "SupportedCardScheme"
    Private Const ITEM_CARDSCHEMEPINSLOTS As String = "CardSchemePinSlots"
    Private Const ITEM_UNSUPPORTEDDATAENTRYTYPES As String = "UnSupportedDataEntryTypes"
    Private Const ITEM_MAXVALUE As String = "MaxValue"
    Private Const ITEM_MAXTRANS As String = "MaxTransactions"
    Private Const ITEM_MAXDAYS As String = "MaxDays"

    ''' <summary>
    ''' Returns 0 when the file was read or was missing, and 1 only when an exception was caught. A
    ''' missing file is reported through lErrorCode and strErrorMessage, so callers must check those
    ''' as well as the return value. When bReadGeneralSectionOnly is True, the section arrays and
    ''' counts keep whatever an earlier call stored.
    ''' </summary>
    Public Function ReadConfiguration(ByVal strConfigFileLoc As String, ByVal strConfigFileName As String, ByVal bReadGeneralSectionOnly As Boolean) As Long

        Dim lRet As Long
        Dim oXmlDoc As New Xml.XmlDocument
        oXmlDoc.XmlResolver = Nothing ' Mitigation for XXE vulnerability
        Dim oXmlSections As System.Xml.XmlNodeList
        Dim lLoop As Long
        Dim strConfigFile As String
        Dim configurationFileSettings As New XmlReaderSettings()
        ' Prohibit makes the reader throw on any DTD, which lands in the Catch below and returns 1
        ' with the read-failure code.
        configurationFileSettings.DtdProcessing = DtdProcessing.Prohibit
        configurationFileSettings.XmlResolver = Nothing ' Mitigated for XXE vulnerability
        lRet = 1

        Try

            ' The load path applies ParsePath to the folder before the name and extension are
            ' appended.
            strConfigFile = TextUtils.Concatenate(FileSystem.ParsePath(strConfigFileLoc), strConfigFileName, CONFIGFILE_EXTENSION)

            Dim fs As New FileSystem
            If Not fs.DoesFileExist(strConfigFileLoc + strConfigFileName + CONFIGFILE_EXTENSION) Then
                ' A missing file sets the error fields without throwing, so lRet still becomes 0
                ' below.
                m_strErrorMessage = "Card Configuration file does not exist"
                m_lErrorCode = ERRNO_CARDCONFIG_FILENOTEXIST
            Else

                ' The Using block closes the reader, and with it the file, as soon as the document
                ' is loaded.
                Using objReader As XmlReader = XmlReader.Create(strConfigFile, configurationFileSettings)
                    oXmlDoc.Load(objReader)
                End Using

                ' Read 'general' information which appears in every card configuration file
                oXmlSections = oXmlDoc.GetElementsByTagName(SECTION_GENERAL)
                ' Only the first GENERAL element is read; if there is none, the scalar fields keep
                ' their previous values.
                If oXmlSections.Count > 0 Then
                    ' Each child name is trimmed and upper-cased before matching, so <maxvalue>
                    ' and <MaxValue> both set m_lMaxOfflineAmount. Unknown names are ignored, and
                    ' a name repeated later in the section overwrites the earlier value.
                    For lLoop = 0 To oXmlSections.Item(0).ChildNodes.Count - 1
                        Dim strField As String = VB6Wrapper.Trim(VB6Wrapper.UCase(oXmlSections.Item(0).ChildNodes.Item(lLoop).Name))
                        ' Special code to allow 'clientPrivilege' to exist in a configuration file (however
                        ' this is not used anymore)
                        If (strField = ITEM_PRIVILEGES.ToUpper()) Then
                            m_lClientPrivilege = TextUtils.ConvertToInt(VB6Wrapper.Trim(oXmlSections.Item(0).ChildNodes.Item(lLoop).InnerText))
                        ElseIf strField = ITEM_POSFEATURES.ToUpper() Then
                            m_lPosFeatures = TextUtils.ConvertToInt(VB6Wrapper.Trim(oXmlSections.Item(0).ChildNodes.Item(lLoop).InnerText))
                        ElseIf strField = ITEM_RECEIPTINFO.ToUpper() Then
                            m_strReceiptRules = VB6Wrapper.Trim(oXmlSections.Item(0).ChildNodes.Item(lLoop).InnerText)
                        ElseIf strField = ITEM_MAXVALUE.ToUpper() Then
                            ' The element names differ from the fields: MaxValue feeds the amount
                            ' limit, and MaxTransactions below feeds the count limit.
                            m_lMaxOfflineAmount = TextUtils.ConvertToInt(VB6Wrapper.Trim(oXmlSections.Item(0).ChildNodes.Item(lLoop).InnerText))
                        ElseIf strField = ITEM_MAXTRANS.ToUpper() Then
                            m_lMaxOfflineTxnCount = TextUtils.ConvertToInt(VB6Wrapper.Trim(oXmlSections.Item(0).ChildNodes.Item(lLoop).InnerText))
                        ElseIf strField = ITEM_MAXDAYS.ToUpper() Then
                            m_lMaxOfflineDays = TextUtils.ConvertToInt(VB6Wrapper.Trim(oXmlSections.Item(0).ChildNodes.Item(lLoop).InnerText))
                        ElseIf strField = ITEM_KEYSLOTINDEX.ToUpper() Then
                            m_lKeySlotIndex = TextUtils.ConvertToInt(VB6Wrapper.Trim(oXmlSections.Item(0).ChildNodes.Item(lLoop).InnerText))
                        ElseIf strField = ITEM_SUPPORTEDCARDSCHEME.ToUpper() Then
                            m_strSupportedCardScheme = VB6Wrapper.Trim(VB6Wrapper.Trim(oXmlSections.Item(0).ChildNodes.Item(lLoop).InnerText))
                        ElseIf strField = ITEM_CARDSCHEMEPINSLOTS.ToUpper() Then
                            m_strCardSchemePinSlots = VB6Wrapper.Trim(VB6Wrapper.Trim(oXmlSections.Item(0).ChildNodes.Item(lLoop).InnerText))
                        ElseIf strField = ITEM_UNSUPPORTEDDATAENTRYTYPES.ToUpper() Then
                            m_strUnSupportedDataEntryTypes = VB6Wrapper.Trim(VB6Wrapper.Trim(oXmlSections.Item(0).ChildNodes.Item(lLoop).InnerText))
                        End If
                    Next
                End If

                ' Now read sub-sections
                If bReadGeneralSectionOnly = False Then
                    ' Each call resets one count and refills one array; the calls are independent
                    ' because each section is looked up on its own.
                    ReadSection(SECTION_CARDRANGE, oXmlDoc, m_strCardRanges, m_lCardRangeCount)
                    ReadSection(SECTION_LIMITS, oXmlDoc, m_strLimits, m_lLimitsCount)
                    ReadSection(SECTION_CURRENCY, oXmlDoc, m_strCurrencies, m_lCurrencyCount)
                    ReadSection(SECTION_ACQUIRER, oXmlDoc, m_strAcquirers, m_lAcquirerCount)
                    ReadSection(SECTION_EXTRAFIELDS, oXmlDoc, m_strExtraFields, m_lExtraFieldsCount)
                    ReadSection(SECTION_SCHEMERULES, oXmlDoc, m_strCardSchemeRules, m_lCardSchemeRuleCount)
                    ReadSection(SECTION_CARDTYPE, oXmlDoc, m_strCardTypes, m_lCardTypeCount)
                    ReadSection(SECTION_EMVAIDS, oXmlDoc, m_strEmvAids, m_lEmvAidCount)
                End If
            End If
            ' Reached both after a successful load and after the missing-file branch.
            lRet = 0

        Catch ex As Exception
            ' Malformed XML, a prohibited DTD or an unreadable file all end here. Fields assigned
            ' before the exception keep their new values.
            m_strErrorMessage = "Failed reading offline configuration file - " & ex.Message
            m_lErrorCode = ERRNO_OFFLINETX_READFILEFAILURE
            TPRClientLog.Logit(m_strErrorMessage, False)
        End Try

        Return lRet

    End Function

    ''' <summary>
    ''' Writes the value as decimal text into the existing PosFeatures element and refreshes
    ''' m_lPosFeatures. Unlike the three string updates below, it never creates the element: if the
    ''' path finds nothing, the InnerText access throws, the exception is swallowed, and neither the
    ''' file nor the field changes. All errors are silent, so callers get no sign of success.
    ''' </summary>
    Public Sub UpdatePosFeatures(ByVal strConfigFileLoc As String, ByVal strConfigFileName As String, ByVal lPosFeatures As Integer)
        Try
            Dim oXmlDoc As New Xml.XmlDocument
            oXmlDoc.XmlResolver = Nothing ' Mitigation for XXE vulnerability
            Dim fs As New FileSystem
            Dim strConfigFile As String = TextUtils.Concatenate(FileSystem.ParsePath(strConfigFileLoc), strConfigFileName & CONFIGFILE_EXTENSION)
            Dim configurationFileSettings As New XmlReaderSettings()
            configurationFileSettings.DtdProcessing = DtdProcessing.Prohibit
            configurationFileSettings.XmlResolver = Nothing ' Mitigated for XXE vulnerability
            ' The check uses the same ParsePath-based path as the load and the save, so all three
            ' target one file.
            If Not fs.DoesFileExist(strConfigFile) Then
                TPRClientLog.Logit("Offline configuraturation file not found - unable to update POS Feature value from server", True)
                Return
            End If
            ' The reader must be closed before Save writes back to the same path, and the end of
            ' the Using block ensures this.
            Using objReader As XmlReader = XmlReader.Create(strConfigFile, configurationFileSettings)
                oXmlDoc.Load(objReader)
            End Using
            ' The XPath starts at the document, so the root element must be
            ' OFFLINECARDCONFIGURATION, and the double slashes accept GENERAL and PosFeatures at
            ' any depth below it. For example, 37 is stored as "37", and a later ReadConfiguration
            ' parses it back through ConvertToInt.
            oXmlDoc.SelectSingleNode("OFFLINECARDCONFIGURATION//GENERAL//PosFeatures").InnerText = CStr(lPosFeatures)
            oXmlDoc.Save(TextUtils.Concatenate(FileSystem.ParsePath(strConfigFileLoc), strConfigFileName & CONFIGFILE_EXTENSION))
            ' This is set only after Save returns, so a failed save leaves the cached value
            ' unchanged.
            m_lPosFeatures = lPosFeatures
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Sets SupportedCardScheme, creating the element if it is missing. An existing element gets
    ''' the value as given. A new element is appended under the first direct
    ''' OFFLINECARDCONFIGURATION/GENERAL child and left empty when the value is null or empty.
    ''' Exceptions are swallowed, including the one raised when no such GENERAL exists.
    ''' </summary>
    Public Sub UpdateSupportedCardScheme(ByVal strConfigFileLoc As String, ByVal strConfigFileName As String, ByVal strSupportedCardScheme As String)
        Try
            Dim oXmlDoc As New Xml.XmlDocument
            oXmlDoc.XmlResolver = Nothing ' Mitigation for XXE vulnerability
            Dim fs As New FileSystem
            Dim strConfigFile As String = TextUtils.Concatenate(FileSystem.ParsePath(strConfigFileLoc), strConfigFileName & CONFIGFILE_EXTENSION)
            Dim configurationFileSettings As New XmlReaderSettings()
            configurationFileSettings.DtdProcessing = DtdProcessing.Prohibit
            configurationFileSettings.XmlResolver = Nothing ' Mitigated for XXE vulnerability
            If Not fs.DoesFileExist(strConfigFile) Then
                TPRClientLog.Logit("Offline configuraturation file not found - unable to update POS Feature value from server", True)
                Return
            End If
            Using objReader As XmlReader = XmlReader.Create(strConfigFile, configurationFileSettings)
                oXmlDoc.Load(objReader)
            End Using

            Dim lNode As Xml.XmlNode
            ' The lookup uses descendant steps while creation uses a direct-child path, so an
            ' element nested deeper under GENERAL is updated in place rather than duplicated.
            lNode = oXmlDoc.SelectSingleNode("OFFLINECARDCONFIGURATION//GENERAL//SupportedCardScheme")
            If lNode IsNot Nothing Then
                lNode.InnerText = strSupportedCardScheme
            Else
                ' If the root or GENERAL is absent, rootNode is Nothing and AppendChild throws
                ' into the empty Catch, so the file is not saved.
                Dim rootNode As Xml.XmlElement = CType(oXmlDoc.SelectSingleNode("OFFLINECARDCONFIGURATION/GENERAL", Nothing), Xml.XmlElement)
                ' Passing Nothing as the namespace creates an unprefixed element in no namespace,
                ' which the unprefixed XPath lookups will find on the next call.
                Dim el As Xml.XmlElement = CType(oXmlDoc.CreateNode(Xml.XmlNodeType.Element, ITEM_SUPPORTEDCARDSCHEME, Nothing), Xml.XmlElement)

                If Not String.IsNullOrEmpty(strSupportedCardScheme) Then
                    el.InnerText = strSupportedCardScheme
                End If
                rootNode.AppendChild(el)
            End If

            oXmlDoc.Save(TextUtils.Concatenate(FileSystem.ParsePath(strConfigFileLoc), strConfigFileName & CONFIGFILE_EXTENSION))
            ' Stores the argument exactly as passed, Nothing included, and only after Save
            ' succeeds.
            m_strSupportedCardScheme = strSupportedCardScheme
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Same flow as UpdateSupportedCardScheme, applied to the UnSupportedDataEntryTypes element and
    ''' m_strUnSupportedDataEntryTypes: update in place, or create an empty or filled element under
    ''' GENERAL, then save and cache.
    ''' </summary>
    Public Sub UpdateUnSupportedDataEntryTypes(ByVal strConfigFileLoc As String, ByVal strConfigFileName As String, ByVal strUnSupportedDataEntryTypes As String)
        Try
            Dim oXmlDoc As New Xml.XmlDocument
            oXmlDoc.XmlResolver = Nothing ' Mitigation for XXE vulnerability
            Dim fs As New FileSystem
            Dim strConfigFile As String = TextUtils.Concatenate(FileSystem.ParsePath(strConfigFileLoc), strConfigFileName & CONFIGFILE_EXTENSION)
            Dim configurationFileSettings As New XmlReaderSettings()
            configurationFileSettings.DtdProcessing = DtdProcessing.Prohibit
            configurationFileSettings.XmlResolver = Nothing ' Mitigated for XXE vulnerability
            If Not fs.DoesFileExist(strConfigFile) Then
                TPRClientLog.Logit("Offline configuraturation file not found - unable to update UnSupportedDataEntryTypes value from server", True)
                Return
            End If
            Using objReader As XmlReader = XmlReader.Create(strConfigFile, configurationFileSettings)
                oXmlDoc.Load(objReader)
            End Using

            Dim lNode As Xml.XmlNode
            lNode = oXmlDoc.SelectSingleNode("OFFLINECARDCONFIGURATION//GENERAL//UnSupportedDataEntryTypes")
            If lNode IsNot Nothing Then
                lNode.InnerText = strUnSupportedDataEntryTypes
            Else
                Dim rootNode As Xml.XmlElement = CType(oXmlDoc.SelectSingleNode("OFFLINECARDCONFIGURATION/GENERAL", Nothing), Xml.XmlElement)
                Dim el As Xml.XmlElement = CType(oXmlDoc.CreateNode(Xml.XmlNodeType.Element, ITEM_UNSUPPORTEDDATAENTRYTYPES, Nothing), Xml.XmlElement)
                If Not String.IsNullOrEmpty(strUnSupportedDataEntryTypes) Then
                    el.InnerText = strUnSupportedDataEntryTypes
                End If
                rootNode.AppendChild(el)
            End If
            oXmlDoc.Save(TextUtils.Concatenate(FileSystem.ParsePath(strConfigFileLoc), strConfigFileName & CONFIGFILE_EXTENSION))
            m_strUnSupportedDataEntryTypes = strUnSupportedDataEntryTypes
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Same flow as UpdateSupportedCardScheme, applied to the CardSchemePinSlots element and
    ''' m_strCardSchemePinSlots, with every error swallowed.
    ''' </summary>
    Public Sub UpdateCardSchemePinSlots(ByVal strConfigFileLoc As String, ByVal strConfigFileName As String, ByVal strCardSchemePinSlots As String)
        Try
            Dim oXmlDoc As New Xml.XmlDocument
            oXmlDoc.XmlResolver = Nothing ' Mitigation for XXE vulnerability
            Dim fs As New FileSystem
            Dim strConfigFile As String = TextUtils.Concatenate(FileSystem.ParsePath(strConfigFileLoc), strConfigFileName & CONFIGFILE_EXTENSION)
            Dim configurationFileSettings As New XmlReaderSettings()
            configurationFileSettings.DtdProcessing = DtdProcessing.Prohibit
            configurationFileSettings.XmlResolver = Nothing ' Mitigated for XXE vulnerability
            If Not fs.DoesFileExist(strConfigFile) Then
                TPRClientLog.Logit("Offline configuraturation file not found - unable to update POS Feature value from server", True)
                Return
            End If
            Using objReader As XmlReader = XmlReader.Create(strConfigFile, configurationFileSettings)
                oXmlDoc.Load(objReader)
            End Using
            Dim lNode As Xml.XmlNode
            lNode = oXmlDoc.SelectSingleNode("OFFLINECARDCONFIGURATION//GENERAL//CardSchemePinSlots")
            If lNode IsNot Nothing Then
                lNode.InnerText = strCardSchemePinSlots
            Else
                Dim rootNode As Xml.XmlElement = CType(oXmlDoc.SelectSingleNode("OFFLINECARDCONFIGURATION/GENERAL", Nothing), Xml.XmlElement)
                Dim el As Xml.XmlElement = CType(oXmlDoc.CreateNode(Xml.XmlNodeType.Element, ITEM_CARDSCHEMEPINSLOTS, Nothing), Xml.XmlElement)
                If Not String.IsNullOrEmpty(strCardSchemePinSlots) Then
                    el.InnerText = strCardSchemePinSlots
                End If
                rootNode.AppendChild(el)
            End If
            oXmlDoc.Save(TextUtils.Concatenate(FileSystem.ParsePath(strConfigFileLoc), strConfigFileName & CONFIGFILE_EXTENSION))
            m_strCardSchemePinSlots = strCardSchemePinSlots
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Updates KeySlotIndex only when the element already exists. Otherwise the file is not saved,
    ''' m_lKeySlotIndex keeps its value, and nothing is logged. Only the file-not-found case is
    ''' logged before the early return.
    ''' </summary>
    Public Sub UpdateKeySlotIndex(ByVal strConfigFileLoc As String, ByVal strConfigFileName As String, ByVal lKeySlotIndex As Integer)
        Try
            Dim oXmlDoc As New Xml.XmlDocument
            oXmlDoc.XmlResolver = Nothing ' Mitigation for XXE vulnerability
            Dim fs As New FileSystem
            Dim strConfigFile As String = TextUtils.Concatenate(FileSystem.ParsePath(strConfigFileLoc), strConfigFileName & CONFIGFILE_EXTENSION)
            Dim configurationFileSettings As New XmlReaderSettings()
            configurationFileSettings.DtdProcessing = DtdProcessing.Prohibit
            configurationFileSettings.XmlResolver = Nothing ' Mitigated for XXE vulnerability
            If Not fs.DoesFileExist(strConfigFile) Then
                TPRClientLog.Logit("Offline configuraturation file not found - unable to update key slot index value from server", True)
                Return
            End If
            Using objReader As XmlReader = XmlReader.Create(strConfigFile, configurationFileSettings)
                oXmlDoc.Load(objReader)
            End Using
            Dim lNode As Xml.XmlNode
            lNode = oXmlDoc.SelectSingleNode("OFFLINECARDCONFIGURATION//GENERAL//KeySlotIndex")
            If lNode IsNot Nothing Then
                lNode.InnerText = CStr(lKeySlotIndex)
                ' Save and the field update sit inside the If, so nothing is written when the
                ' element is missing.
                oXmlDoc.Save(TextUtils.Concatenate(FileSystem.ParsePath(strConfigFileLoc), strConfigFileName & CONFIGFILE_EXTENSION))
                m_lKeySlotIndex = lKeySlotIndex
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Collects the trimmed InnerText of every child of the first element named strSection into
    ''' strRecords, skips children whose text trims to empty, and leaves lRecordCount as the number
    ''' kept. For children "A", "  " and "B", the result is {"A", "B"} with a count of 2. When
    ''' nothing is kept, the array is left as it was.
    ''' </summary>
    Private Function ReadSection(ByVal strSection As String, ByRef oXmlDoc As Xml.XmlDocument, ByRef strRecords() As String, ByRef lRecordCount As Long) As Long
        Dim strRecord As String = ""
        Dim lLoop As Long
        Dim oXmlSections As System.Xml.XmlNodeList

        ' The count is reset before the lookup, so a missing section reports 0 even if an earlier
        ' read filled the array.
        lRecordCount = 0
        oXmlSections = oXmlDoc.GetElementsByTagName(strSection)
        If oXmlSections.Count > 0 Then
            For lLoop = 0 To oXmlSections.Item(0).ChildNodes.Count - 1
                ' InnerText joins all text below the child, so a record element with nested
                ' elements yields their text run together.
                strRecord = VB6Wrapper.Trim(oXmlSections.Item(0).ChildNodes.Item(CInt(lLoop)).InnerText)
                If (strRecord.Length > 0) Then
                    ' ReDim Preserve to index lRecordCount keeps earlier entries and sets the
                    ' length to count + 1. The first kept record therefore cuts an array left
                    ' longer by a previous read down to one entry, and after the loop the length
                    ' equals the count.
                    ReDim Preserve strRecords(CInt(lRecordCount))
                    strRecords(CInt(lRecordCount)) = strRecord
                    lRecordCount += 1
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Returns the cached record at lRecordIdx for the chosen section. It returns an empty string
    ''' when the index is not below that array's length, when a negative index makes the access
    ''' throw into the Catch, or when lSection matches no case. The bound is the array length, not
    ''' the section count, so iterate from 0 to the matching count property minus one.
    ''' </summary>
    Public Function GetRecord(ByVal lSection As OFFLINE_SECTION, ByVal lRecordIdx As Long) As String
        Try
            GetRecord = ""
            Select Case lSection
                Case OFFLINE_SECTION.OFFLINE_SECT_CARDRANGE
                    If m_strCardRanges.Length > lRecordIdx Then
                        GetRecord = m_strCardRanges(CInt(lRecordIdx))
                    End If
                Case OFFLINE_SECTION.OFFLINE_SECT_LIMITS
                    If m_strLimits.Length > lRecordIdx Then
                        GetRecord = m_strLimits(CInt(lRecordIdx))
                    End If
                Case OFFLINE_SECTION.OFFLINE_SECT_CURRENCY
                    If m_strCurrencies.Length > lRecordIdx Then
                        GetRecord = m_strCurrencies(CInt(lRecordIdx))
                    End If
                Case OFFLINE_SECTION.OFFLINE_SECT_ACQUIRER
                    If m_strAcquirers.Length > lRecordIdx Then
                        GetRecord = m_strAcquirers(CInt(lRecordIdx))
                    End If
                Case OFFLINE_SECTION.OFFLINE_SECT_EXTRAFIELDS
                    If m_strExtraFields.Length > lRecordIdx Then
                        GetRecord = m_strExtraFields(CInt(lRecordIdx))
                    End If
                Case OFFLINE_SECTION.OFFLINE_SECT_SCHEMERULES
                    If m_strCardSchemeRules.Length > lRecordIdx Then
                        GetRecord = m_strCardSchemeRules(CInt(lRecordIdx))
                    End If
                Case OFFLINE_SECTION.OFFLINE_SECT_CARDTYPE
                    If m_strCardTypes.Length > lRecordIdx Then
                        GetRecord = m_strCardTypes(CInt(lRecordIdx))
                    End If
                Case OFFLINE_SECTION.OFFLINE_SECT_EMVAIDS
                    If m_strEmvAids.Length > lRecordIdx Then
                        GetRecord = m_strEmvAids(CInt(lRecordIdx))
                    End If

            End Select

        Catch ex As Exception
            GetRecord = ""
        End Try

    End Function

    ''' <summary>
    ''' Holds the message from the most recent failure in ReadConfiguration; the Update methods
    ''' never set it.
    ''' </summary>
    Public ReadOnly Property strErrorMessage() As String
        Get
            strErrorMessage = m_strErrorMessage
        End Get
    End Property
    Public ReadOnly Property lErrorCode() As Long
        Get
            lErrorCode = m_lErrorCode
        End Get
    End Property
    ''' <summary>
    ''' Taken from GENERAL ClientPrivileges when that element is present, and 0 otherwise.
    ''' </summary>
    Public ReadOnly Property lClientPrivilege() As Long
        Get
            lClientPrivilege = m_lClientPrivilege
        End Get
    End Property
    Public ReadOnly Property strReceiptRules() As String
        Get
            strReceiptRules = m_strReceiptRules
        End Get
    End Property
    ''' <summary>
    ''' These properties give the number of records the last ReadSection kept for each section; use
    ''' them, not array lengths, to bound GetRecord indices.
    ''' </summary>
    Public ReadOnly Property lCardRangeCount() As Long
        Get
            lCardRangeCount = m_lCardRangeCount
        End Get
    End Property
    Public ReadOnly Property lLimitsCount() As Long
        Get
            lLimitsCount = m_lLimitsCount
        End Get
    End Property
    Public ReadOnly Property lCurrencyCount() As Long
        Get
            lCurrencyCount = m_lCurrencyCount
        End Get
    End Property
    Public ReadOnly Property lAcquirerCount() As Long
        Get
            lAcquirerCount = m_lAcquirerCount
        End Get
    End Property
    Public ReadOnly Property lExtraFieldsCount() As Long
        Get
            lExtraFieldsCount = m_lExtraFieldsCount
        End Get
    End Property
    Public ReadOnly Property lCardSchemeRuleCount() As Long
        Get
            lCardSchemeRuleCount = m_lCardSchemeRuleCount
        End Get
    End Property
    Public ReadOnly Property lCardTypeCount() As Long
        Get
            lCardTypeCount = m_lCardTypeCount
        End Get
    End Property
    Public ReadOnly Property lEmvAidCount() As Long
        Get
            lEmvAidCount = m_lEmvAidCount
        End Get
    End Property

    Public ReadOnly Property lMaxOfflineTxnCount() As Long
        Get
            lMaxOfflineTxnCount = m_lMaxOfflineTxnCount
        End Get
    End Property

    Public ReadOnly Property lMaxOfflineAmount() As Long
        Get
            lMaxOfflineAmount = m_lMaxOfflineAmount
        End Get
    End Property

    Public ReadOnly Property lMaxOfflineDays() As Long
        Get
            lMaxOfflineDays = m_lMaxOfflineDays
        End Get
    End Property

    ''' <summary>
    ''' Reflects the last ReadConfiguration or the last UpdatePosFeatures whose save succeeded.
    ''' </summary>
    Public ReadOnly Property lPosFeatures() As Long
        Get
            Return m_lPosFeatures
        End Get
    End Property
    ''' <summary>
    ''' Returns the Integer field widened to Long.
    ''' </summary>
    Public ReadOnly Property lkeySlotIndex() As Long
        Get
            Return m_lKeySlotIndex
        End Get
    End Property

    Public ReadOnly Property strSupportedCardScheme() As String
        Get
            Return m_strSupportedCardScheme
        End Get
    End Property

    Public ReadOnly Property strCardSchemePinSlots() As String
        Get
            Return m_strCardSchemePinSlots
        End Get
    End Property

    ''' <summary>
    ''' Returns m_strUnSupportedDataEntryTypes, set by the last read or by a successful
    ''' UpdateUnSupportedDataEntryTypes.
    ''' </summary>
    Public ReadOnly Property struNSupportedDataEntryTypes() As String
        Get
            Return m_strUnSupportedDataEntryTypes
        End Get
    End Property
End Class
