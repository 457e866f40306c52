Partial Class CuentasContablesForm

    Private ReadOnly grid As New DataGridView
    Private ReadOnly txtId As New TextBox
    Private ReadOnly txtCodigo As New TextBox
    Private ReadOnly txtNombre As New TextBox
    Private ReadOnly cboNaturaleza As New ComboBox
    Private ReadOnly cboTipoCuenta As New ComboBox
    Private ReadOnly cboParent As New ComboBox
    Private ReadOnly txtAgrupadorSat As New TextBox
    Private ReadOnly chkAceptaMovimientos As New CheckBox With {.Text = "Acepta movimientos (no es cuenta resumen)"}
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Activo"}

End Class
