''' <summary>
''' Queue loads the default application afresh and calls ID_TerminateApp(-1) before each search.
''' ID_SearchQueue returns the record count and makes the first record current, so its values show
''' in EventID, RequestNumber and the other properties. RequestNumber raises 1016 when set while
''' records are loaded, but can be set once a search finds none. WhereClause, OrderByClause and
''' MaxResult (set through an INI edit) narrow and order the results. An inactive system event 0
''' makes the search raise 1005; the test restores it and checks that searching works again, since
''' the database is shared.
''' </summary>
Public Class SearchQueueTests
    Private Function Queue() As RequestFlow
        Dim flow = Loaded()
        flow.ID_TerminateApp(-1)
        Return flow
    End Function

    <Fact>
    Public Sub SearchQueueLoadsTheApplicationsRequests()
        Dim flow = Queue()
        Assert.Equal(3, flow.ID_SearchQueue())
        Assert.Equal({"R-1001", "R-1002", "R-1003"}, flow.QueueRecords.Cast(Of QueueRecord).Select(Function(q) q.RequestNumber))
        Walked(flow.QueueRecords) ' walked twice: Reset starts the walk again
        Assert.Equal({"R-1001", "R-1002", "R-1003"}, Walked(flow.QueueRecords).Select(Function(q) CType(q, QueueRecord).RequestNumber))
        Assert.Equal(20, flow.EventID)
        Assert.Equal("BORROW", flow.QueueType)
        Assert.Equal("SENT", flow.RequestStatus)
        Assert.Equal("R-1001", flow.RequestNumber)
        Assert.Equal("LOAN", flow.RequestType)
        Assert.Equal("", flow.ExceptionCode)
        Assert.Equal("Sent to Supplier", flow.EventDesc)
        Assert.Equal(3, flow.QueueCount)
        Assert.False(flow.QueueEOF)
        Assert.Equal(#12/1/2026 9:30:00 AM#, flow.QueueRecords.Cast(Of QueueRecord).First().SupplierDateSent.Value)
        Assert.ThrowsAny(Of Exception)(Sub() flow.RequestNumber = "R-9")
        Assert.Equal(1016, Err.Number - vbObjectError)
    End Sub

    <Fact>
    Public Sub WhereAndOrderByClausesAndMaxResultApply()
        WithIni(Function(ini) ini.Replace("MaxResult=" & vbLf, "MaxResult=1" & vbLf).Replace("MaxResult=" & vbCrLf, "MaxResult=1" & vbCrLf),
                Sub()
                    Dim flow = Queue()
                    flow.WhereClause = "REQUEST_TYPE = 'LOAN'"
                    flow.OrderByClause = "REQUEST_NUMBER DESC"
                    Assert.Equal(1, flow.ID_SearchQueue())
                    Assert.Equal("R-1003", flow.RequestNumber)
                    Assert.Equal("LAT", flow.ExceptionCode)
                    Assert.Equal("Received", flow.EventDesc)
                End Sub)
    End Sub

    <Fact>
    Public Sub NoRecordsClearTheQueue()
        Dim flow = Queue()
        flow.ID_SearchQueue()
        flow.WhereClause = "1 = 0"
        Assert.Equal(0, flow.ID_SearchQueue())
        Assert.Equal("", flow.RequestNumber)
        Assert.Equal(0, flow.EventID)
        Assert.Equal(0, flow.QueueCount)
        Assert.True(flow.QueueEOF)
        flow.RequestNumber = "R-9"
        Assert.Equal("R-9", flow.RequestNumber)
    End Sub

    <Fact>
    Public Sub AnInactiveSystemEventRaises1005()
        Dim flow = Queue()
        Sql("UPDATE ID_EVENT SET EVENT_TYPE = 0 WHERE EVENT_ID = 0")
        Try
            Assert.ThrowsAny(Of Exception)(Sub() flow.ID_SearchQueue())
            Assert.Equal(1005, Err.Number - vbObjectError)
        Finally
            Sql("UPDATE ID_EVENT SET EVENT_TYPE = 1 WHERE EVENT_ID = 0")
        End Try
        Assert.Equal(3, flow.ID_SearchQueue())
    End Sub
End Class
