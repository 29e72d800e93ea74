' Sends one plain-text, normal-priority email over SMTP. The sender, recipient, subject, host and
' port are set as properties first, and SendEmail reads them to build the message. The message and
' the SMTP client are both disposed after each call.
Imports System.Net.Mail


Public Class Email

    Private msSender As String
    Private msRecipient As String
    Private msSubject As String

    Private mbSendMail As Boolean
    Property SendMail() As Boolean
        Get
            Return mbSendMail
        End Get
        Set(ByVal value As Boolean)
            mbSendMail = value
        End Set
    End Property

    Property Sender() As String
        Get
            Return msSender
        End Get
        Set(ByVal value As String)
            msSender = value
        End Set
    End Property

    Property Recipient() As String
        Get
            Return msRecipient
        End Get
        Set(ByVal value As String)
            msRecipient = value
        End Set
    End Property

    Property Subject() As String
        Get
            Return msSubject
        End Get
        Set(ByVal value As String)
            msSubject = value
        End Set
    End Property

    Private msHost As String
    Property Host() As String
        Get
            Return msHost
        End Get
        Set(ByVal value As String)
            msHost = value
        End Set
    End Property

    Private miPort As Integer
    Property Port() As Integer
        Get
            Return miPort
        End Get
        Set(ByVal value As Integer)
            miPort = value
        End Set
    End Property

    ''' <summary>
    ''' Sender and Recipient must hold valid addresses before this is called, because the
    ''' MailAddress constructors reject empty or malformed text. Any such failure ends up in the
    ''' Catch below.
    ''' </summary>
    Sub SendEmail(ByVal vsMessage As String)

        Dim oMessage As New System.Net.Mail.MailMessage

        Try
            oMessage.From = New System.Net.Mail.MailAddress(msSender)
            oMessage.To.Add(New System.Net.Mail.MailAddress(msRecipient))
            oMessage.Subject = msSubject
            oMessage.Body = vsMessage
            oMessage.IsBodyHtml = False
            oMessage.Priority = System.Net.Mail.MailPriority.Normal

            ' The client is created for each send and disposed by Using, so no connection is kept
            ' between calls.
            Using sc As New SmtpClient(msHost, miPort)
                sc.Send(oMessage)
            End Using

        Catch ex As Exception
            ' Every failure is rethrown as a new Exception whose message is the original's full
            ' ToString text, stack trace included. The original exception object is not attached
            ' as InnerException.
            Throw New Exception(ex.ToString)
        Finally
            ' Runs on both success and failure, so the message is always released.
            oMessage.Dispose()
        End Try

    End Sub

End Class
