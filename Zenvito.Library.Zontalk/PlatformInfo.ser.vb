' Serializable holder of three name strings that start empty rather than Nothing.
Option Explicit On
Option Strict On

<Serializable()>
Public Class PlatformInfo
  Public Property PlatFormName As String
  Public Property EpromId As String
  Public Property ApplicationName As String

  Public Sub New()
    MyBase.New()
    ApplicationName = String.Empty
    EpromId = String.Empty
    PlatFormName = String.Empty
  End Sub

End Class
