' Stand-in for the ERP client's UI API: connection, the application object, its events and filters.
Imports System.Windows.Forms

Public Class SboGuiApi
    Private _app As Application
    ' Accepts the connection string as given (nothing is decoded) and starts the console client.
    Public Sub Connect(ByVal connectionString As String)
        _app = Host.Start()
    End Sub
    Public Function GetApplication(Optional ByVal ConnectionID As Integer = -1) As Application
        Return _app
    End Function
End Class

Public Delegate Sub _IApplicationEvents_ItemEventEventHandler(ByVal FormUID As String, ByRef pVal As ItemEvent, ByRef BubbleEvent As Boolean)
Public Delegate Sub _IApplicationEvents_MenuEventEventHandler(ByRef pVal As MenuEvent, ByRef BubbleEvent As Boolean)
Public Delegate Sub _IApplicationEvents_RightClickEventEventHandler(ByRef eventInfo As ContextMenuInfo, ByRef BubbleEvent As Boolean)
Public Delegate Sub _IApplicationEvents_FormDataEventEventHandler(ByRef BusinessObjectInfo As BusinessObjectInfo, ByRef BubbleEvent As Boolean)
Public Delegate Sub _IApplicationEvents_AppEventEventHandler(ByVal EventType As BoAppEventTypes)

