' The case-file screen (frmDossier) from its menu, the record menus, its tabs and the document forms,
' driven through the client stand-in on an installed test company.
Imports System.Reflection
Imports System.Threading
Imports IXVINOR_SBOClass
Imports SAPbouiCOM
Imports Xunit

''' <summary>
''' Builds one shared test company for every test in the class. It seeds case types, fee types,
''' counters, task trees and statuses, an extra table and case user fields. It then sets the static
''' state that the add-on's Main would set, builds the menus and opens a host window. The order
''' matters: the SQL rows and user tables must exist before LoadAuthorisations and InitMenu read
''' them.
''' </summary>
Public Class CaseFileFixture
    Public Sub New()
        ' A fresh database is created first, so later inserts run on empty user tables and never
        ' hit duplicate keys.
        Fresh("sdone_test_j13")
        Start("quit")
        ' Captures the connection string of the new database; each test's constructor later goes
        ' back to it.
        CaseFileTests.Use()
        ' Fee type DEP is the only one flagged U_Default = 'Y', so a new case gets DEP at 35 and
        ' not REP. Department 1's counter starts at 24007, which gives the code ING24007 in the
        ' create test. The copy through temporary tables makes order 2 a clone of order 1, tied to
        ' case D-1 with one line of 2 × 100 = 200. Quotation 1 is left open and tied to S-2.
        For Each s In {"INSERT INTO ""@IXVINOR_DOSSIERSTYPE"" (Code, Name) VALUES ('REG', 'Régie'), ('FOR', 'Forfait')",
                       "INSERT INTO ""@IXVINOR_FRAISTYPE"" (Code, Name, U_Description, U_PrixBase, U_Default) VALUES ('DEP', 'DEP', 'Déplacement', 35, 'Y'), ('REP', 'REP', 'Repas', 18, 'N')",
                       "UPDATE OUDP SET U_IXVINOR_Cpt = 3, U_IXVINOR_Next = '24007' WHERE Code = '1'",
                       "UPDATE OHEM SET U_IXVINOR_Taux = 60 WHERE empID = 1",
                       "INSERT INTO ""@IXVINOR_PARAMTEMPS"" (Code, Name, U_TypeDossier, U_Trajet, U_Effectif, U_Pause) VALUES ('1', '1', 'REG', 'Y', 'Y', 'N')",
                       "INSERT INTO ""@IXVINOR_TACHE"" (Code, Name, U_Description, U_TacheSup) VALUES ('ETU', 'ETU', 'Etudes', NULL), ('ETU1', 'ETU1', 'Relevés', 'ETU'), ('ETU2', 'ETU2', 'Plans', 'ETU'), ('TRA', 'TRA', 'Travaux', NULL)",
                       "INSERT INTO ""@IXVINOR_TACHESTATUS"" (Code, Name, U_UpdateDate, U_Retard) VALUES ('AF', 'A faire', 'N', 'Y'), ('TE', 'Terminé', 'Y', 'N')",
                       "INSERT INTO ""@IXVINOR_PARAMTAB"" (Code, Name, U_Name, U_DisplayName, U_Visible) VALUES ('T1', 'T1', 'IXVINOR_INTERV', 'Intervenants', 'Y')",
                       "CREATE TEMPORARY TABLE h AS SELECT * FROM ORDR WHERE DocEntry = 1; UPDATE h SET DocEntry = 2, DocNum = 2, CardCode = 'C0002', U_IXVINOR_Dossier = 'D-1'; INSERT INTO ORDR SELECT * FROM h; " &
                       "CREATE TEMPORARY TABLE l AS SELECT * FROM RDR1 WHERE DocEntry = 1 AND LineNum = 0; UPDATE l SET DocEntry = 2, Quantity = 2, Price = 100, LineTotal = 200, U_IXVINOR_Dossier = 'D-1'; INSERT INTO RDR1 SELECT * FROM l",
                       "INSERT INTO ""@IXVINOR_DOSSIER"" (Code, Name, U_Libelle, U_CardCode, U_TypeDossier, U_Status, U_Service, U_Commercial, U_Responsable) VALUES ('D-1', 'D-1', 'Atelier', 'C0002', 'REG', 'O', 1, 1, 1)",
                       "UPDATE OQUT SET DocStatus = 'O', U_IXVINOR_Dossier = 'S-2' WHERE DocEntry = 1",
                       "INSERT INTO ""@IXVINOR_DOSSIERZU"" (Code, Name, U_FieldID, U_Description, U_PosX, U_IsDisplayed, U_IsReadOnly, U_DisplayType) VALUES ('1', '1', 'Chantier', 'Chantier', 1, 'Y', 'N', 'ZU'), ('2', '2', 'Visite', 'Date visite', 2, 'Y', 'N', 'GEN')"}
            ' Each string runs as one batch, so the multi-statement copy of order 1 goes through
            ' in a single call.
            Scalar(s)
        Next
        ' The extra table must exist before its fields are added and before InitMenu builds the
        ' table menu from the T1 row of PARAMTAB.
        Dim t As SAPbobsCOM.UserTablesMD = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
        t.TableName = "IXVINOR_INTERV" : t.TableDescription = "Intervenants"
        If t.Add() <> 0 Then Throw New Exception(SBOTools.SBOcomp.GetLastErrorDescription)
        ' Each triple is table, field name and kind: "D" makes a date field, anything else a
        ' 30-character text field.
        For Each fd In {({"IXVINOR_DOSSIER", "Chantier", "A"}), ({"IXVINOR_DOSSIER", "Visite", "D"}), ({"IXVINOR_INTERV", "IXVINOR_Dossier", "A"}), ({"IXVINOR_INTERV", "Nom", "A"})}
            Dim md As SAPbobsCOM.UserFieldsMD = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            md.TableName = fd(0) : md.Name = fd(1) : md.Description = fd(1)
            ' The single-line If puts both size assignments in the Else branch, so a date field
            ' gets neither size.
            If fd(2) = "D" Then md.Type = SAPbobsCOM.BoFieldTypes.db_Date Else md.Size = 30 : md.EditSize = 30
            If md.Add() <> 0 Then Throw New Exception(SBOTools.SBOcomp.GetLastErrorDescription)
        Next
        ' What Main sets before its message loop: the document types of the lists, the user's rights.
        For Each kv In {({"SalesDocs", "17,23,13"}), ({"PurDocs", "22,18"}), ({"StockDocs", "59,60"})}
            ' The comma list becomes a quoted SQL list; for example, "22,18" turns into '22','18'.
            SDOne.GetField("SQLFiltre_" & kv(0)).SetValue(Nothing, "'" & kv(1).Replace(",", "','") & "'")
        Next
        ' The dictionary is shared static state, so it is filled only while empty; a second Add of
        ' the same key would throw.
        With CType(SDOne.GetField("ListOfSalesDocType").GetValue(Nothing), Dictionary(Of String, String))
            If .Count = 0 Then .Add("17", "Commande client") : .Add("23", "Offre")
        End With
        Run("LoadAuthorisations")
        ' The search form type is built from the internal key query with "-U-R" added, as the
        ' picker list expects.
        SDOne.GetField("FormType_Recherche_Dossier").SetValue(Nothing, Run("GetInternalKeyQuery", "IXVINOR_Dossiers", "Recherche_Dossiers") & "-U-R")
        Run("InitMenu")
        ' The host form opened here stays open under the case screen for the whole class.
        HostForms.Open("139", "1") ' the screen opens over an active window
    End Sub
End Class

Public Class CaseFileTests
    Implements IClassFixture(Of CaseFileFixture)
    ''' <summary>
    ''' Holds the connection string of the first call, so all later calls go back to the fixture's
    ''' database.
    ''' </summary>
    Private Shared _cs As String
    Private Const Any As BindingFlags = BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public

    ''' <summary>
    ''' Called by the fixture and again by each test's constructor, so each test reconnects with
    ''' Connect() and no user name, even after a test has logged in as another user.
    ''' </summary>
    Public Shared Sub Use()
        If _cs Is Nothing Then _cs = SAPbobsCOM.StandInDb.ConnectionString
        SAPbobsCOM.StandInDb.ConnectionString = _cs
        Connect()
    End Sub

    ''' <summary>
    ''' Each test instance gets its own writer, so message checks only see the messages of the
    ''' running test.
    ''' </summary>
    Private ReadOnly _out As New IO.StringWriter

    Public Sub New(f As CaseFileFixture)
        Use()
        ' Undoes the department limit that the browse test sets, so the other tests see every
        ' case.
        Scalar("UPDATE OUSR SET U_IXVINOR_AllDossier = 'Y'")
        ' Screen messages written to the console end up here; tests check them with
        ' Assert.Contains.
        Console.SetOut(_out)
    End Sub

    ' A case file written straight into its table.
    Private Shared Sub Dossier(code As String, Optional service As Integer = 1, Optional status As String = "O", Optional card As String = "C0001")
        Scalar("INSERT INTO ""@IXVINOR_DOSSIER"" (Code, Name, U_Libelle, U_CardCode, U_TypeDossier, U_Status, U_Service, U_Commercial, U_Responsable, U_DateDebut) VALUES ('" &
               code & "', '" & code & "', 'Lib " & code & "', '" & card & "', 'REG', '" & status & "', " & service & ", 1, 1, '2026-01-05')")
    End Sub

    ' Opens the screen (from its menu, or on a case as a document's menu does); it loads on a thread of its own.
    Private Shared Function Ouvrir(Optional code As String = Nothing) As Form
        ' Both routes start the load on the screen's own thread; the caller must wait before
        ' reading any item.
        If code Is Nothing Then Host.ClickMenu("IXVINOR_SD-One_Dossiers") Else SD_One.frmDossier.Load(code)
        Attendre()
        Return Derniere("IXVINOR_Dossier")
    End Function
    Private Shared Sub Attendre()
        ' The thread sits in a static field of any visibility, hence the reflection flags; when no
        ' load has started the field is Nothing and there is nothing to join.
        Dim t As Thread = GetType(SD_One.frmDossier).GetField("T", Any).GetValue(Nothing)
        If t IsNot Nothing Then t.Join()
    End Sub
    ''' <summary>
    ''' Walks every open form and keeps the last match, so it returns the most recently listed form
    ''' of that type, or Nothing when none is open.
    ''' </summary>
    Private Shared Function Derniere(type As String) As Form
        Dim r As Form = Nothing
        For i As Integer = 0 To SBOTools.SBOapp.Forms.Count - 1
            If SBOTools.SBOapp.Forms.Item(i).TypeEx = type Then r = SBOTools.SBOapp.Forms.Item(i)
        Next
        Return r
    End Function
    ''' <summary>
    ''' The menu goes to the focused form, so focus is set first.
    ''' </summary>
    Private Shared Sub Menu(f As Form, uid As String)
        Host.Focus(f) : Host.ClickMenu(uid)
    End Sub
    Private Shared Sub Saisir(f As Form, item As String, text As String)
        Host.TypeInto(f.Items.Item(item), text)
    End Sub
    ''' <summary>
    ''' A combo with no selection reads as ""; any item that is not a combo must be an EditText, or
    ''' the cast fails.
    ''' </summary>
    Private Shared Function T(f As Form, item As String) As String
        Dim o As Object = f.Items.Item(item).Specific
        If TypeOf o Is ComboBox Then Return If(CType(o, ComboBox).Selected Is Nothing, "", CType(o, ComboBox).Selected.Value)
        Return CType(o, EditText).Value
    End Function
    Private Shared Function G(f As Form, item As String) As Grid
        Return f.Items.Item(item).Specific
    End Function
    ' The grid's column col, row by row (group rows left out).
    Private Shared Function Col(f As Form, item As String, c As String) As String
        Dim gr = G(f, item)
        ' Group header rows map to a negative data-table index and are filtered out; the values
        ' are then read from the data table, not from the displayed cells.
        Return String.Join(",", Enumerable.Range(0, gr.Rows.Count).Select(Function(r) gr.GetDataTableRowIndex(r)).Where(Function(r) r >= 0).Select(Function(r) Conv.ToText(gr.DataTable.GetValue(c, r))))
    End Function
    ' The grid row showing row dt of its data table.
    Private Shared Function Ligne(f As Form, item As String, dt As Integer) As Integer
        ' First throws when no displayed row maps to data row dt, for example when that row is
        ' filtered out.
        Return Enumerable.Range(0, G(f, item).Rows.Count).First(Function(i) G(f, item).GetDataTableRowIndex(i) = dt)
    End Function

    <Fact>
    Public Sub Open_FindModeWithListsAndTableMenus()
        Dim f = Ouvrir()
        Assert.Equal(BoFormMode.fm_FIND_MODE, f.Mode)
        Assert.True(f.UniqueID.StartsWith("IXVINOR_Dos"))
        ' The types come out as FOR then REG, although the fixture inserts REG first.
        Assert.Equal("FOR,REG", String.Join(",", CType(f.Items.Item("cTypeDoss").Specific, ComboBox).ValidValues.L.Select(Function(v) v.Value)))
        Assert.Equal(2, CType(f.Items.Item("cStatDos").Specific, ComboBox).ValidValues.L.Where(Function(v) v.Value = "O" OrElse v.Value = "C").Count)
        ' Characters 0 to 10 of the unique ID are "IXVINOR_Dos"; the remainder names this form's
        ' table menu.
        Assert.True(f.Menu.Exists("IXVINOR_TB-" & f.UniqueID.Substring(11) & "-T1"))
        ' Chantier has display type ZU and lands on pane 8; Visite has type GEN and stays on pane
        ' 1.
        Assert.Equal(8, f.Items.Item("EDITChanti").FromPane)
        Assert.Equal(1, f.Items.Item("EDITVisite").FromPane)
    End Sub
    <Fact>
    Public Sub Create_CodeFromTheCounter_MandatoryFields_DefaultFees_ManualCode()
        Dim f = Ouvrir()
        ' This menu puts the screen in add mode, as the next assertion checks.
        Menu(f, "1282")
        Assert.Equal(BoFormMode.fm_ADD_MODE, f.Mode)
        ' Picking department 1 builds the code from that department's counter: the fixture's 24007
        ' gives ING24007.
        Saisir(f, "cService", "1")
        Assert.Equal("ING24007", T(f, "tNewDos"))
        ' Saving before the type is set stops with a message naming the missing field.
        Click(f, "1")
        Assert.Contains("MESSAGE: Veuillez renseigner une information dans le champ Type Dossier", _out.ToString)
        ' Choosing the customer fills its name, default address and contact list, which the next
        ' assertion reads back together.
        Host.Choose(f.Items.Item("tCodeCli"), {"C0001"}, -1, "")
        Assert.Equal("Boulangerie Durand|Boutique|1,2", T(f, "tLibCli") & "|" & T(f, "cAdresDos") & "|" & String.Join(",", CType(f.Items.Item("cContact").Specific, ComboBox).ValidValues.L.Select(Function(v) v.Value)))
        For Each kv In {({"tLibDos", "Vitrine d'angle"}), ({"cTypeDoss", "REG"}), ({"cStatDos", "O"}), ({"cOwner", "1"}), ({"cComercial", "1"}), ({"cContact", "2"})}
            Saisir(f, kv(0), kv(1))
        Next
        Click(f, "1")
        Assert.Equal(BoFormMode.fm_OK_MODE, f.Mode)
        Assert.Equal("Vitrine d'angle|C0001|2|O|Boutique|REG", Q("SELECT CONCAT_WS('|', U_Libelle, U_CardCode, U_ContactCode, U_Status, U_CodeAdresse, U_TypeDossier) FROM ""@IXVINOR_DOSSIER"" WHERE Code = 'ING24007'"))
        ' The save moves the counter from 24007 to 24008 and adds the one default fee type, DEP at
        ' its base price 35; adding 0e0 turns the decimal into a double, so it prints as 35.
        Assert.Equal("24008|DEP:35", Q("SELECT U_IXVINOR_Next FROM OUDP WHERE Code = '1'") & "|" & Q("SELECT GROUP_CONCAT(CONCAT(U_Type, ':', U_Prix + 0e0)) FROM ""@IXVINOR_FRAIS"" WHERE U_Dossier = 'ING24007'"))
        ' The label holds an apostrophe, so the find by code checks that the text was stored and
        ' read back unchanged.
        Menu(f, "1281") : Saisir(f, "tCodeDos", "ING24007") : Click(f, "1") ' found again, the quote as typed
        Assert.Equal("Vitrine d'angle", T(f, "tLibDos"))
        ' A code typed by hand leaves the counter as it is.
        Dim suivant = Q("SELECT U_IXVINOR_Next FROM OUDP WHERE Code = '2'")
        Menu(f, "1282")
        ' With the manual flag set, the typed code SPE-1 is used and the counter is never read or
        ' moved.
        Saisir(f, "cManDoss", "Y") : Saisir(f, "tNewDos", "SPE-1")
        Host.Choose(f.Items.Item("tCodeCli"), {"L0001"}, -1, "")
        For Each kv In {({"tLibDos", "Audit"}), ({"cTypeDoss", "FOR"}), ({"cStatDos", "W"}), ({"cService", "2"}), ({"cOwner", "2"}), ({"cComercial", "1"})}
            Saisir(f, kv(0), kv(1))
        Next
        Click(f, "1")
        Assert.Equal("L0001|" & suivant, Q("SELECT U_CardCode FROM ""@IXVINOR_DOSSIER"" WHERE Code = 'SPE-1'") & "|" & Q("SELECT U_IXVINOR_Next FROM OUDP WHERE Code = '2'"))
    End Sub

    <Fact>
    Public Sub Find_ByCodeAndThroughThePickerList()
        Dossier("F-1") : Dossier("F-2", 2, "W", "C0002")
        Dim f = Ouvrir()
        Saisir(f, "tCodeDos", "F-1") : Click(f, "1")
        Assert.Equal("F-1|Lib F-1|Boulangerie Durand", T(f, "tCodeDos") & "|" & T(f, "tLibDos") & "|" & T(f, "tLibCli"))
        Menu(f, "1281")
        ' A code with no match leaves the screen in find mode.
        Saisir(f, "tCodeDos", "NOPE") : Click(f, "1")
        Assert.Equal(BoFormMode.fm_FIND_MODE, f.Mode)
        Host.Picker(f.Items.Item("tCodeDos"))
        Dim s = Derniere("IXVINOR_Select")
        ' The row index comes from Col, which skips group rows, so it matches the grid row only
        ' while the list shows no group rows.
        Dim i = Col(s, "ZeGrid", "Code").Split(","c).ToList.IndexOf("F-2")
        ' The OK button loads the chosen case into the screen that opened the list.
        Click(s, "ZeGrid", i, "Code") : Click(s, "bOK")
        Assert.Equal("F-2|C0002|W", T(f, "tCodeDos") & "|" & T(f, "tCodeCli") & "|" & T(f, "cStatDos"))
        ' The list's second button opens the choice in a window of its own.
        Menu(f, "1281")
        Host.Picker(f.Items.Item("tCodeDos"))
        s = Derniere("IXVINOR_Select")
        ' The second button starts a new screen on its own thread; Attendre waits for it before
        ' Derniere looks it up.
        Click(s, "ZeGrid", Col(s, "ZeGrid", "Code").Split(","c).ToList.IndexOf("F-1"), "Code") : Click(s, "bCont")
        Attendre()
        Assert.NotSame(f, Derniere("IXVINOR_Dossier"))
        Assert.Equal("F-1", T(Derniere("IXVINOR_Dossier"), "tCodeDos"))
    End Sub

    <Fact>
    Public Sub Browse_CasesOfTheUsersDepartment_UnsavedChangesPrompt()
        Dossier("N-1", 3) : Dossier("N-2", 1) : Dossier("N-3", 3)
        ' With the flag at 'N' the browse menus only step through the cases of the user's
        ' department.
        Scalar("UPDATE OUSR SET U_IXVINOR_AllDossier = 'N'") ' manager is in department 3
        Dim f = Ouvrir()
        ' From find mode this menu lands on N-1, and the next one goes to N-3, passing over N-2.
        Menu(f, "1290")
        Assert.Equal("N-1", T(f, "tCodeDos"))
        Menu(f, "1288")
        Assert.Equal("N-3", T(f, "tCodeDos"))
        ' The limit is lifted again before going back, so the step back can reach N-2.
        Scalar("UPDATE OUSR SET U_IXVINOR_AllDossier = 'Y'")
        Saisir(f, "tLibDos", "Modifié")
        ' The queued answer 2 replies to the unsaved-changes prompt: the move is dropped and the
        ' edit stays on screen.
        Host.Answers.Enqueue(2) ' "Non": stays on the case
        Menu(f, "1289")
        Assert.Equal("N-3|Modifié", T(f, "tCodeDos") & "|" & T(f, "tLibDos"))
        ' No answer is queued this time; the screen leaves the edited case and shows N-2 with its
        ' stored label.
        Menu(f, "1289")
        Assert.Equal("N-2|Lib N-2", T(f, "tCodeDos") & "|" & T(f, "tLibDos"))
    End Sub

    <Fact>
    Public Sub Status_RulesOpenQuotationAndEndDate()
        Dossier("S-1") : Dossier("S-2", 1, "W")
        Dim f = Ouvrir("S-1")
        ' Going from O to W is refused: both the combo and the stored row still read O.
        Saisir(f, "cStatDos", "W")
        Assert.Equal("O|O", T(f, "cStatDos") & "|" & Q("SELECT U_Status FROM ""@IXVINOR_DOSSIER"" WHERE Code = 'S-1'"))
        ' Closing writes C at once, with today as the end date.
        Saisir(f, "cStatDos", "C")
        Assert.Equal("C|" & Today.ToString("yyyy-MM-dd"), Q("SELECT CONCAT(U_Status, '|', DATE(U_DateFin)) FROM ""@IXVINOR_DOSSIER"" WHERE Code = 'S-1'"))
        f = Ouvrir("S-2")
        ' The fixture tied open quotation 1 to S-2, so reopening is refused and the message names
        ' that quotation.
        Saisir(f, "cStatDos", "O") ' quotation 1 of the case is still open
        Assert.Contains("l'assistant de validation de commande sur le devis n°1", _out.ToString)
        Assert.Equal("W|W", T(f, "cStatDos") & "|" & Q("SELECT U_Status FROM ""@IXVINOR_DOSSIER"" WHERE Code = 'S-2'"))
        Saisir(f, "cStatDos", "A") ' confirmed
        Assert.Equal("A", Q("SELECT U_Status FROM ""@IXVINOR_DOSSIER"" WHERE Code = 'S-2'"))
        ' A case with an invoice: the cancel is refused and the case stays open, with no end date.
        Dossier("S-4")
        Dim inv As SAPbobsCOM.Documents = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInvoices)
        inv.CardCode = "C0001" : inv.DocDate = Today : inv.Lines.ItemCode = "S0001" : inv.Lines.Quantity = 1
        inv.Lines.UserFields.Fields.Item("U_IXVINOR_Dossier").Value = "S-4"
        Assert.Equal(0, inv.Add())
        f = Ouvrir("S-4")
        Saisir(f, "cStatDos", "A") ' confirmed
        Assert.Contains("Impossible d'annuler ce dossier", _out.ToString)
        ' COALESCE shows an empty end date as "", so "O|" means the case is still open and has no
        ' end date.
        Assert.Equal("O|", Q("SELECT CONCAT(U_Status, '|', COALESCE(U_DateFin, '')) FROM ""@IXVINOR_DOSSIER"" WHERE Code = 'S-4'"))
        ' A user who may update cases but not close them; without the case right, view mode.
        Dossier("S-3")
        ' REPLACE INTO keeps the row unique whether or not an earlier run left one.
        Scalar("REPLACE INTO USR3 (UserLink, PermId, Permission) VALUES (2, 'IXVINOR_Dossier', 'F')")
        ' Logging in as a second user; the next test's constructor logs back in with Connect().
        Connect("jdupont")
        f = Ouvrir("S-3")
        Saisir(f, "cStatDos", "C")
        Assert.Equal("O|O", T(f, "cStatDos") & "|" & Q("SELECT U_Status FROM ""@IXVINOR_DOSSIER"" WHERE Code = 'S-3'"))
        Assert.Contains("autorisation de cloturer", _out.ToString)
        ' With the case right taken away, the screen opens in view mode.
        Scalar("UPDATE USR3 SET Permission = 'N' WHERE UserLink = 2 AND PermId = 'IXVINOR_Dossier'")
        Assert.Equal(BoFormMode.fm_VIEW_MODE, Ouvrir("S-3").Mode)
    End Sub

    <Fact>
    Public Sub UserFields_LaidOutSavedAndReloaded()
        Dossier("Z-1")
        Dim f = Ouvrir("Z-1")
        ' The user fields sit on pane 8, so that tab is opened before typing.
        Click(f, "Fold8")
        Saisir(f, "EDITChanti", "Rue Neuve") : Saisir(f, "EDITVisite", "20/12/2026")
        Click(f, "1")
        Assert.Equal("Rue Neuve|2026-12-20", Q("SELECT CONCAT(U_Chantier, '|', DATE(U_Visite)) FROM ""@IXVINOR_DOSSIER"" WHERE Code = 'Z-1'"))
        f = Ouvrir("Z-1")
        Assert.Equal("Rue Neuve|20/12/2026", T(f, "EDITChanti") & "|" & CType(f.Items.Item("EDITVisite").Specific, EditText).String)
    End Sub

    <Fact>
    Public Sub ExtraTable_FromTheFormMenu_AddAndRemoveRows()
        Dossier("X-1")
        Dim f = Ouvrir("X-1")
        ' Rebuilds the menu ID as the open test does: the form's suffix plus the PARAMTAB code T1.
        Menu(f, "IXVINOR_TB-" & f.UniqueID.Substring(11) & "-T1")
        ' The form type is the fixed prefix followed by the table name from PARAMTAB.
        Dim t = Derniere("IXVINOR_TabIXVINOR_INTERV")
        Click(t, "bAdd")
        ' Rows 0 and 1 must both exist after bAdd, or TypeCell has no row to type into.
        Host.TypeCell(t.Items.Item("ZeGrid"), "U_Nom", 0, "Paul") : Host.TypeCell(t.Items.Item("ZeGrid"), "U_Nom", 1, "Jacques")
        Click(t, "1")
        Assert.Equal("Jacques,Paul", Q("SELECT GROUP_CONCAT(U_Nom ORDER BY U_Nom) FROM ""@IXVINOR_INTERV"" WHERE U_IXVINOR_Dossier = 'X-1'"))
        ' Selecting row 0 and removing it leaves one row; the save writes that removal to the
        ' table.
        Click(t, "ZeGrid", 0, "U_Nom") : Click(t, "bRemove") : Click(t, "1")
        Assert.Equal("Jacques", Q("SELECT GROUP_CONCAT(U_Nom) FROM ""@IXVINOR_INTERV"" WHERE U_IXVINOR_Dossier = 'X-1'"))
    End Sub

    <Fact>
    Public Sub FromOrder_CreateStampsTheOrder_GoToOpensIt_SalesCheck()
        Dim o = HostForms.Open("139", "1")
        ' The type is typed into the order's user-field side form, whose ID the host form gives in
        ' UDFFormUID.
        Saisir(SBOTools.SBOapp.Forms.Item(o.UDFFormUID), "U_IXVINOR_TypeDossier", "REG")
        Host.RightClick(o, "", -1, "")
        ' The create-case menu ID joins the order form's unique ID with the document key 1.
        Host.ClickMenu("IXVINOR_CREADOS-" & o.UniqueID & "-1")
        Attendre()
        Dim f = Derniere("IXVINOR_Dossier")
        Assert.Equal(BoFormMode.fm_ADD_MODE, f.Mode)
        ' The new case takes its customer, contact, status, sales employee and type from the
        ' order.
        Assert.Equal("C0001|1|O|1|REG", String.Join("|", {"tCodeCli", "cContact", "cStatDos", "cComercial", "cTypeDoss"}.Select(Function(i) T(f, i))))
        Saisir(f, "cService", "2") : Saisir(f, "cOwner", "1") : Saisir(f, "tLibDos", "Commande Durand")
        Click(f, "1")
        Dim code = T(f, "tCodeDos")
        ' With department 2 the code starts with MAI, where department 1 gave ING.
        Assert.StartsWith("MAI", code)
        ' The DISTINCT list over all lines of order 1 must be the one code alone, so no line is
        ' left unstamped.
        Assert.Equal(code & "|" & code, Q("SELECT CONCAT(U_IXVINOR_Dossier, '|', (SELECT GROUP_CONCAT(DISTINCT U_IXVINOR_Dossier) FROM RDR1 WHERE DocEntry = 1)) FROM ORDR WHERE DocEntry = 1"))
        o = HostForms.Open("139", "1")
        Host.RightClick(o, "", -1, "")
        ' The go-to menu ID ends with the case code itself.
        Host.ClickMenu("IXVINOR_GDOS-" & o.UniqueID & "-" & code)
        Attendre()
        Assert.Equal(code, T(Derniere("IXVINOR_Dossier"), "tCodeDos"))
        ' A sales document naming an unknown case is not saved.
        Saisir(o, "16", "Urgent") : Saisir(SBOTools.SBOapp.Forms.Item(o.UDFFormUID), "U_IXVINOR_Dossier", "NOPE")
        Click(o, "1")
        Assert.Contains("MESSAGE: Le dossier NOPE n'existe pas.", _out.ToString)
        ' The refused save leaves the order still pointing at the case created above.
        Assert.Equal(code, Q("SELECT U_IXVINOR_Dossier FROM ORDR WHERE DocEntry = 1"))
    End Sub
    <Fact>
    Public Sub Tasks_PickerGroupsSubTasksEditsDeleteNewTaskLateView()
        Dossier("T-1")
        Dim f = Ouvrir("T-1")
        Click(f, "Fold2")
        ' With 'N' the grid lists task groups, so the picker offers only the tasks with no parent:
        ' ETU and TRA.
        Saisir(f, "cSousTache", "N") ' the groups
        Click(f, "bAddTache")
        Dim s = Derniere("IXVINOR_SelTache")
        Assert.Equal("ETU,TRA", Col(s, "ZeGrid", "Code"))
        ' Picking ETU also adds its sub-tasks ETU1 and ETU2, so three rows are stored while the
        ' groups view shows one.
        Click(s, "ZeGrid", 0, "Code") : Click(s, "bSelect") ' with its sub-tasks (Oui)
        Assert.Equal("ETU", Col(f, "ZeGridSui", "Groupe de taches"))
        Assert.Equal("ETU,ETU1,ETU2", Q("SELECT GROUP_CONCAT(U_Tache ORDER BY U_Tache) FROM ""@IXVINOR_SUIVITACHE"" WHERE U_Dossier = 'T-1'"))
        Saisir(f, "cSousTache", "Y")
        Assert.Equal("ETU1,ETU2", Col(f, "ZeGridSui", "CodeTache"))
        ' The search ignores case and selects data row 1, which holds ETU2.
        Saisir(f, "tRechTache", "etu2")
        Assert.Equal(1, G(f, "ZeGridSui").GetDataTableRowIndex(G(f, "ZeGridSui").Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))
        ' Data row 1 is mapped to its grid row, because group rows shift the displayed positions.
        Dim r = Ligne(f, "ZeGridSui", 1)
        ' Choosing a partner in the cell fills the partner name in the same data row.
        Host.Choose(f.Items.Item("ZeGridSui"), {"C0002"}, r, "Partenaire")
        ' TE has U_UpdateDate 'Y' in the fixture, so setting it writes today as the task's end
        ' date on save.
        Host.TypeCell(f.Items.Item("ZeGridSui"), "Statut", r, "TE") ' a status that ends the task dates it
        Assert.Equal("Garage Moreau", Conv.ToText(G(f, "ZeGridSui").DataTable.GetValue("Nom Partenaire", 1)))
        Click(f, "1")
        ' The short description comes from the task's own description, Plans.
        Assert.Equal("Plans|C0002|TE|" & Today.ToString("yyyy-MM-dd"), Q("SELECT CONCAT_WS('|', U_ShortDesc, U_CardCode, U_Status, DATE(U_FinDate)) FROM ""@IXVINOR_SUIVITACHE"" WHERE U_Dossier = 'T-1' AND U_Tache = 'ETU2'"))
        ' Row r - 1 must show ETU1 for the check below to hold: after the delete, only ETU and
        ' ETU2 are left.
        Click(f, "ZeGridSui", r - 1, "Tache") : Menu(f, "1293")
        Assert.Equal("ETU,ETU2", Q("SELECT GROUP_CONCAT(U_Tache ORDER BY U_Tache) FROM ""@IXVINOR_SUIVITACHE"" WHERE U_Dossier = 'T-1'"))
        ' A new task of the group, planned long ago: the late view shows it.
        Click(f, "bCreaTache")
        Dim c = Derniere("IXVINOR_CTD")
        ' The save is refused while no parent task is set, so the form stays open.
        Saisir(c, "tLibTache", "Métré") : Click(c, "1") ' no parent task yet: the form stays open
        Assert.False(c.Closed)
        ' AF has U_Retard 'Y' in the fixture, and the planned end date is long past, so this task
        ' should show in the late view.
        For Each kv In {({"cTacheSup", "ETU"}), ({"tIdTache", "ETU9"}), ({"tLibTache", "Métré"}), ({"cbStatus", "AF"}), ({"tDateDeb", "06/01/2020"}), ({"tDateFinPr", "10/01/2020"})}
            Saisir(c, kv(0), kv(1))
        Next
        Click(c, "1")
        Assert.Equal("ETU|AF", Q("SELECT CONCAT(T.U_TacheSup, '|', S.U_Status) FROM ""@IXVINOR_TACHE"" T JOIN ""@IXVINOR_SUIVITACHE"" S ON S.U_Tache = T.Code WHERE T.Code = 'ETU9' AND S.U_Dossier = 'T-1'"))
        ' The late view filters the grid down to ETU9 alone.
        Saisir(f, "cRetard", "Y")
        Assert.Equal("ETU9", Col(f, "ZeGridSui", "CodeTache"))
        ' Deleting a group deletes its sub-tasks (confirmed).
        Saisir(f, "cRetard", "N") : Saisir(f, "cSousTache", "N")
        ' Data row 0 holds the ETU group; deleting it removes the group and every sub-task under
        ' it, leaving 0 rows.
        Click(f, "ZeGridSui", Ligne(f, "ZeGridSui", 0), "Groupe de taches") : Menu(f, "1293")
        Assert.Equal("0", Q("SELECT COUNT(*) FROM ""@IXVINOR_SUIVITACHE"" WHERE U_Dossier = 'T-1'"))
    End Sub

    <Fact>
    Public Sub Documents_FiltersDetailAndLink()
        Dim f = Ouvrir("D-1")
        Click(f, "Fold3")
        ' A new profile starts with every filter unticked, so the grid stays empty until all three
        ' are ticked.
        For Each c In {"chDocVtes", "cOpenDoc", "cClosedDoc"} : Saisir(f, c, "Y") : Next ' a new profile starts with no filter ticked
        Assert.Equal("2|200", Col(f, "ZeGridDoc", "N° Document") & "|" & Col(f, "ZeGridDoc", "Total"))
        ' The detail view lists lines instead of documents; it shows the copied line, item A0001
        ' with quantity 2.
        Saisir(f, "cDetailDoc", "Y")
        Assert.Equal("A0001|2", Col(f, "ZeGridDoc", "Article") & "|" & Col(f, "ZeGridDoc", "Quantité"))
        ' Filtering on type 23 hides the order, since no quotation is tied to D-1.
        Saisir(f, "cTypeDoc", "23")
        Assert.Equal(0, G(f, "ZeGridDoc").Rows.Count)
        ' The end-date filter applies only on bActualise; the order falls after that date, so
        ' nothing is listed.
        Saisir(f, "cTypeDoc", "17") : Saisir(f, "tFinDoc", "01/01/2020") : Click(f, "bActualise")
        Assert.Equal(0, G(f, "ZeGridDoc").Rows.Count)
        Saisir(f, "tFinDoc", "") : Click(f, "bActualise")
        ' The link opens the order; its field 8 shows 2, the number given to the copy.
        Host.Link(f.Items.Item("ZeGridDoc"), 0, ">")
        Assert.Equal("2", CType(Derniere("139").Items.Item("8").Specific, EditText).Value)
    End Sub

    <Fact>
    Public Sub Activity_FromTheCase_ThenTheTimesTab()
        Dossier("A-1")
        Dim f = Ouvrir("A-1")
        Click(f, "bActCli")
        Dim k = Q("SELECT MAX(ClgCode) FROM OCLG")
        ' The new activity's form shows the highest activity code, the one just created.
        Assert.Equal(k, CType(Derniere("651").Items.Item("5").Specific, EditText).Value)
        ' The rate of 60 comes from employee 1's U_IXVINOR_Taux, set in the fixture; the other
        ' values are the case customer's and the defaults of the create.
        Assert.Equal("C0001|N|40 cours Gambetta|Lyon|60|900", Q("SELECT CONCAT_WS('|', CardCode, Personal, Street, City, U_IXVINOR_Taux + 0e0, BeginTime) FROM OCLG WHERE ClgCode = " & k))
        Click(f, "bNewAct")
        ' The second button creates the next code, k + 1, with Personal 'Y' and no customer.
        Assert.Equal("Y|", Q("SELECT CONCAT(Personal, '|', COALESCE(CardCode, '')) FROM OCLG WHERE ClgCode = " & k & " + 1"))
        Click(f, "Fold4")
        ' The grouping combos are cleared first, because the last choice is kept in the local
        ' settings and would carry over from an earlier run.
        For i = 1 To 3 : Saisir(f, "cTmpG" & i, "") : Next ' the last grouping chosen is kept in the local settings
        Assert.Equal(2, Col(f, "ZeGridTemp", "Activité").Split(","c).Length)
        Click(f, "ZeGridTemp", -1, "Partenaire") ' sorted on the clicked column
        ' The activity with no customer is listed as "Non définis" and sorts after C0001.
        Assert.Equal("C0001,Non définis", Col(f, "ZeGridTemp", "Partenaire"))
        Saisir(f, "cTmpG1", "Salarie")
        ' Grouping by employee puts that grouping's column first in the data table.
        Assert.Equal("Salarié", G(f, "ZeGridTemp").DataTable.Columns.Item(0).Name)
    End Sub

    <Fact>
    Public Sub Fees_TypeGivesThePrice_AddDeleteSave()
        Dossier("R-1")
        Dim f = Ouvrir("R-1")
        Click(f, "Fold5")
        Dim gi = f.Items.Item("ZeGridFrai")
        Host.TypeCell(gi, "Type", 0, "REP") : Host.TypeCell(gi, "Descriptif", 0, "Repas")
        Menu(f, "1292")
        Host.TypeCell(gi, "Type", 1, "DEP") : Host.TypeCell(gi, "Descriptif", 1, "Trajet")
        Assert.Equal("18,35", Col(f, "ZeGridFrai", "Prix"))
        ' The row added here is left empty and is dropped on save.
        Menu(f, "1292") ' an empty row is not kept
        Click(f, "1")
        Assert.Equal("DEP:35,REP:18", Q("SELECT GROUP_CONCAT(CONCAT(U_Type, ':', U_Prix + 0e0) ORDER BY U_Type) FROM ""@IXVINOR_FRAIS"" WHERE U_Dossier = 'R-1'"))
        ' Row 0 holds REP, as the DEP row left after the delete shows.
        Click(f, "ZeGridFrai", 0, "Type") : Menu(f, "1293") : Click(f, "1")
        ' A save from another tab keeps the fees.
        Click(f, "Fold1") : Saisir(f, "tLibDos", "Autre") : Click(f, "1")
        Assert.Equal("DEP", Q("SELECT GROUP_CONCAT(U_Type) FROM ""@IXVINOR_FRAIS"" WHERE U_Dossier = 'R-1'"))
    End Sub

    <Fact>
    Public Sub Attachments_SelectDeleteRowAndFile_NotInViewMode()
        Dossier("P-1")
        Dim dir = SBOTools.SBOcomp.AttachMentPath
        IO.Directory.CreateDirectory(dir)
        Dim fic = IO.Path.Combine(dir, "P-1_note.txt")
        IO.File.WriteAllText(fic, "note")
        Scalar("INSERT INTO ""@IXVINOR_DOSSIER_PJ"" (Code, Name, U_Dossier, U_FileName, U_FileExt, U_FileAccess) VALUES ('901', '901', 'P-1', 'note.txt', 'txt', '" & fic & "')")
        Dim f = Ouvrir("P-1")
        Click(f, "Fold6")
        Assert.Equal("note.txt", Col(f, "ZeGridPJ", "Nom Fichier"))
        ' In view mode, selecting a row leaves the delete button disabled.
        f.Mode = BoFormMode.fm_VIEW_MODE
        Click(f, "ZeGridPJ", 0, "Nom Fichier")
        Assert.False(f.Items.Item("bDeletePJ").Enabled)
        f.Mode = BoFormMode.fm_OK_MODE
        Click(f, "ZeGridPJ", 0, "Nom Fichier")
        Assert.True(f.Items.Item("bDeletePJ").Enabled)
        ' The delete removes both the table row and the file on disk.
        Click(f, "bDeletePJ")
        Assert.Equal("0|False", Q("SELECT COUNT(*) FROM ""@IXVINOR_DOSSIER_PJ"" WHERE U_Dossier = 'P-1'") & "|" & IO.File.Exists(fic))
    End Sub

    <Fact>
    Public Sub Summary_FiguresAndDocumentLists()
        Dim f = Ouvrir("D-1")
        Click(f, "Fold7") : Click(f, "bCalSynt")
        ' StartsWith accepts the figure 200 whatever decimal formatting follows it.
        Assert.StartsWith("200", T(f, "tCommande"))
        Assert.StartsWith("200", T(f, "tResult"))
        ' The orders link opens a selection list holding order 2, and its row link opens the order
        ' itself.
        Click(f, "LnkCdes")
        Dim s = Derniere("IXVINOR_Slctio")
        Assert.Equal("2", Col(s, "ZeGrid", "N° Document"))
        Host.Link(s.Items.Item("ZeGrid"), 0, ">")
        Assert.Equal("2", CType(Derniere("139").Items.Item("8").Specific, EditText).Value)
        ' With no invoice the link opens no list, so the most recent list is still the orders
        ' list.
        Click(f, "LnkFacture") ' no invoice: no list
        Assert.Same(s, Derniere("IXVINOR_Slctio"))
    End Sub

    <Fact>
    Public Sub Margins_BaseDocumentsActivityOptionsGroupingsAndDetail()
        ' Case M-1: order 31 (A0001 900, S0001 130), order 32 (A0002 189), quotation 31 (A0002 378); the items A0001 and A0002 come from F0001.
        ' Activity 911 open, 3 h billable at 100 on order 31's first line; 912 closed, 2 h not billable, on no line; 60 an hour.
        Dossier("M-1", card:="C0002")
        For Each d In {({"ORDR", "RDR1", "31", "0", "A0001", "1", "900"}), ({"ORDR", "RDR1", "31", "1", "S0001", "2", "130"}), ({"ORDR", "RDR1", "32", "0", "A0002", "1", "189"}), ({"OQUT", "QUT1", "31", "0", "A0002", "2", "378"})}
            ' INSERT IGNORE writes each document header once, although order 31 appears twice in
            ' the list.
            Scalar("INSERT IGNORE INTO " & d(0) & " (DocEntry, DocNum, DocStatus, CardCode, U_IXVINOR_Dossier) VALUES (" & d(2) & ", " & d(2) & ", 'O', 'C0002', 'M-1'); " &
                   "INSERT INTO " & d(1) & " (DocEntry, LineNum, ItemCode, Quantity, LineTotal, U_IXVINOR_Dossier) VALUES (" & d(2) & ", " & d(3) & ", '" & d(4) & "', " & d(5) & ", " & d(6) & ", 'M-1')")
        Next
        Scalar("INSERT INTO OCLG (ClgCode, CardCode, Action, Closed, U_IXVINOR_Dossier, U_IXVINOR_Effectif, U_IXVINOR_Taux, U_IXVINOR_FactuHT, U_IXVINOR_Facturabl, U_IXVINOR_LinkedObj, U_IXVINOR_LinkedOrder, U_IXVINOR_LinkOrdrL) VALUES " &
               "(911, 'C0002', 'M', 'N', 'M-1', 3, 60, 100, 'Y', '17', '31', 0), (912, 'C0002', 'M', 'Y', 'M-1', 2, 60, 100, 'N', '-', NULL, NULL)")
        Dim f = Ouvrir("M-1")
        ' Both open and closed activities are counted until the summary tab's filter is changed
        ' further down.
        Click(f, "Fold7") : Saisir(f, "cActEnCour", "Y") : Saisir(f, "cActClot", "Y")
        Click(f, "Fold9")
        Saisir(f, "cTyMargDoc", "17") : Saisir(f, "cRegMethod", "Aucun")
        ' The chosen document is stored as the case's margin settings: type 17, entry 31.
        Click(f, "bDocMgEnt") : Host.Choose(f.Items.Item("bDocMgEnt"), {"31"}, -1, "")
        Assert.Equal("17|31", Q("SELECT CONCAT(U_DocType, '|', U_DocEntry) FROM ""@IXVINOR_MARGES_PARAMS"" WHERE U_Dossier = 'M-1'"))
        Dim grille = Function(g As Form, item As String, cols As String()) String.Join("|", cols.Select(Function(c) Col(g, item, c)))
        ' Activity time is hours × the 60 rate: 3 × 60 + 2 × 60 = 300, shown on its own ZZ-ACT row
        ' next to the lines of order 31.
        Assert.Equal("A0001,S0001,ZZ-ACT|900,130,0|650,70,0|0,0,300", grille(f, "ZeGridMarg", {"Article", "CA théorique", "Base marge théorique", "Temps réalisé"}))
        Saisir(f, "cRegMethod", "GrpArt") : Click(f, "bActMarg")
        Assert.Equal("Groupe article", G(f, "ZeGridMarg").DataTable.Columns.Item(0).Name)
        Host.RightClick(f, "ZeGridMarg", 0, "Groupe article")
        ' The detail menu ID ends with a dash and the form suffix, and is offered on a right-click
        ' of the grid.
        Host.ClickMenu("IXVINOR_DetAct-" & f.UniqueID.Substring(11) & "-")
        Dim s = Derniere("IXVINOR_Slctio")
        Assert.Equal("Détails de la marge des temps pour le dossier", s.Title)
        ' Billable activity 911 adds 3 × 100 = 300 of revenue and 3 × 60 = 180 of cost to group
        ' 100, A0001's group. Activity 912, which is not billable, only adds its cost, 2 × 60 =
        ' 120, on ZZ-ACT.
        Assert.Equal("100,ZZ-ACT|900,0|650,0|300,0|180,120", grille(s, "ZeGrid", {"Groupe article", "CA théorique", "Base marge théorique", "CA réalisé", "Achat réalisé"}))
        ' Grouping by supplier shows the supplier code with its name; S0001, which has no
        ' supplier, falls under ZZ-#N/A.
        Saisir(f, "cRegMethod", "Four") ' the supplier's code, under its name; S0001 has no supplier
        Dim cb As ComboBoxColumn = G(f, "ZeGridMarg").Columns.Item("Fournisseur")
        Assert.Equal("F0001,ZZ-#N/A,ZZ-ACT|Fournitures Lambert,Non définis,Activités", Col(f, "ZeGridMarg", "Fournisseur") & "|" & String.Join(",", Enumerable.Range(0, 3).Select(Function(r) cb.GetSelectedValue(r).Description)))
        ' The specific grouping: a field of the document lines, named in the general settings; the SQL procedures installed again.
        For Each lignes In {"RDR1", "WTR1", "IGN1", "IGE1"}
            Dim md As SAPbobsCOM.UserFieldsMD = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            md.TableName = lignes : md.Name = "RegrSpec" : md.Description = "Lot" : md.Size = 20 : md.EditSize = 20
            If md.Add() <> 0 Then Throw New Exception(SBOTools.SBOcomp.GetLastErrorDescription)
        Next
        ' Both lines of order 31 get different lots, and the quotation gets a third, so each
        ' regrouping yields its own rows.
        Scalar("UPDATE RDR1 SET U_RegrSpec = IF(LineNum = 0, 'LOT1', 'LOT2') WHERE DocEntry = 31; UPDATE QUT1 SET U_RegrSpec = 'LOT3' WHERE DocEntry = 31; INSERT INTO ""@IXVINOR_PARAMGENERAUX"" (Code, Name, U_SpecRegrActif, U_SpecRegrZU) VALUES ('1', '1', 'Y', 'REGRSPEC')")
        ' The queued answer 1 replies to the install prompt.
        Host.Answers.Enqueue(1)
        Beside(SqlScripts, Sub() Host.ClickMenu("IXVINOR_SD1-SQL-Install"))
        Saisir(f, "cRegMethod", "Spec")
        Assert.Equal("LOT1,LOT2,ZZ-ACT", Col(f, "ZeGridMarg", "Spécifique"))
        ' With closed activities left out, only activity 911 counts: 3 × 60 = 180.
        Click(f, "Fold7") : Saisir(f, "cActClot", "N") : Click(f, "Fold9") : Click(f, "bActMarg") ' only the open activity
        Assert.Equal("0,0,180", Col(f, "ZeGridMarg", "Temps réalisé"))
        ' Switching the base to quotation 31 gives its one line, lot LOT3 at 378, with a margin
        ' base of 240.
        Saisir(f, "cTyMargDoc", "23") : Click(f, "bDocMgEnt") : Host.Choose(f.Items.Item("bDocMgEnt"), {"31"}, -1, "")
        Assert.Equal("LOT3,ZZ-ACT|378,0|240,0", grille(f, "ZeGridMarg", {"Spécifique", "CA théorique", "Base marge théorique"}))
        ' The general settings row would turn on the specific grouping for every later test, so it
        ' is deleted.
        Scalar("DELETE FROM ""@IXVINOR_PARAMGENERAUX""") ' the other tests run without general settings
    End Sub
End Class
