''' <summary>
''' Three whole-number amounts, each starting at 0; PiPaymentResponse nests one as its amount. Being
''' Integer, they hold no fractional part, so any sub-unit value must be scaled before it is stored.
''' </summary>
Class PiAmount

    Private _totalAmount As Integer = 0
    Public Property totalAmount() As Integer
        Get
            Return _totalAmount
        End Get
        Set(ByVal Value As Integer)
            _totalAmount = Value
        End Set
    End Property

    Private _saleAmount As Integer = 0
    Public Property saleAmount() As Integer
        Get
            Return _saleAmount
        End Get
        Set(ByVal Value As Integer)
            _saleAmount = Value
        End Set
    End Property

    Private _surchargeAmount As Integer = 0
    Public Property surchargeAmount() As Integer
        Get
            Return _surchargeAmount
        End Get
        Set(ByVal Value As Integer)
            _surchargeAmount = Value
        End Set
    End Property
End Class
