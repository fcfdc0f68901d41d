' Makes sure three user tables and their fields exist in the SAP Business One company database,
' and creates any missing piece through the DI API metadata objects on the shared connection
' SBOcomp. Each routine checks and creates its table first, then checks every field on its own, so
' a database where only some fields are missing gets completed rather than rebuilt. A nonzero
' return code from any Add is passed to Fatal together with the DI API's last error text. The
' three routines report through a ByRef flag that they only ever set to True, never to False, so a
' caller can pass one flag through all three and learn whether anything was created.
Partial Module modSDOne

    '**************************************************************************
    '*********      CONSTANTES
    '**************************************************************************

    '************************************************************************************************

    'Permet de vérifier si les éléments nécessaires sont créés dans SBO
    ' Génère une erreur fatale si ce n'est pas le cas
    Private Sub CheckInstallSDImpr(ByRef modif As Boolean)
        ' Builds the print table IXVINOR_SD_IMPR with eight fields: a menu name, report and
        ' parameter file names, a form type, an order number and three Y/N flags. ret takes each
        ' DI API return code, where 0 means success. modif is left unchanged when everything
        ' already exists, so the caller must set its starting value.
        Dim ret As Integer
        Dim oUDT As SAPbobsCOM.UserTablesMD
        Dim oUDF As SAPbobsCOM.UserFieldsMD


        ' The table is checked and created before any of its fields, because every field below
        ' names it in TableName and cannot be added to a table that does not exist yet.
        If Not IXVINOR_SBOClass.SBOTools.UDTExists("IXVINOR_SD_IMPR") Then
            oUDT = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            ' The DI API stores this table as @IXVINOR_SD_IMPR and prefixes each field with U_, so
            ' MenuName becomes U_MenuName in queries.
            oUDT.TableName = "IXVINOR_SD_IMPR"
            oUDT.TableDescription = "Impressions SD-ONE"
            ' bott_NoObject makes a plain table that is not bound to a user-defined object.
            ' Besides the fields added below, the DI API gives it only its built-in Code and Name
            ' columns.
            oUDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            ret = oUDT.Add
            If ret <> 0 Then
                modSDOne.Fatal("Impossible de créer la table IXVINOR_SD_IMPR : " + SBOcomp.GetLastErrorDescription)
            End If
            ' Each metadata object is released as soon as its Add has run. The DI API can refuse
            ' to add a new table or field while an earlier metadata object is still referenced, so
            ' the next GetBusinessObject in the sequence depends on this release.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDT)
            modif = True
        End If
        ' Every field guard works independently of the others. For example, if the table, MenuName
        ' and RptFile already exist but ParamFile does not, the first three checks are skipped,
        ' then ParamFile and any later missing field are created, and modif becomes True.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_SD_IMPR", "MenuName") Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_SD_IMPR"
            oUDF.Name = "MenuName"
            oUDF.Description = "Nom du menu"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' For this alphanumeric field the length is set through EditSize, which is 100
            ' characters.
            oUDF.EditSize = 100
            ret = oUDF.Add
            If ret <> 0 Then
                modSDOne.Fatal("Impossible de créer le champ 'MenuName' pour la table 'IXVINOR_SD_IMPR' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        End If
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_SD_IMPR", "RptFile") Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_SD_IMPR"
            oUDF.Name = "RptFile"
            oUDF.Description = "Nom du fichier rpt"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' The report file name can hold up to 250 characters. ParamFile below uses the same
            ' length.
            oUDF.Size = 250
            ret = oUDF.Add
            If ret <> 0 Then
                modSDOne.Fatal("Impossible de créer le champ 'RptFile' pour la table 'IXVINOR_SD_IMPR' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        End If
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_SD_IMPR", "ParamFile") Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_SD_IMPR"
            oUDF.Name = "ParamFile"
            oUDF.Description = "Nom du fichier param"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 250
            ret = oUDF.Add
            If ret <> 0 Then
                modSDOne.Fatal("Impossible de créer le champ 'ParamFile' pour la table 'IXVINOR_SD_IMPR' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        End If
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_SD_IMPR", "FormType") Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_SD_IMPR"
            oUDF.Name = "FormType"
            oUDF.Description = "Type de formulaire"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = H
            ret = oUDF.Add
            If ret <> 0 Then
                modSDOne.Fatal("Impossible de créer le champ 'FormType' pour la table 'IXVINOR_SD_IMPR' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        End If
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_SD_IMPR", "Active") Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_SD_IMPR"
            oUDF.Name = "Active"
            oUDF.Description = "Actif"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 1
            ' The ValidValues collection starts on one empty entry. Value and Description fill the
            ' current entry, and Add() appends a new entry and moves to it, so "N" fills the
            ' second entry. No Add() is needed after the last value.
            oUDF.ValidValues.Value = "Y"
            oUDF.ValidValues.Description = "Oui"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "N"
            oUDF.ValidValues.Description = "Non"
            ' A mandatory field gets a default value, so rows without an explicit choice read N
            ' here.
            oUDF.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUDF.DefaultValue = "N"
            ret = oUDF.Add
            If ret <> 0 Then
                modSDOne.Fatal("Impossible de créer le champ 'Active' pour la table 'IXVINOR_SD_IMPR' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        End If
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_SD_IMPR", "IsMenu") Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_SD_IMPR"
            oUDF.Name = "IsMenu"
            oUDF.Description = "IsMenu"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 1
            oUDF.ValidValues.Value = "Y"
            oUDF.ValidValues.Description = "Oui"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "N"
            oUDF.ValidValues.Description = "Non"
            oUDF.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            ' Unlike Active, which defaults to N, IsMenu defaults to Y. A row inserted without
            ' either value therefore gets IsMenu = Y and Active = N.
            oUDF.DefaultValue = "Y"
            ret = oUDF.Add
            If ret <> 0 Then
                modSDOne.Fatal("Impossible de créer le champ 'IsMenu' pour la table 'IXVINOR_SD_IMPR' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        End If
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_SD_IMPR", "Ordre") Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_SD_IMPR"
            oUDF.Name = "Ordre"
            oUDF.Description = "Ordre"
            ' No Size is set for this numeric field, so the DI API's default numeric length
            ' applies. PosX in the ZU table is declared the same way.
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            ret = oUDF.Add
            If ret <> 0 Then
                modSDOne.Fatal("Impossible de créer le champ 'Ordre' pour la table 'IXVINOR_SD_IMPR' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        End If
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_SD_IMPR", "UseActiveX") Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_SD_IMPR"
            oUDF.Name = "UseActiveX"
            oUDF.Description = "Mode de paramétrage Crystal"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 1
            oUDF.ValidValues.Value = "Y"
            oUDF.ValidValues.Description = "Oui"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "N"
            oUDF.ValidValues.Description = "Non"
            ' This field uses the same mandatory Y/N pattern as Active, with default N.
            oUDF.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUDF.DefaultValue = "N"
            ret = oUDF.Add
            If ret <> 0 Then
                modSDOne.Fatal("Impossible de créer le champ 'UseActiveX' pour la table 'IXVINOR_SD_IMPR' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        End If
    End Sub

    ''' <summary>
    ''' Builds IXVINOR_PARAMTAB with three fields, using the same table-then-fields order and the
    ''' same independent checks as the print table. modif is set to True only when something is
    ''' created.
    ''' </summary>
    Private Sub CheckInstallParamTab(ByRef modif As Boolean)
        Dim ret As Integer
        Dim oUDT As SAPbobsCOM.UserTablesMD
        Dim oUDF As SAPbobsCOM.UserFieldsMD


        If Not IXVINOR_SBOClass.SBOTools.UDTExists("IXVINOR_PARAMTAB") Then
            oUDT = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUDT.TableName = "IXVINOR_PARAMTAB"
            oUDT.TableDescription = "Tables supplémentaires SD-ONE"
            oUDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            ret = oUDT.Add
            If ret <> 0 Then
                modSDOne.Fatal("Impossible de créer la table IXVINOR_PARAMTAB : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDT)
            modif = True
        End If
        ' The DI API stores this user field as U_Name, so it stays separate from the table's
        ' built-in Name column even though both are called Name.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_PARAMTAB", "Name") Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_PARAMTAB"
            oUDF.Name = "Name"
            oUDF.Description = "Nom de la table"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = H
            ret = oUDF.Add
            If ret <> 0 Then
                modSDOne.Fatal("Impossible de créer le champ 'Name' pour la table 'IXVINOR_PARAMTAB' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        End If
        ' The display name can hold up to 250 characters.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_PARAMTAB", "DisplayName") Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_PARAMTAB"
            oUDF.Name = "DisplayName"
            oUDF.Description = "Nom du menu d'acces"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 250
            ret = oUDF.Add
            If ret <> 0 Then
                modSDOne.Fatal("Impossible de créer le champ 'DisplayName' pour la table 'IXVINOR_PARAMTAB' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        End If
        ' Visible defaults to Y, so a row inserted without this value reads Y.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_PARAMTAB", "Visible") Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_PARAMTAB"
            oUDF.Name = "Visible"
            oUDF.Description = "Visible"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 1
            oUDF.ValidValues.Value = "Y"
            oUDF.ValidValues.Description = "Oui"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "N"
            oUDF.ValidValues.Description = "Non"
            oUDF.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUDF.DefaultValue = "Y"
            ret = oUDF.Add
            If ret <> 0 Then
                modSDOne.Fatal("Impossible de créer le champ 'Visible' pour la table 'IXVINOR_PARAMTAB' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        End If
    End Sub
    ' Vérifie si les objets de la version 5.7 sont présents
    Private Sub CheckInstallDossierZU(ByRef modif As Boolean)
        ' Builds IXVINOR_DOSSIERZU with six fields: two text fields, one numeric position and
        ' three fields restricted to fixed values. It follows the same table-first order and the
        ' same one-check-per-field pattern as the two routines above, and sets modif to True only
        ' when it creates something.
        Dim ret As Integer
        Dim oUDT As SAPbobsCOM.UserTablesMD
        Dim oUDF As SAPbobsCOM.UserFieldsMD


        If Not IXVINOR_SBOClass.SBOTools.UDTExists("IXVINOR_DOSSIERZU") Then
            oUDT = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUDT.TableName = "IXVINOR_DOSSIERZU"
            oUDT.TableDescription = "Zones utilisateurs dossier"
            oUDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            ret = oUDT.Add
            If ret <> 0 Then
                modSDOne.Fatal("Impossible de créer la table IXVINOR_DOSSIERZU : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDT)
            modif = True
        End If

        'Champ ZU GENERALITE
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_DOSSIERZU", "FieldID") Then
            ' FieldID and Description take their length from H.
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_DOSSIERZU"
            oUDF.Name = "FieldID"
            oUDF.Description = "Nom ZU"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = H
            ret = oUDF.Add
            If ret <> 0 Then
                modSDOne.Fatal("Impossible de créer le champ 'FieldID' pour la table 'IXVINOR_DOSSIERZU' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        End If

        ' A user field named Description is stored as U_Description. It is a column of the table
        ' and has nothing to do with the TableDescription set above.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_DOSSIERZU", "Description") Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_DOSSIERZU"
            oUDF.Name = "Description"
            oUDF.Description = "Description ZU"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = H
            ret = oUDF.Add
            If ret <> 0 Then
                modSDOne.Fatal("Impossible de créer le champ 'Description' pour la table 'IXVINOR_DOSSIERZU' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        End If

        ' PosX is numeric with the DI API default length, like Ordre in the print table.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_DOSSIERZU", "PosX") Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_DOSSIERZU"
            oUDF.Name = "PosX"
            oUDF.Description = "Position colonne"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            ret = oUDF.Add
            If ret <> 0 Then
                modSDOne.Fatal("Impossible de créer le champ 'PosX' pour la table 'IXVINOR_DOSSIERZU' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        End If

        ' IsDisplayed and IsReadOnly both default to N, so a row inserted without these values
        ' gets N for both.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_DOSSIERZU", "IsDisplayed") Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_DOSSIERZU"
            oUDF.Name = "IsDisplayed"
            oUDF.Description = "Affichée dans le dossier"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 1
            oUDF.ValidValues.Value = "Y"
            oUDF.ValidValues.Description = "Oui"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "N"
            oUDF.ValidValues.Description = "Non"
            oUDF.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUDF.DefaultValue = "N"
            ret = oUDF.Add
            If ret <> 0 Then
                modSDOne.Fatal("Impossible de créer le champ 'IsDisplayed' pour la table 'IXVINOR_DOSSIERZU' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        End If
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_DOSSIERZU", "IsReadOnly") Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_DOSSIERZU"
            oUDF.Name = "IsReadOnly"
            oUDF.Description = "Lecture Seule"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 1
            oUDF.ValidValues.Value = "Y"
            oUDF.ValidValues.Description = "Oui"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "N"
            oUDF.ValidValues.Description = "Non"
            oUDF.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUDF.DefaultValue = "N"
            ret = oUDF.Add
            If ret <> 0 Then
                modSDOne.Fatal("Impossible de créer le champ 'IsReadOnly' pour la table 'IXVINOR_DOSSIERZU' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        End If

        ' A length of 3 is the smallest that holds both codes: "GEN" has three characters and "ZU"
        ' has two. The mandatory default is ZU, so a row without a value gets ZU.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_DOSSIERZU", "DisplayType") Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_DOSSIERZU"
            oUDF.Name = "DisplayType"
            oUDF.Description = "Onglet d'affichage"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 3
            oUDF.ValidValues.Value = "ZU"
            oUDF.ValidValues.Description = "Onglet ZU"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "GEN"
            oUDF.ValidValues.Description = "Onglet généralités"
            oUDF.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUDF.DefaultValue = "ZU"
            ret = oUDF.Add
            If ret <> 0 Then
                modSDOne.Fatal("Impossible de créer le champ 'DisplayType' pour la table 'IXVINOR_DOSSIERZU' : " + SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        End If
    End Sub

End Module
