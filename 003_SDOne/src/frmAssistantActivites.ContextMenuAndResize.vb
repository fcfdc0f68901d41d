' Handles the activity assistant form's right-click menu on grid GR_3, turns every row of GR_3
' into a meeting activity inside one transaction, lays out the form's items when it is resized and
' toggles row selection in a grid. beforeRightClickEvent stores the clicked GR_3 row in the shared
' field row and enables the delete and add entries, rightClickEvent disables them again, and
' menuEvent later acts on the stored row. CreationActiviteGR_3 reads GR_3 cells by their column
' captions, so a renamed column raises an error and rolls back the whole batch. resizeForm places
' items from percentages of the form size held in shared fields, with bord as a fixed margin.
Imports System.Diagnostics
Imports SAPbobsCOM
Imports IXVINOR_SBOClass
Imports SD_One_Tools

Partial Public Class frmAssistantActivites

#Region "Génération d'un menu contextuel"


    ''' <summary>
    ''' Evènement enclancher avant le clic droit
    ''' </summary>
    ''' <param name="pevent"></param>
    ''' <param name="pBubbleEvent"></param>
    ''' <remarks></remarks>
    Public Shared Sub beforeRightClickEvent(ByRef pevent As SAPbouiCOM.ContextMenuInfo, ByRef pBubbleEvent As Boolean)


        ' Only a right click on GR_3 does anything here; pBubbleEvent is left as it is, so the
        ' menu still opens for every item.
        Try
            Select Case pevent.ItemUID
                Case "GR_3"
                    ' The row under the cursor is kept in the shared row field so menuEvent can
                    ' use it after the menu entry is chosen.
                    row = pevent.Row

                    jetonSuppression = True
                    ' The menu IDs come from the form UID without the "IXVINOR_AA" prefix, so form
                    ' "IXVINOR_AA1" gives "IXVINOR_Sup-1-".
                    EnableMenu("IXVINOR_Sup-" & pevent.FormUID.Replace("IXVINOR_AA", "") & "-", pevent.FormUID, True)
                    EnableMenu("IXVINOR_Add-" & pevent.FormUID.Replace("IXVINOR_AA", "") & "-", pevent.FormUID, True)
            End Select


        Catch ex As Exception
            SBOTools.SetStatusBarMessage("SD-One : frmAssistantActivites : beforeRightClickEvent : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Evènement enclancher avec le clic droit
    ''' </summary>
    ''' <param name="pevent"></param>
    ''' <param name="pBubbleEvent"></param>
    ''' <remarks></remarks>
    Public Shared Sub rightClickEvent(ByRef pevent As SAPbouiCOM.ContextMenuInfo, ByRef pBubbleEvent As Boolean)
        ' Disables both entries whatever item was clicked; only beforeRightClickEvent turns them
        ' on, and only for GR_3.
        Try
            EnableMenu("IXVINOR_Sup-" & pevent.FormUID.Replace("IXVINOR_AA", "") & "-", pevent.FormUID, False)
            EnableMenu("IXVINOR_Add-" & pevent.FormUID.Replace("IXVINOR_AA", "") & "-", pevent.FormUID, False)
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("SD-One : frmAssistantActivites : rightClickEvent : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    Private Shared Sub EnableMenu(ByRef idMenu As String, ByRef sFormUID As String, ByVal EnableFlag As Boolean)
        Try
            ' The form is looked up in SBOforms by its UID; if that lookup or the menu call fails,
            ' the error only appears as a status bar message.
            SBOTools.UI.Menus.Enable(SBOforms.Item(sFormUID).Menu, idMenu, EnableFlag, False)
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("SD-One : frmAssistantActivites : EnableMenu : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Evènement sur un click dans les menus contextuels
    ''' </summary>
    ''' <param name="pEvent"></param>
    ''' <remarks></remarks>
    Public Shared Sub menuEvent(ByRef pEvent As SAPbouiCOM.MenuEvent)

        Dim oGrid As SAPbouiCOM.Grid
        Try
            ' Both branches use the row index stored by the last right click on GR_3 and take the
            ' grid from whichever form is active, not from the form named in the event.
            If pEvent.MenuUID.StartsWith("IXVINOR_Sup1") Then
                oGrid = SBOTools.SboActiveForm.Items.Item("GR_3").Specific
                oGrid.DataTable.Rows.Remove(row)
            ElseIf pEvent.MenuUID.StartsWith("IXVINOR_Add1") Then
                ' Passes the active form's UID and the stored row index to frmCbLigne.Load.
                frmCbLigne.Load(SBOTools.SboActiveForm.UniqueID, row)
            End If

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("SD-One : frmAssistantActivites : menuEvent : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Builds one activity per GR_3 row and commits them together: a failed Add or any exception
    ''' rolls back every activity added so far in this call, releases the recordset, closes the
    ''' waiter and returns. htLinkedObj collects one text key per successful row that has a linked
    ''' document.
    ''' </summary>
    Private Shared Sub CreationActiviteGR_3(ByVal pFormUID As String)
        Dim cptWait As New IXVINOR_Waiter.clsWaiter

        cptWait.Show("Création en cours.") 'show the message
        cptWait.Show("Création en cours." & vbNewLine & "Merci de bien vouloir patienter...", "CC")


        Dim vGrid As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("GR_3").Specific
        Dim row As Integer = 0
        Dim htLinkedObj As New Hashtable
        Dim oRSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim linkedObj As String = ""

        ' Everything up to EndTransaction or a rollback belongs to this one transaction.
        SBOTools.StartTransaction()

        Try
            For row = 0 To vGrid.DataTable.Rows.Count - 1
                ' A new Contacts object for each row, so values set for the previous row do not
                ' carry over.
                Dim oActivity As SAPbobsCOM.Contacts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContacts)
                Dim dDateDebut, dDateFin As DateTime
                Dim hHeureDebut, mminutesDebut, hHeureFin, mminutesFin As Integer
                Dim GrValue As SAPbouiCOM.DataTable = vGrid.DataTable
                Dim TypeDoc As String = ""
                linkedObj = ""

                oActivity.Activity = SAPbobsCOM.BoActivities.cn_Meeting

                oActivity.UserFields.Fields.Item("U_IXVINOR_Dossier").Value = GrValue.GetValue("Dossier", row)
                oActivity.UserFields.Fields.Item("U_IXVINOR_LinkedTache").Value = GrValue.GetValue("Tâche liée", row)

                TypeDoc = GrValue.GetValue("Type de document", row)
                ' The linked-object field is never left empty: a row without a document type gets
                ' "-".
                If TypeDoc = "" Then
                    oActivity.UserFields.Fields.Item("U_IXVINOR_LinkedObj").Value = "-"
                Else
                    oActivity.UserFields.Fields.Item("U_IXVINOR_LinkedObj").Value = TypeDoc
                End If

                oActivity.UserFields.Fields.Item("U_IXVINOR_LinkedOrder").Value = GrValue.GetValue("Document lié", row).ToString


                ' Document linking happens only when a linked document number is given; only types
                ' 13 and 17 set DocType, and any other type leaves DocType as the object has it
                ' while still being used to resolve DocEntry.
                If GrValue.GetValue("Document lié", row).ToString <> "" Then
                    Select Case GrValue.GetValue("Type de document", row)

                        Case "13"
                            oActivity.DocType = 13

                        Case "17"
                            oActivity.DocType = 17

                    End Select

                    ' Turns the document number shown in the grid into the DocEntry key, using
                    ' DocType as text to pick the object type.
                    oActivity.DocEntry = SBOTools.GetObjectKeyFromStrings(oActivity.DocType.ToString, GrValue.GetValue("Document lié", row).ToString)

                    oActivity.UserFields.Fields.Item("U_IXVINOR_LinkOrdrL").Value = GrValue.GetValue("Ligne de document", row)

                    linkedObj = oActivity.DocType.ToString & " - " & oActivity.DocEntry.ToString & " - " & GrValue.GetValue("Ligne de document", row).ToString

                End If

                oActivity.HandledBy = GrValue.GetValue("Traité par", row)
                oActivity.UserFields.Fields.Item("U_IXVINOR_Taux").Value = GrValue.GetValue("Taux horaire", row)
                ' Details keeps only the first 60 characters of Remarques.
                oActivity.Details = Left(GrValue.GetValue("Remarques", row), 60)
                oActivity.CardCode = GrValue.GetValue("Partenaire", row)
                oActivity.ActivityType = GrValue.GetValue("Type", row)

                ' The subject caption is mapped to its code; 0 is taken as no match and leaves
                ' Subject unset.
                Dim subject As Integer = GetOCLSCodeWithName(GrValue.GetValue("Sujet", row))
                If subject <> 0 Then
                    oActivity.Subject = subject
                End If

                oActivity.Recontact = GrValue.GetValue("Date de début", row)
                mminutesDebut = 0
                ' Times are HHMM integers: DivRem by 100 splits 1430 into hour 14 and remainder
                ' 30, which build StartTime on the start date.
                hHeureDebut = Math.DivRem(CInt(GrValue.GetValue("Heure de début", row)), 100, mminutesDebut)

                dDateDebut = New DateTime(CDate(oActivity.Recontact).Year, CDate(oActivity.Recontact).Month, CDate(oActivity.Recontact).Day, hHeureDebut, mminutesDebut, 0)
                oActivity.StartTime = dDateDebut
                oActivity.EndDuedate = GrValue.GetValue("Date de fin", row)
                ' The remainder goes into mminutesDebut again and is copied to mminutesFin on the
                ' next line, so 1745 gives 17:45; the start minutes are already used by this
                ' point.
                hHeureFin = Math.DivRem(CInt(GrValue.GetValue("Heure de fin", row)), 100, mminutesDebut)
                mminutesFin = mminutesDebut
                dDateFin = New DateTime(CDate(oActivity.Recontact).Year, CDate(oActivity.Recontact).Month, CDate(oActivity.Recontact).Day, hHeureFin, mminutesFin, 0)
                oActivity.EndTime = dDateFin


                oActivity.UserFields.Fields.Item("U_IXVINOR_Effectif").Value = GrValue.GetValue("Heures effectives", row)
                oActivity.UserFields.Fields.Item("U_IXVINOR_Trajet").Value = GrValue.GetValue("Heures de déplacement", row)
                oActivity.UserFields.Fields.Item("U_IXVINOR_Pause").Value = GrValue.GetValue("Heures de pause", row)

                oActivity.Location = GrValue.GetValue("Lieu", row)

                oActivity.Notes = GrValue.GetValue("Contenus", row)
                oActivity.UserFields.Fields.Item("U_IXVINOR_Facturabl").Value = GrValue.GetValue("Facturable", row)
                oActivity.UserFields.Fields.Item("U_IXVINOR_FactuHT").Value = GrValue.GetValue("Facturation HT", row)

                ' Each optional input field has a grid column named by its Description, and its
                ' value goes to the user field "U_" plus its FieldID.
                Dim colOptSaisies As Dictionary(Of String, clsOptSaisie) = clsOptSaisie.OptSaisies(True)

                For Each OptSaisie As clsOptSaisie In colOptSaisies.Values

                    ' An empty cell takes the field's default read through clsCUFD on OCLG: the
                    ' date default for type "D", the plain default otherwise.
                    If GrValue.GetValue(OptSaisie.Description, row).ToString = "" Then
                        Dim utlUDF As New clsCUFD("OCLG", OptSaisie.FieldID)
                        If utlUDF.TypeID <> "D" Then
                            oActivity.UserFields.Fields.Item("U_" & OptSaisie.FieldID).Value = utlUDF.Dflt
                        Else
                            oActivity.UserFields.Fields.Item("U_" & OptSaisie.FieldID).Value = utlUDF.DfltDate
                        End If
                    Else
                        ' A filled cell is passed as text to clsUFD1; date fields take its
                        ' FldDate, other fields take the raw grid value.
                        Dim utlUDF As New clsUFD1("OCLG", OptSaisie.FieldID, GrValue.GetValue(OptSaisie.Description, row).ToString)
                        If utlUDF.TypeID = "D" Then
                            oActivity.UserFields.Fields.Item("U_" & OptSaisie.FieldID).Value = utlUDF.FldDate
                        Else
                            oActivity.UserFields.Fields.Item("U_" & OptSaisie.FieldID).Value = vGrid.DataTable.GetValue(OptSaisie.Description, row)
                        End If
                    End If
                Next

                GrValue = Nothing

                ' A non-zero return code ends the whole run at this row, and nothing from the
                ' batch is kept.
                lRetCode = oActivity.Add()

                ' GetLastError is read before the transaction is rolled back, and the waiter is
                ' closed on this path and in the Catch as well as at the end.
                If lRetCode <> 0 Then
                    SBOcomp.GetLastError(lRetCode, sErr)
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oRSet)
                    SBOTools.SetStatusBarMessage("La création de l'activité a échouée : " & sErr, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                    cptWait.Close()
                    Exit Sub
                Else
                    ' A row adds to htLinkedObj only when Add succeeded and it has a linked
                    ' document; the key from GetNewObjectKey, read right after Add, is appended
                    ' before storing.
                    If Not htLinkedObj.ContainsKey(linkedObj) And linkedObj <> "" Then

                        linkedObj &= " - " & SBOcomp.GetNewObjectKey.ToString
                        htLinkedObj.Add(linkedObj, linkedObj)

                    End If

                End If

            Next
        Catch ex As Exception
            ' Any exception in the loop, such as a missing grid column or an invalid time, rolls
            ' back all rows added so far.
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oRSet)

            SBOTools.StatusBarSetText(ex.Message)
            cptWait.Close()
            Exit Sub
        End Try

        ' Reached only after every row was added; commits them all at once.
        SBOTools.EndTransaction()

        System.Runtime.InteropServices.Marshal.ReleaseComObject(oRSet)

        cptWait.Close()

        SBOTools.StatusBarSetText("Les activités ont été créés.", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success)

    End Sub

#Region "Redimensionnement"
    ''' <summary>
    ''' Gestion du redimensionnement du formulaire
    ''' </summary>
    ''' <param name="sFormUID">UID du formulaire à dimensionner</param>
    ''' <remarks></remarks>
    Private Shared Sub resizeForm(ByVal sFormUID As String)
        ' Reads the current form size once; every position below is computed from it, so the
        ' layout follows the window on each resize.
        Dim frm As SAPbouiCOM.Form = SBOforms.Item(sFormUID)
        Dim FormHeight As Integer = frm.Height
        Dim FormWidth As Integer = frm.Width

        Dim it As SAPbouiCOM.Item
        Dim Grid2, Grid3, Grid4, Grid5 As SAPbouiCOM.Grid
        it = frm.Items.Item("rFiltre")
        it.Left = bord
        it.Top = bord
        ' With a form 800 wide and bord 5 the item is 790 wide, leaving a bord margin on both
        ' sides.
        it.Width = FormWidth - 2 * bord
        it = Nothing


        ' Column widths are set only for the grid on the pane now shown.
        If frm.PaneLevel = 2 Then
            Grid2 = frm.Items.Item("GR_2").Specific
            Grid2.Columns.Item("Commentaires").Width = 200
        End If
        If frm.PaneLevel = 3 Then
            Grid3 = frm.Items.Item("GR_3").Specific
            Grid3.Columns.Item("Contenus").Width = 200

        End If


        it = frm.Items.Item("sGR_4")
        it.Left = bord
        it.Top = bord
        it.Width = FormWidth - 2 * bord
        it = Nothing


        it = frm.Items.Item("GR_4")
        it.Left = bord
        it.Top = bord + 20
        ' Height is a percentage of the form height: with hGR_4 at 50 and a form 600 high, GR_4 is
        ' 300 high.
        it.Height = hGR_4 * FormHeight / 100
        it.Width = FormWidth - 2 * bord
        it = Nothing

        If frm.PaneLevel = 4 Then
            Grid4 = frm.Items.Item("GR_4").Specific
        End If


        it = frm.Items.Item("sGR_5")
        it.Left = bord
        it.Top = tSGR_56 * FormHeight / 100
        ' GR_5 and GR_6 share top, height and width values; lGR_6 is what places the second grid
        ' to the right of the first.
        it.Width = wGR_56 * FormWidth / 100
        it = Nothing


        it = frm.Items.Item("GR_5")
        it.Left = bord
        it.Top = tGR_56 * FormHeight / 100
        it.Height = hGR_56 * FormHeight / 100
        it.Width = wGR_56 * FormWidth / 100
        it = Nothing

        it = frm.Items.Item("sGR_6")
        it.Left = lGR_6 * FormWidth / 100
        it.Top = tSGR_56 * FormHeight / 100
        it.Width = wGR_56 * FormWidth / 100
        it = Nothing

        it = frm.Items.Item("GR_6")
        it.Left = lGR_6 * FormWidth / 100
        it.Top = tGR_56 * FormHeight / 100
        it.Height = hGR_56 * FormHeight / 100
        it.Width = wGR_56 * FormWidth / 100
        it = Nothing

        it = frm.Items.Item("BU_Aff")
        ' Both buttons share the same left and width values and differ only by their top
        ' percentage, so they stack in one column.
        it.Left = lBAffDesaff * FormWidth / 100
        it.Top = tBaff * FormHeight / 100
        it.Width = wBAffDesaff * FormWidth / 100
        it = Nothing

        it = frm.Items.Item("BU_DeAff")
        it.Left = lBAffDesaff * FormWidth / 100
        it.Top = tBdesaff * FormHeight / 100
        it.Width = wBAffDesaff * FormWidth / 100
        it = Nothing

        ' Columns of GR_5 and GR_6 are fitted only when pane 4 is shown, and only after their
        ' sizes are set above.
        If frm.PaneLevel = 4 Then
            Grid5 = frm.Items.Item("GR_5").Specific
            Grid5.AutoResizeColumns()
            Grid5 = frm.Items.Item("GR_6").Specific
            Grid5.AutoResizeColumns()
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Gestion des sélections / résélections au sein d'un Grid
    ''' </summary>
    ''' <param name="sFormUID">Form Unique ID</param>
    ''' <param name="pEvent">Evènement de l'objet</param>
    ''' <remarks></remarks>
    Private Shared Sub GridSelect(ByVal sFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)

        ' Toggles the clicked row in this grid's selection: with nothing selected the row is
        ' added, a selected row is removed, and any other row joins the existing selection.
        Dim GrServices As SAPbouiCOM.Grid = SBOforms.Item(sFormUID).Items.Item(pEvent.ItemUID).Specific

        If GrServices.Rows.SelectedRows.Count = 0 Then
            GrServices.Rows.SelectedRows.Add(pEvent.Row)
        Else

            Dim i As Integer = 0
            Dim r As Object = GrServices.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)
            ' Walks the selection in selection order until the clicked row is found or the last
            ' entry is reached, so r ends on either the match or the last selected row.
            Do While r <> pEvent.Row And i < GrServices.Rows.SelectedRows.Count - 1
                i += 1
                r = GrServices.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)
            Loop
            ' This comparison tells which of the two loop exits happened.
            If r = pEvent.Row Then
                GrServices.Rows.SelectedRows.Remove(r)
            Else
                GrServices.Rows.SelectedRows.Add(pEvent.Row)
            End If
        End If

    End Sub



End Class
