' Stand-in for the ERP client's UI API: forms, their items and data sources.
Public Class Forms
    Implements IEnumerable
    Friend ReadOnly All As New List(Of Form)
    Public ReadOnly Property Count As Integer
        Get
            Return All.Count
        End Get
    End Property
    Public Function Item(ByVal Index As Object) As Form
        If TypeOf Index Is String Then
            Dim f As Form = Find(CStr(Index))
            If f Is Nothing Then Throw New Exception("Form - Invalid Form " & CStr(Index))
            Return f
        End If
        Return All(CInt(Index))
    End Function
    Public ReadOnly Property ActiveForm As Form
        Get
            If Host.Active IsNot Nothing AndAlso All.Contains(Host.Active) Then Return Host.Active
            Dim v As Form = All.LastOrDefault(Function(f) f.Visible)
            If v Is Nothing Then Throw New Exception("Form - No active form")
            Return v
        End Get
    End Property
    Public Function Add(ByVal UniqueID As String, Optional ByVal BorderStyle As BoFormTypes = BoFormTypes.ft_Sizable, Optional ByVal TypeCount As Integer = -1) As Form
        Dim f As New Form(UniqueID, UniqueID)
        Register(f)
        Return f
    End Function
    Public Function AddEx(ByVal creationPackage As FormCreationParams) As Form
        Return BatchXml.LoadForms(creationPackage.XmlData, creationPackage.UniqueID, creationPackage.FormType)
    End Function
    Public Function GetForm(ByVal Type As Object, ByVal TypeCount As Integer) As Form
        Dim f As Form = All.FirstOrDefault(Function(x) x.TypeEx = CStr(Type) AndAlso x.TypeCount = TypeCount)
        If f Is Nothing Then Throw New Exception("Form - Not found " & CStr(Type))
        Return f
    End Function
    Public Function GetFormByTypeAndCount(ByVal Type As Object, ByVal TypeCount As Integer) As Form
        Return GetForm(Type, TypeCount)
    End Function
    Friend Function Find(uid As String) As Form
        Return All.FirstOrDefault(Function(f) String.Equals(f.UniqueID, uid, StringComparison.OrdinalIgnoreCase))
    End Function
    Friend Sub Register(f As Form)
        Host.Stir()
        If Find(f.UniqueID) IsNot Nothing Then Throw New Exception("Form - Already exists [" & f.UniqueID & "]")
        f.TypeCount = All.Where(Function(x) x.TypeEx = f.TypeEx).Select(Function(x) x.TypeCount).DefaultIfEmpty(0).Max + 1
        All.Add(f)
    End Sub
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return All.GetEnumerator
    End Function
End Class

