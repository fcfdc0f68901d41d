' Stand-in for the report renderer (the Crystal runtime) behind IXVINOR_CrystalInterface.
' A report file (.rpt) is a UTF-8 text file, one entry a line; blank lines and lines starting with # are skipped:
'   TITLE: <title>
'   PARAM: <name>; <String|Number|Date>[; optional]      (one line per parameter, in the order they are asked)
'   SQL:                                                  (last entry: all the following lines are the query)
' In the query {?name} stands for the parameter's value (sent as a query parameter). The query runs on the
' stand-in database (SAPbobsCOM.StandInDb), on the company database given by setLogon/setTrustedLogon.
' Preview writes <report folder>/<report name>.preview.txt listing the report, each parameter with its value,
' the columns and the rows of the query, and prints "REPORT PREVIEW: <that file>".

Public Class Renderer
    Implements ICrystalDefinition
    Private ReadOnly sApplication As String

    Public Sub New(ByVal pApplication As String)
        sApplication = pApplication
    End Sub

    Public Function loadreport(ByVal pFichier As String) As ICrystalReport Implements ICrystalDefinition.loadreport
        Return New Report(pFichier, sApplication)
    End Function
End Class

Public Class Report
    Implements ICrystalReport
    Private ReadOnly sFichier As String
    Private ReadOnly sApplication As String
    Private sTitre As String = ""
    Private ReadOnly sSQL As String
    Private sBase As String = ""
    Private ReadOnly noms As New List(Of String)
    Private ReadOnly types As New Dictionary(Of String, ICrystalReport.en_ParamType)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly optionnels As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly valeurs As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal pFichier As String, ByVal pApplication As String)
        sFichier = pFichier.Replace("\"c, IO.Path.DirectorySeparatorChar)
        sApplication = pApplication
        Dim sql As New Text.StringBuilder
        Dim enSQL As Boolean = False
        For Each ligne As String In IO.File.ReadAllLines(sFichier, Text.Encoding.UTF8)
            If enSQL Then sql.AppendLine(ligne) : Continue For
            Dim l As String = ligne.Trim
            If l = "" OrElse l.StartsWith("#") Then Continue For
            Dim p As Integer = l.IndexOf(":"c)
            Dim valeur As String = If(p < 0, "", l.Substring(p + 1).Trim)
            Select Case If(p < 0, l, l.Substring(0, p)).Trim.ToUpperInvariant
                Case "TITLE"
                    sTitre = valeur
                Case "PARAM"
                    Dim parts() As String = valeur.Split(";"c)
                    Dim nom As String = parts(0).Trim
                    noms.Add(nom)
                    types(nom) = [Enum].Parse(GetType(ICrystalReport.en_ParamType), "pt" & If(parts.Length > 1, parts(1).Trim, "String"), True)
                    If parts.Length > 2 AndAlso parts(2).Trim.ToLowerInvariant = "optional" Then optionnels.Add(nom)
                Case "SQL"
                    enSQL = True
                    sql.AppendLine(valeur)
                Case Else
                    Throw New FormatException(sFichier & " : ligne inconnue : " & ligne)
            End Select
        Next
        sSQL = sql.ToString.Trim
    End Sub

    Public ReadOnly Property Params As IEnumerable(Of String) Implements ICrystalReport.Params
        Get
            Return noms.ToArray
        End Get
    End Property

    Public ReadOnly Property ParamType(ByVal pNom As String) As ICrystalReport.en_ParamType Implements ICrystalReport.ParamType
        Get
            Return types(pNom)
        End Get
    End Property

    Public Property ParamValue(ByVal pNom As String) As Object Implements ICrystalReport.ParamValue
        Get
            Dim v As Object = Nothing
            valeurs.TryGetValue(pNom, v)
            Return v
        End Get
        Set(ByVal value As Object)
            If value IsNot Nothing Then
                Select Case types(pNom)
                    Case ICrystalReport.en_ParamType.ptString : value = CStr(value)
                    Case ICrystalReport.en_ParamType.ptNumber : value = CDbl(value)
                    Case ICrystalReport.en_ParamType.ptDate : value = CDate(value)
                End Select
            End If
            valeurs(pNom) = value
        End Set
    End Property

    Public Function IsOptionalParam(ByVal pNom As String) As Boolean Implements ICrystalReport.IsOptionalParam
        Return types.ContainsKey(pNom) AndAlso optionnels.Contains(pNom)
    End Function

    ''' <summary>
    ''' Stored but never read, so the connection-replacement mode has no effect on Preview.
    ''' </summary>
    Public Property ReplaceConType As ICrystalReport.en_ReplaceConType Implements ICrystalReport.ReplaceConType

    ' The server comes from the stand-in database setting; only the company database is taken.
    Public Sub setTrustedLogon(ByVal pServeur As String, ByVal pBase As String, ByVal pToutesTables As Boolean) Implements ICrystalReport.setTrustedLogon
        sBase = pBase
    End Sub

    ''' <summary>
    ''' Login, password and mode are ignored and the connection comes from
    ''' SAPbobsCOM.StandInDb.Open(), whereas Crystal logs on with the credentials given.
    ''' </summary>
    Public Sub setLogon(ByVal pServeur As String, ByVal pBase As String, ByVal pLogin As String, ByVal pMotDePasse As String, ByVal pMode As ICrystalReport.en_ModeCnx) Implements ICrystalReport.setLogon
        sBase = pBase
    End Sub

    ''' <summary>
    ''' pMode is ignored and no viewer opens; each call rewrites the same preview file, replacing
    ''' the previous one.
    ''' </summary>
    Public Sub Preview(ByVal pMode As Integer) Implements ICrystalReport.Preview
        Dim sortie As New Text.StringBuilder
        sortie.AppendLine("REPORT: " & sTitre)
        sortie.AppendLine("FILE: " & IO.Path.GetFileName(sFichier))
        sortie.AppendLine("APPLICATION: " & sApplication)
        For Each nom As String In noms
            sortie.AppendLine("PARAM: " & nom & " = " & Texte(ParamValue(nom)))
        Next
        Dim nb As Integer = 0
        Using cn As MySqlConnection = SAPbobsCOM.StandInDb.Open()
            If sBase <> "" AndAlso Not sBase.Equals(cn.Database, StringComparison.OrdinalIgnoreCase) Then cn.ChangeDatabase(sBase)
            Using cmd As New MySqlCommand("", cn)
                Dim sql As String = Text.RegularExpressions.Regex.Replace(sSQL, "\{\?([^}]+)\}",
                    Function(m)
                        Dim nomSql As String = "@rptp" & cmd.Parameters.Count
                        ' Each {?name} becomes its own query parameter, so a name used twice is
                        ' bound twice with the same value; an unset parameter, optional or not, is
                        ' sent as NULL, whereas Crystal asks for a required value before running.
                        cmd.Parameters.AddWithValue(nomSql, If(ParamValue(m.Groups(1).Value.Trim), DBNull.Value))
                        Return nomSql
                    End Function)
                cmd.CommandText = SAPbobsCOM.StandInDb.Rewrite(sql)
                Using rd As MySqlDataReader = cmd.ExecuteReader()
                    Dim cols(rd.FieldCount - 1) As String
                    For i As Integer = 0 To rd.FieldCount - 1
                        cols(i) = rd.GetName(i)
                    Next
                    sortie.AppendLine("COLUMNS: " & String.Join(" | ", cols))
                    While rd.Read()
                        For i As Integer = 0 To rd.FieldCount - 1
                            cols(i) = Texte(rd.GetValue(i))
                        Next
                        sortie.AppendLine("ROW: " & String.Join(" | ", cols))
                        nb += 1
                    End While
                End Using
            End Using
        End Using
        sortie.AppendLine("ROWS: " & nb)
        Dim fichier As String = IO.Path.ChangeExtension(sFichier, ".preview.txt")
        IO.File.WriteAllText(fichier, sortie.ToString, New Text.UTF8Encoding(False))
        Console.WriteLine("REPORT PREVIEW: " & fichier)
    End Sub

    Public Sub Dispose() Implements ICrystalReport.Dispose
        valeurs.Clear()
    End Sub

    Private Shared Function Texte(ByVal v As Object) As String
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return "(null)"
        If TypeOf v Is Date Then Return CDate(v).ToString(If(CDate(v).TimeOfDay.Ticks = 0, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"))
        Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
    End Function
End Class
