' Stand-in for the ERP host's DI API (SAPbobsCOM): SBObob and the company services the add-on calls.

Public Class SBObob
    Private ReadOnly _c As Company

    Friend Sub New(c As Company)
        _c = c
    End Sub

    Private Function Run(sql As String, ParamArray args() As Object) As Recordset
        Dim rs As New Recordset(_c)
        rs.R = _c.Query(sql, args)
        Return rs
    End Function

    ' Permission of a user: 0 full, 1 read-only, 2 none (USR3; a superuser has full rights by default).
    Public Function GetSystemPermission(UserCode As String, PermissionID As String) As Recordset
        Return Run("SELECT CASE COALESCE(T1.Permission, CASE WHEN T0.SUPERUSER='Y' THEN 'F' ELSE 'N' END) WHEN 'F' THEN 0 WHEN 'R' THEN 1 ELSE 2 END AS Permission " &
                   "FROM OUSR T0 LEFT JOIN USR3 T1 ON T1.UserLink=T0.USERID AND T1.PermId=@p1 WHERE T0.USER_CODE=@p0", UserCode, PermissionID)
    End Function

    Public Function ConvertEnumValueToValidValue(EnumName As String, EnumValue As Object) As String
        If EnumName = "BoPermission" Then Return "FRN".Substring(Math.Min(2, Math.Max(0, CInt(EnumValue))), 1)
        Return CStr(EnumValue)
    End Function

    Public Function GetFieldValidValues(TableName As String, FieldName As String) As Recordset
        Return Run("SELECT T1.FldValue, T1.Descr FROM CUFD T0 JOIN UFD1 T1 ON T1.TableID=T0.TableID AND T1.FieldID=T0.FieldID " &
                   "WHERE T0.TableID=@p0 AND T0.AliasID=@p1 ORDER BY T1.IndexID", TableName, If(FieldName.StartsWith("U_"), FieldName.Substring(2), FieldName))
    End Function

    ' Formats with the company's decimals and separators (OADM).
    Public Function Format_MoneyToString(Money As Double, Precision As BoMoneyPrecisionTypes) As Recordset
        Dim col = {"SumDec", "PriceDec", "RateDec", "QtyDec", "PercentDec", "MeasureDec"}(CInt(Precision))
        Return Run("SELECT REPLACE(REPLACE(REPLACE(FORMAT(@p0, " & col & "), ',', '~'), '.', DecSep), '~', ThousSep) FROM OADM", Money)
    End Function

    ' Reads a date typed in the company's display format (OADM.DateFormat, DateSep) or as yyyyMMdd.
    Public Function Format_StringToDate(DateString As String) As Recordset
        Return Run("SELECT COALESCE(STR_TO_DATE(@p0, REPLACE(ELT(DateFormat+1,'%d/%m/%y','%d/%m/%Y','%m/%d/%y','%m/%d/%Y','%Y/%m/%d','%d/%M/%Y','%y/%m/%d'),'/',DateSep)), " &
                   "STR_TO_DATE(@p0,'%Y%m%d')) FROM OADM", DateString)
    End Function
End Class

Public Class ICompanyService
    Friend C As Company

    Public Function GetBusinessService(serviceCode As ServiceTypes) As Object
        ' serviceCode is ignored, so every call returns a form preferences service bound to this
        ' company, whereas the DI API returns the service that matches the code.
        Return New FormPreferencesService With {.C = C}
    End Function

    Public Function GetAdminInfo() As AdminInfo
        Dim r = C.Query("SELECT RestrictOrd, CreditRest, CommitRest FROM OADM")
        Dim yn = Function(i As Integer) If(r.Rows.Count > 0 AndAlso CStr(Field.NotNull(r.Rows(0)(i), BoFieldTypes.db_Alpha)) = "Y", BoYesNoEnum.tYES, BoYesNoEnum.tNO)
        Return New AdminInfo With {.RestrictOrders = yn(0), .CreditRestriction = yn(1), .CommitmentRestriction = yn(2)}
    End Function
End Class

Public Class CompanyService
    Inherits ICompanyService

    Friend Sub New(c As Company)
        Me.C = c
    End Sub
