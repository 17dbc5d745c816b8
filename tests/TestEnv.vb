Imports System.IO
Imports MailKit
Imports MailKit.Net.Imap
Imports Microsoft.Data.Sqlite
Imports MimeKit
Imports PdfSharp.Pdf
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The settings, profiles, mailboxes and mails of the tests. The servers are the ones that
''' .ci/servers starts: Dovecot (user import, and import\shared), aiosmtpd and the Graph stand-in.
''' </summary>
Module TestEnv
    Public Const Root As String = "/tmp/emailservice-test/"
    Public Const Servers As String = "/tmp/emailservice-ci/"
    Public ReadOnly Service As Service1

    Sub New()
        'the registry first, as the files of Mono's registry: Globals reads it once, when first touched
        WriteKey("configuration", {"WorkingFolder", Root, "e-MailSyncTime", "1000", "LoggingToFile", "1", "LogPath", Root & "log/",
            "UseMDBPassword", "0", "AcceptSelfSigned", "1", "BackUpeMailOnDisk", "1", "BackUpeMailPath", Root & "backup/",
            "BackUpeMailDeleteAfter", "30", "SaveUnknownAttachment", "1", "SaveUnknownAttachmentPath", Root & "unknown/",
            "CreateIndexFile", "1", "DelChar", ";", "EnableAutoReply", "0", "AutoReplySuccess", "Imported.",
            "AutoReplyFailure", "Not imported.", "OutgoingSMTPsrv", "localhost", "OutgoingSMTPport", "2525",
            "OutgoingSMTPfromAddress", "import@localhost", "ImportBetweenEmail", "0", "ReplyForward", "1"})
        WriteKey("configuration/batchqueue", {"WatchFolder", Root & "watch/"})
        WriteKey("email", {"EWSversion", "Exchange2013_SP1", "BypassSLL", "1"})
        Service = New Service1()
    End Sub

    Private Sub WriteKey(subKey As String, values() As String)
        Dim folder As String = "/etc/mono/registry/LocalMachine/software/wow6432node/auto import - folder/" & subKey
        Directory.CreateDirectory(folder)
        Dim pairs = Enumerable.Range(0, values.Length \ 2).Select(Function(i) New XElement("value", New XAttribute("name", values(2 * i)), New XAttribute("type", "string"), values(2 * i + 1)))
        Call New XElement("values", pairs).Save(folder & "/values.xml")
    End Sub

    ''' <summary>Empties the test folder, the mailboxes, the Graph folders and what SMTP received.</summary>
    Sub Reset()
        For Each folder In {Root.TrimEnd("/"c), Servers & "graph"}
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Next
        'MONO_IOMAP would read the backslash of "import\shared" as a separator
        Process.Start("find", Servers & "mail -mindepth 1 -delete").WaitForExit()
        For Each reply In Directory.GetFiles(Servers & "smtp/new")
            File.Delete(reply)
        Next
        Directory.CreateDirectory(Root & "files")
        Globals.LoggingToFile = "1"
        Globals.EnableAutoReply = "0"
        Globals.AcceptSelfSigned = "1"
        Globals.LoggingForemail = "0"
        Globals.DelBackupFilesDateTime = Nothing
    End Sub

    ''' <summary>Writes Batch.mdb from the schema with one row a profile: name, value, name, value...</summary>
    Sub WriteProfiles(ParamArray profiles()() As Object)
        File.Delete(Root & "Batch.mdb")
        Using db As New SqliteConnection("Pooling=False;Data Source=" & Root & "Batch.mdb")
            db.Open()
            Using schema As SqliteCommand = db.CreateCommand()
                schema.CommandText = File.ReadAllText(RepoFile("setup/eMail.sql"))
                schema.ExecuteNonQuery()
            End Using
            For Each profile In profiles
                Dim values As Object() = {"ProfileName", "test", "Enabled", True, "MailServer", "localhost", "UserName", "import", "Password", "import-pw", "FilePath", Root & "files/"}.Concat(profile).ToArray()
                Dim columns As New Dictionary(Of String, Object)
                For i As Integer = 0 To values.Length - 1 Step 2
                    columns(values(i)) = values(i + 1)
                Next
                Using insert As SqliteCommand = db.CreateCommand()
                    insert.CommandText = "INSERT INTO eMail (" & String.Join(",", columns.Keys) & ") VALUES (" & String.Join(",", columns.Keys.Select(Function(c) "@" & c)) & ")"
                    For Each column In columns
                        insert.Parameters.AddWithValue("@" & column.Key, column.Value)
                    Next
                    insert.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    Function RepoFile(name As String) As String
        Dim folder As String = AppContext.BaseDirectory
        Do Until File.Exists(Path.Combine(folder, name))
            folder = Path.GetDirectoryName(folder.TrimEnd("/"c))
        Loop
        Return Path.Combine(folder, name)
    End Function

    ''' <summary>A mail with a text body and the named attachments; .pdf and .tif ones are real files.</summary>
    Function Mail(from As String, subject As String, ParamArray attachments() As String) As MimeMessage
        Dim body As New BodyBuilder With {.TextBody = "Body of " & subject}
        For Each name In attachments
            Using content As New MemoryStream()
                If name.EndsWith(".pdf") Then
                    Using document As New PdfDocument()
                        document.AddPage()
                        document.Save(content, False)
                    End Using
                ElseIf name.EndsWith(".tif") Then
                    Using image As New Drawing.Bitmap(200, 100)
                        image.Save(content, Drawing.Imaging.ImageFormat.Tiff)
                    End Using
                Else
                    content.Write({65, 66, 67}, 0, 3)
                End If
                body.Attachments.Add(name, content.ToArray())
            End Using
        Next
        Dim message As New MimeMessage({New MailboxAddress("", from)}, {New MailboxAddress("", "import@localhost")}, subject, body.ToMessageBody())
        message.Date = DateTimeOffset.Now
        Return message
    End Function

    ''' <summary>Opens a folder of a Dovecot mailbox for the work.</summary>
    Function Mailbox(Of T)(folderName As String, work As Func(Of IMailFolder, T), Optional user As String = "import") As T
        Using client As New ImapClient()
            client.Connect("localhost", 1143, Security.SecureSocketOptions.None)
            client.Authenticate(user, "import-pw")
            Dim folder As IMailFolder = client.GetFolder(folderName)
            folder.Open(FolderAccess.ReadWrite)
            Return work(folder)
        End Using
    End Function

    Sub Deliver(message As MimeMessage, Optional folderName As String = "INBOX", Optional flags As MessageFlags = MessageFlags.None, Optional user As String = "import", Optional received As DateTimeOffset? = Nothing)
        Mailbox(folderName, Function(f) f.Append(message, flags, If(received, DateTimeOffset.Now)), user)
    End Sub

    Function Files(folder As String, Optional pattern As String = "*") As String()
        Return If(Directory.Exists(Root & folder), Directory.GetFiles(Root & folder, pattern), {})
    End Function

    Function LogText() As String
        Return String.Concat(Files("log").Select(AddressOf File.ReadAllText))
    End Function
End Module

''' <summary>
''' The base of the test classes: its constructor has the registry written before a test method
''' runs, as Mono reads Globals, and so the registry, when it compiles a method that touches Globals.
''' </summary>
Public MustInherit Class ServiceTests
    Protected Sub New()
        Service.Timer1.Stop()
    End Sub
End Class
