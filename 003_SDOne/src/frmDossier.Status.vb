' Checks a change of the dossier status combo against the saved status, the user's rights and the
' dossier's linked documents, then saves the change or puts the old value back.
' StateDossierModifier reads the stored status and rejects cancel, close or custom changes the
' user may not make. It then walks a transition table keyed on the first letter of the old and new
' status. Along the way it shows warnings or confirmations, stamps or clears the FinDos end date
' and switches the form mode. SaveDossier runs last; if it fails, the combo goes back to the saved
' status, and UpdateFormByStatus refreshes the form.
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib.Objets

Partial Public Class frmDossier

    Private Sub StateDossierModifier()
        ' Static local kept per form instance across calls and set while the method runs, so a
        ' nested call returns at once. The early Exit Sub leaves the flag untouched, while every
        ' Exit Try path still reaches the reset after the Try block.
        Static doProcess As Boolean = False

        Try
            If doProcess Then Exit Sub
            doProcess = True
            Dim today As Date
            today = Now
            Dim rs As SAPbobsCOM.Recordset
            Dim ras As SAPbobsCOM.Recordset
            rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ras = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Nothing is checked in find mode or without a dossier code; Exit Try still runs
            ' UpdateFormByStatus and clears the flag.
            If SboForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE OrElse CType(SboFormItems.Item("tCodeDos").Specific, SAPbouiCOM.EditText).Value.ToString.Length = 0 Then Exit Try
            ' The old status comes from the table, not the form, so prevStatus is the last saved
            ' value; single quotes are doubled to keep the code inside the SQL literal.
            rs.DoQuery("Select ""U_Status"" from ""@IXVINOR_DOSSIER"" where ""Code""='" & Replace(CType(SboFormItems.Item("tCodeDos").Specific, SAPbouiCOM.EditText).Value, "'", "''") & "'")
            Exec_PrepareListDocDossier(CType(SboFormItems.Item("tCodeDos").Specific, SAPbouiCOM.EditText).Value)
            ' A code with no saved row skips all checks and the save.
            If Not rs.EoF Then
                Dim prevStatus As String = rs.Fields.Item(0).Value.ToString
                ' An unchanged status stops here. In the checks below only an "F" result from
                ' HasAuth counts as authorized: cancel ("A...") and close ("C...") need their own
                ' rights, and a refused change reselects the stored value.
                If prevStatus = CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).Selected.Value Then
                    'Pas de modif
                    Exit Try
                ElseIf Not SBOTools.HasAuth("IXVINOR_CancelDos") = "F" AndAlso Left(CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).Selected.Value, 1) = "A" Then
                    SBOTools.SetStatusBarMessage("Vous n'avez pas l'autorisation d'annuler le dossier")
                    CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).SelectExclusive(rs.Fields.Item(0).Value.ToString, SAPbouiCOM.BoSearchKey.psk_ByValue)
                    Exit Try
                ElseIf Not SBOTools.HasAuth("IXVINOR_CloseDos") = "F" AndAlso Left(CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).Selected.Value, 1) = "C" Then
                    SBOTools.SetStatusBarMessage("Vous n'avez pas l'autorisation de cloturer le dossier")
                    CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).SelectExclusive(rs.Fields.Item(0).Value.ToString, SAPbouiCOM.BoSearchKey.psk_ByValue)
                    Exit Try
                ElseIf Left(CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).Selected.Value, 1) = "U" Then

                    ' Custom statuses start with U, and the lookup table holds the code without
                    ' that prefix, so 'U' is joined to Code (|| when IsB1HVersion, + otherwise): a
                    ' selected "U01" matches Code "01".
                    ras.DoQuery("SELECT ""U_AuthStatus"", ""Name""  from ""@IXVINOR_DOSSIERSTATUS"" where 'U'" & IIf(SBOTools.IsB1HVersion, "||", "+") & """Code""='" & StrClean(CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).Selected.Value) & "'")
                    ' An empty U_AuthStatus means the custom status needs no extra right.
                    If Not ras.EoF AndAlso Not ras.Fields.Item(0).Value.ToString = "" Then
                        'Modif custom
                        Dim HasAuth As Boolean = False
                        Try
                            ' If the check throws, the message is shown and HasAuth stays False,
                            ' so the change is refused.
                            HasAuth = (SBOTools.HasAuth(ras.Fields.Item(0).Value.ToString) = "F")
                        Catch ex As Exception
                            SBOTools.SetStatusBarMessage(ex.Message)
                        End Try
                        If Not HasAuth Then
                            SBOTools.SetStatusBarMessage("Vous n'avez pas l'autorisation de changer le statut du dossier en " & CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).Selected.Description)
                            CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).SelectExclusive(rs.Fields.Item(0).Value.ToString, SAPbouiCOM.BoSearchKey.psk_ByValue)
                            Exit Try
                        End If
                    End If
                End If

                ' Outer case is the first letter of the saved status, inner case that of the new
                ' one. Pairs not listed fall through to the save with no extra check.
                Select Case Left(rs.Fields.Item(0).Value.ToString, 1) 'Statut passé
                    'Précédent status = _IXVINOR_DOS_W
                    Case "W"
                        ' rs now holds the dossier's open, not-cancelled quotations, oldest first,
                        ' so the messages cite the earliest one.
                        rs.DoQuery("Select ""DocNum"", ""DocDate"" from OQUT where ""U_IXVINOR_Dossier""='" & Replace(CType(SboFormItems.Item("tCodeDos").Specific, SAPbouiCOM.EditText).Value, "'", "''") & "' and ""DocStatus""='O' and ""CANCELED""='N' order by 2 asc ")
                        Select Case Left(CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).Selected.Value, 1)
                            Case "O", "U"
                                ' With no open quotation the move to O or U is allowed and saved.
                                If Not rs.EoF Then
                                    SBOapp.MessageBox("Vous ne pouvez pas passer ce dossier ""En cours"". Vous devez pour cela utiliser l'assistant de validation de commande sur le devis n°" & rs.Fields.Item(0).Value.ToString & " du " & Format(rs.Fields.Item(1).Value, "dd/MM/yyyy"), 1, "Ok", "", "")
                                    CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).SelectExclusive("W", SAPbouiCOM.BoSearchKey.psk_ByValue)
                                End If
                            Case "A"
                                If SBOapp.MessageBox("Annuler un dossier est irréversible. Confirmer?", 1, "Oui", "Non", "") = 1 Then
                                    ' A confirmed cancellation writes today's date to FinDos as an
                                    ' eight-digit yyyyMMdd string and puts the form in update
                                    ' mode.
                                    SboUserDataSources.Item("FinDos").ValueEx = Format(Now, "yyyyMMdd")
                                    SboForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                                Else
                                    CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).SelectExclusive("W", SAPbouiCOM.BoSearchKey.psk_ByValue)
                                End If
                            Case "C"
                                If Not rs.EoF Then
                                    SBOapp.MessageBox("ATTENTION, il existe un devis en cours pour ce dossier, vous devriez également le cloturé. (n°" & rs.Fields.Item(0).Value.ToString & " du " & Format(rs.Fields.Item(1).Value, "dd/MM/yyyy") & ")", 1, "Ok", "", "")
                                End If
                                ' Closing is still allowed with an open quotation; the message is
                                ' only a warning before SetEndDate.
                                SetEndDate()
                        End Select

                    Case "O", "U"
                        ' Looks for open lines of the dossier among sales, purchase and stock
                        ' document types; the result only drives the closing warning.
                        rs.DoQuery("Select '1' from ""IXVINOR_SD1_ListeDocs"" where ""U_IXVINOR_Dossier""='" & Replace(CType(SboFormItems.Item("tCodeDos").Specific, SAPbouiCOM.EditText).Value, "'", "''") & "' and ""LineStatus""='O' and ""ObjType"" in(" & SQLFiltre_SalesDocs & "," & SQLFiltre_PurDocs & "," & SQLFiltre_StockDocs & ")")
                        Select Case Left(CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).Selected.Value, 1)
                            Case "W"
                                SBOapp.MessageBox("Vous ne pouvez pas passer ce dossier ""Non accepté"".", 1, "Ok", "", "")
                                ' The combo goes back to plain "O", whatever O or U value was
                                ' saved.
                                CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).SelectExclusive("O", SAPbouiCOM.BoSearchKey.psk_ByValue)
                            Case "C"
                                If Not rs.EoF Then
                                    SBOapp.MessageBox("ATTENTION, il existe des document en cours pour ce dossier, vous devriez également les clôturer.", 1, "Ok", "", "")
                                End If
                                SetEndDate()
                            Case "A"
                                If SBOapp.MessageBox("Annuler un dossier est irréversible. Confirmer?", 1, "Oui", "Non", "") = 1 Then
                                    ' Cancellation is tested against every document of the listed
                                    ' object types, open or not, so any such document blocks it.
                                    rs.DoQuery("Select '1' from ""IXVINOR_SD1_ListeDocs""  where ""U_IXVINOR_Dossier""='" & Replace(CType(SboFormItems.Item("tCodeDos").Specific, SAPbouiCOM.EditText).Value, "'", "''") & "' and ""ObjType"" in('24','18','204','15','13','203')")
                                    If Not rs.EoF Then
                                        SBOapp.MessageBox("Impossible d'annuler ce dossier, des factures et/ou des BL ont été générés", 1, "Ok", "", "")
                                        CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).SelectExclusive("O", SAPbouiCOM.BoSearchKey.psk_ByValue)
                                    Else
                                        SboUserDataSources.Item("FinDos").ValueEx = Format(Now, "yyyyMMdd")
                                        SboForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                                    End If
                                Else
                                    CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).SelectExclusive("O", SAPbouiCOM.BoSearchKey.psk_ByValue)
                                End If
                        End Select
                    Case "C"
                        Select Case Left(CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).Selected.Value, 1)
                            Case "W"
                                SBOapp.MessageBox("Vous ne pouvez pas passer ce dossier ""Non accepté"".", 1, "Ok", "", "")
                                CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).SelectExclusive("C", SAPbouiCOM.BoSearchKey.psk_ByValue)
                                ' Reverting a closed dossier also puts the form back in view mode.
                                SboForm.Mode = SAPbouiCOM.BoFormMode.fm_VIEW_MODE
                            Case "O", "U"
                                ' Reopening clears the end date so the dossier is no longer marked
                                ' as finished.
                                SboUserDataSources.Item("FinDos").ValueEx = Nothing
                                SboForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                            Case "A"
                                If SBOapp.MessageBox("Annuler un dossier est irréversible. Confirmer?", 1, "Oui", "Non", "") = 1 Then
                                    rs.DoQuery("Select '1' from ""IXVINOR_SD1_ListeDocs""  where ""U_IXVINOR_Dossier""='" & Replace(CType(SboFormItems.Item("tCodeDos").Specific, SAPbouiCOM.EditText).Value, "'", "''") & "' and ""ObjType"" in('24','18','204','15','13','203')")
                                    If Not rs.EoF Then
                                        SBOapp.MessageBox("Impossible d'annuler ce dossier, des factures et/ou des BL ont été générés", 1, "Ok", "", "")
                                        CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).SelectExclusive("C", SAPbouiCOM.BoSearchKey.psk_ByValue)
                                        SboForm.Mode = SAPbouiCOM.BoFormMode.fm_VIEW_MODE
                                    Else
                                        SboUserDataSources.Item("FinDos").ValueEx = Format(Now, "yyyyMMdd")
                                        SboForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                                    End If
                                Else
                                    CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).SelectExclusive("C", SAPbouiCOM.BoSearchKey.psk_ByValue)
                                    SboForm.Mode = SAPbouiCOM.BoFormMode.fm_VIEW_MODE
                                End If
                        End Select
                    ' A cancelled dossier may only move back to O or U; W and C are refused and
                    ' the form returns to view mode.
                    Case "A"
                        Select Case Left(CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).Selected.Value, 1)
                            Case "W"
                                SBOapp.MessageBox("Vous ne pouvez pas passer ce dossier ""Non accepté"".", 1, "Ok", "", "")
                                CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).SelectExclusive("A", SAPbouiCOM.BoSearchKey.psk_ByValue)
                                SboForm.Mode = SAPbouiCOM.BoFormMode.fm_VIEW_MODE
                            Case "C"
                                SBOapp.MessageBox("Vous ne pouvez pas passer ce dossier ""Cloturé"".", 1, "Ok", "", "")
                                CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).SelectExclusive("A", SAPbouiCOM.BoSearchKey.psk_ByValue)
                                SboForm.Mode = SAPbouiCOM.BoFormMode.fm_VIEW_MODE
                            Case "O", "U"
                                SboUserDataSources.Item("FinDos").ValueEx = Nothing
                                SboForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End Select
                End Select

                ' The save runs after every branch, including those that reselected the old value;
                ' if it fails, the combo shows the saved status again.
                If Not SaveDossier() Then
                    CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).SelectExclusive(prevStatus, SAPbouiCOM.BoSearchKey.psk_ByValue)
                End If
            End If
        Catch ex As Exception
            ' Errors are logged, not rethrown, so the form refresh and flag reset below still run.
            LogError("frmDossier.StateDossierModifier", ex)
        End Try
        ' The form is refreshed from the status on every path except the early re-entrant exit.
        UpdateFormByStatus(SboForm)
        doProcess = False
    End Sub

End Class
