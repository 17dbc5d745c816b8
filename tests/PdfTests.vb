Imports PdfSharp.Pdf.IO
Imports Xunit

Public Class PdfTests
    Inherits ServiceTests

    Private Shared Function PageText(pdfFile As String, page As Integer) As String
        ' -f and -l name the same page, so only that page is extracted, and - sends the text to
        ' standard output, which is read to its end.
        Dim pdftotext As Process = Process.Start(New ProcessStartInfo("pdftotext", "-f " & page & " -l " & page & " " & pdfFile & " -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Return pdftotext.StandardOutput.ReadToEnd()
    End Function

    Private Shared Function Import(downloadOption As String, fileType As String, subject As String, ParamArray attachments() As String) As String
        Reset()
        WriteProfiles({"SRVtype", "IMAP", "Port", 1143, "FileType", fileType, "DownloadOption", downloadOption})
        Deliver(Mail("a@example.com", subject, attachments))
        Service.StartDownload()
        ' The temporary folder must be left empty after a merge.
        Assert.Empty(Files("files/TMP"))
        Return Assert.Single(Files("files", "*.pdf"))
    End Function

    <Fact>
    Sub MailAndAttachmentsInOneFileMailFirstWithALowerCaseTif()
        Dim merged As String = Import("email and attachments in one file (email first page)", "PDF;TIF", "Scan", "invoice.pdf", "scan.tif")
        ' Three pages, one each: the mail page first, then the PDF and the lower-case .tif that
        ' the PDF;TIF FileType still admits.
        Assert.Equal(3, PdfReader.Open(merged, PdfDocumentOpenMode.Import).PageCount)
        Assert.Contains("Subject: Scan", PageText(merged, 1))
        Assert.Contains("Body of Scan", PageText(merged, 1))
    End Sub

    <Fact>
    Sub MailLastAndMailOnly()
        Dim merged As String = Import("email and attachments in one file (email last page)", "PDF", "Last", "invoice.pdf")
        ' With the mail last, page 1 is the attachment and page 2 is the mail.
        Assert.DoesNotContain("Subject: Last", PageText(merged, 1))
        Assert.Contains("Subject: Last", PageText(merged, 2))

        ' email only still yields a PDF, with the mail as its first page.
        Assert.Contains("Subject: Only", PageText(Import("email only", "email", "Only", "invoice.pdf"), 1))
    End Sub
End Class
