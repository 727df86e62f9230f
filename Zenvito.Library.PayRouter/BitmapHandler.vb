' Works out combined bitmap values for one record of the section's principal table (limits,
' acquirer IDs or extra fields). createBitmaps reads the record's matching column values through
' GetMatchingFields and getMatchingFieldNames, and gets the bitmap column names from
' GetBitmapFieldNames; all of them resolve the principal table from _section. It then queries
' every row of that table that shares those values and ORs each row's mapped codes into one flag
' value per bitmap column. The name arrays are indexed by upper bound: slot 0 holds the record's
' own id column or stays empty, so the loops start at 1. The constructor or Initialise must set
' the connection, section and common writer before createBitmaps is called.
Option Explicit On
Option Strict On


Imports System.Text
Imports System.Text.RegularExpressions
Imports Zenvito.Library.Common
Imports Zenvito.Library.Database

Public Class BitmapHandler

    ''' <summary>
    ''' Column names used both to read values from the incoming DataRow and as column names in the
    ''' generated SQL.
    ''' </summary>
    Private Const FLD_LIMITSID As String = "LimitsId"
    Private Const FLD_DATAENTRYMETHOD As String = "DataEntryMethod"
    Private Const FLD_TRANSACTIONTYPE As String = "TransactionType"
    Private Const FLD_FLOORLIMIT As String = "FloorLimit"
    Private Const FLD_STANDINFLOORLIMIT As String = "StandInFloorLimit"
    Private Const FLD_CASHFLOORLIMIT As String = "CashFloorLimit"
    Private Const FLD_CASHSTANDINFLOORLIMIT As String = "CashStandInFloorLimit"
    Private Const FLD_MAXTRANSACTION As String = "MaxTransaction"
    Private Const FLD_MAXCASHAMOUNT As String = "MaxCashAmount"
    Private Const FLD_CARDSCHEMEID As String = "CardSchemeId"
    Private Const FLD_CURRENCYID As String = "CurrencyId"
    Private Const FLD_ACQUIRERIDID As String = "AcquirerIdId"
    Private Const FLD_EXTRAFIELDSID As String = "ExtraFieldsId"
    Private Const FLD_FIELDSBITMAP As String = "FieldsBitmap"

    ''' <summary>
    ''' These hold the same strings as FLD_CARDSCHEMEID, FLD_CURRENCYID and FLD_TRANSACTIONMODE, so
    ''' mappedValueOf's TransactionMode case also handles the acquirer IDs bitmap column.
    ''' </summary>
    Private Const FLD_AQCARDSCHEMEID As String = "CardSchemeId"
    Private Const FLD_AQCURRENCYID As String = "CurrencyId"
    Private Const FLD_AQTRANSACTIONMODE As String = "TransactionMode"

    Private Const FLD_TRANSACTIONMODE As String = "TransactionMode"

    ''' <summary>
    ''' Decides which principal table every lookup in this class resolves to.
    ''' </summary>
    Private _section As SectionManager.section
    Private _dbConnectionInfo As DatabaseConnectionInfo

    ''' <summary>
    ''' Holds the text of the last lookup failure; createBitmaps logs it when the matching-field
    ''' lookup returns -1.
    ''' </summary>
    Private _errorMessage As String = ""
    ''' <summary>
    ''' Supplies the client filter and the ORDER BY clause that createBitmaps appends to its query.
    ''' </summary>
    Private _offlineFileWriterCommon As OfflineFileWriterCommon

    ''' <summary>
    ''' Stores references only; it does no database work.
    ''' </summary>
    Sub New(ByVal dbConnectionInfo As DatabaseConnectionInfo, ByVal eSection As SectionManager.section, ByRef _common As OfflineFileWriterCommon)

        _dbConnectionInfo = dbConnectionInfo
        _section = eSection
        _offlineFileWriterCommon = _common
    End Sub

    ''' <summary>
    ''' Same assignments as the constructor, so one instance can be pointed at another section or
    ''' connection and reused.
    ''' </summary>
    Public Sub Initialise(ByVal dbConnectionInfo As DatabaseConnectionInfo, ByVal eSection As SectionManager.section, ByRef _common As OfflineFileWriterCommon)

        _dbConnectionInfo = dbConnectionInfo
        _section = eSection
        _offlineFileWriterCommon = _common
    End Sub

    ''' <summary>
    ''' Fills nameArray with the principal table's id column in slot 0, followed by the columns a
    ''' row must share to count as a match. Returns the upper bound, not the count: 8 for limits
    ''' gives nine names.
    ''' </summary>
    Private Function getMatchingFieldNames(ByVal eTableRef As SectionManager.SearchTable, ByRef nameArray As String()) As Integer
        Dim FieldCount As Integer = 0

        Try
            Select Case eTableRef
                Case SectionManager.SearchTable.LIMITS

                    FieldCount = 8
                    ' ReDim takes an upper bound, so nameArray(8) has indexes 0 to 8.
                    ReDim nameArray(FieldCount)
                    nameArray(0) = FLD_LIMITSID
                    nameArray(1) = FLD_CARDSCHEMEID
                    nameArray(2) = FLD_CURRENCYID
                    nameArray(3) = FLD_FLOORLIMIT
                    nameArray(4) = FLD_STANDINFLOORLIMIT
                    nameArray(5) = FLD_CASHFLOORLIMIT
                    nameArray(6) = FLD_CASHSTANDINFLOORLIMIT
                    nameArray(7) = FLD_MAXTRANSACTION
                    nameArray(8) = FLD_MAXCASHAMOUNT

                Case SectionManager.SearchTable.ACQUIRERIDS
                    FieldCount = 2
                    ReDim nameArray(FieldCount)
                    nameArray(0) = FLD_ACQUIRERIDID
                    nameArray(1) = FLD_CARDSCHEMEID
                    nameArray(2) = FLD_CURRENCYID

                Case SectionManager.SearchTable.EXTRAFIELDS

                    FieldCount = 2
                    ReDim nameArray(FieldCount)
                    nameArray(0) = FLD_EXTRAFIELDSID
                    nameArray(1) = FLD_CARDSCHEMEID
                    nameArray(2) = FLD_FIELDSBITMAP

                ' nameArray is left as passed in and 0 is returned.
                Case Else
                    FieldCount = 0
                    'no principal table
            End Select
        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Error in getMatchingFields: " & ex.Message)
        End Try
        Return FieldCount
    End Function

    ''' <summary>
    ''' Returns the upper bound of NameArray after filling slots 1 and up with the principal table's
    ''' bitmap column names. Returns -1 when no principal table is found or an exception is caught,
    ''' and 0 for any other table.
    ''' </summary>
    Private Function GetBitmapFieldNames(ByRef NameArray As String()) As Integer
        Dim Count As Integer = -1
        Dim eSearchTable As SectionManager.SearchTable
        Dim TableRef As PayRouterDatabaseTables.DatabaseTable

        Try
            eSearchTable = PayRouterDatabaseFields.GetPrincipalTable(_section, TableRef)
            If eSearchTable = SectionManager.SearchTable.NONE Then
                _errorMessage = "no principal table found"
                Count = -1
                Return Count
            End If

            Select Case eSearchTable

                Case SectionManager.SearchTable.LIMITS
                    Count = 2
                    ' Slot 0 stays Nothing so that the 1-based loops in createBitmaps line up with
                    ' the matching-field loop.
                    ReDim NameArray(Count)
                    'NameArray(0) empty
                    NameArray(1) = FLD_DATAENTRYMETHOD
                    NameArray(2) = FLD_TRANSACTIONTYPE

                Case SectionManager.SearchTable.ACQUIRERIDS

                    Count = 1
                    ReDim NameArray(Count)
                    'NameArray(0) empty
                    NameArray(1) = FLD_AQTRANSACTIONMODE

                Case SectionManager.SearchTable.EXTRAFIELDS
                    Count = 2
                    ReDim NameArray(Count)
                    'NameArray(0) empty
                    NameArray(1) = FLD_DATAENTRYMETHOD
                    NameArray(2) = FLD_TRANSACTIONMODE

                Case Else
                    Count = 0
            End Select

        Catch ex As Exception
            Count = -1
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Error in getBitmapFieldNames: " & ex.Message)
        End Try

        Return Count
    End Function

    ''' <summary>
    ''' Looks up the matching column names for the principal table, then copies each of those
    ''' columns from dataRow as a string into ValueArray, so that NameArray(i) and ValueArray(i)
    ''' describe the same column. Returns the upper bound, or -1 on lookup failure.
    ''' </summary>
    Private Function GetMatchingFields(ByRef dataRow As DataRow,
                                       ByRef NameArray() As String,
                                       ByRef ValueArray() As String) As Integer
        Dim count As Integer = -1
        Dim i As Integer = 0
        Dim eSearchTable As SectionManager.SearchTable
        Dim tableRef As PayRouterDatabaseTables.DatabaseTable

        Try

            eSearchTable = PayRouterDatabaseFields.GetPrincipalTable(_section, tableRef)
            If eSearchTable = SectionManager.SearchTable.NONE Then
                _errorMessage = "no principal table found"
                Return -1
            End If

            count = getMatchingFieldNames(eSearchTable, NameArray)
            If count = -1 Then
                _errorMessage = "error finding matching fields"
                Return -1
            End If

            ' Sized to the same upper bound as NameArray, so both arrays share indexes 0 to count.
            ReDim ValueArray(count)

            For i = 0 To count
                ValueArray(i) = dataRow(NameArray(i)).ToString
            Next
        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Error in getMatchingFields: " & ex.Message)
        End Try
        GetMatchingFields = count
    End Function

    ''' <summary>
    ''' Turns one single-character code from a bitmap column into its flag bit for that column; "*"
    ''' gives the union of all that column's flags. An unknown code or column gives 0, which adds
    ''' nothing when ORed in createBitmaps.
    ''' </summary>
    Private Function mappedValueOf(ByVal bitmap As String, ByVal bmpType As String) As Integer

        Dim returnValue As Integer = 0
        Select Case bmpType
            ' Cases for Limits BitmapFields
            Case FLD_DATAENTRYMETHOD
                Select Case bitmap
                    Case "*"
                        ' &H1F is K, S, D, N and C together: 1+2+4+8+16.
                        returnValue = &H1F
                    Case "K"
                        returnValue = &H1
                    Case "S"
                        returnValue = &H2
                    Case "D"
                        returnValue = &H4
                    Case "N"
                        returnValue = &H8
                    Case "C"
                        returnValue = &H10
                End Select
            ' Serves both the extra fields and the acquirer IDs TransactionMode column, because
            ' the two constants hold the same string; &HF is P, M, E and C.
            Case FLD_TRANSACTIONMODE
                Select Case bitmap
                    Case "*"
                        returnValue = &HF
                    Case "P"
                        returnValue = &H1
                    Case "M"
                        returnValue = &H2
                    Case "E"
                        returnValue = &H4
                    Case "C"
                        returnValue = &H8
                End Select

            Case FLD_TRANSACTIONTYPE
                Select Case bitmap
                    Case "*"
                        ' &H101FF is A through F (&H3F) plus N (&H40), O (&H80), G (&H100) and Y
                        ' (&H10000).
                        returnValue = &H101FF
                    Case "A"
                        returnValue = &H1
                    Case "B"
                        returnValue = &H2
                    Case "C"
                        returnValue = &H4
                    Case "D"
                        returnValue = &H8
                    Case "E"
                        returnValue = &H10
                    Case "F"
                        returnValue = &H20
                    Case "G"
                        returnValue = &H100
                    Case "N"
                        returnValue = &H40
                    Case "O"
                        returnValue = &H80
                    Case "Y"
                        returnValue = &H10000
                End Select
        End Select

        mappedValueOf = returnValue

    End Function

    ''' <summary>
    ''' Formats a value for direct insertion into SQL text. A plain integer or decimal is returned
    ''' unquoted; anything else is single-quoted with each embedded quote doubled. For example
    ''' "12.5" stays 12.5, while O'Neil becomes 'O''Neil'.
    ''' </summary>
    Private Function SqlLiteral(ByVal value As String) As String
        ' \z anchors at the true end of the string, so a value with a trailing newline or an
        ' exponent such as 1e5 gets quoted.
        If Regex.IsMatch(value, "^-?[0-9]+(\.[0-9]+)?\z") Then
            Return value
        End If
        Return "'" & value.Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Returns -1 when field lookup fails, the query cannot be run or finds no rows, or an
    ''' exception is caught. Returns 1 when the first
    ''' matched row is another record. Otherwise returns 0.
    ''' </summary>
    Public Function createBitmaps(ByRef dataRow As DataRow, ByRef OutputArray As String()) As Integer
        Dim TableRef As PayRouterDatabaseTables.DatabaseTable

        Dim nameArray() As String = {}
        Dim ValueArray() As String = {}
        Dim bitmapFieldNameArray() As String = {}
        Dim typeArray() As Long
        Dim numMatches As Integer = 0
        Dim numBitmaps As Integer = 0
        Dim limitsTableRef As SectionManager.SearchTable
        Dim r As Integer = 0
        Dim sql As New StringBuilder("")
        Dim db As New DatabaseAccessor(_dbConnectionInfo, False)     'VB Specific - trying to eliminate database locks
        Dim reader As IDatabaseReader = Nothing
        Dim Fields As New SqlFieldDefinition()
        Dim count As Integer = 0

        Dim bitmapValue As String = ""
        Dim errInfo As ErrorInfo

        Try

            ' Both lookups run before either result is checked; only the matching-field result
            ' stops the method early.
            numMatches = GetMatchingFields(dataRow, nameArray, ValueArray)
            numBitmaps = GetBitmapFieldNames(bitmapFieldNameArray)

            If numMatches = -1 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.WARN, _errorMessage)
                Return -1
            End If

            ' With a bitmap upper bound of 2, OutputArray gets slots 0 to 2, and slot 0 is never
            ' filled.
            ReDim OutputArray(numBitmaps)
            ReDim typeArray(numBitmaps)

            limitsTableRef = PayRouterDatabaseFields.GetPrincipalTable(_section, TableRef)
            If limitsTableRef = SectionManager.SearchTable.NONE Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Could not get table name in createBitmaps")
                Return -1
            End If

            ' create the search string
            sql.Append("SELECT * FROM ").Append(PayRouterDatabaseTables.GetTableName(TableRef))
            sql.Append(" WHERE (")
            ' Starts at 1, so the record's own id is left out and the query returns every row
            ' sharing its other values, e.g. CardSchemeId=3 AND CurrencyId='GBP' AND ...
            For count = 1 To numMatches
                sql.Append(nameArray(count)).Append("=").Append(SqlLiteral(ValueArray(count))).Append(" AND ")
            Next
            ' The client clause follows the trailing " AND " from the loop, which keeps the WHERE
            ' text well formed.
            sql.Append(_offlineFileWriterCommon.OnlyThisClient(limitsTableRef)).Append(") ")
            sql.Append(_offlineFileWriterCommon.orderBy(limitsTableRef))

            If db.Connect <> DatabaseAccessor.ConnectionResult.SUCCESS Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Failed connecting to Payrouter database", 0, New ErrorInfo())
                r = -1
            Else
                reader = db.GetDatabaseReader
                If reader Is Nothing Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Database reader is nothing", 0, New ErrorInfo())
                    r = -1
                ElseIf reader.ExecuteReader(sql.ToString, False, Fields) <> DatabaseAccessor.ConnectionResult.SUCCESS Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, TextUtils.Concatenate("Failed executing reader. Sql=[", sql.ToString, "]"), 0, New ErrorInfo())
                    r = -1
                ElseIf Not reader.HaveRecords Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Error executing " & sql.ToString, 0, New ErrorInfo())
                    r = -1
                Else
                    Dim datatable As DataTable
                    Dim row As DataRow

                    datatable = reader.GetDataTable
                    ' Only the row that comes first under orderBy gets the combined bitmaps. If
                    ' that row's id is not this record's id, the result is 1 and nothing is
                    ' accumulated.
                    If datatable.Rows(0)(nameArray(0)).ToString <> ValueArray(0) Then
                        r = 1
                    Else

                        ' Flags are ORed across every matched row. For example, rows with
                        ' DataEntryMethod K and S give 1 Or 2 = 3.
                        For Each row In datatable.Rows
                            For count = 1 To numBitmaps
                                bitmapValue = row(bitmapFieldNameArray(count)).ToString
                                typeArray(count) = typeArray(count) Or _
                                  mappedValueOf(bitmapValue, bitmapFieldNameArray(count))
                            Next
                        Next

                        r = 0

                    End If

                    ' This loop also runs when r is 1; the flags are then still zero, so every
                    ' filled output slot is "0".
                    For count = 1 To numBitmaps

                        OutputArray(count) = CStr(typeArray(count))

                    Next
                End If
            End If

        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Error in CreateBitmaps: " & ex.Message)
            r = -1
        Finally
            ' Runs on every path, including a failed connect, so the reader and the connection are
            ' always released.
            If reader IsNot Nothing Then reader.CloseReader()
            db.Disconnect()
        End Try

        createBitmaps = r
    End Function

End Class
