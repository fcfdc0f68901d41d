Partial Public Class frmDossier

    ' User fields of the case laid out by LoadZUDossier, in the order SaveDossier reads them.
    Private ListeZU As New Dictionary(Of Integer, SD_One_Tools.clsDossier.ZuDossier)

#Region "Evénements"

    ''' <summary>
    ''' After-event dispatcher of the case form: routes each item event to its handler.
    ''' </summary>
    Private Sub Form_ItemEvent(ByVal pevent As SAPbouiCOM.ItemEvent)
        ' Any exception thrown by a handler below is caught here and logged under
        ' "frmDossier.ItemEvent"; the event still completes and the user sees no message.
        Try
            Select Case pevent.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                    ResizeForm()

                Case SAPbouiCOM.BoEventTypes.et_FORM_ACTIVATE
                    ' Activities may have been entered in another window meanwhile.
                    If SboForm.PaneLevel = 4 Then RefreshTemps()

                ' Choose-from-list events are routed by item. The "bDocMgEnt" handler takes the
                ' typed ChooseFromListEvent, so the generic event is cast for it.
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    Select Case pevent.ItemUID
                        Case "tCodeCli" : ChooseFromList_CodeCli(pevent)
                        Case "ZeGridSui", "ZeGridTemp" : ChooseFromList_ZeGrid(pevent)
                        Case "bDocMgEnt" : ChooseFromList_Documents(CType(pevent, SAPbouiCOM.ChooseFromListEvent))
                    End Select

                ' Each combo reloads only what depends on it. Grid combos also name the column, so
                ' only a change in that column triggers the reload.
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    Select Case pevent.ItemUID
                        Case "cStatDos" : StateDossierModifier()
                        Case "cAdresDos" : InfosAdresse()
                        Case "cService"
                            ' The proposed code depends on the department counter.
                            If SboForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then LoadCodeDossier()
                        Case "cTmpG1", "cTmpG2", "cTmpG3" : LoadTemps()
                        Case "cTypeDoc" : LoadDocuments()
                        Case "cRegMethod" : LoadMarges(False, False)
                        ' Only the Type column of the fees grid calls LoadFraisPrice, which then
                        ' overwrites that row's Prix with the type's base price.
                        Case "ZeGridFrai" : If pevent.ColUID = "Type" Then LoadFraisPrice(pevent)
                        Case "ZeGridSui" : If pevent.ColUID = "Statut" Then UpdateDateFinTaches(pevent)
                    End Select

                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    Select Case pevent.ItemUID
                        Case "tRechTache" : SelectTache()
                        ' Row is -1 for the column header, so only real rows of a column whose UID
                        ' starts with "Date" are checked.
                        Case "ZeGridSui" : If pevent.ColUID.StartsWith("Date") AndAlso pevent.Row >= 0 Then checkDate(pevent.Row)
                    End Select

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Header clicks sort the document list (see Zegrid_selected).
                    If pevent.ItemUID = "ZeGridDoc" Then Zegrid_selected(pevent)

                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    Select Case pevent.ItemUID
                        Case "1"
                            ' In find mode the OK button searches the code typed in tCodeDos.
                            If SboForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE Then LoadDossier(Nothing, False)
                        ' The folder number becomes the pane number: "Fold3".Substring(4) gives
                        ' "3", so pane 3 is shown and LoadPane fills its documents grid.
                        Case "Fold1", "Fold2", "Fold3", "Fold4", "Fold5", "Fold6", "Fold7", "Fold8", "Fold9"
                            SboForm.PaneLevel = CInt(pevent.ItemUID.Substring(4))
                            LoadPane()
                        Case "cManDoss"
                            ' A manual code is typed in tNewDos; otherwise the counter proposes it.
                            SboFormItems.Item("tNewDos").Enabled = SboFormItems.Item("cManDoss").Specific.Checked
                            If Not SboFormItems.Item("cManDoss").Specific.Checked Then LoadCodeDossier()
                        ' bActCli creates a meeting tied to the case's customer and bNewAct a
                        ' personal one. LoadDossier enables both buttons and ClearFields disables
                        ' them, so they only act on a loaded case.
                        Case "bActCli" : CreateActivity(True)
                        Case "bNewAct" : CreateActivity(False)
                        Case "bAssCreaAc" : frmAssistantActivites.Load("dossier", SboUserDataSources.Item("CodeDos").ValueEx, "")
                        Case "bAddPJ" : AddPJ()
                        Case "bDeletePJ" : RemovePJ()
                        Case "bOpenPJ" : OpenPJ()
                        Case "bDevelop"
                            ' The flag is set together with the actual ExpandAll or CollapseAll of
                            ' the task grid, so it always matches the grid's last state.
                            ExpandedTask = True
                            ZeGridTache.Rows.ExpandAll()
                        Case "bReduire"
                            ExpandedTask = False
                            ZeGridTache.Rows.CollapseAll()
                        Case "cSousTache", "cRetard" : LoadSuivi()
                        ' The task picker and the new-task form reload the tasks through Shared_LoadSuivi.
                        Case "bAddTache" : FrmSelectTache.Load(FormUid)
                        Case "bCreaTache" : frmCreationTacheDossier.Load(SboUserDataSources.Item("CodeDos").ValueEx, FormUid)
                        ' Every document filter switch reruns the query at once, and LoadDocuments
                        ' stores the switches as local settings on each run.
                        Case "bActualise", "chDocAchat", "chDocVtes", "chDocStock", "cOpenDoc", "cClosedDoc", "cDetailDoc" : LoadDocuments()
                        Case "bActMarg" : LoadMarges(False, False)
                        ' The valuation switches and the compute button all recompute the
                        ' synthesis from the current switch values.
                        Case "bCalSynt", "cAchSto", "cActClot", "cActEnCour", "cFraisInt" : LoadSynthese()
                    End Select
            End Select
        Catch ex As Exception
            LogError("frmDossier.ItemEvent", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the grid or figures of the pane shown, for a loaded case only.
    ''' </summary>
    Private Sub LoadPane()
        ' In find mode, or before a case code is known, there is nothing to load, so changing
        ' folders on an empty form only switches the pane.
        If SboForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE OrElse SboUserDataSources.Item("CodeDos").ValueEx = "" Then Exit Sub
        ' Only panes 2 to 7 have a loader here. Panes 1 and 8 hold fields bound to data sources
        ' that LoadDossier already filled, and any other pane loads nothing.
        Select Case SboForm.PaneLevel
            Case 2 : LoadSuivi()
            Case 3 : LoadDocuments()
            Case 4 : LoadTemps()
            Case 5 : LoadFrais()
            Case 6 : LoadPJ()
            ' A case not yet saved has no figures: they are reset.
            Case 7 : LoadSynthese(SboForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE)
        End Select
    End Sub

