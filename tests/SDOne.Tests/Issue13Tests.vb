' Issues 13/14: the case-file screen (frmDossier) from its menu, the record menus, its tabs and the document forms,
' driven through the client stand-in on an installed test company.
Imports System.Reflection
Imports System.Threading
Imports IXVINOR_SBOClass
Imports SAPbouiCOM
Imports Xunit

Public Class Issue13Fixture
    Public Sub New()
        Fresh("sdone_test_j13")
        Install()
        Issue13Tests.Use()
        For Each s In {"INSERT INTO ""@IXVINOR_DOSSIERSTYPE"" (Code, Name) VALUES ('REG', 'Régie'), ('FOR', 'Forfait')",
                       "INSERT INTO ""@IXVINOR_FRAISTYPE"" (Code, Name, U_Description, U_PrixBase, U_Default) VALUES ('DEP', 'DEP', 'Déplacement', 35, 'Y'), ('REP', 'REP', 'Repas', 18, 'N')",
                       "UPDATE OUDP SET U_IXVINOR_Cpt = 3, U_IXVINOR_Next = '24007' WHERE Code = '1'",
                       "UPDATE OHEM SET U_IXVINOR_Taux = 60 WHERE empID = 1",
                       "INSERT INTO ""@IXVINOR_PARAMTEMPS"" (Code, Name, U_TypeDossier, U_Trajet, U_Effectif, U_Pause) VALUES ('1', '1', 'REG', 'Y', 'Y', 'N')",
                       "INSERT INTO ""@IXVINOR_TACHE"" (Code, Name, U_Description, U_TacheSup) VALUES ('ETU', 'ETU', 'Etudes', NULL), ('ETU1', 'ETU1', 'Relevés', 'ETU'), ('ETU2', 'ETU2', 'Plans', 'ETU'), ('TRA', 'TRA', 'Travaux', NULL)",
                       "INSERT INTO ""@IXVINOR_TACHESTATUS"" (Code, Name, U_UpdateDate, U_Retard) VALUES ('AF', 'A faire', 'N', 'Y'), ('TE', 'Terminé', 'Y', 'N')",
                       "INSERT INTO ""@IXVINOR_PARAMTAB"" (Code, Name, U_Name, U_DisplayName, U_Visible) VALUES ('T1', 'T1', 'IXVINOR_INTERV', 'Intervenants', 'Y')",
                       "INSERT INTO ""@IXVINOR_DOSSIERZU"" (Code, Name, U_FieldID, U_Description, U_PosX, U_IsDisplayed, U_IsReadOnly, U_DisplayType) VALUES ('1', '1', 'Chantier', 'Chantier', 1, 'Y', 'N', 'ZU'), ('2', '2', 'Visite', 'Date visite', 2, 'Y', 'N', 'GEN')"}
            Scalar(s)
        Next
        Dim t As SAPbobsCOM.UserTablesMD = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
        t.TableName = "IXVINOR_INTERV" : t.TableDescription = "Intervenants"
        If t.Add() <> 0 Then Throw New Exception(SBOTools.SBOcomp.GetLastErrorDescription)
        For Each fd In {({"IXVINOR_DOSSIER", "Chantier", "A"}), ({"IXVINOR_DOSSIER", "Visite", "D"}), ({"IXVINOR_INTERV", "IXVINOR_Dossier", "A"}), ({"IXVINOR_INTERV", "Nom", "A"})}
            Dim md As SAPbobsCOM.UserFieldsMD = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            md.TableName = fd(0) : md.Name = fd(1) : md.Description = fd(1)
            If fd(2) = "D" Then md.Type = SAPbobsCOM.BoFieldTypes.db_Date Else md.Size = 30 : md.EditSize = 30
            If md.Add() <> 0 Then Throw New Exception(SBOTools.SBOcomp.GetLastErrorDescription)
        Next
        Run("InitMenu")
    End Sub

    ' The install as at a start (SDOne.exe beside the tests, where its files are), every message answered 1.
    Private Shared Sub Install()
        Dim psi As New ProcessStartInfo("mono", "SDOne.exe") With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory}
        psi.EnvironmentVariables("SDONE_DB") = SAPbobsCOM.StandInDb.ConnectionString
        psi.EnvironmentVariables("SDONE_CONSOLE") = "1" : psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(psi), k As New Timer(Sub() p.Kill(), Nothing, 300000, -1)
            Dim l As String = p.StandardOutput.ReadLine
            While l IsNot Nothing
                If l.StartsWith("MESSAGE:") Then p.StandardInput.WriteLine("1")
                If l.StartsWith("STATUS Success: SD-One initialis") Then p.StandardInput.WriteLine("quit")
                l = p.StandardOutput.ReadLine
            End While
            p.WaitForExit()
        End Using
    End Sub
