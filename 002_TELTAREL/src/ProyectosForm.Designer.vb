Partial Class ProyectosForm
    Inherits Form

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly gridGastos As New DataGridView()
    Private ReadOnly txtNombre As New TextBox()
    Private ReadOnly cboSucursal As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtPresupuesto As New TextBox()
    Private ReadOnly dtpInicio As New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = FormatoPos.FormatoFecha}
    Private ReadOnly txtNotas As New TextBox()
    Private ReadOnly chkCerrado As New CheckBox() With {.Text = "Cerrado (ya no acepta gastos)", .AutoSize = True}

    Private ReadOnly btnNuevo As New Button() With {.Text = "Nuevo"}
    Private ReadOnly btnGuardar As New Button() With {.Text = "Dar de alta"}

    Private ReadOnly lblAvance As New Label() With {.AutoSize = False, .Font = New Font("Segoe UI", 11, FontStyle.Bold)}
    Private ReadOnly lblConteo As New Label() With {.AutoSize = False, .ForeColor = Color.DimGray}

End Class
