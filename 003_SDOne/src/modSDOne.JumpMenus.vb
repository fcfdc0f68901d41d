' Builds and manages per-form context menus that lead from a marketing or stock document to its
' dossiers, and resolves item searches from a CSV mapping. InitMenuSaut picks the header data
' source from the form type, removes the form's previous custom popups, then adds either a list of
' dossiers found on the document lines or a single creation entry, plus an activities popup for
' sales orders. EnableMenuSaut then turns those same popups on or off around each right-click,
' depending on the form mode. All menu IDs end with the form's UniqueID, so each open form keeps
' its own set. LoadCFL reads Forms.csv line by line and hands the first matching entry to a code
' or name search.
Imports SAPbouiCOM
Imports SAPbobsCOM
Imports System.Reflection
Imports IXVINOR_SBOClass.SBOTools

Partial Module modSDOne

#Region "MenuSaut"

    'Vous permet d'initialiser les menus
    Private Sub InitMenuSaut(ByVal pParentFormUID As String, ByVal docEntry As String)
        Try

            'On récupere le nom de la table
            Dim FT As SAPbouiCOM.DBDataSource
            ' The form is looked up by UID, so pParentFormUID must name a form that is still open
            ' or the catch below reports the failure.
            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pParentFormUID)

            ' Only the header data source is needed here; its TableName later gives the prefix of
            ' the line table.
            Select Case oForm.TypeEx
                Case "149" ' Sales Quotation 
                    FT = oForm.DataSources.DBDataSources.Item("OQUT")
                Case "139" 'Sales Order SDE
                    FT = oForm.DataSources.DBDataSources.Item("ORDR")
                Case "140" ' Deliveries
                    FT = oForm.DataSources.DBDataSources.Item("ODLN")
                Case "180" 'retour 
                    FT = oForm.DataSources.DBDataSources.Item("ORDN")
                Case "133" ' Factures
                    FT = oForm.DataSources.DBDataSources.Item("OINV")
                Case "179" ' Avoirs
                    FT = oForm.DataSources.DBDataSources.Item("ORIN")
                Case "60091" ' Factures à prix Variables
                    FT = oForm.DataSources.DBDataSources.Item("OINV")
                Case "65308"  '- Facture d'accmpte Client Pro + (ORDR)
                    FT = oForm.DataSources.DBDataSources.Item("ODPI")
                Case "65300" ' - Facture d'acompte Client Pro + (ODLN)
                    FT = oForm.DataSources.DBDataSources.Item("ODPI")
                Case "540000988" '- bon de réservation
                    FT = oForm.DataSources.DBDataSources.Item("OPQT")
                Case "142" ' Achats
                    FT = oForm.DataSources.DBDataSources.Item("OPOR")
                Case "143" 'Bon de reception
                    FT = oForm.DataSources.DBDataSources.Item("OPDN")
                Case "182" '-Retour de marchandise fournisseur
                    FT = oForm.DataSources.DBDataSources.Item("ORPD")
                Case "141" '-Factures des fournisseurs
                    FT = oForm.DataSources.DBDataSources.Item("OPCH")
                Case "181" '-Avoirs fournisseurs
                    FT = oForm.DataSources.DBDataSources.Item("ORPC")
                Case "60092" ' Factures à prix Variables (Fournisseurs)
                    FT = oForm.DataSources.DBDataSources.Item("OPCH")
                Case "65309" 'Facture d'accmpte Fournisseur Pro + (OPOR)
                    FT = oForm.DataSources.DBDataSources.Item("ODPO")
                Case "65301" ' Facture d'acompte Fournisseur  (OPDN )
                    FT = oForm.DataSources.DBDataSources.Item("ODPO")
                Case "940" '-Bon de transfert
                    FT = oForm.DataSources.DBDataSources.Item("OWTR")
                Case "721" '-Bon de réception de production
                    FT = oForm.DataSources.DBDataSources.Item("OIGN")
                Case "720" '-Bon d'émission d'ordre de fabrication
                    FT = oForm.DataSources.DBDataSources.Item("OIGE")
                Case Else
                    ' Forms of any other type get no jump menus, and their existing menus are left
                    ' untouched.
                    Exit Sub
            End Select

            ' The removal IDs match the UIDs built below, so calling this again for the same form
            ' replaces the menus instead of duplicating them.
            SBOTools.UI.Menus.RemoveIfExists(oForm.Menu, "IXVINOR_GOTO_DOS-" & oForm.UniqueID & "-")
            SBOTools.UI.Menus.RemoveIfExists(oForm.Menu, "IXVINOR_GOTO_ACA-" & oForm.UniqueID & "-")

            ' The removal runs before the authorisation and mode checks, so users without rights,
            ' and forms in add or find mode, end up with no custom popups at all.
            If SBOTools.HasAuth("IXVINOR_Dossier") = "N" Then Exit Sub

            If oForm.Mode = BoFormMode.fm_ADD_MODE Or oForm.Mode = BoFormMode.fm_FIND_MODE Then
                Exit Sub
            End If

            ' Takes the last three letters of the header table to reach its line table; for
            ' example "ORDR" gives "RDR", and the queries read "RDR1".
            Dim TabOrigine As String = Microsoft.VisualBasic.Right(FT.TableName, 3)
            Dim oRecordSet As SAPbobsCOM.Recordset
            '---si c'est une demande de création de dossier: 
            '--si c'est un modif : return menu dossiers 
            oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Returns one row per distinct dossier code on the document lines. The inner join
            ' drops codes that have no row in @IXVINOR_DOSSIER. Single quotes in docEntry are
            ' doubled so they stay inside the string literal.
            oRecordSet.DoQuery("Select T1.""U_IXVINOR_Dossier"" from " & TabOrigine & "1 T1 inner join ""@IXVINOR_DOSSIER"" T2 on T2.""Code""=T1.""U_IXVINOR_Dossier"" where ""DocEntry""='" & Replace(docEntry, "'", "''") & "' group by ""U_IXVINOR_Dossier""")
            Dim Pmenu As SAPbouiCOM.MenuItem

            If Not oRecordSet.EoF Then
                ' With dossiers found, the popup label is plural and gets one string entry per
                ' dossier code, in query order.
                Pmenu = SBOTools.UI.Menus().Add(oForm.Menu(), "IXVINOR_GOTO_DOS" & "-" & oForm.UniqueID & "-", "Dossiers ...", BoMenuType.mt_POPUP, 0, True, False, "")

                Dim i As Integer = 0
                Dim pme As SAPbouiCOM.MenuItem
                While Not oRecordSet.EoF
                    ' Each entry's UID carries the dossier code after the form UID, and its
                    ' position i keeps the entries in the order of the rows.
                    pme = SBOTools.UI.Menus.Add(Pmenu.SubMenus, "IXVINOR_GDOS" & "-" & oForm.UniqueID & "-" & oRecordSet.Fields.Item(0).Value.ToString(), "Atteindre le dossier '" & oRecordSet.Fields.Item(0).Value.ToString() & "'", BoMenuType.mt_STRING, i, True, False, "")
                    pme.Image = AppPath & "petitLogoO.jpg"
                    i += 1
                    oRecordSet.MoveNext()
                End While
            Else
                ' With no matching dossier on the lines, the popup offers creation only.
                Pmenu = SBOTools.UI.Menus().Add(oForm.Menu, "IXVINOR_GOTO_DOS" & "-" & oForm.UniqueID & "-", "Dossier ...", BoMenuType.mt_POPUP, 0, True, False, "")
                ' The creation UID ends with the DocEntry read from the form's data source at row
                ' 0, not with the docEntry argument used in the query.
                Pmenu = SBOTools.UI.Menus.Add(Pmenu.SubMenus, "IXVINOR_CREADOS" & "-" & oForm.UniqueID & "-" & FT.GetValue("DocEntry", 0), "Création d'un dossier ...", BoMenuType.mt_STRING, 0, True, False, "")
                Pmenu.Image = AppPath & "petitLogoO.jpg"
            End If

            'Maj ligne 28/06/2012
            '---- si le document d'origine est une commande , proposer une création des activites pour debloquer tous les documents rattachés
            Select Case oForm.TypeEx
                ' Only sales orders get the activities popup; it sits beside the dossier popup
                ' under a separate ID so it can be removed and enabled on its own.
                Case "139" 'Sales Order
                    Dim ordVenteRs As SAPbobsCOM.Recordset
                    Dim nbr As Integer
                    Dim sqlordVente As String

                    ordVenteRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    ' Counts distinct existing dossiers on the order lines, but only for lines
                    ' whose item is not an inventory item (InvntItem = 'N').
                    sqlordVente = "Select COUNT(DISTINCT T1.""U_IXVINOR_Dossier"") as ""nb"" from " & TabOrigine & "1" _
                                        & " T1 inner join ""@IXVINOR_DOSSIER"" T2 on T2.""Code""=T1.""U_IXVINOR_Dossier"" INNER JOIN OITM art ON art.""ItemCode"" = T1.""ItemCode"" AND art.""InvntItem"" = 'N' where T1.""DocEntry""='" & Replace(docEntry, "'", "''") & "'"
                    ordVenteRs.DoQuery(sqlordVente)
                    nbr = CInt(ordVenteRs.Fields.Item("nb").Value)
                    If nbr >= 0 Then
                        ' The popup and its single string entry share the same label; the entry's
                        ' UID ends with only the form UID.
                        Pmenu = SBOTools.UI.Menus().Add(oForm.Menu(), "IXVINOR_GOTO_ACA" & "-" & oForm.UniqueID & "-", "Création des activités", BoMenuType.mt_POPUP, 0, True, False, "")
                        Pmenu = SBOTools.UI.Menus.Add(Pmenu.SubMenus, "IXVINOR_GACADoc" & "-" & oForm.UniqueID & "-", "Création des activités", BoMenuType.mt_STRING, 0, True, False, "")
                        Pmenu.Image = AppPath & "petitLogoO.jpg"
                    End If
            End Select

        Catch ex As Exception
            ' Any failure, including an unknown data source name or a failed query, ends in a long
            ' status bar error that includes the stack trace, without rethrowing.
            SBOTools.SetStatusBarMessage("SD-One : InitMenuSaut : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    ''' <summary>
    ''' Called on right-click: it enables the custom popups before the menu shows and disables them
    ''' afterwards, for the same form types that InitMenuSaut handles.
    ''' </summary>
    Private Sub EnableMenuSaut(ByVal pevent As SAPbouiCOM.ContextMenuInfo)
        Try
            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pevent.FormUID)

            Select Case oForm.TypeEx

                Case "149", "139", "140", "180", "133", "179", "60091", "65308", "65300", "540000988", "142", "143", "182", "141", "181", "60092", "65309", "65301", "940", "721", "720"

                    ' Enabling happens only in the before-action phase, and only in OK or view
                    ' mode, which matches InitMenuSaut skipping add and find mode.
                    If pevent.BeforeAction Then
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_VIEW_MODE Then
                            SBOTools.UI.Menus.Enable(oForm.Menu, "IXVINOR_GOTO_DOS-" & oForm.UniqueID & "-", True, False)
                            SBOTools.UI.Menus.Enable(oForm.Menu, "IXVINOR_GOTO_ACA-" & oForm.UniqueID & "-", True, False)
                        Else
                            SBOTools.UI.Menus.Enable(oForm.Menu, "IXVINOR_GOTO_DOS-" & oForm.UniqueID & "-", False, False)
                            SBOTools.UI.Menus.Enable(oForm.Menu, "IXVINOR_GOTO_ACA-" & oForm.UniqueID & "-", False, False)
                        End If
                    Else
                        ' After the action, both popups are disabled again, so they never stay
                        ' active past one right-click.
                        SBOTools.UI.Menus.Enable(oForm.Menu, "IXVINOR_GOTO_DOS-" & oForm.UniqueID & "-", False, False)
                        SBOTools.UI.Menus.Enable(oForm.Menu, "IXVINOR_GOTO_ACA-" & oForm.UniqueID & "-", False, False)
                    End If

                ' Other form types are left alone, since they never received these menus.
                Case Else
                    Return
            End Select
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("SD-One : EnableMenuSaut(Form=" & pevent.FormUID & ", Item=" & pevent.ItemUID & ", EventType=" & pevent.EventType.ToString & ", BeforeAction=" & pevent.BeforeAction.ToString & ") : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub
#End Region

    'Vous permet de charger les forms
    Private Sub LoadCFL(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        ' The lookup table is read again from disk on each call, so changes to Forms.csv apply
        ' without a restart.
        Try
            Dim RS As IO.StreamReader
            Dim Ligne As String
            ' Forms.csv must sit in the application startup folder; if it is missing, the
            ' exception is logged and no search runs.
            RS = New IO.StreamReader(System.Windows.Forms.Application.StartupPath & "\Forms.csv")
            Ligne = RS.ReadLine()
            Do While Not Ligne Is Nothing
                ' Lines starting with "--" count as comments; the others are semicolon-separated
                ' as form type, item UID, column UID or "-1", and "Code" or another value.
                If Not Ligne.StartsWith("--") Then
                    ' A matching line with fewer than four fields throws an index error, which
                    ' ends the scan and is logged.
                    If Ligne.Split(";"c)(0) = SBOforms.Item(pFormUID).TypeEx Then
                        If Ligne.Split(";"c)(1) = pEvent.ItemUID Then
                            ' An exact column match passes True to the search, while the "-1"
                            ' wildcard below matches any column of that item and passes False.
                            If Ligne.Split(";"c)(2) = pEvent.ColUID Then
                                If Ligne.Split(";"c)(3) = "Code" Then
                                    frmRechercheArticle.RechercheCode(pFormUID, pEvent.ItemUID, pEvent.ColUID, pEvent.Row, True, pBubbleEvent)
                                Else
                                    frmRechercheArticle.RechercheName(pFormUID, pEvent.ItemUID, pEvent.ColUID, pEvent.Row, True, pBubbleEvent)
                                End If
                                ' The first matching line wins, so an exact-column line must come
                                ' before a "-1" line for the same item for it to take effect.
                                Exit Do
                            ElseIf Ligne.Split(";"c)(2) = "-1" Then
                                ' Any value other than "Code" in the fourth field, including an
                                ' empty one, falls through to the name search.
                                If Ligne.Split(";"c)(3) = "Code" Then
                                    frmRechercheArticle.RechercheCode(pFormUID, pEvent.ItemUID, pEvent.ColUID, pEvent.Row, False, pBubbleEvent)
                                Else
                                    frmRechercheArticle.RechercheName(pFormUID, pEvent.ItemUID, pEvent.ColUID, pEvent.Row, False, pBubbleEvent)
                                End If
                                Exit Do
                            End If
                        End If
                    End If
                End If
                ' ReadLine returns Nothing at end of file, which ends the loop when no line
                ' matches.
                Ligne = RS.ReadLine()
            Loop
            RS.Close()
        Catch ex As Exception
            ' Errors go to the log rather than the status bar, and pBubbleEvent keeps whatever
            ' value it had before the failure.
            LogError("LoadCFL", ex)
        End Try
    End Sub

End Module
