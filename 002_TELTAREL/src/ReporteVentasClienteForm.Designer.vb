Partial Public Class ReporteVentasClienteForm
    Inherits Form

    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly cboCliente As New ComboBox()
    Private ReadOnly grpFiltros As New GroupBox()
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblConteo As New Label() With {.Font = New System.Drawing.Font("Segoe UI", 10, System.Drawing.FontStyle.Bold), .AutoSize = False}
End Class
