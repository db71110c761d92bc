Imports Microsoft.Exchange.WebServices.Data
Imports System.IO

''' <summary>
''' Reads the mailbox of an EWS profile through Exchange Web Services, saves the attachments it
''' accepts and then moves or deletes each mail, as the Graph and IMAP downloads do.
''' </summary>
Public Class EWS

    ''' <summary>
    ''' Runs one pass over the profile's folder, mail by mail. An exception anywhere ends the whole
    ''' pass, so mails not yet moved or deleted stay on the server for a later pass. DeleteOldFiles
    ''' runs afterwards in every case.
    ''' </summary>
    Public Shared Sub Download()
        WriteToLogFile("Start EWS download from profile " & emailProfileName)
        Try
            Dim service As New ExchangeService()
            service.Credentials = New WebCredentials(eMailUsername, eMailPassword)
            ' The scheme follows the SSL flag and the port is always written out, so port 443 with
            ' SSL on gives https with an explicit :443 before /EWS/Exchange.asmx.
            service.Url = New Uri(If(eMailSSLonoff, "https://", "http://") & eMailServer & ":" & eMailPort & "/EWS/Exchange.asmx")
            WriteToLogFile("Connect to EWS " & service.Url.ToString)

            Dim FolderID As FolderId
            ' An empty InboxFolderID reads the inbox of the shared mailbox or of the user. A set
            ' id is used as it is, and the shared-mailbox choice then plays no part.
            If InboxFolderID = "" Then
                FolderID = New FolderId(WellKnownFolderName.Inbox, New Mailbox(If(UseSharedMailbox, SharedMailboxEmail, eMailUsername)))
            Else
                FolderID = New FolderId(InboxFolderID)
            End If

            WriteToLogFile("Get all email from " & If(UseSharedMailbox, SharedMailboxEmail, eMailUsername))
            ' At most 100 mails are read per pass. Mails skipped by the filter stay in the folder
            ' and still take places among those 100.
            For Each message As EmailMessage In service.FindItems(FolderID, New ItemView(100))
                ' "Unseen" skips read mail and "Seen" skips unread mail, any other filter takes all
                If eMailfilter = "Unseen" And message.IsRead Or eMailfilter = "Seen" And Not message.IsRead Then
                    WriteToLogFile("Skip email, status is not: " & eMailfilter)
                    Continue For
                End If
                ' The full load must come before the subject, sender, body and MimeContent below
                ' are read. MimeContent feeds both the disk backup and the EML that is rendered to
                ' PDF.
                message.Load(New PropertySet(BasePropertySet.FirstClassProperties, ItemSchema.MimeContent))
                ' MailUID names the backup file and the _BODY.pdf expected in the merge below, so
                ' it must not change between here and that step.
                MailUID = Left(Guid.NewGuid.ToString, 10)

                ' In Visual Basic an empty string also equals Nothing, so an empty subject is
                ' logged as "Nothing" too.
                If message.Subject = Nothing Then OutgoingSMTPsubject = "Nothing" Else OutgoingSMTPsubject = message.Subject
                WriteToLogFile("Subject: " & OutgoingSMTPsubject)
                OutgoingSMTPtoAddress = message.From.Address
                WriteToLogFile("From: " & OutgoingSMTPtoAddress)
                OutgoingSMTPsentdate = message.DateTimeSent.ToString
                WriteToLogFile("Sent: " & OutgoingSMTPsentdate)
                ' Every recipient is logged, but MailtoAddress keeps only the last one.
                For Each eTo In message.ToRecipients
                    MailtoAddress = eTo.Address
                    WriteToLogFile("To: " & MailtoAddress)
                Next
                OutgoingSMTPbody = message.Body.Text
                ' The count covers every attachment, not only the file attachments handled below,
                ' and it picks the reply type further down.
                AttacmentFileCount = message.Attachments.Count
                WriteToLogFile("Attachment Count = " & AttacmentFileCount)

                Dim AllAttachments As New AttachmentFiles
                AllAttachments.FileNameHeader = "File Names"
                AllAttachments.FileStatusHeader = "Status"
                Dim ListOfFiles As New ArrayList

                ' The setting is read anew for each mail. An absent value gives Nothing, which
                ' does not equal "1".
                If My.Computer.Registry.GetValue(RegistryKey, "BackUpeMailOnDisk", Nothing) = "1" Then
                    My.Computer.FileSystem.CreateDirectory(BackUpeMailPath & emailProfileName)
                    File.WriteAllBytes(BackUpeMailPath & emailProfileName & "\" & Format(Date.Now(), "yyyyMMdd_") & MailUID & ".eml", message.MimeContent.Content)
                    WriteToLogFile("Backup email to disk")
                End If

                ' Each mail gets its own TMP subfolder. An error here is only logged, so the
                ' attachments are still processed.
                If Not DownloadOption = "Attachments only" Then
                    TMPUIDfolder = Left(Guid.NewGuid.ToString, 10)
                    Try
                        My.Computer.FileSystem.CreateDirectory(WorkingFolder & "\TMP\" & TMPUIDfolder)
                        File.WriteAllBytes(WorkingFolder & "\TMP\" & TMPUIDfolder & "\mail.eml", message.MimeContent.Content)
                        EML2pdf(WorkingFolder & "\TMP\" & TMPUIDfolder & "\mail.eml", WorkingFolder & "\TMP\" & TMPUIDfolder)
                    Catch ex As Exception
                        WriteToLogFile("ERROR: " & ex.Message)
                    End Try
                End If

                For Each attachment As FileAttachment In message.Attachments.OfType(Of FileAttachment)
                    attachment.Load()
                    ' Only the first three characters after the last dot are tested, upper-cased,
                    ' for being contained in the allowed list. For "scan.pdf": length 8, dot at 5,
                    ' 8-5=3, so Substring(5,3) gives "pdf", tested as "PDF". "file.docx" is tested
                    ' as "DOC", and a name without a dot is tested by its first three characters.
                    If attachment.Name.Length - InStrRev(attachment.Name, ".") >= 3 AndAlso eMailattachmentFile.Contains(UCase(attachment.Name.Substring(InStrRev(attachment.Name, "."), 3))) Then
                        WriteToLogFile("Try downloading file: " & attachment.Name)
                        Dim FileDestination As String
                        If DownloadOption = "Attachments only" Then
                            FileDestination = eMailAttachmentPath & UniqueGUID.myGUID() & Graph.RemoveUnwantedChar(attachment.Name)
                            File.WriteAllBytes(FileDestination, attachment.Content)
                        Else
                            My.Computer.FileSystem.CreateDirectory(eMailAttachmentPath & "TMP")
                            FileDestination = eMailAttachmentPath & "TMP\" & UniqueGUID.myGUID() & Graph.RemoveUnwantedChar(attachment.Name)
                            File.WriteAllBytes(FileDestination, attachment.Content)
                            ' The test is case-sensitive on the whole path. The converted file's
                            ' path replaces the saved one in the merge list.
                            If FileDestination.Contains(".TIF") Then
                                WriteToLogFile("Try to convert TIF to PDF")
                                FileDestination = TIF2PDF.convertTIF2PDF(FileDestination)
                            End If
                            ListOfFiles.Add(FileDestination)
                        End If
                        ' Set once any attachment is accepted, and reset after the mail is
                        ' finished.
                        SuccessMail = "1"
                        WriteToLogFile("Save correct attachment file to " & FileDestination)
                        CreateMailIndexFile(FileDestination)
                        AllAttachments.Items.Add(New AttachmentItem(attachment.Name, AttachmentFileStatusOK))
                    Else
                        ' A rejected file is saved only when this option is "1", but it is listed
                        ' as not imported either way.
                        If SaveUnknownAttachment = "1" Then
                            My.Computer.FileSystem.CreateDirectory(SaveUnknownAttachmentPath & emailProfileName)
                            WriteToLogFile("Save wrong filetype to " & SaveUnknownAttachmentPath & emailProfileName)
                            File.WriteAllBytes(SaveUnknownAttachmentPath & emailProfileName & "\" & UniqueGUID.myGUID() & Graph.RemoveUnwantedChar(attachment.Name), attachment.Content)
                        End If
                        AllAttachments.Items.Add(New AttachmentItem(attachment.Name, AttachmentFileStatusNG))
                    End If
                    WriteToLogFile("Get next attachment")
                Next

                ' Only the two "one file" options add the body PDF, at the front or at the end of
                ' the list. Any other non-empty option passes the attachment list alone to
                ' MoveMerge.
                If DownloadOption = "" Or DownloadOption = "Attachments only" Then
                    WriteToLogFile("Downloadoption = " & DownloadOption)
                Else
                    If DownloadOption = "email and attachments in one file (email first page)" Then ListOfFiles.Insert(0, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                    If DownloadOption = "email and attachments in one file (email last page)" Then ListOfFiles.Add(eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                    TMPmove_merge.MoveMerge(DownloadOption, ListOfFiles.ToArray(GetType(String)))
                End If

                ' The mail leaves the folder whether or not any attachment was accepted, and
                ' before the auto-reply is sent.
                If emailDeleteMove = True Then
                    WriteToLogFile("Move email to other folder: " & emailMoveToFolderID)
                    message.Move(New FolderId(emailMoveToFolderID))
                Else
                    WriteToLogFile("Delete email from server")
                    message.Delete(DeleteMode.HardDelete)
                End If

                If EnableAutoReply = "1" Then
                    WriteToLogFile("Send an autoreply")
                    ' More than one attachment of any kind gives the template reply with the
                    ' per-file status table; one or none gives the plain reply.
                    If AttacmentFileCount > 1 Then
                        SendAutoReplyTemplate(AllAttachments)
                    Else
                        SendAutoReply()
                    End If
                Else
                    WriteToLogFile("Do not send an autoreply")
                End If
                SuccessMail = "0"
                AttacmentFileCount = 0
                WriteToLogFile("Reset successmail value and goto next mail")
            Next
        Catch ex As Exception
            Dim myLog As New EventLog(sLog, sMachine, sSource)
            myLog.WriteEntry(ex.Message, EventLogEntryType.Error, 8005)
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
        WriteToLogFile("Call deleteOldFiles")
        DeleteOldFiles()
    End Sub

End Class
