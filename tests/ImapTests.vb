Imports System.IO
Imports MailKit
Imports Xunit

Public Class ImapTests
    Inherits ServiceTests

    <Fact>
    Sub ImapProfileSavesAttachmentsOfAnUndatedMailBacksUpMovesAndTracesEachRunOnce()
        Reset()
        Globals.LoggingForemail = "1"
        WriteProfiles({"SRVtype", "IMAP", "Port", 1143, "FileType", "PDF", "DelMove", True, "DeleteMoveBox", "Done"})
        Dim undated = Mail("sender@example.com", "Invoice", "invoice.pdf", "notes.zip")
        ' Without a Date header the stub's IMail.Date is Nothing, which the import has to survive.
        undated.Headers.Remove(MimeKit.HeaderId.Date)
        Deliver(undated)
        Service.StartDownload()
        ' Two runs: the second finds INBOX empty, and the trace assertions below count one
        ' connection per run.
        Service.StartDownload()

        Assert.Single(Files("files", "*-*invoice.pdf"))
        Assert.StartsWith("sender@example.com;import@localhost;Invoice;", File.ReadAllText(Assert.Single(Files("files", "*invoice.idx"))))
        ' The zip matches no FileType entry and lands under unknown/test, while the raw mail is
        ' backed up once.
        Assert.Single(Files("unknown/test", "*notes.zip"))
        Assert.Single(Files("backup/test", "*.eml"))
        Assert.Equal(0, Mailbox("INBOX", Function(f) f.Count))
        Assert.Equal(1, Mailbox("Done", Function(f) f.Count))
        Dim trace As String = File.ReadAllText(Assert.Single(Files("log", "*iMAPTraceLog.log")))
        Assert.Contains("UID", trace)
        ' Split gives one more part than there are matches: two "Connected to" lines give three
        ' parts, so 2 means one connection per StartDownload.
        Assert.Equal(2, Split(trace, "Connected to").Length - 1)
        ' The protocol logger masks the login secret it detects, so the password must not show up.
        Assert.DoesNotContain("import-pw", trace)
    End Sub

    <Fact>
    Sub FilterPicksByFlagInAnotherFolderOfASharedMailboxAndImportedMailIsDeleted()
        Reset()
        Deliver(Mail("a@example.com", "Flagged", "flagged.pdf"), "Other", MessageFlags.Seen Or MessageFlags.Flagged, "import\shared")
        Deliver(Mail("a@example.com", "Seen", "seen.pdf"), "Other", MessageFlags.Seen, "import\shared")
        Deliver(Mail("a@example.com", "New", "new.pdf"), "Other", MessageFlags.None, "import\shared")
        Dim runs() As String = {"Flagged", "flagged", "Seen", "seen", "Unseen", "new"}
        ' i takes 0, 2 and 4, pairing each filter with the name it should import: Flagged with
        ' flagged, Seen with seen, Unseen with new; the flagged mail is also seen but is gone
        ' before the Seen run, so each run adds exactly one PDF, making 1, 2, then 3.
        For i As Integer = 0 To 4 Step 2
            WriteProfiles({"SRVtype", "IMAP", "Port", 1143, "InboxFolder", "Other", "Filter", runs(i), "UseSharedMailbox", True, "SharedMailboxEmail", "shared"})
            Service.StartDownload()
            Assert.Single(Files("files", "*" & runs(i + 1) & ".pdf"))
            Assert.Equal(i \ 2 + 1, Files("files", "*.pdf").Length)
        Next
        Assert.Equal(0, Mailbox("Other", Function(f) f.Count, "import\shared"))
    End Sub

    <Fact>
    Sub MailOlderThanDelOldBackupDaysLeavesTheMoveToFolderOnceADay()
        Reset()
        WriteProfiles({"SRVtype", "IMAP", "Port", 1143, "DelMove", True, "DeleteMoveBox", "Done", "DelOldBackupFiles", True, "DelOldBackupDays", 30})
        Dim old = Mail("a@example.com", "Old")
        ' 31 days back against DelOldBackupDays 30: the first run removes it from Done; delivered
        ' again the same day, it survives the second run, so both mails remain.
        old.Date = DateTimeOffset.Now.AddDays(-31)
        Deliver(old, "Done")
        Deliver(Mail("a@example.com", "Recent"), "Done")
        Service.StartDownload()
        Assert.Equal({"Recent"}, Mailbox("Done", Function(f) f.Fetch(0, -1, MessageSummaryItems.Envelope).Select(Function(m) m.Envelope.Subject).ToArray()))

        Deliver(old, "Done")
        Service.StartDownload()
        Assert.Equal(2, Mailbox("Done", Function(f) f.Count))
    End Sub

    <Fact>
    Sub SelfSignedCertificateIsRefusedWithoutAcceptSelfSigned()
        Reset()
        ' With self-signed acceptance off, the certificate's policy errors leave IsValid false in
        ' the stub's Validate, so the TLS handshake fails and nothing is imported.
        Globals.AcceptSelfSigned = "0"
        WriteProfiles({"SRVtype", "IMAP", "Port", 1993, "SSL", True})
        Deliver(Mail("a@example.com", "Invoice", "invoice.pdf"))
        Service.StartDownload()
        Assert.Empty(Files("files"))
        Assert.Contains("ERROR: An error occurred while attempting to establish an SSL or TLS connection", LogText())
    End Sub

    <Fact>
    Sub BatchListProfilesSaveIntoTheWatchFolder()
        Reset()
        Directory.CreateDirectory(Root & "watch")
        WriteProfiles({"SRVtype", "IMAP", "Port", 1143, "FileType", "BatchList.txt"})
        Deliver(Mail("a@example.com", "Batch", "BatchList.txt"))
        Service.StartDownload()
        Assert.True(File.Exists(Root & "watch/BatchList.txt"))
    End Sub

    <Fact>
    Sub BackupsOlderThanBackUpeMailDeleteAfterAreDeleted()
        Reset()
        WriteProfiles({"SRVtype", "IMAP", "Port", 1143})
        Directory.CreateDirectory(Root & "backup/test")
        File.WriteAllText(Root & "backup/test/old.eml", "")
        ' Backdated 31 days, the empty backup is expected to be gone after the run, leaving only
        ' the new mail's backup.
        File.SetLastWriteTime(Root & "backup/test/old.eml", Now.AddDays(-31))
        Deliver(Mail("a@example.com", "New"))
        Service.StartDownload()
        Assert.Single(Files("backup/test", "*.eml"))
        Assert.False(File.Exists(Root & "backup/test/old.eml"))
    End Sub
End Class
