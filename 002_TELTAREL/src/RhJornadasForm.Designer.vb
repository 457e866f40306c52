Imports System.Windows.Forms

Partial Class RhJornadasForm
    Inherits Form

    Private ReadOnly cboSucursal As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboEmpleado As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboEstado As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly btnCalcular As New Button With {.Text = "Calcular jornadas", .Width = 160}
    Private ReadOnly btnBuscar As New Button With {.Text = "Buscar", .Width = 110}
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblConteo As New Label With {.AutoSize = False, .Width = 1000,
        .Font = New Font("Segoe UI Semibold", 10, FontStyle.Bold)}
    Private ReadOnly gridResumen As New DataGridView()
    Private ReadOnly lblJornada As New Label With {.AutoSize = False, .Width = 420,
        .Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold)}
    Private ReadOnly dtpEntrada As New DateTimePicker With {
        .Format = DateTimePickerFormat.Custom, .CustomFormat = FormatoPos.FormatoFechaHora,
        .ShowCheckBox = True, .Checked = False}
    Private ReadOnly dtpSalida As New DateTimePicker With {
        .Format = DateTimePickerFormat.Custom, .CustomFormat = FormatoPos.FormatoFechaHora,
        .ShowCheckBox = True, .Checked = False}
    Private ReadOnly cboEstadoCorregir As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtMotivo As New TextBox With {.MaxLength = 255}
End Class
