' Sets up the add-on's data and its place in the SAP Business One client. PreParamBase does three
' things in order. It seeds the schedule user table with one row per weekday when that table is
' empty. It realigns each numbering series' next-number field in OUDP with the codes already
' stored in @IXVINOR_DOSSIER. It reports a report reset when frmParamGeneraux.ImportStandartRpt is
' set. InitMenu clears any existing menus, then builds one XML batch of menu entries, each gated
' by an authorization or existence check, and loads it in a single call. CloseMenu, DoQuit and
' DoUrgentQuit take the menus down or end the process.
Partial Module modSDOne
#Region "Variables globales"
#End Region

    Private Sub PreParamBase()
        ' Two recordsets are needed because lRecordSet walks OUDP while lRecordSet2 runs the
        ' per-row MAX query and the UPDATE; reusing lRecordSet would lose the loop's position.
        Dim lRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim lRecordSet2 As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim lUDTPH As SAPbobsCOM.UserTable
        Dim lVVPH As SAPbobsCOM.ValidValue
        Dim lNoUse, lLen As Integer
        Dim lName, lSQL As String


        '-----Paramétrages des horaires 
        If SD_One_Tools.clsParamHoraires.Count = 0 Then
            ' The seeding only runs when SD_One_Tools.clsParamHoraires.Count is 0. The same
            ' UserTable object is refilled and added once per pass.
            lUDTPH = SBOcomp.UserTables.Item("IXVINOR_ParamHoraires")
            ' There is one row per valid value of U_Jour, keyed "01" to "07" from the day
            ' abbreviation. A value outside these seven keeps the Code set on the previous pass.
            For Each lVVPH In lUDTPH.UserFields.Fields.Item("U_Jour").ValidValues
                Select Case lVVPH.Value
                    Case "Lun"
                        lUDTPH.Code = "01"
                    Case "Mar"
                        lUDTPH.Code = "02"
                    Case "Mer"
                        lUDTPH.Code = "03"
                    Case "Jeu"
                        lUDTPH.Code = "04"
                    Case "Ven"
                        lUDTPH.Code = "05"
                    Case "Sam"
                        lUDTPH.Code = "06"
                    Case "Dim"
                        lUDTPH.Code = "07"
                End Select
                lUDTPH.Name = lVVPH.Description
                lUDTPH.UserFields.Fields.Item("U_Jour").Value = lVVPH.Value

                ' Weekdays get 09:00 to 18:00, a Trajet of 1 and an Effectif of 8. Sam and Dim get
                ' zeros and no start or end time. The date part is fixed at 1900-01-01 and only
                ' carries the time of day.
                If lVVPH.Value <> "Sam" And lVVPH.Value <> "Dim" Then
                    lUDTPH.UserFields.Fields.Item("U_HeureDebut").Value = New Date(1900, 1, 1, 9, 0, 0)
                    lUDTPH.UserFields.Fields.Item("U_HeureFin").Value = New Date(1900, 1, 1, 18, 0, 0)
                    lUDTPH.UserFields.Fields.Item("U_Trajet").Value = 1
                    lUDTPH.UserFields.Fields.Item("U_Effectif").Value = 8
                    lUDTPH.UserFields.Fields.Item("U_Pause").Value = 0
                Else
                    lUDTPH.UserFields.Fields.Item("U_Trajet").Value = 0
                    lUDTPH.UserFields.Fields.Item("U_Effectif").Value = 0
                    lUDTPH.UserFields.Fields.Item("U_Pause").Value = 0
                End If

                ' Add returns non-zero on failure, and the loop stops at that point. Rows added
                ' before the failure stay in the table.
                If lUDTPH.Add <> 0 Then Throw New Exception(SBOcomp.GetLastErrorDescription)
            Next
        End If


        '-----Paramétrages de la numérotation
        lRecordSet.DoQuery("SELECT * FROM OUDP")

        ' Each OUDP row describes one numbering series. Its Name supplies the first three code
        ' characters, U_IXVINOR_Next the next five, and U_IXVINOR_Cpt how many of those five are
        ' counter digits.
        While Not lRecordSet.EoF
            lNoUse = lRecordSet.Fields.Item("U_IXVINOR_Cpt").Value
            ' Codes are 8 characters long: 3 from the name, 5 - Cpt from Next and Cpt counter
            ' digits. So the fixed prefix is 8 - Cpt long and the counter starts at position 9 -
            ' Cpt.
            lLen = 8 - lRecordSet.Fields.Item("U_IXVINOR_Cpt").Value
            ' Worked example: U_IXVINOR_Cpt = 3, Name "AB" and U_IXVINOR_Next "12007" give the
            ' prefix "AB 12" (length 5 = lLen) and a 3-digit counter. The name is padded to 3
            ' characters, and a row whose Next holds fewer than 5 - Cpt characters is skipped.
            If lRecordSet.Fields.Item("U_IXVINOR_Next").Value.ToString.Length < 5 - lNoUse Then
                lRecordSet.MoveNext()
                Continue While
            End If
            ' The same name-plus-Next expression is rebuilt for the comparison and for the UPDATE
            ' below, so a change to the padding rule must be made in all three places.
            lName = Left(lRecordSet.Fields.Item("Name").Value.ToString & "   ", 3).Substring(0, 3) & lRecordSet.Fields.Item("U_IXVINOR_Next").Value.ToString.Substring(0, 5 - lNoUse)
            lSQL = ""
            ' Both branches compute MAX(counter) + 1 over the codes that share the prefix, with
            ' COALESCE giving '0' when none exist. A new prefix therefore starts at counter 0.
            ' They differ in the string functions used and in how a numeric suffix is recognised:
            ' the first strips sign, point, space and digit characters and requires nothing to
            ' remain, while the second uses isnumeric.
            If SBOTools.IsB1HVersion Then
                lSQL = "SELECT COALESCE(MAX(CAST(SUBSTRING(""Code"", " & (lLen + 1).ToString & ", LENGTH(""Code"") - " & lLen.ToString & ") AS INTEGER) + 1), '0') " & _
                       "FROM ""@IXVINOR_DOSSIER"" " & _
                       "WHERE SUBSTRING(""Code"", 1, " & lLen.ToString & ") = '" & IXVINOR_ClassLib.Objets.StrClean(lName, False) & "' " & _
                       "AND LENGTH(LTRIM(SUBSTRING(""Code"", " & (lLen + 1).ToString & ", LENGTH(""Code"") - " & lLen.ToString & "), ' +-.0123456789')) = 0"
            Else
                ' Only quotes are doubled here, whereas the other branch passes lName through
                ' IXVINOR_ClassLib.Objets.StrClean.
                lSQL = "SELECT COALESCE(MAX(CAST(SUBSTRING(""Code"", " & (lLen + 1).ToString & ", len(Code)-" & lLen.ToString & ") as integer)+1),'0') from ""@IXVINOR_DOSSIER"" " & _
                    "where substring(Code,1," & lLen.ToString & ")='" & lName.Replace("'", "''") & "' and isnumeric(substring(Code," & (lLen + 1).ToString & ",len(Code)-" & lLen.ToString & "))=1"
            End If
            lRecordSet2.DoQuery(lSQL)
            If Not lRecordSet2.EoF Then
                ' The result is left-padded with zeros to Cpt digits. Example: Cpt = 3 and a
                ' highest existing code "AB 12007" give 8, then "008", then "AB 12008". PadLeft
                ' never shortens, so a result wider than Cpt stays whole.
                lName = lName & lRecordSet2.Fields.Item(0).Value.ToString.PadLeft(lNoUse, "0"c)
                ' Name plus the full Next is the code the series would hand out now. Example: if
                ' Next is "12007" but "AB 12007" is already taken, the computed "AB 12008" differs
                ' and the UPDATE below runs. If they match, OUDP is left unchanged.
                If lName <> Left(lRecordSet.Fields.Item("Name").Value.ToString & "   ", 3).Substring(0, 3) & lRecordSet.Fields.Item("U_IXVINOR_Next").Value.ToString Then
                    ' The counter is only moved when the code it would hand out already exists in
                    ' @IXVINOR_DOSSIER. Substring(3, 5) keeps the 5 characters after the name
                    ' part, so a counter wider than Cpt digits is cut off.
                    lRecordSet2.DoQuery("UPDATE OUDP SET ""U_IXVINOR_Next"" = '" & lName.Substring(3, 5).Replace("'", "''") & "' WHERE ""Name"" = '" & lRecordSet.Fields.Item("Name").Value.ToString.Replace("'", "''") & "' AND EXISTS(SELECT 1 FROM ""@IXVINOR_DOSSIER"" WHERE ""Code"" = '" & (Left(lRecordSet.Fields.Item("Name").Value.ToString & "   ", 3).Substring(0, 3) & lRecordSet.Fields.Item("U_IXVINOR_Next").Value.ToString).Replace("'", "''") & "')")
                End If
            End If
            ' This MoveNext is reached for every row that was not skipped, whether or not an
            ' update happened, so the loop always advances.
            lRecordSet.MoveNext()
        End While

        ' Only a message is shown here; nothing in this method restores or saves reports.
        If frmParamGeneraux.ImportStandartRpt Then
            SBOapp.MessageBox("Les paramètres standard d'impressions de SD-One ont été rétablis. Les états modifiés spécifiquement ont été sauvegardés dans le repertoire SaveReport_2_0_0_0")
        End If
    End Sub

    ''' <summary>
    ''' Removes the previous menus before building new ones, so a repeated call rebuilds the tree
    ''' instead of adding entries over existing ones. FacAchPJ1 hangs under menu 2304, outside the
    ''' main tree, so it is removed separately. The access check comes after the removal, so a user
    ''' without access ends with no menu at all.
    ''' </summary>
    Public Sub InitMenu()
        'Suppression du menu SD-One
        If SBOapp.Menus.Exists("IXVINOR_SD-One_Main") Then
            SBOapp.Menus.RemoveEx("IXVINOR_SD-One_Main")
        End If
        If SBOapp.Menus.Exists("IXVINOR_SD-One_FacAchPJ1") Then
            SBOapp.Menus.RemoveEx("IXVINOR_SD-One_FacAchPJ1")
        End If

        ' Only the value "N" denies access; any other value returned by HasAuth lets the entry
        ' through. The same rule applies to every check below.
        If SBOTools.HasAuth("IXVINOR_SD-One") = "N" Then Exit Sub

        Dim lStr As String
        Dim lUDTTY As SAPbouiCOM.MenuItem

        ' The whole tree is built as one XML string for a single LoadBatchActions call. Type 2
        ' entries are popups and Type 1 entries are items. Each parent is appended before the
        ' entries that name it in FatherUID.
        lStr = "<Application>"
        lStr &= "<Menus><action type=""add"">"
        'Menu principal
        lStr &= "  <Menu Checked=""0"" Enabled=""1"" FatherUID=""43520"" Image=""" & AppPath & "folder.bmp"" String=""Suivi des dossiers"" Type=""2"" UniqueID=""IXVINOR_SD-One_Main""></Menu>"
        '----Dossier-----
        If SBOTools.HasAuth("IXVINOR_Dossier") <> "N" Then
            lStr &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Main"" String=""Dossier"" Type=""1"" UniqueID=""IXVINOR_SD-One_Dossiers""></Menu>"
        End If
        If SBOTools.HasAuth("IXVINOR_SD-One_Outils") <> "N" Then
            lStr &= "  <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Main"" String=""Outils"" Type=""2"" UniqueID=""IXVINOR_SD-One_Outils""></Menu>"
        End If
        ' This entry also needs OPTION_PJ_ACH to appear in the upper-cased license options. It is
        ' added twice with the same label: once under Outils and once under menu 2304 at position
        ' 7.
        If SBOTools.HasAuth("IXVINOR_AssAchPJ") <> "N" AndAlso IXVINOR_SBOClass.LicenseLib.Options.ToUpper.Contains(OPTION_PJ_ACH) Then
            lStr &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Outils"" String=""Facturation d'achat avec pièces jointes"" Type=""1"" UniqueID=""IXVINOR_SD-One_FacAchPJ""></Menu>"
            lStr &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""2304"" String=""Facturation d'achat avec pièces jointes"" Type=""1"" Position=""7"" UniqueID=""IXVINOR_SD-One_FacAchPJ1""></Menu>"
        End If
        If SBOTools.HasAuth("IXVINOR_SaisieTemps") <> "N" Then
            lStr &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Outils"" String=""Saisie rapide des temps"" Type=""1"" UniqueID=""IXVINOR_SD-One_SaisieTmp""></Menu>"
        End If
        If SBOTools.HasAuth("IXVINOR_AssValidCom") <> "N" Then
            lStr &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Outils"" String=""Assistant de validation de commande"" Type=""1"" UniqueID=""IXVINOR_SD-One_AssCom""></Menu>"
        End If
        If SBOTools.HasAuth("IXVINOR_AssCreaActivite") <> "N" Then
            lStr &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Outils"" String=""Assistant de création d'activités"" Type=""1"" UniqueID=""IXVINOR_AssCreaActivite""></Menu>"
        End If
        If SBOTools.HasAuth("IXVINOR_AssFacturation") <> "N" Then
            lStr &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Outils"" String=""Assistant de facturation de prestations"" Type=""1"" UniqueID=""IXVINOR_AssFacturation""></Menu>"
        End If
        If SBOTools.HasAuth("IXVINOR_ChangAffActDoc") <> "N" Then
            lStr &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Outils"" String=""Changement d'affectation pour les activités"" Type=""1"" UniqueID=""IXVINOR_ChangAffActDoc""></Menu>"
        End If
        If SBOTools.HasAuth("IXVINOR_MajLigne") <> "N" Then
            lStr &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Outils"" String=""Mise à jour des dossiers dans les lignes de documents"" Type=""1"" UniqueID=""IXVINOR_MAJLines""></Menu>"
        End If


        '-----Paramètres----
        If SBOTools.HasAuth("IXVINOR_SD-One_Param") <> "N" Then
            lStr &= "  <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Main"" String=""Paramètres"" Type=""2"" UniqueID=""IXVINOR_SD-One_Parameter""></Menu>"
        End If
        If SBOTools.HasAuth("IXVINOR_ParamGen") <> "N" Then
            lStr &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Parameter"" String=""Paramètres généraux"" Type=""1"" UniqueID=""IXVINOR_ParamGen""></Menu>"
        End If

        If SBOTools.HasAuth("IXVINOR_SD-One_Param") <> "N" Then
            lStr &= "  <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Parameter"" String=""Dossier"" Type=""2"" UniqueID=""IXVINOR_SD-One_ParamDossiers""></Menu>"
        End If
        If SBOTools.HasAuth("IXVINOR_SD-One_Param") <> "N" Then
            lStr &= "  <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Parameter"" String=""Tâche"" Type=""2"" UniqueID=""IXVINOR_SD-One_ParamTaches""></Menu>"
        End If
        If SBOTools.HasAuth("IXVINOR_SD-One_Param") <> "N" Then
            lStr &= "  <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Parameter"" String=""Temps"" Type=""2"" UniqueID=""IXVINOR_SD-One_ParamTemps""></Menu>"
        End If
        If SBOTools.HasAuth("IXVINOR_SD-One_Param") <> "N" Then
            lStr &= "  <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Parameter"" String=""Frais"" Type=""2"" UniqueID=""IXVINOR_SD-One_ParamFrais""></Menu>"
        End If
        If SBOTools.HasAuth("IXVINOR_TacheList") <> "N" Then
            lStr &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_ParamTaches"" String=""Tâches"" Type=""1"" UniqueID=""IXVINOR_ListesTaches""></Menu>"
        End If
        If SBOTools.HasAuth("IXVINOR_LnkTache") <> "N" Then
            lStr &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_ParamTaches"" String=""Affectation des tâches par type de dossier"" Type=""1"" UniqueID=""IXVINOR_LiensTaches""></Menu>"
        End If
        ' Entries that reuse an existing client menu get the UniqueID "UDT" plus that menu's UID,
        ' and are added only when that UID is present.
        If SBOapp.Menus.Exists("3590") Then
            lStr &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_ParamTemps"" String=""Salariés"" Type=""1"" UniqueID=""UDT3590""></Menu>"
        End If
        ' Submenus of 51200 are matched by the upper-cased start of their caption rather than by
        ' UID, and each one is checked with HasAuthOnUDT. Every submenu that matches a prefix adds
        ' its own entry, so two captions sharing a prefix yield two entries.
        For Each lUDTTY In SBOapp.Menus.Item("51200").SubMenus
            If lUDTTY.String.ToUpper.StartsWith("IXVINOR_PARAMHORAIRE") AndAlso SBOTools.HasAuthOnUDT("IXVINOR_PARAMHORAIRES") <> "N" Then
                lStr &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_ParamTemps"" String=""Horaires"" Type=""1"" UniqueID=""UDT" & lUDTTY.UID & """></Menu>"
            End If
            If lUDTTY.String.ToUpper.StartsWith("IXVINOR_PARAMTEMPS") AndAlso SBOTools.HasAuthOnUDT("IXVINOR_PARAMTEMPS") <> "N" Then
                lStr &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_ParamTemps"" String=""Valorisation des temps"" Type=""1"" UniqueID=""UDT" & lUDTTY.UID & """></Menu>"
            End If
            If lUDTTY.String.ToUpper.StartsWith("IXVINOR_DOSSIERSTYPE") AndAlso SBOTools.HasAuthOnUDT("IXVINOR_DOSSIERSTYPE") <> "N" Then
                lStr &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_ParamDossiers"" String=""Type de dossier"" Type=""1"" UniqueID=""UDT" & lUDTTY.UID & """></Menu>"
            End If
            If lUDTTY.String.ToUpper.StartsWith("IXVINOR_FRAISTYPE") AndAlso SBOTools.HasAuthOnUDT("IXVINOR_FRAISTYPE") <> "N" Then
                lStr &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_ParamFrais"" String=""Type de frais"" Type=""1"" UniqueID=""UDT" & lUDTTY.UID & """></Menu>"
            End If
            If lUDTTY.String.ToUpper.StartsWith("IXVINOR_TACHESTATUS") AndAlso SBOTools.HasAuthOnUDT("IXVINOR_TACHESTATUS") <> "N" Then
                lStr &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_ParamTaches"" String=""Statut de tâche"" Type=""1"" UniqueID=""UDT" & lUDTTY.UID & """></Menu>"
            End If
            If lUDTTY.String.ToUpper.StartsWith("IXVINOR_DOSSIERSTATUS") AndAlso SBOTools.HasAuthOnUDT("IXVINOR_DOSSIERSTATUS") <> "N" Then
                lStr &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_ParamDossiers"" String=""Statut supplémentaires de dossier"" Type=""1"" UniqueID=""UDT" & lUDTTY.UID & """></Menu>"
            End If
        Next
        If SBOTools.HasAuth("IXVINOR_OptSaisie") <> "N" Then
            lStr &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_ParamTemps"" String=""Options des ZUs Activités"" Type=""1"" UniqueID=""IXVINOR_OptSaisie""></Menu>"
        End If
        If SBOapp.Menus.Exists("8457") Then
            lStr &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_ParamDossiers"" String=""Projets"" Type=""1"" UniqueID=""UDT8457""></Menu>"
        End If
        If SBOTools.HasAuth("IXVINOR_NumDossier") <> "N" Then
            lStr &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_ParamDossiers"" String=""Numérotation des dossiers"" Type=""1"" UniqueID=""IXVINOR_Numerotation""></Menu>"
        End If
        If SBOTools.HasAuth("IXVINOR_ParamZU") <> "N" Then
            lStr &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_ParamDossiers"" String=""Définition des ZU dossier"" Type=""1"" UniqueID=""IXVINOR_DefZUDossier""></Menu>"
        End If

        Try
            ' Any exception from InitSubMenuPrint is taken as a missing print runtime.
            lStr &= ClsImpressions.InitSubMenuPrint()
        Catch ex As Exception
            ' Button 1 ("Oui") starts the installer from the application folder and ends the
            ' process at once, so no menu is loaded. With "Non", the menu is built without the
            ' print entries.
            If SBOapp.MessageBox("Le runtime Crystal Report ne semble pas installé. Le module d'impression ne peut pas fonctionner. Voulez-vous installer le runtime CrystalReport?", 1, "Oui", "Non") = 1 Then
                Process.Start(My.Application.Info.DirectoryPath & "\CrystalRuntime2008.exe")
                SBOapp.MessageBox("SD-One va s'arreter. Relancer ce dernier aprés l'installation du runtime Crystal Report")
                End
            End If
        End Try
        '----Outils-----

        If SBOcomp.UserName.ToUpper = "MANAGER" Then
            ' These two tools are offered only when the company user name is MANAGER, compared
            ' case-insensitively, and no HasAuth check applies to them.
            lStr &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Outils"" String=""Ré-installer les procédures SQL"" Type=""1"" UniqueID=""IXVINOR_SD1-SQL-Install""></Menu>"
            lStr &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Outils"" String=""Ré-installer les FMS"" Type=""1"" UniqueID=""IXVINOR_SD1-FMS-Install""></Menu>"
        End If

        lStr &= "</action></Menus>"
        lStr &= "</Application>"
        ' All entries collected above are added in this one call.
        SBOapp.LoadBatchActions(lStr)
    End Sub

    ''' <summary>
    ''' Removes the main popup together with the entries below it.
    ''' </summary>
    Public Sub CloseMenu()
        'Suppression du menu SD-One
        SBOapp.Menus.RemoveEx("IXVINOR_SD-One_Main")
    End Sub

    Public Sub DoQuit()
        ' Writes a closing log entry, then End stops the process immediately, so no code after
        ' this call runs.
        SBOTools.AddLog("SD-One : Fermeture", 0)
        End
    End Sub
    ''' <summary>
    ''' Ends the process at once without writing the log entry that DoQuit writes.
    ''' </summary>
    Public Sub DoUrgentQuit(ByVal pStr As String)
        End
    End Sub
End Module
