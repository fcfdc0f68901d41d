Imports System.IO

''' <summary>Settings kept on the user's machine: one file per application, lines "section|key=value".</summary>
Friend Class LocalSettings
    Private Shared ReadOnly Lock As New Object

    Private Shared Function FileOf(ByVal pApp As String) As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "IXVINOR", pApp & ".settings")
    End Function

    Private Shared Function Read(ByVal pApp As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        Dim f As String = FileOf(pApp)
        If File.Exists(f) Then
            For Each l As String In File.ReadAllLines(f)
                Dim i As Integer = l.IndexOf("="c)
                If i > 0 Then d(l.Substring(0, i)) = l.Substring(i + 1)
            Next
        End If
        Return d
    End Function

    Public Shared Function GetValue(ByVal pApp As String, ByVal pSection As String, ByVal pKey As String, ByVal pDefault As String) As String
        SyncLock Lock
            Dim v As String = Nothing
            Return If(Read(pApp).TryGetValue(pSection & "|" & pKey, v), v, pDefault)
        End SyncLock
    End Function

    ''' <summary>Stores pValue (Nothing removes the key).</summary>
    Public Shared Sub SetValue(ByVal pApp As String, ByVal pSection As String, ByVal pKey As String, ByVal pValue As String)
        SyncLock Lock
            Dim d = Read(pApp)
            If pValue Is Nothing Then
                d.Remove(pSection & "|" & pKey)
            Else
                d(pSection & "|" & pKey) = pValue.Replace(vbCr, " ").Replace(vbLf, " ")
            End If
            Dim f As String = FileOf(pApp)
            Directory.CreateDirectory(Path.GetDirectoryName(f))
            File.WriteAllLines(f, d.Select(Function(kv) kv.Key & "=" & kv.Value))
        End SyncLock
    End Sub
End Class
