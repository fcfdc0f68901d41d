''' <summary>
''' Small borderless notice that slides to its place and fades in (GoUp) or out (GoAway).
''' Opacity values run from 0 to 255.
''' </summary>
Public Class frmMessageBulle
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Text of the notice fills the whole form and is centred.
    ''' </summary>
    Private WithEvents lInfos As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}
    Private WithEvents TimerAnim As New Timer With {.Interval = 20}
    ''' <summary>
    ''' Opacite keeps the 0–255 scale, while the form's Opacity property takes 0–1.
    ''' </summary>
    Private Opacite As Double
    ''' <summary>
    ''' Sens is 1 for fading in, -1 for fading out, and 0 (the start value) for moving without
    ''' fading.
    ''' </summary>
    Private Sens As Integer
    Private CibleX, CibleY, Vitesse As Integer
    Public Property OpaciteNominale As Integer = 255

    Public Sub frmMessageBulle_Load(sender As Object, e As EventArgs)
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        BackColor = Color.LightYellow
        Size = New Size(320, 60)
        If Not Controls.Contains(lInfos) Then Controls.Add(lInfos)
        ' Because the target starts at the current position, ticks before BackGround_Move leave
        ' the form in place.
        CibleX = Left : CibleY = Top
    End Sub

    Public Sub SetOpacite(pValeur As Integer)
        ' Clamped and scaled: 300 becomes 255 and gives Opacity 1.0.
        Opacite = Math.Max(0, Math.Min(255, pValeur))
        Opacity = Opacite / 255
    End Sub

    Public Sub SetInfos(pTexte As String)
        lInfos.Text = pTexte
    End Sub

    Public Sub BackGround_Move(pX As Integer, pY As Integer, pVitesse As Integer)
        CibleX = pX : CibleY = pY : Vitesse = Math.Max(1, pVitesse)
        TimerAnim.Enabled = True
    End Sub

    Public Sub GoUp()
        Sens = 1
        TimerAnim.Enabled = True
    End Sub

    Public Sub GoAway()
        Sens = -1
        TimerAnim.Enabled = True
    End Sub

    Private Function Approche(pDe As Integer, pVers As Integer) As Integer
        ' Each step is a quarter of the remaining distance, but never less than Vitesse. From 0 to
        ' 100 with Vitesse 5, Left goes to 25, then 43.
        Dim pas As Integer = Math.Max(Vitesse, Math.Abs(pVers - pDe) \ 4)
        If Math.Abs(pVers - pDe) <= pas Then Return pVers
        Return pDe + Math.Sign(pVers - pDe) * pas
    End Function

    Private Sub TimerAnim_Tick(sender As Object, e As EventArgs) Handles TimerAnim.Tick
        Location = New Point(Approche(Left, CibleX), Approche(Top, CibleY))
        If Sens > 0 Then SetOpacite(Math.Min(OpaciteNominale, Opacite + 16))
        If Sens < 0 Then SetOpacite(Opacite - 16)
        ' The timer stops only once both the position and the fade target are reached.
        If Left = CibleX AndAlso Top = CibleY AndAlso (Sens = 0 OrElse Opacite = If(Sens > 0, OpaciteNominale, 0)) Then TimerAnim.Enabled = False
    End Sub
End Class
