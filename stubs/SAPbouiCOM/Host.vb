' Stand-in for the ERP desktop client: what the user's actions do (events before/after, the client's own action).
Imports System.Windows.Forms
' The job tests drive the client as its user does (TypeInto, DoubleClick, Choose, TypeCell).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("SDOne.Tests")>

Friend Module Host
    Friend App As Application
    Friend Ui As Control
    Friend Active As Form
    Friend Activity, Inflight As Integer   ' calls into the client, and database reads running (the console waits till they settle)
    Friend Popup As List(Of MenuItem)   ' the context menu last shown: its entries stay clickable after the add-on removes them (RightClick after)
    Private ReadOnly _out As New Object
    Private ReadOnly _pending As New List(Of Form)

    Friend Function Start() As Application
        If App IsNot Nothing Then Return App
        App = New Application
        ' In this stub the menu tree holds only these fixed entries, with French captions. The
        ' real client builds its menus from its installed modules and the user's language.
        Dim mods As MenuItem = App.Menus.Add("43520", "Modules", BoMenuType.mt_POPUP, -1)
        Dim data As MenuItem = App.Menus.Add("1280", "Données", BoMenuType.mt_POPUP, -1)
        For Each m As String() In {({"1281", "Rechercher"}), ({"1282", "Créer"}), ({"1288", "Enregistrement suivant"}), ({"1289", "Enregistrement précédent"}), ({"1290", "Premier enregistrement"}), ({"1291", "Dernier enregistrement"}), ({"1292", "Ajouter une ligne"}), ({"1293", "Supprimer la ligne"})}
            data.SubMenus.Add(m(0), m(1), BoMenuType.mt_STRING, -1)
        Next
        mods.SubMenus.Add("2048", "Ventes", BoMenuType.mt_POPUP, -1)
        mods.SubMenus.Add("2304", "Achats", BoMenuType.mt_POPUP, -1)
        mods.SubMenus.Add("2560", "Partenaires", BoMenuType.mt_POPUP, -1).SubMenus.Add("2563", "Activité", BoMenuType.mt_STRING, -1)
        Dim tools As MenuItem = App.Menus.Add("4864", "Outils", BoMenuType.mt_POPUP, -1)
        tools.SubMenus.Add("51200", "Tables utilisateur", BoMenuType.mt_POPUP, -1)
        tools.SubMenus.Add("6913", "Champs utilisateur", BoMenuType.mt_STRING, -1)
        UdtMenus()
        Try
            Ui = New Control
            Ui.CreateControl()
            Dim h As IntPtr = Ui.Handle
        Catch ex As Exception
            Ui = Nothing
        End Try
        ConsoleClient.Start()
        Return App
    End Function

    ' One entry a user table (OUTB) under 51200, rebuilt on each metadata refresh.
    Friend Sub UdtMenus()
        Dim udt As Menus = App.Menus.Item("51200").SubMenus
        udt.L.Clear()
        Try
            Dim n As Integer = 51200
            For Each r As System.Data.DataRow In Db.Query("SELECT TableName, Descr FROM OUTB ORDER BY TableName").Rows
                n += 1
                udt.Add(n.ToString, CStr(r(0)) & " - " & Conv.ToText(r(1)), BoMenuType.mt_STRING, -1)
            Next
        Catch ex As Exception
            Console.Error.WriteLine("stand-in: no user tables menu: " & ex.Message)
        End Try
    End Sub

    ' Runs later on the UI thread, after the add-on's current call (as the client's events come); at once while no message loop runs.
    Friend Sub Post(a As Action)
        If Ui Is Nothing OrElse Not Ui.IsHandleCreated OrElse (Not Ui.InvokeRequired AndAlso Not System.Windows.Forms.Application.MessageLoop) Then a() Else Ui.BeginInvoke(a)
    End Sub

    Friend Function OneLine(s As String) As String
        Return If(s, "").Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ")
    End Function

    Friend Sub Stir()
        Threading.Interlocked.Increment(Activity)
    End Sub

    Friend Sub Print(line As String)
        Stir()
        SyncLock _out
            FlushOpens()
            Console.Out.WriteLine(line)
            Console.Out.Flush()
        End SyncLock
    End Sub
    Friend Sub FlushOpens()
        SyncLock _out
            For Each f As Form In _pending.ToArray
                If Not f.Closed AndAlso f.Visible AndAlso Not f.Shown Then
                    f.Shown = True
                    Console.Out.WriteLine("FORM OPEN " & f.UniqueID & " " & f.TypeEx & " " & OneLine(f.Title))
                End If
            Next
            _pending.Clear()
            Console.Out.Flush()
        End SyncLock
    End Sub
    Friend Sub Opened(f As Form)
        SyncLock _out
            If Not f.Shown AndAlso Not _pending.Contains(f) Then _pending.Add(f)
        End SyncLock
        Post(AddressOf FlushOpens)
    End Sub
    Friend Sub Fail(ex As Exception)
        Console.Error.WriteLine("stand-in: add-on handler failed: " & ex.ToString)
    End Sub

    ' Answers given ahead (tests): each message box takes the next one before asking the console.
    Friend ReadOnly Answers As New Queue(Of Integer)
    ''' <summary>
    ''' In this stub, no modal dialog appears: the message and its numbered buttons are printed, and
    ''' the answer comes from Answers or the console. An answer that is not a number naming a
    ''' non-empty button falls back to def, or to 1 when def is below 1.
    ''' </summary>
    Friend Function AskBox(text As String, def As Integer, buttons As String()) As Integer
        Dim n As Integer = buttons.Count(Function(b) Not String.IsNullOrEmpty(b))
        Dim l As String = "MESSAGE: " & OneLine(text)
        For i As Integer = 0 To buttons.Length - 1
            If Not String.IsNullOrEmpty(buttons(i)) Then l &= " " & (i + 1) & "=" & buttons(i)
        Next
        Print(l)
        Dim a As String = If(Answers.Count > 0, CStr(Answers.Dequeue), ConsoleClient.Answer())
        Dim k As Integer
        If Integer.TryParse(If(a, "").Trim, k) AndAlso k >= 1 AndAlso k <= buttons.Length AndAlso Not String.IsNullOrEmpty(buttons(k - 1)) Then Return k
        Return If(def >= 1, def, 1)
    End Function

    Friend Function ItemEv(f As Form, t As BoEventTypes, before As Boolean, Optional item As String = "", Optional col As String = "", Optional row As Integer = -1) As ItemEvent
        Return Fill(New ItemEvent, f, t, before, item, col, row)
    End Function
    Friend Function Fill(Of T As ItemEvent)(e As T, f As Form, ty As BoEventTypes, before As Boolean, item As String, col As String, row As Integer) As T
        e.FormUID = f.UniqueID : e.FormTypeEx = f.TypeEx
        e.EventType = ty : e.BeforeAction = before : e.ItemUID = item : e.ColUID = col : e.Row = row
        Return e
    End Function
    ' Raises before; when not refused, does the action and raises after. False when refused.
    Friend Function Both(f As Form, t As BoEventTypes, Optional item As String = "", Optional col As String = "", Optional row As Integer = -1, Optional act As Action = Nothing) As Boolean
        If Not App.RaiseItem(f.UniqueID, ItemEv(f, t, True, item, col, row)) Then Return False
        If act IsNot Nothing Then act()
        App.RaiseItem(f.UniqueID, ItemEv(f, t, False, item, col, row))
        Return True
    End Function

    ' The user's focus goes to a form: et_FORM_ACTIVATE when it changes.
    Friend Sub Focus(f As Form)
        If f.Closed OrElse Active Is f OrElse f.TypeEx.StartsWith("-") Then Return
        Active = f
        Activated(f)
    End Sub
    Friend Sub Activated(f As Form)
        If Not f.Closed Then App.RaiseItem(f.UniqueID, ItemEv(f, BoEventTypes.et_FORM_ACTIVATE, False))
    End Sub

    Friend Sub FormLoaded(f As Form)
        If f.Closed Then Return
        Both(f, BoEventTypes.et_FORM_LOAD)
    End Sub

    Friend Sub CloseForm(f As Form)
        If f.Closed OrElse Not App.Forms.All.Contains(f) Then Return
        If Not App.RaiseItem(f.UniqueID, ItemEv(f, BoEventTypes.et_FORM_CLOSE, True)) Then Return
        If f.Closed Then Return
        f.Closed = True
        App.Forms.All.Remove(f)
        If f.Shown Then Print("FORM CLOSE " & f.UniqueID)
        If Active Is f Then Active = App.Forms.All.LastOrDefault(Function(x) x.Visible)
        If f.UDFFormUID <> "" AndAlso App.Forms.Find(f.UDFFormUID) IsNot Nothing Then
            Dim s As Form = App.Forms.Find(f.UDFFormUID)
            s.Closed = True : App.Forms.All.Remove(s)
        End If
        App.RaiseItem(f.UniqueID, ItemEv(f, BoEventTypes.et_FORM_CLOSE, False))
        App.RaiseItem(f.UniqueID, ItemEv(f, BoEventTypes.et_FORM_UNLOAD, False))
    End Sub

    Friend Function FindMenu(uid As String) As MenuItem
        Dim m As MenuItem = App.Menus.Find(uid)
        If m Is Nothing AndAlso Active IsNot Nothing Then m = Active.Menu.Find(uid)
        If m Is Nothing AndAlso Popup IsNot Nothing Then m = Popup.FirstOrDefault(Function(x) x.UID = uid)
        If m Is Nothing Then
            For Each f As Form In App.Forms.All
                m = f.Menu.Find(uid)
                If m IsNot Nothing Then Exit For
            Next
        End If
        Return m
    End Function

    ' A menu click: MenuEvent before, the client's own action, MenuEvent after.
    Friend Sub ClickMenu(uid As String)
        Dim q As Integer
        If uid.StartsWith("UQ") AndAlso Integer.TryParse(uid.Substring(2), q) Then
            If App.RaiseMenu(New MenuEvent With {.MenuUID = uid, .BeforeAction = True}) Then
                HostForms.UserQuery(q.ToString)
                App.RaiseMenu(New MenuEvent With {.MenuUID = uid})
            End If
            Return
        End If
        Dim m As MenuItem = FindMenu(uid)
        Popup = Nothing
        If m Is Nothing Then Throw New Exception("Menu - Invalid UID " & uid)
        If Not m.Enabled OrElse (Active IsNot Nothing AndAlso Active.MenusOff.Contains(uid)) Then Throw New Exception("Menu - Disabled " & uid)
        If Not App.RaiseMenu(New MenuEvent With {.MenuUID = uid, .BeforeAction = True}) Then Return
        Dim f As Form = Active
        Select Case uid
            Case "1281" : If f IsNot Nothing Then f.Mode = BoFormMode.fm_FIND_MODE
            Case "1282" : If f IsNot Nothing Then f.Mode = BoFormMode.fm_ADD_MODE
            Case "1288", "1289", "1290", "1291" : If f IsNot Nothing AndAlso f.IsHost Then HostForms.Browse(f, uid)
            Case "2563" : HostForms.Open("651", Nothing)
            Case "6913" : m.Checked = Not m.Checked
            Case Else
                If m.Parent.Owner IsNot Nothing AndAlso m.Parent.Owner.UID = "51200" Then
                    Dim t As String = m.String.Split({" - "}, StringSplitOptions.None)(0)
                    HostForms.GridForm(uid, t, "SELECT * FROM [@" & t & "]")
                End If
        End Select
        App.RaiseMenu(New MenuEvent With {.MenuUID = uid, .BeforeAction = False})
    End Sub

    Private Sub Touch(f As Form, it As Item)
        If it.AffectsFormMode AndAlso f.Mode = BoFormMode.fm_OK_MODE Then f.Mode = BoFormMode.fm_UPDATE_MODE
    End Sub
    ' A value the add-on sets on a host form changes its mode as the user's typing does.
    Friend Sub Changed(it As Item)
        If it IsNot Nothing AndAlso it.Form.IsHost Then Touch(it.Form, it)
    End Sub

    ' A click: et_CLICK, then et_ITEM_PRESSED with the item's own action.
    Friend Sub ClickItem(it As Item, row As Integer, col As String)
        Dim f As Form = it.Form
        If TypeOf it.Specific Is Grid AndAlso row >= CType(it.Specific, Grid).Rows.Count Then Throw New Exception("Grid - Invalid row " & row)
        Focus(f)
        If Not Both(f, BoEventTypes.et_CLICK, it.UniqueID, col, row) Then Return
        Dim o As Object = it.Specific
        If TypeOf o Is Grid AndAlso row >= 0 Then
            Dim g As Grid = CType(o, Grid)
            If g.SelectionMode <> BoMatrixSelect.ms_None Then
                If g.SelectionMode <> BoMatrixSelect.ms_Extended Then g.Rows.SelectedRows.Clear()
                g.Rows.SelectedRows.Add(row)
            End If
        End If
        Both(f, BoEventTypes.et_ITEM_PRESSED, it.UniqueID, col, row, Sub() Press(f, it, o, row, col))
    End Sub

    Private Sub Press(f As Form, it As Item, o As Object, row As Integer, col As String)
        If TypeOf o Is Folder Then
            For Each x As Item In f.Items.L
                If x IsNot it AndAlso TypeOf x.Specific Is Folder AndAlso Not x.Bind.DataBound Then CType(x.Specific, Folder).Checked = False
            Next
            CType(o, Folder).Checked = True
            f.PaneLevel = CType(o, Folder).Pane
        ElseIf TypeOf o Is OptionBtn Then
            CType(o, OptionBtn).Checked = True : Touch(f, it)
        ElseIf TypeOf o Is CheckBox Then
            CType(o, CheckBox).Checked = Not CType(o, CheckBox).Checked : Touch(f, it)
        ElseIf TypeOf o Is Grid AndAlso row >= 0 Then
            Dim c As GridColumn = CType(o, Grid).Columns.Item(col)
            If TypeOf c Is CheckBoxColumn AndAlso c.Editable Then CType(c, CheckBoxColumn).Check(row, Not CType(c, CheckBoxColumn).IsChecked(row)) : Touch(f, it)
        ElseIf TypeOf o Is Button AndAlso it.UniqueID = "1" Then
            Select Case f.Mode
                Case BoFormMode.fm_FIND_MODE : If f.IsHost Then HostForms.Find(f)
                Case BoFormMode.fm_OK_MODE : Post(Sub() CloseForm(f))
                Case BoFormMode.fm_UPDATE_MODE, BoFormMode.fm_ADD_MODE
                    If f.IsHost Then HostForms.Save(f, f.Mode = BoFormMode.fm_ADD_MODE) Else If f.Mode = BoFormMode.fm_UPDATE_MODE Then f.Mode = BoFormMode.fm_OK_MODE
            End Select
        ElseIf TypeOf o Is Button AndAlso it.UniqueID = "2" Then
            Post(Sub() CloseForm(f))
        End If
    End Sub

    ' Typing into a field: got focus, the value, validate, lost focus.
    Friend Sub TypeInto(it As Item, text As String)
        Dim f As Form = it.Form
        Focus(f)
        Dim o As Object = it.Specific
        If Not it.Enabled OrElse Not it.Visible Then Throw New Exception("Item - Can't set value on item because the item can't get focus " & it.UniqueID)
        App.RaiseItem(f.UniqueID, ItemEv(f, BoEventTypes.et_GOT_FOCUS, False, it.UniqueID))
        If TypeOf o Is ComboBox Then
            Dim c As ComboBox = CType(o, ComboBox)
            Dim v As ValidValue = c.ValidValues.L.FirstOrDefault(Function(x) x.Value = text OrElse x.Description = text)
            If v Is Nothing Then Throw New Exception("ValidValues - Value not found " & text)
            Both(f, BoEventTypes.et_COMBO_SELECT, it.UniqueID, "", -1, Sub()
                c.S.SetV(v.Value) : Touch(f, it)
            End Sub)
        ElseIf TypeOf o Is CheckBox Then
            Dim c As CheckBox = CType(o, CheckBox)
            Dim want As Boolean = text = c.ValOn OrElse text = "1" OrElse text.ToUpper = "Y" OrElse text.ToLower = "true"
            If want <> c.Checked Then ClickItem(it, -1, "")
        ElseIf TypeOf o Is EditText Then
            Dim e As EditText = CType(o, EditText)
            Dim changed As Boolean = e.String <> text
            e.String = text
            If changed Then Touch(f, it)
            If App.RaiseItem(f.UniqueID, ItemEv(f, BoEventTypes.et_VALIDATE, True, it.UniqueID)) Then
                App.RaiseItem(f.UniqueID, ItemEv(f, BoEventTypes.et_VALIDATE, False, it.UniqueID))
            End If
        Else
            Throw New Exception("Item - Not an input field " & it.UniqueID)
        End If
        App.RaiseItem(f.UniqueID, ItemEv(f, BoEventTypes.et_LOST_FOCUS, False, it.UniqueID))
    End Sub

    ' Filling a grid or matrix cell.
    Friend Sub TypeCell(it As Item, col As String, row As Integer, text As String)
        Dim f As Form = it.Form
        Focus(f)
        Dim o As Object = it.Specific
        App.RaiseItem(f.UniqueID, ItemEv(f, BoEventTypes.et_GOT_FOCUS, False, it.UniqueID, col, row))
        App.RaiseItem(f.UniqueID, ItemEv(f, BoEventTypes.et_KEY_DOWN, False, it.UniqueID, col, row))
        If TypeOf o Is Grid Then
            Dim g As Grid = CType(o, Grid)
            Dim c As GridColumn = g.Columns.Item(col)
            If Not c.Editable Then Throw New Exception("Grid - Column not editable " & col)
            Dim d As Integer = g.GetDataTableRowIndex(row)
            If d < 0 Then Throw New Exception("Grid - Invalid row " & row)
            If TypeOf c Is ComboBoxColumn Then
                Dim v As ValidValue = CType(c, ComboBoxColumn).ValidValues.L.FirstOrDefault(Function(x) x.Value = text OrElse x.Description = text)
                If v Is Nothing Then Throw New Exception("ValidValues - Value not found " & text)
                Both(f, BoEventTypes.et_COMBO_SELECT, it.UniqueID, col, row, Sub() g.DataTable.SetValue(col, d, v.Value))
            ElseIf TypeOf c Is CheckBoxColumn Then
                If CType(c, CheckBoxColumn).IsChecked(row) <> (text.ToUpper = "Y" OrElse text = "1") Then ClickItem(it, row, col)
            Else
                g.DataTable.SetValue(col, d, text)
                Validate(f, it, col, row)
            End If
        ElseIf TypeOf o Is Matrix Then
            Dim mx As Matrix = CType(o, Matrix)
            Dim c As Column = mx.Columns.Item(col)
            If Not c.Editable Then Throw New Exception("Matrix - Column not editable " & col)
            If row < 1 OrElse row > mx.RowCount + 1 Then Throw New Exception("Matrix - Invalid row " & row)
            If c.Type = BoFormItemTypes.it_COMBO_BOX Then
                Dim v As ValidValue = c.ValidValues.L.FirstOrDefault(Function(x) x.Value = text OrElse x.Description = text)
                If v Is Nothing Then Throw New Exception("ValidValues - Value not found " & text)
                Both(f, BoEventTypes.et_COMBO_SELECT, it.UniqueID, col, row, Sub() c.SetCell(row, v.Value))
            Else
                c.SetCell(row, Conv.Norm(text, c.IsDate))
                Validate(f, it, col, row)
            End If
        Else
            Throw New Exception("Item - Not a grid or matrix " & it.UniqueID)
        End If
        Touch(f, it)
        App.RaiseItem(f.UniqueID, ItemEv(f, BoEventTypes.et_LOST_FOCUS, False, it.UniqueID, col, row))
    End Sub
    Private Sub Validate(f As Form, it As Item, col As String, row As Integer)
        If App.RaiseItem(f.UniqueID, ItemEv(f, BoEventTypes.et_VALIDATE, True, it.UniqueID, col, row)) Then
            App.RaiseItem(f.UniqueID, ItemEv(f, BoEventTypes.et_VALIDATE, False, it.UniqueID, col, row))
        End If
    End Sub

    Friend Sub DoubleClick(it As Item, row As Integer, col As String)
        Focus(it.Form)
        Both(it.Form, BoEventTypes.et_DOUBLE_CLICK, it.UniqueID, col, row)
    End Sub

    ' A link arrow: et_MATRIX_LINK_PRESSED, then the linked object's form opens on its key.
    Friend Sub Link(it As Item, row As Integer, col As String)
        Dim f As Form = it.Form
        Focus(f)
        Dim o As Object = it.Specific
        Dim objType As String = "", key As String = ""
        If TypeOf o Is Grid Then
            Dim c As GridColumn = CType(o, Grid).Columns.Item(col)
            If TypeOf c Is EditTextColumn Then objType = CType(c, EditTextColumn).LinkedObjectType
            key = c.Cell(row)
        ElseIf TypeOf o Is Matrix Then
            key = CType(o, Matrix).Columns.Item(col).GetCell(row)
        ElseIf TypeOf o Is LinkedButton Then
            objType = CType(o, LinkedButton).LinkedObjectType
            If it.LinkTo <> "" Then key = f.Items.Item(it.LinkTo).Text
        End If
        Both(f, If(TypeOf o Is LinkedButton, BoEventTypes.et_ITEM_PRESSED, BoEventTypes.et_MATRIX_LINK_PRESSED), it.UniqueID, col, row, Sub()
            ' The before-event may still set the column's object type (as the host reads it after).
            If TypeOf o Is Grid AndAlso TypeOf CType(o, Grid).Columns.Item(col) Is EditTextColumn Then objType = CType(CType(o, Grid).Columns.Item(col), EditTextColumn).LinkedObjectType
            If objType <> "" AndAlso objType <> "-1" AndAlso key <> "" Then HostForms.OpenObject(objType, key)
        End Sub)
    End Sub

    ' Choosing rows in a choose-from-list: et_CHOOSE_FROM_LIST before, the rows (the alias goes into the field), after.
    Friend Sub Choose(it As Item, keys As String(), row As Integer, col As String)
        Dim f As Form = it.Form
        Focus(f)
        Dim o As Object = it.Specific
        Dim uid As String = "", [alias] As String = ""
        Dim put As Action(Of String) = Sub(v) it.Text = v
        If TypeOf o Is EditText Then uid = CType(o, EditText).ChooseFromListUID : [alias] = CType(o, EditText).ChooseFromListAlias
        If TypeOf o Is Button Then uid = CType(o, Button).ChooseFromListUID
        If TypeOf o Is Grid AndAlso col <> "" Then
            Dim g As Grid = CType(o, Grid)
            Dim c As EditTextColumn = TryCast(g.Columns.Item(col), EditTextColumn)
            If c IsNot Nothing Then uid = c.ChooseFromListUID : [alias] = c.ChooseFromListAlias
            put = Sub(v) g.DataTable.SetValue(col, g.GetDataTableRowIndex(row), v)
        ElseIf TypeOf o Is Matrix AndAlso col <> "" Then
            Dim c As Column = CType(o, Matrix).Columns.Item(col)
            uid = c.ChooseFromListUID : [alias] = c.ChooseFromListAlias
            put = Sub(v) c.SetCell(row, v)
        End If
        If uid = "" Then Throw New Exception("Item - No choose-from-list on " & it.UniqueID & " " & col)
        Dim cfl As ChooseFromList = f.ChooseFromLists.Item(uid)
        Dim ev As ChooseFromListEvent = Fill(New ChooseFromListEvent With {.ChooseFromListUID = uid}, f, BoEventTypes.et_CHOOSE_FROM_LIST, True, it.UniqueID, col, row)
        If Not App.RaiseItem(f.UniqueID, ev) Then Return
        Dim tk As String() = HostForms.TableOf(cfl.ObjectType)
        Dim ps As New List(Of Object)
        Dim w As String = If(cfl.Conds.Count > 0, "(" & cfl.Conds.ToSql(ps) & ") AND ", "")
        Dim ins As New List(Of String)
        For Each k As String In keys
            ins.Add("@c" & ps.Count) : ps.Add(k)
        Next
        Dim dt As New DataTable
        dt.T = Db.Query("SELECT * FROM [" & tk(0) & "] WHERE " & w & "[" & tk(1) & "] IN (" & String.Join(",", ins) & ")", ps)
        If dt.T.Rows.Count = 0 Then Throw New Exception("ChooseFromList - No row of " & tk(0) & " matches " & String.Join(",", keys))
        If [alias] <> "" AndAlso dt.T.Columns.Contains([alias]) Then put(dt.Text(dt.Col([alias]), 0)) : Touch(f, it)
        ev = Fill(New ChooseFromListEvent With {.ChooseFromListUID = uid, .SelectedObjects = dt}, f, BoEventTypes.et_CHOOSE_FROM_LIST, False, it.UniqueID, col, row)
        App.RaiseItem(f.UniqueID, ev)
    End Sub

    ' The picker (magnifier) of an edit field: et_PICKER_CLICKED before and after.
    Friend Sub Picker(it As Item)
        Focus(it.Form)
        Both(it.Form, BoEventTypes.et_PICKER_CLICKED, it.UniqueID)
    End Sub

    ''' <summary>
    ''' In this stub the context menu is printed to the console instead of being drawn. Its entries
    ''' stay in Popup so a later menu click can still find them.
    ''' </summary>
    Friend Sub RightClick(f As Form, item As String, row As Integer, col As String)
        Focus(f)
        Dim ci As New ContextMenuInfo With {.FormUID = f.UniqueID, .ItemUID = item, .Row = row, .ColUID = col, .BeforeAction = True}
        If Not App.RaiseRightClick(ci, f.TypeEx) Then Return
        Print("CONTEXT MENU " & f.UniqueID)
        f.Menu.Print("  ")
        Popup = f.Menu.L.ToList
        App.RaiseRightClick(New ContextMenuInfo With {.FormUID = f.UniqueID, .ItemUID = item, .Row = row, .ColUID = col}, f.TypeEx)
    End Sub

    Friend Sub Quit()
        App.RaiseApp(BoAppEventTypes.aet_ShutDown)
        Console.Out.Flush()
        Environment.Exit(0)
    End Sub
End Module
