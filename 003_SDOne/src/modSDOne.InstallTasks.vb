' Ensures that the SAP Business One user tables and fields for tasks and task statuses exist, and
' creates any missing ones through DI API metadata objects obtained from SBOcomp. Both routines
' repeat one pattern: ask SBOTools whether a table, field or index exists, and create it only when
' it is absent. Any nonzero return code goes to Fatal with the company's last error description,
' then the COM object is released and the caller's modif flag is raised. Because every item is
' checked first, a second run adds only what is missing. Tables come before their fields, and each
' field comes before the index built on it.
Partial Module modSDOne

    ''' <summary>
    ''' Creates the task table, its fields and the indexes on TacheSup, Partenaire, Responsable and
    ''' Service. The modif flag is only ever set to True and never cleared, so a caller can share
    ''' one flag across several calls. That flag ends True when any table or field was added or
    ''' changed here; index creation leaves it untouched.
    ''' </summary>
    Private Sub CheckInstallTaches(ByRef modif As Boolean)
        Dim ret As Integer
        Dim UDT As SAPbobsCOM.UserTablesMD
        Dim UDF As SAPbobsCOM.UserFieldsMD
        Dim sSQL As String = ""
        Dim oRS As SAPbobsCOM.Recordset
        Dim code As Integer

        ' The table name is given without the '@' that the database puts in front of user table
        ' names. The CUFD query further down therefore has to add that prefix itself.
        If SBOTools.UDTExists("IXVINOR_TACHE") = False Then
            UDT = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            UDT.TableName = "IXVINOR_TACHE"
            UDT.TableDescription = "Liste des taches"
            UDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            ret = UDT.Add()
            If ret <> 0 Then
                Fatal("Impossible de créer la table IXVINOR_TACHE : " & SBOcomp.GetLastErrorDescription)
            End If
            ' The metadata object is released as soon as Add returns and before the next one is
            ' fetched. The DI API expects only one such metadata object to be alive at a time.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDT)
            modif = True
        End If

        ' Description is the only field here whose existing definition is re-checked. When the
        ' field already exists, its length is brought to 60 instead of being left as found.
        If SBOTools.UDFExists("IXVINOR_TACHE", "Description") = False Then
            UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_TACHE"
            UDF.Name = "Description"
            UDF.Description = "Description"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDF.EditSize = 60
            ret = UDF.Add()
            If ret <> 0 Then
                Fatal("Impossible de créer le champ 'Description' pour la table 'IXVINOR_TACHE' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        Else
            ' UserFieldsMD.GetByKey takes the table name and a numeric field ID, not the field
            ' name. That ID is therefore read from CUFD first.
            oRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' In CUFD, TableID holds the database name with the '@' prefix, and AliasID holds the
            ' field name without the 'U_' prefix.
            sSQL = "SELECT ""FieldID"" FROM CUFD WHERE ""TableID"" = '@IXVINOR_TACHE' AND ""AliasID"" = 'Description'"
            oRS.DoQuery(sSQL)
            code = oRS.Fields.Item("FieldID").Value
            ' The recordset is released before the UserFieldsMD object is fetched, so only one DI
            ' object is held while the field is updated.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oRS)

            'Check UDF Size and set to 60
            UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ' If GetByKey finds no field for that ID, nothing is updated and modif stays as it
            ' was.
            If UDF.GetByKey("IXVINOR_TACHE", code) = True Then
                ' Only a length other than 60 triggers Update. A field created earlier at 30
                ' characters is widened to 60 and modif is raised; one already at 60 is left
                ' alone.
                If UDF.EditSize <> 60 Then
                    UDF.EditSize = 60
                    ret = UDF.Update()
                    If ret <> 0 Then
                        Fatal("Impossible de modifier le champ 'Description' pour la table 'IXVINOR_TACHE' : " & SBOcomp.GetLastErrorDescription)
                    End If
                    modif = True
                End If
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
        End If

        ' Commentaire gets a 250-character Size at creation. Unlike Description, an existing
        ' Commentaire field is not re-read or resized.
        If SBOTools.UDFExists("IXVINOR_TACHE", "Commentaire") = False Then
            UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_TACHE"
            UDF.Name = "Commentaire"
            UDF.Description = "Commentaire"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDF.Size = 250
            ret = UDF.Add()
            If ret <> 0 Then
                Fatal("Impossible de créer le champ 'Commentaire' pour la table 'IXVINOR_TACHE' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If

        ' TacheSup is an 8-character text field. The ITacheSup index block below refers to it, so
        ' it has to exist before that block runs.
        If SBOTools.UDFExists("IXVINOR_TACHE", "TacheSup") = False Then
            UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_TACHE"
            UDF.Name = "TacheSup"
            UDF.Description = "Tache Supérieure"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDF.Size = 8
            ret = UDF.Add()
            If ret <> 0 Then
                Fatal("Impossible de créer le champ 'TacheSup' pour la table 'IXVINOR_TACHE' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If

        ' IndexExists is given the '@' table name, while CreateIndex is given the bare name. All
        ' four index calls in this routine pass False as their last argument.
        If SBOTools.IndexExists("@IXVINOR_TACHE", "ITacheSup") = False Then
            ret = SBOTools.CreateIndex("IXVINOR_TACHE", "ITacheSup", "TacheSup", False)
            If ret <> 0 Then
                Fatal("Impossible de créer l'index 'ITacheSup' pour la table 'IXVINOR_TACHE' : " & SBOcomp.GetLastErrorDescription)
            End If
        End If

        ' Partenaire is a 20-character text field. The ICardCode index further down is built on
        ' it.
        If SBOTools.UDFExists("IXVINOR_TACHE", "Partenaire") = False Then
            UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_TACHE"
            UDF.Name = "Partenaire"
            UDF.Description = "Partenaire défaut pour tache"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDF.EditSize = 20
            ret = UDF.Add()

            If ret <> 0 Then
                Fatal("Impossible de créer le champ 'Partenaire' pour la table 'IXVINOR_TACHE' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If

        ' The index name differs from the field name, so the existence check must use ICardCode
        ' and not Partenaire.
        If SBOTools.IndexExists("@IXVINOR_TACHE", "ICardCode") = False Then
            ret = SBOTools.CreateIndex("IXVINOR_TACHE", "ICardCode", "Partenaire", False)
            If ret <> 0 Then
                Fatal("Impossible de créer l'index 'ICardCode' pour la table 'IXVINOR_TACHE' : " & SBOcomp.GetLastErrorDescription)
            End If
        End If

        ' Responsable is numeric with no size set here. It is indexed as IResp just below.
        If SBOTools.UDFExists("IXVINOR_TACHE", "Responsable") = False Then
            UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_TACHE"
            UDF.Name = "Responsable"
            UDF.Description = "Responsable"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            ret = UDF.Add()

            If ret <> 0 Then
                Fatal("Impossible de créer le champ 'Responsable' pour la table 'IXVINOR_TACHE' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If

        ' The IResp index can only be created once the Responsable field above exists.
        If SBOTools.IndexExists("@IXVINOR_TACHE", "IResp") = False Then
            ret = SBOTools.CreateIndex("IXVINOR_TACHE", "IResp", "Responsable", False)
            If ret <> 0 Then
                Fatal("Impossible de créer l'index 'IResp' pour la table 'IXVINOR_TACHE' : " & SBOcomp.GetLastErrorDescription)
            End If
        End If

        ' Service is numeric like Responsable and gets its own IService index.
        If SBOTools.UDFExists("IXVINOR_TACHE", "Service") = False Then
            UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_TACHE"
            UDF.Name = "Service"
            UDF.Description = "Service"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            ret = UDF.Add()

            If ret <> 0 Then
                Fatal("Impossible de créer le champ 'Service' pour la table 'IXVINOR_TACHE' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If

        If SBOTools.IndexExists("@IXVINOR_TACHE", "IService") = False Then
            ret = SBOTools.CreateIndex("IXVINOR_TACHE", "IService", "Service", False)
            If ret <> 0 Then
                Fatal("Impossible de créer l'index 'IService' pour la table 'IXVINOR_TACHE' : " & SBOcomp.GetLastErrorDescription)
            End If
        End If

        ' Ordre is numeric and, unlike Responsable and Service, is given no index.
        If SBOTools.UDFExists("IXVINOR_TACHE", "Ordre") = False Then
            UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_TACHE"
            UDF.Name = "Ordre"
            UDF.Description = "Ordre"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            ret = UDF.Add()

            If ret <> 0 Then
                Fatal("Impossible de créer le champ 'Ordre' pour la table 'IXVINOR_TACHE' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If

        ' Contenus is a memo field, so no Size or EditSize is set. It is not indexed.
        If SBOTools.UDFExists("IXVINOR_TACHE", "Contenus") = False Then
            UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_TACHE"
            UDF.Name = "Contenus"
            UDF.Description = "Contenus des activités"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            ret = UDF.Add()

            If ret <> 0 Then
                Fatal("Impossible de créer le champ 'Contenus' pour la table 'IXVINOR_TACHE' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If

        ' TypeAct is a numeric field with no index, created the same way as Ordre.
        If SBOTools.UDFExists("IXVINOR_TACHE", "TypeAct") = False Then
            UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_TACHE"
            UDF.Name = "TypeAct"
            UDF.Description = "Type des activités"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            ret = UDF.Add()

            If ret <> 0 Then
                Fatal("Impossible de créer le champ 'TypeAct' pour la table 'IXVINOR_TACHE' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If

        ' Sujet, the last numeric field, is also created without an index.
        If SBOTools.UDFExists("IXVINOR_TACHE", "Sujet") = False Then
            UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_TACHE"
            UDF.Name = "Sujet"
            UDF.Description = "Sujet"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            ret = UDF.Add()

            If ret <> 0 Then
                Fatal("Impossible de créer le champ 'Sujet' pour la table 'IXVINOR_TACHE' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If
    End Sub

    ''' <summary>
    ''' Creates the task status table and two Y/N flag fields on it. Here the '@' form of the table
    ''' name is passed to every call, including UDTExists, TableName and UDFExists. Neither field is
    ''' re-read once it exists.
    ''' </summary>
    Private Sub CheckInstallTacheStatus(ByRef modif As Boolean)
        Dim ret As Integer
        Dim UDT As SAPbobsCOM.UserTablesMD
        Dim UDF As SAPbobsCOM.UserFieldsMD

        If SBOTools.UDTExists("@IXVINOR_TACHESTATUS") = False Then
            UDT = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            UDT.TableName = "@IXVINOR_TACHESTATUS"
            UDT.TableDescription = "Statuts des taches"
            UDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            ret = UDT.Add()
            If ret <> 0 Then
                Fatal("Impossible de créer la table @IXVINOR_TACHESTATUS : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDT)
            modif = True
        End If

        ' Retard is a one-character flag restricted by its valid values and marked mandatory.
        If SBOTools.UDFExists("@IXVINOR_TACHESTATUS", "Retard") = False Then
            UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            UDF.TableName = "@IXVINOR_TACHESTATUS"
            UDF.Name = "Retard"
            UDF.Description = "A contrôler dans les retards"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDF.Size = 1
            ' The mandatory field is also given a default value, so rows already in the table
            ' receive one when the field is added.
            UDF.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            UDF.ValidValues.Value = "Y"
            UDF.ValidValues.Description = "Oui"
            ' ValidValues.Add appends a line, so the "N" pair set next goes into a new line
            ' instead of overwriting "Y".
            UDF.ValidValues.Add()
            UDF.ValidValues.Value = "N"
            UDF.ValidValues.Description = "Non"
            ' With "N" as the default, a status row saved without a choice is read as "Non" for
            ' this flag.
            UDF.DefaultValue = "N"
            ret = UDF.Add()

            If ret <> 0 Then
                Fatal("Impossible de créer le champ 'Retard' pour la table '@IXVINOR_TACHESTATUS' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If

        ' UpdateDate uses the same mandatory Y/N definition as Retard, with the same default of
        ' "N".
        If SBOTools.UDFExists("@IXVINOR_TACHESTATUS", "UpdateDate") = False Then
            UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            UDF.TableName = "@IXVINOR_TACHESTATUS"
            UDF.Name = "UpdateDate"
            UDF.Description = "Mise à jour date de fin"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDF.Size = 1
            UDF.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            UDF.ValidValues.Value = "Y"
            UDF.ValidValues.Description = "Oui"
            UDF.ValidValues.Add()
            UDF.ValidValues.Value = "N"
            UDF.ValidValues.Description = "Non"
            UDF.DefaultValue = "N"
            ret = UDF.Add()

            If ret <> 0 Then
                Fatal("Impossible de créer le champ 'UpdateDate' pour la table '@IXVINOR_TACHESTATUS' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If
    End Sub

End Module
