''' <summary>
''' Covers deleting a version and the check and edit runs on a local medium, each test on its own
''' engine from NewEngine. Deleting the middle of three versions removes its own copy of b.txt and
''' its file links, while versions 1 and 3 still restore in full. The catalogue keeps the deleted
''' version's row with a changed status. Check reports a missing copy with code 1 and a changed copy
''' with code 2, each under the full medium path. Check and edit both end as failed once the medium
''' folder is gone.
''' </summary>
Public Class MaintenanceTests

    <Fact>
    Public Sub DeletingTheMiddleVersionKeepsWhatOthersLink()
        Dim engine As BackupEngine = NewEngine()
        Dim source As String = engine.DatabaseConfiguration.SourceFolder
        Backup(engine)
        File.WriteAllText(Path.Combine(source, "b.txt"), "zwei, zweite Fassung")
        Backup(engine)
        File.WriteAllText(Path.Combine(source, "b.txt"), "zwei, dritte Fassung")
        Backup(engine)
        Dim middle As String = VersionFolder(engine, "2")
        Assert.True(File.Exists(Path.Combine(middle, "R", "b.txt")))

        Dim result As New BackupSystem.ResultClass
        engine.DatabaseSystem.StartDelete("2", result)
        Assert.Equal(BackupSystem.ResultClass.Status.stopped, WaitFor(result)._status)
        Assert.False(File.Exists(Path.Combine(middle, "R", "b.txt")))
        Assert.Equal({"3", "1"}, engine.DatabaseSystem.GetVersions().Select(Function(v) v.vId).ToArray())
        ' The version row stays with status 1, while GetVersions above no longer lists it.
        Assert.Equal(1L, engine.ExecuteScalar("SELECT versionStatus FROM versiontable WHERE versionID = 2"))
        Assert.Equal(0L, engine.ExecuteScalar("SELECT COUNT(*) FROM filelink WHERE versionID = 2"))
        ' Five rows before the delete (three from version 1 and one b.txt each from versions 2 and
        ' 3) drop to four.
        Assert.Equal(4L, engine.ExecuteScalar("SELECT COUNT(*) FROM fileversiontable"))

        For Each version As String In {"1", "3"}
            Dim target As String = NewFolder()
            Restore(engine, version, "\R\", target)
            Assert.Equal("eins", File.ReadAllText(Path.Combine(target, "a.txt")))
            ' Version 3 gets its own third b.txt and version 1 its first; both share a and Docs/c
            ' from version 1.
            Assert.Equal(If(version = "1", "zwei", "zwei, dritte Fassung"), File.ReadAllText(Path.Combine(target, "b.txt")))
            Assert.Equal("drei", File.ReadAllText(Path.Combine(target, "Docs", "c.txt")))
        Next
    End Sub

    <Fact>
    Public Sub CheckFindsMissingAndChangedCopies()
        Dim engine As BackupEngine = NewEngine()
        Backup(engine)
        Assert.Empty(Check(engine))
        Dim folder As String = VersionFolder(engine, "1")
        File.Delete(Path.Combine(folder, "R", "a.txt"))
        File.AppendAllText(Path.Combine(folder, "R", "Docs", "c.txt"), " und mehr")
        Dim faults() As String = Check(engine).OrderBy(Function(f) f).ToArray()
        Dim prefix As String = engine.DatabaseConfiguration.BackupFolder & "\" & Path.GetFileName(folder) & "\R\"
        Assert.Equal({prefix & "a.txt|1", prefix & "Docs\c.txt|2"}, faults)
    End Sub

    <Fact>
    Public Sub CheckAndEditFailWhenTheMediumIsGone()
        Dim engine As BackupEngine = NewEngine()
        Backup(engine)
        Directory.Delete(engine.DatabaseConfiguration.BackupFolder, True)
        Dim result As New BackupSystem.ResultClass
        engine.DatabaseSystem.StartCheck(New List(Of String), result)
        Assert.Equal(BackupSystem.ResultClass.Status.failed, WaitFor(result)._status)
        result = New BackupSystem.ResultClass
        engine.DatabaseSystem.StartEdit(result)
        Assert.Equal(BackupSystem.ResultClass.Status.failed, WaitFor(result)._status)
    End Sub

End Class
