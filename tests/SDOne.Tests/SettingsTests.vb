' General settings, case-file numbering, case-file user fields, case codes on document lines, item search,
' user-table menus and reinstall entries, driven through the client stand-in on an installed test company.
Imports SAPbouiCOM
Imports WF = System.Windows.Forms

''' <summary>
''' Builds one test company shared by every test in the class. The settings row can only be inserted
''' after the first start has created its table. The second start runs with item search at level 2
''' already on. The temporary folder name ends in the process id, so separate test runs do not share
''' files.
''' </summary>
Public Class SettingsFixture
    Public ReadOnly Cs As String
    ''' <summary>
    ''' Holds the sample report and parameter files, plus the report folders that Reports creates
    ''' under it.
    ''' </summary>
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "sdone_test_j20_" & Process.GetCurrentProcess.Id)

    Public Sub New()
        Fresh("sdone_test_j20")
        Start("quit") ' the manager's first start: the install
        ' The item search option (level 2) is on at the next start, which installs its tables.
        Scalar("INSERT INTO ""@IXVINOR_PARAMGENERAUX"" (Code, Name, U_RechercheAv, U_NbNiveau) VALUES ('1', '1', 'Y', 2)")
        Start("quit")
        Cs = SAPbobsCOM.StandInDb.ConnectionString
        Directory.CreateDirectory(Dir)
        ' A report file with a TITLE line and a SQL section; Settings_AddReportAttachParamsDelete
        ' picks it as a new menu report.
        File.WriteAllText(Path.Combine(Dir, "Clients.rpt"), "TITLE: Clients" & vbLf & "SQL:" & vbLf & "SELECT ""CardCode"" FROM OCRD")
        ' One semicolon-separated line; the same test attaches it as the parameter file of the
        ' report row it adds.
        File.WriteAllText(Path.Combine(Dir, "Clients.txt"), "CARDCODE;C0001;Client")
    End Sub
End Class

