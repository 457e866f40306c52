Partial Class CiclosAgricolaForm
    Inherits Form

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly txtRancho As New TextBox With {.ReadOnly = True, .TabStop = True}
    Private ReadOnly txtProducto As New TextBox With {.ReadOnly = True, .TabStop = True}
    Private ReadOnly txtSector As New TextBox With {.ReadOnly = True, .TabStop = True}
    Private ReadOnly dtpSiembra As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly numSuperficie As New NumericUpDown With {.Maximum = 100000, .DecimalPlaces = 2, .ThousandsSeparator = True}
    Private ReadOnly txtComentarios As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical}
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Activo", .AutoSize = True}
    Private ReadOnly txtCodigo As New TextBox With {.CharacterCasing = CharacterCasing.Upper, .MaxLength = 30}
    Private ReadOnly dtpPronosticada As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .ShowCheckBox = True}
    Private ReadOnly dtpCierre As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .ShowCheckBox = True}
    Private ReadOnly numPresupuesto As New NumericUpDown With {.Maximum = 100000000, .DecimalPlaces = 2, .ThousandsSeparator = True}
    Private ReadOnly lblInfo As New Label With {.AutoSize = True, .ForeColor = Color.DimGray}

End Class
