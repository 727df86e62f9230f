' Gives a property grid a drop-down of installed font names for a string property. The list is
' read once, when the converter is created, and is marked exclusive so that only listed names can
' be chosen.
Imports System.ComponentModel

Public Class WindowsFonts
    Inherits StringConverter

    Dim _fontTypes() As String

    Public Sub New()

        _fontTypes = GuardianConfigurationLibrary.GetInstalledFonts()

    End Sub

    Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection

        Return New StandardValuesCollection(_fontTypes)

    End Function

    Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean

        Return True

    End Function

    Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean

        Return True

    End Function
End Class
