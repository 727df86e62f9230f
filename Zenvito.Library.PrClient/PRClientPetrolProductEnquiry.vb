' ProductEnquiry works out which fuel products a card may buy and leaves the result in
' strProductInfo and lProductCount, with failures reported through strErrorMessage and lErrorCode.
' Before calling it, the caller sets Session, lDataEntry, the card number or track data, and
' optionally CardScheme and strProductRestriction. When server-side fuel processing applies,
' GetAllowedServerFuelProducts builds the list from the fuel product-code config file, filtered by
' the session's server product string. Otherwise the card data goes to TPrFuelcardChecks. Both
' paths pass their result through ConvertToThirdPartyCodes, which rewrites product codes using the
' product map configuration.
Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData
Imports System.Text

''' -----------------------------------------------------------------------------
''' Project	: Zenvito.Library.PrClient
''' Class	: PRClientPetrolProductEnquiry
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' This class provides the facilties to process a Petrol Product Enquiry transaction 
''' with PayRouter
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Public Class PRClientPetrolProductEnquiry
    ''' <summary>
    ''' Return codes used by this class; helper objects are compared against RET_SUCCESS as well, so
    ''' their success value is taken to be zero too.
    ''' </summary>
    Private Const RET_SUCCESS As Integer = 0
    Private Const RET_FAILURE As Integer = 1
#Region " PRIVATE CLASS VARIABLES "

    Private m_strErrorMessage As String
    Private m_lErrorCode As Integer
    ''' <summary>
    ''' Holds the formatted product list from the last successful enquiry. A failed enquiry does not
    ''' clear it, so a stale value can remain.
    ''' </summary>
    Private m_strProductInfo As String
    Private m_lProductCount As Integer

    '' Data elements for the Petrol Product enquiry
    Private _cardScheme As String ' need card scheme to determine when processing fuel on server 
    ''' <summary>
    ''' Must be assigned through Session before ProductEnquiry is called; a Nothing session makes
    ''' the enquiry fail straight away.
    ''' </summary>
    Private _session As PRClientSession
    Private m_strCardNumber As String
    Private m_strTrackData As String
    ''' <summary>
    ''' Defaults to KEYED (value 0) when the caller never sets lDataEntry.
    ''' </summary>
    Private m_lDataEntry As PRPETROLPRODUCT_DATAENTRY
    ''' <summary>
    ''' Only sent for keyed entries; swiped and dipped requests always blank the restriction.
    ''' </summary>
    Private m_strProductRestriction As String

#End Region

#Region " CONSTRUCTOR "

    ''' <summary>
    ''' Card number, track data and restriction stay Nothing until assigned; only the error text,
    ''' product info and card scheme start as empty strings.
    ''' </summary>
    Public Sub New()
        m_strErrorMessage = ""
        m_strProductInfo = ""
        _cardScheme = ""
    End Sub

#End Region

