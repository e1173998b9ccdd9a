' Copies a file by calling CopyFileWithVSS on a RemoteObject reached over an IPC remoting channel.
' Each call registers its own channel and removes it again in Finally. Failure comes back as
' False, with the cause in the ByRef Exception.
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Ipc
Imports BSHService

Module VSS

    Public Function PerformVSSCopy(ByVal sFilename As String, ByVal sDestFile As String, ByRef Exception As System.Exception) As Boolean
        Dim c As New IpcChannel
        Try
            ChannelServices.RegisterChannel(c)

            Dim e As New WellKnownClientTypeEntry(GetType(RemoteObject), "ipc://BSHService1000/BSHRemoteObj")

            Try
                ' A second registration of the same client type throws, so later calls ignore that
                ' error.
                RemotingConfiguration.RegisterWellKnownClientType(e)
            Catch ex As Exception
            End Try

            Dim o As New RemoteObject

            ' The first argument is the folder of the running assembly.
            Dim Result As Boolean = CBool(o.CopyFileWithVSS(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location), sFilename, sDestFile))
            If Result = False Then
                Exception = o.getError

                Try : ChannelServices.UnregisterChannel(c) : Catch ex As Exception : End Try
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            ' Errors from the channel setup or the remote call arrive here.
            Exception = ex
            Return False
        Finally
            Try : ChannelServices.UnregisterChannel(c) : Catch ex As Exception : End Try
        End Try
    End Function

End Module
