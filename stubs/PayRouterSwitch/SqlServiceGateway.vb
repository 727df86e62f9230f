' STAND-IN PayRouter switch (see PayRouterSwitch.vb): the SQL service that 024's SqlServiceCommand
' talks to through 029's SqlServicePacket, handed on to a database over ODBC (System.Data.Odbc, the
' connection string given with -odbc). One ODBC connection per client connection.
'
' Request payload: command, data, SHA-1 of (command, data, salt). Commands: SETCOMMIT1, COMMIT and
' ROLLBACK (a transaction), FETCH and DESTROY (data = query id), anything else is SQL text run as
' it is. Response payload: data, hash, field names (":"), record count. SQL returning rows answers
' a query id, then each FETCH answers rows (fields joined by ":", rows by character 29) until error
' 22700 says there are no more; other SQL answers the number of rows it changed.

Imports System.Data.Odbc
Imports System.Globalization
Imports Zenvito.Library.Encryption

Friend Class SqlServiceGateway
    Public Const SQL_SERVICE As String = "SQ"
    Private Const NO_MORE_DATA As Integer = 22700
    Private Const SQL_ERROR As Integer = 22600
    Private Const ROWS_PER_FETCH As Integer = 50

    Private Class Query
        Public FieldNames As String = ""
        Public Rows As New List(Of String)
        Public NextRow As Integer
    End Class

    Private ReadOnly _settings As SwitchSettings
    Private _connection As OdbcConnection
    Private _transaction As OdbcTransaction
    Private ReadOnly _queries As New Dictionary(Of Integer, Query)
    Private _nextQuery As Integer = 1

    Public Sub New(ByVal settings As SwitchSettings)
        _settings = settings
    End Sub

    Public Function Handle(ByVal request As SwitchPacket) As SwitchPacket
        Dim f() As String = SwitchPacket.Fields(request.Payload)
        If f.Length < 3 OrElse Not String.Equals(Sha1(f(0) & f(1) & _settings.SqlSalt), f(2), StringComparison.OrdinalIgnoreCase) Then
            Return request.Reply("E", "Hash in sql service request packet does not match", SQL_ERROR)
        End If
        Try
            Select Case f(0).Trim().ToUpperInvariant()
                Case "SETCOMMIT1"
                    _transaction = Connection().BeginTransaction()
                    Return Respond(request, "1", "", 1)
                Case "COMMIT", "ROLLBACK"
                    If _transaction IsNot Nothing Then
                        If f(0).Trim().ToUpperInvariant() = "COMMIT" Then _transaction.Commit() Else _transaction.Rollback()
                        _transaction = Nothing
                    End If
                    Return Respond(request, "0", "", 1)
                Case "FETCH"
                    Dim query As Query = Nothing
                    If Not _queries.TryGetValue(TextUtils.ConvertToInt(f(1)), query) OrElse query.NextRow >= query.Rows.Count Then
                        Return request.Reply("E", "No more data", NO_MORE_DATA)
                    End If
                    Dim count As Integer = If(Batched(request.Version), Math.Min(ROWS_PER_FETCH, query.Rows.Count - query.NextRow), 1)
                    Dim rows As String = String.Join(ChrW(29), query.Rows.GetRange(query.NextRow, count))
                    query.NextRow += count
                    Return Respond(request, rows, query.FieldNames, count)
                Case "DESTROY"
                    _queries.Remove(TextUtils.ConvertToInt(f(1)))
                    Return Respond(request, "0", "", 1)
                Case Else
                    Return Execute(request, f(0))
            End Select
        Catch ex As Exception
            Return request.Reply("E", "SQL service failure - " & ex.Message, SQL_ERROR)
        End Try
    End Function

    Private Function Execute(ByVal request As SwitchPacket, ByVal sql As String) As SwitchPacket
        Using command As New OdbcCommand(sql, Connection(), _transaction)
            Using reader As OdbcDataReader = command.ExecuteReader()
                If reader.FieldCount = 0 Then Return Respond(request, CStr(reader.RecordsAffected), "", 1)
                Dim query As New Query
                query.FieldNames = String.Join(":", Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader.GetName(i)))
                While reader.Read()
                    query.Rows.Add(String.Join(":", Enumerable.Range(0, reader.FieldCount).Select(Function(i) Text(reader.GetValue(i)))))
                End While
                Dim id As Integer = _nextQuery
                _nextQuery += 1
                _queries(id) = query
                Return Respond(request, CStr(id), query.FieldNames, 1)
            End Using
        End Using
    End Function

    Private Shared Function Text(ByVal value As Object) As String
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
        If TypeOf value Is Boolean Then Return If(CBool(value), "1", "0")
        If TypeOf value Is Date Then Return CDate(value).ToString("yyyyMMddHHmmss")
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

    Private Function Connection() As OdbcConnection
        If _connection Is Nothing Then
            _connection = New OdbcConnection(_settings.OdbcConnectionString)
            _connection.Open()
        End If
        Return _connection
    End Function

    ''' <summary>
    ''' SqlServiceCommand takes rows in batches from its protocol V15 on, 029's ProtocolVersion
    ''' ordinal 15 (10 x major + minor - 33), "4.8" in the header; up to "4.0" one row a FETCH.
    ''' </summary>
    Private Shared Function Batched(ByVal version As String) As Boolean
        Dim parts() As String = version.Split("."c)
        Return TextUtils.ConvertToInt(parts(0)) * 10 + If(parts.Length > 1, TextUtils.ConvertToInt(parts(1)), 0) - 33 >= 15
    End Function

    Private Function Respond(ByVal request As SwitchPacket, ByVal data As String, ByVal fieldNames As String, ByVal recordCount As Integer) As SwitchPacket
        Dim hash As String = Sha1(data & _settings.SqlSalt & fieldNames & CStr(recordCount))
        Return request.Reply(SQL_SERVICE, SwitchPacket.Csv(data, hash, fieldNames, CStr(recordCount)))
    End Function

    Private Shared Function Sha1(ByVal text As String) As String
        Dim result As String = ""
        Call New Hash().GenerateHash(Hash.HashType.Sha1Hash, text, result)
        Return result
    End Function

    Public Sub Close()
        If _connection IsNot Nothing Then _connection.Close()
    End Sub
End Class