Public Class Form
    Public ReadOnly Property UniqueID As String
    Public Property TypeEx As String
    Public Property TypeCount As Integer
    Public Property Title As String = ""
    Public ReadOnly Property Items As Items
    Public ReadOnly Property DataSources As DataSources
    Public ReadOnly Property ChooseFromLists As New ChooseFromListCollection
    Public ReadOnly Property Menu As New Menus(Nothing)
    Public ReadOnly Property Settings As New FormSettings
    Public Property Top As Integer
    Public Property Left As Integer
    Public Property Width As Integer = 400
    Public Property Height As Integer = 300
    Public Property MaxWidth As Integer = 4000
    Public Property MaxHeight As Integer = 4000
    Public Property SupportedModes As Integer = -1
    Public Property AutoManaged As Boolean
    Public Property Modal As Boolean
    Public Property UDFFormUID As String = ""
    Public Property ObjectType As String = ""
    Friend KeyField As String = ""
    Friend IsHost As Boolean
    Friend Closed As Boolean
    Friend Shown As Boolean
    Friend ReadOnly MenusOff As New HashSet(Of String)
    Private _mode As BoFormMode = BoFormMode.fm_OK_MODE
    Private _pane As Integer
    Private _visible As Boolean

    Friend Sub New(uid As String, type As String, Optional ds As DataSources = Nothing)
        UniqueID = uid : TypeEx = type
        Items = New Items(Me)
        DataSources = If(ds, New DataSources)
    End Sub
    Public ReadOnly Property Type As Integer
        Get
            Dim n As Integer
            Return If(Integer.TryParse(TypeEx, n), n, 0)
        End Get
    End Property
    Public Property Mode As BoFormMode
        Get
            Return _mode
        End Get
        ' The client's own forms start blank in find and add mode.
        Set(value As BoFormMode)
            If IsHost AndAlso value <> _mode AndAlso (value = BoFormMode.fm_FIND_MODE OrElse value = BoFormMode.fm_ADD_MODE) Then
                For Each d As DBDataSource In DataSources.DBDataSources.L
                    d.Clear()
                    If d.Orig IsNot Nothing Then d.Orig.Rows.Clear()
                Next
            End If
            _mode = value
        End Set
    End Property
    Public Property PaneLevel As Integer
        Get
            Return _pane
        End Get
        Set(value As Integer)
            ' The level is only stored in this stub. In the client, setting it also shows just the
            ' items whose FromPane to ToPane range covers the new level, and items on pane 0 show
            ' on every level.
            _pane = value
        End Set
    End Property
    Public Property Visible As Boolean
        Get
            Return _visible
        End Get
        Set(value As Boolean)
            Dim was As Boolean = _visible
            _visible = value
            If value AndAlso Not was AndAlso Not TypeEx.StartsWith("-") Then Host.Active = Me : Host.Opened(Me) : Host.Post(Sub() Host.Activated(Me))
        End Set
    End Property
    Public Property VisibleEx As Boolean
        Get
            Return _visible
        End Get
        Set(value As Boolean)
            Visible = value
        End Set
    End Property
    Public ReadOnly Property ClientWidth As Integer
        Get
            Return Width - 16
        End Get
    End Property
    Public ReadOnly Property ClientHeight As Integer
        Get
            Return Height - 38
        End Get
    End Property
    Public ReadOnly Property Selected As Boolean
        Get
            Return Host.Active Is Me
        End Get
    End Property
    Public WriteOnly Property ActiveItem As String
        Set(value As String)
            ' Only looks the item up, throwing if the form has no such item. Unlike the client, it
            ' gives no item the focus.
            Items.Item(value)
        End Set
    End Property
    ''' <summary>
    ''' Freeze does nothing in this stub, whereas in the client Freeze(True) stops the form from
    ''' being redrawn until Freeze(False) is called.
    ''' </summary>
    Public Sub Freeze(ByVal newVal As Boolean)
    End Sub
    Public Sub [Select]()
        If Closed Then Throw New Exception("Form - Invalid Form " & UniqueID)
        Host.Active = Me
    End Sub
    Public Sub Refresh()
    End Sub
    Public Sub Update()
    End Sub
    Public Sub EnableMenu(ByVal MenuUID As String, ByVal EnableFlag As Boolean)
        If EnableFlag Then MenusOff.Remove(MenuUID) Else MenusOff.Add(MenuUID)
    End Sub
    ' Closes like the user does: et_FORM_CLOSE before (may be refused) and after.
    Public Sub Close()
        Host.CloseForm(Me)
    End Sub
End Class

Public Class FormSettings
    Public Property Enabled As Boolean
    Public Property MatrixUID As String = ""
End Class

' A collection of the client whose entries are reached by position or by their UID.
Public MustInherit Class UidList(Of T As Class)
    Implements IEnumerable
    Friend ReadOnly L As New List(Of T)
    Public ReadOnly Property Count As Integer
        Get
            Return L.Count
        End Get
    End Property
    Public Function Item(ByVal Index As Object) As T
        If TypeOf Index Is String Then
            Dim x As T = Find(CStr(Index))
            If x Is Nothing Then Throw New Exception(Missing(CStr(Index)))
            Return x
        End If
        Return L(CInt(Index))
    End Function
    Friend MustOverride Function Find(uid As String) As T
    Friend MustOverride Function Missing(uid As String) As String
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return L.GetEnumerator
    End Function
End Class

Public Class Items
    Inherits UidList(Of Item)
    Private ReadOnly _f As Form
    Friend Sub New(f As Form)
        _f = f
    End Sub
    Public Function Add(ByVal UniqueID As String, ByVal Type As BoFormItemTypes) As Item
        If Find(UniqueID) IsNot Nothing Then Throw New Exception("Item - Already exists " & UniqueID)
        Dim it As New Item(_f, UniqueID, Type)
        L.Add(it)
        Return it
    End Function
    Friend Overrides Function Find(uid As String) As Item
        Return L.FirstOrDefault(Function(i) i.UniqueID = uid)
    End Function
    Friend Overrides Function Missing(uid As String) As String
        Return "Item - Invalid item " & uid & " (form " & _f.UniqueID & ")"
    End Function
End Class

Public Class DataBind
    Public Property DataBound As Boolean
    Public Property TableName As String = ""
    Public Property [Alias] As String = ""
    Public Sub SetBound(ByVal Bound As Boolean, Optional ByVal TableName As String = "", Optional ByVal [Alias] As String = "")
        DataBound = Bound : Me.TableName = If(TableName, "") : Me.Alias = If([Alias], "")
    End Sub
End Class

