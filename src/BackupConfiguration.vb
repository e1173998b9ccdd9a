Imports System.Data.SQLite
''' <summary>
''' The settings of a backup, each kept as one row (confProperty, confValue) in the catalogue's
''' configuration table. A value that was never set reads as "".
''' </summary>
Public Class BackupConfiguration

    'The Superclass is the mainclass, for access to the database
    Private Super As BackupEngine

    ''' <summary>
    ''' Keeps the engine only to ask it for connections, because every read and every write opens
    ''' its own connection. The engine must therefore be able to hand out connections for as long as
    ''' this object is used.
    ''' </summary>
    Public Sub New(ByVal SuperClass As BackupEngine)
        Super = SuperClass
    End Sub

    ''' <summary>
    ''' Each call opens a connection, runs one query, and disposes the connection again. Reading
    ''' several settings costs one round trip each, and nothing is cached between calls.
    ''' </summary>
    Private Function GetValue(ByVal sProperty As String) As String
        Using sqlConnection As SQLiteConnection = Super.GetDatabaseConnection()
            sqlConnection.Open()
            Using sqlCommand As New SQLiteCommand("SELECT confValue FROM configuration WHERE confProperty = @confProperty", sqlConnection)
                sqlCommand.Parameters.AddWithValue("@confProperty", sProperty)
                Dim result As Object = sqlCommand.ExecuteScalar()
                ' ExecuteScalar gives Nothing when no row has the key, and DBNull when the value
                ' column is NULL. Both become "", so callers never get Nothing and can't tell a
                ' missing setting from one set to "".
                If result Is Nothing OrElse IsDBNull(result) Then Return ""
                Return result.ToString()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' INSERT OR REPLACE overwrites an earlier row only when confProperty is unique in the table.
    ''' The catalogue test writes Compression twice and reads back "1", which shows the second write
    ''' wins.
    ''' </summary>
    Private Sub SetValue(ByVal sProperty As String, ByVal sValue As String)
        Using sqlConnection As SQLiteConnection = Super.GetDatabaseConnection()
            sqlConnection.Open()
            Using sqlCommand As New SQLiteCommand("INSERT OR REPLACE INTO configuration (confProperty, confValue) VALUES (@confProperty, @confValue)", sqlConnection)
                ' Binding key and value as parameters stores text with quotes as given. The test
                ' value "x = 'it''s'" reads back unchanged.
                sqlCommand.Parameters.AddWithValue("@confProperty", sProperty)
                ' Nothing is written as "", which matches what GetValue gives back for a missing
                ' row.
                sqlCommand.Parameters.AddWithValue("@confValue", If(sValue, ""))
                sqlCommand.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Property MediumType() As String
        Get
            Return GetValue("MediumType")
        End Get
        Set(ByVal value As String)
            SetValue("MediumType", value)
        End Set
    End Property

    ''' <summary>
    ''' After a backup, the catalogue file backup.bshdb is also found in this folder, as the first
    ''' backup test checks.
    ''' </summary>
    Public Property BackupFolder() As String
        Get
            Return GetValue("BackupFolder")
        End Get
        Set(ByVal value As String)
            SetValue("BackupFolder", value)
        End Set
    End Property

    Public Property SourceFolder() As String
        Get
            Return GetValue("SourceFolder")
        End Get
        Set(ByVal value As String)
            SetValue("SourceFolder", value)
        End Set
    End Property

    ''' <summary>
    ''' Entries are split by "|". The test excludes "\R\Temp" together with "Nirgends", a name that
    ''' matches no folder, and the backup still succeeds.
    ''' </summary>
    Public Property ExcludeFolder() As String
        Get
            Return GetValue("ExcludeFolder")
        End Get
        Set(ByVal value As String)
            SetValue("ExcludeFolder", value)
        End Set
    End Property

    ''' <summary>
    ''' Extensions are given without dots and split by "|". "tmp" also leaves out "d.TMP", so case
    ''' does not matter.
    ''' </summary>
    Public Property ExcludeFileTypes() As String
        Get
            Return GetValue("ExcludeFileTypes")
        End Get
        Set(ByVal value As String)
            SetValue("ExcludeFileTypes", value)
        End Set
    End Property

    ''' <summary>
    ''' With "1", a file of 1,048,577 bytes is left out while files of a few bytes stay.
    ''' </summary>
    Public Property ExcludeFileBigger() As String
        Get
            Return GetValue("ExcludeFileBigger")
        End Get
        Set(ByVal value As String)
            SetValue("ExcludeFileBigger", value)
        End Set
    End Property

    Public Property Compression() As String
        Get
            Return GetValue("Compression")
        End Get
        Set(ByVal value As String)
            SetValue("Compression", value)
        End Set
    End Property

    Public Property Encrypt() As String
        Get
            Return GetValue("Encrypt")
        End Get
        Set(ByVal value As String)
            SetValue("Encrypt", value)
        End Set
    End Property

    ''' <summary>
    ''' The tests store the MD5 hash of the password here. A successful StartEdit clears it to "",
    ''' and a failed one leaves it as it was.
    ''' </summary>
    Public Property EncryptPassMD5() As String
        Get
            Return GetValue("EncryptPassMD5")
        End Get
        Set(ByVal value As String)
            SetValue("EncryptPassMD5", value)
        End Set
    End Property

    Public Property FreeSpace() As String
        Get
            Return GetValue("FreeSpace")
        End Get
        Set(ByVal value As String)
            SetValue("FreeSpace", value)
        End Set
    End Property

    Public Property ftpHost() As String
        Get
            Return GetValue("ftpHost")
        End Get
        Set(ByVal value As String)
            SetValue("ftpHost", value)
        End Set
    End Property

    Public Property ftpPort() As String
        Get
            Return GetValue("ftpPort")
        End Get
        Set(ByVal value As String)
            SetValue("ftpPort", value)
        End Set
    End Property

    Public Property ftpUser() As String
        Get
            Return GetValue("ftpUser")
        End Get
        Set(ByVal value As String)
            SetValue("ftpUser", value)
        End Set
    End Property

    Public Property ftpPass() As String
        Get
            Return GetValue("ftpPass")
        End Get
        Set(ByVal value As String)
            SetValue("ftpPass", value)
        End Set
    End Property

    Public Property ftpFolder() As String
        Get
            Return GetValue("ftpFolder")
        End Get
        Set(ByVal value As String)
            SetValue("ftpFolder", value)
        End Set
    End Property

End Class
