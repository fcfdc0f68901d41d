' Drives the general-settings form of the add-in. It builds the form from an SRF file, fills its
' choice lists, and loads the stored settings, print-report rows and extra-table rows into data
' sources and grids. Item events route the OK button to UpdateParams, which writes the settings
' and both grids inside one transaction and rolls everything back if a grid save returns False.
' Report rows live in the user table IXVINOR_SD_IMPR, which SaveImpressions rewrites whole with
' codes renumbered from 0. AddImpression runs on its own STA thread and relies on that numbering
' to add a report or attach a parameter file. When the report folder exists but has no 2_0_0_0.ver
' marker, a save calls ImportStandartRpt instead, which archives the folder, unzips the standard
' reports and runs a setup SQL script.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Windows.Forms
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib.Objets
Imports SD_One_Tools

Public Class frmParamGeneraux

    ''' <summary>
    ''' Only Load reads and increments this counter, and nothing in this class resets it, so a form
    ''' UID is not reused while the add-in runs.
    ''' </summary>
    Private Shared IXVINOR_ParamGen As Integer = 0


    ''' <summary>
    ''' Sets which kind of report row AddImpression creates: enMenu rows are stored with U_IsMenu
    ''' 'Y' and listed in ZeGridMenu, enDossier rows with 'N' in ZeGridDos.
    ''' </summary>
    Enum enTypeImpression
        enMenu = 1
        enDossier = 2
    End Enum

    ''' <summary>
    ''' Instance state for AddImpression. A thread started on an instance method takes no arguments,
    ''' so itemEvent sets these fields on a fresh instance before starting the thread.
    ''' </summary>
    Public FormUID As String
    Public TypeImpression As enTypeImpression
    ''' <summary>
    ''' Code of the menu row whose parameter file is being set. When it is filled, AddImpression
    ''' asks for a .txt file and updates that row instead of creating one, after first replacing
    ''' this value with the row's code after renumbering.
    ''' </summary>
    Public ParamsForCode As String
    ''' <summary>
    ''' Création et chargement formulaire
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub Load()

        Dim xmlDoc As New Xml.XmlDocument
        Dim FormUID As String
        Dim oForm As SAPbouiCOM.Form
        Dim oComboBox As SAPbouiCOM.ComboBox

        Try

            ' Each opening gets its own UID (IXVINOR_PGen0, IXVINOR_PGen1, ...), so several
            ' instances can be open at once.
            FormUID = "IXVINOR_PGen" & IXVINOR_ParamGen.ToString
            IXVINOR_ParamGen = IXVINOR_ParamGen + 1

            ' The form uid attribute in the XML is rewritten so that LoadBatchActions creates the
            ' form under FormUID; SBOforms.Item below finds it by that UID.
            xmlDoc = IXVINOR_SBOClass.SBOTools.LoadAndCleanSRF(AppPath & "frmParamGen.srf")
            xmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUID
            SBOapp.LoadBatchActions(TransformReqForCompatibiliy(xmlDoc.InnerXml, False, False, True))

            oForm = SBOforms.Item(FormUID)

            ' The form stays frozen while items and combos are set up, and is released before
            ' LoadSelect, which freezes and unfreezes the form itself.
            oForm.Freeze(True)

            oForm.EnableMenu("1292", False)
            oForm.EnableMenu("1293", False)
            oForm.EnableMenu("1281", False)
            oForm.EnableMenu("1291", False)
            oForm.EnableMenu("1282", False)
            oForm.EnableMenu("1289", False)
            oForm.EnableMenu("1290", False)
            oForm.EnableMenu("1288", False)

            ' The scan-folder label and field are shown only when the upper-cased license option
            ' string contains ASS_PJ_ACH.
            oForm.Items.Item("lRepScan").Visible = IXVINOR_SBOClass.LicenseLib.Options.ToUpper.Contains("ASS_PJ_ACH")
            oForm.Items.Item("tRepScan").Visible = IXVINOR_SBOClass.LicenseLib.Options.ToUpper.Contains("ASS_PJ_ACH")

            ' The combo is filled from a query returning the upper-cased alias ids of user fields
            ' defined on RDR1 with TypeID 'A'.
            IXVINOR_SBOClass.SBOTools.UI.ComboBox.LoadValidValuesByInLine(oForm.Items.Item("cZuRegr").Specific, "SELECT UPPER(""AliasID"") FROM CUFD WHERE ""TableID"" = 'RDR1' AND ""TypeID"" = 'A'", False)

            oForm.Items.Item("49").TextStyle = BoTextStyle.ts_UNDERLINE

            ' Each entry is a value/description pair; DisplayDesc shows the description, while the
            ' value is the key the combo keeps. Index 0 is preselected so the combo starts with a
            ' selection.
            oForm.Items.Item("cRegMethod").Specific.ValidValues.Add("Projet", "Codes projet")
            oForm.Items.Item("cRegMethod").Specific.ValidValues.Add("Profit", "Centres de profit")
            oForm.Items.Item("cRegMethod").Specific.ValidValues.Add("GrpArt", "Groupe artilces")
            CType(oForm.Items.Item("cRegMethod").Specific, SAPbouiCOM.ComboBox).SelectExclusive(0, BoSearchKey.psk_Index)
            oForm.Items.Item("cRegMethod").DisplayDesc = True

            oForm.Items.Item("cTimeMarge").Specific.ValidValues.Add("GrpArt", "Groupe(s) article(s) identifié(s)")
            oForm.Items.Item("cTimeMarge").Specific.ValidValues.Add("Docs", "Zone base temps (Doc)")
            CType(oForm.Items.Item("cTimeMarge").Specific, SAPbouiCOM.ComboBox).SelectExclusive(0, BoSearchKey.psk_Index)
            oForm.Items.Item("cTimeMarge").DisplayDesc = True

            ' The fixed codes -3, -2 and -1 come first, followed by the price lists returned by
            ' clsOPLN.PriceLists, keyed and labelled as that dictionary gives them.
            oForm.Items.Item("cValConso").Specific.ValidValues.Add("-3", "Prix de base des documents")
            oForm.Items.Item("cValConso").Specific.ValidValues.Add("-2", "Dernier prix determiné")
            oForm.Items.Item("cValConso").Specific.ValidValues.Add("-1", "Dernier prix d'achat")
            Dim priceLists As Dictionary(Of String, String) = clsOPLN.PriceLists()
            For Each a As String In priceLists.Keys
                oForm.Items.Item("cValConso").Specific.ValidValues.Add(a, priceLists(a))
            Next


            ' FolderDS starts at 1 to match PaneLevel 1 set below, and folder clicks copy its
            ' value into PaneLevel in itemEvent. AffectsFormMode False keeps tab switches from
            ' putting the form into update mode.
            oForm.DataSources.UserDataSources.Item("FolderDS").ValueEx = "1"
            oForm.Items.Item("Fold1").AffectsFormMode = False
            oForm.Items.Item("Fold2").AffectsFormMode = False
            oForm.Items.Item("Fold3").AffectsFormMode = False
            oForm.Items.Item("Fold4").AffectsFormMode = False

            ' The series combo lists each series returned by clsNNM1.Series for object type 17,
            ' using the series as both value and description. ExpandType is set only when
            ' SBOcomp.Version compares at or above 882000.
            oComboBox = oForm.Items.Item("cbSerie").Specific

            If SBOcomp.Version >= "882000" Then
                oComboBox.ExpandType = BoExpandType.et_ValueDescription

            End If

            Dim ObjType As Integer = 17
            For Each serie As String In clsNNM1.Series(ObjType.ToString)
                oComboBox.ValidValues.Add(serie, serie)
            Next

            oForm.PaneLevel = 1
            oForm.Freeze(False)

            ' Stored values are loaded after the lists exist. The form is then put in OK mode, so
            ' the loaded data does not count as a pending change.
            LoadSelect(FormUID)

            oForm.Mode = BoFormMode.fm_OK_MODE


        Catch ex As Exception
            LogError("frmParamGeneraux.Load", ex)
        End Try

    End Sub

    ''' <summary>
    '''  Chargement du form depuis la base de données.
    ''' </summary>
    ''' <param name="pformUid"></param>
    ''' <remarks></remarks>
    Public Shared Sub LoadSelect(pformUid As String)

        ' Steps run in a fixed order: settings into the data sources, then the report grids, then
        ' the extra-table grid. LoadImpressions reads the CheminRpt user data source, so it runs
        ' after clsParamGeneraux has loaded the form's data sources.
        Try

            SBOforms.Item(pformUid).Freeze(True)
            clsParamGeneraux.LoadDataInFormDataSource(pformUid)
            LoadImpressions(pformUid)
            LoadTablesSup(pformUid)

        Catch ex As Exception
            LogError("frmParamGeneraux.LoadSelect", ex)
        End Try

        ' The unfreeze sits outside the Try, so the form is released even when a load step throws.
        SBOforms.Item(pformUid).Freeze(False)

    End Sub

    ''' <summary>
    ''' Gestion des éléments du formulaires
    ''' </summary>
    ''' <param name="pFormUID"></param>
    ''' <param name="pEvent"></param>
    ''' <remarks></remarks>
    Public Shared Sub itemEvent(
ByVal pFormUID As String,
ByVal pEvent As SAPbouiCOM.ItemEvent)


        Try

            ' Only ITEM_PRESSED is handled; every other event type passes through without effect.
            Select Case pEvent.EventType
                Case BoEventTypes.et_ITEM_PRESSED

                    ' For any folder item, the pane becomes the number held in FolderDS. This
                    ' check runs before the button switch, and no folder UID has a case there.
                    If (SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Type = BoFormItemTypes.it_FOLDER) Then
                        SBOforms.Item(pFormUID).Freeze(True)
                        SBOforms.Item(pFormUID).PaneLevel = _
                            CType(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("FolderDS").ValueEx, Integer)
                        SBOforms.Item(pFormUID).Freeze(False)
                    End If

                    Select Case pEvent.ItemUID
                        ' The OK button: UpdateParams saves everything in one transaction and then
                        ' reloads the form.
                        Case "1"
                            UpdateParams(pFormUID)

                        Case "bAddMenu"

                            ' AddImpression runs on its own thread set to STA, because the
                            ' WinForms OpenFileDialog and message window it shows need a
                            ' single-threaded apartment. The handler returns without waiting for
                            ' it.
                            Dim thread As System.Threading.Thread
                            With New frmParamGeneraux
                                .FormUID = pFormUID
                                .TypeImpression = frmParamGeneraux.enTypeImpression.enMenu
                                thread = _
                                    New System.Threading.Thread(AddressOf .AddImpression)
                            End With

                            thread.SetApartmentState(System.Threading.ApartmentState.STA)
                            thread.Start()

                        Case "bParam"
                            ' Parameterising needs one selected menu row. Its hidden Code value is
                            ' read after mapping the grid row to its DataTable row index.
                            Dim oGrid As Grid = SBOforms.Item(pFormUID).Items.Item("ZeGridMenu").Specific
                            If oGrid.Rows.SelectedRows.Count = 0 Then
                                SBOapp.MessageBox("Selectionner un état à paramétrer.", , "Ok")
                                Exit Sub
                            End If
                            Dim Row = oGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)

                            Dim thread As System.Threading.Thread
                            With New frmParamGeneraux
                                .FormUID = pFormUID
                                .ParamsForCode = oGrid.DataTable.GetValue("Code", oGrid.GetDataTableRowIndex(Row)).ToString
                                .TypeImpression = frmParamGeneraux.enTypeImpression.enMenu
                                thread = _
                                    New System.Threading.Thread(AddressOf .AddImpression)
                            End With

                            thread.SetApartmentState(System.Threading.ApartmentState.STA)
                            thread.Start()

                        Case "bAddDoss"
                            Dim thread As System.Threading.Thread
                            With New frmParamGeneraux
                                .FormUID = pFormUID
                                .TypeImpression = frmParamGeneraux.enTypeImpression.enDossier
                                thread = _
                                    New System.Threading.Thread(AddressOf .AddImpression)
                            End With

                            thread.SetApartmentState(System.Threading.ApartmentState.STA)
                            thread.Start()

                        ' Removals write to the database at once through RemoveImpression. The
                        ' extra-table buttons below only change the grid until OK is pressed.
                        Case "bDelMenu"
                            RemoveImpression(pFormUID, enTypeImpression.enMenu)

                        Case "bDelDos"
                            RemoveImpression(pFormUID, enTypeImpression.enDossier)

                        Case "bAddTab"
                            Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("ZeTbSup").Specific
                            ' The new row starts empty, and SaveTablesSup skips any row whose
                            ' Table value is still empty.
                            oGrid.DataTable.Rows.Add()

                        Case "bDelTab"
                            Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("ZeTbSup").Specific
                            If oGrid.Rows.SelectedRows.Count > 0 Then
                                ' Only the first selected row, converted to its DataTable index,
                                ' is removed.
                                Dim line As Integer = oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))
                                oGrid.DataTable.Rows.Remove(line)
                            End If

                        Case "bInitSQL"
                            ' The SQL procedures are reinstalled only when the user picks the
                            ' first button, Oui, for which MessageBox returns 1.
                            If SBOapp.MessageBox("Confirmez-vous la ré-installation des procédures et fonctions SQL ? ", 1, "Oui", "Non") = 1 Then
                                SQLInstall(True)
                                SBOTools.SetStatusBarMessage("SD-One : Procédures SQL ré-installées", SAPbouiCOM.BoMessageTime.bmt_Medium, False)

                            End If


                    End Select

            End Select

        Catch ex As Exception
            ' The form is unfrozen here because a folder click can throw between Freeze(True) and
            ' Freeze(False).
            SBOforms.Item(pFormUID).Freeze(False)

            LogError("frmParamGeneraux.itemEvent", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Update de des paramètres d'utilisation
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub UpdateParams(ByVal pFormUID)

        Try

            ' The transaction covers the settings update and both grid saves, so a False from
            ' either save rolls all three back.
            SBOTools.StartTransaction()

            ' An empty or 0 level count is written back as 1 before saving, so that value is what
            ' gets stored and parsed below.
            If SBOforms.Item(pFormUID).Items.Item("tNbNiv").Specific.String = "" _
            Or SBOforms.Item(pFormUID).Items.Item("tNbNiv").Specific.String = "0" Then
                SBOforms.Item(pFormUID).Items.Item("tNbNiv").Specific.String = "1"
            End If

            clsParamGeneraux.UpdateWithFormData(pFormUID)

            ' Because of OrElse, SaveTablesSup is not called when SaveImpressions fails.
            If Not SaveImpressions(pFormUID) OrElse
            Not SaveTablesSup(pFormUID) Then
                If SBOTools.InTransaction Then
                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                End If
                Exit Sub
            End If

            SBOTools.EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

            ' Restart prompts: when RechercheActivated is False, turning RechAv on needs a
            ' restart; when it is True, only raising tNbNiv above SearchLevel does. Example:
            ' SearchLevel 2 with tNbNiv 3 prompts, tNbNiv 1 does not.
            If Not RechercheActivated Then
                If SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("RechAv").ValueEx = "Y" Then
                    SBOapp.MessageBox("Veuillez relancer SD-One pour qu'il se ré-initialise suivant ces nouvelles options.")
                End If
            ElseIf Integer.Parse(SBOforms.Item(pFormUID).Items.Item("tNbNiv").Specific.String) > SearchLevel Then
                SBOapp.MessageBox("Veuillez relancer SD-One pour qu'il se ré-initialise suivant ces nouvelles options.")
            End If

            SBOapp.MessageBox("Veuillez relancer SD-One si les paramètres d'impression ou de tables supplémentaires ont été modifiés")


            ' The reload shows the renumbered report codes written by SaveImpressions and the
            ' saved extra tables.
            LoadSelect(pFormUID)
        Catch ex As Exception
            ' An exception rolls back any open transaction, so a partial write of settings or
            ' grids is not kept.
            If SBOTools.InTransaction Then
                SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If
            LogError("frmParamGeneraux.UpdateParams", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Chargement des paramétres de rapports d'impressions
    ''' </summary>
    ''' <param name="pformUID"></param>
    ''' <remarks></remarks>
    Public Shared Sub LoadImpressions(pformUID As String)

        Try

            Dim D As Date = Now
            Dim sSQL As String
            ' The column aliases double as grid column keys. SaveImpressions, AddImpression and
            ' RemoveImpression read cells by these names, so renaming an alias breaks them.
            sSQL = "SELECT ""Code"", ""U_RptFile"" AS ""Fichier Modèle"", ""U_MenuName"" AS ""Nom Menu"", ""U_ParamFile"" AS ""Fichier Paramètres"", ""U_Ordre"" AS ""Ordre"", ""U_Active"" AS ""Actif"", ""U_UseActiveX"" AS ""Mode param. Crystal"" FROM ""@IXVINOR_SD_IMPR"" WHERE ""U_IsMenu"" = 'Y'"
            ' With no report folder set, AND 1 = 2 returns no rows but keeps the columns, so the
            ' column setup below still finds every column.
            If SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CheminRpt").ValueEx = "" Then
                sSQL &= " AND 1 = 2 "
            End If
            sSQL &= " ORDER BY ""U_Ordre"""
            Dim oGrid As Grid = SBOforms.Item(pformUID).Items.Item("ZeGridMenu").Specific
            oGrid.DataTable.Clear()
            oGrid.DataTable.ExecuteQuery(sSQL)

            oGrid.Columns.Item("Code").Visible = False
            oGrid.Columns.Item("Fichier Modèle").Editable = False
            oGrid.Columns.Item("Fichier Paramètres").Editable = False
            oGrid.Columns.Item("Actif").Type = BoGridColumnType.gct_CheckBox
            oGrid.Columns.Item("Mode param. Crystal").Type = BoGridColumnType.gct_CheckBox

            ' Report rows (U_IsMenu 'N') carry a form type and have no parameter-file column.
            sSQL = "SELECT ""Code"", ""U_RptFile"" AS ""Fichier Modèle"", ""U_FormType"" AS ""Type Formulaire"", ""U_MenuName"" AS ""Nom Impression"", ""U_Active"" AS ""Actif"", ""U_UseActiveX"" AS ""Mode param. Crystal"" FROM ""@IXVINOR_SD_IMPR"" WHERE ""U_IsMenu"" = 'N'"
            If SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CheminRpt").ValueEx = "" Then
                sSQL &= " AND 1 = 2 "
            End If
            oGrid = SBOforms.Item(pformUID).Items.Item("ZeGridDos").Specific
            oGrid.DataTable.Clear()
            oGrid.DataTable.ExecuteQuery(sSQL & " ORDER BY ""U_Ordre""")

            oGrid.Columns.Item("Code").Visible = False
            oGrid.Columns.Item("Fichier Modèle").Editable = False
            oGrid.Columns.Item("Actif").Type = BoGridColumnType.gct_CheckBox
            oGrid.Columns.Item("Mode param. Crystal").Type = BoGridColumnType.gct_CheckBox
            oGrid.AutoResizeColumns()

            ' The grids and report buttons are enabled only when a report folder is set, since
            ' adding and removing copy or delete template files in that folder.
            If SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CheminRpt").ValueEx <> "" Then
                SBOforms.Item(pformUID).Items.Item("ZeGridDos").Enabled = True
                SBOforms.Item(pformUID).Items.Item("ZeGridMenu").Enabled = True
                SBOforms.Item(pformUID).Items.Item("bAddMenu").Enabled = True
                SBOforms.Item(pformUID).Items.Item("bDelMenu").Enabled = True
                SBOforms.Item(pformUID).Items.Item("bParam").Enabled = True
                SBOforms.Item(pformUID).Items.Item("bAddDoss").Enabled = True
                SBOforms.Item(pformUID).Items.Item("bDelDos").Enabled = True
            Else
                SBOforms.Item(pformUID).Items.Item("ZeGridDos").Enabled = False
                SBOforms.Item(pformUID).Items.Item("ZeGridMenu").Enabled = False
                SBOforms.Item(pformUID).Items.Item("bAddMenu").Enabled = False
                SBOforms.Item(pformUID).Items.Item("bDelMenu").Enabled = False
                SBOforms.Item(pformUID).Items.Item("bParam").Enabled = False
                SBOforms.Item(pformUID).Items.Item("bAddDoss").Enabled = False
                SBOforms.Item(pformUID).Items.Item("bDelDos").Enabled = False

            End If

        Catch ex As Exception
            LogError("frmParamGeneraux.LoadImpressions", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Enregistrement des paramètres d'impressions
    ''' </summary>
    ''' <param name="pformUID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SaveImpressions(pformUID As String) As Boolean

        Try

            Dim D As Date = Now
            Dim I As Integer = 0
            Dim Catalogue As SAPbobsCOM.UserTable
            Dim Tables As SAPbobsCOM.UserTables
            Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim oGrid As Grid = SBOforms.Item(pformUID).Items.Item("ZeGridMenu").Specific


            ' A successful standard import takes the place of the save: the grids are not written,
            ' and True is returned so the caller commits.
            If ImportStandartRpt() Then
                SBOapp.MessageBox("Les paramétres standards d'impressions ont été importés")
                Return True
            Else
                ' The table is emptied and rebuilt from both grids. Callers run this inside a
                ' transaction, so a False return lets them roll back to the old rows.
                oRs.DoQuery("DELETE FROM ""@IXVINOR_SD_IMPR""")
                For r As Integer = 0 To oGrid.DataTable.Rows.Count - 1
                    ' Rows with no template file are dropped without error.
                    If oGrid.DataTable.GetValue("Fichier Modèle", r).ToString <> "" Then

                        ' The duplicate check sees only rows already reinserted in this call. A
                        ' menu name used twice, or an empty name, stops the save and selects the
                        ' offending row.
                        oRs.DoQuery("SELECT * FROM ""@IXVINOR_SD_IMPR"" WHERE ""U_MenuName"" = '" & StrClean(oGrid.DataTable.GetValue("Nom Menu", r).ToString, False) & "' AND ""U_IsMenu"" = 'Y'")

                        If oRs.EoF AndAlso oGrid.DataTable.GetValue("Nom Menu", r).ToString <> "" Then
                            Tables = SBOcomp.UserTables
                            Catalogue = Tables.Item("IXVINOR_SD_IMPR")

                            Catalogue.Code = CStr(I)
                            Catalogue.Name = CStr(I)
                            Catalogue.UserFields.Fields.Item("U_RptFile").Value = oGrid.DataTable.GetValue("Fichier Modèle", r).ToString
                            Catalogue.UserFields.Fields.Item("U_ParamFile").Value = oGrid.DataTable.GetValue("Fichier Paramètres", r).ToString
                            Catalogue.UserFields.Fields.Item("U_FormType").Value = ""
                            Catalogue.UserFields.Fields.Item("U_MenuName").Value = oGrid.DataTable.GetValue("Nom Menu", r).ToString
                            Catalogue.UserFields.Fields.Item("U_IsMenu").Value = "Y"
                            Catalogue.UserFields.Fields.Item("U_Ordre").Value = oGrid.DataTable.GetValue("Ordre", r).ToString
                            Catalogue.UserFields.Fields.Item("U_Active").Value = oGrid.DataTable.GetValue("Actif", r).ToString
                            Catalogue.UserFields.Fields.Item("U_UseActiveX").Value = oGrid.DataTable.GetValue("Mode param. Crystal", r).ToString()

                            If Catalogue.Add() <> 0 Then
                                SBOapp.SetStatusBarMessage("frmParamGeneraux.SaveImpressions : " & SBOcomp.GetLastErrorDescription(), BoMessageTime.bmt_Short, True)
                                Return False
                            Else
                                I += 1
                            End If
                        Else
                            SBOapp.SetStatusBarMessage("Impossible d'enregistrer les paramètres d'impression.", , True)
                            oGrid.Rows.SelectedRows.Clear()
                            oGrid.Rows.SelectedRows.Add(r)
                            Return False
                        End If

                    End If
                Next

                ' Report rows need a non-empty name and form type. Their duplicate check is
                ' limited to U_IsMenu 'N', so a report may share a menu's name.
                oGrid = SBOforms.Item(pformUID).Items.Item("ZeGridDos").Specific
                For r As Integer = 0 To oGrid.DataTable.Rows.Count - 1
                    If oGrid.DataTable.GetValue("Fichier Modèle", r).ToString <> "" Then

                        oRs.DoQuery("SELECT * FROM ""@IXVINOR_SD_IMPR"" WHERE ""U_MenuName"" = '" & StrClean(oGrid.DataTable.GetValue("Nom Impression", r).ToString, False) & "' AND ""U_IsMenu"" = 'N'")

                        If oRs.EoF AndAlso oGrid.DataTable.GetValue("Nom Impression", r).ToString <> "" AndAlso
                        oGrid.DataTable.GetValue("Type Formulaire", r).ToString <> "" Then
                            Tables = SBOcomp.UserTables
                            Catalogue = Tables.Item("IXVINOR_SD_IMPR")

                            Catalogue.Code = CStr(I)
                            Catalogue.Name = CStr(I)
                            Catalogue.UserFields.Fields.Item("U_RptFile").Value = oGrid.DataTable.GetValue("Fichier Modèle", r).ToString
                            Catalogue.UserFields.Fields.Item("U_ParamFile").Value = ""
                            Catalogue.UserFields.Fields.Item("U_MenuName").Value = oGrid.DataTable.GetValue("Nom Impression", r).ToString
                            Catalogue.UserFields.Fields.Item("U_FormType").Value = oGrid.DataTable.GetValue("Type Formulaire", r).ToString
                            Catalogue.UserFields.Fields.Item("U_IsMenu").Value = "N"
                            Catalogue.UserFields.Fields.Item("U_Active").Value = oGrid.DataTable.GetValue("Actif", r).ToString
                            Catalogue.UserFields.Fields.Item("U_UseActiveX").Value = oGrid.DataTable.GetValue("Mode param. Crystal", r).ToString()

                            If Catalogue.Add() <> 0 Then
                                SBOapp.SetStatusBarMessage("frmParamGeneraux.SaveImpressions : " & SBOcomp.GetLastErrorDescription(), BoMessageTime.bmt_Short, True)
                                Return False
                            Else
                                I += 1
                            End If
                        Else
                            oGrid.Rows.SelectedRows.Clear()
                            oGrid.Rows.SelectedRows.Add(r)
                            SBOapp.SetStatusBarMessage("Impossible d'enregistrer les paramètres d'impression.", , True)
                            Return False
                        End If

                    End If
                Next
                Return True
            End If


        Catch ex As Exception
            LogError("frmParamGeneraux.LoadImpressions", ex)
        End Try

    End Function

    ''' <summary>
    ''' Ajout d'une impression pas le menu
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AddImpression()
        ' Declared outside the Try so it can be released after the catch.
        Dim RecordSet As SAPbobsCOM.Recordset = Nothing

        Try


            Dim d As Date = Now
            Dim FileDialog As OpenFileDialog
            Dim Chemin As String
            Dim NomFichier As String
            ' Message window prompting for a report file; it is shown before the file dialog and
            ' closed at the end.
            Dim bulle As frmMessageBulle = New frmMessageBulle
            Dim UserTable As SAPbobsCOM.UserTable
            Dim lFormUID As String
            lFormUID = FormUID
            RecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            UserTable = SBOcomp.UserTables.Item("IXVINOR_SD_IMPR")

            bulle.frmMessageBulle_Load(Nothing, Nothing)


            bulle.OpaciteNominale = 128
            bulle.SetOpacite(0)
            ' The window is placed 100 pixels above the bottom of the primary screen's working
            ' area and 200 pixels left of centre; BackGround_Move is given the centred position.
            bulle.Top = Screen.PrimaryScreen.WorkingArea.Height - bulle.Height - 100
            bulle.Left = (Screen.PrimaryScreen.WorkingArea.Width - bulle.Width) / 2 - 200
            bulle.SetInfos("Veuillez sélectionner un fichier de rapport")
            bulle.BackGround_Move((Screen.PrimaryScreen.WorkingArea.Width - bulle.Width) / 2, Screen.PrimaryScreen.WorkingArea.Height - bulle.Height - 100, 3)
            bulle.GoUp()
            bulle.TopMost = True
            bulle.Show()

            ' Messages are pumped for about 91 × 10 ms on this thread before the blocking file
            ' dialog opens.
            For i As Integer = 0 To 90
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(10)
            Next

            '--> Window de rechercher un fichier.
            FileDialog = New OpenFileDialog()
            FileDialog.Title = "Sélection de l'Etat"
            ' The dialog starts in the folder saved under SD-One/Config/RepertoireEtat, or in the
            ' application folder when none is saved.
            FileDialog.InitialDirectory = CStr(LocalGetSetting("SD-One", "Config", "RepertoireEtat", System.Windows.Forms.Application.StartupPath))
            FileDialog.AutoUpgradeEnabled = False
            ' A .txt parameter file is asked for when a row is being parameterised, otherwise a
            ' Crystal .rpt template.
            If ParamsForCode IsNot Nothing AndAlso ParamsForCode <> "" Then
                FileDialog.Filter = "Fichier Texte (*.txt)|*.txt"
            Else
                FileDialog.Filter = "Rapports Crystal (*.rpt)|*.rpt"
            End If

            If FileDialog.ShowDialog() = DialogResult.OK Then
                Chemin = FileDialog.FileName
                ' The chosen file's folder is stored for the next dialog: for C:\Etats\Facture.rpt
                ' it stores C:\Etats.
                LocalSaveSetting("SD-One", "Config", "RepertoireEtat", Chemin.Substring(0, Chemin.LastIndexOf("\")))
            Else
                Exit Sub

            End If

            FileDialog.Dispose()

            ' Grid edits are written first because this save rewrites the table (in a transaction,
            ' so a refused grid leaves the rows as they were). The new row's
            ' code is then computed from the saved rows.
            ' The save renumbers the rows (menu rows first, in grid order): the row's code after it.
            If ParamsForCode IsNot Nothing AndAlso ParamsForCode <> "" Then
                ' Example: grid codes 5, 2 and 7, where only the first row lacks a template.
                ' Looking for 7 leaves n = 1, since only code 2 before it will be saved, so
                ' ParamsForCode becomes 1.
                Dim g As Grid = SBOforms.Item(lFormUID).Items.Item("ZeGridMenu").Specific, n As Integer = 0
                For r As Integer = 0 To g.DataTable.Rows.Count - 1
                    If g.DataTable.GetValue("Code", r).ToString = ParamsForCode Then ParamsForCode = n.ToString : Exit For
                    If g.DataTable.GetValue("Fichier Modèle", r).ToString <> "" Then n += 1
                Next
            End If
            SBOTools.StartTransaction()
            Dim saved As Boolean = SaveImpressions(lFormUID)
            SBOTools.EndTransaction(If(saved, BoWfTransOpt.wf_Commit, BoWfTransOpt.wf_RollBack))
            ' Nothing below runs when the save returns False, so no file is copied and no row is
            ' added or changed.
            If saved Then

                ' The file name is the part after the last backslash: C:\Etats\Facture.rpt gives
                ' Facture.rpt.
                NomFichier = Chemin.Substring((Chemin.LastIndexOf("\")) + 1, Chemin.Length - (Chemin.LastIndexOf("\") + 1))
                Dim cCheminParam As String = clsParamGeneraux.CheminRPT

                If cCheminParam <> "" Then

                    ' A file with the same name already in the report folder is kept, not
                    ' overwritten, and the row then points at that existing file.
                    If Not IO.File.Exists(cCheminParam & "\" & NomFichier) Then
                        IO.File.Copy(Chemin, cCheminParam & "\" & NomFichier, True)
                    End If

                    If ParamsForCode IsNot Nothing AndAlso ParamsForCode <> "" Then
                        ' GetByKey uses the renumbered code; a miss shows the "Etat introuvable"
                        ' message.
                        If UserTable.GetByKey(ParamsForCode) Then
                            UserTable.UserFields.Fields.Item("U_ParamFile").Value = NomFichier
                            If UserTable.Update() <> 0 Then
                                SBOapp.MessageBox("Impossible de paramétrer l'état. " & SBOcomp.GetLastErrorDescription())
                            Else
                                LoadImpressions(lFormUID)
                            End If
                        Else
                            SBOapp.MessageBox("Impossible de paramétrer l'état. Etat introuvable")
                        End If
                    Else


                        ' The new code is the highest numeric Code plus 1, and menu rows get the
                        ' highest U_Ordre plus 1. Example: with codes 0-4 and orders up to 3, the
                        ' row gets code 5 and order 4.
                        RecordSet.DoQuery("SELECT MAX(CAST(""Code"" AS INTEGER)), MAX(""U_Ordre"") FROM ""@IXVINOR_SD_IMPR""")

                        If RecordSet.EoF Then
                            UserTable.Code = "0"
                        Else
                            UserTable.Code = (RecordSet.Fields.Item(0).Value + 1).ToString
                        End If
                        UserTable.Name = UserTable.Code
                        UserTable.UserFields.Fields.Item("U_RptFile").Value = NomFichier
                        UserTable.UserFields.Fields.Item("U_FormType").Value = ""
                        UserTable.UserFields.Fields.Item("U_ParamFile").Value = ""
                        ' Menu name and form type start empty and are filled in the grid. Until
                        ' then the next save rejects the row.
                        UserTable.UserFields.Fields.Item("U_MenuName").Value = ""
                        If TypeImpression = enTypeImpression.enDossier Then
                            UserTable.UserFields.Fields.Item("U_IsMenu").Value = "N"
                        Else
                            UserTable.UserFields.Fields.Item("U_Ordre").Value = RecordSet.Fields.Item(1).Value + 1
                            UserTable.UserFields.Fields.Item("U_IsMenu").Value = "Y"
                        End If

                        If UserTable.Add() <> 0 Then
                            SBOapp.MessageBox("Impossible de créer l'enregistrement. " & SBOcomp.GetLastErrorDescription())
                        Else
                            LoadImpressions(lFormUID)
                        End If

                    End If


                End If
            End If

            ' The window is moved past the right edge, messages are pumped for about 21 × 10 ms,
            ' and then it is closed.
            bulle.BackGround_Move(Screen.PrimaryScreen.WorkingArea.Width + 5, Screen.PrimaryScreen.WorkingArea.Height - bulle.Height - 100, 3)
            bulle.GoAway()

            For I As Integer = 0 To 20
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(10)
            Next

            bulle.Close()


        Catch ex As Exception
            LogError("frmParamGeneraux.AddImpressions", ex)
        End Try

        ' The COM recordset is released after the Try, including after a logged exception.
        System.Runtime.InteropServices.Marshal.ReleaseComObject(RecordSet)
    End Sub

    ''' <summary>
    ''' Suppression d'un paramétre de priss en compte d'impression
    ''' </summary>
    ''' <param name="pFormUID"></param>
    ''' <param name="type"></param>
    ''' <remarks></remarks>
    Private Shared Sub RemoveImpression(pFormUID As String, type As enTypeImpression)

        Try

            Dim fichierComplet As String

            Dim D As Date = Now
            Dim oGrid As SAPbouiCOM.Grid
            ' The grid follows the button: enDossier uses ZeGridDos and enMenu uses ZeGridMenu.
            If type = enTypeImpression.enDossier Then
                oGrid = SBOforms.Item(pFormUID).Items.Item("ZeGridDos").Specific
            Else
                oGrid = SBOforms.Item(pFormUID).Items.Item("ZeGridMenu").Specific
            End If

            ' With no selection nothing happens, not even a reload.
            If oGrid.Rows.SelectedRows.Count = 0 Then Exit Sub
            Dim Row = oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder))
            Dim Code As String = oGrid.DataTable.GetValue("Code", Row)
            Dim UserTable = SBOcomp.UserTables.Item("IXVINOR_SD_IMPR")

            ' The row is removed from the user table at once, outside any transaction. The
            ' template file is deleted from the report folder only after Remove succeeds, and the
            ' parameter file is left in place.
            If UserTable.GetByKey(Code) Then

                Dim repParam As String = clsParamGeneraux.CheminRPT


                ' When no report folder is set, nothing is removed.
                If repParam <> "" Then
                    fichierComplet = repParam & "/" & UserTable.UserFields.Fields.Item("U_RptFile").Value.ToString

                    If UserTable.Remove() <> 0 Then
                        SBOapp.MessageBox("Impossible de supprimer l'impression sélectionnée : " & SBOcomp.GetLastErrorDescription())
                    Else
                        If IO.File.Exists(fichierComplet) Then
                            IO.File.Delete(fichierComplet)

                        End If
                    End If


                End If

            End If
            ' The reload runs whenever a row was selected, and it also drops unsaved edits in both
            ' report grids.
            LoadImpressions(pFormUID)

        Catch ex As Exception
            LogError("frmParamGeneraux.RemoveImpression", ex)
        End Try
    End Sub

    ''' <summary>
    '''  Import des rapports standards
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ImportStandartRpt() As Boolean

        Try

            Dim RecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)


            Dim pCheminRPT As String = clsParamGeneraux.CheminRPT

            ' Returns False, importing nothing, when no folder is set, when the folder does not
            ' exist, or when the 2_0_0_0.ver marker is present; SaveImpressions then saves the
            ' grids normally.
            If pCheminRPT = "" Then Return False
            If Not IO.Directory.Exists(pCheminRPT) Then Return False
            If IO.File.Exists(pCheminRPT & "/2_0_0_0.ver") Then Return False

            Dim sRepertoire = pCheminRPT & "/"

            SBOapp.SetStatusBarMessage("Installation des rapports standards...", SAPbouiCOM.BoMessageTime.bmt_Long, False)

            Dim REP_Dir As String()
            REP_Dir = IO.Directory.GetDirectories(sRepertoire)

            Dim REP_Fic As String()
            ' Files are listed before the backup folder and the marker are created.
            REP_Fic = IO.Directory.GetFiles(sRepertoire)

            ' An earlier backup folder is renamed to the first free numbered name. Example: with
            ' SaveReports_2_0_0_0 and SaveReports_2_0_0_0_1 present, the old folder becomes
            ' SaveReports_2_0_0_0_2.
            Dim REP_All_Dir = sRepertoire & "SaveReports_2_0_0_0/"
            If IO.Directory.Exists(REP_All_Dir) Then
                Dim i = 1
                Dim REP_All_Dir_Bak As String

                While IO.Directory.Exists(REP_All_Dir.Replace("2_0_0_0", "2_0_0_0_" & i.ToString))
                    i = i + 1
                End While
                REP_All_Dir_Bak = REP_All_Dir.Replace("2_0_0_0", "2_0_0_0_" & i.ToString)
                IO.Directory.Move(REP_All_Dir, REP_All_Dir_Bak)

            End If
            ' Directories are listed again after the rename, so the renamed backup is also moved
            ' into the new one; the new backup folder itself is skipped by name.
            REP_Dir = IO.Directory.GetDirectories(sRepertoire)
            Dim REP_All As IO.DirectoryInfo = IO.Directory.CreateDirectory(REP_All_Dir)


            For I As Integer = 0 To REP_Dir.Length - 1
                Dim REP_All_tmp As IO.DirectoryInfo = New IO.DirectoryInfo(REP_Dir(I))
                If REP_All_tmp.Name <> REP_All.Name Then
                    IO.Directory.Move(REP_Dir(I), REP_All_Dir & REP_Dir(I).Substring(REP_Dir(I).LastIndexOf("/") + 1))
                End If
            Next

            For I As Integer = 0 To REP_Fic.Length - 1
                IO.File.Move(REP_Fic(I), REP_All_Dir & REP_Fic(I).Substring(REP_Fic(I).LastIndexOf("/") + 1))
            Next

            'Generation du fichier de version
            IO.File.Create(sRepertoire & "2_0_0_0.ver").Close()

            Dim Shell As New Shell32.ShellClass()

            ' The HANA archive is used when IsB1HVersion is True. It is extracted into the report
            ' folder, with backslash paths and no trailing separator.
            Dim cStdReports As String = "StdReports.zip"
            If SBOTools.IsB1HVersion Then
                cStdReports = "StdReports_HANA.zip"
            End If
            Try
                IXVINOR_ZIP.IXVINOR_ZIP.UnZip((System.Windows.Forms.Application.StartupPath & "\" & cStdReports).Replace("/", "\"), sRepertoire.Replace("/", "\").TrimEnd("\"c), False)
            Catch ex As Exception
                IXVINOR_ZIP.IXVINOR_ZIP.MoteurZIP = IXVINOR_ZIP.IXVINOR_ZIP.en_MoteurZIP.AutomationZIP
                IXVINOR_ZIP.IXVINOR_ZIP.UnZip((System.Windows.Forms.Application.StartupPath & "\" & cStdReports).Replace("/", "\"), sRepertoire.Replace("/", "\").TrimEnd("\"c), False)

            End Try


            Dim reader As IO.StreamReader
            ' The script is the HANA one, else the 8.81 one for version 881000 and above, else the
            ' base one. Each line runs as a separate statement, so a statement cannot span lines.
            If SBOTools.IsB1HVersion Then
                reader = New IO.StreamReader(sRepertoire & "/AutoParamHANA.sql", System.Text.Encoding.UTF8)
            ElseIf SBOcomp.Version >= 881000 Then
                reader = New IO.StreamReader(sRepertoire & "/AutoParam8_81.sql", System.Text.Encoding.UTF8)
            Else
                reader = New IO.StreamReader(sRepertoire & "/AutoParam.sql", System.Text.Encoding.UTF8)
            End If

            While Not reader.EndOfStream
                RecordSet.DoQuery(reader.ReadLine())
            End While
            reader.Close()

            ' All three scripts are deleted, whichever one was run.
            IO.File.Delete(sRepertoire & "/AutoParam.sql")
            IO.File.Delete(sRepertoire & "/AutoParam8_81.sql")
            IO.File.Delete(sRepertoire & "/AutoParamHANA.sql")

            SBOapp.SetStatusBarMessage("Installation des rapports standards terminée", , False)
            Return True

        Catch ex As Exception
            LogError("frmParamGeneraux.ImportStandartRpt", ex)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Chargement des paramétres de table supplémentaires
    ''' </summary>
    ''' <param name="pformUID"></param>
    ''' <remarks></remarks>
    Public Shared Sub LoadTablesSup(pformUID As String)

        Try

            Dim D As Date = Now
            ' clsParamTab fills the grid; the Code column is then hidden and Visible is shown as a
            ' checkbox.
            Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(pformUID).Items.Item("ZeTbSup").Specific
            clsParamTab.TablesToGridSAP(oGrid)
            oGrid.Columns.Item("Code").Visible = False
            oGrid.Columns.Item("Visible").Type = BoGridColumnType.gct_CheckBox

        Catch ex As Exception
            LogError("frmParamGeneraux.LoadTablesSup", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sauvegarde des tables supplémentaires
    ''' </summary>
    ''' <param name="pformUID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SaveTablesSup(pformUID As String) As Boolean

        Try

            Dim D As Date = Now
            Dim I As Integer = 0
            Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(pformUID).Items.Item("ZeTbSup").Specific
            Dim paramTable As clsParamTab

            ' Every stored row is deleted, then filled grid rows are saved with codes renumbered
            ' from 0 and zero-padded to 8 digits: the third saved row gets 00000002. Rows with an
            ' empty Table use no number.
            clsParamTab.DeleteAll()

            For r As Integer = 0 To oGrid.DataTable.Rows.Count - 1
                If oGrid.DataTable.GetValue("Table", r).ToString <> "" Then

                    ' Visible is stored as True only when the cell holds Y.
                    paramTable = New clsParamTab(I.ToString.PadLeft(8, "0"c), oGrid.DataTable.GetValue("Table", r), oGrid.DataTable.GetValue("Menu affiché", r), oGrid.DataTable.GetValue("Visible", r) = "Y")
                    paramTable.Save()
                    I += 1

                End If
            Next

            ' After an exception the function ends without a Return, so it yields False, and
            ' UpdateParams rolls back.
            Return True

        Catch ex As Exception
            LogError("frmParamGeneraux.SaveTablesSup", ex)
        End Try

    End Function

End Class
