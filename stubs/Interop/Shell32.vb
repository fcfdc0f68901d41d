' Stand-in for the Windows shell automation library (Shell32 COM interop): only the class the add-on creates.
Namespace Global.Shell32
    Friend Class ShellClass
    End Class
End Namespace
