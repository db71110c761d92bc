Namespace Codaxy.WkHtmlToPdf

    ''' <summary>
    ''' Base error type for HTML to PDF conversion failures.
    ''' </summary>
    Public Class PdfConvertException
        Inherits Exception

        Public Sub New(msg As String)
            MyBase.New(msg)
        End Sub
    End Class

    ''' <summary>
    ''' Raised when conversion does not finish in the given period.
    ''' </summary>
    Public Class PdfConvertTimeoutException
        Inherits PdfConvertException

        Public Sub New()
            MyBase.New("HTML to PDF conversion process has not finished in the given period.")
        End Sub

    End Class

End Namespace
