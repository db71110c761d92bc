-- The two tables of Batch.mdb that the email service reads.
-- Yes/No columns are BOOLEAN: 1 for yes, 0 for no.
CREATE TABLE eMail (
    ProfileName TEXT PRIMARY KEY,
    Enabled BOOLEAN NOT NULL DEFAULT 1,
    MailServer TEXT NOT NULL,
    SRVtype TEXT NOT NULL,
    Port INTEGER NOT NULL DEFAULT 0,
    UserName TEXT NOT NULL DEFAULT '',
    Password TEXT NOT NULL DEFAULT '',
    FilePath TEXT NOT NULL,
    FileType TEXT NOT NULL DEFAULT 'PDF',
    SSL BOOLEAN NOT NULL DEFAULT 0,
    InboxFolder TEXT NOT NULL DEFAULT 'INBOX',
    Filter TEXT NOT NULL DEFAULT 'All',
    DelMove BOOLEAN NOT NULL DEFAULT 0,
    DeleteMoveBox TEXT NOT NULL DEFAULT '',
    DownloadOption TEXT NOT NULL DEFAULT 'Attachments only',
    UseSharedMailbox BOOLEAN NOT NULL DEFAULT 0,
    SharedMailboxEmail TEXT NOT NULL DEFAULT '',
    DelOldBackupFiles BOOLEAN NOT NULL DEFAULT 0,
    DelOldBackupDays INTEGER NOT NULL DEFAULT 0,
    InboxFolderID TEXT,
    MoveToFolderID TEXT
);

CREATE TABLE DoNotReplyList (
    Reply_email TEXT NOT NULL,
    Reply_Success BOOLEAN NOT NULL DEFAULT 0,
    Reply_Failed BOOLEAN NOT NULL DEFAULT 0
);
