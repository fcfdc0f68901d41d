' Stand-in for the ERP client's UI API: data tables, grids and matrices.
Public Class DataTable
    Public Property UniqueID As String = ""
    Friend T As New System.Data.DataTable
    Friend Ver As Integer
    Friend Q As Integer ' queries run and clears: the grid gets new columns (their type, values and settings go)
    Public ReadOnly Property Columns As DataColumns
    Public ReadOnly Property Rows As DataRows
    Public Sub New()
        Columns = New DataColumns(Me) : Rows = New DataRows(Me)
    End Sub
    Public Sub ExecuteQuery(ByVal SqlStatement As String)
        T = Db.Query(SqlStatement)
        ' As on the host, a query with no result leaves one empty row.
        If T.Rows.Count = 0 Then T.Rows.Add(T.NewRow)
        Ver += 1 : Q += 1
    End Sub
    Public Sub Clear()
        T = New System.Data.DataTable
        Ver += 1 : Q += 1
    End Sub
    Public Function GetValue(ByVal Column As Object, ByVal rowIndex As Integer) As Object
        Dim o As Object = T.Rows(rowIndex)(Col(Column))
        If Not IsDBNull(o) Then Return o
        Dim ty As Type = T.Columns(Col(Column)).DataType
        If ty Is GetType(Integer) Then Return 0
        If ty Is GetType(Double) Then Return 0.0
        If ty Is GetType(DateTime) Then Return New DateTime(1899, 12, 30)
        Return ""
    End Function
    Public Sub SetValue(ByVal Column As Object, ByVal rowIndex As Integer, ByVal Value As Object)
        Dim c As Integer = Col(Column)
        T.Rows(rowIndex)(c) = Conv.FromText(Value, T.Columns(c).DataType)
    End Sub
    Friend Function Col(c As Object) As Integer
        If TypeOf c Is String Then
            If Not T.Columns.Contains(CStr(c)) Then Throw New Exception("DataTable - Invalid column " & CStr(c))
            Return T.Columns(CStr(c)).Ordinal
        End If
        Return CInt(c)
    End Function
    Friend Function Text(c As Integer, r As Integer) As String
        Return Conv.ToText(T.Rows(r)(c))
    End Function
End Class

Public Class DataColumns
    Implements IEnumerable
    Private ReadOnly _d As DataTable
    Friend Sub New(d As DataTable)
        _d = d
    End Sub
    Public ReadOnly Property Count As Integer
        Get
            Return _d.T.Columns.Count
        End Get
    End Property
    Public Function Item(ByVal Index As Object) As DataColumn
        Return New DataColumn(_d.T.Columns(_d.Col(Index)))
    End Function
    Public Function Add(ByVal UID As String, ByVal ColFieldType As BoFieldsType, Optional ByVal MaxLength As Integer = 0) As DataColumn
        Dim ty As Type = GetType(String)
        Select Case ColFieldType
            Case BoFieldsType.ft_Integer, BoFieldsType.ft_ShortNumber : ty = GetType(Integer)
            Case BoFieldsType.ft_Date : ty = GetType(DateTime)
            Case BoFieldsType.ft_AlphaNumeric, BoFieldsType.ft_Text, BoFieldsType.ft_NotDefined
            Case Else : ty = GetType(Double)
        End Select
        Dim c As System.Data.DataColumn = _d.T.Columns.Add(UID, ty)
        c.ExtendedProperties("ft") = ColFieldType
        _d.Ver += 1
        Return New DataColumn(c)
    End Function
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _d.T.Columns.Cast(Of System.Data.DataColumn).Select(Function(c) New DataColumn(c)).GetEnumerator
    End Function
End Class

Public Class DataColumn
    Private ReadOnly _c As System.Data.DataColumn
    Friend Sub New(c As System.Data.DataColumn)
        _c = c
    End Sub
    Public ReadOnly Property Name As String
        Get
            Return _c.ColumnName
        End Get
    End Property
    Public ReadOnly Property Type As BoFieldsType
        Get
            If _c.ExtendedProperties.ContainsKey("ft") Then Return CType(_c.ExtendedProperties("ft"), BoFieldsType)
            If _c.DataType Is GetType(Integer) Then Return BoFieldsType.ft_Integer
            If _c.DataType Is GetType(Double) Then Return BoFieldsType.ft_Float
            If _c.DataType Is GetType(DateTime) Then Return BoFieldsType.ft_Date
            Return BoFieldsType.ft_AlphaNumeric
        End Get
    End Property
