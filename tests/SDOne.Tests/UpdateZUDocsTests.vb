' The document-line user-field extension (BrivaBex.clsUpdateZUDocs) as the add-on loads it, driven through the client.
Imports IXVINOR_SBOClass
Imports SAPbouiCOM
Imports Xunit

' As Sub Main: the extension is loaded, installed and sets its filters. The company gets a user field on the
' document lines (NumLot) and a delivery made from line 0 of sales order 1.
Public Class UpdateZUDocsFixture
    Implements IDisposable

    Public Sub New()
        Fresh("sdone_test_bbx")
        Connect()
        Dim menus As EventFilters = SBOTools.SBOapp.GetFilter ' the add-on's own filters (FORMEVENTS.txt) take the menu clicks
        menus.Add(BoEventTypes.et_MENU_CLICK)
        SBOTools.SBOapp.SetFilter(menus)
        Dim ext As clsExtensionBase = SBOTools.LoadExtension("BrivaBex", "clsUpdateZUDocs", "SD-One")
        Assert.NotNull(ext)
        Assert.True(ext.CheckInstall(False), ext.LastErrorDesc)
        Assert.True(ext.LoadFilter, ext.LastErrorDesc)
        SDOne.GetField("UpdateZU_Tools").SetValue(Nothing, ext)
        Dim comp As SAPbobsCOM.Company = SBOTools.SBOcomp
        Dim md As SAPbobsCOM.UserFieldsMD = comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields) ' marketing document lines: RDR1, DLN1 ...
        md.TableName = "INV1" : md.Name = "NumLot" : md.Description = "Numéro de lot" : md.Type = SAPbobsCOM.BoFieldTypes.db_Alpha : md.Size = 20
        Assert.True(md.Add() = 0, comp.GetLastErrorDescription)
        Dim dl As SAPbobsCOM.Documents = comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDeliveryNotes)
        dl.CardCode = "C0001" : dl.DocDate = Today
        dl.Lines.ItemCode = "A0001" : dl.Lines.Quantity = 2 : dl.Lines.BaseType = 17 : dl.Lines.BaseEntry = 1 : dl.Lines.BaseLine = 0
        Assert.True(dl.Add() = 0, comp.GetLastErrorDescription)
        ' Order number 1 of another series: its line is not one of order 1's.
        Scalar("INSERT INTO ORDR (DocEntry, DocNum, ObjType, Series, CardCode) VALUES (900, 1, '17', 2, 'C0002')")
        Scalar("INSERT INTO RDR1 (DocEntry, LineNum, VisOrder, ObjType, ItemCode, Quantity) VALUES (900, 0, 0, '17', 'A0002', 1)")
    End Sub

    ' The other tests get no event filter (GetFilter hands back the set itself, so it can't be kept aside) and no extension.
    Public Sub Dispose() Implements IDisposable.Dispose
        SBOTools.SBOapp.SetFilter(Nothing)
        SDOne.GetField("UpdateZU_Tools").SetValue(Nothing, Nothing)
    End Sub
End Class

