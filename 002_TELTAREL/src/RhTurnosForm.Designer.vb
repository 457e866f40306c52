Partial Class RhTurnosForm
    Inherits Form

    Private ReadOnly gridTurnos As New DataGridView
    Private ReadOnly txtClave As New TextBox With {.CharacterCasing = CharacterCasing.Upper, .MaxLength = 20}
    Private ReadOnly txtNombre As New TextBox With {.MaxLength = 120}
    Private ReadOnly nudTolerancia As New NumericUpDown With {.Minimum = 0, .Maximum = 240, .Value = 10}
    Private ReadOnly nudFalta As New NumericUpDown With {.Minimum = 0, .Maximum = 480, .Value = 30}
    Private ReadOnly chkComida As New CheckBox With {.Text = "Descuenta la comida"}
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Activo", .Checked = True}
    Private ReadOnly chkVerInactivos As New CheckBox With {.Text = "Ver tambien los inactivos"}
    Private ReadOnly lblConteo As New Label With {.AutoSize = False, .Width = 420, .Font = New Font("Segoe UI Semibold", 9, FontStyle.Bold)}

    Private ReadOnly gridDias As New DataGridView
    Private ReadOnly chkDescanso As New CheckBox With {.Text = "Es descanso"}
    Private ReadOnly dtpEntrada As New DateTimePicker With {.Format = DateTimePickerFormat.Time, .ShowUpDown = True}
    Private ReadOnly dtpSalida As New DateTimePicker With {.Format = DateTimePickerFormat.Time, .ShowUpDown = True}
    Private ReadOnly chkCruza As New CheckBox With {.Text = "Cruza la medianoche (nocturno)"}
    Private ReadOnly nudComida As New NumericUpDown With {.Minimum = 0, .Maximum = 480, .Value = 0}

    Private ReadOnly cboSucursal As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly gridEmpleados As New DataGridView
    Private ReadOnly cboTurnoAsignar As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly gridAsignaciones As New DataGridView

End Class
