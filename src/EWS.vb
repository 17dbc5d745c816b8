Imports System.IO
Imports System.Net
Imports Microsoft.Exchange.WebServices.Data

''' <summary>
''' Download keeps no per-mail state of its own: it fills shared fields (MailUID, the OutgoingSMTP
''' values, MailtoAddress, SuccessMail, AttacmentFileCount). EML2pdf, CreateMailIndexFile and the
''' auto replies read those fields, so each field has to be set before the call that uses it.
''' </summary>
Public Class EWS
    ''' <summary>
    ''' Downloads the mail of an EWS profile through the EWS Managed API, as Graph does for a Graph
    ''' profile. The URL, user name and password come from the mail server, user name and password
    ''' settings; the folder is InboxFolderID, else the inbox (of SharedMailboxEmail when
    ''' UseSharedMailbox).
    ''' </summary>
    Public Shared Sub Download()
        WriteToLogFile("Start EWS download from profile " & emailProfileName)

        Try
            If BypassSLL = "1" Then
                WriteToLogFile("BypassSLL = 1, accept the certificate of the server")
                ' ServicePointManager is static, so this callback applies to the whole process and
                ' stays set after Download returns.
                ServicePointManager.ServerCertificateValidationCallback = Function(sender, certificate, chain, errors) True
            End If

            ' Enum.Parse throws when EWSversion is not an ExchangeVersion name, and so does New
            ' Uri on an empty or relative eMailServer. Either error goes to the outer Catch, so no
            ' mail of the profile is read.
            Dim service As New ExchangeService([Enum].Parse(GetType(ExchangeVersion), EWSversion))
            service.Credentials = New WebCredentials(eMailUsername, eMailPassword)
            service.Url = New Uri(eMailServer)

            Dim SourceFolderId As FolderId
            ' A non-empty InboxFolderID takes precedence, and UseSharedMailbox is then ignored.
            If InboxFolderID <> "" Then
                SourceFolderId = New FolderId(InboxFolderID)
            ElseIf UseSharedMailbox = True Then
                SourceFolderId = New FolderId(WellKnownFolderName.Inbox, New Mailbox(SharedMailboxEmail))
            Else
                SourceFolderId = New FolderId(WellKnownFolderName.Inbox)
            End If

            Dim mailmessages As FindItemsResults(Of Item)
            ' Any value other than "Unseen" or "Seen", the empty string included, takes every
            ' mail. At most the first 1000 items are returned here. The rest come up in a later
            ' call, once the handled mails have left the folder.
            If eMailfilter = "Unseen" Then
                WriteToLogFile("emailfilter is set to 'Unseen'")
                mailmessages = service.FindItems(SourceFolderId, New SearchFilter.IsEqualTo(EmailMessageSchema.IsRead, False), New ItemView(1000))
            ElseIf eMailfilter = "Seen" Then
                WriteToLogFile("emailfilter is set to 'Seen'")
                mailmessages = service.FindItems(SourceFolderId, New SearchFilter.IsEqualTo(EmailMessageSchema.IsRead, True), New ItemView(1000))
            Else
                WriteToLogFile("emailfilter is set to 'All'")
                mailmessages = service.FindItems(SourceFolderId, New ItemView(1000))
            End If

            ' Each found item is cast to EmailMessage, so an item of another type throws and ends
            ' the whole run through the outer Catch.
            For Each thisMail As EmailMessage In mailmessages.Items
                ' MimeContent must be requested here, because the backup and the body conversion
                ' both read thisMail.MimeContent.Content.
                thisMail.Load(New PropertySet(BasePropertySet.FirstClassProperties, ItemSchema.MimeContent))
                ' This list collects the saved attachment paths in attachment order, for
                ' MoveMerge. The body PDF is added later at the front or the end.
                Dim myAttachmentfiles As New ArrayList
                'an EWS id is base64, and its "/" or "+" would break the body PDF's file name
                MailUID = Graph.RemoveUnwantedChar(thisMail.Id.UniqueId)

                ' A mail without a subject is logged, indexed and replied to under the literal
                ' subject "Nothing".
                If thisMail.Subject = Nothing Then
                    OutgoingSMTPsubject = "Nothing"
                Else
                    OutgoingSMTPsubject = thisMail.Subject
                End If
                WriteToLogFile("Subject: " & OutgoingSMTPsubject)

                ' The sender becomes the auto-reply recipient and the first field of each index
                ' file.
                OutgoingSMTPtoAddress = thisMail.From.Address
                WriteToLogFile("From: " & OutgoingSMTPtoAddress)

                OutgoingSMTPsentdate = thisMail.DateTimeSent.ToString
                WriteToLogFile("Sent: " & OutgoingSMTPsentdate)

                ' Each recipient overwrites MailtoAddress, so the last To address is kept. With no
                ' To recipients, the value from the previous mail remains.
                For Each ToRecipient As EmailAddress In thisMail.ToRecipients
                    WriteToLogFile("To: " & ToRecipient.Address)
                    MailtoAddress = ToRecipient.Address
                Next

                OutgoingSMTPbody = thisMail.Body.Text

                ' The attachment list is used only for the template reply, which writes these two
                ' headers above the name and status lines.
                Dim MyAttachmentFilelist As New AttachmentFiles()
                MyAttachmentFilelist.FileNameHeader = "File Names"
                MyAttachmentFilelist.FileStatusHeader = "Status"

                ' GetValue gives Nothing when the value is missing, and that never equals "1".
                ' Backups are named by the date in yyyyMMdd form, an underscore and a new GUID.
                ' DeleteOldFiles later removes them by age.
                If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "BackUpeMailOnDisk", Nothing) = "1" Then
                    My.Computer.FileSystem.CreateDirectory(BackUpeMailPath & emailProfileName)
                    File.WriteAllBytes(BackUpeMailPath & emailProfileName & "\" & Format(Date.Now(), "yyyyMMdd_") & UniqueGUID.myGUID() & ".eml", thisMail.MimeContent.Content)
                    WriteToLogFile("Backup email to disk")
                End If

                ' An empty DownloadOption also converts the body. EML2pdf writes the body to
                ' eMailAttachmentPath\TMP\MailUID_BODY.pdf and deletes this per-mail folder under
                ' WorkingFolder.
                If DownloadOption <> "Attachments only" Then
                    Try
                        TMPUIDfolder = Left(Guid.NewGuid.ToString(), 10)
                        My.Computer.FileSystem.CreateDirectory(WorkingFolder & "\TMP\" & TMPUIDfolder)
                        File.WriteAllBytes(WorkingFolder & "\TMP\" & TMPUIDfolder & "\mail.eml", thisMail.MimeContent.Content)
                        EML2pdf(WorkingFolder & "\TMP\" & TMPUIDfolder & "\mail.eml", WorkingFolder & "\TMP\" & TMPUIDfolder)
                    Catch ex As Exception
                        ' The mail keeps its unread state, so the next call tries it again, and
                        ' with backups on it writes another backup each time.
                        WriteToLogFile("ERROR: " & ex.Message)
                        'without the mail as PDF the mail stays on the server
                        Continue For
                    End Try
                End If

                ' The count covers every attachment, including rejected ones, and decides between
                ' the template reply and the plain reply.
                AttacmentFileCount = thisMail.Attachments.Count
                ' Each attachment is cast to FileAttachment. An attached item of another type
                ' throws here and ends the run in the outer Catch.
                For Each EWSattachment As FileAttachment In thisMail.Attachments
                    EWSattachment.Load()
                    ' The extension is taken as up to three characters after the last dot,
                    ' uppercased, and tested as a substring of eMailattachmentFile. For example,
                    ' "scan.tiff" gives "TIF" and "a.pdf" gives "PDF". A name with no dot gives
                    ' its first three letters, "README" giving "REA". A name ending in a dot gives
                    ' "", which Contains always accepts.
                    If eMailattachmentFile.Contains(UCase(Mid(EWSattachment.Name, InStrRev(EWSattachment.Name, ".") + 1, 3))) Then
                        WriteToLogFile("Try downloading file: " & EWSattachment.Name)
                        Dim attachmentPath As String
                        ' The GUID is joined straight onto the cleaned name, with no separator. In
                        ' this branch no folder is created, so if eMailAttachmentPath is missing,
                        ' WriteAllBytes throws into the outer Catch.
                        If DownloadOption = "Attachments only" Then
                            attachmentPath = eMailAttachmentPath & UniqueGUID.myGUID() & Graph.RemoveUnwantedChar(EWSattachment.Name)
                        Else
                            attachmentPath = eMailAttachmentPath & "TMP\" & UniqueGUID.myGUID() & Graph.RemoveUnwantedChar(EWSattachment.Name)
                            My.Computer.FileSystem.CreateDirectory(eMailAttachmentPath & "TMP")
                        End If
                        ' One accepted attachment is enough to make the auto reply a success
                        ' reply.
                        SuccessMail = "1"
                        WriteToLogFile("Save correct attachment file to " & attachmentPath)
                        File.WriteAllBytes(attachmentPath, EWSattachment.Content)
                        If DownloadOption <> "Attachments only" Then
                            ' The whole path is tested, so ".tiff" matches as well. Convert
                            ' replaces the TIF with a PDF and returns the new path, which the
                            ' merge list and the index file then use.
                            If UCase(attachmentPath).Contains(".TIF") Then
                                WriteToLogFile("Try to convert TIF to PDF")
                                attachmentPath = TIF2PDF.Convert(attachmentPath)
                            End If
                            myAttachmentfiles.Add(attachmentPath)
                        End If
                        ' In the TMP modes, MoveMerge later moves the index file along with
                        ' everything else in TMP.
                        CreateMailIndexFile(attachmentPath)
                        MyAttachmentFilelist.Items.Add(New AttachmentItem(EWSattachment.Name, AttachmentFileStatusOK))
                    Else
                        ' When SaveUnknownAttachment is not "1", a rejected attachment is not
                        ' saved. The mail is still moved or deleted afterwards.
                        If SaveUnknownAttachment = "1" Then
                            Dim unknownAttachmentPath As String = SaveUnknownAttachmentPath & emailProfileName & "\" & UniqueGUID.myGUID() & Graph.RemoveUnwantedChar(EWSattachment.Name)
                            WriteToLogFile("Save wrong filetype to " & unknownAttachmentPath)
                            My.Computer.FileSystem.CreateDirectory(SaveUnknownAttachmentPath & emailProfileName)
                            File.WriteAllBytes(unknownAttachmentPath, EWSattachment.Content)
                        End If
                        MyAttachmentFilelist.Items.Add(New AttachmentItem(EWSattachment.Name, AttachmentFileStatusNG))
                    End If
                    WriteToLogFile("Get next attachment")
                Next

                ' With an empty option, the files written to TMP stay there until a later
                ' MoveMerge moves the whole TMP folder.
                If DownloadOption = "" Or DownloadOption = "Attachments only" Then
                    WriteToLogFile("Downloadoption = " & DownloadOption)
                Else
                    If DownloadOption = "email and attachments in one file (email first page)" Then
                        ' This path has to match the name EML2pdf saves under. For attachments [a,
                        ' b], the first-page option gives [body, a, b] and the last-page option
                        ' gives [a, b, body].
                        myAttachmentfiles.Insert(0, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                    End If
                    If DownloadOption = "email and attachments in one file (email last page)" Then
                        myAttachmentfiles.Insert(myAttachmentfiles.Count, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                    End If
                    MoveMerge(DownloadOption, myAttachmentfiles.ToArray(GetType(String)))
                End If

                WriteToLogFile("Set email to 'IsRead'")
                thisMail.IsRead = True
                ' The update refers to the mail in its source folder, so it has to run before the
                ' Move or the Delete.
                thisMail.Update(ConflictResolutionMode.AlwaysOverwrite)

                If emailDeleteMove = True Then
                    WriteToLogFile("Move email to other folder: " & emailMoveToFolderID)
                    thisMail.Move(New FolderId(emailMoveToFolderID))
                Else
                    WriteToLogFile("Delete email from server")
                    ' HardDelete removes the mail permanently, without going through Deleted
                    ' Items.
                    thisMail.Delete(DeleteMode.HardDelete)
                End If

                If EnableAutoReply = "1" Then
                    WriteToLogFile("Send an autoreply")
                    ' The template is used only for two or more attachments, listing each one as
                    ' OK or NG. With zero or one attachment, the plain reply is sent. SendReply
                    ' catches its own errors, so a failed reply does not stop the loop.
                    If AttacmentFileCount > 1 Then
                        SendAutoReplyTemplate(MyAttachmentFilelist)
                    Else
                        SendAutoReply()
                    End If
                Else
                    WriteToLogFile("Do not send an autoreply")
                End If

                ' This reset makes the next mail start as a failure with no attachments counted.
                SuccessMail = "0"
                AttacmentFileCount = 0
                WriteToLogFile("Reset successmail value and goto next mail")
            Next

            ' The server-side clean-up runs only when mails are moved, and it works only on the
            ' folder they are moved to.
            If emailDeleteMove = True And eMailDelOldBackupFiles = True Then
                WriteToLogFile("Delete old email from backup = true")
                'this runs once a day
                If DelBackupFilesDateTime = Nothing Or DelBackupFilesDateTime < Now.Date Then
                    WriteToLogFile("Delete from backup folder: " & emailMoveToFolderID)
                    'every page is read before any mail is deleted, as a deletion moves the next pages
                    Dim view As New ItemView(1000)
                    Dim oldMails As FindItemsResults(Of Item) = service.FindItems(New FolderId(emailMoveToFolderID), view)
                    Dim oldMailList As New List(Of Item)(oldMails.Items)
                    Do While oldMails.MoreAvailable
                        ' NextPageOffset is read only while MoreAvailable is true. For example,
                        ' 2500 mails are read at offsets 0, 1000 and 2000, and the last page holds
                        ' 500.
                        view.Offset = oldMails.NextPageOffset
                        oldMails = service.FindItems(New FolderId(emailMoveToFolderID), view)
                        oldMailList.AddRange(oldMails.Items)
                    Loop
                    For Each oldMail As Item In oldMailList
                        ' With eMailDelOldBackupDays = 30, a mail created more than 30 days before
                        ' this moment is deleted. A value of 0 deletes every mail created before
                        ' now.
                        If oldMail.DateTimeCreated < Now.AddDays(-eMailDelOldBackupDays) Then
                            WriteToLogFile("Delete old backupfile with subject:" & oldMail.Subject)
                            oldMail.Delete(DeleteMode.HardDelete)
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            ' Any uncaught error stops the remaining mails of this call. Mails already handled
            ' stay moved or deleted. Event id 8006 sets these apart from the reply errors, which
            ' use 8005.
            Dim myLog As New EventLog(sLog, sMachine, sSource)
            myLog.WriteEntry(ex.Message, EventLogEntryType.Error, 8006)

            WriteToLogFile("ERROR: " & ex.Message)
        End Try
        WriteToLogFile("Call deleteOldFiles")
        ' DeleteOldFiles runs after the Try, so the local backups are cleaned even when the
        ' download failed.
        DeleteOldFiles()
    End Sub
End Class
