' The activity-creation assistant (menu IXVINOR_AssCreaActivite, sales order 139 right-click), the change of
' assignment (menu IXVINOR_ChangAffActDoc) and the activity button of purchase order 142, on an installed test company.
Imports IXVINOR_SBOClass
Imports SAPbouiCOM
Imports Xunit

''' <summary>
''' Builds one test company for the whole class. It installs the company, then seeds two employee
''' rates, three case files, a parent task with two subtasks and their tracking rows. It ties the
''' existing sales and purchase orders and a new prepayment invoice to D0001, adds a displayed
''' activity field and finally records the highest activity code.
''' </summary>
Public Class ActivitiesFixture
    Public Sub New()
        Fresh("sdone_test_j17")
        ActivitiesTests.Cs = SAPbobsCOM.StandInDb.ConnectionString
        Start("quit") ' the install as at a first start, every message answered 1
        Connect()
        For Each s In {"UPDATE OHEM SET U_IXVINOR_Taux = 50 WHERE empID = 1", "UPDATE OHEM SET U_IXVINOR_Taux = 40 WHERE empID = 2",
            "INSERT INTO ""@IXVINOR_DOSSIER"" (Code, Name, U_Libelle, U_CardCode, U_Contact, U_Status, U_Responsable) VALUES ('D0001', 'D0001', 'Installation Durand', 'C0001', 'Pierre Durand', 'W', 1), ('D0002', 'D0002', 'Maintenance', 'C0002', NULL, 'A', 2), ('D0003', 'D0003', 'Clos', 'C0001', NULL, 'F', 1)",
            "INSERT INTO ""@IXVINOR_TACHE"" (Code, Name, U_Description, U_TacheSup, U_Contenus, U_TypeAct, U_Sujet) VALUES ('ETU', 'ETU', 'Études', '', NULL, NULL, NULL), ('ETU-REL', 'ETU-REL', 'Relevé sur site', 'ETU', 'Relevé des mesures', 1, 1), ('ETU-PLN', 'ETU-PLN', 'Plans', 'ETU', 'Plans du réseau', 2, 3)",
            "INSERT INTO ""@IXVINOR_SUIVITACHE"" (Code, Name, U_Dossier, U_Tache, U_ShortDesc, U_Description, U_DebDate, U_Commentaires, U_Ordre, U_Responsable) VALUES ('1', '1', 'D0001', 'ETU', 'Études', 'Études', '2026-12-14', NULL, 1, 1), ('2', '2', 'D0001', 'ETU-REL', 'Relevé', 'Relevé sur site', '2026-12-14', 'Prévoir échelle', 2, 1), ('3', '3', 'D0001', 'ETU-PLN', '', 'Plans', '2026-12-15', NULL, 3, 2), ('4', '4', 'D0002', 'ETU', '', 'Études', '2026-12-14', NULL, 1, NULL), ('5', '5', 'D0002', 'ETU-PLN', 'Plans garage', 'Plans', '2026-12-14', NULL, 2, NULL)",
            "UPDATE ORDR SET U_IXVINOR_Dossier = 'D0001'", "UPDATE RDR1 SET U_IXVINOR_Dossier = 'D0001'", "UPDATE RDR1 SET U_IXVINOR_TacheDossier = 'ETU-REL' WHERE LineNum = 2",
            "UPDATE OPOR SET U_IXVINOR_Dossier = 'D0001'", "UPDATE POR1 SET U_IXVINOR_Dossier = 'D0001'",
            "INSERT INTO OINV (DocEntry, DocNum, ObjType, CANCELED, DocStatus, isIns, Series, DocDate, DocDueDate, TaxDate, CardCode, CardName, DocCur, DocTotal, U_IXVINOR_Dossier) VALUES (7, 3, '13', 'N', 'O', 'Y', 4, '2026-12-01', '2026-12-31', '2026-12-01', 'C0001', 'Durand', 'EUR', 260, 'D0001')",
            "INSERT INTO INV1 (DocEntry, LineNum, VisOrder, ObjType, LineStatus, ItemCode, Dscription, Quantity, OpenQty, Price, LineTotal, Currency, BaseType, BaseEntry, BaseLine, U_IXVINOR_Dossier) VALUES (7, 0, 0, '13', 'O', 'S0001', 'Main d''oeuvre', 4, 4, 65, 260, 'EUR', 17, 1, 1, 'D0001')"}
            Scalar(s)
        Next
        Dim md As SAPbobsCOM.UserFieldsMD = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields) ' an activity field shown in the assistant
        md.TableName = "OCLG" : md.Name = "Zone17" : md.Description = "Zone" : md.Size = 10 : md.EditSize = 10 : md.DefaultValue = "N"
        ' Only the first pair is followed by ValidValues.Add. In the DI API, Add saves the current
        ' entry and opens a new one, and md.Add keeps the entry still being filled, so both N and
        ' S become valid values.
        md.ValidValues.Value = "N" : md.ValidValues.Description = "Nord" : md.ValidValues.Add()
        md.ValidValues.Value = "S" : md.ValidValues.Description = "Sud"
        ' A non-zero result means the field was not created, and throwing fails the fixture rather
        ' than letting tests run without the Zone column.
        If md.Add() <> 0 Then Throw New Exception(SBOTools.SBOcomp.GetLastErrorDescription)
        ' This row puts Zone17 among the fields the assistant shows, and the long-text test fills
        ' it through a Zone column.
        Scalar("INSERT INTO ""@IXVINOR_OPTSAISIE"" (Code, Name, U_FieldID, U_Description, U_IsDisplayed) VALUES ('1', '1', 'Zone17', 'Zone', 'Y')")
        Run("InitMenu")
        ' Taken after all seeding. Tests delete and read only activities with a higher code, so
        ' each test starts with none and sees only the ones it made.
        ActivitiesTests.Base = CInt(Scalar("SELECT MAX(ClgCode) FROM OCLG"))
    End Sub
