Partial Class ProcesosEjecutadosForm
    Inherits Form

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly dtpDesde As New DateTimePicker()
    Private ReadOnly dtpHasta As New DateTimePicker()
    Private ReadOnly cboUsuario As New ComboBox()
    Private ReadOnly lblResumen As New Label() With {.AutoSize = False}

End Class