End Class

Public Class DataRows
    Private ReadOnly _d As DataTable
    Friend Sub New(d As DataTable)
        _d = d
    End Sub
    Public ReadOnly Property Count As Integer
        Get
            Return _d.T.Rows.Count
        End Get
    End Property
    Public Sub Add(Optional ByVal Count As Integer = 1)
        For i As Integer = 1 To Count
            _d.T.Rows.Add(_d.T.NewRow)
        Next
    End Sub
    Public Sub Remove(ByVal RowIndex As Integer)
        _d.T.Rows.RemoveAt(RowIndex)
    End Sub
    Public Sub Clear()
        _d.T.Rows.Clear()
    End Sub
End Class

Friend Class GRow
    Friend Dt As Integer
    Friend Level As Integer
    Friend First As Integer
End Class

Public Class Grid
    Public ReadOnly Property Item As Item
    Public Property SelectionMode As BoMatrixSelect = BoMatrixSelect.ms_None
    Public Property CollapseLevel As Integer
    Public ReadOnly Property Rows As GridRows
    Private _dt As DataTable
    Private ReadOnly _cols As GridColumns
    Friend Sub New(it As Item)
        Item = it
        Rows = New GridRows(Me)
        _cols = New GridColumns(Me)
    End Sub
    Public Property DataTable As DataTable
        Get
            Return _dt
        End Get
        Set(value As DataTable)
            _dt = value
        End Set
    End Property
    Public ReadOnly Property Columns As GridColumns
        Get
            _cols.Sync()
            Return _cols
        End Get
    End Property
    Public Function GetDataTableRowIndex(ByVal rowIndex As Integer) As Integer
        Dim m As List(Of GRow) = Map()
        Return If(rowIndex >= 0 AndAlso rowIndex < m.Count, m(rowIndex).Dt, -1)
    End Function
    ''' <summary>
    ''' This method has an empty body in this stub, so column widths stay as set (80 by default).
    ''' The real grid resizes each column to fit its contents.
    ''' </summary>
    Public Sub AutoResizeColumns()
    End Sub
    ' Grid rows: with a collapse level, a group row comes before each new value of the first columns.
    Friend Function Map() As List(Of GRow)
        Dim res As New List(Of GRow)
        If _dt Is Nothing Then Return res
        Dim n As Integer = Math.Min(CollapseLevel, _dt.T.Columns.Count - 1)
        For i As Integer = 0 To _dt.T.Rows.Count - 1
            For l As Integer = 0 To n - 1
                Dim changed As Boolean = (i = 0)
                For k As Integer = 0 To l
                    If Not changed AndAlso _dt.Text(k, i) <> _dt.Text(k, i - 1) Then changed = True
                Next
                If changed Then res.Add(New GRow With {.Dt = -1, .Level = l, .First = i})
            Next
            res.Add(New GRow With {.Dt = i, .Level = Math.Max(n, 0), .First = i})
        Next
        Return res
    End Function
End Class

Public Class GridRows
    Private ReadOnly _g As Grid
    Private ReadOnly _sel As New SelectedRows
    Public ReadOnly Property SelectedRows As SelectedRows
        Get
            _g.Columns.Sync() ' a new query clears the selection
            Return _sel
        End Get
    End Property
    Friend Sub New(g As Grid)
        _g = g
    End Sub
    Public ReadOnly Property Count As Integer
        Get
            Return _g.Map.Count
        End Get
    End Property
    Public Function IsLeaf(ByVal RowIndex As Integer) As Boolean
        Return _g.GetDataTableRowIndex(RowIndex) >= 0
    End Function
    Public Function GetParent(ByVal RowIndex As Integer) As Integer
        Dim m As List(Of GRow) = _g.Map
        For i As Integer = RowIndex - 1 To 0 Step -1
            If m(i).Level < m(RowIndex).Level AndAlso m(i).Dt < 0 Then Return i
        Next
        Return -1
    End Function
    ''' <summary>
    ''' This method does nothing in this stub, unlike the real grid, which opens the given group
    ''' row. Map lists every group row and data row whatever the collapse state, so Count and row
    ''' indexes here are the same whether a group is open or closed.
    ''' </summary>
    Public Sub Expand(ByVal RowIndex As Integer)
    End Sub
    ''' <summary>
    ''' This method has an empty body in this stub. The real grid opens every group row.
    ''' </summary>
    Public Sub ExpandAll()
    End Sub
    ''' <summary>
    ''' This method has an empty body in this stub. The real grid closes every group row down to its
    ''' top level.
    ''' </summary>
    Public Sub CollapseAll()
    End Sub
