''' <summary>
''' Checks ID_TerminateApp, which returns True when the loaded application must stop and False when
''' it may run. Rows inserted into ID_APPLICATION cover OUT and ONCEIN login status. An unknown user
''' raises error 1012. An unknown application falls back to the System row and raises 1011 once that
''' row is removed. Finally blocks restore the table.
''' </summary>
Public Class TerminateAppTests
    <Fact>
    Public Sub AConfiguredApplicationWithAValidUserMayRun()
        Dim flow = Loaded()
        Assert.False(flow.ID_TerminateApp(-1))
        Assert.Equal(1, flow.ApplicationID)
        Assert.False(flow.SoloApp)
        Assert.True(flow.ID_TerminateApp(0))
    End Sub

    <Fact>
    Public Sub LoginStatusOutStopsItAndOnceIsWrittenBack()
        ' Row 5 is OUT, so it stops. Row 6 is ONCEIN: the first call stops it and rewrites the
        ' status to IN, so the repeated call lets it run.
        Sql("INSERT INTO ID_APPLICATION VALUES (5, 'Closed App', NULL, 'OUT', 'N'); INSERT INTO ID_APPLICATION VALUES (6, 'Once App', NULL, 'ONCEIN', 'N')")
        Try
            Assert.True(Loaded("Closed App").ID_TerminateApp(-1))
            Assert.True(Loaded("Once App").ID_TerminateApp(5))
            Assert.Equal("IN", Scalar("SELECT LOGIN_STATUS FROM ID_APPLICATION WHERE APPLICATION_ID = 6"))
            Assert.False(Loaded("Once App").ID_TerminateApp(5))
        Finally
            Sql("DELETE FROM ID_APPLICATION WHERE APPLICATION_ID IN (5, 6)")
        End Try
    End Sub

    <Fact>
    Public Sub AnUnknownUserRaises1012()
        Dim flow = Loaded()
        flow.AppLoginUserID = "nobody"
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() flow.ID_TerminateApp(-1))
        ' Err.Number holds vbObjectError plus the custom code, so subtracting recovers 1012.
        Assert.Equal(1012, Err.Number - vbObjectError)
        Assert.Equal("Invalid Application UserID or Password.  User ID: nobody", ex.Message)
    End Sub

    <Fact>
    Public Sub AMissingApplicationFallsBackToSystemThenRaises1011()
        Dim flow = Loaded("Unknown App")
        Assert.False(flow.ID_TerminateApp(-1))
        Assert.Equal(0, flow.ApplicationID)
        Assert.True(flow.SoloApp)
        Sql("DELETE FROM ID_APPLICATION WHERE APPLICATION = 'System'")
        Try
            Assert.ThrowsAny(Of Exception)(Sub() flow.ID_TerminateApp(-1))
            Assert.Equal(1011, Err.Number - vbObjectError)
        Finally
            Sql("INSERT INTO ID_APPLICATION VALUES (0, 'System', NULL, 'IN', 'Y')")
        End Try
    End Sub
End Class
