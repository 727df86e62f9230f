' Resolves offline card-processing configuration for one card at a time. ReadConfiguration loads a
' TOfflineCardConfiguration for the merchant's file (or the merchant-and-client file) into
' m_oConfig. GetCardInfo then walks its sections to pick the card range or EMV AID record, the
' card type and scheme rule, every matching limits, acquirer and extra-fields record, and all
' currency records. Matched records are cached as raw CSV lines in the m_str* fields, with counts
' in the m_l* fields, and callers read them back through GetRecordCount and GetFieldValue using
' field names that do not depend on the table. ReadConfiguration must run before any lookup or
' getter, because they all read m_oConfig. The update methods write settings through a separate
' TOfflineCardConfiguration instance keyed by the same derived file name.
Imports Zenvito.Library.Common

Friend Class TPRCardConfiguration
    ''' <summary>
    ''' Return codes used by the lookups here and compared against
    ''' TOfflineCardConfiguration.ReadConfiguration's result: 0 is success and 1 is failure.
    ''' </summary>
    Private Const parOK As Integer = 0
    Private Const parFAIL As Integer = 1
#Region "Constants"

    'Field counts for all records in config file
    Const FLDCNT_CARDRANGE As Short = 6
    Const FLDCNT_CURRENCY As Short = 3
    Const FLDCNT_LIMITS As Short = 10
    Const FLDCNT_ACQUIRER As Short = 7
    Const FLDCNT_EXTRAFIELDS As Short = 4
    Const FLDCNT_SCHEMERULES As Short = 6
    Const FLDCNT_CARDTYPE As Short = 6
    Const FLDCNT_EMVAIDS As Short = 3

    'Card Range Record Field ID
    Const CR_FLDID_SCHEMENAME As Short = 0
    Const CR_FLDID_STARTRANGE As Short = 1
    Const CR_FLDID_ENDRANGE As Short = 2
    Const CR_FLDID_STARTLENGTH As Short = 3
    Const CR_FLDID_ENDLENGTH As Short = 4
    Const CR_FLDID_CARDCLASS As Short = 5
    Const CR_FLDID_CARDTYPE As Short = 6

    'Scheme Rules Record Field ID
    Const SR_FLDID_SCHEMENAME As Short = 0
    Const SR_FLDID_DATAENTRY As Short = 1
    Const SR_FLDID_TRANSMODE As Short = 2
    Const SR_FLDID_TRANSTYPE As Short = 3
    Const SR_FLDID_VOICEAUTHALLOW As Short = 4
    Const SR_FLDID_FORCEACCEPTALLOW As Short = 5

    'Card Type Record Field ID
    Const CT_FLDID_CARDTYPE As Short = 0
    Const CT_FLDID_ISSUENOPOS As Short = 1
    Const CT_FLDID_ISSUENOLEN As Short = 2
    Const CT_FLDID_VALIDITYPERIOD As Short = 3
    Const CT_FLDID_STARTDATEPOS As Short = 4
    Const CT_FLDID_CHECKS As Short = 5

    'Currency Record Field ID
    Const CU_FLDID_CURRISOCODE As Short = 0
    Const CU_FLDID_CURREXPONENT As Short = 1
    Const CU_FLDID_CURRISOCODENUMERIC As Short = 2

    'Limits Record Field ID
    Const LM_FLDID_SCHEMENAME As Short = 0
    Const LM_FLDID_CURRISOCODE As Short = 1
    Const LM_FLDID_DATAENTRY As Short = 2
    Const LM_FLDID_TRANSTYPE As Short = 3
    Const LM_FLDID_FLOORLIMIT As Short = 4
    Const LM_FLDID_STANDINFLLIMIT As Short = 5
    Const LM_FLDID_CASHFLOORLIMIT As Short = 6
    Const LM_FLDID_CASHSTANDINFLLIMIT As Short = 7
    Const LM_FLDID_MAXTRANSAMOUNT As Short = 8
    Const LM_FLDID_MAXCASHAMOUNT As Short = 9

    'Acquirer Record Field ID
    Const AQ_FLDID_SCHEMENAME As Short = 0
    Const AQ_FLDID_CURRISOCODE As Short = 1
    Const AQ_FLDID_MERCHANTID As Short = 2
    Const AQ_FLDID_TERMINALID As Short = 3
    Const AQ_FLDID_REFERRALPHONENO As Short = 4
    Const AQ_FLDID_VOICEAUTHMSG As Short = 5
    Const AQ_FLDID_TRANSMODE As Short = 6

    'Extra Fields Record Field ID
    Const ET_FLDID_SCHEMENAME As Short = 0
    Const ET_FLDID_EXTRAFIELDS As Short = 1
    Const ET_FLDID_DATAENTRY As Short = 2
    Const ET_FLDID_TRANSMODE As Short = 3

    'Emv AID Record Field ID
    Const EA_FLDID_SCHEMENAME As Short = 0
    Const EA_FLDID_RID As Short = 1
    Const EA_FLDID_PIX As Short = 2

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' Field names that callers pass to GetFieldValue without regard to table; each table maps only
    ''' the names that apply to it onto its own column constant.
    ''' </summary>
    Public Enum OFFLINECARDCONFIG_FIELDS As Integer
        OCFG_FLD_SCHEMENAME = 0
        OCFG_FLD_CARDCLASSID
        OCFG_FLD_STARTRANGE
        OCFG_FLD_ENDRANGE
        OCFG_FLD_STARTLENGTH
        OCFG_FLD_ENDLENGTH
        OCFG_FLD_CARDTYPE
        OCFG_FLD_DATAENTRYBITMAP
        OCFG_FLD_TRANSMODEBITMAP
        OCFG_FLD_TRANSTYPESBITMAP
        OCFG_FLD_VOICEAUTHALLOWED
        OCFG_FLD_FORCEACCEPTALLOWED
        OCFG_FLD_ISSUENOLENGTH
        OCFG_FLD_ISSUENOPOSITION
        OCFG_FLD_VALIDITYPERIOD
        OCFG_FLD_STARTDATEPOSITION
        OCFG_FLD_CHECKSBITMAP
        OCFG_FLD_CURRISOCODE
        OCFG_FLD_CURREXPONENT
        OCFG_FLD_CURRISOCODENUMERIC
        OCFG_FLD_FLOORLIMIT
        OCFG_FLD_STANDINFLLIMIT
        OCFG_FLD_CASHFLOORLIMIT
        OCFG_FLD_CASHSTANDINFLLIMIT
        OCFG_FLD_MAXTRANSAMOUNT
        OCFG_FLD_MAXCASHAMOUNT
        OCFG_FLD_MERCHANTID
        OCFG_FLD_TERMINALID
        OCFG_FLD_REFERRALPHONENO
        OCFG_FLD_VOICEAUTHMSG
        OCFG_FLD_EXTRAFIELDS
        OCFG_FLD_EMVRID
        OCFG_FLD_EMVPIX
    End Enum

    ''' <summary>
    ''' Selects which cached lookup result GetRecordCount and GetFieldValue read.
    ''' </summary>
    Public Enum OFFLINECARDCONFIG_TABLES As Integer
        OCFG_TBL_CARDRANGE = 0
        OCFG_TBL_SCHEMERULES
        OCFG_TBL_CARDTYPE
        OCFG_TBL_EXTRAFIELDS
        OCFG_TBL_LIMITS
        OCFG_TBL_ACQUIRERS
        OCFG_TBL_CURRENCY
        OCFG_TBL_EMVAIDS
    End Enum

    ''' <summary>
    ''' Bits of the card type's checks field (OCFG_FLD_CHECKSBITMAP), the CC_BM_* flags.
    ''' </summary>
    Public Enum OFFLINECARDCONFIG_CHECKSBITMAP_ENUM As Integer
        OCFG_CHECKSBITMAP_CARDNUMBER_CHECK = CC_BM_LUHN
        OCFG_CHECKSBITMAP_EXPIRYDATE_CHECK = CC_BM_EXPIRY
        OCFG_CHECKSBITMAP_ISSUENO_CHECK = CC_BM_ISSUENUM
        OCFG_CHECKSBITMAP_STARTDATE_CHECK = CC_BM_STARTDATE
        OCFG_CHECKSBITMAP_SERVICECODE_CHECK = CC_BM_SVCCODE
    End Enum

#End Region

