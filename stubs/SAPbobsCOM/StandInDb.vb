' Stand-in for the ERP host's SQL server access: the one database module shared by the DI, UI and ADODB stand-ins.
Imports System.Text.RegularExpressions
Imports MySqlConnector

Public Module StandInDb
    Private _cs As String

    ' SDONE_DB setting (MySqlConnector string); tests may set their own database.
    Public Property ConnectionString As String
        Get
            If String.IsNullOrEmpty(_cs) Then
                _cs = Environment.GetEnvironmentVariable("SDONE_DB")
                If String.IsNullOrEmpty(_cs) Then _cs = "Server=127.0.0.1;Port=3307;Database=SBODEMO;User ID=root"
            End If
            Return _cs
        End Get
        Set(value As String)
            _cs = value
        End Set
    End Property

    ' Opens a new connection in MSSQL mode ([name] and "name" quote identifiers; a backslash is a plain character).
    Public Function Open() As MySqlConnection
        Dim b As New MySqlConnectionStringBuilder(ConnectionString)
        b.AllowUserVariables = True
        b.AllowZeroDateTime = False
        b.ConvertZeroDateTime = True
        b.NoBackslashEscapes = True
        Dim cn As New MySqlConnection(b.ConnectionString)
        cn.Open()
        Using cmd As New MySqlCommand("SET sql_mode='MSSQL,NO_BACKSLASH_ESCAPES'", cn)
            cmd.ExecuteNonQuery()
        End Using
        Return cn
    End Function

    Private Const O As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

    ' Rewrites only the T-SQL forms MariaDB rejects and the code sends; string literals (and "names" holding a ') stay untouched.
    Public Function Rewrite(sql As String) As String
        If String.IsNullOrEmpty(sql) Then Return sql
        Dim lits As New List(Of String)
        Dim s = Regex.Replace(Proc(sql), "N?'(?:[^']|'')*'|""[^""]*""", Function(m)
                                                         If m.Value.StartsWith("""") AndAlso Not m.Value.Contains("'") Then Return m.Value
                                                         lits.Add(m.Value)
                                                         Return ChrW(1) & (lits.Count - 1) & ChrW(2)
                                                     End Function)
        ' Declare @v as type / Set @v = x  ->  user variable
        s = Regex.Replace(s, "^\s*DECLARE\s+@\w+\s+(AS\s+)?\w+(\s*\([^)]*\))?[ \t]*", "", O Or RegexOptions.Multiline)
        s = Regex.Replace(s, "^(\s*SET\s+@\w+\s*=[^\r\n;]*)(\r?\n)", "$1;$2", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
        ' EXEC p a, b  ->  CALL p(a, b)
        s = Regex.Replace(s, "^\s*EXEC(?:UTE)?\s+(""[^""]+""|\[[^\]]+\]|[\w.]+)\s*(.*?)\s*;?\s*$", "CALL $1($2)", O)
        s = Regex.Replace(s, "\bisnull\s*\(", "IFNULL(", O)
        s = Regex.Replace(s, "\blen\s*\(", "CHAR_LENGTH(", O)
        s = Regex.Replace(s, "\bstuff\s*\(", "INSERT(", O)
        s = Regex.Replace(s, "\bDATEADD\s*\(\s*(\w+)\s*,", Function(m) "TIMESTAMPADD(" & DatePart(m.Groups(1).Value) & ",", O)
        s = Regex.Replace(s, "\bCONVERT\s*\(\s*N?VARCHAR\s*(\(\s*\d+\s*\))?\s*,([^,()]+(\([^()]*\))?),\s*112\s*\)", "DATE_FORMAT($2, '%Y%m%d')", O)
        s = Regex.Replace(s, "\bAS\s+N?VARCHAR\s*\(\s*(\d+)\s*\)", "AS CHAR($1)", O)
        s = Regex.Replace(s, "\bAS\s+(N?VARCHAR|NTEXT)\b", "AS CHAR", O)
        s = Regex.Replace(s, "\bAS\s+NUMERIC\s*\(", "AS DECIMAL(", O)
        s = Regex.Replace(s, "\bCOLLATE\s+\w+_CS_AS\b", "COLLATE utf8mb4_bin", O)
        ' isnumeric(x)  ->  x matches a number
        Dim m2 = Regex.Match(s, "\bisnumeric\s*\(", O)
        While m2.Success
            Dim e = CloseOf(s, m2.Index + m2.Length)
            s = s.Substring(0, m2.Index) & "((" & s.Substring(m2.Index + m2.Length, e - m2.Index - m2.Length) & ") REGEXP '^[[:space:]]*[-+]?([0-9]+[.]?[0-9]*|[.][0-9]+)[[:space:]]*$')" & s.Substring(e + 1)
            m2 = Regex.Match(s, "\bisnumeric\s*\(", O)
        End While
        ' string + string  ->  string || string (a literal or a CAST to text on one side)
        s = Regex.Replace(s, "(\u0002|\bAS\s+CHAR(\(\d+\))?\s*\))\s*\+", "$1 ||", O)
        s = Regex.Replace(s, "\+\s*(N?\u0001)", "|| $1", O)
        ' SELECT cols FROM "fn"(args), a table function (a procedure here)  ->  CALL "fn"(args)
        s = Regex.Replace(s, "^\s*SELECT\s.*?\sFROM\s+(""[^""]+""|\w+)\s*\(([^()]*)\)\s*;?\s*$", "CALL $1($2)", O)
        ' UPDATE a SET ... FROM t a JOIN ... WHERE ...  ->  UPDATE t a JOIN ... SET ... WHERE ...
        Dim u = Regex.Match(s, "^\s*UPDATE\s+\S+\s+SET\s", O)
        If u.Success Then
            Dim f = TopLevel(s, "FROM", u.Length)
            If f > 0 Then
                Dim w = TopLevel(s, "WHERE", f)
                If w < 0 Then w = s.Length
                s = "UPDATE " & s.Substring(f + 4, w - f - 4).Trim() & " SET " & s.Substring(u.Length, f - u.Length).Trim() & " " & s.Substring(w)
            End If
        End If
        Return Regex.Replace(s, "\u0001(\d+)\u0002", Function(m) lits(CInt(m.Groups(1).Value)))
    End Function

    ' CREATE|ALTER PROCEDURE p(@a t, ..) AS BEGIN .. END, one statement a line, IF takes one statement or BEGIN .. END
    '   ->  CREATE OR REPLACE PROCEDURE p(v_a t, ..) BEGIN .. END (DECLARE v_x t; IF .. THEN .. END IF; SELECT x INTO v_a FROM ..)
    Private Function Proc(sql As String) As String
        Dim h = Regex.Match(sql, "^\s*(?:CREATE|ALTER)\s+PROCEDURE\s+([^\s(]+)\s*\((.*?)\)\s*AS\s+BEGIN\b", O)
        If Not h.Success Then Return sql
        Dim vars = Function(x As String) Regex.Replace(x, "(?<![\w\[""@])@(\w+)", "v_$1")
        Dim sb As New Text.StringBuilder("CREATE OR REPLACE PROCEDURE " & h.Groups(1).Value & "(" & vars(h.Groups(2).Value) & ")" & vbLf & "BEGIN" & vbLf)
        Dim blocks As New Stack(Of String), pendingIf As Boolean
        blocks.Push("END")
        For Each raw In Regex.Replace(sql.Substring(h.Length), "^\s*--[^\n]*", "", RegexOptions.Multiline).Split({vbCrLf, vbLf}, StringSplitOptions.None)
            Dim l = vars(raw).Trim
            If l = "" Then
            ElseIf Regex.IsMatch(l, "^BEGIN$", O) Then
                If Not pendingIf Then sb.AppendLine("BEGIN")
                blocks.Push(If(pendingIf, "END IF;", "END;"))
                pendingIf = False
            ElseIf Regex.IsMatch(l, "^END$", O) Then
                sb.AppendLine(blocks.Pop())
                If blocks.Count = 0 Then Exit For
            ElseIf Regex.IsMatch(l, "^IF\s", O) Then
                sb.AppendLine(l & " THEN")
                pendingIf = True
            Else
                l = Regex.Replace(l, "^DECLARE\s+(\w+)\s+AS\s", "DECLARE $1 ", O)
                Dim m = Regex.Match(l, "^SELECT\s+(v_\w+\s*=.+?)\s+(FROM\s.+)$", O)
                If m.Success Then
                    Dim items As New List(Of String), a = m.Groups(1).Value, d = 0, st = 0
                    For k = 0 To a.Length
                        If k = a.Length OrElse (d = 0 AndAlso a(k) = ","c) Then items.Add(a.Substring(st, k - st)) : st = k + 1 : Continue For
                        If a(k) = "("c Then d += 1
                        If a(k) = ")"c Then d -= 1
                    Next
                    l = "SELECT " & String.Join(", ", items.Select(Function(x) x.Substring(x.IndexOf("="c) + 1).Trim)) &
                        " INTO " & String.Join(", ", items.Select(Function(x) x.Substring(0, x.IndexOf("="c)).Trim)) & " " & m.Groups(2).Value
                End If
                sb.AppendLine(l & ";")
                If pendingIf Then sb.AppendLine("END IF;")
                pendingIf = False
            End If
        Next
        Return sb.ToString
    End Function

    Private Function DatePart(p As String) As String
        Select Case p.ToLower()
            Case "d", "dd", "day" : Return "DAY"
            Case "m", "mm", "month" : Return "MONTH"
            Case "yy", "yyyy", "year" : Return "YEAR"
        End Select
        Return p
    End Function

    ' Index of the parenthesis closing the group open at start (or the end of the text).
    Private Function CloseOf(s As String, start As Integer) As Integer
        Dim depth = 0
        For i = start To s.Length - 1
            If s(i) = "("c Then depth += 1
            If s(i) = ")"c Then
                If depth = 0 Then Return i
                depth -= 1
            End If
        Next
        Return s.Length
    End Function

    ' Position of a keyword outside parentheses, from start on; -1 if none.
    Private Function TopLevel(s As String, word As String, start As Integer) As Integer
        Dim depth = 0
        For i = start To s.Length - word.Length
            If s(i) = "("c Then depth += 1
            If s(i) = ")"c Then depth -= 1
            If depth = 0 AndAlso String.Compare(s, i, word, 0, word.Length, True) = 0 AndAlso (i = 0 OrElse Not Char.IsLetterOrDigit(s(i - 1))) AndAlso
               (i + word.Length = s.Length OrElse Not Char.IsLetterOrDigit(s(i + word.Length))) Then Return i
        Next
        Return -1
    End Function
End Module
