' Routes SAP Business One UI events to the frmDossier instance registered for a form, and handles
' the before-item events of the case-file form. The shared entry points look up the instance in
' ColForms by form UID, and menu events use the active form's UID instead. Form_BeforeItemEvent
' covers the find-mode picker search, saving on the OK button, filtering a choose-from-list by
' case-file code, guards on tab switches, link buttons, and opening documents linked from grids.
' Zegrid_selected is called from several of these branches to select whole rows, reload grids on
' header clicks and toggle the attachment buttons. Setting pBubbleEvent to False stops SAP's own
' handling of the event.
Imports IXVINOR_SBOClass
Imports IXVINOR_Waiter
Imports IXVINOR_ClassLib

Partial Public Class frmDossier

    Public Shared Sub Shared_ItemEvent(ByVal pFormUID As String, ByRef pevent As SAPbouiCOM.ItemEvent)

        ' Events for form UIDs not in ColForms are ignored, so only registered case-file forms
        ' receive them.
        If ColForms.ContainsKey(pFormUID) Then
            CType(ColForms.Item(pFormUID), frmDossier).Form_ItemEvent(pevent)
        End If
    End Sub
    Public Shared Sub Shared_BeforeItemEvent(ByVal pFormUID As String, ByRef pevent As Object, ByRef pBubbleEvent As Boolean)

        If ColForms.ContainsKey(pFormUID) Then CType(ColForms.Item(pFormUID), frmDossier).Form_BeforeItemEvent(pevent, pBubbleEvent)

    End Sub
    Public Shared Sub Shared_MenuEvent(ByRef pEvent As SAPbouiCOM.MenuEvent, ByRef pBubbleEvent As Boolean)


        ' A menu event carries no form UID, so the active form is used, and nothing happens unless
        ' that form is a registered case file.
        If ColForms.ContainsKey(SBOtools.SboActiveForm.UniqueID) Then CType(ColForms.Item(SBOtools.SboActiveForm.UniqueID), frmDossier).Form_MenuEvent(pEvent, pBubbleEvent)

    End Sub

    ''' <summary>
    ''' Handles clicks on the grids. It selects the whole clicked row, reloads a grid when its
    ''' column title is clicked, and shows the attachment buttons only while ZeGridPJ has a
    ''' selection.
    ''' </summary>
    Private Sub Zegrid_selected(ByVal pevent As Object)

        Try
            Dim ZeGrid As SAPbouiCOM.Grid, ZeGridUID As String
            ZeGrid = CType(Me.SboFormItems.Item(pevent.ItemUID).Specific, SAPbouiCOM.Grid)
            ZeGridUID = pevent.ItemUID

            ' These two grids are switched to automatic selection on every click, so the whole-row
            ' rule below always applies to them.
            If ZeGridUID = "ZeGridSui" Or ZeGridUID = "ZeGridTemp" Then
                ZeGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Auto
            End If

            ' Clicks on the row header skip the selection and reload logic but still reach the
            ' attachment button toggle below.
            If pevent.ColUID <> "RowsHeader" Then
                If pevent.Row <> -1 Then        'Si user click sur une ligne spécifique, forcer sélection de toute la ligne
                    If ZeGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Auto Then
                        ZeGrid.Rows.SelectedRows.Clear()
                        ZeGrid.Rows.SelectedRows.Add(pevent.Row)
                    End If
                ElseIf pevent.Row = -1 Then
                    If ZeGridUID = "ZeGridTemp" Then
                        LoadTemps(pevent.colUID)
                    End If
                    If ZeGridUID = "ZeGridDoc" Then
                        LoadDocuments(pevent.colUID)
                    End If
                End If
            End If
            ' Any grid other than ZeGridPJ, or ZeGridPJ with no selected row, disables delete and
            ' hides open. Delete is enabled only outside view mode.
            If ZeGridUID = "ZeGridPJ" AndAlso ZeGrid.Rows.SelectedRows.Count > 0 Then
                If Me.SboForm.Mode <> SAPbouiCOM.BoFormMode.fm_VIEW_MODE Then Me.SboFormItems.Item("bDeletePJ").Enabled = True

                Me.SboFormItems.Item("bOpenPJ").Visible = True
            Else
                Me.SboFormItems.Item("bDeletePJ").Enabled = False
                Me.SboFormItems.Item("bOpenPJ").Visible = False
            End If

        Catch ex As Exception
            LogError("frmDossier.Zegrid_selected", ex)
        End Try
    End Sub

    Private Sub Form_BeforeItemEvent(ByRef pevent As Object, ByRef pBubbleEvent As Boolean)

        Dim dtReqn As Date = Now
        Try
            Select Case pevent.EventType
                Case SAPbouiCOM.BoEventTypes.et_PICKER_CLICKED
                    Select Case pevent.ItemUID
                        Case "tCodeDos"
                            If Me.SboForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE Then

                                ' Sets the loading flag, clears the shared SQL field and runs the
                                ' user query. It then waits in 20 ms steps until
                                ' Recherche_Dossier_ReqSql is assigned, and clears both again
                                ' after taking the SQL.
                                Recherche_Dossier_Is_Loading = True
                                Recherche_Dossier_ReqSql = Nothing
                                SBOtools.ExecuteUserQuery("IXVINOR_Dossiers", "Recherche_Dossiers")
                                While Recherche_Dossier_ReqSql Is Nothing : Threading.Thread.Sleep(20) : End While
                                Dim ZeSQL As String = Recherche_Dossier_ReqSql
                                Recherche_Dossier_ReqSql = Nothing
                                Recherche_Dossier_Is_Loading = False

                                Dim RsTemp As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                                RsTemp.DoQuery(ZeSQL)

                                ' When the query returns more than one row, the default picker is
                                ' cancelled and frmSelect opens on the same SQL, keyed on Code.
                                ' With zero or one row the default handling continues.
                                If RsTemp.RecordCount > 1 Then
                                    pBubbleEvent = False
                                    FrmSelect = New IXVINOR_SBOClass.frmSelect(Me.FormUid, True, "")
                                    FrmSelect.title = "Rechercher dossier"
                                    FrmSelect.KeyColumn = "Code"
                                    FrmSelect.SQL_Select(False, Nothing) = ZeSQL
                                End If
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(RsTemp)
                            Else
                                ' Outside find mode the picker is always cancelled.
                                pBubbleEvent = False
                            End If


                            Exit Sub
                    End Select

                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    Select Case pevent.ItemUID
                        Case "1"
                            ' In add or update mode, SaveDossier replaces SAP's default save,
                            ' which is cancelled. In other modes the button acts as usual.
                            If Me.SboForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE OrElse Me.SboForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                                Me.SaveDossier()
                                pBubbleEvent = False
                            End If
                        Case "bDocMgEnt"
                            Dim oCond As SAPbouiCOM.Condition, oConds As SAPbouiCOM.Conditions
                            ' A TyMargDoc value of "17" picks CFL_COM. Any other value is
                            ' overwritten with "23" and picks CFL_DEV.
                            If Me.SboUserDataSources.Item("TyMargDoc").ValueEx = "17" Then
                                CType(Me.SboFormItems.Item("bDocMgEnt").Specific, SAPbouiCOM.Button).ChooseFromListUID = "CFL_COM"
                            Else
                                Me.SboUserDataSources.Item("TyMargDoc").ValueEx = "23" 'DEV
                                CType(Me.SboFormItems.Item("bDocMgEnt").Specific, SAPbouiCOM.Button).ChooseFromListUID = "CFL_DEV"
                            End If

                            ' Limits the list to documents whose U_IXVINOR_Dossier equals the current
                            ' case-file code.
                            oConds = SBOapp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_Conditions)
                            oCond = oConds.Add

                            oCond.Alias = "U_IXVINOR_Dossier"
                            oCond.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                            oCond.CondVal = Me.SboUserDataSources.Item("CodeDos").ValueEx

                            ' The conditions are applied to whichever list was just assigned to
                            ' the button, so they follow the choice made above.
                            CType(Me.SboForm.ChooseFromLists.Item(CType(Me.SboFormItems.Item("bDocMgEnt").Specific, SAPbouiCOM.Button).ChooseFromListUID), SAPbouiCOM.ChooseFromList).SetConditions(oConds)

                        Case "ZeGridSui", "ZeGridPJ", "ZeGridTemp"
                            Me.Zegrid_selected(pevent)

                        Case "Fold1", "Fold2", "Fold3", "Fold4", "Fold5", "Fold6", "Fold7", "Fold8", "Fold9"
                            ' Without accesTache, Fold2 is refused and the form falls back to
                            ' Fold1.
                            If Not accesTache And pevent.ItemUID = "Fold2" Then
                                Me.SboFormItems.Item("Fold1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                SBOapp.MessageBox("Vous n'avez pas l'autorisation d'accés à cet onglet.")
                                pBubbleEvent = False
                                Exit Sub
                            End If
                            ' In add mode only Fold1, Fold7 and Fold8 open freely. Any other tab
                            ' needs a "Oui" answer and a successful save, or else the form returns
                            ' to Fold1 and the switch is cancelled.
                            If Me.SboForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE AndAlso pevent.ItemUID <> "Fold1" AndAlso pevent.ItemUID <> "Fold7" AndAlso pevent.ItemUID <> "Fold8" Then
                                If SBOapp.MessageBox("Vous devez sauvegarder le dossier avant de pouvoir lui renseigner des Taches/Temps/Frais/Pièces jointes. Voulez-vous sauvegarder maintenant?", , "Oui", "Non") <> 1 OrElse Not SaveDossier() Then
                                    Me.SboFormItems.Item("Fold1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    pBubbleEvent = False
                                End If
                            End If
                            If Me.SboForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                                Dim strMsg As String = "Voulez vous sauvegarder le dossier ?"
                                If pevent.ItemUID = "Fold7" Then strMsg &= vbCrLf & "Il est conseillé de sauvegarder le dossier pour que les données de la synthèse soient complètes. "
                                ' PaneLevel names the current tab. For example, level 3 gives
                                ' "Fold3", so clicking the tab already shown asks nothing.
                                If "Fold" & Me.SboForm.PaneLevel.ToString <> pevent.ItemUID Then
                                    ' Answering "Non" switches without saving. Answering "Oui"
                                    ' with a failed save returns to the current tab and cancels
                                    ' the switch.
                                    If SBOapp.MessageBox(strMsg, , "Oui", "Non") = 1 AndAlso Not SaveDossier() Then
                                        Me.SboFormItems.Item("Fold" & Me.SboForm.PaneLevel.ToString).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                        pBubbleEvent = False
                                    End If
                                End If
                            End If
                        Case "cSousTache"
                            ' The wait dialog stays open only while SaveSuivi(False) runs. cRetard
                            ' below does the same.
                            Dim myWait As New clsWaiter
                            myWait.Show("Traitement en cours..." & vbCrLf & "Merci de bien vouloir patienter...", "CC")
                            SaveSuivi(False)
                            myWait.Close()
                        Case "cRetard"
                            Dim myWait As New clsWaiter
                            myWait.Show("Traitement en cours..." & vbCrLf & "Merci de bien vouloir patienter...", "CC")
                            SaveSuivi(False)
                            myWait.Close()
                    End Select
                    ' This runs after the item switch for every pressed item, so any item whose
                    ' UID starts with "Lnk" opens OpenSelect instead of its default action.
                    If pevent.itemUID.ToString.StartsWith("Lnk") Then
                        OpenSelect(pevent.itemUID)
                        pBubbleEvent = False
                        Exit Sub
                    End If

                Case SAPbouiCOM.BoEventTypes.et_CLICK, SAPbouiCOM.BoEventTypes.et_RIGHT_CLICK
                    Select Case pevent.ItemUID
                        Case "ZeGridSui", "ZeGridTemp"
                            Me.Zegrid_selected(pevent)
                            ' For ZeGridTemp the click is consumed after the selection handling,
                            ' so SAP's default click does not run.
                            If pevent.itemUID = "ZeGridTemp" Then pBubbleEvent = False

                        Case "cContact"
                            Me.LoadContacts()
                    End Select
                    If Not Me.SboForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE And Not Me.SboForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE Then
                        ' The detail menu entry is enabled only for clicks on ZeGridMarg, and only
                        ' outside add and find modes. Its ID is built from the form UID with
                        ' "IXVINOR_Dos" removed.
                        SBOtools.UI.Menus.Enable(Me.SboForm.Menu, "IXVINOR_DetAct-" & Me.SboForm.UniqueID.Replace("IXVINOR_Dos", "") & "-", pevent.ItemUID = "ZeGridMarg", False)
                    End If
                    ' Leaving here skips the catch-free tail, and click events never reach the
                    ' branches below.
                    Exit Sub

                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    If pevent.itemUID = "ZeGridDoc" Then
                        Dim RowDoc As Integer
                        ' Grid rows are mapped to data table rows because grouping makes the two
                        ' differ. A type of "-1" cancels the link. Any other type keeps only its
                        ' digits as the link column's object type.
                        RowDoc = Me.ZeGridDoc.GetDataTableRowIndex(pevent.row)
                        If CType(Me.ZeGridDoc.DataTable.GetValue("Type Document", RowDoc), String) <> "-1" Then
                            CType(Me.ZeGridDoc.Columns.Item(">"), SAPbouiCOM.EditTextColumn).LinkedObjectType = Objets.StrOnlyNums(CType(Me.ZeGridDoc.DataTable.GetValue("Type Document", RowDoc), String), False, False, False)
                        Else
                            pBubbleEvent = False
                        End If
                    End If
                    If pevent.itemUID = "ZeGridTemp" Then
                        Me.Zegrid_selected(pevent)
                        If pevent.colUID = "Document lié" Then
                            pBubbleEvent = False
                            Dim iL As Integer = 0, iR As Integer
                            ' iL counts how many grouping sources are filled in order, stopping at
                            ' the first empty one. With TmpG1 and TmpG2 set and TmpG3 empty, iL is
                            ' 2.
                            If Me.SboUserDataSources.Item("TmpG1").ValueEx <> "" Then
                                iL = 1
                                If Me.SboUserDataSources.Item("TmpG2").ValueEx <> "" Then
                                    iL = 2
                                    If Me.SboUserDataSources.Item("TmpG3").ValueEx <> "" Then
                                        iL = 3
                                    End If
                                End If
                            End If
                            ' The clicked row is shifted by iL minus the collapse level before
                            ' mapping. For example, with iL 2, collapse level 0 and row 5, data
                            ' row index 7 is looked up.
                            iR = Me.ZeGridTemp.GetDataTableRowIndex(pevent.Row + (iL - Me.ZeGridTemp.CollapseLevel))
                            Dim sTypDoc As String = Me.ZeGridTemp.DataTable.GetValue("Type de document", iR).ToString, sClef As String = Me.ZeGridTemp.DataTable.GetValue("Document lié", iR).ToString
                            ' The document type string is cast to a form object type, and the form
                            ' opens on the key built from the type and the linked key.
                            SBOapp.OpenForm(CType(sTypDoc, SAPbouiCOM.BoFormObjectEnum), "", SBOtools.GetObjectKeyFromStrings(sTypDoc, sClef))
                        End If
                        ' Uses the same row mapping as above, applied to the SAP B1 document
                        ' columns.
                        If pevent.colUID = "Document SAPB1" Then
                            pBubbleEvent = False
                            Dim iL As Integer = 0, iR As Integer
                            If Me.SboUserDataSources.Item("TmpG1").ValueEx <> "" Then
                                iL = 1
                                If Me.SboUserDataSources.Item("TmpG2").ValueEx <> "" Then
                                    iL = 2
                                    If Me.SboUserDataSources.Item("TmpG3").ValueEx <> "" Then
                                        iL = 3
                                    End If
                                End If
                            End If
                            iR = Me.ZeGridTemp.GetDataTableRowIndex(pevent.Row + (iL - Me.ZeGridTemp.CollapseLevel))
                            Dim sTypDoc As String = Me.ZeGridTemp.DataTable.GetValue("Type de doc SAPB1", iR).ToString, sClef As String = Me.ZeGridTemp.DataTable.GetValue("Document SAPB1", iR).ToString
                            SBOapp.OpenForm(CType(sTypDoc, SAPbouiCOM.BoFormObjectEnum), "", SBOtools.GetObjectKeyFromStrings(sTypDoc, sClef))
                        End If
                        Exit Sub
                    End If

                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK

                    Select Case pevent.itemUID
                        Case "ZeGridSui"
                            Dim ZeGrid As SAPbouiCOM.Grid = Me.ZeGridTache
                            ' A double-click on ZeGridSui proceeds only on leaf rows, tested
                            ' through the ZeGridTache grid. Group rows cancel it.
                            pBubbleEvent = ZeGrid.Rows.IsLeaf(pevent.Row)
                    End Select

            End Select
        Catch ex As Exception
            LogError("frmDossier.BeforeItemEvent", ex)
        End Try
    End Sub

End Class
