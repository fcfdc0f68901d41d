' Saves the dossier edited on the form, either creating it or updating an existing one, and builds
' its code from a department counter unless the code is entered manually. SaveDossier validates
' input, fills a clsDossier from the form's user data sources and dynamic user fields, then calls
' Add or Update. LoadCodeDossier supplies each candidate code during creation. After creation it
' adds default fees, takes the form out of add mode and, when the form came from a sales order,
' writes the new code onto that order; after an update it saves follow-up and fee data before
' reloading.
Imports IXVINOR_SBOClass.SBOTools
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports IXVINOR_ClassLib.Objets
Imports SD_One_Tools

Partial Public Class frmDossier

#Region "Methods"

#Region "Save Dossier"
    ''' <summary>
    ''' Returns True only when the dossier is stored. A validation failure, an inaccessible dossier
    ''' or a failed follow-up save returns False. Any exception is logged and also yields False,
    ''' because the function ends without a return value. The form mode chooses add or update and is
    ''' read again after saving.
    ''' </summary>
    Private Function SaveDossier() As Boolean
        Dim lRetCode As Integer
        Dim MonDate As DateTime = Now
        Dim requete As String
        Dim rs As Recordset
        Dim Rs2 As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        Dim j As Integer
        Dim newval As String

        Dim oDos As clsDossier
        Dim DataUser As UserDataSources = SboUserDataSources

        Try
            rs = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            Dim Rs3 As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)


            ' CheckSaisie returns the name of the first missing field, or an empty string when
            ' input is complete; nothing is written before this passes.
            newval = CheckSaisie()
            If newval <> String.Empty Then
                SBOapp.MessageBox("Veuillez renseigner une information dans le champ " & newval)
                Return False
            End If


            If SboForm.Mode <> BoFormMode.fm_ADD_MODE Then
                Try
                    ' Any exception from loading the code shown in tCodeDos is reported as an
                    ' inaccessible dossier.
                    oDos = New clsDossier(CType(SboFormItems.Item("tCodeDos").Specific, EditText).Value.ToString())
                Catch ex As Exception
                    SBOapp.MessageBox("Impossible de mettre à jour le dossier : " & "Dossier inaccessible")
                    Return False
                End Try
            Else
                oDos = New clsDossier()
                ' When cManDoss is checked, the code typed in tNewDos is used as is and no counter
                ' is touched.
                If Not SboFormItems.Item("cManDoss").Specific.checked() Then
                    ' In order-creation mode too the code comes from the counter, so it advances.
                        ' The first pass always runs because the code starts empty. Each pass
                        ' takes the department's next number and advances the counter, so a number
                        ' is used up even when its code turns out to be free. The loop repeats
                        ' while a dossier with that code already exists.
                        While oDos.Code = "" OrElse rs.EoF = False
                            LoadCodeDossier()
                            oDos.Code = CType(SboFormItems.Item("tNewDos").Specific, EditText).Value.ToString()
                            ' rs is queried again at the end of each pass, so the loop condition
                            ' tests the dossier lookup, not this department row.
                            rs.DoQuery("Select * from OUDP where ""Code"" ='" & Replace(DataUser.Item("Service").ValueEx(), "'", "''") & "'")
                            If Not rs.EoF() Then
                                j = CInt(rs.Fields.Item("U_IXVINOR_Cpt").Value)
                                ' U_IXVINOR_Cpt is the width of the number at the end of a
                                ' five-character U_IXVINOR_Next, and the first 5 - Cpt characters
                                ' are kept. Example: Cpt 3 and Next "AB007" give offset 2 and
                                ' write back "AB" & "008" = "AB008". A Next shorter than five
                                ' characters makes Substring throw, which ends the save through
                                ' the outer Catch.
                                Dim offset As Integer = CInt(5 - rs.Fields.Item("U_IXVINOR_Cpt").Value)
                                requete = "Update OUDP set ""U_IXVINOR_Next""='" & rs.Fields.Item("U_IXVINOR_Next").Value.ToString().Substring(0, offset) & (Integer.Parse(rs.Fields.Item("U_IXVINOR_Next").Value.ToString().Substring(offset, j)) + 1).ToString().PadLeft(j, "0"c) & "' where ""Code"" ='" & Replace(DataUser.Item("Service").ValueEx(), "'", "''") & "'"
                                Rs2.DoQuery(requete)
                            End If
                            rs.DoQuery("Select 1 from ""@IXVINOR_DOSSIER"" where ""Code"" ='" & StrClean(oDos.Code, False) & "'")
                        End While
                Else
                    oDos.Code = CType(SboFormItems.Item("tNewDos").Specific, EditText).Value.ToString()
                End If
            End If

            oDos.CardCode = DataUser.Item("CodeCli").ValueEx()
            ' The contact is matched on the customer and on its number compared as text; with no
            ' match, ContactCode and Contact keep their earlier values.
            Rs3.DoQuery("select ""CntctCode"", ""Name"" FROM OCPR where ""CardCode""='" & StrClean(DataUser.Item("CodeCli").ValueEx(), False) & "' and Cast(""CntctCode"" as varchar(10))='" & StrClean(DataUser.Item("Contact").ValueEx, False) & "'")
            If Not Rs3.EoF Then
                oDos.ContactCode = Rs3.Fields.Item(0).Value().ToString()
                oDos.Contact = Rs3.Fields.Item(1).Value().ToString()
            End If
            oDos.Libelle = DataUser.Item("LibDos").ValueEx()
            oDos.Descriptif = DataUser.Item("Descript").ValueEx()
            oDos.Status = DataUser.Item("Status").ValueEx()
            oDos.CodeAdresse = DataUser.Item("CodeAdr").ValueEx()
            oDos.Adresse = DataUser.Item("Adresse").ValueEx()
            oDos.DateDebut = DStr2Date(DataUser.Item("DebDos").ValueEx())
            oDos.DateFin = DStr2Date(DataUser.Item("FinDos").ValueEx())
            oDos.CodeProjet = DataUser.Item("Projet").ValueEx()
            ' CInt fails on an empty or non-numeric value, which aborts the save through the outer
            ' Catch.
            oDos.Commercial = CInt(DataUser.Item("Commerc").ValueEx())
            oDos.Responsable = CInt(DataUser.Item("Respons").ValueEx())
            oDos.Service = CInt(DataUser.Item("Service").ValueEx)
            oDos.TypeDossier = DataUser.Item("TypeDoss").ValueEx
            oDos.Retenue = SBOVal(SboFormItems.Item("tRetenue").Specific.String)
            oDos.DateRetenue = DStr2Date(DataUser.Item("DateRete").ValueEx())
            oDos.AchSto = DataUser.Item("ValAchat").ValueEx()
            oDos.ActClot = DataUser.Item("ValActClot").ValueEx()
            oDos.ActEnCour = DataUser.Item("ValActCour").ValueEx()
            oDos.FraisInt = DataUser.Item("ValFrais").ValueEx()

            ' Keys are read from 0 to Count - 1, so they must run consecutively from zero. A field
            ' is copied when it is editable, or when it is mandatory and the dossier is new, so
            ' mandatory read-only fields are set only at creation.
            Dim ListOfField As Dictionary(Of Integer, clsDossier.ZuDossier) = clsDossier.GetListOfZuDossier()
            Dim n As Integer
            Dim fieldName As String

            For n = 0 To ListOfField.Count - 1
                If ListOfField.Item(n).IsReadOnly = "N" OrElse (ListOfField.Item(n).NotNull = "Y" And SboForm.Mode = BoFormMode.fm_ADD_MODE) Then
                    fieldName = ListOfField.Item(n).Name
                    ' Data source and item names are cut to ten characters: field "Montant" reads
                    ' source "U_Montant" and item "EDITMontan", while the user field key keeps
                    ' "U_Montant". Dates go through DStr2Date, amounts are parsed from the item's
                    ' displayed string, and other types are copied raw.
                    If DataUser.Item(Left("U_" & fieldName, 10)).DataType = BoDataType.dt_DATE Then
                        oDos.userfields.Item("U_" & fieldName) = DStr2Date(DataUser.Item(Left("U_" & fieldName, 10)).ValueEx)
                    Else
                        If DataUser.Item(Left("U_" & fieldName, 10)).DataType = BoDataType.dt_SUM Then
                            oDos.userfields.Item("U_" & fieldName) = SBOVal(SboFormItems.Item(Left("EDIT" & fieldName, 10)).Specific.String)
                        Else
                            oDos.userfields.Item("U_" & fieldName) = DataUser.Item(Left("U_" & fieldName, 10)).ValueEx
                        End If
                    End If
                End If
            Next

            If SboForm.Mode <> BoFormMode.fm_ADD_MODE Then
                oDos.Update()               '' UPDATE
            Else
                oDos.Add()
            End If

            If lRetCode <> 0 Then
                SBOapp.MessageBox("Impossible d'enregistrer le dossier : " & SBOcomp.GetLastErrorDescription())
                Return False
            End If

            If SboForm.Mode = BoFormMode.fm_ADD_MODE Then
                ' One fee row is inserted for each fee type flagged U_Default = 'Y', dated now and
                ' priced at its base price.
                rs.DoQuery("select * from ""@IXVINOR_FRAISTYPE"" where ""U_Default""='Y'")
                Dim GoDefault As Boolean = False
                While Not rs.EoF
                    GoDefault = True
                    Dim NewFraisDef As New clsFrais
                    NewFraisDef.Dossier = oDos.Code
                    NewFraisDef.DateFrais = Now
                    NewFraisDef.Type = rs.Fields.Item("Code").Value.ToString()
                    NewFraisDef.Prix = CDbl(rs.Fields.Item("U_PrixBase").Value)
                    NewFraisDef.InsertInDB()
                    rs.MoveNext()
                End While
                ' Authorization level "F" leaves the form editable in OK mode; any other level
                ' switches it to view mode.
                If HasAuth("IXVINOR_Dossier") = "F" Then                                 'RAZ du Mode Form
                    SboForm.Mode = BoFormMode.fm_OK_MODE
                Else
                    SboForm.Mode = BoFormMode.fm_VIEW_MODE
                End If
                If GoDefault Then
                    SBOapp.MessageBox("Le dossier a été créé avec les frais par défaut. Vous devriez les compléter.")
                Else
                    SBOapp.SetStatusBarMessage("Dossier créé avec succés.")                                     'Message d'info
                End If
                LoadDossier(oDos.Code, False)                                                      'Rechargement du document
                SboFormItems.Item("cManDoss").Visible = False                                       'Traitement pour les modes
                SboFormItems.Item("tNewDos").Visible = False
                SboFormItems.Item("tCodeDos").Visible = True
                ' modeCrea "Y" means the form was opened from the sales order whose DocEntry is in
                ' docEntry, so the code goes on its header and each line. A failed order update
                ' only shows a status message, and the save still returns True.
                If SboUserDataSources.Item("modeCrea").ValueEx = "Y" Then
                    Dim oOrder As Documents = SBOcomp.GetBusinessObject(BoObjectTypes.oOrders)
                    oOrder.GetByKey(CInt(SboUserDataSources.Item("docEntry").ValueEx))
                    oOrder.UserFields.Fields.Item("U_IXVINOR_Dossier").Value = oDos.Code
                    Dim lines As Document_Lines = oOrder.Lines
                    Dim i As Integer = 0
                    For i = 0 To lines.Count - 1
                        lines.SetCurrentLine(i)
                        lines.UserFields.Fields.Item("U_IXVINOR_Dossier").Value = oDos.Code
                    Next
                    lRetCode = oOrder.Update()
                    If lRetCode <> 0 Then
                        SetStatusBarMessage("La mise à jour de la commande à échouer.", BoMessageTime.bmt_Long, True)
                    End If
                End If
                Return True
            Else
                ' The dossier is already updated when SaveSuivi runs, so False here keeps those
                ' changes but skips the fee save and the reload.
                If Not SaveSuivi(False) Then
                    Return False
                End If
                LoadSuivi("")
                SaveFrais()
                SboForm.Freeze(True)
                LoadDossier(oDos.Code, False)
                SboForm.Freeze(False)
                SBOapp.SetStatusBarMessage("Dossier mis à jour avec succés.")
                Return True
            End If

        Catch ex As Exception
            LogError("frmDossier.SaveDossier", ex)
        End Try

    End Function