End Class

Public Class SelectedRows
    Friend ReadOnly L As New List(Of Integer)
    Public ReadOnly Property Count As Integer
        Get
            Return L.Count
        End Get
    End Property
    Public Sub Add(ByVal RowIndex As Integer)
        If Not L.Contains(RowIndex) Then L.Add(RowIndex)
    End Sub
    Public Sub Remove(ByVal RowIndex As Integer)
        L.Remove(RowIndex)
    End Sub
    Public Sub Clear()
        L.Clear()
    End Sub
    Public Function IsSelected(ByVal RowIndex As Integer) As Boolean
        Return L.Contains(RowIndex)
    End Function
    Public Function Item(ByVal Index As Object, Optional ByVal OrderType As BoOrderType = BoOrderType.ot_SelectionOrder) As Integer
        If OrderType = BoOrderType.ot_RowOrder Then Return L.OrderBy(Function(x) x).ElementAt(CInt(Index))
        Return L(CInt(Index))
    End Function
End Class

Public Class GridColumns
    Implements IEnumerable
    Friend ReadOnly L As New List(Of GridColumn)
    Private ReadOnly _g As Grid
    Private _ver As Integer = -1, _q As Integer = -1
    Private _dt As DataTable
    Friend Sub New(g As Grid)
        _g = g
    End Sub
    Friend Sub Sync()
        Dim d As DataTable = _g.DataTable
        If d Is Nothing OrElse (d Is _dt AndAlso d.Ver = _ver) Then Return
        Dim old As List(Of GridColumn) = If(d Is _dt AndAlso d.Q = _q, L.ToList, New List(Of GridColumn))
        _dt = d : _ver = d.Ver : _q = d.Q
        If old.Count = 0 Then _g.Rows.SelectedRows.Clear()
        L.Clear()
        For Each c As System.Data.DataColumn In d.T.Columns
            Dim o As GridColumn = old.FirstOrDefault(Function(x) x.UniqueID = c.ColumnName)
            L.Add(If(o, New EditTextColumn(Me, c.ColumnName)))
        Next
    End Sub
    Public ReadOnly Property Count As Integer
        Get
            Return L.Count
        End Get
    End Property
    Public Function Item(ByVal Index As Object) As GridColumn
        If TypeOf Index Is String Then
            Dim c As GridColumn = L.FirstOrDefault(Function(x) x.UniqueID = CStr(Index))
            If c Is Nothing Then Throw New Exception("Grid - Invalid column " & CStr(Index))
            Return c
        End If
        Return L(CInt(Index))
    End Function
    Friend ReadOnly Property Grid As Grid
        Get
            Return _g
        End Get
    End Property
    ' A column changes its kind (and so its object) when its Type is set.
    Friend Sub Replace(o As GridColumn, n As GridColumn)
        n.Editable = o.Editable : n.Visible = o.Visible : n.Width = o.Width : n.TitleObject.Caption = o.TitleObject.Caption
        L(L.IndexOf(o)) = n
    End Sub
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return L.ToList.GetEnumerator
    End Function
End Class

Public Class ColumnTitle
    Public Property Caption As String = ""
End Class

