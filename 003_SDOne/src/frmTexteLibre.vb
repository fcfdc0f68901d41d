' Opens a small dialog in which the user edits a longer text for a field on another form, then
' writes the text back to that field. `load` builds the dialog from frmTexteLibre.srf under a
' fresh UID. It records the calling form UID, item, column and row in the dialog's user data
' sources, and `remplissage` fills the label and text box. On an item press, `itemEvent` calls
' `save` and then closes the dialog. `save` reads those stored keys back: a non-empty column means
' a grid cell, and an empty one means an edit text bound to a user data source.
Imports IXVINOR_SBOClass
Public Class frmTexteLibre

#Region "Chargement"
    ''' <summary>
    ''' Never reset, so each dialog gets its own UID (IXVINOR_TL0, IXVINOR_TL1, ...) and several can
    ''' be open at once.
    ''' </summary>
    Private Shared IXVINOR_TexteLibre As Integer = 0
    Public Shared Sub load(ByVal sFormAppelUID As String, ByVal itemUID As String, ByVal ColUID As String, ByVal row As Integer, ByVal txt As String)
        Dim MyformUID As String
        Dim xmlDoc As New Xml.XmlDocument
        Dim nodeTitre As Xml.XmlNode

        Try
            MyformUID = "IXVINOR_TL" + IXVINOR_TexteLibre.ToString
            IXVINOR_TexteLibre += 1

            xmlDoc = SBOTools.LoadAndCleanSRF(AppPath & "frmTexteLibre.srf")
            ' Overwrites the form UID in the SRF XML, so `LoadBatchActions` creates the form under
            ' `MyformUID` and `SBOforms.Item(MyformUID)` finds it just after.
            xmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = MyformUID
            ' Only the grid case has a column, so only then is the title suffixed, e.g. "Texte" +
            ' " " + column UID.
            If ColUID <> "" Then
                nodeTitre = xmlDoc.SelectSingleNode("/Application/forms/action/form/@title")
                nodeTitre.Value = nodeTitre.Value & " " & ColUID
            End If

            SBOapp.LoadBatchActions(xmlDoc.InnerXml)
            ' These four data sources are the only link between `load` and `save`, so they must be
            ' set before the user can press anything.
            SBOforms.Item(MyformUID).DataSources.UserDataSources.Item("FAUID").ValueEx = sFormAppelUID
            SBOforms.Item(MyformUID).DataSources.UserDataSources.Item("itemUID").ValueEx = itemUID
            SBOforms.Item(MyformUID).DataSources.UserDataSources.Item("colUID").ValueEx = ColUID
            SBOforms.Item(MyformUID).DataSources.UserDataSources.Item("row").ValueEx = row


            remplissage(MyformUID, txt)

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("SD-One : frmTexteLibre.Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub
    Public Shared Sub itemEvent(ByVal sFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        Select Case pEvent.EventType
            ' Every item-pressed event that reaches here saves and closes; neither the item UID
            ' nor `BeforeAction` is checked.
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                save(sFormUID)
                SBOforms.Item(sFormUID).Close()

        End Select

    End Sub
    Private Shared Sub remplissage(ByVal sFormUID As String, ByVal txt As String)
        With SBOforms.Item(sFormUID)
            ' The label shows the column UID when editing a grid cell, and a fixed prompt
            ' otherwise.
            If .DataSources.UserDataSources.Item("colUID").ValueEx <> "" Then
                .Items.Item("sTexte").Specific.Caption() = .DataSources.UserDataSources.Item("colUID").ValueEx
            Else
                .Items.Item("sTexte").Specific.Caption() = "Texte à saisir"
            End If
            .Items.Item("texte").Specific.String() = txt
        End With

    End Sub
    Private Shared Sub save(ByVal sFormUID As String)
        Dim etValeur As SAPbouiCOM.EditText

        With SBOforms.Item(sFormUID)
            If .DataSources.UserDataSources.Item("colUID").ValueEx <> "" Then
                ' Grid case: the text goes into the grid's `DataTable` at the column named by
                ' colUID and the row stored as text, which `CInt` converts back to an index.
                CType(SBOforms.Item(.DataSources.UserDataSources.Item("FAUID").ValueEx).Items.Item(.DataSources.UserDataSources.Item("itemUID").ValueEx).Specific, SAPbouiCOM.Grid).DataTable.SetValue(.DataSources.UserDataSources.Item("colUID").ValueEx, CInt(.DataSources.UserDataSources.Item("row").ValueEx), .Items.Item("texte").Specific.value.ToString)
            Else
                ' Edit-text case: the caller's item must be an `EditText` whose `DataBind.Alias`
                ' names a user data source on the caller form, or the cast or lookup fails.
                etValeur = CType(SBOforms.Item(.DataSources.UserDataSources.Item("FAUID").ValueEx).Items.Item(.DataSources.UserDataSources.Item("itemUID").ValueEx).Specific, SAPbouiCOM.EditText)
                SBOforms.Item(.DataSources.UserDataSources.Item("FAUID").ValueEx).DataSources.UserDataSources.Item(etValeur.DataBind.Alias).ValueEx = .Items.Item("texte").Specific.Value.ToString
                ' Refreshing the caller form makes the new data-source value appear in its edit
                ' text.
                SBOforms.Item(.DataSources.UserDataSources.Item("FAUID").ValueEx).Refresh()
            End If
        End With
    End Sub
#End Region
End Class
