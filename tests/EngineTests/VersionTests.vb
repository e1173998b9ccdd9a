''' <summary>
''' Tests the catalogue queries over versions, mostly on ThreeVersions, which backs up one source
''' three times with titles passed through Backup. GetVersions lists the newest version first and
''' GetVersions(False) the oldest first; the latest and oldest versions carry the title and
''' description that Backup passed. The search methods step forward or back from a version to the
''' nearest one that holds a matching file or a folder with files, and give "-1" when none does.
''' getFileNameFromDrive and GetFileFromDevice give a file's path on the medium, or an empty string,
''' and a zipped copy is unpacked into the temp folder.
''' </summary>
Public Class VersionTests

    ''' <summary>
    ''' Version 1 holds a, b and Docs/c; version 2 has a changed and c gone; version 3 adds
    ''' Docs/neu.txt.
    ''' </summary>
    Private Function ThreeVersions(ByRef ids() As String) As BackupEngine
        Dim engine As BackupEngine = NewEngine()
        Dim source As String = engine.DatabaseConfiguration.SourceFolder
        Backup(engine, title:="Erste")
        File.WriteAllText(Path.Combine(source, "a.txt"), "eins neu")
        File.Delete(Path.Combine(source, "Docs", "c.txt"))
        Backup(engine, title:="Zweite")
        WriteFile(Path.Combine(source, "Docs", "neu.txt"), "neu")
        Backup(engine, title:="Dritte")
        ' GetVersions(False) gives the ids in ascending order, for tests that need them.
        ids = engine.DatabaseSystem.GetVersions(False).Select(Function(v) v.vId).ToArray()
        Return engine
    End Function

    <Fact>
    Public Sub VersionsAreListedWithTheirDetails()
        Dim ids() As String = Nothing
        Dim engine As BackupEngine = ThreeVersions(ids)
        Dim versions As List(Of BackupSystem.VersionDetails) = engine.DatabaseSystem.GetVersions()
        Assert.Equal({"3", "2", "1"}, versions.Select(Function(v) v.vId).ToArray())
        Assert.Equal({"1", "2", "3"}, ids)
        Dim latest As BackupSystem.VersionDetails = engine.DatabaseSystem.GetLatestBackup()
        Dim oldest As BackupSystem.VersionDetails = engine.DatabaseSystem.GetOldestBackup()
        Assert.Equal({"3", "Dritte", "Beschreibung Dritte"}, {latest.vId, latest.vTitle, latest.vDescription})
        Assert.Equal({"1", "Erste", "Beschreibung Erste"}, {oldest.vId, oldest.vTitle, oldest.vDescription})
        Dim stored As String = engine.ExecuteScalar("SELECT versionDate FROM versiontable WHERE versionID = 3").ToString()
        ' versionDate is stored as text in this pattern, and vDate is the same moment parsed.
        Assert.Equal(Date.ParseExact(stored, "dd-MM-yyyy HH-mm-ss", Nothing), latest.vDate)
        Assert.True(oldest.vDate < latest.vDate)

        Assert.False(engine.DatabaseSystem.GetStable("2"))
        engine.DatabaseSystem.SetStable("2")
        Assert.True(engine.DatabaseSystem.GetStable("2"))
        ' In the newest-first list, index 1 is version 2.
        Assert.True(engine.DatabaseSystem.GetVersions()(1).vStable)
        engine.DatabaseSystem.SetStable("2", False)
        Assert.False(engine.DatabaseSystem.GetStable("2"))
    End Sub

    <Fact>
    Public Sub FoldersAndFilesOfAVersionAreListed()
        Dim ids() As String = Nothing
        Dim engine As BackupEngine = ThreeVersions(ids)
        ' Folder names come back relative, without a leading backslash, and are sorted because the
        ' order is not fixed.
        Assert.Equal({"R", "R\Docs"}, engine.DatabaseSystem.GetFolderList("1").OrderBy(Function(f) f).ToArray())
        Dim rows As List(Of BackupSystem.FileTableRow) = engine.DatabaseSystem.GetFileList("2", "R")
        Assert.Equal({"a.txt", "b.txt"}, rows.Select(Function(r) r.fileName).ToArray())
        ' a.txt changed in version 2, so its row carries version 2's date; b.txt never changed, so
        ' its row is dated version 1.
        Assert.Equal(engine.DatabaseSystem.GetVersions()(1).vDate, CDate(rows(0).fileVersionDate))
        Assert.Equal(engine.DatabaseSystem.GetOldestBackup().vDate, CDate(rows(1).fileVersionDate))
        ' The size is the byte count of "eins neu": 8.
        Assert.Equal("8", rows(0).fileSize)
    End Sub

    <Fact>
    Public Sub VersionsWithAFileOrAFolderAreFoundBackAndForth()
        Dim ids() As String = Nothing
        Dim engine As BackupEngine = ThreeVersions(ids)
        Dim system As BackupSystem = engine.DatabaseSystem
        ' The part "c.tx" matches c.txt; stepping back from version 3 skips version 2, where c.txt
        ' was deleted, and lands on version 1.
        Assert.Equal("1", system.getBackVersionWhereFile("3", "c.tx"))
        ' No version after 1 holds c.txt again, so the result is "-1".
        Assert.Equal("-1", system.getNextVersionWhereFile("1", "c.txt"))
        Assert.Equal("3", system.getNextVersionWhereFile("1", "neu"))
        ' a.txt is in every version, so the nearest one before 3 is 2.
        Assert.Equal("2", system.getBackVersionWhereFile("3", "a.txt"))
        ' Version 2's Docs folder has no files, so the next version with files there is 3.
        Assert.Equal("3", system.getNextVersionWhereFilesInFolder("1", "R\Docs"))
        ' The folder may be given with leading and trailing backslashes.
        Assert.Equal("1", system.getBackVersionWhereFilesInFolder("3", "\R\Docs\"))
        Assert.Equal("-1", system.getBackVersionWhereFilesInFolder("1", "R\Docs"))
    End Sub

    <Fact>
    Public Sub OneFileIsFoundOnTheMedium()
        Dim engine As BackupEngine = NewEngine()
        Backup(engine)
        Dim system As BackupSystem = engine.DatabaseSystem
        ' The version is accepted as a string here and as an integer below.
        Assert.Equal("zwei", File.ReadAllText(system.getFileNameFromDrive("1", "b.txt", "\R\")))
        Dim isTemp As Boolean = False
        Assert.Equal("drei", File.ReadAllText(system.getFileNameFromDrive(1, "c.txt", "\R\Docs\", isTemp)))
        ' A plain copy is given straight from the medium, so isTemp stays False.
        Assert.False(isTemp)
        Assert.Equal("", system.getFileNameFromDrive(1, "fehlt.txt", "\R\"))
        Assert.Equal("eins", File.ReadAllText(system.GetFileFromDevice("1", "a.txt", "\R\")))
        Assert.Equal("", system.GetFileFromDevice("1", "fehlt.txt", "\R\"))
    End Sub

    <Fact>
    Public Sub ZippedFileIsGivenOutThroughTheTempFolder()
        Dim engine As BackupEngine = NewEngine()
        engine.DatabaseConfiguration.Compression = "1"
        ' A GUID name keeps the unpacked file in the shared temp folder from clashing with other
        ' tests.
        Dim name As String = Guid.NewGuid().ToString("N") & ".txt"
        Dim source As String = Path.Combine(engine.DatabaseConfiguration.SourceFolder, name)
        WriteFile(source, "Fassung 1")
        Backup(engine)
        File.WriteAllText(source, "Fassung 2")
        Backup(engine)
        Dim isTemp As Boolean = False
        Dim given As String = engine.DatabaseSystem.getFileNameFromDrive(1, name, "\R\", isTemp)
        Assert.True(isTemp)
        ' The zipped copy is unpacked to the temp folder under the file's own name.
        Assert.Equal(Path.Combine(Path.GetTempPath(), name), given)
        Assert.Equal("Fassung 1", File.ReadAllText(given))
        ' Version 2 has its own zipped copy, so its content differs from version 1's.
        Assert.Equal("Fassung 2", File.ReadAllText(engine.DatabaseSystem.getFileNameFromDrive(2, name, "\R\")))
        Assert.Equal("Fassung 1", File.ReadAllText(engine.DatabaseSystem.GetFileFromDevice("1", name, "\R\")))
    End Sub

End Class
