' Handles three parts of the dossier form: creating a meeting activity linked to the dossier,
' editing the fee lines in ZeGridFrais, and managing attachments. Attachment files are copied into
' the company attachment folder and recorded in user table IXVINOR_DOSSIER_PJ. Every method that
' saves, adds or removes something writes to the database first and then calls the matching Load
' method, so the grid always shows what is stored. The Load methods also point the form Settings
' at the active grid when pane 5 or 6 is shown. Option Strict Off lets the grid and field values
' below be assigned through implicit, late-bound conversions.
Option Strict Off
Option Explicit On

Imports SD_One_Tools
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib

Partial Public Class frmDossier
    
#Region "Activity"

    ''' <summary>
    ''' Builds a meeting activity from the dossier's label and code. With isClient it is linked to
    ''' the business partner in CodeCli, otherwise it is flagged personal. After a successful add it
    ''' opens a form and shows the new activity there. Failures are logged, not rethrown.
    ''' </summary>
    Private Sub CreateActivity(Optional isClient As Boolean = True)
        Try
            Dim ZeNow As Date = Now
            Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim fActivity As SAPbobsCOM.Contacts
            fActivity = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContacts)
            fActivity.Activity = SAPbobsCOM.BoActivities.cn_Meeting
            fActivity.Details = CType(SboFormItems.Item("tLibDos").Specific, SAPbouiCOM.EditText).Value.ToString & " : "
            If isClient Then
                fActivity.CardCode = SboUserDataSources.Item("CodeCli").ValueEx
            Else
                fActivity.Personalflag = SAPbobsCOM.BoYesNoEnum.tYES
            End If
            fActivity.UserFields.Fields.Item("U_IXVINOR_Dossier").Value = CType(SboFormItems.Item("tCodeDos").Specific, SAPbouiCOM.EditText).Value.ToString
            ' The address lookup has its own Try so that a missing combo selection or a failed
            ' query only leaves the address empty; the activity is still created.
            Try
                ' Quotes are doubled so the values stay inside the SQL literals, and AdresType 'S'
                ' limits the match to ship-to addresses of the partner.
                oRecordSet.DoQuery("Select * from CRD1 where ""Address""='" & Replace(CType(SboFormItems.Item("cAdresDos").Specific, SAPbouiCOM.ComboBox).Selected.Value, "'", "''") & "' and ""CardCode""='" & Replace(fActivity.CardCode, "'", "''") & "' and ""AdresType""='S'")
                If Not oRecordSet.EoF Then
                    fActivity.Street = oRecordSet.Fields.Item("Street").Value.ToString
                    fActivity.City = oRecordSet.Fields.Item("City").Value.ToString
                    fActivity.Country = oRecordSet.Fields.Item("Country").Value.ToString
                End If
            Catch
            End Try
            ' Goes from the logged-in user code through OUSR to the employee row in OHEM whose
            ' userId matches, then copies that employee's rate onto the activity.
            oRecordSet.DoQuery("Select * from OHEM where ""userId""=(select ""USERID"" from OUSR where ""USER_CODE""='" & Replace(SBOcomp.UserName, "'", "''") & "')")
            If Not oRecordSet.EoF Then
                fActivity.UserFields.Fields.Item("U_IXVINOR_Taux").Value = oRecordSet.Fields.Item("U_IXVINOR_Taux").Value.ToString
            End If
            fActivity.StartTime = "09:00:00"
            Try
                Dim ParamHoraires = New clsParamHoraires(ZeNow.DayOfWeek)
                Dim heureFin As Double = ParamHoraires.HeureFin
                ' HeureFin holds hours and minutes as one number. For example, 1730 gives
                ' Floor(17.3)=17 and 1730 Mod 100=30, so the end time is "17:30:00".
                fActivity.EndTime = CInt(Math.Floor(heureFin / 100)).ToString & ":" & CInt(heureFin Mod 100).ToString & ":00"
                fActivity.UserFields.Fields.Item("U_IXVINOR_Trajet").Value = ParamHoraires.Trajet
                fActivity.UserFields.Fields.Item("U_IXVINOR_Pause").Value = ParamHoraires.Pause
                fActivity.UserFields.Fields.Item("U_IXVINOR_Effectif").Value = ParamHoraires.Effectif
            Catch ex As Exception
                fActivity.EndTime = "18:00:00"
                fActivity.UserFields.Fields.Item("U_IXVINOR_Trajet").Value = 0
                fActivity.UserFields.Fields.Item("U_IXVINOR_Pause").Value = 1
                fActivity.UserFields.Fields.Item("U_IXVINOR_Effectif").Value = 8
            End Try
            ' Add returns 0 on success; GetNewObjectKey then holds the key of the activity just
            ' added.
            If fActivity.Add = 0 Then
                SBOapp.ActivateMenuItem("2563")
                ' The new key is used only if the form activated by the menu is type 651. In that
                ' case it is put in find mode, the key is entered in item 5, and item 1 is clicked
                ' so the form loads that record.
                If SBOTools.SboActiveForm.TypeEx = "651" Then
                    SBOTools.SboActiveForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                    CType(SBOTools.SboActiveForm.Items.Item("5").Specific, SAPbouiCOM.EditText).Value = SBOcomp.GetNewObjectKey
                    SBOTools.SboActiveForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                End If
            End If
        Catch ex As Exception
            LogError("frmDossier.CreateActivity", ex)
        End Try
    End Sub
#End Region

#Region "Frais"
    Public Sub LoadFrais()
        Try
            Dim ZeNow As Date = Now
            If SboForm.PaneLevel = 5 Then
                ' While pane 5 is visible, the form moves to pane 10 if Settings do not already
                ' target this grid, and it freezes while the grid is refilled.
                If SboForm.Settings.MatrixUID <> "ZeGridFrai" OrElse SboForm.Settings.Enabled = False Then SboForm.PaneLevel = 10
                SboForm.Freeze(True)
            End If
            Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            clsFrais.ToGridSAP(ZeGridFrais, SboUserDataSources.Item("CodeDos").ValueEx)
            ' ToGridSAP resets the columns, so the Type combo and its valid values must be set up
            ' again after every reload.
            ZeGridFrais.Columns.Item("Type").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
            CType(ZeGridFrais.Columns.Item("Type"), SAPbouiCOM.ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
            oRecordSet.DoQuery("Select * from ""@IXVINOR_FRAISTYPE""")
            While Not oRecordSet.EoF
                CType(ZeGridFrais.Columns.Item("Type"), SAPbouiCOM.ComboBoxColumn).ValidValues.Add(oRecordSet.Fields.Item("Code").Value.ToString, oRecordSet.Fields.Item("U_Description").Value.ToString)
                oRecordSet.MoveNext()
            End While
            SBOTools.SetRightJustifiedColumns(ZeGridFrais)
            ZeGridFrais.AutoResizeColumns()
            ' Whether the form was on pane 5 or 10, it ends on pane 5 with Settings enabled on the
            ' fee grid.
            If SboForm.PaneLevel = 5 OrElse SboForm.PaneLevel = 10 Then
                SboForm.Settings.MatrixUID = "ZeGridFrai"
                SboForm.Settings.Enabled = True
                SboForm.Freeze(False)
                SboForm.PaneLevel = 5
            End If
            ' AffectsFormMode makes any cell edit put the form into update mode, which is what
            ' makes a later save happen.
            For Each _column As SAPbouiCOM.GridColumn In ZeGridFrais.Columns
                _column.AffectsFormMode = True
            Next
        Catch ex As Exception
            LogError("frmDossier.LoadFrais", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Used when a row's fee type changes. It looks up the type's base price and writes it into
    ''' that row's Prix, replacing any value already typed there. It exits quietly if the row has no
    ''' type selected.
    ''' </summary>
    Public Sub LoadFraisPrice(pevent As SAPbouiCOM.ItemEvent)
        Try
            Dim ZeNow As Date = Now
            Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim oCol As SAPbouiCOM.ComboBoxColumn = ZeGridFrais.Columns.Item("Type")
            If oCol.GetSelectedValue(pevent.Row) Is Nothing Then Exit Sub
            Dim Consult As String = oCol.GetSelectedValue(pevent.Row).Value
            oRecordSet.DoQuery("Select * from ""@IXVINOR_FRAISTYPE"" where ""Code""='" & Replace(Consult, "'", "''") & "'")
            If Not oRecordSet.EoF Then
                ' The grid row is turned into a DataTable row index so the right row is written
                ' even when the grid order differs from the table order.
                ZeGridFrais.DataTable.SetValue("Prix", ZeGridFrais.GetDataTableRowIndex(pevent.Row), oRecordSet.Fields.Item("U_PrixBase").Value)
            End If
        Catch ex As Exception
            LogError("frmDossier.LoadFraisPrice", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Saves by replacing everything: all fees of the dossier are deleted, then each grid row is
    ''' inserted again. Rows whose Descriptif is empty are skipped, so clearing the description of a
    ''' line deletes it.
    ''' </summary>
    Private Sub SaveFrais()
        Try
            Dim ZeNow As Date = Now
            Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim ZeCode As String = CType(SboFormItems.Item("tCodeDos").Specific, SAPbouiCOM.EditText).Value.ToString
            clsFrais.DeleteForDossier(ZeCode)
            For i As Integer = 0 To ZeGridFrais.Rows.Count - 1
                If ZeGridFrais.DataTable.GetValue("Descriptif", ZeGridFrais.GetDataTableRowIndex(i)) = "" Then Continue For
                Dim ZeClsFrais As New clsFrais
                ZeClsFrais.Dossier = ZeCode
                ' A row without a date is stored with the current date and time.
                If ZeGridFrais.DataTable.GetValue("Date", ZeGridFrais.GetDataTableRowIndex(i)) IsNot Nothing Then
                    ZeClsFrais.DateFrais = ZeGridFrais.DataTable.GetValue("Date", ZeGridFrais.GetDataTableRowIndex(i))
                Else
                    ZeClsFrais.DateFrais = Now
                End If
                ZeClsFrais.Type = ZeGridFrais.DataTable.GetValue("Type", ZeGridFrais.GetDataTableRowIndex(i)).ToString
                ZeClsFrais.Descriptif = ZeGridFrais.DataTable.GetValue("Descriptif", ZeGridFrais.GetDataTableRowIndex(i)).ToString
                ZeClsFrais.Prix = ZeGridFrais.DataTable.GetValue("Prix", ZeGridFrais.GetDataTableRowIndex(i))
                ZeClsFrais.InsertInDB()
            Next
            ' Reloading gives the grid the stored rows.
            LoadFrais()
        Catch ex As Exception
            LogError("frmDossier.SaveFrais", ex)
        End Try
    End Sub

#End Region

#Region "PJ"

    ''' <summary>
    ''' Fills the attachment grid for the dossier in CodeDos. The key and dossier columns are hidden
    ''' and the file columns are read-only, so only other columns can be edited.
    ''' </summary>
    Public Sub LoadPJ()
        Try
            Dim ZeGrid As SAPbouiCOM.Grid = SboFormItems.Item("ZeGridPJ").Specific
            clsDossierPJ.ToGridSAP(ZeGrid, SboUserDataSources.Item("CodeDos").ValueEx)
            ZeGrid.Columns.Item("Code").Visible = False
            ZeGrid.Columns.Item("Name").Visible = False
            ZeGrid.Columns.Item("U_Dossier").Visible = False
            ZeGrid.Columns.Item("Nom Fichier").Editable = False
            ZeGrid.Columns.Item("Extension").Editable = False
            ZeGrid.Columns.Item("Chemin").Editable = False
            ZeGrid.AutoResizeColumns()
            If SboForm.PaneLevel = 6 Then
                SboForm.Settings.MatrixUID = "ZeGridPJ"
                SboForm.Settings.Enabled = True
            End If
        Catch ex As Exception
            LogError("frmDossier.Load_PJ", ex)
        End Try
    End Sub

    Private Sub AddPJ()
        Try
            Dim ZeNow As Date = Now
            Dim MsgBulle As New frmMessageBulle
            Dim ZeCodeDos As String = CType(SboFormItems.Item("tCodeDos").Specific, SAPbouiCOM.EditText).Value.ToString
            Dim oRecordset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim UserTable As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item("IXVINOR_DOSSIER_PJ")
            MsgBulle.frmMessageBulle_Load(Nothing, Nothing)
            ' 20 * 6.4 gives a nominal opacity of 128.
            MsgBulle.OpaciteNominale = 20 * 6.4
            MsgBulle.SetOpacite(0)
            MsgBulle.Top = Screen.PrimaryScreen.WorkingArea.Height - MsgBulle.Height - 100
            MsgBulle.Left = (Screen.PrimaryScreen.WorkingArea.Width - MsgBulle.Width) / 2 - 200
            MsgBulle.SetInfos("Veuillez sélectionner une pièce jointe")
            MsgBulle.BackGround_Move((Screen.PrimaryScreen.WorkingArea.Width - MsgBulle.Width) / 2, Screen.PrimaryScreen.WorkingArea.Height - MsgBulle.Height - 100, 3)
            MsgBulle.GoUp()
            MsgBulle.TopMost = True
            MsgBulle.Show()
            ' 91 passes of DoEvents with a 10 ms pause give the notice about 0.9 s to animate
            ' before the modal dialog blocks the thread.
            For i As Integer = 0 To 90 'boucle évènementiele
                Application.DoEvents()
                System.Threading.Thread.Sleep(10)
            Next
            Dim FileA As New System.Windows.Forms.OpenFileDialog()
            FileA.Title = "Sélection de la pièce jointe"
            ' The folder last used is read from the RepertoireEtat setting; the application's
            ' startup folder is the default.
            FileA.InitialDirectory = Objets.LocalGetSetting("SD-One", "Config", "RepertoireEtat", Application.StartupPath)
            FileA.Filter = "Tous les fichiers (*.*)|*.*"
            Dim FileExt As String
            Dim FileName As String
            Dim FileNameOnly As String
            FileA.AutoUpgradeEnabled = False
            If FileA.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                FileName = FileA.FileName
                ' For "C:\docs\devis.pdf" this gives FileExt "pdf", FileNameOnly "devis.pdf", and
                ' "C:\docs" is saved as the next starting folder. A name with no dot yields the
                ' whole path as the extension.
                FileExt = FileName.Substring(FileName.LastIndexOf(".") + 1, FileName.Length - (FileName.LastIndexOf(".") + 1))
                FileNameOnly = FileName.Substring(FileName.LastIndexOf("\") + 1, FileName.Length - (FileName.LastIndexOf("\") + 1))
                Objets.LocalSaveSetting("SD-One", "Config", "RepertoireEtat", FileName.Substring(0, FileName.LastIndexOf("\")))
            Else
                ' Cancelling closes the notice and leaves both the files and the table untouched.
                MsgBulle.Close()
                Exit Sub
            End If
            FileA.Dispose()
            ' If a file with that target name already exists it is not overwritten; the new record
            ' points to the existing file.
            If Not IO.File.Exists(SBOcomp.AttachMentPath & "\" & ZeCodeDos & "_" & FileNameOnly) Then
                System.IO.File.Copy(FileName, SBOcomp.AttachMentPath & "\" & ZeCodeDos & "_" & FileNameOnly)
            End If
            ' Code and Name get the same new number from GetNextCode.
            Dim NewCode As Integer = clsDossierPJ.GetNextCode
            UserTable.Code = NewCode.ToString
            UserTable.Name = UserTable.Code
            UserTable.UserFields.Fields.Item("U_Dossier").Value = ZeCodeDos
            UserTable.UserFields.Fields.Item("U_FileName").Value = FileNameOnly
            UserTable.UserFields.Fields.Item("U_FileExt").Value = FileExt
            UserTable.UserFields.Fields.Item("U_FileAccess").Value = SBOcomp.AttachMentPath & "\" & ZeCodeDos & "_" & FileNameOnly
            If UserTable.Add() <> 0 Then
                SBOapp.MessageBox("Impossible d'affecter la pièce jointe au dossier. " & SBOcomp.GetLastErrorDescription)
            End If
            ' The notice slides off the right edge of the screen. The 21 passes of about 10 ms let
            ' that animation play before the notice is closed.
            MsgBulle.BackGround_Move(Screen.PrimaryScreen.WorkingArea.Width + 5, Screen.PrimaryScreen.WorkingArea.Height - MsgBulle.Height - 100, 3)
            MsgBulle.GoAway()
            For i As Integer = 0 To 2 * 6 + 8 'boucle évènementiele
                Application.DoEvents()
                System.Threading.Thread.Sleep(10)
            Next
            MsgBulle.Close()
            LoadPJ()
        Catch ex As Exception
            LogError("frmDossier.AddPJ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the first selected attachment row in row order. The table record is removed first
    ''' and the stored file is deleted only if that removal succeeds. With no row selected, the
    ''' Item(0) call throws and the error is logged.
    ''' </summary>
    Private Sub RemovePJ()
        Try
            Dim ZeNow As Date = Now
            Dim ZeGrid As SAPbouiCOM.Grid = SboFormItems.Item("ZeGridPJ").Specific
            ' The selected grid row is turned into its DataTable row so the right Code is read.
            Dim Row As Integer = ZeGrid.GetDataTableRowIndex(ZeGrid.Rows.SelectedRows().Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))
            Dim ZeKey As String = ZeGrid.DataTable.GetValue("Code", Row)
            Dim FileAc As String
            Dim ZeUserTable As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item("IXVINOR_DOSSIER_PJ")
            If ZeUserTable.GetByKey(ZeKey) Then
                FileAc = ZeUserTable.UserFields.Fields.Item("U_FileAccess").Value.ToString
                If ZeUserTable.Remove <> 0 Then
                    SBOapp.MessageBox("Impossible de supprimer la pièce jointe sélectionner : " & SBOcomp.GetLastErrorDescription)
                Else
                    If IO.File.Exists(FileAc) Then System.IO.File.Delete(FileAc)
                End If
            End If
            LoadPJ()
        Catch ex As Exception
            LogError("frmDossier.RemovePJ", ex)
        End Try
    End Sub

#End Region

End Class
