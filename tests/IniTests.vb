Public Class IniTests
    <Fact>
    Public Sub AFolderWithoutIxletecIniRaises1000()
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
        IO.Directory.CreateDirectory(folder)
        Dim failure = StartError(folder)
        Assert.Equal(1000, failure.Item1)
        Assert.Contains("Looking in directory: " & IO.Path.Combine(folder, "Ixletec.INI"), failure.Item2)
    End Sub

    <Fact>
    Public Sub TheShippedSettingsReachDB()
        Dim failure = StartError()
        Dim text = If(failure.Item1 = 0, New DB().ConnectionString, failure.Item2)
        Assert.True(failure.Item1 = 0 Or failure.Item1 = 1008, failure.Item2)
        Assert.Contains("server=127.0.0.1,11433;Initial Catalog=LanviLix;User ID=lanvilix;", text)
    End Sub
End Class
