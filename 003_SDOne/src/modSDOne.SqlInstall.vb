' Installs the database objects an SAP Business One add-on relies on (functions, procedures, views
' and tables) by sending SQL through the shared ADO connection ADOcnSBO against the company
' database SBOcomp.CompanyDB. SQLInstall first rebuilds the post-update client procedure, then
' walks a fixed list of objects: for each one it checks existence and creates it only when
' missing, and when ForceInstall is set it first drops any existing copy so that it is recreated.
' Some steps choose HANA or SQL Server text via SBOTools.IsB1HVersion. LoadFieldSize separately
' reads live column widths into module-level fields.
Imports ADODB
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports IXVINOR_ClassLib
Imports Application = SAPbouiCOM.Application

Partial Module modSDOne

    ''' <summary>
    ''' Without ForceInstall an object that already exists is left as it is, so changed script text
    ''' reaches the database only through a forced run. The variable strFunctionName holds the name
    ''' of whatever object is being handled, whether a table, view or procedure. No error handling
    ''' is present, so an Execute that throws stops the remaining steps and the exception reaches
    ''' the caller.
    ''' </summary>
    Public Sub SQLInstall(Optional ByVal ForceInstall As Boolean = False)
        ' Runs on every call, whatever ForceInstall says, because the procedure body is generated
        ' from the current ASSVC_RECODZU setting and has to track it.
        SQLInstall_spPostUpdateClient()

        Dim strFunctionName As String

        strFunctionName = "IXVINOR_SD1_vwAssAchPJ"
        If ForceInstall Then
            ' Checking existence before the drop lets a forced run on a database that lacks the
            ' object go straight to creation without a failed DROP.
            If ADOTools.FunctionExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
                ADOTools.DropFunction(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType)
            End If
        End If
        If Not ADOTools.FunctionExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
            ' The create script comes from a resource file matching the server type, because HANA
            ' and SQL Server function syntax differ.
            If SBOTools.IsB1HVersion Then
                ADOcnSBO.Execute(My.Resources.resSQL_HANA.CreateFuncAssAchPJ)
            Else
                ADOcnSBO.Execute(My.Resources.resSQL_MSSQL.CreateFuncAssAchPJ)
            End If
        End If

        strFunctionName = "IXVINOR_SDOne_ValConso"
        If ForceInstall Then
            If ADOTools.FunctionExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
                ADOTools.DropFunction(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType)
            End If
        End If
        If Not ADOTools.FunctionExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
            ' The same statement text is sent whatever the server type.
            ADOcnSBO.Execute(strCreateFunctionValConso)
        End If

        strFunctionName = "IXVINOR_fnSD1_FretsForVentilation"
        If ForceInstall Then
            If ADOTools.FunctionExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
                ADOTools.DropFunction(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType)
            End If
        End If
        If Not ADOTools.FunctionExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute(strCreateFunctionFretsForVentilation)
        End If

        strFunctionName = "SDOne_VentilationFret"
        If ForceInstall Then
            If ADOTools.TableExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
                ' Tables are dropped with a literal statement. The doubled quotes put a
                ' double-quoted identifier into the SQL. A forced run therefore discards every row
                ' this table holds.
                ADOcnSBO.Execute("DROP TABLE ""SDOne_VentilationFret""")
            End If
        End If
        If Not ADOTools.TableExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
            ' Creation goes through a helper of this module rather than a single inline statement.
            CreateTableSDOne_VentilationFret()
        End If

        strFunctionName = "OPT1_SD1_spPrepareVentilationFret"
        If ForceInstall Then
            If ADOTools.ProcedureExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
                ADOTools.DropProcedure(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType)
            End If
        End If
        If Not ADOTools.ProcedureExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute(strCreateProcPrepareVentilation)
        End If

        strFunctionName = "SDOne_VentilationFret_Params"
        If ForceInstall Then
            If ADOTools.TableExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
                ADOcnSBO.Execute("DROP TABLE ""SDOne_VentilationFret_Params""")
            End If
        End If
        If Not ADOTools.TableExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute(strCreateTableSDOne_VentilationFret_Params)
        End If

        strFunctionName = "OPT1_SD1_spInitVentilationFret"
        ' VB's And does not short-circuit, so ProcedureExists is queried even when ForceInstall is
        ' False. The result is unchanged; it only costs an extra lookup.
        If ForceInstall And ADOTools.ProcedureExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
            ADOTools.DropProcedure(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType)
        End If
        If Not ADOTools.ProcedureExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute(strCreateProcedureOPT1_SD1_spInitVentilationFret)

            ' The initialisation procedure is executed only in the same run that creates it, so an
            ' existing procedure is not re-run at start-up. HANA invokes procedures with CALL, SQL
            ' Server with EXEC.
            If SBOTools.IsB1HVersion Then
                ADOcnSBO.Execute("CALL ""OPT1_SD1_spInitVentilationFret""")
            Else
                ADOcnSBO.Execute("EXEC ""OPT1_SD1_spInitVentilationFret""")
            End If
        End If

        strFunctionName = "OPT1_SD1_spTransactionNotification"
        If ForceInstall And ADOTools.ProcedureExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
            ADOTools.DropProcedure(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType)
        End If
        If Not ADOTools.ProcedureExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute(strCreateProcedureOPT1_SD1_spTransactionNotification)

            ' The message appears whenever the procedure is created, including after a forced
            ' reinstall. The code does not hook the procedure into the database's transaction
            ' notification itself, so the user is asked to check that.
            SBOapp.MessageBox("Veuillez vous assurer de l'appel de la procédure " & Chr(34) & "OPT1_SD1_spTransactionNotification" & Chr(34) & " dans la transaction notification de la base")
        End If

        strFunctionName = "IXVINOR_GetDossiersDoc"
        If ForceInstall Then
            If ADOTools.FunctionExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
                ADOTools.DropFunction(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType)
            End If
        End If
        If Not ADOTools.FunctionExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute(strCreateFunctionGetDossiersDoc)
        End If

        strFunctionName = "IXVINOR_ListeTaches_Dossiers"
        If ForceInstall Then
            If ADOTools.ViewExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
                ADOTools.DropView(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType)
            End If
        End If
        If Not ADOTools.ViewExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute(My.Resources.resSQL_HANA.CreateViewListeTachesDossiers)
        End If

        strFunctionName = "SDONE_Marge"
        If ForceInstall And ADOTools.TableExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute("DROP TABLE ""SDONE_Marge""")
        End If
        If Not ADOTools.TableExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute(strCreateTableSDONEMarge)
        End If

        strFunctionName = "IXVINOR_SD1_ListeDocs"
        If ForceInstall And ADOTools.TableExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute("DROP TABLE ""IXVINOR_SD1_ListeDocs""")
        End If
        If Not ADOTools.TableExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
            CreateTableIXVINOR_SD1_ListeDocs()
        End If

        strFunctionName = "IXVINOR_SD1_spPrepareListeDocDossier"
        If ForceInstall And ADOTools.ProcedureExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
            ' Here the drop is a literal DROP PROCEDURE statement instead of the ADOTools helper
            ' used for the other procedures.
            ADOcnSBO.Execute("DROP PROCEDURE ""IXVINOR_SD1_spPrepareListeDocDossier""")
        End If
        If Not ADOTools.ProcedureExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute(strCreateProcedureIXVINOR_SD1_spPrepareListeDocDossier)
        End If

        ' This table is handled only on HANA; on SQL Server this step does nothing.
        If SBOTools.IsB1HVersion Then
            strFunctionName = "IXVINOR_TMP_MARGE"
            If ForceInstall And ADOTools.TableExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
                ADOcnSBO.Execute("DROP TABLE ""IXVINOR_TMP_MARGE""")
            End If
            If Not ADOTools.TableExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
                ADOcnSBO.Execute(My.Resources.resSQL_HANA.CreateTempTableIXVINOR_TMP_MARGE)
            End If
        End If

        strFunctionName = "IXVINOR_SDOne_Marge"
        If ForceInstall And ADOTools.ProcedureExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
            ADOTools.DropProcedure(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType)
        End If
        If Not ADOTools.ProcedureExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute(strCreateProcedureSDONEMarge)
        End If

        strFunctionName = "IXVINOR_ListeDoc_Dossier"
        If ForceInstall And ADOTools.ViewExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
            ADOTools.DropView(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType)
        End If
        If Not ADOTools.ViewExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute(My.Resources.resSQL_HANA.CreateViewListeDocDossier)
        End If

        strFunctionName = "IXVINOR_Saisie_Dossiers"
        If ForceInstall And ADOTools.ViewExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
            ADOTools.DropView(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType)
        End If
        If Not ADOTools.ViewExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute(strCreateViewSaisiesDossiers)
        End If

        strFunctionName = "IXVINOR_SDOne_ReqTimeLine"
        If ForceInstall And ADOTools.FunctionExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
            ADOTools.DropFunction(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType)
        End If
        If Not ADOTools.FunctionExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute(strCreateFunctionTimeLine)
        End If

        strFunctionName = "OPT1_fn_SD1_AssValidationCmd_MsgRestrictions"
        If ForceInstall And ADOTools.FunctionExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
            ADOTools.DropFunction(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType)
        End If
        If Not ADOTools.FunctionExists(ADOcnSBO, SBOcomp.CompanyDB, strFunctionName, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute(strCreateFunctionAssValidationCmd_MsgRestrictions)
        End If
    End Sub

    ''' <summary>
    ''' Generates the procedure that renames a prospect code after a business partner is added or
    ''' updated. On HANA an existing procedure is dropped and recreated from a resource script whose
    ''' $[UPDForZUs] placeholder is filled in. On SQL Server the whole body is built inline and
    ''' issued as ALTER or CREATE depending on whether the procedure exists. In both branches, one
    ''' UPDATE line is added for each valid entry of the ASSVC_RECODZU general parameter.
    ''' </summary>
    Private Sub SQLInstall_spPostUpdateClient()
        Const strProc As String = "IXVINOR_SD1_SP_PostUpdateClient"
        Dim strSQL As String = ""
        If SBOTools.IsB1HVersion Then
            If SBOTools.SQL_ObjectExist(strProc, SBOTools.Sql_Object_Type.GeneralProcedure) Then ADOTools.DropProcedure(ADOcnSBO, SBOcomp.CompanyDB, strProc, SBOcomp.DbServerType)
            strSQL = My.Resources.resSQL_HANA.CreateProcPostUpdateClient
            ' ASSVC_RECODZU is read as a comma-separated list of Table.Field entries. For example,
            ' "T1.F1, T2.F2" yields "UPDATE T1 SET F1 = :list_of_cols_val_tab_del WHERE F1 =
            ' :CodeProspect" and a matching line for T2.
            Dim ListOfZUs As String = SD_One_Tools.clsParamGeneraux.ASSVC_RECODZU
            If ListOfZUs <> "" Then
                Dim arrZUs() As String = ListOfZUs.Split(",") 'Decomposes de list of ZUs
                Dim KeyTable As String
                Dim KeyField As String
                Dim strUpds As String = ""
                For Each curZU As String In arrZUs
                    ' Entries are skipped without any message when they are blank, have no dot or
                    ' more than one dot, or have an empty table or field part. For example, "T1"
                    ' and "T1.F1.X" add nothing.
                    If curZU.Trim <> "" Then
                        If curZU.Split(".").Length = 2 Then
                            If curZU.Split(".")(0).Trim <> "" Then
                                If curZU.Split(".")(1).Trim <> "" Then
                                    KeyTable = curZU.Split(".")(0).Trim
                                    KeyField = curZU.Split(".")(1).Trim
                                    ' Table and field names are placed in the SQL exactly as typed
                                    ' (trimmed, unquoted), so their case and any special
                                    ' characters must already suit HANA.
                                    strUpds &= "" & vbTab & vbTab & "    UPDATE " & KeyTable & " SET " & KeyField & " = :list_of_cols_val_tab_del WHERE " & KeyField & " = :CodeProspect " & vbCrLf
                                End If
                            End If
                        End If
                    End If
                Next
                ' The placeholder is replaced even when every entry was skipped, which gives the
                ' same body as an empty parameter.
                strSQL = strSQL.Replace("$[UPDForZUs]", strUpds)
            Else
                ' Without this replacement the literal $[UPDForZUs] would remain in the script and
                ' the statement would not compile.
                strSQL = strSQL.Replace("$[UPDForZUs]", "")
            End If
            ADOcnSBO.Execute(strSQL)
        Else
            ' Using ALTER on an existing procedure updates it in place instead of dropping it, so
            ' the object keeps its identity between runs.
            If SBOTools.SQL_ObjectExist(strProc, SBOTools.Sql_Object_Type.GeneralProcedure) Then
                strSQL = "ALTER "
            Else
                strSQL = "CREATE "
            End If
            ' For business partner objects ('2'), an added or updated 'L' card copies its own
            ' CardCode into U_IXVINOR_SD1_PRPCODE. For a 'C' card with a non-empty prospect code,
            ' the generated ZU updates switch the old prospect code to the new CardCode, and then
            ' the prospect code is cleared.
            strSQL &= "PROCEDURE IXVINOR_SD1_SP_PostUpdateClient(@object_type  nvarchar(20), @transaction_type nvarchar(1),@list_of_cols_val_tab_del nvarchar(255)) AS " & vbCrLf & _
                "BEGIN " & vbCrLf & _
                " ---  ************** Cette procédure est autogénérée par SD-One ***************** " & vbCrLf & _
                " ---  Les modifications seronts écrasées à chaque redémarrage de l'add-on en manager " & vbCrLf & _
                "    DECLARE @TypePart as nchar(1) " & vbCrLf & _
                "    DECLARE @CodeProspect as nvarchar(15) " & vbCrLf & _
                "    IF @object_type = '2'" & vbCrLf & _
                "    BEGIN" & vbCrLf & _
                vbTab & "    SELECT @TypePart = CardType , @CodeProspect = isnull(U_IXVINOR_SD1_PRPCODE,'') from OCRD where CardCode = @list_of_cols_val_tab_del " & vbCrLf & _
                vbTab & "    If @TypePart = 'L' and @transaction_type in ('A','U')  " & vbCrLf & _
                vbTab & "    " & vbTab & "UPDATE OCRD SET U_IXVINOR_SD1_PRPCODE= CardCode where CardCode = @list_of_cols_val_tab_del " & vbCrLf & _
                vbTab & "    IF @TypePart = 'C' and @CodeProspect <>'' and @transaction_type in ('A','U') " & vbCrLf & _
                vbTab & "    begin  " & vbCrLf
            ' The parsing rules are the same as in the HANA branch, but the generated lines use
            ' the @ parameter names of this T-SQL body. They are appended inside the begin block
            ' opened for 'C' cards, so they run before the prospect code is cleared.
            Dim ListOfZUs As String = SD_One_Tools.clsParamGeneraux.ASSVC_RECODZU
            If ListOfZUs <> "" Then
                Dim arrZUs() As String = ListOfZUs.Split(",") 'Decomposes de list of ZUs
                Dim KeyTable As String
                Dim KeyField As String
                For Each curZU As String In arrZUs
                    If curZU.Trim <> "" Then
                        If curZU.Split(".").Length = 2 Then
                            If curZU.Split(".")(0).Trim <> "" Then
                                If curZU.Split(".")(1).Trim <> "" Then
                                    KeyTable = curZU.Split(".")(0).Trim
                                    KeyField = curZU.Split(".")(1).Trim
                                    strSQL &= "" & vbTab & vbTab & "    UPDATE " & KeyTable & " SET " & KeyField & "= @list_of_cols_val_tab_del where " & KeyField & " = @CodeProspect " & vbCrLf
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            ' The clearing runs after the ZU updates. Those updates use the @CodeProspect value
            ' read earlier, so clearing OCRD does not affect them. The trailing end, END and END
            ' close, in order, the 'C' block, the object-type block and the procedure.
            strSQL &= vbTab & vbTab & "    UPDATE OCRD SET U_IXVINOR_SD1_PRPCODE= null where CardCode = @list_of_cols_val_tab_del " & vbCrLf & _
                vbTab & "    end " & vbCrLf & _
                "    END" & vbCrLf & _
                "END "
            ADOcnSBO.Execute(strSQL)
        End If
        strSQL = Nothing
    End Sub

#Region "SDOne COMPONENTS REPORTS/DIALOGS/USERDATA COLUMNS FOR LIST"

    Private Sub LoadFieldSize()
        SizeOfCodeTU = ADOTools.ColumnSize(ADOcnSBO, SBOcomp.CompanyDB, "@IXVINOR_DOSSIER", "Code", SBOcomp.DbServerType)
        SizeOfCardCode = ADOTools.ColumnSize(ADOcnSBO, SBOcomp.CompanyDB, "OCRD", "CardCode", SBOcomp.DbServerType)
        SizeOfProject = ADOTools.ColumnSize(ADOcnSBO, SBOcomp.CompanyDB, "OPRJ", "PrjCode", SBOcomp.DbServerType)
        SizeOfAdresse = ADOTools.ColumnSize(ADOcnSBO, SBOcomp.CompanyDB, "CRD1", "Address", SBOcomp.DbServerType)
        SizeOfContacts = ADOTools.ColumnSize(ADOcnSBO, SBOcomp.CompanyDB, "OCPR", "Name", SBOcomp.DbServerType)
    End Sub

#End Region
End Module