#End Region

#Region "Chargement du dossier"

    ''' <summary>
    ''' Loads the case pCode (Nothing: the code in CodeDos) into the form and sets its mode from the
    ''' status and the user's rights. An unknown code leaves the form as it is.
    ''' </summary>
    Public Sub LoadDossier(ByVal pCode As String, ByVal pFirst As Boolean)
        Try
            ' With pCode Nothing, the code already held in the CodeDos data source is used, which
            ' is how the find-mode OK button searches.
            If pCode Is Nothing Then pCode = SboUserDataSources.Item("CodeDos").ValueEx
            Dim oDos As SD_One_Tools.clsDossier
            Try
                ' Any exception from the clsDossier constructor is treated as an unknown code: a
                ' short status-bar error is shown and nothing below runs.
                oDos = New SD_One_Tools.clsDossier(pCode)
            Catch ex As Exception
                SBOapp.SetStatusBarMessage("Le dossier " & pCode & " est introuvable.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Exit Sub
            End Try
            ' Header values go into user data sources, not straight into items. Dates pass through
            ' DateSBO, so an unset date shows as an empty field.
            With SboUserDataSources
                .Item("CodeDos").ValueEx = oDos.Code
                .Item("TypeDoss").ValueEx = oDos.TypeDossier
                .Item("CodeCli").ValueEx = oDos.CardCode
                .Item("Contact").ValueEx = oDos.ContactCode
                .Item("LibDos").ValueEx = oDos.Libelle
                .Item("Descript").ValueEx = oDos.Descriptif
                .Item("Status").ValueEx = oDos.Status
                .Item("CodeAdr").ValueEx = oDos.CodeAdresse
                .Item("Adresse").ValueEx = oDos.Adresse
                .Item("DebDos").ValueEx = DateSBO(oDos.DateDebut)
                .Item("FinDos").ValueEx = DateSBO(oDos.DateFin)
                .Item("Projet").ValueEx = oDos.CodeProjet
                .Item("Commerc").ValueEx = CStr(oDos.Commercial)
                .Item("Respons").ValueEx = CStr(oDos.Responsable)
                .Item("Service").ValueEx = CStr(oDos.Service)
                .Item("DateRete").ValueEx = DateSBO(oDos.DateRetenue)
            End With
            ' Valuation switches left empty on the case take the general settings.
            loadParams()
            ' loadParams must run before these lines. Only a non-empty switch on the case
            ' overwrites the default, so a case with AchSto "" keeps the ValAchat value that
            ' loadParams set.
            If oDos.AchSto <> "" Then SboUserDataSources.Item("ValAchat").ValueEx = oDos.AchSto
            If oDos.ActClot <> "" Then SboUserDataSources.Item("ValActClot").ValueEx = oDos.ActClot
            If oDos.ActEnCour <> "" Then SboUserDataSources.Item("ValActCour").ValueEx = oDos.ActEnCour
            If oDos.FraisInt <> "" Then SboUserDataSources.Item("ValFrais").ValueEx = oDos.FraisInt
            ' Invariant culture keeps a dot as decimal separator whatever the regional settings,
            ' so a withholding of 2.5 is written "2.5", never "2,5".
            CType(SboFormItems.Item("tRetenue").Specific, SAPbouiCOM.EditText).Value = CDbl(oDos.Retenue).ToString(Globalization.CultureInfo.InvariantCulture)
            For Each Zu As SD_One_Tools.clsDossier.ZuDossier In ListeZU.Values
                ' Each user field has its own Try, so one bad value is logged with the field's
                ' name and the other fields still load.
                Try
                    Dim Valeur As Object = Nothing
                    ' A key missing from userfields leaves Valeur as Nothing, and each branch
                    ' below then writes an empty value.
                    oDos.userfields.TryGetValue("U_" & Zu.Name, Valeur)
                    ' The data source ID is cut to 10 characters, as LoadZUDossier did when
                    ' creating it. A field "Montant_Final" is read from "U_Montant_".
                    With SboUserDataSources.Item(Left("U_" & Zu.Name, 10))
                        If .DataType = SAPbouiCOM.BoDataType.dt_DATE Then
                            ' Date sources need the yyyyMMdd text from DateSBO. A value that is
                            ' not a date clears the field.
                            .ValueEx = If(IsDate(Valeur), DateSBO(CDate(Valeur)), "")
                        ElseIf .DataType = SAPbouiCOM.BoDataType.dt_SUM OrElse .DataType = SAPbouiCOM.BoDataType.dt_LONG_NUMBER Then
                            ' Amount and number sources are given invariant-culture text, so the
                            ' decimal separator is always a dot.
                            .ValueEx = If(IsNumeric(Valeur), CDbl(Valeur).ToString(Globalization.CultureInfo.InvariantCulture), "")
                        Else
                            .ValueEx = Convert.ToString(Valeur)
                        End If
                    End With
                Catch ex As Exception
                    LogError("frmDossier.LoadDossier(ZU " & Zu.Name & ")", ex)
                End Try
            Next
            ' LoadInfosClients reads Commerc and CodeAdr, so it has to run after the data sources
            ' above are filled.
            LoadInfosClients(oDos.CardCode)
            LoadContacts()

            ' UpdateFormByStatus does nothing in find or add mode. OK mode is set first so that it
            ' can lower the form to view mode when the status or rights require it.
            SboForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
            UpdateFormByStatus(SboForm)
            ' A loaded case is not being created, so read-only user fields stay disabled even when
            ' they are mandatory.
            SetZUEditable(False)
            ' After a load the existing code is shown in tCodeDos, and the new-code entry and its
            ' manual switch are hidden.
            SboFormItems.Item("tCodeDos").Visible = True
            SboFormItems.Item("tNewDos").Visible = False
            SboFormItems.Item("cManDoss").Visible = False
            SboFormItems.Item("bNewAct").Enabled = True
            SboFormItems.Item("bActCli").Enabled = True

            LoadMarges(True)
            ' Saving rewrites the case's fees from their grid and its tasks from theirs: the fees
            ' are loaded with the case, and tasks of the previous case are dropped.
            LoadFrais()
            ZeGridTache.DataTable.Rows.Clear()
            LoadPane()
        Catch ex As Exception
            LogError("frmDossier.LoadDossier", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Date in the "yyyyMMdd" form of a date data source; an unset date gives "".
    ''' </summary>
    Private Shared Function DateSBO(ByVal pDate As Date) As String
        ' An uninitialised Date (year 1) and any date before 1900 give "". Any other date gives
        ' eight digits: year, then month, then day.
        If pDate.Year < 1900 Then Return ""
        Return pDate.ToString("yyyyMMdd")
    End Function

    ''' <summary>
    ''' Runs a query on the ADO connection with its values passed as ? parameters, in order.
    ''' </summary>
    Friend Shared Function QueryP(ByVal pSQL As String, ByVal ParamArray pValues() As Object) As ADODB.Recordset
        ' The ? placeholders are filled in order, with the type taken from each value's runtime
        ' type.
        Dim Cmd As New ADODB.Command
        Cmd.ActiveConnection = ADOcnSBO
        Cmd.CommandText = pSQL
        For Each Valeur As Object In pValues
            If TypeOf Valeur Is Integer Then
                ' Integers are sent as 4-byte adInteger and dates as adDBTimeStamp.
                Cmd.Parameters.Append(Cmd.CreateParameter("", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 4, Valeur))
            ElseIf TypeOf Valeur Is Date Then
                Cmd.Parameters.Append(Cmd.CreateParameter("", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, 8, Valeur))
            Else
                ' Any other value, Long and Double included, is sent as its text. The size is at
                ' least 1, so an empty string or Nothing (which becomes "") still gets a valid
                ' parameter.
                Cmd.Parameters.Append(Cmd.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Len(Convert.ToString(Valeur))), Convert.ToString(Valeur)))
            End If
        Next
        ' The recordset returned here is read forward with MoveNext until EOF by the callers in
        ' this class.
        Return Cmd.Execute()
    End Function

    ''' <summary>
    ''' Query result as a value → description list (first column → the others joined by a space).
    ''' </summary>
    Private Shared Function ListeValeurs(ByVal pSQL As String, ByVal ParamArray pValues() As Object) As Dictionary(Of String, String)
        ' The first column gives the key and the other columns are joined by single spaces. A row
        ' ("7", "A", "B") gives "7" → "A B".
        Dim Liste As New Dictionary(Of String, String)
        Dim Rs As ADODB.Recordset = QueryP(pSQL, pValues)
        Do Until Rs.EOF
            Dim Desc As String = ""
            For i As Integer = 1 To Rs.Fields.Count - 1
                ' Trimming at each step means an empty column adds no extra space: ("", "X") gives
                ' "X". A query with a single column gives "" descriptions.
                Desc = (Desc & " " & Convert.ToString(Rs.Fields(i).Value)).Trim
            Next
            ' A key that appears twice keeps the description of its last row.
            Liste(Convert.ToString(Rs.Fields(0).Value)) = Desc
            Rs.MoveNext()
        Loop
        Return Liste
    End Function

#End Region

#Region "Modes"

    ''' <summary>
    ''' Add mode: an empty case with the default valuation switches and the proposed code.
    ''' </summary>
    Private Sub setNewMode()
        ' Add mode is set before ClearFields, and loadParams runs after it, so the valuation
        ' switches start from the general settings.
        SboForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE
        ClearFields()
        loadParams()
        SboUserDataSources.Item("DebDos").ValueEx = DateSBO(Today)
        LoadSynthese(True)
        SetZUEditable(True)
        Dim Manuel As Boolean = False
        ' If the rights check throws, the user is treated as having no right to type a code by
        ' hand.
        Try
            Manuel = (SBOTools.HasAuth("IXVINOR_DossierMan") = "F")
        Catch ex As Exception
        End Try
        SboFormItems.Item("cManDoss").Visible = Manuel
        ' The manual switch starts checked only when the user has the right and DefaultManual is
        ' set, and tNewDos is enabled in exactly the same case.
        SboFormItems.Item("cManDoss").Specific.Checked = Manuel AndAlso DefaultManual
        SboFormItems.Item("tNewDos").Visible = True
        SboFormItems.Item("tNewDos").Enabled = Manuel AndAlso DefaultManual
        SboFormItems.Item("tCodeDos").Visible = False
        ' The counter's code is proposed last, once the department and the manual switch are in
        ' their add-mode state.
        LoadCodeDossier()
    End Sub

    ''' <summary>
    ''' Find mode: an empty form where a case code can be typed or picked.
    ''' </summary>
    Private Sub setFindMode()
        SboForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
        ClearFields()
        SboFormItems.Item("tCodeDos").Visible = True
        SboFormItems.Item("tNewDos").Visible = False
        SboFormItems.Item("cManDoss").Visible = False
        SboForm.ActiveItem = "tCodeDos"
    End Sub

    Private Sub ClearFields()
        ' Only these sources are emptied. The TmpG groupings and the Val* valuation switches are
        ' not in the list and keep their values across cases.
        For Each Uds As String In {"CodeDos", "TypeDoss", "CodeCli", "NomCli", "Contact", "LibDos", "Descript", "Status", "CodeAdr", "Adresse", "DebDos", "FinDos", "Projet", "Commerc", "Respons", "Service", "DateRete", "DocMgEnt"}
            SboUserDataSources.Item(Uds).ValueEx = ""
        Next
        For Each Zu As SD_One_Tools.clsDossier.ZuDossier In ListeZU.Values
            SboUserDataSources.Item(Left("U_" & Zu.Name, 10)).ValueEx = ""
        Next
        CType(SboFormItems.Item("tRetenue").Specific, SAPbouiCOM.EditText).Value = ""
        ' The contact and address lists belong to the previous customer, so they are emptied until
        ' LoadInfosClients refills them.
        FillCombo("cContact", New Dictionary(Of String, String))
        FillCombo("cAdresDos", New Dictionary(Of String, String))
        ' Every grid is emptied, the attachment grid included, so no rows of the previous case
        ' stay on any pane.
        For Each Grille As SAPbouiCOM.Grid In {ZeGridDoc, ZeGridFrais, ZeGridTemp, ZeGridTache, ZeGridMarge, CType(SboFormItems.Item("ZeGridPJ").Specific, SAPbouiCOM.Grid)}
            Grille.DataTable.Rows.Clear()
        Next
        SboFormItems.Item("bNewAct").Enabled = False
        SboFormItems.Item("bActCli").Enabled = False
    End Sub

    ''' <summary>
    ''' Sets the form mode from the case status: a closed or cancelled case, or a user without full
    ''' right on cases, gets view mode. Find and add modes are left alone.
    ''' </summary>
    Private Sub UpdateFormByStatus(ByVal pForm As SAPbouiCOM.Form)
        Try
            ' Find and add modes are never changed here, so LoadDossier sets OK mode before
            ' calling.
            If pForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE OrElse pForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then Exit Sub
            ' Only the value "F" counts as the right. For example, full case rights plus a status
            ' starting with "C" but no IXVINOR_UClosedDos right gives view mode.
            Dim Modifiable As Boolean = (SBOTools.HasAuth("IXVINOR_Dossier") = "F")
            ' Only the first letter is tested. Custom statuses are stored with a "U" prefix by
            ' LoadStaticInfos, so they never add a restriction.
            Select Case Left(SboUserDataSources.Item("Status").ValueEx, 1)
                Case "C" : Modifiable = Modifiable AndAlso SBOTools.HasAuth("IXVINOR_UClosedDos") = "F"
                Case "A" : Modifiable = Modifiable AndAlso SBOTools.HasAuth("IXVINOR_UCanceledDos") = "F"
            End Select
            If Not Modifiable Then
                pForm.Mode = SAPbouiCOM.BoFormMode.fm_VIEW_MODE
            ElseIf pForm.Mode = SAPbouiCOM.BoFormMode.fm_VIEW_MODE Then
                pForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
            End If
        Catch ex As Exception
            LogError("frmDossier.UpdateFormByStatus", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Read-only user fields can be typed only at creation, and then only the mandatory ones.
    ''' </summary>
    Private Sub SetZUEditable(ByVal pAdd As Boolean)
        For Each Zu As SD_One_Tools.clsDossier.ZuDossier In ListeZU.Values
            Try
                ' Enabled when IsReadOnly is not "Y", or while adding when NotNull is "Y". A
                ' read-only mandatory field can be typed only on creation, and a read-only
                ' optional one never. An item that is missing is ignored.
                SboFormItems.Item(Left("EDIT" & Zu.Name, 10)).Enabled = Zu.IsReadOnly <> "Y" OrElse (pAdd AndAlso Zu.NotNull = "Y")
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns the label of the first mandatory field left empty, or "" when all are filled. The
    ''' new code counts only when typed by hand; otherwise SaveDossier takes it from the counter.
    ''' </summary>
    Private Function CheckSaisie() As String
        ' Each entry has the form "UID:label". "cService:Service" checks item cService and returns
        ' "Service" through Substring(UID.Length + 1).
        For Each Champ As String In Champ_Obligatoires
            Dim UID As String = Champ.Split(":"c)(0)
            If UID = "tNewDos" AndAlso Not (SboForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE AndAlso SboFormItems.Item("cManDoss").Specific.Checked) Then Continue For
            Dim Valeur As String
            Dim Spec As Object = SboFormItems.Item(UID).Specific
            ' A combo with nothing selected counts as empty; any other item is read as an
            ' EditText.
            If TypeOf Spec Is SAPbouiCOM.ComboBox Then
                Valeur = If(CType(Spec, SAPbouiCOM.ComboBox).Selected Is Nothing, "", CType(Spec, SAPbouiCOM.ComboBox).Selected.Value)
            Else
                Valeur = CType(Spec, SAPbouiCOM.EditText).Value
            End If
            ' Fields are checked in list order and the first empty one stops the check, so only
            ' one label is reported at a time.
            If Valeur.Trim = "" Then Return Champ.Substring(UID.Length + 1)
        Next
        Return ""
    End Function

