' Validates fuel cards for a payment client at two transaction stages and lists the products a
' card may buy, using delimited config files read through TPrFuelCfgReader. Each public entry
' point runs the same chain. BreakOutTrackData splits swiped track 2 data, RangeCard maps the PAN
' to a card type id kept in m_lCardTypeId, and GetCardTypeAndSchemeRecords looks up the card type,
' fuel card type, swipe check and scheme records by that id. DoStandardCardChecks then applies
' scheme, Luhn and expiry rules. Dipped (chip) cards take an Allstar path that stores an
' AllstarValidation object in the session at enquiry and reads it back at authorisation and
' product listing. Every routine returns 0 for success and 1 for failure, leaves the reason in
' m_strErrorMessage and m_lErrorCode, and exposes other outcomes through read-only properties.
Option Strict Off

Imports Zenvito.Library.Common
Imports Zenvito.Library.Localisation
Imports Zenvito.Library.TransactionData
Imports System.Windows.Forms
Imports VB = Microsoft.VisualBasic
Imports Zenvito.Library.Common.VB6Wrapper
Imports System.Linq

''' <summary>
''' Instances keep state between calls, and each public call resets only some members. Properties
''' such as bPinRequired, strAllowedProductInfo or lDataFieldRequirements therefore describe the
''' most recent call that wrote them, and one instance serves one card at a time.
''' </summary>
Friend Class TPrFuelcardChecks

#Region "Constant Bitmaps"
    'Software checks carried out on Fuel Cards
    Private Const SC_LUHNDIGIT As Short = 1
    ''' <summary>
    ''' SC_ values are bits tested with And against the card type record's checks field in
    ''' DoStandardCardChecks. A field value of 3 asks for both the Luhn digit test and the expiry
    ''' date test, while 0 asks for neither.
    ''' </summary>
    Private Const SC_EXPIRYDATE As Short = 2

    'Fuel Card Checks (Petrol)
    Private Const PC_SWIPEDMILEAGE As Short = 1
    ''' <summary>
    ''' Each PC_ check value is a single bit of the fuel card type checks bitmap, which
    ''' AppendSwipeChecksToFuelChecks may widen for swiped cards. Every test uses And, so any
    ''' combination can be configured; for example 1 Or 512 = 513 asks for mileage on both swiped
    ''' and keyed entry.
    ''' </summary>
    Private Const PC_SWIPEDREG As Short = 2
    Private Const PC_SWIPEDADDCARD As Short = 4
    Private Const PC_CHANGECARDTYPE As Short = 8
    Private Const PC_COUNTRYCHECK As Short = 32
    Private Const PC_RELEASECODE As Short = 64
    Private Const PC_LOCALACCOUNT As Short = 128
    Private Const PC_REGNUMBER As Short = 256
    Private Const PC_KEYEDMILEAGE As Short = 512
    Private Const PC_KEYEDREGNUMBER As Short = 1024
    Private Const PC_GETCODING As Short = 2048
    Private Const PC_BPLOCALCARD As Short = 16384
    ''' <summary>
    ''' Values from 32768 upward exceed the Short range, whose maximum is 32767, so these constants
    ''' are declared Integer. The bitmap variables they are tested against are Integer as well.
    ''' </summary>
    Private Const PC_INTERCHANGEDESIGNATOR As Integer = 32768
    Private Const PC_ISBUNKERCARD As Integer = 131072
    Private Const PC_MAXOLPINCARD As Integer = 524288
    Private Const PC_SWAPEXPIRYDATE As Integer = 1048576
    Private Const PC_PETROLPINCARD As Integer = 2097152
    Private Const PC_PETROLPINBYPASS As Integer = 4194304
    Private Const PC_NOSIGNATURE As Integer = 8388608
    Private Const PC_PRINTBUNKERTOTAL As Integer = 16777216
    Private Const PC_KEYENTRYALLOWPINBYPASS As Integer = 33554432

    'Fuel Card product types and checks
    Private Const PC_FUEL As Short = 1
    ''' <summary>
    ''' The product type values 1 to 32 occupy the same six low bits that the &amp;H3F masks in
    ''' GetAllowedProductsForFuelCard keep before those masks are ANDed with each product code
    ''' record's type field.
    ''' </summary>
    Private Const PC_OIL As Short = 2
    Private Const PC_SHOP As Short = 4
    Private Const PC_WASH As Short = 8
    Private Const PC_MAINTENANCE As Short = 16
    Private Const PC_DIESEL As Short = 32

    Private Const PC_CHECKFUEL As Short = 1
    Private Const PC_CHECKOIL As Short = 2
    Private Const PC_CHECKSHOP As Short = 4
    Private Const PC_CHECKWASH As Short = 8

    ''' <summary>
    ''' ProcessFuelCardEnquiryStage upper-cases the scheme name before comparing it with this value,
    ''' so any letter case of the name selects the chip validation branch.
    ''' </summary>
    Private Const ALLSTAR_CARDSCHEME As String = "ALLSTAR"
#End Region

#Region "Local Structures"
    ''' <summary>
    ''' Holds one record of the product code file: numeric code, description, type bits, value,
    ''' request info, percent check and scheme product code. Every shown place that fills one sets
    ''' bAllowed to True. BuildProductInfoString turns one entry into one delimited segment of the
    ''' string returned to the client.
    ''' </summary>
    Private Structure FUEL_PRODUCTCODES
        Dim lCode As Integer
        Dim strDescription As String
        ''' <summary>
        ''' Type bits compared with And against a product type mask: a record is selected when its
        ''' type shares any bit with the mask.
        ''' </summary>
        Dim lType As Integer
        Dim strValue As String
        ''' <summary>
        ''' Read by BuildProductInfoString: '3' adds 2 to the emitted length field, '4' adds 1, and
        ''' any other value leaves it at 4.
        ''' </summary>
        Dim strRequestInfo As String
        Dim strPercentCheck As String
        Dim bAllowed As Boolean
        ''' <summary>
        ''' Filled only in ProcessAllstarAuthorisationStage, where an empty value marks a purchased
        ''' product as invalid for the chip path and fails that authorisation.
        ''' </summary>
        Dim strAllstarProductCode As String
    End Structure
#End Region

    '----------------------------------------------------------------------------------------------------
    ' Private member variables
    '----------------------------------------------------------------------------------------------------
    Private m_strErrorMessage As String = ""
    ''' <summary>
    ''' Paired with m_strErrorMessage. Both are overwritten by the last failing step and are not
    ''' cleared at the start of a call, so they describe the current call only when its result is 1.
    ''' </summary>
    Private m_lErrorCode As Integer
    ''' <summary>
    ''' Set by the public entry points from the caller's path and read by every private helper that
    ''' opens a config file. Those helpers must therefore run only after an entry point has set it.
    ''' </summary>
    Private m_strConfigFilePath As String = ""
    ''' <summary>
    ''' Written by RangeCard from the matched card range record and used as the lookup key
    ''' throughout GetCardTypeAndSchemeRecords. CardCheckAuthorisationStage may replace it with an
    ''' alternative id when the release code selects one.
    ''' </summary>
    Private m_lCardTypeId As Integer
    ''' <summary>
    ''' Scheme name of the last card processed. ProcessFuelCardEnquiryStage reads it as it stands
    ''' when told to ignore the scheme record, so the strCardSchemeName setter or an earlier call
    ''' has to supply it first.
    ''' </summary>
    Private m_strCardSchemeName As String = ""
    ''' <summary>
    ''' Declared Long because the enquiry paths set bits above 32 bits, such as &amp;H100000000 and
    ''' &amp;H4000000000, which an Integer cannot hold.
    ''' </summary>
    Private m_lDataFieldRequirements As Long
    ''' <summary>
    ''' The count and the string are filled together by the product listing functions: the number of
    ''' products and the concatenation of their BuildProductInfoString segments.
    ''' </summary>
    Private m_lAllowedProductCount As Integer
    Private m_strAllowedProductInfo As String = ""
    ''' <summary>
    ''' Cleared at the start of CardCheckAuthorisationStage and set only by GetPin after a
    ''' successful PIN request, together with m_bPinBypassAllowed.
    ''' </summary>
    Private m_bPinRequired As Boolean
    Private m_bPinBypassAllowed As Boolean
    ''' <summary>
    ''' This flag and m_bAllowPinBypassKeyedTxn are copied from PC_NOSIGNATURE and
    ''' PC_KEYENTRYALLOWPINBYPASS of the fuel checks bitmap near the end of
    ''' CardCheckAuthorisationStage.
    ''' </summary>
    Private m_bNoSigIfPinverified As Boolean
    Private m_bAllowPinBypassKeyedTxn As Boolean
    ''' <summary>
    ''' Set at several points: from PC_PRINTBUNKERTOTAL on the card-record paths of both stages, and
    ''' on the chip enquiry path to the inverse of the commercial fuel flag.
    ''' </summary>
    Private m_bPrintBunkerTotal As Boolean
    ''' <summary>
    ''' Shared session that carries the AllstarValidation object from the enquiry stage to
    ''' authorisation and product listing. The constructor leaves it Nothing when none is passed.
    ''' </summary>
    Private _session As PRClientSession

    ''' <summary>
    ''' Registration captured from the chip requirement during enquiry. On the Allstar branch it is
    ''' kept only when it can be validated immediately; otherwise it is left empty so the prompt
    ''' collects it.
    ''' </summary>
    Private m_strRegistration As String
    Private m_strSupplementaryId As String


    '----------------------------------------------------------------------------------------------------
    ' Constructor - base the public var
    '----------------------------------------------------------------------------------------------------
    Public Sub New(ByRef session As PRClientSession)
        ' A Nothing session is logged as critical and the instance is left without one. The
        ' constructor raises no exception of its own, so the caller gets an object either way.
        If session Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Critical, "Null value(s) passed", 0, New ErrorInfo, -1)
            Exit Sub
        End If
        _session = session

    End Sub

#Region "CardEnquiryState public functions"

    '----------------------------------------------------------------------------------------------------
    ' public function to for fuel specific processing of the Enquiry stage
    '
    ' In:   oSchemeRec - a reader object pointed to card scheme record
    '
    ' Out:  lDataFieldRequirements - bitmap of data field that must be entered
    '       bBunkerCard - flag indicating that the card is a bunker card
    '       bInternationalCard - flag indcating that the card is internation
    '
    ' Returns  0 if Sucessful
    '          1 if not
    '----------------------------------------------------------------------------------------------------
    Public Function ProcessFuelCardEnquiryStage(ByRef oSchemeRec As TPrFuelCfgReader,
                                               ByRef lDataFieldRequirements As Long, ByRef bBunkerCard As Boolean, ByRef bInternationalCard As Boolean,
                                               ByVal bIgnoreCardSchemeName As Boolean) As Integer


        Dim validate As AllstarValidation = New AllstarValidation
        ' Reads the chip card's fuel data through the session. Its properties supply registration,
        ' supplementary id, commercial fuel, date-time rules, allowed products, fill volume and
        ' countries to both branches below.
        Dim cardRequirement As TPRClientChipFuelRequirement = New TPRClientChipFuelRequirement(_session)

        ' With bIgnoreCardSchemeName True, the name already in m_strCardSchemeName decides the
        ' branch. This lets a caller pick the path without a scheme record, for example after
        ' setting strCardSchemeName.
        If Not bIgnoreCardSchemeName Then
            m_strCardSchemeName = oSchemeRec.GetCardSchemeField(TPrFuelCfgReader.PRFUEL_CARDSCHEME.
                                                                    PRFUEL_CS_FLD_SCHEMENAME)
        End If

        ' FuelRequirement returning True means failure. Its error number and message are copied so
        ' the caller can read them through lErrorCode and strErrorMessage.
        If cardRequirement.FuelRequirement(m_strCardSchemeName) Then
            m_strErrorMessage = cardRequirement.ErrorInformation.ErrorMessage
            m_lErrorCode = cardRequirement.ErrorInformation.ErrorNumber
            Return 1
        End If


        ' The output bitmap and registration are cleared before either branch adds to them, so
        ' bits from an earlier call never leak into this one.
        lDataFieldRequirements = 0
        m_strRegistration = ""

        If m_strCardSchemeName.ToUpper = ALLSTAR_CARDSCHEME Then

            validate = New AllstarValidation
            m_strSupplementaryId = ""

            ' InitialiseRequirements returns True on failure. On success the validation object
            ' holds the card's rules, which PromptForField and ValidateField query here and the
            ' authorisation stage later checks against.
            If validate.InitialiseRequirements(cardRequirement.ValidationData, cardRequirement.CommercialFuel,
                                               cardRequirement.Registration, cardRequirement.SupplementaryId,
                                               cardRequirement.DateTimeRestriction, cardRequirement.AllowedProducts,
                                               cardRequirement.MaxFillVolume, cardRequirement.Countries) Then

                m_strErrorMessage = validate.ErrorInformation.ErrorMessage
                m_lErrorCode = validate.ErrorInformation.ErrorNumber
                Return 1

            Else
                ' A commercial fuel card is reported as a bunker card with bunker totals not
                ' printed. Any other card is not a bunker card and does print them.
                If cardRequirement.CommercialFuel Then
                    bBunkerCard = True
                    m_bPrintBunkerTotal = False
                Else
                    bBunkerCard = False
                    m_bPrintBunkerTotal = True
                End If
                'Set the mileage type flag if validation required.
                If validate.PromptForField(AllstarValidation.ValidationFields.Mileage) Then
                    ' A mileage prompt sets two bits: &H40, the same bit the card-record path uses
                    ' when mileage is needed, and &H200.
                    lDataFieldRequirements = lDataFieldRequirements Or &H40&
                    lDataFieldRequirements = lDataFieldRequirements Or &H200 ' Keyed mielage flag set
                End If

                'if prompting required and prevalidation succeeded
                'set flags to prompt for the registration.
                If validate.PromptForField(AllstarValidation.ValidationFields.Registraion) Then


                    'validate at end if prevalidation succeeds. Otherwise hopefull it can be validated later,
                    'once the Driver and Vehicle codes have been entered
                    If validate.ValidateField(AllstarValidation.ValidationFields.Registraion) Then
                        ' When a registration prompt is needed, exactly one of &H20 and &H10 is
                        ' set, chosen by whether the field can be validated now.
                        lDataFieldRequirements = lDataFieldRequirements Or &H20&
                    Else
                        lDataFieldRequirements = lDataFieldRequirements Or &H10&
                    End If

                    ' The registration is exposed through strRegistration only when it can be
                    ' validated now. Otherwise it stays empty so the later prompt supplies it.
                    If validate.ValidateField(AllstarValidation.ValidationFields.Registraion) Then
                        m_strRegistration = cardRequirement.Registration
                    Else
                        m_strRegistration = ""
                    End If

                End If
                If validate.PromptForField(AllstarValidation.ValidationFields.SupplementaryId) Then

                    ' This bit lies above 32 bits, which is why lDataFieldRequirements is Long.
                    ' The supplementary id is kept for strSupplementaryId only when it can be
                    ' validated at this stage.
                    lDataFieldRequirements = lDataFieldRequirements Or &H100000000L
                    If validate.ValidateField(AllstarValidation.ValidationFields.SupplementaryId) Then
                        m_strSupplementaryId = cardRequirement.SupplementaryId
                    Else
                        m_strSupplementaryId = ""
                    End If
                End If

                ' ProcessAllstarAuthorisationStage and GetAllstarAllowedProductsForFuelCard read
                ' back the object stored here. This enquiry must therefore run on the same session
                ' before either of them, or they fail with error code 30000.
                Call _session.StoreAllstarValidationObject(validate)
                Return 0
            End If

        Else


            '----------------------------------------------------------------------------------------------------
            'If following the old path
            '----------------------------------------------------------------------------------------------------

            m_strRegistration = cardRequirement.Registration
            ' A registration already read from the chip suppresses the prompt bit, even when entry
            ' of that data type is marked as required.
            If String.IsNullOrEmpty(m_strRegistration) AndAlso cardRequirement.IsDataEntryRequired(TPRClientGetDataFromPed.DataType.Registration) Then
                lDataFieldRequirements = lDataFieldRequirements Or &H20&
            End If

            'Keyed milage required. AFter the swipe.
            If cardRequirement.IsDataEntryRequired(TPRClientGetDataFromPed.DataType.Mileage) Then
                lDataFieldRequirements = lDataFieldRequirements Or &H80L
            End If

            If cardRequirement.IsDataEntryRequired(TPRClientGetDataFromPed.DataType.Mileage) Then
                lDataFieldRequirements = lDataFieldRequirements Or &H80L
            End If

            If cardRequirement.IsDataEntryRequired(TPRClientGetDataFromPed.DataType.VehicleCode) Then
                lDataFieldRequirements = lDataFieldRequirements Or &H4000000000L
            End If

            If cardRequirement.IsDataEntryRequired(TPRClientGetDataFromPed.DataType.DriverCode) Then
                lDataFieldRequirements = lDataFieldRequirements Or &H2000000000L
            End If

            If cardRequirement.IsDataEntryRequired(TPRClientGetDataFromPed.DataType.UnEncryptedID) Then
                lDataFieldRequirements = lDataFieldRequirements Or &H2000000
            End If

            If cardRequirement.IsDataEntryRequired(TPRClientGetDataFromPed.DataType.WorkOrder) Then
                lDataFieldRequirements = lDataFieldRequirements Or &H1000000000L
            End If

            ' This branch returns 0 whenever FuelRequirement has passed, even if no bits were set.
            Return 0
        End If

    End Function

    '----------------------------------------------------------------------------------------------------
    ' public function to carry out card checks when reading a fuel card
    '
    ' In: strConfigFilePath - path to config files
    '
    ' InOut:  oTxInfo - reference to client transaction information object
    '
    '
    ' Out:  lDataFieldRequirements - bitmap of data fields usually for keyed entry
    '       bBunkerCard - flag indicating bunker card
    '       bInternationalCard - flag indicating international card
    '
    '
    ' Returns: 0 if successful
    '          1 if not
    '----------------------------------------------------------------------------------------------------
    Public Function CardCheckCardEnquiryStage(ByVal strConfigFilePath As String, ByRef oTxInfo As PRClientTransInfo,
                                              ByRef lDataFieldRequirements As Long, ByRef bBunkerCard As Boolean, ByRef bInternationalCard As Boolean) As Integer


        ' Every failure path leaves the result at the 1 set below. The only routes to 0 are the
        ' chip branch's own result or passing all nested checks, and an exception is reported as
        ' ERRNO_GENERAL_TRAPPEDERROR.
        Try

            Dim bNoCardType As Boolean
            Dim oCardTypeRec As TPrFuelCfgReader
            Dim oSchemeRec As TPrFuelCfgReader
            Dim oFuelCardTypeRec As TPrFuelCfgReader
            Dim oSwipeCheckRec As TPrFuelCfgReader
            Dim lFuelChecksBitmap As Integer
            Dim nSwiped As Integer
            Dim bSwipeChecksRequired As Boolean

            CardCheckCardEnquiryStage = 1

            ' Stored in the member because RangeCard and the record lookup helpers open their
            ' files from m_strConfigFilePath, not from this parameter.
            m_strConfigFilePath = FileSystem.ParsePath(strConfigFilePath)

            ' Outputs and the scheme name are reset first, so a failing card returns an empty
            ' bitmap and no bunker flag.
            lDataFieldRequirements = 0
            bInternationalCard = False
            bNoCardType = False
            m_strCardSchemeName = ""
            bBunkerCard = False

            'Break out the track data of the card IF CARD IS SWIPED
            If oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED Then
                ' Keyed and dipped entries skip this step and go straight to ranging with whatever
                ' strPan already holds.
                If BreakOutTrackData(oTxInfo) Then
                    bNoCardType = True
                End If
            End If

            'Range the card if no previous errors
            If (Not bNoCardType) Then
                ' RangeCard sets m_lCardTypeId, which GetCardTypeAndSchemeRecords needs, so the
                ' order of these two calls cannot be swapped.
                If (RangeCard(oTxInfo)) = 0 Then
                    ' The parameters are ByRef, so GetCardTypeAndSchemeRecords replaces these
                    ' instances with its own readers; the swipe check reader is replaced only for
                    ' swiped cards.
                    oCardTypeRec = New TPrFuelCfgReader
                    oFuelCardTypeRec = New TPrFuelCfgReader
                    oSwipeCheckRec = New TPrFuelCfgReader
                    oSchemeRec = New TPrFuelCfgReader

                    ' bSwipeChecksRequired comes back False when a swiped card's type has no
                    ' record in the swipe check file.
                    If GetCardTypeAndSchemeRecords(oCardTypeRec, oFuelCardTypeRec, oSwipeCheckRec, oSchemeRec, oTxInfo, bSwipeChecksRequired) = 0 Then

                        'set the manual entry flag if necessary
                        If (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED) And
                            (ConvertToInt(oCardTypeRec.GetCardTypeField(TPrFuelCfgReader.PRFUEL_CARDTYPEFIELDS.
                            PRFULE_CT_FLD_CHECKS)) And
                        PC_SWIPEDREG) Then
                            lDataFieldRequirements = lDataFieldRequirements Or 2
                        End If
                        'Do general checks on the card
                        If DoStandardCardChecks(oCardTypeRec, oFuelCardTypeRec, oSchemeRec, oTxInfo, True) = 0 Then
                            'If chip card do special processing of enquiry
                            If oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED Then
                                ' Chip cards take ProcessFuelCardEnquiryStage's result directly
                                ' and skip every bit set below, including the value stored in
                                ' m_lDataFieldRequirements.
                                CardCheckCardEnquiryStage = ProcessFuelCardEnquiryStage(oSchemeRec, lDataFieldRequirements, bBunkerCard, bInternationalCard, False)
                            Else

                                'Append swipechecks to standard fuel card checks
                                If oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED Then
                                    If bSwipeChecksRequired Then
                                        ' For swiped cards with a swipe check record, a digit on
                                        ' the card selects extra check bits that are ORed onto the
                                        ' configured checks; without a record, the configured
                                        ' checks are used as they are.
                                        nSwiped = AppendSwipeChecksToFuelChecks(oFuelCardTypeRec, oSwipeCheckRec, oTxInfo, lFuelChecksBitmap)
                                        If nSwiped = 1 Then
                                            bNoCardType = True
                                        End If
                                    Else
                                        lFuelChecksBitmap = ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField(TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_CHECKS))
                                    End If
                                Else
                                    lFuelChecksBitmap = ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField(TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_CHECKS))
                                End If

                                'Do general fuel card checks
                                If Not bNoCardType Then

                                    'Check of registration required
                                    'Encrypted cards will have contactless equivalents which need keyed registrations.
                                    If (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED And
                                        (lFuelChecksBitmap And PC_KEYEDREGNUMBER) <> 0) Or
                                    (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED And
                                        (lFuelChecksBitmap And PC_SWIPEDREG) <> 0) Then
                                        lDataFieldRequirements = lDataFieldRequirements Or 16
                                    End If

                                    'Check if km requirement at enquiry stage
                                    If (lFuelChecksBitmap And PC_KEYEDMILEAGE) And oTxInfo.lDataEntry =
                                           PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED Then
                                        lDataFieldRequirements = lDataFieldRequirements Or 64
                                    End If

                                    If (lFuelChecksBitmap And PC_SWIPEDMILEAGE) And oTxInfo.lDataEntry =
                                        PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED Then
                                        lDataFieldRequirements = lDataFieldRequirements Or 64
                                    End If

                                    'Should bunker totals be printed on a bunker card at enquiry stage.
                                    lDataFieldRequirements = lDataFieldRequirements Or 512

                                    'Check header code if required (manual entries)
                                    If (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.
                                         PRTRANSINFO_DE_KEYED) And
                                        ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField(TPrFuelCfgReader.
                                        PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_MANUALCHECKBITMAP)) > 0 Then
                                        ' Bit 4096 is set for keyed entry when either the manual
                                        ' check bitmap is above 0 or PC_GETCODING is configured.
                                        ' Both tests can set it, and setting it twice has no
                                        ' further effect.
                                        lDataFieldRequirements = lDataFieldRequirements Or 4096
                                    End If

                                    'Check if release code needs to be validated
                                    If (lFuelChecksBitmap And PC_SWIPEDADDCARD) Then
                                        ' PC_SWIPEDADDCARD sets bit 262144 whatever the entry
                                        ' method.
                                        lDataFieldRequirements = lDataFieldRequirements Or 262144
                                    End If

                                    'Check if coding required for card entered manually
                                    If (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.
                                         PRTRANSINFO_DE_KEYED) And
                                        (lFuelChecksBitmap And PC_GETCODING) Then
                                        lDataFieldRequirements = lDataFieldRequirements Or 4096
                                    End If


                                    ' Bits 512 (set a few lines above) and 536870912 are set for
                                    ' every card that reaches this point, whatever the checks
                                    ' bitmap holds.
                                    lDataFieldRequirements = lDataFieldRequirements Or 536870912

                                    'Check if a pin required on the card
                                    If oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED Then
                                        ' nSwiped is reused here as the zero-based position of a
                                        ' PIN flag digit in track 2, and Mid takes position + 1
                                        ' because Mid counts from 1. With position 14, the 15th
                                        ' track 2 character is read, and any value above 0 there
                                        ' requests a PIN.
                                        nSwiped = _
                                        ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField(TPrFuelCfgReader.
                                        PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_PINCHECKPOS))

                                        If (nSwiped) > 0 Then
                                            If (ConvertToInt(Mid(oTxInfo.strTrack2Data, nSwiped + 1, 1)) > 0) Then
                                                'Ensure a KSN will be available before any PIN requests are made.
                                                If (lFuelChecksBitmap And PC_PETROLPINBYPASS) Then
                                                    lDataFieldRequirements = lDataFieldRequirements Or 1024
                                                Else
                                                    lDataFieldRequirements = lDataFieldRequirements Or 2048
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' Keyed cards carry no PIN flag digit, so PC_MAXOLPINCARD
                                        ' or PC_PETROLPINCARD in the bitmap decides instead, with
                                        ' the same choice between 1024 and 2048 by
                                        ' PC_PETROLPINBYPASS.
                                        If (lFuelChecksBitmap And PC_MAXOLPINCARD) Or (lFuelChecksBitmap And PC_PETROLPINCARD) Then
                                            If (lFuelChecksBitmap And PC_PETROLPINBYPASS) Then
                                                lDataFieldRequirements = lDataFieldRequirements Or 1024
                                            Else
                                                lDataFieldRequirements = lDataFieldRequirements Or 2048
                                            End If
                                        End If
                                    End If

                                    'set flags if necessary
                                    bBunkerCard = VB.IIf((lFuelChecksBitmap And PC_ISBUNKERCARD), True, False)

                                    'Identify card type and get the card scheme name - appended to all requests
                                    'problems if processing multiple cards
                                    m_lDataFieldRequirements = lDataFieldRequirements Or 3
                                    ' The value kept for the lDataFieldRequirements property, set
                                    ' just above, also has bits 1 and 2 forced on, unlike the
                                    ' ByRef output. The scheme name is recorded only for cards
                                    ' that reach this point.
                                    m_strCardSchemeName = oSchemeRec.GetCardSchemeField(TPrFuelCfgReader.PRFUEL_CARDSCHEME.
                                                                                            PRFUEL_CS_FLD_SCHEMENAME)
                                    ' Enquiry also records from PC_PRINTBUNKERTOTAL whether bunker
                                    ' totals should print, overriding any value left by a previous
                                    ' card.
                                    m_bPrintBunkerTotal = VB.IIf((lFuelChecksBitmap And PC_PRINTBUNKERTOTAL), True, False) 'Set the flag back

                                    CardCheckCardEnquiryStage = 0
                                End If
                            End If
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' The message names the routine and adds the exception text, and the result is forced
            ' to 1 whatever was assigned before the exception.
            m_strErrorMessage = "TPrFuelcardChecks.CardCheckCardEnquiryState() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            CardCheckCardEnquiryStage = 1 'False
        End Try
    End Function

#End Region

#Region "CardCheckAuthorisationStage public functions"

    '----------------------------------------------------------------------------------------------------
    ' public function to validate a chip fuel card at the authorise stage
    '
    ' In:  strConfigFilePath - path to config files
    '
    ' InOut:   oTxInfo - reference to client transaction information object
    '
    ' Returns 0 if successful
    '         1 if not
    '----------------------------------------------------------------------------------------------------

    Public Function ProcessAllstarAuthorisationStage(ByVal strConfigFilePath As String, ByRef oTxInfo As PRClientTransInfo) As Integer

        ' The object is the one ProcessFuelCardEnquiryStage stored in the session. Without it the
        ' card's rules cannot be checked, so the function logs the problem and returns 1 with code
        ' 30000.
        Dim validate As AllstarValidation = _session.GetAllstarValidationObject
        If validate Is Nothing Then
            Call TPRClientLog.Logit("Allstar validation object stored in session object is nothing", True)
            m_strErrorMessage = "Processing Failed"
            m_lErrorCode = 30000
            Return 1 'False
        End If

        Dim oPetrolProductInfo As PRClientPetrolProductInfo
        ' Starts as a zero-length array, so ValidateProductCodes receives no entries when none of
        ' the purchased products match a record with a scheme product code.
        Dim strAllstarProductCodes(-1) As String
        Dim oProductCode As TPrFuelCfgReader
        Dim lProductCodes As Integer
        Dim lLoop1 As Integer
        ' Collects every record of the product code file. liAllowedProducts is the real count,
        ' because ReDim Preserve resizes the array from its single initial slot as records arrive.
        Dim liProductCodes(0) As FUEL_PRODUCTCODES
        Dim liAllowedProducts As Integer
        Dim bInvalidProduct As Boolean
        Dim liLoop2 As Integer
        Dim bFoundCode As Boolean
        Dim lTotalVolume As Integer


        oProductCode = New TPrFuelCfgReader

        'Open the product code config file
        strConfigFilePath = FileSystem.ParsePath(strConfigFilePath)
        ' OpenFile returns non-zero on failure, and the reader's own error number and message are
        ' copied to this object's properties before returning 1.
        If (oProductCode.OpenFile(strConfigFilePath, TPrFuelCfgReader.PRFUEL_CONFIGFILES.
                                      PRFUEL_CF_PRODUCTCODE)) Then


            m_strErrorMessage = oProductCode.strErrorMessage
            m_lErrorCode = oProductCode.lErrorCode
            Return 1
        End If

        'Read in the product code file
        While oProductCode.GetNextRecord() = 0
            ' The loop runs while GetNextRecord returns 0, so end of file and a read error both
            ' simply end the load, and whatever was read so far is used.
            ReDim Preserve liProductCodes(liAllowedProducts)
            liProductCodes(liAllowedProducts).lCode =
                ConvertToInt(oProductCode.GetProductCodeField(TPrFuelCfgReader.PRFUEL_PRODUCTCODE.
                                                                  PRFUEL_PC_FLD_PRODUCTCODE))
            liProductCodes(liAllowedProducts).strDescription =
                oProductCode.GetProductCodeField(TPrFuelCfgReader.PRFUEL_PRODUCTCODE.PRFUEL_PC_FLD_PRODUCTDESC)
            liProductCodes(liAllowedProducts).lType =
                ConvertToInt(oProductCode.GetProductCodeField(TPrFuelCfgReader.PRFUEL_PRODUCTCODE.PRFUEL_PC_FLD_TYPE))
            liProductCodes(liAllowedProducts).strValue =
                oProductCode.GetProductCodeField(TPrFuelCfgReader.PRFUEL_PRODUCTCODE.PRFUEL_PC_FLD_VALUE)
            liProductCodes(liAllowedProducts).strRequestInfo =
                oProductCode.GetProductCodeField(TPrFuelCfgReader.PRFUEL_PRODUCTCODE.PRFUEL_PC_FLD_REQUESTINFO)
            liProductCodes(liAllowedProducts).strPercentCheck =
                oProductCode.GetProductCodeField(TPrFuelCfgReader.PRFUEL_PRODUCTCODE.PRFUEL_PC_FLD_PRECENTCHECK)

            liProductCodes(liAllowedProducts).strAllstarProductCode =
                oProductCode.GetProductCodeField(TPrFuelCfgReader.PRFUEL_PRODUCTCODE.
                                                     PRFUEL_PC_FLD_ALLSTARPRODUCTCODE)
            liProductCodes(liAllowedProducts).bAllowed = True
            liAllowedProducts += 1
        End While
        oProductCode.CloseFile()

        'Fetch the product information passed in
        oPetrolProductInfo = New PRClientPetrolProductInfo

        ' Splits the transaction's product string. GetProductInfo then selects an entry by 1-based
        ' index, hence lLoop1 + 1, and exposes its code and litres.
        oPetrolProductInfo.BreakOutProducts(oTxInfo.strPetrolProductInfo, True)

        lLoop1 = 0
        ' The outer loop walks the purchased products and stops at the first invalid one. The
        ' inner loop looks for the first product code record whose numeric code equals the
        ' purchased code.
        While (lLoop1 < oPetrolProductInfo.lProductCount) And Not bInvalidProduct
            liLoop2 = 0
            bFoundCode = False
            oPetrolProductInfo.GetProductInfo(lLoop1 + 1)

            While (liLoop2 < liAllowedProducts) And Not bFoundCode And Not bInvalidProduct
                ' A purchased product with no matching code in the file is passed over without
                ' error. A match whose scheme product code is empty makes the whole function
                ' return 1.
                If (liProductCodes(liLoop2).lCode = ConvertToInt(oPetrolProductInfo.strProductCode)) Then
                    'Check product is allowed
                    If liProductCodes(liLoop2).strAllstarProductCode = "" Then
                        bInvalidProduct = True
                        m_strErrorMessage = "Product information string value is invalid"
                        m_lErrorCode = ERRNO_FUEL_PRODUCTINFO
                    Else
                        'Add product to list
                        ReDim Preserve strAllstarProductCodes(lProductCodes)
                        strAllstarProductCodes(lProductCodes) = liProductCodes(liLoop2).strAllstarProductCode

                        lProductCodes += 1
                        ' Litres count toward the fill volume only for products the validation
                        ' object treats as wet stock. For example, 30 litres of one such product
                        ' plus 20 of another give lTotalVolume 50, while other products add
                        ' nothing.
                        If validate.IsWetStockProduct(liProductCodes(liLoop2).strAllstarProductCode) Then
                            lTotalVolume += oPetrolProductInfo.lLitres
                        End If
                        bFoundCode = True
                    End If
                End If

                liLoop2 += 1
            End While
            lLoop1 += 1
        End While

        ' Once every product is accepted, each rule check runs and records its outcome in
        ' ValidationResults. The function still returns 0, leaving the outcome for the host to
        ' read from strFuelValidationResults and strExtraFuelInfo.
        If Not bInvalidProduct Then

            validate.ValidateProductCodes(strAllstarProductCodes)

            ' Registration and supplementary id are checked only when they were both prompted for
            ' and validatable, the same conditions that chose the prompt flags at enquiry.
            If validate.PromptForField(AllstarValidation.ValidationFields.Registraion) And
                validate.ValidateField(AllstarValidation.ValidationFields.Registraion) Then
                validate.ValidateRegistration(oTxInfo.strRegistrationNo)
            End If

            If validate.PromptForField(AllstarValidation.ValidationFields.SupplementaryId) And
                validate.ValidateField(AllstarValidation.ValidationFields.SupplementaryId) Then
                validate.ValidateSupplementaryId(oTxInfo.strSupplementaryId)
            End If

            ' The country check uses the transaction's ISO code, and the date-time check that
            ' follows uses the local clock at the moment of authorisation.
            validate.ValidateCountryCode(oTxInfo.strISOCode)

            validate.ValidateDateTime(Date.Now)

            ' The fill volume total built in the product loop is checked against the card's
            ' maximum only here, after the product list itself has been validated.
            validate.ValidateMaxFillVolume(lTotalVolume)


            oTxInfo.strFuelValidationResults = validate.ValidationResults


            ' Extra fuel info is built from the odometer reading, a ':C:' marker for commercial
            ' fuel or ':S:' otherwise, and the validation results. Further calls add ':D:' with
            ' the driver code and ':V:' with the vehicle code only when those codes are not empty.
            If validate.CommercialFuel Then
                oTxInfo.strExtraFuelInfo = TextUtils.Concatenate(oTxInfo.lOdometerReading, ":C:", validate.ValidationResults, "", "", "", "", "", "", "", "", "", "", "", "")
            Else
                oTxInfo.strExtraFuelInfo = TextUtils.Concatenate(oTxInfo.lOdometerReading, ":S:", validate.ValidationResults, "", "", "", "", "", "", "", "", "", "", "", "")
            End If
            If Not String.IsNullOrEmpty(oTxInfo.DriverCode) Then
                oTxInfo.strExtraFuelInfo = TextUtils.Concatenate(oTxInfo.strExtraFuelInfo, ":D:", oTxInfo.DriverCode, "", "", "", "", "", "", "", "", "", "", "", "")
            End If
            If Not String.IsNullOrEmpty(oTxInfo.VehicleCode) Then
                oTxInfo.strExtraFuelInfo = TextUtils.Concatenate(oTxInfo.strExtraFuelInfo, ":V:", oTxInfo.VehicleCode, "", "", "", "", "", "", "", "", "", "", "", "")
            End If
            Return 0
        End If

        ' Reached only after an invalid product, so m_strErrorMessage and m_lErrorCode hold the
        ' product information error set in the loop.
        Return 1

    End Function

    ''' <summary>
    ''' Authorisation-stage counterpart of CardCheckCardEnquiryStage. It repeats ranging, record
    ''' lookup and standard checks, then either hands chip cards to ProcessAllstarAuthorisationStage
    ''' or runs the configured petrol checks in a fixed order, each skipped once an earlier one
    ''' fails. It returns 0 only when every check passes, records PIN, signature and bunker flags in
    ''' members, and writes strExtraFuelInfo.
    ''' </summary>
    Public Function CardCheckAuthorisationStage(ByVal strConfigFilePath As String, ByRef oTxInfo As PRClientTransInfo) As Integer

        Try

            Dim bNoCardType As Boolean
            Dim oCardTypeRec As TPrFuelCfgReader
            Dim oSchemeRec As TPrFuelCfgReader
            Dim bSwipeChecksRequired As Boolean
            Dim oFuelCardTypeRec As TPrFuelCfgReader
            Dim oSwipeCheckRec As TPrFuelCfgReader
            Dim lFuelChecksBitmap As Integer
            Dim nSwiped As Integer

            CardCheckAuthorisationStage = 1 'False

            m_strConfigFilePath = FileSystem.ParsePath(strConfigFilePath)

            ' The PIN flags are cleared first because only GetPin sets them, and it may not run on
            ' this call.
            m_bPinRequired = False
            m_bPinBypassAllowed = False


            'Break out the track data of the card IF CARD IS SWIPED
            If oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED Then
                If BreakOutTrackData(oTxInfo) Then
                    bNoCardType = True
                End If
            End If

            'Range the card if no previous errors
            If (Not bNoCardType) Then
                If (RangeCard(oTxInfo)) = 0 Then
                    oCardTypeRec = New TPrFuelCfgReader
                    oFuelCardTypeRec = New TPrFuelCfgReader
                    oSwipeCheckRec = New TPrFuelCfgReader
                    oSchemeRec = New TPrFuelCfgReader

                    If GetCardTypeAndSchemeRecords(oCardTypeRec, oFuelCardTypeRec, oSwipeCheckRec, oSchemeRec, oTxInfo, bSwipeChecksRequired) = 0 Then

                        'Do general checks on the card
                        If DoStandardCardChecks(oCardTypeRec, oFuelCardTypeRec, oSchemeRec, oTxInfo, True) Then
                            ' Unlike the enquiry stage, a failure here only sets the flag, which
                            ' every later branch tests. DoStandardCardChecks is also called with
                            ' True here, so expiry is tested only for swiped cards at this stage
                            ' too.
                            bNoCardType = True
                        End If

                        'If chip card do special processing of authorisation
                        If oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED Then
                            ' Chip cards that pass the standard checks go to the Allstar path
                            ' here, and its return value becomes the result.
                            If Not bNoCardType Then CardCheckAuthorisationStage = ProcessAllstarAuthorisationStage(strConfigFilePath, oTxInfo)
                        Else
                            If Not bNoCardType Then

                                'Append swipechecks to standard fuel card checks
                                If oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.
                                        PRTRANSINFO_DE_SWIPED Then
                                    ' The fuel checks bitmap is built exactly as at enquiry: swipe
                                    ' check bits are ORed in when the swiped card's type has a
                                    ' swipe check record.
                                    If bSwipeChecksRequired Then
                                        nSwiped = AppendSwipeChecksToFuelChecks(oFuelCardTypeRec, oSwipeCheckRec,
                                                                                oTxInfo, lFuelChecksBitmap)
                                        If nSwiped = 1 Then
                                            bNoCardType = True
                                        End If
                                    Else
                                        lFuelChecksBitmap =
                                            ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField(TPrFuelCfgReader.
                                                                                                   PRFUEL_FUELCARDTYPEFIELDS.
                                                                                                   PRFFUEL_FCT_FLD_CHECKS))
                                    End If
                                Else
                                    lFuelChecksBitmap =
                                        ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField(TPrFuelCfgReader.
                                                                                               PRFUEL_FUELCARDTYPEFIELDS.
                                                                                               PRFFUEL_FCT_FLD_CHECKS))
                                End If
                            End If

                            If Not bNoCardType Then

                                'Do petrol checks if required
                                'BP Card checks
                                If (lFuelChecksBitmap And PC_BPLOCALCARD) Then
                                    ' BPCardChecks may rewrite oTxInfo.strPan, so the account and
                                    ' country checks below read the rewritten PAN rather than the
                                    ' one from the card.
                                    If (BPCardChecks(oTxInfo)) Then
                                        bNoCardType = True
                                    End If
                                End If

                                'Local account check
                                If (Not bNoCardType And (lFuelChecksBitmap And PC_LOCALACCOUNT)) Then
                                    If (CheckAccountCode(oFuelCardTypeRec, oTxInfo)) Then
                                        bNoCardType = True
                                    End If
                                End If

                                'Check if country code check required
                                If (Not bNoCardType) And (lFuelChecksBitmap And PC_COUNTRYCHECK) Then
                                    If (CheckCountryCode(oFuelCardTypeRec, oTxInfo)) Then
                                        bNoCardType = True
                                    End If
                                End If

                                'Check International Designator if necessary
                                If (Not bNoCardType) And (lFuelChecksBitmap And PC_INTERCHANGEDESIGNATOR) Then
                                    If (CheckInterChangeDesignator(oFuelCardTypeRec, oTxInfo)) Then
                                        bNoCardType = True
                                    End If
                                End If

                                'Check Registration if required
                                If (Not bNoCardType) And (lFuelChecksBitmap And PC_SWIPEDREG) And (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED) And
                                        (Not ((lFuelChecksBitmap And PC_REGNUMBER) <> 0)) Then
                                    ' A swiped registration is required only when PC_SWIPEDREG is
                                    ' set and PC_REGNUMBER is not. An empty string fails, and any
                                    ' other value passes without further validation.
                                    If oTxInfo.strRegistrationNo = "" Then
                                        m_strErrorMessage = "Invalid registration"
                                        m_lErrorCode = ERRNO_FUELCHECK_INVALIDREGISTRATION
                                        bNoCardType = True
                                    End If
                                End If

                                'Check keyed mileage on keyed transaction
                                If (Not bNoCardType) And (lFuelChecksBitmap And PC_KEYEDMILEAGE) And (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED) Then
                                    ' A zero odometer reading counts as missing mileage. The
                                    ' swiped mileage check further down applies the same rule.
                                    If oTxInfo.lOdometerReading = 0 Then
                                        m_strErrorMessage = "Invalid milage"
                                        m_lErrorCode = ERRNO_FUELCHECK_INVALIDMILAGE
                                        bNoCardType = True
                                    End If
                                End If

                                'Check Keyed registration on keyed transaction
                                If (Not bNoCardType) And (lFuelChecksBitmap And PC_KEYEDREGNUMBER) And (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED) Then
                                    If (oTxInfo.strRegistrationNo = "") Then
                                        m_strErrorMessage = "Invalid registration"
                                        m_lErrorCode = ERRNO_FUELCHECK_INVALIDREGISTRATION
                                        bNoCardType = True
                                    End If
                                End If

                                'Change the card type from the release code on a swipe transaction if necessary
                                If (Not bNoCardType) And (lFuelChecksBitmap And PC_CHANGECARDTYPE) And (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED) Then
                                    ' The PAN digit at the zero-based release code position
                                    ' indexes the allowed-release string from 1, and a 2 found
                                    ' there switches the card type id. Example: position 10, PAN
                                    ' character 11 '3' and allowed-release '0121' read '2', so the
                                    ' switch happens.
                                    If (ConvertToInt(Mid(oFuelCardTypeRec.GetFuelCardTypeField(TPrFuelCfgReader.
                                                PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_ALLOWEDRELEASE), CInt(Mid(oTxInfo.strPan, ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField(TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_RELEASECODEPOS)) _
                                                + 1, 1)), 1))) = ("2") Then
                                        ' Only m_lCardTypeId changes; the card type, fuel card
                                        ' type and scheme records already read for this call are
                                        ' not looked up again.
                                        m_lCardTypeId = ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField(TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_ALTCARDTYPEID))
                                    End If
                                End If

                                'Check milage required for swipe transction
                                If (Not bNoCardType) And (lFuelChecksBitmap And PC_SWIPEDMILEAGE) And (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED) Then
                                    If (oTxInfo.lOdometerReading = 0) Then
                                        m_strErrorMessage = "Invalid milage"
                                        m_lErrorCode = ERRNO_FUELCHECK_INVALIDMILAGE
                                        bNoCardType = True
                                    End If
                                End If

                                ' The same PAN digit indexes the allowed-release string, and a 0
                                ' there rejects the card. With allowed-release '1101', a digit of
                                ' 3 reads '0' and fails, while 1, 2 or 4 read '1' and pass.
                                If Not bNoCardType And (lFuelChecksBitmap And PC_RELEASECODE) Then
                                    Dim iRelCodePos As Integer
                                    iRelCodePos = ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField _
                                    (TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_RELEASECODEPOS)) + 1

                                    If ConvertToInt(Mid(oFuelCardTypeRec.GetFuelCardTypeField _
                                    (TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_ALLOWEDRELEASE), ConvertToInt(Mid(oTxInfo.strPan, iRelCodePos, 1)), 1)) = 0 Then
                                        m_strErrorMessage = "Invalid release code"
                                        m_lErrorCode = ERRNO_FUELCHECK_INVALIDRELEASECODE
                                        bNoCardType = True
                                    End If
                                End If

                                ' Check if Pin Entry request will be made - returns the KSN in oTxInfo
                                If Not bNoCardType Then
                                    ' GetPin returns non-zero only when a required PIN request
                                    ' itself fails. A card that needs no PIN passes with the PIN
                                    ' flags left False.
                                    If GetPin(oFuelCardTypeRec, lFuelChecksBitmap, oTxInfo) Then
                                        bNoCardType = True
                                    End If
                                End If

                                ' These flags are set whether or not a check above failed, so they
                                ' follow the checks bitmap even when the result is 1.
                                m_bNoSigIfPinverified = VB.IIf((lFuelChecksBitmap And PC_NOSIGNATURE), True, False)
                                m_bAllowPinBypassKeyedTxn =
                                    VB.IIf((lFuelChecksBitmap And PC_KEYENTRYALLOWPINBYPASS), True, False)
                                m_bPrintBunkerTotal =
                                    VB.IIf((lFuelChecksBitmap And PC_PRINTBUNKERTOTAL), True, False) 'Set the flag back

                                'Identify card type and get the card scheme name - appended to all requests
                                m_strCardSchemeName =
                                    oSchemeRec.GetCardSchemeField(TPrFuelCfgReader.PRFUEL_CARDSCHEME.
                                                                      PRFUEL_CS_FLD_SCHEMENAME)

                                '----------------------------------------------------------------------------------------------------
                                'Fuel card details stored in extra fuel info.
                                'Both mileage and bunker flag are stored in extra fuel information.
                                'This is also used to determine if the fuel transaction is a fuel and check transaction.
                                '----------------------------------------------------------------------------------------------------

                                If oTxInfo.FuelBunkerCard Then
                                    ' The bunker marker depends on oTxInfo.FuelBunkerCard, not on
                                    ' the checks bitmap read in this call.
                                    oTxInfo.strExtraFuelInfo = TextUtils.Concatenate(oTxInfo.lOdometerReading, ":B:00", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                Else
                                    oTxInfo.strExtraFuelInfo = TextUtils.Concatenate(oTxInfo.lOdometerReading, ":S:00", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                End If

                                ' Chip cards never reach this line; their result is set by
                                ' ProcessAllstarAuthorisationStage in the branch above.
                                CardCheckAuthorisationStage = IIf(bNoCardType, 1, 0)
                            End If
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            m_strErrorMessage = "TPrFuelCardChecks.CardCheckAuthorisationStage() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            CardCheckAuthorisationStage = 1 'False
        End Try

    End Function

#End Region

#Region "GetAllowedProductsForFuelCard public functions"


    '----------------------------------------------------------------------------------------------------
    ' private function to get the allowed products for Fuel Card
    '----------------------------------------------------------------------------------------------------
    Private Function GetAllstarAllowedProductsForFuelCard(ByVal strConfigFilePath, ByVal oTxInfo) As Integer
        ' Lists the products that the stored validation object permits, taking each product code
        ' record whose scheme product code IsProductAllowed accepts. The count and the info string
        ' end up in m_lAllowedProductCount and m_strAllowedProductInfo. The parameters are
        ' untyped, so under Option Strict Off they are Object.
        Dim currentProduct As String
        Dim lLoop1 As Integer

        GetAllstarAllowedProductsForFuelCard = 1 'False
        Dim oProductCodes As New TPrFuelCfgReader
        Dim validate As AllstarValidation = _session.GetAllstarValidationObject

        ' Cleared before the session check, so any failure leaves an empty list rather than a
        ' previous card's products.
        m_lAllowedProductCount = 0
        m_strAllowedProductInfo = ""

        If validate Is Nothing Then
            Call TPRClientLog.Logit("Allstar validation object stored in session object is nothing", True)
            m_strErrorMessage = "Processing Failed"
            m_lErrorCode = 30000
            Return 1
        End If

        Dim liProductCodes(0) As FUEL_PRODUCTCODES
        Dim liAllowedProducts As Integer
        Dim liLoop2 As Integer

        'Open the product code config file
        strConfigFilePath = FileSystem.ParsePath(strConfigFilePath)
        If (oProductCodes.OpenFile(strConfigFilePath, TPrFuelCfgReader.PRFUEL_CONFIGFILES.
                                       PRFUEL_CF_PRODUCTCODE)) Then

            m_strErrorMessage = oProductCodes.strErrorMessage
            m_lErrorCode = oProductCodes.lErrorCode
            ' Exit Function leaves the result at the 1 assigned at the start, with the reader's
            ' error already copied.
            Exit Function
        End If

        'Read in the product code file
        While oProductCodes.GetNextRecord() = 0
            ' Only the scheme product code decides inclusion here; the card type records and their
            ' bitmaps play no part for chip cards.
            currentProduct = oProductCodes.GetProductCodeField(TPrFuelCfgReader.PRFUEL_PRODUCTCODE.PRFUEL_PC_FLD_ALLSTARPRODUCTCODE)

            If validate.IsProductAllowed(currentProduct) Then
                ReDim Preserve liProductCodes(liAllowedProducts)
                liProductCodes(liAllowedProducts).lCode = ConvertToInt(oProductCodes.GetProductCodeField(TPrFuelCfgReader.PRFUEL_PRODUCTCODE.PRFUEL_PC_FLD_PRODUCTCODE))
                liProductCodes(liAllowedProducts).strDescription = oProductCodes.GetProductCodeField(TPrFuelCfgReader.PRFUEL_PRODUCTCODE.PRFUEL_PC_FLD_PRODUCTDESC)
                liProductCodes(liAllowedProducts).lType = ConvertToInt(oProductCodes.GetProductCodeField(TPrFuelCfgReader.PRFUEL_PRODUCTCODE.PRFUEL_PC_FLD_TYPE))
                liProductCodes(liAllowedProducts).strValue = oProductCodes.GetProductCodeField(TPrFuelCfgReader.PRFUEL_PRODUCTCODE.PRFUEL_PC_FLD_VALUE)
                liProductCodes(liAllowedProducts).strRequestInfo =
                    oProductCodes.GetProductCodeField(TPrFuelCfgReader.PRFUEL_PRODUCTCODE.PRFUEL_PC_FLD_REQUESTINFO)
                liProductCodes(liAllowedProducts).strPercentCheck =
                    oProductCodes.GetProductCodeField(TPrFuelCfgReader.PRFUEL_PRODUCTCODE.PRFUEL_PC_FLD_PRECENTCHECK)
                liProductCodes(liAllowedProducts).bAllowed = True
                liAllowedProducts = liAllowedProducts + 1
            End If
        End While
        oProductCodes.CloseFile()

        'Build the product information string returned to client for allowed products
        lLoop1 = 1
        ' Each allowed product adds one segment, in file order. Each segment ends in its own
        ' terminator character, so the segments are joined with nothing between them.
        While lLoop1 <= liAllowedProducts
            m_strAllowedProductInfo = m_strAllowedProductInfo & BuildProductInfoString(liProductCodes(lLoop1 - 1))
            lLoop1 = lLoop1 + 1
        End While

        m_lAllowedProductCount = liAllowedProducts

        Return 0

    End Function

    '----------------------------------------------------------------------------------------------------
    ' public function to get the allowed products for Fuel Card
    '
    ' In:   strConfigFilePath - path to config files
    '
    ' InOut: oTxInfo - reference to client transaction information object
    '
    '
    ' Returns  0 if successful
    '          1 if not
    '----------------------------------------------------------------------------------------------------
    Public Function GetAllowedProductsForFuelCard(ByVal strConfigFilePath As String, ByRef oTxInfo As PRClientTransInfo) As Integer

        Try


            Dim bNoCardType As Boolean
            Dim oCardTypeRec As TPrFuelCfgReader
            Dim oSchemeRec As TPrFuelCfgReader
            Dim oFuelCardTypeRec As TPrFuelCfgReader
            Dim oSwipeCheckRec As TPrFuelCfgReader
            Dim lFuelChecksBitmap As Integer
            Dim liProductCodes(0) As FUEL_PRODUCTCODES
            Dim lProductCodes As Integer
            Dim lLoop1 As Integer
            Dim nSwiped As Integer
            Dim bSwipeChecksRequired As Boolean
            Dim strProductCode As String = ""

            GetAllowedProductsForFuelCard = 1 'False

            ' Chip cards are handled entirely through the validation-object path. Everything below
            ' serves swiped and keyed cards from the card type records.
            If oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED Then
                GetAllowedProductsForFuelCard = GetAllstarAllowedProductsForFuelCard(strConfigFilePath, oTxInfo)
            Else

                'Update the config file path
                m_strConfigFilePath = FileSystem.ParsePath(strConfigFilePath)

                'Initialise member variables to default vaues
                m_lAllowedProductCount = 0
                m_strAllowedProductInfo = ""

                'Break out the track data of the card IF CARD IS SWIPED
                If oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED Then
                    If BreakOutTrackData(oTxInfo) Then
                        bNoCardType = True
                    End If
                End If

                'Range the card if no previous errors
                If (Not bNoCardType) Then
                    If (RangeCard(oTxInfo)) = 0 Then

                        oCardTypeRec = New TPrFuelCfgReader
                        oFuelCardTypeRec = New TPrFuelCfgReader
                        oSwipeCheckRec = New TPrFuelCfgReader
                        oSchemeRec = New TPrFuelCfgReader

                        ' The product list is built in up to two passes: first the products whose
                        ' type is in the configuration mask, then products named by the card's own
                        ' restriction field for the types the card bitmap adds.
                        If GetCardTypeAndSchemeRecords(oCardTypeRec, oFuelCardTypeRec, oSwipeCheckRec, oSchemeRec, oTxInfo, bSwipeChecksRequired) = 0 Then
                            bNoCardType = False
                            If oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED Then
                                'Get products allowed from config files
                                Dim lConfigurationMask As Integer = ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField _
                                    (TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_ELECTRONICCONFIGBITMAP)) _
                                    And _
                                    &H3F  '   Masked with 0011 1111

                                'Get products allowed from config file mask
                                If lConfigurationMask > 0 Then
                                    ' &H3F keeps only the six product type bits. For example, a
                                    ' configured value of &H47 gives mask 7, which selects records
                                    ' whose type contains bit 1, 2 or 4.
                                    If GetProductCodesFromConfigurationMask(lConfigurationMask, liProductCodes, lProductCodes) Then
                                        bNoCardType = True
                                    End If
                                End If

                                ' lCardBitMap keeps the card bitmap bits that the configuration
                                ' bitmap lacks. For example, card &H0F with configuration &H05
                                ' gives (&H0F Xor &H05) And &H0F = &H0A, so only types 2 and 8 are
                                ' taken from the card.
                                If Not bNoCardType Then
                                    'Get additional products available for card
                                    Dim lCardBitMap As Integer = (ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField _
                                    (TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_ELECTRONICCARDBITMAP)) Xor
                                        ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField _
                                        (TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_ELECTRONICCONFIGBITMAP))) _
                                        And _
                                        ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField _
                                        (TPrFuelCfgReader.
                                             PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_ELECTRONICCARDBITMAP)) And &H3F

                                    ' Positions read from the record are zero-based offsets into
                                    ' track 2, hence the + 1 wherever they are passed to Mid.
                                    Dim cardPosition As Integer = (ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField _
                                    (TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_PRODCONTROLPOS)))

                                    Dim cardRestrictionPosition As Integer = (ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField _
                                    (TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_RESTRICTPOS)))

                                    Dim cardRestrictionLength As Integer = (ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField _
                                     (TPrFuelCfgReader.
                                     PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_RESTRICTLEN)))

                                    ' The card's restriction field is used when the product
                                    ' control digit is above 0 or no control position is set, and
                                    ' either the restriction is not '00000' or a zero check is
                                    ' configured. Control position 0 with restriction '12000'
                                    ' qualifies; '00000' qualifies only with a zero check value
                                    ' above 0.
                                    If ((cardPosition > 0 And ConvertToInt(Mid(oTxInfo.strTrack2Data, cardPosition + 1, 1)) > 0) Or
                                        cardPosition = 0) And
                                        (Not (Mid(oTxInfo.strTrack2Data, cardRestrictionPosition + 1, cardRestrictionLength) = "00000") Or
                                         ((Mid(oTxInfo.strTrack2Data, cardRestrictionPosition + 1, cardRestrictionLength) = "00000") And ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField(TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_ZEROCHECK)) > 0)) Then

                                        If (lCardBitMap > 0) Then

                                            strProductCode = Mid(oTxInfo.strTrack2Data, cardRestrictionPosition + 1, cardRestrictionLength)

                                            If GetAllowedProductsFromCard _
                                                    (ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField(TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_CARDTYPEID)), lCardBitMap, strProductCode, liProductCodes, _
                                                        lProductCodes) Then
                                                bNoCardType = True
                                            End If
                                        End If
                                    Else
                                        ' Otherwise, when the product control value is 0 or less,
                                        ' every product of the types in lCardBitMap is added
                                        ' through the configuration-mask routine instead of
                                        ' through the card field.
                                        If ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField(TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_PRODCONTROLVALUE)) <= 0 Then

                                            If GetProductCodesFromConfigurationMask(lCardBitMap, liProductCodes, lProductCodes) Then
                                                bNoCardType = True
                                            End If
                                        End If
                                    End If
                                End If

                            Else
                                'Get products allowed from config files
                                Dim lConfigurationMask As Integer = ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField _
                                    (TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_MANUALCONFIGBITMAP)) _
                                    And _
                                    &H3F  '    Masked with 0011 1111

                                If lConfigurationMask > 0 Then
                                    If GetProductCodesFromConfigurationMask(lConfigurationMask, liProductCodes, lProductCodes) Then
                                        bNoCardType = True
                                    End If
                                End If

                                If Not bNoCardType Then
                                    Dim lCardBitMap As Integer = (ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField _
                                    (TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_MANUALCHECKBITMAP)) _
                                    Xor _
                                    ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField _
                                    (TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.
                                         PRFFUEL_FCT_FLD_MANUALCONFIGBITMAP))) _
                                    And _
                                    ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField _
                                    (TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.
                                         PRFFUEL_FCT_FLD_MANUALCHECKBITMAP)) And &H3F

                                    ' Keyed cards take their restriction from
                                    ' strProductRestriction, and only when PC_GETCODING is
                                    ' configured and the manual bitmap adds product types.
                                    If (ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField _
                                          (TPrFuelCfgReader.
                                               PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_CHECKS)) And _
                                               PC_GETCODING) _
                                                        And (lCardBitMap > 0) Then
                                        strProductCode = oTxInfo.strProductRestriction
                                        ' The keyed restriction is right-padded with zeros and cut
                                        ' to five characters: '12' becomes '12000', '' becomes
                                        ' '00000', and '1234567' becomes '12345'.
                                        Select Case Len(strProductCode)
                                            Case 0
                                                strProductCode = "00000"
                                            Case 1
                                                strProductCode &= "0000"
                                            Case 2
                                                strProductCode &= "000"
                                            Case 3
                                                strProductCode &= "00"
                                            Case 4
                                                strProductCode &= "0"
                                        End Select
                                        strProductCode = Mid(strProductCode, 1, 5)

                                        If GetAllowedProductsFromCard _
                                                (ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField(TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_CARDTYPEID)), lCardBitMap, strProductCode, liProductCodes, _
                                            lProductCodes) Then
                                            bNoCardType = True
                                        End If
                                    End If
                                End If
                            End If

                            ' The info string is built only on success. On failure the count stays
                            ' 0 and the string stays empty from the reset at the start.
                            If Not bNoCardType Then
                                'Build the product information string returned to client for allowed products
                                For lLoop1 = 1 To lProductCodes
                                    m_strAllowedProductInfo = m_strAllowedProductInfo & BuildProductInfoString(liProductCodes(lLoop1 - 1))
                                Next lLoop1

                                m_lAllowedProductCount = lProductCodes
                            End If

                            GetAllowedProductsForFuelCard = IIf(bNoCardType, 1, 0)

                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            m_strErrorMessage = "TPrFuelCardChecks.GetAllowedProductsForFuelCard() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GetAllowedProductsForFuelCard = 1 'False
        End Try
    End Function

    '----------------------------------------------------------------------------------------------------
    ' private function to get the product codes from a configuration masks
    '
    ' In:   lConfigurationMask - Mask from french card files used to determine which products
    '                           should be allowed
    '
    '
    ' Out:  stProductCodes - Structure containing allowed product codes
    '       lProductCodes - Number of product codes returned
    '
    ' Returns  0 if Sucessful
    '          1 if not
    '----------------------------------------------------------------------------------------------------
    Private Function GetProductCodesFromConfigurationMask(ByVal lConfigurationMask As Integer, ByRef stProductCodes() As FUEL_PRODUCTCODES, ByRef lProductCodes As Integer) As Integer

        Try

            Dim oProducts As TPrFuelCfgReader
            Dim bEndOfFile As Boolean
            Dim bEndOfLoop As Boolean
            Dim nResult As Integer


            GetProductCodesFromConfigurationMask = 1 'False
            ' lProductCodes restarts at 0, so entries already in stProductCodes are overwritten
            ' from index 0, and the array is resized to the new count as records are added.
            lProductCodes = 0

            oProducts = New TPrFuelCfgReader

            ' The product code file is read from m_strConfigFilePath, so this routine depends on
            ' an entry point having set that path first.
            If oProducts.OpenFile(m_strConfigFilePath, TPrFuelCfgReader.PRFUEL_CONFIGFILES.PRFUEL_CF_PRODUCTCODE) Then
                m_strErrorMessage = oProducts.strErrorMessage
                m_lErrorCode = oProducts.lErrorCode
            Else
                bEndOfFile = False
                bEndOfLoop = False
                While ((Not bEndOfFile) And (Not bEndOfLoop))
                    nResult = oProducts.GetNextRecord()

                    ' Here -1 is treated as the normal end of the file and 1 as a read error. Only
                    ' the read error makes the function return 1.
                    If nResult = -1 Then
                        bEndOfLoop = True
                    ElseIf nResult = 1 Then
                        m_strErrorMessage = oProducts.strErrorMessage
                        m_lErrorCode = oProducts.lErrorCode
                        bEndOfFile = True
                    Else
                        ' A record is taken when its type shares any bit with the mask. With mask
                        ' 5, types 1, 4 and 5 qualify and type 2 does not.
                        If (lConfigurationMask And ConvertToInt(oProducts.GetProductCodeField(TPrFuelCfgReader.PRFUEL_PRODUCTCODE.PRFUEL_PC_FLD_TYPE))) <> 0 Then

                            'Add product
                            ReDim Preserve stProductCodes(lProductCodes)

                            stProductCodes(lProductCodes).lCode = ConvertToInt(oProducts.GetProductCodeField(TPrFuelCfgReader.PRFUEL_PRODUCTCODE.PRFUEL_PC_FLD_PRODUCTCODE))
                            stProductCodes(lProductCodes).strDescription = oProducts.GetProductCodeField(TPrFuelCfgReader.PRFUEL_PRODUCTCODE.PRFUEL_PC_FLD_PRODUCTDESC)
                            stProductCodes(lProductCodes).lType = ConvertToInt(oProducts.GetProductCodeField(TPrFuelCfgReader.PRFUEL_PRODUCTCODE.PRFUEL_PC_FLD_TYPE))
                            stProductCodes(lProductCodes).strValue = oProducts.GetProductCodeField(TPrFuelCfgReader.PRFUEL_PRODUCTCODE.PRFUEL_PC_FLD_VALUE)
                            stProductCodes(lProductCodes).strRequestInfo = oProducts.
                                                                               GetProductCodeField _
                                                                               (TPrFuelCfgReader.
                                                                                    PRFUEL_PRODUCTCODE.
                                                                                    PRFUEL_PC_FLD_REQUESTINFO)
                            stProductCodes(lProductCodes).strPercentCheck = oProducts.
                                                                                GetProductCodeField _
                                                                                (TPrFuelCfgReader.
                                                                                     PRFUEL_PRODUCTCODE.
                                                                                     PRFUEL_PC_FLD_PRECENTCHECK)
                            stProductCodes(lProductCodes).bAllowed = True
                            lProductCodes = lProductCodes + 1
                        End If
                    End If
                    ' Reassigned on each pass, so the final value reflects whether the loop ended
                    ' on a read error rather than at the end of the file.
                    GetProductCodesFromConfigurationMask = IIf(bEndOfFile, 1, 0)
                End While

                oProducts.CloseFile()
            End If

        Catch ex As Exception
            m_strErrorMessage = "TPrFuelCardChecks.GetProductCodesFromConfigurationMask() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GetProductCodesFromConfigurationMask = 1 'False
        End Try

    End Function

