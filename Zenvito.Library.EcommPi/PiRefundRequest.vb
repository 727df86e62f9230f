''' <summary>
''' Holds the fields of a refund request, each as a plain property over a private backing field with
''' no validation. A new instance starts with transactionType "Refund" and description "Refund Txn".
''' The reference transaction id and vendor code start empty and the amount starts at zero, so those
''' three carry no data until a caller sets them.
''' </summary>
Friend Class PiRefundRequest

#Region "Properties"
	Private _transactionType As String = "Refund"
	Public Property transactionType() As String
		Get
			Return _transactionType
		End Get
		Set(value As String)
			_transactionType = value
		End Set
	End Property

	Private _referenceTransactionId As String = ""
	Public Property referenceTransactionId() As String
		Get
			Return _referenceTransactionId
		End Get
		Set(value As String)
			_referenceTransactionId = value
		End Set
	End Property

	Private _vendorTxCode As String = ""
	Public Property vendorTxCode() As String
		Get
			Return _vendorTxCode
		End Get
		Set(value As String)
			_vendorTxCode = value
		End Set
	End Property

	Private _amount As Integer = 0
	Public Property amount() As Integer
		Get
			Return _amount
		End Get
		Set(value As Integer)
			_amount = value
		End Set
	End Property

	Private _description As String = "Refund Txn"
	Public Property description() As String
		Get
			Return _description
		End Get
		Set(value As String)
			_description = value
		End Set
	End Property

#End Region
End Class
