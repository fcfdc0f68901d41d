' Shows a dialog listing the print reports set up for a parent form's type, and opens the
' parameter form for the chosen report. frmSelectImpression_load builds an instance. Its
' constructor either opens the parameter form straight away, leaving FormUID unset so nothing is
' kept, or loads the dialog and fills its grid. The shared ItemEvent passes after-action events to
' the matching instance in colForms and removes that instance when its form closes. Pressing
' bImprime or double-clicking a row calls Print and then closes the dialog.
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.Objets
Imports SD_One_Tools


Public Class frmSelectImpression
    Private SBOForm As SAPbouiCOM.Form
    Private Zegrid As SAPbouiCOM.Grid
    Public FormUID As String
    Private ParentFormUID, ParentDossier As String
    ''' <summary>
    ''' Shared across instances, so each dialog gets a distinct UID suffix.
    ''' </summary>
    Private Shared IXVINOR_SelectImp As Integer = 0
    ''' <summary>
    ''' Keyed by FormUID, which lets ItemEvent check Contains and Remove by the event's form UID.
    ''' </summary>
    Private Shared colForms As New Collection

    Public Shared Sub frmSelectImpression_load(ByVal pformUid As String)
        Dim f As New frmSelectImpression(pformUid)
        If f.FormUID IsNot Nothing Then colForms.Add(f, f.FormUID)
    End Sub
    Public Shared Sub ItemEvent(ByVal pformUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent, ByRef pbubbleEvent As Boolean)

        ' Events before the action are ignored. The close is handled only after the instance has
        ' seen the event.
        If pEvent.BeforeAction = False Then
            For Each f As frmSelectImpression In colForms
                If f.FormUID = pformUID Then f.DoItemEvent(pEvent)
            Next
            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE AndAlso colForms.Contains(pformUID) Then colForms.Remove(pformUID)
        End If

    End Sub
    Private Sub New(pformUid As String)
        Dim oXML As New System.Xml.XmlDocument
        Try
            Dim i As Integer


            ParentFormUID = pformUid

            ' A dossier code is passed on only when the parent is an IXVINOR_Dossier form;
            ' otherwise Nothing is passed.
            If SBOforms.Item(pformUid).TypeEx = "IXVINOR_Dossier" Then
                ParentDossier = SBOforms.Item(pformUid).DataSources.UserDataSources.Item("CodeDos").ValueEx
            Else : ParentDossier = Nothing
            End If

            Dim MySDImpr As clsSDImpr
            MySDImpr = clsSDImpr.GetSDImprWithFormTypeEx(SBOforms.Item(ParentFormUID).TypeEx, True)
            ' On this path FormUID is never assigned, so frmSelectImpression_load keeps no
            ' instance and no dialog opens.
            If MySDImpr Is Nothing = False Then
                ClsImpressions.FrmParamEtat_load(MySDImpr.RptFile, MySDImpr.ParamFile, MySDImpr.MenuName, ParentDossier)
                Exit Sub
            End If

            ' The UID is built before incrementing, so the first dialog is "IXVINOR_SelImp0".
            FormUID = "IXVINOR_SelImp" & IXVINOR_SelectImp.ToString
            IXVINOR_SelectImp += 1

            oXML = LoadAndCleanSRF(AppPath & "frmSelectImpr.srf")

            oXML.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUID
            SBOapp.LoadBatchActions(oXML.InnerXml)
            SBOforms.Item(FormUID).EnableMenu("1292", False)
            SBOforms.Item(FormUID).EnableMenu("1293", False)
            SBOforms.Item(FormUID).EnableMenu("1281", False)
            SBOforms.Item(FormUID).EnableMenu("1291", False)
            SBOforms.Item(FormUID).EnableMenu("1282", False)
            SBOforms.Item(FormUID).EnableMenu("1289", False)
            SBOforms.Item(FormUID).EnableMenu("1290", False)
            SBOforms.Item(FormUID).EnableMenu("1288", False)

            SBOForm = SBOforms.Item(FormUID)


            Dim CheminRPT As String
            CheminRPT = clsParamGeneraux.CheminRPT
            Dim Chemin As String = ""
            If CheminRPT <> "" Then Chemin = CheminRPT

            Zegrid = SBOForm.Items.Item("ZeGrid").Specific
            clsSDImpr.SDImpressionsToGridSAP(Zegrid, SBOforms.Item(pformUid).TypeEx)

            ' Rows are walked from last to first so that removing row i does not shift the rows
            ' still to be checked. If no report path is set, every row is removed.
            For i = Zegrid.DataTable.Rows.Count - 1 To 0 Step -1
                If Chemin = "" OrElse System.IO.File.Exists(Chemin + "\" + Zegrid.DataTable.GetValue("Nom Fichier", i)) = False Then
                    Zegrid.DataTable.Rows.Remove(i)
                End If
            Next

            Zegrid.Columns.Item(0).Visible = False
            Zegrid.Columns.Item(1).Visible = False
            Zegrid.Columns.Item(2).Editable = False
            Zegrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Auto

        Catch ex As Exception
            LogError("frmSelectImpression.New", ex)
        End Try
    End Sub
    Private Sub DoItemEvent(pevent As SAPbouiCOM.ItemEvent)

        If pevent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pevent.ItemUID = "bImprime" Then

            If Zegrid.Rows.SelectedRows.Count > 0 Then
                Print()
                SBOForm.Close()

            Else
                SBOapp.MessageBox("Veuillez sélectionner une impression.")
            End If
        End If

        ' Negative row numbers are skipped. Replacing the selection with the clicked row makes
        ' Print use that row.
        If pevent.EventType = SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK AndAlso pevent.ItemUID = "ZeGrid" AndAlso pevent.Row >= 0 Then
            Zegrid.Rows.SelectedRows.Clear()
            Zegrid.Rows.SelectedRows.Add(pevent.Row)
            Print()
            SBOForm.Close()

        End If
    End Sub
    Private Sub Print()
        Try
            Dim tbleImpressions As Hashtable = New Hashtable

            Dim MyForm As SAPbouiCOM.Form

            MyForm = SBOforms.Item(ParentFormUID)

            Dim MySDImpr As clsSDImpr
            ' Only the first selected row, in row order, is used. Its grid index is mapped to the
            ' DataTable index before Code is read.
            MySDImpr = New clsSDImpr(Zegrid.DataTable.GetValue("Code", Zegrid.GetDataTableRowIndex(Zegrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))))
            If MySDImpr Is Nothing = False Then
                ClsImpressions.FrmParamEtat_load(MySDImpr.RptFile, MySDImpr.ParamFile, MySDImpr.MenuName, ParentDossier)
            End If

        Catch ex As Exception
            LogError("frmSelectImpression.Print", ex)
        End Try
    End Sub

End Class
