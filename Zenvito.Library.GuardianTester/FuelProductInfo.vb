' Holds one fuel product's code, amount, litres, quantity, VAT rate, description and deleted flag,
' with the numeric values kept as text. Each string setter passes its value through
' TextUtils.ConvertNothingToString before storing it.
Imports Zenvito.Library.Common

''' <summary>Fuel product information</summary>
Public Class FuelProductInfo
	''' <summary>
	''' Every string field starts as an empty string, so a getter never returns Nothing for a
	''' property that was never set.
	''' </summary>
	Private _productCode As String = ""
	Private _amount As String = ""
	Private _litres As String = ""
	Private _quantity As String = ""
	Private _deleted As Boolean = False
	Private _vatRate As String = ""
	Private _description As String = ""

	Public Property ProductCode As String
		Get
			Return _productCode
		End Get
		Set(ByVal value As String)
			' The other string setters pass their values through the same conversion.
			_productCode = TextUtils.ConvertNothingToString(value)
		End Set
	End Property
	Public Property Amount As String
		Get
			Return _amount
		End Get
		Set(ByVal value As String)
			_amount = TextUtils.ConvertNothingToString(value)
		End Set
	End Property
	Public Property Litres As String
		Get
			Return _litres
		End Get
		Set(ByVal value As String)
			_litres = TextUtils.ConvertNothingToString(value)
		End Set
	End Property
	Public Property Quantity As String
		Get
			Return _quantity
		End Get
		Set(ByVal value As String)
			_quantity = TextUtils.ConvertNothingToString(value)
		End Set
	End Property
	Public Property Deleted As Boolean
		Get
			Return _deleted
		End Get
		Set(ByVal value As Boolean)
			' Deleted is the only non-string property and is stored exactly as given.
			_deleted = value
		End Set
	End Property
	Public Property VatRate As String
		Get
			Return _vatRate
		End Get
		Set(ByVal value As String)
			_vatRate = TextUtils.ConvertNothingToString(value)
		End Set
	End Property
	Public Property Description As String
		Get
			Return _description
		End Get
		Set(ByVal value As String)
			_description = TextUtils.ConvertNothingToString(value)
		End Set
	End Property
End Class
