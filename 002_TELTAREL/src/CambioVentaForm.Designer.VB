Partial Class CambioVentaForm
    Inherits Form

    Private ReadOnly reloj As New Timer With {.Interval = 1000}
    Private ReadOnly btnAceptar As New Button With {.FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(0, 150, 60), .ForeColor = Color.White, .Font = New Font("Segoe UI", 18, FontStyle.Bold)}
End Class
