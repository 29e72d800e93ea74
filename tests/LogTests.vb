''' <summary>
''' Writes entries through ID_WriteLogEntry into the log of the application that Loaded made
''' current, after LogFor deletes that log and its .old file so each test reads only its own lines.
''' Type L starts a line with the time and adds the second message indented by 25 spaces, while S
''' writes only the indented line. C adds an 80-character version line, and once the log grows past
''' its size it is moved to .old, leaving the current log empty.
''' </summary>
Public Class LogTests
    Private Function LogFor(ByVal application As String) As String
        Dim flow = Loaded(application)
        For Each ending In {".log", ".old"}
            IO.File.Delete(IO.Path.Combine(Engine.Root, "Logs", application & ending))
        Next
        Return application
    End Function

    <Fact>
    Public Sub WriteLogEntryWritesLinesToTheSectionsLog()
        Dim log = LogFor("Log Test")
        Assert.True(Running.RF.ID_WriteLogEntry("long line", "second message", "L"))
        Assert.True(Running.RF.ID_WriteLogEntry("short line", "", "S"))
        Dim lines = LogText(log).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d [AP]M  \* long line$", lines(0))
        Assert.Equal(Space(25) & "* second message", lines(1))
        Assert.Equal(Space(25) & "* short line", lines(2))
    End Sub

    <Fact>
    Public Sub CAddsTheVersionAndMovesTheLogPastItsSize()
        Dim log = LogFor("Log Close Test")
        Dim oldPath = IO.Path.Combine(Engine.Root, "Logs", log & ".old")
        Running.RF.ID_WriteLogEntry("closing", "", "C")
        Dim version = LogText(log).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)(1)
        Assert.Matches("^\*\*\*\* Version: \d+\.\d+\.\d+ \*+$", version)
        Assert.Equal(80, version.Length)
        Assert.False(IO.File.Exists(oldPath))
        Running.RF.ID_WriteLogEntry(New String("x"c, 100000), "", "C")
        Assert.Equal("", LogText(log))
        Assert.Contains(version, IO.File.ReadAllText(oldPath))
    End Sub
End Class
