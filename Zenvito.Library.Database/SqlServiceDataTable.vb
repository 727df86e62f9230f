' Declares an empty class whose constructor does nothing and holds no state.
Option Explicit On
Option Strict On

Imports Zenvito.Library.Common
Imports Zenvito.Library.Communications

Public Class SqlServiceDataTable

    Public Sub New()

    End Sub

End Class
