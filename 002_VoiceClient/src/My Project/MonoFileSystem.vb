' Stand-in for one member of Microsoft.VisualBasic that fails under Mono: there
' My.Computer.FileSystem.DeleteFile with UI and recycle options looks for a directory of that name
' and never deletes the file. The program's other call, CopyFile, is handed on to the runtime.
Namespace My
    Partial Friend Class MyComputer
        Public Shadows ReadOnly Property FileSystem As MonoFileSystem
            Get
                Return New MonoFileSystem
            End Get
        End Property
    End Class

    Friend Class MonoFileSystem
        Public Sub CopyFile(ByVal sourceFileName As String, ByVal destinationFileName As String, ByVal overwrite As Boolean)
            FileIO.FileSystem.CopyFile(sourceFileName, destinationFileName, overwrite)
        End Sub

        ''' <summary>There is no dialog and no recycle bin here: the file is deleted.</summary>
        Public Sub DeleteFile(ByVal file As String, ByVal showUI As FileIO.UIOption, ByVal recycle As FileIO.RecycleOption)
            IO.File.Delete(file)
        End Sub
    End Class
End Namespace
