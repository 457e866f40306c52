Partial Public Class VentaForm
    Inherits Form

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Only a user close prompts; system shutdown, Application.Exit or an already-cancelled
        ' close skip the question.
        If Not e.Cancel AndAlso e.CloseReason = CloseReason.UserClosing Then
            ' Pregunta antes de cerrar si hay tickets guardados sin cobrar
            ' en memoria, que se perderían al cerrar.
            If franjaTickets.PendientesEnMemoria > 0 AndAlso MessageBox.Show(Me, "Hay " & franjaTickets.PendientesEnMemoria & " ticket(s) guardado(s) en esta pantalla sin cobrar." & Environment.NewLine &
                            "Si la cierras se pierden. ¿Cerrar de todos modos?",
                            Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                ' Any answer but Yes keeps the form open, and No is the default button.
                e.Cancel = True
            End If
        End If
        ' Runs last so FormClosing handlers see this cancel.
        MyBase.OnFormClosing(e)
    End Sub

End Class
