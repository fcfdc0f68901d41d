' Lists sales orders that have activities linked to their lines and an open invoice line based on
' those lines, then moves the chosen orders' activities onto the invoice lines. load checks first
' with commandesExistantes and opens nothing when there is no match. It then builds the form from
' its SRF file and fills the grid through loadCommandes and initGridColonne. The event handlers
' open the order or invoice behind a link, toggle row selection with GridSelect, and on bAff call
' changementAffectationActivites before closing the form.
Option Explicit On

Imports System.Xml
Imports IXVINOR_SBOClass
Imports IXVINOR_SBOClass.SBOTools
Imports System.Runtime.InteropServices

Public Class frmChangAffectationActivite

    ''' <summary>
    ''' Shared by load, which stores the match count from commandesExistantes in it, and by
    ''' changementAffectationActivites, which stores each activity Update return code in it, where
    ''' nonzero means the update failed.
    ''' </summary>
    Private Shared lRetCode As Int32 = 0
    ''' <summary>
    ''' Appended to the form UID so each opening gets its own UID, e.g. IXVINOR_CAAD0, then
    ''' IXVINOR_CAAD1.
    ''' </summary>
    Private Shared IXVINOR_Num As Integer = 0

#Region "Chargement du formulaire"

    ''' <summary>
    ''' Stops at once under IsB1HVersion, and shows a message box instead of a form when no order
    ''' qualifies. The form uid in the SRF is overwritten with sFormUID before LoadBatchActions, so
    ''' several instances can be open at once. The counter is incremented before loading, so a
    ''' failed load still uses up a number.
    ''' </summary>
    Public Shared Sub load()
        If IsB1HVersion Then
            SetStatusBarMessage("Cette fonctionalité n'est pas disponible sur cette version", SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Return
        End If
        Dim oXmlDoc As New System.Xml.XmlDocument
        Dim sFormUID As String = ""
        Try
            lRetCode = commandesExistantes()
            If lRetCode = 0 Then
                SBOapp.MessageBox("Il n'y a pas de facture de prépaiement liée à une commande ayant des activités affectectés.")
                Return
            End If
            sFormUID = "IXVINOR_CAAD" & IXVINOR_Num.ToString
            IXVINOR_Num = IXVINOR_Num + 1
            'Chargement du formulaire à partir du fichier XML
            oXmlDoc = LoadAndCleanSRF(AppPath & "frmChangAffectationActivite.srf")
            oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = sFormUID
            'Ajout du formulaire
            SBOapp.LoadBatchActions(oXmlDoc.InnerXml)
            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(sFormUID)
            oForm.EnableMenu("1281", False)
            oForm.EnableMenu("1291", False)
            oForm.EnableMenu("1282", False)
            oForm.EnableMenu("1289", False)
            oForm.EnableMenu("1290", False)
            oForm.EnableMenu("1288", False)

            ' The wait window stays up and the form is frozen while loadCommandes runs its query
            ' and fills the grid, so the form does not redraw partway through.
            Dim oWaitWindow As New IXVINOR_Waiter.clsWaiter()
            oWaitWindow.Show("Liste des commandes en cours." & vbCrLf & "Merci de bien vouloir patienter...", "CC")
            SBOforms.Item(sFormUID).Freeze(True)

            loadCommandes(sFormUID)

            SBOforms.Item(sFormUID).Freeze(False)
            oWaitWindow.Close()

            oForm = Nothing
        Catch ex As Exception
            SetStatusBarMessage("SD-One : frmChangAffectationActivite.Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try

    End Sub


#End Region

#Region "Gestion des evènements"

    ''' <summary>
    ''' Handles the link arrows of grCmd before the client does. Setting pBubbleEvent to False
    ''' cancels the default link handling, and the form is then opened here. The clicked cell holds
    ''' a DocNum, which is passed with object type 17 for orders or 13 for invoices to
    ''' GetObjectKeyFromStrings to build the key for OpenForm.
    ''' </summary>
    Public Shared Sub beforeItemEvent(ByVal sFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Try
            Select Case pEvent.EventType
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    Select Case pEvent.ItemUID
                        Case "grCmd"
                            Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(sFormUID).Items.Item(pEvent.ItemUID).Specific
                            Select Case pEvent.ColUID
                                Case "Commande"
                                    pBubbleEvent = False
                                    SBOapp.OpenForm(SAPbouiCOM.BoFormObjectEnum.fo_Order, "", SBOTools.GetObjectKeyFromStrings("17", oGrid.DataTable.GetValue(pEvent.ColUID, pEvent.Row)))
                                Case "Facture de prépaiement"
                                    pBubbleEvent = False
                                    SBOapp.OpenForm(SAPbouiCOM.BoFormObjectEnum.fo_Invoice, "", SBOTools.GetObjectKeyFromStrings("13", oGrid.DataTable.GetValue(pEvent.ColUID, pEvent.Row)))
                            End Select
                    End Select
            End Select
        Catch ex As Exception
            SetStatusBarMessage("SD-One : frmChangAffectationActivite.beforeItemEvent : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    ''' <summary>
    ''' bAnn closes without changes. bAff runs the reassignment and then closes. Because
    ''' changementAffectationActivites catches its own errors, the form closes even when some
    ''' updates fail, and those failures appear only on the status bar.
    ''' </summary>
    Public Shared Sub itemEvent(ByVal sFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        Try
            ' After FORM_CLOSE the form is gone and Forms.Item would fail.
            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE Then Return
            Dim oForm As SAPbouiCOM.Form = SBOapp.Forms.Item(sFormUID)
            Select Case pEvent.EventType
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    Select Case pEvent.ItemUID
                        Case "bAnn"
                            oForm.Close()
                        Case "bAff"
                            changementAffectationActivites(sFormUID)
                            oForm.Close()
                    End Select
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    Select Case pEvent.ItemUID
                        Case "grCmd"
                            GridSelect(sFormUID, pEvent)
                    End Select
            End Select
        Catch ex As Exception
            SetStatusBarMessage("SD-One : frmChangAffectationActivite.itemEvent : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub


#End Region

#Region "Methodes"

    ''' <summary>
    ''' Counts distinct order and invoice pairs. A pair qualifies when an order line is the base
    ''' (BaseType 17, matching BaseLine) of an open line on an open invoice with isIns = 'Y'. Both
    ''' lines must share U_IXVINOR_Dossier, and an activity must point at that order number, line
    ''' and Dossier with LinkedObj '17'. DocNum is cast to text because U_IXVINOR_LinkedOrder is
    ''' compared as a string. Any error returns 0, which load treats as no data.
    ''' </summary>
    Private Shared Function commandesExistantes() As Int32
        Dim oRs As SAPbobsCOM.Recordset = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        Try
            Dim iRecordCount As Int32
            Dim sQuery As String = "SELECT DISTINCT Cmd.DocNum, Fac.DocNum " & _
                    "FROM ORDR Cmd " & _
                    "INNER JOIN RDR1 lCmd ON lCmd.DocEntry = Cmd.DocEntry " & _
                    "INNER JOIN INV1 lFac ON lFac.BaseEntry = lCmd.DocEntry AND lFac.BaseLine = lCmd.LineNum AND lFac.BaseType = 17 AND lFac.U_IXVINOR_Dossier = lCmd.U_IXVINOR_Dossier AND lFac.LineStatus <> 'C' " & _
                    "INNER JOIN OINV Fac ON Fac.DocEntry = lFac.DocEntry AND Fac.isIns = 'Y' AND Fac.DocStatus <> 'C' " & _
                    "INNER JOIN OCLG Act ON Act.U_IXVINOR_LinkedObj = '17' AND Act.U_IXVINOR_LinkedOrder = CAST(Cmd.DocNum AS VARCHAR(20)) AND Act.U_IXVINOR_LinkOrdrL = lCmd.LineNum AND Act.U_IXVINOR_Dossier = lCmd.U_IXVINOR_Dossier"
            oRs.DoQuery(sQuery)
            iRecordCount = oRs.RecordCount
            Marshal.ReleaseComObject(oRs)
            Return iRecordCount
        Catch ex As Exception
            Marshal.ReleaseComObject(oRs)
            SBOTools.SetStatusBarMessage("SD-One : frmChangAffectationActivite.commandeExistante : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Uses the same join as commandesExistantes. The aliases Commande and Facture de prépaiement
    ''' become the grid column UIDs that initGridColonne, beforeItemEvent and
    ''' changementAffectationActivites look up by name, so renaming an alias breaks all three. The
    ''' recordset only checks for rows; the grid's DataTable runs the query again to fill itself.
    ''' </summary>
    Private Shared Sub loadCommandes(ByRef sFormUID As String)
        Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            SBOforms.Item(sFormUID).Freeze(True)
            Dim sQuery As String = "SELECT DISTINCT Cmd.DocNum AS 'Commande', Fac.DocNum AS 'Facture de prépaiement' " & _
                    "FROM ORDR Cmd " & _
                    "INNER JOIN RDR1 lCmd ON lCmd.DocEntry = Cmd.DocEntry " & _
                    "INNER JOIN INV1 " & "lFac ON lFac.BaseEntry = lCmd.DocEntry AND lFac.BaseLine = lCmd.LineNum AND lFac.BaseType = 17 AND lFac.U_IXVINOR_Dossier = lCmd.U_IXVINOR_Dossier AND lFac.LineStatus <> 'C' " & _
                    "INNER JOIN OINV Fac ON Fac.DocEntry = lFac.DocEntry AND Fac.isIns = 'Y' AND Fac.DocStatus <> 'C' " & _
                    "INNER JOIN OCLG Act ON Act.U_IXVINOR_LinkedObj = '17' AND Act.U_IXVINOR_LinkedOrder = CAST(Cmd.DocNum AS VARCHAR(20)) AND Act.U_IXVINOR_LinkOrdrL = lCmd.LineNum AND Act.U_IXVINOR_Dossier = lCmd.U_IXVINOR_Dossier"
            oRs.DoQuery(sQuery)
            ' With no rows the grid is left empty and only the freeze is undone.
            If oRs.RecordCount = 0 Then
                SBOforms.Item(sFormUID).Freeze(False)
                Marshal.ReleaseComObject(oRs)
                Return
            End If
            Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(sFormUID).Items.Item("grCmd").Specific
            ' Selection by the client stays off: GridSelect adds or removes each clicked row, so
            ' several orders can be selected.
            oGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_None
            oGrid.DataTable.ExecuteQuery(sQuery)
            initGridColonne(sFormUID, "grCmd")
            SBOforms.Item(sFormUID).Freeze(False)
            Marshal.ReleaseComObject(oRs)
        Catch ex As Exception
            Marshal.ReleaseComObject(oRs)
            SetStatusBarMessage("SD-One : frmChangAffectationActivite.loadCommandes : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    ''' <summary>
    ''' Makes both grCmd columns read-only and gives them linked object types 17 and 13, so they
    ''' show link arrows whose clicks reach beforeItemEvent as et_MATRIX_LINK_PRESSED. Any other
    ''' grid UID is ignored.
    ''' </summary>
    Private Shared Sub initGridColonne(ByVal sFormUID As String, ByVal sGridUID As String)
        Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(sFormUID).Items.Item(sGridUID).Specific
        Dim oGridCol As SAPbouiCOM.GridColumns = oGrid.Columns
        Select Case sGridUID
            Case "grCmd"
                oGridCol.Item("Commande").Editable = False
                CType(oGridCol.Item("Commande"), SAPbouiCOM.EditTextColumn).LinkedObjectType = 17
                oGridCol.Item("Facture de prépaiement").Editable = False
                CType(oGridCol.Item("Facture de prépaiement"), SAPbouiCOM.EditTextColumn).LinkedObjectType = 13
                oGrid.AutoResizeColumns()
                oGrid.SelectionMode() = SAPbouiCOM.BoMatrixSelect.ms_None
        End Select
        oGridCol = Nothing
    End Sub

    ''' <summary>
    ''' Toggles the clicked row. With nothing selected the row is added. Otherwise the selected rows
    ''' are scanned in row order: a match is removed, and if there is no match the row is added.
    ''' Example: with rows 1 and 4 selected, clicking row 4 matches at index 1 and deselects it.
    ''' Clicking row 2 ends the scan on row 4 at the last index with no match, so row 2 is added.
    ''' </summary>
    Private Shared Sub GridSelect(ByVal sFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        Try
            Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(sFormUID).Items.Item(pEvent.ItemUID).Specific
            If oGrid.Rows.SelectedRows.Count = 0 Then
                oGrid.Rows.SelectedRows.Add(pEvent.Row)
            Else
                Dim iIndex As Integer = 0
                Dim iRow As Object = oGrid.Rows.SelectedRows.Item(iIndex, SAPbouiCOM.BoOrderType.ot_RowOrder)
                ' The loop ends on a match or at the last index, so iRow then holds either the
                ' clicked row or the last selected row checked.
                While iRow <> pEvent.Row And iIndex < oGrid.Rows.SelectedRows.Count - 1
                    iIndex = iIndex + 1
                    iRow = oGrid.Rows.SelectedRows.Item(iIndex, SAPbouiCOM.BoOrderType.ot_RowOrder)
                End While
                If iRow = pEvent.Row Then
                    oGrid.Rows.SelectedRows.Remove(iRow)
                Else
                    oGrid.Rows.SelectedRows.Add(pEvent.Row)
                End If
            End If
        Catch ex As Exception
            SetStatusBarMessage("SD-One : frmChangAffectationActivite.GridSelect : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    ''' <summary>
    ''' Works through each selected grid row, using GetDataTableRowIndex to map the visual row to
    ''' its DataTable row and read the order DocNum. It then queries each activity linked to that
    ''' order together with the open invoice line based on the same order line. An exception from
    ''' any row skips all remaining rows and activities.
    ''' </summary>
    Private Shared Sub changementAffectationActivites(ByRef sFormUID As String)
        Dim oRs As SAPbobsCOM.Recordset = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        Try
            Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(sFormUID).Items.Item("grCmd").Specific
            Dim oSelectedRows As SAPbouiCOM.SelectedRows = oGrid.Rows.SelectedRows
            Dim sQuery As String = ""
            Dim sCommande As String
            Dim i As Integer
            For i = 0 To oSelectedRows.Count - 1
                sCommande = oGrid.DataTable.GetValue("Commande", oGrid.GetDataTableRowIndex(oSelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)))
                sQuery = "SELECT Act.ClgCode, Cmd.DocEntry AS 'CmdDocEntry', Cmd.DocNum AS 'CmdDocNum', lCmd.LineNum AS 'CmdLineNum', Fac.DocEntry AS 'FacDocEntry', Fac.DocNum AS 'FacDocNum', lFac.LineNum AS 'FacLineNum' " & _
                        "FROM OCLG Act " & _
                        "INNER JOIN ORDR Cmd ON Cmd.DocNum = Act.U_IXVINOR_LinkedOrder AND Act.U_IXVINOR_LinkedOrder = " & CLng(sCommande).ToString() & " AND Act.U_IXVINOR_LinkedObj = '17' " & _
                        "INNER JOIN RDR1 lCmd ON lCmd.DocEntry = Cmd.DocEntry AND lCmd.LineNum = Act.U_IXVINOR_LinkOrdrL AND Act.U_IXVINOR_Dossier = lCmd.U_IXVINOR_Dossier " & _
                        "INNER JOIN INV1 lFac ON lFac.BaseEntry = lCmd.DocEntry AND lFac.BaseLine = lCmd.LineNum AND lFac.BaseType = 17 AND lFac.U_IXVINOR_Dossier = lCmd.U_IXVINOR_Dossier AND lFac.LineStatus <> 'C' " & _
                        "INNER JOIN OINV Fac ON Fac.DocEntry = lFac.DocEntry AND Fac.isIns = 'Y' AND Fac.DocStatus <> 'C'"
                oRs.DoQuery(sQuery)
                While Not oRs.EoF
                    Dim oBPActivity As SAPbobsCOM.Contacts = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContacts), SAPbobsCOM.Contacts)
                    ' Activities that GetByKey cannot load are skipped without a message.
                    If oBPActivity.GetByKey(oRs.Fields.Item("ClgCode").Value) Then
                        ' Repoints the activity from the order line to the invoice line. LinkedObj
                        ' becomes 13, LinkedOrder becomes the invoice DocNum as text, LinkOrdrL
                        ' becomes the invoice line, and DocType and DocEntry become the invoice.
                        ' After this the activity no longer matches the order-based queries, so
                        ' the order drops out of the list on the next load.
                        oBPActivity.UserFields.Fields.Item("U_IXVINOR_LinkedObj").Value = "13"
                        oBPActivity.UserFields.Fields.Item("U_IXVINOR_LinkedOrder").Value = oRs.Fields.Item("FacDocNum").Value.ToString
                        oBPActivity.UserFields.Fields.Item("U_IXVINOR_LinkOrdrL").Value = oRs.Fields.Item("FacLineNum").Value
                        oBPActivity.DocType = 13
                        oBPActivity.DocEntry = oRs.Fields.Item("FacDocEntry").Value.ToString
                        lRetCode = oBPActivity.Update
                        ' A failed update is reported for that activity only, and the loop moves
                        ' on to the next one.
                        If lRetCode <> 0 Then
                            SBOTools.StatusBarSetText("Mise à jour de l'activité " & oRs.Fields.Item("ClgCode").Value.ToString & " a échoué.", SAPbouiCOM.BoMessageTime.bmt_Long, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                        End If
                    End If
                    oRs.MoveNext()
                End While
            Next
            Marshal.ReleaseComObject(oRs)
        Catch ex As Exception
            Marshal.ReleaseComObject(oRs)
            SetStatusBarMessage("SD-One : frmChangAffectationActivite.changementAffectationActivites : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

#End Region

End Class
