''' <summary>Importé par les appelants (Imports IXVINOR_ZIP.Zipper) ; aucun membre n'en est utilisé.</summary>
Public NotInheritable Class Zipper
End Class
