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
        Return True
    End Function

    Public Overridable Function LoadFilter() As Boolean
        Return True
    End Function

    Public Overridable Sub SBOapp_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
    End Sub

    Public Overridable Sub SBOapp_RightClickEvent(ByRef pEvent As SAPbouiCOM.ContextMenuInfo, ByRef pBubbleEvent As Boolean)
    End Sub

    Public Overridable Sub SBOapp_MenuEvent(ByRef pEvent As SAPbouiCOM.MenuEvent, ByRef pBubbleEvent As Boolean)
    End Sub
End Class
