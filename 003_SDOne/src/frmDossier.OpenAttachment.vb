Imports SAPbobsCOM
Imports SAPbouiCOM
Imports IXVINOR_ClassLib.IXVINOR_Tools
Imports IXVINOR_ClassLib.IXVINOR_DAO_Tools
Imports SD_One.modDAO_Tools
Partial Public Class frmDossier


#Region "Class used to handle SAP Form Events"


#Region "Classes used to declare SAP Form Items"

#End Region

#Region "Methods used to Handle SAP Form Items"

#Region "Methods used to Handle Buttons"


    ''' <summary>
    ''' Ouvre la pièce jointe
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub OpenPJ()
        Try
            Dim strHeure As DateTime = Now
            'On repère la position du MAIL dans la matrice.
            'On prend le premier MAIL sélectionné.
            Dim grdOrder As SAPbouiCOM.Grid = SboFormItems.Item("ZeGridPJ").Specific
            ' Row order means the lowest selected row index is used, not the first row the user
            ' clicked.
            Dim RowToUse As Integer = grdOrder.GetDataTableRowIndex(grdOrder.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))
            Dim strCodePJModale As String = CStr(grdOrder.DataTable.GetValue("Code", RowToUse))
            'Sur un clic on va rechercher le mail dans la table
            Dim utTableMail As SAPbobsCOM.UserTable
            utTableMail = SBOcomp.UserTables.Item("IXVINOR_DOSSIER_PJ")
            ' GetByKey returns False when no record has this Code; then nothing opens and nothing
            ' is logged.
            If utTableMail.GetByKey(strCodePJModale) Then
                Dim oCurrentPJ As String = utTableMail.UserFields.Fields.Item("U_FileAccess").Value.ToString
                Dim procStartInfo As System.Diagnostics.Process
                procStartInfo = New System.Diagnostics.Process()
                ' Opens the stored path with its default program. A missing file or absent file
                ' association throws and is logged below.
                System.Diagnostics.Process.Start(oCurrentPJ)
            End If
        Catch ex As Exception
            ' Errors are logged and not rethrown, so the caller never sees a failure.
            LogError("frmDossier.OpenPJ", ex)
        End Try
    End Sub


#End Region

#End Region

#End Region

End Class
