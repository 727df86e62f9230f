Imports Xunit
Imports Zenvito.Library.COMDatabase
Imports Zenvito.Library.Database

Public Class COMDatabaseTests

    ''' <summary>
    ''' Builds a one-row record that always uses EntryId 90001. The first test deletes that row
    ''' before and after use, so reruns begin with no such row. The type and id differ between calls
    ''' so the insert can be told apart from the update.
    ''' </summary>
    Private Shared Function Record(downloadType As String, downloadId As Integer) As TTableRecord
        Dim r As New TTableRecord()
        r.AddFieldValue("EntryId", 90001)
        r.AddFieldValue("DownloadType", downloadType)
        r.AddFieldValue("DownloadId", downloadId)
        Return r
    End Function

    <Fact>
    Public Sub TDbAccessorAddsReadsUpdatesAndDeletesARecord()
        Dim db As New TDbAccessor()
        ' Connects through ODBC to the payrouter data source. Zero means success here and in every
        ' call asserted below; the failure test shows that 1 means failure.
        Assert.Equal(0, db.ConnectToDatabase(DatabaseAccessor.Provider.ODBC, "payrouter", "payrouter", "", "zenvito", "zenvito", False, "", 0, 0, "", 0))
        Dim def As New TTableFieldDef()
        ' EntryId is the only field flagged True. The second test puts the same flag on the last
        ' field of its definition instead of the first.
        def.AddField("EntryId", TTableFieldDef.TABLEFIELDDEF_DATATYPE.TABLEFIELDDEF_DT_INT, True)
        def.AddField("DownloadType", TTableFieldDef.TABLEFIELDDEF_DATATYPE.TABLEFIELDDEF_DT_STRING, False)
        def.AddField("DownloadId", TTableFieldDef.TABLEFIELDDEF_DATATYPE.TABLEFIELDDEF_DT_LONG, False)
        Dim where As New QueryParameters()
        where.AddParameter("@entry", SqlFieldDefinition.FieldType.INTEGER_FIELD_TYPE, 90001)
        ' Clears any row left by an earlier failed run. The result is not asserted because there
        ' may be nothing to delete.
        db.ExecuteSQL("DELETE FROM Downloads_T WHERE EntryId=@entry", where)

        Assert.Equal(0, db.AddRecord("Downloads_T", def, {Record("FULL", 7)}))
        Dim records() As TTableRecord = Nothing
        Dim count As Integer
        Const query As String = "SELECT EntryId, DownloadType, DownloadId FROM Downloads_T WHERE EntryId=@entry"
        Assert.Equal(0, db.GetRecord(query, def, records, count, where))
        Assert.Equal(1, count)
        Assert.Equal("FULL", records(0).GetFieldValue("DownloadType"))
        ' DownloadId is defined as a long, so the value read back is converted before it is
        ' compared with the integer 7.
        Assert.Equal(7, CInt(records(0).GetFieldValue("DownloadId")))

        ' ModifyRecord takes a SELECT that names the row and a replacement record, and the same
        ' parameters bind @entry.
        Assert.Equal(0, db.ModifyRecord("SELECT * FROM Downloads_T WHERE EntryId=@entry", def, Record("PARTIAL", 8), where))
        Dim value As Object = Nothing
        Assert.Equal(0, db.GenericGetValue("SELECT DownloadId FROM Downloads_T WHERE EntryId=@entry", value, SqlFieldDefinition.FieldType.INTEGER_FIELD_TYPE, where))
        ' GenericGetValue hands the value back as a string even when an integer field type is
        ' requested, so the new id 8 is compared as "8".
        Assert.Equal("8", value)

        Assert.Equal(0, db.ExecuteSQL("DELETE FROM Downloads_T WHERE EntryId=@entry", where))
        ' After the delete, GetRecord still returns zero and reports the empty result through
        ' count.
        Assert.Equal(0, db.GetRecord(query, def, records, count, where))
        Assert.Equal(0, count)
        Assert.Equal(0, db.DisconnectFromDatabase())
    End Sub

    <Fact>
    Public Sub TDbAccessorUpdatesARecordWhoseLinkedFieldComesLast()
        Dim db As New TDbAccessor()
        Assert.Equal(0, db.ConnectToDatabase(DatabaseTests.OdbcInfo()))
        Dim def As New TTableFieldDef()
        def.AddField("DownloadType", TTableFieldDef.TABLEFIELDDEF_DATATYPE.TABLEFIELDDEF_DT_STRING, False)
        ' The flagged EntryId comes after DownloadType here, the reverse of the first test's
        ' order. The update must still find its row.
        def.AddField("EntryId", TTableFieldDef.TABLEFIELDDEF_DATATYPE.TABLEFIELDDEF_DT_INT, True)
        Dim where As New QueryParameters()
        where.AddParameter("@entry", SqlFieldDefinition.FieldType.INTEGER_FIELD_TYPE, 90002)
        db.ExecuteSQL("DELETE FROM Downloads_T WHERE EntryId=@entry", where)
        Dim rec As New TTableRecord()
        rec.AddFieldValue("EntryId", 90002)
        rec.AddFieldValue("DownloadType", "FULL")
        Assert.Equal(0, db.AddRecord("Downloads_T", def, {rec}))

        ' The same record object is changed in place and reused, so its EntryId of 90002 still
        ' identifies the row to update.
        rec.SetFieldValue("DownloadType", "PARTIAL")
        Assert.Equal(0, db.ModifyRecord("SELECT * FROM Downloads_T WHERE EntryId=@entry", def, rec, where))
        Dim value As Object = Nothing
        Assert.Equal(0, db.GenericGetValue("SELECT DownloadType FROM Downloads_T WHERE EntryId=@entry", value, SqlFieldDefinition.FieldType.CHAR_FIELD_TYPE, where))
        Assert.Equal("PARTIAL", value)
        db.ExecuteSQL("DELETE FROM Downloads_T WHERE EntryId=@entry", where)
        db.DisconnectFromDatabase()
    End Sub

    <Fact>
    Public Sub TSQLBuilderWritesADoubleWithAPointUnderACommaCulture()
        Dim previous As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Under fr-FR the decimal separator is a comma, yet the builder must write 12.5 with a
        ' point. The Finally block restores the earlier culture so other code on this thread is
        ' unaffected.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
        Try
            Dim sql As New TSQLBuilder()
            sql.InitSQLString()
            sql.AddField(TSQLBuilder.SQLBULDER_ELEMENTS.SQL_WHERE)
            sql.AddField(TSQLBuilder.SQLBULDER_ELEMENTS.SQL_STRINGVALUE, "Amount")
            sql.AddField(TSQLBuilder.SQLBULDER_ELEMENTS.SQL_EQUAL)
            sql.AddField(TSQLBuilder.SQLBULDER_ELEMENTS.SQL_DOUBLEVALUE, 12.5)
            Assert.Equal(" WHERE Amount=12.5", sql.BuildSQLString())
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = previous
        End Try
    End Sub

    <Fact>
    Public Sub TDbAccessorReportsAFailedConnectOrStatement()
        Dim db As New TDbAccessor()
        ' An unknown DSN makes the connect return 1 and leaves no connection info object behind.
        Assert.Equal(1, db.ConnectToDatabase(DatabaseAccessor.Provider.ODBC, "nosuchdsn", "", "", "u", "p", False, "", 0, 0, "", 0))
        Assert.Null(db.GetDatabaseConnectionInfoObject())
        Assert.Equal(0, db.ConnectToDatabase(DatabaseTests.OdbcInfo()))
        ' A statement against a missing table returns 1 and sets strErrorMessage to this fixed
        ' text. The connection made just before shows the failure comes from the statement, not
        ' the connect.
        Assert.Equal(1, db.ExecuteSQL("DELETE FROM NoSuch_T"))
        Assert.Equal("Failed executing query", db.strErrorMessage)
        db.DisconnectFromDatabase()
    End Sub

End Class
