''' <summary>
''' Holds per-field table metadata: a display name, a value type, four independent flags and a
''' width, all fixed by the constructor and exposed as plain read/write properties with no
''' validation.
''' </summary>
Public Class TableFieldAttribute
    Inherits Attribute

    ''' <summary>
    ''' All seven values are positional and there is no parameterless constructor, so every use must
    ''' supply them; named property assignments in attribute syntax can still replace them
    ''' afterward.
    ''' </summary>
    Public Sub New(name As String, fieldType As Type, primaryKey As Boolean, canDisplay As Boolean, isSearchColumn As Boolean, isDbColumn As Boolean, fieldWidth As Integer)
        ' The name argument becomes DisplayName; no other name is kept.
        _displayName = name
        _fieldType = fieldType
        _primaryKey = primaryKey
        _canDisplay = canDisplay
        _isSearchColumn = isSearchColumn
        _isDbColumn = isDbColumn
        _fieldWidth = fieldWidth
    End Sub

    Private _displayName As String
    Public Property DisplayName As String
        Get
            Return _displayName
        End Get
        Set(ByVal Value As String)
            _displayName = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing here checks this Type against the member the attribute decorates.
    ''' </summary>
    Private _fieldType As Type
    Public Property FieldType As Type
        Get
            Return _fieldType
        End Get
        Set(ByVal Value As Type)
            _fieldType = Value
        End Set
    End Property

    ''' <summary>
    ''' The four flags are independent, so any combination is allowed, such as a searchable column
    ''' that is not displayed.
    ''' </summary>
    Private _primaryKey As Boolean
    Public Property PrimaryKey As Boolean
        Get
            Return _primaryKey
        End Get
        Set(ByVal Value As Boolean)
            _primaryKey = Value
        End Set
    End Property

    Private _canDisplay As Boolean
    Public Property CanDisplay As Boolean
        Get
            Return _canDisplay
        End Get
        Set(ByVal Value As Boolean)
            _canDisplay = Value
        End Set
    End Property

    Private _isSearchColumn As Boolean
    Public Property IsSearchColumn As Boolean
        Get
            Return _isSearchColumn
        End Get
        Set(ByVal Value As Boolean)
            _isSearchColumn = Value
        End Set
    End Property

    Private _isDbColumn As Boolean
    Public Property IsDbColumn As Boolean
        Get
            Return _isDbColumn
        End Get
        Set(ByVal Value As Boolean)
            _isDbColumn = Value
        End Set
    End Property

    ''' <summary>
    ''' Any Integer is accepted, including zero or negative values.
    ''' </summary>
    Private _fieldWidth As Integer
    Public Property FieldWidth As Integer
        Get
            Return _fieldWidth
        End Get
        Set(ByVal Value As Integer)
            _fieldWidth = Value
        End Set
    End Property
End Class
