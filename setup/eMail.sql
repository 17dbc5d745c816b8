-- Table eMail of Batch.mdb: one row a mail profile, with the columns that StartDownload reads.
-- Where the OS is not Windows, Batch.mdb is a SQLite file: sqlite3 Batch.mdb < eMail.sql
CREATE TABLE eMail (
  ProfileName TEXT NOT NULL DEFAULT '',
  Enabled BOOLEAN NOT NULL DEFAULT 0,
  SRVtype TEXT NOT NULL DEFAULT 'IMAP', -- POP3, IMAP, EWS; any other is Graph
  MailServer TEXT NOT NULL DEFAULT '', -- EWS: the service URL; Graph: the tenant
  Port INTEGER NOT NULL DEFAULT 0,
  UserName TEXT NOT NULL DEFAULT '', -- Graph: the client id
  Password TEXT NOT NULL DEFAULT '', -- Graph: the client secret
  SSL BOOLEAN NOT NULL DEFAULT 0,
  FilePath TEXT NOT NULL DEFAULT '', -- ends with the path separator
  FileType TEXT NOT NULL DEFAULT 'PDF', -- allowed types, e.g. PDF;TIF; or email, BatchList.txt, BatchDelete.txt
  InboxFolder TEXT NOT NULL DEFAULT 'INBOX',
  Filter TEXT NOT NULL DEFAULT 'All', -- All, Unseen, Seen, Flagged
  DelMove BOOLEAN NOT NULL DEFAULT 0, -- 1: move to DeleteMoveBox (Graph, EWS: MoveToFolderID), 0: delete
  DeleteMoveBox TEXT NOT NULL DEFAULT '',
  DownloadOption TEXT NOT NULL DEFAULT 'Attachments only',
  UseSharedMailbox BOOLEAN NOT NULL DEFAULT 0,
  SharedMailboxEmail TEXT NOT NULL DEFAULT '',
  DelOldBackupFiles BOOLEAN NOT NULL DEFAULT 0,
  DelOldBackupDays INTEGER NOT NULL DEFAULT 30,
  InboxFolderID TEXT,
  MoveToFolderID TEXT
);
