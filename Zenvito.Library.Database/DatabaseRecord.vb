' Gives callers typed, non-throwing reads from an IDataRecord supplied once at construction. Each
' name-based getter follows the same path: validate the name, optionally strip a table prefix with
' RemoveTableName, resolve the ordinal, skip DBNull, then call the matching typed reader. Any
' failure is logged through ApplicationLog and leaves the getter's pre-assigned default as the
' result. The index-based members GetFieldCount, GetFieldName and GetFieldValue let callers
' enumerate columns without knowing their names. If the constructor receives Nothing, the wrapper
' stays usable: every getter logs and returns its default, and the field count is 0.
Option Strict On
Imports System
Imports System.Data
Imports Zenvito.Library.Communications
Imports Zenvito.Library.Common

' Wraps a data record to insulate code from the data access method

''' <summary>
''' Wraps an IDataRecord so that reads never throw for bad names, DBNull or type mismatches.
''' Each typed getter logs the problem and returns its type's default instead. GetDoubleValue
''' also tries a float read before doing so.
''' </summary>
Public Class DatabaseRecord


    ''' <summary>
    ''' Stays Nothing when the constructor is given Nothing, which is why every member checks it
    ''' before use.
    ''' </summary>
    Private _dataRecord As IDataRecord
    ''' <summary>
    ''' When True, every name-based lookup, including DoesFieldExist, uses only the text after the
    ''' last period of the name passed in.
    ''' </summary>
    Private _removeTableNameFromFieldName As Boolean = False

    ''' <summary>
    ''' On a Nothing record this logs and returns early, so the prefix flag is also left at False
    ''' whatever the caller asked for.
    ''' </summary>
    Public Sub New(ByRef dataRecord As IDataRecord, removeTableNameFromFieldName As Boolean)

        If (dataRecord Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, "Null value(s) passed")
            Exit Sub
        End If

        _dataRecord = dataRecord
        _removeTableNameFromFieldName = removeTableNameFromFieldName

    End Sub


    ''' <summary>
    ''' Keeps the text after the last period, or returns the name unchanged when there is none. For
    ''' example, "Orders.CustomerId" gives "CustomerId" and "db.Orders.Id" gives "Id". A trailing
    ''' period, as in "Orders.", gives an empty name, which then fails the ordinal lookup.
    ''' </summary>
    Private Function RemoveTableName(fieldName As String) As String
        RemoveTableName = fieldName
        Dim indexOfPeriod As Int32 = -1
        indexOfPeriod = fieldName.LastIndexOf(".")
        If indexOfPeriod > -1 AndAlso fieldName.Length > 0 Then
            Return fieldName.Substring(indexOfPeriod + 1)
        End If

    End Function

    ''' <summary>
    ''' Returns "" for a Nothing or empty name, a missing record, a DBNull value, or any exception
    ''' during lookup or read. An empty string stored in the column is therefore indistinguishable
    ''' from a failure.
    ''' </summary>
    Public Function GetStringValue(fieldName As String) As String

        GetStringValue = ""

        If (fieldName Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, "Null value(s) passed")
            Exit Function
        End If

        If fieldName.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, "Zero length value(s) passed")
            Exit Function
        End If

        If _dataRecord Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, "Data record object is nothing")
            Exit Function
        End If

        ' Stripping happens inside the Try and reassigns fieldName, so the catch block logs the
        ' stripped name rather than the one the caller passed.
        Try
            If Me._removeTableNameFromFieldName Then
                fieldName = RemoveTableName(fieldName)
            End If
            Dim i As Integer = Me._dataRecord.GetOrdinal(fieldName)
            ' Handles a negative ordinal. A provider whose GetOrdinal throws for an unknown name
            ' lands in the catch block instead, with the same "" result.
            If i < 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, TextUtils.Concatenate("Field (", fieldName, ") not found in data record"))
            Else
                ' Typed readers do not convert DBNull, so the check comes first and leaves the
                ' default in place for NULL columns.
                If Not Me._dataRecord.IsDBNull(i) Then
                    GetStringValue = Me._dataRecord.GetString(i)
                End If
            End If
        Catch ex As Exception
            ' The name is logged before the exception so the log entry identifies which column
            ' failed.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, TextUtils.Concatenate("FieldName=", fieldName))
            ApplicationLog.LogException(ex)
        End Try
    End Function
    ''' <summary>
    ''' The default is New DateTime, which is DateTime.MinValue, so callers cannot tell a failure or
    ''' NULL apart from a stored MinValue.
    ''' </summary>
    Public Function GetDateTimeValue(fieldName As String) As DateTime

        GetDateTimeValue = New DateTime

        If (fieldName Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, "Null value(s) passed")
            Exit Function
        End If

        If fieldName.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, "Zero length value(s) passed")
            Exit Function
        End If

        If _dataRecord Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, "Data record object is nothing")
            Exit Function
        End If

        Try
            If Me._removeTableNameFromFieldName Then
                fieldName = RemoveTableName(fieldName)
            End If
            Dim i As Integer = Me._dataRecord.GetOrdinal(fieldName)
            If i < 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, TextUtils.Concatenate("Field (", fieldName, ") not found in data record"))
            Else
                If Not Me._dataRecord.IsDBNull(i) Then
                    GetDateTimeValue = Me._dataRecord.GetDateTime(i)
                End If
            End If
        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, TextUtils.Concatenate("FieldName=", fieldName))
            ApplicationLog.LogException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Any column type that GetInt32 rejects is logged and yields 0, as does NULL. A stored 0 looks
    ''' the same to the caller.
    ''' </summary>
    Public Function GetIntegerValue(fieldName As String) As Integer

        GetIntegerValue = 0

        If (fieldName Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, "Null value(s) passed")
            Exit Function
        End If

        If fieldName.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, "Zero length value(s) passed")
            Exit Function
        End If

        If _dataRecord Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, "Data record object is nothing")
            Exit Function
        End If

        Try
            If Me._removeTableNameFromFieldName Then
                fieldName = RemoveTableName(fieldName)
            End If
            Dim i As Integer = Me._dataRecord.GetOrdinal(fieldName)
            If i < 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, TextUtils.Concatenate("Field (", fieldName, ") not found in data record"))
            Else
                If Not Me._dataRecord.IsDBNull(i) Then
                    GetIntegerValue = Me._dataRecord.GetInt32(i)
                End If
            End If
        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, TextUtils.Concatenate("FieldName=", fieldName))
            ApplicationLog.LogException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Same flow as GetIntegerValue but reads through GetInt64. CLng(0) keeps the default typed as
    ''' Long under Option Strict.
    ''' </summary>
    Public Function GetInt64Value(fieldName As String) As Long

        GetInt64Value = CLng(0)

        If (fieldName Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, "Null value(s) passed")
            Exit Function
        End If

        If fieldName.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, "Zero length value(s) passed")
            Exit Function
        End If

        If _dataRecord Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, "Data record object is nothing")
            Exit Function
        End If

        Try
            If Me._removeTableNameFromFieldName Then
                fieldName = RemoveTableName(fieldName)
            End If
            Dim i As Integer = Me._dataRecord.GetOrdinal(fieldName)
            If i < 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, TextUtils.Concatenate("Field (", fieldName, ") not found in data record"))
            Else
                If Not Me._dataRecord.IsDBNull(i) Then
                    GetInt64Value = Me._dataRecord.GetInt64(i)
                End If
            End If
        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, TextUtils.Concatenate("FieldName=", fieldName))
            ApplicationLog.LogException(ex)
        End Try
    End Function

    ''' <summary>
    ''' The default is Guid.Empty, so a NULL uniqueidentifier and a failed read both return
    ''' all-zero.
    ''' </summary>
    Public Function GetGuidValue(fieldName As String) As Guid

        GetGuidValue = New Guid

        If (fieldName Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, "Null value(s) passed")
            Exit Function
        End If

        If fieldName.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, "Zero length value(s) passed")
            Exit Function
        End If

        If _dataRecord Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, "Data record object is nothing")
            Exit Function
        End If

        Try
            If Me._removeTableNameFromFieldName Then
                fieldName = RemoveTableName(fieldName)
            End If
            Dim i As Integer = Me._dataRecord.GetOrdinal(fieldName)
            If i < 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, TextUtils.Concatenate("Field (", fieldName, ") not found in data record"))
            Else
                If Not Me._dataRecord.IsDBNull(i) Then
                    GetGuidValue = Me._dataRecord.GetGuid(i)
                End If
            End If
        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, TextUtils.Concatenate("FieldName=", fieldName))
            ApplicationLog.LogException(ex)
        End Try
    End Function

    ''' <summary>
    ''' The ordinal is declared outside the Try so the InvalidCastException handler can reuse it for
    ''' a second read without calling GetOrdinal again.
    ''' </summary>
    Public Function GetDoubleValue(fieldName As String) As Double

        GetDoubleValue = 0.0

        Dim i As Int32 = 0

        If (fieldName Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, "Null value(s) passed")
            Exit Function
        End If

        If fieldName.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, "Zero length value(s) passed")
            Exit Function
        End If

        If _dataRecord Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, "Data record object is nothing")
            Exit Function
        End If

        Try
            If Me._removeTableNameFromFieldName Then
                fieldName = RemoveTableName(fieldName)
            End If
            ' The ordinal is resolved from the stripped name, the same as in the other getters.
            i = Me._dataRecord.GetOrdinal(fieldName)
            If i < 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, TextUtils.Concatenate("Field (", fieldName, ") not found in data record"))
            Else
                If Not Me._dataRecord.IsDBNull(i) Then
                    GetDoubleValue = Me._dataRecord.GetDouble(i)
                End If
            End If
        Catch fex As InvalidCastException
            Try
                GetDoubleValue = Me._dataRecord.GetFloat(i)
            Catch gex As Exception
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, TextUtils.Concatenate("FieldName=", fieldName))
                ApplicationLog.LogException(gex)
            End Try
        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, TextUtils.Concatenate("FieldName=", fieldName))
            ApplicationLog.LogException(ex)
        End Try
    End Function

    ''' <summary>
    ''' False is both the NULL result and the failure result, so a stored False cannot be told apart
    ''' from either.
    ''' </summary>
    Public Function GetBooleanValue(fieldName As String) As Boolean

        GetBooleanValue = False

        If (fieldName Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, "Null value(s) passed")
            Exit Function
        End If

        If fieldName.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, "Zero length value(s) passed")
            Exit Function
        End If

        If _dataRecord Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, "Data record object is nothing")
            Exit Function
        End If

        Try
            If Me._removeTableNameFromFieldName Then
                fieldName = RemoveTableName(fieldName)
            End If
            Dim i As Integer = Me._dataRecord.GetOrdinal(fieldName)
            If i < 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, TextUtils.Concatenate("Field (", fieldName, ") not found in data record"))
            Else
                If Not Me._dataRecord.IsDBNull(i) Then
                    GetBooleanValue = Me._dataRecord.GetBoolean(i)
                End If
            End If
        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, TextUtils.Concatenate("FieldName=", fieldName))
            ApplicationLog.LogException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returning 0 without a record makes a loop from 0 to GetFieldCount() - 1 run zero times
    ''' instead of failing.
    ''' </summary>
    Public Function GetFieldCount() As Integer
        If _dataRecord Is Nothing Then
            GetFieldCount = 0
        Else
            GetFieldCount = _dataRecord.FieldCount
        End If
    End Function

    ''' <summary>
    ''' Returns names exactly as the record reports them, with no table-prefix stripping. Unlike the
    ''' typed getters, it has no Try block, so an out-of-range index raises an exception to the
    ''' caller.
    ''' </summary>
    Public Function GetFieldName(fieldIndex As Integer) As String
        If _dataRecord Is Nothing Then
            GetFieldName = ""
        Else
            GetFieldName = _dataRecord.GetName(fieldIndex)
        End If
    End Function

    ''' <summary>
    ''' Converts any non-NULL value with ToString, so numbers and dates come out in the current
    ''' culture's format. NULL and a missing record both give "". There is no Try block here either,
    ''' so index errors propagate to the caller.
    ''' </summary>
    Public Function GetFieldValue(fieldIndex As Integer) As String
        If _dataRecord Is Nothing Then
            GetFieldValue = ""
        ElseIf _dataRecord.IsDBNull(fieldIndex) Then
            GetFieldValue = ""
        Else
            GetFieldValue = _dataRecord.GetValue(fieldIndex).ToString()
        End If
    End Function

    ''' <summary>
    ''' Returns True only when GetOrdinal yields a non-negative ordinal without throwing. An empty
    ''' name is not rejected up front and goes straight to GetOrdinal.
    ''' </summary>
    Public Function DoesFieldExist(fieldName As String) As Boolean
        Dim bExists As Boolean = False
        ' Or evaluates both operands, which is harmless here because neither comparison can throw.
        If fieldName Is Nothing Or _dataRecord Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, "Nuill value(s) passed")
        Else
            ' Exceptions are swallowed without logging, so a provider that throws for unknown
            ' names simply produces False. This differs from the getters, which log the same
            ' failure.
            Try

                If Me._removeTableNameFromFieldName Then
                    fieldName = RemoveTableName(fieldName)
                End If

                If Me._dataRecord.GetOrdinal(fieldName) > -1 Then
                    bExists = True
                End If
            Catch ex As Exception
            End Try
        End If
        Return bExists
    End Function

End Class
