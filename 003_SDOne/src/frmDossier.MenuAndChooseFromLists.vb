' Handles the dossier form's menu commands and choose-from-list selections, and fills the form
' from a sales order or from general parameters. Menu events are acted on only for an active form
' of type IXVINOR_Dossier. They are routed by menu UID to mode changes, to adding or removing rows
' on the task or expense grid depending on pane level, to navigation, to a margin reload or to an
' extra tab. The choose-from-list handlers copy the chosen values into user data sources or grid
' cells. The documents handler rewrites this dossier's rows in @IXVINOR_MARGES_PARAMS before
' LoadMarges runs.
Imports SAPbobsCOM
Imports SAPbouiCOM

Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib
Imports SD_One_Tools


Partial Public Class frmDossier

    ''' <summary>
    ''' Setting pBubbleEvent to False stops the platform's own handling after the custom action.
    ''' That happens for the new-mode and find-mode menus and for row deletion on panes 2 to 5. Row
    ''' addition and navigation still bubble.
    ''' </summary>
    Private Sub Form_MenuEvent(ByRef pEvent As SAPbouiCOM.MenuEvent, ByRef pBubbleEvent As Boolean)
        Dim start As Date = Now

        Try
            ' Any other form type leaves the event untouched, so pBubbleEvent keeps the value it
            ' was passed with.
            If Not SBOTools.SboActiveForm.TypeEx = "IXVINOR_Dossier" Then Exit Sub
            Select Case pEvent.MenuUID
                Case "1282"
                    setNewMode()
                    pBubbleEvent = False
                Case "1281"
                    setFindMode()
                    pBubbleEvent = False
                Case "1292"
                    ' Pane 2 shows the task grid and panes 3, 4 and 5 the expense grid. On any
                    ' other pane the add-row menu does nothing custom.
                    Select Case SboForm.PaneLevel
                        Case 2
                            ZeGridTache.DataTable.Rows.Add()
                        Case 4, 5, 3
                            ZeGridFrais.DataTable.Rows.Add()
                    End Select
                Case "1293"
                    Select Case SBOTools.SboActiveForm.PaneLevel
                        Case 2
                            ' A row is removed only when one is selected. The form then goes to
                            ' update mode so the removal can be saved. Default handling is
                            ' suppressed whether or not a row was removed.
                            If ZeGridTache.Rows.SelectedRows.Count > 0 Then
                                RemoveTache()
                                SboForm.Mode = BoFormMode.fm_UPDATE_MODE
                            End If
                            pBubbleEvent = False
                        Case 4, 5, 3
                            If ZeGridFrais.Rows.SelectedRows.Count > 0 Then
                                ' Only the first selected row, in row order, is removed, even when
                                ' several rows are selected.
                                ZeGridFrais.DataTable.Rows.Remove(ZeGridFrais.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))
                                SboForm.Mode = BoFormMode.fm_UPDATE_MODE
                            End If
                            pBubbleEvent = False
                    End Select

                Case "1289", "1288", "1290", "1291"
                    Navigate(pEvent.MenuUID)

            End Select

            ' This check and the next run after the Select Case and are independent of it, so any
            ' UID with these prefixes is handled here.
            If pEvent.MenuUID.StartsWith("IXVINOR_DetAct") Then
                LoadMarges(False, True)
            End If

            If pEvent.MenuUID.StartsWith("IXVINOR_TB-") Then
                ' Menu UIDs look like "IXVINOR_TB-<form id minus IXVINOR_Dos>-<type>". For
                ' example, form "IXVINOR_Dos3" and menu "IXVINOR_TB-3-X" give type "X".
                Dim type As String = pEvent.MenuUID.Replace("IXVINOR_TB-" & SBOTools.SboActiveForm.UniqueID.Replace("IXVINOR_Dos", "") & "-", "")
                ' The tab gets the dossier code and the current form mode.
                frmMoreTab.OpenTab(type, SboUserDataSources.Item("CodeDos").ValueEx, SboForm.Mode)
            End If
        Catch ex As Exception
            ' Errors are logged and swallowed, and pBubbleEvent keeps whatever value it had when
            ' the exception occurred.
            LogError("frmDossier.MenuEvent", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Both fields are cleared first, so an empty selection leaves them blank. The loop overwrites
    ''' them for each selected row, so with several rows the last one wins. Columns 0 and 1 are read
    ''' by position. Client details and contacts are reloaded only when a selection exists.
    ''' </summary>
    Public Sub ChooseFromList_CodeCli(ByRef pevent As SAPbouiCOM.ItemEvent)
        Dim start As Date = Now
        Try

            SboUserDataSources.Item("CodeCli").ValueEx = ""
            SboUserDataSources.Item("NomCli").ValueEx = ""

            If Not pevent Is Nothing AndAlso pevent.SelectedObjects IsNot Nothing Then
                For k As Integer = 0 To CType(CType(pevent, SAPbouiCOM.ChooseFromListEvent).SelectedObjects, SAPbouiCOM.DataTable).Rows.Count - 1
                    SboUserDataSources.Item("CodeCli").ValueEx = pevent.SelectedObjects.GetValue(0, k)
                    SboUserDataSources.Item("NomCli").ValueEx = pevent.SelectedObjects.GetValue(1, k)
                Next
                LoadInfosClients(SboUserDataSources.Item("CodeCli").ValueEx)
                LoadContacts()
            End If

        Catch ex As Exception
            LogError("frmDossier.ChooseFromList_Codecli", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The grid named by the event's item receives the choice, and the handling is chosen by that
    ''' item's UID.
    ''' </summary>
    Public Sub ChooseFromList_ZeGrid(ByRef pevent As SAPbouiCOM.ItemEvent)
        Try
            Dim start As Date = Now
            Dim Sboquery As Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim zeGride As SAPbouiCOM.Grid = SboFormItems.Item(pevent.ItemUID).Specific


            If Not pevent Is Nothing AndAlso pevent.SelectedObjects IsNot Nothing Then
                Dim row As Integer
                For row = 0 To CType(CType(pevent, SAPbouiCOM.ChooseFromListEvent).SelectedObjects, SAPbouiCOM.DataTable).Rows.Count - 1
                    Select Case pevent.ItemUID
                        Case "ZeGridSui"
                            ' ZeGridSui maps the visual row to its DataTable row with
                            ' GetDataTableRowIndex. The chosen value goes into the edited column
                            ' and CardName into "Nom Partenaire". A form in OK mode switches to
                            ' update mode so the change can be saved.
                            zeGride.DataTable.SetValue(pevent.ColUID, zeGride.GetDataTableRowIndex(pevent.Row), CType(pevent, SAPbouiCOM.ChooseFromListEvent).SelectedObjects.GetValue(0, row))
                            zeGride.DataTable.SetValue("Nom Partenaire", zeGride.GetDataTableRowIndex(pevent.Row), CType(pevent, SAPbouiCOM.ChooseFromListEvent).SelectedObjects.GetValue("CardName", row))
                            If SboForm.Mode = BoFormMode.fm_OK_MODE Then
                                SboForm.Mode = BoFormMode.fm_UPDATE_MODE
                            End If
                        Case "ZeGridTemp"
                            If pevent.ColUID = "Code" Then
                                ' ZeGridTemp uses pevent.Row directly as the DataTable index. The
                                ' Code column takes empID, and "Salarié" is firstName, a space,
                                ' then lastName, so firstName "A" with lastName "B" gives "A B".
                                zeGride.DataTable.SetValue(pevent.ColUID, pevent.Row, CType(pevent, SAPbouiCOM.ChooseFromListEvent).SelectedObjects.GetValue("empID", row))
                                zeGride.DataTable.SetValue("Salarié", pevent.Row, CType(pevent, SAPbouiCOM.ChooseFromListEvent).SelectedObjects.GetValue("firstName", row).ToString + " " + CType(pevent, SAPbouiCOM.ChooseFromListEvent).SelectedObjects.GetValue("lastName", row))
                                ' empID passes through CInt, so only an integer reaches the query
                                ' text, and a non-numeric value throws and is logged. If no
                                ' employee row is found, "Taux horaire" keeps its previous value.
                                Sboquery.DoQuery("Select * from OHEM where ""empID""=" & CInt(CType(pevent, SAPbouiCOM.ChooseFromListEvent).SelectedObjects.GetValue("empID", row)).ToString)
                                If Not Sboquery.EoF Then
                                    zeGride.DataTable.SetValue("Taux horaire", pevent.Row, Sboquery.Fields.Item("U_IXVINOR_Taux").Value)
                                End If
                            Else
                                ' For any other ZeGridTemp column, the value in the selection's
                                ' first column is copied.
                                zeGride.DataTable.SetValue(pevent.ColUID, pevent.Row, CType(pevent, SAPbouiCOM.ChooseFromListEvent).SelectedObjects.GetValue(0, row))
                            End If
                    End Select

                Next



            End If
        Catch ex As Exception
            LogError("frmDossier.ChooseFromList_Zegrid", ex)
        End Try
    End Sub

    ''' <summary>
    ''' LoadMarges(False, False) runs even when nothing was selected, because it sits outside the
    ''' If. The delete and inserts run only with a selection.
    ''' </summary>
    Public Sub ChooseFromList_Documents(ByRef pevent As SAPbouiCOM.ChooseFromListEvent)
        Dim start As Date = Now
        Try


            Dim Sboquery As Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)


            If Not pevent Is Nothing AndAlso pevent.SelectedObjects IsNot Nothing Then
                Dim row As Integer
                ' All existing margin rows for this dossier are deleted first, so the table ends
                ' up holding exactly the current selection.
                Sboquery.DoQuery("delete from ""@IXVINOR_MARGES_PARAMS"" where ""U_Dossier""='" & Objets.StrClean(SboUserDataSources.Item("CodeDos").ValueEx, False) & "'")
                ' DocMgEnt is rebuilt as a comma-separated list of the chosen DocNums, so DocNums
                ' 120 and 121 give "120,121".
                SboUserDataSources.Item("DocMgEnt").ValueEx = ""
                For row = 0 To CType(pevent.SelectedObjects, SAPbouiCOM.DataTable).Rows.Count - 1
                    If row <> 0 Then
                        SboUserDataSources.Item("DocMgEnt").ValueEx = SboUserDataSources.Item("DocMgEnt").ValueEx & ","
                    End If
                    ' Code and Name are the table-wide maximum numeric Code plus one, or '0' when
                    ' the table is empty, so a maximum Code of 41 gives "42". Each row is inserted
                    ' by its own query, so the next insert sees it. The document type comes from
                    ' TyMargDoc and DocEntry from the selection. RegMethod has its single quotes
                    ' doubled.
                    Sboquery.DoQuery("Insert Into ""@IXVINOR_MARGES_PARAMS"" (""Code"",""Name"",""U_Dossier"", ""U_DocType"", ""U_DocEntry"", ""U_Type"") " & _
                                     " Select cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(8)),cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)), " & _
                                     " '" & Objets.StrClean(SboUserDataSources.Item("CodeDos").ValueEx, False) & "', " & _
                                     CInt(SboUserDataSources.Item("TyMargDoc").ValueEx).ToString & ", " & CInt(pevent.SelectedObjects.GetValue("DocEntry", row)).ToString & ", '" & SboUserDataSources.Item("RegMethod").ValueEx.ToString.Replace("'", "''") & "'" & _
                                     " From ""@IXVINOR_MARGES_PARAMS""")
                    SboUserDataSources.Item("DocMgEnt").ValueEx = SboUserDataSources.Item("DocMgEnt").ValueEx & pevent.SelectedObjects.GetValue("DocNum", row).ToString
                Next
            End If
            LoadMarges(False, False)
        Catch ex As Exception
            LogError("frmDossier.ChooseFromList_Documents", ex)
        End Try

    End Sub

    ''' <summary>
    ''' sDocEntry must be an integer string, because CInt throws otherwise and the error is logged.
    ''' setNewMode runs first, so if GetByKey fails the form stays in new mode with nothing filled.
    ''' </summary>
    Private Sub RemplissageChamps(ByVal sDocEntry As String)
        Try
            setNewMode()
            Dim oDoc As SAPbobsCOM.Documents = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oOrders)
            Dim stradress, strSlpCode As SAPbouiCOM.ComboBox
            Dim stareason As SAPbouiCOM.ComboBox
            Dim start, datefacture As Date
            Dim sQry As Recordset
            Dim sCmd As String

            If oDoc.GetByKey(CInt(sDocEntry)) Then
                sQry = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' Joining CRD1 on ship-to ('S') addresses can return one row per such address, and
                ' only the first row is read.
                sCmd = "SELECT T0.""DocNum"", T0.""CardCode"", T0.""CardName"", T1.""CntctPrsn"", T0.""DocDueDate"", T0.""SlpCode"", T2.""Address"" " & _
                    "FROM ORDR T0 LEFT JOIN OCRD T1 ON T0.""CardCode"" = T1.""CardCode"" LEFT JOIN CRD1 T2 ON T1.""CardCode"" = T2.""CardCode"" AND T2.""AdresType"" = 'S' " & _
                    "WHERE T0.""DocEntry"" = " & CInt(sDocEntry).ToString
                sQry.DoQuery(sCmd)

                ' A new dossier code is loaded and the title cleared before the static lists are
                ' filled. The type combo is then selected by value from typeDossierCmd.
                LoadCodeDossier()
                SboFormItems.Item("tLibDos").Specific.Value = ""
                LoadStaticInfos()

                CType(SboFormItems.Item("cTypeDoss").Specific, SAPbouiCOM.ComboBox).Select(typeDossierCmd, BoSearchKey.psk_ByValue)

                SboFormItems.Item("tCodeCli").Specific.Value = sQry.Fields.Item("CardCode").Value.ToString
                SboFormItems.Item("tLibCli").Specific.Value = sQry.Fields.Item("CardName").Value.ToString
                ' The contacts are loaded before the contact is chosen by its name (the
                ' combo's description; its values are contact codes).
                LoadInfosClients(SboFormItems.Item("tCodeCli").Specific.Value.ToString)

                LoadContacts()

                strSlpCode = SboFormItems.Item("cContact").Specific
                strSlpCode.Select(sQry.Fields.Item("CntctPrsn").Value.ToString, BoSearchKey.psk_ByDescription)


                stareason = SboFormItems.Item("cStatDos").Specific
                ' Status "O" is selected by value. The dossier starts today and ends on the
                ' order's due date, both written through SBOTools.Date2Str.
                stareason.Select("O", BoSearchKey.psk_ByValue)
                start = Date.Now
                SboFormItems.Item("tDebDos").Specific.Value = SBOTools.Date2Str(start)
                datefacture = sQry.Fields.Item("DocDueDate").Value
                SboFormItems.Item("tFinDos").Specific.Value = SBOTools.Date2Str(datefacture)

                stradress = SboFormItems.Item("cAdresDos").Specific
                ' The address combo is matched by value to the order customer's ship-to address
                ' name, and InfosAdresse then runs after this selection. If any Select throws, the
                ' catch ends the method and later fields stay unfilled.
                stradress.Select(sQry.Fields.Item("Address").Value.ToString, BoSearchKey.psk_ByValue)


                InfosAdresse()


                strSlpCode = SboFormItems.Item("cComercial").Specific
                ' The sales employee combo is selected by the order's SlpCode value.
                strSlpCode.Select(sQry.Fields.Item("SlpCode").Value.ToString, BoSearchKey.psk_ByValue)


            End If
        Catch ex As Exception
            LogError("RemplissageChamps", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The four boolean dossier parameters become "Y" or "N" in their data sources. When the
    ''' parameters are not defined, the data sources keep their current values.
    ''' </summary>
    Public Sub loadParams()
        Dim SboParams As SD_One_Tools.clsParamGeneraux.clsDossierParams
        SboParams = SD_One_Tools.clsParamGeneraux.DossiersParams

        If SboParams.isDefined Then
            SboUserDataSources.Item("ValAchat").ValueEx = IIf(SboParams.AchSto, "Y", "N")
            SboUserDataSources.Item("ValFrais").ValueEx = IIf(SboParams.Frais, "Y", "N")
            SboUserDataSources.Item("ValActClot").ValueEx = IIf(SboParams.ActClot, "Y", "N")
            SboUserDataSources.Item("ValActCour").ValueEx = IIf(SboParams.ActCour, "Y", "N")
        End If
    End Sub
End Class
