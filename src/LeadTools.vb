Imports Leadtools
Imports Leadtools.Codecs
Imports Leadtools.Pdf
Imports System.IO

<ComClass(LeadTools.ClassId, LeadTools.InterfaceId, LeadTools.EventsId)> _
Public Class LeadTools

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "09ac1ce1-b140-470f-bf12-14cae847d21d"
    Public Const InterfaceId As String = "0860b4a2-5a2d-4296-8109-34929c5166f1"
    Public Const EventsId As String = "787baf05-9ad8-4973-99f4-ab6506e43bf8"
#End Region

    Public Property InitialPath As CodecsPdfOptions
    ' A creatable COM class must have a Public Sub New() 
    ' with no parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject.
    Public Sub New()
        Try


        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Never throws. Any failure, including a missing license file or engine, returns False with
    ''' the reason in vsError, which is left untouched on success.
    ''' </summary>
    Public Function InsertPDFPages(ByVal vsDestinationFile As String, ByVal viInsertPageNumber As Integer, _
                                   ByVal vsSourceFile As String, ByVal viFirstPageNumber As Integer, _
                                   ByVal viLastPageNumber As Integer, ByRef vsError As String) As Boolean
        '++++this function is used to insert pdf pages into a pdf file
        '++++at the exact page requested by user
        Dim objRasterCodec As RasterCodecs
        Dim strProgDir As String
        Dim strLicenseFilePath As String
        Dim strLicenseKey As String
        Dim strPlatForm As String
        Dim strLeadDir As String

        Try
            strProgDir = ""


            ' Both branches resolve to the 32-bit Program Files folder on 64-bit Windows, since a
            ' 32-bit process already gets that folder from ProgramFiles.
            If Environment.Is64BitProcess = True Then
                strProgDir = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)


            Else
                strProgDir = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
            End If

            strPlatForm = "Release 2013"

            strLeadDir = strProgDir + "\Ixletec International\Assemblies\" + strPlatForm + "\"

            strLicenseFilePath = strLeadDir + "LeadtoolsV18.lic"

            If Not File.Exists(strLicenseFilePath) Then
                Throw New Exception("Leadtools License file: LeadtoolsV18.lic, not found in: " & strLeadDir)
            End If
            strLicenseKey = "YOUR_LEADTOOLS_DEVELOPER_KEY"

            ' The toolkit must be licensed before any codec or PDF object below is created.
            RasterSupport.SetLicense(strLicenseFilePath, strLicenseKey)
            If Not File.Exists(strLeadDir + "Leadtools.PdfEngine.dll") Then
                Throw New Exception("Leadtools PDF Engine: Leadtools.PdfEngine.dll, not found in: " & strLeadDir)
            End If
            objRasterCodec = New RasterCodecs
            ' Points the PDF engine at the folder where Leadtools.PdfEngine.dll was just found.
            objRasterCodec.Options.Pdf.InitialPath = strLeadDir
            Dim objSourcePDFFile As New PDFFile(vsSourceFile)
            Dim objTargetPDFFile As New PDFFile(vsDestinationFile)
            ' Copies pages viFirstPageNumber through viLastPageNumber of the source into the
            ' destination at viInsertPageNumber.
            objTargetPDFFile.InsertPagesFrom(viInsertPageNumber, objSourcePDFFile, viFirstPageNumber, viLastPageNumber)
            Return True

        Catch ex As Exception
            vsError = ex.Message
            Return False
        End Try

    End Function
End Class
