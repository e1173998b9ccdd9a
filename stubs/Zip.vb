' Stand-in for Ionic.Utils.Zip.ZipFile, the namespace of the old zip library that no registry
' serves. It has only what BackupSystem calls and hands the work on to DotNetZip (Ionic.Zip).
Namespace Global.Ionic.Utils.Zip

    Public Class ZipFile
        Implements IDisposable

        Private _zip As Global.Ionic.Zip.ZipFile

        Public Sub New(ByVal fileName As String)
            _zip = New Global.Ionic.Zip.ZipFile(fileName)
        End Sub

        Private Sub New(ByVal zip As Global.Ionic.Zip.ZipFile)
            _zip = zip
        End Sub

        Public Shared Function Read(ByVal fileName As String) As ZipFile
            Return New ZipFile(Global.Ionic.Zip.ZipFile.Read(fileName))
        End Function

        Public Sub AddFile(ByVal fileName As String, ByVal directoryPathInArchive As String)
            _zip.AddFile(fileName, directoryPathInArchive)
        End Sub

        Public Sub Save()
            _zip.Save()
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As Global.Ionic.Zip.ZipEntry
            Get
                Return _zip(index)
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            _zip.Dispose()
        End Sub
    End Class

End Namespace