End Class

Public Class AdminInfo
    Public Property RestrictOrders As BoYesNoEnum
    Public Property CreditRestriction As BoYesNoEnum
    Public Property CommitmentRestriction As BoYesNoEnum
End Class

' Column preferences of a form type per user, kept in CPRF.
Public Class IFormPreferencesService
    Friend C As Company

    Public Function GetDataInterface(id As FormPreferencesServiceDataInterfaces) As Object
        ' The id is ignored and column preference parameters always come back, unlike the DI API,
        ' which returns the data interface named by id.
        Return New ColumnsPreferencesParams
    End Function

    Public Function GetColumnsPreferences(params As IColumnsPreferencesParams) As IColumnsPreferences
        Dim res As New ColumnsPreferences
        For Each row In C.Query("SELECT ItemID, ColID, Width, VisInForm, EditInForm FROM CPRF WHERE FormID=@p0 AND UserSign=@p1", params.FormID, params.User).Rows
            res.List.Add(New ColumnPreferences With {.FormID = params.FormID, .User = params.User, .ItemNumber = CStr(row(0)), .Column = CStr(row(1)),
                         .Width = CInt(Field.NotNull(row(2), BoFieldTypes.db_Numeric)),
                         .VisibleInForm = If(CStr(row(3)) = "Y", BoYesNoEnum.tYES, BoYesNoEnum.tNO), .EditableInForm = If(CStr(row(4)) = "Y", BoYesNoEnum.tYES, BoYesNoEnum.tNO)})
        Next
        Return res
    End Function

    Public Sub UpdateColumnsPreferences(params As IColumnsPreferencesParams, prefs As IColumnsPreferences)
        For Each p In prefs.List
            C.Exec("DELETE FROM CPRF WHERE FormID=@p0 AND UserSign=@p1 AND ItemID=@p2 AND ColID=@p3", params.FormID, params.User, p.ItemNumber, p.Column)
            C.Exec("INSERT INTO CPRF (FormID, UserSign, ItemID, ColID, Width, VisInForm, EditInForm) VALUES (@p0,@p1,@p2,@p3,@p4,@p5,@p6)", params.FormID, params.User,
                   p.ItemNumber, p.Column, p.Width, If(p.VisibleInForm = BoYesNoEnum.tYES, "Y", "N"), If(p.EditableInForm = BoYesNoEnum.tYES, "Y", "N"))
        Next
    End Sub
End Class

Public Class FormPreferencesService
    Inherits IFormPreferencesService
End Class

Public Class IColumnsPreferencesParams
    Public Property FormID As String = ""
    Public Property User As Integer
End Class

Public Class ColumnsPreferencesParams
    Inherits IColumnsPreferencesParams
End Class

Public Class IColumnsPreferences
    Friend List As New List(Of ColumnPreferences)

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(Index As Object) As ColumnPreferences
        Get
            Return List(CInt(Index))
        End Get
    End Property

    Public Function Add() As ColumnPreferences
        Dim p As New ColumnPreferences
        List.Add(p)
        Return p
    End Function

    Public Sub ToXMLFile(FileName As String)
        Dim x As New XElement("ColumnsPreferences", List.Select(Function(p) New XElement("ColumnPreferences",
            New XElement("FormID", p.FormID), New XElement("User", p.User), New XElement("ItemNumber", p.ItemNumber), New XElement("Column", p.Column),
            New XElement("Width", p.Width), New XElement("VisibleInForm", p.VisibleInForm), New XElement("EditableInForm", p.EditableInForm))))
        x.Save(FileName)
    End Sub
End Class

Public Class ColumnsPreferences
    Inherits IColumnsPreferences
End Class

Public Class ColumnPreferences
    Public Property FormID As String = ""
    Public Property User As Integer
    Public Property ItemNumber As String = ""
    Public Property Column As String = ""
    Public Property Width As Integer
    Public Property VisibleInForm As BoYesNoEnum = BoYesNoEnum.tYES
    Public Property EditableInForm As BoYesNoEnum = BoYesNoEnum.tNO
End Class
