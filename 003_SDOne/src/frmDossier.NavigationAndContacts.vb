' Handles record navigation, contact loading and small helpers for the dossier form. Navigate
' turns a navigation menu UID into a query that picks the next dossier code the current user may
' see. It writes that code into the CodeDos user data source and reloads the form through
' LoadDossier. LoadContacts refills the cContact combo from the contacts of the client held in
' CodeCli, keeping the selected contact when it still exists. Shared_LoadSuivi lets other code
' reach an open form instance through ColForms, keyed by form UID.
Imports System.Collections.Generic
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports IXVINOR_ClassLib.IXVINOR_Tools
Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib.ModelItem
Imports IXVINOR_ClassLib.XMLItem
Imports SD_One.modSDOne

Partial Public Class frmDossier

#Region "Declaration"

    'Liste des form ouvert

#End Region

#Region "Navigation"


    Private Sub Navigate(ByVal pMenuUID As String)
        Try
            Dim DateDebLog As Date = Now()

            Dim SboRecordset As SAPbobsCOM.Recordset
            SboRecordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' All four queries share one visibility rule: a dossier is listed when its U_Service
            ' matches the user's Department, or in every case when the user's U_IXVINOR_AllDossier
            ' is 'Y'. Single quotes are doubled so the values stay inside the SQL literals.
            Select Case pMenuUID
                ' First takes the highest Code and last (1290) takes the lowest, so stepping
                ' through dossiers runs in descending Code order.
                Case "1291"
                    'premier
                    SboRecordset.DoQuery("select max(""Code"")  from ""@IXVINOR_DOSSIER"" inner join OUSR on OUSR.""USER_CODE""='" & SBOcomp.UserName.Replace("'", "''") & "' where (OUSR.""Department""=""@IXVINOR_DOSSIER"".""U_Service"" or OUSR.""U_IXVINOR_AllDossier""='Y')")

                ' Next returns the largest Code below the current one, compared as strings. For
                ' example, a current code of 'D005' among D003, D004 and D006 gives 'D004'. When
                ' CodeDos is empty the length test is true, so the query yields the highest Code.
                ' LENGTH is used when IsB1HVersion is true, LEN otherwise.
                Case "1289"
                    'next
                    SboRecordset.DoQuery(
                        "select Max(""Code"")  from ""@IXVINOR_DOSSIER"" inner join OUSR on OUSR.""USER_CODE""='" & SBOcomp.UserName.Replace("'", "''") &
                        "' where (OUSR.""Department""=""@IXVINOR_DOSSIER"".""U_Service"" or OUSR.""U_IXVINOR_AllDossier""='Y')and (""Code""<'" & SboUserDataSources.Item("CodeDos").ValueEx.Replace("'", "''") & "' or " &
                        IIf(SBOTools.IsB1HVersion, "LENGTH", "LEN") & "('" & SboUserDataSources.Item("CodeDos").ValueEx.Replace("'", "''") & "')=0)")

                ' Previous mirrors next: it takes the smallest Code above the current one, or the
                ' lowest Code when CodeDos is empty.
                Case "1288"
                    'previous

                    SboRecordset.DoQuery(
                        "select min(""Code"")  from ""@IXVINOR_DOSSIER"" inner join OUSR on OUSR.""USER_CODE""='" & SBOcomp.UserName.Replace("'", "''") &
                        "' where (OUSR.""Department""=""@IXVINOR_DOSSIER"".""U_Service"" or OUSR.""U_IXVINOR_AllDossier""='Y') and (""Code"">'" &
                        SboUserDataSources.Item("CodeDos").ValueEx.Replace("'", "''") & "' or " & IIf(SBOTools.IsB1HVersion, "LENGTH", "LEN") & "('" & SboUserDataSources.Item("CodeDos").ValueEx.Replace("'", "''") &
                        "')=0)")


                Case "1290"
                    'last
                    SboRecordset.DoQuery(
                        "select min(""Code"")  from ""@IXVINOR_DOSSIER"" inner join OUSR on OUSR.""USER_CODE""='" & SBOcomp.UserName.Replace("'", "''") &
                        "' where (OUSR.""Department""=""@IXVINOR_DOSSIER"".""U_Service"" or OUSR.""U_IXVINOR_AllDossier""='Y')")
            End Select
            If SboRecordset.EoF = False Then
                ' An empty result, or the code that is already loaded, leaves the form untouched.
                If SboRecordset.Fields.Item(0).Value.ToString.Length > 0 AndAlso SboRecordset.Fields.Item(0).Value.ToString <> SboUserDataSources.Item("CodeDos").ValueEx Then

                    If SboForm.Mode = BoFormMode.fm_ADD_MODE OrElse SboForm.Mode = BoFormMode.fm_UPDATE_MODE Then
                        If SboFormItems.Item("tCodeDos").Specific.Value.ToString.Length > 0 Then
                            ' The user is asked only when edits are pending and a code is typed;
                            ' any button other than the first ('Oui') cancels the move.
                            If SBOapp.MessageBox("Attention, les données modifié ne seront pas enregistrées. Continuer ?", 1, "Oui", "Non", "") <> 1 Then Exit Sub
                        End If
                    End If

                    ' Redraw is suspended while the mode, items and data change; the freeze is
                    ' released after loading or in the Catch.
                    SboForm.Freeze(True)

                    SboForm.Mode = BoFormMode.fm_FIND_MODE

                    SboFormItems.Item("cManDoss").Enabled = False
                    SboFormItems.Item("cManDoss").Visible = False

                    SboUserDataSources.Item("CodeDos").ValueEx = SboRecordset.Fields.Item(0).Value.ToString
                    LoadDossier(Nothing, False)

                    SboForm.Freeze(False)
                End If
            End If
        Catch ex As Exception
            LogError("frmDossier.Navigate", ex)
            ' Releases the freeze so that an error during loading does not leave the form frozen.
            SboForm.Freeze(False)
        End Try
    End Sub

