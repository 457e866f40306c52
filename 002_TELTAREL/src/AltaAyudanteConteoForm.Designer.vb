Partial Class AltaAyudanteConteoForm
    Inherits Form

    Private ReadOnly txtNombre As New TextBox()
    Private ReadOnly txtUsuario As New TextBox()
    Private ReadOnly txtPassword As New TextBox()
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly lstAlmacenes As New CheckedListBox()

End Class
