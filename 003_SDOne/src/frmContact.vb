''' <summary>
''' The host's activity (contact) form.
''' </summary>
Public Class frmContact
    Public Const Type As String = "651"
End Class
