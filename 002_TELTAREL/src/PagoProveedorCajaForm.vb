''' <summary>
''' Pago a proveedor desde la caja: se busca al proveedor, se ven sus compras con saldo y se paga un
''' importe con el efectivo del turno. Tocar un renglon lo elige (otra vez lo quita); el importe se
''' aplica a los elegidos o, si no hay, a los mas viejos. POST /api/cxp/pago ligado al turno.
''' </summary>
Public Class PagoProveedorCajaForm
    Inherits Form

    ''' <summary>
    ''' When Nothing, searching and paying are disabled; otherwise its SucursalId and Id go with the
    ''' registered payment.
    ''' </summary>
    Private ReadOnly turno As CajaSesionDTO
    ''' <summary>
    ''' Kept parallel to the grid: both are cleared and filled in the same loop, so rejilla(i) is
    ''' grid row i, which Tocar relies on.
    ''' </summary>
    Private ReadOnly rejilla As New RenglonesConSaldo
    ''' <summary>
    ''' Stays 0 until a supplier is loaded, and Aceptar refuses to pay while it is 0.
    ''' </summary>
    Private proveedorId As Integer
    Private ReadOnly lblProveedor As New Label With {.Left = 16, .Top = 16, .Width = 520, .Height = 28, .Font = New Font("Segoe UI", 12.0F, FontStyle.Bold), .Text = "Elige al proveedor"}
    Private ReadOnly grid As New DataGridView With {.Left = 16, .Top = 56, .Width = 700, .Height = 300, .ReadOnly = True,
        .AllowUserToAddRows = False, .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
        .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Private ReadOnly lblSaldo As New Label With {.Left = 16, .Top = 362, .Width = 700, .Height = 36}
    Private ReadOnly txtMonto As New TextBox With {.TextAlign = HorizontalAlignment.Right, .Font = New Font("Segoe UI", 14.0F)}
    Private ReadOnly txtConcepto As New TextBox
    Private ReadOnly btnPagar As New Button With {.Text = "Pagar", .Left = 560, .Top = 440, .Width = 156, .Height = 48}

    Public Sub New(turno As CajaSesionDTO)
        Me.turno = turno
        Text = "Pago a proveedores"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(732, 504)
        Dim btnProveedor As New Button With {.Text = "Buscar proveedor", .Left = 556, .Top = 12, .Width = 160, .Height = 36}
        AddHandler btnProveedor.Click, Sub() BuscarDocs(0)
        UiHelpers.AgregarCampo(Me, "Importe", 16, 404, txtMonto, 180, 32)
        UiHelpers.AgregarCampo(Me, "Concepto", 16, 450, txtConcepto, 260, 28)
        Dim btnCancelar As New Button With {.Text = "Cancelar", .Left = 400, .Top = 440, .Width = 150, .Height = 48, .DialogResult = DialogResult.Cancel}
        AddHandler btnPagar.Click, Sub() Aceptar()
        grid.Columns.Add("Folio", "Folio")
        grid.Columns.Add("Fecha", "Fecha")
        grid.Columns.Add("Vence", "Vence")
        grid.Columns.Add("Total", "Total")
        grid.Columns.Add("Saldo", "Saldo")
        grid.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "Pagar", .HeaderText = "Pagar", .Width = 60})
        For Each c In {"Total", "Saldo"}
            grid.Columns(c).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next
        ' Header clicks arrive with RowIndex -1, which Tocar ignores.
        AddHandler grid.CellClick, Sub(s, e) Tocar(e.RowIndex)
        Controls.AddRange({lblProveedor, btnProveedor, grid, lblSaldo, btnPagar, btnCancelar})
        CancelButton = btnCancelar
        If turno Is Nothing Then
            lblProveedor.Text = "No tienes una caja abierta que acepte pagos a proveedores."
            btnProveedor.Enabled = False
            btnPagar.Enabled = False
        End If
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>Carga las compras con saldo del proveedor; con 0 primero se busca al proveedor.</summary>
    Private Sub BuscarDocs(idProveedor As Integer)
        If idProveedor <= 0 Then
            Using b As New BuscarProveedorForm(tactil:=True, paraPago:=True)
                If b.ShowDialog(Me) <> DialogResult.OK OrElse b.SelectedProveedorId <= 0 Then Return
                idProveedor = b.SelectedProveedorId
                lblProveedor.Text = b.SelectedCodigo & " - " & b.SelectedNombre
            End Using
        End If
        proveedorId = idProveedor
        ' Both lists are emptied together to keep their indexes aligned.
        rejilla.Clear()
        grid.Rows.Clear()
        Try
            ' Ordered by Fecha so the oldest document comes first; a null result is treated as an
            ' empty list.
            For Each d In If(ClienteApi.ObtenerDocumentosAbiertosProveedor(idProveedor), New List(Of DocumentoAbiertoDTO)).OrderBy(Function(x) x.Fecha)
                rejilla.Add(New RenglonesConSaldo.Renglon With {.Documento = d})
                grid.Rows.Add(d.Folio, d.Fecha.ToString("dd/MM/yyyy"), If(d.Vence.HasValue, d.Vence.Value.ToString("dd/MM/yyyy"), ""),
                              d.Total.ToString("N2"), d.Saldo, False)
            Next
            ' Saldo cells hold the decimal itself and get their N2 format here, while Total is
            ' added as text that is already formatted.
            grid.Columns("Saldo").DefaultCellStyle.Format = "N2"
            MostrarSaldo()
        Catch ex As Exception
            Avisar(ex.Message)
        End Try
    End Sub

    ''' <summary>Un toque elige el documento; otro toque lo quita.</summary>
    Private Sub Tocar(fila As Integer)
        If fila < 0 OrElse fila >= rejilla.Count Then Return
        rejilla(fila).Selec = Not rejilla(fila).Selec
        grid.Rows(fila).Cells("Pagar").Value = rejilla(fila).Selec
        ' The amount is proposed only while something is selected; deselecting the last row leaves
        ' the previous text.
        If rejilla.Any(Function(r) r.Selec) Then txtMonto.Text = rejilla.SaldoPendiente.ToString("0.00", CultureInfo.InvariantCulture)
        MostrarSaldo()
    End Sub

    Private Sub MostrarSaldo()
        lblSaldo.ForeColor = SystemColors.ControlText
        lblSaldo.Text = "Se le debe: " & FormatoPos.MonedaConSigno(rejilla.Sum(Function(r) r.Documento.Saldo)) &
            "   Elegidos: " & rejilla.Where(Function(r) r.Selec).Count() & " por " & FormatoPos.MonedaConSigno(rejilla.SaldoPendiente)
    End Sub

    ''' <summary>Reparte el importe entre los documentos elegidos (o los mas viejos) y registra el pago.</summary>
    Private Sub Aceptar()
        Dim importe As Decimal
        If proveedorId <= 0 OrElse rejilla.Count = 0 Then
            Avisar("Elige un proveedor al que se le deba.")
            Return
        End If
        ' "$" and "," are removed before the invariant parse, so "$1,250.50" becomes 1250.50; zero
        ' or a negative amount is refused.
        If Not Decimal.TryParse(txtMonto.Text.Replace("$", "").Replace(",", ""), NumberStyles.Number, CultureInfo.InvariantCulture, importe) OrElse importe <= 0D Then
            Avisar("Captura el importe que se paga.")
            txtMonto.Focus()
            Return
        End If
        Dim destino = rejilla.Destino()
        ' cubre is the total balance of the documents the payment goes to, and an amount above it
        ' is refused before anything is sent.
        Dim cubre = destino.Sum(Function(r) r.Documento.Saldo)
        If importe > cubre Then
            Avisar("El importe (" & FormatoPos.MonedaConSigno(importe) & ") es mayor que lo que se le debe (" & FormatoPos.MonedaConSigno(cubre) & ").")
            txtMonto.Focus()
            Return
        End If
        Dim aplicaciones = RenglonesConSaldo.Repartir(destino, importe)
        Try
            ' Disabled during the call so a second click cannot register the payment twice; it is
            ' enabled again only on failure.
            btnPagar.Enabled = False
            Dim pagoId = ClienteApi.RegistrarPagoProveedor(proveedorId, turno.SucursalId, Nothing, Sesion.UsuarioActualID, aplicaciones,
                                                           If(txtConcepto.Text.Trim() = "", "Pago desde caja", txtConcepto.Text.Trim()), Nothing, turno.Id, False)
            TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoReciboCobranza(pagoId))
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            btnPagar.Enabled = True
            Avisar(ex.Message)
        End Try
    End Sub

    Private Sub Avisar(texto As String)
        ' Reuses the balance label in red; the next MostrarSaldo restores its normal color and
        ' text.
        lblSaldo.ForeColor = Color.Firebrick
        lblSaldo.Text = texto
    End Sub

End Class
