Partial Class ManoObraAgricolaForm
    Inherits Form

    ' Lista de dias.
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly dtpFecha As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly lblResumen As New Label With {.AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}

    ' Captura del dia.
    Private ReadOnly txtTrabajador As New TextBox With {.ReadOnly = True}
    Private ReadOnly txtRancho As New TextBox With {.ReadOnly = True}
    Private ReadOnly txtArea As New TextBox
    Private ReadOnly txtLabor As New TextBox With {.ReadOnly = True}
    Private ReadOnly numCantidad As New NumericUpDown With {.Maximum = 1000000D,
                                                           .DecimalPlaces = 2,
                                                           .ThousandsSeparator = True}
    Private ReadOnly numTarifa As New NumericUpDown With {.Maximum = 1000000D,
                                                         .DecimalPlaces = 4,
                                                         .ThousandsSeparator = True}
    Private ReadOnly btnAgregar As New Button With {.Text = "Agregar", .Width = 110}
    Private ReadOnly gridDia As New DataGridView()
    Private ReadOnly btnQuitar As New Button With {.Text = "Quitar renglón", .Width = 130}
    Private ReadOnly btnGuardar As New Button With {.Text = "Guardar día", .Width = 130}
    Private ReadOnly btnNuevo As New Button With {.Text = "Nuevo", .Width = 110}
    Private ReadOnly lblNota As New Label With {.AutoSize = True,
                                               .ForeColor = Color.DimGray}
End Class
