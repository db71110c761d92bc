Imports MailKit

''' <summary>The EWS download, through the EWS replacement in stubs/ against dovecot.</summary>
Public Class EwsTests

    Public Sub New()
        NewWorkingFolder()
    End Sub

    ''' <summary>
    ''' Each case runs one profile that keeps only attachments. With DelMove True the mail is
    ''' expected in Archive afterwards. With False it is expected gone from both folders, so INBOX
    ''' ends empty either way.
    ''' </summary>
    <Theory>
    <InlineData(True, "Invoice")>
    <InlineData(False, "")>
    Public Sub EwsSavesAttachmentsAndMovesOrDeletes(ByVal move As Boolean, ByVal archived As String)
        Dim notes = Path.Combine(Folder, "notes.txt")
        System.IO.File.WriteAllText(notes, "x")
        Deliver("alice@test.local", "INBOX", MessageFlags.None, Mail("Invoice", Pdf("invoice.pdf", iTextSharp.text.PageSize.A4), notes))
        AddProfile("SRVtype", "EWS", "DelMove", move, "MoveToFolderID", "Archive", "DownloadOption", "Attachments only")
        Run()
        Assert.EndsWith("invoice.pdf", Files("out").Single())
        Assert.EndsWith("notes.txt", Files("unknown/test").Single())
        Assert.Empty(Subjects("alice@test.local", "INBOX"))
        Assert.Equal(archived, String.Join(",", Subjects("alice@test.local", "Archive")))
    End Sub

    <Fact>
    Public Sub AnUnreachableServerIsLoggedAndTheNextProfileStillRuns()
        Deliver("alice@test.local", "INBOX", MessageFlags.None, Mail("Invoice", Pdf("invoice.pdf", iTextSharp.text.PageSize.A4)))
        AddProfile("ProfileName", "ews", "SRVtype", "EWS", "Port", 1)
        AddProfile("ProfileName", "imap", "DownloadOption", "Attachments only")
        Run()
        ' The error of the first profile must reach the log, while the second profile, which sets
        ' no server type, still saves the invoice as the single file in out.
        Assert.Contains("ERROR: ", Log())
        Assert.Single(Files("out"))
    End Sub

End Class
