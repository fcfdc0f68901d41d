' Saves a grid's column layout as user form preferences and supplies the SQL scripts that create
' this module's functions, procedures, tables and a view. SaveColPreference reads the current
' user's stored column preferences for the form type, maps each grid column onto an entry, and
' writes them back through the company's FormPreferencesService. Most script properties return an
' embedded resource from the HANA set when IsB1HVersion is true and from the MSSQL set otherwise;
' several read a file beside the executable instead. Some scripts are patched with placeholders
' filled from clsParamGeneraux. The two Subs run scripts over ADOcnSBO, creating each table before
' its key and indexes.
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_ClassLib.Objets
Imports SD_One_Tools

Partial Module modSDOne

    '----------------------------------------------------------------------------------------------------------------------
    ' Permet de sauvegarder les colonnes modifiées par un utilisateur dans une grille particulière
    '----------------------------------------------------------------------------------------------------------------------
    Public Sub SaveColPreference(ByVal pformUID As String, ByVal ItemUid As String)
        Dim oGrid As SAPbouiCOM.Grid
        Dim oIcsv As SAPbobsCOM.ICompanyService
        Dim oISvFrmPrf As SAPbobsCOM.IFormPreferencesService
        Dim oIParams As SAPbobsCOM.IColumnsPreferencesParams
        Dim oIColsPrf As SAPbobsCOM.IColumnsPreferences

        Dim i As Integer, j As Integer

        ' The grid is resolved before the prompt, so a bad form or item UID fails even if the user
        ' would have declined.
        oGrid = CType(SBOforms.Item(pformUID).Items.Item(ItemUid).Specific, SAPbouiCOM.Grid)

        ' MessageBox returns the 1-based index of the pressed button, so 2 means "Non" and nothing
        ' is saved.
        If SBOapp.MessageBox("Mise à jour de " & ItemUid & " ?", , "Oui", "Non") = 2 Then Exit Sub

        oIcsv = SBOcomp.GetCompanyService
        oISvFrmPrf = CType(oIcsv.GetBusinessService(SAPbobsCOM.ServiceTypes.FormPreferencesService), _
                            SAPbobsCOM.FormPreferencesService)

        oIParams = CType(oISvFrmPrf.GetDataInterface(SAPbobsCOM.FormPreferencesServiceDataInterfaces.fpsdiColumnsPreferencesParams), _
                    SAPbobsCOM.ColumnsPreferencesParams)

        ' Preferences are keyed by form type (TypeEx) and user signature, so the saved layout
        ' applies to every instance of this form type for the current user only.
        oIParams.FormID = SBOforms.Item(pformUID).TypeEx
        oIParams.User = SBOcomp.UserSignature()
        oIColsPrf = oISvFrmPrf.GetColumnsPreferences(oIParams)

        j = 0
        For j = 0 To oIColsPrf.Count - 1
        Next

        j = 0
        ' j is not reset between columns: each search resumes where the previous column left off,
        ' so existing entries are consumed in order and reused one per column.
        For i = 0 To oGrid.Columns.Count - 1
            ' Scans forward for an entry whose ItemNumber matches this grid's UID; on a match
            ' control jumps to ColumnExists and that entry is overwritten.
            Do While j < oIColsPrf.Count
                If oIColsPrf.Item(j).ItemNumber = ItemUid Then GoTo ColumnExists
                j = j + 1
            Loop

            ' No further matching entry remains, so a new one is appended and j points at it.
            oIColsPrf.Add()
            j = oIColsPrf.Count - 1

