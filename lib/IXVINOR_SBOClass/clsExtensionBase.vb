''' <summary>
''' Base of an extension loaded by SBOTools.LoadExtension: it installs its metadata (CheckInstall), adds its event filters
''' (LoadFilter) and receives the item, right-click and menu events of the client through its SBOapp_* handlers.
''' </summary>
Public Class clsExtensionBase
    Public LastErrorCode As Integer = 0
    Public LastErrorDesc As String = ""
    Public LasrErrorSource As String = ""

    Public Sub New()
        Dim app As SAPbouiCOM.Application = SBOTools.SBOapp
        If app Is Nothing Then Exit Sub
        AddHandler app.ItemEvent, AddressOf OnItemEvent
        AddHandler app.RightClickEvent, AddressOf OnRightClickEvent
        AddHandler app.MenuEvent, AddressOf OnMenuEvent
    End Sub

    Private Sub OnItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        SBOapp_ItemEvent(FormUID, pVal, BubbleEvent)
    End Sub

    Private Sub OnRightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)
        SBOapp_RightClickEvent(eventInfo, BubbleEvent)
    End Sub

    Private Sub OnMenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        SBOapp_MenuEvent(pVal, BubbleEvent)
    End Sub

    ''' <summary>Installs the extension's tables and fields; sets pModif when the metadata changed. False: see LastError*.</summary>
    Public Overridable Function CheckInstall(ByRef pModif As Boolean) As Boolean
        Dim a As Object() = {pModif}
        CheckInstall = Own("CheckInstall", a, True)
        pModif = a(0)
    End Function

    Public Overridable Function LoadFilter() As Boolean
        Return Own("LoadFilter", New Object() {}, True)
    End Function

    Public Overridable Sub SBOapp_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Dim a As Object() = {pFormUID, pEvent, pBubbleEvent}
        Own("SBOapp_ItemEvent", a, Nothing)
        pBubbleEvent = a(2)
    End Sub

    Public Overridable Sub SBOapp_RightClickEvent(ByRef pEvent As SAPbouiCOM.ContextMenuInfo, ByRef pBubbleEvent As Boolean)
        Dim a As Object() = {pEvent, pBubbleEvent}
        Own("SBOapp_RightClickEvent", a, Nothing)
        pBubbleEvent = a(1)
    End Sub

    Public Overridable Sub SBOapp_MenuEvent(ByRef pEvent As SAPbouiCOM.MenuEvent, ByRef pBubbleEvent As Boolean)
        Dim a As Object() = {pEvent, pBubbleEvent}
        Own("SBOapp_MenuEvent", a, Nothing)
        pBubbleEvent = a(1)
    End Sub

    ' An extension may declare these members without Overrides (they then shadow the ones above): call its own
    ' and take its LastError* fields over, so callers holding a clsExtensionBase see them.
    Private Function Own(ByVal pName As String, ByVal pArgs As Object(), ByVal pDefault As Object) As Object
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.DeclaredOnly
        Dim t As Type = Me.GetType
        While t IsNot GetType(clsExtensionBase)
            Dim m As Reflection.MethodInfo = t.GetMethod(pName, flags)
            If m IsNot Nothing AndAlso m.GetBaseDefinition.DeclaringType Is t Then
                Own = m.Invoke(Me, pArgs)
                For Each f As Reflection.FieldInfo In t.GetFields(flags)
                    Dim b As Reflection.FieldInfo = GetType(clsExtensionBase).GetField(f.Name)
                    If b IsNot Nothing AndAlso b.FieldType Is f.FieldType Then b.SetValue(Me, f.GetValue(Me))
                Next
                Exit Function
            End If
            t = t.BaseType
        End While
        Return pDefault
    End Function
End Class
