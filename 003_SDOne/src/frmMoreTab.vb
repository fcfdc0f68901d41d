' Opens SAP Business One windows that list the rows of a user-defined table for one dossier, and
' lets the user add, remove and save those rows. OpenTab builds each window from an SRF template
' and stores the dossier and table codes in two user data sources, which act as the window's only
' state. loadselect reads those two values to fill the grid and shape its columns. beforeItemEvent
' sends the OK button and an unsaved close to UpdateTab, which rewrites the dossier's rows in one
' transaction and then calls loadselect again. The shared counter gives every window its own form
' UID.
Imports System.Xml
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib
Imports SD_One_Tools

Public Class frmMoreTab



    ''' <summary>
    ''' Counter appended to each new form UID, so several tab windows can be open at once: the first
    ''' open gives "IXVINOR_Tab0", the next "IXVINOR_Tab1". It is process-wide, never reset, and
    ''' only increases after the table check in OpenTab passes.
    ''' </summary>
    Private Shared IXVINOR_Tab As Integer = 0
    ''' <summary>
    ''' Ouvre une fenetre de tab supplémentaire
    ''' </summary>
    ''' <param name="TableCode"></param>
    ''' <param name="CodeDossier"></param>
    ''' <remarks></remarks>
    Public Shared Sub OpenTab(TableCode As String, CodeDossier As String, ParentFormMode As SAPbouiCOM.BoFormMode)
        Dim strFormType As String, strFormUID As String
        Dim curdate = Now()

        Dim xmlDoc As New XmlDocument
        'Préparation du Formulaire
        Try
            Dim pt As clsParamTab = Nothing
            pt = New clsParamTab(TableCode)
            ' A table parameter marked not visible, or a UDT missing from the company, ends the
            ' call with a message before any form is created or the counter is used.
            If Not pt.Visible OrElse Not IXVINOR_SBOClass.SBOTools.UDTExists(pt.Name) Then
                SBOapp.MessageBox("La table demandée n'existe pas.")
                Exit Sub
            End If

            strFormUID = "IXVINOR_Tab" & IXVINOR_Tab.ToString
            ' FormType depends only on the table, so windows for the same table share a type while
            ' their UIDs stay distinct.
            strFormType = "IXVINOR_Tab" & pt.Name

            IXVINOR_Tab += 1

            ' The XPath lookups below depend on the template's structure. A missing node throws,
            ' and the Catch only logs it, so no window appears.
            xmlDoc = SBOTools.LoadAndCleanSRF(AppPath & "frmMoreTab.srf")

            'Taille du champ Dossier
            For Each node As XmlNode In xmlDoc.SelectSingleNode("/Application/forms/action/form/datasources/userdatasources/action").ChildNodes
                ' Only the "Dossier" user data source is resized, to SizeOfCodeTU, so it can hold
                ' a full dossier code. Every other source keeps the size set in the template.
                Dim UID = node.Attributes.GetNamedItem("uid").Value
                If UID = "Dossier" Then
                    node.Attributes.GetNamedItem("size").Value = SizeOfCodeTU
                End If
            Next

            'Replace Form UID and FormType
            xmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = strFormUID
            xmlDoc.SelectSingleNode("/Application/forms/action/form/@FormType").Value = strFormType
            xmlDoc.SelectSingleNode("/Application/forms/action/form/@title").Value = pt.DisplayName

            ' The form exists in SBOforms only after this batch load, so every lookup by
            ' strFormUID must come after it.
            SBOapp.LoadBatchActions(xmlDoc.InnerXml)

            'Set some text on form
            SBOforms.Item(strFormUID).Items.Item("lDesc").Specific.Caption = pt.DisplayName & " pour le dossier n°"
            SBOforms.Item(strFormUID).Mode = ParentFormMode

            'A Mettre AVANT L'AFFICHAGE DU FORMAT CF HELP SETUP
            SBOTools.FormLoadSettings("SD-One", strFormUID, True, False)

            'Mise en place du DBDataSource
            SBOforms.Item(strFormUID).DataSources.UserDataSources.Item("Dossier").ValueEx = CodeDossier
            SBOforms.Item(strFormUID).DataSources.UserDataSources.Item("Table").ValueEx = TableCode

            loadselect(strFormUID)

        Catch ex As Exception
            LogError("frmMoreTab.OpenTab", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Refills the grid from the database with the form frozen. Freeze(False) sits after the Try,
    ''' so the form is unfrozen even when an exception is only logged.
    ''' </summary>
    Private Shared Sub loadselect(pformuid As String)
        Try
            SBOforms.Item(pformuid).Freeze(True)
            Dim curdossier As String = SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Dossier").ValueEx
            Dim tab As String = SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Table").ValueEx
            'DBDatasource

            Dim SQLstr As String = Nothing
            Dim RS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            Dim theGrid As SAPbouiCOM.Grid = SBOforms.Item(pformuid).Items.Item("ZeGrid").Specific
            Dim pt As New clsParamTab(tab)
            Dim tbname As String
            ' When the table parameter is not visible, SQLstr stays Nothing and the grid is left
            ' as it was.
            If pt.Visible Then
                tbname = "@" & pt.Name
                SQLstr = "SELECT * FROM """ & tbname & """ WHERE ""U_IXVINOR_Dossier"" = '" & Objets.StrClean(curdossier, False) & "'"
            End If

            If SQLstr IsNot Nothing Then
                RS.DoQuery(SQLstr)
                ' ExecuteQuery on SELECT * creates one grid column per table field, and each
                ' column's UniqueID is the database column name.
                theGrid.DataTable.ExecuteQuery(SQLstr)
                theGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Auto
                SBOforms.Item(pformuid).Settings.MatrixUID = "ZeGrid"
                SBOforms.Item(pformuid).Settings.Enabled = True
                For i As Integer = 0 To theGrid.Columns.Count - 1
                    Dim colName As String = theGrid.Columns.Item(i).UniqueID
                    Dim theColumn As SAPbouiCOM.GridColumn = theGrid.Columns.Item(i)
                    Select Case colName
                        ' The UDT's system columns are hidden here and skipped again in UpdateTab,
                        ' so the two lists must stay in step.
                        Case "Code", "Name", "U_IXVINOR_Dossier", "ArchiveDate"
                            theColumn.Visible = False
                        Case Else
                            ' User fields are named "U_" plus their alias, so Substring(2) gives
                            ' the alias stored in CUFD ("U_Color" gives "Color"). The LEFT JOIN
                            ' returns one row per valid value from UFD1, or a single row with
                            ' empty value columns when the field has none.
                            RS.DoQuery("SELECT T1.""Descr"", T2.""FldValue"", T2.""Descr"" AS ""FldDesc"", T1.""RTable"" FROM CUFD T1 LEFT JOIN UFD1 T2 ON T1.""TableID"" = T2.""TableID"" AND T1.""FieldID"" = ""T2"".""FieldID"" WHERE T1.""TableID"" = '" & tbname & "' AND T1.""AliasID"" = '" & colName.Substring(2) & "'")
                            If Not RS.EoF Then
                                ' The field description from the first row becomes the column
                                ' title.
                                theColumn.TitleObject.Caption = RS.Fields.Item(0).Value.ToString
                                ' A linked table takes priority. Its Code/Name pairs fill a combo,
                                ' and a final empty entry lets the user clear the cell. The RTable
                                ' value is read while the query string is built, before DoQuery
                                ' replaces RS's CUFD result.
                                If RS.Fields.Item("RTable").Value.ToString <> "" Then
                                    theColumn.Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                                    CType(theGrid.Columns.Item(theColumn.UniqueID), SAPbouiCOM.ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                                    RS.DoQuery("SELECT ""Code"", ""Name"" FROM ""@" & RS.Fields.Item("RTable").Value.ToString & """")
                                    While Not RS.EoF
                                        CType(theGrid.Columns.Item(theColumn.UniqueID), SAPbouiCOM.ComboBoxColumn).ValidValues.Add(RS.Fields.Item(0).Value.ToString, RS.Fields.Item(1).Value.ToString)
                                        RS.MoveNext()
                                    End While
                                    CType(theGrid.Columns.Item(theColumn.UniqueID), SAPbouiCOM.ComboBoxColumn).ValidValues.Add("", "")
                                ElseIf RS.Fields.Item("FldDesc").Value.ToString <> "" Then
                                    theColumn.Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                                    CType(theGrid.Columns.Item(theColumn.UniqueID), SAPbouiCOM.ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                                    While Not RS.EoF
                                        CType(theGrid.Columns.Item(theColumn.UniqueID), SAPbouiCOM.ComboBoxColumn).ValidValues.Add(RS.Fields.Item(1).Value.ToString, RS.Fields.Item(2).Value.ToString)
                                        RS.MoveNext()
                                    End While
                                End If
                            End If
                    End Select
                Next
            End If
        Catch ex As Exception
            LogError("frmMoreTab.loadselect", ex)
        End Try
        SBOforms.Item(pformuid).Freeze(False)
    End Sub

    ''' <summary>
    ''' Runs before SAP handles the event. Setting pBubbleEvent to False cancels SAP's own handling.
    ''' </summary>
    Public Shared Sub beforeItemEvent(pFormUID As String, ByRef pevent As Object, ByRef pBubbleEvent As Boolean)
        Try
            Select Case pevent.EventType

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pevent.ItemUID = "ZeGrid" Then
                        ' A click on a data row leaves that row as the only selected one, which is
                        ' the row bRemove deletes. A click on the row header still selects the row
                        ' but is then cancelled, and clicks with a negative row are cancelled
                        ' outright.
                        If pevent.Row >= 0 Then
                            Dim theGrid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific
                            theGrid.Rows.SelectedRows.Clear()
                            theGrid.Rows.SelectedRows.Add(pevent.Row)
                            If pevent.colUID = "RowsHeader" Then
                                pBubbleEvent = False
                            End If
                        ElseIf pevent.Row < 0 Then
                            pBubbleEvent = False
                        End If
                    End If
                    ' Item "1" is the form's standard OK/Update button. In update mode its default
                    ' action is replaced by UpdateTab; in any other mode SAP's default runs.
                    If pevent.ItemUID = "1" Then
                        If SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                            pBubbleEvent = False
                            UpdateTab(pFormUID)
                        End If
                        Exit Sub
                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Answering "Oui" (1) lets the close go ahead only if the save succeeds,
                    ' because UpdateTab's result becomes pBubbleEvent. "Non" leaves pBubbleEvent
                    ' unchanged, so the window closes unsaved.
                    If SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                        If SBOapp.MessageBox("Souhaitez vous sauvegarder les modifications?", 1, "Oui", "Non") = 1 Then
                            pBubbleEvent = UpdateTab(pFormUID)
                        End If
                    End If

            End Select

        Catch ex As Exception
            LogError("frmMoreTab.beforeItemEvent", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after SAP has handled the event. On close, the layout is saved, matching the
    ''' FormLoadSettings call in OpenTab.
    ''' </summary>
    Public Shared Sub itemEvent(pFormUID As String, ByRef pevent As SAPbouiCOM.ItemEvent)
        Try
            Select Case pevent.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    SBOTools.FormSaveSettings("SD-One", pFormUID, True, False)
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    Select Case pevent.ItemUID
                        Case "bAdd"
                            Dim theGrid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific
                            ' Appends one empty row to the DataTable. The form mode is not changed
                            ' here.
                            theGrid.DataTable.Rows.Add(1)

                        Case "bRemove"
                            Dim theGrid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific
                            If theGrid.Rows.SelectedRows.Count > 0 Then
                                ' Selected row numbers follow the grid's display order, and
                                ' GetDataTableRowIndex maps them to the DataTable row, which can
                                ' differ. Only the first selected row is removed, and switching to
                                ' update mode makes the next OK click save through UpdateTab.
                                Dim rownumber As Integer = theGrid.GetDataTableRowIndex(theGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))
                                theGrid.DataTable.Rows.Remove(rownumber)
                                SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                            End If
                    End Select

            End Select

        Catch ex As Exception
            LogError("frmMoreTab.itemEvent", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Saves by full replacement: deletes every row of the dossier, then inserts one row per grid
    ''' row with new codes, all in a single transaction. Returns True after a commit and False after
    ''' a rollback.
    ''' </summary>
    Private Shared Function UpdateTab(pformUID As String) As Boolean
        Try
            ' Sending Tab moves focus out of the cell being edited, so its value reaches the
            ' DataTable before the values are read.
            SBOapp.SendKeys("{TAB}")
            SBOcomp.StartTransaction()
            Dim RS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim theGrid As SAPbouiCOM.Grid = SBOforms.Item(pformUID).Items.Item("ZeGrid").Specific
            Dim curdossier As String = SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Dossier").ValueEx
            Dim tab As String = SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Table").ValueEx
            Dim tbname As String = Nothing
            Dim pt As New clsParamTab(tab)
            If pt.Visible Then
                tbname = "@" & pt.Name
            End If
            If tbname IsNot Nothing Then
                RS.DoQuery("DELETE FROM """ & tbname & """ WHERE ""U_IXVINOR_Dossier"" = '" & Objets.StrClean(curdossier, False) & "'")
                ' New codes continue from the highest numeric Code left after the delete, padded
                ' to 8 digits and used for both Code and Name. For example, a maximum of 41 gives
                ' 00000042, then 00000043. The CAST needs every existing Code to be numeric.
                RS.DoQuery("SELECT MAX(CAST(""Code"" AS INTEGER)) FROM """ & tbname & """")
                Dim counter As Integer = 0
                If Not RS.EoF Then
                    counter = RS.Fields.Item(0).Value + 1
                End If
                For i As Integer = 0 To theGrid.DataTable.Rows.Count - 1
                    ' Each row is inserted with only its key and dossier. Each remaining column is
                    ' then written by its own UPDATE on that Code.
                    RS.DoQuery("INSERT INTO """ & tbname & """ (""Code"", ""Name"", ""U_IXVINOR_Dossier"") VALUES ('" & counter.ToString.PadLeft(8, "0") & "', '" & counter.ToString.PadLeft(8, "0") & "', '" & Objets.StrClean(curdossier, False) & "')")
                    For j As Integer = 0 To theGrid.DataTable.Columns.Count - 1
                        Dim theColumn As SAPbouiCOM.DataColumn = theGrid.DataTable.Columns.Item(j)
                        Select Case theColumn.Name
                            Case "Code", "Name", "U_IXVINOR_Dossier", "ArchiveDate"
                                Continue For
                            Case Else
                                Select Case theColumn.Type
                                    Case SAPbouiCOM.BoFieldsType.ft_Date
                                        ' Dates not after 1900-01-01 are skipped, so that column
                                        ' keeps whatever the INSERT left in it.
                                        If theGrid.DataTable.GetValue(theColumn.Name, i) > New Date(1900, 1, 1) Then
                                            RS.DoQuery("UPDATE """ & tbname & """ SET """ & theColumn.Name & """ = '" & Objets.Date2SQL(theGrid.DataTable.GetValue(theColumn.Name, i), False, False) & "' WHERE ""Code"" = '" & counter.ToString.PadLeft(8, "0") & "'")
                                        End If
                                    ' Numeric field types go through ValClean. All other non-date
                                    ' types go through StrClean.
                                    Case SAPbouiCOM.BoFieldsType.ft_Float, SAPbouiCOM.BoFieldsType.ft_Measure, SAPbouiCOM.BoFieldsType.ft_Price, SAPbouiCOM.BoFieldsType.ft_Percent, SAPbouiCOM.BoFieldsType.ft_Rate, SAPbouiCOM.BoFieldsType.ft_Sum, SAPbouiCOM.BoFieldsType.ft_Quantity
                                        RS.DoQuery("UPDATE """ & tbname & """ SET """ & theColumn.Name & """ = '" & Objets.ValClean(theGrid.DataTable.GetValue(theColumn.Name, i), False, True) & "' WHERE ""Code"" = '" & counter.ToString.PadLeft(8, "0") & "'")
                                    Case Else
                                        RS.DoQuery("UPDATE """ & tbname & """ SET """ & theColumn.Name & """ = '" & Objets.StrClean(theGrid.DataTable.GetValue(theColumn.Name, i), False) & "' WHERE ""Code"" = '" & counter.ToString.PadLeft(8, "0") & "'")
                                End Select
                        End Select
                    Next
                    counter += 1
                Next
            End If

            SBOcomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
            SBOforms.Item(pformUID).Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        Catch ex As Exception
            ' Any exception rolls back the delete and every insert, so the dossier's stored rows
            ' stay as they were. The form stays in update mode, and the False result stops a
            ' pending close.
            SBOcomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            LogError("frmMoreTab.UpdateTab", ex)
            Return False
        End Try
        ' Reloading after the commit shows the rows as stored, with their new codes.
        loadselect(pformUID)
        Return True
    End Function


End Class
