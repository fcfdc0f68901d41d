' Runs an invoicing assistant form in SAP Business One: it lists the activities linked to open
' sales lines, lets the user set the quantity to bill per activity, and creates draft invoices or
' delivery notes from them. load builds the form from its SRF and fills the filter combos, the
' Filtrer button fills the activity grid, and Création calls creationDocument, which builds one
' draft per source document and uses generationTxt to total quantities and write the activity
' text. Model-order lines it billed go to pane 2, where fermetureLignes closes the ticked ones.
' When the user adds an opened draft, formDataEvent calls MAJActivites to close the activities
' written on its lines. All state is Shared and each method finds its form instance by UID.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib
Imports System.Xml

''' <summary>
''' Every member is Shared, so all open copies of the assistant share the UID counter, the resizable
''' flag, lRetCode and sErr. Only the per-form data (grids, user data sources, pane level) is
''' reached through the sFormUID each method receives.
''' </summary>
Public Class frmAssistantFacturation
    ''=========================================================================
    ''== ATTRIBUTES
    ''=========================================================================
    Private Shared IXVINOR_AssFactu As Integer = 0
    Private Shared LastLoaded As New Hashtable
    Private Shared inLostFocus As Boolean = False

    'SBO
    Private Shared lRetCode As Integer = 0
    ''' <summary>
    ''' Receives the DI API error text when adding a draft fails in creationDocument.
    ''' </summary>
    Private Shared sErr As String = ""

    ''' <summary>
    ''' Kept False while load is still building the form, so FORM_RESIZE events do not reach
    ''' resizeForm before the combo and menus are set. load sets it back to True before the pane
    ''' setup.
    ''' </summary>
    Private Shared resizable As Boolean = False

    'Form
    Private Shared sCHRegroup As String = "chRegroup"
    ''' <summary>
    ''' These UIDs must match the item UIDs in frmAssistantFacturation.srf, since itemEvent compares
    ''' pEvent.ItemUID and pEvent.ColUID against them.
    ''' </summary>
    Private Shared sCBDoc As String = "cbDoc"
    Private Shared sGActivites As String = "gActivites"

    Private Shared sBAnnuler As String = "bAnnuler"
    Private Shared sBCreation As String = "bCreation"

    ''' <summary>
    ''' Pane 2 grid that loadGLineModel fills with the model-order lines just billed.
    ''' fermetureLignes reads its check box column.
    ''' </summary>
    Private Shared sGLineModel As String = "gLineModel"
    Private Shared sBCloture As String = "bCloture"
    Private Shared sBPrec As String = "bPrec"
    Private Shared sBSuiv As String = "bSuiv"

    ''' <summary>
    ''' Text-line grid that loadGTexte fills. Clicks on it go to GridSelect.
    ''' </summary>
    Private Shared sGTexte As String = "gTexte"

    Private Shared sSVisu As String = "sVisu"
    Private Shared sBDev As String = "bDeveloppe"
    Private Shared sBRed As String = "bReduire"

    'Bord dans le formulaire
    Private Shared bord As Integer = 15
    ''' <summary>
    ''' Percent of the form width where resizeForm centres the sVisu item. For example, a form 800
    ''' wide puts its centre at 388.
    ''' </summary>
    Private Shared lSVisu As Double = 48.5
    ''' <summary>
    ''' Percent of the form height used by resizeForm as the top of sVisu.
    ''' </summary>
    Private Shared tSVisu As Double = 50.4
    Private Shared wSVisu As Double = 51.7

    ''' <summary>
    ''' UIDs of the filter fields. estFiltrable and loadGActivites read the filter values from the
    ''' DateDeb, DateFin, Dossier, Resp and Client user data sources, not from these items.
    ''' </summary>
    Private Shared sTDateInf As String = "tDateInf"
    Private Shared sTDateSup As String = "tDateSup"
    Private Shared sTDossier As String = "cbDossier"
    Private Shared sTResp As String = "cbResp"
    Private Shared sTClient As String = "cbClient"
    Private Shared sBFiltrer As String = "bFiltrer"

    ''=========================================================================
    ''== SUB AND FUNCTIONS
    ''=========================================================================
    Public Shared Sub load(ByVal sPointEntree As String)
        ' On a B1H version the assistant is refused before any form is created or the UID counter
        ' moves.
        If SBOTools.IsB1HVersion Then
            SBOTools.SetStatusBarMessage("Cette fonctionalité n'est pas disponible sur cette version", 5, True)
            Exit Sub
        End If
        Dim XmlDoc As New Xml.XmlDocument
        Dim sFormUID As String = ""
        Dim cb As ComboBox

        Dim waitForm As IXVINOR_Waiter.clsWaiter

        Try
            ' The count of rows from the existing-activities query decides whether the form opens
            ' at all. With zero rows the method exits before the UID counter is incremented.
            lRetCode = activitesExistant()
            If lRetCode = 0 Then
                SBOapp.MessageBox("Il n'y a pas d'activités liée à des lignes de commandes non-clôturées.")
                Exit Sub
            End If

            resizable = False
            ' The UID is built before the increment, so the first form is "IXVINOR_AF0".
            sFormUID = "IXVINOR_AF" + CStr(IXVINOR_AssFactu)
            IXVINOR_AssFactu += 1
            ' The SRF is loaded and its form uid attribute is rewritten to the new UID before
            ' LoadBatchActions creates the form. Without this, a second opening would reuse the
            ' UID of the first.
            XmlDoc = SBOTools.LoadAndCleanSRF(AppPath + "frmAssistantFacturation.srf")
            XmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = sFormUID
            SBOapp.LoadBatchActions(XmlDoc.InnerXml)
            ' The ptEntree user data source added next keeps the entry point on the form itself.
            ' filtrer reads it later to decide whether pressing Filtrer loads the grid.
            Dim AssFactuForm As Form = SBOforms.Item(sFormUID)

            'Add a user data source to save the entry point of the form
            AssFactuForm.DataSources.UserDataSources.Add("ptEntree", BoDataType.dt_SHORT_TEXT, 20)
            'Fill the user data source with value
            AssFactuForm.DataSources.UserDataSources.Item("ptEntree").ValueEx = sPointEntree

            ' creationDocument switches on these two values to choose the kind of draft.
            ' "Factures" is preselected.
            cb = AssFactuForm.Items.Item(sCBDoc).Specific
            ' ExpandType is only set when the company version string is at least "882000",
            ' compared as strings.
            If SBOcomp.Version >= "882000" Then
                cb.ExpandType = BoExpandType.et_ValueOnly
            End If
            cb.ValidValues.Add("Bons de livraison", "Bons de Livraison")
            cb.ValidValues.Add("Factures", "Factures")
            cb.Select("Factures", BoSearchKey.psk_ByValue)

            AssFactuForm.EnableMenu("1281", False)  'Search
            AssFactuForm.EnableMenu("1291", False)  'Last Record
            AssFactuForm.EnableMenu("1282", False)  'Add new record
            AssFactuForm.EnableMenu("1289", False)  'Duplicate record
            AssFactuForm.EnableMenu("1290", False)  'Move first record
            AssFactuForm.EnableMenu("1288", False)  'Move previous record

            ' Resizing is allowed again from here, so the pane changes below may already trigger
            ' resizeForm.
            resizable = True

            ' Only the "menu" entry point does the pane and filter setup. Any other value leaves a
            ' form with just the document-type combo and menu settings.
            Select Case sPointEntree
                Case "menu"
                    waitForm = New IXVINOR_Waiter.clsWaiter()
                    waitForm.Show("Liste des activités en cours." + Chr(13) + Chr(10) + "Merci de bien vouloir patienter...", "CC")

                    ' The form stays frozen while the filter combos are filled and items are
                    ' toggled, and is unfrozen before the waiter is closed.
                    SBOforms.Item(sFormUID).Freeze(True)

                    SBOforms.Item(sFormUID).PaneLevel = 1
                    loadChampsFiltre(sFormUID)

                    ' The activity grid stays hidden and sVisu stays shown until Filtrer is
                    ' pressed. filtrer swaps them and shows the expand and collapse buttons.
                    AssFactuForm.Items.Item(sGActivites).Visible = False
                    AssFactuForm.Items.Item(sSVisu).Visible = True

                    AssFactuForm.Items.Item(sBDev).Visible = False
                    AssFactuForm.Items.Item(sBRed).Visible = False

                    SBOforms.Item(sFormUID).Freeze(False)
                    waitForm.Close()
            End Select

            AssFactuForm = Nothing
            ' Restores the saved settings for this form, the counterpart of FormSaveSettings in
            ' beforeItemEvent.
            SBOTools.FormLoadSettings("SD-One", sFormUID, True, False, "")
        Catch ex As Exception
            ' Any exception only produces a status bar message. The form may already exist, partly
            ' set up.
            SBOTools.SetStatusBarMessage("SD-One : frmAssistantFacturation.Load : " + ex.Message + " (Stacktrace=" + ex.StackTrace + ")", 20, True)
        End Try
    End Sub

    Public Shared Sub itemEvent(ByVal sFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        If pEvent.EventType = BoEventTypes.et_FORM_CLOSE Then Exit Sub ' the form is gone after its close
        Dim oForm As Form = SBOforms.Item(sFormUID)

        ' Handles the after-events. Button actions check PaneLevel, because the same form shows
        ' different grids per pane and a button pressed on the wrong pane only produces an error
        ' message.
        Select Case pEvent.EventType
            Case BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    Case sBFiltrer
                        filtrer(sFormUID)

                    Case sBAnnuler
                        oForm.Close()

                    ' On pane 1 or 3, drafts are created first. A non-empty result means
                    ' model-order lines were billed, and the user may then close them on pane 2.
                    ' An empty result covers both no model lines and a failed run, since
                    ' creationDocument clears the table on error, and either way the form closes.
                    Case sBCreation
                        Dim htCreatedDoc As Hashtable

                        Select Case oForm.PaneLevel
                            Case 1, 3
                                htCreatedDoc = creationDocument(sFormUID)
                                If htCreatedDoc.Count > 0 Then
                                    ' MessageBox returns the 1-based index of the pressed button,
                                    ' so 1 means "Oui".
                                    lRetCode = SBOapp.MessageBox("Voulez-vous clôturer des lignes de commandes 'Modèles' ?", , "Oui", "Non")
                                    If lRetCode = 1 Then
                                        loadGLineModel(sFormUID, htCreatedDoc)
                                        oForm.PaneLevel = 2
                                        oForm.Select()
                                    Else
                                        oForm.Close()
                                    End If
                                Else
                                    oForm.Close()
                                End If

                            Case Else
                                SBOTools.SetStatusBarMessage("ERREUR --> Le bouton " + sBCreation + " n'est pas à sa place.", 20, True)
                        End Select

                    ' Closure only runs from pane 2, where gLineModel has been loaded. The form
                    ' closes after it whether or not each line update succeeded.
                    Case sBCloture
                        Select Case oForm.PaneLevel
                            Case 2
                                fermetureLignes(sFormUID)
                                oForm.Close()

                            Case Else
                                SBOTools.SetStatusBarMessage("ERREUR --> Le bouton " + sBCloture + " n'est pas à sa place.", 20, True)
                        End Select

                    ' Goes from pane 3 back to the activity pane.
                    Case sBPrec
                        Select Case oForm.PaneLevel
                            Case 3
                                oForm.PaneLevel = 1
                                oForm.Select()

                            Case Else
                                SBOTools.SetStatusBarMessage("ERREUR --> Le bouton " + sBPrec + " n'est pas à sa place.", 20, True)
                        End Select

                    Case sBDev
                        ' Expanding and collapsing the grouped rows only makes sense once Filtrer
                        ' has shown the grid on pane 1.
                        If oForm.PaneLevel = 1 And oForm.Items.Item(sGActivites).Visible Then
                            Dim gActivites As SAPbouiCOM.Grid

                            gActivites = oForm.Items.Item(sGActivites).Specific
                            gActivites.Rows.ExpandAll()
                        Else
                            SBOTools.SetStatusBarMessage("ERREUR --> Le bouton " + sBDev + " n'est pas à sa place.", 20, True)
                        End If

                    Case sBRed
                        If oForm.PaneLevel = 1 And oForm.Items.Item(sGActivites).Visible Then
                            Dim gActivites As SAPbouiCOM.Grid

                            gActivites = oForm.Items.Item(sGActivites).Specific
                            gActivites.Rows.CollapseAll()
                        Else
                            SBOTools.SetStatusBarMessage("ERREUR --> Le bouton " + sBRed + " n'est pas à sa place.", 20, True)
                        End If

                End Select

            ' Leaving a cell of the "Qté à facturer" column recomputes the remaining quantity of
            ' every row sharing its document line. The freeze avoids redrawing each rewritten
            ' cell.
            Case BoEventTypes.et_LOST_FOCUS
                Select Case pEvent.ColUID
                    Case "Qté à facturer"
                        oForm.Freeze(True)
                        MAJQuantite(sFormUID, pEvent)
                        oForm.Freeze(False)
                End Select

            ' Ignored until load has set resizable.
            Case BoEventTypes.et_FORM_RESIZE
                If resizable Then
                    resizeForm(sFormUID)
                End If

            ' Clicks on the text grid toggle the selection of leaf rows.
            Case BoEventTypes.et_CLICK
                Select Case pEvent.ItemUID
                    Case sGTexte
                        GridSelect(sFormUID, pEvent)
                End Select

        End Select
    End Sub

    ''' <summary>
    ''' Runs before SAP's own handling, so setting pBubbleEvent to False here cancels the default
    ''' action.
    ''' </summary>
    Public Shared Sub beforeItemEvent(ByVal sFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case BoEventTypes.et_MATRIX_LINK_PRESSED
                Select Case pEvent.ItemUID
                    Case sGActivites
                        Dim gActivites As Grid = SBOforms.Item(sFormUID).Items.Item(sGActivites).Specific

                        Select Case pEvent.ColUID
                            ' The column's LinkedObjectType is fixed in initGridColonne, but rows
                            ' can come from other document types. The default link is cancelled
                            ' and the form matching the row's own "Type de document" is opened
                            ' instead.
                            Case "Document"
                                pBubbleEvent = False

                                ' In a grouped grid the clicked row may be a group header.
                                ' GetLeafOfRow maps it to a leaf row, and GetDataTableRowIndex
                                ' maps that to the DataTable row, because grouping changes the row
                                ' order.
                                Dim i As Integer = gActivites.GetDataTableRowIndex(SBOTools.UI.Grid.GetLeafOfRow(gActivites, pEvent.Row))
                                Dim docNum As String
                                Dim sType As String
                                sType = gActivites.DataTable.GetValue("Type de document", i)
                                docNum = gActivites.DataTable.GetValue("Document", i)

                                SBOapp.OpenForm(sType, "", SBOTools.GetObjectKeyFromStrings(sType, docNum))
                        End Select
                End Select

            ' Settings are saved in the before-event because itemEvent exits at once on
            ' FORM_CLOSE, when the form is already gone.
            Case BoEventTypes.et_FORM_CLOSE
                SBOTools.FormSaveSettings("SD-One", sFormUID, True, False, "")
        End Select
    End Sub

    ''' <summary>
    ''' Invoice (133) and delivery note (140) forms raise this when a document is added, typically
    ''' the draft opened by creationDocument. The activities named in each line's U_IXVINOR_LinkAct
    ''' are then closed.
    ''' </summary>
    Public Shared Sub formDataEvent(ByVal sFormUID As String, ByRef pBusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef pBubbleEvent As Boolean)
        Select Case pBusinessObjectInfo.EventType
            Case BoEventTypes.et_FORM_DATA_ADD
                Select Case pBusinessObjectInfo.FormTypeEx
                    Case "140", "133"
                        Dim docEntry As String

                        Dim XmlD As New Xml.XmlDocument
                        Dim XmlN As Xml.XmlNode

                        docEntry = ""
                        Try
                            ' ObjectKey carries an XML fragment whose DocumentParams/DocEntry node
                            ' holds the new document's key.
                            XmlD.InnerXml = pBusinessObjectInfo.ObjectKey
                            XmlN = XmlD.SelectSingleNode("//DocumentParams//DocEntry")

                            docEntry = XmlN.InnerText

                            ' Without a DocEntry there is nothing to link, so the activities are
                            ' left open.
                            If docEntry = "" Then
                                Exit Sub
                            End If
                        Catch ex As Exception
                            SBOTools.SetStatusBarMessage("SD-One : ERREUR lors de la récupération du DocEntry du XML dans l'évènement de création d'un document : " + ex.Message, 20, True)
                            ' A missing node or malformed XML lands here, and the failure is
                            ' reported back through pBubbleEvent.
                            pBubbleEvent = False
                            Exit Sub
                        End Try

                        ' Any failure while closing activities is reported the same way, through
                        ' pBubbleEvent.
                        If MAJActivites(pBusinessObjectInfo.FormTypeEx, sFormUID, docEntry) = False Then
                            pBubbleEvent = False
                        End If
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Returns "DocNum,LineNum" keys of the model-order lines put on drafts, which loadGLineModel
    ''' turns into the pane 2 grid. On any error the table is returned empty, but drafts already
    ''' added stay in the database.
    ''' </summary>
    Private Shared Function creationDocument(ByVal sFormUID As String) As Hashtable
        Dim waiter As New IXVINOR_Waiter.clsWaiter
        waiter.Show("Création des documents en cours." + Chr(13) + Chr(10) + "Merci de bien vouloir patienter...", "CC")

        ' Gathers model-order lines across all drafts. It is cleared whenever something fails, so
        ' the caller closes the form instead of offering closure.
        Dim htNotToAdd As New Hashtable
        Try
            Dim oDocument As Documents 'Variable qui permet de créer le document de copie
            Dim cFormActivites As Form 'Formulaire courant
            Dim gActivite As Grid
            Dim totalDoc As Integer = 0
            Dim htBPLines As Hashtable 'Variable qui permet de stocker les lignes déjà traitées

            cFormActivites = SBOforms.Item(sFormUID)
            'Si la ligne est lié par plusieurs activités, éviter de créer 
            'plusieurs lignes de détail dans les commandes multiples.
            Dim i As Integer
            Dim sCleAvecDocNum As String
            Dim strQ01 As String
            Dim strSErie As String
            Dim oRSDocStatus As Recordset

            totalDoc = 0
            gActivite = cFormActivites.Items.Item(sGActivites).Specific
            strQ01 = ""
            oRSDocStatus = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)

            'Récupère la série des commandes modèles
            strSErie = SD_One_Tools.clsParamGeneraux.SerieModele

            htBPLines = New Hashtable
            i = 0
            sCleAvecDocNum = ""
            ' First pass: one key per source document that has at least one row with a quantity to
            ' bill. Type "17" gives prefix "CC", any other type "FPP". For example, rows for
            ' document 452 of type 17 with quantities 2, 1 and 0 give the single key "CC-452". The
            ' key is also the value, so ContainsValue keeps Add from failing on a duplicate key.
            For i = 0 To gActivite.DataTable.Rows.Count - 1
                sCleAvecDocNum = IIf(gActivite.DataTable.GetValue("Type de document", i).ToString() = "17", "CC", "FPP") + "-" + gActivite.DataTable.GetValue("Document", i).ToString()
                'Si le document n'a pas était traité alors on le créer
                If htBPLines.ContainsValue(sCleAvecDocNum) = False And gActivite.DataTable.GetValue("Qté à facturer", i) > 0 Then
                    totalDoc += 1
                    htBPLines.Add(sCleAvecDocNum, sCleAvecDocNum)
                End If
            Next


            oDocument = SBOcomp.GetBusinessObject(BoObjectTypes.oDrafts)
            Dim sDocBase() As String
            Dim TypeB As String
            Dim DOCB As String
            Dim s As String

            ' One draft per source document. Hashtable enumeration order is not defined, so the
            ' drafts are not created in grid order.
            For Each s In htBPLines.Values

                oDocument = SBOcomp.GetBusinessObject(BoObjectTypes.oDrafts)

                ' The text after the dash is the document number that is put into the query.
                sDocBase = s.Split("-")
                TypeB = sDocBase(0)
                DOCB = sDocBase(1)
                ' Reads header and line data from reserve invoices (isIns = 'Y'), keeping only
                ' lines that an activity points at through U_IXVINOR_LinkOrdrL and
                ' U_IXVINOR_LinkedOrder. No activity columns are selected, so DISTINCT leaves one
                ' row per line even when several activities share it.
                strQ01 = _
"SELECT DISTINCT" & _
" T0.""DocEntry""," & _
" T0.""DocNum""," & _
" T0.""CardCode""," & _
" T0.""CardName""," & _
" T0.""CntctCode""," & _
" T0.""NumAtCard""," & _
" T0.""DocDueDate""," & _
" T2.""SeriesName""," & _
" T1.""LineNum""," & _
" T1.""ItemCode""," & _
" T1.""Price""," & _
" T1.""VatGroup""," & _
" T1.""DiscPrcnt""," & _
" T1.""U_IXVINOR_Dossier""," & _
" CAST(T1.""U_IXVINOR_LinkAct"" AS NVARCHAR(4000)) AS ""U_IXVINOR_LinkAct""" & _
" FROM OINV T0" & _
" INNER JOIN INV1 T1 ON T1.""DocEntry"" = T0.""DocEntry"" AND T0.""isIns"" = 'Y'" & _
" INNER JOIN NNM1 T2 ON T0.""Series"" = T2.""Series""" & _
" INNER JOIN OCLG T3 ON T3.""U_IXVINOR_LinkOrdrL"" = T1.""LineNum""" & _
" WHERE T0.""DocNum"" = " & DOCB & " AND T3.""U_IXVINOR_LinkedOrder"" = T0.""DocNum"""
                ' For "CC" keys every "INV" becomes "RDR", so OINV/INV1 turn into ORDR/RDR1 and
                ' the query reads sales orders, and the reserve-invoice condition is removed.
                If Not s.Contains("FPP") Then
                    strQ01 = strQ01.Replace("INV", "RDR").Replace(" AND T0.""isIns"" = 'Y'", "")
                End If
                Dim oDT As System.Data.DataTable

                ' Rows(0) needs at least one row. An empty result raises an exception, which ends
                ' the whole run with an empty return table.
                oDT = ADOTools.QueryToDataTable(ADOcnSBO, strQ01, "")

                Dim dr As DataRow
                'Récupère les informations de la ligne de commande modèle.
                dr = oDT.Rows(0)

                ' Every row belongs to the same document, so the first row supplies the header
                ' data.
                oDocument.CardCode = dr("CardCode")

                ' With "Factures", FPP sources give delivery-note drafts and CC sources give
                ' invoice drafts. "Bons de livraison" always gives delivery notes.
                Select Case CType(cFormActivites.Items.Item(sCBDoc).Specific, ComboBox).Value
                    Case "Factures"
                        If TypeB = "FPP" Then
                            oDocument.DocObjectCode = BoObjectTypes.oDeliveryNotes
                            oDocument.DocObjectCodeEx = "15"
                        Else
                            oDocument.DocObjectCode = BoObjectTypes.oInvoices
                            oDocument.DocObjectCodeEx = "13"
                        End If

                    Case "Bons de livraison"
                        oDocument.DocObjectCode = BoObjectTypes.oDeliveryNotes
                        oDocument.DocObjectCodeEx = "15"

                    Case Else
                        SBOTools.SetStatusBarMessage("ERREUR --> Pas possible", 20, True)
                End Select

                'Si c'est une commande modèle
                If dr("SeriesName") = strSErie And TypeB = "CC" Then
                    oDocument.CardName = dr("CardName")
                    oDocument.ContactPersonCode = dr("CntctCode")
                    oDocument.NumAtCard = dr("NumAtCard")
                    oDocument.DocDueDate = dr("DocDueDate")

                    CType(oDocument.UserFields.Fields.Item("U_IXVINOR_Dossier"), SAPbobsCOM.Field).Value = dr("U_IXVINOR_Dossier").ToString
                    oDocument.Comments = "Basé sur Commandes modèles clients " + dr("DocNum").ToString() + "."
                End If

                ' Correction Mantis 10987 - Procédure de facturation - problème de tri des lignes dans la facture temporaire
                ' L'idée est d'ajouter la ligne de texte juste après la ligne liée au document d'origine,
                ' pour ne pas être vulnérable à l'ajout imprévu d'autres lignes de texte.
                ' Vars pour stocker le Num de ligne de texte
                Dim htGText As New Hashtable
                Dim iTextLineIndex As Integer

                ' One draft line per source line. dr is reused as the loop variable, so the header
                ' row read above is no longer available.
                For Each dr In oDT.Rows
                    'Variables utilisés pour la boucle
                    Dim oDocBase As Documents = Nothing 'Document de base
                    Dim gTexte As String = "" 'Contient le texte à insérer dans les lignes de texte
                    Dim qVendues As Double = 0 'Stocke la quantité vendue
                    Dim total As Double = 0
                    Dim oDocumentLines As SAPbobsCOM.Document_Lines

                    oDocumentLines = oDocument.Lines
                    ' generationTxt fills qVendues and total ByRef, and writes the activity codes
                    ' into U_IXVINOR_LinkAct of the still-current draft line before the other line
                    ' fields are set.
                    gTexte = generationTxt(gActivite, qVendues, total, dr("ItemCode"), dr("DocNum"), dr("LineNum"), oDocumentLines, waiter)

                    ' When no activity row of this line has a quantity above zero, nothing is
                    ' added and the current line stays blank for the next source line.
                    If gTexte <> "" And qVendues <> 0 Then
                        ' A model-order line is copied by value instead of being linked. Its
                        ' "DocNum,LineNum" key, such as "1200,3", is recorded for the closure
                        ' step, and a repeated key would throw and abort the run.
                        If dr("SeriesName") = strSErie Then 'Si c'est une commande modèle
                            oDocumentLines.ItemCode = dr("ItemCode")
                            oDocumentLines.VatGroup = dr("VatGroup")
                            oDocumentLines.DiscountPercent = dr("DiscPrcnt")
                            oDocumentLines.UserFields.Fields.Item("U_IXVINOR_Dossier").Value = dr("U_IXVINOR_Dossier")
                            htNotToAdd.Add(dr("DocNum").ToString() + "," + dr("LineNum").ToString(), dr("DocNum").ToString() + "," + dr("LineNum").ToString())
                        Else
                            'Si on vend une facture de réserve ou une commande
                            Select Case TypeB
                                Case "FPP"
                                    oDocumentLines.BaseType = SAPbobsCOM.BoObjectTypes.oInvoices
                                    ' oDocBase is reset to Nothing at each row, so the base
                                    ' document is reloaded and its header user fields are copied
                                    ' onto the draft again for every line.
                                    If oDocBase Is Nothing Then
                                        oDocBase = SBOcomp.GetBusinessObject(BoObjectTypes.oInvoices)
                                        If oDocBase.GetByKey(CInt(dr("DocEntry"))) = False Then
                                            Throw New Exception("Impossible d'acceder au document de base")
                                        End If
                                        SBOTools.DI.UserFieldsCopy(oDocBase, oDocument, True)
                                    End If
                                Case Else
                                    oDocumentLines.BaseType = SAPbobsCOM.BoObjectTypes.oOrders
                                    If oDocBase Is Nothing Then
                                        oDocBase = SBOcomp.GetBusinessObject(BoObjectTypes.oOrders)
                                        If oDocBase.GetByKey(CInt(dr("DocEntry"))) = False Then
                                            Throw New Exception("Impossible d'acceder au document de base")
                                        End If
                                        SBOTools.DI.UserFieldsCopy(oDocBase, oDocument, True)
                                    End If
                            End Select

                            ' Links the draft line to the source line, so that adding the draft
                            ' draws on that order or reserve invoice line.
                            oDocumentLines.BaseEntry = dr("DocEntry")
                            oDocumentLines.BaseLine = dr("LineNum")

                            ' Finds the source line with the same LineNum and copies its user
                            ' fields onto the draft line.
                            If Not oDocBase Is Nothing Then
                                For ibp As Integer = 0 To oDocBase.Lines.Count - 1
                                    oDocBase.Lines.SetCurrentLine(ibp)
                                    If oDocBase.Lines.LineNum = dr("LineNum") Then
                                        SBOTools.DI.UserFieldsCopy(oDocBase.Lines, oDocumentLines, True)
                                    End If
                                Next
                            End If
                        End If

                        ' The quantity and line total are the sums from generationTxt. For
                        ' example, activities with quantities 1.5 and 2 at a price of 60 give
                        ' quantity 3.5 and total 210.
                        oDocumentLines.Quantity = qVendues
                        oDocumentLines.LineTotal = total

                        iTextLineIndex = oDocumentLines.LineNum

                        ' Add appends a new empty line and makes it current, so the line just
                        ' filled is now at index Count - 2.
                        oDocumentLines.Add()
                        htGText.Add(oDocumentLines.Count - 2, dr("LineNum"))

                        'Ajout une ligne de commentaire lié la vente de la facture.-------------
                        ' Correction Mantis 10987
                        Dim bp As SAPbobsCOM.Document_SpecialLines = oDocument.SpecialLines

                        ' The activity text goes in a text line placed after the line just
                        ' written, that is one below the new current line's number, instead of at
                        ' the end of the draft.
                        bp.LineType = SAPbobsCOM.BoDocSpecialLineType.dslt_Text
                        bp.LineText = gTexte
                        ' Correction Mantis 10987
                        bp.AfterLineNumber = oDocumentLines.LineNum - 1
                        bp.Add()

                    End If
                Next

                ' A draft is added only when lines were built. If the add fails, the DI error is
                ' shown and an empty table is returned, while drafts from earlier keys remain.
                If oDocument.Lines.Count > 0 Then
                    lRetCode = oDocument.Add()

                    If lRetCode <> 0 Then
                        SBOcomp.GetLastError(lRetCode, sErr)
                        SBOTools.SetStatusBarMessage(sErr, 20, True)
                        waiter.Close()
                        htNotToAdd.Clear()
                        Return htNotToAdd
                    End If

                    ' The new draft opens in the Drafts form for review. Adding it from there
                    ' raises the form data event that formDataEvent handles.
                    Dim newKey As String = SBOcomp.GetNewObjectKey
                    SBOapp.OpenForm(BoFormObjectEnum.fo_Drafts, "", newKey)
                End If
            Next

        Catch ex As Exception
            ' Any exception in the loop clears the model-line list. The waiter is then closed
            ' below.
            SBOTools.SetStatusBarMessage("SD-One : frmAssistantFacturation.creationDocument : " + ex.Message, 20, True)
            htNotToAdd.Clear()
        End Try
        waiter.Close()
        Return htNotToAdd
    End Function

    ''' <summary>
    ''' Scans every grid row matching the item, order number and line. It adds their quantities and
    ''' amounts to the ByRef totals, appends their activity codes to the line's U_IXVINOR_LinkAct,
    ''' and returns one text paragraph per activity.
    ''' </summary>
    Private Shared Function generationTxt(ByRef gActivites As SAPbouiCOM.Grid, ByRef totalQuantite As Double, ByRef totalPrix As Double, ByVal sItemCode As String, ByVal sNumCommande As Integer, ByVal iNumLigne As Integer, ByRef line As SAPbobsCOM.Document_Lines, ByRef waiter As IXVINOR_Waiter.clsWaiter) As String
        Dim gTexte As String = ""
        Dim i As Integer
        Dim j As Integer

        'Variables utilisés pour parcourir la boucle ci-dessous
        Dim ActItem As String 'Contient le code article de l'activité
        Dim ActDoc As Integer
        Dim ActLigne As Integer
        Dim ActNumType As Integer
        Dim quantite As Double
        Dim Total As Double
        Dim vDate As Date
        Dim hDebut As Integer
        Dim hFin As Integer
        Dim oRs As Recordset

        Dim minutes As Integer
        Dim sqlQ01 As String
        Dim lieu As String

        i = 0
        j = 0

        ' Rows match on item, document number and line number only, not on the document type.
        For i = 0 To gActivites.DataTable.Rows.Count - 1
            With gActivites
                ActItem = CType(gActivites.DataTable.GetValue("Article", i), String)
                ActDoc = CType(gActivites.DataTable.GetValue("Document", i), Integer)
                ActLigne = CType(gActivites.DataTable.GetValue("Ligne", i), Integer)
                ActNumType = CType(gActivites.DataTable.GetValue("Activité", i), Integer)


                If sItemCode = ActItem And sNumCommande = ActDoc And iNumLigne = ActLigne Then
                    quantite = .DataTable.GetValue("Qté à facturer", i)
                    Total = .DataTable.GetValue("Facturation HT", i)
                    'Faire un test sur la quantité, si elle est = à 0 alors on ne rentre pas dans la boucle
                    If quantite > 0 Then
                        j += 1
                        totalQuantite += quantite
                        ' The amount is accumulated as unit billing × quantity, so total ends as
                        ' the line total, not a unit price.
                        totalPrix += Total * quantite

                        ' Each matching activity is read again from OCLG for its times and
                        ' details. "Ville" is filled only when Location is -2, and is empty
                        ' otherwise.
                        oRs = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
                        sqlQ01 = _
