' The service billing assistant (menu IXVINOR_AssFacturation), the closing of billed activities when its draft
' is added as an invoice or delivery, and the purchase invoice assistant with scanned attachments (frmAssistantFactAchPJ).
Imports IXVINOR_SBOClass
Imports SAPbouiCOM
Imports Xunit

Public Class BillingTests
    ''' <summary>
    ''' Shared, so the company is built only by the first test's constructor. xUnit makes a new
    ''' instance for every test, and the later ones reuse the company through the connection string.
    ''' </summary>
    Private Shared _cs As String
    ''' <summary>
    ''' This folder is stored as U_RepScan below, and the purchase invoice test fills it.
    ''' </summary>
    Private Shared ReadOnly Scans As String = Path.Combine(Path.GetTempPath(), "sdone_j18_scans")
    Private ReadOnly _out As New IO.StringWriter

    Public Sub New()
        If _cs Is Nothing Then
            Fresh("sdone_test_j18")
            _cs = SAPbobsCOM.StandInDb.ConnectionString
            Start("quit")
        End If
        SAPbobsCOM.StandInDb.ConnectionString = _cs
        Connect()
        ' InitMenu runs only when the menu is missing, as an earlier test in this process may
        ' already have set it up.
        If Not SBOTools.SBOapp.Menus.Exists("IXVINOR_AssFacturation") Then Run("InitMenu")
        ' order 1 (C0001, lines 1 and 2 open) and template order 90000 (series MODELE, C0002) with four activities
        For Each s In {"DELETE FROM ODRF", "DELETE FROM DRF1", "DELETE FROM DRF10", "DELETE FROM OINV", "DELETE FROM INV1", "DELETE FROM INV10",
                       "DELETE FROM ODLN", "DELETE FROM DLN1", "DELETE FROM DLN10", "DELETE FROM ATC1", "DELETE FROM OCLG WHERE ClgCode > 1",
                       "DELETE FROM ORDR WHERE DocEntry = 2", "DELETE FROM RDR1 WHERE DocEntry = 2", "DELETE FROM ""@IXVINOR_DOSSIER""", "DELETE FROM ""@IXVINOR_PARAMGENERAUX""",
                       "UPDATE RDR1 SET OpenQty = Quantity, LineStatus = 'O', U_IXVINOR_Dossier = 'D1' WHERE DocEntry = 1", "UPDATE ORDR SET DocStatus = 'O' WHERE DocEntry = 1",
                       "INSERT INTO ""@IXVINOR_PARAMGENERAUX"" (Code, Name, U_RepScan, U_SerieModele) VALUES ('1', '1', '" & Scans & "', 'MODELE')",
                       "INSERT INTO ""@IXVINOR_DOSSIER"" (Code, Name, U_Libelle, U_CardCode) VALUES ('D1', 'D1', 'Pose caisse', 'C0001'), ('D2', 'D2', 'Maintenance', 'C0002')",
                       "INSERT INTO ORDR (DocEntry, DocNum, ObjType, DocStatus, Series, DocDate, DocDueDate, CardCode, CardName, CntctCode, NumAtCard, U_IXVINOR_Dossier) VALUES (2, 90000, '17', 'O', 9, '2026-01-01', '2026-12-31', 'C0002', 'Garage Moreau', 3, 'CONTRAT-12', 'D2')",
                       "INSERT INTO RDR1 (DocEntry, LineNum, VisOrder, ObjType, LineStatus, ItemCode, Dscription, Quantity, OpenQty, Price, LineTotal, VatGroup, U_IXVINOR_Dossier) VALUES (2, 0, 0, '17', 'O', 'S0001', 'Heure', 100, 100, 60, 6000, 'C1', 'D2')",
                       "INSERT INTO OCLG (ClgCode, CardCode, Recontact, BeginTime, ENDTime, AttendUser, Closed, Location, City, U_IXVINOR_Dossier, U_IXVINOR_LinkedObj, U_IXVINOR_LinkedOrder, U_IXVINOR_LinkOrdrL, U_IXVINOR_Effectif, U_IXVINOR_FactuHT, U_IXVINOR_Facturabl) VALUES " &
                       "(2, 'C0001', '2026-11-20', 900, 1130, 1, 'N', 1, NULL, 'D1', '17', '1', 1, 2.5, 65, 'Y'), (3, 'C0001', '2026-11-21', 1400, 1530, 2, 'N', -2, 'Lyon', 'D1', '17', '1', 1, 1.5, 65, 'Y'), " &
                       "(4, 'C0001', '2026-11-21', 1530, 1630, 2, 'N', 1, NULL, 'D1', '17', '1', 2, 1, 122, 'Y'), (5, 'C0002', '2026-12-02', 800, 1105, 1, 'N', 1, NULL, 'D2', '17', '90000', 0, 3, 60, 'Y')"}
            Scalar(s)
        Next
        ' Output is captured for each test for the message assertions.
        Console.SetOut(_out)
    End Sub


    Private Shared Function Billing(client As String, Optional doc As String = "Factures") As Form
        Host.ClickMenu("IXVINOR_AssFacturation")
        Dim f = Last("IXVINOR_AF")
        Host.TypeInto(f.Items.Item("cbClient"), client) : Host.TypeInto(f.Items.Item("cbDoc"), doc)
        Host.ClickItem(f.Items.Item("bFiltrer"), -1, "")
        Return f
    End Function
    Private Shared Function G(f As Form, uid As String) As Grid
        Return CType(f.Items.Item(uid).Specific, Grid)
    End Function
    Private Shared Function Col(f As Form, uid As String, c As String) As String
        Dim gr = G(f, uid)
        ' Reads data-table rows, so the group rows of a grouped grid are left out.
        Return String.Join(",", Enumerable.Range(0, gr.DataTable.Rows.Count).Select(Function(r) Conv.ToText(gr.DataTable.GetValue(c, r))))
    End Function
    Private Shared Function Sorted(csv As String) As String
        ' Sorting the values keeps the assertion independent of row order.
        Return String.Join(",", csv.Split(","c).OrderBy(Function(x) x))
    End Function

    <Fact>
    Public Sub Billing_ListsEditsAndBillsActivities_AddedInvoiceClosesThem()
        Dim f = Billing("C0001")
        ' Activity 5 belongs to C0002 and is not listed.
        Assert.Equal("2,3,4", Sorted(Col(f, "gActivites", "Activité")))
        Dim gr = G(f, "gActivites")
        ' gActivites is grouped, so its grid rows include group rows. The search is for the leaf
        ' row whose data-table row is activity 3.
        Dim row = Enumerable.Range(0, gr.Rows.Count).First(Function(r) gr.Rows.IsLeaf(r) AndAlso CStr(gr.DataTable.GetValue("Activité", gr.GetDataTableRowIndex(r))) = "3")
        Host.TypeCell(f.Items.Item("gActivites"), "Qté à facturer", row, "1") ' same order line: 4 - (1 + 2.5)
        Assert.Equal("0.5,0.5,1", Col(f, "gActivites", "Qté restante"))
        Host.ClickItem(f.Items.Item("bCreation"), -1, "")
        Assert.Null(Last("IXVINOR_AF")) ' no template line: the assistant closes
        Assert.Equal("13|C0001", Q("SELECT CONCAT_WS('|', ObjType, CardCode) FROM ODRF"))
        Assert.Equal("3.5|227.5|1|3 - 2;1|122|2|4", Q("SELECT GROUP_CONCAT(CONCAT_WS('|', Quantity + 0e0, LineTotal + 0e0, BaseLine, U_IXVINOR_LinkAct) ORDER BY LineNum SEPARATOR ';') FROM DRF1 WHERE BaseType = 17 AND BaseEntry = 1"))
        Assert.Equal("0|- Intervention n°3 de Jean Dupont le 21/11/2026 de 14h00 à 15h30 à Lyon" & vbCrLf & "- Intervention n°2 de Marie Martin le 20/11/2026 de 9h00 à 11h30",
                     Q("SELECT CONCAT_WS('|', AftLineNum, LineText) FROM DRF10 WHERE LineSeq = 0"))
        Dim d = Last("133") ' the draft, opened as the invoice it becomes
        Host.ClickItem(d.Items.Item("1"), -1, "")
        ' The invoice totals 227.5 + 122 = 349.5, and the draft is now closed (C).
        Assert.Equal("C0001|349.5|C", Q("SELECT CONCAT_WS('|', CardCode, DocTotal + 0e0, (SELECT DocStatus FROM ODRF)) FROM OINV"))
        ' Activities 2 to 4 are closed and point to invoice DocEntry 1, while activity 5, which
        ' was not billed, stays open.
        Assert.Equal("2:Y:13:1,3:Y:13:1,4:Y:13:1,5:N:-1", Q("SELECT GROUP_CONCAT(CONCAT_WS(':', ClgCode, Closed, DocType, DocEntry) ORDER BY ClgCode) FROM OCLG WHERE ClgCode > 1"))
        Assert.Equal("0.5|O;0|C", Q("SELECT GROUP_CONCAT(CONCAT_WS('|', OpenQty + 0e0, LineStatus) ORDER BY LineNum SEPARATOR ';') FROM RDR1 WHERE DocEntry = 1 AND LineNum > 0"))
    End Sub

    <Fact>
    Public Sub Billing_TemplateOrderAsDelivery_ClosesTheTemplateLine()
        Dim f = Billing("C0002", "Bons de livraison")
        Host.ClickItem(f.Items.Item("bCreation"), -1, "") ' "clôturer des lignes modèles ?" answered Oui
        Assert.Equal(2, f.PaneLevel)
        ' The template line appears with Clôturer la ligne unchecked.
        Assert.Equal("90000-Garage Moreau|0|N", Col(f, "gLineModel", "Commande Modèle + Client") & "|" & Col(f, "gLineModel", "Ligne") & "|" & Col(f, "gLineModel", "Clôturer la ligne"))
        ' A delivery draft copies the template order's contact, customer reference and case file,
        ' with a comment naming the order.
        Assert.Equal("15|3|CONTRAT-12|D2|Basé sur Commandes modèles clients 90000.", Q("SELECT CONCAT_WS('|', ObjType, CntctCode, NumAtCard, U_IXVINOR_Dossier, Comments) FROM ODRF"))
        ' 3 hours × 60 = 180. The line has no BaseEntry, so it is not drawn from the template
        ' order, and it names activity 5.
        Assert.Equal("S0001|3|180|-|5", Q("SELECT CONCAT_WS('|', ItemCode, Quantity + 0e0, LineTotal + 0e0, COALESCE(BaseEntry, '-'), U_IXVINOR_LinkAct) FROM DRF1"))
        Host.ClickItem(f.Items.Item("gLineModel"), 1, "Clôturer la ligne")
        Host.ClickItem(f.Items.Item("bCloture"), -1, "")
        ' The template line is closed without changing its open quantity of 100.
        Assert.Equal("C|100", Q("SELECT CONCAT_WS('|', LineStatus, OpenQty + 0e0) FROM RDR1 WHERE DocEntry = 2"))
        ' Adding the delivery draft from form 140 closes activity 5 and ties it to the delivery.
        Host.ClickItem(Last("140").Items.Item("1"), -1, "")
        Assert.Equal("Y|15", Q("SELECT CONCAT_WS('|', Closed, DocType) FROM OCLG WHERE ClgCode = 5 AND DocEntry = (SELECT DocEntry FROM ODLN)"))
    End Sub

    <Fact>
    Public Sub Billing_FilterWithoutResultIsDropped_NoOpenActivityRefusesToOpen()
        Host.ClickMenu("IXVINOR_AssFacturation")
        Dim f = Last("IXVINOR_AF")
        ' This combination of filters matches no open activity.
        Host.TypeInto(f.Items.Item("cbResp"), "2") : Host.TypeInto(f.Items.Item("cbClient"), "C0002")
        Host.ClickItem(f.Items.Item("bFiltrer"), -1, "")
        Assert.Contains("Le filtre a été désactivé", _out.ToString)
        ' Both filter fields are cleared, and all four activities are listed.
        Assert.Equal("|", f.DataSources.UserDataSources.Item("Resp").ValueEx & "|" & f.DataSources.UserDataSources.Item("Client").ValueEx)
        Assert.Equal("2,3,4,5", Sorted(Col(f, "gActivites", "Activité")))
        Host.ClickItem(f.Items.Item("bAnnuler"), -1, "")
        Assert.Null(Last("IXVINOR_AF"))
        Scalar("UPDATE OCLG SET Closed = 'Y'") ' billed activities no longer count
        Host.ClickMenu("IXVINOR_AssFacturation")
        ' With no open activity, the assistant does not open and writes why.
        Assert.Null(Last("IXVINOR_AF"))
        Assert.Contains("Il n'y a pas d'activités liée", _out.ToString)
    End Sub

    <Fact>
    Public Sub PurchaseInvoice_DraftFromOrderWithScansAttached_RefusedWithoutSelection()
        ' The scan folder is rebuilt so it holds only a.pdf and sub/b.png.
        If Directory.Exists(Scans) Then Directory.Delete(Scans, True)
        Directory.CreateDirectory(Path.Combine(Scans, "sub"))
        File.WriteAllText(Path.Combine(Scans, "a.pdf"), "a") : File.WriteAllText(Path.Combine(Scans, "sub", "b.png"), "b")
        SD_One.frmAssistantFactAchPJ.Load()
        Dim f = Last("IXVINOR_SD1_AssAchPJ")
        ' Files in subfolders are listed too, giving two rows.
        Assert.Equal(2, G(f, "ZeScans").DataTable.Rows.Count)
        Host.TypeInto(f.Items.Item("cTypeDoc"), "22")
        Assert.ThrowsAny(Of Exception)(Sub() Host.Choose(f.Items.Item("tCardCode"), {"C0001"}, -1, "")) ' suppliers only
        Host.Choose(f.Items.Item("tCardCode"), {"F0001"}, -1, "")
        Assert.Equal("1", Col(f, "ZeDocs", "DocEntry"))
        Host.ClickItem(f.Items.Item("ZeDocs"), 0, "Date")
        Host.ClickItem(f.Items.Item("bGenere"), -1, "") ' no file selected
        Assert.Contains("Veuillez sélectionner au moins un document et un fichier", _out.ToString)
        ' Nothing is created while no file is selected.
        Assert.Equal("0", Q("SELECT COUNT(*) FROM ODRF"))
        ' The row is found by file name, as the listing order is not relied on.
        Dim row = Col(f, "ZeScans", "Fichier").Split(","c).ToList.FindIndex(Function(x) x.EndsWith("b.png"))
        Host.ClickItem(f.Items.Item("ZeScans"), row, "Fichier")
        Host.ClickItem(f.Items.Item("bGenere"), -1, "")
        ' A purchase invoice draft for F0001 totalling 1280.
        Assert.Equal("18|F0001|1280", Q("SELECT CONCAT_WS('|', ObjType, CardCode, DocTotal + 0e0) FROM ODRF"))
        Assert.Equal("A0001|2|22|1|0", Q("SELECT CONCAT_WS('|', ItemCode, Quantity + 0e0, BaseType, BaseEntry, BaseLine) FROM DRF1"))
        ' The file is attached as png under a name beginning with b_.
        Assert.Equal("png|b_", Q("SELECT CONCAT_WS('|', FileExt, LEFT(FileName, 2)) FROM ATC1 WHERE AbsEntry = (SELECT AtcEntry FROM ODRF)"))
        ' The source file is taken out of the scan folder, and the list now shows only a.pdf.
        Assert.False(File.Exists(Path.Combine(Scans, "sub", "b.png")))
        Assert.Equal(Path.Combine(Scans, "a.pdf"), Col(f, "ZeScans", "Fichier"))
        Assert.NotNull(Last("141"))
    End Sub
End Class
