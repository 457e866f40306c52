Partial Class ConsultaChecadasForm
    Inherits Form

    Private ReadOnly pestanas As New TabControl()

    ' ----- pestana Checadas -----
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly cboSucursal As New ComboBox()
    Private ReadOnly txtEmpleado As New TextBox()
    Private ReadOnly lblEmpleado As New Label()
    Private ReadOnly chkSinResolver As New CheckBox() With {.Text = "Solo las que no tienen empleado"}
    Private ReadOnly txtEmpleadoManual As New TextBox()
    Private ReadOnly lblEmpleadoManual As New Label()
    Private ReadOnly dtpFechaManual As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHoraManual As New DateTimePicker() With {.Format = DateTimePickerFormat.Time, .ShowUpDown = True}
    Private ReadOnly cboTipoMarca As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}

    ' ----- pestana Aperturas -----
    Private ReadOnly gridAperturas As New DataGridView()
    Private ReadOnly gridEncargados As New DataGridView()
    Private ReadOnly cboSucursalApertura As New ComboBox()
    Private ReadOnly dtpApDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpApHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly txtEncargado As New TextBox()
    Private ReadOnly lblEncargado As New Label()

End Class
