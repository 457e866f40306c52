Partial Class CancelarDevolucionForm
    Inherits Form

    Private ReadOnly grid As New DataGridView
    Private ReadOnly btnCancelar As New Button With {.Text = "Cancelar la devolucion seleccionada", .Width = 260, .Height = 34}
    Private ReadOnly lblAviso As New Label
End Class
