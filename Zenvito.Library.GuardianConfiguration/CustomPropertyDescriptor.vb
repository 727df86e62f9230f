Imports System.ComponentModel

''' <summary>
''' Stands in for a property in a property grid and shows a fixed text instead of its value, as
''' MaskedPropertyTypeConverter does for passwords. A value typed into the grid is still written to
''' the property it stands for.
''' </summary>
Public Class CustomPropertyDescriptor
    Inherits PropertyDescriptor

    Private ReadOnly _propertyDescriptor As PropertyDescriptor
    Private ReadOnly _displayValue As String

    Public Sub New(ByVal propertyDescriptor As PropertyDescriptor, ByVal name As String, ByVal displayValue As String)
        MyBase.New(name, propertyDescriptor.Attributes.Cast(Of System.Attribute).ToArray())
        _propertyDescriptor = propertyDescriptor
        _displayValue = displayValue
    End Sub

    Public Overrides ReadOnly Property ComponentType As Type
        Get
            Return _propertyDescriptor.ComponentType
        End Get
    End Property

    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return _propertyDescriptor.IsReadOnly
        End Get
    End Property

    Public Overrides ReadOnly Property PropertyType As Type
        Get
            Return _propertyDescriptor.PropertyType
        End Get
    End Property

    Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
        Return _propertyDescriptor.CanResetValue(component)
    End Function

    Public Overrides Function GetValue(ByVal component As Object) As Object
        Return _displayValue
    End Function

    Public Overrides Sub ResetValue(ByVal component As Object)
        _propertyDescriptor.ResetValue(component)
    End Sub

    Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
        _propertyDescriptor.SetValue(component, value)
    End Sub

    Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
        Return _propertyDescriptor.ShouldSerializeValue(component)
    End Function

End Class
