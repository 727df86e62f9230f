''' <summary>
''' Request object whose defaults describe an authorise: transactionType "Authorise", description
''' "Authorise Txn" and applyAvsCvcCheck "UseMSPSetting", with empty strings and a zero amount
''' elsewhere. Callers fill referenceTransactionId, vendorTxCode, amount and cv2, and any default
''' left untouched keeps the value written here.
''' </summary>
Class PiAuthoriseRequest

    Private _transactionType As String = "Authorise"
    Public Property transactionType() As String
        Get
            Return _transactionType
        End Get
        Set(ByVal Value As String)
            _transactionType = Value
        End Set
    End Property

    ''' <summary>
    ''' Empty until set; nothing in this class checks that it is filled before use.
    ''' </summary>
    Private _referenceTransactionId As String = ""
    Public Property referenceTransactionId() As String
        Get
            Return _referenceTransactionId
        End Get
        Set(ByVal Value As String)
            _referenceTransactionId = Value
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

    ''' <summary>
    ''' Integer, so the amount holds no fraction; unlike PiPaymentRequest, this class has no
    ''' currency field.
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

    Private _description As String = "Authorise Txn"
    Public Property description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property

    Private _applyAvsCvcCheck As String = "UseMSPSetting"
    Public Property applyAvsCvcCheck() As String
        Get
            Return _applyAvsCvcCheck
        End Get
        Set(ByVal Value As String)
            _applyAvsCvcCheck = Value
        End Set
    End Property

    Private _cv2 As String = ""
    Public Property cv2() As String
        Get
            Return _cv2
        End Get
        Set(ByVal Value As String)
            _cv2 = Value
        End Set
    End Property

End Class
