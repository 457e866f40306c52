Partial Class CatalogosNominaForm
    Inherits Form

    Private ReadOnly pestanas As New TabControl()

    Private ReadOnly gridPeriodos As New DataGridView()
    Private ReadOnly txtPeriodoId As New TextBox()
    Private ReadOnly txtPeriodoDesc As New TextBox()
    Private ReadOnly txtPeriodoDias As New TextBox() With {.TextAlign = HorizontalAlignment.Right}
    Private ReadOnly chkPeriodoActivo As New CheckBox() With {.Text = "Activo", .Checked = True}

    Private ReadOnly gridPuestos As New DataGridView()
    Private ReadOnly txtPuestoId As New TextBox()
    Private ReadOnly txtPuestoDesc As New TextBox()
    Private ReadOnly chkPuestoActivo As New CheckBox() With {.Text = "Activo", .Checked = True}

    Private ReadOnly gridContratos As New DataGridView()
    Private ReadOnly txtContratoId As New TextBox()
    Private ReadOnly txtContratoDesc As New TextBox()
    Private ReadOnly chkContratoActivo As New CheckBox() With {.Text = "Activo", .Checked = True}

    Private ReadOnly gridFestivos As New DataGridView()
    Private ReadOnly numAnio As New NumericUpDown() With {.Minimum = 2000, .Maximum = 2100}
    Private ReadOnly dtpFestivo As New DateTimePicker() With {.Format = DateTimePickerFormat.[Short]}
    Private ReadOnly txtFestivoDesc As New TextBox()

    Private ReadOnly gridVariables As New DataGridView()
    Private ReadOnly txtVariableId As New TextBox()
    Private ReadOnly txtVariableNombre As New TextBox()
    Private ReadOnly txtVariableDesc As New TextBox()
    Private ReadOnly cboVariableTipo As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly chkVariableActiva As New CheckBox() With {.Text = "Activa", .Checked = True}

    Private ReadOnly gridJefes As New DataGridView()
    Private ReadOnly txtJefeEmpleado As New TextBox()
    Private ReadOnly lblJefeEmpleado As New Label()
    Private ReadOnly cboJefeSucursal As New ComboBox()
End Class
