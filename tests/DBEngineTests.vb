''' <summary>DB's data access on the running engine's settings, against a table of the tests' own.</summary>
Public Class DBEngineTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so the constructor's table reset
    ''' runs before every test.
    ''' </summary>
    Private ReadOnly db As New DB

    Public Sub New()
        ' Reading RF first makes sure the engine has started and loaded the database settings that
        ' DB reads; the local itself is not used again.
        Dim engine = RF
        ' Drops and rebuilds T_ITEM with two rows, where row 2 has NULL PRICE and SEEN, so each
        ' test starts from the same data whatever earlier tests inserted or deleted.
        db.ExecuteNonQuery(CommandType.Text, "DROP TABLE IF EXISTS T_ITEM; CREATE TABLE T_ITEM (ID int NOT NULL PRIMARY KEY, NAME varchar(20) NULL, PRICE float NULL, SEEN datetime NULL, FLAG bit NULL); " &
                           "INSERT INTO T_ITEM VALUES (1, 'one', 1.5, '2026-12-01 10:00:00', 1); INSERT INTO T_ITEM VALUES (2, 'two', NULL, NULL, 0)")
    End Sub

    ''' <summary>
    ''' Turns the IDataParameter values from CreateParameter into the DbParameter array that the
    ''' Execute methods take; Cast throws if any of them is not a DbParameter.
    ''' </summary>
    Private Function Parms(ParamArray parameters() As IDataParameter) As DbParameter()
        Return parameters.Cast(Of DbParameter).ToArray()
    End Function

    <Fact>
    Public Sub ExecuteNonQueryWithParametersCommits()
        ' Inserts row 3 with one parameter per column type, so that each DbType is written and
        ' then read back below.
        Dim count = db.ExecuteNonQuery(CommandType.Text, "INSERT INTO T_ITEM VALUES (@ID, @NAME, @PRICE, @SEEN, @FLAG)",
                                       Parms(db.CreateParameter("@ID", DbType.Int32, 3), db.CreateParameter("@NAME", DbType.AnsiString, "three"),
                                             db.CreateParameter("@PRICE", DbType.Double, 2.25), db.CreateParameter("@SEEN", DbType.DateTime, #12/16/2026 8:30:00 AM#),
                                             db.CreateParameter("@FLAG", DbType.Boolean, True)))
        ' ExecuteNonQuery returns the number of rows affected, and a single INSERT gives 1.
        Assert.Equal(1, count)
        Dim row = db.ExecuteRow(CommandType.Text, "SELECT * FROM T_ITEM WHERE ID = 3")
        Assert.Equal("three", row("NAME"))
        Assert.Equal(2.25, row("PRICE"))
        Assert.Equal(#12/16/2026 8:30:00 AM#, row("SEEN"))
        Assert.Equal(True, row("FLAG"))
        Assert.Equal("three", db.ExecuteScalar(CommandType.Text, "SELECT NAME FROM T_ITEM WHERE ID = @ID", Parms(db.CreateParameter("@ID", DbType.Int32, 3))))
    End Sub

    <Fact>
    Public Sub AFailingStatementRollsBack()
        ' The second INSERT repeats primary key 5, so the batch fails, and DB raises a plain
        ' Exception whose message starts with "DB Exception ".
        Dim ex = Assert.Throws(Of Exception)(Sub() db.ExecuteNonQuery(CommandType.Text, "INSERT INTO T_ITEM (ID, NAME) VALUES (5, 'five'); INSERT INTO T_ITEM (ID, NAME) VALUES (5, 'again')"))
        Assert.StartsWith("DB Exception ", ex.Message)
        ' A count of 0 shows that the first INSERT, which was valid on its own, was undone along
        ' with the failing one.
        Assert.Equal(0, CInt(db.ExecuteScalar(CommandType.Text, "SELECT COUNT(*) FROM T_ITEM WHERE ID = 5")))
    End Sub

    <Fact>
    Public Sub TablesDataSetsRowsAndReaders()
        Dim table = db.ExecuteTable(CommandType.Text, "SELECT * FROM T_ITEM ORDER BY ID")
        Assert.Equal(2, table.Rows.Count)
        ' The filled table types SEEN as Date rather than String.
        Assert.Equal(GetType(Date), table.Columns("SEEN").DataType)
        Assert.Equal(#12/1/2026 10:00:00 AM#, table.Rows(0)("SEEN"))
        ' A NULL column comes back as DBNull.Value, not Nothing.
        Assert.Equal(DBNull.Value, table.Rows(1)("PRICE"))

        ' Two statements in one command give two tables, in statement order.
        Dim data = db.ExecuteDataSet(CommandType.Text, "SELECT ID FROM T_ITEM; SELECT NAME FROM T_ITEM WHERE ID = 2")
        Assert.Equal(2, data.Tables.Count)
        Assert.Equal("two", data.Tables(1).Rows(0)("NAME"))

        ' ExecuteRow gives the first row when there are several, and Nothing when there are none.
        Assert.Equal(1, db.ExecuteRow(CommandType.Text, "SELECT ID FROM T_ITEM ORDER BY ID")("ID"))
        Assert.Null(db.ExecuteRow(CommandType.Text, "SELECT ID FROM T_ITEM WHERE ID = 99"))

        ' The same parameter array serves the reader and then ExecuteScalar, which shows it can be
        ' used again after the reader is disposed.
        Dim minimum = Parms(db.CreateParameter("@ID", DbType.Int32, 0))
        Using reader = db.ExecuteReader(CommandType.Text, "SELECT ID, NAME, SEEN FROM T_ITEM WHERE ID > @ID ORDER BY ID", minimum)
            Assert.True(reader.Read())
            Assert.Equal("varchar", reader.GetDataTypeName(1))
            Assert.Equal("one", reader.GetString(1))
            ' With True, ID2_AssignField packs SEEN as digits only (yyyyMMddHHmmss), while
            ' ID2_GetString gives it in yyyy-MM-dd HH:mm:ss form.
            Assert.Equal("20261201100000", RF.ID2_AssignField(reader, "SEEN", True))
            Assert.Equal("2026-12-01 10:00:00", RF.ID2_GetString(reader, "SEEN"))
            ' Only rows 1 and 2 pass ID > 0, so the next Read after this one gives False.
            Assert.True(reader.Read())
            Assert.False(reader.Read())
        End Using
        Assert.Equal(2, CInt(db.ExecuteScalar(CommandType.Text, "SELECT COUNT(*) FROM T_ITEM WHERE ID > @ID", minimum)))
    End Sub

    <Fact>
    Public Sub ExcuteAdapterWritesAddedChangedAndDeletedRows()
        ' Filling the table first lets the edits below be tracked as Modified, Deleted and Added
        ' row states for the adapter to write.
        Dim table = db.ExecuteTable(CommandType.Text, "SELECT * FROM T_ITEM ORDER BY ID")
        table.Rows(0)("NAME") = "uno"
        table.Rows(1).Delete()
        table.Rows.Add(7, "seven", 7.5, #12/24/2026#, False)
        ' ExcuteAdapter is given only a SELECT, and it writes each changed row back according to
        ' its state.
        db.ExcuteAdapter(table, "SELECT * FROM T_ITEM")
        Dim after = db.ExecuteTable(CommandType.Text, "SELECT ID, NAME FROM T_ITEM ORDER BY ID")
        ' Row 1 was renamed, row 2 deleted and row 7 added, so exactly "1 uno" and "7 seven"
        ' remain.
        Assert.Equal({"1 uno", "7 seven"}, after.Rows.Cast(Of DataRow).Select(Function(r) r("ID") & " " & r("NAME")))
    End Sub

    <Fact>
    Public Sub PrepareRewritesPlaceholdersAndRunsPrepared()
        ' The command is built with the placeholder form @{ID}; the test supplies the connection
        ' string and opens the connection itself, then closes it in Finally.
        Dim cmd = db.CreateCommand("SELECT NAME FROM T_ITEM WHERE ID = @{ID}")
        DB.AddParameter(cmd, "@{ID}", DbType.Int32)
        cmd.Connection.ConnectionString = db.GetConnectionString()
        cmd.Connection.Open()
        Try
            ' Prepare rewrites @{ID} into the brand's form, @ID for SQL Server, both in the text
            ' and in the parameter's name, as the lookup by "@ID" below relies on.
            DB.Prepare(cmd)
            Assert.Equal("SELECT NAME FROM T_ITEM WHERE ID = @ID", cmd.CommandText)
            ' The prepared command runs twice with only the value changed.
            cmd.Parameters("@ID").Value = 1
            Assert.Equal("one", cmd.ExecuteScalar())
            cmd.Parameters("@ID").Value = 2
            Assert.Equal("two", cmd.ExecuteScalar())
        Finally
            cmd.Connection.Close()
        End Try
    End Sub

    <Fact>
    Public Sub AnUnknownBrandRaises1007()
        ' DB's settings are shared, so the connection string and brand are put back in Finally.
        Dim saved = db.ConnectionString
        ' An empty ConnectionString makes GetConnectionString build a string from the brand, and
        ' that is where an unknown brand is caught.
        db.ConnectionString = ""
        ' CType does not range-check enums, so 9 gets through to DB as a brand it does not know.
        db.DBBrand = CType(9, DB.DatabaseBrand)
        Try
            Dim ex = Assert.ThrowsAny(Of Exception)(Sub() db.GetConnectionString())
            ' After the raise, Err.Number holds vbObjectError plus 1007.
            Assert.Equal(1007, Err.Number - vbObjectError)
            Assert.StartsWith("Invalid Database Brand specified in Ixletec.ini. Contact Support.  Database Brand: 9", ex.Message)
        Finally
            db.DBBrand = DB.DatabaseBrand.SQLSERVER
            db.ConnectionString = saved
        End Try
    End Sub
End Class
