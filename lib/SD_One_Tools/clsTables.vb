' The add-on's other user tables: case types, attachments, fees, task follow-up, quick-entry
' options, working hours, extra tabs and prints.

Public Module SDOneTools
    ' Width of the name fields of the settings (SpecRegrName, SpecRegrZU, MargeISupN).
    Public Const SIZENAME As Integer = 50
End Module

Public Class clsDossierType
    ' Case types, code -> name (@IXVINOR_DOSSIERSTYPE).
    Public Shared Function DossierTypes() As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For Each r In Rows("SELECT ""Code"", ""Name"" FROM ""@IXVINOR_DOSSIERSTYPE"" ORDER BY ""Code""")
            d(Txt(r("Code"))) = Txt(r("Name"))
        Next
        Return d
    End Function
End Class

Public Class clsDossierPJ
    Public Shared Sub ToGridSAP(pGrid As SAPbouiCOM.Grid, pDossier As String)
        ToGrid(pGrid, "SELECT ""Code"", ""Name"", ""U_Dossier"", ""U_FileName"" AS ""Nom Fichier"", ""U_FileExt"" AS ""Extension"", " &
               """U_FileAccess"" AS ""Chemin"" FROM ""@IXVINOR_DOSSIER_PJ"" WHERE ""U_Dossier"" = ? ORDER BY ""Code""", pDossier)
    End Sub

    Public Shared Function GetNextCode() As Integer
        Return NextCode("@IXVINOR_DOSSIER_PJ")
    End Function
End Class

Public Class clsFraisType
    ' Fee types flagged as default, code -> base price.
    Public Shared Function DefaultFraisTypes() As Dictionary(Of String, Double)
        Dim d As New Dictionary(Of String, Double)
        For Each r In Rows("SELECT ""Code"", ""U_PrixBase"" FROM ""@IXVINOR_FRAISTYPE"" WHERE ""U_Default"" = 'Y' ORDER BY ""Code""")
            d(Txt(r("Code"))) = Num(r("U_PrixBase"))
        Next
        Return d
    End Function
End Class

' An internal fee of a case file (@IXVINOR_FRAIS).
Public Class clsFrais
    Private Const T As String = "@IXVINOR_FRAIS"
    Public Property Dossier As String = ""
    Public Property DateFrais As Date
    Public Property Type As String = ""
    Public Property Descriptif As String = ""
    Public Property Prix As Double

    ' Adds the fee under the next free code; with no description it takes the type's.
    Public Sub InsertInDB()
        Dim desc As String = Descriptif
        If desc = "" Then
            Dim r = Row("SELECT ""U_Description"" FROM ""@IXVINOR_FRAISTYPE"" WHERE ""Code"" = ?", Type)
            If r IsNot Nothing Then desc = Txt(r("U_Description"))
        End If
        Dim c As String = NextCode(T).ToString
        Insert(T, "Code", c, "Name", c, "U_Dossier", Dossier, "U_Date", DateFrais, "U_Type", Type, "U_Descriptif", desc, "U_Prix", Prix)
    End Sub

    Public Shared Sub DeleteForDossier(pDossier As String)
        Exec("DELETE FROM """ & T & """ WHERE ""U_Dossier"" = ?", pDossier)
    End Sub

    Public Shared Sub ToGridSAP(pGrid As SAPbouiCOM.Grid, pDossier As String)
        ToGrid(pGrid, "SELECT ""U_Type"" AS ""Type"", ""U_Descriptif"" AS ""Descriptif"", ""U_Date"" AS ""Date"", ""U_Prix"" AS ""Prix"" " &
               "FROM """ & T & """ WHERE ""U_Dossier"" = ? ORDER BY ""U_Date"", ""Code""", pDossier)
    End Sub
End Class

