Option Explicit On
Option Strict On

Imports System.Text
Imports Zenvito.Library.Common

''' <summary>
''' Ordered list of result field descriptions (name, type, maximum text length), kept in an array
''' that grows by one slot per added field.
''' </summary>
Public Class SqlFieldDefinition
    Private Structure FieldDefinition
        Public name As String
        Public type As SqlFieldDefinition.FieldType
        Public maxStringLength As Integer        '/ For strings and character arrays, this property indicates the maximum allowed length of the text
    End Structure

    ''' <summary>
    ''' Members take implicit values from 0 upward in this order, so inserting one changes the value
    ''' of every member after it.
    ''' </summary>
    Public Enum FieldType
        '/ Any changes to this list will require a corresponding change in the 
        '/ "DatabaseXmlTags" enum in the application's custom XML configuration module. Otherwise, the custom XML
        '/ routines for parsing field definitions will break
        FieldTypeUnknown
        FieldTypeInteger
        FieldTypeLong
        FieldTypeChar
        FieldTypeString
        FieldTypeDouble
        FieldDateTime
        FieldGuid
        FieldBinary
        ' Aliases for the callers' spellings, with the value of the member of the same meaning.
        INTEGER_FIELD_TYPE = FieldTypeInteger
        FT_INTEGER = FieldTypeInteger
        [INTEGER] = FieldTypeInteger
        INTEGER_TYPE = FieldTypeInteger
        FIELD_TYPE_INTEGER = FieldTypeInteger
        INT_TYP = FieldTypeInteger
        DBINT = FieldTypeInteger
        NumberField = FieldTypeInteger
        numeric = FieldTypeInteger
        LONG_FIELD_TYPE = FieldTypeLong
        [CHAR] = FieldTypeChar
        CHAR_FIELD_TYPE = FieldTypeString
        FT_STRING = FieldTypeString
        [STRING] = FieldTypeString
        FIELD_TYPE_STRING = FieldTypeString
        FieldString = FieldTypeString
        StringField = FieldTypeString
        CHAR_TYP = FieldTypeString
        CHAR_TYP_MAX = FieldTypeString
        text = FieldTypeString
        DOUBLE_FIELD_TYPE = FieldTypeDouble
        REAL_TYP = FieldTypeDouble
        datetime = FieldDateTime
        VARBIN_TYP = FieldBinary
    End Enum

    Private _fields() As FieldDefinition
    Private _fieldCount As Integer = 0


    ''' <summary>Finds the index of a field with a specified name in the list of fields.
    ''' </summary>
    ''' <param name="name">Field name</param>
    ''' <returns>-1 if the field does not exist.</returns>
    Public Function FindFieldByName(name As String) As Integer
        Dim result As Integer = -1
        Dim n As Integer

        If name Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo())
        Else
            Dim found As Boolean = False

            ' n starts at 0 by default. With duplicate names the first match wins; AddField does
            ' not reject duplicates.
            Do While found = False And n < _fieldCount
                If _fields(n).name = name Then
                    found = True
                Else
                    n += 1
                End If
            Loop

            If found Then result = n
        End If

        Return result
    End Function

    Public Function GetFieldNameByIndex(fieldIndex As Integer) As String
        Dim name As String = ""
        If fieldIndex < 0 Or fieldIndex > _fieldCount - 1 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("fieldIndex value is invalid (", CStr(fieldIndex), ")"), 0, New ErrorInfo())
        Else
            name = _fields(fieldIndex).name
        End If

        Return name
    End Function

    ''' <summary>
    ''' Type and maxStringLength are stored as given, without checks. Empty names are accepted,
    ''' unlike QueryParameters.AddParameter.
    ''' </summary>
    Public Sub AddField(name As String, type As FieldType, Optional maxStringLength As Integer = 0)
        If name Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo())
            Exit Sub
        End If

        ReDim Preserve _fields(_fieldCount)

        _fields(_fieldCount).name = name
        _fields(_fieldCount).type = type
        _fields(_fieldCount).maxStringLength = maxStringLength

        _fieldCount += 1
    End Sub


    '/ Copies the field on a specified position to another set of fields.
    '/ Used to add fields to an existing table
    Public Sub CopyFields(ByRef externalFields As SqlFieldDefinition, position As Integer)
        If externalFields Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo())
            Exit Sub
        End If

        If position < 0 Or position >= _fieldCount Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, _
                                                     "Array index out of bounds", 0, New ErrorInfo())
            Exit Sub
        End If

        ' The copy is appended to the end of externalFields rather than placed at the same
        ' position, e.g. copying position 2 into a set of 5 fields makes it index 5 there.
        externalFields.AddField(_fields(position).name, _
                                _fields(position).type, _fields(position).maxStringLength)
    End Sub


    '/ Inserts a new field in the list of fields on a specified position.
    '/ Any existing fields with an index equal or greater than the given position
    '/ will be shifted down by one. 
    Public Sub InsertField(name As String, position As Integer, type As FieldType, maxStringLength As Integer)
        If name Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo())
            Exit Sub
        End If

        ' Position must name an existing field (0 to _fieldCount - 1), so inserting into an empty
        ' list always fails and appending goes through AddField.
        If (position < 0 Or position > _fieldCount - 1) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, _
                                                     TextUtils.Concatenate("Position value is invalid (", CStr(position), "). fieldCount=", CStr(_fieldCount)), 0, New ErrorInfo())
            Exit Sub
        End If

        Dim n As Integer = 0
        Dim k As Integer = 0
        ' ReDim Preserve below allocates a new array, so this variable still holds the old one and
        ' can be read while _fields is rewritten.
        Dim originalFields() As FieldDefinition = _fields '/ Keep the original fields

        '/ Increase the array size by one to accommodate the new field
        ReDim Preserve _fields(_fieldCount)

        '/ Insert the new field at the given location
        '/ Shift the other fields
        For n = 0 To _fieldCount
            ' k lags n by one after the insert point, e.g. A,B,C with X inserted at 1 gives
            ' A,X,B,C.
            If n = position Then
                _fields(n).name = name
                _fields(n).type = type
                _fields(n).maxStringLength = maxStringLength
            Else
                _fields(n).name = originalFields(k).name
                _fields(n).type = originalFields(k).type
                _fields(n).maxStringLength = originalFields(k).maxStringLength
                k += 1
            End If
        Next

        _fieldCount += 1
    End Sub


    Public Function GetFieldType(name As String) As FieldType
        Dim type As FieldType = FieldType.FieldTypeUnknown

        If name Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo())
        Else
            Dim index As Integer = FindFieldByName(name)
            If (index >= 0) Then
                type = _fields(index).type
            End If
        End If

        Return type
    End Function

    Public Function GetFieldType(fieldIndex As Integer) As FieldType
        Dim type As FieldType = FieldType.FieldTypeUnknown
        If fieldIndex < 0 Or (fieldIndex + 1) > _fieldCount Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Invalid field index value (", CStr(fieldIndex), ")"), 0, New ErrorInfo())
        Else
            type = _fields(fieldIndex).type
        End If

        Return type
    End Function

    Public Function GetFieldMaxLength(fieldIndex As Integer) As Integer
        Dim value As Integer = 0

        If fieldIndex < 0 Or (fieldIndex + 1) > _fieldCount Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Invalid field index value (", CStr(fieldIndex), ")"), 0, New ErrorInfo())
        Else
            value = _fields(fieldIndex).maxStringLength
        End If

        Return value
    End Function

    Public Function GetFieldMaxLength(name As String) As Integer
        Dim value As Integer = 0
        If name Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo())
        Else
            ' Unknown names return 0 without logging, since FindFieldByName logs only for Nothing.
            Dim index As Integer = FindFieldByName(name)
            If (index >= 0) Then
                value = _fields(index).maxStringLength
            End If
        End If

        Return value
    End Function


    '/ Returns a comma-separated list of fields
    Public Function GetFieldList() As String
        Dim sql As New StringBuilder("")
        Dim n As Integer = 0

        ' e.g. "id,name,amount" with no spaces; an empty string when there are no fields.
        For n = 0 To _fieldCount - 1
            sql.Append(_fields(n).name)
            If n < _fieldCount - 1 Then
                sql.Append(",")
            End If
        Next

        Return sql.ToString()
    End Function

    Public ReadOnly Property FieldCount() As Integer
        Get
            Return _fieldCount
        End Get
    End Property

End Class
