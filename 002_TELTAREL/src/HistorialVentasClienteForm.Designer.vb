Partial Class HistorialVentasClienteForm
    Inherits Form

    Private ReadOnly txtCliente As New TextBox With {
        .ReadOnly = True, .BackColor = SystemColors.Window}
    Private ReadOnly dtpDesde As New DateTimePicker With {
        .Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {
        .Format = DateTimePickerFormat.Short}
    Private ReadOnly numTope As New NumericUpDown With {
        .Minimum = 10, .Maximum = 5000, .Value = 200, .Increment = 50}
    Private ReadOnly gridDocumentos As New DataGridView()
    Private ReadOnly gridPartidas As New DataGridView()
    Private ReadOnly lblDetalle As New Label() With {
        .AutoSize = False, .Font = New Font("Segoe UI", 9, FontStyle.Bold)}

End Class
