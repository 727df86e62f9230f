Imports Zenvito.Library.Database

''' <summary>
''' The database an ICrud record's insert, update, delete and select run against.
''' </summary>
Public Class CommandBuilder

    Private _database As DatabaseAccessor

    Public Sub New(ByVal database As DatabaseAccessor)
        _database = database
    End Sub

    Public ReadOnly Property Database() As DatabaseAccessor
        Get
            Return _database
        End Get
    End Property

End Class
