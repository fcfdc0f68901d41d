' Fills the summary tab of the dossier form with money and activity totals for the documents
' linked to one dossier, then derives a result and a margin from them. LoadSynthese does all of
' the work. In reset mode it only zeroes the fields. Otherwise it rebuilds the temporary document
' list for the dossier and runs one grouped aggregate query over it. Each sum is copied into a
' user data source and enables or disables its matching link button. Along the way the sums build
' three running totals: sales, purchase cost and other costs. These give the result, the
' percentage margin, an optional parameter-driven indicator and the red colouring. Form freezing
' and the pane switch must stay paired on both the normal path and the error path.
Imports SAPbouiCOM
Imports SD_One_Tools
Imports Microsoft.VisualBasic.DateAndTime
Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass

Partial Public Class frmDossier

#Region "Onglet Synthèse"


#Region "Chargement de synthèse"
    ''' <summary>
    ''' Recomputes only while the form is outside find mode, holds a non-empty CodeDos and shows
    ''' pane 7. Any other state returns silently. With init True it skips the database work: it sets
    ''' every indicator to "0", resets colours and disables all links.
    ''' </summary>
    Public Sub LoadSynthese(Optional ByVal init As Boolean = False)
        Try
            Dim Separator As String
            Dim dtStrt As Date = Now
            'Récupération et mise à jour des indicateurs propres au dossier, a l'affichage
            If SboForm.Mode <> SAPbouiCOM.BoFormMode.fm_FIND_MODE Then
                If SboUserDataSources.Count = 0 Then Exit Sub
                If SboUserDataSources.Item("CodeDos") Is Nothing Then Exit Sub
                If SboUserDataSources.Item("CodeDos").ValueEx.Length = 0 Then Exit Sub
                If SboForm.PaneLevel <> 7 Then Exit Sub
            Else
                Exit Sub
            End If
            Dim oItm As SAPbouiCOM.Items = SboFormItems
            ' Freezing batches the many field writes into one repaint. The init branch unfreezes
            ' itself before its own Exit Sub.
            SboForm.Freeze(True)
            If init = True Then
                SboUserDataSources.Item("Commande").Value = "0"
                SboUserDataSources.Item("Livraison").Value = "0"
                SboUserDataSources.Item("Facture").Value = "0"
                SboUserDataSources.Item("Acompte").Value = "0"
                SboUserDataSources.Item("DAcompte").Value = "0"
                SboUserDataSources.Item("AcompteC").Value = "0"
                SboUserDataSources.Item("PCommande").Value = "0"
                SboUserDataSources.Item("PLivraison").Value = "0"
                SboUserDataSources.Item("PFacture").Value = "0"
                SboUserDataSources.Item("PAcompte").Value = "0"
                SboUserDataSources.Item("PDAcompte").Value = "0"
                SboUserDataSources.Item("PAcompteC").Value = "0"
                SboUserDataSources.Item("VteSto").Value = "0"
                SboUserDataSources.Item("VarSto").Value = "0"
                SboUserDataSources.Item("ActEnCour").Value = "0"
                SboUserDataSources.Item("NbActEnCou").Value = "0"
                SboUserDataSources.Item("PFactureC").Value = "0"
                SboUserDataSources.Item("FactureC").Value = "0"
                SboUserDataSources.Item("ActClot").Value = "0"
                SboUserDataSources.Item("NbActClot").Value = "0"
                SboUserDataSources.Item("FraisInt").Value = "0"
                SboUserDataSources.Item("Avoir").Value = "0"
                SboUserDataSources.Item("PAvoir").Value = "0"
                SboUserDataSources.Item("TotVentes").Value = "0"
                SboUserDataSources.Item("TotAchat").Value = "0"
                SboUserDataSources.Item("TotProd").Value = "0"
                SboUserDataSources.Item("Encaisse").Value = "0"
                SboUserDataSources.Item("Decaisse").Value = "0"
                SboUserDataSources.Item("IndSup").Value = "0"
                SboUserDataSources.Item("PrcMrge").Value = "0.00 %"
                SboUserDataSources.Item("Resultat").Value = "0"
                SboUserDataSources.Item("IndSup").Value = "0"
                ' ForeColor -1 restores the default colour, undoing the red that a negative result
                ' applies further down.
                oItm.Item("tResult").ForeColor = -1
                oItm.Item("tPrcMarge").ForeColor = -1
                ' These are the link buttons that the recompute path enables one by one when their
                ' sum is non-zero. Disabling them all keeps the user from opening an empty list
                ' after a reset.
                For Each sLnk As String In New String() {"LnkCdes", "LnkBL", "LnkFacture", "LnkAcpts", "LnkDAcpts", "LnkPCdes", "LnkPBL", "LnkPFactur", "LnkPAcpts", "LnkPDAcpts", "LnkVteSto", "LnkAct", "LnkPFactC", "LnkEncaiss", "LnkFactC", "LnkVarSto", "LnkDecaiss", "LnkActC", "LnkAvoir", "LnkPAvoir", "LnkAcptC", "LnkPAcptC"}
                    oItm.Item(sLnk).Enabled = False
                Next
                SboForm.Freeze(False)
                Exit Sub
            End If
            ' The form is unfrozen before the pane change so the switch can be shown, then frozen
            ' again for the long computation.
            SboForm.Freeze(False)
            ' The form moves to pane 10 while the totals are computed. Pane 7 is set back at the
            ' end of the Try block, or in the Catch after an error.
            SboForm.PaneLevel = 10

            SboForm.Freeze(True)


            'Création  ou mise à jour de la table temporaire remplie avec les lignes de documents associés au dossier
            Exec_PrepareListDocDossier(SboUserDataSources.Item("CodeDos").ValueEx)

            'Récupération et mise à jour des indicateurs propres au dossier, a l'affichage
            Dim Qr As String = "Select v.""U_IXVINOR_Dossier"", " & _
                "sum (CASE when v.""ObjType""='17' and v.""LineStatus""='O' and v.""DocStatus""='O' then ""LineTotal"" else 0 end) as ""OpenCommandeV"", " & _
                "sum (CASE when v.""ObjType""='15' and v.""LineStatus""='O' and v.""DocStatus""='O' then ""LineTotal"" else 0 end)as ""OpenBLV"", " & _
                "sum (CASE when v.""ObjType""='13' and v.""LineStatus""='O' and v.""DocStatus""='O' then ""LineTotal"" else 0 end)as ""OpenFactV"", " & _
                "sum (CASE when v.""ObjType""='203-F' and v.""LineStatus""='O' and v.""DocStatus""='O' then ""LineTotal"" else 0 end)as ""OpenAcpFactV"", " & _
                "sum (CASE when v.""ObjType""='203-D' and v.""LineStatus""='O' and v.""DocStatus""='O' then ""LineTotal"" else 0 end)as ""OpenAcpDemV"", " & _
                "sum (CASE when v.""ObjType""='22' and v.""LineStatus""='O' and v.""DocStatus""='O' then ""LineTotal"" else 0 end)as ""OpenCommandeA"", " & _
                "sum (CASE when v.""ObjType""='20' and v.""LineStatus""='O' and v.""DocStatus""='O' then ""LineTotal"" else 0 end)as ""OpenBLA"", " & _
                "sum (CASE when v.""ObjType""='18' and v.""LineStatus""='O' and v.""DocStatus""='O' then ""LineTotal"" else 0 end)as ""OpenFactA"", " & _
                "sum (CASE when v.""ObjType""='204-F' and v.""LineStatus""='O' and v.""DocStatus""='O' then ""LineTotal"" else 0 end)as ""OpenAcpFactA"", " & _
                "sum (CASE when v.""ObjType""='204-D' and v.""LineStatus""='O' and v.""DocStatus""='O' then ""LineTotal"" else 0 end)as ""OpenAcpDemA"", " & _
                "sum (CASE when v.""ObjType""='-1' and v.""LineStatus""='O' and v.""DocStatus""='O' then ""LineTotal"" else 0 end)as ""AchatSto"", " & _
                "sum (CASE when v.""ObjType""='-2' and v.""LineStatus""='O' and v.""DocStatus""='O' then ""LineTotal"" else 0 end)as ""openActValue"", " & _
                "sum (CASE when v.""ObjType""='-2' and v.""LineStatus""='O' and v.""DocStatus""='O' then ""Quantity""  else 0 end)as ""openActQte"", " & _
                "sum (CASE when v.""ObjType""='18' and (v.""LineStatus""='C' or v.""DocStatus""='C') then ""LineTotal"" else 0 end)as ""ClosedFactA"", " & _
                "sum (CASE when v.""ObjType""='24' and (v.""LineStatus""='C' or v.""DocStatus""='C') then ""LineTotal"" else 0 end)as ""ClosedEncaiss"", " & _
                "sum (CASE when v.""ObjType""='13' and (v.""LineStatus""='C' or v.""DocStatus""='C') then ""LineTotal"" else 0 end)as ""ClosedFactV"", " & _
                "sum (CASE when v.""ObjType""='20DC' and (v.""LineStatus""='C' or v.""DocStatus""='C') then ""LineTotal"" else (CASE when v.""ObjType""='21D' and (v.""LineStatus""='C' or v.""DocStatus""='C') then -""LineTotal"" else 0 end) end )as ""VarSto"", " & _
                "sum (CASE when v.""ObjType""='46' and (v.""LineStatus""='C' or v.""DocStatus""='C') then ""LineTotal"" else 0 end)as ""ClosedDecaiss"", " & _
                "sum (CASE when v.""ObjType""='-2' and (v.""LineStatus""='C' or v.""DocStatus""='C') then ""LineTotal"" else 0 end)as ""ClosedActValue"", " & _
                "sum (CASE when v.""ObjType""='-2' and (v.""LineStatus""='C' or v.""DocStatus""='C') then ""Quantity""  else 0 end)as ""ClosedActQte"", " & _
                "sum (CASE when v.""ObjType""='14-' then ""LineTotal""  else 0 end)as ""AvoirV"", " & _
                "sum (CASE when v.""ObjType""='19-' then ""LineTotal""  else 0 end)as ""AvoirA"", " & _
                "sum (CASE when v.""ObjType"" in ('203-RE','14-Acp') then (case when right( v.""ObjType"",3)<>'Acp' then ""LineTotal"" else -""LineTotal"" end)  else 0 end)as ""ClosedAcpFactV"", " & _
                "sum (CASE when v.""ObjType"" in ('204-RE','19-Acp') then (case when right( v.""ObjType"",3)<>'Acp' then ""LineTotal"" else -""LineTotal"" end)  else 0 end)as ""ClosedAcpFactA"", " & _
                "sum (CASE when v.""ObjType""='-3' then ""LineTotal""  else 0 end)as Frais " & _
                "from ""IXVINOR_SD1_ListeDocs"" v where v.""U_IXVINOR_Dossier""='" & StrClean(SboUserDataSources.Item("CodeDos").ValueEx, False) & "' AND (left(v.""ObjType"",3) in(" & ListObjAccess & ") or v.""ObjType"" in(" & ListObjAccess & ")) group by   v.""U_IXVINOR_Dossier"""

            ' The ADO recordset is read field by field below and closed once every column has been
            ' copied.
            Dim Rset As ADODB.Recordset
            Rset = ADOcnSBO.Execute(Qr)

            Dim LinTot As Decimal = 0
            Dim CoutA As Decimal = 0
            Dim CoutV As Decimal = 0

            ' This DI API recordset serves two queries: the decimal separator now and the margin
            ' formula later. It is released only after that second use.
            Dim rs As SAPbobsCOM.Recordset = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            ' DecSep is the company decimal separator. Each displayed value replaces both "," and
            ' "." with it, so 1234.5 becomes "1234,5" when DecSep is ",".
            rs.DoQuery("select ""DecSep"" from OADM")
            If Not rs.EoF Then
                Separator = rs.Fields.Item(0).Value.ToString
            End If

            ' Every block follows the same pattern. AndAlso tests EOF first, so no field is read
            ' when the query returned no row, and every indicator then falls back to "0" with its
            ' link disabled. A zero sum is treated exactly like a missing row. Open orders, open
            ' deliveries and open invoices add to LinTot, the sales total.
            If Not Rset.EOF AndAlso Rset.Fields("OpenCommandeV").Value <> 0 Then
                SboUserDataSources.Item("Commande").Value = Rset.Fields("OpenCommandeV").Value.ToString.Replace(",", Separator).Replace(".", Separator)
                LinTot = LinTot + Rset.Fields("OpenCommandeV").Value
                oItm.Item("LnkCdes").Enabled = True
            Else
                SboUserDataSources.Item("Commande").Value = "0"
                oItm.Item("LnkCdes").Enabled = False
            End If
            If Not Rset.EOF AndAlso Rset.Fields("OpenBLV").Value <> 0 Then
                SboUserDataSources.Item("Livraison").Value = Rset.Fields("OpenBLV").Value.ToString.Replace(",", Separator).Replace(".", Separator)
                LinTot = LinTot + Rset.Fields("OpenBLV").Value
                oItm.Item("LnkBL").Enabled = True
            Else
                SboUserDataSources.Item("Livraison").Value = "0"
                oItm.Item("LnkBL").Enabled = False
            End If
            If Not Rset.EOF AndAlso Rset.Fields("OpenFactV").Value <> 0 Then
                SboUserDataSources.Item("Facture").Value = Rset.Fields("OpenFactV").Value.ToString.Replace(",", Separator).Replace(".", Separator)
                LinTot = LinTot + Rset.Fields("OpenFactV").Value
                oItm.Item("LnkFacture").Enabled = True
            Else
                SboUserDataSources.Item("Facture").Value = "0"
                oItm.Item("LnkFacture").Enabled = False
            End If

            ' Down-payment amounts are shown but never enter LinTot, CoutA or CoutV, so they do
            ' not affect the result.
            If Not Rset.EOF AndAlso Rset.Fields("OpenAcpFactV").Value <> 0 Then
                SboUserDataSources.Item("Acompte").Value = Rset.Fields("OpenAcpFactV").Value.ToString.Replace(",", Separator).Replace(".", Separator)
                oItm.Item("LnkAcpts").Enabled = True
            Else
                SboUserDataSources.Item("Acompte").Value = "0"
                oItm.Item("LnkAcpts").Enabled = False
            End If

            If Not Rset.EOF AndAlso Rset.Fields("OpenAcpDemV").Value <> 0 Then
                SboUserDataSources.Item("DAcompte").Value = Rset.Fields("OpenAcpDemV").Value.ToString.Replace(",", Separator).Replace(".", Separator)
                oItm.Item("LnkDAcpts").Enabled = True
            Else
                SboUserDataSources.Item("DAcompte").Value = "0"
                oItm.Item("LnkDAcpts").Enabled = False
            End If

            ' Open purchase orders, deliveries and invoices add to CoutA, the purchase cost total
            ' used in the result.
            If Not Rset.EOF AndAlso Rset.Fields("OpenCommandeA").Value <> 0 Then
                SboUserDataSources.Item("PCommande").Value = Rset.Fields("OpenCommandeA").Value.ToString.Replace(",", Separator).Replace(".", Separator)
                CoutA = CoutA + Rset.Fields("OpenCommandeA").Value
                oItm.Item("LnkPCdes").Enabled = True
            Else
                SboUserDataSources.Item("PCommande").Value = "0"
                oItm.Item("LnkPCdes").Enabled = False
            End If
            If Not Rset.EOF AndAlso Rset.Fields("OpenBLA").Value <> 0 Then
                SboUserDataSources.Item("PLivraison").Value = Rset.Fields("OpenBLA").Value.ToString.Replace(",", Separator).Replace(".", Separator)
                CoutA = CoutA + Rset.Fields("OpenBLA").Value
                oItm.Item("LnkPBL").Enabled = True
            Else
                SboUserDataSources.Item("PLivraison").Value = "0"
                oItm.Item("LnkPBL").Enabled = False
            End If
            If Not Rset.EOF AndAlso Rset.Fields("OpenFactA").Value <> 0 Then
                SboUserDataSources.Item("PFacture").Value = Rset.Fields("OpenFactA").Value.ToString.Replace(",", Separator).Replace(".", Separator)
                CoutA = CoutA + Rset.Fields("OpenFactA").Value
                oItm.Item("LnkPFactur").Enabled = True
            Else
                SboUserDataSources.Item("PFacture").Value = "0"
                oItm.Item("LnkPFactur").Enabled = False
            End If
            If Not Rset.EOF AndAlso Rset.Fields("OpenAcpFactA").Value <> 0 Then
                SboUserDataSources.Item("PAcompte").Value = Rset.Fields("OpenAcpFactA").Value.ToString.Replace(",", Separator).Replace(".", Separator)
                oItm.Item("LnkPAcpts").Enabled = True
            Else
                SboUserDataSources.Item("PAcompte").Value = "0"
                oItm.Item("LnkPAcpts").Enabled = False
            End If
            If Not Rset.EOF AndAlso Rset.Fields("OpenAcpDemA").Value <> 0 Then
                SboUserDataSources.Item("PDAcompte").Value = Rset.Fields("OpenAcpDemA").Value.ToString.Replace(",", Separator).Replace(".", Separator)
                oItm.Item("LnkPDAcpts").Enabled = True
            Else
                SboUserDataSources.Item("PDAcompte").Value = "0"
                oItm.Item("LnkPDAcpts").Enabled = False
            End If
            ' The AchatSto column is shown in the VteSto field. It counts as purchase cost only
            ' when the ValAchat switch is "Y", but it is displayed either way.
            If Not Rset.EOF AndAlso Rset.Fields("AchatSto").Value <> 0 Then
                SboUserDataSources.Item("VteSto").Value = Rset.Fields("AchatSto").Value.ToString.Replace(",", Separator).Replace(".", Separator)
                If SboUserDataSources.Item("ValAchat").ValueEx = "Y" Then CoutA = CoutA + Rset.Fields("AchatSto").Value
                oItm.Item("LnkVteSto").Enabled = True
            Else
                SboUserDataSources.Item("VteSto").Value = "0"
                oItm.Item("LnkVteSto").Enabled = False
            End If
            ' Shows both the value and the quantity of open activity lines. The value adds to
            ' CoutV only when ValActCour is "Y".
            If Not Rset.EOF AndAlso Rset.Fields("OpenActValue").Value <> 0 Then
                SboUserDataSources.Item("ActEnCour").Value = Rset.Fields("OpenActValue").Value.ToString.Replace(",", Separator).Replace(".", Separator)
                SboUserDataSources.Item("NbActEnCou").Value = Rset.Fields("OpenActQte").Value.ToString.Replace(",", Separator).Replace(".", Separator)
                If SboUserDataSources.Item("ValActCour").ValueEx = "Y" Then CoutV = CoutV + Rset.Fields("OpenActValue").Value
                oItm.Item("LnkAct").Enabled = True
            Else
                SboUserDataSources.Item("ActEnCour").Value = "0"
                SboUserDataSources.Item("NbActEnCou").Value = "0"
                oItm.Item("LnkAct").Enabled = False
            End If

            ' Closed purchase invoices always count toward CoutA, alongside the open purchase
            ' documents above.
            If Not Rset.EOF AndAlso Rset.Fields("ClosedFactA").Value <> 0 Then
                SboUserDataSources.Item("PFactureC").Value = Rset.Fields("ClosedFactA").Value.ToString.Replace(",", Separator).Replace(".", Separator)
                CoutA = CoutA + Rset.Fields("ClosedFactA").Value
                oItm.Item("LnkPFactC").Enabled = True
            Else
                SboUserDataSources.Item("PFactureC").Value = "0"
                oItm.Item("LnkPFactC").Enabled = False
            End If
            ' Receipts are displayed only and take no part in the result.
            If Not Rset.EOF AndAlso Rset.Fields("ClosedEncaiss").Value <> 0 Then
                SboUserDataSources.Item("Encaisse").Value = Rset.Fields("ClosedEncaiss").Value.ToString.Replace(",", Separator).Replace(".", Separator)
                oItm.Item("LnkEncaiss").Enabled = True
            Else
                SboUserDataSources.Item("Encaisse").Value = "0"
                oItm.Item("LnkEncaiss").Enabled = False
            End If
            ' Closed sales invoices join the open sales documents in LinTot.
            If Not Rset.EOF AndAlso Rset.Fields("ClosedFactV").Value <> 0 Then
                SboUserDataSources.Item("FactureC").Value = Rset.Fields("ClosedFactV").Value.ToString.Replace(",", Separator).Replace(".", Separator)
                LinTot = LinTot + Rset.Fields("ClosedFactV").Value
                oItm.Item("LnkFactC").Enabled = True
            Else
                SboUserDataSources.Item("FactureC").Value = "0"
                oItm.Item("LnkFactC").Enabled = False
            End If

            ' The net stock variance can be negative, in which case adding it lowers CoutA.
            If Not Rset.EOF AndAlso Rset.Fields("VarSto").Value <> 0 Then
                SboUserDataSources.Item("VarSto").Value = Rset.Fields("VarSto").Value.ToString.Replace(",", Separator).Replace(".", Separator)
                oItm.Item("LnkVarSto").Enabled = True
                CoutA = CoutA + Rset.Fields("VarSto").Value
            Else
                SboUserDataSources.Item("VarSto").Value = "0"
                oItm.Item("LnkVarSto").Enabled = False
            End If

            ' Payments out are displayed only, like receipts.
            If Not Rset.EOF AndAlso Rset.Fields("ClosedDecaiss").Value <> 0 Then
                SboUserDataSources.Item("Decaisse").Value = Rset.Fields("ClosedDecaiss").Value.ToString.Replace(",", Separator).Replace(".", Separator)
                oItm.Item("LnkDecaiss").Enabled = True
            Else
                SboUserDataSources.Item("Decaisse").Value = "0"
                oItm.Item("LnkDecaiss").Enabled = False
            End If


            ' Closed activity mirrors open activity: its value adds to CoutV only when ValActClot
            ' is "Y".
            If Not Rset.EOF AndAlso Rset.Fields("ClosedActValue").Value <> 0 Then
                SboUserDataSources.Item("ActClot").Value = Rset.Fields("ClosedActValue").Value.ToString.Replace(",", Separator).Replace(".", Separator)
                SboUserDataSources.Item("NbActClot").Value = Rset.Fields("ClosedActQte").Value.ToString.Replace(",", Separator).Replace(".", Separator)
                If SboUserDataSources.Item("ValActClot").ValueEx = "Y" Then CoutV = CoutV + Rset.Fields("ClosedActValue").Value
                oItm.Item("LnkActC").Enabled = True
            Else
                SboUserDataSources.Item("ActClot").Value = "0"
                SboUserDataSources.Item("NbActClot").Value = "0"
                oItm.Item("LnkActC").Enabled = False
            End If

            ' Internal costs have no link button, so only the field is reset in the else branch.
            ' They add to CoutV when ValFrais is "Y".
            If Not Rset.EOF AndAlso Rset.Fields("Frais").Value <> 0 Then
                SboUserDataSources.Item("FraisInt").Value = Rset.Fields("Frais").Value.ToString.Replace(",", Separator).Replace(".", Separator)
                If SboUserDataSources.Item("ValFrais").ValueEx = "Y" Then CoutV = CoutV + Rset.Fields("Frais").Value
            Else
                SboUserDataSources.Item("FraisInt").Value = "0"
            End If


            ' Sales credit notes are subtracted from LinTot. A credit note total of 300 against
            ' 10000 of invoices leaves 9700 of sales.
            If Not Rset.EOF AndAlso Rset.Fields("AvoirV").Value <> 0 Then
                SboUserDataSources.Item("Avoir").Value = Rset.Fields("AvoirV").Value.ToString.Replace(",", Separator).Replace(".", Separator)
                LinTot = LinTot - Rset.Fields("AvoirV").Value
                oItm.Item("LnkAvoir").Enabled = True
            Else
                SboUserDataSources.Item("Avoir").Value = "0"
                oItm.Item("LnkAvoir").Enabled = False
            End If

            ' Purchase credit notes reduce CoutA the same way.
            If Not Rset.EOF AndAlso Rset.Fields("AvoirA").Value <> 0 Then
                SboUserDataSources.Item("PAvoir").Value = Rset.Fields("AvoirA").Value.ToString.Replace(",", Separator).Replace(".", Separator)
                CoutA = CoutA - Rset.Fields("AvoirA").Value
                oItm.Item("LnkPAvoir").Enabled = True
            Else
                SboUserDataSources.Item("PAvoir").Value = "0"
                oItm.Item("LnkPAvoir").Enabled = False
            End If


            ' Closed down payments are displayed only, as the net value computed in the query.
            If Not Rset.EOF AndAlso Rset.Fields("ClosedAcpFactV").Value <> 0 Then
                SboUserDataSources.Item("AcompteC").Value = Rset.Fields("ClosedAcpFactV").Value.ToString.Replace(",", Separator).Replace(".", Separator)
                oItm.Item("LnkAcptC").Enabled = True
            Else
                SboUserDataSources.Item("AcompteC").Value = "0"
                oItm.Item("LnkAcptC").Enabled = False
            End If

            If Not Rset.EOF AndAlso Rset.Fields("ClosedAcpFactA").Value <> 0 Then
                SboUserDataSources.Item("PAcompteC").Value = Rset.Fields("ClosedAcpFactA").Value.ToString.Replace(",", Separator).Replace(".", Separator)
                oItm.Item("LnkPAcptC").Enabled = True
            Else
                SboUserDataSources.Item("PAcompteC").Value = "0"
                oItm.Item("LnkPAcptC").Enabled = False
            End If
            ' Closing here frees the ADO recordset before the separate DI recordset is reused for
            ' the formula query.
            Rset.Close()

            ' The three running totals are shown without rounding; only the result and margin are
            ' rounded below.
            SboUserDataSources.Item("TotVentes").Value = LinTot.ToString.Replace(",", Separator).Replace(".", Separator)
            SboUserDataSources.Item("TotAchat").Value = CoutA.ToString.Replace(",", Separator).Replace(".", Separator)
            SboUserDataSources.Item("TotProd").Value = CoutV.ToString.Replace(",", Separator).Replace(".", Separator)

            ' Result = sales minus purchase cost minus other costs, rounded to 2 places. For
            ' example, LinTot 10000, CoutA 6000 and CoutV 1500 give 2500 and a margin of 25.00 %.
            SboUserDataSources.Item("Resultat").Value = System.Math.Round(LinTot - CoutA - CoutV, 2).ToString.Replace(",", Separator).Replace(".", Separator)
            ' Skipping the division when sales are zero avoids a DivideByZeroException and shows a
            ' zero margin instead.
            If LinTot <> 0 Then
                SboUserDataSources.Item("PrcMrge").Value = (System.Math.Round(((LinTot - CoutA - CoutV) / LinTot) * 100, 2)).ToString.Replace(",", Separator).Replace(".", Separator) & " % "
            Else
                SboUserDataSources.Item("PrcMrge").Value = "0.00 % "
            End If

            Dim RapportMarge As String = ""
            Dim FormuleMarge As String = ""

            Dim Params As clsParamGeneraux.clsMargeDossierParams = clsParamGeneraux.MargeDossierParams

            ' When the parameters are defined, MargeISupR is an SQL expression with {COUT} and
            ' {VENTE} placeholders. Each placeholder becomes a NUMERIC(19,6) cast of CoutA+CoutV
            ' or of LinTot. For example, "{VENTE}/{COUT}" with 10000 and 7500 returns 1.33 after
            ' rounding. MargeISupN becomes the label caption.
            If Params.isDefined Then
                RapportMarge = Params.MargeISupN
                FormuleMarge = Params.MargeISupR
                Dim sFormule As String = FormuleMarge
                sFormule = FormuleMarge

                sFormule = sFormule.Replace("{COUT}", "CAST(" & ValClean(CoutA + CoutV, False, True) & " AS NUMERIC(19,6))")
                sFormule = sFormule.Replace("{VENTE}", "CAST(" & ValClean(LinTot, False, True) & " AS NUMERIC(19,6))")
                ' On the HANA version a bare SELECT needs FROM DUMMY; the other database accepts
                ' the expression alone.
                rs.DoQuery("SELECT " & sFormule & IIf(SBOTools.IsB1HVersion, " FROM DUMMY ", ""))
                ' Only the first column of the first row is used, converted with CDec and rounded
                ' to 2 places.
                SboUserDataSources.Item("IndSup").Value = System.Math.Round(CDec(rs.Fields.Item(0).Value), 2).ToString.Replace(",", Separator).Replace(".", Separator)
                SboFormItems.Item("lIndSup").Specific.caption = RapportMarge & " : "
                SboFormItems.Item("lIndSup").Visible = True
                SboFormItems.Item("tIndSup").Visible = True
            Else
                ' Without parameters, both the label and the value stay hidden, leaving no empty
                ' indicator on screen.
                SboFormItems.Item("lIndSup").Visible = False
                SboFormItems.Item("tIndSup").Visible = False
            End If
            ' Releasing the COM object right after its last use avoids holding the DI recordset
            ' until garbage collection.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rs)


            oItm.Item("tResult").TextStyle = SAPbouiCOM.BoTextStyle.ts_BOLD
            oItm.Item("tIndSup").TextStyle = SAPbouiCOM.BoTextStyle.ts_BOLD

            ' A negative result turns both the result and the margin red (255). Otherwise the
            ' default colour set by -1 applies, undoing red left from an earlier dossier.
            If (LinTot - CoutA - CoutV) < 0 Then
                oItm.Item("tPrcMarge").ForeColor = 255
                oItm.Item("tResult").ForeColor = 255
            Else
                oItm.Item("tPrcMarge").ForeColor = -1
                oItm.Item("tResult").ForeColor = -1
            End If


            ' Returns to the summary pane once all fields are written; the Catch below restores
            ' the same pane on failure.
            SboForm.PaneLevel = 7

        Catch Ex As Exception
            ' The exception is logged and not rethrown, so the caller sees a normal return with
            ' whatever fields were filled before the failure.
            LogError("frmDossier.LoadSynthese", Ex)
            SboForm.PaneLevel = 7
        End Try
        ' Runs on both the success and error paths. It releases the freeze applied before the
        ' computation, because neither the Try nor the Catch unfreezes on its own.
        SboForm.Freeze(False)

    End Sub
#End Region
#End Region

End Class
