' Quick time entry (menu IXVINOR_SD-One_SaisieTmp), the activity field options (menu IXVINOR_OptSaisie)
' and the duration on the host's activity form 651, driven through the client stand-in on an installed test company.
Imports IXVINOR_SBOClass
Imports SAPbouiCOM
Imports Xunit

Public Class QuickTimeEntryFixture
    Public Sub New()
        Fresh("sdone_test_j16")
        Start("quit")
        ' Called first here so the connection string of the new company is captured in _cs.
        QuickTimeEntryTests.Use()
        ' Employee 1 bills 60 an hour and employee 2 bills 45. D1 has type REG, whose time
        ' settings keep effective and break hours but not travel, while D2 has no type.
        For Each s In {"UPDATE OHEM SET U_IXVINOR_Taux = 60 WHERE empID = 1", "UPDATE OHEM SET U_IXVINOR_Taux = 45 WHERE empID = 2",
                       "INSERT INTO ""@IXVINOR_DOSSIER"" (Code, Name, U_Libelle, U_CardCode, U_TypeDossier) VALUES ('D1', 'D1', 'Pose caisse', 'C0001', 'REG'), ('D2', 'D2', 'Révision', 'C0002', '')",
                       "INSERT INTO ""@IXVINOR_PARAMTEMPS"" (Code, Name, U_TypeDossier, U_Trajet, U_Effectif, U_Pause) VALUES ('1', '1', 'REG', 'N', 'Y', 'Y')"}
            Scalar(s)
        Next
        Dim md As SAPbobsCOM.UserFieldsMD = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Declares the OCLG user field Lieu16 with default SITE and two valid values.
        md.TableName = "OCLG" : md.Name = "Lieu16" : md.Description = "Lieu d'intervention" : md.Size = 10 : md.EditSize = 10 : md.DefaultValue = "SITE"
        ' ValidValues.Add stores the current pair and opens a new line. ATEL fills that line and
        ' is saved with md.Add.
        md.ValidValues.Value = "SITE" : md.ValidValues.Description = "Sur site" : md.ValidValues.Add()
        md.ValidValues.Value = "ATEL" : md.ValidValues.Description = "Atelier"
        ' A non-zero result means the field was not created, and the company's last error text is
        ' raised.
        If md.Add() <> 0 Then Throw New Exception(SBOTools.SBOcomp.GetLastErrorDescription)
        Run("InitMenu")
        ' Activities up to Base belong to the company. Each test deletes those above it and reads
        ' only its own through Act.
        QuickTimeEntryTests.Base = CInt(Scalar("SELECT MAX(ClgCode) FROM OCLG"))
    End Sub

End Class

