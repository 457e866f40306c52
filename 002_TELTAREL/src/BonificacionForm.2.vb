''' <summary>Bonificación a cxc (cliente) o cxp (proveedor).</summary>
Public Class BonificacionForm
    Inherits Form

    ''' <summary>
    ''' Selects the client or supplier branch everywhere in the form and is passed unchanged to
    ''' RegistrarBonificacion.
    ''' </summary>
    Private ReadOnly familia As FamiliaCobranza
    ''' <summary>
    ''' True only when familia is CXC; any other family value takes every supplier branch.
    ''' </summary>
    Private ReadOnly esCliente As Boolean

    Private ReadOnly grpDatos As New GroupBox()
    Private ReadOnly cboEntidad As New ComboBox()
    Private ReadOnly txtFolio As New TextBox()
    Private ReadOnly txtImporte As New TextBox()
    ' Concepto estandarizado (reporte/auditoria) + campo libre opcional.
    Private ReadOnly cboConcepto As New ComboBox()
    Private ReadOnly txtConcepto As New TextBox()
    Private ReadOnly grpDeuda As New GroupBox()
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblResumen As New Label() With {.AutoSize = False, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}

    ''' <summary>
    ''' Open documents of the selected counterparty. It is replaced on each reload and acts as the
    ''' whitelist in SeleccionarDocumento, the source of the total in ActualizarResumen and the
    ''' folio lookup in Registrar.
    ''' </summary>
    Private deuda As New List(Of DocumentoAbiertoDTO)
    ''' <summary>
    ''' Zero means no document is chosen. Registrar refuses to run while it is zero, and
    ''' RecargarDeuda resets it whenever the counterparty changes.
    ''' </summary>
    Private documentoElegidoId As Long = 0

    ''' <summary>
    ''' Construir runs before CargarEntidades because the combo's RecargarDeuda handler is attached
    ''' there. Any selection change raised while the list is bound then finds the grid and summary
    ''' label already created.
    ''' </summary>
    Sub New(familiaCobranza As FamiliaCobranza)
        familia = familiaCobranza
        esCliente = (familia = FamiliaCobranza.CXC)
        Text = If(esCliente, "Bonificacion a cliente", "Bonificacion de proveedor")
        Width = 1500 : Height = 880 : MinimumSize = New Size(1120, 600)
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        CargarEntidades()
        CargarConceptos()
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.NoAplica(Me)
    End Sub

    Private Sub Construir()
        grpDatos.Text = "Datos de la bonificacion"
        ' Bounds are computed from ClientSize at construction; after that only the anchors keep
        ' the layout stretched on resize.
        grpDatos.SetBounds(16, 12, ClientSize.Width - 32, 128)
        grpDatos.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grpDatos)

        Dim y As Integer = 30
        UiHelpers.AgregarCampo(grpDatos, If(esCliente, "Cliente", "Proveedor"), 16, y, cboEntidad, 340, 24, 95, Nothing)
        cboEntidad.DropDownStyle = ComboBoxStyle.DropDownList
        ' RecargarDeuda takes no parameters; VB relaxed delegate conversion lets it handle
        ' SelectedIndexChanged directly.
        AddHandler cboEntidad.SelectedIndexChanged, AddressOf RecargarDeuda

        ' Boton "+" contextual del mantenedor de la contraparte.
        Dim btnNuevoEntidad As Button = modAltaRapidaCombo.CrearBotonAltaRapida(If(esCliente, "Agregar cliente nuevo", "Agregar proveedor nuevo"))
        modAltaRapidaCombo.AgregarJuntoA(btnNuevoEntidad, cboEntidad)
        btnNuevoEntidad.Location = New Point(cboEntidad.Right + 4, cboEntidad.Top)
        btnNuevoEntidad.Size = New Size(26, cboEntidad.Height)
        If esCliente Then
            ' CargarEntidades is handed over as the reload step, so a newly added client or
            ' supplier can appear in the combo afterwards.
            modAltaRapidaCombo.VincularAltaRapida(btnNuevoEntidad, cboEntidad, "posClientes", Function() New ClientesForm(Nothing), AddressOf CargarEntidades)
        Else
            modAltaRapidaCombo.VincularAltaRapida(btnNuevoEntidad, cboEntidad, "posProveedores", Function() New ProveedoresForm(Nothing, Nothing), AddressOf CargarEntidades)
        End If

        ' Busqueda asistida (F9): refuerzo del dropdown para seleccionar contraparte.
        modBusquedaRapida.AgregarBotonBusqueda(Me, cboEntidad, If(esCliente, "Buscar cliente (F9)", "Buscar proveedor (F9)"),
            Function() As Form
                ' The search form is picked by family, and both are limited to
                ' Sesion.EmpresaActivaId.
                If esCliente Then
                    Return New BuscarClienteForm("", Sesion.EmpresaActivaId, False)
                End If
                Return New BuscarProveedorForm("", Sesion.EmpresaActivaId, False, Nothing, False, False)
            End Function,
            Sub(entidadId) SeleccionarEntidadBuscada(entidadId),
            btnNuevoEntidad)

        ' The typed folio is passed to the document search as its starting text. Sales documents
        ' are searched for clients and purchases for suppliers, and any pick still goes through
        ' SeleccionarDocumento's check against deuda.
        UiHelpers.AgregarCampo(grpDatos, "Documento", 525, y, txtFolio, 150, 24, 95, Nothing)
        ' Busqueda asistida de documento (F9): precarga el folio capturado.
        modBusquedaRapida.AgregarBotonBusquedaDocumento(Me, txtFolio, "Buscar documento a bonificar (F9)",
            Function() New BuscarDocumentoForm(If(esCliente, "VENTAS", "COMPRAS"), txtFolio.Text, Nothing),
            Sub(documentoId) SeleccionarDocumento(documentoId),
            Nothing)

        ' The amount stays free text until Registrar parses it.
        UiHelpers.AgregarCampo(grpDatos, "Importe", 815, y, txtImporte, 120, 24, 70, Nothing)
        txtImporte.TextAlign = HorizontalAlignment.Right

        ' Segunda fila: concepto estandarizado (combo) + detalle libre (opcional).
        y += 38
        UiHelpers.AgregarCampo(grpDatos, "Concepto", 16, y, cboConcepto, 340, 24, 95, Nothing)
        ' DropDownList only allows catalogue entries, yet a concept is optional: ConceptoCapturado
        ' copes with no selection.
        cboConcepto.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(grpDatos, "Detalle", 500, y, txtConcepto, 400, 24, 70, Nothing)

        Dim btn As New Button() With {.Text = "Registrar bonificacion", .Width = 190, .Height = 32}
        ' Placed from grpDatos.Width after SetBounds and anchored right, so it stays 210 px from
        ' the group's right edge.
        btn.Location = New Point(grpDatos.Width - 210, 30)
        btn.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btn.BackColor = Color.FromArgb(39, 174, 96) : btn.ForeColor = Color.White
        AddHandler btn.Click, AddressOf Registrar
        grpDatos.Controls.Add(btn)

        grpDeuda.Text = If(esCliente, "Documentos por cobrar (doble clic para elegir)", "Documentos por pagar (doble clic para elegir)")
        ' The height leaves a 62 px strip at the bottom of the client area for lblResumen.
        grpDeuda.SetBounds(16, 152, ClientSize.Width - 32, ClientSize.Height - 152 - 62)
        grpDeuda.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grpDeuda)

        grid.SetBounds(12, 24, grpDeuda.Width - 24, grpDeuda.Height - 36)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' Read-only, single full-row selection, so a double click always maps to exactly one
        ' document.
        grid.ReadOnly = True : grid.AllowUserToAddRows = False : grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect : grid.MultiSelect = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        AddHandler grid.CellDoubleClick, AddressOf ElegirDeGrid
        grpDeuda.Controls.Add(grid)

        ' Top at height minus 52 and 44 px tall, so the label sits inside the strip left under
        ' grpDeuda.
        lblResumen.SetBounds(16, ClientSize.Height - 52, ClientSize.Width - 32, 44)
        lblResumen.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblResumen)
    End Sub

    ''' <summary>Selecciona desde el buscador asistido (F9) un cliente o proveedor
    ''' de la empresa activa. Si no queda seleccionado en la lista, avisa.</summary>
    Private Sub SeleccionarEntidadBuscada(ByVal entidadId As Integer)
        ' A non-positive id is treated as a cancelled search.
        If entidadId <= 0 Then Return
        cboEntidad.SelectedValue = entidadId
        ' The result is compared with the requested id rather than trusting the assignment. An id
        ' absent from the bound table, such as an inactive one or one from another company, does
        ' not end up selected.
        If cboEntidad.SelectedValue Is Nothing OrElse Convert.ToInt32(cboEntidad.SelectedValue) <> entidadId Then
            MessageBox.Show((If(esCliente, "Ese cliente", "Ese proveedor") & " no esta en la lista (puede estar inactivo o ser de otra empresa)."), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ' Catalogo de conceptos de cobranza segun la familia (cxc/cxp) para estandarizar
    ' el concepto de la bonificacion y poder clasificarlo en el reporte (auditoria).
    Private Sub CargarConceptos()
        Dim dt As DataTable = ClienteApi.ObtenerCatalogoGenerico("cat_conceptos_cobranza", True)
        Dim fam As String = If(esCliente, "CXC", "CXP")
        ' Keeps rows whose familia is AMBAS or the form's own family, sorted by nombre; fam is
        ' always one of two fixed literals.
        Dim filas() As DataRow = dt.Select("familia = 'AMBAS' OR familia = '" & fam & "'", "nombre")
        ' Stores id as the value but shows "codigo - nombre", which is the text ConceptoCapturado
        ' later reads.
        UiHelpers.PoblarCombo(cboConcepto, filas, "id", Function(r) r("codigo").ToString() & " - " & r("nombre").ToString())
    End Sub

    ''' <summary>Concepto final para el libro: el codigo del combo; si ademas se
    ''' capturo detalle libre, los une con " -- " para trazabilidad.</summary>
    Private Function ConceptoCapturado() As String
        ' Uses the combo's display text, not just the code. For example, "DESC - Descuento" with
        ' detail "pronto pago" gives "DESC - Descuento -- pronto pago". With neither filled in,
        ' the result is an empty string.
        Dim codigo As String = If(cboConcepto.SelectedIndex >= 0, cboConcepto.Text, "")
        Dim detalle As String = txtConcepto.Text.Trim()
        If String.IsNullOrWhiteSpace(detalle) Then Return codigo
        If String.IsNullOrWhiteSpace(codigo) Then Return detalle
        Return codigo & " -- " & detalle
    End Function

    Private Sub CargarEntidades()
        Dim dt As DataTable = If(esCliente, ClienteApi.ObtenerClientesParaCombo(), ClienteApi.ObtenerProveedoresParaCombo())
        cboEntidad.DisplayMember = "nombre" : cboEntidad.ValueMember = "id"
        ' DataSource is set after DisplayMember and ValueMember so the binding picks up both.
        cboEntidad.DataSource = dt
    End Sub

    Private Function EntidadSeleccionada() As Integer?
        ' Returns Nothing for no selection or a DBNull value; every caller treats that as no
        ' counterparty.
        If cboEntidad.SelectedValue Is Nothing OrElse IsDBNull(cboEntidad.SelectedValue) Then Return Nothing
        Return CInt(cboEntidad.SelectedValue)
    End Function

    ' Recarga el grid de deuda viva segun la contraparte seleccionada y refresca el resumen.
    Private Sub RecargarDeuda()
        Dim entidadId As Integer? = EntidadSeleccionada()
        ' With no counterparty the grid and summary keep whatever they showed before.
        If Not entidadId.HasValue Then Return
        Try
            deuda = If(esCliente, ClienteApi.ObtenerDocumentosAbiertosCliente(entidadId.Value),
                ClienteApi.ObtenerDocumentosAbiertosProveedor(entidadId.Value))
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' The hidden id column lets a double-clicked row be mapped back to its DocumentoId.
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Long))
        dt.Columns.Add("folio", GetType(String))
        dt.Columns.Add("fecha", GetType(Date))
        dt.Columns.Add("total", GetType(Decimal))
        dt.Columns.Add("saldo", GetType(Decimal))
        For Each d As DocumentoAbiertoDTO In deuda
            dt.Rows.Add(d.DocumentoId, d.Folio, d.Fecha, d.Total, d.Saldo)
        Next
        grid.DataSource = dt
        grid.Columns("id").Visible = False
        grid.Columns("folio").HeaderText = "Folio" : grid.Columns("folio").Width = 220
        grid.Columns("fecha").HeaderText = "Fecha" : grid.Columns("fecha").Width = 100
        grid.Columns("total").HeaderText = "Total" : grid.Columns("total").Width = 120
        grid.Columns("saldo").HeaderText = "Saldo pendiente" : grid.Columns("saldo").Width = 140
        For Each columna As String In {"total", "saldo"}
            grid.Columns(columna).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
            grid.Columns(columna).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next

        ' The previous choice belonged to another counterparty, so it is dropped. The amount box
        ' is left as typed.
        documentoElegidoId = 0
        txtFolio.Clear()
        ActualizarResumen()
    End Sub

    ' Doble clic en una fila de la deuda viva: la elige para bonificar.
    Private Sub ElegirDeGrid(sender As Object, e As DataGridViewCellEventArgs)
        ' A header double click has row index -1 and is ignored.
        If e.RowIndex < 0 Then Return
        SeleccionarDocumento(Convert.ToInt64(grid.Rows(e.RowIndex).Cells("id").Value))
    End Sub

    ' Selecciona un documento por su ID interno desde el buscador o el grid. Valida
    ' que el documento este en la deuda viva de la contraparte
    ' seleccionada (solo se bonifica deuda con saldo pendiente de ese cliente/proveedor).
    Private Sub SeleccionarDocumento(ByVal documentoId As Long)
        ' Only documents in the current deuda list are accepted, so a search result that is closed
        ' or belongs to another counterparty is rejected.
        Dim doc As DocumentoAbiertoDTO = deuda.FirstOrDefault(Function(d) d.DocumentoId = documentoId)
        If doc Is Nothing Then
            MessageBox.Show("Ese documento no esta en la lista de deuda viva de " & cboEntidad.Text & ". Solo se puede bonificar un documento con saldo pendiente de esa contraparte.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        documentoElegidoId = documentoId
        txtFolio.Text = doc.Folio
        ' Pre-fills the full saldo only when no amount was typed. "0.##" drops trailing zeros, so
        ' 1250.50 becomes "1250.5" and 1250.00 becomes "1250".
        If String.IsNullOrWhiteSpace(txtImporte.Text) Then txtImporte.Text = doc.Saldo.ToString("0.##")
        ActualizarResumen()
    End Sub

    Private Sub ActualizarResumen()
        ' Totals the saldo of every open document of the counterparty. With saldos 100 and 250.5,
        ' it shows 350.5 formatted by FormatoPos.Moneda.
        Dim saldoTotal As Decimal = deuda.Sum(Function(d) d.Saldo)
        ' Finds nothing while documentoElegidoId is 0, which selects the "no document" text.
        Dim elegido As DocumentoAbiertoDTO = deuda.FirstOrDefault(Function(d) d.DocumentoId = documentoElegidoId)
        lblResumen.Text = "Deuda viva: $" & FormatoPos.Moneda(saldoTotal) & "   -   " &
                          If(elegido Is Nothing, "Sin documento elegido: elige uno del grid o tecléalo con F9.", "A bonificar: " & elegido.Folio & " (saldo $" & FormatoPos.Moneda(elegido.Saldo) & ")")
    End Sub

    Private Sub Registrar(sender As Object, e As EventArgs)
        ' Checks run in order: counterparty, then document, then amount, then confirmation. The
        ' first failure stops with a warning.
        Dim entidadId As Integer? = EntidadSeleccionada()
        If Not entidadId.HasValue Then
            MessageBox.Show("Selecciona " & If(esCliente, "un cliente", "un proveedor") & ".", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If documentoElegidoId = 0 Then
            MessageBox.Show("Elige el documento a bonificar (doble clic en el grid o F9 en el campo Documento).", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim importe As Decimal
        ' Parsed with the current culture; text that does not parse, zero and negative values are
        ' all rejected.
        If Not Decimal.TryParse(txtImporte.Text, importe) OrElse importe <= 0 Then
            MessageBox.Show("Captura un importe valido mayor a cero.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' If the chosen id is no longer in deuda, the confirmation shows the raw id instead of a
        ' folio.
        Dim elegido As DocumentoAbiertoDTO = deuda.FirstOrDefault(Function(d) d.DocumentoId = documentoElegidoId)
        ' Button2 (No) is the default, so pressing Enter does not confirm the bonificacion.
        If MessageBox.Show("Bonificar $" & FormatoPos.Moneda(importe) & " al documento " & (If(elegido Is Nothing, documentoElegidoId.ToString(), elegido.Folio)) & Environment.NewLine & If(esCliente, "Cliente: ", "Proveedor: ") & cboEntidad.Text & Environment.NewLine & Environment.NewLine & "Baja la deuda sin que entre dinero. No regresa mercancia.", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return

        Dim mensaje As String
        Dim cobranzaId As Long
        Try
            ' The session's main branch and current user are sent along with the counterparty,
            ' document, amount and combined concept. The returned id is what the receipt is built
            ' from.
            cobranzaId = ClienteApi.RegistrarBonificacion(familia, entidadId.Value, Sesion.SucursalPrincipalID, Sesion.UsuarioActualID, documentoElegidoId, importe, ConceptoCapturado())
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' Ticket del pago generado.
        mensaje = TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoReciboCobranza(cobranzaId))
        If mensaje <> "" Then MessageBox.Show("Bonificacion registrada." & mensaje, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        ' The amount and detail are cleared but the concept combo keeps its selection for the next
        ' entry.
        txtImporte.Clear() : txtConcepto.Clear()
        ' Reloading refreshes the saldos and resets the chosen document, so the same document must
        ' be picked again before another bonificacion.
        RecargarDeuda()
    End Sub
End Class
