' ADO helpers on the company database: queries to DataTable, SQL object checks and drops, prepared statements.
Imports SAPbobsCOM

''' <summary>
''' Every member is Shared, so callers use the helpers without an instance. The nested Statement
''' class keeps one registry of named commands for the whole process.
''' </summary>
Public Class ADOTools

    ' Runs the query; the rows come back as a DataTable named pTableName.
    Public Shared Function QueryToDataTable(ByVal pCn As ADODB.Connection, ByVal pSQL As String, Optional ByVal pTableName As String = "") As DataTable
        ' The recordset from Execute is read to its end and then closed by ToDataTable, so the
        ' caller gets a detached copy of the rows.
        Return ToDataTable(pCn.Execute(pSQL), pTableName)
    End Function

    ''' <summary>
    ''' Reading starts at the recordset's current position. A Nothing or closed recordset, such as
    ''' the result of a statement that returns no rows, gives an empty table with no columns.
    ''' </summary>
    Private Shared Function ToDataTable(rs As ADODB.Recordset, pName As String) As DataTable
        Dim dt As New DataTable(If(pName, ""))
        If rs Is Nothing OrElse rs.State = ADODB.ObjectStateEnum.adStateClosed Then Return dt
        For Each f As ADODB.Field In rs.Fields
            Dim n As String = f.Name
            ' Duplicate field names get "1" appended until they are unique. For example, three
            ' "Code" fields become "Code", "Code1" and "Code11".
            While dt.Columns.Contains(n)
                n &= "1"
            End While
            dt.Columns.Add(n, NetType(f.Type))
        Next
        Do Until rs.EOF
            ' Values are copied in field order, and Rows.Add places them into columns by position.
            ' This works because the columns were added in the same order.
            Dim v(rs.Fields.Count - 1) As Object
            For i = 0 To v.Length - 1
                v(i) = rs.Fields(i).Value
            Next
            dt.Rows.Add(v)
            rs.MoveNext()
        Loop
        rs.Close()
        Return dt
    End Function

    ''' <summary>
    ''' Any ADO type not listed here, such as adChar or adWChar, gives an Object column, which
    ''' accepts any value.
    ''' </summary>
    Private Shared Function NetType(t As ADODB.DataTypeEnum) As Type
        Select Case t
            Case ADODB.DataTypeEnum.adSmallInt : Return GetType(Short)
            Case ADODB.DataTypeEnum.adInteger : Return GetType(Integer)
            Case ADODB.DataTypeEnum.adBigInt : Return GetType(Long)
            Case ADODB.DataTypeEnum.adTinyInt : Return GetType(SByte)
            Case ADODB.DataTypeEnum.adUnsignedTinyInt : Return GetType(Byte)
            Case ADODB.DataTypeEnum.adSingle : Return GetType(Single)
            Case ADODB.DataTypeEnum.adDouble : Return GetType(Double)
            Case ADODB.DataTypeEnum.adNumeric, ADODB.DataTypeEnum.adDecimal, ADODB.DataTypeEnum.adCurrency : Return GetType(Decimal)
            Case ADODB.DataTypeEnum.adBoolean : Return GetType(Boolean)
            Case ADODB.DataTypeEnum.adDBTimeStamp : Return GetType(Date)
            Case ADODB.DataTypeEnum.adVarWChar, ADODB.DataTypeEnum.adVarChar, ADODB.DataTypeEnum.adLongVarWChar : Return GetType(String)
            Case ADODB.DataTypeEnum.adVarBinary : Return GetType(Byte())
        End Select
        Return GetType(Object)
    End Function

    ' Runs a query whose values are passed as parameters.
    Private Shared Function Query(pCn As ADODB.Connection, pSQL As String, ParamArray pValues() As Object) As DataTable
        ' The "?" placeholders in pSQL are filled by position, in the order of pValues. Each value
        ' is sent as wide text up to 256 characters.
        Dim cmd As New ADODB.Command With {.ActiveConnection = pCn, .CommandText = pSQL}
        For Each v In pValues
            cmd.Parameters.Append(cmd.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 256, v))
        Next
        Return ToDataTable(cmd.Execute(), "")
    End Function

    ' Existence of an SQL object of the company database, from the server's catalogue.
    Private Shared Function ObjectExists(pCn As ADODB.Connection, pDB As String, pName As String, pType As BoDataServerTypes, pKind As String) As Boolean
        Dim sql As String
        ' On HANA the kind selects the SYS view, and any kind other than FUNCTION, PROCEDURE or
        ' VIEW reads SYS.TABLES. Elsewhere information_schema is used, and pKind is written into
        ' the SQL as the expected type. That is why TableExists passes "BASE TABLE".
        If pType = BoDataServerTypes.dst_HANADB Then
            sql = If(pKind = "FUNCTION", "SELECT 1 FROM SYS.FUNCTIONS WHERE SCHEMA_NAME = ? AND FUNCTION_NAME = ?",
                  If(pKind = "PROCEDURE", "SELECT 1 FROM SYS.PROCEDURES WHERE SCHEMA_NAME = ? AND PROCEDURE_NAME = ?",
                  If(pKind = "VIEW", "SELECT 1 FROM SYS.VIEWS WHERE SCHEMA_NAME = ? AND VIEW_NAME = ?", "SELECT 1 FROM SYS.TABLES WHERE SCHEMA_NAME = ? AND TABLE_NAME = ?")))
        ElseIf pKind = "FUNCTION" OrElse pKind = "PROCEDURE" Then
            sql = "SELECT 1 FROM information_schema.ROUTINES WHERE ROUTINE_SCHEMA = ? AND ROUTINE_NAME = ? AND ROUTINE_TYPE = '" & pKind & "'"
        Else
            sql = "SELECT 1 FROM information_schema.TABLES WHERE TABLE_SCHEMA = ? AND TABLE_NAME = ? AND TABLE_TYPE = '" & pKind & "'"
        End If
        ' The result is true as soon as one catalogue row matches the schema and name.
        Return Query(pCn, sql, pDB, pName).Rows.Count > 0
    End Function

    Public Shared Function FunctionExists(ByVal pCn As ADODB.Connection, ByVal pDB As String, ByVal pName As String, ByVal pType As BoDataServerTypes) As Boolean
        Return ObjectExists(pCn, pDB, pName, pType, "FUNCTION")
    End Function

    Public Shared Function ProcedureExists(ByVal pCn As ADODB.Connection, ByVal pDB As String, ByVal pName As String, ByVal pType As BoDataServerTypes) As Boolean
        Return ObjectExists(pCn, pDB, pName, pType, "PROCEDURE")
    End Function

    Public Shared Function ViewExists(ByVal pCn As ADODB.Connection, ByVal pDB As String, ByVal pName As String, ByVal pType As BoDataServerTypes) As Boolean
        Return ObjectExists(pCn, pDB, pName, pType, "VIEW")
    End Function

    Public Shared Function TableExists(ByVal pCn As ADODB.Connection, ByVal pDB As String, ByVal pName As String, ByVal pType As BoDataServerTypes) As Boolean
        Return ObjectExists(pCn, pDB, pName, pType, "BASE TABLE")
    End Function

    Private Shared Sub DropObject(pCn As ADODB.Connection, pDB As String, pName As String, pType As BoDataServerTypes, pKind As String)
        If pType = BoDataServerTypes.dst_HANADB Then
            ' Embedded double quotes are doubled so the name stays one quoted identifier. For
            ' example, a"b becomes "a""b". Only HANA prefixes the schema pDB. Other servers get
            ' the bare name.
            pCn.Execute("DROP " & pKind & " """ & pDB.Replace("""", """""") & """.""" & pName.Replace("""", """""") & """")
        Else
            pCn.Execute("DROP " & pKind & " """ & pName.Replace("""", """""") & """")
        End If
    End Sub

    Public Shared Sub DropFunction(ByVal pCn As ADODB.Connection, ByVal pDB As String, ByVal pName As String, ByVal pType As BoDataServerTypes)
        DropObject(pCn, pDB, pName, pType, "FUNCTION")
    End Sub

    Public Shared Sub DropProcedure(ByVal pCn As ADODB.Connection, ByVal pDB As String, ByVal pName As String, ByVal pType As BoDataServerTypes)
        DropObject(pCn, pDB, pName, pType, "PROCEDURE")
    End Sub

    Public Shared Sub DropView(ByVal pCn As ADODB.Connection, ByVal pDB As String, ByVal pName As String, ByVal pType As BoDataServerTypes)
        DropObject(pCn, pDB, pName, pType, "VIEW")
    End Sub

    ' Declared character length of a column, 0 when unknown.
    Public Shared Function ColumnSize(ByVal pCn As ADODB.Connection, ByVal pDB As String, ByVal pTable As String, ByVal pColumn As String, ByVal pType As BoDataServerTypes) As Integer
        Dim dt As DataTable
        If pType = BoDataServerTypes.dst_HANADB Then
            dt = Query(pCn, "SELECT LENGTH FROM SYS.TABLE_COLUMNS WHERE SCHEMA_NAME = ? AND TABLE_NAME = ? AND COLUMN_NAME = ?", pDB, pTable, pColumn)
        Else
            dt = Query(pCn, "SELECT CHARACTER_MAXIMUM_LENGTH FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = ? AND TABLE_NAME = ? AND COLUMN_NAME = ?", pDB, pTable, pColumn)
        End If
        ' A missing column gives 0. So does a NULL length, which information_schema reports for
        ' columns that are not character types.
        If dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)(0)) Then Return 0
        Return CInt(dt.Rows(0)(0))
    End Function

    ' A named parameterised command ("?" placeholders), prepared once and run many times.
    Public Class Statement
        ''' <summary>
        ''' The registry is shared by all callers and guarded by SyncLock. Names are compared
        ''' case-insensitively, so "preparelistedoc" and "PrepareListeDoc" are the same entry.
        ''' </summary>
        Private Shared ReadOnly Statements As New Dictionary(Of String, Statement)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mCmd As New ADODB.Command
        Private ReadOnly mParamsType As Collection

        Private Sub New(pSQL As String, pCn As ADODB.Connection, pParamsType As Collection, pTimeout As Integer)
            mCmd.ActiveConnection = pCn
            mCmd.CommandText = pSQL
            mCmd.CommandTimeout = pTimeout
            ' Passing Nothing for the types leaves the statement with no parameters.
            mParamsType = If(pParamsType, New Collection)
        End Sub

        ' Registers (or replaces) the statement under pName; pParamsType holds one ADO type per placeholder.
        Public Shared Function Add(ByVal pName As String, ByVal pSQL As String, ByVal pCn As ADODB.Connection, ByVal pParamsType As Collection, Optional ByVal pTimeout As Integer = 30) As Statement
            Dim st As New Statement(pSQL, pCn, pParamsType, pTimeout)
            SyncLock Statements
                ' Assigning through the indexer replaces an existing entry instead of throwing.
                ' The new instance starts unprepared. It is returned so the caller can chain
                ' Prepare, as PrepareStatement_PrepareListDocDossier does.
                Statements(pName) = st
            End SyncLock
            Return st
        End Function

        Public Shared Function PreparedStatement(ByVal pName As String) As Statement
            SyncLock Statements
                ' An unknown name throws KeyNotFoundException. Add must therefore run before any
                ' lookup of that name.
                Return Statements(pName)
            End SyncLock
        End Function

        Public Sub Prepare()
            ' Preparing twice would append the parameters again, so the Prepared flag makes repeat
            ' calls do nothing. The flag is set only after all parameters are appended.
            If mCmd.Prepared Then Exit Sub
            For Each t In mParamsType
                ' One input parameter is created per entry, in collection order. Each entry is
                ' cast to an ADO data type, so it must be a valid DataTypeEnum value.
                mCmd.Parameters.Append(mCmd.CreateParameter("", CType(t, ADODB.DataTypeEnum), ADODB.ParameterDirectionEnum.adParamInput))
            Next
            mCmd.Prepared = True
        End Sub

        Public Sub SetParams(ByVal pIndex As Integer, ByVal pValue As Object)
            ' Prepare is called first so that the parameters exist before the zero-based pIndex
            ' indexes them. An index at or past the parameter count fails.
            Prepare()
            mCmd.Parameters(pIndex).Value = pValue
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Prepare()
            Dim n As Object = 0
            ' n receives the records-affected count from ADO. adExecuteNoRecords tells ADO that no
            ' recordset needs to be built.
            mCmd.Execute(n, Nothing, ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            Return CInt(n)
        End Function
    End Class

End Class
