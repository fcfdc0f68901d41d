' The start through the add-on's own code on the stand-ins: install on an empty company, SQL objects,
' second start changes nothing, licence refused with its form open and no add-on menu, then InitMenu behind it.

Public Class StartTests
    ' Row counts of the metadata tables and the numbers of columns, routines and views of the company.
    Private Shared Function Snapshot() As String
        ' Row counts of the listed tables, then counts of columns, routines, views and index
        ' entries (STATISTICS) in the current schema. Two equal snapshots mean a start added
        ' nothing. ROUTINES filters on ROUTINE_SCHEMA, the other views on TABLE_SCHEMA.
        Dim r As New List(Of String)
        For Each t In {"OUTB", "CUFD", "UFD1", "OUKD", "CSHS", "OUQR", "OQCN", "OUPT", "UPT1", "USR3", "@IXVINOR_PARAMHORAIRES", "@IXVINOR_SD_IMPR", "OUDP"}
            r.Add(t & "=" & Scalar("SELECT COUNT(*) FROM """ & t & """").ToString)
        Next
        For Each t In {"COLUMNS", "ROUTINES", "VIEWS", "STATISTICS"}
            r.Add(t & "=" & Scalar("SELECT COUNT(*) FROM information_schema." & t & " WHERE " & If(t = "ROUTINES", "ROUTINE", "TABLE") & "_SCHEMA = DATABASE()").ToString)
        Next
        Return String.Join(" ", r)
    End Function

    ''' <summary>
    ''' Depth-first list of the menu's UID followed by the UIDs of all its submenus.
    ''' </summary>
    Private Shared Function Tree(uid As String) As List(Of String)
        Dim l As New List(Of String) From {uid}
        For Each m As SAPbouiCOM.MenuItem In SBOTools.SBOapp.Menus.Item(uid).SubMenus
            l.AddRange(Tree(m.UID))
        Next
        Return l
    End Function

    <Fact>
    Public Sub InstallLicenceAndMenus()
        Fresh("sdone_test_start")
        ' The first start on an empty company installs everything, then shows the licence form and
        ' builds no add-on menu, with no error text.
        Dim run1 As String = Start("forms", "menus", "quit")
        Assert.Contains("FORM OPEN IXVINOR_Licence", run1)
        Assert.Contains("IXVINOR_Licence IXVINOR_Licence ""Licence""", run1)
        Assert.DoesNotContain("IXVINOR_SD-One", run1)
        Assert.DoesNotContain("ERREUR", run1)
        Connect()

        For Each t In {"IXVINOR_DOSSIER", "IXVINOR_TACHE", "IXVINOR_SUIVITACHE", "IXVINOR_PARAMGENERAUX", "IXVINOR_FRAIS", "IXVINOR_TACHESTATUS"}
            Assert.True(SBOTools.UDTExists(t), t)
        Next
        For Each tf In {"@IXVINOR_DOSSIER.U_CardCode", "@IXVINOR_TACHE.U_Description", "OCLG.U_IXVINOR_Dossier", "RDR1.U_IXVINOR_Dossier", "OCRD.U_IXVINOR_SD1_PRPCODE", "OHEM.U_IXVINOR_Taux"}
            Dim p = tf.Split("."c)
            Assert.True(SBOTools.UDFExists(p(0), p(1).Substring(2)), tf)
            Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = '" & p(0) & "' AND COLUMN_NAME = '" & p(1) & "'")))
        Next
        For Each o In {"IXVINOR_SD1_SP_PostUpdateClient", "OPT1_SD1_spTransactionNotification", "IXVINOR_SDOne_ValConso", "IXVINOR_GetDossiersDoc", "IXVINOR_SDOne_Marge"}
            Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM information_schema.ROUTINES WHERE ROUTINE_SCHEMA = DATABASE() AND ROUTINE_NAME = '" & o & "'")))
        Next
        For Each o In {"IXVINOR_ListeDoc_Dossier", "IXVINOR_Saisie_Dossiers", "SDOne_VentilationFret", "SDONE_Marge", "IXVINOR_SD1_ListeDocs"}
            Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = '" & o & "'")))
        Next
        ' The install writes seven hour-setting rows and more than 20 permissions.
        Assert.Equal(7, CInt(Scalar("SELECT COUNT(*) FROM ""@IXVINOR_PARAMHORAIRES""")))
        Assert.True(CInt(Scalar("SELECT COUNT(*) FROM OUPT WHERE PermId LIKE 'IXVINOR%'")) > 20)

        Dim first = Snapshot()
        ' A second start shows no message and leaves every count in the snapshot unchanged.
        Dim run2 As String = Start("quit")
        Assert.DoesNotContain("MESSAGE:", run2)
        Assert.Equal(first, Snapshot())

        ' A reports folder with one report in the menu (as the general settings set it), for the print submenu.
        Dim rpt As String = IO.Path.Combine(IO.Path.GetTempPath(), "sdone_test_rpt_" & Process.GetCurrentProcess.Id)
        IO.Directory.CreateDirectory(rpt)
        IO.File.WriteAllText(IO.Path.Combine(rpt, "Dossier.rpt"), "TITLE: Dossier" & vbLf & "SQL:" & vbLf & "SELECT ""Code"" FROM ""@IXVINOR_DOSSIER""")
        ' One active menu print row coded ST1 in the settings' reports folder; InitMenu turns it
        ' into the IXVINOR_SD_PRINTST1 print entry.
        Scalar("INSERT INTO ""@IXVINOR_PARAMGENERAUX"" (""Code"", ""Name"", ""U_CheminRPT"") VALUES ('1', '1', '" & rpt & "');" &
               "INSERT INTO ""@IXVINOR_SD_IMPR"" (""Code"", ""Name"", ""U_MenuName"", ""U_RptFile"", ""U_Active"", ""U_IsMenu"", ""U_Ordre"") VALUES ('ST1', 'ST1', 'Fiche dossier', 'Dossier.rpt', 'Y', 'Y', 1)")

        ' Without a valid licence in database storage the status is not OK, and the licence form
        ' can still be opened.
        Assert.NotEqual(LicenseLib.enLicenseStatut.OK, LicenseLib.CheckLicense(LicenseLib.en_StorageType.Database))
        LicenseLib.ShowFrmLicense()
        Assert.True(SBOTools.FormExists("IXVINOR_Licence"))

        ' InitMenu run behind the licence form gives the manager the settings, print and reinstall
        ' entries.
        Run("InitMenu")
        Dim manager = Tree("IXVINOR_SD-One_Main")
        For Each m In {"IXVINOR_SD-One_Dossiers", "IXVINOR_SD-One_SaisieTmp", "IXVINOR_ParamGen", "IXVINOR_SD-One_Print", "IXVINOR_SD_PRINTST1", "IXVINOR_SD1-SQL-Install", "IXVINOR_SD1-FMS-Install"}
            Assert.Contains(m, manager)
        Next

        IO.Directory.Delete(rpt, True)

        ' Another user's tree keeps the case-file entries but lacks the settings and reinstall
        ' entries, so it is smaller.
        Connect("jdupont")
        Run("InitMenu")
        Dim user = Tree("IXVINOR_SD-One_Main")
        Assert.Contains("IXVINOR_SD-One_Dossiers", user)
        Assert.Contains("IXVINOR_SD-One_SaisieTmp", user)
        Assert.DoesNotContain("IXVINOR_ParamGen", user)
        Assert.DoesNotContain("IXVINOR_SD1-SQL-Install", user)
        Assert.True(user.Count < manager.Count)
    End Sub
End Class
