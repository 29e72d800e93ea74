''' <summary>
''' Exercises RequestFlow's string and date helpers on the running engine. Encoding with a second
''' argument gives different text that decodes back with the same argument. Problem-character
''' removal trims, collapses spaces and turns quotes into doubled apostrophes, and it can instead
''' drop the quotes or all spaces. Dates are formatted per brand; with SystemTimeZoneBias at 480,
''' 1:02:03 PM comes out as 10:02:03 AM. That test clears the bias and reloads inside the action, so
''' the shared engine stops adjusting before WithIni restores the file.
''' </summary>
Public Class FormattingTests
    <Fact>
    Public Sub EncodeAndDecodeRoundTrip()
        Dim flow = Running.RF
        Dim eighteen = "ABCDEFGHIJKLMNOPQR"
        Dim encoded = flow.ID_EncodeString(eighteen)
        Assert.NotEqual(eighteen, encoded)
        Assert.Equal(eighteen, flow.ID_DecodeString(encoded))
        Dim other = flow.ID_EncodeString("Password1", 42)
        Assert.NotEqual(flow.ID_EncodeString("Password1"), other)
        Assert.Equal("Password1", flow.ID_DecodeString(other, 42))
    End Sub

    <Fact>
    Public Sub ErrorMessages()
        Dim flow = Running.RF
        Assert.Equal("Invalid Application UserID or Password.  User ID: X", flow.ID_IxletecErrorMessage(1012, "User ID: X"))
        Assert.Equal("Unknown Error", flow.ID_IxletecErrorMessage(4242))
    End Sub

    <Fact>
    Public Sub RemoveProblemCharacters()
        Dim flow = Running.RF
        Assert.Equal("He said ''hi''", flow.ID_RemoveProblemCharacters("  He  said   ""hi´  "))
        Assert.Equal("He said hi", flow.ID_RemoveProblemCharacters("He said ""hi'", True))
        Assert.Equal("Hesaid''hi''", flow.ID_RemoveProblemCharacters("He said ""hi""", False, True))
        Assert.Equal("", flow.ID_RemoveProblemCharacters("   "))
    End Sub

    <Fact>
    Public Sub DateToInsUpdFormatForEachBrand()
        Dim flow = Running.RF
        Dim d = #12/16/2026 1:02:03 PM#
        Assert.Equal("'12/16/2026 01:02:03 PM'", flow.ID_DateToInsUpdFormat(d, DB.DatabaseBrand.SQLSERVER))
        Assert.Equal("to_date('12/16/2026 01:02:03 PM','MM-DD-YYYY HH:MI:SS PM')", flow.ID_DateToInsUpdFormat(d, DB.DatabaseBrand.ORACLE))
        Assert.Equal("#12/16/2026 01:02:03 PM#", flow.ID_DateToInsUpdFormat(d, DB.DatabaseBrand.ACCESS))
    End Sub

    <Fact>
    Public Sub DateToInsUpdFormatAdjustsBySystemTimeZoneBias()
        ' a Pacific server (bias 480) with no daylight bias, seen from New York (tests/run sets TZ)
        WithIni(Function(ini) ini.Replace("SystemTimeZoneBias=", "SystemTimeZoneBias=480").Replace("SystemDayLightBias=", "SystemDayLightBias=0"),
                Sub()
                    Dim flow = Running.RF
                    flow.ID_LoadIxletecINISettings()
                    Try
                        Assert.True(flow.AdjustByTimeZone)
                        Assert.Equal(480, flow.SystemTimeZoneBias)
                        Assert.Equal("'12/16/2026 10:02:03 AM'", flow.ID_DateToInsUpdFormat(#12/16/2026 1:02:03 PM#, DB.DatabaseBrand.SQLSERVER))
                        Assert.Equal("'12/16/2026 12:00:00 AM'", flow.ID_DateToInsUpdFormat(#12/16/2026#, DB.DatabaseBrand.SQLSERVER))
                    Finally
                        IO.File.WriteAllText(IniPath, IO.File.ReadAllText(IniPath).Replace("SystemTimeZoneBias=480", "SystemTimeZoneBias="))
                        flow.ID_LoadIxletecINISettings()
                    End Try
                    Assert.False(flow.AdjustByTimeZone)
                End Sub)
    End Sub

    <Fact>
    Public Sub TimeZoneFunctions()
        Dim flow = Running.RF
        ' tests/run sets TZ=America/New_York: standard time from December to February, daylight time from April to October
        If Date.Now.Month = 12 Or Date.Now.Month <= 2 Then Assert.False(flow.ID_IsDST())
        If Date.Now.Month >= 4 And Date.Now.Month <= 10 Then Assert.True(flow.ID_IsDST())
        Dim bias As Integer, name As String = Nothing
        Assert.True(flow.ID_GetTimeZoneInformation(bias, name))
        Assert.Equal(-300, bias)
        Assert.Equal(TimeZoneInfo.Local.StandardName, name)
        Assert.Equal(#12/16/2026 6:02:03 PM#, flow.ID_GetUTCDateTime(#12/16/2026 1:02:03 PM#))
    End Sub
End Class
