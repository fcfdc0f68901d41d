' Opens a form for linking tasks from @IXVINOR_TACHE to a type chosen in the cDossier combo,
' storing each link as a row of @IXVINOR_TACHESDOSSIERS with an order value. Load builds the form
' from an SRF template. itemEvent then drives the rest: picking a top-level task (cTacheSup) adds
' it with its subtasks, picking a subtask (cTache) adds it and, if needed, its parent, and bDelete
' removes a task with its subtasks. Each of these changes is followed by LoadComboInfos and then
' LoadSelect, which rebuild the choice lists and the grid. LoadSelect and bEnd first call
' SaveOrdre, which writes the grid's edited Ordre values back for the type recorded in GridType.
Imports System.Xml
Imports sapbobsCOM
Imports SAPbouiCOM

Public Class FrmLiensTaches

    ''' <summary>
    ''' Counter shared by every instance and never decremented, so each opened form gets a new
    ''' numeric suffix in its UID.
    ''' </summary>
    Private Shared IXVINOR_TachesLink As Integer = 0
    ''' <summary>
    ''' Maps a form UID to the type code whose rows the grid currently shows. Only this class can
    ''' reach it, and nothing here removes entries, so one stays for each form opened.
    ''' </summary>
    Private Shared GridType As New Dictionary(Of String, String)

    Public Shared Sub Load()
        Dim FormUID As String
        Dim objoXMLDoc As New XmlDocument
        Dim objeXmlNodeList As XmlNode
        Dim objSRFform As Form
        Try
            ' Example: the first form is IXVINOR_Lnk0, the next IXVINOR_Lnk1.
            FormUID = "IXVINOR_Lnk" & IXVINOR_TachesLink.ToString
            IXVINOR_TachesLink = IXVINOR_TachesLink + 1
            'Chargement du fichier SRF
            objoXMLDoc = IXVINOR_SBOClass.SBOTools.LoadAndCleanSRF(AppPath + "frmLinkTaches.srf")

            Dim DataSourceType As String
            ' Resizes the Tache and TacheSup user datasources to SizeOfCodeTU so they can hold a
            ' full task code; the other datasources keep the sizes from the SRF.
            For Each objeXmlNodeList In objoXMLDoc.SelectSingleNode("/Application/forms/action/form/datasources/userdatasources/action").ChildNodes
                DataSourceType = objeXmlNodeList.Attributes("uid").Value
                If DataSourceType = "Tache" Or DataSourceType = "TacheSup" Then
                    objeXmlNodeList.Attributes("size").Value = SizeOfCodeTU
                End If
            Next

            ' Gives the loaded form the unique UID built above. itemEvent, SBOforms lookups and
            ' GridType are all keyed by this UID, which lets several copies be open at once.
            objoXMLDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUID

            SBOApp.LoadBatchActions(objoXMLDoc.InnerXml)
            ' Combos are filled before the grid because LoadSelect reads the TypeDoss value. On
            ' this first call GridType has no entry for the form, so the SaveOrdre inside
            ' LoadSelect writes nothing.
            LoadComboInfos(FormUID)
            LoadSelect(FormUID)

            objSRFform = SBOforms.Item(FormUID)

            With objSRFform
                ' The form stays frozen while saved grid settings are applied, and is unfrozen
                ' before bDelete is touched.
                .Freeze(True)
                Dim IsHistoric As Boolean = True
                Dim DelDefautLayout As Boolean = False
                ' Chargement du grid
                .Settings.MatrixUID = "ZeGrid"
                .Settings.Enabled = True
                IXVINOR_SBOClass.SBOTools.FormLoadSettings("SD-One", FormUID, IsHistoric, DelDefautLayout, "")
                .Freeze(False)
                ' Delete stays disabled until a grid row is clicked, which itemEvent handles.
                .Items.Item("bDelete").Enabled = False
            End With

        Catch ex As Exception
            LogError("frmTaches.Load", ex)
        End Try
    End Sub

    Private Shared Sub LoadSelect(ByVal pformuid As String, Optional ByVal pOrderBy As String = "Ordre")
        Dim sQuery As String
        Dim oGrid As Grid
        Dim oComboCol As ComboBoxColumn
        Dim oRSTemp As SAPbobsCOM.Recordset
        Dim cCW As SAPbouiCOM.GridColumn
        Try

            ' Lists the tasks linked to one type. Tache Supérieure is the parent's code, or the
            ' task's own code for a top-level task. Subquery v numbers the type's top-level tasks
            ' by U_Ordre, and each row joins v on its parent, so a parent is followed by its
            ' children. Example: parents A (10) and B (20), and child A1 (30) under A, give A→1
            ' and B→2, sorted A, A1, B. OrdreSup is cast back to integer so 10 sorts after 9. A
            ' child whose parent is not linked has no match in v and is left out.
            sQuery = "SELECT T2.""Code"" as ""Code Tache"",T1.""U_Ordre"" as ""Ordre"", COALESCE(T3.""Code"", T2.""Code"") as ""Tache Supérieure""," &
                 " T2.""U_Description"" as ""Titre Tache"", T2.""U_Commentaire"" as ""Description"", T2.""U_Partenaire"" as ""Partenaire"", cast(T2.""U_Service"" as varchar) as ""Service"", cast(T2.""U_Responsable"" as varchar) as ""Responsable""" &
                 " FROM ""@IXVINOR_DOSSIERSTYPE""  T0 Inner join  ""@IXVINOR_TACHESDOSSIERS""  T1 " &
                 "on T1.""U_TypeDossier""=T0.""Code"" Inner Join ""@IXVINOR_TACHE""  T2 " &
                 "on T2.""Code""=T1.""U_IdTache"" " &
                 "Left Join ""@IXVINOR_TACHE""  T3 on T3.""Code""=T2.""U_TacheSup"" " &
                 "inner join (Select Cast(Row_Number() OVER (ORDER BY T0.""U_Ordre"") as varchar) as ""OrdreSup"",""U_IdTache"" from ""@IXVINOR_TACHESDOSSIERS"" T0 inner Join ""@IXVINOR_TACHE"" T1 on T1.""Code""=""U_IdTache"" " &
                                                 "where ""U_TypeDossier""={TYPEDOSSIER} and (""U_TacheSup"" is null or ""U_TacheSup""='')" &
                 ")v On v.""U_IdTache""=COALESCE(T3.""Code"", T2.""Code"") " &
                 "where T0.""Code""={TYPEDOSSIER} Order by cast(v.""OrdreSup"" as integer), " &
                 " CAse when T3.""Code"" is null then 0 else T1.""U_Ordre"" end "

            ' Saves the Ordre values the user typed before the DataTable is overwritten. SaveOrdre
            ' uses the type stored in GridType, not the current combo value, so after a type
            ' change the edits still go to the old type's rows.
            SaveOrdre(pformuid)

            ' The placeholder appears twice in the query and Replace fills both with the quoted,
            ' escaped type code.
            sQuery = sQuery.Replace("{TYPEDOSSIER}", " '" & SqlEsc(SBOforms.Item(pformuid).DataSources.UserDataSources.Item("TypeDoss").ValueEx) & "' ")

            oGrid = SBOforms.Item(pformuid).Items.Item("ZeGrid").Specific
            oGrid.DataTable.ExecuteQuery(sQuery)
            ' Recorded only after the query runs, so GridType always names the type whose rows are
            ' now in the DataTable.
            GridType(pformuid) = SBOforms.Item(pformuid).DataSources.UserDataSources.Item("TypeDoss").ValueEx ' the type the grid rows belong to, for SaveOrdre

            ' One recordset is reused for the Service and Responsable lists.
            oRSTemp = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            ' Initialisation des combos de la grille tache

            '--------------------------------Service Combo


            oGrid.Columns.Item("Service").Type = BoGridColumnType.gct_ComboBox
            ' The query casts Service to varchar so its values match the string keys added from
            ' OUDP. The column shows the department name instead of the code.
            oComboCol = oGrid.Columns.Item("Service")
            oComboCol.DisplayType = BoComboDisplayType.cdt_Description


            oRSTemp.DoQuery("Select ""Code"",""Name"" from OUDP")
            While Not oRSTemp.EoF
                oComboCol.ValidValues.Add(oRSTemp.Fields.Item(0).Value, oRSTemp.Fields.Item(1).Value)
                oRSTemp.MoveNext()
            End While

            '--------------------------------Responsable Combo
            oGrid.Columns.Item("Responsable").Type = BoGridColumnType.gct_ComboBox
            oComboCol = oGrid.Columns.Item("Responsable")
            oComboCol.DisplayType = BoComboDisplayType.cdt_Description


            ' Keys are empID as text, matching Responsable, which the query casts to varchar. Each
            ' entry shows the first name, a space, then the last name in upper case.
            oRSTemp.DoQuery("select ""empID"", ""firstName"",""lastName"" from OHEM")
            While Not oRSTemp.EoF
                oComboCol.ValidValues.Add(oRSTemp.Fields.Item(0).Value.ToString, oRSTemp.Fields.Item(1).Value.ToString & " " & oRSTemp.Fields.Item(2).Value.ToString.ToUpper)
                oRSTemp.MoveNext()
            End While
            'Activer uniquement la colonne ordre

            For Each cCW In oGrid.Columns
                ' Only Ordre is editable, since SaveOrdre reads just Ordre and Code Tache.
                If cCW.UniqueID <> "Ordre" Then cCW.Editable = False
            Next

            ' Reloading the DataTable drops any selection, so Delete is disabled again until a row
            ' is clicked.
            SBOforms.Item(pformuid).Settings.Enabled = True
            SBOforms.Item(pformuid).Items.Item("bDelete").Enabled = False
        Catch ex As Exception
            LogError("FrmLiensTaches.LoadSelect", ex)
        End Try
    End Sub

    Private Shared Sub SaveOrdre(ByVal pformuid As String)
        Try
            Dim oGrid As Grid
            Dim Rs As SAPbobsCOM.Recordset
            Dim i As Integer
            oGrid = SBOforms.Item(pformuid).Items.Item("ZeGrid").Specific
            Rs = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)

            ' Skips the write-back when the grid has no data, or when no type has been recorded
            ' for this form yet.
            If oGrid.Columns.Count > 3 And oGrid.DataTable.Rows.Count > 0 AndAlso GridType.ContainsKey(pformuid) Then
                For i = 0 To oGrid.DataTable.Rows.Count - 1
                    ' Rows with an empty task code are skipped.
                    If oGrid.DataTable.GetValue("Code Tache", i).ToString.Length > 0 Then
                        ' CInt throws on a non-numeric Ordre; the exception is logged and the
                        ' remaining rows are not written. Invariant culture keeps the number in
                        ' plain digits for the SQL text.
                        Rs.DoQuery("Update ""@IXVINOR_TACHESDOSSIERS"" set ""U_Ordre""=" & CInt(oGrid.DataTable.GetValue("Ordre", i)).ToString(System.Globalization.CultureInfo.InvariantCulture) & " where ""U_IdTache""='" & SqlEsc(oGrid.DataTable.GetValue("Code Tache", i)) & "' and ""U_TypeDossier""='" & SqlEsc(GridType(pformuid)) & "'") ' mended: updated the task's order in every case-file type
                    End If
                Next
            End If
        Catch ex As Exception
            LogError("FrmLiensTaches.SaveOrdre", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the type, top-level task and subtask combos. The last two offer only tasks not yet
    ''' linked to the selected type.
    ''' </summary>
    Private Shared Sub LoadComboInfos(ByVal pformuid As String)
        Dim sQuery As String
        Dim oRSTemp As SAPbobsCOM.Recordset
        Dim sValue As String
        Dim oComboItem As SAPbouiCOM.ComboBox
        Try

            sQuery = "Select * FROM ""@IXVINOR_DOSSIERSTYPE""  T0"

            oRSTemp = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRSTemp.DoQuery(sQuery)

            ' The TypeDoss value is kept here and written back after its list is rebuilt.
            sValue = SBOforms.Item(pformuid).DataSources.UserDataSources.Item("TypeDoss").ValueEx

            SBOforms.Item(pformuid).Items.Item("cDossier").DisplayDesc = True

            oComboItem = SBOforms.Item(pformuid).Items.Item("cDossier").Specific

            If oComboItem.ValidValues.Count > 0 Then

                ' Values are removed from the last index down so the indexes still to be removed
                ' don't shift.
                For i As Integer = oComboItem.ValidValues.Count - 1 To 0 Step -1 ' mended: removed a value as an index while iterating

                    oComboItem.ValidValues.Remove(i, BoSearchKey.psk_Index)

                Next

            End If

            While Not oRSTemp.EoF
                oComboItem.ValidValues.Add(oRSTemp.Fields.Item("Code").Value, oRSTemp.Fields.Item("Name").Value)
                oRSTemp.MoveNext()
            End While

            SBOforms.Item(pformuid).DataSources.UserDataSources.Item("TypeDoss").ValueEx = sValue

            ' Offers top-level tasks not yet linked to the type, directly or through any of their
            ' children. The CASE maps a linked child to its parent, so if only A1 under A is
            ' linked, A is still left out.
            sQuery = "Select * from ""@IXVINOR_TACHE"" where (""U_TacheSup"" is null or ""U_TacheSup""='') and ""Code"" not in (Select Case when T1.""U_TacheSup"" is null or T1.""U_TacheSup"" ='' then T1.""Code"" else T1.""U_TacheSup"" end " &
                     " from ""@IXVINOR_TACHE"" T1 inner join ""@IXVINOR_TACHESDOSSIERS"" T2 on T2.""U_IdTache""=T1.""Code"" where T2.""U_TypeDossier""='" & SqlEsc(SBOforms.Item(pformuid).DataSources.UserDataSources.Item("TypeDoss").ValueEx) & "') "

            ' The current TacheSup value is saved, and it is written back while the list is
            ' refilled if that code is still among the choices.
            sValue = SBOforms.Item(pformuid).DataSources.UserDataSources.Item("TacheSup").ValueEx
            oRSTemp.DoQuery(sQuery)

            oComboItem = SBOforms.Item(pformuid).Items.Item("cTacheSup").Specific

            SBOforms.Item(pformuid).Items.Item("cTacheSup").DisplayDesc = True

            If oComboItem.ValidValues.Count > 0 Then

                For i As Integer = oComboItem.ValidValues.Count - 1 To 0 Step -1 ' mended: removed a value as an index while iterating

                    oComboItem.ValidValues.Remove(i, BoSearchKey.psk_Index)

                Next

            End If

            While Not oRSTemp.EoF
                oComboItem.ValidValues.Add(oRSTemp.Fields.Item("Code").Value, oRSTemp.Fields.Item("U_Description").Value)
                If oRSTemp.Fields.Item("Code").Value = sValue Then
                    SBOforms.Item(pformuid).DataSources.UserDataSources.Item("TacheSup").ValueEx = sValue
                End If
                oRSTemp.MoveNext()
            End While
            '------------------ Combo Tâche

            sQuery = "Select * from ""@IXVINOR_TACHE"" where ""U_TacheSup"" is not null and COALESCE(""U_TacheSup"",'')<>'' and ""Code"" not in (Select ""U_IdTache"" from ""@IXVINOR_TACHESDOSSIERS"" where ""U_TypeDossier""='" & SqlEsc(SBOforms.Item(pformuid).DataSources.UserDataSources.Item("TypeDoss").ValueEx) & "')"

            ' The current Tache value is saved, and it is written back while the list is refilled
            ' if that code is still offered.
            sValue = SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Tache").ValueEx
            oRSTemp.DoQuery(sQuery)


            oComboItem = SBOforms.Item(pformuid).Items.Item("cTache").Specific

            If oComboItem.ValidValues.Count > 0 Then

                For i As Integer = oComboItem.ValidValues.Count - 1 To 0 Step -1 ' mended: removed a value as an index while iterating

                    oComboItem.ValidValues.Remove(i, BoSearchKey.psk_Index)

                Next

            End If

            SBOforms.Item(pformuid).Items.Item("cTache").DisplayDesc = True

            While Not oRSTemp.EoF
                oComboItem.ValidValues.Add(oRSTemp.Fields.Item("Code").Value, oRSTemp.Fields.Item("U_Description").Value)

                If oRSTemp.Fields.Item("Code").Value = sValue Then
                    SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Tache").ValueEx = sValue
                End If
                oRSTemp.MoveNext()
            End While
        Catch ex As Exception

            LogError("FrmLiensTaches.LoadComboInfos", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Routes this form's events. Every change is followed by LoadComboInfos and then LoadSelect,
    ''' so the lists drop newly linked tasks and the grid shows the new rows.
    ''' </summary>
    Public Shared Sub itemEvent(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Select Case pEvent.EventType
                Case BoEventTypes.et_COMBO_SELECT
                    Select Case pEvent.ItemUID
                        Case "cTacheSup"
                            AddTachesSup(pFormUID)
                            LoadComboInfos(pFormUID)
                            LoadSelect(pFormUID)
                        Case "cTache"
                            AddTache(pFormUID)
                            LoadComboInfos(pFormUID)
                            LoadSelect(pFormUID)
                        Case "cDossier"
                            LoadComboInfos(pFormUID)
                            LoadSelect(pFormUID)
                    End Select
                Case BoEventTypes.et_ITEM_PRESSED
                    Select Case pEvent.ItemUID
                        Case "bEnd"
                            ' Ordre edits are otherwise saved only on a refresh, so they are
                            ' written before the form closes.
                            SaveOrdre(pFormUID)
                            SBOforms.Item(pFormUID).Close()
                        Case "ZeGrid"
                            ' Row -1 is not a data row. A click on a row replaces the selection
                            ' with that one row, which RemoveTache then reads.
                            If pEvent.Row <> -1 Then
                                CType(SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific, Grid).Rows.SelectedRows.Clear()
                                CType(SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific, Grid).Rows.SelectedRows.Add(pEvent.Row)
                            End If
                            If CType(SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific, Grid).Rows.SelectedRows.Count > 0 Then
                                SBOforms.Item(pFormUID).Items.Item("bDelete").Enabled = True
                            Else
                                SBOforms.Item(pFormUID).Items.Item("bDelete").Enabled = False
                            End If
                        Case "bDelete"
                            RemoveTache(pFormUID)
                    End Select
            End Select

        Catch ex As Exception
            LogError("FrmLiensTaches.itemEvent", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Links the chosen top-level task and all its subtasks to the type, in the task table's
    ''' U_Ordre order.
    ''' </summary>
    Private Shared Sub AddTachesSup(ByVal pFormUid As String)
        Dim sValue As String
        Dim oRs1 As SAPbobsCOM.Recordset
        Dim oRs2 As SAPbobsCOM.Recordset
        Dim sTypeDoss As String
        Try

            sValue = SqlEsc(SBOforms.Item(pFormUid).DataSources.UserDataSources.Item("TacheSup").ValueEx)
            sTypeDoss = SqlEsc(SBOforms.Item(pFormUid).DataSources.UserDataSources.Item("TypeDoss").ValueEx)
            ' SqlEsc turns a missing value into an empty string, so no selection or no type means
            ' nothing is inserted.
            If sValue.Length = 0 OrElse sTypeDoss.Length = 0 Then Exit Sub

            oRs1 = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRs2 = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            ' Returns the parent itself (Code) together with every task whose TacheSup points to
            ' it.
            oRs1.DoQuery("Select * from ""@IXVINOR_TACHE"" where ""U_TacheSup""='" & sValue & "' or ""Code""='" & sValue & "' order by ""U_Ordre""")
            While Not oRs1.EoF
                ' The maximum is read again on each pass, so each insert lands 10 after the
                ' previous one. Example: a maximum of 30 gives the parent 40 and its child 50.
                oRs2.DoQuery("Select Max(""U_Ordre"") from ""@IXVINOR_TACHESDOSSIERS"" where ""U_TypeDossier""='" & sTypeDoss & "'")
                ' Insertion de la tache dans la fiche génerique
                If oRs2.EoF Then
                    oRs2.DoQuery("Insert into ""@IXVINOR_TACHESDOSSIERS"" (""Code"",""Name"",""U_Ordre"", ""U_IdTache"",""U_TypeDossier"") select cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)),cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)), 10,'" & SqlEsc(oRs1.Fields.Item("U_IdTache").Value) & "''" & sTypeDoss & "'  from ""@IXVINOR_TACHESDOSSIERS""")
                Else
                    ' Code and Name both become the largest numeric Code plus 1, worked out in the
                    ' same statement; for example 41 gives "42". When the table is empty, coalesce
                    ' yields '0'.
                    oRs2.DoQuery("Insert into ""@IXVINOR_TACHESDOSSIERS"" (""Code"",""Name"",""U_Ordre"", ""U_IdTache"",""U_TypeDossier"") select cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)),cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)), " & (oRs2.Fields.Item(0).Value + 10).ToString & ",'" & SqlEsc(oRs1.Fields.Item("Code").Value) & "','" & sTypeDoss & "' from ""@IXVINOR_TACHESDOSSIERS""")
                End If
                oRs1.MoveNext()
            End While
        Catch ex As Exception
            LogError("FrmLiensTaches.AddTachesSup", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Links one subtask to the type. If its parent is not linked yet, the parent is inserted
    ''' first, so the grid query, which needs the parent, can show the child.
    ''' </summary>
    Private Shared Sub AddTache(ByVal pFormUid As String)
        Dim sValue As String
        Dim oRs1 As SAPbobsCOM.Recordset
        Dim oRs2 As SAPbobsCOM.Recordset
        Dim sTypeDoss As String
        Dim iOrdre As Integer
        Try

            sValue = SqlEsc(SBOforms.Item(pFormUid).DataSources.UserDataSources.Item("Tache").ValueEx)
            sTypeDoss = SqlEsc(SBOforms.Item(pFormUid).DataSources.UserDataSources.Item("TypeDoss").ValueEx)
            If sValue.Length = 0 OrElse sTypeDoss.Length = 0 Then Exit Sub

            oRs1 = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRs2 = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRs1.DoQuery("Select * from ""@IXVINOR_TACHE"" where ""Code""='" & sValue & "' ")
            While Not oRs1.EoF
                oRs2.DoQuery("Select Max(""U_Ordre"") from ""@IXVINOR_TACHESDOSSIERS"" where ""U_TypeDossier""='" & sTypeDoss & "' ")
                ' Insertion de la tache dans la fiche génerique
                If oRs2.EoF Then
                    ' S'il n'y a pas tache dans les tiches liés ====================
                    oRs2.DoQuery("Select 1 from ""@IXVINOR_TACHESDOSSIERS"" where ""U_IdTache""='" & SqlEsc(oRs1.Fields.Item("U_TacheSup").Value) & "' and ""U_TypeDossier""='" & sTypeDoss & "'")
                    ' No link row for the parent under this type, so the parent is inserted before
                    ' the child.
                    If oRs2.EoF Then ' Si SUP n'existe pas
                        oRs2.DoQuery("Insert into ""@IXVINOR_TACHESDOSSIERS"" (""Code"",""Name"",""U_Ordre"", ""U_IdTache"",""U_TypeDossier"") select cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)),cast(coalesce(max(cast(""Code""as integer)+1),'0') as varchar(10)), 10,'" & SqlEsc(oRs1.Fields.Item("U_TacheSup").Value) & "','" & sTypeDoss & "' from ""@IXVINOR_TACHESDOSSIERS""")
                    End If
                    oRs2.DoQuery("Insert into ""@IXVINOR_TACHESDOSSIERS"" (""Code"",""Name"",""U_Ordre"", ""U_IdTache"",""U_TypeDossier"") select cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)),cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)), 20,'" & SqlEsc(oRs1.Fields.Item("Code").Value) & "''" & sTypeDoss & "' from ""@IXVINOR_TACHESDOSSIERS""")
                Else
                    ' Example: a maximum of 50 puts a missing parent at 60 and the child at 70. If
                    ' the parent is already linked, the child takes 60.
                    iOrdre = CInt(oRs2.Fields.Item(0).Value + 10)
                    oRs2.DoQuery("Select 1 from ""@IXVINOR_TACHESDOSSIERS"" where ""U_IdTache""='" & SqlEsc(oRs1.Fields.Item("U_TacheSup").Value) & "' and ""U_TypeDossier""='" & sTypeDoss & "'")
                    If oRs2.EoF Then
                        oRs2.DoQuery("Insert into ""@IXVINOR_TACHESDOSSIERS"" (""Code"",""Name"",""U_Ordre"", ""U_IdTache"",""U_TypeDossier"") select cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)),cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)), " & iOrdre.ToString & ",'" & SqlEsc(oRs1.Fields.Item("U_TacheSup").Value) & "','" & sTypeDoss & "' from ""@IXVINOR_TACHESDOSSIERS""")
                        iOrdre += 10
                    End If
                    ' Insertion de la tache dans la fiche génerique

                    oRs2.DoQuery("Insert into ""@IXVINOR_TACHESDOSSIERS"" (""Code"",""Name"",""U_Ordre"", ""U_IdTache"",""U_TypeDossier"") select cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)),cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)), " & iOrdre.ToString & ",'" & SqlEsc(oRs1.Fields.Item("Code").Value) & "','" & sTypeDoss & "' from ""@IXVINOR_TACHESDOSSIERS""")
                End If
                oRs1.MoveNext()
            End While
        Catch ex As Exception
            LogError("FrmLiensTaches.AddTache", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the selected task's link, and the links of its direct subtasks, for the current
    ''' type, after the user confirms.
    ''' </summary>
    Private Shared Sub RemoveTache(ByVal pFormUID As String)
        Try
            Dim oRs1 As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            Dim oGrid As Grid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific

            ' Button 2 is "Non", so declining leaves the links and the grid unchanged.
            If SBOapp.MessageBox("Confirmer vous la suppression de la tache ainsi que de ces sous-tâches?", 1, "Oui", "Non", "") = 2 Then Exit Sub

            ' Uses the first selected row, mapped through GetDataTableRowIndex to the DataTable
            ' row, to get the task code.
            If oGrid.Rows.SelectedRows.Count > 0 Then
                oRs1.DoQuery("Delete from ""@IXVINOR_TACHESDOSSIERS"" where (""U_IdTache""='" & SqlEsc(oGrid.DataTable.GetValue("Code Tache", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_SelectionOrder)))) & "' or ""U_IdTache"" in (Select ""Code"" From ""@IXVINOR_TACHE"" Where ""U_TacheSup""='" & SqlEsc(oGrid.DataTable.GetValue("Code Tache", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_SelectionOrder)))) & "') ) and ""U_TypeDossier""='" & SqlEsc(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TypeDoss").ValueEx) & "'")
            End If
            ' Refreshing the combos puts the removed tasks back among the choices. The SaveOrdre
            ' run inside LoadSelect still goes over the old rows, but updates for deleted links
            ' match no row.
            LoadComboInfos(pFormUID)
            LoadSelect(pFormUID)

        Catch ex As Exception
            LogError("FrmLiensTaches.DeleteTaches", ex)

        End Try
    End Sub

    ''' <summary>
    ''' Nothing or DBNull gives an empty string. Other values have each single quote doubled so they
    ''' can sit inside a quoted SQL literal, e.g. a'b becomes a''b.
    ''' </summary>
    Private Shared Function SqlEsc(ByVal pValue As Object) As String
        If pValue Is Nothing OrElse IsDBNull(pValue) Then Return ""
        Return pValue.ToString.Replace("'", "''")
    End Function

End Class
