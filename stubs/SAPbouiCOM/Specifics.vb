' Stand-in for the ERP client's UI API: what Item.Specific hands back for each item type.
Friend Class Slot
    Friend GetV As Func(Of String)
    Friend SetV As Action(Of String)
    Friend IsDate As Func(Of Boolean)
    Friend Shared Function OfItem(it As Item) As Slot
        Return New Slot With {.GetV = Function() it.Text, .SetV = Sub(v) it.Text = v, .IsDate = Function() it.IsDate}
    End Function
End Class

Friend Module Spec
    Friend Function Make(it As Item, t As BoFormItemTypes) As Object
        Dim s As Slot = Slot.OfItem(it)
        Select Case t
            Case BoFormItemTypes.it_EDIT, BoFormItemTypes.it_EXTEDIT : Return New EditText(it, s)
            Case BoFormItemTypes.it_COMBO_BOX, BoFormItemTypes.it_BUTTON_COMBO, BoFormItemTypes.it_PANE_COMBO_BOX : Return New ComboBox(it, s, New ValidValues)
            Case BoFormItemTypes.it_CHECK_BOX : Return New CheckBox(it, s)
            Case BoFormItemTypes.it_OPTION_BUTTON : Return New OptionBtn(it, s)
            Case BoFormItemTypes.it_FOLDER : Return New Folder(it, s)
            Case BoFormItemTypes.it_STATIC : Return New StaticText(it)
            Case BoFormItemTypes.it_LINKED_BUTTON : Return New LinkedButton(it)
            Case BoFormItemTypes.it_PICTURE : Return New PictureBox(it)
            Case BoFormItemTypes.it_GRID : Return New Grid(it)
            Case BoFormItemTypes.it_MATRIX : Return New Matrix(it)
            Case Else : Return New Button(it)
        End Select
    End Function
End Module

Public Class EditText
    Friend ReadOnly S As Slot
    Public ReadOnly Property Item As Item
    Public Property ChooseFromListUID As String = ""
    Public Property ChooseFromListAlias As String = ""
    Friend Sub New(it As Item, s As Slot)
        Item = it : Me.S = s
    End Sub
    Public Property Value As String
        Get
            Return S.GetV()
        End Get
        Set(value As String)
            S.SetV(Conv.Norm(value, S.IsDate())) : Host.Changed(Item)
        End Set
    End Property
    Public Property [String] As String
        Get
            Return Conv.Disp(S.GetV(), S.IsDate())
        End Get
        Set(value As String)
            Me.Value = value
        End Set
    End Property
    Public ReadOnly Property DataBind As DataBind
        Get
            Return If(Item Is Nothing, New DataBind, Item.Bind)
        End Get
    End Property
End Class

Public Class ComboBox
    Friend ReadOnly S As Slot
    Public ReadOnly Property Item As Item
    Public ReadOnly Property ValidValues As ValidValues
    Public Property ExpandType As BoExpandType
    Friend Sub New(it As Item, s As Slot, vv As ValidValues)
        Item = it : Me.S = s : ValidValues = vv
    End Sub
    Public ReadOnly Property Value As String
        Get
            Return S.GetV()
        End Get
    End Property
    Public ReadOnly Property Selected As ValidValue
        Get
            Return ValidValues.Find(S.GetV())
        End Get
    End Property
    Public Sub [Select](ByVal Index As Object, Optional ByVal SearchKey As BoSearchKey = BoSearchKey.psk_Index)
        S.SetV(ValidValues.Resolve(Index, SearchKey).Value) : Host.Changed(Item)
    End Sub
    Public Sub SelectExclusive(ByVal Index As Object, Optional ByVal SearchKey As BoSearchKey = BoSearchKey.psk_Index)
        [Select](Index, SearchKey)
    End Sub
    Public ReadOnly Property DataBind As DataBind
        Get
            Return If(Item Is Nothing, New DataBind, Item.Bind)
        End Get
    End Property
End Class

