' Installs the add-on's query category in SAP Business One, along with the formatted searches and
' saved user queries that its forms rely on. CheckInstallFMS first makes sure the category exists
' and reads its id. It then registers each formatted search by category name through
' SBOTools.CheckFormatedSearch or loadRecherches, forwarding pforce, and stores plain saved
' queries by category id through QueryInCategory. Every failed step reports a French message
' through Fatal. QueryInCategory calls QueryIsExistsInCategory twice: once to skip a query that
' already exists and once to confirm that a new insert can be found.
Imports IXVINOR_ClassLib

Partial Module modSDOne
#Region "Variables publiques"

#End Region '/Variables publiques

#Region "Initialisation FMS"
    ''' <summary>
    ''' pforce is forwarded to every CheckFormatedSearch and loadRecherches call but not to
    ''' QueryInCategory, so saved queries that already exist are left as they are whatever its
    ''' value.
    ''' </summary>
    Public Sub CheckInstallFMS(ByVal pforce As Boolean)
        Dim Rs As SAPbobsCOM.Recordset
        Dim Qcat_id As Long
        Dim SBO_f As Object

        ' The same name is used for the OQCN lookup and as the category argument of every
        ' formatted search, so all of them land in this one category.
        Dim qCatName As String = "IXVINOR_Dossiers"

        Rs = DirectCast(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        ' Rs is reused later: the loadRecherches calls receive it, and its current row supplies
        ' Qcat_id.
        Rs.DoQuery("SELECT ""CategoryId"" FROM OQCN WHERE ""CatName"" = '" & qCatName & "'")
        ' EoF right after the query means no category row has this name, so the category has to be
        ' created.
        If Rs.EoF Then
            'Création de la catégorie
            Dim RetVal As Integer
            Dim uqc As SAPbobsCOM.QueryCategories
            uqc = DirectCast(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQueryCategories), SAPbobsCOM.QueryCategories)
            uqc.Name = qCatName
            RetVal = uqc.Add
            If RetVal <> 0 Then
                Fatal("Impossible de créer la catégorie de requêtes '" & qCatName & "' : " & SBOcomp.GetLastErrorDescription)
            End If
            ' The lookup runs again after Add so that Rs is positioned on the new row and its
            ' generated CategoryId can be read.
            Rs.DoQuery("SELECT ""CategoryId"" FROM OQCN WHERE ""CatName"" = '" & qCatName & "'")
            If Rs.EoF Then
                Fatal("Impossible d'accéder à la catégorie de requêtes '" & qCatName & "', que nous venons de créer ! (" & SBOcomp.GetLastErrorDescription & ")")
            End If
        End If
        ' Qcat_id is only needed by the QueryInCategory calls; formatted searches refer to the
        ' category by its name.
        Qcat_id = CLng(Rs.Fields.Item("CategoryId").Value)

#Region "Recherches formatées"
        ' A nonzero return from CheckFormatedSearch counts as failure. The SQL resource goes
        ' through TransformReqForCompatibiliy before it is registered.
        If SBOTools.CheckFormatedSearch(qCatName, "Recherche_Dossiers", TransformReqForCompatibiliy(My.Resources.resSQL_HANA.FMS_RechercheDossier), "IXVINOR_Dossier", "tCodeDos", "-1", Nothing, pforce) <> 0 Then
            Fatal("Impossible de créer ou modifier la requête 'Recherche_Dossiers'")
        End If

        If SBOTools.CheckFormatedSearch(qCatName, "Recherche_Dossiers_Temps", TransformReqForCompatibiliy(My.Resources.resSQL_HANA.FMS_RechercheDossiersTemps), "IXVINOR_TempsRapide", "ZeGrid", "Dossier", Nothing, pforce) <> 0 Then
            Fatal("Impossible de créer ou modifier la requête 'Recherche_Dossiers_Temps'")
        End If

        ' The transformed text is kept in QryStr because two formatted searches, on forms 651 and
        ' IXVINOR_UpdLineDoc, share the same query.
        Dim QryStr As String = TransformReqForCompatibiliy(My.Resources.resSQL_HANA.FMS_RechercheDossiersEnCoursPourUtilisateur)
        If SBOTools.CheckFormatedSearch(qCatName, "Recherche_Dossiers_Activite", QryStr, "651", "U_IXVINOR_Dossier", "-1", Nothing, pforce) <> 0 Then
            Fatal("Impossible de créer ou modifier la requête 'Recherche_Dossiers_Activite'")
        End If

        If SBOTools.CheckFormatedSearch(qCatName, "Recherche_Dossiers_MAJLine", QryStr, "IXVINOR_UpdLineDoc", "tCodeDoss", "-1", Nothing, pforce) <> 0 Then
            Fatal("Impossible de créer ou modifier la requête 'Recherche_Dossiers_MAJLine'")
        End If

        ' Sales document forms pass False as the fifth argument and purchase forms pass True. Some
        ' table codes appear twice with different form types, for example DPI for 65300 and 65308,
        ' and INV for 133 and 60091.
        loadRecherches(Rs, qCatName, "139", "RDR", "CdeVte", False, , , pforce)
        loadRecherches(Rs, qCatName, "149", "QUT", "Devis", False, , , pforce)
        loadRecherches(Rs, qCatName, "140", "DLN", "BLVte", False, , , pforce)
        loadRecherches(Rs, qCatName, "180", "RDN", "RetVte", False, , , pforce)
        loadRecherches(Rs, qCatName, "65300", "DPI", "AcptVte", False, , , pforce)
        loadRecherches(Rs, qCatName, "65308", "DPI", "AcptVte", False, , , pforce)
        loadRecherches(Rs, qCatName, "133", "INV", "FacVte", False, , , pforce)
        loadRecherches(Rs, qCatName, "60091", "INV", "FacVte", False, , , pforce)
        loadRecherches(Rs, qCatName, "179", "RIN", "AvVte", False, , , pforce)

        ' The PQT form is only registered when SBOcomp.Version is 881000 or more; on lower
        ' versions it is skipped.
        If SBOcomp.Version >= 881000 Then
            loadRecherches(Rs, qCatName, "540000988", "PQT", "OffAch", True, , , pforce)
        End If
        loadRecherches(Rs, qCatName, "142", "POR", "CdeAch", True, , , pforce)
        loadRecherches(Rs, qCatName, "143", "PDN", "BLAch", True, , , pforce)
        loadRecherches(Rs, qCatName, "182", "RPD", "RetAch", True, , , pforce)
        loadRecherches(Rs, qCatName, "65309", "DPO", "AcptAch", True, , , pforce)
        loadRecherches(Rs, qCatName, "65301", "DPO", "AcptAch", True, , , pforce)
        loadRecherches(Rs, qCatName, "141", "PCH", "FacAch", True, , , pforce)
        loadRecherches(Rs, qCatName, "60092", "PCH", "FacAch", True, , , pforce)
        loadRecherches(Rs, qCatName, "181", "RPC", "AvAch", True, , , pforce)

        ' The stock forms and the two payment forms also pass True as the sixth argument; only the
        ' payment forms pass False as the seventh.
        loadRecherches(Rs, qCatName, "940", "WTR", "TrfSto", False, True, , pforce)
        loadRecherches(Rs, qCatName, "721", "IGN", "EntSto", False, True, , pforce)
        loadRecherches(Rs, qCatName, "720", "IGE", "SorSto", False, True, , pforce)

        loadRecherches(Rs, qCatName, "170", "RCT", "Encais", False, True, False, pforce)
        loadRecherches(Rs, qCatName, "426", "VPM", "Decais", False, True, False, pforce)

        ' $[$ZeGrid.Type.0] reads the Type column of the current ZeGrid row, so the list of
        ' subjects depends on the type chosen on that row.
        SBO_f = "SELECT ""Name"" AS ""Sujets"" FROM OCLS WHERE ""Type"" = $[$ZeGrid.Type.0]"
        If SBOTools.CheckFormatedSearch(qCatName, "Recherche_Sujet", CStr(SBO_f), "IXVINOR_TempsRapide", "ZeGrid", "Sujet", Nothing, pforce) <> 0 Then
            Fatal("Impossible de créer ou modifier la requête 'Recherche_Sujet'")
        End If

        SBO_f = "SELECT ""Name"" FROM OCPR WHERE ""CardCode"" = $[$ZeGrid.Partenaire.0]"
        If SBOTools.CheckFormatedSearch(qCatName, "Recherche_Contact_Rapide", CStr(SBO_f), "IXVINOR_TempsRapide", "ZeGrid", "Contact", Nothing, pforce) <> 0 Then
            Fatal("Impossible de créer ou modifier la requête 'Recherche_Contact_Rapide'")
        End If

        SBO_f = "SELECT ""Name"" FROM OCPR WHERE ""CardCode"" = $[$ZeGridSui.Partenaire.0]"
        If SBOTools.CheckFormatedSearch(qCatName, "Recherche_Contact", CStr(SBO_f), "IXVINOR_Dossier", "ZeGridSui", "Contact", Nothing, pforce) <> 0 Then
            Fatal("Impossible de créer ou modifier la requête 'Recherche_Contact'")
        End If

        ' OADM holds the company settings; only CostPrcLst and SaleProfit are read, and at most
        ' its first row is used.
        Dim rOADM As DataTable = ADOTools.QueryToDataTable(ADOcnSBO, "SELECT ""CostPrcLst"", ""SaleProfit"" FROM OADM")
        ' Falls back to the item's LstEvlPric when OADM returns no row, when SaleProfit is "N", or
        ' when CostPrcLst is "-2". OrElse stops at the first true test, so Rows(0) is never read
        ' from an empty table.
        If rOADM.Rows.Count = 0 OrElse rOADM.Rows(0).Item(1) = "N" OrElse rOADM.Rows(0).Item(0).ToString = "-2" Then
            SBO_f = "SELECT ""LstEvlPric"" FROM OITM WHERE ""ItemCode"" = $[IGE1.ItemCode]"
        Else
            ' Otherwise the last purchase price is divided by the rate of the price list's
            ' currency on the document date. COALESCE uses 1 when ORTT has no matching rate, so a
            ' price of 120 at a rate of 1.2 gives 100, and 120 with no rate row stays 120. The
            ' price list number is concatenated straight into the SQL.
            SBO_f = "SELECT ""LastPurPrc"" / COALESCE(ORTT.""Rate"", 1) FROM OITM INNER JOIN ITM1 ON OITM.""ItemCode"" = ITM1.""ItemCode"" AND ITM1.""PriceList"" = " & rOADM.Rows(0).Item(0).ToString & " LEFT JOIN ORTT ON ORTT.""Currency"" = ITM1.""Currency"" AND ORTT.""RateDate"" = $[OIGE.DocDate.Date] WHERE OITM.""ItemCode"" = $[IGE1.ItemCode]"
        End If
        If SBOTools.CheckFormatedSearch(qCatName, "RecherchePrixBase_Sortie", CStr(SBO_f), "720", "13", "U_IXVINOR_BaseAchat", "1", pforce) <> 0 Then
            Fatal("Impossible de créer ou modifier la requête 'RecherchePrixBase_Sortie'")
        End If

        ' Looks up the rate in the employee record whose userId matches the activity's attending
        ' user.
        SBO_f = "SELECT ""U_IXVINOR_Taux"" FROM OHEM WHERE ""userId"" = $[OCLG.AttendUser]"
        If SBOTools.CheckFormatedSearch(qCatName, "Recherche_Taux", CStr(SBO_f), "651", "U_IXVINOR_Taux", "-1", "18", pforce) <> 0 Then
            Fatal("Impossible de créer ou modifier la requête 'Recherche_Taux'")
        End If

        ' Recherche_Service and Recherche_Partenaire are saved as plain queries in the category by
        ' id and are not attached to any form field.
        SBO_f = "SELECT ""Code"", ""Name"", ""Remarks"" FROM OUDP"
        QueryInCategory("Recherche_Service", Qcat_id, CStr(SBO_f))

        SBO_f = "SELECT ""CardCode"", ""CardName"", ""CardType"" FROM OCRD"
        QueryInCategory("Recherche_Partenaire", Qcat_id, CStr(SBO_f))

        QueryInCategory("IXVINOR_ListeDossiers", Qcat_id, My.Resources.resSQL_HANA.QrySAP_ListeDossiers)
        QueryInCategory("IXVINOR_ListeTaches", Qcat_id, My.Resources.resSQL_HANA.QrySAP_ListeTaches)
        ' Unlike the two queries above, QrySAP_TachesEnRetard is a module member rather than a
        ' resource string.
        QueryInCategory("IXVINOR_TachesEnRetard", Qcat_id, QrySAP_TachesEnRetard)

        ' Keeps only follow-up tasks whose task record has a non-empty parent task, for the
        ' dossier on the current GR_3 row.
        SBO_f = "SELECT T0.""U_Tache"" AS ""Tâche"", T0.""U_ShortDesc"" AS ""Description courte"", T1.""U_TacheSup"" AS ""Tâche supérieure"" " _
            & "FROM ""@IXVINOR_SUIVITACHE"" T0 INNER JOIN ""@IXVINOR_TACHE"" T1 ON T0.""U_Tache"" = T1.""Code"" " _
            & "WHERE T1.""U_TacheSup"" <> '' " _
            & "AND T0.""U_Dossier"" = $[$GR_3.Dossier.0]"

        If SBOTools.CheckFormatedSearch(qCatName, "Recherche_TacheACA", CStr(SBO_f), "IXVINOR_ACA", "GR_3", "Tâche liée", Nothing, pforce) <> 0 Then
            Fatal("Impossible de créer ou modifier la requête 'Recherche_TacheACA'")
        End If

        ' These two resource queries are registered as they are, without going through
        ' TransformReqForCompatibiliy.
        If SBOTools.CheckFormatedSearch(qCatName, "Recherche_DocumentACA", My.Resources.resSQL_HANA.FMS_Recherche_DocumentACA, "IXVINOR_ACA", "GR_3", "Document lié", Nothing, pforce) <> 0 Then
            Fatal("Impossible de créer ou modifier la requête 'Recherche_DocumentACA'")
        End If

        If SBOTools.CheckFormatedSearch(qCatName, "Recherche_LigneDocumentACA", My.Resources.resSQL_HANA.FMS_Recherche_LigneDocumentACA, "IXVINOR_ACA", "GR_3", "Ligne de document", Nothing, pforce) <> 0 Then
            Fatal("Impossible de créer ou modifier la requête 'Recherche_LigneDocumentACA'")
        End If

        SBO_f = "SELECT ""Name"" AS ""Nom"" FROM OCLS WHERE ""Type"" = $[$GR_3.Type.0]"
        If SBOTools.CheckFormatedSearch(qCatName, "Recherche_SujetACA", CStr(SBO_f), "IXVINOR_ACA", "GR_3", "Sujet", Nothing, pforce) <> 0 Then
            Fatal("Impossible de créer ou modifier la requête 'Recherche_SujetACA'")
        End If

        ' Returns the unit price of the linked sales order line, found by order DocNum and LineNum
        ' taken from the activity's two link fields.
        SBO_f = "SELECT T0.""Price"" AS ""Prix Unitaire"" " _
            & "FROM RDR1 T0 INNER JOIN ORDR T1 ON T0.""DocEntry"" = T1.""DocEntry"" " _
            & "WHERE T1.""DocNum"" = $[$U_IXVINOR_LinkedOrder.0.0] AND T0.""LineNum"" = $[$U_IXVINOR_LinkOrdrL.0.0]"
        If SBOTools.CheckFormatedSearch(qCatName, "Recherche_FactuHTActivite", CStr(SBO_f), "651", "U_IXVINOR_FactuHT", "-1", Nothing, pforce) <> 0 Then
            Fatal("Impossible de créer ou modifier la requête 'Recherche_FactuHTActivite'")
        End If

        ' Runs the same order-line price lookup as on the activity, but reads DocNum and LineNum
        ' from the GR_3 grid columns.
        SBO_f = "SELECT T0.""Price"" AS ""Prix Unitaire"" " _
            & "FROM RDR1 T0 INNER JOIN ORDR T1 ON T0.""DocEntry"" = T1.""DocEntry"" " _
            & "WHERE T1.""DocNum"" = $[$GR_3.Document lié.0] AND T0.""LineNum"" = $[$GR_3.Ligne de document.0]"
        If SBOTools.CheckFormatedSearch(qCatName, "Recherche_FactuHTACA", CStr(SBO_f), "IXVINOR_ACA", "GR_3", "Facturation HT", Nothing, pforce) <> 0 Then
            Fatal("Impossible de créer ou modifier la requête 'Recherche_FactuHTACA'")
        End If

        SBO_f = "SELECT * FROM OCLS WHERE ""Type"" = $[$ZeGridSui.Type.0]"
        If SBOTools.CheckFormatedSearch(qCatName, "Recherche_SujetSuiviTache", CStr(SBO_f), "IXVINOR_Dossier", "ZeGridSui", "Sujet", Nothing, pforce) <> 0 Then
            Fatal("Impossible de créer ou modifier la requête 'Recherche_SujetSuiviTache'")
        End If

        ' Returns the constant date 1980-01-01. Only the double-pipe replacement is enabled here,
        ' so FROM DUMMY is kept.
        SBO_f = TransformReqForCompatibiliy("SELECT CAST('1980-01-01' AS DATETIME) AS ""Date"" FROM DUMMY",
                                            pReplaceFROMDUMMYToNothing:=False,
                                            pReplaceNCLOBToNTEXT:=False,
                                            pReplaceDoublePipeToPlus:=True)
        If SBOTools.CheckFormatedSearch(qCatName, "Recherche_DateNonPlannification", CStr(SBO_f), "IXVINOR_ACA", "GR_3", "Date de début", Nothing, pforce) <> 0 Then
            Fatal("Impossible de créer ou modifier la requête 'Recherche_DateNonPlannification'")
        End If

        ' The same query name and text are registered a second time, this time for the "Date de
        ' fin" column.
        If SBOTools.CheckFormatedSearch(qCatName, "Recherche_DateNonPlannification", CStr(SBO_f), "IXVINOR_ACA", "GR_3", "Date de fin", Nothing, pforce) <> 0 Then
            Fatal("Impossible de créer ou modifier la requête 'Recherche_DateNonPlannification'")
        End If

        If SBOTools.CheckFormatedSearch(qCatName, "Recherche_TacheDossierCommande", My.Resources.resSQL_HANA.FMS_Recherche_TacheDossierCommande, "139", "38", "U_IXVINOR_TacheDossier", Nothing, pforce) <> 0 Then
            Fatal("Impossible de créer ou modifier la requête 'Recherche_TacheDossierCommande'")
        End If

        ' Three branches joined by UNION ALL. When the order's dossier field is empty, the query
        ' returns a blank row and then every dossier type. When the field is filled, it returns at
        ' most the type of the matching dossier, in both columns. FROM DUMMY is added only when
        ' SBOTools.IsB1HVersion is true.
        SBO_f = "SELECT '', '' " & IIf(SBOTools.IsB1HVersion, "FROM DUMMY", "") &
                " WHERE $[ORDR.U_IXVINOR_Dossier.0] = '' UNION ALL SELECT ""td"".""Code"", ""td"".""Name"" FROM ""@IXVINOR_DOSSIERSTYPE"" ""td"" WHERE $[ORDR.U_IXVINOR_Dossier.0] = '' UNION ALL " &
                "SELECT ""d"".""U_TypeDossier"" ""Type du dossier"" , ""d"".""U_TypeDossier"" ""Type du dossier"" FROM ""@IXVINOR_DOSSIER"" ""d"" WHERE ""d"".""Code"" = $[ORDR.U_IXVINOR_Dossier.0]"

        If SBOTools.CheckFormatedSearch(qCatName, "Recherche_TypeDossierCommande", CStr(SBO_f), "139", "U_IXVINOR_TypeDossier", "-1", "U_IXVINOR_Dossier", pforce) <> 0 Then
            Fatal("Impossible de créer ou modifier la requête 'Recherche_TypeDossierCommande'")
        End If

#End Region '/Recherches formatées
    End Sub

    ''' <summary>
    ''' Returns True as soon as at least one OUQR row has both this category and this name. The name
    ''' passes through Objets.StrClean before it is concatenated into the SQL.
    ''' </summary>
    Private Function QueryIsExistsInCategory(pQueryName As String, pQueryCategory As Long) As Boolean
        Dim rDT As DataTable = ADOTools.QueryToDataTable(ADOcnSBO,
                                "SELECT ""IntrnalKey"" FROM OUQR " _
                                & "WHERE ""QCategory"" = " & pQueryCategory.ToString _
                                & " AND ""QName"" = '" & Objets.StrClean(pQueryName) & "'")
        Return rDT.Rows.Count > 0
    End Function

    ''' <Summary>Créer (le cas échéant) une hypothétique requête SAP, vérifie que la requête a été effectivement créée</Summary>
    ''' <param name="pQueryName">Libellé de la requête</param>
    ''' <param name="pQueryCategoryID">ID de la catégorie de requête</param>
    Private Sub QueryInCategory(pQueryName As String, pQueryCategoryID As Long, pQuery As String)

        Dim RetVal As Integer
        Dim qtrt As SAPbobsCOM.UserQueries

        ' Checking first keeps repeated runs from adding a second query with the same name.
        If QueryIsExistsInCategory(pQueryName, pQueryCategoryID) Then Exit Sub
        qtrt = DirectCast(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserQueries), SAPbobsCOM.UserQueries)
        qtrt.Query = pQuery
        qtrt.QueryCategory = pQueryCategoryID
        qtrt.QueryDescription = pQueryName
        ' Add returns 0 on success; any other value leads to Fatal with the company's last error
        ' description.
        RetVal = qtrt.Add
        If RetVal <> 0 Then
            Fatal("Impossible de créer la requête '" & pQueryName & "' : " & SBOcomp.GetLastErrorDescription)
        End If

        ' The second lookup confirms that the row Add reported can really be found by category and
        ' name.
        If QueryIsExistsInCategory(pQueryName, pQueryCategoryID) Then Exit Sub

        ' Reached only when neither lookup found the query.
        Fatal("Impossible de retrouver la requête que l'on vient de créer !")

    End Sub
#End Region '/Initialisation FMS

End Module
