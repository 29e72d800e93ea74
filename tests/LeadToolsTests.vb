''' <summary>
''' InsertPDFPages returns False and fills err with the licence-file message when its licence file
''' can't be found.
''' </summary>
Public Class LeadToolsTests
    <Fact>
    Public Sub InsertPDFPagesNeedsTheLicenceFile()
        Dim err As String = ""
        Assert.False(New LeadTools().InsertPDFPages("target.pdf", 1, "source.pdf", 1, 2, err))
        Assert.StartsWith("Leadtools License file: LeadtoolsV18.lic, not found in: ", err)
    End Sub
End Class
