Imports Xunit
Imports Zenvito.Library.Database

' Runs against the MariaDB that .ci/run starts: ODBC DSN "payrouter", user zenvito.
Public Class DatabaseTests

    ''' <summary>
    ''' Friend so other test classes can build the same ODBC connection to the payrouter DSN.
    ''' </summary>
    Friend Shared Function OdbcInfo() As DatabaseConnectionInfo
        Return New DatabaseConnectionInfo("payrouter", "payrouter", "zenvito", "zenvito", "", False, False, DatabaseAccessor.Provider.ODBC)
    End Function

    Private Shared Function Param(name As String, value As Object) As QueryParameters
        Dim p As New QueryParameters
        p.AddParameter(name, SqlFieldDefinition.FieldType.FT_INTEGER, value)
        Return p
    End Function

    ' A parameterised insert, a scalar and a reader query inside a transaction that is rolled back.
    Private Shared Sub RunStatementsAndRollBack(db As DatabaseAccessor)
        ' Shared by the ODBC and switch tests, so both providers must give the same codes and
        ' values; the transaction is rolled back, so the row with id 90001 never stays in the
        ' table.
        Assert.Equal(0, db.Connect())
        db.BeginTransaction()
        Dim insert As New QueryParameters
        insert.AddParameter("@id", SqlFieldDefinition.FieldType.INTEGER, 90001)
        ' The name holds apostrophes and is flagged as sensitive with True; reading it back
        ' unchanged below shows binding kept the quotes intact.
        insert.AddParameter("@name", SqlFieldDefinition.FieldType.STRING, "O'Hara's Stores", True)   ' sensitive, and quoted
        ' ExecuteNonQuery returns the number of rows affected, 1 for this insert.
        Assert.Equal(1, db.ExecuteNonQuery("INSERT INTO Merchants_T (MerchantId, MerchantName) VALUES (@id, @name)", False, insert))

        Dim fields As New SqlFieldDefinition
        fields.AddField("MerchantId", SqlFieldDefinition.FieldType.INTEGER)
        fields.AddField("MerchantName", SqlFieldDefinition.FieldType.STRING, 32)
        Dim value As String = ""
        Dim name As New SqlFieldDefinition
        name.AddField("MerchantName", SqlFieldDefinition.FieldType.STRING, 32)
        ' ExecuteScaler returns 0 on success and puts the single column's value, as a string, into
        ' value.
        Assert.Equal(0, db.ExecuteScaler("SELECT MerchantName FROM Merchants_T WHERE MerchantId=@id", value, name, Param("@id", 90001)))
        Assert.Equal("O'Hara's Stores", value)

        Dim reader As IDatabaseReader = db.GetDatabaseReader()
        Assert.Equal(0, reader.ExecuteReader("SELECT MerchantId, MerchantName FROM Merchants_T WHERE MerchantId=@id", False, fields, Param("@id", 90001)))
        Assert.True(reader.HaveRecords)
        Dim record As DatabaseRecord = reader.GetRecord()
        Assert.Equal(90001, record.GetIntegerValue("MerchantId"))
        Assert.Equal("O'Hara's Stores", record.GetStringValue("MerchantName"))
        ' GetRecord returns Nothing once the one matching row has been read.
        Assert.Null(reader.GetRecord())
        reader.CloseReader()

        db.RollbackTransaction()
        ' After the rollback DoesRecordExist counts 0 rows, so every statement above ran inside
        ' the transaction.
        Assert.Equal(0, DatabaseUtils.DoesRecordExist(db, "Merchants_T", "MerchantId", 90001))
        db.Disconnect()
    End Sub

    <Fact>
    Public Sub OdbcProviderRunsNonQueryScalarAndReader()
        RunStatementsAndRollBack(New DatabaseAccessor(OdbcInfo(), False))
    End Sub

    ''' <summary>Runs work on an accessor that reaches the database through the stand-in switch.</summary>
    Private Shared Sub ThroughTheSwitch(work As Action(Of DatabaseAccessor))
        ' The switch gets the ODBC connection string and a salt, and the accessor below is given
        ' the same salt and the switch's port, so statements travel over the switch to the same
        ' database.
        Dim settings As New PayRouterSwitch.SwitchSettings With {.OdbcConnectionString = "DSN=payrouter;UID=zenvito;PWD=zenvito", .SqlSalt = "salt"}
        Dim switch As New PayRouterSwitch.SwitchServer(settings)
        switch.Start()
        Try
            work(New DatabaseAccessor(New DatabaseConnectionInfo("127.0.0.1", switch.Port, 10000, "salt", "", "payrouter", False)))
        Finally
            switch.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub SqlServiceProviderRunsNonQueryScalarAndReaderThroughTheSwitch()
        ThroughTheSwitch(AddressOf RunStatementsAndRollBack)
    End Sub

    <Fact>
    Public Sub SqlServiceReaderReturnsARowWhoseOnlyValueIsEmptyOnce()
        ThroughTheSwitch(
            Sub(db)
                Assert.Equal(0, db.Connect())
                db.BeginTransaction()
                db.ExecuteNonQuery("INSERT INTO Clients_T (ClientId, MerchantId, ClientName) VALUES (90001, 90001, '')", False)
                Dim fields As New SqlFieldDefinition
                fields.AddField("ClientName", SqlFieldDefinition.FieldType.STRING, 32)
                Dim records() As DatabaseRecord = Nothing
                ' The row's only column is an empty string; a count of 1 shows it is neither
                ' dropped nor returned twice.
                Assert.Equal(1, DatabaseUtils.GetRecord(db, fields, "SELECT ClientName FROM Clients_T WHERE ClientId=90001", records))
                Assert.Equal("", records(0).GetStringValue("ClientName"))
                db.RollbackTransaction()
                db.Disconnect()
            End Sub)
    End Sub

    <Fact>
    Public Sub AccessorReportsFailuresThroughItsReturnCodes()
        ' With Provider.NotSet there is nothing to connect to: Connect returns 1 and no reader is
        ' handed out.
        Dim none As New DatabaseAccessor(New DatabaseConnectionInfo("x", "", DatabaseAccessor.Provider.NotSet))
        Assert.Equal(1, none.Connect())
        Assert.Null(none.GetDatabaseReader())

        Dim wrongDsn As New DatabaseAccessor(New DatabaseConnectionInfo("nosuchdsn", "", "u", "p", "", False, False, DatabaseAccessor.Provider.ODBC))
        Assert.Equal(1, wrongDsn.Connect())

        Dim db As New DatabaseAccessor(OdbcInfo())
        Assert.Equal(0, db.Connect())
        ' A failing non-query returns -1 rather than a row count, with ErrorInformation carrying
        ' the database message that names the table, while a failing scalar returns 1.
        Assert.Equal(-1, db.ExecuteNonQuery("UPDATE NoSuch_T SET a=1", False))
        Assert.Contains("NoSuch_T", db.ErrorInformation.ErrorMessage)
        Dim value As String = ""
        Assert.Equal(1, db.ExecuteScaler("SELECT nothing FROM NoSuch_T", value, New SqlFieldDefinition))
        db.Disconnect()
    End Sub

    <Fact>
    Public Sub DatabaseUtilsLookUpSingleValuesAndRecords()
        Dim db As New DatabaseAccessor(OdbcInfo(), False)
        Assert.Equal(0, db.Connect())
        db.BeginTransaction()
        db.ExecuteNonQuery("INSERT INTO Clients_T (ClientId, MerchantId, ClientName) VALUES (90001, 90001, 'till 1'), (90002, 90001, 'till''s 2')", False)

        ' Expects no ClientId above 90002 anywhere in Clients_T, since the maximum is taken over
        ' the whole table.
        Assert.Equal(90002, DatabaseUtils.GetMaximumFieldValue(db, "Clients_T", "ClientId"))
        ' The name was inserted as 'till''s 2', the doubled quote of SQL, and is looked up here
        ' with a single apostrophe.
        Assert.Equal(90002, DatabaseUtils.GetIntegerFieldValue(db, "Clients_T", "ClientId", "ClientName", "till's 2"))
        Assert.Equal("till 1", DatabaseUtils.GetStringFieldValue(db, "Clients_T", "ClientName", "ClientId", 90001))
        ' A lookup that matches nothing returns -1, and DoesRecordExist returns the number of
        ' matching rows, 2 here, not a flag.
        Assert.Equal(-1, DatabaseUtils.GetIntegerFieldValue(db, "Clients_T", "ClientId", "ClientName", "absent"))
        Assert.Equal(2, DatabaseUtils.DoesRecordExist(db, "Clients_T", "MerchantId", 90001))

        Dim fields As New SqlFieldDefinition
        fields.AddField("ClientName", SqlFieldDefinition.FieldType.STRING, 32)
        Dim records() As DatabaseRecord = Nothing
        ' The array overload returns the number of records filled; the single-record overload
        ' returns 0 when the query matches nothing.
        Assert.Equal(2, DatabaseUtils.GetRecord(db, fields, "SELECT ClientName FROM Clients_T WHERE MerchantId=90001", records))
        Dim record As DatabaseRecord = Nothing
        Assert.Equal(0, DatabaseUtils.GetRecord(db, fields, "SELECT ClientName FROM Clients_T WHERE MerchantId=-5", record))

        db.RollbackTransaction()
        db.Disconnect()
    End Sub

    <Fact>
    Public Sub QueryParametersBindByPositionForOdbcAndMaskSensitiveValuesInTheLog()
        Dim p As New QueryParameters
        p.AddParameter("@merchant", SqlFieldDefinition.FieldType.CHAR, "Shop")
        p.AddParameter("@password", SqlFieldDefinition.FieldType.STRING, "secret", True)
        Dim sql As String = "UPDATE Clients_T SET Checksum=@password WHERE ClientName=@merchant"
        ' Each @name becomes ? for ODBC wherever it stands in the text, whatever order the
        ' parameters were added in.
        Assert.Equal("UPDATE Clients_T SET Checksum=? WHERE ClientName=?", p.GetOdbcParameterizedQuery(sql))
        ' For logging, values are quoted and a sensitive one is replaced by ten stars whatever its
        ' length: secret has only six characters.
        Assert.Equal("UPDATE Clients_T SET Checksum='**********' WHERE ClientName='Shop'", p.GetSqlForLogging(sql))
    End Sub

    <Fact>
    Public Sub AParameterNameThatStartsAnotherKeepsTheOtherWhole()
        Dim p As New QueryParameters
        p.AddParameter("@client", SqlFieldDefinition.FieldType.STRING, "till 1")
        p.AddParameter("@clientId", SqlFieldDefinition.FieldType.INTEGER, 90001)
        Dim sql As String = "SELECT COUNT(*) FROM Clients_T WHERE ClientName=@client AND ClientId=@clientId"
        ' @client is a prefix of @clientId, so a plain text replace would leave ?Id or 'till 1'Id;
        ' both outputs show each name replaced whole, and the execution SQL quotes the integer
        ' too.
        Assert.Equal("SELECT COUNT(*) FROM Clients_T WHERE ClientName=? AND ClientId=?", p.GetOdbcParameterizedQuery(sql))
        Assert.Equal("SELECT COUNT(*) FROM Clients_T WHERE ClientName='till 1' AND ClientId='90001'", p.GetSqlForExecution(sql))
    End Sub

End Class
