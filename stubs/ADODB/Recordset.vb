' Stand-in for the ADODB library (ADO): a static, fully read recordset.
Imports MySqlConnector

Public Class Recordset
    Friend Names As New List(Of String)
    Friend Types As New List(Of Type)
    Friend Rows As New List(Of Object())
    Friend Pos As Integer
    Private mOpen As Boolean
    Private mFields As Fields

    Friend Sub Load(rd As MySqlDataReader)
        For i = 0 To rd.FieldCount - 1
            Names.Add(rd.GetName(i))
            Types.Add(rd.GetFieldType(i))
        Next
        While rd.Read()
            Dim v(rd.FieldCount - 1) As Object
            rd.GetValues(v)
            Rows.Add(v)
        End While
        Pos = 0
        mOpen = True
    End Sub

    Public Sub Close()
        If Not mOpen Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
        mOpen = False
        Names.Clear() : Types.Clear() : Rows.Clear() : mFields = Nothing
    End Sub

    Public ReadOnly Property State As ObjectStateEnum
        Get
            Return If(mOpen, ObjectStateEnum.adStateOpen, ObjectStateEnum.adStateClosed)
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean
        Get
            Return Pos >= Rows.Count
        End Get
    End Property

    Public ReadOnly Property BOF As Boolean
        Get
            Return Pos < 0 OrElse Rows.Count = 0
        End Get
    End Property

    Public Sub MoveNext()
        If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
        Pos += 1
    End Sub

    Public ReadOnly Property Fields As Fields
        Get
            If Not mOpen Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
            If mFields Is Nothing Then mFields = New Fields(Me)
            Return mFields
        End Get
    End Property
End Class

Public Class Fields
    Implements IEnumerable
    Private ReadOnly mList As New List(Of Field)

    Friend Sub New(rs As Recordset)
        For i = 0 To rs.Names.Count - 1
            mList.Add(New Field(rs, i))
        Next
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return mList.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(Index As Object) As Field
        Get
            If TypeOf Index Is String Then
                Dim f = mList.FirstOrDefault(Function(x) String.Equals(x.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                If f Is Nothing Then Throw New IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal: " & CStr(Index))
                Return f
            End If
            Return mList(CInt(Index))
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return mList.GetEnumerator()
    End Function
End Class

Public Class Field
    Private ReadOnly mRs As Recordset
    Private ReadOnly mIdx As Integer

    Friend Sub New(rs As Recordset, idx As Integer)
        mRs = rs : mIdx = idx
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return mRs.Names(mIdx)
        End Get
    End Property

    Public ReadOnly Property Value As Object
        Get
            ' Value is read-only here; ADO lets a field of an updatable recordset be assigned.
            If mRs.EOF OrElse mRs.BOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
            Return mRs.Rows(mRs.Pos)(mIdx)
        End Get
    End Property

    Public ReadOnly Property Type As DataTypeEnum
        Get
            ' Mapped from the column's .NET type alone, so any text column reports adVarWChar,
            ' even one that ADO would report as adLongVarWChar.
            Select Case System.Type.GetTypeCode(mRs.Types(mIdx))
                Case TypeCode.Int16 : Return DataTypeEnum.adSmallInt
                Case TypeCode.Int32, TypeCode.UInt16 : Return DataTypeEnum.adInteger
                Case TypeCode.Int64, TypeCode.UInt32, TypeCode.UInt64 : Return DataTypeEnum.adBigInt
                Case TypeCode.SByte : Return DataTypeEnum.adTinyInt
                Case TypeCode.Byte : Return DataTypeEnum.adUnsignedTinyInt
                Case TypeCode.Single : Return DataTypeEnum.adSingle
                Case TypeCode.Double : Return DataTypeEnum.adDouble
                Case TypeCode.Decimal : Return DataTypeEnum.adNumeric
                Case TypeCode.Boolean : Return DataTypeEnum.adBoolean
                Case TypeCode.DateTime : Return DataTypeEnum.adDBTimeStamp
                Case TypeCode.String : Return DataTypeEnum.adVarWChar
            End Select
            If mRs.Types(mIdx) Is GetType(Byte()) Then Return DataTypeEnum.adVarBinary
            Return DataTypeEnum.adVariant
        End Get
    End Property
End Class
