Public Class AuditTests
    Private Function Count() As Integer
        Return CInt(Scalar("SELECT COUNT(*) FROM ID_AUDIT"))
    End Function

    <Fact>
    Public Sub AuditRecordsAreWritten()
        Dim flow = Loaded()
        Dim before = Now.AddSeconds(-1)
        Assert.True(flow.ID_AddAuditRecord(" R-1001 ", "B", "S", "SYSTEM", "LATE", "It's noted"))
        Dim row = New DB().ExecuteRow(CommandType.Text, "SELECT * FROM ID_AUDIT WHERE NOTE = 'It''s noted'")
        Assert.Equal("R-1001", row("REQUEST_NUMBER"))
        Assert.InRange(CDate(row("TIME_STAMP")), before, Now.AddSeconds(1))
        Assert.Equal("B", row("STAT_LOCATION"))
        Assert.Equal("LAT", row("EXCEPTION_CODE"))

        flow.AddAuditRecord("R-1002", "", "", "SYSTEM")
        row = New DB().ExecuteRow(CommandType.Text, "SELECT * FROM ID_AUDIT WHERE REQUEST_NUMBER = 'R-1002'")
        Assert.Equal(DBNull.Value, row("STAT_LOCATION"))
        Assert.Equal(DBNull.Value, row("NOTE"))
    End Sub

    <Fact>
    Public Sub InvalidAuditRecordsGiveFalseAndNoRow()
        Dim flow = Loaded()
        Dim rows = Count()
        Assert.False(flow.ID_AddAuditRecord("  ", "B", "S", "SYSTEM"))
        Assert.False(flow.ID_AddAuditRecord("R-1001", "BB", "S", "SYSTEM"))
        Assert.False(flow.ID_AddAuditRecord("R-1001", "B", "SS", "SYSTEM"))
        Assert.False(flow.ID_AddAuditRecord("R-1001", "B", "S", ""))
        flow.AddAuditRecord("", "B", "S", "SYSTEM")
        Assert.Equal(rows, Count())
    End Sub
End Class
