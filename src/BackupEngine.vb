' Wraps one SQLite database file for the backup program, opening an existing file or, on request,
' creating it with its schema first. The constructor sets the path before running CreateDatabase
' and before building BackupConfiguration and BackupSystem with Me, so the path is already set
' when they receive the engine. Each query helper gets a fresh connection from
' GetDatabaseConnection on every call. ExecuteNonQuery and ExecuteScalar close that connection
' themselves, but ExecuteReader returns it still open, together with its reader, for the caller to
' close.
Imports System.Data.SQLite
Imports System.IO
Public Class BackupEngine

    Private _DatabaseFile As String
    Private _DatabaseConfiguration As BackupConfiguration
    Private _DatabaseSystem As BackupSystem

    Public ReadOnly Property DatabaseFile()
        Get
            Return _DatabaseFile
        End Get
    End Property

    Public Property DatabaseConfiguration() As BackupConfiguration
        Get
            Return _DatabaseConfiguration
        End Get
        Set(ByVal value As BackupConfiguration)
            _DatabaseConfiguration = value
        End Set
    End Property

    Public Property DatabaseSystem() As BackupSystem
        Get
            Return _DatabaseSystem
        End Get
        Set(ByVal value As BackupSystem)
            _DatabaseSystem = value
        End Set
    End Property


    ''' <summary>
    ''' Throws when the file is missing and CreateNew is False. When the file exists, CreateNew is
    ''' ignored and nothing is recreated.
    ''' </summary>
    Public Sub New(ByVal DatabaseFile As String, Optional ByVal CreateNew As Boolean = False)

        If File.Exists(DatabaseFile) Then
            _DatabaseFile = DatabaseFile
            _DatabaseConfiguration = New BackupConfiguration(Me)
            _DatabaseSystem = New BackupSystem(Me)
        ElseIf CreateNew = True Then
            ' The path must be assigned before CreateDatabase, which creates the file at
            ' _DatabaseFile and connects to it.
            _DatabaseFile = DatabaseFile
            Me.CreateDatabase()
            _DatabaseConfiguration = New BackupConfiguration(Me)
            _DatabaseSystem = New BackupSystem(Me)
        Else
            Throw New Exception("Datenbankdatei existiert nicht.")
        End If
    End Sub

    Private Sub CreateDatabase()
        ' CreateFile makes an empty database file first. Each following statement opens its own
        ' connection, so the tables are created one command at a time without a shared
        ' transaction.
        SQLiteConnection.CreateFile(_DatabaseFile)
        ' Configuration Table
        Me.ExecuteNonQuery("PRAGMA page_size=4096; CREATE TABLE configuration (confProperty NVARCHAR(20) PRIMARY KEY,confValue NVARCHAR(255));")
        ' File Table
        Me.ExecuteNonQuery("CREATE TABLE filelink (fileversionID INTEGER, versionID INTEGER);")
        Me.ExecuteNonQuery("CREATE TABLE filetable (fileID INTEGER PRIMARY KEY, fileName TEXT, filePath TEXT);")
        Me.ExecuteNonQuery("CREATE TABLE fileversiontable (fileversionID INTEGER PRIMARY KEY, fileStatus INTEGER, fileType INTEGER, fileHash VARCHAR(255), fileDateModified DATE, fileDateCreated DATE, fileSize DOUBLE, filePackage INTEGER, fileID INTEGER);")
        ' Schedule Table
        Me.ExecuteNonQuery("CREATE TABLE schedule (timType INT,timDate TEXT);")
        ' Version Table
        Me.ExecuteNonQuery("CREATE TABLE versiontable (versionID INTEGER PRIMARY KEY AUTOINCREMENT,versionDate VARCHAR(255),versionTitle VARCHAR(255),versionDescription TEXT,versionType INT,versionStatus INT,versionStable INT);")
        ' Index auf die datei
        Me.ExecuteNonQuery("CREATE INDEX fileHash ON fileversiontable(fileHash ASC); CREATE INDEX fileName ON filetable(fileName); CREATE INDEX filePath ON filetable(filePath);")

    End Sub

    Public Function GetDatabaseConnection() As SQLiteConnection
        Try
            ' The connection is built but not opened here. DateTimeFormat=CurrentCulture makes
            ' dates use the current culture's format.
            Return New SQLiteConnection("Data Source=" & _DatabaseFile & ";DateTimeFormat=CurrentCulture")
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function ExecuteNonQuery(ByVal cmdText As String) As Integer
        Dim sqlConnection As SQLiteConnection = Nothing
        Dim sqlCommand As SQLiteCommand

        sqlConnection = Me.GetDatabaseConnection
        ' Open is called before the Try, so if opening fails the Finally below does not run.
        sqlConnection.Open()
        Try
            sqlCommand = New SQLiteCommand(cmdText, sqlConnection)
            ' The Finally closes the connection even when the command throws. The returned value
            ' is the number of rows affected.
            Return sqlCommand.ExecuteNonQuery()
        Finally
            sqlConnection.Close()
        End Try

    End Function

    Public Function ExecuteScalar(ByVal cmdText As String) As Object
        Dim sqlConnection As SQLiteConnection = Nothing
        Dim sqlCommand As SQLiteCommand
        sqlConnection = Me.GetDatabaseConnection
        sqlConnection.Open()
        Try
            sqlCommand = New SQLiteCommand(cmdText, sqlConnection)
            ' Gives the first column of the first row, and the connection is closed before the
            ' caller uses the value.
            Return sqlCommand.ExecuteScalar
        Finally
            sqlConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Pairs a reader with the connection it reads from, because that connection stays open after
    ''' ExecuteReader returns and the caller must close it.
    ''' </summary>
    Public Class ExecuteReaderResult
        Public sqlConnection As SQLiteConnection
        Public sqlDataReader As SQLiteDataReader
    End Class

    Public Function ExecuteReader(ByVal cmdText As String) As ExecuteReaderResult
        Dim sqlConnection As SQLiteConnection = Nothing
        Try
            Dim sqlCommand As SQLiteCommand
            Dim returnObject As New ExecuteReaderResult
            sqlConnection = Me.GetDatabaseConnection
            sqlConnection.Open()
            sqlCommand = New SQLiteCommand(cmdText, sqlConnection)
            returnObject.sqlConnection = sqlConnection
            returnObject.sqlDataReader = sqlCommand.ExecuteReader
            Return returnObject
        Catch ex As Exception
            ' On failure the connection is closed here, since no result object reaches the caller
            ' to close it.
            If sqlConnection IsNot Nothing Then sqlConnection.Close()
            Throw ex
        End Try

    End Function

   
End Class
