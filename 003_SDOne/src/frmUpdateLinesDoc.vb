' Copies the header folder field `U_IXVINOR_Dossier` onto document lines whose own field is blank,
' for the sales, purchasing and/or stock families ticked on the form. It can be limited to one
' folder code. `Load` creates the form from frmUpdateLinesDoc.srf under a unique UID. `ItemEvent`
' passes the "tCodeDoss" text to `UpdateDocLines` when "bUpdate" is pressed, and closes the form
' only when the update returns True. `UpdateDocLines` builds a map of table codes and a
' confirmation message, then runs a check query and an update per code against the line table
' (code + "1") joined to its header table ("O" + code). With no folder code, it also clears the
' field wherever a header holds "RAZ".
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_SBOClass
Imports System.Xml
Public Class frmUpdateLinesDoc
    ''' <summary>
    ''' Incremented for each form opened and never reset, giving IXVINOR_Upd0, IXVINOR_Upd1, and so
    ''' on.
    ''' </summary>
    Private Shared IXVINOR_UpdateLines As Integer = 0

#Region "Chargement"
    Public Shared Sub Load()
        Dim MyFormUID As String
        Dim MyFormCreationParams As SAPbouiCOM.FormCreationParams
        Dim Dtmp1 As DateTime = Now
        Dim XMLDoc As New XmlDocument

        Try
            MyFormUID = "IXVINOR_Upd" + IXVINOR_UpdateLines.ToString
            IXVINOR_UpdateLines += 1
            XmlDoc = SBOTools.LoadAndCleanSRF(AppPath & "frmUpdateLinesDoc.srf")
            MyFormCreationParams = SBOapp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_FormCreationParams)
            MyFormCreationParams.XmlData = XmlDoc.InnerXml
            MyFormCreationParams.UniqueID = MyFormUID
            SBOapp.Forms.AddEx(MyFormCreationParams)
            SBOTools.FormLoadSettings("SD-One", MyFormUID, True, False, "")
        Catch ex As Exception
            LogError("frmUpdateLinesDoc.Load", ex)
        End Try
    End Sub
#End Region

#Region "Evènement"
    Public Shared Sub ItemEvent(ByVal pformUid As String, ByVal pevent As SAPbouiCOM.ItemEvent)
        If pevent.BeforeAction = False Then
            Select Case pevent.EventType
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    If pevent.ItemUID = "bUpdate" Then
                        ' On False (user answered "Non" or an exception was caught), the form
                        ' stays open so the user can retry.
                        If UpdateDocLines(SBOforms.Item(pformUid).Items.Item("tCodeDoss").Specific.String, pformUid) Then
                            SBOforms.Item(pformUid).Close()
                        End If
                    End If

            End Select
        End If
    End Sub
#End Region

