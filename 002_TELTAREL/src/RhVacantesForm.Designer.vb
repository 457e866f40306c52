Partial Class RhVacantesForm
    Inherits Form

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly chkVerCerradas As New CheckBox() With {.Text = "Ver tambien las cerradas"}
    Private ReadOnly lblConteo As New Label() With {.AutoSize = True}
    Private ReadOnly cboPuesto As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboSucursal As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly numPlazas As New NumericUpDown() With {.Minimum = 1, .Maximum = 99, .Value = 1}
    Private ReadOnly dtpApertura As New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = FormatoPos.FormatoFecha}
    Private ReadOnly chkCerrada As New CheckBox() With {.Text = "Cerrada el"}
    Private ReadOnly dtpCierre As New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = FormatoPos.FormatoFecha, .Enabled = False}
    Private ReadOnly txtMotivo As New TextBox() With {.MaxLength = 200}
    Private ReadOnly txtSolicita As New TextBox() With {.MaxLength = 120}
    Private ReadOnly cboEstado As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtObservaciones As New TextBox() With {.Multiline = True, .Height = 48, .ScrollBars = ScrollBars.Vertical}
    Private ReadOnly btnNuevo As New Button() With {.Text = "Nuevo", .Width = 110}
    Private ReadOnly btnGuardar As New Button() With {.Text = "Guardar", .Width = 110}
    Private ReadOnly btnEntrevistas As New Button() With {.Text = "Entrevistas...", .Width = 130}
End Class
