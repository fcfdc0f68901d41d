' Database access of the library: SQL on the connected company, each value bound as a literal of its own type.
Friend Module Db

    Friend ReadOnly Property Comp As SAPbobsCOM.Company
        Get
            Return IXVINOR_SBOClass.SBOTools.SBOcomp
        End Get
    End Property

    ' {0}, {1}... in text take the values in order.
    Friend Function Sql(text As String, ParamArray values() As Object) As String
        If values Is Nothing OrElse values.Length = 0 Then Return text
        Return String.Format(CultureInfo.InvariantCulture, text, values.Select(Function(v) CObj(Lit(v))).ToArray())
    End Function

    ' Nothing and dates before 1901 (the host's empty date) give NULL; Boolean gives 'Y'/'N'.
    Friend Function Lit(v As Object) As String
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return "NULL"
        If TypeOf v Is Date Then
            If CDate(v).Year < 1901 Then Return "NULL"
            Return "'" & CDate(v).ToString("yyyyMMdd", CultureInfo.InvariantCulture) & "'"
        End If
        If TypeOf v Is Boolean Then Return If(CBool(v), "'Y'", "'N'")
        If TypeOf v Is TimeSpan Then Return "'" & CType(v, TimeSpan).ToString("hh\:mm\:ss") & "'"
        If TypeOf v Is String OrElse TypeOf v Is Char Then Return "'" & v.ToString.Replace("'", "''") & "'"
        Return Convert.ToDecimal(v, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
    End Function

    Friend Function Rows(text As String, ParamArray values() As Object) As List(Of Dictionary(Of String, Object))
        Dim rs As SAPbobsCOM.Recordset = Comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery(Sql(text, values))
        Dim l As New List(Of Dictionary(Of String, Object))
        While Not rs.EoF
            Dim r As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 0 To rs.Fields.Count - 1
                r(rs.Fields.Item(i).Name) = rs.Fields.Item(i).Value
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
        Dim rs As SAPbobsCOM.Recordset = Comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery(Sql(text, values))
    End Sub

    ' Fills a grid's data table with the rows of the query.
    Friend Sub ToGrid(grid As SAPbouiCOM.Grid, text As String, ParamArray values() As Object)
        grid.DataTable.ExecuteQuery(Sql(text, values))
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
        Dim names As New List(Of String), vals As New List(Of String)
        For i As Integer = 0 To cols.Length - 1 Step 2
            names.Add("""" & CStr(cols(i)) & """")
            vals.Add(Lit(cols(i + 1)))
        Next
        Exec("INSERT INTO """ & table & """ (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", vals) & ")")
    End Sub

    ' Updates the row of that Code: cols holds the column names and values in pairs.
    Friend Sub UpdateRow(table As String, code As String, cols As List(Of Object))
        Dim sets As New List(Of String)
        For i As Integer = 0 To cols.Count - 1 Step 2
            sets.Add("""" & CStr(cols(i)) & """ = " & Lit(cols(i + 1)))
        Next
        Exec("UPDATE """ & table & """ SET " & String.Join(", ", sets) & " WHERE ""Code"" = " & Lit(code))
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
