Partial Class ConsultaMaquilaForm
    Inherits Form

    Private ReadOnly cboMaquilador As New ComboBox
    Private ReadOnly cboEstatus As New ComboBox
    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly btnBuscar As New Button With {.Text = "Buscar", .Width = 90, .Height = 32}
    Private ReadOnly btnImprimir As New Button With {.Text = "Imprimir hoja", .Width = 110, .Height = 32}
    Private ReadOnly btnCancelar As New Button With {.Text = "Cancelar recepcion", .Width = 135, .Height = 32}
    Private ReadOnly pestanas As New TabControl
    Private ReadOnly gridRecepciones As New DataGridView
    Private ReadOnly gridEnvios As New DataGridView
    Private ReadOnly gridDetalle As New DataGridView
    Private ReadOnly lblDetalle As New Label With {.ForeColor = Color.DimGray}

End Class