End Class

Public Class Issue13Tests
    Implements IClassFixture(Of Issue13Fixture)
    Private Shared _cs As String
    Private Const Any As BindingFlags = BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public

    Public Shared Sub Use()
        If _cs Is Nothing Then _cs = SAPbobsCOM.StandInDb.ConnectionString
        SAPbobsCOM.StandInDb.ConnectionString = _cs
        Connect()
    End Sub

    Public Sub New(f As Issue13Fixture)
        Use()
        Scalar("UPDATE OUSR SET U_IXVINOR_AllDossier = 'Y'")
    End Sub

    ' A case file written straight into its table.
    Private Shared Sub Dossier(code As String, Optional service As Integer = 1, Optional status As String = "O", Optional card As String = "C0001")
        Scalar("INSERT INTO ""@IXVINOR_DOSSIER"" (Code, Name, U_Libelle, U_CardCode, U_TypeDossier, U_Status, U_Service, U_Commercial, U_Responsable, U_DateDebut) VALUES ('" &
               code & "', '" & code & "', 'Lib " & code & "', '" & card & "', 'REG', '" & status & "', " & service & ", 1, 1, '2026-01-05')")
    End Sub

    ' Opens the screen (from its menu, or on a case as a document's menu does); it loads on a thread of its own.
    Private Shared Function Ouvrir(Optional code As String = Nothing) As Form
        If code Is Nothing Then Host.ClickMenu("IXVINOR_SD-One_Dossiers") Else SD_One.frmDossier.Load(code)
        Attendre()
        Return Derniere("IXVINOR_Dossier")
    End Function
    Private Shared Sub Attendre()
        Dim t As Thread = GetType(SD_One.frmDossier).GetField("T", Any).GetValue(Nothing)
        If t IsNot Nothing Then t.Join()
    End Sub
    Private Shared Function Derniere(type As String) As Form
        Dim r As Form = Nothing
        For i As Integer = 0 To SBOTools.SBOapp.Forms.Count - 1
            If SBOTools.SBOapp.Forms.Item(i).TypeEx = type Then r = SBOTools.SBOapp.Forms.Item(i)
        Next
        Return r
    End Function
    Private Shared Sub Menu(f As Form, uid As String)
        Host.Focus(f) : Host.ClickMenu(uid)
    End Sub
    Private Shared Sub Saisir(f As Form, item As String, text As String)
        Host.TypeInto(f.Items.Item(item), text)
    End Sub
    Private Shared Sub Clic(f As Form, item As String, Optional row As Integer = -1, Optional col As String = "")
        Host.ClickItem(f.Items.Item(item), row, col)
    End Sub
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
        Return String.Join(",", Enumerable.Range(0, gr.Rows.Count).Select(Function(r) gr.GetDataTableRowIndex(r)).Where(Function(r) r >= 0).Select(Function(r) Conv.ToText(gr.DataTable.GetValue(c, r))))
    End Function
    Private Shared Function Q(sql As String) As String
        Return Convert.ToString(Scalar(sql))
    End Function

    <Fact>
    Public Sub Open_FindModeWithListsAndTableMenus()
        Dim sw As New IO.StringWriter : Console.SetOut(sw)
        Dim f As Form = Nothing
        Try : f = Ouvrir() : Catch ex As Exception : IO.File.WriteAllText("/tmp/j13out.txt", sw.ToString & ex.ToString) : End Try
        IO.File.WriteAllText("/tmp/j13out.txt", sw.ToString & SBOTools.SBOapp.Forms.Count)
        Assert.Equal(BoFormMode.fm_FIND_MODE, f.Mode)
        Assert.True(f.UniqueID.StartsWith("IXVINOR_Dos"))
        Assert.Equal("FOR,REG", String.Join(",", CType(f.Items.Item("cTypeDoss").Specific, ComboBox).ValidValues.L.Select(Function(v) v.Value)))
        Assert.Equal(2, CType(f.Items.Item("cStatDos").Specific, ComboBox).ValidValues.L.Where(Function(v) v.Value = "O" OrElse v.Value = "C").Count)
        Assert.True(f.Menu.Exists("IXVINOR_TB-" & f.UniqueID.Substring(11) & "-T1"))
        Assert.Equal(8, f.Items.Item("EDITChanti").FromPane)
        Assert.Equal(1, f.Items.Item("EDITVisite").FromPane)
    End Sub
End Class
