Partial Public Class ConsultaComprasForm

    Private ReadOnly txtFolio As New TextBox
    Private ReadOnly cboTipo As New ComboBox
    Private ReadOnly txtProveedor As New TextBox With {.ReadOnly = True}
    Private ReadOnly cboEstatus As New ComboBox
    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly grpFiltros As New GroupBox
    Private ReadOnly grpAcciones As New GroupBox
    Private ReadOnly lblTituloDetalle As New Label With {.AutoSize = False}
    Private ReadOnly grid As New DataGridView
    Private ReadOnly gridDetalle As New DataGridView
    Private ReadOnly txtMotivo As New TextBox
    Private btnCancelar As Button
    Private btnSaldar As Button

End Class
