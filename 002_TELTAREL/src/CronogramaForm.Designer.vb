Imports System.Windows.Forms

Partial Class CronogramaForm
    Private ReadOnly cboRango As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly dtpNueva As New DateTimePicker() With {.Format = DateTimePickerFormat.Custom,
        .CustomFormat = FormatoFecha}
End Class
