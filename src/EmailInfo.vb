''' <summary>
''' Holds one email's parts for COM clients: sender, recipient, date, subject and header text as
''' strings, a body EmailItem, and arrays of EmailItem for alternate views and attachments. Callers
''' fill it through the setters. The two count properties recompute their values from the arrays on
''' each read.
''' </summary>
<ComClass(EmailInfo.ClassId, EmailInfo.InterfaceId, EmailInfo.EventsId)> _
Public Class EmailInfo
    ''' <summary>
    ''' These three GUIDs give COM clients a fixed class, interface and events identity, so changing
    ''' any of them breaks clients registered against the old values.
    ''' </summary>
    Public Const ClassId As String = "FB2AC3BC-7618-11E2-AD35-62876188709B"
    Public Const InterfaceId As String = "07FFBC46-7619-11E2-923A-72876188709B"
    Public Const EventsId As String = "13EF5A2A-7619-11E2-B5CA-7D876188709B"

    Private msFromData As String = Nothing
    Private msToData As String = Nothing
    Private msDateData As String = Nothing
    Private msSubjectData As String = Nothing
    Private msHeader As String = Nothing
    ''' <summary>
    ''' The body starts as an empty EmailItem, so MessageBody is not Nothing unless a caller assigns
    ''' Nothing; the two arrays, by contrast, stay Nothing until set.
    ''' </summary>
    Private moMessageBody As New EmailItem
    Private msAlternateViews() As EmailItem
    Private msAttachments() As EmailItem
    ''' <summary>
    ''' These fields are only caches that the count properties overwrite on every read; nothing else
    ''' updates them.
    ''' </summary>
    Private msAttachCount As Integer = 0
    Private msAltViewCount As Integer = 0

    Public Sub New()

    End Sub

    Public ReadOnly Property AltViewCount() As Integer
        Get
            ' The count is recomputed on every read, so it follows whichever array was last
            ' assigned: an array of three views gives 3, and no array gives 0 rather than an
            ' error.
            If AlternateViews IsNot Nothing Then
                msAltViewCount = AlternateViews.Count
            Else
                msAltViewCount = 0
            End If
            Return msAltViewCount
        End Get
    End Property

    Public ReadOnly Property AttachCount() As Integer
        Get
            If Attachments IsNot Nothing Then
                msAttachCount = Attachments.Count
            Else
                msAttachCount = 0
            End If
            Return msAttachCount
        End Get
    End Property

    Public Property Attachments() As EmailItem()
        Get
            Return msAttachments
        End Get
        Set(ByVal value() As EmailItem)
            msAttachments = value
        End Set
    End Property

    Public Property AlternateViews() As EmailItem()
        Get
            Return msAlternateViews
        End Get
        Set(ByVal value() As EmailItem)
            msAlternateViews = value
        End Set
    End Property

    Public Property MessageBody() As EmailItem
        Get
            Return moMessageBody
        End Get
        Set(ByVal value As EmailItem)
            moMessageBody = value
        End Set
    End Property

    Public Property Header() As String
        Get
            Return msHeader
        End Get
        Set(ByVal value As String)
            msHeader = value
        End Set
    End Property

    Public Property SubjectData() As String
        Get
            Return msSubjectData
        End Get
        Set(ByVal value As String)
            msSubjectData = value
        End Set
    End Property

    Public Property DateData() As String
        Get
            Return msDateData
        End Get
        Set(ByVal value As String)
            msDateData = value
        End Set
    End Property

    Public Property ToData() As String
        Get
            Return msToData
        End Get
        Set(ByVal value As String)
            msToData = value
        End Set
    End Property

    Public Property FromData() As String
        Get
            Return msFromData
        End Get
        Set(ByVal value As String)
            msFromData = value
        End Set
    End Property

End Class
