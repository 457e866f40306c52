Partial Class TimbresForm
    Inherits Form

    Private ReadOnly tabs As New TabControl
    Private ReadOnly gridSaldo As New DataGridView With {.Name = "gridSaldo"}
    Private ReadOnly gridCompras As New DataGridView With {.Name = "gridCompras"}
    Private ReadOnly gridConsumo As New DataGridView With {.Name = "gridConsumo"}
    Private ReadOnly dtpDesde As New DateTimePicker With {
        .Format = DateTimePickerFormat.Custom, .CustomFormat = FormatoPos.FormatoFecha, .Width = 110}
    Private ReadOnly dtpHasta As New DateTimePicker With {
        .Format = DateTimePickerFormat.Custom, .CustomFormat = FormatoPos.FormatoFecha, .Width = 110}
    Private ReadOnly cmbOperacion As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 160}
    Private ReadOnly lblAlerta As New Label With {.AutoSize = False, .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)}
End Class
