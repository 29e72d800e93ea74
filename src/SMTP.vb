' Builds one outgoing e-mail from values held in properties and sends it over SMTP with
' System.Net.Mail. Callers set the address, server and text properties, then add headers,
' attachments (by path, Base64 text or an Attach object) and alternate views (AltView), all of
' which go straight onto the single MailMessage kept in moMailMsg, and finally call
' SendEmailMessage. That call copies the property values onto the message, sends it through an
' SmtpClient, then disposes the attachments and drops the message, so an instance sends once and
' every Add call must come before the send. Nested ContentType values become MIME content types
' through the AddContentType methods of Attach and AltView. The methods do not throw: they return
' Boolean and put the exception text in their ByRef vsError.
Option Strict Off
Option Explicit On

Imports System.Text
Imports System.Net
Imports System.Net.Mail
Imports System.IO
''' <summary>
''' The ComClass attribute exposes this class to COM under the class, interface and events GUIDs
''' given here; the three constants below repeat the same strings.
''' </summary>
<Microsoft.VisualBasic.ComClass("5462d6eb-a87f-4da5-ad09-c66425e16c69", "6c18911b-fba7-4ba9-ae83-7654e9b1923f", "ca275536-46c6-4b30-96e7-43446b844a37")> _
Public Class SMTP

#Region "#COM-GUIDs"
    Public Const ClassId As String = "5462d6eb-a87f-4da5-ad09-c66425e16c69"
    Public Const InterfaceId As String = "6c18911b-fba7-4ba9-ae83-7654e9b1923f"
    Public Const EventsId As String = "ca275536-46c6-4b30-96e7-43446b844a37"
#End Region

#Region "#Enumerations"
    ''' <summary>
    ''' SendEmailMessage maps each member to a System.Text.Encoding in its Select Case, so a new
    ''' member needs a matching case there as well.
    ''' </summary>
    Public Enum TEXT_ENCODING
        TEXT_BigEndianUnicode = 1
        TEXT_ASCII = 2
        TEXT_Default = 3
        TEXT_Unicode = 4
        TEXT_UTF32 = 5
        TEXT_UTF7 = 6
        TEXT_UTF8 = 7
    End Enum
    ''' <summary>
    ''' The numbers match Attach.TRANSFER_ENCODING one for one, and AddAltView tests an AltView's
    ''' value of this type against Attach's cases, which works only while both enums keep -1, 0, 1
    ''' and 2. A field of this type that is never set holds 0, which is QuotedPrintable.
    ''' </summary>
    Public Enum TRANSFER_ENCODING
        Unknown = -1
        QuotedPrintable = 0
        Base64 = 1
        SevenBit = 2
    End Enum
    ''' <summary>
    ''' Read through ContentType.MediaType by the AddContentType methods of Attach and AltView,
    ''' which turn each member into its MIME media type string; 0, the value of a MediaType never
    ''' set, matches no case and keeps whatever media type the built content type already has.
    ''' </summary>
    Public Enum MEDIA_TYPE
        Text_Html = 1
        Text_Plain = 2
        Text_RichText = 3
        Text_Xml = 4
        Application_Octet_stream = 5
        Application_Pdf = 6
        Application_Rtf = 7
        Application_Soap_xml = 8
        Application_Zip = 9
        Application_iso_10161_ill_1 = 10
        Image_Gif = 11
        Image_Jpeg = 12
        Image_Tiff = 13
    End Enum
