Imports Zenvito.Library.Common

' Object to hold the product data for the TaxfreeReceiptCreator
Public Class TaxfreeProductInfo

    ' Structure to hold details of an individual product
    Private Structure ProductInfo
        Public code As String
        Public description As String
        Public vatRate As String
        Public quantity As Integer
        Public saleAmount As Integer
    End Structure

    ' Array to hold the products
    Private _products As ProductInfo()
    ' Count of the number of products currently stored
    Private _productCount As Integer = 0

    ' This class is re-entrant so define this method
    Public Function CopyObject() As TaxfreeProductInfo
        ' MemberwiseClone is shallow, so the copy is given its own _products array. Each
        ' ProductInfo is a structure, so copying the array copies the product data.
        Dim copy As TaxfreeProductInfo = CType(MemberwiseClone(), TaxfreeProductInfo)
        If _products IsNot Nothing Then
            copy._products = CType(_products.Clone(), ProductInfo())
        End If
        Return copy
    End Function

    ' Method to add a product
    Public Sub AddProductInfo(ByVal code As String, ByVal description As String, ByVal vatRate As String, ByVal quantity As Integer, ByVal saleAmount As Integer)
        ' Check the value passed in is valid
        If code Is Nothing Or description Is Nothing Or vatRate Is Nothing Then
            ' A Nothing code, description or vatRate adds nothing and leaves the count unchanged.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.WARNING_ERROR, "Null value(s) passed", 0, New ErrorInfo, -1)
            Exit Sub
        End If

        ' ReDim takes the upper bound, so the array grows to _productCount + 1 elements, copying
        ' every existing entry on each add.
        ReDim Preserve _products(_productCount)
        _products(_productCount) = New ProductInfo

        ' Product data
        _products(_productCount).code = code
        _products(_productCount).description = description
        _products(_productCount).vatRate = vatRate
        _products(_productCount).quantity = quantity
        _products(_productCount).saleAmount = saleAmount

        ' Increment product count
        _productCount += 1
    End Sub

    Public Function GetProductCode(ByVal index As Integer) As String
        Dim productCode As String = ""

        ' Both bounds are checked, and out-of-range reads return "" or 0. While _products is still
        ' Nothing the count is 0, so the array is never touched.
        If index >= 0 AndAlso index < _productCount Then
            productCode = _products(index).code
        End If
        Return productCode
    End Function

    Public Function GetProductDescription(ByVal index As Integer) As String
        Dim productDescription As String = ""

        If index >= 0 AndAlso index < _productCount Then
            productDescription = _products(index).description
        End If
        Return productDescription
    End Function

    Public Function GetProductvatRate(ByVal index As Integer) As String
        Dim productVatRate As String = ""

        If index >= 0 AndAlso index < _productCount Then
            productVatRate = _products(index).vatRate
        End If
        Return productVatRate
    End Function

    Public Function GetProductQuantity(ByVal index As Integer) As Integer
        Dim productQuantity As Integer = 0

        If index >= 0 AndAlso index < _productCount Then
            productQuantity = _products(index).quantity
        End If
        Return productQuantity
    End Function

    Public Function GetSaleAmount(ByVal index As Integer) As Integer
        Dim saleAmount As Integer = 0

        If index >= 0 AndAlso index < _productCount Then
            saleAmount = _products(index).saleAmount
        End If
        Return saleAmount
    End Function

    Public Function GetTotalSaleAmount() As Integer
        Dim saleAmount As Integer = 0
        ' With no products the loop does not run and the total is 0.
        For count As Integer = 0 To _productCount - 1
            saleAmount += _products(count).saleAmount
        Next
        Return saleAmount
    End Function

    ' Method to clear the array of products. This can be used
    ' in a TaxfreeProductInfo object that has been set up as
    ' a template
    Public Sub ClearAllProducts()
        ' This leaves a one-element array, not an empty one. The zero count hides the stale slot,
        ' and the next add overwrites it.
        ReDim _products(0)
        _productCount = 0
    End Sub

    ' Method to set the product description
    Public Sub SetProductDescription(ByVal index As Integer, ByVal description As String)
        ' An out-of-range index is ignored without logging, and Nothing is accepted here though
        ' AddProductInfo rejects it.
        If index >= 0 AndAlso index < _productCount Then
            _products(index).description = description
        End If
    End Sub

    ' Method to set the product vatRate
    Public Sub SetProductVatRate(ByVal index As Integer, ByVal vatRate As String)
        If index >= 0 AndAlso index < _productCount Then
            _products(index).vatRate = vatRate
        End If
    End Sub

    ' Count of products
    Public ReadOnly Property ProductCount() As Integer
        Get
            Return _productCount
        End Get
    End Property

End Class