Public Class Item
    Friend ReadOnly Form As Form
    Public ReadOnly Property UniqueID As String
    Public ReadOnly Property Type As BoFormItemTypes
    Public Property Left As Integer
    Public Property Top As Integer
    Public Property Width As Integer = 80
    Public Property Height As Integer = 14
    Public Property Visible As Boolean = True
    Public Property Enabled As Boolean = True
    Public Property DisplayDesc As Boolean
    Public Property AffectsFormMode As Boolean = True
    Public Property FromPane As Integer
    Public Property ToPane As Integer
    Public Property LinkTo As String = ""
    Public Property ForeColor As Integer = -1
    Public Property BackColor As Integer = -1
    Public Property TextStyle As Integer
    Public Property Description As String = ""
    Public Property RightJustified As Boolean
    Friend ReadOnly Bind As New DataBind
    Friend Local As String = ""
    Private _spec As Object

    Friend Sub New(f As Form, uid As String, type As BoFormItemTypes)
        Form = f : UniqueID = uid : Me.Type = type
    End Sub
    Public ReadOnly Property Specific As Object
        Get
            If _spec Is Nothing Then _spec = Spec.Make(Me, Type)
            Return _spec
        End Get
    End Property
    ''' <summary>
    ''' Does nothing in this stub. In the client, it sets whether the item is visible or editable in
    ''' the given modes of an auto-managed form.
    ''' </summary>
    Public Sub SetAutoManagedAttribute(ByVal Attribute As BoAutoManagedAttr, ByVal AfmMode As Integer, ByVal Behavior As BoModeVisualBehavior)
    End Sub
    ' Clicks like the user does (events before/after, then the item's own action).
    Public Sub Click(Optional ByVal ClickType As BoCellClickType = BoCellClickType.ct_Regular)
        Host.ClickItem(Me, -1, "")
    End Sub

    ' The item's text: its bound data source, or its own value.
    Friend Property Text As String
        Get
            If Bind.DataBound AndAlso Bind.Alias <> "" Then
                If Bind.TableName = "" Then
                    Dim u As UserDataSource = Form.DataSources.UserDataSources.Find(Bind.Alias)
                    If u IsNot Nothing Then Return u.ValueEx
                Else
                    Dim d As DBDataSource = Form.DataSources.DBDataSources.Find(Bind.TableName)
                    If d IsNot Nothing Then Return d.GetValue(Bind.Alias, d.Offset)
                End If
            End If
            Return Local
        End Get
        Set(value As String)
            If Bind.DataBound AndAlso Bind.Alias <> "" Then
                If Bind.TableName = "" Then
                    Dim u As UserDataSource = Form.DataSources.UserDataSources.Find(Bind.Alias)
                    If u IsNot Nothing Then u.ValueEx = value : Return
                Else
                    Dim d As DBDataSource = Form.DataSources.DBDataSources.Find(Bind.TableName)
                    If d IsNot Nothing Then d.SetValue(Bind.Alias, d.Offset, value) : Return
                End If
            End If
            Local = value
        End Set
    End Property
    Friend ReadOnly Property IsDate As Boolean
        Get
            If Not Bind.DataBound Then Return False
            If Bind.TableName = "" Then
                Dim u As UserDataSource = Form.DataSources.UserDataSources.Find(Bind.Alias)
                Return u IsNot Nothing AndAlso u.DataType = BoDataType.dt_DATE
            End If
            Dim d As DBDataSource = Form.DataSources.DBDataSources.Find(Bind.TableName)
            Return d IsNot Nothing AndAlso d.IsDate(Bind.Alias)
        End Get
    End Property
End Class

Public Class DataSources
    Public ReadOnly Property UserDataSources As New UserDataSources
    Public ReadOnly Property DBDataSources As New DBDataSources
    Public ReadOnly Property DataTables As New DataTables
End Class

Public Class UserDataSources
    Inherits UidList(Of UserDataSource)
    Public Function Add(ByVal UID As String, ByVal DataType As BoDataType, Optional ByVal Length As Integer = 10) As UserDataSource
        If Find(UID) IsNot Nothing Then Throw New Exception("UserDataSource - Already exists " & UID)
        Dim u As New UserDataSource With {.UID = UID, .DataType = DataType, .Length = Length}
        L.Add(u)
        Return u
    End Function
    Friend Overrides Function Find(uid As String) As UserDataSource
        Return L.FirstOrDefault(Function(u) String.Equals(u.UID, uid, StringComparison.OrdinalIgnoreCase))
    End Function
    Friend Overrides Function Missing(uid As String) As String
        Return "UserDataSource - Invalid UID " & uid
    End Function
End Class

Public Class UserDataSource
    Public Property UID As String
    Public Property DataType As BoDataType
    Public Property Length As Integer
    Private _v As String = ""
    ' Dates are held as yyyyMMdd, numbers with a dot.
    Public Property ValueEx As String
        Get
            Return _v
        End Get
        Set(value As String)
            _v = Conv.Norm(value, DataType = BoDataType.dt_DATE)
        End Set
    End Property
    Public Property Value As Object
        Get
            Return _v
        End Get
        Set(value As Object)
            ValueEx = Conv.ToText(value)
        End Set
    End Property
