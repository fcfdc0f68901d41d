' Opens a settings form that lists the user-defined fields of the OCLG table and lets the user
' tick which ones are visible, storing the choices in the @IXVINOR_OPTSAISIE table. Load builds
' the form from the SRF under a fresh UID and fills its grid through LoadSelect. itemEvent must be
' routed here so that pressing button "1" calls UpdateParams, which rewrites the stored options
' from the grid rows.
Imports SAPbouiCOM
Imports SAPbobsCOM
Imports System.Xml
Imports System.Collections.Generic
Imports SD_One_Tools

Public Class frmOptionSaisieRapide
#Region "launch form"
    ''' <summary>
    ''' Shared by every opening and only ever incremented, so a UID is not reused while the add-in
    ''' runs.
    ''' </summary>
    Private Shared IXVINOR_OptionSaisieRapide As Integer = 0
    Public Shared Sub Load()
        Try
            Dim FormUID As String
            Dim oXMLDoc As New Xml.XmlDocument

            ' The counter makes each opening get a new UID (IXVINOR_OptSR0, then IXVINOR_OptSR1),
            ' so several copies can be open at once.
            FormUID = "IXVINOR_OptSR" & IXVINOR_OptionSaisieRapide.ToString()
            IXVINOR_OptionSaisieRapide += 1

            oXMLDoc = IXVINOR_SBOClass.SBOTools.LoadAndCleanSRF(AppPath & "frmOptionSaisieRapide.srf")
            'Change the UID in the SRF to FormUID
            oXMLDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUID
            ' The form exists in SBOforms only after this batch load, so the menu and grid calls
            ' below depend on this order.
            SBOapp.LoadBatchActions(oXMLDoc.InnerXml)

            SBOforms.Item(FormUID).EnableMenu("1292", False) 'Add row
            SBOforms.Item(FormUID).EnableMenu("1293", False) 'Delete row
            SBOforms.Item(FormUID).EnableMenu("1281", False) 'Find
            SBOforms.Item(FormUID).EnableMenu("1291", False) 'End of list
            SBOforms.Item(FormUID).EnableMenu("1282", False) 'Add
            SBOforms.Item(FormUID).EnableMenu("1289", False) 'Previous
            SBOforms.Item(FormUID).EnableMenu("1290", False) 'First
            SBOforms.Item(FormUID).EnableMenu("1288", False) 'Next


            Dim oForm As SAPbouiCOM.Form
            oForm = SBOforms.Item(FormUID)
            LoadSelect(FormUID)
        Catch ex As Exception
            LogError("frmOptionSaisieRapide.Load", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills ZeGrid with one row per OCLG field and its stored visibility flag.
    ''' </summary>
    Public Shared Sub LoadSelect(ByVal pformUid As String)
        Try
            ' The inner UNION gathers OCLG fields not prefixed IXVINOR_ plus every stored
            ' field/description pair. The INNER JOIN back to CUFD drops stored pairs whose field
            ' or description no longer exists, and the LEFT JOIN gives 'N' through COALESCE for
            ' fields with no stored row. The COLLATE clause is appended only when IsB1HVersion is
            ' false, making the field-name match case- and accent-sensitive.
            Dim mSQL As String = "SELECT T1.""AliasID"" AS ""Nom ZU"", " & _
                                 "T1.""Descr"" AS ""Description ZU"", " & _
                                 "COALESCE(T2.""U_IsDisplayed"", " & "'N'" & ") AS ""Visible"" " & _
                                 "FROM (" & _
                                 "SELECT ""AliasID"", ""Descr"" " & _
                                 "FROM CUFD WHERE ""TableID"" = " & "'OCLG'" & " AND LEFT(""AliasID"", 8) <> " & "'IXVINOR_'" & _
                                 " UNION SELECT ""U_FieldID"", ""U_Description"" FROM ""@IXVINOR_OPTSAISIE""" & _
                                 ") ""v"" INNER JOIN CUFD T1 ON T1.""AliasID""= ""v"".""AliasID"" AND T1.""Descr"" = ""v"".""Descr"" AND ""TableID"" = " & "'OCLG'" & _
                                 " LEFT JOIN ""@IXVINOR_OPTSAISIE"" T2 ON T1.""AliasID"" = T2.""U_FieldID""" & _
                                 IIf(IXVINOR_SBOClass.SBOTools.IsB1HVersion, "", " COLLATE FRENCH_CS_AS") & _
                                 " AND T1.""Descr"" = T2.""U_Description"""

            ' Freezing suspends redrawing while rows and columns change. The Catch also unfreezes,
            ' so a failed query does not leave the form frozen.
            SBOforms.Item(pformUid).Freeze(True)
            Dim otGrid As Grid = SBOforms.Item(pformUid).Items.Item("ZeGrid").Specific
            otGrid.DataTable.ExecuteQuery(mSQL)

            otGrid.Columns.Item("Nom ZU").Editable = False
            otGrid.Columns.Item("Description ZU").Editable = False
            ' A checkbox column shows "Y" as ticked, matching the 'Y'/'N' values the query returns
            ' and UpdateParams reads back.
            otGrid.Columns.Item("Visible").Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox


            otGrid.Columns.Item("Visible").TitleObject.Caption = "Visible dans l'assistant de création d'activités"

            SBOforms.Item(pformUid).Freeze(False)
        Catch ex As Exception
            SBOforms.Item(pformUid).Freeze(False)
            LogError("frmOptionSaisieRapide.LoadSelect", ex)
        End Try
    End Sub
#End Region

#Region "form Events"
    Public Shared Sub itemEvent(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Select Case pEvent.EventType
                Case BoEventTypes.et_ITEM_PRESSED

                    Select Case pEvent.ItemUID

                        Case "1" 'OK
                            UpdateParams(pFormUID)

                    End Select
            End Select
        Catch ex As Exception
            ' The form may still be frozen if the error came during a grid reload, so it is
            ' unfrozen here.
            SBOforms.Item(pFormUID).Freeze(False)
            LogError("frmOptionSaisieRapide.itemEvent", ex)
        End Try

    End Sub

#End Region
#Region "Private Functions"
    ''' <summary>
    ''' Replaces the stored options wholesale. All rows are deleted first, then every grid row,
    ''' ticked or not, is inserted again, so after a save the table mirrors the grid.
    ''' </summary>
    Public Shared Sub UpdateParams(ByVal pFormUID As String)
        Try
            clsOptSaisie.DeleteAll()

            Dim otGrid As Grid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific

            Dim otDt As SAPbouiCOM.DataTable
            otDt = otGrid.DataTable
            Dim oOptSaisie As clsOptSaisie
            For i As Integer = 0 To otDt.Rows.Count - 1
                ' The key "0" is passed for each row, and only a "Visible" value of exactly "Y"
                ' becomes True.
                oOptSaisie = New clsOptSaisie("0", otDt.GetValue("Nom ZU", i), otDt.GetValue("Description ZU", i), otDt.GetValue("Visible", i) = "Y")
                oOptSaisie.InsertToDB()
            Next
            SBOapp.SetStatusBarMessage("Sauvegarde des options pour les ZUs activité effectuée.", BoMessageTime.bmt_Short, False)
        Catch ex As Exception
            LogError("frmOptionSaisieRapide.UpdateParams", ex)
        End Try
    End Sub


#End Region

End Class
