' Database access of the library: SQL on the connected company's ADO connection, each value a parameter (?).
Friend Module Db

    Friend ReadOnly Property Comp As SAPbobsCOM.Company
        Get
            Return IXVINOR_SBOClass.SBOTools.SBOcomp
        End Get
    End Property

    ' The ? in text take the values in order.
    Friend Function Query(text As String, values() As Object) As ADODB.Recordset
        Return IXVINOR_SBOClass.SBOTools.Query(text, values.Select(AddressOf Param).ToArray())
    End Function

    ' Nothing and dates before 1901 (the host's empty date) give NULL; Boolean gives 'Y'/'N'.
    Friend Function Param(v As Object) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull OrElse (TypeOf v Is Date AndAlso CDate(v).Year < 1901) Then Return DBNull.Value
        If TypeOf v Is Boolean Then Return If(CBool(v), "Y", "N")
        Return v
    End Function

    Friend Function Rows(text As String, ParamArray values() As Object) As List(Of Dictionary(Of String, Object))
        Dim rs As ADODB.Recordset = Query(text, values)
        Dim l As New List(Of Dictionary(Of String, Object))
        While Not rs.EOF
            Dim r As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 0 To rs.Fields.Count - 1
                r(rs.Fields(i).Name) = rs.Fields(i).Value
            Next
            l.Add(r)
            rs.MoveNext()
        End While
        Return l
    End Function

    Friend Function Row(text As String, ParamArray values() As Object) As Dictionary(Of String, Object)
        Dim l = Rows(text, values)
        If l.Count = 0 Then Return Nothing
        Return l(0)
    End Function

    Friend Sub Exec(text As String, ParamArray values() As Object)
        Query(text, values)
    End Sub

    ' Fills a grid's data table with the rows of the query.
    Friend Sub ToGrid(grid As SAPbouiCOM.Grid, text As String, ParamArray values() As Object)
        IXVINOR_SBOClass.SBOTools.UI.Grid.LoadFromRecordset(grid.DataTable, Query(text, values))
        If grid.DataTable.Rows.Count = 0 Then grid.DataTable.Rows.Add() ' as a query with no result leaves one empty row
    End Sub

    ' Next free numeric Code of a user table (1 when it is empty).
    Friend Function NextCode(table As String) As Integer
        Dim m, n As Long
        For Each r In Rows("SELECT ""Code"" FROM """ & table & """")
            If Long.TryParse(Txt(r("Code")), n) AndAlso n > m Then m = n
        Next
        Return CInt(m + 1)
    End Function

    ' Inserts a row: cols holds the column names and values in pairs.
    Friend Sub Insert(table As String, ParamArray cols() As Object)
        Dim names As New List(Of String), vals As New List(Of Object)
        For i As Integer = 0 To cols.Length - 1 Step 2
            names.Add("""" & CStr(cols(i)) & """")
            vals.Add(cols(i + 1))
        Next
        Exec("INSERT INTO """ & table & """ (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", names.Select(Function(n) "?")) & ")", vals.ToArray())
    End Sub

    ' Updates the row of that Code: cols holds the column names and values in pairs.
    Friend Sub UpdateRow(table As String, code As String, cols As List(Of Object))
        Dim sets As New List(Of String), vals As New List(Of Object)
        For i As Integer = 0 To cols.Count - 1 Step 2
            sets.Add("""" & CStr(cols(i)) & """ = ?")
            vals.Add(cols(i + 1))
        Next
        vals.Add(code)
        Exec("UPDATE """ & table & """ SET " & String.Join(", ", sets) & " WHERE ""Code"" = ?", vals.ToArray())
    End Sub

    Friend Function Txt(v As Object) As String
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return ""
        Return v.ToString
    End Function

    Friend Function Num(v As Object) As Double
        Dim s As String = Txt(v)
        If s = "" Then Return 0
        If TypeOf v Is String Then Return Double.Parse(s.Replace(",", "."), CultureInfo.InvariantCulture)
        Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
    End Function

    Friend Function Dat(v As Object) As Date
        If TypeOf v Is Date AndAlso CDate(v).Year > 1900 Then Return CDate(v)
        Return Nothing
    End Function

    Friend Function YN(v As Object) As Boolean
        Return Txt(v).Trim.ToUpper = "Y"
    End Function

    ' Only letters, digits and _ pass into a column name.
    Friend Function Ident(name As String) As String
        If name Is Nothing OrElse Not Text.RegularExpressions.Regex.IsMatch(name, "^[A-Za-z0-9_]+$") Then Throw New ArgumentException("Nom de champ invalide : " & name)
        Return name
    End Function
End Module
