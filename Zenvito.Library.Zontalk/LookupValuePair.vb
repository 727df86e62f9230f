''' <summary>
''' Serializable generic holder that pairs one key of type T with one value of type V, both readable
''' and writable.
''' </summary>
<Serializable()> _
Public Class LookupValuePair(Of T, V)

	Private _Key As T
	Private _Value As V

	Public Sub New()

	End Sub

	Public Sub New(ByVal key As T, ByVal value As V)
		_Key = key
		_Value = value
	End Sub

	Public Property Key() As T
		Get
			Return _Key
		End Get
		Set(ByVal value As T)
			_Key = value
		End Set
	End Property

	Public Property Value() As V
		Get
			Return _Value
		End Get
		Set(ByVal value As V)
			_Value = value
		End Set
	End Property

End Class
