' A case file: one row of @IXVINOR_DOSSIER, with its user zones (ZU) in userfields.
Public Class clsDossier

    ''' <summary>
    ''' Table name, used quoted in every statement of this class and also passed as the CUFD TableID
    ''' value when the user zones are listed.
    ''' </summary>
    Private Const T As String = "@IXVINOR_DOSSIER"

    ' The fields the add-on itself creates on the table; every other U_ field is a user zone.
    Private Shared ReadOnly StdFields() As String = {"Libelle", "CardCode", "Contact", "ContactCode", "Descriptif", "Status",
        "DateDebut", "DateFin", "CodeProjet", "CodeAdresse", "Adresse", "Commercial", "Responsable", "Service", "Retenue",
        "DateRetenue", "TypeDossier", "CreateDate", "CreateUser", "UpdateDate", "UpdateUser", "FraisInt", "cActClot", "cAchSto", "cActEnCour"}

    ' One user zone shown on the case-file form (@IXVINOR_DOSSIERZU joined to its CUFD definition).
    Public Class ZuDossier
        Public Name As String
        Public Description As String
        ''' <summary>
        ''' "Y" or "N", taken from the zone's settings row and from the CUFD NotNull column;
        ''' DisplayType is "ZU" when the settings leave it blank.
        ''' </summary>
        Public IsReadOnly As String
        Public NotNull As String
        Public DisplayType As String
    End Class

    ''' <summary>
    ''' Key of the row: Add also writes it as Name, and Update, UpdateInDBStatus and the other
    ''' updates find the row by it.
    ''' </summary>
    Public Property Code As String = ""
    Public Property CardCode As String = ""
    Public Property ContactCode As String = ""
    Public Property Contact As String = ""
    Public Property Libelle As String = ""
    Public Property Descriptif As String = ""
    Public Property Status As String = ""
    Public Property CodeAdresse As String = ""
    Public Property Adresse As String = ""
    ''' <summary>
    ''' An unset Date is written as NULL, because Db.Param turns years before 1901 into NULL; on
    ''' load, Dat turns NULL back into an unset Date.
    ''' </summary>
    Public Property DateDebut As Date
    Public Property DateFin As Date
    Public Property CodeProjet As String = ""
    ''' <summary>
    ''' Read through Num and then CInt, so a NULL column gives 0 and a fractional value is rounded.
    ''' </summary>
    Public Property Commercial As Integer
    Public Property Responsable As Integer
    Public Property Service As Integer
    Public Property TypeDossier As String = ""
    Public Property Retenue As Double
    Public Property DateRetenue As Date
    ' Valuation switches "Y"/"N"; left empty they take the general settings.
    Public Property AchSto As String = ""
    Public Property ActClot As String = ""
    Public Property ActEnCour As String = ""
    Public Property FraisInt As String = ""
    ' User zone values by column name ("U_" & name).
    Public Property userfields As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Everything starts empty or zero; the caller must set Code before Add.
    ''' </summary>
    Public Sub New()
    End Sub

    ' Loads the case file; throws when it does not exist.
    Public Sub New(pCode As String)
        ' Every U_ column read below must exist on the table, since indexing the row dictionary
        ' with an absent key throws; the keys ignore case.
        Dim r = Row("SELECT * FROM """ & T & """ WHERE ""Code"" = ?", pCode)
        If r Is Nothing Then Throw New Exception("Dossier " & pCode & " introuvable")
        Code = Txt(r("Code"))
        For Each k In r.Keys
            ' Substring(2) drops the "U_" prefix before the lookup: "U_Libelle" becomes "Libelle"
            ' and is skipped as a standard field, while any other U_ column is kept under its full
            ' column name.
            If k.StartsWith("U_", StringComparison.OrdinalIgnoreCase) AndAlso Not StdFields.Contains(k.Substring(2), StringComparer.OrdinalIgnoreCase) Then userfields(k) = r(k)
        Next
        CardCode = Txt(r("U_CardCode")) : ContactCode = Txt(r("U_ContactCode")) : Contact = Txt(r("U_Contact"))
        Libelle = Txt(r("U_Libelle")) : Descriptif = Txt(r("U_Descriptif")) : Status = Txt(r("U_Status"))
        CodeAdresse = Txt(r("U_CodeAdresse")) : Adresse = Txt(r("U_Adresse"))
        ' Dat gives an unset Date for NULL or any value not after 1900, so those dates load as
        ' unset.
        DateDebut = Dat(r("U_DateDebut")) : DateFin = Dat(r("U_DateFin")) : DateRetenue = Dat(r("U_DateRetenue"))
        CodeProjet = Txt(r("U_CodeProjet")) : TypeDossier = Txt(r("U_TypeDossier"))
        Commercial = CInt(Num(r("U_Commercial"))) : Responsable = CInt(Num(r("U_Responsable"))) : Service = CInt(Num(r("U_Service")))
        Retenue = Num(r("U_Retenue"))
        ' The switches are stored as 1/0. Anything other than 1 loads as "N", so a loaded case
        ' file never has an empty switch, and Update writes back its stored value rather than the
        ' general default.
        AchSto = If(Num(r("U_cAchSto")) = 1, "Y", "N") : ActClot = If(Num(r("U_cActClot")) = 1, "Y", "N")
        ActEnCour = If(Num(r("U_cActEnCour")) = 1, "Y", "N") : FraisInt = If(Num(r("U_FraisInt")) = 1, "Y", "N")
    End Sub

    ' Quoted, comma-separated list of the add-on's own fields, for "not in (...)".
    Public Shared ReadOnly Property FieldNameList As String
        Get
            ' Gives, for example, 'Libelle','CardCode',…, each name without its "U_" prefix.
            Return String.Join(",", StdFields.Select(Function(f) "'" & f & "'"))
        End Get
    End Property

    ' Column/value pairs of the row, user zones included.
    Private Function Values() As List(Of Object)
        ' The settings row is read at most once per call, and only if some switch is empty.
        Dim p As clsParamGeneraux.clsDossierParams = Nothing
        Dim flag = Function(v As String, dflt As Func(Of clsParamGeneraux.clsDossierParams, Boolean)) As Integer
                       ' Worked case: AchSto "" with the setting AchSto at "Y" gives 1, "Y" gives
                       ' 1, and "N" or any other text gives 0.
                       If v = "" Then
                           If p Is Nothing Then p = clsParamGeneraux.DossiersParams
                           Return If(dflt(p), 1, 0)
                       End If
                       Return If(v = "Y", 1, 0)
                   End Function
        ' Name and value alternate; Insert and UpdateRow step through the list by two, so every
        ' name must be followed by its value.
        Dim l As New List(Of Object) From {"U_Libelle", Libelle, "U_CardCode", CardCode, "U_Contact", Contact, "U_ContactCode", ContactCode,
            "U_Descriptif", Descriptif, "U_Status", Status, "U_DateDebut", DateDebut, "U_DateFin", DateFin, "U_CodeProjet", CodeProjet,
            "U_CodeAdresse", CodeAdresse, "U_Adresse", Adresse, "U_Commercial", Commercial, "U_Responsable", Responsable,
            "U_Service", Service, "U_Retenue", Retenue, "U_DateRetenue", DateRetenue, "U_TypeDossier", TypeDossier,
            "U_cAchSto", flag(AchSto, Function(x) x.AchSto), "U_cActClot", flag(ActClot, Function(x) x.ActClot),
            "U_cActEnCour", flag(ActEnCour, Function(x) x.ActCour), "U_FraisInt", flag(FraisInt, Function(x) x.Frais)}
        For Each k In userfields.Keys
            ' Ident throws on any key with characters other than letters, digits or _, before
            ' anything is written. Loaded keys already carry "U_".
            l.Add(Ident(k)) : l.Add(userfields(k))
        Next
        Return l
    End Function

    Public Sub Add()
        Dim l = Values()
        ' Prepended so that the key columns come first; Today is the date with no time.
        l.InsertRange(0, {"Code", Code, "Name", Code, "U_CreateDate", Today, "U_CreateUser", Comp.UserName})
        Insert(T, l.ToArray())
    End Sub

    Public Sub Update()
        Dim l = Values()
        ' UpdateRow appends Code as the last value, for the WHERE clause.
        l.AddRange({"U_UpdateDate", Today, "U_UpdateUser", Comp.UserName})
        UpdateRow(T, Code, l)
    End Sub

    ' Lists the case files whose status is one of the keys of pStatus, optionally of one person in
    ' charge (empID) and one partner ("" = all).
    Public Shared Sub ToGrid(pGrid As SAPbouiCOM.Grid, pStatus As Dictionary(Of String, String), pResponsable As String, pCardCode As String)
        ' "1 = 1" lets each later filter start with AND. Example: status keys {"O","C"}, person
        ' "12" and partner "" give U_Status IN (?, ?) AND U_Responsable = ? with values O, C, 12.
        ' The dictionary's values are not used.
        Dim w As String = "1 = 1", v As New List(Of Object)
        If pStatus IsNot Nothing AndAlso pStatus.Count > 0 Then w = "T0.""U_Status"" IN (" & String.Join(", ", pStatus.Keys.Select(Function(s) "?")) & ")" : v.AddRange(pStatus.Keys)
        Dim resp As Integer
        ' A person value that is not an integer, "" included, adds no filter.
        If Integer.TryParse(pResponsable, resp) Then w &= " AND T0.""U_Responsable"" = ?" : v.Add(resp)
        If pCardCode <> "" Then w &= " AND T0.""U_CardCode"" = ?" : v.Add(pCardCode)
        ' With the LEFT JOIN, case files whose partner is missing from OCRD still appear, with an
        ' empty name. When nothing matches, Db.ToGrid leaves a single empty row.
        Db.ToGrid(pGrid, "SELECT T0.""Code"" AS ""Dossier"", T1.""CardName"" AS ""Nom"", T0.""U_Libelle"" AS ""Libelle"", " &
            "T0.""U_CardCode"" AS ""Partenaire"", T0.""U_Status"" AS ""Statut"", T0.""U_CodeProjet"" AS ""Code Projet"" " &
            "FROM """ & T & """ T0 LEFT JOIN OCRD T1 ON T1.""CardCode"" = T0.""U_CardCode"" WHERE " & w & " ORDER BY T0.""Code""", v.ToArray())
    End Sub

    Public Shared Function GetLibelle(pCode As String) As String
        ' An unknown code gives "".
        Dim r = Row("SELECT ""U_Libelle"" FROM """ & T & """ WHERE ""Code"" = ?", pCode)
        Return If(r Is Nothing, "", Txt(r("U_Libelle")))
    End Function

    ' User zones displayed on the case file, in their order (keys 0..n-1); fields gone from CUFD are left out.
    Public Shared Function GetListOfZuDossier() As Dictionary(Of Integer, ZuDossier)
        Dim d As New Dictionary(Of Integer, ZuDossier)
        ' With the INNER JOIN, zones without a CUFD field on this table are dropped. The rest are
        ' ordered by U_PosX, then by Code.
        For Each r In Rows("SELECT T0.""U_FieldID"", T0.""U_Description"", T0.""U_IsReadOnly"", T0.""U_DisplayType"", T1.""NotNull"" " &
                           "FROM ""@IXVINOR_DOSSIERZU"" T0 INNER JOIN CUFD T1 ON T1.""TableID"" = ? AND T1.""AliasID"" = T0.""U_FieldID"" " &
                           "WHERE T0.""U_IsDisplayed"" = 'Y' ORDER BY T0.""U_PosX"", T0.""Code""", T)
            ' Because the key is d.Count, the keys run 0, 1, 2… in query order, with no gaps.
            d.Add(d.Count, New ZuDossier With {.Name = Txt(r("U_FieldID")), .Description = Txt(r("U_Description")),
                  .IsReadOnly = If(YN(r("U_IsReadOnly")), "Y", "N"), .NotNull = If(YN(r("NotNull")), "Y", "N"),
                  .DisplayType = If(Txt(r("U_DisplayType")) = "", "ZU", Txt(r("U_DisplayType")))})
        Next
        Return d
    End Function

    ' Status of a case file; pStamp also records the change (UpdateDate/UpdateUser).
    Public Shared Sub UpdateInDBStatus(pCode As String, pStatus As String, pStamp As Boolean)
        If pStamp Then
            ' The date is stamped without a time.
            Exec("UPDATE """ & T & """ SET ""U_Status"" = ?, ""U_UpdateDate"" = ?, ""U_UpdateUser"" = ? WHERE ""Code"" = ?", pStatus, Today, Comp.UserName, pCode)
        Else
            Exec("UPDATE """ & T & """ SET ""U_Status"" = ? WHERE ""Code"" = ?", pStatus, pCode)
        End If
    End Sub

    ' The case file takes the contact person of the quotation.
    Public Shared Sub UpdateInDBContactWithQUTDocEntry(pCode As String, pDocEntry As Integer)
        ' If the quotation is missing or its contact is not found in OCPR, no row comes back and
        ' the case file is left as it is.
        Dim r = Row("SELECT T0.""CntctCode"", T1.""Name"" FROM OQUT T0 INNER JOIN OCPR T1 ON T1.""CntctCode"" = T0.""CntctCode"" WHERE T0.""DocEntry"" = ?", pDocEntry)
        If r Is Nothing Then Exit Sub
        Exec("UPDATE """ & T & """ SET ""U_ContactCode"" = ?, ""U_Contact"" = ? WHERE ""Code"" = ?", Txt(r("CntctCode")), Txt(r("Name")), pCode)
    End Sub

    ' After a partner is recoded (lead turned customer), its case files and their tasks follow.
    Public Shared Sub ReplaceCardCodeInDB(pOldCardCode As String, pNewCardCode As String)
        ' Every case file of the old partner is moved, then every task row in @IXVINOR_SUIVITACHE;
        ' these are two separate statements.
        Exec("UPDATE """ & T & """ SET ""U_CardCode"" = ? WHERE ""U_CardCode"" = ?", pNewCardCode, pOldCardCode)
        Exec("UPDATE ""@IXVINOR_SUIVITACHE"" SET ""U_CardCode"" = ? WHERE ""U_CardCode"" = ?", pNewCardCode, pOldCardCode)
    End Sub
End Class
