Imports System.Security

Public Class Network

    ''' <summary>
    ''' Runs net use so the share accepts these credentials; it waits for net to exit, but a failed
    ''' connection is not reported.
    ''' </summary>
    Public Shared Sub EnsureCredentials(path As String, username As String, password As SecureString)
        Dim command As String = "use " & Quote(path) & " /user:" & Quote(username) & " " & Quote(Welnomex.BackupService.Controls.Crypto.ToInsecureString(password))
        Dim processInfo As New ProcessStartInfo("net", command)

        processInfo.CreateNoWindow = True
        processInfo.UseShellExecute = False

        Using proc As Process = Process.Start(processInfo)
            proc.WaitForExit()
        End Using
    End Sub

    ''' <summary>
    ''' Quotes one argument so that net gets it as it is: a quote and the backslashes before it are
    ''' escaped, and so are the backslashes before the closing quote.
    ''' </summary>
    Private Shared Function Quote(ByVal argument As String) As String
        Return """" & Text.RegularExpressions.Regex.Replace(Text.RegularExpressions.Regex.Replace(argument, "(\\*)""", "$1$1\"""), "(\\+)$", "$1$1") & """"
    End Function

End Class
