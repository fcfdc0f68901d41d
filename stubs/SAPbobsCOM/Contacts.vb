' Stand-in for the ERP host's DI API (SAPbobsCOM): activities (Contacts) on table OCLG.

Public Class Contacts
    Private ReadOnly _c As Company
    Private _r As Rec
    Private _key As Object
    Private Shared ReadOnly Actions As String = "CMTNEO"

    Friend Sub New(c As Company)
        _c = c : _r = New Rec(c, "OCLG")
    End Sub

    Private Shared Function YN(v As BoYesNoEnum) As String
        Return If(v = BoYesNoEnum.tYES, "Y", "N")
    End Function

    Private Shared Function NY(v As Object) As BoYesNoEnum
        Return If(CStr(v) = "Y", BoYesNoEnum.tYES, BoYesNoEnum.tNO)
    End Function

    ' Times are kept as HHMM integers, as the host does.
    Private Shared Function ToHHMM(v As Object) As Object
        If v Is Nothing OrElse TypeOf v Is String AndAlso CStr(v) = "" Then Return DBNull.Value
        Dim d As Date = If(TypeOf v Is Date, CDate(v), Date.Parse(CStr(v)))
        Return d.Hour * 100 + d.Minute
    End Function

    Private Shared Function FromHHMM(v As Object) As Date
        Dim n = CInt(v)
        Return #12/30/1899#.AddHours(n \ 100).AddMinutes(n Mod 100)
    End Function

    ''' <summary>
    ''' This stub exposes only a subset of the properties of the DI API's Contacts object; the real
    ''' object offers many more, so code that uses a property not listed here compiles against the
    ''' real library but not against this stub.
    ''' </summary>
    Public ReadOnly Property ContactCode As Integer
        Get
            Return CInt(_r.Get("ClgCode"))
        End Get
    End Property

    Public Property Activity As BoActivities
        Get
            Return CType(Math.Max(0, Actions.IndexOf(CStr(_r.Get("Action")))), BoActivities)
        End Get
        Set(value As BoActivities)
            _r.Set("Action", Actions(CInt(value)).ToString)
        End Set
    End Property

    Public Property ActivityType As Integer
        Get
            Return CInt(_r.Get("CntctType"))
        End Get
        Set(value As Integer)
            _r.Set("CntctType", value)
        End Set
    End Property

    Public Property Subject As Integer
        Get
            Return CInt(_r.Get("CntctSbjct"))
        End Get
        Set(value As Integer)
            _r.Set("CntctSbjct", value)
        End Set
    End Property

    Public Property CardCode As String
        Get
            Return CStr(_r.Get("CardCode"))
        End Get
        Set(value As String)
            _r.Set("CardCode", value)
        End Set
    End Property

    Public Property ContactPersonCode As Integer
        Get
            Return CInt(_r.Get("CntctCode"))
        End Get
        Set(value As Integer)
            _r.Set("CntctCode", value)
        End Set
    End Property

    Public Property Details As String
        Get
            Return CStr(_r.Get("Details"))
        End Get
        Set(value As String)
            _r.Set("Details", value)
        End Set
    End Property

    Public Property Notes As String
        Get
            Return CStr(_r.Get("Notes"))
        End Get
        Set(value As String)
            _r.Set("Notes", value)
        End Set
    End Property

    Public Property DocType As String
        Get
            Return CStr(_r.Get("DocType"))
        End Get
        Set(value As String)
            _r.Set("DocType", value)
        End Set
    End Property

    Public Property DocEntry As String
        Get
            Return CStr(_r.Get("DocEntry"))
        End Get
        Set(value As String)
            _r.Set("DocEntry", value)
        End Set
    End Property

    Public Property Recontact As Date
        Get
            Return CDate(_r.Get("Recontact"))
        End Get
        Set(value As Date)
            _r.Set("Recontact", value.Date)
        End Set
    End Property

    Public Property EndDuedate As Date
        Get
            Return CDate(_r.Get("endDate"))
        End Get
        Set(value As Date)
            _r.Set("endDate", value.Date)
        End Set
    End Property

    Public Property StartTime As Object
        Get
            Return FromHHMM(_r.Get("BeginTime"))
        End Get
        Set(value As Object)
            _r.Set("BeginTime", ToHHMM(value))
        End Set
    End Property

    Public Property EndTime As Object
        Get
            Return FromHHMM(_r.Get("ENDTime"))
        End Get
        Set(value As Object)
            _r.Set("ENDTime", ToHHMM(value))
        End Set
    End Property

    Public Property HandledBy As Integer
        Get
            Return CInt(_r.Get("AttendUser"))
        End Get
        Set(value As Integer)
            _r.Set("AttendUser", value)
        End Set
    End Property

    Public Property Location As Integer
        Get
            Return CInt(_r.Get("Location"))
        End Get
        Set(value As Integer)
            _r.Set("Location", value)
        End Set
    End Property

    Public Property Personalflag As BoYesNoEnum
        Get
            Return NY(_r.Get("personal"))
        End Get
        Set(value As BoYesNoEnum)
            _r.Set("personal", YN(value))
        End Set
    End Property

    Public Property Closed As BoYesNoEnum
        Get
            Return NY(_r.Get("Closed"))
        End Get
        Set(value As BoYesNoEnum)
            _r.Set("Closed", YN(value))
        End Set
    End Property

    Public Property Street As String
        Get
            Return CStr(_r.Get("Street"))
        End Get
        Set(value As String)
            _r.Set("Street", value)
        End Set
    End Property

    Public Property City As String
        Get
            Return CStr(_r.Get("City"))
        End Get
        Set(value As String)
            _r.Set("City", value)
        End Set
    End Property

    Public Property Country As String
        Get
            Return CStr(_r.Get("Country"))
        End Get
        Set(value As String)
            _r.Set("Country", value)
        End Set
    End Property

    Public ReadOnly Property UserFields As UserFields
        Get
            Return _r.UserFields
        End Get
    End Property

    ' Duration in minutes from start date and time to end date and time.
    Private Sub SetDuration()
        If Not {"Recontact", "endDate", "BeginTime", "ENDTime"}.Any(Function(k) _r.Changed.Contains(k)) Then Return
        Dim t0 = CInt(_r.Get("BeginTime")), t1 = CInt(_r.Get("ENDTime"))
        Dim a = CDate(_r.Get("Recontact")).Date.AddHours(t0 \ 100).AddMinutes(t0 Mod 100)
        Dim b = CDate(_r.Get("endDate")).Date.AddHours(t1 \ 100).AddMinutes(t1 Mod 100)
        _r.Set("Duration", Math.Max(0, (b - a).TotalMinutes)) : _r.Set("DurType", "M")
    End Sub

    Public Function GetByKey(ActivityCode As Integer) As Boolean
        _key = Nothing
        If Not _r.Load("ClgCode=@p0", ActivityCode) Then Return False
        _key = ActivityCode
        Return True
    End Function

    Public Function Add() As Integer
        Try
            Dim key = CInt(_c.Scalar("SELECT COALESCE(MAX(ClgCode),0)+1 FROM OCLG"))
            _r.Set("ClgCode", key)
            For Each d In {New With {.K = "Action", .V = CObj("C")}, New With {.K = "CntctDate", .V = CObj(Date.Today)},
                           New With {.K = "AttendUser", .V = CObj(_c.UserSignature)}, New With {.K = "UserSign", .V = CObj(_c.UserSignature)},
                           New With {.K = "Closed", .V = CObj("N")}, New With {.K = "personal", .V = CObj("N")}}
                If Not _r.Changed.Contains(d.K) Then _r.Set(d.K, d.V)
            Next
            If Not _r.Changed.Contains("Recontact") Then _r.Set("Recontact", Date.Today)
            If Not _r.Changed.Contains("endDate") Then _r.Set("endDate", _r.Vals("Recontact"))
            SetDuration()
            _r.Insert()
            _key = key : _c.SetNewKey(key)
            Return _c.SetError(0, "")
        Catch ex As Exception
            Return _c.Fail(ex)
        End Try
    End Function

    Public Function Update() As Integer
        Try
            If _key Is Nothing Then Return _c.SetError(-2028, "No matching records found")
            SetDuration()
            _r.Update("ClgCode=@p0", _key)
            Return _c.SetError(0, "")
        Catch ex As Exception
            Return _c.Fail(ex)
        End Try
    End Function
End Class
