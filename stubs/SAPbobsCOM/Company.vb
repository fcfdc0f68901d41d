' Stand-in for the ERP host's DI API (SAPbobsCOM): the company connection.
Imports MySqlConnector

Public Class Company
    Friend Cn As MySqlConnection
    Private _inTrans As Boolean
    Private _errCode As Integer
    Private _errMsg As String = ""
    Private _newKey As String = ""
    Private _userSign As Integer

    Public Property Server As String = ""
    Public Property CompanyDB As String = ""
    Public Property UserName As String = ""
    Public Property DbUserName As String = ""
    Public Property DbPassword As String = ""
    Public Property UseTrusted As Boolean
    Public Property DbServerType As BoDataServerTypes = BoDataServerTypes.dst_MSSQL2008
    Public Property XmlExportType As BoXmlExportTypes
    Public Property XMLAsString As Boolean
    ''' <summary>
    ''' Version is a fixed number here, whereas the DI API reports the version of the installed
    ''' component.
    ''' </summary>
    Public ReadOnly Property Version As Integer = 1000190

    Public ReadOnly Property Connected As Boolean
        Get
            Return Cn IsNot Nothing
        End Get
    End Property

    ' Connects with the SDONE_DB setting; the user is UserName, else SDONE_USER, else manager.
    Public Function Connect() As Integer
        Try
            Dim b As New MySqlConnectionStringBuilder(StandInDb.ConnectionString)
            Cn = StandInDb.Open()
            Server = b.Server : CompanyDB = b.Database : DbUserName = b.UserID
            If UserName = "" Then UserName = If(Environment.GetEnvironmentVariable("SDONE_USER"), "manager")
            ' The user is only looked up by code and no password is checked, unlike the DI API,
            ' whose Connect authenticates the user and fails on a wrong password.
            Dim v = Scalar("SELECT USERID FROM OUSR WHERE USER_CODE=@p0", UserName)
            If v Is Nothing Then
                Cn.Dispose() : Cn = Nothing
                Return SetError(-4008, "Unknown user " & UserName)
            End If
            _userSign = CInt(v)
            Return SetError(0, "")
        Catch ex As Exception
            Cn = Nothing
            Return SetError(-111, ex.Message)
        End Try
    End Function

    Public Sub Disconnect()
        If Cn IsNot Nothing Then Cn.Dispose()
        Cn = Nothing
    End Sub

    Public ReadOnly Property UserSignature As Integer
        Get
            Return _userSign
        End Get
    End Property

    Public ReadOnly Property CompanyName As String
        Get
            Return CStr(If(Scalar("SELECT CompnyName FROM OADM"), ""))
        End Get
    End Property

    Public ReadOnly Property AttachMentPath As String
        Get
            Return CStr(If(Scalar("SELECT AttachPath FROM OADP"), ""))
        End Get
    End Property

    Public ReadOnly Property UserTables As UserTables
        Get
            Return New UserTables(Me)
        End Get
    End Property

    Public Function GetBusinessObject(Object_Type As BoObjectTypes) As Object
        Select Case Object_Type
            Case BoObjectTypes.BoRecordset : Return New Recordset(Me)
            Case BoObjectTypes.BoBridge : Return New SBObob(Me)
            Case BoObjectTypes.oUserTables : Return New UserTablesMD(Me)
            Case BoObjectTypes.oUserFields : Return New UserFieldsMD(Me)
            Case BoObjectTypes.oUserQueries : Return New UserQueries(Me)
            Case BoObjectTypes.oQueryCategories : Return New QueryCategories(Me)
            Case BoObjectTypes.oFormattedSearches : Return New FormattedSearches(Me)
            Case BoObjectTypes.oContacts : Return New Contacts(Me)
            Case BoObjectTypes.oAttachments2 : Return New Attachments2(Me)
            Case BoObjectTypes.oInvoices, BoObjectTypes.oDeliveryNotes, BoObjectTypes.oOrders, BoObjectTypes.oPurchaseInvoices,
                 BoObjectTypes.oPurchaseDeliveryNotes, BoObjectTypes.oPurchaseOrders, BoObjectTypes.oQuotations, BoObjectTypes.oDrafts
                Return New Documents(Me, Object_Type)
        End Select
        ' Types outside this list throw NotSupportedException here, while the DI API gives objects
        ' for many more business object types.
        Throw New NotSupportedException("Business object " & CInt(Object_Type) & " is not supported by the stand-in")
    End Function

    Public Function GetCompanyService() As CompanyService
        Return New CompanyService(Me)
    End Function

    Public ReadOnly Property InTransaction As Boolean
        Get
            Return _inTrans
        End Get
    End Property

    Public Sub StartTransaction()
        If _inTrans Then Throw New InvalidOperationException("Transaction already started")
        Exec("START TRANSACTION")
        _inTrans = True
    End Sub

    Public Sub EndTransaction(Optional endType As BoWfTransOpt = BoWfTransOpt.wf_Commit)
        If Not _inTrans Then Return
        _inTrans = False
        Exec(If(endType = BoWfTransOpt.wf_Commit, "COMMIT", "ROLLBACK"))
    End Sub

    Public Function GetLastErrorDescription() As String
        Return _errMsg
    End Function

    Public Sub GetLastError(ByRef errCode As Integer, ByRef errMsg As String)
        errCode = _errCode
        errMsg = _errMsg
    End Sub

    Public Function GetNewObjectKey() As String
        Return _newKey
    End Function

    ' ---- helpers for the other stand-in objects ----
    Friend Function SetError(code As Integer, msg As String) As Integer
        _errCode = code : _errMsg = msg
        Return code
    End Function

    Friend Function Fail(ex As Exception) As Integer
        Dim code As Integer = -1
        ' Error codes are the negated MySQL error number or -1, so they do not match the codes the
        ' DI API gives for the same failure.
        If TypeOf ex Is MySqlException Then code = -CType(ex, MySqlException).Number
        Return SetError(code, ex.Message)
    End Function

    Friend Sub SetNewKey(key As Object)
        _newKey = CStr(key)
    End Sub

    Friend Function Command(sql As String, ParamArray args() As Object) As MySqlCommand
        If Cn Is Nothing Then Throw New InvalidOperationException("Company is not connected")
        Dim cmd As New MySqlCommand(sql, Cn)
        For i As Integer = 0 To args.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, If(args(i), DBNull.Value))
        Next
        Return cmd
    End Function

    Friend Function Exec(sql As String, ParamArray args() As Object) As Integer
        SyncLock Me
            Using cmd = Command(sql, args)
                Return cmd.ExecuteNonQuery()
            End Using
        End SyncLock
    End Function

    Friend Function Scalar(sql As String, ParamArray args() As Object) As Object
        Dim r = Query(sql, args)
        If r.Rows.Count = 0 OrElse r.Rows(0)(0) Is DBNull.Value Then Return Nothing
        Return r.Rows(0)(0)
    End Function

    ' Runs sql and keeps the first result that has columns (a procedure may answer several).
    Friend Function Query(sql As String, ParamArray args() As Object) As RowSet
        Dim r As New RowSet
        SyncLock Me
        Using cmd = Command(sql, args), rd = cmd.ExecuteReader()
            Do
                If rd.FieldCount > 0 Then
                    For i As Integer = 0 To rd.FieldCount - 1
                        r.Names.Add(rd.GetName(i)) : r.Types.Add(rd.GetFieldType(i))
                    Next
                    While rd.Read()
                        Dim row(rd.FieldCount - 1) As Object
                        rd.GetValues(row)
                        r.Rows.Add(row)
                    End While
                    Exit Do
                End If
            Loop While rd.NextResult()
        End Using
        End SyncLock
        Return r
    End Function
End Class

Friend Class RowSet
    Public Names As New List(Of String)
    Public Types As New List(Of Type)
    Public Rows As New List(Of Object())

    Public Function IndexOf(name As String) As Integer
        Return Names.FindIndex(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
    End Function
End Class
