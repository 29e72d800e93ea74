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
        Assert.Equal("'12/16/2026 01:02:03 PM'", flow.ID_DateToInsUpdFormat(d, DB.DatabaseBrand.SQLBASE))
        Assert.Equal("to_date('12/16/2026 01:02:03 PM','MM-DD-YYYY HH:MI:SS PM')", flow.ID_DateToInsUpdFormat(d, DB.DatabaseBrand.ORACLE))
        Assert.Equal("to_date('12/16/2026 01:02:03 PM','MM-DD-YYYY HH:MI:SS PM')", flow.ID_DateToInsUpdFormat(d, DB.DatabaseBrand.ORACLEB))
        Assert.Equal("#12/16/2026 01:02:03 PM#", flow.ID_DateToInsUpdFormat(d, DB.DatabaseBrand.ACCESS))
    End Sub

    <Fact>
    Public Sub DateToInsUpdFormatAdjustsBySystemTimeZoneBias()
        WithIni(Function(ini) ini.Replace("SystemTimeZoneBias=", "SystemTimeZoneBias=300").Replace("SystemDayLightBias=", "SystemDayLightBias=-60"),
                Sub()
                    Dim flow = Running.RF
                    flow.ID_LoadIxletecINISettings()
                    Try
                        Assert.True(flow.AdjustByTimeZone)
                        Dim bias = If(flow.ID_IsDST(), 240, 300)
                        Assert.Equal(bias, flow.SystemTimeZoneBias)
                        Dim d = #12/16/2026 1:02:03 PM#
                        Dim expected = TimeZoneInfo.ConvertTimeToUtc(d).AddMinutes(-bias)
                        Assert.Equal("'" & expected.ToString("MM/dd/yyyy hh:mm:ss tt") & "'", flow.ID_DateToInsUpdFormat(d, DB.DatabaseBrand.SQLSERVER))
                        Assert.Equal("'12/16/2026 12:00:00 AM'", flow.ID_DateToInsUpdFormat(#12/16/2026#, DB.DatabaseBrand.SQLSERVER))
                    Finally
                        IO.File.WriteAllText(IniPath, IO.File.ReadAllText(IniPath).Replace("SystemTimeZoneBias=300", "SystemTimeZoneBias="))
                        flow.ID_LoadIxletecINISettings()
                    End Try
                    Assert.False(flow.AdjustByTimeZone)
                End Sub)
    End Sub

    <Fact>
    Public Sub TimeZoneFunctions()
        Dim flow = Running.RF
        Assert.Equal(Date.Now.IsDaylightSavingTime(), flow.ID_IsDST())
        Dim bias As Integer, name As String = Nothing
        Assert.True(flow.ID_GetTimeZoneInformation(bias, name))
        Assert.Equal(CInt(TimeZoneInfo.Local.BaseUtcOffset.TotalMinutes), bias)
        Assert.Equal(TimeZoneInfo.Local.StandardName, name)
        Dim local = #12/16/2026 1:02:03 PM#
        Assert.Equal(local.ToUniversalTime(), flow.ID_GetUTCDateTime(local))
    End Sub
End Class
