''' <summary>
''' Checks the parts around the engine: the path-too-long dialog, the event log protocol, the
''' network credential call and the small name, hash and file-list helpers. The dialog is first
''' shown modelessly, and its details box is toggled to switch between two heights. It is then
''' opened modally twice, and a button is clicked from the Shown handler to read the DialogResult
''' that button returns. EnsureCredentials is checked through the file named by NET_LOG, which the
''' test reads as one argument per line.
''' </summary>
Public Class SurfaceTests

    <Fact>
    Public Sub PathDialogShowsItsTextIconAndDetails()
        Using dialog As New frmPathLengthTooLong
            dialog.Show()
            Assert.Contains("länger", Find(Of Label)(dialog, "lblText").Text)
            Assert.NotNull(dialog.Icon)
            Assert.NotNull(Find(Of PictureBox)(dialog, "picIcon").Image)
            Dim details As CheckBox = Find(Of CheckBox)(dialog, "chkDetails")
            Dim affected As TextBox = Find(Of TextBox)(dialog, "txtAffectedFiles")
            Dim buttons As Panel = Find(Of Panel)(dialog, "Panel1")
            details.Checked = True
            Assert.Equal(378, dialog.Height)
            ' Expanded, the affected-files box ends above the button panel; collapsed, its bottom
            ' reaches below the panel's top.
            Assert.True(affected.Bottom <= buttons.Top)
            details.Checked = False
            Assert.Equal(230, dialog.Height)
            Assert.True(affected.Bottom > buttons.Top)
        End Using
        ' cmdCancel is expected to return OK and cmdContinue Ignore.
        For Each pair As Tuple(Of String, DialogResult) In {Tuple.Create("cmdCancel", DialogResult.OK), Tuple.Create("cmdContinue", DialogResult.Ignore)}
            Using dialog As New frmPathLengthTooLong
                AddHandler dialog.Shown, Sub() Find(Of Button)(dialog, pair.Item1).PerformClick()
                Assert.Equal(pair.Item2, dialog.ShowDialog())
            End Using
        Next
    End Sub

    <Fact>
    Public Sub ProtocolWritesEntriesAndDeletesItsLog()
        Dim protocol As New BackupProtocol()
        Assert.True(EventLog.SourceExists("BackupServiceHome"))
        Dim text As String = "Sicherung " & Guid.NewGuid().ToString("N")
        BackupProtocol.AddLog(text, EventLogEntryType.Warning, 42)
        ' The newest entry in the log is taken as the one just written.
        Dim entry As EventLogEntry = New EventLog("Backup Service Home").Entries.Cast(Of EventLogEntry)().Last()
        Assert.Equal(text, entry.Message)
        Assert.Equal(EventLogEntryType.Warning, entry.EntryType)
        Assert.Equal(42L, entry.InstanceId)
        protocol.Delete()
        Assert.False(EventLog.Exists("Backup Service Home"))
    End Sub

    <Fact>
    Public Sub EnsureCredentialsRunsNetUseWithThePlainPassword()
        Dim log As String = Path.Combine(NewFolder(), "net.log")
        Environment.SetEnvironmentVariable("NET_LOG", log)
        Dim password As New Security.SecureString
        ' A space, a quote and a trailing backslash have to arrive unchanged as one argument.
        For Each character As Char In "Ge ""heim\"
            password.AppendChar(character)
        Next
        Network.EnsureCredentials("X:\Sicherung", "benutzer", password)
        Assert.Equal({"use", "X:\Sicherung", "/user:benutzer", "Ge ""heim\"}, File.ReadAllLines(log))
    End Sub

    <Fact>
    Public Sub HelpersNameFoldersHashAndListFiles()
        Assert.Equal("Photos", getRealDirectoryName("C:\Data\Photos\"))
        ' A drive root has no folder name, so the drive part itself is returned.
        Assert.Equal("C:", getRealDirectoryName("C:\"))
        Assert.Equal("R", getRealDirectoryName(Path.Combine(Path.GetTempPath(), "R")))
        Dim root As String = NewSource()
        File.WriteAllText(Path.Combine(root, "a.txt"), "abc")
        ' generateHash of a file holding "abc" gives the same hex digits as getMd5Hash of the
        ' text, but in upper case.
        Assert.Equal("900150983CD24FB0D6963F7D28E17F72", generateHash(Path.Combine(root, "a.txt")))
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", getMd5Hash("abc"))
        Assert.Equal({"a.txt", "b.txt", "c.txt"}, GetLocalFileList(root).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
        ' False leaves out subfolders, so Docs/c.txt drops out.
        Assert.Equal({"a.txt", "b.txt"}, GetLocalFileList(root, False).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
    End Sub

End Class
