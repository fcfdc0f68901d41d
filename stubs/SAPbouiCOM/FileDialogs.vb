' Stand-in for the user at the add-on's Windows file dialogs (Mono's dialog form of a FileDialog):
' the console answers them with a path; the chosen name comes back Windows-style, as on the host.
Imports System.Reflection
Imports System.Windows.Forms

Friend Module FileDialogs
    Private Const B As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    Private Function Open() As Form()
        Do
            Try
                Return Application.OpenForms.Cast(Of Form).Where(Function(f) f.Visible).ToArray
            Catch ex As InvalidOperationException
            End Try
        Loop
    End Function

    ' The file dialog now shown, Nothing if none.
    Friend Function Shown() As Form
        Return Open().FirstOrDefault(Function(f) TypeOf f.GetType.GetField("owner", B)?.GetValue(f) Is FileDialog)
    End Function

    ' A window class of the add-on's own (not the waiter's plain Form) open on a thread of its own: it is still working.
    Friend Function Busy(ui As Threading.Thread) As Boolean
        Return Open().Any(Function(f) f.GetType IsNot GetType(Form) AndAlso GetType(Control).GetField("creator_thread", B)?.GetValue(f) IsNot ui)
    End Function

    Friend Function Title(f As Form) As String
        Dim d As FileDialog = f.GetType.GetField("owner", B).GetValue(f)
        Return d.Title & " [" & d.Filter & "]"
    End Function

    ' Opens the file at path (either slash), or cancels the dialog when path is empty.
    Friend Sub Answer(f As Form, path As String)
        Dim d As FileDialog = f.GetType.GetField("owner", B).GetValue(f)
        Dim bt = Function(n As String) CType(GetType(FileDialog).GetField(n, B).GetValue(d), Button)
        f.Invoke(Sub()
                     If path.Trim = "" Then bt("cancelButton").PerformClick() : Return
                     CType(GetType(FileDialog).GetField("fileNameComboBox", B).GetValue(d), ComboBox).Text = path.Trim.Replace("\", "/")
                     bt("openSaveButton").PerformClick()
                     If d.FileNames.Length > 0 Then d.FileName = path.Trim.Replace("/", "\")
                 End Sub)
    End Sub
End Module
