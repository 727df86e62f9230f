Imports System.Xml.Serialization

''' <summary>
''' The tax-free result returned to COM callers. Every value, amounts included, is a string and
''' defaults to "" rather than Nothing.
''' </summary>
Public Class TaxfreeInfo

#Region " Private Members "

    ''' <summary>
    ''' TaxfreeHook.Process replaces its taxfreeInfo argument with the object
    ''' GuardianClientUtils.GetExternalTaxfreeInfoObject returns. It does so whatever the
    ''' operation's result, so these values can be read even when Process returns False.
    ''' </summary>
    Private _saleAmount As String = ""
    ''' <summary>
    ''' Amounts are held as text exactly as assigned; nothing here parses them or checks their
    ''' format.
    ''' </summary>
    Private _refundAmount As String = ""
    Private _vatRate As String = ""
    Private _administrationFee As String = ""
    ''' <summary>
    ''' Each receipt is kept whole as one string; this class does no line splitting.
    ''' </summary>
    Private _merchantReceipt As String = ""
    Private _customerReceipt As String = ""
    Private _taxfreeReceipt As String = ""
    Private _formNumber As String = ""

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' The public parameterless constructor and read/write properties make the class usable with
    ''' XmlSerializer.
    ''' </summary>
    Public Property SaleAmount() As String
        Get
            Return _saleAmount
        End Get
        Set(ByVal Value As String)
            ' The setter stores the value unchanged, with no check. Assigning Nothing replaces the
            ' "" default, and the getter then returns Nothing.
            _saleAmount = Value
        End Set
    End Property

    Public Property RefundAmount() As String
        Get
            Return _refundAmount
        End Get
        Set(ByVal Value As String)
            _refundAmount = Value
        End Set
    End Property

    Public Property VatRate() As String
        Get
            Return _vatRate
        End Get
        Set(ByVal Value As String)
            _vatRate = Value
        End Set
    End Property

    Public Property AdministrationFee() As String
        Get
            Return _administrationFee
        End Get
        Set(ByVal Value As String)
            _administrationFee = Value
        End Set
    End Property

    Public Property MerchantReceipt() As String
        Get
            Return _merchantReceipt
        End Get
        Set(ByVal Value As String)
            _merchantReceipt = Value
        End Set
    End Property

    Public Property CustomerReceipt() As String
        Get
            Return _customerReceipt
        End Get
        Set(ByVal Value As String)
            _customerReceipt = Value
        End Set
    End Property

    Public Property TaxfreeReceipt() As String
        Get
            Return _taxfreeReceipt
        End Get
        Set(ByVal Value As String)
            _taxfreeReceipt = Value
        End Set
    End Property

    ''' <summary>
    ''' Like the other properties, FormNumber's getter returns whatever was last assigned, or "" if
    ''' nothing was.
    ''' </summary>
    Public Property FormNumber() As String
        Get
            Return _formNumber
        End Get
        Set(ByVal Value As String)
            _formNumber = Value
        End Set
    End Property

#End Region

End Class
