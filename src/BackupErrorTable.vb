''' <summary>
''' Numeric error codes: 1 for an unwritable device, 2 for abort.
''' </summary>
Module BackupErrorTable
    Public Const ERR_Device_not_writable As Integer = 1
    Public Const ERR_Abort As Integer = 2
End Module
