' Tracks the value and number of transactions processed offline, keeping them with an offline
' start date in offlinestatus.xml under a caller-given folder, and decides whether one more
' offline transaction fits the limits from the card configuration. IsOfflineTransactionAllowed
' reads those limits, loads the stored counters through GetCurrentSettings into shared fields,
' then checks them in turn. SetSettings rewrites an existing file and ResetSettings writes a
' zeroed one. The folder and file name are joined directly, so the folder path must end with a
' separator.
Option Explicit On

Imports System
Imports System.IO
Imports System.Xml.Serialization
Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData

Friend Class TPROfflineStatus

	Private m_strErrorMessage As String = ""
	Private m_lErrorcode As Integer
	Private m_lValue As Integer
	Private m_lNumTransactions As Integer
	Private m_strStartTime As String = ""
    Private _session As PRClientSession

    Private Const STATUS_FILE As String = "offlinestatus.xml"

	''' <summary>
	''' When session is Nothing, only a log entry is written and _session stays Nothing, so a later
	''' IsOfflineTransactionAllowed fails inside its Try and returns 1.
	''' </summary>
	Public Sub New(ByRef session As PRClientSession)
        If session Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Null value(s) passed", 0, New ErrorInfo(), -1)
            Exit Sub
        End If

        _session = session
	End Sub

	''' <summary>
	''' A missing file is created with zeros, but the fields are not reloaded on that path; they
	''' keep their current values, which are zero and empty on a new instance.
	''' </summary>
	Public Sub GetCurrentSettings(ByVal strConfigFileLocation As String)
        Dim serializer As New XmlSerializer(GetType(TOfflineStatus))

		Try
			If Not New Zenvito.Library.Common.FileSystem().DoesFileExist(strConfigFileLocation & STATUS_FILE) Then
                ResetSettings(strConfigFileLocation)
            Else
                Dim reader As TextReader = File.OpenText(strConfigFileLocation & STATUS_FILE)
                Dim offlineStatus As TOfflineStatus = CType(serializer.Deserialize(reader), TOfflineStatus)
                m_lValue = CInt(offlineStatus.lOfflineValue)
                m_lNumTransactions = CInt(offlineStatus.lNumOfflineTransactions)
                m_strStartTime = offlineStatus.strOfflineStartDate
                offlineStatus = Nothing
                reader.Close()
                serializer = Nothing
            End If
		Catch e As Exception
			Throw
		End Try
		
	End Sub
	
	''' <summary>
	''' The stored start date is written only while it is empty, so the first save after a reset
	''' fixes it and later saves keep it. Calling without strStartTime leaves it empty.
	''' </summary>
	Public Sub SetSettings(ByVal strConfigFileLocation As String, ByVal lValue As Integer, ByVal lNoTransactions As Integer, Optional ByVal strStartTime As String = "")
	
        Dim serializer As New XmlSerializer(GetType(TOfflineStatus))
        Dim writer As TextWriter
        Dim reader As TextReader
        Dim offlineStatus As New TOfflineStatus

		Try
            ' The file must already exist. Otherwise nothing is saved and the exception goes to
            ' the caller.
            reader = File.OpenText(strConfigFileLocation & STATUS_FILE)
            offlineStatus = CType(serializer.Deserialize(reader), TOfflineStatus)
            reader.Close()
            offlineStatus.lOfflineValue = lValue
            offlineStatus.lNumOfflineTransactions = lNoTransactions
            'new field - offline start date
            If offlineStatus.strOfflineStartDate = "" Then
                offlineStatus.strOfflineStartDate = strStartTime
            End If

            writer = File.CreateText(strConfigFileLocation & STATUS_FILE)
            serializer.Serialize(writer, offlineStatus)
            writer.Close()
            serializer = Nothing
        Catch e As Exception
            Throw
        End Try

    End Sub

	''' <summary>
	''' Any error while writing is dropped, so callers get no sign that the reset failed.
	''' </summary>
	Public Sub ResetSettings(ByVal strConfigFileLocation As String)
        Dim serializer As New XmlSerializer(GetType(TOfflineStatus))
        Dim writer As TextWriter
        Dim offlineStatus As New TOfflineStatus

        Try
            offlineStatus.lOfflineValue = 0
            offlineStatus.lNumOfflineTransactions = 0
            'new field - offline start date
            offlineStatus.strOfflineStartDate = ""

            writer = File.CreateText(strConfigFileLocation & STATUS_FILE)
            serializer.Serialize(writer, offlineStatus)
            writer.Close()
        Catch e As Exception
        End Try
    End Sub
	
	''' <summary>
	''' Returns 0 when the transaction is allowed and 1 when a limit is reached or anything throws;
	''' the message and code are set only on refusal or error.
	''' </summary>
	Public Function IsOfflineTransactionAllowed(ByVal strConfigFileLocation As String, ByVal lTxnValue As Integer) As Integer
	
		Dim lMaxOfflineValue As Integer
		Dim lMaxOfflineNoTransactions As Integer
		Dim lMaxOfflineDuration As Integer
		Dim bExitError As Boolean
		
		Dim cardConfig As TPRCardConfiguration
		
		Try
			IsOfflineTransactionAllowed = 1
			
			lMaxOfflineValue = 0
			lMaxOfflineNoTransactions = 0
			lMaxOfflineDuration = 0

            cardConfig = New TPRCardConfiguration(_session)
            cardConfig.ReadConfiguration(_session.Parameters.strOfflineConfigFileLocation, True, _session.GetCurrentMerchantID, _session.GetCurrentClientID)

            Call cardConfig.GetMaxOfflineLimits(lMaxOfflineValue, lMaxOfflineNoTransactions, lMaxOfflineDuration)
            ' A missing file is reset to zeros. A file that cannot be read fails the check.
            Call GetCurrentSettings(strConfigFileLocation)

			' A limit of zero or less turns its check off.
			If lMaxOfflineValue > 0 Then
				' With a limit of 1000 and 900 stored, a 150 transaction gives 1050 and is
				' refused, while 100 gives exactly 1000 and passes.
				If m_lValue + lTxnValue > lMaxOfflineValue Then
					m_strErrorMessage = "Maximum offline transaction processing reached"
					m_lErrorcode = 30236
					bExitError = True
					TPRClientLog.Logit("Max offline value exceeded", True)
				End If
			End If
			
			' Each check runs only if no earlier one failed, so the log names the first limit
			' reached.
			If Not bExitError And lMaxOfflineNoTransactions > 0 Then
				' With a limit of 5, a stored count of 4 passes and a stored count of 5 is
				' refused.
				If m_lNumTransactions + 1 > lMaxOfflineNoTransactions Then
					m_strErrorMessage = "Maximum offline transaction processing reached"
                    m_lErrorcode = 30236
                    bExitError = True
					TPRClientLog.Logit("Max number of offline transactions reached", True)
				End If
			End If

			' The start date must be eight characters, read as year, month and day. The days
			' elapsed since then are compared with the limit as OLE Automation dates. With a limit
			' of 7, exactly 7 days passes and 8 is refused.
			If Not bExitError And lMaxOfflineDuration > 0 And VB6Wrapper.Len(m_strStartTime) = 8 Then
				If DateTime.Compare(DateTime.FromOADate(VB6Wrapper.Today().ToOADate() - VB6Wrapper.DateSerial(CShort(VB6Wrapper.Mid(m_strStartTime, 1, 4)), CShort(VB6Wrapper.Mid(m_strStartTime, 5, 2)), CShort(VB6Wrapper.Mid(m_strStartTime, 7, 2))).ToOADate()), DateTime.FromOADate(CDbl(lMaxOfflineDuration))) > 0 Then
					m_strErrorMessage = "Maximum offline transaction processing reached"
                    m_lErrorcode = 30236
                    bExitError = True
					TPRClientLog.Logit("Max number of days in offline mode reached", True)
				End If
			End If
			
			' Maps a failed check to 1 and no failure to 0.
			IsOfflineTransactionAllowed = CInt(VB6Wrapper.Iif(bExitError, 1, 0))
			
		Catch ex As Exception
			m_strErrorMessage = "TPROfflineStatus.IsOfflineTransactionAllowed() Failed - " & ex.Message
			m_lErrorcode = ERRNO_GENERAL_TRAPPEDERROR
			IsOfflineTransactionAllowed = 1
		End Try
	End Function
	
	''' <summary>
	''' Holds whatever GetCurrentSettings last loaded.
	''' </summary>
	ReadOnly Property lValue As Integer
		Get
			lValue = m_lValue
		End Get
	End Property
	
	ReadOnly Property lNumTransactions As Integer
		Get
			lNumTransactions = m_lNumTransactions
		End Get
	End Property
	
	ReadOnly Property strStartTime As String
		Get
			strStartTime = m_strStartTime
		End Get
	End Property

	''' <summary>
	''' Set only by IsOfflineTransactionAllowed and not cleared when a later call succeeds.
	''' </summary>
	ReadOnly Property strErrorMessage() As String
		Get
			strErrorMessage = m_strErrorMessage
		End Get
	End Property

	ReadOnly Property lErrorcode As Integer
		Get
			lErrorcode = m_lErrorcode
		End Get
	End Property
End Class
