' LoadInThread builds and opens one case form from the FicheDossier.srf definition. The XML has
' its data source sizes changed, then waits for any modal message to close, and is added with the
' application's event filter cleared. The form is registered in ColForms, its grids are bound and
' saved settings are applied. Item behaviour is set for each form mode, saved filter choices are
' restored and per-form menus are added. Finally a given case is loaded or fields are filled from
' docEntryCommande. The form stays frozen between LoadZUDossier and LoadDossier, and the entry
' filter is restored afterwards on both the normal and the caught-error path.
Imports System.Xml
Imports SAPbouiCOM
Imports IXVINOR_SBOClass
Imports IXVINOR_Waiter
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.Statics
Imports IXVINOR_ClassLib.clsParams
Imports IXVINOR_ClassLib.Enumerations
Imports IXVINOR_ClassLib.Objets
Partial Public Class frmDossier
    Public Sub LoadInThread()
        'Variables locales
        Dim SourceXml As New XmlDocument
        ' Captures the filter in effect at entry so it can be put back once loading is over; it is
        ' only changed later, at SetFilter(Nothing).
        Dim OldFilt = SBOapp.GetFilter
        Dim myWaiter As clsWaiter = Nothing

        Try
            ' The id takes the counter before it is incremented, so every call gets a distinct id:
            ' with a counter of 3 the form is "IXVINOR_Dos3" and the counter becomes 4. The menus
            ' below strip the "IXVINOR_Dos" prefix to get that number, so the prefix must stay the
            ' same in both places.
            FormUid = "IXVINOR_Dos" & IXVINOR_Dossiers.ToString
            IXVINOR_Dossiers = IXVINOR_Dossiers + 1

            ' The SRF is parsed into an XmlDocument so it can be edited before the form exists;
            ' the edits below only take effect because the XML is copied into the creation params
            ' afterwards.
            SourceXml = SBOtools.LoadAndCleanSRF(AppPath & "FicheDossier.srf")
            Dim rcff As String

            ' Each user data source keeps the size written in the file unless its uid is matched
            ' here, so these fields follow the configured lengths. If the path or a "uid"
            ' attribute is absent, the exception falls to the outer Catch and no form is created.
            For Each node As XmlNode In SourceXml.SelectSingleNode("/Application/forms/action/form/datasources/userdatasources/action").ChildNodes
                rcff = node.Attributes("uid").Value
                If rcff = "CodeDos" Then
                    node.Attributes("size").Value = SizeOfCodeTU
                ElseIf rcff = "TypeDoss" Then
                    node.Attributes("size").Value = SizeOfCodeTU
                ElseIf rcff = "CodeCli" Then
                    node.Attributes("size").Value = SizeOfCardCode
                ElseIf rcff = "CodeAdr" Then
                    node.Attributes("size").Value = SizeOfAdresse
                ElseIf rcff = "Projet" Then
                    node.Attributes("size").Value = SizeOfProject
                ElseIf rcff = "Status" Then
                    ' Status is sized two characters beyond the case code: with a SizeOfCodeTU of
                    ' 20 it gets 22.
                    node.Attributes("size").Value = SizeOfCodeTU + 2
                End If
            Next

            Dim fcp As FormCreationParams = CType(SBOapp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_FormCreationParams), SAPbouiCOM.FormCreationParams)
            ' InnerXml is read here, after the size loop, so the creation params carry the edited
            ' sizes.
            fcp.XmlData = SourceXml.InnerXml
            ' The same id is used at ColForms.Add and SBOforms.Item, so the form can be found
            ' again right after AddEx.
            fcp.UniqueID = FormUid


            Dim i As Integer
            myWaiter = New clsWaiter
            ' The waiter stays open until the success path or the Catch closes it, and it is
            ' reused below for a second message in creation mode.
            myWaiter.Show("Traitement en cours..." & Chr(13) & Chr(10) & "Merci de bien vouloir patienter...", "CC")

            ' Polls the active form up to 20 times at 500 ms, about 10 seconds at most, and stops
            ' as soon as it is not modal.
            For i = 0 To 19
                If SBOtools.SboActiveForm.Modal = False Then
                    Exit For
                End If
                System.Threading.Thread.Sleep(500)
            Next

            ' Still modal after the wait: the form is not created and the method leaves before the
            ' filter has been touched. The id number taken above is already used up.
            If SBOtools.SboActiveForm.Modal = True Then
                SBOtools.SetStatusBarMessage("Message système actif, impossible de charger la fenêtre", BoMessageTime.bmt_Medium, True)
                myWaiter.Close()
                Exit Sub
            End If

            SBOapp.SetFilter(Nothing)
            ' AddEx runs while the filter is cleared; OldFilt is restored after the Try block.
            SBOapp.Forms.AddEx(fcp)

            ' Registers this instance under its form id in ColForms before any item is read from
            ' the form.
            ColForms.Add(FormUid, Me)
            SboForm = SBOforms.Item(FormUid)
            SboFormItems = SboForm.Items
            SboUserDataSources = SboForm.DataSources.UserDataSources

            ' Item uids must match the SRF; note that ZeGridTache is bound to the item
            ' "ZeGridSui".
            ZeGridMarge = CType(SboFormItems.Item("ZeGridMarg").Specific, SAPbouiCOM.Grid)
            ZeGridDoc = CType(SboFormItems.Item("ZeGridDoc").Specific, SAPbouiCOM.Grid)
            ZeGridFrais = DirectCast(SboFormItems.Item("ZeGridFrai").Specific, SAPbouiCOM.Grid)
            ZeGridTemp = DirectCast(SboFormItems.Item("ZeGridTemp").Specific, SAPbouiCOM.Grid)
            ZeGridTache = DirectCast(SboFormItems.Item("ZeGridSui").Specific, SAPbouiCOM.Grid)
            Dim StartDossier = Now

            'Chargement des Settings Form
            SBOtools.FormLoadSettings("SD-One", FormUid, True, False, "")

            ' ResizeForm runs after the settings load and before the freeze.
            ResizeForm()

            ' Paired with Freeze(False) after the case is loaded, and with the guarded
            ' Freeze(False) in the Catch, so an error does not leave the form frozen.
            SboForm.Freeze(True)
            LoadZUDossier()

            ' The form opens in find mode. F1 and PaneLevel both get DefaultFolder so the selected
            ' folder and the visible pane agree.
            SboForm.Mode = BoFormMode.fm_FIND_MODE
            SboUserDataSources.Item("F1").ValueEx = DefaultFolder
            SboForm.PaneLevel = DefaultFolder
            SboForm.Settings.Enabled = False

            ' Errors from adding the print button are swallowed so the rest of the form still
            ' loads.
            Try
                ClsImpressions.addButtonForPrint(FormUid)
            Catch ex As Exception

            End Try

            loadParams()
            LoadStaticInfos()

            ' The focus is only moved when the new form is the active one.
            If SBOtools.SboActiveForm.UniqueID = FormUid Then
                SboForm.ActiveItem = "tCodeDos"
            End If

            ' These buttons and bDeletePJ start disabled; SousTache starts at "Y".
            SboFormItems.Item("bNewAct").Enabled = False
            SboFormItems.Item("bActCli").Enabled = False
            SboForm.DataSources.UserDataSources.Item("SousTache").ValueEx = "Y"

            SboFormItems.Item("bDeletePJ").Enabled = False

            SboForm.EnableMenu("1291", True) 'Cliquer-Déplacer
            SboForm.EnableMenu("1289", True) 'Cliquer-Déplacer précédent
            SboForm.EnableMenu("1288", True) 'Cliquer-Déplacer suivant
            SboForm.EnableMenu("1290", True) 'Cliquer-Déplacer premier
            With SboFormItems

                ' Switching folders does not move the form to update mode.
                .Item("Fold1").AffectsFormMode = False
                .Item("Fold2").AffectsFormMode = False
                .Item("Fold3").AffectsFormMode = False
                .Item("Fold4").AffectsFormMode = False
                .Item("Fold5").AffectsFormMode = False
                .Item("Fold6").AffectsFormMode = False
                .Item("Fold7").AffectsFormMode = False
                .Item("Fold8").AffectsFormMode = False
                .Item("Fold9").AffectsFormMode = False

                ' Mode -1 applies the rule to every form mode, so these folders, filters and
                ' buttons stay editable in find mode too.
                .Item("Fold1").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("Fold2").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("Fold3").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("Fold4").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("Fold5").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("Fold6").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("Fold7").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("Fold7").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("Fold8").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("Fold9").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("cRetard").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("cSousTache").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("bDevelop").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("bReduire").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("tRechTache").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("chDocAchat").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("chDocVtes").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("chDocStock").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("cTypeDoc").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("tDebDoc").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("tFinDoc").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("cClosedDoc").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("cOpenDoc").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("bActualise").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("bDocMgEnt").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("bActMarg").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("bOpenPJ").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("cDetailDoc").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("cAchSto").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("cActClot").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("cActEnCour").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("cFraisInt").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("176").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("178").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("179").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("180").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("bCalSynt").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("cTyMargDoc").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
                .Item("cRegMethod").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)

                ' Filters, options and computed totals are set False so changing them does not
                ' mark the case as modified. Items holding case data, such as cTypeDoss, the time,
                ' fee and task grids, cContact, tRetenue and tDateRete, are set True so edits
                ' there move the form to update mode.
                .Item("cTmpG1").AffectsFormMode = False
                .Item("cTmpG2").AffectsFormMode = False
                .Item("cTmpG3").AffectsFormMode = False
                .Item("cTyMargDoc").AffectsFormMode = False
                .Item("cRegMethod").AffectsFormMode = False
                .Item("chDocAchat").AffectsFormMode = False
                .Item("chDocVtes").AffectsFormMode = False
                .Item("chDocStock").AffectsFormMode = False
                .Item("cTypeDoc").AffectsFormMode = False
                .Item("cOpenDoc").AffectsFormMode = False
                .Item("cClosedDoc").AffectsFormMode = False
                .Item("cDetailDoc").AffectsFormMode = False
                .Item("cTypeDoss").AffectsFormMode = True
                .Item("tDebDoc").AffectsFormMode = False
                .Item("tFinDoc").AffectsFormMode = False
                .Item("ZeGridTemp").AffectsFormMode = True
                .Item("ZeGridFrai").AffectsFormMode = True
                .Item("ZeGridSui").AffectsFormMode = True
                .Item("ZeGridDoc").AffectsFormMode = False
                .Item("ZeGridPJ").AffectsFormMode = False

                .Item("tFacture").AffectsFormMode = False
                .Item("tFactureC").AffectsFormMode = False
                .Item("tLivraison").AffectsFormMode = False
                .Item("tCommande").AffectsFormMode = False
                .Item("tAcompte").AffectsFormMode = False
                .Item("tAvoir").AffectsFormMode = False
                .Item("tSumVentes").AffectsFormMode = False

                .Item("tPFacture").AffectsFormMode = False
                .Item("tPFactureC").AffectsFormMode = False
                .Item("tPLivraiso").AffectsFormMode = False
                .Item("tPCommande").AffectsFormMode = False
                .Item("tPAcompte").AffectsFormMode = False
                .Item("tPAvoir").AffectsFormMode = False
                .Item("tVteSto").AffectsFormMode = False
                .Item("tFraisInt").AffectsFormMode = False

                .Item("tSumAchat").AffectsFormMode = False
                .Item("tResult").AffectsFormMode = False
                .Item("tActClot").AffectsFormMode = False
                .Item("tActEnCour").AffectsFormMode = False
                .Item("tSumProd").AffectsFormMode = False

                .Item("cContact").AffectsFormMode = True

                .Item("tRetenue").AffectsFormMode = True
                .Item("tDateRete").AffectsFormMode = True

                .Item("cSousTache").AffectsFormMode = False
                .Item("cRetard").AffectsFormMode = False
                .Item("tRechTache").AffectsFormMode = False

                .Item("cFraisInt").AffectsFormMode = True
                .Item("cActClot").AffectsFormMode = True
                .Item("cActEnCour").AffectsFormMode = True

                .Item("cAchSto").AffectsFormMode = True
                .Item("176").AffectsFormMode = False
                .Item("179").AffectsFormMode = False
                .Item("178").AffectsFormMode = False
                .Item("180").AffectsFormMode = False

                'Filtre pour la recherche du partenaire
                Dim oCFLs As SAPbouiCOM.ChooseFromListCollection
                ' Limits the partner choose-from-list to card types C or L.
                oCFLs = SboForm.ChooseFromLists

                Dim oConds As SAPbouiCOM.Conditions
                Dim oCond As SAPbouiCOM.Condition
                oConds = SBOapp.CreateObject(BoCreatableObjectType.cot_Conditions)
                oCond = oConds.Add()
                ' The brackets give ((CardType = 'C') OR (CardType = 'L')): the first condition
                ' opens two and closes one, and the second opens one and closes two.
                oCond.BracketOpenNum = 2
                oCond.Alias = "CardType"
                oCond.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                oCond.CondVal = "C"
                oCond.BracketCloseNum = 1
                oCond.Relationship = BoConditionRelationship.cr_OR  'and by default

                oCond = oConds.Add()
                oCond.BracketOpenNum = 1
                oCond.Alias = "CardType"
                oCond.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                oCond.CondVal = "L"
                oCond.BracketCloseNum = 2


                Dim oCFL As SAPbouiCOM.ChooseFromList
                ' "CFL_Part" must exist in the SRF, or the exception goes to the outer Catch.
                oCFL = oCFLs.Item("CFL_Part")
                oCFL.SetConditions(oConds)

                ' Mode values 0 to 3 are each set one by one. tLibCli and tCodeDos are editable
                ' only for 0, tNewDos for none of them, cProjet for all four, and cService for 0
                ' and 3.
                .Item("tLibCli").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, 2, BoModeVisualBehavior.mvb_False)
                .Item("tLibCli").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, 3, BoModeVisualBehavior.mvb_False)
                .Item("tLibCli").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, 1, BoModeVisualBehavior.mvb_False)
                .Item("tLibCli").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, 0, BoModeVisualBehavior.mvb_True)

                .Item("tCodeDos").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, 2, BoModeVisualBehavior.mvb_False)
                .Item("tCodeDos").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, 3, BoModeVisualBehavior.mvb_False)
                .Item("tCodeDos").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, 1, BoModeVisualBehavior.mvb_False)
                .Item("tCodeDos").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, 0, BoModeVisualBehavior.mvb_True)

                .Item("tNewDos").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, 2, BoModeVisualBehavior.mvb_False)
                .Item("tNewDos").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, 3, BoModeVisualBehavior.mvb_False)
                .Item("tNewDos").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, 1, BoModeVisualBehavior.mvb_False)
                .Item("tNewDos").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, 0, BoModeVisualBehavior.mvb_False)

                .Item("cProjet").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, 2, BoModeVisualBehavior.mvb_True)
                .Item("cProjet").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, 3, BoModeVisualBehavior.mvb_True)
                .Item("cProjet").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, 1, BoModeVisualBehavior.mvb_True)
                .Item("cProjet").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, 0, BoModeVisualBehavior.mvb_True)

                .Item("cService").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, 2, BoModeVisualBehavior.mvb_False)
                .Item("cService").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, 3, BoModeVisualBehavior.mvb_True)
                .Item("cService").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, 1, BoModeVisualBehavior.mvb_False)
                .Item("cService").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, 0, BoModeVisualBehavior.mvb_True)

                ' bAssCreaAc is only shown from pane level 4.
                .Item("bAssCreaAc").FromPane = 4
            End With
            With SboForm.DataSources.UserDataSources
                ' Restores the document filter choices saved under "frmDossier.SavedData". Each
                ' current value goes in as the last argument, which in the GetSetting pattern is
                ' the fallback when nothing is stored.
                .Item("DocOpen").ValueEx = LocalGetSetting("SD-One", "frmDossier.SavedData", "DocOpen", .Item("DocOpen").ValueEx)
                .Item("DocClosed").ValueEx = LocalGetSetting("SD-One", "frmDossier.SavedData", "DocClosed", .Item("DocClosed").ValueEx)
                .Item("DetailDoc").ValueEx = LocalGetSetting("SD-One", "frmDossier.SavedData", "DetailDoc", .Item("DetailDoc").ValueEx)
                .Item("DocAchat").ValueEx = LocalGetSetting("SD-One", "frmDossier.SavedData", "DocAchat", .Item("DocAchat").ValueEx)
                .Item("DocVentes").ValueEx = LocalGetSetting("SD-One", "frmDossier.SavedData", "DocVentes", .Item("DocVentes").ValueEx)
                .Item("DocStock").ValueEx = LocalGetSetting("SD-One", "frmDossier.SavedData", "DocStock", .Item("DocStock").ValueEx)
            End With

            ' One form menu for each row of @IXVINOR_PARAMTAB with U_Visible = 'Y'. If there are no
            ' rows, only the activity details menu is added.
            Dim strSql As String = "Select ""Code"", ""U_Name"" as ""Table"", ""U_DisplayName"" from ""@IXVINOR_PARAMTAB"" where ""U_Visible""='Y'"
            ' The recordset comes from the DI company object, separate from the UI application
            ' used above.
            Dim oRst As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            oRst.DoQuery(strSql)

            ' Each visible parameter table becomes one string menu on this form's own Menu
            ' collection.
            Do Until oRst.EoF

                ' The id carries the form number and the row Code: form "IXVINOR_Dos3" with Code "T1"
                ' gives "IXVINOR_TB-3-T1". This keeps menus of several open case forms apart.
                SBOtools.UI.Menus.Add(SboForm.Menu, "IXVINOR_TB-" + FormUid.Replace("IXVINOR_Dos", "") + "-" + oRst.Fields.Item("Code").Value, oRst.Fields.Item("U_DisplayName").Value, BoMenuType.mt_STRING, 0, True, False, "")
                oRst.MoveNext()
            Loop

            ' Same numbering, with an empty code part: "IXVINOR_DetAct-3-".
            SBOtools.UI.Menus.Add(SboForm.Menu, "IXVINOR_DetAct-" & SboForm.UniqueID.Replace("IXVINOR_Dos", "") & "-", "Détails activités", BoMenuType.mt_STRING, 0, True, False, "")

            ' CodeDossier set means the form opens on an existing case, which is loaded while the
            ' form is still frozen.
            If CodeDossier IsNot Nothing Then
                LoadDossier(CodeDossier, True)
            End If

            ' Unfrozen before RemplissageChamps, so the waiter message and the field filling run
            ' on a visible form.
            SboForm.Freeze(False)
            ' modeCrea records the creation state on the form. In creation mode docEntry keeps
            ' docEntryCommande as text and the fields are filled from it.
            If modeCreation = "Y" Then
                SboUserDataSources.Item("modeCrea").ValueEx = "Y"
                SboUserDataSources.Item("docEntry").ValueEx = docEntryCommande.ToString
                myWaiter.SetMessage("Remplissage des champs..." & Chr(13) & Chr(10) & "Merci de bien vouloir patienter...")
                RemplissageChamps(docEntryCommande)
            Else
                SboUserDataSources.Item("modeCrea").ValueEx = "N"
            End If

            ' Closed only on the success path here; the Catch closes it if an error occurs first.
            myWaiter.Close()

        Catch ex As Exception
            ' Freeze(False) is wrapped in its own Try so a failure there still lets the waiter
            ' close.
            LogError("frmDossier.Load", ex)
            Try
                If SboForm IsNot Nothing Then SboForm.Freeze(False)
            Catch ex2 As Exception

            End Try
            If myWaiter IsNot Nothing Then myWaiter.Close()
        End Try

        ' Runs after both the success path and a caught error, so the filter saved at entry is
        ' back in effect once the method ends.
        SBOapp.SetFilter(OldFilt)
    End Sub



End Class
