' A contract for objects that insert, update, delete, find a primary key and select their own
' data, each step taking a CommandBuilder.
Imports System.Windows.Forms
Imports System.Collections.Generic

Public Interface ICrud
        Function InsertData(ByVal obj As CommandBuilder) As Integer
        Function UpdateData(ByVal obj As CommandBuilder) As Integer
        Function DeleteData(ByVal obj As CommandBuilder) As Integer
        Function GetPrimaryKey(ByVal obj As CommandBuilder) As Integer
        ''' <summary>
        ''' Results are a sequence of ICrud, so selected rows come back as objects that implement
        ''' this same contract.
        ''' </summary>
        Function SelectData(ByVal obj As CommandBuilder) As IEnumerable(Of ICrud)
        Property IsDataModified() As Boolean
    End Interface
