' Stand-in for the ERP host's DI API (SAPbobsCOM): metadata objects (user tables, user fields,
' keys, queries, query categories, formatted searches). Each writes the host's own tables.

Public Class UserTablesMD
    Private ReadOnly _c As Company
    Public Property TableName As String = ""
    Public Property TableDescription As String = ""
    Public Property TableType As BoUTBTableType = BoUTBTableType.bott_NoObject

    Friend Sub New(c As Company)
        _c = c
    End Sub

    Private ReadOnly Property Bare As String
        Get
            Return TableName.TrimStart("@"c)
        End Get
    End Property

    Public Function GetByKey(TableName As String) As Boolean
        Me.TableName = TableName
        Dim r = _c.Query("SELECT Descr, ObjectType FROM OUTB WHERE TableName=@p0", Bare)
        If r.Rows.Count = 0 Then Return False
        TableDescription = CStr(r.Rows(0)(0)) : TableType = CType(CInt(r.Rows(0)(1)), BoUTBTableType)
        Return True
    End Function

    Public Function Add() As Integer
        Try
            If Bare = "" Then Return _c.SetError(-5002, "Invalid table name")
            If _c.Scalar("SELECT COUNT(*) FROM OUTB WHERE TableName=@p0", Bare) > 0 Then Return _c.SetError(-2035, "Table '" & Bare & "' already exists")
            _c.Exec("CREATE TABLE [@" & Bare & "] (Code VARCHAR(50) NOT NULL PRIMARY KEY, Name VARCHAR(100))")
            _c.Exec("INSERT INTO OUTB (TableName, Descr, TblNum, ObjectType) SELECT @p0, @p1, COALESCE(MAX(TblNum),0)+1, @p2 FROM OUTB",
                    Bare, Left(TableDescription, 30), CInt(TableType))
            Return _c.SetError(0, "")
        Catch ex As Exception
            Return _c.Fail(ex)
        End Try
    End Function

    ''' <summary>
    ''' Unlike the DI API, where the table must first be loaded with GetByKey before Remove, this
    ''' stub removes whatever TableName holds and reports success even when no such table exists.
    ''' </summary>
    Public Function Remove() As Integer
        Try
            _c.Exec("DROP TABLE IF EXISTS [@" & Bare & "]")
            _c.Exec("DELETE FROM UFD1 WHERE TableID=@p0", "@" & Bare)
            _c.Exec("DELETE FROM CUFD WHERE TableID=@p0", "@" & Bare)
            _c.Exec("DELETE FROM OUTB WHERE TableName=@p0", Bare)
            Return _c.SetError(0, "")
        Catch ex As Exception
            Return _c.Fail(ex)
        End Try
    End Function
End Class

Public Class UserFieldsMD
    Private ReadOnly _c As Company
    Private _fieldId As Integer = -1
    Private _oldSize As Integer
    Public Property TableName As String = ""
    Public Property Name As String = ""
    Public Property Description As String = ""
    Public Property Type As BoFieldTypes = BoFieldTypes.db_Alpha
    Public Property SubType As BoFldSubTypes = BoFldSubTypes.st_None
    Public Property Size As Integer
    Public Property EditSize As Integer
    Public Property DefaultValue As String = ""
    Public Property Mandatory As BoYesNoEnum = BoYesNoEnum.tNO
    Public Property LinkedTable As String = ""
    Public ReadOnly Property ValidValues As New ValidValuesMD

    Friend Sub New(c As Company)
        _c = c
    End Sub

    Public ReadOnly Property FieldID As Integer
        Get
            Return _fieldId
        End Get
    End Property

    ' CUFD names a user table "@NAME" and a host table by its name; the DI calls take the bare name.
    Private Function TableID() As String
        Dim t = TableName.TrimStart("@"c)
        If _c.Scalar("SELECT COUNT(*) FROM OUTB WHERE TableName=@p0", t) > 0 Then Return "@" & t
        Return t
    End Function

    ' As on the host, a field of a marketing document's header or lines is in every marketing document (drafts too).
    Private Shared Function DocTables(tid As String) As String()
        Dim docs = "INV DLN RDR PCH PDN POR QUT DRF RIN RDN RPC RPD DPI DPO PQT".Split(" "c)
        Dim u = tid.ToUpperInvariant()
        If u.Length = 4 AndAlso u.StartsWith("O") AndAlso docs.Contains(u.Substring(1)) Then Return docs.Select(Function(p) "O" & p).ToArray()
        If u.Length = 4 AndAlso u.EndsWith("1") AndAlso docs.Contains(u.Substring(0, 3)) Then Return docs.Select(Function(p) p & "1").ToArray()
        Return {tid}
    End Function

    Private Function ColumnType() As String
        Dim n As Integer = If(EditSize > 0, EditSize, If(Size > 0, Size, 10))
        Select Case Type
            Case BoFieldTypes.db_Memo : Return "LONGTEXT"
            Case BoFieldTypes.db_Numeric : Return If(n > 9, "BIGINT", "INT")
            Case BoFieldTypes.db_Date : Return If(SubType = BoFldSubTypes.st_Time, "INT", "DATETIME")
            Case BoFieldTypes.db_Float : Return "DECIMAL(21,6)"
            Case Else : Return "VARCHAR(" & Math.Min(n, 254) & ")"
        End Select
    End Function

    Private Function ColumnDef() As String
        Dim s = ColumnType()
        If DefaultValue <> "" AndAlso Type <> BoFieldTypes.db_Memo Then
            s &= " DEFAULT '" & DefaultValue.Replace("'", "''") & "'"
            If Mandatory = BoYesNoEnum.tYES Then s &= " NOT NULL"
        End If
        Return s
    End Function

    Private Shared ReadOnly TypeIds As String = "AMNDB"

    Private Function EditType() As String
        Select Case SubType
            Case BoFldSubTypes.st_Time : Return "T"
            Case BoFldSubTypes.st_Price : Return "P"
            Case BoFldSubTypes.st_Quantity : Return "Q"
            Case BoFldSubTypes.st_Percentage : Return "%"
            Case BoFldSubTypes.st_Link : Return "B"
            Case BoFldSubTypes.st_Sum : Return "S"
            Case BoFldSubTypes.st_Rate : Return "R"
            Case BoFldSubTypes.st_Measurement : Return "M"
            Case Else : Return ""
        End Select
    End Function

    Public Function Add() As Integer
        Try
            Dim tid = TableID()
            If Name = "" Then Return _c.SetError(-5002, "Invalid field name")
            If _c.Scalar("SELECT COUNT(*) FROM CUFD WHERE TableID=@p0 AND AliasID=@p1", tid, Name) > 0 Then
                Return _c.SetError(-2035, "Field '" & Name & "' already exists in '" & tid & "'")
            End If
            For Each t In DocTables(tid)
                _c.Exec("ALTER TABLE [" & t & "] ADD COLUMN IF NOT EXISTS [U_" & Name & "] " & ColumnDef())
            Next
            _fieldId = CInt(_c.Scalar("SELECT COALESCE(MAX(FieldID),-1)+1 FROM CUFD WHERE TableID=@p0", tid))
            _c.Exec("INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditType, SizeID, EditSize, Dflt, NotNull, RTable) " &
                    "VALUES (@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8,@p9,@p10)", tid, _fieldId, Name, Left(Description, 80), TypeIds(CInt(Type)).ToString,
                    EditType(), If(Size > 0, Size, EditSize), If(EditSize > 0, EditSize, Size), DefaultValue, If(Mandatory = BoYesNoEnum.tYES, "Y", "N"), LinkedTable)
            SaveValues(tid)
            Return _c.SetError(0, "")
        Catch ex As Exception
            Return _c.Fail(ex)
        End Try
    End Function

    Private Sub SaveValues(tid As String)
        _c.Exec("DELETE FROM UFD1 WHERE TableID=@p0 AND FieldID=@p1", tid, _fieldId)
        Dim i As Integer = 0
        For Each v In ValidValues.List
            If v.Value <> "" Then
                _c.Exec("INSERT INTO UFD1 (TableID, FieldID, IndexID, FldValue, Descr) VALUES (@p0,@p1,@p2,@p3,@p4)", tid, _fieldId, i, v.Value, v.Description)
                i += 1
            End If
        Next
    End Sub

    Public Function GetByKey(TableName As String, FieldID As Integer) As Boolean
        Me.TableName = TableName
        Dim tid = TableID()
        Dim r = _c.Query("SELECT AliasID, Descr, TypeID, EditType, SizeID, EditSize, Dflt, NotNull, RTable FROM CUFD WHERE TableID=@p0 AND FieldID=@p1", tid, FieldID)
        If r.Rows.Count = 0 Then Return False
        Dim row = r.Rows(0)
        _fieldId = FieldID
        Name = CStr(row(0)) : Description = Str(row(1)) : Type = CType(Math.Max(0, TypeIds.IndexOf(Str(row(2)))), BoFieldTypes)
        SubType = BoFldSubTypes.st_None
        For Each st As BoFldSubTypes In [Enum].GetValues(GetType(BoFldSubTypes))
            SubType = st
            If EditType() = Str(row(3)) Then Exit For
            SubType = BoFldSubTypes.st_None
        Next
        Size = CInt(Field.NotNull(row(4), BoFieldTypes.db_Numeric)) : EditSize = CInt(Field.NotNull(row(5), BoFieldTypes.db_Numeric)) : _oldSize = EditSize
        DefaultValue = Str(row(6)) : Mandatory = If(Str(row(7)) = "Y", BoYesNoEnum.tYES, BoYesNoEnum.tNO) : LinkedTable = Str(row(8))
        ValidValues.List.Clear()
        For Each v In _c.Query("SELECT FldValue, Descr FROM UFD1 WHERE TableID=@p0 AND FieldID=@p1 ORDER BY IndexID", tid, FieldID).Rows
            ValidValues.List.Add(New ValidValue With {.Value = Str(v(0)), .Description = Str(v(1))})
        Next
        If ValidValues.List.Count = 0 Then ValidValues.List.Add(New ValidValue With {.Value = "", .Description = ""})
        ValidValues.Cur = ValidValues.List.Count - 1
        Return True
    End Function

    Public Function Update() As Integer
        Try
            If _fieldId < 0 Then Return _c.SetError(-1, "No field loaded")
            Dim tid = TableID()
            If EditSize <> _oldSize Then Size = EditSize
            _c.Exec("ALTER TABLE [" & tid & "] MODIFY [U_" & Name & "] " & ColumnDef())
            _c.Exec("UPDATE CUFD SET Descr=@p2, EditType=@p3, SizeID=@p4, EditSize=@p5, Dflt=@p6, NotNull=@p7, RTable=@p8 WHERE TableID=@p0 AND FieldID=@p1",
                    tid, _fieldId, Left(Description, 80), EditType(), Size, EditSize, DefaultValue, If(Mandatory = BoYesNoEnum.tYES, "Y", "N"), LinkedTable)
            SaveValues(tid)
            Return _c.SetError(0, "")
        Catch ex As Exception
            Return _c.Fail(ex)
        End Try
    End Function

    Public Function Remove() As Integer
        Try
            If _fieldId < 0 Then Return _c.SetError(-1, "No field loaded")
            Dim tid = TableID()
            _c.Exec("ALTER TABLE [" & tid & "] DROP COLUMN [U_" & Name & "]")
            _c.Exec("DELETE FROM UFD1 WHERE TableID=@p0 AND FieldID=@p1", tid, _fieldId)
            _c.Exec("DELETE FROM CUFD WHERE TableID=@p0 AND FieldID=@p1", tid, _fieldId)
            Return _c.SetError(0, "")
        Catch ex As Exception
            Return _c.Fail(ex)
        End Try
    End Function

    Friend Shared Function Str(v As Object) As String
        Return CStr(Field.NotNull(v, BoFieldTypes.db_Alpha))
    End Function
End Class

' Valid values of a user field being defined: set Value/Description on the current line, Add moves to a new line.
Public Class ValidValuesMD
    Friend List As New List(Of ValidValue) From {New ValidValue With {.Value = "", .Description = ""}}
    Friend Cur As Integer

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    Public Property Value As String
        Get
            Return List(Cur).Value
        End Get
        Set(v As String)
            List(Cur).Value = v
        End Set
    End Property

    Public Property Description As String
        Get
            Return List(Cur).Description
        End Get
        Set(v As String)
            List(Cur).Description = v
        End Set
    End Property

    Public Sub Add()
        List.Add(New ValidValue With {.Value = "", .Description = ""})
        Cur = List.Count - 1
    End Sub

    Public Sub SetCurrentLine(LineNum As Integer)
        Cur = LineNum
    End Sub
End Class

Public Class QueryCategories
    Private ReadOnly _c As Company
    Public Property Name As String = ""
    Public Property Permissions As String = "YYYYYYYYYYYYYYYYYYYY"

    Friend Sub New(c As Company)
        _c = c
    End Sub

    Public Function Add() As Integer
        Try
            Dim id = CInt(_c.Scalar("SELECT COALESCE(MAX(CategoryId),0)+1 FROM OQCN"))
            _c.Exec("INSERT INTO OQCN (CategoryId, CatName, PermMask) VALUES (@p0,@p1,@p2)", id, Name, Permissions)
            _c.SetNewKey(id)
            Return _c.SetError(0, "")
        Catch ex As Exception
            Return _c.Fail(ex)
        End Try
    End Function
End Class

Public Class UserQueries
    Private ReadOnly _c As Company
    Public Property Query As String = ""
    Public Property QueryCategory As Integer = -1
    Public Property QueryDescription As String = ""

    Friend Sub New(c As Company)
        _c = c
    End Sub

    Public Function Add() As Integer
        Try
            Dim id = CInt(_c.Scalar("SELECT COALESCE(MAX(IntrnalKey),0)+1 FROM OUQR"))
            _c.Exec("INSERT INTO OUQR (IntrnalKey, QCategory, QName, QString, QType) VALUES (@p0,@p1,@p2,@p3,'W')", id, QueryCategory, QueryDescription, Query)
            _c.SetNewKey(id & vbTab & QueryCategory)
            Return _c.SetError(0, "")
        Catch ex As Exception
            Return _c.Fail(ex)
        End Try
    End Function
End Class

Public Class FormattedSearches
    Private ReadOnly _c As Company
    Private _index As Integer = -1
    Public Property Action As BoFormattedSearchActionEnum = BoFormattedSearchActionEnum.bofsa_None
    Public Property FormID As String = ""
    Public Property ItemID As String = ""
    Public Property ColumnID As String = "-1"
    Public Property QueryID As Integer = -1

    Friend Sub New(c As Company)
        _c = c
    End Sub

    Private Function ActionT() As String
        Return If(Action = BoFormattedSearchActionEnum.bofsa_Query, "2", CStr(CInt(Action)))
    End Function

    Public Function GetByKey(Key As Integer) As Boolean
        Dim r = _c.Query("SELECT FormID, ItemID, ColID, ActionT, QueryId FROM CSHS WHERE IndexID=@p0", Key)
        If r.Rows.Count = 0 Then Return False
        _index = Key
        FormID = CStr(r.Rows(0)(0)) : ItemID = CStr(r.Rows(0)(1)) : ColumnID = UserFieldsMD.Str(r.Rows(0)(2))
        Action = If(UserFieldsMD.Str(r.Rows(0)(3)) = "2", BoFormattedSearchActionEnum.bofsa_Query, BoFormattedSearchActionEnum.bofsa_None)
        QueryID = CInt(Field.NotNull(r.Rows(0)(4), BoFieldTypes.db_Numeric))
        Return True
    End Function

    Public Function Add() As Integer
        Try
            If _c.Scalar("SELECT COUNT(*) FROM CSHS WHERE FormID=@p0 AND ItemID=@p1 AND ColID=@p2", FormID, ItemID, ColumnID) > 0 Then
                Return _c.SetError(-2035, "A formatted search already exists for form " & FormID & " item " & ItemID)
            End If
            _index = CInt(_c.Scalar("SELECT COALESCE(MAX(IndexID),0)+1 FROM CSHS"))
            _c.Exec("INSERT INTO CSHS (IndexID, FormID, ItemID, ColID, ActionT, QueryId) VALUES (@p0,@p1,@p2,@p3,@p4,@p5)",
                    _index, FormID, ItemID, ColumnID, ActionT(), QueryID)
            _c.SetNewKey(_index)
            Return _c.SetError(0, "")
        Catch ex As Exception
            Return _c.Fail(ex)
        End Try
    End Function

    Public Function Update() As Integer
        Try
            If _index < 0 Then Return _c.SetError(-1, "No formatted search loaded")
            _c.Exec("UPDATE CSHS SET FormID=@p1, ItemID=@p2, ColID=@p3, ActionT=@p4, QueryId=@p5 WHERE IndexID=@p0",
                    _index, FormID, ItemID, ColumnID, ActionT(), QueryID)
            Return _c.SetError(0, "")
        Catch ex As Exception
            Return _c.Fail(ex)
        End Try
    End Function
End Class
