' Stand-in for the Jet OLE DB provider, which Mono does not have. Compiled into the service when it is
' not built on Windows. It holds only what the service calls and hands on to Mono.Data.Sqlite, so the
' Data Source of the connection string (Batch.mdb) is an SQLite file made from src/Batch.sql.
' The Jet database password of the connection string is not used: SQLite files have none. Jet compares
' Yes/No columns with 'True' and 'False'; here those literals become 1 and 0.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Friend Connection As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Dim dataSource As String = ""
            For Each part As String In connectionString.Split(";"c)
                If part.Trim().StartsWith("Data Source=", StringComparison.OrdinalIgnoreCase) Then
                    dataSource = part.Trim().Substring("Data Source=".Length).Replace("\"c, IO.Path.DirectorySeparatorChar)
                End If
            Next
            Connection = New SqliteConnection("Data Source=" & dataSource & ";FailIfMissing=True")
        End Sub

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Close()
            Connection.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Connection.Dispose()
        End Sub
    End Class

    Public Class OleDbDataAdapter

        Public ReadOnly SelectCommand As SqliteCommand

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            selectCommandText = Text.RegularExpressions.Regex.Replace(selectCommandText, "=\s*'True'", "= 1")
            selectCommandText = Text.RegularExpressions.Regex.Replace(selectCommandText, "=\s*'False'", "= 0")
            SelectCommand = New SqliteCommand(selectCommandText, selectConnection.Connection)
        End Sub

        ''' <summary>The command is done after it; SQLite lets go of the file on Close only once its statements are.</summary>
        Public Function Fill(ByVal dataSet As DataSet) As Integer
            Fill = New SqliteDataAdapter(SelectCommand).Fill(dataSet)
            SelectCommand.Dispose()
        End Function
    End Class

End Namespace
