Partial Class ReasignarCuentaPagoForm

    Private ReadOnly grid As New DataGridView
    Private ReadOnly dtpDesde As New DateTimePicker
    Private ReadOnly dtpHasta As New DateTimePicker
    Private ReadOnly cboDestino As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtMotivo As New TextBox
    Private ReadOnly lblActual As New Label
    Private btnMover As Button

End Class
