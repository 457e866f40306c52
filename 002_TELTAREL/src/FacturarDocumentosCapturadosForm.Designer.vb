Partial Class FacturarDocumentosCapturadosForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly cboSucursal As New ComboBox
    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly grid As New DataGridView
    Private ReadOnly btnFacturarUno As New Button With {.Text = "Facturar seleccionado"}
    Private ReadOnly btnFacturaGlobal As New Button With {.Text = "Generar factura global"}
    Private ReadOnly btnUsoCfdi As New Button With {.Text = "Cambiar uso del CFDI (F9)"}
    Private ReadOnly btnCliente As New Button With {.Text = "Cambiar cliente (F8)"}

End Class
