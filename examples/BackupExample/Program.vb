' Backs a folder up into a backup folder, lists the versions and the files of one folder of the
' newest version, then restores that version into a target folder.
' Arguments: source folder, backup folder, restore folder.
Imports System.IO
Imports System.Threading
Imports Welnomex.BackupService.Engine

Module Program

    Sub Main(ByVal args() As String)
        If args.Length < 3 Then
            Console.WriteLine("Aufruf: BackupExample.exe Quellordner Sicherungsordner Wiederherstellungsordner")
            Return
        End If
        ' The catalogue is a new file in the temp folder.
        Dim engine As New BackupEngine(Path.Combine(Path.GetTempPath(), "backup-" & Guid.NewGuid().ToString("N") & ".db"), True)
        engine.DatabaseConfiguration.SourceFolder = args(0)
        engine.DatabaseConfiguration.BackupFolder = args(1)

        Dim result As New BackupSystem.ResultClass
        engine.DatabaseSystem.StartBackup("Beispiel", "Erste Sicherung", result)
        WaitFor(result)
        Console.WriteLine("Sicherung: Status {0}, Fehler {1}", result._status, result._error)

        For Each version As BackupSystem.VersionDetails In engine.DatabaseSystem.GetVersions()
            Console.WriteLine("Version {0}: {1} {2}", version.vId, version.vDate, version.vTitle)
        Next

        Dim latest As BackupSystem.VersionDetails = engine.DatabaseSystem.GetLatestBackup()
        Dim folder As String = engine.DatabaseSystem.GetFolderList(latest.vId)(0)
        Console.WriteLine("Dateien in {0}:", folder)
        For Each row As BackupSystem.FileTableRow In engine.DatabaseSystem.GetFileList(latest.vId, folder)
            Console.WriteLine("  {0} ({1} Bytes)", row.fileName, row.fileSize)
        Next

        ' "\" takes the whole version.
        result = New BackupSystem.ResultClass
        engine.DatabaseSystem.StartRestore(latest.vId, "\", args(2), result)
        WaitFor(result)
        Console.WriteLine("Wiederherstellung: Status {0}, Fehler {1}", result._status, result._error)
    End Sub

    Private Sub WaitFor(ByVal result As BackupSystem.ResultClass)
        Do While result._status = BackupSystem.ResultClass.Status.notstarted OrElse result._status = BackupSystem.ResultClass.Status.running
            Thread.Sleep(100)
        Loop
    End Sub

End Module
