' Task settings through the add-on's menus and item events on the client stand-in: task list (FrmTaches),
' tasks per case-file type (FrmLiensTaches), free text editor (frmTexteLibre).
Imports IXVINOR_SBOClass
Imports SAPbouiCOM
Imports Xunit

''' <summary>
''' The first instance builds and starts a company; later instances reuse it through the shared _cs.
''' Menus are built only when missing. Before each test the four task tables are emptied and console
''' output goes to a fresh _out.
''' </summary>
Public Class TaskSettingsTests
    ''' <summary>
    ''' Shared by every instance; it is Nothing only before the first test, which creates the
    ''' company.
    ''' </summary>
    Private Shared _cs As String
    Private ReadOnly _out As New IO.StringWriter

    Public Sub New()
        If _cs Is Nothing Then
            Fresh("sdone_test_tasks")
            _cs = SAPbobsCOM.StandInDb.ConnectionString
            Start("quit")
        End If
        SAPbobsCOM.StandInDb.ConnectionString = _cs
        Connect()
        ' InitMenu runs only when the task list menu is missing, so menus are not rebuilt for
        ' every test.
        If Not SBOTools.SBOapp.Menus.Exists("IXVINOR_ListesTaches") Then Run("InitMenu")
        For Each t In {"TACHE", "TACHESDOSSIERS", "SUIVITACHE", "DOSSIERSTYPE"}
            Scalar("DELETE FROM ""@IXVINOR_" & t & """")
        Next
        Console.SetOut(_out)
    End Sub


    ''' <summary>
    ''' Activates the menu and returns the last form of the given type, which is the one the menu
    ''' opened.
    ''' </summary>
    Private Shared Function Open(menu As String, type As String) As Form
        SBOTools.SBOapp.ActivateMenuItem(menu)
        Return Last(type)
    End Function
    Private Shared Sub Typ(f As Form, item As String, text As String)
        Host.TypeInto(f.Items.Item(item), text)
    End Sub
    Private Shared Function G(f As Form) As Grid
        Return CType(f.Items.Item("ZeGrid").Specific, Grid)
    End Function
    ''' <summary>
    ''' Codes in displayed order. GetDataTableRowIndex maps each grid row to its DataTable row,
    ''' which differs once a header click has sorted the grid.
    ''' </summary>
    Private Shared Function Codes(f As Form) As String
        Return String.Join(",", Enumerable.Range(0, G(f).Rows.Count).Select(Function(r) G(f).DataTable.GetValue("Code Tache", G(f).GetDataTableRowIndex(r)).ToString))
    End Function
    ''' <summary>
    ''' Current value of a form user data source, used to read what the form proposes without a
    ''' grid.
    ''' </summary>
    Private Shared Function Ds(f As Form, uid As String) As String
        Return f.DataSources.UserDataSources.Item(uid).ValueEx
    End Function
    Private Shared Function Caption(f As Form) As String
        Return CType(f.Items.Item("bAdd").Specific, Button).Caption
    End Function
    Private Shared Function Count(sql As String) As Integer
        Return CInt(Scalar("SELECT COUNT(*) FROM " & sql))
    End Function
    ''' <summary>
    ''' Each row reads "Code|Title|Parent|Order". The code is also the Name, an empty parent stores
    ''' an empty string, and the order is inserted unquoted, so it must be a number.
    ''' </summary>
    Private Shared Sub Tasks(ParamArray rows As String())
        For Each r In rows ' Code|Title|Parent|Order
            Dim p = r.Split("|"c)
            Scalar("INSERT INTO ""@IXVINOR_TACHE"" (""Code"",""Name"",""U_Description"",""U_TacheSup"",""U_Ordre"") VALUES ('" & p(0) & "','" & p(0) & "','" & p(1) & "','" & p(2) & "'," & p(3) & ")")
        Next
    End Sub

    <Fact>
    Public Sub TaskList_AddsUpdatesAndDeletesTasks()
        Dim f = Open("IXVINOR_ListesTaches", "IXVINOR_Taches")
        Typ(f, "tIdTache", "T10") : Typ(f, "tTitreTach", "Préparation") : f.Items.Item("bAdd").Click()
        Assert.Equal("Préparation", Scalar("SELECT ""U_Description"" FROM ""@IXVINOR_TACHE"" WHERE ""Code""='T10'"))
        ' the task just added becomes the parent proposed for the next one, with the first order
        Assert.Equal("T10", Ds(f, "TacheSup")) : Assert.Equal("10", Ds(f, "Ordre"))
        Typ(f, "tIdTache", "T11") : Typ(f, "tTitreTach", "Relevé") : f.Items.Item("bAdd").Click()
        Assert.Equal(1, Count("""@IXVINOR_TACHE"" WHERE ""Code""='T11' AND ""U_TacheSup""='T10' AND ""U_Ordre""=10"))
        Assert.Equal("T10,T11", Codes(f))

        G(f).Columns.Item("Code Tache").Click(1)
        ' Clicking a row loads it for editing: the ID field is disabled and the button reads
        ' Modifier. Saving updates the title and restores Ajouter.
        Assert.Equal("T11", Ds(f, "IdTache")) : Assert.Equal("Modifier", Caption(f)) : Assert.False(f.Items.Item("tIdTache").Enabled)
        Typ(f, "tTitreTach", "Relevé des cotes") : f.Items.Item("bAdd").Click()
        Assert.Equal("Relevé des cotes", Scalar("SELECT ""U_Description"" FROM ""@IXVINOR_TACHE"" WHERE ""Code""='T11'"))
        Assert.Equal("Ajouter", Caption(f))

        G(f).Columns.Item("Code Tache").Click(0)
        ' bNew clears the ID and returns the button to Ajouter.
        f.Items.Item("bNew").Click()
        Assert.Equal("", Ds(f, "IdTache")) : Assert.Equal("Ajouter", Caption(f))
        G(f).Columns.Item("Code Tache").Click(0)
        f.Items.Item("bDelete").Click() ' confirmed: the parent goes with its sub-task
        Assert.Equal(0, Count("""@IXVINOR_TACHE"""))
        Assert.Contains("Confirmer-vous la suppression", _out.ToString)
    End Sub

    <Fact>
    Public Sub TaskList_RequiresIdAndTitleOfAtMost60()
        Dim f = Open("IXVINOR_ListesTaches", "IXVINOR_Taches")
        ' An ID without a title is refused; a 61-character title is refused and exactly 60 is
        ' accepted.
        Typ(f, "tIdTache", "T20") : f.Items.Item("bAdd").Click()
        Assert.Contains("Veuillez renseigner au moins l'ID et le titre", _out.ToString)
        Typ(f, "tTitreTach", New String("x"c, 61)) : f.Items.Item("bAdd").Click()
        Assert.Contains("inférieur à 60 caractères", _out.ToString)
        Assert.Equal(0, Count("""@IXVINOR_TACHE"""))
        Typ(f, "tTitreTach", New String("x"c, 60)) : f.Items.Item("bAdd").Click()
        Assert.Equal(1, Count("""@IXVINOR_TACHE"""))
    End Sub

    <Fact>
    Public Sub TaskList_KeepsTasksUsedByCaseFilesOrTypes()
        ' T30 is linked to a case-file type and T31 is followed on a case file. Deleting rows 0
        ' and 1 is refused twice, and all three tasks remain.
        Tasks("T30|Groupe||0", "T31|Tâche|T30|10", "T35|Libre||0")
        Scalar("INSERT INTO ""@IXVINOR_TACHESDOSSIERS"" (""Code"",""Name"",""U_TypeDossier"",""U_IdTache"",""U_Ordre"") VALUES ('1','1','CHANT','T30',10)")
        Scalar("INSERT INTO ""@IXVINOR_SUIVITACHE"" (""Code"",""Name"",""U_Dossier"",""U_Tache"") VALUES ('1','1','D1','T31')")
        Dim f = Open("IXVINOR_ListesTaches", "IXVINOR_Taches")
        Assert.Equal("T30,T31,T35", Codes(f))
        For r As Integer = 0 To 1
            G(f).Columns.Item("Code Tache").Click(r)
            f.Items.Item("bDelete").Click()
        Next
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(_out.ToString, "Impossible de supprimer la tâche").Count)
        Assert.Equal(3, Count("""@IXVINOR_TACHE"""))
        ' A parent whose sub-task is followed on a case file is kept, with the sub-task.
        Tasks("T36|Groupe||0", "T37|Tâche|T36|10")
        Scalar("INSERT INTO ""@IXVINOR_SUIVITACHE"" (""Code"",""Name"",""U_Dossier"",""U_Tache"") VALUES ('2','2','D1','T37')")
        f = Open("IXVINOR_ListesTaches", "IXVINOR_Taches")
        G(f).Columns.Item("Code Tache").Click(Array.IndexOf(Codes(f).Split(","c), "T36"))
        f.Items.Item("bDelete").Click()
        ' T36 is kept because its sub-task T37 is followed, so 3 + 2 = 5 tasks remain.
        Assert.Equal(5, Count("""@IXVINOR_TACHE"""))
    End Sub

    <Fact>
    Public Sub TaskList_FiltersSortsAndProposesTheNextOrder()
        Tasks("T40|Groupe||0", "T41|Zeta|T40|10", "T42|Alpha|T40|20", "T50|Autre||0")
        Dim f = Open("IXVINOR_ListesTaches", "IXVINOR_Taches")
        ' Filtering on T40 shows the parent and its sub-tasks. The next order proposed is 30, the
        ' highest order (20) plus 10.
        Typ(f, "cFiltre", "T40")
        Assert.Equal("T40,T41,T42", Codes(f))
        Assert.Equal("T40", Ds(f, "TacheSup")) : Assert.Equal("30", Ds(f, "Ordre"))
        ' Sorting by title gives Alpha (T42), Groupe (T40), Zeta (T41).
        G(f).Columns.Item("Titre Tache").Click(-1) ' header click sorts by the title
        Assert.Equal("T42,T40,T41", Codes(f))
        ' A parent with no sub-tasks proposes order 10 and enables the field; no parent gives 0
        ' and disables it.
        Typ(f, "cTacheSup", "T50")
        Assert.Equal("10", Ds(f, "Ordre")) : Assert.True(f.Items.Item("tOrdre").Enabled)
        Typ(f, "cTacheSup", "")
        Assert.Equal("0", Ds(f, "Ordre")) : Assert.False(f.Items.Item("tOrdre").Enabled)
    End Sub

    <Fact>
    Public Sub TaskList_PartnerIsASupplierAndSubjectsFollowTheType()
        Dim f = Open("IXVINOR_ListesTaches", "IXVINOR_Taches")
        ' The partner choice list only accepts the supplier; choosing a customer throws and the
        ' value stays F0001.
        Host.Choose(f.Items.Item("tCardCode"), {"F0001"}, -1, "")
        Assert.Equal("F0001", Ds(f, "Partenaire"))
        Assert.ThrowsAny(Of Exception)(Sub() Host.Choose(f.Items.Item("tCardCode"), {"C0001"}, -1, "")) ' customers are not offered
        Assert.Equal("F0001", Ds(f, "Partenaire"))
        ' Subject choices follow the type: type 1 offers two subjects, and type 3 starts with
        ' value 4.
        Typ(f, "cbType", "1")
        Assert.Equal(2, CType(f.Items.Item("cbSujet").Specific, ComboBox).ValidValues.Count)
        Typ(f, "cbType", "3")
        Assert.Equal("4", CType(f.Items.Item("cbSujet").Specific, ComboBox).ValidValues.Item(0).Value)
    End Sub

    <Fact>
    Public Sub FreeText_EditsTheFieldOrAGridCell()
        Tasks("T80|Groupe||0")
        Dim f = Open("IXVINOR_ListesTaches", "IXVINOR_Taches")
        Typ(f, "tContenus", "début")
        ' Double-clicking the field opens the editor filled with its text; OK writes the text back
        ' and closes the editor.
        Host.DoubleClick(f.Items.Item("tContenus"), -1, "")
        Dim t = Last("IXVINOR_TL")
        Assert.Equal("début", t.Items.Item("texte").Specific.String)
        Typ(t, "texte", "Mesurer les pièces") : t.Items.Item("bOK").Click()
        Assert.Equal("Mesurer les pièces", Ds(f, "Contenus"))
        Assert.Null(Last("IXVINOR_TL"))

        ' With a grid, column and row, the editor's title ends with the column name and OK writes
        ' into that grid cell.
        SD_One.frmTexteLibre.load(f.UniqueID, "ZeGrid", "Contenus activités", 0, "x")
        t = Last("IXVINOR_TL")
        Assert.EndsWith("Contenus activités", t.Title)
        Typ(t, "texte", "Poser") : t.Items.Item("bOK").Click()
        Assert.Equal("Poser", G(f).DataTable.GetValue("Contenus activités", 0))
    End Sub

    <Fact>
    Public Sub TasksPerType_AddsGroupsAndTasksEditsOrdersAndRemoves()
        Tasks("T60|Groupe||0", "T61|Un|T60|10", "T62|Deux|T60|20", "T70|Autre||0")
        Scalar("INSERT INTO ""@IXVINOR_DOSSIERSTYPE"" (""Code"",""Name"") VALUES ('CHANT','Chantier'),('MAINT','Maintenance')")
        Dim f = Open("IXVINOR_LiensTaches", "IXVINOR_LnkTaches")
        ' Without a case-file type, choosing a task adds no link.
        Typ(f, "cTache", "T61") ' no case-file type chosen: nothing is added
        Assert.Equal(0, Count("""@IXVINOR_TACHESDOSSIERS"""))

        ' Choosing parent T60 for CHANT links T60, T61 and T62 with orders 10, 20 and 30 (sum 60).
        ' The parent list then offers only T70, the one not yet linked.
        Typ(f, "cDossier", "CHANT") : Typ(f, "cTacheSup", "T60")
        Assert.Equal("T60,T61,T62", Codes(f))
        Assert.Equal(60, CInt(Scalar("SELECT SUM(""U_Ordre"") FROM ""@IXVINOR_TACHESDOSSIERS"" WHERE ""U_TypeDossier""='CHANT'")))
        Assert.Equal("T70", String.Join(",", CType(f.Items.Item("cTacheSup").Specific, ComboBox).ValidValues.L.Select(Function(v) v.Value)))

        ' Choosing sub-task T62 for MAINT also links its parent T60.
        Typ(f, "cDossier", "MAINT") : Typ(f, "cTache", "T62") ' the parent comes with it
        Assert.Equal("T60,T62", Codes(f))
        ' The order edited in grid row 1 is saved by bEnd for MAINT only; CHANT's T62 keeps 30.
        Host.TypeCell(f.Items.Item("ZeGrid"), "Ordre", 1, "5")
        f.Items.Item("bEnd").Click()
        Assert.Null(Last("IXVINOR_LnkTaches"))
        Assert.Equal(5, CInt(Scalar("SELECT ""U_Ordre"" FROM ""@IXVINOR_TACHESDOSSIERS"" WHERE ""U_TypeDossier""='MAINT' AND ""U_IdTache""='T62'")))
        Assert.Equal(30, CInt(Scalar("SELECT ""U_Ordre"" FROM ""@IXVINOR_TACHESDOSSIERS"" WHERE ""U_TypeDossier""='CHANT' AND ""U_IdTache""='T62'")))

        f = Open("IXVINOR_LiensTaches", "IXVINOR_LnkTaches")
        Typ(f, "cDossier", "CHANT")
        ' Deleting the selected row 0 (the parent) removes every CHANT link, while MAINT keeps its
        ' two.
        G(f).Columns.Item("Code Tache").Click(0)
        Assert.True(f.Items.Item("bDelete").Enabled)
        f.Items.Item("bDelete").Click()
        Assert.Equal(0, Count("""@IXVINOR_TACHESDOSSIERS"" WHERE ""U_TypeDossier""='CHANT'"))
        Assert.Equal(2, Count("""@IXVINOR_TACHESDOSSIERS"" WHERE ""U_TypeDossier""='MAINT'"))
    End Sub
End Class
