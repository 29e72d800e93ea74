''' <summary>
''' Checks the audit calls against the ID_AUDIT table by reading rows back and counting them. Valid
''' calls must store trimmed, shortened or NULL values. Invalid arguments must give False, or an
''' exception from AddAuditRecord, and add no row. A table renamed away for the span of one call
''' must give False too.
''' </summary>
Public Class AuditTests
    Private Function Count() As Integer
        Return CInt(Scalar("SELECT COUNT(*) FROM ID_AUDIT"))
    End Function

    <Fact>
    Public Sub AuditRecordsAreWritten()
        Dim flow = Loaded()
        Dim before = Now.AddSeconds(-1)
        ' Spaces around the request number and after the user and note are dropped, and the
        ' four-letter exception code is cut to its first three letters.
        Assert.True(flow.ID_AddAuditRecord(" R-1001 ", "B", "S", "SYSTEM  ", "LATE", "It's noted  "))
        Dim row = New DB().ExecuteRow(CommandType.Text, "SELECT * FROM ID_AUDIT WHERE NOTE = 'It''s noted'")
        Assert.Equal("R-1001", row("REQUEST_NUMBER"))
        Assert.InRange(CDate(row("TIME_STAMP")), before, Now.AddSeconds(1))
        Assert.Equal("B", row("STAT_LOCATION"))
        Assert.Equal("LAT", row("EXCEPTION_CODE"))
        Assert.Equal("SYSTEM", row("ACCESS_USER"))

        ' An empty location and a missing note are stored as NULL; the code "LA " comes back
        ' space-padded, hence RTrim.
        flow.AddAuditRecord("R-1002", "", "", "SYSTEM  ", "LA ")
        row = New DB().ExecuteRow(CommandType.Text, "SELECT * FROM ID_AUDIT WHERE REQUEST_NUMBER = 'R-1002'")
        Assert.Equal(DBNull.Value, row("STAT_LOCATION"))
        Assert.Equal(DBNull.Value, row("NOTE"))
        Assert.Equal("LA", RTrim(row("EXCEPTION_CODE"))) ' a char(3) column
    End Sub

    <Fact>
    Public Sub InvalidAuditRecordsGiveFalseAndNoRow()
        Dim flow = Loaded()
        Dim rows = Count()
        Assert.False(flow.ID_AddAuditRecord("  ", "B", "S", "SYSTEM"))
        Assert.False(flow.ID_AddAuditRecord("R-1001", "BB", "S", "SYSTEM"))
        Assert.False(flow.ID_AddAuditRecord("R-1001", "B", "SS", "SYSTEM"))
        Assert.False(flow.ID_AddAuditRecord("R-1001", "B", "S", ""))
        Assert.ThrowsAny(Of Exception)(Sub() flow.AddAuditRecord("", "B", "S", "SYSTEM"))
        Assert.Equal(rows, Count())

        ' With the table renamed, the insert fails and the call must give False; Finally restores
        ' the name for the calls below and for other tests.
        Sql("ALTER TABLE ID_AUDIT RENAME TO ID_AUDIT_SAVE")
        Try
            Assert.False(flow.ID_AddAuditRecord("R-1003", "B", "S", "SYSTEM"))
        Finally
            Sql("ALTER TABLE ID_AUDIT_SAVE RENAME TO ID_AUDIT")
        End Try
        Assert.True(flow.ID_AddAuditRecord("R-1004", "B", "S", "SYSTEM"))
        Assert.Equal({"R-1004"}, New DB().ExecuteTable(CommandType.Text, "SELECT REQUEST_NUMBER FROM ID_AUDIT WHERE REQUEST_NUMBER IN ('R-1003', 'R-1004')").Rows.Cast(Of DataRow).Select(Function(r) r(0)))
    End Sub
End Class
