Partial Public Class WhatsAppBandejaForm
    Inherits Form

    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.[Short]}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.[Short]}
    Private ReadOnly cboEstado As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly gridCosto As New DataGridView()
    Private ReadOnly lblTotales As New Label With {.AutoSize = False, .Height = 38}

End Class
