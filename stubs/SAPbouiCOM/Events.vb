' Stand-in for the ERP client's UI API: the event information handed to the add-on's handlers.
Public Class ItemEvent
    Public Property FormUID As String = ""
    Public Property FormTypeEx As String = ""
    Public Property ItemUID As String = ""
    Public Property ColUID As String = ""
    Public Property Row As Integer = -1
    Public Property EventType As BoEventTypes
    Public Property BeforeAction As Boolean
    ' Filled on choose-from-list events only.
    Public Property SelectedObjects As DataTable
    Public ReadOnly Property Before_Action As Boolean
        Get
            Return BeforeAction
        End Get
    End Property
    Public ReadOnly Property FormType As Integer
        Get
            Dim n As Integer
            Return If(Integer.TryParse(FormTypeEx, n), n, 0)
        End Get
    End Property
End Class

Public Class ChooseFromListEvent
    Inherits ItemEvent
    Public Property ChooseFromListUID As String = ""
End Class

Public Class MenuEvent
    Public Property MenuUID As String = ""
    Public Property BeforeAction As Boolean
End Class

Public Class ContextMenuInfo
    Public Property FormUID As String = ""
    Public Property ItemUID As String = ""
    Public Property ColUID As String = ""
    Public Property Row As Integer = -1
    Public Property EventType As BoEventTypes = BoEventTypes.et_RIGHT_CLICK
    Public Property BeforeAction As Boolean
End Class

Public Class BusinessObjectInfo
    Public Property FormUID As String = ""
    Public Property FormTypeEx As String = ""
    Public Property Type As String = ""
    Public Property ObjectKey As String = ""
    Public Property EventType As BoEventTypes
    Public Property BeforeAction As Boolean
End Class