#End Region

#Region "Contact"

#Region "Shared_LoadContact"


    ''' <summary>
    ''' Permet de charger la combo contat si l'on click sur l'icône contact
    ''' </summary>
    Private Sub LoadContacts()
        Dim SboCombo As SAPbouiCOM.ComboBox
        Dim SelectCntA_F As Hashtable
        Try
            SboForm.Freeze(True)

            Dim SBOUserDS As SAPbouiCOM.UserDataSources = SboUserDataSources

            ' The previous selection is kept so it can be restored after the combo is rebuilt.
            Dim dosscontact As String = SBOUserDS.Item("Contact").ValueEx

            SboCombo = SboFormItems.Item("cContact").Specific
            SboFormItems.Item("cContact").DisplayDesc = True
            SelectCntA_F = New Hashtable

            ' Cleared first; it is refilled below with either the kept contact or the client's
            ' default contact, and otherwise stays empty.
            SBOUserDS.Item("Contact").ValueEx = ""
            With SboCombo.ValidValues
                While .Count > 0
                    .Remove(0, BoSearchKey.psk_Index)
                End While

                Dim Res As SAPbobsCOM.Recordset
                Res = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                ' Lists each contact person of the client in CodeCli, with the client's default
                ' contact name (CntctPrsn) on every row.
                Res.DoQuery("SELECT T1.""Name"",  T0.""CntctPrsn"", T1.""CntctCode"" FROM OCRD T0  INNER JOIN OCPR T1 ON T0.""CardCode"" = T1.""CardCode"" where T0.""CardCode""='" & IXVINOR_ClassLib.Objets.StrClean(SBOUserDS.Item("CodeCli").ValueEx, False) & "' ")
                While Res.EoF = False
                    .Add(Res.Fields(2).Value.ToString, Res.Fields(0).Value.ToString)
                    ' The Hashtable, keyed by CntctCode, lets the kept contact be checked after
                    ' the loop.
                    SelectCntA_F.Add(Res.Fields(2).Value.ToString, Res.Fields(0).Value.ToString)
                    ' When nothing was selected before, the contact whose name equals the client's
                    ' default contact is selected.
                    If dosscontact = "" AndAlso Res.Fields(0).Value.ToString = Res.Fields(1).Value.ToString Then SBOUserDS.Item("Contact").ValueEx = Res.Fields(2).Value.ToString

                    Res.MoveNext()
                End While
                ' The previous contact is restored only if it belongs to this client; otherwise
                ' the default or the empty value remains.
                If dosscontact <> "" AndAlso SelectCntA_F.ContainsKey(dosscontact) Then SBOUserDS.Item("Contact").ValueEx = dosscontact
            End With

        Catch ex As Exception
            LogError("FrmDossier.LoadContacts", ex)
        End Try
        ' Placed outside the Try so the freeze is released even after an error.
        SboForm.Freeze(False)
    End Sub

#End Region

#End Region

#Region "SetEndDate"
    Private Sub SetEndDate()
        ' Fills the end date only when it is empty, using today in yyyyMMdd form; an existing date
        ' is kept.
        If SboUserDataSources.Item("FinDos").ValueEx = "" Then SboUserDataSources.Item("FinDos").ValueEx = Format(Now, "yyyyMMdd")
    End Sub

#End Region

#Region "Shared_LoadSuivi"
    Public Shared Sub Shared_LoadSuivi(ByVal pformUid As String, ByVal sCodeTache As String)
        ' Does nothing when no open dossier form is registered under that UID.
        If ColForms.ContainsKey(pformUid) Then
            DirectCast(ColForms.Item(pformUid), frmDossier).LoadSuivi(sCodeTache)
        End If
    End Sub

#End Region

End Class
