''' <summary>
''' Runs whole backups and restores against temporary source and backup folders, then checks what
''' reached the disk and the catalogue. Each test builds its own engine and starts a job with a new
''' ResultClass. When the job hits a problem it shows a dialog, which the test answers through
''' OnDialog before waiting. A job ends as stopped or failed: error 1 means the medium could not be
''' made and error 2 means the job was aborted. In both failure cases no version is recorded.
''' </summary>
Public Class BackupTests

    <Fact>
    Public Sub FirstBackupCopiesTheTreeAndTheCatalogue()
        Dim engine As BackupEngine = NewEngine()
        Dim result As BackupSystem.ResultClass = Backup(engine)
        Assert.Equal(BackupSystem.ResultClass.Status.stopped, result._status)
        Assert.Equal(0, result._error)
        AssertSourceTree(Path.Combine(VersionFolder(engine, Latest(engine)), "R"))
        ' FileTypes joins one type code per stored file. Plain copies give 1 each, compressed
        ' copies 2 and encrypted copies 6, as the other tests show.
        Assert.Equal("1,1,1", FileTypes(engine))
        Assert.True(File.Exists(Path.Combine(engine.DatabaseConfiguration.BackupFolder, "backup.bshdb")))
        Assert.True(CLng(engine.DatabaseConfiguration.FreeSpace) > 0)
    End Sub

    <Fact>
    Public Sub UnchangedFilesAreOnlyLinked()
        Dim engine As BackupEngine = NewEngine()
        Dim source As String = engine.DatabaseConfiguration.SourceFolder
        Backup(engine)
        Dim first As String = Latest(engine)
        ' Only b.txt changes. The new version folder holds just that file, while filelink still
        ' has one row for each of the three files of the version.
        File.WriteAllText(Path.Combine(source, "b.txt"), "zwei geändert")
        Backup(engine)
        Dim second As String = Latest(engine)
        Assert.NotEqual(first, second)
        Dim files() As String = Directory.GetFiles(VersionFolder(engine, second), "*", SearchOption.AllDirectories)
        Assert.Equal({"b.txt"}, files.Select(Function(f) Path.GetFileName(f)).ToArray())
        Assert.Equal(3L, engine.ExecuteScalar("SELECT COUNT(*) FROM filelink WHERE versionID = " & second))

        ' Nothing changed: no version is left.
        Backup(engine)
        Assert.Equal(second, Latest(engine))

        ' A full backup copies all again.
        Backup(engine, True)
        Assert.Equal(3, Directory.GetFiles(VersionFolder(engine, Latest(engine)), "*", SearchOption.AllDirectories).Length)
    End Sub

    <Fact>
    Public Sub CompressedBackupStoresZipsThatRestore()
        Dim engine As BackupEngine = NewEngine()
        ' With compression on, each copy is stored as its name plus ".zip" in the same folder
        ' tree.
        engine.DatabaseConfiguration.Compression = "1"
        Backup(engine)
        Assert.Equal("2,2,2", FileTypes(engine))
        Assert.True(File.Exists(Path.Combine(VersionFolder(engine, Latest(engine)), "R", "Docs", "c.txt.zip")))
        Dim target As String = NewFolder()
        ' "\R\" restores that folder with all it holds. The zips are unpacked, so the target
        ' equals the source tree, and Check then finds nothing.
        Assert.Equal(BackupSystem.ResultClass.Status.stopped, Restore(engine, Latest(engine), "\R\", target)._status)
        AssertSourceTree(target)
        Assert.Empty(Check(engine))

        ' A file that already stands in the target is kept and listed.
        File.WriteAllText(Path.Combine(target, "a.txt"), "neu")
        Dim result As New BackupSystem.ResultClass
        engine.DatabaseSystem.StartRestore(Latest(engine), "\R\a.txt", target, result)
        ' Closing the dialog without a choice still lets the restore end as stopped rather than
        ' failed.
        OnDialog(Sub(dialog) dialog.Close())
        Assert.Equal(BackupSystem.ResultClass.Status.stopped, WaitFor(result)._status)
        Assert.Equal("neu", File.ReadAllText(Path.Combine(target, "a.txt")))
    End Sub

    <Fact>
    Public Sub ExcludedFoldersTypesAndSizesAreLeftOut()
        Dim source As String = NewSource()
        WriteFile(Path.Combine(source, "Temp", "t.txt"), "temp")
        WriteFile(Path.Combine(source, "d.TMP"), "tmp")
        ' New Byte(1024 * 1024) has 1,048,577 elements, one byte more than 1 MiB.
        File.WriteAllBytes(Path.Combine(source, "big.bin"), New Byte(1024 * 1024) {})
        Dim engine As BackupEngine = NewEngine(source)
        engine.DatabaseConfiguration.ExcludeFolder = "\R\Temp|Nirgends"
        engine.DatabaseConfiguration.ExcludeFileTypes = "bak|tmp"
        engine.DatabaseConfiguration.ExcludeFileBigger = "1"
        Backup(engine)
        Dim files() As String = Directory.GetFiles(VersionFolder(engine, Latest(engine)), "*", SearchOption.AllDirectories)
        Assert.Equal({"a.txt", "b.txt", "c.txt"}, files.Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
    End Sub

    <Fact>
    Public Sub MediumThatCannotBeMadeFailsWithError1()
        Dim engine As BackupEngine = NewEngine()
        ' A plain file named "datei" stands where a folder would have to be created, so the medium
        ' below it can't be made. Pointing BackupFolder at a path that can be created lets the
        ' next backup succeed.
        Dim blocker As String = Path.Combine(NewFolder(), "datei")
        File.WriteAllText(blocker, "")
        engine.DatabaseConfiguration.BackupFolder = Path.Combine(blocker, "medium")
        Dim result As BackupSystem.ResultClass = Backup(engine)
        Assert.Equal(BackupSystem.ResultClass.Status.failed, result._status)
        Assert.Equal(1, result._error)
        Assert.Empty(engine.DatabaseSystem.GetVersions())
        engine.DatabaseConfiguration.BackupFolder = Path.Combine(NewFolder(), "medium")
        Assert.Equal(BackupSystem.ResultClass.Status.stopped, Backup(engine)._status)
    End Sub

    <Fact>
    Public Sub AbortLeavesNoVersionWithError2()
        Dim engine As BackupEngine = NewEngine()
        Dim result As New BackupSystem.ResultClass
        engine.DatabaseSystem.StartBackup("Titel", "", result)
        ' Aborting right after the start leaves no version and no folder in the backup folder, and
        ' a later backup still runs.
        engine.DatabaseSystem.AbortCreateBackup()
        WaitFor(result)
        Assert.Equal(BackupSystem.ResultClass.Status.failed, result._status)
        Assert.Equal(2, result._error)
        Assert.Empty(engine.DatabaseSystem.GetVersions())
        Assert.Empty(Directory.GetDirectories(engine.DatabaseConfiguration.BackupFolder))
        Assert.Equal(BackupSystem.ResultClass.Status.stopped, Backup(engine)._status)
    End Sub

    <Fact>
    Public Sub EncryptionWithoutPasswordThrows()
        Dim engine As BackupEngine = NewEngine()
        engine.DatabaseConfiguration.Encrypt = "1"
        ' The exception comes straight out of StartBackup, before any job runs: Encrypt is "1" but
        ' no password was set.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() engine.DatabaseSystem.StartBackup("Titel", "", New BackupSystem.ResultClass))
        Assert.Equal("Passwort für Verschlüsselung muss angegeben werden.", ex.Message)
    End Sub

    ''' <summary>
    ''' A Unix socket is listed and exists, but can't be copied.
    ''' </summary>
    Private Sub MakeSocket(ByVal fileName As String)
        ' The python3 call binds an AF_UNIX socket at the path and exits. The socket file stays on
        ' disk.
        Process.Start("python3", "-c ""import socket, sys; socket.socket(socket.AF_UNIX).bind(sys.argv[1])"" """ & fileName & """").WaitForExit()
    End Sub

    <Fact>
    Public Sub CopiesThatFailTwiceAreOfferedForRetry()
        Dim source As String = NewSource()
        Dim fixedLater As String = Path.Combine(source, "x.sock")
        Dim failing As String = Path.Combine(source, "y.sock")
        MakeSocket(fixedLater)
        MakeSocket(failing)
        Dim engine As BackupEngine = NewEngine(source)
        Dim result As New BackupSystem.ResultClass
        engine.DatabaseSystem.StartBackup("Titel", "", result)
        Dim seen As New List(Of String)
        ' In the first dialog, both sockets stand in the Retry group. Ignore moves y.sock to the
        ' Ignore group and Retry moves it back. Then x.sock is replaced by a plain file before
        ' Cancel is pressed.
        OnDialog(Sub(dialog)
                     Dim files As ListView = Find(Of ListView)(dialog, "lvFiles")
                     Dim item As ListViewItem = files.Items.Cast(Of ListViewItem)().First(Function(i) i.Text.EndsWith("y.sock"))
                     seen.Add(files.Items.Count & " " & item.Group.Name)
                     item.Selected = True
                     Find(Of Button)(dialog, "cmdIgnore").PerformClick()
                     seen.Add(item.Group.Name)
                     Find(Of Button)(dialog, "cmdRetry").PerformClick()
                     seen.Add(item.Group.Name)
                     File.Delete(fixedLater)
                     File.WriteAllText(fixedLater, "jetzt da")
                     Find(Of Button)(dialog, "cmdCancel").PerformClick()
                 End Sub)
        ' The second dialog lists only y.sock, because x.sock can now be copied. OK finishes the
        ' backup without y.sock.
        OnDialog(Sub(dialog)
                     Dim files As ListView = Find(Of ListView)(dialog, "lvFiles")
                     seen.Add(files.Items.Count & " " & Path.GetFileName(files.Items(0).Text))
                     Find(Of Button)(dialog, "cmdOK").PerformClick()
                 End Sub)
        Assert.Equal(BackupSystem.ResultClass.Status.stopped, WaitFor(result)._status)
        Assert.Equal({"2 Retry", "Ignore", "Retry", "1 y.sock"}, seen.ToArray())
        Dim folder As String = VersionFolder(engine, Latest(engine))
        Assert.Equal("jetzt da", File.ReadAllText(Path.Combine(folder, "R", "x.sock")))
        Assert.False(File.Exists(Path.Combine(folder, "R", "y.sock")))
    End Sub

End Class
