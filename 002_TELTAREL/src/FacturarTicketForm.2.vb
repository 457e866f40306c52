''' <summary>
''' Ticket search and invoicing screen. Cashier mode shows the to-invoice list and the keypad.
''' Supervisor mode adds register, customer, amount and period filters, plus photos, reprint and
''' cancellation, each shown according to the session permissions.
''' </summary>
Public Class FacturarTicketForm
    Inherits Form

    Private ReadOnly txtFolio As New TextBox()
    Private ReadOnly gridTickets As New DataGridView()
    Private ReadOnly lblTicket As New Label()
    Private ReadOnly btnFacturar As New Button() With {
        .Enabled = False
    }
    Private ReadOnly btnOtroCliente As New Button() With {
        .Text = "Facturar a otro cliente",
        .Enabled = False,
        .Visible = False
    }
    ''' <summary>
    ''' The top action buttons, kept so AjustarEstilo can restyle them together.
    ''' </summary>
    Private ReadOnly botones As New List(Of Button)()
    ''' <summary>
    ''' Box the numeric keypad writes into: whichever of folio or amount last got focus.
    ''' </summary>
    Private destinoNumerico As TextBox
    ' False = tickets por facturar; True = facturas timbradas de los
    ' últimos 30 días.
    Private verFacturadas As Boolean
    ' En modo supervisor se muestran los filtros de caja, cliente, monto
    ' y período, y los botones de fotos, reimpresión y cancelación.
    Private ReadOnly modoSupervisor As Boolean
    Private ReadOnly btnReimprimir As New Button() With {
        .Text = "Reimprimir ticket",
        .Enabled = False
    }
    Private ReadOnly btnFotos As New Button() With {
        .Text = "Fotos",
        .Enabled = False
    }
    ' Cancela el ticket o su factura, según el estado y los permisos
    ' (posVentaCancelar, fisCancelarCfdi).
    Private ReadOnly btnCancelarTicket As New Button() With {
        .Text = "Cancelar ticket",
        .Enabled = False
    }
    ' Filtro por caja: en modo supervisor se ven los tickets de la
    ' sucursal entera; aquí se filtran. En modo cajero no se muestra.
    Private ReadOnly cboCaja As New ComboBox() With {
        .DropDownStyle = ComboBoxStyle.DropDownList
    }
    ' Filtro por cliente, solo en modo supervisor.
    Private ReadOnly btnCliente As New Button() With {
        .Text = "Cliente: todos",
        .TextAlign = ContentAlignment.MiddleLeft
    }
    Private ReadOnly btnQuitarCliente As New Button() With {
        .Text = "✕",
        .Visible = False
    }
    ' Filtro por monto: para encontrar el ticket por el total que sabe
    ' el cliente. El teclado numérico escribe aquí cuando esta caja de
    ' texto tiene el foco.
    Private ReadOnly txtMonto As New TextBox()
    ' Rango de fechas para buscar tickets de otros días, solo en modo
    ' supervisor.
    Private ReadOnly dtpDesde As New DateTimePicker() With {
        .Format = DateTimePickerFormat.Short
    }
    Private ReadOnly dtpHasta As New DateTimePicker() With {
        .Format = DateTimePickerFormat.Short
    }
    ' Recarga al cambiar filtros de texto con un retraso corto: que no
    ' vaya a cada tecla, pero que se sienta en tiempo real; Enter la
    ' dispara sin esperar. Cambiar de caja es una elección cerrada y
    ' recarga de una vez.
    Private ReadOnly retardoFiltro As New Timer() With {
        .Interval = 600
    }
    ''' <summary>
    ''' 0 means no customer filter.
    ''' </summary>
    Private filtroClienteId As Integer
    Private cargandoFiltros As Boolean
    Private ultimoDesde As Date = Date.Today
    Private ultimoHasta As Date = Date.Today
    ''' <summary>
    ''' 0 means the last search was by date range, not by folio.
    ''' </summary>
    Private ultimoFolio As Long

    Public Sub New(Optional supervisor As Boolean = False)
        modoSupervisor = supervisor
        Text = "Facturar un ticket"
        StartPosition = FormStartPosition.CenterParent
        Dim area = Screen.PrimaryScreen.WorkingArea
        ' Width is capped at 1110 and height at 640, leaving 20 px and 170 px of the working area
        ' free on small screens. Every position below derives from this size.
        ClientSize = New Size(Math.Min(1110, area.Width - 20),
                              Math.Min(640, area.Height - 170))
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Construir()
        ConteoGrid.FijarTope(gridTickets, 300)
        ConteoGrid.FijarSustantivo(gridTickets, "tickets")
        TemaVisual.AplicarTema(Me)
        AjustarEstilo()

        ' Busca los tickets del día en cuanto abre: el cajero no pide
        ' lo obvio. El folio sigue libre para los anteriores.
        AddHandler Shown, Sub() BuscarDias(0, avisarSiVacio:=False)
    End Sub

    ' Arma la pantalla: folio, botones de búsqueda, filtros (solo
    ' supervisor), la lista de tickets, el teclado numérico y las
    ' acciones.
    Private Sub Construir()
        Dim etiqueta As New Font("Segoe UI", 12)
        Dim grande As New Font("Segoe UI", 16, FontStyle.Bold)

        ' Folio del ticket en papel, en mano para buscarlo primero que
        ' todo.
        Controls.Add(New Label() With {.Text = "Folio", .Left = 20,
                                       .Top = 25, .Width = 60, .Font = etiqueta})
        txtFolio.SetBounds(85, 15, 140, 44)
        txtFolio.Font = grande
        Controls.Add(txtFolio)
        AddHandler txtFolio.KeyDown,
            Sub(s As Object, e As KeyEventArgs)
                If e.KeyCode = Keys.Enter Then
                    ' Suppressing the key avoids the beep a single-line TextBox gives on Enter.
                    e.SuppressKeyPress = True
                    BuscarPorFolio()
                End If
            End Sub
        AddHandler txtFolio.Enter, Sub() destinoNumerico = txtFolio
        destinoNumerico = txtFolio

        ' Acciones rápidas: buscar por folio, los de hoy, la semana, o
        ' las facturas de los últimos 30 días.
        '
        ' Los botones se reajustan al ancho de la columna: con el tope
        ' de 1110 caben tal como van; en pantallas más angostas la
        ' columna se encoge y los botones se reparten con ella.
        Dim anchoColumna = ClientSize.Width - 270
        ' Scale factor for the top buttons, capped at 1. Their widths plus gaps come to about 600
        ' px, starting at x = 235. At the 1110 px cap, anchoColumna is 840 and fComp = (840 − 255)
        ' / 600 = 0.975. A 1000 px working area gives ClientSize 980, anchoColumna 710 and fComp ≈
        ' 0.76, so "Buscar folio" shrinks from 125 to 95 px.
        Dim fComp = Math.Min(1.0, (anchoColumna - 20 - 235) / 600.0)
        Dim bx As Integer = 235
        Dim acciones = {
            Tuple.Create(Of String, Integer, Action)("Buscar folio", 125, Sub() BuscarPorFolio()),
            Tuple.Create(Of String, Integer, Action)("Tickets de hoy", 140, Sub() BuscarDias(0, True)),
            Tuple.Create(Of String, Integer, Action)("Últimos 7 días", 140, Sub() BuscarDias(7, True)),
            Tuple.Create(Of String, Integer, Action)("Facturas · 30 días", 165, Sub() BuscarFacturadas())
        }
        For Each acc In acciones
            Dim anchoBoton = CInt(acc.Item2 * fComp)
            AgregarBoton(acc.Item1, bx, 15, anchoBoton, 44, acc.Item3)
            bx += anchoBoton + CInt(8.0 * fComp)
        Next
        Dim altoBtnComp As Integer = 60
        ' Top of the bottom button row. At 640 px high it is 572, and the grid ends 44 px above
        ' it.
        Dim abajoComp = ClientSize.Height - altoBtnComp - 8
        Dim topGridSup As Integer = 92
        If modoSupervisor Then
            ' Filtros de caja, cliente y monto en una fila; el período
            ' en la fila de abajo.
            Dim anchoColSup = anchoColumna - 40
            Dim wRango As Integer = 130
            Dim wCliente As Integer = 150
            Dim qW As Integer = 44
            ' Width given to the customer button: what remains of the column after the register
            ' area (wCliente), the amount box (wRango), the clear button, the gaps and the 70 px
            ' "Monto ≈" label. With anchoColumna 840: 800 − 150 − 130 − 44 − 24 − 70 = 382.
            Dim wMonto = anchoColSup - wCliente - wRango - qW - 24 - 70

            Controls.Add(New Label() With {.Text = "Caja", .Left = 20,
                                           .Top = 74, .Width = 40,
                                           .Font = etiqueta})
            cboCaja.SetBounds(62, 68, wCliente - 42, 38)
            cboCaja.Font = etiqueta
            Controls.Add(cboCaja)
            btnCliente.SetBounds(20 + wCliente + 8, 66, wMonto, 42)
            btnQuitarCliente.SetBounds(btnCliente.Right + 4, 66, qW, 42)
            Controls.Add(btnCliente)
            Controls.Add(btnQuitarCliente)
            Controls.Add(New Label() With {.Text = "Monto ≈", .Left = btnQuitarCliente.Right + 8,
                                           .Top = 74, .Width = 70,
                                           .Font = etiqueta})
            txtMonto.SetBounds(btnQuitarCliente.Right + 8 + 70, 66,
                               wRango, 42)
            txtMonto.Font = grande
            Controls.Add(txtMonto)

            Controls.Add(New Label() With {.Text = "Del", .Left = 20,
                                           .Top = 122, .Width = 40,
                                           .Font = etiqueta})
            dtpDesde.SetBounds(62, 116, 150, 38)
            dtpDesde.Font = etiqueta
            dtpDesde.Value = Date.Today
            Controls.Add(dtpDesde)
            Controls.Add(New Label() With {.Text = "al", .Left = 220,
                                           .Top = 122, .Width = 30,
                                           .Font = etiqueta})
            dtpHasta.SetBounds(252, 116, 150, 38)
            dtpHasta.Font = etiqueta
            dtpHasta.Value = Date.Today
            Controls.Add(dtpHasta)
            ' El rango: un botón más, con el estilo de los de arriba.
            AgregarBoton("Buscar periodo", 410, 114, 160, 42, AddressOf BuscarPeriodo)

            ' Los filtros no toman el foco con el tabulador y recargan
            ' la lista al cambiarlos.
            topGridSup = 164
            For Each fc In {cboCaja, btnCliente, btnQuitarCliente,
                            dtpDesde, dtpHasta}
                fc.TabStop = False
            Next
            AddHandler cboCaja.SelectedIndexChanged,
                Sub() If Not cargandoFiltros Then AplicarFiltros()
            AddHandler btnCliente.Click, Sub() ElegirClienteFiltro()
            AddHandler btnQuitarCliente.Click, Sub() QuitarClienteFiltro()
            ' Entrar al monto le da el teclado numérico.
            AddHandler txtMonto.Enter, Sub() destinoNumerico = txtMonto
            AddHandler txtMonto.TextChanged,
                Sub()
                    ' Restarting the timer on each change makes the reload wait until 600 ms pass
                    ' without typing.
                    retardoFiltro.Stop()
                    retardoFiltro.Start()
                End Sub
            AddHandler txtMonto.KeyDown,
                Sub(s As Object, e As KeyEventArgs)
                    If e.KeyCode = Keys.Enter Then
                        e.SuppressKeyPress = True
                        AplicarFiltros()
                    End If
                End Sub
            AddHandler retardoFiltro.Tick,
                Sub()
                    ' Stopped first so one pause triggers one reload, not one every 600 ms.
                    retardoFiltro.Stop()
                    AplicarFiltros()
                End Sub
            CargarCajas()
        Else
            Controls.Add(New Label() With {
                .Text = "Toca el ticket que se va a facturar, " &
                        "o la factura que se va a reimprimir o enviar",
                .Left = 20, .Top = 66, .Width = Math.Min(760, anchoColumna - 40),
                .Font = etiqueta})
        End If

        gridTickets.SetBounds(20, topGridSup, anchoColumna - 40,
                              abajoComp - topGridSup - 44)
        gridTickets.ReadOnly = True
        gridTickets.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridTickets.MultiSelect = False
        gridTickets.AllowUserToAddRows = False
        gridTickets.RowHeadersVisible = False
        gridTickets.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(gridTickets)
        AddHandler gridTickets.SelectionChanged,
            Sub() ActualizarAcciones()
        ' Un clic a la fila (ya seleccionada o no) actualiza las
        ' acciones disponibles.
        AddHandler gridTickets.CellClick,
            Sub(s As Object, ev As DataGridViewCellEventArgs)
                If ev.RowIndex >= 0 Then ActualizarAcciones()
            End Sub

        ' Las acciones de fotos, reimpresión y cancelación solo las
        ' tiene el supervisor.
        Dim anchoInfo As Integer = anchoColumna - 40
        If modoSupervisor Then
            Dim hayFotos = VideoPos.ModuloDisponible() AndAlso
                           Sesion.TienePermiso("posVerVideoTicket")
            ' Room left for the ticket label beside the bottom buttons: 360 for reprint and
            ' cancel, plus 110 when photos show. With anchoColumna 840 and photos: 800 − 360 − 110
            ' = 330.
            anchoInfo = anchoColumna - 40 - 360 - If(hayFotos, 110, 0)
            ' Las fotos, a un lado, solo si el módulo de video está.
            btnFotos.SetBounds(anchoColumna - 20 - 350 - 110, abajoComp,
                               100, altoBtnComp - 4)
            ' Photos shows only with the video module and the posVerVideoTicket permission;
            ' anchoInfo above already leaves room for it.
            btnFotos.Visible = hayFotos
            Controls.Add(btnFotos)
            AddHandler btnFotos.Click, Sub() VerFotos()
            ' Reimprimir y cancelar van abajo a la derecha; la
            ' cancelación en la orilla.
            btnReimprimir.SetBounds(anchoColumna - 20 - 350, abajoComp,
                                    150, altoBtnComp - 4)
            btnCancelarTicket.SetBounds(anchoColumna - 20 - 195, abajoComp,
                                        195, altoBtnComp - 4)
            btnReimprimir.Visible = Sesion.TienePermiso("posConsultaVentas") OrElse
                                    Sesion.TienePermiso("posGestorDocumentos")
            btnCancelarTicket.Visible = Sesion.TienePermiso("posVentaCancelar") OrElse
                                        Sesion.TienePermiso("fisCancelarCfdi")
            Controls.Add(btnReimprimir)
            Controls.Add(btnCancelarTicket)
            AddHandler btnReimprimir.Click, Sub() ReimprimirTicket()
            AddHandler btnCancelarTicket.Click, Sub() CancelarTicket()
        End If
        lblTicket.SetBounds(20, abajoComp, anchoInfo, altoBtnComp)
        lblTicket.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        Controls.Add(lblTicket)

        ' Teclado numérico: escribe en el folio o en el monto, el que
        ' haya tenido el foco al último.
        Dim teclado As New TecladoTactil(ModoTeclado.Numeros) With {
            .Left = anchoColumna, .Top = 15
        }
        ' Falls back to the folio box if no target has been set.
        teclado.ObtenerDestino = Function() If(destinoNumerico, txtFolio)
        Controls.Add(teclado)

        Dim top = teclado.Bottom + 12
        btnFacturar.SetBounds(anchoColumna, top, 250, 64)
        btnOtroCliente.SetBounds(anchoColumna, top + 72, 250, 56)
        Controls.Add(btnFacturar)
        Controls.Add(btnOtroCliente)
        AddHandler btnFacturar.Click,
            Sub() AccionPrincipal()
        AddHandler btnOtroCliente.Click, Sub() Facturar(cambiarCliente:=True)
    End Sub

    Private Sub AgregarBoton(texto As String, left As Integer, top As Integer,
                             ancho As Integer, alto As Integer, accion As Action)
        Dim b As New Button() With {.Text = texto, .Left = left, .Top = top,
                                    .Width = ancho, .Height = alto,
                                    .TabStop = False}
        AddHandler b.Click, Sub() accion.Invoke()
        Controls.Add(b)
        botones.Add(b)
    End Sub

    Private Sub AjustarEstilo()
        For Each f As Button In botones
            f.Font = New Font("Segoe UI", 11, FontStyle.Bold)
        Next
        For Each fila As Button In {btnReimprimir, btnCancelarTicket, btnFotos}
            fila.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        Next
        ' La X para quitar el cliente, junto al botón del cliente.
        btnCliente.Font = New Font("Segoe UI", 11, FontStyle.Bold)
        btnQuitarCliente.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        btnCancelarTicket.BackColor = Color.FromArgb(192, 57, 43)
        btnCancelarTicket.ForeColor = Color.White
        btnCancelarTicket.FlatStyle = FlatStyle.Flat
        For Each btn As Button In {btnFacturar, btnOtroCliente}
            btn.Font = New Font("Segoe UI", 12, FontStyle.Bold)
            btn.BackColor = Color.FromArgb(230, 126, 34)
            btn.ForeColor = Color.White
            btn.FlatStyle = FlatStyle.Flat
        Next
        gridTickets.RowTemplate.Height = 40
        gridTickets.DefaultCellStyle.Font = New Font("Segoe UI", 12)
        gridTickets.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 11, FontStyle.Bold)
        gridTickets.ColumnHeadersHeightSizeMode =
            DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        gridTickets.ColumnHeadersHeight = 36
    End Sub

    ' Llena la lista de cajas de la sucursal (solo supervisor).
    Private Sub CargarCajas()
        ' Setting SelectedIndex below fires SelectedIndexChanged; this flag makes that handler
        ' skip the reload.
        cargandoFiltros = True
        cboCaja.Items.Clear()
        cboCaja.Items.Add("Todas")
        Try
            For Each c In ClienteApi.ObtenerCajasSucursal(Sesion.SucursalPrincipalID)
                cboCaja.Items.Add(c.Codigo)
            Next
        Catch
        End Try
        cboCaja.SelectedIndex = 0
        cargandoFiltros = False
    End Sub

    ' La caja elegida en el filtro (vacío si no hay, o si se quiere
    ' ver todas).
    Private Function CajaFiltrada() As String
        ' Index 0 is "Todas", so it and no selection both mean no register filter. Cashier mode
        ' never filters by register.
        If Not modoSupervisor OrElse cboCaja.SelectedIndex <= 0 Then Return ""
        Return Convert.ToString(cboCaja.SelectedItem)
    End Function

    ' El monto capturado en el filtro (0 si no hay).
    Private Function MontoFiltrado() As Decimal
        Dim monto As Decimal
        ' Parsed with the invariant culture: "1,234.50" reads as 1234.50, and the decimal
        ' separator must be a period. Zero, negative or unreadable text means no amount filter.
        If modoSupervisor AndAlso
           Decimal.TryParse(txtMonto.Text.Trim(), Globalization.NumberStyles.Number,
                            Globalization.CultureInfo.InvariantCulture, monto) AndAlso
           monto > 0 Then Return monto
        Return 0
    End Function

    ' Repite la última búsqueda con los filtros actuales.
    Private Sub AplicarFiltros()
        ' Reuses the last date range, folio and view (verFacturadas) with the current register,
        ' customer and amount filters.
        Cargar(ultimoDesde, ultimoHasta, ultimoFolio, avisarSiVacio:=False)
    End Sub

    Private Sub ElegirClienteFiltro()
        Using buscar As New BusquedaClienteForm(False)
            ' A cancelled search or a non-positive id keeps the current filter and skips the
            ' reload.
            If buscar.ShowDialog(Me) <> DialogResult.OK OrElse buscar.SelectedClienteId <= 0 Then Return
            filtroClienteId = buscar.SelectedClienteId
            btnCliente.Text = "Cliente: " & buscar.SelectedNombre
            btnQuitarCliente.Visible = True
        End Using
        AplicarFiltros()
    End Sub

    Private Sub QuitarClienteFiltro()
        filtroClienteId = 0
        btnCliente.Text = "Cliente: todos"
        btnQuitarCliente.Visible = False
        AplicarFiltros()
    End Sub

    ' Los tickets por facturar de los últimos N días (0 = hoy).
    Private Sub BuscarDias(dias As Integer, Optional avisarSiVacio As Boolean = True)
        verFacturadas = False
        ' dias = 7 covers eight calendar dates, today included; 0 is today only.
        Cargar(Date.Today.AddDays(-dias), Date.Today, 0, avisarSiVacio)
    End Sub

    Private Sub BuscarPeriodo()
        verFacturadas = False
        Dim desde = dtpDesde.Value.Date
        Dim hasta = dtpHasta.Value.Date
        ' A reversed range is swapped instead of rejected.
        If desde > hasta Then
            Dim t = desde
            desde = hasta
            hasta = t
        End If
        Cargar(desde, hasta, 0, True)
    End Sub

    ' Las facturas timbradas de los últimos 30 días, para
    ' reimprimirlas, enviarlas o cancelarlas.
    Private Sub BuscarFacturadas()
        verFacturadas = True
        Cargar(Date.Today.AddDays(-30), Date.Today, 0, True)
    End Sub

    ' El folio que trae el cajero en el ticket (o lo lee con el
    ' lector) — busca el ticket por su folio.
    Private Sub BuscarPorFolio()
        Dim folio As Long
        If Not Long.TryParse(txtFolio.Text.Trim(), folio) OrElse folio <= 0 Then
            MessageBox.Show("Captura un folio válido.", Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' verFacturadas is left as it is, so the folio is looked up in whichever view is showing,
        ' with today as the range.
        Cargar(Date.Today, Date.Today, folio, True)
    End Sub

    Private Sub Cargar(desde As Date, hasta As Date, folio As Long,
                       avisarSiVacio As Boolean,
                       Optional seleccionarId As Long = 0)
        Dim dt As DataTable
        Try
            ' Saved before the query runs, so AplicarFiltros and the reloads after an action
            ' repeat this search even if this call fails.
            ultimoDesde = desde
            ultimoHasta = hasta
            ultimoFolio = folio
            ' Lo que se buscó queda en el filtro de fechas.
            If modoSupervisor AndAlso folio = 0 Then
                dtpDesde.Value = desde.Date
                dtpHasta.Value = hasta.Date
            End If
            dt = ClienteApi.BuscarTicketsParaFacturar(
                Sesion.SucursalPrincipalID, desde, hasta, folio, verFacturadas,
                CajaFiltrada(), filtroClienteId, MontoFiltrado())
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        gridTickets.DataSource = dt
        ' Columnas visibles: el tipo de documento solo en la vista de
        ' facturadas y la caja solo para el supervisor.
        For Each c As DataGridViewColumn In gridTickets.Columns
            c.Visible = {"folio", "fecha", "cliente", "total",
                         "estado_fiscal"}.Contains(c.Name) OrElse
                        (verFacturadas AndAlso c.Name = "tipo_documento") OrElse
                        (modoSupervisor AndAlso c.Name = "caja")
        Next
        Titular("folio", "Folio", 90)
        Titular("fecha", "Fecha", 160)
        Titular("caja", "Caja", 90)
        Titular("tipo_documento", "Documento", 150)
        Titular("cliente", "Cliente", 200)
        ' Fill lets the customer column take the width left over by the fixed ones.
        gridTickets.Columns("cliente").AutoSizeMode =
            DataGridViewAutoSizeColumnMode.Fill
        Titular("total", "Total", 110)
        Titular("estado_fiscal", "Estado", 125)
        ' Los que no lograron timbrar se resaltan.
        For Each fila As DataGridViewRow In gridTickets.Rows
            ' States are compared as exact strings from the query. Any other spelling gets no
            ' highlight here and falls to Case Else in ActualizarAcciones.
            If Convert.ToString(fila.Cells("estado_fiscal").Value) = "NO SE TIMBRO" Then
                fila.DefaultCellStyle.ForeColor = Color.Firebrick
            End If
        Next
        ' Sin ticket por seleccionar, queda seleccionado el primero.
        If seleccionarId = 0 AndAlso gridTickets.Rows.Count > 0 Then
            ' CurrentCell must be a visible cell, and folio is always among the visible columns.
            ' Setting it also fires SelectionChanged.
            gridTickets.CurrentCell = gridTickets.Rows(0).Cells("folio")
        End If
        ' Al regresar de facturar o cancelar, la selección vuelve al
        ' ticket recién tocado.
        If seleccionarId > 0 Then
            For Each fila As DataGridViewRow In gridTickets.Rows
                ' If the ticket no longer appears under the current filters, this loop doesn't
                ' move the selection.
                If Convert.ToInt64(fila.Cells("id").Value) = seleccionarId Then
                    gridTickets.CurrentCell = fila.Cells("folio")
                    Exit For
                End If
            Next
        End If
        If dt.Rows.Count = 0 AndAlso avisarSiVacio Then
            ' Sin el permiso fisFacturarCapturados, la caja solo factura
            ' los tickets de su turno abierto.
            Dim cualquieraTurno = Not Sesion.TienePermiso("fisFacturarCapturados")
            MessageBox.Show(If(verFacturadas,
                               "No hay facturas timbradas en los últimos 30 días" &
                                If(folio > 0, " con ese folio.", "."),
                               If(cualquieraTurno,
                                  "Esta caja solo factura los tickets de venta de " &
                                  "su turno abierto, y este turno todavía no tiene " &
                                  "ninguno" & If(folio > 0, " con ese folio.", "."),
                                  "No hay tickets de ese día o folio que se puedan" &
                                  " facturar.")),
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        ' Called explicitly so an empty result also clears the buttons and the label, without
        ' relying on SelectionChanged.
        ActualizarAcciones()
    End Sub

    Private Sub Titular(columna As String, titulo As String, ancho As Integer)
        If gridTickets.Columns.Contains(columna) Then
            gridTickets.Columns(columna).HeaderText = titulo
            gridTickets.Columns(columna).Width = ancho
        End If
    End Sub

    ' La fila de datos del renglón seleccionado en el grid.
    Private Function FilaActual() As DataRow
        ' Returns Nothing when there is no current row or it isn't bound to a DataRowView. Every
        ' action checks for that before reading columns.
        If gridTickets.CurrentRow Is Nothing OrElse
           Not TypeOf gridTickets.CurrentRow.DataBoundItem Is DataRowView Then Return Nothing
        Return DirectCast(gridTickets.CurrentRow.DataBoundItem, DataRowView).Row
    End Function

    ' Habilita los botones según el ticket seleccionado: facturarlo
    ' (a su cliente o a otro), reimprimir o enviar su factura, volver
    ' a timbrar, o el aviso de por qué no se puede.
    Private Sub ActualizarAcciones()
        ' Everything is switched off first; each state below turns on only what applies.
        btnFacturar.Enabled = False
        btnOtroCliente.Enabled = False
        btnOtroCliente.Visible = False
        btnReimprimir.Enabled = False
        btnFotos.Enabled = False
        btnCancelarTicket.Enabled = False
        Dim fila = FilaActual()
        If fila Is Nothing Then
            btnFacturar.Text = "Facturar"
            lblTicket.Text = ""
            Return
        End If
        ' Reimprimir y fotos solo en la vista de tickets por facturar.
        Dim estado = Convert.ToString(fila("estado_fiscal"))
        ' Reprint, photos and cancellation apply only in the to-invoice view; in the
        ' stamped-invoices view they stay off.
        Dim ahora = Not verFacturadas
        btnReimprimir.Enabled = ahora
        btnFotos.Enabled = ahora
        ' Con la factura timbrada y los dos permisos se cancelan juntos
        ' la factura y el ticket.
        Dim timbrado = estado = "TIMBRADO"
        ' This only changes the button text; which cancellation runs is decided in CancelarTicket.
        Dim de_ambos = timbrado AndAlso
                       Sesion.TienePermiso("fisCancelarCfdi") AndAlso
                       Sesion.TienePermiso("posVentaCancelar")
        btnCancelarTicket.Text = If(de_ambos, "Cancelar factura y ticket",
                                    If(timbrado, "Cancelar factura",
                                       "Cancelar ticket"))
        ' The permission checked follows the state: a stamped ticket needs fisCancelarCfdi, and
        ' anything else needs posVentaCancelar. The button is visible with either permission, so
        ' it can show yet stay disabled. CANCELADO and CANCELACION PENDIENTE never enable it.
        btnCancelarTicket.Enabled = ahora AndAlso
            estado <> "CANCELADO" AndAlso estado <> "CANCELACION PENDIENTE" AndAlso
            Sesion.TienePermiso(If(timbrado, "fisCancelarCfdi", "posVentaCancelar"))
        Dim mostrador As Boolean = Convert.ToBoolean(fila("es_mostrador"))
        Dim cliente As String = Convert.ToString(fila("cliente"))
        Dim saldo = Convert.ToDecimal(fila("saldo"))
        Dim info As String = "Ticket " & Convert.ToString(fila("folio")) &
                             " · $" & FormatoPos.Moneda(Convert.ToDecimal(fila("total"))) &
                             " · " & cliente & vbCrLf
        Select Case estado
            Case "POR FACTURAR"
                btnFacturar.Enabled = True
                If mostrador Then
                    btnFacturar.Text = "Elegir cliente y facturar"
                    lblTicket.Text = info & "Se vendió a mostrador: elige a quién se factura."
                Else
                    btnFacturar.Text = "Facturar a " & cliente
                    lblTicket.Text = info & If(saldo > 0,
                        "Está a crédito: se factura al cliente que lo debe.",
                        "Se factura a su cliente, o a otro si lo pide.")
                    ' The other-customer option appears only when no balance is owed; a credit
                    ' ticket is invoiced to the customer who owes it.
                    btnOtroCliente.Visible = (saldo = 0)
                    btnOtroCliente.Enabled = (saldo = 0)
                End If
            Case "TIMBRADO"
                btnFacturar.Enabled = True
                btnFacturar.Text = "Reimprimir o enviar la factura"
                lblTicket.Text = info & "Ya está facturado (UUID " &
                                 Convert.ToString(fila("cfdi_uuid")) & ")."
            Case "NO SE TIMBRO"
                btnFacturar.Enabled = True
                btnFacturar.Text = If(mostrador, "Elegir cliente y volver a timbrar",
                                      "Volver a timbrar")
                lblTicket.Text = info & "No se timbró: " &
                                 Convert.ToString(fila("motivo"))
            Case "FACTURA CANCELADA"
                lblTicket.Text = info & "Su factura ya se canceló ante el SAT: ya se puede cancelar el ticket."
            Case "CANCELACION PENDIENTE"
                lblTicket.Text = info & "La cancelación de su factura espera que el cliente la acepte en el SAT; el ticket se cancela cuando quede cancelada."
            Case "EN GLOBAL"
                ' Ya está incluido en la factura global: no se factura
                ' por separado.
                lblTicket.Text = info & "Ya está incluido en una factura global: ya no se factura por separado."
            ' Every state not listed, including CANCELADO and any unknown value, is shown as
            ' cancelled, with no main action enabled.
            Case Else
                lblTicket.Text = info & "Está cancelado."
        End Select
    End Sub

    ' Las fotos del ticket (si el módulo de video está).
    Private Sub VerFotos()
        Dim fila = FilaActual()
        If fila Is Nothing Then Return
        Using fotos As New FotosTicketForm(Convert.ToInt64(fila("id")), lblTicket.Text)
            fotos.ShowDialog(Me)
        End Using
    End Sub

    Private Sub ReimprimirTicket()
        Dim fila = FilaActual()
        If fila Is Nothing Then Return
        Dim id = Convert.ToInt64(fila("id"))
        ' A non-empty result is taken as a printing error and shown as a warning.
        Dim errorImpresion = TicketPos.IntentarAccion(
            Sub() TicketPos.ImprimirTicketsDeVenta(id, Nothing, Nothing))
        If errorImpresion <> "" Then
            MessageBox.Show(errorImpresion.Trim(), Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ' Cancela la FACTURA y el TICKET de una vez. Primero la factura
    ' ante el SAT y después el ticket; si el ticket se canceló, se
    ' imprime su comprobante.
    Private Sub CancelarFacturaYTicket(fila As DataRow, id As Long, folio As String)
        If MessageBox.Show(
            "¿Cancelar la FACTURA y el TICKET " & folio & "?" & vbCrLf & vbCrLf &
            "Cliente: " & Convert.ToString(fila("cliente")) & vbCrLf &
            "Total: $" & FormatoPos.Moneda(Convert.ToDecimal(fila("total"))) & vbCrLf &
            "UUID: " & Convert.ToString(fila("cfdi_uuid")) & vbCrLf & vbCrLf &
            "Primero se cancela la factura ante el SAT y después el ticket " &
            "(se revierte su mercancía y su cobro)." & vbCrLf &
            "No se puede deshacer. Pide la autorización de un supervisor.",
            "Confirmar cancelación de factura y ticket",
            MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
            MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Using form As New CancelarCfdiForm()
            If form.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                Dim resultado = AutorizacionDinero.ConFicha(Of FacturacionElectronicaPos.CancelarTicketYFacturaResultadoDTO)(
                    Function(fc) ClienteApi.CancelarTicketYFactura(
                        id, form.Motivo, form.UuidSustitucion, fc))
                ' The receipt is printed only if the ticket itself was cancelled. An empty string
                ' from IntentarImprimir counts as printed; otherwise its text is appended to the
                ' message.
                Dim ticket As String = If(resultado.TicketCancelado,
                    TicketPos.IntentarImprimir(
                        Function() ClienteApi.ConstruirTextoTicket(id, Nothing, False)), "")
                MessageBox.Show(resultado.Mensaje & ticket, Text,
                                MessageBoxButtons.OK,
                                If(resultado.TicketCancelado AndAlso ticket = "",
                                   MessageBoxIcon.Information,
                                   MessageBoxIcon.Warning))
            Catch ex As Exception
                MessageBox.Show("No se canceló: " & ex.Message, Text,
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
        ' Runs after success or failure. Backing out of CancelarCfdiForm or the confirmation
        ' returns before this, with no reload.
        Cargar(ultimoDesde, ultimoHasta, ultimoFolio, avisarSiVacio:=False,
               seleccionarId:=id)
    End Sub

    ' Cancela SOLO la factura ante el SAT, no el ticket. El ticket se
    ' cancela después, con el mismo botón, cuando ya quede cancelada la
    ' factura.
    Private Sub CancelarFactura(fila As DataRow, id As Long, folio As String)
        If MessageBox.Show(
            "¿Cancelar ante el SAT la factura del ticket " & folio & "?" & vbCrLf & vbCrLf &
            "Cliente: " & Convert.ToString(fila("cliente")) & vbCrLf &
            "Total: $" & FormatoPos.Moneda(Convert.ToDecimal(fila("total"))) & vbCrLf &
            "UUID: " & Convert.ToString(fila("cfdi_uuid")) & vbCrLf & vbCrLf &
            "Cancelar ante el SAT no se deshace. El ticket se cancela después," &
            " con el mismo botón.",
            "Confirmar cancelación de factura",
            MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
            MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Using form As New CancelarCfdiForm()
            If form.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                Dim resultado = AutorizacionDinero.ConFicha(Of FacturacionElectronicaPos.ResultadoTimbradoDTO)(
                    Function(fc) ClienteApi.CancelarCfdi(
                        id, form.Motivo, Sesion.UsuarioActualID,
                        form.UuidSustitucion, fc))
                ' On success MensajeError carries the SAT status. "canceled" means the invoice is
                ' already cancelled; any other status means it waits for the customer's
                ' acceptance.
                If resultado.Exitoso Then
                    MessageBox.Show(
                        "Factura cancelada (estatus: " & resultado.MensajeError & ")." &
                        If(resultado.MensajeError = "canceled",
                           " Ya se puede cancelar el ticket.",
                           " Si el SAT pide que el cliente la acepte, el ticket " &
                           "se cancela cuando quede cancelada."),
                        Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show("No se pudo cancelar la factura: " & resultado.MensajeError,
                                    Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            Catch ex As Exception
                MessageBox.Show("No se pudo cancelar la factura: " & ex.Message, Text,
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
        Cargar(ultimoDesde, ultimoHasta, ultimoFolio, avisarSiVacio:=False,
               seleccionarId:=id)
    End Sub

    ' Pide el motivo de una cancelación: un letrero y un teclado táctil
    ' para escribirlo. Regresa el motivo, o "" si se cancela el
    ' diálogo.
    Private Function PedirMotivo(titulo As String) As String
        Using cancelar As New Form()
            cancelar.Text = "Motivo de la cancelación"
            cancelar.StartPosition = FormStartPosition.CenterParent
            cancelar.FormBorderStyle = FormBorderStyle.FixedDialog
            cancelar.MaximizeBox = False
            cancelar.MinimizeBox = False
            ' El teclado de letras; el diálogo se ajusta a su ancho.
            Dim teclado As New TecladoTactil(ModoTeclado.Letras)
            Dim anchoDialogo As Integer = Math.Max(teclado.Width, 520) + 40
            Dim indicacion As New Label() With {
                .Text = titulo & vbCrLf & "Escribe el motivo y toca el botón.",
                .Left = 20, .Top = 12, .Width = anchoDialogo - 40, .Height = 50,
                .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
            Dim txtMotivo As New TextBox() With {
                .Left = 20, .Top = 66, .Width = anchoDialogo - 40,
                .Font = New Font("Segoe UI", 16)}
            teclado.Left = 20
            teclado.Top = txtMotivo.Bottom + 10
            teclado.ObtenerDestino = Function() txtMotivo
            Dim btnSi As New Button() With {
                .Text = "Cancelar el ticket", .Left = 20, .Top = teclado.Bottom + 10,
                .Width = 260, .Height = 56, .DialogResult = DialogResult.OK,
                .Font = New Font("Segoe UI", 12, FontStyle.Bold),
                .BackColor = Color.FromArgb(192, 57, 43), .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat}
            ' La X cierra el diálogo sin cancelar nada (es el Cancel del
            ' diálogo, igual que Esc).
            Dim btnNo As New Button() With {
                .Text = "✕", .Width = 56, .Height = 56,
                .Left = anchoDialogo - 76, .Top = btnSi.Top,
                .DialogResult = DialogResult.Cancel,
                .Font = New Font("Segoe UI", 14, FontStyle.Bold)}
            cancelar.Controls.AddRange({indicacion, txtMotivo, teclado, btnSi, btnNo})
            cancelar.ClientSize = New Size(anchoDialogo,
                                           btnSi.Bottom + 16)
            cancelar.CancelButton = btnNo
            TemaVisual.AplicarTema(cancelar)
            ' El foco al motivo al abrir.
            AddHandler cancelar.Shown, Sub() txtMotivo.Focus()
            ' Sin motivo no se cierra el diálogo.
            AddHandler btnSi.Click,
                Sub()
                    If txtMotivo.Text.Trim() = "" Then
                        MessageBox.Show("Captura el motivo de la cancelación.",
                                            cancelar.Text, MessageBoxButtons.OK,
                                            MessageBoxIcon.Warning)
                        ' The OK button's DialogResult would close the dialog as soon as this
                        ' handler returns. Resetting the form's DialogResult to None keeps it
                        ' open, so an OK result always carries a non-empty motive.
                        cancelar.DialogResult = DialogResult.None
                    End If
                End Sub
            ' An empty string means the dialog was closed without a motive, and CancelarTicket
            ' stops on it.
            If cancelar.ShowDialog(Me) <> DialogResult.OK Then Return ""
            Return txtMotivo.Text.Trim()
        End Using
    End Function

    Private Sub CancelarTicket()
        Dim fila = FilaActual()
        If fila Is Nothing Then Return
        Dim id = Convert.ToInt64(fila("id"))
        Dim folio = Convert.ToString(fila("folio"))
        ' Si el ticket tiene factura timbrada, primero se cancela la
        ' factura.
        If Convert.ToString(fila("estado_fiscal")) = "TIMBRADO" Then
            ' A stamped ticket only gets here with fisCancelarCfdi, since the button is enabled
            ' only with it for that state. With posVentaCancelar as well, both permissions are
            ' held and the combined cancellation runs.
            If Sesion.TienePermiso("posVentaCancelar") Then
                ' Con permiso para cancelar ventas se cancelan el
                ' ticket y su factura a la vez.
                CancelarFacturaYTicket(fila, id, folio)
            Else
                ' Sin permiso para cancelar ventas, solo la factura.
                CancelarFactura(fila, id, folio)
            End If
            Return
        End If
        ' The motive is asked before the confirmation, so declining either one leaves the ticket
        ' unchanged.
        Dim motivo = PedirMotivo("Cancelar el ticket " & folio &
            " ($" & FormatoPos.Moneda(Convert.ToDecimal(fila("total"))) & ")")
        If motivo = "" Then Return
        If MessageBox.Show(
            "¿Cancelar el ticket " & folio & " de " & Convert.ToString(fila("cliente")) &
            " por $" & FormatoPos.Moneda(Convert.ToDecimal(fila("total"))) & "?" & vbCrLf &
            "Si movió existencia o cobro, se revierte. No se puede deshacer.",
            "Confirmar cancelación", MessageBoxButtons.YesNo,
            MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            ClienteApi.CancelarVenta(id, Sesion.UsuarioActualID, motivo, Nothing)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' Un error al imprimir no revierte una cancelación ya hecha.
        Dim errorImpresion = TicketPos.IntentarImprimir(
            Function() ClienteApi.ConstruirTextoTicket(id, Nothing, False))
        ' An empty print result gives just "Ticket cancelado." with an information icon; otherwise
        ' the print text follows it and the icon turns to a warning.
        MessageBox.Show("Ticket cancelado." & errorImpresion, Text,
                        MessageBoxButtons.OK,
                        If(errorImpresion = "", MessageBoxIcon.Information,
                           MessageBoxIcon.Warning))
        Cargar(ultimoDesde, ultimoHasta, ultimoFolio, avisarSiVacio:=False,
               seleccionarId:=id)
    End Sub

    ' La acción principal del botón, según el ticket: reimprimir o
    ' enviar su factura si ya está timbrado, o facturarlo.
    Private Sub AccionPrincipal()
        Dim fila = FilaActual()
        If fila Is Nothing Then Return
        If Convert.ToString(fila("estado_fiscal")) = "TIMBRADO" Then
            ' Timbrado: reimprimir o reenviar la factura.
            EnviarCfdiCorreoForm.OfrecerTrasTimbrar(
                Me, Convert.ToInt64(fila("id")),
                Convert.ToString(fila("cfdi_uuid")),
                Nothing, True)
            Return
        End If
        ' A counter sale has no customer of its own, so es_mostrador forces choosing one. This
        ' also applies when retrying a failed stamp.
        Facturar(Convert.ToBoolean(fila("es_mostrador")))
    End Sub

    ' Factura el ticket seleccionado. cambiarCliente=True permite
    ' elegir otro cliente antes de timbrarlo: el ticket queda a nombre
    ' de quien se elija.
    Private Sub Facturar(cambiarCliente As Boolean)
        Dim fila = FilaActual()
        If fila Is Nothing Then Return
        Dim idDoc = Convert.ToInt64(fila("id"))
        Dim folio = Convert.ToString(fila("folio"))
        Dim total = Convert.ToDecimal(fila("total"))

        Dim clienteNuevoId As Integer = 0
        ' A nombre de quién queda el ticket (para los mensajes).
        Dim nombreParaMensajes As String = Convert.ToString(fila("cliente"))
        If cambiarCliente Then
            Using buscar As New BusquedaClienteForm(False)
                ' Closing the search leaves the ticket untouched; nothing has been saved yet.
                If buscar.ShowDialog(Me) <> DialogResult.OK Then Return
                clienteNuevoId = buscar.SelectedClienteId
                nombreParaMensajes = buscar.SelectedNombre
            End Using
        End If

        If MessageBox.Show("¿Facturar el ticket " & folio & " ($" &
                           FormatoPos.Moneda(total) & ") a " & nombreParaMensajes & "?" & vbCrLf &
                           "Esto timbra ante el SAT y consume un timbre real.",
                           Text, MessageBoxButtons.YesNo,
                           MessageBoxIcon.Question,
                           MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return

        Cursor = Cursors.WaitCursor
        ' Both invoice buttons stay disabled while the calls run, so a second tap cannot stamp the
        ' same ticket again. The reload at the end turns them back on through ActualizarAcciones.
        btnFacturar.Enabled = False
        btnOtroCliente.Enabled = False
        Try
            If cambiarCliente Then
                ' The customer change is saved before stamping and is not undone if stamping
                ' fails. That is why the failure message below says whose name the ticket now
                ' carries.
                ClienteApi.CambiarClienteDocumento(idDoc, clienteNuevoId,
                                                   Sesion.UsuarioActualID)
            End If
            Dim resultado = ClienteApi.TimbrarDocumento(
                idDoc, Sesion.UsuarioActualID, Nothing)
            ' The wait cursor is reset before any message box so dialogs don't show it. The Catch
            ' and the line after the Try cover the other paths.
            Cursor = Cursors.Default
            If resultado.Exitoso Then
                EnviarCfdiCorreoForm.OfrecerTrasTimbrar(Me, idDoc, resultado.Uuid, Nothing, False)
            Else
                MessageBox.Show("No se pudo timbrar: " & resultado.MensajeError &
                                If(cambiarCliente,
                                   vbCrLf & vbCrLf & "El ticket ya quedó a nombre de " &
                                   nombreParaMensajes & ".", ""),
                                Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            Cursor = Cursors.Default
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Cursor = Cursors.Default
        ' Back to the to-invoice view, whatever view started the action.
        verFacturadas = False
        Dim folioBuscado As Long
        ' A valid folio in the box reloads by that folio; otherwise the last 7 days are loaded.
        ' Either way the ticket just handled is selected.
        If Long.TryParse(txtFolio.Text.Trim(), folioBuscado) AndAlso folioBuscado > 0 Then
            Cargar(Date.Today, Date.Today, folioBuscado, avisarSiVacio:=False,
                   seleccionarId:=idDoc)
        Else
            ' Los últimos 7 días, para que el que se acaba de facturar
            ' se note y no se facture dos veces.
            Cargar(Date.Today.AddDays(-7), Date.Today, 0,
                   avisarSiVacio:=False, seleccionarId:=idDoc)
        End If
    End Sub
End Class
