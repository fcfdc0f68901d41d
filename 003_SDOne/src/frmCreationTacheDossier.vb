' Shows a form for adding a sub-task to a dossier. Load builds the form from an SRF template under
' a unique UID, keeps the dossier code and the calling form's UID in extra user data sources, and
' fills the combo boxes through LoadComboBox. itemEvent handles the form's events: choosing a
' partner, choosing a parent task (which proposes an order), choosing an activity type (which
' reloads subjects), and pressing the OK button. CreationTache adds the task to the IXVINOR_TACHE
' user table, inserts its tracking row into @IXVINOR_SUIVITACHE through ADO, refreshes the dossier
' form and closes. The counter and error fields are Shared, so every open form of this kind uses
' the same ones.
Imports System.Xml
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_ClassLib.Objets

Public Class frmCreationTacheDossier
    ''' <summary>
    ''' Only ever incremented, so each Load call gets its own form UID and several of these forms
    ''' can be open at the same time.
    ''' </summary>
    Private Shared IXVINOR_CreaTacheDos As Integer = 0

    ''' <summary>
    ''' Result code of the last oTache.Add. A nonzero value is turned into a message in sErr through
    ''' GetLastError.
    ''' </summary>
    Private Shared lRetCode As Integer = 0
    Private Shared sErr As String = ""


    ''' <summary>
    ''' dossier goes into codeDoss and sFormDossier into formDoss. CreationTache reads both back:
    ''' codeDoss for its queries and insert, formDoss to refresh the calling form.
    ''' </summary>
    Public Shared Sub Load(ByVal dossier As String, ByVal sFormDossier As String)
        Dim sFormUID As String
        Dim oXmlDoc As New XmlDocument()
        Dim oForm As SAPbouiCOM.Form
        Dim oCondition As SAPbouiCOM.Condition
        Dim oConditions As SAPbouiCOM.Conditions
        Try
            ' The UID uses the counter before it is incremented. The first form is IXVINOR_CTD0,
            ' the third IXVINOR_CTD2.
            sFormUID = "IXVINOR_CTD" & IXVINOR_CreaTacheDos.ToString
            IXVINOR_CreaTacheDos += 1
            oXmlDoc = IXVINOR_SBOClass.SBOTools.LoadAndCleanSRF(AppPath & "frmCreationTachesDossier.srf")
            oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = sFormUID

            ' Resizes the template's user data sources before the form exists. IdTache and
            ' TacheSup take the task code length, and Partenaire takes the card code length.
            For Each oItemTmp As XmlNode In oXmlDoc.SelectSingleNode("/Application/forms/action/form/datasources/userdatasources/action").ChildNodes
                Select Case oItemTmp.Attributes("uid").Value
                    Case "IdTache", "TacheSup"
                        oItemTmp.Attributes("size").Value = SizeOfCodeTU
                    Case "Partenaire"
                        oItemTmp.Attributes("size").Value = SizeOfCardCode
                End Select
            Next

            ' The form exists only after this call, so the lookup by UID must come after it.
            SBOapp.LoadBatchActions(oXmlDoc.InnerXml)

            oForm = SBOforms.Item(sFormUID)

            With oForm
                .Freeze(True)
                ' codeDoss and formDoss are not in the template. They are added here as
                ' 20-character text sources.
                .DataSources.UserDataSources.Add("codeDoss", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 20)
                .DataSources.UserDataSources.Item("codeDoss").ValueEx = dossier
                .DataSources.UserDataSources.Add("formDoss", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 20)
                .DataSources.UserDataSources.Item("formDoss").ValueEx = sFormDossier
                ' Six menu entries are switched off for this form only.
                .EnableMenu("1281", False)
                .EnableMenu("1291", False)
                .EnableMenu("1282", False)
                .EnableMenu("1289", False)
                .EnableMenu("1290", False)
                .EnableMenu("1288", False)
            End With
            LoadComboBox(sFormUID)

            'On filtre le "partenaire" sur les fournisseurs
            oConditions = SBOapp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_Conditions)
            oCondition = oConditions.Add
            oCondition.Alias = "CardType"
            oCondition.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            oCondition.CondVal = "S"

            oForm.ChooseFromLists.Item("CFLPart").SetConditions(oConditions)
            oForm.Freeze(False)
        Catch ex As Exception
            SetStatusBarMessage("SD-One : frmCreationTacheDossier.Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches the form's item events by event type and then by item UID. Any exception is
    ''' logged, not rethrown.
    ''' </summary>
    Public Shared Sub itemEvent(ByVal sformUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Dim oRS As SAPbobsCOM.Recordset
        Try
            Select Case CType(pEvent.EventType, BoEventTypes)
                Case BoEventTypes.et_CHOOSE_FROM_LIST
                    If pEvent.ItemUID = "tCardCode" Then
                        ChooseFromList_CodeCli(sformUID, pEvent)
                    End If
                Case BoEventTypes.et_ITEM_PRESSED
                    Select Case pEvent.ItemUID
                        ' CreationTache closes the form once the task and its tracking line are
                        ' saved.
                        Case "1"
                            CreationTache(sformUID)
                    End Select
                Case BoEventTypes.et_COMBO_SELECT
                    Select Case pEvent.ItemUID
                        Case "cFiltre"
                            ' Copies the filter value into TacheSup and reruns LoadComboBox.
                            ' LoadComboBox fills only empty combos, so the existing entries stay
                            ' and only the defaults are applied again.
                            SBOforms.Item(sformUID).DataSources.UserDataSources.Item("TacheSup").ValueEx = SBOforms.Item(sformUID).DataSources.UserDataSources.Item("Filtre").ValueEx
                            LoadComboBox(sformUID)
                        Case "cTacheSup"
                            ' With no parent task, the order is reset to 0 and locked. With a
                            ' parent, an order is proposed from that parent's existing children
                            ' and the field is unlocked.
                            If SBOforms.Item(sformUID).DataSources.UserDataSources.Item("TacheSup").ValueEx = "" Then
                                SBOforms.Item(sformUID).DataSources.UserDataSources.Item("Ordre").Value = 0
                                SBOforms.Item(sformUID).Items.Item("tOrdre").Enabled = False
                            Else
                                oRS = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
                                oRS.DoQuery("Select Max(""U_Ordre"") from ""@IXVINOR_TACHE"" where ""U_TacheSup""='" & _
                                            Replace(SBOforms.Item(sformUID).DataSources.UserDataSources.Item("TacheSup").ValueEx, "'", "''") & "'")

                                ' The proposal is the highest sibling order plus 10. For example,
                                ' siblings at 10, 20 and 30 give 40. No sibling, or a maximum of 0
                                ' or less, gives 10.
                                If oRS.EoF = False AndAlso oRS.Fields.Item(0).Value > 0 Then
                                    SBOforms.Item(sformUID).DataSources.UserDataSources.Item("Ordre").Value = oRS.Fields.Item(0).Value + 10
                                Else
                                    SBOforms.Item(sformUID).DataSources.UserDataSources.Item("Ordre").Value = 10
                                End If

                                SBOforms.Item(sformUID).Items.Item("tOrdre").Enabled = True
                            End If
                        Case "cbType"
                            LoadSujet(sformUID)
                    End Select
                Case BoEventTypes.et_DOUBLE_CLICK
                    Select Case pEvent.ItemUID
                        Case "tContenus"
                            ' Opens the free-text editor with this form's UID, the tContenus item
                            ' and its current text. The form is then put in update mode.
                            frmTexteLibre.load(sformUID, pEvent.ItemUID, "", 0, SBOforms.Item(sformUID).Items.Item(pEvent.ItemUID).Specific.Value.ToString)
                            SBOforms.Item(sformUID).Mode = BoFormMode.fm_UPDATE_MODE

                    End Select
            End Select
        Catch ex As Exception
            LogError("frmTaches.itemEvent", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the parent-task, status, service, responsible and activity-type combos. Each combo is
    ''' filled only while it has no valid values, so repeated calls add no duplicates. The
    ''' preselections of service, responsible and type run again on every call.
    ''' </summary>
    Public Shared Sub LoadComboBox(ByVal sFormUID As String)
        Dim oCombo, oRespons As SAPbouiCOM.ComboBox
        Dim oRecordset As SAPbobsCOM.Recordset
        Dim sSQL As String
        Dim tmpDate As Date

        oCombo = SBOforms.Item(sFormUID).Items.Item("cTacheSup").Specific
        oRecordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        ' Parent-task candidates are the tasks already tracked in this dossier whose task record
        ' has no parent. The label is the tracking row's description, or the task's own
        ' description when the tracking one is empty.
        sSQL = "SELECT T0.""U_Tache"" AS ""Tache"", " & _
                "CASE WHEN COALESCE(T0.""U_Description"",'') = '' THEN T1.""U_Description"" ELSE T0.""U_Description"" END AS ""Description"" " & _
                "FROM ""@IXVINOR_SUIVITACHE"" T0 " & _
                "INNER JOIN ""@IXVINOR_TACHE"" T1 ON T0.""U_Tache"" = T1.""Code"" " & _
                "WHERE COALESCE(T1.""U_TacheSup"",'') = '' AND T0.""U_Dossier"" = '" & Replace(SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("codeDoss").ValueEx.ToString, "'", "''") & "'"
        If oCombo.ValidValues.Count = 0 Then
            oRecordset.DoQuery(sSQL)
            While Not oRecordset.EoF
                oCombo.ValidValues.Add(oRecordset.Fields.Item("Tache").Value.ToString, oRecordset.Fields.Item("Description").Value.ToString)
                oRecordset.MoveNext()
            End While
        End If

        ' Frees the parent-task combo's COM object before the variable is reused for cbStatus.
        System.Runtime.InteropServices.Marshal.ReleaseComObject(oCombo)

        oCombo = SBOforms.Item(sFormUID).Items.Item("cbStatus").Specific
        sSQL = "SELECT ""Code"", ""Name"" FROM ""@IXVINOR_TACHESTATUS"""
        If oCombo.ValidValues.Count = 0 Then
            oRecordset.DoQuery(sSQL)
            While Not oRecordset.EoF
                oCombo.ValidValues.Add(oRecordset.Fields.Item("Code").Value, oRecordset.Fields.Item("Name").Value.ToString)
                oRecordset.MoveNext()
            End While
        End If

        tmpDate = Now

        'Choix du service / Responsable
        oRecordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        ' The current user's OUSR row decides which departments are listed. If the user has no
        ' row, the recordset is already at its end and cService receives no entries.
        oRecordset.DoQuery("select ""U_IXVINOR_AllDossier"", ""Department"" from OUSR where ""USER_CODE""='" & Replace(SBOcomp.UserName, "'", "''") & "'")
        If oRecordset.EoF = False Then
            ' Users whose U_IXVINOR_AllDossier is "N" see only their own department. Other users
            ' see every department.
            If oRecordset.Fields.Item("U_IXVINOR_AllDossier").Value.ToString = "N" Then
                oRecordset.DoQuery("select ""Code"", ""Name"" from OUDP where ""Code""='" & Replace(oRecordset.Fields.Item("Department").Value.ToString, "'", "''") & "'")
            Else
                oRecordset.DoQuery("select ""Code"", ""Name"" from OUDP")
            End If
        End If

        SBOforms.Item(sFormUID).Items.Item("cService").DisplayDesc = True
        oRespons = SBOforms.Item(sFormUID).Items.Item("cService").Specific
        If oRespons.ValidValues.Count = 0 Then
            While Not oRecordset.EoF
                oRespons.ValidValues.Add(oRecordset.Fields.Item(0).Value.ToString, oRecordset.Fields.Item(1).Value.ToString)
                oRecordset.MoveNext()
            End While
        End If

        'sélection par défaut du service
        If oRespons.ValidValues.Count = 1 Then
            SBOforms.Item(sFormUID).DataSources.UserDataSources.Item(oRespons.DataBind.Alias).ValueEx = oRespons.ValidValues.Item(0).Value.ToString
        End If

        oRespons = SBOforms.Item(sFormUID).Items.Item("cRespons").Specific
        'cRespons
        If oRespons.ValidValues.Count = 0 Then
            oRecordset.DoQuery("select ""empID"", ""firstName"",""lastName"" from OHEM")
            While Not oRecordset.EoF
                ' Each label is the employee's first name, a space and the last name in upper
                ' case. The value is the empID.
                oRespons.ValidValues.Add(oRecordset.Fields.Item(0).Value.ToString, oRecordset.Fields.Item(1).Value.ToString & " " & oRecordset.Fields.Item(2).Value.ToString.ToUpper)
                oRecordset.MoveNext()
            End While
        End If

        ' Preselects as responsible the employee linked to the logged-in user through OHEM.userId
        ' and OUSR.USERID. Nothing is selected when no employee is linked.
        oRecordset.DoQuery("select ""empID"" from OHEM inner Join OUSR on OUSR.""USERID""=OHEM.""userId"" where OUSR.""USER_CODE""='" & Replace(SBOcomp.UserName, "'", "''") & "'")
        If oRecordset.EoF = False Then
            oRespons.SelectExclusive(oRecordset.Fields.Item(0).Value.ToString, BoSearchKey.psk_ByValue)
        End If

        'Gestion des activités
        oCombo = SBOforms.Item(sFormUID).Items.Item("cbType").Specific
        If oCombo.ValidValues.Count = 0 Then
            oRecordset.DoQuery("SELECT ""Code"", ""Name"" FROM OCLT")
            While Not oRecordset.EoF
                oCombo.ValidValues.Add(oRecordset.Fields.Item("Code").Value, oRecordset.Fields.Item("Name").Value)
                oRecordset.MoveNext()
            End While
        End If
        ' The combo's ExpandType is set only when this version comparison holds.
        If SBOcomp.Version >= "882000" Then
            oCombo.ExpandType = BoExpandType.et_DescriptionOnly
        End If
        SBOforms.Item(sFormUID).Items.Item("cbType").DisplayDesc = True

        ' Selects the entry whose value is "-1" in the activity-type combo.
        oCombo.SelectExclusive("-1", SAPbouiCOM.BoSearchKey.psk_ByValue)

    End Sub

    ''' <summary>
    ''' Clears Partenaire first, so a choice with no selected objects leaves it empty. When several
    ''' rows are selected, each one overwrites the last, so the first column of the last row
    ''' remains.
    ''' </summary>
    Private Shared Sub ChooseFromList_CodeCli(ByVal pformUID As String, ByRef pevent As SAPbouiCOM.ItemEvent)
        Try
            SBOapp.Forms.Item(pformUID).DataSources.UserDataSources.Item("Partenaire").ValueEx = ""
            If Not pevent Is Nothing AndAlso Not pevent.SelectedObjects Is Nothing Then
                For i As Integer = 0 To CType(pevent, SAPbouiCOM.ChooseFromListEvent).SelectedObjects.Rows.Count - 1
                    SBOapp.Forms.Item(pformUID).DataSources.UserDataSources.Item("Partenaire").ValueEx = pevent.SelectedObjects.GetValue(0, i)
                Next i
            End If
        Catch ex As Exception
            LogError("frmTaches.ChooseFromList_Codecli", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Validates the form, then writes the task and its tracking row in that order. It stops with a
    ''' status bar message on a missing parent task, a missing code, a label over 60 characters or a
    ''' failed Add. The form closes only after both rows are saved.
    ''' </summary>
    Private Shared Sub CreationTache(ByVal sFormUID As String)
        Dim oTache As UserTable
        Dim oFieldsWA As Recordset
        Dim oRecordset As Recordset
        Dim sCardCode, sContact, sContenus, sCommentaire As String
        Dim dtDebut, dtFin, dtFinPrev As Date
        Dim sStat, sLibelle, sService, sResponsable, sTache, sTacheSup As String
        Dim sInsert As String
        Dim iOrdre, iNumAct, iTypeAct, iSujet As Integer
        Dim tomb As SAPbobsCOM.SBObob

        oRecordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        oFieldsWA = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)

        Try
            sTacheSup = SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("TacheSup").ValueEx
            If sTacheSup = "" Then
                SetStatusBarMessage("Veuillez mettre une tâche supérieure.", BoMessageTime.bmt_Medium, True)
                Exit Sub
            End If

            sTache = SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("IdTache").ValueEx
            If sTache = "" Then
                SetStatusBarMessage("Veuillez mettre un code tâche.", BoMessageTime.bmt_Medium, True)
                Exit Sub
            End If

            sLibelle = SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("LibTache").ValueEx
            ' A label of exactly 60 characters is accepted. One of 61 is rejected.
            If sLibelle.Length > 60 Then
                SetStatusBarMessage("Le libellé de la tâche doit-être inférieure à 60", BoMessageTime.bmt_Medium, True)
                Exit Sub
            End If

            'récupération des paramètres
            sCommentaire = SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("DescTache").ValueEx
            sCardCode = SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("Partenaire").ValueEx
            ' The tracking row's contact is the chosen partner's default contact person from OCRD.
            sInsert = "SELECT ""CntctPrsn"" FROM OCRD WHERE ""CardCode""= '" & Replace(sCardCode, "'", "''") & "'"
            oRecordset.DoQuery(sInsert)
            sContact = oRecordset.Fields.Item("CntctPrsn").Value.ToString


            ' SBObob.Format_StringToDate turns the date text as shown in the form into a recordset
            ' whose first field holds the date. Each of the three dates is read that way.
            tomb = SBOcomp.GetBusinessObject(BoObjectTypes.BoBridge)
            oFieldsWA = tomb.Format_StringToDate(SBOforms.Item(sFormUID).Items.Item("tDateDeb").Specific.String)
            dtDebut = oFieldsWA.Fields.Item(0).Value
            oFieldsWA = tomb.Format_StringToDate(SBOforms.Item(sFormUID).Items.Item("tDateFin").Specific.String)
            dtFin = oFieldsWA.Fields.Item(0).Value
            oFieldsWA = tomb.Format_StringToDate(SBOforms.Item(sFormUID).Items.Item("tDateFinPr").Specific.String)
            dtFinPrev = oFieldsWA.Fields.Item(0).Value

            sStat = SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("Status").ValueEx
            sService = SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("Service").ValueEx
            sResponsable = SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("Respons").ValueEx
            iOrdre = CInt(SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("Ordre").Value)
            sContenus = SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("contenus").ValueEx

            ' An empty activity count is stored as 0.
            iNumAct = 0
            If SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("NbAct").ValueEx <> "" Then
                iNumAct = SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("NbAct").Value
            End If

            iTypeAct = SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("Type").Value

            ' -1 means no subject. In that case U_Sujet is left out of both the task row and the
            ' tracking insert.
            iSujet = -1
            If SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("Sujet").ValueEx <> "" Then
                iSujet = SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("Sujet").Value
            End If

            'Creation de la tâche dans la table
            oTache = SBOcomp.UserTables.Item("IXVINOR_TACHE")

            ' Code and Name both take the task code. Add rejects a code that already exists, and
            ' that error is reported through GetLastError below.
            oTache.Code = sTache
            oTache.Name = sTache

            oTache.UserFields.Fields.Item("U_Description").Value = sLibelle
            oTache.UserFields.Fields.Item("U_TacheSup").Value = sTacheSup
            oTache.UserFields.Fields.Item("U_Commentaire").Value = sCommentaire
            oTache.UserFields.Fields.Item("U_Partenaire").Value = sCardCode

            ' The task row's U_Ordre is the highest order over the whole table plus 10, as text.
            ' For example, a maximum of 30 gives "40", and an empty table gives "0". The order
            ' typed in the form (iOrdre) goes only into the tracking row.
            oRecordset.DoQuery("Select cast(coalesce(max(cast(""U_Ordre"" as integer)+10),'0') as varchar(8)) as ""OrdreMax"" FROM ""@IXVINOR_TACHE""")
            oTache.UserFields.Fields.Item("U_Ordre").Value = oRecordset.Fields.Item("OrdreMax").Value

            oTache.UserFields.Fields.Item("U_Service").Value = sService
            oTache.UserFields.Fields.Item("U_Responsable").Value = sResponsable
            oTache.UserFields.Fields.Item("U_Contenus").Value = sContenus
            oTache.UserFields.Fields.Item("U_TypeAct").Value = iTypeAct
            If iSujet <> -1 Then oTache.UserFields.Fields.Item("U_Sujet").Value = iSujet

            lRetCode = oTache.Add
            If lRetCode <> 0 Then
                SBOcomp.GetLastError(lRetCode, sErr)
                SetStatusBarMessage(sErr, BoMessageTime.bmt_Medium, True)
                Exit Sub
            Else
                'suivi des tâches
                oRecordset.DoQuery("Select cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(8)) as ""Code""," & _
                                   "cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)) as ""Name"" FROM ""@IXVINOR_SUIVITACHE""")

                sInsert = "Insert Into ""@IXVINOR_SUIVITACHE"" (""Code"", ""Name"", ""U_Dossier"", ""U_Tache"", " & _
                            """U_ShortDesc"", ""U_Description"", ""U_CardCode"", ""U_Contact"", ""U_DebDate"", " & _
                            """U_FinDate"", ""U_FinDatePrev"", ""U_Status"", ""U_Commentaires"", ""U_Ordre"", ""U_Service"", ""U_Responsable"", " & _
                            """U_NbActivites"", ""U_LineNum"", ""U_Type"""
                If iSujet <> -1 Then sInsert = sInsert & ", ""U_Sujet"""
                ' Code and Name go in unquoted as numbers. Text values have their quotes doubled
                ' through Replace or StrClean, and dates are written as yyyyMMdd.
                sInsert = sInsert & ") VALUES (" & oRecordset.Fields.Item("Code").Value.ToString & ", " & oRecordset.Fields.Item("Name").Value.ToString & _
                             ",  '" & Replace(SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("CodeDoss").ValueEx, "'", "''") & _
                             "',  '" & Replace(sTache, "'", "''") & "', '" & StrClean(sLibelle, False) & "', '" & StrClean(sCommentaire, False) & _
                             "', '" & Replace(sCardCode, "'", "''") & "', '" & Replace(sContact, "'", "''") & "', '" & Format(dtDebut, "yyyyMMdd") & "', '" & Format(dtFin, "yyyyMMdd") & _
                             "', '" & Format(dtFinPrev, "yyyyMMdd") & "',"
                ' An empty status is stored as NULL, any other as a quoted text (U_Status is alphanumeric).
                If sStat = "" Then
                    sInsert = sInsert & " NULL,"
                Else
                    sInsert = sInsert & " '" & Replace(sStat, "'", "''") & "',"
                End If

                ' Each numeric value is prefixed with "0", so an empty service or responsible
                ' still gives a valid number. For example, "" becomes 0 and "7" becomes 07, which
                ' reads as 7.
                sInsert = sInsert & " '" & StrClean(sContenus, False) & "', 0" & CStr(iOrdre) & _
                                             ", 0" & sService & _
                                            ", 0" & sResponsable & ", 0" & iNumAct.ToString & ","

                ' U_LineNum counts per dossier: the highest line in this dossier plus 1, or 0 for
                ' the dossier's first line.
                oRecordset.DoQuery("SELECT CAST(COALESCE(MAX(CAST(""U_LineNum"" AS INTEGER) + 1), '0') AS VARCHAR(8)) AS ""LineNumMax"" FROM ""@IXVINOR_SUIVITACHE"" WHERE ""U_Dossier""= '" & Replace(SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("CodeDoss").ValueEx, "'", "''") & "'")
                sInsert = sInsert & " 0" & oRecordset.Fields.Item("LineNumMax").Value.ToString & ","
                sInsert = sInsert & " 0" & iTypeAct.ToString
                If iSujet <> -1 Then
                    sInsert = sInsert & ", 0" & iSujet.ToString
                End If
                sInsert = sInsert & ")"
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordset)
                ' This row goes through ADO, not the DI API. The task from oTache.Add is already
                ' saved, so on an error here the task is removed again, the error is shown and
                ' the form stays open.
                Try
                    ADOcnSBO.Execute(sInsert)
                Catch exInsert As Exception
                    LogError("frmCreationTacheDossier.CreationTache", exInsert)
                    If oTache.GetByKey(sTache) Then oTache.Remove()
                    SetStatusBarMessage(exInsert.Message, BoMessageTime.bmt_Medium, True)
                    Exit Sub
                End Try
                ' Reloads the tracking lines of the calling dossier form, passing the new task
                ' code, before this form closes.
                frmDossier.Shared_LoadSuivi(SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("formDoss").ValueEx, sTache)
                SBOforms.Item(sFormUID).Close()
            End If
        Catch ex As Exception
            LogError("frmCreationTacheDossier.CreationTache", ex)
        Finally
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordset)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oFieldsWA)
        End Try

    End Sub

    ''' <summary>
    ''' Shows descriptions in cbSujet and fills it with the subjects for the activity type currently
    ''' held in the Type data source.
    ''' </summary>
    Private Shared Sub LoadSujet(ByVal sFormUID As String)
        Dim oCombobox As SAPbouiCOM.ComboBox

        SBOforms.Item(sFormUID).Items.Item("cbSujet").DisplayDesc = True
        oCombobox = SBOforms.Item(sFormUID).Items.Item("cbSujet").Specific
        OCLSToComboBoxWithType(oCombobox, SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("Type").ValueEx)
    End Sub

End Class
