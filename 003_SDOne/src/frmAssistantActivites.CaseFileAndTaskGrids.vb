' These routines drive the dossier, task and pretax-billing grids of the activity-creation
' assistant form. LoadGR_1 fills GR_1 with dossiers of status W, A or C, filtered by the Resp and
' Client user data sources when either is set; loadChampsFiltre then builds those two filter
' combos from GR_1's rows, and selectionDossierGR_1 preselects rows named in codeDoss.
' MessageLiaisonTaches asks whether activities are tied to tasks and routes to pane 2 through
' LoadGR_2, which builds its query from GR_1's selection or codeDoss, or to pane 3 through
' LoadGR_3. The routines share state through the form's user data sources (ptEntree, codeDoss,
' Resp, Client, avecTache) and the shared lRetCode.
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib.Objets

Partial Public Class frmAssistantActivites

    ''' <summary>
    ''' Placeholder in the GR_2 SQL resource that strReqGR2 replaces with the parent-task label
    ''' expression.
    ''' </summary>
    Private Const strReqGR2ReplaceTacheSup As String = "{{TacheSup}}"

    ''' <summary>
    ''' Handles a billing edit in a grid: pushes the row's "Facturation HT" either into GR_3 or onto
    ''' the stored activity.
    ''' </summary>
    Private Shared Sub MAJFactuHT(ByVal sFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        Dim oGrid, oGrid2 As SAPbouiCOM.Grid
        Dim oCP As SAPbobsCOM.Contacts
        Dim ifact As Double

        ' When the shared blocLost flag is set, this one call is skipped and the flag is cleared,
        ' so the next event is processed normally.
        If blocLost Then
            blocLost = False
            Exit Sub
        End If


        oGrid = SBOforms.Item(sFormUID).Items.Item(pEvent.ItemUID).Specific
        ' Only rows that map to a data-table row (index 0 or above) are handled; any other row
        ' index is ignored.
        If oGrid.GetDataTableRowIndex(pEvent.Row) >= 0 Then
            oGrid2 = SBOforms.Item(sFormUID).Items.Item("GR_3").Specific
            Dim r As Integer = oGrid.GetDataTableRowIndex(pEvent.Row)

            ifact = oGrid.DataTable.GetValue("Facturation HT", r)
            ' An empty billing value is replaced by 0 so that 0, rather than nothing, is what gets
            ' copied or saved below.
            If oGrid.DataTable.GetValue("Facturation HT", r) Is Nothing Then
                oGrid.DataTable.SetValue("Facturation HT", r, 0)
            End If
            ' A filled "Index nouvelle activité" means the activity exists only as row N of GR_3,
            ' so the value is copied there; otherwise the activity is loaded by its code and
            ' updated in the database.
            If oGrid.DataTable.GetValue("Index nouvelle activité", r).ToString <> "" Then
                oGrid2.DataTable.SetValue("Facturation HT", CInt(oGrid.DataTable.GetValue("Index nouvelle activité", r)), oGrid.DataTable.GetValue("Facturation HT", r))
            Else
                oCP = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContacts)
                If oCP.GetByKey(CInt(oGrid.DataTable.GetValue("Code activité", r))) Then
                    oCP.UserFields.Fields.Item("U_IXVINOR_FactuHT").Value = oGrid.DataTable.GetValue("Facturation HT", r)
                    ' Update returns 0 on success; any other code only raises a status-bar error,
                    ' and the grid keeps the edited value.
                    lRetCode = oCP.Update()

                    If lRetCode <> 0 Then
                        SBOTools.StatusBarSetText("Mise à jour de l'activité " & oGrid.DataTable.GetValue("Code activité", r) & " impossible", SAPbouiCOM.BoMessageTime.bmt_Medium,
                                                  SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                    End If
                End If
                ' Released whether or not GetByKey found the activity.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oCP)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reloads GR_1 with the current filters, but only when the form was opened from the menu and
    ''' is showing pane 1; other entry points and panes do nothing.
    ''' </summary>
    Private Shared Sub filtrer(ByVal sFormUID As String)
        Dim oform As SAPbouiCOM.Form
        Dim se As String = ""

        oform = SBOforms.Item(sFormUID)

        Select Case CStr(oform.DataSources.UserDataSources.Item("ptEntree").ValueEx)
            Case "menu" : Select Case oform.PaneLevel
                    Case 1 : LoadGR_1(sFormUID, estFiltrable(sFormUID))
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' True when a responsible or a client filter value is chosen; LoadGR_1 then passes both values
    ''' to the dossier query, otherwise two empty strings.
    ''' </summary>
    Private Shared Function estFiltrable(ByVal sFormUID As String) As Boolean
        Dim oUDS As SAPbouiCOM.UserDataSources
        Dim sClient, sResp As Object

        oUDS = SBOforms.Item(sFormUID).DataSources.UserDataSources

        sResp = oUDS.Item("Resp").ValueEx
        sClient = oUDS.Item("Client").ValueEx

        Return (sResp <> "") Or (sClient <> "")
    End Function

    ''' <summary>
    ''' Fills the Resp and Client combos with the distinct responsibles and clients of the dossiers
    ''' currently in GR_1, so it must run after GR_1 is loaded.
    ''' </summary>
    Private Shared Sub loadChampsFiltre(ByVal sFormUID As String)
        Dim oRst As SAPbobsCOM.Recordset
        Dim oCBResp, oCBClient As SAPbouiCOM.ComboBox
        Dim oGrid As SAPbouiCOM.Grid
        Dim hshResp, hshClient As Collections.Hashtable
        Dim i As Integer
        Dim sQuery, sClientCode, sClientLib, sRespCode, sRespLib As String

        oRst = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try

            oCBResp = SBOforms.Item(sFormUID).Items.Item("cbResp").Specific
            SBOforms.Item(sFormUID).Items.Item("cbResp").DisplayDesc = True
            If SBOcomp.Version >= "882000" Then
                oCBResp.ExpandType = SAPbouiCOM.BoExpandType.et_DescriptionOnly
            End If
            ' A blank entry comes first so the user can clear the filter; its key is also put in
            ' the hashtable so no later empty code is added twice.
            oCBResp.ValidValues.Add("", "")
            hshResp = New Collections.Hashtable
            hshResp.Add("", "")

            oCBClient = SBOforms.Item(sFormUID).Items.Item("cbClient").Specific
            SBOforms.Item(sFormUID).Items.Item("cbClient").DisplayDesc = True
            If SBOcomp.Version >= "882000" Then
                oCBClient.ExpandType = SAPbouiCOM.BoExpandType.et_DescriptionOnly
            End If
            oCBClient.ValidValues.Add("", "")
            hshClient = New Collections.Hashtable
            hshClient.Add("", "")

            oGrid = SBOforms.Item(sFormUID).Items.Item("GR_1").Specific
            ' One query per GR_1 row; the Dossier code is substituted into the resource query
            ' before DoQuery.
            For i = 0 To oGrid.DataTable.Rows.Count - 1
                sQuery = TransformReqForCompatibiliy(My.Resources.res_AssistantActivites.Req_LoadChampFiltre.Replace(My.Resources.res_AssistantActivites.StrReplace_DossierCode, oGrid.DataTable.GetValue("Dossier", i).ToString), True, False, False)
                oRst.DoQuery(sQuery)

                sRespCode = oRst.Fields.Item("empId").Value.ToString
                ' The hashtables mirror the values already added, so each employee or client code
                ' appears once even when several dossiers share it; the first label read wins.
                If Not hshResp.ContainsKey(sRespCode) Then
                    sRespLib = oRst.Fields.Item("Responsable").Value.ToString
                    oCBResp.ValidValues.Add(sRespCode, sRespLib)
                    hshResp.Add(sRespCode, sRespLib)
                End If

                sClientCode = oRst.Fields.Item("CardCode").Value.ToString
                If Not hshClient.ContainsKey(sClientCode) Then
                    sClientLib = oRst.Fields.Item("CardName").Value.ToString
                    oCBClient.ValidValues.Add(sClientCode, sClientLib)
                    hshClient.Add(sClientCode, sClientLib)
                End If
            Next

            ' The recordset is released on both the normal and the exception path; on an error the
            ' combos keep whatever entries were added so far.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oRst)
        Catch ex As Exception
            Fatal("Assistant Création Activités : loadChampsFiltre : " & ex.Message)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oRst)
        End Try
    End Sub


#Region "LoadGR_1"
    ''' <summary>
    ''' Fills GR_1 with the dossiers whose status is W, A or C, optionally restricted to the Resp
    ''' and Client values, and locks every shown column.
    ''' </summary>
    Public Shared Sub LoadGR_1(ByVal sformUID As String, ByVal filtrable As Boolean)
        Try
            Dim lGrid1 As SAPbouiCOM.Grid
            Dim StatutSelec As New Dictionary(Of String, String)

            lGrid1 = SBOforms.Item(sformUID).Items.Item("GR_1").Specific
            lGrid1.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single

            StatutSelec.Add("W", "W")
            StatutSelec.Add("A", "A")
            StatutSelec.Add("C", "C")

            If filtrable Then
                SD_One_Tools.clsDossier.ToGrid(lGrid1, StatutSelec, _
                                       SBOforms.Item(sformUID).DataSources.UserDataSources.Item("Resp").ValueEx, _
                                       SBOforms.Item(sformUID).DataSources.UserDataSources.Item("Client").ValueEx)
            Else
                SD_One_Tools.clsDossier.ToGrid(lGrid1, StatutSelec, "", "")
            End If

            lGrid1.Columns.Item("Dossier").Editable = False
            lGrid1.Columns.Item("Nom").Editable = False
            lGrid1.Columns.Item("Libelle").Editable = False
            lGrid1.Columns.Item("Partenaire").Editable = False
            ' Linking Partenaire to the business-partner object gives the cell a link arrow that
            ' opens the partner record.
            DirectCast(lGrid1.Columns.Item("Partenaire"), SAPbouiCOM.EditTextColumn).LinkedObjectType = CStr(SAPbouiCOM.BoLinkedObject.lf_BusinessPartner)
            lGrid1.Columns.Item("Statut").Editable = False
            lGrid1.Columns.Item("Code Projet").Editable = False

            lGrid1.AutoResizeColumns()

        Catch ex As Exception
            Fatal("Assistant Création Activités : LoadGR_1 : " & ex.Message)
        End Try
    End Sub


#End Region

#Region "SelectDossiers"
    ''' <summary>
    ''' Selects the GR_1 rows whose Dossier matches one of the semicolon-separated codes in
    ''' codeDoss, e.g. "D1;D2" selects the rows of D1 and D2.
    ''' </summary>
    Public Shared Sub selectionDossierGR_1(ByVal pStrFormUID As String)
        Dim oGrid As SAPbouiCOM.Grid
        Dim lstDoss As String()
        Dim sDoss, CodeCour As String
        Dim i, pos As Integer

        Try
            oGrid = CType(SBOforms.Item(pStrFormUID).Items.Item("GR_1").Specific, SAPbouiCOM.Grid)
            lstDoss = CType(SBOforms.Item(pStrFormUID).DataSources.UserDataSources.Item("codeDoss").ValueEx, String).Split(";")

            For Each sDoss In lstDoss
                pos = -1
                ' Linear search; the first matching row is taken, and a code absent from GR_1 (pos
                ' stays -1) is ignored.
                For i = 0 To CType(oGrid.DataTable.Rows.Count, Integer) - 1
                    CodeCour = CType(oGrid.DataTable.GetValue("Dossier", i), String)
                    If CodeCour = sDoss Then
                        pos = i
                        Exit For
                    End If
                Next

                If pos <> -1 Then
                    oGrid.Rows.SelectedRows.Add(pos)
                End If
            Next
        Catch ex As Exception
            ' Errors are logged, not rethrown, so the form stays open with whatever rows were
            ' already selected.
            LogError("frmAssistantActivites.selectionDossierGR_1", ex)
        End Try

    End Sub
#End Region

#Region "LoadGR_2"

    ''' <summary>
    ''' GR_2's SQL from resources, with the parent-task label expression inserted in the syntax the
    ''' connected database needs.
    ''' </summary>
    Private Shared ReadOnly Property strReqGR2 As String
        Get
            Dim s As String
            s = My.Resources.resSQL_HANA.Req_AsssistantActivites_GR2
            ' Both forms give "NN - task code - description" with the order left-padded to two
            ' digits: OrdreSup 7 gives RIGHT('007',2) or STUFF('00',2,1,'7'), both '07'; 12 gives
            ' '12' either way.
            If SBOTools.IsB1HVersion Then
                s = s.Replace(strReqGR2ReplaceTacheSup, "RIGHT('00' || CAST(""OrdreSup"" AS VARCHAR), 2) || ' - ' || T0.""U_TacheSup"" || ' - ' || (SELECT T2.""U_Description"" FROM ""@IXVINOR_TACHE"" T2 WHERE T2.""Code"" = T0.""U_TacheSup"")")
            Else
                s = s.Replace(strReqGR2ReplaceTacheSup, "STUFF('00', 3-LEN(CAST(OrdreSup AS VARCHAR)), LEN(CAST(OrdreSup AS VARCHAR)), CAST(OrdreSup AS VARCHAR)) + ' - ' + T0.[U_TacheSup] + ' - ' + (SELECT T2.U_Description FROM [@IXVINOR_TACHE] T2 WHERE T2.Code = T0.U_TacheSup)")
            End If
            Return s
        End Get
    End Property

    ''' <summary>
    ''' Builds the {SousReq} subquery for menu or command entry: one SELECT per selected GR_1 row,
    ''' joined by UNION ALL.
    ''' </summary>
    Private Shared Function GetGR2SousReqForCmdMenu(ByRef pGrid1 As SAPbouiCOM.Grid) As String
        Dim i As Integer
        Dim strValCrit, StrReq As String

        StrReq = ""
        'Construction de la chaine des conditions (si on selectionne dans le grid)
        For i = 0 To CType(pGrid1.Rows.SelectedRows.Count, Integer) - 1
            If i <> 0 Then
                StrReq &= " UNION ALL "
            End If
            strValCrit = pGrid1.DataTable.GetValue("Dossier", pGrid1.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString
            ' Each SELECT numbers only that dossier's top-level tasks (empty U_TacheSup) by
            ' U_Ordre, so with dossiers A and B selected both lists restart at 1.
            StrReq &= "SELECT CAST(ROW_NUMBER() OVER (ORDER BY T1.""U_Ordre"") AS VARCHAR) AS ""OrdreSup"", ""U_Tache"", ""U_Dossier"" FROM ""@IXVINOR_SUIVITACHE"" T1 INNER JOIN ""@IXVINOR_TACHE"" T0 ON T0.""Code"" = T1.""U_Tache"" WHERE " & _
                " T1.""U_Dossier"" = '" & StrClean(strValCrit, False) & "' AND COALESCE(""U_TacheSup"", '') = ''"
        Next
        ' Returns an empty string when no row is selected.
        Return StrReq
    End Function

    ''' <summary>
    ''' Single-dossier form of the same subquery, used when the form was opened from a dossier.
    ''' </summary>
    Private Shared Function GetGR2SousReqForDossier(ByVal pDossier As String) As String
        Return "SELECT CAST(ROW_NUMBER() OVER (ORDER BY T1.""U_Ordre"") AS VARCHAR) AS ""OrdreSup"", ""U_Tache"", ""U_Dossier"" FROM ""@IXVINOR_SUIVITACHE"" T1 INNER JOIN ""@IXVINOR_TACHE"" T0 ON T0.""Code"" = T1.""U_Tache"" WHERE T1.""U_Dossier"" = '" & StrClean(pDossier, False) & "' AND COALESCE(""U_TacheSup"", '') = ''"
    End Function

    ''' <summary>
    ''' Loads GR_2 with the tasks of the chosen dossiers and returns 1 when tasks were found, 2 when
    ''' none were, and 0 on any error.
    ''' </summary>
    Public Shared Function LoadGR_2(ByVal pformUID As String) As Integer
        Try
            Dim oGrid1, oGrid2 As SAPbouiCOM.Grid
            Dim StrReqGR2, StrReqGR2OCR As String
            Dim StrValCrit As String
            Dim i As Integer
            Dim StrCriteres As String

            oGrid1 = SBOapp.Forms.Item(pformUID).Items.Item("GR_1").Specific
            StrReqGR2 = frmAssistantActivites.strReqGR2

            StrCriteres = ""

            'Construction de la chaine des conditions (si on selectionne dans le grid)
            If CStr(SBOforms.Item(pformUID).DataSources.UserDataSources.Item("ptEntree").ValueEx) = "menu" OrElse CStr(SBOforms.Item(pformUID).DataSources.UserDataSources.Item("ptEntree").ValueEx) = "cmd" Then
                For i = 0 To CType(oGrid1.Rows.SelectedRows.Count, Integer) - 1
                    If i <> 0 Then
                        StrCriteres &= " OR "
                    End If
                    StrValCrit = oGrid1.DataTable.GetValue("Dossier", oGrid1.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString
                    ' Two selected rows A and B give " T1.U_Dossier = 'A' OR  T1.U_Dossier = 'B'",
                    ' which replaces {ListDossiers}.
                    StrCriteres &= " T1.U_Dossier = '" & StrClean(StrValCrit, False) & "'"
                Next
            ElseIf CStr(SBOforms.Item(pformUID).DataSources.UserDataSources.Item("ptEntree").ValueEx) = "dossier" Then
                StrCriteres &= "T1.U_Dossier = '" & StrClean(CStr(SBOforms.Item(pformUID).DataSources.UserDataSources.Item("codeDoss").ValueEx), False) & "'"
            End If

            ' The same dossier conditions are reused for the placeholder that filters on
            ' U_IXVINOR_Dossier instead of T1.U_Dossier.
            StrReqGR2OCR = StrCriteres.Replace("T1.U_Dossier", "U_IXVINOR_Dossier")

            If CType(SBOforms.Item(pformUID).DataSources.UserDataSources.Item("ptEntree").ValueEx, String) = "menu" OrElse CType(SBOforms.Item(pformUID).DataSources.UserDataSources.Item("ptEntree").ValueEx, String) = "cmd" Then
                ' The subquery uses the same entry-point branches as the conditions above, so both
                ' describe the same dossier set.
                StrReqGR2 = StrReqGR2.Replace("{SousReq}", GetGR2SousReqForCmdMenu(oGrid1))
            ElseIf CType(SBOforms.Item(pformUID).DataSources.UserDataSources.Item("ptEntree").ValueEx, String) = "dossier" Then
                StrReqGR2 = StrReqGR2.Replace("{SousReq}", GetGR2SousReqForDossier(CType(SBOforms.Item(pformUID).DataSources.UserDataSources.Item("codeDoss").ValueEx, String)))
            End If

            StrReqGR2 = StrReqGR2.Replace("{ListDossiers}", StrCriteres)
            StrReqGR2 = StrReqGR2.Replace("{ListDossiersOCLG}", StrReqGR2OCR)

            oGrid2 = SBOforms.Item(pformUID).Items.Item("GR_2").Specific
            oGrid2.DataTable.ExecuteQuery(StrReqGR2)

            oGrid2.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_None
            ' Rows are grouped on the first two columns, so tasks appear under their dossier and
            ' parent task.
            oGrid2.CollapseLevel = 2

            oGrid2.Columns.Item("Dossier").Editable = False
            oGrid2.Columns.Item("Tâche supérieure").Editable = False
            oGrid2.Columns.Item("Code Tâche").Editable = False
            oGrid2.Columns.Item("Nom Tâche").Editable = False
            oGrid2.Columns.Item("Description").Editable = False
            oGrid2.Columns.Item("Nb activités créées").Editable = False
            oGrid2.Columns.Item("Commentaires").Editable = False
            oGrid2.Columns.Item("Partenaire").Editable = False
            oGrid2.Columns.Item("Responsable").Editable = False
            oGrid2.Columns.Item("Service").Editable = False
            oGrid2.Columns.Item("Ordre").Editable = False

            oGrid2.AutoResizeColumns()
            ' Set after AutoResizeColumns, which would otherwise size the comments column to its
            ' content.
            oGrid2.Columns.Item("Commentaires").Width = 200

            ' An empty result leaves row 0 with an empty Dossier, which is read as "no tasks" and
            ' reported as 2.
            If oGrid2.DataTable.GetValue("Dossier", 0).ToString <> "" Then
                LoadGR_2 = 1
            Else
                'Aucune tache trouvée
                LoadGR_2 = 2
            End If

        Catch ex As Exception
            SBOTools.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            LoadGR_2 = 0
        End Try
    End Function


#End Region

#Region "Message Liaison Tâches"
    ''' <summary>
    ''' Asks whether the new activities are linked to tasks, records the answer in avecTache ("T" or
    ''' "F") and moves to pane 2 (tasks) or pane 3.
    ''' </summary>
    Public Shared Sub MessageLiaisonTaches(ByVal pFormUID As String)
        Dim oform As SAPbouiCOM.Form
        Dim ssource As String

        oform = SBOapp.Forms.Item(pFormUID)
        ssource = CStr(oform.DataSources.UserDataSources.Item("ptEntree").ValueEx)

        ' The third button is "Précédent" from the menu and "Annuler" from a dossier; both return
        ' 3, but only the dossier case closes the form below.
        Select Case ssource
            Case "menu"
                lRetCode = SBOapp.MessageBox("Les activités seront-elles liées à des tâches ?", 2, "Oui", "Non", "Précédent")
            Case "dossier"
                lRetCode = SBOapp.MessageBox("Les activités seront-elles liées à des tâches ?", 2, "Oui", "Non", "Annuler")
        End Select

        Select Case lRetCode
            Case 3 'Annuler
                If ssource = "dossier" Then
                    oform.Close()
                End If
            Case 2 'Non
                oform.DataSources.UserDataSources.Item("avecTache").ValueEx = "F"
                LoadGR_3(pFormUID, True)
                oform.PaneLevel = 3
            Case Else 'Oui
                oform.DataSources.UserDataSources.Item("avecTache").ValueEx = "T"

                lRetCode = LoadGR_2(pFormUID)

                ' Result of LoadGR_2: 1 shows the task pane; 2 offers to continue without tasks,
                ' and a "Non" leaves the form on its current pane; 0 reports a loading error.
                Select Case lRetCode
                    Case 1
                        oform.PaneLevel = 2
                    Case 2
                        lRetCode = SBOapp.MessageBox("Ce(s) dossier(s) n'ont pas de tâches, voulez-vous faire la création des activités sans liaisons avec des tâches ?", 1, "Oui", "Non", "")
                        Select Case lRetCode
                            Case 1 'oui
                                LoadGR_3(pFormUID, True)
                                oform.PaneLevel = 3
                            Case Else
                        End Select
                    Case Else
                        SBOTools.SetStatusBarMessage("ERREUR -> Il y a une erreur lors du chargement des tâches", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                End Select
        End Select

    End Sub
#End Region

End Class
