' Defines what a database back end offers its callers. It opens and closes a connection and
' brackets work in transactions. It runs non-query and single-value statements, with or without
' query parameters. It also hands out a reader for row results and reports error details and
' execution time.
Option Explicit On
Option Strict On

Imports Zenvito.Library.Common
Imports Zenvito.Library.Communications



Interface IDatabaseProvider

    Function Connect() As Integer
    Sub Disconnect()

    Sub BeginTransaction()
    Sub RollbackTransaction()
    Sub CommitTransaction()

    Function ExecuteNonQuery(sql As String, asyncExecute As Boolean) As Integer
    Function ExecuteNonQuery(sql As String, asyncExecute As Boolean, ByRef queryParameters As QueryParameters) As Integer

    Function ExecuteScaler(sql As String, ByRef retrievedValue As String, ByRef fieldDefinition As SqlFieldDefinition) As Integer
    Function ExecuteScaler(sql As String, ByRef retrievedValue As String, ByRef fieldDefinition As SqlFieldDefinition, ByRef queryParameters As QueryParameters) As Integer

    Function IsAsyncModeSupported() As Boolean
    Function GetDatabaseReader() As IDatabaseReader

    Sub CancelQuery()

    ReadOnly Property ErrorInformation As ErrorInfo

    ReadOnly Property ExecutionTime As Integer

End Interface
