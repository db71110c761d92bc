' Shared helpers for the mail service that read and set global settings (addresses, subject, SMTP
' options, paths, flags) rather than taking most values as parameters. WriteToLogFile is the
' common sink: the other public routines report progress and caught errors through it, and it
' falls back to the Windows event log when the file write fails. SendAutoReply and
' SendAutoReplyTemplate choose a reply template, skip addresses on the reply list and send over
' SMTP using the configured encryption mode. EML2pdf turns an extracted message body into a PDF,
' CreateMailIndexFile writes a text summary of a mail, and DeleteOldFiles prunes backups by age.
Imports eMailService.UniqueGUID
Imports eMailService.Encode_Decode
Imports Limilabs.Mail
Imports Limilabs.Client.SMTP
Imports System.IO
Imports MsgReader
Imports eMailService.Codaxy.WkHtmlToPdf
Imports System.Net.Mime.MediaTypeNames
Imports System.Net.Mail
Imports eMailService.Globals
Imports System.Reflection
Imports Limilabs.Mail.Headers
Imports Limilabs.Mail.Templates
Imports Limilabs.Mail.Fluent

Module SharedSubs

    ''' <summary>
    ''' Appends one timestamped line to a daily log file, and only when LoggingToFile is "1". The
    ''' file name joins year, month and day without zero padding, so month three, day seven ends in
    ''' "-3-7-email.log". If the write throws, the message goes to the event log instead with event
    ''' ID 7016, so a failed file write does not reach the caller.
    ''' </summary>
    Public Sub WriteToLogFile(ByVal Errormess As String)

        'Writing log file

        If LogPath = "" Then
            LogPath = WorkingFolder & "\Logs\"
        End If

        If LoggingToFile = "1" Then
            Try
                My.Computer.FileSystem.WriteAllText(LogPath & Now.Year & "-" & Now.Month & "-" & Now.Day & "-email" & ".log", Now & " " & Errormess & Environment.NewLine, True)

            Catch ex As Exception
                Dim Log = New EventLog(sLog, sMachine, sSource)
                Log.WriteEntry(ex.Message, EventLogEntryType.Error, 7016)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes one comma-separated record (local part, domain, full recipient, subject, body) beside
    ''' a mail file, only when MailIndex is "1". Fields are not quoted, so a comma in the subject or
    ''' body shifts the columns for any reader.
    ''' </summary>
    Public Sub CreateMailIndexFile(ByVal FileString As String)

        Dim StartPos As Integer
        Dim strAfterAt As String
        Dim strBeforeAt As String

        'CREAT txt files with fromAddress toAddress Subject Body like EML file if needed by other progs to use

        If MailIndex = "1" Then
            WriteToLogFile("MailIndex = 1, try create indexfile")
            StartPos = InStr(OutgoingSMTPtoAddress, "@")
            strAfterAt = Mid(OutgoingSMTPtoAddress, StartPos + 1, Len(OutgoingSMTPtoAddress))
            strBeforeAt = Left(OutgoingSMTPtoAddress, Len(OutgoingSMTPtoAddress) - (Len(OutgoingSMTPtoAddress) - StartPos + 1))

            ' Replaces the last three characters, so "abc.eml" becomes "abc.txt"; a three-letter
            ' extension on the incoming path is assumed. Append mode below adds to an existing
            ' file of that name instead of replacing it.
            FileString = Left(FileString, FileString.Length - 3) & "txt"

            Try
                My.Computer.FileSystem.WriteAllText(FileString, strBeforeAt & "," & strAfterAt & "," & OutgoingSMTPtoAddress _
                & "," & OutgoingSMTPsubject & "," & OutgoingSMTPbody, True)
                WriteToLogFile("Created a index file " & FileString)
            Catch ex As Exception
                WriteToLogFile("ERROR: " & ex.Message)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Deletes backup files older than BackUpeMailDeleteAfter days, looking one level down only:
    ''' files in each immediate subfolder of BackUpeMailPath, not files in the root or in deeper
    ''' folders. A setting of "0" turns deletion off.
    ''' </summary>
    Public Sub DeleteOldFiles()

        If BackUpeMailDeleteAfter = "0" Then
            WriteToLogFile("delete backup email is set to 0, no delete of files")
            Exit Sub
        End If

        WriteToLogFile("Start trying to delete old files")
        Try

            ' One Try wraps both loops, so the first failure, such as a locked file or missing
            ' path, stops the rest of the sweep.
            For Each folder In My.Computer.FileSystem.GetDirectories(BackUpeMailPath)

                For Each file In My.Computer.FileSystem.GetFiles(folder)
                    ' Age is counted in calendar days of the creation date, not elapsed hours.
                    ' With the setting "7", a file created eight days ago (difference 8) is
                    ' deleted and one created seven days ago is kept. The string setting is
                    ' converted implicitly for the comparison.
                    If DateAndTime.DateDiff("d", My.Computer.FileSystem.GetFileInfo(file).CreationTime.Date, Now.Date) > BackUpeMailDeleteAfter Then

                        My.Computer.FileSystem.DeleteFile(file)

                        WriteToLogFile(file & " Is older than " & BackUpeMailDeleteAfter & " days and has been deleted.")
                    Else

                    End If
                Next
            Next

        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Sends one HTML auto-reply to OutgoingSMTPtoAddress: the success body when SuccessMail is
    ''' "1", otherwise the failure body. Each is gated by its own AutoReply flag and by the reply
    ''' list under the matching category. Exceptions are written both to the event log (ID 8006) and
    ''' to the log file.
    ''' </summary>
    Public Sub SendAutoReply()

        Try

            WriteToLogFile("Try sending Autoreply")

            Dim DoNotReplySuccess As Boolean
            Dim DoNotReplyFailed As Boolean

            If SuccessMail = "1" Then

                WriteToLogFile("SuccessMail is = 1")
                If AutoReplySuccess = True Then
                    WriteToLogFile("AutoReplySuccess = true then send success autoreply")

                    ' True means the address is listed for this category, so nothing is sent.
                    DoNotReplySuccess = ReplyList.CheckReplyList(OutgoingSMTPtoAddress, "Success")

                    If DoNotReplySuccess = True Then
                        WriteToLogFile("email exists in the Do not Reply list, Success mail is not sent.")
                        Exit Sub
                    End If

                    ' BodyTEXTchoise is shared state; it is set here just before the file is
                    ' loaded from WorkingFolder\BodyText.
                    BodyTEXTchoise = "Success.htm"
                Else
                    WriteToLogFile("AutoReplySuccess = false, do NOT send success autoreply")
                    Exit Sub
                End If

            Else
                WriteToLogFile("SuccessMail is NOT 1")
                If AutoReplyFailure = True Then
                    WriteToLogFile("AutoReplyFailure = true then send failure autoreply")

                    DoNotReplyFailed = ReplyList.CheckReplyList(OutgoingSMTPtoAddress, "Failed")

                    If DoNotReplyFailed = True Then
                        WriteToLogFile("email exists in the Do not Reply list, Failed mail is not sent.")
                        Exit Sub
                    End If

                    BodyTEXTchoise = "Failure.htm"
                Else
                    WriteToLogFile("AutoReplyFailure = false, do NOT send failure autoreply")
                    Exit Sub
                End If

            End If

            Dim Body As String = Template.FromFile(WorkingFolder & "\BodyText\" & BodyTEXTchoise).Render

            Dim builder = New MailBuilder
            ' The address also serves as the display name for both sender and recipient.
            builder.From.Add(New MailBox(OutgoingSMTPfromAddress, OutgoingSMTPfromAddress))
            builder.[To].Add(New MailBox(OutgoingSMTPtoAddress, OutgoingSMTPtoAddress))
            builder.Subject = "Re: " & OutgoingSMTPsubject
            builder.Html = Body

            Dim email = builder.Create()

            Using smtp = New Smtp()

                ' Three modes: "None" connects in plain text, "SSL" encrypts from the start, and
                ' "TLS" connects in plain text and then upgrades with StartTLS. Login happens only
                ' when AuthenticationYESNO is "1", with the stored password base64-decoded first.
                If OutgoingSMTPencryption = "None" Then
                    WriteToLogFile("Encryption is NONE")
                    smtp.Connect(OutgoingSMTPsrv, CInt(OutgoingSMTPport)) 'no ssl

                    If AuthenticationYESNO = "1" Then
                        smtp.UseBestLogin(OutgoingSMTPusername, base64Decode(OutgoingSMTPpassword))
                    Else

                    End If

                ElseIf OutgoingSMTPencryption = "SSL" Then
                    WriteToLogFile("SSL is ON")
                    smtp.ConnectSSL(OutgoingSMTPsrv, CInt(OutgoingSMTPport)) 'SSL Need authentication

                    If AuthenticationYESNO = "1" Then
                        smtp.UseBestLogin(OutgoingSMTPusername, base64Decode(OutgoingSMTPpassword))
                    Else

                    End If

                ElseIf OutgoingSMTPencryption = "TLS" Then
                    WriteToLogFile("TLS is ON")
                    smtp.Connect(OutgoingSMTPsrv, CInt(OutgoingSMTPport)) 'TLS
                    smtp.StartTLS()

                    If AuthenticationYESNO = "1" Then
                        WriteToLogFile("Authentication is ON")
                        WriteToLogFile(OutgoingSMTPusername)
                        smtp.UseBestLogin(OutgoingSMTPusername, base64Decode(OutgoingSMTPpassword))
                    Else
                        WriteToLogFile("Authentication is OFF")
                    End If
                End If

                ' The Using block disposes the client even when sending throws.
                smtp.SendMessage(email)
                smtp.Close()
            End Using

        Catch ex As Exception
            Dim Log = New EventLog(sLog, sMachine, sSource)
            Log.WriteEntry(ex.Message, EventLogEntryType.Error, 8006)
            WriteToLogFile("ERROR: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Failure-only variant of SendAutoReply. The body is rendered from emailAttachment.Template in
    ''' WorkingFolder, filled from MyTemplateFiles with the current DateTime as permanent data, and
    ''' the SMTP steps match SendAutoReply. Unlike SendAutoReply, errors go only to the log file.
    ''' </summary>
    Public Sub SendAutoReplyTemplate(MyTemplateFiles As AttachmentFiles)

        Try
            WriteToLogFile("Try sending Autoreply with template")

            Dim DoNotReplyFailed As Boolean

            If AutoReplyFailure = True Then
                WriteToLogFile("AutoReplyFailure = true then send failure autoreply")

                DoNotReplyFailed = ReplyList.CheckReplyList(OutgoingSMTPtoAddress, "Failed")

                If DoNotReplyFailed = True Then
                    WriteToLogFile("email exists in the Do not Reply list, do not send mail.")
                    Exit Sub
                End If

            Else
                WriteToLogFile("AutoReplyFailure = false, do NOT send autoreply")
                Exit Sub
            End If

            Dim email = Fluent.Mail.Html(Template.FromFile(WorkingFolder & "\emailAttachment.Template").DataFrom(MyTemplateFiles).PermanentDataFrom(DateTime.Now).Render) _
    .From(New MailBox(OutgoingSMTPfromAddress, OutgoingSMTPfromAddress)) _
    .[To](New MailBox(OutgoingSMTPtoAddress, OutgoingSMTPtoAddress)) _
    .Subject("Re: " & OutgoingSMTPsubject) _
    .Create()

            Using smtp = New Smtp()
                If OutgoingSMTPencryption = "None" Then
                    WriteToLogFile("Encryption is NONE")
                    smtp.Connect(OutgoingSMTPsrv, CInt(OutgoingSMTPport)) 'no ssl

                    If AuthenticationYESNO = "1" Then
                        smtp.UseBestLogin(OutgoingSMTPusername, base64Decode(OutgoingSMTPpassword))
                    Else

                    End If

                ElseIf OutgoingSMTPencryption = "SSL" Then
                    WriteToLogFile("SSL is ON")
                    smtp.ConnectSSL(OutgoingSMTPsrv, CInt(OutgoingSMTPport)) 'SSL Need authentication

                    If AuthenticationYESNO = "1" Then
                        smtp.UseBestLogin(OutgoingSMTPusername, base64Decode(OutgoingSMTPpassword))
                    Else

                    End If

                ElseIf OutgoingSMTPencryption = "TLS" Then
                    WriteToLogFile("TLS is ON")
                    smtp.Connect(OutgoingSMTPsrv, CInt(OutgoingSMTPport)) 'TLS
                    smtp.StartTLS()

                    If AuthenticationYESNO = "1" Then
                        WriteToLogFile("Authentication is ON")
                        WriteToLogFile(OutgoingSMTPusername)
                        smtp.UseBestLogin(OutgoingSMTPusername, base64Decode(OutgoingSMTPpassword))
                    Else
                        WriteToLogFile("Authentication is OFF")
                    End If
                End If

                smtp.SendMessage(email)
                smtp.Close()
            End Using

        Catch ex As Exception
            WriteToLogFile("ERROR " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Extracts an EML file into outputfolder with MsgReader, converts the extracted HTML body to
    ''' eMailAttachmentPath\TMP\&lt;MailUID&gt;_BODY.pdf, then deletes outputfolder with all of its
    ''' contents. An exception before that delete leaves the extracted folder in place and logs only
    ''' a fixed message.
    ''' </summary>
    Public Sub EML2pdf(ByVal EMLfile As String, ByVal outputfolder As String)

        Try

            Dim MailReader = New MsgReader.Reader
            MailReader.ExtractToFolder(EMLfile, outputfolder)

            Dim subject As String

            ' eMailAttachmentPath is concatenated directly with "TMP", so it must already end with
            ' a separator.
            If Not Directory.Exists(eMailAttachmentPath & "TMP") Then
                My.Computer.FileSystem.CreateDirectory(eMailAttachmentPath & "TMP")
            End If

            ' This compares against the literal text "Nothing", not a null value. The extracted
            ' HTML is looked up by subject name, and the subject "Nothing" maps to "email.htm".
            If OutgoingSMTPsubject = "Nothing" Then
                subject = "email"
            Else
                subject = OutgoingSMTPsubject
            End If

            Dim htmlFile As String = outputfolder & "\" & subject & ".htm"

            WriteToLogFile("Get HTML content from: " & htmlFile)
            WriteToLogFile("Create temp PDF: " & eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")

            ' The subject becomes part of a path, and one containing "..\" could resolve outside
            ' outputfolder, so conversion runs only when the resolved file stays inside it.
            If IsInsideFolder(htmlFile, outputfolder) Then
                PdfConvert.ConvertHtmlToPdf(htmlFile, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
            Else
                WriteToLogFile("ERROR: Could not create PDF from EML")
            End If

            My.Computer.FileSystem.DeleteDirectory(outputfolder, FileIO.DeleteDirectoryOption.DeleteAllContents)

        Catch ex As Exception
            WriteToLogFile("ERROR: Could not create PDF from EML")
        End Try
    End Sub

    ''' <summary>
    ''' Resolves both paths to absolute form and requires the folder plus exactly one trailing
    ''' separator as a prefix. The separator stops "C:\out" from matching "C:\out2\a.htm". Case is
    ''' ignored, as in Windows paths.
    ''' </summary>
    Private Function IsInsideFolder(ByVal filePath As String, ByVal folder As String) As Boolean
        Dim basePath As String = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Return Path.GetFullPath(filePath).StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

End Module