Public Class QuickTimeEntryTests
    Implements IClassFixture(Of QuickTimeEntryFixture)
    Private Shared _cs As String
    Public Shared Base As Integer ' activities before the tests

    Public Shared Sub Use()
        ' Only the first call stores the connection string. Later calls reapply it, since other
        ' fixtures overwrite StandInDb with theirs.
        If _cs Is Nothing Then _cs = SAPbobsCOM.StandInDb.ConnectionString
        SAPbobsCOM.StandInDb.ConnectionString = _cs
        Connect()
    End Sub

    Public Sub New(f As QuickTimeEntryFixture)
        Use()
        ' Also gives the time-entry flag back to every employee, since one test takes it from
        ' employee 1.
        Scalar("DELETE FROM OCLG WHERE ClgCode > " & Base) : Scalar("UPDATE OHEM SET U_IXVINOR_ForTemps = 'Y'")
    End Sub

    ' Opens a screen from its menu; returns the new form.
    Private Shared Function Menu(uid As String) As Form
        Dim n = SBOTools.SBOapp.Forms.Count
        Host.ClickMenu(uid)
        ' Forms are indexed from 0, so the form added by the click sits at the previous count.
        Return SBOTools.SBOapp.Forms.Item(n)
    End Function
    Private Shared Function Grid(f As Form) As Grid
        Return f.Items.Item("ZeGrid").Specific
    End Function
    Private Shared Sub Cell(f As Form, col As String, row As Integer, v As String)
        Host.TypeCell(f.Items.Item("ZeGrid"), col, row, v)
    End Sub
    Private Shared Function V(f As Form, col As String, row As Integer) As String
        Return Conv.ToText(Grid(f).DataTable.GetValue(col, row))
    End Function
    Private Shared Function Act(sql As String) As String
        ' Returns a column of the oldest activity created by the test, that is, the lowest ClgCode
        ' above Base.
        Return Convert.ToString(Scalar("SELECT " & sql & " FROM OCLG WHERE ClgCode > " & Base & " ORDER BY ClgCode LIMIT 1"))
    End Function

    <Fact>
    Public Sub QuickEntry_DefaultsCaseFileRateAndSave()
        Dim f = Menu("IXVINOR_SD-One_SaisieTmp")
        Assert.Equal("IXVINOR_TempsRapide", f.TypeEx)
        Assert.Equal(1, Grid(f).Rows.Count)
        Assert.Equal("1", V(f, "Salarie", 0))
        ' From a Monday end date, the schedule gives 09:00 to 18:00, split into 8 effective hours
        ' and 1 travel hour.
        Cell(f, "Date fin", 0, "20200106") ' a Monday: start date and hours follow the schedule
        Assert.Equal("20200106|900|1800|8|1", String.Join("|", {"Date début", "Hr début", "Hr fin", "Effectif (Hr)", "Trajet (Hr)"}.Select(Function(c) V(f, c, 0))))
        Cell(f, "Dossier", 0, "D2")
        Assert.Equal("Révision|C0002|Garage Moreau|Luc Moreau", String.Join("|", {"Libellé dossier", "Partenaire", "Nom", "Contact"}.Select(Function(c) V(f, c, 0))))
        Cell(f, "Salarie", 0, "2")
        ' D2 has no type, so every hour is billed: 45 × (8 + 1) = 405.
        Assert.Equal("45|405", V(f, "Taux horaire", 0) & "|" & V(f, "Total", 0))
        ' Starting at 10:00 shortens the day to 8 hours, that is, 7 effective and 1 travel.
        Cell(f, "Hr début", 0, "1000")
        Assert.Equal("7|1", V(f, "Effectif (Hr)", 0) & "|" & V(f, "Trajet (Hr)", 0))
        Cell(f, "Type", 0, "1") : Cell(f, "Sujet", 0, "Dépannage") : Cell(f, "Description", 0, "Pompe")
        ' The added row copies case, employee, rate and type from the row above it.
        Host.ClickMenu("1292")
        Assert.Equal("D2|Révision|2|45|1", String.Join("|", {"Dossier", "Libellé dossier", "Salarie", "Taux horaire", "Type"}.Select(Function(c) V(f, c, 1))))
        Cell(f, "Date fin", 1, "20200106") : Cell(f, "Hr fin", 1, "1200")
        ' Ending at 12:00 gives this row 3 effective hours and no travel.
        Assert.Equal("3|0", V(f, "Effectif (Hr)", 1) & "|" & V(f, "Trajet (Hr)", 1))
        Cell(f, "Terminé", 1, "Y") ' confirmed (the prompt's default, Oui): that activity is closed
        ' Saves one activity per row, then resets the grid to a single empty row.
        Host.ClickItem(f.Items.Item("bOk"), -1, "")
        Assert.Equal(1, Grid(f).Rows.Count)
        Assert.Equal("", V(f, "Dossier", 0))
        Assert.Equal("D2:N,D2:Y", Scalar("SELECT GROUP_CONCAT(CONCAT(U_IXVINOR_Dossier, ':', Closed) ORDER BY ClgCode) FROM OCLG WHERE ClgCode > " & Base).ToString)
        ' The first activity keeps 10:00 to 18:00 as 7 effective, 1 travel and 0 break, at rate
        ' 45, and stays open.
        Assert.Equal("C0002|3|2|1|2|Pompe|2020-01-06|1000|1800|45|7|1|0|N", Act("CONCAT_WS('|', CardCode, CntctCode, AttendUser, CntctType, CntctSbjct, Details, DATE(Recontact), BeginTime, ENDTime, U_IXVINOR_Taux + 0e0, U_IXVINOR_Effectif + 0e0, U_IXVINOR_Trajet + 0e0, U_IXVINOR_Pause + 0e0, Closed)"))
    End Sub

    <Fact>
    Public Sub QuickEntry_HoursRules()
        Dim f = Menu("IXVINOR_SD-One_SaisieTmp")
        Cell(f, "Date fin", 0, "20200106")
        Cell(f, "Hr début", 0, "1000") : Cell(f, "Hr fin", 0, "0800") ' an end before the start takes the start back to it
        ' The start is pulled back to 08:00, so the span and the effective hours are 0.
        Assert.Equal("800|800|0", V(f, "Hr début", 0) & "|" & V(f, "Hr fin", 0) & "|" & V(f, "Effectif (Hr)", 0))
        Cell(f, "Date fin", 0, "20200107") : Cell(f, "Date début", 0, "20200108") ' a start after the end moves the end
        Assert.Equal("20200108|900|1800", V(f, "Date fin", 0) & "|" & V(f, "Hr début", 0) & "|" & V(f, "Hr fin", 0))
        ' Wednesday 8 to Friday 10 January are three scheduled days: 3 × 8 = 24 effective hours
        ' and 3 travel hours.
        Cell(f, "Date fin", 0, "20200110") ' three scheduled days
        Assert.Equal("24|3", V(f, "Effectif (Hr)", 0) & "|" & V(f, "Trajet (Hr)", 0))
        Cell(f, "Salarie", 0, "1") : Cell(f, "Dossier", 0, "D1") ' its type bills effective + break hours only
        ' REG drops travel from the bill, so employee 1 gets 60 × 24 = 1440.
        Assert.Equal("1440", V(f, "Total", 0))
        ' Changing the type clears the subject chosen for the previous type.
        Cell(f, "Type", 0, "1") : Cell(f, "Sujet", 0, "Installation") : Cell(f, "Type", 0, "2")
        Assert.Equal("", V(f, "Sujet", 0))
    End Sub

    <Fact>
    Public Sub QuickEntry_RowWithoutEmployeeRefused_SavedRowDeletedIsMarked()
        Scalar("UPDATE OHEM SET U_IXVINOR_ForTemps = 'N' WHERE empID = 1") ' the user's own employee is not offered
        Dim f = Menu("IXVINOR_SD-One_SaisieTmp")
        Assert.Equal("", V(f, "Salarie", 0))
        Host.ClickMenu("1292")
        ' Row 0 gets D1 with employee 2, while row 1 gets D2 and no employee.
        Cell(f, "Dossier", 0, "D1") : Cell(f, "Salarie", 0, "2") : Cell(f, "Dossier", 1, "D2")
        ' Only row 0 is saved. The refused row keeps the grid at two rows.
        Host.ClickItem(f.Items.Item("bOk"), -1, "")
        Assert.Equal(2, Grid(f).Rows.Count)
        Assert.Equal("D1", Act("U_IXVINOR_Dossier"))
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM OCLG WHERE ClgCode > " & Base).ToString)
        ' A saved row shows the number of its activity.
        Assert.Equal(Act("ClgCode"), V(f, "Activité", 0))
        Host.ClickItem(f.Items.Item("ZeGrid"), 0, "Dossier")
        ' Deleting a saved row leaves the activity in place but sets its case to SUPPRIME.
        Host.ClickMenu("1293")
        Assert.Equal(1, Grid(f).Rows.Count)
        Assert.Equal("D2", V(f, "Dossier", 0))
        Assert.Equal("SUPPRIME", Act("U_IXVINOR_Dossier"))
    End Sub

    <Fact>
    Public Sub Options_TickedFieldIsAColumnAndSaved()
        Dim o = Menu("IXVINOR_OptSaisie")
        Assert.Equal("IXVINOR_OptSaisie", o.TypeEx)
        Assert.Equal(1, Grid(o).Rows.Count)
        ' The list shows the OCLG user field Lieu16 created by the fixture, not yet displayed.
        Assert.Equal("Lieu16|Lieu d'intervention|N", V(o, "Nom ZU", 0) & "|" & V(o, "Description ZU", 0) & "|" & V(o, "Visible", 0))
        Cell(o, "Visible", 0, "Y")
        Host.ClickItem(o.Items.Item("1"), -1, "")
        Assert.Equal("Lieu16|Lieu d'intervention|Y", Scalar("SELECT CONCAT_WS('|', U_FieldID, U_Description, U_IsDisplayed) FROM ""@IXVINOR_OPTSAISIE""").ToString)
        Dim f = Menu("IXVINOR_SD-One_SaisieTmp")
        ' Once ticked, the field becomes a grid column filled with its default value.
        Assert.Equal("SITE", V(f, "Lieu d'intervention", 0))
        ' The description typed, Atelier, is stored as its value, ATEL.
        Cell(f, "Lieu d'intervention", 0, "Atelier") : Cell(f, "Dossier", 0, "D1")
        Host.ClickItem(f.Items.Item("bOk"), -1, "")
        Assert.Equal("ATEL", Act("U_Lieu16"))
        ' Removes the option so the other tests' grids do not get the extra column.
        Scalar("DELETE FROM ""@IXVINOR_OPTSAISIE""")
    End Sub

    <Fact>
    Public Sub ActivityForm_DatesAndTimesRecomputeDuration()
        Scalar("INSERT INTO OCLG (ClgCode, CardCode, Recontact, BeginTime, endDate, ENDTime, Action, CntctType) VALUES (" & Base + 1 & ", 'C0001', '2020-01-06', 900, '2020-01-06', 1800, 'M', 1)")
        Dim a = HostForms.Open("651", (Base + 1).ToString)
        Dim udf = SBOTools.SBOapp.Forms.Item(a.UDFFormUID)
        Host.TypeInto(a.Items.Item("79"), "0800")
        ' The 9 effective hours plus 1 travel hour match a day from 08:00 to 18:00.
        Assert.Equal("9|1|0", String.Join("|", {"Effectif", "Trajet", "Pause"}.Select(Function(c) CType(udf.Items.Item("U_IXVINOR_" & c).Specific, EditText).Value)))
        Host.TypeInto(a.Items.Item("125"), "07/01/2020")
        ' Spreading over two days gives 17 effective hours and 2 travel hours.
        Assert.Equal("17|2", CType(udf.Items.Item("U_IXVINOR_Effectif").Specific, EditText).Value & "|" & CType(udf.Items.Item("U_IXVINOR_Trajet").Specific, EditText).Value)
        Host.ClickItem(a.Items.Item("1"), -1, "")
        ' Saving the form stores the recomputed hours on the activity.
        Assert.Equal("17|2", Act("CONCAT_WS('|', U_IXVINOR_Effectif + 0e0, U_IXVINOR_Trajet + 0e0)"))
    End Sub
End Class
