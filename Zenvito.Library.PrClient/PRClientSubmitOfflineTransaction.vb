''' <summary>
''' Submits one offline transaction record through TPRSubmitOfflineTransactions, using the session
''' assigned through the Session property beforehand. On success SubmitTransaction returns 0 and
''' TransactionReference exposes the submitter's reference. On any failure it returns 1 and keeps
''' the cause for ErrorInformation.
''' </summary>
Public Class PRClientSubmitOfflineTransaction

  Private _session As PRClientSession
  Private _errorInfo As Common.ErrorInfo
  Private _transactionReference As Integer = 0


  ''' <summary>
  ''' Submit a single offline transaction
  ''' </summary>
  Public Function SubmitTransaction(ByVal transactionRecord As String) As Integer
    Dim lFuncResult As Integer = 1
    Try
      ' Checks run in order: the session exists, the connection is intact, and the client is not
      ' offline. The first check that fails records the error and skips submission.
      If (_session Is Nothing) Then
        _errorInfo = New Common.ErrorInfo()
        _errorInfo.ErrorMessage = "Communications object not created. Must start client"
        _errorInfo.ErrorNumber = ERRNO_GENERAL_COMMSOBJNOTCREATED

      ElseIf (_session.IsConnectionIntact("") <> 0) Then
        _errorInfo = New Common.ErrorInfo()
        _errorInfo.ErrorMessage = _session.strErrorMessage
        _errorInfo.ErrorNumber = _session.lErrorCode

        ' Is the client off line?
      ElseIf _session.InOfflineMode Then
        _errorInfo = New Common.ErrorInfo()
        _errorInfo.ErrorMessage = "Offline mode not supported for this request type"
        _errorInfo.ErrorNumber = ERRNO_GENERAL_OFFLINENOTSUPPORTED  ' Offline mode not supported for this request type

      Else
        ' submit the transaction
        Dim trans As New TPRSubmitOfflineTransactions(_session)
        If (trans.SubmitSingleTransaction(transactionRecord, False) <> 0) Then
          _errorInfo = New Common.ErrorInfo()
          _errorInfo.ErrorMessage = trans.ErrorMessage
          _errorInfo.ErrorNumber = trans.ErrorCode
        Else
          ' The reference is only replaced on success, so after a failure TransactionReference
          ' still holds the last successful value, or 0.
          _transactionReference = trans.TransactionReference
          lFuncResult = 0
        End If
      End If

      If (lFuncResult = 1) Then
        TPRClientLog.LogErrorCodeAndMsg(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
      End If

      Return lFuncResult

    Catch ex As Exception
      ' Exceptions are recorded but not logged, and control falls through to the Return 1 after
      ' End Try.
      _errorInfo = New Common.ErrorInfo()
      _errorInfo.ErrorMessage = "PRClientUpdatePayment.UpdatePayment() Failed - " & ex.Message
      _errorInfo.ErrorNumber = ERRNO_GENERAL_TRAPPEDERROR
    End Try

    Return 1
  End Function


  Public ReadOnly Property ErrorInformation As Common.ErrorInfo
    Get
      ' _errorInfo is never cleared, so a failed call followed by a successful one still reports
      ' the earlier error. When nothing has been recorded, an empty ErrorInfo is returned rather
      ' than Nothing.
      If _errorInfo Is Nothing Then Return New Common.ErrorInfo()
      Return _errorInfo.GetCopy()
    End Get
  End Property

  Public Property Session As PRClientSession
    Get
      Return _session
    End Get
    Set(ByVal value As PRClientSession)
      _session = value
    End Set
  End Property

  Public ReadOnly Property TransactionReference As Integer
    Get
      Return _transactionReference
    End Get
  End Property
End Class
