' Stand-in for the ERP client's own (system) forms: forms/<type>.srf, loaded on a record of their object's table.
Friend Module HostForms
    ' object type: table, key field, ObjectKey element names, form type
    Private ReadOnly Objects As String() = {
        "2 OCRD CardCode BusinessPartnerParams CardCode 134", "4 OITM ItemCode ItemParams ItemCode 150",
        "11 OCPR CntctCode ContactEmployeeParams CntctCode -", "12 OUSR USERID UserParams USERID -",
        "13 OINV DocEntry DocumentParams DocEntry 133", "14 ORIN DocEntry DocumentParams DocEntry 179",
        "15 ODLN DocEntry DocumentParams DocEntry 140", "16 ORDN DocEntry DocumentParams DocEntry 180",
        "17 ORDR DocEntry DocumentParams DocEntry 139", "18 OPCH DocEntry DocumentParams DocEntry 141",
        "19 ORPC DocEntry DocumentParams DocEntry 181", "20 OPDN DocEntry DocumentParams DocEntry 143",
        "21 ORPD DocEntry DocumentParams DocEntry 182", "22 OPOR DocEntry DocumentParams DocEntry 142",
        "23 OQUT DocEntry DocumentParams DocEntry 149", "33 OCLG ClgCode ContactParams ContactCode 651",
        "63 OPRJ PrjCode ProjectParams PrjCode -", "112 ODRF DocEntry DocumentParams DocEntry -",
        "171 OHEM empID EmployeeParams empID -", "203 ODPI DocEntry DocumentParams DocEntry 65300",
        "204 ODPO DocEntry DocumentParams DocEntry 65301"}

    Friend Function TableOf(objType As String) As String()
        For Each s As String In Objects
            Dim p As String() = s.Split(" "c)
            If p(0) = objType Then Return p.Skip(1).ToArray
        Next
        Dim t As System.Data.DataTable = Db.Query("SELECT TableName FROM OUDO WHERE Code = @c0", New List(Of Object) From {objType})
        If t.Rows.Count = 0 Then Throw New Exception("No object of type " & objType & " in the stand-in")
        Return {"@" & CStr(t.Rows(0)(0)), "Code", "UserObjectParams", "Code", "-"}
    End Function

    Private ReadOnly Drafts As New Dictionary(Of Form, String)

    Friend Function OpenObject(objType As String, key As String) As Form
        If objType = "112" Then Return OpenDraft(key)
        Dim ft As String = TableOf(objType)(4)
        If ft = "-" Then Throw New Exception("No form of object " & objType & " in the stand-in")
        Return Open(ft, key)
    End Function

    ' A draft opens in add mode in the form of the document it stands for, showing the draft's rows; its "1" adds that document.
    Private Function OpenDraft(key As String) As Form
        Dim t As System.Data.DataTable = Db.Query("SELECT ObjType FROM ODRF WHERE DocEntry = @c0", New List(Of Object) From {key})
        If t.Rows.Count = 0 Then Throw New Exception("No record " & key & " in ODRF")
        Dim f As Form = Open(TableOf(CStr(t.Rows(0)(0)))(4), Nothing)
        For Each d As DBDataSource In f.DataSources.DBDataSources.L
            d.T = Db.Query("SELECT * FROM " & If(d.TableName.StartsWith("O"), "ODRF", "DRF1") & " WHERE DocEntry = @c0", New List(Of Object) From {key})
        Next
        Drafts(f) = key
        Return f
    End Function

    Private Sub SaveDraft(f As Form)
        Dim c As New SAPbobsCOM.Company
        c.Connect()
        Dim d As SAPbobsCOM.Documents = CType(c.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDrafts), SAPbobsCOM.Documents)
        Dim key As String = Conv.ToText(Db.Query("SELECT IFNULL(MAX(DocEntry), 0) + 1 FROM [" & TableOf(f.ObjectType)(0) & "]").Rows(0)(0))
        Try
            DataEvent(f, BoEventTypes.et_FORM_DATA_ADD, "<?xml version=""1.0"" encoding=""UTF-16"" ?><DocumentParams><DocEntry>" & key & "</DocEntry></DocumentParams>", Sub()
                If Not d.GetByKey(CInt(Drafts(f))) OrElse d.SaveDraftToDocument() <> 0 Then Throw New Exception(c.GetLastErrorDescription)
                Drafts.Remove(f)
            End Sub)
        Catch ex As Exception
            Host.App.StatusBar.SetText(ex.Message)
        End Try
        c.Disconnect()
    End Sub

    Friend Function Open(type As String, key As String) As Form
        Dim path As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(HostForms).Assembly.Location), "forms", type & ".srf")
        If Not IO.File.Exists(path) Then Throw New Exception("Form type " & type & " is not available in the stand-in")
        Dim f As Form = BatchXml.LoadForms(IO.File.ReadAllText(path), Nothing, Nothing, True)
        Load(f, key)
        If Not String.IsNullOrEmpty(key) AndAlso Main(f).Size = 0 Then
            f.Closed = True : Host.App.Forms.All.Remove(f) : Host.App.Forms.All.RemoveAll(Function(x) x.UniqueID = f.UDFFormUID)
            Throw New Exception("No record " & key & " in " & Main(f).TableName)
        End If
        f.Visible = True
        Return f
    End Function

    ' A saved query (OUQR) run from its menu "UQ<key>": its result window, type "<key>-U-R".
    Friend Sub UserQuery(key As String)
        Dim t As System.Data.DataTable = Db.Query("SELECT QName, QString FROM OUQR WHERE IntrnalKey = @c0", New List(Of Object) From {key})
        If t.Rows.Count = 0 Then Throw New Exception("No saved query " & key)
        GridForm(key & "-U-R", CStr(t.Rows(0)(0)), CStr(t.Rows(0)(1)), key)
    End Sub

    ' A window of rows (grid "3"): saved query results, user tables.
    Friend Sub GridForm(type As String, title As String, sql As String, Optional queryKey As String = Nothing)
        Dim f As New Form(BatchXml.NextUid, type) With {.IsHost = True, .Title = title}
        If queryKey IsNot Nothing Then
            Dim c As New Conditions
            Dim x As Condition = c.Add
            x.Alias = "IntrnalKey" : x.CondVal = queryKey
            f.DataSources.DBDataSources.Add("OUQR").Query(c)
        End If
        Dim g As Grid = CType(f.Items.Add("3", BoFormItemTypes.it_GRID).Specific, Grid)
        g.DataTable = f.DataSources.DataTables.Add("DT")
        Try
            g.DataTable.ExecuteQuery(sql)
        Catch ex As Exception
            Host.App.StatusBar.SetText(ex.Message, BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error)
        End Try
        Host.App.Forms.Register(f)
        f.Visible = True
        Host.Both(f, BoEventTypes.et_FORM_LOAD)
    End Sub

    Private Sub Load(f As Form, key As String)
        Dim tk As String() = TableOf(f.ObjectType)
        f.KeyField = tk(1)
        For Each d As DBDataSource In f.DataSources.DBDataSources.L
            Try
                Dim c As New Conditions
                Dim x As Condition = c.Add
                x.Alias = tk(1) : x.CondVal = If(key, "")
                d.Query(c)
            Catch ex As Exception
                Console.Error.WriteLine("stand-in: " & d.TableName & ": " & ex.Message)
            End Try
        Next
        f.Mode = If(String.IsNullOrEmpty(key), BoFormMode.fm_ADD_MODE, BoFormMode.fm_OK_MODE)
        If String.IsNullOrEmpty(key) Then Return
        Dim ok As String = "<?xml version=""1.0"" encoding=""UTF-16"" ?><" & tk(2) & "><" & tk(3) & ">" & Security.SecurityElement.Escape(key) & "</" & tk(3) & "></" & tk(2) & ">"
        Host.Post(Sub() If Not f.Closed Then DataEvent(f, BoEventTypes.et_FORM_DATA_LOAD, ok, Nothing))
    End Sub

    Friend Function DataEvent(f As Form, t As BoEventTypes, key As String, act As Action) As Boolean
        Dim e As New BusinessObjectInfo With {.FormUID = f.UniqueID, .FormTypeEx = f.TypeEx, .Type = f.ObjectType, .ObjectKey = key, .EventType = t, .BeforeAction = True}
        If Not Host.App.RaiseData(e) Then Return False
        If act IsNot Nothing Then act()
        Host.App.RaiseData(New BusinessObjectInfo With {.FormUID = f.UniqueID, .FormTypeEx = f.TypeEx, .Type = f.ObjectType, .ObjectKey = key, .EventType = t})
        Return True
    End Function

    Private Function Main(f As Form) As DBDataSource
        Return f.DataSources.DBDataSources.Find(TableOf(f.ObjectType)(0))
    End Function

    ' Button "1" in find mode: the first record matching the filled fields of the main table.
    Friend Sub Find(f As Form)
        Dim d As DBDataSource = Main(f)
        Dim c As New Conditions
        For Each it As Item In f.Items.L.Concat(If(f.UDFFormUID = "", New List(Of Item), Host.App.Forms.Item(f.UDFFormUID).Items.L))
            If it.Bind.DataBound AndAlso it.Bind.TableName = d.TableName AndAlso it.Text <> "" Then
                Dim x As Condition = c.Add
                x.Alias = it.Bind.Alias : x.CondVal = it.Text
            End If
        Next
        Dim ps As New List(Of Object)
        Dim t As System.Data.DataTable = Db.Query("SELECT [" & f.KeyField & "] FROM [" & d.TableName & "]" & If(c.Count > 0, " WHERE " & c.ToSql(ps), "") & " ORDER BY 1 LIMIT 1", ps)
        If t.Rows.Count = 0 Then Host.App.StatusBar.SetText("No matching records found", BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error) : Return
        Load(f, Conv.ToText(t.Rows(0)(0)))
    End Sub

    ' Record navigation (1288 next, 1289 previous, 1290 first, 1291 last) by the key field.
    Friend Sub Browse(f As Form, uid As String)
        Dim d As DBDataSource = Main(f)
        Dim cur As String = d.GetValue(f.KeyField, 0)
        Dim k As String = "[" & f.KeyField & "]"
        Dim w As String = Microsoft.VisualBasic.Interaction.Choose(CInt(uid) - 1287, If(cur = "", "", " WHERE " & k & " > @c0") & " ORDER BY " & k, If(cur = "", "", " WHERE " & k & " < @c0") & " ORDER BY " & k & " DESC", " ORDER BY " & k, " ORDER BY " & k & " DESC").ToString
        Dim t As System.Data.DataTable = Db.Query("SELECT " & k & " FROM [" & d.TableName & "]" & w & " LIMIT 1", New List(Of Object) From {cur})
        If t.Rows.Count = 0 Then Host.App.StatusBar.SetText("No more records", BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Warning) : Return
        Load(f, Conv.ToText(t.Rows(0)(0)))
    End Sub

    ' Button "1" in add or update mode: the form's records go to their tables (new key: the next number).
    Friend Sub Save(f As Form, add As Boolean)
        If Drafts.ContainsKey(f) Then SaveDraft(f) : Return
        Dim m As DBDataSource = Main(f)
        If m Is Nothing OrElse m.Orig Is Nothing Then Return
        If m.Size = 0 Then m.InsertRecord(0)
        Dim key As String = m.GetValue(f.KeyField, 0)
        Dim nx As Func(Of String, String) = Function(c) Conv.ToText(Db.Query("SELECT IFNULL(MAX([" & c & "]), 0) + 1 FROM [" & m.TableName & "]").Rows(0)(0))
        ' A new numeric key here is one more than the table's highest value. The real client takes
        ' new document and object keys from its numbering series instead.
        If add AndAlso key = "" AndAlso m.T.Columns(f.KeyField).DataType IsNot GetType(String) Then key = nx(f.KeyField) : m.SetValue(f.KeyField, 0, key)
        ' DocNum likewise becomes one more than the highest DocNum in the table, whereas the real
        ' client assigns it from the document's chosen numbering series.
        If add AndAlso m.T.Columns.Contains("DocNum") AndAlso m.GetValue("DocNum", 0) = "" Then m.SetValue("DocNum", 0, nx("DocNum"))
        If add AndAlso m.T.Columns.Contains("ObjType") Then m.SetValue("ObjType", 0, f.ObjectType)
        ' A new document gets what the client fills itself: the day, the partner's name, the total of its lines.
        If add AndAlso m.T.Columns.Contains("DocTotal") Then
            If m.GetValue("DocDate", 0) = "" Then m.SetValue("DocDate", 0, Date.Today.ToString("yyyyMMdd"))
            If m.GetValue("CardName", 0) = "" Then
                Dim n As System.Data.DataTable = Db.Query("SELECT CardName FROM OCRD WHERE CardCode = @c0", New List(Of Object) From {m.GetValue("CardCode", 0)})
                If n.Rows.Count > 0 Then m.SetValue("CardName", 0, Conv.ToText(n.Rows(0)(0)))
            End If
            Dim l As DBDataSource = f.DataSources.DBDataSources.Find(m.TableName.Substring(1) & "1")
            ' DocTotal here is only the sum of the line totals, or of quantity times price for
            ' lines without a total. The real client also applies the document discount, tax,
            ' freight and rounding to the total.
            m.SetValue("DocTotal", 0, Enumerable.Range(0, If(l Is Nothing, 0, l.Size)).Sum(Function(r) If(l.GetValue("LineTotal", r) <> "", Val(l.GetValue("LineTotal", r)), Val(l.GetValue("Quantity", r)) * Val(l.GetValue("Price", r)))).ToString(Globalization.CultureInfo.InvariantCulture))
        End If
        Dim tk As String() = TableOf(f.ObjectType)
        Dim ok As String = "<?xml version=""1.0"" encoding=""UTF-16"" ?><" & tk(2) & "><" & tk(3) & ">" & Security.SecurityElement.Escape(key) & "</" & tk(3) & "></" & tk(2) & ">"
        DataEvent(f, If(add, BoEventTypes.et_FORM_DATA_ADD, BoEventTypes.et_FORM_DATA_UPDATE), ok, Sub()
            For Each d As DBDataSource In f.DataSources.DBDataSources.L
                If d.Orig Is Nothing Then Continue For
                Dim keys As New List(Of String) From {f.KeyField}
                If d IsNot m AndAlso d.Orig.Columns.Contains("LineNum") Then keys.Add("LineNum")
                For r As Integer = 0 To d.Size - 1
                    If d IsNot m Then
                        d.SetValue(f.KeyField, r, key)
                        If keys.Count > 1 AndAlso d.GetValue("LineNum", r) = "" Then d.SetValue("LineNum", r, r.ToString)
                    End If
                    Dim ps As New List(Of Object), cols As New List(Of String)
                    Dim isNew As Boolean = r >= d.Orig.Rows.Count
                    For Each c As System.Data.DataColumn In d.Orig.Columns
                        Dim v As Object = d.T.Rows(r)(c.ColumnName)
                        If isNew AndAlso Not IsDBNull(v) Then cols.Add("[" & c.ColumnName & "]") : ps.Add(v)
                        If Not isNew AndAlso (d Is m OrElse Not keys.Contains(c.ColumnName)) AndAlso Not Equals(v, d.Orig.Rows(r)(c.ColumnName)) Then cols.Add("[" & c.ColumnName & "] = @c" & ps.Count) : ps.Add(v)
                    Next
                    If isNew Then
                        DbExec.Exec("INSERT INTO [" & d.TableName & "] (" & String.Join(", ", cols) & ") VALUES (" & String.Join(", ", ps.Select(Function(x, j) "@c" & j)) & ")", ps)
                    ElseIf cols.Count > 0 Then
                        Dim w As New List(Of String)
                        For Each k As String In keys
                            w.Add("[" & k & "] = @c" & ps.Count) : ps.Add(d.Orig.Rows(r)(k))
                        Next
                        DbExec.Exec("UPDATE [" & d.TableName & "] SET " & String.Join(", ", cols) & " WHERE " & String.Join(" AND ", w), ps)
                        ' A changed code (e.g. a business partner's) is changed wherever the host's tables hold it.
                        Dim was As Object = d.Orig.Rows(r)(f.KeyField)
                        If d Is m AndAlso Not Equals(was, d.T.Rows(r)(f.KeyField)) Then
                            For Each t As System.Data.DataRow In Db.Query("SELECT TABLE_NAME FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND COLUMN_NAME = @c0 AND TABLE_NAME <> @c1", New List(Of Object) From {f.KeyField, d.TableName}).Rows
                                DbExec.Exec("UPDATE [" & CStr(t(0)) & "] SET [" & f.KeyField & "] = @c0 WHERE [" & f.KeyField & "] = @c1", New List(Of Object) From {d.T.Rows(r)(f.KeyField), was})
                            Next
                        End If
                    End If
                Next
                d.Orig = d.T.Copy
            Next
            If add Then f.Mode = BoFormMode.fm_OK_MODE
            f.Mode = If(add, BoFormMode.fm_ADD_MODE, BoFormMode.fm_OK_MODE)
        End Sub)
    End Sub
End Module
