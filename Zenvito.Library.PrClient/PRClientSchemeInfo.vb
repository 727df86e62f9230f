' Looks up the merchant number and terminal ID configured for a card scheme and keeps them for
' later reading through the properties. Set Session first: GetMidAndTidForScheme loads card
' configuration through it, then copies either the result or the configuration object's error
' details into this instance's fields.
Imports Zenvito.Library.Common
Imports Zenvito.Library.Encryption
Imports Zenvito.Library.TransactionData

Public Class PRClientSchemeInfo
    Private Const lOK As Integer = 0
    Private m_strErrorMessage As String = ""
	Private m_lErrorCode As Integer
    Private m_strMerchantNumber As String = ""
    Private m_strTerminalId As String = ""

    Private _session As PRClientSession

	''' <summary>
	''' Returns lOK (0) on success and 1 otherwise. Without Session set, the access to _session
	''' raises an exception, which is caught and reported as ERRNO_GENERAL_TRAPPEDERROR.
	''' </summary>
	Public Function GetMidAndTidForScheme(strOfflineConfigFileLoc As String, strMerchantId As String, strClientID As String, strScheme As String) As Integer

		Dim strMerchantNumber As String = ""
		Dim strTerminalId As String = ""

		Try
			' Failure is the default, so only the Else branch below reports success.
			GetMidAndTidForScheme = 1

			Dim cardConfiguration As New TPRCardConfiguration(session:=_session)

			' Loading uses the session's file location, merchant and client, while the lookup
			' below gets the caller's arguments.
			cardConfiguration.ReadConfiguration(strConfigFileLoc:=_session.Parameters.strOfflineConfigFileLocation, bReadGeneralSectionOnly:=False,
												 strMerchantID:=_session.GetCurrentMerchantID(), strClientID:=_session.GetCurrentClientID())


			If (cardConfiguration.GetMerchantNoAndTid(strOfflineConfigFileLoc, strMerchantId, strClientID, strScheme, strMerchantNumber, strTerminalId) <> lOK) Then
				m_strErrorMessage = cardConfiguration.strErrorMessage
				m_lErrorCode = cardConfiguration.lErrorCode
			Else
				' Only a successful lookup replaces the stored numbers; a failure leaves earlier
				' values in place, and a success does not clear an earlier error.
				m_strMerchantNumber = strMerchantNumber
				m_strTerminalId = strTerminalId
				GetMidAndTidForScheme = lOK
			End If

			cardConfiguration = Nothing

		Catch ex As Exception
			m_strErrorMessage = "PRClientSchemeInfo.GetMidAndTidForScheme() Failed - " & ex.Message
			m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
			Return 1
		End Try
	End Function
	Public ReadOnly Property strErrorMessage() As String
		Get
			strErrorMessage = m_strErrorMessage
		End Get
	End Property

    Public ReadOnly Property strMerchantNumber() As String
        Get
            strMerchantNumber = m_strMerchantNumber
        End Get
    End Property
    Public ReadOnly Property strTerminalId() As String
        Get
            strTerminalId = m_strTerminalId
        End Get
    End Property
    Public ReadOnly Property lErrorCode() As Integer
		Get
			lErrorCode = m_lErrorCode
		End Get
	End Property

    Public Property Session As PRClientSession
        Get
            Return _session
        End Get
        Set(value As PRClientSession)
            _session = value
        End Set
    End Property
End Class
