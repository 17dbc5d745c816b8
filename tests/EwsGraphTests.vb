Imports System.IO
Imports MailKit.Search
Imports PdfSharp.Pdf.IO
Imports Xunit

Public Class EwsGraphTests
    Inherits ServiceTests

    <Fact>
    Sub EwsProfileImportsAndLeavesTheMailReadInTheMoveToFolder()
        Reset()
        WriteProfiles({"SRVtype", "EWS", "MailServer", "https://localhost:1993/EWS/Exchange.asmx", "FileType", "PDF", "DelMove", True, "MoveToFolderID", "Done"})
        Deliver(Mail("a@example.com", "One", "one.pdf"))
        Deliver(Mail("b@example.com", "Two", "two.pdf"))
        Service.StartDownload()
        Assert.Single(Files("files", "*one.pdf"))
        Assert.Single(Files("files", "*two.pdf"))
        ' The EWS import is checked over IMAP: an empty INBOX and both mails flagged seen in Done
        ' show that each was marked read and moved, not deleted.
        Assert.Equal(0, Mailbox("INBOX", Function(f) f.Count))
        Assert.Equal(2, Mailbox("Done", Function(f) f.Search(SearchQuery.Seen).Count))
    End Sub

    ''' <summary>
    ''' Both Graph tests share this setup and run; the secret given becomes the profile Password,
    ''' and the inbox folder path is returned for the assertions.
    ''' </summary>
    Private Shared Function GraphImport(secret As String) As String
        Reset()
        Dim inbox As String = Servers & "graph/import@localhost/inbox/"
        Directory.CreateDirectory(inbox)
        Mail("a@example.com", "One", "one.pdf").WriteTo(inbox & "m1.eml")
        Mail("b@example.com", "Two", "two.pdf").WriteTo(inbox & "m2.eml")
        'in the move-to folder, ten recent mails listed first, and one older than DelOldBackupDays on the next page
        Directory.CreateDirectory(Servers & "graph/import@localhost/done")
        Mail("c@example.com", "Old").WriteTo(Servers & "graph/import@localhost/done/old.eml")
        ' Backdated 31 days, its createdDateTime, which the stub takes from the file's write time,
        ' is older than DelOldBackupDays 30.
        File.SetLastWriteTime(Servers & "graph/import@localhost/done/old.eml", Now.AddDays(-31))
        ' Written last, these ten are the newest; listed newest first in pages of ten, they fill
        ' the first page of done and old.eml falls to a later page, so its absence at the end
        ' shows the next link was followed.
        For i As Integer = 0 To 9
            Mail("c@example.com", "Recent").WriteTo(Servers & "graph/import@localhost/done/r" & i & ".eml")
        Next
        WriteProfiles({"SRVtype", "Graph", "MailServer", "3f6d1c57-2b8e-4c1a-9d0e-5a7b8c9d0e1f", "UserName", "eMailService", "Password", secret,
                       "SharedMailboxEmail", "import@localhost", "InboxFolderID", "inbox", "MoveToFolderID", "done", "DelMove", True, "FileType", "PDF", "DelOldBackupFiles", True, "DelOldBackupDays", 30,
                       "DownloadOption", "email and attachments in one file (email first page)"})
        Service.StartDownload()
        Return inbox
    End Function

    <Fact>
    Sub GraphProfileImportsMarksReadAndMoves()
        Dim inbox As String = GraphImport(File.ReadAllText(Servers & "graph.secret").Trim())
        'each mail merged with its attachment, the mail first
        Assert.Equal({2, 2}, Files("files", "*.pdf").Select(Function(f) PdfReader.Open(f, PdfDocumentOpenMode.Import).PageCount))
        Assert.Empty(Directory.GetFiles(inbox))
        ' Two .read marks in done: the stub's move carries each imported mail's read mark along
        ' with it.
        Assert.Equal(2, Directory.GetFiles(Servers & "graph/import@localhost/done", "*.read").Length)
        Assert.Equal({"m1.eml", "m2.eml"}.Concat(Enumerable.Range(0, 10).Select(Function(i) "r" & i & ".eml")), Directory.GetFiles(Servers & "graph/import@localhost/done", "*.eml").Select(AddressOf Path.GetFileName).OrderBy(Function(f) f))
    End Sub

    <Fact>
    Sub GraphRefusalOfAWrongSecretIsLoggedAndNothingImported()
        ' With a wrong secret the token request gets 401, so the service must log the failure and
        ' leave both mails in the inbox.
        Dim inbox As String = GraphImport("wrong-secret")
        Assert.Empty(Files("files"))
        Assert.Equal(2, Directory.GetFiles(inbox).Length)
        Assert.Contains("ClientSecretCredential authentication failed", LogText())
    End Sub
End Class
