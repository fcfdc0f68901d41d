' General helpers: text, numbers and dates made safe for SQL, local per-user settings.
Imports System.IO
Imports System.Text.RegularExpressions

Public Module Objets

    Private Function Txt(pValue As Object) As String
        If pValue Is Nothing OrElse IsDBNull(pValue) Then Return ""
        Return CStr(pValue)
    End Function

    ' Text for an SQL literal: quotes doubled; pAddQuotes also puts it between quotes.
    Public Function StrClean(ByVal pValue As Object, Optional ByVal pAddQuotes As Boolean = False) As String
        ' Doubling each single quote is how SQL keeps a quote inside a literal: it's gives it''s,
        ' and with pAddQuotes 'it''s'.
        StrClean = Txt(pValue).Replace("'", "''")
        If pAddQuotes Then StrClean = "'" & StrClean & "'"
    End Function

    ' Number as SQL text (invariant, "." decimal); an empty value gives "0" when pEmptyAsZero.
    Public Function ValClean(ByVal pValue As Object, Optional ByVal pAddQuotes As Boolean = False, Optional ByVal pEmptyAsZero As Boolean = True) As String
        ' Whitespace-only input counts as empty; with pEmptyAsZero False the result is "", which
        ' pAddQuotes turns into ''.
        If Txt(pValue).Trim = "" Then
            ValClean = If(pEmptyAsZero, "0", "")
        ElseIf TypeOf pValue Is String Then
            ' Text goes through xVal, so either decimal separator is accepted, and "R" keeps the
            ' double's full precision: "1 234,5" gives 1234.5, while text that does not parse
            ' gives 0.
            ValClean = xVal(pValue).ToString("R", CultureInfo.InvariantCulture)
        Else
            ' Other values go through Decimal, whose invariant text never uses exponent notation;
            ' a value Decimal cannot hold makes Convert throw.
            ValClean = Convert.ToDecimal(pValue).ToString(CultureInfo.InvariantCulture)
        End If
        If pAddQuotes Then ValClean = "'" & ValClean & "'"
    End Function

    ''' <summary>
    ''' d is written even when False is returned; text is tried against the three fixed invariant
    ''' formats first, then against IsDate, which follows the current culture.
    ''' </summary>
    Private Function ToDate(pDate As Object, ByRef d As Date) As Boolean
        If TypeOf pDate Is Date Then
            d = CDate(pDate)
        ElseIf Not Date.TryParseExact(Txt(pDate).Trim, {"yyyyMMdd", "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
            If Not IsDate(pDate) Then Return False
            d = CDate(pDate)
        End If
        ' Date.MinValue, which is what a failed parse leaves, counts as no date.
        Return d <> Date.MinValue
    End Function

    ' Date as SQL literal text (yyyyMMdd [HH:mm:ss]); an empty date gives "" (NULL when pAddQuotes).
    Public Function Date2SQL(ByVal pDate As Object, Optional ByVal pWithTime As Boolean = False, Optional ByVal pAddQuotes As Boolean = False) As String
        Dim d As Date
        ' With pAddQuotes the empty case is the bare NULL keyword, so the result fits a statement
        ' either way.
        If Not ToDate(pDate, d) Then Return If(pAddQuotes, "NULL", "")
        Date2SQL = d.ToString(If(pWithTime, "yyyyMMdd HH:mm:ss", "yyyyMMdd"), CultureInfo.InvariantCulture)
        If pAddQuotes Then Date2SQL = "'" & Date2SQL & "'"
    End Function

    ' Keeps the digits and a leading "-"; optionally the decimal separators and the spaces.
    Public Function StrOnlyNums(ByVal pValue As Object, Optional ByVal pKeepDecimal As Boolean = False, Optional ByVal pKeepSpaces As Boolean = False, Optional ByVal pEmptyAsZero As Boolean = False) As String
        Dim sb As New Text.StringBuilder
        For Each c As Char In Txt(pValue)
            ' A minus is kept only as the first kept character, so "a-12" gives "-12" but "1-2"
            ' gives "12"; pKeepDecimal lets both "." and "," through.
            If Char.IsDigit(c) OrElse (c = "-"c AndAlso sb.Length = 0) OrElse (pKeepDecimal AndAlso (c = "."c OrElse c = ","c)) OrElse (pKeepSpaces AndAlso c = " "c) Then sb.Append(c)
        Next
        If sb.Length = 0 AndAlso pEmptyAsZero Then Return "0"
        Return sb.ToString
    End Function

    ' Text to number whatever the decimal separator ("," or "."); the last separator is the decimal one.
    Public Function xVal(ByVal pValue As Object) As Double
        Dim s As String = Txt(pValue).Replace(" ", "").Replace(ChrW(160), "")
        ' The separator that comes last is the decimal one and the other is dropped as grouping:
        ' "1.234,56" and "1,234.56" both become "1234.56", and "12,5" becomes "12.5".
        If s.LastIndexOf(","c) > s.LastIndexOf("."c) Then s = s.Replace(".", "").Replace(",", ".") Else s = s.Replace(",", "")
        Dim d As Double
        ' The result of TryParse is ignored, so unparseable text leaves d at 0.
        Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d)
        Return d
    End Function

    ''' <summary>
    ''' Serializes the read-modify-write of the settings files between threads of this process only.
    ''' </summary>
    Private ReadOnly SettingsLock As New Object

    Private Function SettingsFile(pApp As String) As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "IXVINOR", pApp & ".settings")
    End Function

    ' Lines "section<TAB>key<TAB>value", escaped.
    Private Function ReadSettings(pApp As String) As Dictionary(Of String, String)
        ' Keys are section and key joined by a tab and compared ignoring case; a later line with
        ' the same key overwrites an earlier one.
        Dim lst As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim f As String = SettingsFile(pApp)
        If File.Exists(f) Then
            For Each l As String In File.ReadAllLines(f)
                ' Saving escapes tabs and line breaks, which keeps each entry on one line of three
                ' parts; any other line is skipped.
                Dim p() As String = l.Split(ControlChars.Tab)
                If p.Length = 3 Then lst(Regex.Unescape(p(0)) & ControlChars.Tab & Regex.Unescape(p(1))) = Regex.Unescape(p(2))
            Next
        End If
        Return lst
    End Function

    Public Function LocalGetSetting(ByVal pApp As String, ByVal pSection As String, ByVal pKey As String, Optional ByVal pDefault As String = "") As String
        SyncLock SettingsLock
            Dim v As String = Nothing
            If ReadSettings(pApp).TryGetValue(pSection & ControlChars.Tab & pKey, v) Then Return v
            Return pDefault
        End SyncLock
    End Function

    Public Sub LocalSaveSetting(ByVal pApp As String, ByVal pSection As String, ByVal pKey As String, ByVal pValue As String)
        SyncLock SettingsLock
            ' The file is read again under the lock and rewritten whole, so other entries are
            ' kept; Nothing is stored as "", and the entry stays.
            Dim lst = ReadSettings(pApp)
            lst(pSection & ControlChars.Tab & pKey) = If(pValue, "")
            Dim f As String = SettingsFile(pApp)
            Directory.CreateDirectory(Path.GetDirectoryName(f))
            File.WriteAllLines(f, lst.Select(Function(kv) String.Join(ControlChars.Tab, kv.Key.Split(ControlChars.Tab).Select(Function(x) Regex.Escape(x))) & ControlChars.Tab & Regex.Escape(kv.Value)))
        End SyncLock
    End Sub

End Module
