''' <summary>
''' Catalogo de cajas: la lista de cajas de todas las sucursales y, a la derecha, la caja elegida
''' (sucursal, codigo, descripcion, almacen, grupo, montos de efectivo y lo que acepta). Guardar da de
''' alta o cambia la caja (POST /api/caja/guardar); lo que esta pantalla no muestra se conserva.
''' </summary>
Public Class CajasForm
    Inherits Form

    ''' <summary>
    ''' Read-only grid with one selected row; each change of selection refills the right-hand panel
    ''' through MostrarSeleccionada.
    ''' </summary>
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .Dock = DockStyle.Fill}
    Private ReadOnly panel As New Panel With {.Dock = DockStyle.Right, .Width = 430, .AutoScroll = True}
    Private ReadOnly cboSucursal As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtCodigo As New TextBox With {.MaxLength = 20}
    Private ReadOnly txtDescripcion As New TextBox With {.MaxLength = 100}
    Private ReadOnly cboAlmacen As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboGrupo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' Two decimals up to 100,000,000. MostrarSeleccionada clamps loaded amounts into 0..Maximum
    ''' because assigning an out-of-range Value to a NumericUpDown throws.
    ''' </summary>
    Private ReadOnly numEfectivoPermitido As New NumericUpDown With {.DecimalPlaces = 2, .Maximum = 100000000D, .ThousandsSeparator = True}
    Private ReadOnly numEfectivoMinimo As New NumericUpDown With {.DecimalPlaces = 2, .Maximum = 100000000D, .ThousandsSeparator = True}
    Private ReadOnly numFondoFijo As New NumericUpDown With {.DecimalPlaces = 2, .Maximum = 100000000D, .ThousandsSeparator = True}
    Private ReadOnly txtImpresora As New TextBox
    ' Las banderas que se editan: columna del catalogo, propiedad de la solicitud y su casilla.
    Private ReadOnly banderas As New List(Of (Columna As String, Propiedad As String, Casilla As CheckBox))
    ''' <summary>
    ''' 0 means a new caja. Guardar sends it as Id and replaces it with the id the server returns.
    ''' </summary>
    Private cajaId As Integer
    ''' <summary>
    ''' The caja's row as loaded from the catalog. Guardar copies from it every value this screen
    ''' does not edit. It is Nothing while a new caja is being captured.
    ''' </summary>
    Private filaActual As DataRow

    Public Sub New()
        Text = "Cajas"
        ClientSize = New Size(1200, 700)
        StartPosition = FormStartPosition.CenterParent
        ' y is the running top of the next field: 34 pixels per field, and 38 after the printer so
        ' the checkboxes start lower.
        Dim y = 12
        UiHelpers.AgregarCampo(panel, "Sucursal", 12, y, cboSucursal, 290) : y += 34
        UiHelpers.AgregarCampo(panel, "Codigo", 12, y, txtCodigo, 140) : y += 34
        UiHelpers.AgregarCampo(panel, "Descripcion", 12, y, txtDescripcion, 290) : y += 34
        UiHelpers.AgregarCampo(panel, "Almacen", 12, y, cboAlmacen, 290) : y += 34
        UiHelpers.AgregarCampo(panel, "Grupo", 12, y, cboGrupo, 160) : y += 34
        UiHelpers.AgregarCampo(panel, "Efectivo permitido", 12, y, numEfectivoPermitido, 140) : y += 34
        UiHelpers.AgregarCampo(panel, "Efectivo minimo", 12, y, numEfectivoMinimo, 140) : y += 34
        UiHelpers.AgregarCampo(panel, "Fondo fijo", 12, y, numFondoFijo, 140) : y += 34
        UiHelpers.AgregarCampo(panel, "Impresora de tickets", 12, y, txtImpresora, 240) : y += 38
        ' A caja whose grupo is not one of these fixed values is shown as MOSTRADOR.
        cboGrupo.Items.AddRange({"MOSTRADOR", "TACTIL", "WEB", "REMISIONES", "TESORERIA"})
        Dim i = 0
        ' Each tuple holds the catalog column (read by Si), the exact GuardarCajaRequestDTO
        ' property name that Guardar sets by reflection, and the checkbox text. The property name
        ' must match the DTO exactly.
        For Each b In {("activo", "Activo", "Activa"), ("cobra", "Cobra", "Cobra (si no, solo toma pedidos)"),
                       ("cobranza_cxc", "AceptaCobranzaCxC", "Cobranza de clientes"), ("devoluciones", "AceptaDevoluciones", "Devoluciones"),
                       ("gastos", "AceptaGastos", "Gastos"), ("pago_proveedores", "AceptaPagoProveedores", "Pago a proveedores"),
                       ("mermas", "AceptaMermas", "Mermas"), ("precios", "AceptaPrecios", "Cambia precios"),
                       ("compras", "AceptaCompras", "Compras"), ("credito", "VendeACredito", "Vende a credito"),
                       ("bascula", "UsaBascula", "Usa bascula"), ("solo_efectivo", "SoloEfectivo", "Solo efectivo"),
                       ("modo_rapido", "ModoRapido", "Modo rapido"), ("exige_autorizacion", "ExigeAutorizacionCambioPrecio", "Autorizar cambio de precio")}
            ' Two columns 200 pixels apart, 28 pixels per row: i=0 goes left and i=1 goes right on
            ' the same row, while i=2 starts the next row.
            Dim chk As New CheckBox With {.Text = b.Item3, .AutoSize = True, .Left = 12 + (i Mod 2) * 200, .Top = y + (i \ 2) * 28}
            panel.Controls.Add(chk)
            banderas.Add((b.Item1, b.Item2, chk))
            i += 1
        Next
        ' Rounds the rows up. With these 14 flags, (14+1)\2 = 7 rows, so y advances 7*28+12 = 208
        ' pixels before the buttons.
        y += ((i + 1) \ 2) * 28 + 12
        Dim btnNueva As New Button With {.Text = "Nueva", .Left = 12, .Top = y, .Width = 120, .Height = 36}
        Dim btnGuardar As New Button With {.Text = "Guardar", .Left = 140, .Top = y, .Width = 120, .Height = 36}
        AddHandler btnNueva.Click, Sub() Nueva()
        AddHandler btnGuardar.Click, Sub() Guardar()
        panel.Controls.AddRange({btnNueva, btnGuardar})
        ' The almacen list always follows the chosen branch, so setting the sucursal reloads the
        ' almacenes.
        AddHandler cboSucursal.SelectedIndexChanged, Sub() CargarAlmacenes()
        AddHandler grid.SelectionChanged, Sub() MostrarSeleccionada()
        Controls.Add(grid)
        Controls.Add(panel)
        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("sucursal", "Sucursal", 140), SelectorColumnasGrid.ColumnaVisible("codigo", "Codigo", 90),
            SelectorColumnasGrid.ColumnaVisible("descripcion", "Descripcion", 180), SelectorColumnasGrid.ColumnaVisible("grupo", "Grupo", 100),
            SelectorColumnasGrid.ColumnaVisible("almacen", "Almacen", 130), SelectorColumnasGrid.ColumnaVisible("activo", "Activa", 60),
            SelectorColumnasGrid.ColumnaOpcional("efectivo_permitido", "Efectivo permitido", 110), SelectorColumnasGrid.ColumnaOpcional("fondo_fijo", "Fondo fijo", 90))
        ' Branches load before Cargar so the first selected row can set its sucursal. If they
        ' fail, the screen still opens, but Guardar refuses until a branch is selected.
        Try
            Dim sucursales = ClienteApi.ObtenerSucursalesConAcceso()
            cboSucursal.DisplayMember = "nombre"
            cboSucursal.ValueMember = "id"
            cboSucursal.DataSource = sucursales
        Catch ex As Exception
            MessageBox.Show("No se pudieron leer las sucursales: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' seleccionar is the id of the caja to reselect after a reload, and Guardar passes the saved
    ''' id. With 0, nothing is reselected, and an empty catalog starts a new caja.
    ''' </summary>
    Private Sub Cargar(Optional seleccionar As Integer = 0)
        Try
            grid.DataSource = ClienteApi.ObtenerCajasCatalogo()
        Catch ex As Exception
            MessageBox.Show("No se pudieron leer las cajas: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' The id columns are only hidden: MostrarSeleccionada and Guardar still read them from the
        ' row.
        For Each c As DataGridViewColumn In grid.Columns
            If {"id", "sucursal_id", "moneda_id", "almacen_id"}.Contains(c.Name) Then c.Visible = False
        Next
        If seleccionar = 0 Then
            If grid.Rows.Count = 0 Then Nueva()
            Return
        End If
        For Each r As DataGridViewRow In grid.Rows
            ' Setting CurrentCell fires SelectionChanged, which refills the panel and filaActual
            ' from the freshly loaded row. An id that is not found leaves the selection as it is.
            If CInt(r.Cells("id").Value) = seleccionar Then grid.CurrentCell = r.Cells("codigo") : Exit For
        Next
    End Sub

    Private Sub CargarAlmacenes()
        ' While the combo is being bound, SelectedValue may not be an Integer yet; that case
        ' counts as 0 and loads nothing.
        Dim sucursalId = If(TypeOf cboSucursal.SelectedValue Is Integer, CInt(cboSucursal.SelectedValue), 0)
        If sucursalId = 0 Then Return
        Try
            cboAlmacen.DisplayMember = "nombre"
            cboAlmacen.ValueMember = "id"
            cboAlmacen.DataSource = ClienteApi.ObtenerAlmacenesPorSucursal(sucursalId)
        Catch ex As Exception
            ' On failure the almacen list is emptied, and Guardar then sends AlmacenId as Nothing.
            cboAlmacen.DataSource = Nothing
        End Try
    End Sub

    Private Sub MostrarSeleccionada()
        ' With no current row (an empty grid, for example), the panel keeps what it had.
        Dim fila = TryCast(grid.CurrentRow?.DataBoundItem, DataRowView)?.Row
        If fila Is Nothing Then Return
        filaActual = fila
        cajaId = CInt(fila("id"))
        ' The sucursal goes first because its SelectedIndexChanged reloads the almacenes, so the
        ' almacen_id set next can be found. An almacen_id of 0 leaves whatever the reload
        ' selected.
        cboSucursal.SelectedValue = CInt(fila("sucursal_id"))
        txtCodigo.Text = CStr(fila("codigo"))
        txtDescripcion.Text = Convert.ToString(fila("descripcion"))
        If CInt(fila("almacen_id")) > 0 Then cboAlmacen.SelectedValue = CInt(fila("almacen_id"))
        cboGrupo.SelectedItem = If(cboGrupo.Items.Contains(Convert.ToString(fila("grupo"))), Convert.ToString(fila("grupo")), "MOSTRADOR")
        ' A stored -5 shows as 0, and an amount above 100,000,000 shows as the maximum.
        numEfectivoPermitido.Value = Math.Min(numEfectivoPermitido.Maximum, Math.Max(0D, Monto(fila, "efectivo_permitido")))
        numEfectivoMinimo.Value = Math.Min(numEfectivoMinimo.Maximum, Math.Max(0D, Monto(fila, "efectivo_minimo")))
        numFondoFijo.Value = Math.Min(numFondoFijo.Maximum, Math.Max(0D, Monto(fila, "fondo_fijo")))
        txtImpresora.Text = Convert.ToString(fila("impresora_tickets"))
        For Each b In banderas
            ' A checkbox is ticked only when its column holds the text "Si".
            b.Casilla.Checked = Si(fila, b.Columna)
        Next
    End Sub

    ''' <summary>
    ''' DBNull converts to an empty string, so a null, a missing column or any other text gives
    ''' False.
    ''' </summary>
    Private Shared Function Si(fila As DataRow, columna As String) As Boolean
        Return fila.Table.Columns.Contains(columna) AndAlso Convert.ToString(fila(columna)) = "Si"
    End Function

    ''' <summary>
    ''' A missing column or a null gives 0 instead of an exception.
    ''' </summary>
    Private Shared Function Monto(fila As DataRow, columna As String) As Decimal
        If Not fila.Table.Columns.Contains(columna) OrElse IsDBNull(fila(columna)) Then Return 0D
        Return Convert.ToDecimal(fila(columna))
    End Function

    ''' <summary>
    ''' Returns Nothing rather than an empty string for a null row, a missing column or DBNull, so
    ''' Guardar can send those fields as null. It also accepts a Nothing row, unlike Si and Monto.
    ''' </summary>
    Private Shared Function Texto(fila As DataRow, columna As String) As String
        If fila Is Nothing OrElse Not fila.Table.Columns.Contains(columna) OrElse IsDBNull(fila(columna)) Then Return Nothing
        Return Convert.ToString(fila(columna))
    End Function

    ''' <summary>
    ''' Puts the panel in new-caja state. cajaId 0 tells the server to create the caja, and only
    ''' Activa and Cobra start ticked.
    ''' </summary>
    Private Sub Nueva()
        filaActual = Nothing
        cajaId = 0
        grid.ClearSelection()
        txtCodigo.Clear()
        txtDescripcion.Clear()
        txtImpresora.Clear()
        cboGrupo.SelectedItem = "MOSTRADOR"
        numEfectivoPermitido.Value = 0D
        numEfectivoMinimo.Value = 0D
        numFondoFijo.Value = 0D
        For Each b In banderas
            b.Casilla.Checked = b.Columna = "activo" OrElse b.Columna = "cobra"
        Next
        ' The main branch becomes the default only when the branch list loaded and a main branch
        ' is known.
        If cboSucursal.Items.Count > 0 AndAlso Sesion.SucursalPrincipalID > 0 Then cboSucursal.SelectedValue = Sesion.SucursalPrincipalID
        txtCodigo.Focus()
    End Sub

    ''' <summary>
    ''' Checks the sucursal, then the codigo, then the descripcion, and focuses the first missing
    ''' one.
    ''' </summary>
    Private Sub Guardar()
        If Not TypeOf cboSucursal.SelectedValue Is Integer Then
            MessageBox.Show("Selecciona la sucursal de la caja.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            cboSucursal.Focus()
            Return
        End If
        If txtCodigo.Text.Trim() = "" Then
            MessageBox.Show("Captura el codigo de la caja.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtCodigo.Focus()
            Return
        End If
        If txtDescripcion.Text.Trim() = "" Then
            MessageBox.Show("Captura la descripcion de la caja.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtDescripcion.Focus()
            Return
        End If
        ' With f Nothing (a new caja), the fields this screen does not edit go out as false, 0, an
        ' empty string or Nothing, and AnchoTicket goes out as 40. An existing caja sends its own
        ' values; a row without ancho_ticket gives 0, because Monto returns 0.
        Dim f = filaActual
        ' Lo que la pantalla no edita se manda como lo tiene la caja (o su valor de alta).
        Dim req As New GuardarCajaRequestDTO With {
            .Id = cajaId, .SucursalId = CInt(cboSucursal.SelectedValue), .Codigo = txtCodigo.Text.Trim(), .Descripcion = txtDescripcion.Text.Trim(),
            .MonedaId = If(f IsNot Nothing AndAlso CInt(f("moneda_id")) > 0, CType(CInt(f("moneda_id")), Integer?), Nothing),
            .AlmacenId = If(TypeOf cboAlmacen.SelectedValue Is Integer, CType(CInt(cboAlmacen.SelectedValue), Integer?), Nothing),
            .Grupo = CStr(If(cboGrupo.SelectedItem, "MOSTRADOR")), .ImpresoraTickets = txtImpresora.Text.Trim(),
            .EfectivoPermitido = numEfectivoPermitido.Value, .EfectivoMinimo = numEfectivoMinimo.Value, .FondoFijo = numFondoFijo.Value,
            .RecordatorioRetiroActivo = f IsNot Nothing AndAlso Si(f, "recordatorio_activo"),
            .RecordatorioRetiroMonto = If(f Is Nothing, 0D, Monto(f, "recordatorio_retiro_monto")),
            .RecordatorioRetiroRestrictivo = f IsNot Nothing AndAlso Si(f, "recordatorio_restrictivo"),
            .PagareBeneficiario = If(Texto(f, "pagare_beneficiario"), ""), .Modulo = If(Texto(f, "modulo"), ""),
            .AutoApertura = f IsNot Nothing AndAlso Si(f, "auto_apertura"), .AutoCierre = f IsNot Nothing AndAlso Si(f, "auto_cierre"),
            .HoraAutoCierre = Texto(f, "hora_auto_cierre"), .AnchoTicket = If(f Is Nothing, 40, CInt(Monto(f, "ancho_ticket"))),
            .ModoKiosco = f IsNot Nothing AndAlso Si(f, "modo_kiosco"), .ModoTickets = Texto(f, "modo_tickets"), .EquipoTurno = Texto(f, "equipo_turno"),
            .CompraTipo = Texto(f, "compra_tipo"), .FormatoFactura = Texto(f, "formato_factura")}
        ' These six are set only for an existing caja; a new one sends the DTO's own defaults.
        If f IsNot Nothing Then
            req.MuestraReorden = Si(f, "muestra_reorden")
            req.ExigeCancelarMovimiento = Si(f, "exige_cancelar_movimiento")
            req.PideSurtidor = Si(f, "pide_surtidor")
            req.AceptaPrecioMargen = Si(f, "precio_margen")
            req.MuestraExistencia = Si(f, "muestra_existencia")
            req.MuestraEsperadoCierre = Si(f, "muestra_esperado")
        End If
        ' Runs after the initializer, so the ticked checkboxes are what is sent for these 14
        ' properties.
        For Each b In banderas
            GetType(GuardarCajaRequestDTO).GetProperty(b.Propiedad).SetValue(req, b.Casilla.Checked)
        Next
        Try
            ' GuardarCaja returns the caja's id, which is the new id after a creation. Cargar then
            ' reselects it, which also refreshes filaActual. On an error, the edits stay on screen
            ' and cajaId keeps its value.
            cajaId = ClienteApi.GuardarCaja(req)
            Cargar(cajaId)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
