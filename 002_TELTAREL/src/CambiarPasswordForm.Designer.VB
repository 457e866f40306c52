Partial Class CambiarPasswordForm
    Inherits Form

    Private ReadOnly txtActual As New TextBox With {.UseSystemPasswordChar = True}
    Private ReadOnly txtNueva As New TextBox With {.UseSystemPasswordChar = True}
    Private ReadOnly txtRepetir As New TextBox With {.UseSystemPasswordChar = True}
    Private ReadOnly lblError As New Label With {.ForeColor = Color.Firebrick}
    Private ReadOnly btnCambiar As New Button With {.Text = "Cambiar contraseña"}
End Class
