''' <summary>
''' Empty class that declares no members and adds no behavior.
''' </summary>
Public Class ConfigSettings

End Class
