''' <summary>
''' Debian's pyftpdlib on 127.0.0.1 and a free port, serving a new folder, for the FTP tests.
''' </summary>
Public Class FtpServer
    Implements IDisposable

    ''' <summary>
    ''' Each fixture gets its own new local folder, and the FTP server serves it as its root.
    ''' </summary>
    Public ReadOnly Root As String = NewFolder()
    ''' <summary>
    ''' A port picked free on loopback in the constructor, shared by the server process and every
    ''' engine made here.
    ''' </summary>
    Public ReadOnly Port As Integer
    Private ReadOnly _server As Process

    Public Sub New()
        ' Binding port 0 lets the system choose a free port; the listener is stopped again so the
        ' server process can bind the same port.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        ' The server runs as a Python module with write access and one login, with Root as its
        ' root folder; that login is the one NewFtpEngine sets.
        Dim info As New ProcessStartInfo("/usr/bin/python3", String.Format("-m pyftpdlib -i 127.0.0.1 -p {0} -w -d ""{1}"" -u backup -P geheim", Port, Root))
        info.UseShellExecute = False
        info.RedirectStandardError = True
        _server = Process.Start(info)
        ' Standard error is redirected and read asynchronously with no handler, so the server's
        ' log output is drained and never fills the pipe.
        _server.BeginErrorReadLine()
        ' The constructor returns only once the server accepts connections, and it waits 20
        ' seconds at most.
        Dim limit As Date = Now.AddSeconds(20)
        Do
            Try
                ' A successful connect proves the server is listening; leaving the loop from
                ' inside Using still closes the probe client.
                Using client As New Net.Sockets.TcpClient("127.0.0.1", Port)
                    Exit Do
                End Using
            Catch ex As Net.Sockets.SocketException
                ' Once the limit has passed, the last SocketException is rethrown, so a server
                ' that never starts fails the fixture instead of hanging.
                If Now > limit Then Throw
                Thread.Sleep(100)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' An engine whose medium is a new folder on this server.
    ''' </summary>
    Public Function NewFtpEngine() As BackupEngine
        ' NewEngine gives a local source and catalogue; only the medium settings are pointed at
        ' this server.
        Dim engine As BackupEngine = NewEngine()
        ' A GUID folder per engine keeps tests that share this one server from seeing each other's
        ' versions.
        Dim folder As String = Guid.NewGuid().ToString("N")
        ' The folder must exist beforehand, because CheckMedium fails for a missing folder, as the
        ' first test shows.
        Directory.CreateDirectory(Path.Combine(Root, folder))
        engine.DatabaseConfiguration.MediumType = "3"
        engine.DatabaseConfiguration.ftpHost = "127.0.0.1"
        engine.DatabaseConfiguration.ftpPort = Port.ToString()
        engine.DatabaseConfiguration.ftpUser = "backup"
        engine.DatabaseConfiguration.ftpPass = "geheim"
        engine.DatabaseConfiguration.ftpFolder = folder
        engine.DatabaseSystem.SetPassword("Geheim")
        Return engine
    End Function

    ''' <summary>
    ''' Returns the local path of a stored copy inside the served folder as Root, engine folder,
    ''' version date and R, in that order; the version date comes from the catalogue.
    ''' </summary>
    Public Function OnServer(ByVal engine As BackupEngine, ByVal version As String, ByVal name As String) As String
        Return Path.Combine(Root, engine.DatabaseConfiguration.ftpFolder, VersionDate(engine, version), "R", name)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Killing the process ends the server; the served folder is left on disk.
        _server.Kill()
    End Sub

End Class

''' <summary>
''' As an IClassFixture, xUnit creates one FtpServer for all tests in this class, hands it to the
''' constructor, and disposes it after the last test.
''' </summary>
Public Class FtpTests
    Implements IClassFixture(Of FtpServer)

    Private ReadOnly _server As FtpServer

    Public Sub New(ByVal server As FtpServer)
        _server = server
    End Sub

    <Fact>
    Public Sub FtpMediumNeedsItsFolderAndTheRightLogin()
        Dim engine As BackupEngine = _server.NewFtpEngine()
        ' The right login and an existing folder pass; each later step breaks only one of the two.
        Assert.True(engine.DatabaseSystem.CheckMedium(""))
        engine.DatabaseConfiguration.ftpPass = "falsch"
        Assert.False(engine.DatabaseSystem.CheckMedium(""))
        ' The password is restored first, so the last failure can only come from the missing
        ' folder.
        engine.DatabaseConfiguration.ftpPass = "geheim"
        engine.DatabaseConfiguration.ftpFolder = "fehlt"
        Assert.False(engine.DatabaseSystem.CheckMedium(""))
    End Sub

    ''' <summary>
    ''' Each row gives the compression and encryption flags, the file type expected for all three
    ''' files, and the name under which a.txt is stored in version 1.
    ''' </summary>
    <Theory>
    <InlineData("", "", "3", "a.txt")>
    <InlineData("1", "", "4", "a.txt.zip")>
    <InlineData("", "1", "5", "a.txt.enc")>
    Public Sub BackupOfEachTypeRestoresFromTheServer(ByVal compression As String, ByVal encrypt As String, ByVal type As String, ByVal stored As String)
        Dim engine As BackupEngine = _server.NewFtpEngine()
        engine.DatabaseConfiguration.Compression = compression
        engine.DatabaseConfiguration.Encrypt = encrypt
        Assert.Equal(BackupSystem.ResultClass.Status.stopped, Backup(engine)._status)
        ' Every file is new in the first backup, so all three rows carry the same type.
        Assert.Equal(String.Join(",", {type, type, type}), FileTypes(engine))
        Assert.True(File.Exists(_server.OnServer(engine, "1", stored)))
        ' The catalogue file is uploaded into the engine's FTP folder, next to the version
        ' folders.
        Assert.True(File.Exists(Path.Combine(_server.Root, engine.DatabaseConfiguration.ftpFolder, "catalogue.db")))
        Assert.Equal("0", engine.DatabaseConfiguration.FreeSpace)
        If encrypt = "1" Then
            ' A restore with the wrong password fails and leaves nothing that stops the next one.
            engine.DatabaseSystem.SetPassword("Falsch")
            Dim wrong As New BackupSystem.ResultClass
            engine.DatabaseSystem.StartRestore("1", "\R\", NewFolder(), wrong)
            ' The failed copies open the not-copied dialog; closing it lets the restore thread
            ' end, so WaitFor sees a final status.
            OnDialog(Sub(dialog) dialog.Close())
            WaitFor(wrong)
            engine.DatabaseSystem.SetPassword("Geheim")
        End If
        Dim target As String = NewFolder()
        ' "\R\" restores the whole source root R into the target folder.
        Assert.Equal(BackupSystem.ResultClass.Status.stopped, Restore(engine, "1", "\R\", target)._status)
        AssertSourceTree(target)
    End Sub

    ''' <summary>
    ''' Check lists a copy once for each version that links it.
    ''' </summary>
    Private Function CheckOnce(ByVal engine As BackupEngine) As String()
        ' Distinct drops the repeated entries, and sorting gives a fixed order for the array
        ' comparisons.
        Return Check(engine).Distinct().OrderBy(Function(f) f).ToArray()
    End Function

    <Fact>
    Public Sub CheckEditAndDeleteWorkOnTheServer()
        ' Version 1 plain, version 2 with b zipped, version 3 with Docs/c encrypted.
        Dim engine As BackupEngine = _server.NewFtpEngine()
        Dim source As String = engine.DatabaseConfiguration.SourceFolder
        Backup(engine)
        engine.DatabaseConfiguration.Compression = "1"
        File.WriteAllText(Path.Combine(source, "b.txt"), "zwei neu")
        Backup(engine)
        engine.DatabaseConfiguration.Compression = ""
        engine.DatabaseConfiguration.Encrypt = "1"
        File.WriteAllText(Path.Combine(source, "Docs", "c.txt"), "drei neu")
        Backup(engine)
        ' Only changed files get new rows: version 1 has three plain copies, version 2 a zipped b,
        ' and version 3 an encrypted Docs/c.
        Assert.Equal("3,3,3,4,5", FileTypes(engine))

        ' Fault entries use the local BackupFolder as their prefix even though the copies sit on
        ' the server.
        Dim medium As String = engine.DatabaseConfiguration.BackupFolder & "\"
        Dim notCheckable() As String = {medium & VersionDate(engine, "2") & "\R\b.txt|3", medium & VersionDate(engine, "3") & "\R\Docs\c.txt|3"}
        ' The zipped and encrypted copies are reported with code 3, while the untouched plain
        ' copies raise no fault.
        Assert.Equal(notCheckable, CheckOnce(engine))
        ' Changing a plain copy on the server adds a code 2 entry, which starts with "\" and the
        ' version date rather than the medium path.
        File.WriteAllText(_server.OnServer(engine, "1", "a.txt"), "ein")
        Assert.Equal(notCheckable.Concat({"\" & VersionDate(engine, "1") & "\R\a.txt|2"}).ToArray(), CheckOnce(engine))

        ' A folder in the way makes the upload of the plain copy fail: the encrypted one stays.
        Dim inTheWay As String = _server.OnServer(engine, "3", Path.Combine("Docs", "c.txt"))
        ' A folder at the plain copy's path blocks the upload of the decrypted c.txt.
        Directory.CreateDirectory(inTheWay)
        Dim result As New BackupSystem.ResultClass
        engine.DatabaseSystem.StartEdit(result)
        Assert.Equal(BackupSystem.ResultClass.Status.failed, WaitFor(result)._status)
        ' After the failed edit, the catalogue types and the encrypted copy on the server are both
        ' as they were.
        Assert.Equal("3,3,3,4,5", FileTypes(engine))
        Assert.True(File.Exists(inTheWay & ".enc"))
        Directory.Delete(inTheWay)

        result = New BackupSystem.ResultClass
        engine.DatabaseSystem.StartEdit(result)
        Assert.Equal(BackupSystem.ResultClass.Status.stopped, WaitFor(result)._status)
        ' Only the fifth row changes, from encrypted to plain; the zipped b of version 2 keeps
        ' type 4.
        Assert.Equal("3,3,3,4,3", FileTypes(engine))
        Assert.Equal("drei neu", File.ReadAllText(_server.OnServer(engine, "3", Path.Combine("Docs", "c.txt"))))
        Assert.False(File.Exists(_server.OnServer(engine, "3", Path.Combine("Docs", "c.txt.enc"))))

        result = New BackupSystem.ResultClass
        ' Version 3's folder holds only Docs/c.txt, since a and b are linked to older copies.
        engine.DatabaseSystem.StartDelete("3", result)
        WaitFor(result)
        Assert.False(Directory.Exists(_server.OnServer(engine, "3", "Docs")))
        ' The zipped b.txt of version 2 stays, because deleting version 3 removes only that
        ' version's own copies.
        Assert.True(File.Exists(_server.OnServer(engine, "2", "b.txt.zip")))
        Assert.Equal({"2", "1"}, engine.DatabaseSystem.GetVersions().Select(Function(v) v.vId).ToArray())
    End Sub

End Class
