''' <summary>
''' Checks that the object created from the IxletecIntl.VB6RRF ProgID logs to the loaded
''' application's file, indented 25 spaces, and encodes strings exactly as the flow does.
''' </summary>
Public Class VB6RRFTests
    <Fact>
    Public Sub MembersReachRequestFlowThroughTheProgId()
        Dim flow = Loaded("VB6 Test")
        Dim rrf = CreateObject("IxletecIntl.VB6RRF")
        IO.File.Delete(IO.Path.Combine(Engine.Root, "Logs", "VB6 Test.log"))
        Assert.True(rrf.ID_WriteLogEntry("from VB6", "", "S"))
        Assert.Equal(Space(25) & "* from VB6", LogText("VB6 Test").TrimEnd())
        Assert.Equal(flow.ID_EncodeString("secret"), rrf.ID_EncodeString("secret"))
        Assert.Equal("secret", rrf.ID_DecodeString(rrf.ID_EncodeString("secret")))
    End Sub
End Class