Public Class ValidValues
    Implements IEnumerable
    Friend ReadOnly L As New List(Of ValidValue)
    Public ReadOnly Property Count As Integer
        Get
            Return L.Count
        End Get
    End Property
    Public Function Item(ByVal Index As Object) As ValidValue
        Return Resolve(Index, If(TypeOf Index Is String, BoSearchKey.psk_ByValue, BoSearchKey.psk_Index))
    End Function
    Public Function Add(ByVal Value As String, ByVal Description As String) As ValidValue
        If Find(Value) IsNot Nothing Then Throw New Exception("ValidValues - Value already exists " & Value)
        Dim v As New ValidValue With {.Value = Value, .Description = Description}
        L.Add(v)
        Return v
    End Function
    Public Sub Remove(ByVal Index As Object, Optional ByVal SearchKey As BoSearchKey = BoSearchKey.psk_Index)
        L.Remove(Resolve(Index, SearchKey))
    End Sub
    ' The series of a document type (table NNM1), as the client offers them.
    Public Sub LoadSeries(ByVal ObjectType As String, ByVal Mode As BoSeriesMode)
        ' Mode is not read here, so every series stored for the object type is listed, whereas the
        ' client uses BoSeriesMode to choose which series it offers.
        For Each r As System.Data.DataRow In Db.Query("SELECT Series, SeriesName FROM NNM1 WHERE ObjectCode = @c0 ORDER BY Series", New List(Of Object) From {ObjectType}).Rows
            If Find(CStr(r(0))) Is Nothing Then Add(CStr(r(0)), CStr(r(1)))
        Next
    End Sub
    Friend Function Find(v As String) As ValidValue
        Return L.FirstOrDefault(Function(x) x.Value = v)
    End Function
    Friend Function Resolve(i As Object, k As BoSearchKey) As ValidValue
        Dim r As ValidValue
        Select Case k
            Case BoSearchKey.psk_ByValue : r = Find(CStr(i))
            Case BoSearchKey.psk_ByDescription : r = L.FirstOrDefault(Function(x) x.Description = CStr(i))
            Case Else : r = If(CInt(i) >= 0 AndAlso CInt(i) < L.Count, L(CInt(i)), Nothing)
        End Select
        If r Is Nothing Then Throw New Exception("ValidValues - Value not found " & CStr(i))
        Return r
    End Function
    ' A copy, as the client's enumerator: the add-on removes entries while it walks them.
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return L.ToList.GetEnumerator
    End Function
End Class

Public Class ValidValue
    Public Property Value As String
    Public Property Description As String
End Class

Public Class CheckBox
    Friend ReadOnly S As Slot
    Public ReadOnly Property Item As Item
    Public Property Caption As String = ""
    Public Property ValOn As String = "Y"
    Public Property ValOff As String = "N"
    Friend Sub New(it As Item, s As Slot)
        Item = it : Me.S = s
    End Sub
    Public Property Checked As Boolean
        Get
            Return S.GetV() = ValOn
        End Get
        Set(value As Boolean)
            S.SetV(If(value, ValOn, ValOff))
        End Set
    End Property
    Public ReadOnly Property DataBind As DataBind
        Get
            Return If(Item Is Nothing, New DataBind, Item.Bind)
        End Get
    End Property
End Class

Public Class OptionBtn
    Inherits CheckBox
    Friend Sub New(it As Item, s As Slot)
        MyBase.New(it, s)
        ValOn = "1" : ValOff = "0"
    End Sub
    Public ReadOnly Property Selected As Boolean
        Get
            Return Checked
        End Get
    End Property
    Public Sub [Select]()
        Host.ClickItem(Item, -1, "")
    End Sub
End Class

Public Class Folder
    Inherits CheckBox
    Public Property Pane As Integer
    Friend Sub New(it As Item, s As Slot)
        MyBase.New(it, s)
    End Sub
    Public Sub [Select]()
        Host.ClickItem(Item, -1, "")
    End Sub
End Class

Public Class Button
    Public ReadOnly Property Item As Item
    Public Property Caption As String = ""
    Public Property ChooseFromListUID As String = ""
    Public Property ChooseFromListAlias As String = ""
    Friend Sub New(it As Item)
        Item = it
    End Sub
End Class

Public Class StaticText
    Public ReadOnly Property Item As Item
    Public Property Caption As String = ""
    Friend Sub New(it As Item)
        Item = it
    End Sub
End Class

Public Class LinkedButton
    Public ReadOnly Property Item As Item
    Public Property LinkedObjectType As String = ""
    Friend Sub New(it As Item)
        Item = it
    End Sub
End Class

Public Class PictureBox
    Public ReadOnly Property Item As Item
    Friend Sub New(it As Item)
        Item = it
    End Sub
End Class
