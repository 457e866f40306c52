Partial Class BuscarDocumentoMuestraForm
    Private ReadOnly txtFiltro As New TextBox
    Private ReadOnly grid As New DataGridView
    Private ReadOnly lblConteo As New Label With {.AutoSize = False}
End Class
