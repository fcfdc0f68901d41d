Partial Public Class frmAssistantValidationCommande

    ' Assistant form UID → DocEntry of the quotation whose form opened it (LoadAssistantDepuisDevis).
    Private Shared DepuisDevis As New Hashtable

    ''' <summary>
    ''' Before-events of the assistant: a click on a column header sorts the list on that column.
    ''' </summary>
    Public Shared Sub beforeItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Try
            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_CLICK AndAlso pEvent.ItemUID = "ZeGrid" AndAlso pEvent.Row = -1 AndAlso pEvent.ColUID <> "RowsHeader" Then
                pBubbleEvent = False
                LoadSelect(pFormUID, pEvent.ColUID)
            End If
        Catch ex As Exception
            LogError("frmAssistantValidationCommande.beforeItemEvent", ex)
        End Try
    End Sub

    ''' <summary>
    ''' After-events of the assistant: choosing a quotation in the list, then bOk.
    ''' </summary>
    Public Shared Sub itemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        Try
            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_CLICK AndAlso pEvent.ItemUID = "ZeGrid" AndAlso pEvent.Row >= 0 Then
                SelectDevis(pFormUID, pEvent.Row)
            End If
            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pEvent.ItemUID = "bOk" AndAlso SBOforms.Item(pFormUID).Items.Item("bOk").Enabled Then
                ValiderDevis(pFormUID)
            End If
        Catch ex As Exception
            LogError("frmAssistantValidationCommande.itemEvent", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Selects the quotation on grid row pRow. Without a case file the case fields are enabled,
    ''' prefilled from the parameter query, and bOk creates the case; with one, bOk only turns the
    ''' quotation into an order.
    ''' </summary>
    Private Shared Sub SelectDevis(ByVal pFormUID As String, ByVal pRow As Integer)
        Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
        Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("ZeGrid").Specific
        oGrid.Rows.SelectedRows.Clear()
        oGrid.Rows.SelectedRows.Add(pRow)
        Dim Ligne As Integer = oGrid.GetDataTableRowIndex(pRow)
        Dim DocEntry As String = Convert.ToString(oGrid.DataTable.GetValue(">", Ligne))
        ' An empty list still shows one blank row.
        If Val(DocEntry) = 0 Then Exit Sub
        Dim Creer As Boolean = (Convert.ToString(oGrid.DataTable.GetValue("Dossier", Ligne)).Trim = "")
        CType(oForm.Items.Item("bOk").Specific, SAPbouiCOM.Button).Caption = If(Creer, "Créer le dossier", "Valider la commande")
        For Each UID As String In {"cRespons", "cTypeDoss", "cService", "cProjet", "tLibDos"}
            oForm.Items.Item(UID).Enabled = Creer
        Next
        oForm.Items.Item("bOk").Enabled = True
        ' The parameter query fills the fields once per quotation, so the user's changes stay.
        If Creer AndAlso Convert.ToString(LastLoaded(pFormUID)) <> DocEntry Then LoadDataFromParams(pFormUID, DocEntry)
        LastLoaded(pFormUID) = DocEntry
    End Sub

    ''' <summary>
    ''' bOk: creates the case (accepted quotation: with its order; otherwise waiting) or turns the
    ''' quotation of an existing case into an order.
    ''' </summary>
    Private Shared Sub ValiderDevis(ByVal pFormUID As String)
        Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
        Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("ZeGrid").Specific
        ' bOk is only enabled once a quotation is selected (SelectDevis).
        Dim Ligne As Integer = oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))
        Dim DocEntry As String = Convert.ToString(oGrid.DataTable.GetValue(">", Ligne))
        Dim Dossier As String = Convert.ToString(oGrid.DataTable.GetValue("Dossier", Ligne)).Trim

        Dim IsWaiting As Boolean = False
        If CType(oForm.Items.Item("bOk").Specific, SAPbouiCOM.Button).Caption.StartsWith("Créer") Then
            Select Case SBOapp.MessageBox("Le devis est-il accepté par le client ?" & vbCrLf & "Oui : le dossier est créé et le devis copié en commande." & vbCrLf & "Non : le dossier est créé en attente, sans commande.", 1, "Oui", "Non", "Annuler")
                Case 1 : IsWaiting = False
                Case 2 : IsWaiting = True
                Case Else : Exit Sub
            End Select
        End If
        If Not IsWaiting AndAlso Not CheckRestrictionsQuotation(CInt(DocEntry)) Then Exit Sub

        If Convert.ToString(DepuisDevis(pFormUID)) = DocEntry Then
            CreerDossierDepuisDevis(pFormUID, DocEntry, IsWaiting, Today)
        Else
            CreerDossierDepuisSelection(pFormUID, DocEntry, IsWaiting, Today, Dossier)
        End If
    End Sub

    ''' <summary>
    ''' Button "Créer le dossier" of a quotation form (149): opens the assistant on that quotation.
    ''' </summary>
    Public Shared Sub LoadAssistantDepuisDevis(ByVal pFormUID As String)
        Try
            Dim DocEntry As String = SBOforms.Item(pFormUID).DataSources.DBDataSources.Item("OQUT").GetValue("DocEntry", 0).Trim
            Load()
            Dim AssUID As String = "IXVINOR_VCom" & (IXVINOR_AssComVal - 1).ToString
            DepuisDevis(AssUID) = DocEntry
            Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(AssUID).Items.Item("ZeGrid").Specific
            For Ligne As Integer = 0 To oGrid.Rows.Count - 1
                If Convert.ToString(oGrid.DataTable.GetValue(">", Ligne)) = DocEntry Then
                    SelectDevis(AssUID, Ligne)
                    Exit Sub
                End If
            Next
            SBOapp.SetStatusBarMessage("Ce devis ne figure pas parmi les devis à valider.", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        Catch ex As Exception
            LogError("frmAssistantValidationCommande.LoadAssistantDepuisDevis", ex)
        End Try
    End Sub

End Class
