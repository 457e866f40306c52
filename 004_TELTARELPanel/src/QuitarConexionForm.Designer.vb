Partial Class QuitarConexionForm
    Inherits Form

    Private ReadOnly btnSoloAgenda As New Button With {.Text = "Quitar solo de la agenda (la base no se toca)"}
    Private ReadOnly btnConBase As New Button With {.ForeColor = Color.White,
        .BackColor = Color.FromArgb(192, 57, 43), .FlatStyle = FlatStyle.Flat,
        .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold), .Visible = False}
    Private ReadOnly txtClave As New TextBox With {.UseSystemPasswordChar = True, .Visible = False}
    Private ReadOnly lblBase As New Label With {.ForeColor = Color.DimGray}
    Private ReadOnly lblEstado As New Label
End Class
