' Makes sure SAP Business One holds the user-defined fields this add-on needs on the users (OUSR),
' departments (OUDP) and item groups (OITB) tables. Each missing field is built through a DI API
' UserFieldsMD object and added. On OUSR and OITB, an existing field whose description differs is
' renamed. Each routine takes a ByRef flag and sets it to True whenever it adds or renames a
' field. It never resets the flag to False, so one variable passed through all three calls ends up
' True if any metadata changed. Every Add or rename failure goes to Fatal with the company's last
' error text.
Imports SAPbobsCOM
Imports System.Security.Cryptography
Imports SD_One.modGlobal

Partial Module modSDOne

#Region "Install"
    ''' <summary>
    ''' Only the description of an existing IXVINOR_AllDossier field is checked. Its size, valid
    ''' values and default are never compared, so changing them here has no effect on a database
    ''' where the field already exists.
    ''' </summary>
    Private Sub CheckInstallOUSR(ByRef modif As Boolean)
        Dim err As Integer

        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OUSR", "IXVINOR_AllDossier") Then
            Dim oUF As SAPbobsCOM.UserFieldsMD
            oUF = SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields)
            oUF.TableName = "OUSR"
            oUF.Name = "IXVINOR_AllDossier"
            oUF.Description = "SD-One : Accés total"
            oUF.Type = BoFieldTypes.db_Alpha
            oUF.Size = 1
            ' Setting Value and Description fills the current valid-value line, and Add() opens a
            ' fresh line for the next pair. This is why the last pair ("N") has no Add() after it,
            ' which would leave an empty line behind.
            oUF.ValidValues.Value = "Y"
            oUF.ValidValues.Description = "Oui"
            oUF.ValidValues.Add()
            oUF.ValidValues.Value = "N"
            oUF.ValidValues.Description = "Non"
            oUF.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUF.DefaultValue = "N"
            ' Add returns 0 on success. Any other code means the field was not created, and the
            ' reason is read from GetLastErrorDescription on the same company connection.
            err = oUF.Add
            If err <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_AllDossier' pour la table 'OUSR' : " & SBOcomp.GetLastErrorDescription())
            End If
            ' Releases the COM metadata object at once instead of leaving it to garbage
            ' collection.
            System.Runtime.InteropServices.Marshal.ReleaseComObject((oUF))
            modif = True
        Else
            ' The comparison is an exact string match, accents included, so any difference in
            ' spelling or case triggers a rename.
            If IXVINOR_SBOClass.SBOTools.GetUDFDescription("OUSR", "IXVINOR_AllDossier") <> "SD-One : Accés total" Then
                err = IXVINOR_SBOClass.SBOTools.RenameUDF("OUSR", "IXVINOR_AllDossier", "SD-One : Accés total")
                If err <> 0 Then
                    Fatal("Impossible de modifier le champ 'IXVINOR_AllDossier' pour la table 'OUSR' : " & SBOcomp.GetLastErrorDescription())
                End If
                modif = True
            End If
        End If


    End Sub

    ''' <summary>
    ''' Each of the three fields is checked and created independently, so a database missing only
    ''' one of them gets only that one. Fields that already exist are left untouched, with no
    ''' description check as on OUSR and OITB.
    ''' </summary>
    Private Sub CheckInstallOUDP(ByRef modif As Boolean)
        Dim err As Integer

        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OUDP", "IXVINOR_Next") Then
            Dim oUF As SAPbobsCOM.UserFieldsMD
            oUF = SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields)
            oUF.TableName = "OUDP"
            oUF.Name = "IXVINOR_Next"
            oUF.Description = "Prochain N° Dossier"
            oUF.Type = BoFieldTypes.db_Alpha
            oUF.Size = 5
            oUF.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            ' "00000" fills all five characters allowed by Size, giving a zero-padded starting
            ' value.
            oUF.DefaultValue = "00000"
            err = oUF.Add
            If err <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_Next' pour la table 'OUDP' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject((oUF))
            modif = True
        End If

        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OUDP", "IXVINOR_Cpt") Then
            Dim oUF As SAPbobsCOM.UserFieldsMD
            oUF = SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields)
            oUF.TableName = "OUDP"
            oUF.Name = "IXVINOR_Cpt"
            oUF.Description = "Compteur x dernier caractères"
            ' No Size is set because the field is numeric rather than alphanumeric.
            oUF.Type = BoFieldTypes.db_Numeric
            oUF.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            ' The default 5 equals the size of IXVINOR_Next.
            oUF.DefaultValue = 5
            err = oUF.Add
            If err <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_Cpt' pour la table 'OUDP' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject((oUF))
            modif = True
        End If

        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OUDP", "IXVINOR_DefFolder") Then
            Dim oUF As SAPbobsCOM.UserFieldsMD
            oUF = SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields)
            oUF.TableName = "OUDP"
            oUF.Name = "IXVINOR_DefFolder"
            oUF.Description = "SD-One : Onglet par défaut"
            oUF.Type = BoFieldTypes.db_Alpha
            ' Size 5 leaves room for the two-character "-1" value.
            oUF.Size = 5
            oUF.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            ' The default must be one of the valid values listed below. That is why "-1" is
            ' registered first, with an empty description.
            oUF.DefaultValue = "-1"
            oUF.ValidValues.Value = "-1"
            oUF.ValidValues.Description = ""
            oUF.ValidValues.Add()
            oUF.ValidValues.Value = "1"
            oUF.ValidValues.Description = "Généralités"
            oUF.ValidValues.Add()
            oUF.ValidValues.Value = "2"
            oUF.ValidValues.Description = "Suivi des tâches"
            oUF.ValidValues.Add()
            oUF.ValidValues.Value = "3"
            oUF.ValidValues.Description = "Documents"
            oUF.ValidValues.Add()
            oUF.ValidValues.Value = "4"
            oUF.ValidValues.Description = "Suivi des temps"
            oUF.ValidValues.Add()
            oUF.ValidValues.Value = "5"
            oUF.ValidValues.Description = "Frais Interne"
            oUF.ValidValues.Add()
            oUF.ValidValues.Value = "6"
            oUF.ValidValues.Description = "Pièces jointes"
            oUF.ValidValues.Add()
            oUF.ValidValues.Value = "7"
            oUF.ValidValues.Description = "Synthèse"
            oUF.ValidValues.Add()
            oUF.ValidValues.Value = "8"
            oUF.ValidValues.Description = "Zones utilisateurs"
            oUF.ValidValues.Add()
            ' This is the tenth value, "9", which closes the list without a trailing Add(). The
            ' field therefore accepts "-1" and "1" through "9".
            oUF.ValidValues.Value = "9"
            oUF.ValidValues.Description = "Marges"
            err = oUF.Add
            If err <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_DefFolder' pour la table 'OUDP' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject((oUF))
            modif = True
        End If

    End Sub

    ''' <summary>
    ''' Follows the same create-or-rename flow as CheckInstallOUSR, applied to the item groups
    ''' table.
    ''' </summary>
    Private Sub CheckInstallOITB(ByRef modif As Boolean)
        Dim err As Integer

        ' Same layout as IXVINOR_AllDossier on OUSR: a Y/N flag defaulting to "N", renamed when
        ' its description differs.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OITB", "IXVINOR_Temps") Then
            Dim oUF As SAPbobsCOM.UserFieldsMD
            oUF = SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields)
            oUF.TableName = "OITB"
            oUF.Name = "IXVINOR_Temps"
            oUF.Description = "SD-One : Groupe M.O."
            oUF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUF.Size = 1
            oUF.ValidValues.Value = "Y"
            oUF.ValidValues.Description = "Oui"
            oUF.ValidValues.Add()
            oUF.ValidValues.Value = "N"
            oUF.ValidValues.Description = "Non"
            oUF.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUF.DefaultValue = "N"
            err = oUF.Add
            If err <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_Temps' pour la table 'OITB' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject((oUF))
            modif = True
        Else
            ' As on OUSR, only the description is reconciled, so a field created earlier with
            ' other valid values or another default keeps them.
            If IXVINOR_SBOClass.SBOTools.GetUDFDescription("OITB", "IXVINOR_Temps") <> "SD-One : Groupe M.O." Then
                err = IXVINOR_SBOClass.SBOTools.RenameUDF("OITB", "IXVINOR_Temps", "SD-One : Groupe M.O.")
                If err <> 0 Then
                    Fatal("Impossible de modifier le champ 'IXVINOR_Temps' pour la table 'OITB' : " & SBOcomp.GetLastErrorDescription())
                End If
                modif = True
            End If
        End If


    End Sub

#End Region


End Module
