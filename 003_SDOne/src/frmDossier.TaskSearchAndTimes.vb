' Searches the task grid and fills the folder form's time-tracking grid. The task search selects
' matching rows in ZeGridTache, and a status lookup can stamp a task's end date. The time grid is
' loaded by a SQL statement built from the folder type's time parameters, up to three grouping
' choices and the optional entry fields, then its columns are set up as links and combo boxes.
' LastFormLoaded is shared state: the loader sets it to FormUid when it finishes, and the refresh
' does nothing while that value still holds.
Imports System.Runtime.InteropServices
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_ClassLib.Objets
Imports SD_One_Tools

Partial Public Class frmDossier


#Region "SelectTache"
    ''' <summary>
    ''' Selects rows of ZeGridTache that match the text in tRechTache, trying the task code first
    ''' and the task description only if no code matches.
    ''' </summary>
    Private Sub SelectTache()
        Dim strSearch As String
        Dim intRow As Integer
        Dim intRowGrid As Integer
        Dim lRow As Integer
        Dim lRowGrid As Integer
        Try
            ' Asterisks are removed and the match is a case-insensitive "contains". With an empty
            ' box, every code contains "", so the first data row is selected.
            strSearch = CType(SboFormItems.Item("tRechTache").Specific, SAPbouiCOM.EditText).Value
            ZeGridTache.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Extended

            ' Only the first code match is selected before leaving, and selections made earlier
            ' are not cleared in this pass.
            For intRow = 0 To ZeGridTache.Rows.Count - 1
                intRowGrid = ZeGridTache.GetDataTableRowIndex(intRow)
                ' Grid rows with a negative data-table index have no DataTable row to read, so
                ' they are skipped.
                If intRowGrid < 0 Then Continue For
                If ZeGridTache.DataTable.GetValue("CodeTache", intRowGrid).ToString.ToUpper.Contains(strSearch.Replace("*", "").ToUpper) Then
                    ' A matching leaf may sit under a collapsed group, so its parent is expanded
                    ' first to make the selection visible.
                    If ZeGridTache.Rows.IsLeaf(intRow) Then
                        ZeGridTache.Rows.Expand(ZeGridTache.Rows.GetParent(intRow))
                    End If
                    ZeGridTache.Rows.SelectedRows.Add(intRow)
                    Exit Sub
                End If
            Next intRow

            ' No code matched, so the grid is cleared, kept in extended selection and collapsed before the
            ' description pass. That pass does not stop at its first match.
            ZeGridTache.Rows.SelectedRows.Clear()
            ZeGridTache.Rows.CollapseAll()
            ZeGridTache.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Extended

            ' Every description match is added, so with extended selection several rows can end up
            ' selected.
            For lRow = 0 To ZeGridTache.Rows.Count - 1
                lRowGrid = ZeGridTache.GetDataTableRowIndex(lRow)
                If lRowGrid < 0 Then Continue For
                If ZeGridTache.DataTable.GetValue("Description tache", lRowGrid).ToString.ToUpper.Contains(strSearch.Replace("*", "").ToUpper) Then
                    If ZeGridTache.Rows.IsLeaf(lRow) Then
                        ZeGridTache.Rows.Expand(ZeGridTache.Rows.GetParent(lRow))
                    End If
                    ZeGridTache.Rows.SelectedRows.Add(lRow)
                End If
            Next lRow


        Catch ex As Exception
            LogError("frmDossier.SelectTache", ex)
        End Try
    End Sub
#End Region


#Region "UpdateDateFinTaches"
    ''' <summary>
    ''' Sets "Date fin" to the current time on the event's row when that row's status is flagged
    ''' U_UpdateDate = "Y" in the status table. An unknown status leaves the row unchanged.
    ''' </summary>
    Private Sub UpdateDateFinTaches(pevent As SAPbouiCOM.ItemEvent)
        Try
            Dim Tache As SAPbobsCOM.Recordset
            Tache = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            ' pevent.Row is a grid row, so it goes through GetDataTableRowIndex before the
            ' "Statut" value is read. The code is passed through StrClean before it is placed in
            ' the quoted literal.
            Tache.DoQuery("Select ""U_UpdateDate"" from ""@IXVINOR_TACHESTATUS"" where ""Code""='" & StrClean(ZeGridTache.DataTable.GetValue("Statut", ZeGridTache.GetDataTableRowIndex(pevent.Row)).ToString, False) & "'")
            If Not Tache.EoF Then
                If Tache.Fields.Item(0).Value = "Y" Then
                    ZeGridTache.DataTable.SetValue("Date fin", ZeGridTache.GetDataTableRowIndex(pevent.Row), Now())
                End If
            End If
            ' Releases the recordset's COM object once the lookup is done.
            Marshal.ReleaseComObject(Tache)
        Catch ex As Exception
            LogError("frmDossier.UpdateDateFinTaches", ex)
        End Try
    End Sub