Public Class UpdateZUDocsTests
    Implements IClassFixture(Of UpdateZUDocsFixture)

    ' The tests of a class run one after the other after its fixture: the extension keeps the fixture's company.
    Public Sub New(f As UpdateZUDocsFixture)
    End Sub

    ' @IXVINOR_MAJ_ZUForm: NumLot may be edited on the sales order form (139), with this control query.
    Private Shared Sub Configure(sqlCheck As String)
        Dim ut As SAPbobsCOM.UserTable = SBOTools.SBOcomp.UserTables.Item("IXVINOR_MAJ_ZUForm")
        Dim found As Boolean = ut.GetByKey("1")
        ut.Code = "1"
        ut.UserFields.Fields.Item("U_FormType").Value = "139"
        ut.UserFields.Fields.Item("U_ZUNAME").Value = "NumLot"
        ut.UserFields.Fields.Item("U_SQL_CHECK").Value = sqlCheck
        Assert.Equal(0, If(found, ut.Update(), ut.Add()))
        Scalar("UPDATE RDR1 SET U_NumLot = 'AVANT'") : Scalar("UPDATE DLN1 SET U_NumLot = 'AVANT'")
    End Sub

    ' Order 1 in OK mode, right-click, the menu entry: the extension's form lists the order's lines.
    Private Shared Function OpenUpdateForm() As Form
        Dim order As Form = HostForms.Open("139", "1")
        Dim n As Integer = SBOTools.SBOapp.Forms.Count
        Assert.Equal(BoFormMode.fm_OK_MODE, order.Mode)
        Dim txt As String = Said(Sub()
                                      Host.RightClick(order, "", -1, "")
                                      Host.ClickMenu("IXVINOR_UPDZU")
                                  End Sub)
        Assert.Contains("IXVINOR_UPDZU ""Mise à jour de zone utilisateur""", txt)
        Assert.True(SBOTools.SBOapp.Forms.Count > n, txt)
        Dim f As Form = SBOTools.SBOapp.Forms.Item(n)
        Assert.Equal("IXVINOR_frmupdzu", f.TypeEx)
        Assert.Equal("1", f.Items.Item("tDocNum").Specific.String)
        Dim g As Grid = f.Items.Item("ZeGrid").Specific
        Assert.Equal(3, g.Rows.Count)
        Assert.Equal("Numéro de lot", g.Columns.Item("U_NumLot").TitleObject.Caption)
        Return f
    End Function

    ' What the client prints (and the add-on's handler failures) while a runs.
    Private Shared Function Said(a As Action) As String
        Dim out As TextWriter = Console.Out, err As TextWriter = Console.Error, w As New StringWriter
        Console.SetOut(w) : Console.SetError(w)
        Try
            a()
        Finally
            Console.SetOut(out) : Console.SetError(err)
        End Try
        Return w.ToString
    End Function

    ' Types the value into line 1 and presses "1"; message boxes take their default button.
    Private Shared Function SaveLine1(f As Form, value As String) As String
        Return Said(Sub()
                        Host.TypeCell(f.Items.Item("ZeGrid"), "U_NumLot", 0, value)
                        Host.ClickItem(f.Items.Item("1"), -1, "")
                    End Sub)
    End Function

    Private Shared Function Lot(table As String) As String
        Return Scalar("SELECT U_NumLot FROM " & table & " WHERE LineNum = 0 AND " & If(table = "RDR1", "DocEntry = 1", "BaseType = 17 AND BaseEntry = 1"))
    End Function

    <Fact>
    Public Sub EditedFieldIsWrittenToTheOrderLineAndItsDelivery()
        Configure("")
        Dim shown As String = SaveLine1(OpenUpdateForm(), "LOT-42")
        ' confirm: Oui, target documents too: Oui (defaults); base documents too: Non (default)
        Assert.Contains("MESSAGE: Confirmez vous la mise à jour ?", shown)
        Assert.Contains("MESSAGE: Souhaitez-vous également mettre à jour le flux de documents cible?", shown)
        Assert.Equal("LOT-42", Lot("RDR1"))
        Assert.Equal("LOT-42", Lot("DLN1"))
    End Sub

    <Fact>
    Public Sub ControlQueryReturningARowRollsTheUpdateBack()
        Configure("SELECT 'Lot interdit' FROM RDR1 WHERE DocEntry = $[DocEntry] AND LineNum = $[LineNum] AND U_NumLot = 'INTERDIT'")
        Dim f As Form = OpenUpdateForm()
        Dim shown As String = SaveLine1(f, "INTERDIT")
        Assert.Contains("MESSAGE: Erreur lors de la mise à jour (Ligne 1) Zone ""Numéro de lot (U_NumLot)"" : Lot interdit", shown)
        Assert.Equal(BoFormMode.fm_UPDATE_MODE, f.Mode)
        Assert.Equal("AVANT", Lot("RDR1"))
        Assert.Equal("AVANT", Lot("DLN1"))
    End Sub
End Class
