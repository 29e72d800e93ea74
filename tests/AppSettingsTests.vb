''' <summary>
''' Checks that loading an INI section fills the flow's settings even when the call returns False on
''' the activation key, that a caller's section suffix and user win over the INI, and that
''' out-of-range values are replaced. The range checks append a [Rules Test] section to the INI text
''' before loading it.
''' </summary>
Public Class AppSettingsTests
    <Fact>
    Public Sub LoadAppSettingsReadsTheSectionAndTheTrialCheckSaysFalse()
        Dim flow = Fresh()
        ' False here comes from the activation key; the asserts below show the section's values
        ' were still read.
        Assert.False(flow.ID_LoadAppSettings("ILL Borrowing"))
        Assert.StartsWith("The Activation Key is invalid or has expired.", flow.LastErrorMessage)
        Assert.Equal("ILL Borrowing", flow.Section)
        Assert.Equal("SYSTEM", flow.AppLoginUserID)
        Assert.Equal("SYSTEM", flow.AppLoginPassword)
        Assert.Equal(2, flow.AppDisplayArea)
        Assert.Equal(5000, flow.MaxResult)
        Assert.Equal(-1, flow.WaitTime)
        Assert.Equal(IO.Path.Combine(flow.IxletecRoot, "temp") & "\", flow.TempDirectory)
        Assert.False(flow.DebugMode)
    End Sub

    <Fact>
    Public Sub AGivenUserWinsAndItsPasswordDefaultsToTheUser()
        Dim flow = Running.RF
        ' Section and suffix are trimmed and joined with " - "; with no password given, the user
        ' serves as both.
        flow.ID_LoadAppSettings(" ILL Borrowing ", " Branch ", "clerk")
        Assert.Equal("ILL Borrowing - Branch", flow.Section)
        Assert.Equal("clerk", flow.AppLoginUserID)
        Assert.Equal("clerk", flow.AppLoginPassword)
        ' A second load keeps the caller's user rather than the INI's.
        flow.ID_LoadApplicationSettings()
        Assert.Equal("clerk", flow.AppLoginUserID)
    End Sub

    <Fact>
    Public Sub SettingsOutsideTheirRangeFallBack()
        ' Display area 7 gives 0 while 9 below is kept; MaxResult 30001 and 0 both give 5000;
        ' WaitTime 90 is capped to 60 while -5 gives -1; the folder gains a trailing backslash.
        WithIni(Function(ini) ini & "[Rules Test]" & vbLf & "AppDisplayArea=7" & vbLf & "MaxResult=30001" & vbLf & "WaitTime=90" & vbLf & "TempDirectory=/tmp/rules" & vbLf & "DebugMode=Y" & vbLf,
                Sub()
                    Dim flow = Loaded("Rules Test")
                    Assert.Equal(0, flow.AppDisplayArea)
                    Assert.Equal(5000, flow.MaxResult)
                    Assert.Equal(60, flow.WaitTime)
                    Assert.Equal("/tmp/rules\", flow.TempDirectory)
                    Assert.True(flow.DebugMode)
                End Sub)
        WithIni(Function(ini) ini & "[Rules Test]" & vbLf & "AppDisplayArea=9" & vbLf & "MaxResult=0" & vbLf & "WaitTime=-5" & vbLf,
                Sub()
                    Dim flow = Loaded("Rules Test")
                    Assert.Equal(9, flow.AppDisplayArea)
                    Assert.Equal(5000, flow.MaxResult)
                    Assert.Equal(-1, flow.WaitTime)
                End Sub)
    End Sub
End Class
