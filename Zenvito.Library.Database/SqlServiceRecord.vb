' Presents one result row as an IDataRecord. The constructor splits the raw record string on ':'
' with TextUtils.BreakoutListOfFieldValues into _fields. It keeps the SqlFieldDefinition that
' supplies column names and the expected column count. The getters that read a field value repeat
' the same guard chain: a definition must exist, the split count must equal the definition's
' FieldCount, and the index must lie in range. A failed check is logged to ApplicationLog, and the
' getter returns a type-specific default instead of throwing. Values stay as text and are
' converted only when a typed getter asks, with TextUtils doing numeric conversion.
Option Explicit On
Option Strict On

Imports System.Text
Imports System.Data
Imports Zenvito.Library.Common
Imports Zenvito.Library.Communications

Class SqlServiceRecord

    Implements IDataRecord

    ''' <summary>
    ''' One string per column in record order; it and _fieldDefinition are set together by the
    ''' constructor, or neither is when an argument is Nothing.
    ''' </summary>
    Private _fields As String()
    ''' <summary>
    ''' Supplies column names and FieldCount; its count is what the guards compare _fields.Length
    ''' against.
    ''' </summary>
    Private _fieldDefinition As SqlFieldDefinition

    ''' <summary>
    ''' If either argument is Nothing the constructor logs and returns early with both fields left
    ''' Nothing, so later calls stop at the "Field definition object is nothing" branch and return
    ''' their defaults. fieldDefinition is ByRef but only read, so the caller's variable is not
    ''' reassigned.
    ''' </summary>
    Public Sub New(ByRef fieldDefinition As SqlFieldDefinition, ByVal record As String)

        If (fieldDefinition Is Nothing Or record Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "Null value(s) passed", 0, New Zenvito.Library.Common.ErrorInfo(), -1)
            Exit Sub
        End If

        ' The split result decides the column count: if it yields 3 pieces while the definition
        ' declares 4 columns, every guarded getter on this row logs the count mismatch and returns
        ' its default, even for indexes 0 to 2.
        _fields = TextUtils.BreakoutListOfFieldValues(record, ":")
        _fieldDefinition = fieldDefinition

    End Sub

    ''' <summary>
    ''' Only the exact text "1" counts as True; "0", "true", empty text or any failed guard give
    ''' False, so False cannot tell a stored false from an error.
    ''' </summary>
    Public Overloads Function GetBoolean(i As Integer) As Boolean Implements IDataRecord.GetBoolean
        Dim booleanValue As Boolean = False

        If (_fieldDefinition Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "Field definition object is nothing", 0, New Zenvito.Library.Common.ErrorInfo(), -1)
        Else
            'trap zero fields count and index passed that is out of range
            If (_fields.Length <> _fieldDefinition.FieldCount) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, TextUtils.Concatenate("field count (", CStr(_fields.Length), ") is not equal to field definition count (", CStr(_fieldDefinition.FieldCount), ")", "", "", "", "", "", "", "", "", "", ""), 0, New Zenvito.Library.Common.ErrorInfo(), -1)
            Else
                ' Reached only after the counts are known equal, so _fields.Length and FieldCount
                ' give the same limit here; with 4 fields, i = 4 or i = -1 is logged and the
                ' default returned.
                If (i < 0 Or i >= _fields.Length) Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, TextUtils.Concatenate("Field index (", CStr(i), ") is greater than size of fields array (", CStr(_fields.Length), ")", "", "", "", "", "", "", "", "", "", ""), 0, New Zenvito.Library.Common.ErrorInfo(), -1)
                Else
                    If (_fields(i) = "1") Then
                        booleanValue = True
                    End If
                End If
            End If
        End If
        Return booleanValue

    End Function

    Public Overloads Function GetByte(i As Integer) As Byte Implements IDataRecord.GetByte
        Return Nothing
    End Function

    Public Overloads Function GetBytes(i As Integer, fieldOffset As Long, buffer As Byte(), bufferoffset As Integer, length As Integer) As Long Implements IDataRecord.GetBytes
        Return Nothing
    End Function

    Public Overloads Function GetChar(i As Integer) As Char Implements IDataRecord.GetChar
        Return Nothing
    End Function

    Public Overloads Function GetChars(i As Integer, fieldoffset As Long, buffer As Char(), bufferoffset As Integer, length As Integer) As Long Implements IDataRecord.GetChars
        Return Nothing
    End Function

    Public Overloads Function GetData(i As Integer) As IDataReader Implements IDataRecord.GetData
        Return Nothing
    End Function

    Public Function GetDataTypeName(i As Integer) As String Implements IDataRecord.GetDataTypeName
        Return Nothing
    End Function

    Public Overloads Function GetDateTime(i As Integer) As DateTime Implements IDataRecord.GetDateTime
        Return Nothing
    End Function

    Public Overloads Function GetDecimal(i As Integer) As Decimal Implements IDataRecord.GetDecimal
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns 0 on any guard failure; otherwise TextUtils.ConvertToDouble interprets the text, so
    ''' a stored zero and a rejected index both read as 0.
    ''' </summary>
    Public Overloads Function GetDouble(i As Integer) As Double Implements IDataRecord.GetDouble
        Dim doubleValue As Double = 0

        If (_fieldDefinition Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "Field definition object is nothing", 0, New Zenvito.Library.Common.ErrorInfo(), -1)
        Else
            'trap zero fields count and index passed that is out of range
            If (_fields.Length <> _fieldDefinition.FieldCount) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, TextUtils.Concatenate("field count (", CStr(_fields.Length), ") is not equal to field definition count (", CStr(_fieldDefinition.FieldCount), ")", "", "", "", "", "", "", "", "", "", ""), 0, New Zenvito.Library.Common.ErrorInfo(), -1)
            Else
                If (i < 0 Or i >= _fields.Length) Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, TextUtils.Concatenate("Field index (", CStr(i), ") is greater than size of fields array (", CStr(_fields.Length), ")", "", "", "", "", "", "", "", "", "", ""), 0, New Zenvito.Library.Common.ErrorInfo(), -1)
                Else
                    doubleValue = TextUtils.ConvertToDouble(_fields(i))
                End If
            End If
        End If

        Return doubleValue
    End Function


    Public Function GetFieldType(i As Integer) As Type Implements IDataRecord.GetFieldType
        Return Nothing
    End Function

    Public Overloads Function GetFloat(i As Integer) As Single Implements IDataRecord.GetFloat
        Return Nothing
    End Function

    Public Overloads Function GetGuid(i As Integer) As Guid Implements IDataRecord.GetGuid
        ' Nothing assigned to a structure gives its default, so this starts as Guid.Empty, which
        ' is what every guard failure returns.
        Dim guidValue As Guid = Nothing

        If (_fieldDefinition Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "Field definition object is nothing", 0, New Zenvito.Library.Common.ErrorInfo(), -1)
        Else
            'trap zero fields count and index passed that is out of range
            If (_fields.Length <> _fieldDefinition.FieldCount) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, TextUtils.Concatenate("field count (", CStr(_fields.Length), ") is not equal to field definition count (", CStr(_fieldDefinition.FieldCount), ")", "", "", "", "", "", "", "", "", "", ""), 0, New Zenvito.Library.Common.ErrorInfo(), -1)
            Else
                If (i < 0 Or i >= _fields.Length) Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, TextUtils.Concatenate("Field index (", CStr(i), ") is greater than size of fields array (", CStr(_fields.Length), ")", "", "", "", "", "", "", "", "", "", ""), 0, New Zenvito.Library.Common.ErrorInfo(), -1)
                Else
                    ' New Guid(String) throws FormatException for text not in a recognised GUID
                    ' layout, so this getter can raise where the guarded paths only log.
                    guidValue = New Guid(_fields(i))
                End If
            End If
        End If

        Return guidValue
    End Function

    Public Overloads Function GetInt16(i As Integer) As Short Implements IDataRecord.GetInt16
        Return Nothing
    End Function

    ''' <summary>
    ''' Defaults to -1 rather than 0, so a field that really holds -1 looks the same as a failed
    ''' guard; conversion of the text is left to TextUtils.ConvertToInt.
    ''' </summary>
    Public Overloads Function GetInt32(i As Integer) As Integer Implements IDataRecord.GetInt32
        Dim int32Value As Integer = -1

        If (_fieldDefinition Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "Field definition object is nothing", 0, New Zenvito.Library.Common.ErrorInfo(), -1)
        Else
            'trap zero fields count and index passed that is out of range
            If (_fields.Length <> _fieldDefinition.FieldCount) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, TextUtils.Concatenate("field count (", CStr(_fields.Length), ") is not equal to field definition count (", CStr(_fieldDefinition.FieldCount), ")", "", "", "", "", "", "", "", "", "", ""), 0, New Zenvito.Library.Common.ErrorInfo(), -1)
            Else
                If (i < 0 Or i >= _fields.Length) Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, TextUtils.Concatenate("Field index (", CStr(i), ") is greater than size of fields array (", CStr(_fields.Length), ")", "", "", "", "", "", "", "", "", "", ""), 0, New Zenvito.Library.Common.ErrorInfo(), -1)
                Else
                    int32Value = TextUtils.ConvertToInt(_fields(i))
                End If
            End If
        End If

        Return int32Value
    End Function

    ''' <summary>
    ''' Same -1 default and guard order as GetInt32, widened to Long and converted with
    ''' TextUtils.ConvertToLong.
    ''' </summary>
    Public Overloads Function GetInt64(i As Integer) As Long Implements IDataRecord.GetInt64
        Dim int64Value As Long = -1

        If (_fieldDefinition Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "Field definition object is nothing", 0, New Zenvito.Library.Common.ErrorInfo(), -1)
        Else
            'trap zero fields count and index passed that is out of range
            If (_fields.Length <> _fieldDefinition.FieldCount) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, TextUtils.Concatenate("field count (", CStr(_fields.Length), ") is not equal to field definition count (", CStr(_fieldDefinition.FieldCount), ")", "", "", "", "", "", "", "", "", "", ""), 0, New Zenvito.Library.Common.ErrorInfo(), -1)
            Else
                If (i < 0 Or i >= _fields.Length) Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, TextUtils.Concatenate("Field index (", CStr(i), ") is greater than size of fields array (", CStr(_fields.Length), ")", "", "", "", "", "", "", "", "", "", ""), 0, New Zenvito.Library.Common.ErrorInfo(), -1)
                Else
                    int64Value = TextUtils.ConvertToLong(_fields(i))
                End If
            End If
        End If

        Return int64Value
    End Function

    ''' <summary>
    ''' Reads the name from the field definition rather than from _fields, yet still requires the
    ''' row's split count to match, so a malformed row also loses its column names; returns empty
    ''' text on failure.
    ''' </summary>
    Public Function GetName(i As Integer) As String Implements IDataRecord.GetName
        Dim fieldName As String = ""

        If (_fieldDefinition Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "Field definition object is nothing", 0, New Zenvito.Library.Common.ErrorInfo(), -1)
        Else
            'trap zero fields count and index passed that is out of range
            If (_fields.Length <> _fieldDefinition.FieldCount) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, TextUtils.Concatenate("field count (", CStr(_fields.Length), ") is not equal to field definition count (", CStr(_fieldDefinition.FieldCount), ")", "", "", "", "", "", "", "", "", "", ""), 0, New Zenvito.Library.Common.ErrorInfo(), -1)
            Else
                ' Bounds against FieldCount instead of _fields.Length; after the equality check
                ' above, both give the same limit.
                If (i < 0 Or i >= _fieldDefinition.FieldCount) Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, TextUtils.Concatenate("Field index (", CStr(i), ") is greater than size of fields array (", CStr(_fieldDefinition.FieldCount), ")", "", "", "", "", "", "", "", "", "", ""), 0, New Zenvito.Library.Common.ErrorInfo(), -1)
                Else
                    fieldName = _fieldDefinition.GetFieldNameByIndex(i)
                End If
            End If
        End If

        Return fieldName
    End Function

    ''' <summary>
    ''' Unlike the other lookups it skips the field count check and returns FindFieldByName's result
    ''' directly; this method supplies -1 itself only when name or the definition is Nothing.
    ''' </summary>
    Public Function GetOrdinal(name As String) As Integer Implements IDataRecord.GetOrdinal
        Dim fieldIndex As Integer = -1

        If (name Is Nothing Or _fieldDefinition Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "Null value(s) passed", 0, New Zenvito.Library.Common.ErrorInfo(), -1)
        Else
            Return _fieldDefinition.FindFieldByName(name)
        End If

        Return fieldIndex
    End Function

    ''' <summary>
    ''' Returns the split text unchanged, so empty text is both the failure default and a legitimate
    ''' empty field.
    ''' </summary>
    Public Function GetString(i As Integer) As String Implements IDataRecord.GetString
        Dim stringValue As String = ""

        If (_fieldDefinition Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "Field definition object is nothing", 0, New Zenvito.Library.Common.ErrorInfo(), -1)
        Else
            'trap zero fields count and index passed that is out of range
            If (_fields.Length <> _fieldDefinition.FieldCount) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, TextUtils.Concatenate("field count (", CStr(_fields.Length), ") is not equal to field definition count (", CStr(_fieldDefinition.FieldCount), ")", "", "", "", "", "", "", "", "", "", ""), 0, New Zenvito.Library.Common.ErrorInfo(), -1)
            Else
                If (i < 0 Or i >= _fields.Length) Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, TextUtils.Concatenate("Field index (", CStr(i), ") is greater than size of fields array (", CStr(_fields.Length), ")", "", "", "", "", "", "", "", "", "", ""), 0, New Zenvito.Library.Common.ErrorInfo(), -1)
                Else
                    stringValue = _fields(i)
                End If
            End If
        End If

        Return stringValue
    End Function

    ''' <summary>
    ''' Hands back the raw string as an Object with no conversion by column type, or Nothing when a
    ''' guard fails, so callers needing numbers should use the typed getters.
    ''' </summary>
    Public Function GetValue(i As Integer) As Object Implements IDataRecord.GetValue

        Dim obj As Object = Nothing

        If (_fieldDefinition Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "Field definition object is nothing", 0, New Zenvito.Library.Common.ErrorInfo(), -1)
        Else

            'trap zero fields count and index passed that is out of range
            If (_fields.Length <> _fieldDefinition.FieldCount) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, TextUtils.Concatenate("field count (", CStr(_fields.Length), ") is not equal to field definition count (", CStr(_fieldDefinition.FieldCount), ")", "", "", "", "", "", "", "", "", "", ""), 0, New Zenvito.Library.Common.ErrorInfo(), -1)
            Else
                If (i < 0 Or i >= _fields.Length) Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, TextUtils.Concatenate("Field index (", CStr(i), ") is greater than size of fields array (", CStr(_fields.Length), ")", "", "", "", "", "", "", "", "", "", ""), 0, New Zenvito.Library.Common.ErrorInfo(), -1)
                Else
                    obj = _fields(i)
                End If
            End If

        End If

        Return obj
    End Function

    Public Function GetValues(values As Object()) As Integer Implements IDataRecord.GetValues
        Return Nothing
    End Function

    ''' <summary>
    ''' Starts as True and becomes False once a definition exists and the counts match; neither i
    ''' nor the field's contents are consulted, so it reports True for every index of a malformed
    ''' row and False for every index of a well-formed one.
    ''' </summary>
    Public Function IsDBNull(i As Integer) As Boolean Implements IDataRecord.IsDBNull

        Dim dbNull As Boolean = True

        If (_fieldDefinition Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "Field definition object is nothing", 0, New Zenvito.Library.Common.ErrorInfo(), -1)
        Else
            'trap zero fields count and index passed that is out of range
            If (_fields.Length <> _fieldDefinition.FieldCount) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, TextUtils.Concatenate("field count (", CStr(_fields.Length), ") is not equal to field definition count (", CStr(_fieldDefinition.FieldCount), ")", "", "", "", "", "", "", "", "", "", ""), 0, New Zenvito.Library.Common.ErrorInfo(), -1)
            Else
                dbNull = False
            End If
        End If

        Return dbNull
    End Function

    ''' <summary>
    ''' Reports 0 when the definition is missing or the split count disagrees with it, so a consumer
    ''' looping up to FieldCount reads no columns from such a row.
    ''' </summary>
    Public ReadOnly Property FieldCount As Integer Implements IDataRecord.FieldCount

        Get
            Dim count As Integer = 0

            If (_fieldDefinition Is Nothing) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "Field definition object is nothing", 0, New Zenvito.Library.Common.ErrorInfo(), -1)
            Else
                'trap zero fields count and index passed that is out of range
                If (_fields.Length <> _fieldDefinition.FieldCount) Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, TextUtils.Concatenate("field count (", CStr(_fields.Length), ") is not equal to field definition count (", CStr(_fieldDefinition.FieldCount), ")", "", "", "", "", "", "", "", "", "", ""), 0, New Zenvito.Library.Common.ErrorInfo(), -1)
                Else
                    ' count = fields collection count
                    count = _fields.Length
                End If
            End If

            Return count
        End Get

    End Property

    Public ReadOnly Property Item(i As Integer) As Object Implements IDataRecord.Item
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Item(name As String) As Object Implements IDataRecord.Item
        Get
            Return Nothing
        End Get
    End Property

End Class