#End Region

#Region "Mise en forme"

    ''' <summary>
    ''' The grids take the room left at the right and bottom of the form.
    ''' </summary>
    Private Sub ResizeForm()
        Try
            For Each UID As String In {"ZeGridMarg", "ZeGridDoc", "ZeGridFrai", "ZeGridTemp", "ZeGridSui", "ZeGridPJ"}
                With SboFormItems.Item(UID)
                    ' A grid fills the client area to the right and below its position, minus
                    ' margins. With ClientWidth 800 and Left 20 the width is 765; a very narrow
                    ' form still gets 100 wide and 50 high.
                    .Width = Math.Max(100, SboForm.ClientWidth - .Left - 15)
                    .Height = Math.Max(50, SboForm.ClientHeight - .Top - 45)
                End With
            Next
        Catch ex As Exception
            LogError("frmDossier.ResizeForm", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates, for each user field of the case (clsDossier.GetListOfZuDossier), a data source
    ''' "U_"+name and a field "EDIT"+name (both cut to 10 characters) with its label, on the
    ''' "Généralités" pane (display type GEN) or the user fields pane 8.
    ''' </summary>
    Private Sub LoadZUDossier()
        Try
            ' The list of user fields is replaced on each call. With no user fields, no item or
            ' data source is created.
            ListeZU = SD_One_Tools.clsDossier.GetListOfZuDossier()
            If ListeZU.Count = 0 Then Exit Sub
            Dim Defs As New Dictionary(Of String, Object())
            ' Field type and size from the field definitions.
            Dim Rs As ADODB.Recordset = QueryP("SELECT ""AliasID"", ""TypeID"", ""EditSize"" FROM CUFD WHERE ""TableID"" = ?", "@IXVINOR_DOSSIER")
            Do Until Rs.EOF
                Defs(Convert.ToString(Rs.Fields(0).Value)) = {Convert.ToString(Rs.Fields(1).Value), Rs.Fields(2).Value}
                Rs.MoveNext()
            Loop

            ' Pane 8 starts under the folders; the GEN pane under its lowest item.
            Dim X As Integer = SboFormItems.Item("Fold1").Left + 5
            Dim TopZU As Integer = SboFormItems.Item("Fold1").Top + SboFormItems.Item("Fold1").Height + 10
            Dim TopGen As Integer = TopZU
            ' TopGen ends below the lowest item shown only on pane 1. An item at Top 300 with
            ' Height 14 moves it to 319 when that is lower.
            For i As Integer = 0 To SboFormItems.Count - 1
                With SboFormItems.Item(i)
                    If .FromPane = 1 AndAlso .ToPane = 1 Then TopGen = Math.Max(TopGen, .Top + .Height + 5)
                End With
            Next

            For Each Zu As SD_One_Tools.clsDossier.ZuDossier In ListeZU.Values
                ' A user field with no definition row is treated as alphanumeric with size 50.
                Dim Def As Object() = If(Defs.ContainsKey(Zu.Name), Defs(Zu.Name), New Object() {"A", 50})
                Dim Pane As Integer = If(Zu.DisplayType = "GEN", 1, 8)
                Dim Y As Integer = If(Pane = 1, TopGen, TopZU)
                Dim UdsUID As String = Left("U_" & Zu.Name, 10)
                ' D becomes a date source, B an amount, N a long number and M long text. Any other
                ' type is short text with its EditSize clamped to 1..254, so 0 gives 1 and 500
                ' gives 254.
                Select Case Def(0)
                    Case "D" : SboUserDataSources.Add(UdsUID, SAPbouiCOM.BoDataType.dt_DATE, 0)
                    Case "B" : SboUserDataSources.Add(UdsUID, SAPbouiCOM.BoDataType.dt_SUM, 0)
                    Case "N" : SboUserDataSources.Add(UdsUID, SAPbouiCOM.BoDataType.dt_LONG_NUMBER, 0)
                    Case "M" : SboUserDataSources.Add(UdsUID, SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
                    Case Else : SboUserDataSources.Add(UdsUID, SAPbouiCOM.BoDataType.dt_SHORT_TEXT, Math.Min(254, Math.Max(1, CInt(Val(Convert.ToString(Def(1)))))))
                End Select

                ' When clsUFD1.FieldValues returns any entries, the field becomes a combo with
                ' those values. Otherwise it is a plain edit box.
                Dim Valeurs As Dictionary(Of String, String) = clsUFD1.FieldValues("@IXVINOR_DOSSIER", Zu.Name)
                Dim oItem As SAPbouiCOM.Item = SboFormItems.Add(Left("EDIT" & Zu.Name, 10), If(Valeurs.Count > 0, SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX, SAPbouiCOM.BoFormItemTypes.it_EDIT))
                ' The label sits at X and is 150 wide, and the field starts 155 to the right of
                ' it. Each added pair moves its pane's next row down by 16.
                oItem.Left = X + 155 : oItem.Top = Y : oItem.Width = 150 : oItem.Height = 14
                oItem.FromPane = Pane : oItem.ToPane = Pane
                ' Binding to the user data source lets LoadDossier, ClearFields and SaveDossier
                ' work through the data source, not the item.
                oItem.Specific.DataBind.SetBound(True, "", UdsUID)
                If Valeurs.Count > 0 Then
                    oItem.DisplayDesc = True
                    For Each Vv As KeyValuePair(Of String, String) In Valeurs
                        CType(oItem.Specific, SAPbouiCOM.ComboBox).ValidValues.Add(Vv.Key, Vv.Value)
                    Next
                End If
                Dim oLabel As SAPbouiCOM.Item = SboFormItems.Add(Left("LZU" & Zu.Name, 10), SAPbouiCOM.BoFormItemTypes.it_STATIC)
                oLabel.Left = X : oLabel.Top = Y : oLabel.Width = 150 : oLabel.Height = 14
                oLabel.FromPane = Pane : oLabel.ToPane = Pane
                ' LinkTo ties the label to its field item.
                oLabel.LinkTo = oItem.UniqueID
                CType(oLabel.Specific, SAPbouiCOM.StaticText).Caption = Zu.Description

                If Pane = 1 Then
                    TopGen += 16
                    ' The flag records that at least one user field was placed on the general
                    ' pane.
                    HasGenZuAdded = True
                Else
                    TopZU += 16
                End If
            Next
        Catch ex As Exception
            LogError("frmDossier.LoadZUDossier", ex)
        End Try
    End Sub

    Private Sub FillCombo(ByVal pUID As String, ByVal pValues As Dictionary(Of String, String))
        ' DisplayDesc makes the combo show descriptions while storing keys.
        SboFormItems.Item(pUID).DisplayDesc = True
        Dim oCombo As SAPbouiCOM.ComboBox = SboFormItems.Item(pUID).Specific
        ' Removing index 0 until the list is empty clears the combo before the new values are
        ' added in dictionary order.
        While oCombo.ValidValues.Count > 0
            oCombo.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
        End While
        For Each Vv As KeyValuePair(Of String, String) In pValues
            oCombo.ValidValues.Add(Vv.Key, Vv.Value)
        Next
    End Sub

    ''' <summary>
    ''' Fills the lists of the form and restores the time grouping the user chose last.
    ''' </summary>
    Private Sub LoadStaticInfos()
        Try
            FillCombo("cTypeDoss", ListeValeurs("SELECT ""Code"", ""Name"" FROM ""@IXVINOR_DOSSIERSTYPE"""))
            ' W, O, C and A are the built-in statuses. A custom code "1" is added as "U1", so it
            ' cannot clash with them.
            Dim Statuts As New Dictionary(Of String, String) From {{"W", "Non accepté"}, {"O", "En cours"}, {"C", "Clôturé"}, {"A", "Annulé"}}
            ' Custom statuses are stored without their "U" prefix.
            For Each Vv As KeyValuePair(Of String, String) In ListeValeurs("SELECT ""Code"", ""Name"" FROM ""@IXVINOR_DOSSIERSTATUS""")
                Statuts("U" & Vv.Key) = Vv.Value
            Next
            FillCombo("cStatDos", Statuts)
            FillCombo("cService", ListeValeurs("SELECT ""Code"", ""Name"" FROM OUDP"))
            ' Employees are listed by empID, with the first name followed by the upper-cased last
            ' name.
            FillCombo("cOwner", ListeValeurs("SELECT ""empID"", ""firstName"", UPPER(""lastName"") FROM OHEM"))
            FillCombo("cComercial", ListeValeurs("SELECT ""SlpCode"", ""SlpName"" FROM OSLP"))
            FillCombo("cProjet", clsOPRJ.ProjectsActiveOrInDossier())
            Dim Groupes As New Dictionary(Of String, String) From {{"", "Aucun"}, {"CardCode", "Partenaire"}, {"Statut", "Statut"}, {"Salarie", "Salarié"}, {"Date", "Date"}}
            For i As Integer = 1 To 3
                FillCombo("cTmpG" & i, Groupes)
                ' The grouping the user saved last is restored. With no saved setting, the data
                ' source keeps its current value.
                SboUserDataSources.Item("TmpG" & i).ValueEx = IXVINOR_ClassLib.Objets.LocalGetSetting("SD-One", "Dossier.Temps", "G" & i, SboUserDataSources.Item("TmpG" & i).ValueEx)
            Next
            FillCombo("cTyMargDoc", New Dictionary(Of String, String) From {{"17", "Commande"}, {"23", "Devis"}})
            FillCombo("cRegMethod", New Dictionary(Of String, String) From {{"Aucun", "Article"}, {"Projet", "Projet"}, {"Profit", "Centre de profit"}, {"Four", "Fournisseur"}, {"FrnName", "Nom du fournisseur"}, {"GrpArt", "Groupe article"}, {"Spec", "Spécifique"}})
            ' The empty key "Tous" comes first and means no type filter. A key found in more than
            ' one list keeps the description of the last list.
            Dim Types As New Dictionary(Of String, String) From {{"", "Tous"}}
            For Each Liste As Dictionary(Of String, String) In {ListOfSalesDocType, ListOfPurchasesDocType, ListOfStockDocType}
                For Each Vv As KeyValuePair(Of String, String) In Liste
                    Types(Vv.Key) = Vv.Value
                Next
            Next
            FillCombo("cTypeDoc", Types)
        Catch ex As Exception
            LogError("frmDossier.LoadStaticInfos", ex)
        End Try
    End Sub

#End Region

#Region "Client"

    ''' <summary>
    ''' Customer name, sales employee when none is set, and the customer's ship-to addresses; the
    ''' customer's default one is taken when the current one is not the customer's.
    ''' </summary>
    Private Sub LoadInfosClients(ByVal pCardCode As String)
        Try
            Dim AdrDefaut As String = ""
            Dim Rs As ADODB.Recordset = QueryP("SELECT ""CardName"", ""SlpCode"", ""ShipToDef"" FROM OCRD WHERE ""CardCode"" = ?", pCardCode)
            If Not Rs.EOF Then
                SboUserDataSources.Item("NomCli").ValueEx = Convert.ToString(Rs.Fields(0).Value)
                ' The customer's sales employee is used only when the case has none, so a case's
                ' own choice is kept.
                If SboUserDataSources.Item("Commerc").ValueEx = "" Then SboUserDataSources.Item("Commerc").ValueEx = Convert.ToString(Rs.Fields(1).Value)
                AdrDefaut = Convert.ToString(Rs.Fields(2).Value)
            End If
            ' The address name is both key and description, and only ship-to ('S') addresses are
            ' listed.
            Dim Adresses As Dictionary(Of String, String) = ListeValeurs("SELECT ""Address"", ""Address"" FROM CRD1 WHERE ""CardCode"" = ? AND ""AdresType"" = 'S'", pCardCode)
            FillCombo("cAdresDos", Adresses)
            ' If the case's address is not one of this customer's, the customer's default ship-to
            ' address is taken, then the first listed one, then "". InfosAdresse then rebuilds the
            ' text.
            If Not Adresses.ContainsKey(SboUserDataSources.Item("CodeAdr").ValueEx) Then
                If Not Adresses.ContainsKey(AdrDefaut) Then AdrDefaut = If(Adresses.Count > 0, Adresses.Keys.First, "")
                SboUserDataSources.Item("CodeAdr").ValueEx = AdrDefaut
                InfosAdresse()
            End If
        Catch ex As Exception
            LogError("frmDossier.LoadInfosClients", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Address text of the chosen ship-to address of the customer.
    ''' </summary>
    Private Sub InfosAdresse()
        Try
            Dim Texte As String = ""
            Dim Rs As ADODB.Recordset = QueryP("SELECT ""Street"", ""City"", ""Country"" FROM CRD1 WHERE ""CardCode"" = ? AND ""Address"" = ? AND ""AdresType"" = 'S'", SboUserDataSources.Item("CodeCli").ValueEx, SboUserDataSources.Item("CodeAdr").ValueEx)
            If Not Rs.EOF Then
                For i As Integer = 0 To 2
                    ' Non-empty street, city and country are joined by line breaks. An empty
                    ' street gives "City" + newline + "Country", and no matching row gives "".
                    If Convert.ToString(Rs.Fields(i).Value).Trim <> "" Then Texte &= If(Texte = "", "", vbCrLf) & Convert.ToString(Rs.Fields(i).Value).Trim
                Next
            End If
            SboUserDataSources.Item("Adresse").ValueEx = Texte
        Catch ex As Exception
            LogError("frmDossier.InfosAdresse", ex)
        End Try
    End Sub

#End Region

#Region "Documents"

    ''' <summary>
    ''' Fills the document list of the case from the pane-3 filters (sales, purchase, stock, open,
    ''' closed, type, dates), one row per document or per line, sorted on pSortCol.
    ''' </summary>
    Private Sub LoadDocuments(Optional ByVal pSortCol As String = "Date")
        Try
            Dim Ds As SAPbouiCOM.UserDataSources = SboUserDataSources
            For Each Cle As String In {"DocOpen", "DocClosed", "DetailDoc", "DocAchat", "DocVentes", "DocStock"}
                ' The filter switches are saved each time the list is loaded.
                IXVINOR_ClassLib.Objets.LocalSaveSetting("SD-One", "frmDossier.SavedData", Cle, Ds.Item(Cle).ValueEx)
            Next
            Dim Types As New List(Of String)
            ' Types holds SQL fragments, one per checked family, that are joined inside the IN
            ' clause below.
            If Ds.Item("DocVentes").ValueEx = "Y" Then Types.Add(SQLFiltre_SalesDocs)
            If Ds.Item("DocAchat").ValueEx = "Y" Then Types.Add(SQLFiltre_PurDocs)
            If Ds.Item("DocStock").ValueEx = "Y" Then Types.Add(SQLFiltre_StockDocs)
            ' Nothing can match when no family is checked, the user may see no object type, or
            ' neither open nor closed is checked. The grid is then emptied without querying.
            If Types.Count = 0 OrElse ListObjAccess = "" OrElse (Ds.Item("DocOpen").ValueEx <> "Y" AndAlso Ds.Item("DocClosed").ValueEx <> "Y") Then
                ZeGridDoc.DataTable.Rows.Clear()
                Exit Sub
            End If
            ' Exec_PrepareListDocDossier runs for the case code before the IXVINOR_SD1_ListeDocs
            ' view is read.
            Exec_PrepareListDocDossier(Ds.Item("CodeDos").ValueEx)

            ' In detail mode there is one row per document line with article, quantity and line
            ' total. Otherwise the line totals are summed per document by the GROUP BY added
            ' below.
            Dim Detail As Boolean = (Ds.Item("DetailDoc").ValueEx = "Y")
            Dim Valeurs As New List(Of Object) From {Ds.Item("CodeDos").ValueEx}
            Dim SQL As String = "SELECT v.""ObjType"" AS ""Type Document"", v.""DocEntry"" AS "">"", v.""DocNum"" AS ""N° Document"", v.""DocDate"" AS ""Date"", v.""CardCode"" AS ""Code Partenaire"", v.""CardName"" AS ""Partenaire"", " &
                If(Detail, "v.""ItemCode"" AS ""Article"", v.""Quantity"" AS ""Quantité"", v.""LineTotal"" AS ""Total""", "SUM(v.""LineTotal"") AS ""Total""") &
                " FROM ""IXVINOR_SD1_ListeDocs"" v WHERE v.""U_IXVINOR_Dossier"" = ? AND v.""ObjType"" IN (" & String.Join(",", Types) & ")" &
                " AND (LEFT(v.""ObjType"", 3) IN (" & ListObjAccess & ") OR v.""ObjType"" IN (" & ListObjAccess & "))"
            ' With only "closed" checked, rows whose line or document is closed are kept. With
            ' only "open" checked, both must be open. With both checked, no status filter is
            ' added.
            If Ds.Item("DocOpen").ValueEx <> "Y" Then SQL &= " AND (v.""LineStatus"" = 'C' OR v.""DocStatus"" = 'C')"
            If Ds.Item("DocClosed").ValueEx <> "Y" Then SQL &= " AND v.""LineStatus"" = 'O' AND v.""DocStatus"" = 'O'"
            Dim oType As SAPbouiCOM.ValidValue = CType(SboFormItems.Item("cTypeDoc").Specific, SAPbouiCOM.ComboBox).Selected
            ' The "Tous" entry (empty key) adds no type filter. Each value added to Valeurs
            ' follows the order of its ? in the SQL.
            If oType IsNot Nothing AndAlso oType.Value <> "" Then
                SQL &= " AND v.""ObjType"" = ?"
                Valeurs.Add(oType.Value)
            End If
            Dim Jour As Date
            ' Only an exact yyyyMMdd text sets a bound. An empty or unreadable date field leaves
            ' that side of the range open.
            If Date.TryParseExact(CType(SboFormItems.Item("tDebDoc").Specific, SAPbouiCOM.EditText).Value, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, Jour) Then
                SQL &= " AND v.""DocDate"" >= ?"
                Valeurs.Add(Jour)
            End If
            If Date.TryParseExact(CType(SboFormItems.Item("tFinDoc").Specific, SAPbouiCOM.EditText).Value, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, Jour) Then
                SQL &= " AND v.""DocDate"" <= ?"
                Valeurs.Add(Jour)
            End If
            If Not Detail Then SQL &= " GROUP BY v.""ObjType"", v.""DocEntry"", v.""DocNum"", v.""DocDate"", v.""CardCode"", v.""CardName"""
            ' The sort column is quoted with its inner quotes doubled and names an alias of the
            ' select list, so "Date" gives ORDER BY "Date".
            SQL &= " ORDER BY """ & pSortCol.Replace("""", """""") & """"

            ' The grid's data table is filled from the parameterised query.
            SBOTools.UI.Grid.LoadFromRecordset(ZeGridDoc.DataTable, QueryP(SQL, Valeurs.ToArray))
            ZeGridDoc.Columns.Item("Type Document").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
            With CType(ZeGridDoc.Columns.Item("Type Document"), SAPbouiCOM.ComboBoxColumn)
                .DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                ' The document type names are added only while the column has none, so reloading
                ' the list does not add them twice.
                If .ValidValues.Count = 0 Then
                For Each Liste As Dictionary(Of String, String) In {ListOfSalesDocType, ListOfPurchasesDocType, ListOfStockDocType}
                    For Each Vv As KeyValuePair(Of String, String) In Liste
                        .ValidValues.Add(Vv.Key, Vv.Value)
                    Next
                Next
                End If
            End With
            ' Object type "2" puts a business partner link arrow on the partner code column.
            CType(ZeGridDoc.Columns.Item("Code Partenaire"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"
            For Each Colonne As SAPbouiCOM.GridColumn In ZeGridDoc.Columns
                ' Every column is made read-only.
                Colonne.Editable = False
            Next
            SBOTools.SetRightJustifiedColumns(ZeGridDoc)
            ZeGridDoc.AutoResizeColumns()
        Catch ex As Exception
            LogError("frmDossier.LoadDocuments", ex)
        End Try
    End Sub

#End Region

#Region "Contrôle des documents"

    ''' <summary>
    ''' Save check of a document form (header and lines of matrix pMatrixUID): every case code must
    ''' exist, and a closed or cancelled case takes only users with the matching right.
    ''' </summary>
    Public Shared Sub checkDossierVentes(ByVal pFormUID As String, ByRef pBubbleEvent As Boolean, ByVal pMatrixUID As String)
        Try
            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
            Dim Codes As New List(Of String)
            ' The case code of the header is read from the first DB data source. A form without
            ' that field is skipped without error.
            Try
                Codes.Add(oForm.DataSources.DBDataSources.Item(0).GetValue("U_IXVINOR_Dossier", 0).Trim)
            Catch ex As Exception
            End Try
            Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item(pMatrixUID).Specific
            ' Matrix rows are numbered from 1.
            For Ligne As Integer = 1 To oMatrix.RowCount
                Codes.Add(CType(oMatrix.Columns.Item("U_IXVINOR_Dossier").Cells.Item(Ligne).Specific, SAPbouiCOM.EditText).Value.Trim)
            Next
            ' Each distinct code is checked once, and empty codes are allowed.
            For Each Code As String In Codes.Distinct
                If Code = "" Then Continue For
                Dim Statut As String
                Try
                    ' An exception from the constructor is taken as an unknown code, and the save
                    ' is cancelled with a message.
                    Statut = New SD_One_Tools.clsDossier(Code).Status
                Catch ex As Exception
                    SBOapp.MessageBox("Le dossier " & Code & " n'existe pas.")
                    pBubbleEvent = False
                    Exit Sub
                End Try
                ' As in UpdateFormByStatus, only a status whose first letter is C or A needs the
                ' matching right, and only "F" grants it.
                If (Left(Statut, 1) = "C" AndAlso SBOTools.HasAuth("IXVINOR_UClosedDos") <> "F") OrElse (Left(Statut, 1) = "A" AndAlso SBOTools.HasAuth("IXVINOR_UCanceledDos") <> "F") Then
                    SBOapp.MessageBox("Le dossier " & Code & " est " & If(Left(Statut, 1) = "C", "clôturé", "annulé") & " : vous n'êtes pas autorisé à y affecter des documents.")
                    pBubbleEvent = False
                    Exit Sub
                End If
            Next
        Catch ex As Exception
            ' An unexpected error is logged and leaves pBubbleEvent as it was received.
            LogError("frmDossier.checkDossierVentes", ex)
        End Try
    End Sub

#End Region

End Class
