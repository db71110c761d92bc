' Renders one HTML file into a PDF by running the external wkhtmltopdf program, waiting a fixed
' time for it to finish. Standard error is captured so that a failing exit can report the tool's
' own message. A timeout raises PdfConvertTimeoutException. Because that type derives from
' PdfConvertException, callers can catch both failures together or catch the timeout alone.
Namespace Codaxy.WkHtmlToPdf

    Public Class PdfConvertException
        Inherits Exception

        Public Sub New(msg As String)
            MyBase.New(msg)
        End Sub
    End Class

    Public Class PdfConvertTimeoutException
        Inherits PdfConvertException

        Public Sub New()
            MyBase.New("HTML to PDF conversion process has not finished in the given period.")
        End Sub

    End Class

    ''' <summary>
    ''' Converts an HTML file to a PDF file with wkhtmltopdf.
    ''' </summary>
    Public Class PdfConvert

        ''' <summary>
        ''' Timeout is in milliseconds, so 60000 allows one minute.
        ''' </summary>
        Private Const Timeout As Integer = 60000

        Public Shared Sub ConvertHtmlToPdf(ByVal htmlFile As String, ByVal pdfFile As String)
            Dim document As New PdfDocument With {.Url = htmlFile}
            Dim output As New PdfOutput With {.OutputFilePath = pdfFile}
            ' Both paths are quoted so that names containing spaces reach the tool as single
            ' arguments.
            Dim arguments As String = "--quiet """ & NativePath(document.Url) & """ """ & NativePath(output.OutputFilePath) & """"
            Dim startInfo As New Diagnostics.ProcessStartInfo("wkhtmltopdf", arguments) With {.UseShellExecute = False, .RedirectStandardError = True}
            Using process As Diagnostics.Process = Diagnostics.Process.Start(startInfo)
                ' Standard error is drained asynchronously before the wait, so the child cannot
                ' block on a full pipe while the code waits for it to exit.
                Dim errors = process.StandardError.ReadToEndAsync()
                If Not process.WaitForExit(Timeout) Then
                    ' The process is killed before the throw so that it does not keep running
                    ' after the caller gives up.
                    process.Kill()
                    Throw New PdfConvertTimeoutException()
                End If
                If process.ExitCode <> 0 Then
                    Throw New PdfConvertException("Html to PDF conversion of '" & document.Url & "' failed: " & errors.Result)
                End If
            End Using
        End Sub

        ' The service builds its paths with backslashes
        Private Shared Function NativePath(ByVal fileName As String) As String
            ' For example, on a system whose separator is '/', "out\a.pdf" becomes "out/a.pdf" and
            ' is then resolved against the current directory.
            Return IO.Path.GetFullPath(fileName.Replace("\"c, IO.Path.DirectorySeparatorChar))
        End Function

    End Class

End Namespace