#Region " PRIVATE STRUCTRUE "

    ''' <summary>
    ''' One code and description pair, read from a product-code record of the fuel config file.
    ''' </summary>
    Private Structure FUEL_PRODUCTCODES
        Public lCode As Integer
        Public strDescription As String
    End Structure

#End Region

#Region " PUBLIC CLASS ENUMS "

    Public Enum PRPETROLPRODUCT_DATAENTRY
        PRPETROLPRODUCT_DE_KEYED = 0        '' Card details have been manually keyed
        PRPETROLPRODUCT_DE_SWIPED = 1       '' Card details have been physically swiped
        ''' <summary>
        ''' Values 0 to 2 are tested directly in ProductEnquiry's branch choices.
        ''' </summary>
        PRPETROLPRODUCT_DE_DIPPED = 2       '' Card details have been inserted into chip reader
        ' Aliases of 028
        PRDATAENTRY_MANUAL = PRPETROLPRODUCT_DE_KEYED
        ''' <summary>
        ''' These aliases share values with KEYED and SWIPED, so they take exactly the same paths.
        ''' UNKNOWN (3) matches none of the explicit cases: it takes the server path when that is
        ''' enabled, and otherwise falls into the dipped branch.
        ''' </summary>
        PRDATAENTRY_TRACK = PRPETROLPRODUCT_DE_SWIPED
        ' neither card number nor track data sent
        PRDATAENTRY_UNKNOWN = 3
    End Enum

#End Region

#Region " PUBLIC CLASS METHODS "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Request for enquiry of allowed fuel products for the principle fuel card
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Function ProductEnquiry() As Integer
        Dim oFuelChecks As TPrFuelcardChecks


        Try

            ' Preset to failure so that the Exit Function statements below return RET_FAILURE.
            ProductEnquiry = RET_FAILURE

            '' *************************
            '' Ensure the session object has been created
            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED
                Return RET_FAILURE
            End If

            '' *************************
            '' Ensure the client is logged in
            If Not _session.IsClientLoggedIn Then
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
                Return RET_FAILURE
            End If

            '' *************************
            '' Ensure connection is intact
            If _session.IsConnectionIntact("") <> 0 Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
                Return RET_FAILURE
            End If

            '' *************************
            '' Ensure product enquiry is permitted by the client
            If Not _session.Parameters.bFuelProcessingEnabled Then
                m_strErrorMessage = "Client not enabled for fuel processing"
                m_lErrorCode = ERRNO_FUELCHECK_NOFUELPROCESSING
                Return RET_FAILURE
            End If

            ' need to check fuel product enabled is not required when processing on server side 
            ' using dipped data unless it is a allstar card 
            If (_session.Parameters.bServerSideFuelProcessingEnabled And m_lDataEntry <> PrPetrolProduct_DataEntry.PRPETROLPRODUCT_DE_DIPPED) _
                    Or (_session.Parameters.bServerSideFuelProcessingEnabled And m_lDataEntry = PrPetrolProduct_DataEntry.PRPETROLPRODUCT_DE_DIPPED AndAlso _cardScheme.Length >= 3 AndAlso Not _cardScheme.ToUpper.StartsWith("ALLSTAR")) Then

                ' Reached when server-side processing is enabled and the entry is not dipped, or
                ' is dipped with a card scheme of at least three characters that does not start
                ' with ALLSTAR (case-insensitive). For example, a dipped card with scheme "" or
                ' "allstar" goes to the local branch, while a swiped card goes here. The log shows
                ' the masked card number for keyed entries and the masked track data for all
                ' others.
                TPRClientLog.Logit("[OFFLINE FUEL PRODUCT ENQUIRY : " & MaskCardData(CStr(VB6Wrapper.Iif(m_lDataEntry = PrPetrolProduct_DataEntry.PRPETROLPRODUCT_DE_KEYED, m_strCardNumber, m_strTrackData))) & "]", False)

                ' On success this helper has already set m_strProductInfo and m_lProductCount. On
                ' failure it has set the error fields that are logged here.
                If GetAllowedServerFuelProducts(_session.GetServerFuelProdeucts()) <> 0 Then
                    TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
                    Exit Function
                Else
                    TPRClientLog.Logit("[OFFLINE FUEL PRODUCT RESPONSE : ProductCount=" & m_lProductCount & ", ProductInfo=" & m_strProductInfo & "]", False)
                    Return RET_SUCCESS
                End If

            Else

                ' Local path: the checker evaluates the card against the fuel config files named
                ' in the session parameters.
                oFuelChecks = New TPrFuelcardChecks(_session)

                Dim datainfo As New PRClientTransInfo

                ' Keyed entries send the PAN and the restriction, and swiped entries send only
                ' track 2. The Else branch, which covers dipped and UNKNOWN, sends both PAN and
                ' track 2.
                If m_lDataEntry = PrPetrolProduct_DataEntry.PRPETROLPRODUCT_DE_KEYED Then  ' keyed cards need to check restriction 
                    ' keyed cards need to check fuel restriction list for only one product in list when online

                    datainfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED
                    datainfo.strPan = m_strCardNumber
                    datainfo.strProductRestriction = m_strProductRestriction

                ElseIf m_lDataEntry = PrPetrolProduct_DataEntry.PRPETROLPRODUCT_DE_SWIPED Then

                    datainfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED
                    datainfo.strTrack2Data = m_strTrackData
                    datainfo.strProductRestriction = "" ' swiped cards should always get the products their cards allow even when restriction requested

                Else

                    datainfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED
                    datainfo.strPan = m_strCardNumber
                    datainfo.strTrack2Data = m_strTrackData
                    datainfo.strProductRestriction = "" ' dipped cards should always get the products their cards allow even when restriction requested

                End If


                TPRClientLog.Logit("[OFFLINE FUEL PRODUCT ENQUIRY : " & MaskCardData(CStr(VB6Wrapper.Iif(m_lDataEntry = PrPetrolProduct_DataEntry.PRPETROLPRODUCT_DE_KEYED, m_strCardNumber, m_strTrackData))) & "]", False)

                ' On failure the checker's error is copied, and the function exits with the preset
                ' RET_FAILURE.
                If oFuelChecks.GetAllowedProductsForFuelCard(_session.Parameters.strFuelConfigFileLocation, datainfo) <> RET_SUCCESS Then
                    m_strErrorMessage = oFuelChecks.strErrorMessage
                    m_lErrorCode = oFuelChecks.lErrorCode
                    TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
                    Exit Function
                End If

                ' The count is taken from the checker unchanged; remapping changes only the codes
                ' inside the string.
                m_strProductInfo = ConvertToThirdPartyCodes(oFuelChecks.strAllowedProductInfo)
                m_lProductCount = oFuelChecks.lAllowedProductCount


                TPRClientLog.Logit("[OFFLINE FUEL PRODUCT RESPONSE : ProductCount=" & m_lProductCount & ", ProductInfo=" & m_strProductInfo & "]", False)

            End If

            Return RET_SUCCESS

        Catch TheException As Exception

            ' Any exception becomes a trapped-error code. m_strProductInfo and m_lProductCount may
            ' still hold values from an earlier call.
            m_strErrorMessage = "PRClientPetrolProductEnquiry.ProductEnquiry() Failed - " & TheException.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Return RET_FAILURE

        End Try

    End Function

    ''' <summary>
    ''' Keeps only the last four characters visible. For example, "1234567890" becomes "******7890"
    ''' and "123" becomes "***"; an empty input gives "".
    ''' </summary>
    Private Function MaskCardData(ByVal strData As String) As String
        If Len(strData) <= 4 Then Return New String("*"c, Len(strData))
        Return New String("*"c, Len(strData) - 4) & Right(strData, 4)
    End Function


    ''' <summary>
    ''' Returns the input unchanged when it is empty, when the product map cannot be read or has no
    ''' mappings, when breakout fails, or when any exception occurs (the Catch is empty). Otherwise
    ''' every code with a non-empty mapping is substituted and the string is rebuilt.
    ''' </summary>
    Private Function ConvertToThirdPartyCodes(ByVal strProductInfo As String) As String
        Dim oProductMap As TPrFuelProductMap
        Dim oProductBreakers As TPrFuelAllowedProducts
        Dim lCurrProduct As Long
        Dim strMappedCode As String


        ConvertToThirdPartyCodes = strProductInfo

        Try

            If strProductInfo = "" Then Exit Function

            oProductMap = New TPrFuelProductMap()
            ' Reads the general config location, not the fuel config location used elsewhere in
            ' this class.
            If oProductMap.ReadConfiguration(_session.Parameters.strConfigFileLocation) <> RET_SUCCESS Then
                TPRClientLog.LogErrorCodeAndMsg(CInt(oProductMap.lErrorCode), oProductMap.strErrorMessage)
                Exit Function
            End If

            If oProductMap.lMappingCount <= 0 Then Exit Function

            oProductBreakers = New TPrFuelAllowedProducts()
            If oProductBreakers.BreakoutProducts(strProductInfo) <> 0 Then Exit Function

            For lCurrProduct = 0 To (oProductBreakers.lProductCount - 1)
                ' Codes whose lookup returns an empty string are left as they are.
                strMappedCode = oProductMap.GetThirdPartyProductCode(oProductBreakers.GetProductCode(lCurrProduct))
                If strMappedCode <> "" Then
                    oProductBreakers.SubstituteProductCode(oProductBreakers.GetProductCode(lCurrProduct), strMappedCode)
                End If
            Next lCurrProduct

            oProductBreakers.BuildProductInfo()
            ConvertToThirdPartyCodes = oProductBreakers.strProductInfo

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' An empty products string takes every record in the product-code file. Otherwise each
    ''' separated field is looked up, and fields with no matching record are skipped silently. The
    ''' function returns success even when nothing matches, leaving a count of 0 and an empty
    ''' string.
    ''' </summary>
    Private Function GetAllowedServerFuelProducts(ByVal products As String) As Integer
        Dim oProductCodes As TPrFuelCfgReader
        Dim strFuelConfigFile As String
        ' Starts with one element, which is grown with ReDim Preserve as records are added. It is
        ' only read up to lProductCount, so the unused initial slot does no harm.
        Dim tFuelProducts(0) As FUEL_PRODUCTCODES
        Dim lProductCount As Integer
        Dim oProductCode As TPrFuelCfgReader

        Dim arrFields(-1) As String
        Dim lNumFields As Integer
        Dim i As Integer
        ' Splits the server product string on the separator character given here.
        Dim oFields As New CSVRecord(False, Convert.ToChar(CShort(58)))

        Dim ProductInfo As New StringBuilder("")

        Dim ipad As New PadExtract


        GetAllowedServerFuelProducts = RET_FAILURE

        ' Two readers are used: oProductCodes for the full scan, and oProductCode, which
        ' FindProductCodeRecord opens and closes for every field it looks up.
        oProductCodes = New TPrFuelCfgReader()
        oProductCode = New TPrFuelCfgReader()

        strFuelConfigFile = FileSystem.ParsePath(_session.Parameters.strFuelConfigFileLocation, FileSystem.OS.Windows)
        ' Failure here returns RET_FAILURE without touching the stored product info. The file is
        ' opened even in the filtered path, and closed at the CloseFile call below.
        If oProductCodes.OpenFile(strFuelConfigFile, TPrFuelCfgReader.PRFUEL_CONFIGFILES.PRFUEL_CF_PRODUCTCODE) <> RET_SUCCESS Then
            m_strErrorMessage = oProductCodes.strErrorMessage
            m_lErrorCode = oProductCodes.lErrorCode
            Exit Function
        End If

        lProductCount = 0

        'get product descriptions for all allowed products
        If products = "" Then
            ' Stops at the first non-success return, whether that is the end of the file or a read
            ' error; neither case is reported.
            Do While oProductCodes.GetNextRecord() = RET_SUCCESS
                ReDim Preserve tFuelProducts(0 To lProductCount)
                tFuelProducts(lProductCount).lCode = TextUtils.ConvertToInt(oProductCodes.GetProductCodeField(TPrFuelCfgReader.PRFUEL_PRODUCTCODE.PRFUEL_PC_FLD_PRODUCTCODE))
                tFuelProducts(lProductCount).strDescription = oProductCodes.GetProductCodeField(TPrFuelCfgReader.PRFUEL_PRODUCTCODE.PRFUEL_PC_FLD_PRODUCTDESC)
                lProductCount += 1
            Loop

        Else

            oFields.BreakOutFields(arrFields, lNumFields, products)
            For i = 0 To lNumFields - 1
                'check product index number is valid
                If FindProductCodeRecord(oProductCode, arrFields(i)) = RET_SUCCESS Then
                    ReDim Preserve tFuelProducts(0 To lProductCount)
                    tFuelProducts(lProductCount).lCode = TextUtils.ConvertToInt(oProductCode.GetProductCodeField(TPrFuelCfgReader.PRFUEL_PRODUCTCODE.PRFUEL_PC_FLD_PRODUCTCODE))
                    tFuelProducts(lProductCount).strDescription = oProductCode.GetProductCodeField(TPrFuelCfgReader.PRFUEL_PRODUCTCODE.PRFUEL_PC_FLD_PRODUCTDESC)
                    lProductCount += 1
                End If
            Next

        End If

        oProductCodes.CloseFile()

        For i = 0 To lProductCount - 1
            ' Codes below 1000 are zero-padded to three digits (5 becomes "005", 42 becomes
            ' "042"); larger codes such as 1234 are written as they are.
            If tFuelProducts(i).lCode < 1000 Then
                ProductInfo.Append(ipad.PadString(CStr(tFuelProducts(i).lCode), PadExtract.PaddingType.LeadingZeros, 3))
            Else
                ProductInfo.Append(CStr(tFuelProducts(i).lCode))
            End If

            ' Each entry is code, separator 28, description, three more separator 28s, then
            ' terminator 30. This yields empty price-lookup, data-field and tolerance fields, the
            ' layout PRClientPetrolProductInfo.BreakOutProducts parses when bSoldProducts is
            ' False.
            ProductInfo.Append(Convert.ToChar(CShort(28)))
            ProductInfo.Append(tFuelProducts(i).strDescription)
            ProductInfo.Append(Convert.ToChar(CShort(28)))
            ProductInfo.Append(Convert.ToChar(CShort(28)))
            ProductInfo.Append(Convert.ToChar(CShort(28)))
            ProductInfo.Append(Convert.ToChar(CShort(30)))

        Next

        ' The count is the number of matched records, set after the string is mapped.
        m_strProductInfo = ConvertToThirdPartyCodes(ProductInfo.ToString())
        m_lProductCount = lProductCount

        Return RET_SUCCESS

    End Function
    ''' <summary>
    ''' Scans the product-code records in order until a code field equals strProductCode exactly, as
    ''' a string with no numeric conversion. Returns success only if a match is found before the end
    ''' of the file or a read error. On a read error the reader's error details are copied into this
    ''' object.
    ''' </summary>
    Private Function FindProductCodeRecord(ByRef oProductCode As TPrFuelCfgReader, ByVal strProductCode As String) As Integer
        Dim bFound As Boolean
        Dim bEof As Boolean
        Dim lResult As Integer
        Dim strFuelConfigFile As String


        Try

            FindProductCodeRecord = RET_FAILURE

            strFuelConfigFile = FileSystem.ParsePath(_session.Parameters.strFuelConfigFileLocation, FileSystem.OS.Windows)
            If oProductCode.OpenFile(strFuelConfigFile, TPrFuelCfgReader.PRFUEL_CONFIGFILES.PRFUEL_CF_PRODUCTCODE) <> RET_SUCCESS Then
                m_strErrorMessage = oProductCode.strErrorMessage
                m_lErrorCode = oProductCode.lErrorCode
                Exit Function
            End If

            bFound = False
            bEof = False

            Do While ((Not bFound) And (Not bEof))

                lResult = oProductCode.GetNextRecord()
                Select Case lResult
                    ' A result of -1 marks the end of the file; RET_FAILURE is a read error. Any
                    ' other result is treated as a record to compare.
                    Case -1
                        bEof = True
                    Case RET_FAILURE
                        m_strErrorMessage = oProductCode.strErrorMessage
                        m_lErrorCode = oProductCode.lErrorCode
                        bEof = True
                    Case Else
                        If (oProductCode.GetProductCodeField(TPrFuelCfgReader.PRFUEL_PRODUCTCODE.PRFUEL_PC_FLD_PRODUCTCODE) = strProductCode) Then
                            bFound = True
                        End If
                End Select

            Loop
            ' The file is closed on every path except an exception, so the caller can pass the
            ' same reader again for the next field.
            oProductCode.CloseFile()
            FindProductCodeRecord = CInt(VB6Wrapper.Iif(bEof, RET_FAILURE, RET_SUCCESS))

        Catch TheException As Exception

            m_strErrorMessage = "PRClientPetrolProductEnquiry.FindProductCodeRecord() Failed - " & TheException.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Return RET_FAILURE

        End Try

    End Function

