''' <summary>
''' Décompression des archives ZIP, confiée à System.IO.Compression.
''' Moteur par défaut : extraction du framework, qui échoue si un fichier existe déjà.
''' AutomationZIP (repli) : extraction entrée par entrée, noms "\" ramenés au séparateur local,
''' fichiers existants remplacés si pEcraser, sinon conservés.
''' </summary>
Public Class IXVINOR_ZIP
    Public Enum en_MoteurZIP
        FrameworkZIP = 0
        AutomationZIP = 1
    End Enum

    Public Shared Property MoteurZIP As en_MoteurZIP = en_MoteurZIP.FrameworkZIP

    Public Shared Sub UnZip(ByVal pFichierZip As String, ByVal pRepertoire As String, ByVal pEcraser As Boolean)
        pFichierZip = CheminLocal(pFichierZip)
        pRepertoire = CheminLocal(pRepertoire)
        Directory.CreateDirectory(pRepertoire)
        If MoteurZIP = en_MoteurZIP.FrameworkZIP Then
            ZipFile.ExtractToDirectory(pFichierZip, pRepertoire)
            Exit Sub
        End If
        Dim racine As String = Path.GetFullPath(pRepertoire).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Using archive As ZipArchive = ZipFile.OpenRead(pFichierZip)
            For Each entree As ZipArchiveEntry In archive.Entries
                Dim cible As String = Path.GetFullPath(Path.Combine(racine, CheminLocal(entree.FullName)))
                If cible.Length + 1 = racine.Length OrElse CheminLocal(entree.FullName).EndsWith(Path.DirectorySeparatorChar) Then
                    Directory.CreateDirectory(cible)
                ElseIf pEcraser OrElse Not File.Exists(cible) Then
                    Directory.CreateDirectory(Path.GetDirectoryName(cible))
                    entree.ExtractToFile(cible, True)
                End If
            Next
        End Using
    End Sub

    Private Shared Function CheminLocal(ByVal chemin As String) As String
        Return chemin.Replace("\"c, Path.DirectorySeparatorChar).Replace("/"c, Path.DirectorySeparatorChar)
    End Function
End Class
