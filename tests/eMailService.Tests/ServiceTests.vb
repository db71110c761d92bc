Imports System.Reflection
Imports System.Timers

''' <summary>The service itself: start, timer, Batch.mdb profiles, log, clean-up, index file and file names.</summary>
Public Class ServiceTests

    Public Sub New()
        NewWorkingFolder()
    End Sub

    ''' <summary>
    ''' These service methods are non-public instance methods, so they are reached by reflection. An
    ''' unknown name makes GetMethod return Nothing, and the call then throws
    ''' NullReferenceException.
    ''' </summary>
    Private Shared Sub Invoke(ByVal service As Service1, ByVal name As String, ByVal ParamArray args() As Object)
        GetType(Service1).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(service, args)
    End Sub

    <Fact>
    Public Sub StartSetsTheTimerAndStopIsLogged()
        eMailSyncTime = 1234
        Dim service = NewService()
        ' OnStart takes the service arguments, here an empty array.
        Invoke(service, "OnStart", New Object() {New String() {}})
        Invoke(service, "OnStop")
        Assert.True(service.Timer1.Enabled)
        ' Switched off after the check so the timer cannot fire during later tests.
        service.Timer1.Enabled = False
        Assert.Equal(1234, service.Timer1.Interval)
        Assert.Contains("email service is started", Log())
        Assert.Contains("Timer is enabled and set to 1234", Log())
        Assert.Contains("email service is stopped", Log())
    End Sub

    <Theory>
    <InlineData("1", True, True)>
    <InlineData("1", False, False)>
    <InlineData("0", False, True)>
    Public Sub TimerTickDownloadsOnlyInsideTheImportWindow(ByVal between As String, ByVal inside As Boolean, ByVal downloads As Boolean)
        ImportBetweenEmail = between
        ' Inside: the whole day. Outside: an hour that ends before Now or starts after it, at any hour.
        ImportBetweenStartEmail = If(inside, Today, Today.AddHours(If(Now.Hour >= 12, 1, 13)))
        ' Inside the window: from midnight today to one tick before tomorrow.
        ImportBetweenEndEmail = If(inside, Today.AddDays(1).AddTicks(-1), ImportBetweenStartEmail.AddHours(1))
        ' Timer1_Elapsed takes a sender and event arguments, both Nothing here.
        Invoke(NewService(), "Timer1_Elapsed", Nothing, Nothing)
        Assert.Equal(downloads, Log().Contains("Try open batch.mdb"))
        Assert.Equal(Not downloads, Log().Contains("do NOT import"))
    End Sub

    <Fact>
    Public Sub StartDownloadSkipsDisabledProfilesAndHandsOnByServerType()
        ' The disabled profile is skipped. Each of the others should log the start line of its
        ' server type; "imap" gets the default IMAP type.
        AddProfile("ProfileName", "off", "Enabled", False)
        AddProfile("ProfileName", "pop", "SRVtype", "POP3", "Port", 10110)
        AddProfile("ProfileName", "imap")
        AddProfile("ProfileName", "ews", "SRVtype", "EWS")
        Run()
        Assert.Contains("email profile is disabled, not imported", Log())
        Assert.Contains("Try POP3 download", Log())
        Assert.Contains("Try downloading iMAP mail", Log())
        Assert.Contains("Start EWS download from profile ews", Log())
    End Sub

    <Fact>
    Public Sub ATickDuringARunDoesNotStartAnother()
        ' Port 0 lets the system pick a free port. The listener accepts one connection but never
        ' speaks, so the first run hangs in its POP3 login.
        Dim server As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        server.Start()
        AddProfile("SRVtype", "POP3", "Port", CType(server.LocalEndpoint, Net.IPEndPoint).Port)
        Dim first As New Threading.Thread(AddressOf Run)
        first.Start()
        Using client = server.AcceptTcpClient()
            server.Stop()
            ' This run starts while the first is still blocked, so it must refuse to start.
            ' Disposing the client then closes the socket, which lets the first run end so Join
            ' returns.
            Run()
        End Using
        first.Join()
        Assert.Contains("CheckStartOK = 0, do NOT start downloading email", Log())
    End Sub

    <Fact>
    Public Sub AcceptSelfSignedTakesNoCertificateForAnotherHostName()
        ' The certificate comes with both a chain error and a name mismatch, and
        ' ValidateCertificate must leave IsValid false.
        Dim e As New Limilabs.Client.ServerCertificateValidateEventArgs With {.Certificate = New Security.Cryptography.X509Certificates.X509Certificate(StubRun & "/selfsigned.pem"),
            .SslPolicyErrors = Net.Security.SslPolicyErrors.RemoteCertificateChainErrors Or Net.Security.SslPolicyErrors.RemoteCertificateNameMismatch}
        Invoke(NewService(), "ValidateCertificate", Nothing, e)
        Assert.False(e.IsValid)
    End Sub

    <Fact>
    Public Sub StartDownloadOpensAPasswordProtectedBatchMdb()
        Microsoft.Win32.Registry.SetValue(RegistryKey, "UseMDBPassword", "1")
        ' The password is stored as Base64 of its UTF-8 bytes. NewWorkingFolder sets
        ' UseMDBPassword back to "0".
        Microsoft.Win32.Registry.SetValue(RegistryKey, "MDBPassword", Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("mdb")))
        AddProfile("Enabled", False)
        Run()
        Assert.Contains("Use password protected Access Database", Log())
        Assert.Contains("email profile is disabled", Log())
    End Sub

    <Fact>
    Public Sub AMissingBatchMdbIsLoggedAndTheNextTickRunsAgain()
        ' Without Batch.mdb the first run logs an error. Opening a SQLite connection creates the
        ' missing file, so Sql can rebuild the tables for the second run.
        IO.File.Delete(Path.Combine(Folder, "Batch.mdb"))
        Run()
        Assert.Contains("ERROR: ", Log())
        Sql(IO.File.ReadAllText(Path.Combine(Data, "Batch.sql")))
        AddProfile("Enabled", False)
        Run()
        Assert.Contains("email profile is disabled", Log())
    End Sub

    <Fact>
    Public Sub LogGoesToWorkingFolderLogsOnlyWhenLoggingToFileIsOn()
        WriteToLogFile("first line")
        LoggingToFile = "0"
        WriteToLogFile("second line")
        ' LogPath starts empty in setup and is filled in by the first write, with backslashes.
        Assert.Equal(Folder & "\Logs\", LogPath)
        Assert.Contains("first line", Log())
        Assert.DoesNotContain("second line", Log())
    End Sub

    <Fact>
    Public Sub DeleteOldFilesRemovesOnlyBackupsOlderThanTheSetting()
        Directory.CreateDirectory(Folder & "/backup/p")
        ' One file is 31 days old and one 30 days old in a profile sub-folder; a third, 40 days
        ' old, sits directly in the backup folder through "../".
        For Each pair In {("old.eml", -31), ("new.eml", -30), ("../root.eml", -40)}
            IO.File.WriteAllText(Folder & "/backup/p/" & pair.Item1, "x")
            IO.File.SetLastWriteTime(Folder & "/backup/p/" & pair.Item1, Now.AddDays(pair.Item2))
        Next
        ' Setup leaves BackUpeMailDeleteAfter at "0", so nothing is deleted: 2 + 1 = 3 files.
        DeleteOldFiles()
        Assert.Equal(3, Files("backup/p").Length + Files("backup").Length)
        BackUpeMailDeleteAfter = "30"
        DeleteOldFiles()
        ' At 30 days only the 31-day file goes. The file directly in the backup folder stays even
        ' at 40 days.
        Assert.Equal({"new.eml"}, Files("backup/p"))
        Assert.Equal({"root.eml"}, Files("backup"))
    End Sub

    <Fact>
    Public Sub CreateMailIndexFileWritesTheMailBesideTheSavedFile()
        OutgoingSMTPtoAddress = "john@example.com" : OutgoingSMTPsubject = "Invoice" : OutgoingSMTPbody = "Body"
        ' MailIndex is "0" from setup, so no index file is written.
        CreateMailIndexFile(Folder & "/out/a.pdf")
        Assert.Empty(Files("out"))
        MailIndex = "1"
        CreateMailIndexFile(Folder & "/out/a.pdf")
        ' The index file sits beside a.pdf with a .txt extension and holds the local part, domain,
        ' full address, subject and body, comma-separated; a.pdf itself need not exist.
        Assert.Equal("john,example.com,john@example.com,Invoice,Body", IO.File.ReadAllText(Folder & "/out/a.txt"))
    End Sub

    <Theory>
    <InlineData("{All After @}", "example.com_")>
    <InlineData("{All Before @}", "john.doe_")>
    <InlineData("{Email Subject}", "Scan 1_2_")>
    <InlineData("{Full email address}", "john.doe@example.com_")>
    <InlineData("{All Before @}#{All After @}", "john.doe_example.com_")>
    <InlineData("", "")>
    Public Sub MyGuidFormsTheNameFromTheFileNameSetting(ByVal pattern As String, ByVal prefix As String)
        ' Each placeholder becomes text followed by "_"; "#" joins two placeholders. The "/" in
        ' the subject becomes DelChar "_", so "Scan 1/2" gives "Scan 1_2_". An empty pattern gives
        ' no prefix.
        emailFileName = pattern
        OutgoingSMTPtoAddress = "john.doe@example.com" : OutgoingSMTPsubject = "Scan 1/2"
        Dim name As String = UniqueGUID.myGUID()
        ' After the prefix come the current minute and five hex characters.
        Assert.Matches("^" & Text.RegularExpressions.Regex.Escape(prefix) & Now.Minute & "[0-9a-f]{5}$", name)
    End Sub

End Class
