''' <summary>
''' Holds one status string, empty until set; PiPaymentResponse nests one as ThreeDSecure.
''' </summary>
Class Pi3DSecure

    Private _status As String = ""
    Public Property status() As String
        Get
            Return _status
        End Get
        Set(ByVal Value As String)
            _status = Value
        End Set
    End Property

End Class
