' Stand-in for the COM release of the ERP host's objects: here the host (stubs/SAPbouiCOM, stubs/SAPbobsCOM)
' is plain .NET objects, not COM, and Mono's Marshal.ReleaseComObject throws on those. Compiled into the
' projects that release host objects; it shadows System.Runtime.InteropServices.Marshal there.
Namespace Global.System.Runtime.InteropServices
    Friend NotInheritable Class Marshal
        Public Shared Function ReleaseComObject(o As Object) As Integer
            Return 0
        End Function
    End Class
End Namespace
