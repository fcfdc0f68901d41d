' Opens a dialog, built from an SRF definition, that is tied to one row of the grid "GR_3" on a
' parent form. When the dialog's item "1" is pressed, it appends copies of that row to the same
' grid. The number of copies comes from the "Cb" user data source. Load gives each dialog its own
' form UID from a shared counter and stores the parent form UID, the row index and the count in
' the dialog's user data sources. itemEvent reads these back, because it receives only the
' dialog's UID. Load must therefore have created the form before its events arrive.
Imports IXVINOR_SBOClass

Public Class frmCbLigne
    ''' <summary>
    ''' Shared counter that is incremented on every Load and never reset, so each dialog opened in
    ''' this process gets a distinct UID suffix.
    ''' </summary>
    Private Shared IXVINOR_CbL As Integer = 0
    Public Shared Sub Load(ByRef sFormUID As String, ByRef row As Integer)
        Dim sFormTypeID As String
        Dim xmlDoc As New Xml.XmlDocument
        Try
            ' The UID is built before the increment, so the first call yields suffix 0 and the
            ' next yields 1.
            sFormTypeID = "IXVINOR_CBL" & IXVINOR_CbL.ToString
            IXVINOR_CbL += 1
            xmlDoc = SBOTools.LoadAndCleanSRF(AppPath & "frmCbLigne.srf")
            ' Overwrites the form uid attribute in the loaded XML, so several of these dialogs can
            ' be open at once and SBOforms.Item can find this one by sFormTypeID.
            xmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = sFormTypeID
            SBOapp.LoadBatchActions(xmlDoc.InnerXml)
            With SBOforms.Item(sFormTypeID)
                ' The count defaults to 1, so pressing "1" without changing it appends a single
                ' copy. It is stored as text and converted with CDbl and CInt in itemEvent.
                .DataSources.UserDataSources.Item("Cb").ValueEx = CStr(1)
                ' The parent UID and row are kept on the dialog itself because itemEvent gets only
                ' the dialog's UID and must reach the parent grid through these values.
                .DataSources.UserDataSources.Item("FormUID").ValueEx = sFormUID
                .DataSources.UserDataSources.Item("Row").ValueEx = CStr(row)
                .EnableMenu("1281", False)
                .EnableMenu("1291", False)
                .EnableMenu("1282", False)
                .EnableMenu("1289", False)
                .EnableMenu("1290", False)
                .EnableMenu("1288", False)
                .Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
            End With
        Catch ex As Exception
            ' Errors are only shown on the status bar and are not rethrown. The counter has
            ' already advanced even if loading fails.
            SBOTools.SetStatusBarMessage("SD-One : frmCbLigne : Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    Public Shared Sub itemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        Try
            Select Case pEvent.EventType
                ' Only a press of item "1" does any work. All other events and items pass through
                ' untouched.
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    Select Case pEvent.ItemUID
                        Case "1"
                            ' Freezes the parent form while rows are added. It is unfrozen after
                            ' the loop, or in the Catch block if copying fails partway.
                            SBOforms.Item(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("FormUID").ValueEx).Freeze(True)
                            Dim gChildren As SAPbouiCOM.Grid
                            Dim Dossier, libelle, Facturable, sContenu, sLieu, sTacheLiee, sTTypeD As String
                            Dim dDateDebut, dDateFin As Date
                            Dim dHeureDebut, dHeureFin As String
                            Dim dHeureEff, dHeureDep, dHeurePause, FactHT, dtotal As Double
                            Dim icba, iRow, iDocNum, iDocLine As Integer
                            Dim sRemarques As String
                            iRow = CInt(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Row").ValueEx)
                            ' The target grid lives on the parent form, not on this dialog. iRow
                            ' is an index into that grid's DataTable.
                            gChildren = CType(SBOforms.Item(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("FormUID").ValueEx).Items.Item("GR_3").Specific, SAPbouiCOM.Grid)
                            Dossier = CStr(gChildren.DataTable.GetValue("Dossier", iRow))
                            libelle = CStr(gChildren.DataTable.GetValue("Libelle", iRow))
                            sTacheLiee = CStr(gChildren.DataTable.GetValue("Tâche liée", iRow))
                            sTTypeD = CStr(gChildren.DataTable.GetValue("Type de document", iRow))
                            ' -1 marks "no linked document". It is replaced only when "Document
                            ' lié" is non-empty, and the copies then also receive the document
                            ' type and line.
                            iDocNum = -1
                            iDocLine = -1
                            If gChildren.DataTable.GetValue("Document lié", iRow) <> "" Then
                                iDocNum = CInt(gChildren.DataTable.GetValue("Document lié", iRow))
                                iDocLine = CInt(gChildren.DataTable.GetValue("Ligne de document", iRow))
                            End If
                            ' Every source value is read once before the loop, so each appended
                            ' row receives the same values as the original row at iRow.
                            Dim sTByTp As String = CStr(gChildren.DataTable.GetValue("Traité par", iRow))
                            Dim dTHoraire As Double = CDbl(gChildren.DataTable.GetValue("Taux horaire", iRow))
                            sRemarques = CStr(gChildren.DataTable.GetValue("Remarques", iRow))
                            Dim sPartenaire As String = CStr(gChildren.DataTable.GetValue("Partenaire", iRow))
                            Dim sNom As String = CStr(gChildren.DataTable.GetValue("Nom", iRow))
                            Dim sContact As String = CStr(gChildren.DataTable.GetValue("Contact", iRow))
                            Dim sTypeAct As String = CStr(gChildren.DataTable.GetValue("Type", iRow))
                            Dim sSujet As String = CStr(gChildren.DataTable.GetValue("Sujet", iRow))
                            dDateDebut = CDate(gChildren.DataTable.GetValue("Date de début", iRow))
                            dHeureDebut = CStr(gChildren.DataTable.GetValue("Heure de début", iRow))
                            dDateFin = CDate(gChildren.DataTable.GetValue("Date de fin", iRow))
                            dHeureFin = CStr(gChildren.DataTable.GetValue("Heure de fin", iRow))
                            dHeureEff = CDbl(gChildren.DataTable.GetValue("Heures effectives", iRow))
                            dHeureDep = CDbl(gChildren.DataTable.GetValue("Heures de déplacement", iRow))
                            dHeurePause = CDbl(gChildren.DataTable.GetValue("Heures de pause", iRow))
                            dtotal = CDbl(gChildren.DataTable.GetValue("Total", iRow))
                            sLieu = CStr(gChildren.DataTable.GetValue("Lieu", iRow))
                            sContenu = CStr(gChildren.DataTable.GetValue("Contenus", iRow))
                            Facturable = CStr(gChildren.DataTable.GetValue("Facturable", iRow))
                            FactHT = CDbl(gChildren.DataTable.GetValue("Facturation HT", iRow))
                            ' The upper bound is count minus one, so the loop runs exactly count
                            ' times. For example, "3" gives 0 To 2, which appends 3 rows. "0"
                            ' gives 0 To -1, which appends none. "2.6" gives CInt(1.6) = 2, which
                            ' appends 3 rows.
                            For icba = 0 To CInt(CDbl(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Cb").ValueEx) - 1)
                                ' Each pass appends one row at the end, so Rows.Count - 1 in the
                                ' following SetValue calls always addresses the row just added.
                                gChildren.DataTable.Rows.Add(1)
                                gChildren.DataTable.SetValue("Dossier", gChildren.DataTable.Rows.Count - 1, Dossier)
                                gChildren.DataTable.SetValue("Libelle", gChildren.DataTable.Rows.Count - 1, libelle)
                                gChildren.DataTable.SetValue("Tâche liée", gChildren.DataTable.Rows.Count - 1, sTacheLiee)
                                ' Without a linked document, these three columns are left at
                                ' whatever default the new row has.
                                If iDocNum <> -1 Then
                                    gChildren.DataTable.SetValue("Type de document", gChildren.DataTable.Rows.Count - 1, sTTypeD)
                                    gChildren.DataTable.SetValue("Document lié", gChildren.DataTable.Rows.Count - 1, iDocNum)
                                    gChildren.DataTable.SetValue("Ligne de document", gChildren.DataTable.Rows.Count - 1, iDocLine)
                                End If
                                gChildren.DataTable.SetValue("Traité par", gChildren.DataTable.Rows.Count - 1, sTByTp)
                                gChildren.DataTable.SetValue("Taux horaire", gChildren.DataTable.Rows.Count - 1, dTHoraire)
                                gChildren.DataTable.SetValue("Remarques", gChildren.DataTable.Rows.Count - 1, sRemarques)
                                gChildren.DataTable.SetValue("Partenaire", gChildren.DataTable.Rows.Count - 1, sPartenaire)
                                gChildren.DataTable.SetValue("Nom", gChildren.DataTable.Rows.Count - 1, sNom)
                                gChildren.DataTable.SetValue("Contact", gChildren.DataTable.Rows.Count - 1, sContact)
                                gChildren.DataTable.SetValue("Type", gChildren.DataTable.Rows.Count - 1, sTypeAct)
                                gChildren.DataTable.SetValue("Sujet", gChildren.DataTable.Rows.Count - 1, sSujet)
                                gChildren.DataTable.SetValue("Date de début", gChildren.DataTable.Rows.Count - 1, dDateDebut)
                                gChildren.DataTable.SetValue("Heure de début", gChildren.DataTable.Rows.Count - 1, dHeureDebut)
                                gChildren.DataTable.SetValue("Date de fin", gChildren.DataTable.Rows.Count - 1, dDateFin)
                                gChildren.DataTable.SetValue("Heure de fin", gChildren.DataTable.Rows.Count - 1, dHeureFin)
                                gChildren.DataTable.SetValue("Heures effectives", gChildren.DataTable.Rows.Count - 1, dHeureEff)
                                gChildren.DataTable.SetValue("Heures de déplacement", gChildren.DataTable.Rows.Count - 1, dHeureDep)
                                gChildren.DataTable.SetValue("Heures de pause", gChildren.DataTable.Rows.Count - 1, dHeurePause)
                                gChildren.DataTable.SetValue("Total", gChildren.DataTable.Rows.Count - 1, dtotal)
                                gChildren.DataTable.SetValue("Lieu", gChildren.DataTable.Rows.Count - 1, sLieu)
                                gChildren.DataTable.SetValue("Contenus", gChildren.DataTable.Rows.Count - 1, sContenu)
                                gChildren.DataTable.SetValue("Facturable", gChildren.DataTable.Rows.Count - 1, Facturable)
                                gChildren.DataTable.SetValue("Facturation HT", gChildren.DataTable.Rows.Count - 1, FactHT)
                            Next
                            ' The parent is unfrozen before the dialog closes, because the parent
                            ' UID is read from the dialog's own data sources.
                            SBOforms.Item(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("FormUID").ValueEx).Freeze(False)
                            SBOforms.Item(pFormUID).Close()
                    End Select
            End Select
        Catch ex As Exception
            ' Unfreezes the parent if anything above failed. Rows already appended before the
            ' failure remain in the grid.
            SBOforms.Item(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("FormUID").ValueEx).Freeze(False)
            SBOTools.SetStatusBarMessage("SD-One : frmCbLigne : itemEvent : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
End Class
