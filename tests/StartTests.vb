Imports System.IO
Imports Xunit

Public Class StartTests
    Inherits ServiceTests

    <Fact>
    Sub ServiceStartsImportsOnItsFirstTickSkipsDisabledProfilesAndStops()
        Reset()
        ' The first profile is disabled and must only be logged. The second uses SSL on 1995,
        ' which works against a self-signed server because AcceptSelfSigned is 1.
        WriteProfiles({"ProfileName", "off", "Enabled", False, "SRVtype", "POP3", "Port", 1110},
                      {"ProfileName", "pop", "SRVtype", "POP3", "Port", 1995, "SSL", True})
        Dim undated = Mail("sender@example.com", "Invoice", "invoice.pdf", "notes.zip")
        ' Without a Date header, the import has to cope with a mail that has no date.
        undated.Headers.Remove(MimeKit.HeaderId.Date)
        Deliver(undated)
        Dim lockFile As String = Root & "service.lock"
        ' The service runs in its own mono-service process, and the lock file receives its process
        ' id for the kill below.
        Dim start As New ProcessStartInfo("mono-service", "-l:" & lockFile & " " & GetType(Service1).Assembly.Location) With {.UseShellExecute = False}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Process.Start(start).WaitForExit()

        ' Both waits share this one 60-second deadline.
        Dim deadline As Date = Now.AddSeconds(60)
        Do Until Files("files", "*invoice.pdf").Length = 1 Or Now > deadline
            Threading.Thread.Sleep(250)
        Loop
        ' Killing the process stops the service, which should log "email service is stopped".
        Process.Start("kill", File.ReadAllText(lockFile).Trim()).WaitForExit()
        Do Until LogText().Contains("email service is stopped") Or Now > deadline
            Threading.Thread.Sleep(250)
        Loop

        Assert.Single(Files("files", "*invoice.pdf"))
        Assert.Empty(Files("files", "*notes.zip"))
        ' The empty INBOX shows that the imported mail was removed from the server.
        Assert.Equal(0, Mailbox("INBOX", Function(f) f.Count))
        Dim log As String = LogText()
        Assert.Contains("email service is started", log)
        Assert.Contains("email profile is disabled, not imported", log)
        Assert.Contains("email service is stopped", log)
    End Sub
End Class
