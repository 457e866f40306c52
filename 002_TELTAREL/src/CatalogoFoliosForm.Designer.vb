Partial Class CatalogoFoliosForm

    Private ReadOnly txtFiltro As New TextBox()
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblConteo As New Label() With {.AutoSize = True}
    Private ReadOnly btnNuevo As New Button() With {.Text = "Nueva serie", .Width = 130, .Height = 30}
    Private ReadOnly btnImprimir As New Button() With {.Text = "Imprimir", .Width = 120, .Height = 30}

End Class
