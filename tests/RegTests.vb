''' <summary>
''' Round-trips values and subkeys through Reg under a new HKEY_CURRENT_USER key named by a fresh
''' GUID, so that runs never share a key. Reading a deleted value still succeeds but gives Nothing,
''' a second delete gives False, and a key that still has a subkey can't be deleted until the subkey
''' is gone. On a key that doesn't exist, reading, listing and deleting give False, and a failed
''' read leaves the ByRef value as it was.
''' </summary>
Public Class RegTests
    <Fact>
    Public Sub ValuesAndSubKeysUnderCurrentUser()
        Dim root = "Software\LanviLixTests\" & Guid.NewGuid().ToString("N")
        Dim value As Object = Nothing
        Dim names() As String = Nothing

        Assert.True(Reg.WriteValue(Reg.HKeyCurrentUser, root, "Name", "Value 1"))
        Assert.True(Reg.ReadValue(Reg.HKeyCurrentUser, root, "Name", value))
        Assert.Equal("Value 1", value)
        Assert.True(Reg.CreateSubKey(Reg.HKeyCurrentUser, root & "\child"))
        Assert.True(Reg.GetAllSubKeys(Reg.HKeyCurrentUser, root, names))
        Assert.Equal({"child"}, names)
        Assert.True(Reg.DeleteValue(Reg.HKeyCurrentUser, root, "Name"))
        Assert.True(Reg.ReadValue(Reg.HKeyCurrentUser, root, "Name", value))
        Assert.Null(value)
        Assert.False(Reg.DeleteValue(Reg.HKeyCurrentUser, root, "Name"))
        Assert.False(Reg.DeleteSubKey(Reg.HKeyCurrentUser, root))
        Assert.True(Reg.DeleteSubKey(Reg.HKeyCurrentUser, root & "\child"))
        Assert.True(Reg.DeleteSubKey(Reg.HKeyCurrentUser, root))
    End Sub

    <Fact>
    Public Sub AMissingKeyGivesFalse()
        Dim missing = "Software\LanviLixTests\missing-" & Guid.NewGuid().ToString("N")
        Dim value As Object = "kept"
        Dim names() As String = Nothing
        Assert.False(Reg.ReadValue(Reg.HKeyCurrentUser, missing, "Name", value))
        Assert.Equal("kept", value)
        Assert.False(Reg.GetAllSubKeys(Reg.HKeyCurrentUser, missing, names))
        Assert.False(Reg.DeleteValue(Reg.HKeyCurrentUser, missing, "Name"))
    End Sub
End Class
