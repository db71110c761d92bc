' Finishes processing of one mail's converted PDFs according to an exact, case-sensitive option
' string; an unmatched string does nothing. Each branch works in the TMP folder under
' eMailAttachmentPath, moves results one level up under names from myGUID, and then deletes TMP.
' Errors are logged rather than thrown. TMP is deleted only when the earlier steps in its Try
' succeed.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.IO
Imports System.Drawing.Imaging
Imports Microsoft.VisualBasic.FileIO

Module TMPmove_merge

    Public Sub MoveMerge(DownloadOption As String, myArray As Array)

        If DownloadOption = "email only" Then
            Try
                ' The body PDF is named from MailUID and leaves TMP under a fresh GUID name.
                My.Computer.FileSystem.MoveFile(eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf", eMailAttachmentPath & myGUID() & "_mail.PDF")
                My.Computer.FileSystem.DeleteDirectory(eMailAttachmentPath & "TMP\", FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch ex As Exception
                WriteToLogFile("ERROR: " & ex.Message)
            End Try
        End If
        If DownloadOption = "All Attachments in one file (No email)" Then
            Try
                Dim MergeFileName As String = myGUID() & "Merged.pdf"
                ' MergeFiles does not throw. If it fails, it has already moved TMP away, so the
                ' MoveFile that follows throws and only that failure is logged.
                MergePDF.MergeFiles(eMailAttachmentPath & "TMP\" & MergeFileName, myArray)
                WriteToLogFile("Try moving file " & MergeFileName & " from TMP folder")
                My.Computer.FileSystem.MoveFile(eMailAttachmentPath & "TMP\" & MergeFileName, eMailAttachmentPath & MergeFileName)
                My.Computer.FileSystem.DeleteDirectory(eMailAttachmentPath & "TMP\", FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch ex As Exception
                WriteToLogFile("ERROR: " & ex.Message)
            End Try
        End If

        ' Both options run the same code, so where the body lands depends only on the order of
        ' myArray.
        If DownloadOption = "email and attachments in one file (email first page)" Or DownloadOption = "email and attachments in one file (email last page)" Then

            Try

                Dim MergeFileName As String = myGUID() & "Merged.pdf"
                MergePDF.MergeFiles(eMailAttachmentPath & "TMP\" & MergeFileName, myArray)
                WriteToLogFile("Try moving file " & MergeFileName & " from TMP folder")
                My.Computer.FileSystem.MoveFile(eMailAttachmentPath & "TMP\" & MergeFileName, eMailAttachmentPath & MergeFileName)
                My.Computer.FileSystem.DeleteDirectory(eMailAttachmentPath & "TMP\", FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch ex As Exception
                WriteToLogFile(ex.Message & "TMPmove_merge.VB")
            End Try

        End If

        If DownloadOption = "email and attachments in separate files (email first page)" Or DownloadOption = "email and attachments in separate files (email last page)" Then
            Dim tmpMergeAtt As String()

            Try
                For Each itemName In myArray
                    ' "first" puts the body before the attachment; otherwise the body comes after
                    ' it.
                    If DownloadOption.Contains("first") Then
                        tmpMergeAtt = New String() {eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf", CStr(itemName)}
                    Else
                        tmpMergeAtt = New String() {CStr(itemName), eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf"}
                    End If
                    ' Each attachment gets its own GUID-named file that also contains the body;
                    ' three attachments give three files.
                    Dim MergeFileName As String = myGUID() & "Merged.pdf"
                    MergePDF.MergeFiles(eMailAttachmentPath & "TMP\" & MergeFileName, tmpMergeAtt)
                    WriteToLogFile("Try moving file " & MergeFileName & " from TMP folder")
                    My.Computer.FileSystem.MoveFile(eMailAttachmentPath & "TMP\" & MergeFileName, eMailAttachmentPath & MergeFileName)
                Next

                ' TMP is removed only after the loop. A failure partway through leaves TMP in
                ' place, while files already moved stay moved.
                My.Computer.FileSystem.DeleteDirectory(eMailAttachmentPath & "TMP\", FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch ex As Exception
                WriteToLogFile("ERROR: " & ex.Message)
            End Try
        End If


    End Sub


End Module
