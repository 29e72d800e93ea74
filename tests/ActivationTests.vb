''' <summary>Serial numbers and the refusals of the activation-key functions. No activation key is made.</summary>
Public Class ActivationTests
    <Fact>
    Public Sub GeneratedSerialNumbersValidate()
        Dim flow = Running.RF
        Dim serial = flow.ID_GenerateSerialNumber("12345", "8")
        ' The serial for ("12345", "8") is pinned; changing one digit of it (34 to 35), or
        ' checking it against "7" instead of "8", must fail.
        Assert.Equal("RI4R8E-2L51A-34IS", serial)
        Assert.True(flow.ID_ValidateSerialNumber(serial))
        Assert.False(flow.ID_ValidateSerialNumber("RI4R8E-2L51A-35IS"))
        Assert.False(flow.ID_ValidateSerialNumber(serial, "7"))
    End Sub

    <Fact>
    Public Sub ParseActivationKeyRefusesBadKeys()
        Dim flow = Running.RF
        Dim serial As String = "unchanged"
        Assert.False(flow.ID_ParseActivationKey("12345", serial))
        Assert.Equal("Invalid Activation Key.", flow.LastErrorMessage)
        ' A longer all-digit key gets a different refusal, one that names the serial part read
        ' from it.
        Assert.False(flow.ID_ParseActivationKey("000000000000000001", serial))
        Assert.Equal("The Activation Key is invalid.  Invalid Serial Number portion: RI0R0E-0L01A-00IS", flow.LastErrorMessage)
        ' A refused key leaves the ByRef serial as it was.
        Assert.Equal("unchanged", serial)
    End Sub

    <Fact>
    Public Sub GenerateActivationKeyRefusesABadSerialOrAPastDate()
        Dim flow = Running.RF
        Assert.Equal("", flow.ID_GenerateActivationKey("RI4R8E-2L51A-35IS", Today.AddYears(1)))
        Assert.Equal("Invalid Serial Number", flow.LastErrorMessage)
        ' A valid serial with yesterday's date is refused for the date alone.
        Assert.Equal("", flow.ID_GenerateActivationKey("RI4R8E-2L51A-34IS", Today.AddDays(-1)))
        Assert.Equal("The Active To Date is in the past.", flow.LastErrorMessage)
    End Sub
End Class
