' Validates, deletes and saves the task-tracking rows of a dossier, moving them between the task
' grid and the @IXVINOR_SUIVITACHE table. The grid has two modes, told apart by the name of its
' first data column. When that name is "Groupe de taches", each row is a task group; otherwise
' each row is a single task with its own Code. RemoveTache deletes the selected row from both the
' table and the grid, and in group mode it also calls SaveSuivi and then LoadSuivi. SaveSuivi
' writes rows as delete-then-insert SQL text built from grid values, and checkDate clears end
' dates that fall before the start date.
Imports IXVINOR_ClassLib

Partial Public Class frmDossier

#Region "Variables"
#End Region

#Region "Fonctions"

    ''' <summary>
    ''' Reads a number written in the user's culture and rewrites it in the invariant culture so it
    ''' can go into SQL text. For example, under a French culture "1,5" becomes 1.5 and is returned
    ''' as "1.5". A value Convert.ToDecimal cannot parse throws, which in SaveSuivi ends in its
    ''' catch block.
    ''' </summary>
    Private Function SqlNumber(ByVal pValue As String) As String
        Return Convert.ToDecimal(pValue, System.Globalization.CultureInfo.CurrentCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Checks one grid row: its start date must not be after its end date or its planned end date.
    ''' An offending date is cleared and a status-bar error is shown. Any exception is swallowed, so
    ''' a failing check simply does nothing.
    ''' </summary>
    Private Sub checkDate(ByVal row As Integer)
        Try
            Dim ZeDate As System.DateTime = Now

            ' The check runs only when the SousTache or Retard user data source is "Y"; with both
            ' off the dates are left as they are.
            If SboUserDataSources.Item("SousTache").ValueEx = "Y" Or SboUserDataSources.Item("Retard").ValueEx = "Y" Then
                ' Grid row indexes and data-table row indexes are different numberings, so row is
                ' reused to hold the data-table index for every read and write below.
                row = ZeGridTache.GetDataTableRowIndex(row)
                Dim ZeDateDeb As Date = ZeGridTache.DataTable.GetValue("Date début", row)
                Dim ZeDateFinPrev As Date = ZeGridTache.DataTable.GetValue("Date fin prévue", row)
                Dim ZeDateFin As Date = ZeGridTache.DataTable.GetValue("Date fin", row)

                ' Only a filled end date is compared. For example, start 10/05 with end 03/05
                ' clears Date fin, while an empty end date is kept.
                If ZeGridTache.DataTable.GetValue("Date fin", row) <> Nothing And ZeDateDeb > ZeDateFin Then
                    ZeGridTache.DataTable.SetValue("Date fin", row, "")
                    SBOapp.SetStatusBarMessage("La date de début doit être inférieure à la date de fin", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                End If
                ' The planned end date is checked on its own, so both dates can be cleared in one
                ' call.
                If ZeGridTache.DataTable.GetValue("Date fin prévue", row) <> Nothing And ZeDateDeb > ZeDateFinPrev Then
                    ZeGridTache.DataTable.SetValue("Date fin prévue", row, "")
                    SBOapp.SetStatusBarMessage("La date de début doit être inférieure à la date de fin prévue", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub RemoveTache()
        Dim ZeDate As System.DateTime = Now
        Dim oRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim oRS_2 As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)


        ' In group mode a row stands for the group task and all its sub-tasks, so deleting it
        ' needs a selection and a confirmation.
        If ZeGridTache.DataTable.Columns.Item(0).Name = "Groupe de taches" Then
            If ZeGridTache.Rows.SelectedRows.Count = 0 Then
                Exit Sub
            Else
                ' MessageBox returns the 1-based number of the button pressed, so 2 means the user
                ' chose "Non".
                If SBOapp.MessageBox("La suppression de la tâche supprimera également l'ensemble des sous-tâches associés. Confirmer?", 1, "Oui", "Non", "") = 2 Then
                    Exit Sub
                End If
                ' For this dossier only, removes every tracking row whose task is the selected
                ' group itself or has that group as its parent task (U_TacheSup).
                oRS_2.DoQuery("Delete From ""@IXVINOR_SUIVITACHE"" where ""U_Dossier""='" & Replace(SboUserDataSources.Item("CodeDos").ValueEx, "'", "''") & "' and ""U_Tache"" in (Select ""Code"" from ""@IXVINOR_TACHE"" where ""Code""='" & Replace(ZeGridTache.DataTable.GetValue("Groupe de taches", ZeGridTache.GetDataTableRowIndex(ZeGridTache.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))), "'", "''") & "' or ""U_TacheSup""='" & Replace(ZeGridTache.DataTable.GetValue("Groupe de taches", ZeGridTache.GetDataTableRowIndex(ZeGridTache.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))), "'", "''") & "')")
                ' Once the row leaves the data table, SaveSuivi rewrites the remaining groups and
                ' LoadSuivi("") refills the grid. If the grid is now empty, SaveSuivi(False)
                ' returns at once without writing.
                ZeGridTache.DataTable.Rows.Remove(ZeGridTache.GetDataTableRowIndex(ZeGridTache.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))
                SaveSuivi(False)
                LoadSuivi("")
            End If
        Else
            ' In task mode only a leaf row can be deleted, so a selected header row of the grid is
            ' ignored.
            If Not ZeGridTache.Rows.IsLeaf(ZeGridTache.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)) Then
                Exit Sub
            End If
            ' A single task row is deleted by its Code; unlike group mode, there is no
            ' confirmation and no reload.
            oRS_2.DoQuery("Delete From ""@IXVINOR_SUIVITACHE"" where ""Code""='" & Replace(ZeGridTache.DataTable.GetValue("Code", ZeGridTache.GetDataTableRowIndex(ZeGridTache.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))), "'", "''") & "' ")
            ZeGridTache.DataTable.Rows.Remove(ZeGridTache.GetDataTableRowIndex(ZeGridTache.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))
        End If
    End Sub

    Public Function SaveSuivi(Optional ByVal pForce As Boolean = False) As Boolean
        ' Sets the result to the Boolean default, False, which is what the caller gets when the
        ' catch block runs.
        SaveSuivi = Nothing
        Dim ZeDate As System.DateTime = Now
        Try
            Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim ZeDeleteQuery As String
            Dim row As Integer
            Dim ZeInertQuery As String
            Dim oRs_2 As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim ZeCodeDossier As String = Replace(SboFormItems.Item("tCodeDos").Specific.value.ToString, "'", "''")


            ' Rows.Count - 1 < 0 means the grid has no rows; in that case nothing is written
            ' unless pForce is True.
            If pForce = False And ZeGridTache.Rows.Count - 1 < 0 Then
                Return True
            End If

            If Not ZeGridTache.DataTable.Columns.Item(0).Name = "Groupe de taches" Then
                For row = 0 To ZeGridTache.DataTable.Rows.Count - 1
                    If ZeGridTache.DataTable.GetValue("Tache", row) <> "" Then
                        ' The first row with an end date before its start stops the save (an empty
                        ' date reads as 30/12/1899, so before 1950 means none). Rows already
                        ' rewritten stay written.
                        If ZeGridTache.DataTable.GetValue("Date fin", row) < #1/1/1950# OrElse ZeGridTache.DataTable.GetValue("Date début", row) <= ZeGridTache.DataTable.GetValue("Date fin", row) Then
                            ' Each task row is replaced rather than updated: the record with the
                            ' row's Code is deleted and a new one is inserted, so the stored row
                            ' gets a new Code.
                            ZeDeleteQuery = ""
                            ZeDeleteQuery = "Delete From ""@IXVINOR_SUIVITACHE"" where ""Code""='" & StrClean(ZeGridTache.DataTable.GetValue("Code", row).ToString, False) & "' "
                            oRs.DoQuery(ZeDeleteQuery)

                            Dim oRS_3 As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                            Dim ZeSelectMaxLine As String = ""
                            ' Gets the next line number within the dossier. With stored line
                            ' numbers 0 to 4 it returns "5"; with none, MAX is NULL and COALESCE
                            ' gives "0".
                            ZeSelectMaxLine = "SELECT CAST(COALESCE(MAX(CAST(""U_LineNum"" AS INTEGER) + 1), '0') AS VARCHAR(8)) AS ""LineNumMax"" FROM ""@IXVINOR_SUIVITACHE"" WHERE ""U_Dossier"" = '" & ZeCodeDossier & "'"
                            oRS_3.DoQuery(ZeSelectMaxLine)


                            ' The INSERT ... SELECT reads the whole table, so Code and Name become
                            ' the highest numeric Code across all dossiers plus one; for example,
                            ' codes up to 41 give "42". The description is cut to 60 characters,
                            ' and dates are sent as yyyyMMdd text.
                            ZeInertQuery = "Insert Into ""@IXVINOR_SUIVITACHE"" (""Code"",""Name"",""U_Dossier"", ""U_Tache"",""U_Service"",""U_Responsable"", ""U_ShortDesc"", ""U_Description"", ""U_CardCode"", ""U_Contact"", ""U_DebDate"", ""U_FinDatePrev"", ""U_FinDate"",""U_Status"", ""U_Commentaires"",""U_Ordre"",""U_NbActivites"",""U_LineNum"",""U_Type"",""U_Sujet"")  Select cast(coalesce(max(cast(""Code"" as integer)+1),'0') as nvarchar(8)),cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)),  '" & ZeCodeDossier & "',  '" & StrClean(ZeGridTache.DataTable.GetValue("CodeTache", row).ToString, False) & "', '" & StrClean(ZeGridTache.DataTable.GetValue("Service", row).ToString, False) & "', '" & StrClean(ZeGridTache.DataTable.GetValue("Responsable", row).ToString, False) & "', '" & StrClean(ZeGridTache.DataTable.GetValue("Tache", row).ToString, False) & "', '" & Left(StrClean(ZeGridTache.DataTable.GetValue("Description tache", row).ToString, False), 60) & "', '" & StrClean(ZeGridTache.DataTable.GetValue("Partenaire", row).ToString, False) & "', '" & StrClean(ZeGridTache.DataTable.GetValue("Contact", row).ToString, False) & "', '" & Format(ZeGridTache.DataTable.GetValue("Date début", row), "yyyyMMdd") & "', '" & Format(ZeGridTache.DataTable.GetValue("Date fin prévue", row), "yyyyMMdd") & "', '" & Format(ZeGridTache.DataTable.GetValue("Date fin", row), "yyyyMMdd") & "', '" & StrClean(ZeGridTache.DataTable.GetValue("Statut", row).ToString, False) & "', '" & StrClean(ZeGridTache.DataTable.GetValue("Commentaires", row).ToString, False) & "',  " & SqlNumber(StrClean(ZeGridTache.DataTable.GetValue("Ordre", row).ToString, False)) & ",  " & SqlNumber(StrClean(ZeGridTache.DataTable.GetValue("Nombre activités", row).ToString, False)) & ",  " & oRS_3.Fields.Item("LineNumMax").Value.ToString & ", "
                            ' Type and Sujet are stored as NULL when empty, since SqlNumber cannot
                            ' parse an empty string.
                            If StrClean(ZeGridTache.DataTable.GetValue("Type", row).ToString, False) = "" Then
                                ZeInertQuery = ZeInertQuery & " NULL, "
                            Else
                                ZeInertQuery = ZeInertQuery & " " & SqlNumber(StrClean(ZeGridTache.DataTable.GetValue("Type", row).ToString, False)) & ", "
                            End If
                            If StrClean(ZeGridTache.DataTable.GetValue("Sujet", row).ToString, False) = "" Then
                                ZeInertQuery = ZeInertQuery & "NULL"
                            Else
                                ZeInertQuery = ZeInertQuery & " " & SqlNumber(StrClean(ZeGridTache.DataTable.GetValue("Sujet", row).ToString, False))
                            End If
                            ZeInertQuery = ZeInertQuery & " From ""@IXVINOR_SUIVITACHE"""
                            oRs.DoQuery(ZeInertQuery)

                            ' A new recordset is taken for each row and released here, so COM
                            ' objects do not pile up over a long grid.
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oRS_3)

                        Else
                            ' The message box waits for acknowledgement. Returning False leaves
                            ' the remaining rows and the parent-date roll-up unsaved.
                            SBOapp.MessageBox("La date de fin doit être supérieure à la date de début", 1, "Ok", "", "")
                            Return False
                        End If
                    End If
                Next
                ' Rolls child dates up to their parent. For each parent task in this dossier, the
                ' start date becomes the earliest start among rows whose task has that parent
                ' (U_TacheSup).
                oRs.DoQuery("Update T3 set T3.""U_DebDate""=V.""DebDate"" from ""@IXVINOR_SUIVITACHE"" T3 inner join (Select ""U_Dossier"", T2.""U_TacheSup"" , Min(""U_DebDate"") ""DebDate"" from ""@IXVINOR_SUIVITACHE"" T1 inner join ""@IXVINOR_TACHE"" T2 on T1.""U_Tache""=T2.""Code"" where COALESCE(T2.""U_TacheSup"",'')<>'' group by ""U_Dossier"",T2.""U_TacheSup"") V On V.""U_Dossier""=T3.""U_Dossier"" and V.""U_TacheSup""=T3.""U_Tache"" Where T3.""U_Dossier""='" & ZeCodeDossier & "'")
                ' Likewise, the parent's planned end becomes the latest planned end of its
                ' children; the actual end date is not rolled up.
                oRs.DoQuery("Update T3 set T3.""U_FinDatePrev""=V.""FinDatePrev"" from ""@IXVINOR_SUIVITACHE"" T3 inner join (Select ""U_Dossier"", T2.""U_TacheSup"" , Max(""U_FinDatePrev"") ""FinDatePrev"" from ""@IXVINOR_SUIVITACHE"" T1 inner join ""@IXVINOR_TACHE"" T2 on T1.""U_Tache""=T2.""Code"" where COALESCE(T2.""U_TacheSup"",'')<>'' group by ""U_Dossier"",T2.""U_TacheSup"") V On V.""U_Dossier""=T3.""U_Dossier"" and V.""U_TacheSup""=T3.""U_Tache"" Where T3.""U_Dossier""='" & ZeCodeDossier & "'")
            Else
                ' Group mode deletes this dossier's rows for top-level tasks (no U_TacheSup) and
                ' rows with an empty task. Sub-task rows are kept, so their own data survives the
                ' rewrite.
                oRs.DoQuery("Delete From ""@IXVINOR_SUIVITACHE"" where ""U_Dossier""='" & ZeCodeDossier & "' and (""U_Tache"" in (Select ""Code"" from ""@IXVINOR_TACHE"" where ""U_TacheSup"" is Null or ""U_TacheSup""='') or ""U_Tache"" ='')")
                For row = 0 To ZeGridTache.DataTable.Rows.Count - 1
                    ' Rows with an empty group are skipped and stay deleted.
                    If ZeGridTache.DataTable.GetValue("Groupe de taches", row) <> "" Then
                        Dim oRS_3 As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        Dim ZeSelectMaxLine As String = ""
                        ZeSelectMaxLine = "SELECT CAST(COALESCE(MAX(CAST(""U_LineNum"" AS INTEGER) + 1), '0') AS VARCHAR(8)) AS ""LineNumMax"" FROM ""@IXVINOR_SUIVITACHE"" WHERE ""U_Dossier"" = '" & ZeCodeDossier & "'"
                        oRS_3.DoQuery(ZeSelectMaxLine)
                        'Ajout des lignes de taches
                        ZeInertQuery = ""
                        ' The group row is inserted with only the group-level columns; Code, Name
                        ' and line number follow the same max-plus-one rules as in task mode.
                        ZeInertQuery = "Insert Into ""@IXVINOR_SUIVITACHE"" (""Code"",""Name"",""U_Dossier"", ""U_Tache"", ""U_Description"", ""U_DebDate"", ""U_FinDatePrev"",""U_FinDate"", ""U_Status"",""U_Ordre"", ""U_LineNum"")  Select cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(8)),cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)),  '" & ZeCodeDossier & "',  '" & StrClean(ZeGridTache.DataTable.GetValue("Groupe de taches", row).ToString, False) & "',  '" & StrClean(ZeGridTache.DataTable.GetValue("Description tache", row).ToString, False) & "', '" & Format(ZeGridTache.DataTable.GetValue("Date début", row), "yyyyMMdd") & "',  '" & Format(ZeGridTache.DataTable.GetValue("Date fin prévue", row), "yyyyMMdd") & "',  '" & Format(ZeGridTache.DataTable.GetValue("Date fin", row), "yyyyMMdd") & "', '" & StrClean(ZeGridTache.DataTable.GetValue("Statut", row).ToString, False) & "', " & SqlNumber(StrClean(ZeGridTache.DataTable.GetValue("Ordre", row).ToString, False)) & ",  " & oRS_3.Fields.Item("LineNumMax").Value.ToString & " From ""@IXVINOR_SUIVITACHE"""
                        oRs.DoQuery(ZeInertQuery)
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oRS_3)
                        ' Pushes the group's start date down to its sub-tasks in this dossier, but
                        ' only where the sub-task's date is NULL or before 1950, which is how an
                        ' empty date is held. Filled dates are kept.
                        oRs.DoQuery("UPDATE ""@IXVINOR_SUIVITACHE"" SET ""U_DebDate""='" & Format(ZeGridTache.DataTable.GetValue("Date début", row), "yyyyMMdd") & "' WHERE ""U_Tache"" IN (SELECT ""Code"" From ""@IXVINOR_TACHE"" WHERE ""U_TacheSup""='" & StrClean(ZeGridTache.DataTable.GetValue("Groupe de taches", row).ToString, False) & "') AND (CASE WHEN ""U_DebDate"" < '19500101' THEN '' ELSE ""U_DebDate"" END = '' OR ""U_DebDate"" IS NULL) AND ""U_Dossier""='" & ZeCodeDossier & "'")
                        ' The planned end date and, on the next line, the end date follow the same
                        ' rule of filling only empty dates.
                        oRs.DoQuery("Update ""@IXVINOR_SUIVITACHE"" set ""U_FinDatePrev""='" & Format(ZeGridTache.DataTable.GetValue("Date fin prévue", row), "yyyyMMdd") & "' where ""U_Tache"" in( Select ""Code"" from ""@IXVINOR_TACHE"" where ""U_TacheSup""='" & StrClean(ZeGridTache.DataTable.GetValue("Groupe de taches", row).ToString, False) & "') And (case when ""U_FinDatePrev"" <'19500101' then '' else ""U_FinDatePrev"" end='' or ""U_FinDatePrev"" is null) and ""U_Dossier""='" & ZeCodeDossier & "'")
                        oRs.DoQuery("Update ""@IXVINOR_SUIVITACHE"" set ""U_FinDate""='" & Format(ZeGridTache.DataTable.GetValue("Date fin", row), "yyyyMMdd") & "' where ""U_Tache"" in( Select ""Code"" from ""@IXVINOR_TACHE"" where ""U_TacheSup""='" & StrClean(ZeGridTache.DataTable.GetValue("Groupe de taches", row).ToString, False) & "') And (case when ""U_FinDate"" <'19500101' then '' else ""U_FinDate"" end='' or ""U_FinDate"" is null) and ""U_Dossier""='" & ZeCodeDossier & "'")
                        ' The group status is copied only when it is not empty, and only onto
                        ' sub-tasks with no status or with a status flagged U_Retard = 'Y' in
                        ' @IXVINOR_TACHESTATUS.
                        oRs.DoQuery("Update ""@IXVINOR_SUIVITACHE"" set ""U_Status""='" & StrClean(ZeGridTache.DataTable.GetValue("Statut", row).ToString, False) & "' where '" & StrClean(ZeGridTache.DataTable.GetValue("Statut", row).ToString, False) & "'<>'' and ""U_Tache"" in( Select ""Code"" from ""@IXVINOR_TACHE"" where ""U_TacheSup""='" & StrClean(ZeGridTache.DataTable.GetValue("Groupe de taches", row).ToString, False) & "') And (""U_Status"" ='' or ""U_Status"" is null or ""U_Status"" in (Select ""Code"" from ""@IXVINOR_TACHESTATUS"" where ""U_Retard""='Y')) and ""U_Dossier""='" & ZeCodeDossier & "'")
                    End If
                Next row

            End If

            ' Both modes reach this point only after every row has been written without a failed
            ' date check.
            Return True

        Catch ex As Exception
            ' Errors are logged and swallowed. The function then returns the False set at the
            ' start, while statements already run stay in the table.
            LogError("frmDossier.SaveSuivi", ex)
        End Try
    End Function

#End Region

End Class
