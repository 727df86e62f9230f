' Formats one-line bracketed log text for the start and end of processing a TransactionInfo, and
' makes a vendor transaction code from the local clock. Both log builders handle a null
' transaction the same way: they write a warning to ApplicationLog and return an empty string.
' Otherwise they append key=value pairs to a StringBuilder. The end entry picks its outcome from
' an error flag first and the transaction state second.
Imports System.Text
Imports Zenvito.Library.Common
Imports Zenvito.Library.Common.ApplicationLog
Imports Zenvito.Library.TransactionData

Friend Class PiUtils

	''' <summary>
	''' Builds the log entry written when processing of a transaction starts
	''' </summary>
	''' <param name="transactionInfo">The transaction being processed</param>
	Public Shared Function BuildStartProcessingLogEntry(ByRef transactionInfo As TransactionInfo) As String

		Dim content As StringBuilder = New StringBuilder("")

		If (transactionInfo Is Nothing) Then
			ApplicationLog.Log(LogFileSeverity.Warning, "Null value(s) passed", 0, New ErrorInfo(), -1)
		Else
			Dim transactionType As String = ""
			' Any type other than ttSALE is labelled Refund, so every non-sale type is logged as a
			' refund.
			If (transactionInfo.TransType = TransactionInfo.TransactionType.ttSALE) Then
				transactionType = "Sale"
			Else
				transactionType = "Refund"
			End If

			content.Append("[TransactionId=")
			content.Append(transactionInfo.Token)
			content.Append(", TransactionAmount=")
			content.Append(transactionInfo.TransactionAmount)
			content.Append(", CurrencyCode=")
			content.Append(transactionInfo.CurrencyCode)
			content.Append(", TransactionType=")
			content.Append(transactionType)
			content.Append("]")
		End If

		Return content.ToString()

	End Function


	''' <summary>
	''' Builds the log entry written when processing of a transaction ends
	''' </summary>
	''' <param name="errorOccurred">Greater than zero if an error occurred</param>
	''' <param name="transactionInfo">The transaction that was processed</param>
	Public Shared Function BuildEndProcessingLogEntry(ByVal errorOccurred As Integer, ByRef transactionInfo As TransactionInfo) As String

		Dim content As StringBuilder = New StringBuilder("")

		If (transactionInfo Is Nothing) Then
			ApplicationLog.Log(LogFileSeverity.Warning, "Null value(s) passed", 0, New ErrorInfo(), -1)
		Else
			' An error flag above zero wins over any transaction state, while zero or a negative
			' value falls through to the state checks.
			If (errorOccurred > 0) Then
				content.Append("[Outcome=Error]")
			ElseIf (transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.tsAUTHORISED) Then
				content.Append("[Outcome=Authorised")
				content.Append(", Cardscheme=")
				content.Append(transactionInfo.CardScheme(False))
				content.Append(", Authcode=")
				content.Append(transactionInfo.AuthorisationCode)
				content.Append(", Cardnumber=")
				content.Append(transactionInfo.ObscuredCardNumber)
				content.Append("]")
			ElseIf (transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.tsREJECTED) Then
				content.Append("[Outcome=Declined")
				content.Append(", Cardscheme=")
				content.Append(transactionInfo.CardScheme(False))
				content.Append(", Cardnumber=")
				content.Append(transactionInfo.ObscuredCardNumber)
				content.Append("]")
			Else
				content.Append("[Outcome=Success")
				content.Append(", TransactionId=")
				content.Append(transactionInfo.Token)
				content.Append("]")
			End If
		End If

		Return content.ToString()

	End Function

	Public Shared Function GenerateVendorTransactionCode() As String
		Dim now As DateTime = DateTime.Now
		' The pieces passed are "VTXNC-", the four-digit year, month and day, 24-hour time to the
		' second, and the millisecond, all from local time. CStr does not pad the millisecond, so
		' 42 ms yields "42", not "042".
		Return TextUtils.Concatenate("VTXNC-", now.ToString("yyyy"), "-", now.ToString("MMdd"), "-", now.ToString("HHmmss"), "-", CStr(now.Millisecond), "", "", "", "", "", "", "")
	End Function

End Class
