' Stand-in for the ADODB library (ADO): connection and command over the MariaDB company database.
Imports MySqlConnector

Public Enum ObjectStateEnum
    adStateClosed = 0
    adStateOpen = 1
End Enum

Public Enum ExecuteOptionEnum
    adOptionUnspecified = -1
    adExecuteNoRecords = 128
End Enum

Public Enum ParameterDirectionEnum
    adParamUnknown = 0
    adParamInput = 1
End Enum

Public Enum DataTypeEnum
    adEmpty = 0
    adSmallInt = 2
    adInteger = 3
    adSingle = 4
    adDouble = 5
    adCurrency = 6
    adBoolean = 11
    adVariant = 12
    adDecimal = 14
    adTinyInt = 16
    adUnsignedTinyInt = 17
    adBigInt = 20
    adGUID = 72
    adDBTimeStamp = 135
    adNumeric = 131
    adVarChar = 200
    adVarWChar = 202
    adLongVarWChar = 203
    adVarBinary = 204
End Enum

Public Class Connection
    Private mCn As MySqlConnection
    Private mTx As MySqlTransaction
    Private ReadOnly mLock As New Object
    Public Property CommandTimeout As Integer = 30

    Public ReadOnly Property State As ObjectStateEnum
        Get
            Return If(mCn IsNot Nothing AndAlso mCn.State = ConnectionState.Open, ObjectStateEnum.adStateOpen, ObjectStateEnum.adStateClosed)
        End Get
    End Property

    ' The ADO connection string names the host's SQL server; the stand-in always opens the company database of the setting.
    Public Sub Open(Optional ConnectionString As String = "", Optional UserID As String = "", Optional Password As String = "", Optional Options As Integer = -1)
        If State = ObjectStateEnum.adStateOpen Then Throw New InvalidOperationException("Operation is not allowed when the object is open.")
        mCn = SAPbobsCOM.StandInDb.Open()
    End Sub

    Public Function BeginTrans() As Integer
        ' Always returns 1, whereas ADO returns the nesting level of the transaction just begun.
        mTx = mCn.BeginTransaction()
        Return 1
    End Function

    Public Sub CommitTrans()
        mTx.Commit()
        mTx = Nothing
    End Sub

    Public Sub RollbackTrans()
        mTx.Rollback()
        mTx = Nothing
    End Sub

    Public Function Execute(CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional Options As Integer = -1) As Recordset
        ' Options is ignored, so adExecuteNoRecords does not stop rows from being read into the
        ' returned recordset, unlike ADO, where that option skips building one.
        Return Run(CommandText, Nothing, CommandTimeout, RecordsAffected)
    End Function

    Friend Function Run(sql As String, params As Parameters, timeout As Integer, ByRef affected As Object) As Recordset
        If State <> ObjectStateEnum.adStateOpen Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
        SyncLock mLock
            Using cmd As New MySqlCommand(SAPbobsCOM.StandInDb.Rewrite(sql), mCn)
                cmd.CommandTimeout = timeout
                cmd.Transaction = mTx
                If params IsNot Nothing Then
                    For Each p As Parameter In params
                        cmd.Parameters.Add(New MySqlParameter With {.Value = If(p.Value Is Nothing, DBNull.Value, p.Value)})
                    Next
                End If
                Dim rs As New Recordset
                Using rd = cmd.ExecuteReader()
                    Do
                        ' Only the first result set with columns is kept; later ones are read past
                        ' and dropped, whereas ADO leaves them to NextRecordset.
                        If rd.FieldCount > 0 AndAlso rs.State = ObjectStateEnum.adStateClosed Then rs.Load(rd)
                    Loop While rd.NextResult()
                    affected = rd.RecordsAffected
                End Using
                Return rs
            End Using
        End SyncLock
    End Function
End Class

Public Class ConnectionClass
    Inherits Connection
End Class

Public Class Command
    Public Property ActiveConnection As Connection
    Public Property CommandText As String = ""
    Public Property CommandTimeout As Integer = 30
    Public Property Prepared As Boolean
    Public ReadOnly Property Parameters As New Parameters

    Public Function CreateParameter(Optional Name As String = "", Optional Type As DataTypeEnum = DataTypeEnum.adEmpty, Optional Direction As ParameterDirectionEnum = ParameterDirectionEnum.adParamInput, Optional Size As Integer = 0, Optional Value As Object = Nothing) As Parameter
        ' Type, Direction and Size are dropped, whereas ADO keeps them on the parameter; Run binds
        ' the values by position, not by Name.
        Return New Parameter With {.Name = Name, .Value = Value}
    End Function

    Public Function Execute(Optional ByRef RecordsAffected As Object = Nothing, Optional Parameters As Object = Nothing, Optional Options As Integer = -1) As Recordset
        If Parameters IsNot Nothing Then
            Dim i As Integer = 0
            For Each v In CType(Parameters, IEnumerable)
                Me.Parameters(i).Value = v
                i += 1
            Next
        End If
        Return ActiveConnection.Run(CommandText, Me.Parameters, CommandTimeout, RecordsAffected)
    End Function
End Class

Public Class Parameters
    Implements IEnumerable
    Private ReadOnly mList As New List(Of Parameter)

    Public Sub Append(Parameter As Parameter)
        mList.Add(Parameter)
    End Sub

    Default Public ReadOnly Property Item(Index As Object) As Parameter
        Get
            If TypeOf Index Is String Then Return mList.First(Function(p) String.Equals(p.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
            Return mList(CInt(Index))
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return mList.GetEnumerator()
    End Function
End Class

Public Class Parameter
    Public Property Name As String
    Public Property Value As Object
End Class
