''' <summary>
''' Holds a tax-free product list. It starts as Nothing until a list is assigned, so readers must
''' check for Nothing first.
''' </summary>
Public Class TaxfreeProducts

#Region " Private Members "

    Private _products As List(Of TaxfreeProduct) = Nothing

#End Region

#Region " Public Properties "

    Public Property Products() As List(Of TaxfreeProduct)
        Get
            Return _products
        End Get
        Set(ByVal Value As List(Of TaxfreeProduct))
            _products = Value
        End Set
    End Property

#End Region

End Class
