''' <summary>
''' Factura los tickets de venta. Desde aquí se timbra un ticket o se vuelve a
''' timbrar el que no se timbró, se factura en partes o varios juntos, se
''' reimprime o envía la factura, y se cancela la factura ante el SAT y
''' después el ticket.
''' </summary>
Public Class FacturarTicketForm
    Inherits Form

    '''<summary>Tope de efectivo por factura. Lo trae el servicio una vez; si
    ''' falla, 2000.</summary>
    Private _limiteEfectivo As Decimal = -1
    ''' <summary>
    ''' Reads the cash cap once and caches it in _limiteEfectivo, where -1 means "not read yet". A
    ''' value the service returns is kept, even 0, and callers treat 0 or less as "no cap". On
    ''' failure 2000 is returned but not stored, so the next call asks the service again.
    ''' </summary>
    Private Function LimiteEfectivo() As Decimal
        If _limiteEfectivo < 0 Then
            Try
                _limiteEfectivo = ClienteApi.LimiteEfectivoFactura()
            Catch
                Return 2000
            End Try
        End If
        Return _limiteEfectivo
    End Function

    ''' <summary>
    ''' Controls are created here as fields so that Construir can place them and the action methods
    ''' can enable, relabel or hide them later. Buttons that only exist in supervisor mode are still
    ''' created in normal mode; they are just never added to the form.
    ''' </summary>
    Private ReadOnly txtFolio As New TextBox()
    Private ReadOnly gridTickets As New DataGridView()
    Private ReadOnly lblTicket As New Label()
    Private ReadOnly btnFacturar As New Button() With {.Enabled = False}
    Private ReadOnly btnOtroCliente As New Button() With {.Text = "Facturar a otro cliente", .Enabled = False, .Visible = False}
    Private ReadOnly btnPartes As New Button() With {.Visible = False, .Enabled = False}
    Private ReadOnly btnUso As New Button() With {.Visible = False, .TextAlign = ContentAlignment.MiddleLeft}
    ''' <summary>
    ''' Holds a CFDI use chosen by hand and the document id it belongs to. ActualizarAcciones clears
    ''' usoElegido whenever the current row's id differs from usoDeDocumento, so a choice made for
    ''' one ticket never carries over to another.
    ''' </summary>
    Private usoElegido As String = ""
    Private usoDeDocumento As Long
    Private ReadOnly botones As New List(Of Button)()
    ''' <summary>
    ''' Says which text box the on-screen keypad types into. It is set when txtFolio or txtMonto
    ''' gets focus, and the keypad falls back to txtFolio while it is Nothing.
    ''' </summary>
    Private destinoNumerico As TextBox
    ''' <summary>
    ''' Set only by BuscarFacturadas and cleared by the other searches. It goes to the service
    ''' query, adds the invoice columns in Cargar, and in ActualizarAcciones keeps reprint, photos
    ''' and cancel disabled.
    ''' </summary>
    Private verFacturadas As Boolean
    '''<summary>Modo ampliado: buscador flexible (cliente, periodo, caja,
    ''' sucursal, monto aproximado) y acciones avanzadas para quien lo tenga
    ''' permitido.</summary>
    Private ReadOnly modoSupervisor As Boolean
    Private ReadOnly btnReimprimir As New Button() With {.Text = "Reimprimir ticket", .Enabled = False}
    Private ReadOnly btnFotos As New Button() With {.Text = "Fotos", .Enabled = False}
    Private ReadOnly btnCancelarTicket As New Button() With {.Text = "Cancelar ticket", .Enabled = False}
    Private ReadOnly cboCaja As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboSucursal As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly btnCliente As New Button() With {.Text = "Cliente: todos", .TextAlign = ContentAlignment.MiddleLeft}
    Private ReadOnly btnQuitarCliente As New Button() With {.Text = "✕", .Visible = False}
    Private ReadOnly txtMonto As New TextBox()
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    ''' <summary>
    ''' Debounces typing in txtMonto. Every TextChanged restarts the 600 ms wait, so the search only
    ''' reruns once the user stops typing for that long.
    ''' </summary>
    Private ReadOnly retardoFiltro As New Timer() With {.Interval = 600}
    ''' <summary>
    ''' A value of 0 means no client filter. Both Cargar and PintarFiltroCliente test for a value
    ''' greater than zero.
    ''' </summary>
    Private filtroClienteId As Integer
    Private filtroClienteNombre As String = ""
    '''<summary>El cliente elegido muestra sus tickets todavía sin facturar (no
    ''' el historial).</summary>
    Private pendientesCliente As Boolean
    Private ReadOnly btnMarcarTodos As New Button() With {.Visible = False, .TabStop = False}
    '''<summary>Los controles que dan un periodo: se esconden si el cliente
    ''' elegido ya trae sus tickets pendientes.</summary>
    Private ReadOnly filaPeriodo As New List(Of Control)()
    '''<summary>Mientras se rearma la lista de cajas, el cambio de caja no
    ''' dispara la búsqueda.</summary>
    Private cargandoFiltros As Boolean
    '''<summary>De la última búsqueda hecha, para repetirla.</summary>
    Private ultimoDesde As Date = Date.Today
    ''' <summary>
    ''' Cargar overwrites all three on every call, before the service call and even when that call
    ''' fails. AplicarFiltros and the reloads after each action repeat the search with them.
    ''' </summary>
    Private ultimoHasta As Date = Date.Today
    Private ultimoFolio As Long

    ''' <summary>
    ''' The order of these calls matters. Construir must create the controls before the grid helpers
    ''' and the theme touch them, and AjustarEstilo runs after AplicarTema, so its fonts and colours
    ''' are the last ones set.
    ''' </summary>
    Public Sub New(Optional supervisor As Boolean = False)
        modoSupervisor = supervisor
        Text = "Facturar un ticket"
        StartPosition = FormStartPosition.CenterParent
        Dim trabajo = Screen.PrimaryScreen.WorkingArea
        ' The dialog is capped at the screen's working area. For example, with a 1366×728 working
        ' area the client size is 1110×558 (728 − 170), not 640 high.
        ClientSize = New Size(Math.Min(1110, trabajo.Width - 20), Math.Min(640, trabajo.Height - 170))
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Construir()
        ConteoGrid.FijarTope(gridTickets, 300)
        ConteoGrid.FijarSustantivo(gridTickets, "tickets")
        TemaVisual.AplicarTema(Me)
        AjustarEstilo()
        ' The first load waits for Shown so the form is on screen. It lists today's tickets and
        ' passes False so that an empty day does not pop up a message at start.
        AddHandler Shown, Sub() BuscarDias(0, False)
    End Sub

    '''<summary>
    ''' El buscador arriba (folio o búsquedas por día), la tabla en medio y
    ''' abajo las acciones para el ticket elegido, teclado a la derecha. Las
    ''' columnas de siempre: estado, folio, fecha, cliente, total.
    ''' </summary>
    Private Sub Construir()
        ' fuente is used for the labels and combo boxes, and fuenteFolio for the two numeric entry
        ' boxes (folio and amount).
        Dim fuente As New Font("Segoe UI", 12)
        Dim fuenteFolio As New Font("Segoe UI", 16, FontStyle.Bold)
        Controls.Add(New Label() With {.Text = "Folio", .Left = 20, .Top = 25, .Width = 60, .Font = fuente})
        txtFolio.SetBounds(85, 15, 140, 44)
        txtFolio.Font = fuenteFolio
        Controls.Add(txtFolio)
        ' Enter runs the folio search. SuppressKeyPress stops the key from also reaching the text
        ' box as a keystroke.
        AddHandler txtFolio.KeyDown, Sub(s, e)
                                         If e.KeyCode = Keys.Enter Then
                                             e.SuppressKeyPress = True
                                             BuscarPorFolio()
                                         End If
                                     End Sub
        AddHandler txtFolio.Enter, Sub() destinoNumerico = txtFolio
        ' Starts with the folio box as the keypad target, so the keypad works before any box has
        ' been focused.
        destinoNumerico = txtFolio
        ' izq is the x position where the keypad column starts, 270 px from the right edge.
        ' Everything to its left, the search buttons, the filters, the grid and the bottom strip,
        ' is sized from it.
        Dim izq = ClientSize.Width - 270
        ' Shrinks the four search buttons when the room between x=235 and the keypad is under 600
        ' px, and never enlarges them. Example: with a width of 1110, izq = 840, so (840 − 20 −
        ' 235) / 600 = 0.975 and the 165 px button becomes 160 px.
        Dim escala = Math.Min(1.0, CDbl(izq - 20 - 235) / 600)  '600 lo que miden los cuatro
        Dim haciaBuscador = 235
        ' Lays the four buttons out left to right from x=235. Each takes its scaled width plus a
        ' scaled 8 px gap before the next one.
        For Each b In {Tuple.Create("Buscar folio", 125, CType(Sub() BuscarPorFolio(), Action)),
                       Tuple.Create("Tickets de hoy", 140, CType(Sub() BuscarDias(0), Action)),
                       Tuple.Create("Últimos 7 días", 140, CType(Sub() BuscarDias(7), Action)),
                       Tuple.Create("Facturas · 30 días", 165, CType(Sub() BuscarFacturadas(), Action))}
            Dim ancho = CInt(b.Item2 * escala)
            AgregarBoton(b.Item1, haciaBuscador, 15, ancho, 44, b.Item3)
            haciaBuscador += ancho + CInt(8 * escala)
        Next
        Dim altoBotones = 60
        ' topGrid is the top of the bottom strip (ticket label and supervisor buttons), 8 px above
        ' a 60 px band. The grid fills from topLabel down to 44 px above it, and topLabel moves to
        ' 164 in supervisor mode to make room for the filter rows.
        Dim topGrid = ClientSize.Height - altoBotones - 8
        Dim topLabel = 92

        If modoSupervisor Then
            '''lo grande vive arriba: qué caja, qué cliente, qué sucursal.
            Dim ancho = izq - 40
            Dim anchoMonto = 130
            Dim cajaAncho = 150
            Dim acciones = 44
            ' The client button takes whatever width the row has left. Example: ancho = 800 gives
            ' 800 − 150 − 130 − 44 − 24 − 70 = 382 px.
            Dim cliente = ancho - cajaAncho - anchoMonto - acciones - 24 - 70
            Controls.Add(New Label() With {.Text = "Caja", .Left = 20, .Top = 74, .Width = 40, .Font = fuente})
            ' The caja box starts at x=62, after the label at 20–60, so it loses 42 px of
            ' cajaAncho and the client button still starts at 20 + cajaAncho + 8.
            cboCaja.SetBounds(62, 68, cajaAncho - 42, 38)
            cboCaja.Font = fuente
            Controls.Add(cboCaja)
            btnCliente.SetBounds(20 + cajaAncho + 8, 66, cliente, 42)
            btnQuitarCliente.SetBounds(btnCliente.Right + 4, 66, acciones, 42)
            Controls.Add(btnCliente)
            Controls.Add(btnQuitarCliente)
            Controls.Add(New Label() With {.Text = "Monto ≈", .Left = btnQuitarCliente.Right + 8, .Top = 74, .Width = 70, .Font = fuente})
            txtMonto.SetBounds(btnQuitarCliente.Right + 8 + 70, 66, anchoMonto, 42)
            txtMonto.Font = fuenteFolio
            Controls.Add(txtMonto)
            Dim lblDel = New Label() With {.Text = "Del", .Left = 20, .Top = 122, .Width = 40, .Font = fuente}
            Controls.Add(lblDel)
            dtpDesde.SetBounds(62, 116, 150, 38)
            dtpDesde.Font = fuente
            dtpDesde.Value = Date.Today
            Controls.Add(dtpDesde)
            Dim lblAl = New Label() With {.Text = "al", .Left = 220, .Top = 122, .Width = 30, .Font = fuente}
            Controls.Add(lblAl)
            dtpHasta.SetBounds(252, 116, 150, 38)
            dtpHasta.Font = fuente
            dtpHasta.Value = Date.Today
            Controls.Add(dtpHasta)
            AgregarBoton("Buscar periodo", 410, 114, 160, 42, Sub() BuscarPeriodo())
            ' Collects the period row so that PintarFiltroCliente can hide it as a unit.
            ' botones.Last() is the "Buscar periodo" button, because AgregarBoton appended it just
            ' above.
            filaPeriodo.AddRange(New Control() {lblDel, dtpDesde, lblAl, dtpHasta, botones.Last()})
            ' Occupies the same spot as the period row. PintarFiltroCliente shows one or the
            ' other, depending on pendientesCliente.
            btnMarcarTodos.SetBounds(20, 114, 550, 42)
            Controls.Add(btnMarcarTodos)
            AddHandler btnMarcarTodos.Click, Sub() MarcarTodos()
            '''sucursal: solo si el filtro de sucursales aplica.
            If FiltroSucursal.Aplica() Then
                Controls.Add(New Label() With {.Text = "Sucursal", .Left = 590, .Top = 122, .Width = 80, .Font = fuente})
                cboSucursal.DisplayMember = "Value"
                cboSucursal.ValueMember = "Key"
                ' The list binds to Key/Value pairs. The principal branch is preselected only if
                ' it is among the visible ones; otherwise the binding's default item stays
                ' selected.
                cboSucursal.DataSource = FiltroSucursal.Visibles().ToList()
                If FiltroSucursal.Visibles().Any(Function(k) k.Key = Sesion.SucursalPrincipalID) Then
                    cboSucursal.SelectedValue = Sesion.SucursalPrincipalID
                End If
                cboSucursal.SetBounds(672, 116, 220, 38)
                cboSucursal.Font = fuente
                cboSucursal.TabStop = False
                Controls.Add(cboSucursal)
                ' SelectionChangeCommitted fires only on a user choice. The cajas depend on the
                ' branch, so they are reloaded first, then the search is repeated with the new
                ' branch and "Todas".
                AddHandler cboSucursal.SelectionChangeCommitted, Sub()
                                                                     CargarCajas()
                                                                     AplicarFiltros()
                                                                 End Sub
            End If
            topLabel = 164
            ' TabStop is cleared on the filter controls so that Tab moves between the text boxes
            ' rather than through every filter.
            For Each f In {CType(cboCaja, Object), btnCliente, btnQuitarCliente, dtpDesde, dtpHasta}
                f.TabStop = False
            Next
            ' While CargarCajas rebuilds the list, cargandoFiltros blocks the search that clearing
            ' and reselecting index 0 would otherwise trigger.
            AddHandler cboCaja.SelectedIndexChanged, Sub() If Not cargandoFiltros Then AplicarFiltros()
            AddHandler btnCliente.Click, Sub() ElegirClienteFiltro()
            AddHandler btnQuitarCliente.Click, Sub() QuitarClienteFiltro()
            AddHandler txtMonto.Enter, Sub() destinoNumerico = txtMonto
            AddHandler txtMonto.TextChanged, Sub()
                                                 retardoFiltro.Stop()
                                                 retardoFiltro.Start()
                                             End Sub
            ' Enter runs the amount filter at once, without waiting for the timer.
            AddHandler txtMonto.KeyDown, Sub(s, e)
                                             If e.KeyCode = Keys.Enter Then
                                                 e.SuppressKeyPress = True
                                                 AplicarFiltros()
                                             End If
                                         End Sub
            AddHandler retardoFiltro.Tick, Sub()
                                               retardoFiltro.Stop()
                                               AplicarFiltros()
                                           End Sub
            ' Fills the caja list for the initially selected branch. This must come after the
            ' branch combo has its DataSource, because SucursalElegida reads it.
            CargarCajas()
        Else
            Controls.Add(New Label() With {
                         .Text = "Toca el ticket que se va a facturar, o la factura que se va a reimprimir o enviar",
            .Left = 20, .Top = 66, .Width = Math.Min(760, izq - 40), .Font = fuente})
        End If

        ' In supervisor mode a 550 px bottom strip example: for izq = 840 the grid is 800 px wide
        ' and runs from y=164 to 44 px above the action strip.
        gridTickets.SetBounds(20, topLabel, izq - 40, topGrid - topLabel - 44)
        gridTickets.ReadOnly = True
        gridTickets.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' Multi-selection exists only in supervisor mode. SeleccionadosJuntos also returns an
        ' empty list otherwise, so joint invoicing cannot start outside that mode.
        gridTickets.MultiSelect = modoSupervisor
        gridTickets.AllowUserToAddRows = False
        gridTickets.RowHeadersVisible = False
        gridTickets.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(gridTickets)
        ' Both events refresh the actions. A click on an already selected row raises no
        ' SelectionChanged, and CellClick covers that case; header clicks (row −1) are ignored.
        AddHandler gridTickets.SelectionChanged, Sub() ActualizarAcciones()
        AddHandler gridTickets.CellClick, Sub(s, ev)
                                              If ev.RowIndex >= 0 Then ActualizarAcciones()
                                          End Sub

        Dim anchoLabel = izq - 40
        If modoSupervisor Then
            Dim conVideo = VideoPos.ModuloDisponible() AndAlso Sesion.TienePermiso("posVerVideoTicket")
            ' The label gives up 360 px to the reprint and cancel buttons, plus 110 px when the
            ' photos button is shown. Cancel ends at izq − 20, reprint sits 155 px to its left and
            ' photos 110 px further left.
            anchoLabel = izq - 40 - 360 - (If(conVideo, 110, 0))
            btnFotos.SetBounds(izq - 20 - 350 - 110, topGrid, 100, altoBotones - 4)
            btnFotos.Visible = conVideo
            Controls.Add(btnFotos)
            AddHandler btnFotos.Click, Sub() VerFotos()
            btnReimprimir.SetBounds(izq - 20 - 350, topGrid, 150, altoBotones - 4)
            btnCancelarTicket.SetBounds(izq - 20 - 195, topGrid, 195, altoBotones - 4)
            ' These permissions only decide visibility. Whether each button is enabled is decided
            ' per row by ActualizarAcciones.
            btnReimprimir.Visible = Sesion.TienePermiso("posConsultaVentas") OrElse
                Sesion.TienePermiso("posGestorDocumentos")
            btnCancelarTicket.Visible = Sesion.TienePermiso("posVentaCancelar") OrElse
                Sesion.TienePermiso("fisCancelarCfdi")
            Controls.Add(btnReimprimir)
            Controls.Add(btnCancelarTicket)
            AddHandler btnReimprimir.Click, Sub() ReimprimirTicket()
            AddHandler btnCancelarTicket.Click, Sub() CancelarTicket()
        End If
        lblTicket.SetBounds(20, topGrid, anchoLabel, altoBotones)
        lblTicket.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        Controls.Add(lblTicket)

        Dim teclado As New TecladoTactil(ModoTeclado.Numeros) With {.Left = izq, .Top = 15}
        ' The keypad asks for its target on each key press, so it follows whichever entry box last
        ' got focus.
        teclado.ObtenerDestino = Function() If(destinoNumerico, txtFolio)
        Controls.Add(teclado)
        ' The right-hand column stacks the main button, "another client", CFDI use and "in parts"
        ' under the keypad, at 72, 136 and 192 px below its first slot.
        Dim haciaTeclado = teclado.Bottom + 12
        btnFacturar.SetBounds(izq, haciaTeclado, 250, 64)
        btnOtroCliente.SetBounds(izq, haciaTeclado + 72, 250, 56)
        btnUso.SetBounds(izq, haciaTeclado + 136, 250, 48)
        Controls.Add(btnFacturar)
        Controls.Add(btnOtroCliente)
        Controls.Add(btnUso)
        btnPartes.SetBounds(izq, haciaTeclado + 192, 250, 56)
        Controls.Add(btnPartes)
        AddHandler btnPartes.Click, Sub() FacturarEnPartes()
        AddHandler btnUso.Click, Sub() ElegirUso()
        ' The main button routes through AccionPrincipal, which depends on the state and the
        ' selection. "Facturar a otro cliente" always asks for a different client.
        AddHandler btnFacturar.Click, Sub() AccionPrincipal()
        AddHandler btnOtroCliente.Click, Sub() Facturar(True)
    End Sub

    ''' <summary>
    ''' Every button made here goes into botones. AjustarEstilo styles them from that list, and
    ''' Construir uses botones.Last() to reach the period button.
    ''' </summary>
    Private Sub AgregarBoton(ByVal texto As String, ByVal left As Integer,
                             ByVal top As Integer, ByVal ancho As Integer,
                             ByVal alto As Integer, ByVal accion As Action)
        Dim b As New Button() With {.Text = texto, .Left = left, .Top = top,
                                    .Width = ancho, .Height = alto, .TabStop = False}
        AddHandler b.Click, Sub() accion()
        Controls.Add(b)
        botones.Add(b)
    End Sub

    '''<summary>Fuentes y colores de los botones y de la tabla.</summary>
    Private Sub AjustarEstilo()
        For Each b In botones
            b.Font = New Font("Segoe UI", 11, FontStyle.Bold)
        Next
        btnMarcarTodos.Font = New Font("Segoe UI", 11, FontStyle.Bold)
        For Each b In {btnReimprimir, btnCancelarTicket, btnFotos}
            b.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        Next
        btnCliente.Font = New Font("Segoe UI", 11, FontStyle.Bold)
        btnUso.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        btnQuitarCliente.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        btnCancelarTicket.BackColor = Color.FromArgb(192, 57, 43)
        btnCancelarTicket.ForeColor = Color.White
        btnCancelarTicket.FlatStyle = FlatStyle.Flat
        For Each b In {btnFacturar, btnOtroCliente, btnPartes}
            b.Font = New Font("Segoe UI", 12, FontStyle.Bold)
            b.BackColor = Color.FromArgb(230, 126, 34)
            b.ForeColor = Color.White
            b.FlatStyle = FlatStyle.Flat
        Next
        gridTickets.RowTemplate.Height = 40
        gridTickets.DefaultCellStyle.Font = New Font("Segoe UI", 12)
        gridTickets.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 11, FontStyle.Bold)
        gridTickets.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        gridTickets.ColumnHeadersHeight = 36
    End Sub

    ''' <summary>
    ''' Rebuilds the caja list for the current branch, always with "Todas" at index 0. If the
    ''' service fails, only "Todas" remains, and index 0 is selected either way with the guard flag
    ''' set.
    ''' </summary>
    Private Sub CargarCajas()
        cargandoFiltros = True
        cboCaja.Items.Clear()
        cboCaja.Items.Add("Todas")
        Try
            For Each c In ClienteApi.ObtenerCajasSucursal(SucursalElegida())
                cboCaja.Items.Add(c.Codigo)
            Next
        Catch
        End Try
        cboCaja.SelectedIndex = 0
        cargandoFiltros = False
    End Sub

    '''<summary>La sucursal elegida en el filtro, o la principal si no hay
    ''' filtro de sucursales. El servicio todavía aplica permisos y sucursales
    ''' enlazadas encima.</summary>
    Private Function SucursalElegida() As Integer
        ' Falls back to the session's principal branch outside supervisor mode, when the branch
        ' combo was never bound (the filter does not apply), or when its value is not an Integer.
        If Not modoSupervisor OrElse cboSucursal.DataSource Is Nothing OrElse
            Not TypeOf cboSucursal.SelectedValue Is Integer Then Return Sesion.SucursalPrincipalID
        Return CInt(cboSucursal.SelectedValue)
    End Function

    Private Function CajaFiltrada() As String
        ' Index 0 is "Todas" and −1 is no selection; both mean no caja filter ("").
        If Not modoSupervisor OrElse cboCaja.SelectedIndex <= 0 Then Return ""
        Return Convert.ToString(cboCaja.SelectedItem)
    End Function

    ''' <summary>
    ''' Parses with the invariant culture, so "1,250.50" gives 1250.50. Text that does not parse,
    ''' zero or negative amounts, and normal mode all give 0, which means no amount filter.
    ''' </summary>
    Private Function MontoFiltrado() As Decimal
        Dim m As Decimal
        If modoSupervisor AndAlso Decimal.TryParse(txtMonto.Text.Trim(),
            Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, m) AndAlso m > 0 Then Return m
        Return 0
    End Function

    '''<summary>Cambió una de las pistas que acotan la búsqueda flexible: correr
    ''' la misma búsqueda con las pistas nuevas.</summary>
    Private Sub AplicarFiltros()
        ' Reruns the last range and folio with whatever caja, branch, client and amount are set
        ' now. No message is shown when it comes back empty.
        Cargar(ultimoDesde, ultimoHasta, ultimoFolio, False)
    End Sub

    ''' <summary>
    ''' Cancelling, or getting no id, leaves every filter as it was. A valid client switches to that
    ''' client's pending tickets: the invoice view is off, the folio is dropped, and an empty result
    ''' is announced.
    ''' </summary>
    Private Sub ElegirClienteFiltro()
        Using f As New BusquedaClienteForm(False)
            If f.ShowDialog(Me) <> DialogResult.OK OrElse f.SelectedClienteId <= 0 Then Return
            filtroClienteId = f.SelectedClienteId
            filtroClienteNombre = f.SelectedNombre
            btnQuitarCliente.Visible = True
        End Using
        verFacturadas = False
        pendientesCliente = True
        Cargar(ultimoDesde, ultimoHasta, 0, True)
    End Sub

    ''' <summary>
    ''' In pending mode the period row was hidden, so the search falls back to today's tickets.
    ''' Otherwise the same period is repeated without the client.
    ''' </summary>
    Private Sub QuitarClienteFiltro()
        filtroClienteId = 0
        filtroClienteNombre = ""
        btnQuitarCliente.Visible = False
        If pendientesCliente Then
            pendientesCliente = False
            Cargar(Date.Today, Date.Today, 0, False)
        Else
            AplicarFiltros()
        End If
    End Sub

    ''' <summary>
    ''' The count in the client button is every row in the grid, while "mark all" counts only rows
    ''' that can be invoiced together. The period row hides while pending tickets are listed.
    ''' </summary>
    Private Sub PintarFiltroCliente()
        If Not modoSupervisor Then Exit Sub
        Dim facturables = FilasFacturables()
        If filtroClienteId <= 0 Then
            btnCliente.Text = "Cliente: todos"
        ElseIf pendientesCliente Then
            btnCliente.Text = "Cliente: " & filtroClienteNombre & " · " & gridTickets.Rows.Count & " sin facturar"
        Else
            btnCliente.Text = "Cliente: " & filtroClienteNombre
        End If
        For Each c In filaPeriodo
            c.Visible = Not pendientesCliente
        Next
        ' The "mark all" button shows only with two or more rows that can be invoiced. Its text
        ' and sum are recomputed even while it is hidden.
        btnMarcarTodos.Visible = pendientesCliente AndAlso facturables.Count > 1
        btnMarcarTodos.Text = "Marcar los " & facturables.Count &
            " que se pueden facturar · $" & FormatoPos.Moneda(facturables.Sum(
            Function(r) Convert.ToDecimal(r.Cells("total").Value)))
    End Sub

    '''<summary>Los que admiten factura junta: por facturar o sin timbrar, y
    ''' sin saldo a crédito pendiente.</summary>
    Private Function FilasFacturables() As List(Of DataGridViewRow)
        Dim filas As New List(Of DataGridViewRow)()
        ' Returns an empty list before the first load, or when the result has no estado_fiscal
        ' column.
        If Not gridTickets.Columns.Contains("estado_fiscal") Then Return filas
        For Each r As DataGridViewRow In gridTickets.Rows
            Dim estado = Convert.ToString(r.Cells("estado_fiscal").Value)
            ' A missing saldo column or a DBNull counts as no balance. The 0.005 tolerance treats
            ' 0.004 as paid and 0.006 as still owed.
            Dim saldo = If(gridTickets.Columns.Contains("saldo") AndAlso Not IsDBNull(r.Cells("saldo").Value),
                           Convert.ToDecimal(r.Cells("saldo").Value), 0D)
            If (estado = "POR FACTURAR" OrElse estado = "NO SE TIMBRO") AndAlso saldo <= 0.005D Then filas.Add(r)
        Next
        Return filas
    End Function

    '''<summary>Marca de un toque los tickets del cliente elegido que se pueden
    ''' facturar, para revisarlos o timbrarlos juntos.</summary>
    Private Sub MarcarTodos()
        ' Setting CurrentCell first moves the current row to the first row that can be invoiced,
        ' then the rest are added to the selection. ActualizarAcciones then sees more than one row
        ' and switches to joint mode.
        Dim facturables = FilasFacturables()
        If facturables.Count = 0 Then Exit Sub
        gridTickets.ClearSelection()
        gridTickets.CurrentCell = facturables(0).Cells("folio")
        For Each r In facturables
            r.Selected = True
        Next
        ActualizarAcciones()
    End Sub

    ''' <summary>
    ''' dias = 0 lists only today; 7 lists from seven days ago to today, eight calendar days. The
    ''' client filter is kept, but pending mode and the invoice view are cleared.
    ''' </summary>
    Private Sub BuscarDias(ByVal dias As Integer, Optional avisarSiVacio As Boolean = True)
        verFacturadas = False
        pendientesCliente = False
        Cargar(Date.Today.AddDays(-dias), Date.Today, 0, avisarSiVacio)
    End Sub

    '''<summary>Busca los tickets de un periodo completo; si las fechas vienen
    ''' al revés, se voltean.</summary>
    Private Sub BuscarPeriodo()
        verFacturadas = False
        pendientesCliente = False
        ' Takes only the date part, so the time part of the pickers never narrows the range.
        Dim desde = dtpDesde.Value.Date
        Dim hasta = dtpHasta.Value.Date
        If desde > hasta Then
            Dim aux = desde
            desde = hasta
            hasta = aux
        End If
        Cargar(desde, hasta, 0, True)
    End Sub

    Private Sub BuscarFacturadas()
        verFacturadas = True
        pendientesCliente = False
        ' Invoice view: the last 30 days up to today.
        Cargar(Date.Today.AddDays(-30), Date.Today, 0, True)
    End Sub

    Private Sub BuscarPorFolio()
        Dim folio As Long
        ' Text that does not parse, and 0 or less, are rejected before any search. verFacturadas
        ' is not reset, so it still goes to the service and decides the empty message, as set by
        ' the previous search.
        If Not Long.TryParse(txtFolio.Text.Trim(), folio) OrElse folio <= 0 Then
            MessageBox.Show("Captura un folio válido.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        pendientesCliente = False
        Cargar(Date.Today, Date.Today, folio, True)
    End Sub

    ''' <summary>
    ''' Every search and reload ends here. If the service throws, the message is shown and the grid
    ''' keeps its previous rows, but the ultimo* values have already changed.
    ''' </summary>
    Private Sub Cargar(ByVal desde As Date, ByVal hasta As Date, ByVal folio As Long,
                       ByVal avisarSiVacio As Boolean, Optional ByVal seleccionarId As Long = 0)
        Dim tbl As DataTable
        Try
            ultimoDesde = desde
            ultimoHasta = hasta
            ultimoFolio = folio
            ' The pickers mirror the range searched, except in folio and pending-client searches,
            ' where the range is not what the user is filtering by.
            If modoSupervisor AndAlso folio = 0 AndAlso Not pendientesCliente Then
                dtpDesde.Value = desde.Date
                dtpHasta.Value = hasta.Date
            End If
            ' The last argument asks for the client's pending tickets only when pending mode is
            ' on, a client is chosen and no folio is given.
            tbl = ClienteApi.BuscarTicketsParaFacturar(SucursalElegida(), desde, hasta, folio,
                verFacturadas, CajaFiltrada(), filtroClienteId, MontoFiltrado(),
                pendientesCliente AndAlso filtroClienteId > 0 AndAlso folio = 0)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
        'Cuándo se imprimió y envió cada uno, y cuántas veces, en texto.
        tbl.Columns.Add("impresa", GetType(String))
        tbl.Columns.Add("enviada", GetType(String))
        ' VecesTexto turns the date and counter columns into the text of the two new columns,
        ' which are filled before binding.
        For Each r As DataRow In tbl.Rows
            r("impresa") = VecesTexto(r, "ultima_impresion", "impresiones")
            r("enviada") = VecesTexto(r, "ultimo_envio", "envios")
        Next
        gridTickets.DataSource = tbl
        ' The id, saldo, cliente_id and other columns stay bound but hidden, because the actions
        ' read them from the row. Note columns show only in the invoice view, and caja only in
        ' supervisor mode.
        Dim notas = {"forma_pago", "metodo", "uso_cfdi", "impresa", "enviada", "enviado_a"}
        For Each col As DataGridViewColumn In gridTickets.Columns
            col.Visible = {"folio", "fecha", "cliente", "total", "estado_fiscal"}.Contains(col.Name) OrElse
                (verFacturadas AndAlso (col.Name = "tipo_documento" OrElse notas.Contains(col.Name))) OrElse
                (modoSupervisor AndAlso col.Name = "caja")
        Next
        ' Titular skips columns the result does not have, so the invoice columns can be titled on
        ' every load.
        Titular("forma_pago", "Forma de pago", 170)
        Titular("metodo", "Método", 80)
        Titular("uso_cfdi", "Uso", 70)
        Titular("impresa", "Impresa", 170)
        Titular("enviada", "Enviada", 170)
        Titular("enviado_a", "Enviada a", 260)
        Titular("folio", "Folio", 90)
        Titular("fecha", "Fecha", 160)
        Titular("caja", "Caja", 90)
        Titular("tipo_documento", "Documento", 150)
        Titular("cliente", "Cliente", 200)
        gridTickets.Columns("cliente").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Titular("total", "Total", 110)
        Titular("estado_fiscal", "Estado", 125)
        ' Rows in the NO SE TIMBRO state are shown in red so they stand out for re-stamping.
        For Each r As DataGridViewRow In gridTickets.Rows
            If Convert.ToString(r.Cells("estado_fiscal").Value) = "NO SE TIMBRO" Then
                r.DefaultCellStyle.ForeColor = Color.Firebrick
            End If
        Next
        ' With no id to reselect, the first row becomes current. With an id, the row carrying it
        ' is made current; if none does, no row is picked here.
        If seleccionarId = 0 AndAlso gridTickets.Rows.Count > 0 Then gridTickets.CurrentCell = gridTickets.Rows(0).Cells("folio")
        If seleccionarId > 0 Then
            For Each r As DataGridViewRow In gridTickets.Rows
                If Convert.ToInt64(r.Cells("id").Value) = seleccionarId Then
                    gridTickets.CurrentCell = r.Cells("folio")
                    Exit For
                End If
            Next
        End If
        ' The empty message follows the search type: invoice view, cashier without the
        ' fisFacturarCapturados permission (own shift only), a client's pending tickets, or a
        ' plain day or folio.
        If tbl.Rows.Count = 0 AndAlso avisarSiVacio Then
            Dim cajeraSinPermiso = Not Sesion.TienePermiso("fisFacturarCapturados")
            MessageBox.Show(
                If(verFacturadas,
                    "No hay facturas timbradas en los últimos 30 días" &
                    If(folio > 0, " con ese folio.", "."),
                    If(cajeraSinPermiso,
                        "Esta caja solo factura los tickets de venta de su turno abierto, y este turno todavía no tiene ninguno" &
                        If(folio > 0, " con ese folio.", "."),
                        If(pendientesCliente,
                            filtroClienteNombre & " no tiene tickets sin facturar en esta sucursal.",
                            "No hay tickets de ese día o folio que se puedan facturar."))),
                Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        ' Runs after binding so the client button, the "mark all" total and the action buttons all
        ' reflect the new rows.
        PintarFiltroCliente()
        ActualizarAcciones()
    End Sub

    '''<summary>Las veces impresa o enviada: última fecha y contador.</summary>
    Private Shared Function VecesTexto(ByVal r As DataRow, ByVal colFecha As String,
                                       ByVal colVeces As String) As String
        ' Example: a date plus a counter of 3 gives "<date> (3)"; a counter of 1 or DBNull gives
        ' only the date. A missing or null date gives "No".
        If Not r.Table.Columns.Contains(colFecha) OrElse IsDBNull(r(colFecha)) Then Return "No"
        Dim n = If(IsDBNull(r(colVeces)), 0, Convert.ToInt32(r(colVeces)))
        Return FormatoPos.FechaHora(Convert.ToDateTime(r(colFecha))) & If(n > 1, " (" & n & ")", "")
    End Function

    ''' <summary>
    ''' Needs a row with a client. The dialog opens on the use chosen earlier, or else on the
    ''' ticket's own uso_cfdi, and a chosen key is kept for this document until the current row
    ''' changes.
    ''' </summary>
    Private Sub ElegirUso()
        Dim row = FilaActual()
        If row Is Nothing OrElse IsDBNull(row("cliente_id")) Then Exit Sub
        Using f As New BuscarUsoCfdiForm(Convert.ToInt32(row("cliente_id")),
                                         If(usoElegido <> "", usoElegido, Convert.ToString(row("uso_cfdi"))), "")
            If f.ShowDialog(Me) <> DialogResult.OK OrElse f.SelectedClave = "" Then Exit Sub
            usoElegido = f.SelectedClave
        End Using
        ActualizarAcciones()
    End Sub

    Private Sub Titular(ByVal columna As String, ByVal titulo As String, ByVal ancho As Integer)
        If Not gridTickets.Columns.Contains(columna) Then Exit Sub
        gridTickets.Columns(columna).HeaderText = titulo
        gridTickets.Columns(columna).Width = ancho
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no current row or it is not bound to a DataRowView. Every
    ''' action checks for this before reading columns.
    ''' </summary>
    Private Function FilaActual() As DataRow
        If gridTickets.CurrentRow Is Nothing OrElse Not TypeOf gridTickets.CurrentRow.DataBoundItem Is DataRowView Then
            Return Nothing
        End If
        Return DirectCast(gridTickets.CurrentRow.DataBoundItem, DataRowView).Row
    End Function

    '''<summary>El botón principal y qué decir van cambiando según el estado
    ''' fiscal del ticket elegido, achicando la lista de cosas que se pueden
    ''' hacer, hasta que ya no hay nada que hacer con él.</summary>
    Private Sub ActualizarAcciones()
        ' Everything starts disabled or hidden, and each state below turns on only what applies,
        ' so no button stays enabled from the previously selected row.
        btnFacturar.Enabled = False
        btnOtroCliente.Enabled = False
        btnOtroCliente.Visible = False
        btnPartes.Visible = False
        btnPartes.Enabled = False
        btnReimprimir.Enabled = False
        btnFotos.Enabled = False
        btnCancelarTicket.Enabled = False
        btnUso.Visible = False
        Dim row = FilaActual()
        Dim idFila = If(row Is Nothing, 0L, Convert.ToInt64(row("id")))
        ' Rebinds the hand-picked CFDI use to the current row and drops it when the row changes;
        ' with no row the id is 0.
        If idFila <> usoDeDocumento Then
            usoElegido = ""
            usoDeDocumento = idFila
        End If
        If row IsNot Nothing AndAlso Not IsDBNull(row("cliente_id")) Then
            Dim estadoDeUso = Convert.ToString(row("estado_fiscal"))
            ' The use button shows only for states that can still be stamped, with the hand-picked
            ' use or the client's default marked "(del cliente)".
            btnUso.Visible = estadoDeUso = "POR FACTURAR" OrElse estadoDeUso = "NO SE TIMBRO"
            btnUso.Text = "Uso CFDI: " & If(usoElegido <> "", usoElegido,
                Convert.ToString(row("uso_cfdi")) & " (del cliente)") & " · cambiar"
        End If
        If row Is Nothing Then
            btnFacturar.Text = "Facturar"
            lblTicket.Text = ""
            Exit Sub
        End If
        ' With two or more rows selected, the single-row logic is skipped and the main button
        ' becomes the joint-invoice button.
        If SeleccionadosJuntos().Count > 1 Then
            ActualizarSeleccionMultiple()
            Exit Sub
        End If

        Dim estado = Convert.ToString(row("estado_fiscal"))
        ' In the invoice view, reprint, photos and cancel stay disabled; only the main button can
        ' act.
        Dim ahora = Not verFacturadas
        btnReimprimir.Enabled = ahora
        btnFotos.Enabled = ahora
        Dim timbrado = estado = "TIMBRADO"
        ' The label follows the permissions. TIMBRADO with both permissions reads "Cancelar
        ' factura y ticket", with only fisCancelarCfdi "Cancelar factura", and any other state
        ' reads "Cancelar ticket". Enabling needs fisCancelarCfdi when stamped and
        ' posVentaCancelar otherwise.
        Dim canceloFactura = timbrado AndAlso Sesion.TienePermiso("fisCancelarCfdi") AndAlso
            Sesion.TienePermiso("posVentaCancelar")
        btnCancelarTicket.Text = If(canceloFactura, "Cancelar factura y ticket",
            If(timbrado, "Cancelar factura", "Cancelar ticket"))
        btnCancelarTicket.Enabled = ahora AndAlso estado <> "CANCELADO" AndAlso
            estado <> "CANCELACION PENDIENTE" AndAlso
            Sesion.TienePermiso(If(timbrado, "fisCancelarCfdi", "posVentaCancelar"))
        Dim mostrador = Convert.ToBoolean(row("es_mostrador"))
        Dim cliente = Convert.ToString(row("cliente"))
        Dim saldo = Convert.ToDecimal(row("saldo"))
        Dim quien = "Ticket " & Convert.ToString(row("folio")) & " · $" &
            FormatoPos.Moneda(Convert.ToDecimal(row("total"))) & " · " & cliente & vbCrLf
        ' Example: a ticket paid in full for 3500 with a 2000 cap shows "in parts". At 1500 it
        ' does not, unless part of it is already invoiced. A cap of 0 or less only leaves the
        ' FACTURADO PARCIAL case.
        If estado = "POR FACTURAR" OrElse estado = "FACTURADO PARCIAL" Then
            '''la salida en partes de efectivo, para el ticket ya pagado que pasa
            ''' del tope o que ya tiene una parte facturada.
            If saldo <= 0.005D AndAlso
                (estado = "FACTURADO PARCIAL" OrElse
                 (LimiteEfectivo() > 0 AndAlso Convert.ToDecimal(row("total")) > LimiteEfectivo())) Then
                btnPartes.Visible = True
                btnPartes.Enabled = True
                btnPartes.Text = "Facturar en partes (efectivo) · $" &
                    FormatoPos.Moneda(Convert.ToDecimal(row("total")))
            End If
        End If
        Select Case estado
            Case "POR FACTURAR"
                btnFacturar.Enabled = True
                ' A counter sale has no real client, so the main button goes through
                ' Facturar(True) via AccionPrincipal and asks whom to invoice.
                If mostrador Then
                    btnFacturar.Text = "Elegir cliente y facturar"
                    lblTicket.Text = quien & "Se vendió a mostrador: elige a quién se factura."
                Else
                    btnFacturar.Text = "Facturar a " & cliente
                    lblTicket.Text = quien & If(saldo > 0, "Está a crédito: se factura al cliente que lo debe.",
                        "Se factura a su cliente, o a otro si lo pide.")
                    ' Billing another client is offered only when saldo is exactly 0. A ticket on
                    ' credit is invoiced to its debtor.
                    btnOtroCliente.Visible = saldo = 0
                    btnOtroCliente.Enabled = saldo = 0
                End If
            Case "FACTURADO PARCIAL"
                lblTicket.Text = quien & "Ya se facturó una parte en efectivo: lo que falta se factura en partes."
            Case "FACTURADO EN PARTES"
                lblTicket.Text = quien & "Ya está facturado completo, en varias facturas de efectivo."
            Case "TIMBRADO"
                btnFacturar.Enabled = True
                btnFacturar.Text = "Reimprimir o enviar la factura"
                lblTicket.Text = quien & "Ya está facturado (UUID " &
                    Convert.ToString(row("cfdi_uuid")) & ")."
            Case "NO SE TIMBRO"
                btnFacturar.Enabled = True
                btnFacturar.Text = If(mostrador, "Elegir cliente y volver a timbrar", "Volver a timbrar")
                lblTicket.Text = quien & "No se timbró: " & Convert.ToString(row("motivo"))
            Case "FACTURA CANCELADA"
                lblTicket.Text = quien & "Su factura ya se canceló ante el SAT: ya se puede cancelar el ticket."
            Case "CANCELACION PENDIENTE"
                lblTicket.Text = quien & "La cancelación de su factura espera que el cliente la acepte en el SAT; el ticket se cancela cuando quede cancelada."
            Case "EN GLOBAL"
                lblTicket.Text = quien & "Ya está incluido en una factura de varios tickets o en la global: ya no se factura por separado."
            ' Any state not listed above, CANCELADO included, falls here and is reported as
            ' cancelled.
            Case Else
                lblTicket.Text = quien & "Está cancelado."
        End Select
    End Sub

    '''<summary>Muestra las fotos del ticket elegido.</summary>
    Private Sub VerFotos()
        Dim row = FilaActual()
        If row Is Nothing Then Exit Sub
        Using f As New FotosTicketForm(Convert.ToInt64(row("id")), lblTicket.Text)
            f.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' IntentarAccion returns "" on success. Any other text is shown trimmed as a warning.
    ''' </summary>
    Private Sub ReimprimirTicket()
        Dim row = FilaActual()
        If row Is Nothing Then Exit Sub
        Dim id = Convert.ToInt64(row("id"))
        Dim es = TicketPos.IntentarAccion(Sub() TicketPos.ImprimirTicketsDeVenta(id, Nothing, Nothing))
        If es <> "" Then MessageBox.Show(es.Trim(), Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    '''<summary>Lo más fuerte que se puede hacer al ticket: se cancela la
    ''' factura ante el SAT y después el ticket, con la autorización de un
    ''' supervisor.</summary>
    Private Sub CancelarFacturaYTicket(ByVal f As DataRow, ByVal id As Long, ByVal folio As String)
        ' The question defaults to No. The CFDI cancel form then gives the reason and the
        ' substitution UUID, and ConFicha runs the cancel with a supervisor authorization token.
        If MessageBox.Show("¿Cancelar la FACTURA y el TICKET " & folio & "?" & vbCrLf & vbCrLf &
            "Cliente: " & Convert.ToString(f("cliente")) & vbCrLf &
            "Total: $" & FormatoPos.Moneda(Convert.ToDecimal(f("total"))) & vbCrLf &
            "UUID: " & Convert.ToString(f("cfdi_uuid")) & vbCrLf & vbCrLf &
            "Primero se cancela la factura ante el SAT y después el ticket " &
            "(se revierte su mercancía y su cobro)." & vbCrLf &
            "No se puede deshacer. Pide la autorización de un supervisor.",
            "Confirmar cancelación de factura y ticket", MessageBoxButtons.YesNo,
            MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Exit Sub

        Using fm As New CancelarCfdiForm()
            If fm.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Try
                Dim r = AutorizacionDinero.ConFicha(
                    Function(fc) ClienteApi.CancelarTicketYFactura(id, fm.Motivo, fm.UuidSustitucion, fc))
                ' The cancellation receipt is printed only if the service says the ticket was
                ' cancelled. A print problem is appended to the message and turns the icon into a
                ' warning.
                Dim es = If(r.TicketCancelado, TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoTicket(id, Nothing, False)), "")
                MessageBox.Show(r.Mensaje & es, Text, MessageBoxButtons.OK,
                    If(r.TicketCancelado AndAlso es = "", MessageBoxIcon.Information, MessageBoxIcon.Warning))
            Catch ex As Exception
                MessageBox.Show("No se canceló: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using

        ' Backing out of either dialog exits before this line. After any attempt, success or
        ' error, the same search reloads with this ticket reselected.
        Cargar(ultimoDesde, ultimoHasta, ultimoFolio, False, id)
    End Sub

    '''<summary>Cancelarla ante el SAT no toca el ticket: si el SAT pide que el
    ''' cliente la acepte, queda pendiente. Cuando ya está cancelada, el mismo
    ''' botón cancela el ticket.</summary>
    Private Sub CancelarFactura(ByVal f As DataRow, ByVal id As Long, ByVal folio As String)
        ' The question defaults to No, then CancelarCfdiForm gives the reason and the substitution
        ' UUID. Only the invoice is cancelled here; the ticket keeps its state.
        If MessageBox.Show("¿Cancelar ante el SAT la factura del ticket " & folio & "?" & vbCrLf & vbCrLf &
            "Cliente: " & Convert.ToString(f("cliente")) & vbCrLf &
            "Total: $" & FormatoPos.Moneda(Convert.ToDecimal(f("total"))) & vbCrLf &
            "UUID: " & Convert.ToString(f("cfdi_uuid")) & vbCrLf & vbCrLf &
            "Cancelar ante el SAT no se deshace. El ticket se cancela después, con el mismo botón.",
            "Confirmar cancelación de factura", MessageBoxButtons.YesNo,
            MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Exit Sub

        Using fm As New CancelarCfdiForm()
            If fm.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Try
                Dim r = AutorizacionDinero.ConFicha(
                    Function(fc) ClienteApi.CancelarCfdi(id, fm.Motivo, Sesion.UsuarioActualID, fm.UuidSustitucion, fc))
                ' On success, MensajeError carries the SAT status. "canceled" means the ticket can
                ' now be cancelled; any other status is explained as waiting for the client's
                ' acceptance.
                If r.Exitoso Then
                    MessageBox.Show("Factura cancelada (estatus: " & r.MensajeError & ")." &
                        If(r.MensajeError = "canceled", " Ya se puede cancelar el ticket.",
                           " Si el SAT pide que el cliente la acepte, el ticket se cancela cuando quede cancelada."),
                        Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show("No se pudo cancelar la factura: " & r.MensajeError,
                        Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            Catch ex As Exception
                MessageBox.Show("No se pudo cancelar la factura: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using

        Cargar(ultimoDesde, ultimoHasta, ultimoFolio, False, id)
    End Sub

    ''' <summary>
    ''' Stamped tickets go to the invoice paths: with posVentaCancelar, invoice and ticket together;
    ''' without it, only the invoice. Other states ask for a reason, confirm, and cancel the sale.
    ''' </summary>
    Private Sub CancelarTicket()
        Dim row = FilaActual()
        If row Is Nothing Then Exit Sub
        Dim id = Convert.ToInt64(row("id"))
        Dim folio = Convert.ToString(row("folio"))

        '''si está timbrado, se cancela primero la factura ante el SAT.
        If Convert.ToString(row("estado_fiscal")) = "TIMBRADO" Then
            If Sesion.TienePermiso("posVentaCancelar") Then
                CancelarFacturaYTicket(row, id, folio)
            Else
                CancelarFactura(row, id, folio)
            End If
            Exit Sub
        End If

        ' PedirMotivo returns "" only when the dialog is abandoned, because it does not accept an
        ' empty reason.
        Dim motivo = PedirMotivo("Cancelar el ticket " & folio & " ($" &
            FormatoPos.Moneda(Convert.ToDecimal(row("total"))) & ")")
        If motivo = "" Then Exit Sub
        If MessageBox.Show("¿Cancelar el ticket " & folio & " de " & Convert.ToString(row("cliente")) &
            " por $" & FormatoPos.Moneda(Convert.ToDecimal(row("total"))) & "?" & vbCrLf &
            "Si movió existencia o cobro, se revierte. No se puede deshacer.",
            "Confirmar cancelación", MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
            MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Exit Sub
        Try
            ClienteApi.CancelarVenta(id, Sesion.UsuarioActualID, motivo, Nothing, False)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
        ' The cancellation receipt is printed after a successful cancel. Its error text, if any,
        ' is appended to the message.
        Dim es = TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoTicket(id, Nothing, False))
        MessageBox.Show("Ticket cancelado." & es, Text, MessageBoxButtons.OK,
            If(es = "", MessageBoxIcon.Information, MessageBoxIcon.Warning))
        Cargar(ultimoDesde, ultimoHasta, ultimoFolio, False, id)
    End Sub

    ''' <summary>
    ''' Builds a small modal with a letters keypad bound to the text box. The OK button's handler
    ''' sets DialogResult back to None when the text is blank, which keeps the dialog open. The ✕
    ''' button and Escape return "".
    ''' </summary>
    Private Function PedirMotivo(ByVal titulo As String) As String
        Using f = New Form()
            f.Text = "Motivo de la cancelación"
            f.StartPosition = FormStartPosition.CenterParent
            f.FormBorderStyle = FormBorderStyle.FixedDialog
            f.MaximizeBox = False : f.MinimizeBox = False
            Dim t As New TecladoTactil(ModoTeclado.Letras)
            ' The dialog is at least 560 px wide, and wider if the keypad needs more room.
            Dim ancho = Math.Max(t.Width, 520) + 40
            Dim lbl As New Label() With {.Text = titulo & vbCrLf & "Escribe el motivo y toca el botón.",
                .Left = 20, .Top = 12, .Width = ancho - 40, .Height = 50,
                .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
            Dim txt As New TextBox() With {.Left = 20, .Top = 66, .Width = ancho - 40,
                .Font = New Font("Segoe UI", 16)}
            t.Left = 20 : t.Top = txt.Bottom + 10
            t.ObtenerDestino = Function() txt
            Dim ok As New Button() With {.Text = "Cancelar el ticket", .Left = 20, .Top = t.Bottom + 10,
                .Width = 260, .Height = 56, .DialogResult = DialogResult.OK,
                .Font = New Font("Segoe UI", 12, FontStyle.Bold),
                .BackColor = Color.FromArgb(192, 57, 43), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
            Dim abandonar As New Button() With {.Text = "✕", .Width = 56, .Height = 56,
                .Left = ancho - 76, .Top = ok.Top, .DialogResult = DialogResult.Cancel,
                .Font = New Font("Segoe UI", 14, FontStyle.Bold)}
            f.Controls.AddRange(New Control() {lbl, txt, t, ok, abandonar})
            f.ClientSize = New Size(ancho, ok.Bottom + 16)
            f.CancelButton = abandonar
            TemaVisual.AplicarTema(f)
            AddHandler f.Shown, Sub() txt.Focus()
            AddHandler ok.Click, Sub()
                                     If txt.Text.Trim() = "" Then
                                         MessageBox.Show("Captura el motivo de la cancelación.", f.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                         f.DialogResult = DialogResult.None
                                     End If
                                 End Sub
            Return If(f.ShowDialog(Me) = DialogResult.OK, txt.Text.Trim(), "")
        End Using
    End Function

    '''<summary>Los tickets elegidos en la tabla (solo en modo supervisor).</summary>
    Private Function SeleccionadosJuntos() As List(Of DataRow)
        ' Returns an empty list outside supervisor mode, so every "more than one" check elsewhere
        ' is false there. Rows not bound to a DataRowView are skipped.
        Dim filas As New List(Of DataRow)()
        If Not modoSupervisor Then Return filas
        For Each fila As DataGridViewRow In gridTickets.SelectedRows
            If TypeOf fila.DataBoundItem Is DataRowView Then filas.Add(DirectCast(fila.DataBoundItem, DataRowView).Row)
        Next
        Return filas
    End Function

    '''<summary>Por qué no se pueden facturar juntos: "" si sí.</summary>
    Private Shared Function MotivoNoJuntos(ByVal filas As List(Of DataRow)) As String
        ' Stops at the first row that fails, in list order: already stamped, a state that cannot
        ' be invoiced, then a balance over 0.005. An empty list gives "".
        For Each fila In filas
            Dim folio = Convert.ToString(fila("folio"))
            Dim estado = Convert.ToString(fila("estado_fiscal"))
            If estado = "TIMBRADO" Then Return "El ticket " & folio & " ya está facturado."
            If estado <> "POR FACTURAR" AndAlso estado <> "NO SE TIMBRO" Then
                Return "El ticket " & folio & " no se puede facturar (" & estado.ToLower() & ")."
            End If
            If Convert.ToDecimal(fila("saldo")) > 0.005D Then Return "El ticket " & folio & " todavía tiene saldo: se factura cuando se liquide."
        Next
        Return ""
    End Function

    '''<summary>Los clientes distintos de los tickets, sin contar los que no
    ''' tienen cliente.</summary>
    Private Shared Function ClientesRealesDe(ByVal filas As List(Of DataRow)) As List(Of Integer)
        ' Counter sales (DBNull client) are left out, so one client plus counter tickets still
        ' counts as one client.
        Return filas.Where(Function(r) Not IsDBNull(r("cliente_id"))) _
            .Select(Function(r) Convert.ToInt32(r("cliente_id"))).Distinct().ToList()
    End Function

    '''<summary>Qué va a pasar: a quién salen las facturas.</summary>
    Private Function DescribirDestino(ByVal filas As List(Of DataRow)) As String
        ' Example: three tickets, two from client 7 and one counter sale, read "Se factura a
        ' <name>: 1 de mostrador u otro cliente pasan a su nombre." With no client or several, the
        ' client is chosen when invoicing.
        Dim clientes = ClientesRealesDe(filas)
        If clientes.Count = 1 Then
            Dim nombre = Convert.ToString(filas.First(Function(r) Not IsDBNull(r("cliente_id")))("cliente"))
            Dim pasanAEl = filas.Where(Function(r) IsDBNull(r("cliente_id")) OrElse Convert.ToInt32(r("cliente_id")) <> clientes(0)).Count()
            Return "Se factura a " & nombre & If(pasanAEl > 0,
                ": " & pasanAEl & " de mostrador u otro cliente pasan a su nombre.", ".")
        End If
        Return "Al facturar eliges a qué cliente van todos."
    End Function

    '''<summary>Con dos tickets o más elegidos, el botón principal dice para
    ''' cuántos y cuánto son juntos.</summary>
    Private Sub ActualizarSeleccionMultiple()
        ' The main button stays disabled while MotivoNoJuntos finds a reason, and the label then
        ' shows that reason instead of the destination.
        Dim filas = SeleccionadosJuntos()
        Dim total = filas.Sum(Function(r) Convert.ToDecimal(r("total")))
        Dim noJuntos = MotivoNoJuntos(filas)
        btnFacturar.Text = "Facturar " & filas.Count & " tickets juntos · $" & FormatoPos.Moneda(total)
        btnFacturar.Enabled = noJuntos = ""
        lblTicket.Text = filas.Count & " tickets · $" & FormatoPos.Moneda(total) & vbCrLf &
            If(noJuntos <> "", noJuntos, DescribirDestino(filas))
    End Sub

    '''<summary>
    ''' Factura juntos los tickets elegidos a un solo cliente; los de mostrador
    ''' u otro cliente pasan a su nombre. El lote se planea en el servidor y se
    ''' timbra de corrido, una factura por una.
    ''' </summary>
    Private Sub FacturarJuntos()
        ' Checks the rows again, picks the client (the only real one, or one from the dialog),
        ' asks the server to plan the lots, confirms, moves tickets to the client, stamps lot by
        ' lot, offers the emails and reloads.
        Dim filas = SeleccionadosJuntos()
        Dim noJuntos = MotivoNoJuntos(filas)
        If noJuntos <> "" Then
            MessageBox.Show(noJuntos, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim clientes = ClientesRealesDe(filas)
        Dim clienteId As Integer
        Dim clienteNombre As String
        If clientes.Count = 1 Then
            clienteId = clientes(0)
            clienteNombre = Convert.ToString(filas.First(Function(r) Not IsDBNull(r("cliente_id")))("cliente"))
        Else
            Using f As New BusquedaClienteForm(False)
                If f.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                clienteId = f.SelectedClienteId
                clienteNombre = f.SelectedNombre
            End Using
        End If

        '''se planea antes de pasar nada: lo que no se puede facturar junto se
        ''' dice ahora.
        Dim directo = filas.Where(Function(r) IsDBNull(r("cliente_id")) OrElse Convert.ToInt32(r("cliente_id")) <> clienteId).ToList()
        ' directo holds the tickets that must first move to the chosen client (counter sales or
        ' another client). The server plan comes before anything changes, so a planning error
        ' leaves every ticket as it was.
        Dim lotes As List(Of FacturacionElectronicaPos.LoteFacturaTicketsDTO)
        Try
            lotes = ClienteApi.PlanearTicketsJuntos(filas.Select(Function(r) Convert.ToInt64(r("id"))).ToList())
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End Try
        ' A lot marked NoCabe is a single cash ticket over the cap. It is listed apart and left
        ' for "in parts"; the rest are invoiced.
        Dim facturan = lotes.Where(Function(l) Not l.NoCabe).ToList()
        Dim noCaben = lotes.Where(Function(l) l.NoCabe).ToList()
        Dim lista As New System.Text.StringBuilder()
        For Each l In facturan
            lista.AppendLine("  " & l.FormaPago & " · $" & FormatoPos.Moneda(l.Total) &
                " · " & String.Join(", ", l.Folios) &
                If(l.Folios.Count > 1, "  (en una)", ""))
        Next
        If noCaben.Count > 0 Then
            lista.AppendLine().AppendLine("NO se facturan juntos (un solo ticket en efectivo pasa de $" &
                FormatoPos.Moneda(LimiteEfectivo()) & "; se eligen solos y se usa Facturar en partes):")
            For Each l In noCaben
                lista.AppendLine("  " & l.Folios(0) & " · $" & FormatoPos.Moneda(l.Total))
            Next
        End If
        ' If every lot is over the cap, the list is shown and nothing is moved or stamped.
        If facturan.Count = 0 Then
            MessageBox.Show("Ninguno se puede facturar junto:" & vbCrLf & lista.ToString(),
                Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim reporte = ""
        If directo.Count > 0 Then
            reporte = vbCrLf & "Pasan a nombre de " & clienteNombre & " (estaban en mostrador u otro cliente): " &
                String.Join(", ", directo.Select(Function(r) Convert.ToString(r("folio")) & " (" &
                Convert.ToString(r("cliente")) & ")")) & vbCrLf
        End If

        ' The confirmation defaults to No and states how many invoices will be stamped, the
        ' per-invoice cash cap (or that there is none) and the reassignments.
        If MessageBox.Show("¿Facturar a " & clienteNombre & "? Salen " & facturan.Count &
            If(facturan.Count = 1, " factura", " facturas") & ":" & vbCrLf & lista.ToString() &
            vbCrLf & reporte &
            "Cada una en una sola exhibición (PUE), con su forma de pago. " &
            If(LimiteEfectivo() > 0, "En efectivo, hasta $" & FormatoPos.Moneda(LimiteEfectivo()) & " por factura.", "Sin limite de efectivo por factura.") & vbCrLf &
            "Esto timbra ante el SAT y consume un timbre real por factura.",
            Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Exit Sub

        Cursor = Cursors.WaitCursor
        btnFacturar.Enabled = False
        ' The first selected row's id is kept so the reload after the batch reselects it.
        Dim idFila = Convert.ToInt64(filas(0)("id"))
        ' Only tickets in lots that will be stamped are moved to the client. A failed move stops
        ' everything before any stamping and reloads.
        For Each fila In directo
            If facturan.Any(Function(l) l.TicketIds.Contains(Convert.ToInt64(fila("id")))) Then
                Try
                    ClienteApi.CambiarClienteDocumento(Convert.ToInt64(fila("id")), clienteId, Sesion.UsuarioActualID)
                Catch ex As Exception
                    Cursor = Cursors.Default
                    MessageBox.Show("No se pudo pasar el ticket " & Convert.ToString(fila("folio")) &
                        " a " & clienteNombre & ": " & ex.Message & vbCrLf & "No se timbró nada.",
                        Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Cargar(ultimoDesde, ultimoHasta, ultimoFolio, False, idFila)
                    Exit Sub
                End Try
            End If
        Next

        ' Single-ticket lots are stamped on the ticket itself, so its id is kept. Joint lots
        ' create a document whose id comes back in DocumentoId. The first failure stops the loop;
        ' lots already stamped stay stamped.
        Dim enviar As New List(Of ValueTuple(Of Long, String))()
        Dim traba = ""
        For Each l In facturan
            Try
                Dim r = If(l.TicketIds.Count = 1,
                           ClienteApi.TimbrarDocumento(l.TicketIds(0), Sesion.UsuarioActualID, Nothing, Nothing, Nothing),
                           ClienteApi.FacturarTicketsJuntos(l.TicketIds, Sesion.UsuarioActualID))
                If r.Exitoso Then
                    enviar.Add(New ValueTuple(Of Long, String)(If(l.TicketIds.Count = 1, l.TicketIds(0), r.DocumentoId), r.Uuid))
                Else
                    traba = "No se pudo timbrar (" & String.Join(", ", l.Folios) & "): " & r.MensajeError
                    Exit For
                End If
            Catch ex As Exception
                traba = "No se pudo timbrar (" & String.Join(", ", l.Folios) & "): " & ex.Message
                Exit For
            End Try
        Next
        Cursor = Cursors.Default
        ' Reports how many lots were stamped before the stop, for example "Se timbraron 2 de 3".
        If traba <> "" Then
            MessageBox.Show(traba & vbCrLf & vbCrLf & "Se timbraron " & enviar.Count &
                " de " & facturan.Count & ". Los demás siguen sin factura: se puede volver a intentar.",
                Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        ' The email offer comes after the batch, once per invoice that was stamped, and also when
        ' the batch stopped partway.
        For Each e In enviar
            EnviarCfdiCorreoForm.OfrecerTrasTimbrar(Me, e.Item1, e.Item2, Nothing, False)
        Next
        Cargar(ultimoDesde, ultimoHasta, ultimoFolio, False, idFila)
    End Sub

    '''<summary>El botón "Facturar en partes": el ticket sale en varias facturas
    ''' de efectivo, cada una hasta el tope del servicio. Es la salida para el
    ''' ticket que pasó del tope o que ya tiene una parte facturada; si es de
    ''' mostrador, primero se elige a quién.</summary>
    Private Sub FacturarEnPartes()
        ' Counter-sale tickets first get a client from the dialog; cancelling it exits with
        ' nothing changed.
        Dim row = FilaActual() : If row Is Nothing Then Exit Sub
        Dim ticketId = Convert.ToInt64(row("id")) : Dim folio = Convert.ToString(row("folio")) : Dim cliente = Convert.ToString(row("cliente")) : Dim clienteId = 0
        If Convert.ToBoolean(row("es_mostrador")) Then
            Using f As New BusquedaClienteForm(False) : If f.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                clienteId = f.SelectedClienteId : cliente = f.SelectedNombre
            End Using
        End If
        Dim propuesta As FacturacionElectronicaPos.PropuestaPartesTicketDTO
        Try
            ' The client change and the proposal share one Try. If the proposal fails, the change
            ' already sent stays, and the reload shows it.
            If clienteId > 0 Then ClienteApi.CambiarClienteDocumento(ticketId, clienteId, Sesion.UsuarioActualID)
            propuesta = ClienteApi.ProponerPartesTicket(ticketId)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Cargar(ultimoDesde, ultimoHasta, ultimoFolio, False, ticketId)
            Exit Sub
        End Try
        ' An empty proposal means nothing is left to invoice, so it is reported and the list
        ' reloaded.
        If propuesta.Facturas.Count = 0 Then
            MessageBox.Show("El ticket " & folio & " ya está facturado completo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Cargar(ultimoDesde, ultimoHasta, ultimoFolio, False, ticketId)
            Exit Sub
        End If
        Dim lista As New System.Text.StringBuilder()
        For Each fac In propuesta.Facturas
            lista.AppendLine("  Factura " & fac.Numero & " · $" & FormatoPos.Moneda(fac.Total) & " · " & fac.Renglones.Count & If(fac.Renglones.Count = 1, " renglón", " renglones"))
            For Each r In fac.Renglones
                lista.AppendLine("      " & FormatoPos.CantidadPrecisa(r.Cantidad) & " " & r.Descripcion & " · $" & FormatoPos.Moneda(r.Total))
            Next
        Next
        ' The confirmation lists each proposed invoice with its lines and the cap per invoice; No
        ' reloads without stamping.
        If MessageBox.Show("¿Facturar el ticket " & folio & " a " & cliente & " en " &
            propuesta.Facturas.Count & If(propuesta.Facturas.Count = 1, " factura", " facturas") &
            " de efectivo (hasta $" & FormatoPos.Moneda(propuesta.Tope) & " cada una)?" & vbCrLf & vbCrLf &
            lista.ToString() & vbCrLf &
            "Esto timbra ante el SAT y consume un timbre real por factura.",
            Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Cargar(ultimoDesde, ultimoHasta, ultimoFolio, False, ticketId) : Exit Sub
        End If
        Cursor = Cursors.WaitCursor : btnPartes.Enabled = False
        ' resultado stays Nothing when the call throws, so the count of stamped invoices reads 0.
        Dim resultado As FacturacionElectronicaPos.ResultadoFacturaEnPartesDTO = Nothing
        Dim mensaje = ""
        Try
            resultado = ClienteApi.FacturarTicketEnPartes(ticketId, Sesion.UsuarioActualID)
            mensaje = resultado.MensajeError
        Catch ex As Exception
            mensaje = ex.Message
        End Try
        Cursor = Cursors.Default
        ' Any error text reports a partial result. The invoices already stamped are kept, and the
        ' rest can be invoiced in parts again.
        If mensaje <> "" Then
            MessageBox.Show("No se pudo timbrar todo: " & mensaje & vbCrLf & vbCrLf & "Se timbraron " &
                If(resultado Is Nothing, 0, resultado.Facturas.Count) & " de " & propuesta.Facturas.Count &
                ". Lo que falta se puede volver a facturar en partes.", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        ' Offers the email for each invoice that was stamped, even after a partial failure.
        If resultado IsNot Nothing Then
            For Each r In resultado.Facturas
                EnviarCfdiCorreoForm.OfrecerTrasTimbrar(Me, r.DocumentoId, r.Uuid, Nothing, False)
            Next
        End If
        Cargar(ultimoDesde, ultimoHasta, ultimoFolio, False, ticketId)
    End Sub

    '''<summary>El botón de acción principal según el estado (en selección
    ''' múltiple, el de facturar el grupo de todos los seleccionados).</summary>
    Private Sub AccionPrincipal()
        ' With several rows selected, the main button invoices them together. Otherwise it acts on
        ' the current row: a stamped one opens reprint/send, and any other goes to Facturar, with
        ' the client chooser when it was a counter sale.
        If SeleccionadosJuntos().Count > 1 Then
            FacturarJuntos()
            Exit Sub
        End If
        Dim row = FilaActual()
        If row Is Nothing Then Exit Sub
        If Convert.ToString(row("estado_fiscal")) = "TIMBRADO" Then
            EnviarCfdiCorreoForm.OfrecerTrasTimbrar(Me, Convert.ToInt64(row("id")),
                Convert.ToString(row("cfdi_uuid")), Nothing, True)
        Else
            Facturar(Convert.ToBoolean(row("es_mostrador")))
        End If
    End Sub

    ''' <summary>
    ''' Optionally picks another client, saves the client and the chosen CFDI use, asks for the
    ''' stamping summary, stamps, offers the email, and reloads around this ticket.
    ''' </summary>
    Private Sub Facturar(ByVal cambiarCliente As Boolean)
        Dim row = FilaActual()
        If row Is Nothing Then Exit Sub
        Dim id = Convert.ToInt64(row("id"))
        Dim folio = Convert.ToString(row("folio"))
        Dim total = Convert.ToDecimal(row("total"))
        Dim clienteId = 0
        Dim clienteNombre = Convert.ToString(row("cliente"))
        If cambiarCliente Then
            Using f As New BusquedaClienteForm(False)
                If f.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                clienteId = f.SelectedClienteId
                clienteNombre = f.SelectedNombre
            End Using
        End If
        '''primero se guardan el cliente y el uso del CFDI; si falla, no se
        ''' timbra nada.
        Dim usoCfdi = If(cambiarCliente, "", usoElegido)
        ' A hand-picked CFDI use is applied only when the client stays the same; with a new client
        ' usoCfdi is "" and nothing is changed.
        Dim formaPago = ""
        Dim metodoPago = ""
        Try
            If cambiarCliente Then ClienteApi.CambiarClienteDocumento(id, clienteId, Sesion.UsuarioActualID)
            If usoCfdi <> "" Then ClienteApi.CambiarUsoCfdi(id, usoCfdi, Sesion.UsuarioActualID)
        Catch ex As Exception
            MessageBox.Show(ex.Message & vbCrLf & "No se timbró nada.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End Try

        ' formaPago and metodoPago are passed to the summary form and then on to TimbrarDocumento.
        ' If it returns False nothing is stamped, but a client change already saved stays, and the
        ' message says so.
        If Not ResumenTimbradoForm.Pedir(Me, id, formaPago, metodoPago) Then
            If cambiarCliente Then
                MessageBox.Show("No se timbró. El ticket " & folio & " quedó a nombre de " & clienteNombre & ".",
                    Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            Exit Sub
        End If

        ' Both invoicing buttons are disabled during the call so that a second tap cannot stamp
        ' twice.
        Cursor = Cursors.WaitCursor
        btnFacturar.Enabled = False
        btnOtroCliente.Enabled = False
        Try
            Dim resultado = ClienteApi.TimbrarDocumento(id, Sesion.UsuarioActualID, Nothing, formaPago, metodoPago)
            Cursor = Cursors.Default
            If resultado.Exitoso Then
                EnviarCfdiCorreoForm.OfrecerTrasTimbrar(Me, id, resultado.Uuid, Nothing, False)
            Else
                MessageBox.Show("No se pudo timbrar: " & resultado.MensajeError &
                    If(cambiarCliente, vbCrLf & vbCrLf & "El ticket ya quedó a nombre de " & clienteNombre & ".", ""),
                    Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            Cursor = Cursors.Default
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' The cursor is reset on every path, including after the message boxes.
        Cursor = Cursors.Default
        verFacturadas = False
        Dim porFolio As Long
        ' After stamping, the invoice view is turned off. A valid folio in the box reloads that
        ' folio, and otherwise the last seven days, with this ticket reselected in both cases.
        If Long.TryParse(txtFolio.Text.Trim(), porFolio) AndAlso porFolio > 0 Then
            Cargar(Date.Today, Date.Today, porFolio, False, id)
        Else
            Cargar(Date.Today.AddDays(-7), Date.Today, 0, False, id)
        End If
    End Sub
End Class
