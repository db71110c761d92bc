Imports MailKit
Imports MailKit.Net.Imap
Imports MimeKit
Imports Mono.Data.Sqlite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A working folder, Batch.mdb, settings and mailboxes for each test, on the servers of stubs/servers.sh.</summary>
Public Module TestSetup

    ''' <summary>
    ''' The STUB_RUN environment variable, or a default folder; it holds stub files such as the
    ''' self-signed certificate.
    ''' </summary>
    Public ReadOnly StubRun As String = If(Environment.GetEnvironmentVariable("STUB_RUN"), "/tmp/emailservice-stubs")
    ''' <summary>
    ''' The test binaries folder, which holds Batch.sql, the reply templates and data/scan.tif.
    ''' </summary>
    Public ReadOnly Data As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Shared by every helper and rewritten by each test, which is why tests run one at a time.
    ''' </summary>
    Public Folder As String

    ''' <summary>Settings of a plain run: log to file, no backup, index, auto-reply or mail trace.</summary>
    Public Sub NewWorkingFolder()
        ' A random name of eight hex characters under the temp folder, so runs never share files.
        Folder = Path.Combine(Path.GetTempPath(), "es-" & Guid.NewGuid.ToString("N").Substring(0, 8))
        For Each subFolder In {"Logs", "BodyText", "out", "backup", "unknown", "error", "watch"}
            Directory.CreateDirectory(Path.Combine(Folder, subFolder))
        Next
        ' Copied with their BodyText sub-path, which the sub-folder created above must already
        ' hold.
        For Each file In {"emailAttachment.Template", "BodyText/Success.htm", "BodyText/Failure.htm"}
            System.IO.File.Copy(Path.Combine(Data, file), Path.Combine(Folder, file))
        Next
        ' Batch.mdb is a SQLite file built from Batch.sql.
        Sql(System.IO.File.ReadAllText(Path.Combine(Data, "Batch.sql")))
        ' Resets the service's shared settings so no test inherits another's. The SMTP password is
        ' stored Base64-encoded, as the MDB password in ServiceTests is.
        WorkingFolder = Folder : LogPath = "" : LoggingToFile = "1" : LoggingForemail = "0" : MailIndex = "0"
        BackUpeMailPath = Folder & "/backup/" : BackUpeMailDeleteAfter = "0" : SaveUnknownAttachment = "1"
        SaveUnknownAttachmentPath = Folder & "/unknown/" : emailErrorFolder = Folder & "/error/" : emailFileName = "" : DelChar = "_"
        AcceptSelfSigned = "0" : EnableAutoReply = "0" : AutoReplySuccess = True : AutoReplyFailure = True
        OutgoingSMTPsrv = "localhost" : OutgoingSMTPport = "10025" : OutgoingSMTPencryption = "None" : AuthenticationYESNO = "0"
        OutgoingSMTPusername = "alice@test.local" : OutgoingSMTPpassword = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("secret"))
        ' DelBackupFilesDateTime starts at its minimum, so the first run of a test is always due
        ' for the daily clean-up.
        OutgoingSMTPfromAddress = "alice@test.local" : ImportBetweenEmail = "0" : CheckStartOK = "1" : DelBackupFilesDateTime = Date.MinValue
        ' Tests write these registry values, so they are set back to "0" for the next test.
        Microsoft.Win32.Registry.SetValue(RegistryKey, "BackUpeMailOnDisk", "0")
        Microsoft.Win32.Registry.SetValue(RegistryKey, "UseMDBPassword", "0")
        ' The IMAP stub outlives each test, so all three folders of every test user are emptied.
        ' Every message is marked Deleted and then expunged; empty folders are skipped.
        For Each user In {"alice@test.local", "sender@test.local", "shared@test.local"}
            Using client = Imap(user)
                For Each name In {"INBOX", "Backup", "Archive"}
                    Dim box = client.GetFolder(name)
                    box.Open(FolderAccess.ReadWrite)
                    If box.Count > 0 Then box.AddFlags(box.Search(Search.SearchQuery.All), MessageFlags.Deleted, True) : box.Expunge()
                Next
            End Using
        Next
    End Sub

    Public Sub Sql(ByVal text As String, Optional ByVal values As Dictionary(Of String, Object) = Nothing)
        Using connection As New SqliteConnection("Data Source=" & Folder & "/Batch.mdb")
            connection.Open()
            Dim command As New SqliteCommand(text, connection)
            For Each pair In If(values, New Dictionary(Of String, Object))
                command.Parameters.AddWithValue("@" & pair.Key, pair.Value)
            Next
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Adds a profile to Batch.mdb: an IMAP profile of alice's INBOX unless the name-value pairs say otherwise.</summary>
    Public Sub AddProfile(ByVal ParamArray pairs() As Object)
        ' Defaults for an IMAP profile. Each name-value pair replaces or adds a column, so
        ' ("SRVtype", "POP3", "Port", 10110) overrides two of them. An odd number of arguments
        ' makes pairs(i + 1) fail.
        Dim row As New Dictionary(Of String, Object) From {{"ProfileName", "test"}, {"MailServer", "127.0.0.1"}, {"SRVtype", "IMAP"}, {"Port", 10143},
            {"UserName", "alice@test.local"}, {"Password", "secret"}, {"FilePath", Folder & "/out/"}, {"FileType", "PDF"}}
        For i = 0 To pairs.Length - 1 Step 2
            row(pairs(i)) = pairs(i + 1)
        Next
        ' The keys serve both as column names and as parameter names.
        Sql("INSERT INTO eMail (" & String.Join(",", row.Keys) & ") VALUES (" & String.Join(",", row.Keys.Select(Function(k) "@" & k)) & ")", row)
    End Sub

    ''' <summary>Runs one timer tick's download of every profile, as the service does.</summary>
    Public Sub Run()
        ' Calls StartDownload directly, so no timer is involved.
        NewService().StartDownload()
    End Sub

    ' A service whose timer does not tick into later tests
    Public Function NewService() As Service1
        Dim service As New Service1()
        ' Disabled at once so this instance never ticks into later tests.
        service.Timer1.Enabled = False
        Return service
    End Function

    Public Function Log() As String
        ' Same unpadded date form as the trace log name.
        Dim file = Path.Combine(Folder, "Logs", Now.Year & "-" & Now.Month & "-" & Now.Day & "-email.log")
        Return If(System.IO.File.Exists(file), System.IO.File.ReadAllText(file), "")
    End Function

    Public Function Files(ByVal subFolder As String) As String()
        Dim full = Path.Combine(Folder, subFolder)
        ' A missing folder gives an empty array. Names are sorted so array assertions compare in a
        ' fixed order.
        Return If(Directory.Exists(full), Directory.GetFiles(full).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray(), {})
    End Function

    Public Function Imap(ByVal user As String) As ImapClient
        Dim client As New ImapClient()
        ' Plain IMAP on port 10143; every test user has the password "secret".
        client.Connect("127.0.0.1", 10143, Security.SecureSocketOptions.None)
        client.Authenticate(user, "secret")
        Return client
    End Function

    ''' <summary>A mail from sender@test.local with an HTML body and the given attachment files.</summary>
    Public Function Mail(ByVal subject As String, ByVal ParamArray attachments() As String) As MimeMessage
        Dim body As New BodyBuilder With {.HtmlBody = "<html><body><p>Body of " & subject & "</p></body></html>"}
        For Each file In attachments
            body.Attachments.Add(file)
        Next
        ' The sender and recipient are fixed; attachments are added from file paths.
        Return New MimeMessage({New MailboxAddress("", "sender@test.local")}, {New MailboxAddress("", "alice@test.local")}, subject, body.ToMessageBody())
    End Function

    ''' <summary>Puts mails into a folder of a mailbox, with flags.</summary>
    Public Sub Deliver(ByVal user As String, ByVal folderName As String, ByVal flags As MessageFlags, ByVal ParamArray messages() As MimeMessage)
        Using client = Imap(user)
            For Each message In messages
                ' Appended with the given flags, so filter tests can seed Seen and Flagged mails.
                client.GetFolder(folderName).Append(message, flags)
            Next
        End Using
    End Sub

    Public Function Subjects(ByVal user As String, ByVal folderName As String) As String()
        Using client = Imap(user)
            Dim box = client.GetFolder(folderName)
            box.Open(FolderAccess.ReadOnly)
            ' Sorted subjects, so the comparison does not depend on delivery order.
            Return box.Fetch(0, -1, MessageSummaryItems.Envelope).Select(Function(m) m.Envelope.Subject).OrderBy(Function(s) s).ToArray()
        End Using
    End Function

    ''' <summary>A PDF file with pages of the given sizes, made with iTextSharp.</summary>
    Public Function Pdf(ByVal name As String, ByVal ParamArray sizes() As iTextSharp.text.Rectangle) As String
        Dim file = Path.Combine(Folder, name)
        ' The document opens at the first size, and an empty sizes array throws here. The loop
        ' then sets each size before NewPage, so page n gets sizes(n - 1).
        Dim document As New iTextSharp.text.Document(sizes(0))
        iTextSharp.text.pdf.PdfWriter.GetInstance(document, New FileStream(file, FileMode.Create))
        document.Open()
        For Each size In sizes
            document.SetPageSize(size)
            document.NewPage()
            ' The paragraph gives every page content, so each NewPage really starts a new page.
            document.Add(New iTextSharp.text.Paragraph(name))
        Next
        document.Close()
        Return file
    End Function

    Public Function Pages(ByVal file As String) As String()
        Dim reader As New iTextSharp.text.pdf.PdfReader(file)
        ' Width and height with page rotation applied, e.g. "595x842" for A4 and "842x595" for
        ' landscape A4.
        Return Enumerable.Range(1, reader.NumberOfPages).Select(Function(p) reader.GetPageSizeWithRotation(p).Width & "x" & reader.GetPageSizeWithRotation(p).Height).ToArray()
    End Function

End Module
