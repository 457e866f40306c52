Imports System.Windows.Forms

Partial Class ConsultaGastosForm
    Inherits Form

    Private ReadOnly cboConcepto As New ComboBox()
    Private ReadOnly cboProyecto As New ComboBox()
    Private ReadOnly cboEstatus As New ComboBox()
    Private ReadOnly cboCaja As New ComboBox()
    Private ReadOnly cboSucursal As New ComboBox()
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly grid As New DataGridView()
End Class
