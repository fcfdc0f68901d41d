' Opens a grid form for setting how user fields of the dossier table are shown, and saves those
' settings back to the @IXVINOR_DOSSIERZU table. Load builds the form from an SRF file, disables
' record and row menus, and then calls LoadSelect to fill the grid "ZeGrid". LoadSelect joins the
' fields defined in CUFD with any saved settings. When item "1" is pressed, itemEvent calls
' UpdateParams, which replaces the whole table with the grid's rows. The shared counter is the
' only state kept between calls.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports SD_One.modSDOne
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_SBOClass
Imports SD_One_Tools

Public Class frmDossierZU
    ''' <summary>
    ''' Shared by every instance and never reset, so each Load in the session gets a distinct form
    ''' uid.
    ''' </summary>
    Shared IXVINOR_DossierZU As Integer = 0
    Public Shared Sub Load()
        Dim NomForm As String
        Dim oSRF As Xml.XmlDocument = New Xml.XmlDocument()
        Dim oForm As SAPbouiCOM.Form
        Try
        ' The uid uses the count before the increment: first "IXVINOR_DosZU0", then
        ' "IXVINOR_DosZU1".
        NomForm = "IXVINOR_DosZU" & IXVINOR_DossierZU.ToString()
        IXVINOR_DossierZU += 1
            oSRF = SBOTools.LoadAndCleanSRF(AppPath & "frmOptionSaisieRapide.srf")
            ' FormType and uid are overwritten in the loaded XML before LoadBatchActions, so the
            ' form is created under this type and the unique name rather than those written in the
            ' file.
            oSRF.SelectSingleNode("/Application/forms/action/form/@FormType").Value = "IXVINOR_DossierZU"
            oSRF.SelectSingleNode("/Application/forms/action/form/@uid").Value = NomForm
            SBOapp.LoadBatchActions(oSRF.InnerXml) 'chargement du formulaire
            ' These lookups by NomForm only work once LoadBatchActions has created the form.
            SBOforms.Item(NomForm).Title = "Définition des ZU Dossier"
            SBOforms.Item(NomForm).EnableMenu("1292", False) 'Add Row
            SBOforms.Item(NomForm).EnableMenu("1293", False) 'Delete Row
            SBOforms.Item(NomForm).EnableMenu("1281", False) 'Recherche
            SBOforms.Item(NomForm).EnableMenu("1291", False) 'Fin de Tableau
            SBOforms.Item(NomForm).EnableMenu("1282", False) 'Creation Document 
            SBOforms.Item(NomForm).EnableMenu("1289", False) 'Enregistrement précédent
            SBOforms.Item(NomForm).EnableMenu("1290", False) 'Premier Enregistrement
            SBOforms.Item(NomForm).EnableMenu("1288", False) 'Enregistrement suivant

            oForm = SBOforms.Item(NomForm)

            LoadSelect(NomForm)


        Catch ex As Exception
            LogError("frmOptionSaisieRapide.Load", ex)
        End Try
    End Sub

    Public Shared Sub LoadSelect(ByVal pformUid As String)
        Dim sSQL As String
        Try
            ' The derived table v merges field names from CUFD with those already saved, dropping
            ' names starting with IXVINOR_ and names in clsDossier.FieldNameList. Both sides are
            ' upper-cased, so that exclusion ignores case. The inner join keeps only fields still
            ' present in CUFD with the same alias and description. The left join adds saved
            ' settings, and COALESCE gives unsaved fields the defaults 0, 'N', 'N' and 'ZU'. The
            ' column aliases are the names the grid and UpdateParams look up.
            sSQL = "select T1.""AliasID"" as ""Nom ZU"",T1.""Descr"" as ""Description ZU"", COALESCE(T2.""U_PosX"",0) ""Ordre"", COALESCE(T2.""U_IsDisplayed"",'N') as ""Affichée dans dossier"",COALESCE(T2.""U_IsReadOnly"",'N') as ""Lecture Seule"", COALESCE(T2.""U_DisplayType"",'ZU') as ""Onglet d'affichage"" from " & _
            "(select ""AliasID"",""Descr"" from CUFD where ""TableID""='@IXVINOR_DOSSIER' and left(""AliasID"",8)<>'IXVINOR_' and Upper(""AliasID"") not in(" & clsDossier.FieldNameList.ToUpper & ") " & _
            "union select ""U_FieldID"",""U_Description"" from ""@IXVINOR_DOSSIERZU"" WHERE left(""U_FieldID"",8)<>'IXVINOR_' and Upper(""U_FieldID"") not in(" & clsDossier.FieldNameList.ToUpper & ") " & _
            ")v " & _
            "INNER join CUFD T1 on T1.""AliasID""=v.""AliasID"" and T1.""Descr""=v.""Descr""" & _
            "left join ""@IXVINOR_DOSSIERZU"" T2 on T1.""AliasID""=T2.""U_FieldID"" and T1.""Descr""=T2.""U_Description"" group by T1.""AliasID"",T1.""Descr"" ,COALESCE(T2.""U_PosX"",0) , COALESCE(T2.""U_IsDisplayed"",'N') , COALESCE(T2.""U_IsReadOnly"",'N') , COALESCE(T2.""U_DisplayType"",'ZU') "
            ' Freeze is undone both here and in the Catch, so an error does not leave the form
            ' frozen.
            SBOforms.Item(pformUid).Freeze(True)
            Dim oGrid As SAPbouiCOM.Grid
            oGrid = SBOforms.Item(pformUid).Items.Item("ZeGrid").Specific
            oGrid.DataTable.ExecuteQuery(sSQL)
            oGrid.Columns.Item("Nom ZU").Editable = False
            oGrid.Columns.Item("Description ZU").Editable = False
            oGrid.Columns.Item("Affichée dans dossier").Type = BoGridColumnType.gct_CheckBox
            oGrid.Columns.Item("Lecture Seule").Type = BoGridColumnType.gct_CheckBox
            oGrid.Columns.Item("Onglet d'affichage").Type = BoGridColumnType.gct_ComboBox
            ' The codes ZU and GEN match the query's 'ZU' default, and cdt_Description shows the
            ' labels while the cell keeps the code that UpdateParams saves.
            CType(oGrid.Columns.Item("Onglet d'affichage"), SAPbouiCOM.ComboBoxColumn).ValidValues.Add("ZU", "Onglet ""Zones utilisateur""")
            CType(oGrid.Columns.Item("Onglet d'affichage"), SAPbouiCOM.ComboBoxColumn).ValidValues.Add("GEN", "Onglet ""Généralités""")
            CType(oGrid.Columns.Item("Onglet d'affichage"), SAPbouiCOM.ComboBoxColumn).DisplayType = BoComboDisplayType.cdt_Description
            SBOforms.Item(pformUid).Freeze(False)

        Catch ex As Exception
            SBOforms.Item(pformUid).Freeze(False)
            LogError("frmDossierZU.LoadSelect", ex)
        End Try
    End Sub
    Public Shared Sub itemEvent(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Select Case pEvent.EventType
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' Only a press on item "1" triggers a save; other events and items pass
                    ' through.
                    If pEvent.ItemUID = "1" Then UpdateParams(pFormUID)
            End Select
        Catch ex As Exception
            SBOforms.Item(pFormUID).Freeze(False)
            LogError("frmDossierZU.itemEvent", ex)
        End Try
    End Sub
    Public Shared Sub UpdateParams(ByVal pFormUID As String)
        Dim oRs As Recordset = Nothing
        Try
            oRs = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            ' The table is emptied and then rewritten from the grid inside one transaction,
            ' so an error partway rolls back to the rows saved before.
            SBOcomp.StartTransaction()
            oRs.DoQuery("Delete from ""@IXVINOR_DOSSIERZU""")
            Dim oGrid As Grid
            oGrid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific
            Dim isDisplayed, isReadOnly, ZU, Descr, DispType As String
            Dim pos As Integer
            ' With an empty grid, nothing is inserted and the commit leaves the table empty.
            For index As Integer = 0 To oGrid.DataTable.Rows.Count - 1
                ZU = oGrid.DataTable.GetValue("Nom ZU", index)
                Descr = oGrid.DataTable.GetValue("Description ZU", index)
                pos = oGrid.DataTable.GetValue("Ordre", index)
                isDisplayed = oGrid.DataTable.GetValue("Affichée dans dossier", index)
                isReadOnly = oGrid.DataTable.GetValue("Lecture Seule", index)
                DispType = oGrid.DataTable.GetValue("Onglet d'affichage", index)
                ' Code and Name both take the highest numeric Code plus one, or '0' while the
                ' table is still empty. Because the table was just cleared, the rows get 0, 1, 2
                ' and so on in grid order; for example, three rows give the codes 0, 1 and 2.
                ' Single quotes in text values are doubled so they stay inside the SQL literals.
                oRs.DoQuery("Insert into ""@IXVINOR_DOSSIERZU"" (""Code"",""Name"",""U_FieldID"",""U_Description"", ""U_PosX"", ""U_IsDisplayed"", ""U_IsReadOnly"", ""U_DisplayType"")  Select cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(8)), cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(8)),  '" & _
                    Replace(ZU, "'", "''") & "', '" & StrClean(Descr, False) & "', " & pos.ToString() & ", '" & Replace(isDisplayed, "'", "''") & "', '" & Replace(isReadOnly, "'", "''") & "','" & Replace(DispType, "'", "''") & "' from  ""@IXVINOR_DOSSIERZU"" ")
            Next
            SBOcomp.EndTransaction(BoWfTransOpt.wf_Commit)
            ' Reached only when every insert succeeded; errors are logged and shown instead.
            SBOapp.SetStatusBarMessage("Sauvegarde des ZU effectuées.", BoMessageTime.bmt_Short, False)
        Catch ex As Exception
            ' The InTransaction check covers failures raised before StartTransaction, such as when
            ' creating the recordset, when there is nothing to roll back.
            If SBOcomp.InTransaction Then SBOcomp.EndTransaction(BoWfTransOpt.wf_RollBack)
            LogError("frmDossierZU.UpdateParams", ex)
            SBOapp.SetStatusBarMessage("Erreur lors de la sauvegarde des ZU : " & ex.Message, BoMessageTime.bmt_Short, True)
        Finally
            ' Runs on success and on error, so the COM recordset is always released.
            If oRs IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
        End Try
    End Sub
End Class