End Class

Public Class ActivitiesTests
    Implements IClassFixture(Of ActivitiesFixture), IDisposable
    ''' <summary>
    ''' These are Shared because xUnit builds the fixture once but creates a new ActivitiesTests for
    ''' every test, and the constructor reads them back.
    ''' </summary>
    Public Shared Cs As String, Base As Integer
    ''' <summary>
    ''' _out collects console output for Said, and _before lists the forms that were open when the
    ''' test began, for Dispose.
    ''' </summary>
    Private ReadOnly _out As New StringWriter, _before As New List(Of Form)

    Public Sub New(f As ActivitiesFixture)
        SAPbobsCOM.StandInDb.ConnectionString = Cs
        Connect()
        ' Removes activities left by earlier tests, including rows a test inserted directly as
        ' Base + 1 onwards, so those codes are free again and Acts starts empty.
        Scalar("DELETE FROM OCLG WHERE ClgCode > " & Base)
        ' A new writer for each test means Said finds only messages written during this test.
        Console.SetOut(_out)
        _before.AddRange(SBOTools.SBOapp.Forms.All)
    End Sub

    ' Forms a test opened are closed, so the next tests find only their own.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' ToList takes the set of new forms before any is closed, so the closes do not run while
        ' the lazy Except query is still reading the form list.
        For Each f In SBOTools.SBOapp.Forms.All.Except(_before).ToList
            f.Close()
        Next
        ' Answers queued but not consumed by a message box would otherwise be taken by the next
        ' test's first prompt.
        Host.Answers.Clear()
    End Sub

    Private Shared Function Wizard() As Form
        Host.ClickMenu("IXVINOR_AssCreaActivite")
        ' Last gives the most recent form of that type, here the wizard the menu just opened, and
        ' Nothing when there is none.
        Return Last("IXVINOR_ACA")
    End Function
    Private Shared Function G(f As Form, grid As String) As Grid
        Return CType(f.Items.Item(grid).Specific, Grid)
    End Function
    ' Values of the given columns of a data table row, joined by |.
    Private Shared Function Row(f As Form, grid As String, r As Integer, ParamArray cols As String()) As String
        ' Each column is read from row r of the grid's data table and turned into text. For
        ' example, Row(f, "GR_1", 0, "Dossier") gives D0001, and several columns give strings such
        ' as D0001|ETU-REL.
        Return String.Join("|", cols.Select(Function(c) Conv.ToText(G(f, grid).DataTable.GetValue(c, r))))
    End Function
    Private Shared Function Col(f As Form, grid As String, c As String) As String
        ' Walks data-table rows, not grid rows, so the group lines of a grouped grid are not
        ' counted. GR_1 yields D0001,D0002.
        Return String.Join(",", Enumerable.Range(0, G(f, grid).DataTable.Rows.Count).Select(Function(r) Row(f, grid, r, c)))
    End Function
    Private Shared Sub Ask(ParamArray a As Integer())
        ' Answers are used in order and must be queued before the click that raises the message.
        ' For example, 1 to the tasks question leads to the task pane and 2 skips to free rows.
        For Each x In a
            Host.Answers.Enqueue(x)
        Next
    End Sub
    Private Shared Function Acts(cols As String) As String
        ' cols is pasted into the SQL, so expressions work. Adding 0e0 turns a decimal into a
        ' double, so 50 prints without trailing zeros. COALESCE keeps a NULL field visible,
        ' because CONCAT_WS skips NULL arguments and would shift the later fields. With no
        ' activity above Base the result is NULL, and Convert.ToString then gives an empty string.
        Return Convert.ToString(Scalar("SELECT GROUP_CONCAT(CONCAT_WS('|', " & cols & ") ORDER BY ClgCode SEPARATOR ',') FROM OCLG WHERE ClgCode > " & Base))
    End Function
    Private Function Said(text As String) As Boolean
        ' Searches everything written since the test began, so a message from an earlier step also
        ' counts.
        Return _out.ToString.Contains(text)
    End Function
    ' Pane 1: case file D0001 selected; answer to "liées à des tâches ?".
    Private Shared Function ToPane(tasks As Integer) As Form
        Dim f = Wizard()
        ' Row 0 of GR_1 is D0001. Answer 1 leads to the task pane, level 2, and answer 2 goes
        ' straight to free rows on level 3.
        Click(f, "GR_1", 0, "Dossier")
        Ask(tasks) : Click(f, "BU_S")
        Return f
    End Function

    <Fact>
    Public Sub Menu_TasksPlannedAndCreatedWithoutDocument()
        Dim f = Wizard()
        ' D0003 exists but has status F and is not listed.
        Assert.Equal("D0001,D0002", Col(f, "GR_1", "Dossier"))
        ' D0002 is the only case file whose person in charge is 2.
        Host.TypeInto(f.Items.Item("cbResp"), "2") : Click(f, "bFiltrer")
        Assert.Equal("D0002", Col(f, "GR_1", "Dossier"))
        ' No row is selected yet, so the wizard stays where it is and warns.
        Click(f, "BU_S")
        Assert.True(Said("Veuillez sélectionner au moins un dossier"))
        Host.TypeInto(f.Items.Item("cbResp"), "") : Click(f, "bFiltrer")
        ' Clearing the filter brings D0001 back at row 0, and answer 1 opts for tasks and moves to
        ' pane 2.
        Click(f, "GR_1", 0, "Dossier") : Ask(1) : Click(f, "BU_S")
        Assert.Equal(2, f.PaneLevel)
        ' ETU, which has no parent task, is not offered although D0001 tracks it; only its two
        ' subtasks are.
        Assert.Equal("ETU-REL,ETU-PLN", Col(f, "GR_2", "Code Tâche"))
        ' Going back keeps the case-file selection, so the next BU_S moves on without a new click.
        Click(f, "BU_P") : Assert.Equal(1, f.PaneLevel)
        Ask(1) : Click(f, "BU_S")
        ' Cell takes grid rows. Here rows 2 and 3 are ETU-REL and ETU-PLN, which ask for two
        ' activities and one, as the final assertion shows.
        Cell(f, "GR_2", "Nombre d'activités", 2, "2") : Cell(f, "GR_2", "Nombre d'activités", 3, "1")
        Click(f, "BU_S")
        Assert.Equal(3, f.PaneLevel)
        ' Two plus one planned activities give three rows on pane 3.
        Assert.Equal(3, G(f, "GR_3").DataTable.Rows.Count)
        Dim cols = {"Dossier", "Libelle", "Tâche liée", "Traité par", "Taux horaire", "Remarques", "Partenaire", "Contact", "Type", "Sujet", "Date de début", "Heure de début", "Heure de fin", "Heures effectives", "Heures de déplacement", "Total", "Contenus", "Facturable"}
        ' The rate of 50 belongs to employee 1, the tracking row's person in charge, and Total 450
        ' = 50 × (8 effective + 1 travel hours). Remarques is the tracking row's short text and
        ' Contenus its comment, while Type and Sujet come from the task.
        Assert.Equal("D0001|Installation Durand|ETU-REL|1|50|Relevé|C0001|Pierre Durand|1|Installation|20261214|900|1800|8|1|450|Prévoir échelle|Y", Row(f, "GR_3", 0, cols))
        ' The ETU-PLN tracking row has an empty short text and no comment. So Remarques falls back
        ' to its description, Plans, and Contenus to the task's own text. Its person 2 gives a
        ' rate of 40 and Total 40 × 9 = 360.
        Assert.Equal("D0001|Installation Durand|ETU-PLN|2|40|Plans|C0001|Pierre Durand|2|Suivi de projet|20261215|900|1800|8|1|360|Plans du réseau|Y", Row(f, "GR_3", 2, cols))
        ' Pane 3 is left and entered again before creation, and the three rows still produce three
        ' activities.
        Click(f, "BU_P") : Assert.Equal(2, f.PaneLevel)
        Click(f, "BU_S")
        Ask(2) : Click(f, "BU_S")
        Assert.True(f.Closed)
        ' Three activities are created, two for ETU-REL and one for ETU-PLN. Each has LinkedObj -
        ' and DocType -1, as none is tied to a document, and 8 effective hours.
        Assert.Equal("D0001|ETU-REL|1|Relevé|2026-12-14|900|1800|-|-1|50|8,D0001|ETU-REL|1|Relevé|2026-12-14|900|1800|-|-1|50|8,D0001|ETU-PLN|2|Plans|2026-12-15|900|1800|-|-1|40|8",
                     Acts("U_IXVINOR_Dossier, U_IXVINOR_LinkedTache, AttendUser, Details, DATE(Recontact), BeginTime, ENDTime, U_IXVINOR_LinkedObj, DocType, U_IXVINOR_Taux + 0e0, U_IXVINOR_Effectif + 0e0"))
    End Sub

    <Fact>
    Public Sub Menu_TaskWithoutPersonInCharge_IsStillPlanned()
        Dim f = Wizard()
        ' Row 1 is D0002, whose tracking rows have no person in charge.
        Click(f, "GR_1", 1, "Dossier") : Ask(1) : Click(f, "BU_S")
        Cell(f, "GR_2", "Nombre d'activités", 2, "1") : Click(f, "BU_S")
        ' Traité par stays empty instead of the row being dropped. Remarques is the tracking short
        ' text, Partenaire is the case file's customer, and travel is 1 hour.
        Assert.Equal("D0002|ETU-PLN||Plans garage|C0002|1", Row(f, "GR_3", 0, "Dossier", "Tâche liée", "Traité par", "Remarques", "Partenaire", "Heures de déplacement"))
        Assert.Equal(1, G(f, "GR_3").DataTable.Rows.Count)
    End Sub

    <Fact>
    Public Sub Menu_WithoutTasks_RowChecksAndCellRules()
        Dim f = ToPane(2)
        ' Answer 2 skips the task pane.
        Assert.Equal(3, f.PaneLevel)
        ' BU_AA adds a second row with defaults (person 1, Type -1, Lieu 1, Facturable Y), while
        ' row 0 stays empty.
        Click(f, "BU_AA")
        Assert.Equal("1|-1|1|Y", Row(f, "GR_3", 1, "Traité par", "Type", "Lieu", "Facturable"))
        Click(f, "BU_S") ' the empty first row
        Assert.True(Said("Veuillez entrer un Code Dossier."))
        ' The context-menu UID puts the form's UniqueID, with IXVINOR_AA removed, between
        ' IXVINOR_Sup1- and -. It deletes the right-clicked row 0 and leaves the added row.
        Host.RightClick(f, "GR_3", 0, "Remarques") : Host.ClickMenu("IXVINOR_Sup1-" & f.UniqueID.Replace("IXVINOR_AA", "") & "-")
        Assert.Equal(1, G(f, "GR_3").DataTable.Rows.Count)
        Cell(f, "GR_3", "Dossier", 0, "D0001")
        ' Entering a case file fills in its label, its customer with name, and its contact.
        Assert.Equal("Installation Durand|C0001|Boulangerie Durand|Pierre Durand", Row(f, "GR_3", 0, "Libelle", "Partenaire", "Nom", "Contact"))
        Click(f, "BU_S")
        Assert.True(Said("Veuillez entrer une Date de début."))
        ' Person 2 sets the rate to 40.
        Cell(f, "GR_3", "Traité par", 0, "2")
        Cell(f, "GR_3", "Date de début", 0, "20261216")
        Cell(f, "GR_3", "Heure de début", 0, "800") : Cell(f, "GR_3", "Heure de fin", 0, "1200")
        ' The end date defaults to the start date. 800 to 1200 makes 4 effective hours with no
        ' travel, so Total = 40 × 4 = 160.
        Assert.Equal("40|20261216|4|0|160", Row(f, "GR_3", 0, "Taux horaire", "Date de fin", "Heures effectives", "Heures de déplacement", "Total"))
        Cell(f, "GR_3", "Date de fin", 0, "20261218") ' over three days
        ' With the end date three days later, the end hour becomes 1800 while the start hour stays
        ' 800.
        Assert.Equal("20261218|800|1800", Row(f, "GR_3", 0, "Date de fin", "Heure de début", "Heure de fin"))
        Cell(f, "GR_3", "Tâche liée", 0, "ETU-REL")
        ' Choosing the task brings its description into Remarques and the D0001 tracking comment
        ' for ETU-REL into Contenus.
        Assert.Equal("Relevé sur site|Prévoir échelle", Row(f, "GR_3", 0, "Remarques", "Contenus"))
        Cell(f, "GR_3", "Type de document", 0, "17") : Cell(f, "GR_3", "Document lié", 0, "1") : Cell(f, "GR_3", "Ligne de document", 0, "2")
        Assert.Equal("122", Row(f, "GR_3", 0, "Facturation HT"))
        Host.Choose(f.Items.Item("GR_3"), {"C0002"}, 0, "Partenaire")
        ' Choosing another partner from the list replaces the name and contact with that
        ' customer's.
        Assert.Equal("C0002|Garage Moreau|Luc Moreau", Row(f, "GR_3", 0, "Partenaire", "Nom", "Contact"))
        Cell(f, "GR_3", "Remarques", 0, New String("x"c, 61))
        ' 61 characters are refused, and the wizard stays on pane 3.
        Click(f, "BU_S")
        Assert.True(Said("La taille de la remarques doit-être inférieure à 60 caractères"))
        Assert.Equal(3, f.PaneLevel)
    End Sub

    <Fact>
    Public Sub Menu_WithoutTasks_LongTextDuplicateAndCreate()
        Dim f = ToPane(2)
        ' Fills every required cell of the only row. Zone takes the description Sud, which is
        ' stored as S.
        Cell(f, "GR_3", "Dossier", 0, "D0001") : Cell(f, "GR_3", "Traité par", 0, "1") : Cell(f, "GR_3", "Type", 0, "2")
        Cell(f, "GR_3", "Lieu", 0, "1") : Cell(f, "GR_3", "Facturable", 0, "Y") : Cell(f, "GR_3", "Remarques", 0, "Réunion")
        Cell(f, "GR_3", "Date de début", 0, "20261216") : Cell(f, "GR_3", "Heure de début", 0, "1000") : Cell(f, "GR_3", "Heure de fin", 0, "1100")
        Cell(f, "GR_3", "Zone", 0, "Sud")
        ' A double-click on Contenus opens a text form, and bOK copies its text back into the
        ' cell.
        Host.DoubleClick(f.Items.Item("GR_3"), 0, "Contenus")
        Dim t = Last("IXVINOR_TL")
        Host.TypeInto(t.Items.Item("texte"), "Ordre du jour : planning") : Click(t, "bOK")
        Assert.Equal("Ordre du jour : planning", Row(f, "GR_3", 0, "Contenus"))
        ' IXVINOR_Add1 duplicates the right-clicked row. The number typed in the CBL form is the
        ' number of copies, so 2 gives three rows in all.
        Host.RightClick(f, "GR_3", 0, "Remarques") : Host.ClickMenu("IXVINOR_Add1-" & f.UniqueID.Replace("IXVINOR_AA", "") & "-")
        Dim c = Last("IXVINOR_CBL")
        Host.TypeInto(c.Items.Item("tCb"), "2") : Click(c, "1")
        Assert.True(c.Closed)
        Assert.Equal("Réunion,Réunion,Réunion", Col(f, "GR_3", "Remarques"))
        Ask(2) : Click(f, "BU_S")
        Assert.True(f.Closed)
        ' All three activities hold the same values, with Contenus saved in Notes.
        Assert.Equal(String.Join(",", Enumerable.Repeat("D0001|2|1|Réunion|Ordre du jour : planning|1000|1100|C0001|Y", 3)),
                     Acts("U_IXVINOR_Dossier, CntctType, AttendUser, Details, Notes, BeginTime, ENDTime, CardCode, U_IXVINOR_Facturabl"))
        Assert.Equal("S,N,N", Acts("U_Zone17")) ' copies leave the field empty: its default
    End Sub

    <Fact>
    Public Sub Menu_DocumentLines_AssignUnassignAndFinish()
        ' An existing activity of D0001 with no document (LinkedObj -) and FactuHT 0, code Base +
        ' 1, which pane 4 offers for assignment.
        Scalar("INSERT INTO OCLG (ClgCode, CardCode, Recontact, BeginTime, endDate, ENDTime, Action, CntctType, AttendUser, Details, Closed, U_IXVINOR_Dossier, U_IXVINOR_LinkedObj, U_IXVINOR_FactuHT) VALUES (" & Base + 1 & ", 'C0001', '2026-12-10', 900, '2026-12-10', 1200, 'M', 1, 1, 'Visite', 'N', 'D0001', '-', 0)")
        Dim f = ToPane(1)
        ' One ETU-REL activity is planned. Answer 1 on the next step then leads to document pane 4
        ' instead of creating it.
        Cell(f, "GR_2", "Nombre d'activités", 2, "1") : Click(f, "BU_S")
        Ask(1) : Click(f, "BU_S")
        Assert.Equal(4, f.PaneLevel)
        Assert.Equal("17:1:1,17:1:2,13:3:0", String.Join(",", Enumerable.Range(0, 3).Select(Function(r) Row(f, "GR_4", r, "Type de document", "Document", "N° de la ligne").Replace("|", ":"))))
        Host.Link(f.Items.Item("GR_4"), 7, "Document") ' the grouped grid's row 7: prepayment invoice 3
        Assert.Equal("3", CType(Last("133").Items.Item("8").Specific, EditText).Value)
        Click(f, "GR_4", 3, "Article") ' order 1, line 1 (65)
        ' GR_5 lists the saved activity by its code with no index. It lists the planned activity,
        ' not yet saved, with code 0 and index 0.
        Assert.Equal((Base + 1) & "|,0|0", Row(f, "GR_5", 0, "Code activité", "Index nouvelle activité") & "," & Row(f, "GR_5", 1, "Code activité", "Index nouvelle activité"))
        Cell(f, "GR_5", "Facturation HT", 0, "80")
        ' Editing Facturation HT on a saved activity writes to OCLG at once.
        Assert.Equal("80", Acts("U_IXVINOR_FactuHT + 0e0"))
        Click(f, "GR_5", 0, "Remarques") : Click(f, "BU_Aff")
        Assert.Equal("17|1|1|80", Acts("U_IXVINOR_LinkedObj, U_IXVINOR_LinkedOrder, U_IXVINOR_LinkOrdrL, U_IXVINOR_FactuHT + 0e0"))
        ' Row 0 is now the planned activity. Assigning it sets its pane 3 row to the order line,
        ' with that line's amount of 65.
        Click(f, "GR_5", 0, "Remarques") : Click(f, "BU_Aff")
        Assert.Equal("17|1|1|65", Row(f, "GR_3", 0, "Type de document", "Document lié", "Ligne de document", "Facturation HT"))
        ' GR_6 lists both assigned activities, the saved code first and then 0.
        Assert.Equal((Base + 1) & ",0", Col(f, "GR_6", "Code activité"))
        ' Unassigning the planned activity resets its pane 3 cells to -, empty, 0 and 0.
        Click(f, "GR_6", 1, "Remarques") : Click(f, "BU_DeAff")
        Assert.Equal("-||0|0", Row(f, "GR_3", 0, "Type de document", "Document lié", "Ligne de document", "Facturation HT"))
        ' Unassigning the saved activity clears its link in OCLG and sets DocType to -1, but keeps
        ' 80.
        Click(f, "GR_6", 0, "Remarques") : Click(f, "BU_DeAff")
        Assert.Equal("-||0|-1|80", Acts("U_IXVINOR_LinkedObj, COALESCE(U_IXVINOR_LinkedOrder, ''), U_IXVINOR_LinkOrdrL, DocType, U_IXVINOR_FactuHT + 0e0"))
        ' Reassigns the planned activity, which is row 1 now that both have returned to GR_5.
        Click(f, "GR_5", 1, "Remarques") : Click(f, "BU_Aff")
        ' Going back a pane and forward again keeps the assignment, as the final values show.
        Click(f, "BU_P") : Assert.Equal(3, f.PaneLevel)
        Ask(1) : Click(f, "BU_S") : Click(f, "GR_4", 3, "Article")
        ' BU_T creates the planned activity with DocType 17 and DocEntry 1 taken from its link,
        ' and leaves the unassigned one as it was.
        Click(f, "BU_T")
        Assert.True(f.Closed)
        Assert.Equal("-||0|-1|0|80,17|1|1|17|1|65", Acts("U_IXVINOR_LinkedObj, COALESCE(U_IXVINOR_LinkedOrder, ''), U_IXVINOR_LinkOrdrL, DocType, COALESCE(DocEntry, -1), U_IXVINOR_FactuHT + 0e0"))
    End Sub

    <Fact>
    Public Sub SalesOrder_RightClickPrefillsOrderLinesAndCreates()
        Dim o = HostForms.Open("139", "1")
        ' The IXVINOR_GACADoc menu, whose UID includes the order form's UniqueID, opens the wizard
        ' straight on pane 3.
        Host.RightClick(o, "", -1, "") : Host.ClickMenu("IXVINOR_GACADoc-" & o.UniqueID & "-")
        Dim f = Last("IXVINOR_ACA")
        Assert.Equal(3, f.PaneLevel)
        Assert.Equal("ETU-REL:2:122,:1:65,:1:65,:1:65,:1:65", String.Join(",", Enumerable.Range(0, 5).Select(Function(r) Row(f, "GR_3", r, "Tâche liée", "Ligne de document", "Facturation HT").Replace("|", ":"))))
        Ask(2) : Click(f, "BU_S") ' "sûr ?" Non: nothing made
        Assert.Equal("", Acts("ClgCode"))
        Ask(1) : Click(f, "BU_S")
        Assert.True(f.Closed)
        Assert.Equal("17|1|2|17|1,17|1|1|17|1,17|1|1|17|1,17|1|1|17|1,17|1|1|17|1", Acts("U_IXVINOR_LinkedObj, U_IXVINOR_LinkedOrder, U_IXVINOR_LinkOrdrL, DocType, DocEntry"))
    End Sub

    <Fact>
    Public Sub ChangeOfAssignment_MovesOrderActivitiesToPrepaymentInvoice()
        Host.ClickMenu("IXVINOR_ChangAffActDoc")
        ' No activity is linked to an order yet, so the menu warns and opens no form, even though
        ' invoice 3 exists.
        Assert.True(Said("Il n'y a pas de facture de prépaiement"))
        Assert.Null(Last("IXVINOR_CAAD"))
        Scalar("INSERT INTO OCLG (ClgCode, CardCode, Recontact, Action, CntctType, Closed, U_IXVINOR_Dossier, U_IXVINOR_LinkedObj, U_IXVINOR_LinkedOrder, U_IXVINOR_LinkOrdrL) VALUES (" & Base + 1 & ", 'C0001', '2026-12-10', 'M', 1, 'N', 'D0001', '17', '1', 1), (" & Base + 2 & ", 'C0001', '2026-12-10', 'M', 1, 'N', 'D0001', '17', '1', 2)")
        Host.ClickMenu("IXVINOR_ChangAffActDoc")
        Dim f = Last("IXVINOR_CAAD")
        ' Order number 1 is paired with prepayment invoice number 3.
        Assert.Equal("1|3", Row(f, "grCmd", 0, "Commande", "Facture de prépaiement"))
        Click(f, "grCmd", 0, "Commande") : Click(f, "bAff")
        Assert.True(f.Closed)
        Assert.Equal("13|3|0|13|7,17|1|2|-1|", Acts("U_IXVINOR_LinkedObj, U_IXVINOR_LinkedOrder, U_IXVINOR_LinkOrdrL, COALESCE(DocType, ''), COALESCE(DocEntry, '')"))
        ' Two orders picked (order 2 of D0002, prepayment invoice 4) move both; an activity of D0002 on order 1's line stays.
        Scalar("INSERT INTO ORDR (DocEntry, DocNum, ObjType, DocStatus, CardCode, U_IXVINOR_Dossier) VALUES (2, 2, '17', 'O', 'C0001', 'D0002');" &
               "INSERT INTO RDR1 (DocEntry, LineNum, LineStatus, ItemCode, Price, U_IXVINOR_Dossier) VALUES (2, 0, 'O', 'S0001', 65, 'D0002');" &
               "INSERT INTO OINV (DocEntry, DocNum, ObjType, DocStatus, isIns, CardCode, U_IXVINOR_Dossier) VALUES (8, 4, '13', 'O', 'Y', 'C0001', 'D0002');" &
               "INSERT INTO INV1 (DocEntry, LineNum, LineStatus, ItemCode, BaseType, BaseEntry, BaseLine, U_IXVINOR_Dossier) VALUES (8, 0, 'O', 'S0001', 17, 2, 0, 'D0002');" &
               "INSERT INTO OCLG (ClgCode, CardCode, Recontact, Action, CntctType, Closed, U_IXVINOR_Dossier, U_IXVINOR_LinkedObj, U_IXVINOR_LinkedOrder, U_IXVINOR_LinkOrdrL) VALUES (" &
               Base + 3 & ", 'C0001', '2026-12-10', 'M', 1, 'N', 'D0002', '17', '2', 0), (" & Base + 4 & ", 'C0001', '2026-12-10', 'M', 1, 'N', 'D0002', '17', '1', 1), (" & Base + 5 & ", 'C0001', '2026-12-10', 'M', 1, 'N', 'D0001', '17', '1', 1)")
        ' Finally removes order 2 and invoice 8 even when an assertion fails, so later tests of
        ' this class see the original documents.
        Try
            Host.ClickMenu("IXVINOR_ChangAffActDoc")
            f = Last("IXVINOR_CAAD")
            Click(f, "grCmd", 0, "Commande") : Click(f, "grCmd", 1, "Commande") : Click(f, "bAff")
            Assert.Equal("13|3|0,17|1|2,13|4|0,17|1|1,13|3|0", Acts("U_IXVINOR_LinkedObj, U_IXVINOR_LinkedOrder, U_IXVINOR_LinkOrdrL"))
        Finally
            Scalar("DELETE FROM ORDR WHERE DocEntry = 2; DELETE FROM RDR1 WHERE DocEntry = 2; DELETE FROM OINV WHERE DocEntry = 8; DELETE FROM INV1 WHERE DocEntry = 8")
        End Try
    End Sub

    <Fact>
    Public Sub PurchaseOrder_ButtonCreatesMeetingForItsCaseFile()
        Dim o = HostForms.Open("142", "1")
        ' The button makes one meeting activity for the purchase order's supplier and contact,
        ' with case file D0001 and a rate of 50.
        Click(o, "IXVINOR_Act")
        Assert.Equal("F0001|4|M|22|1|D0001|50|2026-11-20", Acts("CardCode, CntctCode, Action, DocType, DocEntry, U_IXVINOR_Dossier, U_IXVINOR_Taux + 0e0, DATE(Recontact)"))
        ' The new activity opens in form 651, whose field 5 shows its code.
        Dim a = Last("651")
        Assert.Equal(Acts("ClgCode"), CType(a.Items.Item("5").Specific, EditText).Value)
        ' A second click is refused with a message, and there is still only one activity.
        Ask(2) : Click(o, "IXVINOR_Act")
        Assert.True(Said("Une activité a déjà été créée pour cette commande"))
        Assert.Equal(1, Acts("ClgCode").Split(","c).Length)
        ' In update mode the button asks for OK mode and creates nothing.
        o.Mode = BoFormMode.fm_UPDATE_MODE
        Click(o, "IXVINOR_Act")
        Assert.True(Said("Mode ok requis"))
        Assert.Equal(1, Acts("ClgCode").Split(","c).Length)
    End Sub
End Class
