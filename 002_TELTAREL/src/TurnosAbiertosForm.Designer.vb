Partial Class TurnosAbiertosForm
    Inherits Form

    Private ReadOnly grid As New DataGridView
    Private ReadOnly btnCerrar As New Button With {.Text = "Cerrar turno aqui", .Width = 170, .Height = 34}
    Private ReadOnly btnRefrescar As New Button With {.Text = "Actualizar", .Width = 110, .Height = 34}
    Private ReadOnly lblNadie As New Label With {.AutoSize = True, .ForeColor = Color.DimGray}

End Class
