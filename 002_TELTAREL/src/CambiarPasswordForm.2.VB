Public Class CambiarPasswordForm

    Public Sub New()
        Text = "Cambiar mi contraseña - " & Sesion.NombreUsuarioActual
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(560, 270)

        UiHelpers.AgregarCampo(Me, "Actual", 20, 28, txtActual, 300, 32, 150)
        UiHelpers.AgregarCampo(Me, "Nueva", 20, 76, txtNueva, 300, 32, 150)
        UiHelpers.AgregarCampo(Me, "Repetir la nueva", 20, 124, txtRepetir, 300, 32, 150)
        lblError.SetBounds(20, 168, 520, 40)
        btnCambiar.SetBounds(20, 214, 220, 40)

        Controls.AddRange(New Control() {lblError, btnCambiar})
        AcceptButton = btnCambiar
        AddHandler btnCambiar.Click, AddressOf CambiarClick
        TecladoFlotante.Vincular(txtActual, "Contraseña actual")
        TecladoFlotante.Vincular(txtNueva, "Contraseña nueva")
        TecladoFlotante.Vincular(txtRepetir, "Repite la contraseña nueva")
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub CambiarClick(sender As Object, e As EventArgs)
        lblError.Text = ""
        If txtNueva.Text <> txtRepetir.Text Then
            lblError.Text = "La contraseña nueva y su repetición no coinciden."
            txtRepetir.Focus()
            Exit Sub
        End If

        Try
            ClienteApi.CambiarMiPassword(txtActual.Text, txtNueva.Text)
        Catch ex As Exception
            lblError.Text = ex.Message
            Exit Sub
        End Try

        MessageBox.Show("Tu contraseña se cambió. Úsala la próxima vez que entres.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
