''' <summary>
''' Sends Email messages to the test command's SMTP server and reads them back from its Maildir
''' through Find and One. Each test uses its own subject so that it sees only its own message. An
''' unparsable recipient must throw and leave nothing delivered.
''' </summary>
Public Class EmailTests
    Private Function NewEmail(ByVal subject As String) As Email
        Return New Email With {.Host = "127.0.0.1", .Port = Mail.Port, .Sender = "from@example.org",
                               .Recipient = "to@example.org", .Subject = subject}
    End Function

    <Fact>
    Public Sub SendEmailDeliversOneMessage()
        NewEmail("email-send").SendEmail("Plain text")
        Dim msg = One("email-send")
        Assert.Contains("From: from@example.org", msg)
        Assert.Contains("To: to@example.org", msg)
    End Sub

    <Fact>
    Public Sub AnInvalidAddressThrows()
        Dim email = NewEmail("email-invalid")
        email.Recipient = "not an address"
        Assert.Throws(Of Exception)(Sub() email.SendEmail("x"))
        Assert.Empty(Find("email-invalid"))
    End Sub
End Class
