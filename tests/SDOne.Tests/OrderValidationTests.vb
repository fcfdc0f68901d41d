' The order-validation assistant (menu IXVINOR_SD-One_AssCom, button IXVINOR_Dos of the quotation form 149):
' case file, tasks, fees and sales order from a quotation, on an installed test company.
Imports SAPbouiCOM

Public Class OrderValidationFixture
    Public Sub New()
        Fresh("sdone_test_j19")
        ' Kept in the shared Cs field so that each test constructor can point StandInDb back at
        ' this company after another fixture has switched it.
        OrderValidationTests.Cs = SAPbobsCOM.StandInDb.ConnectionString
        Start("quit")
        Connect()
        ' INST gets the tasks T1 and T2 through the links table, and MAIN gets none. Of the two
        ' fee types, the menu test expects only DEP (35) to end up on an INST case file.
        For Each s In {"INSERT INTO ""@IXVINOR_DOSSIERSTYPE"" VALUES ('INST', 'Installation'), ('MAIN', 'Maintenance')",
                       "INSERT INTO ""@IXVINOR_TACHE"" (Code, Name, U_Description, U_Ordre) VALUES ('T1', 'T1', 'Étude', 1), ('T2', 'T2', 'Pose', 2)",
                       "INSERT INTO ""@IXVINOR_TACHESDOSSIERS"" VALUES ('1', '1', 'INST', 'T1', 1), ('2', '2', 'INST', 'T2', 2)",
                       "INSERT INTO ""@IXVINOR_FRAISTYPE"" VALUES ('DEP', 'DEP', 'Déplacement', 35, 'Y'), ('HOT', 'HOT', 'Hôtel', 80, 'N')"}
            Scalar(s)
        Next
        Run("InitMenu")
    End Sub
End Class

