Partial Class CatalogoClientesForm

    Private ReadOnly txtFiltro As New TextBox()
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblConteo As New Label() With {.AutoSize = True, .TextAlign = Drawing.ContentAlignment.MiddleLeft}
    Private ReadOnly cboFacturar As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}

End Class
