' Fills and updates the grids of an activity-assignment form. LoadGR_56 reads the dossier,
' Document and N° de la ligne of the row selected in GR_4, then queries the open activities of
' that dossier into two grids: GR_5 gets those not linked to any document, and GR_6 gets those
' linked to that document line. It then appends the pending GR_3 rows that meet the same
' conditions, storing each one's GR_3 row index in the "Index nouvelle activité" column.
' AffectationActivites reads that column back: a non-empty index sends the update to the GR_3 row,
' and an empty one sends it to the stored activity through the DI API Contacts object.
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_ZIP.Zipper
Imports IXVINOR_SBOClass
Imports SAPbobsCOM
Imports IXVINOR_Waiter
Imports SAPbouiCOM
Imports IXVINOR_ClassLib.IXVINORTools
Imports IXVINOR_ClassLib.clsMG2SOBJ
Imports SD_One.modSDOne

Partial Public Class frmAssistantActivites

#Region "Add-ons - Loading"
    ''' <summary>
    ''' Needs the UID of an open form whose GR_4 grid has a selected row, since both queries are
    ''' built from that row. The form stays frozen until either the normal end or the Catch block
    ''' runs. Each of those paths closes the waiter and unfreezes the form, so a failure does not
    ''' leave the form frozen.
    ''' </summary>
    Public Shared Sub LoadGR_56(pFormUID As String)

        SBOapp.Forms.Item(pFormUID).Freeze(True)

        Dim oWaiter As New clsWaiter
        oWaiter.Show("Remplissage des tableaux." & vbNewLine & "Merci de bien vouloir patienter...", "CC")
        Try
            Dim oGR_As_Existantes As Grid, oGR_Dossier As Grid, oGR5_As_Nouvelles As Grid
            Dim selectedRow_ASNouvelles As Integer = 0
            Dim strSQLquery As String = ""
            Dim v_i_Dossier As String = ""
            Dim index_oGR_Dossier As Integer = 0
            Dim oPerson As clsPerson, oPerson2 As clsPerson, Nb_Lignes_Activites As Integer = 0, Nb_Lignes_As5 As Integer = 0

            ' Selects the activity code, an empty placeholder index column, the linked task and
            ' the handler's full name (firstName || ' ' || lastName). It also selects remarks,
            ' dates, times, duration and billing amount. The WHERE clause is completed once the
            ' dossier is known. The empty "Index nouvelle activité" column marks rows that come
            ' from the database, as opposed to the pending rows appended later.
            strSQLquery = "SELECT " & _
            "T0.""ClgCode"" AS ""Code activité"", " & _
            "CAST('' AS VARCHAR(10)) AS ""Index nouvelle activité"", " & _
            "CAST(T0.""U_IXVINOR_LinkedTache"" AS VARCHAR(20)) AS ""Tâche liée"", " & _
            "CAST(T1.""firstName"" || ' ' || T1.""lastName"" AS VARCHAR(200)) AS ""Traité par"", " & _
            "CAST(T0.""Details"" AS VARCHAR(8000)) AS ""Remarques"", " & _
            "T0.""Recontact"" AS ""Date de début"", " & _
            "T0.""BeginTime"" AS ""Heure de début"", " & _
            "T0.""endDate"" AS ""Date de fin"", " & _
            "T0.""ENDTime"" AS ""Heure de fin"", " & _
            "T0.""U_IXVINOR_Effectif"" AS ""Durée de l'activité"", " & _
            "T0.""U_IXVINOR_FactuHT"" AS ""Facturation HT"" " & _
            "FROM OCLG T0 " & _
            "INNER JOIN OHEM T1 ON T0.""AttendUser"" = T1.""userId"" " & _
            "WHERE ""U_IXVINOR_Dossier"" = "

            oGR_As_Existantes = SBOapp.Forms.Item(pFormUID).Items.Item("GR_4").Specific
            ' SelectedRows.Item(0) needs a selected row in GR_4; with none, the call throws and
            ' the Catch block shows the message. GetDataTableRowIndex maps the grid position to
            ' the DataTable row, so the values below are read from the matching table row.
            selectedRow_ASNouvelles = oGR_As_Existantes.GetDataTableRowIndex(oGR_As_Existantes.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))
            v_i_Dossier = oGR_As_Existantes.DataTable.GetValue("Dossier", selectedRow_ASNouvelles).ToString

            ' Doubling each single quote keeps a dossier containing an apostrophe inside the SQL
            ' literal, e.g. D'A becomes 'D''A'. COALESCE treats a null LinkedOrder like an empty
            ' one, and Closed = 'N' keeps only open activities.
            strSQLquery = strSQLquery & "'" & v_i_Dossier.Replace("'", "''") & "' AND COALESCE(T0.""U_IXVINOR_LinkedOrder"", '') = '' AND T0.""Closed"" = 'N'"

            oGR5_As_Nouvelles = SBOforms.Item(pFormUID).Items.Item("GR_5").Specific

            ' The query goes through TransformReqForCompatibiliy before it runs; the result
            ' replaces the grid's DataTable content.
            oGR5_As_Nouvelles.DataTable.ExecuteQuery(TransformReqForCompatibiliy(strSQLquery, True, False, False))

            ' A first row whose activity code reads "0" is treated as the empty placeholder left
            ' by a query with no result and is removed, so the row count below reflects only real
            ' data.
            If oGR5_As_Nouvelles.DataTable.GetValue("Code activité", 0) = "0" Then
                oGR5_As_Nouvelles.DataTable.Rows.Remove(0)
            End If

            oGR5_As_Nouvelles.SelectionMode = BoMatrixSelect.ms_Single

            oGR5_As_Nouvelles.Columns.Item("Code activité").Editable = False
            ' Linking the code column to the activity object type puts a link arrow on each code.
            ' The other listed columns are locked, which leaves Facturation HT as the only
            ' editable column.
            DirectCast(oGR5_As_Nouvelles.Columns.Item("Code activité"), SAPbouiCOM.EditTextColumn).LinkedObjectType = CStr(SAPbobsCOM.BoObjectTypes.oContacts)
            oGR5_As_Nouvelles.Columns.Item("Index nouvelle activité").Editable = False
            oGR5_As_Nouvelles.Columns.Item("Tâche liée").Editable = False
            oGR5_As_Nouvelles.Columns.Item("Traité par").Editable = False
            oGR5_As_Nouvelles.Columns.Item("Remarques").Editable = False
            oGR5_As_Nouvelles.Columns.Item("Date de début").Editable = False
            oGR5_As_Nouvelles.Columns.Item("Heure de début").Editable = False
            oGR5_As_Nouvelles.Columns.Item("Date de fin").Editable = False
            oGR5_As_Nouvelles.Columns.Item("Heure de fin").Editable = False
            oGR5_As_Nouvelles.Columns.Item("Durée de l'activité").Editable = False

            '#################################
            'Puis les activités du dossier ayant le code document et le numéro de ligne en guise de "Document lié" et "Ligne de document"

            strSQLquery = "SELECT " & _
                        "T0.""ClgCode"" AS ""Code activité"", " & _
                        "CAST('' AS VARCHAR(10)) AS ""Index nouvelle activité"", " & _
                        "CAST(T0.""U_IXVINOR_LinkedTache"" AS VARCHAR(20)) AS ""Tâche liée"", " & _
                        "CAST(T1.""firstName"" || ' ' || T1.""lastName"" AS VARCHAR(200)) AS ""Traité par"", " & _
                        "CAST(T0.""Details"" AS VARCHAR(8000)) AS ""Remarques"", " & _
                        "T0.""Recontact"" AS ""Date de début"", " & _
                        "T0.""BeginTime"" AS ""Heure de début"", " & _
                        "T0.""endDate"" AS ""Date de fin"", " & _
                        "T0.""ENDTime"" AS ""Heure de fin"", " & _
                        "T0.""U_IXVINOR_Effectif"" AS ""Durée de l'activité"", " & _
                        "T0.""U_IXVINOR_FactuHT"" AS ""Facturation HT"" " & _
                        "FROM OCLG T0 " & _
                        "INNER JOIN OHEM T1 ON T0.""AttendUser"" = T1.""userId"" " & _
                        "WHERE ""U_IXVINOR_Dossier"" = "

            v_i_Dossier = oGR_As_Existantes.DataTable.GetValue("Dossier", selectedRow_ASNouvelles).ToString

            ' Same dossier filter, but limited to activities whose LinkedOrder equals the selected
            ' Document and whose LinkOrdrL equals its line number. The line number is inserted
            ' unquoted, for a numeric comparison.
            strSQLquery = strSQLquery & "'" & v_i_Dossier.Replace("'", "''") & "' AND T0.""U_IXVINOR_LinkedOrder"" = '" & oGR_As_Existantes.DataTable.GetValue("Document", selectedRow_ASNouvelles).ToString.Replace("'", "''") & "' AND T0.""U_IXVINOR_LinkOrdrL"" = " & oGR_As_Existantes.DataTable.GetValue("N° de la ligne", selectedRow_ASNouvelles).ToString & " AND T0.""Closed"" = 'N'"

            Dim oGR_As_Nouvelles_Ligne As Grid

            oGR_As_Nouvelles_Ligne = SBOforms.Item(pFormUID).Items.Item("GR_6").Specific

            oGR_As_Nouvelles_Ligne.DataTable.ExecuteQuery(TransformReqForCompatibiliy(strSQLquery, True, False, False))

            ' Same placeholder-row removal as for GR_5, applied to the GR_6 result.
            If oGR_As_Nouvelles_Ligne.DataTable.GetValue("Code activité", 0) = "0" Then
                oGR_As_Nouvelles_Ligne.DataTable.Rows.Remove(0)
            End If

            oGR_As_Nouvelles_Ligne.SelectionMode = BoMatrixSelect.ms_Single

            oGR_As_Nouvelles_Ligne.Columns.Item("Code activité").Editable = False
            DirectCast(oGR_As_Nouvelles_Ligne.Columns.Item("Code activité"), SAPbouiCOM.EditTextColumn).LinkedObjectType = CStr(SAPbobsCOM.BoObjectTypes.oContacts)
            oGR_As_Nouvelles_Ligne.Columns.Item("Index nouvelle activité").Editable = False
            oGR_As_Nouvelles_Ligne.Columns.Item("Tâche liée").Editable = False
            oGR_As_Nouvelles_Ligne.Columns.Item("Traité par").Editable = False
            oGR_As_Nouvelles_Ligne.Columns.Item("Remarques").Editable = False
            oGR_As_Nouvelles_Ligne.Columns.Item("Date de début").Editable = False
            oGR_As_Nouvelles_Ligne.Columns.Item("Heure de début").Editable = False
            oGR_As_Nouvelles_Ligne.Columns.Item("Date de fin").Editable = False
            oGR_As_Nouvelles_Ligne.Columns.Item("Heure de fin").Editable = False
            oGR_As_Nouvelles_Ligne.Columns.Item("Durée de l'activité").Editable = False

            ' Both counters hold the index of the last existing row (Count - 1) and are
            ' incremented right after each Rows.Add, so they point at the row just added. Example:
            ' 3 database rows give 2; after Add there are 4 rows and the counter becomes 3. An
            ' empty grid gives -1, so the first added row is written at index 0.
            Nb_Lignes_Activites = oGR5_As_Nouvelles.DataTable.Rows.Count - 1
            Nb_Lignes_As5 = oGR_As_Nouvelles_Ligne.DataTable.Rows.Count - 1

            'Preloading Déroulement
            oGR_Dossier = SBOapp.Forms.Item(pFormUID).Items.Item("GR_3").Specific
            index_oGR_Dossier = 0
            ' Walks every GR_3 row once. A row is appended to GR_5 or GR_6 only when its Dossier
            ' equals the selected dossier.
            For index_oGR_Dossier = 0 To oGR_Dossier.DataTable.Rows.Count - 1
                ' Pending rows of the dossier with an empty Document lié are the unassigned
                ' activities and are appended to GR_5.
                If oGR_Dossier.DataTable.GetValue("Dossier", index_oGR_Dossier) = v_i_Dossier And oGR_Dossier.DataTable.GetValue("Document lié", index_oGR_Dossier).ToString = "" Then
                    With oGR5_As_Nouvelles.DataTable
                        .Rows.Add()
                        Nb_Lignes_Activites += 1
                        ' The GR_3 row index is stored as text; AffectationActivites later uses it
                        ' to write back into that GR_3 row instead of the database.
                        .SetValue("Index nouvelle activité", Nb_Lignes_Activites, index_oGR_Dossier.ToString)
                        .SetValue("Tâche liée", Nb_Lignes_Activites, oGR_Dossier.DataTable.GetValue("Tâche liée", index_oGR_Dossier).ToString)
                        ' The Traité par value from GR_3 is resolved through clsOHEM.GetPerson.
                        ' The name is rebuilt as first name, space, last name, matching the format
                        ' the SQL produces for stored rows.
                        oPerson = clsOHEM.GetPerson(oGR_Dossier.DataTable.GetValue("Traité par", index_oGR_Dossier))
                        .SetValue("Traité par", Nb_Lignes_Activites, oPerson.FirstName & " " & oPerson.LastName)
                        .SetValue("Remarques", Nb_Lignes_Activites, oGR_Dossier.DataTable.GetValue("Remarques", index_oGR_Dossier).ToString)
                        .SetValue("Date de début", Nb_Lignes_Activites, oGR_Dossier.DataTable.GetValue("Date de début", index_oGR_Dossier))
                        .SetValue("Heure de début", Nb_Lignes_Activites, oGR_Dossier.DataTable.GetValue("Heure de début", index_oGR_Dossier))
                        .SetValue("Date de fin", Nb_Lignes_Activites, oGR_Dossier.DataTable.GetValue("Date de fin", index_oGR_Dossier))
                        .SetValue("Heure de fin", Nb_Lignes_Activites, oGR_Dossier.DataTable.GetValue("Heure de fin", index_oGR_Dossier))
                        ' GR_3 calls the duration column Heures effectives; it is copied into
                        ' Durée de l'activité so pending and stored rows share one column.
                        .SetValue("Durée de l'activité", Nb_Lignes_Activites, oGR_Dossier.DataTable.GetValue("Heures effectives", index_oGR_Dossier))
                        .SetValue("Facturation HT", Nb_Lignes_Activites, oGR_Dossier.DataTable.GetValue("Facturation HT", index_oGR_Dossier))
                    End With
                End If
                ' Pending rows already assigned to the selected document line are appended to GR_6
                ' in the same way. The match compares Document lié and Ligne de document as
                ' strings.
                If oGR_Dossier.DataTable.GetValue("Dossier", index_oGR_Dossier) = v_i_Dossier And oGR_Dossier.DataTable.GetValue("Document lié", index_oGR_Dossier).ToString = oGR_As_Existantes.DataTable.GetValue("Document", selectedRow_ASNouvelles).ToString And oGR_Dossier.DataTable.GetValue("Ligne de document", index_oGR_Dossier).ToString = oGR_As_Existantes.DataTable.GetValue("N° de la ligne", selectedRow_ASNouvelles).ToString Then
                    With oGR_As_Nouvelles_Ligne.DataTable
                        .Rows.Add()
                        Nb_Lignes_As5 += 1
                        .SetValue("Index nouvelle activité", Nb_Lignes_As5, index_oGR_Dossier.ToString)
                        .SetValue("Tâche liée", Nb_Lignes_As5, oGR_Dossier.DataTable.GetValue("Tâche liée", index_oGR_Dossier).ToString)
                        oPerson2 = clsOHEM.GetPerson(oGR_Dossier.DataTable.GetValue("Traité par", index_oGR_Dossier))
                        .SetValue("Traité par", Nb_Lignes_As5, oPerson2.FirstName & " " & oPerson2.LastName)
                        .SetValue("Remarques", Nb_Lignes_As5, oGR_Dossier.DataTable.GetValue("Remarques", index_oGR_Dossier).ToString)
                        .SetValue("Date de début", Nb_Lignes_As5, oGR_Dossier.DataTable.GetValue("Date de début", index_oGR_Dossier))
                        .SetValue("Heure de début", Nb_Lignes_As5, oGR_Dossier.DataTable.GetValue("Heure de début", index_oGR_Dossier))
                        .SetValue("Date de fin", Nb_Lignes_As5, oGR_Dossier.DataTable.GetValue("Date de fin", index_oGR_Dossier))
                        .SetValue("Heure de fin", Nb_Lignes_As5, oGR_Dossier.DataTable.GetValue("Heure de fin", index_oGR_Dossier))
                        .SetValue("Durée de l'activité", Nb_Lignes_As5, oGR_Dossier.DataTable.GetValue("Heures effectives", index_oGR_Dossier))
                        .SetValue("Facturation HT", Nb_Lignes_As5, oGR_Dossier.DataTable.GetValue("Facturation HT", index_oGR_Dossier))
                    End With
                End If

            Next

            ' Columns are resized only once all rows are present; then the waiter closes and the
            ' form is unfrozen to show the result.
            oGR5_As_Nouvelles.AutoResizeColumns()
            oGR_As_Nouvelles_Ligne.AutoResizeColumns()
            oWaiter.Close()
            SBOapp.Forms.Item(pFormUID).Freeze(False)
        Catch ex As Exception
            ' Mirrors the normal exit so the waiter and freeze are released on any error; the
            ' exception text goes to the status bar and is not rethrown.
            oWaiter.Close()
            SBOforms.Item(pFormUID).Freeze(False)
            SetStatusBarMessage(ex.Message, BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    ''' <summary>
    ''' Assigns each activity selected in GR_5 to the document line selected in GR_4, which supplies
    ''' the document type, number, line number and unit price. Pending activities are changed in
    ''' GR_3 only, through their stored row index. Stored activities are loaded by code and updated
    ''' in the database one at a time. Finally closes the waiter; there is no Catch, so an exception
    ''' reaches the caller.
    ''' </summary>
    Public Shared Sub AffectationActivites(pFormUID As String)

        Dim oWaiter As New clsWaiter
        oWaiter.Show("Affectation à la ligne de document." & vbNewLine & "Merci de bien vouloir patienter...", "CC")
        Try

        ' Sets the shared blocLost flag before any grid change; this method does not reset it.
        blocLost = True

        ' GR_5 holds the candidate activities built by LoadGR_56. GR_3 receives changes for
        ' pending activities, and GR_4 gives the target document line.
        Dim oGR_AS_Nouvelles As Grid = SBOforms.Item(pFormUID).Items.Item("GR_5").Specific

        '#################################
        'GR_3 >> Ajout des activités venant du déroulement par dossier
        '#################################
        Dim oGR_AS_Existantes As Grid = SBOforms.Item(pFormUID).Items.Item("GR_3").Specific

        '#################################
        'GR_4 >> Lignes d'activités assignées à la ligne de document
        '#################################
        Dim oGR_AS_Nouvelles_Ligne As Grid = SBOforms.Item(pFormUID).Items.Item("GR_4").Specific

        '#################################
        'Mise à jour de la table associée, affectation du DocNum, du LineNum et de l'ObjectType
        '#################################
        Dim index_oGR_AS_Nouvelles As Integer = 0
        Dim activite_a_mettre_a_jour As Integer
        Dim selectedRow_As_Nouvelles As Integer

        ' With no row selected in GR_5 the loop does not run and nothing changes.
        For index_oGR_AS_Nouvelles = 0 To oGR_AS_Nouvelles.Rows.SelectedRows.Count - 1
            selectedRow_As_Nouvelles = oGR_AS_Nouvelles.GetDataTableRowIndex(oGR_AS_Nouvelles.Rows.SelectedRows.Item(index_oGR_AS_Nouvelles, BoOrderType.ot_RowOrder))
            ' Always the first selected row of GR_4, re-read on each pass, so every selected
            ' activity goes to the same document line. With no GR_4 selection this call throws.
            activite_a_mettre_a_jour = oGR_AS_Nouvelles_Ligne.GetDataTableRowIndex(oGR_AS_Nouvelles_Ligne.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder))

            ' A non-empty index means the activity was appended from GR_3 and exists only there;
            ' an empty one means it came from the database query.
            If oGR_AS_Nouvelles.DataTable.GetValue("Index nouvelle activité", selectedRow_As_Nouvelles) <> "" Then

                'Affectation simplifiée du Document type et du document lié
                Select Case oGR_AS_Nouvelles_Ligne.DataTable.GetValue("Type de document", activite_a_mettre_a_jour)
                    ' Only type codes 17 and 13 are copied; any other value leaves the GR_3 type
                    ' as it was, while document and line are still set below.
                    Case "17"

                        oGR_AS_Existantes.DataTable.SetValue("Type de document", oGR_AS_Nouvelles.DataTable.GetValue("Index nouvelle activité", selectedRow_As_Nouvelles), "17")

                    Case "13"

                        oGR_AS_Existantes.DataTable.SetValue("Type de document", oGR_AS_Nouvelles.DataTable.GetValue("Index nouvelle activité", selectedRow_As_Nouvelles), "13")

                End Select


                ' The stored index is the GR_3 row number, so these writes target the original
                ' pending row, e.g. index "4" updates row 4 of GR_3.
                oGR_AS_Existantes.DataTable.SetValue("Document lié", oGR_AS_Nouvelles.DataTable.GetValue("Index nouvelle activité", selectedRow_As_Nouvelles), oGR_AS_Nouvelles_Ligne.DataTable.GetValue("Document", activite_a_mettre_a_jour))

                oGR_AS_Existantes.DataTable.SetValue("Ligne de document", oGR_AS_Nouvelles.DataTable.GetValue("Index nouvelle activité", selectedRow_As_Nouvelles), oGR_AS_Nouvelles_Ligne.DataTable.GetValue("N° de la ligne", activite_a_mettre_a_jour))

                ' A non-zero billing amount is kept; only a zero amount is replaced by the unit
                ' price of the document line.
                If oGR_AS_Existantes.DataTable.GetValue("Facturation HT", oGR_AS_Nouvelles.DataTable.GetValue("Index nouvelle activité", selectedRow_As_Nouvelles)) = 0 Then
                    oGR_AS_Existantes.DataTable.SetValue("Facturation HT", oGR_AS_Nouvelles.DataTable.GetValue("Index nouvelle activité", selectedRow_As_Nouvelles), oGR_AS_Nouvelles_Ligne.DataTable.GetValue("Prix Unitaire", activite_a_mettre_a_jour))
                End If

            Else

                'Récupère l'objet activité via le Code Activité
                Dim oComp_activite_par_ligne As Contacts
                ' A new Contacts object is taken for each stored activity and filled by GetByKey
                ' using the activity code. If the key is not found, the activity is skipped
                ' without a message.
                oComp_activite_par_ligne = SBOcomp.GetBusinessObject(BoObjectTypes.oContacts)

                If oComp_activite_par_ligne.GetByKey(oGR_AS_Nouvelles.DataTable.GetValue("Code activité", selectedRow_As_Nouvelles)) Then

                    ''Affectation simplifiée du Document type et du document lié
                    Select Case oGR_AS_Nouvelles_Ligne.DataTable.GetValue("Type de document", activite_a_mettre_a_jour)
                        ' Same rule as for pending rows: only 17 and 13 set LinkedObj, and other
                        ' types leave it unchanged.
                        Case "17"

                            oComp_activite_par_ligne.UserFields.Fields.Item("U_IXVINOR_LinkedObj").Value = "17"

                        Case "13"

                            oComp_activite_par_ligne.UserFields.Fields.Item("U_IXVINOR_LinkedObj").Value = "13"

                    End Select

                    ' The document number and line number are written as text into the activity's
                    ' user fields.
                    oComp_activite_par_ligne.UserFields.Fields.Item("U_IXVINOR_LinkedOrder").Value = oGR_AS_Nouvelles_Ligne.DataTable.GetValue("Document", activite_a_mettre_a_jour).ToString

                    oComp_activite_par_ligne.UserFields.Fields.Item("U_IXVINOR_LinkOrdrL").Value = oGR_AS_Nouvelles_Ligne.DataTable.GetValue("N° de la ligne", activite_a_mettre_a_jour).ToString

                    ' Same zero rule as for pending rows: an existing billing amount is not
                    ' overwritten.
                    If oComp_activite_par_ligne.UserFields.Fields.Item("U_IXVINOR_FactuHT").Value = 0 Then
                        oComp_activite_par_ligne.UserFields.Fields.Item("U_IXVINOR_FactuHT").Value = oGR_AS_Nouvelles_Ligne.DataTable.GetValue("Prix Unitaire", activite_a_mettre_a_jour)
                    End If

                    ' Update writes the changes to the database. A nonzero return code only
                    ' produces a status-bar error, and the loop moves on to the next selected
                    ' activity.
                    lRetCode = oComp_activite_par_ligne.Update()

                    If lRetCode <> 0 Then
                        SBOTools.StatusBarSetText("Mise à jour de l'activité " & oGR_AS_Nouvelles.DataTable.GetValue("Code activité", selectedRow_As_Nouvelles) & " impossible", BoMessageTime.bmt_Long, BoStatusBarMessageType.smt_Error)
                    End If

                End If

            End If

        Next

        Finally
        ' Runs after success or an exception, so the waiter does not stay open.
        oWaiter.Close()
        End Try

    End Sub

#End Region

End Class
