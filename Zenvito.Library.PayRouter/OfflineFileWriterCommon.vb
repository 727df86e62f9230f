' Loads one merchant's PayRouter configuration rows into a DataTable held by the instance,
' building each SELECT from name lookups and shared-id rules. A caller sets dbConnection,
' MerchantName and ClientName (and CountryID for card ranges), then calls GetMerchantID, which
' fills the merchant and limit-merchant ids. GetClientID comes next, because its query filters on
' that merchant id. GetFullTable then runs once per section: its WHERE clause comes from
' OnlyThisClient, TableIndex and ClientRequired, its ORDER BY from orderBy, and the rows land in
' RetrievedDataTable. Each lookup opens and closes its own connection, so only the instance fields
' carry state between calls.
Imports System.Text
Imports Microsoft.VisualBasic
Imports Zenvito.Library.Database
Imports Zenvito.Library.Common

Public Class OfflineFileWriterCommon

	Private _dbConnectionInfo As DatabaseConnectionInfo
	Private _clientName As String = ""
	Private _clientID As Integer = 0
	Private _merchantName As String = ""
	Private _merchantID As Integer = 0
	''' <summary>
	''' Filled by GetMerchantID and 0 until then; OnlyThisClient prefers it over _merchantID
	''' whenever it is not negative.
	''' </summary>
	Private _limitMerchantID As Integer = 0
	Private _countryID As Integer = 0
	Private _errorInfo As New ErrorInfo
	Private _retrievedDataTable As DataTable
	''' <summary>
	''' Shared id that TableIndex accepts alongside a specific card-scheme, currency or client
	''' value; merchant ids use 999999 instead.
	''' </summary>
	Public Const allAvailable As String = "999"

	Public ReadOnly Property MerchantID() As Integer
		Get
			Return Me._merchantID
		End Get
	End Property

	Public ReadOnly Property ClientID() As Integer
		Get
			Return Me._clientID
		End Get
	End Property

	Public Property MerchantName() As String
		Get
			Return Me._merchantName
		End Get
		Set(ByVal value As String)
			Me._merchantName = value
		End Set
	End Property

	Public Property ClientName() As String
		Get
			Return Me._clientName
		End Get
		Set(ByVal value As String)
			Me._clientName = value
		End Set
	End Property

	Public Property dbConnection() As DatabaseConnectionInfo
		Get
			Return Me._dbConnectionInfo
		End Get
		Set(ByVal value As DatabaseConnectionInfo)
			Me._dbConnectionInfo = value
		End Set
	End Property

	Public Property RetrievedDataTable() As DataTable
		Get
			Return Me._retrievedDataTable
		End Get
		Set(ByVal value As DataTable)
			Me._retrievedDataTable = value
		End Set
	End Property

	Public Property CountryID() As Integer
		Get
			Return Me._countryID
		End Get
		Set(ByVal value As Integer)
			Me._countryID = value
		End Set
	End Property

	''' <summary>
	''' Returns the WHERE fragment restricting a query to this client or merchant, or the
	''' always-true "0=0" for search tables that are not client-specific.
	''' </summary>
	Public Function OnlyThisClient(ByVal eSearchIndex As SectionManager.SearchTable) As String
		Dim clientFilter As String = ""

		If eSearchIndex = SectionManager.SearchTable.LIMITS Then
			' Because the field starts at 0, this branch is also taken before GetMerchantID has
			' run, filtering on merchant 0 rather than _merchantID.
			If Me._limitMerchantID > -1 Then
				clientFilter = "(" + PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId) + "=" + CStr(Me._limitMerchantID) + ")"
			Else
				clientFilter = "(" + PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId) + "=" + CStr(Me._merchantID) + ")"
			End If
		Else
			' For client 5 and merchant 42 this yields ((client=5) OR (client=999 AND (merchant=42
			' OR merchant=999999))). That selects the client's own rows, or shared-client rows for
			' this merchant or for every merchant.
			clientFilter = "((" + PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientId) + "=" + CStr(Me._clientID) + ") OR (" + PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientId) + "=999 AND " + TableIndex(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId), Me._merchantID.ToString) + "))"
		End If

		' The filter is built for every search table but used only for LIMITS, ACQUIRERIDS and
		' EXTRAFIELDS. The rest get 0=0 so the WHERE clause GetFullTable appends it to stays
		' valid.
		If ClientRequired(eSearchIndex) = True Then
			Return clientFilter
		Else
			Return "0=0"
		End If
	End Function

	''' <summary>
	''' Builds an equality test that also matches the column's shared "all" value when the column
	''' has one. Neither ByRef argument is modified.
	''' </summary>
	Public Function TableIndex(ByRef fieldName As String, ByRef value As String) As String
		Dim IndexAvail As String = ""

		' Cases compare against the field names resolved at run time, so a field name not listed
		' here falls to Case Else and gets no shared value.
		Select Case (fieldName)
			Case PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId)
				IndexAvail = allAvailable

			Case PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId)
				IndexAvail = "999999"

			Case PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CurrencyId)
				IndexAvail = allAvailable

			Case PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientId)
				IndexAvail = allAvailable

			Case Else
				IndexAvail = ""
		End Select

		' For the merchant field and value "42" the result is "(merchant=42 OR merchant=999999)".
		' An unlisted field gives the bare "field=42" with no parentheses.
		If IndexAvail.Trim = "" Then
			TableIndex = fieldName + "=" + value
		Else
			TableIndex = "(" + fieldName + "=" + value + " OR " + fieldName + "=" + IndexAvail + ")"
		End If
	End Function

	Public Function ClientRequired(ByVal eSearchIndex As SectionManager.SearchTable) As Boolean
		Select Case eSearchIndex
			Case SectionManager.SearchTable.LIMITS, SectionManager.SearchTable.ACQUIRERIDS, SectionManager.SearchTable.EXTRAFIELDS
				Return True
			Case Else
				Return False
		End Select
	End Function

	''' <summary>
	''' Looks up the client id for ClientName under the current _merchantID and stores it in
	''' _clientID. Callers read the result through ClientID.
	''' </summary>
	Public Function GetClientID() As Integer
		Dim myDBAccess As IDatabaseReader = Nothing
		Dim dbAccessor As New DatabaseAccessor(Me._dbConnectionInfo, False)
		Dim dbRecord As DatabaseRecord = Nothing
		Dim eof As Boolean = False

		Dim sql As New StringBuilder("")
		' Single quotes in the name are doubled so it stays one SQL string literal.
		sql.Append("Select " + PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientId) + " FROM " + PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.Clients) + " WHERE " + PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientName) + " = '" + Replace(Me._clientName, "'", "''") + "' and " + PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId) + " = " + CStr(Me._merchantID))
		Dim fd As New SqlFieldDefinition
		fd.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientId), SqlFieldDefinition.FieldType.DBINT, 0)
		If dbAccessor.Connect() <> 0 Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERRORS, "Failed connecting to Payrouter database", 0, New ErrorInfo, -1)
			Exit Function
		End If
		myDBAccess = dbAccessor.GetDatabaseReader()
		If myDBAccess Is Nothing Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERRORS, "Database reader is nothing", 0, New ErrorInfo, -1)
			dbAccessor.Disconnect()
			Exit Function
		End If
		If myDBAccess.ExecuteReader(sql.ToString, False, fd) <> 0 Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERRORS, TextUtils.Concatenate("Failed executing reader. Sql=[", sql.ToString, "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
			dbAccessor.Disconnect()
			Exit Function
		End If
		' Every returned row overwrites _clientID, so with several matches the last row read wins.
		' With none, the field keeps its earlier value.
		If myDBAccess.HaveRecords Then
			Do
				dbRecord = myDBAccess.GetRecord()
				If dbRecord Is Nothing Then
					eof = True
				Else
					Me._clientID = dbRecord.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientId))
				End If
			Loop Until eof
		Else
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERRORS, "No Records matching", 0, New ErrorInfo, -1)
		End If
		myDBAccess.CloseReader()
		dbAccessor.Disconnect()
	End Function

	''' <summary>
	''' Looks up MerchantName and stores both the merchant id and the limit-merchant id. Those ids
	''' are read later by GetClientID, OnlyThisClient and GetFullTable.
	''' </summary>
	Public Function GetMerchantID() As Integer
		Dim myDBAccess As IDatabaseReader = Nothing
		Dim dbAccessor As New DatabaseAccessor(Me._dbConnectionInfo, False)
		Dim dbRecord As DatabaseRecord = Nothing
		Dim eof As Boolean = False

		Dim sql As New StringBuilder("")
		sql.Append("Select " + PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId) + ", " + PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.LimitMerchID) + " FROM " + PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.Merchants) + " WHERE " + PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantName) + " = '" + Replace(Me._merchantName, "'", "''") + "'")
		Dim fd As New SqlFieldDefinition
		fd.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId), SqlFieldDefinition.FieldType.DBINT, 0)
		fd.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.LimitMerchID), SqlFieldDefinition.FieldType.DBINT, 0)
		If dbAccessor.Connect() <> 0 Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERRORS, "Failed connecting to Payrouter database", 0, New ErrorInfo, -1)
			Exit Function
		End If
		myDBAccess = dbAccessor.GetDatabaseReader()
		If myDBAccess Is Nothing Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERRORS, "Database reader is nothing", 0, New ErrorInfo, -1)
			dbAccessor.Disconnect()
			Exit Function
		End If
		If myDBAccess.ExecuteReader(sql.ToString, False, fd) <> 0 Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERRORS, TextUtils.Concatenate("Failed executing reader. Sql=[", sql.ToString, "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
			dbAccessor.Disconnect()
			Exit Function
		End If
		If myDBAccess.HaveRecords Then
			Do
				dbRecord = myDBAccess.GetRecord()
				If dbRecord Is Nothing Then
					eof = True
				Else
					Me._merchantID = dbRecord.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId))
					' Stored alongside the merchant id from the same row, so both always come from
					' the last row read.
					Me._limitMerchantID = dbRecord.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.LimitMerchID))
				End If
			Loop Until eof
		Else
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERRORS, "No Records matching", 0, New ErrorInfo, -1)
		End If
		myDBAccess.CloseReader()
		dbAccessor.Disconnect()
	End Function

	''' <summary>
	''' Runs the SELECT for one section and leaves its rows in RetrievedDataTable. It returns -1
	''' when an exception is caught.
	''' </summary>
	Public Function GetFullTable(ByVal eSection As SectionManager.section) As Integer
		Dim sql As New StringBuilder("")
		Dim dbAccessor As New DatabaseAccessor(Me._dbConnectionInfo, False)
		Dim myDBAccess As IDatabaseReader = Nothing
		Dim fd As New SqlFieldDefinition
		Dim eSearchIndex As SectionManager.SearchTable
		Dim principalTable As PayRouterDatabaseTables.DatabaseTable

		Try
			' Also supplies, through principalTable, the table to read. NONE means the section has
			' no table, and nothing is queried.
			eSearchIndex = PayRouterDatabaseFields.GetPrincipalTable(eSection, principalTable)
			If eSearchIndex = SectionManager.SearchTable.NONE Then
				' Section not mapped.
				Exit Function
			End If
			' For CountryID 44 this reads rows for country 44 plus the shared country 999, with no
			' client filter and no ordering.
			If eSection = SectionManager.section.CARDRANGE_SECTION Then
				'Special case for supported Cards and Payment methods as they support both each contry and everywhere.
				sql.Append("SELECT * FROM " + PayRouterDatabaseTables.GetTableName(principalTable) + " WHERE CountryId=999 OR CountryId=" + CStr(Me._countryID))
			Else
                If eSection = SectionManager.section.LIMITS_SECTION Then
					' Limits are filtered directly by the limit-merchant id, bypassing
					' OnlyThisClient and orderBy.
					sql.Append("SELECT * FROM " + PayRouterDatabaseTables.GetTableName(principalTable) + " WHERE MerchantId=" + CStr(Me._limitMerchantID))
				Else
					sql.Append("SELECT * FROM " + PayRouterDatabaseTables.GetTableName(principalTable) + " WHERE " + OnlyThisClient(eSearchIndex) + " " + orderBy(eSearchIndex))
				End If
			End If
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.RESULTS, "Executing SQL: " + sql.ToString(), 0, New ErrorInfo, -1)

			If dbAccessor.Connect() <> 0 Then
				ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERRORS, "Failed connecting to Payrouter database", 0, New ErrorInfo, -1)
				Exit Function
			End If
			myDBAccess = dbAccessor.GetDatabaseReader()
			If myDBAccess Is Nothing Then
				ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERRORS, "Database reader is nothing", 0, New ErrorInfo, -1)
				Exit Function
			End If

			' fd has no fields added; the rows are taken whole through GetDataTable below.
			If myDBAccess.ExecuteReader(sql.ToString, False, fd) <> 0 Then
				ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERRORS, TextUtils.Concatenate("Failed executing reader. Sql=[", sql.ToString, "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
				Exit Function
			Else
				' An empty result is only logged, so RetrievedDataTable keeps whatever an earlier
				' call stored.
				If myDBAccess.HaveRecords() = False Then
					ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERRORS, "Error executing " + sql.ToString, 0, New ErrorInfo, -1)
                Else
                    Me._retrievedDataTable = myDBAccess.GetDataTable()
                End If
			End If
		Catch ex As Exception
			' Only this path returns -1; the early exits above return the Integer default 0.
			ApplicationLog.LogException(ex, 0, Me._errorInfo, -1)
			Return -1
		Finally
			' Finally also runs on the Exit Function paths, so the connection is released on every
			' route. The reader is closed only if one was obtained.
			If myDBAccess IsNot Nothing Then myDBAccess.CloseReader()
			dbAccessor.Disconnect()
		End Try

	End Function

	''' <summary>
	''' Returns an ORDER BY clause with a leading space, ready to append after a WHERE clause, or an
	''' empty string for search tables without a defined order.
	''' </summary>
	Public Function orderBy(ByVal eSearchIndex As SectionManager.SearchTable) As String
		Dim orderByStr As String = ""
		Dim nullOrd As Boolean = False
		Select Case eSearchIndex
			Case SectionManager.SearchTable.LIMITS
				orderByStr = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId) + "," + PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CurrencyId) + "," + PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.LimitsID)
			Case SectionManager.SearchTable.ACQUIRERIDS
				orderByStr = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId) + "," + PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CurrencyId) + "," + PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.AcquirerIdId)
			Case SectionManager.SearchTable.EXTRAFIELDS
				orderByStr = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId) + "," + PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ExtraFieldsID)
			Case SectionManager.SearchTable.HOSTPROFILES
				orderByStr = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId) + "," + PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.HostProfileID)
			Case SectionManager.SearchTable.CARDSCHEMES
				orderByStr = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId)
			Case SectionManager.SearchTable.CARDTYPES
				orderByStr = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardTypeName)
			Case Else
				nullOrd = True
		End Select
		' For ACQUIRERIDS the result is " ORDER BY scheme,currency,acquirer ASC". ASC binds to the
		' last column, and the earlier ones use the default ascending order.
		If nullOrd = False Then
			orderByStr = " ORDER BY " + orderByStr + " ASC"
		End If
		Return orderByStr
	End Function

End Class
