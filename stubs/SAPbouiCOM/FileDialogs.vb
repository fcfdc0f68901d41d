' Stand-in for the user at the add-on's Windows file dialogs (Mono's dialog form of a FileDialog):
' the console answers them with a path; the chosen name comes back Windows-style, as on the host.
Imports System.Reflection
Imports WF = System.Windows.Forms

Friend Module FileDialogs
    Private Const B As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    Private Function Open() As WF.Form()
        Do
            Try
                Return WF.Application.OpenForms.Cast(Of WF.Form).Where(Function(f) f.Visible).ToArray
            Catch ex As InvalidOperationException
            End Try
        Loop
    End Function

    ' The file dialog now shown, Nothing if none.
    Friend Function Shown() As WF.Form
        Return Open().FirstOrDefault(Function(f) TypeOf f.GetType.GetField("owner", B)?.GetValue(f) Is WF.FileDialog)
    End Function

    ' A window class of the add-on's own (not the waiter's plain Form) open on a thread of its own: it is still working.
    Friend Function Busy(ui As Threading.Thread) As Boolean
        Return Open().Any(Function(f) f.GetType IsNot GetType(WF.Form) AndAlso GetType(WF.Control).GetField("creator_thread", B)?.GetValue(f) IsNot ui)
    End Function

    Friend Function Title(f As WF.Form) As String
        Dim d As WF.FileDialog = f.GetType.GetField("owner", B).GetValue(f)
        Return d.Title & " [" & d.Filter & "]"
    End Function

    ' Opens the file at path (either slash); an empty path or a missing file cancels the dialog.
    Friend Sub Answer(f As WF.Form, path As String)
        Dim d As WF.FileDialog = f.GetType.GetField("owner", B).GetValue(f)
        path = path.Trim
        If path <> "" AndAlso Not IO.File.Exists(path.Replace("\", "/")) Then Host.Print("ERROR: no file " & path) : path = ""
        Dim bt = Function(n As String) CType(GetType(WF.FileDialog).GetField(n, B).GetValue(d), WF.Button)
        f.Invoke(Sub()
                     If path = "" Then bt("cancelButton").PerformClick() : Return
                     CType(GetType(WF.FileDialog).GetField("fileNameComboBox", B).GetValue(d), WF.ComboBox).Text = path.Replace("\", "/")
                     bt("openSaveButton").PerformClick()
                     If d.FileNames.Length > 0 Then d.FileName = path.Replace("/", "\")
                 End Sub)
    End Sub
End Module
