''' <summary>
''' Covers backups stored encrypted under the session password. The tests restore them with the
''' right and the wrong password, and turn them back into plain copies with StartEdit.
''' EncryptedBackup sets the Encrypt flag, the MD5 hash of the password and the password itself
''' before the backup, so every test starts from three encrypted copies.
''' </summary>
Public Class EncryptionTests

    Private Function EncryptedBackup() As BackupEngine
        Dim engine As BackupEngine = NewEngine()
        engine.DatabaseConfiguration.Encrypt = "1"
        engine.DatabaseConfiguration.EncryptPassMD5 = getMd5Hash("Geheim")
        engine.DatabaseSystem.SetPassword("Geheim")
        Backup(engine)
        Return engine
    End Function

    <Fact>
    Public Sub EncryptedCopiesRestoreOnlyWithTheirPassword()
        Dim engine As BackupEngine = EncryptedBackup()
        ' Each copy is stored as its name plus ".enc", and its bytes no longer contain the plain
        ' text.
        Assert.Equal("6,6,6", FileTypes(engine))
        Dim stored As Byte() = File.ReadAllBytes(Path.Combine(VersionFolder(engine, Latest(engine)), "R", "a.txt.enc"))
        Assert.DoesNotContain("eins", Text.Encoding.UTF8.GetString(stored))
        Dim target As String = NewFolder()
        Restore(engine, Latest(engine), "\R\", target)
        AssertSourceTree(target)

        engine.DatabaseSystem.SetPassword("Falsch")
        Dim wrong As String = NewFolder()
        Dim result As New BackupSystem.ResultClass
        engine.DatabaseSystem.StartRestore(Latest(engine), "\R\a.txt", wrong, result)
        ' With the wrong password the restore opens a dialog, which is closed unanswered.
        OnDialog(Sub(dialog) dialog.Close())
        WaitFor(result)
        Dim restored As String = Path.Combine(wrong, "a.txt")
        ' The target file may be missing or hold other bytes. The test only rules out that the
        ' right text was restored.
        Assert.False(File.Exists(restored) AndAlso File.ReadAllText(restored) = "eins")
    End Sub

    <Fact>
    Public Sub EditTurnsEncryptedCopiesIntoPlainOnes()
        Dim engine As BackupEngine = EncryptedBackup()
        Dim result As New BackupSystem.ResultClass
        ' StartEdit decrypts every copy in place to its plain name, removes the ".enc" file and
        ' clears both encryption settings. After that, Check finds nothing and a restore works
        ' without a password.
        engine.DatabaseSystem.StartEdit(result)
        Assert.Equal(BackupSystem.ResultClass.Status.stopped, WaitFor(result)._status)
        Assert.Equal("1,1,1", FileTypes(engine))
        Assert.Equal("", engine.DatabaseConfiguration.Encrypt)
        Assert.Equal("", engine.DatabaseConfiguration.EncryptPassMD5)
        Dim folder As String = VersionFolder(engine, Latest(engine))
        Assert.Equal("eins", File.ReadAllText(Path.Combine(folder, "R", "a.txt")))
        Assert.False(File.Exists(Path.Combine(folder, "R", "a.txt.enc")))
        Assert.Empty(Check(engine))
        engine.DatabaseSystem.SetPassword("")
        Dim target As String = NewFolder()
        Restore(engine, Latest(engine), "\R\", target)
        AssertSourceTree(target)

        ' With the wrong password the copies stay encrypted, and so do the settings.
        engine = EncryptedBackup()
        engine.DatabaseSystem.SetPassword("Falsch")
        result = New BackupSystem.ResultClass
        engine.DatabaseSystem.StartEdit(result)
        ' Decryption with the wrong password fails the job, and Encrypt and EncryptPassMD5 keep
        ' their earlier values.
        Assert.Equal(BackupSystem.ResultClass.Status.failed, WaitFor(result)._status)
        Assert.Equal("1", engine.DatabaseConfiguration.Encrypt)
        Assert.Equal(getMd5Hash("Geheim"), engine.DatabaseConfiguration.EncryptPassMD5)
    End Sub

End Class
