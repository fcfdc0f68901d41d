' Stand-in for the maker's licence server: it refuses every key and grants no option.
Friend Class LicenceServer
    Public Shared Function Validate(ByVal pKey As String, ByVal pCompany As String, ByRef pOptions As String) As Boolean
        pOptions = ""
        Return False
    End Function
End Class
