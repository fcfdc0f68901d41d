' Builds and shows a dossier's margin breakdown on the dossier form, grouped by the method held in
' the user data source RegMethod. LoadMarges first syncs the base document type, method and
' document numbers with the @IXVINOR_MARGES_PARAMS table. It then calls the IXVINOR_SDOne_Marge
' procedure and reads the dossier's SDONE_Marge rows. With pActDetail it opens a separate window
' from frmSelection.srf that lists the rows whose RegrMeth is the method prefixed with 'D'.
' Otherwise it fills ZeGridMarge on pane 9 with theoretical and realised margins, totals and an
' optional configurable extra indicator. The user data sources CodeDos, RegMethod, TyMargDoc,
' DocMgEnt and the Val* options are the state read and written along the way.
Imports System.Xml
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports SD_One_Tools
Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass.SBOTools


Partial Public Class frmDossier

#Region "Méthodes privées"

#Region "Chargements combos"

    ''' <summary>
    ''' pinit is set when the dossier is being loaded: it reads the margin settings from the
    ''' database instead of writing them back, and it never fills the grid. pActDetail sends the
    ''' result to a new detail window instead of ZeGridMarge.
    ''' </summary>
    Private Sub LoadMarges(Optional ByVal pinit As Boolean = False, Optional ByVal pActDetail As Boolean = False)

        ' A single recordset serves every query in the method, each DoQuery replacing the previous
        ' result. The Finally block releases it, including on the Exit Sub paths.
        Dim oRs As SAPbobsCOM.Recordset = Nothing
        Try
            Dim oDatas As SAPbouiCOM.UserDataSources
            Dim FldList As String
            Dim oMargParams As clsParamGeneraux.clsMargeDossierParams
            Dim DossierMarge As String, SQLGridMarge As String
            Dim CaT As Double, CaR As Double, ActR As Double, AchaR As Double, FraisR As Double
            Dim TmpAchaR As Double
            Dim oForm_DetailsMarge As SAPbouiCOM.Form
            Dim FrmIdChild As String
            Dim strXML As System.Xml.XmlDocument
            Dim IndicMargeSupN As String, IndicMargeSupR As String
            Dim oGrid As SAPbouiCOM.Grid
            Dim oCol As SAPbouiCOM.GridColumn, oColDest As SAPbouiCOM.GridColumn
            Dim L As Integer
            Dim TmpVal1 As Double, TmpVal2 As Double

            Dim SqlVal As String

            Dim oComboColumn As SAPbouiCOM.ComboBoxColumn
            Dim oValidVals As SAPbouiCOM.ValidValues

            oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' Every field read or written below goes through this collection, so a field's value
            ' set in one branch is what later steps test.
            oDatas = SboUserDataSources

            'Renseigne le type de marge avec les documents de base si on charge le dossier
            If pinit Then

                'Pour chaque niveau de marge existant
                oRs.DoQuery("select ""U_DocType"", ""U_DocEntry"", ""U_Type"" from ""@IXVINOR_MARGES_PARAMS"" where ""U_Dossier""='" & StrClean(oDatas.Item("CodeDos").ValueEx, False) & "' ")

                ' Only the first parameter row's document type and method are copied, even when
                ' the dossier has several rows.
                If Not oRs.EoF Then

                    oDatas.Item("TyMargDoc").Value = oRs.Fields.Item("U_DocType").Value

                    oDatas.Item("RegMethod").Value = oRs.Fields.Item("U_Type").Value

                    ' Type "17" resolves the stored DocEntry values against ORDR and any other
                    ' type resolves them against OQUT. The default "23" set below therefore reads
                    ' OQUT.
                    Select Case oRs.Fields.Item("U_DocType").Value

                        Case "17"
                            oRs.DoQuery("select ""DocNum"" from ORDR where ""DocEntry"" in ( select ""U_DocEntry"" from ""@IXVINOR_MARGES_PARAMS"" where ""U_Dossier""='" & StrClean(oDatas.Item("CodeDos").ValueEx, False) & "') ")
                        Case Else

                            oRs.DoQuery("select ""DocNum"" from OQUT where ""DocEntry"" in ( select ""U_DocEntry"" from ""@IXVINOR_MARGES_PARAMS"" where ""U_Dossier""='" & StrClean(oDatas.Item("CodeDos").ValueEx, False) & "') ")
                    End Select

                    DossierMarge = ""

                    ' Joins every returned DocNum with ", ", so DocNums 105 and 108 give "105,
                    ' 108" in DocMgEnt.
                    While Not oRs.EoF

                        If Not DossierMarge = "" Then
                            DossierMarge = DossierMarge & ", "
                        End If

                        DossierMarge = DossierMarge & oRs.Fields.Item(0).Value.ToString

                        oRs.MoveNext()

                    End While

                    oDatas.Item("DocMgEnt").Value = DossierMarge

                Else   '-----Pas de marges définis donc on prend le type de marge et le type de document par défaut

                    'Type de méthode de calcul
                    Dim tmpRegMeth As String = clsParamGeneraux.DefaultReg

                    ' Falls back to "Profit" when no default method is configured, so RegMethod is
                    ' never left empty on this path.
                    If tmpRegMeth <> "" Then
                        oDatas.Item("RegMethod").Value = tmpRegMeth
                    Else
                        oDatas.Item("RegMethod").Value = "Profit"
                    End If

                    'Type de document -> Quote
                    oDatas.Item("TyMargDoc").Value = "23"

                    'Vide la valeur des documents
                    oDatas.Item("DocMgEnt").Value = ""

                End If

            Else

                ' When not loading, the method comes from the form and is written back to every
                ' parameter row of the dossier. If the dossier has no rows, the UPDATE changes
                ' nothing.
                Dim tmpRegMeth As String = oDatas.Item("RegMethod").Value

                If tmpRegMeth = "" Then

                    tmpRegMeth = clsParamGeneraux.DefaultReg

                    If tmpRegMeth <> "" Then
                        oDatas.Item("RegMethod").Value = tmpRegMeth
                    Else
                        oDatas.Item("RegMethod").Value = "Profit"
                    End If

                End If

                oRs.DoQuery("UPDATE ""@IXVINOR_MARGES_PARAMS"" SET ""U_Type"" = '" & Replace(oDatas.Item("RegMethod").Value, "'", "''") & "' WHERE ""U_Dossier"" = '" & StrClean(oDatas.Item("CodeDos").ValueEx, False) & "' ")

            End If

            ' Stops when no base document or document type is set. On load with no stored
            ' parameters, DocMgEnt has just been emptied, so this exit is always taken then, and
            ' silently because the message is skipped when pinit is set.
            If oDatas.Item("DocMgEnt").ValueEx = "" OrElse oDatas.Item("TyMargDoc").ValueEx = "" Then

                If Not pinit Then
                    SboApp.SetStatusBarMessage("Veuillez sélectionner un document de base pour le calcul des marges", BoMessageTime.bmt_Short, True)
                End If

                Exit Sub

            Else

                'Récupère le Champ de liste à afficher
                FldList = ""
                DossierMarge = ""

                ' The procedure receives the dossier, the method and the four ValAchat,
                ' ValActCour, ValActClot and ValFrais options, and is run before any SDONE_Marge
                ' read below. When IsB1HVersion is set it is invoked with CALL and parentheses,
                ' otherwise with Exec.
                If IsB1HVersion Then

                    oRs.DoQuery("CALL ""IXVINOR_SDOne_Marge"" ('" & StrClean(oDatas.Item("CodeDos").ValueEx, False) & "', '" & Replace(oDatas.Item("RegMethod").Value, "'", "''") & "' , '" & Replace(oDatas.Item("ValAchat").ValueEx, "'", "''") & "' ,'" & Replace(oDatas.Item("ValActCour").ValueEx, "'", "''") & "' ,'" & Replace(oDatas.Item("ValActClot").ValueEx, "'", "''") & "' ,'" & Replace(oDatas.Item("ValFrais").ValueEx, "'", "''") & "') ")

                Else

                    oRs.DoQuery("Exec IXVINOR_SDOne_Marge '" & StrClean(oDatas.Item("CodeDos").ValueEx, False) & "', '" & Replace(oDatas.Item("RegMethod").Value, "'", "''") & "' , '" & Replace(oDatas.Item("ValAchat").ValueEx, "'", "''") & "' ,'" & Replace(oDatas.Item("ValActCour").ValueEx, "'", "''") & "' ,'" & Replace(oDatas.Item("ValActClot").ValueEx, "'", "''") & "' ,'" & Replace(oDatas.Item("ValFrais").ValueEx, "'", "''") & "' ")

                End If

                ' FldList becomes the alias of the Regr column and the key used to find that
                ' column in the grid afterwards, so both must stay identical. DossierMarge becomes
                ' a code/name lookup query that feeds the combo's valid values.
                Select Case oDatas.Item("RegMethod").Value
                    Case "Aucun", ""
                        FldList = "Article"
                        ' The pattern has a leading % only, so it matches RegrMeth values ending
                        ' in the method. For "Profit" the pattern '%PROFIT' matches both "Profit"
                        ' and "DProfit" rows.
                        DossierMarge = "Select ""ItemCode"" , ""ItemName"" from OITM where ""ItemCode"" in " &
                                        "(Select ""Regr"" from ""SDONE_Marge"" where UPPER(""RegrMeth"") like '%" & oDatas.Item("RegMethod").Value.ToUpper & "')"

                    Case "Projet"
                        FldList = "Projet"
                        DossierMarge = "Select ""PrjCode"" , ""PrjName"" from OPRJ where ""PrjCode"" in " &
                                        "(Select ""Regr"" from ""SDONE_Marge"" where UPPER(""RegrMeth"") like '%" & oDatas.Item("RegMethod").Value.ToUpper & "')"

                    Case "Profit"
                        FldList = "Centre de profit"
                        DossierMarge = "Select ""OcrCode"", ""OcrName"" from OOCR where ""OcrCode"" in " &
                                        "(Select ""Regr"" from ""SDONE_Marge"" where UPPER(""RegrMeth"") like '%" & oDatas.Item("RegMethod").Value.ToUpper & "')"

                    ' For "FrnName" no lookup query is built, so only the two fixed ZZ values are
                    ' added to the combo.
                    Case "Four", "FrnName"
                        FldList = "Fournisseur"
                        If oDatas.Item("RegMethod").Value = "Four" Then
                            DossierMarge = "Select ""CardCode"" , ""CardName"" from OCRD where ""CardCode"" in " &
                                            "(Select ""Regr"" from ""SDONE_Marge"" where UPPER(""RegrMeth"") like '%" & oDatas.Item("RegMethod").Value.ToUpper & "')"
                        End If

                    Case "GrpArt"
                        FldList = "Groupe article"
                        DossierMarge = "Select ""ItmsGrpCod"" , ""ItmsGrpNam"" from OITB where cast(""ItmsGrpCod"" as varchar(10)) in " &
                                       "(Select ""Regr"" from ""SDONE_Marge"" where UPPER(""RegrMeth"") like '%" & oDatas.Item("RegMethod").Value.ToUpper & "')"

                    ' For "Spec" the column title is the description selected in the cRegMethod
                    ' combo. No lookup query is built in this case.
                    Case "Spec"
                        FldList = CType(SboForm.Items.Item("cRegMethod").Specific, SAPbouiCOM.ComboBox).Selected.Description

                End Select


                If pActDetail Then

                    ' The new form's uid is patched into the loaded XML before LoadBatchActions,
                    ' so that each detail window gets a distinct uid.
                    strXML = New System.Xml.XmlDocument
                    ' The counter gives each detail window its own uid: value 3 gives
                    ' "IXVINOR_Sel3" and leaves the counter at 4.
                    FrmIdChild = "IXVINOR_Sel" & IXVINOR_Sel.ToString
                    IXVINOR_Sel = IXVINOR_Sel + 1

                    strXML = LoadAndCleanSRF(AppPath & "frmSelection.srf")

                    strXML.SelectSingleNode("/Application/forms/action/form/@uid").Value = FrmIdChild

                    SboApp.LoadBatchActions(strXML.InnerXml)

                    FormLoadSettings("SD-One", FrmIdChild, True, False, "")

                    oForm_DetailsMarge = SboForms.Item(FrmIdChild)

                    ' The detail form stays frozen while its grid is queried and formatted, and is
                    ' unfrozen before the early exit.
                    oForm_DetailsMarge.Freeze(True)
                    oForm_DetailsMarge.Title = "Détails de la marge des temps pour le dossier"
                    oGrid = oForm_DetailsMarge.Items.Item("ZeGrid").Specific
                    ' Only the rows whose RegrMeth is "D" followed by the method are shown here,
                    ' for example "DProfit" for "Profit". The main grid below reads the rows
                    ' without the prefix.
                    oGrid.DataTable.ExecuteQuery("Select  ""Regr"" as """ & StrClean(FldList, False) & """, ""PreCa"" as ""CA théorique"", " &
                                                 """PreBase"" ""Base marge théorique"" , ""PostCA"" ""CA réalisé"", ""PostAchat"" ""Achat réalisé""" &
                                                 " from ""SDONE_Marge"" where ""Dossier""='" & StrClean(oDatas.Item("CodeDos").ValueEx, False) & "' and ""RegrMeth""='D" & Replace(oDatas.Item("RegMethod").Value, "'", "''") & "'" &
                                                 " order by 1")

                    ' Turning the Regr column into a combo with description display shows each
                    ' code's name instead of the raw code.
                    oGrid.Columns.Item(FldList).Type = BoGridColumnType.gct_ComboBox
                    CType(oGrid.Columns.Item(FldList), ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description

                    oComboColumn = oGrid.Columns.Item(FldList)
                    oValidVals = oComboColumn.ValidValues

                    If Not DossierMarge = "" Then

                        oRs.DoQuery(DossierMarge)

                        If Not oRs.EoF Then
                            While Not oRs.EoF
                                oValidVals.Add(oRs.Fields.Item(0).Value.ToString, oRs.Fields.Item(1).Value.ToString)
                                oRs.MoveNext()
                            End While
                        End If
                    End If

                    ' These two entries are always added after the lookup rows, so the codes
                    ' ZZ-ACT and ZZ-#N/A display as labels in every method.
                    oValidVals.Add("ZZ-ACT", "Activités")
                    oValidVals.Add("ZZ-#N/A", "Non définis")

                    oValidVals = Nothing


                    ' Every column is made read-only.
                    For Each oCol In oGrid.Columns

                        oCol.Editable = False

                    Next


                    With oGrid.Columns

                        .Item(FldList).BackColor = Microsoft.VisualBasic.RGB(128, 128, 128)
                        .Item(FldList).ForeColor = Microsoft.VisualBasic.RGB(255, 255, 255)
                        .Item(FldList).TextStyle = SAPbouiCOM.BoTextStyle.ts_BOLD

                        .Item("CA théorique").BackColor = Microsoft.VisualBasic.RGB(216, 221, 241)
                        .Item("Base marge théorique").BackColor = Microsoft.VisualBasic.RGB(216, 221, 241)

                        .Item("CA réalisé").BackColor = Microsoft.VisualBasic.RGB(147, 177, 215)
                        .Item("CA réalisé").TextStyle = SAPbouiCOM.BoTextStyle.ts_BOLD

                        .Item("Achat réalisé").BackColor = Microsoft.VisualBasic.RGB(147, 177, 215)
                        .Item("Achat réalisé").TextStyle = SAPbouiCOM.BoTextStyle.ts_BOLD

                    End With

                    oForm_DetailsMarge.Freeze(False)

                    ' Leaves without reaching the Freeze(False) that follows the Try block; the
                    ' detail form was already unfrozen above.
                    Exit Sub

                Else

                    'Les marges ont été affichés sur le formulaire d'origine

                    If Not SboForm.PaneLevel = 9 Or pinit Then
                        ' ZeGridMarge is only rebuilt when pane 9 is showing and the dossier is
                        ' not being loaded. Otherwise its rows are cleared, except on load, and
                        ' the method ends.
                        If Not pinit Then
                            ZeGridMarge.DataTable.Rows.Clear()
                        End If

                        Exit Sub

                    End If

                    ' The form is unfrozen, moved from pane 9 to 10 and frozen again while the
                    ' grid is rebuilt. The end of this branch returns it to pane 9.
                    SboForm.Freeze(False)

                    If SboForm.PaneLevel = 9 Then
                        SboForm.PaneLevel = 10
                    End If


                    SboForm.Freeze(True)

                    ' The margin is sales minus base, and the percentage guards against a zero
                    ' base. For example, PreCa 1000 and PreBase 750 give a margin of 250 and 25.
                    ' Realised cost is the sum of purchases, time and expenses. The two
                    ' {IndicMargeSup…} placeholders must be replaced below before the query runs.
                    SqlVal = "SELECT ""Regr"" AS """ & StrClean(FldList, False) & """, ""PreCa"" AS ""CA théorique"", ""PreBase"" AS ""Base marge théorique"", ""PreCa"" - ""PreBase"" AS ""Marge théorique"", " &
                                  "CASE WHEN ""PreCa"" <> 0 THEN (""PreCa"" - ""PreBase"") / ""PreCa"" ELSE 0 END * 100 AS ""Prc. marge théorique"" {IndicMargeSupPrev} , ""PostCA"" AS ""CA réalisé"", ""PostAchat"" AS ""Achat réalisé"", ""PostTemps"" AS ""Temps réalisé"", " &
                                  """PostFrais"" AS ""Frais réalisé"", ""PostCA"" - (""PostAchat"" + ""PostTemps"" + ""PostFrais"") AS ""Marge réalisée"", " &
                                  "CASE WHEN ""PostCA"" <> 0 THEN (""PostCA"" - (""PostAchat"" + ""PostTemps"" + ""PostFrais"")) / ""PostCA"" ELSE 0 END * 100 AS ""Prc. marge réalisée"" {IndicMargeSupRea} FROM ""SDONE_Marge"" " &
                                  "WHERE ""Dossier"" = '" & StrClean(oDatas.Item("CodeDos").ValueEx, False) & "' AND ""RegrMeth"" = '" & Replace(oDatas.Item("RegMethod").Value, "'", "''") & "' " &
                                  "ORDER BY 1"

                    SQLGridMarge = SqlVal
                    IndicMargeSupN = ""
                    IndicMargeSupR = ""

                    'Multimension
                    oMargParams = clsParamGeneraux.MargeDossierParams

                    ' MargeISupR is an SQL expression template whose {COUT} and {VENTE} markers
                    ' are swapped for the theoretical or realised cost and sales columns. Each
                    ' result becomes an extra column named MargeISupN plus " théorique" or "
                    ' réalisé".
                    If oMargParams.isDefined Then

                        IndicMargeSupN = oMargParams.MargeISupN
                        IndicMargeSupR = oMargParams.MargeISupR

                        SqlVal = IndicMargeSupR
                        SqlVal = SqlVal.Replace("{COUT}", """PreBase""")
                        SqlVal = SqlVal.Replace("{VENTE}", """PreCa""")

                        SQLGridMarge = SQLGridMarge.Replace("{IndicMargeSupPrev}", ", " & SqlVal & " AS """ & StrClean(IndicMargeSupN & " théorique", False) & """")

                        SqlVal = IndicMargeSupR
                        SqlVal = SqlVal.Replace("{COUT}", "(""PostAchat"" + ""PostTemps"" + ""PostFrais"")")
                        SqlVal = SqlVal.Replace("{VENTE}", """PostCA""")

                        SQLGridMarge = SQLGridMarge.Replace("{IndicMargeSupRea}", ", " & SqlVal & " AS """ & StrClean(IndicMargeSupN & " réalisé", False) & """")

                    Else

                        ' Without an extra indicator the placeholders are removed, so the SQL
                        ' stays valid.
                        SQLGridMarge = SQLGridMarge.Replace("{IndicMargeSupPrev}", "")
                        SQLGridMarge = SQLGridMarge.Replace("{IndicMargeSupRea}", "")

                    End If

                    'Exécute la requete et initialise la grid
                    ZeGridMarge.DataTable.ExecuteQuery(SQLGridMarge)

                    ' The same combo setup and read-only columns as in the detail window are
                    ' applied, now to ZeGridMarge.
                    ZeGridMarge.Columns.Item(FldList).Type = BoGridColumnType.gct_ComboBox
                    CType(ZeGridMarge.Columns.Item(FldList), ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description

                    oComboColumn = ZeGridMarge.Columns.Item(FldList)
                    oValidVals = oComboColumn.ValidValues

                    If Not DossierMarge = "" Then

                        oRs.DoQuery(DossierMarge)

                        If Not oRs.EoF Then
                            While Not oRs.EoF
                                oValidVals.Add(oRs.Fields.Item(0).Value.ToString, oRs.Fields.Item(1).Value.ToString)
                                oRs.MoveNext()
                            End While
                        End If
                    End If

                    oValidVals.Add("ZZ-ACT", "Activités")
                    oValidVals.Add("ZZ-#N/A", "Non définis")

                    oValidVals = Nothing

                    For Each oColDest In ZeGridMarge.Columns

                        oColDest.Editable = False

                    Next

                    CaR = 0

                    CaT = 0

                    AchaR = 0

                    TmpAchaR = 0

                    FraisR = 0

                    ActR = 0


                    ' The accumulators follow the columns, not their names. CaR sums CA théorique,
                    ' CaT sums Base marge théorique, AchaR sums CA réalisé, TmpAchaR sums Achat
                    ' réalisé, ActR sums Temps réalisé and FraisR sums Frais réalisé.
                    With ZeGridMarge.DataTable


                        For L = 0 To .Rows.Count - 1

                            CaR = CaR + .GetValue("CA théorique", L)

                            CaT = CaT + .GetValue("Base marge théorique", L)

                            AchaR = AchaR + .GetValue("CA réalisé", L)

                            ActR = ActR + .GetValue("Temps réalisé", L)

                            TmpAchaR = TmpAchaR + .GetValue("Achat réalisé", L)

                            FraisR = FraisR + .GetValue("Frais réalisé", L)

                        Next


                        ' Below company version 881000 the totals go in an extra "#TOTAL" data
                        ' row. Each SetValue targets Rows.Count - 1, which is that new last row.
                        If SBOcomp.Version < 881000 Then

                            .Rows.Add(1)

                            .SetValue(FldList, .Rows.Count - 1, "#TOTAL")

                            .SetValue("CA théorique", .Rows.Count - 1, CaR)

                            .SetValue("Base marge théorique", .Rows.Count - 1, CaT)

                            .SetValue("Marge théorique", .Rows.Count - 1, CaR - CaT)

                            ' For example, CaR 1000 and CaT 750 give 25. A zero CaR gives 0
                            ' instead of dividing by zero.
                            .SetValue("Prc. marge théorique", .Rows.Count - 1, IIf(Not CaR = 0, (CaR - CaT) / CaR * 100, 0))

                            .SetValue("CA réalisé", .Rows.Count - 1, AchaR)

                            .SetValue("Achat réalisé", .Rows.Count - 1, TmpAchaR)

                            .SetValue("Frais réalisé", .Rows.Count - 1, FraisR)

                            .SetValue("Temps réalisé", .Rows.Count - 1, ActR)

                            ' For example, AchaR 2000 with TmpAchaR 900, FraisR 100 and ActR 500
                            ' gives a margin of 500 and 25 percent.
                            .SetValue("Marge réalisée", .Rows.Count - 1, AchaR - (TmpAchaR + FraisR + ActR))

                            .SetValue("Prc. marge réalisée", .Rows.Count - 1, IIf(Not AchaR = 0, (AchaR - (TmpAchaR + FraisR + ActR)) / AchaR * 100, 0))

                        End If

                    End With

                    ' From version 881000 the totals go in the column footers instead of a data
                    ' row. Additive columns use automatic sums. The percentages are set by hand
                    ' from the totals, because summing per-row percentages would not give the
                    ' overall rate. Frais réalisé is also set by hand to FraisR.
                    If SBOcomp.Version >= 881000 Then

                        With ZeGridMarge.Columns

                            CType(.Item("CA théorique"), SAPbouiCOM.EditTextColumn).ColumnSetting.SumType = BoColumnSumType.bst_Auto
                            CType(.Item("Base marge théorique"), SAPbouiCOM.EditTextColumn).ColumnSetting.SumType = BoColumnSumType.bst_Auto
                            CType(.Item("Marge théorique"), SAPbouiCOM.EditTextColumn).ColumnSetting.SumType = BoColumnSumType.bst_Auto

                            CType(.Item("Prc. marge théorique"), SAPbouiCOM.EditTextColumn).ColumnSetting.SumType = BoColumnSumType.bst_Manual
                            CType(.Item("Prc. marge théorique"), SAPbouiCOM.EditTextColumn).ColumnSetting.SumValue = SBOStr(IIf(Not CaR = 0, (CaR - CaT) / CaR * 100, 0))

                            CType(.Item("CA réalisé"), SAPbouiCOM.EditTextColumn).ColumnSetting.SumType = BoColumnSumType.bst_Auto
                            CType(.Item("Achat réalisé"), SAPbouiCOM.EditTextColumn).ColumnSetting.SumType = BoColumnSumType.bst_Auto
                            CType(.Item("Frais réalisé"), SAPbouiCOM.EditTextColumn).ColumnSetting.SumType = BoColumnSumType.bst_Manual
                            CType(.Item("Frais réalisé"), SAPbouiCOM.EditTextColumn).ColumnSetting.SumValue = SBOStr(FraisR)
                            CType(.Item("Temps réalisé"), SAPbouiCOM.EditTextColumn).ColumnSetting.SumType = BoColumnSumType.bst_Auto
                            CType(.Item("Marge réalisée"), SAPbouiCOM.EditTextColumn).ColumnSetting.SumType = BoColumnSumType.bst_Auto
                            CType(.Item("Prc. marge réalisée"), SAPbouiCOM.EditTextColumn).ColumnSetting.SumType = BoColumnSumType.bst_Manual
                            CType(.Item("Prc. marge réalisée"), SAPbouiCOM.EditTextColumn).ColumnSetting.SumValue = SBOStr(IIf(Not AchaR = 0, (AchaR - (TmpAchaR + FraisR + ActR)) / AchaR * 100, 0))

                        End With

                    End If


                    ' The grouping column is grey with white bold text, theoretical columns are
                    ' light blue and realised columns are darker blue in bold.
                    With ZeGridMarge.Columns

                        .Item(FldList).BackColor = Microsoft.VisualBasic.RGB(128, 128, 128)
                        .Item(FldList).ForeColor = Microsoft.VisualBasic.RGB(255, 255, 255)
                        .Item(FldList).TextStyle = SAPbouiCOM.BoTextStyle.ts_BOLD

                        .Item("CA théorique").BackColor = Microsoft.VisualBasic.RGB(216, 221, 241)
                        .Item("Base marge théorique").BackColor = Microsoft.VisualBasic.RGB(216, 221, 241)
                        .Item("Marge théorique").BackColor = Microsoft.VisualBasic.RGB(216, 221, 241)
                        .Item("Prc. marge théorique").BackColor = Microsoft.VisualBasic.RGB(216, 221, 241)

                        .Item("CA réalisé").BackColor = Microsoft.VisualBasic.RGB(147, 177, 215)
                        .Item("CA réalisé").TextStyle = SAPbouiCOM.BoTextStyle.ts_BOLD

                        .Item("Achat réalisé").BackColor = Microsoft.VisualBasic.RGB(147, 177, 215)
                        .Item("Achat réalisé").TextStyle = SAPbouiCOM.BoTextStyle.ts_BOLD

                        .Item("Temps réalisé").BackColor = Microsoft.VisualBasic.RGB(147, 177, 215)
                        .Item("Temps réalisé").TextStyle = SAPbouiCOM.BoTextStyle.ts_BOLD

                        .Item("Frais réalisé").BackColor = Microsoft.VisualBasic.RGB(147, 177, 215)
                        .Item("Frais réalisé").TextStyle = SAPbouiCOM.BoTextStyle.ts_BOLD

                        .Item("Marge réalisée").BackColor = Microsoft.VisualBasic.RGB(147, 177, 215)
                        .Item("Marge réalisée").TextStyle = SAPbouiCOM.BoTextStyle.ts_BOLD

                        .Item("Prc. marge réalisée").BackColor = Microsoft.VisualBasic.RGB(147, 177, 215)
                        .Item("Prc. marge réalisée").TextStyle = SAPbouiCOM.BoTextStyle.ts_BOLD

                    End With

                    ' The extra indicator's total is computed by running its SQL template against
                    ' the accumulated totals, each cast to numeric(19,6). Scalar selects need FROM
                    ' DUMMY when IsB1HVersion is set.
                    If Not IndicMargeSupN = "" Then

                        'Multimension

                        SqlVal = IndicMargeSupR
                        SqlVal = SqlVal.Replace("{COUT}", "cast ( " & ValClean(CaT, False, True) & " as numeric (19,6))")
                        SqlVal = SqlVal.Replace("{VENTE}", "cast ( " & ValClean(CaR, False, True) & " as numeric (19,6))")

                        oRs.DoQuery("SELECT " & SqlVal & IIf(IsB1HVersion, " FROM DUMMY ", ""))

                        ' TmpVal1 is the indicator over the theoretical totals, with cost CaT and
                        ' sales CaR.
                        TmpVal1 = oRs.Fields.Item(0).Value

                        SqlVal = IndicMargeSupR
                        SqlVal = SqlVal.Replace("{COUT}", "cast ( " & ValClean(TmpAchaR + FraisR + ActR, False, True) & " as numeric (19,6))")
                        SqlVal = SqlVal.Replace("{VENTE}", "cast ( " & ValClean(AchaR, False, True) & " as numeric (19,6))")

                        oRs.DoQuery("SELECT " & SqlVal & IIf(IsB1HVersion, " FROM DUMMY ", ""))

                        ' TmpVal2 is the indicator over the realised totals, with cost TmpAchaR +
                        ' FraisR + ActR and sales AchaR.
                        TmpVal2 = oRs.Fields.Item(0).Value

                        ' The result follows the same version split as the other totals: the
                        ' #TOTAL row below 881000, manual footer values from 881000 on.
                        If SBOcomp.Version < 881000 Then
                            ZeGridMarge.DataTable.SetValue(IndicMargeSupN & " théorique", ZeGridMarge.DataTable.Rows.Count - 1, TmpVal1)
                            ZeGridMarge.DataTable.SetValue(IndicMargeSupN & " réalisé", ZeGridMarge.DataTable.Rows.Count - 1, TmpVal2)
                        Else
                            With ZeGridMarge.Columns

                                CType(.Item(IndicMargeSupN & " théorique"), SAPbouiCOM.EditTextColumn).ColumnSetting.SumType = BoColumnSumType.bst_Manual
                                CType(.Item(IndicMargeSupN & " théorique"), SAPbouiCOM.EditTextColumn).ColumnSetting.SumValue = SBOStr(TmpVal1)
                                .Item(IndicMargeSupN & " théorique").BackColor = Microsoft.VisualBasic.RGB(216, 221, 241)

                                CType(.Item(IndicMargeSupN & " réalisé"), SAPbouiCOM.EditTextColumn).ColumnSetting.SumType = BoColumnSumType.bst_Manual
                                CType(.Item(IndicMargeSupN & " réalisé"), SAPbouiCOM.EditTextColumn).ColumnSetting.SumValue = SBOStr(TmpVal2)

                                .Item(IndicMargeSupN & " réalisé").BackColor = Microsoft.VisualBasic.RGB(147, 177, 215)
                                .Item(IndicMargeSupN & " réalisé").TextStyle = SAPbouiCOM.BoTextStyle.ts_BOLD


                            End With
                        End If

                    End If

                    SetRightJustifiedColumns(ZeGridMarge)

                    ' Binds the form settings to the grid item ZeGridMarg and returns the form
                    ' from pane 10 to pane 9.
                    If SboForm.PaneLevel = 9 OrElse SboForm.PaneLevel = 10 Then
                        SboForm.Settings.MatrixUID = "ZeGridMarg"
                        SboForm.Settings.Enabled = True
                        SboForm.PaneLevel = 9
                    End If

                End If

            End If

        Catch ex As Exception
            ' Errors are logged, not rethrown, so callers do not see a failure.
            LogError("frmDossier.LoadMarges", ex)
        Finally
            If oRs IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
        End Try
        ' Reached after normal completion or a logged exception. The Exit Sub paths inside the Try
        ' skip this line.
        SboForm.Freeze(False)
    End Sub

#End Region

#End Region

End Class
