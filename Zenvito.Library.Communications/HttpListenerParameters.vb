''' <summary>
''' Holds the listener's URL prefix and whether client certificates must pass validation.
''' </summary>
Public Class HttpListenerParameters

    Public Property Prefix() As String
    Public Property ClientCertificateEnabled As Boolean = False

End Class
