' Makes sure five user-defined tables exist in the SAP Business One company database, along with
' their fields and indexes, by driving the DI API metadata objects UserTablesMD and UserFieldsMD.
' Each CheckInstall routine works the same way. It asks SBOTools whether a table, field or index
' is present and creates only what is missing. A failed Add is passed to Fatal with the DI error
' text, the metadata COM object is released, and the shared ByRef flag modif is raised. Because of
' the existence checks, running the routines again on an installed database creates nothing. A
' table is created before its fields and a field before its index, and IXVINOR_DossiersType must
' exist before CheckInstallParamTemps links a field to it.
Imports System.Runtime.InteropServices

Partial Module modSDOne

#Region "Déclarations"

#End Region

#Region "CheckTablesInstall"

    ''' <summary>
    ''' Creates IXVINOR_DossiersType when it is absent and adds no user fields, so the table keeps
    ''' only the standard Code and Name columns of a no-object table. Its only link in this module
    ''' is the TypeDossier field of IXVINOR_PARAMTEMPS. modif is only ever set to True and never
    ''' cleared, so one flag can be passed through several routines in a row and still report any
    ''' change.
    ''' </summary>
    Private Sub CheckInstallDossiersType(ByRef modif As Boolean)
        Dim ret As Integer

        ' Checking first keeps the routine repeatable: on a database that already has the table,
        ' nothing is created and modif keeps its incoming value.
        If Not SBOTools.UDTExists("IXVINOR_DossiersType") Then
            Dim oUserTable As SAPbobsCOM.UserTablesMD
            oUserTable = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUserTable.TableName = "IXVINOR_DossiersType"
            oUserTable.TableDescription = "Type de Dossiers"
            ' bott_NoObject creates a plain table that is not attached to a user-defined object,
            ' with Code as its key column.
            oUserTable.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            ' Add returns 0 on success and a nonzero DI API error code otherwise. The matching
            ' text is read right away through GetLastErrorDescription, before another DI call can
            ' overwrite it.
            ret = oUserTable.Add()
            If ret <> 0 Then
                Fatal("Impossible de créer la table IXVINOR_DossiersType : " & SBOcomp.GetLastErrorDescription())
            End If
            ' The DI API will not add a new metadata object while an earlier one is still
            ' referenced. Releasing here lets later tables or fields be created in the same run.
            Marshal.ReleaseComObject(oUserTable)
            ' Set only after an Add was attempted. When the table already exists, this line is
            ' skipped and modif is left as the caller passed it.
            modif = True
        End If
    End Sub

    ''' <summary>
    ''' Ensures IXVINOR_DossierStatus and its two text fields, AuthUpdate and AuthStatus. The table
    ''' and each field are checked separately, so a database that has the table but lacks one field
    ''' gets only that field.
    ''' </summary>
    Private Sub CheckInstallDossierStatus(ByRef modif As Boolean)
        Dim ret As Integer

        If Not SBOTools.UDTExists("IXVINOR_DossierStatus") Then
            Dim oUserTable As SAPbobsCOM.UserTablesMD
            oUserTable = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUserTable.TableName = "IXVINOR_DossierStatus"
            oUserTable.TableDescription = "Statuts des dossiers"
            oUserTable.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            ret = oUserTable.Add()
            If ret <> 0 Then
                Fatal("Impossible de créer la table IXVINOR_DossierStatus : " & SBOcomp.GetLastErrorDescription())
            End If
            Marshal.ReleaseComObject(oUserTable)
            modif = True
        End If

        ' Runs even when the table was created just above, so new and older installations end up
        ' with the same columns. Tables are named here without the "@" prefix, the same form used
        ' for UserFieldsMD.TableName below.
        If Not SBOTools.UDFExists("IXVINOR_DossierStatus", "AuthUpdate") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_DossierStatus"
            oUserField.Name = "AuthUpdate"
            oUserField.Description = "MAJ doss. selon autorisation"
            ' db_Alpha with Size 100 makes a free-text field of at most 100 characters.
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 100
            ret = oUserField.Add()
            If ret <> 0 Then
                Fatal("Impossible de créer le champ 'AuthUpdate' pour la table 'IXVINOR_DossierStatus' : " & SBOcomp.GetLastErrorDescription())
            End If
            Marshal.ReleaseComObject(oUserField)
            modif = True
        End If

        ' Built exactly like AuthUpdate, with its own existence check, so either field can be
        ' added on its own.
        If Not SBOTools.UDFExists("IXVINOR_DossierStatus", "AuthStatus") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_DossierStatus"
            oUserField.Name = "AuthStatus"
            oUserField.Description = "Cgt statut selon autorisation"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 100
            ret = oUserField.Add()
            If ret <> 0 Then
                Fatal("Impossible de créer le champ 'AuthStatus' pour la table 'IXVINOR_DossierStatus' : " & SBOcomp.GetLastErrorDescription())
            End If
            Marshal.ReleaseComObject(oUserField)
            modif = True
        End If
    End Sub

    ''' <summary>
    ''' Ensures IXVINOR_TachesDossiers with an indexed TypeDossier field, an indexed IdTache field
    ''' and a numeric Ordre field. Each index is created only after its field block, because an
    ''' index can only cover a column that already exists.
    ''' </summary>
    Private Sub CheckInstallTachesDossiers(ByRef modif As Boolean)
        Dim ret As Integer

        If Not SBOTools.UDTExists("IXVINOR_TachesDossiers") Then
            Dim oUserTable As SAPbobsCOM.UserTablesMD
            oUserTable = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUserTable.TableName = "IXVINOR_TachesDossiers"
            oUserTable.TableDescription = "Taches dossiers par défaut"
            oUserTable.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            ret = oUserTable.Add()
            If ret <> 0 Then
                Fatal("Impossible de créer la table IXVINOR_TachesDossiers : " & SBOcomp.GetLastErrorDescription())
            End If
            Marshal.ReleaseComObject(oUserTable)
            modif = True
        End If

        ' Checked independently of the table block, so a table created by an earlier run without
        ' this field gets the field now.
        If Not SBOTools.UDFExists("IXVINOR_TachesDossiers", "TypeDossier") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_TachesDossiers"
            oUserField.Name = "TypeDossier"
            oUserField.Description = "Type de dossier"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.EditSize = 8
            ret = oUserField.Add()
            If ret <> 0 Then
                Fatal("Impossible de créer le champ 'TypeDossier' pour la table 'IXVINOR_TachesDossiers' : " & SBOcomp.GetLastErrorDescription())
            End If
            Marshal.ReleaseComObject(oUserField)
            modif = True
        End If
        ' IndexExists takes the stored table name, with the "@" prefix and in upper case, while
        ' CreateIndex takes the bare name used with UserFieldsMD. If the table is renamed, both
        ' forms must change together. Creating an index never sets modif, so a run that only adds
        ' indexes reports no change.
        If Not SBOTools.IndexExists("@IXVINOR_TACHESDOSSIERS", "ITypeDos") Then
            ret = SBOTools.CreateIndex("IXVINOR_TachesDossiers", "ITypeDos", "TypeDossier", False)
            If ret <> 0 Then
                Fatal("Impossible de créer l'index 'ITypeDos' pour la table 'IXVINOR_TachesDossiers' : " & SBOcomp.GetLastErrorDescription())
            End If
        End If

        ' Second 8-character text field of the table. It gets its own index below instead of
        ' sharing one with TypeDossier.
        If Not SBOTools.UDFExists("IXVINOR_TachesDossiers", "IdTache") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_TachesDossiers"
            oUserField.Name = "IdTache"
            oUserField.Description = "Tache"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.EditSize = 8
            ret = oUserField.Add()
            If ret <> 0 Then
                Fatal("Impossible de créer le champ 'IdTache' pour la table 'IXVINOR_TachesDossiers' : " & SBOcomp.GetLastErrorDescription())
            End If
            Marshal.ReleaseComObject(oUserField)
            modif = True
        End If
        ' Same name forms as the ITypeDos check above. ITache covers only IdTache.
        If Not SBOTools.IndexExists("@IXVINOR_TACHESDOSSIERS", "ITache") Then
            ret = SBOTools.CreateIndex("IXVINOR_TachesDossiers", "ITache", "IdTache", False)
            If ret <> 0 Then
                Fatal("Impossible de créer l'index 'ITache' pour la table 'IXVINOR_TachesDossiers' : " & SBOcomp.GetLastErrorDescription())
            End If
        End If

        ' Ordre is numeric with no size set, so the DI API default length applies. No index is
        ' created for it.
        If Not SBOTools.UDFExists("IXVINOR_TachesDossiers", "Ordre") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_TachesDossiers"
            oUserField.Name = "Ordre"
            oUserField.Description = "Ordre"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            ret = oUserField.Add()
            If ret <> 0 Then
                Fatal("Impossible de créer le champ 'Ordre' pour la table 'IXVINOR_TachesDossiers' : " & SBOcomp.GetLastErrorDescription())
            End If
            Marshal.ReleaseComObject(oUserField)
            modif = True
        End If
    End Sub

    ''' <summary>
    ''' Ensures IXVINOR_PARAMTEMPS with a TypeDossier field linked to IXVINOR_DossiersType and
    ''' indexed, plus three mandatory Y/N flags: Trajet, Effectif and Pause. Because of the link,
    ''' CheckInstallDossiersType must have created its table before this routine runs on a fresh
    ''' database.
    ''' </summary>
    Private Sub CheckInstallParamTemps(ByRef modif As Boolean)
        Dim ret As Integer

        If Not SBOTools.UDTExists("IXVINOR_PARAMTEMPS") Then
            Dim oUserTable As SAPbobsCOM.UserTablesMD
            oUserTable = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUserTable.TableName = "IXVINOR_PARAMTEMPS"
            oUserTable.TableDescription = "Valorisation des temps"
            oUserTable.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            ret = oUserTable.Add()
            If ret <> 0 Then
                Fatal("Impossible de créer la table IXVINOR_PARAMTEMPS : " & SBOcomp.GetLastErrorDescription())
            End If
            Marshal.ReleaseComObject(oUserTable)
            modif = True
        End If

        ' Field existence is checked even if the table already existed, so the link and the flags
        ' can be added to an older table.
        If Not SBOTools.UDFExists("IXVINOR_PARAMTEMPS", "TypeDossier") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_PARAMTEMPS"
            oUserField.Name = "TypeDossier"
            oUserField.Description = "Type Dossier"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 8
            ' LinkedTable makes the field take its values from IXVINOR_DossiersType, so that table
            ' must already exist or Add fails.
            oUserField.LinkedTable = "IXVINOR_DossiersType"
            ret = oUserField.Add()
            If ret <> 0 Then
                Fatal("Impossible de créer le champ 'TypeDossier' pour la table 'IXVINOR_PARAMTEMPS' : " & SBOcomp.GetLastErrorDescription())
            End If
            Marshal.ReleaseComObject(oUserField)
            modif = True
        End If
        ' Uses the same index name as the one on IXVINOR_TachesDossiers. That works because each
        ' index is scoped to its own table.
        If Not SBOTools.IndexExists("@IXVINOR_PARAMTEMPS", "ITypeDos") Then
            ' CreateIndex gets the bare table name, while IndexExists above gets the "@"-prefixed
            ' upper-case form.
            ret = SBOTools.CreateIndex("IXVINOR_PARAMTEMPS", "ITypeDos", "TypeDossier", False)
            If ret <> 0 Then
                Fatal("Impossible de créer l'index 'ITypeDos' pour la table 'IXVINOR_PARAMTEMPS' : " & SBOcomp.GetLastErrorDescription())
            End If
        End If

        ' Trajet is a one-character flag limited to the two codes Y and N by the valid-values list
        ' below.
        If Not SBOTools.UDFExists("IXVINOR_PARAMTEMPS", "Trajet") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_PARAMTEMPS"
            oUserField.Name = "Trajet"
            oUserField.Description = "Trajet"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 1
            ' In the DI API, ValidValues.Add stores the current Value/Description pair and moves
            ' on to a fresh entry. So Y/Oui is added explicitly, and N/Non is written into the
            ' current entry with no Add after it. The field still ends up with exactly two values.
            oUserField.ValidValues.Value = "Y"
            oUserField.ValidValues.Description = "Oui"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "N"
            oUserField.ValidValues.Description = "Non"
            ' A mandatory field needs a default value, which fills rows that give none. Here the
            ' default is Y.
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUserField.DefaultValue = "Y"
            ret = oUserField.Add()
            If ret <> 0 Then
                Fatal("Impossible de créer le champ 'Trajet' pour la table 'IXVINOR_PARAMTEMPS' : " & SBOcomp.GetLastErrorDescription())
            End If
            Marshal.ReleaseComObject(oUserField)
            modif = True
        End If

        ' Same structure as Trajet: a Y/N flag, mandatory, default Y.
        If Not SBOTools.UDFExists("IXVINOR_PARAMTEMPS", "Effectif") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_PARAMTEMPS"
            oUserField.Name = "Effectif"
            oUserField.Description = "Travail Effectif"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 1
            oUserField.ValidValues.Value = "Y"
            oUserField.ValidValues.Description = "Oui"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "N"
            oUserField.ValidValues.Description = "Non"
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUserField.DefaultValue = "Y"
            ret = oUserField.Add()
            If ret <> 0 Then
                Fatal("Impossible de créer le champ 'Effectif' pour la table 'IXVINOR_PARAMTEMPS' : " & SBOcomp.GetLastErrorDescription())
            End If
            Marshal.ReleaseComObject(oUserField)
            modif = True
        End If

        ' Same structure as the other two flags, except the default below is N.
        If Not SBOTools.UDFExists("IXVINOR_PARAMTEMPS", "Pause") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_PARAMTEMPS"
            oUserField.Name = "Pause"
            oUserField.Description = "Pause déjeuner"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 1
            oUserField.ValidValues.Value = "Y"
            oUserField.ValidValues.Description = "Oui"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "N"
            oUserField.ValidValues.Description = "Non"
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            ' N differs from the Y default of Trajet and Effectif: a row saved without a value for
            ' Pause gets N.
            oUserField.DefaultValue = "N"
            ret = oUserField.Add()
            If ret <> 0 Then
                Fatal("Impossible de créer le champ 'Pause' pour la table 'IXVINOR_PARAMTEMPS' : " & SBOcomp.GetLastErrorDescription())
            End If
            Marshal.ReleaseComObject(oUserField)
            modif = True
        End If
    End Sub

    ''' <summary>
    ''' Ensures IXVINOR_PARAMHORAIRES with a Jour code, two time-of-day fields and three decimal
    ''' quantities. The fields are checked one by one, so a partly built table is completed field by
    ''' field.
    ''' </summary>
    Private Sub CheckInstallParamHoraires(ByRef modif As Boolean)
        Dim ret As Integer

        If Not SBOTools.UDTExists("IXVINOR_PARAMHORAIRES") Then
            Dim oUserTable As SAPbobsCOM.UserTablesMD
            oUserTable = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUserTable.TableName = "IXVINOR_PARAMHORAIRES"
            oUserTable.TableDescription = "Paramétrage des horaires"
            oUserTable.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            ret = oUserTable.Add()
            If ret <> 0 Then
                Fatal("Impossible de créer la table IXVINOR_PARAMHORAIRES : " & SBOcomp.GetLastErrorDescription())
            End If
            Marshal.ReleaseComObject(oUserTable)
            modif = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_PARAMHORAIRES", "Jour") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_PARAMHORAIRES"
            oUserField.Name = "Jour"
            oUserField.Description = "Jour"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Size 3 exactly fits the three-letter day codes. A longer code would need this size
            ' raised, or the field would not accept it.
            oUserField.Size = 3
            oUserField.ValidValues.Value = "Lun"
            oUserField.ValidValues.Description = "Lundi"
            ' Each Add after the first six pairs moves on to a new entry. Dim/Dimanche is written
            ' into the last entry without an Add, which gives seven valid values in total.
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "Mar"
            oUserField.ValidValues.Description = "Mardi"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "Mer"
            oUserField.ValidValues.Description = "Mercredi"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "Jeu"
            oUserField.ValidValues.Description = "Jeudi"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "Ven"
            oUserField.ValidValues.Description = "Vendredi"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "Sam"
            oUserField.ValidValues.Description = "Samedi"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "Dim"
            oUserField.ValidValues.Description = "Dimanche"
            ' Mandatory together with a default, like the Y/N flags in IXVINOR_PARAMTEMPS. Here a
            ' row without a day gets Lun.
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUserField.DefaultValue = "Lun"
            ret = oUserField.Add()
            If ret <> 0 Then
                Fatal("Impossible de créer le champ 'Jour' pour la table 'IXVINOR_PARAMHORAIRES' : " & SBOcomp.GetLastErrorDescription())
            End If
            Marshal.ReleaseComObject(oUserField)
            modif = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_PARAMHORAIRES", "HeureDebut") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_PARAMHORAIRES"
            oUserField.Name = "HeureDebut"
            oUserField.Description = "Heure Début"
            ' db_Date with the st_Time subtype stores a time of day rather than a calendar date.
            ' Nothing here checks how HeureDebut relates to HeureFin.
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Date
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Time
            ret = oUserField.Add()
            If ret <> 0 Then
                Fatal("Impossible de créer le champ 'HeureDebut' pour la table 'IXVINOR_PARAMHORAIRES' : " & SBOcomp.GetLastErrorDescription())
            End If
            Marshal.ReleaseComObject(oUserField)
            modif = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_PARAMHORAIRES", "HeureFin") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_PARAMHORAIRES"
            oUserField.Name = "HeureFin"
            oUserField.Description = "Heure Fin"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Date
            ' Same time-of-day type as HeureDebut, so the two can be compared value by value.
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Time
            ret = oUserField.Add()
            If ret <> 0 Then
                Fatal("Impossible de créer le champ 'HeureFin' pour la table 'IXVINOR_PARAMHORAIRES' : " & SBOcomp.GetLastErrorDescription())
            End If
            Marshal.ReleaseComObject(oUserField)
            modif = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_PARAMHORAIRES", "Trajet") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_PARAMHORAIRES"
            oUserField.Name = "Trajet"
            oUserField.Description = "Trajet"
            ' In this table Trajet is a decimal quantity, while in IXVINOR_PARAMTEMPS a field of
            ' the same name is a Y/N flag. Code that reads both tables must not treat them alike.
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            ' st_Quantity makes the field a decimal that uses the quantity precision set for the
            ' company.
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Quantity
            ret = oUserField.Add()
            If ret <> 0 Then
                Fatal("Impossible de créer le champ 'Trajet' pour la table 'IXVINOR_PARAMHORAIRES' : " & SBOcomp.GetLastErrorDescription())
            End If
            Marshal.ReleaseComObject(oUserField)
            modif = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_PARAMHORAIRES", "Pause") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_PARAMHORAIRES"
            oUserField.Name = "Pause"
            oUserField.Description = "Pause"
            ' Like Trajet, Pause in this table is a decimal quantity, while the field of the same
            ' name in IXVINOR_PARAMTEMPS is a Y/N flag defaulting to N.
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Quantity
            ret = oUserField.Add()
            If ret <> 0 Then
                Fatal("Impossible de créer le champ 'Pause' pour la table 'IXVINOR_PARAMHORAIRES' : " & SBOcomp.GetLastErrorDescription())
            End If
            Marshal.ReleaseComObject(oUserField)
            modif = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_PARAMHORAIRES", "Effectif") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_PARAMHORAIRES"
            oUserField.Name = "Effectif"
            oUserField.Description = "Effectif"
            ' Effectif follows the same pattern: a decimal quantity here, but a Y/N flag
            ' defaulting to Y in IXVINOR_PARAMTEMPS.
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Quantity
            ret = oUserField.Add()
            If ret <> 0 Then
                Fatal("Impossible de créer le champ 'Effectif' pour la table 'IXVINOR_PARAMHORAIRES' : " & SBOcomp.GetLastErrorDescription())
            End If
            Marshal.ReleaseComObject(oUserField)
            modif = True
        End If
    End Sub

#End Region

End Module
