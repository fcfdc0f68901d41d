' Main starts the add-on in a fixed order and then keeps it running. It shows a splash waiter,
' connects through the shared SBOTools helper, builds the document-type lists and their SQL
' IN-lists, and copies the connection objects into module and clsSDOne fields for later code. Then
' it runs the install, authorisation, licence and event-filter steps before entering the message
' loop. The other routines in this file feed that sequence: one builds the user's accessible
' document codes, one turns two text files into UI event filters, one registers saved searches,
' and one fills duration fields on an activity's user-field form.
Imports IXVINOR_SBOClass
Imports System.Threading
Imports IXVINOR_Waiter
Imports SD_One_Tools

Partial Module modSDOne

    ' On garde ces deux valeurs en variable global

    Public Sub Main()
        ' Any exception thrown by the setup below reaches the outer Catch, which shows the message
        ' and ends the process before Application.Run is reached.
        Dim state As String
        Dim a As Integer
        Dim ObjKey, objKeyP, objKeyS As String
        Try
            state = "Initialisation de SD-One..."
            state &= Environment.NewLine

            fSplash = New clsWaiter
            fSplash.ShowForAddOn(state & "Préparation de la connexion...")
            ' The loop runs 91 passes of 10 ms, roughly 0.9 s, pumping Windows messages so the
            ' splash form can paint before the blocking connection call.
            For a = 0 To 90
                Application.DoEvents()
                Thread.Sleep(10)
            Next a

            ' AppPath keeps a trailing backslash, so callers can append a file name directly.
            AppPath = Application.StartupPath & "\"

            fSplash.SetMessage(state & "Connexion UI API && DI API en cours...")

            ' Les connexions
            If Environment.GetCommandLineArgs.Length > 1 Then
                If Not SBOTools.Connect(Environment.GetCommandLineArgs.GetValue(1).ToString, False) Then
                    MsgBox("Erreur à la connexion : " & SBOTools.SBOcomp.GetLastErrorDescription() & vbCrLf & "(serveur=" & SBOTools.SBOcomp.Server & ", authwin=" & SBOTools.SBOcomp.UseTrusted.ToString & ", login=" & SBOTools.SBOcomp.DbUserName & ", login sbo=" & SBOTools.SBOcomp.UserName & ")", MsgBoxStyle.Critical)
                    End
                End If
            Else
                ' With no argument, a fixed built-in connection string is used. The failure
                ' handling is the same as above.
                If Not SBOTools.Connect("0030002C0030002C00530041005000420044005F00440061007400650076002C0050004C006F006D0056004900490056", False) Then
                    MsgBox("Erreur à la connexion : " & SBOTools.SBOcomp.GetLastErrorDescription() & vbCrLf & "(serveur=" & SBOTools.SBOcomp.Server & ", authwin=" & SBOTools.SBOcomp.UseTrusted.ToString & ", login=" & SBOTools.SBOcomp.DbUserName & ", login sbo=" & SBOTools.SBOcomp.UserName & ")", MsgBoxStyle.Critical)
                    End
                End If
            End If

            ' Keys are document codes and values are French labels. Suffixed keys such as "203-F",
            ' "203-D" and "203-RE" are separate variants sharing one base code.
            With ListOfSalesDocType
                .Add("17", "Commande client")
                .Add("23", "Offre client")
                .Add("15", "Bon de livraison")
                .Add("16", "Retour client")
                .Add("13", "Facture client")
                .Add("14-", "Avoir client")

                .Add("203-F", "Facture d'acompte")
                .Add("203-D", "Demande d'acompte")
                .Add("203-RE", "Acompte réglés")
                .Add("14-Acp", "Avoir sur acompte client")

                .Add("24", "Encaissement d'avance")
            End With

            With ListOfPurchasesDocType
                .Add("540000006", "Appel d'offre")
                .Add("22", "Commande fournisseur")
                .Add("20", "Entrée de marchandises")
                .Add("20DC", "Entrée cloturées manuellement")
                .Add("21", "Retour de marchandises")
                .Add("21D", "Retour de marchandises direct")
                .Add("18", "Facture fournisseur")
                .Add("19-", "Avoir fournisseur")

                .Add("204-F", "Facture d'acompte")
                .Add("204-D", "Demande d'acompte")
                .Add("204-RE", "Acompte réglés")
                .Add("19-Acp", "Avoir sur acompte fournisseur")

                .Add("46", "Décaissement d'avance")
            End With

            With ListOfStockDocType
                .Add("67", "Transfert")
                .Add("59", "Entrée de marchandises")
                .Add("60", "Sortie de marchandises")
            End With

            ' Each list becomes a comma-separated list of quoted keys for SQL IN clauses. For
            ' example, keys 17 and 23 give "'17','23'". The separator test relies on the variable
            ' being empty before the loop.
            For Each ObjKey In ListOfSalesDocType.Keys
                If SQLFiltre_SalesDocs <> "" Then SQLFiltre_SalesDocs &= ","
                SQLFiltre_SalesDocs &= "'" & ObjKey & "'"
            Next ObjKey

            For Each objKeyP In ListOfPurchasesDocType.Keys
                If SQLFiltre_PurDocs <> "" Then SQLFiltre_PurDocs &= ","
                SQLFiltre_PurDocs &= "'" & objKeyP & "'"

            Next objKeyP

            For Each objKeyS In ListOfStockDocType.Keys
                If SQLFiltre_StockDocs <> "" Then SQLFiltre_StockDocs &= ","
                SQLFiltre_StockDocs &= "'" & objKeyS & "'"

            Next objKeyS

            SBOTools.SaveSettings("")

            ' Later code in this module reads these module-level copies, so they must be set after
            ' a successful Connect.
            SBOapp = SBOTools.SBOapp
            SBOcomp = SBOTools.SBOcomp
            SBOforms = SBOTools.SBOforms

            ' LoadExtension may yield Nothing. The filter step near the end checks for that before
            ' using it.
            UpdateZU_Tools = SBOTools.LoadExtension("BrivaBex", "clsUpdateZUDocs", AppName)

            fSplash.SetMessage(state & "Connexion ADO en cours...")
            ADOcnSBO = SBOTools.GetADOcnx()
            ' clsSDOne receives the same connection objects as this module, so both work on one
            ' company and one ADO connection.
            clsSDOne.ADOcnSBO = ADOcnSBO
            clsSDOne.sbocomp = SBOcomp
            clsSDOne.SBOforms = SBOforms

            fSplash.SetMessage(state & "Initialisation (Base)...")
            ' The install checks run only for the user named "manager", compared
            ' case-insensitively.
            If SBOcomp.UserName.ToLower = "manager" Then
                CheckInstall()
            End If
            Call LoadFieldSize()


            fSplash.SetMessage(state & "Installation SQL")
            ' If SQLInstall(False) fails, the user is asked whether to reinstall. Button 1 ("Oui")
            ' reruns it with True. Otherwise the exception is rethrown to the outer Catch, which
            ' ends the add-on. A failure of SQLInstall(True) also ends there.
            Try
                If SBOcomp.UserName.ToLower = "manager" Then
                    SQLInstall(False)
                End If

            Catch ex As Exception
                If SBOapp.MessageBox("Echec à l'initialisation des procédures SQL : " & ex.Message & vbCrLf & "Souhaitez vous réinstaller les procédures SQL dans leur version d'origine ? ", 1, "Oui", "Non") = 1 Then
                    SQLInstall(True)
                Else
                    Throw
                End If


            End Try

            fSplash.SetMessage(state & "Chargement des authorisations")
            LoadAuthorisations()
            '###### OPTIONS
            fSplash.SetMessage(state & "Initialisation (Options)...")
            If SBOcomp.UserName.ToLower = "manager" Then
                Call CheckSpecificInstall()
            End If

            ' Base 4104 - Le 03/09/10 - Debut
            fSplash.SetMessage(state & "Vérification de la licence...")
            ' Menus are created only when the licence stored in the database is OK. Otherwise the
            ' licence form is shown, and startup still continues with the watchdog and filters.
            If LicenseLib.CheckLicense(LicenseLib.en_StorageType.Database) = LicenseLib.enLicenseStatut.OK Then
                InitMenu()
            Else
                Call LicenseLib.ShowFrmLicense()
            End If
            ' Base 4104 - Le 03/09/10 - Fin

            frmStart.TimerWatchDog.Enabled = True
            '###### FILTRES
            fSplash.SetMessage(state & "Chargement des filtre d'évènenements...")
            ' Errors while loading filters are turned into Fatal inside ApplyFilterOnApplication,
            ' not into the outer Catch.
            Call ApplyFilterOnApplication()

            ' The extension's own filter is loaded only when LoadExtension returned an object. A
            ' failed load reports its error description and source through Fatal.
            If UpdateZU_Tools IsNot Nothing Then
                If Not UpdateZU_Tools.LoadFilter Then
                    Fatal("Impossible de charger le filtre d'évenement pour l'outils de mise à jour des ZU : " & UpdateZU_Tools.LastErrorDesc & " (Source : " & UpdateZU_Tools.LasrErrorSource & ")")
                End If
            End If

            Call PrepareStatement_PrepareListDocDossier()

            fSplash.SetMessage("SD-One initialisé.")
            fSplash.CloseForAddOn()

            SBOTools.StatusBarSetText("SD-One initialisé", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
            SBOcomp.XmlExportType = SAPbobsCOM.BoXmlExportTypes.xet_ExportImportMode
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            End
        End Try
        ' Application.Run with no form keeps the message loop alive after setup, so UI events keep
        ' being dispatched until the process ends.
        Application.Run()
    End Sub

    ''' <summary>
    ''' LoadAuthorisations sets ListObjAccess, a quoted list of document codes the current user may
    ''' read or fully access. It also sets accesTache, the advanced-search settings and
    ''' DefaultManual from user rights and general parameters.
    ''' </summary>
    Private Sub LoadAuthorisations()
        Dim listAuth As Hashtable = New Hashtable
        Dim Rs As SAPbobsCOM.Recordset
        Dim SBObob As SAPbobsCOM.SBObob
        Dim Key As String

        ' The bridge object is used both to query permissions and to convert the permission enum
        ' into its letter code.
        SBObob = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)

        ' '-2' and '-3' are always present. '-1' is added only in the purchase branch below.
        ListObjAccess &= "'-2','-3'"

        ' Purchase document types, and the '-1' marker, are checked only when HasAuth returns "F"
        ' for IXVINOR_Achat_Valo.
        If SBOTools.HasAuth("IXVINOR_Achat_Valo") = "F" Then
            ' The version is compared against "881000" as text.
            If SBOcomp.Version >= "881000" Then
                listAuth.Add("939", "540000006")
            End If


            ' In listAuth, each key is a system permission ID and each value is the document code
            ' granted by it. The down-payment entries use the base codes "204" and "203" without a
            ' suffix.
            listAuth.Add("63", "22")
            listAuth.Add("64", "20")
            listAuth.Add("65", "21")
            listAuth.Add("66", "18")
            listAuth.Add("67", "19-")

            listAuth.Add("507", "204")

            listAuth.Add("77", "46")

            ListObjAccess &= ", '-1'"

        End If

        listAuth.Add("54", "17")
        listAuth.Add("53", "23")
        listAuth.Add("55", "15")
        listAuth.Add("56", "16")
        listAuth.Add("57", "13")
        listAuth.Add("60", "14-")

        listAuth.Add("506", "203")
        listAuth.Add("75", "24")

        listAuth.Add("95", "67")
        listAuth.Add("93", "59")
        listAuth.Add("94", "60")

        ' For each permission rated "R" or "F", both the code and the code plus "D" are appended.
        ' For example, if ID 54 is granted, "'-2','-3'" becomes "'-2','-3' , '17','17D'".
        ' Hashtable order is not fixed, so the order of entries in the list can vary.
        For Each Key In listAuth.Keys
            ' The previous recordset is released before each new query, so only one permission
            ' recordset is held at a time.
            If Rs IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(Rs)
            Rs = SBObob.GetSystemPermission(SBOcomp.UserName, Key)
            If SBObob.ConvertEnumValueToValidValue("BoPermission", Rs.Fields.Item(0).Value) = "R" OrElse SBObob.ConvertEnumValueToValidValue("BoPermission", Rs.Fields.Item(0).Value) = "F" Then

                If ListObjAccess <> "" Then ListObjAccess &= " , "
                ListObjAccess &= "'" & listAuth.Item(Key).ToString & "','" & listAuth.Item(Key).ToString & "D'"

            End If
        Next
        ' "0" stands in when the list ends up empty, so an IN clause built from it still has a
        ' value.
        If ListObjAccess = "" Then ListObjAccess = "0"

        If SBOTools.HasAuth("IXVINOR_Tache") = "F" Then
            accesTache = True
        End If

        ' A level above -1 turns on advanced item search at that level. On versions where
        ' IsB1HVersion is true, a status-bar message is shown instead and search stays off.
        Dim lvl As Integer = clsParamGeneraux.NbNiveau
        If lvl > -1 Then
            If Not SBOTools.IsB1HVersion Then
                RechercheActivated = True
                SearchLevel = lvl
            Else
                SBOTools.SetStatusBarMessage("La fonction de recherche avancées des articles est désactivé car elle n'est pas compatible avec cette version.", SAPbouiCOM.BoMessageTime.bmt_Long, True)
            End If
        End If

        DefaultManual = clsParamGeneraux.isManualDossier

        ' Earlier recordsets are released in the loop; the one from the last permission check is
        ' released here.
        System.Runtime.InteropServices.Marshal.ReleaseComObject(Rs)
        System.Runtime.InteropServices.Marshal.ReleaseComObject(SBObob)
    End Sub

    ''' <summary>
    ''' Creates or updates the saved searches that fill U_IXVINOR_Dossier on the document header and,
    ''' when HasLine is true, on its lines. Purchase, sales and stock each use a different query.
    ''' </summary>
    Private Sub loadRecherches(ByRef tbtmp As SAPbobsCOM.Recordset, ByVal QueryCategorieID As String, ByVal FormUID As String, ByVal Table As String, ByVal type As String, Optional ByVal IsAchat As Boolean = False, Optional ByVal isStock As Boolean = False, Optional ByVal HasLine As Boolean = True, Optional ByVal pOverWrite As Boolean = False)
        Dim SQl As String = ""
        Dim libQueryManuel As String
        Dim QueryName As String


        ' The query name depends on type, for example type "Achat" gives
        ' "Recherche_Dossiers_Achat". The line searches reuse this name plus "Ligne".
        QueryName = "Recherche_Dossiers_" & type

        ' The OwnerCode condition is appended only after the second UNION ALL branch, so it
        ' restricts that branch alone.
        libQueryManuel = " AND $[{{TABLE}}.OwnerCode] = ''"

        If IsAchat Then
            SQl = My.Resources.resSQL_HANA.FMS_LoadRecherche_ListeDossier_OHEMOUSR & " UNION ALL " & My.Resources.resSQL_HANA.FMS_LoadRecherche_ListeDossier_OUSR & libQueryManuel
        Else
            If Not isStock Then
                ' #4323 et #4548 : filtre sur le client uniquement si le contrôle sur les vente est à NON
                Dim filtreClient As String = " AND (""U_CardCode"" = $[{{TABLE}}.CardCode] OR EXISTS(SELECT 1 FROM ""@IXVINOR_PARAMGENERAUX"" WHERE ""U_CtrVente"" = 'N')) "
                ' The client filter is applied to both branches of the UNION ALL, before the owner
                ' condition on the second one.
                SQl = My.Resources.resSQL_HANA.FMS_LoadRecherche_ListeDossier_OHEMOUSR & filtreClient & "UNION ALL " & My.Resources.resSQL_HANA.FMS_LoadRecherche_ListeDossier_OUSR & filtreClient & libQueryManuel
            Else
                ' Stock documents use only the single query, with no client filter and no owner
                ' condition.
                SQl = My.Resources.resSQL_HANA.FMS_LoadRecherche_ListeDossier_OUSR
            End If
        End If
        ' The header query replaces {{TABLE}} with "O" plus Table, so Table "RDR" gives "ORDR".
        ' The line query further down substitutes Table unchanged and uses different compatibility
        ' flags.
        SQl = TransformReqForCompatibiliy(SQl.Replace("{{TABLE}}", "O" & Table), True, False, False)

        ' A non-zero result from CheckFormatedSearch means the search could not be created or
        ' updated, which is reported through Fatal.
        If IXVINOR_SBOClass.SBOTools.CheckFormatedSearch(QueryCategorieID, QueryName, SQl, FormUID, "U_IXVINOR_Dossier", "-1", Nothing, pOverWrite) <> 0 Then
            Fatal("Impossible de créer ou modifier la requête '" & QueryName & "'")
        End If

        If HasLine Then
            SQl = TransformReqForCompatibiliy(My.Resources.resSQL_HANA.FMS_LoadRecherche_DossierLigne.Replace("{{TABLE}}", Table), False, False, True)
            If Not isStock Then
                ' For purchase and sales documents, the same line search is registered twice, on
                ' item "38" with "1" and on item "39" with "2".
                If IXVINOR_SBOClass.SBOTools.CheckFormatedSearch(QueryCategorieID, QueryName & "Ligne", SQl, FormUID, "38", "U_IXVINOR_Dossier", "1", pOverWrite) <> 0 Then
                    Fatal("Impossible de créer ou modifier la requête '" & QueryName & "Ligne'")
                End If
                If IXVINOR_SBOClass.SBOTools.CheckFormatedSearch(QueryCategorieID, QueryName & "Ligne", SQl, FormUID, "39", "U_IXVINOR_Dossier", "2", pOverWrite) <> 0 Then
                    Fatal("Impossible de créer ou modifier la requête '" & QueryName & "Ligne'")
                End If
            Else
                ' CDbl throws if FormUID is not numeric. Form 940 attaches the line search to item
                ' "23", and every other stock form attaches it to item "13".
                If CDbl(FormUID) <> 940 Then
                    If IXVINOR_SBOClass.SBOTools.CheckFormatedSearch(QueryCategorieID, QueryName & "Ligne", SQl, FormUID, "13", "U_IXVINOR_Dossier", "1", pOverWrite) <> 0 Then
                        Fatal("Impossible de créer ou modifier la requête '" & QueryName & "Ligne'")
                    End If
                Else
                    If IXVINOR_SBOClass.SBOTools.CheckFormatedSearch(QueryCategorieID, QueryName & "Ligne", SQl, FormUID, "23", "U_IXVINOR_Dossier", "1", pOverWrite) <> 0 Then
                        Fatal("Impossible de créer ou modifier la requête '" & QueryName & "Ligne'")
                    End If
                End If
            End If
        End If

    End Sub

    Private Sub ApplyFilterOnApplication()


        Try
            Call LoadFilters()
        Catch ex As Exception
            Fatal(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' LoadFilters builds one EventFilter per "Events" header in FORMEVENTS.txt and adds the form
    ''' types listed under it. Forms.csv supplies the set of wanted forms, keyed by the first
    ''' semicolon field of each line not starting with "--".
    ''' </summary>
    Public Sub LoadFilters()
        Dim st As IO.StreamReader
        Dim Events As String
        Dim tmp As String

        Dim Filtres As SAPbouiCOM.EventFilters
        Dim Filtre As SAPbouiCOM.EventFilter = Nothing

        Dim LstforceControl As New Collection
        Dim LstWantedForms As New Collection

        Dim LstformTarget As New Collection
        Dim LstTableTarget As New Collection

        Filtres = New SAPbouiCOM.EventFiltersClass

        st = New IO.StreamReader(Application.StartupPath & "\Forms.csv")
        Do While Not st.EndOfStream
            tmp = st.ReadLine
            If Not tmp.StartsWith("--") Then
                ' The Contains check prevents the duplicate-key error that Collection.Add raises
                ' for a repeated key.
                If Not LstWantedForms.Contains(tmp.Split(";")(0)) Then LstWantedForms.Add(tmp.Split(";")(0), tmp.Split(";")(0))

            End If
        Loop
        st.Close()
        Dim LstformsType As New Collection
        ' LstformsType and LsttableType are fixed for the whole run. LstformTarget and
        ' LstTableTarget only prevent repeats within one event block.
        For Each kk As String In SD_One_Tools.clsSDImpr.FormTypes
            LstformsType.Add(kk, kk)
        Next

        Dim LsttableType As New Collection
        For Each kk As String In SD_One_Tools.clsParamTab.TablesName(True)
            tmp = "IXVINOR_Tab" & kk
            LsttableType.Add(tmp, tmp)
        Next


        st = New IO.StreamReader(Application.StartupPath & "\FORMEVENTS.txt")
        Do While Not st.EndOfStream
            tmp = st.ReadLine
            ' A new "Events" header closes the block being built, then starts a new filter.
            If tmp.StartsWith("Events") Then
                If Events IsNot Nothing Then
                    ' For right-click, choose-from-list and form-close blocks, each form type
                    ' collected in the block that is not listed in Forms.csv is passed to AddEx
                    ' once more.
                    If Events.StartsWith(SAPbouiCOM.BoEventTypes.et_RIGHT_CLICK.ToString) OrElse Events.StartsWith(SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST.ToString) OrElse Events.StartsWith(SAPbouiCOM.BoEventTypes.et_FORM_CLOSE.ToString) Then
                        For Each target As String In LstforceControl
                            If Not LstWantedForms.Contains(target) Then Filtre.AddEx(target)
                        Next
                    End If
                End If
                If Events IsNot Nothing Then
                    ' For load, resize and item-pressed blocks, the print form types are added. So
                    ' is the saved-search form type, built from the query's internal key plus
                    ' "-U-R" when that key is found.
                    If Events.StartsWith(SAPbouiCOM.BoEventTypes.et_FORM_LOAD.ToString) OrElse Events.StartsWith(SAPbouiCOM.BoEventTypes.et_FORM_RESIZE.ToString) OrElse Events.StartsWith(SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED.ToString) Then
                        For Each target As String In LstformsType
                            If Not LstformTarget.Contains(target) Then
                                LstformTarget.Add(target, target)
                                Filtre.AddEx(target.Trim)
                            End If
                        Next
                        FormType_Recherche_Dossier = GetInternalKeyQuery("IXVINOR_Dossiers", "Recherche_Dossiers")
                        If FormType_Recherche_Dossier <> "" Then
                            FormType_Recherche_Dossier &= "-U-R"
                            Filtre.AddEx(FormType_Recherche_Dossier)
                        End If
                    End If
                    ' Click, form-close and item-pressed blocks also receive every parameter-table
                    ' form type, each built as "IXVINOR_Tab" plus a table name.
                    If Events.StartsWith(SAPbouiCOM.BoEventTypes.et_CLICK.ToString) OrElse Events.StartsWith(SAPbouiCOM.BoEventTypes.et_FORM_CLOSE.ToString) OrElse Events.StartsWith(SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED.ToString) Then
                        For Each target As String In LsttableType
                            If Not LstTableTarget.Contains(target) Then
                                LstTableTarget.Add(target, target)
                                Filtre.AddEx(target.Trim)
                            End If
                        Next
                    End If
                End If

                LstforceControl.Clear()
                LstformTarget.Clear()
                LstTableTarget.Clear()

                ' For a header such as "Events et_FORM_LOAD 16", Events becomes "et_FORM_LOAD 16"
                ' and CInt(" 16") yields event number 16, which creates the new filter.
                Events = tmp.Substring(tmp.IndexOf(" ") + 1)
                Filtre = Filtres.Add(CInt(Events.Substring(Events.IndexOf(" "))))

            Else
                If Filtre IsNot Nothing Then
                    ' The text after ">" is the form type. Collection.Add throws if the same type
                    ' appears twice in one block, and ApplyFilterOnApplication turns that into
                    ' Fatal.
                    LstforceControl.Add(tmp.Substring(tmp.IndexOf(">") + 1), tmp.Substring(tmp.IndexOf(">") + 1))
                    Filtre.AddEx(tmp.Substring(tmp.IndexOf(">") + 1))
                End If
            End If
        Loop


        ' All filters are sent to the application in a single SetFilter call after both files have
        ' been read.
        SBOapp.SetFilter(Filtres)
        st.Close()

    End Sub
    ''' <summary>
    ''' UpdateDurationOnActivity computes Effectif, Trajet and Pause from the activity's start and
    ''' end date and time. It writes them, formatted as quantities, into the activity's user-field
    ''' form.
    ''' </summary>
    Private Sub UpdateDurationOnActivity(ByVal pformUID As String)
        Dim dateD As Date
        Dim dateF As Date

        Dim sboBob As SAPbobsCOM.SBObob = Nothing
        Dim hd As Integer, hf As Integer
        Dim frmPere As SAPbouiCOM.Form
        Try
            sboBob = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)

            dateD = CDate(sboBob.Format_StringToDate(SBOforms.Item(pformUID).Items.Item("23").Specific.string).Fields.Item(0).Value) 'Date début
            hd = 0
            ' If either time in OCLG is not an integer, the method returns without changing
            ' anything.
            If Not Integer.TryParse(SBOforms.Item(pformUID).DataSources.DBDataSources.Item("OCLG").GetValue("BeginTime", 0), hd) Then Return

            dateF = CDate(sboBob.Format_StringToDate(SBOforms.Item(pformUID).Items.Item("125").Specific.string).Fields.Item(0).Value) 'Date fin
            hf = 0
            If Not Integer.TryParse(SBOforms.Item(pformUID).DataSources.DBDataSources.Item("OCLG").GetValue("ENDTime", 0), hf) Then Return

            If Not SBOapp.Menus.Item("6913").Checked Then SBOapp.Menus.Item("6913").Activate() 'Mode ajout

            ' On newer versions, the user-field form is found through UDFFormUID. On older ones,
            ' it is found by form type -651 with the same TypeCount as the activity form.
            If SBOcomp.Version > 800200 Then
                frmPere = SBOforms.Item(SBOforms.Item(pformUID).UDFFormUID)
            Else
                frmPere = SBOforms.GetFormByTypeAndCount(-651, SBOforms.Item(pformUID).TypeCount)
            End If

            'Effectif
            frmPere.Items.Item("U_IXVINOR_Effectif").Specific.String = sboBob.Format_MoneyToString(FrmSaisieTempsRapide.getValue("Effectif", dateD, hd, dateF, hf), SAPbobsCOM.BoMoneyPrecisionTypes.mpt_Quantity).Fields.Item(0).Value
            'Trajet
            frmPere.Items.Item("U_IXVINOR_Trajet").Specific.String = sboBob.Format_MoneyToString(FrmSaisieTempsRapide.getValue("Trajet", dateD, hd, dateF, hf), SAPbobsCOM.BoMoneyPrecisionTypes.mpt_Quantity).Fields.Item(0).Value
            'Pause
            frmPere.Items.Item("U_IXVINOR_Pause").Specific.String = sboBob.Format_MoneyToString(FrmSaisieTempsRapide.getValue("Pause", dateD, hd, dateF, hf), SAPbobsCOM.BoMoneyPrecisionTypes.mpt_Quantity).Fields.Item(0).Value

        Catch ex As Exception

        Finally
            ' Errors in the steps above are swallowed, and the bridge object is released whether
            ' or not they occur.
            If sboBob IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(sboBob)
        End Try

    End Sub


End Module
