''' <summary>
''' Billing address as seven free-text strings, all starting empty and none validated here.
''' PiPaymentRequest creates one up front, so its billingAddress is never Nothing unless a caller
''' assigns Nothing.
''' </summary>
Class PiBillingAddress
    Private _address1 As String = ""
    Public Property address1() As String
        Get
            Return _address1
        End Get
        Set(ByVal Value As String)
            _address1 = Value
        End Set
    End Property

    Private _address2 As String = ""
    Public Property address2() As String
        Get
            Return _address2
        End Get
        Set(ByVal Value As String)
            _address2 = Value
        End Set
    End Property

    ''' <summary>
    ''' The three address lines are independent, and any of them may stay empty.
    ''' </summary>
    Private _address3 As String = ""
    Public Property address3() As String
        Get
            Return _address3
        End Get
        Set(ByVal Value As String)
            _address3 = Value
        End Set
    End Property

    Private _city As String = ""
    Public Property city() As String
        Get
            Return _city
        End Get
        Set(ByVal Value As String)
            _city = Value
        End Set
    End Property

    Private _postalCode As String = ""
    Public Property postalCode() As String
        Get
            Return _postalCode
        End Get
        Set(ByVal Value As String)
            _postalCode = Value
        End Set
    End Property

    ''' <summary>
    ''' country and state are plain strings with no format enforced here; state stays empty when not
    ''' set and does not depend on country.
    ''' </summary>
    Private _country As String = ""
    Public Property country() As String
        Get
            Return _country
        End Get
        Set(ByVal Value As String)
            _country = Value
        End Set
    End Property

    Private _state As String = ""
    Public Property state() As String
        Get
            Return _state
        End Get
        Set(ByVal Value As String)
            _state = Value
        End Set
    End Property


End Class
