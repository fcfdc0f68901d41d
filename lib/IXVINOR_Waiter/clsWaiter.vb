''' <summary>
''' Fenêtre "Merci de patienter" : une petite fenêtre sans bouton, affichée sur son propre thread
''' (boucle de messages à elle), si bien qu'aucun appel ne bloque l'appelant ni n'attend la fenêtre.
''' Position : deux lettres, verticale (H/T haut, C centre, B bas) puis horizontale (G/L gauche,
''' C centre, D/R droite) ; "CC" = centrée.
''' </summary>
Public Class clsWaiter
    Private ReadOnly verrou As New Object
    Private frm As Form
    Private lbl As Label
    Private sMessage As String = ""
    Private sPosition As String = "CC"
    Private bDessus As Boolean
    Private bLance As Boolean
    Private iGen As Integer
    Private bPret As Boolean
    Private bFerme As Boolean

    Public Sub Show(ByVal message As String, Optional ByVal position As String = "CC")
        SyncLock verrou
            sMessage = message
            sPosition = If(position, "CC").ToUpper
            If Not bLance OrElse bFerme Then
                bLance = True : bPret = False : bFerme = False : frm = Nothing
                iGen += 1
                Dim gen As Integer = iGen
                Dim t As New Threading.Thread(Sub() Fenetre(gen))
                t.IsBackground = True
                t.SetApartmentState(Threading.ApartmentState.STA)
                t.Start()
            Else
                Appliquer()
            End If
        End SyncLock
    End Sub

    ''' <summary>Fenêtre de démarrage de l'add-on : centrée et au premier plan.</summary>
    Public Sub ShowForAddOn(ByVal message As String)
        bDessus = True
        Show(message, "CC")
    End Sub

    Public Sub SetMessage(ByVal message As String)
        SyncLock verrou
            sMessage = message
            Appliquer()
        End SyncLock
    End Sub

    Public Sub Close()
        SyncLock verrou
            bFerme = True
            Appliquer()
        End SyncLock
    End Sub

    Public Sub CloseForAddOn()
        Close()
    End Sub

    ' Appelé sous verrou : renvoie l'état courant vers le thread de la fenêtre, sans l'attendre.
    Private Sub Appliquer()
        If bPret Then
            Dim f As Form = frm
            If bFerme Then bPret = False
            Try
                f.BeginInvoke(New MethodInvoker(Sub() MettreAJour(f)))
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub MettreAJour(ByVal f As Form)
        SyncLock verrou
            If Not f Is frm OrElse bFerme Then
                f.Close()
                Exit Sub
            End If
            lbl.Text = sMessage
            f.TopMost = bDessus
            Dim zone As Rectangle = Screen.PrimaryScreen.WorkingArea
            Dim x As Integer = zone.Left + (zone.Width - f.Width) \ 2
            Dim y As Integer = zone.Top + (zone.Height - f.Height) \ 2
            Select Case Left(sPosition, 1)
                Case "H", "T" : y = zone.Top
                Case "B" : y = zone.Bottom - f.Height
            End Select
            Select Case Mid(sPosition & "  ", 2, 1)
                Case "G", "L" : x = zone.Left
                Case "D", "R" : x = zone.Right - f.Width
            End Select
            f.Location = New Point(x, y)
        End SyncLock
    End Sub

    Private Sub Fenetre(ByVal gen As Integer)
        Dim f As Form = Nothing
        Try
            f = New Form With {.FormBorderStyle = FormBorderStyle.FixedSingle, .ControlBox = False, .ShowInTaskbar = False,
                               .StartPosition = FormStartPosition.Manual, .Size = New Size(340, 110), .Text = "Patientez..."}
            Dim l As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}
            f.Controls.Add(l)
            AddHandler f.Shown, Sub()
                                    SyncLock verrou
                                        If gen = iGen Then frm = f : lbl = l : bPret = Not bFerme
                                    End SyncLock
                                    MettreAJour(f)
                                End Sub
            Application.Run(f)
        Catch ex As Exception
            ' Sans écran la fenêtre ne peut pas s'ouvrir : le traitement de l'appelant continue.
            Debug.WriteLine("clsWaiter : " & ex.Message)
        Finally
            SyncLock verrou
                If frm Is f Then frm = Nothing : bPret = False
            End SyncLock
        End Try
    End Sub
End Class
