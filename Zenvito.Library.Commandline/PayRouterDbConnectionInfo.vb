Imports Microsoft.Win32
Imports Zenvito.Library.Common
Imports Zenvito.Library.Database

''' <summary>
''' Database connection info of an installed PayRouter service, read from its registry key
''' HKLM\SYSTEM\CurrentControlSet\Services\&lt;service&gt;\Parameters. The values are named like the
''' command-line switches without the dash (dbprovider, datasource, database, dbuserid, dbpassword,
''' dbschema, trusted, dbconnectionstring, sqlserviceipaddress, sqlserviceipportno,
''' sqlservicesalt); the transaction, APM and archive databases use the same names with the prefix
''' "transaction", "apm" or "archive". Each getter returns Nothing when the key or the provider is
''' missing.
''' </summary>
Public Class PayRouterDbConnectionInfo

    Private Const DefaultServiceName As String = "payrouter1"
    Private _errorInfo As ErrorInfo

    Public Function GetDatabaseConnectionInfo() As DatabaseConnectionInfo
        Return ReadConnectionInfo(DefaultServiceName, "")
    End Function

    Public Function GetTransactionDatabaseConnectionInfo() As DatabaseConnectionInfo
        Return ReadConnectionInfo(DefaultServiceName, "transaction")
    End Function

    Public Function GetAPMDatabaseConnectionInfo() As DatabaseConnectionInfo
        Return ReadConnectionInfo(DefaultServiceName, "apm")
    End Function

    ''' <summary>
    ''' An empty service name reads the default service, payrouter1.
    ''' </summary>
    Public Function GetArchiveDatabaseConnectionInfo(ByVal serviceName As String) As DatabaseConnectionInfo
        If String.IsNullOrEmpty(serviceName) Then serviceName = DefaultServiceName
        Return ReadConnectionInfo(serviceName, "archive")
    End Function

    Private Function ReadConnectionInfo(ByVal serviceName As String, ByVal prefix As String) As DatabaseConnectionInfo
        Dim provider As DatabaseAccessor.Provider = DatabaseAccessor.Provider.NotSet

        Try
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\" & serviceName & "\Parameters", False)
                If key Is Nothing Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, Concatenate("No registry settings for service ", serviceName), 0, _errorInfo)
                    Return Nothing
                End If

                Dim value = Function(name As String) CStr(key.GetValue(prefix & name, ""))

                Select Case value("dbprovider").ToLower
                    Case "sqlserver"
                        provider = DatabaseAccessor.Provider.SqlServer
                    Case "odbc"
                        provider = DatabaseAccessor.Provider.ODBC
                    Case "oledb"
                        provider = DatabaseAccessor.Provider.OleDb
                    Case "sqlservice"
                        provider = DatabaseAccessor.Provider.SqlService
                    Case Else
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, Concatenate("No database provider in the registry of service ", serviceName), 0, _errorInfo)
                        Return Nothing
                End Select

                If value("dbconnectionstring").Length > 0 Then
                    Return New DatabaseConnectionInfo(value("dbconnectionstring"), value("dbschema"), provider)
                ElseIf provider = DatabaseAccessor.Provider.SqlService Then
                    Return New DatabaseConnectionInfo(value("sqlserviceipaddress"), ConvertToInt(value("sqlserviceipportno")), 60000, value("sqlservicesalt"), value("dbschema"), value("database"), False)
                Else
                    Return New DatabaseConnectionInfo(value("datasource"), value("database"), value("dbuserid"), value("dbpassword"), value("dbschema"), value("trusted") = "1", False, provider)
                End If
            End Using
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo)
            Return Nothing
        End Try
    End Function

End Class
