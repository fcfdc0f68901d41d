Imports System.IO
Imports System.Globalization

''' <summary>Toolbox of the add-ons on top of the client (UI API) and the company (DI API).</summary>
Partial Public Class SBOTools

    ''' <summary>
    ''' Shared state for every add-on in the process: Connect fills the UI application and the DI
    ''' company, and Cnx fills the cached ADO connection on first use.
    ''' </summary>
    Private Shared _app As SAPbouiCOM.Application
    Private Shared _comp As SAPbobsCOM.Company
    ''' <summary>
    ''' Cached ADO connection behind Query and Scalar, and the second half of each transaction
    ''' opened by StartTransaction. Only Cnx assigns it.
    ''' </summary>
    Private Shared _cn As ADODB.Connection

    Public Class MenuStrings
    End Class

    Public Class FormStrings
    End Class

    ''' <summary>
    ''' SQL_ObjectExist maps each value to a catalog check: View searches the VIEWS table,
    ''' GeneralProcedure looks for ROUTINE_TYPE "PROCEDURE", and ScalarFunction looks for
    ''' "FUNCTION".
    ''' </summary>
    Public Enum Sql_Object_Type
        GeneralProcedure
        ScalarFunction
        View
    End Enum

#Region "Connexion"

    ''' <summary>UI API on the connection string given by the client, then the DI company of the client (single sign-on).</summary>
    Public Shared Function Connect(ByVal pConnectionString As String, Optional ByVal pShowErrors As Boolean = False) As Boolean
        ' Connect must succeed before almost any other member is used. Most of them read _app or
        ' _comp with no null check.
        Try
            Dim gui As New SAPbouiCOM.SboGuiApi
            gui.Connect(pConnectionString)
            _app = gui.GetApplication()
            _comp = _app.Company.GetDICompany()
            ' The DI company's database credentials are copied into the public SQL properties, so
            ' other code can read them without touching the company object.
            SQLLogin = _comp.DbUserName
            SQLPassword = _comp.DbPassword
            Return _comp.Connected
        Catch ex As Exception
            AddLog("Connect : " & ex.Message, 0)
            ' On failure an empty company object is put in place, so SBOcomp and IsB1HVersion do
            ' not hit a null after a failed connection. The method still returns False.
            If _comp Is Nothing Then _comp = New SAPbobsCOM.Company
            If pShowErrors Then System.Windows.Forms.MessageBox.Show(ex.Message, "Connexion")
            Return False
        End Try
    End Function

    Public Shared ReadOnly Property SBOapp As SAPbouiCOM.Application
        Get
            Return _app
        End Get
    End Property

    Public Shared ReadOnly Property SBOcomp As SAPbobsCOM.Company
        Get
            Return _comp
        End Get
    End Property

    ''' <summary>
    ''' SBOforms and SboActiveForm dereference _app directly, so they throw if Connect never set the
    ''' application.
    ''' </summary>
    Public Shared ReadOnly Property SBOforms As SAPbouiCOM.Forms
        Get
            Return _app.Forms
        End Get
    End Property

    Public Shared ReadOnly Property SboActiveForm As SAPbouiCOM.Form
        Get
            Return _app.Forms.ActiveForm
        End Get
    End Property

    Public Shared Property SQLLogin As String = ""
    Public Shared Property SQLPassword As String = ""

    ''' <summary>
    ''' True only when a company exists and its server type is HANA. Any other server type, or no
    ''' company at all, gives False.
    ''' </summary>
    Public Shared ReadOnly Property IsB1HVersion As Boolean
        Get
            Return _comp IsNot Nothing AndAlso _comp.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB
        End Get
    End Property

    ''' <summary>A new ADO connection on the company database.</summary>
    Public Shared Function GetADOcnx() As ADODB.Connection
        ' Each call opens a new connection from the company's server, database and DB credentials,
        ' and the caller owns it. Cnx keeps one of these for reuse.
        Dim cn As New ADODB.Connection
        cn.Open("Provider=SQLOLEDB;Data Source=" & _comp.Server & ";Initial Catalog=" & _comp.CompanyDB & ";User ID=" & _comp.DbUserName & ";Password=" & _comp.DbPassword)
        Return cn
    End Function

    ''' <summary>Keeps the connection of the session in the user's local settings.</summary>
    Public Shared Sub SaveSettings(ByVal pApp As String)
        ' An empty application name falls back to "IXVINOR" as the settings key. Server, database
        ' and user name are stored under the "Connexion" section.
        If pApp = "" Then pApp = "IXVINOR"
        IXVINOR_ClassLib.Objets.LocalSaveSetting(pApp, "Connexion", "Server", _comp.Server)
        IXVINOR_ClassLib.Objets.LocalSaveSetting(pApp, "Connexion", "CompanyDB", _comp.CompanyDB)
        IXVINOR_ClassLib.Objets.LocalSaveSetting(pApp, "Connexion", "UserName", _comp.UserName)
    End Sub

    ''' <summary>Loads an extension (class inheriting clsExtensionBase) from pAssembly.dll beside the program; Nothing when absent.</summary>
    Public Shared Function LoadExtension(ByVal pAssembly As String, ByVal pClass As String, ByVal pApp As String) As clsExtensionBase
        ' The assembly is looked for only in the program's base directory. A missing file returns
        ' Nothing without writing to the log.
        Dim f As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, pAssembly & ".dll")
        If Not File.Exists(f) Then Return Nothing
        Try
            Dim asm As Reflection.Assembly = Reflection.Assembly.LoadFrom(f)
            For Each t As Type In asm.GetTypes()
                ' The first type whose short or full name matches and that can be assigned to
                ' clsExtensionBase is built with its parameterless constructor. The
                ' clsExtensionBase constructor subscribes to the application's events, so Connect
                ' should run first.
                If (t.Name = pClass OrElse t.FullName = pClass) AndAlso GetType(clsExtensionBase).IsAssignableFrom(t) Then
                    Return CType(Activator.CreateInstance(t), clsExtensionBase)
                End If
            Next
        Catch ex As Exception
            ' Load, type-reading and constructor errors are logged at level 0, and the method
            ' falls through to return Nothing.
            AddLog(pApp & " : chargement de l'extension " & pAssembly & " impossible : " & ex.Message, 0)
        End Try
        Return Nothing
    End Function

