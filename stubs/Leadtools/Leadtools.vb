' Stand-in for the LEADTOOLS imaging engine (a commercial toolkit that no registry here serves).
' It holds only the members that LanviLix's LeadTools class calls. SetLicense stands in for the
' toolkit's licence check and always refuses; the imaging engine itself is not rebuilt.
Namespace Leadtools
    Public NotInheritable Class RasterSupport
        Public Shared Sub SetLicense(ByVal licenseFile As String, ByVal developerKey As String)
            Throw New InvalidOperationException("The LEADTOOLS licence in " & licenseFile & " is not valid.")
        End Sub
    End Class
End Namespace

Namespace Leadtools.Codecs
    Public Class CodecsPdfOptions
        Public Property InitialPath As String
    End Class

    Public Class CodecsOptions
        Public ReadOnly Property Pdf As New CodecsPdfOptions
    End Class

    Public Class RasterCodecs
        Public ReadOnly Property Options As New CodecsOptions
    End Class
End Namespace

Namespace Leadtools.Pdf
    Public Class PDFFile
        Public Sub New(ByVal fileName As String)
        End Sub

        Public Sub InsertPagesFrom(ByVal insertAt As Integer, ByVal source As PDFFile, ByVal first As Integer, ByVal last As Integer)
            Throw New NotSupportedException("The LEADTOOLS PDF engine is not part of this stand-in.")
        End Sub
    End Class
End Namespace
