<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Reads what the test command's SMTP server wrote to its Maildir.
''' </summary>
Module Mail
    Public ReadOnly Port As Integer = CInt(Environment.GetEnvironmentVariable("SMTP_PORT"))

    ''' <summary>The raw text of each message whose Subject header holds subject.</summary>
    Function Find(ByVal subject As String) As List(Of String)
        Dim found As New List(Of String)
        For Each file In IO.Directory.GetFiles(IO.Path.Combine(Environment.GetEnvironmentVariable("MAILDIR"), "new"))
            Dim text = IO.File.ReadAllText(file)
            If text.Contains("Subject: " & subject & vbLf) Or text.Contains("Subject: " & subject & vbCrLf) Then found.Add(text)
        Next
        Return found
    End Function

    ''' <summary>The one message whose Subject header holds subject.</summary>
    Function One(ByVal subject As String) As String
        Dim found = Find(subject)
        Assert.Single(found)
        Return found(0)
    End Function

    Function NewSmtp(ByVal subject As String) As SMTP
        Dim smtp As New SMTP With {.Server = "127.0.0.1", .Port = Port, .MailFrom = "sender@example.org",
                                   .MailTo = "to@example.org", .Subject = subject, .Body = "Body"}
        Return smtp
    End Function
End Module