#End Region
    ''' <summary>
    ''' Plain holder of content-type parts that Attach.AddContentType and AltView.AddContentType
    ''' copy into a System.Net.Mime.ContentType; any string left empty is skipped there, and
    ''' MediaType overrides the media type taken from the ContentType string.
    ''' </summary>
    <Microsoft.VisualBasic.ComClass("58018344-87af-425a-bf6c-fa2c869f2dab", "194b204c-8f44-4714-9789-895e0e1f17fb", "093bf6b7-7ddc-4736-a683-f938fa1b2719")> _
    Public Class ContentType
        Public Const ClassId As String = "58018344-87af-425a-bf6c-fa2c869f2dab"
        Public Const InterfaceId As String = "194b204c-8f44-4714-9789-895e0e1f17fb"
        Public Const EventsId As String = "093bf6b7-7ddc-4736-a683-f938fa1b2719"

        Private msName As String
        Private msMediaType As LanviLix.SMTP.MEDIA_TYPE
        Private msCharSet As String

        Private msBoundary As String
#Region "#Contentype-Class"
        ''' <summary>
        ''' Starting every string at "" lets the IsNullOrEmpty tests in AddContentType skip the
        ''' parts the caller never sets; MediaType keeps 0, which selects no media type.
        ''' </summary>
        Public Sub New()
            msName = ""
            msCharSet = ""
            msBoundary = ""
            msContentType = ""
        End Sub
        Private msContentType As String
        ''' <summary>
        ''' A whole header value such as "text/plain; charset=utf-8", parsed by the
        ''' System.Net.Mime.ContentType constructor in AddContentType; a string that constructor
        ''' cannot parse makes AddContentType return False.
        ''' </summary>
        Public Property ContentType() As String
            Get
                Return msContentType
            End Get
            Set(ByVal value As String)
                msContentType = value
            End Set
        End Property
        Public Property Boundary() As String
            Get
                Return msBoundary
            End Get
            Set(ByVal value As String)
                msBoundary = value
            End Set
        End Property
        Public Property CharSet() As String
            Get
                Return msCharSet
            End Get
            Set(ByVal value As String)
                msCharSet = value
            End Set
        End Property
        ''' <summary>
        ''' The AddContentType methods read the stored value to pick a MIME string, which replaces
        ''' the media type of the ContentType string for any value from 1 to 13.
        ''' </summary>
        Public Property MediaType() As SMTP.MEDIA_TYPE
            Get
                Return msMediaType
            End Get
            Set(ByVal value As SMTP.MEDIA_TYPE)
                msMediaType = value
                Dim msTest As String = ""
                msTest = "image/tiff"
                'sting have to be "Image/tigg" sonst fehlermeldung ; In response object lass sich die attachment 
                'type tif nicht anzeigen. 
            End Set
        End Property
        Public Property Name() As String
            Get
                Return msName
            End Get
            Set(ByVal value As String)
                msName = value
            End Set
        End Property