End Class

Public Class DataTables
    Inherits UidList(Of DataTable)
    Public Function Add(ByVal UID As String) As DataTable
        If Find(UID) IsNot Nothing Then Throw New Exception("DataTable - Already exists " & UID)
        Dim d As New DataTable With {.UniqueID = UID}
        L.Add(d)
        Return d
    End Function
    Friend Overrides Function Find(uid As String) As DataTable
        Return L.FirstOrDefault(Function(d) String.Equals(d.UniqueID, uid, StringComparison.OrdinalIgnoreCase))
    End Function
    Friend Overrides Function Missing(uid As String) As String
        Return "DataTable - Invalid UID " & uid
    End Function
End Class

Public Class DBDataSources
    Inherits UidList(Of DBDataSource)
    Public Function Add(ByVal TableName As String) As DBDataSource
        Dim d As DBDataSource = Find(TableName)
        If d Is Nothing Then d = New DBDataSource(TableName) : L.Add(d)
        Return d
    End Function
    Friend Overrides Function Find(t As String) As DBDataSource
        Return L.FirstOrDefault(Function(d) String.Equals(d.TableName, t, StringComparison.OrdinalIgnoreCase))
    End Function
    Friend Overrides Function Missing(uid As String) As String
        Return "DBDataSource - Invalid table " & uid
    End Function
End Class

' Rows of one table of the database, read by Query.
Public Class DBDataSource
    Public ReadOnly Property TableName As String
    Public Property Offset As Integer
    Friend T As New System.Data.DataTable
    Friend Orig As System.Data.DataTable
    Friend Sub New(t As String)
        TableName = t
    End Sub
    Public ReadOnly Property Size As Integer
        Get
            Return T.Rows.Count
        End Get
    End Property
    Public Sub Query(Optional ByVal Conditions As Conditions = Nothing)
        Dim ps As New List(Of Object)
        Dim w As String = If(Conditions Is Nothing OrElse Conditions.Count = 0, "", " WHERE " & Conditions.ToSql(ps))
        T = Db.Query("SELECT * FROM [" & TableName & "]" & w, ps)
        Orig = T.Copy
        Offset = 0
    End Sub
    Public Function GetValue(ByVal Index As Object, ByVal RecordNumber As Integer) As String
        Dim c As Integer = Col(Index)
        If c < 0 OrElse RecordNumber < 0 OrElse RecordNumber >= T.Rows.Count Then Return ""
        Return Conv.ToText(T.Rows(RecordNumber)(c))
    End Function
    Public Sub SetValue(ByVal Index As Object, ByVal RecordNumber As Integer, ByVal NewVal As String)
        If TypeOf Index Is String AndAlso Not T.Columns.Contains(CStr(Index)) Then T.Columns.Add(CStr(Index))
        While T.Rows.Count <= RecordNumber
            T.Rows.Add(T.NewRow)
        End While
        Dim c As Integer = Col(Index)
        T.Rows(RecordNumber)(c) = Conv.FromText(NewVal, T.Columns(c).DataType)
    End Sub
    Public Sub Clear()
        T.Rows.Clear()
    End Sub
    Public Sub InsertRecord(ByVal RecordNumber As Integer)
        T.Rows.InsertAt(T.NewRow, Math.Min(RecordNumber, T.Rows.Count))
    End Sub
    Friend Function IsDate(f As String) As Boolean
        Return T.Columns.Contains(f) AndAlso T.Columns(f).DataType Is GetType(DateTime)
    End Function
    Private Function Col(i As Object) As Integer
        If TypeOf i Is String Then Return If(T.Columns.Contains(CStr(i)), T.Columns(CStr(i)).Ordinal, -1)
        Return CInt(i)
    End Function
End Class

Public Class ChooseFromListCollection
    Inherits UidList(Of ChooseFromList)
    Friend Overrides Function Find(uid As String) As ChooseFromList
        Return L.FirstOrDefault(Function(x) x.UniqueID = uid)
    End Function
    Friend Overrides Function Missing(uid As String) As String
        Return "ChooseFromList - Invalid UID " & uid
    End Function
End Class

Public Class ChooseFromList
    Public Property UniqueID As String
    Public Property ObjectType As String
    Public Property MultiSelection As Boolean
    Private _c As New Conditions
    Public Sub SetConditions(ByVal Conditions As Conditions)
        _c = If(Conditions, New Conditions)
    End Sub
    Friend ReadOnly Property Conds As Conditions
        Get
            Return _c
        End Get
    End Property
End Class