' Follow-up of the tasks of the case files (@IXVINOR_SUIVITACHE).
Public Class clsSuiviTache
    Private Const T As String = "@IXVINOR_SUIVITACHE"

    ' Adds to the case file the default tasks of its type (@IXVINOR_TACHESDOSSIERS), after its existing ones.
    Public Shared Sub ImportTachesForDossierByType(pDossier As String, pTypeDossier As String)
        Dim m = Row("SELECT COUNT(*) AS ""N"", MAX(""U_Ordre"") AS ""O"", MAX(""U_LineNum"") AS ""L"" FROM """ & T & """ WHERE ""U_Dossier"" = ?", pDossier)
        Dim ordre As Integer = CInt(Num(m("O")))
        Dim line As Integer = If(Num(m("N")) = 0, 0, CInt(Num(m("L"))) + 1)
        For Each r In Rows("SELECT T0.""U_IdTache"" FROM ""@IXVINOR_TACHESDOSSIERS"" T0 INNER JOIN ""@IXVINOR_TACHE"" T1 ON T1.""Code"" = T0.""U_IdTache"" " &
                           "WHERE T0.""U_TypeDossier"" = ? ORDER BY T0.""U_Ordre"", T0.""Code""", pTypeDossier)
            Dim c As String = NextCode(T).ToString
            ordre += 10
            Insert(T, "Code", c, "Name", c, "U_Dossier", pDossier, "U_Tache", Txt(r("U_IdTache")), "U_DebDate", Today, "U_Ordre", ordre, "U_LineNum", line)
            line += 1
        Next
    End Sub

    ' Numbers the rows still without LineNum, per case file after its numbered ones, in U_Ordre order.
    Public Shared Sub InitLineNumAfterCreateField()
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_SUIVITACHE", "LineNum") Then Exit Sub
        Dim todo = Rows("SELECT ""Code"", ""U_Dossier"" FROM """ & T & """ WHERE ""U_LineNum"" IS NULL ORDER BY ""U_Dossier"", ""U_Ordre"", ""Code""")
        If todo.Count = 0 Then Exit Sub
        Dim nexts As New Dictionary(Of String, Integer)
        For Each r In Rows("SELECT ""U_Dossier"", MAX(""U_LineNum"") AS ""L"" FROM """ & T & """ WHERE ""U_LineNum"" IS NOT NULL GROUP BY ""U_Dossier""")
            nexts(Txt(r("U_Dossier"))) = CInt(Num(r("L"))) + 1
        Next
        For Each r In todo
            Dim d As String = Txt(r("U_Dossier")), n As Integer = 0
            nexts.TryGetValue(d, n)
            Exec("UPDATE """ & T & """ SET ""U_LineNum"" = ? WHERE ""Code"" = ?", n, Txt(r("Code")))
            nexts(d) = n + 1
        Next
    End Sub
End Class

' An activity (OCLG) user field offered in the quick time entry (@IXVINOR_OPTSAISIE).
Public Class clsOptSaisie
    Private Const T As String = "@IXVINOR_OPTSAISIE"
    Public Property Code As String
    Public Property FieldID As String
    Public Property Description As String
    Public Property IsDisplayed As Boolean

    Public Sub New(pCode As String, pFieldID As String, pDescription As String, pIsDisplayed As Boolean)
        Code = pCode : FieldID = pFieldID : Description = pDescription : IsDisplayed = pIsDisplayed
    End Sub

    ' The options by code whose OCLG field still exists; pDisplayedOnly keeps the visible ones.
    Public Shared Function OptSaisies(pDisplayedOnly As Boolean) As Dictionary(Of String, clsOptSaisie)
        Dim d As New Dictionary(Of String, clsOptSaisie)
        For Each r In Rows("SELECT T0.""Code"", T0.""U_FieldID"", T0.""U_Description"", T0.""U_IsDisplayed"" FROM """ & T & """ T0 " &
                           "INNER JOIN CUFD T1 ON T1.""TableID"" = 'OCLG' AND T1.""AliasID"" = T0.""U_FieldID""" &
                           If(pDisplayedOnly, " WHERE T0.""U_IsDisplayed"" = 'Y'", "") & " ORDER BY T0.""Code""")
            d(Txt(r("Code"))) = New clsOptSaisie(Txt(r("Code")), Txt(r("U_FieldID")), Txt(r("U_Description")), YN(r("U_IsDisplayed")))
        Next
        Return d
    End Function

    Public Shared Sub DeleteAll()
        Exec("DELETE FROM """ & T & """")
    End Sub

    ' Code "0" or "" takes the next free code.
    Public Sub InsertToDB()
        If Code = "" OrElse Code = "0" Then Code = NextCode(T).ToString
        Insert(T, "Code", Code, "Name", Code, "U_FieldID", FieldID, "U_Description", Description, "U_IsDisplayed", IsDisplayed)
    End Sub
End Class

' Working hours of a weekday (@IXVINOR_PARAMHORAIRES, codes 01 = Monday .. 07 = Sunday); times as HHMM.
Public Class clsParamHoraires
    Public Property HeureDebut As Integer
    Public Property HeureFin As Integer
    Public Property Effectif As Double
    Public Property Trajet As Double
    Public Property Pause As Double

    ' Throws when the day has no row.
    Public Sub New(pJour As DayOfWeek)
        Dim r = Row("SELECT * FROM ""@IXVINOR_PARAMHORAIRES"" WHERE ""Code"" = ?", GetStrJourForParamsHoraires(pJour))
        If r Is Nothing Then Throw New Exception("Aucun horaire paramétré pour ce jour")
        HeureDebut = HHMM(r("U_HeureDebut")) : HeureFin = HHMM(r("U_HeureFin"))
        Effectif = Num(r("U_Effectif")) : Trajet = Num(r("U_Trajet")) : Pause = Num(r("U_Pause"))
    End Sub

    Private Shared Function HHMM(v As Object) As Integer
        If TypeOf v Is Date Then Return CDate(v).Hour * 100 + CDate(v).Minute
        If TypeOf v Is TimeSpan Then Return CType(v, TimeSpan).Hours * 100 + CType(v, TimeSpan).Minutes
        If Txt(v).Contains(":") Then Return CInt(Txt(v).Split(":"c)(0)) * 100 + CInt(Txt(v).Split(":"c)(1))
        Return CInt(Num(v))
    End Function

    Public Shared Function GetStrJourForParamsHoraires(pJour As DayOfWeek) As String
        Return If(pJour = DayOfWeek.Sunday, 7, CInt(pJour)).ToString("00")
    End Function

    Public Shared ReadOnly Property Count As Integer
        Get
            Return CInt(Num(Row("SELECT COUNT(*) AS ""N"" FROM ""@IXVINOR_PARAMHORAIRES""")("N")))
        End Get
    End Property
