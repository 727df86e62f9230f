''' <summary>
''' Holds one fuel product's details as text fields plus a deleted flag, for callers to fill in and
''' read back. Each string field starts as "" and each string setter passes its value through
''' TextUtils.ConvertNothingToString before storing it, while Deleted stores its Boolean unchanged.
''' </summary>
Public Class FuelProductInformation

#Region "Class level variables"
    ''' <summary>
    ''' Amount, litres, quantity and VAT rate are kept as strings, so this class does no numeric
    ''' parsing or range checking; callers must convert them.
    ''' </summary>
    Private _productCode As String = ""
    Private _amount As String = ""
    Private _litres As String = ""
    Private _quantity As String = ""
    Private _deleted As Boolean = False
    Private _vatRate As String = ""
    Private _description As String = ""
#End Region

#Region "Public properties"
    Public Property ProductCode() As String
        Get
            Return _productCode
        End Get
        Set(ByVal Value As String)
            _productCode = TextUtils.ConvertNothingToString(Value)
        End Set
    End Property

    Public Property Amount() As String
        Get
            Return _amount
        End Get
        Set(ByVal Value As String)
            _amount = TextUtils.ConvertNothingToString(Value)
        End Set
    End Property

    Public Property Litres() As String
        Get
            Return _litres
        End Get
        Set(ByVal Value As String)
            _litres = TextUtils.ConvertNothingToString(Value)
        End Set
    End Property

    Public Property Quantity() As String
        Get
            Return _quantity
        End Get
        Set(ByVal Value As String)
            _quantity = TextUtils.ConvertNothingToString(Value)
        End Set
    End Property

    ''' <summary>
    ''' The only property that skips ConvertNothingToString, since a Boolean is a value type and
    ''' starts as False.
    ''' </summary>
    Public Property Deleted() As Boolean
        Get
            Return _deleted
        End Get
        Set(ByVal Value As Boolean)
            _deleted = Value
        End Set
    End Property

    Public Property VatRate() As String
        Get
            Return _vatRate
        End Get
        Set(ByVal Value As String)
            _vatRate = TextUtils.ConvertNothingToString(Value)
        End Set
    End Property

    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            _description = TextUtils.ConvertNothingToString(Value)
        End Set
    End Property
#End Region
End Class
