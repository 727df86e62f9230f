Imports Zenvito.Library.Zontalk

''' <summary>
''' The program's transfer object, made at start from the client configuration. The transfers
''' themselves run through 010's RunZontalkProfile.
''' </summary>
Public Class TZontalkProtocol

    Private ReadOnly _config As TZontalkClientConfig

    Public Sub New(config As TZontalkClientConfig)
        _config = config
    End Sub

End Class
