' Runs a wizard form that lists quotations in a grid, creates a dossier record from a chosen
' quotation, and copies that quotation into a new sales order through the SAP Business One DI API.
' Load builds a form with its own UID from an SRF file, then fills the grid (LoadSelect) and the
' combo boxes (LoadStaticInfos); those two need the form to exist already.
' CreerDossierDepuisSelection and CreerDossierDepuisDevis first call CheckPartenaire, then branch
' on the OK button caption. If it starts with "Créer", they create the dossier (CreerDossier),
' stamp it on the quotation and its lines, and may call TransformeDevisCommande. Otherwise they
' only convert the quotation and update the dossier status. The shared flags OpeningBP and
' SavingBP are raised only while CheckPartenaire drives the business partner form.
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_SBOClass.SBOTools.DI
Imports IXVINOR_SBOClass.SBOTools
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Collections.Generic
Imports SD_One_Tools
Imports SD_One_Tools.clsParamGeneraux
Imports System.Xml
Imports IXVINOR_ClassLib
Partial Public Class frmAssistantValidationCommande

    ''' <summary>
    ''' Shared counter appended to "IXVINOR_VCom" to build each form UID. Every Load call increments
    ''' it and nothing resets it, so the first window is IXVINOR_VCom0, the next IXVINOR_VCom1, and
    ''' so on.
    ''' </summary>
    Private Shared IXVINOR_AssComVal As Integer = 0
    Private Shared LastLoaded As New Hashtable

    ''' <summary>
    ''' Opens a new wizard window. The SRF is rewritten with a fresh UID before it reaches
    ''' LoadBatchActions, so several windows can coexist without a UID clash. The grid and combos
    ''' are then filled against that UID. Any exception is only reported on the status bar and is
    ''' not rethrown.
    ''' </summary>
    Public Shared Sub Load()
        Dim strFormUID As String
        Dim mXmlDoc As New XmlDocument
        Try
            ' The UID is built before the increment, so it uses the counter's current value.
            strFormUID = "IXVINOR_VCom" & IXVINOR_AssComVal.ToString
            IXVINOR_AssComVal += 1
            mXmlDoc = IXVINOR_SBOClass.SBOTools.LoadAndCleanSRF(AppPath & "assComVal.srf")
            ' This is the single uid attribute of the form node in the batch action XML. If the
            ' SRF lacks that node, SelectSingleNode returns Nothing, the assignment throws, and
            ' the Catch below reports the error.
            mXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = strFormUID
            SBOapp.LoadBatchActions(mXmlDoc.InnerXml)
            LoadSelect(strFormUID)
            LoadStaticInfos(strFormUID)
            IXVINOR_SBOClass.SBOTools.FormLoadSettings("SD-One", strFormUID, True, False, "")
        Catch ex As System.Exception
            SetStatusBarMessage("SD-One : frmAssistantValidationCommande.load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 20, True)
        End Try
    End Sub

    ''' <summary>
    ''' Fills "ZeGrid" with the resource query plus an ORDER BY on one column name, by default the
    ''' "&gt;" column. The column settings below look columns up by caption, so the query must
    ''' return columns with exactly these aliases or Columns.Item throws.
    ''' </summary>
    Public Shared Sub LoadSelect(pformUID As String, Optional orderBy As String = ">")
        Dim strSQL As String
        strSQL = My.Resources.res_AssistantValidationcommande.Req_LoadSelect
        Dim rs As Recordset
        Dim gridToLoad As SAPbouiCOM.Grid
        rs = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        gridToLoad = SBOforms.Item(pformUID).Items.Item("ZeGrid").Specific
        ' Doubling any double quote keeps orderBy inside one quoted identifier; for example, a"b
        ' becomes "a""b".
        gridToLoad.DataTable.ExecuteQuery(strSQL & " ORDER BY """ & orderBy.Replace("""", """""") & """")

        ' Makes ">" a linked-object column, which is what shows the link arrow. Its width is set
        ' after AutoResizeColumns because the resize would otherwise widen it again.
        CType(gridToLoad.Columns.Item(">"), SAPbouiCOM.EditTextColumn).LinkedObjectType = 23
        gridToLoad.AutoResizeColumns()
        CType(gridToLoad.Columns.Item(">"), SAPbouiCOM.EditTextColumn).Width = 14

        ' Each listed column is made read-only. Columns not listed here keep whatever editability
        ' the grid gives them.
        gridToLoad.Columns.Item("Total doc.").Editable = False
        gridToLoad.Columns.Item("Total doc.").RightJustified = True
        gridToLoad.Columns.Item("Date").Editable = False
        gridToLoad.Columns.Item("Nom Client").Editable = False
        gridToLoad.Columns.Item("Code Client").Editable = False
        gridToLoad.Columns.Item("Doc N°").Editable = False
        gridToLoad.Columns.Item("Dossier").Editable = False
        gridToLoad.Columns.Item(">").Editable = False

        ' Every reload leaves the OK button disabled, so nothing can be validated until it is
        ' enabled again.
        SBOforms.Item(pformUID).Items.Item("bOk").Enabled = False
    End Sub

    Private Shared inLostFocus As Boolean = False


    ''' <summary>
    ''' Public flags that are True only while CheckPartenaire opens the partner form (OpeningBP) or
    ''' clicks its item "1" (SavingBP). Other code can read them to tell these programmatic steps
    ''' apart from user actions.
    ''' </summary>
    Public Shared OpeningBP As Boolean = False
    Public Shared SavingBP As Boolean = False

    ''' <summary>
    ''' Ajout du bouton "créer le dossier"
    ''' </summary>
    ''' <param name="pformUid">l'uid du formulaire</param>
    Public Shared Sub AddButton(pformUid As String)
        Dim btn As Button
        Dim objItem As SAPbouiCOM.Item
        Try
            ' A "N" answer from HasAuth leaves the form without the button; any other value
            ' continues.
            If IXVINOR_SBOClass.SBOTools.HasAuth("IXVINOR_AssValidCom") = "N" Then Exit Sub
            With SBOforms.Item(pformUid).Items
                Try
                    ' Items.Item throws when the item is missing, and the Catch then adds it.
                    ' Repeated calls therefore reuse one button instead of adding a second.
                    objItem = .Item("IXVINOR_Dos")
                Catch ex As Exception
                    objItem = .Add("IXVINOR_Dos", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                End Try

                ' The position is taken from items "2", "20" and "1" of the host form: 70 pixels
                ' right of "2", at the same top. If any of them is absent, the outer Catch shows
                ' the error.
                objItem.Left = .Item("2").Left + 70
                objItem.Top = .Item("2").Top
                objItem.Width = .Item("20").Width
                objItem.Height = .Item("1").Height

                btn = objItem.Specific
                btn.Caption = "Créer le dossier"

            End With
        Catch ex As Exception
            SBOapp.SetStatusBarMessage("SD-One:" & ex.Message & " ; StackTrace : " & ex.StackTrace, 20, True)
        End Try
    End Sub


    ''' <summary>
    ''' Creation mode (caption starts with "Créer") validates the inputs, creates the dossier,
    ''' writes it and the chosen project on the quotation, and converts the quotation to an order
    ''' unless IsWaiting. The other mode only converts, using the Dossier argument as given (empty
    ''' by default), and marks that dossier "O". The form closes at the end except on the early
    ''' exits.
    ''' </summary>
    Public Shared Sub CreerDossierDepuisSelection(ByVal pformUID As String, ByVal docEntry As String, IsWaiting As Boolean, DueDate As Date, Optional Dossier As String = "")
        Dim LineCount, i, j, numCarnet As Integer
        Dim doc As Documents
        ' Series chosen in the wizard, read as text; an empty string means no series was picked.
        Dim souche As String = SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Souche").ValueEx

        ' Stops before anything is written if the partner check fails. The check itself may retype
        ' and save the business partner.
        If Not CheckPartenaire(clsDocs.GetCardCode("OQUT", docEntry)) Then Exit Sub

        If CType(SBOforms.Item(pformUID).Items.Item("bOk").Specific, Button).Caption.StartsWith("Créer") Then
            ' Responsible, dossier type, service and label are always required. A series is
            ' required only when an order is created now, that is, when IsWaiting is False.
            If CType(SBOforms.Item(pformUID).Items.Item("cRespons").Specific, ComboBox).Selected Is Nothing OrElse _
                CType(SBOforms.Item(pformUID).Items.Item("cTypeDoss").Specific, ComboBox).Selected Is Nothing OrElse _
                CType(SBOforms.Item(pformUID).Items.Item("cService").Specific, ComboBox).Selected Is Nothing OrElse _
                CType(SBOforms.Item(pformUID).Items.Item("tLibDos").Specific, EditText).Value.Length = 0 _
                OrElse (Not IsWaiting And souche.Length = 0) Then
                SBOapp.MessageBox("Veuillez renseigner les informations responsable, service, Libellé, type dossier pour créer le dossier, ainsi qu'une souche dans le cas d'une création de commande.")
                Exit Sub
            End If

            doc = SBOcomp.GetBusinessObject(BoObjectTypes.oQuotations)

            ' If the quotation cannot be loaded, nothing is created and the form still closes at
            ' the end.
            If doc.GetByKey(docEntry) Then
                ' A "Y" in CreerTache passes True as the last argument, so CreerDossier also
                ' imports tasks for the dossier type. Otherwise the two calls are identical.
                If SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CreerTache").ValueEx = "Y" Then


                    Dossier = CreerDossier(doc.CardCode, SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Projet").ValueEx, _
                                                      CType(SBOforms.Item(pformUID).Items.Item("cService").Specific, ComboBox).Selected.Value, _
                                                      CType(SBOforms.Item(pformUID).Items.Item("tLibDos").Specific, EditText).Value, doc.SalesPersonCode, _
                                                      doc.ShipToCode, doc.Address2, _
                                                      CType(SBOforms.Item(pformUID).Items.Item("cRespons").Specific, ComboBox).Selected.Value, _
                                                      CType(SBOforms.Item(pformUID).Items.Item("cTypeDoss").Specific, ComboBox).Selected.Value, True)
                Else
                    Dossier = CreerDossier(doc.CardCode, SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Projet").ValueEx, _
                                                      CType(SBOforms.Item(pformUID).Items.Item("cService").Specific, ComboBox).Selected.Value, _
                                                      CType(SBOforms.Item(pformUID).Items.Item("tLibDos").Specific, EditText).Value, doc.SalesPersonCode, _
                                                      doc.ShipToCode, doc.Address2, _
                                                      CType(SBOforms.Item(pformUID).Items.Item("cRespons").Specific, ComboBox).Selected.Value, _
                                                      CType(SBOforms.Item(pformUID).Items.Item("cTypeDoss").Specific, ComboBox).Selected.Value, False)
                End If

                ' The contact link and the dossier already exist at this point. If the quotation
                ' update below fails, they stay in place.
                clsDossier.UpdateInDBContactWithQUTDocEntry(Dossier, CInt(docEntry))
                doc.UserFields.Fields.Item("U_IXVINOR_Dossier").Value = Dossier
                ' The quotation's project is overwritten only when a project is selected;
                ' otherwise it keeps its own.
                If CType(SBOforms.Item(pformUID).Items.Item("cProjet").Specific, ComboBox).Selected IsNot Nothing Then doc.Project = CType(SBOforms.Item(pformUID).Items.Item("cProjet").Specific, ComboBox).Selected.Value

                ' Every line gets the header's dossier code and project, even when the project is
                ' empty.
                For i = 0 To doc.Lines.Count - 1
                    doc.Lines.SetCurrentLine(i)
                    doc.Lines.UserFields.Fields.Item("U_IXVINOR_Dossier").Value = doc.UserFields.Fields.Item("U_IXVINOR_Dossier").Value.ToString()
                    doc.Lines.ProjectCode = doc.Project
                Next

                ' When the update fails, no order is attempted and control falls through to close
                ' the form.
                If doc.Update <> 0 Then
                    SBOapp.MessageBox("Le dossier " & Dossier & " a bien été créé mais il est impossible de modifier le devis : " & vbCrLf & SBOcomp.GetLastErrorDescription)
                Else
                    If Not IsWaiting Then
                        Dim ret As Integer = 0
                        If souche.Length > 0 Then
                            ret = TransformeDevisCommande(docEntry, DueDate, souche)
                        Else
                            ret = TransformeDevisCommande(docEntry, DueDate)
                        End If

                        ' On order failure the dossier keeps the "W" status set by CreerDossier;
                        ' the form is closed and the method returns.
                        If ret <> 0 Then
                            SetStatusBarMessage(SBOcomp.GetLastErrorDescription, 20, True)
                            SBOapp.MessageBox("Le dossier " & Dossier & " a bien été créé mais il est impossible de créer la commande : " & vbCrLf & SBOcomp.GetLastErrorDescription)
                            SBOforms.Item(pformUID).Close()
                            Exit Sub
                        Else
                            clsDossier.UpdateInDBStatus(Dossier, "O", False)
                        End If
                    End If

                    If IsWaiting Then
                        SBOapp.MessageBox("Le dossier " & Dossier & " a été créé mais il n'est pas encore accepté. Le devis n'a pas encore été transformé en commande.")
                    Else
                        SBOapp.MessageBox("Le dossier " & Dossier & " a été créé et le devis copié en commande.")
                    End If
                    ' Opens the new dossier only after the quotation update, and the order when
                    ' one is made, have succeeded.
                    frmDossier.Load(Dossier, False, Nothing, Nothing)
                End If
            End If

        Else
            ' Conversion-only mode. On failure it exits without closing the form, unlike the
            ' creation path, so the user can retry.
            Dim ret As Integer = 0
            If souche.Length > 0 Then
                ret = TransformeDevisCommande(docEntry, DueDate, souche)
            Else
                ret = TransformeDevisCommande(docEntry, DueDate)
            End If

            If ret = 0 Then

                clsDossier.UpdateInDBStatus(Dossier, "O", True)
                SBOapp.MessageBox("Le dossier " & Dossier & " est maintenant en cours. Le devis a été copié en commande.")
            Else
                SetStatusBarMessage(SBOcomp.GetLastErrorDescription, 50, True)
                SBOapp.MessageBox("Une erreur s'est produite lors de la création de la commande : " & vbCrLf & SBOcomp.GetLastErrorDescription)
                Exit Sub
            End If
        End If

        SBOforms.Item(pformUID).Close()
    End Sub

    ''' <summary>
    ''' Same flow as CreerDossierDepuisSelection, with two differences. In conversion-only mode, the
    ''' dossier code is read from the quotation's U_IXVINOR_Dossier field rather than passed in. The
    ''' line project is copied only when the header project is non-empty.
    ''' </summary>
    Public Shared Sub CreerDossierDepuisDevis(ByVal pformUID As String, ByVal docEntry As String, IsWaiting As Boolean, ByVal dueDate As Date)
        Dim LineCount, i, j, numCarnet As Integer
        Dim doc As Documents
        Dim Dossier As String
        Dim souche As String = SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Souche").ValueEx
        Dim rs As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)

        If Not CheckPartenaire(clsDocs.GetCardCode("OQUT", docEntry)) Then Exit Sub

        If CType(SBOforms.Item(pformUID).Items.Item("bOk").Specific, Button).Caption.StartsWith("Créer") Then
            If CType(SBOforms.Item(pformUID).Items.Item("cRespons").Specific, ComboBox).Selected Is Nothing OrElse _
                CType(SBOforms.Item(pformUID).Items.Item("cTypeDoss").Specific, ComboBox).Selected Is Nothing OrElse _
                CType(SBOforms.Item(pformUID).Items.Item("cService").Specific, ComboBox).Selected Is Nothing OrElse _
                CType(SBOforms.Item(pformUID).Items.Item("tLibDos").Specific, EditText).Value.Length = 0 _
                OrElse (Not IsWaiting And souche.Length = 0) Then
                SBOapp.MessageBox("Veuillez renseigner les informations responsable, service, Libellé, type dossier pour créer le dossier, ainsi qu'une souche dans le cas d'une création de commande.")
                Exit Sub
            End If

            doc = SBOcomp.GetBusinessObject(BoObjectTypes.oQuotations)

            If doc.GetByKey(docEntry) Then
                If SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CreerTache").ValueEx = "Y" Then
                    Dossier = CreerDossier(doc.CardCode, SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Projet").ValueEx, _
                                                      CType(SBOforms.Item(pformUID).Items.Item("cService").Specific, ComboBox).Selected.Value, _
                                                      CType(SBOforms.Item(pformUID).Items.Item("tLibDos").Specific, EditText).Value, doc.SalesPersonCode, _
                                                      doc.ShipToCode, doc.Address2, _
                                                      CType(SBOforms.Item(pformUID).Items.Item("cRespons").Specific, ComboBox).Selected.Value, _
                                                      CType(SBOforms.Item(pformUID).Items.Item("cTypeDoss").Specific, ComboBox).Selected.Value, True)
                Else
                    Dossier = CreerDossier(doc.CardCode, SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Projet").ValueEx, _
                                                      CType(SBOforms.Item(pformUID).Items.Item("cService").Specific, ComboBox).Selected.Value, _
                                                       CType(SBOforms.Item(pformUID).Items.Item("tLibDos").Specific, EditText).Value, doc.SalesPersonCode, _
                                                       doc.ShipToCode, doc.Address2, _
                                                       CType(SBOforms.Item(pformUID).Items.Item("cRespons").Specific, ComboBox).Selected.Value, _
                                                       CType(SBOforms.Item(pformUID).Items.Item("cTypeDoss").Specific, ComboBox).Selected.Value, False)
                End If

                clsDossier.UpdateInDBContactWithQUTDocEntry(Dossier, CInt(docEntry))
                doc.UserFields.Fields.Item("U_IXVINOR_Dossier").Value = Dossier

                If CType(SBOforms.Item(pformUID).Items.Item("cProjet").Specific, ComboBox).Selected IsNot Nothing Then doc.Project = CType(SBOforms.Item(pformUID).Items.Item("cProjet").Specific, ComboBox).Selected.Value

                For i = 0 To doc.Lines.Count - 1
                    doc.Lines.SetCurrentLine(i)
                    doc.Lines.UserFields.Fields.Item("U_IXVINOR_Dossier").Value = doc.UserFields.Fields.Item("U_IXVINOR_Dossier").Value.ToString()
                    ' Lines keep their own project when the header has none.
                    If doc.Project <> "" Then doc.Lines.ProjectCode = doc.Project
                Next

                If doc.Update <> 0 Then
                    SBOapp.MessageBox("Le dossier " & Dossier & " a bien été créé mais il est impossible de modifier le devis : " & vbCrLf & SBOcomp.GetLastErrorDescription)
                Else
                    If Not IsWaiting Then
                        Dim ret As Integer = 0
                        If souche.Length > 0 Then
                            ret = TransformeDevisCommande(docEntry, dueDate, souche)
                        Else
                            ret = TransformeDevisCommande(docEntry, dueDate)
                        End If

                        If ret <> 0 Then
                            SetStatusBarMessage(SBOcomp.GetLastErrorDescription, 20, True)
                            SBOapp.MessageBox("Le dossier " & Dossier & " a bien été créé mais il est impossible de créer la commande : " & vbCrLf & SBOcomp.GetLastErrorDescription)
                            SBOforms.Item(pformUID).Close()
                            Exit Sub
                        Else
                            clsDossier.UpdateInDBStatus(Dossier, "O", False)
                        End If
                    End If

                    If IsWaiting Then
                        SBOapp.MessageBox("Le dossier " & Dossier & " a été créé mais il n'est pas encore accepté. Le devis n'a pas encore été transformé en commande.")
                    Else
                        SBOapp.MessageBox("Le dossier " & Dossier & " a été créé et le devis copié en commande.")
                    End If

                    frmDossier.Load(Dossier, False, Nothing, Nothing)
                End If
            End If
        Else
            ' CInt forces docEntry to a number before it is put in the SQL. A non-numeric value
            ' throws here and is not caught in this method.
            rs.DoQuery("Select ""U_IXVINOR_Dossier"" from OQUT where ""DocEntry""=" & CInt(docEntry).ToString)
            ' With no quotation row, nothing is converted and the form still closes below.
            If Not rs.EoF Then
                Dim ret As Integer = 0
                Dossier = rs.Fields.Item(0).Value.ToString
                If souche.Length > 0 Then
                    ret = TransformeDevisCommande(docEntry, dueDate, souche)
                Else
                    ret = TransformeDevisCommande(docEntry, dueDate)
                End If

                If ret = 0 Then
                    clsDossier.UpdateInDBStatus(Dossier, "O", True)
                    SBOapp.MessageBox("Le dossier " & Dossier & " est maintenant en cours. Le devis a été copié en commande.")
                Else
                    SetStatusBarMessage(SBOcomp.GetLastErrorDescription, 50, True)
                    SBOapp.MessageBox("Une erreur s'est produite lors de la création de la commande : " & vbCrLf & SBOcomp.GetLastErrorDescription)
                    Exit Sub
                End If
            End If

        End If

        sboforms.Item(pformUID).Close()
    End Sub

    ''' <summary>
    ''' Returns True unless the parameters are defined, prospect blocking is on, and the partner's
    ''' card type is "L". In that case it either refuses, or opens the partner form, selects "C" in
    ''' combo "40", optionally writes a new code from the configured SQL into item "5", and clicks
    ''' "1". The save counts as successful when the form ends in OK mode; the new code is then
    ''' propagated to the dossier data.
    ''' </summary>
    Private Shared Function CheckPartenaire(pCardCode As String) As Boolean

        Using DI As New BusinessObjectManager(Nothing)
            Dim params As clsAssistantValidationCommandeParams = AssistantValidationCommandeParams
            With params

                ' Without defined parameters, every partner passes.
                If params.isDefined Then
                    ' Starts equal to the old code, so when recoding is off the replacement below
                    ' is called with two identical codes.
                    Dim pNewCardCode As String = pCardCode
                    If .Bloque_commande_prospect Then
                        If clsOCRD.GetCardType(pCardCode) = "L" Then
                            'La pièce est un prospect, avant de créer une facture, il faut passé le partenaire en client
                            If .Retype_prospect Then

                                OpeningBP = True
                                Dim FormMaster As Form = SBOapp.OpenForm(SAPbouiCOM.BoFormObjectEnum.fo_BusinessPartner, Nothing, pNewCardCode)
                                OpeningBP = False

                                Try

                                    CType(FormMaster.Items.Item("40").Specific, SAPbouiCOM.ComboBox).SelectExclusive("C", BoSearchKey.psk_ByValue)
                                    If .Recode_prospect Then
                                        ' The cleaned card code replaces "$[CardCode]" in the
                                        ' configured query. An empty result leaves item "5"
                                        ' unchanged and skips the code replacement.
                                        pNewCardCode = IXVINOR_SBOClass.SBOTools.GetSelect(.Recode_prospect_SQL.Replace("$[CardCode]", StrClean(pCardCode)))
                                        If pNewCardCode <> "" Then FormMaster.Items.Item("5").Specific.String = pNewCardCode
                                    End If

                                    SavingBP = True
                                    FormMaster.Items.Item("1").Click()
                                    SavingBP = False

                                    ' Any mode other than OK after the click means the save did
                                    ' not go through.
                                    If FormMaster.Mode = BoFormMode.fm_OK_MODE Then
                                        'La pièce a bien été modifiée en client, on continue sur la création de doc
                                        If pNewCardCode <> ""  Then
                                            clsDossier.ReplaceCardCodeInDB(pCardCode, pNewCardCode)
                                        End If
                                        FormMaster.Close()
                                    Else
                                        ' The hidden partner form is shown and focused so the user
                                        ' can fix code and type by hand. Returning False stops the
                                        ' caller before any dossier or order is written.
                                        If SBOcomp.Version >= 900000 Then
                                            FormMaster.VisibleEx = True
                                        End If
                                        FormMaster.Visible = True
                                        FormMaster.Select()
                                        SBOapp.MessageBox("Une exception est survenu lors de la modification du code partenaire. Merci de procéder à la mise à jour du code et du type de partenaire manuellement")
                                        Return False
                                    End If
                                Catch ex As Exception
                                    ' Both flags are cleared here because the exception may have
                                    ' come from inside the click.
                                    OpeningBP = False
                                    SavingBP = False
                                    If SBOcomp.Version >= 900000 Then
                                        FormMaster.VisibleEx = True
                                    End If
                                    FormMaster.Visible = True
                                    FormMaster.Select()
                                    SBOapp.MessageBox("Une exception est survenu lors de la modification du code partenaire. Merci de procéder à la mise à jour du code et du type de partenaire manuellement")
                                    Return False
                                End Try
                            Else
                                SBOapp.MessageBox("La création d'une commande sur une prospect n'est pas autorisée.")
                                Return False
                            End If


                        End If
                    End If

                End If
            End With
        End Using

        Return True

    End Function

    ''' <summary>
    ''' Finds a free dossier code in a loop, then creates the dossier with status "W" and advances
    ''' the service's next number. It then optionally imports tasks and adds one fee row per default
    ''' fee type. The code is the first three characters of the service name plus U_IXVINOR_Next
    ''' left-padded to five digits. For example, name "ABCxyz" with Next "00012" gives "ABC00012".
    ''' </summary>
    Public Shared Function CreerDossier(CardCode As String, Projet As String, Service As String, LibelleDossier As String, Commercial As String, codeAdresse As String, adresse As String, pResponsable As String, pTypeDossier As String, Optional pCreerTache As Boolean = False) As String
        Dim rs As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        Dim codeDossier As String = ""
        Dim nomService As String
        Dim LongeurSuite As Integer
        Dim o_UDP As clsOUDP = Nothing
        Dim n_UDP As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        Dim LongeurPrefixe As Integer
        Dim codeFrais As String
        Dim Fr As clsFrais
        Dim FraisTypes As Dictionary(Of String, Double)

        ' Mise à jour du prochain numéro
        While codeDossier = "" OrElse Not n_UDP.EoF
            n_UDP.DoQuery("Select * from OUDP where ""Code"" ='" & Service.Replace("'", "''") & "'")
            ' A missing service row or an empty next number aborts the whole creation with an
            ' exception.
            If n_UDP.EoF OrElse n_UDP.Fields.Item("U_IXVINOR_Next").Value.ToString = "" Then
                Throw New Exception("Service " & Service & " : numéro de dossier suivant non défini")
            End If

            If Not n_UDP.EoF Then
                nomService = n_UDP.Fields.Item("Name").Value.ToString
                codeDossier = n_UDP.Fields.Item("U_IXVINOR_Next").Value.ToString
                LongeurSuite = CInt(n_UDP.Fields.Item("U_IXVINOR_Cpt").Value)
                ' Prefix and suffix lengths always add up to 5. U_IXVINOR_Cpt must be between 0
                ' and 5, and U_IXVINOR_Next must hold at least 5 characters, or the Substring
                ' calls throw.
                LongeurPrefixe = 5 - n_UDP.Fields.Item("U_IXVINOR_Cpt").Value

                ' This reuses n_UDP on purpose, because the While condition tests this result. The
                ' service name must have at least three characters, or Substring throws.
                n_UDP.DoQuery("Select 1 from ""@IXVINOR_DOSSIER"" where ""Code"" ='" & (nomService.Substring(0, 3) & codeDossier.PadLeft(5, "0"c)).Replace("'", "''") & "'")

                If Not n_UDP.EoF Then
                    ' Worked example: with U_IXVINOR_Cpt = 3, the prefix length is 2 and the
                    ' suffix length is 3, so Next "AB007" becomes "AB" & "008" = "AB008". A suffix
                    ' of 999 becomes 1000, and PadLeft leaves it at four digits, so the stored
                    ' Next grows to six characters.
                    rs.DoQuery("Update OUDP set ""U_IXVINOR_Next""='" & (codeDossier.Substring(0, LongeurPrefixe) & (Integer.Parse(codeDossier.Substring(LongeurPrefixe, LongeurSuite)) + 1).ToString.PadLeft(LongeurSuite, "0"c)).Replace("'", "''") & "' where ""Code"" ='" & Service.Replace("'", "''") & "'")
                End If
            End If
        End While

        Dim Dos As New clsDossier
        ' Rebuilt with the same expression as the existence check, so the stored code is the one
        ' verified free.
        Dos.Code = nomService.Substring(0, 3) & codeDossier.PadLeft(5, "0"c)
        Dos.CardCode = CardCode
        Dos.CodeProjet = Projet
        ' Service, Commercial and pResponsable are converted with CInt. Non-numeric text throws
        ' before anything is added.
        Dos.Service = CInt(Service)
        Dos.Libelle = LibelleDossier
        Dos.DateDebut = Now
        ' Initial status; the callers set "O" once the order has been created.
        Dos.Status = "W"
        Dos.Commercial = CInt(Commercial)

        Dos.CodeAdresse = codeAdresse
        Dos.Adresse = adresse
        Dos.Responsable = CInt(pResponsable)
        Dos.TypeDossier = pTypeDossier
        Dos.Add()

        ' Advances Next past the code just used, with the same prefix and suffix arithmetic as the
        ' loop.
        clsOUDP.UpdateIXVINORNextInDB(Service, codeDossier.Substring(0, LongeurPrefixe) & (Integer.Parse(codeDossier.Substring(LongeurPrefixe, LongeurSuite)) + 1).ToString.PadLeft(LongeurSuite, "0"c))
        If pCreerTache Then clsSuiviTache.ImportTachesForDossierByType(Dos.Code, Dos.TypeDossier)
        ' Création des frais pour le dossier
        FraisTypes = clsFraisType.DefaultFraisTypes()
        ' Each default fee type gets one row carrying its default price, the current date and the
        ' new dossier code.
        For Each codeFrais In FraisTypes.Keys
            Fr = New clsFrais
            Fr.Dossier = nomService.Substring(0, 3) & codeDossier.PadLeft(5, "0"c)
            Fr.DateFrais = Now
            Fr.Type = codeFrais
            Fr.Prix = FraisTypes.Item(codeFrais)
            Fr.InsertInDB()
        Next

        Return Dos.Code

    End Function

    ''' <summary>
    ''' Rebuilds the project and dossier-type combos from scratch, fills the service and responsible
    ''' combos through LoadService, and loads the document series into cSouche. DisplayDesc makes
    ''' the combos show descriptions while values hold the codes.
    ''' </summary>
    Public Shared Sub LoadStaticInfos(pFormUid As String)

        Dim rs As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)

        SBOforms.Item(pFormUid).Items.Item("cProjet").DisplayDesc = True
        Dim cb As SAPbouiCOM.ComboBox = SBOforms.Item(pFormUid).Items.Item("cProjet").Specific

        ' Existing entries are cleared first so a reload does not add the same values twice.
        If cb.ValidValues.Count > 0 Then
            For Each vv As SAPbouiCOM.ValidValue In cb.ValidValues
                cb.ValidValues.Remove(vv.Value, BoSearchKey.psk_ByValue)
            Next
        End If

        Dim Projects As Dictionary(Of String, String) = clsOPRJ.ProjectsActiveOrInDossier()
        For Each Prj As String In Projects.Keys
            cb.ValidValues.Add(Prj, Projects.Item(Prj))
        Next


        SBOforms.Item(pFormUid).Items.Item("cTypeDoss").DisplayDesc = True
        cb = SBOforms.Item(pFormUid).Items.Item("cTypeDoss").Specific

        If cb.ValidValues.Count > 0 Then
            For Each vv As SAPbouiCOM.ValidValue In cb.ValidValues
                cb.ValidValues.Remove(vv.Value, BoSearchKey.psk_ByValue)
            Next
        End If

        Dim TypesDossiers As Dictionary(Of String, String) = clsDossierType.DossierTypes()
        For Each Prj As String In TypesDossiers.Keys
            cb.ValidValues.Add(Prj, TypesDossiers.Item(Prj))
        Next

        LoadService(pFormUid, "cService", "cRespons")

        SBOforms.Item(pFormUid).Items.Item("cSouche").DisplayDesc = True
        cb = SBOforms.Item(pFormUid).Items.Item("cSouche").Specific
        ' Series are loaded for add mode. The "-1" entry is then removed, and its absence is
        ' silently ignored.
        cb.ValidValues.LoadSeries("17", SAPbouiCOM.BoSeriesMode.sf_Add)
        Try
            cb.ValidValues.Remove("-1", BoSearchKey.psk_ByValue)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Builds a sales order from a quotation. It copies user fields and links each line to its
    ''' source quotation line with the same quantity. It copies line expenses, special-line types
    ''' and header expenses with their base references. It sets both dates to now and the due date
    ''' to DueDate, and applies the series when given. It returns the DI Add result (0 on success;
    ''' the caller reads GetLastErrorDescription otherwise) and throws if the quotation cannot be
    ''' loaded.
    ''' </summary>
    Public Shared Function TransformeDevisCommande(docEntry As String, DueDate As Date, Optional souche As String = Nothing) As Integer

        Dim LineCount, i, j, k As Integer
        Dim doc, cde As Documents
        Dim errTransfert As Integer
        Dim DocXMLString As New XmlDocument
        Dim DocArray As New ArrayList
        Dim NbDepenses As Integer = 0

        ' These settings are made on the shared company object, so they stay in force for any
        ' later XML calls on it.
        SBOcomp.XmlExportType = BoXmlExportTypes.xet_ExportImportMode

        SBOcomp.XMLAsString = True

        doc = SBOcomp.GetBusinessObject(BoObjectTypes.oQuotations)
        cde = SBOcomp.GetBusinessObject(BoObjectTypes.oOrders)

        If doc.GetByKey(docEntry) Then
            DI.UserFieldsCopy(doc, cde, True)
            ' The current order line is filled first, and a new line is added only while the order
            ' has fewer lines than the quotation. With 3 quotation lines, counts go 1→2, 2→3, and
            ' no trailing empty line is added.
            For i = 0 To doc.Lines.Count - 1 Step 1
                doc.Lines.SetCurrentLine(i)
                cde.Lines.BaseType = 23
                cde.Lines.BaseLine = doc.Lines.LineNum
                cde.Lines.BaseEntry = doc.DocEntry
                cde.Lines.Quantity = doc.Lines.Quantity
                DI.UserFieldsCopy(doc.Lines, cde.Lines, True)
                ' NbDepenses is reset for each line, so the first kept expense of every line
                ' fills that line's initial slot, and every later one calls Add first.
                NbDepenses = 0
                For k = 0 To doc.Lines.Expenses.Count - 1
                    doc.Lines.Expenses.SetCurrentLine(k)

                    ' ExpenseCode is compared with Nothing, that is 0, so expense entries with
                    ' code 0 are skipped.
                    If doc.Lines.Expenses.ExpenseCode <> Nothing Then
                        If NbDepenses <> 0 Then cde.Lines.Expenses.Add()
                        cde.Lines.Expenses.LineNumber = cde.Lines.LineNum
                        cde.Lines.Expenses.BaseGroup = doc.Lines.Expenses.GroupCode
                        cde.Lines.Expenses.GroupCode = doc.Lines.Expenses.GroupCode
                        NbDepenses += 1
                    End If
                Next
                If cde.Lines.Count <> doc.Lines.Count Then
                    cde.Lines.Add()
                End If
            Next

            ' Same fill-then-add pattern as the item lines: 2 special lines give exactly 2 order
            ' special lines.
            For i = 0 To doc.SpecialLines.Count - 1
                doc.SpecialLines.SetCurrentLine(i)
                cde.SpecialLines.LineType = doc.SpecialLines.LineType
                If cde.SpecialLines.Count <> doc.SpecialLines.Count Then
                    cde.SpecialLines.Add()
                End If
            Next
            ' Reset for the header expenses, which follow the same first-slot-then-Add rule as
            ' line expenses.
            NbDepenses = 0
            For i = 0 To doc.Expenses.Count - 1
                doc.Expenses.SetCurrentLine(i)
                If doc.Expenses.ExpenseCode <> Nothing Then
                    If NbDepenses <> 0 Then cde.Expenses.Add()
                    cde.Expenses.BaseDocEntry = doc.DocEntry
                    cde.Expenses.BaseDocLine = doc.Expenses.LineNum
                    cde.Expenses.BaseDocType = doc.DocObjectCode
                    NbDepenses += 1
                End If
            Next
            cde.DocDate = Now
            cde.TaxDate = Now
            cde.DocDueDate = DueDate
            cde.GetAsXML()
            ' The series is given as text and converted on assignment to the numeric Series
            ' property.
            If souche IsNot Nothing Then cde.Series = souche
            Return cde.Add
        Else
            Throw New Exception("Entry devis " & docEntry.ToString & " inaccessible")
        End If
    End Function

    ''' <summary>
    ''' Applies only when the company restricts orders. It reads credit and debt figures for the
    ''' quotation from a database function and the quotation's currency. For each enabled
    ''' restriction with a negative figure, it adds a line to a message. It then asks whether to
    ''' continue and returns False only when the user answers "Non". If the function returns
    ''' anything other than exactly one row, the method returns True without asking.
    ''' </summary>
    Private Shared Function CheckRestrictionsQuotation(pQUTDocEntry As Integer) As Boolean
        Dim Service As CompanyService = SBOcomp.GetCompanyService
        Dim AdminInfo As AdminInfo = Service.GetAdminInfo
        Dim RestrictOrders As Boolean

        If AdminInfo.RestrictOrders = SAPbobsCOM.BoYesNoEnum.tYES Then
            'Récupérer les infos si la commande dépasse le crédit du client
            Dim CreditRestriction As Boolean = AdminInfo.CreditRestriction = SAPbobsCOM.BoYesNoEnum.tYES
            Dim CommitmentRestriction As Boolean = AdminInfo.CommitmentRestriction = SAPbobsCOM.BoYesNoEnum.tYES
            Dim MsgToShow As String

            Dim strSQL As String = "SELECT ""CardCode"", ""CardName"", ""CalculCredit"", ""CalculDebt"" FROM ""OPT1_fn_SD1_AssValidationCmd_MsgRestrictions""(" & ValClean(pQUTDocEntry) & ")"
            Dim dtDatas As System.Data.DataTable = ADOTools.QueryToDataTable(ADOcnSBO, strSQL, "")

            strSQL = "SELECT ""CardCode"", ""CardName"", ""DocCur"" FROM ""OQUT"" WHERE ""DocEntry"" = " & ValClean(pQUTDocEntry)
            Dim dtDocuments As System.Data.DataTable = ADOTools.QueryToDataTable(ADOcnSBO, strSQL, "")

            If dtDatas.Rows.Count = 1 Then
                MsgToShow = ""
                If CreditRestriction Then
                    Dim CalculCredit As Double = CType(dtDatas.Rows(0).Item("CalculCredit"), Double)
                    ' A negative figure means the limit is exceeded. The absolute value is
                    ' reported: -250 is shown as an overrun of 250 in the document currency.
                    If CalculCredit < 0 Then
                        MsgToShow += GetMsgRestrictions(CType(dtDatas.Rows(0).Item("CardCode"), String), CType(dtDatas.Rows(0).Item("CardName"), String), Math.Abs(CalculCredit), CType(dtDocuments.Rows(0).Item("DocCur"), String), en_MsgRestrictionMethod.Credit)
                    End If
                End If
                If CommitmentRestriction Then
                    Dim CalculDebt As Double = CType(dtDatas.Rows(0).Item("CalculDebt"), Double)
                    If CalculDebt < 0 Then
                        ' A newline separates the credit and debt messages when both apply.
                        If MsgToShow <> "" Then MsgToShow += ControlChars.NewLine
                        MsgToShow += GetMsgRestrictions(CType(dtDatas.Rows(0).Item("CardCode"), String), CType(dtDatas.Rows(0).Item("CardName"), String), Math.Abs(CalculDebt), CType(dtDocuments.Rows(0).Item("DocCur"), String), en_MsgRestrictionMethod.Debt)
                    End If
                End If

                If MsgToShow <> "" Then
                    ' MessageBox returns the 1-based index of the clicked button, so 2 is "Non".
                    If SBOapp.MessageBox(MsgToShow & ControlChars.NewLine & "Voulez-vous poursuivre ?", 1, "Oui", "Non") = 2 Then Return False
                End If

            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Selects which limit is named in the restriction message.
    ''' </summary>
    Private Enum en_MsgRestrictionMethod
        Credit
        Debt
    End Enum

    ''' <summary>
    ''' Builds a message of the form "CODE - Name" a dépassé le plafond de crédit (or la limite
    ''' d'engagement) de &lt;amount&gt; &lt;currency&gt;. The amount is formatted by SBObob
    ''' Format_MoneyToString at price precision, taken from the first field of the returned
    ''' recordset.
    ''' </summary>
    Private Shared Function GetMsgRestrictions(pCardCode As String, pCardName As String, pPrice As Double, pCurrency As String, pMethod As en_MsgRestrictionMethod)
        Dim strMsg As String
        Dim sboBOB As SBObob = SBOComp.GetBusinessObject(BoObjectTypes.BoBridge)
        strMsg = """" & pCardCode & " - " & pCardName & """ a dépassé "
        Select Case pMethod
            Case en_MsgRestrictionMethod.Credit
                strMsg += "le plafond de crédit "
            Case en_MsgRestrictionMethod.Debt
                strMsg += "la limite d'engagement "

        End Select

        strMsg += "de " & sboBOB.Format_MoneyToString(pPrice, BoMoneyPrecisionTypes.mpt_Price).Fields.Item(0).Value.ToString & " " & pCurrency

        Return strMsg
    End Function

    ''' <summary>
    ''' Runs the configured query ASSVCSQL for one quotation and copies the first row into the
    ''' form's user data sources. Each column is written to the data source whose UID equals the
    ''' column name, so an unknown alias makes Item throw. That error, like any other here, only
    ''' goes to the status bar.
    ''' </summary>
    Private Shared Sub LoadDataFromParams(pformUID As String, DocEntry As String)

        Dim frmMe As SAPbouiCOM.Form = SBOforms.Item(pformUID)
        ' Nothing is loaded when the service combo is disabled.
        If Not frmMe.Items.Item("cService").Enabled Then Exit Sub

        Using DI As New BusinessObjectManager(SBOcomp)
            Dim strSQL As String = clsParamGeneraux.ASSVCSQL
            If strSQL <> "" Then
                Dim rs As Recordset = DI.GetBusinessObject(BoObjectTypes.BoRecordset)

                Try

                    ' When IsB1HVersion is True, the @DocEntry token is replaced textually.
                    ' Otherwise a declare/set header is prepended so the query can use @DocEntry
                    ' as a variable: DocEntry 42 gives "Declare @DocEntry as int", "Set @DocEntry
                    ' =42", then the query.
                    If IsB1HVersion Then
                        strSQL = strSQL.Replace("@DocEntry", CInt(DocEntry).ToString)
                    Else
                        strSQL = "Declare @DocEntry as int" & vbNewLine & "Set @DocEntry =" & CInt(DocEntry).ToString & vbNewLine & strSQL
                    End If
                    rs.DoQuery(strSQL)

                    Dim i As Integer

                    If Not rs.EoF Then
                        ' Only the first row is used; further rows are ignored.
                        For i = 0 To rs.Fields.Count - 1 Step 1
                            frmMe.DataSources.UserDataSources.Item(rs.Fields.Item(i).Name).ValueEx = rs.Fields.Item(i).Value.ToString
                        Next
                    End If

                Catch ex As Exception
                    SetStatusBarMessage("SD-One : LoadDataFromParams : " & ex.Message, 5, True)
                End Try

                ' The recordset is released explicitly as a COM object after use, whether or not
                ' the query succeeded.
                Runtime.InteropServices.Marshal.ReleaseComObject(rs)
            End If
        End Using

    End Sub

End Class
