''' <summary>
''' Cobranza en la caja: se busca al cliente, se ven sus ventas a credito con saldo y se cobra un
''' importe con una forma de pago del turno. Tocar un renglon lo elige (otra vez lo quita); el importe
''' se aplica a los elegidos o, si no hay, a los mas viejos. POST /api/cxc/cobro e imprime el recibo.
''' </summary>
Public Class CobrosForm
    Inherits Form

    ''' <summary>
    ''' Stays Nothing when the cashier has no open till; the constructor then disables both buttons,
    ''' and Aceptar reads its SucursalId and Id only after a successful client search.
    ''' </summary>
    Private ReadOnly turno As CajaSesionDTO
    ''' <summary>
    ''' Kept index-aligned with the grid: BuscarDocs clears both together and adds one entry to each
    ''' per document, and Tocar uses the same row index for both.
    ''' </summary>
    Private ReadOnly rejilla As New RenglonesConSaldo
    ''' <summary>
    ''' Zero until a client is chosen through BuscarDocs; Aceptar refuses to charge while it is zero
    ''' or negative.
    ''' </summary>
    Private clienteId As Integer
    Private ReadOnly lblCliente As New Label With {.Left = 16, .Top = 16, .Width = 520, .Height = 28, .Font = New Font("Segoe UI", 12.0F, FontStyle.Bold), .Text = "Elige al cliente"}
    ''' <summary>
    ''' The grid is read-only, so the Cobrar checkbox cannot be edited directly; only Tocar writes
    ''' it.
    ''' </summary>
    Private ReadOnly grid As New DataGridView With {.Left = 16, .Top = 56, .Width = 700, .Height = 300, .ReadOnly = True,
        .AllowUserToAddRows = False, .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
        .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Private ReadOnly lblSaldo As New Label With {.Left = 16, .Top = 362, .Width = 700, .Height = 24}
    Private ReadOnly txtMonto As New TextBox With {.TextAlign = HorizontalAlignment.Right, .Font = New Font("Segoe UI", 14.0F)}
    Private ReadOnly cboFormaPago As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("Segoe UI", 12.0F)}
    Private ReadOnly btnCobrar As New Button With {.Text = "Cobrar", .Left = 560, .Top = 440, .Width = 156, .Height = 48}

    Public Sub New(turno As CajaSesionDTO, Optional tactil As Boolean = False)
        Me.turno = turno
        Text = "Cobranza de clientes"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(732, 504)
        Dim btnCliente As New Button With {.Text = "Buscar cliente", .Left = 556, .Top = 12, .Width = 160, .Height = 36}
        ' Passing 0 makes BuscarDocs open the client search dialog first.
        AddHandler btnCliente.Click, Sub() BuscarDocs(0)
        UiHelpers.AgregarCampo(Me, "Importe", 16, 400, txtMonto, 180, 32)
        UiHelpers.AgregarCampo(Me, "Forma de pago", 16, 446, cboFormaPago, 220, 32)
        Dim btnCancelar As New Button With {.Text = "Cancelar", .Left = 400, .Top = 440, .Width = 150, .Height = 48, .DialogResult = DialogResult.Cancel}
        AddHandler btnCobrar.Click, Sub() Aceptar()
        grid.Columns.Add("Folio", "Folio")
        grid.Columns.Add("Fecha", "Fecha")
        grid.Columns.Add("Vence", "Vence")
        grid.Columns.Add("Total", "Total")
        grid.Columns.Add("Saldo", "Saldo")
        grid.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "Cobrar", .HeaderText = "Cobrar", .Width = 60})
        For Each c In {"Total", "Saldo"}
            grid.Columns(c).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next
        If tactil Then grid.RowTemplate.Height = 40
        ' CellClick also fires for the header row with index -1, which Tocar ignores.
        AddHandler grid.CellClick, Sub(s, e) Tocar(e.RowIndex)
        Controls.AddRange({lblCliente, btnCliente, grid, lblSaldo, btnCobrar, btnCancelar})
        CancelButton = btnCancelar
        If turno Is Nothing Then
            lblCliente.Text = "No tienes una caja abierta que acepte cobranza."
            btnCliente.Enabled = False
            btnCobrar.Enabled = False
        Else
            Try
                cboFormaPago.DisplayMember = "nombre"
                cboFormaPago.ValueMember = "id"
                ' SelectedValue becomes the payment-method id, which Aceptar requires to be an
                ' Integer. If this load fails, the combo stays empty and every charge stops at
                ' that check. The error text in lblSaldo is replaced the next time MostrarSaldo
                ' runs.
                cboFormaPago.DataSource = ClienteApi.ObtenerFormasPagoCobroCaja(turno.CajaId)
            Catch ex As Exception
                lblSaldo.Text = "No se pudieron leer las formas de pago: " & ex.Message
            End Try
        End If
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Buscar()
        BuscarDocs(0)
    End Sub

    ''' <summary>Carga las ventas con saldo del cliente; con 0 primero se busca al cliente.</summary>
    Private Sub BuscarDocs(idCliente As Integer)
        ' If the dialog is cancelled or returns no id, the method returns before anything is
        ' cleared, so the previous client and rows stay.
        If idCliente <= 0 Then
            Using b As New BusquedaClienteForm(True)
                If b.ShowDialog(Me) <> DialogResult.OK OrElse b.SelectedClienteId <= 0 Then Return
                idCliente = b.SelectedClienteId
                ' The label is only updated when the client comes from the dialog; a positive id
                ' passed in directly keeps the current caption.
                lblCliente.Text = b.SelectedCodigo & " - " & b.SelectedNombre
            End Using
        End If
        clienteId = idCliente
        rejilla.Clear()
        grid.Rows.Clear()
        Try
            ' A Nothing result counts as an empty list. Ordering by Fecha ascending puts the
            ' oldest sale at row 0.
            For Each d In If(ClienteApi.ObtenerDocumentosAbiertosCliente(idCliente), New List(Of DocumentoAbiertoDTO)).OrderBy(Function(x) x.Fecha)
                rejilla.Add(New RenglonesConSaldo.Renglon With {.Documento = d})
                ' Total goes in as preformatted text. Saldo stays a Decimal and is shown as N2
                ' through the column format set below.
                grid.Rows.Add(d.Folio, d.Fecha.ToString("dd/MM/yyyy"), If(d.Vence.HasValue, d.Vence.Value.ToString("dd/MM/yyyy"), ""),
                              d.Total.ToString("N2"), d.Saldo, False)
            Next
            grid.Columns("Saldo").DefaultCellStyle.Format = "N2"
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        MostrarSaldo()
    End Sub

    ''' <summary>Un toque elige el documento; otro toque lo quita.</summary>
    Private Sub Tocar(fila As Integer)
        ' Skips header clicks (-1) and any row index that has no matching rejilla entry.
        If fila < 0 OrElse fila >= rejilla.Count Then Return
        rejilla(fila).Selec = Not rejilla(fila).Selec
        grid.Rows(fila).Cells("Cobrar").Value = rejilla(fila).Selec
        ' The amount is prefilled only while at least one row is chosen. It uses invariant "0.00",
        ' for example "350.50", which Aceptar parses back with the invariant culture. Removing the
        ' last choice leaves the text as it was.
        If rejilla.Any(Function(r) r.Selec) Then txtMonto.Text = rejilla.SaldoPendiente.ToString("0.00", CultureInfo.InvariantCulture)
        MostrarSaldo()
    End Sub

    Private Sub MostrarSaldo()
        ' The first figure sums the balance of every loaded document. The second part counts the
        ' chosen rows and shows rejilla.SaldoPendiente.
        lblSaldo.Text = "Saldo del cliente: " & FormatoPos.MonedaConSigno(rejilla.Sum(Function(r) r.Documento.Saldo)) &
            "   Elegidos: " & rejilla.Where(Function(r) r.Selec).Count() & " por " & FormatoPos.MonedaConSigno(rejilla.SaldoPendiente)
    End Sub

    ''' <summary>Reparte el importe entre los documentos elegidos (o los mas viejos) y registra el cobro.</summary>
    Private Sub Aceptar()
        Dim importe As Decimal
        ' The checks run in this order: client, amount, payment method, then the amount against
        ' the covered balance. Each failure stops before any server call.
        If clienteId <= 0 OrElse rejilla.Count = 0 Then
            MessageBox.Show("Elige un cliente con saldo pendiente.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' The "$" and "," characters are stripped before parsing, so "$1,234.50" becomes 1234.50.
        ' Zero and negative amounts are rejected.
        If Not Decimal.TryParse(txtMonto.Text.Replace("$", "").Replace(",", ""), NumberStyles.Number, CultureInfo.InvariantCulture, importe) OrElse importe <= 0D Then
            MessageBox.Show("Captura el importe que se cobra.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtMonto.Focus()
            Return
        End If
        If Not TypeOf cboFormaPago.SelectedValue Is Integer Then
            MessageBox.Show("Elige la forma de pago.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' The cap is the summed balance of whatever Destino returns. For example, an amount of 500
        ' against destination balances of 200 + 150 = 350 is refused.
        Dim destino = rejilla.Destino()
        Dim cubre = destino.Sum(Function(r) r.Documento.Saldo)
        If importe > cubre Then
            MessageBox.Show("El importe (" & FormatoPos.MonedaConSigno(importe) & ") es mayor que el saldo a cobrar (" & FormatoPos.MonedaConSigno(cubre) & ").", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtMonto.Focus()
            Return
        End If
        ' The allocations from Repartir are sent with the payment so the server knows which
        ' documents the amount settles.
        Dim aplicaciones = RenglonesConSaldo.Repartir(destino, importe)
        ' A single payment in which Recibido equals Importe, so no change is recorded.
        Dim pagos As New List(Of PagoDTO) From {New PagoDTO With {.FormaPagoId = CInt(cboFormaPago.SelectedValue), .Importe = importe, .Recibido = importe}}
        Try
            ' Disabled during the server call to block a second submission; it is re-enabled only
            ' when the call fails.
            btnCobrar.Enabled = False
            Dim reciboId = ClienteApi.RegistrarCobro(clienteId, turno.SucursalId, Sesion.UsuarioActualID, pagos, aplicaciones, turno.Id, Nothing, Nothing, False)
            ' The receipt text is built from the new receipt id inside the function passed to
            ' IntentarImprimir.
            TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoReciboCobranza(reciboId))
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            btnCobrar.Enabled = True
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