Public Class Application
    Public Event ItemEvent As _IApplicationEvents_ItemEventEventHandler
    Public Event MenuEvent As _IApplicationEvents_MenuEventEventHandler
    Public Event RightClickEvent As _IApplicationEvents_RightClickEventEventHandler
    Public Event FormDataEvent As _IApplicationEvents_FormDataEventEventHandler
    Public Event AppEvent As _IApplicationEvents_AppEventEventHandler

    Public ReadOnly Property Forms As New Forms
    Public ReadOnly Property Menus As New Menus(Nothing)
    Public ReadOnly Property StatusBar As New StatusBar
    Public ReadOnly Property Company As New Company
    Private _filters As EventFilters
    Private _autoRefresh As Boolean = True

    Public Property MetadataAutoRefresh As Boolean
        Get
            Return _autoRefresh
        End Get
        ' Switching the refresh back on refreshes the metadata: the client closes all its windows.
        Set(value As Boolean)
            If value AndAlso Not _autoRefresh Then
                For Each f As Form In Forms.All.ToArray
                    f.Close()
                Next
                Host.UdtMenus()
            End If
            _autoRefresh = value
        End Set
    End Property

    Public Function MessageBox(ByVal Text As String, Optional ByVal DefaultBtn As Integer = 1, Optional ByVal Btn1Caption As String = "Ok", Optional ByVal Btn2Caption As String = "", Optional ByVal Btn3Caption As String = "") As Integer
        Return Host.AskBox(Text, DefaultBtn, {Btn1Caption, Btn2Caption, Btn3Caption})
    End Function

    Public Sub SetStatusBarMessage(ByVal Text As String, Optional ByVal Seconds As BoMessageTime = BoMessageTime.bmt_Medium, Optional ByVal IsError As Boolean = True)
        StatusBar.SetText(Text, Seconds, If(IsError, BoStatusBarMessageType.smt_Error, BoStatusBarMessageType.smt_Warning))
    End Sub

    Public Sub LoadBatchActions(ByVal XmlStr As String)
        Host.Stir()
        BatchXml.Load(Me, XmlStr)
    End Sub

    ''' <summary>
    ''' Only conditions and form creation parameters are built for their own types; any other type
    ''' yields a MenuCreationParams, whereas the UI API returns an object of the type asked for.
    ''' </summary>
    Public Function CreateObject(ByVal ObjectType As BoCreatableObjectType) As Object
        Select Case ObjectType
            Case BoCreatableObjectType.cot_Conditions : Return New Conditions
            Case BoCreatableObjectType.cot_FormCreationParams : Return New FormCreationParams
            Case Else : Return New MenuCreationParams
        End Select
    End Function

    Public Sub ActivateMenuItem(ByVal MenuUID As String)
        Host.ClickMenu(MenuUID)
    End Sub

    ''' <summary>
    ''' bstrUDOObjectType is ignored and only the system object number (as text) and the key reach
    ''' HostForms, while the UI API uses the UDO type to open forms of user-defined objects.
    ''' </summary>
    Public Function OpenForm(ByVal sysObjectType As BoFormObjectEnum, ByVal bstrUDOObjectType As String, ByVal bstrObjectKey As String) As Form
        Return HostForms.OpenObject(CInt(sysObjectType).ToString, bstrObjectKey)
    End Function

    Public Function GetFilter() As EventFilters
        If _filters Is Nothing Then Return New EventFilters   ' none set: an empty set, as the host gives
        Return _filters
    End Function
    Public Sub SetFilter(Optional ByVal oFilters As EventFilters = Nothing)
        _filters = oFilters
    End Sub

    ' Nothing can be typed into the stand-in's windows by keys.
    Public Sub SendKeys(ByVal Keys As String)
    End Sub

    ' True when the event filters let an event of this type (for this form type) through.
    Friend Function Passes(t As BoEventTypes, formType As String) As Boolean
        If _filters Is Nothing OrElse _filters.Count = 0 Then Return True
        For Each f As EventFilter In _filters
            If f.EventType = BoEventTypes.et_ALL_EVENTS OrElse f.EventType = t Then
                If f.Count = 0 OrElse formType Is Nothing OrElse f.Has(formType) Then Return True
            End If
        Next
        Return False
    End Function

    Friend Function RaiseItem(uid As String, ev As ItemEvent) As Boolean
        Host.Stir()
        Dim bubble As Boolean = True
        If Not Passes(ev.EventType, ev.FormTypeEx) OrElse ItemEventEvent Is Nothing Then Return True
        For Each d As _IApplicationEvents_ItemEventEventHandler In ItemEventEvent.GetInvocationList
            Try
                d(uid, ev, bubble)
            Catch ex As Exception
                Host.Fail(ex)
            End Try
        Next
        Return bubble OrElse Not ev.BeforeAction
    End Function
    Friend Function RaiseMenu(ev As MenuEvent) As Boolean
        Dim bubble As Boolean = True
        If Not Passes(BoEventTypes.et_MENU_CLICK, Nothing) OrElse MenuEventEvent Is Nothing Then Return True
        For Each d As _IApplicationEvents_MenuEventEventHandler In MenuEventEvent.GetInvocationList
            Try
                d(ev, bubble)
            Catch ex As Exception
                Host.Fail(ex)
            End Try
        Next
        Return bubble OrElse Not ev.BeforeAction
    End Function
    Friend Function RaiseRightClick(ev As ContextMenuInfo, formType As String) As Boolean
        Dim bubble As Boolean = True
        If Not Passes(BoEventTypes.et_RIGHT_CLICK, formType) OrElse RightClickEventEvent Is Nothing Then Return True
        For Each d As _IApplicationEvents_RightClickEventEventHandler In RightClickEventEvent.GetInvocationList
            Try
                d(ev, bubble)
            Catch ex As Exception
                Host.Fail(ex)
            End Try
        Next
        Return bubble OrElse Not ev.BeforeAction
    End Function
    Friend Function RaiseData(ev As BusinessObjectInfo) As Boolean
        Dim bubble As Boolean = True
        If Not Passes(ev.EventType, ev.FormTypeEx) OrElse FormDataEventEvent Is Nothing Then Return True
        For Each d As _IApplicationEvents_FormDataEventEventHandler In FormDataEventEvent.GetInvocationList
            Try
                d(ev, bubble)
            Catch ex As Exception
                Host.Fail(ex)
            End Try
        Next
        Return bubble OrElse Not ev.BeforeAction
    End Function
    Friend Sub RaiseApp(t As BoAppEventTypes)
        Try
            RaiseEvent AppEvent(t)
        Catch ex As Exception
            Host.Fail(ex)
        End Try
    End Sub
End Class

' The client's company: hands back a connected DI company.
Public Class Company
    Private _di As SAPbobsCOM.Company
    Public Function GetDICompany() As Object
        If _di Is Nothing Then
            _di = New SAPbobsCOM.Company
            _di.Connect()
        End If
        Return _di
    End Function
End Class

