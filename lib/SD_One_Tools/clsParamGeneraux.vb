' The add-on's general settings: the single row of @IXVINOR_PARAMGENERAUX (the first by Code).
Public Class clsParamGeneraux

    ''' <summary>
    ''' Settings table, read whole through Params.
    ''' </summary>
    Private Const T As String = "@IXVINOR_PARAMGENERAUX"

    ' User data sources of the settings form (frmParamGen) and the field each one holds.
    Private Shared ReadOnly FormFields(,) As String = {
        {"CheminRpt", "CheminRPT"}, {"RechAv", "RechercheAv"}, {"NbNiv", "NbNiveau"}, {"RepScan", "RepScan"},
        {"CtrVente", "CtrVente"}, {"ManDoss", "ManDoss"}, {"AchSto", "AchSto"}, {"Frais", "Frais"},
        {"ActClot", "ActClot"}, {"ActCour", "ActCour"}, {"DefReg", "DefaultReg"}, {"TimeRegr", "TimeRegr"},
        {"ValConso", "ValoConso"}, {"SpecRegrA", "SpecRegrActif"}, {"SpecRegrN", "SpecRegrName"},
        {"SpecRegrZ", "SpecRegrZU"}, {"SpecRegrS", "SpecRegrSQL"}, {"SerieMod", "SerieModele"},
        {"ASSVCSQL", "ASSVCSQL"}, {"AVC_BLK", "ASSVC_BLKLID"}, {"AVC_TYPE", "ASSVC_AUTOTYPE"},
        {"AVC_RECOD", "ASSVC_RECOD"}, {"AVC_RSQL", "ASSVC_RECODSQL"}, {"AVC_RZU", "ASSVC_RECODZU"},
        {"MargeISupA", "MargeISupA"}, {"MargeISupN", "MargeISupN"}, {"MargeISupR", "MargeISupR"}}

    ' The settings row, Nothing when there is none.
    Private Shared Function Params() As Dictionary(Of String, Object)
        ' If several rows exist, the lowest Code wins. The query runs again on each call, so a
        ' property that reads several fields issues several queries.
        Return Row("SELECT * FROM """ & T & """ ORDER BY ""Code""")
    End Function

    Private Shared Function P(field As String) As String
        Dim r = Params()
        ' With no settings row, or no such column, the result is "", so the flag tests below read
        ' as off.
        If r Is Nothing OrElse Not r.ContainsKey("U_" & field) Then Return ""
        Return Txt(r("U_" & field))
    End Function

    Public Class clsDossierParams
        Public Property isDefined As Boolean
        Public Property AchSto As Boolean
        Public Property Frais As Boolean
        Public Property ActClot As Boolean
        Public Property ActCour As Boolean
    End Class

    Public Class clsMargeDossierParams
        Public Property isDefined As Boolean
        Public Property MargeISupN As String = ""
        Public Property MargeISupR As String = ""
    End Class

    Public Class clsAssistantValidationCommandeParams
        Public Property isDefined As Boolean
        Public Property Bloque_commande_prospect As Boolean
        Public Property Retype_prospect As Boolean
        Public Property Recode_prospect As Boolean
        Public Property Recode_prospect_SQL As String = ""
    End Class

    ''' <summary>
    ''' Text of the column, or "" when there is no row or no such column.
    ''' </summary>
    Public Shared ReadOnly Property CheminRPT As String
        Get
            Return P("CheminRPT")
        End Get
    End Property

    Public Shared ReadOnly Property RepScan As String
        Get
            Return P("RepScan")
        End Get
    End Property

    Public Shared ReadOnly Property SerieModele As String
        Get
            Return P("SerieModele")
        End Get
    End Property

    Public Shared ReadOnly Property ASSVCSQL As String
        Get
            Return P("ASSVCSQL")
        End Get
    End Property

    Public Shared ReadOnly Property ASSVC_RECODZU As String
        Get
            Return P("ASSVC_RECODZU")
        End Get
    End Property

    Public Shared ReadOnly Property DefaultReg As String
        Get
            Return P("DefaultReg")
        End Get
    End Property

    ' Specific grouping field and its lookup query, only while the grouping is active.
    Public Shared ReadOnly Property SpecRegrZU As String
        Get
            ' Exact "Y" only: "y" or " Y" counts as off, because there is no trim or case change
            ' here.
            Return If(P("SpecRegrActif") = "Y", P("SpecRegrZU"), "")
        End Get
    End Property

    Public Shared ReadOnly Property SpecRegrSQL As String
        Get
            Return If(P("SpecRegrActif") = "Y", P("SpecRegrSQL"), "")
        End Get
    End Property

    ' Levels of the advanced item search, -1 when the search is off.
    Public Shared ReadOnly Property NbNiveau As Integer
        Get
            ' Example: RechercheAv "Y" and NbNiveau "3" give 3; an empty NbNiveau gives 0.
            If P("RechercheAv") <> "Y" Then Return -1
            Return CInt(Num(P("NbNiveau")))
        End Get
    End Property

    ' Case-file codes typed by hand rather than numbered by department.
    Public Shared ReadOnly Property isManualDossier As Boolean
        Get
            Return P("ManDoss") = "Y"
        End Get
    End Property

    Public Shared ReadOnly Property DossiersParams As clsDossierParams
        Get
            Dim r = Params()
            ' With no row, isDefined and every flag stay False. YN trims and ignores case, so " y"
            ' counts as true. Unlike P, a missing column throws.
            If r Is Nothing Then Return New clsDossierParams
            Return New clsDossierParams With {.isDefined = True, .AchSto = YN(r("U_AchSto")), .Frais = YN(r("U_Frais")),
                                              .ActClot = YN(r("U_ActClot")), .ActCour = YN(r("U_ActCour"))}
        End Get
    End Property

    ' Extra margin indicator: defined when active and given a formula.
    Public Shared ReadOnly Property MargeDossierParams As clsMargeDossierParams
        Get
            Dim m As New clsMargeDossierParams
            ' Example: active "Y" with a blank or whitespace-only formula gives isDefined False
            ' and empty strings.
            If P("MargeISupA") = "Y" AndAlso P("MargeISupR").Trim <> "" Then
                m.isDefined = True : m.MargeISupN = P("MargeISupN") : m.MargeISupR = P("MargeISupR")
            End If
            Return m
        End Get
    End Property

    Public Shared ReadOnly Property AssistantValidationCommandeParams As clsAssistantValidationCommandeParams
        Get
            Dim r = Params()
            ' With no row, isDefined stays False, every flag is False and the SQL is "".
            If r Is Nothing Then Return New clsAssistantValidationCommandeParams
            Return New clsAssistantValidationCommandeParams With {.isDefined = True, .Bloque_commande_prospect = YN(r("U_ASSVC_BLKLID")),
                .Retype_prospect = YN(r("U_ASSVC_AUTOTYPE")), .Recode_prospect = YN(r("U_ASSVC_RECOD")), .Recode_prospect_SQL = Txt(r("U_ASSVC_RECODSQL"))}
        End Get
    End Property

    ' Fills the form's user data sources (those it has, see FormFields) from the settings row, if any.
    Public Shared Sub LoadDataInFormDataSource(pFormUID As String)
        Dim uds = IXVINOR_SBOClass.SBOTools.SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources
        Dim r = Params()
        If r Is Nothing Then Exit Sub
        For i As Integer = 0 To FormFields.GetLength(0) - 1
            Dim ds As SAPbouiCOM.UserDataSource
            Try
                ' Item throws for a data source the form lacks; that entry is skipped.
                ds = uds.Item(FormFields(i, 0))
            Catch
                Continue For
            End Try
            ' A column missing from the row leaves the data source unchanged.
            If r.ContainsKey("U_" & FormFields(i, 1)) Then ds.ValueEx = Txt(r("U_" & FormFields(i, 1)))
        Next
    End Sub

    ' Writes the form's user data sources back to the settings row (created as Code "1" if missing).
    Public Shared Sub UpdateWithFormData(pFormUID As String)
        Dim uds = IXVINOR_SBOClass.SBOTools.SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources
        Dim l As New List(Of Object)
        For i As Integer = 0 To FormFields.GetLength(0) - 1
            Dim v As String
            Try
                v = uds.Item(FormFields(i, 0)).ValueEx
            Catch
                Continue For
            End Try
            Dim f As String = FormFields(i, 1)
            ' These two are stored as integers. Blank input is skipped, which keeps the stored
            ' value on update. "2,5" goes through Num to 2.5, and CInt rounds it to 2.
            If f = "NbNiveau" OrElse f = "ValoConso" Then
                If v.Trim = "" Then Continue For
                l.Add("U_" & f) : l.Add(CInt(Num(v)))
            Else
                l.Add("U_" & f) : l.Add(v)
            End If
        Next
        Dim r = Params()
        If r Is Nothing Then
            ' The first save creates the row with Code and Name both "1".
            l.InsertRange(0, {"Code", "1", "Name", "1"})
            Insert(T, l.ToArray())
        ElseIf l.Count > 0 Then
            UpdateRow(T, Txt(r("Code")), l)
        End If
    End Sub
End Class
