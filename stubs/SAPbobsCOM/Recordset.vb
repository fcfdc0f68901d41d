' Stand-in for the ERP host's DI API (SAPbobsCOM): Recordset, Fields, Field and valid values.

Public Class Recordset
    Private ReadOnly _c As Company
    Friend R As New RowSet
    Friend Pos As Integer

    Friend Sub New(c As Company)
        _c = c
    End Sub

    Public Sub DoQuery(QueryStr As String)
        R = New RowSet : Pos = 0
        Try
            ' The query text is first rewritten by StandInDb.Rewrite into a form MariaDB accepts
            ' and only then runs, whereas the DI API passes the query to the company database as
            ' written.
            R = _c.Query(StandInDb.Rewrite(QueryStr))
            _c.SetError(0, "")
        Catch ex As Exception
            _c.Fail(ex)
            Throw New Runtime.InteropServices.COMException(ex.Message & " [" & QueryStr & "]", -1)
        End Try
    End Sub

    Public ReadOnly Property Fields As Fields
        Get
            Return New Fields(Me)
        End Get
    End Property

    Public ReadOnly Property EoF As Boolean
        Get
            Return Pos >= R.Rows.Count
        End Get
    End Property

    Public ReadOnly Property RecordCount As Integer
        Get
            Return R.Rows.Count
        End Get
    End Property

    Public Sub MoveFirst()
        Pos = 0
    End Sub

    Public Sub MoveNext()
        If Pos < R.Rows.Count Then Pos += 1
    End Sub
End Class

Public Class Fields
    Implements IEnumerable
    Private ReadOnly _list As New List(Of Field)

    Friend Sub New(rs As Recordset)
        For i As Integer = 0 To rs.R.Names.Count - 1
            _list.Add(New Field(rs, i))
        Next
    End Sub

    Friend Sub New(list As List(Of Field))
        _list = list
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _list.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(Index As Object) As Field
        Get
            If TypeOf Index Is String Then
                Dim f = _list.Find(Function(x) String.Equals(x.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                If f Is Nothing Then Throw New Runtime.InteropServices.COMException("Invalid field name '" & CStr(Index) & "'", -1)
                Return f
            End If
            Return _list(CInt(Index))
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _list.GetEnumerator()
    End Function
End Class

Public Class Field
    Private ReadOnly _rs As Recordset
    Private ReadOnly _col As Integer
    Private _v As Object
    Private _type As BoFieldTypes
    Private _name As String
    Friend Table As String
    Friend Owner As Company
    Friend Changed As Boolean

    Friend Sub New(rs As Recordset, col As Integer)
        _rs = rs : _col = col
        _name = rs.R.Names(col)
        _type = FieldTypeOf(rs.R.Types(col))
    End Sub

    ' A user field of a business object (table is the table name, for its valid values in UFD1).
    Friend Sub New(c As Company, table As String, name As String, type As BoFieldTypes, value As Object)
        Owner = c : Me.Table = table : _name = name : _type = type : _v = value
    End Sub

    Friend Shared Function FieldTypeOf(t As Type) As BoFieldTypes
        If t Is GetType(String) Then Return BoFieldTypes.db_Alpha
        If t Is GetType(DateTime) Then Return BoFieldTypes.db_Date
        If t Is GetType(Decimal) OrElse t Is GetType(Double) OrElse t Is GetType(Single) Then Return BoFieldTypes.db_Float
        If t Is GetType(Byte()) Then Return BoFieldTypes.db_Memo
        Return BoFieldTypes.db_Numeric
    End Function

    ' The host reports NULL as the empty value of the field's type.
    Friend Shared Function NotNull(v As Object, type As BoFieldTypes) As Object
        If v IsNot Nothing AndAlso v IsNot DBNull.Value Then Return v
        Select Case type
            Case BoFieldTypes.db_Alpha, BoFieldTypes.db_Memo : Return ""
            Case BoFieldTypes.db_Date : Return #12/30/1899#
            Case BoFieldTypes.db_Float : Return 0.0
            Case Else : Return 0
        End Select
    End Function

    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property

    Public ReadOnly Property Type As BoFieldTypes
        Get
            Return _type
        End Get
    End Property

    Public Property Value As Object
        Get
            If _rs IsNot Nothing Then
                If _rs.EoF Then Return NotNull(Nothing, _type)
                Dim v = _rs.R.Rows(_rs.Pos)(_col)
                If TypeOf v Is Decimal Then v = CDbl(v)
                Return NotNull(v, _type)
            End If
            Return NotNull(_v, _type)
        End Get
        Set(value As Object)
            If _rs IsNot Nothing Then Throw New Runtime.InteropServices.COMException("Recordset fields are read-only", -1)
            _v = value : Changed = True
        End Set
    End Property

    Public ReadOnly Property ValidValues As ValidValues
        Get
            Dim vv As New ValidValues
            If Owner IsNot Nothing Then
                Dim r = Owner.Query("SELECT T1.FldValue, T1.Descr FROM CUFD T0 JOIN UFD1 T1 ON T1.TableID=T0.TableID AND T1.FieldID=T0.FieldID " &
                                    "WHERE T0.TableID=@p0 AND T0.AliasID=@p1 ORDER BY T1.IndexID", Table, _name.Substring(2))
                For Each row In r.Rows
                    vv.List.Add(New ValidValue With {.Value = CStr(row(0)), .Description = CStr(NotNull(row(1), BoFieldTypes.db_Alpha))})
                Next
            End If
            Return vv
        End Get
    End Property
End Class

Public Class ValidValues
    Implements IEnumerable
    Friend List As New List(Of ValidValue)

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(Index As Object) As ValidValue
        Get
            If TypeOf Index Is String Then Return List.Find(Function(x) x.Value = CStr(Index))
            Return List(CInt(Index))
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return List.GetEnumerator()
    End Function
End Class

Public Class ValidValue
    Public Property Value As String
    Public Property Description As String
End Class
