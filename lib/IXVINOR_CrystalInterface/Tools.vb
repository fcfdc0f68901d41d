Namespace IXVINOR_CrystalTools
    Public NotInheritable Class Tools
        ''' <summary>
        ''' Le moteur d'états installé, ou Nothing s'il n'y en a pas : l'assemblage ReportRenderer
        ''' (classe ReportRenderer.Renderer, constructeur (nom de l'application)) cherché à côté du programme.
        ''' </summary>
        Public Shared Function getCrystalTools(ByVal pApplication As String) As IXVINOR_CrystalInterface.ICrystalDefinition
            Try
                Dim moteur As Type = Reflection.Assembly.Load("ReportRenderer").GetType("ReportRenderer.Renderer", True)
                Return CType(Activator.CreateInstance(moteur, pApplication), IXVINOR_CrystalInterface.ICrystalDefinition)
            Catch ex As IO.FileNotFoundException
                Return Nothing
            End Try
        End Function
    End Class

    ''' <summary>Importé par les appelants (Imports ...CrystalTools.CrystalTools) ; aucun membre n'en est utilisé.</summary>
    Public NotInheritable Class CrystalTools
    End Class
End Namespace
