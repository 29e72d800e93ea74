''' <summary>
''' Checks a RequestFlow start against the shipped INI and database: its settings, the events and
''' fields loaded in order, the collections' own enumerators, and the activation check, which leaves
''' the engine inactive with a set error message. Two tests empty ID_EVENT, or swap the fields view
''' for one with no rows, and then restart through StartError to expect 1002 and 1003. Each restores
''' the table or the saved view text in Finally, because later tests share that database. The INI
''' readers are checked for case-insensitive section names, missing keys, defaults (with a log line
''' when an integer can't be parsed), whole sections, and Nothing for a missing file.
''' </summary>
Public Class EngineTests
    <Fact>
    Public Sub StartLoadsSettingsEventsAndFieldsWithTheTrialCheckInForce()
        Dim engine = Fresh()
        Assert.Equal("127.0.0.1,11433", engine.DatabaseServer)
        Assert.Equal("LanviLix", engine.SqlDatabaseID)
        Assert.Equal("8", engine.ProductCode)
        Assert.Equal(1000, engine.CustomerID)
        Assert.Equal({0, 10, 20, 30}, engine.Events.Cast(Of RF_Event).Select(Function(e) CInt(e.EventID)))
        Assert.Equal(0, engine.Events.Item(1).EventID)
        Assert.Equal("Sent to Supplier", engine.Events.Item("20").EventDesc)
        Assert.Contains("REQUEST_NUMBER", engine.Fields.Cast(Of RF_Field).Select(Function(f) f.Field))
        Assert.Equal({0, 10, 20, 30}, Walked(engine.Events).Select(Function(e) CInt(CType(e, RF_Event).EventID)))
        Assert.Equal(engine.Fields.Cast(Of Object), Walked(engine.Fields))
        engine.SpecialCharacters.Add("~") : engine.StopWords.Add("the")
        Assert.Equal("~", CType(Walked(engine.SpecialCharacters).Single(), SpecialCharacter).SpecialCharacter)
        Assert.Equal("the", CType(Walked(engine.StopWords).Single(), StopWord).StopWord)
        Assert.False(engine.IxletecActive)
        Assert.Equal("The Activation Key is invalid or has expired.  Invalid Activation Key.", engine.LastErrorMessage)
    End Sub

    <Fact>
    Public Sub NoEventsRaises1002()
        Dim db As New DB : Dim started = RF
        db.ExecuteNonQuery(CommandType.Text, "CREATE TABLE EVENT_SAVE AS SELECT * FROM ID_EVENT; DELETE FROM ID_EVENT")
        Try
            Assert.Equal(1002, StartError().Item1)
        Finally
            db.ExecuteNonQuery(CommandType.Text, "INSERT INTO ID_EVENT SELECT * FROM EVENT_SAVE; DROP TABLE EVENT_SAVE")
        End Try
    End Sub

    <Fact>
    Public Sub NoFieldsRaises1003()
        Dim db As New DB : Dim started = RF
        Dim view = CStr(db.ExecuteScalar(CommandType.Text, "SELECT sql FROM sqlite_master WHERE name = 'IDV_REQUESTFLOW_FIELDS'"))
        db.ExecuteNonQuery(CommandType.Text, "DROP VIEW IDV_REQUESTFLOW_FIELDS; CREATE VIEW IDV_REQUESTFLOW_FIELDS AS SELECT 'X' AS COLUMN_NAME WHERE 1 = 0")
        Try
            Assert.Equal(1003, StartError().Item1)
        Finally
            db.ExecuteNonQuery(CommandType.Text, "DROP VIEW IDV_REQUESTFLOW_FIELDS; " & view)
        End Try
    End Sub

    <Fact>
    Public Sub IniReaders()
        Dim flow = RF
        Assert.Equal("1", flow.ID_PrivateProfileGetString("system settings", "DATABASEBRAND", IniPath))
        Assert.Equal("", flow.ID_PrivateProfileGetString("System Settings", "NoSuchKey", IniPath))
        Assert.Equal(1000, flow.ID_PrivateProfileGetInt("System Settings", "CustomerID", IniPath, 7))
        Assert.Equal(7, flow.ID_PrivateProfileGetInt("System Settings", "DefaultSupplier", IniPath, 7))
        Dim log = If(flow.Section = "", "Testing", flow.Section)
        Assert.Equal(7, flow.ID_PrivateProfileGetInt("System Settings", "ContactName", IniPath, 7))
        Assert.Contains("[System Settings]: ContactName=Interlibrary Loan Office could not be parsed to an Integer", LogText(log))
        Dim pairs = flow.ID_PrivateProfileGetSection(IniPath, "SMTP Notification")
        Assert.Equal("127.0.0.1", pairs("NotifyEmailHostName"))
        Assert.Equal("", pairs("NotifyEmailUid"))
        Assert.Null(flow.ID_PrivateProfileGetSection(IO.Path.Combine(Engine.Root, "Missing.INI"), "SMTP Notification"))
    End Sub
End Class
