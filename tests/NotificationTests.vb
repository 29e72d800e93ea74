''' <summary>
''' Sends notifications through ID_SendMailNotification and reads them back by subject from the test
''' SMTP server's Maildir. With only a body given, the sender, reply-to, recipient and copy come
''' from the INI for the loaded application, and the subject names that application. Arguments that
''' are passed replace these values, and an empty copy writes no Cc header. An attachment comes from
''' a file or from a string under the given name; the file is kept and no copy is left under temp. A
''' missing file, or a blanked host, sender or recipient setting, gives False with a matching
''' LastErrorMessage.
''' </summary>
Public Class NotificationTests
    Private Function TempFiles(ByVal flow As RequestFlow, ByVal name As String) As String()
        Dim folder = IO.Path.Combine(Engine.Root, "temp")
        Return If(IO.Directory.Exists(folder), IO.Directory.GetFiles(folder, name, IO.SearchOption.AllDirectories), {})
    End Function

    <Fact>
    Public Sub SendMailNotificationTakesItsDefaultsFromTheIni()
        Dim flow = Loaded("Notify Test")
        Assert.True(flow.ID_SendMailNotification("Notification body"), flow.LastErrorMessage)
        Dim msg = One("Message from: Notify Test")
        Assert.Contains("From: requestflow@example.org", msg)
        Assert.Contains("Reply-To: ill-office@example.org", msg)
        Assert.Contains("To: staff@example.org", msg)
        Assert.Contains("Cc: supervisor@example.org", msg)
    End Sub

    <Fact>
    Public Sub AttachmentsFromAFileAndFromAString()
        Dim flow = Loaded()
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".txt")
        IO.File.WriteAllText(file, "file attachment")
        Assert.True(flow.ID_SendMailNotification("x", "a@example.org", "", "notify-file", "me@example.org", file, "", "copy.txt"), flow.LastErrorMessage)
        Dim msg = One("notify-file")
        Assert.Contains("From: me@example.org", msg)
        Assert.Contains("Reply-To: ill-office@example.org", msg)
        Assert.DoesNotContain("Cc:", msg)
        Assert.Contains("filename=copy.txt", msg)
        Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("file attachment")), msg)
        Assert.True(IO.File.Exists(file))
        Assert.Empty(TempFiles(flow, "copy.txt"))

        Assert.True(flow.ID_SendMailNotification("x", "a@example.org", "", "notify-string", "", "", "string attachment", "note.txt"), flow.LastErrorMessage)
        Assert.Contains("filename=note.txt", One("notify-string"))
        Assert.Empty(TempFiles(flow, "note.txt"))
    End Sub

    <Fact>
    Public Sub MissingSettingsAndAttachmentsGiveFalse()
        Dim flow = Loaded()
        Assert.False(flow.ID_SendMailNotification("x", "a@example.org", "", "notify-missing", "", "/no/such/file.txt"))
        Assert.Equal("Notification Failed: Attachment file not found.", flow.LastErrorMessage)
        For Each setting In {"NotifyEmailHostName=127.0.0.1|Host Name", "NotifyEmailSender=requestflow@example.org|Sender Address", "NotifyEmailRecipient=staff@example.org|Recipient Address"}
            Dim parts = setting.Split("|"c)
            WithIni(Function(ini) ini.Replace(parts(0), parts(0).Split("="c)(0) & "="),
                    Sub()
                        Assert.False(flow.ID_SendMailNotification("x"))
                        Assert.Equal("Notification Failed: " & parts(1) & " not configured.", flow.LastErrorMessage)
                    End Sub)
        Next
        Assert.Empty(Find("notify-missing"))
    End Sub
End Class
