-- The two tables of Batch.mdb that the email service reads.
-- Yes/No columns hold 'True' or 'False', as Jet compares them in the service's queries.
CREATE TABLE eMail (
    ProfileName TEXT PRIMARY KEY,
    Enabled BOOLEAN NOT NULL DEFAULT 'True',
    MailServer TEXT NOT NULL,
    SRVtype TEXT NOT NULL,
    Port INTEGER NOT NULL DEFAULT 0,
    UserName TEXT NOT NULL DEFAULT '',
    Password TEXT NOT NULL DEFAULT '',
    FilePath TEXT NOT NULL,
    FileType TEXT NOT NULL DEFAULT 'PDF',
    SSL BOOLEAN NOT NULL DEFAULT 'False',
    InboxFolder TEXT NOT NULL DEFAULT 'INBOX',
    Filter TEXT NOT NULL DEFAULT 'All',
    DelMove BOOLEAN NOT NULL DEFAULT 'False',
    DeleteMoveBox TEXT NOT NULL DEFAULT '',
    DownloadOption TEXT NOT NULL DEFAULT 'Attachments only',
    UseSharedMailbox BOOLEAN NOT NULL DEFAULT 'False',
    SharedMailboxEmail TEXT NOT NULL DEFAULT '',
    DelOldBackupFiles BOOLEAN NOT NULL DEFAULT 'False',
    DelOldBackupDays INTEGER NOT NULL DEFAULT 0,
    InboxFolderID TEXT,
    MoveToFolderID TEXT
);

CREATE TABLE DoNotReplyList (
    Reply_email TEXT NOT NULL,
    Reply_Success BOOLEAN NOT NULL DEFAULT 'False',
    Reply_Failed BOOLEAN NOT NULL DEFAULT 'False'
);
