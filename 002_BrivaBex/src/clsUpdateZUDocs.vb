Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_ClassLib.Objets
''' <summary>
''' Adds a "Mise à jour de zone utilisateur" context-menu entry to supported document forms and
''' opens a grid editor for the configured user fields on the document lines. Edited values are
''' written straight into the line table with SQL UPDATE statements. Changes can optionally be
''' pushed to linked target and base documents, all inside one transaction that per-field check
''' queries can roll back. The event handlers depend on New having filled the shared handles.
''' </summary>
Public Class clsUpdateZUDocs
    Inherits IXVINOR_SBOClass.clsExtensionBase
    ''' <summary>
    ''' LastErrorCode, LastErrorDesc and LasrErrorSource are filled only by CheckInstall and
    ''' LoadFilter when they return False. The source holds either a step label such as "Création
    ''' champ ZUNAME" or the exception source, and -1 marks an exception rather than a DI return
    ''' code.
    ''' </summary>
    Public LastErrorCode As Integer = 0
    Public LastErrorDesc As String = ""
    Public LasrErrorSource As String = ""
    ''' <summary>
    ''' These handles are Shared, so every instance overwrites them with the same references from
    ''' SBOTools in New. The handlers and SaveDatas use them without further checks.
    ''' </summary>
    Private Shared sboapp As SAPbouiCOM.Application
    Private Shared sboforms As SAPbouiCOM.Forms
    Private Shared sbocomp As SAPbobsCOM.Company
    ' Sous Menu 
    Private Shared IXVINOR_UpdateZU As Integer = 0
    ' Definit les tables trouvées 
    Shared ColTableVente As New Hashtable
    Shared ColTableAchat As New Hashtable

    ''' <summary>
    ''' Copies the application, forms and company handles from SBOTools, so SBOTools must be
    ''' connected before this class is created.
    ''' </summary>
    Public Sub New()
        sboapp = IXVINOR_SBOClass.SBOTools.SBOapp
        sboforms = IXVINOR_SBOClass.SBOTools.SBOforms
        sbocomp = IXVINOR_SBOClass.SBOTools.SBOcomp
    End Sub

    ''' <summary>
    ''' Creates the configuration user table and its three fields, each only if it is missing, so
    ''' running it again creates nothing. Modif is set True only when something was actually
    ''' created; otherwise the caller's value is kept. The first failing Add returns False with the
    ''' error fields set and skips later steps. A later run resumes from that point because existing
    ''' parts are skipped.
    ''' </summary>
    Public Function CheckInstall(ByRef Modif As Boolean) As Boolean
        Try
            Dim lRetCode As Integer
            Dim oUserFieldMD As SAPbobsCOM.UserFieldsMD
            If Not UDTExists("IXVINOR_MAJ_ZUForm") Then
                Dim oUserTableMD As SAPbobsCOM.UserTablesMD = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
                oUserTableMD.TableName = "IXVINOR_MAJ_ZUForm"
                oUserTableMD.TableDescription = "Zones modifiable (Ligne Doc)"
                ' bott_NoObject creates a plain user table not bound to a user-defined object, so
                ' its rows are edited directly as table records.
                oUserTableMD.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
                lRetCode = oUserTableMD.Add()
                If lRetCode <> 0 Then
                    Me.LastErrorCode = lRetCode
                    Me.LastErrorDesc = sbocomp.GetLastErrorDescription
                    Me.LasrErrorSource = "Création Table IXVINOR_MAJ_ZUForm"
                    ' The metadata object is released on both the failure and success paths, so
                    ' none is left alive when the next GetBusinessObject call is made.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserTableMD)
                    CheckInstall = False
                    Exit Function
                End If
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserTableMD)
                Modif = True
            End If

            If Not UDFExists("IXVINOR_MAJ_ZUForm", "FormType") Then
                oUserFieldMD = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldMD.TableName = "IXVINOR_MAJ_ZUForm"
                oUserFieldMD.Name = "FormType"
                oUserFieldMD.Description = "Type formulaire"
                oUserFieldMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUserFieldMD.Size = 20
                ' The valid values are the document form types the editor supports, and LoadDatas
                ' must have a case for each of them. DefineRightClickFilter reads this list back
                ' to build the right-click filter. Values added here later will not reach
                ' installations where the field already exists, because the existence check skips
                ' the whole block.
                oUserFieldMD.ValidValues.Value = "149"
                oUserFieldMD.ValidValues.Description = "Devis client"
                oUserFieldMD.ValidValues.Add()
                oUserFieldMD.ValidValues.Value = "139"
                oUserFieldMD.ValidValues.Description = "Commande client"
                oUserFieldMD.ValidValues.Add()
                oUserFieldMD.ValidValues.Value = "140"
                oUserFieldMD.ValidValues.Description = "BL client"
                oUserFieldMD.ValidValues.Add()
                oUserFieldMD.ValidValues.Value = "180"
                oUserFieldMD.ValidValues.Description = "Retour client"
                oUserFieldMD.ValidValues.Add()
                oUserFieldMD.ValidValues.Value = "133"
                oUserFieldMD.ValidValues.Description = "Facture client"
                oUserFieldMD.ValidValues.Add()
                oUserFieldMD.ValidValues.Value = "179"
                oUserFieldMD.ValidValues.Description = "Avoir client"
                oUserFieldMD.ValidValues.Add()
                oUserFieldMD.ValidValues.Value = "60091"
                oUserFieldMD.ValidValues.Description = "Facture de prépaiement client"
                oUserFieldMD.ValidValues.Add()
                oUserFieldMD.ValidValues.Value = "65308"
                oUserFieldMD.ValidValues.Description = "Demande d'acompte client"
                oUserFieldMD.ValidValues.Add()
                oUserFieldMD.ValidValues.Value = "65300"
                oUserFieldMD.ValidValues.Description = "Facture d'acompte client"
                oUserFieldMD.ValidValues.Add()
                oUserFieldMD.ValidValues.Value = "540000988"
                oUserFieldMD.ValidValues.Description = "Appel d'offre"
                oUserFieldMD.ValidValues.Add()
                oUserFieldMD.ValidValues.Value = "142"
                oUserFieldMD.ValidValues.Description = "Commande fournisseur"
                oUserFieldMD.ValidValues.Add()
                oUserFieldMD.ValidValues.Value = "143"
                oUserFieldMD.ValidValues.Description = "BL fournisseur"
                oUserFieldMD.ValidValues.Add()
                oUserFieldMD.ValidValues.Value = "182"
                oUserFieldMD.ValidValues.Description = "Retour fournisseur"
                oUserFieldMD.ValidValues.Add()
                oUserFieldMD.ValidValues.Value = "141"
                oUserFieldMD.ValidValues.Description = "Facture fournisseur"
                oUserFieldMD.ValidValues.Add()
                oUserFieldMD.ValidValues.Value = "181"
                oUserFieldMD.ValidValues.Description = "Avoir fournisseur"
                oUserFieldMD.ValidValues.Add()
                oUserFieldMD.ValidValues.Value = "60092"
                oUserFieldMD.ValidValues.Description = "Facture de prépaiement four."
                oUserFieldMD.ValidValues.Add()
                oUserFieldMD.ValidValues.Value = "65309"
                oUserFieldMD.ValidValues.Description = "Demande d'acompte fournisseur"
                oUserFieldMD.ValidValues.Add()
                oUserFieldMD.ValidValues.Value = "65301"
                oUserFieldMD.ValidValues.Description = "Facture d'acompte fournisseur"
                oUserFieldMD.ValidValues.Add()
                oUserFieldMD.ValidValues.Value = "940"
                oUserFieldMD.ValidValues.Description = "Transfert de stock"
                oUserFieldMD.ValidValues.Add()
                oUserFieldMD.ValidValues.Value = "721"
                oUserFieldMD.ValidValues.Description = "Entrée de Stock"
                oUserFieldMD.ValidValues.Add()
                ' Each ValidValues.Add() opens a new entry for the next pair, so the final pair
                ' ("720") is committed by the field's own Add without a trailing
                ' ValidValues.Add().
                oUserFieldMD.ValidValues.Value = "720"
                oUserFieldMD.ValidValues.Description = "Sortie de Stock"
                lRetCode = oUserFieldMD.Add()
                If lRetCode <> 0 Then
                    Me.LastErrorCode = lRetCode
                    Me.LastErrorDesc = sbocomp.GetLastErrorDescription
                    Me.LasrErrorSource = "Création champ FormType"
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldMD)
                    CheckInstall = False
                    Exit Function
                End If
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldMD)
                Modif = True
            End If

            ' ZUNAME holds a field alias without its "U_" prefix. It is compared with LIKE against
            ' CUFD.AliasID elsewhere, so a pattern such as "Comm%" enables every INV1 user field
            ' whose alias starts with "Comm".
            If Not UDFExists("IXVINOR_MAJ_ZUForm", "ZUNAME") Then
                oUserFieldMD = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldMD.TableName = "IXVINOR_MAJ_ZUForm"
                oUserFieldMD.Name = "ZUNAME"
                oUserFieldMD.Description = "Nom de la ZU"
                oUserFieldMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUserFieldMD.Size = 20
                lRetCode = oUserFieldMD.Add()
                If lRetCode <> 0 Then
                    Me.LastErrorCode = lRetCode
                    Me.LastErrorDesc = sbocomp.GetLastErrorDescription
                    Me.LasrErrorSource = "Création champ ZUNAME"
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldMD)
                    CheckInstall = False
                    Exit Function
                End If
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldMD)
                Modif = True
            End If

            ' SQL_CHECK is an optional memo query that SaveDatas runs for each grid row after the
            ' updates. $[DocEntry], $[LineNum] and $[User] are substituted before it runs. Any
            ' returned row rolls back the whole save and its first column is shown to the user.
            If Not UDFExists("IXVINOR_MAJ_ZUForm", "SQL_CHECK") Then
                oUserFieldMD = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldMD.TableName = "IXVINOR_MAJ_ZUForm"
                oUserFieldMD.Name = "SQL_CHECK"
                oUserFieldMD.Description = "Requête SQL de controle"
                oUserFieldMD.Type = SAPbobsCOM.BoFieldTypes.db_Memo
                lRetCode = oUserFieldMD.Add()
                If lRetCode <> 0 Then
                    Me.LastErrorCode = lRetCode
                    Me.LastErrorDesc = sbocomp.GetLastErrorDescription
                    Me.LasrErrorSource = "Création champ SQL_CHECK"
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldMD)
                    CheckInstall = False
                    Exit Function
                End If
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldMD)
                Modif = True
            End If
        Catch ex As Exception
            LastErrorCode = -1
            LastErrorDesc = ex.Message
            LasrErrorSource = ex.Source
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Merges this class's needs into the application's current event filters instead of building a
    ''' new set, so filters already registered by other code are kept when SetFilter applies the
    ''' whole collection. It returns False with the error fields set if anything throws.
    ''' </summary>
    Public Function LoadFilter() As Boolean
        Try
            Dim DefineRightClick As Boolean = False
            Dim DefineFormClose As Boolean = False
            Dim DefineItemPressed As Boolean = False
            Dim Filters As SAPbouiCOM.EventFilters = sboapp.GetFilter
            ' An existing filter for a given event type is reused and extended, so each event type
            ' appears only once in the collection.
            For Each filter As SAPbouiCOM.EventFilter In Filters
                Select Case filter.EventType
                    Case SAPbouiCOM.BoEventTypes.et_RIGHT_CLICK
                        DefineRightClickFilter(filter)
                        DefineRightClick = True
                    Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                        DefineItemPressedFilter(filter)
                        DefineItemPressed = True
                    Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                        DefineFormCloseFilter(filter)
                        DefineFormClose = True
                End Select
            Next
            ' Event types that had no filter yet are added, and then filled the same way as
            ' existing ones.
            If Not DefineRightClick Then
                DefineRightClickFilter(Filters.Add(SAPbouiCOM.BoEventTypes.et_RIGHT_CLICK))
            End If
            If Not DefineItemPressed Then
                DefineItemPressedFilter(Filters.Add(SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED))
            End If
            If Not DefineFormClose Then
                DefineFormCloseFilter(Filters.Add(SAPbouiCOM.BoEventTypes.et_FORM_CLOSE))
            End If
            sboapp.SetFilter(Filters)

        Catch ex As Exception
            LastErrorCode = -1
            LastErrorDesc = ex.Message
            LasrErrorSource = ex.Source
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Défini les filtres rightclick de SAP
    ''' </summary>
    ''' <param name="filter"></param>
    ''' <remarks></remarks>
    Private Sub DefineRightClickFilter(ByRef filter As SAPbouiCOM.EventFilter)
        ' Collects the form types already in the filter so that only missing ones are added with
        ' AddEx.
        Dim ColFilters As Hashtable = New Hashtable
        For cpt As Integer = 0 To filter.Count - 1
            ColFilters.Add(filter.Item(cpt).StringValue, filter.Item(cpt).StringValue)
        Next

        Dim oSBOBOB As SAPbobsCOM.SBObob = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
        ' GetFieldValidValues returns the valid values of U_FormType, value in column 0.
        ' Right-click events therefore arrive for every supported form, even forms with no
        ' configured field; SBOapp_RightClickEvent does the finer check.
        Dim oFixedValuesRS As SAPbobsCOM.Recordset = oSBOBOB.GetFieldValidValues("@IXVINOR_MAJ_ZUForm", "U_FormType")
        While Not oFixedValuesRS.EoF
            If Not ColFilters.Contains(oFixedValuesRS.Fields.Item(0).Value.ToString) Then
                filter.AddEx(oFixedValuesRS.Fields.Item(0).Value.ToString)
            End If
            oFixedValuesRS.MoveNext()
        End While
    End Sub
    ''' <summary>
    ''' Defini les filtres OnItemPressed
    ''' </summary>
    ''' <param name="filter"></param>
    ''' <remarks></remarks>
    Private Sub DefineItemPressedFilter(ByRef filter As SAPbouiCOM.EventFilter)
        Dim ColFilters As Hashtable = New Hashtable
        For cpt As Integer = 0 To filter.Count - 1
            ColFilters.Add(filter.Item(cpt).StringValue, filter.Item(cpt).StringValue)
        Next
        ' Only the editor's own form type is needed here, because SBOapp_ItemEvent ignores every
        ' other form.
        If Not ColFilters.Contains("IXVINOR_frmupdzu") Then
            filter.AddEx("IXVINOR_frmupdzu")
        End If
    End Sub
    ''' <summary>
    ''' Défini les filtres FormClose
    ''' </summary>
    ''' <param name="filter"></param>
    ''' <remarks></remarks>
    Private Sub DefineFormCloseFilter(ByRef filter As SAPbouiCOM.EventFilter)
        Dim ColFilters As Hashtable = New Hashtable
        For cpt As Integer = 0 To filter.Count - 1
            ColFilters.Add(filter.Item(cpt).StringValue, filter.Item(cpt).StringValue)
        Next
        If Not ColFilters.Contains("IXVINOR_frmupdzu") Then
            filter.AddEx("IXVINOR_frmupdzu")
        End If
    End Sub
    ''' <summary>
    ''' Handles only before-action events of the editor form. On close, it saves the form layout and
    ''' lets the form close when there are no pending changes or the user answers "Non". Otherwise
    ''' it saves with pForceUpdate True, which skips the confirmation prompt, and a failed save
    ''' cancels the close. Pressing item "1" in update mode saves with confirmation, and a failed
    ''' save cancels the press so the edits stay on screen.
    ''' </summary>
    Public Sub SBOapp_ItemEvent(ByVal pFormUID As String,
                                ByRef pEvent As SAPbouiCOM.ItemEvent,
                                ByRef pBubbleEvent As Boolean)
        Try
            If pEvent.FormTypeEx <> "IXVINOR_frmupdzu" Then Exit Sub
            If pEvent.BeforeAction Then
                If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE Then
                    ' OrElse short-circuits, so the save question is asked only when the form is
                    ' in update mode. MessageBox returns the 1-based button index, so 2 means
                    ' "Non".
                    If sboforms.Item(pEvent.FormUID).Mode <> SAPbouiCOM.BoFormMode.fm_UPDATE_MODE OrElse _
                    sboapp.MessageBox("Souhaitez-vous sauvegarder les modifications?", 1, "Oui", "Non") = 2 Then
                        FormSaveSettings(My.Application.Info.ProductName, pFormUID, True, False)
                    Else
                        If Not SaveDatas(pFormUID, True) Then
                            pBubbleEvent = False
                        End If
                    End If
                End If
                ' Item "1" is the form's standard OK/Update button. In OK mode the press is passed
                ' on untouched, which lets the form close normally.
                If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pEvent.ItemUID = "1" Then
                    If sboforms.Item(pEvent.FormUID).Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                        If Not SaveDatas(pFormUID, False) Then
                            pBubbleEvent = False
                        End If
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As Exception
            sboapp.SetStatusBarMessage("clsUpdateZUDocs.SBOapp_ItemEvent : " + ex.Message, , True)
        End Try

    End Sub

    ''' <summary>
    ''' Before the action, it offers the menu entry only if at least one configured alias for this
    ''' form type matches an INV1 user field, and only if the document is in OK mode. This keeps the
    ''' editor away from new or unsaved documents. After the action, it removes the entry so it does
    ''' not linger on later right-clicks; only the first match is removed.
    ''' </summary>
    Public Sub SBOapp_RightClickEvent(ByRef pevent As SAPbouiCOM.ContextMenuInfo, ByRef pBubbleEvent As Boolean)
        Try

            Dim ListeZU As SAPbobsCOM.Recordset
            Dim ZUTrouve As SAPbobsCOM.Recordset
            Dim GoodType As Boolean
            Dim cpt As Integer
            If pevent.BeforeAction Then
                ' Vérifie si le champ existe 
                ListeZU = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ZUTrouve = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                GoodType = False
                ListeZU.DoQuery("Select U_ZUNAME from [@IXVINOR_MAJ_ZUForm] where U_FormType='" & sboforms.Item(pevent.FormUID).TypeEx & "'")
                While Not ListeZU.EoF
                    ' The alias is matched with LIKE against CUFD rows for table INV1 only, so a
                    ' configured pattern counts as soon as any field matches it. The loop stops at
                    ' the first hit.
                    ZUTrouve.DoQuery("Select 1 from CUFD where TableID='INV1' and AliasID like ('" + StrClean(ListeZU.Fields.Item(0).Value.ToString) + "')")
                    If Not ZUTrouve.EoF Then
                        GoodType = True
                        Exit While
                    End If
                    ListeZU.MoveNext()
                End While
                If GoodType AndAlso sboforms.Item(pevent.FormUID).Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                    ' The entry is inserted at position 0, the top of the context menu.
                    sboforms.Item(pevent.FormUID).Menu.Add("IXVINOR_UPDZU", "Mise à jour de zone utilisateur", SAPbouiCOM.BoMenuType.mt_STRING, 0)
                End If
            Else
                For cpt = 0 To sboforms.Item(pevent.FormUID).Menu.Count - 1
                    If sboforms.Item(pevent.FormUID).Menu.Item(cpt).UID = "IXVINOR_UPDZU" Then
                        sboforms.Item(pevent.FormUID).Menu.RemoveEx(sboforms.Item(pevent.FormUID).Menu.Item(cpt).UID)
                        Exit Sub
                    End If
                Next

            End If
        Catch ex As Exception
            sboapp.SetStatusBarMessage("clsUpdateZUDocs.RightClickEvent : " + ex.Message, , True)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the editor after the action, for the form that is active when the entry is chosen.
    ''' This relies on the document form that received the right-click still being the active form.
    ''' </summary>
    Public Sub SBOapp_MenuEvent(ByRef pEvent As SAPbouiCOM.MenuEvent, ByRef bubbleEvent As Boolean)
        Try
            If pEvent.BeforeAction = False AndAlso pEvent.MenuUID = "IXVINOR_UPDZU" Then
                ' Lance la mise à jour 
                LoadDatas(sboforms.ActiveForm.UniqueID)
            End If
        Catch ex As Exception
            sboapp.SetStatusBarMessage("clsUpdateZUDocs.RightClickEvent : " + ex.Message, , True)
        End Try
    End Sub
    ''' <summary>
    ''' Charge les données dans le form 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadDatas(ByVal pParentFormUID As String)
        Try
            Dim ParentForm As SAPbouiCOM.Form = sboforms.Item(pParentFormUID)
            Dim IDTypeDoc As SAPbouiCOM.DBDataSource = Nothing
            Dim TypeL As String
            Select Case ParentForm.TypeEx
                Case "149" ' Devis Client 
                    IDTypeDoc = ParentForm.DataSources.DBDataSources.Item("OQUT")
                    TypeL = "Devis client"
                Case "139" ' Commande Client 
                    IDTypeDoc = ParentForm.DataSources.DBDataSources.Item("ORDR")
                    TypeL = "Commande client"
                Case "140" ' BL Client
                    IDTypeDoc = ParentForm.DataSources.DBDataSources.Item("ODLN")
                    TypeL = "BL client"
                Case "180" ' Retour Client 
                    IDTypeDoc = ParentForm.DataSources.DBDataSources.Item("ORDN")
                    TypeL = "Retour client"
                Case "133" ' Facture Client 
                    IDTypeDoc = ParentForm.DataSources.DBDataSources.Item("OINV")
                    TypeL = "Facture client"
                Case "179" ' Avoir Client 
                    IDTypeDoc = ParentForm.DataSources.DBDataSources.Item("ORIN")
                    TypeL = "Avoir client"
                ' The prepayment invoice forms reuse the invoice tables (OINV, OPCH). Each pair of
                ' down-payment request and invoice forms shares ODPI or ODPO.
                Case "60091" ' Facture de prépaiement client 
                    IDTypeDoc = ParentForm.DataSources.DBDataSources.Item("OINV")
                    TypeL = "Facture de prépaiement client"
                Case "65308" ' Demande d'acompte Client
                    IDTypeDoc = ParentForm.DataSources.DBDataSources.Item("ODPI")
                    TypeL = "Demande d'acompte client"
                Case "65300" ' Facture d'acompte Client
                    IDTypeDoc = ParentForm.DataSources.DBDataSources.Item("ODPI")
                    TypeL = "Facture d'acompte client"
                Case "540000988" ' Appel d'offre 
                    IDTypeDoc = ParentForm.DataSources.DBDataSources.Item("OPQT")
                    TypeL = "Appel d'offre"
                Case "142" ' Commande Fournisseur 
                    IDTypeDoc = ParentForm.DataSources.DBDataSources.Item("OPOR")
                    TypeL = "Commande fournisseur"
                Case "143" ' BL fournisseur 
                    IDTypeDoc = ParentForm.DataSources.DBDataSources.Item("OPDN")
                    TypeL = "BL fournisseur"
                Case "182" ' Retour fournisseur 
                    IDTypeDoc = ParentForm.DataSources.DBDataSources.Item("ORPD")
                    TypeL = "Retour fournisseur"
                Case "141" ' Facture Fournisseur 
                    IDTypeDoc = ParentForm.DataSources.DBDataSources.Item("OPCH")
                    TypeL = "Facture fournisseur"
                Case "181" ' Avoir Fournisseur 
                    IDTypeDoc = ParentForm.DataSources.DBDataSources.Item("ORPC")
                    TypeL = "Avoir fournisseur"
                Case "60092" ' Facture de prépaiement fournisseur
                    IDTypeDoc = ParentForm.DataSources.DBDataSources.Item("OPCH")
                    TypeL = "Facture de prépaiement four."
                Case "65309" ' Demande d'acompte Fournisseur
                    IDTypeDoc = ParentForm.DataSources.DBDataSources.Item("ODPO")
                    TypeL = "Demande d'acompte fournisseur"
                Case "65301" ' Facture d'acompte Fournisseur
                    IDTypeDoc = ParentForm.DataSources.DBDataSources.Item("ODPO")
                    TypeL = "Facture d'acompte fournisseur"
                Case "940" ' Transfert de stock 
                    IDTypeDoc = ParentForm.DataSources.DBDataSources.Item("OWTR")
                    TypeL = "Transfert de stock"
                Case "721" ' Entrée de stock 
                    IDTypeDoc = ParentForm.DataSources.DBDataSources.Item("OIGN")
                    TypeL = "Entrée de Stock"
                Case "720" ' Sortie de stock 
                    IDTypeDoc = ParentForm.DataSources.DBDataSources.Item("OIGE")
                    TypeL = "Sortie de Stock"
            End Select
            If Not IDTypeDoc Is Nothing Then
                ' DocEntry is read from row 0 of the header data source, which is the document
                ' currently shown on the parent form.
                Dim DocEntry As String = IDTypeDoc.GetValue("DocEntry", 0)
                ' The last three letters of the header table give the line-table stem, for example
                ' "ORDR" gives "RDR", which later builds "ORDR" and "RDR1".
                Dim TableName As String = Right(IDTypeDoc.TableName, 3)
                Dim lRecordSet As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' The GROUP BY removes aliases matched by several configuration rows or patterns,
                ' so ColListChamp.Add never sees a duplicate key. Keys get the "U_" prefix so they
                ' equal the grid column names selected below.
                lRecordSet.DoQuery("Select T2.AliasID, T2.Descr  from [@IXVINOR_MAJ_ZUFORM] T1 inner join CUFD T2 on T1.U_ZUNAME like T2.AliasID and TableID='INV1' where T1.U_FormType='" & ParentForm.TypeEx & "' group by T2.AliasID, T2.Descr")
                Dim ColListChamp As New Hashtable
                While Not lRecordSet.EoF
                    ColListChamp.Add("U_" + lRecordSet.Fields.Item(0).Value.ToString, lRecordSet.Fields.Item(1).Value.ToString)
                    lRecordSet.MoveNext()
                End While
                If ColListChamp.Count > 0 Then
                    Dim oXMLDoc As Xml.XmlDocument
                    Dim strFormID As String
                    oXMLDoc = New Xml.XmlDocument
                    strFormID = "IXVINOR_Updzu" & IXVINOR_UpdateZU.ToString
                    IXVINOR_UpdateZU = IXVINOR_UpdateZU + 1
                    oXMLDoc.Load(My.Application.Info.DirectoryPath & "\" & "frmUpdateZU.srf")
                    Dim oCreationParams As SAPbouiCOM.FormCreationParams
                    oCreationParams = sboapp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_FormCreationParams)
                    oCreationParams.XmlData = oXMLDoc.InnerXml
                    oCreationParams.UniqueID = strFormID
                    sboapp.Forms.AddEx(oCreationParams)
                    ' Restores the layout saved by FormSaveSettings on close; both calls are keyed
                    ' by the product name.
                    FormLoadSettings(My.Application.Info.ProductName, strFormID, True, False)
                    Dim NewForm As SAPbouiCOM.Form = sboforms.Item(strFormID)
                    ' The form stays frozen while it is filled and is unfrozen once all columns
                    ' are set up.
                    NewForm.Freeze(True)
                    ' These user data sources carry the context SaveDatas needs: TableName builds
                    ' the SQL table names, and ParentTyp reloads the field configuration for the
                    ' same form type.
                    NewForm.DataSources.UserDataSources.Item("TableName").ValueEx = TableName
                    NewForm.DataSources.UserDataSources.Item("ParentTyp").ValueEx = ParentForm.TypeEx
                    NewForm.DataSources.UserDataSources.Item("ParentUID").ValueEx = ParentForm.UniqueID
                    NewForm.Items.Item("lTypeDoc").Specific.Caption = TypeL & " n°"
                    NewForm.Items.Item("tDocNum").Specific.String = IDTypeDoc.GetValue("DocNum", 0).ToString
                    Dim MyGrid As SAPbouiCOM.Grid = NewForm.Items.Item("ZeGrid").Specific

                    Dim Req As String

                    ' DocEntry and LineNum identify each row for the later updates and are hidden
                    ' below. VisOrder+1 gives the 1-based line number that SaveDatas shows in
                    ' errors through the "No Ligne" column. DocType 'I' shows the item code; other
                    ' types show the G/L account.
                    Req = "Select T1.DocEntry, T1.LineNum, T1.VisOrder+1 as 'No Ligne', case when T0.DocType='I' then  ItemCode else T1.AcctCode end 'Article/Cpt Général', T1.Dscription 'Description', T1.Quantity 'Quantité', T1.LineTotal 'Total Ligne' "
                    Dim Champ As String
                    For Each Champ In ColListChamp.Keys
                        ' The configured fields are appended in the Hashtable's enumeration order,
                        ' which is not necessarily the configuration order.
                        Req = Req & ", T1." & Champ
                    Next
                    ' With TableName "RDR" this gives "from ORDR T0 inner join RDR1 T1 on
                    ' T0.DocEntry=T1.DocEntry" filtered on the parent's DocEntry.
                    Req += " from O" + TableName + " T0 inner join " + TableName + "1 T1 on T0.DocEntry=T1.DocEntry where T0.DocEntry='" + DocEntry.Trim() + "'"

                    MyGrid.DataTable.ExecuteQuery(Req)
                    ' Pointing the form settings at the grid lets the user change its column
                    ' layout through the standard form settings.
                    NewForm.Settings.MatrixUID = "ZeGrid"
                    NewForm.Settings.Enabled = True
                    For Each Col As SAPbouiCOM.GridColumn In MyGrid.Columns
                        ' Columns are told apart by UniqueID. The configured columns keep their
                        ' "U_" names because they are selected as T1.U_x, so they match the
                        ' ColListChamp keys and get their CUFD descriptions as titles.
                        If Col.UniqueID = "LineNum" OrElse Col.UniqueID = "DocEntry" Then
                            Col.Visible = False
                        Else
                            If Not ColListChamp.ContainsKey(Col.UniqueID) Then
                                Col.Editable = False
                            Else
                                Col.TitleObject.Caption = ColListChamp.Item(Col.UniqueID)
                            End If
                        End If
                    Next
                    NewForm.Freeze(False)
                End If

            End If

        Catch ex As Exception
            sboapp.SetStatusBarMessage("clsUpdateZUDocs.LoadDatas : " + ex.Message, , True)
        End Try
    End Sub
    ''' <summary>
    ''' Asks for confirmation unless forced, then asks about propagation when the table belongs to a
    ''' sales or purchase flow. For each row and configured field, it detects a change with a
    ''' SELECT, then updates and propagates only changed values. After each row it runs the check
    ''' queries. A failed check rolls back every row done so far and returns False; otherwise one
    ''' commit covers the whole grid. Returns True on success.
    ''' </summary>
    Private Function SaveDatas(ByVal pformUID As String, Optional ByVal pForceUpdate As Boolean = False) As Boolean
        Try
            Dim TableName As String = sboforms.Item(pformUID).DataSources.UserDataSources.Item("TableName").ValueEx
            Dim TypeL As String = sboforms.Item(pformUID).DataSources.UserDataSources.Item("ParentTyp").ValueEx
            Dim MyGrid As SAPbouiCOM.Grid = sboforms.Item(pformUID).Items.Item("ZeGrid").Specific
            ' The flow tables are filled once per process, because they are Shared and only
            ' refilled when empty. UpdateBases holds an identical block.
            If ColTableVente.Count = 0 Then
                ColTableVente.Clear()
                ColTableAchat.Clear()
                ColTableVente.Add("QUT", "Devis client")
                ColTableVente.Add("RDR", "Commande client")
                ColTableVente.Add("DLN", "BL client")
                ColTableVente.Add("RDN", "Retour client")
                ColTableVente.Add("INV", "Facture client")
                ColTableVente.Add("RIN", "Avoir client")
                ' The purchase quotation table joins the purchase flow only when the company
                ' version is above 881000.
                If sbocomp.Version > 881000 Then
                    ColTableAchat.Add("PQT", "Appel d'offre")
                End If
                ColTableAchat.Add("POR", "Commande fournisseur")
                ColTableAchat.Add("PDN", "BL fournisseur")
                ColTableAchat.Add("RPD", "Retour fournisseur")
                ColTableAchat.Add("PCH", "Facture fournisseur")
                ColTableAchat.Add("RPC", "Avoir fournisseur")
            End If
            Dim CheckParent As Boolean = False
            Dim CheckForBases As Boolean = False
            ' The confirmation is skipped when pForceUpdate is set, which happens when the user
            ' has already agreed to save on close.
            If Not pForceUpdate AndAlso sboapp.MessageBox("Confirmez vous la mise à jour ?", 1, "Oui", "Non") = 2 Then Return False
            If ColTableVente.ContainsKey(TableName) OrElse ColTableAchat.ContainsKey(TableName) Then
                ' The second MessageBox argument is the default button, so the target question
                ' defaults to "Oui" and the base question to "Non". Other tables, such as stock
                ' documents, skip both questions.
                CheckParent = sboapp.MessageBox("Souhaitez-vous également mettre à jour le flux de documents cible?", 1, "Oui", "Non") = 1
                CheckForBases = sboapp.MessageBox("Souhaitez-vous également mettre à jour le flux de documents de base?", 2, "Oui", "Non") = 1

            End If
            Dim AbordedBase As New Hashtable
            Dim oRecordSet As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The Tab moves focus out of the current cell, so a value still being typed reaches
            ' the grid's DataTable before it is read.
            sboapp.SendKeys("{TAB}")
            ' TypeL holds the parent form type read from ParentTyp. TypeID drives the value
            ' formatting below. ColSQLCheck is keyed by "Description (U_alias)", and that text
            ' appears in the error message.
            oRecordSet.DoQuery("Select  T2.AliasID, T2.TypeID,T1.U_SQL_CHECK, T2.Descr  from [@IXVINOR_MAJ_ZUFORM] T1 inner join CUFD T2 on T1.U_ZUNAME like T2.AliasID and TableID='INV1' where T1.U_FormType='" & TypeL & "' ")
            Dim ColListChamp As New Hashtable
            Dim ColSQLCheck As New Hashtable

            While Not oRecordSet.EoF
                ColListChamp.Add("U_" + oRecordSet.Fields.Item(0).Value.ToString, oRecordSet.Fields.Item(1).Value.ToString)
                If oRecordSet.Fields.Item(2).Value.ToString <> "" Then
                    ColSQLCheck.Add(oRecordSet.Fields.Item(3).Value.ToString + " (U_" + oRecordSet.Fields.Item(0).Value.ToString + ")", oRecordSet.Fields.Item(2).Value.ToString)
                End If
                oRecordSet.MoveNext()
            End While

            Dim cpt As Integer

            ' One transaction covers every row, so a check failing on the third row also undoes
            ' the updates already made to the first two.
            StartTransaction()
            For cpt = 0 To MyGrid.DataTable.Rows.Count - 1
                Dim rDoc As New Hashtable
                For Each champ As String In ColListChamp.Keys
                    rDoc.Add(champ, MyGrid.DataTable.GetValue(champ, cpt))
                Next
                ' Controle si une ligne existe 
                For Each key As String In rDoc.Keys
                    ' The SELECT returns a row only when the stored value equals the grid value.
                    ' EoF therefore means the value changed, for example a stored value of 'A'
                    ' against 'B' typed in the grid, and only then is the UPDATE issued.
                    Dim RecupLigne As String = "Select 1 from " + TableName + "1 where DocEntry='" & MyGrid.DataTable.GetValue("DocEntry", cpt).ToString & "' and LineNum=" & MyGrid.DataTable.GetValue("LineNum", cpt).ToString & " and "

                    Dim ValueKey As String = ""
                    ' Text fields are cast to NVARCHAR(4000) so memo columns can be compared with
                    ' "=". Dates ('D') and 'B' fields use the Date2Str and ValClean helpers, and
                    ' everything else goes through StrClean. ValueKey is a ready quoted literal,
                    ' reused by the UPDATE and by both propagation methods.
                    Dim NomKey = """" & key & """"
                    Select Case ColListChamp.Item(key)
                        Case "D"
                            ValueKey = "'" & Date2Str(MyGrid.DataTable.GetValue(key, cpt)) & "'"
                        Case "B"
                            ValueKey = "'" & ValClean(MyGrid.DataTable.GetValue(key, cpt), False, True) & "'"
                        Case Else ' Zone texte 
                            NomKey = "CAST(" & """" & key & """" & " AS NVARCHAR(4000))"
                            ValueKey = "'" & StrClean(MyGrid.DataTable.GetValue(key, cpt).ToString) & "'"
                    End Select

                    oRecordSet.DoQuery(RecupLigne & NomKey + " = " + ValueKey)

                    If oRecordSet.EoF Then
                        ' The update writes straight into the line table, keyed by the hidden
                        ' DocEntry and LineNum grid columns.
                        oRecordSet.DoQuery("Update " & TableName & "1 set " & key & "=" & ValueKey & " where  DocEntry='" & MyGrid.DataTable.GetValue("DocEntry", cpt).ToString & "' and LineNum=" & MyGrid.DataTable.GetValue("LineNum", cpt).ToString)
                        ' Tente d'actualiser les cibles 
                        If CheckParent Then
                            ' Propagation runs per changed field, so an unchanged field never
                            ' touches linked documents.
                            UpdateTargets(TableName, key, ValueKey, MyGrid.DataTable.GetValue("DocEntry", cpt).ToString, MyGrid.DataTable.GetValue("LineNum", cpt).ToString)
                        End If
                        If CheckForBases Then
                            UpdateBases(TableName, key, ValueKey, MyGrid.DataTable.GetValue("DocEntry", cpt).ToString, MyGrid.DataTable.GetValue("LineNum", cpt).ToString, AbordedBase)
                        End If
                    End If
                Next
                Dim ErreurMessage As String = "Erreur lors de la mise à jour (Ligne " & MyGrid.DataTable.GetValue("No Ligne", cpt).ToString & ")"
                Dim IsInvalidUpdate As Boolean = False
                For Each ZuName As String In ColSQLCheck.Keys
                    Dim SQLCheck As String = ColSQLCheck.Item(ZuName)
                    ' Placeholders are plain text replacements. A check such as "select
                    ' 'obligatoire' from RDR1 where DocEntry=$[DocEntry] and LineNum=$[LineNum]
                    ' and U_X is null" that returns a row produces the line Zone "Desc (U_X)" :
                    ' obligatoire and blocks the save.
                    SQLCheck = SQLCheck.Replace("$[DocEntry]", MyGrid.DataTable.GetValue("DocEntry", cpt).ToString).Replace("$[LineNum]", MyGrid.DataTable.GetValue("LineNum", cpt).ToString).Replace("$[User]", sbocomp.UserSignature.ToString)
                    oRecordSet.DoQuery(SQLCheck)
                    If Not oRecordSet.EoF Then
                        ErreurMessage += "" & vbNewLine & "Zone """ + ZuName & """ : " & oRecordSet.Fields.Item(0).Value.ToString
                        IsInvalidUpdate = True
                    End If
                Next
                If IsInvalidUpdate Then
                    ' Every check is run before the rollback, so the message lists all failing
                    ' fields of that row.
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    sboapp.MessageBox(ErreurMessage)
                    Return False
                End If


            Next
            ' Commits only after every grid row has passed its checks.
            EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
            ' AbordedBase keys are 0, 1, 2… in insertion order, so indexing by cInd lists the
            ' skipped base lines in the order they were found.
            If CheckForBases AndAlso AbordedBase.Count > 0 Then
                Dim cInd As Integer
                Dim exMsg As String = "Les lignes de documents suivantes n'ont pas été mise à jour en raison d'un écart de quantité entre le document de base et le document cible. Pour mettre a jour ces documents, vous devrez le faire manuellement sur ces derniers : "

                For cInd = 0 To AbordedBase.Count - 1
                    exMsg += vbNewLine + AbordedBase.Item(cInd).ToString
                Next
                sboapp.MessageBox(exMsg, 1, "Ok", "", "")
            Else
                sboapp.StatusBar.SetText("Mise à jour des zones utilisateurs effectué.", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
            End If
            Return True

        Catch ex As Exception
            ' On an exception the open transaction is rolled back, so no partial update survives.
            If InTransaction Then
                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If
            sboapp.SetStatusBarMessage("clsUpdateZUDocs.SaveDatas : " + ex.Message, , True)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Update les cibles 
    ''' </summary>
    ''' <param name="BaseTableName"></param>
    ''' <param name="FieldName"></param>
    ''' <param name="fieldValue"></param>
    ''' <param name="BaseKey"></param>
    ''' <param name="BaseLine"></param>
    ''' <remarks></remarks>
    Private Sub UpdateTargets(ByVal BaseTableName As String, ByVal FieldName As String, ByVal fieldValue As String, ByVal BaseKey As String, ByVal BaseLine As String)
        Dim ObjFlux As Hashtable
        If ColTableVente.ContainsKey(BaseTableName) Then
            ObjFlux = ColTableVente
        ElseIf ColTableAchat.ContainsKey(BaseTableName) Then
            ObjFlux = ColTableAchat
        Else
            Exit Sub
        End If
        Dim lRecordset As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim WrkRecordset As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        lRecordset.DoQuery("Select ObjType, DocEntry, LineNum from " & BaseTableName & "1 where DocEntry='" & BaseKey & "' and LineNum=" & BaseLine)
        If Not lRecordset.EoF Then
            ' Requete complexe 
            Dim lRequest As String = ""
            For Each keyName As String In ObjFlux.Keys
                If lRequest <> "" Then
                    lRequest += " Union "
                End If
                ' Builds one UNION query over every table in the family. The literal first column
                ' records which table a match came from, for example " select 'DLN', DocEntry,
                ' LineNum from DLN1 where BaseType=17 and BaseEntry=… and BaseLine=…".
                lRequest += " select '" & keyName & "', DocEntry, LineNum from " & keyName & "1 where BaseType=" & lRecordset.Fields.Item(0).Value.ToString & " and BaseEntry=" & lRecordset.Fields.Item(1).Value.ToString & " and BaseLine=" & lRecordset.Fields.Item(2).Value.ToString
            Next
            lRecordset.DoQuery(lRequest)
            While Not lRecordset.EoF
                Dim TargetTable As String = lRecordset.Fields.Item(0).Value.ToString
                Dim TargetKey As String = lRecordset.Fields.Item(1).Value.ToString
                Dim TargetLine As String = lRecordset.Fields.Item(2).Value.ToString
                ' A separate recordset runs the UPDATE so lRecordset keeps its result while being
                ' iterated; each recursive call creates its own pair.
                WrkRecordset.DoQuery("Update " & TargetTable & "1 set " & FieldName & "=" & fieldValue & " where  DocEntry='" & TargetKey & "' and LineNum=" & TargetLine)
                UpdateTargets(TargetTable, FieldName, fieldValue, TargetKey, TargetLine)
                lRecordset.MoveNext()
            End While

        End If
    End Sub
    ''' <summary>
    ''' Mets à jour les bases 
    ''' </summary>
    ''' <param name="TargetTableName"></param>
    ''' <param name="FieldName"></param>
    ''' <param name="fieldValue"></param>
    ''' <param name="TargetKey"></param>
    ''' <param name="TargetLine"></param>
    ''' <param name="Aborded"></param>
    ''' <remarks></remarks>
    Private Sub UpdateBases(ByVal TargetTableName As String, ByVal FieldName As String, ByVal fieldValue As String, ByVal TargetKey As String, ByVal TargetLine As String, ByRef Aborded As Hashtable)
        ' Same lazy initialization of the shared flow tables as in SaveDatas.
        If ColTableVente.Count = 0 Then
            ColTableVente.Clear()
            ColTableAchat.Clear()
            ColTableVente.Add("QUT", "Devis client")
            ColTableVente.Add("RDR", "Commande client")
            ColTableVente.Add("DLN", "BL client")
            ColTableVente.Add("RDN", "Retour client")
            ColTableVente.Add("INV", "Facture client")
            ColTableVente.Add("RIN", "Avoir client")
            If sbocomp.Version > 881000 Then
                ColTableAchat.Add("PQT", "Appel d'offre")
            End If
            ColTableAchat.Add("POR", "Commande fournisseur")
            ColTableAchat.Add("PDN", "BL fournisseur")
            ColTableAchat.Add("RPD", "Retour fournisseur")
            ColTableAchat.Add("PCH", "Facture fournisseur")
            ColTableAchat.Add("RPC", "Avoir fournisseur")
        End If
        Dim ObjFlux As Hashtable
        If ColTableVente.ContainsKey(TargetTableName) Then
            ObjFlux = ColTableVente
        ElseIf ColTableAchat.ContainsKey(TargetTableName) Then
            ObjFlux = ColTableAchat
        Else
            Exit Sub
        End If
        Dim lRecordset As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim WrkRecordset As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        lRecordset.DoQuery("Select BaseType, BaseEntry, BaseLine, Quantity from " & TargetTableName & "1 where DocEntry='" & TargetKey & "' and LineNum=" & TargetLine)
        If Not lRecordset.EoF Then
            ' Requete complexe 
            Dim lRequest As String = ""
            ' Quantity is compared as Double with "=", so any difference between base and target
            ' quantity skips the update.
            Dim TargetQuantity As Double = lRecordset.Fields.Item(3).Value
            For Each keyName As String In ObjFlux.Keys
                If lRequest <> "" Then
                    lRequest += " Union "
                End If
                ' The base line is found through its own ObjType, DocEntry and LineNum. VisOrder+1
                ' gives the visible line number used in the skipped-line label.
                lRequest += " select '" & keyName & "', DocEntry, LineNum, Quantity, visorder+1 as VisualLine from " & keyName & "1 where ObjType=" & lRecordset.Fields.Item(0).Value.ToString & " and DocEntry=" & lRecordset.Fields.Item(1).Value.ToString & " and LineNum=" & lRecordset.Fields.Item(2).Value.ToString
            Next
            lRecordset.DoQuery(lRequest)
            While Not lRecordset.EoF
                Dim SourceTable As String = lRecordset.Fields.Item(0).Value.ToString
                Dim SourceKey As String = lRecordset.Fields.Item(1).Value.ToString
                Dim SourceLine As String = lRecordset.Fields.Item(2).Value.ToString
                Dim SourceQty As Double = lRecordset.Fields.Item(3).Value
                Dim SourceVisLine As String = lRecordset.Fields.Item(4).Value.ToString
                If SourceQty = TargetQuantity Then
                    WrkRecordset.DoQuery("Update " & SourceTable & "1 set " & FieldName & "=" & fieldValue & " where  DocEntry='" & SourceKey & "' and LineNum=" & SourceLine)
                    UpdateBases(SourceTable, FieldName, fieldValue, SourceKey, SourceLine, Aborded)
                Else
                    ' Abord 
                    WrkRecordset.DoQuery("Select DocNum from O" & SourceTable & " where DocEntry='" & SourceKey & "'")
                    If Not lRecordset.EoF Then
                        Dim LigneAbord As String = ObjFlux.Item(SourceTable) + " n° " + WrkRecordset.Fields.Item(0).Value.ToString + "(Ligne " + SourceVisLine + ")"
                        ' ContainsValue keeps each label once. Using Count as the key gives the
                        ' sequential 0-based keys that SaveDatas iterates.
                        If Not Aborded.ContainsValue(LigneAbord) Then
                            Aborded.Add(Aborded.Count, LigneAbord)
                        End If

                    End If
                End If
                lRecordset.MoveNext()
            End While
        End If
    End Sub
End Class
