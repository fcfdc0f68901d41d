' Stand-in for the ERP host's DI API (SAPbobsCOM): rows of user tables (@NAME).

Public Class UserTables
    Private ReadOnly _c As Company

    Friend Sub New(c As Company)
        _c = c
    End Sub

    Default Public ReadOnly Property Item(Index As Object) As UserTable
        Get
            Return New UserTable(_c, CStr(Index).TrimStart("@"c))
        End Get
    End Property
End Class

Public Class UserTable
    Private ReadOnly _c As Company
    Private ReadOnly _name As String
    Private _r As Rec
    Private _key As String

    Friend Sub New(c As Company, name As String)
        _c = c : _name = name : _r = New Rec(c, "@" & name)
    End Sub

    Public ReadOnly Property TableName As String
        Get
            Return _name
        End Get
    End Property

    Public Property Code As String
        Get
            Return CStr(_r.Get("Code"))
        End Get
        Set(value As String)
            _r.Set("Code", value)
        End Set
    End Property

    Public Property Name As String
        Get
            Return CStr(_r.Get("Name"))
        End Get
        Set(value As String)
            _r.Set("Name", value)
        End Set
    End Property

    Public ReadOnly Property UserFields As UserFields
        Get
            Return _r.UserFields
        End Get
    End Property

    Public Function GetByKey(Code As String) As Boolean
        If _r.Load("Code=@p0", Code) Then _key = Code : Return True
        _key = Nothing
        Return False
    End Function

    Public Function Add() As Integer
        Try
            If Code = "" Then Return _c.SetError(-1, "Code is mandatory")
            If Name = "" Then Name = Code
            _r.Insert()
            _key = Code : _c.SetNewKey(Code)
            Return _c.SetError(0, "")
        Catch ex As Exception
            Return _c.Fail(ex)
        End Try
    End Function

    Public Function Update() As Integer
        Try
            If _key Is Nothing Then Return _c.SetError(-2028, "No matching records found")
            _r.Update("Code=@p0", _key)
            _key = Code
            Return _c.SetError(0, "")
        Catch ex As Exception
            Return _c.Fail(ex)
        End Try
    End Function

    Public Function Remove() As Integer
        Try
            If _key Is Nothing Then Return _c.SetError(-2028, "No matching records found")
            _c.Exec("DELETE FROM [@" & _name & "] WHERE Code=@p0", _key)
            _key = Nothing
            Return _c.SetError(0, "")
        Catch ex As Exception
            Return _c.Fail(ex)
        End Try
    End Function
End Class
