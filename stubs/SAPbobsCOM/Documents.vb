' Stand-in for the ERP host's DI API (SAPbobsCOM): marketing documents (header O<x>, lines <x>1,
' line expenses <x>2, expenses <x>3, special lines <x>10) and attachments (ATC1).

Public Class Documents
    Private ReadOnly _c As Company
    Private _type As BoObjectTypes
    Private _h As Rec
    Private _key As Object
    Private ReadOnly _lines As Document_Lines
    Private ReadOnly _exp As DocumentsAdditionalExpenses
    Private ReadOnly _special As Document_SpecialLines

    Friend Sub New(c As Company, t As BoObjectTypes)
        _c = c : _type = t
        _h = New Rec(c, "O" & Prefix)
        _lines = New Document_Lines(Me) : _exp = New DocumentsAdditionalExpenses(Me) : _special = New Document_SpecialLines(Me)
        If t = BoObjectTypes.oDrafts Then _h.Set("ObjType", "17") Else _h.Set("ObjType", CStr(CInt(t)))
    End Sub

    Friend ReadOnly Property C As Company
        Get
            Return _c
        End Get
    End Property

    Friend Shared Function PrefixOf(t As Integer) As String
        Select Case t
            Case 13 : Return "INV"
            Case 15 : Return "DLN"
            Case 17 : Return "RDR"
            Case 18 : Return "PCH"
            Case 20 : Return "PDN"
            Case 22 : Return "POR"
            Case 23 : Return "QUT"
            Case 112 : Return "DRF"
        End Select
        Throw New NotSupportedException("Document type " & t)
    End Function

    Friend ReadOnly Property IsDraft As Boolean
        Get
            Return _type = BoObjectTypes.oDrafts
        End Get
    End Property

    Friend ReadOnly Property Prefix As String
        Get
            Return PrefixOf(CInt(_type))
        End Get
    End Property

    Private Property H(col As String) As Object
        Get
            Return _h.Get(col)
        End Get
        Set(value As Object)
            _h.Set(col, value)
        End Set
    End Property

    Public ReadOnly Property DocEntry As Integer
        Get
            Return CInt(H("DocEntry"))
        End Get
    End Property

    Public ReadOnly Property DocNum As Integer
        Get
            Return CInt(H("DocNum"))
        End Get
    End Property

    ' A draft keeps the kind of document it will become in ObjType.
    Public Property DocObjectCode As BoObjectTypes
        Get
            Return CType(CInt(H("ObjType")), BoObjectTypes)
        End Get
        Set(value As BoObjectTypes)
            H("ObjType") = CStr(CInt(value))
        End Set
    End Property

    Public Property DocObjectCodeEx As String
        Get
            Return CStr(H("ObjType"))
        End Get
        Set(value As String)
            H("ObjType") = value
        End Set
    End Property

    Public Property CardCode As String
        Get
            Return CStr(H("CardCode"))
        End Get
        Set(value As String)
            H("CardCode") = value
        End Set
    End Property

    Public Property CardName As String
        Get
            Return CStr(H("CardName"))
        End Get
        Set(value As String)
            H("CardName") = value
        End Set
    End Property

    Public Property ContactPersonCode As Integer
        Get
            Return CInt(H("CntctCode"))
        End Get
        Set(value As Integer)
            H("CntctCode") = value
        End Set
    End Property

    Public Property NumAtCard As String
        Get
            Return CStr(H("NumAtCard"))
        End Get
        Set(value As String)
            H("NumAtCard") = value
        End Set
    End Property

    Public Property DocDate As Date
        Get
            Return CDate(H("DocDate"))
        End Get
        Set(value As Date)
            H("DocDate") = value.Date
        End Set
    End Property

    Public Property DocDueDate As Date
        Get
            Return CDate(H("DocDueDate"))
        End Get
        Set(value As Date)
            H("DocDueDate") = value.Date
        End Set
    End Property

    Public Property TaxDate As Date
        Get
            Return CDate(H("TaxDate"))
        End Get
        Set(value As Date)
            H("TaxDate") = value.Date
        End Set
    End Property

    Public Property Comments As String
        Get
            Return CStr(H("Comments"))
        End Get
        Set(value As String)
            H("Comments") = value
        End Set
    End Property

    Public Property Project As String
        Get
            Return CStr(H("Project"))
        End Get
        Set(value As String)
            H("Project") = value
        End Set
    End Property

    Public Property SalesPersonCode As Integer
        Get
            Return CInt(H("SlpCode"))
        End Get
        Set(value As Integer)
            H("SlpCode") = value
        End Set
    End Property

    Public Property ShipToCode As String
        Get
            Return CStr(H("ShipToCode"))
        End Get
        Set(value As String)
            H("ShipToCode") = value
        End Set
    End Property

    Public Property Address As String
        Get
            Return CStr(H("Address"))
        End Get
        Set(value As String)
            H("Address") = value
        End Set
    End Property

    Public Property Address2 As String
        Get
            Return CStr(H("Address2"))
        End Get
        Set(value As String)
            H("Address2") = value
        End Set
    End Property

    Public Property Series As Integer
        Get
            Return CInt(H("Series"))
        End Get
        Set(value As Integer)
            H("Series") = value
        End Set
    End Property

    Public Property AttachmentEntry As Integer
        Get
            Return CInt(H("AtcEntry"))
        End Get
        Set(value As Integer)
            H("AtcEntry") = value
        End Set
    End Property

    Public ReadOnly Property UserFields As UserFields
        Get
            Return _h.UserFields
        End Get
    End Property

    Public ReadOnly Property Lines As Document_Lines
        Get
            Return _lines
        End Get
    End Property

    Public ReadOnly Property Expenses As DocumentsAdditionalExpenses
        Get
            Return _exp
        End Get
    End Property

    Public ReadOnly Property SpecialLines As Document_SpecialLines
        Get
            Return _special
        End Get
    End Property

    Public Function GetByKey(DocEntry As Integer) As Boolean
        _key = Nothing
        If Not _h.Load("DocEntry=@p0", DocEntry) Then Return False
        If _type = BoObjectTypes.oDrafts Then _h.Vals("ObjType") = _h.Get("ObjType")
        _lines.Load(Prefix & "1", "DocEntry=@p0 ORDER BY VisOrder, LineNum", DocEntry)
        _exp.Load(Prefix & "3", "DocEntry=@p0 ORDER BY LineNum", DocEntry)
        _special.Load(Prefix & "10", "DocEntry=@p0 ORDER BY LineSeq", DocEntry)
        For Each l In _lines.Recs
            l.Expenses.Load(Prefix & "2", "DocEntry=@p0 AND LineNum=@p1 ORDER BY GroupNum", DocEntry, l.R.Get("LineNum"))
        Next
        _key = DocEntry
        Return True
    End Function

    Public Function Add() As Integer
        Dim own = Not _c.InTransaction
        Try
            If own Then _c.Exec("START TRANSACTION")
            Dim entry = CInt(_c.Scalar("SELECT COALESCE(MAX(DocEntry),0)+1 FROM [O" & Prefix & "]"))
            Dim objType = CStr(H("ObjType"))
            If Not _h.Changed.Contains("Series") Then H("Series") = If(_c.Scalar("SELECT DfltSeries FROM ONNM WHERE ObjectCode=@p0", If(IsDraft, "112", objType)), -1)
            Dim num = _c.Scalar("SELECT NextNumber FROM NNM1 WHERE Series=@p0", H("Series"))
            If num Is Nothing Then num = _c.Scalar("SELECT COALESCE(MAX(DocNum),0)+1 FROM [O" & Prefix & "]")
            _c.Exec("UPDATE NNM1 SET NextNumber=NextNumber+1 WHERE Series=@p0", H("Series"))
            ' Lines copied from a base document bring its business partner when none is set.
            Dim bl = _lines.Recs.FirstOrDefault(Function(l) l.R.Changed.Contains("BaseEntry"))
            If CardCode = "" AndAlso bl IsNot Nothing Then CardCode = CStr(_c.Scalar("SELECT CardCode FROM [O" & PrefixOf(CInt(bl.R.Get("BaseType"))) & "] WHERE DocEntry=@p0", bl.R.Get("BaseEntry")))
            ' An unknown CardCode only leaves CardName empty and the add goes on, whereas the DI
            ' API rejects a document whose business partner does not exist.
            If CardName = "" Then H("CardName") = If(_c.Scalar("SELECT CardName FROM OCRD WHERE CardCode=@p0", CardCode), "")
            If Not _h.Changed.Contains("DocDate") Then DocDate = Date.Today
            If Not _h.Changed.Contains("DocDueDate") Then DocDueDate = DocDate
            If Not _h.Changed.Contains("TaxDate") Then TaxDate = DocDate
            H("DocEntry") = entry : H("DocNum") = num : H("DocStatus") = "O" : H("CANCELED") = "N"
            H("UserSign") = _c.UserSignature : H("CreateDate") = Date.Today
            Dim total As Double = 0, n As Integer = 0
            ' A document with no filled lines is still added here, while the DI API refuses a
            ' document without rows.
            For Each l In _lines.Recs
                If l.R.Changed.Count = 0 Then Continue For
                l.R.Set("DocEntry", entry) : l.R.Set("LineNum", n) : l.R.Set("VisOrder", n) : l.R.Set("ObjType", objType)
                total += l.Prepare(Me)
                l.R.Insert()
                Dim g As Integer = 0
                For Each e In l.Expenses.Recs
                    If e.R.Changed.Count = 0 Then Continue For
                    e.R.Set("DocEntry", entry) : e.R.Set("LineNum", n) : e.R.Set("GroupNum", g) : e.R.Set("ObjType", objType)
                    e.R.Insert() : g += 1
                Next
                n += 1
            Next
            n = 0
            For Each e In _exp.Recs
                If e.R.Changed.Count = 0 Then Continue For
                e.R.Set("DocEntry", entry) : e.R.Set("LineNum", n) : e.R.Set("ObjType", objType)
                If Not e.R.Changed.Contains("Status") Then e.R.Set("Status", "O")
                total += CDbl(e.R.Get("LineTotal"))
                e.R.Insert() : n += 1
            Next
            n = 0
            For Each e In _special.Recs
                If e.R.Changed.Count = 0 Then Continue For
                e.R.Set("DocEntry", entry) : e.R.Set("LineSeq", n) : e.R.Set("ObjType", objType)
                e.R.Insert() : n += 1
            Next
            ' DocTotal is only the sum of line and expense totals with no VAT added, unlike the DI
            ' API, where DocTotal includes tax.
            H("DocTotal") = total
            _h.Insert()
            If own Then _c.Exec("COMMIT")
            _c.SetNewKey(entry)
            Return _c.SetError(0, "")
        Catch ex As Exception
            If own Then _c.Exec("ROLLBACK")
            Return _c.Fail(ex)
        End Try
    End Function

    Public Function Update() As Integer
        Try
            If _key Is Nothing Then Return _c.SetError(-2028, "No matching records found")
            Dim n = _lines.Recs.Where(Function(l) l.Loaded).Count()
            For Each l In _lines.Recs
                If l.Loaded Then
                    l.R.Update("DocEntry=@p0 AND LineNum=@p1", _key, l.R.Get("LineNum"))
                ElseIf l.R.Changed.Count > 0 Then
                    l.R.Set("DocEntry", _key) : l.R.Set("LineNum", n) : l.R.Set("VisOrder", n) : l.R.Set("ObjType", H("ObjType"))
                    l.Prepare(Me) : l.R.Insert() : n += 1
                End If
            Next
            If _lines.Recs.Count > 0 AndAlso _lines.Recs.All(Function(l) Not l.Loaded OrElse CStr(l.R.Get("LineStatus")) = "C") Then H("DocStatus") = "C"
            ' Only the header and the document lines are written; changed expenses and special
            ' lines are not saved by this Update, while the DI API updates them with the document.
            _h.Update("DocEntry=@p0", _key)
            Return _c.SetError(0, "")
        Catch ex As Exception
            Return _c.Fail(ex)
        End Try
    End Function

    ' A loaded draft becomes the document of its ObjType (lines, expenses and text lines as drafted); the draft is closed.
    Public Function SaveDraftToDocument() As Integer
        If _key Is Nothing OrElse Not IsDraft Then Return _c.SetError(-2028, "No matching records found")
        Dim d As New Documents(_c, CType(CInt(H("ObjType")), BoObjectTypes))
        Dim cp = Function(r As Rec, t As String) New DocLine(Copied(r, t))
        d._h = Copied(_h, "O" & d.Prefix) : d._h.Set("ObjType", H("ObjType"))
        d._lines.Recs = _lines.Recs.Select(Function(l) New DocLine(Copied(l.R, d.Prefix & "1")) With {
            .Expenses = New Document_LinesAdditionalExpenses(_c, d.Prefix & "2") With {.Recs = l.Expenses.Recs.Select(Function(e) cp(e.R, d.Prefix & "2")).ToList()}}).ToList()
        d._exp.Recs = _exp.Recs.Select(Function(e) cp(e.R, d.Prefix & "3")).ToList()
        d._special.Recs = _special.Recs.Select(Function(e) cp(e.R, d.Prefix & "10")).ToList()
        Dim ret = d.Add()
        If ret = 0 Then _c.Exec("UPDATE ODRF SET DocStatus='C' WHERE DocEntry=@p0", _key)
        Return ret
    End Function

    ' The values of a draft row for the same row of the document (keys and what Add derives left out).
    Private Shared Function Copied(r As Rec, table As String) As Rec
        Dim n As New Rec(r.C, table)
        For Each kv In r.Vals
            If Not IsDBNull(kv.Value) AndAlso Not "DocEntry DocNum LineNum VisOrder LineSeq GroupNum ObjType Series DocStatus CANCELED LineStatus OpenQty TrgetEntry DocTotal UserSign CreateDate".Split(" "c).Contains(kv.Key) Then n.Set(kv.Key, kv.Value)
        Next
        Return n
    End Function

    ''' <summary>
    ''' The XML holds only the header and the document lines in a fixed layout and ignores the
    ''' company's XmlExportType, unlike the DI API, which exports the whole object in the chosen
    ''' format.
    ''' </summary>
    Public Function GetAsXML() As String
        Dim x As New XElement("BO", New XElement("AdmInfo", New XElement("Object", CInt(_type))),
                              New XElement("Documents", New XElement("row", _h.Vals.Select(Function(p) New XElement(p.Key, p.Value)))),
                              New XElement("Document_Lines", _lines.Recs.Select(Function(l) New XElement("row", l.R.Vals.Select(Function(p) New XElement(p.Key, p.Value))))))
        Return x.ToString()
    End Function
End Class

' A line of a collection with a current line; a new collection starts with one empty line.
Friend Class DocLine
    Friend R As Rec
    Friend Loaded As Boolean
    Friend Expenses As Document_LinesAdditionalExpenses

    Friend Sub New(r As Rec)
        Me.R = r
    End Sub

    ' Fills what the host derives on add: base line data, description, totals, open quantity.
    Friend Function Prepare(d As Documents) As Double
        Dim c = d.C
        If R.Changed.Contains("BaseEntry") Then
            Dim bt = CInt(R.Get("BaseType"))
            Dim bp = Documents.PrefixOf(bt)
            Dim b = New Rec(c, bp & "1")
            If b.Load("DocEntry=@p0 AND LineNum=@p1", R.Get("BaseEntry"), R.Get("BaseLine")) Then
                For Each col In {"ItemCode", "Dscription", "Price", "VatGroup", "DiscPrcnt", "Project"}
                    If Not R.Changed.Contains(col) Then R.Set(col, b.Vals(col))
                Next
                If Not R.Changed.Contains("Quantity") Then R.Set("Quantity", b.Vals("OpenQty"))
                If d.IsDraft Then Return PrepareTotals(c)
                Dim open = CDbl(b.Get("OpenQty")) - CDbl(R.Get("Quantity"))
                c.Exec("UPDATE [" & bp & "1] SET OpenQty=@p2, LineStatus=@p3, TrgetEntry=@p4 WHERE DocEntry=@p0 AND LineNum=@p1",
                       R.Get("BaseEntry"), R.Get("BaseLine"), Math.Max(0, open), If(open <= 0, "C", "O"), R.Get("DocEntry"))
                c.Exec("UPDATE [O" & bp & "] SET DocStatus='C' WHERE DocEntry=@p0 AND NOT EXISTS (SELECT 1 FROM [" & bp & "1] WHERE DocEntry=@p0 AND LineStatus='O')", R.Get("BaseEntry"))
            End If
        End If
        Return PrepareTotals(c)
    End Function

    Private Function PrepareTotals(c As Company) As Double
        ' An unknown ItemCode gives an empty description rather than an error, whereas the DI API
        ' refuses lines whose item does not exist.
        If CStr(R.Get("Dscription")) = "" AndAlso CStr(R.Get("ItemCode")) <> "" Then R.Set("Dscription", If(c.Scalar("SELECT ItemName FROM OITM WHERE ItemCode=@p0", R.Get("ItemCode")), ""))
        If Not R.Changed.Contains("Quantity") Then R.Set("Quantity", 1)
        Dim q = CDbl(R.Get("Quantity")), disc = CDbl(R.Get("DiscPrcnt"))
        If R.Changed.Contains("LineTotal") Then
            If Not R.Changed.Contains("Price") AndAlso q <> 0 Then R.Set("Price", CDbl(R.Get("LineTotal")) / q / Math.Max(0.0001, 1 - disc / 100))
        Else
            R.Set("LineTotal", Math.Round(q * CDbl(R.Get("Price")) * (1 - disc / 100), 2))
        End If
        R.Set("OpenQty", q)
        If Not R.Changed.Contains("LineStatus") Then R.Set("LineStatus", "O")
        Return CDbl(R.Get("LineTotal"))
    End Function
End Class

Public Class Document_Lines
    Private ReadOnly _d As Documents
    Friend Recs As New List(Of DocLine)
    Private _cur As Integer

    Friend Sub New(d As Documents)
        _d = d : Add() : _cur = 0
    End Sub

    Friend Sub Load(table As String, where As String, ParamArray args() As Object)
        Recs.Clear()
        For Each k In _d.C.Query("SELECT LineNum FROM [" & table & "] WHERE " & where, args).Rows
            Dim r As New Rec(_d.C, table)
            r.Load("DocEntry=@p0 AND LineNum=@p1", args(0), k(0))
            Recs.Add(New DocLine(r) With {.Loaded = True, .Expenses = New Document_LinesAdditionalExpenses(_d.C, _d.Prefix & "2")})
        Next
        _cur = 0
    End Sub

    Private ReadOnly Property L As DocLine
        Get
            Return Recs(_cur)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return Recs.Count
        End Get
    End Property

    Public Sub SetCurrentLine(LineNum As Integer)
        _cur = LineNum
    End Sub

    Public Sub Add()
        Recs.Add(New DocLine(New Rec(_d.C, _d.Prefix & "1")) With {.Expenses = New Document_LinesAdditionalExpenses(_d.C, _d.Prefix & "2")})
        _cur = Recs.Count - 1
    End Sub

    Public ReadOnly Property LineNum As Integer
        Get
            If L.Loaded Then Return CInt(L.R.Get("LineNum"))
            Return Recs.Where(Function(x) x.Loaded).Count() + Recs.Where(Function(x) Not x.Loaded).ToList().IndexOf(L)
        End Get
    End Property

    Public Property ItemCode As String
        Get
            Return CStr(L.R.Get("ItemCode"))
        End Get
        Set(value As String)
            L.R.Set("ItemCode", value)
        End Set
    End Property

    Public Property Quantity As Double
        Get
            Return CDbl(L.R.Get("Quantity"))
        End Get
        Set(value As Double)
            L.R.Set("Quantity", value)
        End Set
    End Property

    Public ReadOnly Property RemainingOpenQuantity As Double
        Get
            Return CDbl(L.R.Get("OpenQty"))
        End Get
    End Property

    Public Property Price As Double
        Get
            Return CDbl(L.R.Get("Price"))
        End Get
        Set(value As Double)
            L.R.Set("Price", value)
        End Set
    End Property

    Public Property LineTotal As Double
        Get
            Return CDbl(L.R.Get("LineTotal"))
        End Get
        Set(value As Double)
            L.R.Set("LineTotal", value)
        End Set
    End Property

    Public Property DiscountPercent As Double
        Get
            Return CDbl(L.R.Get("DiscPrcnt"))
        End Get
        Set(value As Double)
            L.R.Set("DiscPrcnt", value)
        End Set
    End Property

    Public Property VatGroup As String
        Get
            Return CStr(L.R.Get("VatGroup"))
        End Get
        Set(value As String)
            L.R.Set("VatGroup", value)
        End Set
    End Property

    Public Property ProjectCode As String
        Get
            Return CStr(L.R.Get("Project"))
        End Get
        Set(value As String)
            L.R.Set("Project", value)
        End Set
    End Property

    Public Property BaseType As Integer
        Get
            Return CInt(L.R.Get("BaseType"))
        End Get
        Set(value As Integer)
            L.R.Set("BaseType", value)
        End Set
    End Property

    Public Property BaseEntry As Integer
        Get
            Return CInt(L.R.Get("BaseEntry"))
        End Get
        Set(value As Integer)
            L.R.Set("BaseEntry", value)
        End Set
    End Property

    Public Property BaseLine As Integer
        Get
            Return CInt(L.R.Get("BaseLine"))
        End Get
        Set(value As Integer)
            L.R.Set("BaseLine", value)
        End Set
    End Property

    Public Property LineStatus As BoStatus
        Get
            Return If(CStr(L.R.Get("LineStatus")) = "C", BoStatus.bost_Close, BoStatus.bost_Open)
        End Get
        Set(value As BoStatus)
            L.R.Set("LineStatus", If(value = BoStatus.bost_Close, "C", "O"))
        End Set
    End Property

    Public ReadOnly Property UserFields As UserFields
        Get
            Return L.R.UserFields
        End Get
    End Property

    Public ReadOnly Property Expenses As Document_LinesAdditionalExpenses
        Get
            Return L.Expenses
        End Get
    End Property
End Class

' Common part of the small line collections (expenses, special lines, attachment lines).
Public Class RecLines
    Friend ReadOnly C As Company
    Friend ReadOnly Table As String
    Friend Recs As New List(Of DocLine)
    Friend Cur As Integer

    Friend Sub New(c As Company, table As String)
        Me.C = c : Me.Table = table
        Recs.Add(New DocLine(New Rec(c, table)))
    End Sub

    Friend Sub Load(table As String, where As String, ParamArray args() As Object)
        Recs.Clear()
        Dim r = C.Query("SELECT * FROM [" & table & "] WHERE " & where, args)
        For Each row In r.Rows
            Dim x As New Rec(C, table)
            For i As Integer = 0 To r.Names.Count - 1
                x.Vals(r.Names(i)) = row(i)
            Next
            Recs.Add(New DocLine(x) With {.Loaded = True})
        Next
        If Recs.Count = 0 Then Recs.Add(New DocLine(New Rec(C, table)))
        Cur = 0
    End Sub

    Friend ReadOnly Property R As Rec
        Get
            Return Recs(Cur).R
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return Recs.Count
        End Get
    End Property

    Public Sub SetCurrentLine(LineNum As Integer)
        Cur = LineNum
    End Sub

    Public Sub Add()
        Recs.Add(New DocLine(New Rec(C, Table)))
        Cur = Recs.Count - 1
    End Sub

    Public ReadOnly Property UserFields As UserFields
        Get
            Return R.UserFields
        End Get
    End Property
End Class

Public Class Document_LinesAdditionalExpenses
    Inherits RecLines

    Friend Sub New(c As Company, table As String)
        MyBase.New(c, table)
    End Sub

    Public ReadOnly Property ExpenseCode As Integer
        Get
            Return CInt(R.Get("ExpnsCode"))
        End Get
    End Property

    Public Property LineNumber As Integer
        Get
            Return CInt(R.Get("LineNum"))
        End Get
        Set(value As Integer)
            R.Set("LineNum", value)
        End Set
    End Property

    Public Property GroupCode As Integer
        Get
            Return CInt(R.Get("GroupCode"))
        End Get
        Set(value As Integer)
            R.Set("GroupCode", value)
            If CInt(R.Get("ExpnsCode")) = 0 Then R.Set("ExpnsCode", value)
        End Set
    End Property

    Public Property BaseGroup As Integer
        Get
            Return CInt(R.Get("BaseGroup"))
        End Get
        Set(value As Integer)
            R.Set("BaseGroup", value)
        End Set
    End Property

    Public Property LineTotal As Double
        Get
            Return CDbl(R.Get("LineTotal"))
        End Get
        Set(value As Double)
            R.Set("LineTotal", value)
        End Set
    End Property
End Class

Public Class DocumentsAdditionalExpenses
    Inherits RecLines

    Friend Sub New(d As Documents)
        MyBase.New(d.C, d.Prefix & "3")
    End Sub

    Public Property ExpenseCode As Integer
        Get
            Return CInt(R.Get("ExpnsCode"))
        End Get
        Set(value As Integer)
            R.Set("ExpnsCode", value)
        End Set
    End Property

    Public ReadOnly Property LineNum As Integer
        Get
            Return CInt(R.Get("LineNum"))
        End Get
    End Property

    Public ReadOnly Property Status As BoStatus
        Get
            Return If(CStr(R.Get("Status")) = "C", BoStatus.bost_Close, BoStatus.bost_Open)
        End Get
    End Property

    Public Property LineTotal As Double
        Get
            Return CDbl(R.Get("LineTotal"))
        End Get
        Set(value As Double)
            R.Set("LineTotal", value)
        End Set
    End Property

    Public Property BaseDocEntry As Integer
        Get
            Return CInt(R.Get("BaseAbsEnt"))
        End Get
        Set(value As Integer)
            R.Set("BaseAbsEnt", value)
            Dim code = C.Scalar("SELECT ExpnsCode FROM [" & Table & "] WHERE DocEntry=@p0", value)
            If code IsNot Nothing AndAlso ExpenseCode = 0 Then ExpenseCode = CInt(code)
        End Set
    End Property

    Public Property BaseDocLine As Integer
        Get
            Return CInt(R.Get("BaseLnNum"))
        End Get
        Set(value As Integer)
            R.Set("BaseLnNum", value)
        End Set
    End Property

    Public Property BaseDocType As Integer
        Get
            Return CInt(R.Get("BaseType"))
        End Get
        Set(value As Integer)
            R.Set("BaseType", value)
        End Set
    End Property
End Class

Public Class Document_SpecialLines
    Inherits RecLines

    Friend Sub New(d As Documents)
        MyBase.New(d.C, d.Prefix & "10")
    End Sub

    ' Only the special lines the document holds count (none: 0, unlike document lines).
    Public Shadows ReadOnly Property Count As Integer
        Get
            Return If(Recs.Count = 1 AndAlso Not Recs(0).Loaded AndAlso Recs(0).R.Changed.Count = 0, 0, Recs.Count)
        End Get
    End Property

    Public Property LineType As BoDocSpecialLineType
        Get
            Return CType(If(CStr(R.Get("LineType")) = "S", 1, 0), BoDocSpecialLineType)
        End Get
        Set(value As BoDocSpecialLineType)
            R.Set("LineType", If(CInt(value) = 1, "S", "T"))
        End Set
    End Property

    Public Property LineText As String
        Get
            Return CStr(R.Get("LineText"))
        End Get
        Set(value As String)
            R.Set("LineText", value)
        End Set
    End Property

    Public Property AfterLineNumber As Integer
        Get
            Return CInt(R.Get("AftLineNum"))
        End Get
        Set(value As Integer)
            R.Set("AftLineNum", value)
        End Set
    End Property
End Class

Public Class Attachments2
    Private ReadOnly _c As Company
    Private ReadOnly _lines As Attachments2_Lines

    Friend Sub New(c As Company)
        _c = c : _lines = New Attachments2_Lines(c)
    End Sub

    Public ReadOnly Property Lines As Attachments2_Lines
        Get
            Return _lines
        End Get
    End Property

    ' Copies each file into the attachments folder (OADP.AttachPath) and records it in ATC1.
    Public Function Add() As Integer
        Try
            Dim entry = CInt(_c.Scalar("SELECT COALESCE(MAX(AbsEntry),0)+1 FROM ATC1"))
            Dim target = _c.AttachMentPath
            Dim n As Integer = 1
            For Each l In _lines.Recs
                If l.R.Changed.Count = 0 Then Continue For
                Dim src = IO.Path.Combine(CStr(l.R.Get("srcPath")), CStr(l.R.Get("FileName")) & "." & CStr(l.R.Get("FileExt")))
                If Not IO.File.Exists(src) Then Return _c.SetError(-1, "Source file does not exist (" & src & ")")
                If target <> "" Then
                    IO.Directory.CreateDirectory(target)
                    IO.File.Copy(src, IO.Path.Combine(target, IO.Path.GetFileName(src)), True)
                End If
                l.R.Set("AbsEntry", entry) : l.R.Set("Line", n) : l.R.Set("trgtPath", target) : l.R.Set("Date", Date.Today) : l.R.Set("UsrID", _c.UserSignature)
                l.R.Insert() : n += 1
            Next
            _c.SetNewKey(entry)
            Return _c.SetError(0, "")
        Catch ex As Exception
            Return _c.Fail(ex)
        End Try
    End Function
End Class

Public Class Attachments2_Lines
    Inherits RecLines

    Friend Sub New(c As Company)
        MyBase.New(c, "ATC1")
    End Sub

    Public Property FileName As String
        Get
            Return CStr(R.Get("FileName"))
        End Get
        Set(value As String)
            R.Set("FileName", value)
        End Set
    End Property

    Public Property FileExtension As String
        Get
            Return CStr(R.Get("FileExt"))
        End Get
        Set(value As String)
            R.Set("FileExt", value)
        End Set
    End Property

    Public Property SourcePath As String
        Get
            Return CStr(R.Get("srcPath"))
        End Get
        Set(value As String)
            R.Set("srcPath", value)
        End Set
    End Property
End Class
