Partial Class DocumentoVentaForm

    Private ReadOnly txtRFC As New TextBox With {.ReadOnly = True}
    ' Uso del CFDI: oculto en los documentos que no se facturan.
    Private ReadOnly txtUsoCfdi As New TextBox With {.ReadOnly = True, .Visible = False}
    ' Datos CRM del cliente: se llenan al elegir el cliente.
    ' AutoEllipsis: una direccion larga se recorta con puntos suspensivos.
    Private ReadOnly lblSuspendido As New Label With {.Text = "CLIENTE SUSPENDIDO POR FALTA DE PAGO", .ForeColor = Color.White, .BackColor = Color.Firebrick, .TextAlign = ContentAlignment.MiddleCenter, .Visible = False, .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
    Private ReadOnly dtpVencimiento As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    ' Cupos de credito del cliente: limite, saldo y disponible.
    ' Solo aplica a tipos que apartan (ver TipoCambio); de otro modo queda oculta.
    Private ReadOnly dtpFechaEnvio As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Enabled = False}
    ' Precio por margen de utilidad.
    ' Observaciones del documento: libres y opcionales.
    Private ReadOnly txtObservaciones As New TextBox()
    Private ReadOnly lblTotal As New Label With {.Font = New Font("Segoe UI", 11, FontStyle.Bold)}

End Class
