' Keeps versioned backups of the configured source folders and records them in a SQLite catalog.
' Each run adds a versiontable row, source files live in filetable, every stored copy gets a
' fileversiontable row, and filelink ties copies to the versions that contain them, so a later
' incremental run links an unchanged file instead of copying it again. Copies go to a local folder
' or to FTP as plain, zipped or encrypted files, and the fileType number written with each copy
' decides how restore, delete, edit, check and the file lookups find and read it. Backup, restore,
' delete, edit and check each have a Start method that stores its inputs in fields and launches a
' thread running the matching Async method, which reports into a caller-owned ResultClass; backup,
' restore and check also poll an abort flag. Backup, delete and edit finish by copying the catalog
' database file onto the medium.
Imports Welnomex.BackupService.Engine.BackupEngine
Imports System
Imports System.Data
Imports System.Data.SQLite
Imports System.IO
Imports System.Threading
Imports Ionic.Utils
Imports Ionic.Utils.Zip
Imports Welnomex.BackupService.Engine.Utilities.FTP

Public Class BackupSystem


    'The Superclass is the mainclass, for triggering functions from this subclass
    Private Super As BackupEngine

#Region "Common Functions"

    ''' <summary>
    ''' Stores the password used for all operations. The password is saved unencrypted.
    ''' </summary>
    ''' <remarks></remarks>
    Private Password As New List(Of Integer)

    ''' <summary>
    ''' Sets the password for given txt
    ''' </summary>
    ''' <param name="txt"></param>
    ''' <remarks></remarks>
    Public Sub SetPassword(ByVal txt As String)
        ' Each call starts a new list, so the previous password is dropped; an empty txt leaves
        ' the list empty and hasPassword then returns False.
        Password = New List(Of Integer)
        For i As Integer = 0 To Len(txt) - 1
            Password.Add(Asc(txt.Chars(i)))
        Next
    End Sub

    ''' <summary>
    ''' Checks, if a password is set
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function hasPassword() As Boolean
        ' True only when at least one character has been stored.
        If (Not Password Is Nothing) And Password.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the set password as unencrypted string from the body
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPassword() As String
        ' Rebuilds the text one Chr per stored code. With nothing stored the result is empty,
        ' which StartBackup and StartRestore reject while Encrypt is "1".
        Dim sReturn As String
        sReturn = ""
        For Each i As Integer In Password
            sReturn &= Chr(i)
        Next
        Return sReturn
    End Function

    ''' <summary>
    ''' Escapes a text value for use inside a quoted SQL literal
    ''' </summary>
    ''' <param name="value">The text to escape</param>
    ''' <returns>The escaped text, empty if nothing is given</returns>
    ''' <remarks></remarks>
    Private Shared Function SqlText(ByVal value As String) As String
        ' Doubling each single quote keeps the value inside the '...' literal it is pasted into,
        ' e.g. O'Brien becomes O''Brien; Nothing becomes an empty literal. The % and _ characters
        ' pass through unchanged, so callers that place the result after LIKE still get pattern
        ' matching on them.
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns the given value as SQL number, NULL if it is not a whole number
    ''' </summary>
    ''' <param name="value">The number as text</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function SqlNumber(ByVal value As String) As String
        Dim number As Long
        ' Text that parses as a Long is written back with invariant culture and goes into the SQL
        ' unquoted. Anything else, such as Nothing, "abc" or "12.5", becomes NULL. A comparison
        ' like versionID = NULL or versionID < NULL then matches no row, so the query finds
        ' nothing instead of failing.
        If Long.TryParse(value, number) Then Return number.ToString(Globalization.CultureInfo.InvariantCulture)
        Return "NULL"
    End Function

#End Region

#Region "New"
    ''' <summary>
    ''' Creates a new engine class
    ''' </summary>
    ''' <param name="SuperClass">The reference to the superclass, for access to the database and other functions</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal SuperClass As BackupEngine)
        ' Only keeps the engine reference; no connection is opened and no configuration read until
        ' an action runs.
        Try
            Super = SuperClass
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "Preparations"
    ''' <summary>
    ''' Checks if the medium that is backup is ready (is the drive plugged in)
    ''' </summary>
    ''' <param name="folderPath">Checks if the folder exists - if set, deviceTest is ignored</param>
    ''' <returns>True if Medium Ready - False if Connection Lost</returns>
    Public Function CheckMedium(ByVal folderPath As String) As Boolean
        ' With MediumType "3" folderPath is not looked at: the medium counts as ready when the
        ' configured FTP folder exists on the server. Any other type only checks
        ' Directory.Exists(folderPath). Any exception raised on either path turns into False, so
        ' callers see a connection problem as an unavailable medium.
        Try
            If Super.DatabaseConfiguration.MediumType = "3" Then
                'FTP Test Connection
                Dim newFTPClient As Utilities.FTP.FTPclient = New Utilities.FTP.FTPclient(Super.DatabaseConfiguration.ftpHost & ":" & Super.DatabaseConfiguration.ftpPort, Super.DatabaseConfiguration.ftpUser, Super.DatabaseConfiguration.ftpPass, False)
                If newFTPClient.FtpDirectoryExists(Super.DatabaseConfiguration.ftpFolder) = True Then
                    newFTPClient = Nothing
                    Return True
                Else
                    Return False
                End If
            Else
                If Directory.Exists(folderPath) Then
                    Return True
                Else
                    Return False
                End If
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region "Create Backup"
    ''' <summary>
    ''' Stores if the Createbackupaction is running and the according methodes are already started
    ''' </summary>
    ''' <remarks></remarks>
    Private _cb_title As String
    Private _cb_description As String
    ''' <summary>
    ''' The caller's request for a full run; AsyncCreateBackup also forces one when the version
    ''' query comes back empty.
    ''' </summary>
    Private _cb_fullbackup As Boolean = False
    ''' <summary>
    ''' Written by AbortCreateBackup on the caller's thread and read by the worker once per source
    ''' file, after that file has been handled.
    ''' </summary>
    Private _cb_abort As Boolean = False
    Private _cb_thread As Thread
    ''' <summary>
    ''' Caller-owned status object; the worker writes progress, file names and the final status into
    ''' it while the caller reads it.
    ''' </summary>
    Private _cb_result As ResultClass
    ''' <summary>
    ''' Makes StartBackup refuse a second run. The worker clears it when it stops on a failed medium
    ''' check, on an abort or at the end.
    ''' </summary>
    Private _cb_running As Boolean = False

    ''' <summary>
    ''' Stores the Information about the not copied Files
    ''' </summary>
    ''' <remarks></remarks>
    Private _cb_notcopied As List(Of filesnotcopied)

    ''' <summary>
    ''' Starts the creation of a Backup
    ''' </summary>
    ''' <param name="Title">The title of the Backup</param>
    ''' <param name="Description">The Description of the Backup</param>   
    ''' <param name="CreateBackupResult">Reference to the ResultClass - used for Statusinformation</param>
    ''' <returns>0 if succesful -1 if Method already started</returns>
    ''' <remarks></remarks>
    Public Function StartBackup(ByVal Title As String, ByVal Description As String, ByRef CreateBackupResult As BackupSystem.ResultClass, Optional ByVal FullBackup As Boolean = False) As Integer
        ' A call during a running backup returns -1 and leaves the running job's fields untouched.
        If _cb_running Then Return -1
        ' Encrypted copies take GetPassword() as the key. So with Encrypt "1" and no password set,
        ' the run is refused before any state changes.
        If Super.DatabaseConfiguration.Encrypt = "1" And GetPassword() = "" Then
            Throw New Exception("Passwort für Verschlüsselung muss angegeben werden.")
        End If
        ' The thread entry point takes no arguments, so every input reaches AsyncCreateBackup
        ' through these fields.
        _cb_title = Title
        _cb_description = Description
        _cb_result = CreateBackupResult
        _cb_fullbackup = FullBackup
        _cb_abort = False
        ' A fresh failure list per run: CopyFileToDevice appends to it, and the retry dialog at
        ' the end of AsyncCreateBackup drains it.
        _cb_notcopied = New List(Of filesnotcopied)
        _cb_result._action = BackupSystem.ResultClass.Action.dobackup
        _cb_thread = New Thread(New ThreadStart(AddressOf AsyncCreateBackup))
        _cb_thread.Start()
        _cb_running = True
    End Function

    ''' <summary>
    ''' Aborts the CreatebackupAction
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AbortCreateBackup()
        ' Only raises the flag. The worker finishes the current file first, then removes the
        ' partial version folder on a local medium, rolls back the transaction and reports
        ' ERR_Abort.
        _cb_abort = True
    End Sub

    ''' <summary>
    ''' Starts the asynchron execution in case of threating - used to run in background with thread. The ResultClass is used for feedback information
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AsyncCreateBackup()
        ' Worker of StartBackup. The version row is inserted inside the transaction before the
        ' medium check, so a failure can roll it back. Files are then listed, filtered, looked up
        ' and copied or linked, and failed copies are offered for retry. Only then is the
        ' transaction committed or rolled back, and after that the catalog file is copied to the
        ' medium.
        _cb_result._status = BackupSystem.ResultClass.Status.running

        _cb_result._pbMarqee = True
        _cb_result._StatusTitle = "Vorbereiten..."
        _cb_result._StatusText = "Zu sichernde Dateien werden ermittelt..."

        'Check if a full backup is done (new folders)
        'Get Last VersionDate
        Dim lastVersionDate As String = Super.ExecuteScalar("SELECT versionDate FROM versiontable ORDER BY versionID LIMIT 1")
        'Open New Version
        'Set FullBackup to True -Check if last backup have same filelist and paths
        Dim FullBackup As Boolean = False
        ' An empty versionDate result forces a full backup, and so does the caller's FullBackup
        ' request.
        If lastVersionDate = "" Then
            FullBackup = True
        End If
        If _cb_fullbackup Then FullBackup = True

        'Add files to list
        Dim dbconn As SQLiteConnection = Super.GetDatabaseConnection()
        ' One transaction holds the version row and every filetable, fileversiontable and filelink
        ' row of this run. A failed medium check, an abort or a run with nothing copied therefore
        ' undoes the whole version with a single rollback.
        dbconn.Open()
        Dim dbtrans As SQLiteTransaction = dbconn.BeginTransaction

        'Create Version
        Dim dbCmd As SQLiteCommand
        Dim dbCmdInsert As SQLiteCommand
        Dim dbCmdInsertLink As SQLiteCommand
        Dim dbCmdLookupFile As SQLiteCommand
        Dim dbCmdCheckfilelink As SQLiteCommand
        ' Hyphens instead of colons let one string serve as the version's folder name on the
        ' medium and as the stored versionDate. ReformatVersionDate later turns that value into
        ' dd.MM.yyyy HH:mm:ss.
        Dim newVersionDate As String = Now.ToString("dd-MM-yyyy HH-mm-ss")
        ' versionType is "2" for a full run and "1" for an incremental one. versionStatus 0 is
        ' what GetVersions lists and what AsyncDeleteBackup changes to 1, and versionStable starts
        ' at 0. Title and description go in as parameters, with Nothing stored as an empty string.
        dbCmd = New SQLiteCommand("INSERT INTO versiontable (versionDate, versionTitle, versionDescription, versionType, versionStatus, versionStable) VALUES ('" & newVersionDate & "', @versionTitle, @versionDescription, '" & If(FullBackup, "2", "1") & "', '0', '0')", dbconn, dbtrans)
        dbCmd.Parameters.AddWithValue("@versionTitle", If(_cb_title, ""))
        dbCmd.Parameters.AddWithValue("@versionDescription", If(_cb_description, ""))
        dbCmd.ExecuteNonQuery()
        ' The new versionID is found again by its date string inside the same transaction; every
        ' fileversion and link row of this run refers to it.
        dbCmd = New SQLiteCommand("SELECT versionID FROM versiontable WHERE versionDate = ?", dbconn, dbtrans)
        dbCmd.Parameters.Add("versionDate", CType(200, DbType)).Value = newVersionDate
        Dim newVersionID As Double = CDbl(dbCmd.ExecuteScalar)

        'Check MediumPath
        Try
            ' A local medium gets its backup root created first, so the Directory.Exists test in
            ' CheckMedium can pass on a first run. Errors here are ignored and left for that test
            ' to report.
            If Not Super.DatabaseConfiguration.MediumType = "3" Then
                Directory.CreateDirectory(Super.DatabaseConfiguration.BackupFolder)
            End If
        Catch ex As Exception

        End Try

        'Check Medium connected
        If Not CheckMedium(Super.DatabaseConfiguration.BackupFolder) Then
            ' Rolling back removes the version row inserted above, so a missing medium leaves no
            ' empty version behind.
            _cb_result._status = BackupSystem.ResultClass.Status.failed
            _cb_result._error = BackupErrorTable.ERR_Device_not_writable
            'RolledBack Version
            dbtrans.Rollback()
            dbconn.Close()
            _cb_running = False
            Exit Sub
        End If

        'Copy Files
        Dim somethingCopied As Boolean = False
        'Creating Relativ Filenames
        Dim RelativFiles As New List(Of FileTableRow2)
        ' SourceFolder holds several roots separated by "|". Each found file keeps the root it
        ' came from, because the path stored in the catalog is made relative to that root further
        ' down.
        For Each root As String In Super.DatabaseConfiguration.SourceFolder.Split("|")
            For Each foundFile As String In BackupHelpClass.GetLocalFileList(root, True)
                Dim newFile As New FileTableRow2(Path.GetFileName(foundFile), Path.GetDirectoryName(foundFile), root)
                RelativFiles.Add(newFile)
            Next
        Next
        'Set Progressbar
        _cb_result._pbTotalMax = RelativFiles.Count
        _cb_result._pbMarqee = False
        _cb_result._StatusTitle = "Dateien werden gesichert..."
        _cb_result._StatusText = "Neue Dateien werden auf dem Backupmedium gesichert..."

        'Adding new fileversion
        dbCmdInsert = New SQLiteCommand("INSERT INTO fileversiontable ( fileID, filePackage, fileSize, fileDateCreated, fileDateModified, fileHash, fileType, fileStatus ) VALUES ( @fileID, @filePackage, @fileSize, @fileDateCreated, @fileDateModified, @fileHash, @fileType, @fileStatus )", dbconn, dbtrans)
        dbCmdInsert.Parameters.Add("fileID", DbType.Int32)
        dbCmdInsert.Parameters.Add("filePackage", DbType.Int32)
        dbCmdInsert.Parameters.Add("fileSize", DbType.Double)
        dbCmdInsert.Parameters.Add("fileDateCreated", DbType.Date)
        dbCmdInsert.Parameters.Add("fileDateModified", DbType.Date)
        dbCmdInsert.Parameters.Add("fileHash", DbType.StringFixedLength)
        dbCmdInsert.Parameters.Add("fileHashType", DbType.Int32)
        dbCmdInsert.Parameters.Add("fileType", DbType.Double)
        dbCmdInsert.Parameters.Add("fileStatus", DbType.Double)

        'Adding new link to version
        dbCmdInsertLink = New SQLiteCommand("INSERT INTO filelink ( fileversionID, versionID ) VALUES ( @fileversionID, @versionID )", dbconn, dbtrans)
        dbCmdInsertLink.Parameters.Add("fileversionID", DbType.Int32)
        dbCmdInsertLink.Parameters.Add("versionID", DbType.Int32)

        'fist lookup file
        dbCmdLookupFile = New SQLiteCommand("SELECT fileID FROM filetable WHERE rowid IN (SELECT rowid FROM filetable WHERE fileName = @fileName INTERSECT SELECT rowid FROM filetable WHERE filePath = @filePath);", dbconn, dbtrans)
        dbCmdLookupFile.Parameters.Add("fileName", DbType.String)
        dbCmdLookupFile.Parameters.Add("filePath", DbType.String)

        'Lookup FileversionID
        dbCmdCheckfilelink = New SQLiteCommand("SELECT fileversionID FROM fileversiontable WHERE fileID = @fileID AND fileHash = @fileHash AND fileStatus = 1", dbconn, dbtrans)
        dbCmdCheckfilelink.Parameters.Add("fileID", DbType.Int32)
        dbCmdCheckfilelink.Parameters.Add("fileHash", DbType.String)

        'Start Copy
        For Each rFile As FileTableRow2 In RelativFiles

            ' Counted before any skip, so excluded and vanished files still move the bar.
            _cb_result._pbTotal += 1
            Dim filetocopy As Boolean = True
            ' A file that disappeared after listing is skipped without a report. For a kept file,
            ' the root text is removed from its directory case-insensitively and separators become
            ' "\". With root C:\Data and file C:\Data\Docs\a.txt, filePath becomes \Docs, and
            ' fileRoot comes from BackupHelpClass.getRealDirectoryName(root).
            If File.Exists(rFile.fileNamePath) Then
                'Zu kopierende Datei ermitteln
                Dim zFile As New FileTableRow("", "", rFile.fileName, Replace(rFile.filePath, rFile.rootPath, "", 1, -1, CompareMethod.Text).Replace(Path.DirectorySeparatorChar, "\"), FileLen(rFile.fileNamePath), File.GetCreationTime(rFile.fileNamePath), File.GetLastWriteTime(rFile.fileNamePath), "", "", "", "", BackupHelpClass.getRealDirectoryName(rFile.rootPath))

                'Exkludierte Folder 
                If Not Super.DatabaseConfiguration.ExcludeFolder = "" Then
                    ' Each excluded entry matches as a case-insensitive substring anywhere in "\"
                    ' & fileRoot & filePath, which has no trailing "\" yet. InStr returns the
                    ' match position, and any non-zero value counts as True, so an entry "temp"
                    ' also skips a folder named Templates.
                    For Each exc As String In Super.DatabaseConfiguration.ExcludeFolder.Split("|")
                        If InStr("\" & zFile.fileRoot & zFile.filePath, exc, CompareMethod.Text) Then
                            ' Jumps past copying straight to the abort check, so an excluded file
                            ' adds nothing to the catalog.
                            GoTo NextFile
                        End If
                    Next
                End If

                'Exkludierte Dateiendungen
                If Not Super.DatabaseConfiguration.ExcludeFileTypes = "" Then
                    ' Entries are extensions without the dot. "tmp" skips a.TMP because the
                    ' comparison ignores case, while a file with no extension compares "" against
                    ' ".tmp" and is kept.
                    For Each exc As String In Super.DatabaseConfiguration.ExcludeFileTypes.Split("|")
                        'Check Extension
                        Dim sExtension As String = Path.GetExtension(rFile.fileNamePath)
                        If StrComp(sExtension, "." & exc, CompareMethod.Text) = 0 Then
                            GoTo NextFile
                        End If
                    Next
                End If
                'Dateien größer als angegebener Wert
                If Not Super.DatabaseConfiguration.ExcludeFileBigger = "" Then
                    ' The limit is in MiB: with "10", a file of 10485760 bytes (10 * 1024 * 1024)
                    ' is still backed up and one of 10485761 bytes is skipped.
                    If CDbl(zFile.fileSize) > (CLng(Super.DatabaseConfiguration.ExcludeFileBigger) * 1024 * 1024) Then
                        GoTo NextFile
                    End If
                End If

                'Filehash generieren 
                zFile.fileHash = BackupHelpClass.getMd5Hash(zFile.fileSize & zFile.fileDateModified)

                'Check if dir ends with "\" -if no add it
                If Not zFile.filePath.EndsWith("\") Then zFile.filePath &= "\"

                ' The hash made just above uses only the size and last-modified text, not the file
                ' contents, so a change that keeps both counts as unchanged in the lookup below.
                ' CheckFileFromDevice rebuilds it the same way. filePath now ends in "\", e.g.
                ' \Docs\, or is just \ for a file directly in the root.
                _cb_result._SourceFile = rFile.fileNamePath
                ' The local-form target shown in the status, e.g.
                ' BackupFolder\versionDate\fileRoot\Docs\a.txt for the example above; it is shown
                ' in this form in FTP mode too.
                _cb_result._BackupFile = Super.DatabaseConfiguration.BackupFolder & "\" & newVersionDate & "\" & zFile.fileRoot & Path.Combine(zFile.filePath, zFile.fileName)

                'Check if linked version to insert files
                If FullBackup Then
                    'Write file to table
                    Dim InsertFileDBcommand As SQLiteCommand = New SQLiteCommand("INSERT INTO filetable ( fileName, filePath ) VALUES ( @fileName, @filePath ); SELECT MAX(fileID) FROM filetable", dbconn, dbtrans)
                    ' A full run adds a new filetable row for every file without looking for an
                    ' existing one, and the same command returns MAX(fileID) as the new id. The
                    ' stored path is "\" & fileRoot & filePath, e.g. \R\Docs\ when fileRoot is R,
                    ' and later queries match paths in this form.
                    InsertFileDBcommand.Parameters.AddWithValue("fileName", zFile.fileName).DbType = DbType.String
                    InsertFileDBcommand.Parameters.AddWithValue("filePath", "\" & zFile.fileRoot & zFile.filePath).DbType = DbType.String
                    zFile.fileID = InsertFileDBcommand.ExecuteScalar.ToString
                Else

                    'fist lookup file
                    dbCmdLookupFile.Parameters.Item("fileName").Value = zFile.fileName
                    ' An incremental run first looks the file up by name and stored path. A miss
                    ' inserts it as a new file; a hit goes on to the hash check.
                    dbCmdLookupFile.Parameters.Item("filePath").Value = "\" & zFile.fileRoot & zFile.filePath
                    zFile.fileID = dbCmdLookupFile.ExecuteScalar
                    ' No matching row leaves a non-numeric value here, so the file is new to the
                    ' catalog and will be copied.
                    If Not IsNumeric(zFile.fileID) Then
                        'Write file to table
                        Dim InsertFileDBcommand As SQLiteCommand = New SQLiteCommand("INSERT INTO filetable ( fileName, filePath ) VALUES ( @fileName, @filePath ); SELECT MAX(fileID) FROM filetable", dbconn, dbtrans)
                        InsertFileDBcommand.Parameters.AddWithValue("fileName", zFile.fileName).DbType = DbType.String
                        InsertFileDBcommand.Parameters.AddWithValue("filePath", "\" & zFile.fileRoot & zFile.filePath).DbType = DbType.String
                        zFile.fileID = InsertFileDBcommand.ExecuteScalar.ToString
                    Else
                        'Now lookup filehash
                        dbCmdCheckfilelink.Parameters.Item("fileID").Value = CInt(zFile.fileID)
                        dbCmdCheckfilelink.Parameters.Item("fileHash").Value = zFile.fileHash
                        Dim onlylink As String = dbCmdCheckfilelink.ExecuteScalar()
                        ' Same fileID and hash already stored: the existing fileversion is linked
                        ' to the new version and nothing is copied. This is how incremental
                        ' versions share unchanged copies, and why AsyncDeleteBackup checks for
                        ' other links before deleting a copy.
                        If IsNumeric(onlylink) Then
                            'Insert only Link
                            dbCmdInsertLink.Parameters.Item("fileversionID").Value = CInt(onlylink)
                            dbCmdInsertLink.Parameters.Item("versionID").Value = newVersionID
                            dbCmdInsertLink.ExecuteNonQuery()
                            filetocopy = False
                        End If
                    End If
                End If

                ' somethingCopied is set before the copy runs, so a copy that fails and lands in
                ' the retry list still counts.
                If filetocopy Then
                    somethingCopied = True
                    ' The first attempt uses the configured form, with NormalCopy left False. On
                    ' error CopyFileToDevice retries itself in plain form and then queues the
                    ' file.
                    CopyFileToDevice(rFile, zFile, newVersionID, newVersionDate, dbconn, dbtrans, dbCmdInsert)
                End If
            End If
' Every file reaches this label, whether it was copied, linked, excluded or gone, so the abort
' flag is checked once per file.
NextFile:

            If _cb_abort Then
                _cb_result._StatusTitle = "Vorgang wird abgebrochen"
                _cb_result._StatusText = "Vorgang wird abgebrochen"
                'Auf Medium 
                Try
                    ' Only a local medium has its partial version folder removed; nothing is
                    ' deleted on FTP.
                    If Not Super.DatabaseConfiguration.MediumType = "3" Then
                        If Directory.Exists(Super.DatabaseConfiguration.BackupFolder & "\" & newVersionDate) Then Directory.Delete(Super.DatabaseConfiguration.BackupFolder & "\" & newVersionDate, True)
                    End If
                Catch ex As Exception

                End Try

                'RolledBack Version
                dbtrans.Rollback()
                ' The rollback just before undoes every catalog row of the run, so the version
                ' disappears from the catalog.
                dbconn.Close()

                _cb_result._status = BackupSystem.ResultClass.Status.failed
                _cb_result._error = BackupErrorTable.ERR_Abort
                _cb_running = False
                Exit Sub
            End If

        Next


        ' Copy failures are shown in a dialog. The list is cleared before showing, so retries that
        ' fail again refill it and the loop shows another dialog. Any result other than OK ends
        ' the loop and leaves the remaining files uncopied.
        While _cb_notcopied.Count > 0
            Dim NotCopiedForm As New frmFileNotCopied
            Try
                'Show Forms
                For Each notCopied As filesnotcopied In _cb_notcopied
                    Dim item As New ListViewItem
                    item.Text = notCopied._fileOrigin.fileNamePath
                    ' Every failure starts in the form's "Retry" group; only items still in that
                    ' group when OK is pressed are retried.
                    item.Group = NotCopiedForm.lvFiles.Groups("Retry")
                    item.SubItems.Add(notCopied._Exception.Message)
                    item.Tag = notCopied
                    NotCopiedForm.lvFiles.Items.Add(item)
                Next
                _cb_notcopied.Clear()
                If NotCopiedForm.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    For Each item As ListViewItem In NotCopiedForm.lvFiles.Items
                        If item.Group.Name = "Retry" Then
                            ' Tag holds a filesnotcopied, read late-bound. The retry passes
                            ' NormalCopy False, so it again tries the configured form first and
                            ' falls back to plain, using the open connection and transaction
                            ' stored with the failure.
                            CopyFileToDevice(item.Tag._fileOrigin, item.Tag._File, item.Tag._newVersionID, item.Tag._newVersionDate, item.Tag._dbConn, item.Tag._dbTrans, item.Tag._dbCmdInsert, False)
                        End If
                    Next

                Else
                    Exit While
                End If

            Finally
                If NotCopiedForm IsNot Nothing Then NotCopiedForm.Dispose()
            End Try
        End While

        ' Commit only when at least one copy was attempted. A run where every file was linked,
        ' excluded or missing is rolled back and leaves no version row.
        If somethingCopied Then
            dbtrans.Commit()
            dbconn.Close()
        Else
            dbtrans.Rollback()
            dbconn.Close()
        End If


        'Copy Database File
        Try
            ' The catalog is copied after the commit, so the copy on the medium includes this
            ' version; errors are ignored. Locally it always lands as backup.bshdb in the backup
            ' root, overwriting the previous one.
            If Super.DatabaseConfiguration.MediumType = "3" Then
                'Copy To FTP
                Dim FTP As New Utilities.FTP.FTPclient(Super.DatabaseConfiguration.ftpHost & ":" & Super.DatabaseConfiguration.ftpPort, Super.DatabaseConfiguration.ftpUser, Super.DatabaseConfiguration.ftpPass, False)
                FTP.CurrentDirectory = Super.DatabaseConfiguration.ftpFolder
                FTP.Upload(Super.DatabaseFile, "")
            Else
                File.Copy(Super.DatabaseFile, Super.DatabaseConfiguration.BackupFolder & "\" & "backup.bshdb", True)
            End If
        Catch ex As Exception

        End Try


        'Update Statistics in Databaseconfiguration
        Try
            ' FTP gives no free-space figure, so "0" is stored. Locally it is the free bytes of
            ' the drive holding BackupFolder, as text. Errors leave the old value.
            If Super.DatabaseConfiguration.MediumType = "3" Then
                Super.DatabaseConfiguration.FreeSpace = "0"
            Else
                Super.DatabaseConfiguration.FreeSpace = My.Computer.FileSystem.GetDriveInfo(Path.GetPathRoot(Super.DatabaseConfiguration.BackupFolder)).AvailableFreeSpace.ToString

            End If
        Catch ex As Exception

        End Try
        ' The final status is stopped even when some files stayed uncopied after the retry dialog.
        _cb_result._status = BackupSystem.ResultClass.Status.stopped
        _cb_running = False
    End Sub

    ''' <summary>
    ''' Copys the Files in the Database and sometimes do backup
    ''' </summary>
    ''' <param name="fileOrigin">FileTableRow 2 Class with original fileinfo</param>
    ''' <param name="File">Class that holds the fileinfo</param>
    ''' <param name="newVersionID">The version ID of the new version</param>
    ''' <param name="newVersionDate">The date of the new version</param>
    ''' <param name="dbConn">The connection to the database</param>
    ''' <param name="dbtrans">The open transaction for the database</param>
    ''' <param name="dbCmdInsert">The database command for inserting</param>
    ''' <param name="NormalCopy">If normal copy should NOT be excluded (if necesary) - used for recursion or recursion starting</param>
    ''' <returns>True if copied successful, false if an error has occured</returns>
    ''' <remarks></remarks>
    Private Function CopyFileToDevice(ByVal fileOrigin As FileTableRow2, ByVal File As FileTableRow, ByVal newVersionID As Double, ByVal newVersionDate As String, ByVal dbConn As SQLiteConnection, ByVal dbtrans As SQLiteTransaction, ByVal dbCmdInsert As SQLiteCommand, Optional ByVal NormalCopy As Boolean = False) As Boolean
        ' The storage form follows MediumType ("3" is FTP), then Compression, then Encrypt, so
        ' with both flags "1" the copy is zipped, not encrypted. NormalCopy True forces the plain
        ' form of the medium. Each form writes the copy, inserts its fileversiontable row, then
        ' inserts a filelink row that takes that id from last_insert_rowid(), so the link must be
        ' the very next insert on this connection. On an exception the first attempt calls itself
        ' once with NormalCopy True; if that also throws, the file is queued in _cb_notcopied and
        ' False is returned.
        Dim dbCmdInsertLink As SQLiteCommand
        Try
            If Super.DatabaseConfiguration.MediumType = "3" Then
                'FTP Mode
                If Super.DatabaseConfiguration.Compression = "1" And Not NormalCopy Then
                    'Compression Mode - Zip First
                    Dim ftpcli As Utilities.FTP.FTPclient = New Utilities.FTP.FTPclient(Super.DatabaseConfiguration.ftpHost & ":" & Super.DatabaseConfiguration.ftpPort, Super.DatabaseConfiguration.ftpUser, Super.DatabaseConfiguration.ftpPass, False)
                    ftpcli.CurrentDirectory = Super.DatabaseConfiguration.ftpFolder
                    ' The remote folder is ftpFolder/versionDate/ followed by fileRoot and the
                    ' "\"-separated filePath, e.g. R\Docs\. Restore and delete rebuild the same
                    ' folder and turn the backslashes into "/".
                    ftpcli.FtpCreateDirectorySubdir(Super.DatabaseConfiguration.ftpFolder & "/" & newVersionDate & "/" & File.fileRoot & File.filePath)
                    ftpcli.CurrentDirectory = Super.DatabaseConfiguration.ftpFolder & "/" & newVersionDate & "/" & File.fileRoot & File.filePath

                    Dim zipfilename As String
                    ' The temporary zip is named after the source file in the temp folder. It is
                    ' deleted right after the upload, so files with the same name in different
                    ' folders don't collide.
                    zipfilename = Path.Combine(Path.GetTempPath, File.fileName) & ".zip"
                    Dim backupZip As Ionic.Utils.Zip.ZipFile = New Ionic.Utils.Zip.ZipFile(zipfilename)
                    ' The archive holds only this one entry, which restore and check read back as
                    ' Item(0).
                    backupZip.AddFile(fileOrigin.fileNamePath, "\")
                    backupZip.Save()
                    backupZip.Dispose()

                    ftpcli.Upload(zipfilename, "")
                    Try
                        IO.File.Delete(zipfilename)
                    Catch ex As Exception

                    End Try

                    dbCmdInsert.Parameters.Item("fileID").Value = File.fileID
                    dbCmdInsert.Parameters.Item("filePackage").Value = newVersionID
                    dbCmdInsert.Parameters.Item("fileSize").Value = File.fileSize
                    dbCmdInsert.Parameters.Item("fileDateCreated").Value = File.fileDateCreated
                    dbCmdInsert.Parameters.Item("fileDateModified").Value = File.fileDateModified
                    dbCmdInsert.Parameters.Item("fileHash").Value = File.fileHash
                    ' 4 marks an FTP zip: restore downloads name.zip and extracts its first entry.
                    dbCmdInsert.Parameters.Item("fileType").Value = 4
                    dbCmdInsert.Parameters.Item("fileStatus").Value = 1
                    dbCmdInsert.ExecuteNonQuery()

                    'last_insert_rowid()
                    dbCmdInsertLink = New SQLiteCommand("INSERT INTO filelink ( fileversionID, versionID ) VALUES ( last_insert_rowid(), @versionID )", dbConn, dbtrans)
                    dbCmdInsertLink.Parameters.AddWithValue("versionID", newVersionID).DbType = DbType.Int32
                    dbCmdInsertLink.ExecuteNonQuery()

                ElseIf Super.DatabaseConfiguration.Encrypt = "1" And Not NormalCopy Then
                    'FTP Mode
                    'Encrypted Copy....
                    Dim ftpcli As Utilities.FTP.FTPclient = New Utilities.FTP.FTPclient(Super.DatabaseConfiguration.ftpHost & ":" & Super.DatabaseConfiguration.ftpPort, Super.DatabaseConfiguration.ftpUser, Super.DatabaseConfiguration.ftpPass, False)
                    ftpcli.CurrentDirectory = Super.DatabaseConfiguration.ftpFolder
                    ftpcli.FtpCreateDirectorySubdir(Super.DatabaseConfiguration.ftpFolder & "/" & newVersionDate & "/" & File.fileRoot & File.filePath)
                    ftpcli.CurrentDirectory = Super.DatabaseConfiguration.ftpFolder & "/" & newVersionDate & "/" & File.fileRoot & File.filePath

                    Dim encryptedName As String
                    encryptedName = Path.Combine(Path.GetTempPath, File.fileName) & ".enc"

                    'Encryption
                    Dim cryptClass As New clsCryptography
                    ' The ciphertext goes to name.enc in the temp folder, is uploaded under that
                    ' name and then deleted. Restore and edit look for name.enc on the server.
                    cryptClass.BitLen = 256
                    cryptClass.Encode(fileOrigin.fileNamePath, encryptedName, GetPassword(), clsCryptography.ALGO.RIJNDAEL, 4096)
                    cryptClass = Nothing

                    ftpcli.Upload(encryptedName, "")
                    Try
                        IO.File.Delete(encryptedName)
                    Catch ex As Exception

                    End Try

                    dbCmdInsert.Parameters.Item("fileID").Value = File.fileID
                    dbCmdInsert.Parameters.Item("filePackage").Value = newVersionID
                    dbCmdInsert.Parameters.Item("fileSize").Value = File.fileSize
                    dbCmdInsert.Parameters.Item("fileDateCreated").Value = File.fileDateCreated
                    dbCmdInsert.Parameters.Item("fileDateModified").Value = File.fileDateModified
                    dbCmdInsert.Parameters.Item("fileHash").Value = File.fileHash
                    ' 5 marks an encrypted FTP copy.
                    dbCmdInsert.Parameters.Item("fileType").Value = 5
                    dbCmdInsert.Parameters.Item("fileStatus").Value = 1
                    dbCmdInsert.ExecuteNonQuery()

                    'first row id
                    dbCmdInsertLink = New SQLiteCommand("INSERT INTO filelink ( fileversionID, versionID ) VALUES ( last_insert_rowid(), @versionID )", dbConn, dbtrans)
                    dbCmdInsertLink.Parameters.AddWithValue("versionID", newVersionID).DbType = DbType.Int32
                    dbCmdInsertLink.ExecuteNonQuery()


                Else : 'Create folder if needed
                    'No Compression
                    Dim ftpcli As Utilities.FTP.FTPclient = New Utilities.FTP.FTPclient(Super.DatabaseConfiguration.ftpHost & ":" & Super.DatabaseConfiguration.ftpPort, Super.DatabaseConfiguration.ftpUser, Super.DatabaseConfiguration.ftpPass, False)
                    ' Plain FTP upload under the original name, recorded as fileType 3. A failed
                    ' zip or encrypted FTP attempt also ends up here on its retry.
                    ftpcli.CurrentDirectory = Super.DatabaseConfiguration.ftpFolder
                    ftpcli.FtpCreateDirectorySubdir(Super.DatabaseConfiguration.ftpFolder & "/" & newVersionDate & "/" & File.fileRoot & File.filePath)
                    ftpcli.CurrentDirectory = Super.DatabaseConfiguration.ftpFolder & "/" & newVersionDate & "/" & File.fileRoot & File.filePath
                    ftpcli.Upload(fileOrigin.fileNamePath, "")

                    dbCmdInsert.Parameters.Item("fileID").Value = File.fileID
                    dbCmdInsert.Parameters.Item("filePackage").Value = newVersionID
                    dbCmdInsert.Parameters.Item("fileSize").Value = File.fileSize
                    dbCmdInsert.Parameters.Item("fileDateCreated").Value = File.fileDateCreated
                    dbCmdInsert.Parameters.Item("fileDateModified").Value = File.fileDateModified
                    dbCmdInsert.Parameters.Item("fileHash").Value = File.fileHash
                    dbCmdInsert.Parameters.Item("fileType").Value = 3
                    dbCmdInsert.Parameters.Item("fileStatus").Value = 1
                    dbCmdInsert.ExecuteNonQuery()

                    'last_insert_rowid()
                    dbCmdInsertLink = New SQLiteCommand("INSERT INTO filelink ( fileversionID, versionID ) VALUES ( last_insert_rowid(), @versionID )", dbConn, dbtrans)
                    dbCmdInsertLink.Parameters.AddWithValue("versionID", newVersionID).DbType = DbType.Int32
                    dbCmdInsertLink.ExecuteNonQuery()

                End If
            Else
                'Local Mode
                'Create Folders
                Directory.CreateDirectory(Super.DatabaseConfiguration.BackupFolder & "\" & newVersionDate & "\" & File.fileRoot & File.filePath)
                ' Local copies are written under BackupFolder\versionDate\fileRoot plus the
                ' relative path, e.g. BackupFolder\versionDate\R\Docs\. That folder is created
                ' first, whichever form follows.
                If Super.DatabaseConfiguration.Compression = "1" And Not NormalCopy Then
                    'Zip Files Mode
                    Dim backupZip As Ionic.Utils.Zip.ZipFile = New Ionic.Utils.Zip.ZipFile(Super.DatabaseConfiguration.BackupFolder & "\" & newVersionDate & "\" & File.fileRoot & Path.Combine(File.filePath, File.fileName) & ".zip")

                    backupZip.AddFile(fileOrigin.fileNamePath, "\")
                    backupZip.Save()
                    backupZip.Dispose()

                    'Check if dir ends with "\" -if no add it
                    If Not File.filePath.EndsWith("\") Then File.filePath &= "\"

                    dbCmdInsert.Parameters.Item("fileID").Value = File.fileID
                    dbCmdInsert.Parameters.Item("filePackage").Value = newVersionID
                    dbCmdInsert.Parameters.Item("fileSize").Value = File.fileSize
                    dbCmdInsert.Parameters.Item("fileDateCreated").Value = File.fileDateCreated
                    dbCmdInsert.Parameters.Item("fileDateModified").Value = File.fileDateModified
                    dbCmdInsert.Parameters.Item("fileHash").Value = File.fileHash
                    ' 2 marks a local zip, stored as name.zip where the plain copy would be.
                    dbCmdInsert.Parameters.Item("fileType").Value = 2
                    dbCmdInsert.Parameters.Item("fileStatus").Value = 1
                    dbCmdInsert.ExecuteNonQuery()

                    'last_insert_rowid()
                    dbCmdInsertLink = New SQLiteCommand("INSERT INTO filelink ( fileversionID, versionID ) VALUES ( last_insert_rowid(), @versionID )", dbConn, dbtrans)
                    dbCmdInsertLink.Parameters.AddWithValue("versionID", newVersionID).DbType = DbType.Int32
                    dbCmdInsertLink.ExecuteNonQuery()

                ElseIf Super.DatabaseConfiguration.Encrypt = "1" And Not NormalCopy Then
                    'Encrypted Copy....
                    Dim cryptClass As New clsCryptography
                    cryptClass.BitLen = 256
                    ' Written as name.enc; fileType 6 below tells restore, delete and edit to add
                    ' that suffix.
                    cryptClass.Encode(fileOrigin.fileNamePath, Super.DatabaseConfiguration.BackupFolder & "\" & newVersionDate & "\" & File.fileRoot & Path.Combine(File.filePath, File.fileName & ".enc"), GetPassword(), clsCryptography.ALGO.RIJNDAEL, 4096)
                    cryptClass = Nothing

                    'Check if dir ends with "\" -if no add it
                    If Not File.filePath.EndsWith("\") Then File.filePath &= "\"
                    dbCmdInsert.Parameters.Item("fileID").Value = File.fileID
                    dbCmdInsert.Parameters.Item("filePackage").Value = newVersionID
                    dbCmdInsert.Parameters.Item("fileSize").Value = File.fileSize
                    dbCmdInsert.Parameters.Item("fileDateCreated").Value = File.fileDateCreated
                    dbCmdInsert.Parameters.Item("fileDateModified").Value = File.fileDateModified
                    dbCmdInsert.Parameters.Item("fileHash").Value = File.fileHash
                    dbCmdInsert.Parameters.Item("fileType").Value = 6
                    dbCmdInsert.Parameters.Item("fileStatus").Value = 1
                    dbCmdInsert.ExecuteNonQuery()

                    'last_insert_rowid()
                    dbCmdInsertLink = New SQLiteCommand("INSERT INTO filelink ( fileversionID, versionID ) VALUES ( last_insert_rowid(), @versionID )", dbConn, dbtrans)
                    dbCmdInsertLink.Parameters.AddWithValue("versionID", newVersionID).DbType = DbType.Int32
                    dbCmdInsertLink.ExecuteNonQuery()
                Else : 'Normal Copy
                    ' Plain local copy under the original name, recorded as fileType 1. A failed
                    ' zip or encrypted attempt also ends up here on its retry.
                    FileCopy(fileOrigin.fileNamePath, Super.DatabaseConfiguration.BackupFolder & "\" & newVersionDate & "\" & File.fileRoot & Path.Combine(File.filePath, File.fileName))

                    'Check if dir ends with "\" -if no add it
                    If Not File.filePath.EndsWith("\") Then File.filePath &= "\"
                    dbCmdInsert.Parameters.Item("fileID").Value = File.fileID
                    dbCmdInsert.Parameters.Item("filePackage").Value = newVersionID
                    dbCmdInsert.Parameters.Item("fileSize").Value = File.fileSize
                    dbCmdInsert.Parameters.Item("fileDateCreated").Value = File.fileDateCreated
                    dbCmdInsert.Parameters.Item("fileDateModified").Value = File.fileDateModified
                    dbCmdInsert.Parameters.Item("fileHash").Value = File.fileHash
                    dbCmdInsert.Parameters.Item("fileType").Value = 1
                    dbCmdInsert.Parameters.Item("fileStatus").Value = 1
                    dbCmdInsert.ExecuteNonQuery()

                    'last_insert_rowid()
                    dbCmdInsertLink = New SQLiteCommand("INSERT INTO filelink ( fileversionID, versionID ) VALUES ( last_insert_rowid(), @versionID )", dbConn, dbtrans)
                    dbCmdInsertLink.Parameters.AddWithValue("versionID", newVersionID).DbType = DbType.Int32
                    dbCmdInsertLink.ExecuteNonQuery()

                End If
            End If
            Return True
        Catch ex As Exception
            ' Example: with Compression "1", a zip error on a local medium leads to a plain copy
            ' stored as fileType 1. If that also fails, the file is queued with its catalog row
            ' data and the open connection, transaction and prepared insert, so the retry dialog
            ' can try again before the commit.
            If NormalCopy Then
                _cb_notcopied.Add(New filesnotcopied(ex, fileOrigin, File, newVersionID, newVersionDate, dbConn, dbtrans, dbCmdInsert))
                Return False
            Else
                Return Me.CopyFileToDevice(fileOrigin, File, newVersionID, newVersionDate, dbConn, dbtrans, dbCmdInsert, NormalCopy:=True)
            End If
        End Try
    End Function

#End Region

#Region "Restore Backup"

    Private _rb_version As String
    ''' <summary>
    ''' Either a catalog path to one file, such as \R\Docs\a.txt, or a folder path.
    ''' AsyncRestoreBackup picks the mode by whether a file name part is present.
    ''' </summary>
    Private _rb_file As String
    ''' <summary>
    ''' Empty means each file returns to its own source root; otherwise all files go under this one
    ''' folder.
    ''' </summary>
    Private _rb_destination As String
    ''' <summary>
    ''' Set by AbortRestoreBackup and read in the loop condition, so the current file finishes
    ''' first.
    ''' </summary>
    Private _rb_abort As Boolean = False
    Private _rb_thread As Thread
    Private _rb_result As ResultClass

    ''' <summary>
    ''' Stores the Information about the not copied Files
    ''' </summary>
    ''' <remarks></remarks>
    Private _rb_notcopied As List(Of filesnotcopied2)

    ''' <summary>
    ''' Starts the restore of a Backup
    ''' </summary>
    ''' <param name="Version"></param>
    ''' <param name="File"></param>
    ''' <param name="Destination"></param>
    ''' <param name="RestoreBackupResult">Reference to the ResultClass - used for Statusinformation</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function StartRestore(ByVal Version As String, ByVal File As String, ByVal Destination As String, ByRef RestoreBackupResult As BackupSystem.ResultClass) As Integer
        ' Inputs reach the thread through these fields; the restore runs on _rb_thread and reports
        ' into the caller's ResultClass.
        _rb_version = Version
        _rb_file = File
        _rb_result = RestoreBackupResult
        _rb_destination = Destination
        _rb_abort = False
        _rb_result._action = BackupSystem.ResultClass.Action.dorestore

        ' A fresh failure list per restore. CopyFileFromDevice appends to it, and
        ' AsyncRestoreBackup shows it once at the end.
        _rb_notcopied = New List(Of filesnotcopied2)

        ' Encrypted copies are decrypted with GetPassword(), so with Encrypt "1" a missing
        ' password stops the restore before the thread is created.
        If Super.DatabaseConfiguration.Encrypt = "1" And GetPassword() = "" Then
            Throw New Exception("Passwort für Verschlüsselung muss angegeben werden.")
        End If

        _rb_thread = New Thread(New ThreadStart(AddressOf AsyncRestoreBackup))
        _rb_thread.Start()
    End Function

    Public Sub AbortRestoreBackup()
        _rb_abort = True
    End Sub

    ''' <summary>
    ''' Worker of StartRestore. It selects the rows of the chosen version for one file or a whole
    ''' folder and maps each stored path to a destination folder. It then creates that folder and
    ''' lets CopyFileFromDevice fetch the copy in the form its fileType says.
    ''' </summary>
    Public Sub AsyncRestoreBackup()
        _rb_result._status = BackupSystem.ResultClass.Status.running

        _rb_result._StatusText = "Dateien werden wiederhergestellt..."

        'Check MediumPath
        If Not CheckMedium(Super.DatabaseConfiguration.BackupFolder) Then
            ' A missing medium ends the restore before any query runs.
            _rb_result._status = BackupSystem.ResultClass.Status.failed
            _rb_result._error = BackupErrorTable.ERR_Device_not_writable
            Exit Sub
        End If

        'Get Count and Datareader for Files
        Dim idrFiles As Integer = 0
        Dim dr As BackupEngine.ExecuteReaderResult
        Dim dest As String = _rb_destination
        ' Path.GetFileName returns the text after the last "\", so a path ending in "\" selects
        ' folder mode. Example: \R\Docs\a.txt gives name a.txt and path \R\Docs\, in the catalog's
        ' stored path form.
        If Not Trim(Path.GetFileName(_rb_file)) = "" Then
            Dim SearchFilename As String = Path.GetFileName(_rb_file)
            Dim SearchFilepath As String = _rb_file.Replace("\" & SearchFilename, "")
            If Not SearchFilepath.EndsWith("\") Then SearchFilepath += "\"
            ' The escaped name and path go after LIKE, so % and _ in them act as wildcards; LIMIT
            ' 1 restores at most one row.
            dr = Super.ExecuteReader("SELECT fileversiontable.*, filetable.*, versiontable.versionDate FROM filetable, fileversiontable, versiontable, filelink WHERE filelink.fileversionID = fileversiontable.fileversionID AND filelink.versionID = " & SqlNumber(_rb_version) & " AND fileversiontable.filePackage = versiontable.versionID AND filetable.fileName LIKE '" & SqlText(SearchFilename) & "' AND filetable.filePath LIKE '" & SqlText(SearchFilepath) & "' AND fileversiontable.fileID = filetable.fileID LIMIT 1")
            ' There is at most one row, so the bar shows a marquee and a maximum of 1.
            idrFiles = 1
            _rb_result._pbMarqee = True
        Else
            'Check if Path ends with "\"
            If Not _rb_file.EndsWith("\") Then _rb_file &= "\"
            ' The trailing % makes a folder restore take in every subfolder too: \R\Docs\ matches
            ' \R\Docs\ and \R\Docs\Old\. The count uses the same filters as the reader below, so
            ' the bar ends at its maximum.
            idrFiles = Super.ExecuteScalar("SELECT COUNT(*) FROM filetable, fileversiontable, filelink WHERE filelink.fileversionID = fileversiontable.fileversionID AND fileversiontable.fileID = filetable.fileID AND filelink.versionID = " & SqlNumber(_rb_version) & " AND filetable.filePath LIKE '" & SqlText(_rb_file) & "%'")
            dr = Super.ExecuteReader("SELECT filetable.*, versiontable.versionDate, fileversiontable.* FROM filetable, versiontable, fileversiontable, filelink WHERE filelink.fileversionID = fileversiontable.fileversionID AND fileversiontable.fileID = filetable.fileID AND filePackage = versiontable.versionID AND filelink.versionID = " & SqlNumber(_rb_version) & " AND filePath LIKE '" & SqlText(_rb_file) & "%'")
        End If


        'FilePath should Assigned automatically, if root then to start, else to selection deeper?
        Dim destinationRoots As List(Of String) = New List(Of String)
        ' With no destination, all configured source roots are candidates, and each stored path is
        ' sent back under its own root.
        If dest = "" Then
            For Each root As String In Super.DatabaseConfiguration.SourceFolder.Split("|")
                destinationRoots.Add(root)
            Next
        Else
            destinationRoots.Add(dest)
        End If


        _rb_result._pbTotalMax = idrFiles

        'Count and get Files
        Dim filedestination As String
        ' Rows are read until the reader is exhausted or the abort flag is set.
        While dr.sqlDataReader.Read() And Not _rb_abort
            _rb_result._pbTotal += 1
            _rb_result._SourceFile = dr.sqlDataReader("fileName").ToString()
            filedestination = dr.sqlDataReader("filePath").ToString()

            'Modify Destination Directory if mFiles.Count > 1 
            If destinationRoots.Count > 1 Then
                ' With several roots, the first root whose real directory name N appears as \N\ in
                ' the stored path takes the rest of the path: \N\Docs\ becomes root\Docs\. If no
                ' root matches, the stored path is used unchanged.
                For Each root As String In destinationRoots
                    If InStr(filedestination, "\" & BackupHelpClass.getRealDirectoryName(root) & "\", CompareMethod.Text) Then
                        filedestination = root & "\" & filedestination.Replace("\" & BackupHelpClass.getRealDirectoryName(root) & "\", "")
                        Exit For
                    End If
                Next
            Else
                ' With one destination, everything up to the second "\" (the root name) is cut
                ' off. For \Data\Docs\ the second "\" is at position 6, and Mid from 7 gives
                ' Docs\, so the folder becomes destination\Docs\. A file at root level gives
                ' destination\.
                filedestination = Mid(filedestination, InStr(2, filedestination, "\", CompareMethod.Text) + 1)
                filedestination = destinationRoots.Item(0) & "\" & filedestination
            End If

            ' CopyFileFromDevice's local branches append the file name directly, so the folder
            ' must end in "\".
            If Not filedestination.EndsWith("\") Then filedestination &= "\"

            'Create file Directory
            Try
                ' A folder that can't be created is not reported here; the copy into it then fails
                ' and is listed instead.
                Directory.CreateDirectory(filedestination)
            Catch ex As Exception

            End Try

            'Check which file is to be load and move it to
            CopyFileFromDevice(dr, filedestination)
        End While


        ' The failure dialog is only informational: its buttons are disabled, every entry goes
        ' into the "Ignore" group and nothing is retried.
        If _rb_notcopied.Count > 0 Then
            Dim NotCopiedForm As New frmFileNotCopied
            Try
                NotCopiedForm.cmdRetry.Enabled = False
                NotCopiedForm.cmdIgnore.Enabled = False
                NotCopiedForm.cmdOK.Enabled = False
                For Each notCopied As filesnotcopied2 In _rb_notcopied
                    Dim item As New ListViewItem
                    item.Text = notCopied._File
                    item.Group = NotCopiedForm.lvFiles.Groups("Ignore")
                    item.SubItems.Add(notCopied._Exception.Message)
                    item.Tag = notCopied
                    NotCopiedForm.lvFiles.Items.Add(item)
                Next
                _rb_notcopied.Clear()
                NotCopiedForm.ShowDialog()
            Finally
                If Not NotCopiedForm Is Nothing Then NotCopiedForm.Dispose()
            End Try

        End If

        ' The restore ends with stopped even when files failed; the failures are only reported
        ' through the dialog.
        dr.sqlDataReader.Close()
        dr.sqlConnection.Close()
        _rb_result._status = BackupSystem.ResultClass.Status.stopped


    End Sub

    ''' <summary>
    ''' Fetches the stored copy described by the reader's current row into Destination under the
    ''' original file name, in the way its fileType demands. getFileNameFromDrive and
    ''' GetFileFromDevice also use it to fill the temp folder. Local paths are
    ''' BackupFolder\versionDate plus the stored path and name, e.g.
    ''' BackupFolder\versionDate\R\Docs\a.txt, where CopyFileToDevice wrote the copy. Any exception
    ''' is recorded in _rb_notcopied instead of being thrown.
    ''' </summary>
    Public Sub CopyFileFromDevice(ByVal File As BackupEngine.ExecuteReaderResult, ByVal Destination As String)
        Try
            ' A fileType outside 1 to 6 matches no branch, so nothing is fetched and nothing is
            ' recorded.
            If File.sqlDataReader("fileType").ToString() = "1" Then
                '1 is Single Files
                'Direct Copy from Backupzip to Destination/filename

                IO.File.Copy((Super.DatabaseConfiguration.BackupFolder & "\" & File.sqlDataReader("versionDate").ToString() & File.sqlDataReader("filePath").ToString() & File.sqlDataReader("fileName").ToString), Destination & File.sqlDataReader.Item("fileName").ToString(), True)

            ElseIf File.sqlDataReader("fileType").ToString() = "2" Then
                'Simply Copy and Extract ZipToDestination
                Dim backupZip As ZipFile = Zip.ZipFile.Read((Super.DatabaseConfiguration.BackupFolder & "\" & File.sqlDataReader("versionDate").ToString() & File.sqlDataReader("filePath").ToString() & File.sqlDataReader("fileName").ToString & ".zip"))
                Try
                    ' CreateNew fails when the target already exists. The existing file is then
                    ' kept and the row is reported, as for type 4.
                    Dim stream As New FileStream(Destination & File.sqlDataReader("fileName").ToString(), FileMode.CreateNew, FileAccess.Write)
                    backupZip.Item(0).Extract(stream)
                    stream.Flush()
                    stream.Close()
                Finally
                    backupZip.Dispose()
                End Try
            ElseIf File.sqlDataReader("fileType").ToString() = "3" Then
                'Moderner FTP Mode - Normale Kopie
                Dim ftpcli As Utilities.FTP.FTPclient = New Utilities.FTP.FTPclient(Super.DatabaseConfiguration.ftpHost & ":" & Super.DatabaseConfiguration.ftpPort, Super.DatabaseConfiguration.ftpUser, Super.DatabaseConfiguration.ftpPass, False)
                ftpcli.CurrentDirectory = Super.DatabaseConfiguration.ftpFolder
                ' For ftpFolder /backup, date D and stored path \R\Docs\, the folder starts as
                ' /backup/D/\R\Docs\. The slash swap makes it /backup/D//R/Docs/, and collapsing
                ' "//" gives /backup/D/R/Docs/. Delete, edit and check build it the same way.
                Dim newDir As String = Super.DatabaseConfiguration.ftpFolder & "/" & File.sqlDataReader("versionDate").ToString() & "/" & File.sqlDataReader("filePath").ToString()
                newDir = newDir.Replace("\", "/")
                newDir = newDir.Replace("//", "/")
                ftpcli.CurrentDirectory = newDir

                ftpcli.Download(File.sqlDataReader("fileName").ToString(), Destination & "\" & File.sqlDataReader.Item("fileName").ToString(), False)

            ElseIf File.sqlDataReader("fileType").ToString() = "4" Then
                'Nur Compression
                'ModerneFTPMode
                Dim ftpcli As Utilities.FTP.FTPclient = New Utilities.FTP.FTPclient(Super.DatabaseConfiguration.ftpHost & ":" & Super.DatabaseConfiguration.ftpPort, Super.DatabaseConfiguration.ftpUser, Super.DatabaseConfiguration.ftpPass, False)
                ftpcli.CurrentDirectory = Super.DatabaseConfiguration.ftpFolder
                Dim newDir As String = Super.DatabaseConfiguration.ftpFolder & "/" & File.sqlDataReader("versionDate").ToString() & "/" & File.sqlDataReader("filePath").ToString()
                newDir = newDir.Replace("\", "/")
                newDir = newDir.Replace("//", "/")
                ftpcli.CurrentDirectory = newDir

                Dim zipfilename As String
                ' The zip is downloaded to the temp folder as name.zip and extracted from there.
                zipfilename = Path.Combine(Path.GetTempPath, File.sqlDataReader("fileName").ToString()) & ".zip"

                ftpcli.Download(File.sqlDataReader("fileName").ToString() & ".zip", zipfilename, False)

                'Simply Copy and Extract ZipToDestination
                Dim backupZip As ZipFile = Zip.ZipFile.Read(zipfilename)
                Dim stream As FileStream
                ' As for type 2, an existing target makes the whole row fail and be reported. The
                ' downloaded zip is closed and deleted all the same, so it can't stop a later
                ' download.
                Try
                    stream = New FileStream(Destination & File.sqlDataReader("fileName").ToString(), FileMode.CreateNew, FileAccess.Write)

                    backupZip.Item(0).Extract(stream)
                    stream.Flush()
                    stream.Close()
                Finally
                    backupZip.Dispose()
                    Try
                        IO.File.Delete(zipfilename)
                    Catch ex As Exception

                    End Try
                End Try

            ElseIf File.sqlDataReader("fileType").ToString() = "5" Then
                'Nur Encrypt - NurFTP
                'ModerneFTPMode
                Dim ftpcli As Utilities.FTP.FTPclient = New Utilities.FTP.FTPclient(Super.DatabaseConfiguration.ftpHost & ":" & Super.DatabaseConfiguration.ftpPort, Super.DatabaseConfiguration.ftpUser, Super.DatabaseConfiguration.ftpPass, False)
                ftpcli.CurrentDirectory = Super.DatabaseConfiguration.ftpFolder
                Dim newDir As String = Super.DatabaseConfiguration.ftpFolder & "/" & File.sqlDataReader("versionDate").ToString() & "/" & File.sqlDataReader("filePath").ToString()
                newDir = newDir.Replace("\", "/")
                newDir = newDir.Replace("//", "/")
                ftpcli.CurrentDirectory = newDir

                Dim EncryptedFilename As String
                ' Downloaded to name.enc in the temp folder and decrypted straight into
                ' Destination.
                EncryptedFilename = Path.Combine(Path.GetTempPath, File.sqlDataReader("fileName").ToString()) & ".enc"

                ftpcli.Download(File.sqlDataReader("fileName").ToString() & ".enc", EncryptedFilename, False)

                'Decryption
                Dim cryptClass As New clsCryptography
                cryptClass.BitLen = 256
                ' The download is deleted even when decryption fails, so it can't stop a later one.
                Try
                    cryptClass.Decode(EncryptedFilename, Destination & "\" & File.sqlDataReader.Item("fileName").ToString(), Me.GetPassword(), clsCryptography.ALGO.RIJNDAEL, 4096)
                    cryptClass = Nothing
                Finally
                    Try
                        IO.File.Delete(EncryptedFilename)
                    Catch ex As Exception

                    End Try
                End Try


            ElseIf File.sqlDataReader("fileType").ToString() = "6" Then
                'Encrypted Copy....
                Dim cryptClass As New clsCryptography
                cryptClass.BitLen = 256
                ' Local encrypted copy: name.enc under the version folder is decrypted into
                ' Destination.
                cryptClass.Decode((Super.DatabaseConfiguration.BackupFolder & "\" & File.sqlDataReader("versionDate").ToString() & File.sqlDataReader("filePath").ToString() & File.sqlDataReader("fileName").ToString & ".enc"), Destination & File.sqlDataReader.Item("fileName").ToString(), Me.GetPassword(), clsCryptography.ALGO.RIJNDAEL, 4096)
                cryptClass = Nothing

            End If
        Catch ex As Exception
            ' The recorded source is the local-form path even for FTP types, and the destination
            ' is the folder.
            _rb_notcopied.Add(New filesnotcopied2(ex, (Super.DatabaseConfiguration.BackupFolder & "\" & File.sqlDataReader("versionDate").ToString() & File.sqlDataReader("filePath").ToString() & File.sqlDataReader("fileName").ToString), Destination))
        End Try
    End Sub

#End Region

#Region "delete Backup"
    Private _db_version As String
    Private _db_file As String
    Private _db_destination As String
    Private _db_abort As Boolean = False
    Private _db_thread As Thread
    ''' <summary>
    ''' The caller's status object for the running delete.
    ''' </summary>
    Private _db_result As ResultClass

    ''' <summary>
    ''' Stores the version and status object for the thread and starts AsyncDeleteBackup.
    ''' </summary>
    Public Function StartDelete(ByVal Version As String, ByRef DeleteBackupResult As BackupSystem.ResultClass) As Integer
        _db_version = Version
        _db_result = DeleteBackupResult
        _db_abort = False
        _db_result._action = BackupSystem.ResultClass.Action.dodelete

        _db_thread = New Thread(New ThreadStart(AddressOf AsyncDeleteBackup))
        _db_thread.Start()
    End Function

    ''' <summary>
    ''' Worker of StartDelete. It removes from the medium only the copies no other version links to,
    ''' then deletes their fileversion rows, the version's links and any file rows left without a
    ''' copy. Finally it marks the version deleted, keeping the row itself. These statements run one
    ''' by one, without a shared transaction.
    ''' </summary>
    Public Sub AsyncDeleteBackup()
        _db_result._status = BackupSystem.ResultClass.Status.running

        _db_result._StatusText = "Datensicherung wird gelöscht..."
        _db_result._pbMarqee = True

        'Check MediumPath
        If Not CheckMedium(Super.DatabaseConfiguration.BackupFolder) Then
            ' A missing medium ends the delete before anything is removed.
            _db_result._status = BackupSystem.ResultClass.Status.failed
            Exit Sub
        End If

        'Get List of Files to be deleted
        Dim dt As DataTable = New DataTable
        Try
            Using dbtmp As SQLiteConnection = Super.GetDatabaseConnection()
                ' Selects the copies linked to this version and to no other. Example: fileversion
                ' 7, linked to versions 3 and 5, is kept when version 3 goes, because version 5
                ' still links it. The date comes from the copy's filepackage, the version that
                ' first stored it, since that is the folder it lies in.
                Using da As New SQLiteDataAdapter("SELECT b.fileName, b.filePath, c.fileversionid, c.fileType, d.versionDate FROM filelink a, filetable b, fileversiontable c, versiontable d WHERE a.versionID = " & SqlNumber(_db_version) & " AND a.fileversionid NOT IN    (SELECT fileversionid FROM filelink WHERE (versionID <> " & SqlNumber(_db_version) & ")) AND a.fileversionid = c.fileversionid AND c.fileid = b.fileid AND d.versionid = c.filepackage", dbtmp)
                    da.Fill(dt)
                End Using

            End Using
        Catch ex As Exception
            ' If the list can't be read, no file or fileversion row is removed, but the links are
            ' still deleted and the version is still marked.
            GoTo NextFile
        End Try

        _db_result._pbMarqee = False

        _db_result._pbTotalMax = dt.Rows.Count

        Dim row As DataRow
        For Each row In dt.Rows
            ' Local-form path of the copy; DeleteFileFromDevice rebuilds the FTP path itself for
            ' types 3 to 5.
            Dim Delfile As String = (Super.DatabaseConfiguration.BackupFolder & "\" & row.Item("versionDate").ToString() & row.Item("filePath").ToString())
            If Delfile.EndsWith("\") Then
                Delfile &= row.Item("fileName").ToString()
            Else
                Delfile &= "\" & row.Item("fileName").ToString()
            End If

            _db_result._SourceFile = Delfile

            DeleteFileFromDevice(Delfile, row)

            'Progressbar Increment
            _db_result._pbTotal += 1
        Next

        ' The fileversion delete that follows uses the same not-linked-elsewhere condition. It
        ' must run while this version's links still exist, because it finds the rows through them.
        _db_result._SourceFile = "Datenbankdatei wird aktualisiert..."

        'Deleting links.
        'Delete multiple coppied fileversions if not choosen to be deleted
        Super.ExecuteNonQuery("DELETE FROM fileversiontable WHERE fileversionid IN (SELECT a.fileversionid FROM filelink a WHERE a.versionID = " & SqlNumber(_db_version) & " AND a.fileversionid NOT IN    (SELECT fileversionid FROM filelink WHERE (versionID <> " & SqlNumber(_db_version) & ")))")

        'Cleaning
        dt.Dispose()

' Reached both by the normal path and by a failed listing.
NextFile:


        'Deleting links.
        Super.ExecuteNonQuery("DELETE FROM filelink WHERE versionID = " & SqlNumber(_db_version))
        ' Drops file rows that no fileversion uses any more, such as files whose only copy was
        ' just deleted.
        Super.ExecuteNonQuery("DELETE FROM filetable WHERE not exists( select 1 from fileversiontable b where filetable.fileid = b.fileid)")
        ' versionStatus 1 hides the version from GetVersions and the version search methods. The
        ' row itself stays, so filepackage joins still find the copies it first stored.
        Super.ExecuteNonQuery("UPDATE versiontable SET versionStatus = 1 WHERE versionID = " & SqlNumber(_db_version))

        'Update Statistics in Databaseconfiguration
        Try
            If Super.DatabaseConfiguration.MediumType = "3" Then
                Super.DatabaseConfiguration.FreeSpace = "0"
            Else
                Super.DatabaseConfiguration.FreeSpace = My.Computer.FileSystem.GetDriveInfo(Path.GetPathRoot(Super.DatabaseConfiguration.BackupFolder)).AvailableFreeSpace.ToString
            End If
        Catch ex As Exception

        End Try

        'Check Databasefile
        'Copy Database File
        Try
            ' The same catalog copy as after a backup, so the medium reflects the deletion; errors
            ' are ignored.
            If Super.DatabaseConfiguration.MediumType = "3" Then
                'Copy To FTP
                Dim FTP As Utilities.FTP.FTPclient = New Utilities.FTP.FTPclient(Super.DatabaseConfiguration.ftpHost & ":" & Super.DatabaseConfiguration.ftpPort, Super.DatabaseConfiguration.ftpUser, Super.DatabaseConfiguration.ftpPass, False)
                FTP.CurrentDirectory = Super.DatabaseConfiguration.ftpFolder
                FTP.Upload(Super.DatabaseFile, "")
            Else
                File.Copy(Super.DatabaseFile, Super.DatabaseConfiguration.BackupFolder & "\backup.bshdb", True)
            End If
        Catch ex As Exception

        End Try


        _db_result._status = BackupSystem.ResultClass.Status.stopped
    End Sub

    ''' <summary>
    ''' All errors are swallowed, so a copy that can't be deleted stays on the medium even though
    ''' its catalog rows are removed afterwards.
    ''' </summary>
    Private Sub DeleteFileFromDevice(ByVal BackupFileName As String, ByVal DatabaseEntry As DataRow)
        Try
            If DatabaseEntry.Item("fileType").ToString() = "1" Then
                'Single Files Delete File and remove Directory too, it it's empty
                If File.Exists(BackupFileName) Then File.Delete(BackupFileName)
                Try
                    ' Directory.Delete without recursion throws on a folder that still holds
                    ' files, and that exception is ignored. So only an emptied immediate folder is
                    ' removed, and parent folders stay.
                    If Directory.Exists(Path.GetDirectoryName(BackupFileName)) Then Directory.Delete(Path.GetDirectoryName(BackupFileName))
                Catch ex As Exception

                End Try

            ElseIf DatabaseEntry.Item("fileType").ToString() = "2" Then
                'Delete zipFile and Directory, if empty
                If File.Exists(BackupFileName & ".zip") Then File.Delete(BackupFileName & ".zip")
                Try
                    If Directory.Exists(Path.GetDirectoryName(BackupFileName)) Then Directory.Delete(Path.GetDirectoryName(BackupFileName))
                Catch ex As Exception

                End Try

            ElseIf DatabaseEntry.Item("fileType").ToString() = "3" Then
                'Moderner FTP Mode - Normale Kopie
                Dim ftpcli As Utilities.FTP.FTPclient = New Utilities.FTP.FTPclient(Super.DatabaseConfiguration.ftpHost & ":" & Super.DatabaseConfiguration.ftpPort, Super.DatabaseConfiguration.ftpUser, Super.DatabaseConfiguration.ftpPass, False)
                ftpcli.CurrentDirectory = Super.DatabaseConfiguration.ftpFolder
                Dim newDir As String = Super.DatabaseConfiguration.ftpFolder & "/" & DatabaseEntry.Item("versionDate").ToString() & "/" & DatabaseEntry.Item("filePath").ToString()
                newDir = newDir.Replace("\", "/")
                newDir = newDir.Replace("//", "/")
                ftpcli.CurrentDirectory = newDir

                ' Type 3 deletes the file under its own name, while types 4 and 5 below add .zip
                ' or .enc. After the file, the server is asked to remove the folder as well.
                ftpcli.FtpDelete(DatabaseEntry.Item("fileName").ToString())
                ftpcli.FtpDeleteDirectory(newDir)


            ElseIf DatabaseEntry.Item("fileType").ToString() = "4" Then
                'Nur Compression
                'Modern FTPMode
                Dim ftpcli As Utilities.FTP.FTPclient = New Utilities.FTP.FTPclient(Super.DatabaseConfiguration.ftpHost & ":" & Super.DatabaseConfiguration.ftpPort, Super.DatabaseConfiguration.ftpUser, Super.DatabaseConfiguration.ftpPass, False)
                ftpcli.CurrentDirectory = Super.DatabaseConfiguration.ftpFolder
                Dim newDir As String = Super.DatabaseConfiguration.ftpFolder & "/" & DatabaseEntry.Item("versionDate").ToString() & "/" & DatabaseEntry.Item("filePath").ToString()
                newDir = newDir.Replace("\", "/")
                newDir = newDir.Replace("//", "/")
                ftpcli.CurrentDirectory = newDir

                ftpcli.FtpDelete(DatabaseEntry.Item("fileName").ToString() & ".zip")
                ftpcli.FtpDeleteDirectory(newDir)

            ElseIf DatabaseEntry.Item("fileType").ToString() = "5" Then
                'Nur Encryption - via FTP
                Dim ftpcli As Utilities.FTP.FTPclient = New Utilities.FTP.FTPclient(Super.DatabaseConfiguration.ftpHost & ":" & Super.DatabaseConfiguration.ftpPort, Super.DatabaseConfiguration.ftpUser, Super.DatabaseConfiguration.ftpPass, False)
                ftpcli.CurrentDirectory = Super.DatabaseConfiguration.ftpFolder
                Dim newDir As String = Super.DatabaseConfiguration.ftpFolder & "/" & DatabaseEntry.Item("versionDate").ToString() & "/" & DatabaseEntry.Item("filePath").ToString()
                newDir = newDir.Replace("\", "/")
                newDir = newDir.Replace("//", "/")
                ftpcli.CurrentDirectory = newDir

                ftpcli.FtpDelete(DatabaseEntry.Item("fileName").ToString() & ".enc")
                ftpcli.FtpDeleteDirectory(newDir)

            ElseIf DatabaseEntry.Item("fileType").ToString() = "6" Then
                'Encrypted Copy....
                If File.Exists(BackupFileName & ".enc") Then File.Delete(BackupFileName & ".enc")
                Try
                    If Directory.Exists(Path.GetDirectoryName(BackupFileName)) Then Directory.Delete(Path.GetDirectoryName(BackupFileName))
                Catch ex As Exception

                End Try

            End If
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Edit Backup"
    Private _eb_abort As Boolean = False
    Private _eb_thread As Thread
    Private _eb_result As ResultClass


    ''' <summary>
    ''' Stores the status object and starts AsyncEditBackup, which decrypts encrypted copies in
    ''' place.
    ''' </summary>
    Public Function StartEdit(ByRef EditBackupResult As BackupSystem.ResultClass) As Integer
        _eb_result = EditBackupResult
        _eb_abort = False

        _eb_result._action = BackupSystem.ResultClass.Action.dochange

        _eb_thread = New Thread(New ThreadStart(AddressOf AsyncEditBackup))
        _eb_thread.Start()
    End Function

    ''' <summary>
    ''' Worker of StartEdit. It walks every linked copy of every version and lets EditFileFromDevice
    ''' replace encrypted copies with plain ones and change their fileType, all inside one
    ''' transaction. It then commits and clears the encryption settings unless some copy failed.
    ''' </summary>
    Public Sub AsyncEditBackup()
        _eb_result._StatusText = "Datensicherung wird geändert..."

        _eb_result._pbMarqee = True

        'Check MediumPath
        If Not CheckMedium(Super.DatabaseConfiguration.BackupFolder) Then
            ' A missing medium ends the edit before the transaction is opened.
            _eb_result._status = BackupSystem.ResultClass.Status.failed
            Exit Sub
        End If

        'Get Version AufZu..

        'Get all Files
        Dim dbconn As SQLiteConnection = Super.GetDatabaseConnection()
        dbconn.Open()
        Dim dbtrans As SQLiteTransaction = dbconn.BeginTransaction

        Dim dr As SQLiteDataReader
        Try
            ' There is no version filter, and each link gives one row, so a copy shared by several
            ' versions comes up once per linking version.
            dr = New SQLiteCommand("SELECT * FROM filetable a, fileversiontable b, filelink c, versiontable d WHERE(c.fileversionid = b.fileversionid And a.fileid = b.fileid) and d.versionid = b.filepackage", dbconn, dbtrans).ExecuteReader()
        Catch ex As Exception
            GoTo CommitEdit
        End Try

        'Get FileVersionIDList of Package to change
        Dim liste As New List(Of String)
        Dim failed As Boolean = False
        While dr.Read()
            ' Local-form path of the copy, used as is by the type 6 branch.
            Dim Repfile As String = (Super.DatabaseConfiguration.BackupFolder & "\" & dr.Item("versionDate").ToString() & dr.Item("filePath").ToString())

            If Repfile.EndsWith("\") Then
                Repfile = Repfile + dr.Item("fileName").ToString()
            Else
                Repfile = Repfile + "\" + dr.Item("fileName").ToString()
            End If

            _eb_result._SourceFile = Repfile

            ' One failed copy is enough to keep Encrypt set, since that copy is still stored
            ' encrypted.
            If Not EditFileFromDevice(Repfile, dr, dbconn, dbtrans) Then failed = True
            liste.Add(dr.Item("fileversionid").ToString())
        End While

CommitEdit:
        ' The fileType changes are committed first. Then, unless a copy stayed encrypted, Encrypt
        ' and its password hash are cleared, so later backups take the zip or plain branch of
        ' CopyFileToDevice.
        dbtrans.Commit()
        dbconn.Close()


        'Get all Files end edit them
        If Not failed Then
            Super.DatabaseConfiguration.Encrypt = ""
            Super.DatabaseConfiguration.EncryptPassMD5 = ""
        End If

        'Check Databasefile
        'Copy Database File
        Try
            If Super.DatabaseConfiguration.MediumType = "3" Then
                'Copy To FTP
                Dim FTP As Utilities.FTP.FTPclient = New Utilities.FTP.FTPclient(Super.DatabaseConfiguration.ftpHost & ":" & Super.DatabaseConfiguration.ftpPort, Super.DatabaseConfiguration.ftpUser, Super.DatabaseConfiguration.ftpPass, False)
                FTP.CurrentDirectory = Super.DatabaseConfiguration.ftpFolder
                FTP.Upload(Super.DatabaseFile, "")
            Else
                File.Copy(Super.DatabaseFile, Super.DatabaseConfiguration.BackupFolder & "\backup.bshdb", True)
            End If
        Catch ex As Exception

        End Try


        ' The status is failed if any copy stayed encrypted, otherwise stopped.
        _eb_result._status = If(failed, BackupSystem.ResultClass.Status.failed, BackupSystem.ResultClass.Status.stopped)
    End Sub

    ''' <summary>
    ''' Each branch must leave fileType matching what now lies on the medium. An error leaves the
    ''' copy and its row as they were and returns False.
    ''' </summary>
    Private Function EditFileFromDevice(ByVal BackupFileName As String, ByVal DatabaseEntry As SQLiteDataReader, ByVal dbconn As SQLiteConnection, ByVal dbtrans As SQLiteTransaction) As Boolean
        ' Types 1 to 4 are already unencrypted and return True untouched. Type 5 is replaced on
        ' the server by a plain upload and becomes 3; type 6 is decrypted beside its .enc file and
        ' becomes 1, matching the restore branches for those types. The UPDATE uses the caller's
        ' transaction, so it takes effect only with the commit in AsyncEditBackup.
        Try
            If DatabaseEntry.Item("fileType").ToString() = "1" Then
                'Single Files - Copy File


            ElseIf DatabaseEntry.Item("fileType").ToString() = "2" Then
            ElseIf DatabaseEntry.Item("fileType").ToString() = "3" Then
                ''no encryption - FTP


            ElseIf DatabaseEntry.Item("fileType").ToString() = "4" Then
            ElseIf DatabaseEntry.Item("fileType").ToString() = "5" Then
                'Copy FIle Via FTP , DeleteToEnd, - Copy File via FTP and Update Database
                Dim ftpcli As Utilities.FTP.FTPclient = New Utilities.FTP.FTPclient(Super.DatabaseConfiguration.ftpHost & ":" & Super.DatabaseConfiguration.ftpPort, Super.DatabaseConfiguration.ftpUser, Super.DatabaseConfiguration.ftpPass, False)

                ' The same slash normalization as in CopyFileFromDevice, giving e.g.
                ' /backup/D/R/Docs/.
                Dim newDir As String = Super.DatabaseConfiguration.ftpFolder & "/" & DatabaseEntry.Item("versionDate").ToString() & "/" & DatabaseEntry.Item("filePath").ToString()
                newDir = newDir.Replace("\", "/")
                newDir = newDir.Replace("//", "/")
                ftpcli.CurrentDirectory = newDir

                'first Download - Decrypt - delete temp1 - upload temp2 - delete enc
                Dim EncryptedFile As String = Path.GetTempPath & "\" & DatabaseEntry.Item("fileName").ToString() & ".enc"
                ' The file is decrypted in the temp folder under its original name, then uploaded
                ' in place of the .enc file, which is deleted only once the upload went through.
                ftpcli.Download(DatabaseEntry.Item("fileName").ToString() & ".enc", EncryptedFile, True)

                'Decryption
                Dim cryptClass As New clsCryptography
                cryptClass.BitLen = 256
                cryptClass.Decode(EncryptedFile, Path.GetTempPath & "\" & DatabaseEntry.Item("fileName").ToString(), Me.GetPassword(), clsCryptography.ALGO.RIJNDAEL, 4096)
                cryptClass = Nothing

                File.Delete(EncryptedFile)

                ' The plain file is uploaded under the original name, which is the form restore
                ' type 3 downloads.
                ftpcli.Upload(Path.GetTempPath & "\" & DatabaseEntry.Item("fileName").ToString(), "")
                ftpcli.FtpDelete(DatabaseEntry.Item("fileName").ToString() & ".enc")
                File.Delete(Path.GetTempPath & "\" & DatabaseEntry.Item("fileName").ToString())

                Dim SQliteUpdateFileversion As SQLiteCommand
                ' The row now describes a plain FTP copy.
                SQliteUpdateFileversion = New SQLiteCommand("UPDATE fileversiontable SET fileType = 3 WHERE fileversionid = " & DatabaseEntry.Item("fileversionid").ToString(), dbconn, dbtrans)
                SQliteUpdateFileversion.ExecuteNonQuery()

            ElseIf DatabaseEntry.Item("fileType").ToString() = "6" Then
                'no compression - encrypt
                Dim cryptClass As New clsCryptography
                cryptClass.BitLen = 256
                ' Decrypts name.enc into name in the same folder, the path restore type 1 reads.
                cryptClass.Decode(BackupFileName & ".enc", BackupFileName, Me.GetPassword(), clsCryptography.ALGO.RIJNDAEL, 4096)
                cryptClass = Nothing

                File.Delete(BackupFileName & ".enc")

                Dim SQliteUpdateFileversion As SQLiteCommand
                ' The row now describes a plain local copy.
                SQliteUpdateFileversion = New SQLiteCommand("UPDATE fileversiontable SET fileType = 1 WHERE fileversionid = " & DatabaseEntry.Item("fileversionid").ToString(), dbconn, dbtrans)
                SQliteUpdateFileversion.ExecuteNonQuery()
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region "Get Backup Details"
    ''' <summary>
    ''' One versiontable row as handed to callers.
    ''' </summary>
    Public Class VersionDetails
        Public vId As String
        ''' <summary>
        ''' Filled from ReformatVersionDate's text through VB's implicit String-to-Date conversion,
        ''' which follows the current culture.
        ''' </summary>
        Public vDate As Date
        Public vTitle As String
        Public vDescription As String
        Public vStable As Boolean

        Public Sub New()

        End Sub

        Public Sub New(ByVal sId As String, ByVal sDate As Date, ByVal sTitle As String, ByVal sDescription As String, ByVal sStable As Boolean)
            vId = sId
            vDate = sDate
            vTitle = sTitle
            vDescription = sDescription
            vStable = sStable
        End Sub
    End Class

    ''' <summary>
    ''' Gets the latest Backup in the Database
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLatestBackup() As BackupSystem.VersionDetails
        ' Highest versionID, including versions marked deleted; with no versions the fields keep
        ' their defaults.
        Dim vd As BackupSystem.VersionDetails = New BackupSystem.VersionDetails()
        Dim sdr As BackupEngine.ExecuteReaderResult
        sdr = Super.ExecuteReader("SELECT * FROM versiontable ORDER BY versionID DESC LIMIT 1")
        If sdr.sqlDataReader.Read() Then
            vd.vId = sdr.sqlDataReader.Item("versionID")
            vd.vDate = ReformatVersionDate(sdr.sqlDataReader.Item("versionDate").ToString)
            vd.vTitle = sdr.sqlDataReader.Item("versionTitle")
            vd.vDescription = sdr.sqlDataReader.Item("versionDescription")
            vd.vStable = sdr.sqlDataReader.Item("versionStable")
        End If
        sdr.sqlDataReader.Close()
        sdr.sqlConnection.Close()
        Return vd
    End Function

    ''' <summary>
    ''' Turns the stored dd-MM-yyyy HH-mm-ss into dd.MM.yyyy HH:mm:ss. Stripping hyphens and spaces
    ''' leaves the 14 digits ddMMyyyyHHmmss. The inserts at 2, 5, 10, 13 and 16 each count the
    ''' characters already inserted. An empty string throws at the first Insert.
    ''' </summary>
    Function ReformatVersionDate(ByVal Datum As String) As String
        'Format Date
        Datum = Datum.Replace("-", "").Replace(" ", "")
        Datum = Datum.Insert(2, ".")
        Datum = Datum.Insert(5, ".")
        Datum = Datum.Insert(10, " ")
        Datum = Datum.Insert(13, ":")
        Datum = Datum.Insert(16, ":")
        Return Datum
    End Function

    ''' <summary>
    ''' Lowest versionID, including versions marked deleted; with no versions the fields keep their
    ''' defaults.
    ''' </summary>
    Public Function GetOldestBackup() As BackupSystem.VersionDetails
        Dim vd As BackupSystem.VersionDetails = New BackupSystem.VersionDetails()
        Dim sdr As BackupEngine.ExecuteReaderResult
        sdr = Super.ExecuteReader("SELECT * FROM versiontable ORDER BY versionID ASC LIMIT 1")
        If sdr.sqlDataReader.Read() Then
            vd.vId = sdr.sqlDataReader.Item("versionID")
            vd.vDate = ReformatVersionDate(sdr.sqlDataReader.Item("versionDate").ToString)
            vd.vTitle = sdr.sqlDataReader.Item("versionTitle")
            vd.vDescription = sdr.sqlDataReader.Item("versionDescription")
            vd.vStable = sdr.sqlDataReader.Item("versionStable")
        End If
        sdr.sqlDataReader.Close()
        sdr.sqlConnection.Close()
        Return vd

    End Function

    ''' <summary>
    ''' returns an arraylist with all versions that are listable
    ''' </summary>
    ''' <param name="desc">Sort all entries descending if true, else ascending</param>
    ''' <returns>Arraylist with all version</returns>
    ''' <remarks></remarks>
    Public Function GetVersions(Optional ByVal desc As Boolean = True) As List(Of BackupSystem.VersionDetails)
        ' Only versions with versionStatus 0, so versions removed by AsyncDeleteBackup are not
        ' listed.
        Dim returning As List(Of BackupSystem.VersionDetails) = New List(Of BackupSystem.VersionDetails)

        'Get All Entries

        Dim sdr As BackupEngine.ExecuteReaderResult
        sdr = Super.ExecuteReader("SELECT * FROM versiontable WHERE versionStatus = 0 ORDER BY versionID " & If(desc, "DESC", "ASC"))
        While sdr.sqlDataReader.Read()
            Dim row As BackupSystem.VersionDetails = New BackupSystem.VersionDetails()
            row.vId = sdr.sqlDataReader.Item("versionID")
            row.vDate = ReformatVersionDate(sdr.sqlDataReader.Item("versionDate").ToString)
            row.vTitle = sdr.sqlDataReader.Item("versionTitle")
            row.vDescription = sdr.sqlDataReader.Item("versionDescription")
            row.vStable = sdr.sqlDataReader.Item("versionStable")
            returning.Add(row)
        End While
        'Return Ergebnis
        sdr.sqlDataReader.Close()
        sdr.sqlConnection.Close()
        Return returning

    End Function

    ''' <summary>
    ''' CInt(True) is -1 in VB, so a stable version stores -1 and an unstable one 0. The 0 that
    ''' AsyncCreateBackup writes counts as not stable.
    ''' </summary>
    Public Sub SetStable(ByVal sVersion As String, Optional ByVal bStable As Boolean = True)
        Super.ExecuteNonQuery("UPDATE versiontable SET versionStable = " & CInt(bStable) & " WHERE versionID = " & SqlNumber(sVersion))
    End Sub

    ''' <summary>
    ''' The stored value is converted to Boolean, so -1 or any other non-zero value reads as True.
    ''' </summary>
    Public Function GetStable(ByVal sVersion As String) As Boolean
        Return Super.ExecuteScalar("SELECT versionStable FROM versiontable WHERE versionID = " & SqlNumber(sVersion))
    End Function

    ''' <summary>
    ''' Gets folder in this backup
    ''' </summary>
    ''' <param name="sVersion">The version to list</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFolderList(ByVal sVersion As String) As List(Of String)
        ' Distinct stored paths of the version's files with the outer backslashes removed, so
        ' \R\Docs\ becomes R\Docs. Errors are swallowed, and the list gathered so far is returned.
        Dim returning As List(Of String) = New List(Of String)
        Try
            Dim sdr As BackupEngine.ExecuteReaderResult
            sdr = Super.ExecuteReader("SELECT DISTINCT filePath FROM filetable, fileversiontable, filelink WHERE filelink.versionID = " & SqlNumber(sVersion) & " AND filelink.fileversionID = fileversiontable.fileversionID AND fileversiontable.fileID = filetable.fileID")
            While sdr.sqlDataReader.Read()
                Dim wtmp As String = sdr.sqlDataReader.Item("filePath").ToString()
                If wtmp.StartsWith("\") Then wtmp = Mid(wtmp, 2)
                If wtmp.EndsWith("\") Then wtmp = Left(wtmp, Len(wtmp) - 1)
                returning.Add(wtmp)
            End While
            sdr.sqlConnection.Close()
        Catch ex As Exception

        End Try

        Return returning
    End Function

    ''' <summary>
    ''' Nearest lower, not-deleted version containing a file whose path or name contains the search
    ''' text; any exception yields "-1".
    ''' </summary>
    Public Function getBackVersionWhereFile(ByVal sStartVersion As String, ByVal sSearchString As String) As String
        Try
            Return Super.ExecuteScalar("SELECT a.versionID FROM versiontable a WHERE a.versionID < " & SqlNumber(sStartVersion) & " AND a.versionStatus = 0 AND EXISTS (SELECT 1 FROM fileversiontable, filelink, filetable WHERE fileversiontable.fileversionid = filelink.fileversionid AND filelink.versionID = a.versionID AND filetable.fileID = fileversiontable.fileID AND (filetable.filePath LIKE '%" & SqlText(sSearchString) & "%' OR filetable.fileName LIKE '%" & SqlText(sSearchString) & "%')) ORDER BY versionID DESC LIMIT 1").ToString()
        Catch ex As Exception
            Return "-1"
        End Try
    End Function

    ''' <summary>
    ''' The nearest-higher counterpart of getBackVersionWhereFile.
    ''' </summary>
    Public Function getNextVersionWhereFile(ByVal sStartVersion As String, ByVal sSearchString As String) As String
        Try
            Return Super.ExecuteScalar("SELECT a.versionID FROM versiontable a WHERE a.versionID > " & SqlNumber(sStartVersion) & " AND a.versionStatus = 0 AND EXISTS (SELECT 1 FROM fileversiontable, filelink, filetable WHERE fileversiontable.fileversionid = filelink.fileversionid AND filelink.versionID = a.versionID AND filetable.fileID = fileversiontable.fileID AND (filetable.filePath LIKE '%" & SqlText(sSearchString) & "%' OR filetable.fileName LIKE '%" & SqlText(sSearchString) & "%')) ORDER BY versionID ASC LIMIT 1").ToString()
        Catch ex As Exception
            Return "-1"
        End Try
    End Function

    ''' <summary>
    ''' After the leading and trailing "\" are added, the folder is compared exactly, not as a
    ''' prefix. R\Docs becomes \R\Docs\, so files in subfolders don't count.
    ''' </summary>
    Public Function getBackVersionWhereFilesInFolder(ByVal sStartVersion As String, ByVal sPath As String) As String
        Try
            If Not sPath.StartsWith("\") Then sPath = "\" & sPath
            If Not sPath.EndsWith("\") Then sPath = sPath & "\"
            Return Super.ExecuteScalar("SELECT a.versionID FROM versiontable a WHERE a.versionID < " & SqlNumber(sStartVersion) & " AND a.versionStatus = 0 AND EXISTS (SELECT 1 FROM fileversiontable, filelink, filetable WHERE fileversiontable.fileversionid = filelink.fileversionid AND filelink.versionID = a.versionID AND filetable.fileID = fileversiontable.fileID AND filetable.filePath = '" & SqlText(sPath) & "') ORDER BY versionID DESC LIMIT 1").ToString()
        Catch ex As Exception
            Return "-1"
        End Try
    End Function


    ''' <summary>
    ''' The nearest-higher counterpart of getBackVersionWhereFilesInFolder, with the same exact
    ''' folder match.
    ''' </summary>
    Public Function getNextVersionWhereFilesInFolder(ByVal sStartVersion As String, ByVal sPath As String) As String
        Try
            If Not sPath.StartsWith("\") Then sPath = "\" & sPath
            If Not sPath.EndsWith("\") Then sPath = sPath & "\"
            Return Super.ExecuteScalar("SELECT a.versionID FROM versiontable a WHERE a.versionID > " & SqlNumber(sStartVersion) & " AND a.versionStatus = 0 AND EXISTS (SELECT 1 FROM fileversiontable, filelink, filetable WHERE fileversiontable.fileversionid = filelink.fileversionid AND filelink.versionID = a.versionID AND filetable.fileID = fileversiontable.fileID AND filetable.filePath = '" & SqlText(sPath) & "') ORDER BY versionID ASC LIMIT 1").ToString()
        Catch ex As Exception
            Return "-1"
        End Try
    End Function

    ''' <summary>
    ''' String record of one file. During a backup, filePath is relative to the source root and
    ''' fileRoot holds the root's directory name. Rows from GetFileList carry the stored catalog
    ''' path instead, an empty hash and fileRoot, and the reformatted version date.
    ''' </summary>
    Public Class FileTableRow
        Public versionID As String
        Public fileID As String
        Public fileName As String
        Public filePath As String
        Public fileSize As String
        Public fileDateCreated As String
        Public fileDateModified As String
        Public fileHash As String
        Public filePackage As String
        Public fileType As String
        Public fileStatus As String
        Public fileRoot As String
        Public fileVersionDate As String

        Public Sub New(ByVal sversionID As String, ByVal sfileID As String, ByVal sfileName As String, ByVal sfilePath As String, ByVal sfileSize As String, ByVal sfileDateCreated As String, ByVal sfileDateModified As String, ByVal sfileHash As String, ByVal sfilePackage As String, ByVal sfileType As String, ByVal sfileStatus As String, ByVal sfileRoot As String, Optional ByVal sFileVersionDate As String = "")
            versionID = sversionID
            fileID = sfileID
            fileName = sfileName
            filePath = sfilePath
            fileSize = sfileSize
            fileDateCreated = sfileDateCreated
            fileDateModified = sfileDateModified
            fileHash = sfileHash
            filePackage = sfilePackage
            fileType = sfileType
            fileStatus = sfileStatus
            fileRoot = sfileRoot
            fileVersionDate = sFileVersionDate
        End Sub
    End Class

    ''' <summary>
    ''' A source file as found on disk: filePath is its full directory and rootPath the configured
    ''' root it was found under.
    ''' </summary>
    Public Class FileTableRow2
        Public fileName As String
        Public filePath As String
        Public rootPath As String
        Public Sub New(ByVal sfileName As String, ByVal sfilePath As String, ByVal srootPath As String)
            fileName = sfileName
            filePath = sfilePath
            rootPath = srootPath
        End Sub
        Public ReadOnly Property fileNamePath As String
            Get
                Return Path.Combine(filePath, fileName)
            End Get
        End Property
    End Class


    ''' <summary>
    ''' These fields hand the inputs and the result between GetFileList and its worker thread.
    ''' </summary>
    Private _agfl_sVersion As String
    Private _agfl_sPath As String
    Private _agfl_return As List(Of FileTableRow)

    ''' <summary>
    ''' Runs the query on a separate thread while the calling thread keeps pumping window messages
    ''' with Application.DoEvents, then returns what the worker left in _agfl_return. The path gets
    ''' a leading and trailing "\" and is compared exactly, so only files directly in the folder are
    ''' listed.
    ''' </summary>
    Public Function GetFileList(ByVal sVersion As String, ByVal sPath As String) As List(Of FileTableRow)
        Dim returning As List(Of FileTableRow) = New List(Of FileTableRow)
        Try
            If Not sPath.StartsWith("\") Then sPath = "\" & sPath
            If Not sPath.EndsWith("\") Then sPath = sPath & "\"

            Dim thrGetFileList As New Thread(AddressOf asyncGetFileList)
            _agfl_sPath = sPath
            _agfl_sVersion = sVersion
            thrGetFileList.Start()
            While thrGetFileList.IsAlive
                Application.DoEvents()
            End While
            'Give back return list
            returning = _agfl_return

        Catch ex As Exception

        End Try

        Return returning
    End Function

    Private Sub asyncGetFileList()
        _agfl_return = New List(Of FileTableRow)
        Dim dbconn As SQLiteConnection = Super.GetDatabaseConnection()
        dbconn.Open()
        Dim dbCmd As SQLiteCommand = New SQLiteCommand("SELECT filelink.versionID, filetable.fileID, filetable.fileName, filetable.filePath, fileversiontable.fileSize, fileversiontable.fileDateCreated, fileversiontable.fileDateModified, fileversiontable.filePackage, fileversiontable.fileType, fileversiontable.fileStatus, versionDate FROM filetable, fileversiontable, filelink, versiontable WHERE filetable.filePath = @filePath AND filelink.versionID = @versionID AND filelink.fileversionID = fileversiontable.fileversionID AND filetable.fileID = fileversiontable.fileID AND versiontable.versionID = fileversiontable.filePackage ORDER BY fileName", dbconn)
        dbCmd.Parameters.AddWithValue("@filePath", _agfl_sPath)
        ' The version is converted with CLng, so a non-numeric version throws on the worker
        ' thread.
        dbCmd.Parameters.AddWithValue("@versionID", CLng(_agfl_sVersion))
        Dim dr As SQLiteDataReader = dbCmd.ExecuteReader()
        While dr.Read
            With dr
                Dim newRow As FileTableRow = New FileTableRow(.Item("versionID").ToString, .Item("fileID").ToString, .Item("fileName").ToString, .Item("filePath").ToString, .Item("fileSize").ToString, .Item("fileDateCreated").ToString, .Item("fileDateModified").ToString, "", .Item("filePackage").ToString, .Item("fileType").ToString, .Item("fileStatus").ToString, "", ReformatVersionDate(.Item("versionDate").ToString))
                _agfl_return.Add(newRow)
            End With
        End While
        dbconn.Close()

    End Sub

    ''' <summary>
    ''' Builds only the local plain-copy path, whatever the row's fileType. The leading "\" is
    ''' removed because Path.Combine would treat \R\Docs\ as rooted and drop the backup folder and
    ''' date.
    ''' </summary>
    Public Function getFileNameFromDrive(ByVal sPackageVersion As String, ByVal sFileName As String, ByVal sFilePath As String) As String
        Dim returner As String

        Dim versiondate As String = Super.ExecuteScalar("SELECT versionDate FROM versiontable WHERE versionID = " & SqlNumber(sPackageVersion)).ToString()
        returner = Super.DatabaseConfiguration.BackupFolder

        If sFilePath.StartsWith("\") Then sFilePath = Mid(sFilePath, 2)

        returner = Path.Combine(returner, versiondate)
        returner = Path.Combine(returner, sFilePath)
        returner = Path.Combine(returner, sFileName)

        Return returner
    End Function


    ''' <summary>
    ''' Gets the File name on drive, if the file type is temp - copies the file to tmp and set boolean to true
    ''' </summary>
    ''' <param name="sVersion">The version id which file should be searched</param>
    ''' <param name="sFileName">The filename</param>
    ''' <param name="sFilePath">The filepath</param>
    ''' <param name="isTemp">If the given file is a temporary file</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getFileNameFromDrive(ByVal sVersion As Integer, ByVal sFileName As String, ByVal sFilePath As String, Optional ByRef isTemp As Boolean = False) As String
        ' Type 1 gets its path on the backup medium directly. Types 2 to 6 are fetched into the
        ' temp folder and isTemp is set, so the caller knows the file is a copy. For type 1,
        ' isTemp is left as passed.
        Dim sdr As BackupEngine.ExecuteReaderResult = Super.ExecuteReader("SELECT fileversiontable.*, filetable.*, versiontable.versionDate FROM filetable, fileversiontable, versiontable, filelink WHERE filelink.fileversionID = fileversiontable.fileversionID AND filelink.versionID = " & sVersion.ToString() & " AND fileversiontable.filePackage = versiontable.versionID AND filetable.fileName LIKE '" & SqlText(sFileName) & "' AND filetable.filePath LIKE '" & SqlText(sFilePath) & "' AND fileversiontable.fileID = filetable.fileID LIMIT 1")
        Dim returning As String
        If sdr.sqlDataReader.Read() Then

            'fileType
            If sdr.sqlDataReader.Item("fileType") = "1" Then
                'If normal - fetch File in Backup
                returning = Super.DatabaseConfiguration.BackupFolder

                ' The leading "\" is removed for the same Path.Combine reason as in the other
                ' overload.
                If sFilePath.StartsWith("\") Then sFilePath = Mid(sFilePath, 2)

                returning = Path.Combine(returning, sdr.sqlDataReader.Item("versionDate").ToString())
                returning = Path.Combine(returning, sFilePath)
                returning = Path.Combine(returning, sFileName)
                sdr.sqlDataReader.Close()
                sdr.sqlConnection.Close()
                Return returning

            ElseIf (sdr.sqlDataReader.Item("fileType") = "2" Or sdr.sqlDataReader.Item("fileType") = "3" Or sdr.sqlDataReader.Item("fileType") = "4" Or sdr.sqlDataReader.Item("fileType") = "5" Or sdr.sqlDataReader.Item("fileType") = "6") Then
                isTemp = True
                returning = Path.GetTempPath()
                ' An old temp file of that name is removed first, because the zip branches of
                ' CopyFileFromDevice open their target with CreateNew and would fail on it.
                File.Delete(Path.Combine(returning, sFileName))
                CopyFileFromDevice(sdr, Path.GetTempPath)
                returning = Path.Combine(returning, sFileName)
                sdr.sqlDataReader.Close()
                sdr.sqlConnection.Close()
                Return returning
            End If

        Else
            sdr.sqlConnection.Close()
            Return ""
        End If
        ' Reached when the row's fileType is none of 1 to 6.
        Return ""
    End Function

    ''' <summary>
    ''' Finds the File in the latest Backup - Beginns from first column if more then one version exists
    ''' </summary>
    ''' <param name="sVersion">VersionID</param>
    ''' <param name="sFileName">The Filename to be searched</param>
    ''' <param name="sFilePath">The Filepath to be searched</param>
    ''' <returns>Temp Filename (Full Path) sucessful, empty if not found or error occured</returns>
    ''' <remarks></remarks>
    Public Function GetFileFromDevice(ByVal sVersion As String, ByVal sFileName As String, ByVal sFilePath As String) As String
        ' Always fetches through CopyFileFromDevice into the temp folder, plain copies included,
        ' using the first matching row. A fetch error is only recorded in _rb_notcopied, so the
        ' returned path may not exist.
        Try
            Dim tmp As String
            tmp = Path.GetTempPath
            Dim sdr As BackupEngine.ExecuteReaderResult = Super.ExecuteReader("SELECT filetable.*, versiontable.versionDate, fileversiontable.* FROM filetable, versiontable, fileversiontable, filelink WHERE filelink.fileversionID = fileversiontable.fileversionID AND fileversiontable.fileID = filetable.fileID AND filePackage = versiontable.versionID AND filelink.versionID = " & SqlNumber(sVersion) & " AND fileName LIKE '" & SqlText(sFileName) & "' AND filePath LIKE '" & SqlText(sFilePath) & "'")
            If sdr.sqlDataReader.Read() Then
                ' Clears any earlier temp file of that name, for the same CreateNew reason as
                ' above.
                File.Delete(Path.Combine(tmp, sdr.sqlDataReader.Item("fileName").ToString()))
                CopyFileFromDevice(sdr, tmp)
                tmp = Path.Combine(tmp, sdr.sqlDataReader.Item("fileName").ToString())
                sdr.sqlDataReader.Close()
                sdr.sqlConnection.Close()
                Return tmp
            Else
                sdr.sqlConnection.Close()
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

#End Region

#Region "Check Backup"
    Private _chb_version As String
    Private _chb_abort As Boolean = False
    ''' <summary>
    ''' The caller's list, filled with entries "path|code": 1 for a missing copy or an error, 2 for
    ''' a hash or size mismatch, 3 for a copy that can't be checked or has an unhandled fileType.
    ''' </summary>
    Private _chb_faultlist As List(Of String)
    Private _chb_thread As Thread
    Private _chb_result As ResultClass

    ''' <summary>
    ''' Stores the caller's list and status object for the thread and starts AsyncCheckBackup.
    ''' </summary>
    Public Function StartCheck(ByRef CheckFaultList As List(Of String), ByRef CheckBackupResult As BackupSystem.ResultClass) As Integer
        _chb_result = CheckBackupResult
        _chb_faultlist = CheckFaultList
        _chb_abort = False
        _chb_result._action = BackupSystem.ResultClass.Action.docheck


        _chb_thread = New Thread(New ThreadStart(AddressOf AsyncCheckBackup))
        _chb_thread.Start()
    End Function

    ''' <summary>
    ''' Worker of StartCheck. It visits every linked copy of every version and lets
    ''' CheckFileFromDevice add one entry per problem. Each link gives one row, so a copy shared by
    ''' several versions is checked once per linking version.
    ''' </summary>
    Public Sub AsyncCheckBackup()
        Try
            _chb_result._StatusText = "Datensicherung wird überprüft..."

            'Check MediumPath
            If Not CheckMedium(Super.DatabaseConfiguration.BackupFolder) Then
                _chb_result._status = BackupSystem.ResultClass.Status.failed
                Exit Sub
            End If

            'Get Count and Datareader for Files
            Dim idrFiles As Integer = Super.ExecuteScalar("SELECT COUNT(*) FROM filetable a, fileversiontable b, filelink c, versiontable d WHERE c.fileversionid = b.fileversionid And a.fileid = b.fileid and d.versionid = b.filepackage")

            ' The count uses the same joins as the reader below, so the bar ends at its maximum.
            _chb_result._pbTotalMax = idrFiles

            'Count and get Files
            Dim filedestination As String

            Dim dr As BackupEngine.ExecuteReaderResult
            Try
                ' A reader that can't be opened skips the loop, and the check then ends as stopped
                ' with no entries.
                dr = Super.ExecuteReader("SELECT a.*,b.*,d.versionDate FROM filetable a, fileversiontable b, filelink c, versiontable d WHERE c.fileversionid = b.fileversionid And a.fileid = b.fileid and d.versionid = b.filepackage")
            Catch ex As Exception
                dr = Nothing
                'Couldn't open File - databasefile corrupted?
            End Try
            If Not dr Is Nothing Then
                While dr.sqlDataReader.Read() And Not _chb_abort
                    _chb_result._pbTotal += 1
                    With dr.sqlDataReader
                        ' Local-form path of the copy, built as in restore, e.g.
                        ' BackupFolder\versionDate\R\Docs\a.txt.
                        filedestination = Super.DatabaseConfiguration.BackupFolder & "\" & .Item("versionDate").ToString() & .Item("filePath").ToString()
                        If filedestination.EndsWith("\") Then
                            filedestination &= .Item("fileName").ToString()
                        Else
                            filedestination &= "\" & .Item("fileName").ToString()
                        End If


                        _chb_result._SourceFile = filedestination

                        CheckFileFromDevice(filedestination, dr)
                    End With
                End While
                'Close dr
                dr.sqlConnection.Close()
            End If

            _chb_result._status = BackupSystem.ResultClass.Status.stopped
        Catch ex As Exception
            'Some Error occured

        End Try

    End Sub

    ''' <summary>
    ''' Types 1 and 2 are checked against the hash stored at backup, and type 3 against the stored
    ''' size on the server. Types 4 and 5 can't be checked and are listed with code 3.
    ''' </summary>
    Private Sub CheckFileFromDevice(ByVal BackupFileName As String, ByVal DatabaseEntry As BackupEngine.ExecuteReaderResult)
        Try
            ' The hash is rebuilt as MD5 of the size and modified-time text, the same way
            ' AsyncCreateBackup made it, so it can be compared with the stored value.
            If DatabaseEntry.sqlDataReader.Item("fileType").ToString() = "1" Or DatabaseEntry.sqlDataReader.Item("fileType").ToString() = "2" Then
                'Check Single and Zip Files  - Copy File
                ' A zip copy lies under the name plus .zip, and its one entry keeps the source's
                ' size and last-write time.
                Dim zipped As Boolean = DatabaseEntry.sqlDataReader.Item("fileType").ToString() = "2"
                If File.Exists(BackupFileName & If(zipped, ".zip", "")) Then
                    Dim filehash As String
                    If zipped Then
                        Using backupZip As ZipFile = Zip.ZipFile.Read(BackupFileName & ".zip")
                            filehash = BackupHelpClass.getMd5Hash(backupZip.Item(0).UncompressedSize & backupZip.Item(0).ModifiedTime.ToLocalTime())
                        End Using
                    Else
                        Dim finfo As FileInfo = New IO.FileInfo(BackupFileName)
                        filehash = BackupHelpClass.getMd5Hash(finfo.Length & finfo.LastWriteTime)
                    End If
                    ' A match means the copy still has the size and time recorded at backup.
                    If DatabaseEntry.sqlDataReader.Item("fileHash").ToString = filehash Then
                        'Hashbestätigung gefunden
                        Exit Sub
                    Else
                        'Hashfehler gefunden
                        _chb_faultlist.Add(BackupFileName & "|2")
                        Exit Sub
                    End If
                Else
                    'Datei fehlt?
                    _chb_faultlist.Add(BackupFileName & "|1")
                    Exit Sub
                End If


            ElseIf DatabaseEntry.sqlDataReader.Item("fileType").ToString() = "3" Then
                'Copy File Via Modern FTP - Check Filesize!
                Dim ftpcli As Utilities.FTP.FTPclient = New Utilities.FTP.FTPclient(Super.DatabaseConfiguration.ftpHost & ":" & Super.DatabaseConfiguration.ftpPort, Super.DatabaseConfiguration.ftpUser, Super.DatabaseConfiguration.ftpPass, False)
                ftpcli.CurrentDirectory = Super.DatabaseConfiguration.ftpFolder

                Dim newDir As String = Super.DatabaseConfiguration.ftpFolder & "/" & DatabaseEntry.sqlDataReader.Item("versionDate").ToString() & "/" & DatabaseEntry.sqlDataReader.Item("filePath").ToString
                newDir = newDir.Replace("\", "/")
                newDir = newDir.Replace("//", "/")
                ftpcli.CurrentDirectory = newDir

                ' Type 3 is judged by size only: the stored fileSize is compared with the server's
                ' size of the file.
                If CDbl(DatabaseEntry.sqlDataReader.Item("fileSize").ToString()) = ftpcli.GetFileSize(DatabaseEntry.sqlDataReader.Item("fileName").ToString) Then
                    'Filesize OK
                    Exit Sub
                Else
                    'False Filesize
                    _chb_faultlist.Add(BackupFileName.Replace(Super.DatabaseConfiguration.BackupFolder, "") & "|2")
                    Exit Sub
                End If

            ElseIf DatabaseEntry.sqlDataReader.Item("fileType").ToString() = "4" Or DatabaseEntry.sqlDataReader.Item("fileType").ToString() = "5" Then
                'No Check Possible FTP Compression or Encryption to be checked here
                _chb_faultlist.Add(BackupFileName & "|3")
                ' Listed with the full local-form path, while type 3 and unhandled types are
                ' listed without the BackupFolder prefix.
                Exit Sub

            Else
                'False Filetype
                _chb_faultlist.Add(BackupFileName.Replace(Super.DatabaseConfiguration.BackupFolder, "") & "|3")
                ' Type 6, the local encrypted copy, also lands here and is reported with code 3.
                Exit Sub

            End If
        Catch ex As Exception
            ' Any error, such as an unreadable zip, is listed with code 1.
            _chb_faultlist.Add(BackupFileName & "|1")
        End Try
    End Sub

    ''' <summary>
    ''' Read in the loop condition of AsyncCheckBackup, so the current copy finishes first.
    ''' </summary>
    Public Sub AbortCheck()
        _chb_abort = True
    End Sub


#End Region

#Region "Result and Info Classes"
    ''' <summary>
    ''' Holds the status information of a running action
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ResultClass
        ''' <summary>
        ''' Plain public fields: the worker thread writes them and the caller polls them.
        ''' </summary>
        Public _SourceFile As String
        Public _BackupFile As String
        Public _StatusTitle As String
        Public _StatusText As String
        ''' <summary>
        ''' _pbTotal counts handled items against _pbTotalMax, which each action sets from its own
        ''' item count.
        ''' </summary>
        Public _pbTotal As Integer = 0
        Public _pbTotalMax As Integer = 100
        ''' <summary>
        ''' True while the amount of work is unknown, for an indeterminate bar.
        ''' </summary>
        Public _pbMarqee As Boolean = False
        ''' <summary>
        ''' AsyncEditBackup and AsyncCheckBackup never set running; the other workers do.
        ''' </summary>
        Public _status As Status = Status.notstarted
        Public _action As Action
        ''' <summary>
        ''' A BackupErrorTable code, set on backup and restore failures (ERR_Device_not_writable,
        ''' ERR_Abort).
        ''' </summary>
        Public _error As Integer = 0

        Public Enum Action As Integer
            dobackup = 0
            dorestore = 1
            dodelete = 2
            dochange = 3
            docheck = 4
        End Enum

        Public Enum Status As Integer
            notstarted = 0
            running = 1
            stopped = 2
            failed = 3
        End Enum
    End Class

    ''' <summary>
    ''' Holds a file that could not be copied to the backup medium
    ''' </summary>
    ''' <remarks></remarks>
    Public Class filesnotcopied
        ''' <summary>
        ''' Holds everything CopyFileToDevice needs for a retry, including the live connection and
        ''' transaction. A retry is therefore only meaningful before AsyncCreateBackup commits or
        ''' rolls back.
        ''' </summary>
        Public _Exception As Exception
        Public _fileOrigin As FileTableRow2
        Public _File As FileTableRow
        Public _newVersionID As Double
        Public _newVersionDate As String
        Public _dbConn As SQLiteConnection
        Public _dbtrans As SQLiteTransaction
        Public _dbCmdInsert As SQLiteCommand

        Public Sub New(ByVal eException As Exception, ByVal fileOrigin As FileTableRow2, ByVal File As FileTableRow, ByVal newVersionID As Double, ByVal newVersionDate As String, ByVal dbconn As SQLiteConnection, ByVal dbtrans As SQLiteTransaction, ByVal dbCmdInsert As SQLiteCommand)
            _Exception = eException
            _fileOrigin = fileOrigin
            _File = File
            _newVersionID = newVersionID
            _newVersionDate = newVersionDate
            _dbConn = dbconn
            _dbtrans = dbtrans
            _dbCmdInsert = dbCmdInsert
        End Sub
    End Class

    ''' <summary>
    ''' Holds a file that could not be restored
    ''' </summary>
    ''' <remarks></remarks>
    Public Class filesnotcopied2
        ''' <summary>
        ''' _File is the local-form source path, and _Exception supplies the message shown in the
        ''' restore failure dialog.
        ''' </summary>
        Public _Exception As Exception
        Public _File As String
        Public _Destination As String

        Public Sub New(ByVal eException As Exception, ByVal File As String, ByVal Destination As String)
            _Exception = eException
            _File = File
            _Destination = Destination
        End Sub
    End Class
#End Region

End Class
