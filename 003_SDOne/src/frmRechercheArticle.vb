' Opens an item search window for a field or matrix cell on another form, or settles the search
' with no window when the typed value matches a single item. The shared entry points create
' instances that read the parent's current value, query the item table and, only if needed, load
' the window from a screen definition under a fresh UID. LoadComboInfos fills the manufacturer and
' family filter lists, loadSelect runs the grid query from those filters, and the item event
' handler reacts to grid clicks, combo changes, buttons and closing. A chosen row goes back either
' into the parent field or cell (AddToDocument) or into the item master's search field
' (LoadArticle), after which the window closes itself.
Imports SD_One_Tools
Imports IXVINOR_ClassLib.Objets

Public Class frmRechercheArticle

    ''' <summary>
    ''' UID of the search window this instance opened. It is reset to empty when that window sends
    ''' its close event, so later events and the parent-close handling no longer target it.
    ''' </summary>
    Private formUID As String
    ''' <summary>
    ''' Becomes True only when the parent is form type "150" in find mode and the typed value had no
    ''' exact match. It then sends the chosen row to LoadArticle instead of AddToDocument.
    ''' </summary>
    Private FicheArticle As Boolean = False
    Private ParentformUID As String
    ''' <summary>
    ''' Matrix row the search was started from. AddToDocument writes the first chosen item there and
    ''' then sets it to -1, after which further items go to the last visible row.
    ''' </summary>
    Private ParentRow As Integer
    Private ParentItemUid As String
    Private ParentColUid As String
    ''' <summary>
    ''' Either "Code" or "Name". It decides which field the first query tests and which grid column
    ''' ("Code Article" or "Désignation") is copied back.
    ''' </summary>
    Private CFLType As String
    Private IsMatrix As Boolean

    'Instantiate Application object.
    Dim WithEvents SBO As SAPbouiCOM.Application
    ''' <summary>
    ''' Shared counter that makes every search window UID unique. For example, the third window
    ''' opened is "IXVINOR_ArtList3". It is never decremented, so a UID is not handed out twice
    ''' while the add-on runs.
    ''' </summary>
    Private Shared IXVINOR_CFL As Integer = 0
    ''' <summary>
    ''' Holds a reference to every instance that the three entry points create.
    ''' </summary>
    Private Shared colForms As New Collection
    'Update
    Public Shared inUpdate As Boolean = False
    Public Shared timeToDo As Integer = 0

    ''' <summary>
    ''' Search for the item master form. It reads item "5" as a code, with column id 0, no matrix
    ''' and row -1. The bubble flag passed here is a literal, so no result is reported back to the
    ''' caller.
    ''' </summary>
    Public Shared Sub RechercheArticle(pFormUID As String)
        colForms.Add(New frmRechercheArticle(pFormUID, "5", 0, -1, False, "Code", False))
    End Sub

    ''' <summary>
    ''' Code search started from a field or matrix cell. pBubbleEvent is passed by reference into
    ''' the constructor. The constructor sets it to False before opening a window and to True when
    ''' the search settles with no window left open.
    ''' </summary>
    Public Shared Sub RechercheCode(pFormUID As String, pItemUid As String, pColUid As String, pRowNum As Integer, pIsMatrix As Boolean, ByRef pBubbleEvent As Boolean)
        colForms.Add(New frmRechercheArticle(pFormUID, pItemUid, pColUid, pRowNum, pIsMatrix, "Code", pBubbleEvent))
    End Sub
    ''' <summary>
    ''' Same as RechercheCode, but it matches on the item name and copies back the "Désignation"
    ''' column.
    ''' </summary>
    Public Shared Sub RechercheName(pFormUID As String, pItemUid As String, pColUid As String, pRowNum As Integer, pIsMatrix As Boolean, ByRef pBubbleEvent As Boolean)
        colForms.Add(New frmRechercheArticle(pFormUID, pItemUid, pColUid, pRowNum, pIsMatrix, "Name", pBubbleEvent))
    End Sub

    ''' <summary>
    ''' Reads the parent's current value and tries to settle it with direct queries. It builds the
    ''' search window only when that fails. Any failure is reported on the status bar instead of
    ''' being thrown.
    ''' </summary>
    Private Sub New(pformuid As String, pItemUid As String, pColUid As String, rowNum As Integer, pIsMatrix As Boolean, pType As String, ByRef pBubbleEvent As Boolean)

        Dim ItemCode, ItemName As String

        Dim oXmlDoc As New Xml.XmlDocument
        Dim oForm As SAPbouiCOM.Form
        Dim oRecSet As SAPbobsCOM.Recordset
        Dim oGrid As SAPbouiCOM.Grid

        Try
            SBO = SBOapp

            ParentRow = rowNum
            IsMatrix = pIsMatrix
            ParentItemUid = pItemUid
            ParentformUID = pformuid
            CFLType = pType
            ParentColUid = pColUid

            ' A code search leaves ItemName empty and a name search leaves ItemCode empty. So only
            ' one of the two drives the queries below and the window's first filter.
            If pType = "Code" Then
                ItemName = ""
                If IsMatrix Then
                    ' In matrix mode the value comes from the cell in column ParentColUid on row
                    ' rowNum. Otherwise the item itself is an edit text.
                    ItemCode = CType(CType(CType(CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).Items.Item(pItemUid).Specific, SAPbouiCOM.Matrix).Columns.Item(ParentColUid).Cells.Item(rowNum), SAPbouiCOM.Cell).Specific, SAPbouiCOM.EditText).Value
                Else
                    ItemCode = CType(CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).Items.Item(pItemUid).Specific, SAPbouiCOM.EditText).Value
                End If
            Else
                ItemCode = ""
                If IsMatrix Then
                    ItemName = CType(CType(CType(CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).Items.Item(pItemUid).Specific, SAPbouiCOM.Matrix).Columns.Item(ParentColUid).Cells.Item(rowNum), SAPbouiCOM.Cell).Specific, SAPbouiCOM.EditText).Value
                Else
                    ItemName = CType(CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).Items.Item(pItemUid).Specific, SAPbouiCOM.EditText).Value
                End If
            End If

            'Create the recordset object
            oRecSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' An empty code falls into the name branch. In a code search that name is also empty,
            ' so the LIKE query becomes '%' and matches every item.
            If ItemCode <> "" Then
                ' The exact lookup runs first, with '*' removed and quotes doubled. ItemCode is
                ' the key of OITM, so a hit is one row. It jumps straight to the single-result
                ' check and skips the item master mode check below.
                oRecSet.DoQuery("SELECT 1 FROM OITM WHERE ""ItemCode"" = '" & ItemCode.Replace("*", "").Replace("'", "''") & "'")
                If Not oRecSet.EoF Then
                    GoTo SuiteTraietement
                End If

                ' With no exact match, '*' becomes a SQL wildcard and '%' is added at the end. For
                ' example, "AB*C" becomes LIKE 'AB%C%'.
                oRecSet.DoQuery("SELECT 1 FROM OITM WHERE ""ItemCode"" LIKE '" & ItemCode.Replace("*", "%").Replace("'", "''") & "%'")

            Else
                ' Names need not be unique, so an exact name hit can return several rows. That
                ' case then fails the single-row test below and opens the window.
                oRecSet.DoQuery("SELECT 1 FROM OITM WHERE ""ItemName"" = '" & ItemName.Replace("*", "").Replace("'", "''") & "'")
                If Not oRecSet.EoF Then
                    GoTo SuiteTraietement
                End If

                oRecSet.DoQuery("SELECT 1 FROM OITM WHERE ""ItemName"" LIKE '" & ItemName.Replace("*", "%").Replace("'", "''") & "%'")

            End If

            ' When the parent is form type "150", a search is allowed only in find mode. Outside
            ' find mode the user gets a message and the constructor returns with no window and
            ' with pBubbleEvent unchanged.
            If SBOforms.Item(ParentformUID).TypeEx = "150" Then
                If Not SBOforms.Item(ParentformUID).Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE Then
                    SBOapp.MessageBox("Impossible d'effectuer une recherche. Vous n'étes pas en mode recherche")
                    Return
                End If
                ' This is set only on the LIKE path, so an exact match never marks the search as
                ' coming from the item master.
                FicheArticle = True
            End If

            SuiteTraietement:

            ' With exactly one match, an item master parent has its button "1" clicked with
            ' inUpdate raised around the click. The event is then let through with no window. Zero
            ' or several matches go on to the window.
            If Not oRecSet.EoF AndAlso oRecSet.RecordCount = 1 Then
                If FicheArticle Then
                    inUpdate = True
                    CType(SBOforms.Item(ParentformUID), SAPbouiCOM.Form).Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    inUpdate = False
                End If
                pBubbleEvent = True
                Return
            End If
            pBubbleEvent = False

            ' The shared counter is raised before the UID is built, so each window gets a new
            ' suffix.
            IXVINOR_CFL = IXVINOR_CFL + 1
            formUID = "IXVINOR_ArtList" & IXVINOR_CFL.ToString
            ' The screen definition is loaded and its form uid attribute rewritten before
            ' LoadBatchActions. This lets several search windows exist at once without UID
            ' clashes.
            oXmlDoc = IXVINOR_SBOClass.SBOTools.LoadAndCleanSRF(AppPath & "RechercheArticle.srf")
            oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = formUID
            SBO.LoadBatchActions(oXmlDoc.InnerXml)

            oForm = SBOforms.Item(formUID)
            oGrid = CType(oForm.Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid)
            ' A single-field target gets single selection. A matrix target keeps whatever mode the
            ' screen definition sets, and AddToDocument copies every selected row.
            If Not IsMatrix Then oGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single

            ' The combos are filled before the filters are copied in. bSelect stays disabled until
            ' gSelection_ItemPressed sees a selected row.
            LoadComboInfos(formUID)
            ' The raw text is stored with any '*' still in it; loadSelect does its own wildcard
            ' replacement.
            oForm.DataSources.UserDataSources.Item("ItemCode").ValueEx = ItemCode
            oForm.DataSources.UserDataSources.Item("ItemName").ValueEx = ItemName
            SBOforms.Item(formUID).Items.Item("bSelect").Enabled = False


            ' If the grid query gives one real row, the window closes at once and the event is let
            ' through. The length check stops a row with an empty first cell from counting as a
            ' result.
            If loadSelect() Then
                If oGrid.DataTable.Rows.Count = 1 AndAlso oGrid.DataTable.GetValue(0, 0).ToString.Length > 0 Then
                    pBubbleEvent = True
                    SBOforms.Item(formUID).Close()
                    Return
                End If
            End If

            ' This runs only when the window stays open; the early returns above skip it.
            IXVINOR_SBOClass.SBOTools.FormLoadSettings("SD-One", formUID, True)


        Catch ex As Exception
            ' The message includes the stack trace. pBubbleEvent keeps whatever value it had
            ' reached before the error.
            IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("SD-One : New (frmRechercheArticle): " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")")
        End Try

    End Sub

    ''' <summary>
    ''' Fills the manufacturer combo and the family level combos, limits the families to the user's
    ''' activity, and hides levels beyond the configured depth. It is called when the window opens
    ''' and after every combo selection, so each list is rebuilt around the values already chosen.
    ''' </summary>
    Private Sub LoadComboInfos(pformuid As String)

        Dim sname As String
        Dim oRecSet As SAPbobsCOM.Recordset
        Dim OComboBox As SAPbouiCOM.ComboBox
        Dim nbNiveau As Integer
        Dim bf As String

        Dim WhereF1 As String = "ALL"

        Try

            oRecSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            bf = "SELECT T0.""ItmsGrpCod"", T0.""ItmsGrpNam"" FROM OITB T0 INNER JOIN ""@IXVINOR_ACTIVITE"" T1 ON T0.""U_IXVINOR_Activite"" = T1.""Code"" " & _
                "WHERE T1.""Name"" = (SELECT OUDP.""Name"" FROM OUSR INNER JOIN OUDP ON ""Department"" = ""Code"" WHERE ""USER_CODE"" = '" & SBOcomp.UserName.Replace("'", "''") & "') " & _
                "OR (SELECT ""U_IXVINOR_AllDossier"" FROM OUSR WHERE ""USER_CODE"" = '" & SBOcomp.UserName.Replace("'", "''") & "' ) = 'Y'"

            ' A user flagged 'Y' in U_IXVINOR_AllDossier, or with no matching user row, keeps
            ' "ALL" and sees every family. Anyone else is limited to their department name.
            oRecSet.DoQuery("SELECT OUDP.""Name"", OUSR.""U_IXVINOR_AllDossier"" FROM OUSR INNER JOIN OUDP ON ""Department"" = ""Code"" WHERE ""USER_CODE"" = '" & SBOcomp.UserName.Replace("'", "''") & "'")
            ' For a user whose department is not flagged 'Y', WhereF1 holds that department's
            ' name, quoted for SQL.
            If Not oRecSet.EoF AndAlso oRecSet.Fields.Item(1).Value.ToString <> "Y" Then
                WhereF1 = oRecSet.Fields.Item(0).Value.ToString.Replace("'", "''")
            End If

            ' The OR against 'ALL' turns the activity filter off when WhereF1 kept its default.
            ' For example, a user in department "Sales" only sees families whose activity is named
            ' "Sales".
            bf = "SELECT T0.""ItmsGrpCod"", T0.""ItmsGrpNam"" FROM OITB T0 INNER JOIN ""@IXVINOR_ACTIVITE"" T1 ON T0.""U_IXVINOR_Activite"" = T1.""Code"" " & _
                "WHERE (T1.""Name"" = '" & WhereF1 & "' OR '" & WhereF1 & "' = 'ALL') "

            ' Each level above the configured count hides its combo and the item paired with it
            ' (cFam2 with "13", cFam3 with "14", cFam4 with "15"). With NbNiveau 2, levels 3 and 4
            ' are hidden. The Visible flags set here are what the later blocks and loadSelect
            ' test.
            nbNiveau = clsParamGeneraux.NbNiveau
            If nbNiveau < 2 Then
                CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).Items.Item("cFam2").Visible = False
                CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).Items.Item("13").Visible = False
            End If
            If nbNiveau < 3 Then
                CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).Items.Item("cFam3").Visible = False
                CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).Items.Item("14").Visible = False
            End If
            If nbNiveau < 4 Then
                CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).Items.Item("cFam4").Visible = False
                CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).Items.Item("15").Visible = False
            End If

            ' The current choice is read before the list is emptied and is re-applied only if its
            ' code comes back. Levels 2 to 4 are emptied once read, so a choice no longer offered is
            ' dropped.
            sname = CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).DataSources.UserDataSources.Item("Fabricant").ValueEx

            ' The manufacturer list starts with an empty entry meaning no filter, followed by
            ' every OMRC row.
            oRecSet.DoQuery("SELECT OMRC.""FirmCode"", OMRC.""FirmName"" FROM OMRC")
            OComboBox = CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).Items.Item("cFabricant").Specific
            ' ClearComboBox is called only when the list is not already empty.
            If OComboBox.ValidValues.Count > 0 Then
                IXVINOR_SBOClass.SBOTools.ClearComboBox(OComboBox)
            End If
            OComboBox.ValidValues.Add("", "Pas de filtre")

            Do While Not oRecSet.EoF
                OComboBox.ValidValues.Add(oRecSet.Fields.Item(0).Value, oRecSet.Fields.Item(1).Value)
                If oRecSet.Fields.Item(0).Value.ToString = sname Then
                    ' The earlier choice is written back only when its code reappears. Otherwise
                    ' the manufacturer data source keeps its old value.
                    CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).DataSources.UserDataSources.Item("Fabricant").ValueEx = sname
                End If
                oRecSet.MoveNext()
            Loop

            sname = CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).DataSources.UserDataSources.Item("Fam1").ValueEx

            ' Level 1 uses the activity-filtered family query built above.
            oRecSet.DoQuery(bf)
            OComboBox = CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).Items.Item("cFam1").Specific
            If OComboBox.ValidValues.Count > 0 Then
                IXVINOR_SBOClass.SBOTools.ClearComboBox(OComboBox)
            End If
            OComboBox.ValidValues.Add("", "Pas de filtre")

            Do While Not oRecSet.EoF
                OComboBox.ValidValues.Add(oRecSet.Fields.Item(0).Value, oRecSet.Fields.Item(1).Value)
                If oRecSet.Fields.Item(0).Value.ToString = sname Then
                    CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).DataSources.UserDataSources.Item("Fam1").ValueEx = sname
                End If
                oRecSet.MoveNext()
            Loop

            If CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).Items.Item("cFam2").Visible Then

                bf = "SELECT T1.""Code"", T1.""U_Famille2"" FROM ""@IXVINOR_FAMILLE2"" T1 INNER JOIN OITB T0 ON T1.""U_Famille1"" = T0.""ItmsGrpCod"" " & _
                     "WHERE (T0.""U_IXVINOR_Activite"" IN (SELECT ""Code"" FROM ""@IXVINOR_ACTIVITE"" WHERE ""Name"" = '" & WhereF1 & "') OR '" & WhereF1 & "' = 'ALL') "

                ' When a level-1 family is chosen, level 2 lists only the entries under it.
                If CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).DataSources.UserDataSources.Item("Fam1").ValueEx.Length > 0 Then
                    bf += " AND T0.""ItmsGrpCod"" = '" & CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).DataSources.UserDataSources.Item("Fam1").ValueEx.Replace("'", "''") & "' "
                End If

                oRecSet.DoQuery(bf & " GROUP BY T1.""Code"", T1.""U_Famille2"" ")

                sname = CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).DataSources.UserDataSources.Item("Fam2").ValueEx
                CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).DataSources.UserDataSources.Item("Fam2").ValueEx = ""
                OComboBox = CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).Items.Item("cFam2").Specific

                If OComboBox.ValidValues.Count > 0 Then
                    IXVINOR_SBOClass.SBOTools.ClearComboBox(OComboBox)
                End If

                ' The list is filled only when more than one entry comes back. With zero or one
                ' entry it stays empty, and since Fam2 was cleared above, no level-2 filter
                ' remains.
                If oRecSet.RecordCount > 1 Then
                    OComboBox.ValidValues.Add("", "Pas de filtre")

                    Do While Not oRecSet.EoF
                        OComboBox.ValidValues.Add(oRecSet.Fields.Item(0).Value, oRecSet.Fields.Item(1).Value)
                        If oRecSet.Fields.Item(0).Value = sname Then
                            CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).DataSources.UserDataSources.Item("Fam2").ValueEx = sname
                        End If
                        oRecSet.MoveNext()
                    Loop
                End If

            End If

            ' Level 3 is built after level 2 is settled, so its query uses the Fam2 value just
            ' restored or cleared. A level-2 choice that vanished no longer narrows level 3.
            If CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).Items.Item("cFam3").Visible Then

                bf = "SELECT T2.""Code"", T2.""U_Famille3"" FROM ""@IXVINOR_FAMILLE3"" T2 INNER JOIN ""@IXVINOR_FAMILLE2"" T1 ON T1.""Code"" = T2.""U_Famille2"" " & _
                    "INNER JOIN OITB T0 ON T1.""U_Famille1"" = T0.""ItmsGrpCod"" " & _
                     "WHERE (T0.""U_IXVINOR_Activite"" IN (SELECT ""Code"" FROM ""@IXVINOR_ACTIVITE"" WHERE ""Name"" = '" & WhereF1 & "') OR '" & WhereF1 & "' = 'ALL') "

                If CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).DataSources.UserDataSources.Item("Fam1").ValueEx.Length > 0 Then
                    bf += " AND  T0.""ItmsGrpCod"" = '" & CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).DataSources.UserDataSources.Item("Fam1").ValueEx.Replace("'", "''") & "' "
                End If

                If CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).DataSources.UserDataSources.Item("Fam2").ValueEx.Length > 0 Then
                    bf += " AND T1.""Code"" = '" & CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).DataSources.UserDataSources.Item("Fam2").ValueEx.Replace("'", "''") & "' "
                End If

                sname = CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).DataSources.UserDataSources.Item("Fam3").ValueEx
                CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).DataSources.UserDataSources.Item("Fam3").ValueEx = ""

                oRecSet.DoQuery(bf & " GROUP BY T2.""Code"", T2.""U_Famille3"" ")
                OComboBox = CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).Items.Item("cFam3").Specific

                If OComboBox.ValidValues.Count > 0 Then
                    IXVINOR_SBOClass.SBOTools.ClearComboBox(OComboBox)
                End If

                ' The same rule as level 2 applies: a single candidate gives no list and no
                ' level-3 filter.
                If oRecSet.RecordCount > 1 Then
                    OComboBox.ValidValues.Add("", "Pas de filtre")

                    Do While Not oRecSet.EoF
                        OComboBox.ValidValues.Add(oRecSet.Fields.Item(0).Value, oRecSet.Fields.Item(1).Value)
                        If oRecSet.Fields.Item(0).Value = sname Then
                            CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).DataSources.UserDataSources.Item("Fam3").ValueEx = sname
                        End If
                        oRecSet.MoveNext()
                    Loop
                End If

            End If

            ' Level 4 joins up through levels 3 and 2 to the item group and applies every higher
            ' choice that is still set.
            If CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).Items.Item("cFam4").Visible Then

                bf = "SELECT T3.""Code"", T3.""U_Famille4"" FROM ""@IXVINOR_FAMILLE4"" T3 INNER JOIN ""@IXVINOR_FAMILLE3"" T2 ON T2.""Code"" = T3.""U_Famille3"" " & _
                     "INNER JOIN ""@IXVINOR_FAMILLE2"" T1 ON T1.""Code"" = T2.""U_Famille2"" " & _
                     "INNER JOIN OITB T0 ON T1.""U_Famille1"" = T0.""ItmsGrpCod"" " & _
                     "WHERE (T0.""U_IXVINOR_Activite"" IN (SELECT ""Code"" FROM ""@IXVINOR_ACTIVITE"" WHERE ""Name"" = '" & WhereF1 & "') OR '" & WhereF1 & "' = 'ALL') "

                If CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).DataSources.UserDataSources.Item("Fam1").ValueEx.Length > 0 Then
                    bf += " AND T0.""ItmsGrpCod"" = '" & CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).DataSources.UserDataSources.Item("Fam1").ValueEx.Replace("'", "''") & "' "
                End If

                If CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).DataSources.UserDataSources.Item("Fam2").ValueEx.Length > 0 Then
                    bf += " AND T1.""Code"" = '" & CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).DataSources.UserDataSources.Item("Fam2").ValueEx.Replace("'", "''") & "' "
                End If

                If CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).DataSources.UserDataSources.Item("Fam3").ValueEx.Length > 0 Then
                    bf += " AND T2.""Code"" = '" & CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).DataSources.UserDataSources.Item("Fam3").ValueEx.Replace("'", "''") & "' "
                End If

                sname = CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).DataSources.UserDataSources.Item("Fam4").ValueEx
                CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).DataSources.UserDataSources.Item("Fam4").ValueEx = ""

                oRecSet.DoQuery(bf & " GROUP BY T3.""Code"", T3.""U_Famille4"" ")
                OComboBox = CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).Items.Item("cFam4").Specific

                If OComboBox.ValidValues.Count > 0 Then
                    IXVINOR_SBOClass.SBOTools.ClearComboBox(OComboBox)
                End If

                If oRecSet.RecordCount > 1 Then
                    OComboBox.ValidValues.Add("", "Pas de filtre")

                    Do While Not oRecSet.EoF
                        OComboBox.ValidValues.Add(oRecSet.Fields.Item(0).Value, oRecSet.Fields.Item(1).Value)
                        If oRecSet.Fields.Item(0).Value = sname Then
                            CType(SBOforms.Item(pformuid), SAPbouiCOM.Form).DataSources.UserDataSources.Item("Fam4").ValueEx = sname
                        End If
                        oRecSet.MoveNext()
                    Loop
                End If

            End If


        Catch ex As Exception
            ' Errors go to LogError, and the combos stay as far as they were filled.
            LogError("frmRechercheArticle.LoadComboInfos", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Runs the grid's item query from the window's filter data sources and returns True on
    ''' success. orderby is a column alias of that query. A header click passes the clicked column's
    ''' UID, so clicking "Désignation" gives ORDER BY "Désignation".
    ''' </summary>
    Public Function loadSelect(Optional orderby As String = "Code Article") As Boolean
        Dim cntDate As String
        Dim FamillesCmp As String


        Dim OComboBox As SAPbouiCOM.ComboBox
        Dim oForm As SAPbouiCOM.Form
        Dim oGrid As SAPbouiCOM.Grid
        Dim oCol As SAPbouiCOM.GridColumn

        Try

            cntDate = ""
            FamillesCmp = ""

            oForm = SBOforms.Item(formUID)
            oGrid = CType(oForm.Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid)

            ' {FamillesSup} is replaced by one extra column per visible family level. With levels
            ' 2 and 3 visible it becomes: , "U_IXVINOR_Famille2" AS "Famille 2" ,
            ' "U_IXVINOR_Famille3" AS "Famille 3". Only rows with FrozenFor = 'N' are listed.
            cntDate = "SELECT ""ItemCode"" AS ""Code Article"", ""ItemName"" AS ""Désignation"", ""OnHand"" AS ""En Magasin"", ""ItmsGrpNam"" AS ""Famille 1"" {FamillesSup} FROM OITM " & _
            "INNER JOIN OITB ON OITB.""ItmsGrpCod"" = OITM.""ItmsGrpCod"" " & _
            "INNER JOIN ""@IXVINOR_ACTIVITE"" T1 ON ""U_IXVINOR_Activite"" = T1.""Code"" WHERE ""FrozenFor"" = 'N' "

            ' The code and name filters are prefix matches with '*' as a wildcard, and the text
            ' passes through StrClean first. For example, name "vin*rouge" becomes LIKE
            ' 'vin%rouge%'.
            If oForm.DataSources.UserDataSources.Item("ItemCode").ValueEx.Length > 0 Then
                cntDate = cntDate & " AND ""ItemCode"" LIKE '" & StrClean(oForm.DataSources.UserDataSources.Item("ItemCode").ValueEx.Replace("*", "%"), False) & "%'"
            End If
            If oForm.DataSources.UserDataSources.Item("ItemName").ValueEx.Length > 0 Then
                cntDate = cntDate & " AND ""ItemName"" LIKE '" & StrClean(oForm.DataSources.UserDataSources.Item("ItemName").ValueEx.Replace("*", "%"), False) & "%'"
            End If

            ' The family 1 and manufacturer filters are exact matches on the selected codes.
            If oForm.DataSources.UserDataSources.Item("Fam1").ValueEx.Length > 0 Then
                cntDate = cntDate & " AND OITB.""ItmsGrpCod"" = '" & StrClean(oForm.DataSources.UserDataSources.Item("Fam1").ValueEx.Replace("*", "%"), False) & "'"
            End If

            If oForm.DataSources.UserDataSources.Item("Fabricant").ValueEx.Length > 0 Then
                cntDate = cntDate & " AND ""FirmCode"" = '" & StrClean(oForm.DataSources.UserDataSources.Item("Fabricant").ValueEx, False) & "'"
            End If

            ' A visible level adds its column to the output and, when a value is chosen, filters
            ' on it. The filter compares the item's field with the combo's selected description,
            ' not with its code.
            If oForm.Items.Item("cFam2").Visible Then
                FamillesCmp &= "  , ""U_IXVINOR_Famille2"" AS ""Famille 2"" "
                OComboBox = oForm.Items.Item("cFam2").Specific
                If oForm.DataSources.UserDataSources.Item("Fam2").ValueEx.Length > 0 Then
                    cntDate = cntDate & " AND ""U_IXVINOR_Famille2"" = '" & StrClean(OComboBox.Selected.Description, False) & "'"
                End If

            End If

            If oForm.Items.Item("cFam3").Visible Then
                FamillesCmp &= "  , ""U_IXVINOR_Famille3"" AS ""Famille 3"" "
                OComboBox = oForm.Items.Item("cFam3").Specific
                If oForm.DataSources.UserDataSources.Item("Fam3").ValueEx.Length > 0 Then
                    cntDate = cntDate & " AND ""U_IXVINOR_Famille3"" = '" & StrClean(OComboBox.Selected.Description, False) & "'"
                End If

            End If

            If oForm.Items.Item("cFam4").Visible Then
                FamillesCmp &= "  , ""U_IXVINOR_Famille4"" AS ""Famille 4"" "
                OComboBox = oForm.Items.Item("cFam4").Specific
                If oForm.DataSources.UserDataSources.Item("Fam4").ValueEx.Length > 0 Then
                    cntDate = cntDate & " AND ""U_IXVINOR_Famille4"" = '" & StrClean(OComboBox.Selected.Description, False) & "'"
                End If

            End If

            ' Items are further limited to activities whose name is in the user's department,
            ' unless the user's U_IXVINOR_AllDossier flag is 'Y'.
            cntDate = cntDate & " AND (T1.""Name"" IN (SELECT OUDP.""Name"" FROM OUSR INNER JOIN OUDP ON ""Department"" = ""Code"" WHERE ""USER_CODE"" = '" & SBOcomp.UserName.Replace("'", "''") & "') " & _
                "OR (SELECT ""U_IXVINOR_AllDossier"" FROM OUSR WHERE ""USER_CODE"" = '" & SBOcomp.UserName.Replace("'", "''") & "' ) = 'Y') "

            ' Every value of orderby takes the same path.
            Select Case orderby
                Case Else
                    ' The placeholder is replaced only here, after every visible level has added
                    ' its column.
                    oGrid.DataTable.ExecuteQuery(cntDate.Replace("{FamillesSup}", FamillesCmp) & " ORDER BY """ & orderby & """")
            End Select


            ' All columns are made read-only. The code column gets linked object type 4, the item
            ' master, so each code links to its item.
            For Each oCol In oGrid.Columns
                If oCol.UniqueID = "Code Article" Then CType(oCol, SAPbouiCOM.EditTextColumn).LinkedObjectType = 4
                oCol.Editable = False
            Next

            oGrid.AutoResizeColumns()

            ' Points the form settings at the grid and switches them on.
            oForm.Settings.MatrixUID = "ZeGrid"
            oForm.Settings.Enabled = True

            Return True

        Catch ex As Exception
            IXVINOR_SBOClass.SBOTools.StatusBarSetText("SD-One : loadSelect : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            ' False tells the constructor not to use the one-row shortcut.
            Return False

        End Try

    End Function

    ''' <summary>SAP Business One Application Item Event.</summary>
    Private Sub SBO_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles SBO.ItemEvent

        Try
            ' Only after-action events are handled. This handler runs in every instance for every
            ' form's events, so each check below first narrows to the form it concerns.
            If pEvent.BeforeAction Then
                Return
            End If

            ' Closing the parent also closes its open search window. Errors from that close are
            ' ignored.
            If ParentformUID = pFormUID AndAlso formUID <> "" AndAlso pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE Then
                Try
                    SBOforms.Item(formUID).Close()
                Catch : End Try
            End If

            ' Everything below concerns this instance's own window.
            If formUID <> pFormUID Then
                Return
            End If

            ' Clearing formUID lets the parent-close check above skip this instance later.
            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE Then
                formUID = ""
            End If

            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pEvent.ItemUID = "ZeGrid" Then
                gSelection_ItemPressed(pEvent)
            End If

            ' Row -1 is the column header, so a double-click there is ignored. On a data row, that
            ' row goes straight back without pressing bSelect.
            If (pEvent.EventType = SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK AndAlso pEvent.ItemUID = "ZeGrid") And Not pEvent.Row = -1 Then
                If Not FicheArticle Then
                    AddToDocument(pEvent.Row)
                Else
                    LoadArticle(pEvent.Row)
                End If
            End If

            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pEvent.ItemUID = "bActualise" Then
                loadSelect()
            End If

            ' Any combo change first rebuilds the filter lists so dependent levels match the new
            ' choice, then reruns the grid query. The window is frozen meanwhile and redrawn once
            ' at the end.
            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_COMBO_SELECT Then
                SBOforms.Item(formUID).Freeze(True)
                LoadComboInfos(pFormUID)
                loadSelect()
                SBOforms.Item(formUID).Freeze(False)
            End If

            ' The current event filter is saved and a new empty one is set while the selection is
            ' written to the parent. The saved filter is restored afterwards.
            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pEvent.ItemUID = "bSelect" Then

                Dim str As DateTime
                Dim FilterSaved As SAPbouiCOM.EventFilters

                str = Now
                FilterSaved = SBOapp.GetFilter

                SBOapp.SetFilter(New SAPbouiCOM.EventFiltersClass)

                If Not FicheArticle Then
                    AddToDocument()
                Else
                    LoadArticle()
                End If

                SBOapp.SetFilter(FilterSaved)

            End If

        Catch ex As Exception

            IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("SD-One : ItemEvent(FormType=" & pEvent.FormType.ToString & ", Form=" & pEvent.FormUID & ", Item=" & pEvent.ItemUID & ", EventType=" & pEvent.EventType.ToString & ", BeforeAction=" & pEvent.BeforeAction.ToString & ") : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")")
        End Try

    End Sub

    ''' <summary>
    ''' Handles grid clicks. A header click re-sorts by that column through loadSelect, and a row
    ''' click selects the row. bSelect is then enabled only while at least one row is selected.
    ''' </summary>
    Public Sub gSelection_ItemPressed(pEvent As SAPbouiCOM.ItemEvent)

        Dim oGrid As SAPbouiCOM.Grid
        Dim oRecSet As SAPbobsCOM.Recordset

        Try
            oGrid = CType(SBOforms.Item(formUID).Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid)
            oRecSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' A click on the row-header column changes no selection and only refreshes bSelect.
            If Not pEvent.ColUID = "RowsHeader" Then

                If pEvent.Row = -1 Then
                    loadSelect(pEvent.ColUID)
                Else
                    ' A single-field target keeps one selected row; a matrix target adds the row
                    ' to the selection.
                    If Not IsMatrix Then oGrid.Rows.SelectedRows.Clear()
                    oGrid.Rows.SelectedRows.Add(pEvent.Row)
                End If
            End If

            If oGrid.Rows.SelectedRows.Count > 0 Then
                SBOforms.Item(formUID).Items.Item("bSelect").Enabled = True
            Else
                SBOforms.Item(formUID).Items.Item("bSelect").Enabled = False
            End If

        Catch ex As Exception
            IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("SD-One : gSelection_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")")
        End Try
    End Sub

    ''' <summary>
    ''' Copies chosen items into the parent field or matrix and then closes the search window, even
    ''' after an error. When row is set (double-click), only that row is copied. With -1, every
    ''' selected grid row is copied in row order.
    ''' </summary>
    Private Sub AddToDocument(Optional row As Integer = -1)
        Dim oEditText As SAPbouiCOM.EditText = Nothing
        Dim ParentMatrix As SAPbouiCOM.Matrix = Nothing
        Dim oGrid As SAPbouiCOM.Grid
        Dim value As String
        Dim oRow As Integer

        Try
            If IsMatrix Then
                ParentMatrix = CType(SBOforms.Item(ParentformUID).Items.Item(ParentItemUid).Specific, SAPbouiCOM.Matrix)
            Else
                oEditText = CType(SBOforms.Item(ParentformUID).Items.Item(ParentItemUid).Specific, SAPbouiCOM.EditText)
            End If
            oGrid = CType(SBOforms.Item(formUID).Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid)

            ' inUpdate is raised for the whole write and lowered on both the normal path and the
            ' error path. The parent is activated before its cells are clicked and filled.
            inUpdate = True
            SBOforms.Item(ParentformUID).Select()

            If row <> -1 Then
                If IsMatrix Then
                    ' The first item goes into the row the search started from, and ParentRow is
                    ' then set to -1.
                    If ParentRow <> -1 Then
                        If CFLType = "Code" Then
                            value = oGrid.DataTable.GetValue("Code Article", row).ToString
                            ' On a double-click in a code search, the start cell gets its text
                            ' through String with no click. Every other matrix write clicks the
                            ' cell and sets Value.
                            CType(ParentMatrix.Columns.Item(ParentColUid).Cells.Item(ParentRow).Specific, SAPbouiCOM.EditText).String = value
                        Else
                            ParentMatrix.Columns.Item(ParentColUid).Cells.Item(ParentRow).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            CType(ParentMatrix.Columns.Item(ParentColUid).Cells.Item(ParentRow).Specific, SAPbouiCOM.EditText).Value = oGrid.DataTable.GetValue("Désignation", row).ToString
                        End If
                        ParentRow = -1
                    Else
                        ' Once ParentRow is -1, items go into the cell on row VisualRowCount, the
                        ' matrix's last visible row.
                        If CFLType = "Code" Then
                            ParentMatrix.Columns.Item(ParentColUid).Cells.Item(ParentMatrix.VisualRowCount).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            CType(ParentMatrix.Columns.Item(ParentColUid).Cells.Item(ParentMatrix.VisualRowCount).Specific, SAPbouiCOM.EditText).Value = oGrid.DataTable.GetValue("Code Article", row).ToString
                        Else
                            ParentMatrix.Columns.Item(ParentColUid).Cells.Item(ParentMatrix.VisualRowCount).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            CType(ParentMatrix.Columns.Item(ParentColUid).Cells.Item(ParentMatrix.VisualRowCount).Specific, SAPbouiCOM.EditText).Value = oGrid.DataTable.GetValue("Désignation", row).ToString
                        End If
                    End If
                Else
                    If CFLType = "Code" Then
                        ' A single field receives the value directly, with no click first.
                        oEditText.Value = oGrid.DataTable.GetValue("Code Article", row).ToString
                    Else
                        oEditText.Value = oGrid.DataTable.GetValue("Désignation", row).ToString
                    End If
                End If
            Else
                ' Example with three selected rows and a matrix search begun on row 2: the first
                ' row goes into row 2, and the next two each go into whatever row is last when
                ' they are written. For a single edit text each write overwrites the last one, so
                ' the last selected row wins.
                For i = 0 To oGrid.Rows.SelectedRows.Count - 1
                    ' Converts the selection's grid row position to the DataTable row index before
                    ' reading values.
                    oRow = oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))
                    If IsMatrix Then
                        If ParentRow <> -1 Then
                            If CFLType = "Code" Then
                                ParentMatrix.Columns.Item(ParentColUid).Cells.Item(ParentRow).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                CType(ParentMatrix.Columns.Item(ParentColUid).Cells.Item(ParentRow).Specific, SAPbouiCOM.EditText).Value = oGrid.DataTable.GetValue("Code Article", oRow).ToString
                            Else
                                ParentMatrix.Columns.Item(ParentColUid).Cells.Item(ParentRow).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                CType(ParentMatrix.Columns.Item(ParentColUid).Cells.Item(ParentRow).Specific, SAPbouiCOM.EditText).Value = oGrid.DataTable.GetValue("Désignation", oRow).ToString
                            End If
                            ParentRow = -1
                        Else
                            If CFLType = "Code" Then
                                ParentMatrix.Columns.Item(ParentColUid).Cells.Item(ParentMatrix.VisualRowCount).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                CType(ParentMatrix.Columns.Item(ParentColUid).Cells.Item(ParentMatrix.VisualRowCount).Specific, SAPbouiCOM.EditText).Value = oGrid.DataTable.GetValue("Code Article", oRow).ToString
                            Else
                                ParentMatrix.Columns.Item(ParentColUid).Cells.Item(ParentMatrix.VisualRowCount).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                CType(ParentMatrix.Columns.Item(ParentColUid).Cells.Item(ParentMatrix.VisualRowCount).Specific, SAPbouiCOM.EditText).Value = oGrid.DataTable.GetValue("Désignation", oRow).ToString
                            End If
                        End If
                    Else
                        If CFLType = "Code" Then
                            oEditText.Value = oGrid.DataTable.GetValue("Code Article", oRow).ToString
                        Else
                            oEditText.Value = oGrid.DataTable.GetValue("Désignation", oRow).ToString
                        End If
                    End If

                Next
            End If
            inUpdate = False


        Catch ex As Exception
            inUpdate = False
            SBOapp.SetStatusBarMessage("SD-One AddToDocument : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium)
        End Try
        ' This runs after the Try, so the window closes whether or not the copy succeeded.
        SBOforms.Item(formUID).Close()

    End Sub

    ''' <summary>
    ''' Puts the chosen item's code into the item master's search field and clicks its button "1",
    ''' then closes the window. When row is set, the double-clicked row is used. Otherwise the first
    ''' selected row in row order is used.
    ''' </summary>
    Private Sub LoadArticle(Optional row As Integer = -1)

        Dim oGrid As SAPbouiCOM.Grid
        Dim oEditText As SAPbouiCOM.EditText
        Dim oRow As Integer

        Try
            inUpdate = True
            oGrid = CType(SBOforms.Item(formUID).Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid)
            ' The target is always item "5" of the parent, whatever field the search started from.
            oEditText = CType(SBOforms.Item(ParentformUID).Items.Item("5").Specific, SAPbouiCOM.EditText)

            SBOforms.Item(ParentformUID).Select()

            If row <> -1 Then
                oEditText.Value = oGrid.DataTable.GetValue("Code Article", row).ToString
                SBOforms.Item(ParentformUID).Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                ' The jump skips the selected-row path and lands where inUpdate is lowered and the
                ' window closed.
                GoTo Suite
            End If

            ' With no row selected this raises an error. The Catch reports it, and the window is
            ' then closed anyway.
            oRow = oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))
            oEditText.Value = oGrid.DataTable.GetValue("Code Article", oRow).ToString
            SBOforms.Item(ParentformUID).Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

        Catch ex As Exception
            inUpdate = False
            SBOapp.SetStatusBarMessage("SD-One LoadArticle : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium)
        End Try
' Both success paths and the error path end here.
Suite:
        inUpdate = False
        SBOforms.Item(formUID).Close()

    End Sub


End Class
