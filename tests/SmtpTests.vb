''' <summary>
''' Exercises the SMTP class from setup to delivery: each test configures an instance with
''' recipients, body, attachments, alternate views or headers, sends it, then searches the delivered
''' message text for headers and encoded parts. Every method returns a Boolean and reports failures
''' through its ByRef error string, and the tests rely on that pattern throughout. They also pin
''' down that an instance sends at most one message and refuses changes afterwards, and cover the
''' Base64 conversion helpers on text, locked files and missing files.
''' </summary>
Public Class SmtpTests
    ''' <summary>
    ''' Each call creates a fresh GUID-named folder, so attachments keep exactly the given file name
    ''' without clashing between tests; the folders are left in the temp directory.
    ''' </summary>
    Private Function TempFile(ByVal name As String, ByVal text As String) As String
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
        IO.Directory.CreateDirectory(folder)
        Dim path = IO.Path.Combine(folder, name)
        IO.File.WriteAllText(path, text)
        Return path
    End Function

    <Fact>
    Public Sub SendEmailMessageDeliversOneMessage()
        ' The message is looked up below as "smtp-send", so the surrounding spaces are expected to
        ' be trimmed.
        Dim smtp = NewSmtp("  smtp-send  ")
        smtp.MailTo = "a@example.org, b@example.org"
        smtp.CC = "c@example.org"
        smtp.ReplyTo = "reply@example.org"
        ' The final assertion expects the outer spaces removed and the two trailing line breaks
        ' reduced to one CRLF.
        smtp.Body = "  Hello there  " & vbCrLf & vbCrLf
        Dim err As String = ""
        ' Passing err as the assertion message makes a failure show the reason the method
        ' reported.
        Assert.True(smtp.SendEmailMessage(err), err)
        Dim msg = One("smtp-send")
        Assert.Contains("From: sender@example.org", msg)
        ' Matches takes a regular expression, so the dots match any character; both addresses must
        ' still sit on one To header in this order.
        Assert.Matches("To: a@example.org, b@example.org", msg)
        Assert.Contains("Cc: c@example.org", msg)
        Assert.Contains("Reply-To: reply@example.org", msg)
        ' Headers end at the first LF LF pair; what follows is Base64 text, decoded as UTF-8
        ' before comparing.
        Dim body = msg.Substring(msg.IndexOf(vbLf & vbLf)).Trim()
        Assert.Equal("Hello there" & vbCrLf, Text.Encoding.UTF8.GetString(Convert.FromBase64String(body)))
    End Sub

    <Fact>
    Public Sub AttachmentsViewsAndHeadersTravelWithTheMessage()
        Dim smtp = NewSmtp("smtp-parts")
        Dim err As String = ""
        ' The attachments come from five different sources: a file path, Base64 data, a string
        ' Body, raw bytes, and a file with an explicit content type.
        Assert.True(smtp.AddAttachment(TempFile("file.txt", "from a file"), err), err)
        Dim data As String = ""
        Assert.True(smtp.ConvertFileToBase64(TempFile("data.txt", "data bytes"), data, err), err)
        Assert.True(smtp.AddAttachmentbyData(data, "data.txt", err), err)
        Assert.True(smtp.AddAttach(New SMTP.Attach With {.Body = "body text", .Attachname = "body.txt"}, err), err)
        Assert.True(smtp.AddAttach(New SMTP.Attach With {.ContentStream = Text.Encoding.ASCII.GetBytes("stream bytes"), .Attachname = "stream.bin"}, err), err)
        Dim typed As New SMTP.Attach With {.Filepath = TempFile("typed.xml", "<a/>"), .TransferEncoding = SMTP.Attach.TRANSFER_ENCODING.Base64}
        Assert.True(typed.AddContentType(New SMTP.ContentType With {.MediaType = SMTP.MEDIA_TYPE.Text_Xml, .Name = "typed.xml"}, err), err)
        Assert.True(smtp.AddAttach(typed, err), err)
        Dim view As New SMTP.AltView With {.Body = "<b>alt view</b>"}
        Assert.True(view.AddContentType(New SMTP.ContentType With {.MediaType = SMTP.MEDIA_TYPE.Text_Html}, err), err)
        Assert.True(smtp.AddAltView(view, err), err)
        Assert.True(smtp.AddHeader("X-Request", "R-42", err), err)
        Assert.True(smtp.SendEmailMessage(err), err)

        Dim msg = One("smtp-parts")
        Assert.Contains("X-Request: R-42", msg)
        Assert.Contains("filename=file.txt", msg)
        Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("from a file")), msg)
        Assert.Contains("filename=data.txt", msg)
        Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("data bytes")), msg)
        Assert.Contains("filename=body.txt", msg)
        Assert.Contains("body text", msg)
        ' Stream bytes follow the filename header and blank line unencoded, unlike the file and
        ' data parts, which appear as Base64.
        Assert.Contains("filename=stream.bin" & vbLf & vbLf & "stream bytes", msg)
        ' The regex requires the content type and transfer encoding headers on adjacent lines,
        ' written in lower case.
        Assert.Matches("content-type: text/xml; name=typed.xml\ncontent-transfer-encoding: base64", msg)
        Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("<a/>")), msg)
        Assert.Contains("content-type: text/html", msg)
        Assert.Contains("<b>alt view</b>", msg)
    End Sub

    <Fact>
    Public Sub AddAttachWithoutASourceGivesFalse()
        Dim err As String = ""
        ' An Attach with no file, body or stream is rejected, and the error text prefix is matched
        ' exactly.
        Assert.False(NewSmtp("unused").AddAttach(New SMTP.Attach, err))
        Assert.StartsWith("Enter a valid file attachement", err)
    End Sub

    <Fact>
    Public Sub OneMessagePerInstance()
        Dim smtp = NewSmtp("smtp-once")
        Dim err As String = ""
        ' After one successful send, adding headers or attachments and sending again all return
        ' False, and only one message exists.
        Assert.True(smtp.SendEmailMessage(err), err)
        Assert.False(smtp.AddHeader("X-Late", "1", err))
        Assert.False(smtp.AddAttachmentbyData("late", "late.txt", err))
        Assert.False(smtp.SendEmailMessage(err))
        Assert.Single(Find("smtp-once"))
    End Sub

    <Fact>
    Public Sub Base64Conversions()
        Dim smtp As New SMTP
        Dim encoded As String = "", decoded As String = "", err As String = ""
        Assert.True(smtp.ConvertStringToBase64("Grüße", encoded, err))
        Assert.Equal("R3LDvMOfZQ==", encoded)
        Assert.True(smtp.ConvertBase64ToString(encoded, decoded, err))
        Assert.Equal("Grüße", decoded)

        ' Invalid input returns False, and the error string contains the exception type name.
        Assert.False(smtp.ConvertBase64ToString("not base64!", decoded, err))
        Assert.Contains("FormatException", err)

        Dim file = TempFile("f.txt", "abc")
        ' A read-shared handle stays open during conversion, so the method must read a file that
        ' another reader holds.
        Using held As New IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Assert.True(smtp.ConvertFileToBase64(file, encoded, err), err)
        End Using
        Assert.Equal("YWJj", encoded)
        err = ""
        Assert.False(smtp.ConvertFileToBase64("/no/such/file.txt", encoded, err))
        Assert.Contains("File not found", err)
    End Sub
End Class
