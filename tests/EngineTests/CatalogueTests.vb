''' <summary>
''' Checks how the catalogue file behaves: how it is created, how it is reopened, and how settings
''' and the password are kept in it. Each test opens its catalogue through BackupEngine. A second
''' engine on the same file shows that values were written to the file and not only held in memory.
''' </summary>
Public Class CatalogueTests

    <Fact>
    Public Sub NewCatalogueHasItsTablesAndOpensAgain()
        Dim file As String = Path.Combine(NewFolder(), "catalogue.db")
        Dim engine As New BackupEngine(file, True)
        ' A new catalogue gets all five tables at once.
        Assert.Equal(5L, engine.ExecuteScalar("SELECT COUNT(*) FROM sqlite_master WHERE type = 'table' AND name IN ('configuration', 'filelink', 'filetable', 'fileversiontable', 'versiontable')"))
        engine.DatabaseConfiguration.MediumType = "1"
        ' Opening without the create flag finds the existing file, and the setting written by the
        ' first engine is there.
        Assert.Equal("1", New BackupEngine(file).DatabaseConfiguration.MediumType)
    End Sub

    <Fact>
    Public Sub MissingCatalogueWithoutCreateNewThrows()
        Dim file As String = Path.Combine(NewFolder(), "missing.db")
        ' Without the create flag, a missing file throws and no file is left behind.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() New BackupEngine(file))
        Assert.Equal("Datenbankdatei existiert nicht.", ex.Message)
        Assert.False(IO.File.Exists(file))
    End Sub

    <Fact>
    Public Sub SettingsAreReadBackByANewEngine()
        Dim file As String = Path.Combine(NewFolder(), "catalogue.db")
        Dim names() As String = {"MediumType", "BackupFolder", "SourceFolder", "ExcludeFolder", "ExcludeFileTypes", "ExcludeFileBigger", "Compression", "Encrypt", "EncryptPassMD5", "FreeSpace", "ftpHost", "ftpPort", "ftpUser", "ftpPass", "ftpFolder"}
        Dim first As New BackupEngine(file, True)
        For Each name As String In names
            ' On a new catalogue every setting reads as "". Each value written next contains a
            ' quote to exercise parameter binding.
            Assert.Equal("", CallByName(first.DatabaseConfiguration, name, CallType.Get))
            CallByName(first.DatabaseConfiguration, name, CallType.Set, name & " = 'it''s'")
        Next
        first.DatabaseConfiguration.Compression = "1"
        Dim second As New BackupEngine(file)
        For Each name As String In names
            Assert.Equal(If(name = "Compression", "1", name & " = 'it''s'"), CallByName(second.DatabaseConfiguration, name, CallType.Get))
        Next
    End Sub

    <Fact>
    Public Sub PasswordIsKeptAndGivenBack()
        Dim engine As BackupEngine = NewEngine()
        Assert.False(engine.DatabaseSystem.hasPassword())
        ' Non-ASCII characters survive the round trip. Setting "" counts as having no password and
        ' gives "" back.
        engine.DatabaseSystem.SetPassword("Geheim äß!")
        Assert.True(engine.DatabaseSystem.hasPassword())
        Assert.Equal("Geheim äß!", engine.DatabaseSystem.GetPassword())
        engine.DatabaseSystem.SetPassword("")
        Assert.False(engine.DatabaseSystem.hasPassword())
        Assert.Equal("", engine.DatabaseSystem.GetPassword())
    End Sub

    <Fact>
    Public Sub LocalMediumIsReadyOnlyWhenTheFolderExists()
        Dim engine As BackupEngine = NewEngine()
        ' For a local medium the result depends only on whether the folder exists.
        Assert.True(engine.DatabaseSystem.CheckMedium(NewFolder()))
        Assert.False(engine.DatabaseSystem.CheckMedium(Path.Combine(NewFolder(), "fehlt")))
    End Sub

End Class
