' Defines the row-reading side. ExecuteReader takes a SqlFieldDefinition by reference, and results
' come back either one DatabaseRecord at a time or as a whole DataTable. CloseReader, CancelQuery
' and the status properties sit alongside.
Option Explicit On
Option Strict On

Imports Zenvito.Library.Common

Public Interface IDatabaseReader

    Function ExecuteReader(ByVal sql As String, ByVal asyncExecute As Boolean, ByRef fieldDefinition As SqlFieldDefinition) As Integer
    Function ExecuteReader(ByVal sql As String, ByVal asyncExecute As Boolean, ByRef fieldDefinition As SqlFieldDefinition, ByRef queryParameters As QueryParameters) As Integer

    Function GetRecord() As DatabaseRecord
    Function GetDataTable() As DataTable

    Sub CloseReader()

    Sub CancelQuery()

    ReadOnly Property ErrorInformation() As Zenvito.Library.Common.ErrorInfo
    ReadOnly Property HaveRecords() As Boolean
    ReadOnly Property ExecutionTime() As Integer

End Interface
