''' <summary>
''' Connection objects shared with the classes of the add-on.
''' </summary>
Public Class clsSDOne
    Public Shared ADOcnSBO As ADODB.Connection
    Public Shared sbocomp As SAPbobsCOM.Company
    Public Shared SBOforms As SAPbouiCOM.Forms
End Class
