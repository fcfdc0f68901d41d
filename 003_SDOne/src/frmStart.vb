''' <summary>
''' Hidden start form. Its watchdog ends the add-on once the client can no longer be reached.
''' </summary>
Public Class frmStart
    Inherits System.Windows.Forms.Form

    Friend WithEvents TimerWatchDog As New System.Windows.Forms.Timer With {.Interval = 5000}

    Private Sub TimerWatchDog_Tick(sender As Object, e As EventArgs) Handles TimerWatchDog.Tick
        Try
            Dim n As Integer = SBOapp.Forms.Count
        Catch
            TimerWatchDog.Enabled = False
            DoUrgentQuit("Client SAP Business One injoignable")
        End Try
    End Sub
End Class
