Partial Class ConsultaOrdenesTallerForm
    Inherits Form

    Private ReadOnly cboEstatus As New ComboBox()
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly gridDetalle As New DataGridView()
    Private ReadOnly btnCancelar As New Button() With {.Text = "Cancelar orden...", .Width = 170, .Height = 28}
    Private ReadOnly btnAplicar As New Button() With {.Text = "Aplicar (surtir refacciones)", .Width = 200, .Height = 28}
End Class
