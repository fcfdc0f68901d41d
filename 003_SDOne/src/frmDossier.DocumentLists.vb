' Opens a read-only selection window listing the documents of the current dossier, chosen by which
' link item the user clicked on the dossier form. OpenSelect builds one SQL template over the view
' IXVINOR_SD1_ListeDocs, filtered by the dossier code held in the CodeDos user data source, and
' derives open, closed and unfiltered variants from it. Each new window is loaded from
' frmSelection.srf under a unique id taken from the shared IXVINOR_Sel counter. Its grid ZeGrid is
' then filled by the query for the clicked item, and its link columns are set. Errors are passed
' to LogError rather than raised to the caller.
Imports IXVINOR_SBOClass

Partial Public Class frmDossier

#Region "Gestion de la form de Sélection"

    ''' <summary>
    ''' itemUID must be one of the link item ids handled in the Select Case below. Its item must
    ''' have a LinkTo pointing at an EditText on this form, because the text of that EditText
    ''' decides whether a window opens at all.
    ''' </summary>
    Public Sub OpenSelect(ByVal itemUID As String) '
        Dim StartTime As DateTime = Now()

        Dim XmlF As Xml.XmlDocument
        Dim MySql As String
        XmlF = New Xml.XmlDocument
        ' The template has two placeholders. {FILTRESTATUS} is replaced once below to make the
        ' three status variants, and {TypeDoc} is replaced in each case with the ObjType value to
        ' list. The dossier code is embedded with each single quote doubled, so a code D'12
        ' becomes 'D''12'. Rows are grouped per document, so a document with lines of 50, 20 and
        ' 30 shows as one row totalling 100. The alias ">" carries the DocEntry and is the column
        ' that later gets the link arrow.
        MySql = "Select v.""ObjType"", v.""DocEntry"" as "">"", v.""DocNum"" as ""N° Document"" , v.""CardCode"" as ""Code Partenaire"", v.""CardName"" ""Partenaire"", v.""DocDate"" as ""Date document"", sum(v.""LineTotal"") as ""Total appliqué au dossier"" " & _
            "from ""IXVINOR_SD1_ListeDocs"" v " & _
            "left join OCRD on OCRD.""CardCode""=v.""CardCode"" " & _
            "where v.""ObjType""='{TypeDoc}' {FILTRESTATUS} and v.""U_IXVINOR_Dossier""='" & Replace(SboUserDataSources.Item("CodeDos").ValueEx, "'", "''") & "' " & _
            "group by v.""ObjType"",v.""DocEntry"", v.""DocNum"", v.""CardCode"", v.""CardName"" ,v.""DocDate"" "

        Dim SqlActif As String
        Dim SqlCloture As String
        Dim sqlGlobal As String

        ' The open variant keeps a line only when both the line and its document are open.
        SqlActif = MySql.Replace("{FILTRESTATUS}", "and v.""LineStatus""='O' and v.""DocStatus""='O'")
        ' The closed variant is the exact complement of the open one. A line with LineStatus 'O'
        ' but DocStatus 'C' lands here and not in the open list.
        SqlCloture = MySql.Replace("{FILTRESTATUS}", "and (v.""LineStatus""='C' or v.""DocStatus""='C')")
        ' The unfiltered variant shows every status, because the placeholder is simply removed.
        sqlGlobal = MySql.Replace("{FILTRESTATUS}", "")

        ' Called with the same dossier code before any query below reads the view. It runs even
        ' when the method then leaves early at the zero check.
        Exec_PrepareListDocDossier(SboUserDataSources.Item("CodeDos").ValueEx)

        Dim NewFormId As String

        Try
            Dim ActualDS As String

            ' Open documents are the default. Only some cases below replace ActualDS before
            ' running their query.
            ActualDS = SqlActif
            ' This reads the EditText that the clicked item is linked to. When its text starts
            ' with "0", nothing is listed and the method leaves before the window counter moves,
            ' so no id is used up.
            If CType(SboFormItems.Item(SboFormItems.Item(itemUID).LinkTo).Specific, SAPbouiCOM.EditText).Value.ToString.StartsWith("0") Then Exit Sub

            ' The counter makes each window id unique, so several selection windows can be open at
            ' once. With IXVINOR_Sel at 3, this window is "IXVINOR_Sel3" and the next is
            ' "IXVINOR_Sel4".
            NewFormId = "IXVINOR_Sel" & IXVINOR_Sel.ToString
            IXVINOR_Sel = IXVINOR_Sel + 1
            XmlF = SBOTools.LoadAndCleanSRF(AppPath & "frmSelection.srf")
            ' The form uid in the loaded XML is overwritten before the batch load, so the form is
            ' created under the unique id rather than the id stored in the file.
            XmlF.SelectSingleNode("/Application/forms/action/form/@uid").Value = NewFormId
            SBOapp.LoadBatchActions(XmlF.InnerXml)
            ' This is applied to the new id only after LoadBatchActions has created the form.
            SBOTools.FormLoadSettings("SD-One", NewFormId, True, False)
            Dim NewForm As SAPbouiCOM.Form
            Dim NewItems As SAPbouiCOM.Items
            ' The form is fetched by the id just assigned. Its items give access to ZeGrid, the
            ' grid used by every case.
            NewForm = SBOforms.Item(NewFormId)
            NewItems = NewForm.Items

            ' Each case sets a title and runs one query on the grid's DataTable. It then sets
            ' LinkedObjectType on the ">" column, so its DocEntry value opens the matching
            ' document, and gives "Code Partenaire" the type "2". The filter value can carry a
            ' suffix, such as "203-F" or "203-D", while the link type is the bare number, so both
            ' cases open the same kind of document. If itemUID matches no case, no query runs.
            Select Case itemUID
                Case "LnkFacture"
                    NewForm.Title = "Liste des facture en cours pour le dossier"
                    CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(ActualDS.Replace("{TypeDoc}", "13"))
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item(">"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "13"
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item("Code Partenaire"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"
                Case "LnkCdes"
                    NewForm.Title = "Liste des commandes en cours pour le dossier"
                    CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(ActualDS.Replace("{TypeDoc}", "17"))
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item(">"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "17"
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item("Code Partenaire"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"
                Case "LnkBL"
                    NewForm.Title = "Liste des bon de livraison en cours pour le dossier"
                    CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(ActualDS.Replace("{TypeDoc}", "15"))
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item(">"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "15"
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item("Code Partenaire"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"
                Case "LnkAcpts"
                    NewForm.Title = "Liste des acomptes en attente pour le dossier"
                    CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(ActualDS.Replace("{TypeDoc}", "203-F"))
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item(">"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "203"
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item("Code Partenaire"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"
                Case "LnkDAcpts"
                    NewForm.Title = "Liste des demandes d'acompte pour le dossier"
                    CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(ActualDS.Replace("{TypeDoc}", "203-D"))
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item(">"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "203"
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item("Code Partenaire"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"
                Case "LnkPFactur" 'Facture Fournisseurs en attente dans le dossier
                    NewForm.Title = "Liste des facture en cours pour le dossier"
                    CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(ActualDS.Replace("{TypeDoc}", "18"))
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item(">"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "18"
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item("Code Partenaire"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"
                Case "LnkPCdes"
                    NewForm.Title = "Liste des commandes en cours pour le dossier"
                    CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(ActualDS.Replace("{TypeDoc}", "22"))
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item(">"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "22"
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item("Code Partenaire"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"
                Case "LnkPBL"
                    NewForm.Title = "Liste des bon de livraison en cours pour le dossier"
                    CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(ActualDS.Replace("{TypeDoc}", "20"))
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item(">"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "20"
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item("Code Partenaire"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"
                Case "LnkPAcpts" 'Acomptes Fournisseurs en attente dans le dossier
                    NewForm.Title = "Liste des acomptes en attente pour le dossier"
                    CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(ActualDS.Replace("{TypeDoc}", "204-F"))
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item(">"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "204"
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item("Code Partenaire"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"
                Case "LnkPDAcpts"
                    NewForm.Title = "Liste des demandes d'acomptes pour le dossier"
                    CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(ActualDS.Replace("{TypeDoc}", "204-D"))
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item(">"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "204"
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item("Code Partenaire"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"

                Case "LnkVteSto"
                    NewForm.Title = "Liste des achats sur stock pour le dossier"
                    ' This case builds its own query. It takes lines with ObjType '-1' and
                    ' LineStatus 'O' and does not group them, so each stock line is its own row,
                    ' ordered by item code, item name and date. The ">" column is an empty literal
                    ' here, and only "Code article" gets a link, of type "4".
                    CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery("select v.""ObjType"", '' as "">"",v.""DocDate"" as ""Date Mouvement"", OITM.""ItemCode"" as ""Code article"", OITM.""ItemName"" as ""Desc. article"", ""Quantity"" as ""Quantite"", ""LineTotal"" as ""Prix total"" from ""IXVINOR_SD1_ListeDocs"" v inner join OITM on OITM.""ItemCode""=v.""ItemCode"" where v.""ObjType""='-1' and v.""LineStatus""='O' and v.""U_IXVINOR_Dossier""='" & Replace(SboUserDataSources.Item("CodeDos").ValueEx, "'", "''") & "' Order by OITM.""ItemCode"", OITM.""ItemName"",v.""DocDate"" ")
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item("Code article"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "4"
                Case "LnkVarSto"
                    NewForm.Title = "Liste des variations de stock pour le dossier"
                    ' This query applies no status filter. Lines of ObjType '20DC' add their
                    ' LineTotal and '21D' lines subtract it, so a '21D' document with lines of 100
                    ' and 30 shows -130. The inner join on OITM drops any line whose ItemCode has
                    ' no item record.
                    CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery("select v.""ObjType"", v.""DocEntry""  as "">"", Case when v.""ObjType""='20DC' then 'BL fournisseur non facturé' else 'Retour fournisseur direct' end as ""Type"",v.""DocNum"" as ""N° Document"" , v.""CardCode"" as ""Code Partenaire"", v.""CardName"" ""Partenaire"",  v.""DocDate"" as ""Date document"", sum(Case when v.""ObjType""='20DC' then ""LineTotal"" else -""LineTotal"" end ) as ""Total appliqué au dossier"" " & _
                                                                            "from ""IXVINOR_SD1_ListeDocs"" v " & _
                                                                            "inner join OITM on OITM.""ItemCode""=v.""ItemCode"" " & _
                                                                            "left join OCRD on OCRD.""CardCode""=v.""CardCode"" " & _
                                                                            "where v.""ObjType"" in('20DC', '21D') and v.""U_IXVINOR_Dossier""='" & Replace(SboUserDataSources.Item("CodeDos").ValueEx, "'", "''") & "' " & _
                                                                            "group by v.""ObjType"", v.""DocNum"", v.""CardCode"" , v.""CardName"" ,  v.""DocDate"",  v.""DocEntry"" ")
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item(">"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "20"
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item("Code Partenaire"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"
                Case "LnkPFactC"
                    NewForm.Title = "Liste des factures cloturées pour le dossier"
                    ' The query switches to the closed variant before substitution, so this list
                    ' shows lines where either the line or its document is closed.
                    ActualDS = SqlCloture
                    CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(ActualDS.Replace("{TypeDoc}", "18"))
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item(">"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "18"
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item("Code Partenaire"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"
                Case "LnkPAcptC" 'Règlement d'Acomptes Fournisseurs dans le dossier
                    NewForm.Title = "Liste des acomptes réglés pour le dossier"
                    ' The unfiltered variant is used here, so '204-RE' rows are listed whatever
                    ' their line or document status.
                    ActualDS = SqlGlobal
                    CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(ActualDS.Replace("{TypeDoc}", "204-RE"))
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item(">"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "204"
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item("Code Partenaire"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"
                Case "LnkFactC"
                    NewForm.Title = "Liste des factures cloturées pour le dossier"
                    ActualDS = SqlCloture
                    CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(ActualDS.Replace("{TypeDoc}", "13"))
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item(">"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "13"
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item("Code Partenaire"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"
                Case "LnkEncaiss"
                    NewForm.Title = "Liste des encaissement d'avances pour le dossier"
                    ' The closed variant is used here. LnkDecaiss below uses it the same way with
                    ' ObjType "46".
                    ActualDS = SqlCloture
                    CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(ActualDS.Replace("{TypeDoc}", "24"))
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item(">"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "24"
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item("Code Partenaire"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"
                Case "LnkDecaiss"
                    NewForm.Title = "Liste des décaissement d'avances pour le dossier"
                    ActualDS = SqlCloture
                    CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(ActualDS.Replace("{TypeDoc}", "46"))
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item(">"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "46"
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item("Code Partenaire"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"
                Case "LnkAcptC" 'Règlement d'Acomptes Clients dans le dossier
                    NewForm.Title = "Liste des acomptes réglés pour le dossier"
                    ' This is the customer counterpart of LnkPAcptC. It uses the unfiltered
                    ' variant with the filter value '203-RE' and link type "203".
                    ActualDS = SqlGlobal
                    CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(ActualDS.Replace("{TypeDoc}", "203-RE"))
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item(">"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "203"
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item("Code Partenaire"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"
                Case "LnkAct"
                    NewForm.Title = "Liste des activités en cours pour le dossier"
                    ' Activities get their own query. It selects view rows with ObjType '-2' and
                    ' LineStatus 'O'; DocStatus is not checked. Quantity, shown as hours, and
                    ' LineTotal are both summed per document. ObjType is output as the literal
                    ' '33', the same value as the link type set below.
                    ActualDS = "Select '33' as ""ObjType"", v.""DocEntry"" as "">"", v.""DocNum"" as ""Activité"" ,v.""CardCode"" as ""Code Partenaire"", v.""CardName"" ""Partenaire"", v.""DocDate"" as ""Date Début"", sum(v.""Quantity"") ""Nombres d''heures"" , sum(v.""LineTotal"") as ""Total appliqué au dossier"" " & _
                    "from ""IXVINOR_SD1_ListeDocs"" v " & _
                    "left join OCRD on OCRD.""CardCode""=v.""CardCode"" " & _
                    "where v.""ObjType""='{TypeDoc}' and v.""LineStatus""='O' and v.""U_IXVINOR_Dossier""='" & Replace(SboUserDataSources.Item("CodeDos").ValueEx, "'", "''") & "' " & _
                    "group by v.""ObjType"",v.""DocEntry"", v.""DocNum"",v.""CardCode"", v.""CardName"" ,v.""DocDate"" "

                    ' The placeholder becomes '-2' for the filter, while the grid shows '33' from
                    ' the select list.
                    CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(ActualDS.Replace("{TypeDoc}", "-2"))
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item(">"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "33"
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item("Code Partenaire"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"
                Case "LnkActC"
                    NewForm.Title = "Liste des activités cloturées pour le dossier"
                    ' This is the same query as LnkAct, except that it keeps lines with LineStatus
                    ' 'C'.
                    ActualDS = "Select '33' as ""ObjType"", v.""DocEntry"" as "">"", v.""DocNum"" as ""Activité"" ,v.""CardCode"" as ""Code Partenaire"", v.""CardName"" ""Partenaire"", v.""DocDate"" as ""Date Début"", sum(v.""Quantity"") ""Nombres d''heures"" , sum(v.""LineTotal"") as ""Total appliqué au dossier"" " & _
                    "from ""IXVINOR_SD1_ListeDocs"" v " & _
                    "left join OCRD on OCRD.""CardCode""=v.""CardCode"" " & _
                    "where v.""ObjType""='{TypeDoc}' and v.""LineStatus""='C' and v.""U_IXVINOR_Dossier""='" & Replace(SboUserDataSources.Item("CodeDos").ValueEx, "'", "''") & "' " & _
                    "group by v.""ObjType"",v.""DocEntry"", v.""DocNum"",v.""CardCode"", v.""CardName"" ,v.""DocDate"" "

                    CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(ActualDS.Replace("{TypeDoc}", "-2"))
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item(">"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "33"
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item("Code Partenaire"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"
                Case "LnkAvoir"
                    NewForm.Title = "Liste des avoirs pour le dossier"
                    ActualDS = SqlGlobal
                    ' The unfiltered variant is used here. The filter value "14-" must match the
                    ' view's ObjType exactly, trailing dash included, but the link type drops the
                    ' dash.
                    CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(ActualDS.Replace("{TypeDoc}", "14-"))
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item(">"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "14"
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item("Code Partenaire"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"
                Case "LnkPAvoir"
                    NewForm.Title = "Liste des avoirs pour le dossier"
                    ActualDS = SqlGlobal
                    ' This is the purchasing counterpart of LnkAvoir: filter value "19-", link
                    ' type "19", and all statuses.
                    CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(ActualDS.Replace("{TypeDoc}", "19-"))
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item(">"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "19"
                    CType(CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item("Code Partenaire"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"
            End Select
            ' Columns are auto-sized first, so the fixed width of 15 given to ">" next is not
            ' overridden. This line and the hiding of ObjType need the query to have produced
            ' columns named ">" and "ObjType", which every case above does.
            CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).AutoResizeColumns()
            CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item(">").Width = 15
            ' ObjType is returned by every query but hidden from the user.
            CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item("ObjType").Visible = False
            ' Interdiction de modifier le contenu de la grille
            For Each SpGridColumn As SAPbouiCOM.GridColumn In CType(NewItems.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns
                SpGridColumn.Editable = False
            Next

        Catch ex As Exception
            ' A failure after the counter was advanced leaves that id used up, and the new window
            ' may stay open with a partly filled grid. The error is only logged.
            LogError("frmDossier.OpenSelect", ex)
        End Try
    End Sub

#End Region

End Class
