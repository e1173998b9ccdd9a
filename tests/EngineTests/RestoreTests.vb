''' <summary>
''' Restores from a local medium through StartRestore, either through Restore or directly when a
''' dialog or an abort has to be reached while the run is going. A file path restores only that
''' file, under its folders relative to the root. "\R\" restores the root's whole tree. An empty
''' destination writes back into each original source root. A missing copy is listed in the
''' not-copied dialog and the run still ends as stopped. An abort right after the start stops the
''' run before all 300 files are written.
''' </summary>
Public Class RestoreTests

    <Fact>
    Public Sub OneFileAndAFolderWithSubfoldersComeBackIntoAGivenFolder()
        Dim engine As BackupEngine = NewEngine()
        Backup(engine)
        Dim one As String = NewFolder()
        Assert.Equal(BackupSystem.ResultClass.Status.stopped, Restore(engine, Latest(engine), "\R\Docs\c.txt", one)._status)
        ' The target holds exactly one file, with its Docs folder kept relative to R.
        Assert.Equal({Path.Combine(one, "Docs", "c.txt")}, Directory.GetFiles(one, "*", SearchOption.AllDirectories))
        Assert.Equal("drei", File.ReadAllText(Path.Combine(one, "Docs", "c.txt")))
        Dim all As String = NewFolder()
        Restore(engine, Latest(engine), "\R\", all)
        AssertSourceTree(all)
    End Sub

    <Fact>
    Public Sub EmptyDestinationWritesIntoEachSourceRoot()
        Dim first As String = NewSource()
        Dim second As String = Path.Combine(NewFolder(), "S")
        WriteFile(Path.Combine(second, "Sub", "s.txt"), "zweite Wurzel")
        ' Two source roots are joined with "|" in SourceFolder.
        Dim engine As BackupEngine = NewEngine(first & "|" & second)
        Backup(engine)
        Directory.Delete(first, True)
        Directory.Delete(second, True)
        ' "\" selects every root, and an empty destination sends each file back to its source
        ' root, which was deleted first, so the files can only come from the medium.
        Restore(engine, Latest(engine), "\", "")
        AssertSourceTree(first)
        Assert.Equal("zweite Wurzel", File.ReadAllText(Path.Combine(second, "Sub", "s.txt")))
    End Sub

    <Fact>
    Public Sub FailedCopiesAreListedInTheDialog()
        Dim engine As BackupEngine = NewEngine()
        Backup(engine)
        Dim copy As String = Path.Combine(VersionFolder(engine, Latest(engine)), "R", "a.txt")
        File.Delete(copy)
        Dim result As New BackupSystem.ResultClass
        engine.DatabaseSystem.StartRestore(Latest(engine), "\R\", NewFolder(), result)
        Dim listed As New List(Of String)
        OnDialog(Sub(dialog)
                     Dim files As ListView = Find(Of ListView)(dialog, "lvFiles")
                     For Each item As ListViewItem In files.Items
                         listed.Add(item.Group.Name & ":" & item.Text)
                     Next
                     ' The dialog's file list and the state of its retry button are read on the
                     ' dialog's own thread before it is closed.
                     listed.Add(Find(Of Button)(dialog, "cmdRetry").Enabled.ToString())
                     dialog.Close()
                 End Sub)
        Assert.Equal(BackupSystem.ResultClass.Status.stopped, WaitFor(result)._status)
        ' One entry for the single missing file, plus the button state.
        Assert.Equal(2, listed.Count)
        Assert.StartsWith("Ignore:" & engine.DatabaseConfiguration.BackupFolder, listed(0))
        Assert.EndsWith("\R\a.txt", listed(0))
        Assert.Equal("False", listed(1))
    End Sub

    <Fact>
    Public Sub AnAbortedRestoreStopsBeforeItsLastFile()
        Dim source As String = Path.Combine(NewFolder(), "R")
        For i As Integer = 1 To 300
            WriteFile(Path.Combine(source, i & ".txt"), i.ToString())
        Next
        Dim engine As BackupEngine = NewEngine(source)
        Backup(engine)
        Dim target As String = NewFolder()
        Dim result As New BackupSystem.ResultClass
        engine.DatabaseSystem.StartRestore(Latest(engine), "\R\", target, result)
        engine.DatabaseSystem.AbortRestoreBackup()
        Assert.Equal(BackupSystem.ResultClass.Status.stopped, WaitFor(result)._status)
        ' The range asks only that at least one of the 300 files is not there; zero is allowed if
        ' the abort lands before the first copy.
        Assert.InRange(Directory.GetFiles(target).Length, 0, 299)
    End Sub

End Class