#End Region
    End Class
    ''' <summary>
    ''' Connection and message settings that SendEmailMessage reads; the string fields start as ""
    ''' so its IsNullOrEmpty tests skip an unset MailTo, CC or ReplyTo.
    ''' </summary>
    Private msServer As String = ""
    ''' <summary>
    ''' 25 is the standard SMTP port and is used unless Port is set.
    ''' </summary>
    Private miPort As Integer = 25
    Private msMailFrom As String = ""
    Private msMailTo As String = ""
    Private mbEnableSSL As Boolean = False
    Private msUserName As String = ""
    Private msUserPassword As String = ""
    Private msSubject As String = ""
    Private msBody As String = ""
    Private moAttachement As System.Net.Mail.Attachment
    Private msReplyTo As String = ""
    ''' <summary>
    ''' Created with the instance and shared by every Add method and SendEmailMessage; the send sets
    ''' it to Nothing, after which any Add call or further send fails with a null-reference message
    ''' in vsError.
    ''' </summary>
    Private moMailMsg As New System.Net.Mail.MailMessage
    Private mbIsBodyHtml As Boolean = False
    Private msCC As String = ""
    Private msBodyTransferEncoding As TRANSFER_ENCODING
    ''' <summary>
    ''' Stays 0 until BodyEncoding is set, a value that no TEXT_ENCODING member has.
    ''' </summary>
    Private msBodyEncoding As TEXT_ENCODING

#Region "#Properties"
    Public Property BodyEncoding() As TEXT_ENCODING
        Get
            Return msBodyEncoding
        End Get
        Set(ByVal value As TEXT_ENCODING)
            msBodyEncoding = value
        End Set
    End Property
    Public Property BodyTransferEncoding() As TRANSFER_ENCODING
        Get
            Return msBodyTransferEncoding
        End Get
        Set(ByVal value As TRANSFER_ENCODING)
            msBodyTransferEncoding = value
        End Set
    End Property
    ''' <summary>
    ''' Passed whole to MailAddressCollection.Add when sending, which takes one address or several
    ''' separated by commas; a malformed list makes the send fail.
    ''' </summary>
    Public Property CC() As String
        Get
            Return msCC
        End Get
        Set(ByVal value As String)
            msCC = value
        End Set
    End Property
    Public Property IsBodyHtml() As Boolean
        Get
            Return mbIsBodyHtml
        End Get
        Set(ByVal value As Boolean)
            mbIsBodyHtml = value
        End Set
    End Property
    Public Property ReplyTo() As String
        Get
            Return msReplyTo
        End Get
        Set(ByVal value As String)
            msReplyTo = value
        End Set
    End Property
    Public Property EnableSSL() As Boolean
        Get
            Return mbEnableSSL
        End Get
        Set(ByVal value As Boolean)
            mbEnableSSL = value
        End Set
    End Property
    Public Property Port() As Integer
        Get
            Return miPort
        End Get
        Set(ByVal value As Integer)
            miPort = value
        End Set
    End Property
    ''' <summary>
    ''' Trimmed at send time and followed by a line break, so blanks the caller leaves around the
    ''' text are not sent.
    ''' </summary>
    Public Property Body() As String
        Get
            Return msBody
        End Get
        Set(ByVal value As String)
            msBody = value
        End Set
    End Property
    Public Property Subject() As String
        Get
            Return msSubject
        End Get
        Set(ByVal value As String)
            msSubject = value
        End Set
    End Property
    ''' <summary>
    ''' Paired with UserName into a NetworkCredential when sending; both strings are passed as they
    ''' are, even when empty.
    ''' </summary>
    Public Property UserPassword() As String
        Get
            Return msUserPassword
        End Get
        Set(ByVal value As String)
            msUserPassword = value
        End Set
    End Property
    Public Property Server() As String
        Get
            Return msServer
        End Get
        Set(ByVal value As String)
            msServer = value
        End Set
    End Property
    Public Property MailFrom() As String
        Get
            Return msMailFrom
        End Get
        Set(ByVal value As String)
            msMailFrom = value
        End Set
    End Property
    Public Property MailTo() As String
        Get
            Return msMailTo
        End Get
        Set(ByVal value As String)
            msMailTo = value
        End Set
    End Property
    Public Property UserName() As String
        Get
            Return msUserName
        End Get
        Set(ByVal value As String)
            msUserName = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Builds and sends the message in one pass: sender, recipient lists, subject, body and
    ''' encoding are copied from the fields onto moMailMsg, whose headers, attachments and alternate
    ''' views were added earlier, and an SmtpClient configured from Server, Port, EnableSSL and the
    ''' credentials sends it. Returns True with vsError untouched on success, or False with the
    ''' exception message in vsError. Either way the Finally block disposes the attachments and
    ''' discards the message.
    ''' </summary>
    Public Function SendEmailMessage(ByRef vsError As String) As Boolean
        Try

            ' An empty MailFrom makes the MailAddress constructor throw, so nothing is sent and
            ' the reason lands in vsError.
            moMailMsg.From = New MailAddress(msMailFrom)
            ' Empty strings are skipped rather than passed to MailAddressCollection.Add, which
            ' throws on an empty value.
            If Not String.IsNullOrEmpty(msMailTo) Then moMailMsg.To.Add(msMailTo)
            If Not String.IsNullOrEmpty(msCC) Then moMailMsg.CC.Add(msCC)
            If Not String.IsNullOrEmpty(msReplyTo) Then moMailMsg.ReplyToList.Add(msReplyTo)

            moMailMsg.BodyEncoding = System.Text.Encoding.Default() ' Set the default encoding for the subject and body.
            moMailMsg.Subject = msSubject.Trim
            ' Example: a Body of "  Hello  " is sent as "Hello" followed by vbNewLine, a carriage
            ' return and line feed.
            moMailMsg.Body = msBody.Trim & vbNewLine
            moMailMsg.Priority = MailPriority.Normal
            ' With IsBodyHtml True the body goes out as text/html, otherwise as text/plain; the
            ' flag does not alter the body text itself.
            moMailMsg.IsBodyHtml = mbIsBodyHtml

            ' Set encoding in Mail Body.
            ' A BodyEncoding never set is 0, which no case matches, so the Default encoding set
            ' above stays in force.
            Select Case msBodyEncoding
                Case TEXT_ENCODING.TEXT_ASCII
                    moMailMsg.BodyEncoding = System.Text.Encoding.ASCII
                Case TEXT_ENCODING.TEXT_BigEndianUnicode
                    moMailMsg.BodyEncoding = System.Text.Encoding.BigEndianUnicode
                Case TEXT_ENCODING.TEXT_Default
                    moMailMsg.BodyEncoding = System.Text.Encoding.Default
                Case TEXT_ENCODING.TEXT_Unicode
                    moMailMsg.BodyEncoding = System.Text.Encoding.Unicode
                Case TEXT_ENCODING.TEXT_UTF32
                    moMailMsg.BodyEncoding = System.Text.Encoding.UTF32
                Case TEXT_ENCODING.TEXT_UTF7
                    moMailMsg.BodyEncoding = System.Text.Encoding.UTF7
                Case TEXT_ENCODING.TEXT_UTF8
                    moMailMsg.BodyEncoding = System.Text.Encoding.UTF8
            End Select
            ' The Using block disposes the client right after Send, ending its session with the
            ' server; Send blocks until the server accepts the message or throws, and the Catch
            ' turns that into vsError.
            Using SmtpMail As New SmtpClient()
                SmtpMail.Host = msServer
                SmtpMail.Port = miPort
                SmtpMail.EnableSsl = mbEnableSSL
                SmtpMail.Credentials = New NetworkCredential(msUserName, msUserPassword)
                SmtpMail.Send(moMailMsg)
            End Using


            ' Returning here still runs the Finally block first, so a successful send also
            ' discards the message.
            Return True
        Catch ex As System.Exception
            vsError = ex.Message
        Finally
            'do disposal
            moMailMsg?.Attachments.Dispose()
            ' From here on the instance holds no message: any later Add method or send
            ' dereferences Nothing, throws inside its Try, and returns False with the
            ' null-reference message.
            moMailMsg = Nothing
        End Try
        Return False
    End Function
#Region "#AddOptionals"
    ''' <summary>
    ''' Adds a custom header to the held message and must be called before SendEmailMessage, which
    ''' discards the message; an exception from the header collection comes back as False with its
    ''' message in vsError.
    ''' </summary>
    Public Function AddHeader(ByVal vsName As String, ByVal vsValue As String, Optional ByRef vsError As String = "") As Boolean
        Try
            moMailMsg.Headers.Add(vsName, vsValue)
            Return True
        Catch ex As Exception
            vsError = ex.Message
        End Try
        Return False
    End Function
    ''' <summary>
    ''' simply adds a file to the collection of attachments on the e-mail
    ''' </summary>
    ''' <param name="vsAttachment"></param>
    ''' <returns></returns>
    Private Function AddAttachment(ByVal vsAttachment As System.Net.Mail.Attachment, Optional ByRef vsError As String = "") As Boolean
        Try
            moMailMsg.Attachments.Add(vsAttachment)
            Return True
        Catch ex As Exception
            vsError = ex.Message
        End Try
        Return False
    End Function
    ''' <summary>
    ''' adds a file to the collection of attachments on the e-mail object
    ''' </summary>
    ''' <param name="vsFile">NOTE: file path must be complied with when adding a new attachment</param>
    ''' <returns></returns>
    Public Function AddAttachment(ByVal vsFile As String, Optional ByRef vsError As String = "") As Boolean
        Try
            If vsFile <> "" Then
                Dim attach As System.Net.Mail.Attachment = New System.Net.Mail.Attachment(vsFile)
                moMailMsg.Attachments.Add(attach)
            End If
            Return True
        Catch ex As Exception
            vsError = ex.Message
        End Try
        Return False
    End Function
    ''' <summary>
    ''' adds a file by created ByteArray
    ''' file content created as bytearray which can easy be added to request.. 
    ''' attachment type not yet working but in reason if outgoing mail will be converted to words 
    ''' or excel the can be fine ... 
    ''' </summary>
    ''' <param name="vsAttachString">Is the attached bytearray String</param>
    ''' <param name="vsAttachName">Is the name of the file. It it is sent to an e-mail addressee
    ''' in mysrv office server. ( tested ) the name will be replaced by a part of the subject in 
    ''' the original mail
    ''' </param>
    ''' <param name="vsError"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddAttachmentbyData(ByVal vsAttachString As String, ByVal vsAttachName As String, Optional ByRef vsError As String = "") As Boolean
        Try
            If vsAttachString <> "" Then 'if there is no string maybe filename only
                ' The string is Base64, as ConvertFileToBase64 gives it, and is decoded to the bytes
                ' that are attached.
                Dim byt() As Byte = Convert.FromBase64String(vsAttachString)
                ' The MemoryStream is left open because the attachment reads from it at send time;
                ' disposing the attachments after the send releases it.
                Dim MS As MemoryStream = New MemoryStream(byt)
                Dim attach As System.Net.Mail.Attachment
                ' The second argument becomes the name parameter of the attachment's content type.
                attach = New System.Net.Mail.Attachment(MS, vsAttachName) 'get the file out ;-)
                moMailMsg.Attachments.Add(attach)
            End If
            Return True
        Catch ex As Exception
            vsError = ex.Message
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Builds one attachment from an Attach object, taking its content from the first usable source
    ''' in this order: Body text with an Attachname, then the ContentStream bytes, then Filepath. It
    ''' then applies the optional content type from Attach.AddContentType, the transfer encoding and
    ''' the content id, and adds the result to the held message.
    ''' </summary>
    Public Function AddAttach(ByVal voAttach As Attach, Optional ByRef vsError As String = "") As Boolean
        Try
            Dim attach As System.Net.Mail.Attachment
            ' With all three sources empty the call fails early with a fixed message instead of an
            ' exception text.
            If String.IsNullOrEmpty(voAttach.Body) And IsNothing(voAttach.ContentStream) And String.IsNullOrEmpty(voAttach.Filepath) Then
                vsError = "Enter a valid file attachement such as ContentStrteam or Filepath or Body text."
                Return False
            End If

            ' Body is used only when Attachname is also set; a Body without a name falls through
            ' to ContentStream and then to Filepath, and an empty Filepath there makes the
            ' Attachment constructor throw, returned as False.
            If voAttach.Body.Length > 0 And voAttach.Attachname.Length > 0 Then ' get the file out ;-)
                attach = System.Net.Mail.Attachment.CreateAttachmentFromString(voAttach.Body, voAttach.Attachname)
            ElseIf Not IsNothing(voAttach.ContentStream) Then
                ' The byte array is wrapped, not copied, so changes to ContentStream made before
                ' sending show in the attachment.
                Dim MS As MemoryStream = New MemoryStream(voAttach.ContentStream)
                attach = New System.Net.Mail.Attachment(MS, voAttach.Attachname) 'get the file out
            Else
                ' Reached only when Body cannot be used and ContentStream is Nothing; the file is
                ' opened now, as in AddAttachment.
                attach = New System.Net.Mail.Attachment(voAttach.Filepath)
            End If
            ' Contentype is Friend and is set by Attach.AddContentType; when present it replaces
            ' the whole content type the constructor derived, including the name from Attachname
            ' unless AddContentType set a Name.
            If Not IsNothing(voAttach.Contentype) Then attach.ContentType = voAttach.Contentype

            ' A TransferEncoding never set on the Attach holds 0 and therefore gets
            ' QuotedPrintable here.
            Select Case voAttach.TransferEncoding
                Case SMTP.Attach.TRANSFER_ENCODING.Base64
                    attach.TransferEncoding = System.Net.Mime.TransferEncoding.Base64
                Case SMTP.Attach.TRANSFER_ENCODING.QuotedPrintable
                    attach.TransferEncoding = System.Net.Mime.TransferEncoding.QuotedPrintable
                Case SMTP.Attach.TRANSFER_ENCODING.SevenBit
                    attach.TransferEncoding = System.Net.Mime.TransferEncoding.SevenBit
                Case SMTP.Attach.TRANSFER_ENCODING.Unknown
                    attach.TransferEncoding = System.Net.Mime.TransferEncoding.Unknown
            End Select
            ' A content id lets an HTML body or alternate view refer to this part with a cid: URL.
            If Not String.IsNullOrEmpty(voAttach.ContentId) Then attach.ContentId = voAttach.ContentId

            AddAttachment(attach)
            Return True
        Catch ex As Exception
            vsError = ex.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Friend, so it is callable within the assembly but not exposed to COM; AddAltView is the path
    ''' COM callers use.
    ''' </summary>
    Friend Function AddAlternateView(ByVal vsAlternateView As System.Net.Mail.AlternateView, Optional ByRef vsError As String = "") As Boolean
        Try
            moMailMsg.AlternateViews.Add(vsAlternateView)

            Return True
        Catch ex As Exception
            vsError = ex.Message
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Builds an alternate view from AltView.Body, then applies in turn the content type from
    ''' AltView.AddContentType, the transfer encoding and the content id, and adds the view to the
    ''' held message so the mail can carry the same content in another format.
    ''' </summary>
    Public Function AddAltView(ByVal voAltView As AltView, Optional ByRef vsError As String = "") As Boolean
        Try
            Dim alternateView1 As AlternateView
            alternateView1 = System.Net.Mail.AlternateView.CreateAlternateViewFromString(voAltView.Body)
            ' A content type built by AddContentType replaces the default one
            ' CreateAlternateViewFromString gave the view.
            If Not IsNothing(voAltView.Contentype) Then alternateView1.ContentType = voAltView.Contentype


            ' AltView.TransferEncoding is an SMTP.TRANSFER_ENCODING while the cases are
            ' Attach.TRANSFER_ENCODING; with Option Strict Off they are compared as numbers, so
            ' SMTP Base64 (1) matches Attach Base64 (1) and an unset value (0) matches
            ' QuotedPrintable.
            Select Case voAltView.TransferEncoding
                Case Attach.TRANSFER_ENCODING.Base64
                    alternateView1.TransferEncoding = System.Net.Mime.TransferEncoding.Base64
                Case Attach.TRANSFER_ENCODING.QuotedPrintable
                    alternateView1.TransferEncoding = System.Net.Mime.TransferEncoding.QuotedPrintable
                Case Attach.TRANSFER_ENCODING.SevenBit
                    alternateView1.TransferEncoding = System.Net.Mime.TransferEncoding.SevenBit
                Case Attach.TRANSFER_ENCODING.Unknown
                    alternateView1.TransferEncoding = System.Net.Mime.TransferEncoding.Unknown
            End Select
            If Not String.IsNullOrEmpty(voAltView.ContentId) Then alternateView1.ContentId = voAltView.ContentId
            AddAlternateView(alternateView1)
            Return True
        Catch ex As Exception
            vsError = ex.Message
        End Try
        Return False
    End Function



    ''' <summary>
    ''' Convert a File to  ByteArray --> make easy reuse of variable 
    ''' </summary>
    ''' <param name="vsFileName">Filepaht and Name</param>
    ''' <param name="vsReturnValue">After Conversation the Bytearray as String</param>
    ''' <param name="vsError"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ConvertFileToBase64(ByVal vsFileName As String, ByRef vsReturnValue As String, Optional ByRef vsError As String = "") As Boolean
        Try
            'read file into byte-array
            If My.Computer.FileSystem.FileExists(vsFileName) Then
                Using stream As FileStream = New FileStream(vsFileName, FileMode.Open, FileAccess.Read)
                    Dim bytes() As Byte
                    Dim reader As New BinaryReader(stream)
                    ' stream.Length is a Long; Option Strict Off lets it narrow to the Integer
                    ' count ReadBytes takes, so the whole file is read in one call.
                    bytes = reader.ReadBytes(stream.Length)
                    vsReturnValue = Convert.ToBase64String(bytes)
                    stream.Close()
                End Using
            Else
                Throw New Exception("File not found: " & vsFileName)
            End If
            Return True
        Catch ex As Exception
            vsError = ex.ToString
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Returns the Base64 form of the text's UTF-8 bytes; ConvertBase64ToString reverses it. A
    ''' Nothing string makes GetBytes throw, so the call returns False.
    ''' </summary>
    Public Function ConvertStringToBase64(ByVal vsTextString As String, ByRef vsReturnValue As String, Optional ByRef vsError As String = "") As Boolean
        Try
            ' This uses UTF-8: "ä" becomes bytes C3 A4
            ' and then "w6Q=".
            Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(vsTextString)
            vsReturnValue = Convert.ToBase64String(bytes)
            Return True
        Catch ex As Exception
            vsError = ex.ToString
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Decodes Base64 and reads the bytes as UTF-8; text that is not Base64 fails with a
    ''' FormatException into vsError, while byte runs that are not valid UTF-8 come back as U+FFFD
    ''' replacement characters instead of failing. Example: "SGkh" gives "Hi!".
    ''' </summary>
    Public Function ConvertBase64ToString(ByVal vsBase64String As String, ByRef vsReturnValue As String, Optional ByRef vsError As String = "") As Boolean
        Try
            Dim bytes() As Byte = Convert.FromBase64String(vsBase64String)
            vsReturnValue = System.Text.Encoding.UTF8.GetString(bytes)
            Return True
        Catch ex As Exception
            vsError = ex.ToString
        End Try
        Return False
    End Function

