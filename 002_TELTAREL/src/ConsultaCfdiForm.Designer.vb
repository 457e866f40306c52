Partial Class ConsultaCfdiForm
    Private ReadOnly cboSucursal As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboEstado As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboVista As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly chkSinPedir As New CheckBox() With {.Text = "Tickets sin factura pedida", .AutoSize = True, .Checked = False}
    Private ReadOnly chkConservarTotal As New CheckBox() With {.Text = "Conservar el total del CFDI vigente (la retencion va dentro; lo que debe el cliente no cambia)", .AutoSize = True, .Checked = False}
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = FormatoPos.FormatoFecha}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = FormatoPos.FormatoFecha}
    Private ReadOnly grid As New DataGridView() With {.AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .ReadOnly = True, .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = True}
    Private ReadOnly vista As New BindingSource()
    Private txtBuscar As TextBox

    ' --- Botones ---
    Private ReadOnly cboFormato As ComboBox = ImpresionFacturaCfdi.CrearCombo()
    Private ReadOnly btnTimbrar As New Button() With {.Text = "Timbrar"}
    Private ReadOnly btnPartes As New Button() With {.Text = "Facturar en partes"}
    Private ReadOnly btnUso As New Button() With {.Text = "Uso del CFDI (F9)"}
    Private ReadOnly btnCliente As New Button() With {.Text = "Cambiar cliente (F8)"}
    Private ReadOnly btnMostrar As New Button() With {.Text = "Mostrar"}
    Private ReadOnly btnImprimir As New Button() With {.Text = "Imprimir"}
    Private ReadOnly btnCorreo As New Button() With {.Text = "Enviar por correo"}
    Private ReadOnly btnRastro As New Button() With {.Text = "Impresiones y envíos"}
    Private ReadOnly btnCancelar As New Button() With {.Text = "Cancelar factura"}
    Private ReadOnly btnSat As New Button() With {.Text = "Consultar al SAT"}
    Private ReadOnly btnSustituir As New Button() With {.Text = "Corregir (sustituir)"}
    Private ReadOnly cboCaja As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
End Class
