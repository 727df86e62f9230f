Imports Zenvito.Library.Common

''' <summary>
''' The restrictions an Allstar fuel card carries (TPRClientChipFuelRequirement) and the checks of
''' a fuel sale against them. The validation data is one character per ValidationFields member,
''' "1" to prompt for the field and "0" not to; a prompted registration or supplementary id is
''' validated when the card holds one. Product codes and countries are runs of three characters;
''' the date/time restriction is the last refuelling time, yyyyMMddHHmm. Empty restrictions and a
''' maximum fill volume of 0 allow everything. Products 001 to 099 are wet stock (fuel).
''' ValidationResults holds one character per check, in the order products, registration,
''' supplementary id, country, date/time, fill volume: "Y" passed, "N" failed, "-" not checked.
''' </summary>
Friend Class AllstarValidation

    Public Enum ValidationFields
        Mileage = 0
        Registraion = 1
        SupplementaryId = 2
    End Enum

    Private Enum Checks
        Products = 0
        Registration
        SupplementaryId
        Country
        DateTime
        FillVolume
    End Enum

    Private _prompts As String = ""
    Private _registration As String = ""
    Private _supplementaryId As String = ""
    Private _lastDateTime As Date = Date.MaxValue
    Private _allowedProducts As String = ""
    Private _maxFillVolume As Integer
    Private _countries As String = ""
    Private _results As Char() = "------".ToCharArray()
    Private _errorInfo As New ErrorInfo

    Public ReadOnly Property CommercialFuel As Boolean

    ''' <summary>Returns True on failure, with ErrorInformation set.</summary>
    Public Function InitialiseRequirements(ByVal validationData As String, ByVal commercialFuel As Boolean, ByVal registration As String,
                                           ByVal supplementaryId As String, ByVal dateTimeRestriction As String, ByVal allowedProducts As String,
                                           ByVal maxFillVolume As Integer, ByVal countries As String) As Boolean
        validationData = TextUtils.ConvertNothingToString(validationData).Trim
        If validationData.Length <> 3 OrElse validationData.Trim("0"c, "1"c) <> "" Then
            _errorInfo = New ErrorInfo With {.ErrorNumber = ERRNO_ALLSTAR_INVALIDVALIDATIONDATA, .ErrorMessage = ERRMSG_ALLSTAR_INVALIDVALIDATIONDATA}
            Return True
        End If
        dateTimeRestriction = TextUtils.ConvertNothingToString(dateTimeRestriction).Trim
        If dateTimeRestriction <> "" AndAlso Not Date.TryParseExact(dateTimeRestriction, "yyyyMMddHHmm", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, _lastDateTime) Then
            _errorInfo = New ErrorInfo With {.ErrorNumber = ERRNO_ALLSTAR_INVALIDDATTIMERESTRICT, .ErrorMessage = ERRMSG_ALLSTAR_INVALIDDATTIMERESTRICT}
            Return True
        End If

        _prompts = validationData
        _CommercialFuel = commercialFuel
        _registration = TextUtils.ConvertNothingToString(registration).Trim
        _supplementaryId = TextUtils.ConvertNothingToString(supplementaryId).Trim
        _allowedProducts = TextUtils.ConvertNothingToString(allowedProducts).Trim
        _maxFillVolume = maxFillVolume
        _countries = TextUtils.ConvertNothingToString(countries).Trim.ToUpper
        _results = "------".ToCharArray()
        Return False
    End Function

    Public Function PromptForField(ByVal field As ValidationFields) As Boolean
        Return _prompts.Length = 3 AndAlso _prompts(field) = "1"c
    End Function

    ''' <summary>True for a prompted field that the card holds a value to check against.</summary>
    Public Function ValidateField(ByVal field As ValidationFields) As Boolean
        Select Case field
            Case ValidationFields.Registraion
                Return PromptForField(field) AndAlso _registration <> ""
            Case ValidationFields.SupplementaryId
                Return PromptForField(field) AndAlso _supplementaryId <> ""
        End Select
        Return False
    End Function

    Public Function IsWetStockProduct(ByVal productCode As String) As Boolean
        Dim code As Integer = TextUtils.ConvertToInt(productCode)
        Return code >= 1 And code <= 99
    End Function

    Public Function IsProductAllowed(ByVal productCode As String) As Boolean
        If _allowedProducts = "" Then Return True
        productCode = TextUtils.ConvertNothingToString(productCode).Trim
        If productCode = "" Then Return False
        For i As Integer = 0 To _allowedProducts.Length - 3 Step 3
            If _allowedProducts.Substring(i, 3) = productCode Then Return True
        Next
        Return False
    End Function

    Public Function ValidateProductCodes(ByVal productCodes() As String) As Boolean
        Return SetResult(Checks.Products, productCodes.All(Function(code) IsProductAllowed(code)))
    End Function

    Public Function ValidateRegistration(ByVal registration As String) As Boolean
        Return SetResult(Checks.Registration, Normalise(registration) = Normalise(_registration))
    End Function

    Public Function ValidateSupplementaryId(ByVal supplementaryId As String) As Boolean
        Return SetResult(Checks.SupplementaryId, Normalise(supplementaryId) = Normalise(_supplementaryId))
    End Function

    Public Function ValidateCountryCode(ByVal countryCode As String) As Boolean
        Dim allowed As Boolean = (_countries = "")
        countryCode = TextUtils.ConvertNothingToString(countryCode).Trim.ToUpper
        For i As Integer = 0 To _countries.Length - 3 Step 3
            If _countries.Substring(i, 3) = countryCode Then allowed = True
        Next
        Return SetResult(Checks.Country, allowed)
    End Function

    Public Function ValidateDateTime(ByVal currentDateTime As Date) As Boolean
        Return SetResult(Checks.DateTime, currentDateTime <= _lastDateTime)
    End Function

    Public Function ValidateMaxFillVolume(ByVal volume As Integer) As Boolean
        Return SetResult(Checks.FillVolume, _maxFillVolume = 0 Or volume <= _maxFillVolume)
    End Function

    Public ReadOnly Property ValidationResults As String
        Get
            Return New String(_results)
        End Get
    End Property

    Public ReadOnly Property ErrorInformation As ErrorInfo
        Get
            Return _errorInfo.GetCopy()
        End Get
    End Property

    Private Function SetResult(ByVal check As Checks, ByVal passed As Boolean) As Boolean
        _results(check) = If(passed, "Y"c, "N"c)
        Return passed
    End Function

    Private Shared Function Normalise(ByVal value As String) As String
        Return TextUtils.ConvertNothingToString(value).Replace(" ", "").ToUpper
    End Function

End Class
