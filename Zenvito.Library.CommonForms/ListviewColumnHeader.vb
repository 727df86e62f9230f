Imports System.Windows.Forms

''' <summary>
''' A list view column that also records whether it may be sorted and what kind of values it holds.
''' </summary>
Public Class ListviewColumnHeader
    Inherits ColumnHeader

    Public Enum FieldType
        TEXT
    End Enum

    Private _sortable As Boolean
    Private _columnFieldType As FieldType

    Public Sub New(ByVal text As String, ByVal width As Integer, ByVal textAlign As HorizontalAlignment, ByVal sortable As Boolean, ByVal columnFieldType As FieldType)
        MyBase.New()
        Me.Text = text
        Me.Width = width
        Me.TextAlign = textAlign
        _sortable = sortable
        _columnFieldType = columnFieldType
    End Sub

    Public ReadOnly Property Sortable() As Boolean
        Get
            Return _sortable
        End Get
    End Property

    Public ReadOnly Property ColumnFieldType() As FieldType
        Get
            Return _columnFieldType
        End Get
    End Property

End Class
