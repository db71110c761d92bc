Imports MailKit
Imports iTextSharp.text

''' <summary>The mail body and TIF scans as PDF, and the merges of each DownloadOption.</summary>
Public Class PdfTests

    Public Sub New()
        ' Each test gets a fresh folder. A fixed output path and MailUID "9" make the body PDF
        ' 9_BODY.pdf and the error folder error/9.
        NewWorkingFolder()
        eMailAttachmentPath = Folder & "/out/"
        MailUID = "9"
    End Sub

    <Theory>
    <InlineData("Hello", True)>
    <InlineData("..\..\Hello", False)>
    Public Sub EML2pdfTurnsTheBodyIntoAPdfInsideItsFolderOnly(ByVal subject As String, ByVal made As Boolean)
        Dim extraction = Path.Combine(Folder, "TMP", "x")
        Directory.CreateDirectory(extraction)
        Mail("Hello").WriteTo(extraction & "/mail.eml")
        ' A subject with parent-folder steps must not produce a file outside the output folder. In
        ' that case no PDF is made and the error is logged.
        OutgoingSMTPsubject = subject
        EML2pdf(extraction & "/mail.eml", extraction)
        Assert.Equal(made, System.IO.File.Exists(Folder & "/out/TMP/9_BODY.pdf"))
        Assert.Equal(made, Not Log().Contains("ERROR: Could not create PDF from EML"))
        ' 595x842 points is A4.
        If made Then Assert.Equal({"595x842"}, Pages(Folder & "/out/TMP/9_BODY.pdf"))
        ' The extraction folder is removed whether or not the PDF was made.
        Assert.False(Directory.Exists(extraction))
    End Sub

    <Fact>
    Public Sub TIF2PDFMakesOneA4PageAFrameUnderAFreeName()
        ' Each copy of the same TIF gets the next free name: scan, then scan_1, then scan_2. The
        ' returned path joins folder and name with a backslash.
        For Each expected In {"scan.pdf", "scan_1.pdf", "scan_2.pdf"}
            System.IO.File.Copy(Path.Combine(Data, "data", "scan.tif"), Folder & "/out/scan.tif")
            Assert.Equal(Folder & "/out" & "\" & expected, TIF2PDF.convertTIF2PDF(Folder & "/out/scan.tif"))
        Next
        ' Only PDFs remain, so the TIF is removed after a successful conversion.
        Assert.Equal({"scan.pdf", "scan_1.pdf", "scan_2.pdf"}, Files("out"))
        ' The sample TIF holds two frames, and each becomes an A4 page.
        Assert.Equal({"595x842", "595x842"}, Pages(Folder & "/out/scan_2.pdf"))
    End Sub

    <Fact>
    Public Sub TIF2PDFKeepsAnUnreadableTifAndReturnsIt()
        System.IO.File.WriteAllText(Folder & "/out/scan.tif", "no tif")
        ' Not a TIF: the input path is returned and the file stays in place.
        Assert.Equal(Folder & "/out/scan.tif", TIF2PDF.convertTIF2PDF(Folder & "/out/scan.tif"))
        Assert.Contains("scan.tif", Files("out"))
        Assert.Contains("ERROR: Could not create PDF from TIF", Log())
    End Sub

    ' Through an IMAP download: the body (A4 from wkhtmltopdf), a Letter and an A3 attachment
    <Theory>
    <InlineData("email only", "595x842")>
    <InlineData("All Attachments in one file (No email)", "612x792,842x1191")>
    <InlineData("email and attachments in one file (email first page)", "595x842,612x792,842x1191")>
    <InlineData("email and attachments in one file (email last page)", "612x792,842x1191,595x842")>
    <InlineData("email and attachments in separate files (email first page)", "595x842,612x792;595x842,842x1191")>
    <InlineData("email and attachments in separate files (email last page)", "612x792,595x842;842x1191,595x842")>
    <InlineData("Attachments only", "612x792;842x1191")>
    Public Sub MoveMergeWritesTheFilesOfEachDownloadOption(ByVal option_ As String, ByVal expected As String)
        Deliver("alice@test.local", "INBOX", MessageFlags.None, Mail("Scan", Pdf("a.pdf", PageSize.LETTER), Pdf("b.pdf", PageSize.A3)))
        AddProfile("DownloadOption", option_)
        Run()
        ' Each output file becomes its comma-joined page sizes, and the files are sorted by that
        ' string rather than by name. Letter is 612x792 and A3 is 842x1191.
        Dim outputs = Files("out").Select(Function(f) String.Join(",", Pages(Folder & "/out/" & f))).OrderBy(Function(p) p)
        Assert.Equal(expected, String.Join(";", outputs))
        ' The temporary TMP folder must be gone after every option.
        Assert.False(Directory.Exists(Folder & "/out/TMP"))
    End Sub

    <Fact>
    Public Sub AnImapTifIsSavedThenConvertedAndMerged()
        ' Upper-case name, matched by the PDF,TIF file types.
        System.IO.File.Copy(Path.Combine(Data, "data", "scan.tif"), Folder & "/SCAN.TIF")
        Deliver("alice@test.local", "INBOX", MessageFlags.None, Mail("Scan", Folder & "/SCAN.TIF"))
        AddProfile("FileType", "PDF,TIF", "DownloadOption", "email and attachments in one file (email last page)")
        Run()
        ' One file of three A4 pages: the two TIF frames and then the body as the last page.
        Assert.Equal({"595x842", "595x842", "595x842"}, Pages(Folder & "/out/" & Files("out").Single()))
    End Sub

    <Fact>
    Public Sub MergeFilesKeepsPageSizesAndTurnsRotatedPages()
        Dim merged = Folder & "/out/merged.pdf"
        ' b.pdf has a landscape A4 page (the rotated rectangle, 842x595) followed by an A3 page.
        MergePDF.MergeFiles(merged, {Pdf("a.pdf", PageSize.A4), Pdf("b.pdf", PageSize.A4.Rotate(), PageSize.A3)})
        Assert.Equal({"595x842", "842x595", "842x1191"}, Pages(merged))
        Dim reader As New pdf.PdfReader(merged)
        Dim content = Text.Encoding.ASCII.GetString(reader.GetPageContent(2))
        ' The landscape page is drawn through a quarter-turn matrix shifted up 595 points, while
        ' its reported size stays 842x595.
        Assert.Contains("0 -1 1 0 0 595 cm", content)
    End Sub

    <Fact>
    Public Sub MergeFilesMovesTmpToTheErrorFolderWhenASourceIsNoPdf()
        Directory.CreateDirectory(Folder & "/out/TMP")
        System.IO.File.WriteAllText(Folder & "/out/TMP/bad.pdf", "no pdf")
        ' The second source is text, so iTextSharp fails on its missing PDF header; the TMP
        ' contents then go to error/9, named after MailUID.
        MergePDF.MergeFiles(Folder & "/out/TMP/m.pdf", {Pdf("a.pdf", PageSize.A4), Folder & "/out/TMP/bad.pdf"})
        Assert.Contains("PDF header signature not found", Log())
        Assert.Contains("bad.pdf", Files("error/9"))
    End Sub

End Class
