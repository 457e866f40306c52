Partial Public Class UsuarioLecturaForm
    Inherits Form

    Private ReadOnly txtServidor As New TextBox With {.ReadOnly = True}
    Private ReadOnly txtPuerto As New TextBox With {.ReadOnly = True}
    Private ReadOnly txtBase As New TextBox With {.ReadOnly = True}
    Private ReadOnly txtUsuario As New TextBox With {.ReadOnly = True}
    Private ReadOnly txtPassword As New TextBox With {.ReadOnly = True, .Font = New Font("Consolas", 10.0F)}
    Private ReadOnly btnCrear As New Button With {.Text = "Crear o renovar la contrasena", .BackColor = Color.FromArgb(44, 123, 229), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
    Private ReadOnly lblNota As New Label

End Class
