' Concatenates PDFs with iTextSharp by importing each source page as a template and drawing it
' onto the writer's direct content. On failure it uses the shared values eMailAttachmentPath,
' emailErrorFolder and MailUID to move the working folder aside, and it logs through
' WriteToLogFile. Exceptions are not rethrown, so callers see success either way.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.IO

Public Class MergePDF

    ''' <summary>
    ''' Merges sourceFiles in array order into destinationFile, each output page taking the size of
    ''' its source page. On any error it logs, closes the output and the readers and moves the whole
    ''' TMP folder to the error folder named by MailUID.
    ''' </summary>
    Public Shared Sub MergeFiles(destinationFile As String, sourceFiles() As String)
        Dim readers As List(Of PdfReader) = New List(Of PdfReader)()
        Dim fs As FileStream = Nothing
        Try
            Dim i As Integer = 0

            ' The first reader is opened before the output so that its page 1 sets the initial
            ' page size. An empty sourceFiles throws here, and the catch block then moves the TMP
            ' folder.
            readers.Add(New PdfReader(sourceFiles(i)))
            Dim pageCount As Integer = readers(i).NumberOfPages

            fs = New FileStream(destinationFile, FileMode.Create)
            Dim document As Document = New Document(readers(i).GetPageSizeWithRotation(1))
            Dim writer As PdfWriter = PdfWriter.GetInstance(document, fs)
            document.Open()

            Dim cb As PdfContentByte = writer.DirectContent
            Dim page As PdfImportedPage
            Dim rotation As Integer

            While i < sourceFiles.Length
                Dim p As Integer = 0
                While p < pageCount

                    ' The increment comes before use because iTextSharp pages are numbered from 1,
                    ' so p runs from 1 to pageCount.
                    p = p + 1

                    ' The size must be set before NewPage, because the new page takes the size
                    ' current at that moment.
                    document.SetPageSize(readers(i).GetPageSizeWithRotation(p))

                    document.NewPage()

                    page = writer.GetImportedPage(readers(i), p)
                    rotation = readers(i).GetPageRotation(p)
                    If (rotation = 90) OrElse (rotation = 270) Then
                        ' The matrix (0,-1,1,0) with a y offset equal to the rotated height turns
                        ' the page a quarter. For example, a 595x842 page rotated 90 is drawn into
                        ' an 842 wide by 595 high page.
                        cb.AddTemplate(page, 0, -1.0F, 1.0F, 0, 0, readers(i).GetPageSizeWithRotation(p).Height)
                    Else
                        cb.AddTemplate(page, 1.0F, 0, 0, 1.0F, 0, 0)
                    End If
                End While
                i = i + 1
                ' The next reader is opened only while files remain, so pageCount always belongs
                ' to readers(i).
                If (i < sourceFiles.Length) Then
                    readers.Add(New PdfReader(sourceFiles(i)))
                    pageCount = readers(i).NumberOfPages
                End If
            End While
            document.Close()

            ' Readers are closed only after document.Close, because imported pages are read from
            ' them until the document is finished.
            For fileCounter As Integer = 0 To readers.Count - 1
                readers(fileCounter).Close()
            Next
        Catch ex As Exception
            WriteToLogFile(ex.Message)
            ' The document is not closed here; only the output stream is released before the
            ' folder move.
            If fs IsNot Nothing Then fs.Close()
            For fileCounter As Integer = 0 To readers.Count - 1
                readers(fileCounter).Close()
            Next
            Try
                ' If the move itself fails, that is only logged and the TMP folder stays in place.
                Directory.Move(eMailAttachmentPath & "TMP\", emailErrorFolder & MailUID)
            Catch ex1 As Exception
                WriteToLogFile("ERROR: " & ex1.Message)
            End Try
        End Try
    End Sub

End Class
