' Loads card scheme rows (id, name, description) from the CardSchemes_T table into an in-memory
' array and answers lookups by scheme id or by position in that array. A public ReadConfiguration
' or ReadConfigurationByCardClass call must succeed first. Until then the count is 0, so every
' lookup reports not found, an empty name or a zero id. Both private loaders rebuild _schemeInfo
' and _schemeInfoCount row by row, and every lookup reads only those two fields. Methods report
' status as 0 for success and 1 for failure, and each failure is logged through ApplicationLog.
' The petrol id bounds are fixed values that the class only hands out.
Option Explicit On
Option Strict On

Imports Zenvito.Library.Common
Imports Zenvito.Library.Database
Imports tctx = Zenvito.Library.TransactionData


Public Class PayRouterCardScheme

#Region "Structures"

   ''' <summary>
   ''' Holds one cached row of CardSchemes_T; the array keeps one of these per returned row, in the
   ''' query's scheme-name order.
   ''' </summary>
   Private Structure CardSchemeInfo
      Public schemeId As Integer
      Public schemeName As String
      Public schemeDescription As String
   End Structure

#End Region

#Region "Member variables"
   Dim _errorInfo As ErrorInfo
   ''' <summary>
   ''' Each row read grows this array by one with ReDim Preserve, so after a successful read its
   ''' size equals _schemeInfoCount; only indexes below the count are filled.
   ''' </summary>
   Dim _schemeInfo() As CardSchemeInfo
   Dim _schemeInfoCount As Integer = 0

   ''' <summary>
   ''' These bounds are fixed at 100 and 199 and are returned by GetPetrolStartSchemeId and
   ''' GetPetrolEndSchemeId; nothing in this class compares scheme ids against them.
   ''' </summary>
   Private PetrolCardSchemeIdStart As Integer = 100
   Private PetrolCardSchemeIdEnd As Integer = 199

#End Region

