Partial Public Class InicializarSistemaForm
    Inherits Form

    Private ReadOnly optActual As New RadioButton
    Private ReadOnly optNueva As New RadioButton With {.Text = "Crear una base NUEVA y trabajar en ella"}
    Private ReadOnly txtNombreNueva As New TextBox
    Private ReadOnly txtClave As New TextBox With {.PasswordChar = "*"c}
    Private ReadOnly lblAviso As New Label
End Class
