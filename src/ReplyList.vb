''' <summary>
''' Looks up an email address in the DoNotReplyList table of Batch.mdb under WorkingFolder,
''' returning the string "True" if a row flags it for the given outcome, else "False".
''' </summary>
Module ReplyList
    Function CheckReplyList(email As String, SuccessFailed As String) As String
        CheckReplyList = Nothing
        Using conn As New OleDb.OleDbConnection(
            "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & WorkingFolder & "\Batch.mdb;")
            conn.Open
            Dim myadapter As OleDb.OleDbDataAdapter = Nothing
            ' Only the exact value "Success" checks Reply_Success; any other value checks
            ' Reply_Failed.
            If SuccessFailed = "Success" Then
                myadapter = New OleDb.OleDbDataAdapter("select * from DoNotReplyList where Reply_email = ? AND Reply_Success = 'True'", conn)
            Else 
                myadapter = New OleDb.OleDbDataAdapter("select * from DoNotReplyList where Reply_email = ? AND Reply_Failed = 'True'", conn)
            End If
            ' OleDb binds ? markers by position, so this fills the email placeholder.
            myadapter.SelectCommand.Parameters.AddWithValue("?", email)

            Dim results As Data.DataSet = New Data.DataSet()
            WriteToLogFile("fill Dataset")
            myadapter.Fill(results)
            WriteToLogFile("Start getting index rows")
            Dim rows = results.Tables(0).Rows
            For Each row As DataRow In rows
                ' The query already filters on the address, so the first returned row normally
                ' ends the search.
                If row("Reply_email") = email Then
                    WriteToLogFile("Reply email = " & email)
                    CheckReplyList = "True"
                    ' Leaving from inside Using still closes the connection.
                    Exit Function
                End If
            Next
            ' Reached when no row matched, including an empty table.
            CheckReplyList = "False"
            WriteToLogFile("If no match in the ReplyList")
        End Using
    End Function
End Module
