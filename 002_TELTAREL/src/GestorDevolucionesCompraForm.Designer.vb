Partial Class GestorDevolucionesCompraForm
    Inherits Form

    Private ReadOnly txtFolio As New TextBox()
    Private ReadOnly cboSucursal As New ComboBox()
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly gridCompras As New DataGridView()
    Private ReadOnly gridRenglones As New DataGridView()
    Private ReadOnly txtMotivo As New TextBox()
    Private ReadOnly lblCompra As New Label()
    Private ReadOnly btnRegistrar As New Button() With {.Text = "Registrar devolucion", .Left = 20, .Top = 560, .Width = 220, .Height = 36, .Enabled = False}

End Class
