Public Class frmStart

    ''' <summary>
    ''' Hides the form on every activation, so it stays invisible even when something brings it
    ''' forward.
    ''' </summary>
    Private Sub frmStart_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Me.Hide()
    End Sub

    Private Sub frmStart_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.Visible = False
        ' Lets pending window messages run so the hide takes effect before Main starts.
        Application.DoEvents()
        Call Main()
    End Sub

    Private Sub bAbandonner_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bAbandonner.Click
        End
    End Sub

    Private Sub TimerWatchDog_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerWatchDog.Tick
        ' Static, so the count survives between ticks; it resets after 60 * 30 = 1800 ticks.
        Static Timer As Long = 0
        Try
            ' Disabled while the tick runs and re-enabled only at the end, so an exception leaves
            ' the watchdog stopped.
            Me.TimerWatchDog.Enabled = False
            If SBOapp Is Nothing Then
                Me.tStatut.Text = "SBOapp = Nothing"
            Else
                Me.tStatut.Text = "Connecté à " & SBOapp.Company.Name.ToString
            End If

            Timer += 1

            If Timer >= (60 * 30) Then
                Timer = 0
                IXVINOR_ClassLib.Objets.MaximizeRam(True)
            End If

            Me.TimerWatchDog.Enabled = True
        Catch ex As Exception
            Me.tStatut.Text = ex.Message
            ' Any exception in the tick ends the application.
            DoUrgentQuit("NorneFen : La connexion avec SBO a été interrompue prématurément. Fermeture de NorneFen en cours." & vbCrLf & "Merci de patienter...")
        End Try
    End Sub

End Class
