Imports System.IO

''' <summary>
''' Pick list (form type IXVINOR_Select): shows the rows of SQL_Select in a grid; "bOK" or a double-click raises
''' SelectCompleted, "bCont" SelectComplete_Continue, each with the KeyColumn values of the selected rows.
''' The add-on routes every item event to the Shared ItemEvents.
''' </summary>
Public Class frmSelect
    Private Shared ReadOnly Opened As New Dictionary(Of String, frmSelect)
    Private Shared Counter As Integer = 0

    Public Event SelectCompleted(ByVal ParentFormUid As String, ByVal Colselected As Collection)
    Public Event SelectComplete_Continue(ByVal ParentFormUid As String, ByVal Colselected As Collection)

    Private ReadOnly _parent As String
    Private ReadOnly _uid As String
    Private _sql As String = ""
    Public Property KeyColumn As String = ""

    ''' <summary>pMultiSelect: several rows may be picked. pSrfFile: another form file ("" = frmSelect.srf of the library).</summary>
    Public Sub New(ByVal pParentFormUid As String, ByVal pMultiSelect As Boolean, ByVal pSrfFile As String)
        _parent = pParentFormUid
        Counter += 1
        _uid = "IXVINOR_PickSel" & Counter ' IXVINOR_Sel<n> are the case form's own selection lists
        If pSrfFile = "" Then pSrfFile = Path.Combine(Path.GetDirectoryName(GetType(frmSelect).Assembly.Location), "frmSelect.srf")
        Dim xml As XmlDocument = SBOTools.LoadAndCleanSRF(pSrfFile)
        xml.SelectSingleNode("/Application/forms/action/form/@uid").Value = _uid
        SBOTools.SBOapp.LoadBatchActions(xml.InnerXml)
        Grid.SelectionMode = If(pMultiSelect, SAPbouiCOM.BoMatrixSelect.ms_Auto, SAPbouiCOM.BoMatrixSelect.ms_Single)
        Opened(_uid) = Me
    End Sub

    Public ReadOnly Property FormUID As String
        Get
            Return _uid
        End Get
    End Property

    Private ReadOnly Property Form As SAPbouiCOM.Form
        Get
            Return SBOTools.SBOforms.Item(_uid)
        End Get
    End Property

    Private ReadOnly Property Grid As SAPbouiCOM.Grid
        Get
            Return Form.Items.Item("ZeGrid").Specific
        End Get
    End Property

    Public Property title As String
        Get
            Return Form.Title
        End Get
        Set(ByVal value As String)
            Form.Title = value
        End Set
    End Property

    ''' <summary>Fills the list with the rows of the query and shows it; pAutoValidate: a single row is picked at once.
    ''' pHiddenColumns: comma list of columns not shown (Nothing: all shown).</summary>
    Public Property SQL_Select(ByVal pAutoValidate As Boolean, ByVal pHiddenColumns As String) As String
        Get
            Return _sql
        End Get
        Set(ByVal value As String)
            _sql = value
            Dim g As SAPbouiCOM.Grid = Grid
            g.DataTable.ExecuteQuery(value)
            For Each c As String In If(pHiddenColumns, "").Split(","c)
                If c.Trim <> "" Then g.Columns.Item(c.Trim).Visible = False
            Next
            For i As Integer = 0 To g.Columns.Count - 1
                g.Columns.Item(i).Editable = False
            Next
            If pAutoValidate AndAlso g.Rows.Count = 1 Then
                g.Rows.SelectedRows.Add(0)
                Validate(False)
            Else
                Form.Visible = True
            End If
        End Set
    End Property

    ' Closes the list and hands the keys of the selected rows to the caller.
    Private Sub Validate(ByVal pContinue As Boolean)
        Dim g As SAPbouiCOM.Grid = Grid
        Dim col As New Collection
        For i As Integer = 0 To g.Rows.SelectedRows.Count - 1
            Dim r As Integer = g.GetDataTableRowIndex(g.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))
            If r >= 0 Then col.Add(CStr(g.DataTable.GetValue(KeyColumn, r)))
        Next
        If col.Count = 0 Then
            SBOTools.SetStatusBarMessage("Sélectionnez une ligne.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Exit Sub
        End If
        Opened.Remove(_uid)
        If SBOTools.FormExists(_uid) Then Form.Close()
        If pContinue Then
            RaiseEvent SelectComplete_Continue(_parent, col)
        Else
            RaiseEvent SelectCompleted(_parent, col)
        End If
    End Sub

    Public Shared Sub ItemEvents(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Dim f As frmSelect = Nothing
        If pEvent.BeforeAction OrElse Not Opened.TryGetValue(pFormUID, f) Then Exit Sub
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                If pEvent.ItemUID = "bOK" Then f.Validate(False)
                If pEvent.ItemUID = "bCont" Then f.Validate(True)
            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                If pEvent.ItemUID = "ZeGrid" AndAlso pEvent.Row >= 0 Then
                    f.Grid.Rows.SelectedRows.Clear()
                    f.Grid.Rows.SelectedRows.Add(pEvent.Row)
                    f.Validate(False)
                End If
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                Opened.Remove(pFormUID)
        End Select
    End Sub
End Class
