' Stand-in for the ERP host's DI API (SAPbobsCOM): one row of a host table behind a business object
' (columns by name, changed columns, user fields U_*), read and written with real SQL.

Friend Class Rec
    Friend ReadOnly C As Company
    Friend ReadOnly Table As String
    Friend Vals As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Friend Changed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private _uf As UserFields
    Private _types As RowSet

    Friend Sub New(c As Company, table As String)
        Me.C = c : Me.Table = table
    End Sub

    Private Function Types() As RowSet
        If _types Is Nothing Then _types = C.Query("SELECT * FROM [" & Table & "] WHERE 1=0")
        Return _types
    End Function

    Friend Function [Get](col As String) As Object
        Dim v As Object = Nothing
        Vals.TryGetValue(col, v)
        Dim i = Types().IndexOf(col)
        Dim t = If(i >= 0, Field.FieldTypeOf(Types().Types(i)), BoFieldTypes.db_Alpha)
        v = Field.NotNull(v, t)
        If TypeOf v Is Decimal Then v = CDbl(v)
        Return v
    End Function

    Friend Sub [Set](col As String, v As Object)
        Vals(col) = v : Changed.Add(col)
    End Sub

    Friend ReadOnly Property UserFields As UserFields
        Get
            If _uf Is Nothing Then
                Dim l As New List(Of Field)
                Dim r = Types()
                For i As Integer = 0 To r.Names.Count - 1
                    If r.Names(i).StartsWith("U_", StringComparison.OrdinalIgnoreCase) Then
                        Dim v As Object = Nothing
                        Vals.TryGetValue(r.Names(i), v)
                        l.Add(New Field(C, Table, r.Names(i), Field.FieldTypeOf(r.Types(i)), v))
                    End If
                Next
                _uf = New UserFields(New Fields(l))
            End If
            Return _uf
        End Get
    End Property

    Friend Function Load(where As String, ParamArray args() As Object) As Boolean
        Dim r = C.Query("SELECT * FROM [" & Table & "] WHERE " & where, args)
        Vals.Clear() : Changed.Clear() : _uf = Nothing
        If r.Rows.Count = 0 Then Return False
        For i As Integer = 0 To r.Names.Count - 1
            Vals(r.Names(i)) = r.Rows(0)(i)
        Next
        Return True
    End Function

    ' Columns to write: changed ones and changed user fields, values fitted to the column type.
    Private Function Pending() As List(Of KeyValuePair(Of String, Object))
        If _uf IsNot Nothing Then
            For Each f As Field In _uf.Fields
                If f.Changed Then [Set](f.Name, f.Value) : f.Changed = False
            Next
        End If
        Dim l As New List(Of KeyValuePair(Of String, Object))
        Dim r = Types()
        For Each col In Changed
            Dim i = r.IndexOf(col)
            If i < 0 Then Continue For
            Dim v = Vals(col)
            If TypeOf v Is [Enum] Then v = CInt(v)
            If TypeOf v Is String AndAlso CStr(v) = "" AndAlso r.Types(i) IsNot GetType(String) Then v = DBNull.Value
            If TypeOf v Is String AndAlso r.Types(i) Is GetType(DateTime) Then v = CDate(v)
            If TypeOf v Is Date AndAlso Field.FieldTypeOf(r.Types(i)) = BoFieldTypes.db_Numeric Then v = CDate(v).Hour * 100 + CDate(v).Minute
            If TypeOf v Is Boolean Then v = If(CBool(v), "Y", "N")
            l.Add(New KeyValuePair(Of String, Object)(r.Names(i), v))
        Next
        Return l
    End Function

    Friend Sub Insert()
        Dim l = Pending()
        Dim sql = "INSERT INTO [" & Table & "] (" & String.Join(",", l.Select(Function(p) "[" & p.Key & "]")) & ") VALUES (" &
                  String.Join(",", l.Select(Function(p, i) "@p" & i)) & ")"
        C.Exec(sql, l.Select(Function(p) p.Value).ToArray())
        Changed.Clear()
    End Sub

    Friend Sub Update(where As String, ParamArray args() As Object)
        Dim l = Pending()
        If l.Count = 0 Then Return
        Dim all As New List(Of Object)(args)
        Dim sets = String.Join(",", l.Select(Function(p, i) "[" & p.Key & "]=@p" & (args.Length + i)))
        all.AddRange(l.Select(Function(p) p.Value))
        C.Exec("UPDATE [" & Table & "] SET " & sets & " WHERE " & where, all.ToArray())
        Changed.Clear()
    End Sub
End Class

Public Class UserFields
    Private ReadOnly _f As Fields

    Friend Sub New(f As Fields)
        _f = f
    End Sub

    Public ReadOnly Property Fields As Fields
        Get
            Return _f
        End Get
    End Property
End Class
