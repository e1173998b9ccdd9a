Imports System.Security

Public Class Network

    ''' <summary>
    ''' Runs net use so the share accepts these credentials; it waits for net to exit, but a failed
    ''' connection is not reported.
    ''' </summary>
    Public Shared Sub EnsureCredentials(path As String, username As String, password As SecureString)
        Dim command As String = "use """ & path & """ /user:""" & username & """ """ & Welnomex.BackupService.Controls.Crypto.ToInsecureString(password) & """"
        Dim processInfo As New ProcessStartInfo("net", command)

        processInfo.CreateNoWindow = True
        processInfo.UseShellExecute = False

        Dim proc As Process = Process.Start(processInfo)
        proc.WaitForExit()
    End Sub

End Class
