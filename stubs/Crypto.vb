' Stand-in for the product's controls library (Welnomex.BackupService.Controls), which is not
' here. Only Crypto.ToInsecureString is called; it really turns the SecureString into its text.
Imports System.Security

Namespace Global.Welnomex.BackupService.Controls

    Public Module Crypto
        Public Function ToInsecureString(ByVal input As SecureString) As String
            Return New System.Net.NetworkCredential("", input).Password
        End Function
    End Module

End Namespace