ColumnExists:
            ' Every property is written whether the entry was reused or new, so the entry always
            ' mirrors the grid column's current state.
            oIColsPrf.Item(j).Column = oGrid.Columns.Item(i).UniqueID
            oIColsPrf.Item(j).ItemNumber = ItemUid
            oIColsPrf.Item(j).FormID = SBOforms.Item(pformUID).TypeEx
            oIColsPrf.Item(j).Width = oGrid.Columns.Item(i).Width

            If oGrid.Columns.Item(i).Visible Then oIColsPrf.Item(j).VisibleInForm = SAPbobsCOM.BoYesNoEnum.tYES Else oIColsPrf.Item(j).VisibleInForm = SAPbobsCOM.BoYesNoEnum.tNO

            oIColsPrf.Item(j).User = SBOcomp.UserSignature
            If oGrid.Columns.Item(i).Editable Then oIColsPrf.Item(j).EditableInForm = SAPbobsCOM.BoYesNoEnum.tYES Else oIColsPrf.Item(j).EditableInForm = SAPbobsCOM.BoYesNoEnum.tNO

            ' Moves past the entry just written so the next column cannot overwrite it.
            j = j + 1
        Next

        For j = 0 To oIColsPrf.Count - 1
        Next

        ' Dumps the full preference collection to test.xml in the temp folder before the update is
        ' sent.
        oIColsPrf.ToXMLFile(System.IO.Path.Combine(System.IO.Path.GetTempPath(), "test.xml"))

        oISvFrmPrf.UpdateColumnsPreferences(oIParams, oIColsPrf)
    End Sub

    '--------------------------------------------------------------------------------------------------------
    Private ReadOnly Property strCreateFunctionValConso() As String
        Get
            ' On HANA the script is embedded; otherwise it is read from a file in the startup
            ' folder, which must exist there.
            If IsB1HVersion Then
                Return My.Resources.resSQL_HANA.CreateFuncValConso
            Else
                Dim oSR As New System.IO.StreamReader(Application.StartupPath & "\" & "IXVINOR_SDOne_ValConso.sql")
                Dim strSQL As String = oSR.ReadToEnd
                oSR.Close()
                Return strSQL
            End If
        End Get
    End Property

    '--------------------------------------------------------------------------------------------------------
    Private ReadOnly Property strCreateFunctionFretsForVentilation() As String
        Get
            If IsB1HVersion Then
                Return My.Resources.resSQL_HANA.CreateFuncFretsForVentilation
            Else
                Return My.Resources.resSQL_MSSQL.CreateFuncFretsForVentilation
            End If
        End Get
    End Property

    '--------------------------------------------------------------------------------------------------------
    Private ReadOnly Property strCreateTableSDOne_VentilationFret_Params() As String
        Get
            ' Always taken from the MSSQL resource set, whatever IsB1HVersion says.
            Return My.Resources.resSQL_MSSQL.CreateTableSDOne_VentilationFret_Params
        End Get
    End Property

    '--------------------------------------------------------------------------------------------------------
    Private ReadOnly Property strCreateProcedureOPT1_SD1_spTransactionNotification() As String
        Get
            If IsB1HVersion Then
                Return My.Resources.resSQL_HANA.CreateProcOPT1_SD1_spTransactionNotification
            Else
                Return My.Resources.resSQL_MSSQL.CreateProcOPT1_SD1_spTransactionNotification
            End If
        End Get
    End Property

    '--------------------------------------------------------------------------------------------------------
    Private ReadOnly Property strCreateProcedureOPT1_SD1_spInitVentilationFret() As String
        Get
            If IsB1HVersion Then
                Return My.Resources.resSQL_HANA.CreateProcOPT1_SD1_spInitVentilationFret
            Else
                Return My.Resources.resSQL_MSSQL.CreateProcOPT1_SD1_spInitVentilationFret
            End If
        End Get
    End Property

    '--------------------------------------------------------------------------------------------------------
    Private ReadOnly Property strCreateProcPrepareVentilation() As String
        Get
            If IsB1HVersion Then
                Return My.Resources.resSQL_HANA.CreateProcOPT1_SD1_spPrepareVentilationFret
            Else
                Return My.Resources.resSQL_MSSQL.CreateProcOPT1_SD1_spPrepareVentilationFret
            End If
        End Get
    End Property

    '--------------------------------------------------------------------------------------------------------
    Private ReadOnly Property strCreateFunctionVentileFrets() As String
        Get
            Dim oSR As System.IO.StreamReader
            If IsB1HVersion Then
                ' On HANA no script exists and callers receive Nothing.
                Return Nothing
            Else
                oSR = New System.IO.StreamReader(Application.StartupPath & "\" & "IXVINOR_VentileFrets.sql")
                Dim strSQL As String = oSR.ReadToEnd
                oSR.Close()
                Return strSQL
            End If
        End Get
    End Property

    '--------------------------------------------------------------------------------------------------------
    Private ReadOnly Property strCreateFunctionGetDossiersDoc() As String
        Get
            Dim oSR As System.IO.StreamReader
            If IsB1HVersion Then
                ' Three script files exist: one for HANA, and for other servers a choice by
                ' company version.
                oSR = New System.IO.StreamReader(Application.StartupPath & "\" & "IXVINOR_ListeDoc_Dossier_HANA.txt")
            Else
                ' Version is compared as a string against "881000"; at or above it the 8.81
                ' variant of the script is used.
                If SBOcomp.Version >= "881000" Then
                    oSR = New System.IO.StreamReader(Application.StartupPath & "\" & "IXVINOR_ListeDoc_Dossier8_81.txt")
                Else
                    oSR = New System.IO.StreamReader(Application.StartupPath & "\" & "IXVINOR_ListeDoc_Dossier.txt")
                End If
            End If

            Dim strSQL As String = oSR.ReadToEnd
            oSR.Close()

            Dim ordreZU As String
            ordreZU = clsParamGeneraux.SpecRegrZU
            ' The $[SPECREGR] placeholder becomes a user field column, e.g. a SpecRegrZU cleaned
            ' to "Abc" gives T0."U_Abc"; when no field is configured, an empty NVARCHAR(100) keeps
            ' the column in the result set.
            If ordreZU <> "" Then
                Return strSQL.Replace("T0.$[SPECREGR]", "T0.""U_" & StrClean(ordreZU, False) & """")
            Else
                Return strSQL.Replace("T0.$[SPECREGR]", "CAST('' AS NVARCHAR(100))")
            End If
        End Get
    End Property

    '--------------------------------------------------------------------------------------------------------
    Private ReadOnly Property strCreateTableSDONEMarge() As String
        Get
            If IsB1HVersion Then
                Return My.Resources.resSQL_HANA.CreateTableSDONEMarge
            Else
                Return My.Resources.resSQL_MSSQL.CreateTableSDONEMarge
            End If
        End Get
    End Property

    '--------------------------------------------------------------------------------------------------------
    Private ReadOnly Property strCreateProcedureSDONEMarge() As String
        Get
            Dim strSQL As String = ""

            If IsB1HVersion Then
                strSQL = My.Resources.resSQL_HANA.CreateProcSDONEMarge
            Else
                Dim oSR As New System.IO.StreamReader(Application.StartupPath & "\" & "IXVINOR_SDONE_MARGE.sql")
                strSQL = oSR.ReadToEnd
                oSR.Close()
            End If

            Dim sOrdreSQL As String
            sOrdreSQL = clsParamGeneraux.SpecRegrSQL

            ' The description update is inserted only when both the field and its lookup query are
            ' configured; otherwise the "--SQL DESC AREA--" marker stays in the script as a plain
            ' comment.
            If clsParamGeneraux.SpecRegrZU <> "" AndAlso sOrdreSQL <> "" Then
                If IsB1HVersion Then
                    ' Joins #TMP_MARGE to the configured query on SpecificRegr = Value and
                    ' replaces each code with its description; the query must therefore return
                    ' columns named Value and description.
                    strSQL = strSQL.Replace("--SQL DESC AREA--", _
                                            "Update T0 Set ""SpecificRegr""=V.""description"" " & vbNewLine &
                                            "From #TMP_MARGE  T0 inner join (" & sOrdreSQL & ") V on T0.""SpecificRegr""=V.""Value""; ")

                Else
                    ' MSSQL form of the same update, using unquoted identifiers and naming the
                    ' temp table as the update target.
                    strSQL = strSQL.Replace("--SQL DESC AREA--", _
                                            "Update #TMP_MARGE Set SpecificRegr=V.description " & vbNewLine &
                                            "From #TMP_MARGE  T0 inner join (" & sOrdreSQL & ") V on T0.SpecificRegr=V.Value ")
                End If
            End If

            Return strSQL
        End Get
    End Property

    '--------------------------------------------------------------------------------------------------------
    Private ReadOnly Property strCreateProcedureIXVINOR_SD1_spPrepareListeDocDossier() As String
        Get
            If IsB1HVersion Then
                Return My.Resources.resSQL_HANA.CreateProcIXVINOR_SD1_spPrepareListeDocDossier
            Else
                Return My.Resources.resSQL_MSSQL.CreateProcIXVINOR_SD1_spPrepareListeDocDossier
            End If
        End Get
    End Property

    '-----------------------------------------------------------------------------------------------
    Private ReadOnly Property strCreateViewSaisiesDossiers() As String
        Get
            Dim rtn As String
            Dim strLine As String

            ' Three-letter document codes; each yields a header table ("O" prefix) and a line
            ' table ("1" suffix).
            Dim colTableNames As New Collection
            With colTableNames
                .Add("QUT")
                .Add("RDR")
                .Add("DLN")
                .Add("INV")
                .Add("RIN")
                .Add("RDN")
                .Add("DPO") 'Reserve
                ' PQT is added only for company versions at or above 881000 (string comparison).
                If SBOcomp.Version >= "881000" Then
                    .Add("PQT")
                End If
                .Add("POR")
                .Add("PDN")
                .Add("PCH")
                .Add("RPC")
                .Add("RPD")
                .Add("DPI") 'Reserve
                .Add("IGN")
                .Add("IGE")
                .Add("WTR")
            End With

            Const TABLE_NAME = "{{TableName}}"

            ' Each generated SELECT ends in UNION ALL, so the script must end with a SELECT that
            ' has none; the OCLG query at the end plays that role.
            strLine = "SELECT ""ObjType"", ""DocEntry"", ""U_IXVINOR_Dossier"" FROM " & TABLE_NAME & " UNION ALL " & vbNewLine
            rtn = "CREATE VIEW ""IXVINOR_Saisie_Dossiers"" AS " & vbNewLine

            ' For example "QUT" adds SELECT ... FROM OQUT and SELECT ... FROM QUT1, both returning
            ' ObjType, DocEntry and U_IXVINOR_Dossier.
            For Each strTableName As String In colTableNames
                rtn &= strLine.Replace(TABLE_NAME, "O" & strTableName)
                rtn &= strLine.Replace(TABLE_NAME, strTableName & "1")
            Next

            ' Incoming and outgoing payments contribute header tables only.
            rtn &= strLine.Replace(TABLE_NAME, "ORCT")
            rtn &= strLine.Replace(TABLE_NAME, "OVPM")
            ' OCLG rows get the literal ObjType '33' and use ClgCode as their DocEntry column.
            rtn &= "SELECT '33', ""ClgCode"",  ""U_IXVINOR_Dossier"" FROM OCLG"

            Return rtn
        End Get
    End Property

    '-----------------------------------------------------------------------------------------------
    Private ReadOnly Property strCreateFunctionTimeLine() As String
        Get
            If IsB1HVersion Then
                Return My.Resources.resSQL_HANA.CreateFuncReqTimeLine
            Else
                ' Non-HANA servers read this script from a file in the startup folder.
                Dim oSR As New System.IO.StreamReader(Application.StartupPath & "\" & "IXVINOR_SDOne_ReqTimeLine.sql")
                Dim strSQL As String = oSR.ReadToEnd
                oSR.Close()
                Return strSQL
            End If
        End Get
    End Property

    '-----------------------------------------------------------------------------------------------
    Private ReadOnly Property strCreateFunctionAssValidationCmd_MsgRestrictions() As String
        Get
            If IsB1HVersion Then
                Return My.Resources.resSQL_HANA.CreateFuncAssValidationCmd_MsgRestrictions
            Else
                Return My.Resources.resSQL_MSSQL.CreateFuncAssValidationCmd_MsgRestrictions
            End If
        End Get
    End Property

    '----------------------------------------------------------------------------------------------------------------------
    Private Sub CreateTableIXVINOR_SD1_ListeDocs()

        Dim strSQL As String
        Dim oSR As System.IO.StringReader

        ' Table and index scripts both come from the HANA resource set, whatever IsB1HVersion
        ' says.
        ADOcnSBO.Execute(My.Resources.resSQL_HANA.CreateTableIXVINOR_SD1_ListeDocs)

        ' The index resource is executed one line at a time, so each line must hold one complete
        ' statement; the loop stops when ReadLine returns Nothing at the end of the text.
        oSR = New System.IO.StringReader(My.Resources.resSQL_HANA.CreateIndexIXVINOR_SD1_ListeDocs)
        strSQL = oSR.ReadLine

        Do Until strSQL Is Nothing
            ADOcnSBO.Execute(strSQL)
            strSQL = oSR.ReadLine
        Loop

    End Sub

    '----------------------------------------------------------------------------------------------------------------------
    Private Sub CreateTableSDOne_VentilationFret()
        ' The primary key script runs after the table exists; any failure raised by Execute
        ' propagates to the caller.
        ADOcnSBO.Execute(My.Resources.resSQL_HANA.CreateTableSDOne_VentilationFret)
        ADOcnSBO.Execute(My.Resources.resSQL_HANA.CreateTableSDOne_VentilationFret_PK)

        ' The ObjType index is created only on non-HANA servers, from the MSSQL resource set.
        If Not (IsB1HVersion) Then
            ADOcnSBO.Execute(My.Resources.resSQL_MSSQL.CreateIndexSDOne_VentilationFret_ObjType)
        End If

    End Sub

End Module
