Imports System.Text
Imports Zenvito.Library.Common

''' <summary>
''' What a DatabaseAccessor needs to reach one database: the provider, the connection string built
''' for that provider and the schema that prefixes table names.
''' </summary>
Public Class DatabaseConnectionInfo

    Private _provider As DatabaseAccessor.Provider = DatabaseAccessor.Provider.NotSet
    Private _connectionString As String = ""
    Private _schema As String = ""

    ''' <summary>
    ''' A connection string given whole, for any provider.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal schema As String, ByVal provider As DatabaseAccessor.Provider)
        _connectionString = ConvertNothingToString(connectionString)
        _schema = ConvertNothingToString(schema)
        _provider = provider
    End Sub

    ''' <summary>
    ''' The SQL service reached over TCP; readTimeout is in milliseconds. The protocol version stays
    ''' 0, which selects the current one. The Boolean is False in every caller.
    ''' </summary>
    Public Sub New(ByVal ipAddress As String, ByVal portNumber As Integer, ByVal readTimeout As Integer, ByVal salt As String, _
                   ByVal schema As String, ByVal database As String, ByVal reserved As Boolean)
        Me.New(ipAddress, portNumber, readTimeout, salt, 0, schema, reserved, database)
    End Sub

    ''' <summary>
    ''' The SQL service (AppServer) with a protocol version, one of
    ''' ApplicationConstants.SqlServiceConstants. The Boolean is False in every caller.
    ''' </summary>
    Public Sub New(ByVal ipAddress As String, ByVal portNumber As Integer, ByVal readTimeout As Integer, ByVal salt As String, _
                   ByVal protocolVersion As Integer, ByVal schema As String, ByVal reserved As Boolean, ByVal database As String)
        Dim builder As New SqlServiceConnectionStringBuilder()
        builder.IpAddress = ipAddress
        builder.PortNumber = portNumber
        builder.ReadTimeout = readTimeout
        builder.Salt = salt
        builder.ProtocolVersion = protocolVersion
        builder.Database = database
        _connectionString = builder.ConnectionString()
        _schema = ConvertNothingToString(schema)
        _provider = DatabaseAccessor.Provider.SqlService
    End Sub

    ''' <summary>
    ''' SQL Server, ODBC or OLE DB. datasource is the SQL Server instance, or the DSN for ODBC and
    ''' OLE DB; the database name is used by SQL Server and OLE DB. A trusted connection uses the
    ''' Windows login instead of userId and password. The Boolean is False in every caller.
    ''' </summary>
    Public Sub New(ByVal datasource As String, ByVal database As String, ByVal userId As String, ByVal password As String, _
                   ByVal schema As String, ByVal trusted As Boolean, ByVal reserved As Boolean, ByVal provider As DatabaseAccessor.Provider)
        Dim sb As New StringBuilder()
        Select Case provider
            Case DatabaseAccessor.Provider.SqlServer
                sb.Append("Data Source=").Append(datasource).Append(";Initial Catalog=").Append(database).Append(";")
                If trusted Then
                    sb.Append("Integrated Security=SSPI;")
                Else
                    sb.Append("User Id=").Append(userId).Append(";Password=").Append(password).Append(";")
                End If
            Case DatabaseAccessor.Provider.ODBC, DatabaseAccessor.Provider.OleDb
                If provider = DatabaseAccessor.Provider.OleDb Then sb.Append("Provider=MSDASQL;")
                sb.Append("DSN=").Append(datasource).Append(";")
                If provider = DatabaseAccessor.Provider.OleDb AndAlso Not String.IsNullOrEmpty(database) Then sb.Append("DATABASE=").Append(database).Append(";")
                If trusted Then
                    sb.Append("Trusted_Connection=Yes;")
                Else
                    sb.Append("UID=").Append(userId).Append(";PWD=").Append(password).Append(";")
                End If
        End Select
        _connectionString = sb.ToString()
        _schema = ConvertNothingToString(schema)
        _provider = provider
    End Sub

    ''' <summary>
    ''' Puts the schema in front of a table name, e.g. "dbo.Merchants_T"; without a schema the name
    ''' is returned as it is.
    ''' </summary>
    Public Function ConstructTableName(ByVal tableName As String) As String
        If _schema.Length = 0 Then Return tableName
        Return _schema & "." & tableName
    End Function

    Public ReadOnly Property DatabaseProvider() As DatabaseAccessor.Provider
        Get
            Return _provider
        End Get
    End Property

    Public ReadOnly Property ConnectionString() As String
        Get
            Return _connectionString
        End Get
    End Property

End Class
