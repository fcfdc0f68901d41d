' Brings the SAP Business One metadata that SD-One needs up to the expected state when the add-on
' starts. CheckInstall checks the licence and creates missing user tables. It then writes field
' sizes into a metadata definition file and lets its manager apply that file, resizes, renames and
' merges fields, and adds a dossier field and index to each parameter table. After that it runs
' the per-area install checks and registers the permission tree. Every step that changes metadata
' ORs its result into the NeedInitDB flag; if the flag is set at the end, the method waits on a
' hidden marker form while the client refreshes. The private helpers change nothing when the
' target already matches and return True only when they act, so running the method again does no
' further work.
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_SBOClass
Imports IXVINOR_SBOClass.SBOTools
Imports SD_One_Tools
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Threading

Partial Module modSDOne

#Region "Constantes"

#End Region

#Region "Variables publiques"
#End Region

#Region "Tailes des ZUS"
#End Region

    ''' <summary>
    ''' The order of steps matters: the licence check and the IXVINOR_SBOTSQL table come before the
    ''' ZU update tool is initialised, and the Dossier table must exist before field sizes are
    ''' applied to the definition file.
    ''' </summary>
    Public Sub CheckInstall()
        Dim oB1Form As SAPbouiCOM.Form

        ' pg is the index of the current spinner frame in es, which holds 12 frames indexed 0 to
        ' 11.
        Dim pg As Integer
        Dim es(11) As String
        Dim NeedInitDB As Boolean

        ' The frames move a rotating bar (|, /, -, \) through each of three positions in turn, so
        ' the status bar mark seems to spin while it slides right.
        es(0) = "[|  ]"
        es(1) = "[/  ]"
        es(2) = "[-  ]"
        es(3) = "[\  ]"
        es(4) = "[ | ]"
        es(5) = "[ / ]"
        es(6) = "[ - ]"
        es(7) = "[ \ ]"
        es(8) = "[  |]"
        es(9) = "[  /]"
        es(10) = "[  -]"
        es(11) = "[  \]"
        pg = 0

        ' Within this method NeedInitDB is only ever set to True or ORed with a step's result. A
        ' single change anywhere therefore triggers the refresh wait at the end.
        NeedInitDB = False

        Try
            SBOapp.MetadataAutoRefresh = False

            ' This notice is shown only when IXVINOR_ArtRef is missing.
            If Not UDTExists("IXVINOR_ArtRef") Then
                SBOTools.StatusBarSetText("SD-One : Préparation à la première utilisation... Merci de bien vouloir patienter.", CType(5, SAPbouiCOM.BoMessageTime), CType(-1, SAPbouiCOM.BoStatusBarMessageType))
            End If

            'Vérification de la licence
            LicenseLib.CheckInstall(NeedInitDB)

            'Vérification de la table système de stockage SQL 
            If Not UDTExists("IXVINOR_SBOTSQL") Then
                ' A failed creation goes to Fatal with the DI API's last error text. A successful
                ' creation marks the database as needing the refresh.
                If Not InitMG2S_SBOTSQL() Then
                    Fatal("Impossible d'initialiser la table  'IXVINOR_SBOTSQL' : " & SBOcomp.GetLastErrorDescription())
                End If
                NeedInitDB = True
            End If

            '--------------------------------------------------------------------------------------------------------------
            'Initialisation de la classe clsExtensionBase 
            '--------------------------------------------------------------------------------------------------------------
            If Not UpdateZU_Tools Is Nothing Then
                If Not UpdateZU_Tools.CheckInstall(NeedInitDB) Then
                    Fatal("Erreur à l'initialisation de l'outils de mise à jour des ZU : " & UpdateZU_Tools.LastErrorDesc & "(Source : " & UpdateZU_Tools.LasrErrorSource & ")")
                End If
            End If


            ' The creation prompt appears only when IXVINOR_Dossier is missing. If the user declines,
            ' TableDos stays False and Fatal is called below.
            Dim TableDos As Boolean = UDTExists("IXVINOR_Dossier")
            If Not TableDos Then
                ' If the user answers No, nothing is created and TableDos stays False.
                If MsgBox("L'installation de SD-One necéssite la création de tables et zones utilisateur. Continuer?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    Dim pL As Integer
                    Dim oUserTablesMD As SAPbobsCOM.UserTablesMD

                    '--- Création de la table Dossier ---
                    oUserTablesMD = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables), SAPbobsCOM.UserTablesMD)
                    oUserTablesMD.TableName = "IXVINOR_Dossier"
                    oUserTablesMD.TableDescription = "Listes des dossiers"
                    oUserTablesMD.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
                    ' Add returns 0 on success. Any other value is sent to Fatal together with the
                    ' company's last error description.
                    pL = oUserTablesMD.Add

                    If pL <> 0 Then
                        Fatal("Impossible de créer la table IXVINOR_Dossier : " & SBOcomp.GetLastErrorDescription())
                    End If
                    ' The metadata COM object is released explicitly instead of being left to
                    ' garbage collection.
                    Marshal.ReleaseComObject(oUserTablesMD)

                    NeedInitDB = True
                    TableDos = True
                End If
            End If
            If Not TableDos Then
                Fatal("Table dossier absente")
            End If

            ' Runs before the SizeOf values below are read into the dictionary.
            LoadFieldSize()

            ' Maps "TABLE|Alias" keys to target sizes. The same map patches the definition file
            ' rows and later drives resizing of fields that already exist. User tables appear
            ' upper-cased without "@", while system tables such as OCLG keep their own name.
            Dim TailleChampsUDF As New System.Collections.Generic.Dictionary(Of String, Integer)
            'IXVINOR_Dossier
            TailleChampsUDF.Add("IXVINOR_DOSSIER|CardCode", SizeOfCardCode)
            ' Status is two characters wider than a code: if SizeOfCodeTU were 20, Status would be
            ' set to 22.
            TailleChampsUDF.Add("IXVINOR_DOSSIER|Status", SizeOfCodeTU + 2)
            TailleChampsUDF.Add("IXVINOR_DOSSIER|CodeProjet", SizeOfProject)
            TailleChampsUDF.Add("IXVINOR_DOSSIER|CodeAdresse", SizeOfAdresse)
            TailleChampsUDF.Add("IXVINOR_DOSSIER|TypeDossier", SizeOfCodeTU)
            TailleChampsUDF.Add("IXVINOR_DOSSIER|Contact", SizeOfContacts)
            TailleChampsUDF.Add("IXVINOR_DOSSIER_PJ|Dossier", SizeOfCodeTU)
            TailleChampsUDF.Add("IXVINOR_FRAIS|Dossier", SizeOfCodeTU)
            TailleChampsUDF.Add("IXVINOR_MARGES_PARAMS|Dossier", SizeOfCodeTU)
            TailleChampsUDF.Add("IXVINOR_SUIVITACHE|Dossier", SizeOfCodeTU)
            TailleChampsUDF.Add("IXVINOR_SUIVITACHE|CardCode", SizeOfCardCode)
            TailleChampsUDF.Add("IXVINOR_SUIVITACHE|Contact", SizeOfContacts)
            TailleChampsUDF.Add("IXVINOR_TACHE|TacheSup", SizeOfCodeTU)
            TailleChampsUDF.Add("IXVINOR_TACHE|Partenaire", SizeOfCardCode)
            TailleChampsUDF.Add("IXVINOR_TACHESDOSSIERS|TypeDossier", SizeOfCodeTU)
            TailleChampsUDF.Add("IXVINOR_TACHESDOSSIERS|IdTache", SizeOfCodeTU)
            TailleChampsUDF.Add("OCLG|IXVINOR_Dossier", SizeOfCodeTU)
            TailleChampsUDF.Add("OCRD|IXVINOR_SD1_PRPCODE", SizeOfCardCode)
            TailleChampsUDF.Add("OQUT|IXVINOR_Dossier", SizeOfCodeTU)
            TailleChampsUDF.Add("OQUT|IXVINOR_TypeDossier", SizeOfCodeTU)
            TailleChampsUDF.Add("ORCT|IXVINOR_Dossier", SizeOfCodeTU)
            TailleChampsUDF.Add("QUT1|IXVINOR_Dossier", SizeOfCodeTU)
            TailleChampsUDF.Add("QUT1|IXVINOR_TacheDossier", SizeOfCodeTU)

            Dim NewFMSCreate As New IXVINOR_SBOClass.SBOTools.DI.UserMetaDataDefinitionsManager
            ' Loads the field and table definitions from SD-One.o1umd in the application startup
            ' folder. Its CUFD table holds one row per user field definition.
            NewFMSCreate.LoadDefs(System.Windows.Forms.Application.StartupPath & "\SD-One.o1umd")

            ' Counts the dictionary keys that found a row, so the check after the loop can detect
            ' entries that no longer match the file.
            Dim NbZUFound As Integer = 0
            For Each ligne As DataRow In NewFMSCreate.ds.Tables("CUFD").Rows
                ' The key is built from the upper-cased table name without "@", plus "|", plus the
                ' alias in its original case. For example, "@IXVINOR_Dossier" and "CardCode" give
                ' "IXVINOR_DOSSIER|CardCode". The dictionary compares keys case-sensitively, so its
                ' entries must follow this exact casing.
                Dim PK As String = ligne.Item("TableID").ToString.ToUpper.Replace("@", "") + "|" + ligne.Item("AliasID")
                ' A matching row gets the same value for both its stored size and its edit size.
                If TailleChampsUDF.ContainsKey(PK) Then
                    ligne.Item("SizeID") = TailleChampsUDF(PK)
                    ligne.Item("EditSize") = TailleChampsUDF(PK)
                    NbZUFound += 1
                End If
            Next
            ' A key with no matching CUFD row leaves the count below Count and raises the
            ' exception. The exception is caught below, so every later step, including
            ' permissions, is skipped.
            If NbZUFound <> TailleChampsUDF.Count Then
                Throw New Exception("Attention, collection de la taille des ZU non valide (Dev)")
            Else
                ' The definitions are applied only when the manager finds differences and the user
                ' confirms. Declining leaves NeedInitDB as it was.
                If NewFMSCreate.SearchWhatToDo() Then
                    If NewFMSCreate.GetUserConfirmation(True) Then
                        NewFMSCreate.DoWhatToDo(True, True, Nothing, Nothing)
                        NeedInitDB = True
                    End If
                End If
            End If

            '----------------------------------------------------------------------------------------------------------
            'Redimentionnement des ZU 
            '----------------------------------------------------------------------------------------------------------
            For Each kvp As String In TailleChampsUDF.Keys
                ' Each key is split at its first "|". For example, "QUT1|IXVINOR_TacheDossier"
                ' gives table QUT1 and field IXVINOR_TacheDossier.
                Dim TableName As String = kvp.Substring(0, kvp.IndexOf("|"))
                Dim UDFName As String = kvp.Substring(kvp.IndexOf("|") + 1)
                Dim Size As Integer = TailleChampsUDF(kvp)

                ' Or rather than OrElse makes sure ResizeUDF is still called once NeedInitDB is
                ' already True; with OrElse, later fields would be skipped.
                NeedInitDB = NeedInitDB Or ResizeUDF(TableName, UDFName, Size)
            Next

            clsSuiviTache.InitLineNumAfterCreateField()
            ' Each call in this block returns True only when it actually changed something. The
            ' non-short-circuit Or makes every one of them run on every pass.
            NeedInitDB = NeedInitDB Or ResizeUDF("IXVINOR_DOSSIER", "Libelle", 200)
            ' The IXVINOR_Marges table is dropped if it is still present; on later runs this
            ' returns False.
            NeedInitDB = NeedInitDB Or RemoveUDT("IXVINOR_Marges")
            NeedInitDB = NeedInitDB Or RenameUDF("OCLG", "IXVINOR_Taux", "SD-One : Taux horaire")
            NeedInitDB = NeedInitDB Or RenameUDF("OCLG", "IXVINOR_Dossier", "SD-One : Dossier")
            NeedInitDB = NeedInitDB Or RenameUDF("OCLG", "IXVINOR_Trajet", "SD-One : Trajet (H)")
            NeedInitDB = NeedInitDB Or RenameUDF("OCLG", "IXVINOR_Effectif", "SD-One : Travail effectif (H)")
            NeedInitDB = NeedInitDB Or RenameUDF("OCLG", "IXVINOR_Pause", "SD-One : Pause déjeuner (H)")
            NeedInitDB = NeedInitDB Or RenameUDF("OCLG", "IXVINOR_LinkedOrder", "SD-One : Document lié")
            ' This adds "-" only while IXVINOR_LinkedObj still has exactly two valid values.
            NeedInitDB = NeedInitDB Or AddValidValueInUDF("OCLG", "IXVINOR_LinkedObj", "-", "Aucun", 2, True)
            ' The rename runs after the valid value is added, so both changes are made on the same
            ' pass.
            NeedInitDB = NeedInitDB Or RenameUDF("OCLG", "IXVINOR_LinkedObj", "SD-One : Type de document")
            NeedInitDB = NeedInitDB Or RenameUDF("OCLG", "IXVINOR_LinkOrdrL", "SD-One : Ligne de document")
            NeedInitDB = NeedInitDB Or RenameUDF("OCLG", "IXVINOR_LinkedTache", "SD-One : Tâche liée")
            NeedInitDB = NeedInitDB Or RenameUDF("OCLG", "IXVINOR_Facturabl", "SD-One : Facturable")
            NeedInitDB = NeedInitDB Or RenameUDF("OCLG", "IXVINOR_FactuHT", "SD-One : Facturation HT")
            ' The target is 60 characters; ResizeUDF only enlarges, so a wider Description field
            ' is left as it is.
            NeedInitDB = NeedInitDB Or ResizeUDF("IXVINOR_TACHE", "Description", 60)
            NeedInitDB = NeedInitDB Or RenameUDF("OHEM", "IXVINOR_Taux", "SD-One : Taux horaire")
            NeedInitDB = NeedInitDB Or RenameUDF("OHEM", "IXVINOR_ForTemps", "SD-One : Saisie de temps")
            NeedInitDB = NeedInitDB Or RenameUDF("OINV", "IXVINOR_Dossier", "SD-One : Dossier")
            NeedInitDB = NeedInitDB Or RenameUDF("OINV", "IXVINOR_TypeDossier", "SD-One : Type de dossier")
            NeedInitDB = NeedInitDB Or RenameUDF("INV1", "IXVINOR_Dossier", "SD-One : Code dossier")
            ' This moves IXVINOR_BasePrice values into IXVINOR_BaseAchat in IGE1, then drops
            ' IXVINOR_BasePrice from INV1.
            NeedInitDB = NeedInitDB Or FusionUDFs("INV1", "IXVINOR_BasePrice", "IXVINOR_BaseAchat", "IGE1")
            NeedInitDB = NeedInitDB Or RenameUDF("INV1", "IXVINOR_Four", "DalvaBex : Fournisseur")
            NeedInitDB = NeedInitDB Or RenameUDF("INV1", "IXVINOR_FourName", "DalvaBex : Nom fournisseur")
            NeedInitDB = NeedInitDB Or RenameUDF("INV1", "IXVINOR_LinkAct", "SD-One : Activité(s) liée(s)")
            NeedInitDB = NeedInitDB Or RenameUDF("INV1", "IXVINOR_TacheDossier", "SD-One : Tâche liée")
            NeedInitDB = NeedInitDB Or RenameUDF("ORCT", "IXVINOR_Dossier", "SD-One : Dossier")
            NeedInitDB = NeedInitDB Or RenameUDF("OUSR", "IXVINOR_AllDossier", "SD-One : Accés total")
            NeedInitDB = NeedInitDB Or RenameUDF("OITB", "IXVINOR_Temps", "SD-One : Groupe M.O.")

            ' Only the tables in clsParamTab.TablesName that already exist get the IXVINOR_Dossier
            ' field and the IDossier index.
            For Each TableTrace As String In clsParamTab.TablesName
                If UDTExists(TableTrace) Then
                    Dim pL As Integer
                    If Not UDFExists("@" & TableTrace, "IXVINOR_Dossier") Then
                        Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD

                        oUserFieldsMD = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
                        oUserFieldsMD.TableName = TableTrace
                        oUserFieldsMD.Name = "IXVINOR_Dossier"
                        oUserFieldsMD.Description = "Dossier"
                        oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                        ' The size matches the other dossier code fields listed in the size
                        ' dictionary.
                        oUserFieldsMD.Size = SizeOfCodeTU
                        pL = oUserFieldsMD.Add
                        If pL <> 0 Then
                            Fatal("Impossible de créer le champ 'IXVINOR_Dossier' pour la table '" & TableTrace & "' : " & SBOcomp.GetLastErrorDescription())
                        End If
                        Marshal.ReleaseComObject(oUserFieldsMD)

                        NeedInitDB = True
                    End If

                    ' The index is on IXVINOR_Dossier, so it must be created after the field above.
                    ' Creating it does not set NeedInitDB.
                    If Not IndexExists("@" & TableTrace, "IDossier") Then
                        ' A non-zero return code is treated as failure and sent to Fatal with the
                        ' DI API's last error text.
                        pL = SBOTools.CreateIndex(TableTrace, "IDossier", "IXVINOR_Dossier", False)
                        If pL <> 0 Then
                            Fatal("Impossible de créer l'index 'IDossier' pour la table '" & TableTrace & "' : " & SBOcomp.GetLastErrorDescription())
                        End If
                    End If
                    ' This also runs right after creation. If the field was just created at
                    ' SizeOfCodeTU, its size equals the target and nothing changes.
                    NeedInitDB = NeedInitDB Or ResizeUDF("@" & TableTrace, "IXVINOR_Dossier", SizeOfCodeTU)
                End If
            Next

            ' The per-area checks run in this fixed sequence after the shared tables, fields and
            ' indexes above are in place. Each check receives the current NeedInitDB value.
            CheckInstallDossier(NeedInitDB)
            CheckInstallTypeFrais(NeedInitDB)
            CheckInstallFraisInterne(NeedInitDB)
            CheckInstallMarges(NeedInitDB)
            CheckInstallOCRD(NeedInitDB)
            CheckInstallOCLG(NeedInitDB)
            CheckInstallTaches(NeedInitDB)
            CheckInstallTacheStatus(NeedInitDB)
            CheckInstallSuiviTaches(NeedInitDB)
            CheckInstallOHEM(NeedInitDB)
            CheckInstallOINV(NeedInitDB)
            CheckInstallINV1(NeedInitDB)
            CheckInstallORCT(NeedInitDB)
            CheckInstallDossierPJ(NeedInitDB)
            CheckInstallDossiersType(NeedInitDB)
            CheckInstallDossierStatus(NeedInitDB)
            CheckInstallTachesDossiers(NeedInitDB)
            CheckInstallParamTemps(NeedInitDB)
            CheckInstallParamHoraires(NeedInitDB)
            CheckInstallOUSR(NeedInitDB)
            CheckInstallOUDP(NeedInitDB)
            CheckInstallOITB(NeedInitDB)
            CheckInstallParamGeneraux(NeedInitDB)
            CheckInstallSDImpr(NeedInitDB)
            CheckInstallParamTab(NeedInitDB)
            CheckInstallDossierZU(NeedInitDB)

            ' The formatted search check receives False instead of the NeedInitDB flag.
            CheckInstallFMS(False)


            If NeedInitDB Then
                ' The marker form is a fixed form placed far off-screen at 8000, 8000. The loop
                ' below uses its existence to know when the client has finished refreshing.
                oB1Form = SBOforms.Add("frmTemoin", SAPbouiCOM.BoFormTypes.ft_Fixed, -1)
                oB1Form.Top = 8000
                oB1Form.Left = 8000

                ' Automatic refresh is switched back on only after the marker form exists, so the
                ' refresh that follows can close it.
                SBOapp.MetadataAutoRefresh = True

                ' The loop has no timeout. It ends only when FormExists reports that frmTemoin is
                ' gone, and it keeps redrawing the status bar every 250 ms until then.
                While FormExists("frmTemoin")
                    pg = pg + 1
                    ' pg starts at 0 and is incremented before use, so the first frame shown is
                    ' es(1). When pg reaches 12 it wraps to 0, giving a full cycle of 12 frames,
                    ' or 3 seconds.
                    If pg > es.Length - 1 Then pg = 0
                    SBOTools.StatusBarSetText("SD-One : Initialisation de la base... cliquez sur 'Oui' quand SAP vous demandera la fermeture de toutes les fenêtres... " & es(pg), CType(5, SAPbouiCOM.BoMessageTime), SAPbouiCOM.BoStatusBarMessageType.smt_Warning)
                    ' Sleep blocks the calling thread for each frame, so this method does not
                    ' return during the wait.
                    System.Threading.Thread.Sleep(250)
                End While
                SBOTools.StatusBarSetText("SD-One : Installation terminée.", CType(5, SAPbouiCOM.BoMessageTime), SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                SBOapp.MessageBox("L'installation de SD-One s'est terminée avec succes.", 1, "Ok", "", "")
            Else
                ' No metadata changed, so refresh is simply re-enabled and no wait takes place.
                SBOapp.MetadataAutoRefresh = True
            End If

            'AUTORISATIONS
            CheckAuth("IXVINOR_SD-One", AppName, SAPbobsCOM.BoUPTOptions.bou_FullNone, Nothing, Nothing, False)

            ' Each entry names as parent an ID registered above it, with "IXVINOR_SD-One" first. Keep
            ' parents before their children.
            CheckAuth("IXVINOR_Dossier", "Accés au dossier", SAPbobsCOM.BoUPTOptions.bou_FullReadNone, "IXVINOR_SD-One", "IXVINOR_Dossier", False)
            ' Parameters in this block come after their parents: IXVINOR_SD-One is registered
            ' first, then each group node such as IXVINOR_SD-One_Outils, then its children.
            CheckAuth("IXVINOR_DossierMan", "Numérotation manuelle des dossier", SAPbobsCOM.BoUPTOptions.bou_FullNone, "IXVINOR_SD-One", Nothing, False)
            CheckAuth("IXVINOR_Achat_Valo", "Achats valorisés", SAPbobsCOM.BoUPTOptions.bou_FullNone, "IXVINOR_SD-One", Nothing, False)
            CheckAuth("IXVINOR_Tache", "Accès au Tâches", SAPbobsCOM.BoUPTOptions.bou_FullNone, "IXVINOR_SD-One", Nothing, False)
            CheckAuth("IXVINOR_CloseDos", "Clôture de dossiers", SAPbobsCOM.BoUPTOptions.bou_FullNone, "IXVINOR_SD-One", Nothing, False)
            CheckAuth("IXVINOR_CancelDos", "Annulation de dossiers", SAPbobsCOM.BoUPTOptions.bou_FullNone, "IXVINOR_SD-One", Nothing, False)
            CheckAuth("IXVINOR_UClosedDos", "Modification dossiers cloturés", SAPbobsCOM.BoUPTOptions.bou_FullNone, "IXVINOR_SD-One", Nothing, False)
            CheckAuth("IXVINOR_UCanceledDos", "Modification dossiers annulés", SAPbobsCOM.BoUPTOptions.bou_FullNone, "IXVINOR_SD-One", Nothing, False)

            'Outils
            CheckAuth("IXVINOR_SD-One_Outils", "Outils", SAPbobsCOM.BoUPTOptions.bou_FullNone, "IXVINOR_SD-One", Nothing, False)
            ' These tool entries have IXVINOR_SD-One_Outils as parent and carry a second
            ' identifier in the fifth argument; entries without one pass Nothing.
            CheckAuth("IXVINOR_SaisieTemps", "Saisie rapide des temps", SAPbobsCOM.BoUPTOptions.bou_FullNone, "IXVINOR_SD-One_Outils", "IXVINOR_TempsRapide", False)
            CheckAuth("IXVINOR_AssValidCom", "Assistant de validation de commande", SAPbobsCOM.BoUPTOptions.bou_FullNone, "IXVINOR_SD-One_Outils", "IXVINOR_AsValCom", False)
            CheckAuth("IXVINOR_AssCreaActivite", "Assistant de création d'activités", SAPbobsCOM.BoUPTOptions.bou_FullNone, "IXVINOR_SD-One_Outils", "IXVINOR_ACA", False)
            CheckAuth("IXVINOR_AssFacturation", "Assistant de facturation de prestations", SAPbobsCOM.BoUPTOptions.bou_FullNone, "IXVINOR_SD-One_Outils", "IXVINOR_AF", False)
            CheckAuth("IXVINOR_ChangAffActDoc", "Changement d'affectation pour les activités", SAPbobsCOM.BoUPTOptions.bou_FullNone, "IXVINOR_SD-One_Outils", "IXVINOR_CAAD", False)
            CheckAuth("IXVINOR_MajLigne", "Mise à jour des lignes de documents", SAPbobsCOM.BoUPTOptions.bou_FullNone, "IXVINOR_SD-One_Outils", Nothing, False)
            CheckAuth("IXVINOR_AssAchPJ", "Facturation d'achat avec pièce jointe", SAPbobsCOM.BoUPTOptions.bou_FullNone, "IXVINOR_SD-One_Outils", Nothing, False)

            'Impression
            CheckAuth("IXVINOR_Impression", "Impression de documents", SAPbobsCOM.BoUPTOptions.bou_FullNone, "IXVINOR_SD-One", Nothing, False)

            'Paramètres
            CheckAuth("IXVINOR_SD-One_Param", "Paramètres", SAPbobsCOM.BoUPTOptions.bou_FullNone, "IXVINOR_SD-One", Nothing, False)
            ' These settings entries all hang under IXVINOR_SD-One_Param, which is registered on
            ' the line above them.
            CheckAuth("IXVINOR_ParamGen", "Paramètres généraux", SAPbobsCOM.BoUPTOptions.bou_FullNone, "IXVINOR_SD-One_Param", "IXVINOR_Param", False)
            CheckAuth("IXVINOR_TacheList", "Liste des tâches", SAPbobsCOM.BoUPTOptions.bou_FullNone, "IXVINOR_SD-One_Param", "IXVINOR_Taches", False)
            CheckAuth("IXVINOR_LnkTache", "Affectation par type de dossier", SAPbobsCOM.BoUPTOptions.bou_FullNone, "IXVINOR_SD-One_Param", "IXVINOR_LnkTaches", False)
            CheckAuth("IXVINOR_OptSaisie", "Options de saisie rapide", SAPbobsCOM.BoUPTOptions.bou_FullNone, "IXVINOR_SD-One_Param", "IXVINOR_OptSaisie", False)
            CheckAuth("IXVINOR_NumDossier", "Numérotation des dossiers", SAPbobsCOM.BoUPTOptions.bou_FullNone, "IXVINOR_SD-One_Param", "IXVINOR_PNumDos", False)
            CheckAuth("IXVINOR_ParamZU", "Définition des ZU dossiers", SAPbobsCOM.BoUPTOptions.bou_FullNone, "IXVINOR_SD-One_Param", "IXVINOR_DossierZU", False)

            'Objets Utilisateur
            CheckAuth("IXVINOR_SD-One_UDT", "Tables utilisateur", SAPbobsCOM.BoUPTOptions.bou_FullNone, "IXVINOR_SD-One", Nothing, False)
            ' The two-argument overload registers each user table under the IXVINOR_SD-One_UDT
            ' node, which is created just above.
            CheckAuth("IXVINOR_Dossier", "IXVINOR_SD-One_UDT")
            CheckAuth("IXVINOR_Dossier_PJ", "IXVINOR_SD-One_UDT")
            CheckAuth("IXVINOR_DossiersType", "IXVINOR_SD-One_UDT")
            CheckAuth("IXVINOR_Frais", "IXVINOR_SD-One_UDT")
            CheckAuth("IXVINOR_FraisType", "IXVINOR_SD-One_UDT")
            CheckAuth("IXVINOR_ParamGeneraux", "IXVINOR_SD-One_UDT")
            CheckAuth("IXVINOR_ParamHoraires", "IXVINOR_SD-One_UDT")
            CheckAuth("IXVINOR_ParamTemps", "IXVINOR_SD-One_UDT")
            CheckAuth("IXVINOR_SD_Impr", "IXVINOR_SD-One_UDT")
            CheckAuth("IXVINOR_OptSaisie", "IXVINOR_SD-One_UDT")
            CheckAuth("IXVINOR_SuiviTache", "IXVINOR_SD-One_UDT")
            CheckAuth("IXVINOR_Tache", "IXVINOR_SD-One_UDT")
            CheckAuth("IXVINOR_TachesDossiers", "IXVINOR_SD-One_UDT")
            CheckAuth("IXVINOR_TacheStatus", "IXVINOR_SD-One_UDT")
            'Lien avec le dossier
            CheckAuth("IXVINOR_DossierStatus", "IXVINOR_SD-One_UDT")
            CheckAuth("IXVINOR_DossierZU", "IXVINOR_SD-One_UDT")

            'Création des paramètres de bases s'ils ne sont pas présent (non consultable ou modifiable dans le client SAP)
            PreParamBase()

        Catch ex As Exception
            ' Any exception is shown in the status bar only and is not rethrown. Apart from
            ' switching metadata auto refresh back on, no step after the failing one runs.
            SBOTools.StatusBarSetText("SD-One : " & ex.Message & ControlChars.CrLf & "Stacktrace=" & ex.StackTrace & ControlChars.CrLf & "Source=" & ex.Source & ControlChars.CrLf & "TargetSite=" & ex.TargetSite.Name, CType(5, SAPbouiCOM.BoMessageTime), SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            SBOapp.MetadataAutoRefresh = True
        End Try
    End Sub

    ''' <summary>
    ''' Only ever enlarges a field: a current size below pSize triggers the resize and returns True,
    ''' anything equal or larger returns False. For example, a current size of 20 with a target of
    ''' 22 resizes, while a current size of 30 with a target of 22 does nothing.
    ''' </summary>
    Private Function ResizeUDF(ByVal pTableName As String, ByVal pUDFName As String, ByVal pSize As Integer) As Boolean
        If GetUDFSize(pTableName, pUDFName) < pSize Then
            Dim pL As Object = SBOTools.ResizeUDF(pTableName, pUDFName, pSize)
            If pL <> 0 Then
                Fatal("Impossible de modifier la taille du champ '" & pUDFName & "' pour la table '" & pTableName & "' : " & SBOcomp.GetLastErrorDescription())
            End If
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns True only when the table existed and a removal was attempted. A missing table
    ''' returns False, so repeated runs do nothing.
    ''' </summary>
    Private Function RemoveUDT(ByVal pTableName As String) As Boolean
        If UDTExists(pTableName) Then
            If SBOTools.RemoveUDT(pTableName) <> 0 Then
                Fatal("Impossible de supprimer la table '" & pTableName & "' : " & SBOcomp.GetLastErrorDescription())
            End If
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Compares the current description with the wanted one. Any difference triggers a rename and
    ''' returns True; an identical text returns False, which keeps reruns silent.
    ''' </summary>
    Private Function RenameUDF(ByVal pTableName As String, ByVal pUDFName As String, ByVal pNewDescrption As String) As Boolean
        If GetUDFDescription(pTableName, pUDFName) <> pNewDescrption Then
            Dim pL As Object = SBOTools.RenameUDF(pTableName, pUDFName, pNewDescrption)
            If pL <> 0 Then
                Fatal("Impossible de renommer le champ '" & pUDFName & "' pour la table '" & pTableName & "' : " & SBOcomp.GetLastErrorDescription())
            End If
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The count of valid values acts as a guard: the value is added only when the field has
    ''' exactly pNbValidValuesToControl entries. With a control count of 2, the first run adds a
    ''' third value, and later runs see 3 and return False. A field that cannot be loaded also
    ''' returns False.
    ''' </summary>
    Private Function AddValidValueInUDF(ByVal pTableName As String, ByVal pUDFName As String, ByVal pValidValueValue As String, ByVal pValidValueDescription As String, ByVal pNbValidValuesToControl As Integer, Optional ByVal pIsDefault As Boolean = False) As Boolean
        Dim oB1UserFieldMD As SAPbobsCOM.UserFieldsMD
        oB1UserFieldMD = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' The field is resolved to its numeric field ID because GetByKey on user field metadata
        ' takes the table name and that ID.
        Dim CanFound As Integer = SBOTools.GetFieldID(pTableName, pUDFName)
        Dim pL As Integer
        If oB1UserFieldMD.GetByKey(pTableName, CanFound) AndAlso oB1UserFieldMD.ValidValues.Count = pNbValidValuesToControl Then
            ' ValidValues.Add appends a new row and makes it current, so the Value and Description
            ' set below apply to that new row.
            oB1UserFieldMD.ValidValues.Add()
            oB1UserFieldMD.ValidValues.Value = pValidValueValue
            oB1UserFieldMD.ValidValues.Description = pValidValueDescription
            If pIsDefault Then
                ' The default is always the literal "-", whatever pValidValueValue holds.
                oB1UserFieldMD.DefaultValue = "-"
            End If
            pL = oB1UserFieldMD.Update
            If pL <> 0 Then
                Fatal("Impossible de mettre à jour le champ '" & pUDFName & "' pour la table '" & pTableName & "' : " & SBOcomp.GetLastErrorDescription())
            End If
            ' The COM object is released on both the update path and the no-change path.
            Marshal.ReleaseComObject(oB1UserFieldMD)
            Return True
        End If
        Marshal.ReleaseComObject(oB1UserFieldMD)

        Return False
    End Function

    ''' <summary>
    ''' Requires both fields to exist on pTableName. The values are copied by an UPDATE on
    ''' pTableNameForValueTransfert, and the source field is then removed from pTableName. Once
    ''' removed, the existence check fails, so later runs return False.
    ''' </summary>
    Private Function FusionUDFs(ByVal pTableName As String, ByVal pUDFNameToRemove As String, ByVal pUDFNameToWriteValue As String, ByVal pTableNameForValueTransfert As String) As Boolean
        If UDFExists(pTableName, pUDFNameToRemove) AndAlso UDFExists(pTableName, pUDFNameToWriteValue) Then
            'récupération des données de la table à supprimer continue
            Dim oRecordSet As SAPbobsCOM.Recordset
            oRecordSet = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            ' The UPDATE has no WHERE clause, so it sets the target column from the source column
            ' on every row. For the call above the statement is: UPDATE IGE1 SET
            ' "U_IXVINOR_BaseAchat" = "U_IXVINOR_BasePrice".
            oRecordSet.DoQuery("UPDATE " & StrClean(pTableNameForValueTransfert, False) & " SET ""U_" & pUDFNameToWriteValue & """ = ""U_" + pUDFNameToRemove + """")
            Marshal.ReleaseComObject(oRecordSet)

            Dim pL As Integer = SBOTools.RemoveUDF(pTableName, pUDFNameToRemove)

            If pL <> 0 Then
                Fatal("Impossible de supprimer le champ '" & pUDFNameToRemove & "' pour la table '" & pTableName & "' : " & SBOcomp.GetLastErrorDescription())
            End If

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the text of the same query from the HANA or the SQL Server resource set, chosen by
    ''' IsB1HVersion.
    ''' </summary>
    Private ReadOnly Property QrySAP_TachesEnRetard() As String
        Get
            If IsB1HVersion Then
                Return My.Resources.resSQL_HANA.QrySAP_TachesEnRetard
            Else
                Return My.Resources.resSQL_MSSQL.QrySAP_TachesEnRetard
            End If
        End Get
    End Property

End Module
