''' <summary>
''' Trace listener that writes to a file only those messages whose category is exactly "Mail.dll";
''' the overloads without a category keep base behaviour.
''' </summary>
Class MyListener
    Inherits TextWriterTraceListener
    Public Sub New(ByVal fileName As String)
        MyBase.New(fileName)
    End Sub

    Public Overrides Sub Write(ByVal message As String, ByVal category As String)
        If category = "Mail.dll" Then
            MyBase.Write(message, category)
        End If
    End Sub
    Public Overrides Sub WriteLine(ByVal message As String, ByVal category As String)
        If category = "Mail.dll" Then
            MyBase.WriteLine(message, category)
        End If
    End Sub
End Class
