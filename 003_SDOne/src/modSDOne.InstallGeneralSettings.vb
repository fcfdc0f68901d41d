' Ensures that the user-defined settings table IXVINOR_PARAMGENERAUX and each of its columns exist
' in the company database connected through SBOcomp, creating any that are missing through the DI
' API metadata objects. The table is handled first, then each field is checked one by one, so
' running it again adds only what is still absent. Every creation is followed by a check of the DI
' API return code, with failures reported through Fatal, and by a release of the metadata COM
' object. The ByRef flag modif tells the caller whether anything was created.
Imports IXVINOR_SBOClass.SBOTools
Imports SD_One_Tools.SDOneTools
Imports SAPbobsCOM
Imports IXVINOR_ZIP
Imports SAPbouiCOM.FormModeEnum
Imports SAPbouiCOM.BoFormItemTypes
Imports SAPbouiCOM

Partial Module modSDOne

    ''' <summary>
    ''' Idempotent schema check for the settings table. modif is only ever set to True here and
    ''' never cleared, so the caller must set it to False beforehand and can then test it after
    ''' several such checks. For example, if the table and every field already exist, no block runs
    ''' and modif keeps its incoming value. If only RepScan is missing, exactly that block runs and
    ''' modif becomes True.
    ''' </summary>
    Private Sub CheckInstallParamGeneraux(ByRef modif As Boolean)
        ' Holds the DI API return code of the last Add call; 0 means success and any other value
        ' is treated as a failure.
        Dim lRetCode As Integer
        ' A single metadata variable is reused for every field block. Each block fetches a fresh
        ' object and releases it at its end, so only one field metadata object is alive at a time.
        Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD
        ' The table must exist before any field can be added to it, so this block runs before all
        ' the field checks below.
        If UDTExists("IXVINOR_PARAMGENERAUX") = False Then
            Dim oUserTablesMD As SAPbobsCOM.UserTablesMD

            ' A user table metadata object from the company connection. The DI API stores
            ' user-defined tables under the given name with an @ prefix.
            oUserTablesMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUserTablesMD.TableName = "IXVINOR_PARAMGENERAUX"
            oUserTablesMD.TableDescription = "Paramétres généraux"
            ' bott_NoObject creates a plain table that is not linked to a registered user-defined
            ' object, so rows are read and written directly rather than through an object service.
            oUserTablesMD.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            ' Add writes the table definition to the database and returns a nonzero code when the
            ' DI API refuses it.
            lRetCode = oUserTablesMD.Add
            ' On failure the DI API's last error description is appended to the message so the
            ' cause appears in what Fatal reports.
            If lRetCode <> 0 Then
                Fatal("Impossible de créer la table IXVINOR_PARAMGENERAUX : " + SBOcomp.GetLastErrorDescription)
            End If
            ' DI API metadata objects must be released before another metadata object is created;
            ' leaving this reference alive can make the later field Add calls fail. The release is
            ' done for the table object and again after every field block.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserTablesMD)
            ' Reports to the caller that the schema changed.
            modif = True
        End If
        ' Each field is checked on its own, so a database that already has an older set of columns
        ' only receives the newer ones. The DI API stores user fields with a U_ prefix, so this
        ' column appears as U_CtrVente.
        If UDFExists("IXVINOR_PARAMGENERAUX", "CtrVente") = False Then
            ' A fresh field metadata object is obtained for every block because the previous one
            ' was released.
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_PARAMGENERAUX"
            oUserFieldsMD.Name = "CtrVente"
            oUserFieldsMD.Description = "Contrôle dossier Ventes"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' Fills the first valid-value line with Y, described as Oui. It is a one-character
            ' alpha field, which matches the size set just above.
            oUserFieldsMD.ValidValues.Value = "Y"
            oUserFieldsMD.ValidValues.Description = "Oui"
            ' ValidValues.Add commits the current line and moves to a new empty one, so the next
            ' two assignments fill a second line instead of overwriting Y.
            oUserFieldsMD.ValidValues.Add()
            ' The second line, N described as Non, is kept when the field itself is added; no
            ' further ValidValues.Add is needed for the last entry. The field therefore accepts
            ' only Y and N.
            oUserFieldsMD.ValidValues.Value = "N"
            oUserFieldsMD.ValidValues.Description = "Non"
            ' A mandatory field needs a default value so that rows already in the table, and new
            ' rows where no value is supplied, get a valid entry.
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            ' The default must be one of the valid values above; here N, so the option is off
            ' unless set.
            oUserFieldsMD.DefaultValue = "N"
            ' Creates the column in the database. With valid values, the DI API shows it as a
            ' drop-down in the user interface.
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then
                Fatal("Impossible de créer le champ 'CtrVente' pour la table 'IXVINOR_PARAMGENERAUX' : " + SBOcomp.GetLastErrorDescription)
            End If
            ' Released before the next block fetches another field metadata object, for the same
            ' reason as after the table creation.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            ' Set only after a creation attempt, so a run that finds everything in place leaves
            ' the caller's flag untouched.
            modif = True
        End If
        ' Same Y/N mandatory pattern as CtrVente, default N.
        If UDFExists("IXVINOR_PARAMGENERAUX", "ManDoss") = False Then
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_PARAMGENERAUX"
            oUserFieldsMD.Name = "ManDoss"
            oUserFieldsMD.Description = "Dossier manuel par défaut"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.ValidValues.Value = "Y"
            oUserFieldsMD.ValidValues.Description = "Oui"
            oUserFieldsMD.ValidValues.Add()
            oUserFieldsMD.ValidValues.Value = "N"
            oUserFieldsMD.ValidValues.Description = "Non"
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUserFieldsMD.DefaultValue = "N"
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then
                Fatal("Impossible de créer le champ 'ManDoss' pour la table 'IXVINOR_PARAMGENERAUX' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            modif = True
        End If
        ' A free-text alpha column with no valid values and no mandatory flag, so it may be left
        ' empty. Its description says it holds the folder of Rpt files.
        If UDFExists("IXVINOR_PARAMGENERAUX", "CheminRPT") = False Then
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_PARAMGENERAUX"
            oUserFieldsMD.Name = "CheminRPT"
            oUserFieldsMD.Description = "Chemin des fichiers Rpt"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' 250 characters is the length of the path text that can be stored in this column.
            oUserFieldsMD.Size = 250
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then
                Fatal("Impossible de créer le champ 'CheminRPT' pour la table 'IXVINOR_PARAMGENERAUX' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            modif = True
        End If
        ' Another optional 250-character text column, described as the folder for scans; built the
        ' same way as CheminRPT.
        If UDFExists("IXVINOR_PARAMGENERAUX", "RepScan") = False Then
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_PARAMGENERAUX"
            oUserFieldsMD.Name = "RepScan"
            oUserFieldsMD.Description = "Répertoire des scans"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 250
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then
                Fatal("Impossible de créer le champ 'RepScan' pour la table 'IXVINOR_PARAMGENERAUX' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            modif = True
        End If
        ' Optional 10-character alpha column with no valid-value list, so any text up to that
        ' length can be stored.
        If UDFExists("IXVINOR_PARAMGENERAUX", "DefaultReg") = False Then
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_PARAMGENERAUX"
            oUserFieldsMD.Name = "DefaultReg"
            oUserFieldsMD.Description = "Regroupement des marges"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Ten characters, the same width as TimeRegr below.
            oUserFieldsMD.Size = 10
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then
                Fatal("Impossible de créer le champ 'DefaultReg' pour la table 'IXVINOR_PARAMGENERAUX' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            modif = True
        End If
        ' Same shape as DefaultReg: optional, alpha, 10 characters, no valid values.
        If UDFExists("IXVINOR_PARAMGENERAUX", "TimeRegr") = False Then
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_PARAMGENERAUX"
            oUserFieldsMD.Name = "TimeRegr"
            oUserFieldsMD.Description = "Marges des temps"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 10
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then
                Fatal("Impossible de créer le champ 'TimeRegr' pour la table 'IXVINOR_PARAMGENERAUX' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            modif = True
        End If
        ' The only mandatory numeric column in the table. Its default is given as the string "-2"
        ' because DefaultValue is a string property whatever the field type.
        If UDFExists("IXVINOR_PARAMGENERAUX", "ValoConso") = False Then
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_PARAMGENERAUX"
            oUserFieldsMD.Name = "ValoConso"
            oUserFieldsMD.Description = "Valorisation des consomations"
            ' db_Numeric stores whole numbers; EditSize, rather than Size, sets its length in the
            ' DI API.
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            ' An edit size of 5 bounds how many digits the column holds, and the default -2 fits
            ' within it.
            oUserFieldsMD.EditSize = 5
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            ' Because the field is mandatory, existing and new rows receive -2 when no value is
            ' given.
            oUserFieldsMD.DefaultValue = "-2"
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then
                Fatal("Impossible de créer le champ 'ValoConso' pour la table 'IXVINOR_PARAMGENERAUX' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            modif = True
        End If
        ' Y/N mandatory flag with default N, built like CtrVente.
        If UDFExists("IXVINOR_PARAMGENERAUX", "AchSto") = False Then
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_PARAMGENERAUX"
            oUserFieldsMD.Name = "AchSto"
            oUserFieldsMD.Description = "Conso Sur Stock"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.ValidValues.Value = "Y"
            oUserFieldsMD.ValidValues.Description = "Oui"
            oUserFieldsMD.ValidValues.Add()
            oUserFieldsMD.ValidValues.Value = "N"
            oUserFieldsMD.ValidValues.Description = "Non"
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUserFieldsMD.DefaultValue = "N"
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then
                Fatal("Impossible de créer le champ 'AchSto' pour la table 'IXVINOR_PARAMGENERAUX' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            modif = True
        End If
        ' Y/N mandatory flag with default N, built like CtrVente.
        If UDFExists("IXVINOR_PARAMGENERAUX", "Frais") = False Then
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_PARAMGENERAUX"
            oUserFieldsMD.Name = "Frais"
            oUserFieldsMD.Description = "Frais internes"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.ValidValues.Value = "Y"
            oUserFieldsMD.ValidValues.Description = "Oui"
            oUserFieldsMD.ValidValues.Add()
            oUserFieldsMD.ValidValues.Value = "N"
            oUserFieldsMD.ValidValues.Description = "Non"
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUserFieldsMD.DefaultValue = "N"
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then
                Fatal("Impossible de créer le champ 'Frais' pour la table 'IXVINOR_PARAMGENERAUX' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            modif = True
        End If
        ' Y/N mandatory flag with default N, built like CtrVente.
        If UDFExists("IXVINOR_PARAMGENERAUX", "ActClot") = False Then
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_PARAMGENERAUX"
            oUserFieldsMD.Name = "ActClot"
            oUserFieldsMD.Description = "Activités cloturées"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.ValidValues.Value = "Y"
            oUserFieldsMD.ValidValues.Description = "Oui"
            oUserFieldsMD.ValidValues.Add()
            oUserFieldsMD.ValidValues.Value = "N"
            oUserFieldsMD.ValidValues.Description = "Non"
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUserFieldsMD.DefaultValue = "N"
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then
                Fatal("Impossible de créer le champ 'ActClot' pour la table 'IXVINOR_PARAMGENERAUX' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            modif = True
        End If
        ' Y/N mandatory flag with default N, built like CtrVente.
        If UDFExists("IXVINOR_PARAMGENERAUX", "ActCour") = False Then
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_PARAMGENERAUX"
            oUserFieldsMD.Name = "ActCour"
            oUserFieldsMD.Description = "Activités en cours"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.ValidValues.Value = "Y"
            oUserFieldsMD.ValidValues.Description = "Oui"
            oUserFieldsMD.ValidValues.Add()
            oUserFieldsMD.ValidValues.Value = "N"
            oUserFieldsMD.ValidValues.Description = "Non"
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUserFieldsMD.DefaultValue = "N"
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then
                Fatal("Impossible de créer le champ 'ActCour' pour la table 'IXVINOR_PARAMGENERAUX' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            modif = True
        End If


        ' The first of four columns sharing the SpecRegr prefix: this Y/N flag, a name, a ZU text
        ' and a SQL memo. Each is still checked separately, so any subset can be missing and only
        ' that subset is created.
        If UDFExists("IXVINOR_PARAMGENERAUX", "SpecRegrActif") = False Then
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_PARAMGENERAUX"

            oUserFieldsMD.Name = "SpecRegrActif"
            oUserFieldsMD.Description = "Regroupement spécifique actif"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.ValidValues.Value = "Y"
            oUserFieldsMD.ValidValues.Description = "Oui"
            oUserFieldsMD.ValidValues.Add()
            oUserFieldsMD.ValidValues.Value = "N"
            oUserFieldsMD.ValidValues.Description = "Non"
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUserFieldsMD.DefaultValue = "N"
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then
                Fatal("Impossible de créer le champ 'SpecRegrActif' pour la table 'IXVINOR_PARAMGENERAUX' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            modif = True
        End If
        ' Optional alpha column whose length comes from the SIZENAME constant, so changing that
        ' constant only affects databases where the column does not exist yet.
        If UDFExists("IXVINOR_PARAMGENERAUX", "SpecRegrName") = False Then
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_PARAMGENERAUX"

            oUserFieldsMD.Name = "SpecRegrName"
            oUserFieldsMD.Description = "Nom regroupement spécifique"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Size is read from SIZENAME here and again for SpecRegrZU and MargeISupN, so those
            ' three columns are created with the same length.
            oUserFieldsMD.Size = SIZENAME
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then
                Fatal("Impossible de créer le champ 'SpecRegrName' pour la table 'IXVINOR_PARAMGENERAUX' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            modif = True
        End If
        ' Optional alpha column sized by SIZENAME, built like SpecRegrName.
        If UDFExists("IXVINOR_PARAMGENERAUX", "SpecRegrZU") = False Then
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_PARAMGENERAUX"

            oUserFieldsMD.Name = "SpecRegrZU"
            oUserFieldsMD.Description = "ZU regroupement spécifique"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = SIZENAME
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then
                Fatal("Impossible de créer le champ 'SpecRegrZU' pour la table 'IXVINOR_PARAMGENERAUX' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            modif = True
        End If
        ' Memo column with no Size set, since db_Memo fields are long text rather than
        ' fixed-length alpha.
        If UDFExists("IXVINOR_PARAMGENERAUX", "SpecRegrSQL") = False Then
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_PARAMGENERAUX"

            oUserFieldsMD.Name = "SpecRegrSQL"
            oUserFieldsMD.Description = "SQL regroupement spécifique"
            ' No valid values or default are set, so the column starts empty.
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then
                Fatal("Impossible de créer le champ 'SpecRegrSQL' pour la table 'IXVINOR_PARAMGENERAUX' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            modif = True
        End If


        ' Y/N mandatory flag with default N, built like CtrVente.
        If UDFExists("IXVINOR_PARAMGENERAUX", "RechercheAv") = False Then
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_PARAMGENERAUX"
            oUserFieldsMD.Name = "RechercheAv"
            oUserFieldsMD.Description = "Recherche avancée articles"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.ValidValues.Value = "Y"
            oUserFieldsMD.ValidValues.Description = "Oui"
            oUserFieldsMD.ValidValues.Add()
            oUserFieldsMD.ValidValues.Value = "N"
            oUserFieldsMD.ValidValues.Description = "Non"
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUserFieldsMD.DefaultValue = "N"
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then
                Fatal("Impossible de créer le champ 'RechercheAv' pour la table 'IXVINOR_PARAMGENERAUX' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            modif = True
        End If

        ' Optional numeric column. Unlike ValoConso, no EditSize, Mandatory flag or default is
        ' set, so the DI API defaults apply and rows may hold no value.
        If UDFExists("IXVINOR_PARAMGENERAUX", "NbNiveau") = False Then
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_PARAMGENERAUX"
            oUserFieldsMD.Name = "NbNiveau"
            oUserFieldsMD.Description = "Nb niveau de recherche"
            ' Integer type; any digit limit comes from the DI API default edit size because none
            ' is assigned.
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then
                Fatal("Impossible de créer le champ 'NbNiveau' pour la table 'IXVINOR_PARAMGENERAUX' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            modif = True
        End If
        ' Optional alpha column of 100 characters. SubType is set explicitly to st_None, meaning a
        ' plain text field with no address, phone or similar subtype.
        If UDFExists("IXVINOR_PARAMGENERAUX", "SerieModele") = False Then
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_PARAMGENERAUX"
            oUserFieldsMD.Name = "SerieModele"
            oUserFieldsMD.Description = "Série Commandes Modèles"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' st_None keeps the DI API from applying a specialised alpha subtype.
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_None
            ' 100 characters, wider than the 10-character text columns and narrower than the
            ' 250-character paths.
            oUserFieldsMD.Size = 100
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then
                Fatal("Impossible de créer le champ 'SereiModele' pour la table 'IXVINOR_PARAMGENERAUX' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            modif = True
        End If
        ' Memo column, opening the group of fields with the ASSVC prefix; SQL text stored here can
        ' exceed any alpha size.
        If UDFExists("IXVINOR_PARAMGENERAUX", "ASSVCSQL") = False Then
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_PARAMGENERAUX"
            oUserFieldsMD.Name = "ASSVCSQL"
            oUserFieldsMD.Description = "SQL params. Ass. Valid. Cde"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then
                Fatal("Impossible de créer le champ 'ASSVCSQL' pour la table 'IXVINOR_PARAMGENERAUX' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            modif = True
        End If
        ' Y/N mandatory flag with default N, built like CtrVente.
        If UDFExists("IXVINOR_PARAMGENERAUX", "ASSVC_BLKLID") = False Then
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_PARAMGENERAUX"
            oUserFieldsMD.Name = "ASSVC_BLKLID"
            oUserFieldsMD.Description = "Bloquer commande sur prospects"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.ValidValues.Value = "Y"
            oUserFieldsMD.ValidValues.Description = "Oui"
            oUserFieldsMD.ValidValues.Add()
            oUserFieldsMD.ValidValues.Value = "N"
            oUserFieldsMD.ValidValues.Description = "Non"
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUserFieldsMD.DefaultValue = "N"
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then
                Fatal("Impossible de créer le champ 'ASSVC_BLKLID' pour la table 'IXVINOR_PARAMGENERAUX' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            modif = True
        End If
        ' Y/N mandatory flag with default N, built like CtrVente.
        If UDFExists("IXVINOR_PARAMGENERAUX", "ASSVC_AUTOTYPE") = False Then
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_PARAMGENERAUX"
            oUserFieldsMD.Name = "ASSVC_AUTOTYPE"
            oUserFieldsMD.Description = "Modifier le type partenaire"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.ValidValues.Value = "Y"
            oUserFieldsMD.ValidValues.Description = "Oui"
            oUserFieldsMD.ValidValues.Add()
            oUserFieldsMD.ValidValues.Value = "N"
            oUserFieldsMD.ValidValues.Description = "Non"
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUserFieldsMD.DefaultValue = "N"
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then
                Fatal("Impossible de créer le champ 'ASSVC_AUTOTYPE' pour la table 'IXVINOR_PARAMGENERAUX' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            modif = True
        End If
        ' Y/N mandatory flag with default N, built like CtrVente.
        If UDFExists("IXVINOR_PARAMGENERAUX", "ASSVC_RECOD") = False Then
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_PARAMGENERAUX"
            oUserFieldsMD.Name = "ASSVC_RECOD"
            oUserFieldsMD.Description = "Modifier le code partenaire"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.ValidValues.Value = "Y"
            oUserFieldsMD.ValidValues.Description = "Oui"
            oUserFieldsMD.ValidValues.Add()
            oUserFieldsMD.ValidValues.Value = "N"
            oUserFieldsMD.ValidValues.Description = "Non"
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUserFieldsMD.DefaultValue = "N"
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then
                Fatal("Impossible de créer le champ 'ASSVC_RECOD' pour la table 'IXVINOR_PARAMGENERAUX' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            modif = True
        End If
        ' Memo column with no size, valid values or default, so it may stay empty.
        If UDFExists("IXVINOR_PARAMGENERAUX", "ASSVC_RECODSQL") = False Then
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_PARAMGENERAUX"
            oUserFieldsMD.Name = "ASSVC_RECODSQL"
            oUserFieldsMD.Description = "SQL recodif. client"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then
                Fatal("Impossible de créer le champ 'ASSVC_RECODSQL' pour la table 'IXVINOR_PARAMGENERAUX' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            modif = True
        End If
        ' Also a memo rather than an alpha column, so its text has no fixed length limit.
        If UDFExists("IXVINOR_PARAMGENERAUX", "ASSVC_RECODZU") = False Then
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_PARAMGENERAUX"
            oUserFieldsMD.Name = "ASSVC_RECODZU"
            oUserFieldsMD.Description = "ZUs recodif. client"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then
                Fatal("Impossible de créer le champ 'ASSVC_RECODZU' pour la table 'IXVINOR_PARAMGENERAUX' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            modif = True
        End If
        ' First of three MargeISup columns: this Y/N flag with default N, a name sized by
        ' SIZENAME, and a memo. Like the SpecRegr group, each is checked separately.
        If UDFExists("IXVINOR_PARAMGENERAUX", "MargeISupA") = False Then
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_PARAMGENERAUX"
            oUserFieldsMD.Name = "MargeISupA"
            oUserFieldsMD.Description = "Ind. Marge Sup. Actif"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.ValidValues.Value = "Y"
            oUserFieldsMD.ValidValues.Description = "Oui"
            oUserFieldsMD.ValidValues.Add()
            oUserFieldsMD.ValidValues.Value = "N"
            oUserFieldsMD.ValidValues.Description = "Non"
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUserFieldsMD.DefaultValue = "N"
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then
                Fatal("Impossible de créer le champ 'MargeISupA' pour la table 'IXVINOR_PARAMGENERAUX' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            modif = True
        End If
        ' Optional alpha column sized by SIZENAME, built like SpecRegrName.
        If UDFExists("IXVINOR_PARAMGENERAUX", "MargeISupN") = False Then
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_PARAMGENERAUX"
            oUserFieldsMD.Name = "MargeISupN"
            oUserFieldsMD.Description = "Nom Ind. Marge Sup."
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = SIZENAME
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then
                Fatal("Impossible de créer le champ 'MargeISupN' pour la table 'IXVINOR_PARAMGENERAUX' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            modif = True
        End If
        ' Last column in the check; a memo field with no default, created only when UDFExists
        ' reports it missing.
        If UDFExists("IXVINOR_PARAMGENERAUX", "MargeISupR") = False Then
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_PARAMGENERAUX"
            oUserFieldsMD.Name = "MargeISupR"
            oUserFieldsMD.Description = "Formule Ind. Marge Sup"
            ' db_Memo, so no Size is assigned; after this block the routine ends and modif holds
            ' the final result for the caller.
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then
                Fatal("Impossible de créer le champ 'MargeISupR' pour la table 'IXVINOR_PARAMGENERAUX' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            modif = True
        End If

    End Sub


End Module
