''' <summary>
''' On load, starts a timer whose ticks advance the progress bar by one, resetting it to zero once
''' it reaches its maximum.
''' </summary>
Public Class frmInfo

    Private Sub frmInfo_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        TimerProgressBar.Start()
    End Sub

    Private Sub TimerProgressBar_Tick(sender As Object, e As EventArgs) Handles TimerProgressBar.Tick
        Try

            If (ProgressBar.Value >= ProgressBar.Maximum) Then
                ProgressBar.Value = 0
            Else
                ProgressBar.Value += 1
            End If

        Catch ex As Exception
            ' Errors are passed to VisualizzaErrori with the handler name instead of being
            ' rethrown.
            VisualizzaErrori("TimerProgressBar_Tick", ex.Message)
        End Try
    End Sub
End Class
