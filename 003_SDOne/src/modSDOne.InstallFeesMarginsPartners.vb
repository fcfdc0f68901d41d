' Makes sure the SAP Business One database holds the user tables, fields and indexes that the fee,
' fee-type, margin and business-partner features rely on. Each check asks SBOTools whether an item
' exists and creates it through the DI API only if it is missing, so running the checks again is
' harmless. When a table or field is created, the ByRef flag modif is set to True; it is never
' reset, so one flag can be passed through several checks to learn whether any of them changed the
' schema. Any non-zero DI API return code is passed to Fatal along with the last error text from
' the company object.
Imports IXVINOR_ClassLib

Partial Module modSDOne

#Region "Installation"

    ''' <summary>
    ''' Vérifie l'existance des champs nécessaires au programme SDOne.
    ''' </summary>
    Public Sub CheckInstallTypeFrais(ByRef modif As Boolean)

        ' Holds the DI API return code from each Add or index call; zero means success and
        ' anything else is sent to Fatal.
        Dim ret As Integer

        ' Each block below runs only when its item is missing, so an installed database passes
        ' through without changes.
        If Not SBOTools.UDTExists("IXVINOR_FraisType") Then
            Dim uo As SAPbobsCOM.UserTablesMD
            uo = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            uo.TableName = "IXVINOR_FraisType"
            uo.TableDescription = "Type de frais"
            ' bott_NoObject gives a plain user table with the standard Code and Name columns, not
            ' bound to a user-defined object.
            uo.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            ret = uo.Add()
            If ret <> 0 Then Fatal("Impossible de créer la table IXVINOR_FraisType : " & SBOcomp.GetLastErrorDescription)
            ' The metadata object is released before the next one is requested, because the DI API
            ' does not accept a new metadata operation while an earlier metadata object is still
            ' referenced.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(uo)
            modif = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_FraisType", "Description") Then
            Dim uo As SAPbobsCOM.UserFieldsMD
            uo = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            uo.TableName = "IXVINOR_FraisType"
            uo.Name = "Description"
            uo.Description = "Description"
            uo.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' EditSize sets how many characters the alphanumeric column stores, here 250.
            uo.EditSize = 250
            ret = uo.Add()
            If ret <> 0 Then Fatal("Impossible de créer le champ 'Description' pour la table 'IXVINOR_FraisType' : " & SBOcomp.GetLastErrorDescription)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(uo)
            modif = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_FraisType", "PrixBase") Then
            Dim uo As SAPbobsCOM.UserFieldsMD
            uo = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            uo.TableName = "IXVINOR_FraisType"
            uo.Name = "PrixBase"
            uo.Description = "Prix de base"
            uo.Type = SAPbobsCOM.BoFieldTypes.db_Float
            ' A float field with the st_Price subtype is stored and shown as a price amount.
            uo.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
            ret = uo.Add()
            If ret <> 0 Then Fatal("Impossible de créer le champ 'PrixBase' pour la table 'IXVINOR_FraisType' : " & SBOcomp.GetLastErrorDescription)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(uo)
            modif = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_FraisType", "Default") Then
            Dim uo As SAPbobsCOM.UserFieldsMD
            uo = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            uo.TableName = "IXVINOR_FraisType"
            uo.Name = "Default"
            uo.Description = "Par défaut"
            uo.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            uo.Size = 1
            ' Because the field is mandatory, it is paired with a default of N below.
            uo.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            uo.ValidValues.Value = "Y"
            uo.ValidValues.Description = "Oui"
            ' ValidValues starts with one line, which takes Y. Add appends a second line, which
            ' then takes N, so the field accepts exactly Y or N.
            uo.ValidValues.Add()
            uo.ValidValues.Value = "N"
            uo.ValidValues.Description = "Non"
            uo.DefaultValue = "N"
            ret = uo.Add()
            If ret <> 0 Then Fatal("Impossible de créer le champ 'Default' pour la table 'IXVINOR_FraisType' : " & SBOcomp.GetLastErrorDescription)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(uo)
            modif = True
        End If

    End Sub

    ''' <summary>
    ''' Vérifie l'existance des champs nécessaires aux frais internes des dossiers.
    ''' </summary>
    Private Sub CheckInstallFraisInterne(ByRef modif As Boolean)

        Dim ret As Integer

        If Not SBOTools.UDTExists("IXVINOR_Frais") Then
            Dim uo As SAPbobsCOM.UserTablesMD
            uo = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            uo.TableName = "IXVINOR_Frais"
            uo.TableDescription = "Frais interne"
            uo.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            ret = uo.Add()
            If ret <> 0 Then Fatal("Impossible de créer la table IXVINOR_Frais : " & SBOcomp.GetLastErrorDescription)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(uo)
            modif = True
        End If

        ' Dossier is 8 characters wide here and in IXVINOR_Marges_Params, so the same dossier code
        ' fits in both tables.
        If Not SBOTools.UDFExists("IXVINOR_Frais", "Dossier") Then
            Dim uo As SAPbobsCOM.UserFieldsMD
            uo = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            uo.TableName = "IXVINOR_Frais"
            uo.Name = "Dossier"
            uo.Description = "Dossier"
            uo.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            uo.EditSize = 8
            ret = uo.Add()
            If ret <> 0 Then Fatal("Impossible de créer le champ 'Dossier' pour la table 'IXVINOR_Frais' : " & SBOcomp.GetLastErrorDescription)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(uo)
            modif = True
        End If

        ' IndexExists takes the database table name with its @ prefix, while CreateIndex takes the
        ' bare user-table name.
        If Not SBOTools.IndexExists("@IXVINOR_Frais", "IDossier") Then
            ret = SBOTools.CreateIndex("IXVINOR_Frais", "IDossier", "Dossier", False)
            ' Creating an index leaves modif unchanged; only table and field additions set it.
            If ret <> 0 Then Fatal("Impossible de créer l'index 'IDossier' pour la table 'IXVINOR_Frais' : " & SBOcomp.GetLastErrorDescription)
        End If

        If Not SBOTools.UDFExists("IXVINOR_Frais", "Date") Then
            Dim uo As SAPbobsCOM.UserFieldsMD
            uo = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            uo.TableName = "IXVINOR_Frais"
            uo.Name = "Date"
            uo.Description = "Date"
            uo.Type = SAPbobsCOM.BoFieldTypes.db_Date
            ret = uo.Add()
            If ret <> 0 Then Fatal("Impossible de créer le champ 'Date' pour la table 'IXVINOR_Frais' : " & SBOcomp.GetLastErrorDescription)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(uo)
            modif = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_Frais", "Type") Then
            Dim uo As SAPbobsCOM.UserFieldsMD
            uo = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            uo.TableName = "IXVINOR_Frais"
            uo.Name = "Type"
            uo.Description = "Type"
            uo.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            uo.Size = 100
            ' Values in this field are restricted to the Code of rows in IXVINOR_FraisType. That
            ' table is created by CheckInstallTypeFrais, which must run first.
            uo.LinkedTable = "IXVINOR_FraisType"
            ret = uo.Add()
            If ret <> 0 Then Fatal("Impossible de créer le champ 'Type' pour la table 'IXVINOR_Frais' : " & SBOcomp.GetLastErrorDescription)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(uo)
            modif = True
        End If

        If Not SBOTools.IndexExists("@IXVINOR_Frais", "IType") Then
            ' Indexes Type so fee rows can be looked up by fee type as well as by dossier.
            ret = SBOTools.CreateIndex("IXVINOR_Frais", "IType", "Type", False)
            If ret <> 0 Then Fatal("Impossible de créer l'index 'IType' pour la table 'IXVINOR_Frais' : " & SBOcomp.GetLastErrorDescription)
        End If

        If Not SBOTools.UDFExists("IXVINOR_Frais", "Descriptif") Then
            Dim uo As SAPbobsCOM.UserFieldsMD
            uo = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            uo.TableName = "IXVINOR_Frais"
            uo.Name = "Descriptif"
            uo.Description = "Descriptif"
            uo.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' 254 characters is the widest alphanumeric EditSize used in this file.
            uo.EditSize = 254
            ret = uo.Add()
            If ret <> 0 Then Fatal("Impossible de créer le champ 'Descriptif' pour la table 'IXVINOR_Frais' : " & SBOcomp.GetLastErrorDescription)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(uo)
            modif = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_Frais", "Prix") Then
            Dim uo As SAPbobsCOM.UserFieldsMD
            uo = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            uo.TableName = "IXVINOR_Frais"
            uo.Name = "Prix"
            uo.Description = "Prix"
            uo.Type = SAPbobsCOM.BoFieldTypes.db_Float
            ' The per-row Prix uses the same price subtype as PrixBase in IXVINOR_FraisType.
            uo.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
            ret = uo.Add()
            If ret <> 0 Then Fatal("Impossible de créer le champ 'Prix' pour la table 'IXVINOR_Frais' : " & SBOcomp.GetLastErrorDescription)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(uo)
            modif = True
        End If

    End Sub


    ''' <summary>
    ''' Vérifie l'existance des champs nécessaires à la gestion des marges par dossiers.
    ''' </summary>
    Private Sub CheckInstallMarges(ByRef modif As Boolean)

        Dim ret As Integer

        ' On supprime la table marge (inutile)
        If SBOTools.UDTExists("IXVINOR_Marges") Then
            ' IXVINOR_Marges is dropped on every run where it still exists, together with its
            ' data. This removal does not set modif.
            ret = SBOTools.RemoveUDT("IXVINOR_Marges")
            If ret <> 0 Then Fatal("Impossible de supprimer la table IXVINOR_Marges : " & SBOcomp.GetLastErrorDescription)
        End If

        ' Margin settings are kept per dossier and per document, and this table replaces the
        ' removed one.
        If Not SBOTools.UDTExists("IXVINOR_Marges_Params") Then
            Dim uo As SAPbobsCOM.UserTablesMD
            uo = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            uo.TableName = "IXVINOR_Marges_Params"
            uo.TableDescription = "Paramètres marge dossiers"
            uo.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            ret = uo.Add()
            If ret <> 0 Then Fatal("Impossible de créer la table IXVINOR_Marges_Params : " & SBOcomp.GetLastErrorDescription)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(uo)
            modif = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_Marges_Params", "Dossier") Then
            Dim uo As SAPbobsCOM.UserFieldsMD
            uo = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            uo.TableName = "IXVINOR_Marges_Params"
            uo.Name = "Dossier"
            uo.Description = "Dossier"
            uo.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            uo.EditSize = 8
            ret = uo.Add()
            If ret <> 0 Then Fatal("Impossible de créer le champ 'Dossier' pour la table 'IXVINOR_Marges_Params' : " & SBOcomp.GetLastErrorDescription)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(uo)
            modif = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_Marges_Params", "DocType") Then
            Dim uo As SAPbobsCOM.UserFieldsMD
            uo = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            uo.TableName = "IXVINOR_Marges_Params"
            uo.Name = "DocType"
            uo.Description = "Type de document"
            uo.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            ' DocType is numeric with room for up to 5 digits.
            uo.EditSize = 5
            ret = uo.Add()
            If ret <> 0 Then Fatal("Impossible de créer le champ 'DocType' pour la table 'IXVINOR_Marges_Params' : " & SBOcomp.GetLastErrorDescription)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(uo)
            modif = True
        End If


        If Not SBOTools.UDFExists("IXVINOR_Marges_Params", "DocEntry") Then
            Dim uo As SAPbobsCOM.UserFieldsMD
            uo = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            uo.TableName = "IXVINOR_Marges_Params"
            uo.Name = "DocEntry"
            uo.Description = "Numéro de document"
            uo.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            ' Ten digits is enough for any DocEntry up to 2147483647, the largest 32-bit integer.
            uo.EditSize = 10
            ret = uo.Add()
            If ret <> 0 Then Fatal("Impossible de créer le champ 'DocEntry' pour la table 'IXVINOR_Marges_Params' : " & SBOcomp.GetLastErrorDescription)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(uo)
            modif = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_Marges_Params", "Type") Then
            Dim uo As SAPbobsCOM.UserFieldsMD
            uo = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            uo.TableName = "IXVINOR_Marges_Params"
            uo.Name = "Type"
            uo.Description = "Regroupement par défaut"
            uo.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' The Type column here is limited to 10 characters, unlike the 100-character Type in
            ' IXVINOR_Frais.
            uo.EditSize = 10
            ret = uo.Add()
            If ret <> 0 Then Fatal("Impossible de créer le champ 'Type' pour la table 'IXVINOR_Marges_Params' : " & SBOcomp.GetLastErrorDescription)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(uo)
            modif = True
        End If

    End Sub

    ''' <summary>
    ''' Adds a lead-code field to OCRD, the business partner master table. On the same run that
    ''' creates the field, it also copies existing lead codes into it.
    ''' </summary>
    Private Sub CheckInstallOCRD(ByRef modif As Boolean)
        ' The field is named without the U_ prefix, but SBO stores it as column
        ' U_IXVINOR_SD1_PRPCODE. That is the name the SQL below must use.
        If Not SBOTools.UDFExists("OCRD", "IXVINOR_SD1_PRPCODE") Then
            Dim uo As SAPbobsCOM.UserFieldsMD
            Dim ret As Integer

            uo = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            uo.TableName = "OCRD"
            uo.Name = "IXVINOR_SD1_PRPCODE"
            uo.Description = "SD-One : Code prospect"
            uo.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' CardCode is 15 characters wide, so each copied code fits in this field in full.
            uo.EditSize = 15
            ret = uo.Add()
            If ret <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_SD1_PRPCODE' pour la table 'OCRD' : " & SBOcomp.GetLastErrorDescription)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(uo)
            modif = True

            ' Runs only on the pass that creates the field. It fills the field from CardCode for
            ' partners whose CardType is L (leads), so leads that already exist start with their
            ' own code. Partners added later are not touched by this statement.
            SBOTools.SQLExec("UPDATE OCRD SET U_IXVINOR_SD1_PRPCODE=CardCode where CardType = 'L'")
        End If

    End Sub

#End Region


End Module
