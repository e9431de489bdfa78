''' <summary>
''' Stand-in for Microsoft.VisualBasic's Shell, which under Mono turns every backslash of the path
''' into a slash and so finds no file whose name holds one (there a backslash is a plain character
''' of a file name). It starts the named file itself: a .exe under mono, anything else under /bin/sh.
''' The window style has no meaning there. Returns the process ID, as Shell does.
''' </summary>
Module MonoShell
    Friend Function Shell(ByVal PathName As String, ByVal Style As AppWinStyle) As Integer
        Dim fullName As String = IO.Path.GetFullPath(PathName)
        Dim host As String = If(fullName.ToLower.EndsWith(".exe"), "mono", "/bin/sh")
        Return Process.Start(host, """" & fullName & """").Id
    End Function
End Module
