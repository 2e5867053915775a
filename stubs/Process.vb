' Stand-in for System.Diagnostics.Process, whose Start(fileName) Mono runs only for programs: a
' document gives "Access denied". Compiled into AssinadorLivre only when not building on Windows,
' where a class of the same full name takes precedence over the library's. It holds only the member
' the program calls, and hands the file to the desktop's viewer through xdg-open.
Namespace Global.System.Diagnostics

    Friend NotInheritable Class Process

        Public Shared Sub Start(fileName As String)
            ' The window's "folder\name" paths are written by MONO_IOMAP=all as "folder/name".
            Shell("xdg-open """ & fileName.Replace("\"c, "/"c) & """", AppWinStyle.NormalFocus)
        End Sub

    End Class

End Namespace
