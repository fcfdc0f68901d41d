' Routes each item event raised by the application to the add-on's form handlers, choosing the
' handler by the form type string. A selection helper and the licence form see the event first,
' then two shared dialogs, then a before-action or after-action branch picks a handler per form
' type. Before-action handlers can cancel the event by setting pBubbleEvent to False. The
' after-action branch also adds print buttons and records the last activated time form. A final
' block for form type 651 compares a field's value between gaining and losing focus, so
' ValOnGetFocus and ValOnLostFocus carry state across two separate events.
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices

Imports IXVINOR_SBOClass
Imports IXVINOR_Waiter
Imports IXVINOR_ClassLib

Partial Module modSDOne

	'Option de saisie rapide


	' Variables globales à FR_IXVINOR_Temps


	' ******************************************************************************
	'   Function   : SBOApp_ItemEvent(ByVal FormUID As String,ByVal pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) 
	'   Descriptif : Traitement des evenements
	' ******************************************************************************
	Private Sub SBOapp_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean) Handles SBOapp.ItemEvent

		' This call sits outside the Try block, so an exception from it is not reported by the
		' status bar handler at the end.
		IXVINOR_SBOClass.frmSelect.ItemEvents(pFormUID, pEvent, pBubbleEvent)

		Try

			If (pEvent.FormTypeEx = "IXVINOR_Licence") Then

				Call IXVINOR_SBOClass.LicenseLib.FrmLicense_ItemEvent(pFormUID, pEvent, pBubbleEvent)

			End If

			' Exceptions from these two shared dialogs are swallowed so that the per-form routing
			' below still runs for the same event.
			Try
				frmAskForParams.ItemEvent(pFormUID, pEvent, pBubbleEvent)
				frmSelectImpression.ItemEvent(pFormUID, pEvent, pBubbleEvent)

			Catch ex As Exception

			End Try

			' The before-action pass arrives before the application performs the action, so a
			' handler that sets pBubbleEvent to False stops it. The Else branch handles the
			' after-action pass.
			If pEvent.BeforeAction = True Then

				' Tab forms are matched by prefix, so every form type beginning with IXVINOR_Tab
				' reaches frmMoreTab as well as the Select Case below.
				If pEvent.FormTypeEx.StartsWith("IXVINOR_Tab") Then
					frmMoreTab.beforeItemEvent(pFormUID, pEvent, pBubbleEvent)
				End If
				Select Case pEvent.FormTypeEx

					'*************************************************
					Case "IXVINOR_Dossier"

						frmDossier.Shared_BeforeItemEvent(pFormUID, pEvent, pBubbleEvent)
					Case "IXVINOR_TempsRapide"
						FrmSaisieTempsRapide.beforeItemEvent(pFormUID, pEvent, pBubbleEvent)
					Case "IXVINOR_Slctio"

						If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED Then

							Dim obj As String
							' The grid is fetched by the fixed item ID ZeGrid, and the clicked
							' row's ObjType value becomes the object type of the link column named
							' ">".
							Dim oGrid10000003 As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific

							' The link type is set only when this value does not start with "-";
							' otherwise the link does not open.
							obj = Objets.StrOnlyNums(CStr(oGrid10000003.DataTable.GetValue("ObjType", pEvent.Row)), False, False, False)
							If obj.StartsWith("-") = False Then
								CType(oGrid10000003.Columns.Item(">"), SAPbouiCOM.EditTextColumn).LinkedObjectType = obj
							Else
								pBubbleEvent = False
							End If

						End If

					Case "IXVINOR_AsValCom"

						frmAssistantValidationCommande.beforeItemEvent(pFormUID, pEvent, pBubbleEvent)

					Case "IXVINOR_ACA"

						frmAssistantActivites.beforeItemEvent(pFormUID, pEvent, pBubbleEvent)
					Case "IXVINOR_AF"

						frmAssistantFacturation.beforeItemEvent(pFormUID, pEvent, pBubbleEvent)

					Case "IXVINOR_CAAD"

						frmChangAffectationActivite.beforeItemEvent(pFormUID, pEvent, pBubbleEvent)
					Case "IXVINOR_SD1_AssAchPJ"
						frmAssistantFactAchPJ.beforeItemEvent(pFormUID, pEvent, pBubbleEvent)
				End Select


				' Settings are saved on the before-action close, while the form still exists, for
				' every form type, including standard ones.
				If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE Then

					IXVINOR_SBOClass.SBOTools.FormSaveSettings(AppName, pFormUID, True, False, "")

				End If



				Select Case pEvent.FormTypeEx

					' For these standard form types, a choose-from-list can be replaced by the
					' custom article search, and pressing the main button runs a folder check.
					Case "149", "139", "140", "180", "65308", "65300", "133", "179", "142", "143", "182", "65309", "65301", "141", "181", "60090", "60091", "60092"

						If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST Then
							' When RechercheActivated is False, the standard choose-from-list runs
							' unchanged.
							If RechercheActivated = True Then
								Dim oCFLEvento As SAPbouiCOM.ChooseFromListEvent
								oCFLEvento = pEvent

								Select Case oCFLEvento.ChooseFromListUID

									' CFL UID 6 searches by code and 7 by name; any other CFL UID
									' on these forms passes through untouched.
									Case "6" 'Code Article
										Call frmRechercheArticle.RechercheCode(pFormUID, pEvent.ItemUID, pEvent.ColUID, pEvent.Row, True, pBubbleEvent)


									Case "7" 'Name Article
										Call frmRechercheArticle.RechercheName(pFormUID, pEvent.ItemUID, pEvent.ColUID, pEvent.Row, True, pBubbleEvent)

								End Select
							End If

						End If


						' Item 1 is the form's main button; the check runs only when pressing it
						' would add or update the document, not in find or OK mode.
						If pEvent.ItemUID = "1" _
						   AndAlso pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED _
						   AndAlso (SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE _
						   OrElse SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE) Then

							' DocType comes from the first DB data source at row 0. A value of "S"
							' passes "39"; any other value, blank included, passes "38".
							If SBOforms.Item(pFormUID).DataSources.DBDataSources.Item(0).GetValue("DocType", 0).Trim = "S" Then
								Call frmDossier.checkDossierVentes(pFormUID, pBubbleEvent, "39")
							Else
								Call frmDossier.checkDossierVentes(pFormUID, pBubbleEvent, "38")
							End If

						End If

					Case "720", "721" ' Demande de Prix
						If pEvent.ItemUID = "1" _
						   AndAlso pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED _
						   AndAlso (SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE _
						   OrElse SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE) Then
							Call frmDossier.checkDossierVentes(pFormUID, pBubbleEvent, "13")
						End If


					Case "940" ' Commande ACHATS
						If pEvent.ItemUID = "1" _
						   AndAlso pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED _
						   AndAlso (SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE _
						   OrElse SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE) Then

							Call frmDossier.checkDossierVentes(pFormUID, pBubbleEvent, "23")
						End If

					Case "150" ' Article

						' On the article form, pressing button 1 in find mode runs the custom
						' search instead, unless frmRechercheArticle.inUpdate is set or the search
						' option is off.
						If SBOforms.Item(pEvent.FormUID).Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE AndAlso _
						   pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pEvent.ItemUID = "1" AndAlso _
						   Not frmRechercheArticle.inUpdate AndAlso RechercheActivated Then

							' Recherche d'un article par critère de sélection depuis le formulaire article
							Call frmRechercheArticle.RechercheArticle(pFormUID)
							' Cancelling keeps the standard find from running after the custom
							' search.
							pBubbleEvent = False
						End If

					Case Else
						' Every other form type gets the generic choose-from-list handling when
						' the search option is on.
						If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST AndAlso RechercheActivated Then
							LoadCFL(pFormUID, pEvent, pBubbleEvent)
						End If

				End Select

			Else

				' After-action tab events go to a separate frmMoreTab method that takes no
				' pBubbleEvent, since the action has already happened.
				If pEvent.FormTypeEx.StartsWith("IXVINOR_Tab") Then
					Call frmMoreTab.itemEvent(pFormUID, pEvent)
				End If

				Select Case pEvent.FormTypeEx

					Case "0" ' Message
						' While SavingBP is set, each message form is answered on load by clicking
						' the item at index 1.
						If frmAssistantValidationCommande.SavingBP = True AndAlso pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_LOAD Then

							SBOapp.Forms.Item(pEvent.FormUID).Items.Item(1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)

						End If
					Case "134" ' Créer un client
						' While OpeningBP is set, this form is hidden as soon as it loads;
						' VisibleEx is also cleared when SBOcomp.Version is at least 900000.
						If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_LOAD AndAlso frmAssistantValidationCommande.OpeningBP = True Then
							SBOapp.Forms.Item(pEvent.FormUID).Visible = False

							'Masquer la fenêtre
							If SBOcomp.Version >= 900000 Then
								SBOapp.Forms.Item(pEvent.FormUID).VisibleEx = False
							End If

						End If
					Case FormType_Recherche_Dossier

						' During a folder search load, the query form's SQL text is read from
						' OUQR.QString at row 0 into Recherche_Dossier_ReqSql, and the form is
						' closed right after.
						If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_LOAD AndAlso Recherche_Dossier_Is_Loading Then

							Dim oSfrmRequete As SAPbouiCOM.Form = SBOapp.Forms.Item(pFormUID)

							Recherche_Dossier_ReqSql = oSfrmRequete.DataSources.DBDataSources.Item("OUQR").GetValue("QString", 0)

							oSfrmRequete.Close()

						End If

					Case "IXVINOR_SD1_AssAchPJ"
						frmAssistantFactAchPJ.itemEvent(pFormUID, pEvent)


					Case "IXVINOR_Dossier"

						frmDossier.Shared_ItemEvent(pFormUID, pEvent)
					Case "IXVINOR_Taches"

						FrmTaches.itemEvent(pFormUID, pEvent)

					Case "IXVINOR_LnkTaches"

						FrmLiensTaches.itemEvent(pFormUID, pEvent)

					Case "IXVINOR_TempsRapide"

						FrmSaisieTempsRapide.itemEvent(pFormUID, pEvent)

					Case "IXVINOR_AsValCom"

						frmAssistantValidationCommande.itemEvent(pFormUID, pEvent)

					Case "IXVINOR_ACA"
						frmAssistantActivites.itemEvent(pFormUID, pEvent)


					Case "IXVINOR_AF"

						frmAssistantFacturation.itemEvent(pFormUID, pEvent)


					Case "IXVINOR_CTD"

						frmCreationTacheDossier.itemEvent(pFormUID, pEvent)


					Case "149" ' Devis

						' AddButton runs on every load and every resize of this form, not just
						' once.
						If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_LOAD OrElse pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_RESIZE Then
							Call frmAssistantValidationCommande.AddButton(pFormUID)
						End If

						If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pEvent.ItemUID = "IXVINOR_Dos" Then
							Call frmAssistantValidationCommande.LoadAssistantDepuisDevis(pFormUID)
						End If


					Case "142" ' Commande Achats

						' As with the quotation form, the button is added on load and on each
						' resize.
						If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_LOAD OrElse pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_RESIZE Then
							Call frmCommandeAchat.AddButton(pFormUID)
						End If

						If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pEvent.ItemUID = "IXVINOR_Act" Then
							Call frmCommandeAchat.CreateActivity(pFormUID)
						End If


					Case "IXVINOR_PNumDos"

						frmParamNumerotation.itemEvent(pFormUID, pEvent)

					Case "IXVINOR_Param"

						frmParamGeneraux.itemEvent(pFormUID, pEvent)

					Case "IXVINOR_OptSaisie"

						frmOptionSaisieRapide.itemEvent(pFormUID, pEvent)


					Case "IXVINOR_DossierZU"

						frmDossierZU.itemEvent(pFormUID, pEvent)


					Case "IXVINOR_UpdLineDoc"
						frmUpdateLinesDoc.ItemEvent(pFormUID, pEvent)

					Case "IXVINOR_TL"

						frmTexteLibre.itemEvent(pFormUID, pEvent)

					Case "IXVINOR_CBL"
						frmCbLigne.itemEvent(pFormUID, pEvent)


					Case "IXVINOR_CAAD"

						frmChangAffectationActivite.itemEvent(pFormUID, pEvent)


				End Select

				' Print buttons are offered on every form type. Failures are swallowed so that a
				' form without room for them does not produce an error message.
				Try
					If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_LOAD OrElse pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_RESIZE Then
						ClsImpressions.addButtonForPrint(pFormUID)
					End If
					If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
						ClsImpressions.ItemPressed(pFormUID, pEvent.ItemUID)
					End If
				Catch ex As Exception

				End Try

				' LastFormLoaded keeps the UID of the most recently activated form of either type,
				' and it is set only on the after-action pass.
				If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_ACTIVATE AndAlso (pEvent.FormTypeEx = "651" Or pEvent.FormTypeEx = "IXVINOR_TempsRapide") Then
					LastFormLoaded = pFormUID

				End If

			End If

			' This block sits outside the before/after split, so it sees both passes of each
			' event.
			Select Case pEvent.FormTypeEx

				Case "651" ' Gestion des temps

					Select Case pEvent.EventType

						Case SAPbouiCOM.BoEventTypes.et_GOT_FOCUS
							' Only these five fields are watched. If the item cannot be read as an
							' EditText, an empty string is stored.
							If pEvent.ItemUID = "23" OrElse pEvent.ItemUID = "125" OrElse pEvent.ItemUID = "79" _
							   OrElse pEvent.ItemUID = "78" OrElse pEvent.ItemUID = "16" Then

								Try
									ValOnGetFocus = CType(SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific, SAPbouiCOM.EditText).Value
								Catch ex As Exception
									ValOnGetFocus = ""
								End Try

							End If
						Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
							If pEvent.ItemUID = "23" OrElse pEvent.ItemUID = "125" OrElse pEvent.ItemUID = "79" _
							   OrElse pEvent.ItemUID = "78" OrElse pEvent.ItemUID = "16" Then


								' An empty string is stored on a read failure here as well, so if
								' both reads fail the values match and nothing is updated.
								Try
									ValOnLostFocus = CType(SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific, SAPbouiCOM.EditText).Value
								Catch ex As Exception
									ValOnLostFocus = ""
								End Try

								' Example: a field holding 1.5 on focus and 2 on leave differs, so
								' the duration is recalculated; tabbing through without a change
								' triggers nothing.
								If ValOnGetFocus <> ValOnLostFocus Then
									UpdateDurationOnActivity(pFormUID)
								End If

							End If

					End Select

			End Select

		Catch ex As Exception
			' Any error in the routing ends up here with the form, item, event type and pass in
			' the message, and the event is not cancelled.
			IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("SD-One : ItemEvent(FormType=" & pEvent.FormType.ToString & ", Form=" & pEvent.FormUID & ", Item=" & pEvent.ItemUID & ", EventType=" & pEvent.EventType.ToString & ", BeforeAction=" & pEvent.BeforeAction.ToString & ") : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
		End Try
	End Sub



End Module
