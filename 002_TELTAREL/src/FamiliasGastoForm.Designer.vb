Partial Class FamiliasGastoForm
    Inherits Form

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly txtCodigo As New TextBox()
    Private ReadOnly txtNombre As New TextBox()
    Private ReadOnly chkCuentaEnUtilidad As New CheckBox() With {.Text = "Cuenta en la utilidad (es gasto de operacion)"}
    Private ReadOnly chkRequiereEmpleado As New CheckBox() With {.Text = "Pide empleado (la caja ofrece a quien se le pago)"}
    Private ReadOnly chkEmpleadoObligatorio As New CheckBox() With {.Text = "Exigirlo: sin empleado no se registra el gasto"}
    Private ReadOnly chkActivo As New CheckBox() With {.Text = "Activa"}
    Private ReadOnly btnGuardar As New Button() With {.Text = "Guardar"}
    Private ReadOnly btnClasificar As New Button()

End Class
