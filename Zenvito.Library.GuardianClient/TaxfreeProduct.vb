' Holds one tax-free product as plain get/set values: an integer ID, a description and a VAT rate.
' They default to 0 or an empty string until set.
Imports Zenvito.Library.Common

Public Class TaxfreeProduct
    Private _productID As Integer = 0
    Private _productDescription As String = ""
    ''' <summary>
    ''' The rate is kept as text, so any string is accepted unchanged, including one that is not a
    ''' number.
    ''' </summary>
    Private _vatRate As String = ""

    Public Property ProductID As Integer

        Get

            ProductID = _productID
        End Get
        Set(value As Integer)
            _productID = value
        End Set
    End Property

    Public Property ProductDescription As String
        Get

            ProductDescription = _productDescription
        End Get
        Set(value As String)
            _productDescription = value
        End Set
    End Property

    Public Property VatRate As String
        Get

            VatRate = _vatRate
        End Get
        Set(value As String)
            _vatRate = value
        End Set
    End Property

End Class
