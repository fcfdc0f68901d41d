' Stand-in for the ERP client's UI API: menu bar and context menus.
Public Class Menus
    Inherits UidList(Of MenuItem)
    Friend ReadOnly Owner As MenuItem
    Friend Sub New(owner As MenuItem)
        Me.Owner = owner
    End Sub
    Public Function Exists(ByVal UID As String) As Boolean
        Return Find(UID) IsNot Nothing
    End Function
    Public Function Add(ByVal UniqueID As String, ByVal [String] As String, ByVal Type As BoMenuType, ByVal Position As Integer) As MenuItem
        If Find(UniqueID) IsNot Nothing Then Throw New Exception("Menu - Already exists " & UniqueID)
        Dim m As New MenuItem(UniqueID, [String], Type, Me)
        If Position < 0 OrElse Position > L.Count Then L.Add(m) Else L.Insert(Position, m)
        Return m
    End Function
    Public Function AddEx(ByVal oCreationPackage As MenuCreationParams) As MenuItem
        Dim p As MenuCreationParams = oCreationPackage
        Dim m As MenuItem = Add(p.UniqueID, p.String, p.Type, p.Position)
        m.Image = p.Image : m.Enabled = p.Enabled : m.Checked = p.Checked
        Return m
    End Function
    Public Sub Remove(ByVal oMenuItem As MenuItem)
        RemoveEx(oMenuItem.UID)
    End Sub
    Public Sub RemoveEx(ByVal UID As String)
        Dim m As MenuItem = Find(UID)
        If m Is Nothing Then Throw New Exception("Menu - Invalid UID " & UID)
        m.Parent.L.Remove(m)
    End Sub
    ' By UID, anywhere in the tree below (the application's menus find any entry).
    Friend Overrides Function Find(uid As String) As MenuItem
        For Each m As MenuItem In L
            If m.UID = uid Then Return m
            Dim s As MenuItem = m.SubMenus.Find(uid)
            If s IsNot Nothing Then Return s
        Next
        Return Nothing
    End Function
    Friend Sub Print(ind As String)
        For Each m As MenuItem In L
            Host.Print(ind & m.UID & " """ & m.String & """" & If(m.Type = BoMenuType.mt_POPUP, " >", "") & If(m.Enabled, "", " (disabled)") & If(m.Checked, " (checked)", ""))
            m.SubMenus.Print(ind & "  ")
        Next
    End Sub
    Friend Overrides Function Missing(uid As String) As String
        Return "Menu - Invalid UID " & uid
    End Function
End Class

Public Class MenuItem
    Friend ReadOnly Parent As Menus
    Public ReadOnly Property UID As String
    Public Property [String] As String
    Public Property Type As BoMenuType
    Public Property Enabled As Boolean = True
    Public Property Checked As Boolean
    Public Property Image As String = ""
    Public ReadOnly Property SubMenus As Menus
    Friend Sub New(uid As String, caption As String, type As BoMenuType, parent As Menus)
        Me.UID = uid : Me.String = caption : Me.Type = type : Me.Parent = parent
        SubMenus = New Menus(Me)
    End Sub
    Public Sub Activate()
        Host.ClickMenu(UID)
    End Sub
End Class
