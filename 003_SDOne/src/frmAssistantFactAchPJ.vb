' Builds an SAP Business One form that lists supplier orders or goods receipts in one grid and
' scanned files from a configured folder in another, then turns the selected rows of both into a
' draft purchase invoice with attachments. Load creates a uniquely numbered copy of the SRF form,
' fills the document type combo, limits the partner choose-from-list to suppliers, fills both
' grids and lays them out. itemEvent routes user actions to LoadSelect, LoadFiles, FormResize and
' GenereDoc, while beforeItemEvent cancels header clicks and saves settings on close. The shared
' Loading flag stops FormResize from running until Load has filled both grids.
Imports System.IO
Imports SAPbouiCOM
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_SBOClass
Imports IXVINOR_SBOClass.SBOTools

Public Class frmAssistantFactAchPJ
    ''' <summary>
    ''' Shared counter for form uids: the first Load builds IXVINOR_FAPJ1 and leaves the counter at
    ''' 2, so several copies of the form can be open without a uid clash.
    ''' </summary>
    Private Shared frmAssistantFactAchPJ_Count As Integer = 1
    ''' <summary>
    ''' True from the start of Load until both grids are filled; FormResize exits while it is set,
    ''' and Load calls FormResize itself once it is cleared.
    ''' </summary>
    Private Shared Loading As Boolean = False
    Public Shared Sub Load()
        ' On this version the form is never built, only a status bar message is shown.
        If SBOTools.IsB1HVersion Then
            SBOTools.SetStatusBarMessage("Cette fonctionalité n'est pas disponible sur cette version", SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Exit Sub
        End If
        Dim uid As String
        Dim SBOXmlDoc As New Xml.XmlDocument
        Dim oForm As SAPbouiCOM.Form = Nothing
        Try
            Loading = True
            uid = "IXVINOR_FAPJ" & frmAssistantFactAchPJ_Count.ToString
            frmAssistantFactAchPJ_Count += 1
            SBOXmlDoc = LoadAndCleanSRF(AppPath & "frmAssistantFactAchPJ.srf")
            ' The uid attribute of the SRF template is overwritten before LoadBatchActions, so the
            ' same template can be loaded again under a new uid.
            SBOXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = uid
            ' LOAD THE FORM
            SBOapp.LoadBatchActions(SBOXmlDoc.InnerXml)

            ' Restores stored settings for this uid; beforeItemEvent saves them again on
            ' FORM_CLOSE.
            FormLoadSettings("SD-One", uid, True, False, "")

            oForm = SBOforms.Item(uid)
            oForm.Freeze(True)
            oForm.SupportedModes = 1

            ' The values are SAP Business One object type codes, stored in the DocType data
            ' source; LoadSelect passes them to the view, GenereDoc uses them as the business
            ' object type of the base documents, and a double click casts them to a form type.
            DirectCast(oForm.Items.Item("cTypeDoc").Specific, SAPbouiCOM.ComboBox).ValidValues.Add("22", "Commandes")
            DirectCast(oForm.Items.Item("cTypeDoc").Specific, SAPbouiCOM.ComboBox).ValidValues.Add("20", "Entrée de marchandises")

            ' **********************************************************************************
            '   Set the chooselist conditions
            ' **********************************************************************************
            Dim oCons As SAPbouiCOM.Conditions
            Dim oCon As SAPbouiCOM.Condition
            ' The single condition CardType = S restricts CFL_OCRD to suppliers.
            oCons = DirectCast(SBOapp.CreateObject(BoCreatableObjectType.cot_Conditions), SAPbouiCOM.Conditions)
            oCon = oCons.Add()
            oCon.Alias = "CardType"
            oCon.Operation = BoConditionOperation.co_EQUAL
            oCon.CondVal = "S"

            DirectCast(oForm.ChooseFromLists.Item("CFL_OCRD"), SAPbouiCOM.ChooseFromList).SetConditions(oCons)

            ' Order matters: unfreeze, fill both grids, clear Loading, then resize, so the resize
            ' runs on a built form.
            oForm.Freeze(False)
            LoadSelect(uid)
            LoadFiles(uid)
            Loading = False
            FormResize(uid)
        Catch ex As Exception
            ' On error Loading is reset so later resize events are not ignored forever, and the
            ' form is unfrozen only if it was reached.
            Loading = False
            LogError("frmAssistantFactAchPJ.Load", ex)
            If oForm IsNot Nothing Then oForm.Freeze(False)
        End Try
    End Sub
    ''' <summary>
    ''' Clicks on the header row (Row = -1) of either grid are cancelled by clearing pbubbleevent,
    ''' so SAP does not act on them.
    ''' </summary>
    Public Shared Sub beforeItemEvent(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent, ByRef pbubbleevent As Boolean)
        Try
            If pEvent.EventType = BoEventTypes.et_CLICK And pEvent.Row = -1 Then
                If pEvent.ItemUID = "ZeScans" Then
                    pbubbleevent = False
                End If
                If pEvent.ItemUID = "ZeDocs" Then
                    pbubbleevent = False
                End If
            End If
            If pEvent.EventType = BoEventTypes.et_FORM_CLOSE Then
                FormSaveSettings("SD-One", pFormUID, True, False, "")
            End If
        Catch ex As Exception
            LogError("frmAssistantFactAchPJ.beforeitemevent", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Runs after SAP has handled the event; each event type is tested separately, so one event can
    ''' trigger only the matching branch.
    ''' </summary>
    Public Shared Sub itemEvent(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            If pEvent.EventType = BoEventTypes.et_COMBO_SELECT AndAlso pEvent.ItemUID = "cTypeDoc" Then
                LoadSelect(pFormUID)
            End If
            If pEvent.EventType = BoEventTypes.et_CHOOSE_FROM_LIST Then
                Dim oCFLEvento As SAPbouiCOM.ChooseFromListEvent
                oCFLEvento = pEvent
                ' An empty selection clears CardCode, so the view is queried with an empty
                ' supplier; otherwise the first column of the first selected row is kept.
                If oCFLEvento.SelectedObjects Is Nothing OrElse oCFLEvento.SelectedObjects.Rows.Count = 0 Then
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("CardCode").ValueEx = ""
                Else
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("CardCode").ValueEx = oCFLEvento.SelectedObjects.GetValue(0, 0)
                End If
                LoadSelect(pFormUID)
            End If
            ' Only data rows (Row >= 0) react to a double click.
            If pEvent.EventType = BoEventTypes.et_DOUBLE_CLICK AndAlso pEvent.Row >= 0 Then
                If pEvent.ItemUID = "ZeDocs" Then
                    ' Opens the base document using the DocType code as form type and the hidden
                    ' DocEntry column of the clicked row as key.
                    SBOapp.OpenForm(CType(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DocType").ValueEx, SAPbouiCOM.BoFormObjectEnum), Nothing, _
                                    CType(CType(SBOforms.Item(pFormUID).Items.Item("ZeDocs").Specific, SAPbouiCOM.Grid).Columns.Item("DocEntry"), Object).GetText(pEvent.Row))
                End If
                If pEvent.ItemUID = "ZeScans" Then
                    ' The full path in Fichier is handed to Process.Start, which opens the file
                    ' with the application associated with its type.
                    Process.Start(CType(CType(SBOforms.Item(pFormUID).Items.Item("ZeScans").Specific, SAPbouiCOM.Grid).Columns.Item("Fichier"), Object).GetText(pEvent.Row))
                End If
            End If

            If pEvent.EventType = BoEventTypes.et_CLICK And pEvent.Row >= 0 Then
                If pEvent.ItemUID = "ZeDocs" Then
                    SelectGridRow(CType(SBOforms.Item(pFormUID).Items.Item("ZeDocs").Specific, SAPbouiCOM.Grid), pEvent)
                End If
                If pEvent.ItemUID = "ZeScans" Then
                    SelectGridRow(CType(SBOforms.Item(pFormUID).Items.Item("ZeScans").Specific, SAPbouiCOM.Grid), pEvent)
                End If
            End If

            If pEvent.EventType = BoEventTypes.et_ITEM_PRESSED Then
                If pEvent.ItemUID = "bActDoc" Then
                    LoadSelect(pFormUID)
                End If
                If pEvent.ItemUID = "bActScan" Then
                    LoadFiles(pFormUID)
                End If
                If pEvent.ItemUID = "bGenere" Then
                    GenereDoc(pFormUID)
                End If
            End If

            If pEvent.EventType = BoEventTypes.et_FORM_RESIZE Then
                FormResize(pFormUID)
            End If


        Catch ex As Exception
            LogError("frmAssistantFactAchPJ.itemEvent", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Splits the space left between the top area (64) and the button area (55) between the two
    ''' grids. Example: ClientHeight 601 gives 601 - 119 = 482, halved to 241, minus 10 = 231;
    ''' ZeScans then starts at 231 + 94 = 325, bActScan at 305 and item 7 at 310, and both grids get
    ''' ClientWidth - 30.
    ''' </summary>
    Private Shared Sub FormResize(ByVal pformUID As String)
        Try
            If Loading Then Exit Sub
            Dim oform As SAPbouiCOM.Form = SBOforms.Item(pformUID)

            Dim Height = oform.ClientHeight
            Height -= 64 ' le haut jusqu'à la ligne de l'oapository (décalage)
            Height -= 55 ' zone de boutons action : bas
            Height = Height / 2
            Height -= 10 ' on enlève 10 pour l'espace entre les deux grids
            Dim Width = oform.ClientWidth
            Width -= 30

            oform.Items.Item("ZeDocs").Height = Height
            oform.Items.Item("ZeDocs").Width = Width

            oform.Items.Item("ZeScans").Top = Height + 64 + 30
            oform.Items.Item("ZeScans").Height = Height
            oform.Items.Item("ZeScans").Width = Width
            oform.Items.Item("bActScan").Top = Height + 64 + 10
            oform.Items.Item("bActScan").Left = oform.Items.Item("bActDoc").Left
            oform.Items.Item("7").Top = Height + 64 + 15

        Catch ex As Exception
            LogError("frmAssistantFactAchPJ.FormResize", ex)
        End Try
    End Sub
    ''' <summary>
    ''' The form is frozen before the Try and unfrozen after it, so it is unfrozen even when the
    ''' query fails.
    ''' </summary>
    Private Shared Sub LoadSelect(ByVal pformUID As String)
        SBOforms.Item(pformUID).Freeze(True)
        Try
            Dim grille As SAPbouiCOM.Grid
            Dim odt As SAPbouiCOM.DataTable
            grille = CType(SBOforms.Item(pformUID).Items.Item("ZeDocs").Specific, SAPbouiCOM.Grid)
            grille.SelectionMode = BoMatrixSelect.ms_Single
            odt = grille.DataTable
            ' Both filter values go through StrClean before being placed between quotes in the
            ' call to IXVINOR_SD1_vwAssAchPJ.
            odt.ExecuteQuery("SELECT * FROM ""IXVINOR_SD1_vwAssAchPJ""('" _
                             & StrClean(SBOforms.Item(pformUID).DataSources.UserDataSources.Item("DocType").ValueEx, False) _
                             & "', '" & StrClean(SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CardCode").ValueEx, False) & "')")
            SBOTools.UI.Grid.EditableAllColumns(grille, False)
            SetRightJustifiedColumns(grille)
            ' DocEntry is hidden but still read by the double click handler and by GenereDoc.
            DirectCast(grille.Columns.Item("DocEntry"), SAPbouiCOM.GridColumn).Visible = False
            ' A first row whose DocEntry reads 0 is treated as the empty row left by a query with
            ' no result and is removed.
            If grille.DataTable.GetValue("DocEntry", 0) = 0 Then grille.DataTable.Rows.Clear()

        Catch ex As Exception
            LogError("frmAssistantFactAchPJ.LoadSelect", ex)
        End Try
        SBOforms.Item(pformUID).Freeze(False)
    End Sub
    Private Shared Sub LoadFiles(ByVal pFormUID As String)
        SBOforms.Item(pFormUID).Freeze(True)
        Try
            Dim grille As SAPbouiCOM.Grid
            Dim odt As SAPbouiCOM.DataTable
            grille = CType(SBOforms.Item(pFormUID).Items.Item("ZeScans").Specific, SAPbouiCOM.Grid)
            grille.SelectionMode = BoMatrixSelect.ms_Single
            odt = grille.DataTable
            ' The WHERE 1 = 2 part returns no row but fixes the column names and types; ScanDir
            ' appends one UNION ALL SELECT per file.
            Dim sqlQuery As String = "SELECT CAST('' AS NVARCHAR(4000)) AS ""Fichier"", CAST('' AS NVARCHAR(4000)) AS ""Nom du fichier"", CAST('' AS NVARCHAR(50)) AS ""extension"", CAST('' AS NCLOB) AS ""Rep"" FROM DUMMY WHERE 1 = 2"
            Dim sqlDir As String
            sqlQuery = TransformReqForCompatibiliy(sqlQuery, False, True, True)
            sqlDir = SD_One_Tools.clsParamGeneraux.RepScan
            ' With no scan folder set, only the empty base query runs and the grid stays empty.
            If sqlDir <> "" Then
                sqlQuery &= ScanDir(sqlDir)
            End If

            ' ORDER BY 1 sorts the files by full path.
            odt.ExecuteQuery(sqlQuery & " ORDER BY 1")
            SBOTools.UI.Grid.EditableAllColumns(grille, False)
            ' Same empty-row rule as in LoadSelect, tested on the Fichier column.
            If grille.DataTable.GetValue("Fichier", 0) = "" Then grille.DataTable.Rows.Clear()
            ' The hidden columns are still read by GenereDoc to name the attachment and copy the
            ' file.
            DirectCast(grille.Columns.Item("Nom du fichier"), SAPbouiCOM.GridColumn).Visible = False
            DirectCast(grille.Columns.Item("extension"), SAPbouiCOM.GridColumn).Visible = False
            DirectCast(grille.Columns.Item("Rep"), SAPbouiCOM.GridColumn).Visible = False
            grille.AutoResizeColumns()

        Catch ex As Exception
            LogError("frmAssistantFactAchPJ.LoadFiles", ex)
        End Try
        SBOforms.Item(pFormUID).Freeze(False)
    End Sub
    ''' <summary>
    ''' Recursive: each file in parentDir yields one SELECT row, then every subfolder is scanned and
    ''' its text appended. Example: C:\Scan\a.pdf gives 'C:\Scan\a.pdf', 'a', '.pdf', 'C:\Scan'.
    ''' Each level's text goes through TransformReqForCompatibiliy before it is returned.
    ''' </summary>
    Private Shared Function ScanDir(ByVal parentDir As String) As String
        Dim myDir As New DirectoryInfo(parentDir)
        Dim sql As String = ""
        For i As Integer = 0 To myDir.GetFiles.Length - 1
            sql &= " UNION ALL SELECT '" & StrClean(myDir.GetFiles()(i).FullName, False) & "', '" _
                & StrClean(Path.GetFileNameWithoutExtension(myDir.GetFiles()(i).Name), False) & "', '" & StrClean(myDir.GetFiles()(i).Extension, False) _
                & "' AS ""extension"", '" & StrClean(parentDir, False) & "' AS ""rep"""
        Next
        For i As Integer = 0 To myDir.GetDirectories.Length - 1
            sql &= ScanDir(myDir.GetDirectories()(i).FullName)
        Next
        Return TransformReqForCompatibiliy(sql, False, False, True)
    End Function
    ''' <summary>
    ''' Builds one draft purchase invoice from all selected base documents, attaches the selected
    ''' files, and removes the source files only when everything succeeded.
    ''' </summary>
    Private Shared Sub GenereDoc(ByVal pformUID As String)
        Dim ogridDoc As SAPbouiCOM.Grid
        Dim ogridScan As SAPbouiCOM.Grid
        Dim oDoc As SAPbobsCOM.Documents
        Dim oDocClone As SAPbobsCOM.Documents
        Dim lign As Integer
        Dim i As Integer
        Dim y As Integer
        Dim x As Integer
        Dim CompletOK As Boolean
        Dim CompletError As String
        Dim cle As Integer
        Dim oPJ As SAPbobsCOM.Attachments2
        Dim oPJLines As SAPbobsCOM.Attachments2_Lines
        Dim z As Integer
        Dim h As Integer
        Dim RowScan As Integer
        Dim DocEntry As Integer

        Try
            ogridDoc = CType(SBOforms.Item(pformUID).Items.Item("ZeDocs").Specific, SAPbouiCOM.Grid)
            ogridScan = CType(SBOforms.Item(pformUID).Items.Item("ZeScans").Specific, SAPbouiCOM.Grid)
            ' At least one row must be selected in each grid.
            If ogridDoc.Rows.SelectedRows.Count = 0 OrElse ogridScan.Rows.SelectedRows.Count = 0 Then
                SBOapp.MessageBox("Veuillez sélectionner au moins un document et un fichier pour la génération.", 1, "Ok", "", "")
                Exit Sub
            End If


            Dim TypeDoc = CInt(SBOforms.Item(pformUID).DataSources.UserDataSources.Item("DocType").ValueEx)
            ' A draft object with DocObjectCode set to purchase invoice, so the result is a draft
            ' invoice, not a posted one.
            oDoc = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDrafts)
            lign = 0
            cle = 0
            oDoc.DocObjectCode = SAPbobsCOM.BoObjectTypes.oPurchaseInvoices

            For i = 0 To ogridDoc.Rows.SelectedRows.Count - 1
                oDocClone = SBOcomp.GetBusinessObject(TypeDoc)
                ' Rows are taken in selection order and mapped to DataTable rows, which can differ
                ' from grid rows after sorting.
                y = ogridDoc.GetDataTableRowIndex(ogridDoc.Rows.SelectedRows.Item(i, BoOrderType.ot_SelectionOrder))
                ' A document that cannot be read by key is skipped without a message.
                If oDocClone.GetByKey(CInt(ogridDoc.DataTable.GetValue("DocEntry", y))) Then
                    ' Supplier, today's dates and header user fields come only from the first
                    ' selected document.
                    If i = 0 Then
                        oDoc.CardCode = oDocClone.CardCode
                        oDoc.DocDate = Date.Now
                        oDoc.TaxDate = Date.Now
                        SBOTools.DI.UserFieldsCopy(oDocClone, oDoc, True)
                    End If

                    ' Each line not closed becomes one draft line linked to its base line, for its
                    ' remaining open quantity. lign counts draft lines over all documents;
                    ' Lines.Add is called only from the second line on, because the draft starts
                    ' with one empty line.
                    For x = 0 To oDocClone.Lines.Count - 1
                        oDocClone.Lines.SetCurrentLine(x)
                        If oDocClone.Lines.LineStatus <> SAPbobsCOM.BoStatus.bost_Close Then
                            If lign > 0 Then oDoc.Lines.Add()
                            oDoc.Lines.BaseEntry = oDocClone.DocEntry
                            oDoc.Lines.BaseType = oDocClone.DocObjectCode
                            oDoc.Lines.BaseLine = oDocClone.Lines.LineNum
                            oDoc.Lines.Quantity = oDocClone.Lines.RemainingOpenQuantity
                            SBOTools.DI.UserFieldsCopy(oDocClone.Lines, oDoc.Lines, True)
                            z = 0
                            ' z counts copied expenses for the current line only, so the first
                            ' expense fills the existing row and later ones call Add.
                            For h = 0 To oDocClone.Lines.Expenses.Count - 1
                                oDocClone.Lines.Expenses.SetCurrentLine(h)
                                If oDocClone.Lines.Expenses.ExpenseCode <> 0 Then
                                    If z <> 0 Then
                                        oDoc.Lines.Expenses.Add()
                                    End If
                                    oDoc.Lines.Expenses.LineNumber = oDoc.Lines.LineNum
                                    oDoc.Lines.Expenses.BaseGroup = oDocClone.Lines.Expenses.GroupCode
                                    oDoc.Lines.Expenses.GroupCode = oDocClone.Lines.Expenses.GroupCode
                                    ' The line expense is prorated to the open quantity. Example:
                                    ' total 100, quantity 10, remaining 4 gives 100 * (4 / 10) =
                                    ' 40.
                                    oDoc.Lines.Expenses.LineTotal = oDocClone.Lines.Expenses.LineTotal * (oDocClone.Lines.RemainingOpenQuantity / oDocClone.Lines.Quantity)
                                    SBOTools.DI.UserFieldsCopy(oDocClone.Lines.Expenses, oDoc.Lines.Expenses, True)
                                    z += 1
                                End If
                            Next
                            lign += 1
                        End If
                    Next
                    ' Open header expenses with a code are linked to their base document and
                    ' copied at full amount; cle counts them over all documents, so only the first
                    ' one uses the existing row.
                    For h = 0 To oDocClone.Expenses.Count - 1
                        oDocClone.Expenses.SetCurrentLine(h)
                        If oDocClone.Expenses.Status = SAPbobsCOM.BoStatus.bost_Open AndAlso oDocClone.Expenses.ExpenseCode <> 0 Then
                            If cle <> 0 Then
                                oDoc.Expenses.Add()
                            End If
                            cle += 1
                            oDoc.Expenses.BaseDocEntry = oDocClone.DocEntry
                            oDoc.Expenses.BaseDocLine = oDocClone.Expenses.LineNum
                            oDoc.Expenses.BaseDocType = oDocClone.DocObjectCode
                            oDoc.Expenses.LineTotal = oDocClone.Expenses.LineTotal
                        End If
                    Next

                End If
            Next
            CompletOK = False
            CompletError = ""
            ' If the draft cannot be added, nothing is attached and no file is touched.
            If oDoc.Add() <> 0 Then
                SetStatusBarMessage("SD-One : GenereDoc : erreur a la création de la facture(" & SBOcomp.GetLastErrorDescription & ")", BoMessageTime.bmt_Short, True)
                Exit Sub
            End If
            ' Reloading by the new key gives the DocEntry used to open the draft and the loaded
            ' object needed for Update.
            If oDoc.GetByKey(SBOcomp.GetNewObjectKey()) Then
                DocEntry = oDoc.DocEntry
                oPJ = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oAttachments2)
                oPJLines = oPJ.Lines
                For y = 0 To ogridScan.Rows.SelectedRows.Count - 1
                    RowScan = ogridScan.GetDataTableRowIndex(ogridScan.Rows.SelectedRows.Item(y, BoOrderType.ot_SelectionOrder))
                    If y <> 0 Then
                        oPJLines.Add()
                    End If
                    ' The attachment name is the hidden file name plus "_" and a yyyyMMddHHmm time
                    ' stamp, and the extension loses its dot (".pdf" becomes "pdf"); the file is
                    ' copied to the temp folder under that name, overwriting any file already
                    ' there.
                    oPJLines.FileName = ogridScan.DataTable.GetValue("Nom du fichier", RowScan) + "_" + Format(Date.Now, "yyyyMMddHHmm")
                    oPJLines.FileExtension = CType(ogridScan.DataTable.GetValue("extension", RowScan), String).Replace(".", "")
                    oPJLines.SourcePath = My.Computer.FileSystem.SpecialDirectories.Temp
                    File.Copy(CType(ogridScan.DataTable.GetValue("Fichier", RowScan), String), _
                              My.Computer.FileSystem.SpecialDirectories.Temp & "\" & oPJLines.FileName & "." & oPJLines.FileExtension, True)
                Next


                ' CompletOK becomes True only when the attachment is added and the draft is
                ' updated with its key.
                If oPJ.Add() <> 0 Then
                    SetStatusBarMessage("SD-One : GenereDoc : erreur a la création de la pièce jointe (" & SBOcomp.GetLastErrorDescription & ")", BoMessageTime.bmt_Short, True)
                Else
                    oDoc.AttachmentEntry = SBOcomp.GetNewObjectKey()
                    If oDoc.Update() <> 0 Then
                        SetStatusBarMessage("SD-One : GenereDoc : erreur a l'intégration des fichiers sélectionner (" & SBOcomp.GetLastErrorDescription & ")", BoMessageTime.bmt_Short, True)
                    Else
                        CompletOK = True
                    End If
                End If
            End If
            ' The draft is opened whether or not the attachments succeeded.
            SBOapp.OpenForm(BoFormObjectEnum.fo_Drafts, Nothing, DocEntry)
            ' On failure the scanned files are kept, so they can be used again.
            If Not CompletOK Then
                SBOapp.MessageBox("La facture a été créée, mais il a été impossible de lui ajouter les pièces jointes. " & Chr(13) & Chr(10) & CompletError, 1, "Ok", "", "")
                Exit Sub
            End If

            ' Only after full success are the source files deleted, then the file grid is reloaded
            ' so they disappear from it.
            For y = 0 To ogridScan.Rows.SelectedRows.Count - 1
                RowScan = ogridScan.GetDataTableRowIndex(ogridScan.Rows.SelectedRows.Item(y, BoOrderType.ot_SelectionOrder))
                File.Delete(CType(ogridScan.DataTable.GetValue("Fichier", RowScan), String))
            Next
            LoadFiles(pformUID)
            SBOapp.MessageBox("La facture a été créée avec succes en préenregistré ", 1, "Ok", "", "")


        Catch ex As Exception
            LogError("frmAssistantFactAchPJ.GenereDoc", ex)
        End Try
    End Sub
End Class
