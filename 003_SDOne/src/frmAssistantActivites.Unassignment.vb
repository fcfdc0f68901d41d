' Detaches the activities selected in grid GR_6 from the order line selected in grid GR_4, with a
' waiting window shown during the work. Activities that have a value in "Index nouvelle activité"
' are reset only in the GR_3 data table, at the row that index names. Other activities are loaded
' as SAP Contacts objects by "Code activité", and their document link fields are cleared in the
' database.
Imports IXVINOR_SBOClass
Imports System.Security.Cryptography


Partial Public Class frmAssistantActivites

    Public Shared Sub DesaffectationActivites(ByVal pFormUID As String)
        Dim grdOrderLines, grdActivites, grdNewActivity As SAPbouiCOM.Grid
        Dim i, idx As Integer
        Dim oActivity As SAPbobsCOM.Contacts

        'Display of waiting message 
        Dim wait As New IXVINOR_Waiter.clsWaiter
        wait.Show("Désaffectation à la ligne de document." & vbNewLine & "Merci de bien vouloir patienter...", "CC")
        Try

        ' Sets the shared flag blocLost before the grids are changed.
        blocLost = True

        grdNewActivity = DirectCast(SBOForms.Item(pFormUID).Items.Item("GR_6").Specific, SAPbouiCOM.Grid)
        grdActivites = CType(SBOForms.Item(pFormUID).Items.Item("GR_3").Specific, SAPbouiCOM.Grid)
        grdOrderLines = CType(SBOForms.Item(pFormUID).Items.Item("GR_4").Specific, SAPbouiCOM.Grid)

        ' The first selected row of GR_4 gives the unit price, so at least one order line must be
        ' selected. The visual row is converted to its data table row first.
        Dim dblAmountHT As Double = grdOrderLines.DataTable.GetValue("Prix Unitaire", grdOrderLines.GetDataTableRowIndex(grdOrderLines.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))


        'delocalisation of the activities links to the order 
        For i = 0 To grdNewActivity.Rows.SelectedRows.Count - 1
            idx = grdNewActivity.GetDataTableRowIndex(grdNewActivity.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))

            'If activity is in modification 
            If grdNewActivity.DataTable.GetValue("Index nouvelle activité", idx) <> "" Then
                ' The index column value is used as a row number in GR_3, not in GR_6.
                grdActivites.DataTable.SetValue("Type de document", (grdNewActivity.DataTable.GetValue("Index nouvelle activité", idx)), "-")
                grdActivites.DataTable.SetValue("Document lié", grdNewActivity.DataTable.GetValue("Index nouvelle activité", idx), "")
                grdActivites.DataTable.SetValue("Ligne de document", (grdNewActivity.DataTable.GetValue("Index nouvelle activité", idx)), 0)
                ' The billed amount is cleared only when it matches the unit price. For a price of
                ' 120, an amount of 120 becomes 0 and an amount of 80 is kept.
                If grdActivites.DataTable.GetValue("Facturation HT", grdNewActivity.DataTable.GetValue("Index nouvelle activité", idx)) = dblAmountHT Then grdActivites.DataTable.SetValue("Facturation HT", (grdNewActivity.DataTable.GetValue("Index nouvelle activité", idx)), 0)
                'Else if activty is not under modification
            Else

                oActivity = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContacts)
                ' If the key is not found, the activity is skipped without any message.
                If oActivity.GetByKey(grdNewActivity.DataTable.GetValue("Code activité", idx)) = True Then


                    ' Update of activity 
                    oActivity.DocType = SAPbobsCOM.BoAddrDocTypes.bodt_None
                    oActivity.DocEntry = 0
                    oActivity.UserFields.Fields.Item("U_IXVINOR_LinkedObj").Value = "-"
                    oActivity.UserFields.Fields.Item("U_IXVINOR_LinkedOrder").Value = ""
                    oActivity.UserFields.Fields.Item("U_IXVINOR_LinkOrdrL").Value = 0
                    If oActivity.UserFields.Fields.Item("U_IXVINOR_FactuHT").Value = dblAmountHT Then oActivity.UserFields.Fields.Item("U_IXVINOR_FactuHT").Value = 0
                    lRetCode = oActivity.Update()

                    ' A failed update is only reported on the status bar, and the loop goes on to
                    ' the next activity.
                    If lRetCode <> 0 Then SBOTools.StatusBarSetText("Mise à jour de l'activité " & grdNewActivity.DataTable.GetValue("Code activité", idx) & " impossible", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)

                End If

            End If


        Next
        Finally
        ' Runs even if an exception occurs, so the waiting window always closes.
        wait.Close()
        End Try

    End Sub


End Class