"SELECT" & _
" T0.""ClgCode""," & _
" T0.""BeginTime""," & _
" T0.""ENDTime""," & _
" T0.""Details""," & _
" CASE WHEN COALESCE(T0.""Location"", -1) = -2 THEN CAST(COALESCE(T0.""City"", '') AS NVARCHAR(50)) END AS ""Ville""" & _
" FROM OCLG T0" & _
" LEFT JOIN OCLO T1 ON T0.""Location"" = T1.""Code""" & _
" INNER JOIN OCRD T2 ON T0.""CardCode"" = T2.""CardCode""" & _
" WHERE T0.""ClgCode"" = " & ActNumType.ToString

                        oRs.DoQuery(sqlQ01)

                        ' Paragraphs for successive activities are separated by CR LF.
                        If gTexte <> "" Then
                            gTexte += (Chr(13) + Chr(10))
                        End If
                        gTexte += "- Intervention n°" + oRs.Fields.Item("ClgCode").Value.ToString()
                        gTexte += " de " + .DataTable.GetValue("Traité par", i).ToString()

                        vDate = .DataTable.GetValue("Date", i)
                        ' Day and month are written without zero padding.
                        gTexte += " le " + vDate.Day.ToString() + "/" + vDate.Month.ToString() + "/" + vDate.Year.ToString()

                        ' BeginTime is read as hours × 100 + minutes. For example, 930 gives 9 and
                        ' 30, shown as "9h30", 905 shows "9h05" and 1400 shows "14h00".
                        hDebut = System.Math.Truncate(oRs.Fields.Item("BeginTime").Value / 100)
                        minutes = oRs.Fields.Item("BeginTime").Value - (hDebut * 100)

                        If (minutes = 0) Then
                            gTexte += " de " + hDebut.ToString() + "h00"
                        ElseIf (minutes < 10) Then
                            gTexte += " de " + hDebut.ToString() + "h0" + minutes.ToString()
                        Else
                            gTexte += " de " + hDebut.ToString() + "h" + minutes.ToString()
                        End If

                        ' The end time is split and formatted the same way.
                        hFin = System.Math.Truncate(oRs.Fields.Item("ENDTime").Value / 100)
                        minutes = oRs.Fields.Item("ENDTime").Value - (hFin * 100)

                        If (minutes = 0) Then
                            gTexte += " à " + hFin.ToString() + "h00"
                        ElseIf (minutes < 10) Then
                            gTexte += " à " + hFin.ToString() + "h0" + minutes.ToString()
                        Else
                            gTexte += " à " + hFin.ToString() + "h" + minutes.ToString()
                        End If

                        ' Nothing is appended when no city was returned.
                        lieu = oRs.Fields.Item("Ville").Value.ToString

                        If lieu <> "" Then
                            gTexte += (" à " + oRs.Fields.Item("Ville").Value)
                        End If


                        ' The first code is written as is and later ones are appended with " - ",
                        ' as in "120 - 134". MAJActivites splits this text on the dash.
                        If line.UserFields.Fields.Item("U_IXVINOR_LinkAct").Value = "" Then
                            line.UserFields.Fields.Item("U_IXVINOR_LinkAct").Value = oRs.Fields.Item("ClgCode").Value.ToString()
                        Else
                            line.UserFields.Fields.Item("U_IXVINOR_LinkAct").Value += " - " + oRs.Fields.Item("ClgCode").Value.ToString()
                        End If


                    End If
                End If
            End With
        Next
        Return gTexte
    End Function

    Private Shared Sub resizeForm(ByVal sFormUID As String)
        ' The layout depends on the current form size. Only the search frame, sVisu and bReduire
        ' are moved.
        Dim oForm As Form = SBOforms.Item(sFormUID)
        Dim fHeight As Integer
        Dim fWidth As Integer

        fHeight = oForm.Height
        fWidth = oForm.Width

        ' The Recherche frame spans the width inside the borders and ends 3 units above the
        ' document-type combo.
        With oForm.Items.Item("Recherche")
            .Left = bord
            .Top = bord
            .Height = oForm.Items.Item(sCBDoc).Top - bord - 3
            .Width = fWidth - 2 * bord
        End With

        With oForm.Items.Item(sSVisu)
            ' sVisu is centred at lSVisu percent of the width. For example, a width of 600 and an
            ' item 100 wide give a Left of 291 - 50 = 241.
            .Left = CInt(lSVisu * fWidth / 100) - CInt(.Width / 2)
            .Top = tSVisu * fHeight / 100
        End With

        ' bReduire is kept 5 units to the left of bDeveloppe.
        With oForm.Items.Item(sBRed)
            .Left = oForm.Items.Item(sBDev).Left - 5 - .Width
        End With

    End Sub

    ''' <summary>
    ''' Column titles must match the aliases of the queries that filled the grid. A missing title
    ''' raises an exception, which is shown in the status bar and leaves the remaining columns
    ''' unset.
    ''' </summary>
    Private Shared Sub initGridColonne(ByVal sFormUID As String, ByVal sGridUID As String)
        Try

            Dim oGrid As Grid = SBOforms.Item(sFormUID).Items.Item(sGridUID).Specific
            Dim gCol As GridColumns = oGrid.Columns

            Select Case sGridUID
                ' Activity grid: only "Facturation HT" and "Qté à facturer" stay editable, and
                ' MAJQuantite reacts to the latter.
                Case sGActivites
                    'Initialisation de la grille des activités------------------------------------------------------
                    gCol.Item("Dossier").Editable = False

                    gCol.Item("Type de document").Editable = False
                    gCol.Item("Type de document").Type = BoGridColumnType.gct_ComboBox
                    Dim oGCCombo As ComboBoxColumn
                    oGCCombo = gCol.Item("Type de document")
                    oGCCombo.DisplayType = BoComboDisplayType.cdt_Description


                    ' The combo shows the descriptions and the grid keeps the stored values, so
                    ' "Type de document" still holds the codes read by creationDocument and
                    ' beforeItemEvent.
                    Dim UFD1 As Dictionary(Of String, String)
                    ' The type combo shows the valid-value descriptions of OCLG field
                    ' IXVINOR_LinkedObj.
                    UFD1 = clsUFD1.FieldValues("OCLG", "IXVINOR_LinkedObj")
                    Dim key As String

                    For Each key In UFD1.Keys
                        oGCCombo.ValidValues.Add(key, UFD1(key))
                    Next

                    gCol.Item("Document").Editable = False
                    CType(gCol.Item("Document"), EditTextColumn).LinkedObjectType = 17
                    gCol.Item("Ligne").Editable = False
                    gCol.Item("Ligne").Visible = False
                    gCol.Item("Client").Editable = False
                    CType(gCol.Item("Client"), EditTextColumn).LinkedObjectType = 2
                    gCol.Item("Nom Client").Editable = False
                    gCol.Item("Activité").Editable = False
                    CType(gCol.Item("Activité"), EditTextColumn).LinkedObjectType = 33
                    gCol.Item("Tâche").Editable = False
                    gCol.Item("Date").Editable = False
                    gCol.Item("Heures effectives").Editable = False
                    gCol.Item("Heures effectives").RightJustified = True
                    gCol.Item("Article").Editable = False
                    gCol.Item("Désignation article").Editable = False
                    CType(gCol.Item("Article"), EditTextColumn).LinkedObjectType = 4
                    gCol.Item("Prix Unitaire Remisé").Editable = False
                    gCol.Item("Prix Unitaire Remisé").RightJustified = True
                    gCol.Item("Remise").Editable = False
                    gCol.Item("Remise").RightJustified = True
                    gCol.Item("Facturation HT").RightJustified = True
                    gCol.Item("Traité par").Editable = False
                    gCol.Item("Qté Doc").Editable = False
                    gCol.Item("Qté Doc").RightJustified = True
                    gCol.Item("Qté restante").Editable = False
                    gCol.Item("Qté restante").RightJustified = True
                    gCol.Item("Unité de vente").Editable = False
                    gCol.Item("Qté à facturer").RightJustified = True

                    oGrid.CollapseLevel = 3 ' Regroupement sur les trois premières colonnes
                    oGrid.AutoResizeColumns()
                    oGrid.SelectionMode = BoMatrixSelect.ms_Auto

                Case sGLineModel
                    'Initialisation de la grille LineModel----------------------------------------------------------
                    gCol.Item("Commande Modèle + Client").Editable = False
                    gCol.Item("Ligne").Editable = False
                    gCol.Item("Code Article").Editable = False
                    gCol.Item("Nom Article").Editable = False

                    ' As a check box column, each cell reads "Y" when ticked, which
                    ' fermetureLignes tests.
                    gCol.Item("Clôturer la ligne").Type = BoGridColumnType.gct_CheckBox
                    Dim oGChk As CheckBoxColumn

                    oGChk = gCol.Item("Clôturer la ligne")

                    oGrid.CollapseLevel = 1
                    oGrid.AutoResizeColumns()

                ' Text grid: the sequence and order columns stay hidden but are kept for the
                ' grouping and ordering.
                Case sGTexte
                    'Initialisation de la grille TEXTE--------------------------------------------------------------
                    gCol.Item("Dossier").Editable = False
                    gCol.Item("Commande").Editable = False
                    CType(gCol.Item("Commande"), EditTextColumn).LinkedObjectType = 17
                    gCol.Item("Texte").Editable = False
                    gCol.Item("Séquence").Editable = False
                    gCol.Item("Séquence").Visible = False
                    gCol.Item("Après la ligne").Editable = False
                    gCol.Item("Après la ligne").Visible = False
                    gCol.Item("Ordre").Editable = False
                    gCol.Item("Ordre").Visible = False

                    oGrid.CollapseLevel = 2
                    oGrid.AutoResizeColumns()

            End Select

            gCol = Nothing
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("SD-One : frmAssistantFacturation.initGridColonne : " + ex.Message + " (Stacktrace=" + ex.StackTrace + ")", 20, True)
        End Try
    End Sub

    ''' <summary>
    ''' Closes every activity listed in the lines' U_IXVINOR_LinkAct of the added document and links
    ''' it to that document. Returns False on the first failure; activities updated before that stay
    ''' closed.
    ''' </summary>
    Private Shared Function MAJActivites(ByVal formType As String, ByVal sFormUID As String, ByVal docEntry As String) As Boolean
        Try
            Dim oDocuments As SAPbobsCOM.Documents
            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(sFormUID)
            Dim prefixDocType As String
            Dim docType As Integer = 0
            Dim j As Integer
            Dim d_Lines As SAPbobsCOM.Document_Lines
            Dim sLinkAct As String
            Dim parts() As String
            Dim part As String

            docType = 0
            prefixDocType = ""

            ' The form type picks the business object, the DocType written to each activity and
            ' the message prefix. Any other type fails at once.
            Select Case formType
                Case "133"
                    oDocuments = SBOcomp.GetBusinessObject(BoObjectTypes.oInvoices)
                    docType = SAPbobsCOM.BoObjectTypes.oInvoices
                    prefixDocType = "La facture "

                Case "140"
                    oDocuments = SBOcomp.GetBusinessObject(BoObjectTypes.oDeliveryNotes)
                    docType = SAPbobsCOM.BoObjectTypes.oDeliveryNotes
                    prefixDocType = "Le BL "
                Case Else
                    SBOTools.SetStatusBarMessage("Il n'y a pas le bon type de formulaire", 20, True)
                    Return False
            End Select

            ' docEntry is the string taken from the ObjectKey XML and is converted for GetByKey.
            If oDocuments.GetByKey(docEntry) = False Then
                Throw New Exception(prefixDocType + "avec le DocEntry n°" + docEntry.ToString() + " n'est pas accessible : " + SBOTools.SBOcomp.GetLastErrorDescription)
            End If

            d_Lines = oDocuments.Lines

            ' Every line of the added document is checked, and lines without linked activities are
            ' skipped.
            For j = 0 To d_Lines.Count - 1
                d_Lines.SetCurrentLine(j)

                sLinkAct = CType(d_Lines.UserFields.Fields.Item("U_IXVINOR_LinkAct").Value, String)

                'Si le champ des activités liées n'est pas vide alors faire
                If sLinkAct <> "" Then
                    ' "120 - 134" splits into "120 " and " 134". The conversion accepts the
                    ' surrounding spaces, but a non-numeric part throws and stops the run.
                    parts = sLinkAct.Split("-")

                    For Each part In parts
                        'Clôturer l'activité
                        Dim actEntry As Integer = CType(part, Integer)
                        Dim oAct As SAPbobsCOM.Contacts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContacts)

                        If oAct.GetByKey(actEntry) = False Then
                            Throw New Exception("L'activité n°" + part + " n'est pas accessible : " + SBOTools.SBOcomp.GetLastErrorDescription)
                        End If

                        ' Each activity is linked to the added document by type and entry, then
                        ' closed. The first update that fails stops the remaining ones.
                        oAct.DocType = docType
                        oAct.DocEntry = docEntry
                        oAct.Closed = SAPbobsCOM.BoYesNoEnum.tYES

                        If oAct.Update() <> 0 Then
                            Throw New Exception("L'activité n°" + part + " ne peut pas être mis à jour pour la raison suivante : " + SBOTools.SBOcomp.GetLastErrorDescription)
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("ERREUR sur la mise à jour des activités : " + ex.Message, 20, True)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Selection is toggled on leaf rows only, and clicks on group headers are ignored.
    ''' </summary>
    Private Shared Sub GridSelect(ByVal sFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        Dim gL As Grid = SBOforms.Item(sFormUID).Items.Item(pEvent.ItemUID).Specific

        If gL.Rows.SelectedRows.Count = 0 Then
            If gL.Rows.IsLeaf(pEvent.Row) Then
                gL.Rows.SelectedRows.Add(pEvent.Row)
            End If
        Else
            ' Looks through the current selection for the clicked row. For example, with rows 4
            ' and 7 selected, clicking 7 removes it and clicking 9 adds it.
            If gL.Rows.IsLeaf(pEvent.Row) Then
                Dim x As Integer = 0
                Dim aux As Object = gL.Rows.SelectedRows.Item(x, BoOrderType.ot_SelectionOrder)
                While aux <> pEvent.Row And x < gL.Rows.SelectedRows.Count - 1
                    x += 1
                    aux = gL.Rows.SelectedRows.Item(x, BoOrderType.ot_SelectionOrder)
                End While
                If aux = pEvent.Row Then
                    gL.Rows.SelectedRows.Remove(aux)
                Else
                    gL.Rows.SelectedRows.Add(pEvent.Row)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Loading happens only for the "menu" entry point on pane 1, and other cases do nothing.
    ''' </summary>
    Private Shared Sub filtrer(ByVal sFormUID As String)
        Dim oForm As Form = SBOforms.Item(sFormUID)

        Dim entryPoint As String = oForm.DataSources.UserDataSources.Item("ptEntree").ValueEx
        Select Case entryPoint
            Case "menu"
                Select Case oForm.PaneLevel
                    Case 1
                        'Masque le bouton Visualise... et affiche le gActivite
                        SBOforms.Item(sFormUID).Items.Item(sGActivites).Visible = True
                        SBOforms.Item(sFormUID).Items.Item(sSVisu).Visible = False
                        SBOforms.Item(sFormUID).Items.Item(sBDev).Visible = True
                        SBOforms.Item(sFormUID).Items.Item(sBRed).Visible = True

                        ' Shows the activity grid and its expand and collapse buttons, then loads
                        ' it, filtered if estFiltrable allows.
                        loadGActivites(sFormUID, estFiltrable(sFormUID))
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' The filter counts as set when both dates are filled or when any of folder, manager or
    ''' customer is chosen. A single date on its own is not enough.
    ''' </summary>
    Private Shared Function estFiltrable(ByVal sFormUID As String) As Boolean
        Dim oUDS As UserDataSources = SBOforms.Item(sFormUID).DataSources.UserDataSources

        Dim DateDeb As Object = oUDS.Item("DateDeb").ValueEx
        Dim DateFin As Object = oUDS.Item("DateFin").ValueEx

        Dim Dossier As Object = oUDS.Item("Dossier").ValueEx
        Dim Resp As Object = oUDS.Item("Resp").ValueEx
        Dim Client As Object = oUDS.Item("Client").ValueEx

        Return ((DateDeb <> "" And DateFin <> "") Or Dossier <> "" Or Resp <> "" Or Client <> "")
    End Function

    ''' <summary>
    ''' Clears all five filter sources. loadGActivites calls it when a filtered query returns
    ''' nothing.
    ''' </summary>
    Private Shared Sub initFiltre(ByVal sFormUID As String)
        Dim oUDS As UserDataSources = SBOforms.Item(sFormUID).DataSources.UserDataSources

        oUDS.Item("DateDeb").ValueEx = ""
        oUDS.Item("DateFin").ValueEx = ""

        oUDS.Item("Dossier").ValueEx = ""
        oUDS.Item("Resp").ValueEx = ""
        oUDS.Item("Client").ValueEx = ""

        oUDS = Nothing
    End Sub

    ''' <summary>
    ''' Fills the three filter combos from the activity query, using a select list of its own and
    ''' keeping the same base query as the grid.
    ''' </summary>
    Private Shared Sub loadChampsFiltre(ByVal sFormUID As String)
        Dim cbDossier As ComboBox
        Dim cbResp As ComboBox
        Dim cbClient As ComboBox
        Dim sReq As String
        Dim oDT As System.Data.DataTable
        Dim dr As DataRow
        Dim libelle As String
        Dim Dossier As String
        Dim resp As String
        Dim nomClient As String
        Dim codeClient As String
        Dim codeResp As String
        Dim slDossier As SortedList(Of String, String)
        Dim slResp As SortedList(Of String, String)
        Dim slClient As SortedList(Of String, String)
        Dim i As Integer
        Dim key As String

        Try

            SBOforms.Item(sFormUID).Items.Item(sTDossier).DisplayDesc = True
            cbDossier = SBOforms.Item(sFormUID).Items.Item(sTDossier).Specific
            If SBOcomp.Version >= "882000" Then
                cbDossier.ExpandType = BoExpandType.et_ValueOnly
            End If

            ' A blank first entry lets the user choose "no filter".
            cbDossier.ValidValues.Add("", "")
            slDossier = New SortedList(Of String, String)

            SBOforms.Item(sFormUID).Items.Item(sTResp).DisplayDesc = True
            cbResp = SBOforms.Item(sFormUID).Items.Item(sTResp).Specific
            If SBOcomp.Version >= "882000" Then
                cbResp.ExpandType = BoExpandType.et_ValueOnly
            End If

            cbResp.ValidValues.Add("", "")
            slResp = New SortedList(Of String, String)

            SBOforms.Item(sFormUID).Items.Item(sTClient).DisplayDesc = True
            cbClient = SBOforms.Item(sFormUID).Items.Item(sTClient).Specific
            If SBOcomp.Version >= "882000" Then
                cbClient.ExpandType = BoExpandType.et_ValueOnly
            End If

            cbClient.ValidValues.Add("", "")
            slClient = New SortedList(Of String, String)

            sReq = TransformReqForCompatibiliy(My.Resources.res_AssistantFacturation.Req_LoadActivites.Replace(My.Resources.res_AssistantFacturation.StrRemplace_Select, My.Resources.res_AssistantFacturation.StrSelect_LoadChampFiltre), True, False, False)
            oDT = ADOTools.QueryToDataTable(ADOcnSBO, sReq, "")

            i = 0
            For Each dr In oDT.Rows
                libelle = dr("Libelle")
                ' SortedList keys give alphabetical order and one entry per label. When two codes
                ' share a label, such as two customers with the same name, only the first code
                ' read is kept.
                If slDossier.ContainsKey(libelle) = False Then
                    Dossier = dr("Dossier")
                    slDossier.Add(libelle, Dossier)
                End If

                resp = dr("Responsable")
                If slResp.ContainsKey(resp) = False Then
                    codeResp = dr("empId")
                    slResp.Add(resp, codeResp)
                End If

                nomClient = dr("CardName")
                If slClient.ContainsKey(nomClient) = False Then
                    codeClient = dr("CardCode")
                    slClient.Add(nomClient, codeClient)
                End If
            Next

            ' Each combo stores the code as the value and shows the label as its description.
            For Each key In slDossier.Keys
                cbDossier.ValidValues.Add(slDossier(key), key)
            Next

            For Each key In slResp.Keys
                cbResp.ValidValues.Add(slResp(key), key)
            Next

            For Each key In slClient.Keys
                cbClient.ValidValues.Add(slClient(key), key)
            Next

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("SD-One : frmAssistantFacturation.loadChampsFiltre : " + ex.Message + " (Stacktrace=" + ex.StackTrace + ")", 20, True)
        End Try

    End Sub

    ''' <summary>
    ''' Returns 0 when the base query is empty, 1 when the filter gave no rows and was dropped, and
    ''' 2 when the grid was loaded as asked. An exception also yields the default 0.
    ''' </summary>
    Private Shared Function loadGActivites(ByVal sFormUID As String, ByVal estFiltrer As Boolean) As Integer
        SBOforms.Item(sFormUID).Freeze(True)

        Try
            Dim sReq As String
            Dim oRs As Recordset
            Dim gActivites As Grid

            Dim sFilter As String

            sReq = TransformReqForCompatibiliy(My.Resources.res_AssistantFacturation.Req_LoadActivites.Replace(My.Resources.res_AssistantFacturation.StrRemplace_Select, My.Resources.res_AssistantFacturation.StrSelect_LoadGRActivites), True, False, False)

            oRs = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRs.DoQuery(sReq)

            If oRs.RecordCount = 0 Then
                SBOforms.Item(sFormUID).Freeze(False)
                Return 0
            End If

            ' Filters are appended as AND clauses, so the base query must end in a WHERE clause
            ' that uses the aliases Act, Per and Par.
            sFilter = sReq

            If estFiltrer Then
                With SBOforms.Item(sFormUID).DataSources.UserDataSources
                    Dim dlDD As Date = SBOTools.DStr2Date(.Item("DateDeb").ValueEx)
                    Dim dlDF As Date = SBOTools.DStr2Date(.Item("DateFin").ValueEx)

                    If .Item("DateDeb").ValueEx <> "" And .Item("DateFin").ValueEx <> "" Then
                        ' The date range is applied to the activity's Recontact date, and only
                        ' when both bounds are set.
                        sFilter = sFilter + " AND ""Act"".""Recontact"" BETWEEN '" + SBOTools.Date2Str(dlDD) + "' AND '" + SBOTools.Date2Str(dlDF) + "'"
                    End If

                    Dim dl As String
                    dl = .Item("Dossier").ValueEx
                    If dl <> "" Then
                        ' Single quotes are doubled inside the string literals, and the manager is
                        ' forced to an integer.
                        sFilter = sFilter + " AND ""Act"".""U_IXVINOR_Dossier"" = '" + dl.Replace("'", "''") + "'"
                    End If

                    dl = .Item("Resp").ValueEx
                    If dl <> "" Then
                        sFilter = sFilter + " AND ""Per"".""empID"" = " + CInt(dl).ToString()
                    End If

                    dl = .Item("Client").ValueEx
                    If dl <> "" Then
                        sFilter = sFilter + " AND ""Par"".""CardCode"" = '" + dl.Replace("'", "''") + "'"
                    End If
                End With
            End If

            gActivites = SBOforms.Item(sFormUID).Items.Item(sGActivites).Specific
            gActivites.SelectionMode = BoMatrixSelect.ms_None

            ' The rows are sorted on the first five columns, which the grid's three-level grouping
            ' relies on.
            gActivites.DataTable.ExecuteQuery(sFilter + vbCrLf + "ORDER BY 1, 2, 3, 4, 5")

            'Si en affichant les activités filtrées, le résultat n'est pas
            'concluant alors retirer le filtre et afficher toutes les activités
            If gActivites.DataTable.GetValue("Dossier", 0) = "" Then
                initFiltre(sFormUID)
                SBOapp.MessageBox("Le filtre a été désactivé car il n'y a pas de résultat")
                gActivites.DataTable.ExecuteQuery(sReq + vbCrLf + "ORDER BY 1, 2, 3, 4, 5")

                initGridColonne(sFormUID, sGActivites)

                SBOforms.Item(sFormUID).Freeze(False)
                Return 1
            End If

            initGridColonne(sFormUID, sGActivites)

            SBOforms.Item(sFormUID).Freeze(False)
            Return 2

        Catch ex As Exception
            LogError("frmAssistantFacturation.loadGActivites", ex)
            SBOforms.Item(sFormUID).Freeze(False)
        End Try
    End Function

    ''' <summary>
    ''' Recomputes "Qté restante" for every row of the edited row's document line. It subtracts the
    ''' sum of all their "Qté à facturer" from "Qté Doc" and floors the result at zero. For example,
    ''' with Qté Doc 10, quantities 3 and 4 leave 3 on both rows, while 6 and 7 leave 0.
    ''' </summary>
    Private Shared Sub MAJQuantite(ByVal sFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        Dim gActivites As SAPbouiCOM.Grid
        Dim iDoc As Integer
        Dim iLigne As Integer
        Dim i As Integer
        Dim sTotalQuantite As Double
        Dim sRestant As Double

        Try
            gActivites = SBOforms.Item(sFormUID).Items.Item(sGActivites).Specific

            With gActivites
                ' The event row is a grid row, so it is mapped to its DataTable row before reading
                ' the document and line.
                iDoc = CType(.DataTable.GetValue("Document", .GetDataTableRowIndex(pEvent.Row)), Integer)
                iLigne = CType(.DataTable.GetValue("Ligne", .GetDataTableRowIndex(pEvent.Row)), Integer)
                sTotalQuantite = 0

                For i = 0 To .DataTable.Rows.Count - 1
                    If .DataTable.GetValue("Document", i) = iDoc And .DataTable.GetValue("Ligne", i) = iLigne Then
                        sTotalQuantite = sTotalQuantite + .DataTable.GetValue("Qté à facturer", i)
                    End If
                Next

                For i = 0 To .DataTable.Rows.Count - 1
                    If .DataTable.GetValue("Document", i) = iDoc And .DataTable.GetValue("Ligne", i) = iLigne Then
                        sRestant = .DataTable.GetValue("Qté Doc", i) - sTotalQuantite

                        If sRestant < 0 Then
                            .DataTable.SetValue("Qté restante", i, 0)
                        Else
                            .DataTable.SetValue("Qté restante", i, sRestant)
                        End If
                    End If
                Next
            End With
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("SD-One : frmAssistantFacturation.MAJQuantite : " + ex.Message + " (Stacktrace=" + ex.StackTrace + ")", 20, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the number of rows the existing-activities query gives. load refuses to open the
    ''' form when it is zero.
    ''' </summary>
    Private Shared Function activitesExistant() As Integer
        Dim sSQLReq As String
        Dim Recordset As SAPbobsCOM.Recordset
        sSQLReq = TransformReqForCompatibiliy(My.Resources.res_AssistantFacturation.Req_ActivitesExistantes, True, False, False)

        Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        Recordset.DoQuery(sSQLReq)
        Return Recordset.RecordCount
    End Function

    ''' <summary>
    ''' Builds one OR'd condition per "DocNum,LineNum" key. For example, "1200,3" and "1200,5" give
    ''' (DocNum 1200 AND LineNum 3) OR (DocNum 1200 AND LineNum 5). htLines must not be empty, or
    ''' the query would end in a bare WHERE, and the caller only calls it when Count &gt; 0.
    ''' </summary>
    Private Shared Sub loadGLineModel(ByVal sFormUID As String, ByRef htLines As Hashtable)
        SBOforms.Item(sFormUID).Freeze(True)

        Dim sReq As String
        Dim gLinesModel As Grid
        Dim first As Integer

        sReq = TransformReqForCompatibiliy(My.Resources.res_AssistantFacturation.Req_GLineModel, True, False, False) + " WHERE "

        first = 0
        For Each key As String In htLines.Values
            Dim DOCB As String
            Dim BPLine As String
            Dim parts() As String = key.Split(",")

            DOCB = parts(0)
            BPLine = parts(1)
            If first <> 0 Then
                sReq = sReq + " OR "
            End If
            sReq = sReq + "(T0.""DocNum"" = " + DOCB + " AND T1.""LineNum"" = " + BPLine + ")"
            first += 1
        Next

        gLinesModel = SBOforms.Item(sFormUID).Items.Item(sGLineModel).Specific

        gLinesModel.DataTable.ExecuteQuery(sReq)
        initGridColonne(sFormUID, sGLineModel)

        SBOforms.Item(sFormUID).Freeze(False)
    End Sub

    ''' <summary>
    ''' Only ticked rows are closed. The order number is the part of "Commande Modèle + Client"
    ''' before the dash, and its DocEntry is found through clsDocs.
    ''' </summary>
    Private Shared Sub fermetureLignes(ByVal sFormUID As String)
        Dim gLinesModel As Grid = SBOforms.Item(sFormUID).Items.Item(sGLineModel).Specific

        Dim i As Integer
        For i = 0 To gLinesModel.DataTable.Rows.Count - 1
            If gLinesModel.DataTable.GetValue("Clôturer la ligne", i) = "Y" Then
                ' Each ticked row reloads its order, so several lines of one order are closed by
                ' separate updates.
                Dim oDocModel As Documents = SBOcomp.GetBusinessObject(BoObjectTypes.oOrders)
                oDocModel.GetByKey(clsDocs.GetDocEntry("RDR", gLinesModel.DataTable.GetValue("Commande Modèle + Client", i).ToString.Split("-")(0)))

                Dim Lines As SAPbobsCOM.Document_Lines
                Dim j As Integer

                Lines = oDocModel.Lines
                ' Finds the order line by LineNum, closes it and updates the order. A failed
                ' update is only reported, and the next ticked row is still processed.
                For j = 0 To Lines.Count - 1
                    Lines.SetCurrentLine(j)
                    If Lines.LineNum = CInt(gLinesModel.DataTable.GetValue("Ligne", i).ToString) Then
                        Lines.LineStatus = SAPbobsCOM.BoStatus.bost_Close
                        lRetCode = oDocModel.Update()

                        If lRetCode = 0 Then
                            Exit For
                        Else
                            SBOTools.SetStatusBarMessage("La clôture de la ligne a échoué", 20, True)
                        End If
                        Exit For
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns False without touching the grid when the selected documents have no text lines.
    ''' </summary>
    Private Shared Function loadGTexte(ByVal sFormUID As String) As Boolean
        SBOforms.Item(sFormUID).Freeze(True)

        Dim sReq As String
        Dim gActivites As Grid
        Dim gTexte As Grid
        Dim i As Integer
        Dim oRs As Recordset
        Dim isCount As Boolean

        sReq = TransformReqForCompatibiliy(My.Resources.res_AssistantFacturation.Req_GText, True, False, False) + " WHERE ("

        gActivites = SBOforms.Item(sFormUID).Items.Item(sGActivites).Specific

        i = 0
        isCount = False
        ' Each row with a quantity to bill adds its "Commande" number to the OR list. Duplicate
        ' numbers just repeat the same condition.
        For i = 0 To gActivites.DataTable.Rows.Count - 1
            If gActivites.DataTable.GetValue("Qté à facturer", i) > 0 Then
                If isCount Then
                    sReq = sReq + " OR "
                Else
                    isCount = True
                End If
                sReq = sReq + " T1.""DocNum"" = " + gActivites.DataTable.GetValue("Commande", i).ToString()
            End If
        Next
        ' Only text lines (LineType 'T') are kept, in their LineSeq order. The same query text
        ' then fills the grid.
        sReq = sReq + ") AND ""LineType"" = 'T' ORDER BY T0.""LineSeq"""

        oRs = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRs.DoQuery(sReq)
        If oRs.RecordCount = 0 Then
            SBOforms.Item(sFormUID).Freeze(False)
            Return False
        End If

        gTexte = SBOforms.Item(sFormUID).Items.Item(sGTexte).Specific
        gTexte.SelectionMode = BoMatrixSelect.ms_Single

        gTexte.DataTable.ExecuteQuery(sReq)
        initGridColonne(sFormUID, sGTexte)

        SBOforms.Item(sFormUID).Freeze(False)
        Return True
    End Function

End Class
