' Shared steps of the tests: folders and files made for each test, an engine on a new catalogue,
' waiting for a worker thread's ResultClass, and reaching the dialog that a worker thread shows.
Module Helpers

    Public Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "bkt", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Public Sub WriteFile(ByVal fileName As String, ByVal content As String)
        Directory.CreateDirectory(Path.GetDirectoryName(fileName))
        File.WriteAllText(fileName, content)
    End Sub

    ''' <summary>
    ''' A source root R with a.txt, b.txt and Docs/c.txt.
    ''' </summary>
    Public Function NewSource() As String
        Dim root As String = Path.Combine(NewFolder(), "R")
        WriteFile(Path.Combine(root, "a.txt"), "eins")
        WriteFile(Path.Combine(root, "b.txt"), "zwei")
        WriteFile(Path.Combine(root, "Docs", "c.txt"), "drei")
        Return root
    End Function

    ''' <summary>
    ''' The tree of NewSource, with its content, stands in the folder.
    ''' </summary>
    Public Sub AssertSourceTree(ByVal folder As String)
        Assert.Equal("eins", File.ReadAllText(Path.Combine(folder, "a.txt")))
        Assert.Equal("zwei", File.ReadAllText(Path.Combine(folder, "b.txt")))
        Assert.Equal("drei", File.ReadAllText(Path.Combine(folder, "Docs", "c.txt")))
    End Sub

    Public Function NewEngine(Optional ByVal source As String = Nothing) As BackupEngine
        Dim engine As New BackupEngine(Path.Combine(NewFolder(), "catalogue.db"), True)
        engine.DatabaseConfiguration.SourceFolder = If(source, NewSource())
        engine.DatabaseConfiguration.BackupFolder = Path.Combine(NewFolder(), "medium")
        Return engine
    End Function

    Public Function WaitFor(ByVal result As BackupSystem.ResultClass) As BackupSystem.ResultClass
        Dim limit As Date = Now.AddSeconds(60)
        Do While (result._status = BackupSystem.ResultClass.Status.notstarted OrElse result._status = BackupSystem.ResultClass.Status.running) AndAlso Now < limit
            Thread.Sleep(50)
        Loop
        Return result
    End Function

    ''' <summary>
    ''' A version is named by its second, so each backup starts in a second of its own.
    ''' </summary>
    Public Function Backup(ByVal engine As BackupEngine, Optional ByVal fullBackup As Boolean = False, Optional ByVal title As String = "Titel") As BackupSystem.ResultClass
        Dim second As Integer = Now.Second
        Do While Now.Second = second
            Thread.Sleep(20)
        Loop
        Dim result As New BackupSystem.ResultClass
        engine.DatabaseSystem.StartBackup(title, "Beschreibung " & title, result, fullBackup)
        Return WaitFor(result)
    End Function

    Public Function Restore(ByVal engine As BackupEngine, ByVal version As String, ByVal file As String, ByVal destination As String) As BackupSystem.ResultClass
        Dim result As New BackupSystem.ResultClass
        engine.DatabaseSystem.StartRestore(version, file, destination, result)
        Return WaitFor(result)
    End Function

    ''' <summary>
    ''' Runs StartCheck to its end and gives its fault list.
    ''' </summary>
    Public Function Check(ByVal engine As BackupEngine) As List(Of String)
        Dim faults As New List(Of String)
        Dim result As New BackupSystem.ResultClass
        engine.DatabaseSystem.StartCheck(faults, result)
        Assert.Equal(BackupSystem.ResultClass.Status.stopped, WaitFor(result)._status)
        Return faults
    End Function

    Public Function Latest(ByVal engine As BackupEngine) As String
        Return engine.DatabaseSystem.GetLatestBackup().vId
    End Function

    Public Function VersionDate(ByVal engine As BackupEngine, ByVal version As String) As String
        Return engine.ExecuteScalar("SELECT versionDate FROM versiontable WHERE versionID = " & version).ToString()
    End Function

    Public Function VersionFolder(ByVal engine As BackupEngine, ByVal version As String) As String
        Return Path.Combine(engine.DatabaseConfiguration.BackupFolder, VersionDate(engine, version))
    End Function

    Public Function FileTypes(ByVal engine As BackupEngine) As String
        Dim types As New List(Of String)
        Dim reader As BackupEngine.ExecuteReaderResult = engine.ExecuteReader("SELECT fileType FROM fileversiontable ORDER BY fileversionID")
        While reader.sqlDataReader.Read()
            types.Add(reader.sqlDataReader(0).ToString())
        End While
        reader.sqlConnection.Close()
        Return String.Join(",", types)
    End Function

    ''' <summary>
    ''' Waits for the dialog a worker thread shows and runs the step on that dialog's thread.
    ''' </summary>
    Public Sub OnDialog(ByVal action As Action(Of frmFileNotCopied))
        Dim limit As Date = Now.AddSeconds(60)
        Do While Now < limit
            For Each openForm As Form In Application.OpenForms
                Dim dialog As frmFileNotCopied = TryCast(openForm, frmFileNotCopied)
                If dialog IsNot Nothing AndAlso dialog.Visible Then
                    dialog.Invoke(action, dialog)
                    Do While dialog.Visible AndAlso Now < limit
                        Thread.Sleep(50)
                    Loop
                    Return
                End If
            Next
            Thread.Sleep(50)
        Loop
        Throw New TimeoutException("Kein Dialog")
    End Sub

    Public Function Find(Of T As Control)(ByVal form As Form, ByVal name As String) As T
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

End Module
