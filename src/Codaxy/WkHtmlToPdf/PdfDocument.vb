' Plain property bags for one conversion: PdfDocument describes the source and page decoration,
' and PdfOutput describes where the result goes. ConvertHtmlToPdf builds one of each, filling and
' reading only Url and OutputFilePath.
Imports System.IO

Namespace Codaxy.WkHtmlToPdf

    Public Class PdfOutput

        Public Property OutputFilePath As String
        Public Property OutputStream As Stream
        ''' <summary>
        ''' The callback is typed to receive the PdfDocument together with a byte array.
        ''' </summary>
        Public Property OutputCallback As Action(Of PdfDocument, Byte())

    End Class


    Public Class PdfDocument

        Public Property Url As String
        Public Property Html As String
        Public Property HeaderUrl As String
        Public Property FooterUrl As String
        Public Property HeaderLeft As String
        Public Property HeaderCenter As String
        Public Property HeaderRight As String
        Public Property FooterLeft As String
        Public Property FooterCenter As String
        Public Property FooterRight As String
        Public Property State As Object
        ''' <summary>
        ''' Cookies and ExtraParams hold string key/value pairs, so each key appears at most once.
        ''' </summary>
        Public Property Cookies As Dictionary(Of String, String)
        Public Property ExtraParams As Dictionary(Of String, String)
        Public Property HeaderFontSize As String
        Public Property FooterFontSize As String
        Public Property HeaderFontName As String
        Public Property FooterFontName As String

    End Class

End Namespace
