''' <summary>
''' Credential-usage settings defaulting to cofUsage "Subsequent", initiatedType "MIT" and mitType
''' "Unscheduled", with the recurring and instalment fields empty. PiPaymentRequest creates one
''' eagerly, so every payment request carries these defaults unless a caller changes them.
''' </summary>
Class PiCredentialType

    Private _cofUsage As String = "Subsequent"
    Public Property cofUsage() As String
        Get
            Return _cofUsage
        End Get
        Set(ByVal Value As String)
            _cofUsage = Value
        End Set
    End Property

    Private _initiatedType As String = "MIT"
    Public Property initiatedType() As String
        Get
            Return _initiatedType
        End Get
        Set(ByVal Value As String)
            _initiatedType = Value
        End Set
    End Property

    Private _mitType As String = "Unscheduled"
    Public Property mitType() As String
        Get
            Return _mitType
        End Get
        Set(ByVal Value As String)
            _mitType = Value
        End Set
    End Property

    ''' <summary>
    ''' recurringExpiry, recurringFrequency and purchaseInstalData start empty, and nothing here
    ''' ties them to mitType; changing mitType does not fill them.
    ''' </summary>
    Private _recurringExpiry As String = ""
    Public Property recurringExpiry() As String
        Get
            Return _recurringExpiry
        End Get
        Set(ByVal Value As String)
            _recurringExpiry = Value
        End Set
    End Property

    Private _recurringFrequency As String = ""
    Public Property recurringFrequency() As String
        Get
            Return _recurringFrequency
        End Get
        Set(ByVal Value As String)
            _recurringFrequency = Value
        End Set
    End Property

    Private _purchaseInstalData As String = ""
    Public Property purchaseInstalData() As String
        Get
            Return _purchaseInstalData
        End Get
        Set(ByVal Value As String)
            _purchaseInstalData = Value
        End Set
    End Property

End Class
