Imports System.Reflection
Imports MimeKit

''' <summary>The Graph download, against the Graph and sign-in stand-in of stubs/.</summary>
Public Class GraphTests

    Private ReadOnly mailbox As String = Path.Combine(StubRun, "graph", "shared@test.local")

    Public Sub New()
        NewWorkingFolder()
        For Each name In {"Inbox", "Archive"}
            If Directory.Exists(Path.Combine(mailbox, name)) Then Directory.Delete(Path.Combine(mailbox, name), True)
            Directory.CreateDirectory(Path.Combine(mailbox, name))
        Next
    End Sub

    ''' <summary>
    ''' Writes the message as &lt;id&gt;.eml in Inbox. When the message is read, it also writes an
    ''' empty &lt;id&gt;.read beside it, the file the server checks for isRead.
    ''' </summary>
    Private Sub Put(ByVal id As String, ByVal read As Boolean, ByVal message As MimeMessage)
        message.WriteTo(Path.Combine(mailbox, "Inbox", id & ".eml"))
        If read Then System.IO.File.WriteAllText(Path.Combine(mailbox, "Inbox", id & ".read"), "")
    End Sub

    ''' <summary>
    ''' Adds a Graph profile with client id, secret, shared mailbox, Inbox and Archive, plus the
    ''' given pairs, then runs. It then polls ReadyForNextRow every 100 ms for at most 300 tries (30
    ''' seconds) and fails if it never becomes 1.
    ''' </summary>
    Private Sub RunGraph(ByVal ParamArray pairs() As Object)
        AddProfile(New Object() {"SRVtype", "Graph", "MailServer", "tenant1", "UserName", "client-id", "Password", "graph-secret", "SharedMailboxEmail", "shared@test.local",
                    "InboxFolderID", "Inbox", "MoveToFolderID", "Archive"}.Concat(pairs).ToArray())
        ReadyForNextRow = "0"
        Run()
        For i = 1 To 300
            If ReadyForNextRow = "1" Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Equal("1", ReadyForNextRow)
    End Sub

    <Fact>
    Public Sub DownloadGraphMailSavesMergesBacksUpAndMovesEachMail()
        Microsoft.Win32.Registry.SetValue(RegistryKey, "BackUpeMailOnDisk", "1")
        Dim notes = Path.Combine(Folder, "notes.txt")
        System.IO.File.WriteAllText(notes, "x")
        System.IO.File.WriteAllText(Folder & "/a.gz", "x")
        System.IO.File.Copy(Path.Combine(Data, "data", "scan.tif"), Folder & "/SCAN.TIF")
        Put("m1", False, Mail("One", Pdf("a.pdf", iTextSharp.text.PageSize.LETTER), notes, Folder & "/a.gz"))
        Put("m2", False, Mail("Two", Folder & "/SCAN.TIF"))
        RunGraph("FileType", "PDF,TIF", "Filter", "All", "DelMove", True, "DownloadOption", "email and attachments in one file (email first page)")
        Dim outputs = Files("out").Select(Function(f) String.Join(",", Pages(Folder & "/out/" & f))).OrderBy(Function(p) p)
        ' The list is sorted, so the three-page string comes first. The two-page one, 595x842 then
        ' 612x792, fits m1's mail page followed by its Letter-sized a.pdf, leaving three pages for
        ' m2 with SCAN.TIF.
        Assert.Equal({"595x842,595x842,595x842", "595x842,612x792"}, outputs)
        ' notes.txt and a.gz are neither PDF nor TIF, so they are expected in unknown/test. Backup
        ' holds two files, one for each mail.
        Assert.Equal(2, Files("unknown/test").Length)
        Assert.Equal(2, Files("backup/test").Length)
        ' Neither mail was put with a .read file, so the .read files in Archive show each mail was
        ' marked read before being moved.
        Assert.Equal({"m1.eml", "m1.read", "m2.eml", "m2.read"}, Directory.GetFiles(Path.Combine(mailbox, "Archive")).Select(AddressOf Path.GetFileName).OrderBy(Function(f) f))
    End Sub

    ''' <summary>
    ''' With Unseen, the unread u is taken and deleted, leaving r with its .read. With Seen, the
    ''' read r is taken, leaving only u.eml.
    ''' </summary>
    <Theory>
    <InlineData("Unseen", "unread", "r.eml,r.read")>
    <InlineData("Seen", "read", "u.eml")>
    Public Sub FilterLeavesTheSkippedMailAndDeleteRemovesTheTakenOne(ByVal filter As String, ByVal taken As String, ByVal left As String)
        Put("r", True, Mail("read", Pdf("r.pdf", iTextSharp.text.PageSize.A4)))
        Put("u", False, Mail("unread", Pdf("u.pdf", iTextSharp.text.PageSize.A4)))
        RunGraph("Filter", filter, "DelMove", False, "DownloadOption", "Attachments only")
        ' The first letter of taken, u or r, names the attachment of the mail that was downloaded.
        Assert.EndsWith(taken.Substring(0, 1) & ".pdf", Files("out").Single())
        Assert.Contains("Skip email, status is not: " & filter, Log())
        Assert.Equal(left, String.Join(",", Directory.GetFiles(mailbox, "*", SearchOption.AllDirectories).Select(AddressOf Path.GetFileName).OrderBy(Function(f) f)))
    End Sub

    <Fact>
    Public Sub AWrongClientSecretIsLoggedAndTheRunEnds()
        Put("m1", False, Mail("One"))
        RunGraph("Password", "wrong")
        Assert.Contains("AADSTS7000215", Log())
        ' The server refuses the token call, so the run ends with m1.eml still in Inbox.
        Assert.True(System.IO.File.Exists(Path.Combine(mailbox, "Inbox", "m1.eml")))
    End Sub

    <Fact>
    Public Sub GetFolderIDFindsTheFolderByDisplayName()
        eMailServer = "tenant1" : eMailUsername = "client-id" : eMailPassword = "graph-secret" : SharedMailboxEmail = "shared@test.local"
        ' GraphBuilderAsync is private and shared, so it is invoked through reflection, using the
        ' globals set on the line above, and waited on before GetFolderID is called.
        CType(GetType(Graph).GetMethod("GraphBuilderAsync", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing), Threading.Tasks.Task).Wait()
        ' The server's folder ids equal their names, so finding Archive by display name yields the
        ' id Archive, and an unknown name yields Nothing.
        Assert.Equal("Archive", Graph.GetFolderID("Archive").Result)
        Assert.Null(Graph.GetFolderID("Nowhere").Result)
    End Sub

    <Fact>
    Public Sub RemoveUnwantedCharKeepsWordCharactersDotAtAndHyphen()
        Assert.Equal("myfile1.pdf", Graph.RemoveUnwantedChar("my file (1).pdf"))
        ' Every character other than a word character, dot, @ or hyphen is dropped. For example,
        ' "my file (1).pdf" loses the space and both parentheses, giving myfile1.pdf.
        Assert.Equal("a-b@c.d_e", Graph.RemoveUnwantedChar("a-b@c.d_e/\:*?""<>|"))
    End Sub

End Class
