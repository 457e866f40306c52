Partial Class ChoferesForm

    Private ReadOnly dtpLicenciaVigencia As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}

End Class
