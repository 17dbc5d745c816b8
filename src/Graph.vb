' Downloads mail from one folder of a mailbox through Microsoft Graph, using an app-only
' client-secret credential built from Globals settings. DownloadGraphMailAsync first builds the
' client and then lists the folder's messages, filtered by read state. For each message it records
' details in Globals, can back up the raw MIME as an .eml file, and converts the mail to PDF
' unless only attachments are wanted. It then saves the attachments of allowed types, merges the
' files, marks the mail read, moves or deletes it, and can send an auto-reply. Per-mail values
' live in shared Globals fields rather than parameters, so each mail overwrites the previous one's
' values.
Imports System.IO
Imports System.Net.Mail
Imports Microsoft.Graph
Imports System.Text.RegularExpressions
Imports Azure.Identity
Imports Microsoft.Graph.Users.Item.Messages.Item.Move
Imports Microsoft.Graph.Models
Imports Microsoft.Kiota.Authentication.Azure

Public Class Graph
    ''' <summary>
    ''' Takes the tenant from eMailServer, the client ID from eMailUsername and the secret from
    ''' eMailPassword, then stores the client in Globals.GraphServiceClient and returns it; no
    ''' return type is declared, so the result is Object. The download routine ignores the return
    ''' value and reads the global instead.
    ''' </summary>
    Private Shared Function BuildGraphClient()
        Dim tenantId = Globals.eMailServer
        Dim clientId = Globals.eMailUsername
        Dim clientSecret = Globals.eMailPassword
        Dim tokenCredential = New ClientSecretCredential(tenantId, clientId, clientSecret)
        ' On Windows the default Graph handler chain is kept.
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            Globals.GraphServiceClient = New GraphServiceClient(New AzureIdentityAuthenticationProvider(tokenCredential))
        Else
            ' Graph's handler for .NET Framework calls winhttp.dll, which only Windows has: elsewhere
            ' its handler chain ends in the framework's own HttpClientHandler.
            Globals.GraphServiceClient = New GraphServiceClient(GraphClientFactory.Create(finalHandler:=New Net.Http.HttpClientHandler()), New AzureIdentityAuthenticationProvider(tokenCredential))
        End If


        Return Globals.GraphServiceClient
    End Function
    ''' <summary>
    ''' Removes every character except word characters, dots, at signs and hyphens, so "my file
    ''' (1).pdf" becomes "myfile1.pdf". On a regex timeout it returns an empty string, and the saved
    ''' file name is then only the GUID prefix that callers add.
    ''' </summary>
    Public Shared Function RemoveUnwantedChar(strIn As String) As String
        Try
            Return Regex.Replace(strIn, "[^\w\.@-]", "")
        Catch e As Text.RegularExpressions.RegexMatchTimeoutException
            ' Cancel the operation.
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Being an Async Sub, callers cannot await it, so completion is signalled by setting
    ''' ReadyForNextRow to "1" on early exit, on a caught exception and at the end.
    ''' </summary>
    Public Shared Async Sub DownloadGraphMailAsync()
        WriteToLogFile("Start Graph download from profile " & Globals.emailProfileName)

        Try
            BuildGraphClient()
            Dim SourceFolderId As String = Globals.InboxFolderID
            Dim DestinationFolderId As String = Globals.emailMoveToFolderID
            Dim mailmessages As Object
            Dim thisMail As Object
            ' Without an inbox folder ID nothing is fetched, but the ready flag is still raised so
            ' the caller is not left waiting.
            If SourceFolderId Is Nothing Then
                WriteToLogFile("Could not get FolderID, skip importing")
                ReadyForNextRow = "1"
                Exit Sub
            Else
                ' Collects the file paths to merge for the current mail and is cleared at the
                ' start of each message.
                Dim myAttachmentfiles = New ArrayList

                WriteToLogFile("Get all email from " & Globals.SharedMailboxEmail)
                ' "Unseen" keeps unread mail, "Seen" keeps read mail, and any other value,
                ' including empty, takes every message in the folder.
                If Globals.eMailfilter = "Unseen" Then
                    WriteToLogFile("emailfilter is set to 'Unseen'")
                    mailmessages = Await Globals.GraphServiceClient.Users(Globals.SharedMailboxEmail).MailFolders(SourceFolderId).Messages.GetAsync(Sub(requestConfiguration) requestConfiguration.QueryParameters.Filter = "isRead ne True")
                ElseIf Globals.eMailfilter = "Seen" Then
                    WriteToLogFile("emailfilter is set to 'Seen'")
                    mailmessages = Await Globals.GraphServiceClient.Users(Globals.SharedMailboxEmail).MailFolders(SourceFolderId).Messages.GetAsync(Sub(requestConfiguration) requestConfiguration.QueryParameters.Filter = "isRead ne false")
                Else
                    WriteToLogFile("emailfilter is set to 'All'")
                    mailmessages = Await Globals.GraphServiceClient.Users(Globals.SharedMailboxEmail).MailFolders(SourceFolderId).Messages.GetAsync()

                End If


                ' mailmessages and thisMail are declared as Object, so member access such as
                ' Subject and From is resolved late-bound at run time.
                For Each thisMail In mailmessages.Value
                    myAttachmentfiles.Clear()

                    ' A missing subject is stored as the literal text "Nothing".
                    If thisMail.Subject = Nothing Then
                        Globals.OutgoingSMTPsubject = "Nothing"
                    Else
                        Globals.OutgoingSMTPsubject = thisMail.Subject
                    End If
                    WriteToLogFile("Subject: " & Globals.OutgoingSMTPsubject)

                    WriteToLogFile("From: " & thisMail.From.EmailAddress.Address.ToString)
                    Globals.OutgoingSMTPtoAddress = thisMail.From.EmailAddress.Address.ToString

                    WriteToLogFile("Sent: " & thisMail.SentDateTime.ToString)
                    Globals.OutgoingSMTPsentdate = thisMail.SentDateTime.ToString

                    ' With several To recipients each one is logged, and MailtoAddress ends up
                    ' holding the last one.
                    For Each ToRecipients In thisMail.ToRecipients
                        WriteToLogFile("To: " & ToRecipients.EmailAddress.Address.ToString)
                        Globals.MailtoAddress = ToRecipients.EmailAddress.Address
                    Next

                    WriteToLogFile("Try to get bodytext")
                    Globals.OutgoingSMTPbody = thisMail.Body.Content

                    Dim MyAttachmentFilelist As AttachmentFiles = New AttachmentFiles()
                    MyAttachmentFilelist.FileNameHeader = "File Names"
                    MyAttachmentFilelist.FileStatusHeader = "Status"


                    ' The backup runs only when this registry value equals "1", and any failure is
                    ' logged without stopping the mail. BackUpeMailPath must end with a separator
                    ' because the profile name is appended to it directly. The file name is a
                    ' yyyyMMdd date stamp, an underscore, a myGUID value and ".eml".
                    If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "BackUpeMailOnDisk", Nothing) = "1" Then
                        Try
                            WriteToLogFile("Try to save EML file on disk")
                            My.Computer.FileSystem.CreateDirectory(Globals.BackUpeMailPath & Globals.emailProfileName)
                            Dim BackupEMailName As String = String.Format(Globals.BackUpeMailPath & Globals.emailProfileName & "\" & Format(Date.Now(), "yyyyMMdd_") & UniqueGUID.myGUID() & ".eml")
                            Dim DownloadedEmlSream As Stream = Await Globals.GraphServiceClient.Users(Globals.SharedMailboxEmail).Messages(thisMail.Id).Content.GetAsync()
                            Using outputFileStream As FileStream = New FileStream(BackupEMailName, FileMode.Create)
                                DownloadedEmlSream.CopyTo(outputFileStream)
                            End Using
                            DownloadedEmlSream.Dispose()
                            WriteToLogFile("Backup email to disk")
                        Catch ex As Exception
                            WriteToLogFile("ERROR:" & ex.Message)

                        End Try
                    End If

                    ' Set before conversion because the merge step builds the body PDF name from
                    ' MailUID.
                    Globals.MailUID = thisMail.Id
                    If Globals.DownloadOption <> "Attachments only" Then
                        Try
                            ' The mail is converted to the body PDF that the merge lists.
                            Globals.TMPUIDfolder = Left(System.Guid.NewGuid.ToString(), 10)
                            My.Computer.FileSystem.CreateDirectory(Globals.WorkingFolder & "\TMP\" & Globals.TMPUIDfolder)
                            ' The MIME content is requested a second time even if the backup
                            ' already downloaded it.
                            Dim ConvertEmlStream As Stream = Await Globals.GraphServiceClient.Users(Globals.SharedMailboxEmail).Messages(thisMail.Id).Content.GetAsync()
                            Using outputFileStream As FileStream = New FileStream(Globals.WorkingFolder & "\TMP\" & Globals.TMPUIDfolder & "\mail.eml", FileMode.Create)
                                ConvertEmlStream.CopyTo(outputFileStream)
                            End Using
                            ConvertEmlStream.Dispose()
                            EML2pdf(Globals.WorkingFolder & "\TMP\" & Globals.TMPUIDfolder & "\mail.eml", Globals.WorkingFolder & "\TMP\" & Globals.TMPUIDfolder)
                        Catch ex As Exception
                            WriteToLogFile("ERROR:" & ex.Message)
                            ' Without the mail as PDF the mail stays on the server.
                            Continue For
                        End Try
                    End If

                    ' Attachments come from a separate request for this message.
                    Dim attachm As Microsoft.Graph.Models.AttachmentCollectionResponse = Await Globals.GraphServiceClient.Users(Globals.SharedMailboxEmail).Messages(thisMail.Id).Attachments.GetAsync()
                    Dim GraphattachmentFiles = attachm.Value

                    ' This counts every attachment, including ones rejected by type, and the
                    ' auto-reply uses it to pick its template.
                    Globals.AttacmentFileCount = GraphattachmentFiles.Count
                    For Each Graphattachment In GraphattachmentFiles

                        ' Takes up to three characters after the last dot, upper-cased, so
                        ' "scan.tiff" gives "TIF" and "a.pdf" gives "PDF". A name with no dot
                        ' makes InStrRev return 0, so "README" is tested as "REA".
                        If Globals.eMailattachmentFile.Contains(UCase(Mid(Graphattachment.Name, InStrRev(Graphattachment.Name, ".") + 1, 3))) Then
                            WriteToLogFile("Try downloading file: " & Graphattachment.Name)
                            Dim attachmentPath As String
                            ' In attachments-only mode files go straight into eMailAttachmentPath;
                            ' otherwise they go into its TMP subfolder to be merged. Both paths
                            ' assume eMailAttachmentPath ends with a separator.
                            If Globals.DownloadOption = "Attachments only" Then
                                attachmentPath = Globals.eMailAttachmentPath & UniqueGUID.myGUID() & RemoveUnwantedChar(Graphattachment.Name)
                            Else
                                attachmentPath = Globals.eMailAttachmentPath & "TMP\" & UniqueGUID.myGUID() & RemoveUnwantedChar(Graphattachment.Name)
                                My.Computer.FileSystem.CreateDirectory(Globals.eMailAttachmentPath & "TMP")
                            End If
                            ' Marks that at least one wanted attachment was saved, and is reset to
                            ' "0" after the mail.
                            Globals.SuccessMail = "1"
                            WriteToLogFile("Save correct attachment file to " & attachmentPath)
                            ' The DirectCast succeeds only for file attachments; any other kind
                            ' throws to the outer Catch, which ends the whole run rather than just
                            ' this mail.
                            System.IO.File.WriteAllBytes(attachmentPath, DirectCast(Graphattachment, FileAttachment).ContentBytes)
                            If Globals.DownloadOption <> "Attachments only" Then
                                ' Matching ".TIF" anywhere in the upper-cased path also catches
                                ' ".tiff", and the path is replaced by the converted file's path
                                ' before it is queued for merging.
                                If UCase(attachmentPath).Contains(".TIF") Then
                                    WriteToLogFile("Try to convert TIF to PDF")
                                    attachmentPath = TIF2PDF.Convert(attachmentPath)
                                End If
                                myAttachmentfiles.Add(attachmentPath)
                            End If
                            ' An index file is written for each saved attachment in every download
                            ' mode.
                            SharedSubs.CreateMailIndexFile(attachmentPath)
                            WriteToLogFile("Add files to list of OK attachments")
                            MyAttachmentFilelist.Items.Add(New AttachmentItem(Graphattachment.Name, Globals.AttachmentFileStatusOK))

                        Else
                            ' A rejected attachment is saved only when SaveUnknownAttachment is
                            ' "1", but it is listed as NG either way.
                            If Globals.SaveUnknownAttachment = "1" Then
                                Dim unknownAttachmentPath As String = Globals.SaveUnknownAttachmentPath & Globals.emailProfileName & "\" & UniqueGUID.myGUID() & RemoveUnwantedChar(Graphattachment.Name)
                                WriteToLogFile("Save wrong filetype to " & unknownAttachmentPath)
                                My.Computer.FileSystem.CreateDirectory(Globals.SaveUnknownAttachmentPath & Globals.emailProfileName)
                                System.IO.File.WriteAllBytes(unknownAttachmentPath, DirectCast(Graphattachment, FileAttachment).ContentBytes)
                            End If
                            WriteToLogFile("Try add " & Graphattachment.Name & " to NG attachments")
                            MyAttachmentFilelist.Items.Add(New AttachmentItem(Graphattachment.Name, Globals.AttachmentFileStatusNG))
                        End If

                        WriteToLogFile("Get next attachment")
                    Next


                    ' An empty option or attachments-only mode skips merging. The two "one file"
                    ' options add the body PDF named from MailUID at the start or the end of the
                    ' list, and other options pass the list unchanged.
                    If Globals.DownloadOption = "" Or Globals.DownloadOption = "Attachments only" Then
                        WriteToLogFile("Downloadoption = " & Globals.DownloadOption)
                    Else
                        If Globals.DownloadOption = "email and attachments in one file (email first page)" Then
                            myAttachmentfiles.Insert(0, Globals.eMailAttachmentPath & "TMP\" & Globals.MailUID & "_BODY.pdf")
                        End If
                        If Globals.DownloadOption = "email and attachments in one file (email last page)" Then
                            myAttachmentfiles.Insert(myAttachmentfiles.Count, Globals.eMailAttachmentPath & "TMP\" & Globals.MailUID & "_BODY.pdf")
                        End If

                        ' ToArray with the String type yields a String array rather than an Object
                        ' array.
                        TMPmove_merge.MoveMerge(Globals.DownloadOption, myAttachmentfiles.ToArray(GetType(String)))
                    End If

                    WriteToLogFile("Set email to 'IsRead'")

                    ' PatchAsync is waited on synchronously, so a failure here skips the move and
                    ' the reply and ends the run through the outer Catch.
                    Dim requestBody = New Microsoft.Graph.Models.Message With {.IsRead = True}
                    Globals.GraphServiceClient.Users(Globals.SharedMailboxEmail).Messages(thisMail.Id).PatchAsync(requestBody).Wait()

                    Try
                        ' When emailDeleteMove is true the mail moves to emailMoveToFolderID;
                        ' otherwise it is deleted. Errors are only logged, so the auto-reply still
                        ' runs.
                        If Globals.emailDeleteMove Then
                            WriteToLogFile("Move email to other folder: " & Globals.emailDeleteMoveBox)
                            Dim body = New MovePostRequestBody() With {
                            .DestinationId = DestinationFolderId
                        }
                            Await Globals.GraphServiceClient.Users(Globals.SharedMailboxEmail).Messages(thisMail.Id).Move.PostAsync(body)
                        Else
                            WriteToLogFile("Delete email from server")
                            Globals.GraphServiceClient.Users(Globals.SharedMailboxEmail).Messages(thisMail.Id).DeleteAsync().Wait()
                        End If

                    Catch ex As Exception
                        WriteToLogFile("ERROR:" & ex.Message)
                    End Try


                    ' A mail with more than one attachment gets the template reply listing file
                    ' statuses; zero or one gets the plain reply.
                    If Globals.EnableAutoReply = "1" Then
                        WriteToLogFile("Send an autoreply")
                        If Globals.AttacmentFileCount > 1 Then
                            SharedSubs.SendAutoReplyTemplate(MyAttachmentFilelist)
                        Else
                            SharedSubs.SendAutoReply()
                        End If
                    Else
                        WriteToLogFile("Do not send an autoreply")
                    End If

                    Globals.SuccessMail = "0"
                    WriteToLogFile("Reset successmail value and goto next mail")


                Next
                ' The cleanup runs once per download, after all mails, and only when mails are
                ' moved and old-backup deletion is enabled. It also needs DelBackupFilesDateTime
                ' to be unset or earlier than today, and that value is not updated here.
                If Globals.emailDeleteMove And Globals.eMailDelOldBackupFiles Then
                    WriteToLogFile("Delete old email from backup = true")

                    If Globals.DelBackupFilesDateTime = Nothing Or Globals.DelBackupFilesDateTime < Now.Date Then
                        WriteToLogFile("Delete from backup folder: " & Globals.emailDeleteMoveBox)
                        Dim oldMails As Object = Globals.GraphServiceClient.Users(Globals.SharedMailboxEmail).MailFolders(DestinationFolderId).Messages.GetAsync().Result
                        ' Every page is read before any mail is deleted, as a deletion moves the next pages.
                        Dim oldMailList As List(Of Message) = oldMails.Value
                        ' Each page's OdataNextLink fetches the following page until none is
                        ' returned.
                        Do Until oldMails.OdataNextLink Is Nothing
                            oldMails = Globals.GraphServiceClient.Users(Globals.SharedMailboxEmail).MailFolders(DestinationFolderId).Messages.WithUrl(oldMails.OdataNextLink).GetAsync().Result
                            oldMailList.AddRange(oldMails.Value)
                        Loop
                        For Each oldMail In oldMailList

                            ' With eMailDelOldBackupDays set to 30, a mail created 31 days ago is
                            ' deleted and one created 29 days ago is kept.
                            If oldMail.createdDateTime < Now.AddDays(-Globals.eMailDelOldBackupDays) Then

                                WriteToLogFile("Delete old backupfile with subject:" & oldMail.Subject)
                                Globals.GraphServiceClient.Users(Globals.SharedMailboxEmail).Messages(oldMail.Id).DeleteAsync().Wait()
                            Else

                                WriteToLogFile("Do NOT delete old backupfile with subject:" & oldMail.Subject & "Email Date: " & oldMail.createdDateTime.ToString & " > " & Now.AddDays(-Globals.eMailDelOldBackupDays))
                            End If

                        Next
                    End If

                End If

            End If

        Catch ex As Exception
            ' Any exception that no inner Catch handles, including a failure on one mail, stops
            ' all remaining mails.
            WriteToLogFile(ex.Message)
            ReadyForNextRow = "1"

        End Try
        ' Also reached after a normal run and after the Catch, so the ready flag is set on every
        ' path that returns normally.
        ReadyForNextRow = "1"
    End Sub

End Class
