Partial Public Class FaltantesCajaForm

    Private ReadOnly grid As New DataGridView With {
        .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .ReadOnly = True,
        .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
        .MultiSelect = False}
    Private ReadOnly dtpDesde As New DateTimePicker() With {
        .Format = DateTimePickerFormat.Custom, .CustomFormat = FormatoPos.FormatoFecha}
    Private ReadOnly dtpHasta As New DateTimePicker() With {
        .Format = DateTimePickerFormat.Custom, .CustomFormat = FormatoPos.FormatoFecha}
    Private ReadOnly cboEstado As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly btnAsignar As New Button() With {.Text = "Descontar a...", .Width = 150, .Height = 34}
    Private ReadOnly btnQuitar As New Button() With {.Text = "No descontarlo...", .Width = 150, .Height = 34}
    Private ReadOnly lblDetalle As New Label() With {.AutoSize = False}
    Private txtBuscar As TextBox

End Class