End Class

' An extra user table shown as a tab of the case file (@IXVINOR_PARAMTAB).
Public Class clsParamTab
    Private Const T As String = "@IXVINOR_PARAMTAB"
    Public Property Code As String
    Public Property Name As String = ""
    Public Property DisplayName As String = ""
    Public Property Visible As Boolean

    ' Loads the definition; an unknown code gives an invisible one.
    Public Sub New(pCode As String)
        Code = pCode
        Dim r = Row("SELECT * FROM """ & T & """ WHERE ""Code"" = ?", pCode)
        If r Is Nothing Then Exit Sub
        Name = Txt(r("U_Name")) : DisplayName = Txt(r("U_DisplayName")) : Visible = YN(r("U_Visible"))
    End Sub

    Public Sub New(pCode As String, pName As String, pDisplayName As String, pVisible As Boolean)
        Code = pCode : Name = pName : DisplayName = pDisplayName : Visible = pVisible
    End Sub

    Public Sub Save()
        Dim l As New List(Of Object) From {"U_Name", Name, "U_DisplayName", DisplayName, "U_Visible", Visible}
        If Row("SELECT ""Code"" FROM """ & T & """ WHERE ""Code"" = ?", Code) Is Nothing Then
            l.InsertRange(0, {"Code", Code, "Name", Code})
            Insert(T, l.ToArray())
        Else
            UpdateRow(T, Code, l)
        End If
    End Sub

    ' Table names (without @); pVisibleOnly keeps the visible ones.
    Public Shared Function TablesName(Optional pVisibleOnly As Boolean = False) As List(Of String)
        Return Rows("SELECT ""U_Name"" FROM """ & T & """ WHERE COALESCE(""U_Name"", '') <> ''" & If(pVisibleOnly, " AND ""U_Visible"" = 'Y'", "") & " ORDER BY ""Code""") _
            .Select(Function(r) Txt(r("U_Name"))).ToList()
    End Function

    Public Shared Sub TablesToGridSAP(pGrid As SAPbouiCOM.Grid)
        ToGrid(pGrid, "SELECT ""Code"", ""U_Name"" AS ""Table"", ""U_DisplayName"" AS ""Menu affiché"", ""U_Visible"" AS ""Visible"" FROM """ & T & """ ORDER BY ""Code""")
    End Sub

    Public Shared Sub DeleteAll()
        Exec("DELETE FROM """ & T & """")
    End Sub
End Class

' A print definition (@IXVINOR_SD_IMPR): a menu report, or a report of a form type.
Public Class clsSDImpr
    Private Const T As String = "@IXVINOR_SD_IMPR"
    Public Property Code As String
    Public Property RptFile As String
    Public Property ParamFile As String
    Public Property MenuName As String
    Public Property FormType As String

    Private Sub New(r As Dictionary(Of String, Object))
        Code = Txt(r("Code")) : RptFile = Txt(r("U_RptFile")) : ParamFile = Txt(r("U_ParamFile"))
        MenuName = Txt(r("U_MenuName")) : FormType = Txt(r("U_FormType"))
    End Sub

    ' Throws when the code does not exist.
    Public Sub New(pCode As String)
        Me.New(Find(pCode))
    End Sub

    Private Shared Function Find(pCode As String) As Dictionary(Of String, Object)
        Dim r = Row("SELECT * FROM """ & T & """ WHERE ""Code"" = ?", pCode)
        If r Is Nothing Then Throw New Exception("Impression " & pCode & " introuvable")
        Return r
    End Function

    ' By code: pActive keeps the active ones, pMenu the menu reports, pOrdered sorts by U_Ordre.
    Public Shared Function SDImpressions(pActive As Boolean, pMenu As Boolean, pOrdered As Boolean) As Dictionary(Of String, clsSDImpr)
        Dim d As New Dictionary(Of String, clsSDImpr)
        For Each r In Rows("SELECT * FROM """ & T & """ WHERE 1 = 1" & If(pActive, " AND ""U_Active"" = 'Y'", "") &
                           If(pMenu, " AND ""U_IsMenu"" = 'Y'", "") & " ORDER BY " & If(pOrdered, """U_Ordre"", ", "") & """Code""")
            d(Txt(r("Code"))) = New clsSDImpr(r)
        Next
        Return d
    End Function

    Private Const FormPrints As String = " WHERE ""U_Active"" = 'Y' AND ""U_IsMenu"" = 'N' AND ""U_FormType"" = ? ORDER BY ""U_Ordre"", ""Code"""

    Public Shared Function isFormTypeExists(pFormType As String) As Boolean
        Return Rows("SELECT ""Code"" FROM """ & T & """" & FormPrints, pFormType).Count > 0
    End Function

    ' The print of the form type; with pOnlyIfSingle, Nothing unless it has exactly one.
    Public Shared Function GetSDImprWithFormTypeEx(pFormType As String, pOnlyIfSingle As Boolean) As clsSDImpr
        Dim l = Rows("SELECT * FROM """ & T & """" & FormPrints, pFormType)
        If l.Count = 0 OrElse (pOnlyIfSingle AndAlso l.Count > 1) Then Return Nothing
        Return New clsSDImpr(l(0))
    End Function

    ' Columns Code and Nom Fichier (hidden by the caller), then the print's name.
    Public Shared Sub SDImpressionsToGridSAP(pGrid As SAPbouiCOM.Grid, pFormType As String)
        ToGrid(pGrid, "SELECT ""Code"", ""U_RptFile"" AS ""Nom Fichier"", ""U_MenuName"" AS ""Impression"" FROM """ & T & """" & FormPrints, pFormType)
    End Sub

    ' Form types that have an active print.
    Public Shared ReadOnly Property FormTypes As List(Of String)
        Get
            Return Rows("SELECT DISTINCT ""U_FormType"" FROM """ & T & """ WHERE ""U_Active"" = 'Y' AND ""U_IsMenu"" = 'N' AND COALESCE(""U_FormType"", '') <> ''") _
                .Select(Function(r) Txt(r("U_FormType"))).ToList()
        End Get
    End Property
End Class
