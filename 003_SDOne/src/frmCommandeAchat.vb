' Adds a button to purchase order forms and, when it is pressed, creates a meeting activity linked
' to the order. AddButton creates the button or reuses an existing one, and places it next to
' existing form items. CreateActivity requires OK mode and finds the order through its number and
' series. It fills a Contacts object from the order, the dossier's ship-to address and the current
' user's employee record, adds it, and then opens it. All form, application and company access
' goes through SBOforms, SBOapp and SBOcomp from SBOTools.
Imports IXVINOR_SBOClass.SBOTools

Public Class frmCommandeAchat
    Public Shared Sub AddButton(ByVal pformUid As String)
        Try
            Dim oitem As SAPbouiCOM.Item
            Dim obtn As SAPbouiCOM.Button
            With SBOforms.Item(pformUid).Items
                Try
                    ' Looking the item up first lets repeated calls reuse the button; a missing
                    ' item raises an exception, and that exception triggers the Add.
                    oitem = .Item("IXVINOR_Act")
                Catch ex As Exception
                    oitem = .Add("IXVINOR_Act", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                End Try

                ' Placement is copied from existing items: 70 units right of item "2" at its top,
                ' with the width of "20" and the height of "1".
                oitem.Left = .Item("2").Left + 70
                oitem.Top = .Item("2").Top
                oitem.Width = .Item("20").Width
                oitem.Height = .Item("1").Height
                obtn = oitem.Specific
                obtn.Caption = "Créer une activité"
            End With
        Catch ex As Exception
            ' Any failure is reported on the status bar instead of being thrown to the caller.
            SBOapp.SetStatusBarMessage("SD-One:" & ex.Message & " ; StackTrace : " & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
    End Sub

    Public Shared Sub CreateActivity(ByVal pFormUID As String)
        ' Only OK mode proceeds, so the values read match the saved order.
        If SBOforms.Item(pFormUID).Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
            SBOapp.MessageBox("Mode ok requis")
        Else
            Dim vTmp As SAPbobsCOM.Recordset
            vTmp = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' DocNum together with Series identifies the order; CInt raises an uncaught exception
            ' on a non-numeric value.
            Dim vDocNum As Integer = CInt(CType(SBOforms.Item(pFormUID).Items.Item("8").Specific, SAPbouiCOM.EditText).Value.Trim())
            Dim vSeries As Integer = CInt(SBOforms.Item(pFormUID).DataSources.DBDataSources.Item("OPOR").GetValue("Series", 0).Trim())
            ' Only the first row is used later, with fields 0 to 3 following the select list;
            ' grouping merges lines that share a dossier and status.
            vTmp.DoQuery("Select POR1.""DocEntry"", POR1.""U_IXVINOR_Dossier"", POR1.""LineStatus"",OPOR.""DocDueDate"" from POR1 inner join OPOR on POR1.""DocEntry""=OPOR.""DocEntry"" where ""DocNum""=" & vDocNum.ToString(System.Globalization.CultureInfo.InvariantCulture) & " and ""Series""=" & vSeries.ToString(System.Globalization.CultureInfo.InvariantCulture) & " group by POR1.""DocEntry"", POR1.""U_IXVINOR_Dossier"", POR1.""LineStatus"",OPOR.""DocDueDate""")

            ' With no row the form just closes; with an empty dossier on the first row it closes
            ' and a message explains why.
            If vTmp.EoF OrElse vTmp.Fields.Item(1).Value.ToString.Length = 0 Then
                SBOforms.Item(pFormUID).Close()
                If Not vTmp.EoF Then
                    SBOapp.MessageBox("Action Impossible : La commande n'a pas de dossier associé")
                End If
            Else
                Dim vActivite As SAPbobsCOM.Contacts
                vActivite = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContacts)
                vActivite.Activity = SAPbobsCOM.BoActivities.cn_Meeting
                vActivite.DocEntry = vTmp.Fields.Item(0).Value.ToString
                vActivite.DocType = 22
                vActivite.Recontact = vTmp.Fields.Item(3).Value
                ' An earlier activity is detected by DocEntry and document type.
                vTmp.DoQuery("Select '1' from OCLG where ""DocEntry""='" & vActivite.DocEntry.Replace("'", "''") & "' and ""DocType""='22'")
                ' Answering "Non" leaves the method before anything is added.
                If Not vTmp.EoF Then
                    If SBOapp.MessageBox("Une activité a déjà été créée pour cette commande, voulez-vous en créer une autre?", 1, "Oui", "Non") <> 1 Then Exit Sub
                End If
                vActivite.CardCode = CType(SBOforms.Item(pFormUID).Items.Item("4").Specific, SAPbouiCOM.EditText).Value.ToString
                ' The contact code string is converted to Integer, so an empty value raises an
                ' exception here.
                vActivite.ContactPersonCode = CType(SBOforms.Item(pFormUID).DataSources.DBDataSources.Item("OPOR").GetValue("CntctCode", 0), Integer)
                vActivite.UserFields.Fields.Item("U_IXVINOR_Dossier").Value = SBOforms.Item(pFormUID).DataSources.DBDataSources.Item("OPOR").GetValue("U_IXVINOR_Dossier", 0).ToString
                ' Address lookup failures are swallowed, and the activity is then created without
                ' street, city or country.
                Try
                    ' The ship-to ('S') address is selected whose name and card code both come
                    ' from the order's dossier record.
                    vTmp.DoQuery("Select * from CRD1 where ""Address""=(select ""U_CodeAdresse"" from ""@IXVINOR_DOSSIER"" where Code='" & SBOforms.Item(pFormUID).DataSources.DBDataSources.Item("OPOR").GetValue("U_IXVINOR_Dossier", 0).ToString.Replace("'", "''") & "') and ""CardCode""=(select ""U_CardCode"" from ""@IXVINOR_DOSSIER"" where ""Code""='" & SBOforms.Item(pFormUID).DataSources.DBDataSources.Item("OPOR").GetValue("U_IXVINOR_Dossier", 0).ToString.Replace("'", "''") & "') and ""AdresType""='S'")
                    If Not vTmp.EoF Then
                        vActivite.Street = vTmp.Fields.Item("Street").Value.ToString
                        vActivite.City = vTmp.Fields.Item("City").Value.ToString
                        vActivite.Country = vTmp.Fields.Item("Country").Value.ToString
                    End If
                Catch ex As Exception

                End Try

                vTmp.DoQuery("Select * from OHEM where ""userId""=(select ""USERID"" from OUSR where ""USER_CODE""='" & SBOcomp.UserName.Replace("'", "''") & "')")
                ' The rate is copied from the employee linked to the logged-in user and is skipped
                ' when no employee matches.
                If Not vTmp.EoF Then vActivite.UserFields.Fields.Item("U_IXVINOR_Taux").Value = vTmp.Fields.Item("U_IXVINOR_Taux").Value.ToString
                ' Add returns 0 on success.
                If vActivite.Add = 0 Then
                    SBOapp.ActivateMenuItem("2563")
                    ' The new activity is loaded only if the active form has type "651": it is put
                    ' in find mode, the key from GetNewObjectKey goes into item "5", and item "1"
                    ' is clicked.
                    If SboActiveForm.TypeEx = "651" Then
                        SboActiveForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                        CType(SboActiveForm.Items.Item("5").Specific, SAPbouiCOM.EditText).Value = SBOcomp.GetNewObjectKey
                        SboActiveForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    End If
                Else
                    ' On failure the company's last error description is shown.
                    SBOapp.MessageBox(SBOcomp.GetLastErrorDescription)
                End If
            End If
        End If
    End Sub
End Class
