' Maintains a task table (@IXVINOR_TACHE) with two levels through an SAP Business One form. Load
' builds the form from an SRF file, itemEvent routes its UI events, and AddTaches and DeleteTaches
' write to the table through the DI API. A task is top-level when U_TacheSup is empty; otherwise
' it belongs to the task whose Code it names. LoadSelect fills the grid ZeGrid, and LoadDetails
' copies the selected row into the form's user data sources, or clears them for a new entry.
' Handlers work only from the form UID, so per-form state lives in the data sources and the grid
' selection; the selection decides whether the Add button inserts ("Ajouter") or updates
' ("Modifier").
Imports SAPbouiCOM
Imports SAPbobsCOM

Public Class FrmTaches
    ''' <summary>
    ''' Suffix for the form UID, shared by every instance and only ever increased. The first form is
    ''' IXVINOR_Tac0, the next IXVINOR_Tac1, so several copies can be open at once.
    ''' </summary>
    Private Shared IXVINOR_Taches As Integer = 0

    ''' <summary>
    ''' Builds and opens a new form instance: reads frmTaches.srf, gives it a unique UID, resizes
    ''' three user data sources, then loads the XML and fills the grid and combos while the form is
    ''' frozen. The counter is incremented before the SRF is read, so a failed load still uses up
    ''' that suffix.
    ''' </summary>
    Public Shared Sub Load()
        Try

            ' The UID comes from the counter before the increment, e.g. a counter of 2 gives
            ' IXVINOR_Tac2 and leaves the counter at 3.
            Dim sFormName As String = "IXVINOR_Tac" + IXVINOR_Taches.ToString
            Dim aXMLDoc As New Xml.XmlDocument
            Dim lXMLNode As Xml.XmlNode
            Dim lString As String
            IXVINOR_Taches = IXVINOR_Taches + 1
            aXMLDoc = IXVINOR_SBOClass.SBOTools.LoadAndCleanSRF(AppPath + "frmTaches.srf")
            ' The UID must be rewritten in the XML before LoadBatchActions, because
            ' SBOforms.Item(sFormName) below finds the form by this name.
            aXMLDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = sFormName

            ' Sizes are patched in the XML because user data source sizes are fixed once the form
            ' exists; IdTache and TacheSup hold task codes, and Partenaire holds a business
            ' partner code.
            For Each lXMLNode In aXMLDoc.SelectSingleNode("/Application/forms/action/form/datasources/userdatasources/action").ChildNodes()
                lString = lXMLNode.Attributes("uid").Value
                If lString = "IdTache" OrElse lString = "TacheSup" Then
                    lXMLNode.Attributes("size").Value = SizeOfCodeTU
                ElseIf lString = "Partenaire" Then
                    lXMLNode.Attributes("size").Value = SizeOfCardCode
                End If
            Next
            SBOapp.LoadBatchActions(aXMLDoc.InnerXml)
            Dim sForm As Form = SBOforms.Item(sFormName)
            sForm.Freeze(True)
            Dim oConditions As Conditions
            Dim oCond As Condition
            ' Restricts the CFLPart choose-from-list to business partners whose CardType equals
            ' "S".
            oConditions = SBOapp.CreateObject(BoCreatableObjectType.cot_Conditions)
            oCond = oConditions.Add
            oCond.Alias = "CardType"
            oCond.Operation = BoConditionOperation.co_EQUAL
            oCond.CondVal = "S"
            'Chargement des combos
            sForm.ChooseFromLists.Item("CFLPart").SetConditions(oConditions)
            ' LoadSelect must run before LoadDetails, which reads the grid's DataTable columns. No
            ' row is selected yet, so LoadDetails clears the entry fields and prepares a top-level
            ' entry.
            LoadSelect(sFormName, "Tache Supérieure")
            LoadDetails(sFormName)

            ' bNew and bDelete start disabled because no row is selected; Zegrid_selected switches
            ' them afterwards.
            sForm.Settings.MatrixUID = "ZeGrid"
            sForm.Settings.Enabled = True
            sForm.Items.Item("bNew").Enabled = False
            sForm.Items.Item("bDelete").Enabled = False

            IXVINOR_SBOClass.SBOTools.FormLoadSettings("SD-One", sFormName, True, False, "")
            LoadComboBox(sForm.UniqueID)
            sForm.Freeze(False)

        Catch ex As Exception
            LogError("frmTaches.Load", ex)

        End Try
    End Sub

    ''' <summary>
    ''' Writes the chosen business partner code into Partenaire. The value is cleared first, so a
    ''' selection with no objects leaves it empty. With several rows, each pass overwrites the last,
    ''' e.g. two chosen partners leave the second one's first-column value.
    ''' </summary>
    Public Shared Sub ChooseFromList_CodeCli(ByVal pformUID As String, ByRef pevent As SAPbouiCOM.ItemEvent)
        Try

            SBOapp.Forms.Item(pformUID).DataSources.UserDataSources.Item("Partenaire").ValueEx = ""
            If pevent IsNot Nothing Then
                If pevent.SelectedObjects IsNot Nothing Then
                    For i As Integer = 0 To CType(pevent, SAPbouiCOM.ChooseFromListEvent).SelectedObjects.Rows.Count - 1
                        SBOapp.Forms.Item(pformUID).DataSources.UserDataSources.Item("Partenaire").ValueEx = pevent.SelectedObjects.GetValue(0, i)
                    Next
                End If
            End If
        Catch ex As Exception
            LogError("frmTaches.ChooseFromList_Codecli", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Dispatches this form's item events by event type, then by item UID. One recordset is created
    ''' per call and released after the Try block, so it is released whether or not an exception was
    ''' logged. It is only used when a parent is picked in cTacheSup.
    ''' </summary>
    Public Shared Sub itemEvent(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Dim lRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Try
            Select Case pEvent.EventType
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    Select Case pEvent.ItemUID
                        Case "tCardCode"
                            ChooseFromList_CodeCli(pFormUID, pEvent)
                        Case Else
                    End Select
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    Select Case pEvent.ItemUID
                        Case "ZeGrid"
                            ' A grid click either selects a row or, on a column header, re-sorts
                            ' the grid; see Zegrid_selected.
                            Zegrid_selected(pFormUID, pEvent)
                        Case "bAdd"
                            AddTaches(pFormUID)
                        Case "bDelete"
                            DeleteTaches(pFormUID)
                        Case "bEnd"
                            SBOforms.Item(pFormUID).Close()
                        Case "bNew"
                            ' Clearing the selection first makes Zegrid_selected take its
                            ' no-selection branch: fields cleared, ID editable, caption back to
                            ' "Ajouter".
                            CType(SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific, Grid).Rows.SelectedRows.Clear()
                            Zegrid_selected(pFormUID, pEvent)
                        Case Else

                    End Select
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    Select Case pEvent.ItemUID
                        Case "cFiltre"
                            ' Choosing a filter also presets the parent for the next new task,
                            ' then reloads the grid with that parent and its children. An empty
                            ' filter shows every task and leaves the parent empty.
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TacheSup").ValueEx = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Filtre").ValueEx
                            LoadSelect(pFormUID)
                            Zegrid_selected(pFormUID, pEvent)
                        Case "cTacheSup"
                            ' An empty parent means a top-level task, whose order is forced to 0
                            ' and locked, matching LoadSelect, which shows Ordre 0 for rows
                            ' without a parent.
                            If SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TacheSup").ValueEx = "" Then
                                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Ordre").Value = 0
                                SBOforms.Item(pFormUID).Items.Item("tOrdre").Enabled = False
                            Else
                                ' The next child order is the highest sibling U_Ordre plus 10,
                                ' e.g. siblings at 10 and 30 give 40. A maximum of 0 or less gives
                                ' 10.
                                lRs.DoQuery("Select Max(""U_Ordre"") from ""@IXVINOR_TACHE"" where ""U_TacheSup""='" & _
                                            SqlEscape(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TacheSup").ValueEx) & "'")
                                If Not lRs.EoF AndAlso lRs.Fields.Item(0).Value > 0 Then
                                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Ordre").Value = lRs.Fields.Item(0).Value + 10
                                Else
                                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Ordre").Value = 10
                                End If
                                SBOforms.Item(pFormUID).Items.Item("tOrdre").Enabled = True
                            End If
                        Case "cbType"
                            ' Subjects depend on the selected type, so the subject combo is
                            ' rebuilt on each type change.
                            LoadSujet(pFormUID)
                    End Select
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    Select Case pEvent.ItemUID
                        Case "tContenus"
                            ' Opens frmTexteLibre with this form's UID, the item UID and the
                            ' field's current text.
                            frmTexteLibre.load(pFormUID, pEvent.ItemUID, "", 0, SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific.Value.ToString)
                        Case Else
                    End Select
            End Select
        Catch ex As Exception
            LogError("frmTaches.itemEvent", ex)
        End Try
        System.Runtime.InteropServices.Marshal.ReleaseComObject(lRs)
    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal, e.g. l'outil
    ''' becomes l''outil.
    ''' </summary>
    Private Shared Function SqlEscape(ByVal pValue As Object) As String
        Return Replace(CStr(pValue), "'", "''")
    End Function

    ''' <summary>
    ''' Deletes the selected task together with every row naming it as parent, after a confirmation
    ''' and two usage checks. The Code is read through GetDataTableRowIndex because the grid's
    ''' visible row order can differ from the DataTable's row order.
    ''' </summary>
    Private Shared Sub DeleteTaches(ByVal pFormUID As String)
        Try
            Dim oGrid As Grid
            Dim lRs As SAPbobsCOM.Recordset
            lRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oGrid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific

            ' MessageBox returns the 1-based index of the pressed button, so 2 is "Non" and
            ' aborts.
            If SBOapp.MessageBox("Confirmer-vous la suppression de la tâche?" _
                & " S'il s'agit d'une têche supérieure, l'ensemble de ses sous-tâches seront également supprimés. ", , "Oui", "Non") = 2 Then
                Exit Sub
            End If

            ' A task, or one of the sub-tasks deleted with it, referenced in @IXVINOR_SUIVITACHE or
            ' @IXVINOR_TACHESDOSSIERS counts as in use and is not deleted.
            lRs.DoQuery("Select 1 from ""@IXVINOR_SUIVITACHE"" where ""U_Tache"" IN (Select ""Code"" from ""@IXVINOR_TACHE"" where '" + _
                        SqlEscape(oGrid.DataTable.GetValue("Code Tache", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))) + "' IN (""Code"", ""U_TacheSup"")) ")

            If Not lRs.EoF Then
                SBOapp.MessageBox("Impossible de supprimer la tâche. Celle-ci est utilisé.")
                Exit Sub
            End If

            ' In the inner select, the quoted value matches the task itself through Code and its
            ' direct children through U_TacheSup. Rows further down are not matched.
            lRs.DoQuery("Select 1 from ""@IXVINOR_TACHESDOSSIERS"" where ""U_IdTache"" IN (Select ""Code"" from ""@IXVINOR_TACHE"" where '" + _
                        SqlEscape(oGrid.DataTable.GetValue("Code Tache", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))) + "' IN (""Code"", ""U_TacheSup"")) ")

            If Not lRs.EoF Then
                SBOapp.MessageBox("Impossible de supprimer la tâche. Celle-ci est utilisé.")
                Exit Sub
            End If

            If oGrid.Rows.SelectedRows.Count > 0 Then
                ' Removes the same set the checks covered: the task and the rows whose U_TacheSup
                ' names it. A parent can only be chosen among top-level tasks (see LoadTachesSup),
                ' so through this form that is the whole subtree.
                lRs.DoQuery("Delete from ""@IXVINOR_TACHE"" where ""Code"" ='" + _
                SqlEscape(oGrid.DataTable.GetValue("Code Tache", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))) + "' Or ""U_TacheSup""='" + _
            SqlEscape(oGrid.DataTable.GetValue("Code Tache", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))) + "'")
            End If

            'appel de fonction du tableau
            LoadSelect(pFormUID, "Tache Supérieure")
            'Réinitialise les variables du formulaire
            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TacheSup").ValueEx = ""
            ' With TacheSup just cleared, LoadDetails refreshes the combos, and any entry it
            ' prepares is top-level with order 0.
            LoadDetails(pFormUID)
        Catch ex As Exception
            LogError("frmTaches.DeleteTaches", ex)
        End Try
    End Sub

    Private Shared Sub AddTaches(ByVal pformUID As String)
        Try
            Dim sContenus, sSupStr, sIdTacheStr, sLibTacheStr, sDescStr, sPartStr, sService, sResponsable, sTache As String
            Dim iOrdre, iType, iTache As Integer
            sIdTacheStr = SBOforms.Item(pformUID).DataSources.UserDataSources.Item("IdTache").ValueEx
            sSupStr = SBOforms.Item(pformUID).DataSources.UserDataSources.Item("TacheSup").ValueEx
            sLibTacheStr = SBOforms.Item(pformUID).DataSources.UserDataSources.Item("LibTache").ValueEx
            ' The length is measured before trimming, and exactly 60 characters is accepted.
            If sLibTacheStr.Length > 60 Then
                IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("Le libellé de la tâche doit être inférieur à 60 caractères", BoMessageTime.bmt_Medium, True)
                Exit Sub
            End If
            sDescStr = SBOforms.Item(pformUID).DataSources.UserDataSources.Item("DescTache").ValueEx
            sPartStr = SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Partenaire").ValueEx
            sService = SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Service").ValueEx
            sResponsable = SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Respons").ValueEx
            iOrdre = SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Ordre").Value
            sContenus = SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Contenus").ValueEx ' mended: read as "contenus", set as "Contenus"
            iType = SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Type").Value
            sTache = SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Sujet").ValueEx

            ' An empty subject is stored as -1. Otherwise the combo value must parse as an
            ' integer, or CInt throws and the exception is logged.
            iTache = -1
            If sTache <> "" Then iTache = CInt(sTache)

            Dim oPriceList As SAPbobsCOM.UserTable
            ' Takes the user table object by its DI name, which has no @ prefix. The same object
            ' serves either Add or GetByKey and Update below.
            oPriceList = SBOcomp.UserTables.Item("IXVINOR_TACHE")

            If sIdTacheStr.Trim.Length = 0 OrElse sLibTacheStr.Trim.Length = 0 Then
                SBOapp.MessageBox("Veuillez renseigner au moins l'ID et le titre de la tâche")
                Exit Sub
            End If

            Dim oGrid As Grid
            oGrid = SBOforms.Item(pformUID).Items.Item("ZeGrid").Specific
            ' The selection decides insert or update, matching the button caption Zegrid_selected
            ' sets.
            If oGrid.Rows.SelectedRows.Count = 0 Then

                oPriceList.Code = sIdTacheStr
                oPriceList.Name = sIdTacheStr
                oPriceList.UserFields.Fields.Item("U_Description").Value = sLibTacheStr
                oPriceList.UserFields.Fields.Item("U_TacheSup").Value = sSupStr
                oPriceList.UserFields.Fields.Item("U_Commentaire").Value = sDescStr
                oPriceList.UserFields.Fields.Item("U_Partenaire").Value = sPartStr
                oPriceList.UserFields.Fields.Item("U_Ordre").Value = iOrdre
                oPriceList.UserFields.Fields.Item("U_Service").Value = sService
                oPriceList.UserFields.Fields.Item("U_Responsable").Value = sResponsable
                oPriceList.UserFields.Fields.Item("U_Contenus").Value = sContenus
                oPriceList.UserFields.Fields.Item("U_TypeAct").Value = iType
                oPriceList.UserFields.Fields.Item("U_Sujet").Value = iTache
                ' Add returns 0 on success; an ID that already exists as a Code fails here and its
                ' error text is shown.
                If oPriceList.Add <> 0 Then
                    SBOapp.SetStatusBarMessage("frmTaches.AddTaches : " + SBOcomp.GetLastErrorDescription, BoMessageTime.bmt_Short, True)
                    Exit Sub
                End If
            Else
                ' The key is the selected row's Code, not IdTache, so the ID field (locked in this
                ' mode) cannot rename a record.
                If oPriceList.GetByKey(oGrid.DataTable.GetValue("Code Tache", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))) = True Then
                    oPriceList.UserFields.Fields.Item("U_Description").Value = sLibTacheStr
                    oPriceList.UserFields.Fields.Item("U_TacheSup").Value = sSupStr
                    oPriceList.UserFields.Fields.Item("U_Commentaire").Value = sDescStr
                    oPriceList.UserFields.Fields.Item("U_Partenaire").Value = sPartStr
                    oPriceList.UserFields.Fields.Item("U_Ordre").Value = iOrdre
                    oPriceList.UserFields.Fields.Item("U_Service").Value = sService
                    oPriceList.UserFields.Fields.Item("U_Responsable").Value = sResponsable
                    oPriceList.UserFields.Fields.Item("U_Contenus").Value = sContenus
                    oPriceList.UserFields.Fields.Item("U_TypeAct").Value = iType
                    oPriceList.UserFields.Fields.Item("U_Sujet").Value = iTache
                    If oPriceList.Update <> 0 Then
                        SBOapp.SetStatusBarMessage("frmTaches.AddTaches : " + SBOcomp.GetLastErrorDescription, BoMessageTime.bmt_Short, True)
                        Exit Sub
                    Else
                        ' After a successful update, the controls return to insert mode: ID and
                        ' parent editable, caption "Ajouter", bNew and bDelete disabled. The grid
                        ' selection itself is left unchanged here.
                        SBOforms.Item(pformUID).Items.Item("tIdTache").Enabled = True
                        SBOforms.Item(pformUID).Items.Item("cTacheSup").Enabled = True
                        CType(SBOforms.Item(pformUID).Items.Item("bAdd").Specific, Button).Caption = "Ajouter"
                        SBOforms.Item(pformUID).Items.Item("bNew").Enabled = False
                        SBOforms.Item(pformUID).Items.Item("bDelete").Enabled = False
                    End If
                Else
                    SBOapp.MessageBox("Impossible d'accéder à la tache à modifier")
                    Exit Sub
                End If
            End If
            'appel de fonction du tableau
            LoadSelect(pformUID)

            ' After saving a top-level task, that task becomes the default parent. When
            ' LoadDetails finds no selected row, the next entry is proposed as its child with the
            ' next order number.
            If SBOforms.Item(pformUID).DataSources.UserDataSources.Item("TacheSup").ValueEx = "" Then SBOforms.Item(pformUID).DataSources.UserDataSources.Item("TacheSup").ValueEx = SBOforms.Item(pformUID).DataSources.UserDataSources.Item("IdTache").ValueEx
            LoadDetails(pformUID)
        Catch ex As Exception
            LogError("frmTaches.AddTaches", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills ZeGrid with the tasks matching Filtre, sorted by pOrderBy and then by Ordre. It then
    ''' turns Service and Responsable into combo columns and makes every column read-only. An empty
    ''' Filtre shows every task; otherwise it shows the filtered task and its direct children.
    ''' </summary>
    Private Shared Sub LoadSelect(ByVal pformuid As String, Optional ByVal pOrderBy As String = "Tache Supérieure")
        Try
            Dim oGrid As Grid
            oGrid = SBOforms.Item(pformuid).Items.Item("ZeGrid").Specific

            Dim lString As String
            ' For a row without a parent, "Tache Supérieure" falls back to its own Code and Ordre
            ' becomes 0. Sorting on that column then groups each parent with its children, with
            ' the parent first when the children's orders are positive. A U_TacheSup naming a
            ' missing Code also yields a null T2, so such a row shows as top-level. LoadDetails
            ' relies on Code equal to Tache Supérieure.
            lString = "Select T1.""Code"" as ""Code Tache"", T1.""U_Description"" as ""Titre Tache"", " &
                " COALESCE(T2.""Code"",T1.""Code"")as ""Tache Supérieure"" , " &
                "Case When T2.""Code"" is null then 0 else T1.""U_Ordre"" end as ""Ordre"", T1.""U_Commentaire"" as ""Description"", T1.""U_Partenaire"" as ""Partenaire"", " &
                "cast(T1.""U_Service"" as varchar)as ""Service"", cast(T1.""U_Responsable"" as varchar)as ""Responsable"", " &
                "T1.""U_Contenus"" as ""Contenus activités"", T1.""U_TypeAct"" as ""Type"", T1.""U_Sujet"" as ""Sujet"""

            ' Example: Filtre "T1" returns rows whose Code or U_TacheSup is T1. An empty Filtre
            ' makes ''='' true, so every row is returned.
            lString = lString & " from ""@IXVINOR_TACHE"" T1 " &
                                "left Join ""@IXVINOR_TACHE"" T2 On T2.""Code""=T1.""U_TacheSup"" " &
                                "where T1.""Code""='" & SqlEscape(SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Filtre").ValueEx) & "' or T1.""U_TacheSup""='" & _
                                SqlEscape(SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Filtre").ValueEx) & "' or '" & _
                                SqlEscape(SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Filtre").ValueEx) & "'=''" & _
                                " Order BY """ & Replace(pOrderBy, """", """""") & """ "

            ' Ordre is added as a second sort key unless it is already the first, so children
            ' under one parent come in order.
            If Not (pOrderBy = "Ordre") Then
                lString = lString & ", ""Ordre"""
            End If


            oGrid.DataTable.ExecuteQuery(lString)
            Dim oRs As SAPbobsCOM.Recordset
            oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Service and Responsable are cast to varchar in the query so their values compare
            ' with the string codes added as valid values here.
            oGrid.Columns.Item("Service").Type = BoGridColumnType.gct_ComboBox
            Dim oCombo As ComboBoxColumn
            oCombo = oGrid.Columns.Item("Service")
            oCombo.DisplayType = BoComboDisplayType.cdt_Description
            ' Department codes from OUDP are shown by name.
            oRs.DoQuery("Select ""Code"",""Name"" from OUDP")
            While Not oRs.EoF
                oCombo.ValidValues.Add(oRs.Fields.Item(0).Value, oRs.Fields.Item(1).Value)
                oRs.MoveNext()
            End While

            oGrid.Columns.Item("Responsable").Type = BoGridColumnType.gct_ComboBox
            oCombo = oGrid.Columns.Item("Responsable")
            oCombo.DisplayType = BoComboDisplayType.cdt_Description
            oRs.DoQuery("select ""empID"", ""firstName"",""lastName"" from OHEM")
            While Not oRs.EoF
                ' Employees are keyed by empID as text and shown as first name plus upper-case
                ' last name.
                oCombo.ValidValues.Add(oRs.Fields.Item(0).Value.ToString, oRs.Fields.Item(1).Value.ToString & " " & oRs.Fields.Item(2).Value.ToString.ToUpper)
                oRs.MoveNext()
            End While

            SBOforms.Item(pformuid).Settings.Enabled = True

            ' Editing happens in the form's entry fields, never in the grid.
            For Each elt As GridColumn In oGrid.Columns
                elt.Editable = False
            Next

            oGrid.AutoResizeColumns()
            ' This column's width is set after AutoResizeColumns so the fixed width is not
            ' overridden.
            oGrid.Columns.Item("Contenus activités").Width = 200
        Catch ex As Exception
            LogError("frmTaches.LoadSelect", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles grid clicks and the bNew reset. A click on a data cell selects that one row, and a
    ''' click on a column header (Row -1) re-sorts by that column. LoadDetails then syncs the
    ''' fields, and the controls switch between update and insert mode. pevent is late-bound Object,
    ''' so it accepts the ItemEvent from any branch of itemEvent.
    ''' </summary>
    Private Shared Sub Zegrid_selected(ByVal pformUid As String, ByVal pevent As Object)
        Try
            Dim oGrid As Grid
            oGrid = SBOforms.Item(pformUid).Items.Item("ZeGrid").Specific
            If pevent.ColUID <> "" And pevent.ColUID <> "RowsHeader" Then
                If pevent.Row <> -1 Then
                    oGrid.Rows.SelectedRows.Clear()
                    oGrid.Rows.SelectedRows.Add(CInt(pevent.Row))
                Else
                    ' The column UID equals its alias in LoadSelect's query, e.g. clicking "Titre
                    ' Tache" gives ORDER BY "Titre Tache", "Ordre".
                    LoadSelect(pformUid, pevent.colUId.ToString)
                End If
            End If
            LoadDetails(pformUid)
            If oGrid.Rows.SelectedRows.Count > 0 Then
                ' Focus moves to the title field before tIdTache is disabled, since SAP Business
                ' One does not allow disabling the item that has focus.
                SBOforms.Item(pformUid).Items.Item("tTitreTach").Click(BoCellClickType.ct_Regular)
                ' A top-level task keeps its parent combo locked, so it cannot become a child
                ' here; a child can be moved to another parent.
                If SBOforms.Item(pformUid).DataSources.UserDataSources.Item("TacheSup").ValueEx = "" Then
                    SBOforms.Item(pformUid).Items.Item("cTacheSup").Enabled = False
                Else
                    SBOforms.Item(pformUid).Items.Item("cTacheSup").Enabled = True
                End If
                ' The ID is locked in update mode because AddTaches updates by the grid row's
                ' Code.
                SBOforms.Item(pformUid).Items.Item("tIdTache").Enabled = False
                CType(SBOforms.Item(pformUid).Items.Item("bAdd").Specific, Button).Caption = "Modifier"
                SBOforms.Item(pformUid).Items.Item("bNew").Enabled = True
                SBOforms.Item(pformUid).Items.Item("bDelete").Enabled = True
            Else
                SBOforms.Item(pformUid).Items.Item("tIdTache").Enabled = True
                SBOforms.Item(pformUid).Items.Item("cTacheSup").Enabled = True
                CType(SBOforms.Item(pformUid).Items.Item("bAdd").Specific, Button).Caption = "Ajouter"
                SBOforms.Item(pformUid).Items.Item("bNew").Enabled = False
                SBOforms.Item(pformUid).Items.Item("bDelete").Enabled = False
            End If
        Catch ex As Exception
            LogError("frmTaches.Zegrid_selected", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the parent and filter combos, then copies the selected row into the entry data
    ''' sources. If nothing usable is selected, it clears them and prepares a new task: the next
    ''' order under the current parent, Type -1, and the first subject.
    ''' </summary>
    Private Shared Sub LoadDetails(ByVal pFormUID As String)
        Dim lRs As SAPbobsCOM.Recordset
        Try
            Dim oGrid As Grid
            oGrid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific
            LoadTachesSup(pFormUID)
            ' Column 0 is "Code Tache"; a selected row with an empty code counts as no selection
            ' and is deselected below.
            If oGrid.Rows.SelectedRows.Count > 0 AndAlso oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder))) <> "" Then
                ' Code equal to Tache Supérieure marks a top-level row (see the COALESCE in
                ' LoadSelect), so its parent is shown as empty and its order locked.
                If oGrid.DataTable.GetValue("Code Tache", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder))) = _
                oGrid.DataTable.GetValue("Tache Supérieure", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder))) Then
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TacheSup").ValueEx = ""
                    SBOforms.Item(pFormUID).Items.Item("tOrdre").Enabled = False
                Else
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TacheSup").ValueEx = oGrid.DataTable.GetValue("Tache Supérieure", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))
                    SBOforms.Item(pFormUID).Items.Item("tOrdre").Enabled = True
                End If
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("IdTache").Value = oGrid.DataTable.GetValue("Code Tache", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("LibTache").Value = oGrid.DataTable.GetValue("Titre Tache", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DescTache").Value = oGrid.DataTable.GetValue("Description", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Partenaire").Value = oGrid.DataTable.GetValue("Partenaire", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Ordre").Value = oGrid.DataTable.GetValue("Ordre", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Service").Value = oGrid.DataTable.GetValue("Service", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Respons").Value = oGrid.DataTable.GetValue("Responsable", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Contenus").Value = oGrid.DataTable.GetValue("Contenus activités", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Type").Value = oGrid.DataTable.GetValue("Type", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Sujet").Value = oGrid.DataTable.GetValue("Sujet", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))
            Else
                oGrid.Rows.SelectedRows.Clear()
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("IdTache").Value = ""
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("LibTache").Value = ""
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DescTache").Value = ""
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Partenaire").Value = ""
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Service").Value = ""
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Respons").Value = ""
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Contenus").Value = ""
                ' TacheSup is kept while the other fields are cleared, so new entries default to
                ' the current parent. The order follows the same rule as the cTacheSup handler:
                ' sibling maximum plus 10, otherwise 10.
                If SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TacheSup").ValueEx = "" Then
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Ordre").Value = 0
                    SBOforms.Item(pFormUID).Items.Item("tOrdre").Enabled = False
                Else
                    lRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    lRs.DoQuery("Select Max(""U_Ordre"") from ""@IXVINOR_TACHE"" where ""U_TacheSup""='" & _
                                SqlEscape(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TacheSup").ValueEx) & "'")
                    If Not lRs.EoF AndAlso lRs.Fields.Item(0).Value > 0 Then
                        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Ordre").Value = lRs.Fields.Item(0).Value + 10
                    Else
                        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Ordre").Value = 10
                    End If
                    SBOforms.Item(pFormUID).Items.Item("tOrdre").Enabled = True
                End If
                ' Type -1 is set before LoadSujet so the subject list matches it, and the first
                ' subject, if any, is preselected.
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Type").Value = -1
                LoadSujet(pFormUID)
                Dim oCombo As ComboBox = SBOforms.Item(pFormUID).Items.Item("cbSujet").Specific
                If oCombo.ValidValues.Count > 0 Then SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Sujet").Value = oCombo.ValidValues.Item(0).Value
            End If

            oGrid.AutoResizeColumns()
            oGrid.Columns.Item("Contenus activités").Width = 200
        Catch ex As Exception
            LogError("frmTaches.LoadDetails", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds cTacheSup and cFiltre from the top-level tasks, each with an extra empty entry.
    ''' Each bound data source value is saved before its valid values are removed and written back
    ''' afterwards, so the current choice is kept across reloads.
    ''' </summary>
    Private Shared Sub LoadTachesSup(ByVal pFormUID As String)
        Dim lRs As SAPbobsCOM.Recordset
        Try
            Dim oCombo As ComboBox
            Dim oValid As SAPbouiCOM.ValidValue
            Dim lCtrlStr As String
            'Chargement / rechargement des combos en ayant conservé leur valeur sélectionnée
            oCombo = SBOforms.Item(pFormUID).Items.Item("cTacheSup").Specific
            lCtrlStr = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TacheSup").Value
            lRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            If oCombo.ValidValues.Count > 0 Then
                ' Removal runs from the last index down to 0, so indices still to be removed do
                ' not shift.
                For i As Integer = oCombo.ValidValues.Count - 1 To 0 Step -1 ' mended: removed a value as an index while iterating
                    oCombo.ValidValues.Remove(i, BoSearchKey.psk_Index)
                Next
            End If
            ' COALESCE treats NULL and '' alike as "no parent". Only such tasks are offered as
            ' parents or filters, which keeps the tree at two levels.
            lRs.DoQuery("Select ""Code"", ""U_Description"" from ""@IXVINOR_TACHE"" where COALESCE(""U_TacheSup"",'')=''")
            While Not lRs.EoF
                oCombo.ValidValues.Add(lRs.Fields.Item(0).Value.ToString, lRs.Fields.Item(1).Value.ToString)
                lRs.MoveNext()
            End While
            ' The empty value means no parent, i.e. the task being entered is top-level.
            oCombo.ValidValues.Add("", "Tache Supérieure")
            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TacheSup").Value = lCtrlStr
            SBOforms.Item(pFormUID).Items.Item("cTacheSup").DisplayDesc = True

            oCombo = SBOforms.Item(pFormUID).Items.Item("cFiltre").Specific
            lCtrlStr = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Filtre").Value
            lRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            If oCombo.ValidValues.Count > 0 Then
                For i As Integer = oCombo.ValidValues.Count - 1 To 0 Step -1 ' mended: removed a value as an index while iterating
                    oCombo.ValidValues.Remove(i, BoSearchKey.psk_Index)
                Next
            End If
            lRs.DoQuery("Select ""Code"", ""U_Description"" from ""@IXVINOR_TACHE"" where COALESCE(""U_TacheSup"",'')=''")
            While Not lRs.EoF
                oCombo.ValidValues.Add(lRs.Fields.Item(0).Value.ToString, lRs.Fields.Item(1).Value.ToString)
                lRs.MoveNext()
            End While
            ' The empty value makes LoadSelect show every task.
            oCombo.ValidValues.Add("", "Toutes les taches")
            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Filtre").Value = lCtrlStr
            SBOforms.Item(pFormUID).Items.Item("cFiltre").DisplayDesc = True

        Catch ex As Exception
            LogError("frmTaches.LoadTachesSup", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills cService and cRespons through LoadService, and fills cbType with activity types from
    ''' OCLT. Valid values are appended without clearing first; Load calls this once per form.
    ''' </summary>
    Private Shared Sub LoadComboBox(ByVal sFormUID As String)
        LoadService(sFormUID, "cService", "cRespons")

        Dim oCombo As ComboBox
        SBOforms.Item(sFormUID).Items.Item("cbType").DisplayDesc = True
        oCombo = SBOforms.Item(sFormUID).Items.Item("cbType").Specific
        If SBOcomp.Version >= "882000" Then oCombo.ExpandType = BoExpandType.et_DescriptionOnly
        Dim lRs As SAPbobsCOM.Recordset
        lRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim sQuery As String = "SELECT ""Code"", ""Name"" FROM OCLT"
        lRs.DoQuery(sQuery)
        While Not lRs.EoF
            oCombo.ValidValues.Add(lRs.Fields.Item("Code").Value, lRs.Fields.Item("Name").Value)
            lRs.MoveNext()
        End While
    End Sub

    ''' <summary>
    ''' Fills cbSujet through OCLSToComboBoxWithType using the current Type value, so it has to run
    ''' after Type changes; the cbType handler and LoadDetails both call it.
    ''' </summary>
    Private Shared Sub LoadSujet(ByVal sFormUID As String)
        SBOforms.Item(sFormUID).Items.Item("cbSujet").DisplayDesc = True
        Dim oCombo As ComboBox = SBOforms.Item(sFormUID).Items.Item("cbSujet").Specific
        OCLSToComboBoxWithType(oCombo, SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("Type").ValueEx)
    End Sub

End Class