#End Region

#Region "Private Helper Functions"

    '----------------------------------------------------------------------------------------------------
    ' private function to check strip card track data from track 2 data
    '
    ' InOut:   oTxInfo - reference to client TX information object containing track data
    '
    ' Returns  0 if Sucessful
    '          1 if not
    '----------------------------------------------------------------------------------------------------
    Private Function BreakOutTrackData(ByRef oTxInfo As PRClientTransInfo) As Integer

        Try

            Dim oSwipe As TPRSwipeData
            BreakOutTrackData = 1

            ' An empty PAN on keyed entry or empty track 2 on a swipe is rejected with the
            ' localised card-not-recognised message and code 2800. For any other entry method the
            ' result stays 1, and the callers invoke this only for swiped cards.
            If (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED) And (Len(oTxInfo.strPan) = 0) Then
                m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgidCardNotRecognised)
                m_lErrorCode = 2800
            ElseIf (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED) And (Len(oTxInfo.strTrack2Data) = 0) Then
                m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgidCardNotRecognised)
                m_lErrorCode = 2800
            ElseIf oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED Then
                oSwipe = New TPRSwipeData(_session)
                ' Track 2 is trimmed before parsing. On success the parsed track, PAN and expiry
                ' date replace the transaction's values for every later check in the call.
                oTxInfo.strTrack2Data = Trim(oTxInfo.strTrack2Data)
                If (oSwipe.GetTrack2Data(oTxInfo.strTrack2Data)) Then
                    m_strErrorMessage = oSwipe.strErrorMessage
                    m_lErrorCode = oSwipe.lErrorCode
                Else
                    oTxInfo.strTrack2Data = oSwipe.strTrack2Data
                    oTxInfo.strPan = oSwipe.strCardNumber
                    oTxInfo.strExpiryDate = oSwipe.strExpiryDate
                    BreakOutTrackData = 0 'True
                End If
            End If

        Catch ex As Exception
            m_strErrorMessage = "TPrFuelCardChecks.CheckCard() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR

        End Try

    End Function

    '----------------------------------------------------------------------------------------------------
    ' private function to Range the PAN against the card range file
    '
    ' InOut:   oTxInfo - reference to client transaction information object
    '
    ' Returns  0 if Sucessful
    '          1 if not
    '----------------------------------------------------------------------------------------------------
    Private Function RangeCard(ByRef oTxInfo As PRClientTransInfo) As Integer

        Try

            Dim oRange As TPrFuelCfgReader
            Dim bEndOfFile As Boolean
            Dim bFoundCard As Boolean
            Dim strStartRange As String
            Dim strEndRange As String
            Dim lStartRangeLength As Integer
            Dim lEndRangeLength As Integer
            Dim strPAN As String

            RangeCard = 1 'False

            oRange = New TPrFuelCfgReader

            ' OpenFile returns non-zero on failure, and the reader's error details are copied
            ' before the function returns its default of 1.
            If oRange.OpenFile(m_strConfigFilePath, TPrFuelCfgReader.PRFUEL_CONFIGFILES.PRFUEL_CF_CARDRANGE) Then
                m_strErrorMessage = oRange.strErrorMessage
                m_lErrorCode = oRange.lErrorCode
            Else
                bEndOfFile = False
                bFoundCard = False

                'Search the card range file
                While ((Not bEndOfFile) And (Not bFoundCard))
                    ' GetNextRecord returns 1 for a read error and -1 at the end of the file.
                    ' Reaching the end without a match is reported as no card range, code 11900.
                    Select Case oRange.GetNextRecord()
                        Case 1
                            m_strErrorMessage = oRange.strErrorMessage
                            m_lErrorCode = oRange.lErrorCode
                            bEndOfFile = True

                        Case -1
                            m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgidNoCardRange)
                            m_lErrorCode = 11900
                            bEndOfFile = True

                        Case Else

                            strStartRange = oRange.GetCardRangeField(TPrFuelCfgReader.PRFUEL_CARDRANGEFIELDS.PRFUEL_CR_FLD_STARTRANGE)
                            strEndRange = oRange.GetCardRangeField(TPrFuelCfgReader.PRFUEL_CARDRANGEFIELDS.PRFUEL_CR_FLD_ENDRANGE)
                            lStartRangeLength = ConvertToInt(oRange.GetCardRangeField(TPrFuelCfgReader.PRFUEL_CARDRANGEFIELDS.PRFUEL_CR_FLD_STARTLEN))
                            lEndRangeLength = ConvertToInt(oRange.GetCardRangeField(TPrFuelCfgReader.PRFUEL_CARDRANGEFIELDS.PRFUEL_CR_FLD_ENDLEN))
                            ' Only as many PAN digits as the start range has are compared, and the
                            ' first record in file order that matches wins. Example: start '7070',
                            ' end '7079' and lengths 16 to 19 match a 16-digit PAN starting 7075,
                            ' while the same prefix on a 15-digit PAN fails the length test.
                            strPAN = Mid(oTxInfo.strPan, 1, Len(strStartRange))
                            If ((ConvertToInt(strPAN) = ConvertToInt(strStartRange)) Or (ConvertToInt(strPAN) >= ConvertToInt(strStartRange) And ConvertToInt(strPAN) <= ConvertToInt(strEndRange))) And ((Len(oTxInfo.strPan) >= lStartRangeLength) And (Len(oTxInfo.strPan) <= lEndRangeLength)) Then
                                m_lCardTypeId = ConvertToInt _
                                    (oRange.GetCardRangeField _
                                    (TPrFuelCfgReader.PRFUEL_CARDRANGEFIELDS.PRFUEL_CR_FLD_CARDTYPEID))
                                bFoundCard = True
                                RangeCard = 0 'True
                            End If

                    End Select
                End While
                oRange.CloseFile()

                oRange = Nothing
            End If

        Catch ex As Exception
            m_strErrorMessage = "TPrFuelCardChecks.ReangeCard() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
        End Try

    End Function

    '----------------------------------------------------------------------------------------------------
    ' private function to get card type records
    '
    ' Out: oCardTypeRec - a reader object pointed to card type record
    '      oFuelCardTypeRec - a reader object pointed to the fuel card type record
    '      oSchemeRec - a reader object pointed to the card schemerecord
    '
    ' InOut: oTxInfo - reference to client transaction information object
    '
    ' Returns  0 if Sucessful
    '          1 if not
    '----------------------------------------------------------------------------------------------------
    Private Function GetCardTypeAndSchemeRecords(ByRef oCardTypeRec As TPrFuelCfgReader, _
                                                 ByRef oFuelCardTypeRec As TPrFuelCfgReader, _
                                                 ByRef oSwipeCheckRec As TPrFuelCfgReader, _
                                                 ByRef oSchemeRec As TPrFuelCfgReader, ByRef oTxInfo As PRClientTransInfo, _
                                                 ByRef bSwipeChecksRequired As Boolean) As Integer


        Try

            Dim bEndOfFile As Boolean
            Dim bFoundRecord As Boolean

            GetCardTypeAndSchemeRecords = 1 'False

            'Open card type file and seek card
            oCardTypeRec = New TPrFuelCfgReader
            bFoundRecord = False
            bEndOfFile = False
            ' Defaults to True; only a swiped card whose type has no swipe check record turns it
            ' off.
            bSwipeChecksRequired = True

            ' The lookups form a chain: card type by m_lCardTypeId, fuel card type by the same id,
            ' swipe check by the same id for swiped cards, then scheme by the fuel card type's
            ' scheme id. A miss at any link leaves the later links unrun and the result at 1.
            If oCardTypeRec.OpenFile(m_strConfigFilePath, TPrFuelCfgReader.PRFUEL_CONFIGFILES.PRFUEL_CF_CARDTYPE) Then
                m_strErrorMessage = oCardTypeRec.strErrorMessage
                m_lErrorCode = oCardTypeRec.lErrorCode
            Else
                While ((Not bEndOfFile) And (Not bFoundRecord))
                    Select Case oCardTypeRec.GetNextRecord()
                        Case 1
                            m_strErrorMessage = oCardTypeRec.strErrorMessage
                            m_lErrorCode = oCardTypeRec.lErrorCode
                            bEndOfFile = True
                        Case -1
                            m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgidNoCardRange)
                            m_lErrorCode = 11900
                            bEndOfFile = True
                        Case Else
                            If ConvertToInt(oCardTypeRec.GetCardTypeField _
                                        (TPrFuelCfgReader.PRFUEL_CARDTYPEFIELDS.PRFUEL_CT_FLD_CARDTYPEID)) _
                                        = m_lCardTypeId Then
                                bFoundRecord = True
                            End If

                    End Select
                End While
                ' Each reader is closed after its search, but the callers still read fields from
                ' these same readers after this function returns.
                oCardTypeRec.CloseFile()
            End If


            'If the card type file located record seek a fuel card type record using
            'the card type ID from the card type file
            If bFoundRecord Then
                bFoundRecord = False
                bEndOfFile = False
                oFuelCardTypeRec = New TPrFuelCfgReader
                If oFuelCardTypeRec.OpenFile(m_strConfigFilePath, TPrFuelCfgReader.PRFUEL_CONFIGFILES.PRFUEL_CF_FUELCARDTYPE) Then
                    m_strErrorMessage = oFuelCardTypeRec.strErrorMessage
                    m_lErrorCode = oFuelCardTypeRec.lErrorCode
                Else
                    While ((Not bEndOfFile) And (Not bFoundRecord))
                        Select Case oFuelCardTypeRec.GetNextRecord()
                            Case 1
                                m_strErrorMessage = oFuelCardTypeRec.strErrorMessage
                                m_lErrorCode = oFuelCardTypeRec.lErrorCode
                                bEndOfFile = True
                            Case -1
                                m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgidNoCardRange)
                                m_lErrorCode = 11900
                                bEndOfFile = True
                            Case Else
                                If ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField _
                                            (TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_CARDTYPEID)) _
                                            = m_lCardTypeId Then
                                    bFoundRecord = True
                                End If

                        End Select
                    End While
                    oFuelCardTypeRec.CloseFile()
                End If
            End If

            'If the fuelcard type file located record seek a swipe checks record using
            'the card type ID from the card type file if card swiped
            If bFoundRecord And oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED Then
                bFoundRecord = False
                bEndOfFile = False
                oSwipeCheckRec = New TPrFuelCfgReader
                If oSwipeCheckRec.OpenFile(m_strConfigFilePath, TPrFuelCfgReader.PRFUEL_CONFIGFILES.PRFUEL_CF_SWIPECHECK) Then
                    m_strErrorMessage = oSwipeCheckRec.strErrorMessage
                    m_lErrorCode = oSwipeCheckRec.lErrorCode
                Else
                    While ((Not bEndOfFile) And (Not bFoundRecord))
                        Select Case oSwipeCheckRec.GetNextRecord()
                            Case 1
                                m_strErrorMessage = oSwipeCheckRec.strErrorMessage
                                m_lErrorCode = oSwipeCheckRec.lErrorCode
                                bEndOfFile = True
                            Case -1
                                ' Reaching the end of the swipe check file is not an error here.
                                ' The card simply has no swipe checks, and the chain continues to
                                ' the scheme lookup.
                                bSwipeChecksRequired = False
                                bFoundRecord = True
                            Case Else
                                If ConvertToInt(oSwipeCheckRec.GetSwipeCheckField _
                                            (TPrFuelCfgReader.PRFUEL_SWIPECHECKFIELDS.PRFUEL_SC_FLD_CARDTYPEID)) _
                                            = m_lCardTypeId Then
                                    bFoundRecord = True
                                End If

                        End Select
                    End While
                    oSwipeCheckRec.CloseFile()
                End If
            End If


            'IF the fuel card type file record is found find a card scheme record fpr the
            'card use the using the card scheme ID from the fuel card type record.
            If bFoundRecord Then
                bFoundRecord = False
                bEndOfFile = False

                oSchemeRec = New TPrFuelCfgReader
                If oSchemeRec.OpenFile(m_strConfigFilePath, TPrFuelCfgReader.PRFUEL_CONFIGFILES.PRFUEL_CF_CARDSCHEME) Then
                    m_strErrorMessage = oSchemeRec.strErrorMessage
                    m_lErrorCode = oSchemeRec.lErrorCode
                Else
                    While ((Not bEndOfFile) And (Not bFoundRecord))
                        Select Case oSchemeRec.GetNextRecord()
                            Case 1
                                m_strErrorMessage = oSchemeRec.strErrorMessage
                                m_lErrorCode = oSchemeRec.lErrorCode
                                bEndOfFile = True
                            Case -1
                                m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgidNoCardRange)
                                m_lErrorCode = 11900
                                bEndOfFile = True
                            Case Else
                                ' The scheme record is matched on the scheme id held in the fuel
                                ' card type record, not on the card type id.
                                If ConvertToInt(oSchemeRec.GetCardSchemeField _
                                             (TPrFuelCfgReader.PRFUEL_CARDSCHEME.PRFUEL_CS_FLD_CARDSCHEMEID)) _
                                             = ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField _
                                              (TPrFuelCfgReader.
                                                   PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_CARDSCHEMEID)) Then
                                    bFoundRecord = True
                                End If

                        End Select
                    End While
                    oSchemeRec.CloseFile()
                End If
            End If

            ' bFoundRecord ends True only if the last link searched found its record, which the
            ' chain makes the same as every link succeeding.
            GetCardTypeAndSchemeRecords = IIf(bFoundRecord, 0, 1)

        Catch ex As Exception
            m_strErrorMessage = "TPrFuelCardChecks.FindCardTypeAnsChemeRecords() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
        End Try

    End Function

    '----------------------------------------------------------------------------------------------------
    ' private function to get append any fuel card checks defined in the swipe checks file
    '
    ' In: oFuelCardTypeRec - a reader object pointed to the fuel card type record
    '     oSwipeChecksRec - a reader object poimter to the swipe checks record
    '     oTxInfo - reference to client transaction info
    '
    ' Out: lFuelChecksBitMap - bitmap defining fuel card checks required
    '
    ' Returns  0 if Sucessful
    '          1 if not
    '----------------------------------------------------------------------------------------------------
    Private Function AppendSwipeChecksToFuelChecks(ByRef oFuelCardTypeRec As TPrFuelCfgReader, _
                                                   ByRef oSwipeChecksRec As TPrFuelCfgReader, _
                                                   ByRef oTxInfo As PRClientTransInfo, _
                                                   ByRef lFuelChecksBitmap As Integer) As Integer

        Try

            Dim nSwipeCheck As Integer
            Dim nFlagPos As Integer


            AppendSwipeChecksToFuelChecks = 1 'False

            'Get card type specific fuel checks bitmap
            lFuelChecksBitmap = CInt(oFuelCardTypeRec.GetFuelCardTypeField(TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_CHECKS))

            'Get card type specific swip checks value
            nSwipeCheck = ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField _
                                (TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.
                                     PRFFUEL_FCT_FLD_DATAENTRYPOS))
            ' The track 2 digit at the data entry position selects a swipe check field: digit d
            ' reads field d + 1. Example: position 20 with '3' as the 21st character reads field
            ' 4, and a value of 8 there adds PC_CHANGECARDTYPE.
            nSwipeCheck = ConvertToInt(Mid(oTxInfo.strTrack2Data, nSwipeCheck + 1, 1))

            'Append swipe check to checks bitmap
            nFlagPos = ConvertToInt(oSwipeChecksRec.GetSwipeCheckField(CType(nSwipeCheck + 1, TPrFuelCfgReader.PRFUEL_SWIPECHECKFIELDS)))

            ' Or only adds bits, so a swipe check can switch checks on but never off. The base
            ' bitmap is read with CInt, so a non-numeric checks field raises an exception that the
            ' Catch turns into result 1.
            lFuelChecksBitmap = lFuelChecksBitmap Or nFlagPos
            AppendSwipeChecksToFuelChecks = 0 'True

        Catch ex As Exception
            m_strErrorMessage = "TPrFuelCardChecks.AppendSwipechecksToFuelChecks() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR

            AppendSwipeChecksToFuelChecks = 1 'False
        End Try


    End Function

