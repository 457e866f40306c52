Partial Class AdelantosEmpleadosForm

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly gridMovimientos As New DataGridView()
    Private ReadOnly cboSucursal As New ComboBox()
    Private ReadOnly cboEstado As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtEmpleado As New TextBox()
    Private ReadOnly lblEmpleado As New Label()
    Private ReadOnly dtpFecha As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly txtCantidad As New TextBox() With {.TextAlign = HorizontalAlignment.Right}
    Private ReadOnly txtObservaciones As New TextBox()

    Private btnCancelar As Button
    Private btnReabrir As Button
    Private btnAnularDiferimiento As Button
    Private btnEstadoCuenta As Button

End Class
