' Fills, checks and links the activity grid GR_3 of the assistant form, and loads the open sales
' lines grid GR_4, all from SAP Business One data. GR_3 rows are appended with default combo
' values. affectationDocGR_3 then ties them to the lines of the order whose number is held in the
' form's "cmdNum" data source: order lines without a task create new rows, and lines with a task
' fill existing unlinked rows carrying that task. ControleChampsGR_3 validates every GR_3 row, and
' MAJRemarquesContenu copies remarks from the task tracking table. LoadGR_4 empties GR_5 and GR_6
' and lists open order and invoice lines filtered by dossier according to the form's "ptEntree"
' entry point.
Imports System.Runtime.InteropServices

Partial Public Class frmAssistantActivites

    ''' <summary>
    ''' Appends one row to GR_3 and presets its four combo columns to the first entry of each
    ''' column's valid values. Every combo must already hold at least one valid value, or Item(0)
    ''' throws. The new row is always the last one, so Rows.Count - 1 is its index;
    ''' affectationDocGR_3 relies on this to fill the row it has just added.
    ''' </summary>
    Private Shared Sub AjoutLigneGR_3(sFormUID As String)
        Dim oCombo1, oCombo2, oCombo3, oCombo4 As SAPbouiCOM.ComboBoxColumn
        Dim oGrid As SAPbouiCOM.Grid = CType(SBOforms.Item(sFormUID).Items.Item("GR_3").Specific, SAPbouiCOM.Grid)

        oGrid.DataTable.Rows.Add()

        oCombo3 = oGrid.Columns.Item("Traité par")
        oGrid.DataTable.SetValue("Traité par", oGrid.DataTable.Rows.Count - 1, oCombo3.ValidValues.Item(0).Value)
        oCombo4 = oGrid.Columns.Item("Type")
        oGrid.DataTable.SetValue("Type", oGrid.DataTable.Rows.Count - 1, oCombo4.ValidValues.Item(0).Value)
        oCombo2 = oGrid.Columns.Item("Lieu")
        oGrid.DataTable.SetValue("Lieu", oGrid.DataTable.Rows.Count - 1, oCombo2.ValidValues.Item(0).Value)
        oCombo1 = oGrid.Columns.Item("Facturable")
        oGrid.DataTable.SetValue("Facturable", oGrid.DataTable.Rows.Count - 1, oCombo1.ValidValues.Item(0).Value)

    End Sub

    ''' <summary>
    ''' Reads the description and comments of the task tracking record matching the row's Dossier
    ''' and Tâche liée, and writes them into Remarques and Contenus of that same row. Single quotes
    ''' are doubled so that codes containing an apostrophe still form valid SQL. Only the
    ''' recordset's current (first) row is read, so if several records match, the first one wins.
    ''' </summary>
    Private Shared Sub MAJRemarquesContenu(sFormUID As String, indexRow As Integer)

        Dim oGrid As SAPbouiCOM.Grid
        Dim oRecordSet As SAPbobsCOM.Recordset
        Dim strSQL As String

        oGrid = CType(SBOforms.Item(sFormUID).Items.Item("GR_3").Specific, SAPbouiCOM.Grid)

        oRecordSet = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)

        strSQL = "SELECT ""U_Description"", ""U_Commentaires"" FROM ""@IXVINOR_SUIVITACHE"" " & _
                 "WHERE ""U_Dossier"" = '" & oGrid.DataTable.GetValue("Dossier", indexRow).ToString.Replace("'", "''") & "' AND " & _
                 """U_Tache"" = '" & oGrid.DataTable.GetValue("Tâche liée", indexRow).ToString.Replace("'", "''") & "'"

        oRecordSet.DoQuery(strSQL)

        oGrid.DataTable.SetValue("Remarques", indexRow, oRecordSet.Fields.Item("U_Description").Value)
        oGrid.DataTable.SetValue("Contenus", indexRow, oRecordSet.Fields.Item("U_commentaires").Value)
        ' The recordset is a COM object from the DI API and is released explicitly rather than
        ' left to garbage collection.
        Marshal.ReleaseComObject(oRecordSet)
    End Sub

    ''' <summary>
    ''' Walks every GR_3 row in order and stops at the first failing check, showing its message in
    ''' the status bar and returning False. An empty grid returns True. Checks per row: Dossier not
    ''' empty, then a real start date, then the remark length.
    ''' </summary>
    Private Shared Function ControleChampsGR_3(pFormUID As String) As Boolean
        Dim oGrid As SAPbouiCOM.Grid
        Dim oDate As Date
        Dim i As Integer

        oGrid = CType(SBOforms.Item(pFormUID).Items.Item("GR_3").Specific, SAPbouiCOM.Grid)

        i = 0
        While i <= oGrid.DataTable.Rows.Count - 1
            With oGrid.DataTable
                If .GetValue("Dossier", i).ToString = "" Then
                    IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("Veuillez entrer un Code Dossier.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    Return False
                Else
                    ' An unset date comes back as 30/12/1899, which is treated as missing.
                    oDate = CDate(.GetValue("Date de début", i))
                    ' Any date before 1900 counts as missing, which covers the default value
                    ' returned for an empty date cell.
                    If oDate.Year < 1900 Then
                        IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("Veuillez entrer une Date de début.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        Return False
                    Else

                        'Traitement colonne Remarques 
                        If .GetValue("Remarques", i).ToString.Length > 60 Then
                            IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("La taille de la remarques doit-être inférieure à 60 caractères", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            Return False
                        End If

                    End If
                End If
            End With
            i += 1
        End While

        Return True
    End Function

    ''' <summary>
    ''' Links GR_3 rows to the sales order whose DocNum is in "cmdNum". Each open non-inventory
    ''' order line is handled by quantity: untasked lines add one prefilled row per unit, tasked
    ''' lines consume existing rows with that task that have no linked document yet.
    ''' </summary>
    Private Shared Sub affectationDocGR_3(pStrFormUID As String)
        Dim oRecordset As SAPbobsCOM.Recordset
        oRecordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim oGrid As SAPbouiCOM.Grid
        Dim oDataTable As SAPbouiCOM.DataTable
        Dim strNumDoc, srtSQL As String
        Dim strCardCode, strCardName, strCntctPrsn, strCodeDossier, strLibDossier, strLineNum, strTacheDoss, strCLAIM, strDocEntry, strDocLie As String
        Dim dblPrice, dblEffectif, dblPause, dblDeplacement As Double
        Dim iHDebut, iHFin, iQuantity As Integer
        Dim iNumLig, IVisuLig, iNumLigFin As Integer

        Try

            oGrid = CType(SBOforms.Item(pStrFormUID).Items.Item("GR_3").Specific, SAPbouiCOM.Grid)

            oDataTable = oGrid.DataTable
            ' strNumDoc is later passed through CLng, so a non-numeric value throws and ends in
            ' the Catch block before any row is touched.
            strNumDoc = SBOforms.Item(pStrFormUID).DataSources.UserDataSources.Item("cmdNum").ValueEx

            'Rempli un Grid par rapport à la commande et les lignes de la commande en initialisant les colonnes utiles
            'pour trouver les deux éléments dans la grille 3
            srtSQL = "SELECT ""lCmd"".""DocEntry"", " & _
                            """lCmd"".""U_IXVINOR_Dossier"", " & _
                            """Dos"".""U_Libelle"", " & _
                            """cmd"".""CardCode"", " & _
                            """par"".""CardName"", " & _
                            """par"".""CntctPrsn"", " & _
                            """lCmd"".""LineNum"", " & _
                            "ROUND(CAST(""lCmd"".""Quantity"" AS DECIMAL), 0) AS ""QtyRound"", " & _
                            """lCmd"".""U_IXVINOR_TACHEDossier"", " & _
                            "CURRENT_TIMESTAMP AS ""DateJour"", " & _
                            """hor"".""U_HeureDebut"", " & _
                            """hor"".""U_HeureFin"", " & _
                            """hor"".""U_Effectif"", " & _
                            """hor"".""U_Pause"", " & _
                            """hor"".""U_Trajet"", " & _
                            """lCmd"".""Price"" " & _
                        "FROM ORDR ""cmd"" " & _
                        "INNER JOIN RDR1 ""lCmd"" ON ""lCmd"".""DocEntry"" = ""cmd"".""DocEntry"" AND ""cmd"".""DocNum"" = " & CLng(strNumDoc) & " AND ""lCmd"".""LineStatus"" <> 'C' " & _
                        "INNER JOIN OITM ""art"" ON ""art"".""ItemCode"" = ""lCmd"".""ItemCode"" AND ""art"".""InvntItem"" = 'N' " & _
                        "LEFT JOIN ""@IXVINOR_DOSSIER"" ""Dos"" ON ""Dos"".""Code"" = ""lCmd"".""U_IXVINOR_Dossier"" " & _
                        "INNER JOIN OCRD ""par"" ON ""par"".""CardCode"" = ""cmd"".""CardCode"", " & _
                        "(SELECT ""U_HeureDebut"", ""U_HeureFin"", ""U_Effectif"", ""U_Pause"", ""U_Trajet"" " & _
                        "FROM ""@IXVINOR_PARAMHORAIRES"" WHERE ""Code"" = '" & IXVINOR_ClassLib.Objets.StrClean(SD_One_Tools.clsParamHoraires.GetStrJourForParamsHoraires(Now.DayOfWeek), False) & "') hor"

            ' The query returns open (LineStatus not 'C') non-inventory lines of the order, each
            ' cross-joined with the single hour-parameter row for today's weekday. If no parameter
            ' row exists for that day, the cross join yields no lines at all. The dossier join is
            ' a LEFT JOIN, so a line without a dossier record still appears, with an empty label.
            oRecordset.DoQuery(srtSQL)

            Do Until oRecordset.EoF

                strDocEntry = oRecordset.Fields.Item("DocEntry").Value.ToString
                strTacheDoss = oRecordset.Fields.Item("U_IXVINOR_TACHEDossier").Value.ToString
                strLineNum = CStr(oRecordset.Fields.Item("LineNum").Value)
                ' Quantity is rounded in SQL before CInt, so a line quantity of 2.6 drives 3 units
                ' and 0.4 drives none.
                iQuantity = CInt(oRecordset.Fields.Item("QtyRound").Value)
                dblPrice = CDbl(oRecordset.Fields.Item("Price").Value)

                ' An empty task code chooses the creation branch; any task code switches to
                ' matching rows already present in GR_3.
                If strTacheDoss = "" Then
                    'Si pas de tache, ajout d'une ligne et remplissage des champs 
                    strCodeDossier = oRecordset.Fields.Item("U_IXVINOR_Dossier").Value.ToString
                    strLibDossier = oRecordset.Fields.Item("U_Libelle").Value.ToString

                    strCardCode = oRecordset.Fields.Item("Cardcode").Value.ToString
                    strCardName = oRecordset.Fields.Item("CardName").Value.ToString
                    strCntctPrsn = oRecordset.Fields.Item("CntctPrsn").Value.ToString

                    iHDebut = CInt(oRecordset.Fields.Item("U_HeureDebut").Value)
                    iHFin = CInt(oRecordset.Fields.Item("U_HeureFin").Value)

                    dblEffectif = CDbl(oRecordset.Fields.Item("U_Effectif").Value)
                    dblPause = CDbl(oRecordset.Fields.Item("U_Pause").Value)
                    dblDeplacement = CDbl(oRecordset.Fields.Item("U_Trajet").Value)

                    'Ajouter X ligne (X = la quantité)
                    For iNumLig = 0 To iQuantity - 1
                        ' One GR_3 row per unit: a quantity of 3 adds three identical rows, each
                        ' carrying the same dossier, partner, hours and unit price. A quantity of
                        ' 0 or less adds nothing.
                        AjoutLigneGR_3(pStrFormUID)
                        'compte la ligne 
                        IVisuLig = oDataTable.Rows.Count - 1
                        ' IVisuLig is the row just appended, so each SetValue below targets that
                        ' new row and no earlier one.
                        oDataTable.SetValue("Dossier", IVisuLig, strCodeDossier)
                        oDataTable.SetValue("Libelle", IVisuLig, strLibDossier)

                        ' "17" is the same type code LoadGR_4 gives order lines. Document lié
                        ' receives the order's DocNum taken from "cmdNum", the same number GR_4
                        ' shows as Document.
                        oDataTable.SetValue("Type de document", IVisuLig, "17")
                        oDataTable.SetValue("Document lié", IVisuLig, strNumDoc)
                        oDataTable.SetValue("Ligne de document", IVisuLig, strLineNum)

                        oDataTable.SetValue("Partenaire", IVisuLig, strCardCode)
                        oDataTable.SetValue("Nom", IVisuLig, strCardName)
                        oDataTable.SetValue("Contact", IVisuLig, strCntctPrsn)

                        ' Start and end dates both take the current moment, while the start and
                        ' end hours, effective, travel and pause durations come from today's
                        ' parameter row.
                        oDataTable.SetValue("Date de début", IVisuLig, Now)
                        oDataTable.SetValue("Heure de début", IVisuLig, iHDebut)

                        oDataTable.SetValue("Date de fin", IVisuLig, Now)
                        oDataTable.SetValue("Heure de fin", IVisuLig, iHFin)

                        oDataTable.SetValue("Heures effectives", IVisuLig, dblEffectif)
                        oDataTable.SetValue("Heures de déplacement", IVisuLig, dblDeplacement)
                        oDataTable.SetValue("Heures de pause", IVisuLig, dblPause)

                        oDataTable.SetValue("Facturation HT", IVisuLig, dblPrice)
                    Next
                Else
                    'si présence d'une tache, chercher s'il y a une ligne pas encore facturer dans Grid avec cette tache 
                    ' si il y a une ligne pas encore facturée dans les lignes du Grid, rempli les valeurs de la ligne 
                    ' jusqu'à épuisement de la quantité de la ligne de commande

                    For iNumLigFin = 0 To oGrid.DataTable.Rows.Count - 1

                        ' A row qualifies when its Tâche liée equals the line's task and its
                        ' Document lié is still empty. Filling Document lié removes the row from
                        ' later matches, so a second order line with the same task takes the next
                        ' free rows. Example: quantity 2 with three free matching rows fills the
                        ' first two and leaves the third. With only one free row, that one is
                        ' filled and the rest of the quantity is not used.
                        strCLAIM = oDataTable.GetValue("Tâche liée", iNumLigFin).ToString
                        strDocLie = oDataTable.GetValue("Document lié", iNumLigFin).ToString

                        If strCLAIM = strTacheDoss And strDocLie = "" Then
                            oDataTable.SetValue("Type de document", iNumLigFin, "17")
                            oDataTable.SetValue("Document lié", iNumLigFin, strNumDoc)
                            oDataTable.SetValue("Ligne de document", iNumLigFin, strLineNum)
                            oDataTable.SetValue("Facturation HT", iNumLigFin, dblPrice)
                            iQuantity = iQuantity - 1

                            If iQuantity = 0 Then
                                Exit For
                            End If
                        End If
                    Next

                End If
                ' Moving to the next record here keeps the loop advancing on both branches.
                oRecordset.MoveNext()
            Loop

            oDataTable = Nothing
            Marshal.ReleaseComObject(oRecordset)

        Catch ex As Exception
            ' Errors are logged and the recordset released. Rows already added or filled before
            ' the failure stay in the grid.
            LogError("frmAssistantActivites.affectationDocGR_3", ex)
            Marshal.ReleaseComObject(oRecordset)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds GR_4 from a UNION ALL of open non-inventory order lines (type '17') and open lines
    ''' of reserve invoices (isIns = 'Y', type '13'). The same dossier filter is applied to both
    ''' halves.
    ''' </summary>
    Public Shared Function LoadGR_4(pformUID As String) As Boolean

        Dim oGrid1, oGrid2 As SAPbouiCOM.Grid
        Dim oGrid5 As SAPbouiCOM.Grid = CType(SBOforms.Item(pformUID).Items.Item("GR_5").Specific, SAPbouiCOM.Grid)
        Dim oGrid6 As SAPbouiCOM.Grid = CType(SBOforms.Item(pformUID).Items.Item("GR_6").Specific, SAPbouiCOM.Grid)
        ' GR_5 and GR_6 are emptied on every reload of GR_4, before the new query runs.
        oGrid5.DataTable.Clear()
        oGrid6.DataTable.Clear()
        Dim strSQL As String
        Dim i As Integer

        strSQL = "SELECT T0.""U_IXVINOR_Dossier"" AS ""Dossier"", '17' AS ""Type de document"", " & _
                "T0.""DocNum"" AS ""Document"", T0.""NumAtCard"" AS ""Ref Client"", " & _
                "T1.""LineNum"" AS ""N° de la ligne"", " & _
                "T1.""ItemCode"" AS ""Article"", T1.""Dscription"" AS ""Description Article"", " & _
                "T1.""Price"" AS ""Prix Unitaire"", T1.""Quantity"" AS ""Quantité"", T1.""LineTotal"" AS ""Total HT"" " & _
            "FROM ORDR T0 " & _
            "INNER JOIN RDR1 T1 ON T0.""DocEntry"" = T1.""DocEntry"" " & _
            "INNER JOIN OITM T2 ON T1.""ItemCode"" = T2.""ItemCode"" WHERE "
        i = 0

        oGrid1 = CType(SBOapp.Forms.Item(pformUID).Items.Item("GR_1").Specific, SAPbouiCOM.Grid)
        Dim strInClause As String = ""
        Dim strDosCode As String
        Dim sCol As System.Collections.Generic.Dictionary(Of String, String)

        ' "menu" builds an OR group from the Dossier of each row selected in GR_1, and "dossier"
        ' uses the single code in "codeDoss". Any other entry value adds no dossier filter.
        ' Example with selected dossiers A and B: "( T1.U_IXVINOR_Dossier = 'A' OR
        ' T1.U_IXVINOR_Dossier = 'B') AND ".
        Select Case SBOforms.Item(pformUID).DataSources.UserDataSources.Item("ptEntree").ValueEx
            Case "menu"
                ' add filter
                strInClause = strInClause & "("
                For i = 0 To CType(oGrid1.Rows.SelectedRows, SAPbouiCOM.SelectedRows).Count - 1
                    If (i <> 0) Then strInClause = strInClause & " OR "
                    strDosCode = oGrid1.DataTable.GetValue("Dossier", CType(oGrid1.Rows.SelectedRows, SAPbouiCOM.SelectedRows).Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString
                    strInClause = strInClause & " T1.""U_IXVINOR_Dossier"" = '" & strDosCode.Replace("'", "''") & "'"
                Next
                strInClause = strInClause & ") AND "
            Case "dossier"
                strDosCode = SBOforms.Item(pformUID).DataSources.UserDataSources.Item("codeDoss").ValueEx

                strInClause = strInClause & " T1.""U_IXVINOR_Dossier"" = '" & strDosCode.Replace("'", "''") & "' AND "
        End Select

        strSQL = strSQL & strInClause & _
                " T2.""InvntItem"" = 'N' AND T1.""LineStatus"" = 'O' AND T0.""DocStatus"" = 'O' " & _
            "UNION ALL " & _
            "SELECT T0.""U_IXVINOR_Dossier"" AS ""Dossier"", '13' AS ""Type de document"", " & _
                "T0.""DocNum"" AS ""Document"", T0.""NumAtCard"" AS ""Ref Client"", " & _
                "T1.""LineNum"" AS ""N° de la ligne"", " & _
                "T1.""ItemCode"" AS ""Article"", T1.""Dscription"" AS ""Description Article"", " & _
                "T1.""Price"" AS ""Prix Unitaire"", T1.""Quantity"" AS ""Quantité"", T1.""LineTotal"" AS ""Total HT"" " & _
            "FROM OINV T0 " & _
            "INNER JOIN INV1 T1 ON T0.""DocEntry"" = T1.""DocEntry"" AND T0.""isIns"" = 'Y' " & _
            "INNER JOIN OITM T2 ON T1.""ItemCode"" = T2.""ItemCode"" WHERE "

        strSQL = strSQL & strInClause & _
                 " T2.""InvntItem"" = 'N' AND T1.""LineStatus"" = 'O' AND T0.""DocStatus"" = 'O'"

        oGrid2 = CType(SBOforms.Item(pformUID).Items.Item("GR_4").Specific, SAPbouiCOM.Grid)

        oGrid2.DataTable.ExecuteQuery(strSQL)
        oGrid2.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Auto
        ' CollapseLevel 3 groups the rows by the first three columns (Dossier, Type de document,
        ' Document), which gives each document a collapsible header row.
        oGrid2.CollapseLevel = 3

        oGrid2.Columns.Item("Dossier").Editable = False
        oGrid2.Columns.Item("Type de document").Editable = False
        oGrid2.Columns.Item("Type de document").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
        Dim oCombo As SAPbouiCOM.ComboBoxColumn = CType(oGrid2.Columns.Item("Type de document"), SAPbouiCOM.ComboBoxColumn)
        oCombo.DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
        ' The combo entries come from the valid values of the OCLG user field IXVINOR_LinkedObj,
        ' so the codes '17' and '13' show their descriptions. This only works if that field
        ' defines those codes.
        sCol = clsUFD1.FieldValues("OCLG", "IXVINOR_LinkedObj")
        For Each str As String In sCol.Keys
            oCombo.ValidValues.Add(str, sCol.Item(str))
        Next
        oGrid2.Columns.Item("Ref Client").Editable = False
        oGrid2.Columns.Item("Document").Editable = False
        ' The link arrow is set to the sales order object for every row in this column, including
        ' the invoice rows.
        CType(oGrid2.Columns.Item("Document"), SAPbouiCOM.EditTextColumn).LinkedObjectType = CStr(SAPbobsCOM.BoObjectTypes.oOrders)
        oGrid2.Columns.Item("N° de la ligne").Editable = False
        oGrid2.Columns.Item("Article").Editable = False
        oGrid2.Columns.Item("Description Article").Editable = False
        oGrid2.Columns.Item("Prix Unitaire").Editable = False
        oGrid2.Columns.Item("Quantité").Editable = False
        oGrid2.Columns.Item("Total HT").Editable = False

        oGrid2.AutoResizeColumns()

        ' Returns True when the Dossier of the first row is empty, which is what an empty result
        ' leaves in the grid.
        Return oGrid2.DataTable.GetValue("Dossier", 0) = ""

    End Function

    ''' <summary>
    ''' Returns Rows.IsLeaf for the given row index of GR_4: True for a data row, False for a group
    ''' header row produced by the collapse level set in LoadGR_4.
    ''' </summary>
    Public Shared Function GR_4RowIsCollapse(pFormUID As String, indexRow As Integer) As Boolean
        Dim oGrid As SAPbouiCOM.Grid

        oGrid = CType(SBOapp.Forms.Item(pFormUID).Items.Item("GR_4").Specific, SAPbouiCOM.Grid)

        Return oGrid.Rows.IsLeaf(indexRow)

    End Function

End Class
