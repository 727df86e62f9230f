''' <summary>
''' Holds one bulk token or PAN request: its operation, its processing outcome, and the PanInfo
''' entries collected for it.
''' </summary>
Public Class TokenInfo
 Public Enum TransactionType
  GetBulkToken = 0
  GetBulkPan = 1
  ''' <summary>
  ''' Alias that shares value 0 with GetBulkToken, so the two compare equal.
  ''' </summary>
  GetBulkTokens = GetBulkToken
 End Enum

 Public Enum PanTokenStatus
  NoTransactionState = 0
  FullyProcessed = 1
  PartialProcessed = 2
  Failed = 3
  ''' <summary>
  ''' Alias for Failed, and both hold 3.
  ''' </summary>
  TokensUnRetrieved = Failed
 End Enum

 Private _transType As TransactionType
 Public Property TransType() As TransactionType
  Get
   Return _transType
  End Get
  Set(ByVal value As TransactionType)
   _transType = value
  End Set
 End Property

 Private _panTokenState As PanTokenStatus
 Public Property PanTokenState() As PanTokenStatus
  Get
   Return _panTokenState
  End Get
  Set(ByVal value As PanTokenStatus)
   _panTokenState = value
  End Set
 End Property

 ''' <summary>
 ''' Created up front so AddToPanList works before PanList is ever assigned.
 ''' </summary>
 Private _panList As New List(Of PanInfo)
 Public Property PanList() As List(Of PanInfo)

  Get
   Return _panList
  End Get
  Set(ByVal value As List(Of PanInfo))
   _panList = value
  End Set
 End Property

 ''' <summary>
 ''' Appends to whichever list PanList currently holds, and throws if it was set to Nothing.
 ''' </summary>
 Public Sub AddToPanList(ByVal panInfo As PanInfo)
  _panList.Add(panInfo)
 End Sub


End Class
