''' <summary>
''' Card details as strings plus two flags; PiPaymentMethod creates one eagerly, so a payment method
''' always has a card object to fill. The strings start empty and no format is checked here, so
''' lastFourDigits and expiryDate hold whatever text is assigned.
''' </summary>
Class PiCard

    ''' <summary>
    ''' card and cardIdentifier are independent strings; setting one does not touch the other.
    ''' </summary>
    Private _card As String = ""
    Public Property card() As String
        Get
            Return _card
        End Get
        Set(ByVal Value As String)
            _card = Value
        End Set
    End Property

    Private _cardIdentifier As String = ""
    Public Property cardIdentifier() As String
        Get
            Return _cardIdentifier
        End Get
        Set(ByVal Value As String)
            _cardIdentifier = Value
        End Set
    End Property

    ''' <summary>
    ''' reusable starts True and save starts False, so a new card is marked reusable but not to be
    ''' saved unless a caller changes either flag.
    ''' </summary>
    Private _reusable As Boolean = True
    Public Property reusable() As Boolean
        Get
            Return _reusable
        End Get
        Set(ByVal Value As Boolean)
            _reusable = Value
        End Set
    End Property

    Private _save As Boolean = False
    Public Property save() As Boolean
        Get
            Return _save
        End Get
        Set(ByVal Value As Boolean)
            _save = Value
        End Set
    End Property

    Private _cardType As String = ""
    Public Property cardType() As String
        Get
            Return _cardType
        End Get
        Set(ByVal Value As String)
            _cardType = Value
        End Set
    End Property

    Private _lastFourDigits As String = ""
    Public Property lastFourDigits() As String
        Get
            Return _lastFourDigits
        End Get
        Set(ByVal Value As String)
            _lastFourDigits = Value
        End Set
    End Property

    Private _expiryDate As String = ""
    Public Property expiryDate() As String
        Get
            Return _expiryDate
        End Get
        Set(ByVal Value As String)
            _expiryDate = Value
        End Set
    End Property

End Class