#End Region


#Region "LoadCodeDossier"

    ''' <summary>
    ''' Writes a candidate code into the CodeDos data source: the department's first three Name
    ''' characters followed by its current U_IXVINOR_Next. It only reads the counter; SaveDossier
    ''' advances it. Nothing happens in manual mode or when no department matches, and a Name
    ''' shorter than three characters throws and is only logged.
    ''' </summary>
    Private Sub LoadCodeDossier()
        Try
            Dim datework As DateTime = Now
            Dim oRecordSet As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            If Not SboFormItems.Item("cManDoss").Specific.checked() Then
                oRecordSet.DoQuery("Select * from OUDP where Cast(""Code"" as nvarchar)='" & Replace(SboUserDataSources.Item("Service").ValueEx(), "'", "''") & "' ")
                If Not oRecordSet.EoF() Then
                    Dim j As Integer = CInt(oRecordSet.Fields.Item("U_IXVINOR_Cpt").Value)
                    Dim offset As Integer = CInt(5 - oRecordSet.Fields.Item("U_IXVINOR_Cpt").Value)
                    SboUserDataSources.Item("CodeDos").ValueEx = oRecordSet.Fields.Item("Name").Value.ToString().Substring(0, 3) & oRecordSet.Fields.Item("U_IXVINOR_Next").Value.ToString()
                End If                             'end of if
            End If 'manual
        Catch ex As Exception
            LogError("frmDossier.LoadCodeDossier", ex)
        End Try

    End Sub
#End Region

#End Region

End Class
