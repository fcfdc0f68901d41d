' Recomputes the activity-count column of grid GR_2 from the open lines of the sales order whose
' number is held in the form's cmdNum data source. Counts are first reset to zero, then each order
' line adds its quantity to every grid row matching both its folder and task code.
Partial Public Class frmAssistantActivites
#Region "Remplissage Grid 2"
    Private Shared Sub remplissageGR_2(ByVal pStrFormUID As String)
        Dim oRecSet As SAPbobsCOM.Recordset
        oRecSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Try
            Dim pStrNumDossier As String
            Dim oLoopCmd As String
            Dim pITMDossier As String
            Dim j As Integer

            Dim pDblQuantite As Double
            Dim pSTRDossierGRVIE As String
            Dim pSTRTacheGRVIE As String
            Dim pINTNbActivitePrevueDOS As Integer
            Dim pINTLOOPvieux As Integer
            Dim pSTRCodeTacheVIEUX As String

            Dim oGrid As SAPbouiCOM.Grid
            oGrid = SBOforms.Item(pStrFormUID).Items.Item("GR_2").Specific

            ' The reset is needed because the loop below accumulates; without it, a repeated call
            ' would add onto earlier totals.
            For pINTLOOPvieux = 0 To oGrid.DataTable.Rows.Count - 1
                oGrid.DataTable.SetValue("Nombre d'activités", pINTLOOPvieux, 0)
            Next

            pStrNumDossier = SBOforms.Item(pStrFormUID).DataSources.UserDataSources.Item("cmdNum").ValueEx

            ' CLng throws on a non-numeric cmdNum, which jumps to the Catch and leaves every count
            ' at zero; lines with status 'C' are left out.
            oLoopCmd = "SELECT ""lCmd"".""U_IXVINOR_Dossier"", ""lCmd"".""U_IXVINOR_TACHEDossier"", ""lCmd"".""Quantity"" " & _
                           "FROM " & _
                                "ORDR ""Cmd"" " & _
                                "INNER JOIN RDR1 ""lCmd"" ON ""lCmd"".""DocEntry"" = ""Cmd"".""DocEntry"" AND ""Cmd"".""DocNum"" = " & CLng(pStrNumDossier).ToString() & " AND ""lCmd"".""LineStatus"" <> 'C'"
            oRecSet.DoQuery(oLoopCmd)
            While Not oRecSet.EoF
                pITMDossier = oRecSet.Fields.Item("U_IXVINOR_Dossier").Value.ToString
                pSTRTacheGRVIE = oRecSet.Fields.Item("U_IXVINOR_TACHEDossier").Value.ToString
                pDblQuantite = oRecSet.Fields.Item("Quantity").Value
                For j = 0 To oGrid.DataTable.Rows.Count - 1
                    pSTRDossierGRVIE = oGrid.DataTable.GetValue("Dossier", j).ToString
                    pSTRCodeTacheVIEUX = oGrid.DataTable.GetValue("Code Tâche", j).ToString
                    ' Every matching row receives the quantity, so duplicate folder/task rows are
                    ' each incremented; order lines with no matching row are ignored.
                    If pSTRDossierGRVIE = pITMDossier And pSTRCodeTacheVIEUX = pSTRTacheGRVIE Then
                        pINTNbActivitePrevueDOS = oGrid.DataTable.GetValue("Nombre d'activités", j)
                        ' Rounding up happens per order line: two lines of 0.5 give 0+0.5→1, then
                        ' 1+0.5→2, not 1.
                        oGrid.DataTable.SetValue("Nombre d'activités", j, CInt(Math.Ceiling(pINTNbActivitePrevueDOS + pDblQuantite)))
                    End If
                Next
                oRecSet.MoveNext()
            End While
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecSet)

        Catch ex As Exception
            LogError("frmAssistantActivites.remplissageGR_2", ex)
            ' The recordset is released on the error path as well.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecSet)
        End Try
    End Sub
#End Region
End Class
