' Prepares the activity-entry grid GR_3 on a form. It builds a query over activities (OCLG) that
' returns no rows, whose columns include every OCLG user field flagged as displayed in
' @IXVINOR_OPTSAISIE. It then turns many columns into combo boxes filled from helper classes, user
' tables and field value lists. Unless vide is set, it adds prefilled rows for each task line of
' grid GR_2. The folder combo is limited either to the folders selected on GR_1 or to the single
' folder in the codeDoss data source, depending on the ptEntree data source.
Option Explicit On

Imports SAPbobsCOM
Imports SAPbouiCOM
Imports IXVINOR_Waiter
Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass
Imports SD_One_Tools

Partial Public Class frmAssistantActivites

#Region "Chargement des données grilles"

    ''' <summary>
    ''' pformUID is the UID of the open form holding GR_1, GR_2 and GR_3. With vide True, only the
    ''' columns and combo values of GR_3 are built and no row is added. Any exception inside the Try
    ''' is logged, and the rest of the load is skipped.
    ''' </summary>
    Private Shared Sub LoadGR_3(ByVal pformUID As String, ByVal vide As Boolean)
        Dim clsWait As New clsWaiter

        ' The waiter is opened before the Try and closed after it, so it also closes when a caught
        ' error ends the load early.
        clsWait.Show("Génération en cours." + vbCrLf + _
            "Merci de bien vouloir patienter...", "CC")

        Try
            Dim strSQL As String
            Dim GR_3, GR_1 As SAPbouiCOM.Grid
            Dim DocDossier As SAPbouiCOM.ComboBoxColumn
            Dim TypeDoc As SAPbouiCOM.ComboBoxColumn
            Dim TypeDocValue As Dictionary(Of String, String)
            Dim FieldZU As System.Data.DataTable
            Dim SelLign As Integer
            Dim strKeyTableLine, NewLineGRID As String
            Dim rwTema As DataRow
            Dim rcTemp As SAPbobsCOM.Recordset
            Dim ValidValuesZU As Object
            Dim ColPartenaire As EditTextColumn
            Dim TypeActivite As Dictionary(Of String, String)
            Dim ActivitiesTypes As SAPbouiCOM.ComboBoxColumn
            Dim LDnumAtCard As String
            Dim rcValeur As SAPbobsCOM.Recordset
            Dim ZUGrid As SAPbouiCOM.ComboBoxColumn
            Dim TraitePar As Dictionary(Of String, clsPerson)
            Dim TraiteParCol As SAPbouiCOM.ComboBoxColumn
            Dim cblLieux As SAPbouiCOM.ComboBoxColumn
            Dim vLieux As Dictionary(Of String, String)
            Dim StrLieux As String
            Dim grDoc As SAPbouiCOM.Grid
            Dim ILigne, iLigneTemp, intFact, intTarget As Integer
            Dim rwUti, htAct As DataRow
            Dim grBillableInterv As SAPbouiCOM.ComboBoxColumn

            ' The French aliases become GR_3's column keys, and every later Columns.Item and
            ' SetValue call relies on them. Renaming an alias here means changing those calls too.
            ' This SQL Total is only the sum of the three hour figures.
            strSQL = "SELECT T1.""Code"" AS ""Dossier"", T1.""U_Libelle"" AS ""Libelle"", " + _
                        "T0.""U_IXVINOR_LinkedTache"" AS ""Tâche liée"", " + _
                        "T0.""U_IXVINOR_LinkedObj"" AS ""Type de document"", " + _
                        "T0.""U_IXVINOR_LinkedOrder"" AS ""Document lié"", " + _
                        "T0.""U_IXVINOR_LinkOrdrL"" AS ""Ligne de document"", " + _
                        "CAST(T0.""AttendUser"" AS VARCHAR(4)) AS ""Traité par"", " + _
                        "T0.""U_IXVINOR_Taux"" AS ""Taux horaire"", " + _
                        "CAST(T3.""U_ShortDesc"" AS VARCHAR(60)) AS ""Remarques"", " + _
                        "T0.""CardCode"" AS ""Partenaire"", " + _
                        "T2.""CardName"" AS ""Nom"", " + _
                        "T2.""CntctPrsn"" AS ""Contact"", " + _
                        "CAST(T0.""CntctType"" AS VARCHAR(4)) AS ""Type"", " + _
                        "CAST(T0.""CntctSbjct"" AS VARCHAR(100)) AS ""Sujet"", " + _
                        "T0.""Recontact"" AS ""Date de début"", " + _
                        "T0.""BeginTime"" AS ""Heure de début"", " + _
                        "T0.""endDate"" AS ""Date de fin"", " + _
                        "T0.""ENDTime"" AS ""Heure de fin"", " + _
                        "T0.""U_IXVINOR_Effectif"" AS ""Heures effectives"", " + _
                        "T0.""U_IXVINOR_Trajet"" AS ""Heures de déplacement"", " + _
                        "T0.""U_IXVINOR_Pause"" AS ""Heures de pause"", " + _
                        "T0.""U_IXVINOR_Effectif"" + " + _
                        "T0.""U_IXVINOR_Trajet"" + " + _
                        "T0.""U_IXVINOR_Pause"" AS ""Total"", " + _
                        "CAST(T0.""Location"" AS VARCHAR(10)) AS ""Lieu"", " + _
                        "T0.""Notes"" AS ""Contenus"", " + _
                        "T0.""U_IXVINOR_Facturabl"" AS ""Facturable"", " + _
                        "T0.""U_IXVINOR_FactuHT"" AS ""Facturation HT"" "


            rcTemp = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' CUFD is joined to get each displayed user field's type, which decides how the field
            ' is selected below.
            strKeyTableLine = "SELECT ""U_FieldID"", ""U_Description"", " + _
                                    "T1.""TypeID"" " + _
                                "FROM ""@IXVINOR_OPTSAISIE"" T0 " + _
                                "INNER JOIN CUFD T1 ON T0.""U_FieldID"" = T1.""AliasID"" " + _
                                "WHERE ""U_IsDisplayed"" = 'Y' AND T1.""TableID"" = 'OCLG'"
            rcTemp.DoQuery(strKeyTableLine)

            While rcTemp.EoF = False
                ' Date fields ('D') are turned into an eight-digit year-month-day string. HANA
                ' uses TO_VARCHAR and SQL Server uses CONVERT style 112, so both databases give
                ' the same text.
                If rcTemp.Fields.Item("TypeID").Value.ToString = "D" Then
                    If SBOTools.IsB1HVersion Then
                        strSQL += ", " + _
                            "TO_VARCHAR(T0.""U_" & rcTemp.Fields.Item("U_FieldID").Value.ToString & """, 'YYYYMMDD')"
                    Else
                        strSQL += ", CONVERT(VARCHAR(20),T0.""U_" & rcTemp.Fields.Item("U_FieldID").Value.ToString & """,112)"
                    End If

                    ' A date field's caption is its stored description, while other field types
                    ' run the description through Objets.StrClean first.
                    strSQL += " AS """ & rcTemp.Fields.Item("U_Description").Value.ToString & """ "
                Else
                    strSQL += ", T0.""U_" & _
                        rcTemp.Fields.Item("U_FieldID").Value.ToString & """ AS """ & _
                        Objets.StrClean(rcTemp.Fields.Item("U_Description").Value.ToString, False) & """ "
                End If

                rcTemp.MoveNext()
            End While
            rcTemp.MoveFirst()
            ' Each recordset is released once read so the COM object does not linger until garbage
            ' collection.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rcTemp)

            ' WHERE 1 = 2 means no row ever matches. ExecuteQuery therefore only defines the
            ' columns of GR_3's DataTable, and any rows come from the fill loop further down.
            strSQL += "FROM OCLG T0 " + _
                        "INNER JOIN ""@IXVINOR_DOSSIER"" T1 ON T0.""U_IXVINOR_Dossier"" = T1.""Code"" " + _
                        "INNER JOIN OCRD T2 ON T0.""CardCode"" = T2.""CardCode"" " + _
                        "INNER JOIN ""@IXVINOR_SUIVITACHE"" T3 ON T3.""U_Dossier"" = T1.""Code"" " + _
                        "WHERE 1 = 2"

            GR_3 = SBOforms.Item(pformUID).Items.Item("GR_3").Specific()
            GR_3.DataTable.ExecuteQuery(strSQL)
            GR_3.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_None

            'Ajout dossier
            GR_3.Columns.Item("Dossier").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
            ' The folder combo shows codes (cdt_Value). Its valid values are only the folders in
            ' scope for this form.
            DocDossier = GR_3.Columns.Item("Dossier")
            DocDossier.DisplayType = BoComboDisplayType.cdt_Value

            rcTemp = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The query ends with WHERE on purpose; the Select Case below appends the condition.
            strKeyTableLine = "SELECT ""Code"", ""U_Libelle"" FROM ""@IXVINOR_DOSSIER"" WHERE "

            Select Case SBOforms.Item(pformUID).DataSources.UserDataSources.Item("ptEntree").ValueEx

                ' One equality is added per selected GR_1 row, joined with OR. For example,
                ' folders A and B selected give "Code" = 'A' OR "Code" = 'B'.
                Case "menu", "cmd"
                    GR_1 = SBOforms.Item(pformUID).Items.Item("GR_1").Specific

                    SelLign = 0
                    For SelLign = 0 To GR_1.Rows.SelectedRows.Count - 1 Step 1
                        If SelLign <> 0 Then
                            strKeyTableLine += " OR "
                        End If

                        NewLineGRID = GR_1.DataTable.GetValue("Dossier", _
                        GR_1.Rows.SelectedRows.Item(SelLign, BoOrderType.ot_RowOrder)).ToString
                        ' Single quotes are doubled before embedding, so a code O'X becomes 'O''X'
                        ' in the SQL text.
                        strKeyTableLine += """Code"" = '" & Replace(NewLineGRID, "'", "''") & "'"
                    Next

                Case "dossier"
                    ' Opened from a folder: only the folder code held in codeDoss is offered.
                    strKeyTableLine += """Code"" = '" & Replace(SBOforms.Item(pformUID).DataSources.UserDataSources.Item("codeDoss").ValueEx, "'", "''") & "'"

            End Select

            rcTemp.DoQuery(strKeyTableLine)
            While rcTemp.EoF = False
                DocDossier.ValidValues.Add(CType(rcTemp.Fields.Item("Code").Value, String), CType(rcTemp.Fields.Item("U_Libelle").Value, String))
                rcTemp.MoveNext()
            End While

            System.Runtime.InteropServices.Marshal.ReleaseComObject(rcTemp)

            GR_3.Columns.Item("Libelle").Editable = False

            'Ajout type de document sur grille 3
            GR_3.Columns.Item("Type de document").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
            TypeDoc = GR_3.Columns.Item("Type de document")
            ' Codes are stored in the cell and descriptions are shown. The pairs come from the
            ' value list of the OCLG field IXVINOR_LinkedObj.
            TypeDoc.DisplayType = BoComboDisplayType.cdt_Description
            TypeDocValue = clsUFD1.FieldValues("OCLG", "IXVINOR_LinkedObj")

            For Each keyTypeDoc As String In TypeDocValue.Keys
                TypeDoc.ValidValues.Add(keyTypeDoc, TypeDocValue.Item(keyTypeDoc))
            Next

            ' Linking the column to lf_Order lets the user open the referenced sales order from
            ' the cell.
            CType(GR_3.Columns.Item("Document lié"), EditTextColumn).LinkedObjectType = SAPbouiCOM.BoLinkedObject.lf_Order

            ' These columns are read-only because the fill below derives them from the folder's
            ' partner or the task.
            GR_3.Columns.Item("Nom").Editable = False
            GR_3.Columns.Item("Contact").Editable = False
            GR_3.Columns.Item("Total").Editable = False
            GR_3.Columns.Item("Contenus").Editable = False

            'Ajout Traité par sur grille 3
            GR_3.Columns.Item("Traité par").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
            TraiteParCol = GR_3.Columns.Item("Traité par")
            TraiteParCol.DisplayType = BoComboDisplayType.cdt_Description

            ' Users are keyed by user id and shown as "LastName FirstName". The query casts
            ' AttendUser to VARCHAR(4) so the cell text can match these string keys.
            TraitePar = clsOHEM.UsersID(True)
            For Each UneColonneTraitePar As String In TraitePar.Keys
                TraiteParCol.ValidValues.Add(UneColonneTraitePar, TraitePar(UneColonneTraitePar).LastName & " " & TraitePar(UneColonneTraitePar).FirstName)
            Next

            'Ajout partenaire CFL
            ColPartenaire = CType(GR_3.Columns.Item("Partenaire"), EditTextColumn)
            ' CFL_1 must already exist on the form. Its CardCode alias is what gets written into
            ' Partenaire.
            ColPartenaire.ChooseFromListUID = "CFL_1"
            ColPartenaire.ChooseFromListAlias = "CardCode"

            'Ajout type contact sur grille 3
            GR_3.Columns.Item("Type").Editable = True
            ' The query casts CntctType to text so cell values compare as strings with the
            ' activity type keys.
            GR_3.Columns.Item("Type").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
            ActivitiesTypes = GR_3.Columns.Item("Type")
            ActivitiesTypes.DisplayType = BoComboDisplayType.cdt_Description
            TypeActivite = clsOCLT.ActivityTypes()

            For Each UneColonnePrio As String In TypeActivite.Keys
                ActivitiesTypes.ValidValues.Add(UneColonnePrio, TypeActivite.Item(UneColonnePrio))
            Next

            'Ajout lieux sur grille 3
            GR_3.Columns.Item("Lieu").Editable = True
            ' The query casts Location to VARCHAR(10) so cell values match the meeting location
            ' keys.
            GR_3.Columns.Item("Lieu").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
            cblLieux = GR_3.Columns.Item("Lieu")
            cblLieux.DisplayType = BoComboDisplayType.cdt_Description
            vLieux = clsOCLO.MeetingLocations()

            For Each UneColonneLieu As String In vLieux.Keys
                cblLieux.ValidValues.Add(UneColonneLieu, vLieux.Item(UneColonneLieu))
            Next

            'Ajout Oui/Non sur grille 3
            GR_3.Columns.Item("Facturable").Editable = True
            GR_3.Columns.Item("Facturable").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
            grBillableInterv = GR_3.Columns.Item("Facturable")
            grBillableInterv.DisplayType = BoComboDisplayType.cdt_Description
            ' Only these two values are accepted; the fill below defaults new rows to "Y".
            grBillableInterv.ValidValues.Add("Y", "Oui")
            grBillableInterv.ValidValues.Add("N", "Non")



            'Ajout des zone utilisateur sur table operations client
            strKeyTableLine = "SELECT T0.""U_FieldID"" AS ""ZU"", T0.""U_Description"" AS ""Description"", " + _
                                    "T1.""TypeID"", T1.""RTable"", T1.""NotNull"" " + _
                                    "FROM ""@IXVINOR_OPTSAISIE"" T0 " + _
                                    "INNER JOIN CUFD T1 ON T0.""U_FieldID"" = T1.""AliasID""" + _
                                    IIf(SBOTools.IsB1HVersion, "", " COLLATE FRENCH_CS_AS") + _
                                    " WHERE T0.""U_IsDisplayed"" = 'Y' AND T1.""TableID"" = 'OCLG'"

            ' The displayed OCLG fields are read again, this time with their linked user table
            ' (RTable). On SQL Server the join uses a case- and accent-sensitive French collation;
            ' HANA needs no COLLATE clause.
            FieldZU = ADOTools.QueryToDataTable(ADOcnSBO, strKeyTableLine, "")
            ' Each field gets its own recordset, released in Finally. This also runs after
            ' Continue For or an error. A failure on one field is logged and the next field is
            ' still processed.
            For Each rwTema In FieldZU.Rows
                rcValeur = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Try
                    ' For a field linked to a user table, the choices are that table's Code/Name
                    ' pairs. The leading blank entry lets the user clear the value.
                    If rwTema.Item("RTable").ToString <> "" Then
                        GR_3.Columns.Item(rwTema.Item("Description").ToString).Type = BoGridColumnType.gct_ComboBox
                        ZUGrid = GR_3.Columns.Item(rwTema.Item("Description").ToString)

                        ValidValuesZU = "SELECT ""Code"", ""Name"" FROM ""@" & rwTema.Item("RTable").ToString & """"
                        rcValeur.DoQuery(ValidValuesZU)
                        ZUGrid.ValidValues.Add("", "")

                        While Not rcValeur.EoF
                            ZUGrid.ValidValues.Add(rcValeur.Fields.Item("Code").Value.ToString, rcValeur.Fields.Item("Name").Value.ToString)
                            rcValeur.MoveNext()
                        End While
                    Else
                        ' Otherwise the choices are the field's own valid values in UFD1, skipping
                        ' empty FldValue entries.
                        LDnumAtCard = "SELECT T2.""FldValue"" AS ""Valeur"", T2.""Descr"" AS ""DescrValeur""" + _
                                            " FROM ""@IXVINOR_OPTSAISIE"" T0" + _
                                            " INNER JOIN CUFD T1 ON T0.""U_FieldID"" = T1.""AliasID""" + _
                                            IIf(SBOTools.IsB1HVersion, "", " COLLATE FRENCH_CS_AS") + _
                                            (" LEFT JOIN UFD1 T2 ON T1.""FieldID"" = T2.""FieldID""" + _
                                            " AND T2.""TableID"" = 'OCLG'" + _
                                            " WHERE T0.""U_IsDisplayed"" = 'Y'" + _
                                            " AND T1.""TableID"" = 'OCLG'" + _
                                            " AND COALESCE(T2.""FldValue"", '') <> ''" + _
                                            " AND T1.""AliasID"" = '") + Replace(rwTema.Item("ZU").ToString, "'", "''") + "'"
                        rcValeur.DoQuery(LDnumAtCard)
                        ' A field with no valid values keeps its plain text column.
                        If rcValeur.EoF Then Continue For

                        GR_3.Columns.Item(rwTema.Item("Description").ToString).Type = BoGridColumnType.gct_ComboBox
                        ZUGrid = GR_3.Columns.Item(rwTema.Item("Description").ToString)
                        ZUGrid.ValidValues.Add("", "")

                        While Not rcValeur.EoF
                            ZUGrid.ValidValues.Add(rcValeur.Fields.Item("Valeur").Value.ToString, rcValeur.Fields.Item("DescrValeur").Value.ToString)
                            rcValeur.MoveNext()
                        End While
                    End If
                Catch ex As Exception
                    LogError("LoadGR_3:ValidValue des ZUs", ex)
                Finally
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(rcValeur)
                End Try
            Next

            If Not vide Then

                ' GR_2 may be grouped. Only leaf rows are task lines, and GetDataTableRowIndex
                ' maps a visible row to its DataTable row.
                grDoc = SBOapp.Forms.Item(pformUID).Items.Item("GR_2").Specific

                SBOapp.Forms.Item(pformUID).Freeze(True)

                ILigne = 0
                intTarget = 0
                ' intTarget is not reset per task, so rows are appended in sequence. For example,
                ' counts 2 then 3 fill rows 0-1, then 2-4, because the inner For leaves intTarget
                ' one past its last value.
                For ILigne = 0 To grDoc.Rows.Count - 1 Step 1
                    If grDoc.Rows.IsLeaf(ILigne) Then
                        iLigneTemp = grDoc.GetDataTableRowIndex(ILigne)

                        ' "Nombre d'activités" is how many activity rows to create for this task.
                        ' Zero skips the task.
                        intFact = grDoc.DataTable.GetValue("Nombre d'activités", iLigneTemp)

                        If intFact <> 0 Then
                            For intTarget = intTarget To (intTarget + intFact - 1) Step 1
                                ' Add appends at the end while values go to index intTarget. This
                                ' keeps the table one row ahead of the row being filled.
                                GR_3.DataTable.Rows.Add()

                                With GR_3.DataTable
                                    .SetValue("Dossier", intTarget, grDoc.DataTable.GetValue("Dossier", iLigneTemp))
                                    .SetValue("Libelle", intTarget, _
                                          clsDossier.GetLibelle(grDoc.DataTable.GetValue("Dossier", iLigneTemp).ToString))
                                    .SetValue("Tâche liée", intTarget, grDoc.DataTable.GetValue("Code Tâche", iLigneTemp))

                                    ' The task's Responsable is looked up as an employee to get
                                    ' the user id and hourly rate.
                                    rwUti = clsOHEM.GetEmployeeDataRow(grDoc.DataTable.GetValue("Responsable", iLigneTemp))
                                    ' A task with no known person in charge leaves both empty.
                                    If rwUti IsNot Nothing Then .SetValue("Traité par", intTarget, rwUti.Item("userId").ToString)

                                    If rwUti IsNot Nothing Then .SetValue("Taux horaire", intTarget, rwUti.Item("U_IXVINOR_Taux").ToString)

                                    ' Remarques and Contenus take the folder-task's own short
                                    ' description and comments. When these are empty, they fall
                                    ' back to the task definition's description and contents.
                                    ' Comments are cast to NVARCHAR(20) only for the emptiness
                                    ' test.
                                    StrLieux = "SELECT CASE WHEN COALESCE(T0.""U_ShortDesc"", '') = '' " + _
                                                "THEN T1.""U_Description"" ELSE T0.""U_ShortDesc"" END AS ""U_Description"", " + _
                                                "CASE WHEN CAST(COALESCE(T0.""U_Commentaires"", '') AS NVARCHAR(20)) = '' " + _
                                                "THEN T1.""U_Contenus"" ELSE T0.""U_Commentaires"" END AS ""U_Commentaires"" " + _
                                                "FROM ""@IXVINOR_SUIVITACHE"" T0 " + _
                                                "INNER JOIN ""@IXVINOR_TACHE"" T1 ON T0.""U_Tache"" = T1.""Code"" " + _
                                                "WHERE T0.""U_Dossier"" = '" + _
                                                Replace(grDoc.DataTable.GetValue("Dossier", iLigneTemp).ToString, "'", "''") + _
                                                "' AND T0.""U_Tache"" = '" & _
                                                Replace(grDoc.DataTable.GetValue("Code Tâche", iLigneTemp).ToString, "'", "''") & "'"

                                    ' Rows(0) throws when the folder-task pair has no row. The
                                    ' outer handler then logs the error and stops the fill with
                                    ' the rows written so far.
                                    htAct = ADOTools.QueryToDataTable(ADOcnSBO, StrLieux, "").Rows(0)

                                    .SetValue("Remarques", intTarget, htAct.Item("U_Description").ToString)
                                    .SetValue("Contenus", intTarget, htAct.Item("U_Commentaires").ToString)


                                    'récupération des informations client
                                    StrLieux = "SELECT T0.""U_CardCode"", T1.""CardName"", " + _
                                                "T1.""CntctPrsn"" " + _
                                                "FROM ""@IXVINOR_DOSSIER"" T0 " + _
                                                "INNER JOIN OCRD T1 ON T0.""U_CardCode"" = T1.""CardCode"" " + _
                                                "WHERE T0.""Code"" = '" + _
                                                Replace(grDoc.DataTable.GetValue("Dossier", iLigneTemp).ToString, "'", "''") + "'"
                                    htAct = ADOTools.QueryToDataTable(ADOcnSBO, StrLieux, "").Rows(0)

                                    ' The partner from GR_2 wins when given; otherwise the
                                    ' folder's partner is used. Nom and Contact always come from
                                    ' the folder's partner.
                                    If grDoc.DataTable.GetValue("Partenaire", iLigneTemp).ToString <> "" Then
                                        .SetValue("Partenaire", intTarget, grDoc.DataTable.GetValue("Partenaire", iLigneTemp))
                                    Else
                                        .SetValue("Partenaire", intTarget, htAct.Item("U_CardCode").ToString)
                                    End If

                                    .SetValue("Nom", intTarget, htAct.Item("CardName").ToString)
                                    .SetValue("Contact", intTarget, htAct.Item("CntctPrsn"))

                                    'Type et sujet par dossier
                                    StrLieux = "SELECT CASE WHEN COALESCE(T0.""U_Type"", -10) = -10 " + _
                                                "THEN T1.""U_TypeAct"" ELSE T0.""U_Type"" END AS ""U_Type"", " + _
                                                "T2.""Name"", " + _
                                                "T0.""U_DebDate"" FROM ""@IXVINOR_SUIVITACHE"" T0 " + _
                                                "INNER JOIN ""@IXVINOR_TACHE"" T1 ON T0.""U_Tache"" = T1.""Code"" " + _
                                                "LEFT JOIN OCLS T2 ON CASE WHEN COALESCE(T0.""U_Sujet"", -10) = -10 " + _
                                                "THEN T1.""U_Sujet"" ELSE T0.""U_Sujet"" END = T2.""Code"" " + _
                                                "WHERE T0.""U_Dossier"" = '" + _
                                                Replace(grDoc.DataTable.GetValue("Dossier", iLigneTemp).ToString, "'", "''") + _
                                                "' AND T0.""U_Tache"" = '" & _
                                                Replace(grDoc.DataTable.GetValue("Code Tâche", iLigneTemp).ToString, "'", "''") & "'"

                                    ' COALESCE(..., -10) = -10 treats a null type or subject on
                                    ' the folder-task as unset and uses the task definition's
                                    ' value instead. The subject join is a LEFT JOIN, so Name may
                                    ' be null.
                                    htAct = ADOTools.QueryToDataTable(ADOcnSBO, StrLieux, "").Rows(0)

                                    .SetValue("Type", intTarget, htAct.Item("U_Type").ToString)

                                    ' Start and end date are both the folder-task's start date, so
                                    ' each activity covers a single day.
                                    .SetValue("Date de début", intTarget, htAct.Item("U_DebDate"))
                                    .SetValue("Date de fin", intTarget, htAct.Item("U_DebDate"))

                                    .SetValue("Sujet", intTarget, htAct.Item("Name"))

                                    'récupération des informations paramètres de travail
                                    Dim LigneServ As New clsParamHoraires _
                                        (CType(htAct.Item("U_DebDate"), Date).DayOfWeek)

                                    'heures effectives
                                    .SetValue("Heure de début", intTarget, LigneServ.HeureDebut)
                                    ' Times and hour figures come from clsParamHoraires built for
                                    ' the weekday of U_DebDate. A null U_DebDate makes the
                                    ' conversion to Date throw, which ends the fill through the
                                    ' outer handler.
                                    .SetValue("Heure de fin", intTarget, LigneServ.HeureFin)


                                    .SetValue("Heures effectives", intTarget, LigneServ.Effectif)
                                    .SetValue("Heures de déplacement", intTarget, LigneServ.Trajet)
                                    .SetValue("Heures de pause", intTarget, LigneServ.Pause)
                                    ' Unlike the query's hour sum, Total here is hours times the
                                    ' hourly rate read back from this row. For example, 7 + 1 +
                                    ' 0.5 hours at a rate of 60 give 510. When no employee was
                                    ' found, the rate is whatever the new row holds for that
                                    ' column.
                                    .SetValue("Total", intTarget, (LigneServ.Effectif + LigneServ.Trajet + _
                                                                    LigneServ.Pause) * .GetValue("Taux horaire", intTarget))

                                    ' New rows get the fixed location code "-2" and are billable
                                    ' by default.
                                    .SetValue("Lieu", intTarget, "-2")
                                    .SetValue("Facturable", intTarget, "Y")

                                End With
                            Next intTarget
                        End If
                    End If
                Next
                ' Because each Add keeps the table one row ahead of the rows filled, the last row
                ' is left unfilled after the loop and is removed here.
                GR_3.DataTable.Rows.Remove(GR_3.DataTable.Rows.Count - 1)

            End If
            ' Autosizing runs first; the fixed width of Contenus is set afterwards so autosizing
            ' does not override it.
            GR_3.AutoResizeColumns()

            GR_3.Columns.Item("Contenus").Width = 200


        Catch ex As Exception
            ' Errors are only logged. The grid keeps whatever columns and rows were set before the
            ' failure.
            LogError("frmAssistantActivites.LoadGR3", ex)
        End Try

        ' These run after both success and a caught error, so the form is never left frozen.
        ' Freeze(False) also runs when vide is True, even though Freeze(True) was not called.
        clsWait.Close()
        SBOapp.Forms.Item(pformUID).Freeze(False)

    End Sub


#End Region

End Class
