' Lets the signed-in user change their own password. It checks locally only that the new password
' and its repetition match. It then sends the current and new values to ClienteApi and shows any
' server error inline. On success it closes with DialogResult.OK.
Option Strict On

Public Class CambiarPasswordForm
    Inherits Form

    Private ReadOnly txtActual As TextBox = New TextBox With {.UseSystemPasswordChar = True}
    Private ReadOnly txtNueva As TextBox = New TextBox With {.UseSystemPasswordChar = True}
    Private ReadOnly txtRepetir As TextBox = New TextBox With {.UseSystemPasswordChar = True}
    Private ReadOnly lblError As Label = New Label With {.ForeColor = Color.Firebrick}
    Private ReadOnly btnCambiar As Button = New Button With {.Text = "Cambiar contraseña"}

    Public Sub New()
        Text = "Cambiar mi contraseña - " & Sesion.NombreUsuarioActual
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(560, 270)

        UiHelpers.AgregarCampo(Me, "Actual", 20, 28, txtActual, 300, 32, 150, Nothing)
        UiHelpers.AgregarCampo(Me, "Nueva", 20, 76, txtNueva, 300, 32, 150, Nothing)
        UiHelpers.AgregarCampo(Me, "Repetir la nueva", 20, 124, txtRepetir, 300, 32, 150, Nothing)
        lblError.SetBounds(20, 168, 520, 40)
        btnCambiar.SetBounds(20, 214, 220, 40)
        Controls.AddRange({lblError, btnCambiar})
        ' Enter in any field triggers the change, same as clicking the button.
        AcceptButton = btnCambiar
        AddHandler btnCambiar.Click, AddressOf CambiarClick
        ' Each password box is linked to TecladoFlotante with its own caption.
        TecladoFlotante.Vincular(txtActual, "Contraseña actual")
        TecladoFlotante.Vincular(txtNueva, "Contraseña nueva")
        TecladoFlotante.Vincular(txtRepetir, "Repite la contraseña nueva")
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub CambiarClick(sender As Object, e As EventArgs)
        ' Clearing first means a stale error never stays next to a new attempt.
        lblError.Text = ""
        ' The match is the only local rule; an empty new password passes this check when both
        ' boxes are empty, and any other rule is left to the server.
        If txtNueva.Text <> txtRepetir.Text Then
            lblError.Text = "La contraseña nueva y su repetición no coinciden."
            txtRepetir.Focus()
            Return
        End If

        Try
            ClienteApi.CambiarMiPassword(txtActual.Text, txtNueva.Text)
        Catch ex As Exception
            ' The server's message is shown in the red label, and the form stays open for another
            ' try.
            lblError.Text = ex.Message
            Return
        End Try

        MessageBox.Show("Tu contraseña se cambió. Úsala la próxima vez que entres.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
