' Converts a multi-page TIFF into a PDF using System.Drawing to read frames and iTextSharp to
' write pages. It first picks a PDF name not yet taken, renaming the TIFF to match. Each frame is
' re-encoded as PNG, stretched over one A4 page with no margins, and added. Failures are logged
' through WriteToLogFile and never thrown.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports Microsoft.VisualBasic.FileIO

Module TIF2PDF

    ''' <summary>
    ''' Writes every TIFF frame as one A4 page of a PDF next to the file, deletes the TIFF and
    ''' returns the PDF path. After a logged failure the TIFF is kept and its path is returned.
    ''' </summary>
    Public Function convertTIF2PDF(ByVal TIFfile As String)
        Dim directory_fullpath As String = Path.GetDirectoryName(TIFfile)
        Dim filename As String = Path.GetFileNameWithoutExtension(TIFfile)
        Dim counter As Integer = 0
        Dim output As FileStream = Nothing
        Dim tiff As Bitmap = Nothing
        Try
            WriteToLogFile("Before converting TIF to PDF check if file exists")

            ' Finds the first free name. For example, with scan.pdf and scan_1.pdf present,
            ' counter ends at 2 and filename becomes scan_2.
            While My.Computer.FileSystem.FileExists(directory_fullpath & "\" & filename & ".pdf")
                counter += 1
                filename = Path.GetFileNameWithoutExtension(TIFfile) & "_" & CStr(counter)
            End While

            If counter > 0 Then
                ' RenameFile takes a bare name, not a path. TIFfile is updated because the later
                ' read and delete must use the new path.
                My.Computer.FileSystem.RenameFile(Path.GetFullPath(TIFfile), Path.GetFileNameWithoutExtension(TIFfile) & "_" & CStr(counter) & ".tif")
                TIFfile = directory_fullpath & "\" & Path.GetFileNameWithoutExtension(TIFfile) & "_" & CStr(counter) & ".tif"
            End If
            Dim doc As New iTextSharp.text.Document(PageSize.A4, 0, 0, 0, 0)
            output = New FileStream(directory_fullpath & "\" & filename & ".pdf", FileMode.Create)
            Dim writer As PdfWriter = PdfWriter.GetInstance(doc, output)
            ' The bytes are read up front so that the bitmap does not hold the file open, which
            ' lets File.Delete succeed later.
            tiff = New Bitmap(New MemoryStream(File.ReadAllBytes(TIFfile)))
            Dim n As Integer = tiff.GetFrameCount(FrameDimension.Page)

            doc.Open()
            Dim cb = writer.DirectContent

            For i = 0 To n - 1
                tiff.SelectActiveFrame(FrameDimension.Page, i)
                Dim frame As New MemoryStream
                ' Each frame becomes PNG bytes, the form Image.GetInstance accepts here.
                tiff.Save(frame, ImageFormat.Png)
                Dim img As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(frame.ToArray())
                img.SetAbsolutePosition(0, 0)
                ''If TIFF-sizes differ from PDF-size
                img.ScaleAbsoluteHeight(doc.PageSize.Height)
                ' Height and width are scaled independently, so a frame whose aspect ratio differs
                ' from A4 is stretched to fit.
                img.ScaleAbsoluteWidth(doc.PageSize.Width)

                cb.AddImage(img)
                doc.NewPage()
            Next

            doc.Close()
            ' Close Stream.
            tiff.Dispose()
            ' Only a written PDF replaces the TIFF.
            File.Delete(TIFfile)
        Catch ex As Exception
            WriteToLogFile("ERROR: Could not create PDF from TIF: " & ex.Message)
            ' Finally still runs after this Return and disposes both objects. After a rename, the
            ' returned path is the renamed TIFF.
            Return TIFfile
        Finally
            If tiff IsNot Nothing Then tiff.Dispose()
            If output IsNot Nothing Then output.Dispose()
        End Try
        ' With no As clause the function returns Object, and assigning to its name sets the
        ' result.
        convertTIF2PDF = directory_fullpath & "\" & filename & ".pdf"

    End Function

End Module
