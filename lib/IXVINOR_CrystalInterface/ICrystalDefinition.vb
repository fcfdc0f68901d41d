Namespace IXVINOR_CrystalInterface
    ''' <summary>Moteur d'états : ouvre un fichier état (.rpt).</summary>
    Public Interface ICrystalDefinition
        Function loadreport(ByVal pFichier As String) As ICrystalReport

        ''' <summary>Un état ouvert : ses paramètres, sa connexion, son aperçu.</summary>
        Interface ICrystalReport
            Enum en_ReplaceConType
                ConTypeNONE = 0
            End Enum
            Enum en_ModeCnx
                mcConODBC = 0
                mcConOLEDB = 1
            End Enum
            Enum en_ParamType
                ptString = 0
                ptNumber = 1
                ptDate = 2
            End Enum

            ''' <summary>Noms des paramètres, dans l'ordre de l'état.</summary>
            ReadOnly Property Params As IEnumerable(Of String)
            ReadOnly Property ParamType(ByVal pNom As String) As en_ParamType
            Property ParamValue(ByVal pNom As String) As Object
            Function IsOptionalParam(ByVal pNom As String) As Boolean
            ''' <summary>Type de connexion imposé aux tables de l'état ; ConTypeNONE garde celui de l'état.</summary>
            Property ReplaceConType As en_ReplaceConType
            Sub setTrustedLogon(ByVal pServeur As String, ByVal pBase As String, ByVal pToutesTables As Boolean)
            Sub setLogon(ByVal pServeur As String, ByVal pBase As String, ByVal pLogin As String, ByVal pMotDePasse As String, ByVal pMode As en_ModeCnx)
            Sub Preview(ByVal pMode As Integer)
            Sub Dispose()
        End Interface
    End Interface

    ''' <summary>Importé par les appelants (Imports ...FoxitTools) ; aucun membre n'en est utilisé.</summary>
    Public NotInheritable Class FoxitTools
    End Class

    Namespace SAPOEM
        ''' <summary>Importé par les appelants (Imports ...SAPOEM.CrystalView) ; aucun membre n'en est utilisé.</summary>
        Public NotInheritable Class CrystalView
        End Class
    End Namespace
End Namespace
