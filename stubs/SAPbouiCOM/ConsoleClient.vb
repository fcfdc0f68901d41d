' Stand-in for the ERP desktop client's screen and keyboard: commands on standard input, run on the UI thread.
Imports System.Threading

Friend Module ConsoleClient
    Private ReadOnly Lk As New Object
    Private _waiting As Boolean      ' a message box waits for its answer
    Private _answer As String
    Private _busy As Boolean
    Private _eof As Boolean
    Private _ready As Boolean
    Private _ui As Thread
    Private _on As Boolean          ' no console (tests): message boxes take their default button

    Friend Sub Start()
        Dim e As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly
        ' Under a test host, an xunit run or SDONE_CONSOLE=0 this returns before any handler or
        ' thread is set up, so message boxes and file dialogs are not answered here and Answer
        ' returns the empty string at once, unlike the real client, where the user answers them.
        If Environment.GetEnvironmentVariable("SDONE_CONSOLE") = "0" OrElse e Is Nothing OrElse e.GetName.Name.ToLower.StartsWith("testhost") OrElse AppDomain.CurrentDomain.GetAssemblies.Any(Function(a) a.GetName.Name.StartsWith("xunit")) Then Return
        _ui = Thread.CurrentThread
        _on = True
        AddHandler System.Windows.Forms.Application.Idle, AddressOf OnIdle
        AddHandler System.Windows.Forms.Application.Idle, AddressOf OnBox
        Dim t As New Thread(AddressOf Reader) With {.IsBackground = True, .Name = "stand-in console"}
        t.Start()
        Dim d As New Thread(AddressOf Dialogs) With {.IsBackground = True, .Name = "stand-in file dialogs"}
        d.Start()
    End Sub

    ' The add-on's file dialogs are answered from the input like message boxes; its own windows on other threads are work going on.
    Private Sub Dialogs()
        Dim done As System.Windows.Forms.Form = Nothing
        Do
            Thread.Sleep(100)
            If FileDialogs.Busy(_ui) Then Host.Stir()
            Dim f As System.Windows.Forms.Form = FileDialogs.Shown()
            If f Is Nothing OrElse f Is done Then Continue Do
            done = f
            Host.Print("FILE DIALOG: " & FileDialogs.Title(f))
            ' An empty answer, a path with no file behind it, or end of input cancels the dialog
            ' instead of leaving it open for the user as the real client does.
            FileDialogs.Answer(f, Answer())
        Loop
    End Sub

    ' Commands wait until the add-on runs its message loop.
    Private Sub OnIdle(sender As Object, e As EventArgs)
        If Thread.CurrentThread IsNot _ui OrElse Not System.Windows.Forms.Application.MessageLoop Then Return
        RemoveHandler System.Windows.Forms.Application.Idle, AddressOf OnIdle
        Dim t As New Thread(Sub()
                                Thread.Sleep(1000)
                                SyncLock Lk
                                    _ready = True : Monitor.PulseAll(Lk)
                                End SyncLock
                            End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    ' A message box of the add-on's own windows is answered from the input like the client's.
    Private _box As System.Windows.Forms.Form
    Private Sub OnBox(sender As Object, e As EventArgs)
        If Thread.CurrentThread IsNot _ui Then Return
        ' A copy: waiter windows open and close on their own threads meanwhile.
        Dim fs As System.Windows.Forms.Form() = Nothing
        While fs Is Nothing
            Try
                fs = System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToArray
            Catch ex As InvalidOperationException
            End Try
        End While
        For Each f As System.Windows.Forms.Form In fs
            If f Is _box OrElse Not f.Visible OrElse f.GetType.Name <> "MessageBoxForm" Then Continue For
            _box = f
            Dim bs As List(Of System.Windows.Forms.Button) = f.Controls.OfType(Of System.Windows.Forms.Button).OrderBy(Function(b) b.Left).ToList
            Dim t As Reflection.FieldInfo = f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Dim l As String = "MESSAGE: " & Host.OneLine(If(t Is Nothing, f.Text, CStr(t.GetValue(f))))
            For i As Integer = 0 To bs.Count - 1
                l &= " " & (i + 1) & "=" & bs(i).Text.Replace("&", "")
            Next
            Host.Print(l)
            Dim k As Integer
            ' A reply that is not a button number from 1 to the button count, including an empty
            ' line or end of input, clicks the leftmost button, whereas a real message box waits
            ' for the user's own choice.
            If Integer.TryParse(Answer().Trim, k) AndAlso k >= 1 AndAlso k <= bs.Count Then bs(k - 1).PerformClick() Else If bs.Count > 0 Then bs(0).PerformClick()
            Exit For
        Next
    End Sub

    ' The answer of an open message box: the next input line (end of input: the default).
    Friend Function Answer() As String
        Host.FlushOpens()
        SyncLock Lk
            If _eof OrElse Not _on Then Return ""
            _answer = Nothing : _waiting = True
            Monitor.PulseAll(Lk)
            While _answer Is Nothing AndAlso Not _eof
                Monitor.Wait(Lk)
            End While
            _waiting = False
            Return If(_answer, "")
        End SyncLock
    End Function

    Private Sub Reader()
        Do
            Dim line As String = Console.In.ReadLine
            SyncLock Lk
                If line Is Nothing Then _eof = True : Monitor.PulseAll(Lk) : Exit Do
                If _waiting Then _answer = line : _waiting = False : Monitor.PulseAll(Lk) : Continue Do
            End SyncLock
            Dim cmd As String = line.Trim
            If cmd = "" OrElse cmd.StartsWith("#") Then Continue Do
            SyncLock Lk
                Dim n As Integer = 0
                While (Not _ready OrElse _busy) AndAlso Not _waiting AndAlso n < 600
                    Monitor.Wait(Lk, 100)
                    If _busy Then n += 1
                End While
                If _waiting Then _answer = line : _waiting = False : Monitor.PulseAll(Lk) : Continue Do
            End SyncLock
            ' Threads of the add-on still working with the client finish first.
            Dim last As Integer = -1, k As Integer = 0
            While (last <> Host.Activity OrElse Host.Inflight > 0) AndAlso k < 300
                last = Host.Activity : k += 1
                Thread.Sleep(200)
                SyncLock Lk
                    If _waiting Then Exit While
                End SyncLock
            End While
            SyncLock Lk
                If _waiting Then _answer = line : _waiting = False : Monitor.PulseAll(Lk) : Continue Do
                _busy = True
            End SyncLock
            Host.Post(Sub() RunOne(cmd))
        Loop
        SyncLock Lk
            Dim n As Integer = 0
            While (Not _ready OrElse _busy) AndAlso n < 600
                Monitor.Wait(Lk, 100)
                n += 1
            End While
        End SyncLock
        Host.Post(AddressOf Host.Quit)
    End Sub

    Private Sub RunOne(cmd As String)
        Try
            Run(cmd)
        Catch ex As Exception
            Host.Print("ERROR: " & Host.OneLine(ex.Message))
        Finally
            Host.FlushOpens()
            SyncLock Lk
                _busy = False : Monitor.PulseAll(Lk)
            End SyncLock
        End Try
    End Sub

    ' Words of a line; "double quotes" keep spaces. Rest(n) is the text after the n first words.
    Private Function Words(s As String, ByRef starts As List(Of Integer)) As List(Of String)
        Dim r As New List(Of String)
        starts = New List(Of Integer)
        Dim i As Integer = 0
        While i < s.Length
            If s(i) = " "c Then i += 1 : Continue While
            starts.Add(i)
            If s(i) = """"c Then
                Dim j As Integer = s.IndexOf(""""c, i + 1)
                If j < 0 Then j = s.Length
                r.Add(s.Substring(i + 1, j - i - 1)) : i = j + 1
            Else
                Dim j As Integer = s.IndexOf(" "c, i)
                If j < 0 Then j = s.Length
                r.Add(s.Substring(i, j - i)) : i = j
            End If
        End While
        Return r
    End Function

    Private Sub Run(cmd As String)
        Dim st As List(Of Integer) = Nothing
        Dim w As List(Of String) = Words(cmd, st)
        Dim rest As Func(Of Integer, String) = Function(n)
                                                  If w.Count <= n Then Return ""
                                                  Dim t As String = cmd.Substring(st(n)).Trim
                                                  Return If(w.Count = n + 1 AndAlso t.StartsWith(""""), w(n), t)
                                              End Function
        Dim app As Application = Host.App
        Dim need As Action(Of Integer) = Sub(n)
                                             If w.Count < n Then Throw New Exception("usage: see the command list")
                                         End Sub
        Select Case w(0).ToLower
            Case "menu"
                need(2)
                If Host.FindMenu(w(1)) Is Nothing Then Throw New Exception("no menu entry " & w(1))
                Host.ClickMenu(w(1))
            Case "open"
                need(2)
                HostForms.Open(w(1), If(w.Count > 2, w(2), Nothing))
            Case "set"
                need(3)
                Host.TypeInto(app.Forms.Item(w(1)).Items.Item(w(2)), rest(3))
            Case "cell"
                need(5)
                Host.TypeCell(app.Forms.Item(w(1)).Items.Item(w(2)), w(3), CInt(w(4)), rest(5))
            Case "click"
                need(3)
                Host.ClickItem(app.Forms.Item(w(1)).Items.Item(w(2)), If(w.Count > 3, CInt(w(3)), -1), If(w.Count > 4, w(4), ""))
            Case "dblclick"
                need(5)
                Host.DoubleClick(app.Forms.Item(w(1)).Items.Item(w(2)), CInt(w(3)), w(4))
            Case "link"
                need(5)
                Host.Link(app.Forms.Item(w(1)).Items.Item(w(2)), CInt(w(3)), w(4))
            Case "choose"
                need(4)
                If w.Count >= 6 Then
                    Host.Choose(app.Forms.Item(w(1)).Items.Item(w(2)), rest(5).Split(","c).Select(Function(x) x.Trim).ToArray, CInt(w(3)), w(4))
                Else
                    Host.Choose(app.Forms.Item(w(1)).Items.Item(w(2)), rest(3).Split(","c).Select(Function(x) x.Trim).ToArray, -1, "")
                End If
            Case "picker"
                need(3)
                Host.Picker(app.Forms.Item(w(1)).Items.Item(w(2)))
            Case "rightclick"
                need(2)
                Host.RightClick(app.Forms.Item(w(1)), If(w.Count > 2, w(2), ""), If(w.Count > 3, CInt(w(3)), -1), If(w.Count > 4, w(4), ""))
            Case "close"
                need(2)
                app.Forms.Item(w(1)).Close()
            Case "show"
                If w.Count > 1 Then
                    Show(app.Forms.Item(w(1)))
                Else
                    Show(app.Forms.ActiveForm)
                End If
            Case "forms"
                For Each f As Form In app.Forms.All.Where(Function(x) x.Visible)
                    Host.Print(f.UniqueID & " " & f.TypeEx & " """ & Host.OneLine(f.Title) & """ " & f.Mode.ToString)
                Next
            Case "menus"
                If w.Count > 1 Then
                    Dim m As MenuItem = Host.FindMenu(w(1))
                    If m Is Nothing Then Throw New Exception("no menu entry " & w(1))
                    m.SubMenus.Print("")
                Else
                    app.Menus.Print("")
                End If
            Case "quit"
                Host.Quit()
            Case Else
                Throw New Exception("unknown command " & w(0))
        End Select
    End Sub

    Private Sub Show(f As Form)
        Host.Print("FORM " & f.UniqueID & " " & f.TypeEx & " """ & Host.OneLine(f.Title) & """ " & f.Mode.ToString & " pane=" & f.PaneLevel)
        For Each it As Item In f.Items.L
            Dim o As Object = it.Specific
            Dim h As String = "  " & it.UniqueID & " " & If(it.Visible, "", "(hidden) ") & If(it.Enabled, "", "(disabled) ") & If(it.FromPane > 0 AndAlso (f.PaneLevel < it.FromPane OrElse f.PaneLevel > it.ToPane), "(pane " & it.FromPane & ") ", "")
            If TypeOf o Is EditText Then
                Host.Print(h & "edit = " & Host.OneLine(CType(o, EditText).String))
            ElseIf TypeOf o Is ComboBox Then
                Dim c As ComboBox = CType(o, ComboBox)
                Host.Print(h & "combo = " & c.Value & If(c.Selected IsNot Nothing, " (" & c.Selected.Description & ")", "") & " [" & String.Join("|", c.ValidValues.L.Select(Function(v) v.Value)) & "]")
            ElseIf TypeOf o Is Folder Then
                Host.Print(h & "folder """ & CType(o, Folder).Caption & """ pane=" & CType(o, Folder).Pane & If(CType(o, Folder).Checked, " selected", ""))
            ElseIf TypeOf o Is CheckBox Then
                Host.Print(h & "check """ & CType(o, CheckBox).Caption & """ = " & If(CType(o, CheckBox).Checked, "Y", "N"))
            ElseIf TypeOf o Is Button Then
                Host.Print(h & "button """ & CType(o, Button).Caption & """")
            ElseIf TypeOf o Is StaticText Then
                Host.Print(h & "static """ & Host.OneLine(CType(o, StaticText).Caption) & """")
            ElseIf TypeOf o Is Grid Then
                Dim g As Grid = CType(o, Grid)
                Dim cols As List(Of GridColumn) = If(g.DataTable Is Nothing, New List(Of GridColumn), g.Columns.L.Where(Function(c) c.Visible).ToList)
                Host.Print(h & "grid " & g.Rows.Count & " rows: " & String.Join(" | ", cols.Select(Function(c) c.TitleObject.Caption)))
                Dim map As List(Of GRow) = g.Map
                For r As Integer = 0 To map.Count - 1
                    Dim rr As Integer = r
                    Dim sel As String = If(g.Rows.SelectedRows.IsSelected(r), "*", "")
                    If map(r).Dt < 0 Then
                        Host.Print("    [" & r & "]" & sel & " " & New String("+"c, map(r).Level + 1) & " " & g.DataTable.Text(map(r).Level, map(r).First))
                    Else
                        Host.Print("    [" & r & "]" & sel & " " & String.Join(" | ", cols.Select(Function(c) Host.OneLine(Shown(c, rr)))))
                    End If
                Next
            ElseIf TypeOf o Is Matrix Then
                Dim m As Matrix = CType(o, Matrix)
                Dim cols As List(Of Column) = m.Columns.L.Where(Function(c) c.Visible).ToList
                Host.Print(h & "matrix " & m.RowCount & " rows: " & String.Join(" | ", cols.Select(Function(c) c.UniqueID)))
                For r As Integer = 1 To m.RowCount
                    Dim rr As Integer = r
                    Host.Print("    [" & r & "] " & String.Join(" | ", cols.Select(Function(c) Host.OneLine(c.GetCell(rr)))))
                Next
            Else
                Host.Print(h & it.Type.ToString.Substring(3).ToLower)
            End If
        Next
    End Sub
    ' A grid cell as the client shows it: a combo column set to show descriptions shows the description of its value.
    Private Function Shown(c As GridColumn, r As Integer) As String
        Dim v As ValidValue = If(TypeOf c Is ComboBoxColumn AndAlso CType(c, ComboBoxColumn).DisplayType = BoComboDisplayType.cdt_Description, CType(c, ComboBoxColumn).ValidValues.Find(c.Cell(r)), Nothing)
        Return If(v Is Nothing, c.Cell(r), v.Description)
    End Function
End Module