Public Class GridColumn
    Friend ReadOnly Owner As GridColumns
    Public ReadOnly Property UniqueID As String
    Public Property Editable As Boolean = True
    Public Property Visible As Boolean = True
    Public Property Width As Integer = 80
    Public Property Description As String = ""
    Public Property RightJustified As Boolean
    Public Property AffectsFormMode As Boolean = True
    Public Property BackColor As Integer = -1
    Public Property ForeColor As Integer = -1
    Public Property TextStyle As Integer
    Public ReadOnly Property TitleObject As New ColumnTitle
    Friend Sub New(o As GridColumns, uid As String)
        Owner = o : UniqueID = uid : TitleObject.Caption = uid
    End Sub
    Public Property Type As BoGridColumnType
        Get
            If TypeOf Me Is ComboBoxColumn Then Return BoGridColumnType.gct_ComboBox
            If TypeOf Me Is CheckBoxColumn Then Return BoGridColumnType.gct_CheckBox
            Return BoGridColumnType.gct_EditText
        End Get
        Set(value As BoGridColumnType)
            If value = Type Then Return
            Select Case value
                Case BoGridColumnType.gct_ComboBox : Owner.Replace(Me, New ComboBoxColumn(Owner, UniqueID))
                Case BoGridColumnType.gct_CheckBox : Owner.Replace(Me, New CheckBoxColumn(Owner, UniqueID))
                Case Else : Owner.Replace(Me, New EditTextColumn(Owner, UniqueID))
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Modifiers is ignored in this stub, so a click never carries Ctrl or Shift. In Extended
    ''' selection mode, each click therefore adds its row to the selection instead of replacing it.
    ''' </summary>
    Public Sub Click(ByVal RowIndex As Integer, Optional ByVal DoubleClick As Boolean = False, Optional ByVal Modifiers As Integer = 0)
        If DoubleClick Then
            Host.DoubleClick(Owner.Grid.Item, RowIndex, UniqueID)
        Else
            Host.ClickItem(Owner.Grid.Item, RowIndex, UniqueID)
        End If
    End Sub
    Friend Function Cell(row As Integer) As String
        Dim d As Integer = Owner.Grid.GetDataTableRowIndex(row)
        If d < 0 Then Return ""
        Return Owner.Grid.DataTable.Text(Owner.Grid.DataTable.Col(UniqueID), d)
    End Function
End Class

Public Class ColumnSetting
    Public Property SumType As BoColumnSumType
    Public Property SumValue As String = ""
End Class

Public Class EditTextColumn
    Inherits GridColumn
    Public Property LinkedObjectType As String = ""
    Public Property ChooseFromListUID As String = ""
    Public Property ChooseFromListAlias As String = ""
    Public ReadOnly Property ColumnSetting As New ColumnSetting
    Friend Sub New(o As GridColumns, uid As String)
        MyBase.New(o, uid)
    End Sub
    Public Function GetText(ByVal RowIndex As Integer) As String
        Return Cell(RowIndex)
    End Function
End Class

Public Class ComboBoxColumn
    Inherits GridColumn
    Public Property DisplayType As BoComboDisplayType
    Public Property ExpandType As BoExpandType
    Public ReadOnly Property ValidValues As New ValidValues
    Friend Sub New(o As GridColumns, uid As String)
        MyBase.New(o, uid)
    End Sub
    Public Function GetSelectedValue(ByVal RowIndex As Integer) As ValidValue
        Return ValidValues.Find(Cell(RowIndex))
    End Function
End Class

Public Class CheckBoxColumn
    Inherits GridColumn
    Friend Sub New(o As GridColumns, uid As String)
        MyBase.New(o, uid)
    End Sub
    Public Function IsChecked(ByVal RowIndex As Integer) As Boolean
        Return Cell(RowIndex) = "Y"
    End Function
    Public Sub Check(ByVal RowIndex As Integer, ByVal Checked As Boolean)
        Dim g As Grid = Owner.Grid
        g.DataTable.SetValue(UniqueID, g.GetDataTableRowIndex(RowIndex), If(Checked, "Y", "N"))
    End Sub
End Class

Public Class Matrix
    Public ReadOnly Property Item As Item
    Public ReadOnly Property Columns As Columns
    Friend NRows As Integer
    Friend Sub New(it As Item)
        Item = it : Columns = New Columns(Me)
    End Sub
    ' Rows of the data source the first bound column reads, else rows added by code or input.
    Public ReadOnly Property RowCount As Integer
        Get
            Dim d As DBDataSource = Columns.Source
            Return If(d Is Nothing, NRows, d.Size)
        End Get
    End Property
    ' The client's own forms keep an empty row at the end for a new line.
    Public ReadOnly Property VisualRowCount As Integer
        Get
            Return RowCount + If(Item.Form.IsHost AndAlso Columns.Source IsNot Nothing, 1, 0)
        End Get
    End Property
    Public Sub Clear()
        NRows = 0
        For Each c As Column In Columns.L
            c.Vals.Clear()
        Next
    End Sub
End Class

