''' <summary>Importé par les appelants (Imports ...MessageWaiter) ; aucun membre n'en est utilisé.</summary>
Public NotInheritable Class MessageWaiter
End Class
