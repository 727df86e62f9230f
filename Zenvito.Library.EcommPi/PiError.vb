''' <summary>
''' Error code and description pair; code starts at 0 from the Integer default and description
''' starts empty, and nothing here validates either.
''' </summary>
Class PiError
    Private _code As Integer
    Public Property code() As Integer
        Get
            Return _code
        End Get
        Set(ByVal Value As Integer)
            _code = Value
        End Set
    End Property

    Private _description As String = ""
    Public Property description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property

End Class