#End Region

#Region "Temps"
    ''' <summary>
    ''' Builds and runs the time-entry query for the current folder into ZeGridTemp, sorted on
    ''' ColUid. This only happens on pane 4 when the user has authorisation "72".
    ''' </summary>
    Public Sub LoadTemps(Optional ColUid As String = "Date début")
        Try
            Dim Temps As SAPbobsCOM.Recordset
            Temps = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            Dim Requete As String = "SELECT * FROM ""@IXVINOR_PARAMTEMPS"" T0 INNER JOIN ""@IXVINOR_DOSSIERSTYPE"" T1 ON T0.""U_TypeDossier"" = T1.""Code"" WHERE T1.""Code"" = '" & StrClean(CType(SboUserDataSources.Item("TypeDoss"), SAPbouiCOM.UserDataSource).ValueEx.ToString, False) & "'"
            Temps.DoQuery(Requete)
            ' With no time parameters for the folder type, LastFormLoaded is still set, so a later
            ' refresh also stops. The message box appears only when pane 4 is showing.
            If Temps.EoF Then
                LastFormLoaded = FormUid
                If SboForm.PaneLevel = 4 Then SBOapp.MessageBox("Vous n'avez pas défini de valorisation des temps pour ce type de dossier.")
                Exit Sub
            End If
            Dim DateMin As Date = Now
            Dim Left_Supp As String = ""
            Dim strRequete As String = "Select "
            Dim Temp As Hashtable = New Hashtable()
            Dim NbTmpCols As Integer = 0
            ' Each distinct non-empty grouping choice among TmpG1..TmpG3 adds its column at the
            ' front of the SELECT. The Hashtable drops repeats, and NbTmpCols counts the distinct
            ' choices for CollapseLevel later. For example, choices "Salarie", "Salarie" and ""
            ' give one column and NbTmpCols = 1.
            For i As Integer = 1 To 3
                If CType(Me.SboUserDataSources.Item("TmpG" & i.ToString()), SAPbouiCOM.UserDataSource).ValueEx <> "" Then
                    If Not Temp.ContainsKey(CType(Me.SboUserDataSources.Item("TmpG" & i.ToString()), SAPbouiCOM.UserDataSource).ValueEx) Then
                        Temp.Add(CType(Me.SboUserDataSources.Item("TmpG" & i.ToString()), SAPbouiCOM.UserDataSource).ValueEx, CType(Me.SboUserDataSources.Item("TmpG" & i.ToString()), SAPbouiCOM.UserDataSource).ValueEx)
                        NbTmpCols += 1
                        Select Case CType(Me.SboUserDataSources.Item("TmpG" & i.ToString()), SAPbouiCOM.UserDataSource).ValueEx
                            Case "CardCode"
                                strRequete &= " case when COALESCE(T1.""CardCode"",'') ='' then 'Non définis' else T1.""CardCode"" end as ""Partenaire"",  "
                            Case "Statut"
                                strRequete &= " T1.""Closed"" as ""Statut"", "
                            Case "Salarie"
                                strRequete &= " COALESCE(T4.""firstName""||' '|| T4.""lastName"",'Aucun') as ""Salarié"", "
                            Case "Date"
                                strRequete &= " T1.""Recontact"" as ""Date"", "
                        End Select
                    End If
                End If
            Next i
            strRequete &= " T1.""ClgCode"" as ""Activité"", "
            ' Salarié, Partenaire and Statut are added here only if they were not already emitted
            ' as grouping columns. This keeps each alias unique in the result.
            If Not Temp.ContainsKey("Salarie") Then
                strRequete &= " COALESCE(T4.""firstName""||' '|| T4.""lastName"",'Aucun') as ""Salarié"","
            End If
            If Not Temp.ContainsKey("CardCode") Then
                strRequete &= " case when COALESCE(T1.""CardCode"",'') ='' then 'Non définis' else T1.""CardCode"" end as ""Partenaire"",  "
            End If
            ' Total adds only the time parts that the folder type's T6 flags enable, then
            ' multiplies by the hourly rate. For example, Effectif 2, Trajet 1, Pause 0.5, rate
            ' 40, with only U_Effectif and U_Trajet set to "Y", gives (0+2+1)*40 = 120.
            strRequete &= " T2.""Name"" as ""Type"",T3.""Name"" as ""Sujet"", " &
                          "T1.""U_IXVINOR_Effectif"" as ""Tps Effectif""," &
                          "T1.""U_IXVINOR_Trajet"" as ""Tps Trajet""," &
                          "T1.""U_IXVINOR_Pause"" as ""Tps Pause""," &
                          "T1.""U_IXVINOR_Taux"" as ""Taux horaire"", " &
                          "cast((case when T6.""U_Pause""='Y' then T1.""U_IXVINOR_Pause"" else 0 end + case when T6.""U_Effectif""='Y' then T1.""U_IXVINOR_Effectif"" else 0 end +case when T6.""U_Trajet""='Y' then T1.""U_IXVINOR_Trajet"" else 0 end ) * T1.""U_IXVINOR_Taux"" as Numeric(19,6)) as ""Total"", "
            If Not Temp.ContainsKey("Statut") Then
                strRequete &= "T1.""Closed"" as ""Statut"","
            End If
            ' The statement deliberately ends inside an open quote after U_IXVINOR_Dossier=. The
            ' folder code, the closing quote and the ORDER BY are appended when the query runs.
            ' {ZU_Supp} marks where the optional columns go.
            strRequete &= "T1.""Recontact"" as ""Date début"",T1.""BeginTime"" as ""Hr début"", T1.""endDate"" as ""Date fin"", T1.""ENDTime"" as ""Hr fin"", T1.""Details"" as ""Remarques"", " &
                          "T1.""U_IXVINOR_LinkedTache"" AS ""Tâche liée"", " &
                          "CASE WHEN T1.""U_IXVINOR_LinkedObj"" IN ('13','17') THEN T1.""U_IXVINOR_LinkedObj"" ELSE '0' END AS ""Type de document"", " &
                          "T1.""U_IXVINOR_LinkedOrder"" AS ""Document lié"", " &
                          "T1.""U_IXVINOR_LinkOrdrL"" AS ""Ligne de document"", " &
                          "CAST(T1.""DocType"" AS NVARCHAR) AS ""Type de doc SAPB1"", " &
                          "T1.""DocNum"" AS ""Document SAPB1"", " &
                          "CASE WHEN T1.""U_IXVINOR_Facturabl"" = 'Y' THEN 'Oui' ELSE 'Non' END AS ""Facturable"", " &
                          "T1.""U_IXVINOR_FactuHT"" AS ""Facturation HT"" {ZU_Supp} " &
                          "FROM  OCLG T1 " &
                          "inner join ""@IXVINOR_DOSSIER"" T5 on t1.""U_IXVINOR_Dossier""=T5.""Code"" " &
                          "inner join ""@IXVINOR_PARAMTEMPS"" T6 on T5.""U_TypeDossier""=T6.""U_TypeDossier"" " &
                          "left JOIN OCLT T2 " &
                          "ON T1.""CntctType"" = T2.""Code"" " &
                          "left JOIN OCLS T3 " &
                          "ON T1.""CntctSbjct"" = T3.""Code"" " &
                          "and T3.""Type""=T1.""CntctType"" " &
                          "left join OHEM T4 on T1.""AttendUser""=T4.""userId"" " &
                          "where t1.""U_IXVINOR_Dossier""='"
            ' The query is only run on pane 4. The grouping choices are saved locally first, so
            ' they are remembered for the next load.
            If SboForm.PaneLevel = 4 Then
                If HasAuth("72") <> "N" Then
                    LocalSaveSetting("SD-One", "Dossier.Temps", "G1", CType(SboUserDataSources.Item("TmpG1"), SAPbouiCOM.UserDataSource).ValueEx)
                    LocalSaveSetting("SD-One", "Dossier.Temps", "G2", CType(SboUserDataSources.Item("TmpG2"), SAPbouiCOM.UserDataSource).ValueEx)
                    LocalSaveSetting("SD-One", "Dossier.Temps", "G3", CType(SboUserDataSources.Item("TmpG3"), SAPbouiCOM.UserDataSource).ValueEx)

                    ' While the form settings do not target an enabled ZeGridTemp, the pane is
                    ' moved to 10. The block at the end points the settings at ZeGridTemp and
                    ' brings the pane back to 4.
                    If SboForm.Settings.MatrixUID <> "ZeGridTemp" OrElse Not SboForm.Settings.Enabled Then
                        SboForm.PaneLevel = 10
                    End If
                    SboForm.Freeze(True)
                Else
                    SetStatusBarMessage("Vous n'êtes pas autorisé à accéder au suivi des temps.", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                    SBOapp.MessageBox("Vous n'êtes pas autorisé à accéder au suivi des temps.")
                    Exit Sub
                End If
            Else
                Exit Sub
            End If

            ' Each optional entry field becomes ", T1.U_<FieldID> AS <Description>". The leading
            ' comma is needed because the placeholder follows "Facturation HT" directly. With no
            ' fields, the placeholder is simply removed.
            Dim OptSaisies As Dictionary(Of String, clsOptSaisie)
            OptSaisies = clsOptSaisie.OptSaisies(True)
            For Each op As clsOptSaisie In OptSaisies.Values
                Left_Supp &= ", T1.""U_" & op.FieldID & """ AS """ & op.Description & """ "
            Next

            'Test si version 2007 ou B1H
            If Not IsB1HVersion Then
                ' "||" is swapped for "+", the string concatenation of Transact-SQL. The
                ' replacement runs before the optional columns and the folder code are inserted,
                ' so it touches only the fixed SQL text.
                strRequete = strRequete.Replace("||", "+")
            End If

            ' Sorting uses the quoted column alias given in ColUid, so ColUid must match one of
            ' the aliases in the SELECT.
            ZeGridTemp.DataTable.ExecuteQuery((strRequete.Replace("{ZU_Supp}", Left_Supp) & StrClean(CType(SboUserDataSources.Item("CodeDos"), SAPbouiCOM.UserDataSource).ValueEx, False) & "' order by """ & ColUid & """"))

            CType(ZeGridTemp.Columns.Item("Activité"), SAPbouiCOM.EditTextColumn).LinkedObjectType = SAPbouiCOM.BoLinkedObject.lf_ContactWithCustAndVend


            ' The query maps every linked-object value other than "13" or "17" to "0", so each row
            ' has one of these three combo values.
            ZeGridTemp.Columns.Item("Type de document").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
            CType(ZeGridTemp.Columns.Item("Type de document"), SAPbouiCOM.ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
            CType(ZeGridTemp.Columns.Item("Type de document"), SAPbouiCOM.ComboBoxColumn).ValidValues.Add("17", "Commande")
            CType(ZeGridTemp.Columns.Item("Type de document"), SAPbouiCOM.ComboBoxColumn).ValidValues.Add("13", "Facture de prépaiement")
            CType(ZeGridTemp.Columns.Item("Type de document"), SAPbouiCOM.ComboBoxColumn).ValidValues.Add("0", "Aucun")

            CType(ZeGridTemp.Columns.Item("Document lié"), SAPbouiCOM.EditTextColumn).LinkedObjectType = SAPbouiCOM.BoLinkedObject.lf_Order

            ZeGridTemp.Columns.Item("Type de doc SAPB1").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
            CType(ZeGridTemp.Columns.Item("Type de doc SAPB1"), SAPbouiCOM.ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
            ' "-1" is added alongside the entries from GetObjectTypeList so that activities with
            ' no SAP document have a label.
            CType(ZeGridTemp.Columns.Item("Type de doc SAPB1"), SAPbouiCOM.ComboBoxColumn).ValidValues.Add("-1", "Aucun")
            For Each Elem As DictionaryEntry In GetObjectTypeList()
                CType(ZeGridTemp.Columns.Item("Type de doc SAPB1"), SAPbouiCOM.ComboBoxColumn).ValidValues.Add(CStr(Elem.Key), CStr(Elem.Value))
            Next
            CType(ZeGridTemp.Columns.Item("Document SAPB1"), SAPbouiCOM.EditTextColumn).LinkedObjectType = SAPbouiCOM.BoLinkedObject.lf_Order

            ZeGridTemp.Columns.Item("Statut").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
            CType(ZeGridTemp.Columns.Item("Statut"), SAPbouiCOM.ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
            CType(ZeGridTemp.Columns.Item("Statut"), SAPbouiCOM.ComboBoxColumn).ValidValues.Add("Y", "Cloturée")
            CType(ZeGridTemp.Columns.Item("Statut"), SAPbouiCOM.ComboBoxColumn).ValidValues.Add("N", "En Cours")

            ' All columns are made read-only. The link-type setting that follows does not change
            ' this.
            For Each oCol As SAPbouiCOM.GridColumn In ZeGridTemp.Columns
                oCol.Editable = False
            Next

            CType(ZeGridTemp.Columns.Item("Partenaire"), SAPbouiCOM.EditTextColumn).LinkedObjectType = SAPbouiCOM.BoLinkedObject.lf_BusinessPartner
            Dim oTmp As SAPbobsCOM.Recordset = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            Dim oCntct As SAPbobsCOM.Contacts = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContacts), SAPbobsCOM.Contacts)
            Dim oFld As SAPbobsCOM.Field
            ' Non-date optional fields become combo columns. They use the field's own valid values
            ' if it has any, otherwise the Code/Name rows of the table linked to it in CUFD for
            ' OCLG. Fields with neither are left as plain columns.
            For Each op As clsOptSaisie In OptSaisies.Values
                oFld = oCntct.UserFields.Fields.Item("U_" & op.FieldID)
                If oFld.Type <> SAPbobsCOM.BoFieldTypes.db_Date Then
                    If oFld.ValidValues.Count > 0 Then
                        ZeGridTemp.Columns.Item(op.Description).Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                        CType(ZeGridTemp.Columns.Item(op.Description), SAPbouiCOM.ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                        For i As Integer = 0 To oFld.ValidValues.Count - 1
                            CType(ZeGridTemp.Columns.Item(op.Description), SAPbouiCOM.ComboBoxColumn).ValidValues.Add(oFld.ValidValues.Item(i).Value, oFld.ValidValues.Item(i).Description)
                        Next
                    Else
                        oTmp.DoQuery("SELECT ""RTable"" FROM CUFD WHERE ""TableId"" = 'OCLG' AND ""AliasID"" = '" & StrClean(op.FieldID, False) & "'")
                        If Not oTmp.EoF AndAlso oTmp.Fields.Item(0).Value.ToString <> "" Then
                            oTmp.DoQuery("SELECT ""Code"", ""Name"" FROM ""@" & oTmp.Fields.Item(0).Value.ToString & """")
                            ZeGridTemp.Columns.Item(op.Description).Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                            CType(ZeGridTemp.Columns.Item(op.Description), SAPbouiCOM.ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                            Do While Not oTmp.EoF
                                CType(ZeGridTemp.Columns.Item(op.Description), SAPbouiCOM.ComboBoxColumn).ValidValues.Add(CStr(oTmp.Fields.Item("Code").Value), CStr(oTmp.Fields.Item("Name").Value))
                                oTmp.MoveNext()
                            Loop
                        End If
                    End If
                End If
            Next
            ' The grouping columns come first in the SELECT, so collapsing NbTmpCols levels groups
            ' the grid by exactly those columns.
            If NbTmpCols > 0 Then
                ZeGridTemp.CollapseLevel = NbTmpCols
            End If
            SetRightJustifiedColumns(ZeGridTemp)
            ' This finishes the pane switch from the start: the settings now target ZeGridTemp,
            ' the form is unfrozen and pane 4 is shown again. Pane 10 only occurs when the switch
            ' was made above.
            If SboForm.PaneLevel = 4 OrElse SboForm.PaneLevel = 10 Then
                SboForm.Settings.MatrixUID = "ZeGridTemp"
                SboForm.Settings.Enabled = True
                SboForm.Freeze(False)
                SboForm.PaneLevel = 4
            End If

            LastFormLoaded = FormUid
        Catch ex As Exception
            LogError("frmDossier.LoadTemps", ex)
            ' The form is unfrozen here too, so an error after Freeze(True) does not leave it
            ' frozen.
            SboForm.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the time grid with the default "Date début" sort and reselects the row that was
    ''' first in row order before the reload.
    ''' </summary>
    Private Sub RefreshTemps()
        Try
            Dim lLinesel As Integer = -1
            ' LoadTemps sets LastFormLoaded to FormUid when it finishes. A further refresh
            ' therefore does nothing until that value is changed elsewhere.
            If LastFormLoaded = FormUid Then Exit Sub
            If ZeGridTemp.Rows.SelectedRows.Count > 0 Then
                lLinesel = ZeGridTemp.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)
            End If
            LoadTemps()

            ' The row is reselected by position, not by record. For example, if row 5 was selected
            ' and the reload returns 4 rows, nothing is selected.
            If lLinesel <> -1 And ZeGridTemp.Rows.Count - 1 >= lLinesel Then
                ZeGridTemp.Rows.SelectedRows.Add(lLinesel)
            End If


        Catch ex As Exception
            LogError("frmDossier.RefreshTemps", ex)
        End Try
    End Sub

#End Region
End Class