#Region "Data"

    ''' <summary>
    ''' Last failure text and code. Failing methods set them and success does not clear them, so
    ''' they mean something only after a parFAIL return.
    ''' </summary>
    Private m_strErrorMessage As String = ""
    Private m_lErrorCode As Integer
    ''' <summary>
    ''' Shared CSV splitter used by the lookups and by GetFieldValue; InitialiseMemberData replaces
    ''' it with a fresh instance.
    ''' </summary>
    Private m_oCsv As Zenvito.Library.Common.CSVRecord
    'Card info
    Private m_strCardRange As String = ""
    Private m_strSchemeRule As String = ""
    Private m_strCardType As String = ""
    Private m_strEmvAid As String = ""
    ''' <summary>
    ''' Multi-record results, kept in file order, with any matching '*' record appended last. Each
    ''' starts as a one-element array and grows with ReDim Preserve as matches arrive.
    ''' </summary>
    Private m_strExtraFields() As String = New String() {""}
    Private m_strLimit() As String = New String() {""}
    Private m_strAcquirer() As String = New String() {""}
    Private m_strCurrency() As String = New String() {""}
    ''' <summary>
    ''' Number of valid entries in the matching record field or array. GetRecordCount reports these,
    ''' and for the array tables they bound the indexes a caller may pass to GetFieldValue.
    ''' </summary>
    Private m_lCardRangeCount As Integer
    Private m_lSchemeRuleCount As Integer
    Private m_lCardTypeCount As Integer
    Private m_lEmvAidCount As Integer
    Private m_lExtraFieldsCount As Integer
    Private m_lLimitCount As Integer
    Private m_lAcquirerCount As Integer
    Private m_lCurrencyCount As Integer

    ''' <summary>
    ''' Configuration store loaded by ReadConfiguration. Every lookup reads section records from it
    ''' by zero-based index until it returns an empty string.
    ''' </summary>
    Private m_oConfig As Zenvito.Library.PrClient.TOfflineCardConfiguration

    ''' <summary>
    ''' Session whose parameters decide whether the offline file name includes the client ID; it
    ''' stays Nothing if the constructor received Nothing.
    ''' </summary>
    Private _session As PRClientSession
    ''' <summary>
    ''' Scheme name found for the last chip card by GetCardInfo. It is reset to empty at the start
    ''' of each GetCardInfo call and stays empty for non-chip and cheque cards.
    ''' </summary>
    Private _cardScheme As String = ""
    ''' <summary>
    ''' Copies of general settings taken from m_oConfig after a successful ReadConfiguration.
    ''' </summary>
    Private m_strSupportedCardScheme As String = ""
    Private m_strCardSchemePinSlots As String = ""
    Private m_strUnSupportedDataEntryTypes As String = ""
#End Region

#Region "Properties"
    Public ReadOnly Property strErrorMessage() As String
        Get
            Return Me.m_strErrorMessage
        End Get
    End Property

    Public ReadOnly Property CardScheme() As String
        Get
            Return Me._cardScheme
        End Get
    End Property

    Public ReadOnly Property lErrorCode() As Integer
        Get
            Return (Me.m_lErrorCode)
        End Get
    End Property

    ''' <summary>
    ''' Reads the copy taken at load time. InitialiseMemberData clears it, so after GetCardInfo or
    ''' GetLimitsRecord2 it reads empty until ReadConfiguration runs again.
    ''' </summary>
    Public ReadOnly Property SupportedCardSchemes() As String
        Get
            Return Me.m_strSupportedCardScheme
        End Get
    End Property

    Public ReadOnly Property CardSchemePinSlots() As String
        Get
            Return Me.m_strCardSchemePinSlots
        End Get
    End Property
    Public ReadOnly Property UnSupportedDataEntryTypes() As String
        Get
            Return Me.m_strUnSupportedDataEntryTypes
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' The session is only stored. When it is Nothing, a critical log entry is written and the
    ''' object keeps no session, so any later call that builds a file name throws inside its own Try
    ''' block and returns its failure result or does nothing.
    ''' </summary>
    Public Sub New(ByRef session As PRClientSession)
        If session Is Nothing Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Critical, "Null value(s) passed", 0)
            Exit Sub
        End If
        Me._session = session
    End Sub

    ''' <summary>
    ''' Loads the offline configuration for a merchant, and for a client as well when per-client
    ''' files are enabled, then copies the general settings out. Returns parOK or parFAIL; on
    ''' failure the inner object's message and code are copied so callers see the real cause.
    ''' </summary>
    Public Function ReadConfiguration(ByVal strConfigFileLoc As String, ByVal bReadGeneralSectionOnly As Boolean, ByVal strMerchantID As String, ByVal strClientID As String) As Long
        Dim strOfflineFileName As String = ""
        Try

            ' Failure is the default, so any path that does not reach the success branch returns
            ' parFAIL.
            ReadConfiguration = parFAIL

            strConfigFileLoc = Common.FileSystem.ParsePath(strConfigFileLoc)

            ' Clears cached lookups from any earlier card, because they refer to the previous
            ' configuration.
            InitialiseMemberData()

            ' A fresh store is created on each call, so a reload replaces the previous
            ' configuration rather than merging with it, and all later lookups read this instance.
            m_oConfig = New TOfflineCardConfiguration()

            strOfflineFileName = CreateOfflineFileName(strMerchantID, strClientID)

            ' The flag is passed straight through, and only a parOK result from the inner read
            ' counts as success.
            If m_oConfig.ReadConfiguration(strConfigFileLoc, strOfflineFileName, bReadGeneralSectionOnly) <> parOK Then
                Me.m_strErrorMessage = m_oConfig.strErrorMessage
                Me.m_lErrorCode = m_oConfig.lErrorCode

            Else
                ' The general settings are copied only after a successful read. After a failed
                ' reload the supported schemes string is empty (InitialiseMemberData cleared it),
                ' while the pin-slot and data-entry strings keep the values from the last good
                ' load.
                Me.m_strSupportedCardScheme = m_oConfig.strSupportedCardScheme
                Me.m_strCardSchemePinSlots = m_oConfig.strCardSchemePinSlots
                Me.m_strUnSupportedDataEntryTypes = m_oConfig.struNSupportedDataEntryTypes
                ReadConfiguration = parOK

            End If


        Catch ex As Exception
            ' Any exception, including a Nothing session met while building the file name, is
            ' reported as a trapped general error.
            Me.m_strErrorMessage = "TPRCardConfiguration.ReadConfiguration() Failed - " & ex.Message
            Me.m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            ReadConfiguration = parFAIL
        End Try

    End Function

    ''' <summary>
    ''' Returns the client privilege value from the loaded configuration. If ReadConfiguration has
    ''' not run, m_oConfig is Nothing, the property access throws, and the catch records the error
    ''' and returns parFAIL.
    ''' </summary>
    Public Function GetOfflineClientPrivileges() As Long

        Try
            GetOfflineClientPrivileges = m_oConfig.lClientPrivilege

        Catch ex As Exception
            Me.m_strErrorMessage = "TPRCardConfiguration.GetOfflineClientPrivileges() Failed - " & ex.Message
            Me.m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GetOfflineClientPrivileges = parFAIL
        End Try
    End Function

    ''' <summary>
    ''' Copies the three offline ceilings out through ByRef parameters. If m_oConfig is not loaded,
    ''' the exception is discarded and the caller's variables keep their incoming values.
    ''' </summary>
    Public Sub GetMaxOfflineLimits(ByRef lMaxValue As Long, ByRef lMaxTrans As Long, ByRef lMaxDays As Long)

        Try

            lMaxValue = m_oConfig.lMaxOfflineAmount
            lMaxTrans = m_oConfig.lMaxOfflineTxnCount
            lMaxDays = m_oConfig.lMaxOfflineDays


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Copies the receipt rules text. On success the function result is never assigned, so it
    ''' returns 0, which equals parOK; only the catch path sets parFAIL.
    ''' </summary>
    Public Function GetReceiptInfo(ByRef strReceiptInfo As String) As Integer
        Try

            strReceiptInfo = m_oConfig.strReceiptRules

        Catch ex As Exception
            Me.m_strErrorMessage = "TPRCardConfiguration.GetReceiptInfo() Failed - " & ex.Message
            Me.m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GetReceiptInfo = parFAIL
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as GetReceiptInfo: it returns 0 by default on success, and parFAIL with the
    ''' error recorded when the configuration is not available.
    ''' </summary>
    Public Function GetPosfeatures(ByRef lPosFeatures As Long) As Integer
        Try

            lPosFeatures = m_oConfig.lPosFeatures


        Catch ex As Exception
            Me.m_strErrorMessage = "TPRCardConfiguration.GetPostFeatures() Failed - " & ex.Message
            Me.m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GetPosfeatures = parFAIL
        End Try
    End Function

    ''' <summary>
    ''' Same pattern again: the slot index is copied out, 0 is returned by default, and parFAIL is
    ''' returned on an exception.
    ''' </summary>
    Public Function GetKeySlotIndex(ByRef lKeySlotIndex) As Integer
        Try

            lKeySlotIndex = m_oConfig.lkeySlotIndex


        Catch ex As Exception
            Me.m_strErrorMessage = "TPRCardConfiguration.GetKeySlotIndex() Failed - " & ex.Message
            Me.m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GetKeySlotIndex = parFAIL
        End Try
    End Function

    ''' <summary>
    ''' Writes a new POS features value into the offline file for this merchant and client. A
    ''' separate TOfflineCardConfiguration is used, so m_oConfig and GetPosfeatures keep the old
    ''' value until ReadConfiguration runs again. Exceptions are caught and discarded, and no error
    ''' is recorded.
    ''' </summary>
    Public Sub UpdatePosFeatures(ByVal strConfigFileLoc As String, ByVal strMerchantId As String, ByVal strClientid As String, ByVal lPosFeatures As Long)

        Try
            Dim strOfflineFileName As String

            strOfflineFileName = CreateOfflineFileName(strMerchantId, strClientid)

            Dim oConfig As New TOfflineCardConfiguration
            oConfig.UpdatePosFeatures(strConfigFileLoc, strOfflineFileName, lPosFeatures)

        Catch ex As Exception


        End Try


    End Sub
    ''' <summary>
    ''' Same flow as UpdatePosFeatures, for the unsupported data entry types string; the
    ''' UnSupportedDataEntryTypes property keeps the loaded value until the next ReadConfiguration.
    ''' </summary>
    Public Sub UpdateUnsupportedDataEntryTypes(ByVal strConfigFileLoc As String, ByVal strMerchantId As String, ByVal strClientid As String, ByVal strUnSupportedDataEntryTypes As String)

        Try
            Dim strOfflineFileName As String

            strOfflineFileName = CreateOfflineFileName(strMerchantId, strClientid)

            Dim oConfig As New TOfflineCardConfiguration
            oConfig.UpdateUnSupportedDataEntryTypes(strConfigFileLoc, strOfflineFileName, strUnSupportedDataEntryTypes)

        Catch ex As Exception


        End Try
    End Sub

    ''' <summary>
    ''' Same flow for the key slot index; GetKeySlotIndex keeps returning the loaded value until the
    ''' configuration is read again.
    ''' </summary>
    Public Sub UpdateKeySlotIndex(ByVal strConfigFileLoc As String, ByVal strMerchantId As String, ByVal strClientid As String, ByVal lKeySlotIndex As Long)

        Try
            Dim strOfflineFileName As String

            strOfflineFileName = CreateOfflineFileName(strMerchantId, strClientid)

            Dim oConfig As New TOfflineCardConfiguration
            oConfig.UpdateKeySlotIndex(strConfigFileLoc, strOfflineFileName, lKeySlotIndex)

        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Resets every cached lookup result to its empty state: single records become empty strings,
    ''' arrays go back to one element and counts return to zero. It also replaces the CSV parser and
    ''' clears m_strSupportedCardScheme. Lookups that do not reset their own count depend on this
    ''' having run first.
    ''' </summary>
    Private Sub InitialiseMemberData()
        Try
            m_oCsv = New Common.CSVRecord
            m_strCardRange = ""
            m_strSchemeRule = ""
            m_strCardType = ""
            m_strEmvAid = ""
            ' ReDim without Preserve discards the old entries and leaves one empty slot, which is
            ' not counted until a lookup fills it.
            ReDim m_strExtraFields(0)
            ReDim m_strLimit(0)
            ReDim m_strAcquirer(0)
            ReDim m_strCurrency(0)
            m_lCardRangeCount = 0
            m_lSchemeRuleCount = 0
            m_lCardTypeCount = 0
            m_lEmvAidCount = 0
            m_lExtraFieldsCount = 0
            m_lLimitCount = 0
            m_lAcquirerCount = 0
            m_lCurrencyCount = 0
            m_strSupportedCardScheme = ""
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Resolves every configuration record needed for one card and caches them for GetRecordCount
    ''' and GetFieldValue. strCardID is treated as the card number for non-chip cards and as the EMV
    ''' AID for chip cards; strCardNumber is used only on the chip path, to find the card type.
    ''' Returns parOK only when the primary lookup did not fail and every follow-on lookup returned
    ''' parOK.
    ''' </summary>
    Public Function GetCardInfo(ByVal strCardID As String, ByVal bChippedCard As Boolean, ByVal strCardNumber As String, Optional ByVal bChequeAuth As Boolean = False) As Integer
        Dim strSchemeName As String = ""
        Dim strCardType As String = ""
        Dim bRangeEntryFound As Boolean
        Try
            GetCardInfo = parFAIL
            InitialiseMemberData()
            ' Only the chip path sets the scheme, so clearing it here keeps a previous card's
            ' scheme from carrying over to this one.
            Me._cardScheme = ""
            ' Despite its name, this flag marks failure of the primary lookup: when it is True,
            ' the follow-on lookups are skipped and parFAIL is returned.
            bRangeEntryFound = False

            ' Cheque authorisations skip both lookups and use a fixed card range record with
            ' scheme and card type 'cheque', so the remaining sections are searched under that
            ' name.
            If bChequeAuth Then
                strSchemeName = "cheque"
                strCardType = "cheque"
                Me.m_strCardRange = "cheque,0,0,0,0,C,cheque"
            ElseIf bChippedCard Then
                ' A chip card fails when the AID lookup raises an error or when it resolves to the
                ' scheme ALLSTAR, in any letter case. An AID that matches no record still returns
                ' parOK with an empty scheme name, and the lookups below then run with that empty
                ' name.
                If (GetEmvAidRecord(strCardID, strSchemeName) <> parOK) Or (strSchemeName.ToUpper() = "ALLSTAR") Then
                    bRangeEntryFound = True
                Else
                    ' For chip cards the card range lookup is optional and supplies only the card
                    ' type. If a range matches, its scheme name replaces the one from the AID
                    ' record, and the card range record is cached as well.
                    If strCardNumber.Length > 0 Then
                        GetCardRangeRecord(strCardNumber, strSchemeName, strCardType)
                    End If
                    Me._cardScheme = strSchemeName
                End If
            ElseIf GetCardRangeRecord(strCardID, strSchemeName, strCardType) <> parOK Then
                ' Reached only when the range lookup itself fails with an exception. A number that
                ' matches no range returns parOK, so the follow-on lookups still run, with an
                ' empty scheme and card type and a card range count of 0.
                bRangeEntryFound = True
            End If

            If Not bRangeEntryFound Then
                ' OrElse stops at the first lookup that does not return parOK, leaving the later
                ' sections in their reset state. The card type section is searched only for
                ' non-chip cards, cheques included. Each of these lookups returns parOK even with
                ' no match, so a failure here means an exception, and callers use GetRecordCount
                ' to tell whether anything was found.
                If ((Not bChippedCard) AndAlso (GetCardTypeRecord(strCardType) <> parOK)) OrElse (GetSchemeRuleRecord(strSchemeName) <> parOK) OrElse (GetLimitsRecord(strSchemeName) <> parOK) OrElse (GetAcquirerIDRecord(strSchemeName) <> parOK) OrElse (GetExtraFieldsRecord(strSchemeName) <> parOK) OrElse (GetCurrencyRecord() <> parOK) Then
                Else
                    GetCardInfo = parOK
                End If
            End If

        Catch ex As Exception
            ' Exceptions raised here rather than inside a helper end up in this handler, for
            ' example a Nothing strCardNumber on the chip path.
            Me.m_strErrorMessage = "TPRCardConfiguration.GetCardInfo() Failed - " & ex.Message
            Me.m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GetCardInfo = parFAIL
        End Try
    End Function

    ''' <summary>
    ''' Writes the supported card schemes list through a separate configuration instance, like the
    ''' other update methods. SupportedCardSchemes keeps its current value, and exceptions are
    ''' discarded.
    ''' </summary>
    Friend Sub UpdateSupportedCardScheme(ByVal strConfigFileLoc As String, ByVal strMerchantId As String, ByVal strClientid As String, ByVal strSupportedCardScheme As String)

        Try
            Dim strOfflineFileName As String

            strOfflineFileName = CreateOfflineFileName(strMerchantId, strClientid)

            Dim oConfig As New TOfflineCardConfiguration
            oConfig.UpdateSupportedCardScheme(strConfigFileLoc, strOfflineFileName, strSupportedCardScheme)

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Same flow for the per-scheme PIN slot string; CardSchemePinSlots keeps the loaded value
    ''' until the next ReadConfiguration.
    ''' </summary>
    Friend Sub UpdateCardSchemePinSlots(ByVal strConfigFileLoc As String, ByVal strMerchantId As String, ByVal strClientid As String, ByVal strCardSchemePinSlots As String)

        Try
            Dim strOfflineFileName As String

            strOfflineFileName = CreateOfflineFileName(strMerchantId, strClientid)

            Dim oConfig As New TOfflineCardConfiguration
            oConfig.UpdateCardSchemePinSlots(strConfigFileLoc, strOfflineFileName, strCardSchemePinSlots)

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Finds the first card range record that covers strCardNumber and caches it. The card number
    ''' is cut to the length of the record's start range before comparing, so ranges with different
    ''' prefix lengths can live side by side, and the card's length must also lie within the
    ''' record's start and end lengths. Example: for a record 'SCHEME,4000,4999,13,19,C,CREDIT' and
    ''' card 4123456789012345, the prefix is 4123, which falls within 4000..4999, and length 16
    ''' falls within 13..19, so the record matches and returns SCHEME and CREDIT.
    ''' </summary>
    Private Function GetCardRangeRecord(ByVal strCardNumber As String, ByRef strSchemeName As String, ByRef strCardType As String) As Integer
        Dim strRecord As String = ""
        Dim iFieldCount As Short
        Dim bEndOfData As Boolean
        Dim lRecordNumber As Integer
        Dim strFields() As String = New String() {""}
        Dim strCardBin As String = ""
        Dim iLength As Integer


        Try
            GetCardRangeRecord = parFAIL

            bEndOfData = False
            lRecordNumber = 1
            iLength = Len(strCardNumber)

            ' Cleared here so that a number matching nothing reports zero card range records.
            m_lCardRangeCount = 0

            Do While Not bEndOfData

                strRecord = ""
                ' Section records are fetched by zero-based index while the counter starts at 1,
                ' hence the subtraction; an empty string marks the end of the section.
                strRecord = m_oConfig.GetRecord(TOfflineCardConfiguration.OFFLINE_SECTION.OFFLINE_SECT_CARDRANGE, lRecordNumber - 1)

                If strRecord = "" Then
                    bEndOfData = True
                Else
                    If m_oCsv.BreakOutFields(strFields, iFieldCount, strRecord) <> parOK Then
                        bEndOfData = True
                    Else
                        ' A record with fewer than FLDCNT_CARDRANGE fields ends the scan, so
                        ' ranges after it are never checked and the card may go unmatched.
                        If iFieldCount < FLDCNT_CARDRANGE Then
                            'Invalid record
                            bEndOfData = True
                        Else

                            ' If the card number is shorter than the start range field, Substring
                            ' throws and the method returns parFAIL through the catch.
                            strCardBin = strCardNumber.Substring(0, strFields(CR_FLDID_STARTRANGE).Length)
                            'Check whether current range covers card
                            If (((ConvertToInt(strCardBin) = ConvertToInt(strFields(CR_FLDID_STARTRANGE))) Or (ConvertToInt(strCardBin) >= ConvertToInt(strFields(CR_FLDID_STARTRANGE)) And ConvertToInt(strCardBin) <= ConvertToInt(strFields(CR_FLDID_ENDRANGE)))) And
                                        (iLength >= ConvertToInt(strFields(CR_FLDID_STARTLENGTH)) And iLength <= ConvertToInt(strFields(CR_FLDID_ENDLENGTH)))) Then
                                ' The first covering record wins, so a narrower range must appear
                                ' earlier in the file than any broader range that overlaps it.
                                bEndOfData = True
                                m_strCardRange = strRecord
                                strSchemeName = strFields(CR_FLDID_SCHEMENAME)
                                strCardType = strFields(CR_FLDID_CARDTYPE)
                                m_lCardRangeCount = 1
                            End If
                        End If
                    End If
                End If
                lRecordNumber += 1
            Loop
            ' parOK is returned whether or not a range matched; m_lCardRangeCount tells the two
            ' cases apart.
            GetCardRangeRecord = parOK
        Catch ex As Exception
            Me.m_strErrorMessage = "TPRCardConfiguration.GetCardRangeRecord() Failed - " & ex.Message
            Me.m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GetCardRangeRecord = parFAIL
        End Try
    End Function

    ''' <summary>
    ''' Returns the fixed card length for the range that covers the first six characters of
    ''' strCardNumber, scanning the same section as GetCardRangeRecord. Only records whose start and
    ''' end lengths are equal give a length; records allowing a span of lengths are passed over.
    ''' Returns 0 with lCardLength set when such a record is found, otherwise 1 with lCardLength at
    ''' 0. Example: range 400000..499999 with lengths 16,16 gives 16 for a number starting 412345.
    ''' </summary>
    Public Function GetCardRangeLength(ByVal strCardNumber As String, ByRef lCardLength As Long) As Long
        Dim strRecord As String = ""
        Dim iFieldCount As Integer
        Dim bEndOfData As Boolean
        Dim lRecordNumber As Long
        Dim strFields() As String = New String() {}
        Dim strCardBin As String = ""
        Try

            GetCardRangeLength = parFAIL
            lCardLength = 0
            bEndOfData = False
            lRecordNumber = 1


            ' Mid returns the whole string when it is shorter than six characters. The prefix is
            ' compared numerically with the full range values, so a range must be written with six
            ' digits for a six-digit prefix to fall inside it.
            strCardBin = Mid(strCardNumber, 1, 6)

            ' Also clears the card range count used by GetRecordCount; this method does not set it
            ' again.
            m_lCardRangeCount = 0

            Do While Not bEndOfData

                strRecord = ""
                strRecord = m_oConfig.GetRecord(TOfflineCardConfiguration.OFFLINE_SECTION.OFFLINE_SECT_CARDRANGE, lRecordNumber - 1)

                If strRecord = "" Then
                    bEndOfData = True
                Else
                    If m_oCsv.BreakOutFields(strFields, iFieldCount, strRecord) <> parOK Then
                        bEndOfData = True
                    Else
                        If iFieldCount < FLDCNT_CARDRANGE Then
                            'Invalid record
                            bEndOfData = True
                        Else

                            'Check whether current range covers card
                            If ((((ConvertToInt(strCardBin) = ConvertToInt(strFields(CR_FLDID_STARTRANGE))) Or (ConvertToInt(strCardBin) >= ConvertToInt(strFields(CR_FLDID_STARTRANGE)) And ConvertToInt(strCardBin) <= ConvertToInt(strFields(CR_FLDID_ENDRANGE)))) And (ConvertToInt(strFields(CR_FLDID_STARTLENGTH)) = ConvertToInt(strFields(CR_FLDID_ENDLENGTH))))) Then
                                lCardLength = ConvertToInt(strFields(CR_FLDID_STARTLENGTH))
                                bEndOfData = True

                            End If
                        End If
                    End If
                End If
                lRecordNumber += 1
            Loop
            ' 0 and 1 are the same values as parOK and parFAIL.
            GetCardRangeLength = IIf(lCardLength > 0, 0, 1)
        Catch ex As Exception
            Me.m_strErrorMessage = "TPRCardConfiguration.GetCardRangeLength() Failed - " & ex.Message
            Me.m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GetCardRangeLength = parFAIL
        End Try
    End Function

    ''' <summary>
    ''' Finds the EMV AID record for a chip card's AID. The first ten characters are taken as the
    ''' RID and must equal a record's RID exactly; the rest is the PIX, and the record's PIX must be
    ''' a non-empty prefix of it. Example: for a 14-character AID the last four characters form the
    ''' PIX, and a record whose PIX equals the first two of them matches. Records with an empty PIX
    ''' never match, and the first matching record wins.
    ''' </summary>
    Private Function GetEmvAidRecord(ByVal strAID As String, ByRef strSchemeName As String) As Integer
        Dim strRecord As String
        Dim iFieldCount As Short
        Dim bEndOfData As Boolean
        Dim lRecordNumber As Integer
        Dim strFields() As String = New String() {""}
        Dim strRID As String = ""
        Dim strPIX As String = ""

        Try
            GetEmvAidRecord = parFAIL
            bEndOfData = False
            lRecordNumber = 1

            ' Reset so that an AID which matches nothing, or is too short, reports zero EMV AID
            ' records.
            m_lEmvAidCount = 0

            ' AIDs under ten characters skip the search entirely and return parOK with no match
            ' and the scheme name unchanged.
            If Len(strAID) >= 10 Then
                strRID = Mid$(strAID, 1, 10)
                strPIX = Mid$(strAID, 11)

                Do While Not bEndOfData
                    strRecord = ""
                    strRecord = m_oConfig.GetRecord(TOfflineCardConfiguration.OFFLINE_SECTION.OFFLINE_SECT_EMVAIDS, lRecordNumber - 1)

                    If strRecord = "" Then
                        bEndOfData = True
                    Else
                        If m_oCsv.BreakOutFields(strFields, iFieldCount, strRecord) <> parOK Then
                            bEndOfData = True
                        Else
                            If iFieldCount < FLDCNT_EMVAIDS Then
                                'Invalid record
                                bEndOfData = True
                            Else

                                'Check whether current rid matches config record
                                If strRID = strFields(EA_FLDID_RID) Then
                                    If Len(strFields(EA_FLDID_PIX)) > 0 Then
                                        ' Mid clamps to the available length, so a record PIX
                                        ' longer than the card's PIX can never be equal to it and
                                        ' is skipped.
                                        If strFields(EA_FLDID_PIX) = Mid(strPIX, 1, Len(strFields(EA_FLDID_PIX))) Then
                                            'Found a match
                                            bEndOfData = True
                                            m_strEmvAid = strRecord
                                            strSchemeName = strFields(EA_FLDID_SCHEMENAME)
                                            m_lEmvAidCount = 1
                                        End If
                                        'End of Prefix check
                                    End If
                                    'End of RID check code
                                End If
                            End If
                        End If
                    End If

                    lRecordNumber += 1
                Loop
                'End of inner 'If' check (else AID is not a standard length)
            End If

            ' Success means only that no exception occurred; m_lEmvAidCount and the scheme name
            ' show whether an AID matched.
            GetEmvAidRecord = parOK
        Catch ex As Exception
            Me.m_strErrorMessage = "TPRCardConfiguration.GetEmvAidRecord() Failed - " & ex.Message
            Me.m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GetEmvAidRecord = parFAIL
        End Try
    End Function

    ''' <summary>
    ''' Finds the card type record whose type equals strCardType, falling back to the last '*'
    ''' record seen when no exact match exists. The count is not reset here, so a clean result
    ''' depends on InitialiseMemberData having run in GetCardInfo. Example: with records '*' and
    ''' 'DEBIT', a card type of DEBIT takes the DEBIT record and CREDIT takes the '*' record.
    ''' </summary>
    Private Function GetCardTypeRecord(ByVal strCardType) As Integer
        Dim strRecord As String
        Dim iFieldCount As Short
        Dim bEndOfData As Boolean
        Dim lRecordNumber As Integer
        Dim strFields() As String = New String() {""}
        Dim strStarCardType As String = ""

        Try
            GetCardTypeRecord = parFAIL

            bEndOfData = False
            lRecordNumber = 1

            Do While Not bEndOfData
                strRecord = ""
                strRecord = m_oConfig.GetRecord(TOfflineCardConfiguration.OFFLINE_SECTION.OFFLINE_SECT_CARDTYPE, lRecordNumber - 1)

                If strRecord = "" Then
                    bEndOfData = True
                Else
                    If m_oCsv.BreakOutFields(strFields, iFieldCount, strRecord) <> parOK Then
                        bEndOfData = True
                    Else
                        If iFieldCount < FLDCNT_CARDTYPE Then
                            'Invalid record
                            bEndOfData = True
                        Else

                            ' An exact match ends the scan at once and takes priority over any
                            ' wildcard, whether the wildcard appears before or after it.
                            If strFields(CT_FLDID_CARDTYPE) = strCardType Then
                                m_strCardType = strRecord
                                m_lCardTypeCount = 1
                                bEndOfData = True

                            ElseIf strFields(CT_FLDID_CARDTYPE) = "*" Then
                                'Record the wildcard record (will be used if no other record matches)
                                strStarCardType = strRecord
                            End If

                        End If
                    End If
                End If

                lRecordNumber += 1
            Loop

            ' The wildcard is used only when no exact match was found and a '*' record was seen
            ' before the scan ended.
            If m_lCardTypeCount = 0 And strStarCardType <> "" Then
                m_strCardType = strStarCardType
                m_lCardTypeCount = 1
            End If

            GetCardTypeRecord = parOK
        Catch ex As Exception
            Me.m_strErrorMessage = "TPRCardConfiguration.GetCardTypeRecord() Failed - " & ex.Message
            Me.m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GetCardTypeRecord = parFAIL
        End Try
    End Function

    ''' <summary>
    ''' Same exact-then-wildcard search as GetCardTypeRecord, applied to the scheme rules section
    ''' and keyed by scheme name. An empty scheme name, as left by an unmatched range or AID, still
    ''' picks up the '*' rule unless some record has an empty name.
    ''' </summary>
    Private Function GetSchemeRuleRecord(ByVal strSchemeName) As Integer
        Dim strRecord As String = ""
        Dim iFieldCount As Short
        Dim bEndOfData As Boolean
        Dim lRecordNumber As Integer
        Dim strFields() As String = New String() {""}
        Dim strStarSchemeName As String = ""

        Try
            GetSchemeRuleRecord = parFAIL
            bEndOfData = False
            lRecordNumber = 1

            Do While Not bEndOfData

                strRecord = ""
                strRecord = m_oConfig.GetRecord(TOfflineCardConfiguration.OFFLINE_SECTION.OFFLINE_SECT_SCHEMERULES, lRecordNumber - 1)

                If strRecord = "" Then
                    bEndOfData = True
                Else
                    If m_oCsv.BreakOutFields(strFields, iFieldCount, strRecord) <> parOK Then
                        bEndOfData = True
                    Else
                        If iFieldCount < FLDCNT_SCHEMERULES Then
                            'Invalid record
                            bEndOfData = True
                        Else
                            If strFields(SR_FLDID_SCHEMENAME) = strSchemeName Then
                                m_strSchemeRule = strRecord
                                m_lSchemeRuleCount = 1
                                bEndOfData = True
                            ElseIf strFields(SR_FLDID_SCHEMENAME) = "*" Then
                                'Record the wildcard record (will be used if no other record matches)
                                strStarSchemeName = strRecord
                            End If

                        End If
                    End If
                End If

                lRecordNumber += 1
            Loop

            If m_lSchemeRuleCount = 0 And strStarSchemeName <> "" Then
                m_strSchemeRule = strStarSchemeName
                m_lSchemeRuleCount = 1
            End If

            GetSchemeRuleRecord = parOK
        Catch ex As Exception
            Me.m_strErrorMessage = "TPRCardConfiguration.GetSchemeRuleRecord() Failed - " & ex.Message
            Me.m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GetSchemeRuleRecord = parFAIL
        End Try
    End Function

    ''' <summary>
    ''' Collects every extra-fields record for the scheme in file order, then appends the last '*'
    ''' record found, whether or not any specific record matched. Example: records for SCHEMEA, '*',
    ''' SCHEMEA give an array of the two SCHEMEA records followed by the '*' record, with a count of
    ''' 3. The count is reset here, so the array is filled again from index 0.
    ''' </summary>
    Private Function GetExtraFieldsRecord(ByVal strSchemeName) As Integer
        Dim strRecord As String = ""
        Dim iFieldCount As Short
        Dim bEndOfData As Boolean
        Dim lRecordNumber As Integer
        Dim strFields() As String = New String() {""}
        Dim strStarSchemeName As String = ""

        Try
            GetExtraFieldsRecord = parFAIL
            bEndOfData = False
            lRecordNumber = 1
            m_lExtraFieldsCount = 0

            Do While Not bEndOfData

                strRecord = ""
                strRecord = m_oConfig.GetRecord(TOfflineCardConfiguration.OFFLINE_SECTION.OFFLINE_SECT_EXTRAFIELDS, lRecordNumber - 1)

                If strRecord = "" Then
                    bEndOfData = True
                Else
                    If m_oCsv.BreakOutFields(strFields, iFieldCount, strRecord) <> parOK Then
                        bEndOfData = True
                    Else
                        If iFieldCount < FLDCNT_EXTRAFIELDS Then
                            'Invalid record
                            bEndOfData = True
                        Else
                            If strFields(ET_FLDID_SCHEMENAME) = strSchemeName Then

                                ' ReDim Preserve grows the array by one while keeping earlier
                                ' matches; index m_lExtraFieldsCount is the next free slot.
                                ReDim Preserve m_strExtraFields(m_lExtraFieldsCount)
                                m_strExtraFields(m_lExtraFieldsCount) = strRecord

                                m_lExtraFieldsCount += 1

                            ElseIf strFields(SR_FLDID_SCHEMENAME) = "*" Then
                                'Record the wildcard record (will be used if no other record matches)
                                strStarSchemeName = strRecord
                            End If

                        End If
                    End If
                End If

                lRecordNumber += 1
            Loop

            ' Unlike the single-record lookups, the wildcard is appended even when specific
            ' records matched, so whenever it is present it is the last entry.
            If strStarSchemeName <> "" Then
                ReDim Preserve m_strExtraFields(m_lExtraFieldsCount)
                m_strExtraFields(m_lExtraFieldsCount) = strStarSchemeName

                m_lExtraFieldsCount += 1
            End If

            GetExtraFieldsRecord = parOK
        Catch ex As Exception
            Me.m_strErrorMessage = "TPRCardConfiguration.GetExtraFieldsRecord() Failed - " & ex.Message
            Me.m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GetExtraFieldsRecord = parFAIL
        End Try
    End Function

    ''' <summary>
    ''' Builds the limits list for a scheme in the same way as GetLimitsRecord, but first calls
    ''' InitialiseMemberData. That discards every other result cached by GetCardInfo and clears
    ''' SupportedCardSchemes. It searches the m_oConfig loaded by the last ReadConfiguration.
    ''' </summary>
    Public Function GetLimitsRecord2(ByVal strSchemeName As String, ByVal strConfigFileLoc As String, ByVal strMerchantID As String, ByVal strClientID As String) As Integer
        Dim strRecord As String = ""
        Dim iFieldCount As Short
        Dim bEndOfData As Boolean
        Dim lRecordNumber As Integer
        Dim strFields() As String = New String() {""}
        Dim strStarSchemeName As String = ""

        Try
            GetLimitsRecord2 = parFAIL

            ' The loop below appends to m_strLimit without resetting m_lLimitCount, so this reset
            ' keeps records from an earlier call from staying in front of this scheme's records.
            InitialiseMemberData()


            bEndOfData = False
            lRecordNumber = 1

            Do While Not bEndOfData
                strRecord = ""
                strRecord = m_oConfig.GetRecord(TOfflineCardConfiguration.OFFLINE_SECTION.OFFLINE_SECT_LIMITS, lRecordNumber - 1)


                If strRecord = "" Then
                    bEndOfData = True
                Else
                    If m_oCsv.BreakOutFields(strFields, iFieldCount, strRecord) <> parOK Then
                        bEndOfData = True

                    Else
                        If iFieldCount < FLDCNT_LIMITS Then
                            'Invalid record
                            bEndOfData = True
                        Else
                            If strFields(LM_FLDID_SCHEMENAME) = strSchemeName Then
                                ReDim Preserve m_strLimit(m_lLimitCount)
                                m_strLimit(m_lLimitCount) = strRecord
                                m_lLimitCount += 1

                            ElseIf strFields(LM_FLDID_SCHEMENAME) = "*" Then
                                'Record the wildcard record (will be used if no other record matches)
                                strStarSchemeName = strRecord
                            End If

                        End If
                    End If
                End If

                lRecordNumber += 1
            Loop

            If strStarSchemeName <> "" Then
                ReDim Preserve m_strLimit(m_lLimitCount)
                m_strLimit(m_lLimitCount) = strStarSchemeName

                m_lLimitCount += 1
            End If

            GetLimitsRecord2 = parOK
        Catch ex As Exception
            Me.m_strErrorMessage = "TPRCardConfiguration.GetLimitsRecord2() Failed - " & ex.Message
            Me.m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GetLimitsRecord2 = parFAIL
        End Try
    End Function
    ''' <summary>
    ''' Public limits lookup used by GetCardInfo: it collects all limits records for the scheme in
    ''' file order and appends the last '*' record at the end. It resets neither m_lLimitCount nor
    ''' the array, so a direct call outside GetCardInfo adds to whatever the previous lookup left
    ''' behind; GetLimitsRecord2 resets first.
    ''' </summary>
    Public Function GetLimitsRecord(ByVal strSchemeName) As Integer
        Dim strRecord As String = ""
        Dim iFieldCount As Short
        Dim bEndOfData As Boolean
        Dim lRecordNumber As Integer
        Dim strFields() As String = New String() {""}
        Dim strStarSchemeName As String = ""

        Try
            GetLimitsRecord = parFAIL
            bEndOfData = False
            lRecordNumber = 1

            Do While Not bEndOfData
                strRecord = ""
                strRecord = m_oConfig.GetRecord(TOfflineCardConfiguration.OFFLINE_SECTION.OFFLINE_SECT_LIMITS, lRecordNumber - 1)


                If strRecord = "" Then
                    bEndOfData = True
                Else
                    If m_oCsv.BreakOutFields(strFields, iFieldCount, strRecord) <> parOK Then
                        bEndOfData = True

                    Else
                        If iFieldCount < FLDCNT_LIMITS Then
                            'Invalid record
                            bEndOfData = True
                        Else
                            ' Every record naming the scheme is kept, because limits may differ by
                            ' currency, data entry or transaction type within one scheme.
                            If strFields(LM_FLDID_SCHEMENAME) = strSchemeName Then
                                ReDim Preserve m_strLimit(m_lLimitCount)
                                m_strLimit(m_lLimitCount) = strRecord
                                m_lLimitCount += 1

                            ElseIf strFields(LM_FLDID_SCHEMENAME) = "*" Then
                                'Record the wildcard record (will be used if no other record matches)
                                strStarSchemeName = strRecord
                            End If

                        End If
                    End If
                End If

                lRecordNumber += 1
            Loop

            If strStarSchemeName <> "" Then
                ReDim Preserve m_strLimit(m_lLimitCount)
                m_strLimit(m_lLimitCount) = strStarSchemeName

                m_lLimitCount += 1
            End If


            GetLimitsRecord = parOK
        Catch ex As Exception
            Me.m_strErrorMessage = "TPRCardConfiguration.GetLimitsRecord() Failed - " & ex.Message
            Me.m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GetLimitsRecord = parFAIL
        End Try
    End Function

    ''' <summary>
    ''' Collects the acquirer records for the scheme and then the last '*' record, in the same way
    ''' as GetLimitsRecord; the count relies on InitialiseMemberData. Because the wildcard comes
    ''' last, GetMerchantNoAndTid finds a record naming the scheme before it reaches the wildcard.
    ''' </summary>
    Private Function GetAcquirerIDRecord(ByVal strSchemeName) As Integer
        Dim strRecord As String = ""
        Dim iFieldCount As Short
        Dim bEndOfData As Boolean
        Dim lRecordNumber As Integer
        Dim strFields() As String = New String() {""}
        Dim strStarSchemeName As String = ""

        Try
            GetAcquirerIDRecord = parFAIL
            bEndOfData = False
            lRecordNumber = 1


            Do While Not bEndOfData
                strRecord = ""
                strRecord = m_oConfig.GetRecord(TOfflineCardConfiguration.OFFLINE_SECTION.OFFLINE_SECT_ACQUIRER, lRecordNumber - 1)


                If strRecord = "" Then
                    bEndOfData = True
                Else
                    If m_oCsv.BreakOutFields(strFields, iFieldCount, strRecord) <> parOK Then
                        bEndOfData = True

                    Else
                        If iFieldCount < FLDCNT_ACQUIRER Then
                            'Invalid record
                            bEndOfData = True
                        Else
                            If strFields(AQ_FLDID_SCHEMENAME) = strSchemeName Then
                                ReDim Preserve m_strAcquirer(m_lAcquirerCount)
                                m_strAcquirer(m_lAcquirerCount) = strRecord
                                m_lAcquirerCount += 1

                            ElseIf strFields(AQ_FLDID_SCHEMENAME) = "*" Then
                                'Record the wildcard record (will be used if no other record matches)
                                strStarSchemeName = strRecord
                            End If

                        End If
                    End If
                End If
                lRecordNumber += 1
            Loop

            If strStarSchemeName <> "" Then
                ReDim Preserve m_strAcquirer(m_lAcquirerCount)
                m_strAcquirer(m_lAcquirerCount) = strStarSchemeName

                m_lAcquirerCount += 1
            End If

            GetAcquirerIDRecord = parOK

        Catch ex As Exception
            Me.m_strErrorMessage = "TPRCardConfiguration.GetAcquirerIDRecord () Failed - " & ex.Message
            Me.m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GetAcquirerIDRecord = parFAIL
        End Try
    End Function

    ''' <summary>
    ''' Caches every currency record in the section regardless of scheme, stopping at the end of the
    ''' section or at the first record with fewer than FLDCNT_CURRENCY fields. Callers pick the one
    ''' they need through GetFieldValue with an index below the currency count.
    ''' </summary>
    Private Function GetCurrencyRecord() As Integer
        Dim strRecord As String = ""
        Dim iFieldCount As Short
        Dim bEndOfData As Boolean
        Dim lRecordNumber As Integer
        Dim strFields() As String = New String() {""}


        Try
            GetCurrencyRecord = parFAIL

            bEndOfData = False
            lRecordNumber = 1

            Do While Not bEndOfData
                strRecord = ""
                strRecord = m_oConfig.GetRecord(TOfflineCardConfiguration.OFFLINE_SECTION.OFFLINE_SECT_CURRENCY, lRecordNumber - 1)

                If strRecord = "" Then
                    bEndOfData = True

                Else
                    If m_oCsv.BreakOutFields(strFields, iFieldCount, strRecord) <> parOK Then
                        bEndOfData = True

                    Else
                        If iFieldCount < FLDCNT_CURRENCY Then
                            'Invalid record
                            bEndOfData = True
                        Else
                            ' Each well-formed record is kept, in section order.
                            ReDim Preserve m_strCurrency(m_lCurrencyCount)
                            m_strCurrency(m_lCurrencyCount) = strRecord
                            m_lCurrencyCount += 1
                        End If
                    End If
                End If

                lRecordNumber += 1
            Loop

            GetCurrencyRecord = parOK
        Catch ex As Exception
            Me.m_strErrorMessage = "TPRCardConfiguration.GetCurrencyRecord() Failed - " & ex.Message
            Me.m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GetCurrencyRecord = parFAIL
        End Try
    End Function
    ''' <summary>
    ''' Looks up a currency by its alphabetic ISO code and returns its numeric code and exponent.
    ''' Example: the record 'GBP,2,826' gives strIsoCodeNumeric '826' and lExponent 2 for 'GBP'.
    ''' Returns 0 on a match. Otherwise the failure default stays and the error code is set to
    ''' ERRNO_CARDCONFIG_CURRNOTFOUND; a section ended early by a short record counts as not found.
    ''' </summary>
    Public Function GetIsoCurrencyCodeNumericAndExponent(ByVal strIsoCodeAlpha As String, ByRef strIsoCodeNumeric As String, ByRef lExponent As Integer) As Integer
        Dim strRecord As String = ""
        Dim iFieldCount As Short
        Dim bEndOfData As Boolean
        Dim lRecordNumber As Integer
        Dim strFields() As String = New String() {""}
        Dim oCsv As Zenvito.Library.Common.CSVRecord

        Try
            GetIsoCurrencyCodeNumericAndExponent = parFAIL

            ' A local parser is used, so this lookup works without touching m_oCsv.
            oCsv = New Zenvito.Library.Common.CSVRecord

            bEndOfData = False
            lRecordNumber = 1

            Do While Not bEndOfData

                strRecord = ""
                strRecord = m_oConfig.GetRecord(TOfflineCardConfiguration.OFFLINE_SECTION.OFFLINE_SECT_CURRENCY, lRecordNumber - 1)

                If strRecord = "" Then
                    bEndOfData = True

                Else
                    If oCsv.BreakOutFields(strFields, iFieldCount, strRecord) <> parOK Then
                        bEndOfData = True

                    Else
                        'Check currency alpha-code
                        If iFieldCount < FLDCNT_CURRENCY Then
                            'Invalid record
                            bEndOfData = True

                        ElseIf strFields(CU_FLDID_CURRISOCODE) = strIsoCodeAlpha Then
                            strIsoCodeNumeric = strFields(CU_FLDID_CURRISOCODENUMERIC)
                            ' The exponent text is converted implicitly; a non-numeric value
                            ' throws and is reported as a general trapped error.
                            lExponent = strFields(CU_FLDID_CURREXPONENT)
                            GetIsoCurrencyCodeNumericAndExponent = 0
                            bEndOfData = True
                        End If
                    End If
                End If

                lRecordNumber += 1
            Loop

            ' 1 is parFAIL, the value still set when no record matched.
            If GetIsoCurrencyCodeNumericAndExponent = 1 Then
                Me.m_strErrorMessage = "Currency not found - " & strIsoCodeAlpha
                Me.m_lErrorCode = ERRNO_CARDCONFIG_CURRNOTFOUND
            End If
        Catch ex As Exception
            Me.m_strErrorMessage = "TPRCardConfiguration.GetIsoCurrencyCodeNumericAndExponent() Failed - " & ex.Message
            Me.m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GetIsoCurrencyCodeNumericAndExponent = parFAIL
        End Try
    End Function

    ''' <summary>
    ''' Builds the offline configuration file name. It is the merchant ID alone, or the merchant ID,
    ''' '-' and the client ID when the session parameter bOfflineConfigFilePerClient is set. A
    ''' trailing '-TM' is removed from the client ID first, so 'C7-TM' and 'C7' give the same name.
    ''' Example: merchant 'M100' and client 'C7-TM' give 'M100-C7'.
    ''' </summary>
    Private Function CreateOfflineFileName(ByVal strMerchantID As String, ByVal strClientID As String) As String

        Dim strOfflineFileName As String

        strOfflineFileName = strMerchantID

        ' Throws if the session is Nothing; each caller wraps this call in Try.
        If _session.Parameters.bOfflineConfigFilePerClient Then
            ' The length check keeps Mid's start position at 1 or above; a client ID shorter than
            ' three characters is appended unchanged.
            If Len(strClientID) >= 3 Then
                If Mid(strClientID, (Len(strClientID) - 2)) = "-TM" Then
                    strClientID = Mid(strClientID, 1, (Len(strClientID) - 3))
                End If
            End If
            strOfflineFileName &= "-" & strClientID
        Else
            strOfflineFileName = strOfflineFileName
        End If

        Return strOfflineFileName


    End Function


    ''' <summary>
    ''' Reports how many records the last lookups cached for a table; single-record tables report 0
    ''' or 1. A value not listed returns 0, the function's default.
    ''' </summary>
    Public Function GetRecordCount(ByVal lTableName As OFFLINECARDCONFIG_TABLES) As Integer

        Select Case lTableName
            Case OFFLINECARDCONFIG_TABLES.OCFG_TBL_CARDRANGE : GetRecordCount = m_lCardRangeCount
            Case OFFLINECARDCONFIG_TABLES.OCFG_TBL_SCHEMERULES : GetRecordCount = m_lSchemeRuleCount
            Case OFFLINECARDCONFIG_TABLES.OCFG_TBL_CARDTYPE : GetRecordCount = m_lCardTypeCount
            Case OFFLINECARDCONFIG_TABLES.OCFG_TBL_EXTRAFIELDS : GetRecordCount = m_lExtraFieldsCount
            Case OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS : GetRecordCount = m_lLimitCount
            Case OFFLINECARDCONFIG_TABLES.OCFG_TBL_ACQUIRERS : GetRecordCount = m_lAcquirerCount
            Case OFFLINECARDCONFIG_TABLES.OCFG_TBL_CURRENCY : GetRecordCount = m_lCurrencyCount
            Case OFFLINECARDCONFIG_TABLES.OCFG_TBL_EMVAIDS : GetRecordCount = m_lEmvAidCount
        End Select
    End Function


    ''' <summary>
    ''' Returns one field of a cached record. The table picks the stored CSV line (for the array
    ''' tables, lRecordIndex picks the entry), the field name is mapped to that table's column, and
    ''' the line is split again on each call. Returns an empty string when the record has too few
    ''' fields, or on any exception, including an index outside the array.
    ''' </summary>
    Public Function GetFieldValue(ByVal lTableName As OFFLINECARDCONFIG_TABLES, ByVal lField As OFFLINECARDCONFIG_FIELDS, ByVal lRecordIndex As Integer) As String
        Dim strRecord As String = ""
        Dim strFields() As String = New String() {""}
        Dim iFieldCount As Short
        Dim lFieldId As Integer

        Try
            GetFieldValue = ""

            Select Case lTableName
                Case OFFLINECARDCONFIG_TABLES.OCFG_TBL_CARDRANGE
                    strRecord = m_strCardRange
                    Select Case lField
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_SCHEMENAME
                            lFieldId = CR_FLDID_SCHEMENAME
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CARDCLASSID
                            lFieldId = CR_FLDID_CARDCLASS
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_STARTRANGE
                            lFieldId = CR_FLDID_STARTRANGE
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_ENDRANGE
                            lFieldId = CR_FLDID_ENDRANGE
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_STARTLENGTH
                            lFieldId = CR_FLDID_STARTLENGTH
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_ENDLENGTH
                            lFieldId = CR_FLDID_ENDLENGTH
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CARDTYPE
                            lFieldId = CR_FLDID_CARDTYPE
                    End Select

                Case OFFLINECARDCONFIG_TABLES.OCFG_TBL_SCHEMERULES
                    strRecord = m_strSchemeRule
                    Select Case lField
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_SCHEMENAME
                            lFieldId = SR_FLDID_SCHEMENAME
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_DATAENTRYBITMAP
                            lFieldId = SR_FLDID_DATAENTRY
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_TRANSMODEBITMAP
                            lFieldId = SR_FLDID_TRANSMODE
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_TRANSTYPESBITMAP
                            lFieldId = SR_FLDID_TRANSTYPE
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_VOICEAUTHALLOWED
                            lFieldId = SR_FLDID_VOICEAUTHALLOW
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_FORCEACCEPTALLOWED
                            lFieldId = SR_FLDID_FORCEACCEPTALLOW

                    End Select


                Case OFFLINECARDCONFIG_TABLES.OCFG_TBL_CARDTYPE
                    strRecord = m_strCardType
                    Select Case lField
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CARDTYPE
                            lFieldId = CT_FLDID_CARDTYPE
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_ISSUENOLENGTH
                            lFieldId = CT_FLDID_ISSUENOLEN
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_ISSUENOPOSITION
                            lFieldId = CT_FLDID_ISSUENOPOS
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_VALIDITYPERIOD
                            lFieldId = CT_FLDID_VALIDITYPERIOD
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_STARTDATEPOSITION
                            lFieldId = CT_FLDID_STARTDATEPOS
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CHECKSBITMAP
                            lFieldId = CT_FLDID_CHECKS
                    End Select

                Case OFFLINECARDCONFIG_TABLES.OCFG_TBL_EXTRAFIELDS
                    ' lRecordIndex is used only by the four array tables, whose valid indexes run
                    ' from 0 to GetRecordCount minus 1; the single-record tables ignore it.
                    strRecord = m_strExtraFields(lRecordIndex)
                    Select Case lField
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_SCHEMENAME
                            lFieldId = ET_FLDID_SCHEMENAME
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_DATAENTRYBITMAP
                            lFieldId = ET_FLDID_DATAENTRY
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_TRANSMODEBITMAP
                            lFieldId = ET_FLDID_TRANSMODE
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_EXTRAFIELDS
                            lFieldId = ET_FLDID_EXTRAFIELDS
                    End Select
                Case OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS
                    strRecord = m_strLimit(lRecordIndex)
                    Select Case lField
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_SCHEMENAME
                            lFieldId = LM_FLDID_SCHEMENAME
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_DATAENTRYBITMAP
                            lFieldId = LM_FLDID_DATAENTRY
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_TRANSTYPESBITMAP
                            lFieldId = LM_FLDID_TRANSTYPE
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CURRISOCODE
                            lFieldId = LM_FLDID_CURRISOCODE
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_FLOORLIMIT
                            lFieldId = LM_FLDID_FLOORLIMIT
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_STANDINFLLIMIT
                            lFieldId = LM_FLDID_STANDINFLLIMIT
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CASHFLOORLIMIT
                            lFieldId = LM_FLDID_CASHFLOORLIMIT
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CASHSTANDINFLLIMIT
                            lFieldId = LM_FLDID_CASHSTANDINFLLIMIT
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_MAXTRANSAMOUNT
                            lFieldId = LM_FLDID_MAXTRANSAMOUNT
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_MAXCASHAMOUNT
                            lFieldId = LM_FLDID_MAXCASHAMOUNT
                    End Select
                Case OFFLINECARDCONFIG_TABLES.OCFG_TBL_ACQUIRERS
                    strRecord = m_strAcquirer(lRecordIndex)
                    Select Case lField
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_SCHEMENAME
                            lFieldId = AQ_FLDID_SCHEMENAME
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CURRISOCODE
                            lFieldId = AQ_FLDID_CURRISOCODE
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_MERCHANTID
                            lFieldId = AQ_FLDID_MERCHANTID
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_TERMINALID
                            lFieldId = AQ_FLDID_TERMINALID
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_REFERRALPHONENO
                            lFieldId = AQ_FLDID_REFERRALPHONENO
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_VOICEAUTHMSG
                            lFieldId = AQ_FLDID_VOICEAUTHMSG
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_TRANSMODEBITMAP
                            lFieldId = AQ_FLDID_TRANSMODE
                    End Select
                Case OFFLINECARDCONFIG_TABLES.OCFG_TBL_CURRENCY
                    strRecord = m_strCurrency(lRecordIndex)
                    Select Case lField
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CURRISOCODE
                            lFieldId = CU_FLDID_CURRISOCODE
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CURREXPONENT
                            lFieldId = CU_FLDID_CURREXPONENT
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CURRISOCODENUMERIC
                            lFieldId = CU_FLDID_CURRISOCODENUMERIC
                    End Select

                Case OFFLINECARDCONFIG_TABLES.OCFG_TBL_EMVAIDS
                    strRecord = m_strEmvAid
                    Select Case lField
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_SCHEMENAME
                            lFieldId = EA_FLDID_SCHEMENAME
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_EMVRID
                            lFieldId = EA_FLDID_RID
                        Case OFFLINECARDCONFIG_FIELDS.OCFG_FLD_EMVPIX
                            lFieldId = EA_FLDID_PIX
                    End Select

            End Select

            ' iFieldCount decides whether the column exists. For example, an acquirer record with
            ' 7 fields returns field 3 for the terminal ID, because 7 is greater than 3.
            m_oCsv.BreakOutFields(strFields, iFieldCount, strRecord)
            If iFieldCount > lFieldId Then
                GetFieldValue = strFields(lFieldId)
            End If


        Catch ex As Exception
            GetFieldValue = ""
        End Try
    End Function

    ''' <summary>
    ''' Finds the merchant and terminal IDs for a scheme among the acquirer records cached by the
    ''' last GetCardInfo, comparing scheme names without regard to letter case and taking the first
    ''' match. Returns 0 even when no record matches, leaving strMid and strTid as they were passed
    ''' in; parFAIL is returned only on an exception. A '*' acquirer record matches only when
    ''' strScheme is itself '*'.
    ''' </summary>
    Public Function GetMerchantNoAndTid(ByVal strOfflineConfigFileLoc As String, ByVal strMerchantId As String, ByVal strClientID As String, ByVal strScheme As String, ByRef strMid As String, ByRef strTid As String) As Long

        Try

            Dim lRecNo As Long = 0
            Dim bFound As Boolean = False
            ' m_lAcquirerCount bounds the scan, so the empty slot of an unfilled result array is
            ' never read.
            While (lRecNo < m_lAcquirerCount) And (Not bFound)

                If UCase(GetFieldValue(OFFLINECARDCONFIG_TABLES.OCFG_TBL_ACQUIRERS, OFFLINECARDCONFIG_FIELDS.OCFG_FLD_SCHEMENAME, lRecNo)) = UCase(strScheme) Then
                    strMid = GetFieldValue(OFFLINECARDCONFIG_TABLES.OCFG_TBL_ACQUIRERS, OFFLINECARDCONFIG_FIELDS.OCFG_FLD_MERCHANTID, lRecNo)
                    strTid = GetFieldValue(OFFLINECARDCONFIG_TABLES.OCFG_TBL_ACQUIRERS, OFFLINECARDCONFIG_FIELDS.OCFG_FLD_TERMINALID, lRecNo)
                    bFound = True
                End If

                lRecNo += 1
            End While
            ' 0 equals parOK and is returned whether or not a record was found.
            GetMerchantNoAndTid = 0

        Catch ex As Exception

            Me.m_strErrorMessage = "TPRCardConfiguration.GetmerchantNoAndTid() Failed - " & ex.Message
            Me.m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GetMerchantNoAndTid = parFAIL
        End Try
    End Function
#End Region


End Class
