''' <summary>Prestamos a empleados (nomina): alta del prestamo, abonos,
''' descuentos a mano, liquidacion, cancelacion, reestructura, cambio de
''' plazo, diferimientos y estado de cuenta.</summary>
Public Class PrestamosEmpleadosForm
    Inherits Form

    ''' <summary>
    ''' Main loan list, bound to the table from ClienteApi.NominaPrestamos. Its current row drives
    ''' three things through the two SelectionChanged handlers added in Construir: the movements
    ''' grid, which buttons are enabled, and the balance label.
    ''' </summary>
    Private ReadOnly grid As New DataGridView()
    ''' <summary>
    ''' Shows the movement history of whichever loan is current in grid. It is reloaded by
    ''' CargarMovimientos each time the selection changes.
    ''' </summary>
    Private ReadOnly gridMovimientos As New DataGridView()
    Private ReadOnly cboSucursal As New ComboBox()
    ''' <summary>
    ''' DropDownList style, so cboEstado.Text can only be one of the five fixed items. EstadoElegido
    ''' depends on that when it maps the text to a state code.
    ''' </summary>
    Private ReadOnly cboEstado As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}

    Private ReadOnly txtEmpleado As New TextBox()
    Private ReadOnly lblEmpleado As New Label()
    Private ReadOnly dtpFecha As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly txtMonto As New TextBox() With {.TextAlign = HorizontalAlignment.Right}
    Private ReadOnly txtDescuento As New TextBox() With {.TextAlign = HorizontalAlignment.Right}
    Private ReadOnly cboPeriodo As New ComboBox()
    Private ReadOnly txtObservaciones As New TextBox()
    ' A donde sale el dinero: tesoreria o la caja de una sucursal. Se precarga
    ' con la sucursal del empleado.
    Private ReadOnly cboEntrega As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' Filled only by ActualizarMandos. It reads "Saldo: $" alone when no loan row is current.
    ''' </summary>
    Private ReadOnly lblSaldo As New Label()

    ''' <summary>
    ''' These buttons are created in Construir by NuevoMando and toggled as two groups in
    ''' ActualizarMandos. Keeping them as fields is what lets ActualizarMandos reach them after
    ''' layout.
    ''' </summary>
    Private btnDescuento, btnAbonar, btnLiquidar, btnCancelar As Button
    Private btnEstadoCuenta, btnReestructurar, btnAnularDiferimiento, btnPlazo, btnVale As Button
    ' El empleado del prestamo y su capacidad de descuento (que su sueldo
    ' aguante el abono): si no le cabe, se avisa antes de otorgarlo.
    Private empleadoSeleccionadoId As Integer = 0
    ''' <summary>
    ''' Set from the employee record in SeleccionarEmpleado and reset to zero or empty in
    ''' NuevoPrestamo and at the start of every selection. Otorgar passes both values to
    ''' NominaCapacidadDescuentoPos.AvisoPrestamo together with the typed discount and amount.
    ''' </summary>
    Private capacidadDelEmpleado As Decimal = 0D
    Private capacidadOrigen As String = ""

    ''' <summary>
    ''' Caps the window at 1500x880 and the minimum at 1240x760, never beyond the screen's working
    ''' area. On a 1366x728 working area, for example, the window opens at 1366x728 and its minimum
    ''' is 1240x728.
    ''' </summary>
    Public Sub New()
        Text = "Prestamos a empleados"
        Dim area = Screen.PrimaryScreen.WorkingArea
        Width = Math.Min(1500, area.Width)
        Height = Math.Min(880, area.Height)
        MinimumSize = New Size(Math.Min(1240, area.Width), Math.Min(760, area.Height))
        StartPosition = FormStartPosition.CenterScreen
        ' Order matters. Construir creates every control, CargarCatalogos fills the branch, period
        ' and delivery combos, and only then does Cargar read the selected branch and state to
        ' query the grid. The theme is applied last so it reaches every control already added.
        Construir()
        CargarCatalogos()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' Lays out the capture panel, filters, command strip, loan grid and movements panel with
    ''' absolute coordinates. Widths derive from anchoUtil: a client width of 1300 gives 1250, and
    ''' anything of 1515 or wider is capped at 1465.
    ''' </summary>
    Private Sub Construir()
        ' Ancho del area de trabajo (todo en la pantalla): panel de captura
        ' arriba, filtros y grid de prestamos, y abajo los movimientos.
        Dim anchoUtil As Integer = Math.Min(1465, ClientSize.Width - 50)

        ' === Captura: ruta directa para otorgar un prestamo regular ===
        Dim pnl As New GroupBox() With {.Text = "Nuevo prestamo", .Left = 15, .Top = 10,
            .Width = anchoUtil, .Height = 120, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(pnl)

        ' Fila 1: empleado (F9 en el campo), fecha y monto.
        modNominaUi.AgregarCampoEmpleado(Me, pnl, "Empleado", 15, 30, txtEmpleado, lblEmpleado,
            AddressOf SeleccionarEmpleado, cboSucursal)
        ' Widened after AgregarCampoEmpleado so the employee's full name, set in
        ' SeleccionarEmpleado, fits beside the number field.
        lblEmpleado.Width = 250
        UiHelpers.AgregarCampo(pnl, "Fecha", 495, 24, dtpFecha, 115, 24, UiHelpers.AnchoLabelCompacto)
        UiHelpers.AgregarCampo(pnl, "Monto", 700, 24, txtMonto, 100, 24, UiHelpers.AnchoLabelCompacto)
        ' Fila 2: descuento por periodo, periodicidad y donde se entrega;
        ' fila 3: observaciones.
        UiHelpers.AgregarCampo(pnl, "Descuento", 260, 54, txtDescuento, 100, 24, 80)
        UiHelpers.AgregarCampo(pnl, "Periodo", 15, 54, cboPeriodo, 130, 24, UiHelpers.AnchoLabelCompacto)
        UiHelpers.AgregarCampo(pnl, "Observaciones", 15, 84, txtObservaciones, 520, 24, 100)
        UiHelpers.AgregarCampo(pnl, "Se entrega", 495, 54, cboEntrega, 220, 24, 80)
        ' Quick-add button placed 4 px to the right of the period combo with the combo's height.
        ' After the catalog form runs, RecargarPeriodos refills the combo with the same
        ' placeholder as the initial load.
        Dim altaPeriodo = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar periodo nuevo")
        altaPeriodo.Location = New Point(cboPeriodo.Right + 4, cboPeriodo.Top)
        altaPeriodo.Size = New Size(26, cboPeriodo.Height)
        modAltaRapidaCombo.AgregarJuntoA(altaPeriodo, cboPeriodo)
        modAltaRapidaCombo.VincularAltaRapida(altaPeriodo, cboPeriodo, "nomCatalogos",
            Function() New CatalogosNominaForm(), AddressOf RecargarPeriodos)

        ' Both buttons are positioned from the panel's right edge (anchoUtil minus 285 and minus
        ' 155) and anchored right, so they follow the panel when it stretches.
        Dim btnNuevo As New Button() With {.Text = "Nuevo", .Left = anchoUtil - 285, .Top = 82,
            .Width = 120, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        Dim btnGuardar As New Button() With {.Text = "Guardar prestamo", .Left = anchoUtil - 155, .Top = 82,
            .Width = 140, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        pnl.Controls.AddRange({btnNuevo, btnGuardar})
        AddHandler btnNuevo.Click, AddressOf NuevoPrestamo
        AddHandler btnGuardar.Click, AddressOf Otorgar

        ' === Filtros del grid: sucursal y estado ===
        Controls.Add(New Label() With {.Text = "Sucursal", .Left = 15, .Top = 138, .Width = 60})
        cboSucursal.SetBounds(80, 135, 220, 24)
        Controls.Add(cboSucursal)
        ' Same quick-add pattern as the period combo. After the branch form, RecargarSucursales
        ' refills the filter combo.
        Dim altaSucursal = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar sucursal nueva")
        altaSucursal.Location = New Point(cboSucursal.Right + 4, cboSucursal.Top)
        altaSucursal.Size = New Size(26, cboSucursal.Height)
        modAltaRapidaCombo.AgregarJuntoA(altaSucursal, cboSucursal)
        modAltaRapidaCombo.VincularAltaRapida(altaSucursal, cboSucursal, "crudSucursales",
            Function() New SucursalesForm(), AddressOf RecargarSucursales)
        ' Any change of branch filter re-queries the grid. The state combo below does the same, so
        ' the grid always reflects both filters.
        AddHandler cboSucursal.SelectedIndexChanged, Sub() Cargar()
        Controls.Add(New Label() With {.Text = "Ver", .Left = 345, .Top = 138, .Width = 30})
        cboEstado.SetBounds(375, 135, 150, 24)
        cboEstado.Items.AddRange({"ACTIVOS", "POR ENTREGAR", "LIQUIDADOS", "CANCELADOS", "TODOS"})
        cboEstado.SelectedIndex = 0
        Controls.Add(cboEstado)
        AddHandler cboEstado.SelectedIndexChanged, Sub() Cargar()
        ' Saldo del prestamo seleccionado en el grid.
        lblSaldo.SetBounds(545, 138, 420, 20)
        lblSaldo.Font = New Font(Font, FontStyle.Bold)
        Controls.Add(lblSaldo)
        ' Rango de fechas sobre la columna que el usuario consulta seguido:
        ' en que fecha se dio el prestamo.
        FiltrosColumna.AgregarFechas(Me, grid, 980, 135, "fecha_prestamo")

        ' === Mandos del prestamo ===
        Dim mandos As New FlowLayoutPanel() With {.Left = 15, .Top = 166,
            .Width = anchoUtil, .Height = 40, .WrapContents = True, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        ' Every command goes into a wrapping FlowLayoutPanel. On narrow windows the buttons flow
        ' onto extra rows, and the Resize handler then grows the panel's height to fit them.
        Dim btnRefrescar = NuevoMando("Refrescar", 90, Sub() Cargar())
        btnDescuento = NuevoMando("Registrar descuento", 150, AddressOf RegistrarDescuento)
        btnAbonar = NuevoMando("Abonar", 80, AddressOf Abonar)
        btnLiquidar = NuevoMando("Liquidar", 85, AddressOf Liquidar)
        btnCancelar = NuevoMando("Cancelar prestamo", 135, AddressOf CancelarPrestamo)
        btnEstadoCuenta = NuevoMando("Estado de cuenta", 125, AddressOf EstadoDeCuenta)
        btnReestructurar = NuevoMando("Reestructurar", 110, AddressOf Reestructurar)
        btnAnularDiferimiento = NuevoMando("Anular diferimiento", 145, AddressOf AnularDiferimiento)
        btnPlazo = NuevoMando("Cambiar plazo", 110, AddressOf CambiarPlazo)
        ' Reads the grid's current row at click time rather than capturing it, so the vale printed
        ' is always for the loan selected when the button is pressed.
        btnVale = NuevoMando("Imprimir vale", 110, Sub()
                                                       Dim row = FilaSeleccionada()
                                                       If row IsNot Nothing Then ImprimirVale(Convert.ToInt32(row("id")))
                                                   End Sub)
        mandos.Controls.AddRange({btnRefrescar, btnDescuento, btnAbonar, btnLiquidar, btnCancelar,
            btnEstadoCuenta, btnReestructurar, btnAnularDiferimiento, btnPlazo, btnVale})
        Controls.Add(mandos)

        ' Top 210 sits just under the command strip (166 + 40 + 4). The Resize handler recomputes
        ' this position from mandos.Bottom when the window is small.
        grid.SetBounds(15, 210, anchoUtil, 362)
        modNominaUi.PrepararGrid(grid)
        Controls.Add(grid)
        ConteoGrid.FijarSustantivo(grid, "prestamos")
        ' Two handlers run on every selection change: one reloads the movement history, the other
        ' re-enables commands and refreshes the balance label.
        AddHandler grid.SelectionChanged, AddressOf CargarMovimientos
        AddHandler grid.SelectionChanged, Sub() ActualizarMandos()

        ' === Movimientos del prestamo seleccionado (la ley del prestamo es
        ' el historial: saldo inicial + movimientos = saldo vigente) ===
        Dim pnlMov As New GroupBox() With {.Text = "Movimientos del prestamo (append-only: el saldo se explica con ellos)",
            .Left = 15, .Top = 578, .Width = anchoUtil, .Height = 240,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(pnlMov)
        gridMovimientos.SetBounds(15, 25, anchoUtil - 30, 200)
        gridMovimientos.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        modNominaUi.PrepararGrid(gridMovimientos)
        pnlMov.Controls.Add(gridMovimientos)

        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ' Relayout only happens below 1480x860; above that the anchors alone are used. For
        ' example, at a client height of 800 the movements panel gets Min(240, Max(130, 224)) =
        ' 224 px and its top goes to 800 - 224 - 8 = 568.
        AddHandler Resize, Sub()
            If ClientSize.Width < 1480 OrElse ClientSize.Height < 860 Then
                mandos.Height = Math.Max(40, mandos.GetPreferredSize(New Size(mandos.Width, 0)).Height)
                pnlMov.Height = Math.Min(240, Math.Max(130, CInt(ClientSize.Height * 0.28)))
                pnlMov.Top = ClientSize.Height - pnlMov.Height - 8
                ' Looks for the row-count label by name and by matching left edge. When it is
                ' found, 22 px are reserved under the grid and the label is moved just below it.
                Dim lblConteo = Controls.OfType(Of Label)().FirstOrDefault(
                    Function(l) l.Name = "lblConteoGrid" & grid.Name AndAlso l.Left = grid.Left)
                Dim holgura As Integer = If(lblConteo Is Nothing, 0, 22)
                ' Fills the space between the command strip and the movements panel, never less
                ' than 80 px. With mandos.Bottom at 206, panel top 568 and the count label
                ' present, the height is 568 - 6 - 210 - 22 = 330.
                grid.SetBounds(15, mandos.Bottom + 4, grid.Width, Math.Max(80, pnlMov.Top - 6 - (mandos.Bottom + 4) - holgura))
                If lblConteo IsNot Nothing Then lblConteo.Top = grid.Bottom + 4
            End If
        End Sub
    End Sub

    ''' <summary>
    ''' Fills the three combos that feed the grid filter and the capture panel. It runs once from
    ''' the constructor, before the first Cargar.
    ''' </summary>
    Private Sub CargarCatalogos()
        modNominaUi.PoblarComboSucursales(cboSucursal, True)
        ' The placeholder text passed here is repeated exactly in RecargarPeriodos, so the combo
        ' looks the same after a quick-add.
        modNominaUi.PoblarComboDe(cboPeriodo, ClienteApi.NominaPeriodos(False),
            "id", "descripcion", "(el del empleado)")
        ' Donde sale el dinero: tesoreria o la caja de cada sucursal. El id 0
        ' significa tesoreria.
        Dim entrega As New DataTable()
        entrega.Columns.Add("id", GetType(Integer))
        entrega.Columns.Add("descripcion", GetType(String))
        ' Id 0 stands for treasury. Otorgar treats any selected id above 0 as a branch cash box,
        ' so a real branch id must never be 0.
        entrega.Rows.Add(0, "Tesoreria (sale al guardar)")
        ' Branch cash options are added only when FaltaParaEnlazarModulos returns null or an empty
        ' string. Otherwise the combo offers treasury alone.
        If String.IsNullOrEmpty(ClienteApi.FaltaParaEnlazarModulos()) Then
            ' Rows pass through Sesion.FiltrarSucursalesPermitidas, keyed on the "id" column, and
            ' Select("", "nombre") returns them ordered by name. Only branches allowed to the
            ' session appear.
            For Each s As DataRow In Sesion.FiltrarSucursalesPermitidas(ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True), "id").Select("", "nombre")
                entrega.Rows.Add(Convert.ToInt32(s("id")), "Vale: lo paga la caja de " & s("nombre").ToString())
            Next
        End If
        ' With ValueMember set to "id", SelectedValue yields the integer id. SeleccionarEmpleado
        ' assigns through it and Otorgar reads it back.
        cboEntrega.DataSource = entrega
        cboEntrega.DisplayMember = "descripcion"
        cboEntrega.ValueMember = "id"
    End Sub

    ' Vale del prestamo para la firma del empleado (ticket impreso).
    Private Sub ImprimirVale(prestamoId As Integer)
        ' Printing has its own Try, so a printer or text error only warns. When called from
        ' Otorgar, the loan has already been created and the remaining logging still runs.
        Try
            TicketPos.ImprimirTicket(ClienteApi.ConstruirTextoValePrestamo(prestamoId))
        Catch ex As Exception
            MessageBox.Show("No se pudo imprimir el vale: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' Fija el empleado del prestamo y su capacidad de descuento.
    Private Sub SeleccionarEmpleado(id As Integer)
        ' The id is stored and the capacity cleared before the lookup. If NominaEmpleado returns
        ' Nothing, the id stays set, capacity stays zero and origin empty, and the text fields
        ' keep their previous content.
        empleadoSeleccionadoId = id
        capacidadDelEmpleado = 0D
        capacidadOrigen = ""
        Dim e = ClienteApi.NominaEmpleado(id)
        If e Is Nothing Then Return
        txtEmpleado.Text = e.NumeroEmpleado
        lblEmpleado.Text = (e.Nombre & " " & e.Apellido).Trim()
        capacidadDelEmpleado = e.CapacidadDescuento
        capacidadOrigen = e.CapacidadOrigen
        ' El dinero del prestamo sale por defecto de la caja de la sucursal
        ' del empleado; cambiable si sale de tesoreria.
        Dim tEnt = TryCast(cboEntrega.DataSource, System.Data.DataTable)
        ' GetValueOrDefault gives 0 when the employee has no branch. The Select test assigns only
        ' ids present in the delivery table; otherwise the previous delivery choice is left as it
        ' was.
        Dim sucEmp As Integer = e.SucursalId.GetValueOrDefault()
        If tEnt IsNot Nothing AndAlso sucEmp > 0 AndAlso _
           tEnt.Select("id=" & sucEmp).Length > 0 Then
            cboEntrega.SelectedValue = sucEmp
        End If
    End Sub

    Private Function EstadoElegido() As String
        ' Converts the plural filter label into the state code sent to NominaPrestamos. For
        ' example, "POR ENTREGAR" becomes "POR_ENTREGAR".
        Select Case cboEstado.Text
            Case "ACTIVOS" : Return "ACTIVO"
            Case "POR ENTREGAR" : Return "POR_ENTREGAR"
            Case "LIQUIDADOS" : Return "LIQUIDADO"
            Case "CANCELADOS" : Return "CANCELADO"
            Case Else : Return "TODOS"
        End Select
    End Function

    ''' <summary>
    ''' Builds a 32 px high command button with a 6 px right margin for spacing inside the flow
    ''' panel, and wires the given handler to Click.
    ''' </summary>
    Private Function NuevoMando(texto As String, ancho As Integer, alClic As EventHandler) As Button
        Dim b As New Button() With {.Text = texto, .Width = ancho, .Height = 32,
            .Margin = New Padding(0, 0, 6, 0)}
        AddHandler b.Click, alClic
        Return b
    End Function

    Private Sub RecargarPeriodos()
        modNominaUi.PoblarComboDe(cboPeriodo, ClienteApi.NominaPeriodos(False),
            "id", "descripcion", "(el del empleado)")
    End Sub

    Private Sub RecargarSucursales()
        modNominaUi.PoblarComboSucursales(cboSucursal, True)
    End Sub

    ''' <summary>
    ''' Clears the capture panel and the employee state so the next Otorgar requires a new employee.
    ''' Fecha goes back to today and the period combo to its first entry; the delivery choice is
    ''' left as it was.
    ''' </summary>
    Private Sub NuevoPrestamo(sender As Object, e As EventArgs)
        empleadoSeleccionadoId = 0
        capacidadDelEmpleado = 0D
        capacidadOrigen = ""
        txtEmpleado.Clear()
        lblEmpleado.Text = ""
        txtMonto.Clear()
        txtDescuento.Clear()
        txtObservaciones.Clear()
        dtpFecha.Value = Date.Today
        cboPeriodo.SelectedIndex = 0
        txtEmpleado.Focus()
    End Sub

    ''' <summary>
    ''' Called on every grid selection change and at the end of Cargar, because rebinding the grid
    ''' can change or remove the current row.
    ''' </summary>
    Private Sub ActualizarMandos()
        Dim row = FilaSeleccionada()
        Dim hay As Boolean = row IsNot Nothing
        ' Los importes del mando (abonar, liquidar, cancelar) solo aplican a lo
        ' que todavia vive; liquidados/cancelados no se mueven.
        Dim mueve As Boolean = hay AndAlso row("estado").ToString() = "ACTIVO" AndAlso Convert.ToDecimal(row("saldo_pendiente")) > 0D
        For Each b As Button In {btnDescuento, btnAbonar, btnLiquidar, btnCancelar, btnReestructurar, btnPlazo}
            b.Enabled = mueve
        Next
        ' Estado de cuenta (reporte) y vale (constancia firmada) tambien de
        ' los cancelados y liquidados, como evidencia.
        For Each b As Button In {btnEstadoCuenta, btnAnularDiferimiento, btnVale}
            ' These three need only a selected row, whatever its state or balance.
            b.Enabled = hay
        Next
        lblSaldo.Text = If(hay, "Saldo: $" & FormatoPos.Moneda(Convert.ToDecimal(row("saldo_pendiente"))), "Saldo: $")
    End Sub

    ''' <summary>
    ''' Reloads the grid for the selected branch and state, then refreshes the count, button states,
    ''' hidden columns, currency formats and headers. Any failure is shown as a warning and the grid
    ''' keeps what it had.
    ''' </summary>
    Private Sub Cargar()
        Try
            Dim sucursalId As Integer = modNominaUi.IdSeleccionado(cboSucursal)
            grid.DataSource = ClienteApi.NominaPrestamos(0, sucursalId, EstadoElegido())
            ' El conteo es del universo de la sucursal (todos los estados), no
            ' solo de las filas visibles.
            Dim totalUniverso As Integer = If(EstadoElegido() = "TODOS", grid.Rows.Count,
                ClienteApi.NominaPrestamos(0, sucursalId, "TODOS").Rows.Count)
            ConteoGrid.FijarTotal(grid, totalUniverso)
            ActualizarMandos()
            ' Hiding id, empleado_id and periodo_id affects only display. The commands still read
            ' row("id") and row("empleado_id") from the bound DataRowView.
            modNominaUi.OcultarColumnasGrid(grid, "id", "empleado_id", "periodo_id")
            modNominaUi.FormatearColumnasMoneda(grid, "monto_total", "monto_descuento", "saldo_pendiente")
            modNominaUi.TitularColumnas(grid, New Dictionary(Of String, String) From
                {{"empleado", "Empleado"}, {"numero_empleado", "Numero"}, {"sucursal", "Sucursal"},
                 {"periodo", "Periodo"}, {"fecha_prestamo", "Fecha"}, {"monto_total", "Monto"},
                 {"monto_descuento", "Descuento x periodo"}, {"saldo_pendiente", "Saldo"},
                 {"periodicidad", "Periodicidad"}, {"estado", "Estado"},
                 {"observaciones", "Observaciones"}})
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no current row or the row has no bound item. Every command
    ''' checks for Nothing first. The cast assumes the grid is bound to a DataTable, as Cargar does.
    ''' </summary>
    Private Function FilaSeleccionada() As DataRowView
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.DataBoundItem Is Nothing Then Return Nothing
        Return CType(grid.CurrentRow.DataBoundItem, DataRowView)
    End Function

    ''' <summary>
    ''' When no row is current it returns without touching the movements grid. Otherwise it rebinds
    ''' the grid to the loan's movements and hides their id.
    ''' </summary>
    Private Sub CargarMovimientos(sender As Object, e As EventArgs)
        Dim row = FilaSeleccionada()
        If row Is Nothing Then Return
        Try
            gridMovimientos.DataSource = ClienteApi.NominaMovimientosPrestamo(Convert.ToInt32(row("id")))
            modNominaUi.OcultarColumnasGrid(gridMovimientos, "id")
            modNominaUi.FormatearColumnasMoneda(gridMovimientos, "importe", "saldo_despues")
            modNominaUi.TitularColumnas(gridMovimientos, New Dictionary(Of String, String) From
                {{"fecha_movimiento", "Fecha"}, {"tipo", "Tipo"}, {"importe", "Importe"},
                 {"saldo_despues", "Saldo despues"}, {"referencia", "Referencia"},
                 {"observaciones", "Observaciones"}, {"created_at", "Capturado"}})
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Grants a loan in stages, each of which can stop it: employee present, capacity warning
    ''' confirmed, eligibility exception authorized with a reason. Then it creates the loan, prints
    ''' the vale, writes the log entries and reloads the grid.
    ''' </summary>
    Private Sub Otorgar(sender As Object, e As EventArgs)
        If empleadoSeleccionadoId <= 0 Then
            MessageBox.Show("Elige el empleado (F9 en el campo).", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Aviso de capacidad: el prestamo se cobra via nomina y el abono tiene
        ' que caberle al sueldo. Si el usuario confirma, se otorga igual.
        Dim avisoCapacidad As String = NominaCapacidadDescuentoPos.AvisoPrestamo(
            capacidadDelEmpleado, capacidadOrigen, ADecimal(txtDescuento.Text), ADecimal(txtMonto.Text))
        ' avisoCapacidad is kept for after the save: when it is not empty, a
        ' PRESTAMO_ABONO_MAYOR_AL_SUELDO entry is logged against the new loan id.
        If Not modNominaUi.ConfirmarAviso(avisoCapacidad, "El abono no le cabe en su sueldo") Then Return
        ' Regla de elegibilidad: si no la cumple, la excepcion se autoriza con
        ' un motivo que queda registrado.
        Dim motivoExcepcion As String = ""
        Try
            Dim eleg = ClienteApi.NominaElegibilidad(empleadoSeleccionadoId)
            ' Only an evaluated, failed rule asks for confirmation and a reason. Declining, or
            ' leaving the reason empty, stops the grant before anything is created.
            If eleg.Evaluada AndAlso Not eleg.Cumple Then
                If Not modNominaUi.ConfirmarAccion(Me, "Elegibilidad del prestamo",
                    lblEmpleado.Text & " no cumple la regla de elegibilidad." &
                    Environment.NewLine & Environment.NewLine & eleg.Motivo &
                    Environment.NewLine & Environment.NewLine & "Otorgar el prestamo de todos modos?") Then Return
                motivoExcepcion = modNominaUi.PedirTexto(Me, "Excepcion de elegibilidad",
                    "Escribe el motivo por el que se otorga de todos modos:")
                If motivoExcepcion = "" Then Return
            End If
        Catch ex As Exception
            ' A failed eligibility lookup only warns. The grant then continues with
            ' motivoExcepcion still empty, so no exception is recorded.
            MessageBox.Show("No se pudo comprobar la elegibilidad: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        Try
            Dim p As New PrestamoEmpleadoDTO() With {
                .EmpleadoId = empleadoSeleccionadoId,
                .PeriodoId = modNominaUi.IdSeleccionado(cboPeriodo),
                .FechaPrestamo = dtpFecha.Value.Date,
                .MontoTotal = ADecimal(txtMonto.Text),
                .MontoDescuento = ADecimal(txtDescuento.Text),
                .Periodicidad = cboPeriodo.Text,
                .Observaciones = txtObservaciones.Text.Trim()}
            ' Example: selecting the branch with id 3 sends "CAJA" with SucursalEntregaId 3.
            ' Selecting id 0, or having no selection, sends "TESORERIA" with Nothing.
            p.Entrega = If(Convert.ToInt32(If(cboEntrega.SelectedValue, 0)) > 0, "CAJA", "TESORERIA")
            p.SucursalEntregaId = If(Convert.ToInt32(If(cboEntrega.SelectedValue, 0)) > 0,
                New Integer?(Convert.ToInt32(cboEntrega.SelectedValue)), Nothing)
            ' The returned id is what ties the vale, the ALTA log entry and the capacity warning
            ' entry to this loan.
            Dim id As Integer = ClienteApi.NominaCrearPrestamo(p)
            ' Vale del prestamo para la firma del empleado.
            ImprimirVale(id)
            ClienteApi.RegistrarBitacora("ALTA", "nom_prestamos", id.ToString(), lblEmpleado.Text)
            ' The eligibility exception is stored only after creation succeeds, so a reason is
            ' never recorded for a loan that failed to save.
            If motivoExcepcion <> "" Then ClienteApi.NominaRegistrarExcepcionElegibilidad(empleadoSeleccionadoId, "nom_prestamos", motivoExcepcion)
            ' Line breaks in the warning are replaced with spaces so the log text stays on one
            ' line.
            If avisoCapacidad <> "" Then ClienteApi.RegistrarBitacora("PRESTAMO_ABONO_MAYOR_AL_SUELDO", "nom_prestamos", id.ToString(), lblEmpleado.Text & " -- " & avisoCapacidad.Replace(Environment.NewLine, " "))
            ' Only amount, discount and notes are cleared. Employee, date, period and delivery
            ' stay set, so another loan for the same person can be entered at once.
            txtMonto.Clear()
            txtDescuento.Clear()
            txtObservaciones.Clear()
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Records a payment handed in by the employee. PedirAbono collects the amount and note, and
    ''' the amount must be above zero before it is posted as ABONO dated today.
    ''' </summary>
    Private Sub Abonar(sender As Object, e As EventArgs)
        Dim row = FilaSeleccionada()
        If row Is Nothing Then Return
        Dim saldo As Decimal = Convert.ToDecimal(row("saldo_pendiente"))
        Dim importe As Decimal = 0D
        Dim nota As String = ""
        If Not PedirAbono(row("empleado").ToString(), saldo, importe, nota) Then Return
        If importe <= 0D Then
            MessageBox.Show("El abono tiene que ser un importe mayor a cero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            ' Uses the same abono call as Liquidar and RegistrarDescuento; only the type string
            ' and note differ. The optional note is appended after the fixed text.
            ClienteApi.NominaAbonarPrestamo(Convert.ToInt32(row("id")), Date.Today, importe, "ABONO",
                If(nota = "", "Abono del empleado", "Abono del empleado. " & nota))
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' Abono a mano con el monto y la operacion a la vista: el que cobra ve
    ' cuanto le queda de deuda y, si entrega de mas, que se cerro el prestamo.
    Private Function PedirAbono(empleado As String, saldo As Decimal, ByRef importe As Decimal, ByRef nota As String) As Boolean
        ' Modal dialog built in code. The Using disposes it and its controls when the function
        ' returns.
        Using dlg As New Form()
            dlg.Text = "Registrar abono"
            dlg.Width = 460 : dlg.Height = 285
            dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.MaximizeBox = False : dlg.MinimizeBox = False
            Dim lblEmpleado As New Label() With {.Text = "Empleado: " & empleado, .Left = 15, .Top = 15, .Width = 410}
            Dim lblSaldo As New Label() With {.Text = "Saldo actual: " & FormatoPos.Moneda(saldo), .Left = 15, .Top = 38,
                .Width = 410, .Font = New Font(dlg.Font, FontStyle.Bold)}
            Dim lblImporte As New Label() With {.Text = "Abono que entrega el empleado:", .Left = 15, .Top = 72, .Width = 220}
            Dim txtImporte As New TextBox() With {.Left = 15, .Top = 94, .Width = 150, .TextAlign = HorizontalAlignment.Right}
            Dim lblQueda As New Label() With {.Text = "Queda: " & FormatoPos.Moneda(saldo), .Left = 180, .Top = 97,
                .Width = 245, .ForeColor = System.Drawing.Color.DimGray}
            Dim lblNota As New Label() With {.Text = "Nota (recibo, quien lo recibio):", .Left = 15, .Top = 128, .Width = 250}
            Dim txtNota As New TextBox() With {.Left = 15, .Top = 150, .Width = 410}
            ' Preview only: the typed amount is clamped between 0 and the balance. With a balance
            ' of 1000, typing 250 shows "Queda 750"; typing 1200 shows "Queda 0" with "(queda
            ' liquidado)".
            AddHandler txtImporte.TextChanged, Sub(s, ev)
                Dim ingreso As Decimal = ADecimal(txtImporte.Text)
                If ingreso < 0D Then ingreso = 0D
                If ingreso > saldo Then ingreso = saldo
                lblQueda.Text = "Queda: " & FormatoPos.Moneda(saldo - ingreso)
                If saldo - ingreso <= 0D AndAlso ingreso > 0D Then lblQueda.Text &= "  (queda liquidado)"
            End Sub
            Dim btnOk As New Button() With {.Text = "Registrar abono", .Left = 200, .Top = 195, .Width = 125, .DialogResult = DialogResult.OK}
            Dim btnCancelar As New Button() With {.Text = "Cancelar", .Left = 335, .Top = 195, .Width = 90, .DialogResult = DialogResult.Cancel}
            dlg.Controls.AddRange({lblEmpleado, lblSaldo, lblImporte, txtImporte, lblQueda, lblNota, txtNota, btnOk, btnCancelar})
            dlg.AcceptButton = btnOk
            dlg.CancelButton = btnCancelar
            TemaVisual.AplicarTema(dlg)
            ' Cancel returns False and leaves importe and nota untouched. OK returns the text
            ' parsed by ADecimal, which the preview clamp does not change.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return False
            importe = ADecimal(txtImporte.Text)
            nota = txtNota.Text.Trim()
            Return True
        End Using
    End Function

    ' Cambiar el plazo = ajustar el descuento por periodo sin tocar el saldo
    ' (dura mas o menos la deduccion). Va con el periodo elegido en la captura.
    Private Sub CambiarPlazo(sender As Object, e As EventArgs)
        ' Changes the per-period discount of the selected loan. An empty answer cancels the
        ' change.
        Dim row = FilaSeleccionada()
        If row Is Nothing Then Return
        Dim nuevo = modNominaUi.PedirTexto(Me, "Cambiar el descuento por periodo",
            "Descuento actual: " & FormatoPos.Moneda(Convert.ToDecimal(row("monto_descuento"))) & Environment.NewLine &
            "Escribe el nuevo descuento por periodo (el saldo no cambia):")
        If nuevo = "" Then Return
        Try
            ' The new amount goes out with the id and text of the period combo in the capture
            ' panel, so whatever is chosen up top travels with the change.
            ClienteApi.NominaCambiarDescuentoPrestamo(Convert.ToInt32(row("id")), ADecimal(nuevo),
                modNominaUi.IdSeleccionado(cboPeriodo), cboPeriodo.Text)
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' Cancelar perdona la deuda: el saldo se va a cero y el prestamo deja de
    ' descontarse.
    Private Sub CancelarPrestamo(sender As Object, e As EventArgs)
        ' Forgives the remaining debt after a detailed confirmation and a mandatory reason. Either
        ' one declined or left empty stops it before the API call.
        Dim row = FilaSeleccionada()
        If row Is Nothing Then Return
        Dim saldo As Decimal = Convert.ToDecimal(row("saldo_pendiente"))
        If Not modNominaUi.ConfirmarAccion(Me, "Cancelar prestamo",
            "Vas a CANCELAR el prestamo de " & row("empleado").ToString() & "," & Environment.NewLine &
            "que todavia tiene un saldo de " & FormatoPos.Moneda(saldo) & "." & Environment.NewLine & Environment.NewLine &
            "Eso perdona la deuda: el saldo se va a cero, sale de la nomina y ya no se le descuenta nada." & Environment.NewLine &
            "No se deshace desde esta pantalla." & Environment.NewLine & Environment.NewLine &
            "Si lo que quieres es registrar un pago, cierra esto y usa el boton Abonar." & Environment.NewLine & Environment.NewLine &
            "Cancelar de todos modos el prestamo?") Then Return
        Dim motivo As String = modNominaUi.PedirTexto(Me, "Cancelar prestamo", "Escribe el motivo de la cancelacion:")
        If motivo = "" Then Return
        Try
            ClienteApi.NominaCancelarPrestamo(Convert.ToInt32(row("id")), motivo)
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Pays off the full current balance in one movement. A balance of zero or less returns without
    ''' asking.
    ''' </summary>
    Private Sub Liquidar(sender As Object, e As EventArgs)
        Dim row = FilaSeleccionada()
        If row Is Nothing Then Return
        Dim saldo As Decimal = Convert.ToDecimal(row("saldo_pendiente"))
        If saldo <= 0D Then Return
        If Not modNominaUi.ConfirmarAccion(Me, "Liquidar prestamo",
            "El empleado " & row("empleado").ToString() & " paga hoy los " & FormatoPos.Moneda(saldo) & " que debe." & Environment.NewLine &
            "El prestamo queda LIQUIDADO y sale de la nomina." & Environment.NewLine & Environment.NewLine &
            "Liquidar el prestamo?") Then Return
        Try
            ' Posts the grid's balance as a LIQUIDACION payment dated today. The amount comes from
            ' the last Cargar, not from a fresh query.
            ClienteApi.NominaAbonarPrestamo(Convert.ToInt32(row("id")), Date.Today, saldo, "LIQUIDACION", "Liquidacion del prestamo")
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' Reporte de estado de cuenta del prestamo seleccionado: ficha del prestamo
    ' arriba y su historial de movimientos abajo, para ver en pantalla o imprimir.
    Private Sub EstadoDeCuenta(sender As Object, e As EventArgs)
        ' Header text comes from the selected grid row as last loaded. The movement rows come from
        ' NominaReporteEstadoCuentaPrestamo, so the two come from different calls.
        Dim row = FilaSeleccionada()
        If row Is Nothing Then Return
        Try
            Dim dt = ClienteApi.NominaReporteEstadoCuentaPrestamo(Convert.ToInt32(row("id")))
            Using dlg As New Form()
                dlg.Text = "Estado de cuenta del prestamo"
                dlg.Width = 960 : dlg.Height = 560
                dlg.MinimumSize = New System.Drawing.Size(760, 420)
                dlg.StartPosition = FormStartPosition.CenterParent
                Dim lblEnc As New Label() With {.Left = 15, .Top = 12, .Width = 920, .Height = 62,
                    .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
                lblEnc.Text = row("empleado").ToString() & "  (" & row("numero_empleado").ToString() & ")  -  " & row("sucursal").ToString() & Environment.NewLine &
                    "Prestamo del " & Convert.ToDateTime(row("fecha_prestamo")).ToString(FormatoPos.FormatoFecha) & " por " & FormatoPos.Moneda(Convert.ToDecimal(row("monto_total"))) &
                    "   |   Descuento por periodo: " & FormatoPos.Moneda(Convert.ToDecimal(row("monto_descuento"))) & Environment.NewLine &
                    "Estado: " & row("estado").ToString() & "   |   Saldo: $" & FormatoPos.Moneda(Convert.ToDecimal(row("saldo_pendiente")))
                Dim g As New DataGridView() With {.Left = 15, .Top = 80, .Width = 920, .Height = 395,
                    .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom}
                modNominaUi.PrepararGrid(g)
                g.DataSource = dt
                modNominaUi.FormatearColumnasMoneda(g, "importe", "saldo_despues")
                modNominaUi.TitularColumnas(g, New Dictionary(Of String, String) From
                    {{"fecha_movimiento", "Fecha"}, {"tipo", "Tipo"}, {"importe", "Importe"},
                     {"saldo_despues", "Saldo despues"}, {"referencia", "Referencia"},
                     {"observaciones", "Observaciones"}})
                Dim btnCerrar As New Button() With {.Text = "Cerrar", .Width = 100, .Left = 835, .Top = 485,
                    .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right, .DialogResult = DialogResult.Cancel}
                dlg.Controls.AddRange({lblEnc, g, btnCerrar})
                dlg.CancelButton = btnCerrar
                TemaVisual.AplicarTema(dlg)
                ' The result is ignored. Cerrar is the CancelButton, so Esc closes it as well.
                dlg.ShowDialog(Me)
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' Reestructurar: cambia el descuento por periodo y el periodo; con abono
    ' extra el saldo baja, con sobreprestamo sube. El descuento original se
    ' precarga para que el usuario solo cambie lo que necesite.
    Private Sub Reestructurar(sender As Object, e As EventArgs)
        ' Opens a restructuring dialog seeded with the current discount. Period, extra payment and
        ' overdraw start blank or unchanged, and a reason is required before the API call.
        Dim row = FilaSeleccionada()
        If row Is Nothing Then Return
        Dim saldo As Decimal = Convert.ToDecimal(row("saldo_pendiente"))
        Dim descOrig As Decimal = Convert.ToDecimal(row("monto_descuento"))
        Using dlg As New Form()
            dlg.Text = "Reestructurar prestamo"
            dlg.Width = 500 : dlg.Height = 420
            dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.MaximizeBox = False : dlg.MinimizeBox = False
            Dim lblInfo As New Label() With {.Left = 15, .Top = 12, .Width = 455, .Height = 40,
                .Text = row("empleado").ToString() & Environment.NewLine &
                        "Saldo: " & FormatoPos.Moneda(saldo) & "   |   Descuento por periodo: " & FormatoPos.Moneda(descOrig) & "   |   Periodo: " & row("periodo").ToString()}
            Dim txtDescuento As New TextBox() With {.Text = descOrig.ToString("0.00"), .TextAlign = HorizontalAlignment.Right}
            Dim cboPeriodo As New ComboBox()
            modNominaUi.PoblarComboDe(cboPeriodo, ClienteApi.NominaPeriodos(False),
                "id", "descripcion", "(sin cambio)")
            Dim txtAbono As New TextBox() With {.TextAlign = HorizontalAlignment.Right}
            Dim txtSobre As New TextBox() With {.TextAlign = HorizontalAlignment.Right}
            Dim txtMotivo As New TextBox()
            UiHelpers.AgregarCampo(dlg, "Descuento por periodo", 15, 62, txtDescuento, 120, 24, 150)
            UiHelpers.AgregarCampo(dlg, "Periodo / periodicidad", 15, 98, cboPeriodo, 200, 24, 150)
            UiHelpers.AgregarCampo(dlg, "Abono extra (baja el saldo)", 15, 134, txtAbono, 120, 24, 150)
            UiHelpers.AgregarCampo(dlg, "Sobreprestamo (sube el saldo)", 15, 170, txtSobre, 120, 24, 150)
            UiHelpers.AgregarCampo(dlg, "Motivo (requerido)", 15, 206, txtMotivo, 300, 24, 150)
            Dim lblResumen As New Label() With {.Left = 15, .Top = 250, .Width = 455, .Height = 40,
                .ForeColor = System.Drawing.Color.DimGray}
            Dim refrescar As Action = Sub()
                ' Preview: the extra payment is clamped between 0 and the balance, and the
                ' overdraw is at least 0. A balance of 1000 with 300 paid and 200 overdrawn shows
                ' 900; typing 1500 as payment counts as 1000.
                Dim ab As Decimal = Math.Min(Math.Max(ADecimal(txtAbono.Text), 0D), saldo)
                Dim so As Decimal = Math.Max(ADecimal(txtSobre.Text), 0D)
                lblResumen.Text = "Saldo despues: " & FormatoPos.Moneda(saldo - ab + so)
            End Sub
            AddHandler txtAbono.TextChanged, Sub(s, ev) refrescar()
            AddHandler txtSobre.TextChanged, Sub(s, ev) refrescar()
            refrescar()
            ' Restructure has no DialogResult, so a missing reason or an API error keeps the
            ' dialog open. Only the success path sets OK, which closes it.
            Dim btnOk As New Button() With {.Text = "Reestructurar", .Left = 270, .Top = 335, .Width = 120}
            Dim btnCancelar As New Button() With {.Text = "Cancelar", .Left = 400, .Top = 335, .Width = 75, .DialogResult = DialogResult.Cancel}
            dlg.Controls.AddRange({lblInfo, lblResumen, btnOk, btnCancelar})
            dlg.CancelButton = btnCancelar
            AddHandler btnOk.Click, Sub(s, ev)
                If txtMotivo.Text.Trim() = "" Then
                    MessageBox.Show("El motivo es requerido para reestructurar un prestamo.", dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                Try
                    Dim periodoId As Integer = modNominaUi.IdSeleccionado(cboPeriodo)
                    ' A period id of 0 or less sends Nothing and empty text, leaving the period as
                    ' is. The parsed abono and sobreprestamo values are sent as typed, not the
                    ' clamped preview.
                    ClienteApi.NominaReestructurarPrestamo(Convert.ToInt32(row("id")),
                        If(periodoId > 0, New Integer?(periodoId), Nothing),
                        If(periodoId > 0, cboPeriodo.Text, ""),
                        ADecimal(txtDescuento.Text), ADecimal(txtAbono.Text), ADecimal(txtSobre.Text),
                        txtMotivo.Text.Trim())
                    dlg.DialogResult = DialogResult.OK
                Catch ex As Exception
                    MessageBox.Show(ex.Message, dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Try
            End Sub
            TemaVisual.AplicarTema(dlg)
            ' The grid reloads only after a successful restructure.
            If dlg.ShowDialog(Me) = DialogResult.OK Then Cargar()
        End Using
    End Sub

    ''' <summary>
    ''' Finds the selected employee's deferred discounts and removes one. If there are several, the
    ''' user picks which.
    ''' </summary>
    Private Sub AnularDiferimiento(sender As Object, e As EventArgs)
        Dim row = FilaSeleccionada()
        If row Is Nothing Then Return
        Try
            Dim empId As Integer = Convert.ToInt32(row("empleado_id"))
            ' Searches deferrals from three years back to two years ahead of today, then keeps the
            ' rows whose empleado_id matches the selected loan's employee.
            Dim vigentes = (From r In ClienteApi.NominaPrestamosDiferidos(Date.Today.AddYears(-3), Date.Today.AddYears(2))
                            Where Convert.ToInt32(r("empleado_id")) = empId).ToList()
            If vigentes.Count = 0 Then
                MessageBox.Show("Este empleado no tiene descuentos diferidos vigentes.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            ' With a single match it is used directly. With more, the list order matches opciones,
            ' so the chosen index maps back to vigentes.
            Dim elegido As DataRow = vigentes(0)
            If vigentes.Count > 1 Then
                Dim opciones = vigentes.Select(Function(r) Convert.ToDateTime(r("fecha_inicio")).ToString(FormatoPos.FormatoFecha) & " - " & Convert.ToDateTime(r("fecha_fin")).ToString(FormatoPos.FormatoFecha) & "  " & r("motivo").ToString()).ToList()
                ' -1 means the picker was cancelled, and nothing is removed.
                Dim idx As Integer = ElegirDeLista("Anular diferimiento", "Que diferimiento de " & row("empleado").ToString() & " se anula?", opciones)
                If idx < 0 Then Return
                elegido = vigentes(idx)
            End If
            Dim rango As String = Convert.ToDateTime(elegido("fecha_inicio")).ToString(FormatoPos.FormatoFecha) & " - " & Convert.ToDateTime(elegido("fecha_fin")).ToString(FormatoPos.FormatoFecha)
            If Not modNominaUi.ConfirmarAccion(Me, "Anular diferimiento",
                "Se anula el diferimiento del descuento de " & row("empleado").ToString() & " del periodo " & rango & "." & Environment.NewLine &
                "En la siguiente prenomina de ese periodo el prestamo vuelve a descontar." & Environment.NewLine & Environment.NewLine &
                "Anular el diferimiento?") Then Return
            ClienteApi.NominaQuitarPrestamoDiferido(Convert.ToInt32(elegido("id")))
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' Selector de una opcion de una lista; regresa el indice o -1 al cancelar.
    Private Function ElegirDeLista(titulo As String, pregunta As String, opciones As List(Of String)) As Integer
        ' Lists the options with the first one preselected. OK returns the highlighted index; any
        ' other close returns -1.
        Using dlg As New Form()
            dlg.Text = titulo
            dlg.Width = 520 : dlg.Height = 300
            dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.MaximizeBox = False : dlg.MinimizeBox = False
            Dim lbl As New Label() With {.Text = pregunta, .Left = 15, .Top = 12, .Width = 470}
            Dim lst As New ListBox() With {.Left = 15, .Top = 38, .Width = 470, .Height = 170}
            For Each o In opciones
                lst.Items.Add(o)
            Next
            lst.SelectedIndex = 0
            Dim btnOk As New Button() With {.Text = "Anular este", .Left = 280, .Top = 220, .Width = 110, .DialogResult = DialogResult.OK}
            Dim btnCancelar As New Button() With {.Text = "Cancelar", .Left = 400, .Top = 220, .Width = 85, .DialogResult = DialogResult.Cancel}
            dlg.Controls.AddRange({lbl, lst, btnOk, btnCancelar})
            dlg.AcceptButton = btnOk
            dlg.CancelButton = btnCancelar
            TemaVisual.AplicarTema(dlg)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return -1
            Return lst.SelectedIndex
        End Using
    End Function

    ''' <summary>
    ''' Decimal.TryParse uses the current culture and leaves valor at 0 on failure. Blank or
    ''' non-numeric text such as "abc" therefore yields 0.
    ''' </summary>
    Private Function ADecimal(texto As String) As Decimal
        Dim valor As Decimal
        Decimal.TryParse(texto, valor)
        Return valor
    End Function

    ' Registra a mano el descuento de un periodo (el menor entre el descuento
    ' y el saldo), para descuentos hechos fuera de la prenomina.
    Private Sub RegistrarDescuento(sender As Object, e As EventArgs)
        ' Posts one period's discount by hand as type DESCUENTO, dated today, after the user
        ' confirms.
        Dim row = FilaSeleccionada()
        If row Is Nothing Then Return
        Dim saldo As Decimal = Convert.ToDecimal(row("saldo_pendiente"))
        ' Never takes more than is owed. A discount of 500 on a balance of 300 posts 300 and
        ' leaves 0; a zero result returns without asking.
        Dim importe As Decimal = Math.Min(Convert.ToDecimal(row("monto_descuento")), saldo)
        If importe <= 0D Then Return
        If Not modNominaUi.ConfirmarAccion(Me, "Registrar descuento",
            "Registrar el descuento de " & FormatoPos.Moneda(importe) & " a " & row("empleado").ToString() & "?" & Environment.NewLine & Environment.NewLine &
            "Queda con saldo de " & FormatoPos.Moneda(saldo - importe) & "." & Environment.NewLine &
            "Usalo solo si el descuento se hizo fuera de la prenomina: el cierre de la prenomina ya descuenta por su cuenta.") Then Return
        Try
            ClienteApi.NominaAbonarPrestamo(Convert.ToInt32(row("id")), Date.Today, importe, "DESCUENTO", "Descuento registrado a mano")
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
