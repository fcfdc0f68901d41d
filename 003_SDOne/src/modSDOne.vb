' Holds the add-on's shared global state and routes the host client's application, menu and
' right-click events to its forms. The state includes the company and UI application objects, the
' forms collection, helper tools, document-type lists, SQL filters and field sizes. The menu and
' right-click handlers each run twice per action, once before and once after the host acts.
' Before-action passes can cancel the host's action through the ByRef bubble flag. After-action
' passes open the add-on's forms or run reinstall tasks, picked by menu UID prefix and by exact
' UID. Shutdown, server termination and company change all end in DoQuit, and an error in that
' handler ends the process.
Imports System.Xml
Imports IXVINOR_ZIP

Partial Module modSDOne
    Public Const AppName As String = "SD-One"

    Public SBOcomp As SAPbobsCOM.Company
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below attach to it; none of the handlers fire
    ''' until an application object is assigned here.
    ''' </summary>
    Public WithEvents SBOapp As SAPbouiCOM.Application
    ''' <summary>
    ''' Used below to look up forms by UID, including the UDF side form linked to the active form.
    ''' </summary>
    Public SBOforms As SAPbouiCOM.Forms
    Public ValOnGetFocus As String
    Public ValOnLostFocus As String
    Public LastFormLoaded As String

    ''' <summary>
    ''' Created together with the module; nothing in this file opens it.
    ''' </summary>
    Public ADOcnSBO As ADODB.Connection = New ADODB.ConnectionClass

    ''' <summary>
    ''' Created together with the module, because each event handler below uses it for the status
    ''' bar, the log or the active form.
    ''' </summary>
    Public SBOTools As IXVINOR_SBOClass.SBOTools = New IXVINOR_SBOClass.SBOTools

    Public SBOMenuStrings As IXVINOR_SBOClass.SBOTools.MenuStrings = Nothing
    Public SBOFormStrings As IXVINOR_SBOClass.SBOTools.FormStrings = Nothing

    Public Const OPTION_PJ_ACH As String = "ASS_PJ_ACH"

    Public Const StdReportVersion As String = "2_0_0_0"
    Public fSplash As IXVINOR_Waiter.clsWaiter
    Public Const H As Integer = 30

    Public AppPath As String
    ' Analyses (petites competences) autorisés dans l'utilisateur
    Public ListObjAccess As String = ""
    Public accesTache As Boolean = False
    Public RechercheActivated As Boolean = False
    Public SearchLevel As Integer
    Public DefaultManual As Boolean = False


    Public colSBOForms As New Collection()

    ' Objet Update_ZU_Tools
    Public UpdateZU_Tools As IXVINOR_SBOClass.clsExtensionBase = Nothing

    'Numéro et objet de la recherche formatée des dossiers
    ' Declaration de la maniere de stocker le formulaire opérationnel
    Public FormType_Recherche_Dossier As String = ""
    ' Flag pour savoir si on est deja en train de charger le formulaire
    Public Recherche_Dossier_Is_Loading As Boolean = False
    ' Requette sql du formulaire de recherche des dossiers pour l'affectation des lignes de commande
    Public Recherche_Dossier_ReqSql As String = Nothing

    Public ListOfSalesDocType As New Dictionary(Of String, String)
    Public ListOfPurchasesDocType As New Dictionary(Of String, String)
    Public ListOfStockDocType As New Dictionary(Of String, String)

    Public SQLFiltre_SalesDocs As String = ""
    Public SQLFiltre_PurDocs As String = ""
    Public SQLFiltre_StockDocs As String = ""

    Public SizeOfCodeTU As Integer = 8
    Public SizeOfCardCode As Integer = 8
    Public SizeOfProject As Integer = 8
    Public SizeOfAdresse As Integer = 8
    Public SizeOfContacts As Integer = 8

