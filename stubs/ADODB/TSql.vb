' Stand-in for the ADODB library (ADO): the T-SQL procedure form the add-on sends through ADO, turned into a MariaDB procedure.
Imports System.Text.RegularExpressions

Friend Module TSql
    Private Const I As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

    ' "CREATE|ALTER PROCEDURE p(@a t, ..) AS BEGIN .. END", one statement a line; IF takes one statement or BEGIN .. END.
    Friend Function Procedure(sql As String) As String
        Dim h = Regex.Match(sql, "^\s*(?:CREATE|ALTER)\s+PROCEDURE\s+([^\s(]+)\s*\((.*?)\)\s*AS\s+BEGIN\b", I)
        If Not h.Success Then Return sql
        Dim lits As New List(Of String)
        Dim body = Regex.Replace(Regex.Replace(sql.Substring(h.Length), "^\s*--[^\n]*", "", RegexOptions.Multiline), "N?'(?:[^']|'')*'", Function(m)
                                                                                   lits.Add(m.Value)
                                                                                   Return ChrW(1) & (lits.Count - 1) & ChrW(2)
                                                                               End Function)
        Dim sb As New Text.StringBuilder("CREATE OR REPLACE PROCEDURE " & h.Groups(1).Value & "(" & Vars(h.Groups(2).Value) & ")" & vbLf & "BEGIN" & vbLf)
        Dim blocks As New Stack(Of String)
        blocks.Push("END")
        Dim pendingIf As Boolean
        For Each raw In body.Split({vbCrLf, vbLf}, StringSplitOptions.None)
            Dim l = Vars(raw).Trim
            Dim m As Match
            If l = "" Then
            ElseIf Regex.IsMatch(l, "^BEGIN$", I) Then
                If Not pendingIf Then sb.AppendLine("BEGIN")
                blocks.Push(If(pendingIf, "END IF;", "END;"))
                pendingIf = False
            ElseIf Regex.IsMatch(l, "^END$", I) Then
                sb.AppendLine(blocks.Pop())
                If blocks.Count = 0 Then Exit For
            ElseIf Regex.IsMatch(l, "^IF\s", I) Then
                sb.AppendLine(l & " THEN")
                pendingIf = True
            Else
                m = Regex.Match(l, "^DECLARE\s+(\w+)\s+(?:AS\s+)?(.+)$", I)
                If m.Success Then
                    l = "DECLARE " & m.Groups(1).Value & " " & m.Groups(2).Value
                Else
                    m = Regex.Match(l, "^SELECT\s+(v_\w+\s*=.+?)\s+(FROM\s.+)$", I)
                    If m.Success Then
                        Dim items = SplitTop(m.Groups(1).Value)
                        l = "SELECT " & String.Join(", ", items.Select(Function(x) x.Substring(x.IndexOf("="c) + 1).Trim)) &
                            " INTO " & String.Join(", ", items.Select(Function(x) x.Substring(0, x.IndexOf("="c)).Trim)) & " " & m.Groups(2).Value
                    End If
                End If
                sb.AppendLine(l & ";")
                If pendingIf Then sb.AppendLine("END IF;")
                pendingIf = False
            End If
        Next
        Return Regex.Replace(sb.ToString, "\u0001(\d+)\u0002", Function(x) lits(CInt(x.Groups(1).Value)))
    End Function

    ' @name -> v_name (not in [..] or "..").
    Private Function Vars(s As String) As String
        Return Regex.Replace(s, "(?<![\w\[""@])@(\w+)", "v_$1")
    End Function

    ' Splits at the commas outside parentheses.
    Private Function SplitTop(s As String) As List(Of String)
        Dim r As New List(Of String)
        Dim depth = 0, start = 0
        For k = 0 To s.Length - 1
            If s(k) = "("c Then depth += 1
            If s(k) = ")"c Then depth -= 1
            If s(k) = ","c AndAlso depth = 0 Then
                r.Add(s.Substring(start, k - start))
                start = k + 1
            End If
        Next
        r.Add(s.Substring(start))
        Return r
    End Function
End Module
