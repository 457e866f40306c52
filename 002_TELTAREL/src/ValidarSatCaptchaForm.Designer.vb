Partial Class ValidarSatCaptchaForm
    Inherits Form

    Private ReadOnly lblDatos As New Label() With {.AutoSize = False, .Font = New Drawing.Font("Segoe UI", 10.0F)}
    Private ReadOnly pic As New PictureBox() With {
        .SizeMode = PictureBoxSizeMode.Zoom, .BorderStyle = BorderStyle.FixedSingle, .BackColor = Color.White}
    Private ReadOnly btnOtra As New Button() With {.Text = "Otra imagen"}
    Private ReadOnly txtCodigo As New TextBox() With {.MaxLength = 5, .Font = New Drawing.Font("Segoe UI", 16.0F)}
    Private ReadOnly btnConsultar As New Button() With {.Text = "Consultar al SAT", .Font = New Drawing.Font("Segoe UI", 11.0F, FontStyle.Bold)}
    Private ReadOnly lblResultado As New Label() With {.AutoSize = False, .Font = New Drawing.Font("Segoe UI", 11.0F, FontStyle.Bold)}
    Private ReadOnly pnlCodigo As New Panel()

End Class
