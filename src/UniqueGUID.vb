''' <summary>
''' Builds a name for a mail's files from the recipient address or subject, chosen by the
''' emailFileName setting, then appends DelChar, the current minute and the first five characters of
''' a new GUID, and finally limits it to a restricted character set.
''' </summary>
Module UniqueGUID
    Function myGUID() As String

        Dim StartPos As Integer
        Dim strAfterAt As String
        Dim strBeforeAt As String
        Dim NewGUID As String

        StartPos = InStr(OutgoingSMTPtoAddress, "@")
        strAfterAt = Mid(OutgoingSMTPtoAddress, StartPos + 1, Len(OutgoingSMTPtoAddress))
        strBeforeAt = Left(OutgoingSMTPtoAddress, Len(OutgoingSMTPtoAddress) - (Len(OutgoingSMTPtoAddress) - StartPos + 1))

        Try
            ' Unrecognised settings fall through to the bare form. For example, minute 7 and a
            ' GUID starting "3f2a9" give "73f2a9".
            If emailFileName = "{All After @}" Then
                NewGUID = strAfterAt & DelChar & Now.Minute & Left(Guid.NewGuid.ToString, 5)
            ElseIf emailFileName = "{All Before @}" Then
                NewGUID = strBeforeAt & DelChar & Now.Minute & Left(Guid.NewGuid.ToString, 5)
            ElseIf emailFileName = "{Email Subject}" Then
                WriteToLogFile("{Email Subject} = " & OutgoingSMTPsubject)
                NewGUID = OutgoingSMTPsubject & DelChar & Now.Minute & Left(Guid.NewGuid.ToString, 5)
            ElseIf emailFileName = "{Full email address}" Then
                WriteToLogFile("{Full email address} = " & OutgoingSMTPtoAddress)
                NewGUID = OutgoingSMTPtoAddress & DelChar & Now.Minute & Left(Guid.NewGuid.ToString, 5)
            ElseIf emailFileName = "{All Before @}#{All After @}" Then
                WriteToLogFile("{All Before @}#{All After @} = " & strBeforeAt & DelChar & strAfterAt)
                NewGUID = strBeforeAt & DelChar & strAfterAt & DelChar & Now.Minute & Left(Guid.NewGuid.ToString, 5)
            Else
                NewGUID = Now.Minute & Left(Guid.NewGuid.ToString, 5)
            End If

        Catch
            NewGUID = Now.Minute & Left(Guid.NewGuid.ToString, 5)
        End Try

        If NewGUID = "" Then
            NewGUID = If(NewGUID = Now.Minute & Left(Guid.NewGuid.ToString, 5), True, False)
        End If

        ' Each character outside letters, digits, ".", "@", "_", "#" and space is replaced by its
        ' own "_", so "a/b:c" becomes "a_b_c".
        NewGUID = System.Text.RegularExpressions.Regex.Replace(NewGUID, "[^0-9a-zA-Z.@_# ]+?", "_")

        WriteToLogFile("GUID = " & NewGUID)

        Return NewGUID

    End Function
End Module
