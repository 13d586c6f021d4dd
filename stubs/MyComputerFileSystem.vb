' Stand-in for My.Computer.FileSystem.DeleteFile: Mono's Visual Basic run-time deletes a directory
' instead of the file there, so this one member hands on to FileIO.FileSystem.DeleteFile.
Namespace My
    Partial Friend Class MyComputer
        Private ReadOnly _fileSystem As New MyFileSystem

        Public Shadows ReadOnly Property FileSystem() As MyFileSystem
            Get
                Return _fileSystem
            End Get
        End Property
    End Class

    Friend Class MyFileSystem
        Public Sub DeleteFile(ByVal file As String, ByVal showUI As FileIO.UIOption, ByVal recycle As FileIO.RecycleOption)
            FileIO.FileSystem.DeleteFile(file, showUI, recycle)
        End Sub
    End Class
End Namespace
