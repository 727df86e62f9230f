''' <summary>
''' Describes one tax-free provider as a plain property bag: an ID, a name, four address lines,
''' phone and web contact details, a minimum transaction amount, barcode type and size, a logo file
''' and two integer image key codes. Each property reads and writes its own private field with no
''' validation or conversion. Strings default to empty, numbers to 0, and the barcode type to its
''' enum's zero value.
''' </summary>
Public Class TaxFreeProvider

    ''' <summary>
    ''' The ID has no initializer, so it defaults to 0. Nothing here makes IDs unique across
    ''' providers.
    ''' </summary>
    Dim _taxfreeProviderID As Integer
    Dim _nameField As String = String.Empty
    Dim _addressField1 As String = String.Empty
    Dim _addressField2 As String = String.Empty
    Dim _addressField3 As String = String.Empty
    Dim _addressField4 As String = String.Empty
    Dim _phoneNumber As String = String.Empty
    Dim _webAddress As String = String.Empty
    ''' <summary>
    ''' With no initializer this field holds the enum member with underlying value 0, if one exists,
    ''' until it is set.
    ''' </summary>
    Dim _taxfreeBarCodeTypeField As GuardianConfigConstants.BarcodeType
    Dim _taxfreeLogoFile As String = String.Empty
    Dim _keyCode1 As Integer = 0
    Dim _keyCode2 As Integer = 0
    ''' <summary>
    ''' The minimum transaction amount is kept as text and never parsed here. Callers must convert
    ''' it themselves and decide how to treat an empty string.
    ''' </summary>
    Dim _minimumTransactionValue As String = String.Empty
    ''' <summary>
    ''' Width and height both default to 0 and accept any Integer, including negative numbers.
    ''' </summary>
    Dim _barcodeWidth As Integer = 0
    Dim _barcodeHeight As Integer = 0

    Public Property ProviderID() As Integer
        Get
            Return _taxfreeProviderID
        End Get
        Set(ByVal value As Integer)
            _taxfreeProviderID = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _nameField
        End Get
        Set(value As String)
            _nameField = value
        End Set
    End Property

    Public Property Address1() As String
        Get
            Return _addressField1
        End Get
        Set(value As String)
            _addressField1 = value
        End Set
    End Property

    Public Property Address2() As String
        Get
            Return _addressField2
        End Get
        Set(value As String)
            _addressField2 = value
        End Set
    End Property

    Public Property Address3() As String
        Get
            Return _addressField3
        End Get
        Set(value As String)
            _addressField3 = value
        End Set
    End Property

    Public Property Address4() As String
        Get
            Return _addressField4
        End Get
        Set(value As String)
            _addressField4 = value
        End Set
    End Property


    Public Property PhoneNumber() As String
        Get
            Return _phoneNumber
        End Get
        Set(value As String)
            _phoneNumber = value
        End Set
    End Property

    Public Property WebAddress As String
        Get
            Return _webAddress
        End Get
        Set(ByVal value As String)
            _webAddress = value
        End Set
    End Property

    ''' <summary>
    ''' The property is named Amount but wraps the field named Value. The string passes through
    ''' unchanged.
    ''' </summary>
    Public Property MinimumTransactionAmount() As String
        Get
            Return _minimumTransactionValue
        End Get
        Set(value As String)
            _minimumTransactionValue = value
        End Set
    End Property

    Public Property TaxfreeBarcodeType() As GuardianConfigConstants.BarcodeType
        Get
            Return _taxfreeBarCodeTypeField
        End Get
        Set(value As GuardianConfigConstants.BarcodeType)
            _taxfreeBarCodeTypeField = value
        End Set
    End Property

    Public Property BarcodeWidth() As Integer
        Get
            Return _barcodeWidth
        End Get
        Set(ByVal value As Integer)
            _barcodeWidth = value
        End Set
    End Property

    Public Property BarcodeHeight() As Integer
        Get
            Return _barcodeHeight
        End Get
        Set(ByVal value As Integer)
            _barcodeHeight = value
        End Set
    End Property

    Public Property TaxfreeLogoFile() As String
        Get
            Return _taxfreeLogoFile
        End Get
        Set(ByVal value As String)
            _taxfreeLogoFile = value
        End Set
    End Property

    ''' <summary>
    ''' Both image key codes default to 0 and are stored independently. The class does not relate
    ''' them to the logo file.
    ''' </summary>
    Public Property ImageKeyCode1 As Integer
        Get
            Return _keyCode1
        End Get
        Set(ByVal Value As Integer)
            _keyCode1 = Value
        End Set
    End Property

    Public Property ImageKeyCode2 As Integer
        Get
            Return _keyCode2
        End Get
        Set(ByVal Value As Integer)
            _keyCode2 = Value
        End Set
    End Property

End Class
