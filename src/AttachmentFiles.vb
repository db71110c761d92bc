''' <summary>
''' The attachments of one mail with their status, rendered by the emailAttachment.Template reply.
''' </summary>
Public Class AttachmentFiles
    Public Property FileNameHeader As String
    Public Property FileStatusHeader As String
    Public Property Items As New List(Of AttachmentItem)
End Class

Public Class AttachmentItem
    Public Property FileName As String
    Public Property FileStatus As String

    Public Sub New(ByVal FileName As String, ByVal FileStatus As String)
        Me.FileName = FileName
        Me.FileStatus = FileStatus
    End Sub
End Class
