' Runs a wizard form of up to four panes that creates activities from dossiers, tasks and document
' lines in SAP Business One. Load builds each wizard from an SRF layout under a new numbered UID.
' It stores the entry point, dossier, order number and task flag in user data sources, then opens
' the pane that fits the entry point. itemEvent moves the form between panes with the next and
' back buttons, reading those data sources to choose the path, and recalculates GR_3 cells when
' focus leaves them. beforeItemEvent can veto GR_4 clicks and replaces the default link arrow
' handling. All state fields are Shared, so every open wizard reads and writes the same values.
Imports IXVINOR_SBOClass
Imports IXVINOR_SBOClass.SBOTools

Partial Public Class frmAssistantActivites

    ''' <summary>
    ''' Query prefix that numbers the task tracking rows by U_Ordre into OrdreSup, cast to VARCHAR.
    ''' It ends with "WHERE ", so a condition must always be appended before it is run.
    ''' </summary>
    Private Const strReqGR2SousReq = "SELECT CAST(ROW_NUMBER() OVER (ORDER BY T1.""U_Ordre"") AS VARCHAR) AS ""OrdreSup"", ""U_Tache"", ""U_Dossier"" " & _
                                        "FROM ""@IXVINOR_SUIVITACHE"" T1 " & _
                                        "INNER JOIN ""@IXVINOR_TACHE"" T0 " & _
                                        "ON T0.""Code"" = T1.""U_Tache"" " & _
                                    "WHERE "


    Private Shared IXVINOR_AssAct As Integer = 0
    Private Shared LastLoaded As New Hashtable
    Private Shared inLostFocus As Boolean = False
    Private Shared lRetCode As Integer = 0
    Private Shared sErr As String = ""
    ''' <summary>
    ''' Kept False while Load builds the form, so resize events raised during the build do not call
    ''' resizeForm. It is set True once the data sources and menus exist.
    ''' </summary>
    Private Shared resizable As Boolean = False
    Private Shared blocLost As Boolean = False
    Private Shared row As Integer = -1
    ''' <summary>
    ''' Cleared on every grid click and key press. While it is True, a lost focus on GR_3 skips all
    ''' the column recalculations.
    ''' </summary>
    Private Shared jetonSuppression As Boolean = False

    ''' <summary>
    ''' These layout figures are Shared, so changing one affects every open wizard, not only the
    ''' current one.
    ''' </summary>
    Private Shared bord As Integer = 20
    Private Shared hGR_4 As Double = 36
    Private Shared tSGR_56 As Double = 46
    Private Shared tGR_56 As Double = 50

    Private Shared hGR_56 As Double = 33.33
    Private Shared wGR_56 As Double = 38.33
    Private Shared lGR_6 As Double = 58.33

    Private Shared lBAffDesaff As Double = 44
    Private Shared wBAffDesaff As Double = 10.83
    Private Shared tBaff As Double = 62
    Private Shared tBdesaff As Double = 70

