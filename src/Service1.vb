Imports System.IO
Imports System.ServiceProcess
Imports System.Timers
Imports MsgReader.Outlook.Storage
Imports Limilabs.Client
Imports Limilabs.Client.POP3
Imports Limilabs.Client.IMAP
Imports Limilabs.Mail
Imports Limilabs.Mail.MIME
Imports Limilabs.Mail.Headers
Imports System.data
Imports System.data.OleDb

''' <summary>
''' A Windows service that periodically reads mail profiles from the eMail table of an Access
''' database and, for each enabled profile, pulls its messages over POP3 or IMAP, or hands the
''' profile to the EWS or Graph routines. Timer1 drives the process: each Elapsed tick optionally
''' checks a time-of-day window and then calls StartDownload. StartDownload uses the shared string
''' flag CheckStartOK ("1" idle, "0" busy) to skip a tick while an earlier run is still working. For
''' each profile row it copies the columns into shared fields that POP3download and iMAPdownload
''' read, so those two methods depend on a row having been loaded first. Per message, the download
''' methods set shared fields such as MailUID, OutgoingSMTPsubject, SuccessMail and
''' AttacmentFileCount before calling helpers like MoveMerge, CreateMailIndexFile and the auto-reply
''' senders, and then remove the message from the server.
''' </summary>
Public Class Service1

    ''' <summary>
    ''' Arms the polling timer when the service starts; no mail is fetched here, so the first
    ''' download happens only on the first Elapsed tick.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)

        WriteToLoGFile("email service is started")

        WriteToLogFile("Timer is enabled and set to " & eMailSyncTime)
        ' Timer1 raises Elapsed (handled in Timer1_Elapsed), and eMailSyncTime is used as its
        ' interval in milliseconds; System.Timers.Timer rejects an interval of zero or less with
        ' an exception.
        Timer1.Enabled = True
        Timer1.Interval = eMailSyncTime

    End Sub

    ''' <summary>
    ''' Only writes a log line when the service stops.
    ''' </summary>
    Protected Overrides Sub OnStop()

        WriteToLogFile("email service is stopped")

    End Sub

    ''' <summary>
    ''' Runs one full pass over all mail profiles and is called from Timer1_Elapsed. It builds the
    ''' Jet connection string, loads every row of the eMail table and dispatches each enabled row by
    ''' its server type. Because the download methods read the shared profile fields, rows are
    ''' handled strictly one after another.
    ''' </summary>
    Sub StartDownload()
        'this is the main sub

        'do not check for sync if oldsync is already running

        If CheckStartOK = "1" Then
            ' The guard is a plain string flag rather than a lock: a tick that arrives while an
            ' earlier pass still holds "0" logs and returns without doing anything.
            WriteToLogFile("CheckStartOK = 1 then start download email")
            ' Marked busy before any work starts; both the normal path and the Catch set it back
            ' to "1" so the next tick can run.
            CheckStartOK = "0"
        Else
            WriteToLogFile("CheckStartOK = 0, Not ready with the old loop")
            Exit Sub
        End If

        'check if there is a password on the access database file
        If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "UseMDBPassword", Nothing) = "1" Then 'Access database is password protected
            ' Used when the registry value UseMDBPassword is "1"; the stored MDBPassword is passed
            ' through base64Decode before it goes into the connection string. If the value is
            ' missing, GetValue returns Nothing, which does not equal "1", so the unprotected
            ' connection string is used instead.
            ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;" & "Data Source=" & WorkingFolder & "\Batch.mdb;" & "Jet OLEDB:Database Password=" & base64Decode(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "MDBPassword", Nothing))
            WriteToLogFile("Use password protected Access Database")
        Else  'Access database is NOT password protected 
            ' The database file is always WorkingFolder\Batch.mdb, opened through the Jet 4.0 OLE
            ' DB provider.
            ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;" & "Data Source=" & WorkingFolder & "\Batch.mdb;"
            WriteToLogFile("Use none password protected Access Database")
        End If


        ' Declared outside the Try so the Catch can dispose the connection if it was created
        ' before the failure.
        Dim cnJetcms As OleDbConnection
        Dim daJetcms As OleDbDataAdapter
        Dim dsJetcms As DataSet


        Try
            WriteToLogFile("Try open batch.mdb")

            cnJetcms = Nothing
            daJetcms = Nothing

            ' An exception from Open, for example a wrong password or a missing file, goes to the
            ' Catch before any profile is processed.
            cnJetcms = New OleDbConnection(ConnectionString)
            cnJetcms.Open()

            daJetcms = New OleDbDataAdapter("select * from eMail", cnJetcms)

            dsJetcms = New DataSet

            ' Fill loads the whole eMail table into Tables(0); each row is one mail profile,
            ' processed in the order the provider returns them.
            daJetcms.Fill(dsJetcms)

            For Each rowEmailProfile As DataRow In dsJetcms.Tables(0).Rows
                'check if Profile is enabled.
                If rowEmailProfile.Item("Enabled") = False Then
                    ' A disabled profile is only logged and skipped; none of its fields are copied
                    ' into the shared variables.
                    WriteToLogFile("email profile is disabled, not imported")
                Else

                    ' These shared fields carry the current profile into POP3download,
                    ' iMAPdownload and the other routines. Each one keeps its value until the next
                    ' enabled row overwrites it.
                    eMailServer = rowEmailProfile.Item("MailServer")
                    eMailType = rowEmailProfile.Item("SRVtype")
                    eMailPort = rowEmailProfile.Item("Port")
                    eMailUsername = rowEmailProfile.Item("UserName")
                    eMailPassword = rowEmailProfile.Item("Password")
                    eMailAttachmentPath = rowEmailProfile.Item("FilePath")
                    eMailattachmentFile = rowEmailProfile.Item("FileType")
                    eMailSSLonoff = rowEmailProfile.Item("SSL")
                    emailProfileName = rowEmailProfile.Item("ProfileName")
                    InboxFolder = rowEmailProfile.Item("InboxFolder")
                    eMailfilter = rowEmailProfile.Item("Filter")
                    emailDeleteMove = rowEmailProfile.Item("DelMove")
                    emailDeleteMoveBox = rowEmailProfile.Item("DeleteMoveBox")
                    DownloadOption = rowEmailProfile.Item("DownloadOption")
                    UseSharedMailbox = rowEmailProfile.Item("UseSharedMailbox")
                    SharedMailboxEmail = rowEmailProfile.Item("SharedMailboxEmail")
                    eMailDelOldBackupFiles = rowEmailProfile.Item("DelOldBackupFiles")
                    eMailDelOldBackupDays = rowEmailProfile.Item("DelOldBackupDays")
                    ' ToString turns a DBNull in InboxFolderID or MoveToFolderID into an empty
                    ' string instead of failing.
                    InboxFolderID = rowEmailProfile.Item("InboxFolderID").ToString
                    emailMoveToFolderID = rowEmailProfile.Item("MoveToFolderID").ToString


                    ' SRVtype decides the protocol: "POP3", "IMAP" and "EWS" are matched exactly,
                    ' and any other value, including an empty one, falls through to the Graph
                    ' branch.
                    If eMailType = "POP3" Then
                        WriteToLogFile("email type is POP3")

                        'start downloading
                        POP3download()

                    ElseIf eMailType = "IMAP" Then
                        WriteToLogFile("email type is IMAP")

                        'start downloading
                        iMAPdownload()

                    ElseIf eMailType = "EWS" Then
                        WriteToLogFile("email type is EWS")

                        EWS.Download()

                    Else
                        ' Every SRVtype that is not POP3, IMAP or EWS lands here and is logged as
                        ' Graph.
                        WriteToLogFile("eMailType = Graph")

                        ' DownloadGraphMailAsync is not awaited; the loop below instead polls
                        ' ReadyForNextRow every 100 ms and moves on only once it reads "1". This
                        ' keeps the shared profile fields unchanged while the Graph download is
                        ' using them.
                        ReadyForNextRow = "0"
                        Graph.DownloadGraphMailAsync()
                        Do Until ReadyForNextRow = "1"
                            Threading.Thread.Sleep(100)
                        Loop

                    End If
                End If



                WriteToLogFile("goto next row in DB")

            Next

            'set date on DelBackupFilesDateTime
            DelBackupFilesDateTime = Now.Date

            ' Reached only when every row was handled without an exception. DelBackupFilesDateTime
            ' has just been set to today's date, so the backup-folder purge in iMAPdownload runs
            ' on the first pass of a day and is skipped on later passes that day.
            cnJetcms.Close()
            cnJetcms.Dispose()
            cnJetcms = Nothing


        Catch ex As Exception
            ' Any failure stops the rest of this pass: the remaining profiles wait for the next
            ' tick. It is reported to the event log with id 8002 and to the text log.
            Dim myLog As New EventLog(sLog, sMachine, sSource)
            myLog.WriteEntry(ex.Message, EventLogEntryType.Error, 8002)

            WriteToLogFile("ERROR: " & ex.Message)
            If cnJetcms IsNot Nothing Then cnJetcms.Dispose()
            ' Sets the flag back to idle so that a failed pass does not block every later tick.
            CheckStartOK = "1"
        End Try


        ' Runs after both the normal path and a handled failure.
        WriteToLogFile("Set CheckStartOK to 1")
        CheckStartOK = "1"

    End Sub

    ''' <summary>
    ''' Downloads every message of the current POP3 profile. For each message it reads the header
    ''' fields into shared variables, optionally writes a backup copy, converts the message to PDF
    ''' unless the option is attachments only, and saves attachments that match the profile's file
    ''' types. It then merges them through MoveMerge, deletes the message on the server and
    ''' optionally sends an auto-reply. POP3 has no folders or flags, so InboxFolder, Filter and
    ''' DelMove are not used here.
    ''' </summary>
    Sub POP3download()
        Dim myAttachmentfiles As New ArrayList
        Dim emailTraceListener As MyListener = Nothing


        ' When mail tracing is on, the library log is routed to a per-day trace file. The name
        ' joins year, month and day without zero padding, so month 3 and day 5 give
        ' "-3-5-POP3TraceLog.log". The listener is removed after the Try.
        If LoggingForemail = "1" Then
            Limilabs.Mail.Log.Enabled = True
            emailTraceListener = New MyListener(LogPath & Now.Year & "-" & Now.Month & "-" & Now.Day & "-POP3TraceLog.log")
            Trace.Listeners.Add(emailTraceListener)
            Trace.AutoFlush = True
        End If
        Try
            WriteToLogFile("Try POP3 download")

            ' The Using block disposes the client even when an exception leaves the loop early.
            Using pop3 As New Pop3
                ' Self-signed acceptance is opt-in; ValidateCertificate then tolerates only chain
                ' and name-mismatch errors.
                If AcceptSelfSigned = "1" Then AddHandler pop3.ServerCertificateValidate, AddressOf ValidateCertificate
                ' With SSL on, the connection uses TLS from the first byte (ConnectSSL); otherwise
                ' it is a plain connection on the same configured port.
                If eMailSSLonoff = True Then 'ssl is enabled
                    WriteToLogFile("POP3 SSL is on")
                    pop3.ConnectSSL(eMailServer, eMailPort)
                Else 'ssl is disabled
                    WriteToLogFile("POP3 SSL is off")
                    pop3.Connect(eMailServer, eMailPort)
                End If

                ' UseBestLogin lets the library choose the login method the server offers for
                ' these credentials.
                pop3.UseBestLogin(eMailUsername, eMailPassword)

                ' GetAll returns the UIDs of all messages currently in the mailbox; every one of
                ' them goes through the loop.
                Dim uids As List(Of String) = pop3.GetAll()
                WriteToLogFile("Try downloading all emails")
                For Each uid As String In uids
                    ' The merge list is per message, so it is emptied before each new mail.
                    myAttachmentfiles.Clear()
                    MailUID = uid
                    ' The message is fetched here for parsing; the backup and conversion steps
                    ' below fetch the same UID again, so one mail can be downloaded up to three
                    ' times.
                    Dim eml As IMail = New MailBuilder().CreateFromEml(pop3.GetMessageByUID(uid))

                    WriteToLogFile("get mail")

                    ' With several From addresses, only the last one is left in
                    ' OutgoingSMTPtoAddress.
                    For Each mailboxFrom As MailBox In eml.From
                        OutgoingSMTPtoAddress = mailboxFrom.Address
                        WriteToLogFile("From: " & OutgoingSMTPtoAddress)
                    Next

                    ' With several To addresses, only the last one is left in MailtoAddress.
                    For Each mailboxTo As MailBox In eml.To

                        MailtoAddress = mailboxTo.Address
                        WriteToLogFile("To: " & MailtoAddress)


                    Next

                    ' In VB, comparing a string to Nothing with = is also True for an empty
                    ' string, so both a missing subject and an empty subject become the literal
                    ' text "Nothing".
                    If eml.Subject = Nothing Then
                        OutgoingSMTPsubject = "Nothing"
                    Else
                        OutgoingSMTPsubject = eml.Subject
                    End If
                    WriteToLogFile("Subject: " & OutgoingSMTPsubject)

                    OutgoingSMTPbody = eml.GetBodyAsText()
                    OutgoingSMTPsentdate = eml.Date.ToString
                    WriteToLogFile("Sent: " & OutgoingSMTPsentdate)

                    ' This count later decides between the templated auto-reply, which gets the
                    ' per-file status list, and the plain one.
                    AttacmentFileCount = eml.Attachments.Count

                    'create new attachment file list
                    Dim MyAttachmentFilelist As New AttachmentFiles
                    ' Collects each attachment's name with status OK or NG for
                    ' SendAutoReplyTemplate.
                    MyAttachmentFilelist.FileNameHeader = "File Names"
                    MyAttachmentFilelist.FileStatusHeader = "Status"


                    'BACKUP email on disk first
                    If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "BackUpeMailOnDisk", Nothing) = "1" Then
                        ' Backup runs when the registry value BackUpeMailOnDisk is "1". The file
                        ' goes to BackUpeMailPath plus the profile name, named with today's
                        ' yyyyMMdd and the UID; for profile "Sales" and UID "abc" that gives
                        ' Sales\yyyyMMdd_abc.eml. BackUpeMailPath is concatenated directly, so it
                        ' must end with a separator.
                        Dim eml_bytes As Byte() = pop3.GetMessageByUID(uid)

                        ' CreateDirectory does nothing if the folder already exists, so this is
                        ' repeated for every message.
                        My.Computer.FileSystem.CreateDirectory(BackUpeMailPath & emailProfileName)

                        'check for support for direct path
                        Dim outPath As String = System.String.Format(BackUpeMailPath & emailProfileName & "\" & Format(DateTime.Now(), "yyyyMMdd") & "_{0}.eml", uid)
                        File.WriteAllBytes(outPath, eml_bytes)

                        WriteToLogFile("Backup mail to disk")

                    End If

                    ' For every option except "Attachments only", the raw message is written to a
                    ' fresh folder under WorkingFolder\TMP and converted to PDF by EML2pdf.
                    If DownloadOption <> "Attachments only" Then
                        'make a TMP map to convert the email and attachments to pdf

                        TMPUIDfolder = (Left(System.Guid.NewGuid.ToString(), 10))

                        'create stream object
                        Dim eml_bytes As Byte() = pop3.GetMessageByUID(uid)


                        ' A failure while writing or converting skips to the next message through
                        ' Continue For. This also skips the delete, the auto-reply and the
                        ' SuccessMail reset for this message.
                        Try
                            My.Computer.FileSystem.CreateDirectory(WorkingFolder & "\TMP\" & TMPUIDfolder)

                            'check for support for direct path
                            Dim outPath As String = System.String.Format(WorkingFolder & "\TMP\" & TMPUIDfolder & "\mail.eml", uid)
                            ' The format string has no {0} placeholder, so uid is ignored and the
                            ' file is always named mail.eml inside the per-message folder.
                            File.WriteAllBytes(outPath, eml_bytes)


                            WriteToLogFile("Save EML to disk for conversion")

                            EML2pdf(WorkingFolder & "\TMP\" & TMPUIDfolder & "\mail.eml", WorkingFolder & "\TMP\" & TMPUIDfolder)
                        Catch ex As Exception
                            WriteToLogFile("ERROR: " & ex.Message)
                            'without the mail as PDF the mail stays on the server
                            Continue For
                        End Try

                    End If




                    ' FileType "email" means only the message body is imported: MoveMerge gets
                    ' "email only" with no files, and the attachments are not looked at.
                    If eMailattachmentFile = "email" Then
                        WriteToLogFile("Only download email from email")
                        MoveMerge("email only", Nothing)
                        SuccessMail = "1"
                    Else
                        For Each m As MimeData In eml.Attachments

                            ' When FileType is BatchList.txt or BatchDelete.txt, every attachment
                            ' is saved under its own name into the WatchFolder from the registry,
                            ' whatever its extension. A failed save is only logged and the loop
                            ' goes on.
                            If eMailattachmentFile = "BatchList.txt" Or eMailattachmentFile = "BatchDelete.txt" Then
                                WriteToLogFile("Found BatchList.txt or BatchDelete.txt, move to WatchedFolder for BatchDelete")

                                Dim WatchFolder As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration\BatchQueue", "WatchFolder", Nothing)

                                Try
                                    m.Save(WatchFolder & m.SafeFileName)
                                Catch ex As Exception
                                    WriteToLogFile("ERROR: " & ex.Message)
                                End Try
                            Else


                                ' InStrRev gives the 1-based position of the last dot, which as a
                                ' 0-based Substring start skips the dot; at most three characters
                                ' are then taken and upper-cased. For "scan.pdf", InStrRev is 5,
                                ' so the result is "PDF"; "a.jpeg" gives "JPE"; a name without a
                                ' dot gives its first three characters. Contains is
                                ' case-sensitive, so FileType must list extensions in upper case.
                                If eMailattachmentFile.Contains(UCase(m.FileName.Substring(InStrRev(m.FileName, "."), Math.Min(3, m.FileName.Length - InStrRev(m.FileName, "."))))) Then

                                    WriteToLogFile("Try downloading file: " & m.FileName)

                                    Dim myAttachmentFile As String
                                    ' "Attachments only" saves straight into the import path.
                                    ' Every other option saves into a TMP subfolder and queues the
                                    ' file for merging. Each name is prefixed with
                                    ' UniqueGUID.myGUID.
                                    If DownloadOption = "Attachments only" Then
                                        'save attachment directly in Auto import Folder

                                        myAttachmentFile = eMailAttachmentPath & UniqueGUID.myGUID & m.SafeFileName

                                    Else
                                        'save attachment in TMP folder for merging
                                        myAttachmentFile = eMailAttachmentPath & "TMP\" & UniqueGUID.myGUID & m.SafeFileName
                                        My.Computer.FileSystem.CreateDirectory(eMailAttachmentPath & "TMP")
                                        'fill arraylist with attachment files for merging

                                        myAttachmentfiles.Add(myAttachmentFile)

                                    End If

                                    ' A save failure here is not caught locally: it ends the whole
                                    ' POP3 loop through the outer Catch, and the current message
                                    ' and all later ones stay on the server.
                                    m.Save(myAttachmentFile)

                                    ' SuccessMail becomes "1" as soon as any matching attachment
                                    ' has been saved, and it is reset to "0" after each message.
                                    SuccessMail = "1"

                                    WriteToLogFile("Download attachment with correct filetype to " & myAttachmentFile)

                                    'create mail index file in import folder
                                    CreateMailIndexFile(myAttachmentFile)

                                    MyAttachmentFilelist.Items.Add(New AttachmentItem(m.FileName, AttachmentFileStatusOK))

                                Else
                                    'not an allowed filetype
                                    'write unknown attachment to disk
                                    If SaveUnknownAttachment = "1" Then
                                        ' Unmatched attachments are saved only when
                                        ' SaveUnknownAttachment is "1", into a per-profile folder;
                                        ' they are listed with status NG either way.
                                        My.Computer.FileSystem.CreateDirectory(SaveUnknownAttachmentPath & emailProfileName)
                                        m.Save(SaveUnknownAttachmentPath & emailProfileName & "\" & UniqueGUID.myGUID & m.SafeFileName)
                                        WriteToLogFile("Save unknown attachment to disk")
                                    End If

                                    MyAttachmentFilelist.Items.Add(New AttachmentItem(m.FileName, AttachmentFileStatusNG))


                                End If


                            End If

                            WriteToLogFile("Get next attachment")

                        Next
                        'Move email and attachments in one file (email first page) to one file
                        If DownloadOption = "" Or DownloadOption = "Attachments only" Then
                            'only attachments selected
                        Else
                            If DownloadOption = "email and attachments in one file (email first page)" Then
                                ' The body PDF path is built from MailUID as
                                ' eMailAttachmentPath\TMP\<uid>_BODY.pdf. With attachments [A, B],
                                ' "first page" gives [BODY, A, B] and "last page" gives [A, B,
                                ' BODY]; any other non-empty option is merged without the body.
                                myAttachmentfiles.Insert(0, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                            End If
                            If DownloadOption = "email and attachments in one file (email last page)" Then
                                myAttachmentfiles.Insert(myAttachmentfiles.Count, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                            End If
                            ' ToArray(GetType(String)) turns the ArrayList into a String array in
                            ' list order, which MoveMerge receives as the merge order.
                            MoveMerge(DownloadOption, myAttachmentfiles.ToArray(GetType(String)))
                        End If
                    End If

                    WriteToLogFile("Delete mail on server")
                    ' Each message that gets this far is marked for deletion, whether or not any
                    ' attachment matched. POP3 servers carry out deletion marks only when the
                    ' session ends normally.
                    pop3.DeleteMessageByUID(uid)


                    'send Auto Reply
                    If EnableAutoReply = "1" Then
                        WriteToLogFile("Send an autoreply")

                        ' More than one attachment sends the template with the status list; zero
                        ' or one sends the plain reply.
                        If AttacmentFileCount > 1 Then
                            SendAutoReplyTemplate(MyAttachmentFilelist)
                        Else
                            SendAutoReply()
                        End If
                    Else
                        WriteToLogFile("Do not send autoreply")
                    End If

                    ' Reset so that the next message starts with no success recorded.
                    SuccessMail = "0"
                    WriteToLogFile("Reset successmail trigger and go to next mail")

                Next
                pop3.Close()
                SuccessMail = "0"
            End Using

        Catch ex As Exception
            ' Connection, login or per-message failures abandon the remaining messages of this
            ' profile. They are logged with event id 8003.
            Dim myLog As New EventLog(sLog, sMachine, sSource)
            myLog.WriteEntry(ex.Message, EventLogEntryType.Error, 8003)

            WriteToLogFile("ERROR: " & ex.Message)

        End Try
        ' The trace listener is detached even after an error, so the next profile does not add a
        ' second listener.
        If emailTraceListener IsNot Nothing Then Trace.Listeners.Remove(emailTraceListener)
        WriteToLogFile("Call delete old files")
        ' DeleteOldFiles runs once after each POP3 profile, also after a failed one.
        DeleteOldFiles()

    End Sub

    ''' <summary>
    ''' Downloads the current IMAP profile's messages with the same per-message pipeline as
    ''' POP3download. IMAP adds shared-mailbox login, folder selection, a flag-based search filter,
    ''' TIF-to-PDF conversion before merging, marking merged mail as seen, and moving or deleting
    ''' it. It ends with an optional once-a-day purge of the backup folder.
    ''' </summary>
    Sub iMAPdownload()
        Dim myAttachmentfiles As New ArrayList
        Dim emailTraceListener As MyListener = Nothing

        ' Same per-day trace file setup as the POP3 path, with an "-iMAPTraceLog.log" suffix.
        If LoggingForemail = "1" Then
            Limilabs.Mail.Log.Enabled = True
            emailTraceListener = New MyListener(LogPath & Now.Year & "-" & Now.Month & "-" & Now.Day & "-iMAPTraceLog.log")
            Trace.Listeners.Add(emailTraceListener)
            Trace.AutoFlush = True
        End If

        Try
            WriteToLogFile("Try downloading iMAP mail")

            Using imap As New Imap

                If AcceptSelfSigned = "1" Then AddHandler imap.ServerCertificateValidate, AddressOf ValidateCertificate
                If eMailSSLonoff = True Then 'ssl is enabled
                    WriteToLogFile("iMAP SSL is on")
                    imap.ConnectSSL(eMailServer, eMailPort)
                Else 'ssl is disabled
                    WriteToLogFile("iMAP SSL is off")
                    imap.Connect(eMailServer, eMailPort)

                End If

                ' For a shared mailbox, the login name becomes "user\sharedaddress" and the plain
                ' Login method is used; otherwise the library chooses the login method.
                If UseSharedMailbox = True Then
                    WriteToLogFile("Use Shared emailbox = true")
                    imap.Login(eMailUsername & "\" & SharedMailBoxEmail, eMailPassword)
                Else
                    WriteToLogFile("Use Shared emailbox = false")

                    imap.UseBestLogin(eMailUsername, eMailPassword)

                End If

                ' The comparison is case-sensitive: only the exact text "INBOX" uses SelectInbox,
                ' and any other name, including "Inbox", is opened with Select.
                If InboxFolder <> "INBOX" Then
                    imap.Select(InboxFolder)
                Else
                    imap.SelectInbox()
                End If

                WriteToLogFile("Get mail from mailfolder: " & InboxFolder)

                Dim uids As List(Of Long)


                ' Filter maps to an IMAP search flag; any value other than Unseen, Seen or
                ' Flagged, including "All", searches all messages.
                If eMailfilter = "All" Then
                    uids = imap.Search(Flag.All)
                ElseIf eMailfilter = "Unseen" Then
                    uids = imap.Search(Flag.Unseen)
                ElseIf eMailfilter = "Seen" Then
                    uids = imap.Search(Flag.Seen)
                ElseIf eMailfilter = "Flagged" Then
                    uids = imap.Search(Flag.Flagged)
                Else
                    uids = imap.Search(Flag.All)
                End If


                For Each uid As Long In uids

                    WriteToLogFile("Get every mail")
                    myAttachmentfiles.Clear()
                    MailUID = uid
                    ' The parsed copy comes from this first fetch; the backup and conversion steps
                    ' each fetch the message again by UID.
                    Dim eml_bytes As Byte() = imap.GetMessageByUID(uid)
                    Dim eml As IMail = New MailBuilder().CreateFromEml(eml_bytes)
                    For Each mailboxFrom As MailBox In eml.From
                        OutgoingSMTPtoAddress = mailboxFrom.Address
                        ' A sender without an address is replaced by a fixed placeholder, so
                        ' OutgoingSMTPtoAddress is never left empty.
                        If OutgoingSMTPtoAddress = Nothing Then
                            OutgoingSMTPtoAddress = "NoName@address.com"
                        End If

                        WriteToLogFile("From: " & OutgoingSMTPtoAddress)
                    Next

                    For Each mailboxTo As MailBox In eml.To
                        MailtoAddress = mailboxTo.Address

                        WriteToLogFile("To: " & MailtoAddress)
                    Next

                    ' As in the POP3 path, both a missing and an empty subject become the literal
                    ' "Nothing".
                    If eml.Subject = Nothing Then
                        OutgoingSMTPsubject = "Nothing"
                    Else
                        OutgoingSMTPsubject = eml.Subject
                    End If

                    WriteToLogFile("Subject: " & OutgoingSMTPsubject)


                    OutgoingSMTPbody = eml.GetBodyAsText()

                    OutgoingSMTPsentdate = eml.Date.ToString
                    WriteToLogFile("Sent: " & OutgoingSMTPsentdate)

                    AttacmentFileCount = eml.Attachments.Count

                    WriteToLogFile("Attachment Count = " & AttacmentFileCount)

                    'create new attachment file list
                    Dim MyAttachmentFilelist As New AttachmentFiles
                    MyAttachmentFilelist.FileNameHeader = "File Names"
                    MyAttachmentFilelist.FileStatusHeader = "Status"

                    'BACKUP email on disk first
                    If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "BackUpeMailOnDisk", Nothing) = "1" Then
                        ' Backup copy, written with the same yyyyMMdd_uid naming and
                        ' trailing-separator rule as the POP3 path.
                        Dim eml_bytes_backup As Byte() = imap.GetMessageByUID(uid)

                        My.Computer.FileSystem.CreateDirectory(BackUpeMailPath & emailProfileName)

                        'check for support for direct path
                        Dim outPath As String = System.String.Format(BackUpeMailPath & emailProfileName & "\" & Format(DateTime.Now(), "yyyyMMdd") & "_{0}.eml", uid)
                        File.WriteAllBytes(outPath, eml_bytes_backup)

                        WriteToLogFile("Backup email to disk")

                    End If

                    ' Except for "Attachments only", the message is converted to PDF in a fresh
                    ' folder under WorkingFolder\TMP; a failure skips to the next message and
                    ' leaves the message in its folder.
                    If DownloadOption <> "Attachments only" Then
                        'make a TMP map to convert the email and attachments to pdf

                        TMPUIDfolder = (Left(System.Guid.NewGuid.ToString(), 10))

                        'create stream object
                        Dim eml_bytes_convert As Byte() = imap.GetMessageByUID(uid)


                        Try
                            My.Computer.FileSystem.CreateDirectory(WorkingFolder & "\TMP\" & TMPUIDfolder)

                            'check for support for direct path
                            Dim outPath As String = System.String.Format(WorkingFolder & "\TMP\" & TMPUIDfolder & "\mail.eml", uid)
                            File.WriteAllBytes(outPath, eml_bytes_convert)


                            EML2pdf(WorkingFolder & "\TMP\" & TMPUIDfolder & "\mail.eml", WorkingFolder & "\TMP\" & TMPUIDfolder)
                        Catch ex As Exception
                            WriteToLogFile("ERROR: " & ex.Message)
                            'without the mail as PDF the mail stays on the server
                            Continue For
                        End Try

                    End If


                    ' "email" as FileType imports only the message body; the attachments are
                    ' ignored.
                    If eMailattachmentFile = "email" Then
                        WriteToLogFile("Only download email from email")
                        MoveMerge("email only", Nothing)
                        SuccessMail = "1"
                    Else
                        For Each m As MimeData In eml.Attachments

                            ' Batch list files go unfiltered into the registry WatchFolder; save
                            ' errors are logged and the loop continues.
                            If eMailattachmentFile = "BatchList.txt" Or eMailattachmentFile = "BatchDelete.txt" Then
                                WriteToLogFile("Found BatchList.txt or BatchDelete.txt, move to WatchedFolder for BatchDelete")

                                Dim WatchFolder As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration\BatchQueue", "WatchFolder", Nothing)

                                Try
                                    m.Save(WatchFolder & m.SafeFileName)
                                Catch ex As Exception
                                    WriteToLogFile("ERROR: " & ex.Message)
                                End Try
                            Else


                                ' The same three-character, upper-case extension test as in
                                ' POP3download: "report.pdf" gives "PDF", which must appear in
                                ' FileType.
                                If eMailattachmentFile.Contains(UCase(m.FileName.Substring(InStrRev(m.FileName, "."), Math.Min(3, m.FileName.Length - InStrRev(m.FileName, "."))))) Then

                                    WriteToLogFile("Try downloading file: " & m.FileName)

                                    Dim myAttachmentFile As String
                                    ' "Attachments only" saves into the import path, and every
                                    ' other option into its TMP subfolder; unlike the POP3 path,
                                    ' the queueing for the merge happens after the save.
                                    If DownloadOption = "Attachments only" Then
                                        myAttachmentFile = eMailAttachmentPath & UniqueGUID.myGUID & m.SafeFileName

                                    Else
                                        My.Computer.FileSystem.CreateDirectory(eMailAttachmentPath & "TMP")
                                        myAttachmentFile = eMailAttachmentPath & "TMP\" & UniqueGUID.myGUID & m.SafeFileName
                                    End If
                                    SuccessMail = "1"


                                    WriteToLogFile("Save correct attachment file to " & myAttachmentFile)



                                    m.Save(myAttachmentFile)

                                    ' Only files bound for merging are converted: a path
                                    ' containing ".TIF" (this also matches ".TIFF") is replaced by
                                    ' the path TIF2PDF.Convert returns. Both the merge list and
                                    ' CreateMailIndexFile then get the converted file.
                                    If DownloadOption <> "Attachments only" Then
                                        'check if attachment is TIFF if so convert to PDF
                                        If UCase(myAttachmentFile).Contains(".TIF") Then
                                            WriteToLogFile("Try to convert TIF to PDF")
                                            myAttachmentFile = TIF2PDF.Convert(myAttachmentFile)

                                        End If
                                        'fill arraylist with attachment files for merging
                                        myAttachmentfiles.Add(myAttachmentFile)

                                    End If


                                    'create mail index file in import folder
                                    CreateMailIndexFile(myAttachmentFile)

                                    ' Listed as OK for the templated auto-reply.
                                    MyAttachmentFilelist.Items.Add(New AttachmentItem(m.FileName, AttachmentFileStatusOK))

                                Else
                                    'not an allowed filetype
                                    'write unknown attachment to disk
                                    If SaveUnknownAttachment = "1" Then
                                        ' Unmatched attachments are kept only when
                                        ' SaveUnknownAttachment is "1", and are always listed as
                                        ' NG.
                                        My.Computer.FileSystem.CreateDirectory(SaveUnknownAttachmentPath & emailProfileName)
                                        WriteToLogFile("Save wrong filetype to " & SaveUnknownAttachmentPath & emailProfileName & "\" & UniqueGUID.myGUID & m.SafeFileName)
                                        m.Save(SaveUnknownAttachmentPath & emailProfileName & "\" & UniqueGUID.myGUID & m.SafeFileName)
                                    End If

                                    MyAttachmentFilelist.Items.Add(New AttachmentItem(m.FileName, AttachmentFileStatusNG))

                                End If


                            End If

                            WriteToLogFile("Get next attachment")


                        Next
                        'Move email and attachments in one file (email first page) to one file
                        If DownloadOption = "" Or DownloadOption = "Attachments only" Then
                            'only attachments selected
                        Else
                            If DownloadOption = "email and attachments in one file (email first page)" Then
                                ' The body PDF goes first or last in the merge order, as in the
                                ' POP3 path; for example [A, B] becomes [BODY, A, B] for "first
                                ' page".
                                myAttachmentfiles.Insert(0, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                            End If
                            If DownloadOption = "email and attachments in one file (email last page)" Then
                                myAttachmentfiles.Insert(myAttachmentfiles.Count, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                            End If
                            MoveMerge(DownloadOption, myAttachmentfiles.ToArray(GetType(String)))

                            ' Marked as seen only after a merge; the message is still moved or
                            ' deleted just below.
                            imap.MarkMessageSeenByUID(uid)


                        End If
                    End If

                    'DELETE EMAIL or Move to other folder'
                    If emailDeleteMove = True Then

                        ' With DelMove true the message is moved to DeleteMoveBox, which is the
                        ' folder the purge below cleans; otherwise it is deleted from the server.
                        WriteToLogFile("Move email to other iMAP folder")

                        imap.MoveByUID(uid, emailDeleteMoveBox)
                    Else
                        WriteToLogFile("Delete email from server")
                        imap.DeleteMessageByUID(uid)
                    End If

                    'send Auto Reply
                    If EnableAutoReply = "1" Then
                        WriteToLogFile("Send an autoreply")

                        ' More than one attachment sends the template with per-file statuses;
                        ' otherwise the plain reply is sent.
                        If AttacmentFileCount > 1 Then
                            SendAutoReplyTemplate(MyAttachmentFilelist)
                        Else
                            SendAutoReply()
                        End If
                    Else
                        WriteToLogFile("Do not send an autoreply")
                    End If

                    SuccessMail = "0"
                    ' The attachment count is cleared per message here, so a value from this
                    ' message does not carry into the next one.
                    AttacmentFileCount = 0
                    WriteToLogFile("Reset successmail value and goto next file")
                Next

                If emailDeleteMove = True And eMailDelOldBackupFiles = True Then
                    ' The purge needs both move mode and DelOldBackupFiles, because it cleans the
                    ' folder that moved mail goes to.
                    WriteToLogFile("Delete old email from backup = true")
                    'this function needs to run once a day
                    If DelBackupFilesDateTime = Nothing Or DelBackupFilesDateTime < Now.Date Then

                        ' DelBackupFilesDateTime is set only at the end of a successful
                        ' StartDownload pass. So during the first pass of a day every qualifying
                        ' IMAP profile purges, and later passes that day skip this block.
                        WriteToLogFile("Delete from backup folder: " & emailDeleteMoveBox)

                        ' Switches the session to the backup folder and replaces uids with all
                        ' messages found there.
                        imap.Select(emailDeleteMoveBox)
                        uids = imap.Search(Flag.All)

                        WriteToLogFile(uids.Count.ToString & " emails in the backup folder " & emailDeleteMoveBox)

                        For Each uid As Long In uids

                            ' Each message is downloaded in full only to read its Date header.
                            Dim emlBackup_bytes As Byte() = imap.GetMessageByUID(uid)
                            Dim emlBackup As IMail = New MailBuilder().CreateFromEml(emlBackup_bytes)


                            ' Deletes mail older than the configured number of days: with
                            ' DelOldBackupDays = 30, any message dated before now minus 30 days is
                            ' removed.
                            If emlBackup.Date < Now.AddDays(-eMailDelOldBackupDays) Then
                                WriteToLogFile("Delete old backupfile with subject:" & emlBackup.Subject)
                                imap.DeleteMessageByUID(uid)
                            End If
                        Next
                    End If
                End If


                ' Closes the session after the purge, so the purge runs in the same login as the
                ' download.
                imap.Close()
                SuccessMail = "0"
                AttacmentFileCount = 0
            End Using
        Catch ex As Exception
            ' Failures abandon the rest of this profile's messages and are logged with event id
            ' 8004.
            Dim myLog As New EventLog(sLog, sMachine, sSource)
            myLog.WriteEntry(ex.Message, EventLogEntryType.Error, 8004)

            WriteToLogFile("ERROR: " & ex.Message)
        End Try
        ' The listener is detached even after an error, so each profile adds at most one listener
        ' at a time.
        If emailTraceListener IsNot Nothing Then Trace.Listeners.Remove(emailTraceListener)
        WriteToLogFile("Call deleteOldFiles")
        ' DeleteOldFiles runs after each IMAP profile, also when it failed.
        DeleteOldFiles()

    End Sub

    ''' <summary>
    ''' The mask removes the chain-error (4) and name-mismatch (2) bits; anything left is another
    ''' error. A value of 6 (both bits) masks to 0 and is accepted, while
    ''' RemoteCertificateNotAvailable (1) stays set and is rejected.
    ''' </summary>
    Private Sub ValidateCertificate(ByVal sender As Object, ByVal e As ServerCertificateValidateEventArgs)
        If (e.SslPolicyErrors And Not (Net.Security.SslPolicyErrors.RemoteCertificateChainErrors Or
        Net.Security.SslPolicyErrors.RemoteCertificateNameMismatch)) = 0 Then
            e.IsValid = True 'The error mask covers only error you want to ignore
        Else
            e.IsValid = False
        End If
    End Sub
    ''' <summary>
    ''' Called on each Timer1 interval; it applies the optional time window and then hands off to
    ''' StartDownload, which does its own busy check.
    ''' </summary>
    Private Sub Timer1_Elapsed(sender As Object, e As ElapsedEventArgs) Handles Timer1.Elapsed
        WriteToLogFile("Start download")


        '-----------------------------------------
        'Check if we are going to import between two times like 19.00 and 07.00
        If ImportBetweenEmail = "1" Then 'yes we can import between
            WriteToLogFile("ImportBetween = 1, check if time is between")
            ' The first test covers a same-day window (start before end); the second covers a
            ' window past midnight (start after end). For 19:00 to 07:00, 22:00 passes the second
            ' test, 03:00 passes through "before end", and 12:00 fails both. The comparisons are
            ' strict, so the exact start or end time does not count as inside.
            If (Now.TimeOfDay > ImportBetweenStartEmail.TimeOfDay And Now.TimeOfDay < ImportBetweenEndEmail.TimeOfDay) Or
                (ImportBetweenStartEmail.TimeOfDay > ImportBetweenEndEmail.TimeOfDay And (Now.TimeOfDay > ImportBetweenStartEmail.TimeOfDay Or Now.TimeOfDay < ImportBetweenEndEmail.TimeOfDay)) Then
                WriteToLogFile("Time is: " & Now.TimeOfDay.ToString)
                WriteToLogFile("Import is between " & ImportBetweenStartEmail.TimeOfDay.ToString & " and " & ImportBetweenEndEmail.TimeOfDay.ToString & " Continue import")
            Else
                WriteToLogFile("Time is: " & Now.TimeOfDay.ToString)
                WriteToLogFile("Import is NOT between " & ImportBetweenStartEmail.TimeOfDay.ToString & " and " & ImportBetweenEndEmail.TimeOfDay.ToString & " do NOT import")
                ' Leaving here does not touch CheckStartOK, so the next tick inside the window can
                ' start normally.
                Exit Sub
            End If
        End If
        '-----------------------------------------

        StartDownload()

    End Sub

End Class
