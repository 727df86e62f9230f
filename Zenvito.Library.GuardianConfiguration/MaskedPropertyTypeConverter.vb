Imports System.ComponentModel

''' <summary>
''' Masks password properties when an object using this converter is shown in a property grid.
''' </summary>
Public Class MaskedPropertyTypeConverter
    Inherits TypeConverter

    Public Overrides Function GetProperties(ByVal context As ITypeDescriptorContext, ByVal value As Object, ByVal attributes() As System.Attribute) As PropertyDescriptorCollection

        ' Get the collection of properties
        Dim propertyDescriptorCollection As PropertyDescriptorCollection = TypeDescriptor.GetProperties(value, attributes)
        ' Create a new collection to avoid changing the source collection
        ' which can affect the design time property grid.
        Dim newPropertyDescriptorCollection As New PropertyDescriptorCollection(Nothing)

        ' Loop through the properties
        For Each propertyDescriptor As PropertyDescriptor In propertyDescriptorCollection
            ' Declare a string variable that will represent the value of the property displayed in the grid.

            Dim propertyStringValue As String = "<Password Set>"
            ' Only change the value of the password properties
            If propertyDescriptor.Name = "MspPassword" Or propertyDescriptor.Name = "IntegrationPassword" Or propertyDescriptor.Name = "RetailCloudPassword" Then
                ' Only these three exact names are wrapped. The same fixed text is passed whatever
                ' value the property holds.
                newPropertyDescriptorCollection.Add(New CustomPropertyDescriptor(propertyDescriptor, propertyDescriptor.Name, propertyStringValue))
            Else
                newPropertyDescriptorCollection.Add(propertyDescriptor)
            End If
        Next

        Return newPropertyDescriptorCollection
    End Function

    ''' <summary>
    ''' Returning True makes the grid call GetProperties, which is where the masking happens.
    ''' </summary>
    Public Overrides Function GetPropertiesSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function
End Class