#End Region

#Region " PUBLIC OBJECT PROPERTIES "

    ReadOnly Property strErrorMessage() As String
        Get
            strErrorMessage = m_strErrorMessage
        End Get
    End Property

    ReadOnly Property lErrorCode() As Integer
        Get
            lErrorCode = m_lErrorCode
        End Get
    End Property

    ''' <summary>
    ''' Valid only after ProductEnquiry returns RET_SUCCESS.
    ''' </summary>
    ReadOnly Property strProductInfo() As String
        Get
            strProductInfo = m_strProductInfo
        End Get
    End Property

    ReadOnly Property lProductCount() As Integer
        Get
            lProductCount = m_lProductCount
        End Get
    End Property

    ''' <summary>
    ''' Used for keyed and dipped requests, and masked in the log for keyed entries.
    ''' </summary>
    Public Property strCardNumber() As String
        Get
            strCardNumber = m_strCardNumber
        End Get
        Set(ByVal Value As String)
            m_strCardNumber = Value
        End Set
    End Property

    Public Property lDataEntry() As PRPETROLPRODUCT_DATAENTRY
        Get
            lDataEntry = m_lDataEntry
        End Get
        Set(ByVal Value As PRPETROLPRODUCT_DATAENTRY)
            m_lDataEntry = Value
        End Set
    End Property

    Public Property strProductRestriction() As String
        Get
            strProductRestriction = m_strProductRestriction
        End Get
        Set(ByVal Value As String)
            m_strProductRestriction = Value
        End Set
    End Property

    ''' <summary>
    ''' Used for swiped and dipped requests, and masked in the log for every entry type except
    ''' keyed.
    ''' </summary>
    Public Property strTrackData() As String
        Get
            strTrackData = m_strTrackData
        End Get
        Set(ByVal Value As String)
            m_strTrackData = Value
        End Set
    End Property

    ''' <summary>
    ''' Only consulted for dipped entries, to choose between the server and local paths.
    ''' </summary>
    Public Property CardScheme() As String
        Get
            CardScheme = _cardScheme
        End Get
        Set(ByVal value As String)
            _cardScheme = value
        End Set
    End Property

    Public Property Session() As PRClientSession ' stores session object on online petrol product enquiry 
        Get
            Return _session
        End Get
        Set(ByVal Value As PRClientSession)
            _session = Value
        End Set
    End Property


#End Region

End Class
