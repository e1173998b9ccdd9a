Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' Encrypts and decrypts whole files. The key is made from the password with a random salt; salt
''' and IV stand in front of the encrypted data, so Decode needs only the same password. Like a
''' copy, each result keeps the last-write time of its source, which the backup's hash is made of.
''' </summary>
Public Class clsCryptography

    Public Enum ALGO As Integer
        RIJNDAEL = 0
    End Enum

    Private _BitLen As Integer = 256

    ''' <summary>
    ''' The key length in bits: 128, 192 or 256.
    ''' </summary>
    Public Property BitLen() As Integer
        Get
            Return _BitLen
        End Get
        Set(ByVal value As Integer)
            _BitLen = value
        End Set
    End Property

    Public Sub Encode(ByVal SourceFile As String, ByVal TargetFile As String, ByVal Password As String, ByVal Algorithm As ALGO, ByVal BufferSize As Integer)
        Using source As New FileStream(SourceFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim salt(15) As Byte
            Using rng As New RNGCryptoServiceProvider
                rng.GetBytes(salt)
            End Using
            Using cipher As SymmetricAlgorithm = CreateAlgorithm(Password, salt)
                Using target As New FileStream(TargetFile, FileMode.Create, FileAccess.Write)
                    target.Write(salt, 0, salt.Length)
                    target.Write(cipher.IV, 0, cipher.IV.Length)
                    Using crypto As New CryptoStream(target, cipher.CreateEncryptor(), CryptoStreamMode.Write)
                        source.CopyTo(crypto, BufferSize)
                    End Using
                End Using
            End Using
        End Using
        File.SetLastWriteTime(TargetFile, File.GetLastWriteTime(SourceFile))
    End Sub

    ''' <summary>
    ''' A wrong password throws a CryptographicException at the end of the data.
    ''' </summary>
    Public Sub Decode(ByVal SourceFile As String, ByVal TargetFile As String, ByVal Password As String, ByVal Algorithm As ALGO, ByVal BufferSize As Integer)
        ' The source is opened first, so a missing source leaves an existing target untouched.
        Using source As New FileStream(SourceFile, FileMode.Open, FileAccess.Read)
            Dim salt(15) As Byte
            source.Read(salt, 0, salt.Length)
            Using cipher As SymmetricAlgorithm = CreateAlgorithm(Password, salt)
                Dim iv(cipher.BlockSize \ 8 - 1) As Byte
                source.Read(iv, 0, iv.Length)
                cipher.IV = iv
                Using crypto As New CryptoStream(source, cipher.CreateDecryptor(), CryptoStreamMode.Read)
                    Using target As New FileStream(TargetFile, FileMode.Create, FileAccess.Write)
                        crypto.CopyTo(target, BufferSize)
                    End Using
                End Using
            End Using
        End Using
        File.SetLastWriteTime(TargetFile, File.GetLastWriteTime(SourceFile))
    End Sub

    Private Function CreateAlgorithm(ByVal Password As String, ByVal Salt As Byte()) As SymmetricAlgorithm
        Dim cipher As New RijndaelManaged
        cipher.KeySize = _BitLen
        Using keyMaker As New Rfc2898DeriveBytes(Password, Salt, 10000)
            cipher.Key = keyMaker.GetBytes(_BitLen \ 8)
        End Using
        Return cipher
    End Function

End Class
