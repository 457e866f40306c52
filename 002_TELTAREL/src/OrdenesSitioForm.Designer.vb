Partial Class OrdenesSitioForm
    Inherits Form

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly cboEstado As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtDoc As New TextBox()
    Private ReadOnly btnCancelar As New Button() With {.Text = "Cancelar ticket en el sitio"}
    Private ReadOnly btnDevolver As New Button() With {.Text = "Devolver todo en el sitio"}
    Private ReadOnly btnReenviar As New Button() With {.Text = "Reenviar la del error", .Enabled = False}
End Class