#Region "Methods"

   ''' <summary>
   ''' Internal read of card scheme information
   ''' </summary>
   Private Function InternalReadConfiguration(ByRef database As DatabaseAccessor, _
                                              ByRef dbConnectionInfo As DatabaseConnectionInfo, _
                                              Optional ByVal cardClassId As String = "") As Integer

      ' This loader is reached from ReadConfigurationByCardClass with a card class string.
      ' Two-argument calls bind to the overload without the optional parameter, because VB
      ' overload resolution prefers it. The result stays 1 until the last step sets 0.
      Dim retVal As Integer = 1
      Dim selectStr As String = ""
      Dim dbReader As IDatabaseReader
      Dim record As DatabaseRecord
      Dim fields As SqlFieldDefinition
      Dim fatalError As Boolean = False

      If database Is Nothing Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_, "Null value(s) passed", 0, _errorInfo, -1)
         Return retVal
      End If

      '/- First let's get the information from the CardSchemes_T table
      fields = New SqlFieldDefinition
      ' The integer type and the string widths 35 and 128 describe the three columns, and the same
      ' field definition is handed to ExecuteReader below.
      fields.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId), SqlFieldDefinition.FieldType.FT_INTEGER, 0)
      fields.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeName), SqlFieldDefinition.FieldType.FT_STRING, 35)
      fields.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Description), SqlFieldDefinition.FieldType.FT_STRING, 128)
      ' A non-empty card class id adds an equality filter. The id is passed through ConvertToInt
      ' and back to text, so only a number enters the SQL; from ReadConfigurationByCardClass with
      ' 42 the clause reads " = 42". Either way, rows whose scheme name is '*' are excluded and
      ' the result is sorted by scheme name, which fixes the order the index-based getters see.
      If Not String.IsNullOrEmpty(cardClassId) Then
         selectStr = TextUtils.Concatenate("SELECT ", fields.GetFieldList, " FROM ", dbConnectionInfo.ConstructTableName("CardSchemes_T"), _
                                           " WHERE ", PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeName), " <> '*'", _
                                           " AND ", PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardClassId), " = ", CStr(TextUtils.ConvertToInt(cardClassId)), _
                                           " ORDER BY ", PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeName))
      Else
         selectStr = TextUtils.Concatenate("SELECT ", fields.GetFieldList, " FROM ", dbConnectionInfo.ConstructTableName("CardSchemes_T"), _
                                           " WHERE ", PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeName), " <> '*'", _
                                           " ORDER BY ", PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeName))
      End If

      dbReader = database.GetDatabaseReader()
      If dbReader Is Nothing Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_, "Failed getting database reader object", 0, _errorInfo, -1)
         Return retVal
      End If

      '/- Execute the reader
      If dbReader.ExecuteReader(selectStr, False, fields) <> 0 Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_, "Failed retrieving system info record", 0, _errorInfo, -1)
         Return retVal
      End If

      '/- Have we got any records
      If Not dbReader.HaveRecords Then
         ' An empty result counts as a failure. This return, like the earlier ones, comes before
         ' the reset below, so the previously loaded schemes and count stay in place.
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_, "No card scheme records found", 0, _errorInfo, -1)
         Return retVal
      End If

      ' The count is reset only once the query has rows, so a failed or empty reread never clears
      ' an earlier good cache.
      _schemeInfoCount = 0

      record = dbReader.GetRecord()
      ' The loop reads until GetRecord returns Nothing, which ends it normally with fatalError
      ' still False, so the method then returns 0.
      While record IsNot Nothing And Not fatalError
         If record Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_, "Card scheme record is nothing", 0, _errorInfo, -1)
            fatalError = True
         Else
            ' Resizing to the current count makes the upper bound equal to it; for example, the
            ' third row (count 2) resizes the array to three elements and keeps the first two
            ' entries.
            ReDim Preserve _schemeInfo(_schemeInfoCount)
            _schemeInfo(_schemeInfoCount).schemeId = record.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId))
            _schemeInfo(_schemeInfoCount).schemeName = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeName))
            _schemeInfo(_schemeInfoCount).schemeDescription = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Description))

            _schemeInfoCount += 1
            record = dbReader.GetRecord()
         End If
      End While

      If Not fatalError Then retVal = 0

      Return retVal

   End Function


   ''' <summary>
   ''' This loader serves both unfiltered ReadConfiguration overloads, with the same steps, '*'
   ''' exclusion, name ordering and failure returns as the card-class loader, minus the card class
   ''' filter.
   ''' </summary>
   Private Function InternalReadConfiguration(ByRef database As DatabaseAccessor, _
                                              ByRef dbConnectionInfo As DatabaseConnectionInfo) As Integer

      Dim retVal As Integer = 1
      Dim selectStr As String = ""
      Dim dbReader As IDatabaseReader
      Dim record As DatabaseRecord
      Dim fields As SqlFieldDefinition
      Dim fatalError As Boolean = False

      If database Is Nothing Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_, "Null value(s) passed", 0, _errorInfo, -1)
         Return retVal
      End If

      '/- get information from the CardSchemes_T table
      fields = New SqlFieldDefinition
      fields.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId), SqlFieldDefinition.FieldType.FT_INTEGER, 0)
      fields.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeName), SqlFieldDefinition.FieldType.FT_STRING, 35)
      fields.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Description), SqlFieldDefinition.FieldType.FT_STRING, 128)
      selectStr = TextUtils.Concatenate("SELECT ", fields.GetFieldList, " FROM ", dbConnectionInfo.ConstructTableName("CardSchemes_T"), _
                                        " WHERE ", PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeName), " <> '*'", _
                                        " ORDER BY ", PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeName))

      dbReader = database.GetDatabaseReader()
      If dbReader Is Nothing Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_, "Failed getting database reader object", 0, _errorInfo, -1)
         Return retVal
      End If

      '/- Execute the reader
      If dbReader.ExecuteReader(selectStr, False, fields) <> 0 Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_, "Failed retrieving system info record", 0, _errorInfo, -1)
         Return retVal
      End If

      '/- Have we got any records
      If Not dbReader.HaveRecords Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_, "No card scheme records found", 0, _errorInfo, -1)
         Return retVal
      End If

      ' The same reset rule applies here: the earlier cache survives if the query fails or returns
      ' no rows.
      _schemeInfoCount = 0

      record = dbReader.GetRecord()
      While record IsNot Nothing And Not fatalError
         If record Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_, "Card scheme record is nothing", 0, _errorInfo, -1)
            fatalError = True
         Else
            ReDim Preserve _schemeInfo(_schemeInfoCount)
            _schemeInfo(_schemeInfoCount).schemeId = record.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId))
            _schemeInfo(_schemeInfoCount).schemeName = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeName))
            _schemeInfo(_schemeInfoCount).schemeDescription = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Description))

            _schemeInfoCount += 1
            record = dbReader.GetRecord()
         End If
      End While

      If Not fatalError Then retVal = 0

      Return retVal

   End Function


   ''' <summary>
   ''' Scans the filled part of the array in order and returns the first matching position, or -1.
   ''' For example, with ids 5, 9 and 12 loaded, 9 gives 1 and 7 gives -1. IsSchemeIdValid and
   ''' GetSchemeName both build on this result.
   ''' </summary>
   Private Function FindCardSchemeInfoIndex(ByVal schemeId As Integer) As Integer

      Dim retVal As Integer = -1
      Dim counter As Integer = 0
      Dim found As Boolean = False

      '/- Find if the requested card scheme is in the list
      While counter < _schemeInfoCount And Not found
         If _schemeInfo(counter).schemeId = schemeId Then
            retVal = counter
            found = True
         End If
         counter += 1
      End While

      Return retVal

   End Function

   '*******************
   ' Public Interface
   '*******************


   Public Function GetPetrolStartSchemeId() As Integer

      Return PetrolCardSchemeIdStart

   End Function


   Public Function GetPetrolEndSchemeId() As Integer

      Return PetrolCardSchemeIdEnd

   End Function


   Public Function IsSchemeIdValid(ByVal schemeId As Integer) As Boolean

      Dim retVal As Boolean = False

      If FindCardSchemeInfoIndex(schemeId) > -1 Then retVal = True

      Return retVal

   End Function


   ''' <summary>
   ''' An unknown id and an empty cache both give an empty string.
   ''' </summary>
   Public Function GetSchemeName(ByVal schemeId As Integer) As String

      Dim retVal As String = ""
      Dim schemeInfoIndex As Integer = -1

      schemeInfoIndex = FindCardSchemeInfoIndex(schemeId)

      If schemeInfoIndex > -1 Then
         retVal = _schemeInfo(schemeInfoIndex).schemeName
      End If

      Return retVal

   End Function


   ''' <summary>
   ''' The index is a position in the name-sorted cache, from 0 to SchemeInfoCount - 1; a position
   ''' at or past the count yields an empty string.
   ''' </summary>
   Public Function GetSchemeNameByIndex(ByVal schemeIndex As Integer) As String

      Dim retVal As String = ""

      If schemeIndex < _schemeInfoCount Then
         retVal = _schemeInfo(schemeIndex).schemeName
      End If

      Return retVal

   End Function


   ''' <summary>
   ''' Uses the same positional access as GetSchemeNameByIndex; at or past the count, the unassigned
   ''' retVal gives 0.
   ''' </summary>
   Public Function GetSchemeIdByIndex(ByVal schemeIndex As Integer) As Integer

      Dim retVal As Integer

      If schemeIndex < _schemeInfoCount Then
         retVal = _schemeInfo(schemeIndex).schemeId
      End If

      Return retVal

   End Function


   '/- Read the configuration from the database
   Public Function ReadConfiguration(ByVal dbConnectionInfo As DatabaseConnectionInfo) As Integer

      ' This overload opens its own connection for the read and closes it afterwards; if Connect
      ' fails, nothing is read and 1 is returned.
      Dim retVal As Integer = 1
      Dim database As DatabaseAccessor

      If dbConnectionInfo Is Nothing Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_, "Null value(s) passed", 0, _errorInfo, -1)
         Return retVal
      End If

      '/- first connect to the database
      database = New DatabaseAccessor(dbConnectionInfo, False)

      If database.Connect() <> 0 Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_, "Failed connecting to database", 0, _errorInfo, -1)
         Return retVal
      End If

      '/- now let's do the actual reading
      retVal = InternalReadConfiguration(database, dbConnectionInfo)

      ' Disconnect runs after both a successful and a failed read, so the accessor created here
      ' does not stay connected after the call.
      database.Disconnect()

      Return retVal

   End Function


   ''' <summary>
   ''' This overload uses an accessor the caller already holds and leaves it open; dbConnectioninfo
   ''' is used only to build the table name.
   ''' </summary>
   Public Function ReadConfiguration(ByVal database As DatabaseAccessor, ByRef dbConnectioninfo As DatabaseConnectionInfo) As Integer

      Dim retVal As Integer = 1

      If database Is Nothing Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_, "Null value(s) passed", 0, _errorInfo, -1)
         Return retVal
      End If

      retVal = InternalReadConfiguration(database, dbConnectioninfo)

      Return retVal

   End Function

   ''' <summary>
   ''' Reads card scheme information based on card class identifier
   ''' </summary>
   ''' <param name="dbConnectioninfo">Database connection</param>
   ''' <param name="cardClassId">Card class identifier</param>
   ''' <remarks>Available to avoid having to change all code using the old method. 
   ''' The card class identifier is deemed obsolete and should not be used.</remarks>
   Public Function ReadConfigurationByCardClass(ByVal database As DatabaseAccessor, ByRef dbConnectioninfo As DatabaseConnectionInfo, _
                                                ByVal cardClassId As Integer) As Integer

      ' The integer is turned into text so the optional-string loader is chosen. Even 0 becomes
      ' "0", which is non-empty, so the card class filter is always applied on this path.
      Dim retVal As Integer = 1

      If database Is Nothing Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_, "Null value(s) passed", 0, _errorInfo, -1)
         Return retVal
      End If

      retVal = InternalReadConfiguration(database, dbConnectioninfo, CStr(cardClassId))

      Return retVal

   End Function


   Public ReadOnly Property ErrorInformation() As ErrorInfo
      Get
         ' A new ErrorInfo is returned when none is held; otherwise the result of GetCopy is
         ' returned, not the field itself.
         If _errorInfo Is Nothing Then
            Return New ErrorInfo
         Else
            Return _errorInfo.GetCopy
         End If
      End Get
   End Property


   ''' <summary>
   ''' Stays 0 until a read succeeds and is the exclusive upper bound for the index-based getters.
   ''' </summary>
   Public ReadOnly Property SchemeInfoCount() As Integer
      Get
         Return _schemeInfoCount
      End Get
   End Property

#End Region

End Class