#End Region

#Region "Specific checks"

    '----------------------------------------------------------------------------------------------------
    ' private function to do BP card checks
    '
    ' Returns  0 if Sucessful
    '          1 if not
    '----------------------------------------------------------------------------------------------------
    Private Function BPCardChecks(ByRef oTxInfo As PRClientTransInfo) As Integer

        Try

            Dim strTemp As String


            BPCardChecks = 1 '  False If card invalid

            ' An empty PAN is rejected with code 2800 before any characters are taken from it.
            If oTxInfo.strPan = "" Then
                m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgidCardNotRecognised)
                m_lErrorCode = 2800
            Else

                If (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED) Then
                    ' For a swipe, the Luhn input is PAN characters 1 to 4 and 7 to 12 plus track
                    ' 2 character 25, 11 characters in all.
                    strTemp = Mid(oTxInfo.strPan, 1, 4) & Mid(oTxInfo.strPan, 7, 6) & Mid(oTxInfo.strTrack2Data, 25, 1)
                    If Luhn(strTemp) Then
                        ' This replaces Luhn's own message, which quotes the tested number, with
                        ' the plain card-not-recognised text.
                        m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgidCardNotRecognised)
                        m_lErrorCode = 2800
                    Else
                        ' On success the PAN is rebuilt from its first 4 characters, '00',
                        ' characters 7 to 12, characters 13 to 16 and track 2 character 25. The
                        ' later checks in the same call see this form.
                        oTxInfo.strPan = Mid(oTxInfo.strPan, 1, 4) & "00" & Mid(oTxInfo.strPan, 7, 6) & Mid(oTxInfo.strPan, 13, 4) & Mid(oTxInfo.strTrack2Data, 25, 1)
                        BPCardChecks = 0
                    End If
                Else
                    ' Keyed entry runs the Luhn check on the first 11 characters of the PAN as
                    ' typed.
                    strTemp = Mid(oTxInfo.strPan, 1, 11)

                    If Luhn(strTemp) Then
                        m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgidCardNotRecognised)
                        m_lErrorCode = 2800
                    Else
                        ' The keyed PAN is rebuilt from characters 1 to 4, '00', characters 5 to
                        ' 10, characters 14 to 17 and character 11.
                        oTxInfo.strPan = Mid(oTxInfo.strPan, 1, 4) & "00" & Mid(oTxInfo.strPan, 5, 6) & Mid(oTxInfo.strPan, 14, 4) & Mid(oTxInfo.strPan, 11, 1)
                        BPCardChecks = 0
                    End If
                End If
            End If

        Catch ex As Exception
            m_strErrorMessage = "TPrFuelCardChecks.BPcardChecks() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR

            BPCardChecks = 1 'False
        End Try

    End Function

    '----------------------------------------------------------------------------------------------------
    ' private function to apply Luhns algorithm to card number
    '
    ' in: strCardNumber - the card number to be checked
    '
    ' Returns  0 if Sucessful - Luhn check OK
    '          1 If not
    '----------------------------------------------------------------------------------------------------
    Private Function Luhn(ByVal strCardNumber As String) As Integer

        Try

            Dim lIndex As Integer
            Dim iMulti As Short
            Dim iLuhn As Integer
            Dim iCardLen As Integer
            Dim iCheckDigit As Short
            Dim iCardNumber() As Short

            Luhn = 1 'False

            'Number of digits in card no entered
            iCardLen = Len(strCardNumber)

            ' Working storage for the weighted digits. Only indices 0 to length - 2 are written,
            ' because the check digit itself is excluded from the sum.
            ReDim iCardNumber(iCardLen)

            'Checkdigit last digit and also works if card number is one byte
            iCheckDigit = CShort(Mid(strCardNumber, iCardLen, 1))

            'Multiplier toggles between 2 and 1
            iMulti = 1
            ' iMulti starts at 1 and is toggled before use, so the digit next to the check digit
            ' is doubled, the one before it is not, and the pattern alternates leftward.
            iLuhn = 0

            'Ignore last digit (=Checkdigit)
            For lIndex = iCardLen - 1 To 1 Step -1

                'Toggles the multiplier between 1 and 2
                iMulti = 3 - iMulti

                'Get the next digit
                iCardNumber(lIndex - 1) = CShort(Mid(strCardNumber, lIndex, 1))

                'double and reduce to single digit
                iCardNumber(lIndex - 1) *= iMulti
                ' A doubled digit of 10 to 18 contributes 1 plus its last digit, which is the sum
                ' of its two digits. For example, 7 doubled is 14 and adds 1 + 4 = 5.
                If iCardNumber(lIndex - 1) > 9 Then
                    'Strip out the high digit and add to the total
                    iLuhn = iLuhn + 1 + iCardNumber(lIndex - 1) Mod 10
                Else
                    'Add single digit to the total
                    iLuhn = iLuhn + iCardNumber(lIndex - 1)
                End If
            Next lIndex

            'Check digit ok
            If (iCheckDigit = 0) And (iLuhn Mod 10 = 0) Then
                ' The first branch covers a sum ending in 0, where 10 - 0 = 10 can never equal a
                ' single check digit. Example: '59' doubles 5 to 10, adds 1, and 10 - 1 = 9
                ' matches; '18' sums 2, and 10 - 2 = 8 matches.
                Luhn = 0 '   True
                'Check digit ok
            ElseIf (10 - (iLuhn Mod 10) = (iCheckDigit)) Then
                Luhn = 0 '   True
            Else
                ' The tested number is quoted in the message so the log shows which digits failed.
                m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgidCardNotRecognised) & " '" & strCardNumber & "'"
                m_lErrorCode = 2800
            End If

        Catch ex As Exception
            ' A non-digit character makes CShort throw, which this handler turns into result 1
            ' with the trapped-error code.
            m_strErrorMessage = "TPrFuelCardChecks.Luhn() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR

            Luhn = 1 'False
        End Try

    End Function

    '----------------------------------------------------------------------------------------------------
    ' private function to local account check
    '
    ' In: oFuelCardTypeRec - a reader object pointed to the fuel card type record if local account check
    '                        required. Otherwise nothing
    ' InOut: oTxInfo - reference to client transaction info
    '
    ' Returns  0 if Sucessful account number OK
    '          1 if not
    '----------------------------------------------------------------------------------------------------
    Private Function CheckAccountCode(ByRef oFuelCardTypeRec As TPrFuelCfgReader, _
                                      ByRef oTxInfo As PRClientTransInfo) As Integer

        Try

            Dim oAccountCodes As TPrFuelCfgReader
            Dim bEndOfFile As Boolean
            Dim bAccountOK As Boolean
            Dim lAccountLength As Integer = 0
            Dim strAccountCode As String = ""

            CheckAccountCode = 1 'False

            'Read fuel card type record for position in card's bitmap of field containing account code
            If ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField _
                            (TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.
                                 PRFFUEL_FCT_FLD_ACCOUNTCODEPOS)) > 0 Then


                'Open accountcodes file
                oAccountCodes = New TPrFuelCfgReader
                If oAccountCodes.OpenFile(m_strConfigFilePath, TPrFuelCfgReader.PRFUEL_CONFIGFILES.
                                              PRFUEL_CF_ACCOUNTCODE) Then
                    m_strErrorMessage = oAccountCodes.strErrorMessage
                    m_lErrorCode = oAccountCodes.lErrorCode
                Else
                    bEndOfFile = False
                    bAccountOK = False

                    'Check account code
                    While ((Not bEndOfFile) And (Not bAccountOK))
                        ' The account file is scanned in order until a code matches the PAN.
                        ' Reaching the end without a match, or meeting an empty code record, fails
                        ' with ERRNO_FUELCHECK_INVALIDACCOUNTCODE.
                        Select Case oAccountCodes.GetNextRecord()
                            Case 1
                                m_strErrorMessage = oAccountCodes.strErrorMessage
                                m_lErrorCode = oAccountCodes.lErrorCode
                                bEndOfFile = True

                            Case -1
                                m_strErrorMessage = "Invalid account code"
                                m_lErrorCode = ERRNO_FUELCHECK_INVALIDACCOUNTCODE
                                bEndOfFile = True

                            Case Else

                                strAccountCode = oAccountCodes.GetAccountCodeField(TPrFuelCfgReader.PRFUEL_ACCOUNTCODE.
                                                                                        PRFUEL_AC_FLD_ACCOUNTCODE)
                                lAccountLength = Len(strAccountCode)
                                If lAccountLength = 0 Then
                                    m_strErrorMessage = "Invalid account code"
                                    m_lErrorCode = ERRNO_FUELCHECK_INVALIDACCOUNTCODE
                                    bEndOfFile = True
                                Else
                                    ' Each account code is compared, after ConvertToInt on both
                                    ' sides, with as many PAN characters as the code has, taken
                                    ' after the zero-based position. Example: position 6 and code
                                    ' '0042' compare PAN characters 7 to 10.
                                    If ConvertToInt(strAccountCode) = ConvertToInt(Mid(oTxInfo.strPan, ConvertToInt _
                                                (oFuelCardTypeRec.
                                                    GetFuelCardTypeField _
                                                    (TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.
                                                         PRFFUEL_FCT_FLD_ACCOUNTCODEPOS)) _
                                                + 1, lAccountLength)) Then
                                        bAccountOK = True
                                    End If
                                End If
                        End Select
                    End While

                    oAccountCodes.CloseFile()
                    oAccountCodes = Nothing

                    CheckAccountCode = IIf(bAccountOK, 0, 1)
                End If
            Else
                ' With no account code position configured the card passes without opening the
                ' file.
                CheckAccountCode = 0 'True
            End If

        Catch ex As Exception
            m_strErrorMessage = "TPrFuelCardChecks.CheckAccountCode() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR

            CheckAccountCode = 1 'False
        End Try

    End Function

    ''' <summary>
    ''' Public overload that checks an account code the caller has already extracted against the
    ''' same account codes file, without a fuel card type record. It sets m_strConfigFilePath
    ''' itself, so it can be called on its own. Each file code goes through ConvertToInt and is
    ''' compared with strAccountCodeFromCard by Option Strict Off's implicit conversion, and the
    ''' first match returns 0.
    ''' </summary>
    Public Function CheckAccountCode(ByVal strConfigFilePath As String, ByVal strAccountCodeFromCard As String) As Integer

        Try

            Dim oAccountCodes As TPrFuelCfgReader
            Dim bEndOfFile As Boolean
            Dim bAccountOK As Boolean
            Dim strAccountCode As String = ""

            CheckAccountCode = 1 'False

            m_strConfigFilePath = FileSystem.ParsePath(strConfigFilePath)

            'Open accountcodes file
            oAccountCodes = New TPrFuelCfgReader
            If oAccountCodes.OpenFile(m_strConfigFilePath, TPrFuelCfgReader.PRFUEL_CONFIGFILES.
                                          PRFUEL_CF_ACCOUNTCODE) Then
                m_strErrorMessage = oAccountCodes.strErrorMessage
                m_lErrorCode = oAccountCodes.lErrorCode
            Else
                bEndOfFile = False
                bAccountOK = False

                'Check account code
                While ((Not bEndOfFile) And (Not bAccountOK))
                    Select Case oAccountCodes.GetNextRecord()
                        Case 1
                            m_strErrorMessage = oAccountCodes.strErrorMessage
                            m_lErrorCode = oAccountCodes.lErrorCode
                            bEndOfFile = True

                        Case -1
                            m_strErrorMessage = "Invalid account code"
                            m_lErrorCode = ERRNO_FUELCHECK_INVALIDACCOUNTCODE
                            bEndOfFile = True

                        Case Else

                            strAccountCode = oAccountCodes.GetAccountCodeField(TPrFuelCfgReader.PRFUEL_ACCOUNTCODE.
                                                                                    PRFUEL_AC_FLD_ACCOUNTCODE)
                            If strAccountCode.Length = 0 Then
                                m_strErrorMessage = "Invalid account code"
                                m_lErrorCode = ERRNO_FUELCHECK_INVALIDACCOUNTCODE
                                bEndOfFile = True
                            Else
                                If ConvertToInt(strAccountCode) = strAccountCodeFromCard Then
                                    bAccountOK = True
                                End If
                            End If
                    End Select
                End While

                oAccountCodes.CloseFile()
            End If

            oAccountCodes = Nothing
            CheckAccountCode = IIf(bAccountOK, 0, 1)

        Catch ex As Exception
            m_strErrorMessage = "TPrFuelCardChecks.CheckAccountCode() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR

            CheckAccountCode = 1 'False
        End Try

    End Function

    '----------------------------------------------------------------------------------------------------
    ' private function to check the country code
    '
    ' In:  oFuelCardTypeRec - a reader object pointed to the fuel card type record if country code
    '                        required. Otherwise nothing
    '      oTxInfo - reference to client transaction info
    '
    ' Returns  0 if Sucessful country code OK
    '          1 if not
    '----------------------------------------------------------------------------------------------------
    Private Function CheckCountryCode(ByRef oFuelCardTypeRec As TPrFuelCfgReader, _
                                      ByRef oTxInfo As PRClientTransInfo) As Integer

        Dim iCountryCode As Short
        Dim oCountryCode As TPrFuelCfgReader
        Dim bEndOfFile As Boolean
        Dim bFoundCountry As Boolean
        Dim bUseIntDesignator As Boolean
        Dim iInterNumber As Integer = 0

        Try

            CheckCountryCode = 1 'False

            'Check where in the PAN the country code should appear then extract the code
            If (ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField(TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.
                                                                       PRFFUEL_FCT_FLD_COUNTRYCODEPOS)) > 0) And
                (ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField(TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.
                                                                        PRFFUEL_FCT_FLD_INTERCHANGEPOS)) > 0) Then
                ' The two PAN characters after the zero-based country code position form the code.
                ' Position 4, for example, reads characters 5 and 6, and '07' becomes 7 before
                ' being matched against each country record.
                iCountryCode = CShort(ConvertToInt _
                    (Mid _
                    (oTxInfo.strPan, ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField(TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_COUNTRYCODEPOS)) + 1, 2)))

                'Open countrycode file and seek code
                oCountryCode = New TPrFuelCfgReader

                bEndOfFile = False
                bFoundCountry = False
                If oCountryCode.OpenFile(m_strConfigFilePath, TPrFuelCfgReader.PRFUEL_CONFIGFILES.
                                             PRFUEL_CF_COUNTRYCODE) Then
                    m_strErrorMessage = oCountryCode.strErrorMessage
                    m_lErrorCode = oCountryCode.lErrorCode
                Else
                    'Search the country code file
                    While ((Not bEndOfFile) And (Not bFoundCountry))
                        Select Case oCountryCode.GetNextRecord()
                            Case 1
                                m_strErrorMessage = oCountryCode.strErrorMessage
                                m_lErrorCode = oCountryCode.lErrorCode
                                bEndOfFile = True

                            Case -1
                                m_strErrorMessage = "Invalid country code"
                                m_lErrorCode = ERRNO_FUELCHECK_INVALIDCOUNTRYCODE
                                bEndOfFile = True

                            Case Else
                                If iCountryCode = ConvertToInt(oCountryCode.
                                                                   GetCountryCodeField _
                                                                   (TPrFuelCfgReader.PRFUEL_COUNTRYCODE.PRFUEL_CC_FLD_COUNTRYCODE)) Then
                                    ' The matching record's use-international-designator field
                                    ' counts as set only when it equals 1.
                                    bUseIntDesignator =
                                        IIf(
                                            ConvertToInt(oCountryCode.
                                                             GetCountryCodeField _
                                                             (TPrFuelCfgReader.PRFUEL_COUNTRYCODE.
                                                                  PRFUEL_CC_FLD_USEINTDESIGNATOR)) = 1, True, False)
                                    bFoundCountry = True
                                End If
                        End Select
                    End While

                    ' When the country is not found, the result stays 1, carrying the file error
                    ' or the invalid country message set during the search.
                    If bFoundCountry Then
                        'Check for the correct type of card has been swiped
                        If oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED Then
                            iInterNumber =
                                ConvertToInt _
                                    (Mid _
                                    (oTxInfo.strTrack2Data, ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField(TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_INTERCHANGEPOS)) + 1, 1))

                            ' For swiped cards the interchange digit on track 2 decides. With the
                            ' designator flag only 1 or 2 is accepted; without it 1, 2, 5 or 6
                            ' are. A 5 therefore passes only for a country whose flag is not 1.
                            If bUseIntDesignator Then
                                If (iInterNumber = 1) Or (iInterNumber = 2) Then
                                    CheckCountryCode = 0 '  True
                                Else
                                    m_strErrorMessage = "Invalid country code"
                                    m_lErrorCode = ERRNO_FUELCHECK_INVALIDCOUNTRYCODE
                                End If
                            Else
                                If (iInterNumber = 1) Or (iInterNumber = 2) Or (iInterNumber = 5) Or (iInterNumber = 6) Then
                                    CheckCountryCode = 0 ' True
                                Else
                                    m_strErrorMessage = "Invalid country code"
                                    m_lErrorCode = ERRNO_FUELCHECK_INVALIDCOUNTRYCODE
                                End If
                            End If
                        Else
                            ' Keyed and dipped cards have no track 2 digit, so with the designator
                            ' flag the transaction must be marked as an international card.
                            ' Without the flag they pass.
                            If bUseIntDesignator Then
                                If oTxInfo.lInternationalCard = PRClientTransInfo.PRTRANSINFO_INTERNATIONALCARD.
                                        PRTRANSINFO_IC_INTERNATIONAL Then
                                    CheckCountryCode = 0 '  True
                                Else
                                    m_strErrorMessage = "Invalid country code"
                                    m_lErrorCode = ERRNO_FUELCHECK_INVALIDCOUNTRYCODE
                                End If
                            Else
                                CheckCountryCode = 0 'True
                            End If
                        End If
                    End If
                    oCountryCode.CloseFile()
                    oCountryCode = Nothing
                End If
            Else
                ' When either the country code position or the interchange position is not
                ' configured, the check passes without reading the country file.
                CheckCountryCode = 0 'True
            End If

        Catch ex As Exception
            m_strErrorMessage = "TPrFuelCardchecks.CheckCountryCode() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR

            CheckCountryCode = 1 'False
        End Try

    End Function

    '----------------------------------------------------------------------------------------------------
    ' private function to check interchange designator (1 or 2) on card matches the from card type file
    '
    ' In:   oFuelCardTypeRec - a reader object pointed to the fuel card type record
    '       oTxInfo - reference to client transaction info
    '
    ' Returns  0 if Sucessful interchange designator OK
    '          1 if not
    '----------------------------------------------------------------------------------------------------
    Private Function CheckInterChangeDesignator(ByRef oFuelCardTypeRec As TPrFuelCfgReader, _
                                                ByRef oTxInfo As PRClientTransInfo) As Integer

        Try

            CheckInterChangeDesignator = 1 'False

            'Check where in the PAN the interchange designator should appear then extract the value
            If ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField(TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.
                                                                      PRFFUEL_FCT_FLD_INTERCHANGEPOS)) > 0 Then
                'Check for the correct type of card has been swiped
                If oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED Then
                    ' The character must be '1' or '2'. Any other character, or none when track 2
                    ' is too short, fails with the invalid country code error shared with
                    ' CheckCountryCode.
                    If Mid(oTxInfo.strTrack2Data,
                           ConvertToInt _
                           (oFuelCardTypeRec.GetFuelCardTypeField _
                            (TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_INTERCHANGEPOS)) + 1, 1) = "1" _
                           Or
                           Mid(oTxInfo.strTrack2Data,
                               ConvertToInt _
                               (oFuelCardTypeRec.GetFuelCardTypeField _
                                (TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.
                                     PRFFUEL_FCT_FLD_INTERCHANGEPOS)) + 1, 1) = "2" Then
                        CheckInterChangeDesignator = 0 '   True
                    Else
                        m_strErrorMessage = "Invalid country code"
                        m_lErrorCode = ERRNO_FUELCHECK_INVALIDCOUNTRYCODE
                    End If
                Else
                    ' Entries without track 2 pass only when the transaction is marked as an
                    ' international card.
                    If oTxInfo.lInternationalCard = PRClientTransInfo.PRTRANSINFO_INTERNATIONALCARD.
                            PRTRANSINFO_IC_INTERNATIONAL Then
                        CheckInterChangeDesignator = 0 '   True
                    Else
                        m_strErrorMessage = "Invalid country code"
                        m_lErrorCode = ERRNO_FUELCHECK_INVALIDCOUNTRYCODE
                    End If
                End If
            Else
                CheckInterChangeDesignator = 0 '   True
            End If

        Catch ex As Exception
            m_strErrorMessage = "TPrFuelCardChecks.CheckInterChangeDesignator() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR

            CheckInterChangeDesignator = 1 'False
        End Try

    End Function

    '----------------------------------------------------------------------------------------------------
    ' private function to see if a pin is required on this card
    '
    ' In: oFuelCardTypeRec - a reader object pointed to the fuel card type record
    '     lFuelChecksBitmap - bitmap defining fuel card checks required
    '
    ' InOut:    oTxInfo - reference to client transaction info
    '
    ' Returns:   0 if successful
    '           1 if not
    '----------------------------------------------------------------------------------------------------
    Private Function GetPin(ByRef oFuelCardTypeRec As TPrFuelCfgReader, ByVal lFuelChecksBitmap As Integer, _
                            ByRef oTxInfo As PRClientTransInfo) As Integer

        Try

            Dim lPosition As Integer
            Dim bPinRequired As Boolean

            GetPin = 1 'False

            bPinRequired = False

            ' Swiped cards decide from a flag digit on track 2 at the configured position, where 0
            ' disables the test. Other entry methods decide from PC_MAXOLPINCARD or
            ' PC_PETROLPINCARD, the same tests the enquiry stage uses to set its PIN bits.
            If oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED Then
                lPosition = ConvertToInt _
                    (oFuelCardTypeRec.GetFuelCardTypeField _
                    (TPrFuelCfgReader.PRFUEL_FUELCARDTYPEFIELDS.PRFFUEL_FCT_FLD_PINCHECKPOS))
                If lPosition > 0 Then
                    If ConvertToInt(Mid(oTxInfo.strTrack2Data, lPosition + 1, 1)) > 0 Then
                        bPinRequired = True
                    End If
                End If
            Else
                If (lFuelChecksBitmap And PC_MAXOLPINCARD) Or _
                        (lFuelChecksBitmap And PC_PETROLPINCARD) Then
                    bPinRequired = True
                End If
            End If

            'Do pin entry processing
            If bPinRequired Then
                Dim oPin As New TPrFuelPin
                ' A non-zero return from the PIN request means failure, and its error is copied.
                ' Only on success are the PIN flags set, with bypass allowed when
                ' PC_PETROLPINBYPASS is in the bitmap.
                If oPin.GetPin(oTxInfo, TPrFuelPin.PRPIN_ALGORITHM.PRPIN_AL_MAXOL) Then
                    m_strErrorMessage = oPin.strErrorMessage
                    m_lErrorCode = oPin.lErrorCode
                Else
                    m_bPinRequired = True
                    m_bPinBypassAllowed = VB.IIf(lFuelChecksBitmap And PC_PETROLPINBYPASS, True, False)
                    GetPin = 0
                End If

            Else
                GetPin = 0
            End If

        Catch ex As Exception
            m_strErrorMessage = "TPrFuelCardChecks.GetPin() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR

            GetPin = 1 'False
        End Try

    End Function

    '----------------------------------------------------------------------------------------------------
    ' private function to carry out standard card checks
    '
    ' In: oCardTypeRec - a reader object pointed to the card type record
    '     oFuelCardTypeRec - a reader object pointed to the fuel card type record
    '     oSchemeRec - a reader object pointed to the card schemerecord
    '      bCardEnquiryStage - Are we carrying checks out at enquiry stage?
    '
    ' InOut:    oTxInfo - reference to client transaction info
    '
    ' Returns:   0 if Successful
    '           1 if not
    '----------------------------------------------------------------------------------------------------
    Private Function DoStandardCardChecks(ByRef oCardTypeRec As TPrFuelCfgReader, _
                                          ByRef oFuelCardTypeRec As TPrFuelCfgReader, _
                                          ByRef oSchemeRec As TPrFuelCfgReader, ByRef oTxInfo As PRClientTransInfo, _
                                          ByVal bCardEnquiryStage As Boolean) As Integer


        Try

            Dim bNoCardType As Boolean

            DoStandardCardChecks = 1 'False

            bNoCardType = False
            'Check if mail order onluy transactions allowed with this card scheme
            If oTxInfo.lTransactionMode = PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_MAILORDER And ConvertToInt(oSchemeRec.GetCardSchemeField(TPrFuelCfgReader.PRFUEL_CARDSCHEME.
                                                                                                                                                               PRFUEL_CS_FLD_MAILORDER)) = 0 Then
                ' Scheme permissions come first. A mail order transaction needs the scheme's mail
                ' order field to be non-zero, and keyed entry needs its keyed entry field to be
                ' non-zero; either failure returns 1 before any card check.
                m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgidNoMailOrderCode)
                m_lErrorCode = 14700
            ElseIf oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED And ConvertToInt(oSchemeRec.GetCardSchemeField(TPrFuelCfgReader.PRFUEL_CARDSCHEME.
                                                                                                                                                               PRFUEL_CS_FLD_KEYEDENTRY)) = 0 Then
                m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgidKeyedEntryNotAllowed)
                m_lErrorCode = 14400
            Else
                'Carry out a Luhn check if necessary
                If ConvertToInt(oCardTypeRec.GetCardTypeField(TPrFuelCfgReader.PRFUEL_CARDTYPEFIELDS.
                                                                  PRFULE_CT_FLD_CHECKS)) And SC_LUHNDIGIT Then
                    ' The Luhn check uses the full PAN. A failure keeps the result at 1 and skips
                    ' the expiry test.
                    If Luhn(oTxInfo.strPan) Then
                        bNoCardType = True
                    End If
                End If
                'Check expiry date if necessary
                If Not bNoCardType Then
                    If ConvertToInt(oCardTypeRec.GetCardTypeField(TPrFuelCfgReader.PRFUEL_CARDTYPEFIELDS.
                                                                      PRFULE_CT_FLD_CHECKS)) And SC_EXPIRYDATE Then
                        ' At the enquiry stage only swiped cards have their expiry checked. With
                        ' bCardEnquiryStage False every entry method would be checked.
                        If (bCardEnquiryStage And oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.
                            PRTRANSINFO_DE_SWIPED) Or (Not bCardEnquiryStage) Then
                            ' Only a four-character expiry date is accepted here, although
                            ' ExpiryDate itself also handles six characters.
                            If Len(oTxInfo.strExpiryDate) <> 4 Then
                                m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.
                                                                                               MessageStrings.
                                                                                               msgidExpiryDateInvalid)
                                m_lErrorCode = 2900
                            Else
                                ' When PC_SWAPEXPIRYDATE is set, the two halves are swapped before
                                ' validation, turning a card that stores month then year into the
                                ' year-then-month order ExpiryDate expects.
                                If ConvertToInt(oFuelCardTypeRec.GetFuelCardTypeField(TPrFuelCfgReader.
                                                                                          PRFUEL_FUELCARDTYPEFIELDS.
                                                                                          PRFFUEL_FCT_FLD_CHECKS)) And
                                    PC_SWAPEXPIRYDATE Then _
                                                oTxInfo.strExpiryDate = Mid(oTxInfo.strExpiryDate, 3, 2) &
                                                                        Mid(oTxInfo.strExpiryDate, 1, 2)
                                ' When the expiry test runs, its result becomes the result of the
                                ' whole function.
                                DoStandardCardChecks = ExpiryDate(oTxInfo.strExpiryDate)
                            End If
                        Else
                            DoStandardCardChecks = 0 ' True
                        End If
                    Else
                        DoStandardCardChecks = 0 ' True
                    End If
                End If
            End If

        Catch ex As Exception
            m_strErrorMessage = "TPrFuelCardChecks.DoStandardCardChecks() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR

            DoStandardCardChecks = 1 ' False
        End Try

    End Function

    '----------------------------------------------------------------------------------------------------
    '   ExpiryDate
    'Purpose: Validates a yymm(dd) format string.
    '
    'Accepts: strDateString as String containing a card expiry date
    '         in the format yymm or yymmdd
    'where:   yy is 00 to 99
    '         mm is 01 to 12
    '         dd is 01 to 31
    'Returns: 0 if valid else
    '         1 if invalid
    'Note:    Ensures current day is not exceeded by the expiry date
    '----------------------------------------------------------------------------------------------------

    Private Function ExpiryDate(ByVal strExpiryDate As String) As Integer
        Dim lDay As Short
        Dim lMonth As Short
        Dim lYear As Short
        Dim dtExpDate As Date

        Try
            ExpiryDate = 1 'False

            ' Lengths other than 4 and 6 fail at once, before any characters are converted.
            If Not (Len(strExpiryDate) = 4) And Not (Len(strExpiryDate) = 6) Then
                m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.
                                                                               msgidExpiryDateInvalid)
                m_lErrorCode = 2900

            Else

                ' Non-digit characters make CShort throw, which the Catch reports as a trapped
                ' error with result 1.
                lYear = CShort(Mid(strExpiryDate, 1, 2))
                lMonth = CShort(Mid(strExpiryDate, 3, 2))
                'Default to first day of month. (Ensures correct handling of
                'current month end date and subsequent incrementing)
                lDay = 1
                'Get day if strDateString format yymmdd
                If Len(strExpiryDate) = 6 Then _
                    lDay = _
                    CShort(Mid(strExpiryDate, 5, 2))

                'Adjust year value to the four digit value
                If lYear <= 60 Then
                    ' Two-digit years up to 60 are placed in the 2000s and higher ones in the
                    ' 1900s, so 60 becomes 2060 and 61 becomes 1961.
                    lYear = 2000 + lYear
                Else
                    lYear = 1900 + lYear
                End If

                'Convert date string to date value
                dtExpDate = DateSerial(lYear, lMonth, lDay)

                'Check day, month and year still in valid range
                If Year(dtExpDate) < Year(Today) Then
                    ' Year and month are compared with today first, so a four-character date stays
                    ' valid to the end of its month. DateSerial carries out-of-range parts
                    ' forward, so a month of 13 is read as January of the following year.
                    m_strErrorMessage = _
                        LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgidExpiryDateInvalid)
                    m_lErrorCode = 2900

                ElseIf Year(dtExpDate) = Year(Today) And
                      Month(dtExpDate) < Month(Today) Then
                    m_strErrorMessage = _
                        LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgidExpiryDateInvalid)
                    m_lErrorCode = 2900

                ElseIf Len(strExpiryDate) = 6 Then
                    ' Only a six-character date is compared to the day, and an expiry equal to
                    ' today still passes.
                    If dtExpDate < Today Then
                        m_strErrorMessage = _
                            LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.
                                                                       msgidExpiryDateInvalid)
                        m_lErrorCode = 2900
                    Else
                        ExpiryDate = 0 ' True
                    End If
                Else
                    ExpiryDate = 0 ' True
                End If
            End If

        Catch ex As Exception
            m_strErrorMessage = "TPRCardChecks.ExpiryDate() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            ExpiryDate = 1 'False
        End Try
    End Function

    '----------------------------------------------------------------------------------------------------
    ' private function to get the allowed products for the card
    '
    ' In:   lFuelCardTypeId - fuel card type id
    '       lBitMap - product type bitmap
    '       strCardBitmap - Bitmap as a string
    '
    ' Out:  stProductCodes - Structure containing allowed product codes
    '       lProductCodes - Number of product codes returned
    '
    ' Returns  0 if Sucessful
    '          1 if not
    '----------------------------------------------------------------------------------------------------
    Private Function GetAllowedProductsFromCard(ByVal lFuelCardTypeId As Integer, ByVal lBitMap As Integer, ByVal strCardBitmap As String, _
                                                ByRef stProductCodes() As FUEL_PRODUCTCODES, ByRef lProductCodes As Integer) As Integer


        Try

            Dim oSchemeProducts As TPrFuelCfgReader
            Dim oProducts As TPrFuelCfgReader
            Dim bEndOfFile As Boolean
            Dim bFoundField As Boolean
            Dim bEndOfLoop As Boolean
            Dim lCount1 As Integer
            Dim strProductCode As String
            Dim nResult As Integer

            GetAllowedProductsFromCard = 1 'False

            oSchemeProducts = New TPrFuelCfgReader
            oProducts = New TPrFuelCfgReader

            ' Scans the scheme products file for records of this fuel card type. Each record
            ' either tests a bitmap bit or needs an exact digit on the card, and on a hit adds the
            ' product codes it lists.
            If oSchemeProducts.OpenFile(m_strConfigFilePath, TPrFuelCfgReader.PRFUEL_CONFIGFILES.PRFUEL_CF_PRODUCTS) Then
                m_strErrorMessage = oSchemeProducts.strErrorMessage
                m_lErrorCode = oSchemeProducts.lErrorCode
            Else
                bEndOfFile = False
                bFoundField = False
                bEndOfLoop = False
                'Search the scheme products file
                While ((Not bEndOfFile) And (Not bEndOfLoop))
                    nResult = oSchemeProducts.GetNextRecord()
                    If nResult = -1 Then
                        ' Both the end of the file and a read error end the scan. The result set
                        ' after the loop is 0 in either case, with any read error left in the
                        ' error properties.
                        bEndOfFile = True
                    ElseIf nResult = 1 Then
                        m_strErrorMessage = oSchemeProducts.strErrorMessage
                        m_lErrorCode = oSchemeProducts.lErrorCode
                        bEndOfFile = True
                    Else
                        If ConvertToInt(oSchemeProducts.GetProductsField(TPrFuelCfgReader.PRFUEL_PRODUCTS.PRFUEL_PR_FLD_CARDTYPEID)) = lFuelCardTypeId Then
                            If ConvertToInt(oSchemeProducts.GetProductsField(TPrFuelCfgReader.PRFUEL_PRODUCTS.PRFUEL_PR_FLD_USEBITMAP)) > 0 Then
                                ' With the use-bitmap field above 0, the card digit at the
                                ' record's bitmap position is ANDed with the record's bitmap
                                ' value. Example: restriction '31000', position 0 and bitmap 2
                                ' give 3 And 2 = 2, a hit; bitmap 4 gives 0, no hit.
                                If (ConvertToInt _
                                 (Mid(strCardBitmap,
                                      ConvertToInt _
                                          (oSchemeProducts.GetProductsField _
                                           (TPrFuelCfgReader.PRFUEL_PRODUCTS.PRFUEL_PR_FLD_BITMAPPOS)) + 1, 1)) _
                                                     And
                                                     ConvertToInt(oSchemeProducts.GetProductsField _
                                                                      (TPrFuelCfgReader.PRFUEL_PRODUCTS.
                                                                           PRFUEL_PR_FLD_BITMAP))) <> 0 Then


                                    'Check each field for a code and append to products
                                    lCount1 = 0
                                    ' bEndOfFile is reset for the inner loop, which stops at the
                                    ' first empty product field. The outer scan then carries on
                                    ' with the next scheme products record.
                                    bEndOfFile = False
                                    bFoundField = False
                                    While (Not bEndOfFile) And (Not bFoundField)
                                        ' Product codes sit in consecutive fields from field index
                                        ' 4 onward, one code per field.
                                        strProductCode = _
                                            oSchemeProducts.GetProductsField _
                                                (CType((4 + lCount1), TPrFuelCfgReader.PRFUEL_PRODUCTS))
                                        If strProductCode = "" Then
                                            bFoundField = True
                                        Else
                                            'If valid product code record discover whether we already have the product code code then ...
                                            If FindProductCodeRecord(oProducts, strProductCode) = 0 Then
                                                'Check product type is correct
                                                If lBitMap And ConvertToInt _
                                                    (oProducts.GetProductCodeField _
                                                    (TPrFuelCfgReader.
                                                         PRFUEL_PRODUCTCODE.PRFUEL_PC_FLD_TYPE)) Then
                                                    ' Flag set when the product code is already in our collection of allowed products
                                                    Dim bProductCodeAbsent As Boolean = False
                                                    ' The flag becomes True when the code is already in
                                                    ' the list, so a product named by several scheme
                                                    ' records, or already added from the configuration
                                                    ' mask, is listed once.
                                                    Dim i As Integer = 0
                                                    ' For all the product codes we already know are allowed ...
                                                    While i < lProductCodes And Not bProductCodeAbsent
                                                        '     ... test the current collected product against our already 
                                                        '         established collection of allowed products
                                                        If stProductCodes(i).lCode = _
                                                                ConvertToInt _
                                                                    (oProducts.
                                                                         GetProductCodeField _
                                                                         (TPrFuelCfgReader.
                                                                              PRFUEL_PRODUCTCODE.PRFUEL_PC_FLD_PRODUCTCODE)) Then
                                                            'If the collected product is already in our collection, then set the flag to true
                                                            bProductCodeAbsent = True
                                                        End If
                                                        i = i + 1
                                                    End While
                                                    ' If the collected product is not amongst the already established collection
                                                    ' of allowed products, then add it to our collection of allowed products
                                                    If Not bProductCodeAbsent Then
                                                        ' New products are appended at index lProductCodes,
                                                        ' after any already collected, and only when their
                                                        ' type shares a bit with lBitMap.
                                                        ReDim Preserve stProductCodes(lProductCodes)
                                                        'Add product
                                                        stProductCodes(lProductCodes).lCode =
                                                            ConvertToInt(oProducts.GetProductCodeField _
                                                                             (TPrFuelCfgReader.PRFUEL_PRODUCTCODE.
                                                                                  PRFUEL_PC_FLD_PRODUCTCODE))
                                                        stProductCodes(lProductCodes).strDescription =
                                                            oProducts.GetProductCodeField _
                                                                (TPrFuelCfgReader.PRFUEL_PRODUCTCODE.
                                                                     PRFUEL_PC_FLD_PRODUCTDESC)
                                                        stProductCodes(lProductCodes).lType =
                                                            ConvertToInt(oProducts.GetProductCodeField _
                                                                             (TPrFuelCfgReader.PRFUEL_PRODUCTCODE.
                                                                                  PRFUEL_PC_FLD_TYPE))
                                                        stProductCodes(lProductCodes).strValue =
                                                            oProducts.GetProductCodeField _
                                                                (TPrFuelCfgReader.PRFUEL_PRODUCTCODE.PRFUEL_PC_FLD_VALUE)
                                                        stProductCodes(lProductCodes).strRequestInfo =
                                                            oProducts.GetProductCodeField _
                                                                (TPrFuelCfgReader.PRFUEL_PRODUCTCODE.
                                                                     PRFUEL_PC_FLD_REQUESTINFO)
                                                        stProductCodes(lProductCodes).strPercentCheck =
                                                            oProducts.GetProductCodeField _
                                                                (TPrFuelCfgReader.PRFUEL_PRODUCTCODE.
                                                                     PRFUEL_PC_FLD_PRECENTCHECK)
                                                        stProductCodes(lProductCodes).bAllowed = True
                                                        lProductCodes = lProductCodes + 1
                                                    End If
                                                End If
                                            End If
                                        End If
                                        lCount1 = lCount1 + 1
                                    End While
                                End If
                            Else
                                ' Without the use-bitmap flag, the card digit must equal the
                                ' record's bitmap value exactly: digit 3 matches bitmap 3 only,
                                ' not 1 or 2.
                                If ConvertToInt(Mid(strCardBitmap,
                                                    ConvertToInt _
                                                        (oSchemeProducts.GetProductsField _
                                                         (TPrFuelCfgReader.PRFUEL_PRODUCTS.PRFUEL_PR_FLD_BITMAPPOS)) +
                                                    1, 1)) =
                                    ConvertToInt(oSchemeProducts.GetProductsField _
                                                     (TPrFuelCfgReader.PRFUEL_PRODUCTS.PRFUEL_PR_FLD_BITMAP)) Then
                                    'Check each field for a code and append to products
                                    lCount1 = 0
                                    bEndOfFile = False
                                    bFoundField = False
                                    ' From here, collecting codes, looking them up, removing
                                    ' duplicates and appending work exactly as in the bitmap
                                    ' branch above.
                                    While (Not bEndOfFile) And (Not bFoundField)
                                        strProductCode =
                                            oSchemeProducts.GetProductsField _
                                                (CType((4 + lCount1), TPrFuelCfgReader.PRFUEL_PRODUCTS))
                                        If strProductCode = "" Then
                                            bFoundField = True
                                        Else
                                            'If valid product code record discover whether we already have the product code code then ...
                                            If FindProductCodeRecord(oProducts, strProductCode) = 0 Then
                                                'Check product type is correct
                                                If lBitMap And ConvertToInt _
                                                    (oProducts.GetProductCodeField _
                                                    (TPrFuelCfgReader.
                                                         PRFUEL_PRODUCTCODE.PRFUEL_PC_FLD_TYPE)) Then
                                                    ' Flag set when the product code is already in our collection of allowed products
                                                    Dim bProductCodeAbsent As Boolean = False
                                                    Dim i As Integer = 0
                                                    ' For all the product codes we already know are allowed ...
                                                    While i < lProductCodes And Not bProductCodeAbsent
                                                        '     ... test the current collected product against our already 
                                                        '         established collection of allowed products
                                                        If stProductCodes(i).lCode =
                                                                ConvertToInt _
                                                                (oProducts.GetProductCodeField _
                                                                     (TPrFuelCfgReader.PRFUEL_PRODUCTCODE.
                                                                          PRFUEL_PC_FLD_PRODUCTCODE)) Then
                                                            'If the collected product is already in our collection, then set the flag to true
                                                            bProductCodeAbsent = True
                                                        End If
                                                        i = i + 1
                                                    End While
                                                    ' If the collected product is not amongst the already established collection
                                                    ' of allowed products, then add it to our collection of allowed products
                                                    If Not bProductCodeAbsent Then
                                                        ReDim Preserve stProductCodes(lProductCodes)
                                                        'Add product
                                                        stProductCodes(lProductCodes).lCode =
                                                            ConvertToInt(oProducts.GetProductCodeField _
                                                                             (TPrFuelCfgReader.PRFUEL_PRODUCTCODE.
                                                                                  PRFUEL_PC_FLD_PRODUCTCODE))
                                                        stProductCodes(lProductCodes).strDescription =
                                                            oProducts.GetProductCodeField _
                                                                (TPrFuelCfgReader.PRFUEL_PRODUCTCODE.
                                                                     PRFUEL_PC_FLD_PRODUCTDESC)
                                                        stProductCodes(lProductCodes).lType =
                                                            ConvertToInt(oProducts.GetProductCodeField _
                                                                             (TPrFuelCfgReader.PRFUEL_PRODUCTCODE.
                                                                                  PRFUEL_PC_FLD_TYPE))
                                                        stProductCodes(lProductCodes).strValue =
                                                            oProducts.GetProductCodeField _
                                                                (TPrFuelCfgReader.PRFUEL_PRODUCTCODE.PRFUEL_PC_FLD_VALUE)
                                                        stProductCodes(lProductCodes).strRequestInfo =
                                                            oProducts.GetProductCodeField _
                                                                (TPrFuelCfgReader.PRFUEL_PRODUCTCODE.
                                                                     PRFUEL_PC_FLD_REQUESTINFO)
                                                        stProductCodes(lProductCodes).strPercentCheck =
                                                            oProducts.GetProductCodeField _
                                                                (TPrFuelCfgReader.PRFUEL_PRODUCTCODE.
                                                                     PRFUEL_PC_FLD_PRECENTCHECK)
                                                        stProductCodes(lProductCodes).bAllowed = True
                                                        lProductCodes = lProductCodes + 1
                                                    End If
                                                End If
                                            End If
                                        End If
                                        lCount1 = lCount1 + 1
                                    End While
                                End If
                            End If
                        End If
                    End If
                End While
                oSchemeProducts.CloseFile()

                GetAllowedProductsFromCard = 0 ' True

            End If

        Catch ex As Exception
            m_strErrorMessage = "TPrFuelCardChecks.GetAllowedProductsFromCard() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GetAllowedProductsFromCard = 1 'False
        End Try

    End Function

    '----------------------------------------------------------------------------------------------------
    ' private function to product code record by searching the product code file - sets fr the position of the record in the product code file
    '
    ' In:       strProductCode - Product type to be got
    '
    ' Out:      oProductCode - a reader object pointed to the product code record
    '
    ' Returns  0 if Sucessful
    '          1 if not
    '----------------------------------------------------------------------------------------------------
    Private Function FindProductCodeRecord(ByRef oProductCode As TPrFuelCfgReader,
                                           ByVal strProductCode As String) As Integer
        Try

            Dim bEndOfFile As Boolean
            Dim bFoundRecord As Boolean

            FindProductCodeRecord = 1 ' False

            ' Each call reopens the product code file and scans from its first record, so every
            ' lookup costs one pass of the file. The caller then reads the matching record's
            ' fields from this reader.
            If oProductCode.OpenFile(m_strConfigFilePath, TPrFuelCfgReader.PRFUEL_CONFIGFILES.PRFUEL_CF_PRODUCTCODE) Then
                m_strErrorMessage = oProductCode.strErrorMessage
                m_lErrorCode = oProductCode.lErrorCode
            Else
                bEndOfFile = False
                bFoundRecord = False
                'Search the product code file
                While ((Not bEndOfFile) And (Not bFoundRecord))
                    Select Case oProductCode.GetNextRecord()
                        Case 1
                            m_strErrorMessage = oProductCode.strErrorMessage
                            m_lErrorCode = oProductCode.lErrorCode
                            bEndOfFile = True

                        Case -1
                            bEndOfFile = True

                        Case Else
                            ' Codes are compared as strings here, so '07' and '7' do not match,
                            ' although other routines in this class compare codes numerically.
                            If oProductCode.GetProductCodeField _
                                        (TPrFuelCfgReader.PRFUEL_PRODUCTCODE.
                                             PRFUEL_PC_FLD_PRODUCTCODE) = strProductCode Then
                                bFoundRecord = True
                            End If
                    End Select
                End While

                oProductCode.CloseFile()

                ' A missing code and a read error both give 1. Callers treat that the same and
                ' skip the product.
                FindProductCodeRecord = IIf(bFoundRecord, 0, 1)
            End If

        Catch ex As Exception
            m_strErrorMessage = "TPrFuelCardChecks.FindProductCodeRecord() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR

            FindProductCodeRecord = 1 'False
        End Try

    End Function

    '----------------------------------------------------------------------------------------------------
    ' private function to build productinformation strings
    '
    ' In: stProductCode - structure containing a product code record
    '
    ' Returns a product information string
    '----------------------------------------------------------------------------------------------------
    Private Function BuildProductInfoString(ByRef stProductCode As FUEL_PRODUCTCODES) As String

        Dim lLen As Integer
        Dim strCodes As String = ""
        Dim strLen As String

        Try

            lLen = 0
            ' Assigning the Integer code to a String relies on Option Strict Off conversion. Codes
            ' shorter than three digits are zero-padded, so 7 becomes '007' and 42 becomes '042',
            ' while longer codes are left as they are.
            strLen = stProductCode.lCode
            'Make sure product code is at least three digits long


            Select Case VB6Wrapper.Len(strLen)
                Case 1
                    strLen = "00" & strLen
                Case 2
                    strLen = "0" & strLen
            End Select

            'Create product code for price length and code
            strCodes =
                strLen & Chr(28) & stProductCode.strDescription & Chr(28) & stProductCode.strValue & Chr(28)

            'Determine product code request modifiers
            lLen = 0
            ' The length field starts at 4 and becomes 6 for request info '3' or 5 for '4'; any
            ' other value leaves it at 4.
            lLen = 4

            Select Case stProductCode.strRequestInfo
                Case "3"
                    lLen = lLen + 2
                Case "4"
                    lLen = lLen + 1
            End Select


            'Convert to string for field lengths
            strLen = lLen

            ' For code 7 with request info '3', the segment holds '007', the description, the
            ' value, '6' and the percent check. Character 28 follows each of the first four fields
            ' and character 30 ends the segment.
            strCodes = strCodes & strLen & Chr(28) & stProductCode.strPercentCheck & Chr(30)

            BuildProductInfoString = strCodes

        Catch ex As Exception
            ' Any exception yields an empty segment, so that product is left out of the joined
            ' string while the product count still includes it.
            BuildProductInfoString = ""
        End Try


    End Function

#End Region

#Region "Public Properties"

    Public ReadOnly Property strErrorMessage() As String
        Get
            strErrorMessage = m_strErrorMessage
        End Get
    End Property

    Public ReadOnly Property lErrorCode() As Integer
        Get
            lErrorCode = m_lErrorCode
        End Get
    End Property

    ''' <summary>
    ''' Writable so that a caller can supply the scheme name ProcessFuelCardEnquiryStage uses when
    ''' told to ignore the scheme record.
    ''' </summary>
    Public Property strCardSchemeName() As String
        Get
            strCardSchemeName = m_strCardSchemeName
        End Get
        Set(ByVal value As String)
            m_strCardSchemeName = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the value kept by the card-record enquiry path, with bits 1 and 2 always set. Chip
    ''' enquiries do not change it.
    ''' </summary>
    Public ReadOnly Property lDataFieldRequirements() As Long
        Get
            lDataFieldRequirements = m_lDataFieldRequirements
        End Get
    End Property

    ''' <summary>
    ''' This count and strAllowedProductInfo come from the latest product listing call; both stay
    ''' empty when that call failed.
    ''' </summary>
    Public ReadOnly Property lAllowedProductCount() As Integer
        Get
            lAllowedProductCount = m_lAllowedProductCount
        End Get
    End Property

    Public ReadOnly Property strAllowedProductInfo() As String
        Get
            strAllowedProductInfo = m_strAllowedProductInfo
        End Get
    End Property

    ''' <summary>
    ''' True only after GetPin made a successful PIN request during the latest authorisation.
    ''' </summary>
    Public ReadOnly Property bPinRequired() As Boolean
        Get
            bPinRequired = m_bPinRequired
        End Get
    End Property

    Public ReadOnly Property bPinBypassAllowed() As Boolean
        Get
            bPinBypassAllowed = m_bPinBypassAllowed
        End Get
    End Property

    Public ReadOnly Property bNoSigIfPinverified() As Boolean
        Get
            bNoSigIfPinverified = m_bNoSigIfPinverified
        End Get
    End Property

    Public ReadOnly Property bAllowPinBypassKeyedTxn() As Boolean
        Get
            bAllowPinBypassKeyedTxn = m_bAllowPinBypassKeyedTxn
        End Get
    End Property

    Public ReadOnly Property bPrintBunkerTotal() As Boolean
        Get
            bPrintBunkerTotal = m_bPrintBunkerTotal
        End Get
    End Property

    ''' <summary>
    ''' Registration kept at enquiry by ProcessFuelCardEnquiryStage. It is empty when the
    ''' registration could not yet be validated or the card-record path was taken.
    ''' </summary>
    Public ReadOnly Property strRegistration() As String
        Get
            Return m_strRegistration
        End Get
    End Property

    Public ReadOnly Property strSupplementaryId() As String
        Get
            Return m_strSupplementaryId
        End Get
    End Property

#End Region

End Class