#Region "Logs et application errors"

    ''' <summary>
    ''' Reports an error on the status bar with the source in brackets. Any exception from the
    ''' report itself is swallowed, for example when SBOapp is still Nothing, so logging never
    ''' throws back into the caller.
    ''' </summary>
    Public Sub LogError(ByVal source As String, ByVal ex As Exception)
        Try
            SBOapp.SetStatusBarMessage("SD-One (" & source & ") : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Shows the message as an error for 20 units and then runs End, which stops the process at
    ''' once, so DoQuit and any caller cleanup are skipped.
    ''' </summary>
    Public Sub Fatal(ByVal pStr As String)
        SBOTools.StatusBarSetText("SD-One : ERREUR FATALE : " & pStr, 20, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End
    End Sub

#End Region

    ''' <summary>
    ''' Shutdown, server termination and company change all lead to DoQuit. A language change is
    ''' matched and deliberately does nothing. Any other event type falls through untouched.
    ''' </summary>
    Private Sub SBOapp_AppEvent(ByVal EventType As SAPbouiCOM.BoAppEventTypes) Handles SBOapp.AppEvent
        Try
            Select Case EventType
                Case SAPbouiCOM.BoAppEventTypes.aet_ShutDown
                    DoQuit()
                Case SAPbouiCOM.BoAppEventTypes.aet_ServerTerminition
                    DoQuit()
                Case SAPbouiCOM.BoAppEventTypes.aet_LanguageChanged
                Case SAPbouiCOM.BoAppEventTypes.aet_CompanyChanged
                    DoQuit()
            End Select
        Catch ex As Exception
            ' Any failure while handling an application event is treated as fatal: it is logged,
            ' shown in a blocking message box, and the process ends.
            Dim strError As String = "Une erreur s'est produite dans la gestion d'un évènement d'application." & vbCrLf & _
                "SD-One va se terminer." & vbCrLf & _
                "Exception : " & ex.Message & vbCrLf & _
                "Stacktrace : " & ex.StackTrace
            SBOTools.AddLog(strError, 0)
            MessageBox.Show(strError, "SD-One : Erreur critique", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try
    End Sub

    ''' <summary>
    ''' Printing gets the event first, and its exceptions are discarded so that a printing failure
    ''' cannot stop the dispatch below. Callees receive pbubbleEvent ByRef, so in the before-action
    ''' pass they can cancel the host's own menu action.
    ''' </summary>
    Private Sub SBOapp_MenuEvent(ByRef pEvent As SAPbouiCOM.MenuEvent, ByRef pbubbleEvent As Boolean) Handles SBOapp.MenuEvent
        Try
            Try
                ClsImpressions.MenuEvents(pEvent, pbubbleEvent)
            Catch ex As Exception

            End Try
            If pEvent.BeforeAction Then

                ' System menu UIDs are forwarded to the folder form, and for 1293 to the quick
                ' time-entry form as well, in that order.
                Select Case pEvent.MenuUID
                    Case "1282", "1281"
                        frmDossier.Shared_MenuEvent(pEvent, pbubbleEvent)
                    Case "1293"
                        FrmSaisieTempsRapide.menuEvent(pEvent, pbubbleEvent)
                        frmDossier.Shared_MenuEvent(pEvent, pbubbleEvent)
                End Select


                ' Redirects to another menu by removing "UDT": "UDT1234" activates "1234". Replace
                ' removes every "UDT" in the UID, not only the leading one.
                If pEvent.MenuUID.StartsWith("UDT") Then
                    SBOapp.ActivateMenuItem(pEvent.MenuUID.Replace("UDT", ""))
                    Exit Sub
                End If
            Else

                ' The prefix checks in the after-action pass are separate Ifs, not an Else chain,
                ' so every matching prefix fires and the exact-UID Select below still runs
                ' afterwards.
                If pEvent.MenuUID.StartsWith("IXVINOR_TB") Or pEvent.MenuUID.StartsWith("IXVINOR_DetAct") Then
                    frmDossier.Shared_MenuEvent(pEvent, pbubbleEvent)
                End If

                If pEvent.MenuUID.StartsWith("IXVINOR_GDOS") Then
                    ' The menu UID is built as "IXVINOR_GDOS-<form UID>-<folder>", and only the
                    ' active form's prefix is stripped. A menu built for form "F_12" with folder
                    ' "D0042" gives "D0042" only while "F_12" is the active form.
                    frmDossier.Load(pEvent.MenuUID.Replace("IXVINOR_GDOS-" & SBOTools.SboActiveForm.UniqueID & "-", ""), False, Nothing, Nothing)
                End If
                If pEvent.MenuUID.StartsWith("IXVINOR_CREADOS") Then
                    ' Same UID scheme as above, with "IXVINOR_CREADOS-" as the prefix. The folder
                    ' type is read from the U_IXVINOR_TypeDossier field of the active form's UDF
                    ' form.
                    frmDossier.Load(Nothing, True, pEvent.MenuUID.Replace("IXVINOR_CREADOS-" & SBOTools.SboActiveForm.UniqueID & "-", ""), SBOforms.Item(SBOTools.SboActiveForm.UDFFormUID).Items.Item("U_IXVINOR_TypeDossier").Specific.Value)
                End If

                ' Both the remove and add prefixes go to the activities assistant, which reads the
                ' full UID itself.
                If pEvent.MenuUID.StartsWith("IXVINOR_Sup") Or pEvent.MenuUID.StartsWith("IXVINOR_Add") Then
                    frmAssistantActivites.menuEvent(pEvent)
                End If
                ' The folder comes from the U_IXVINOR_Dossier field of the UDF side form, and the
                ' document number comes from item "8" of the active form. The assistant is opened
                ' in "cmd" mode with both values.
                If pEvent.MenuUID.StartsWith("IXVINOR_GACADoc") Then
                    Dim folder As String = SBOforms.Item(SBOTools.SboActiveForm.UDFFormUID).Items.Item("U_IXVINOR_Dossier").Specific.Value
                    Dim numDoc = SBOTools.SboActiveForm.Items.Item("8").Specific.Value.ToString
                    frmAssistantActivites.Load("cmd", folder, numDoc)
                End If
                Select Case pEvent.MenuUID
                    Case "IXVINOR_SD1-SQL-Install"
                        ' Option 1 is "Oui", so the reinstall runs only when the user explicitly
                        ' picks it; "Non" or closing the box does nothing.
                        Dim resp As Integer = SBOapp.MessageBox("Confirmez-vous la ré-installation des procédures et fonctions SQL ? ", 1, "Oui", "Non", "")
                        If resp = 1 Then
                            SQLInstall(True)
                            SBOTools.SetStatusBarMessage("SD-One : Procédures SQL ré-installées", 5, False)
                        End If
                    Case "IXVINOR_SD1-FMS-Install"
                        ' Same confirmation pattern as above; the message warns that customised
                        ' formatted searches will be overwritten.
                        Dim resp As Integer = SBOapp.MessageBox("Confirmez-vous la ré-installation des recherches formatées ? " & vbCrLf & "Les éventuelles personalisations seront perdues", 1, "Oui", "Non", "")
                        If resp = 1 Then
                            CheckInstallFMS(True)
                            SBOTools.SetStatusBarMessage("SD-One : recherches formatéées ré-installées", 5, False)
                        End If

                    Case "IXVINOR_SD-One_Dossiers"
                        frmDossier.Load(Nothing, False, Nothing, Nothing)
                    Case "IXVINOR_SD-One_AssCom"
                        frmAssistantValidationCommande.Load()
                    ' These UIDs go to the quick time-entry form and then to the folder form, the
                    ' same pairing that 1293 gets in the before-action pass.
                    Case "1292", "1291", "1289", "1288", "1290"
                        FrmSaisieTempsRapide.menuEvent(pEvent, pbubbleEvent)
                        frmDossier.Shared_MenuEvent(pEvent, pbubbleEvent)
                    Case "IXVINOR_SD-One_SaisieTmp"
                        FrmSaisieTempsRapide.Load()
                    Case "IXVINOR_SD-One_FacAchPJ", "IXVINOR_SD-One_FacAchPJ1"
                        frmAssistantFactAchPJ.Load()
                    Case "IXVINOR_ListesTaches"
                        FrmTaches.Load()
                    Case "IXVINOR_Activity"
                        frmDossier.Shared_MenuEvent(pEvent, pbubbleEvent)
                    Case "IXVINOR_LiensTaches"
                        FrmLiensTaches.Load()
                    Case "IXVINOR_Numerotation"
                        frmParamNumerotation.Load()
                    Case "IXVINOR_ParamGen"
                        frmParamGeneraux.Load()
                    Case "IXVINOR_OptSaisie"
                        frmOptionSaisieRapide.Load()
                    Case "IXVINOR_MAJLines"
                        frmUpdateLinesDoc.Load()
                    Case "IXVINOR_DefZUDossier"
                        frmDossierZU.Load()
                    Case "IXVINOR_AssCreaActivite"
                        ' Opened from the menu with an empty folder and document, unlike the "cmd"
                        ' opening, which takes both from the active document.
                        frmAssistantActivites.Load("menu", "", "")
                    Case "IXVINOR_AssFacturation"
                        frmAssistantFacturation.load("menu")
                    Case "IXVINOR_ChangAffActDoc"
                        frmChangAffectationActivite.load()
                    Case "IXVINOR_GACADoc"
                        Dim folder As String = SBOforms.Item(SBOTools.SboActiveForm.UDFFormUID).Items.Item("U_IXVINOR_Dossier").Specific.Value
                        Dim numDoc = SBOTools.SboActiveForm.Items.Item("8").Specific.Value.ToString
                        frmAssistantActivites.Load("cmd", folder, numDoc)

                End Select

            End If
        Catch ex As Exception
            ' Errors are only reported on the status bar; the catch leaves pbubbleEvent as it was,
            ' so the host action is not cancelled by the failure.
            SBOTools.SetStatusBarMessage("SD-One : MenuEvent : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 5, True)
        End Try
    End Sub
    ''' <summary>
    ''' Before the context menu opens, toolbar entries on folder forms are enabled only in OK,
    ''' update or view mode, so any other form mode disables them. The event is then forwarded to
    ''' the form handlers whose UID prefix matches.
    ''' </summary>
    Private Sub SBOapp_RightClickEvent(ByRef pevent As SAPbouiCOM.ContextMenuInfo, ByRef pBubbleEvent As Boolean) Handles SBOapp.RightClickEvent
        Dim oform As SAPbouiCOM.Form
        Dim oMenus As SAPbouiCOM.Menus
        Dim i As Integer

        Try
            If pevent.BeforeAction Then
                If pevent.FormUID.StartsWith("IXVINOR_Dos") Then
                    oform = SBOforms.Item(pevent.FormUID)
                    oMenus = oform.Menu
                    ' Walks the form's menus by zero-based index and touches only those whose UID
                    ' has the toolbar prefix.
                    For i = 0 To oMenus.Count - 1
                        If oMenus.Item(i).UID.StartsWith("IXVINOR_TB") Then
                            CType(oMenus.Item(i), SAPbouiCOM.MenuItem).Enabled = (oform.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE OrElse oform.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE OrElse oform.Mode = SAPbouiCOM.BoFormMode.fm_VIEW_MODE)
                        End If
                    Next
                    oMenus = Nothing
                    ' Called after the enable pass, so the folder form sees menus already set for
                    ' the current mode.
                    frmDossier.Shared_BeforeItemEvent(pevent.FormUID, pevent, pBubbleEvent)

                End If

                If pevent.FormUID.StartsWith("IXVINOR_Tmp") Then
                    FrmSaisieTempsRapide.beforeItemEvent(pevent.FormUID, pevent, pBubbleEvent)
                End If
                If pevent.FormUID.StartsWith("IXVINOR_AA") Then
                    frmAssistantActivites.beforeRightClickEvent(pevent, pBubbleEvent)
                End If
                ' Runs for every form, including the host's own forms, in both the before-action
                ' and after-action passes.
                EnableMenuSaut(pevent)

            Else
                EnableMenuSaut(pevent)

                ' After the menu closes, only the activities assistant takes part; the other forms
                ' handle right-clicks only before the action.
                If pevent.FormUID.StartsWith("IXVINOR_AA") Then
                    frmAssistantActivites.rightClickEvent(pevent, pBubbleEvent)
                End If

            End If
        Catch ex As Exception
            ' The status message includes the form, item, event type and phase, so the failing
            ' right-click can be identified; it stays up for 20 units.
            SBOTools.SetStatusBarMessage("SD-One : SBOapp_RightClickEvent(Form=" & pevent.FormUID & ", Item=" & pevent.ItemUID & ", EventType=" & pevent.EventType.ToString & ", BeforeAction=" & pevent.BeforeAction.ToString & ") : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 20, True)
        End Try
    End Sub

End Module