#Region "Create Form"
    ''' <summary>
    ''' pointEntree picks the starting path: "menu" starts at dossier selection, "dossier" goes
    ''' through MessageLiaisonTaches, and "cmd" jumps to pane 3 with the order's documents. Any
    ''' other value leaves the pane set by the SRF.
    ''' </summary>
    Public Shared Sub Load(ByVal pointEntree As String, ByVal dossier As String, ByVal cmd As String)
        'Vérifie si l'addon est disponible sur cette version de SAP Business One
        If SBOTools.IsB1HVersion Then
            SBOTools.SetStatusBarMessage("Cette fonctionalité n'est pas disponible sur cette version", SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Exit Sub
        End If

        Dim newForm As String
        Dim currXMLDoc As New Xml.XmlDocument

        Try

            ' Reset here because an earlier wizard may have left it True. If it stayed True,
            ' resize events during this build would reach resizeForm on a half-built form.
            resizable = False

            'setting form name
            newForm = "IXVINOR_AA" + IXVINOR_AssAct.ToString
            ' The counter is shared by every wizard, so each call gives a new form UID: the first
            ' form is IXVINOR_AA0, the next IXVINOR_AA1. It is raised before the form is built, so
            ' a load that fails still uses up its number.
            IXVINOR_AssAct += 1

            'Load XmlDocument from SRF
            currXMLDoc = LoadAndCleanSRF(AppPath & "frmAssistantActivites.srf")
            'change default form UId 
            currXMLDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = newForm
            'Load form from LoadBatchActions
            SBOapp.LoadBatchActions(currXMLDoc.InnerXml)

            'Add UserDatasource
            SBOforms.Item(newForm).DataSources.UserDataSources.Add("ptEntree", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 20)
            ' The entry point is kept on the form itself because itemEvent reads it back on every
            ' button press to choose the next and back paths.
            SBOforms.Item(newForm).DataSources.UserDataSources.Item("ptEntree").ValueEx = pointEntree

            SBOforms.Item(newForm).DataSources.UserDataSources.Add("codeDoss", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 250)
            ' The dossier value gets a long text field of 250 characters, while the other fields
            ' are short text.
            SBOforms.Item(newForm).DataSources.UserDataSources.Item("codeDoss").ValueEx = dossier

            SBOforms.Item(newForm).DataSources.UserDataSources.Add("avecTache", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 1)
            ' The task flag starts as "F". Back from pane 3 returns to pane 2 only once something
            ' has set it to "T".
            SBOforms.Item(newForm).DataSources.UserDataSources.Item("avecTache").ValueEx = "F"

            SBOforms.Item(newForm).DataSources.UserDataSources.Add("cmdNum", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 20)
            SBOforms.Item(newForm).DataSources.UserDataSources.Item("cmdNum").ValueEx = cmd

            ' These are the standard find, add and record navigation menus of the client. The
            ' wizard holds no business object, so these menus are switched off for this form.
            SBOforms.Item(newForm).EnableMenu("1281", False)
            SBOforms.Item(newForm).EnableMenu("1291", False)
            SBOforms.Item(newForm).EnableMenu("1282", False)
            SBOforms.Item(newForm).EnableMenu("1289", False)
            SBOforms.Item(newForm).EnableMenu("1290", False)
            SBOforms.Item(newForm).EnableMenu("1288", False)

            resizable = True

            ' The "cmd" path freezes the form while it selects the dossier in GR_1, fills GR_2,
            ' loads GR_3 and assigns the order documents. Without the freeze, each step would
            ' repaint the form.
            Select Case pointEntree
                Case "menu"
                    LoadGR_1(newForm, False)
                    loadChampsFiltre(newForm)
                    SBOforms.Item(newForm).PaneLevel = 1
                Case "dossier"
                    MessageLiaisonTaches(newForm)
                Case "cmd"
                    SBOforms.Item(newForm).PaneLevel = 3
                    SBOforms.Item(newForm).Freeze(True)
                    LoadGR_1(newForm, False)
                    loadChampsFiltre(newForm)
                    selectionDossierGR_1(newForm)
                    ' The return code goes into the Shared lRetCode, the same field that item
                    ' events later overwrite with message box answers.
                    lRetCode = LoadGR_2(newForm)
                    remplissageGR_2(newForm)
                    LoadGR_3(newForm, False)
                    affectationDocGR_3(newForm)

                    SBOforms.Item(newForm).Freeze(False)
            End Select

            With SBOforms.Item(newForm)
                Dim x As SAPbouiCOM.MenuItem
                Dim xc As SAPbouiCOM.MenuItem

                ' The form number sits between dashes in each menu UID, so every open wizard gets
                ' its own context menu entries, e.g. "IXVINOR_Sup-0-" for IXVINOR_AA0. Any handler
                ' of these menus must rebuild the same pattern.
                x = UI.Menus.Add(.Menu, "IXVINOR_Sup-" & newForm.Replace("IXVINOR_AA", "") & "-", "Suppression de la ligne", SAPbouiCOM.BoMenuType.mt_POPUP, 0, True, False, "")
                xc = UI.Menus.Add(x.SubMenus, "IXVINOR_Sup1-" & newForm.Replace("IXVINOR_AA", "") & "-", "Supprimer la ligne", SAPbouiCOM.BoMenuType.mt_STRING, 0, True, False, "")
                xc.Image = AppPath & "petitLogoO.jpg"

                ' Position 1 puts the duplicate popup after the delete popup, which is added at
                ' position 0.
                x = UI.Menus.Add(.Menu, "IXVINOR_Add-" & newForm.Replace("IXVINOR_AA", "") & "-", "Ajout de lignes à partir de cette ligne", SAPbouiCOM.BoMenuType.mt_POPUP, 1, True, False, "")
                xc = UI.Menus.Add(x.SubMenus, "IXVINOR_Add1-" & newForm.Replace("IXVINOR_AA", "") & "-", "Dupliquer la ligne", SAPbouiCOM.BoMenuType.mt_STRING, 0, True, False, "")
                xc.Image = AppPath & "petitLogoO.jpg"

            End With

        Catch ex As Exception
            ' The message includes the stack trace. A failure after LoadBatchActions leaves a
            ' partly built form open.
            Call SetStatusBarMessage("SD-One : frmAssistantCreationActivites.Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

#End Region

#Region "ItemEvent"
    ''' <summary>
    ''' Runs after the client has handled the event. Button handling depends on the current
    ''' PaneLevel and on the ptEntree value stored by Load.
    ''' </summary>
    Public Shared Sub itemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        Select Case pEvent.EventType

            'On click
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                ' The form and entry point are read only for button presses; the other event types
                ' look the form up through SBOforms.
                Dim oForm As SAPbouiCOM.Form = SBOapp.Forms.Item(pFormUID)
                Dim pointEntree As String = oForm.DataSources.UserDataSources.Item("ptEntree").ValueEx
                Select Case pEvent.ItemUID

                    Case "BU_A" 'cancel
                        oForm.Close()
                    ' The next button works by pane: pane 1 needs at least one selected GR_1 row,
                    ' pane 2 loads GR_3 and moves to pane 3, and pane 3 validates GR_3 and then
                    ' creates activities or moves to pane 4.
                    Case "BU_S" 'sauver
                        Select Case oForm.PaneLevel
                            Case 1 'Sélecion des dossiers
                                Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("GR_1").Specific
                                If oGrid.Rows.SelectedRows.Count = 0 Then
                                    SetStatusBarMessage("Veuillez sélectionner au moins un dossier", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                                    Exit Sub
                                Else
                                    MessageLiaisonTaches(pFormUID)
                                End If
                            Case 2 'Affichage des pré-activités
                                LoadGR_3(pFormUID, False)
                                oForm.PaneLevel = 3
                            Case 3 'Sélection des documents

                                'si création d'activités sans commande
                                If pointEntree <> "cmd" Then

                                    'Controle des champs graphe 3
                                    If ControleChampsGR_3(pFormUID) <> True Then Exit Sub

                                    ' MessageBox returns the 1-based index of the button chosen: 1
                                    ' links to document lines, 2 creates the activities unlinked,
                                    ' and 3 ("Précédent") matches no case, so the form stays on
                                    ' pane 3.
                                    lRetCode = SBOapp.MessageBox("Ces activités seront-elles liées à des lignes de document ?", , "Oui", "Non", "Précédent")
                                    Select Case lRetCode
                                        Case 1

                                            'Si aucun dossier ne contient de document avec article de prestation
                                            If LoadGR_4(pFormUID) Then
                                                lRetCode = SBOapp.MessageBox("Vos dossiers n'ont pas de commande ou de facture de prépaiement dans lequel il y a des articles de prestation, voulez-vous créer ces activités sans les liées à des ligne de document ?", , "Oui", "Non")
                                                If lRetCode = 1 Then
                                                    'Création des activités
                                                    CreationActiviteGR_3(pFormUID)
                                                    oForm.Close()
                                                End If
                                            Else
                                                ' Pane 4 is where activities are assigned to
                                                ' document lines with BU_Aff and BU_DeAff before
                                                ' BU_T creates them.
                                                oForm.PaneLevel = 4
                                            End If
                                        Case 2

                                            'Création des activités
                                            CreationActiviteGR_3(pFormUID)
                                            oForm.Close()
                                    End Select

                                    'Sinon création d'activités a partir d'une commande
                                Else

                                    'Controle des champs graphe 3
                                    If ControleChampsGR_3(pFormUID) <> True Then Exit Sub

                                    ' Answering "Non" (2) leaves the form open on pane 3 with its
                                    ' data unchanged.
                                    lRetCode = SBOapp.MessageBox("Etes-vous sûr de vouloir créer les activités ?", , "Oui", "Non")
                                    Select Case lRetCode
                                        Case 1
                                            'Création des activités
                                            CreationActiviteGR_3(pFormUID)
                                            oForm.Close()
                                    End Select
                                End If

                            Case Else
                        End Select
                    ' Back mirrors the forward path. From pane 2, "cmd" matches no case, so
                    ' nothing happens.
                    Case "BU_P" 'Précédent
                        Select Case oForm.PaneLevel
                            Case 2
                                Select Case pointEntree
                                    Case "menu"
                                        oForm.PaneLevel = 1
                                    Case "dossier"
                                        MessageLiaisonTaches(pFormUID)
                                End Select
                            Case 3
                                ' Pane 3 goes back to pane 2 only if the task flag is "T". A "cmd"
                                ' wizard began on pane 3, so going back closes it.
                                If oForm.DataSources.UserDataSources.Item("avecTache").ValueEx = "T" Then
                                    oForm.PaneLevel = 2
                                Else
                                    Select Case pointEntree
                                        Case "menu"
                                            oForm.PaneLevel = 1
                                        Case "dossier"
                                            MessageLiaisonTaches(pFormUID)
                                        Case "cmd"
                                            oForm.Close()
                                    End Select
                                End If
                            Case 4
                                oForm.PaneLevel = 3
                        End Select

                    ' After each assign or unassign, LoadGR_56 is called so that GR_5 and GR_6
                    ' show the new state.
                    Case "BU_Aff"
                        AffectationActivites(pFormUID)
                        LoadGR_56(pFormUID)
                    Case "BU_DeAff"
                        DesaffectationActivites(pFormUID)
                        LoadGR_56(pFormUID)

                    ' BU_T only acts on pane 4. On other panes the press is ignored.
                    Case "BU_T"
                        Select Case oForm.PaneLevel
                            Case 4
                                'Création des activités
                                CreationActiviteGR_3(pFormUID)
                                oForm.Close()
                        End Select
                    Case "BU_AA" 'Ajout ligne
                        AjoutLigneGR_3(pFormUID)
                    Case "bFiltrer" 'Handle filtre
                        filtrer(pFormUID)

                End Select

                'On click on a grid
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                ' Any click clears the token first, so a lost focus after this click will run the
                ' GR_3 recalculations again.
                jetonSuppression = False
                Select Case pEvent.ItemUID
                    Case "GR_1", "GR_5", "GR_6" 'New dossier !
                        GridSelect(pFormUID, pEvent)
                    Case "GR_4"
                        ' GR_4 keeps a single selected row: the click replaces the selection, and
                        ' GR_5 and GR_6 are reloaded for that row. This only runs when
                        ' beforeItemEvent let the click through.
                        Dim currGrid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("GR_4").Specific
                        currGrid.Rows.SelectedRows.Clear()
                        currGrid.Rows.SelectedRows.Add(pEvent.Row)
                        LoadGR_56(pFormUID)
                End Select

            Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                Select Case pEvent.ItemUID
                    Case "GR_3"
                        ' Each GR_3 column has its own recalculation: the dossier label, the
                        ' billing amount from the document line, the hourly rate from the person,
                        ' the totals from rate, dates and hours, and the remarks from the linked
                        ' task.
                        If jetonSuppression = False Then
                            Select Case pEvent.ColUID
                                Case "Dossier"
                                    MAJLibelleDossier(pFormUID, pEvent.Row)
                                Case "Ligne de document"
                                    MAJMontantFacturation(pFormUID, pEvent.Row)
                                Case "Traité par"
                                    MAJTauxHoraire(pFormUID, pEvent.Row)
                                Case "Taux horaire", "Date de début", "Date de fin", "Heure de début", "Heure de fin", "Heures effectives", "Heures de déplacement", "Heures de pause"
                                    MAJTotal(pFormUID, pEvent)
                                Case "Tâche liée"
                                    MAJRemarquesContenu(pFormUID, pEvent.Row)
                            End Select
                        End If
                    ' In GR_5 and GR_6, only leaving the Facturation HT column triggers a
                    ' recalculation.
                    Case "GR_5", "GR_6"
                        Select Case pEvent.ColUID
                            Case "Facturation HT"
                                MAJFactuHT(pFormUID, pEvent)
                        End Select
                End Select

            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                ' The Partenaire column is matched on any item, not only on GR_3.
                If pEvent.ColUID = "Partenaire" Then 'Quand recherche d'un partenaire
                    ChooseFromListPartenaire(pFormUID, pEvent)
                End If

            Case SAPbouiCOM.BoEventTypes.et_GOT_FOCUS
                If pEvent.ItemUID = "GR_3" Then
                    Try
                        ' Keeps the value the cell had when focus arrived in the shared
                        ' ValOnGetFocus. If the read fails, it is set to an empty string rather
                        ' than keeping the previous cell's value.
                        ValOnGetFocus = CType(CType(SBOforms.Item(pFormUID).Items.Item("GR_3").Specific, SAPbouiCOM.Grid).DataTable.GetValue(pEvent.ColUID, pEvent.Row), String)
                    Catch ex As Exception
                        ValOnGetFocus = ""
                    End Try
                End If
            Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                ' Uses the same Shared flag that Load clears, so a resize on any wizard is skipped
                ' while another wizard is being built.
                If resizable Then
                    resizeForm(pFormUID)
                End If
            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                Select Case pEvent.ItemUID
                    Case "GR_3"
                        Select Case pEvent.ColUID
                            Case "Contenus"
                                ' This local row hides the Shared row field. It turns the grid row
                                ' into a data table row before the text is read for frmTexteLibre.
                                Dim row As Integer = SBOforms.Item(pFormUID).Items.Item("GR_3").Specific.getdatatablerowindex(pEvent.Row)
                                frmTexteLibre.load(pFormUID, pEvent.ItemUID, pEvent.ColUID, row, CType(SBOforms.Item(pFormUID).Items.Item("GR_3").Specific, SAPbouiCOM.Grid).DataTable.GetValue("Contenus", row))
                        End Select
                End Select
            Case SAPbouiCOM.BoEventTypes.et_KEY_DOWN
                jetonSuppression = False

        End Select
    End Sub
#End Region

#Region "BeforeItemEvent"
    ''' <summary>
    ''' Runs before the client handles the event. Setting pBubbleEvent to False cancels the client's
    ''' own handling.
    ''' </summary>
    Public Shared Sub beforeItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)

        Select Case pEvent.EventType

            Case SAPbouiCOM.BoEventTypes.et_CLICK
                Select Case pEvent.ItemUID
                    Case "GR_4"
                        ' A GR_4 click goes through only when GR_4RowIsCollapse returns True for
                        ' the clicked row. Otherwise the itemEvent GR_4 branch never runs.
                        pBubbleEvent = GR_4RowIsCollapse(pFormUID, pEvent.Row)
                End Select

            Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED

                Select Case pEvent.ItemUID
                    Case "GR_3"
                        Select Case pEvent.ColUID
                            Case "Document lié"
                                ' The default link action is cancelled. The row's "Type de
                                ' document" value is cast to a BoFormObjectEnum, and that document
                                ' form is opened with a key built from the type and the linked
                                ' document number.
                                pBubbleEvent = False
                                Dim currGrid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("GR_3").Specific
                                Dim type As String = currGrid.DataTable.GetValue("Type de document", pEvent.Row)
                                SBOapp.OpenForm(CType(type, SAPbouiCOM.BoFormObjectEnum), "", GetObjectKeyFromStrings(type, currGrid.DataTable.GetValue("Document lié", pEvent.Row)))
                        End Select
                    Case "GR_4"
                        Select Case pEvent.ColUID
                            Case "Document"
                                pBubbleEvent = False
                                Dim currGrid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("GR_4").Specific
                                ' GR_4 is grouped: the grid row is turned into its data table row.
                                Dim r As Integer = currGrid.GetDataTableRowIndex(pEvent.Row)
                                Dim type As String = currGrid.DataTable.GetValue("Type de document", r)
                                SBOapp.OpenForm(CType(type, SAPbouiCOM.BoFormObjectEnum), "", GetObjectKeyFromStrings(type, currGrid.DataTable.GetValue("Document", r)))
                        End Select
                End Select
        End Select

    End Sub
#End Region

#Region "FormDataEvent"
    Public Shared Sub formDataEvent(ByVal sFormUID As String, ByRef pBusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef pBubbleEvent As Boolean)
        Try
            ' Reacts only when a contact form adds a record. The new record's key comes as XML in
            ' ObjectKey, and ContactCode is read from it.
            Select Case pBusinessObjectInfo.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD
                    Select Case pBusinessObjectInfo.FormTypeEx
                        Case frmContact.Type
                            Dim xmlDoc As New Xml.XmlDocument
                            xmlDoc.InnerXml = pBusinessObjectInfo.ObjectKey
                            Dim contactCode As String = xmlDoc.SelectSingleNode("//ContactParams//ContactCode").InnerText

                    End Select
            End Select
        Catch ex As Exception
            ' Errors are shown on the status bar and are not passed to the caller. pBubbleEvent is
            ' left as it was.
            SBOapp.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium)
        End Try
    End Sub
#End Region

End Class
