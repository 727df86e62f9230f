' Loads every row of the currency table into an in-memory array and answers lookups by array
' position or by ISO alpha code. One of the ReadConfiguration overloads must run first. One opens
' and closes its own connection, the other reuses an open DatabaseAccessor, and both hand off to
' the same private loader. The loader resets _currencyInfoCount and rebuilds _currencyInfo row by
' row, and every accessor reads only those two fields, so positions run from 0 to
' CurrencyInfoCount - 1 in the order the database returned the rows. Status codes are 0 for
' success and 1 for failure, and failures are logged through ApplicationLog.
Option Explicit On
Option Strict On

Imports Zenvito.Library.Common
Imports Zenvito.Library.Database
Imports System.Text


Public Class PayRouterCurrency

#Region "Structures"

   ''' <summary>
   ''' Holds one cached currency row; each field is filled by column name, so the order here need
   ''' not match the SELECT list.
   ''' </summary>
   Private Structure CurrencyInfo
      Dim currencyId As Integer
      Dim isoNumeric As Integer
      Dim isoAlpha As String
      Dim countryId As Integer
      Dim currencyName As String
      Dim decimals As Integer
      Dim symbol As String
   End Structure

#End Region

#Region "Member variables"

   Private _errorInfo As ErrorInfo
   ''' <summary>
   ''' Counts the filled entries, and _currencyInfo is resized to match it as each row is read.
   ''' </summary>
   Private _currencyInfoCount As Integer = 0
   Private _currencyInfo() As CurrencyInfo

#End Region


   ''' <summary>
   ''' Unlike the card scheme loader, this one has no WHERE, no ORDER BY and no empty-result check,
   ''' so an empty table still returns 0 and leaves the count at 0.
   ''' </summary>
   Private Function InternalReadConfiguration(ByRef dbConnectionInfo As DatabaseConnectionInfo, ByRef database As DatabaseAccessor) As Integer

      Dim retVal As Integer = 1
      Dim fields As SqlFieldDefinition
      Dim reader As IDatabaseReader = Nothing
      Dim record As DatabaseRecord = Nothing
      Dim sql As New StringBuilder("")
      Dim fatalError As Boolean = False

      If dbConnectionInfo Is Nothing Or database Is Nothing Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_, "Null value(s) passed", 0, _errorInfo, -1)
         Return retVal
      End If

      '/- Set up the fields that we want from the database
      fields = New SqlFieldDefinition
      ' Integer columns carry width 0, and the string columns carry their maximum widths 3, 50 and
      ' 8; the same definition is passed to ExecuteReader.
      fields.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CurrencyId), SqlFieldDefinition.FieldType.FT_INTEGER, 0)
      fields.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.IsoAlpha), SqlFieldDefinition.FieldType.FT_STRING, 3)
      fields.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.IsoNumeric), SqlFieldDefinition.FieldType.FT_INTEGER, 0)
      fields.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CountryId), SqlFieldDefinition.FieldType.FT_INTEGER, 0)
      fields.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CurrencyName), SqlFieldDefinition.FieldType.FT_STRING, 50)
      fields.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Decimals), SqlFieldDefinition.FieldType.FT_INTEGER, 0)
      fields.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Symbol), SqlFieldDefinition.FieldType.FT_STRING, 8)

      '/- Now create the select statement
      sql.Append("SELECT ")
      sql.Append(fields.GetFieldList())
      sql.Append(" FROM ")
      ' The table name comes from PayRouterDatabaseTables and is qualified by ConstructTableName
      ' for this connection.
      sql.Append(dbConnectionInfo.ConstructTableName(PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.Currency)))

      reader = database.GetDatabaseReader()


      If reader Is Nothing Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_, "Reader object is nothing", 0, _errorInfo, -1)
         Return retVal
      End If

      '/- Now get the records...
      If reader.ExecuteReader(sql.ToString(), False, fields) <> 0 Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_, "Failed getting currency records", 0, _errorInfo, -1)
         Return retVal
      End If

      '/- Get all the records that were returned
      _currencyInfoCount = 0
      ' The loop runs until GetRecord returns Nothing. Here fatalError is only the exit flag and
      ' does not change the result, which is set to 0 after the reader is closed.
      While Not fatalError
         record = reader.GetRecord
         If record Is Nothing Then
            fatalError = True
         Else
            '/- Get the info from each record
            ReDim Preserve _currencyInfo(_currencyInfoCount)
            ' ReDim Preserve above makes the upper bound equal to the current count, so row n
            ' (0-based) lands at index n before the count moves to n + 1.
            _currencyInfo(_currencyInfoCount).currencyId = record.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CurrencyId))
            _currencyInfo(_currencyInfoCount).countryId = record.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CountryId))
            _currencyInfo(_currencyInfoCount).currencyName = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CurrencyName))
            _currencyInfo(_currencyInfoCount).decimals = record.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Decimals))
            _currencyInfo(_currencyInfoCount).isoAlpha = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.IsoAlpha))
            _currencyInfo(_currencyInfoCount).isoNumeric = record.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.IsoNumeric))
            _currencyInfo(_currencyInfoCount).symbol = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Symbol))
            _currencyInfoCount += 1
         End If
      End While

      '/- Close the record set
      reader.CloseReader()

      '/- All done... return with no error
      retVal = 0

      Return retVal

   End Function


   Public Function ReadConfiguration(ByVal dbConnectionInfo As DatabaseConnectionInfo) As Integer

      ' This overload opens its own connection, reads, then disconnects whatever the read returns;
      ' a failed Connect returns 1 and leaves the old cache untouched.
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

      '/- now let's call the actual reading method
      retVal = InternalReadConfiguration(dbConnectionInfo, database)

      database.Disconnect()

      Return retVal

   End Function

   ''' <summary>
   ''' This overload reuses a caller-owned, already connected accessor and leaves it open after the
   ''' read.
   ''' </summary>
   Public Function ReadConfiguration(ByVal database As DatabaseAccessor, ByRef dbConnectioninfo As DatabaseConnectionInfo) As Integer

      Dim retVal As Integer = 1

      If database Is Nothing Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_, "Null value(s) passed", 0, _errorInfo, -1)
         Return retVal
      End If

      '/- Read the configuration from the database
      retVal = InternalReadConfiguration(dbConnectioninfo, database)

      Return retVal

   End Function


#Region "Accessors"

   ''' <summary>
   ''' The position-based getters share one rule: an index below 0, or at or past the count, is
   ''' logged and gives a default value. That default is an empty string here and in
   ''' GetCurrencyName, and 0 in GetIsoNumeric.
   ''' </summary>
   Public Function GetIsoAlpha(ByVal index As Integer) As String

      Dim retVal As String = ""

      If index < 0 Or index >= _currencyInfoCount Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_, TextUtils.Concatenate("Index is out of bounds (", CStr(index), ")"), 0, _errorInfo, -1)
         Return retVal
      End If

      retVal = _currencyInfo(index).isoAlpha

      Return retVal

   End Function

   Public Function GetIsoNumeric(ByVal index As Integer) As Integer

      Dim retVal As Integer = 0

      If index < 0 Or index >= _currencyInfoCount Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_, TextUtils.Concatenate("Index is out of bounds (", CStr(index), ")"), 0, _errorInfo, -1)
         Return retVal
      End If

      retVal = _currencyInfo(index).isoNumeric

      Return retVal

   End Function


   Public Function GetCurrencyName(ByVal index As Integer) As String
      Dim retVal As String = ""

      If index < 0 Or index >= _currencyInfoCount Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_, TextUtils.Concatenate("Index is out of bounds (", CStr(index), ")"), 0, _errorInfo, -1)
         Return retVal
      End If

      retVal = _currencyInfo(index).currencyName

      Return retVal

   End Function


   ''' <summary>
   ''' Searches linearly and stops at the first entry whose code equals isoAlpha. Nothing is logged
   ''' and gives False, while an empty string is simply searched for like any other code.
   ''' </summary>
   Public Function IsIsoAlphaValid(ByVal isoAlpha As String) As Boolean

      Dim retVal As Boolean = False
      Dim counter As Integer = 0
      Dim foundCurrency As Boolean = False

      If isoAlpha Is Nothing Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_, "Null value(s) passed", 0, _errorInfo, -1)
         Return retVal
      End If

      '/- Find out if the currency is in the list
      While Not foundCurrency And counter < _currencyInfoCount
         If _currencyInfo(counter).isoAlpha = isoAlpha Then
            foundCurrency = True
            retVal = True
         End If
         counter += 1
      End While

      Return retVal

   End Function


   ''' <summary>
   ''' Returns a position usable with the getters above. The counter advances only on a miss, so
   ''' when the loop stops on a match it already holds that position. For example, with cached codes
   ''' USD and EUR, "EUR" gives 1 and "GBP" gives -1. foundCurrency starts as False by VB default.
   ''' </summary>
   Public Function GetCurrencyIndexForIsoalpha(ByVal isoAlpha As String) As Integer

      Dim retVal As Integer = -1
      Dim counter As Integer
      Dim foundCurrency As Boolean

      If isoAlpha Is Nothing Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_, "Null value(s) passed", 0, _errorInfo, -1)
         Return retVal
      End If

      '/- Find out if the currency is in the list
      counter = 0
      While Not foundCurrency And counter < _currencyInfoCount
         If _currencyInfo(counter).isoAlpha = isoAlpha Then
            foundCurrency = True
            retVal = counter
         Else
            counter += 1
         End If
      End While

      Return retVal

   End Function


   Public ReadOnly Property ErrorInformation() As ErrorInfo
      Get
         ' A fresh ErrorInfo is returned when none is held; otherwise the result of GetCopy is
         ' returned.
         If _errorInfo Is Nothing Then
            Return New ErrorInfo
         Else
            Return _errorInfo.GetCopy
         End If
      End Get
   End Property

   ''' <summary>
   ''' Stays zero until a read succeeds and is the exclusive upper bound for the index parameters.
   ''' </summary>
   Public ReadOnly Property CurrencyInfoCount() As Integer
      Get
         Return _currencyInfoCount
      End Get
   End Property

#End Region


End Class
