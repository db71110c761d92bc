Imports MailKit
Imports MimeKit

''' <summary>POP3 and IMAP downloads and the auto-replies, against dovecot and postfix.</summary>
Public Class MailTests

    ''' <summary>
    ''' invoice is a one-page A4 PDF and notes a small text file, both in the working folder;
    ''' attached together they give a mail one wanted and one unwanted attachment.
    ''' </summary>
    Private ReadOnly invoice, notes As String

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test starts with a fresh working folder,
    ''' reset settings and emptied mailboxes before its two files are written.
    ''' </summary>
    Public Sub New()
        NewWorkingFolder()
        invoice = Pdf("invoice.pdf", iTextSharp.text.PageSize.A4)
        notes = Path.Combine(Folder, "notes.txt")
        System.IO.File.WriteAllText(notes, "not wanted")
    End Sub

    ''' <summary>
    ''' Polls the sender's INBOX up to 50 times, 200 ms apart (about 10 seconds), until at least one
    ''' reply is there, then returns the HTML body of every mail in it. It waits only for the first
    ''' reply, so a caller expecting several must poll again. If nothing arrives it still reads the
    ''' box and returns an empty array.
    ''' </summary>
    Private Function Replies() As String()
        For i = 1 To 50
            If Subjects("sender@test.local", "INBOX").Length > 0 Then Exit For
            Threading.Thread.Sleep(200)
        Next
        Using client = Imap("sender@test.local")
            client.Inbox.Open(FolderAccess.ReadOnly)
            ' Fetch(0, -1) spans the whole folder; each message is then loaded in full by its UID
            ' to read the HTML body.
            Return client.Inbox.Fetch(0, -1, MessageSummaryItems.UniqueId).Select(Function(m) client.Inbox.GetMessage(m.UniqueId).HtmlBody).ToArray()
        End Using
    End Function

    <Fact>
    Public Sub Pop3SavesWantedAndUnknownAttachmentsBacksUpTracesAndDeletes()
        ' Turns on the disk backup for this test only; NewWorkingFolder writes "0" back for the
        ' next one.
        Microsoft.Win32.Registry.SetValue(RegistryKey, "BackUpeMailOnDisk", "1")
        LoggingForemail = "1"
        ' The first mail carries a wanted PDF and an unwanted text file, the second has no
        ' attachment; both are backed up, hence the count of 2 below.
        Deliver("alice@test.local", "INBOX", MessageFlags.None, Mail("Invoice", invoice, notes), Mail("Plain"))
        ' The profile name "pop" is why the unknown attachment and the backups land in sub-folders
        ' named pop.
        AddProfile("ProfileName", "pop", "SRVtype", "POP3", "Port", 10110, "DownloadOption", "Attachments only")
        Run()
        ' Saved names are digits, five hex characters and then the original name, the same form
        ' the myGUID test checks.
        Assert.Matches("^\d+[0-9a-f]{5}invoice\.pdf$", Files("out").Single())
        Assert.Matches("^\d+[0-9a-f]{5}notes\.txt$", Files("unknown/pop").Single())
        Assert.Equal(2, Files("backup/pop").Length)
        Assert.Empty(Subjects("alice@test.local", "INBOX"))
        ' The trace log name is built from year, month and day without zero padding, as Log()
        ' builds the service log name.
        Assert.Contains("RETR", System.IO.File.ReadAllText(Path.Combine(Folder, "Logs", Now.Year & "-" & Now.Month & "-" & Now.Day & "-POP3TraceLog.log")))
        ' No MyListener may stay registered after the run, or the mail trace would carry into the
        ' next profile.
        Assert.Empty(Trace.Listeners.OfType(Of MyListener))
    End Sub

    <Theory>
    <InlineData("POP3", 10995, "1", True)>
    <InlineData("IMAP", 10993, "1", True)>
    <InlineData("IMAP", 10993, "0", False)>
    Public Sub SslTakesTheSelfSignedCertificateOnlyWhenAcceptSelfSignedIsOn(ByVal type As String, ByVal port As Integer, ByVal accept As String, ByVal fetched As Boolean)
        ' With "0" the server's self-signed certificate is refused, so no file arrives and an
        ' ERROR is logged; each InlineData row pairs the flag with that expected result.
        AcceptSelfSigned = accept
        Deliver("alice@test.local", "INBOX", MessageFlags.None, Mail("Invoice", invoice))
        AddProfile("SRVtype", type, "Port", port, "SSL", True, "DownloadOption", "Attachments only")
        Run()
        Assert.Equal(fetched, Files("out").Length = 1)
        Assert.Equal(Not fetched, Log().Contains("ERROR: "))
    End Sub

    <Fact>
    Public Sub AWrongPasswordIsLoggedAndTheNextProfileStillRuns()
        Deliver("alice@test.local", "INBOX", MessageFlags.None, Mail("Invoice", invoice))
        ' Profile a fails to log in. Profile b takes the default IMAP settings of the same inbox,
        ' and its single saved file shows that the failure does not stop the loop over profiles.
        AddProfile("ProfileName", "a", "SRVtype", "POP3", "Port", 10110, "Password", "wrong")
        AddProfile("ProfileName", "b", "DownloadOption", "Attachments only")
        Run()
        Assert.Contains("ERROR: ", Log())
        Assert.Single(Files("out"))
    End Sub

    <Theory>
    <InlineData("POP3", 10110)>
    <InlineData("IMAP", 10143)>
    Public Sub ABatchListProfileSavesToTheBatchQueueWatchFolderOrKeepsTheMail(ByVal type As String, ByVal port As Integer)
        ' The watch folder is registered and then deleted, so the first run has nowhere to save
        ' the batch list and must leave the mail in the INBOX. Once the folder is recreated, the
        ' second run saves the list there.
        Microsoft.Win32.Registry.SetValue(RegistryKey & "\BatchQueue", "WatchFolder", Folder & "/watch/")
        Directory.Delete(Folder & "/watch")
        Dim batchList = Path.Combine(Folder, "BatchList.txt")
        System.IO.File.WriteAllText(batchList, "1;2")
        Deliver("alice@test.local", "INBOX", MessageFlags.None, Mail("Batch", batchList))
        ' FileType here names the attachment file itself rather than an extension.
        AddProfile("SRVtype", type, "Port", port, "FileType", "BatchList.txt")
        Run()
        Assert.Equal({"Batch"}, Subjects("alice@test.local", "INBOX"))
        Directory.CreateDirectory(Folder & "/watch")
        Run()
        Assert.Equal({"BatchList.txt"}, Files("watch"))
    End Sub

    <Theory>
    <InlineData("POP3", 10110)>
    <InlineData("IMAP", 10143)>
    <InlineData("EWS", 10143)>
    Public Sub AShortExtensionIsAnUnknownFileTypeAndTheNextMailStillRuns(ByVal type As String, ByVal port As Integer)
        ' A two-letter extension. The short-extension mail is delivered before the invoice, so the
        ' single file in out proves the first mail does not stop the second. The default profile
        ' name "test" gives the unknown/test folder.
        Dim gz = Path.Combine(Folder, "a.gz")
        System.IO.File.WriteAllText(gz, "x")
        Deliver("alice@test.local", "INBOX", MessageFlags.None, Mail("Short", gz), Mail("Invoice", invoice))
        AddProfile("SRVtype", type, "Port", port)
        Run()
        Assert.Single(Files("out"))
        Assert.Single(Files("unknown/test"))
    End Sub

    <Theory>
    <InlineData("All", "")>
    <InlineData("Unseen", "seen")>
    <InlineData("Seen", "flagged,new")>
    <InlineData("Flagged", "new,seen")>
    Public Sub ImapFilterPicksTheMailsItNames(ByVal filter As String, ByVal left As String)
        ' Three mails, one for each flag state. The left column is the comma-joined, sorted
        ' subjects still in the INBOX after the run. For example, Unseen takes the flagged and the
        ' new mail and leaves only "seen".
        Deliver("alice@test.local", "INBOX", MessageFlags.Seen, Mail("seen"))
        Deliver("alice@test.local", "INBOX", MessageFlags.Flagged, Mail("flagged"))
        Deliver("alice@test.local", "INBOX", MessageFlags.None, Mail("new"))
        AddProfile("Filter", filter, "DownloadOption", "Attachments only")
        Run()
        Assert.Equal(left, String.Join(",", Subjects("alice@test.local", "INBOX")))
    End Sub

    <Fact>
    Public Sub ImapMovesFromAnotherFolderOfTheSharedMailbox()
        ' Mail logging is switched on so that the shared-mailbox line appears in the log.
        LoggingForemail = "1"
        Deliver("shared@test.local", "Archive", MessageFlags.None, Mail("Shared", invoice))
        ' Logs in as the default user, reads the Archive folder of the shared mailbox and, with
        ' DelMove, moves the mail to Backup instead of deleting it.
        AddProfile("InboxFolder", "Archive", "UseSharedMailbox", True, "SharedMailboxEmail", "shared@test.local",
                   "DelMove", True, "DeleteMoveBox", "Backup", "DownloadOption", "Attachments only")
        Run()
        Assert.Contains("Use Shared emailbox = true", Log())
        Assert.Single(Files("out"))
        Assert.Empty(Subjects("shared@test.local", "Archive"))
        Assert.Equal({"Shared"}, Subjects("shared@test.local", "Backup"))
        Assert.Empty(Trace.Listeners.OfType(Of MyListener))
    End Sub

    <Fact>
    Public Sub OldMailsLeaveTheMoveBoxOnceADay()
        Dim old = Mail("old")
        ' Dated 40 days back, beyond the 30-day limit set in the profile below.
        old.Date = Now.AddDays(-40)
        Deliver("alice@test.local", "Backup", MessageFlags.None, old, Mail("recent"))
        Deliver("alice@test.local", "INBOX", MessageFlags.None, Mail("new"))
        AddProfile("DelMove", True, "DeleteMoveBox", "Backup", "DelOldBackupFiles", True, "DelOldBackupDays", 30, "DownloadOption", "Attachments only")
        Run()
        ' The first run drops "old" from Backup and moves "new" in. The same-day second run keeps
        ' the re-delivered old mail, which is the once-a-day rule.
        Assert.Equal({"new", "recent"}, Subjects("alice@test.local", "Backup"))
        Deliver("alice@test.local", "Backup", MessageFlags.None, old)
        Run()
        Assert.Equal({"new", "old", "recent"}, Subjects("alice@test.local", "Backup"))
    End Sub

    <Fact>
    Public Sub AutoReplySendsSuccessOrFailureAndTheTemplateForSeveralAttachments()
        EnableAutoReply = "1"
        ' Good has only the PDF, Bad has no attachment, and Both has the PDF and the unwanted text
        ' file. That should produce one success reply, one failure reply and one template reply.
        Deliver("alice@test.local", "INBOX", MessageFlags.None, Mail("Good", invoice), Mail("Bad"), Mail("Both", invoice, notes))
        AddProfile("DownloadOption", "Attachments only")
        Run()
        Dim bodies = Replies()
        ' Replies() returns once the first reply is there; this loop polls up to 20 more times,
        ' 200 ms apart, until all three have arrived.
        For i = 1 To 20
            If bodies.Length = 3 Then Exit For
            Threading.Thread.Sleep(200)
            bodies = Replies()
        Next
        Assert.Single(bodies, Function(b) b.Contains("its attachments have been imported"))
        Assert.Single(bodies, Function(b) b.Contains("no attachment of it could be imported"))
        Assert.Single(bodies, Function(b) b.Contains("<tr><td>invoice.pdf</td><td>Imported</td></tr>") AndAlso b.Contains("<tr><td>notes.txt</td><td>Not imported</td></tr>"))
    End Sub

    <Fact>
    Public Sub TheDoNotReplyListStopsOnlyTheRepliesItNames()
        ' Blocks success replies to the sender (1) but not failure replies (0).
        Sql("INSERT INTO DoNotReplyList (Reply_email, Reply_Success, Reply_Failed) VALUES ('sender@test.local', 1, 0)")
        ' SendAutoReply is called directly and reads these settings, not a downloaded mail.
        OutgoingSMTPtoAddress = "sender@test.local" : OutgoingSMTPsubject = "x"
        SuccessMail = "1"
        SendAutoReply()
        Assert.Contains("Success mail is not sent", Log())
        SuccessMail = "0"
        SendAutoReply()
        ' Exactly one reply, the failure one, so the blocked success reply was never sent.
        Assert.Contains("no attachment of it could be imported", Replies().Single())
    End Sub

    <Theory>
    <InlineData("None", "10025", "0")>
    <InlineData("None", "10025", "1")>
    <InlineData("SSL", "10465", "1")>
    <InlineData("TLS", "10587", "1")>
    Public Sub AutoReplyIsSentOverEachEncryption(ByVal encryption As String, ByVal port As String, ByVal authentication As String)
        ' Each row pairs an encryption mode with the port the stub serves it on; the two plain
        ' rows run without and with authentication.
        OutgoingSMTPencryption = encryption : OutgoingSMTPport = port : AuthenticationYESNO = authentication
        OutgoingSMTPtoAddress = "sender@test.local" : OutgoingSMTPsubject = "x" : SuccessMail = "1"
        SendAutoReply()
        Assert.DoesNotContain("ERROR", Log())
        Assert.Contains("its attachments have been imported", Replies().Single())
    End Sub

    <Fact>
    Public Sub AnSmtpFailureIsLoggedNotThrown()
        ' Nothing listens on port 1, so both sends fail.
        OutgoingSMTPport = "1"
        OutgoingSMTPtoAddress = "sender@test.local" : OutgoingSMTPsubject = "x" : SuccessMail = "1"
        SendAutoReply()
        SendAutoReplyTemplate(New AttachmentFiles())
        Assert.Contains("ERROR: ", Log())
        ' With every "ERROR: " removed, an "ERROR " entry must remain, so the two sends log their
        ' failures in different forms.
        Assert.Contains("ERROR ", Log().Replace("ERROR: ", ""))
    End Sub

End Class
