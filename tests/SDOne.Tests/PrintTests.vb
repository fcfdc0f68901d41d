' Prints. The "Etats" menu (ClsImpressions), the print button of the case-file screen (frmSelectImpression)
' and the report parameters (frmAskForParams), with the standard reports of StdReports.zip and the renderer stand-in.
Imports System.Reflection
Imports IXVINOR_SBOClass
Imports SAPbouiCOM

Public Class PrintFixture
    ''' <summary>
    ''' The process id in the folder name keeps two test runs from sharing the reports folder.
    ''' </summary>
    Public ReadOnly Rpt As String = Path.Combine(Path.GetTempPath(), "sdone_test_j21_" & Process.GetCurrentProcess.Id)
    Public ReadOnly Cs As String

    Public Sub New()
        Fresh("sdone_test_j21")
        Cs = SAPbobsCOM.StandInDb.ConnectionString
        Start("quit")
        ' The standard reports as the general settings import them into the reports folder.
        Directory.CreateDirectory(Rpt)
        ' Reports and AutoParam.sql are taken from StdReports.zip next to the test assembly.
        IXVINOR_ZIP.IXVINOR_ZIP.UnZip(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "StdReports.zip"), Rpt, True)
        ' AutoParam.sql is run line by line, so each statement in it must fit on one line.
        For Each l In File.ReadAllLines(Path.Combine(Rpt, "AutoParam.sql"))
            Scalar(l)
        Next
        ' Activity 21 belongs to D1, and 22 and 23 belong to D2, which is why the D2 report shows
        ' two rows.
        Scalar("INSERT INTO ""@IXVINOR_PARAMGENERAUX"" (Code, Name) VALUES ('1', '1');" &
               "INSERT INTO ""@IXVINOR_DOSSIER"" (Code, Name, U_Libelle, U_CardCode, U_Status) VALUES ('D1', 'D1', 'Pose cuisine', 'C0001', 'O'), ('D2', 'D2', 'Révision', 'C0002', 'O');" &
               "INSERT INTO OCLG (ClgCode, CntctDate, AttendUser, Details, U_IXVINOR_Dossier) VALUES (21, '2026-11-20', 1, 'Pose meubles', 'D1'), (22, '2026-11-21', 2, 'Réunion chantier', 'D2'), (23, '2026-12-02', 1, 'Réunion de suivi', 'D2')")
    End Sub
End Class

Public Class PrintTests
    Implements IClassFixture(Of PrintFixture)
    Private ReadOnly Fx As PrintFixture
    Private ReadOnly Out As New StringWriter

    Public Sub New(fx As PrintFixture)
        Me.Fx = fx
        ' Other test classes assign their own connection string to StandInDb, so this one is put
        ' back before every test.
        SAPbobsCOM.StandInDb.ConnectionString = fx.Cs
        Connect()
        ' Puts back the reports folder that the missing-folder test changes, and reactivates every
        ' report, including the one the single-report test switches off.
        Scalar("UPDATE ""@IXVINOR_PARAMGENERAUX"" SET U_CheminRPT = '" & fx.Rpt & "'; UPDATE ""@IXVINOR_SD_IMPR"" SET U_Active = 'Y'")
        ' Old previews are deleted so Preview waits for the output of this test instead of reading
        ' the previous one.
        For Each p In Directory.GetFiles(fx.Rpt, "*.preview.txt")
            File.Delete(p)
        Next
        ' The cached lists are cleared before InitMenu so the Etats menu is rebuilt from the
        ' current folder and settings.
        NewStart()
        Run("InitMenu")
        Console.SetOut(Out)
    End Sub

    ' ClsImpressions keeps its menu code -> report lists for the life of the add-on: emptied as at a new start.
    Private Shared Sub NewStart()
        For Each n In {"ImpressionList", "ImpressionParams"}
            ' Both fields are private static Hashtables, reached by reflection. Clearing them
            ' forces the next menu build to read the reports again.
            CType(GetType(SD_One.ClsImpressions).GetField(n, BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Hashtable).Clear()
        Next
    End Sub
    ' The text output of the report once its print thread has written it.
    Private Function Preview(name As String) As String
        Dim p = Path.Combine(Fx.Rpt, name & ".preview.txt")
        ' Polls every 100 ms, up to 200 times (about 20 s). "ROWS:" is the last part of a finished
        ' preview, so a partly written file is not returned. "(none)" makes a failing Contains
        ' show that nothing arrived.
        For i = 1 To 200
            If File.Exists(p) AndAlso File.ReadAllText(p).Contains("ROWS:") Then Return File.ReadAllText(p)
            Thread.Sleep(100)
        Next
        Return "(none)"
    End Function
    ' The case-file screen on a case file, opened as its callers open it (its load runs in a thread).
    Private Shared Function CaseFile(code As String) As Form
        If SBOTools.SBOapp.Forms.Count = 0 Then LicenseLib.ShowFrmLicense() ' the screen opens over an active form, as at a start
        SD_One.frmDossier.Load(code)
        ' Joins the load thread T so the returned form is fully filled.
        CType(GetType(SD_One.frmDossier).GetField("T", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Thread).Join()
        Return Last("IXVINOR_Dossier")
    End Function

    <Fact>
    Public Sub EtatsMenu_ReportWithoutParametersPrintsAtOnce()
        Dim m As MenuItem = SBOTools.SBOapp.Menus.Item("IXVINOR_SD-One_Print")
        Assert.Equal("Etats", m.String)
        Assert.Equal("Liste des dossiers|Activités par période", String.Join("|", m.SubMenus.Cast(Of MenuItem).Select(Function(x) x.String)))
        ' Compared again at the end to show that the report printed without opening a parameter
        ' form.
        Dim n = SBOTools.SBOapp.Forms.Count
        Host.ClickMenu("IXVINOR_SD_PRINT1")
        Dim t = Preview("ListeDossiers")
        Assert.Contains("PARAM: Societe = " & SBOTools.SBOcomp.CompanyName, t)
        Assert.Contains("ROW: D1 | Pose cuisine | C0001 | O" & vbLf & "ROW: D2 | Révision | C0002 | O" & vbLf & "ROWS: 2", t)
        Assert.Equal(n, SBOTools.SBOapp.Forms.Count) ' no parameter form
    End Sub

    <Fact>
    Public Sub EtatsMenu_ParameterForm_TextDateCombo_AllAskedBeforePrint()
        Host.ClickMenu("IXVINOR_SD_PRINT3")
        Dim f = Last("IXVINOR_AskParams")
        Assert.Equal("Activités par période", f.Title)
        Assert.Equal("Du|Au|Utilisateur|Objet contient", String.Join("|", {1, 2, 3, 4}.Select(Function(i) CStr(f.Items.Item("L" & i).Specific.Caption))))
        Dim users As ComboBox = f.Items.Item("P3").Specific
        Assert.Equal("1:Marie Martin|2:Jean Dupont", String.Join("|", Enumerable.Range(0, users.ValidValues.Count).Select(Function(i) users.ValidValues.Item(i).Value & ":" & users.ValidValues.Item(i).Description)))
        ' Dates typed as dd/MM/yyyy reach the report as 2026-11-01 and 2026-11-30.
        Host.TypeInto(f.Items.Item("P1"), "01/11/2026") : Host.TypeInto(f.Items.Item("P2"), "30/11/2026") : Host.TypeInto(f.Items.Item("P3"), "1")
        Host.Answers.Enqueue(2) ' "Objet" left empty: the print is not confirmed
        Click(f, "bImprime")
        Assert.Contains("MESSAGE: Attention, tous les paramètres ne sont pas renseigné", Out.ToString)
        Assert.False(f.Closed)
        Assert.False(File.Exists(Path.Combine(Fx.Rpt, "ActivitesPeriode.preview.txt")))
        Host.TypeInto(f.Items.Item("P4"), "Réunion")
        Click(f, "bImprime")
        Assert.True(f.Closed)
        Dim t = Preview("ActivitesPeriode")
        Assert.Contains("PARAM: DateDeb = 2026-11-01" & vbLf & "PARAM: DateFin = 2026-11-30" & vbLf & "PARAM: Utilisateur = 1" & vbLf & "PARAM: Objet = Réunion", t)
        Assert.Contains("| Marie Martin | Réunion de lancement |", t)
        Assert.Contains("ROWS: 1", t)
    End Sub

    <Fact>
    Public Sub EtatsMenu_MissingFolderOrReportFile()
        ' The "_none" suffix names a folder that does not exist, so the menu build returns an
        ' empty string and warns.
        Scalar("UPDATE ""@IXVINOR_PARAMGENERAUX"" SET U_CheminRPT = '" & Fx.Rpt & "_none'")
        NewStart()
        Assert.Equal("", SD_One.ClsImpressions.InitSubMenuPrint())
        Assert.Contains("MESSAGE: Le répertoire des états n'est pas accessible.", Out.ToString)
        Scalar("UPDATE ""@IXVINOR_PARAMGENERAUX"" SET U_CheminRPT = '" & Fx.Rpt & "'")
        ' Renaming ListeDossiers.rpt disables PRINT1 only, while PRINT3 stays. The Finally block
        ' renames it back so later tests find the file.
        File.Move(Path.Combine(Fx.Rpt, "ListeDossiers.rpt"), Path.Combine(Fx.Rpt, "ListeDossiers.old"))
        Try
            NewStart()
            Dim m = SD_One.ClsImpressions.InitSubMenuPrint()
            Assert.Contains("UniqueID=""IXVINOR_SD_PRINT3""", m)
            Assert.DoesNotContain("IXVINOR_SD_PRINT1", m)
            Assert.Contains("MESSAGE: Attention, certaines impressions paramétrées sont désactivées", Out.ToString)
        Finally
            File.Move(Path.Combine(Fx.Rpt, "ListeDossiers.old"), Path.Combine(Fx.Rpt, "ListeDossiers.rpt"))
        End Try
    End Sub

    <Fact>
    Public Sub PrintButton_SeveralReports_PickOne_CaseCodePassed()
        Dim d = CaseFile("D2")
        Click(d, "IXVINOR_bImpr")
        Dim s = Last("IXVINOR_SelImpr")
        Dim g As Grid = s.Items.Item("ZeGrid").Specific
        ' With every report active, the case screen offers these two, in this order.
        Assert.Equal("Fiche dossier|Activités du dossier", String.Join("|", Enumerable.Range(0, g.Rows.Count).Select(Function(i) g.DataTable.GetValue("Impression", i))))
        Click(s, "bImprime") ' no row picked
        Assert.Contains("MESSAGE: Veuillez sélectionner une impression.", Out.ToString)
        ' Row 1 is "Activités du dossier". Its parameter form opens with P1 already holding the
        ' case code.
        Host.ClickItem(s.Items.Item("ZeGrid"), 1, "Impression")
        Click(s, "bImprime")
        Assert.True(s.Closed)
        Dim f = Last("IXVINOR_AskParams")
        Assert.Equal("Activités du dossier", f.Title)
        Assert.Equal("D2", f.DataSources.UserDataSources.Item("P1").ValueEx)
        Click(f, "bImprime")
        Dim t = Preview("ActivitesDossier")
        Assert.Contains("PARAM: CodeDos = D2", t)
        Assert.Contains("Réunion chantier", t) : Assert.Contains("Réunion de suivi", t) : Assert.Contains("ROWS: 2", t)
        ' A double-click on a row prints that report.
        Click(d, "IXVINOR_bImpr")
        ' Row 0 is "Fiche dossier". A double-click skips the bImprime step of the list.
        Host.DoubleClick(Last("IXVINOR_SelImpr").Items.Item("ZeGrid"), 0, "Impression")
        Click(Last("IXVINOR_AskParams"), "bImprime")
        Assert.Contains("ROW: D2 | Révision | C0002 | Garage Moreau | O", Preview("FicheDossier"))
    End Sub

    <Fact>
    Public Sub PrintButton_OneReport_AsksItsParametersAtOnce()
        ' Switching off code 4 leaves "Fiche dossier" as the only report, so the button goes
        ' straight to its parameters. The constructor turns it back on for the next test.
        Scalar("UPDATE ""@IXVINOR_SD_IMPR"" SET U_Active = 'N' WHERE Code = '4'")
        Dim d = CaseFile("D1"), n = SBOTools.SBOapp.Forms.Count
        Click(d, "IXVINOR_bImpr")
        Assert.Equal(n + 1, SBOTools.SBOapp.Forms.Count) ' no list of reports
        Dim f = Last("IXVINOR_AskParams")
        Assert.Equal("Fiche dossier|D1", f.Title & "|" & f.DataSources.UserDataSources.Item("P1").ValueEx)
        Click(f, "bImprime")
        Assert.Contains("ROW: D1 | Pose cuisine | C0001 | Boulangerie Durand | O", Preview("FicheDossier"))
    End Sub
End Class
