''' <summary>
''' DB's settings are Shared: each test here puts back what it changed.
''' </summary>
Public Class DBTests
    Implements IDisposable

    Private ReadOnly db As New DB
    ''' <summary>
    ''' Every setting the tests change, kept in the order that Dispose reads them back by index.
    ''' </summary>
    Private ReadOnly saved As Object()

    Public Sub New()
        saved = {db.DBBrand, db.DBPath, db.DBServer, db.DBID, db.DBUserID, db.DBUserPass, db.DBSource, db.ConnectionString}
        ' Clearing ConnectionString makes GetConnectionString build the string from the brand and
        ' the short values set next, so each part is easy to spot.
        db.ConnectionString = ""
        db.DBServer = "srv" : db.DBID = "cat" : db.DBUserID = "usr" : db.DBUserPass = "pwd" : db.DBSource = "dsn"
    End Sub

    ''' <summary>
    ''' xUnit calls Dispose after each test, so the shared settings are back in place before the
    ''' next test runs.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        db.DBBrand = saved(0) : db.DBPath = saved(1) : db.DBServer = saved(2) : db.DBID = saved(3)
        db.DBUserID = saved(4) : db.DBUserPass = saved(5) : db.DBSource = saved(6) : db.ConnectionString = saved(7)
    End Sub

    <Fact>
    Public Sub ConnectionStringForEachBrand()
        db.DBBrand = DB.DatabaseBrand.SQLSERVER
        ' The brands lay out the same fields differently: ORACLE takes its Data Source from
        ' DBSource, ORACLEB takes it from DBID, and SQLBASE adds a Provider in front of the SQL
        ' Server form.
        Assert.Equal("server=srv;Initial Catalog=cat;User ID=usr;Password=pwd", db.GetConnectionString())
        db.DBBrand = DB.DatabaseBrand.ORACLE
        Assert.Equal("Provider=MSDASQL.1;Data Source=dsn;User ID=usr;Password=pwd;Persist Security Info=False", db.GetConnectionString())
        db.DBBrand = DB.DatabaseBrand.SQLBASE
        Assert.Equal("Provider=SQLBaseOLEDB;server=srv;Initial Catalog=cat;User ID=usr;Password=pwd;Persist Security Info=False", db.GetConnectionString())
        db.DBBrand = DB.DatabaseBrand.ORACLEB
        Assert.Equal("Provider=MSDAORA.1;Data Source=cat;User ID=usr;Password=pwd;Persist Security Info=False", db.GetConnectionString())
    End Sub

    <Fact>
    Public Sub AccessKeepsDBPathOnEachCall()
        db.DBBrand = DB.DatabaseBrand.ACCESS
        db.DBPath = "C:\data\app.mdb"
        ' A second call returns the same string, which shows that building it neither changes nor
        ' uses up DBPath.
        Assert.Equal("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=C:\data\app.mdb", db.GetConnectionString())
        Assert.Equal("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=C:\data\app.mdb", db.GetConnectionString())
        Assert.Equal("C:\data\app.mdb", db.DBPath)
    End Sub

    <Fact>
    Public Sub AnExplicitConnectionStringWins()
        db.DBBrand = DB.DatabaseBrand.ACCESS
        db.DBPath = "C:\data\app.mdb"
        ' A non-empty ConnectionString is returned as it is, whatever the brand and path.
        db.ConnectionString = "server=elsewhere"
        Assert.Equal("server=elsewhere", db.GetConnectionString())
        Assert.Equal("C:\data\app.mdb", db.DBPath)
    End Sub

    <Fact>
    Public Sub ParmRewritesPlaceholdersForTheBrand()
        db.DBBrand = DB.DatabaseBrand.SQLSERVER
        ' Parm rewrites the placeholder @{ID} for the current brand: @ID for SQLSERVER and a bare
        ' ID for SQLBASE.
        Assert.Equal("@ID", DB.Parm("@{ID}"))
        db.DBBrand = DB.DatabaseBrand.SQLBASE
        Assert.Equal("ID", DB.Parm("@{ID}"))
    End Sub
End Class
