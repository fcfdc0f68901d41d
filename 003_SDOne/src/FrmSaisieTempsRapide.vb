' Lets a user enter time as SAP Business One activities (OCLG) in one editable grid, with one row
' per activity. Load builds a uniquely named copy of the form and calls LoadSelect, which uses an
' always-empty query to get the grid's columns, fills the combo lists and gives row 0 its defaults
' through LoadDefault. While rows are edited, itemEvent compares each cell's value on entry and
' exit and, when it changed, calls UpdateDuration, UpdateDossier, UpdateTauxHoraire or CleanSujet;
' hours come from getValue and the cost from RecalculTotal. Pressing bOk runs Validation, which
' adds or updates one Contacts object per row and then rebuilds the grid. menuEvent appends
' default rows or removes the selected one, marking a saved activity through RemoveActivity.
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib
Imports SD_One_Tools

''' <summary>
''' Every member is Shared, so the class holds no per-form state of its own: each handler receives a
''' form UID and resolves the grid "ZeGrid" from it again, which lets several copies of the form
''' work side by side.
''' </summary>
Public Class FrmSaisieTempsRapide
    ''' <summary>
    ''' Incremented on each Load so that every opened form gets its own UID (IXVINOR_Tmp0,
    ''' IXVINOR_Tmp1 and so on), and several forms can be open at once.
    ''' </summary>
    Private Shared IXVINOR_SaisieTemps As Integer = 0

    ''' <summary>
    ''' Creates one more instance of the time-entry form from the SRF description, then fills it
    ''' while frozen so that the grid is drawn only once it is complete. Any exception is logged and
    ''' swallowed, so the caller never sees a failure.
    ''' </summary>
    Public Shared Sub Load()
        ' When SBOTools.IsB1HVersion is true, the feature is refused with a status-bar error and
        ' no form is created.
        If SBOTools.IsB1HVersion Then
            SBOTools.SetStatusBarMessage("Cette fonctionalité n'est pas disponible sur cette version", CType(5, SAPbouiCOM.BoMessageTime), True)
            Exit Sub
        End If
        Dim IXVINOR_Tmp As String
        Dim xmlDocument As New Xml.XmlDocument
        Dim Refform As SAPbouiCOM.Form

        Try
            ' Because the name is taken before the counter is incremented, the counter always
            ' holds the next free suffix. It is never decremented when a form closes.
            IXVINOR_Tmp = "IXVINOR_Tmp" & IXVINOR_SaisieTemps.ToString
            IXVINOR_SaisieTemps += 1

            xmlDocument = SBOTools.LoadAndCleanSRF(AppPath & "frmSaisieTemps.srf")
            ' The XPath points at the uid attribute of the form in the batch XML. If the SRF had
            ' no such node, SelectSingleNode would return Nothing and the assignment would throw
            ' into the Catch.
            xmlDocument.SelectSingleNode("/Application/forms/action/form/@uid").Value = IXVINOR_Tmp

            SBOapp.LoadBatchActions(xmlDocument.InnerXml)
            ' Menus 1292, 1293 and 5890 are enabled on this form. menuEvent reacts only to 1292
            ' (append a row) and 1293 (remove the selected row).
            SBOforms.Item(IXVINOR_Tmp).EnableMenu("1292", True)
            SBOforms.Item(IXVINOR_Tmp).EnableMenu("1293", True)
            SBOforms.Item(IXVINOR_Tmp).EnableMenu("5890", True)
            Refform = SBOforms.Item(IXVINOR_Tmp)

            SBOforms.Item(IXVINOR_Tmp).AutoManaged = True
            ' This freeze is released only after LoadSelect returns. LoadSelect freezes and
            ' unfreezes the form itself as well.
            Refform.Freeze(True)
            ' Restores saved form settings under the same key and flags that itemEvent uses with
            ' FormSaveSettings when the form closes.
            SBOTools.FormLoadSettings("SD-One", IXVINOR_Tmp, True, False, "")
            LoadSelect(IXVINOR_Tmp)


            Refform.Freeze(False)
        Catch ex As Exception
            LogError("FrmSaisieTempsRapide.Load", ex)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Runs before the platform processes an item event. pevent is a late-bound Object, so members
    ''' such as row and ItemUID are resolved at run time. Setting pBubbleEvent to False stops the
    ''' platform's own handling.
    ''' </summary>
    Public Shared Sub beforeItemEvent(ByVal pFormUID As String, ByRef pevent As Object, ByRef pBubbleEvent As Boolean)
        Try
            Select Case pevent.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK, SAPbouiCOM.BoEventTypes.et_RIGHT_CLICK
                    Select Case pevent.ItemUID
                        Case "ZeGrid"
                            'CHANGEMENT DE LIGNE
                            If pevent.row >= 0 Then
                                ' A click on a data row replaces the selection with that single
                                ' row, and negative row values are ignored. menuEvent and
                                ' RemoveActivity both read item 0 of SelectedRows, so keeping
                                ' exactly one row selected makes those reads refer to the clicked
                                ' line.
                                CType(SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Rows.SelectedRows.Clear()
                                CType(SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Rows.SelectedRows.Add(pevent.row)
                            End If
                            Exit Sub
                    End Select
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    Select Case pevent.ItemUID
                        Case "bOk"
                            Validation(pFormUID)
                            ' The rows are saved by Validation, so the platform's own processing
                            ' of the bOk press is cancelled.
                            pBubbleEvent = False

                    End Select
            End Select

        Catch ex As Exception
            LogError("FrmSaisieTempsRapide.BeforeItemEvent", ex)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Handles after-events for the grid. GOT_FOCUS and LOST_FOCUS store the cell value in
    ''' ValOnGetFocus and ValOnLostFocus, and only a changed value triggers a recomputation, which
    ''' is chosen by the column title.
    ''' </summary>
    Public Shared Sub itemEvent(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Select Case pEvent.EventType
                Case SAPbouiCOM.BoEventTypes.et_GOT_FOCUS
                    Select Case pEvent.ItemUID
                        Case "ZeGrid"
                            Try
                                ' The value is remembered when the cell is entered. If it cannot
                                ' be read, an empty string is kept instead so that the comparison
                                ' on leaving still works.
                                ValOnGetFocus = CType(SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.GetValue(pEvent.ColUID, pEvent.Row)
                            Catch ex As Exception
                                ValOnGetFocus = ""
                            End Try
                            Exit Sub
                    End Select
                Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                    Select Case pEvent.ItemUID
                        Case "ZeGrid"
                            Try
                                ValOnLostFocus = CType(SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.GetValue(pEvent.ColUID, pEvent.Row)
                            Catch ex As Exception
                                ValOnLostFocus = ""
                            End Try
                            ' This is a loose Object comparison. For example, leaving a cell that
                            ' still holds 8 does nothing, while typing 7.5 over 8 starts the
                            ' recomputation.
                            If ValOnGetFocus <> ValOnLostFocus Then
                                ' Titles are compared in upper case. The accented titles are
                                ' written as "...".ToUpper so that each case label goes through
                                ' the same run-time upper-casing as the column UID, turning "Date
                                ' Début" into "DATE DÉBUT".
                                Select Case pEvent.ColUID.ToUpper
                                    ' The rate and the three hour columns only affect the cost, so
                                    ' only the total is recomputed.
                                    Case "TAUX HORAIRE", "EFFECTIF (HR)", "TRAJET (HR)", "PAUSE (HR)"
                                        RecalculTotal(pFormUID, pEvent.Row)
                                    ' A new folder code may replace the partner, name and contact,
                                    ' and it also changes which hours RecalculTotal counts, so the
                                    ' total follows.
                                    Case "DOSSIER"
                                        UpdateDossier(pFormUID, pEvent.Row)
                                        RecalculTotal(pFormUID, pEvent.Row)
                                    ' Date edits pass IsDate = True, so UpdateDuration also resets
                                    ' the start and end hours from the weekday schedule. Hour
                                    ' edits pass False and keep the hours that were typed.
                                    Case "Date Début".ToUpper
                                        UpdateDuration(pFormUID, pEvent.Row, True, False, True)
                                    Case "DATE FIN"
                                        UpdateDuration(pFormUID, pEvent.Row, False, True, True)
                                    Case "HR début".ToUpper
                                        UpdateDuration(pFormUID, pEvent.Row, True, False, False)
                                    Case "HR FIN"
                                        UpdateDuration(pFormUID, pEvent.Row, False, True, False)
                                End Select
                            End If

                            Exit Sub
                    End Select
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    ' Changing the employee reloads that person's hourly rate and then the total.
                    If pEvent.ItemUID = "ZeGrid" And pEvent.ColUID.StartsWith("Salarie") Then
                        UpdateTauxHoraire(pFormUID, pEvent.Row)
                    End If
                    ' Subjects belong to a type (LoadSelect joins OCLS on both code and type), so
                    ' the subject is emptied when the type changes.
                    If pEvent.ItemUID = "ZeGrid" And pEvent.ColUID.StartsWith("Type") Then
                        CleanSujet(pFormUID, pEvent.Row)
                    End If

                    Exit Sub
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    ' Only the Partenaire column's choose-from-list result is copied back into the
                    ' row.
                    If pEvent.ItemUID = "ZeGrid" And pEvent.ColUID = "Partenaire" Then
                        ChooseFromList_CodeCli(pFormUID, pEvent)
                    End If
                    Exit Sub

                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Saves the layout when the form closes, under the same key that Load uses to
                    ' restore it.
                    SBOTools.FormSaveSettings("SD-One", pFormUID, True, False, "")
                Case Else
                    Exit Sub
            End Select
        Catch ex As Exception
            ' UpdateDossier, UpdateTauxHoraire and RecalculTotal freeze the form without a handler
            ' of their own, so the form is unfrozen here when one of them throws.
            SBOforms.Item(pFormUID).Freeze(False)
            LogError("FrmSaisieTempsRapide.itemEvent", ex)
            Exit Sub
        End Try

    End Sub
    ''' <summary>
    ''' Fills one grid row with starting values: today's dates and the weekday schedule, the
    ''' defaults of list-type optional fields, and Type. Rows after the first also inherit the
    ''' folder, employee and type of the row above. Row arrives as a grid row index and is converted
    ''' to a DataTable index first.
    ''' </summary>
    Private Shared Sub LoadDefault(ByVal pFormUID As String, ByVal Row As Integer)
        Dim CurrentRec As SAPbobsCOM.Recordset
        Dim InfoContact As SAPbobsCOM.Contacts
        Dim RefGrid As SAPbouiCOM.Grid
        Dim optSaisies As Dictionary(Of String, clsOptSaisie)
        Dim OptSaisie As clsOptSaisie
        Dim Field As SAPbobsCOM.Field
        Dim CurrentTime As Date
        Dim SalarieInput As clsParamHoraires


        RefGrid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific
        ' Grid rows and DataTable rows are not assumed to match, so each helper converts with
        ' GetDataTableRowIndex before it reads or writes cells.
        Row = RefGrid.GetDataTableRowIndex(Row)


        Try
            CurrentTime = Now
            ' The schedule is built from today's weekday. If the constructor throws, the Catch
            ' writes fixed values: 900 to 1800, 8 worked hours, no travel and 1 hour of break.
            ' Hours are HHMM integers, so 900 is 09:00, as the \ 100 and Mod 100 split in
            ' Validation shows.
            SalarieInput = New clsParamHoraires(CurrentTime.DayOfWeek)
            RefGrid.DataTable.SetValue("Date début", Row, Now)
            RefGrid.DataTable.SetValue("Date fin", Row, Now)
            RefGrid.DataTable.SetValue("Hr début", Row, SalarieInput.HeureDebut)
            RefGrid.DataTable.SetValue("Hr fin", Row, SalarieInput.HeureFin)
            RefGrid.DataTable.SetValue("Effectif (Hr)", Row, SalarieInput.Effectif)
            RefGrid.DataTable.SetValue("Trajet (Hr)", Row, SalarieInput.Trajet)
            RefGrid.DataTable.SetValue("Pause (Hr)", Row, SalarieInput.Pause)
        Catch ex As Exception
            RefGrid.DataTable.SetValue("Date début", Row, Now)
            RefGrid.DataTable.SetValue("Date fin", Row, Now)
            RefGrid.DataTable.SetValue("Hr début", Row, 900)
            RefGrid.DataTable.SetValue("Hr fin", Row, 1800)
            RefGrid.DataTable.SetValue("Effectif (Hr)", Row, 8)
            RefGrid.DataTable.SetValue("Trajet (Hr)", Row, 0)
            RefGrid.DataTable.SetValue("Pause (Hr)", Row, 1)


        End Try


        ''''''''''''''''''VALEURS USER FIELDS

        CurrentRec = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' This blank Contacts object is only used to read the metadata of the activity user
        ' fields; it is never saved.
        InfoContact = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContacts)
        optSaisies = clsOptSaisie.OptSaisies(True)

        For Each OptSaisie In optSaisies.Values
            Field = InfoContact.UserFields.Fields.Item("U_" & OptSaisie.FieldID)
            ' For an optional field with a fixed list of values, the column becomes a combo box
            ' and the row receives the field's default from CUFD for table OCLG. COALESCE turns a
            ' missing default into an empty string.
            If Field.ValidValues.Count > 0 Then
                RefGrid.Columns.Item(OptSaisie.Description).Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                CurrentRec.DoQuery("SELECT COALESCE(""Dflt"", '') FROM CUFD WHERE ""TableId"" = 'OCLG' AND ""AliasID"" = '" & Objets.StrClean(OptSaisie.FieldID, False) & "'")
                If Not CurrentRec.EoF Then
                    RefGrid.DataTable.SetValue(OptSaisie.Description, Row, CurrentRec.Fields.Item(0).Value.ToString)
                End If
            End If
        Next

        ' Type starts as "-1". It stays that way for row 0 and is overwritten from the previous
        ' row otherwise.
        RefGrid.DataTable.SetValue("Type", Row, "-1")
        ' The employee is copied only when the row above has one, so a blank row above does not
        ' erase the value set in row 0 by LoadSelect. UpdateDossier and UpdateTauxHoraire then
        ' apply the copied folder and employee to partner, rate and total.
        If Row > 0 Then
            RefGrid.DataTable.SetValue("Dossier", Row, RefGrid.DataTable.GetValue("Dossier", Row - 1))
            If RefGrid.DataTable.GetValue("Salarie", Row - 1) <> "" Then
                RefGrid.DataTable.SetValue("Salarie", Row, RefGrid.DataTable.GetValue("Salarie", Row - 1))
            End If
            RefGrid.DataTable.SetValue("Type", Row, RefGrid.DataTable.GetValue("Type", Row - 1))
            UpdateDossier(pFormUID, Row)
            UpdateTauxHoraire(pFormUID, Row)
        Else
            RefGrid.DataTable.SetValue("Type", Row, "-1")


        End If

    End Sub

    ''' <summary>
    ''' Acts only when the active form's TypeEx is IXVINOR_TempsRapide, and works on SboActiveForm,
    ''' so one handler serves every open copy of the form.
    ''' </summary>
    Public Shared Sub menuEvent(ByRef pEvent As SAPbouiCOM.MenuEvent, ByRef pBubbleEvent As Boolean)
        Dim GridTemps As SAPbouiCOM.Grid
        Dim RefSupprime As Integer
        Try
            If SBOTools.SboActiveForm.TypeEx <> "IXVINOR_TempsRapide" Then Exit Sub
            SBOTools.SboActiveForm.Freeze(True)
            GridTemps = SBOforms.Item(SBOTools.SboActiveForm.UniqueID).Items.Item("ZeGrid").Specific
            Select Case pEvent.MenuUID
                Case "1292"
                    ' The appended row is the last DataTable row, and its index is passed to
                    ' LoadDefault.
                    GridTemps.DataTable.Rows.Add()
                    LoadDefault(SBOTools.SboActiveForm.UniqueID, GridTemps.DataTable.Rows.Count - 1)

                Case "1293"
                    ' With nothing selected there is nothing to remove. pBubbleEvent is left
                    ' unchanged, so the platform still handles the menu.
                    If GridTemps.Rows.SelectedRows.Count = 0 Then
                        SBOTools.SboActiveForm.Freeze(False)
                        Exit Sub
                    End If
                    ' The selected grid row is converted to a DataTable index before any row is
                    ' appended below, so the appended row cannot shift it.
                    RefSupprime = GridTemps.GetDataTableRowIndex(GridTemps.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))
                    ' When only one row exists, a fresh default row is appended first, so the grid
                    ' still has a line to type into after the removal.
                    If GridTemps.Rows.Count = 1 Then
                        GridTemps.DataTable.Rows.Add()
                        LoadDefault(SBOTools.SboActiveForm.UniqueID, GridTemps.DataTable.Rows.Count - 1)
                    End If
                    ' A row already saved (non-empty Activité) is not deleted in the database.
                    ' RemoveActivity sets its folder to SUPPRIME instead, while unsaved rows are
                    ' simply dropped from the grid.
                    If GridTemps.DataTable.GetValue("Activité", RefSupprime).ToString.Length > 0 Then
                        RemoveActivity(SBOTools.SboActiveForm.UniqueID)
                    End If
                    ' The selection is cleared only after RemoveActivity, because that routine
                    ' reads SelectedRows.Item(0).
                    GridTemps.Rows.SelectedRows.Clear()

                    GridTemps.DataTable.Rows.Remove(RefSupprime)
                    ' The row has been removed here, so the platform's own handling of the menu is
                    ' cancelled.
                    pBubbleEvent = False


            End Select

            SBOTools.SboActiveForm.Freeze(False)
        Catch ex As Exception
            SBOTools.SboActiveForm.Freeze(False)
            LogError("FrmSaisieTempsRapide.MenuEvent", ex)
            Exit Sub

        End Try

    End Sub
    ''' <summary>
    ''' Saves every row in grid order. Each row loads its activity by its Activité key or starts a
    ''' new meeting, copies the columns across and calls Update or Add. The first row that fails is
    ''' selected and reported in a message box, and the remaining rows are skipped through Exit Try.
    ''' Only a complete pass shows the success message and rebuilds the grid.
    ''' </summary>
    Private Shared Sub Validation(ByVal pFormUID As String)
        Dim filters As SAPbouiCOM.EventFilters
        Dim RecSet As SAPbobsCOM.Recordset
        Dim Refgrid As SAPbouiCOM.Grid
        Dim i As Integer
        Dim CodeActivity As Integer
        Dim Contact As SAPbobsCOM.Contacts
        Dim Resultat As Integer
        filters = SBOapp.GetFilter
        Dim Prompted As Boolean = False
        ' Event filters are cleared while saving. They are restored at the end and also on the
        ' early return when the user declines the closing confirmation.
        SBOapp.SetFilter(Nothing)
        Try
            RecSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Refgrid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific
            Contact = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContacts)
            Refgrid.Rows.SelectedRows.Clear()

            ' Single selection means the failing row is the only one highlighted when the loop
            ' stops.
            Refgrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single
            For i = 0 To Refgrid.Rows.Count - 1
                ' CodeActivity holds the DataTable row index, not an activity code.
                CodeActivity = Refgrid.GetDataTableRowIndex(i)
                If Refgrid.DataTable.GetValue("Activité", CodeActivity).ToString.Length > 0 Then
                    Contact.GetByKey(Refgrid.DataTable.GetValue("Activité", CodeActivity))
                Else
                    ' A new object is taken for each unsaved row so that values loaded for an
                    ' earlier row's activity are not carried into the one being added.
                    Contact = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContacts)
                    Contact.Activity = SAPbobsCOM.BoActivities.cn_Meeting
                End If

                Contact.Details = Refgrid.DataTable.GetValue("Description", CodeActivity)
                Contact.Notes = Refgrid.DataTable.GetValue("Remarques", CodeActivity)
                ' With a partner, the contact person is found in OCPR by partner code and the name
                ' in the Contact column. Without a partner, the activity is flagged as personal.
                If Refgrid.DataTable.GetValue("Partenaire", CodeActivity).ToString.Length > 0 Then
                    Contact.CardCode = Refgrid.DataTable.GetValue("Partenaire", CodeActivity).ToString()
                    RecSet.DoQuery("Select * from OCPR where CardCode='" & Refgrid.DataTable.GetValue("Partenaire", CodeActivity).ToString().Replace("'", "''") & "' and Name='" & Refgrid.DataTable.GetValue("Contact", CodeActivity).ToString.Replace("'", "''") & "'")
                    If Not RecSet.EoF Then
                        Contact.ContactPersonCode = RecSet.Fields.Item("CntctCode").Value
                    End If
                Else
                    Contact.Personalflag = SAPbobsCOM.BoYesNoEnum.tYES
                End If

                Contact.ActivityType = Refgrid.DataTable.GetValue("Type", CodeActivity).ToString()
                'Determiner le CLGSCode. Utiliser la méthode de frmSaisieTemps
                Dim SujetCode As Integer = GetOCLSCodeWithName(Refgrid.DataTable.GetValue("Sujet", CodeActivity).ToString)
                ' For an Integer, Nothing means 0, so a subject code of 0 leaves Subject unset.
                If SujetCode <> Nothing Then
                    Contact.Subject = SujetCode.ToString
                End If
                'Setting Dossier
                Contact.UserFields.Fields.Item("U_IXVINOR_Dossier").Value = Refgrid.DataTable.GetValue("Dossier", CodeActivity).ToString

                Try
                    ' The address comes from the ship-to ('S') address in CRD1 whose name is
                    ' selected in the form's cAdresDos combo. Any error, such as an empty combo
                    ' selection, is ignored and the address stays unchanged.
                    RecSet.DoQuery("Select * from CRD1 where Address='" & Replace(CType(SBOforms.Item(pFormUID).Items.Item("cAdresDos").Specific, SAPbouiCOM.ComboBox).Selected.Value, "'", "''") & "' and CardCode='" & Replace(Contact.CardCode, "'", "''") & "' and AdresType='S'")
                    If Not RecSet.EoF Then
                        Contact.Street = RecSet.Fields.Item("Street").Value.ToString
                        Contact.City = RecSet.Fields.Item("City").Value.ToString
                        Contact.Country = RecSet.Fields.Item("Country").Value.ToString
                    End If
                Catch
                End Try
                ' The employee is looked up by empId in OHEM. Its UserId becomes HandledBy and the
                ' grid's rate is stored on the activity.
                RecSet.DoQuery("Select * from OHEM where empId='" & Refgrid.DataTable.GetValue("Salarie", CodeActivity).ToString.Replace("'", "''") & "'")
                If Not RecSet.EoF Then
                    Contact.HandledBy = RecSet.Fields.Item("UserId").Value
                    Contact.UserFields.Fields.Item("U_IXVINOR_Taux").Value = Refgrid.DataTable.GetValue("Taux horaire", CodeActivity)
                Else
                    ' Without an OHEM match, the row is highlighted and the save stops there. Rows
                    ' before it have already been saved.
                    Refgrid.Rows.SelectedRows.Add(i)
                    SBOapp.MessageBox("Le salarié n'est pas lié à un utilisateur. Impossible de créer l'actitvité.")

                    Exit Try
                End If
                Contact.UserFields.Fields.Item("U_IXVINOR_Trajet").Value = Refgrid.DataTable.GetValue("Trajet (Hr)", CodeActivity)
                Contact.UserFields.Fields.Item("U_IXVINOR_Pause").Value = Refgrid.DataTable.GetValue("Pause (Hr)", CodeActivity)
                Contact.UserFields.Fields.Item("U_IXVINOR_Effectif").Value = Refgrid.DataTable.GetValue("Effectif (Hr)", CodeActivity)
                Contact.Recontact = Refgrid.DataTable.GetValue("Date début", CodeActivity)
                Contact.EndDuedate = Refgrid.DataTable.GetValue("Date fin", CodeActivity)
                ' Hours are split from HHMM, for example 1730 \ 100 = 17 and 1730 Mod 100 = 30,
                ' which gives 17:30. The date part is a fixed 1900-01-01 and carries only the
                ' time.
                Contact.StartTime = New Date(1900, 1, 1, CType(Refgrid.DataTable.GetValue("Hr début", CodeActivity) \ 100, Integer), CType(Refgrid.DataTable.GetValue("Hr début", CodeActivity) Mod 100, Integer), 0)
                Contact.EndTime = New Date(1900, 1, 1, CType(Refgrid.DataTable.GetValue("Hr fin", CodeActivity) \ 100, Integer), CType(Refgrid.DataTable.GetValue("Hr fin", CodeActivity) Mod 100, Integer), 0)

                ' The confirmation is asked once per save, on the first row marked Terminé. Answer
                ' 2 ("Non") restores the filters and returns without rebuilding the grid, and rows
                ' saved earlier in this pass stay saved.
                If Refgrid.DataTable.GetValue("Terminé", CodeActivity) = "Y" Then
                    If Not Prompted Then
                        If SBOapp.MessageBox("Attention, les activités cochées ""terminé"" ne pourront plus être modifiée. Confirmer?", 1, "Oui", "Non") = 2 Then
                            SBOapp.SetFilter(filters)
                            Exit Sub
                        Else
                            Prompted = True
                        End If
                    End If
                    Contact.Closed = SAPbobsCOM.BoYesNoEnum.tYES
                End If


                ' Displayed optional fields are copied by matching the column title
                ' (U_Description) to the user field U_ plus U_FieldId. This query runs again for
                ' every row.
                RecSet.DoQuery("Select U_FieldId, U_Description from [@IXVINOR_OptSaisie] where U_IsDisplayed = 'Y'")
                While Not RecSet.EoF
                    Contact.UserFields.Fields.Item("U_" & RecSet.Fields.Item(0).Value.ToString).Value = Refgrid.DataTable.GetValue(RecSet.Fields.Item(1).Value.ToString, CodeActivity)
                    RecSet.MoveNext()
                End While

                If Refgrid.DataTable.GetValue("Activité", CodeActivity).ToString.Length > 0 Then
                    Resultat = Contact.Update
                Else
                    Resultat = Contact.Add
                    ' Add returns 0 (Nothing for an Integer) on success. The new key from
                    ' GetNewObjectKey is written into Activité, so a later save updates the
                    ' activity instead of adding it again.
                    If Resultat = Nothing Then Refgrid.DataTable.SetValue("Activité", CodeActivity, SBOcomp.GetNewObjectKey)
                End If
                If Resultat <> Nothing Then
                    Refgrid.Rows.SelectedRows.Add(i)
                    SBOapp.MessageBox("Impossible de créer l'activité : " & SBOcomp.GetLastErrorDescription)

                    Exit Try
                End If
            Next
            ' After a full pass, LoadSelect rebuilds the grid. Its query selects no activities, so
            ' the saved rows no longer appear.
            SBOTools.SetStatusBarMessage("Sauvegardes des temps effectué.", CType(5, SAPbouiCOM.BoMessageTime), False)
            LoadSelect(pFormUID)

        Catch ex As Exception
            LogError("frmDossier.CreateActivity", ex)
        End Try
        SBOapp.SetFilter(filters)


    End Sub
    ''' <summary>
    ''' Copies the chosen partner code, name and main contact person (OCRD.CntctPrsn) into the row
    ''' where the list was opened. pevent is cast to Object to reach SelectedObjects late-bound.
    ''' With several selections, each one overwrites the same row, so the last one wins.
    ''' </summary>
    Public Shared Sub ChooseFromList_CodeCli(ByVal pformUID As String, ByRef pevent As SAPbouiCOM.ItemEvent)
        Dim recordset As SAPbobsCOM.Recordset
        Dim Refgrid As SAPbouiCOM.Grid
        Dim i As Integer

        Try
            Refgrid = SBOforms.Item(pformUID).Items.Item("ZeGrid").Specific
            recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            If Not pevent Is Nothing Then
                If Not CObj(pevent).SelectedObjects Is Nothing Then
                    For i = 0 To CType(pevent, SAPbouiCOM.ChooseFromListEvent).SelectedObjects.Rows.Count - 1
                        ' GetValue(0, i) takes the first column of the i-th selected record as the
                        ' partner code.
                        Refgrid.DataTable.SetValue("Partenaire", Refgrid.GetDataTableRowIndex(pevent.Row), CObj(pevent).SelectedObjects.GetValue(0, i))
                        Refgrid.DataTable.SetValue("Nom", Refgrid.GetDataTableRowIndex(pevent.Row), CObj(pevent).SelectedObjects.GetValue("CardName", i))
                        recordset.DoQuery("Select cntctprsn from OCRD where cardCode='" & Replace(CStr(CObj(pevent).SelectedObjects.GetValue(0, i)), "'", "''") & "'")
                        If Not recordset.EoF Then
                            Refgrid.DataTable.SetValue("Contact", Refgrid.GetDataTableRowIndex(pevent.Row), recordset.Fields.Item(0).Value.ToString)
                        End If
                    Next i
                End If
            End If
        Catch ex As Exception
            LogError("FrmSaisieTempsRapide.ChooseFromList_Codecli", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the grid. The SQL exists only for its column list, extended with one column per
    ''' displayed optional field. Afterwards the column types, combo lists, partner link and
    ''' editability are set, and row 0 receives defaults when it has no activity key.
    ''' </summary>
    Public Shared Sub LoadSelect(ByVal pformUid As String)
        Dim query As String
        Dim BaseAcces As SAPbobsCOM.SBObob
        Dim CurrentRecord As SAPbobsCOM.Recordset
        Dim GridTemps As SAPbouiCOM.Grid
        Dim Userfields As String
        Dim Field As SAPbobsCOM.Field
        Dim i As Integer
        Dim InfoContact As SAPbobsCOM.Contacts
        Try

            ' The aliases here are the titles every other routine uses with GetValue and SetValue.
            ' Total converts Duration to hours by DurType (minutes /60, days *8, hours as is) and
            ' multiplies by the rate, so 90 minutes at rate 40 gives 1.5 * 40 = 60. WHERE 1=2
            ' returns no activities.
            query = "SELECT cast(T1.CLGCODE as varchar) as 'Activité',T1.U_IXVINOR_Dossier as Dossier, T6.U_Libelle as 'Libellé dossier', cast(isnull(T4.empID,'') as Varchar) as Salarie, T1.[U_IXVINOR_Taux] as 'Taux horaire', T1.Details as 'Description' ,T1.CardCode as Partenaire,cast('' as varchar (100))as Nom, T5.Name as Contact, cast(T1.CntctType as Varchar) as Type, T3.[Name] as Sujet,T1.[Recontact] as 'Date début', T1.[BeginTime] as 'Hr début', T1.[endDate] as 'Date fin', T1.[ENDTime] as 'Hr fin',T1.U_IXVINOR_Effectif as 'Effectif (Hr)', T1.U_IXVINOR_Trajet as 'Trajet (Hr)',T1.U_IXVINOR_Pause as 'Pause (Hr)',cast((Case T1.DurType when 'M' then (T1.Duration/60) when 'D' then T1.Duration*8 when 'H' then T1.Duration end) * T1.[U_IXVINOR_Taux] as Numeric(19,6)) as Total ,T1.Notes as Remarques {ZU_Supp} ,T1.closed as Terminé  FROM  OCLG T1 Left Join ""@IXVINOR_DOSSIER"" T6 on T6.Code=T1.U_IXVINOR_Dossier left JOIN OCLT T2 ON T1.CntctType = T2.Code left JOIN OCLS T3 ON T1.CntctSbjct = T3.Code and T3.Type=T1.CntctType left join OHEM T4 ON T1.AttendUser=T4.UserID Left Join OCPR T5 on T5.CntctCode=T1.CntctCode where 1=2"
            Userfields = ""
            SBOforms.Item(pformUid).Freeze(True)


            CurrentRecord = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            CurrentRecord.DoQuery("Select U_FieldId, U_Description from [@IXVINOR_OptSaisie] where U_IsDisplayed = 'Y'")
            While Not CurrentRecord.EoF
                ' Each displayed option adds ", T1.U_<FieldId> as '<Description>'" with
                ' apostrophes in the title doubled. The assembled text replaces {ZU_Supp} in the
                ' query.
                Userfields += ", T1.U_" & CurrentRecord.Fields.Item(0).Value.ToString + " as '" + CurrentRecord.Fields.Item(1).Value.ToString.Replace("'", "''") + "' "
                CurrentRecord.MoveNext()
            End While

            GridTemps = SBOforms.Item(pformUid).Items.Item("ZeGrid").Specific
            GridTemps.DataTable.ExecuteQuery(query.Replace("{ZU_Supp}", Userfields))

            GridTemps.Columns.Item("Terminé").Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox


            GridTemps.Columns.Item("Salarie").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
            CType(GridTemps.Columns.Item("Salarie"), SAPbouiCOM.ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
            ' Only employees linked to a user and flagged U_IXVINOR_ForTemps = 'Y' are offered.
            ' The value stored is empId, and the text shown is the first and last name.
            CurrentRecord.DoQuery("Select EmpId,firstName, LastName, User_code from OHEM inner Join OUSR on OUSR.UserId=OHEM.UserId where U_IXVINOR_ForTemps='Y'")
            While Not CurrentRecord.EoF
                CType(GridTemps.Columns.Item("Salarie"), SAPbouiCOM.ComboBoxColumn).ValidValues.Add(CurrentRecord.Fields.Item("EmpId").Value.ToString, CurrentRecord.Fields.Item("FirstName").Value.ToString & " " & CurrentRecord.Fields.Item("LastName").Value.ToString)
                ' When the employee's user code equals the logged-in user name, that employee is
                ' written into row 0, and LoadDefault later copies it downward.
                If CurrentRecord.Fields.Item("User_code").Value = SBOcomp.UserName Then
                    GridTemps.DataTable.SetValue("Salarie", 0, CurrentRecord.Fields.Item("EmpId").Value.ToString)
                End If
                CurrentRecord.MoveNext()
            End While
            GridTemps.Columns.Item("Type").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
            CType(GridTemps.Columns.Item("Type"), SAPbouiCOM.ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
            ' Every OCLT row becomes a Type choice, with Code as the value and Name as the text
            ' shown.
            CurrentRecord.DoQuery("Select * from OCLT")
            While Not CurrentRecord.EoF
                CType(GridTemps.Columns.Item("Type"), SAPbouiCOM.ComboBoxColumn).ValidValues.Add(CurrentRecord.Fields.Item("Code").Value.ToString, CurrentRecord.Fields.Item("Name").Value.ToString)
                CurrentRecord.MoveNext()
            End While
            IXVINOR_SBOClass.SBOTools.SetRightJustifiedColumns(GridTemps)

            ' The partner cell gets a link and the choose-from-list SrcPart on alias CardCode,
            ' whose result reaches ChooseFromList_CodeCli through itemEvent.
            CType(GridTemps.Columns.Item("Partenaire"), SAPbouiCOM.EditTextColumn).LinkedObjectType = 2
            CType(GridTemps.Columns.Item("Partenaire"), SAPbouiCOM.EditTextColumn).ChooseFromListUID = "SrcPart"
            CType(GridTemps.Columns.Item("Partenaire"), SAPbouiCOM.EditTextColumn).ChooseFromListAlias = "CardCode"

            GridTemps.AutoResizeColumns()

            BaseAcces = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBridge)


            'select all userfields
            CurrentRecord.DoQuery("Select U_FieldId, U_Description from [@IXVINOR_OptSaisie] where U_IsDisplayed = 'Y'")
            Dim ActivityUDT As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            InfoContact = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContacts)
            ' A displayed optional field gets a combo list from one of two sources. The first is
            ' its own valid values. The second, when it has none but CUFD names a linked table in
            ' RTable, is the Code and Name rows of that user table.
            While Not CurrentRecord.EoF
                Field = InfoContact.UserFields.Fields.Item("U_" & CurrentRecord.Fields.Item(0).Value.ToString)
                If Field.ValidValues.Count > 0 Then
                    GridTemps.Columns.Item(CurrentRecord.Fields.Item(1).Value.ToString).Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                    CType(GridTemps.Columns.Item(CurrentRecord.Fields.Item(1).Value.ToString), SAPbouiCOM.ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description

                    For i = 0 To Field.ValidValues.Count - 1
                        CType(GridTemps.Columns.Item(CurrentRecord.Fields.Item(1).Value.ToString), SAPbouiCOM.ComboBoxColumn).ValidValues.Add(Field.ValidValues.Item(i).Value, Field.ValidValues.Item(i).Description)
                    Next i
                Else
                    ActivityUDT.DoQuery("select RTable from CUFD where TableId='OCLG' and AliasID='" & CurrentRecord.Fields.Item(0).Value.ToString & "'")
                    If Not ActivityUDT.EoF Then
                        If ActivityUDT.Fields.Item(0).Value.ToString <> "" Then
                            ActivityUDT.DoQuery("Select code, Name from [@" & ActivityUDT.Fields.Item(0).Value.ToString & "]")
                            GridTemps.Columns.Item(CurrentRecord.Fields.Item(1).Value.ToString).Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                            CType(GridTemps.Columns.Item(CurrentRecord.Fields.Item(1).Value.ToString), SAPbouiCOM.ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                            While Not ActivityUDT.EoF
                                CType(GridTemps.Columns.Item(CurrentRecord.Fields.Item(1).Value.ToString), SAPbouiCOM.ComboBoxColumn).ValidValues.Add(ActivityUDT.Fields.Item("Code").Value, ActivityUDT.Fields.Item("Name").Value)
                                ActivityUDT.MoveNext()
                            End While
                        End If
                    End If
                End If


                CurrentRecord.MoveNext()
            End While
            ' A blank Activité in row 0 means an unsaved row, so this is where the first row
            ' receives its dates, schedule and defaults.
            If GridTemps.DataTable.GetValue("Activité", 0).ToString.Length = 0 Then LoadDefault(pformUid, 0)

            SBOapp.Forms.Item(pformUid).Settings.Enabled = True


            SBOforms.Item(pformUid).PaneLevel = 1
            ' Total, the folder label and Nom are filled by code, so they are read-only. Activité
            ' holds the key and is hidden.
            GridTemps.Columns.Item("Total").Editable = False
            GridTemps.Columns.Item("Libellé dossier").Editable = False
            GridTemps.Columns.Item("Activité").Visible = False
            GridTemps.Columns.Item("Nom").Editable = False
            SBOforms.Item(pformUid).Freeze(False)
        Catch ex As Exception
            SBOforms.Item(pformUid).Freeze(False)
            LogError("FrmSaisieTempsRapide.LoadSelect", ex)
        End Try
    End Sub



    ''' <summary>
    ''' Recomputes a row after a date or hour edit. Debut and fin tell which end changed, and IsDate
    ''' tells whether a date (True) or an hour (False) was edited. The method first repairs inverted
    ''' ranges. For date edits it then takes the start and end hours from the schedules of the first
    ''' and last days. Finally it asks getValue for the travel, break and worked hours and
    ''' recomputes the total.
    ''' </summary>
    Private Shared Sub UpdateDuration(ByVal pFormUID As String, ByVal Row As Integer, ByVal Debut As Boolean, ByVal fin As Boolean, ByVal IsDate As Boolean)
        Dim Refgrid As SAPbouiCOM.Grid
        Dim Pause As Double
        Dim Effectif As Double
        Dim Trajet As Double
        Dim currentDate As Date
        Dim EndDate As Date
        Dim RecSet As SAPbobsCOM.Recordset
        Dim SalarieInput As clsParamHoraires

        Refgrid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific
        currentDate = Refgrid.DataTable.GetValue("Date début", Refgrid.GetDataTableRowIndex(Row))
        EndDate = Refgrid.DataTable.GetValue("Date fin", Refgrid.GetDataTableRowIndex(Row))

        RecSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        SBOforms.Item(pFormUID).Freeze(True)
        Pause = 0
        Effectif = 0
        Trajet = 0.0

        ' On a single day whose start hour is after its end hour, an hour edit drags the other
        ' hour along. For example, typing 800 as the end when the start is 900 sets the start to
        ' 800 as well, and a start edit does the reverse.
        If currentDate = EndDate And Refgrid.DataTable.GetValue("Hr début", Refgrid.GetDataTableRowIndex(Row)) > Refgrid.DataTable.GetValue("Hr fin", Refgrid.GetDataTableRowIndex(Row)) Then
            If Not IsDate And fin Then Refgrid.DataTable.SetValue("Hr début", Refgrid.GetDataTableRowIndex(Row), Refgrid.DataTable.GetValue("Hr fin", Refgrid.GetDataTableRowIndex(Row)))
            If Not IsDate And Debut Then Refgrid.DataTable.SetValue("Hr fin", Refgrid.GetDataTableRowIndex(Row), Refgrid.DataTable.GetValue("Hr début", Refgrid.GetDataTableRowIndex(Row)))

        End If

        ' A start date after the end date moves the other date: editing the start pushes the end
        ' forward, and editing the end pulls the start back. The flag of the moved end is set so
        ' that the loop below also rewrites that end's hour.
        If currentDate > EndDate Then
            If Debut Then
                EndDate = currentDate
                fin = True
                Refgrid.DataTable.SetValue("Date fin", Refgrid.GetDataTableRowIndex(Row), Refgrid.DataTable.GetValue("Date début", Refgrid.GetDataTableRowIndex(Row)))
            Else
                Debut = True
                currentDate = EndDate
                Refgrid.DataTable.SetValue("Date début", Refgrid.GetDataTableRowIndex(Row), Refgrid.DataTable.GetValue("Date fin", Refgrid.GetDataTableRowIndex(Row)))

            End If
        End If


        ' Walks each day from start to end. For date edits, the start hour comes from the first
        ' day's schedule and the end hour from the last day's.
        While currentDate <= EndDate
            Try

                ' When the schedule cannot be built, 900 and 1800 are used for the hours, and the
                ' date still advances so the loop ends.
                SalarieInput = New clsParamHoraires(currentDate.DayOfWeek)
            Catch ex As Exception
                Effectif += 8
                Pause += 1
                If Debut And IsDate Then
                    Refgrid.DataTable.SetValue("Hr début", Refgrid.GetDataTableRowIndex(Row), 900)
                    Debut = False
                End If
                currentDate = currentDate.AddDays(1)
                If fin And IsDate And currentDate > EndDate Then
                    Refgrid.DataTable.SetValue("Hr fin", Refgrid.GetDataTableRowIndex(Row), 1800)
                End If
                Continue While
            End Try
            Effectif += SalarieInput.Effectif
            Pause += SalarieInput.Pause
            Trajet += SalarieInput.Trajet

            If Debut And IsDate Then
                Refgrid.DataTable.SetValue("Hr début", Refgrid.GetDataTableRowIndex(Row), SalarieInput.HeureDebut)
                Debut = False
            End If
            currentDate = currentDate.AddDays(1)
            If fin And IsDate And currentDate > EndDate Then
                Refgrid.DataTable.SetValue("Hr fin", Refgrid.GetDataTableRowIndex(Row), SalarieInput.HeureFin)
            End If

        End While

        ' Values are read again from the DataTable because the steps above may have changed dates
        ' and hours. Each getValue call walks the whole date range again.
        Refgrid.DataTable.SetValue("Trajet (Hr)", Refgrid.GetDataTableRowIndex(Row), getValue("Trajet", Refgrid.DataTable.GetValue("Date début", Refgrid.GetDataTableRowIndex(Row)), Refgrid.DataTable.GetValue("Hr début", Refgrid.GetDataTableRowIndex(Row)), Refgrid.DataTable.GetValue("Date fin", Refgrid.GetDataTableRowIndex(Row)), Refgrid.DataTable.GetValue("Hr fin", Refgrid.GetDataTableRowIndex(Row))))
        Refgrid.DataTable.SetValue("Pause (Hr)", Refgrid.GetDataTableRowIndex(Row), getValue("Pause", Refgrid.DataTable.GetValue("Date début", Refgrid.GetDataTableRowIndex(Row)), Refgrid.DataTable.GetValue("Hr début", Refgrid.GetDataTableRowIndex(Row)), Refgrid.DataTable.GetValue("Date fin", Refgrid.GetDataTableRowIndex(Row)), Refgrid.DataTable.GetValue("Hr fin", Refgrid.GetDataTableRowIndex(Row))))
        Refgrid.DataTable.SetValue("Effectif (Hr)", Refgrid.GetDataTableRowIndex(Row), getValue("Effectif", Refgrid.DataTable.GetValue("Date début", Refgrid.GetDataTableRowIndex(Row)), Refgrid.DataTable.GetValue("Hr début", Refgrid.GetDataTableRowIndex(Row)), Refgrid.DataTable.GetValue("Date fin", Refgrid.GetDataTableRowIndex(Row)), Refgrid.DataTable.GetValue("Hr fin", Refgrid.GetDataTableRowIndex(Row))))

        SBOforms.Item(pFormUID).Freeze(False)

        ' The grid row is passed, not the DataTable index, because RecalculTotal converts it
        ' itself.
        RecalculTotal(pFormUID, Row)

    End Sub
    Private Shared Sub UpdateDossier(ByVal pFormUID As String, ByVal Row As Integer)
        Dim Dossier As String
        Dim RecSet As SAPbobsCOM.Recordset
        Dim refGrid As SAPbouiCOM.Grid
        SBOforms.Item(pFormUID).Freeze(True)
        refGrid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific
        Dossier = refGrid.DataTable.GetValue("Dossier", refGrid.GetDataTableRowIndex(Row))
        RecSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        RecSet.DoQuery("Select U_Libelle, U_CardCode, CardName,cntctprsn from ""@IXVINOR_DOSSIER"" inner join OCRD on U_CardCode=CardCode where Code='" & Replace(Dossier, "'", "''") & "'")
        If Not RecSet.EoF Then

            ' The four cells are rewritten only when the label differs from the one shown.
            ' Re-entering the same folder therefore keeps a partner or contact that the user
            ' changed by hand.
            If refGrid.DataTable.GetValue("Libellé dossier", refGrid.GetDataTableRowIndex(Row)) <> RecSet.Fields.Item("U_Libelle").Value.ToString() Then
                refGrid.DataTable.SetValue("Libellé dossier", refGrid.GetDataTableRowIndex(Row), RecSet.Fields.Item("U_Libelle").Value.ToString)
                refGrid.DataTable.SetValue("Partenaire", refGrid.GetDataTableRowIndex(Row), RecSet.Fields.Item("U_CardCode").Value.ToString)
                refGrid.DataTable.SetValue("Nom", refGrid.GetDataTableRowIndex(Row), RecSet.Fields.Item("CardName").Value.ToString)
                refGrid.DataTable.SetValue("Contact", refGrid.GetDataTableRowIndex(Row), RecSet.Fields.Item("cntctprsn").Value.ToString)
            End If

        End If
        SBOforms.Item(pFormUID).Freeze(False)

    End Sub
    ''' <summary>
    ''' Copies the employee's U_IXVINOR_Taux from OHEM into Taux horaire. With no employee or no
    ''' OHEM match the rate is kept, but the total is still recomputed.
    ''' </summary>
    Private Shared Sub UpdateTauxHoraire(ByVal pFormUID As String, ByVal Row As Integer)
        SBOforms.Item(pFormUID).Freeze(True)
        Dim RecSet As SAPbobsCOM.Recordset
        Dim Refgrid As SAPbouiCOM.Grid
        RecSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Refgrid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific
        If Refgrid.DataTable.GetValue("Salarie", Refgrid.GetDataTableRowIndex(Row)).ToString.Length > 0 Then
            RecSet.DoQuery("Select * from OHEM where EmpID='" & Refgrid.DataTable.GetValue("Salarie", Refgrid.GetDataTableRowIndex(Row)).ToString.Replace("'", "''") & "'")
            If Not RecSet.EoF Then
                Refgrid.DataTable.SetValue("Taux horaire", Refgrid.GetDataTableRowIndex(Row), RecSet.Fields.Item("U_IXVINOR_Taux").Value)
            End If
        End If
        SBOforms.Item(pFormUID).Freeze(False)
        RecalculTotal(pFormUID, Row)
    End Sub

    ''' <summary>
    ''' Subjects depend on the type, so the previous subject is emptied.
    ''' </summary>
    Private Shared Sub CleanSujet(ByVal pFormUID As String, ByVal Row As Integer)
        Dim Refgrid As SAPbouiCOM.Grid
        Refgrid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific
        Refgrid.DataTable.SetValue("Sujet", Refgrid.GetDataTableRowIndex(Row), "")
    End Sub

    ''' <summary>
    ''' Total is the hourly rate times the hours counted for the folder's type.
    ''' </summary>
    Private Shared Sub RecalculTotal(ByVal pFormUID As String, ByVal Row As Integer)
        SBOforms.Item(pFormUID).Freeze(True)
        Dim paramHoraires As Double
        Dim RecSet As SAPbobsCOM.Recordset
        Dim Refgrid As SAPbouiCOM.Grid
        Refgrid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific
        RecSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' @IXVINOR_PARAMTEMPS is found through the folder's U_TypeDossier, and its Y flags choose
        ' which hours count. For example, with rate 50, worked 7, travel 1 and break 1, and only
        ' Effectif and Trajet set to Y, the total is 50 * 8 = 400.
        RecSet.DoQuery("Select * from [@IXVINOR_PARAMTEMPS] where U_TypeDossier = (Select U_TypeDossier from ""@IXVINOR_DOSSIER"" where Code='" & Replace(CStr(Refgrid.DataTable.GetValue("Dossier", Refgrid.GetDataTableRowIndex(Row))), "'", "''") & "')")
        If Not RecSet.EoF Then
            paramHoraires = 0
            If RecSet.Fields.Item("U_Pause").Value = "Y" Then
                paramHoraires += Refgrid.DataTable.GetValue("Pause (Hr)", Refgrid.GetDataTableRowIndex(Row))
            End If
            If RecSet.Fields.Item("U_Effectif").Value = "Y" Then
                paramHoraires += Refgrid.DataTable.GetValue("Effectif (Hr)", Refgrid.GetDataTableRowIndex(Row))
            End If
            If RecSet.Fields.Item("U_Trajet").Value = "Y" Then
                paramHoraires += Refgrid.DataTable.GetValue("Trajet (Hr)", Refgrid.GetDataTableRowIndex(Row))
            End If

        Else
            ' Without a parameter row, worked plus travel hours are used, so break is never
            ' counted.
            paramHoraires = Refgrid.DataTable.GetValue("Effectif (Hr)", Refgrid.GetDataTableRowIndex(Row)) + Refgrid.DataTable.GetValue("Trajet (Hr)", Refgrid.GetDataTableRowIndex(Row))
        End If

        Refgrid.DataTable.SetValue("Total", Refgrid.GetDataTableRowIndex(Row), Refgrid.DataTable.GetValue("Taux horaire", Refgrid.GetDataTableRowIndex(Row)) * paramHoraires)
        SBOforms.Item(pFormUID).Freeze(False)
    End Sub
    ''' <summary>
    ''' The activity of the selected row is not deleted; its folder field is set to SUPPRIME and the
    ''' activity is updated. A key that does not load is ignored. A failed update throws the DI
    ''' error text, which reaches menuEvent's handler and skips the row removal.
    ''' </summary>
    Private Shared Sub RemoveActivity(ByVal pformUID As String)
        Dim Refgrid As SAPbouiCOM.Grid
        Dim Contact As SAPbobsCOM.Contacts
        Refgrid = SBOforms.Item(pformUID).Items.Item("ZeGrid").Specific
        Contact = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContacts)
        If Contact.GetByKey(Refgrid.DataTable.GetValue("Activité", Refgrid.GetDataTableRowIndex(Refgrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))).ToString) Then
            Contact.UserFields.Fields.Item("U_IXVINOR_Dossier").Value = "SUPPRIME"
            If Contact.Update() <> Nothing Then
                Throw New Exception(SBOcomp.GetLastErrorDescription)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns worked (Effectif), travel (Trajet) or break (Pause) hours for a period given as
    ''' dates plus HHMM hours, using the weekday schedules; any other type returns 0. An exception
    ''' from clsParamHoraires is not caught here and goes to the caller.
    ''' </summary>
    Public Shared Function getValue(ByVal type As String, ByVal StartDate As Date, ByVal hrDeb As Integer, ByVal EndDate As Date, ByVal hrFin As Integer) As Double
        Dim RecSet As SAPbobsCOM.Recordset
        Dim currentDate As Date
        Dim qtEffec As Double
        Dim qtPause As Double
        Dim qtTrajet As Double
        Dim SalarieInput As clsParamHoraires
        Dim Pause As Double

        RecSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        qtEffec = 0.0 'Durée effectif.
        qtTrajet = 0.0 'Durée trajet.
        qtPause = 0.0 'Durée pause.

        'Pour chaque jour compris entre la date de début et la date de fin (compris)
        currentDate = StartDate
        Dim WorkBeginTime, WorkEndTime As Date
        Dim Hr1, Hr2 As Date

        ' A single day whose hours differ from the schedule is measured from the clock. Any other
        ' period adds the scheduled amounts of each day and trims the first and last days by their
        ' gap to the schedule.
        While currentDate <= EndDate
            'On extrait les paramètres de la journée de la semaine actuelle.
            SalarieInput = New clsParamHoraires(currentDate.DayOfWeek)
            'Traitement sur un seul jour

            If StartDate = EndDate And (Not (SalarieInput.HeureDebut = hrDeb) Or Not (SalarieInput.HeureFin = hrFin)) Then
                ' Clock mode counts the minutes between the two times divided by 60. For example,
                ' 830 to 1200 gives 8:30 to 12:00, which is 3.5 hours.
                WorkBeginTime = currentDate.AddHours(CType(Fix(hrDeb / 100), Integer)).AddMinutes(hrDeb Mod 100)
                WorkEndTime = EndDate.AddHours(CType(Fix(hrFin / 100), Integer)).AddMinutes(hrFin Mod 100)
                Dim DiffJour As Double = DateDiff(DateInterval.Minute, WorkBeginTime, WorkEndTime, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) / 60
                'If more than the half without breaks ie. breaks broken
                If DiffJour <= SalarieInput.Effectif / 2 Then
                    qtEffec = DiffJour
                    Exit While
                End If
                ' Longer spans deduct one scheduled break and one travel. For example, 0800 to
                ' 1700 (9 h) with break 1 and travel 0.5 gives Effectif 7.5.
                qtPause += SalarieInput.Pause 'On ajoute la pause à la durée totale
                qtTrajet += SalarieInput.Trajet 'On ajoute le trajet à la durée totale
                qtEffec = DiffJour - qtPause - qtTrajet

                Exit While
            Else
                ' Each day adds its full scheduled amounts before the first and last days are
                ' adjusted.
                qtEffec += SalarieInput.Effectif 'On ajoute les heures à la durée totale
                qtPause += SalarieInput.Pause 'On ajoute la pause à la durée totale
                qtTrajet += SalarieInput.Trajet 'On ajoute le trajet à la durée totale
                Pause = 0.0

                ' The gap is the entered start minus the scheduled start. With a scheduled 900 and
                ' an entered 1100, 2 hours are removed; an earlier start gives a negative gap,
                ' which adds hours. A gap above half the hours summed so far also takes that day's
                ' break back out.
                If currentDate = StartDate And Not (SalarieInput.HeureDebut = hrDeb) Then
                    Hr1 = currentDate.AddHours(CType(hrDeb \ 100, Integer)).AddMinutes(hrDeb Mod 100)
                    Hr2 = currentDate.AddHours(CType(SalarieInput.HeureDebut \ 100, Integer)).AddMinutes(SalarieInput.HeureDebut Mod 100)

                    If (DateDiff(DateInterval.Minute, Hr2, Hr1, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) / 60) > qtEffec / 2 Then Pause = SalarieInput.Pause
                    qtEffec = qtEffec - (DateDiff(DateInterval.Minute, Hr2, Hr1, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) / 60)
                End If
                ' The end gap is the scheduled end minus the entered end, so leaving early removes
                ' hours. The break is taken out at most once per day because the check requires
                ' Pause = 0.
                If currentDate = EndDate And Not (SalarieInput.HeureFin = hrFin) Then
                    Hr1 = currentDate.AddHours(CType(hrFin \ 100, Integer)).AddMinutes(hrFin Mod 100)
                    Hr2 = currentDate.AddHours(CType(SalarieInput.HeureFin \ 100, Integer)).AddMinutes(SalarieInput.HeureFin Mod 100)

                    'If more than the half without break ie. breaks broken
                    If (DateDiff(DateInterval.Minute, Hr1, Hr2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) / 60) > qtEffec / 2 And Pause = 0.0 Then Pause = SalarieInput.Pause

                    qtEffec = qtEffec - (DateDiff(DateInterval.Minute, Hr1, Hr2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) / 60)

                End If
                ' Pause holds at most one day's break. It is reset at the start of each day and
                ' subtracted from the break total here.
                qtPause -= Pause
            End If
            currentDate = currentDate.AddDays(1)
        End While


        ' The whole period is computed on every call, and the type only chooses which of the three
        ' totals is returned.
        Select Case type
            Case "Effectif"
                Return qtEffec
            Case "Trajet"
                Return qtTrajet
            Case "Pause"
                Return qtPause
        End Select
        Return 0.0
    End Function

End Class
