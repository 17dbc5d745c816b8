Imports System.IO
Imports System.Net
Imports System.Net.Mail

''' <summary>
''' What the POP3, IMAP, EWS and Graph downloads share: the log file, the index files, the auto
''' replies and the clean-up of old backups.
''' </summary>
Module SharedSubs
    Private ReadOnly LogLock As New Object

    ''' <summary>
    ''' Appends the line to the day's log file under LogPath when LoggingToFile is "1".
    ''' </summary>
    Public Sub WriteToLogFile(logText As String)
        If LoggingToFile <> "1" Then Exit Sub
        SyncLock LogLock
            My.Computer.FileSystem.CreateDirectory(LogPath)
            File.AppendAllText(LogPath & Now.Year & "-" & Now.Month & "-" & Now.Day & "-eMailLog.log", Now.ToString() & " " & logText & vbCrLf)
        End SyncLock
    End Sub

    Public Function base64Decode(sData As String) As String
        Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(sData))
    End Function

    ''' <summary>
    ''' When CreateIndexFile is "1", writes beside the attachment an index file (.idx) with the
    ''' mail's sender, recipient, subject, sent date and the attachment's file name, separated by
    ''' DelChar.
    ''' </summary>
    Public Sub CreateMailIndexFile(attachmentFile As String)
        If MailIndex <> "1" Then Exit Sub
        Dim fields() As String = {OutgoingSMTPtoAddress, MailtoAddress, OutgoingSMTPsubject, OutgoingSMTPsentdate, Path.GetFileName(attachmentFile.Replace("\"c, "/"c))}
        File.WriteAllText(Path.ChangeExtension(attachmentFile, ".idx"), String.Join(DelChar, fields))
        WriteToLogFile("Create index file for " & attachmentFile)
    End Sub

    ''' <summary>
    ''' Replies to the sender of the imported mail: AutoReplySuccess when SuccessMail is "1", else
    ''' AutoReplyFailure.
    ''' </summary>
    Public Sub SendAutoReply()
        SendReply(If(SuccessMail = "1", AutoReplySuccess, AutoReplyFailure))
    End Sub

    ''' <summary>
    ''' The same reply, followed by each file of the mail under FileNameHeader and FileStatusHeader.
    ''' </summary>
    Public Sub SendAutoReplyTemplate(list As AttachmentFiles)
        Dim body As String = If(SuccessMail = "1", AutoReplySuccess, AutoReplyFailure) & vbCrLf & vbCrLf & list.FileNameHeader & vbTab & list.FileStatusHeader
        For Each item As AttachmentItem In list.Items
            body &= vbCrLf & item.FileName & vbTab & item.FileStatus
        Next
        SendReply(body)
    End Sub

    Private Sub SendReply(body As String)
        Try
            Using smtp As New SmtpClient(OutgoingSMTPsrv, OutgoingSMTPport)
                smtp.EnableSsl = OutgoingSMTPencryption = "1"
                If AuthenticationYESNO = "1" Then smtp.Credentials = New NetworkCredential(OutgoingSMTPusername, OutgoingSMTPpassword)
                smtp.Send(OutgoingSMTPfromAddress, OutgoingSMTPtoAddress, "RE: " & OutgoingSMTPsubject, body)
            End Using
            WriteToLogFile("Autoreply sent to " & OutgoingSMTPtoAddress)
        Catch ex As Exception
            Dim myLog As New EventLog(sLog, sMachine, sSource)
            myLog.WriteEntry(ex.Message, EventLogEntryType.Error, 8005)

            WriteToLogFile("ERROR: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the profile's mail backups older than BackUpeMailDeleteAfter days (0 keeps them).
    ''' </summary>
    Public Sub DeleteOldFiles()
        Dim backupFolder As String = BackUpeMailPath & emailProfileName
        If BackUpeMailDeleteAfter <= 0 Or Not Directory.Exists(backupFolder) Then Exit Sub
        For Each backup As String In Directory.GetFiles(backupFolder, "*.eml")
            If File.GetLastWriteTime(backup) < Now.AddDays(-BackUpeMailDeleteAfter) Then
                File.Delete(backup)
                WriteToLogFile("Delete old backup " & backup)
            End If
        Next
    End Sub
End Module

''' <summary>
''' Writes the trace of the mail protocol to the file it is given.
''' </summary>
Public Class MyListener
    Inherits TraceListener
    Private ReadOnly LogFile As String

    Public Sub New(logFile As String)
        Me.LogFile = logFile
    End Sub

    Public Overrides Sub Write(message As String)
        File.AppendAllText(LogFile, message)
    End Sub

    Public Overrides Sub WriteLine(message As String)
        File.AppendAllText(LogFile, message & vbCrLf)
    End Sub
End Class

Public Class UniqueGUID
    ''' <summary>
    ''' A new GUID, the prefix that keeps saved files with the same name apart.
    ''' </summary>
    Public Shared Function myGUID() As String
        Return Guid.NewGuid().ToString()
    End Function
End Class

''' <summary>
''' The files of one mail with their status, listed in the template auto reply.
''' </summary>
Public Class AttachmentFiles
    Public Property FileNameHeader As String
    Public Property FileStatusHeader As String
    Public ReadOnly Property Items As New List(Of AttachmentItem)
End Class

Public Class AttachmentItem
    Public ReadOnly Property FileName As String
    Public ReadOnly Property FileStatus As String

    Public Sub New(fileName As String, fileStatus As String)
        Me.FileName = fileName
        Me.FileStatus = fileStatus
    End Sub
End Class
