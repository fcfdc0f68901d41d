' Brings the OCLG table's user-defined fields and indexes to an expected layout by creating what
' is missing and correcting what differs. CheckInstallOCLG goes through the fields in a fixed
' order. For each one it asks SBOTools whether the field exists, then either builds it through a
' UserFieldsMD object obtained from SBOcomp or renames it when its stored description has drifted.
' Each index comes right after the field it covers, so the column already exists when CreateIndex
' runs. Failures go to Fatal with the DI API's last error text, and the ByRef flag modif tells the
' caller that fields changed.
Imports IXVINOR_CrystalInterface
Imports IXVINOR_ZIP
Imports IXVINOR_Waiter
Imports SD_One.My
Imports SD_One_Tools
Imports IXVINOR_CrystalInterface.FoxitTools

Partial Module modSDOne

#Region "Window declarations"

#End Region

#Region "Install database"

    ''' <summary>
    ''' modif is only ever set to True here, never reset, so a caller can pass the same flag through
    ''' several install checks and read the combined result. Index creation leaves modif untouched;
    ''' only field creation, renaming and updating set it. On a table that already matches, every
    ''' test fails through and nothing is written.
    ''' </summary>
    Private Sub CheckInstallOCLG(ByRef modif As Boolean)
        ' Holds the DI API return code. VB treats any nonzero value as True in the If tests below,
        ' so any nonzero return counts as failure.
        Dim err As Integer
        ' Reused for every field. A fresh metadata object is fetched for each creation and
        ' released right after, so no two COM objects are alive at once.
        Dim uField As SAPbobsCOM.UserFieldsMD

        ' Custom fields
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OCLG", "IXVINOR_Taux") Then
            ' The metadata object starts empty. Setting TableName, Name, Description and Type
            ' before Add defines the new column, and Add writes it to the database.
            uField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            uField.TableName = "OCLG"
            uField.Name = "IXVINOR_Taux"
            uField.Description = "SD-One : Taux horaire"
            uField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            uField.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
            ' Add returns 0 on success. Its error text is read from SBOcomp right away, before any
            ' other DI call can replace it.
            err = uField.Add()
            If err Then
                Fatal("Impossible de cr" & Chr(233) & "er le champ 'IXVINOR_Taux' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
            ' Releases the COM reference to the metadata object so the DI API does not keep it
            ' alive. This runs after the error branch whether or not Fatal was called.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(uField)
            modif = True
        ElseIf IXVINOR_SBOClass.SBOTools.GetUDFDescription("OCLG", "IXVINOR_Taux") <> "SD-One : Taux horaire" Then
            ' RenameUDF returns an error code checked the same way as Add, so a failed rename
            ' reaches Fatal with the DI error text.
            err = IXVINOR_SBOClass.SBOTools.RenameUDF("OCLG", "IXVINOR_Taux", "SD-One : Taux horaire")
            If err Then
                Fatal("Impossible de modifier le champ 'IXVINOR_Taux' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
            modif = True
        End If

        ' Alphanumeric field limited to 8 characters. The index IDossier further down depends on
        ' this field existing first.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OCLG", "IXVINOR_Dossier") Then
            uField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            uField.TableName = "OCLG"
            uField.Name = "IXVINOR_Dossier"
            uField.Description = "SD-One : Dossier"
            uField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Alphanumeric fields need an explicit Size. The float fields above and below carry a
            ' SubType instead and set no size.
            uField.Size = 8
            err = uField.Add()
            If err Then
                Fatal("Impossible de cr" & Chr(233) & "er le champ 'IXVINOR_Dossier' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(uField)
            modif = True
        ElseIf IXVINOR_SBOClass.SBOTools.GetUDFDescription("OCLG", "IXVINOR_Dossier") <> "SD-One : Dossier" Then
            err = IXVINOR_SBOClass.SBOTools.RenameUDF("OCLG", "IXVINOR_Dossier", "SD-One : Dossier")
            If err Then
                Fatal("Impossible de modifier le champ 'IXVINOR_Dossier' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
            modif = True
        End If

        ' Index checks come after the field block. CreateIndex receives the index name, the column
        ' name and False as its last argument.
        If Not IXVINOR_SBOClass.SBOTools.IndexExists("OCLG", "IDossier") Then
            err = IXVINOR_SBOClass.SBOTools.CreateIndex("OCLG", "IDossier", "IXVINOR_Dossier", False)
            If err Then
                Fatal("Impossible de cr" & Chr(233) & "er l'index 'IDossier' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
        End If

        ' Float with the Quantity subtype, like IXVINOR_Effectif and IXVINOR_Pause, whereas
        ' IXVINOR_Taux and IXVINOR_FactuHT use the Price subtype.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OCLG", "IXVINOR_Trajet") Then
            uField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            uField.TableName = "OCLG"
            uField.Name = "IXVINOR_Trajet"
            uField.Description = "SD-One : Trajet (H)"
            uField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            uField.SubType = SAPbobsCOM.BoFldSubTypes.st_Quantity
            err = uField.Add()
            If err Then
                Fatal("Impossible de cr" & Chr(233) & "er le champ 'IXVINOR_Trajet' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(uField)
            modif = True
        ElseIf IXVINOR_SBOClass.SBOTools.GetUDFDescription("OCLG", "IXVINOR_Trajet") <> "SD-One : Trajet (H)" Then
            err = IXVINOR_SBOClass.SBOTools.RenameUDF("OCLG", "IXVINOR_Trajet", "SD-One : Trajet (H)")
            If err Then
                Fatal("Impossible de modifier le champ 'IXVINOR_Trajet' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
            modif = True
        End If

        ' Same create-or-rename pattern as the previous float field, with only name and
        ' description changed.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OCLG", "IXVINOR_Effectif") Then
            uField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            uField.TableName = "OCLG"
            uField.Name = "IXVINOR_Effectif"
            uField.Description = "SD-One : Travail effectif (H)"
            uField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            uField.SubType = SAPbobsCOM.BoFldSubTypes.st_Quantity
            err = uField.Add()
            If err Then
                Fatal("Impossible de cr" & Chr(233) & "er le champ 'IXVINOR_Effectif' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(uField)
            modif = True
        ElseIf IXVINOR_SBOClass.SBOTools.GetUDFDescription("OCLG", "IXVINOR_Effectif") <> "SD-One : Travail effectif (H)" Then
            err = IXVINOR_SBOClass.SBOTools.RenameUDF("OCLG", "IXVINOR_Effectif", "SD-One : Travail effectif (H)")
            If err Then
                Fatal("Impossible de modifier le champ 'IXVINOR_Effectif' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
            modif = True
        End If

        ' Chr(233) inserts é into the description. The same concatenation must be repeated in both
        ' the comparison and the rename, otherwise the description check would never match and
        ' every run would rename the field.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OCLG", "IXVINOR_Pause") Then
            uField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            uField.TableName = "OCLG"
            uField.Name = "IXVINOR_Pause"
            uField.Description = "SD-One : Pause d" & Chr(233) & "jeuner (H)"
            uField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            uField.SubType = SAPbobsCOM.BoFldSubTypes.st_Quantity
            err = uField.Add()
            If err Then
                Fatal("Impossible de cr" & Chr(233) & "er le champ 'IXVINOR_Pause' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(uField)
            modif = True
        ElseIf IXVINOR_SBOClass.SBOTools.GetUDFDescription("OCLG", "IXVINOR_Pause") <> "SD-One : Pause d" & Chr(233) & "jeuner (H)" Then
            err = IXVINOR_SBOClass.SBOTools.RenameUDF("OCLG", "IXVINOR_Pause", "SD-One : Pause d" & Chr(233) & "jeuner (H)")
            If err Then
                Fatal("Impossible de modifier le champ 'IXVINOR_Pause' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
            modif = True
        End If

        ' 20-character alphanumeric field that holds a document reference. It is indexed by
        ' ILinkOrdr further down.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OCLG", "IXVINOR_LinkedOrder") Then
            uField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            uField.TableName = "OCLG"
            uField.Name = "IXVINOR_LinkedOrder"
            uField.Description = "SD-One : Document li" & Chr(233)
            uField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            uField.SubType = SAPbobsCOM.BoFldSubTypes.st_None
            ' Size 20 is applied only on creation. An existing field keeps whatever size it
            ' already has, because the else branch only renames it.
            uField.Size = 20
            err = uField.Add()
            If err Then
                Fatal("Impossible de cr" & Chr(233) & "er le champ 'IXVINOR_LinkedOrder' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(uField)
            modif = True
        ElseIf IXVINOR_SBOClass.SBOTools.GetUDFDescription("OCLG", "IXVINOR_LinkedOrder") <> "SD-One : Document li" & Chr(233) Then
            err = IXVINOR_SBOClass.SBOTools.RenameUDF("OCLG", "IXVINOR_LinkedOrder", "SD-One : Document li" & Chr(233))
            If err Then
                Fatal("Impossible de renommer le champ 'IXVINOR_LinkedOrder' de la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
            modif = True
        End If

        ' The index name ILinkOrdr differs from the column name IXVINOR_LinkedOrder. The existence
        ' check and the creation must both use the same index name, or CreateIndex would be
        ' attempted on every run.
        If Not IXVINOR_SBOClass.SBOTools.IndexExists("OCLG", "ILinkOrdr") Then
            err = IXVINOR_SBOClass.SBOTools.CreateIndex("OCLG", "ILinkOrdr", "IXVINOR_LinkedOrder", False)
            If err Then
                Fatal("Impossible de cr" & Chr(233) & "er l'index 'ILinkedOrder' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
        End If

        ' The field is restricted to a fixed list of values: "-", "13" and "17". Size 2 fits the
        ' longest of these codes.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OCLG", "IXVINOR_LinkedObj") Then
            uField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            uField.TableName = "OCLG"
            uField.Name = "IXVINOR_LinkedObj"
            uField.Description = "SD-One : Type de document"
            uField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            uField.SubType = SAPbobsCOM.BoFldSubTypes.st_None
            uField.Size = 2
            ' Each entry is filled in through Value and Description, then committed with
            ' ValidValues.Add, so the entries are stored in the order "-", "13", "17".
            uField.ValidValues.Value = "-"
            uField.ValidValues.Description = "Aucun"
            uField.ValidValues.Add()
            uField.ValidValues.Value = "13"
            uField.ValidValues.Description = "Facture de pr" & Chr(233) & "paiement"
            uField.ValidValues.Add()
            uField.ValidValues.Value = "17"
            uField.ValidValues.Description = "Commande"
            uField.ValidValues.Add()
            ' "-" becomes the default, so rows that never set this field read as "Aucun" rather
            ' than as an empty value.
            uField.DefaultValue = "-"
            err = uField.Add()
            If err Then
                Fatal("Impossible de cr" & Chr(233) & "er le champ 'IXVINOR_LinkedObj' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(uField)
            modif = True
        Else
            ' Unlike the other fields, an existing IXVINOR_LinkedObj is loaded in full so that its
            ' list of valid values can be inspected, not just its description.
            uField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ' GetByKey needs the numeric field ID, which GetFieldID resolves from the table and
            ' column names. A count of exactly 2 is taken to mean a layout holding only the two
            ' document codes without "-". Any other count, including the three entries made by the
            ' creation path, leaves the field alone.
            If uField.GetByKey("OCLG", IXVINOR_SBOClass.SBOTools.GetFieldID("OCLG", "IXVINOR_LinkedObj")) AndAlso uField.ValidValues.Count = 2 Then
                ' Appends a third entry and fills it with "-"/"Aucun", then sets "-" as the
                ' default. The upgraded field then matches what the creation branch builds.
                uField.ValidValues.Add()
                uField.ValidValues.Value = "-"
                uField.ValidValues.Description = "Aucun"
                uField.DefaultValue = "-"
                ' Update rewrites the existing field definition rather than adding a new one. Its
                ' return code goes through the same nonzero check as Add.
                err = uField.Update()
                If err Then
                    Fatal("Impossible de mettre " & Chr(224) & " jour le champ 'IXVINOR_LinkedObj' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
                End If
                modif = True
            End If
            ' Released whether or not GetByKey succeeded or an update ran. The description check
            ' below uses SBOTools and does not need this object.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(uField)
            ' The description is checked separately from the valid-values upgrade, so both repairs
            ' can happen in the same run.
            If IXVINOR_SBOClass.SBOTools.GetUDFDescription("OCLG", "IXVINOR_LinkedObj") <> "SD-One : Type de document" Then
                err = IXVINOR_SBOClass.SBOTools.RenameUDF("OCLG", "IXVINOR_LinkedObj", "SD-One : Type de document")
                If err Then
                    Fatal("Impossible de modifier le champ 'IXVINOR_LinkedObj' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
                End If
                modif = True
            End If
        End If

        ' Covers the document-type field. The check and the creation use the same index name,
        ' ILinkedObj, so the index is created only once.
        If Not IXVINOR_SBOClass.SBOTools.IndexExists("OCLG", "ILinkedObj") Then
            err = IXVINOR_SBOClass.SBOTools.CreateIndex("OCLG", "ILinkedObj", "IXVINOR_LinkedObj", False)
            If err Then
                Fatal("Impossible de cr" & Chr(233) & "er l'index 'IFacturabl' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
        End If

        ' The column is named IXVINOR_LinkOrdrL, and it is this name that is passed to UDFExists,
        ' RenameUDF and CreateIndex below.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OCLG", "IXVINOR_LinkOrdrL") Then
            uField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            uField.TableName = "OCLG"
            uField.Name = "IXVINOR_LinkOrdrL"
            uField.Description = "SD-One : Ligne de document"
            ' Numeric type carries whole numbers, which suits a line number; the Quantity subtype
            ' is set alongside it.
            uField.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            uField.SubType = SAPbobsCOM.BoFldSubTypes.st_Quantity
            err = uField.Add()
            If err Then
                Fatal("Impossible de cr" & Chr(233) & "er le champ 'IXVINOR_LinkedOrderLine' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(uField)
            modif = True
        ElseIf IXVINOR_SBOClass.SBOTools.GetUDFDescription("OCLG", "IXVINOR_LinkOrdrL") <> "SD-One : Ligne de document" Then
            err = IXVINOR_SBOClass.SBOTools.RenameUDF("OCLG", "IXVINOR_LinkOrdrL", "SD-One : Ligne de document")
            If err Then
                Fatal("Impossible de renommer le champ 'IXVINOR_LinkOrdrL' de la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
            modif = True
        End If

        If Not IXVINOR_SBOClass.SBOTools.IndexExists("OCLG", "ILinkOrdrL") Then
            err = IXVINOR_SBOClass.SBOTools.CreateIndex("OCLG", "ILinkOrdrL", "IXVINOR_LinkOrdrL", False)
            If err Then
                Fatal("Impossible de cr" & Chr(233) & "er l'index 'ILinkOrdrL' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
        End If

        ' 20 characters, matching the size of IXVINOR_LinkedOrder. Chr(226) and Chr(233) put â and
        ' é into the description.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OCLG", "IXVINOR_LinkedTache") Then
            uField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            uField.TableName = "OCLG"
            uField.Name = "IXVINOR_LinkedTache"
            ' The exact same concatenation appears in the comparison and the rename below.
            ' Changing one without the others makes the field look out of date on every run.
            uField.Description = "SD-One : T" & Chr(226) & "che li" & Chr(233) & "e"
            uField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            uField.SubType = SAPbobsCOM.BoFldSubTypes.st_None
            uField.Size = 20
            err = uField.Add()
            If err Then
                Fatal("Impossible de cr" & Chr(233) & "er le champ 'IXVINOR_LinkedTache' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(uField)
            modif = True
        ElseIf IXVINOR_SBOClass.SBOTools.GetUDFDescription("OCLG", "IXVINOR_LinkedTache") <> "SD-One : T" & Chr(226) & "che li" & Chr(233) & "e" Then
            err = IXVINOR_SBOClass.SBOTools.RenameUDF("OCLG", "IXVINOR_LinkedTache", "SD-One : T" & Chr(226) & "che li" & Chr(233) & "e")
            If err Then
                Fatal("Impossible de renommer le champ 'IXVINOR_LinkedTache' de la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
            modif = True
        End If

        ' Index ILinkTache on IXVINOR_LinkedTache. As with the other indexes, an existing one is
        ' left as is and modif is not touched.
        If Not IXVINOR_SBOClass.SBOTools.IndexExists("OCLG", "ILinkTache") Then
            err = IXVINOR_SBOClass.SBOTools.CreateIndex("OCLG", "ILinkTache", "IXVINOR_LinkedTache", False)
            If err Then
                Fatal("Impossible de cr" & Chr(233) & "er l'index 'ILinkedTache' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
        End If

        ' Two-character alphanumeric field limited to the values "Y" and "N", built in the same
        ' way as the document-type list.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OCLG", "IXVINOR_Facturabl") Then
            uField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            uField.TableName = "OCLG"
            uField.Name = "IXVINOR_Facturabl"
            uField.Description = "SD-One : Facturable"
            uField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            uField.SubType = SAPbobsCOM.BoFldSubTypes.st_None
            ' Two characters hold "Y" or "N". Unlike IXVINOR_LinkedObj, no default value is set,
            ' so existing and new rows get none from this definition.
            uField.Size = 2
            ' Valid values are added only when the field is created. The existing-field branch
            ' below repairs the description but never checks or adds missing "Y"/"N" entries.
            uField.ValidValues.Value = "Y"
            uField.ValidValues.Description = "Oui"
            uField.ValidValues.Add()
            uField.ValidValues.Value = "N"
            uField.ValidValues.Description = "Non"
            uField.ValidValues.Add()
            err = uField.Add()
            If err Then
                Fatal("Impossible de cr" & Chr(233) & "er le champ 'IXVINOR_Facturabl' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(uField)
            modif = True
        ElseIf IXVINOR_SBOClass.SBOTools.GetUDFDescription("OCLG", "IXVINOR_Facturabl") <> "SD-One : Facturable" Then
            err = IXVINOR_SBOClass.SBOTools.RenameUDF("OCLG", "IXVINOR_Facturabl", "SD-One : Facturable")
            If err Then
                Fatal("Impossible de renommer le champ 'IXVINOR_Facturabl' de la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
            modif = True
        End If

        ' The index name IFacturabl is the same in the existence test and in the creation call, so
        ' the index is created at most once.
        If Not IXVINOR_SBOClass.SBOTools.IndexExists("OCLG", "IFacturabl") Then
            err = IXVINOR_SBOClass.SBOTools.CreateIndex("OCLG", "IFacturabl", "IXVINOR_Facturabl", False)
            If err Then
                Fatal("Impossible de cr" & Chr(233) & "er l'index 'IFacturabl' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
        End If

        ' Float with the Price subtype, like IXVINOR_Taux. This is the last field in the sequence.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OCLG", "IXVINOR_FactuHT") Then
            uField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            uField.TableName = "OCLG"
            uField.Name = "IXVINOR_FactuHT"
            uField.Description = "SD-One : Facturation HT"
            uField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            uField.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
            err = uField.Add()
            If err Then
                Fatal("Impossible de cr" & Chr(233) & "er le champ 'IXVINOR_FactuHT' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(uField)
            modif = True
        ElseIf IXVINOR_SBOClass.SBOTools.GetUDFDescription("OCLG", "IXVINOR_FactuHT") <> "SD-One : Facturation HT" Then
            err = IXVINOR_SBOClass.SBOTools.RenameUDF("OCLG", "IXVINOR_FactuHT", "SD-One : Facturation HT")
            If err Then
                Fatal("Impossible de renommer le champ 'IXVINOR_FactuHT' de la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
            modif = True
        End If

        ' Last step. An index on the amount field is created only if none named IFactuHT exists.
        ' Errors go to Fatal, and modif is left as earlier steps set it.
        If Not IXVINOR_SBOClass.SBOTools.IndexExists("OCLG", "IFactuHT") Then
            err = IXVINOR_SBOClass.SBOTools.CreateIndex("OCLG", "IFactuHT", "IXVINOR_FactuHT", False)
            If err Then
                Fatal("Impossible de cr" & Chr(233) & "er l'index 'IFactuHT' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
        End If
    End Sub

#End Region

End Module
