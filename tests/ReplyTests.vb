Imports System.IO
Imports MimeKit
Imports Xunit

Public Class ReplyTests
    Inherits ServiceTests

    <Fact>
    Sub SuccessTemplateAndFailureRepliesReachTheSenders()
        Reset()
        Globals.EnableAutoReply = "1"
        Globals.LoggingForemail = "1"
        ' One POP3 profile on port 1110 that accepts PDF files; WriteProfiles adds the defaults,
        ' user import and the files folder under Root.
        WriteProfiles({"SRVtype", "POP3", "Port", 1110, "FileType", "PDF"})
        Deliver(Mail("one@example.com", "One", "invoice.pdf"))
        ' One accepted and one rejected attachment, so this sender's reply carries the per-file
        ' status table checked below.
        Deliver(Mail("two@example.com", "Two", "invoice.pdf", "notes.zip"))
        ' Only a rejected attachment, so this sender should get the failure text.
        Deliver(Mail("none@example.com", "None", "notes.zip"))
        Service.StartDownload()
        Service.StartDownload()
        ' Split gives one more part than there are matches, so the minus one counts the
        ' connections: one for each StartDownload.
        Assert.Equal(2, Split(File.ReadAllText(Files("log", "*POP3TraceLog.log").Single()), "Connected to").Length - 1)

        ' ToDictionary throws on a repeated address, so each sender must get exactly one reply
        ' even though the download ran twice.
        Dim replies = Directory.GetFiles(Servers & "smtp/new").Select(Function(f) MimeMessage.Load(f)).ToDictionary(Function(m) m.To.Mailboxes.Single().Address)
        Assert.Equal("RE: One", replies("one@example.com").Subject)
        Assert.Equal("Imported.", replies("one@example.com").TextBody.Trim())
        Dim template As String = replies("two@example.com").TextBody
        Assert.StartsWith("Imported.", template)
        Assert.Contains("File Names" & vbTab & "Status", template)
        Assert.Contains("invoice.pdf" & vbTab & "File is ok and imported", template)
        Assert.Contains("notes.zip" & vbTab & "Wrong filetype, file is not imported", template)
        Assert.Equal("Not imported.", replies("none@example.com").TextBody.Trim())
    End Sub
End Class
