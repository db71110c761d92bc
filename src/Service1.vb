Imports System.IO
Imports System.ServiceProcess
Imports System.Data.OleDb
Imports System.Net.Security
Imports Limilabs.Client.POP3
Imports Limilabs.Client.IMAP
Imports Limilabs.Mail
Imports Limilabs.Mail.MIME
Imports Limilabs.Mail.Headers
Imports Limilabs.Client
Imports System.Timers

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' Declared WithEvents so Timer1_Elapsed can bind to it with Handles; as a System.Timers.Timer
    ''' with no SynchronizingObject, it raises Elapsed on a thread-pool thread, so a new tick can
    ''' arrive while an earlier download is still running.
    ''' </summary>
    Friend WithEvents Timer1 As Timers.Timer

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. Your service will start running here.
        WriteToLogFile("email service is started")
        ' eMailSyncTime is used directly as the timer interval, so it is read as milliseconds; for
        ' example, 300000 gives a five-minute cycle instead of the 60000 set in
        ' InitializeComponent.
        WriteToLogFile("Timer is enabled and set to " & eMailSyncTime)
        ' The timer is already enabled by InitializeComponent; setting Interval on an enabled
        ' System.Timers.Timer restarts the countdown, so the first tick comes one full
        ' eMailSyncTime after start.
        Timer1.Enabled = True
        Timer1.Interval = eMailSyncTime
    End Sub

    ''' <summary>
    ''' Only logs the stop; Timer1 is not disabled here, and the service host ends the process after
    ''' stopping.
    ''' </summary>
    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
        WriteToLogFile("email service is stopped")
    End Sub

    ''' <summary>
    ''' Processes every profile row once per call; it is started by Timer1_Elapsed and uses
    ''' CheckStartOK as a string flag, where "1" means idle and "0" means a run is in progress.
    ''' </summary>
    Public Sub StartDownload()
        ' A run that is still working has set the flag to "0", so an overlapping tick logs and
        ' returns without touching the shared profile fields the running download is using.
        If CheckStartOK = "1" Then
            WriteToLogFile("CheckStartOK = 1 then start download email")
        Else
            WriteToLogFile("CheckStartOK = 0, do NOT start downloading email")
            Exit Sub
        End If
        '====================================================
        ' 20210406 Set database connectionstring
        ' Create database connectionstring and persistant adapter
        ' Open runningTime.mdb using OleDbConnection
        ' The runningTime.mdb db is the AutoImport Batch.mdb database
        ' Should be the same on both client and server side.
        ' Add password security for Batch.mdb and modify the connectionstring
        If My.Computer.Registry.GetValue(RegistryKey, "UseMDBPassword", Nothing) = "1" Then
            ' The registry holds the password encoded; it is passed through
            ' Encode_Decode.base64Decode before it goes into the Jet connection string.
            Dim BatchMDBpassword As String = My.Computer.Registry.GetValue(RegistryKey, "MDBPassword", Nothing)
            ' WorkingFolder must not end with a backslash, because "\Batch.mdb" is appended to it
            ' to form the Data Source.
            ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + WorkingFolder + "\Batch.mdb;Jet OLEDB:Database Password=" & Encode_Decode.base64Decode(BatchMDBpassword)
            WriteToLogFile("Use password protected Access Database")
        Else
            ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & WorkingFolder & "\Batch.mdb;"
            WriteToLogFile("Use none password protected Access Database")
        End If
        ' Declared outside the Try so the Catch block can close a connection that opened before
        ' the failure.
        Dim conn1 As OleDbConnection = Nothing
        Try
            ' Set inside the Try, and reset to "1" only after the Try/Catch ends, so the flag is
            ' freed whether the rows succeed or throw.
            CheckStartOK = "0" 'a tick during this run does not start another
            WriteToLogFile("Try open batch.mdb")
            Dim da1 As OleDbDataAdapter = Nothing
            conn1 = New OleDbConnection(ConnectionString)
            conn1.Open()
            ' Loads the whole table into memory at once; each row is one mail profile, and rows
            ' are processed in the order the provider returns them.
            da1 = New OleDbDataAdapter("select * from eMail", conn1)
            Dim ds As DataSet = New DataSet
            da1.Fill(ds)

            For Each DTrow As DataRow In ds.Tables(0).Rows

                ' An unchecked Enabled box skips the row, but the log line and the move to the
                ' next row still follow.
                If DTrow.Item("Enabled") = False Then
                    WriteToLogFile("email profile is disabled, not imported")
                Else

                    ' These assignments overwrite module-level fields that the download routines
                    ' read as their only input, so each row fully replaces the settings of the
                    ' previous one; a DBNull in any of these columns throws, and the Catch then
                    ' ends the remaining rows as well.
                    eMailServer = DTrow.Item("MailServer")
                    eMailType = DTrow.Item("SRVtype")
                    eMailPort = DTrow.Item("Port")
                    eMailUsername = DTrow.Item("UserName")
                    eMailPassword = DTrow.Item("Password")
                    eMailAttachmentPath = DTrow.Item("FilePath")
                    eMailattachmentFile = DTrow.Item("FileType")
                    eMailSSLonoff = DTrow.Item("SSL")
                    emailProfileName = DTrow.Item("ProfileName")
                    InboxFolder = DTrow.Item("InboxFolder")
                    eMailfilter = DTrow.Item("Filter")
                    emailDeleteMove = DTrow.Item("DelMove")
                    emailDeleteMoveBox = DTrow.Item("DeleteMoveBox")
                    DownloadOption = DTrow.Item("DownloadOption")
                    UseSharedMailbox = DTrow.Item("UseSharedMailbox")
                    SharedMailboxEmail = DTrow.Item("SharedMailboxEmail")
                    eMailDelOldBackupFiles = DTrow.Item("DelOldBackupFiles")
                    eMailDelOldBackupDays = DTrow.Item("DelOldBackupDays")
                    ' Only the two folder-ID columns are turned into text with ToString, so a
                    ' DBNull there becomes an empty string instead of an exception.
                    InboxFolderID = DTrow.Item("InboxFolderID").ToString
                    emailMoveToFolderID = DTrow.Item("MoveToFolderID").ToString


                    ' SRVtype picks the transport; any value other than "POP3", "IMAP" or "EWS",
                    ' including an empty one, goes to the Graph branch.
                    If eMailType = "POP3" Then
                        WriteToLogFile("email type is POP3")
                        POP3download()
                    ElseIf eMailType = "IMAP" Then
                        WriteToLogFile("email type is IMAP")
                        iMAPdownload()
                    ElseIf eMailType = "EWS" Then
                        WriteToLogFile("email type is EWS")
                        EWS.Download()
                    Else
                        WriteToLogFile("eMailType = Graph")
                        ' The value returned by this call is not kept or awaited here, so the loop
                        ' moves on to the next row as soon as the call returns.
                        Graph.DownloadGraphMailAsync()
                    End If

                End If
                WriteToLogFile("goto next row in DB")
            Next
            ' Stamped only after all rows are done; iMAPdownload compares against this date, so
            ' its backup-folder cleanup runs on the first cycle of each day and is skipped on
            ' later cycles that day.
            DelBackupFilesDateTime = Now.Date
            conn1.Close()
            conn1.Dispose()
            conn1 = Nothing
        Catch ex As Exception
            ' Logged as event ID 8002 to the Windows event log set by sLog, sMachine and sSource,
            ' as well as to the text log.
            Dim myLog As New EventLog(sLog, sMachine, sSource)
            myLog.WriteEntry(ex.Message, EventLogEntryType.Error, 8002)
            WriteToLogFile("ERROR: " & ex.Message)
            If conn1 IsNot Nothing Then conn1.Close()
        End Try
        WriteToLogFile("Set CheckStartOK to 1")
        ' Reached after both success and failure, so the next tick may start a new run.
        CheckStartOK = "1" 'everything is ok, start import again
    End Sub

    ''' <summary>
    ''' Downloads every message of the current POP3 profile, handles it according to the shared
    ''' profile fields, and then deletes it from the server unless saving to the batch watch folder
    ''' failed.
    ''' </summary>
    Sub POP3download()
        Dim TraceListener As MyListener = Nothing
        If LoggingForemail = "1" Then
            Log.Enabled = True
            ' The trace file name is built from the date parts without zero padding, giving one
            ' POP3 trace file per day in the form year-month-day-POP3TraceLog.log with month 3
            ' written as "3".
            TraceListener = New MyListener(LogPath & Now.Year & "-" & Now.Month & "-" & Now.Day & "-POP3TraceLog.log")
            Trace.Listeners.Add(TraceListener)
            Trace.AutoFlush = True
        End If
        Try
            WriteToLogFile("Try POP3 download")
            Using pop3 As New Pop3
                If AcceptSelfSigned = "1" Then
                    ' With AcceptSelfSigned set to "1", ValidateCertificate decides on the server
                    ' certificate instead of the library's default check.
                    AddHandler pop3.ServerCertificateValidate, AddressOf ValidateCertificate
                End If
                If eMailSSLonoff = True Then
                    WriteToLogFile("POP3 SSL is on")
                    pop3.ConnectSSL(eMailServer, eMailPort)
                Else
                    WriteToLogFile("POP3 SSL is off")
                    pop3.Connect(eMailServer, eMailPort)
                End If
                ' UseBestLogin picks the login method for the server; a bad login throws, and the
                ' outer Catch ends this profile.
                pop3.UseBestLogin(eMailUsername, eMailPassword)
                ' On a POP3 client GetAll returns the UIDs of all messages in the mailbox; there
                ' is no filter, so every message is processed.
                Dim uidl As List(Of String) = pop3.GetAll()
                WriteToLogFile("Try downloading all emails")
                For Each uid As String In uidl
                    ' MailUID is shared state; the merge step below builds the body PDF path from
                    ' it, so it must be set before MoveMerge is called.
                    MailUID = uid
                    Dim EmailAttachmentList As New ArrayList
                    Dim builder As New MailBuilder
                    Dim eml() As Byte = pop3.GetMessageByUID(uid)
                    Dim email As IMail = builder.CreateFromEml(eml)
                    WriteToLogFile("get mail")

                    ' With several senders, only the last address remains in
                    ' OutgoingSMTPtoAddress, and the autoreply uses it as the reply target.
                    For Each mb1 As MailBox In email.From
                        OutgoingSMTPtoAddress = mb1.Address
                        WriteToLogFile("From: " & OutgoingSMTPtoAddress)
                    Next

                    For Each mb1 As MailBox In email.To
                        MailtoAddress = mb1.Address
                        WriteToLogFile("To: " & MailtoAddress)
                    Next

                    ' In Visual Basic a string compared with Nothing is also equal to an empty
                    ' string, so a missing or empty subject is stored as the text "Nothing".
                    If email.Subject = Nothing Then
                        OutgoingSMTPsubject = "Nothing"
                    Else
                        OutgoingSMTPsubject = email.Subject
                    End If
                    WriteToLogFile("Subject: " & OutgoingSMTPsubject)
                    OutgoingSMTPbody = email.GetBodyAsText
                    ' Date is nullable; a message with no Date header makes Value throw, and the
                    ' outer Catch then ends the whole profile, including the messages that follow.
                    OutgoingSMTPsentdate = email.Date.Value
                    WriteToLogFile("Sent: " & OutgoingSMTPsentdate)

                    ' 20220908
                    AttacmentFileCount = email.Attachments.Count

                    ' Collects each attachment's name with an OK or NG status so
                    ' SendAutoReplyTemplate can list them when a message has more than one
                    ' attachment.
                    Dim AttachmentList As New AttachmentFiles() 'To save attachmentname and status
                    AttachmentList.FileNameHeader = "File Names"
                    ' 20220908
                    AttachmentList.FileStatusHeader = "Status"

                    ' 20201014 'executed 2 times
                    'Save a copy in the backup folder
                    If My.Computer.Registry.GetValue(RegistryKey, "BackUpeMailOnDisk", Nothing) = "1" Then
                        ' The message is fetched again for the backup, so a message that also goes
                        ' to TMP is downloaded three times in all.
                        Dim BackupEML() As Byte = pop3.GetMessageByUID(uid)
                        My.Computer.FileSystem.CreateDirectory(BackUpeMailPath & emailProfileName)
                        ' BackUpeMailPath is joined straight to the profile name, so it must end
                        ' with a separator; for profile "Sales" and UID "abc", the file is
                        ' Sales\yyyyMMdd_abc.eml under that path, with today's date.
                        Dim sFullPath1 As String = String.Format(BackUpeMailPath & emailProfileName & "\" & Format(DateTime.Now, "yyyyMMdd") & "_{0}.eml", uid)
                        IO.File.WriteAllBytes(sFullPath1, BackupEML)
                        WriteToLogFile("Backup mail to disk")
                    End If

                    'Save log in the attachmentfolder/TMP (BODY and eml)
                    If Not DownloadOption = "Attachments only" Then
                        ' Uses the first ten characters of a new GUID string, that is eight hex
                        ' digits, the hyphen and one more digit, as a per-message folder name
                        ' under WorkingFolder\TMP.
                        TMPUIDfolder = Left(Guid.NewGuid.ToString, 10)
                        Dim TmpEML() As Byte = pop3.GetMessageByUID(uid)
                        Try
                            My.Computer.FileSystem.CreateDirectory(WorkingFolder & "\TMP\" & TMPUIDfolder)
                            ' The format string has no {0}, so the UID argument is not used and
                            ' the file is always named mail.eml inside the per-message folder.
                            Dim sFullPath2 As String = String.Format(WorkingFolder & "\TMP\" & TMPUIDfolder & "\mail.eml", uid)
                            IO.File.WriteAllBytes(sFullPath2, TmpEML)
                            WriteToLogFile("Save EML to disk for conversion")
                            EML2pdf(WorkingFolder & "\TMP\" & TMPUIDfolder & "\mail.eml", WorkingFolder & "\TMP\" & TMPUIDfolder)
                        Catch ex As Exception
                            ' A failed save or conversion is only logged; the message is still
                            ' processed and later deleted.
                            WriteToLogFile("ERROR: " & ex.Message)
                        End Try
                    End If

                    ' Only download email files from email
                    If eMailattachmentFile = "email" Then
                        ' A FileType value of "email" means the body alone is imported: no
                        ' attachment is saved, and MoveMerge gets Nothing instead of a file list.
                        WriteToLogFile("Only download email from email")
                        'save body eml to MoveMerge folder eml2pdf
                        MoveMerge("email only", Nothing)
                        SuccessMail = "1"
                    Else
                        'Save log in the attachmentfolder/TMP (BODY and eml)
                        For Each attachment As Limilabs.Mail.MIME.MimeData In email.Attachments
                            ' For the batch list modes every attachment is saved, whatever its
                            ' name or extension, to the watch folder read from the BatchQueue
                            ' subkey.
                            If eMailattachmentFile = "BatchList.txt" Or eMailattachmentFile = "BatchDelete.txt" Then '20200308 Add BatchList.txt option or batchDelete.txt
                                WriteToLogFile("Found BatchList.txt or BatchDelete.txt, move to WatchedFolder for BatchDelete")
                                Dim WatchFolder As String = My.Computer.Registry.GetValue(RegistryKey & "\BatchQueue", "WatchFolder", Nothing)
                                Try
                                    ' WatchFolder is joined straight to the file name, so it must
                                    ' end with a separator.
                                    attachment.Save(WatchFolder & attachment.SafeFileName)
                                Catch ex As Exception
                                    WriteToLogFile("ERROR: " & ex.Message)
                                    WriteToLogFile("Keep mail on server, it could not be saved to the WatchFolder")
                                    ' Jumping past the delete and the autoreply leaves the message
                                    ' on the server, so the next cycle fetches and tries it again.
                                    GoTo keepOnServer
                                End Try
                            Else
                                ' InStrRev gives the 1-based position of the last dot, which is
                                ' also the 0-based index of the character after it; for
                                ' "report.pdf" it is 7, 10 - 7 = 3 passes, and Substring(7, 3)
                                ' gives "PDF", which must appear in the FileType text; "scan.tiff"
                                ' gives "TIF", and a name with no dot yields 0, so its first three
                                ' letters are tested.
                                If attachment.FileName.Length - InStrRev(attachment.FileName, ".", -1) >= 3 AndAlso eMailattachmentFile.Contains(UCase(attachment.FileName.Substring(InStrRev(attachment.FileName, ".", -1), 3))) Then
                                    WriteToLogFile("Try downloading file: " & attachment.FileName)
                                    Dim sFilename As String
                                    If DownloadOption = "Attachments only" Then
                                        ' In "Attachments only" mode the file goes straight into
                                        ' the profile's attachment path; eMailAttachmentPath must
                                        ' end with a separator, because the name is appended to it
                                        ' directly.
                                        sFilename = eMailAttachmentPath & UniqueGUID.myGUID & attachment.SafeFileName
                                    Else
                                        ' In all other modes the file goes to the TMP subfolder
                                        ' and its path is added to EmailAttachmentList, so the
                                        ' merge step can use it.
                                        sFilename = eMailAttachmentPath & "TMP\" & UniqueGUID.myGUID & attachment.SafeFileName
                                        My.Computer.FileSystem.CreateDirectory(eMailAttachmentPath & "TMP")
                                        EmailAttachmentList.Add(sFilename) 'Add saved Attachments to the list
                                    End If
                                    attachment.Save(sFilename)
                                    SuccessMail = "1"
                                    WriteToLogFile("Download attachment with correct filetype to " & sFilename)
                                    CreateMailIndexFile(sFilename)
                                    ' Records the name as the sender wrote it, not the prefixed
                                    ' saved name, so the autoreply shows the original file name.
                                    AttachmentList.Items.Add(New AttachmentItem(attachment.FileName, AttachmentFileStatusOK))
                                Else
                                    ' A non-matching attachment is still recorded as NG even when
                                    ' it is not saved anywhere.
                                    If SaveUnknownAttachment = "1" Then
                                        My.Computer.FileSystem.CreateDirectory(SaveUnknownAttachmentPath & emailProfileName)
                                        attachment.Save(SaveUnknownAttachmentPath & emailProfileName & "\" & UniqueGUID.myGUID & attachment.SafeFileName)
                                        WriteToLogFile("Save unknown attachment to disk")
                                    End If
                                    AttachmentList.Items.Add(New AttachmentItem(attachment.FileName, AttachmentFileStatusNG))
                                End If
                            End If
                            WriteToLogFile("Get next attachment")
                        Next

                        'Save log in the attachmentfolder/TMP (BODY and eml)
                        If DownloadOption = "" Or DownloadOption = "Attachments only" Then
                            ' Both the empty option and "Attachments only" go straight to deletion
                            ' without calling MoveMerge.
                            GoTo noTMPdownload
                        End If

                        ' 20210422 Add option of only attachments in one file, and email on first page
                        If DownloadOption = "email and attachments in one file (email first page)" Then
                            ' The body PDF path is taken from MailUID, so the body page goes first
                            ' in the merged file; the last-page option below appends it instead,
                            ' and any other option merges the attachments without the body.
                            EmailAttachmentList.Insert(0, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                        End If
                        If DownloadOption = "email and attachments in one file (email last page)" Then
                            EmailAttachmentList.Insert(EmailAttachmentList.Count, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                        End If

                        ' Passes the option text and the ordered paths as a String array;
                        ' MoveMerge decides the output from the option.
                        MoveMerge(DownloadOption, EmailAttachmentList.ToArray(GetType(String)))

                    End If
' Reached from the "email" branch, after the merge, and through the GoTo; only the watch-folder
' failure skips it.
noTMPdownload:
                    WriteToLogFile("Delete mail on server")
                    ' Deletes by UID; on POP3 the deletion is applied when the session is closed.
                    pop3.DeleteMessageByUID(uid)

                    '20210225 Add option to autoreply
                    If EnableAutoReply = "1" Then
                        WriteToLogFile("Send an autoreply")
                        'save attachmentLog file in the Autoimport attachmentfolder/TMP
                        If AttacmentFileCount > 1 Then
                            SendAutoReplyTemplate(AttachmentList)
                        Else
                            SendAutoReply()
                        End If
                    Else
                        WriteToLogFile("Do not send autoreply")
                    End If

keepOnServer:
                    ' Clears the success flag for the next message; AttacmentFileCount is not
                    ' reset here and is overwritten by the next message.
                    SuccessMail = "0"
                    WriteToLogFile("Reset successmail trigger and go to next mail")
                Next uid
                ' Closing the session ends it, and on POP3 that is when the deletes marked above
                ' are carried out.
                pop3.Close()
                SuccessMail = "0"
            End Using
        Catch ex As Exception
            Dim myLog As New EventLog(sLog, sMachine, sSource)
            ' Event ID 8003 marks a POP3 failure; an exception here stops the rest of this
            ' profile's messages but not the other profiles.
            myLog.WriteEntry(ex.Message, EventLogEntryType.Error, 8003)
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
        ' Removing and disposing the listener runs on success and on failure, so trace files are
        ' not left open between profiles.
        If TraceListener IsNot Nothing Then Trace.Listeners.Remove(TraceListener) : TraceListener.Dispose()
        WriteToLogFile("Call delete old files")

        '======================================================== Delete all logging files created yesterday (Later the Service must run on a different location (C:\Program Files\AutoImportService)
        DeleteOldFiles()
    End Sub

    ''' <summary>
    ''' Same flow as POP3download for IMAP, plus a chosen source folder, search filters,
    ''' shared-mailbox login, TIF conversion, a move-instead-of-delete option and a daily purge of
    ''' the move folder.
    ''' </summary>
    Sub iMAPdownload()
        Dim TraceListener As MyListener = Nothing
        If LoggingForemail = "1" Then
            Log.Enabled = True
            TraceListener = New MyListener(LogPath & Now.Year & "-" & Now.Month & "-" & Now.Day & "-iMAPTraceLog.log")
            Trace.Listeners.Add(TraceListener)
            Trace.AutoFlush = True
        End If
        Try
            WriteToLogFile("Try downloading iMAP mail")
            Using imap As New Imap

                If AcceptSelfSigned = "1" Then
                    ' Same certificate rule as POP3: with AcceptSelfSigned set to "1", chain
                    ' errors alone do not reject the server.
                    AddHandler imap.ServerCertificateValidate, AddressOf ValidateCertificate
                End If
                If eMailSSLonoff = True Then
                    WriteToLogFile("iMAP SSL is on")
                    imap.ConnectSSL(eMailServer, eMailPort)
                Else
                    WriteToLogFile("iMAP SSL is off")
                    imap.Connect(eMailServer, eMailPort)
                End If

                ' 20201219 if UseSharedMailbox then add emailAddress + \ to username
                If UseSharedMailbox = True Then
                    WriteToLogFile("Use Shared emailbox = true")
                    ' A shared mailbox is opened by logging in as username\shared-mailbox-address
                    ' with the user's own password, using plain Login instead of UseBestLogin.
                    imap.Login(eMailUsername & "\" & SharedMailboxEmail, eMailPassword)
                Else
                    WriteToLogFile("Use Shared emailbox = false")
                    imap.UseBestLogin(eMailUsername, eMailPassword)
                End If

                ' The comparison is case-sensitive, so a value such as "Inbox" goes through Select
                ' with that name, not SelectInbox.
                If InboxFolder <> "INBOX" Then
                    imap.Select(InboxFolder)
                Else
                    imap.SelectInbox()
                End If

                WriteToLogFile("Get mail from mailfolder: " & InboxFolder)

                ' 20220918 Get list of all MailUID filtered by filter option
                Dim uids As List(Of Int64)
                ' Maps the profile's Filter text to an IMAP search flag; any unknown or empty
                ' value falls back to all messages.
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

                ' Get every single MailUID from the list
                For Each uid As Int64 In uids
                    WriteToLogFile("Get every mail")
                    MailUID = uid
                    Dim EmailAttachmentList As New ArrayList
                    Dim eml() As Byte = imap.GetMessageByUID(uid)
                    Dim builder As New MailBuilder
                    Dim email As IMail = builder.CreateFromEml(eml)

                    For Each mb1 As MailBox In email.From
                        OutgoingSMTPtoAddress = mb1.Address()
                        ' A sender with no address gets a placeholder so the autoreply still has a
                        ' target; the POP3 path does not do this.
                        If OutgoingSMTPtoAddress = Nothing Then
                            OutgoingSMTPtoAddress = "NoName@address.com"
                        End If
                        WriteToLogFile("From: " & OutgoingSMTPtoAddress)
                    Next

                    For Each mb1 As MailBox In email.To
                        MailtoAddress = mb1.Address
                        WriteToLogFile("To: " & MailtoAddress)
                    Next

                    If email.Subject = Nothing Then
                        OutgoingSMTPsubject = "Nothing"
                    Else
                        OutgoingSMTPsubject = email.Subject
                    End If
                    WriteToLogFile("Subject: " & OutgoingSMTPsubject)
                    OutgoingSMTPbody = email.GetBodyAsText
                    ' As in POP3, a missing Date header makes Value throw and ends this profile in
                    ' the outer Catch.
                    OutgoingSMTPsentdate = email.Date.Value
                    WriteToLogFile("Sent: " & OutgoingSMTPsentdate)

                    ' 20220908
                    AttacmentFileCount = email.Attachments.Count
                    WriteToLogFile("Attachment Count = " & AttacmentFileCount)

                    Dim AttachmentList As New AttachmentFiles() 'To save attachmentname and status
                    AttachmentList.FileNameHeader = "File Names"
                    ' 20220908
                    AttachmentList.FileStatusHeader = "Status"

                    ' 20201014 'executed 2 times
                    'Save a copy in the backup folder
                    If My.Computer.Registry.GetValue(RegistryKey, "BackUpeMailOnDisk", Nothing) = "1" Then
                        Dim BackupEML() As Byte = imap.GetMessageByUID(uid)
                        My.Computer.FileSystem.CreateDirectory(BackUpeMailPath & emailProfileName)
                        Dim sFullPath1 As String = String.Format(BackUpeMailPath & emailProfileName & "\" & Format(DateTime.Now, "yyyyMMdd") & "_{0}.eml", uid)
                        IO.File.WriteAllBytes(sFullPath1, BackupEML)
                        WriteToLogFile("Backup email to disk")
                    End If

                    'Save log in the attachmentfolder/TMP (BODY and eml)
                    If Not DownloadOption = "Attachments only" Then
                        ' Same per-message TMP folder as in POP3: ten characters of a new GUID,
                        ' holding mail.eml for EML2pdf.
                        TMPUIDfolder = Left(Guid.NewGuid.ToString, 10)
                        Dim TmpEML() As Byte = imap.GetMessageByUID(uid)
                        Try
                            My.Computer.FileSystem.CreateDirectory(WorkingFolder & "\TMP\" & TMPUIDfolder)
                            Dim sFullPath2 As String = String.Format(WorkingFolder & "\TMP\" & TMPUIDfolder & "\mail.eml", uid)
                            IO.File.WriteAllBytes(sFullPath2, TmpEML)
                            EML2pdf(WorkingFolder & "\TMP\" & TMPUIDfolder & "\mail.eml", WorkingFolder & "\TMP\" & TMPUIDfolder)
                        Catch ex As Exception
                            WriteToLogFile("ERROR: " & ex.Message)
                        End Try
                    End If

                    ' Only download email files from email
                    If eMailattachmentFile = "email" Then
                        WriteToLogFile("Only download email from email")
                        'save body eml to MoveMerge folder eml2pdf
                        MoveMerge("email only", Nothing)
                        SuccessMail = "1"
                    Else

                        'Save log in the attachmentfolder/TMP (BODY and eml)
                        For Each attachment As Limilabs.Mail.MIME.MimeData In email.Attachments
                            If eMailattachmentFile = "BatchList.txt" Or eMailattachmentFile = "BatchDelete.txt" Then '20200308 Add BatchList.txt option or batchDelete.txt
                                WriteToLogFile("Found BatchList.txt or BatchDelete.txt, move to WatchedFolder for BatchDelete")
                                Dim WatchFolder As String = My.Computer.Registry.GetValue(RegistryKey & "\BatchQueue", "WatchFolder", Nothing)
                                Try
                                    attachment.Save(WatchFolder & attachment.SafeFileName)
                                Catch ex As Exception
                                    WriteToLogFile("ERROR: " & ex.Message)
                                    WriteToLogFile("Keep mail on server, it could not be saved to the WatchFolder")
                                    GoTo keepOnServer
                                End Try
                            Else

                                ' Same extension test as in POP3: the first three characters after
                                ' the last dot, upper-cased, must appear in the FileType text.
                                If attachment.FileName.Length - InStrRev(attachment.FileName, ".", -1) >= 3 AndAlso eMailattachmentFile.Contains(UCase(attachment.FileName.Substring(InStrRev(attachment.FileName, ".", -1), 3))) Then
                                    WriteToLogFile("Try downloading file: " & attachment.FileName)
                                    Dim sFilename As String
                                    If DownloadOption = "Attachments only" Then
                                        sFilename = eMailAttachmentPath & UniqueGUID.myGUID & attachment.SafeFileName
                                    Else
                                        My.Computer.FileSystem.CreateDirectory(eMailAttachmentPath & "TMP")
                                        sFilename = eMailAttachmentPath & "TMP\" & UniqueGUID.myGUID & attachment.SafeFileName
                                        ' In the merge modes the file is saved here, before any
                                        ' conversion, because the TIF converter reads it from
                                        ' disk.
                                        attachment.Save(sFilename)
                                        ' The test is case-sensitive and matches ".TIF" anywhere
                                        ' in the path, so "scan.TIFF" matches but "scan.tif" does
                                        ' not.
                                        If sFilename.Contains(".TIF") Then
                                            WriteToLogFile("Try to convert TIF to PDF")
                                            ' The path is replaced by the converter's return
                                            ' value, so the merge list and the index file get the
                                            ' converted file, not the TIF.
                                            sFilename = TIF2PDF.convertTIF2PDF(sFilename)
                                        End If
                                        EmailAttachmentList.Add(sFilename)
                                    End If
                                    SuccessMail = "1"
                                    WriteToLogFile("Save correct attachment file to " & sFilename)
                                    ' In "Attachments only" mode the save happens here instead,
                                    ' after the success flag is set; in the other modes the file
                                    ' was already saved above.
                                    If DownloadOption = "Attachments only" Then attachment.Save(sFilename)
                                    CreateMailIndexFile(sFilename)
                                    AttachmentList.Items.Add(New AttachmentItem(attachment.FileName, AttachmentFileStatusOK))
                                Else
                                    If SaveUnknownAttachment = "1" Then
                                        My.Computer.FileSystem.CreateDirectory(SaveUnknownAttachmentPath & emailProfileName)
                                        WriteToLogFile("Save wrong filetype to " & SaveUnknownAttachmentPath & emailProfileName & "\" & UniqueGUID.myGUID & attachment.SafeFileName)
                                        attachment.Save(SaveUnknownAttachmentPath & emailProfileName & "\" & UniqueGUID.myGUID & attachment.SafeFileName)
                                    End If
                                    AttachmentList.Items.Add(New AttachmentItem(attachment.FileName, AttachmentFileStatusNG))
                                End If
                            End If
                            WriteToLogFile("Get next attachment")
                        Next

                        'Save log in the Autoimport attachmentfolder/TMP (BODY and eml)
                        If DownloadOption = "" Or DownloadOption = "Attachments only" Then
                            GoTo noTMPdownload
                        End If

                        ' 20210421 ========================================================================
                        ' Add option of only attachments in one file
                        If DownloadOption = "email and attachments in one file (email first page)" Then
                            EmailAttachmentList.Insert(0, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                        End If
                        If DownloadOption = "email and attachments in one file (email last page)" Then
                            EmailAttachmentList.Insert(EmailAttachmentList.Count, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                        End If

                        MoveMerge(DownloadOption, EmailAttachmentList.ToArray(GetType(String)))
                        ' Marked as seen only after a merge; the "email" option, "Attachments
                        ' only" and the empty option skip this line.
                        imap.MarkMessageSeenByUID(uid)

                    End If
noTMPdownload:
                    ' With DelMove set, the message is moved to the DeleteMoveBox folder, which
                    ' also serves as the backup folder purged below; otherwise it is deleted.
                    If emailDeleteMove = True Then
                        WriteToLogFile("Move email to other iMAP folder")
                        imap.MoveByUID(uid, emailDeleteMoveBox)
                    Else
                        WriteToLogFile("Delete email from server")
                        imap.DeleteMessageByUID(uid)
                    End If

                    'save attachmentLog file in the Autoimport attachmentfolder/TMP (Template eml as body)
                    If EnableAutoReply = "1" Then
                        WriteToLogFile("Send an autoreply")
                        If AttacmentFileCount > 1 Then
                            SendAutoReplyTemplate(AttachmentList)
                        Else
                            SendAutoReply()
                        End If
                    Else
                        WriteToLogFile("Do not send an autoreply")
                    End If

keepOnServer:
                    SuccessMail = "0"
                    ' Unlike POP3, the attachment count is also cleared for each message.
                    AttacmentFileCount = 0
                    WriteToLogFile("Reset successmail value and goto next file")
                Next uid

                ' The purge needs both the move option and the DelOldBackupFiles option, because
                ' it only works on the folder the messages are moved to.
                If emailDeleteMove = True And eMailDelOldBackupFiles = True Then ' 20200422 delete old emails from backup
                    WriteToLogFile("Delete old email from backup = true")
                    ' DelBackupFilesDateTime is set to today only when StartDownload finishes all
                    ' rows, so every IMAP profile purges on the first cycle of a day and none do
                    ' on later cycles.
                    If DelBackupFilesDateTime = DateTime.MinValue Or DelBackupFilesDateTime < Now.Date Then
                        WriteToLogFile("Delete from backup folder: " & emailDeleteMoveBox)
                        ' Selecting the move folder changes the current folder of this session;
                        ' nothing after this point uses the inbox again.
                        imap.Select(emailDeleteMoveBox)
                        Dim uidsDel As List(Of Int64) = imap.Search(Flag.All)
                        WriteToLogFile(uidsDel.Count.ToString & " emails in the backup folder " & emailDeleteMoveBox)
                        For Each uidDel As Int64 In uidsDel
                            Dim EMLDel() As Byte = imap.GetMessageByUID(uidDel)
                            Dim builderDel As New MailBuilder
                            Dim emailDel As IMail = builderDel.CreateFromEml(EMLDel)
                            ' With eMailDelOldBackupDays of 30, every message dated more than 30
                            ' days before now is deleted; a message with no Date compares as
                            ' Nothing, which If treats as False, so it is kept.
                            If emailDel.Date < Now.AddDays(-eMailDelOldBackupDays) Then
                                WriteToLogFile("Delete old backupfile with subject:" & emailDel.Subject)
                                imap.DeleteMessageByUID(uidDel)
                            End If
                        Next
                    End If
                End If

                imap.Close()
                SuccessMail = "0"
                AttacmentFileCount = 0
            End Using
        Catch ex As Exception
            Dim myLog As New EventLog(sLog, sMachine, sSource)
            ' Event ID 8004 marks an IMAP failure, so it can be told apart from POP3 (8003) and
            ' database (8002) errors.
            myLog.WriteEntry(ex.Message, EventLogEntryType.Error, 8004)
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
        ' Removed on both success and failure, so each day's trace file is released before the
        ' next profile.
        If TraceListener IsNot Nothing Then Trace.Listeners.Remove(TraceListener) : TraceListener.Dispose()
        WriteToLogFile("Call deleteOldFiles")
        '======================================================== Delete all logging files created yesterday (Later the Service must run on a different location (C:\Program Files\AutoImportService)
        DeleteOldFiles()
    End Sub

    'allow self-signed certificates
    Private Sub ValidateCertificate(ByVal sender As Object, ByVal e As ServerCertificateValidateEventArgs)
        ' Masking out RemoteCertificateChainErrors accepts a certificate whose only problem is an
        ' untrusted or self-signed chain; a name mismatch (value 2) or a missing certificate
        ' (value 1) still rejects the connection.
        If (e.SslPolicyErrors And Not SslPolicyErrors.RemoteCertificateChainErrors) = 0 Then
            e.IsValid = True
        Else
            e.IsValid = False
        End If
    End Sub

    ''' <summary>
    ''' Fires on a thread-pool thread every Timer1.Interval milliseconds; StartDownload's own flag
    ''' prevents overlapping runs.
    ''' </summary>
    Private Sub Timer1_Elapsed(sender As Object, e As ElapsedEventArgs) Handles Timer1.Elapsed
        'This event occurs when the interval time has elapsed.
        WriteToLogFile("Start download")
        ' The window check only applies when ImportBetweenEmail is "1"; otherwise every tick calls
        ' StartDownload.
        If ImportBetweenEmail = "1" Then
            WriteToLogFile("ImportBetween = 1, check if time is between")
            ' Only the time of day is compared and both ends are exclusive; with 08:00 and 17:00,
            ' a tick at 12:30 continues, while one at 17:00 exactly is skipped.
            If Now.TimeOfDay > ImportBetweenStartEmail.TimeOfDay And Now.TimeOfDay < ImportBetweenEndEmail.TimeOfDay Then

                WriteToLogFile("Time is: " & Now.TimeOfDay.ToString)
                WriteToLogFile("Import is between " & ImportBetweenStartEmail.TimeOfDay.ToString & " and " & ImportBetweenEndEmail.TimeOfDay.ToString & " Continue import")
            Else
                WriteToLogFile("Time is: " & Now.TimeOfDay.ToString)
                WriteToLogFile("Import is NOT between " & ImportBetweenStartEmail.TimeOfDay.ToString & " and " & ImportBetweenEndEmail.TimeOfDay.ToString & " do NOT import")
                ' Leaving here skips this tick only; the timer keeps running and checks again on
                ' the next interval.
                Exit Sub
            End If
        End If

        StartDownload()
    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Only the designer's component container is disposed; Timer1 is created without being
            ' added to it.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        ' The service host runs each ServiceBase in this array within one process.
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        ' Blocks until every service in the array has stopped, so Main ends only when the service
        ' ends.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Timer1 = New System.Timers.Timer()
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 60000.0R
        '
        'Service1
        '
        Me.ServiceName = "Autoimport - email"
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

End Class
