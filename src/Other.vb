' Helpers that split paths at the last backslash, round-trip text through Base64 using the system
' default code page, and parse time strings to local time.
Imports System.Text


Module Other

    Function GetFileName(ByVal strPfad As String) As String
        ' With no backslash InStrRev gives 0, so the whole string comes back; for "C:\a\b.txt"
        ' (length 10, last backslash at 5) Right takes 5 characters, giving "b.txt".
        Return Right(strPfad, Len(strPfad) - InStrRev(strPfad, "\"))
    End Function

    Function GetDirectoryName(ByVal strFilename As String) As String
        ' The trailing backslash is kept, and a name without any backslash gives an empty string.
        Return Left(strFilename, InStrRev(strFilename, "\"))
    End Function

    Public Function ToBase64(ByVal sText As String) As String
        Dim bText() As Byte = System.Text.Encoding.Default.GetBytes(sText)
        Return Convert.ToBase64String(bText)
    End Function

    Public Function FromBase64(ByVal sText As String) As String
        Try
            Dim b As Byte() = Convert.FromBase64String(sText)
            Return System.Text.Encoding.Default.GetString(b)
        Catch ex As Exception
            ' Input that is not valid Base64 is passed back unchanged.
            Return sText
        End Try
    End Function

    Public Function ToLocalTime(ByVal time As String) As DateTime
        Return DateTime.Parse(time).ToLocalTime()
    End Function

End Module
