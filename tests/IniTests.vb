''' <summary>
''' Starting the engine in a new, empty temp folder must fail with 1000, and the message must name
''' the full INI path that was looked for.
''' </summary>
Public Class IniTests
    <Fact>
    Public Sub AFolderWithoutIxletecIniRaises1000()
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
        IO.Directory.CreateDirectory(folder)
        Dim failure = StartError(folder)
        Assert.Equal(1000, failure.Item1)
        Assert.Contains("Looking in directory: " & IO.Path.Combine(folder, "Ixletec.INI"), failure.Item2)
    End Sub
End Class