''' <summary>
''' Runs once per test, because xUnit builds a new instance of the class for each test. The
''' constructor therefore puts back every row a test may have changed, so each test sees the same
''' three open quotations.
''' </summary>
Public Class OrderValidationTests
    Implements IClassFixture(Of OrderValidationFixture)
    ''' <summary>
    ''' Set by the fixture. The constructor copies it back into StandInDb before every test, because
    ''' the fixtures of the other test classes assign their own connection string to that same
    ''' shared property.
    ''' </summary>
    Public Shared Cs As String
    ''' <summary>
    ''' Each test gets its own writer, so Said only finds messages printed during the current test.
    ''' </summary>
    Private ReadOnly _out As New StringWriter

    ' Each test starts from three open quotations (2: C0001 for 4000, 3: the lead L0001, 4: C0002) and no case file.
    Public Sub New(f As OrderValidationFixture)
        SAPbobsCOM.StandInDb.ConnectionString = Cs
        Connect()
        ' Undoes the Settings test, which recodes the lead L0001 to C901. Every table with a
        ' CardCode column is found through information_schema and renamed back. This must run
        ' before the CardType update below, which looks for L0001.
        For Each t In Scalar("SELECT GROUP_CONCAT(TABLE_NAME) FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND COLUMN_NAME = 'CardCode'").ToString.Split(","c)
            Scalar("UPDATE `" & t & "` SET CardCode = 'L0001' WHERE CardCode = 'C901'")
        Next
        ' Keeps DocEntry 1 of orders and quotations and empties all case-file tables. The
        ' department counter is reset so the first case file is always ADM00000, and the order
        ' restriction switched on by the Refusals test is turned off again.
        For Each s In {"UPDATE OCRD SET CardType = 'L' WHERE CardCode = 'L0001'", "DELETE FROM ORDR WHERE DocEntry > 1", "DELETE FROM RDR1 WHERE DocEntry > 1",
                       "DELETE FROM OQUT WHERE DocEntry > 1", "DELETE FROM QUT1 WHERE DocEntry > 1", "DELETE FROM ""@IXVINOR_DOSSIER""", "DELETE FROM ""@IXVINOR_SUIVITACHE""",
                       "DELETE FROM ""@IXVINOR_FRAIS""", "DELETE FROM ""@IXVINOR_PARAMGENERAUX""", "UPDATE OUDP SET U_IXVINOR_Next = '00000'", "UPDATE OADM SET RestrictOrd = 'N'",
                       "INSERT INTO OQUT (DocEntry, DocNum, Series, ObjType, CardCode, CardName, DocDate, DocDueDate, TaxDate, DocTotal, DocCur, DocStatus, CANCELED) VALUES " &
                       "(2, 2, 1, '23', 'C0001', 'Boulangerie Durand', '2026-12-01', '2026-12-31', '2026-12-01', 4000, 'EUR', 'O', 'N'), (3, 3, 1, '23', 'L0001', 'Cabinet Petit', '2026-12-02', '2026-12-31', '2026-12-02', 195, 'EUR', 'O', 'N'), " &
                       "(4, 4, 1, '23', 'C0002', 'Garage Moreau', '2026-12-03', '2026-12-31', '2026-12-03', 122, 'EUR', 'O', 'N')",
                       "INSERT INTO QUT1 (DocEntry, LineNum, VisOrder, ObjType, ItemCode, Dscription, Quantity, OpenQty, Price, LineTotal, LineStatus) VALUES " &
                       "(2, 0, 0, '23', 'A0001', 'Four', 4, 4, 1000, 4000, 'O'), (3, 0, 0, '23', 'S0001', 'Étude', 3, 3, 65, 195, 'O'), (4, 0, 0, '23', 'S0002', 'Révision', 1, 1, 122, 122, 'O')"}
            Scalar(s)
        Next
        ' Redirected only after seeding, so the captured text holds nothing but what the test
        ' itself triggers.
        Console.SetOut(_out)
    End Sub

    Private Shared Function Assistant() As Form
        Host.ClickMenu("IXVINOR_SD-One_AssCom")
        Return Last("IXVINOR_AsValCom")
    End Function
    ' Fills the case fields (label, type, series), answers the message boxes ahead and presses bOk.
    Private Shared Sub Ok(f As Form, fields As String, ParamArray answers As Integer())
        For Each kv In fields.Split(";"c).Where(Function(x) x <> "").Select(Function(x) x.Split("="c))
            Host.TypeInto(f.Items.Item(kv(0)), kv(1))
        Next
        For Each a In answers
            Host.Answers.Enqueue(a)
        Next
        Click(f, "bOk")
        ' Reads the private static thread T of frmDossier by reflection and joins it when it is
        ' set. The case-file screen then has finished loading before the test checks its form or
        ' the database.
        Dim t As Thread = GetType(SD_One.frmDossier).GetField("T", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
        If t IsNot Nothing Then t.Join()
    End Sub
    Private Shared Function Rows(f As Form) As String
        Dim dt = CType(f.Items.Item("ZeGrid").Specific, Grid).DataTable
        ' Reads the ">" column of every grid row in display order. With the seeded data this
        ' yields the quotation numbers, such as "2,3,4".
        Return String.Join(",", Enumerable.Range(0, dt.Rows.Count).Select(Function(r) Conv.ToText(dt.GetValue(">", r))))
    End Function
    Private Function Said(text As String) As Boolean
        Return _out.ToString.Contains(text)
    End Function
    Private Shared Function Dossiers() As String
        ' Codes are ordered so the string is stable. With no case file at all, the tests expect an
        ' empty string.
        Return Q("SELECT GROUP_CONCAT(CONCAT_WS('|', Code, U_Libelle, U_Status, U_CardCode, U_TypeDossier, U_CodeProjet, U_Service) ORDER BY Code) FROM ""@IXVINOR_DOSSIER""")
    End Function

    <Fact>
    Public Sub Menu_CaseFileTasksFeesAndOrder()
        HostForms.Open("139", "1") ' the case screen opens over an active window
        Scalar("INSERT INTO QUT10 (DocEntry, LineSeq, ObjType, LineType, AftLineNum, LineText) VALUES (4, 0, '23', 'T', 0, 'Accès par la cour'), (4, 1, '23', 'S', 0, NULL)")
        Dim f = Assistant()
        Assert.Equal("2,3,4", Rows(f)) ' open quotations only
        ' Clicking the header of "Code Client" (row -1) sorts by customer code: C0001 (2), C0002
        ' (4), L0001 (3) gives "2,4,3".
        Click(f, "ZeGrid", -1, "Code Client")
        Assert.Equal("2,4,3", Rows(f))
        Assert.False(f.Items.Item("bOk").Enabled)
        ' After that sort, row 1 is quotation 4 of C0002. Only clicking its Dossier cell enables
        ' bOk.
        Click(f, "ZeGrid", 1, "Dossier")
        Assert.Equal("Créer le dossier", CType(f.Items.Item("bOk").Specific, Button).Caption)
        Assert.Equal("1", CType(f.Items.Item("cRespons").Specific, ComboBox).Selected.Value) ' the user's own employee
        Ok(f, "tLibDos=Révision garage;cTypeDoss=INST;cProjet=PRJ002;cSouche=9;cCreerTac=Y", 1)
        Assert.Equal("ADM00000|Révision garage|O|C0002|INST|PRJ002|3", Dossiers())
        Assert.Equal("T1,T2", Q("SELECT GROUP_CONCAT(U_Tache ORDER BY U_Ordre) FROM ""@IXVINOR_SUIVITACHE"" WHERE U_Dossier = 'ADM00000'"))
        ' Adding 0e0 turns the decimal price into a double, so 35 prints as "35" rather than with
        ' trailing zeros.
        Assert.Equal("DEP|35", Q("SELECT GROUP_CONCAT(CONCAT_WS('|', U_Type, U_Prix + 0e0)) FROM ""@IXVINOR_FRAIS"" WHERE U_Dossier = 'ADM00000'"))
        Assert.Equal("00001", Q("SELECT U_IXVINOR_Next FROM OUDP WHERE Code = 3"))
        Assert.Equal("ADM00000|PRJ002|ADM00000|C", Q("SELECT CONCAT_WS('|', H.U_IXVINOR_Dossier, H.Project, L.U_IXVINOR_Dossier, H.DocStatus) FROM OQUT H JOIN QUT1 L ON L.DocEntry = H.DocEntry WHERE H.DocEntry = 4"))
        Assert.Equal("C0002|9|ADM00000|23|4|S0002|PRJ002", Q("SELECT CONCAT_WS('|', H.CardCode, H.Series, H.U_IXVINOR_Dossier, L.BaseType, L.BaseEntry, L.ItemCode, L.Project) FROM ORDR H JOIN RDR1 L ON L.DocEntry = H.DocEntry WHERE H.DocEntry > 1"))
        Assert.Equal("T,S", Q("SELECT GROUP_CONCAT(LineType ORDER BY LineSeq) FROM RDR10 WHERE DocEntry > 1")) ' each special line keeps its type
        Assert.True(Said("Le dossier ADM00000 a été créé et le devis copié en commande."))
        Assert.True(f.Closed)
        Assert.NotNull(Last("IXVINOR_Dossier"))
    End Sub

    <Fact>
    Public Sub QuotationForm_WaitingCaseThenOrder()
        ' The constructor left DocEntry 1 to 4, so the quotation added here becomes number 5,
        ' which is why form 149 is reopened on "5".
        Dim d = HostForms.Open("149", Nothing) ' a quotation added through the client
        Host.TypeInto(d.Items.Item("4"), "C0002")
        Host.TypeCell(d.Items.Item("38"), "1", 1, "S0002") : Host.TypeCell(d.Items.Item("38"), "11", 1, "2") : Host.TypeCell(d.Items.Item("38"), "14", 1, "61")
        Click(d, "1")
        d = HostForms.Open("149", "5")
        Click(d, "IXVINOR_Dos")
        Dim f = Last("IXVINOR_AsValCom")
        Dim g = CType(f.Items.Item("ZeGrid").Specific, Grid), r = g.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)
        Assert.Equal("5|122|" & Date.Today.ToString("yyyyMMdd") & "|Garage Moreau", String.Join("|", {">", "Total doc.", "Date", "Nom Client"}.Select(Function(c) Conv.ToText(g.DataTable.GetValue(c, r)))))
        ' Answer 2 leaves the quotation unaccepted. The case file is created with status W, no
        ' project and no order, and no series is asked for.
        Ok(f, "tLibDos=Révision;cTypeDoss=MAIN", 2) ' not accepted yet: no series needed, no order
        Assert.Equal("ADM00000|Révision|W|C0002|MAIN||3", Dossiers())
        Assert.Equal("0", Q("SELECT COUNT(*) FROM ORDR WHERE DocEntry > 1"))
        Assert.True(Said("n'est pas encore accepté"))

        Click(d, "IXVINOR_Dos") ' the quotation has its case file now: the order only
        f = Last("IXVINOR_AsValCom")
        ' A second press on the same quotation finds its case file. The assistant only offers the
        ' order and locks the case fields.
        Assert.Equal("Valider la commande", CType(f.Items.Item("bOk").Specific, Button).Caption)
        Assert.False(f.Items.Item("tLibDos").Enabled)
        Ok(f, "cSouche=2")
        ' The order validation moves the case file from W to O.
        Assert.Equal("O", Q("SELECT U_Status FROM ""@IXVINOR_DOSSIER"""))
        Assert.Equal("C0002|2|ADM00000", Q("SELECT CONCAT_WS('|', CardCode, Series, U_IXVINOR_Dossier) FROM ORDR WHERE DocEntry > 1"))
        Assert.True(Said("Le dossier ADM00000 est maintenant en cours."))
    End Sub

    <Fact>
    Public Sub Settings_ProspectBlockedOrRetypedAndRecoded_FieldsFromQuery()
        ' U_ASSVC_BLKLID = 'Y' refuses leads. The query fills the label and the type for the
        ' quotation passed as @DocEntry.
        Scalar("INSERT INTO ""@IXVINOR_PARAMGENERAUX"" (Code, Name, U_ASSVC_BLKLID, U_ASSVC_AUTOTYPE, U_ASSVC_RECOD, U_ASSVCSQL) VALUES ('1', '1', 'Y', 'N', 'N', " &
               "'SELECT ''Dossier '' + T0.""CardCode"" AS ""LibDos"", ''INST'' AS ""TypeDoss"" FROM OQUT T0 WHERE T0.""DocEntry"" = @DocEntry')")
        Dim f = Assistant()
        ' Without sorting, row 1 is quotation 3, which belongs to the lead L0001.
        Click(f, "ZeGrid", 1, "Dossier")
        Assert.Equal("Dossier L0001|INST", CType(f.Items.Item("tLibDos").Specific, EditText).Value & "|" & CType(f.Items.Item("cTypeDoss").Specific, ComboBox).Value)
        Ok(f, "cSouche=2", 1)
        Assert.True(Said("La création d'une commande sur une prospect n'est pas autorisée."))
        Assert.Equal("", Dossiers())

        ' The recoding query turns L0001 into 'C9' + SUBSTRING('L0001', 4, 10) = 'C9' + '01' =
        ' C901. U_ASSVC_AUTOTYPE = 'Y' lets the lead be made a customer instead of refused.
        Scalar("UPDATE ""@IXVINOR_PARAMGENERAUX"" SET U_ASSVC_AUTOTYPE = 'Y', U_ASSVC_RECOD = 'Y', U_ASSVC_RECODSQL = 'SELECT ''C9'' + SUBSTRING(''$[CardCode]'', 4, 10)'")
        ' An empty fields string keeps what the form already holds from the refused attempt.
        Ok(f, "", 1) ' the lead becomes customer C901 through the host's BP form
        Assert.Equal("C", Q("SELECT CardType FROM OCRD WHERE CardCode = 'C901'"))
        Assert.Equal("ADM00000|Dossier L0001|O|C901|INST||3", Dossiers())
        Assert.Equal("C901", Q("SELECT CardCode FROM ORDR WHERE DocEntry > 1"))
    End Sub

    <Fact>
    Public Sub Refusals_NoSelection_MissingFields_Cancel_CreditRestriction()
        Dim f = Assistant()
        ' Pressed with no row picked, nothing happens, not even a message.
        Click(f, "bOk")
        Assert.False(Said("MESSAGE"))
        ' Row 0 is quotation 2 of C0001, for 4000.
        Click(f, "ZeGrid", 0, "Dossier")
        Ok(f, "tLibDos=Four;cTypeDoss=INST", 1) ' an accepted quotation needs a series
        Assert.True(Said("Veuillez renseigner les informations responsable"))
        ' Answering 3 to the confirmation leaves nothing created, as the last two asserts show.
        Ok(f, "cSouche=2", 3)
        Scalar("UPDATE OADM SET RestrictOrd = 'Y', CreditRest = 'Y', CommitRest = 'Y'")
        Ok(f, "", 1, 2) ' 4000 against C0001's credit of 5000 - 1200: refused
        ' 5000 - 1200 leaves 3800, and 4000 goes over it by 200, which is the amount the message
        ' shows.
        Assert.True(Said("""C0001 - Boulangerie Durand"" a dépassé le plafond de crédit de 200,00 EUR"))
        Assert.False(Said("limite d'engagement"))
        Assert.Equal("", Dossiers())
        Assert.Equal("0", Q("SELECT COUNT(*) FROM ORDR WHERE DocEntry > 1"))
    End Sub
End Class
