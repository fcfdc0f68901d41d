' Stand-in for the ERP client's UI API: LoadBatchActions, reading form XML (.srf) and menu XML.
Friend Module BatchXml
    Private _n As Integer

    Friend Function NextUid() As String
        _n += 1
        Return "F_" & _n
    End Function

    Friend Sub Load(app As Application, xml As String)
        Dim doc As XmlDocument = Parse(xml)
        For Each a As XmlElement In doc.SelectNodes("/Application/forms/action")
            Select Case a.GetAttribute("type").ToLower
                Case "add" : BuildAll(a, Nothing, Nothing, False)
                Case "update"
                    For Each x As XmlElement In a.SelectNodes("form")
                        Dim f As Form = app.Forms.Item(x.GetAttribute("uid"))
                        Fill(f, x)
                    Next
            End Select
        Next
        For Each a As XmlElement In doc.SelectNodes("/Application/Menus/action")
            For Each m As XmlElement In a.SelectNodes("Menu")
                Dim uid As String = m.GetAttribute("UniqueID")
                Select Case a.GetAttribute("type").ToLower
                    Case "add"
                        Dim father As MenuItem = app.Menus.Find(m.GetAttribute("FatherUID"))
                        If father Is Nothing Then Throw New Exception("Menu - Invalid father UID " & m.GetAttribute("FatherUID"))
                        Dim pos As Integer = If(m.HasAttribute("Position"), CInt(m.GetAttribute("Position")), -1)
                        Dim it As MenuItem = father.SubMenus.Add(uid, m.GetAttribute("String"), CType(CInt(Val(m.GetAttribute("Type"))), BoMenuType), pos)
                        it.Image = m.GetAttribute("Image")
                        it.Enabled = m.GetAttribute("Enabled") <> "0"
                        it.Checked = m.GetAttribute("Checked") = "1"
                    Case "remove"
                        If app.Menus.Exists(uid) Then app.Menus.RemoveEx(uid)
                    Case "update"
                        Dim it As MenuItem = app.Menus.Item(uid)
                        If m.HasAttribute("String") Then it.String = m.GetAttribute("String")
                        If m.HasAttribute("Enabled") Then it.Enabled = m.GetAttribute("Enabled") <> "0"
                        If m.HasAttribute("Checked") Then it.Checked = m.GetAttribute("Checked") = "1"
                End Select
            Next
        Next
    End Sub

    ' Forms.AddEx and host forms: the forms of the XML, the first one returned.
    Friend Function LoadForms(xml As String, uid As String, type As String, Optional host As Boolean = False) As Form
        Dim doc As XmlDocument = Parse(xml)
        Dim first As Form = Nothing
        For Each a As XmlElement In doc.SelectNodes("/Application/forms/action")
            Dim f As Form = BuildAll(a, uid, type, host)
            If first Is Nothing Then first = f
        Next
        Return first
    End Function

    Private Function Parse(xml As String) As XmlDocument
        Dim doc As New XmlDocument
        Dim p As Integer = xml.IndexOf("<Application", StringComparison.Ordinal)
        doc.LoadXml(If(p > 0, xml.Substring(p), xml))
        Return doc
    End Function

    Private Function BuildAll(a As XmlElement, uid As String, type As String, isHost As Boolean) As Form
        Dim first As Form = Nothing
        For Each x As XmlElement In a.SelectNodes("form")
            Dim ty As String = If(type, If(x.GetAttribute("FormType") <> "", x.GetAttribute("FormType"), x.GetAttribute("appformnumber")))
            Dim id As String = If(first Is Nothing AndAlso uid IsNot Nothing, uid, x.GetAttribute("uid"))
            If id = "" OrElse isHost Then id = NextUid()
            Dim side As Boolean = first IsNot Nothing AndAlso ty.StartsWith("-")
            Dim f As New Form(id, ty, If(side, first.DataSources, Nothing))
            f.IsHost = isHost
            Dim v As String = x.GetAttribute("visible")
            Fill(f, x)
            Host.App.Forms.Register(f)
            If side Then first.UDFFormUID = id
            If first Is Nothing Then first = f
            Dim ff As Form = f
            Host.Post(Sub() Host.FormLoaded(ff))
            If v = "1" AndAlso Not side Then f.Visible = True
        Next
        Return first
    End Function

    Private Function I(x As XmlElement, n As String, d As Integer) As Integer
        Dim r As Integer
        Return If(Integer.TryParse(x.GetAttribute(n), r), r, d)
    End Function

    Private Sub Fill(f As Form, x As XmlElement)
        If x.HasAttribute("title") Then f.Title = x.GetAttribute("title")
        f.Left = I(x, "left", f.Left) : f.Top = I(x, "top", f.Top) : f.Width = I(x, "width", f.Width) : f.Height = I(x, "height", f.Height)
        f.PaneLevel = I(x, "pane", f.PaneLevel)
        If x.HasAttribute("ObjectType") Then f.ObjectType = x.GetAttribute("ObjectType")
        If x.HasAttribute("mode") Then f.Mode = CType(I(x, "mode", 1), BoFormMode)
        If x.HasAttribute("AutoManaged") Then f.AutoManaged = x.GetAttribute("AutoManaged") = "1"
        If x.HasAttribute("SupportedModes") Then f.SupportedModes = I(x, "SupportedModes", -1)
        For Each d As XmlElement In x.SelectNodes("datasources/dbdatasources/action/datasource")
            f.DataSources.DBDataSources.Add(d.GetAttribute("tablename"))
        Next
        For Each d As XmlElement In x.SelectNodes("datasources/userdatasources/action/datasource")
            If f.DataSources.UserDataSources.Find(d.GetAttribute("uid")) Is Nothing Then f.DataSources.UserDataSources.Add(d.GetAttribute("uid"), CType(I(d, "type", 9), BoDataType), I(d, "size", 10))
        Next
        For Each d As XmlElement In x.SelectNodes("datasources/DataTables/DataTable")
            Dim t As DataTable = If(f.DataSources.DataTables.Find(d.GetAttribute("Uid")), f.DataSources.DataTables.Add(d.GetAttribute("Uid")))
            For Each c As XmlElement In d.SelectNodes("Columns/Column")
                t.Columns.Add(c.GetAttribute("Uid"), CType(I(c, "Type", 1), BoFieldsType), I(c, "MaxLength", 0))
            Next
            Dim q As XmlNode = d.SelectSingleNode("Query")
            If q IsNot Nothing AndAlso q.InnerText.Trim <> "" Then t.ExecuteQuery(q.InnerText)
        Next
        For Each c As XmlElement In x.SelectNodes("ChooseFromListCollection/action/ChooseFromList")
            If c.GetAttribute("UniqueID") <> "-1" Then f.ChooseFromLists.L.Add(New ChooseFromList With {.UniqueID = c.GetAttribute("UniqueID"), .ObjectType = c.GetAttribute("ObjectType"), .MultiSelection = c.GetAttribute("MultiSelection") = "1"})
        Next
        For Each s As XmlElement In x.SelectNodes("Settings")
            f.Settings.Enabled = s.GetAttribute("Enabled") = "1"
            f.Settings.MatrixUID = s.GetAttribute("MatrixUID")
        Next
        For Each e As XmlElement In x.SelectNodes("items/action/item")
            Dim it As Item = f.Items.Find(e.GetAttribute("uid"))
            If it Is Nothing Then it = f.Items.Add(e.GetAttribute("uid"), CType(I(e, "type", 4), BoFormItemTypes))
            FillItem(it, e)
        Next
    End Sub

    Private Sub FillItem(it As Item, e As XmlElement)
        it.Left = I(e, "left", it.Left) : it.Top = I(e, "top", it.Top) : it.Width = I(e, "width", it.Width) : it.Height = I(e, "height", it.Height)
        it.FromPane = I(e, "from_pane", it.FromPane) : it.ToPane = I(e, "to_pane", it.ToPane)
        If e.HasAttribute("visible") Then it.Visible = e.GetAttribute("visible") <> "0"
        If e.HasAttribute("enabled") Then it.Enabled = e.GetAttribute("enabled") <> "0"
        If e.HasAttribute("disp_desc") Then it.DisplayDesc = e.GetAttribute("disp_desc") = "1"
        If e.HasAttribute("linkto") Then it.LinkTo = e.GetAttribute("linkto")
        If e.HasAttribute("description") Then it.Description = e.GetAttribute("description")
        If e.HasAttribute("AffectsFormMode") Then it.AffectsFormMode = e.GetAttribute("AffectsFormMode") <> "0"
        Dim s As XmlElement = CType(e.SelectSingleNode("specific"), XmlElement)
        If s Is Nothing Then Return
        Dim b As XmlElement = CType(s.SelectSingleNode("databind"), XmlElement)
        If b IsNot Nothing Then it.Bind.SetBound(b.GetAttribute("databound") = "1", b.GetAttribute("table"), b.GetAttribute("alias"))
        ' Only the specific settings handled below are applied, and only for these item kinds.
        ' Other specific attributes, and the specific settings of other item kinds (such as a
        ' picture item's image), are ignored in this stub, whereas the client loads the whole item
        ' definition from the form XML.
        Dim o As Object = it.Specific
        Dim cap As String = s.GetAttribute("caption")
        If TypeOf o Is CheckBox Then
            Dim c As CheckBox = CType(o, CheckBox)
            c.Caption = cap
            If s.HasAttribute("val_on") Then c.ValOn = s.GetAttribute("val_on")
            If s.HasAttribute("val_off") Then c.ValOff = s.GetAttribute("val_off")
            If TypeOf o Is Folder Then CType(o, Folder).Pane = I(s, "pane", 0)
        ElseIf TypeOf o Is Button Then
            CType(o, Button).Caption = cap
            CType(o, Button).ChooseFromListUID = s.GetAttribute("ChooseFromListUID")
        ElseIf TypeOf o Is StaticText Then
            CType(o, StaticText).Caption = cap
        ElseIf TypeOf o Is EditText Then
            CType(o, EditText).ChooseFromListUID = s.GetAttribute("ChooseFromListUID")
            CType(o, EditText).ChooseFromListAlias = s.GetAttribute("ChooseFromListAlias")
        ElseIf TypeOf o Is LinkedButton Then
            CType(o, LinkedButton).LinkedObjectType = s.GetAttribute("LinkedObject")
        ElseIf TypeOf o Is ComboBox Then
            Values(CType(o, ComboBox).ValidValues, s)
        ElseIf TypeOf o Is Grid Then
            Dim g As Grid = CType(o, Grid)
            If s.GetAttribute("DataTable") <> "" Then g.DataTable = it.Form.DataSources.DataTables.Item(s.GetAttribute("DataTable"))
            g.CollapseLevel = I(s, "CollapseLevel", 0)
            g.SelectionMode = CType(I(s, "SelectionMode", 0), BoMatrixSelect)
        ElseIf TypeOf o Is Matrix Then
            Dim m As Matrix = CType(o, Matrix)
            For Each c As XmlElement In s.SelectNodes("columns/action/column")
                Dim col As Column = m.Columns.Add(c.GetAttribute("uid"), CType(I(c, "type", 16), BoFormItemTypes))
                col.Title = c.GetAttribute("title")
                col.Editable = c.GetAttribute("editable") <> "0"
                col.Visible = c.GetAttribute("visible") <> "0"
                col.ChooseFromListUID = c.GetAttribute("ChooseFromListUID")
                col.ChooseFromListAlias = c.GetAttribute("ChooseFromListAlias")
                Dim cb As XmlElement = CType(c.SelectSingleNode("databind"), XmlElement)
                If cb IsNot Nothing Then col.DataBind.SetBound(cb.GetAttribute("databound") = "1", cb.GetAttribute("table"), cb.GetAttribute("alias"))
                Values(col.ValidValues, c)
            Next
        End If
    End Sub

    Private Sub Values(vv As ValidValues, s As XmlElement)
        For Each v As XmlElement In s.SelectNodes("ValidValues/action/ValidValue")
            If vv.Find(v.GetAttribute("value")) Is Nothing Then vv.Add(v.GetAttribute("value"), v.GetAttribute("description"))
        Next
    End Sub
End Module
