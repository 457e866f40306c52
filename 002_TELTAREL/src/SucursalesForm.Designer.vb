Partial Class SucursalesForm
    Private ReadOnly grid As New DataGridView
    Private ReadOnly txtId As New TextBox
    Private ReadOnly txtNombre As New TextBox
    Private ReadOnly txtDomicilio As New TextBox
    Private ReadOnly txtTelefono As New TextBox
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Activo"}
    Private ReadOnly cboPosSinExistencia As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtCodigoPostal As New TextBox
    Private ReadOnly cboBanco As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly chkBajoCosto As New CheckBox With {.Text = "Pedir autorizacion para vender abajo del costo", .Checked = True, .AutoSize = True}
    Private ReadOnly chkRedondear As New CheckBox With {.Text = "Cerrar el ticket de efectivo en cantidades exactas", .AutoSize = True}
    Private ReadOnly txtRedondeoPaso As New TextBox With {.Text = "1.00"}
    Private ReadOnly chkFaltantePermitido As New CheckBox With {.Text = "Faltante permitido: el pagare se firma a partir de", .Checked = True, .AutoSize = True}
    Private ReadOnly txtFaltantePermitido As New TextBox With {.Text = "50.00"}
    Private ReadOnly txtValeDias As New TextBox With {.Text = "0"}
End Class
