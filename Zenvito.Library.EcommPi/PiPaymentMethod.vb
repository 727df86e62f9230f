''' <summary>
''' Wraps one PiCard, created with the object, so card starts non-Nothing.
''' </summary>
Class PiPaymentMethod
    Private _card As New PiCard

    Public Property card() As PiCard
        Get
            Return _card
        End Get
        Set(ByVal Value As PiCard)
            _card = Value
        End Set
    End Property
End Class
