' Brings the SAP Business One user table @IXVINOR_SUIVITACHE up to the expected layout through the
' DI API company object SBOcomp, using the SBOTools existence checks to decide what to add. The
' order of steps matters. The table comes first, then each field before any index built on it.
' Tache and Status point at other user tables, so those tables have to exist already. LineNum is
' numbered for existing rows before the unique key on Dossier and LineNum is built. The caller
' learns whether any table or field was added through the ByRef modif flag.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports SAPbobsCOM
Imports SAPbouiCOM

Partial Module modSDOne

#Region "Déclarations"

#End Region

#Region "Suivi des tiches"

    ''' <summary>
    ''' Brings the IXVINOR_SUIVITACHE table up to its expected layout and can be run repeatedly:
    ''' each table, field and index is created only when its exists check says it is absent. modif
    ''' is set to True only when a table or field is added; creating an index leaves it as passed
    ''' in. Every non-zero return from Add or CreateIndex goes to Fatal with the last DI API error.
    ''' </summary>
    Private Sub CheckInstallSuiviTaches(ByRef modif As Boolean)
        ' Holds the DI API return code of each Add or CreateIndex call, where 0 means success. The
        ' same variable is reused for every step.
        Dim retour As Integer
        Dim udt As SAPbobsCOM.UserTablesMD
        Dim udf As SAPbobsCOM.UserFieldsMD

        ' The existence check takes the bare table name, while the IndexExists checks below pass
        ' "@IXVINOR_SUIVITACHE", the name the user table carries in the database.
        If Not SBOTools.UDTExists("IXVINOR_SUIVITACHE") Then
            udt = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            udt.TableName = "IXVINOR_SUIVITACHE"
            udt.TableDescription = "Suivi des taches"
            ' bott_NoObject creates a plain table with only the standard Code and Name columns,
            ' not bound to a user-defined object.
            udt.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            ' Each field added afterwards appears in the database with a U_ prefix, which is why
            ' the SQL further down reads U_Dossier, U_Ordre and U_LineNum.
            retour = udt.Add()
            If retour <> 0 Then Call Fatal("Impossible de créer la table IXVINOR_SUIVITACHE : " & SBOcomp.GetLastErrorDescription)
            ' Frees the COM metadata object right away, before the next GetBusinessObject call.
            ' The DI API copes badly with several metadata objects alive at once, and a leftover
            ' one can make the next Add fail.
            Runtime.InteropServices.Marshal.ReleaseComObject(udt)
            modif = True
        End If
        If Not SBOTools.UDFExists("IXVINOR_SUIVITACHE", "Dossier") Then
            udf = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            udf.TableName = "IXVINOR_SUIVITACHE"
            udf.Name = "Dossier"
            udf.Description = "Dossier"
            udf.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' db_Alpha with EditSize 8 gives a text column of at most 8 characters.
            udf.EditSize = 8
            retour = udf.Add()
            If retour <> 0 Then Call Fatal("Impossible de créer le champ 'Dossier' pour la table 'IXVINOR_SUIVITACHE' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(udf)
            modif = True
        End If
        ' The index check runs after the field check, so on a first install the Dossier column
        ' exists by the time the index is requested.
        If Not SBOTools.IndexExists("@IXVINOR_SUIVITACHE", "IDossier") Then
            ' False makes the index non-unique, since many rows share one Dossier value.
            retour = SBOTools.CreateIndex("IXVINOR_SUIVITACHE", "IDossier", "Dossier", False)
            If retour <> 0 Then Call Fatal("Impossible de créer l'index 'IDossier' pour la table 'IXVINOR_SUIVITACHE' : " & SBOcomp.GetLastErrorDescription())
        End If

        If Not SBOTools.UDFExists("IXVINOR_SUIVITACHE", "Tache") Then
            udf = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            udf.TableName = "IXVINOR_SUIVITACHE"
            udf.Name = "Tache"
            udf.Description = "Tache"
            udf.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            udf.EditSize = 8
            ' LinkedTable ties the field's values to the codes of IXVINOR_TACHE, so that table has
            ' to exist before this field can be added.
            udf.LinkedTable = "IXVINOR_TACHE"
            ' If IXVINOR_TACHE is absent, Add returns non-zero and the path goes to Fatal.
            retour = udf.Add()
            If retour <> 0 Then Call Fatal("Impossible de créer le champ 'Tache' pour la table 'IXVINOR_SUIVITACHE' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(udf)
            modif = True
        End If
        ' Non-unique index on Tache, built only once the field above is in place.
        If Not SBOTools.IndexExists("@IXVINOR_SUIVITACHE", "ITache") Then
            retour = SBOTools.CreateIndex("IXVINOR_SUIVITACHE", "ITache", "Tache", False)
            If retour <> 0 Then Call Fatal("Impossible de créer l'index 'ITache' pour la table 'IXVINOR_SUIVITACHE' : " & SBOcomp.GetLastErrorDescription())
        End If
        If Not SBOTools.UDFExists("IXVINOR_SUIVITACHE", "ShortDesc") Then
            udf = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            udf.TableName = "IXVINOR_SUIVITACHE"
            udf.Name = "ShortDesc"
            udf.Description = "Description Courte"
            udf.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' ShortDesc holds up to 50 characters and Description up to 250, and neither one gets
            ' an index.
            udf.EditSize = 50
            retour = udf.Add()
            If retour <> 0 Then Call Fatal("Impossible de créer le champ 'Tache' pour la table 'IXVINOR_SUIVITACHE' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(udf)
            modif = True
        End If
        If Not SBOTools.UDFExists("IXVINOR_SUIVITACHE", "Description") Then
            udf = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            udf.TableName = "IXVINOR_SUIVITACHE"
            udf.Name = "Description"
            udf.Description = "Description"
            udf.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            udf.EditSize = 250
            retour = udf.Add()
            If retour <> 0 Then Call Fatal("Impossible de créer le champ 'Tache' pour la table 'IXVINOR_SUIVITACHE' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(udf)
            modif = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_SUIVITACHE", "CardCode") Then
            udf = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            udf.TableName = "IXVINOR_SUIVITACHE"
            udf.Name = "CardCode"
            udf.Description = "Partenaire"
            udf.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' CardCode holds up to 20 characters.
            udf.EditSize = 20
            retour = udf.Add()
            If retour <> 0 Then Call Fatal("Impossible de créer le champ 'CardCode' pour la table 'IXVINOR_SUIVITACHE' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(udf)
            modif = True
        End If
        If Not SBOTools.IndexExists("@IXVINOR_SUIVITACHE", "ICardCode") Then
            ' The index on CardCode is non-unique, like the other single-field indexes.
            retour = SBOTools.CreateIndex("IXVINOR_SUIVITACHE", "ICardCode", "CardCode", False)
            If retour <> 0 Then Call Fatal("Impossible de créer l'index 'ICardCode' pour la table 'IXVINOR_SUIVITACHE' : " & SBOcomp.GetLastErrorDescription())
        End If
        If Not SBOTools.UDFExists("IXVINOR_SUIVITACHE", "Contact") Then
            udf = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            udf.TableName = "IXVINOR_SUIVITACHE"
            udf.Name = "Contact"
            udf.Description = "Contact"
            udf.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            udf.EditSize = 50
            retour = udf.Add()
            If retour <> 0 Then Call Fatal("Impossible de créer le champ 'Contact' pour la table 'IXVINOR_SUIVITACHE' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(udf)
            modif = True
        End If
        If Not SBOTools.IndexExists("@IXVINOR_SUIVITACHE", "IContact") Then
            retour = SBOTools.CreateIndex("IXVINOR_SUIVITACHE", "IContact", "Contact", False)
            If retour <> 0 Then Call Fatal("Impossible de créer l'index 'IContact' pour la table 'IXVINOR_SUIVITACHE' : " & SBOcomp.GetLastErrorDescription())
        End If
        ' Date fields take no EditSize. DebDate, FinDate and FinDatePrev are all added the same
        ' way.
        If Not SBOTools.UDFExists("IXVINOR_SUIVITACHE", "DebDate") Then
            udf = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            udf.TableName = "IXVINOR_SUIVITACHE"
            udf.Name = "DebDate"
            udf.Description = "Date de début"
            udf.Type = SAPbobsCOM.BoFieldTypes.db_Date
            retour = udf.Add()
            If retour <> 0 Then Call Fatal("Impossible de créer le champ 'DebDate' pour la table 'IXVINOR_SUIVITACHE' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(udf)
            modif = True
        End If
        If Not SBOTools.UDFExists("IXVINOR_SUIVITACHE", "FinDate") Then
            udf = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            udf.TableName = "IXVINOR_SUIVITACHE"
            udf.Name = "FinDate"
            udf.Description = "Date de fin"
            udf.Type = SAPbobsCOM.BoFieldTypes.db_Date
            retour = udf.Add()
            If retour <> 0 Then Call Fatal("Impossible de créer le champ 'FinDate' pour la table 'IXVINOR_SUIVITACHE' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(udf)
            modif = True
        End If
        If Not SBOTools.UDFExists("IXVINOR_SUIVITACHE", "FinDatePrev") Then
            udf = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            udf.TableName = "IXVINOR_SUIVITACHE"
            udf.Name = "FinDatePrev"
            udf.Description = "Date de fin prévue"
            udf.Type = SAPbobsCOM.BoFieldTypes.db_Date
            retour = udf.Add()
            If retour <> 0 Then Call Fatal("Impossible de créer le champ 'FinDatePrev' pour la table 'IXVINOR_SUIVITACHE' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(udf)
            modif = True
        End If
        If Not SBOTools.UDFExists("IXVINOR_SUIVITACHE", "Status") Then
            udf = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            udf.TableName = "IXVINOR_SUIVITACHE"
            udf.Name = "Status"
            udf.Description = "Status"
            udf.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Like Tache, Status is restricted to the codes of another user table, here
            ' IXVINOR_TACHESTATUS, which has to exist before this Add runs.
            udf.LinkedTable = "IXVINOR_TACHESTATUS"
            udf.EditSize = 8
            retour = udf.Add()
            If retour <> 0 Then Call Fatal("Impossible de créer le champ 'Status' pour la table 'IXVINOR_SUIVITACHE' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(udf)
            modif = True
        End If
        If Not SBOTools.IndexExists("@IXVINOR_SUIVITACHE", "IStatus") Then
            retour = SBOTools.CreateIndex("IXVINOR_SUIVITACHE", "IStatus", "Status", False)
            If retour <> 0 Then Call Fatal("Impossible de créer l'index 'IStatus' pour la table 'IXVINOR_SUIVITACHE' : " & SBOcomp.GetLastErrorDescription())
        End If
        If Not SBOTools.UDFExists("IXVINOR_SUIVITACHE", "Commentaires") Then
            udf = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            udf.TableName = "IXVINOR_SUIVITACHE"
            udf.Name = "Commentaires"
            udf.Description = "Commentaires"
            ' db_Memo stores free-length text, so no EditSize is set and no index is built on it.
            udf.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            retour = udf.Add()
            If retour <> 0 Then Call Fatal("Impossible de créer le champ 'Commentaires' pour la table 'IXVINOR_SUIVITACHE' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(udf)
            modif = True
        End If
        If Not SBOTools.UDFExists("IXVINOR_SUIVITACHE", "Ordre") Then
            udf = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            udf.TableName = "IXVINOR_SUIVITACHE"
            udf.Name = "Ordre"
            udf.Description = "Ordre"
            ' Ordre is numeric. The LineNum backfill below uses it to order each dossier's rows.
            udf.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            retour = udf.Add()
            If retour <> 0 Then Call Fatal("Impossible de créer le champ 'Ordre' pour la table 'IXVINOR_SUIVITACHE' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(udf)
            modif = True
        End If
        If Not SBOTools.UDFExists("IXVINOR_SUIVITACHE", "Service") Then
            udf = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            udf.TableName = "IXVINOR_SUIVITACHE"
            udf.Name = "Service"
            udf.Description = "Service"
            ' Service and Responsable are numeric fields, and each one gets its own non-unique
            ' index right after it is created.
            udf.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            retour = udf.Add()
            If retour <> 0 Then Call Fatal("Impossible de créer le champ 'Ordre' pour la table 'IXVINOR_SUIVITACHE' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(udf)
            modif = True
        End If
        If Not SBOTools.IndexExists("@IXVINOR_SUIVITACHE", "IService") Then
            retour = SBOTools.CreateIndex("IXVINOR_SUIVITACHE", "IService", "Service", False)
            If retour <> 0 Then Call Fatal("Impossible de créer l'index 'IService' pour la table 'IXVINOR_SUIVITACHE' : " & SBOcomp.GetLastErrorDescription())
        End If
        If Not SBOTools.UDFExists("IXVINOR_SUIVITACHE", "Responsable") Then
            udf = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            udf.TableName = "IXVINOR_SUIVITACHE"
            udf.Name = "Responsable"
            udf.Description = "Responsable"
            udf.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            retour = udf.Add()
            If retour <> 0 Then Call Fatal("Impossible de créer le champ 'Responsable' pour la table 'IXVINOR_SUIVITACHE' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(udf)
            modif = True
        End If
        If Not SBOTools.IndexExists("@IXVINOR_SUIVITACHE", "IResp") Then
            ' The index is created under the short name IResp. The IndexExists check above uses
            ' that same name, so reruns find it.
            retour = SBOTools.CreateIndex("IXVINOR_SUIVITACHE", "IResp", "Responsable", False)
            If retour <> 0 Then Call Fatal("Impossible de créer l'index 'IResponsable' pour la table 'IXVINOR_SUIVITACHE' : " & SBOcomp.GetLastErrorDescription())
        End If
        If Not SBOTools.UDFExists("IXVINOR_SUIVITACHE", "NbActivites") Then
            udf = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            udf.TableName = "IXVINOR_SUIVITACHE"
            udf.Name = "NbActivites"
            udf.Description = "Nombre d''activités"
            ' The doubled apostrophe is written literally into the field description.
            udf.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            retour = udf.Add()
            If retour <> 0 Then Call Fatal("Impossible de créer le champ 'NbActivites' pour la table 'IXVINOR_SUIVITACHE' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(udf)
            modif = True
        End If

        ' Champ à ne jamais remplir dans la fiche tâche, uniquement utiliser à l'affichage
        If Not SBOTools.UDFExists("IXVINOR_SUIVITACHE", "LineNum") Then
            ' The numbering block below runs only in the pass that creates LineNum. Rows already
            ' in the table get their numbers once, and rows inserted later depend on whatever code
            ' writes them.
            udf = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            udf.TableName = "IXVINOR_SUIVITACHE"
            udf.Name = "LineNum"
            udf.Description = "Numéro de la ligne"
            udf.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            retour = udf.Add()
            If retour <> 0 Then Call Fatal("Impossible de créer le champ 'LineNum' pour la table 'IXVINOR_SUIVITACHE' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(udf)
            modif = True

            ' Two recordsets are used. rsts walks the rows, and srst runs the updates, so the read
            ' cursor is not disturbed.
            Dim rsts As SAPbobsCOM.Recordset
            Dim srst As SAPbobsCOM.Recordset
            Dim strSQL As String
            Dim Counter As Integer
            Dim Dossier As String

            rsts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            srst = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' Sorting by Dossier and then by Ordre keeps each dossier's rows together and in Ordre
            ' sequence, so a simple counter can number them.
            strSQL = "SELECT * FROM ""@IXVINOR_SUIVITACHE"" ORDER BY ""U_Dossier"", ""U_Ordre"""
            rsts.DoQuery(strSQL)

            ' Counter is the LineNum for the current row, and Dossier remembers the previous row's
            ' dossier so a change of group can be detected.
            Counter = 0
            Dossier = ""
            Do Until rsts.EoF
                ' Worked case: rows (A, Ordre 1), (A, Ordre 2), (B, Ordre 1) get LineNum 0, 1, 0.
                ' The first row only records A and keeps 0. The second has the same dossier, so it
                ' adds 1. The third sees B, resets to 0 and records B.
                If Dossier <> "" Then
                    If Dossier <> rsts.Fields.Item("U_Dossier").Value.ToString Then
                        Counter = 0
                        Dossier = rsts.Fields.Item("U_Dossier").Value.ToString
                    Else
                        Counter = Counter + 1
                    End If
                Else
                    Dossier = rsts.Fields.Item("U_Dossier").Value.ToString
                End If

                ' Each row is updated by its Code. Any apostrophe in the code is doubled so it
                ' cannot end the SQL string literal early.
                srst.DoQuery("UPDATE [@IXVINOR_SUIVITACHE] SET U_LineNum=" & Counter.ToString & " WHERE Code='" & Replace(rsts.Fields.Item("Code").Value.ToString, "'", "''") & "'")

                ' The next row is fetched only after the update, so every row read gets exactly
                ' one UPDATE.
                rsts.MoveNext()
            Loop

            ' Both recordsets are released once the loop reaches EoF.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rsts)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(srst)
        End If

        ' The unique key is checked on every run, independently of the LineNum block, so it is
        ' still created when LineNum existed before it. It comes after the backfill, because
        ' building a unique index over rows that still shared a LineNum within one dossier would
        ' fail.
        If Not SBOTools.IndexExists("@IXVINOR_SUIVITACHE", "IXVINOR_STKey") Then
            ' The third argument lists both columns separated by a comma. True makes the index
            ' unique, so no two rows may have the same Dossier and LineNum pair.
            retour = SBOTools.CreateIndex("IXVINOR_SUIVITACHE", "IXVINOR_STKey", "Dossier,LineNum", True)
            If retour <> 0 Then Call Fatal("Impossible de créer l'index 'IXVINOR_STKey' pour la table '@IXVINOR_SUIVITACHE' : " & SBOcomp.GetLastErrorDescription())
        End If

        ' Type and Sujet are plain numeric fields added after the key. Neither gets an index, and
        ' each follows the same create, check, release and modif pattern.
        If Not SBOTools.UDFExists("IXVINOR_SUIVITACHE", "Type") Then
            udf = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            udf.TableName = "IXVINOR_SUIVITACHE"
            udf.Name = "Type"
            udf.Description = "Type de l''activité"
            udf.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            retour = udf.Add()
            If retour <> 0 Then Call Fatal("Impossible de créer le champ 'Type' pour la table 'IXVINOR_SUIVITACHE' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(udf)
            modif = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_SUIVITACHE", "Sujet") Then
            udf = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            udf.TableName = "IXVINOR_SUIVITACHE"
            udf.Name = "Sujet"
            udf.Description = "Sujet de l''activité"
            udf.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            retour = udf.Add()
            If retour <> 0 Then Call Fatal("Impossible de créer le champ 'Sujet' pour la table 'IXVINOR_SUIVITACHE' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(udf)
            modif = True
        End If

    End Sub

#End Region

End Module
