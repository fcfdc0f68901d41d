' Loads the dossier's task-tracking grid from one of three query templates and turns several of
' its columns into combo boxes filled from lookup tables. LoadSuivi first adapts the templates to
' the database dialect. It then checks that the form is out of find mode, has a dossier code and
' shows pane 2. The Retard and SousTache flags pick a grouped late-task view, a grouped sub-task
' view, or a task-group view. The grid, form settings and flags are shared form state, and the
' form stays frozen while the grid is rebuilt. When a task code is passed, the matching leaf row
' is clicked at the end.
Partial Public Class frmDossier

    ''' <summary>
    ''' sCodeTache is compared with the CodeTache column after loading; leaving it empty skips row
    ''' selection.
    ''' </summary>
    Private Sub LoadSuivi(Optional ByVal sCodeTache As String = "")

        ' Declared outside the Try so the Finally block can release the recordset on every path,
        ' including the early Exit Sub calls, where it is still Nothing.
        Dim RecTaches As SAPbobsCOM.Recordset = Nothing
        Try
            Dim dNow As Date = Now
            ' Each template carries a {DOSSIERNUM} placeholder that is replaced with the quoted
            ' dossier code; only one of the three is executed per call.
            Dim zeSQL As String = My.Resources.CommonQueries.Req_SousTaches
            Dim zeSursqls As String = My.Resources.CommonQueries.Req_SuperTaches
            Dim zeSQLSouTaches As String = My.Resources.CommonQueries.Req_TachesRetard
            ' The templates are written in HANA syntax; on SQL Server every "||" concatenation
            ' becomes "+", including any that sit inside string literals.
            If Not IXVINOR_SBOClass.SBOTools.IsB1HVersion Then
                zeSQL = zeSQL.Replace("||", "+")
                zeSursqls = zeSursqls.Replace("||", "+")
                zeSQLSouTaches = zeSQLSouTaches.Replace("||", "+")
                ' The date expression is replaced only on an exact text match, so any spacing
                ' change in the late-task template leaves the HANA form in place.
                zeSQLSouTaches = zeSQLSouTaches.Replace("ADD_DAYS(CAST(CURRENT_TIMESTAMP as date) , -1)", "DATEADD(d,-1,CAST(CURRENT_TIMESTAMP as date))")
            End If

            ' check that current mode is not find mode
            If SboForm.Mode <> SAPbouiCOM.BoFormMode.fm_FIND_MODE Then

                ' These guards return before Freeze is called, so no unfreeze is needed on these
                ' paths.
                If SboUserDataSources.Count = 0 Then Exit Sub
                If SboUserDataSources.Item("CodeDos") Is Nothing Then Exit Sub
                If SboUserDataSources.Item("CodeDos").ValueEx.Length = 0 Then Exit Sub

                ' check if subtask form is selected 
                If SboForm.PaneLevel <> 2 Then Exit Sub

            Else : Exit Sub
            End If


            ' check if grid has not already been loaded or user claim a reload of the grid
            If SboForm.Settings.MatrixUID <> "ZeGridSui" OrElse SboForm.Settings.Enabled = False Then
                SboForm.PaneLevel = 10
            End If

            ' Each branch below unfreezes the form itself, and the Catch block unfreezes it if a
            ' step throws.
            SboForm.Freeze(True)

            ' get grid's column validity values
            RecTaches = DirectCast(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            Dim zeComboColumn As SAPbouiCOM.ComboBoxColumn
            Dim zeCol As SAPbouiCOM.GridColumn

            ' Holds the substituted query in the sub-task branch only.
            Dim sqlAffectButton As String

            ' Appel des différentes sous-proc.
            ' Le filtre de l'affichage des tâches			   

            '_0 Early access du tableau Grille pour gestion des dates & rétroplanning-------------------------------------------------------------
            If SboUserDataSources.Item("Retard").ValueEx = "Y" Then
                ' In this branch the code goes through StrClean, while the other branches double
                ' single quotes. ExecuteQuery rebuilds the grid's columns, so every column type
                ' and property has to be set after it.
                ZeGridTache.DataTable.ExecuteQuery(zeSQLSouTaches.Replace("{DOSSIERNUM}", "'" & IXVINOR_ClassLib.Objets.StrClean(SboUserDataSources.Item("CodeDos").ValueEx, False) & "'"))

                ' The type must change to gct_ComboBox before the cast on the next line; otherwise
                ' Columns.Item still returns an edit-text column and the cast fails.
                ZeGridTache.Columns.Item("Statut").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                CType(ZeGridTache.Columns.Item("Statut"), SAPbouiCOM.ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                ' Code becomes the stored cell value and Name the text shown, because of
                ' cdt_Description.
                RecTaches.DoQuery("Select * from ""@IXVINOR_TACHESTATUS""")
                ' 2 - Les status 
                While Not RecTaches.EoF
                    CType(ZeGridTache.Columns.Item("Statut"), SAPbouiCOM.ComboBoxColumn).ValidValues.Add(RecTaches.Fields.Item("Code").Value.ToString, RecTaches.Fields.Item("Name").Value.ToString)
                    RecTaches.MoveNext()
                End While

                ' 7 - LinkedObjectType="2" car c'est un tiers
                CType(ZeGridTache.Columns.Item("Partenaire"), SAPbouiCOM.EditTextColumn).LinkedObjectType = 2
                ' 8 - Association des partenaires
                CType(ZeGridTache.Columns.Item("Partenaire"), SAPbouiCOM.EditTextColumn).ChooseFromListUID = "CFL_PartS"
                ' CardCode is the field the CFL_PartS choose-from-list writes into the Partenaire
                ' cell.
                CType(ZeGridTache.Columns.Item("Partenaire"), SAPbouiCOM.EditTextColumn).ChooseFromListAlias = "CardCode"

                ' 10 - Les équipes de la boîte
                Dim colo As SAPbouiCOM.ComboBoxColumn
                ZeGridTache.Columns.Item("Service").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                ' Assigning a GridColumn to a ComboBoxColumn variable without a cast depends on
                ' late binding, and it works only because the type was switched on the line above.
                colo = ZeGridTache.Columns.Item("Service")
                colo.DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                RecTaches.DoQuery("Select ""Code"", ""Name"" from OUDP")
                While Not RecTaches.EoF
                    ' Fields by position follow the select order: Code is the key and Name the
                    ' label.
                    colo.ValidValues.Add(RecTaches.Fields.Item(0).Value, RecTaches.Fields.Item(1).Value)
                    RecTaches.MoveNext()
                End While

                ' 13 - Les users
                ZeGridTache.Columns.Item("Responsable").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                colo = ZeGridTache.Columns.Item("Responsable")
                colo.DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                RecTaches.DoQuery("select ""empID"", ""firstName"",""lastName"" from OHEM")
                While Not RecTaches.EoF
                    ' Key is empID as text and label is the first name plus the upper-cased last
                    ' name; for example, firstName "ab" and lastName "cd" give "ab CD".
                    colo.ValidValues.Add(RecTaches.Fields.Item(0).Value.ToString, RecTaches.Fields.Item(1).Value.ToString & " " & RecTaches.Fields.Item(2).Value.ToString.ToUpper)
                    RecTaches.MoveNext()
                End While

                ' 14 - Les types de tiers (Client, Fournisseur...)
                ZeGridTache.Columns.Item("Type").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                colo = ZeGridTache.Columns.Item("Type")
                colo.DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                RecTaches.DoQuery("SELECT ""Code"", ""Name"" FROM OCLT")

                While Not RecTaches.EoF
                    ' Type cells store the OCLT Code and display its Name.
                    colo.ValidValues.Add(RecTaches.Fields.Item("Code").Value, RecTaches.Fields.Item("Name").Value)
                    RecTaches.MoveNext()
                End While
                ' 14 Fin


                ZeGridTache.CollapseLevel = 1
                ' CollapseLevel 1 groups rows by the first column; ExpandedTask decides whether
                ' the groups start collapsed or stay open.
                If ExpandedTask = False Then
                    ZeGridTache.Rows.CollapseAll()
                End If
                ZeGridTache.AutoResizeColumns()
                ' MatrixUID "ZeGridSui" together with Enabled marks the grid as loaded, which the
                ' pane 10 check reads on the next call.
                SboForm.Settings.MatrixUID = "ZeGridSui"
                SboForm.Settings.Enabled = True
                ' Description and task stay editable, group, task code and comments are locked,
                ' and the Code key column is hidden.
                ZeGridTache.Columns.Item("Description tache").Editable = True
                ZeGridTache.Columns.Item("Groupe").Editable = False
                ZeGridTache.Columns.Item("Tache").Editable = True
                ZeGridTache.Columns.Item("CodeTache").Editable = False
                ZeGridTache.Columns.Item("Commentaires").Editable = False
                ZeGridTache.Columns.Item("Code").Visible = False

                ' The expand and collapse buttons only make sense for the grouped views; the
                ' task-group branch disables them.
                SboFormItems.Item("bDevelop").Enabled = True
                SboFormItems.Item("bReduire").Enabled = True

                ZeGridTache.AutoResizeColumns()
                ' The width is set after AutoResizeColumns, otherwise the auto-resize would shrink
                ' it again.
                ZeGridTache.Columns.Item("Commentaires").Width = 200               'Pour entrevoir un bout de commentaire

                SboForm.Freeze(False)

            ElseIf SboUserDataSources.Item("SousTache").ValueEx = "Y" Then

                ' Doubling quotes keeps the literal intact; for example, a code a'b becomes
                ' 'a''b'.
                sqlAffectButton = zeSQL.Replace("{DOSSIERNUM}", "'" & SboUserDataSources.Item("CodeDos").ValueEx.Replace("'", "''") & "'")
                ZeGridTache.DataTable.ExecuteQuery(sqlAffectButton)

                ' 2 - Les status
                ZeGridTache.Columns.Item("Statut").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                CType(ZeGridTache.Columns.Item("Statut"), SAPbouiCOM.ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                RecTaches.DoQuery("Select * from ""@IXVINOR_TACHESTATUS""")
                While Not RecTaches.EoF
                    CType(ZeGridTache.Columns.Item("Statut"), SAPbouiCOM.ComboBoxColumn).ValidValues.Add(RecTaches.Fields.Item("Code").Value.ToString, RecTaches.Fields.Item("Name").Value.ToString)
                    RecTaches.MoveNext()
                End While

                ' 7 - LinkedObjectType="2" car c'est un tiers
                CType(ZeGridTache.Columns.Item("Partenaire"), SAPbouiCOM.EditTextColumn).LinkedObjectType = 2
                ' 8 - Association des partenaires
                CType(ZeGridTache.Columns.Item("Partenaire"), SAPbouiCOM.EditTextColumn).ChooseFromListUID = "CFL_PartS"
                CType(ZeGridTache.Columns.Item("Partenaire"), SAPbouiCOM.EditTextColumn).ChooseFromListAlias = "CardCode"

                ' 10 - Les équipes de la boîte
                Dim colo2 As SAPbouiCOM.ComboBoxColumn
                ZeGridTache.Columns.Item("Service").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                colo2 = ZeGridTache.Columns.Item("Service")
                colo2.DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                RecTaches.DoQuery("Select ""Code"",""Name"" from OUDP")
                While Not RecTaches.EoF
                    colo2.ValidValues.Add(RecTaches.Fields.Item(0).Value, RecTaches.Fields.Item(1).Value)
                    RecTaches.MoveNext()
                End While

                ' 13 - Les users
                ZeGridTache.Columns.Item("Responsable").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                colo2 = ZeGridTache.Columns.Item("Responsable")
                colo2.DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                RecTaches.DoQuery("select ""empID"", ""firstName"",""lastName"" from OHEM")
                While Not RecTaches.EoF
                    colo2.ValidValues.Add(RecTaches.Fields.Item(0).Value.ToString, RecTaches.Fields.Item(1).Value.ToString & " " & RecTaches.Fields.Item(2).Value.ToString.ToUpper)
                    RecTaches.MoveNext()
                End While

                ' 14 - Les types de tiers (Client, Fournisseur...)
                ZeGridTache.Columns.Item("Type").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                colo2 = ZeGridTache.Columns.Item("Type")
                colo2.DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                RecTaches.DoQuery("SELECT ""Code"", ""Name"" FROM OCLT")
                While Not RecTaches.EoF
                    colo2.ValidValues.Add(RecTaches.Fields.Item("Code").Value, RecTaches.Fields.Item("Name").Value)
                    RecTaches.MoveNext()
                End While
                ' 14 Fin

                ZeGridTache.CollapseLevel = 1
                If ExpandedTask = False Then
                    ZeGridTache.Rows.CollapseAll()
                End If
                SboForm.Settings.MatrixUID = "ZeGridSui"
                SboForm.Settings.Enabled = True
                ZeGridTache.Columns.Item("Description tache").Editable = True
                ZeGridTache.Columns.Item("Groupe").Editable = False
                ZeGridTache.Columns.Item("Tache").Editable = True
                ZeGridTache.Columns.Item("Code").Visible = False
                ZeGridTache.Columns.Item("CodeTache").Editable = False
                ZeGridTache.Columns.Item("Commentaires").Editable = False
                SboFormItems.Item("bDevelop").Enabled = True
                SboFormItems.Item("bReduire").Enabled = True

                ZeGridTache.AutoResizeColumns()
                ZeGridTache.Columns.Item("Commentaires").Width = 200               'Pour entrevoir un bout de commentaire

                SboForm.Freeze(False)
            Else
                ' Neither flag is set, so the query lists task groups without row grouping.
                ZeGridTache.DataTable.ExecuteQuery(zeSursqls.Replace("{DOSSIERNUM}", "'" & SboUserDataSources.Item("CodeDos").ValueEx.Replace("'", "''") & "'"))

                ZeGridTache.Columns.Item("Groupe de taches").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                CType(ZeGridTache.Columns.Item("Groupe de taches"), SAPbouiCOM.ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description

                ' Only top-level tasks, whose U_TacheSup is empty or null, provide the labels for
                ' the group combo.
                RecTaches.DoQuery("Select ""Code"", ""U_Description"" from ""@IXVINOR_TACHE"" where ""U_TacheSup""='' or ""U_TacheSup"" is null")
                ' 1 - Les tâches
                zeComboColumn = ZeGridTache.Columns.Item("Groupe de taches")
                While Not RecTaches.EoF
                    zeComboColumn.ValidValues.Add(RecTaches.Fields.Item("Code").Value, RecTaches.Fields.Item("U_Description").Value)
                    RecTaches.MoveNext()
                End While

                ' 2 - Les status
                ZeGridTache.Columns.Item("Statut").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                RecTaches.DoQuery("Select * from ""@IXVINOR_TACHESTATUS""")
                While Not RecTaches.EoF
                    CType(ZeGridTache.Columns.Item("Statut"), SAPbouiCOM.ComboBoxColumn).ValidValues.Add(RecTaches.Fields.Item("Code").Value.ToString, RecTaches.Fields.Item("Name").Value.ToString)
                    RecTaches.MoveNext()
                End While
                CType(ZeGridTache.Columns.Item("Statut"), SAPbouiCOM.ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description

                SboForm.Settings.MatrixUID = "ZeGridSui"
                SboForm.Settings.Enabled = True

                ' Here the form is unfrozen before the editability changes below, which then apply
                ' to a visible form.
                SboForm.Freeze(False)
                ' Only the start date stays editable in this view.
                ZeGridTache.Columns.Item("Date début").Editable = True
                ZeGridTache.Columns.Item("Description tache").Editable = False
                ZeGridTache.Columns.Item("Groupe de taches").Editable = False
                SboFormItems.Item("bDevelop").Enabled = False
                SboFormItems.Item("bReduire").Enabled = False
            End If

            ' With AffectsFormMode on every column, editing any cell moves the form into update
            ' mode so the change can be saved.
            For Each zeCol In ZeGridTache.Columns
                zeCol.AffectsFormMode = True
            Next

            ' Restores the grid pane in every successful path, including after the temporary
            ' switch to pane 10.
            SboForm.PaneLevel = 2

            ' Row selection applies only to the grouped views and only when a task code was given.
            If (SboUserDataSources.Item("Retard").ValueEx = "Y" Or SboUserDataSources.Item("SousTache").ValueEx = "Y") AndAlso sCodeTache <> "" Then
                ' Expanding everything makes each leaf row present in the grid, so the scan below
                ' cannot miss a row hidden in a collapsed group.
                ZeGridTache.Rows.ExpandAll()

                Dim mindex As Integer = 0
                Dim lindex As Integer = 0
                For mindex = 0 To ZeGridTache.Rows.Count - 1
                    If ZeGridTache.Rows.IsLeaf(mindex) Then
                        ' Grid rows include group header rows, so the grid index is mapped to the
                        ' DataTable index; for example, with one header at grid row 0, grid row 1
                        ' maps to DataTable row 0.
                        lindex = ZeGridTache.GetDataTableRowIndex(mindex)
                        ' The scan stops at the first leaf whose code matches; if none matches,
                        ' nothing is selected.
                        If ZeGridTache.DataTable.GetValue("CodeTache", lindex).ToString = sCodeTache Then
                            ' Simulates a click on the task-code cell of that grid row, which
                            ' selects it as a user click would.
                            ZeGridTache.Columns.Item("CodeTache").Click(mindex, False, 0)
                            Exit For
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            ' The error is logged and not rethrown, so the caller sees a normal return.
            LogError("frmDossier.LoadSuivi", ex)
            ' Unfreezing here keeps the form from staying frozen after a failure part-way through
            ' a branch.
            If SboForm IsNot Nothing Then SboForm.Freeze(False)
        Finally
            ' Releases the COM recordset whatever path was taken, since it is reused for every
            ' lookup query above.
            If RecTaches IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(RecTaches)
        End Try
    End Sub

End Class
