''' <summary>
''' Holds merchant and till details that receipt builders read, for example when TaxfreeTextReceipt
''' builds its header block. Each string property getter passes its field through
''' TextUtils.ConvertNothingToString, while each setter stores the value unchanged, including
''' Nothing. String fields start as "" and the two print flags start as True, so a new instance
''' prints the header block on both merchant and customer copies until a flag is cleared. The
''' properties are independent, and their values are not checked against one another.
''' </summary>
Public Class TillInformation

#Region "Private fields"

    Private _merchantName As String = ""
    Private _address1 As String = ""
    Private _address2 As String = ""
    Private _address3 As String = ""
    Private _address4 As String = ""
    Private _phoneNumber As String = ""
    Private _siteNumber As String = ""
    Private _tillNumber As String = ""
    Private _receiptNumber As String = ""
    Private _operatorId As String = ""
    Private _referenceText1Label As String = ""
    Private _referenceText2Label As String = ""
    Private _referencetext3Label As String = ""
    Private _referencetext4Label As String = ""
    Private _RRNLabel As String = ""
    ''' <summary>
    ''' Read by BuildHeaderSection together with the merchant-copy flag, so False here hides the
    ''' name, address, phone number and web address on merchant copies only.
    ''' </summary>
    Private _printHeaderInfoOnMerchantReceipt As Boolean = True
    ''' <summary>
    ''' The customer-copy counterpart; both flags are needed to cover both copies.
    ''' </summary>
    Private _printHeaderInfoOnCustomerReceipt As Boolean = True
    Private _webAddress As String = ""

#End Region

#Region "Properties"

    ''' <summary>
    ''' BuildHeaderSection prints this as the first header line, and only when its Length is above
    ''' zero.
    ''' </summary>
    Public Property MerchantName() As String
        Get
            ' The setter can store Nothing, so this getter is the only place that value is handled
            ' before a caller reads it.
            Return Common.TextUtils.ConvertNothingToString(_merchantName)
        End Get
        Set(ByVal Value As String)
            _merchantName = Value
        End Set
    End Property

    Public Property Address1() As String
        Get
            Return Common.TextUtils.ConvertNothingToString(_address1)
        End Get
        Set(ByVal Value As String)
            _address1 = Value
        End Set
    End Property

    Public Property Address2() As String
        Get
            Return Common.TextUtils.ConvertNothingToString(_address2)
        End Get
        Set(ByVal Value As String)
            _address2 = Value
        End Set
    End Property

    Public Property Address3() As String
        Get
            Return Common.TextUtils.ConvertNothingToString(_address3)
        End Get
        Set(ByVal Value As String)
            _address3 = Value
        End Set
    End Property

    Public Property Address4() As String
        Get
            Return Common.TextUtils.ConvertNothingToString(_address4)
        End Get
        Set(ByVal Value As String)
            _address4 = Value
        End Set
    End Property

    Public Property PhoneNumber() As String
        Get
            Return Common.TextUtils.ConvertNothingToString(_phoneNumber)
        End Get
        Set(ByVal Value As String)
            _phoneNumber = Value
        End Set
    End Property

    Public Property SiteNumber() As String
        Get
            Return Common.TextUtils.ConvertNothingToString(_siteNumber)
        End Get
        Set(ByVal Value As String)
            _siteNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' An empty value makes BuildHeaderSection skip the whole till line, leaving only the blank
    ''' line and the title after the address block.
    ''' </summary>
    Public Property TillNumber() As String
        Get
            Return Common.TextUtils.ConvertNothingToString(_tillNumber)
        End Get
        Set(ByVal Value As String)
            _tillNumber = Value
        End Set
    End Property

    Public Property ReceiptNumber() As String
        Get
            Return Common.TextUtils.ConvertNothingToString(_receiptNumber)
        End Get
        Set(ByVal Value As String)
            _receiptNumber = Value
        End Set
    End Property

    Public Property OperatorId() As String
        Get
            Return Common.TextUtils.ConvertNothingToString(_operatorId)
        End Get
        Set(ByVal Value As String)
            _operatorId = Value
        End Set
    End Property

    Public Property ReferenceText1Label() As String
        Get
            Return Common.TextUtils.ConvertNothingToString(_referenceText1Label)
        End Get
        Set(ByVal Value As String)
            _referenceText1Label = Value
        End Set
    End Property

    Public Property ReferenceText2Label() As String
        Get
            Return Common.TextUtils.ConvertNothingToString(_referenceText2Label)
        End Get
        Set(ByVal Value As String)
            _referenceText2Label = Value
        End Set
    End Property

    Public Property ReferenceText3Label() As String
        Get
            Return Common.TextUtils.ConvertNothingToString(_referencetext3Label)
        End Get
        Set(ByVal Value As String)
            _referencetext3Label = Value
        End Set
    End Property

    Public Property ReferenceText4Label() As String
        Get
            Return Common.TextUtils.ConvertNothingToString(_referencetext4Label)
        End Get
        Set(ByVal Value As String)
            _referencetext4Label = Value
        End Set
    End Property

    Public Property PrintHeaderInfoOnMerchantReceipt() As Boolean
        Get
            Return _printHeaderInfoOnMerchantReceipt
        End Get
        Set(ByVal Value As Boolean)
            _printHeaderInfoOnMerchantReceipt = Value
        End Set
    End Property

    Public Property PrintHeaderInfoOnCustomerReceipt() As Boolean
        Get
            Return _printHeaderInfoOnCustomerReceipt
        End Get
        Set(ByVal Value As Boolean)
            _printHeaderInfoOnCustomerReceipt = Value
        End Set
    End Property

    ''' <summary>
    ''' Printed as the last line of the header block when it is not empty.
    ''' </summary>
    Public Property WebAddress() As String
        Get
            ' Passed through ConvertNothingToString in the same way as the other string getters.
            Return Common.TextUtils.ConvertNothingToString(_webAddress)
        End Get
        Set(ByVal Value As String)
            _webAddress = Value
        End Set
    End Property

    Public Property RRNLabel() As String
        Get
            Return Common.TextUtils.ConvertNothingToString(_RRNLabel)
        End Get
        Set(ByVal Value As String)
            _RRNLabel = Value
        End Set
    End Property
#End Region

End Class
