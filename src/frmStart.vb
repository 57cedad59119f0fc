' Hidden start-up form that launches the add-on's Main and then stays in the background to host
' two timers. One timer reports the connection status and periodically frees memory; the other
' triggers frmErrors refreshes.
Imports IXVINOR_ClassLib


Public Class frmStart

    Private Sub frmStart_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Hides the form again on each activation, in addition to the Visible = False set in Load.
        Me.Hide()                    'Ne fonctionne que si "Visible = false" dans le load ?!
    End Sub

    Private Sub frmStart_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        Me.Visible = False
        System.Windows.Forms.Application.DoEvents()

        ' DoEvents lets the hide take effect before Main starts.
        Call B1_EDI_AddOn.modB1EDI_Addon.Main()

    End Sub

    ''' <summary>
    ''' End terminates the whole process immediately.
    ''' </summary>
    Private Sub bAbandonner_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bAbandonner.Click
        End
    End Sub

#Region "Watchdog"

    Private Sub TimerWatchDog_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerWatchDog.Tick

        ' Static, so the count persists across ticks.
        Static compteur As Long = 0

        Try

            ' Disabling the timer during the tick keeps ticks from overlapping while the status is
            ' read. The timer is enabled again only on success.
            TimerWatchDog.Enabled = False

            If (B1_EDI_AddOn.modB1EDI_Addon.SBOapp Is Nothing) Then
                tStatut.Text = "SBOapp = Nothing"
            Else
                tStatut.Text = "Connecté à " & B1_EDI_AddOn.modB1EDI_Addon.SBOapp.Company.Name.ToString
            End If

            compteur += 1
            If compteur >= 1800 Then   'Toutes les 15 heures environ, on libère de la mémoire pour ce thread
                compteur = 0
                Objets.MaximizeRam(True)
            End If

            TimerWatchDog.Enabled = True

        Catch ex As Exception

            ' Any exception shows its message and then ends the process.
            tStatut.Text = ex.Message

            End

        End Try

    End Sub

#End Region

    Private Sub RefrTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RefrTimer.Tick

        ' Same pattern as the watchdog: the timer is paused while ExecRefresh runs, so refreshes
        ' never overlap.
        RefrTimer.Enabled = False

        frmErrors.ExecRefresh()

        RefrTimer.Enabled = True

    End Sub

End Class
