Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.Objets

''' <summary>
''' Dialog that lists tasks not yet followed on the parent form's case file, lets the user pick
''' some, and writes them to the follow-up table before asking the parent to reload its list.
''' </summary>
Public Class FrmSelectTache
    Private Form As SAPbouiCOM.Form
    Private FormUid As String
    ''' <summary>
    ''' Receives item events for every form in the application, so the handler filters on FormUid.
    ''' It is assigned after LoadSelect, so no event is handled before construction ends.
    ''' </summary>
    Private WithEvents SBO As SAPbouiCOM.Application
    Private ParentForm As String
    ''' <summary>
    ''' Shared counter that gives each open dialog its own form UID; it only grows, so a UID is
    ''' never reused while the application runs.
    ''' </summary>
    Private Shared IXVINOR_SelectTaches As Integer = 0
    ''' <summary>
    ''' Holds every live instance so the object, and with it its WithEvents handler, stays
    ''' referenced until Release removes it.
    ''' </summary>
    Private Shared colForms As New Collection

    ''' <summary>
    ''' The only intended entry point; the parent form passes its own UID so the dialog can read the
    ''' parent's data sources and grid later.
    ''' </summary>
    Public Shared Sub Load(ByVal pformUid As String)
        colForms.Add(New FrmSelectTache(pformUid))
    End Sub
    Public Sub New(ByVal parentFormUid As String)
        Dim oXML As New System.Xml.XmlDocument
        Try
            ParentForm = parentFormUid
            ' For example, the first instance gets "IXVINOR_Select0".
            FormUid = "IXVINOR_Select" & IXVINOR_SelectTaches.ToString
            IXVINOR_SelectTaches += 1

            ' The form definition is loaded from the .srf file, and its uid attribute is
            ' overwritten before LoadBatchActions so several dialogs can be open at once without a
            ' UID clash.
            oXML = LoadAndCleanSRF(AppPath & "frmSelectTaches.srf")
            oXML.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUid
            SBOapp.LoadBatchActions(oXML.InnerXml)
            ' The form only exists after LoadBatchActions has run, so it is fetched here and not
            ' earlier.
            Form = SBOforms.Item(FormUid)
            Me.LoadSelect()
            SBO = SBOapp


        Catch ex As Exception
            LogError("FrmSelectTache.New", ex)
        End Try
    End Sub
    Public Sub LoadSelect()
        Try
            Dim Grid As SAPbouiCOM.Grid
            Grid = Form.Items.Item("ZeGrid").Specific
            ' With SousTache = "Y", the list shows sub-tasks whose parent task is already followed
            ' on this case file and which are not followed yet. Otherwise it shows top-level tasks
            ' (U_TacheSup empty or null) not followed yet. Only that second query names its column
            ' "Groupe", which AddTaches reads. Single quotes in the case-file code are doubled to
            ' stay inside the SQL literal.
            If SBOforms.Item(ParentForm).DataSources.UserDataSources.Item("SousTache").ValueEx = "Y" Then
                Grid.DataTable.ExecuteQuery("SELECT T0.""Code"", T0.""U_Description"" AS ""Tache""" _
                    & " FROM ""@IXVINOR_TACHE"" T0 WHERE T0.""U_TacheSup"" <> ''" _
                    & " AND T0.""U_TacheSup"" IN (SELECT T2.""U_Tache"" FROM ""@IXVINOR_SUIVITACHE"" T2 WHERE T2.""U_Dossier"" = '" & Replace(SBOforms.Item(ParentForm).DataSources.UserDataSources.Item("CodeDos").ValueEx, "'", "''") & "')" _
                    & " AND T0.""Code"" NOT IN (SELECT T1.""U_Tache"" FROM ""@IXVINOR_SUIVITACHE"" T1 WHERE T1.""U_Dossier"" = '" & Replace(SBOforms.Item(ParentForm).DataSources.UserDataSources.Item("CodeDos").ValueEx, "'", "''") & "')")
            Else

                Grid.DataTable.ExecuteQuery("Select ""Code"", ""U_Description"" as ""Groupe"" from ""@IXVINOR_TACHE"" " _
                                        & "where ""Code"" not in(Select ""U_Tache"" from ""@IXVINOR_SUIVITACHE"" where ""U_Dossier""='" & Replace(SBOforms.Item(ParentForm).DataSources.UserDataSources.Item("CodeDos").ValueEx, "'", "''") & "') and (""U_TacheSup""='' or ""U_TacheSup"" is null )")
            End If
            ' Both columns are made read-only so the grid serves only for row selection.
            Grid.Columns.Item(0).Editable = False
            Grid.Columns.Item(1).Editable = False
        Catch ex As Exception
            LogError("FrmSelectTache.LoadSelect", ex)
        End Try
    End Sub
    Private Sub AddTaches()
        ' Records whether the parent form was frozen, so the Catch block thaws it only in that
        ' case.
        Dim Frozen As Boolean = False
        Try
            Dim oRecordSetEtapes As SAPbobsCOM.Recordset
            Dim oRecordSetEnum As SAPbobsCOM.Recordset
            Dim Grid As SAPbouiCOM.Grid
            Dim GridSuivi As SAPbouiCOM.Grid
            Dim j As Integer
            Dim Code As String
            oRecordSetEtapes = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRecordSetEnum = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Grid = Form.Items.Item("ZeGrid").Specific
            GridSuivi = SBOforms.Item(ParentForm).Items.Item("ZeGridSui").Specific
            ' Leaves before freezing the parent form when nothing is selected.
            If Grid.Rows.SelectedRows.Count = 0 Then Exit Sub

            SBOforms.Item(ParentForm).Freeze(True)
            Frozen = True
            Code = ""
            ' Walks the selected rows in screen order; GetDataTableRowIndex maps each grid row to
            ' its data table row, which still works if the grid has been sorted.
            For j = 0 To Grid.Rows.SelectedRows.Count - 1
                ' Adds one empty row to the parent's follow-up grid for each selected task.
                GridSuivi.DataTable.Rows.Add(1)
                Code = Grid.DataTable.GetValue("Code", Grid.GetDataTableRowIndex(Grid.Rows.SelectedRows.Item(j, SAPbouiCOM.BoOrderType.ot_RowOrder)))

                ' The insert only happens if the task row is still found.
                oRecordSetEtapes.DoQuery("select * from ""@IXVINOR_TACHE"" where ""Code""='" & Replace(Code, "'", "''") & "'")


                If Not oRecordSetEtapes.EoF Then
                    ' The insert builds all values in one SELECT over the whole follow-up table,
                    ' so it always yields exactly one row, even when the table is empty. Code and
                    ' Name are the table-wide max Code plus one, or 0 when empty. U_Ordre is this
                    ' case file's max plus 10, or 10. U_LineNum is its max plus 1, or 0. For
                    ' example, with codes up to 41 and orders 10 and 20 on the case file, the new
                    ' row gets Code "42" and U_Ordre 30.
                    oRecordSetEnum.DoQuery("Insert Into ""@IXVINOR_SUIVITACHE"" (""Code"",""Name"",""U_Dossier"",""U_Tache"", ""U_DebDate"", ""U_Ordre"", ""U_LineNum"")  Select cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(8)),cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)),  '" _
                                           & Replace(SBOforms.Item(ParentForm).DataSources.UserDataSources.Item("CodeDos").ValueEx, "'", "''") _
                                           & "',  '" _
                                           & StrClean(oRecordSetEtapes.Fields.Item("Code").Value.ToString, False) _
                                           & "', CAST(CURRENT_TIMESTAMP as DATE) , (select coalesce(max(cast(""U_Ordre"" as integer)+10),10) From ""@IXVINOR_SUIVITACHE"" where ""U_Dossier""='" _
                                           & Replace(SBOforms.Item(ParentForm).DataSources.UserDataSources.Item("CodeDos").ValueEx, "'", "''") _
                                           & "'), " _
                                           & " (SELECT COALESCE(MAX(CAST(""U_LineNum"" AS INTEGER) + 1), 0) FROM ""@IXVINOR_SUIVITACHE"" WHERE ""U_Dossier""='" _
                                           & Replace(SBOforms.Item(ParentForm).DataSources.UserDataSources.Item("CodeDos").ValueEx, "'", "''") _
                                           & "') " _
                                           & " From ""@IXVINOR_SUIVITACHE""")
                End If


                ' The sub-task prompt only appears in top-level mode, where the "Groupe" column
                ' exists. Answer 1 is "Oui".
                If SBOforms.Item(ParentForm).DataSources.UserDataSources.Item("SousTache").ValueEx <> "Y" Then
                    ' MessageBox returns the number of the button pressed, so 1 means the first
                    ' button, "Oui".
                    If SBOapp.MessageBox("Voulez-vous inserer les sous-taches associées au groupe " + Grid.DataTable.GetValue("Groupe", Grid.GetDataTableRowIndex(Grid.Rows.SelectedRows.Item(j, SAPbouiCOM.BoOrderType.ot_RowOrder))), 1, "Oui", "Non") = 1 Then

                        ' Reusing this recordset is possible because Code already holds the parent
                        ' task code.
                        oRecordSetEtapes.DoQuery("select * from ""@IXVINOR_TACHE"" where ""U_TacheSup""='" & Replace(Code, "'", "''") & "'")
                        ' Each child task runs the same insert, which reads the maxima again each
                        ' time. Successive children therefore get increasing values: after a
                        ' parent at U_Ordre 30, the children get 40, 50 and so on, and the line
                        ' numbers go up by one.
                        Do While Not oRecordSetEtapes.EoF

                            oRecordSetEnum.DoQuery("Insert Into ""@IXVINOR_SUIVITACHE"" (""Code"",""Name"",""U_Dossier"",""U_Tache"", ""U_DebDate"", ""U_Ordre"", ""U_LineNum"")  Select cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(8)),cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)),  '" _
                                                    & Replace(SBOforms.Item(ParentForm).DataSources.UserDataSources.Item("CodeDos").ValueEx, "'", "''") _
                                                    & "',  '" _
                                                    & StrClean(oRecordSetEtapes.Fields.Item("Code").Value.ToString, False) _
                                                    & "',  CAST(CURRENT_TIMESTAMP as DATE) , (select coalesce(max(cast(""U_Ordre"" as integer)+10),10) From ""@IXVINOR_SUIVITACHE"" where ""U_Dossier""='" _
                                                    & Replace(SBOforms.Item(ParentForm).DataSources.UserDataSources.Item("CodeDos").ValueEx, "'", "''") _
                                                    & "' ), " _
                                                    & "(SELECT COALESCE(MAX(CAST(""U_LineNum"" AS INTEGER) + 1), 0) FROM ""@IXVINOR_SUIVITACHE"" WHERE ""U_Dossier""='" _
                                                    & Replace(SBOforms.Item(ParentForm).DataSources.UserDataSources.Item("CodeDos").ValueEx, "'", "''") _
                                                    & "') From ""@IXVINOR_SUIVITACHE""")
                            oRecordSetEtapes.MoveNext()
                        Loop
                    End If
                End If
            Next
            ' The parent is thawed before this dialog closes, so it redraws as soon as control
            ' returns to it.
            SBOforms.Item(ParentForm).Freeze(False)
            Frozen = False
            ' Clearing FormUid first makes the handler ignore events raised while this form
            ' closes.
            FormUid = ""
            Form.Close()
            ' Detaches the event handler and drops the instance from colForms, so nothing else
            ' happens on this object after this point.
            Release()

            ' After the loop, Code holds the last selected task's code.
            Call frmDossier.Shared_LoadSuivi(ParentForm, StrClean(Code, False))


        Catch ex As Exception
            LogError("FrmSelectTache.LoadSelect", ex)
            ' Thaws the parent only if the failure came after Freeze(True); otherwise it would try
            ' to unfreeze a form that was never frozen.
            If Frozen Then SBOforms.Item(ParentForm).Freeze(False)
        End Try
    End Sub
    ''' <summary>
    ''' Clearing SBO stops further events from reaching this instance. The loop runs backwards over
    ''' the 1-based Collection, so removing an item does not shift the indexes that are still to be
    ''' checked.
    ''' </summary>
    Private Sub Release()
        SBO = Nothing
        For i As Integer = colForms.Count To 1 Step -1
            If colForms.Item(i) Is Me Then colForms.Remove(i)
        Next
    End Sub
    Private Sub SBO_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean) Handles SBO.ItemEvent
        Try
            ' Only after-action events are handled, so the dialog reacts once the platform has
            ' done its own processing and never cancels it through pBubbleEvent.
            If pEvent.Before_Action = False Then

                ' Events from other forms reach this handler too and are skipped.
                If (pFormUID <> FormUid) Then
                    Exit Sub
                End If
                If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                    ' Item "2" closes the dialog without adding anything; FormUid is cleared
                    ' first, so the close event it raises is ignored.
                    If pEvent.ItemUID = "2" Then
                        FormUid = ""
                        Form.Close()
                        Release()
                    ElseIf pEvent.ItemUID = "bSelect" Then
                        ' The select button starts the insert. AddTaches closes the form itself on
                        ' success, but the form stays open if nothing is selected.
                        AddTaches()
                    End If
                ElseIf pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE Then
                    FormUid = ""
                    Release()
                End If

            End If
        Catch ex As Exception
            LogError("FrmSelectTache.itemEvent", ex)
        End Try
    End Sub
End Class
