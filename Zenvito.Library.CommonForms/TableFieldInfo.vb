' Builds a table of column metadata for a type, addressed by position, by reflecting over its
' public properties and copying the settings of each TableFieldAttribute found on them.
' ReadFieldInfo must run before any accessor, because it allocates the array the accessors read;
' until then the array is Nothing. After that, each accessor takes a position that follows the
' order GetProperties returned, from 0 to PropertyCount minus 1. The attribute's .NET type is
' turned into one of three SqlFieldDefinition field types, and GetPrimaryKeyColumn scans the table
' for the name of the key property.
Imports System.Reflection
Imports Zenvito.Library.Database


Public Class TableFieldInfo

    ''' <summary>
    ''' One slot per reflected property; a property without a TableFieldAttribute keeps the default
    ''' values of Nothing, False and zero.
    ''' </summary>
    Private Structure PROPERTY_ATTRIBUTES
        Public propertyInfo As PropertyInfo
        Public PropertyName As String
        Public DisplayName As String
        Public FieldType As SqlFieldDefinition.FieldType
        Public PrimaryKey As Boolean
        Public CanDisplay As Boolean
        Public IsSearchColumn As Boolean
        Public IsDbColumn As Boolean
        Public FieldWidth As Integer
    End Structure

    Private _objectType As Type
    Private _propertyAttributes() As PROPERTY_ATTRIBUTES
    Private _propertyCount As Integer

    Public Sub New(ByVal objectType As Type)
        _objectType = objectType
    End Sub

    Public Sub ReadFieldInfo()
        Dim meminfo() As PropertyInfo = _objectType.GetProperties()
        _propertyCount = 0
        For Each proMember As PropertyInfo In meminfo
            ' The array grows for every property, attributed or not, so slot i always matches
            ' meminfo(i); for a type with no properties this call allocates nothing.
            ReDim Preserve _propertyAttributes(_propertyCount)
            ' If more than one TableFieldAttribute is returned, each one overwrites the same slot,
            ' so the values of the last one remain.
            For Each dbAttribute As TableFieldAttribute In proMember.GetCustomAttributes(Of TableFieldAttribute)()
                _propertyAttributes(_propertyCount).propertyInfo = proMember
                _propertyAttributes(_propertyCount).PropertyName = proMember.Name
                _propertyAttributes(_propertyCount).DisplayName = dbAttribute.DisplayName
                ' Only String, Integer and DateTime are mapped; for example, an attribute type of
                ' Decimal leaves FieldType at its default zero value.
                Select Case dbAttribute.FieldType
                    Case GetType(String)
                        _propertyAttributes(_propertyCount).FieldType = SqlFieldDefinition.FieldType.text
                    Case GetType(Integer)
                        _propertyAttributes(_propertyCount).FieldType = SqlFieldDefinition.FieldType.numeric
                    Case GetType(DateTime)
                        _propertyAttributes(_propertyCount).FieldType = SqlFieldDefinition.FieldType.datetime
                End Select
                _propertyAttributes(_propertyCount).PrimaryKey = dbAttribute.PrimaryKey
                _propertyAttributes(_propertyCount).CanDisplay = dbAttribute.CanDisplay
                _propertyAttributes(_propertyCount).IsSearchColumn = dbAttribute.IsSearchColumn
                _propertyAttributes(_propertyCount).IsDbColumn = dbAttribute.IsDbColumn
                _propertyAttributes(_propertyCount).FieldWidth = dbAttribute.FieldWidth
            Next dbAttribute
            _propertyCount += 1
        Next proMember
    End Sub

    ''' <summary>
    ''' Each accessor indexes the array directly, so a position outside the array raises an
    ''' exception instead of returning a default.
    ''' </summary>
    Public Function GetPropertyInfo(ByVal propertyIndex As Integer) As PropertyInfo
        GetPropertyInfo = _propertyAttributes(propertyIndex).propertyInfo
    End Function

    Public Function GetPropertyType(ByVal propertyIndex As Integer) As SqlFieldDefinition.FieldType
        GetPropertyType = _propertyAttributes(propertyIndex).FieldType
    End Function

    Public Function CanDisplay(ByVal propertyIndex As Integer) As Boolean
        CanDisplay = _propertyAttributes(propertyIndex).CanDisplay
    End Function

    Public Function IsPrimaryKey(ByVal propertyIndex As Integer) As Boolean
        IsPrimaryKey = _propertyAttributes(propertyIndex).PrimaryKey
    End Function

    Public Function GetDisplayName(ByVal propertyIndex As Integer) As String
        GetDisplayName = _propertyAttributes(propertyIndex).DisplayName
    End Function

    Public Function GetPropertyName(ByVal propertyIndex As Integer) As String
        GetPropertyName = _propertyAttributes(propertyIndex).PropertyName
    End Function

    Public Function IsSearchColumn(ByVal propertyIndex As Integer) As Boolean
        IsSearchColumn = _propertyAttributes(propertyIndex).IsSearchColumn
    End Function

    Public Function IsDbColumn(ByVal propertyIndex As Integer) As Boolean
        Return _propertyAttributes(propertyIndex).IsDbColumn
    End Function

    Public Function GetFieldWidth(ByVal propertyIndex As Integer) As Integer
        Return _propertyAttributes(propertyIndex).FieldWidth
    End Function

    ''' <summary>
    ''' The loop does not stop at the first match: with key properties Id at 0 and Code at 3 it
    ''' returns Code, and with none it returns an empty string.
    ''' </summary>
    Public Function GetPrimaryKeyColumn() As String
        Dim i As Integer
        GetPrimaryKeyColumn = ""
        For i = 0 To _propertyCount - 1 Step 1
            If (_propertyAttributes(i).PrimaryKey = True) Then
                GetPrimaryKeyColumn = _propertyAttributes(i).PropertyName
            End If
        Next i
    End Function

    ''' <summary>
    ''' Setting this changes only the bound that GetPrimaryKeyColumn loops to; the array keeps its
    ''' size.
    ''' </summary>
    Public Property PropertyCount() As Integer
        Get
            Return _propertyCount
        End Get
        Set(ByVal Value As Integer)
            _propertyCount = Value
        End Set
    End Property

End Class