#Region "Traitement"
    Public Shared Function UpdateDocLines(ByVal CodeDossier As String, ByVal pformUid As String)
        ' Maps a table-code suffix to its label, e.g. "INV" gives lines INV1 and header OINV.
        ' `Hashtable` enumeration does not follow insertion order, so tables are processed in no
        ' fixed order.
        Dim oTables As New Hashtable
        Dim oRset As SAPbobsCOM.Recordset = Nothing
        Dim FBIDialog As Form1 = Nothing
        Dim sMsg As String
        ' Counts the ticked families; it decides between " pour les documents ..." for the first
        ' family and ", ..." for the following ones.
        Dim idx As Integer = 0

        Try
            sMsg = "Vous allez mettre à jour les dossiers des lignes de documents avec ceux renseigné dans l'entête"
            If SBOforms.Item(pformUid).DataSources.UserDataSources.Item("Vte").ValueEx = "Y" Then
                sMsg &= " pour les documents de ventes"
                idx += 1
                oTables.Add("QUT", "Devis")
                oTables.Add("RDR", "Commandes client")
                oTables.Add("DLN", "Livraisons client")
                oTables.Add("RDN", "Retours client")
                oTables.Add("INV", "Factures client")
                oTables.Add("RIN", "Avoirs client")
                oTables.Add("DPI", "Acomptes client")
            End If
            If SBOforms.Item(pformUid).DataSources.UserDataSources.Item("Ach").ValueEx = "Y" Then
                If idx = 0 Then
                    sMsg &= " pour les documents d'achats"
                Else
                    sMsg &= ", d'achats"
                End If
                idx += 1
                oTables.Add("POR", "Commandes fournisseur")
                oTables.Add("PDN", "Entrées de marchandises")
                oTables.Add("RPD", "Retours fournisseur")
                oTables.Add("PCH", "Factures fournisseur")
                oTables.Add("RPC", "Avoirs fournisseur")
                oTables.Add("DPO", "Acomptes fournisseur")
            End If
            If SBOforms.Item(pformUid).DataSources.UserDataSources.Item("Sto").ValueEx = "Y" Then
                If idx = 0 Then
                    sMsg &= " pour les documents de stocks"
                Else
                    sMsg &= ", de stocks"
                End If
                idx += 1
                oTables.Add("WTR", "Transferts de stock")
                oTables.Add("IGN", "Entrées de stock")
                oTables.Add("IGE", "Sorties de stock")
            End If
            ' Turns the last comma into " et". For example, "de ventes, d'achats, de stocks" gets
            ' " et" after that comma, giving "d'achats, et de stocks", and removing the comma
            ' gives "d'achats et de stocks".
            If idx > 1 Then
                Dim id As Integer = sMsg.LastIndexOf(",")
                sMsg = sMsg.Insert(id + 1, " et")
                sMsg = sMsg.Remove(id, 1)
            End If
            ' An empty code means every folder: lines are filled from any header whose folder is
            ' non-empty.
            If CodeDossier <> "" Then
                sMsg &= " pour le dossier " & CodeDossier
            End If
            sMsg &= ". Confirmez-vous cette mise à jour?"

            ' `MessageBox` returns the 1-based index of the clicked button, so 2 is "Non" and
            ' nothing is updated.
            If SBOapp.MessageBox(sMsg, 1, "Oui", "Non", "") = 2 Then
                Return False
            End If
            FBIDialog = New Form1
            FBIDialog.ShowInTaskbar = False
            FBIDialog.Show()

            fSplash = New IXVINOR_Waiter.clsWaiter
            fSplash.Show("Mise à jour des documents ...", "CC")
            ' 91 rounds of `DoEvents` with a 10 ms sleep let pending window messages be handled,
            ' about 0.9 s, before the blocking queries start.
            For i As Integer = 0 To 90
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(10)
            Next


            AppPath = String.Concat(System.Windows.Forms.Application.StartupPath, "\")
            oRset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' If no family is ticked, the loop does nothing; True is still returned, but no
            ' success message is shown.
            For Each item As String In oTables.Keys
                ' This existence check counts lines with a blank folder whose header has a
                ' non-empty folder, or the requested one, so the `UPDATE` runs only when something
                ' would change.
                If CodeDossier = "" Then
                    oRset.DoQuery("Select 1 from " & item & "1 where COALESCE(""U_IXVINOR_Dossier"",'')=''" &
                                  " and ""DocEntry"" in( select ""DocEntry"" from O" & item & " where " & _
                                  " COALESCE(""U_IXVINOR_Dossier"",'')<>'' )")
                Else
                    oRset.DoQuery("Select 1 from " & item & "1 where COALESCE(""U_IXVINOR_Dossier"",'')=''" &
                                  " and ""DocEntry"" in( select ""DocEntry"" from O" & item & " where " & _
                                  " COALESCE(""U_IXVINOR_Dossier"",'')='" & StrClean(CodeDossier, False) & "' )")
                End If

                If Not oRset.EoF Then
                    fSplash.SetMessage("Mise à jour des documents ..." & vbNewLine & "Traitement des " & oTables(item).ToString)
                    If CodeDossier = "" Then
                        ' Only blank line values are overwritten, so lines already holding another
                        ' folder keep it.
                        oRset.DoQuery("UPDATE T1 Set T1.""U_IXVINOR_Dossier""=T2.""U_IXVINOR_Dossier"" from " & item & "1 T1" & _
                                      " Inner join O" & item & " T2 on T1.""DocEntry""=T2.""DocEntry"" where COALESCE(T1.""U_IXVINOR_Dossier"",'')=''" & _
                                      " and  COALESCE(T2.""U_IXVINOR_Dossier"",'')<>''")
                    Else
                        oRset.DoQuery("UPDATE T1 Set T1.""U_IXVINOR_Dossier""=T2.""U_IXVINOR_Dossier"" from " & item & "1 T1" & _
                                     " Inner join O" & item & " T2 on T1.""DocEntry""=T2.""DocEntry"" where COALESCE(T1.""U_IXVINOR_Dossier"",'')=''" & _
                                     " and  COALESCE(T2.""U_IXVINOR_Dossier"",'')='" & StrClean(CodeDossier, False) & "'")
                    End If
                    System.Threading.Thread.Sleep(1000)
                End If

                ' The "RAZ" reset runs only when no folder code was given. It matches
                ' case-insensitively and treats NULL as blank.
                If CodeDossier = "" Then
                    oRset.DoQuery("select ""DocEntry"" from O" & item & " where  UPPER(COALESCE(""U_IXVINOR_Dossier"" ,''))='RAZ' ")
                    If Not oRset.EoF Then
                        fSplash.SetMessage("Mise à jour des documents ..." & vbNewLine & "Traitement des " & oTables(item).ToString)
                        ' Lines are cleared before headers because the line update selects headers
                        ' still holding "RAZ"; reversing the order would leave the lines
                        ' untouched.
                        oRset.DoQuery("UPDATE " & item & "1 Set ""U_IXVINOR_Dossier""='' where ""DocEntry"" in(select ""DocEntry"" from O" & item & " where " & _
                                      " UPPER(COALESCE(""U_IXVINOR_Dossier"" ,''))='RAZ')  ")
                        oRset.DoQuery("UPDATE O" & item & " Set ""U_IXVINOR_Dossier""='' where UPPER(COALESCE(""U_IXVINOR_Dossier"" ,''))='RAZ'  ")
                        System.Threading.Thread.Sleep(1000)
                    End If
                End If
            Next
            fSplash.Close()
            ' Success is reported only when at least one family was ticked.
            If oTables.Count > 0 Then
                SBOTools.StatusBarSetText("Mise à jour des lignes de document effectuée.", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
            End If
            Return True

        Catch ex As Exception
            fSplash.Close()

            SBOapp.SetStatusBarMessage("Une exception s'est produite lors de la mise à jour des lignes de documents : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Return False
        Finally
            ' The `Recordset` is a COM object and is released explicitly. `FBIDialog` is closed on
            ' both the success and the error paths; it is still Nothing if the user declined.
            If oRset IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oRset)
            If FBIDialog IsNot Nothing Then FBIDialog.Close()
        End Try
    End Function
#End Region

End Class
