''' <summary>
''' Describes one part of an email for COM clients: its content type with the data that goes with
''' it, a caller-set flag on how that data is to be read, the encoding, and the body text. Every
''' member is a plain stored value except ContentBody, which never returns Nothing.
''' </summary>
<ComClass(EmailItem.ClassId, EmailItem.InterfaceId, EmailItem.EventsId)> _
Public Class EmailItem
    ''' <summary>
    ''' These fixed GUIDs are the class, interface and events identity registered for COM, so they
    ''' must stay stable for existing clients.
    ''' </summary>
    Public Const ClassId As String = "03816DD0-761A-11E2-B426-58886188709B"
    Public Const InterfaceId As String = "0A5BDCBC-761A-11E2-B623-5C886188709B"
    Public Const EventsId As String = "120CFBE4-761A-11E2-8F54-72886188709B"

    Public Sub New()

    End Sub

    Private msContentType As String = Nothing
    Private msContentTypeData As String = Nothing
    Private mbContentTypeDataIsFilename As Boolean = False

    Private msContentEncoding As String = Nothing
    Public Property ContentEncoding() As String
        Get
            Return msContentEncoding
        End Get
        Set(ByVal value As String)
            msContentEncoding = value
        End Set
    End Property

    Private msContentBody As String = Nothing
    Public Property ContentBody() As String
        Get
            ' The first read of an unset body stores and returns an empty string, so callers can
            ' use string members on it without a null check; the other string properties still
            ' return Nothing when unset.
            If msContentBody Is Nothing Then
                msContentBody = ""
            End If
            Return msContentBody
        End Get
        Set(ByVal value As String)
            msContentBody = value
        End Set
    End Property

    Public Property ContentTypeDataIsFilename() As Boolean
        Get
            Return mbContentTypeDataIsFilename
        End Get
        Set(ByVal value As Boolean)
            mbContentTypeDataIsFilename = value
        End Set
    End Property

    Public Property ContentType() As String
        Get
            Return msContentType
        End Get
        Set(ByVal value As String)
            msContentType = value
        End Set
    End Property

    Public Property ContentTypeData() As String
        Get
            Return msContentTypeData
        End Get
        Set(ByVal value As String)
            msContentTypeData = value
        End Set
    End Property

End Class