#End Region

#Region "Messages et journal"

    Public Shared Sub SetStatusBarMessage(ByVal pText As String, Optional ByVal pSeconds As SAPbouiCOM.BoMessageTime = SAPbouiCOM.BoMessageTime.bmt_Short, Optional ByVal pIsError As Boolean = True)
        ' With no UI application (before Connect or after it fails), the text goes to the log at
        ' level 1 instead of the status bar.
        If _app Is Nothing Then
            AddLog(pText, 1)
        Else
            _app.SetStatusBarMessage(pText, pSeconds, pIsError)
        End If
    End Sub

    Public Shared Sub StatusBarSetText(ByVal pText As String, Optional ByVal pSeconds As SAPbouiCOM.BoMessageTime = SAPbouiCOM.BoMessageTime.bmt_Medium, Optional ByVal pType As SAPbouiCOM.BoStatusBarMessageType = SAPbouiCOM.BoStatusBarMessageType.smt_Warning)
        If _app Is Nothing Then
            AddLog(pText, 1)
        Else
            _app.StatusBar.SetText(pText, pSeconds, pType)
        End If
    End Sub

    ''' <summary>Appends a line to the log file beside the program (level 0 = error).</summary>
    Public Shared Sub AddLog(ByVal pText As String, ByVal pLevel As Integer)
        ' Each line has the form "timestamp [level] text". Any write failure is swallowed, so
        ' logging never throws into the caller.
        Try
            File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "IXVINOR_SBOClass.log"), Now.ToString("yyyy-MM-dd HH:mm:ss") & " [" & pLevel & "] " & pText & Environment.NewLine)
        Catch
        End Try
    End Sub

#End Region

#Region "SQL"

    Private Shared Function Cnx() As ADODB.Connection
        ' The cached connection is rebuilt when it was never opened or is no longer open. Later
        ' calls then reuse the same connection, which keeps ADO work inside a transaction opened
        ' on it.
        If _cn Is Nothing OrElse _cn.State <> ADODB.ObjectStateEnum.adStateOpen Then _cn = GetADOcnx()
        Return _cn
    End Function

    ''' <summary>Runs pSql with its values as parameters (?) on the ADO connection of the tools.</summary>
    Public Shared Function Query(ByVal pSql As String, ByVal ParamArray pArgs() As Object) As ADODB.Recordset
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = Cnx()
        cmd.CommandText = pSql
        ' Parameters are appended in argument order and bound by position to each "?". For
        ' example, Query("... WHERE a = ? AND b = ?", 1, "x") binds 1 to a and "x" to b.
        For Each a As Object In pArgs
            cmd.Parameters.Append(cmd.CreateParameter(Value:=a))
        Next
        Return cmd.Execute()
    End Function

    ''' <summary>
    ''' Returns Nothing both when there is no row and when the first column holds DBNull. Callers
    ''' therefore test only for Nothing.
    ''' </summary>
    Friend Shared Function Scalar(ByVal pSql As String, ByVal ParamArray pArgs() As Object) As Object
        Dim rs As ADODB.Recordset = Query(pSql, pArgs)
        If rs.EOF Then Return Nothing
        Dim v As Object = rs.Fields.Item(0).Value
        Return If(IsDBNull(v), Nothing, v)
    End Function

    ''' <summary>First column of the first row as text; "" when there is no row.</summary>
    Public Shared Function GetSelect(ByVal pSql As String) As String
        ' Runs on the DI company's own recordset rather than the ADO connection, so pSql is sent
        ' as written, with no parameters.
        Dim rs As SAPbobsCOM.Recordset = _comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery(pSql)
        If rs.EoF Then Return ""
        Dim v As Object = rs.Fields.Item(0).Value
        If v Is Nothing OrElse IsDBNull(v) Then Return ""
        ' Dates come back in Date2Str form, and other values are formatted with the invariant
        ' culture. This keeps the text the same whatever the user's regional settings.
        If TypeOf v Is Date Then Return Date2Str(CDate(v))
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    Public Shared Sub SQLExec(ByVal pSql As String)
        Dim rs As SAPbobsCOM.Recordset = _comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery(pSql)
    End Sub

    ''' <summary>
    ''' Both checks compare names case-insensitively and only inside the schema of the current
    ''' database.
    ''' </summary>
    Public Shared Function SQL_ObjectExist(ByVal pName As String, ByVal pType As Sql_Object_Type) As Boolean
        If pType = Sql_Object_Type.View Then
            Return CInt(Scalar("SELECT COUNT(*) FROM information_schema.VIEWS WHERE TABLE_SCHEMA = DATABASE() AND UPPER(TABLE_NAME) = UPPER(?)", pName)) > 0
        End If
        ' ScalarFunction and any value other than GeneralProcedure or View both search for
        ' "FUNCTION".
        Return CInt(Scalar("SELECT COUNT(*) FROM information_schema.ROUTINES WHERE ROUTINE_SCHEMA = DATABASE() AND UPPER(ROUTINE_NAME) = UPPER(?) AND ROUTINE_TYPE = ?",
                           pName, If(pType = Sql_Object_Type.GeneralProcedure, "PROCEDURE", "FUNCTION"))) > 0
    End Function

    Public Shared ReadOnly Property InTransaction As Boolean
        Get
            Return _comp.InTransaction
        End Get
    End Property

    ''' <summary>Starts a transaction on the company and on the ADO connection of the tools, ended together.</summary>
    Public Shared Sub StartTransaction()
        ' When the company is already in a transaction nothing happens, so BeginTrans is not
        ' called a second time on the ADO connection.
        If _comp.InTransaction Then Exit Sub
        _comp.StartTransaction()
        ' The ADO transaction starts after the company's, so work done through Query and Scalar is
        ' committed or rolled back along with the DI work.
        Cnx().BeginTrans()
    End Sub

    ''' <summary>Ends the open transaction, if any; on a roll-back pMessage goes to the status bar when pShowMessage.</summary>
    Public Shared Sub EndTransaction(Optional ByVal pType As SAPbobsCOM.BoWfTransOpt = SAPbobsCOM.BoWfTransOpt.wf_Commit, Optional ByVal pShowMessage As Boolean = False,
                                     Optional ByVal pSeconds As Integer = 3, Optional ByVal pIsError As Boolean = False, Optional ByVal pMessage As String = "")
        If Not _comp.InTransaction Then Exit Sub
        ' The company's transaction is ended first. The ADO side then follows the same choice.
        _comp.EndTransaction(pType)
        ' Any option other than wf_Commit rolls the ADO connection back.
        If pType = SAPbobsCOM.BoWfTransOpt.wf_Commit Then Cnx().CommitTrans() Else Cnx().RollbackTrans()
        ' The message is shown only for a roll-back, only when asked for, and only when it is not
        ' empty. A commit never writes to the status bar.
        If pType = SAPbobsCOM.BoWfTransOpt.wf_RollBack AndAlso pShowMessage AndAlso pMessage <> "" Then SetStatusBarMessage(pMessage, pSeconds, pIsError)
    End Sub

#End Region

#Region "Dates et nombres"

    ''' <summary>Date as the client and the database take it: yyyyMMdd.</summary>
    Public Shared Function Date2Str(ByVal pDate As Date) As String
        ' A date is written as a four-digit year, two-digit month and two-digit day with no
        ' separators, whatever the current culture is.
        Return pDate.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>yyyyMMdd (or a full date) to Date; "" gives an empty date.</summary>
    Public Shared Function DStr2Date(ByVal pStr As String) As Date
        Dim d As Date
        ' A null, empty or blank string gives the default Date value, which is the minimum date.
        If pStr Is Nothing OrElse pStr.Trim = "" Then Return Nothing
        ' The compact form is tried first. Anything else is parsed with the user's current culture
        ' and throws if it cannot be read.
        If Date.TryParseExact(pStr.Trim, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Return Date.Parse(pStr, CultureInfo.CurrentCulture)
    End Function

    ''' <summary>Amount shown by the client to Double (separators of thousands, currency and spaces left out).</summary>
    Public Shared Function SBOVal(ByVal pStr As String) As Double
        Dim s As New Text.StringBuilder
        For Each c As Char In If(pStr, "")
            ' Only digits, the minus sign and both separators are kept. Spaces, currency symbols
            ' and letters are dropped.
            If Char.IsDigit(c) OrElse c = "-"c OrElse c = "."c OrElse c = ","c Then s.Append(c)
        Next
        Dim t As String = s.ToString
        ' The last "." or "," is taken as the decimal separator, and every separator before it is
        ' treated as a thousands mark. For example, "1.234,56 EUR" keeps "1.234,56", finds the
        ' decimal separator at index 5, and becomes "1234.56".
        Dim dec As Integer = Math.Max(t.LastIndexOf("."c), t.LastIndexOf(","c))
        If dec >= 0 Then t = t.Substring(0, dec).Replace(".", "").Replace(",", "") & "." & t.Substring(dec + 1)
        ' Text with no digits left gives 0 rather than a parse error.
        If t = "" OrElse t = "-" OrElse t = "." Then Return 0
        Return Double.Parse(t, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Number as the client shows it in a total.</summary>
    Public Shared Function SBOStr(ByVal pVal As Double) As String
        ' Always two decimals, a point as separator and no thousands marks. For example, 1234.5
        ' gives "1234.50".
        Return pVal.ToString("0.00", CultureInfo.InvariantCulture)
    End Function

#End Region

#Region "Objets"

    ' Object type -> table and name of the documents.
    Private Shared ReadOnly DocTypes(,) As String = {{"13", "OINV", "Facture client"}, {"14", "ORIN", "Avoir client"}, {"15", "ODLN", "Livraison"},
        {"16", "ORDN", "Retour client"}, {"17", "ORDR", "Commande client"}, {"18", "OPCH", "Facture fournisseur"}, {"19", "ORPC", "Avoir fournisseur"},
        {"20", "OPDN", "Entrée de marchandises"}, {"21", "ORPD", "Retour de marchandises"}, {"22", "OPOR", "Commande fournisseur"},
        {"23", "OQUT", "Offre client"}, {"59", "OIGN", "Entrée de stock"}, {"60", "OIGE", "Sortie de stock"}, {"67", "OWTR", "Transfert de stock"},
        {"203", "ODPI", "Acompte client"}, {"204", "ODPO", "Acompte fournisseur"}, {"540000006", "OPQT", "Offre fournisseur"}}

    ''' <summary>
    ''' Keys are the object type codes and values are the document names. The codes in DocTypes are
    ''' distinct, so Add never meets a duplicate key.
    ''' </summary>
    Public Shared Function GetObjectTypeList() As Hashtable
        Dim h As New Hashtable
        For i As Integer = 0 To DocTypes.GetUpperBound(0)
            h.Add(DocTypes(i, 0), DocTypes(i, 2))
        Next
        Return h
    End Function

    ''' <summary>DocEntry of the document of type pObjType numbered pDocNum; "" when there is none.</summary>
    Public Shared Function GetObjectKeyFromStrings(ByVal pObjType As String, ByVal pDocNum As String) As String
        ' The type is reduced to its leading number, so " 017" and "17" both match row "17". A
        ' non-numeric type becomes "0".
        Dim t As String = CStr(CLng(Val(pObjType)))
        For i As Integer = 0 To DocTypes.GetUpperBound(0)
            If DocTypes(i, 0) = t Then
                ' The table comes from DocTypes, never from the caller. For example, type "17"
                ' with number "1045" reads the DocEntry of ORDR where DocNum = 1045, and gives ""
                ' when no such document exists.
                Dim v As Object = Scalar("SELECT ""DocEntry"" FROM " & DocTypes(i, 1) & " WHERE ""DocNum"" = ?", CLng(Val(pDocNum)))
                Return If(v Is Nothing, "", CStr(v))
            End If
        Next
        ' For a type not in DocTypes, the document number itself is returned unchanged.
        Return pDocNum
    End Function

#End Region

#Region "Tables, champs et index utilisateur"

    Private Shared Function Bare(ByVal pTable As String) As String
        ' Removes every leading "@", because OUTB stores user table names without it.
        Return pTable.TrimStart("@"c)
    End Function

    Public Shared Function UDTExists(ByVal pTable As String) As Boolean
        ' Accepts the table name with or without its "@" prefix.
        Return CInt(Scalar("SELECT COUNT(*) FROM OUTB WHERE UPPER(""TableName"") = UPPER(?)", Bare(pTable))) > 0
    End Function

    ' Row of CUFD for a field of a user table (with or without @) or of a host table.
    Private Shared Function UDFValue(ByVal pColumn As String, ByVal pTable As String, ByVal pField As String) As Object
        ' The table is matched both as given and with an "@" prefix. "MYTAB" and "@MYTAB"
        ' therefore find the same user table, and a host table such as "OCRD" matches through the
        ' first value.
        Return Scalar("SELECT """ & pColumn & """ FROM CUFD WHERE UPPER(""TableID"") IN (UPPER(?), UPPER(?)) AND UPPER(""AliasID"") = UPPER(?)", pTable, "@" & Bare(pTable), pField)
    End Function

    Public Shared Function UDFExists(ByVal pTable As String, ByVal pField As String) As Boolean
        Return UDFValue("FieldID", pTable, pField) IsNot Nothing
    End Function

    Public Shared Function GetFieldID(ByVal pTable As String, ByVal pField As String) As Integer
        Dim v As Object = UDFValue("FieldID", pTable, pField)
        ' -1 means the field does not exist. GetUDF relies on this value.
        Return If(v Is Nothing, -1, CInt(v))
    End Function

    Public Shared Function GetUDFDescription(ByVal pTable As String, ByVal pField As String) As String
        Return CStr(If(UDFValue("Descr", pTable, pField), ""))
    End Function

    Public Shared Function GetUDFSize(ByVal pTable As String, ByVal pField As String) As Integer
        Dim v As Object = UDFValue("EditSize", pTable, pField)
        Return If(v Is Nothing, 0, CInt(v))
    End Function

    ' Loads the field's definition; Nothing when it does not exist.
    Private Shared Function GetUDF(ByVal pTable As String, ByVal pField As String) As SAPbobsCOM.UserFieldsMD
        ' The field is found through CUFD by name, then opened through the DI metadata object. The
        ' key uses pTable exactly as given.
        Dim id As Integer = GetFieldID(pTable, pField)
        If id < 0 Then Return Nothing
        Dim md As SAPbobsCOM.UserFieldsMD = _comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' A lookup that finds the id but fails to open the field is treated like a missing field.
        If Not md.GetByKey(pTable, id) Then Return Nothing
        Return md
    End Function

    Public Shared Function RenameUDF(ByVal pTable As String, ByVal pField As String, ByVal pDescription As String) As Integer
        Dim md As SAPbobsCOM.UserFieldsMD = GetUDF(pTable, pField)
        ' -1 means no such field. Otherwise the DI Update result is returned, where 0 means done.
        ' ResizeUDF and RemoveUDF use the same convention.
        If md Is Nothing Then Return -1
        md.Description = pDescription
        Return md.Update()
    End Function

    Public Shared Function ResizeUDF(ByVal pTable As String, ByVal pField As String, ByVal pSize As Integer) As Integer
        Dim md As SAPbobsCOM.UserFieldsMD = GetUDF(pTable, pField)
        If md Is Nothing Then Return -1
        md.EditSize = pSize
        Return md.Update()
    End Function

    Public Shared Function RemoveUDF(ByVal pTable As String, ByVal pField As String) As Integer
        Dim md As SAPbobsCOM.UserFieldsMD = GetUDF(pTable, pField)
        If md Is Nothing Then Return -1
        Return md.Remove()
    End Function

    Public Shared Function RemoveUDT(ByVal pTable As String) As Integer
        ' The user table is opened by its bare name. -1 means it was not found; otherwise the DI
        ' Remove result is returned.
        Dim md As SAPbobsCOM.UserTablesMD = _comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
        If Not md.GetByKey(Bare(pTable)) Then Return -1
        Return md.Remove()
    End Function

    Public Shared Function IndexExists(ByVal pTable As String, ByVal pIndex As String) As Boolean
        ' For a user table, both the name as given and the "@" name are compared,
        ' case-insensitively. Index names are compared the same way.
        Return CInt(Scalar("SELECT COUNT(*) FROM information_schema.STATISTICS WHERE TABLE_SCHEMA = DATABASE() AND LOWER(TABLE_NAME) IN (LOWER(?), LOWER(?)) AND LOWER(INDEX_NAME) = LOWER(?)",
                           pTable, If(UDTExists(pTable), "@" & Bare(pTable), pTable), pIndex)) > 0
    End Function

    ''' <summary>Index on the user fields pFields (comma list of names without U_) of a user or host table; 0 = done.</summary>
    Public Shared Function CreateIndex(ByVal pTable As String, ByVal pIndex As String, ByVal pFields As String, ByVal pUnique As Boolean) As Integer
        ' User tables are addressed by their "@" name in SQL. A host table keeps its name.
        Dim t As String = If(UDTExists(pTable), "@" & Bare(pTable), pTable)
        Dim cols As New List(Of String)
        For Each f As String In pFields.Split(","c)
            ' Each name is trimmed, stripped of double quotes and prefixed with U_. For example,
            ' "Code, Name" becomes "U_Code", "U_Name".
            cols.Add("""U_" & f.Trim.Replace("""", "") & """")
        Next
        Try
            SQLExec("CREATE " & If(pUnique, "UNIQUE ", "") & "INDEX """ & pIndex.Replace("""", "") & """ ON """ & t.Replace("""", "") & """ (" & String.Join(", ", cols) & ")")
            ' The index is also registered as a user key. Its KeyId is one more than the highest
            ' existing KeyId for that bare table name, so the first key of a table gets 1.
            Query("INSERT INTO OUKD (""TableName"", ""KeyId"", ""KeyName"", ""UniqueKey"") SELECT ?, COALESCE(MAX(""KeyId""), 0) + 1, ?, ? FROM OUKD WHERE ""TableName"" = ?",
                  Bare(pTable), pIndex, If(pUnique, "Y", "N"), Bare(pTable))
            Return 0
        Catch ex As Exception
            AddLog("CreateIndex " & pTable & "." & pIndex & " : " & ex.Message, 0)
            Return -1
        End Try
    End Function

    ''' <summary>Creates the user table IXVINOR_SBOTSQL that keeps SQL texts (Code, Name, U_SQLText).</summary>
    Public Shared Function InitMG2S_SBOTSQL() As Boolean
        ' Each step runs only when its object is missing, so repeated calls are harmless. The
        ' table is created before the field, because the field needs its table.
        If Not UDTExists("IXVINOR_SBOTSQL") Then
            Dim t As SAPbobsCOM.UserTablesMD = _comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            t.TableName = "IXVINOR_SBOTSQL"
            t.TableDescription = "Stockage SQL"
            t.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            If t.Add() <> 0 Then Return False
        End If
        ' The field is a memo, so SQL texts are not limited by a short edit size.
        If Not UDFExists("IXVINOR_SBOTSQL", "SQLText") Then
            Dim f As SAPbobsCOM.UserFieldsMD = _comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            f.TableName = "IXVINOR_SBOTSQL"
            f.Name = "SQLText"
            f.Description = "Texte SQL"
            f.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            If f.Add() <> 0 Then Return False
        End If
        Return True
    End Function

#End Region

#Region "Autorisations"

    ''' <summary>Right of the connected user on the permission pID: "F" full, "R" read only, "N" none (superusers: "F").</summary>
    Public Shared Function HasAuth(ByVal pID As String) As String
        ' Superusers get full rights without any permission lookup.
        If CStr(Scalar("SELECT ""SUPERUSER"" FROM OUSR WHERE ""USERID"" = ?", _comp.UserSignature)) = "Y" Then Return "F"
        Dim v As Object = Scalar("SELECT ""Permission"" FROM USR3 WHERE ""UserLink"" = ? AND UPPER(""PermId"") = UPPER(?)", _comp.UserSignature, pID)
        ' A user with no USR3 row for the permission gets "N". Stored values are trimmed and
        ' upper-cased before being returned.
        Return If(v Is Nothing, "N", CStr(v).Trim.ToUpper)
    End Function

    ''' <summary>Right of the connected user on a user table (its permission is "@" and the table's name).</summary>
    Public Shared Function HasAuthOnUDT(ByVal pTable As String) As String
        ' For example, table "@myTab" checks permission "@MYTAB", the same ID that the table
        ' overload of CheckAuth creates.
        Return HasAuth("@" & Bare(pTable).ToUpper)
    End Function

    ''' <summary>Adds the permission pID under pParent (pForceUpdate: also rewrites an existing one).</summary>
    Public Shared Sub CheckAuth(ByVal pID As String, ByVal pName As String, ByVal pOptions As SAPbobsCOM.BoUPTOptions, ByVal pParent As String,
                                ByVal pFormType As String, ByVal pForceUpdate As Boolean)
        ' The option is stored as the enum's numeric value in text form.
        Dim opt As String = CStr(CInt(pOptions))
        ' A missing permission is inserted with an AbsId one more than the current maximum, or 1
        ' in an empty table. An existing one is rewritten only when pForceUpdate is set.
        If Scalar("SELECT ""PermId"" FROM OUPT WHERE UPPER(""PermId"") = UPPER(?)", pID) Is Nothing Then
            Query("INSERT INTO OUPT (""AbsId"", ""PermId"", ""Name"", ""ParentID"", ""Options"") SELECT COALESCE(MAX(""AbsId""), 0) + 1, ?, ?, ?, ? FROM OUPT", pID, pName, If(pParent, ""), opt)
        ElseIf pForceUpdate Then
            Query("UPDATE OUPT SET ""Name"" = ?, ""ParentID"" = ?, ""Options"" = ? WHERE UPPER(""PermId"") = UPPER(?)", pName, If(pParent, ""), opt, pID)
        Else
            ' When the permission exists and no update is asked for, the form link is not checked
            ' either.
            Exit Sub
        End If
        ' A form link is added only for a non-empty form type that is not linked yet, so repeated
        ' calls add no duplicate rows.
        If If(pFormType, "") <> "" AndAlso Scalar("SELECT ""PermId"" FROM UPT1 WHERE ""PermId"" = ? AND ""FormId"" = ?", pID, pFormType) Is Nothing Then
            Query("INSERT INTO UPT1 (""PermId"", ""FormId"") VALUES (?, ?)", pID, pFormType)
        End If
    End Sub

    ''' <summary>Permission of the user table pTable under pParent.</summary>
    Public Shared Sub CheckAuth(ByVal pTable As String, ByVal pParent As String)
        Dim d As Object = Scalar("SELECT ""Descr"" FROM OUTB WHERE UPPER(""TableName"") = UPPER(?)", Bare(pTable))
        ' The permission name is the table's OUTB description, or the bare name when there is
        ' none. Existing entries are always rewritten with full, read-only or no access.
        CheckAuth("@" & Bare(pTable).ToUpper, CStr(If(d, Bare(pTable))), SAPbobsCOM.BoUPTOptions.bou_FullReadNone, pParent, Nothing, True)
    End Sub

    ''' <summary>Overload with 4 arguments: no form type, existing permission kept.</summary>
    Public Shared Sub CheckAuth(ByVal pID As String, ByVal pName As String, ByVal pOptions As SAPbobsCOM.BoUPTOptions, ByVal pParent As String)
        ' An existing permission is left as it is, and no form is linked.
        CheckAuth(pID, pName, pOptions, pParent, Nothing, False)
    End Sub

#End Region

#Region "Requêtes et recherches formatées"

    Private Shared Function QueryKey(ByVal pCategory As String, ByVal pQuery As String) As Object
        ' The saved query is found through its category's name and its own name, both matched
        ' exactly.
        Return Scalar("SELECT T0.""IntrnalKey"" FROM OUQR T0 INNER JOIN OQCN T1 ON T0.""QCategory"" = T1.""CategoryId"" WHERE T1.""CatName"" = ? AND T0.""QName"" = ?", pCategory, pQuery)
    End Function

    ''' <summary>Internal key of the saved query pQuery of category pCategory; "" when none.</summary>
    Public Shared Function GetInternalKeyQuery(ByVal pCategory As String, ByVal pQuery As String) As String
        Return CStr(If(QueryKey(pCategory, pQuery), ""))
    End Function

    ''' <summary>
    ''' Makes sure the saved query pQuery (category pCategory) holds pSql (rewritten only when pForce) and is the formatted
    ''' search of item pItem / column pColumn ("-1": no column) of form type pFormType, refreshed when pRefreshField changes. 0 = done.
    ''' </summary>
    Public Shared Function CheckFormatedSearch(ByVal pCategory As String, ByVal pQuery As String, ByVal pSql As String, ByVal pFormType As String,
                                               ByVal pItem As String, ByVal pColumn As String, ByVal pRefreshField As String, ByVal pForce As Boolean) As Integer
        Dim ret As Integer
        ' A missing category is created through the DI API, and its new key is used as the
        ' category id.
        Dim cat As Object = Scalar("SELECT ""CategoryId"" FROM OQCN WHERE ""CatName"" = ?", pCategory)
        If cat Is Nothing Then
            Dim qc As SAPbobsCOM.QueryCategories = _comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQueryCategories)
            qc.Name = pCategory
            ret = qc.Add()
            If ret <> 0 Then Return ret
            ' The new category's key is read right after Add, before any other DI object is added.
            cat = _comp.GetNewObjectKey()
        End If
        Dim key As Object = QueryKey(pCategory, pQuery)
        If key Is Nothing Then
            Dim uq As SAPbobsCOM.UserQueries = _comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserQueries)
            uq.QueryCategory = CInt(cat)
            uq.QueryDescription = pQuery
            uq.Query = pSql
            ret = uq.Add()
            If ret <> 0 Then Return ret
            ' The new key is cut at the first tab, and the first part is used as the query's
            ' internal key.
            key = _comp.GetNewObjectKey().Split(ControlChars.Tab)(0)
        ElseIf pForce Then
            ' Existing query text is rewritten directly in OUQR, and only when pForce is set.
            Query("UPDATE OUQR SET ""QString"" = ? WHERE ""IntrnalKey"" = ?", pSql, CInt(key))
        End If
        Dim fs As SAPbobsCOM.FormattedSearches = _comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oFormattedSearches)
        ' Any existing formatted search for this form type, item and column is found first, so it
        ' is updated rather than added twice.
        Dim idx As Object = Scalar("SELECT ""IndexID"" FROM CSHS WHERE ""FormID"" = ? AND ""ItemID"" = ? AND ""ColID"" = ?", pFormType, pItem, pColumn)
        If idx IsNot Nothing Then
            fs.GetByKey(CInt(idx))
            ' Already bound to this query with a query action, so there is nothing to do.
            If fs.QueryID = CInt(key) AndAlso fs.Action = SAPbobsCOM.BoFormattedSearchActionEnum.bofsa_Query Then Return 0
            ' When not forced, a search that already runs some other query is left in place, and 0
            ' is still returned.
            If Not pForce AndAlso fs.Action = SAPbobsCOM.BoFormattedSearchActionEnum.bofsa_Query Then Return 0
        End If
        fs.FormID = pFormType
        fs.ItemID = pItem
        fs.ColumnID = pColumn
        fs.Action = SAPbobsCOM.BoFormattedSearchActionEnum.bofsa_Query
        fs.QueryID = CInt(key)
        ' Add is used when no row was found, and Update otherwise. A non-zero DI result is
        ' returned as it is.
        ret = If(idx Is Nothing, fs.Add(), fs.Update())
        ' Refresh settings are written straight into CSHS. A refresh field gives "Y" and that
        ' field, and no refresh field gives "N" and an empty field.
        If ret = 0 Then Query("UPDATE CSHS SET ""Refresh"" = ?, ""FieldID"" = ? WHERE ""FormID"" = ? AND ""ItemID"" = ? AND ""ColID"" = ?",
                              If(If(pRefreshField, "") = "", "N", "Y"), If(pRefreshField, ""), pFormType, pItem, pColumn)
        Return ret
    End Function

#End Region

End Class
