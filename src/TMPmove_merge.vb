Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports Limilabs.Mail
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

''' <summary>
''' The mail as PDF: the mail converted to a body PDF, and MoveMerge putting the body and the
''' attachments from eMailAttachmentPath\TMP into eMailAttachmentPath.
''' </summary>
Module TMPmove_merge
    Sub New()
        'PDFsharp reads Windows' fonts through GDI; elsewhere it is handed a font file
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then GlobalFontSettings.FontResolver = New FontFiles
    End Sub

    ''' <summary>
    ''' Writes the mail (From, To, Subject, Sent and its text) as eMailAttachmentPath\TMP\
    ''' MailUID_BODY.pdf, where the merge lists look for it, removes the conversion folder and
    ''' returns the PDF's path.
    ''' </summary>
    Function EML2pdf(emlFile As String, outFolder As String) As String
        Dim mail As IMail = New MailBuilder().CreateFromEml(File.ReadAllBytes(emlFile))
        Dim lines As New List(Of String) From {
            "From: " & String.Join("; ", mail.From.Select(Function(m) m.Address)),
            "To: " & String.Join("; ", mail.To.Select(Function(m) m.Address)),
            "Subject: " & mail.Subject,
            "Sent: " & mail.Date.ToString(),
            ""}
        lines.AddRange(Split(If(mail.GetBodyAsText(), ""), vbLf))

        Dim pdfFile As String = eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf"
        Dim font As New XFont("Arial", 10)
        Using document As New PdfDocument()
            Dim gfx As XGraphics = Nothing
            Dim y As Double = Double.MaxValue
            For Each line As String In lines
                Dim rest As String = line.TrimEnd(vbCr)
                Do
                    If y > 800 Then
                        gfx = XGraphics.FromPdfPage(document.AddPage())
                        y = 50
                    End If
                    'the longest part that fits the width, broken at a space where there is one
                    Dim take As Integer = rest.Length
                    Do While gfx.MeasureString(rest.Substring(0, take), font).Width > 515
                        take -= 1
                    Loop
                    If take < rest.Length AndAlso rest.LastIndexOf(" "c, take) > 0 Then take = rest.LastIndexOf(" "c, take)
                    gfx.DrawString(rest.Substring(0, take), font, XBrushes.Black, 40, y)
                    y += 14
                    rest = rest.Substring(take).TrimStart()
                Loop While rest <> ""
            Next
            My.Computer.FileSystem.CreateDirectory(eMailAttachmentPath & "TMP")
            document.Save(pdfFile)
        End Using
        Directory.Delete(outFolder, True)
        WriteToLogFile("Converted email to " & pdfFile)
        Return pdfFile
    End Function

    ''' <summary>
    ''' For the two "email and attachments in one file" options, the listed PDFs are merged, in the
    ''' order of the list, into one PDF in eMailAttachmentPath and removed. Then all that TMP still
    ''' holds (the body and the attachments of the other options, index files) is moved into
    ''' eMailAttachmentPath, so nothing stays behind in TMP.
    ''' </summary>
    Sub MoveMerge(downloadChoice As String, files As String())
        Dim tmpFolder As String = eMailAttachmentPath & "TMP\"
        If downloadChoice.StartsWith("email and attachments in one file") Then
            Using document As New PdfDocument()
                For Each pdfFile As String In files.Where(Function(f) f.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) AndAlso File.Exists(f))
                    Using source As PdfDocument = PdfReader.Open(pdfFile, PdfDocumentOpenMode.Import)
                        For Each page As PdfPage In source.Pages
                            document.AddPage(page)
                        Next
                    End Using
                    File.Delete(pdfFile)
                Next
                If document.PageCount > 0 Then
                    Dim mergedFile As String = eMailAttachmentPath & UniqueGUID.myGUID() & ".pdf"
                    document.Save(mergedFile)
                    WriteToLogFile("Merged email and attachments to " & mergedFile)
                End If
            End Using
        End If
        If Directory.Exists(tmpFolder) Then
            For Each tmpFile As String In Directory.GetFiles(tmpFolder)
                File.Move(tmpFile, eMailAttachmentPath & Path.GetFileName(tmpFile))
                WriteToLogFile("Move " & tmpFile & " to " & eMailAttachmentPath)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Hands PDFsharp the DejaVu Sans font file of Debian's fonts-dejavu-core for every typeface.
    ''' </summary>
    Private Class FontFiles
        Implements IFontResolver

        Public Function ResolveTypeface(familyName As String, isBold As Boolean, isItalic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            Return New FontResolverInfo("DejaVuSans")
        End Function

        Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
            Return File.ReadAllBytes("/usr/share/fonts/truetype/dejavu/" & faceName & ".ttf")
        End Function
    End Class
End Module

''' <summary>
''' A TIF attachment, every page, as a PDF.
''' </summary>
Public Class TIF2PDF
    ''' <summary>
    ''' Writes the PDF beside the TIF in its place, the TIF removed, and returns the PDF's path.
    ''' </summary>
    Public Shared Function Convert(tifFile As String) As String
        Dim pdfFile As String = Left(tifFile, InStrRev(tifFile, ".")) & "pdf"
        Using stream As New FileStream(tifFile, FileMode.Open), tif As Image = Image.FromStream(stream), document As New PdfDocument()
            For frame As Integer = 0 To tif.GetFrameCount(FrameDimension.Page) - 1
                tif.SelectActiveFrame(FrameDimension.Page, frame)
                Using png As New MemoryStream()
                    tif.Save(png, ImageFormat.Png)
                    Dim page As PdfPage = document.AddPage()
                    'Mono may report 0 dpi: then a pixel is a point
                    page.Width = tif.Width * 72 / If(tif.HorizontalResolution > 0, tif.HorizontalResolution, 72)
                    page.Height = tif.Height * 72 / If(tif.VerticalResolution > 0, tif.VerticalResolution, 72)
                    Using gfx As XGraphics = XGraphics.FromPdfPage(page), image As XImage = XImage.FromStream(png)
                        gfx.DrawImage(image, 0, 0, page.Width.Point, page.Height.Point)
                    End Using
                End Using
            Next
            document.Save(pdfFile)
        End Using
        File.Delete(tifFile)
        Return pdfFile
    End Function
End Class
