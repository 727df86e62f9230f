Imports System.ComponentModel

''' <summary>
''' Grid labels and descriptions by resource key: each attribute reads its text from
''' My.Resources.GuardianConfigResources, so the grids show the strings of the current culture.
''' </summary>
Public Class ResourceManagerClass

    <AttributeUsage(AttributeTargets.Property)>
    Public Class LocalizedDisplayNameAttribute
        Inherits DisplayNameAttribute

        Public Sub New(ByVal resourceKey As String)
            MyBase.New(My.Resources.GuardianConfigResources.ResourceManager.GetString(resourceKey, My.Resources.GuardianConfigResources.Culture))
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Property)>
    Public Class LocalizedDescriptionAttribute
        Inherits DescriptionAttribute

        Public Sub New(ByVal resourceKey As String)
            MyBase.New(My.Resources.GuardianConfigResources.ResourceManager.GetString(resourceKey, My.Resources.GuardianConfigResources.Culture))
        End Sub
    End Class

End Class