''' <summary>
''' xUnit builds the fixture once and creates a new instance of this class for each test. Each test
''' therefore reconnects, rebuilds the menus and gets its own empty Out. Assertions on messages only
''' see text written during that test.
''' </summary>
Public Class SettingsTests
    Implements IClassFixture(Of SettingsFixture)
    Private ReadOnly Fx As SettingsFixture
    ''' <summary>
    ''' Receives console output once the constructor has redirected it; message and status
    ''' assertions search this text.
    ''' </summary>
    Private ReadOnly Out As New StringWriter

    Public Sub New(fx As SettingsFixture)
        Me.Fx = fx
        ' The connection string is assigned before Connect and InitMenu run, so both work on the
        ' fixture's company.
        SAPbobsCOM.StandInDb.ConnectionString = fx.Cs
        Connect()
        Run("InitMenu")
        ' Output is redirected only after connecting and building the menus, so their messages
        ' never reach Out.
        Console.SetOut(Out)
    End Sub

    ''' <summary>
    ''' Counts the open forms before clicking, then returns the form at that index, which is the one
    ''' the click added. For example, with two forms open, n is 2 and the new form is Item(2) in the
    ''' zero-based collection.
    ''' </summary>
    Private Shared Function Menu(uid As String) As Form
        Dim n = SBOTools.SBOapp.Forms.Count
        Host.ClickMenu(uid)
        Return SBOTools.SBOapp.Forms.Item(n)
    End Function
    ''' <summary>
    ''' Joins the chosen columns of each DataTable row with "|" and the rows with ";". With two rows
    ''' and columns A and B, the result reads "a0|b0;a1|b1".
    ''' </summary>
    Private Shared Function Rows(f As Form, grid As String, ParamArray cols() As String) As String
        Dim t As DataTable = CType(f.Items.Item(grid).Specific, Grid).DataTable
        Return String.Join(";", Enumerable.Range(0, t.Rows.Count).Select(Function(r) String.Join("|", cols.Select(Function(c) Conv.ToText(t.GetValue(c, r))))))
    End Function
    ''' <summary>
    ''' Each print row becomes Code:MenuName:RptFile:ParamFile:IsMenu, sorted by Code as text and
    ''' joined with "|". CONCAT_WS keeps empty strings, so a row without a parameter file shows
    ''' "::", as in "1:Liste des dossiers:ListeDossiers.rpt::Y".
    ''' </summary>
    Private Function Prints() As String
        Return Q("SELECT GROUP_CONCAT(CONCAT_WS(':', Code, U_MenuName, U_RptFile, U_ParamFile, U_IsMenu) ORDER BY Code SEPARATOR '|') FROM ""@IXVINOR_SD_IMPR""")
    End Function

    ' A reports folder already set up (marker present) with two print rows.
    Private Function Reports(name As String) As String
        ' The folder gets the 2_0_0_0.ver marker and two empty report files whose names match the
        ' print rows inserted below.
        Dim d = Path.Combine(Fx.Dir, name)
        Directory.CreateDirectory(d)
        For Each n In {"2_0_0_0.ver", "ListeDossiers.rpt", "FicheDossier.rpt"}
            File.WriteAllText(Path.Combine(d, n), "")
        Next
        ' Points the settings at the folder with level 2. It replaces every print row with a menu
        ' row (IsMenu Y) and a case-file row (form type set, IsMenu N).
        Scalar("UPDATE ""@IXVINOR_PARAMGENERAUX"" SET U_CheminRPT = '" & d & "', U_NbNiveau = 2; DELETE FROM ""@IXVINOR_SD_IMPR"";" &
               "INSERT INTO ""@IXVINOR_SD_IMPR"" (Code, Name, U_MenuName, U_RptFile, U_ParamFile, U_FormType, U_Active, U_IsMenu, U_Ordre, U_UseActiveX) VALUES " &
               "('1', '1', 'Liste des dossiers', 'ListeDossiers.rpt', '', '', 'Y', 'Y', 1, 'N'), ('2', '2', 'Fiche dossier', 'FicheDossier.rpt', '', 'IXVINOR_Dossier', 'Y', 'N', 2, 'N')")
        Return d
    End Function

    ' The add-on's file dialog (on its own thread) is answered with file; then its window thread is waited for.
    Private Shared Sub Pick(file As String)
        ' Polls for the dialog up to 100 times, 100 ms apart (about 10 s), answers it, then waits
        ' just as long for the dialog's thread to finish.
        Dim d As WF.Form = Nothing
        For i = 1 To 100
            d = FileDialogs.Shown()
            If d IsNot Nothing Then Exit For
            Thread.Sleep(100)
        Next
        FileDialogs.Answer(d, file)
        For i = 1 To 100
            If Not FileDialogs.Busy(Thread.CurrentThread) Then Exit For
            Thread.Sleep(100)
        Next
    End Sub

    <Fact>
    Public Sub Settings_FirstSaveImportsStandardReports()
        ' The folder holds one older report and the stored path is blank, with no print rows, so
        ' this save is the first one that has a reports folder.
        Dim d = Path.Combine(Fx.Dir, "first")
        Directory.CreateDirectory(d)
        File.WriteAllText(Path.Combine(d, "Ancien.rpt"), "x")
        Scalar("UPDATE ""@IXVINOR_PARAMGENERAUX"" SET U_CheminRPT = '', U_NbNiveau = 2; DELETE FROM ""@IXVINOR_SD_IMPR""")
        Dim f = Menu("IXVINOR_ParamGen")
        Assert.Equal("IXVINOR_Param", f.TypeEx)
        Assert.False(f.Items.Item("tRepScan").Visible) ' licence option
        Assert.False(f.Items.Item("bAddMenu").Enabled) ' no reports folder yet
        Host.TypeInto(f.Items.Item("tChemin"), d)
        ' A blank level is stored as 1, as the assertion on the settings row shows.
        Host.TypeInto(f.Items.Item("tNbNiv"), "")
        Host.TypeInto(f.Items.Item("cCtrVente"), "Y")
        ' The save runs inside Beside with StdReports.zip. The assertions below show what it
        ' produced: the standard print rows, the version marker, the report files and an import
        ' message.
        Beside({"StdReports.zip"}, Sub() Click(f, "1"))
        Assert.Contains("MESSAGE: Les paramétres standards d'impressions ont été importés", Out.ToString)
        Assert.Equal(d & "|1|Y", Q("SELECT CONCAT_WS('|', U_CheminRPT, U_NbNiveau, U_CtrVente) FROM ""@IXVINOR_PARAMGENERAUX"""))
        ' Only the start is checked: the two standard rows come first, and any further imported
        ' rows may follow.
        Assert.StartsWith("1:Liste des dossiers:ListeDossiers.rpt::Y|2:Fiche dossier:FicheDossier.rpt::N", Prints())
        Assert.True(File.Exists(Path.Combine(d, "2_0_0_0.ver")) AndAlso File.Exists(Path.Combine(d, "ListeDossiers.rpt")))
        ' The report that was already in the folder is found in the SaveReports_2_0_0_0 subfolder
        ' named after the marker.
        Assert.True(File.Exists(Path.Combine(d, "SaveReports_2_0_0_0", "Ancien.rpt")))
        ' No AutoParam file is left in the reports folder after the import.
        Assert.Empty(Directory.GetFiles(d, "AutoParam*"))
        Assert.StartsWith("ListeDossiers.rpt|Liste des dossiers", Rows(f, "ZeGridMenu", "Fichier Modèle", "Nom Menu"))
        ' The add button becomes enabled once a reports folder is saved.
        Assert.True(f.Items.Item("bAddMenu").Enabled)
    End Sub

    <Fact>
    Public Sub Settings_AddReportAttachParamsDelete()
        Dim d = Reports("add")
        Dim f = Menu("IXVINOR_ParamGen")
        ' The Fold2 tab shows pane level 2, where the print grids and their buttons live.
        Click(f, "Fold2")
        Assert.Equal(2, f.PaneLevel)
        Click(f, "bAddMenu")
        Pick(Path.Combine(Fx.Dir, "Clients.rpt"))
        ' Adding a report renumbers every code from 0. The two existing rows become 0 and 1, and
        ' the new row gets code 2 with an empty menu name and IsMenu Y. The picked file is copied
        ' into the reports folder.
        Assert.Equal("0:Liste des dossiers:ListeDossiers.rpt::Y|1:Fiche dossier:FicheDossier.rpt::N|2::Clients.rpt::Y", Prints())
        Assert.True(File.Exists(Path.Combine(d, "Clients.rpt")))
        Cell(f, "ZeGridMenu", "Nom Menu", 1, "Liste des clients")
        Click(f, "ZeGridMenu", 1, "Nom Menu")
        Click(f, "bParam") ' the grid is saved first: the row gets a new code, the file goes to it
        Pick(Path.Combine(Fx.Dir, "Clients.txt"))
        ' Codes follow grid order, menu rows first. The renamed Clients row is row 1 of the menu
        ' grid, so it gets code 1 and the case-file row moves to 2. The parameter file is copied
        ' next to the reports.
        Assert.Equal("0:Liste des dossiers:ListeDossiers.rpt::Y|1:Liste des clients:Clients.rpt:Clients.txt:Y|2:Fiche dossier:FicheDossier.rpt::N", Prints())
        Assert.True(File.Exists(Path.Combine(d, "Clients.txt")))
        Click(f, "bAddDoss")
        Pick(Path.Combine(Fx.Dir, "absent.rpt")) ' no such file: the dialog is cancelled, nothing added
        Assert.Contains("ERROR: no file", Out.ToString)
        ' Selects the first row of the case-file grid. Deleting it removes both the print row and
        ' its report file from the folder.
        Click(f, "ZeGridDos", 0, "Nom Impression")
        Click(f, "bDelDos")
        Assert.DoesNotContain("Fiche dossier", Prints())
        Assert.False(File.Exists(Path.Combine(d, "FicheDossier.rpt")))
    End Sub

    <Fact>
    Public Sub Settings_RefusedPrintRowRollsBackAll_ThenExtraTablesSaved()
        Reports("refuse")
        Dim f = Menu("IXVINOR_ParamGen")
        ' The level is changed to 4 and the first menu name is blanked in the same save.
        Host.TypeInto(f.Items.Item("tNbNiv"), "4")
        Cell(f, "ZeGridMenu", "Nom Menu", 0, "")
        Click(f, "1")
        ' The blank menu name refuses the print rows. The level stays 2 and the print rows are
        ' unchanged, so the whole save is rolled back, not only its print part.
        Assert.Contains("STATUS Error: Impossible d'enregistrer les paramètres d'impression.", Out.ToString)
        Assert.Equal("2", Q("SELECT U_NbNiveau FROM ""@IXVINOR_PARAMGENERAUX"""))
        Assert.Equal("1:Liste des dossiers:ListeDossiers.rpt::Y|2:Fiche dossier:FicheDossier.rpt::N", Prints())
        Cell(f, "ZeGridMenu", "Nom Menu", 0, "Dossiers")
        ' Row 0 of the extra-tables grid gets a table and a menu label. bAddTab adds row 1, which
        ' gets a table name and its Visible box toggled.
        Cell(f, "ZeTbSup", "Table", 0, "IXVINOR_T1") : Cell(f, "ZeTbSup", "Menu affiché", 0, "Essais")
        Click(f, "bAddTab")
        Cell(f, "ZeTbSup", "Table", 1, "IXVINOR_T2") : Click(f, "ZeTbSup", 1, "Visible")
        Click(f, "1")
        ' With the name filled again, the level and print rows are saved, and the print codes are
        ' renumbered from 0.
        Assert.Equal("4", Q("SELECT U_NbNiveau FROM ""@IXVINOR_PARAMGENERAUX"""))
        Assert.Equal("0:Dossiers:ListeDossiers.rpt::Y|1:Fiche dossier:FicheDossier.rpt::N", Prints())
        ' Table rows get eight-digit, zero-padded codes in grid order. The first row keeps Visible
        ' N; the clicked second row is Y.
        Assert.Equal("00000000|IXVINOR_T1|Essais|N;00000001|IXVINOR_T2||Y", Q("SELECT GROUP_CONCAT(CONCAT_WS('|', Code, U_Name, U_DisplayName, U_Visible) ORDER BY Code SEPARATOR ';') FROM ""@IXVINOR_PARAMTAB"""))
    End Sub

    <Fact>
    Public Sub Numbering_SavesCheckedCodes()
        ' Every department starts with next number 00000 and a counter width of 5.
        Scalar("UPDATE OUDP SET U_IXVINOR_Next = '00000', U_IXVINOR_Cpt = 5")
        Dim f = Menu("IXVINOR_Numerotation")
        Assert.Equal("IXVINOR_PNumDos", f.TypeEx)
        Assert.Equal("ING Ingénierie|00000;MAI Maintenance|00000;ADM Administration|00000", Rows(f, "ZeGrid", "Service", "Prochain dossier"))
        ' Row 0 gets AB001 with a counter on 3 characters; its last 3 characters are digits, so
        ' the save succeeds.
        Cell(f, "ZeGrid", "Prochain dossier", 0, "AB001") : Cell(f, "ZeGrid", "Increment du compteur sur x caractères", 0, "3")
        Click(f, "1")
        Cell(f, "ZeGrid", "Prochain dossier", 1, "C12")
        Click(f, "1")
        ' C12 has 3 characters, where the message requires 5 for that department.
        Assert.Contains("MAI Maintenance. Le prochain numéro doit contenir 5 caractères", Out.ToString)
        Cell(f, "ZeGrid", "Prochain dossier", 1, "CX0A1") : Cell(f, "ZeGrid", "Increment du compteur sur x caractères", 1, "4")
        Click(f, "1")
        ' With width 4, the last four characters of CX0A1 are X0A1, which are not all digits, so
        ' the row is refused.
        Assert.Contains("Les 4 derniers caractères du prochain dossier ne sont pas des chiffres", Out.ToString)
        ' Only the first department changed: rows 1 and 2 still read 00000:5, so neither refused
        ' save wrote them.
        Assert.Equal("AB001:3|00000:5|00000:5", Q("SELECT GROUP_CONCAT(CONCAT(U_IXVINOR_Next, ':', U_IXVINOR_Cpt) ORDER BY Code SEPARATOR '|') FROM OUDP"))
    End Sub

    <Fact>
    Public Sub CaseFileUserFields_RewritesDefinitions()
        ' Each field is added through UserFieldsMD only when it is not yet in CUFD, so the test
        ' can run again on the same company. A non-zero Add result raises the company's last
        ' error.
        For Each fd In {({"Priorite", "Priorité"}), ({"Zone", "Zone géographique"})}
            If Q("SELECT COUNT(*) FROM CUFD WHERE TableID = '@IXVINOR_DOSSIER' AND AliasID = '" & fd(0) & "'") = "0" Then
                Dim md As SAPbobsCOM.UserFieldsMD = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                md.TableName = "@IXVINOR_DOSSIER" : md.Name = fd(0) : md.Description = fd(1) : md.Size = 30 : md.EditSize = 30
                If md.Add() <> 0 Then Throw New Exception(SBOTools.SBOcomp.GetLastErrorDescription)
            End If
        Next
        ' Clearing the definitions table makes the form list the fields from their metadata, with
        ' default values.
        Scalar("DELETE FROM ""@IXVINOR_DOSSIERZU""")
        Dim f = Menu("IXVINOR_DefZUDossier")
        Assert.Equal("IXVINOR_DossierZU|Définition des ZU Dossier", f.TypeEx & "|" & f.Title)
        Dim cols = {"Nom ZU", "Ordre", "Affichée dans dossier", "Lecture Seule", "Onglet d'affichage"}
        Assert.Equal("Priorite|0|N|N|ZU;Zone|0|N|N|ZU", Rows(f, "ZeGrid", cols)) ' the standard and add-on fields are left out
        ' Row 0 is given order 2, display in the case file and the GEN tab; row 1 is only made
        ' read-only.
        Cell(f, "ZeGrid", "Ordre", 0, "2") : Click(f, "ZeGrid", 0, "Affichée dans dossier") : Cell(f, "ZeGrid", "Onglet d'affichage", 0, "GEN")
        Click(f, "ZeGrid", 1, "Lecture Seule")
        Click(f, "1")
        ' The saved rows also carry the field descriptions taken from the field metadata.
        Assert.Equal("Priorite|Priorité|2|Y|N|GEN;Zone|Zone géographique|0|N|Y|ZU", Q("SELECT GROUP_CONCAT(CONCAT_WS('|', U_FieldID, U_Description, U_PosX, U_IsDisplayed, U_IsReadOnly, U_DisplayType) ORDER BY Code SEPARATOR ';') FROM ""@IXVINOR_DOSSIERZU"""))
        ' Reopening the form reads back the saved definitions instead of the defaults.
        Assert.Equal("Priorite|2|Y|N|GEN;Zone|0|N|Y|ZU", Rows(Menu("IXVINOR_DefZUDossier"), "ZeGrid", cols))
    End Sub

    <Fact>
    Public Sub DocumentLines_CaseCodeCopiedAndRazCleared()
        Scalar("UPDATE OQUT SET U_IXVINOR_Dossier = 'D0001'; UPDATE QUT1 SET U_IXVINOR_Dossier = IF(LineNum = 1, 'D0009', NULL);" &
               "UPDATE ORDR SET U_IXVINOR_Dossier = 'D0002'; UPDATE RDR1 SET U_IXVINOR_Dossier = NULL; UPDATE OPOR SET U_IXVINOR_Dossier = 'raz'; UPDATE POR1 SET U_IXVINOR_Dossier = 'X'")
        ' Returns a table's line codes in line order, with '-' standing for NULL.
        Dim lines = Function(t As String) Q("SELECT GROUP_CONCAT(COALESCE(U_IXVINOR_Dossier, '-') ORDER BY LineNum) FROM " & t)
        Dim f = Menu("IXVINOR_MAJLines")
        Host.TypeInto(f.Items.Item("chVte"), "Y") : Host.TypeInto(f.Items.Item("tCodeDoss"), "D0001")
        Host.Answers.Enqueue(2) ' "Non": nothing done, the form stays
        Click(f, "bUpdate")
        Assert.Contains("pour les documents de ventes pour le dossier D0001. Confirmez-vous", Out.ToString)
        Assert.False(f.Closed)
        ' After the refusal no line has changed.
        Assert.Equal("-,D0009,-", lines("QUT1"))
        Host.Answers.Enqueue(1)
        Click(f, "bUpdate")
        Assert.True(f.Closed)
        Assert.Equal("D0001,D0009,D0001", lines("QUT1"))
        Assert.Equal("-,-,-", lines("RDR1")) ' another case code
        Connect() ' the update set AppPath to the exe's folder (in a test, the test host's)
        f = Menu("IXVINOR_MAJLines")
        ' With no case code typed and both sales and purchases ticked, every document of both
        ' kinds is processed.
        Host.TypeInto(f.Items.Item("chVte"), "Y") : Host.TypeInto(f.Items.Item("chAch"), "Y")
        Host.Answers.Enqueue(1)
        Click(f, "bUpdate")
        Assert.Contains("pour les documents de ventes et d'achats. Confirmez-vous", Out.ToString)
        ' Every order line takes the order header's code.
        Assert.Equal("D0002,D0002,D0002", lines("RDR1"))
        ' The raz header code ends up clearing both the header and its lines, leaving empty text
        ' on each side of the bar.
        Assert.Equal("|", Q("SELECT CONCAT(U_IXVINOR_Dossier, '|', (SELECT GROUP_CONCAT(U_IXVINOR_Dossier) FROM POR1)) FROM OPOR"))
    End Sub

    ' Search option on (as Sub Main sets it from the settings), the manager in department ADM, families of level 2.
    Private Shared Sub SearchOn()
        ' The flag is a shared static field set by reflection; the item search tests reset it in
        ' Finally so later tests run without search.
        TestDb.SDOne.GetField("RechercheActivated").SetValue(Nothing, True)
        ' Items in group 102 belong to ING and all other groups to ADM. Two level-2 families hang
        ' under family 1 code 100. Only A0001 and A0002 get a level-2 family.
        Scalar("UPDATE ""@IXVINOR_PARAMGENERAUX"" SET U_RechercheAv = 'Y', U_NbNiveau = 2; DELETE FROM ""@IXVINOR_ACTIVITE""; DELETE FROM ""@IXVINOR_FAMILLE2"";" &
               "INSERT INTO ""@IXVINOR_ACTIVITE"" (Code, Name) VALUES ('ADM', 'ADM Administration'), ('ING', 'ING Ingénierie');" &
               "UPDATE OITB SET U_IXVINOR_Activite = IF(ItmsGrpCod = 102, 'ING', 'ADM');" &
               "INSERT INTO ""@IXVINOR_FAMILLE2"" (Code, Name, U_Famille1, U_Famille2) VALUES ('F21', 'F21', '100', 'Portables'), ('F22', 'F22', '100', 'Ecrans');" &
               "UPDATE OITM SET U_IXVINOR_Famille2 = CASE ItemCode WHEN 'A0001' THEN 'Portables' WHEN 'A0002' THEN 'Ecrans' END")
    End Sub

    <Fact>
    Public Sub ItemSearch_OnDocumentLines()
        SearchOn()
        Try
            Dim o = HostForms.Open("139", Nothing)
            Dim m = o.Items.Item("38")
            Dim cell = Function(c As String, r As Integer) CStr(CType(m.Specific, Matrix).Columns.Item(c).Cells.Item(r).Specific.Value)
            ' "*0" matches several items, so choosing in the first column opens the search window
            ' instead of completing the cell.
            Host.TypeCell(m, "1", 1, "*0")
            Host.Choose(m, {"A0001"}, 1, "1") ' several matches: the search window instead
            Dim s = Last("IXVINOR_ArtList")
            Assert.Equal("A0001;A0002;S0001", Rows(s, "ZeGrid", "Code Article")) ' S0002 is of another department
            Dim fam2 As ComboBox = s.Items.Item("cFam2").Specific
            ' The three choices are the empty filter, F21 and F22.
            Assert.Equal(3, fam2.ValidValues.Count) ' no filter, F21, F22
            Host.TypeInto(s.Items.Item("cFam2"), "F22")
            Assert.Equal("A0002|Ecrans", Rows(s, "ZeGrid", "Code Article", "Famille 2"))
            Host.TypeInto(s.Items.Item("cFam1"), "101") ' the level 2 choice is no longer offered: dropped
            Assert.Equal("S0001", Rows(s, "ZeGrid", "Code Article"))
            Host.TypeInto(s.Items.Item("cFam1"), "")
            Host.TypeInto(s.Items.Item("cFam2"), "")
            ' Selecting grid rows 0 and 2 writes A0001 and S0001 into matrix rows 1 and 2, one
            ' line per chosen item.
            Click(s, "ZeGrid", 0, "Code Article") : Click(s, "ZeGrid", 2, "Code Article")
            Click(s, "bSelect")
            Assert.True(s.Closed)
            Assert.Equal("A0001|S0001", cell("1", 1) & "|" & cell("1", 2))
            ' "Ecran" matches only A0002, so the search window does not open and the host's value
            ' fills the cell.
            Host.TypeCell(m, "3", 3, "Ecran")
            Host.Choose(m, {"A0002"}, 3, "3") ' one match: the host's own list goes on
            Assert.Null(Last("IXVINOR_ArtList"))
            Assert.Equal("Écran 24 pouces", cell("3", 3))
        Finally
            TestDb.SDOne.GetField("RechercheActivated").SetValue(Nothing, False)
        End Try
    End Sub

    <Fact>
    Public Sub ItemSearch_FromItemFormFind()
        SearchOn()
        Try
            Dim o = HostForms.Open("150", Nothing)
            Host.ClickMenu("1281")
            ' A pattern in field 5 in find mode opens the search window with the matching items
            ' A0001 and A0002.
            Host.TypeInto(o.Items.Item("5"), "A*")
            Click(o, "1")
            Dim s = Last("IXVINOR_ArtList")
            Assert.Equal("A0001;A0002", Rows(s, "ZeGrid", "Code Article"))
            ' A double-click on row 1 loads A0002 and closes the window, leaving the item form in
            ' OK mode.
            Host.DoubleClick(s.Items.Item("ZeGrid"), 1, "Code Article")
            Assert.True(s.Closed)
            Assert.Equal("A0002|" & BoFormMode.fm_OK_MODE.ToString, CStr(o.Items.Item("5").Specific.Value) & "|" & o.Mode.ToString)
        Finally
            TestDb.SDOne.GetField("RechercheActivated").SetValue(Nothing, False)
        End Try
    End Sub

    <Fact>
    Public Sub UserTableMenus_AndReinstallEntries()
        ' The user-table entry is found by its caption under the case-file settings menu; its UID
        ' is UDT followed by the form type it opens.
        Dim udt As MenuItem = SBOTools.SBOapp.Menus.Item("IXVINOR_SD-One_ParamDossiers").SubMenus.Cast(Of MenuItem).First(Function(x) x.String = "Type de dossier")
        Assert.StartsWith("UDT", udt.UID)
        Assert.Equal(udt.UID.Substring(3), Menu(udt.UID).TypeEx) ' the host's own user-table entry
        ' Newest creation time of the schema's routines; the 1.1 s pause lets a reinstall show a
        ' later time, since the value only changes by whole seconds.
        Dim made = Function() Q("SELECT MAX(CREATED) FROM information_schema.ROUTINES WHERE ROUTINE_SCHEMA = DATABASE()")
        Dim before = made()
        Thread.Sleep(1100)
        ' Answer 2 declines, so no routine is recreated and the time stays the same.
        Host.Answers.Enqueue(2)
        Host.ClickMenu("IXVINOR_SD1-SQL-Install")
        Assert.Equal(before, made())
        Host.Answers.Enqueue(1)
        ' Answer 1 confirms. The reinstall runs inside Beside with SqlScripts, and the routines'
        ' creation time changes.
        Beside(SqlScripts, Sub() Host.ClickMenu("IXVINOR_SD1-SQL-Install"))
        Assert.Contains("STATUS Warning: SD-One : Procédures SQL ré-installées", Out.ToString)
        Assert.NotEqual(before, made())
        Dim fms = Q("SELECT QString FROM OUQR WHERE QName = 'Recherche_Dossiers'")
        ' The search query is overwritten, and the FMS reinstall puts back the saved text.
        Scalar("UPDATE OUQR SET QString = 'SELECT 1' WHERE QName = 'Recherche_Dossiers'")
        Host.Answers.Enqueue(1)
        Host.ClickMenu("IXVINOR_SD1-FMS-Install")
        Assert.Equal(fms, Q("SELECT QString FROM OUQR WHERE QName = 'Recherche_Dossiers'"))
    End Sub
End Class