Public Class StatusBar
    ''' <summary>
    ''' Seconds is ignored and the message is printed to the console rather than shown in a status
    ''' bar for that time, with the type name minus its four-character prefix (smt_Warning prints as
    ''' "STATUS Warning: ...").
    ''' </summary>
    Public Sub SetText(ByVal Text As String, Optional ByVal Seconds As BoMessageTime = BoMessageTime.bmt_Medium, Optional ByVal Type As BoStatusBarMessageType = BoStatusBarMessageType.smt_Error)
        Dim n As String = [Enum].GetName(GetType(BoStatusBarMessageType), Type)
        Host.Print("STATUS " & If(n Is Nothing, "None", n.Substring(4)) & ": " & Host.OneLine(Text))
    End Sub
End Class

Public Class EventFilters
    Implements IEnumerable
    Private ReadOnly _l As New List(Of EventFilter)
    Public Function Add(ByVal EventType As BoEventTypes) As EventFilter
        Dim f As New EventFilter With {.EventType = EventType}
        _l.Add(f)
        Return f
    End Function
    Public ReadOnly Property Count As Integer
        Get
            Return _l.Count
        End Get
    End Property
    Public Function Item(ByVal Index As Object) As EventFilter
        Return _l(CInt(Index))
    End Function
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _l.GetEnumerator
    End Function
End Class
Public Class EventFiltersClass
    Inherits EventFilters
End Class

Public Class EventFilter
    Private ReadOnly _types As New List(Of FormType)
    Public Property EventType As BoEventTypes
    Public Sub AddEx(ByVal FormType As String)
        If Not Has(FormType) Then _types.Add(New FormType With {.StringValue = FormType})
    End Sub
    Public Sub Add(ByVal FormType As Integer)
        AddEx(FormType.ToString)
    End Sub
    Public ReadOnly Property Count As Integer
        Get
            Return _types.Count
        End Get
    End Property
    Public Function Item(ByVal Index As Integer) As FormType
        Return _types(Index)
    End Function
    Public Sub Clear()
        _types.Clear()
    End Sub
    Friend Function Has(t As String) As Boolean
        Return _types.Any(Function(x) x.StringValue = t)
    End Function
End Class
Public Class FormType
    Public Property StringValue As String
End Class

Public Class FormCreationParams
    Public Property XmlData As String
    Public Property UniqueID As String
    Public Property FormType As String
End Class

Public Class MenuCreationParams
    Public Property UniqueID As String
    Public Property [String] As String
    Public Property Type As BoMenuType
    Public Property Position As Integer = -1
    Public Property Image As String
    Public Property Enabled As Boolean = True
    Public Property Checked As Boolean
End Class

Public Class Conditions
    Implements IEnumerable
    Friend ReadOnly L As New List(Of Condition)
    Public Function Add() As Condition
        Dim c As New Condition
        L.Add(c)
        Return c
    End Function
    Public ReadOnly Property Count As Integer
        Get
            Return L.Count
        End Get
    End Property
    Public Function Item(ByVal Index As Object) As Condition
        Return L(CInt(Index))
    End Function
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return L.GetEnumerator
    End Function

    ' WHERE clause (without the word) with its values as parameters @c0, @c1 ...
    Friend Function ToSql(ps As List(Of Object)) As String
        Dim sb As New Text.StringBuilder
        For i As Integer = 0 To L.Count - 1
            Dim c As Condition = L(i)
            If i > 0 Then sb.Append(If(L(i - 1).Relationship = BoConditionRelationship.cr_OR, " OR ", " AND "))
            sb.Append(New String("("c, c.BracketOpenNum))
            Dim a As String = "[" & c.Alias & "]"
            Dim p As String = "@c" & ps.Count
            Select Case c.Operation
                Case BoConditionOperation.co_IS_NULL : sb.Append(a & " IS NULL")
                Case BoConditionOperation.co_NOT_NULL : sb.Append(a & " IS NOT NULL")
                Case BoConditionOperation.co_BETWEEN, BoConditionOperation.co_NOT_BETWEEN
                    sb.Append(a & If(c.Operation = BoConditionOperation.co_NOT_BETWEEN, " NOT", "") & " BETWEEN " & p & " AND @c" & (ps.Count + 1))
                    ps.Add(c.CondVal) : ps.Add(c.CondEndVal)
                Case BoConditionOperation.co_CONTAIN, BoConditionOperation.co_NOT_CONTAIN, BoConditionOperation.co_START, BoConditionOperation.co_END
                    sb.Append(a & If(c.Operation = BoConditionOperation.co_NOT_CONTAIN, " NOT", "") & " LIKE " & p)
                    ps.Add(If(c.Operation = BoConditionOperation.co_START, "", "%") & c.CondVal & If(c.Operation = BoConditionOperation.co_END, "", "%"))
                Case Else
                    Dim ops As String() = {"=", "=", ">", "<", ">=", "<=", "<>"}
                    sb.Append(a & " " & ops(Math.Min(CInt(c.Operation), 6)) & " " & p)
                    ps.Add(c.CondVal)
            End Select
            sb.Append(New String(")"c, c.BracketCloseNum))
        Next
        Return sb.ToString
    End Function
End Class
Public Class Condition
    Public Property [Alias] As String = ""
    Public Property Operation As BoConditionOperation = BoConditionOperation.co_EQUAL
    Public Property CondVal As String = ""
    Public Property CondEndVal As String = ""
    Public Property Relationship As BoConditionRelationship
    Public Property BracketOpenNum As Integer
    Public Property BracketCloseNum As Integer
End Class
