Module Globals
''' <summary>
''' These fields have no initializer, so each String starts as Nothing, not as empty text, and stays
''' that way until other code assigns it.
''' </summary>
Public eMailServer As String
Public eMailUsername As String
Public eMailPassword As String
''' <summary>
''' Starts as Nothing and is shared by every caller once assigned, so the code that uses it must
''' first check that it has been set.
''' </summary>
Public GraphServiceClient As Microsoft.Graph.GraphServiceClient
Public eMailPort As String
Public eMailAttachmentPath As String
Public eMailSSLonoff As String
Public eMailattachmentFile As String
Public eMailType As String
Public emailProfileName As String
Public InboxAlt As String
Public InboxFolder As String
Public InboxFolderID As String
Public eMailfilter As String
Public emailDeleteMove As String
Public emailDeleteMoveBox As String
Public emailMoveToFolderID As String
Public DownloadOption As String
Public UseSharedMailbox As String
Public SharedMailboxEmail As String
Public eMailDelOldBackupFiles As String
Public eMailDelOldBackupDays As String
Public OutgoingSMTPtoAddress As String
Public OutgoingSMTPsubject As String
Public OutgoingSMTPbody As String
Public OutgoingSMTPsentdate As String
Public MailtoAddress As String
Public BodyTEXTchoise As String
Public MailUID As String
Public TMPUIDfolder As String
''' <summary>
''' An unassigned DateTime holds DateTime.MinValue, so comparing against it before it is set treats
''' every date as later.
''' </summary>
Public DelBackupFilesDateTime As DateTime
Public SuccessMail As String
''' <summary>
''' Typed as Object, so the members of whatever list is stored here are bound late and any mismatch
''' only shows up at run time.
''' </summary>
Public AttachmentFilesList As Object
Public ConnectionString As String

''' <summary>
''' Registry.GetValue returns Nothing when the key or value name is missing, because the default
''' argument passed here is Nothing. The implicit conversion to String keeps that as Nothing, while
''' a DWORD value becomes its decimal text.
''' </summary>
Public WorkingFolder As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "WorkingFolder", Nothing)
Public eMailSyncTime As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "e-MailSyncTime", Nothing)
Public DeleteMailOnSRV As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "DeleteMailOnSRV", Nothing)
Public BackUpeMailPath As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "BackUpeMailPath", Nothing)
''' <summary>
''' The Object to Integer conversion turns a missing value (Nothing) into 0 and a numeric string
''' such as "30" into 30. A non-numeric string throws during type initialization, and after that
''' every access to this module fails for the rest of the process.
''' </summary>
Public BackUpeMailDeleteAfter As Integer = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "BackUpeMailDeleteAfter", Nothing)
Public EnableAutoReply As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "EnableAutoReply", Nothing)
Public AutoReplySuccess As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "AutoReplySuccess", Nothing)
Public AutoReplyFailure As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "AutoReplyFailure", Nothing)
Public ReplyForward As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "ReplyForward", Nothing)
Public ReplyForwardFixedAddress As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "ReplyForwardFixedAddress", Nothing)
Public ReplyForwardNoErrorFiletypes As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "ReplyForwardNoErrorFiletypes", Nothing)
Public AuthenticationYESNO As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "AuthenticationYESNO", Nothing)
Public eMailBodytextChoise As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "eMailBodytextChoise", Nothing)
Public OutgoingSMTPsrv As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "OutgoingSMTPsrv", Nothing)
Public OutgoingSMTPport As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "OutgoingSMTPport", Nothing)
Public OutgoingSMTPencryption As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "OutgoingSMTPencryption", Nothing)
Public OutgoingSMTPfromAddress As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "OutgoingSMTPfromAddress", Nothing)
Public OutgoingSMTPusername As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "OutgoingSMTPusername", Nothing)
Public OutgoingSMTPpassword As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "OutgoingSMTPpassword", Nothing)


Public MoveiMAPemail As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "MoveiMAPemail", Nothing)
Public MoveiMAPemailPath As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "MoveiMAPemailPath", Nothing)

Public SaveUnknownAttachment As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "SaveUnknownAttachment", Nothing)
Public SaveUnknownAttachmentPath As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "SaveUnknownAttachmentPath", Nothing)
Public emailFileName As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "emailFileName", Nothing)

''' <summary>
''' The field is named MailIndex, but the registry value it reads is named "CreateIndexFile", so a
''' search by field name will not find the registry entry.
''' </summary>
Public MailIndex As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "CreateIndexFile", Nothing)

Public AcceptSelfSigned As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "AcceptSelfSigned", Nothing)
''' <summary>
''' This line and the next two read from the "\email" subkey, not "\Configuration", so these three
''' settings must be stored under that other key.
''' </summary>
Public BypassSLL As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\email", "BypassSLL", Nothing)
Public emailErrorFolder As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\email", "emailErrorFolder", Nothing)
Public EWSversion As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\email", "EWSversion", Nothing)

Public ImportBetweenEmail As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "ImportBetweenEmail", Nothing)
''' <summary>
''' Convert.ToDateTime(Nothing) yields DateTime.MinValue, so a missing start value means no lower
''' bound. A string is parsed with the current culture, so the same stored text can parse
''' differently under other regional settings, and text that cannot be parsed throws during type
''' initialization.
''' </summary>
Public ImportBetweenStartEmail As DateTime = Convert.ToDateTime(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "ImportBetweenStartEmail", Nothing))
''' <summary>
''' As on the line above, a missing value gives DateTime.MinValue. That makes the end bound earlier
''' than any real date unless the value is present.
''' </summary>
Public ImportBetweenEndEmail As DateTime = Convert.ToDateTime(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "ImportBetweenEndEmail", Nothing))


Public GraphScope As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "GraphScope", Nothing)
Public GraphAuthorityFormat As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "GraphAuthorityFormat", Nothing)

Public LoggingToFile As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "LoggingToFile", Nothing)
Public LoggingForemail As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "LoggingForemail", Nothing)
Public LogPath As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "LogPath", Nothing)

''' <summary>
''' These flags are kept as the strings "1", not Booleans, so comparisons against them must use
''' string values. The counter starts at 0 for the process and is not reset here.
''' </summary>
Public CheckStartOK As String = "1"
Public ReadyForNextRow As String = "1"
Public AttacmentFileCount As Integer = 0
''' <summary>
''' These are the fixed status texts for accepted and rejected attachments. Changing them changes
''' every place that writes or compares these exact strings.
''' </summary>
Public AttachmentFileStatusOK As String = "File is ok and imported"
Public AttachmentFileStatusNG As String = "Wrong filetype, file is not imported"
''' <summary>
''' These three values match the arguments the EventLog API takes for a source, log and machine,
''' where "." denotes the local computer.
''' </summary>
Public sSource As String = "Auto Import - email"
Public sLog As String = "Application"
Public sMachine As String = "."


''' <summary>
''' This is read from "\Configuration" like most settings, and it is Nothing when the value is
''' absent, so callers that use it as a character must handle that case.
''' </summary>
Public DelChar As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "DelChar", Nothing)
End Module
