Option Explicit On
Option Strict On

Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Linq
Imports Zenvito.Library.Common

''' <summary>
''' Ordered list of named query parameters. Order matters because ODBC and OLE DB commands bind "?"
''' placeholders by position, while SqlCommand binds by name.
''' </summary>
Public Class QueryParameters
    Private Structure Parameter
        Public name As String
        Public type As SqlFieldDefinition.FieldType
        Public value As Object
        Public sensitive As Boolean
    End Structure

    '/ Array of parameters
    Private _parameterCount As Integer = 0
    ''' <summary>
    ''' Grown by one slot per add, so its length always equals _parameterCount. It stays Nothing
    ''' until the first add, so callers go through the count and the getters.
    ''' </summary>
    Private _parameters() As Parameter


    ''' <summary>Adds a parameter to the list of parameters. The order the 
    ''' parameters are added must match the order they appear in the text of the 
    ''' SQL being executed</summary>
    ''' <param name="name">Parameter name, for example, @name</param>
    ''' <param name="type">Data type of the parameter</param>
    ''' <param name="value">Value for this parameter. Nothing is replaced by an empty string.</param>
    ''' <param name="sensitive">Whether or not the parameter contains sensitive information and should be 
    ''' masked when writing the value to the trace</param>
    Public Sub AddParameter(name As String, type As SqlFieldDefinition.FieldType, value As Object, _
        Optional sensitive As Boolean = False)
        ' A missing or empty name is logged and the parameter is dropped, which moves every later
        ' parameter up one position.
        If name Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo())
            Exit Sub
        End If

        If name.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Name parameter is an empty string", 0, New ErrorInfo())
            Exit Sub
        End If

        ' Nothing becomes an empty string, so it is sent as '' rather than NULL; pass DBNull.Value
        ' to send NULL. This also keeps the stored value non-Nothing for GetSqlForLogging.
        If value Is Nothing Then
            value = ""
        End If

        ReDim Preserve _parameters(_parameterCount)

        _parameters(_parameterCount).name = name
        _parameters(_parameterCount).type = type
        _parameters(_parameterCount).value = value
        _parameters(_parameterCount).sensitive = sensitive

        '/ Increase the count
        _parameterCount += 1
    End Sub


    '/ Adds one set of parameters to another. This routine is used when executing  
    '/ stored procedures which call other stored procedures
    Public Sub AddParameters(ByRef parameters As QueryParameters)
        If (parameters Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo())
            Exit Sub
        End If

        Dim n As Integer = 0

        ' The loop bound is read once when the loop starts, so passing this same instance appends
        ' each existing parameter once instead of looping forever. Duplicate names are kept as
        ' separate entries.
        For n = 0 To parameters.GetParameterCount() - 1
            ReDim Preserve _parameters(_parameterCount)

            _parameters(_parameterCount).name = parameters.GetParameterName(n)
            _parameters(_parameterCount).type = parameters.GetParameterType(n)
            _parameters(_parameterCount).value = parameters.GetParameterValue(n)
            _parameters(_parameterCount).sensitive = parameters.GetParameterSensitivity(n)

            '/ Increase the count
            _parameterCount += 1
        Next
    End Sub


    Public Function GetParameterCount() As Integer
        Return _parameterCount
    End Function

    ''' <summary>
    ''' Out-of-range indexes on all four getters return a default ("", FieldTypeUnknown, Nothing,
    ''' False) without logging.
    ''' </summary>
    Public Function GetParameterName(parameterIndex As Integer) As String
        Dim name As String = ""

        If parameterIndex > -1 And parameterIndex < _parameterCount Then
            name = _parameters(parameterIndex).name
        End If

        Return name
    End Function

    Public Function GetParameterType(parameterIndex As Integer) As SqlFieldDefinition.FieldType
        Dim type As SqlFieldDefinition.FieldType = SqlFieldDefinition.FieldType.FieldTypeUnknown

        If parameterIndex > -1 And parameterIndex < _parameterCount Then
            type = _parameters(parameterIndex).type
        End If

        Return type
    End Function

    Public Function GetParameterValue(parameterIndex As Integer) As Object
        Dim value As Object = Nothing

        If parameterIndex > -1 And parameterIndex < _parameterCount Then
            value = _parameters(parameterIndex).value
        End If

        Return value
    End Function

    Public Function GetParameterSensitivity(parameterIndex As Integer) As Boolean
        Dim sensitive As Boolean = False

        If parameterIndex > -1 And parameterIndex < _parameterCount Then
            sensitive = _parameters(parameterIndex).sensitive
        End If

        Return sensitive
    End Function

    ''' <summary>
    ''' Returns 0 once the parameters are added and 1 when command is Nothing. Parameters are
    ''' appended in list order, which is the order the "?" placeholders bind in.
    ''' </summary>
    Public Function PopulateOdbcCommandParameters(ByRef command As OdbcCommand) As Integer
        Dim returnValue As Integer = 1
        If command Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo())
        Else
            Dim n As Integer = 0

            For n = 0 To _parameterCount - 1
                Select Case _parameters(n).type
                    Case SqlFieldDefinition.FieldType.FieldTypeUnknown
                    Case SqlFieldDefinition.FieldType.FieldTypeInteger
                    Case SqlFieldDefinition.FieldType.FieldTypeLong
                    Case SqlFieldDefinition.FieldType.FieldTypeChar
                    Case SqlFieldDefinition.FieldType.FieldTypeString
                    Case SqlFieldDefinition.FieldType.FieldTypeDouble
                    Case SqlFieldDefinition.FieldType.FieldDateTime
                    Case SqlFieldDefinition.FieldType.FieldGuid
                    Case SqlFieldDefinition.FieldType.FieldBinary
                End Select
                command.Parameters.AddWithValue(_parameters(n).name, _parameters(n).value)
            Next
            returnValue = 0
        End If

        Return returnValue
    End Function

    Public Function PopulateOleDbCommandParameters(ByRef command As OleDbCommand) As Integer
        Dim returnValue As Integer = 1
        If command Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo())
        Else
            Dim n As Integer = 0

            For n = 0 To _parameterCount - 1
                Select Case _parameters(n).type
                    Case SqlFieldDefinition.FieldType.FieldTypeInteger
                    Case SqlFieldDefinition.FieldType.FieldTypeLong
                    Case SqlFieldDefinition.FieldType.FieldTypeChar
                    Case SqlFieldDefinition.FieldType.FieldTypeString
                    Case SqlFieldDefinition.FieldType.FieldTypeDouble
                    Case SqlFieldDefinition.FieldType.FieldDateTime
                    Case SqlFieldDefinition.FieldType.FieldGuid
                    Case SqlFieldDefinition.FieldType.FieldBinary
                End Select
                command.Parameters.AddWithValue(_parameters(n).name, _parameters(n).value)
            Next
            returnValue = 0
        End If

        Return returnValue
    End Function

    Public Function PopulateSqlServerCommandParameters(ByRef command As SqlCommand) As Integer
        Dim returnValue As Integer = 1
        If command Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo())
        Else
            Dim n As Integer = 0

            For n = 0 To _parameterCount - 1
                Select Case _parameters(n).type
                    Case SqlFieldDefinition.FieldType.FieldTypeInteger
                    Case SqlFieldDefinition.FieldType.FieldTypeLong
                    Case SqlFieldDefinition.FieldType.FieldTypeChar
                    Case SqlFieldDefinition.FieldType.FieldTypeString
                    Case SqlFieldDefinition.FieldType.FieldTypeDouble
                    Case SqlFieldDefinition.FieldType.FieldDateTime
                    Case SqlFieldDefinition.FieldType.FieldGuid
                    Case SqlFieldDefinition.FieldType.FieldBinary
                End Select
                command.Parameters.AddWithValue(_parameters(n).name, _parameters(n).value)
            Next
            returnValue = 0
        End If

        Return returnValue
    End Function

    '/ Returns a parameterized SQL statement using the "?" character wherever a parameter is found. 
    Public Function GetOdbcParameterizedQuery(sqlQuery As String) As String
        Dim sqlParameterized As String = ""

        If sqlQuery Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo())
        Else
            Dim n As Integer = 0
            sqlParameterized = sqlQuery

            '/ Find all parameters in the query and replace them with ?
            '/ Longer names are replaced first so a name that is a prefix of another does not split it.
            For Each n In Enumerable.Range(0, _parameterCount).OrderByDescending(Function(i) _parameters(i).name.Length)
                ' Every occurrence of a name becomes its own "?", e.g. "WHERE a=@a AND b=@b" gives
                ' "WHERE a=? AND b=?". Because binding is positional, each name must appear once
                ' and in the order added.
                sqlParameterized = sqlParameterized.Replace(_parameters(n).name, "?")
            Next
        End If

        Return sqlParameterized
    End Function

    '/ Returns a string suitable for tracing
    Public Function GetSqlForLogging(parameterizedSql As String) As String
        Dim sqlForLogging As String = ""
        If parameterizedSql Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", _
                                                     0, New ErrorInfo())
        Else
            Dim n As Integer = 0
            sqlForLogging = parameterizedSql

            '/ For each parameter, longest name first, replace the name with the corresponding value
            For Each n In Enumerable.Range(0, _parameterCount).OrderByDescending(Function(i) _parameters(i).name.Length)
                ' The mask has a fixed length, so the trace does not reveal the length of the
                ' value either.
                If _parameters(n).sensitive = True Then
                    sqlForLogging = sqlForLogging.Replace(_parameters(n).name, "'**********'")
                Else
                    ' e.g. @name with value Smith turns "WHERE n=@name" into "WHERE n='Smith'".
                    ' Every value is quoted whatever its type; GetSqlForExecution gives the text to execute.
                    sqlForLogging = sqlForLogging.Replace(_parameters(n).name, "'" & _parameters(n).value.ToString() & "'")
                End If
            Next
        End If

        Return sqlForLogging
    End Function

    '/ For a provider that sends plain sql text: each parameter's real value, quoted, with a quote
    '/ in the value doubled so that it can't end the string.
    Public Function GetSqlForExecution(parameterizedSql As String) As String
        Dim sql As String = parameterizedSql
        For Each n As Integer In Enumerable.Range(0, _parameterCount).OrderByDescending(Function(i) _parameters(i).name.Length)
            sql = sql.Replace(_parameters(n).name, "'" & _parameters(n).value.ToString().Replace("'", "''") & "'")
        Next
        Return sql
    End Function

End Class
