' Stand-in for the ERP client: its reads of the database (through the DI stand-in's StandInDb) and value formats.
Imports System.Globalization
Imports MySqlConnector

Friend Module Db
    Friend Function Query(sql As String, Optional ps As List(Of Object) = Nothing) As System.Data.DataTable
        Host.Stir()
        Threading.Interlocked.Increment(Host.Inflight)
        Try
            Return Run(sql, ps)
        Finally
            Threading.Interlocked.Decrement(Host.Inflight)
            Host.Stir()
        End Try
    End Function
    Private Function Run(sql As String, ps As List(Of Object)) As System.Data.DataTable
        Dim t As New System.Data.DataTable
        Using cn As MySqlConnection = SAPbobsCOM.StandInDb.Open()
            Using cmd As New MySqlCommand(SAPbobsCOM.StandInDb.Rewrite(sql), cn)
                If ps IsNot Nothing Then
                    For i As Integer = 0 To ps.Count - 1
                        cmd.Parameters.AddWithValue("@c" & i, ps(i))
                    Next
                End If
                Using r As MySqlDataReader = cmd.ExecuteReader
                    For i As Integer = 0 To r.FieldCount - 1
                        Dim n As String = r.GetName(i), k As Integer = 1
                        While t.Columns.Contains(n)
                            k += 1 : n = r.GetName(i) & k
                        End While
                        Dim ty As Type = r.GetFieldType(i)
                        If ty Is GetType(Int64) OrElse ty Is GetType(Int16) OrElse ty Is GetType(Byte) OrElse ty Is GetType(SByte) OrElse ty Is GetType(UInt32) OrElse ty Is GetType(UInt16) OrElse ty Is GetType(Boolean) Then ty = GetType(Integer)
                        If ty Is GetType(Decimal) OrElse ty Is GetType(Single) OrElse ty Is GetType(UInt64) Then ty = GetType(Double)
                        If ty IsNot GetType(Integer) AndAlso ty IsNot GetType(Double) AndAlso ty IsNot GetType(DateTime) Then ty = GetType(String)
                        t.Columns.Add(n, ty)
                    Next
                    While r.Read
                        Dim row As System.Data.DataRow = t.NewRow
                        For i As Integer = 0 To r.FieldCount - 1
                            If r.IsDBNull(i) Then Continue For
                            Dim v As Object = r.GetValue(i)
                            If TypeOf v Is Byte() Then v = Text.Encoding.UTF8.GetString(CType(v, Byte()))
                            row(i) = If(t.Columns(i).DataType Is GetType(String), Convert.ToString(v, CultureInfo.InvariantCulture), Convert.ChangeType(v, t.Columns(i).DataType, CultureInfo.InvariantCulture))
                        Next
                        t.Rows.Add(row)
                    End While
                End Using
            End Using
        End Using
        Return t
    End Function
End Module

Friend Module Conv
    ' The client's text form of a value: dates yyyyMMdd, numbers with a dot.
    Friend Function ToText(o As Object) As String
        If o Is Nothing OrElse IsDBNull(o) Then Return ""
        If TypeOf o Is DateTime Then Return CDate(o).ToString("yyyyMMdd")
        If TypeOf o Is Double OrElse TypeOf o Is Decimal OrElse TypeOf o Is Single Then Return Convert.ToDouble(o).ToString(CultureInfo.InvariantCulture)
        If TypeOf o Is Boolean Then Return If(CBool(o), "Y", "N")
        Return o.ToString
    End Function
    Friend Function ParseDate(s As String, ByRef d As DateTime) As Boolean
        Return DateTime.TryParseExact(s, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) OrElse DateTime.TryParseExact(s, DateFmt, CultureInfo.InvariantCulture, DateTimeStyles.None, d) OrElse DateTime.TryParse(s, d) OrElse DateTime.TryParse(s, CultureInfo.GetCultureInfo("fr-FR"), DateTimeStyles.None, d)
    End Function
    Friend Function Norm(s As String, isDate As Boolean) As String
        If s Is Nothing Then Return ""
        Dim d As DateTime
        If isDate AndAlso s <> "" AndAlso ParseDate(s, d) Then Return d.ToString("yyyyMMdd")
        Return s
    End Function
    Private _fmtCs As String, _fmt As String
    ' The company's date display format (OADM.DateFormat, DateSep), as the client shows and reads dates.
    Private Function DateFmt() As String
        If _fmtCs <> SAPbobsCOM.StandInDb.ConnectionString Then
            Dim t As System.Data.DataTable = Db.Query("SELECT DateFormat, DateSep FROM OADM")
            _fmt = "dd/MM/yyyy"
            If t.Rows.Count > 0 Then _fmt = {"dd/MM/yy", "dd/MM/yyyy", "MM/dd/yy", "MM/dd/yyyy", "yyyy/MM/dd", "dd/MMMM/yyyy", "yy/MM/dd"}(CInt(t.Rows(0)(0))).Replace("/", "'" & t.Rows(0)(1).ToString & "'")
            _fmtCs = SAPbobsCOM.StandInDb.ConnectionString
        End If
        Return _fmt
    End Function
    ' What the user sees in a field (EditText.String).
    Friend Function Disp(s As String, isDate As Boolean) As String
        Dim d As DateTime
        If isDate AndAlso s <> "" AndAlso DateTime.TryParseExact(s, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d.ToString(DateFmt, CultureInfo.InvariantCulture)
        Return s
    End Function
    Friend Function FromText(o As Object, ty As Type) As Object
        If o Is Nothing OrElse IsDBNull(o) Then Return DBNull.Value
        If ty Is GetType(String) Then Return ToText(o)
        If TypeOf o Is String Then
            Dim s As String = CStr(o)
            If s = "" Then Return DBNull.Value
            If ty Is GetType(DateTime) Then
                Dim d As DateTime
                If ParseDate(s, d) Then Return d.Date
                Return DBNull.Value
            End If
            Return Convert.ChangeType(Double.Parse(s.Replace(",", "."), CultureInfo.InvariantCulture), ty)
        End If
        ' Date fields of the host hold the day only.
        If TypeOf o Is DateTime Then Return CDate(o).Date
        Return Convert.ChangeType(o, ty)
    End Function
End Module

Friend Module DbExec
    Friend Function Exec(sql As String, ps As List(Of Object)) As Integer
        Using cn As MySqlConnection = SAPbobsCOM.StandInDb.Open()
            Using cmd As New MySqlCommand(sql, cn)
                For i As Integer = 0 To ps.Count - 1
                    cmd.Parameters.AddWithValue("@c" & i, ps(i))
                Next
                Return cmd.ExecuteNonQuery
            End Using
        End Using
    End Function
End Module
