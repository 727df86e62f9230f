''' <summary>
''' Payment reply holding status text, identifiers, bank codes and four nested objects: a
''' PiPaymentMethod, a PiAmount, a PiAvsCvcCheck and a Pi3DSecure. Every string starts empty and
''' each nested object is created with the instance, so reading nested fields of a fresh or partly
''' filled response does not hit Nothing.
''' </summary>
Class PiPaymentResponse

    Private _statusCode As String = ""
    Public Property statusCode() As String
        Get
            Return _statusCode
        End Get
        Set(ByVal Value As String)
            _statusCode = Value
        End Set
    End Property

    Private _statusDetail As String = ""
    Public Property statusDetail() As String
        Get
            Return _statusDetail
        End Get
        Set(value As String)
            _statusDetail = value
        End Set
    End Property

    Private _transactionId As String = ""
    Public Property transactionId() As String
        Get
            Return _transactionId
        End Get
        Set(ByVal Value As String)
            _transactionId = Value
        End Set
    End Property

    Private _transactionType As String = ""
    Public Property transactionType() As String
        Get
            Return _transactionType
        End Get
        Set(ByVal Value As String)
            _transactionType = Value
        End Set
    End Property

    Private _retrievalReference As String = ""
    Public Property retrievalReference() As String
        Get
            Return _retrievalReference
        End Get
        Set(ByVal Value As String)
            _retrievalReference = Value
        End Set
    End Property

    Private _bankResponseCode As String = ""
    Public Property bankResponseCode() As String
        Get
            Return _bankResponseCode
        End Get
        Set(ByVal Value As String)
            _bankResponseCode = Value
        End Set
    End Property

    Private _bankAuthorisationCode As String = ""
    Public Property bankAuthorisationCode() As String
        Get
            Return _bankAuthorisationCode
        End Get
        Set(ByVal Value As String)
            _bankAuthorisationCode = Value
        End Set
    End Property

    Private _paymentMethod As New PiPaymentMethod

    Public Property paymentMethod() As PiPaymentMethod
        Get
            Return _paymentMethod
        End Get
        Set(ByVal Value As PiPaymentMethod)
            _paymentMethod = Value
        End Set
    End Property

    ''' <summary>
    ''' A PiAmount with total, sale and surcharge parts, unlike the single Integer amount in the
    ''' request classes.
    ''' </summary>
    Private _amount As New PiAmount

    Public Property amount() As PiAmount
        Get
            Return _amount
        End Get
        Set(ByVal Value As PiAmount)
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

    ''' <summary>
    ''' status and statusCode are separate strings; setting one changes neither the other nor
    ''' statusDetail.
    ''' </summary>
    Private _status As String = ""
    Public Property status() As String
        Get
            Return _status
        End Get
        Set(ByVal Value As String)
            _status = Value
        End Set
    End Property

    Private _avsCvcCheck As New PiAvsCvcCheck
    ''' <summary>
    ''' The property name avsCvCCheck differs in case from both the backing field and the class
    ''' name. Any name-based serializer uses the property name as written here.
    ''' </summary>
    Public Property avsCvCCheck() As PiAvsCvcCheck
        Get
            Return _avsCvcCheck
        End Get
        Set(ByVal Value As PiAvsCvcCheck)
            _avsCvcCheck = Value
        End Set
    End Property

    Private _3DSecure As New Pi3DSecure
    ''' <summary>
    ''' Exposed as ThreeDSecure because a Visual Basic identifier cannot start with a digit; the
    ''' leading underscore is what lets the backing field be named _3DSecure.
    ''' </summary>
    Public Property ThreeDSecure() As Pi3DSecure
        Get
            Return _3DSecure
        End Get
        Set(ByVal Value As Pi3DSecure)
            _3DSecure = Value
        End Set
    End Property

End Class
