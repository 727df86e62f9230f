Imports Zenvito.Library.Common

''' <summary>
''' The public face of the providers: it makes the provider that its DatabaseConnectionInfo names
''' and hands every call on to it. Connect and ExecuteScaler return 0 on success, ExecuteNonQuery
''' a row count or -1.
''' </summary>
Public Class DatabaseAccessor

    ''' <summary>
    ''' AppServer shares the value of SqlService, so the constructor's Case Provider.SqlService also
    ''' picks it up. NotSet is what a DatabaseConnectionInfo holds until a provider is given, and it
    ''' falls into Case Else.
    ''' </summary>
    Public Enum Provider
        NotSet
        SqlServer
        ODBC
        OleDb
        SqlService
        ''' <summary>The SQL service as the COM callers name it.</summary>
        AppServer = SqlService
    End Enum

    ''' <summary>
    ''' Only success is named; any other Connect result is the provider's own code, or 1 when there
    ''' is no provider.
    ''' </summary>
    Public Enum ConnectionResult
        SUCCESS = 0
    End Enum

    ''' <summary>Seconds a command may run, the ADO.NET default.</summary>
    Private Const CommandTimeout As Integer = 30

    ''' <summary>
    ''' Stays Nothing when construction got a null connectionInfo or an unlisted provider. Every
    ''' member below checks this before delegating.
    ''' </summary>
    Private _provider As IDatabaseProvider
    ''' <summary>
    ''' Handed to ApplicationLog.Log only by the constructor's failure paths. ErrorInformation reads
    ''' it only while no provider exists.
    ''' </summary>
    Private _errorInfo As ErrorInfo

    Public Sub New(ByVal connectionInfo As DatabaseConnectionInfo)
        ' The object is still created, so a later Connect returns 1 instead of throwing.
        If connectionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Sub
        End If

        Select Case connectionInfo.DatabaseProvider
            Case Provider.SqlServer
                ' The three ADO.NET-style providers take the timeout; the SQL service provider
                ' gets only its connection string.
                _provider = New SqlServerProvider(connectionInfo.ConnectionString, CommandTimeout)
            Case Provider.ODBC
                _provider = New OdbcProvider(connectionInfo.ConnectionString, CommandTimeout)
            Case Provider.OleDb
                _provider = New OleDbProvider(connectionInfo.ConnectionString, CommandTimeout)
            Case Provider.SqlService
                _provider = New SqlServiceProvider(connectionInfo.ConnectionString)
            Case Else
                ' Reached for NotSet and for any value not listed above, leaving _provider as
                ' Nothing.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "No database provider set", 0, _errorInfo, -1)
        End Select
    End Sub

    ''' <summary>
    ''' Every caller passes False for the Boolean; it changes nothing here.
    ''' </summary>
    Public Sub New(ByVal connectionInfo As DatabaseConnectionInfo, ByVal reserved As Boolean)
        Me.New(connectionInfo)
    End Sub

    Public Function Connect() As Integer
        ' 1 here differs from ConnectionResult.SUCCESS (0), so a caller testing for 0 treats a
        ' missing provider as a failed connect.
        If _provider Is Nothing Then Return 1
        Return _provider.Connect()
    End Function

    Public Sub Disconnect()
        If _provider IsNot Nothing Then _provider.Disconnect()
    End Sub

    ''' <summary>
    ''' Without a provider the transaction calls do nothing and report nothing. Nothing here checks
    ''' that Connect ran first.
    ''' </summary>
    Public Sub BeginTransaction()
        If _provider IsNot Nothing Then _provider.BeginTransaction()
    End Sub

    Public Sub RollbackTransaction()
        If _provider IsNot Nothing Then _provider.RollbackTransaction()
    End Sub

    Public Sub CommitTransaction()
        If _provider IsNot Nothing Then _provider.CommitTransaction()
    End Sub

    Public Function ExecuteNonQuery(ByVal sql As String, ByVal asyncExecute As Boolean) As Integer
        If _provider Is Nothing Then Return -1
        Return _provider.ExecuteNonQuery(sql, asyncExecute)
    End Function

    ''' <summary>
    ''' queryParameters is passed ByRef, so a provider that reassigns it changes the caller's
    ''' variable.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal sql As String, ByVal asyncExecute As Boolean, ByRef queryParameters As QueryParameters) As Integer
        If _provider Is Nothing Then Return -1
        Return _provider.ExecuteNonQuery(sql, asyncExecute, queryParameters)
    End Function

    Public Function ExecuteScaler(ByVal sql As String, ByRef retrievedValue As String, ByRef fieldDefinition As SqlFieldDefinition) As Integer
        ' Without a provider, retrievedValue and fieldDefinition are left as the caller passed
        ' them.
        If _provider Is Nothing Then Return 1
        Return _provider.ExecuteScaler(sql, retrievedValue, fieldDefinition)
    End Function

    Public Function ExecuteScaler(ByVal sql As String, ByRef retrievedValue As String, ByRef fieldDefinition As SqlFieldDefinition, ByRef queryParameters As QueryParameters) As Integer
        If _provider Is Nothing Then Return 1
        Return _provider.ExecuteScaler(sql, retrievedValue, fieldDefinition, queryParameters)
    End Function

    ''' <summary>
    ''' Nothing until Connect has succeeded.
    ''' </summary>
    Public Function GetDatabaseReader() As IDatabaseReader
        If _provider Is Nothing Then Return Nothing
        Return _provider.GetDatabaseReader()
    End Function

    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            ' Once a provider exists, its error information is returned. Anything logged during
            ' construction is then not reported.
            If _provider IsNot Nothing Then Return _provider.ErrorInformation
            If _errorInfo Is Nothing Then Return New ErrorInfo()
            Return _errorInfo.GetCopy()
        End Get
    End Property

End Class
