' Creates, when the search option is on, the user tables, user fields, saved queries and formatted
' searches needed to search items by activity and by up to three family levels below the item
' group. Objects that already exist are left alone. SearchLevel sets the depth: each level from 2
' to 4 adds a family table with a parent-code column and a name column, a matching field on OITM,
' a lookup query bound to that field on form '150', and a list query for the level above. Each new
' query is read back by category and name to get its key. If any table or field was added,
' metadata auto-refresh is switched back on and the code waits until a hidden sentinel form is
' closed; table permissions are checked last.
Imports IXVINOR_SBOClass

Partial Module modSDOne
    ''' <summary>
    ''' Can run again and again: every create step sits behind an existence check, so a later run
    ''' only adds what a higher SearchLevel now needs.
    ''' </summary>
    Public Sub CheckSpecificInstall()
        Dim currentForm As SAPbouiCOM.Form
        ' Index into SpinningCursor. It starts at 0 but is incremented before first use, so the
        ' first frame shown is the second entry.
        Dim count As Integer = 0
        ' Twelve text frames added to the status message while waiting. At one frame per 250 ms
        ' sleep, a full cycle takes 3 seconds.
        Dim SpinningCursor() As String = {"[|  ]", "[/  ]", "[-  ]", "[\  ]", "[ | ]", "[ / ]", "[ - ]", "[ \ ]", "[  |]", "[  /]", "[  -]", "[  \]"}
        Dim UDT As SAPbobsCOM.UserTablesMD
        Dim UDF As SAPbobsCOM.UserFieldsMD
        Dim formSearch As SAPbobsCOM.FormattedSearches
        ' Set only when a table or field is created, never by query or formatted-search creation;
        ' it alone decides whether the sentinel wait runs at the end.
        Dim needRefresh As Boolean = False
        Dim res As Integer
        Dim MS As SAPbobsCOM.QueryCategories
        Dim rset As SAPbobsCOM.Recordset
        Dim QI As SAPbobsCOM.UserQueries
        ' Read as Long from the recordset, then narrowed with CInt wherever a query's
        ' QueryCategory is set.
        Dim CatId As Long
        Dim QueryId As Integer

        Try
            '--- Option Reco

            If Not RechercheActivated Then Exit Sub
            GC.Collect() 'Libère les objets COM devenus inutiles...

            ' Kept off while metadata is added. It is turned back on in both branches of the
            ' needRefresh test and in the Catch, so an exception does not leave it off.
            SBOapp.MetadataAutoRefresh = False

            ' A bott_NoObject table holds plain code/name rows with no business object behind it.
            ' It must exist before the OITB field below, which names it as LinkedTable.
            If Not SBOTools.UDTExists("IXVINOR_Activite") Then
                'Table OUser
                UDT = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
                UDT.TableName = "IXVINOR_Activite"
                UDT.TableDescription = "Activités"
                UDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
                res = UDT.Add
                If res <> 0 Then Fatal("Impossible de créer la table IXVINOR_Activite : " & SBOcomp.GetLastErrorDescription)
                ' Released right after Add rather than left for a later collection; the UDT and
                ' UDF variables are reused for every following object.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(UDT)
                needRefresh = True
            End If

            If Not SBOTools.UDFExists("OITB", "IXVINOR_Activite") Then
                'OITB.IXVINOR_Activite
                UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UDF.TableName = "OITB"
                UDF.Name = "IXVINOR_Activite"
                UDF.Description = "Activité"
                ' Links the field to the table created above, so the group's activity is chosen
                ' from that table's rows; the field is 8 characters wide.
                UDF.LinkedTable = "IXVINOR_Activite"
                UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                UDF.Size = 8
                res = UDF.Add
                If res <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_Activite' pour la table 'OITB' : " & SBOcomp.GetLastErrorDescription)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
                needRefresh = True
            End If

            ' SearchLevel checks add up: with SearchLevel = 3 this block and the next both run,
            ' giving family tables 2 and 3 but not 4.
            If SearchLevel >= 2 Then
                If Not SBOTools.UDTExists("IXVINOR_Famille2") Then
                    'Table OUser
                    UDT = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
                    UDT.TableName = "IXVINOR_Famille2"
                    UDT.TableDescription = "Familles 2"
                    UDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
                    res = UDT.Add
                    If res <> 0 Then Fatal("Impossible de créer la table IXVINOR_Famille2 : " & SBOcomp.GetLastErrorDescription)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(UDT)
                    needRefresh = True
                End If

                ' Famille1 holds an item group code (RechFam2 compares it to OITM.itmsGrpCod and
                ' ListFam2 joins it to OITB.ItmsGrpCod), hence 8 characters; the Famille2 column
                ' next holds the level's name at 50.
                If Not SBOTools.UDFExists("IXVINOR_Famille2", "Famille1") Then
                    'IXVINOR_Famille2.Famille1
                    UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                    UDF.TableName = "IXVINOR_Famille2"
                    UDF.Name = "Famille1"
                    UDF.Description = "Famille 1"
                    UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                    UDF.Size = 8
                    res = UDF.Add
                    If res <> 0 Then Fatal("Impossible de créer le champ 'Famille1' pour la table 'IXVINOR_Famille2' : " & SBOcomp.GetLastErrorDescription)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
                    needRefresh = True
                End If

                If Not SBOTools.UDFExists("IXVINOR_Famille2", "Famille2") Then
                    'IXVINOR_Famille2.Famille2
                    UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                    UDF.TableName = "IXVINOR_Famille2"
                    UDF.Name = "Famille2"
                    UDF.Description = "Famille 2"
                    UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                    UDF.Size = 50
                    res = UDF.Add
                    If res <> 0 Then Fatal("Impossible de créer le champ 'Famille2' pour la table 'IXVINOR_Famille2' : " & SBOcomp.GetLastErrorDescription)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
                    needRefresh = True
                End If

                ' The OITM field stores the chosen family-2 name, not a code: RechFam3 compares it
                ' with T2.U_Famille2.
                If Not SBOTools.UDFExists("OITM", "IXVINOR_Famille2") Then
                    'OITM.IXVINOR_Famille2
                    UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                    UDF.TableName = "OITM"
                    UDF.Name = "IXVINOR_Famille2"
                    UDF.Description = "Famille 2"
                    UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                    UDF.Size = 50
                    res = UDF.Add
                    If res <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_Famille2' pour la table 'OITM' : " & SBOcomp.GetLastErrorDescription)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
                    needRefresh = True
                End If
            End If

            If SearchLevel >= 3 Then
                If Not SBOTools.UDTExists("IXVINOR_Famille3") Then
                    'Table OUser
                    UDT = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
                    UDT.TableName = "IXVINOR_Famille3"
                    UDT.TableDescription = "Familles 3"
                    UDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
                    res = UDT.Add
                    If res <> 0 Then Fatal("Impossible de créer la table IXVINOR_Famille3 : " & SBOcomp.GetLastErrorDescription)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(UDT)
                    needRefresh = True
                End If

                ' Here Famille2 is the parent link. RechFam3 and ListFam3 join it to a family-2
                ' row's Code, so it is 8 characters, not the 50 of the name column.
                If Not SBOTools.UDFExists("IXVINOR_Famille3", "Famille2") Then
                    'IXVINOR_Famille3.Famille2
                    UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                    UDF.TableName = "IXVINOR_Famille3"
                    UDF.Name = "Famille2"
                    UDF.Description = "Famille 2"
                    UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                    UDF.Size = 8
                    res = UDF.Add
                    If res <> 0 Then Fatal("Impossible de créer le champ 'Famille2' pour la table 'IXVINOR_Famille3' : " & SBOcomp.GetLastErrorDescription)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
                    needRefresh = True
                End If

                If Not SBOTools.UDFExists("IXVINOR_Famille3", "Famille3") Then
                    'IXVINOR_Famille3.Famille3
                    UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                    UDF.TableName = "IXVINOR_Famille3"
                    UDF.Name = "Famille3"
                    UDF.Description = "Famille 3"
                    UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                    UDF.Size = 50
                    res = UDF.Add
                    If res <> 0 Then Fatal("Impossible de créer le champ 'Famille3' pour la table 'IXVINOR_Famille3' : " & SBOcomp.GetLastErrorDescription)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
                    needRefresh = True
                End If

                If Not SBOTools.UDFExists("OITM", "IXVINOR_Famille3") Then
                    'OITM.IXVINOR_Famille3
                    UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                    UDF.TableName = "OITM"
                    UDF.Name = "IXVINOR_Famille3"
                    UDF.Description = "Famille 3"
                    UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                    UDF.Size = 50
                    res = UDF.Add
                    If res <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_Famille3' pour la table 'OITM' : " & SBOcomp.GetLastErrorDescription)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
                    needRefresh = True
                End If
            End If

            If SearchLevel >= 4 Then
                If Not SBOTools.UDTExists("IXVINOR_Famille4") Then
                    'Table OUser
                    UDT = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
                    UDT.TableName = "IXVINOR_Famille4"
                    UDT.TableDescription = "Familles 4"
                    UDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
                    res = UDT.Add
                    If res <> 0 Then Fatal("Impossible de créer la table IXVINOR_Famille4 : " & SBOcomp.GetLastErrorDescription)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(UDT)
                    needRefresh = True
                End If

                ' Same pattern one level down: Famille3 holds the Code of the parent family-3 row,
                ' which RechFam4 joins on T3.Code.
                If Not SBOTools.UDFExists("IXVINOR_Famille4", "Famille3") Then
                    'IXVINOR_Famille4.Famille3
                    UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                    UDF.TableName = "IXVINOR_Famille4"
                    UDF.Name = "Famille3"
                    UDF.Description = "Famille 3"
                    UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                    UDF.Size = 8
                    res = UDF.Add
                    If res <> 0 Then Fatal("Impossible de créer le champ 'Famille3' pour la table 'IXVINOR_Famille4' : " & SBOcomp.GetLastErrorDescription)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
                    needRefresh = True
                End If

                If Not SBOTools.UDFExists("IXVINOR_Famille4", "Famille4") Then
                    'IXVINOR_Famille4.Famille4
                    UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                    UDF.TableName = "IXVINOR_Famille4"
                    UDF.Name = "Famille4"
                    UDF.Description = "Famille 4"
                    UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                    UDF.Size = 50
                    res = UDF.Add
                    If res <> 0 Then Fatal("Impossible de créer le champ 'Famille4' pour la table 'IXVINOR_Famille4' : " & SBOcomp.GetLastErrorDescription)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
                    needRefresh = True
                End If

                If Not SBOTools.UDFExists("OITM", "IXVINOR_Famille4") Then
                    'OITM.IXVINOR_Famille4
                    UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                    UDF.TableName = "OITM"
                    UDF.Name = "IXVINOR_Famille4"
                    UDF.Description = "Famille 4"
                    UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                    UDF.Size = 50
                    res = UDF.Add
                    If res <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_Famille4' pour la table 'OITM' : " & SBOcomp.GetLastErrorDescription)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
                    needRefresh = True
                End If
            End If

            ' One recordset serves every lookup below. Each DoQuery replaces the last result, so a
            ' field must be read before the next query runs.
            rset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' Finds the query category by name; it is created only when no row comes back.
            rset.DoQuery("SELECT CategoryId FROM OQCN WHERE CatName='IXVINOR_Dossiers'")
            If rset.EoF Then
                MS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQueryCategories)
                MS.Name = "IXVINOR_Dossiers"
                res = MS.Add
                If res <> 0 Then Fatal("Impossible de créer la catégorie de requêtes 'IXVINOR_Dossiers' : " & SBOcomp.GetLastErrorDescription)
                ' The category is read back from OQCN after Add, so the next step always takes
                ' CategoryId from the recordset.
                rset.DoQuery("SELECT CategoryId FROM OQCN WHERE CatName='IXVINOR_Dossiers'")
                If rset.EoF Then Fatal("Impossible d'accéder à la catégorie de requêtes 'IXVINOR_Dossiers', que nous venons de créer ! (" & SBOcomp.GetLastErrorDescription & ")")
            End If

            ' By here rset points at a category row, from either the first lookup or the one after
            ' creation; if several rows share the name, the first is used.
            CatId = CLng(rset.Fields.Item("CategoryId").Value)

            ' A query counts as present only if both its category and its name match, so the same
            ' name under another category is ignored.
            rset.DoQuery("SELECT IntrnalKey FROM OUQR WHERE QCategory=" & CatId.ToString & " AND QName='IXVINOR_RechFam1'")

            If rset.EoF Then
                QI = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserQueries)
                ' Lists item group names whose U_IXVINOR_ACTIVITE, in upper case, equals the first
                ' three letters of the current user's department name in upper case; a user with
                ' SUPERUSER = 'Y' sees all groups. For a department named 'Vente', groups with
                ' activity 'ven' or 'VEN' match. $[user] is filled in when the formatted search
                ' runs.
                QI.Query = "SELECT T0.[ItmsGrpNam] FROM OITB T0 WHERE Upper(U_IXVINOR_ACTIVITE)=(Select UPPER(LEFT(OUDP.Name,3)) from OUSR inner join OUDP on OUDP.Code=OUSR.department where OUSR.USERID=$[user]) OR (Select OUSR.SUPERUSER from OUSR where OUSR.USERID=$[user])='Y'"
                QI.QueryCategory = CInt(CatId)
                ' This is the value the read-back below matches against QName.
                QI.QueryDescription = "IXVINOR_RechFam1"
                res = QI.Add
                If res <> 0 Then Fatal("Impossible de créer la requête 'IXVINOR_RechFam1' : " & SBOcomp.GetLastErrorDescription)
                rset.DoQuery("SELECT IntrnalKey FROM OUQR WHERE QCategory=" & CatId.ToString & " AND QName='IXVINOR_RechFam1'")
                If rset.EoF Then Fatal("Impossible de retrouver la requête que l'on vient de créer !")
            End If

            ' rset holds the query row here, either found at once or read back after Add.
            QueryId = CInt(rset.Fields.Item("IntrnalKey").Value)

            'ici on attache la requete à tous les articles....

            formSearch = SBOcomp.GetBusinessObject(CType(219, SAPbobsCOM.BoObjectTypes))


            ' A row with a non-null QueryId means the item already has a formatted search; it is
            ' left as it is, even if it points to another query.
            rset.DoQuery("SELECT IndexID FROM CSHS WHERE FormID='150' AND ItemID='39' AND QueryId IS NOT NULL")
            If rset.EoF Then
                ' Looks for a row for this item that has no query yet, so it can be updated
                ' instead of adding a second row.
                rset.DoQuery("SELECT IndexID FROM CSHS WHERE FormID='150' AND ItemID='39' ")
                If Not rset.EoF Then
                    ' Loading the existing row makes the Update below change it in place.
                    formSearch.GetByKey(CInt(rset.Fields.Item("IndexID").Value))
                End If
                formSearch.Action = SAPbobsCOM.BoFormattedSearchActionEnum.bofsa_Query
                formSearch.FormID = "150"
                formSearch.ItemID = "39"
                formSearch.QueryID = QueryId
                ' rset still holds the result of the lookup without the QueryId filter, since no
                ' query ran after it: Add when no row existed, Update the loaded row otherwise.
                ' Any query run in between would change this choice.
                If rset.EoF Then
                    res = formSearch.Add
                Else
                    res = formSearch.Update
                End If
                If res <> 0 Then Fatal("Impossible d'associer la requête 'IXVINOR_RechFam1' à la zone grpArticle de la fenêtre Article : " & SBOcomp.GetLastErrorDescription)
            End If

            If SearchLevel >= 2 Then
                rset.DoQuery("SELECT IntrnalKey FROM OUQR WHERE QCategory=" & CatId.ToString & " AND QName='IXVINOR_RechFam2'")
                If rset.EoF Then
                    QI = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserQueries)
                    ' Lists the family-2 names whose Famille1 equals the item's group code. For an
                    ' item in group 105, only family-2 rows with U_Famille1 = 105 appear.
                    QI.Query = "SELECT distinct [U_FAMILLE2] from [@IXVINOR_FAMILLE2] WHERE U_Famille1=$[OITM.itmsGrpCod]"
                    QI.QueryCategory = CInt(CatId)
                    QI.QueryDescription = "IXVINOR_RechFam2"
                    res = QI.Add
                    If res <> 0 Then Fatal("Impossible de créer la requête 'IXVINOR_RechFam2' : " & SBOcomp.GetLastErrorDescription)
                    rset.DoQuery("SELECT IntrnalKey FROM OUQR WHERE QCategory=" & CatId.ToString & " AND QName='IXVINOR_RechFam2'")
                    If rset.EoF Then Fatal("Impossible de retrouver la requête que l'on vient de créer !")
                End If

                QueryId = CInt(rset.Fields.Item("IntrnalKey").Value)

                ' A fresh FormattedSearches object for each level, so a row loaded by GetByKey for
                ' an earlier item is not carried over.
                formSearch = SBOcomp.GetBusinessObject(CType(219, SAPbobsCOM.BoObjectTypes))

                rset.DoQuery("SELECT IndexID FROM CSHS WHERE FormID='150' AND ItemID='U_IXVINOR_Famille2' AND QueryId IS NOT NULL")
                If rset.EoF Then
                    rset.DoQuery("SELECT IndexID FROM CSHS WHERE FormID='150' AND ItemID='U_IXVINOR_Famille2' ")
                    If Not rset.EoF Then
                        formSearch.GetByKey(CInt(rset.Fields.Item("IndexID").Value))
                    End If
                    formSearch.Action = SAPbobsCOM.BoFormattedSearchActionEnum.bofsa_Query
                    formSearch.FormID = "150"
                    formSearch.ItemID = "U_IXVINOR_Famille2"
                    formSearch.QueryID = QueryId
                    If rset.EoF Then
                        res = formSearch.Add
                    Else
                        res = formSearch.Update
                    End If
                    If res <> 0 Then Fatal("Impossible d'associer la requête 'IXVINOR_RechFam2' à la zone U_IXVINOR_Famille2 de la fenêtre Article : " & SBOcomp.GetLastErrorDescription)
                End If
            End If

            If SearchLevel >= 3 Then
                rset.DoQuery("SELECT IntrnalKey FROM OUQR WHERE QCategory=" & CatId.ToString & " AND QName='IXVINOR_RechFam3'")
                If rset.EoF Then
                    QI = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserQueries)
                    ' Family-3 names whose parent family-2 row matches both the item's group and
                    ' its chosen family-2 name. A name equal to the item's family-2 value is left
                    ' out.
                    QI.Query = "SELECT distinct [U_FAMILLE3] from [@IXVINOR_FAMILLE3] T3 inner Join  [@IXVINOR_FAMILLE2] T2 on T2.Code=T3.U_Famille2 WHERE T2.U_Famille1=$[OITM.itmsGrpCod] and (T2.U_Famille2=$[OITM.U_IXVINOR_Famille2]) and [U_FAMILLE3] <>$[OITM.U_IXVINOR_Famille2]"
                    QI.QueryCategory = CInt(CatId)
                    QI.QueryDescription = "IXVINOR_RechFam3"
                    res = QI.Add
                    If res <> 0 Then Fatal("Impossible de créer la requête 'IXVINOR_RechFam3' : " & SBOcomp.GetLastErrorDescription)
                    rset.DoQuery("SELECT IntrnalKey FROM OUQR WHERE QCategory=" & CatId.ToString & " AND QName='IXVINOR_RechFam3'")
                    If rset.EoF Then Fatal("Impossible de retrouver la requête que l'on vient de créer !")
                End If
                QueryId = CInt(rset.Fields.Item("IntrnalKey").Value)

                formSearch = SBOcomp.GetBusinessObject(CType(219, SAPbobsCOM.BoObjectTypes))

                rset.DoQuery("SELECT IndexID FROM CSHS WHERE FormID='150' AND ItemID='U_IXVINOR_Famille3' AND QueryId IS NOT NULL")
                If rset.EoF Then
                    rset.DoQuery("SELECT IndexID FROM CSHS WHERE FormID='150' AND ItemID='U_IXVINOR_Famille3' ")
                    If Not rset.EoF Then
                        formSearch.GetByKey(CInt(rset.Fields.Item("IndexID").Value))
                    End If
                    formSearch.Action = SAPbobsCOM.BoFormattedSearchActionEnum.bofsa_Query
                    formSearch.FormID = "150"
                    formSearch.ItemID = "U_IXVINOR_Famille3"
                    formSearch.QueryID = QueryId
                    If rset.EoF Then
                        res = formSearch.Add
                    Else
                        res = formSearch.Update
                    End If
                    If res <> 0 Then Fatal("Impossible d'associer la requête 'IXVINOR_RechFam3' à la zone U_IXVINOR_Famille3 de la fenêtre Article : " & SBOcomp.GetLastErrorDescription)
                End If
            End If
            If SearchLevel >= 4 Then
                rset.DoQuery("SELECT IntrnalKey FROM OUQR WHERE QCategory=" & CatId.ToString & " AND QName='IXVINOR_RechFam4'")
                If rset.EoF Then
                    QI = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserQueries)
                    ' Walks up from family 4 through family 3 and family 2 to the group, matching
                    ' each against the item's current values. As with RechFam3, a name equal to
                    ' the parent level's value is excluded.
                    QI.Query = "SELECT distinct [U_FAMILLE4] from [@IXVINOR_FAMILLE4] T4 inner join [@IXVINOR_FAMILLE3] T3 on T3.Code=T4.U_Famille3 inner Join [@IXVINOR_FAMILLE2] T2 on T2.Code=T3.U_Famille2 WHERE T2.U_Famille1=$[OITM.itmsGrpCod] and (T2.U_Famille2=$[OITM.U_IXVINOR_Famille2] ) and (T3.U_Famille3=$[OITM.U_IXVINOR_Famille3] ) and [U_FAMILLE4] <>$[OITM.U_IXVINOR_Famille3]"
                    QI.QueryCategory = CInt(CatId)
                    QI.QueryDescription = "IXVINOR_RechFam4"
                    res = QI.Add
                    If res <> 0 Then Fatal("Impossible de créer la requête 'IXVINOR_RechFam4' : " & SBOcomp.GetLastErrorDescription)
                    rset.DoQuery("SELECT IntrnalKey FROM OUQR WHERE QCategory=" & CatId.ToString & " AND QName='IXVINOR_RechFam4'")
                    If rset.EoF Then Fatal("Impossible de retrouver la requête que l'on vient de créer !")
                End If
                QueryId = CInt(rset.Fields.Item("IntrnalKey").Value)

                formSearch = SBOcomp.GetBusinessObject(CType(219, SAPbobsCOM.BoObjectTypes))

                rset.DoQuery("SELECT IndexID FROM CSHS WHERE FormID='150' AND ItemID='U_IXVINOR_Famille4' AND QueryId IS NOT NULL")
                If rset.EoF Then
                    rset.DoQuery("SELECT IndexID FROM CSHS WHERE FormID='150' AND ItemID='U_IXVINOR_Famille4' ")
                    If Not rset.EoF Then
                        formSearch.GetByKey(CInt(rset.Fields.Item("IndexID").Value))
                    End If
                    formSearch.Action = SAPbobsCOM.BoFormattedSearchActionEnum.bofsa_Query
                    formSearch.FormID = "150"
                    formSearch.ItemID = "U_IXVINOR_Famille4"
                    formSearch.QueryID = QueryId
                    If rset.EoF Then
                        res = formSearch.Add
                    Else
                        res = formSearch.Update
                    End If
                    If res <> 0 Then Fatal("Impossible d'associer la requête 'IXVINOR_RechFam4' à la zone U_IXVINOR_Famille4 de la fenêtre Article : " & SBOcomp.GetLastErrorDescription)
                End If
            End If

            ' List queries are one level behind: ListFam1 comes with SearchLevel 2, ListFam2 with
            ' 3 and ListFam3 with 4. None is bound to a form item here.
            If SearchLevel >= 2 Then
                rset.DoQuery("SELECT IntrnalKey FROM OUQR WHERE QCategory=" & CatId.ToString & " AND QName='IXVINOR_ListFam1'")
                If rset.EoF Then
                    QI = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserQueries)
                    QI.Query = "SELECT distinct [ItmsGrpCod], [ItmsGrpNam] from [OITB] "
                    QI.QueryCategory = CInt(CatId)
                    QI.QueryDescription = "IXVINOR_ListFam1"
                    res = QI.Add
                    If res <> 0 Then Fatal("Impossible de créer la requête 'IXVINOR_ListFam1' : " & SBOcomp.GetLastErrorDescription)
                    rset.DoQuery("SELECT IntrnalKey FROM OUQR WHERE QCategory=" & CatId.ToString & " AND QName='IXVINOR_ListFam1'")
                    If rset.EoF Then Fatal("Impossible de retrouver la requête que l'on vient de créer !")
                End If
            End If

            If SearchLevel >= 3 Then
                rset.DoQuery("SELECT IntrnalKey FROM OUQR WHERE QCategory=" & CatId.ToString & " AND QName='IXVINOR_ListFam2'")
                If rset.EoF Then
                    QI = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserQueries)
                    ' Returns each family-2 row's Code with its name and group name. That Code is
                    ' what a family-3 row's Famille2 column must hold for RechFam3 to join.
                    QI.Query = "SELECT distinct T2.Code, T2.U_Famille2, T1.[ItmsGrpNam] from [OITB] T1 inner Join [@IXVINOR_FAMILLE2] T2 on T1.ItmsGrpCod=T2.U_Famille1 "
                    QI.QueryCategory = CInt(CatId)
                    QI.QueryDescription = "IXVINOR_ListFam2"
                    res = QI.Add
                    If res <> 0 Then Fatal("Impossible de créer la requête 'IXVINOR_ListFam2' : " & SBOcomp.GetLastErrorDescription)
                    rset.DoQuery("SELECT IntrnalKey FROM OUQR WHERE QCategory=" & CatId.ToString & " AND QName='IXVINOR_ListFam2'")
                    If rset.EoF Then Fatal("Impossible de retrouver la requête que l'on vient de créer !")
                End If
            End If

            If SearchLevel >= 4 Then
                rset.DoQuery("SELECT IntrnalKey FROM OUQR WHERE QCategory=" & CatId.ToString & " AND QName='IXVINOR_ListFam3'")
                If rset.EoF Then
                    QI = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserQueries)
                    ' Same idea one level down: family-3 Code with its name, its parent family-2
                    ' name and the group name.
                    QI.Query = "SELECT distinct T3.Code, T3.U_Famille3, T2.U_Famille2, T1.[ItmsGrpNam] from [OITB] T1 inner Join [@IXVINOR_FAMILLE2] T2 on T1.ItmsGrpCod=T2.U_Famille1 inner Join [@IXVINOR_FAMILLE3] T3 on T3.U_Famille2=T2.Code"
                    QI.QueryCategory = CInt(CatId)
                    QI.QueryDescription = "IXVINOR_ListFam3"
                    res = QI.Add
                    If res <> 0 Then Fatal("Impossible de créer la requête 'IXVINOR_ListFam3' : " & SBOcomp.GetLastErrorDescription)
                    rset.DoQuery("SELECT IntrnalKey FROM OUQR WHERE QCategory=" & CatId.ToString & " AND QName='IXVINOR_ListFam3'")
                    If rset.EoF Then Fatal("Impossible de retrouver la requête que l'on vient de créer !")
                End If
            End If

            ' Only new tables or fields set this flag; new queries or formatted searches alone
            ' take the else branch.
            If needRefresh Then

                ' Sentinel form placed far off screen at 8000,8000; its closing ends the wait loop
                ' below.
                currentForm = SBOforms.Add("frmTemoin", SAPbouiCOM.BoFormTypes.ft_Fixed)
                currentForm.Top = 8000
                currentForm.Left = 8000

                ' Turning refresh back on after adding metadata lets the client reload it. The
                ' status text asks the user to accept closing all windows, which also closes the
                ' sentinel.
                SBOapp.MetadataAutoRefresh = True

                ' Ends only when the sentinel form is gone; there is no timeout.
                Do While SBOTools.FormExists("frmTemoin")
                    count += 1
                    ' Wraps after the last frame: count 11 shows '[  \]', the next pass makes 12,
                    ' which is more than 11, so it resets to 0 and shows '[|  ]'.
                    If count > SpinningCursor.Length - 1 Then count = 0
                    SBOTools.StatusBarSetText("SD-One : Initialisation de la base... cliquez sur 'Oui' quand SAP vous demandera la fermeture de toutes les fenêtres... " & SpinningCursor(count), SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Warning)
                    ' Blocks this thread for 250 ms between status updates, which paces the
                    ' spinner.
                    System.Threading.Thread.Sleep(250)
                Loop

                SBOTools.StatusBarSetText("SD-One : Installation terminée.", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success)

                SBOapp.MessageBox("L'installation de l'option de recherche article s'est terminée avec succes.")
            Else
                ' Nothing was added, so the setting is only restored and the user sees no message.
                SBOapp.MetadataAutoRefresh = True
            End If

            'Check des autorisations...
            SBOTools.CheckAuth("IXVINOR_SD-One_UDT", "Tables utilisateur", SAPbobsCOM.BoUPTOptions.bou_FullNone, "IXVINOR_SD-One")

            ' Each table permission names "IXVINOR_SD-One_UDT" as its parent, so that entry is
            ' checked first, just above.
            SBOTools.CheckAuth("IXVINOR_Activite", "IXVINOR_SD-One_UDT")


            ' A permission entry is checked only for family tables that the same SearchLevel test
            ' created above.
            If SearchLevel >= 2 Then
                SBOTools.CheckAuth("IXVINOR_Famille2", "IXVINOR_SD-One_UDT")
            End If

            If SearchLevel >= 3 Then
                SBOTools.CheckAuth("IXVINOR_Famille3", "IXVINOR_SD-One_UDT")
            End If

            If SearchLevel >= 4 Then
                SBOTools.CheckAuth("IXVINOR_Famille4", "IXVINOR_SD-One_UDT")
            End If

        Catch ex As Exception
            ' Restores auto-refresh first, since the failure may have come between switching it
            ' off and the normal restore.
            SBOapp.MetadataAutoRefresh = True
            ' Message, stack trace, source and failing method are joined into a single error line
            ' on the status bar.
            SBOTools.StatusBarSetText("SD-One : " & ex.Message & vbCrLf & "Stacktrace=" & ex.StackTrace & vbCrLf & "Source=" & ex.Source & vbCrLf & "TargetSite=" & ex.TargetSite.Name, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try

    End Sub


End Module
