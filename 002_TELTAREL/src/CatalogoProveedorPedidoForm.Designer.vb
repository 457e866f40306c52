Partial Class CatalogoProveedorPedidoForm

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly chkSoloFaltantes As New CheckBox() With {.Text = "Solo lo que falta", .Checked = True, .AutoSize = True}
    Private ReadOnly lblResumen As New Label() With {.AutoSize = True}
    Private ReadOnly btnAgregar As New Button() With {.Text = "Agregar marcados al pedido", .Height = 32}
    Private ReadOnly btnLimites As New Button() With {.Text = "Poner limites sugeridos", .Height = 32}

End Class
