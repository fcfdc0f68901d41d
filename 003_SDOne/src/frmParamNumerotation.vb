' Shows a grid of OUDP rows in an SAP Business One form and writes edited numbering settings back
' to OUDP when item "1" is pressed. Load builds a unique form id, loads the SRF definition under
' it, disables menus and calls LoadSelect to fill the grid. itemEvent sends the button press to
' UpdateParams, which checks and updates each row in order. A row that fails a check stops the
' loop, but rows before it are already written.
Imports System.Xml
Imports IXVINOR_SBOClass

Public Class frmParamNumerotation
    ''' <summary>
    ''' Shared counter that gives each opened form its own id: the first is IXVINOR_NUM0, the next
    ''' IXVINOR_NUM1.
    ''' </summary>
    Private Shared IXVINOR_Numerotation As Integer = 0

    Public Shared Sub Load()
        Dim FormUID As String
        Dim xmlDoc As New Xml.XmlDocument
        Dim oForm As SAPbouiCOM.Form

        Try
            'Ouverture du form
            FormUID = "IXVINOR_NUM" & IXVINOR_Numerotation.ToString
            IXVINOR_Numerotation += 1

            xmlDoc = SBOTools.LoadAndCleanSRF(AppPath & "frmNumDossiers.srf")
            ' Overwrites the uid attribute so that LoadBatchActions creates the form under the new
            ' id instead of the id stored in the file.
            xmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUID

            SBOapp.LoadBatchActions(xmlDoc.InnerXml)
            SBOforms.Item(FormUID).EnableMenu("1292", False)
            SBOforms.Item(FormUID).EnableMenu("1293", False)
            SBOforms.Item(FormUID).EnableMenu("1281", False)
            SBOforms.Item(FormUID).EnableMenu("1291", False)
            SBOforms.Item(FormUID).EnableMenu("1282", False)
            SBOforms.Item(FormUID).EnableMenu("1289", False)
            SBOforms.Item(FormUID).EnableMenu("1290", False)
            SBOforms.Item(FormUID).EnableMenu("1288", False)

            'Récupération du form
            oForm = SBOforms.Item(FormUID)

            ' Links the form settings to the grid that LoadSelect fills.
            oForm.Settings.MatrixUID = "ZeGrid"
            oForm.Settings.Enabled = True

            'Chargement des informations
            LoadSelect(FormUID)

        Catch ex As Exception
            LogError("frmParamNumerotation.Load", ex)
        End Try
    End Sub

    Public Shared Sub LoadSelect(ByVal pformUid As String)
        Try
            Dim sql As String
            Dim oGrid As SAPbouiCOM.Grid

            ' UpdateParams reads the grid by these column aliases, so an alias renamed here must
            ' also change there.
            sql = "SELECT ""Name"" as ""Service"", ""Remarks"" as ""Description"", ""U_IXVINOR_Next"" as ""Prochain dossier"", ""U_IXVINOR_Cpt"" as ""Increment du compteur sur x caractères"" from OUDP"
            ' Freezes the form while the query runs; both the success path and the Catch unfreeze
            ' it.
            SBOforms.Item(pformUid).Freeze(True)
            oGrid = SBOforms.Item(pformUid).Items.Item("ZeGrid").Specific
            oGrid.DataTable.ExecuteQuery(sql)
            ' Only the next number and the counter width can be edited.
            oGrid.Columns.Item("Service").Editable = False
            oGrid.Columns.Item("Description").Editable = False

            SBOforms.Item(pformUid).Settings.Enabled = True
            SBOforms.Item(pformUid).Freeze(False)
        Catch ex As Exception
            SBOforms.Item(pformUid).Freeze(False)
            LogError("frmParamNumerotation.LoadSelect", ex)
        End Try
    End Sub

    Public Shared Sub itemEvent(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Select Case pEvent.EventType

                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    If pEvent.ItemUID = "1" Then
                        UpdateParams(pFormUID)
                    End If
            End Select

        Catch ex As Exception
            SBOforms.Item(pFormUID).Freeze(False)
            LogError("frmParamNumerotation.itemEvent", ex)
        End Try
    End Sub

    Public Shared Sub UpdateParams(ByVal pFormUID As String)
        Try
            Dim oRs As SAPbobsCOM.Recordset
            Dim oGrid As SAPbouiCOM.Grid
            Dim i As Integer
            Dim Cpt As Integer
            Dim NewNum As String
            Dim NumCode As String
            oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oGrid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific

            ' Each row is checked and saved before the next is read.
            For i = 0 To oGrid.DataTable.Rows.Count - 1
                NumCode = oGrid.DataTable.GetValue("Service", i)
                NewNum = oGrid.DataTable.GetValue("Prochain dossier", i)
                Cpt = oGrid.DataTable.GetValue("Increment du compteur sur x caractères", i)
                ' The next number must be exactly 5 characters.
                If NewNum.Length <> 5 Then
                    SBOapp.MessageBox("Attention, impossible de sauvegarder la numérotation pour " & NumCode & ". Le prochain numéro doit contenir 5 caractères", 1, "Ok")
                    Exit Sub
                End If
                ' Substring(5 - Cpt, Cpt) takes the last Cpt characters: "AB123" with Cpt 3 checks
                ' "123". Cpt 0 gives an empty string, which fails TryParse. A Cpt outside 0 to 5
                ' throws, and the Catch logs it.
                If Not Integer.TryParse(NewNum.Substring(5 - Cpt, Cpt), New Integer) Then
                    SBOapp.MessageBox("Attention, impossible de sauvegarder la numérotation pour " & NumCode & ". Les " & Cpt.ToString & " derniers caractères du prochain dossier ne sont pas des chiffres.", 1, "Ok")
                    Exit Sub
                End If
                ' Doubling quotes keeps values that contain an apostrophe valid inside the SQL
                ' literals. Cpt is an integer and goes into the query unquoted.
                oRs.DoQuery("Update OUDP set ""U_IXVINOR_Next""='" & NewNum.Replace("'", "''") & "' , ""U_IXVINOR_Cpt""=" & Cpt.ToString & " where ""Name""='" & NumCode.Replace("'", "''") & "'")
            Next
            ' This message appears only after every row has passed its checks.
            SBOapp.SetStatusBarMessage("Sauvegarde de la numérotation effectuée.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
        Catch ex As Exception
            LogError("frmParamNumerotation.UpdateParams", ex)
        End Try
    End Sub

End Class
