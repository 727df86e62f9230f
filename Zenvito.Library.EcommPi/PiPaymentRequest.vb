''' <summary>
''' Payment request with defaults for an e-commerce payment: transactionType "Payment", entryMethod
''' "Ecommerce", apply3DSecure "UseMSPSetting" and applyAvsCvcCheck "Disable". It nests a
''' PiPaymentMethod, a PiBillingAddress and a PiCredentialType, each created with the object, so a
''' caller can set nested fields such as paymentMethod.card.cardIdentifier without creating anything
''' first.
''' </summary>
Class PiPaymentRequest

    Private _transactionType As String = "Payment"
    Public Property transactionType() As String
        Get
            Return _transactionType
        End Get
        Set(ByVal Value As String)
            _transactionType = Value
        End Set
    End Property

    Private _vendorTxCode As String = ""
    Public Property vendorTxCode() As String
        Get
            Return _vendorTxCode
        End Get
        Set(ByVal Value As String)
            _vendorTxCode = Value
        End Set
    End Property

    Private _entryMethod As String = "Ecommerce"
    Public Property entryMethod() As String
        Get
            Return _entryMethod
        End Get
        Set(ByVal Value As String)
            _entryMethod = Value
        End Set
    End Property

    Private _apply3DSecure As String = "UseMSPSetting"
    Public Property apply3DSecure() As String
        Get
            Return _apply3DSecure
        End Get
        Set(ByVal Value As String)
            _apply3DSecure = Value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to "Disable" here, whereas PiAuthoriseRequest defaults the same setting to
    ''' "UseMSPSetting", so code that copies between the two must not rely on matching defaults.
    ''' </summary>
    Private _applyAvsCvcCheck As String = "Disable"
    Public Property applyAvsCvcCheck() As String
        Get
            Return _applyAvsCvcCheck
        End Get
        Set(ByVal Value As String)
            _applyAvsCvcCheck = Value
        End Set
    End Property

    ''' <summary>
    ''' Integer with no fraction. The currency beside it starts empty, so a caller must set both.
    ''' </summary>
    Private _amount As Integer = 0
    Public Property amount() As Integer
        Get
            Return _amount
        End Get
        Set(ByVal Value As Integer)
            _amount = Value
        End Set
    End Property

    Private _currency As String = ""
    Public Property currency() As String
        Get
            Return _currency
        End Get
        Set(ByVal Value As String)
            _currency = Value
        End Set
    End Property

    Private _description As String = "Payment Request"
    Public Property description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property

    ''' <summary>
    ''' Placeholder names that stay in place whenever a caller does not overwrite them; this class
    ''' does not apply the configured names held in PiDefaultFieldValues.
    ''' </summary>
    Private _customerFirstName As String = "Firstcustomer"
    Public Property customerFirstName() As String
        Get
            Return _customerFirstName
        End Get
        Set(ByVal Value As String)
            _customerFirstName = Value
        End Set
    End Property

    Private _customerLastName As String = "lastcustomer"
    Public Property customerLastName() As String
        Get
            Return _customerLastName
        End Get
        Set(ByVal Value As String)
            _customerLastName = Value
        End Set
    End Property

    ''' <summary>
    ''' Assigning Nothing to paymentMethod, billingAddress or credentialType removes the eagerly
    ''' created object, after which nested access fails.
    ''' </summary>
    Private _paymentMethod As New PiPaymentMethod

    Public Property paymentMethod() As PiPaymentMethod
        Get
            Return _paymentMethod
        End Get
        Set(ByVal Value As PiPaymentMethod)
            _paymentMethod = Value
        End Set
    End Property

    Private _billingAddress As New PiBillingAddress

    Public Property billingAddress() As PiBillingAddress
        Get
            Return _billingAddress
        End Get
        Set(ByVal Value As PiBillingAddress)
            _billingAddress = Value
        End Set
    End Property

    Private _credentialType As New PiCredentialType

    Public Property credentialType() As PiCredentialType
        Get
            Return _credentialType
        End Get
        Set(ByVal Value As PiCredentialType)
            _credentialType = Value
        End Set
    End Property

End Class