Public Class Columns
    Inherits UidList(Of Column)
    Friend ReadOnly M As Matrix
    Friend Sub New(m As Matrix)
        Me.M = m
    End Sub
    Public Function Add(ByVal UniqueID As String, ByVal Type As BoFormItemTypes) As Column
        Dim c As New Column(Me, UniqueID, Type)
        L.Add(c)
        Return c
    End Function
    Friend Function Source() As DBDataSource
        For Each c As Column In L
            If c.DataBind.DataBound AndAlso c.DataBind.TableName <> "" Then Return M.Item.Form.DataSources.DBDataSources.Find(c.DataBind.TableName)
        Next
        Return Nothing
    End Function
    Friend Overrides Function Find(uid As String) As Column
        Return L.FirstOrDefault(Function(x) x.UniqueID = uid)
    End Function
    Friend Overrides Function Missing(uid As String) As String
        Return "Matrix - Invalid column " & uid
    End Function
End Class

Public Class Column
    Friend ReadOnly Owner As Columns
    Public ReadOnly Property UniqueID As String
    Public ReadOnly Property Type As BoFormItemTypes
    Public Property Editable As Boolean = True
    Public Property Visible As Boolean = True
    Public Property Width As Integer = 80
    Public Property Description As String = ""
    Public Property RightJustified As Boolean
    Public Property ChooseFromListUID As String = ""
    Public Property ChooseFromListAlias As String = ""
    Public ReadOnly Property TitleObject As New ColumnTitle
    Public ReadOnly Property DataBind As New DataBind
    Public ReadOnly Property ValidValues As New ValidValues
    Public ReadOnly Property Cells As Cells
    Friend ReadOnly Vals As New List(Of String)
    Friend Sub New(o As Columns, uid As String, t As BoFormItemTypes)
        Owner = o : UniqueID = uid : Type = t : Cells = New Cells(Me)
    End Sub
    Public Property Title As String
        Get
            Return TitleObject.Caption
        End Get
        Set(value As String)
            TitleObject.Caption = value
        End Set
    End Property
    Private Function Src() As DBDataSource
        If Not DataBind.DataBound OrElse DataBind.TableName = "" Then Return Nothing
        Return Owner.M.Item.Form.DataSources.DBDataSources.Find(DataBind.TableName)
    End Function
    Friend Function GetCell(row As Integer) As String
        Dim d As DBDataSource = Src()
        If d IsNot Nothing Then Return d.GetValue(DataBind.Alias, row - 1)
        Return If(row >= 1 AndAlso row <= Vals.Count, Vals(row - 1), "")
    End Function
    Friend Sub SetCell(row As Integer, v As String)
        Dim d As DBDataSource = Src()
        If d IsNot Nothing Then d.SetValue(DataBind.Alias, row - 1, v) : Return
        While Vals.Count < row
            Vals.Add("")
        End While
        Vals(row - 1) = v
        If Owner.M.NRows < row Then Owner.M.NRows = row
    End Sub
    Friend Function IsDate() As Boolean
        Dim d As DBDataSource = Src()
        Return d IsNot Nothing AndAlso d.IsDate(DataBind.Alias)
    End Function
End Class

Public Class Cells
    Private ReadOnly _c As Column
    Friend Sub New(c As Column)
        _c = c
    End Sub
    Public ReadOnly Property Count As Integer
        Get
            Return _c.Owner.M.RowCount
        End Get
    End Property
    Public Function Item(ByVal Index As Object) As Cell
        Return New Cell(_c, CInt(Index))
    End Function
End Class

Public Class Cell
    Private ReadOnly _c As Column
    Private ReadOnly _r As Integer
    Friend Sub New(c As Column, r As Integer)
        _c = c : _r = r
    End Sub
    Public ReadOnly Property Specific As Object
        Get
            Dim c As Column = _c, r As Integer = _r
            Dim s As New Slot With {.GetV = Function() c.GetCell(r), .SetV = Sub(v) c.SetCell(r, v), .IsDate = Function() c.IsDate}
            Select Case c.Type
                Case BoFormItemTypes.it_COMBO_BOX : Return New ComboBox(Nothing, s, c.ValidValues)
                Case BoFormItemTypes.it_CHECK_BOX : Return New CheckBox(Nothing, s)
                Case Else : Return New EditText(Nothing, s)
            End Select
        End Get
    End Property
    ''' <summary>
    ''' In this stub, ClickType and Modifiers are ignored and every call acts as a plain single
    ''' click raising et_CLICK and et_ITEM_PRESSED. The real cell honours a double or linked click.
    ''' </summary>
    Public Sub Click(Optional ByVal ClickType As BoCellClickType = BoCellClickType.ct_Regular, Optional ByVal Modifiers As Integer = 0)
        Host.ClickItem(_c.Owner.M.Item, _r, _c.UniqueID)
    End Sub
End Class
