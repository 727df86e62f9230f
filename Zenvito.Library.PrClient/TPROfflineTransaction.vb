' Keeps the client session for an offline transaction, plus an error message and error code that
' start as empty and zero.
Imports Zenvito.Library.Common
Imports Zenvito.Library.Communications
Imports Zenvito.Library.Encryption
Imports Zenvito.Library.TransactionData

Partial Friend Class TPROfflineTransaction
    Private m_strErrorMessage As String = ""
    Private m_lErrorCode As Integer

    Private _session As PRClientSession

    ''' <summary>
    ''' If the session is null, this logs a warning and returns, so _session stays Nothing.
    ''' </summary>
    Sub New(ByRef session As PRClientSession)
        If session Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed", 0, New ErrorInfo(), -1)
            Exit Sub
        End If
        _session = session

    End Sub


End Class
