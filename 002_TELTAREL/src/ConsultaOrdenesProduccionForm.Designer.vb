Partial Class ConsultaOrdenesProduccionForm
    Inherits Form

    Private ReadOnly cboEstatus As New ComboBox()
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly gridDetalle As New DataGridView()
    Private ReadOnly txtMotivo As New TextBox()
    Private ReadOnly btnTerminar As New Button() With {.Text = "Terminar orden", .Width = 140, .Height = 28, .Enabled = False}
    Private ReadOnly btnReimprimir As New Button() With {.Text = "Reimprimir hojas", .Width = 140, .Height = 28, .Enabled = False}
End Class
