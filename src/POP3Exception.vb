''' <summary>
''' Exposes a COM-creatable mail record holding ID, byte count, retrieved flag and text, plus a
''' Friend exception carrying a message via ApplicationException.
''' </summary>
<ComClass(POP3Message.ClassId, POP3Message.InterfaceId, POP3Message.EventsId)> _
Public Class POP3Message
    Public Const ClassId As String = "A16429D7-2391-438e-A6EC-861F740419C4"
    Public Const InterfaceId As String = "7190A44F-2982-4edb-A1BC-EEA79066C3D6"
    Public Const EventsId As String = "164B0BA6-FEB9-48fa-86CE-CF82924C6748"
    Public MailID As Integer = 0
    Public ByteCount As Int32 = 0
    Public Retrieved As Boolean = False
    Public Message As String = Nothing
    Public Overrides Function ToString() As String
        ' Returns Message unchanged, so an instance whose text was never set yields Nothing.
        Return Message
    End Function
End Class
Friend Class POP3Exception
    Inherits ApplicationException
    Public Sub New(ByVal str As String)
        MyBase.New(str)
    End Sub
End Class
