' Builds the print submenu for the add-on from the configured reports, routes menu clicks and the
' form button to report loading, and runs Crystal reports with their parameters filled in.
' InitSubMenuPrint must run first: it sets the shared ImpressionTools and fills the shared
' code-to-file maps that MenuEvents, FrmParamEtat_load and Print rely on. A menu click leads to
' FrmParamEtat_load, which reads the report's parameters, then either prints at once on a new STA
' thread or hands the parameters to the parameter form. InitRoutes starts one Init-mode Print per
' report, and these load and set each report without previewing it.
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_CrystalTools
Imports IXVINOR_CrystalInterface


Public Class ClsImpressions
    ''' <summary>
    ''' Full path of the .rpt file that Print loads.
    ''' </summary>
    Public Rpt As String
    ''' <summary>
    ''' Parameter values keyed by report parameter name, set by the caller before Print runs.
    ''' </summary>
    Public Params As New Hashtable
    ''' <summary>
    ''' When True, Print disposes the report instead of previewing it and shows no error box.
    ''' </summary>
    Public Init As Boolean = False
    ''' <summary>
    ''' When True, report parameters absent from Params get default values in Print.
    ''' </summary>
    Public setAllParams As Boolean = True

    ''' <summary>
    ''' Report engine set by InitSubMenuPrint only when at least one report is configured; every
    ''' report load goes through it.
    ''' </summary>
    Private Shared ImpressionTools As ICrystalDefinition
    ''' <summary>
    ''' Report code to .rpt file name, filled only for reports whose file exists.
    ''' </summary>
    Private Shared ImpressionList As New Hashtable
    ''' <summary>
    ''' Report code to parameter file name, kept in step with ImpressionList.
    ''' </summary>
    Private Shared ImpressionParams As New Hashtable

    ''' <summary>
    ''' Returns menu XML, or an empty string when nothing can be printed or an error occurs.
    ''' Hashtable.Add throws on a code already present, so the catch then returns an empty string.
    ''' </summary>
    Public Shared Function InitSubMenuPrint() As String
        Try
            ' Without the authorisation the function exits with its default value Nothing, not an
            ' empty string.
            If HasAuth("IXVINOR_Impression") = "N" Then Exit Function

            ' Parent popup entry (Type 2); each usable report adds a Type 1 child under it.
            Dim Menus As String = "  <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Main"" String=""Etats"" Type=""2"" UniqueID=""IXVINOR_SD-One_Print""></Menu>"

            Dim rptPath As String = SD_One_Tools.clsParamGeneraux.CheminRPT
            If rptPath = "" OrElse Not IO.Directory.Exists(rptPath) Then
                SetStatusBarMessage("Le répertoire des états n'est pas accessible. Les impressions sont désactivées.", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                SBOapp.MessageBox("Le répertoire des états n'est pas accessible. Modifier les paramètres généraux puis relancer l'add-on." & Chr(13) & Chr(10) &
                                  rptPath)
                Return ""
            End If

            Dim ImpressionTable As Dictionary(Of String, SD_One_Tools.clsSDImpr) = SD_One_Tools.clsSDImpr.SDImpressions(True, True, True)
            If ImpressionTable.Count > 0 Then
                ImpressionTools = Tools.getCrystalTools("SD-One")

                If ImpressionTools Is Nothing Then
                    Fatal("Aucun runtime crystal report installé. Contacter votre intégrateur SAP Business One")
                End If
            End If

            Dim ImpressionINACTIVE As Boolean = False

            For Each impression As SD_One_Tools.clsSDImpr In ImpressionTable.Values
                ' A report whose file is missing gets only a warning; it is left out of both maps
                ' and the menu, so MenuEvents never matches it.
                If Not System.IO.File.Exists(rptPath & "\" & impression.RptFile) Then
                    StatusBarSetText("L'état """ & rptPath & "\" & impression.RptFile & """ n'est pas accessible. ", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Warning)
                    ImpressionINACTIVE = True
                Else
                    ImpressionList.Add(impression.Code, impression.RptFile)
                    ImpressionParams.Add(impression.Code, impression.ParamFile)
                    ' The menu UID is the prefix plus the code, for example code "01" gives
                    ' "IXVINOR_SD_PRINT01"; MenuEvents matches on exactly this form.
                    Menus &= _
                    "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Print"" String=""" & System.Security.SecurityElement.Escape(impression.MenuName) & """ Type=""1"" UniqueID=""IXVINOR_SD_PRINT" & impression.Code & """></Menu>"
                End If
            Next

            If ImpressionINACTIVE Then SBOapp.MessageBox("Attention, certaines impressions paramétrées sont désactivées car les fichiers états ne sont pas accessibles. Verifier les paramètres généraux puis relancer SD-One")

            ' With no usable report the parent entry is dropped as well, so no empty submenu is
            ' added.
            If ImpressionList.Count = 0 Then Menus = ""

            Return Menus

        Catch ex As Exception
            LogError("ClsImpressions.InitSubMenuPrint", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Starts one background Print per configured report with Init set, so each report is loaded,
    ''' logged on and given parameters, then disposed without a preview. It does not check that the
    ''' files exist, and Print hides any failure because Init is set.
    ''' </summary>
    Public Shared Sub InitRoutes()
        Try
            Dim rptPath As String = SD_One_Tools.clsParamGeneraux.CheminRPT
            If rptPath = "" Then Exit Sub
            Dim ImpressionTable As Dictionary(Of String, SD_One_Tools.clsSDImpr) = SD_One_Tools.clsSDImpr.SDImpressions(True, False, False)
            For Each impression In ImpressionTable.Values
                Dim ImpClasse As New ClsImpressions
                ImpClasse.Rpt = rptPath & "\" & impression.RptFile
                ImpClasse.Init = True
                Dim t As New System.Threading.Thread(AddressOf ImpClasse.Print)
                ' Apartment state can only be set before Start.
                t.SetApartmentState(Threading.ApartmentState.STA)
                t.Start()
            Next
        Catch ex As Exception
            LogError("ClsImpressions.InitRoutes", ex)
        End Try
    End Sub
    Public Shared Sub MenuEvents(ByVal pEvent As SAPbouiCOM.MenuEvent, ByRef pbubbleEvents As Boolean)
        Try
            ' Acts only on the after-action event.
            If pEvent.BeforeAction Then Exit Sub
            If pEvent.MenuUID.StartsWith("IXVINOR_SD_PRINT") Then
                ' The prefix test only filters; the report is chosen by an exact match of prefix
                ' plus code, so codes "1" and "11" do not collide.
                For Each Code As String In ImpressionList.Keys
                    If pEvent.MenuUID = "IXVINOR_SD_PRINT" & Code Then FrmParamEtat_load(ImpressionList(Code).ToString, ImpressionParams(Code).ToString, pEvent.MenuUID)
                Next
            End If
        Catch ex As Exception
            LogError("ClsImpressions.InitSubMenuPrint", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds an "Impressions" button (or repositions it if it already exists) to forms whose TypeEx
    ''' has reports configured.
    ''' </summary>
    Public Shared Sub addButtonForPrint(ByVal pformuid As String)
        If HasAuth("IXVINOR_Impression") = "N" Then Exit Sub

        If Not SD_One_Tools.clsSDImpr.isFormTypeExists(SBOforms.Item(pformuid).TypeEx) Then Exit Sub

        Dim oButton As SAPbouiCOM.Button
        Dim othirdItem As SAPbouiCOM.Item
        With SBOforms.Item(pformuid).Items
            Try
                ' Item throws when the UID is absent, and the catch creates the button.
                othirdItem = .Item("IXVINOR_bImpr")
            Catch ex As Exception
                othirdItem = .Add("IXVINOR_bImpr", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            End Try
            ' Anchored 100 from the wider of ClientWidth and MaxWidth: ClientWidth 600 and
            ' MaxWidth 800 give Left 700.
            othirdItem.Left = Math.Max(SBOforms.Item(pformuid).ClientWidth, SBOforms.Item(pformuid).MaxWidth) - 100

            Try
                ' Aligned with item "2". A form without it falls back to 53 above the larger of
                ' ClientHeight and MaxHeight.
                othirdItem.Top = .Item("2").Top
            Catch ex As Exception
                othirdItem.Top = Math.Max(SBOforms.Item(pformuid).ClientHeight, SBOforms.Item(pformuid).MaxHeight) - 53
            End Try

            othirdItem.Width = 80
            othirdItem.Height = 20
        End With

        oButton = othirdItem.Specific
        ' Keeps the Left position managed in every form mode on auto-managed forms.
        If SBOforms.Item(pformuid).AutoManaged Then othirdItem.SetAutoManagedAttribute(SAPbouiCOM.BoAutoManagedAttr.ama_Left, SAPbouiCOM.BoAutoFormMode.afm_All, SAPbouiCOM.BoModeVisualBehavior.mvb_True)
        oButton.Caption = "Impressions"
    End Sub
    Public Shared Sub ItemPressed(ByVal pFormUID As String, ByVal ItemUID As String)
        If ItemUID = "IXVINOR_bImpr" Then frmSelectImpression.frmSelectImpression_load(pFormUID)
    End Sub

    ''' <summary>
    ''' Opens the report only to list its parameters and their types, then disposes it. Printing
    ''' itself happens later in Print or through frmAskForParams.
    ''' </summary>
    Public Shared Sub FrmParamEtat_load(ByVal RptFILE As String, ByVal ParamFILE As String, ByVal MenuUID As String, Optional ByVal dossier As String = Nothing)
        Try
            Dim ParamBox As New Collection
            Dim ParamBoxType As New Hashtable

            SBOapp.SetStatusBarMessage("Chargement du rapport", SAPbouiCOM.BoMessageTime.bmt_Long, False)
            Dim tpsc As Date = Now
            Dim rptPath As String = SD_One_Tools.clsParamGeneraux.CheminRPT
            ' An empty report path leaves the loading message on the status bar and does nothing
            ' else.
            If rptPath = "" Then Exit Sub
            Dim MyCrys As ICrystalDefinition.ICrystalReport = ImpressionTools.loadreport(rptPath & "\" & RptFILE)
            tpsc = Now

            SBOapp.SetStatusBarMessage("Rapport chargé", SAPbouiCOM.BoMessageTime.bmt_Medium, False)

            tpsc = Now
            For Each prmname As String In MyCrys.Params
                tpsc = Now
                ' "Societe" is never asked for, because Print fills it with the company name.
                If prmname <> "Societe" Then
                    ' Appends without a key, keeping the report's own parameter order.
                    ParamBox.Add(prmname, , , ParamBox.Count)
                    ParamBoxType.Add(prmname, MyCrys.ParamType(prmname))
                End If
            Next
            MyCrys.Dispose()

            ' With no parameter left to ask, the report prints directly on its own STA thread
            ' using default parameter values.
            If ParamBox.Count = 0 Then
                Dim t As New System.Threading.Thread(AddressOf (New ClsImpressions With {.Rpt = rptPath & "\" & RptFILE}).Print)
                t.SetApartmentState(Threading.ApartmentState.STA)
                t.Start()
            Else
                ' Without a dossier the form title is the menu caption when that menu exists,
                ' otherwise the UID itself. With a dossier, MenuUID is passed through unchanged.
                If dossier Is Nothing Then
                    If SBOapp.Menus.Exists(MenuUID) Then
                        Dim Menu As SAPbouiCOM.MenuItem = SBOapp.Menus.Item(MenuUID)
                        frmAskForParams.frmAskForParams_load(Menu.String, RptFILE, ParamFILE, ParamBox, ParamBoxType, "")
                    Else
                        frmAskForParams.frmAskForParams_load(MenuUID, RptFILE, ParamFILE, ParamBox, ParamBoxType, "")
                    End If
                Else
                    frmAskForParams.frmAskForParams_load(MenuUID, RptFILE, ParamFILE, ParamBox, ParamBoxType, dossier)
                End If
            End If
        Catch ex As Exception
            LogError("ClsImpressions.FrmParamEtat_load", ex)
        End Try
    End Sub
    
    ''' <summary>
    ''' Runs on its own thread. It loads Rpt, logs on, fills every parameter, then previews the
    ''' report or only disposes it when Init is set.
    ''' </summary>
    Public Sub Print()

        Dim tpsc As Date
        tpsc = Now

        Dim MyCrys As ICrystalDefinition.ICrystalReport = Nothing
        Try
            MyCrys = ImpressionTools.loadreport(Rpt)
            Dim oRcset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            MyCrys.ReplaceConType = ICrystalDefinition.ICrystalReport.en_ReplaceConType.ConTypeNONE

            Dim userTrust As Boolean = False
            ' Uses a trusted connection when the company uses one; otherwise SQL credentials over
            ' OLEDB for IsB1HVersion, ODBC for the rest.
            If SBOcomp.UseTrusted Then
                userTrust = True
            End If

            If userTrust Then
                MyCrys.setTrustedLogon(SBOcomp.Server, SBOcomp.CompanyDB, True)
            Else
                If IsB1HVersion Then
                    MyCrys.setLogon(SBOcomp.Server, SBOcomp.CompanyDB, SQLLogin, SQLPassword, ICrystalDefinition.ICrystalReport.en_ModeCnx.mcConOLEDB)
                Else
                    MyCrys.setLogon(SBOcomp.Server, SBOcomp.CompanyDB, SQLLogin, SQLPassword, ICrystalDefinition.ICrystalReport.en_ModeCnx.mcConODBC)
                End If

            End If

            For Each prmname As String In MyCrys.Params
                ' A value in Params wins and skips both the defaults and the Societe override
                ' below.
                If Params.ContainsKey(prmname) Then
                    Select Case MyCrys.ParamType(prmname)
                        Case ICrystalDefinition.ICrystalReport.en_ParamType.ptString
                            MyCrys.ParamValue(prmname) = Params.Item(prmname).ToString
                        Case ICrystalDefinition.ICrystalReport.en_ParamType.ptNumber
                            ' Decimal comma is turned into a point for Val: "12,5" becomes "12.5",
                            ' then 12.5.
                            MyCrys.ParamValue(prmname) = Val(Params.Item(prmname).ToString.Replace(",", "."))
                        Case ICrystalDefinition.ICrystalReport.en_ParamType.ptDate
                            MyCrys.ParamValue(prmname) = Params.Item(prmname)
                    End Select
                    Continue For
                End If

                If setAllParams Then
                    ' Optional parameters are cleared. Required ones get "", 0 or 1 January 1950
                    ' according to type.
                    If MyCrys.IsOptionalParam(prmname) Then
                        MyCrys.ParamValue(prmname) = Nothing
                    Else
                        Select Case MyCrys.ParamType(prmname)
                            Case ICrystalDefinition.ICrystalReport.en_ParamType.ptString
                                MyCrys.ParamValue(prmname) = ""
                            Case ICrystalDefinition.ICrystalReport.en_ParamType.ptNumber
                                MyCrys.ParamValue(prmname) = 0
                            Case ICrystalDefinition.ICrystalReport.en_ParamType.ptDate
                                MyCrys.ParamValue(prmname) = New Date(1950, 1, 1)
                        End Select
                    End If
                End If

                ' Runs after the defaults, so the company name replaces any default for Societe.
                If prmname = "Societe" Then
                    MyCrys.ParamValue(prmname) = SBOcomp.CompanyName
                End If
            Next

            If Init Then
                MyCrys.Dispose()
            Else
                MyCrys.Preview(1)
                MyCrys.Dispose()
            End If
        Catch ex As Exception
            ' Failures always dispose the report; only interactive prints show the message, so
            ' Init threads stay silent.
            If MyCrys IsNot Nothing Then MyCrys.Dispose()
            If Not Init Then
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            End If
        End Try
    End Sub

End Class
