Partial Class BitacoraGeneralForm

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly dtpDesde As New DateTimePicker()
    Private ReadOnly dtpHasta As New DateTimePicker()
    Private ReadOnly txtBuscar As New TextBox()
    Private ReadOnly cboUsuario As New ComboBox()
    Private ReadOnly cboAccion As New ComboBox()
    Private ReadOnly cboModulo As New ComboBox()
    Private ReadOnly cboFormulario As New ComboBox()

End Class