#End Region
    ''' <summary>
    ''' Carries one attachment's source (Body text, ContentStream bytes or Filepath), its name,
    ''' content type, transfer encoding and content id for SMTP.AddAttach; it is exposed to COM
    ''' under its own GUIDs, which the constants repeat.
    ''' </summary>
    <Microsoft.VisualBasic.ComClass("8a88a04f-2c8a-4254-a957-44ab70161aba", "9a1d89df-7803-4fc7-8665-8b527c0a2ee0", "8b51b412-dacc-4480-a123-87c354cd6114")> _
    Public Class Attach
        Public Const ClassId As String = "8a88a04f-2c8a-4254-a957-44ab70161aba"
        Public Const InterfaceId As String = "9a1d89df-7803-4fc7-8665-8b527c0a2ee0"
        Public Const EventsId As String = "8b51b412-dacc-4480-a123-87c354cd6114"

        Public Enum MEDIA_TYPE
            Text_Html = 1
            Text_Plain = 2
            Text_RichText = 3
            Text_Xml = 4
            Application_Octet_stream = 5
            Application_Pdf = 6
            Application_Rtf = 7
            Application_Soap_xml = 8
            Application_Zip = 9
            Application_iso_10161_ill_1 = 10
            Image_Gif = 11
            Image_Jpeg = 12
            Image_Tiff = 13
        End Enum
        ''' <summary>
        ''' Same numbers as SMTP.TRANSFER_ENCODING; AddAttach and AddAltView both test against these
        ''' members.
        ''' </summary>
        Public Enum TRANSFER_ENCODING
            Unknown = -1
            QuotedPrintable = 0
            Base64 = 1
            SevenBit = 2
        End Enum
        Private msBody As String = ""
        Private msTransferEncoding As TRANSFER_ENCODING
        Private msContentId As String = ""
        ''' <summary>
        ''' Stays Nothing until AddContentType runs, in which case AddAttach keeps the content type
        ''' the Attachment constructor chose.
        ''' </summary>
        Private moContentype As System.Net.Mime.ContentType
        Friend Property Contentype() As System.Net.Mime.ContentType
            Get
                Return moContentype
            End Get
            Set(ByVal value As System.Net.Mime.ContentType)
                moContentype = value
            End Set
        End Property
        ''' <summary>
        ''' Builds the MIME content type from a ContentType value: its ContentType string is parsed
        ''' when given, otherwise a default content type is made; then Boundary, Name and CharSet
        ''' are set where not empty, and a MediaType from 1 to 13 replaces the media type. Example:
        ''' "text/plain; charset=utf-8" with Name "a.pdf" and MediaType Application_Pdf gives media
        ''' type application/pdf, name a.pdf and charset utf-8. A string the parser rejects, or a
        ''' Nothing argument, returns False, and a failure after the first step leaves moContentype
        ''' partly built.
        ''' </summary>
        Public Function AddContentType(ByVal voContentType As ContentType, Optional ByRef vsError As String = "") As Boolean
            Try
                If Not String.IsNullOrEmpty(voContentType.ContentType) Then
                    moContentype = New System.Net.Mime.ContentType(voContentType.ContentType)
                Else
                    moContentype = New System.Net.Mime.ContentType()
                End If
                ' Each part is set only when non-empty, so parts already in the parsed string
                ' survive unless the ContentType value supplies its own.
                If Not String.IsNullOrEmpty(voContentType.Boundary) Then moContentype.Boundary = voContentType.Boundary
                If Not String.IsNullOrEmpty(voContentType.Name) Then moContentype.Name = voContentType.Name
                If Not String.IsNullOrEmpty(voContentType.CharSet) Then moContentype.CharSet = voContentType.CharSet
                Select Case voContentType.MediaType
                    Case SMTP.MEDIA_TYPE.Text_Html
                        moContentype.MediaType = "text/html"
                    Case SMTP.MEDIA_TYPE.Text_Plain
                        moContentype.MediaType = "text/plain"
                    Case SMTP.MEDIA_TYPE.Text_RichText
                        moContentype.MediaType = "text/richtext"
                    Case SMTP.MEDIA_TYPE.Text_Xml
                        moContentype.MediaType = "text/xml"

                    Case SMTP.MEDIA_TYPE.Application_Octet_stream
                        moContentype.MediaType = "application/octet-stream"
                    Case SMTP.MEDIA_TYPE.Application_Pdf
                        moContentype.MediaType = "application/pdf"
                    Case SMTP.MEDIA_TYPE.Application_Rtf
                        moContentype.MediaType = "application/rtf"
                    Case SMTP.MEDIA_TYPE.Application_Soap_xml
                        moContentype.MediaType = "application/soap+xml"
                    Case SMTP.MEDIA_TYPE.Application_Zip
                        moContentype.MediaType = "application/zip"
                    Case SMTP.MEDIA_TYPE.Application_iso_10161_ill_1
                        moContentype.MediaType = "application/iso-10161-ill-1"


                    Case SMTP.MEDIA_TYPE.Image_Gif
                        moContentype.MediaType = "image/gif"
                    Case SMTP.MEDIA_TYPE.Image_Jpeg
                        moContentype.MediaType = "image/jpeg"
                    Case SMTP.MEDIA_TYPE.Image_Tiff
                        'sting have to be "Image/tigg" sonst fehlermeldung ; In response object lass sich die attachment 
                        'type tif nicht anzeigen. 
                        moContentype.MediaType = "image/tiff"
                End Select

                Return True
            Catch ex As Exception
                vsError = ex.Message
            End Try
            Return False
        End Function
        ''' <summary>
        ''' Used by AddAttach only when neither Body with Attachname nor ContentStream applies.
        ''' </summary>
        Private msFilepath As String = ""
        Public Property Filepath() As String
            Get
                Return msFilepath
            End Get
            Set(ByVal value As String)
                msFilepath = value
            End Set
        End Property
        ''' <summary>
        ''' Names the content for the Body and ContentStream sources; AddAttach ignores Body while
        ''' this is empty.
        ''' </summary>
        Private msAttachname As String = ""
        Public Property Attachname() As String
            Get
                Return msAttachname
            End Get
            Set(ByVal value As String)
                msAttachname = value
            End Set
        End Property
        ''' <summary>
        ''' Nothing by default; AddAttach uses these bytes when Body cannot be used.
        ''' </summary>
        Private mbContentStream() As Byte
        Public Property ContentStream() As Byte()
            Get
                Return mbContentStream
            End Get
            Set(ByVal value As Byte())
                mbContentStream = value
            End Set
        End Property
        Public Property TransferEncoding() As TRANSFER_ENCODING
            Get
                Return msTransferEncoding
            End Get
            Set(ByVal value As TRANSFER_ENCODING)
                msTransferEncoding = value
            End Set
        End Property
        Public Property ContentId() As String
            Get
                Return msContentId
            End Get
            Set(ByVal value As String)
                msContentId = value
            End Set
        End Property

        ''' <summary>
        ''' Text content that AddAttach passes to CreateAttachmentFromString together with
        ''' Attachname.
        ''' </summary>
        Public Property Body() As String
            Get
                Return msBody
            End Get
            Set(ByVal value As String)
                msBody = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Carries the text, content type, transfer encoding and content id of one alternate view for
    ''' SMTP.AddAltView; exposed to COM under its own GUIDs like Attach.
    ''' </summary>
    <Microsoft.VisualBasic.ComClass("e7e4cba3-a9a3-4791-951c-b132b09a3ade", "06f6bbd1-bcb7-42a7-8087-00af5ea7f1e1", "fdbac402-f8bc-41f4-8dcf-e87baec05ff9")> _
 Public Class AltView
        Public Const ClassId As String = "e7e4cba3-a9a3-4791-951c-b132b09a3ade"
        Public Const InterfaceId As String = "06f6bbd1-bcb7-42a7-8087-00af5ea7f1e1"
        Public Const EventsId As String = "fdbac402-f8bc-41f4-8dcf-e87baec05ff9"

        Private msBody As String = ""
        Private msTransferEncoding As SMTP.TRANSFER_ENCODING
        Private msContentId As String = ""
        ''' <summary>
        ''' Nothing until AddContentType runs, in which case AddAltView keeps the view's default
        ''' content type.
        ''' </summary>
        Private moContentype As System.Net.Mime.ContentType
        Friend Property Contentype() As System.Net.Mime.ContentType
            Get
                Return moContentype
            End Get
            Set(ByVal value As System.Net.Mime.ContentType)
                moContentype = value
            End Set
        End Property
        Private msMediaType As LanviLix.SMTP.MEDIA_TYPE

        Public Property MediaType() As SMTP.MEDIA_TYPE
            Get
                Return msMediaType
            End Get
            Set(ByVal value As SMTP.MEDIA_TYPE)
                msMediaType = value
                Dim msTest As String = ""
                msTest = "image/tiff"
                'sting have to be "Image/tigg" sonst fehlermeldung ; In response object lass sich die attachment 
                'type tif nicht anzeigen. 
            End Set
        End Property
        Public Property TransferEncoding() As SMTP.TRANSFER_ENCODING
            Get
                Return msTransferEncoding
            End Get
            Set(ByVal value As SMTP.TRANSFER_ENCODING)
                msTransferEncoding = value
            End Set
        End Property
        Public Property ContentId() As String
            Get
                Return msContentId
            End Get
            Set(ByVal value As String)
                msContentId = value
            End Set
        End Property

        ''' <summary>
        ''' The view's content, passed to CreateAlternateViewFromString in AddAltView.
        ''' </summary>
        Public Property Body() As String
            Get
                Return msBody
            End Get
            Set(ByVal value As String)
                msBody = value
            End Set
        End Property
        ''' <summary>
        ''' Same steps as Attach.AddContentType, writing into this view's content type; a new
        ''' MEDIA_TYPE member needs a case in both copies.
        ''' </summary>
        Public Function AddContentType(ByVal voContentType As ContentType, Optional ByRef vsError As String = "") As Boolean
            Try
                If Not String.IsNullOrEmpty(voContentType.ContentType) Then
                    moContentype = New System.Net.Mime.ContentType(voContentType.ContentType)
                Else
                    moContentype = New System.Net.Mime.ContentType()
                End If
                If Not String.IsNullOrEmpty(voContentType.Boundary) Then moContentype.Boundary = voContentType.Boundary
                If Not String.IsNullOrEmpty(voContentType.Name) Then moContentype.Name = voContentType.Name
                If Not String.IsNullOrEmpty(voContentType.CharSet) Then moContentype.CharSet = voContentType.CharSet
                Select Case voContentType.MediaType
                    Case SMTP.MEDIA_TYPE.Text_Html
                        moContentype.MediaType = "text/html"
                    Case SMTP.MEDIA_TYPE.Text_Plain
                        moContentype.MediaType = "text/plain"
                    Case SMTP.MEDIA_TYPE.Text_RichText
                        moContentype.MediaType = "text/richtext"
                    Case SMTP.MEDIA_TYPE.Text_Xml
                        moContentype.MediaType = "text/xml"

                    Case SMTP.MEDIA_TYPE.Application_Octet_stream
                        moContentype.MediaType = "application/octet-stream"
                    Case SMTP.MEDIA_TYPE.Application_Pdf
                        moContentype.MediaType = "application/pdf"
                    Case SMTP.MEDIA_TYPE.Application_Rtf
                        moContentype.MediaType = "application/rtf"
                    Case SMTP.MEDIA_TYPE.Application_Soap_xml
                        moContentype.MediaType = "application/soap+xml"
                    Case SMTP.MEDIA_TYPE.Application_Zip
                        moContentype.MediaType = "application/zip"
                    Case SMTP.MEDIA_TYPE.Application_iso_10161_ill_1
                        moContentype.MediaType = "application/iso-10161-ill-1"


                    Case SMTP.MEDIA_TYPE.Image_Gif
                        moContentype.MediaType = "image/gif"
                    Case SMTP.MEDIA_TYPE.Image_Jpeg
                        moContentype.MediaType = "image/jpeg"
                    Case SMTP.MEDIA_TYPE.Image_Tiff
                        'sting have to be "Image/tigg" sonst fehlermeldung ; In response object lass sich die attachment 
                        'type tif nicht anzeigen. 
                        moContentype.MediaType = "image/tiff"

                End Select

                Return True
            Catch ex As Exception
                vsError = ex.Message
            End Try
            Return False
        End Function
    End Class

End Class
