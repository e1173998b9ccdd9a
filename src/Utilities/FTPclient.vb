Imports System.IO
Imports System.Net

Namespace Utilities.FTP

    ''' <summary>
    ''' The FTP medium, over System.Net's FtpWebRequest. Folder arguments are paths from the root
    ''' of the login; file names are taken in CurrentDirectory. Both may use \ or / as separator.
    ''' </summary>
    Public Class FTPclient

        Private _Hostname As String
        Private _Username As String
        Private _Password As String
        Private _KeepAlive As Boolean
        Private _CurrentDirectory As String = "/"

        ''' <param name="Hostname">host or host:port</param>
        Public Sub New(ByVal Hostname As String, ByVal Username As String, ByVal Password As String, ByVal KeepAlive As Boolean)
            _Hostname = Hostname
            _Username = Username
            _Password = Password
            _KeepAlive = KeepAlive
        End Sub

        Public Property CurrentDirectory() As String
            Get
                Return _CurrentDirectory
            End Get
            Set(ByVal value As String)
                _CurrentDirectory = FolderPath(value)
            End Set
        End Property

        ''' <summary>
        ''' False when the folder can't be listed: it is missing, or the login fails.
        ''' </summary>
        Public Function FtpDirectoryExists(ByVal dirPath As String) As Boolean
            Try
                GetResponse(FolderPath(dirPath), WebRequestMethods.Ftp.ListDirectory).Close()
                Return True
            Catch ex As WebException
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Makes the folder and each folder above it that is missing.
        ''' </summary>
        Public Sub FtpCreateDirectorySubdir(ByVal dirPath As String)
            Dim current As String = "/"
            For Each part As String In FolderPath(dirPath).Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
                current &= part & "/"
                If Not FtpDirectoryExists(current) Then
                    GetResponse(current, WebRequestMethods.Ftp.MakeDirectory).Close()
                End If
            Next
        End Sub

        ''' <summary>
        ''' Puts the local file into CurrentDirectory, under its own name when TargetFilename is "".
        ''' </summary>
        Public Sub Upload(ByVal LocalFilename As String, ByVal TargetFilename As String)
            If TargetFilename = "" Then TargetFilename = Path.GetFileName(LocalFilename)
            Dim request As FtpWebRequest = CreateRequest(_CurrentDirectory & TargetFilename, WebRequestMethods.Ftp.UploadFile)
            Using source As New FileStream(LocalFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                request.ContentLength = source.Length
                Using target As Stream = request.GetRequestStream()
                    source.CopyTo(target)
                End Using
            End Using
            request.GetResponse().Close()
        End Sub

        Public Sub Download(ByVal SourceFilename As String, ByVal LocalFilename As String, ByVal PermitOverwrite As Boolean)
            If Not PermitOverwrite AndAlso File.Exists(LocalFilename) Then
                Throw New IOException("Die Datei " & LocalFilename & " existiert bereits.")
            End If
            Using response As WebResponse = GetResponse(_CurrentDirectory & SourceFilename, WebRequestMethods.Ftp.DownloadFile)
                Using source As Stream = response.GetResponseStream()
                    Using target As New FileStream(LocalFilename, FileMode.Create, FileAccess.Write)
                        source.CopyTo(target)
                    End Using
                End Using
            End Using
        End Sub

        Public Sub FtpDelete(ByVal Filename As String)
            GetResponse(_CurrentDirectory & Filename, WebRequestMethods.Ftp.DeleteFile).Close()
        End Sub

        ''' <summary>
        ''' Removes the folder if it is empty; False when it can't be removed.
        ''' </summary>
        Public Function FtpDeleteDirectory(ByVal dirPath As String) As Boolean
            Try
                GetResponse(FolderPath(dirPath).TrimEnd("/"c), WebRequestMethods.Ftp.RemoveDirectory).Close()
                Return True
            Catch ex As WebException
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The size is counted from the download: Mono's FtpWebRequest asks SIZE in ASCII mode, which
        ''' servers may refuse.
        ''' </summary>
        Public Function GetFileSize(ByVal Filename As String) As Long
            Dim size As Long = 0
            Dim buffer(8191) As Byte
            Using response As WebResponse = GetResponse(_CurrentDirectory & Filename, WebRequestMethods.Ftp.DownloadFile)
                Using source As Stream = response.GetResponseStream()
                    Dim count As Integer = source.Read(buffer, 0, buffer.Length)
                    While count > 0
                        size += count
                        count = source.Read(buffer, 0, buffer.Length)
                    End While
                End Using
            End Using
            Return size
        End Function

        ''' <summary>
        ''' Gives the folder as /a/b/: backslashes become slashes, and doubled slashes one.
        ''' </summary>
        Private Function FolderPath(ByVal dirPath As String) As String
            dirPath = "/" & dirPath.Replace("\", "/") & "/"
            While dirPath.Contains("//")
                dirPath = dirPath.Replace("//", "/")
            End While
            Return dirPath
        End Function

        Private Function CreateRequest(ByVal remotePath As String, ByVal method As String) As FtpWebRequest
            Dim request As FtpWebRequest = CType(WebRequest.Create(New Uri("ftp://" & _Hostname & remotePath)), FtpWebRequest)
            request.Method = method
            request.Credentials = New NetworkCredential(_Username, _Password)
            request.UseBinary = True
            request.UsePassive = True
            request.KeepAlive = _KeepAlive
            Return request
        End Function

        Private Function GetResponse(ByVal remotePath As String, ByVal method As String) As WebResponse
            Return CreateRequest(remotePath, method).GetResponse()
        End Function

    End Class

End Namespace
