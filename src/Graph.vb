' Downloads mail from one shared mailbox through Microsoft Graph, using app-only credentials taken
' from Globals, and turns each message into files on disk. GraphBuilderAsync stores an
' authenticated client in the shared GraphServiceClient, which GetFolderID and
' DownloadGraphMailAsync then use, so the client must be built before either makes a request. For
' each message, DownloadGraphMailAsync saves wanted attachments and can merge them with a PDF of
' the body. It then marks the mail read, moves or deletes it, and can send an autoreply. Results
' pass to other code through shared globals such as SuccessMail and ReadyForNextRow.
Imports Microsoft.Graph
Imports Microsoft.Identity.Client
Imports System.IO
Imports System.Net.Http.Headers
Imports System.Text.RegularExpressions

Public Class Graph

    Private Shared Function GraphBuilderAsync() As Task

        WriteToLogFile("Try build Graph Builder")
        Dim clientId As String = Globals.eMailUsername
        Dim clientSecret As String = Globals.eMailPassword

        ' The tenant placed into the authority comes from the stored mail server value, just as
        ' the client id and secret come from the stored username and password.
        Dim authority As String = String.Format(Globals.GraphAuthorityFormat, Globals.eMailServer)

        ' The True argument asks MSAL to validate the authority, so a malformed tenant or format
        ' fails here, inside the caller's Try, before any request is made.
        Dim confidentialClientApplication = ConfidentialClientApplicationBuilder.Create(clientId).WithClientSecret(clientSecret).WithAuthority(New Uri(authority), True).Build()
        ' The ".default" scope requests whatever application permissions were granted to this
        ' client id; client-credential tokens take no per-call scopes.
        Dim scopes = New String() {"https://graph.microsoft.com/.default"}
        GraphServiceClient = GetAuthenticatedGraphClient(confidentialClientApplication, scopes)

        Return Task.CompletedTask
    End Function

    Private Shared Function GetAuthenticatedGraphClient(ByVal app As IConfidentialClientApplication, ByVal scopes As String()) As GraphServiceClient

        ' The delegate runs before every request the client sends and calls AcquireTokenForClient
        ' each time; MSAL answers from its in-memory cache on the same app instance until the
        ' token needs renewing.
        Return New GraphServiceClient("https://graph.microsoft.com/V1.0/", New DelegateAuthenticationProvider(
            Async Function(requestMessage)
                Dim authResult As AuthenticationResult = Await app.AcquireTokenForClient(scopes).ExecuteAsync()
                requestMessage.Headers.Authorization = New AuthenticationHeaderValue("Bearer", authResult.AccessToken)
            End Function))
    End Function

    Shared Function AcquireToken3() As Object

    End Function

    Public Shared Function RemoveUnwantedChar(ByVal strIn As String) As String 'Replace Unwantedchars in Filename
        Try
            ' Keeps word characters, dots, "@" and hyphens and removes the rest. For example, "my
            ' file (1).pdf" becomes "myfile1.pdf".
            Return Regex.Replace(strIn, "[^\w\.@-]", "")
        Catch e As Text.RegularExpressions.RegexMatchTimeoutException
            Return String.Empty
        End Try
    End Function

    Public Shared Async Sub LoadGraphClient()
        WriteToLogFile("try to Load Graph Client")
        Try
        Catch ex As Exception
            WriteToLogFile(ex.Message)
        End Try
    End Sub

    Public Shared Async Function AcquireToken() As Task(Of String)

        WriteToLogFile("Acqurie Graph Token")

    End Function
    Public Shared Async Function AcquireToken2() As Task(Of String)

    End Function

    Public Shared Async Function AcquireToken4() As Task(Of String)

    End Function

    Public Shared Async Function GetFolderID(ByVal FolderName As String) As Task(Of String)

        WriteToLogFile("Get Graph Folder ID")
        Try

            WriteToLogFile("Get folder collection from " & SharedMailboxEmail)
            ' Only the folders returned by this single request are searched, and the match on
            ' DisplayName is exact and case-sensitive.
            Dim folders = Await GraphServiceClient.Users.Item(SharedMailboxEmail).MailFolders.Request().GetAsync()

            ' If no folder matches, the loop ends and the function returns Nothing rather than an
            ' empty string; an empty string comes only from a ServiceException.
            For Each folder In folders
                If folder.DisplayName = FolderName Then
                    Return folder.Id
                End If
            Next

        Catch ex As ServiceException
            WriteToLogFile(ex.Message)
            Return String.Empty
        End Try

    End Function

    Public Shared Async Sub DownloadGraphMailAsync()
        WriteToLogFile("Start Graph download from profile " & emailProfileName)

        Try

            ' The client is rebuilt on every run, so credential changes in Globals take effect
            ' without restarting.
            GraphBuilderAsync().GetAwaiter().GetResult()

            ' Both folder ids come from globals set before this call; ToFolderID is used only by
            ' the move step near the end of each message.
            Dim FolderID As String = InboxFolderID
            Dim ToFolderID As String = emailMoveToFolderID
            If FolderID Is Nothing Then
                WriteToLogFile("Could not get FolderID, skip importing")
                ReadyForNextRow = "1" ' Make it possible to read a second mailbox and import to a different table
                Exit Sub
            End If

            WriteToLogFile("Get all email from " & SharedMailboxEmail)

            ' Only the messages in the page this request returns are processed in a run.
            Dim mailFolderMessagesCollectionPage As IMailFolderMessagesCollectionPage = GraphServiceClient.Users(SharedMailboxEmail).MailFolders(FolderID).Messages.Request().GetAsync().Result
            For Each message As Message In mailFolderMessagesCollectionPage
                Dim ListOfFiles As New ArrayList
                ' "Unseen" skips read mail and "Seen" skips unread mail. Any other filter value
                ' lets every mail through. A skipped mail is left in the folder as it is.
                If eMailfilter = "Unseen" Then
                    If Not message.IsRead Then
                    Else
                        WriteToLogFile("Skip email, status is not: Unseen")
                        Continue For
                    End If

                ElseIf eMailfilter = "Seen" Then
                    If message.IsRead Then
                    Else
                        WriteToLogFile("Skip email, status is not: Seen")
                        Continue For
                    End If

                ElseIf eMailfilter = "Flagged" Then

                Else

                End If

                ' In VB, a String compared with Nothing is also equal when empty, so a blank
                ' subject is logged and sent on as "Nothing" too.
                If message.Subject = Nothing Then OutgoingSMTPsubject = "Nothing" Else OutgoingSMTPsubject = message.Subject 'Get eMail Subject
                WriteToLogFile("Subject: " & OutgoingSMTPsubject)
                WriteToLogFile("From: " & message.From.EmailAddress.Address.ToString)
                OutgoingSMTPtoAddress = message.From.EmailAddress.Address.ToString
                WriteToLogFile("Sent: " & message.SentDateTime.ToString)
                OutgoingSMTPsentdate = message.SentDateTime.ToString
                ' Recipients
                For Each eTo In message.ToRecipients
                    WriteToLogFile("To: " & eTo.EmailAddress.Address.ToString)
                    MailtoAddress = eTo.EmailAddress.Address
                Next

                WriteToLogFile("Try to get bodytext")

                OutgoingSMTPbody = message.Body.Content

                Dim AllAttachments As AttachmentFiles = New AttachmentFiles
                AllAttachments.FileNameHeader = "File Names"
                AllAttachments.FileStatusHeader = "Status"
                ' Backup runs only when the registry value is exactly "1". The file is named with
                ' today's date prefix plus a UniqueGUID.myGUID() value, and a failed backup is
                ' only logged so processing continues.
                If My.Computer.Registry.GetValue(RegistryKey, "BackUpeMailOnDisk", Nothing) = "1" Then 'Backup downloaded eml on disk
                    Try
                        WriteToLogFile("Try to save EML file on disk")
                        My.Computer.FileSystem.CreateDirectory(BackUpeMailPath & emailProfileName)
                        Dim Filename As String = String.Format(BackUpeMailPath & emailProfileName & "\" & Format(Date.Now(), "yyyyMMdd_") & UniqueGUID.myGUID() & ".eml")

                        Using contentStream = Await GraphServiceClient.Users(SharedMailboxEmail).Messages(message.Id).Content.Request().GetAsync()
                            Using fileStream = New FileStream(Filename, FileMode.Create)
                                contentStream.CopyTo(fileStream)
                            End Using
                        End Using
                        WriteToLogFile("Backup email to disk")
                    Catch ex As Exception
                        WriteToLogFile("ERROR:" & ex.Message)
                    End Try
                End If

                ' The mail body becomes TMP\<MailUID>_BODY.pdf for the DownloadOptions that merge it
                MailUID = message.Id
                If Not DownloadOption = "Attachments only" Then
                    ' The folder name is the first 10 characters of a new GUID's text, for example
                    ' "3f2a9c1e-4": eight hex digits, the hyphen, and one more digit.
                    TMPUIDfolder = Left(Guid.NewGuid.ToString, 10)
                    My.Computer.FileSystem.CreateDirectory(WorkingFolder & "\TMP\" & TMPUIDfolder)
                    Using bodyStream = Await GraphServiceClient.Users(SharedMailboxEmail).Messages(message.Id).Content.Request().GetAsync()
                        Using fileStream = New FileStream(WorkingFolder & "\TMP\" & TMPUIDfolder & "\mail.eml", FileMode.Create)
                            bodyStream.CopyTo(fileStream)
                        End Using
                    End Using
                    EML2pdf(WorkingFolder & "\TMP\" & TMPUIDfolder & "\mail.eml", WorkingFolder & "\TMP\" & TMPUIDfolder)
                End If

                ' The count includes every attachment, wanted or not, and decides at the end which
                ' autoreply is sent.
                Dim attachmentsPage As IMessageAttachmentsCollectionPage = GraphServiceClient.Users(SharedMailboxEmail).Messages(message.Id).Attachments.Request().GetAsync().Result
                AttacmentFileCount = attachmentsPage.Count()
                For Each attachment As Attachment In attachmentsPage

                    ' InStrRev is 1-based, so used as a 0-based start it points just past the last
                    ' dot. For "scan.pdf" it gives 5, and Substring(5, 3) is "pdf". An extension
                    ' shorter than 3 characters is not a wanted file type.
                    If attachment.Name.Length - InStrRev(attachment.Name, ".") >= 3 AndAlso eMailattachmentFile.Contains(UCase(attachment.Name.Substring(InStrRev(attachment.Name, "."), 3))) Then
                        WriteToLogFile("Try downloading file: " & attachment.Name)
                        Dim FileDestination As String
                        If DownloadOption = "Attachments only" Then
                            FileDestination = eMailAttachmentPath & UniqueGUID.myGUID() & RemoveUnwantedChar(attachment.Name)
                        Else
                            FileDestination = eMailAttachmentPath & "TMP\" & UniqueGUID.myGUID() & RemoveUnwantedChar(attachment.Name)
                            My.Computer.FileSystem.CreateDirectory(eMailAttachmentPath & "TMP")
                            ' DirectCast requires a file attachment. Any other attachment kind
                            ' raises InvalidCastException, which the outer Catch takes, ending the
                            ' loop for all remaining mail.
                            IO.File.WriteAllBytes(FileDestination, DirectCast(attachment, FileAttachment).ContentBytes)

                            ' This check is case-sensitive, so only an uppercase ".TIF" in the
                            ' name is converted, once the file is saved.
                            If FileDestination.Contains(".TIF") Then
                                WriteToLogFile("Try to convert TIF to PDF")
                                ' The converted PDF's path replaces the TIF path, so the PDF is
                                ' what is merged and indexed.
                                FileDestination = TIF2PDF.convertTIF2PDF(FileDestination)
                            End If
                            ListOfFiles.Add(FileDestination)
                        End If
                        SuccessMail = "1" 'At least one file download & move succeed so make sure a row will be written
                        WriteToLogFile("Save correct attachment file to " & FileDestination)
                        If DownloadOption = "Attachments only" Then IO.File.WriteAllBytes(FileDestination, DirectCast(attachment, FileAttachment).ContentBytes)
                        ' CreateMailIndexFile receives the final path, after any TIF conversion.
                        CreateMailIndexFile(FileDestination)
                        WriteToLogFile("Add files to list of OK attachments")
                        AllAttachments.Items.Add(New AttachmentItem(attachment.Name, AttachmentFileStatusOK))
                    Else
                        ' Unwanted types are kept only when SaveUnknownAttachment is "1"; they are
                        ' saved per profile and never merged. They are always listed as NG for the
                        ' autoreply template.
                        If SaveUnknownAttachment = "1" Then
                            WriteToLogFile("Save wrong filetype to " & SaveUnknownAttachmentPath & emailProfileName & "\" & UniqueGUID.myGUID() & RemoveUnwantedChar(attachment.Name))
                            My.Computer.FileSystem.CreateDirectory(SaveUnknownAttachmentPath & emailProfileName)
                            IO.File.WriteAllBytes(SaveUnknownAttachmentPath & emailProfileName & "\" & UniqueGUID.myGUID() & RemoveUnwantedChar(attachment.Name), DirectCast(attachment, FileAttachment).ContentBytes)
                        End If
                        WriteToLogFile("Try add " & attachment.Name & " to NG attachments")
                        AllAttachments.Items.Add(New AttachmentItem(attachment.Name, AttachmentFileStatusNG))

                    End If
                    WriteToLogFile("Get next attachment")
                Next

                ' An empty option behaves like "Attachments only": files are already in place and
                ' nothing is merged.
                If DownloadOption = "" Or DownloadOption = "Attachments only" Then
                    WriteToLogFile("Downloadoption = " & DownloadOption)
                Else
                    ' Inserting at index 0 puts the body PDF before the attachments; inserting at
                    ' Count puts it after them. Any other option text passes the list unchanged to
                    ' MoveMerge.
                    If DownloadOption = "email and attachments in one file (email first page)" Then ListOfFiles.Insert(0, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                    If DownloadOption = "email and attachments in one file (email last page)" Then ListOfFiles.Insert(ListOfFiles.Count, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                    ' ToArray with GetType(String) yields a String array rather than an Object
                    ' array.
                    TMPmove_merge.MoveMerge(DownloadOption, ListOfFiles.ToArray(GetType(String)))
                End If
                WriteToLogFile("Set email to 'IsRead'")
                ' The mail is marked read before it is moved or deleted. If that later step fails,
                ' the mail stays in the folder as read, so an "Unseen" filter skips it on the next
                ' run.
                GraphServiceClient.Users(SharedMailboxEmail).Messages(message.Id).Request().UpdateAsync(New Message() With {
                .IsRead = True
            }).Wait()

                Try
                    ' True moves the mail to the folder id captured at the start; False deletes
                    ' it. A failure here is logged, and the loop goes on to the autoreply and the
                    ' next mail.
                    If emailDeleteMove Then
                        WriteToLogFile("Move email to other folder: " & emailDeleteMoveBox)
                        GraphServiceClient.Users(SharedMailboxEmail).Messages(message.Id).Move(ToFolderID).Request().PostAsync().Wait()
                    Else
                        WriteToLogFile("Delete email from server")
                        GraphServiceClient.Users(SharedMailboxEmail).Messages(message.Id).Request().DeleteAsync().Wait()
                    End If

                Catch ex As Exception
                    WriteToLogFile("ERROR:" & ex.Message)
                    ReadyForNextRow = "1" ' Make it possible to read a second mailbox and import to a different table
                End Try

                If EnableAutoReply = "1" Then
                    WriteToLogFile("Send an autoreply")
                    ' More than one attachment gets the template reply listing each file name with
                    ' its OK or NG status; zero or one gets the plain reply.
                    If AttacmentFileCount > 1 Then
                        SendAutoReplyTemplate(AllAttachments)
                    Else
                        SendAutoReply()
                    End If

                Else
                    WriteToLogFile("Do not send an autoreply")
                End If
                ' Reset per mail so one mail's success does not cause a row to be written for the
                ' next.
                SuccessMail = "0"
                WriteToLogFile("Reset successmail value and goto next mail")
            Next

        Catch ex As Exception
            WriteToLogFile(ex.Message)
            ReadyForNextRow = "1" ' Make it possible to read a second mailbox and import to a different table
        End Try
        ' Reached after both normal completion and a caught error. The early exit for a missing
        ' folder sets this flag itself, so every path leaves ReadyForNextRow at "1".
        ReadyForNextRow = "1" ' Make it possible to read a second mailbox and import to a different table
    End Sub

End Class
