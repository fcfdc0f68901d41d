' Makes sure the SAP Business One company database has the schema the add-in relies on, with one
' routine per area: employees (OHEM), invoice headers (OINV), invoice lines (INV1), incoming
' payments (ORCT) and a user table of file attachments per dossier. Each routine checks each
' object with UDFExists, UDTExists or IndexExists and creates only what is missing, so running the
' routines again on an installed database changes nothing. For most fields a description that
' differs is rewritten through RenameUDF. Any failed DI API call goes to Fatal with the company's
' last error text. The routines share the ByRef modif flag, which they set to True on each schema
' change and never reset, so one variable can be passed through all of them to learn whether
' anything changed.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports SD_One_Tools.LanguageTools
Imports SD_One_Tools.VBTools
Imports SD_One_Tools.BOTools
Imports IXVINOR_SBOClass.SBOTools

Partial Module modSDOne


#Region "Install"
    ''' <summary>
    ''' Two OHEM fields: a price-typed hourly rate and a mandatory Y/N flag. Both use the
    ''' create-or-rename pattern, and modif is set for a creation or a rename.
    ''' </summary>
    Private Sub CheckInstallOHEM(ByRef modif As Boolean)

        Dim iRet As Integer
        Dim oUDF As SAPbobsCOM.UserFieldsMD

        '// Taux horaire
        If UDFExists("OHEM", "IXVINOR_Taux") = False Then
            ' A new UserFieldsMD object is taken from the company for each field, filled, added,
            ' then released.
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUDF.TableName = "OHEM"
            oUDF.Name = "IXVINOR_Taux"
            oUDF.Description = "SD-One : Taux horaire"
            ' db_Float with the st_Price subtype gives a decimal field that uses the database's
            ' price precision.
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUDF.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
            iRet = oUDF.Add()
            If iRet <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_Taux' pour la table 'OHEM' : " & SBOcomp.GetLastErrorDescription)
            End If
            ' The metadata object is released here, before the next field asks for its own, so at
            ' most one UserFieldsMD object is alive at a time.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        ElseIf GetUDFDescription("OHEM", "IXVINOR_Taux") <> "SD-One : Taux horaire" Then
            iRet = RenameUDF("OHEM", "IXVINOR_Taux", "SD-One : Taux horaire")
            If iRet <> 0 Then
                Fatal("Impossible de renommer le champ 'IXVINOR_Taux' de la table 'OHEM' : " & SBOcomp.GetLastErrorDescription)
            End If
            modif = True
        End If

        If UDFExists("OHEM", "IXVINOR_ForTemps") = False Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUDF.TableName = "OHEM"
            oUDF.Name = "IXVINOR_ForTemps"
            oUDF.Description = "SD-One : Saisie de temps"
            ' Size 1 is enough because the only allowed values are the one-letter codes Y and N.
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 1
            ' DI API valid values fill the current line of the collection; Add appends a new empty
            ' line, which the "N" pair then fills. Add is called between the pairs and not after
            ' the last one, so there are exactly two entries.
            oUDF.ValidValues.Value = "Y"
            oUDF.ValidValues.Description = "Oui"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "N"
            oUDF.ValidValues.Description = "Non"
            ' Because the field is mandatory, the default of "Y" is what existing and new
            ' employees get when nothing is entered.
            oUDF.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUDF.DefaultValue = "Y"
            iRet = oUDF.Add()
            If iRet <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_ForTemps' pour la table 'OHEM' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        ElseIf GetUDFDescription("OHEM", "IXVINOR_ForTemps") <> "SD-One : Saisie de temps" Then
            iRet = RenameUDF("OHEM", "IXVINOR_ForTemps", "SD-One : Saisie de temps")
            If iRet <> 0 Then
                Fatal("Impossible de renommer le champ 'IXVINOR_ForTemps' de la table 'OHEM' : " & SBOcomp.GetLastErrorDescription)
            End If
            modif = True
        End If

    End Sub

    ''' <summary>
    ''' Invoice header fields for the dossier and its type, plus an index on the dossier column.
    ''' Creating the index does not raise modif.
    ''' </summary>
    Private Sub CheckInstallOINV(ByRef modif As Boolean)
        Dim iRet As Integer
        Dim oUDF As SAPbobsCOM.UserFieldsMD

        If UDFExists("OINV", "IXVINOR_Dossier") = False Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUDF.TableName = "OINV"
            oUDF.Name = "IXVINOR_Dossier"
            oUDF.Description = "SD-One : Dossier"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' The dossier code is 8 characters wide in OINV, INV1, ORCT and the attachment table,
            ' so a code fits in each of them.
            oUDF.Size = 8
            iRet = oUDF.Add()
            If iRet <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_Dossier' pour la table 'OINV' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        ElseIf GetUDFDescription("OINV", "IXVINOR_Dossier") <> "SD-One : Dossier" Then
            iRet = RenameUDF("OINV", "IXVINOR_Dossier", "SD-One : Dossier")
            If iRet <> 0 Then
                Fatal("Impossible de renommer le champ 'IXVINOR_Dossier' de la table 'OINV' : " & SBOcomp.GetLastErrorDescription)
            End If
            modif = True
        End If

        ' The index is built on IXVINOR_Dossier, so it must come after the block that creates that
        ' field. Creating the index does not set modif.
        If IndexExists("OINV", "IDossier") = False Then
            iRet = CreateIndex("OINV", "IDossier", "IXVINOR_Dossier", False)
            If iRet <> 0 Then
                Fatal("Impossible de créer l'index 'IDossier' pour la table 'OINV' : " & SBOcomp.GetLastErrorDescription)
            End If
        End If

        If UDFExists("OINV", "IXVINOR_TypeDossier") = False Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUDF.TableName = "OINV"
            oUDF.Name = "IXVINOR_TypeDossier"
            oUDF.Description = "SD-One : Type de dossier"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 8
            iRet = oUDF.Add()
            If iRet <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_TypeDossier' pour la table 'OINV' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        ElseIf GetUDFDescription("OINV", "IXVINOR_TypeDossier") <> "SD-One : Type de dossier" Then
            iRet = RenameUDF("OINV", "IXVINOR_TypeDossier", "SD-One : Type de dossier")
            If iRet <> 0 Then
                Fatal("Impossible de renommer le champ 'IXVINOR_TypeDossier' de la table 'OINV' : " & SBOcomp.GetLastErrorDescription)
            End If
            modif = True
        End If

    End Sub

    ''' <summary>
    ''' Invoice line fields: dossier code, price bases, supplier code and name, linked activities
    ''' and linked task, plus the dossier index. This routine also holds the one-time move away from
    ''' IXVINOR_BasePrice, which happens before IXVINOR_BaseAchat is checked.
    ''' </summary>
    Private Sub CheckInstallINV1(ByRef modif As Boolean)
        Dim iRet As Integer
        Dim oUDF As SAPbobsCOM.UserFieldsMD

        If UDFExists("INV1", "IXVINOR_Dossier") = False Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUDF.TableName = "INV1"
            oUDF.Name = "IXVINOR_Dossier"
            oUDF.Description = "SD-One : Code dossier"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 8
            iRet = oUDF.Add()
            If iRet <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_Dossier' pour la table 'INV1' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        ElseIf GetUDFDescription("INV1", "IXVINOR_Dossier") <> "SD-One : Code dossier" Then
            iRet = RenameUDF("INV1", "IXVINOR_Dossier", "SD-One : Code dossier")
            If iRet <> 0 Then
                Fatal("Impossible de modifier le champ 'IXVINOR_Dossier' pour la table 'INV1' : " & SBOcomp.GetLastErrorDescription)
            End If
            modif = True
        End If

        ' The old IXVINOR_BasePrice field is removed only when both it and IXVINOR_BaseAchat exist. On a
        ' database that has only the old field, this block is skipped on the start that creates
        ' IXVINOR_BaseAchat below, and runs on the following start.
        If UDFExists("INV1", "IXVINOR_BasePrice") AndAlso UDFExists("INV1", "IXVINOR_BaseAchat") Then
            ' A plain recordset runs raw SQL, because moving values between columns is not
            ' something the metadata objects do.
            Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' In SQL the fields are named with the U_ prefix the DI API adds to user field
            ' columns, so IXVINOR_BaseAchat is read as U_IXVINOR_BaseAchat. The copy must run
            ' while the old column still exists, which is why it comes before RemoveUDF.
            rs.DoQuery("UPDATE IGE1 SET ""U_IXVINOR_BaseAchat"" = ""U_IXVINOR_BasePrice""")
            ' The recordset is released before RemoveUDF changes the table it just wrote to.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rs)
            ' Once IXVINOR_BasePrice is gone, UDFExists fails for it, so this block runs at most once
            ' per database.
            iRet = RemoveUDF("INV1", "IXVINOR_BasePrice")
            If iRet <> 0 Then
                Fatal("Impossible de supprimer le champ 'IXVINOR_BasePrice' pour la table 'INV1' : " & SBOcomp.GetLastErrorDescription)
            End If
            ' Removing a field counts as a schema change, like a creation.
            modif = True
        End If

        ' IXVINOR_BaseAchat and IXVINOR_BaseTime have no rename branch. Once created, their descriptions
        ' are left as they stand.
        If UDFExists("INV1", "IXVINOR_BaseAchat") = False Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUDF.TableName = "INV1"
            oUDF.Name = "IXVINOR_BaseAchat"
            oUDF.Description = "SD-One : Px Base Achat (DI)"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUDF.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
            iRet = oUDF.Add()
            If iRet <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_BaseAchat' pour la table 'INV1' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        End If

        If UDFExists("INV1", "IXVINOR_BaseTime") = False Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUDF.TableName = "INV1"
            oUDF.Name = "IXVINOR_BaseTime"
            oUDF.Description = "SD-One : Px Base Temps (DI)"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUDF.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
            iRet = oUDF.Add()
            If iRet <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_BaseTime' pour la table 'INV1' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        End If

        ' IXVINOR_Dossier is created at the top of this routine, so it exists by the time the
        ' index is built. Like the other indexes, this one does not set modif.
        If IndexExists("INV1", "IDossier") = False Then
            iRet = CreateIndex("INV1", "IDossier", "IXVINOR_Dossier", False)
            If iRet <> 0 Then
                Fatal("Impossible de créer l'index 'IDossier' pour la table 'INV1' : " & SBOcomp.GetLastErrorDescription)
            End If
        End If

        ' IXVINOR_Four and IXVINOR_FourName carry their own description prefix. The rename check
        ' compares against exactly this text, so the prefix must match or the field is renamed on
        ' every start.
        If UDFExists("INV1", "IXVINOR_Four") = False Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUDF.TableName = "INV1"
            oUDF.Name = "IXVINOR_Four"
            oUDF.Description = "DalvaBex : Fournisseur"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Supplier code and name are each 100 characters, a much larger size than the
            ' 8-character dossier code.
            oUDF.Size = 100
            iRet = oUDF.Add()
            If iRet <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_Four' pour la table 'INV1' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        ElseIf GetUDFDescription("INV1", "IXVINOR_Four") <> "DalvaBex : Fournisseur" Then
            iRet = RenameUDF("INV1", "IXVINOR_Four", "DalvaBex : Fournisseur")
            If iRet <> 0 Then
                Fatal("Impossible de modifier le champ 'IXVINOR_Four' pour la table 'INV1' : " & SBOcomp.GetLastErrorDescription)
            End If
            modif = True
        End If

        If UDFExists("INV1", "IXVINOR_FourName") = False Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUDF.TableName = "INV1"
            oUDF.Name = "IXVINOR_FourName"
            oUDF.Description = "DalvaBex : Nom fournisseur"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 100
            iRet = oUDF.Add()
            If iRet <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_FourName' pour la table 'INV1' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        ElseIf GetUDFDescription("INV1", "IXVINOR_FourName") <> "DalvaBex : Nom fournisseur" Then
            iRet = RenameUDF("INV1", "IXVINOR_FourName", "DalvaBex : Nom fournisseur")
            If iRet <> 0 Then
                Fatal("Impossible de modifier le champ 'IXVINOR_FourName' pour la table 'INV1' : " & SBOcomp.GetLastErrorDescription)
            End If
            modif = True
        End If

        If UDFExists("INV1", "IXVINOR_LinkAct") = False Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUDF.TableName = "INV1"
            oUDF.Name = "IXVINOR_LinkAct"
            oUDF.Description = "SD-One : Activité(s) liée(s)"
            ' A memo field is created without a Size, so the list of linked activities is not held
            ' to a fixed alphanumeric width.
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            iRet = oUDF.Add()
            If iRet <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_LinkAct' pour la table 'INV1' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        ElseIf GetUDFDescription("INV1", "IXVINOR_LinkAct") <> "SD-One : Activité(s) liée(s)" Then
            iRet = RenameUDF("INV1", "IXVINOR_LinkAct", "SD-One : Activité(s) liée(s)")
            If iRet <> 0 Then
                Fatal("Impossible de modifier le champ 'IXVINOR_LinkAct' pour la table 'INV1' : " & SBOcomp.GetLastErrorDescription)
            End If
            modif = True
        End If

        If UDFExists("INV1", "IXVINOR_TacheDossier") = False Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUDF.TableName = "INV1"
            oUDF.Name = "IXVINOR_TacheDossier"
            oUDF.Description = "SD-One : Tâche liée"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' The linked task reference gets 20 characters, unlike the 8 of the dossier code.
            oUDF.Size = 20
            iRet = oUDF.Add()
            If iRet <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_TacheDossier' pour la table 'INV1' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        ElseIf GetUDFDescription("INV1", "IXVINOR_TacheDossier") <> "SD-One : Tâche liée" Then
            iRet = RenameUDF("INV1", "IXVINOR_TacheDossier", "SD-One : Tâche liée")
            If iRet <> 0 Then
                Fatal("Impossible de modifier le champ 'IXVINOR_TacheDossier' pour la table 'INV1' : " & SBOcomp.GetLastErrorDescription)
            End If
            modif = True
        End If


    End Sub

    ''' <summary>
    ''' Incoming payments get the same dossier field as OINV, with the same description, followed by
    ''' its IDossier index; only the field's creation or rename sets modif.
    ''' </summary>
    Private Sub CheckInstallORCT(ByRef modif As Boolean)
        Dim iRet As Integer
        Dim oUDF As SAPbobsCOM.UserFieldsMD

        If UDFExists("ORCT", "IXVINOR_Dossier") = False Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUDF.TableName = "ORCT"
            oUDF.Name = "IXVINOR_Dossier"
            oUDF.Description = "SD-One : Dossier"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 8
            iRet = oUDF.Add()
            If iRet <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_Dossier' pour la table 'ORCT' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        ElseIf GetUDFDescription("ORCT", "IXVINOR_Dossier") <> "SD-One : Dossier" Then
            iRet = RenameUDF("ORCT", "IXVINOR_Dossier", "SD-One : Dossier")
            If iRet <> 0 Then
                Fatal("Impossible de modifier le champ 'IXVINOR_Dossier' pour la table 'ORCT' : " & SBOcomp.GetLastErrorDescription)
            End If
            modif = True
        End If

        ' The index check follows the field block, so on a fresh database the column it indexes
        ' was just added.
        If IndexExists("ORCT", "IDossier") = False Then
            iRet = CreateIndex("ORCT", "IDossier", "IXVINOR_Dossier", False)
            If iRet <> 0 Then
                Fatal("Impossible de créer l'index 'IDossier' pour la table 'ORCT' : " & SBOcomp.GetLastErrorDescription)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates the attachment table, then its four fields, then a two-column index on dossier and
    ''' file name. The order matters because the fields need the table and the index needs the
    ''' fields.
    ''' </summary>
    Private Sub CheckInstallDossierPJ(ByRef modif As Boolean)
        Dim iRet As Integer
        Dim oUDT As SAPbobsCOM.UserTablesMD
        Dim oUDF As SAPbobsCOM.UserFieldsMD

        ' Only missing things are created; unlike the UDFs on system tables, neither the table nor
        ' its fields are renamed when their description differs.
        If UDTExists("IXVINOR_DOSSIER_PJ") = False Then
            oUDT = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUDT.TableName = "IXVINOR_DOSSIER_PJ"
            oUDT.TableDescription = "Pièces Jointes dossier"
            ' bott_NoObject makes a plain table with no document or master data behaviour, so rows
            ' are read and written directly.
            oUDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            iRet = oUDT.Add()
            If iRet <> 0 Then
                Fatal("Impossible de créer la table IXVINOR_DOSSIER_PJ : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDT)
            modif = True
        End If

        If UDFExists("IXVINOR_DOSSIER_PJ", "Dossier") = False Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUDF.TableName = "IXVINOR_DOSSIER_PJ"
            oUDF.Name = "Dossier"
            oUDF.Description = "Dossier"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' These fields set EditSize rather than Size; the dossier column is 8 wide, the same
            ' as the dossier fields on the system tables.
            oUDF.EditSize = 8
            iRet = oUDF.Add()
            If iRet <> 0 Then
                Fatal("Impossible de créer le champ 'Dossier' pour la table 'IXVINOR_DOSSIER_PJ' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        End If

        If UDFExists("IXVINOR_DOSSIER_PJ", "FileName") = False Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUDF.TableName = "IXVINOR_DOSSIER_PJ"
            oUDF.Name = "FileName"
            oUDF.Description = "Nom du ficher"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' File names are held to 250 characters and extensions (below) to 15.
            oUDF.EditSize = 250
            iRet = oUDF.Add()
            If iRet <> 0 Then
                Fatal("Impossible de créer le champ 'FileName' pour la table 'IXVINOR_DOSSIER_PJ' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        End If

        If UDFExists("IXVINOR_DOSSIER_PJ", "FileExt") = False Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUDF.TableName = "IXVINOR_DOSSIER_PJ"
            oUDF.Name = "FileExt"
            oUDF.Description = "Extension"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.EditSize = 15
            iRet = oUDF.Add()
            If iRet <> 0 Then
                Fatal("Impossible de créer le champ 'FileExt' pour la table 'IXVINOR_DOSSIER_PJ' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        End If

        If UDFExists("IXVINOR_DOSSIER_PJ", "FileAccess") = False Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUDF.TableName = "IXVINOR_DOSSIER_PJ"
            oUDF.Name = "FileAccess"
            oUDF.Description = "Lien vers le fichier"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            ' A memo with the st_Link subtype holds the path or link to the file, so it has no
            ' fixed width.
            oUDF.SubType = SAPbobsCOM.BoFldSubTypes.st_Link
            iRet = oUDF.Add()
            If iRet <> 0 Then
                Fatal("Impossible de créer le champ 'FileAccess' pour la table 'IXVINOR_DOSSIER_PJ' : " & SBOcomp.GetLastErrorDescription)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            modif = True
        End If

        ' The existence check uses the table's name with the "@" prefix that user tables get in
        ' the database, while the create call below passes the name without it.
        If IndexExists("@IXVINOR_DOSSIER_PJ", "IXVINOR_PJKey") = False Then
            ' The column list is comma-separated, giving one index over Dossier then FileName; it
            ' is the only CreateIndex call here whose last argument is True.
            iRet = CreateIndex("IXVINOR_DOSSIER_PJ", "IXVINOR_PJKey", "Dossier,FileName", True)
            If iRet <> 0 Then
                Fatal("Impossible de créer l'index 'IXVINOR_PJKey' pour la table '@IXVINOR_DOSSIER_PJ' : " & SBOcomp.GetLastErrorDescription)
            End If
        End If
    End Sub

#End Region

End Module
