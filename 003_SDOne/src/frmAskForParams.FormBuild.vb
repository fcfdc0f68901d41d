''' <summary>
''' Builds the parameter form of a report: one label and one field per parameter (a combo when
''' the parameter file gives a SELECT for it), the report file in "RPT" and the button bImprime.
''' </summary>
Partial Class frmAskForParams

    Private Sub New(ByVal title As String, ByVal rptFile As String, ByVal paramFile As String, ByVal params As Collection, ByVal paramType As Hashtable, ByVal dossier As String)
        ' Each new form takes the next counter value, so its UID (IXVINOR_Prm1, IXVINOR_Prm2, …)
        ' never clashes with a parameter form that is still open.
        IXVINOR_ParamForImp += 1
        FormUID = "IXVINOR_Prm" & IXVINOR_ParamForImp.ToString
        ParamList = New Hashtable
        ParamValidValues = New Hashtable
        Dim Etiquettes As New Hashtable
        ' With no parameter file, both lookups stay empty, so every label shows the raw name and
        ' every field is a plain edit.
        If paramFile <> "" Then
            ParamValidValues = LoadValidValues(paramFile)
            Etiquettes = LoadEtiquettes(paramFile)
        End If

        Dim fcp As SAPbouiCOM.FormCreationParams = SBOapp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_FormCreationParams)
        fcp.UniqueID = FormUID
        fcp.FormType = "IXVINOR_AskParams"
        ' The form is created hidden and only shown once all its items exist.
        fcp.XmlData = "<Application><forms><action type=""add""><form FormType=""IXVINOR_AskParams"" uid=""" & FormUID & """ visible=""0"" left=""300"" top=""150""/></action></forms></Application>"
        SBOForm = SBOapp.Forms.AddEx(fcp)
        SBOForm.Title = title
        SBOForm.DataSources.UserDataSources.Add("RPT", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
        SBOForm.DataSources.UserDataSources.Item("RPT").ValueEx = rptFile

        Dim lTop As Integer = 10
        Dim i As Integer = 0
        Dim oItem As SAPbouiCOM.Item
        For Each nom As String In params
            i += 1
            Dim uid As String = "P" & i.ToString
            ' Labels and values are looked up by trimmed upper-case name, so " codeDos " matches
            ' CODEDOS; paramType is still indexed by the raw name.
            Dim cle As String = nom.Trim.ToUpper
            oItem = SBOForm.Items.Add("L" & i.ToString, SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Left = 10 : oItem.Top = lTop : oItem.Width = 150
            oItem.Specific.Caption = If(Etiquettes.ContainsKey(cle), Etiquettes.Item(cle), nom)

            Dim lType As String = paramType.Item(nom).ToString
            Dim lValeur As String = If(ParamValidValues.ContainsKey(cle), ParamValidValues.Item(cle).ToString, "")
            ' A value starting with SELECT, in any case, becomes the query that fills a combo; any
            ' other value is a default.
            Dim isCombo As Boolean = lValeur.Trim.ToUpper.StartsWith("SELECT")
            If lType = "ptDate" Then
                SBOForm.DataSources.UserDataSources.Add(uid, SAPbouiCOM.BoDataType.dt_DATE)
            ElseIf lType = "ptNumber" Then
                SBOForm.DataSources.UserDataSources.Add(uid, SAPbouiCOM.BoDataType.dt_PRICE)
            Else
                SBOForm.DataSources.UserDataSources.Add(uid, SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            End If
            oItem = SBOForm.Items.Add(uid, If(isCombo, SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX, SAPbouiCOM.BoFormItemTypes.it_EDIT))
            oItem.Left = 170 : oItem.Top = lTop : oItem.Width = 180
            ' Binding to the data source of the same UID lets the value be read back through
            ' ParamList.
            oItem.Specific.DataBind.SetBound(True, "", uid)
            If isCombo Then
                Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRs.DoQuery(lValeur)
                Do Until oRs.EoF
                    ' The first column is the key; the second gives the description, or the key is
                    ' repeated when there is only one column.
                    oItem.Specific.ValidValues.Add(CStr(oRs.Fields.Item(0).Value), CStr(oRs.Fields.Item(If(oRs.Fields.Count > 1, 1, 0)).Value))
                    oRs.MoveNext()
                Loop
            ElseIf lValeur <> "" AndAlso lType <> "ptDate" Then
                SBOForm.DataSources.UserDataSources.Item(uid).ValueEx = lValeur
            End If
            ' The case file passed in overrides any default for CODEDOS.
            If cle = "CODEDOS" AndAlso dossier <> "" Then SBOForm.DataSources.UserDataSources.Item(uid).ValueEx = dossier
            ParamList.Add(uid, nom)
            lTop += 20
        Next

        oItem = SBOForm.Items.Add("bImprime", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
        oItem.Left = 10 : oItem.Top = lTop + 10 : oItem.Width = 80
        oItem.Specific.Caption = "Imprimer"
        SBOForm.Width = 380
        ' With three parameters lTop ends at 70, the button sits at 80 and the form is 150 high.
        SBOForm.Height = lTop + 80
        SBOForm.Visible = True
    End Sub
End Class
