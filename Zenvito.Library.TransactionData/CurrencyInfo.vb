#Region "Imports"

Imports Zenvito.Library.Common

#End Region

''' <summary>
''' A lookup table of currencies kept in insertion order. Lookups scan it from the start, so when
''' values repeat, the first record added wins.
''' </summary>
Public Class CurrencyInfo

#Region "Structures"

    Private Structure CurrencyInformation
        Friend name As String
        Friend isoAlphaCode As String
        Friend isoNumericCode As String
        Friend exponent As Integer
    End Structure

#End Region

#Region "Public enumerations"

    Public Enum CurrencyFields As Integer
        NameField = 0
        IsoAlphaCodeField = 1
        IsoNumericCodeField = 2
        ExponentField = 3
        ' The callers' other names
        IsoAlpha = IsoAlphaCodeField
        IsoNumeric = IsoNumericCodeField
        Exponent = ExponentField
    End Enum

#End Region

#Region "Private fields"

    Private _errorInfo As ErrorInfo
    Private _currencyCount As Integer = 0
    ''' <summary>
    ''' This is Nothing until the first AddRecord; _currencyCount holds the number of filled
    ''' entries.
    ''' </summary>
    Private _currencies() As CurrencyInformation

#End Region

#Region "Public methods"

    ' Add information for a currency to the collection.
    Public Function AddRecord(ByVal currencyName As String, ByVal isoAlphaCode As String, ByVal isoNumericCode As String, ByVal exponent As Integer) As Integer

        Dim funcResult As Integer

        ' Input parameters validation.
        If currencyName Is Nothing Or isoAlphaCode Is Nothing Or isoNumericCode Is Nothing Then
            ' A Nothing argument adds no record.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.errorSeverity, "Null value(s) passed", 0, _errorInfo)
            Return (funcResult)
        End If

        ' Add the new record.
        ReDim Preserve _currencies(0 To _currencyCount)
        ' No duplicate or range check is made, and the exponent is stored as given.
        _currencies(_currencyCount).name = currencyName
        _currencies(_currencyCount).isoAlphaCode = isoAlphaCode
        _currencies(_currencyCount).isoNumericCode = isoNumericCode
        _currencies(_currencyCount).exponent = exponent
        _currencyCount += 1

        Return (funcResult)

    End Function

    ' Find the index of a record within the collection.  The index is not guaranteed to be the same each time as records
    ' may be added.
    Public Function GetRecordIndex(ByVal field As CurrencyFields, ByVal value As String) As Integer

        ' -1 means the value was not found, or it was Nothing, empty, or not numeric for the
        ' exponent field.
        Dim funcResult As Integer = -1

        Dim j As Integer = 0
        Dim fieldFound As Boolean = False

        If value Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.errorSeverity, "Null value(s) passed", 0, _errorInfo)
            Return (funcResult)
        End If

        If value.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.errorSeverity, "Zero length value(s) passed", 0, _errorInfo)
            Return (funcResult)
        End If

        ' If this is the exponent field, check that the value passed in is numeric.
        If field = CurrencyFields.ExponentField Then
            ' The value is checked once here because the loop converts it with CInt for every
            ' record.
            If Not (TextUtils.IsNumeric(value)) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.errorSeverity, TextUtils.Concatenate("Exponent value is not numeric (", value, ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo)
                Return (funcResult)
            End If
        End If

        ' Now find the currency record.
        While (j < _currencyCount And fieldFound = False)
            Select Case field
                Case CurrencyFields.NameField
                    If _currencies(j).name = value Then fieldFound = True
                Case CurrencyFields.IsoNumericCodeField
                    If _currencies(j).isoNumericCode = value Then fieldFound = True
                Case CurrencyFields.IsoAlphaCodeField
                    If _currencies(j).isoAlphaCode = value Then fieldFound = True
                Case CurrencyFields.ExponentField
                    ' An exponent does not identify a single currency; the first record with an
                    ' equal exponent is returned.
                    If _currencies(j).exponent = CInt(value) Then fieldFound = True
            End Select

            ' j is incremented even on the matching record, which is why the result is j - 1.
            j += 1
        End While

        ' If the correct currency is found then return it.  It not, an error is returned.
        If fieldFound Then funcResult = (j - 1)

        Return (funcResult)

    End Function

    ' Find the value of a given field within a record.
    Public Function GetFieldValue(ByVal index As Integer, ByVal field As CurrencyFields) As String

        Dim funcResult As String = ""

        ' Valid indexes run from 0 to _currencyCount - 1. The -1 from a failed GetRecordIndex, and
        ' any index on an empty table, return "".
        If index < 0 Or index > (_currencyCount - 1) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.errorSeverity, TextUtils.Concatenate("Index value is invalid (", CStr(index), ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo)
            Return (funcResult)
        End If

        ' Now find the value of the given field within the record.
        Select Case field
            Case CurrencyFields.NameField
                funcResult = _currencies(index).name
            Case CurrencyFields.IsoAlphaCodeField
                funcResult = _currencies(index).isoAlphaCode
            Case CurrencyFields.IsoNumericCodeField
                funcResult = _currencies(index).isoNumericCode
            Case CurrencyFields.ExponentField
                ' The exponent is returned as text, e.g. 2 becomes "2".
                funcResult = CStr(_currencies(index).exponent)
        End Select

        Return (funcResult)

    End Function

    ''' <summary>
    ''' Never returns Nothing: a new ErrorInfo is returned when no error is stored.
    ''' </summary>
    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            If _errorInfo Is Nothing Then
                Return (New ErrorInfo())
            Else
                Return _errorInfo.GetCopy
            End If
        End Get
    End Property

#End Region

End Class
