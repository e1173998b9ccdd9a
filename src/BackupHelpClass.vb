Imports System
Imports System.IO
Imports System.Security
Imports System.Text
Imports System.Security.Cryptography
Public Module BackupHelpClass

    ''' <summary>
    ''' Returns the last segment of a backslash path, ignoring one trailing backslash. Example:
    ''' C:\Data\Photos\ gives Photos, and C:\ gives C:.
    ''' </summary>
    Public Function getRealDirectoryName(ByVal FileName As String) As String
        ' The system's own separator counts as a backslash, so /data/Photos gives Photos too.
        FileName = FileName.Replace(Path.DirectorySeparatorChar, "\")
        If FileName.EndsWith("\") Then
            FileName = Mid(FileName, 1, Len(FileName) - 1)
        End If
        ' InStrRev returns 0 when there is no backslash, so Mid starts at 1 and keeps the whole
        ' string.
        FileName = Mid$(FileName, InStrRev(FileName, "\", , CompareMethod.Text) + 1)
        Return FileName
    End Function

    Public Function generateHash(ByVal fileName As String) As String
        Return MD5FileHash(fileName)
    End Function

    ''' <summary>
    ''' Bytes come from the system ANSI code page, so the same text can hash differently under
    ''' another code page.
    ''' </summary>
    Public Function getMd5Hash(ByVal input As String) As String
        Dim md5Hasher As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create

        ' Convert the input string to a byte array and compute the hash. 
        Dim data As Byte() = md5Hasher.ComputeHash(Text.Encoding.Default.GetBytes(input))

        ' Create a new StringBuilder to collect the bytes 
        ' and create a string.
        Dim sBuilder As StringBuilder = New StringBuilder()

        ' Loop through each byte of the hashed data  
        ' and format each one as a hexadecimal string. 
        Dim i As Integer
        For i = 0 To data.Length - 1
            ' x2 gives two lowercase hex digits per byte, 32 characters in all.
            sBuilder.Append(data(i).ToString("x2"))
        Next

        ' Return the hexadecimal string. 
        Return sBuilder.ToString()
    End Function


    ''' <summary>
    ''' Output is uppercase hex, unlike getMd5Hash, so the two results must not be compared as
    ''' strings.
    ''' </summary>
    Public Function MD5FileHash(ByVal sFile As String) As String
        Dim md5Obj As New System.Security.Cryptography.MD5CryptoServiceProvider()
        Dim bytesToHash() As Byte
        Dim result As String = ""
        Dim byteHash As String = ""

        'read file 
        Using fs As New System.IO.FileStream(sFile, _
          IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite, 8192)
            ' The stream allows other readers and writers, so files that are open elsewhere can
            ' still be hashed.
            md5Obj.ComputeHash(fs)
        End Using
        bytesToHash = md5Obj.Hash

     
        Dim b As Integer
        For b = 0 To bytesToHash.Length - 1
            byteHash = Hex(bytesToHash(b))
            ' Hex drops leading zeros, so a byte of 10 gives A and is padded to 0A to keep 32
            ' characters.
            If Len(byteHash) = 1 Then byteHash = "0" & byteHash
            result &= byteHash
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns full file paths under Root. Folders that fail to list are skipped, so the list can
    ''' be partial.
    ''' </summary>
    Public Function GetLocalFileList(ByVal Root As String, Optional ByVal SubFolders As Boolean = True) As List(Of String)
        Dim outList As New List(Of String)

        SeekFiles(Root, outList, SubFolders)

        Return outList

    End Function

    Private Sub SeekFiles(ByVal Root As String, ByRef FileArray As List(Of String), ByVal SubFolders As Boolean)

        Try
            Dim filename As String
            For Each filename In Directory.GetFiles(Root)
                FileArray.Add(filename)
            Next filename
            If SubFolders Then
                Dim subDir As String
                For Each subdir In Directory.GetDirectories(Root)
                    Try

                        Dim di As New DirectoryInfo(subdir)
                        ' Folders marked System or Temporary are skipped.
                        If (di.Attributes And (FileAttributes.System Or FileAttributes.Temporary)) = 0 Then
                            SeekFiles(subdir, FileArray, SubFolders)
                        End If

                    Catch ex As Exception
                    End Try
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

End Module
