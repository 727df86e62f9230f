''' <summary>
''' Holds the result of a fuel card balance enquiry: the card balance, a response code and a
''' transaction reference. A new instance reads as Declined, with zero balance and reference, until
''' a caller sets the properties.
''' </summary>
Public Class FuelBalanceInfo

    Public Enum FuelBalanceResponseCode
        ''' <summary>
        ''' Members 0 to 11 are the distinct codes. Later members are aliases that share these
        ''' numbers, so Enum.ToString on a shared value may return either name.
        ''' </summary>
        Authorised = 0
        CardNoSupported = 1
        CardExpired = 2
        InvalidCurrency = 3
        InsufficientFunds = 4
        Declined = 5
        CardNotFound = 6
        InvalidPin = 7
        ' PayRouter's other fuel card balance answers
        NoReload = 8
        LimitExceeded = 9
        InvalidTrackData = 10
        ProcessingError = 11
        ' The callers' other names
        eAuthorised = Authorised
        eCardNotSupported = CardNoSupported
        CARDNOTACCEPTED = CardNoSupported
        eCardExpired = CardExpired
        InvalidExpiryDate = CardExpired
        eInvalidCurrency = InvalidCurrency
        eInsufficientFunds = InsufficientFunds
        eCardRefused = Declined
        eCardNotFound = CardNotFound
        InvalidCardNumber = CardNotFound
    End Enum
#Region "Properties"

    Private _cardBalance As Integer = 0
    Public Property CardBalance() As Integer
        Get
            Return _cardBalance
        End Get
        Set(ByVal Value As Integer)
            _cardBalance = Value
        End Set
    End Property


    ''' <summary>
    ''' Without this initialiser the field would default to 0, which is Authorised. Starting at
    ''' Declined makes an unset result read as a failure.
    ''' </summary>
    Private _responseCode As FuelBalanceResponseCode = FuelBalanceResponseCode.Declined
    Public Property ResponseCode() As FuelBalanceResponseCode
        Get
            Return _responseCode
        End Get
        Set(ByVal Value As FuelBalanceResponseCode)
            _responseCode = Value
        End Set
    End Property


    Private _transactionReference As Integer = 0
    Public Property TransactionReference() As Integer
        Get
            Return _transactionReference
        End Get
        Set(ByVal Value As Integer)
            _transactionReference = Value
        End Set
    End Property
#End Region

End Class
