' Shows a server-side list of fiscal documents, either tickets with their invoice or customer
' payment receipts, for a date range, branch and register, and lets the user act on the selected
' one. The constructor builds the layout, fills the branch and register combos and then calls
' Cargar once. Cargar puts the fetched table into `vista` and calls Filtrar, which applies the
' status and search filters in memory and then calls AlElegir to enable the buttons from the
' selected row's `cfdi_estatus`. Each action checks that status again, calls ClienteApi and ends
' in RecargarEn, which reloads and reselects the same document id. The `cargando` flag stops loads
' while combos are rebound, and `cajaFijaId` locks the branch and register.
Partial Public Class ConsultaCfdiForm
    Inherits Form

    ''' <summary>
    ''' True while CargarSucursales or CargarCajas rebinds a combo, so the SelectedIndexChanged
    ''' handlers that call Cargar return at once instead of querying the server for every
    ''' intermediate selection.
    ''' </summary>
    Private cargando As Boolean
    ''' <summary>
    ''' Id of the last stamped row whose print format was suggested; starts at 0. AlElegir runs
    ''' after every Filtrar, so without this check each refilter would overwrite a format the user
    ''' had just picked for the same row.
    ''' </summary>
    Private idSugerido As Long = 0
    ''' <summary>
    ''' Set only here. When it has a value, the register and branch combos are forced and disabled,
    ''' "sin pedir" starts checked, and it counts as permission for the stamping and email buttons.
    ''' </summary>
    Private ReadOnly cajaFijaId As Integer?

    Public Sub New(Optional cajaFijaId As Integer? = Nothing)
        Me.cajaFijaId = cajaFijaId
        ' Checked before Construir attaches CheckedChanged, so this doesn't start a load; the
        ' single real load is the Cargar at the end.
        If cajaFijaId.HasValue Then chkSinPedir.Checked = True
        Text = "Panel de facturas"
        StartPosition = FormStartPosition.CenterScreen
        Dim area = Screen.PrimaryScreen.WorkingArea
        ' The window is clamped to the working area. On a 1366×728 area the size becomes 1366×728
        ' and the minimum becomes 980×640.
        Size = New Size(Math.Min(1500, area.Width), Math.Min(880, area.Height))
        MinimumSize = New Size(Math.Min(980, area.Width), Math.Min(640, area.Height))
        ' Construir must run first: CargarSucursales binds combos whose change handlers it
        ' attaches, and those handlers are held off by `cargando`.
        Construir()
        CargarSucursales()

        TemaVisual.AplicarTema(Me)
        ' Cargar is handed over as the callback to run when changes arrive, so the list reloads
        ' with the current filters.
        CambiosEnVivo.Vincular(Me, AddressOf Cargar, Nothing)
        Cargar()
    End Sub

    Private Sub Construir()
        ' ===== Parte de arriba: el recuadro de búsqueda y el de la factura elegida =====
        Dim angosto = ClientSize.Width < 1350
        Dim gbTicket As New GroupBox() With {.Text = "Buscar", .Left = 12, .Top = 8,
                                             .Width = 700, .Height = 140, .Anchor = AnchorStyles.Top Or AnchorStyles.Left}
        Controls.Add(gbTicket)
        ' El rango arranca en el primer día del mes y llega a hoy.
        dtpDesde.Value = New Date(Date.Today.Year, Date.Today.Month, 1)
        dtpHasta.Value = Date.Today
        UiHelpers.AgregarCampo(gbTicket, "Desde", 12, 26, dtpDesde, 120, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(gbTicket, "Hasta", 250, 26, dtpHasta, 120, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(gbTicket, "Sucursal", 12, 62, cboSucursal, 150, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(gbTicket, "Caja", 252, 62, cboCaja, 100, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        cboEstado.Items.Add("(todos)")
        For Each est In PanelFacturasPos.Estados
            cboEstado.Items.Add(PanelFacturasPos.EstadoLegible(est))
        Next
        cboEstado.SelectedIndex = 0
        UiHelpers.AgregarCampo(gbTicket, "Estado", 472, 62, cboEstado, 140, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' Dates, branch, register and "sin pedir" are sent to the server, so changing them
        ' reloads. Status and the search box only refilter the table already in memory.
        AddHandler dtpDesde.ValueChanged, Sub() Cargar()
        AddHandler dtpHasta.ValueChanged, Sub() Cargar()
        ' The register list depends on the branch, so it is rebuilt first. CargarCajas raises
        ' `cargando`, so the register combo's own change doesn't load; then one Cargar runs.
        AddHandler cboSucursal.SelectedIndexChanged, Sub()
                                                         CargarCajas()
                                                         Cargar()
                                                     End Sub
        AddHandler cboCaja.SelectedIndexChanged, Sub() Cargar()
        AddHandler cboEstado.SelectedIndexChanged, Sub() Filtrar()
        ' The search box comes back from AgregarBusqueda with Filtrar as its callback; Filtrar
        ' reads `txtBuscar` with a null check because it can run before this assignment.
        txtBuscar = PanelModulo.AgregarBusqueda(gbTicket, 12, 98, grid, AddressOf Filtrar, 300, "Buscar")
        chkSinPedir.Location = New Point(372, 100)
        gbTicket.Controls.Add(chkSinPedir)
        AddHandler chkSinPedir.CheckedChanged, Sub() Cargar()

        ' Qué muestra el panel: los documentos con factura pedida (facturas, ventas,
        ' créditos) o los COBROS de clientes (recibos que cubren parcialidades). Cuando
        ' ve cobros, "Sin factura pedida" no aplica (todo cobro se factura aparte).
        cboVista.Items.AddRange(New Object() {"Tickets", "Cobros"})
        ' Index 0 is "Tickets" and 1 is "Cobros". Cargar sends `SelectedIndex = 1` as the flag
        ' that asks the server for payments.
        cboVista.SelectedIndex = 0
        UiHelpers.AgregarCampo(gbTicket, "Ver", 472, 26, cboVista, 140, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        AddHandler cboVista.SelectedIndexChanged, Sub()
                                                      ' In the "Cobros" view the checkbox is only
                                                      ' disabled. It keeps its checked value, and Cargar
                                                      ' still sends that value.
                                                      chkSinPedir.Enabled = (cboVista.SelectedIndex = 0)
                                                      Cargar()
                                                  End Sub

        ' ===== La factura elegida: al lado del recuadro de búsqueda =====
        Dim gbFactura As New GroupBox() With {.Text = "La factura elegida", .Left = If(angosto, 12, 724), .Top = If(angosto, 154, 8),
                                              .Width = If(angosto, ClientSize.Width - 24, ClientSize.Width - 700 - 36), .Height = If(angosto, 134, 140),
                                              .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(gbFactura)
        Dim flBotones As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = True, .Padding = New Padding(4, 2, 4, 2)}
        gbFactura.Controls.Add(flBotones)
        ' All eleven buttons get the same size and margin first; the trace button is widened
        ' afterwards to fit its caption.
        For Each b As Control In New Button() {btnTimbrar, btnPartes, btnUso, btnCliente, btnMostrar,
                                               btnImprimir, btnCorreo, btnRastro, btnSustituir, btnCancelar, btnSat}
            b.Width = 120 : b.Height = 30 : b.Margin = New Padding(3)
        Next
        btnRastro.Width = 170
        cboFormato.Width = 120 : cboFormato.Margin = New Padding(3, 6, 3, 3)
        ' Only decides which buttons are placed. AlElegir still sets Enabled on buttons that
        ' weren't added, and F8/F9 check this same value so keys can't reach hidden actions.
        Dim puedeFacturar = Sesion.TienePermiso("fisFacturarCapturados") OrElse cajaFijaId.HasValue
        If puedeFacturar Then
            flBotones.Controls.AddRange(New Control() {btnTimbrar, btnPartes, btnUso, btnCliente})
        End If
        flBotones.Controls.Add(btnMostrar)
        flBotones.Controls.AddRange(New Control() {cboFormato, btnImprimir})
        If Sesion.TienePermiso("fisEnviarCfdiCorreo") OrElse cajaFijaId.HasValue Then flBotones.Controls.Add(btnCorreo)
        flBotones.Controls.Add(btnRastro)
        ' Cancel, substitute and SAT check depend only on this permission; a fixed register does
        ' not grant them.
        If Sesion.TienePermiso("fisCancelarCfdi") Then
            flBotones.Controls.AddRange(New Control() {btnSustituir, btnCancelar, btnSat})
        End If
        AddHandler btnTimbrar.Click, Sub() Timbrar()
        AddHandler btnPartes.Click, Sub() FacturarEnPartes()
        AddHandler btnUso.Click, Sub() CambiarUso()
        AddHandler btnCliente.Click, Sub() CambiarCliente()
        AddHandler btnMostrar.Click, Sub() Mostrar()
        AddHandler btnImprimir.Click, Sub() Imprimir()
        AddHandler btnCorreo.Click, Sub() EnviarPorCorreo()
        AddHandler btnRastro.Click, Sub() VerRastro()
        AddHandler btnCancelar.Click, Sub() CancelarCfdi()
        AddHandler btnSustituir.Click, Sub() SustituirCfdi()
        AddHandler btnSat.Click, Sub() VerificarEstatus()

        ' F9 cambia el uso; F8 cambia el cliente: el flujo rápido de un ticket sin factura
        ' pedida es Mostrar → F8 → buscar por RFC → poner el uso → Timbrar.
        KeyPreview = True
        ' KeyPreview lets the form see F8/F9 before the grid consumes them. SuppressKeyPress keeps
        ' the key from also reaching the focused control.
        AddHandler KeyDown, Sub(s, e)
                                If e.KeyCode = Keys.F9 AndAlso puedeFacturar Then
                                    e.SuppressKeyPress = True
                                    CambiarUso()
                                End If
                                If e.KeyCode = Keys.F8 AndAlso puedeFacturar Then
                                    e.SuppressKeyPress = True
                                    CambiarCliente()
                                End If
                            End Sub

        ' ===== Parte de abajo: la rejilla grande para explorar (en angosto la rejilla
        ' arranca más abajo para no chocarle a los dos recuadros) =====
        Dim yRejilla = If(angosto, 296, 158)
        ' The grid takes the rest of the client area: with a 1484×841 client area and the wide
        ' layout it starts at 158 and is 1460×671.
        grid.SetBounds(12, yRejilla, ClientSize.Width - 24, ClientSize.Height - yRejilla - 12)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.DataSource = vista
        Controls.Add(grid)
        ' Most columns are declared with ColumnaVisible; cobro_importe and uuid are declared with
        ' ColumnaOpcional.
        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("fecha", "Fecha", 130),
            SelectorColumnasGrid.ColumnaVisible("folio", "Folio", 90),
            SelectorColumnasGrid.ColumnaVisible("tipo", "Tipo", 160),
            SelectorColumnasGrid.ColumnaVisible("cliente", "Cliente", 240),
            SelectorColumnasGrid.ColumnaVisible("total", "Total", 110),
            SelectorColumnasGrid.ColumnaVisible("estado", "Estado", 160),
            SelectorColumnasGrid.ColumnaVisible("ultima_impresion", "Impresa", 130),
            SelectorColumnasGrid.ColumnaVisible("impresiones", "Veces", 55),
            SelectorColumnasGrid.ColumnaVisible("ultimo_envio", "Enviada", 130),
            SelectorColumnasGrid.ColumnaVisible("envios", "Envíos", 55),
            SelectorColumnasGrid.ColumnaVisible("enviado_a", "Enviada a", 260),
            SelectorColumnasGrid.ColumnaVisible("observaciones", "Observaciones", 380),
            SelectorColumnasGrid.ColumnaVisible("uso_cfdi", "Uso CFDI", 70),
            SelectorColumnasGrid.ColumnaVisible("metodo", "Método", 60),
            SelectorColumnasGrid.ColumnaVisible("forma_pago", "Forma de pago", 150),
            SelectorColumnasGrid.ColumnaVisible("cobro_folio", "Cobro", 90),
            SelectorColumnasGrid.ColumnaOpcional("cobro_importe", "Importe del cobro", 110),
            SelectorColumnasGrid.ColumnaVisible("cobro_forma", "Forma del cobro", 130),
            SelectorColumnasGrid.ColumnaVisible("sucursal", "Sucursal", 130),
            SelectorColumnasGrid.ColumnaOpcional("uuid", "UUID", 260))
        ' Sólo internas del panel: el estado lo muestra la columna "estado" legible.
        SelectorColumnasGrid.NuncaOfrecer(grid, Internas)
        ' Each rebind can bring the internal columns back visible, so they are hidden again every
        ' time binding completes. Contains skips columns the returned table doesn't have.
        AddHandler grid.DataBindingComplete, Sub()
                                                 For Each c In Internas
                                                     If grid.Columns.Contains(c) Then grid.Columns(c).Visible = False
                                                 Next
                                             End Sub
        ' El pie lleva el resumen de lo que se ve (por estado y total).
        PanelModulo.MostrarResumen(grid, "estado", "total")
        ConteoGrid.FijarSustantivo(grid, "facturas")
        ConteoGrid.Mostrar(grid, False)
        AddHandler grid.SelectionChanged, Sub() AlElegir()
        AddHandler grid.CellDoubleClick, Sub(s, e)
                                             ' A double-click on the header row gives a row index
                                             ' of −1 and is ignored.
                                             If e.RowIndex < 0 Then Exit Sub
                                             ' Doble clic en un pendiente que se puede corregir lo abre
                                             ' para corregirlo; los demás se muestran en pantalla.
                                             If Clave(Fila()) = "PENDIENTE" AndAlso Corregir() Then Exit Sub
                                             Mostrar()
                                         End Sub
    End Sub

    ' Cajas de la sucursal para el filtro; "(todas)" es el vacío; al abrir normal no
    ' viene ninguna. Con caja fija (el capturista) se fuerza y se bloquea.
    Private Sub CargarCajas()
        ' The caller's flag is saved and restored rather than reset to False. When this runs
        ' inside another guarded step, that step's suppression isn't lifted early.
        Dim cargandoAntes = cargando
        cargando = True
        Try
            Dim cajas As New DataTable()
            cajas.Columns.Add("id", GetType(Integer))
            cajas.Columns.Add("nombre", GetType(String))
            ' Id 0 stands for "(todas)"; CajaElegida maps any value ≤ 0 to Nothing, meaning no
            ' register filter.
            cajas.Rows.Add(0, "(todas)")
            Dim sucId = SucursalElegida()
            If sucId.HasValue Then
                ' If the register lookup fails, the combo keeps only "(todas)" and the panel still
                ' loads for the whole branch.
                Try
                    For Each c In ClienteApi.ObtenerCajasSucursal(sucId.Value)
                        ' A register with a blank description is shown by its code instead.
                        cajas.Rows.Add(c.Id, If(String.IsNullOrWhiteSpace(c.Descripcion), c.Codigo, c.Descripcion))
                    Next
                Catch
                End Try
            End If
            ' DataSource is set before ValueMember. In between, SelectedValue can be the
            ' DataRowView itself, which CajaElegida treats as no selection.
            cboCaja.DataSource = cajas
            cboCaja.DisplayMember = "nombre"
            cboCaja.ValueMember = "id"
            If cajaFijaId.HasValue Then
                ' The combo is disabled so it can't be changed. CajaElegida returns `cajaFijaId`
                ' directly anyway, whatever the combo shows.
                cboCaja.SelectedValue = cajaFijaId.Value
                cboCaja.Enabled = False
            End If
        Finally
            cargando = cargandoAntes
        End Try
    End Sub

    Private Function CajaElegida() As Integer?
        ' A fixed register always wins over the combo.
        If cajaFijaId.HasValue Then Return cajaFijaId
        Dim v = cboCaja.SelectedValue
        ' Nothing, DBNull or a DataRowView (seen before ValueMember is set) all mean no register
        ' filter.
        If v Is Nothing OrElse IsDBNull(v) OrElse TypeOf v Is DataRowView Then Return Nothing
        Dim id = Convert.ToInt32(v)
        ' 0 from "(todas)" or any negative becomes Nothing; 7 stays 7.
        Return If(id <= 0, CType(Nothing, Integer?), id)
    End Function

    ' La sucursal cuyas cajas se ofrecen en el filtro; Nothing si está en "(todas)".
    Private Function SucursalElegida() As Integer?
        Dim val = cboSucursal.SelectedValue
        ' Same rules as CajaElegida: no value, DBNull or a DataRowView mean "all branches", and id
        ' 0 from "(todas)" becomes Nothing.
        If val Is Nothing OrElse IsDBNull(val) OrElse TypeOf val Is DataRowView Then Return Nothing
        Dim id = Convert.ToInt32(val)
        Return If(id <= 0, CType(Nothing, Integer?), id)
    End Function

    ''' <summary>Sucursal default permitida y todas las demás que el usuario puede ver.</summary>
    Private Sub CargarSucursales()
        ' Set without saving the previous value, and reset to False in Finally even on failure, so
        ' a later Cargar isn't blocked for good.
        cargando = True
        Try

            Dim sucursales As New DataTable()
            sucursales.Columns.Add("id", GetType(Integer))
            sucursales.Columns.Add("nombre", GetType(String))
            sucursales.Rows.Add(0, "(todas)")

            ' The full branch catalog is fetched, then reduced to the branches the session may
            ' see.
            Dim todas = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
            For Each row As DataRow In todas.Rows
                ' Branches the session can't see are skipped, so they never appear in the filter.
                If Not Sesion.PuedeVerSucursal(row("id")) Then Continue For
                sucursales.Rows.Add(Convert.ToInt32(row("id")), row("nombre").ToString())
            Next

            cboSucursal.DataSource = sucursales
            cboSucursal.DisplayMember = "nombre"
            cboSucursal.ValueMember = "id"
            If cajaFijaId.HasValue Then
                ' El capturista sólo ve su sucursal: fija, no se elige otra.
                cboSucursal.SelectedValue = Sesion.SucursalPrincipalID
                cboSucursal.Enabled = False
            End If
        Finally
            ' CargarCajas saves and restores the flag itself, so loads stay suppressed while it
            ' rebuilds registers; the constructor's Cargar does the load.
            cargando = False
        End Try
        ' La sucursal quedó fijada: las cajas salen de ella (o de "(todas)" = ninguna).
        CargarCajas()

    End Sub

    ''' <summary>Documentos del rango, según el filtro de sucursal; la tabla queda en memoria y
    ''' el buscador filtra ahí mismo, sin releer al servidor.</summary>
    Private Sub Cargar()
        ' Returns during combo rebinds; the code that rebinds then triggers its own load.
        If cargando Then Return
        Try
            ' Only the date parts of the pickers are sent, so the range covers whole days. The
            ' trailing flag asks for payments when "Cobros" is chosen.
            Dim tabla = ClienteApi.ObtenerPanelFacturas(
            SucursalElegida(), "", dtpDesde.Value.Date, dtpHasta.Value.Date,
            chkSinPedir.Checked, CajaElegida(), cboVista.SelectedIndex = 1)
            ' The whole table is replaced; Filtrar then reapplies the status and search filters to
            ' the new rows.
            vista.DataSource = tabla
            Filtrar()
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo consultar el panel de facturas: " & ex.Message,
                        Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>Estado + buscador libre sobre columnas comunes de venta y de cobro. El
    ''' buscador filtra en memoria (todos los documentos del rango ya están cargados).</summary>
    Private Sub Filtrar()
        ' Before the first successful load there is no DataTable, so there is nothing to filter.
        If Not TypeOf vista.DataSource Is DataTable Then Return
        Dim filtros As New List(Of String)()
        If cboEstado.SelectedIndex > 0 Then
            ' The filter uses the raw code in `cfdi_estatus`; the combo only shows readable names.
            filtros.Add($"cfdi_estatus = '{PanelFacturasPos.Estados(cboEstado.SelectedIndex - 1)}'")
        End If
        ' Quotes are doubled for the filter's string literal, and `[`, `%` and `*` are wrapped in
        ' brackets so LIKE takes them literally: "50%" becomes "50[%]", "O'Hara" becomes
        ' "O''Hara".
        Dim texto = (If(txtBuscar?.Text, "")).Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        If texto <> "" Then
            ' El término se busca en todas estas columnas a la vez.
            filtros.Add("(" & String.Join(" OR ",
            {"folio", "cliente", "tipo", "sucursal", "uuid",
             "uso_cfdi", "estado", "forma_pago"}.Select(Function(c) $"{c} LIKE '%{texto}%'")) & ")")
        End If
        ' With no conditions the filter is an empty string, which shows every row.
        vista.Filter = String.Join(" AND ", filtros)
        PanelModulo.RefrescarResumen(grid)
        ' El cambio de vista dispara el SelectionChanged de la rejilla, pero al vaciarse
        ' (o repoblarse) puede no alcanzar a actualizar los botones. Se reconcilian
        ' aquí, al final del filtro, con la fila que quedó elegida.
        AlElegir()
    End Sub

    Private Function Fila() As DataRow
        ' Nothing when the grid has no current row, for example after a filter leaves it empty.
        Dim v = TryCast(grid.CurrentRow?.DataBoundItem, DataRowView)
        Return v?.Row
    End Function
    Private Shared Function Clave(f As DataRow) As String
        ' No row gives an empty string, so every status comparison fails and status-bound buttons
        ' turn off.
        Return If(f Is Nothing, "", Convert.ToString(f("cfdi_estatus")))
    End Function
    ''' <summary>El ID real del documento (viene en una columna oculta).</summary>
    Private Shared Function IdDe(f As DataRow) As Long
        ' Every caller checks for a missing row first, directly or through Clave.
        Return Convert.ToInt64(f("id"))
    End Function

    ''' <summary>La fila elegida manda: los botones se habilitan según su estado. Sólo en
    ''' facturas realmente pendientes se puede timbrar.</summary>
    Private Sub AlElegir()
        Dim f = Fila()
        Dim estatus = Clave(f)
        Dim pend = (estatus = "PENDIENTE")
        Dim tim = (estatus = "TIMBRADO")
        btnTimbrar.Enabled = pend
        ' AndAlso stops before reading the row when it isn't pending, so a missing row is never
        ' read; DBNull counts as not changeable.
        btnUso.Enabled = pend AndAlso Not IsDBNull(f("uso_cambiable")) AndAlso CBool(f("uso_cambiable"))
        btnCliente.Enabled = pend
        btnMostrar.Enabled = (f IsNot Nothing)
        btnImprimir.Enabled = tim
        cboFormato.Enabled = tim
        btnCorreo.Enabled = tim
        ' The trace is available for any selected row that isn't pending.
        btnRastro.Enabled = (f IsNot Nothing AndAlso Not pend)
        btnCancelar.Enabled = tim
        btnPartes.Enabled = pend
        ' The SAT check is enabled only while a cancellation is pending.
        btnSat.Enabled = (estatus = "CANCELACION_PENDIENTE")
        Dim veces = If(f Is Nothing OrElse IsDBNull(f("impresiones")), 0, Convert.ToInt32(f("impresiones")))
        ' DBNull or 0 prints gives "Imprimir"; one or more gives "Reimprimir".
        btnImprimir.Text = If(veces > 0, "Reimprimir", "Imprimir")
        ' El formato (y la impresora) toman por default los de la última impresión: si la
        ' factura elegida cambia, el selector se le reacomoda.
        If tim Then
            Dim idAhora = IdDe(f)
            ' The format is re-suggested only when the stamped row changes, so a choice the user
            ' made for this row survives refilters.
            If idAhora <> idSugerido Then
                idSugerido = idAhora
                ImpresionFacturaCfdi.PonerSugerido(cboFormato, idAhora, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reloads, then looks for the row with this id and makes it current again. If the new range or
    ''' filter hides it, the current row stays whatever the grid picked.
    ''' </summary>
    Private Sub RecargarEn(id As Long)
        ' Una acción cambia la fila y posiblemente el rango: se vuelve a cargar y se
        ' vuelve a mostrar el mismo ID.
        Cargar()
        For Each r As DataGridViewRow In grid.Rows
            Dim v = TryCast(r.DataBoundItem, DataRowView)
            If v IsNot Nothing AndAlso Convert.ToInt64(v("id")) = id Then
                ' A visible column is used because the grid won't accept a hidden cell as current.
                grid.CurrentCell = r.Cells(grid.Columns.Cast(Of DataGridViewColumn).First(Function(col) col.Visible).Index)
                Exit For
            End If
        Next
        ' Runs even when the id wasn't found, so the buttons match the current row.
        AlElegir()
    End Sub

    ''' <summary>Timbra en lote los pendientes seleccionados: el diálogo declara cuántos y
    ''' cuánto, y la pregunta final manda.</summary>
    Private Sub TimbrarVarios(filas As List(Of DataRowView))
        ' The confirmation shows the count and the sum of the `total` column of the chosen rows.
        Dim total = filas.Sum(Function(r) Convert.ToDecimal(r("total")))
        ' "No" is the default button, so pressing Enter doesn't start stamping.
        If MessageBox.Show(Me,
            $"¿Timbrar ante el SAT {filas.Count} documentos pendientes por un total de ${FormatoPos.Moneda(total)}?" &
            Environment.NewLine & Environment.NewLine &
            "Cada uno consume un timbre aunque el SAT lo rechace.",
            Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
            Dim timbrados = 0
            Dim errores As New List(Of String)
            For Each r In filas
                Try
                    ' Sends Nothing for the three optional values; the single-document path sends
                    ' the receiver and use picked in its dialog.
                    Dim res = ClienteApi.TimbrarDocumento(Convert.ToInt64(r("id")), Sesion.UsuarioActualID, Nothing, Nothing, Nothing)
                    ' Failures are collected with their folio and the loop goes on, so one
                    ' rejected document doesn't stop the rest.
                    If res.Exitoso Then timbrados += 1 Else errores.Add(Convert.ToString(r("folio")) & ": " & res.MensajeError)
                Catch ex As Exception
                    errores.Add(Convert.ToString(r("folio")) & ": " & ex.Message)
                End Try
            Next
            ' One reload after the whole batch, not one per document.
            Cargar()
            Dim resumen = $"Timbrados: {timbrados} de {filas.Count}."
            ' For example "Timbrados: 3 de 5.", followed by one line per failed folio with its
            ' error.
            If errores.Count > 0 Then resumen &= Environment.NewLine & Environment.NewLine & "No se pudieron:" & Environment.NewLine & String.Join(Environment.NewLine, errores)
            MessageBox.Show(Me, resumen, Text, MessageBoxButtons.OK, If(errores.Count > 0, MessageBoxIcon.Warning, MessageBoxIcon.Information))
        End If
    End Sub

    ' Un ticket grande se factura en partes de efectivo, cada una hasta el tope que
    ' propone el servidor.
    Private Sub FacturarEnPartes()
        Dim f = Fila()
        ' Checks the status again, though the button is enabled only for pending rows.
        If Clave(f) <> "PENDIENTE" Then Return
        Dim ticketId = IdDe(f)
        Dim ticketFolio = Convert.ToString(f("folio"))
        Dim prop As FacturacionElectronicaPos.PropuestaPartesTicketDTO
        Try
            prop = ClienteApi.ProponerPartesTicket(ticketId)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' An empty proposal means the ticket has nothing left to invoice; the reload refreshes its
        ' status.
        If prop.Facturas.Count = 0 Then
            MessageBox.Show(Me, "El ticket " & ticketFolio & " ya está facturado completo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            RecargarEn(ticketId)
            Return
        End If
        Dim sb As New System.Text.StringBuilder()
        For Each pr In prop.Facturas
            ' One line per proposed invoice: number, total and line count, singular for one line.
            sb.AppendLine("  Factura " & pr.Numero & " · $" & FormatoPos.Moneda(pr.Total) & " · " & pr.Renglones.Count & If(pr.Renglones.Count = 1, " renglón", " renglones"))
        Next
        If MessageBox.Show(Me, "¿Facturar el ticket " & ticketFolio & " a " & Convert.ToString(f("cliente")) & " en " & prop.Facturas.Count & If(prop.Facturas.Count = 1, " factura", " facturas") & " de efectivo (hasta $" & FormatoPos.Moneda(prop.Tope) & " cada una)?" & vbCrLf & vbCrLf & sb.ToString() & vbCrLf & "Esto consume un timbre real por factura.",
                           Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Dim resultado As FacturacionElectronicaPos.ResultadoFacturaEnPartesDTO = Nothing
        Dim errorFacturacion = ""
        ' The default cursor is restored after the call even when it throws, because the Catch
        ' only records the message.
        Cursor = Cursors.WaitCursor
        Try
            resultado = ClienteApi.FacturarTicketEnPartes(ticketId, Sesion.UsuarioActualID)
            ' A non-empty MensajeError means only part was stamped; in VB a Nothing string also
            ' compares equal to "".
            errorFacturacion = resultado.MensajeError
        Catch ex As Exception
            errorFacturacion = ex.Message
        End Try
        Cursor = Cursors.Default
        ' The count is the invoices returned, or 0 if the call threw: with 3 proposed and 2
        ' stamped the message says 2 of 3.
        If errorFacturacion <> "" Then MessageBox.Show(Me, "No se pudo timbrar todo: " & errorFacturacion & vbCrLf & "Se timbraron " & CStr(If(resultado Is Nothing, 0, resultado.Facturas.Count)) & " de " & prop.Facturas.Count & ". Lo que falta se puede volver a facturar en partes.", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        If resultado IsNot Nothing Then
            ' Each invoice that did stamp is offered for email, even when the run ended with an
            ' error.
            For Each timbrado As FacturacionElectronicaPos.ResultadoTimbradoDTO In resultado.Facturas
                EnviarCfdiCorreoForm.OfrecerTrasTimbrar(Me, timbrado.DocumentoId, timbrado.Uuid, Nothing, False)
            Next
        End If
        RecargarEn(ticketId)
    End Sub

    Private Sub Timbrar()
        ' Varios pendientes seleccionados se timbran juntos, en un solo lote.
        Dim conCheck = grid.SelectedRows.Cast(Of DataGridViewRow)().
        Select(Function(r) TryCast(r.DataBoundItem, DataRowView)).
        Where(Function(v) v IsNot Nothing AndAlso Convert.ToString(v("cfdi_estatus")) = "PENDIENTE").ToList()
        ' More than one pending row selected goes to the batch. With one, the current row is used,
        ' and non-pending selected rows are ignored.
        If conCheck.Count > 1 Then
            TimbrarVarios(conCheck)
            Return
        End If
        Dim f = Fila()
        If Clave(f) <> "PENDIENTE" Then Return
        Dim id = IdDe(f)
        ' Both values start empty; Pedir fills them with the payment form and method that go on to
        ' TimbrarDocumento.
        Dim receptorId = "", uso = ""
        ' Runs only when Pedir returns True. The two strings are then sent to TimbrarDocumento,
        ' with Nothing for the value before them.
        If ResumenTimbradoForm.Pedir(Me, id, receptorId, uso) Then
            Dim r As FacturacionElectronicaPos.ResultadoTimbradoDTO
            Try
                r = ClienteApi.TimbrarDocumento(id, Sesion.UsuarioActualID, Nothing, receptorId, uso)
            Catch ex As Exception
                MessageBox.Show(Me, "No se pudo timbrar: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try
            If r.Exitoso Then
                ' Timbrada: se le ofrece mandarla por correo en el acto.
                EnviarCfdiCorreoForm.OfrecerTrasTimbrar(Me, id, r.Uuid, Nothing, False)
                RecargarEn(id)
            Else
                MessageBox.Show(Me, "No se pudo timbrar: " & r.MensajeError, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
    End Sub

    ''' <summary>Sólo en factura pendiente.</summary>
    Private Sub CambiarCliente()
        Dim f = Fila()
        ' F8 reaches here with only the permission check, so this status check is what keeps
        ' non-pending rows from being changed.
        If Clave(f) <> "PENDIENTE" Then Return
        Using bus As New BusquedaClienteForm(False)
            ' Cancelling the search, or a result without a positive id, leaves the document
            ' unchanged.
            If bus.ShowDialog(Me) <> DialogResult.OK OrElse bus.SelectedClienteId <= 0 Then Return
            Try
                ClienteApi.CambiarClienteDocumento(IdDe(f), bus.SelectedClienteId, Sesion.UsuarioActualID)
                RecargarEn(IdDe(f))
            Catch ex As Exception
                MessageBox.Show(Me, "No se pudo cambiar el cliente: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    Private Sub CambiarUso()
        Dim f = Fila()
        ' F9 skips the button's enabled state, so the pending check and the `uso_cambiable` check
        ' below are the real guards.
        If Clave(f) <> "PENDIENTE" Then Return
        If IsDBNull(f("uso_cambiable")) OrElse Not CBool(f("uso_cambiable")) Then
            MessageBox.Show(Me,
                "El uso de este documento lo fija el SAT (" & Convert.ToString(f("uso_cfdi")) & "): factura global S01, nota de credito G02, o no tiene cliente.",
                Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' DBNull `cliente_id` is passed as Nothing so the dialog opens without a customer.
        Dim clienteId As Integer? = If(Not IsDBNull(f("cliente_id")), CType(Convert.ToInt32(f("cliente_id")), Integer?), CType(Nothing, Integer?))
        Using dlg As New BuscarUsoCfdiForm(clienteId, Convert.ToString(f("uso_cfdi")), "")
            ' A cancelled dialog or an empty key leaves the use unchanged.
            If dlg.ShowDialog(Me) <> DialogResult.OK OrElse dlg.SelectedClave = "" Then Return
            Try
                ClienteApi.CambiarUsoCfdi(IdDe(f), dlg.SelectedClave, Sesion.UsuarioActualID)
                RecargarEn(IdDe(f))
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ' Un pendiente que se timbra al guardar y no mueve inventario, saldos, caja ni
    ' apartados se corrige como en la captura.
    Private Function Corregir() As Boolean
        ' Returning True means "handled", so the caller doesn't also open the read-only view.
        Dim f = Fila()
        If f Is Nothing Then Return False
        Dim id = IdDe(f)
        Dim doc As DocumentoConsultaDTO
        Try
            doc = ClienteApi.ObtenerDocumentoParaConsulta(id)
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo leer el documento: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' Returns True after a read error, so the double-click ends with the message only.
            Return True
        End Try
        ' Only documents that stamp on saving, have no UUID yet and aren't cancelled qualify.
        If Not TiposDocumento.SeTimbraAlGuardar(doc.TipoCodigo) OrElse doc.CfdiUuid <> "" OrElse doc.Estatus = "CANCELADO" Then
            Return False
        End If
        Dim spec = ClienteApi.ObtenerTipoDocumento(doc.TipoCodigo)
        ' A document type that can't be found, or one that moves inventory, balances, cash or
        ' layaways, is not corrected here.
        If spec Is Nothing OrElse spec.AfectaInventario OrElse spec.AfectaCxCCxP OrElse spec.AfectaCaja OrElse spec.AfectaApartados Then
            Return False
        End If
        ' The editor closes itself on save; the list reloads after it closes whether or not
        ' anything was saved.
        Using frm As New DocumentoVentaForm(doc.TipoCodigo) With {.CerrarAlGuardar = True}
            frm.CargarParaCorregir(doc)
            frm.ShowDialog(Me)
        End Using
        RecargarEn(id)
        Return True
    End Function

    Private Sub Mostrar()
        Dim f = Fila()
        If f Is Nothing Then Return
        ' Read-only view; nothing changes, so there's no reload afterwards.
        Using frm As New DocumentoVentaConsultaForm(IdDe(f))
            frm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub Imprimir()
        Dim f = Fila()
        If Clave(f) <> "TIMBRADO" Then Return
        Dim idDoc = IdDe(f)
        ' Prints in the format chosen in the combo. The reload updates the print columns and flips
        ' the button to "Reimprimir".
        ImpresionFacturaCfdi.Imprimir(Me, idDoc, ImpresionFacturaCfdi.FormatoDe(cboFormato))
        RecargarEn(idDoc)
    End Sub

    Private Sub EnviarPorCorreo()
        Dim f = Fila()
        If Clave(f) <> "TIMBRADO" Then Return
        Dim id = IdDe(f)
        ' The reload afterwards refreshes the send date, count and recipients.
        Using dlg As New EnviarCfdiCorreoForm(id)
            dlg.ShowDialog(Me)
        End Using
        RecargarEn(id)
    End Sub

    ''' <summary>Un solo lugar para ver, por factura, todo lo que se hizo con ella: cuándo
    ''' se imprimió y quién, y a quiénes se le mandó y cómo salió el envío.</summary>
    Private Sub VerRastro()
        Dim f = Fila()
        ' Pending rows have no stamped invoice to trace.
        If f Is Nothing OrElse Clave(f) = "PENDIENTE" Then Return
        Dim docId = IdDe(f)
        Dim rastro As ImpresionesCfdiPos.RastroCfdiDTO
        Try
            rastro = ClienteApi.ObtenerRastroCfdi(docId)
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo leer el rastro de la factura: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try

        ' The whole dialog is built here: print history on top, email history below, and a button
        ' that opens the XML.
        Using rf As New Form() With {.Text = "Factura " & Convert.ToString(f("folio")) & " — impresiones y envíos",
                                 .Width = 960, .Height = 560, .StartPosition = FormStartPosition.CenterParent, .MinimumSize = New Size(720, 420)}
            ' Arriba el XML, que sigue siendo la prueba más fuerte del CFDI.
            Dim btnXml As New Button() With {.Text = "Ver XML", .Left = 12, .Top = 12, .Width = 120, .Height = 30}
            Dim lblUuid As New Label() With {.Text = "UUID " & Convert.ToString(f("uuid")), .Left = 150, .Top = 18, .AutoSize = True}

            ' Impresiones arriba, correo abajo: una tabla junto a la otra angostaba las dos.
            Dim lblImp As New Label() With {.Text = If(rastro.Impresiones.Count = 0, "Impresiones: todavía no se ha impreso.", "Impresiones:"),
                                            .Left = 12, .Top = 54, .AutoSize = True}
            Dim lvImp As New ListView() With {.View = View.Details, .FullRowSelect = True, .Left = 12, .Top = 74, .Width = rf.ClientSize.Width - 24, .Height = 170, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
            lvImp.Columns.Add("Fecha", 130)
            lvImp.Columns.Add("Papel", 90)
            lvImp.Columns.Add("Quién", 140)
            lvImp.Columns.Add("Equipo", 220)
            lvImp.Columns.Add("", 120)
            For Each imp In rastro.Impresiones
                ' Format "TICKET" shows as the 80 mm ticket; any other value shows as letter size.
                lvImp.Items.Add(New ListViewItem({imp.Fecha, If(imp.Formato = "TICKET", "Ticket 80 mm", "Carta"), imp.Usuario, imp.Equipo, If(imp.Reimpresion, "Reimpresión", "Primera")}))
            Next

            Dim lblEnv As New Label() With {.Text = If(rastro.Envios.Count = 0, "Correo: todavía no se ha enviado.", "Correo (doble clic abre el ZIP que recibió el cliente):"),
                                            .Left = 12, .Top = 256, .AutoSize = True}
            ' The email list takes the space below the print list and stretches with the window.
            Dim lvEnv As New ListView() With {.View = View.Details, .FullRowSelect = True, .Left = 12, .Top = 276, .Width = rf.ClientSize.Width - 24, .Height = rf.ClientSize.Height - 288, .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
            lvEnv.Columns.Add("Fecha", 130)
            lvEnv.Columns.Add("Para", 260)
            lvEnv.Columns.Add("Quién", 110)
            lvEnv.Columns.Add("Resultado", 170)
            lvEnv.Columns.Add("Archivo", 230)
            For Each en In rastro.Envios
                ' The Tag keeps the send record so the double-click can get its id and file name.
                lvEnv.Items.Add(New ListViewItem({en.Fecha, en.Para, en.Usuario, If(en.Exito, "Enviado", "No salió: " & en.Motivo), en.Archivo}) With {.Tag = en})
            Next
            ' The XML is fetched only when clicked; an empty result shows the given message
            ' instead of opening a file.
            AddHandler btnXml.Click, Sub() AbrirArchivo(ClienteApi.ObtenerCfdiXml(docId), "CFDI-" & docId & ".xml",
                                                        "Este CFDI no tiene XML.")
            AddHandler lvEnv.DoubleClick, Sub()
                                              If lvEnv.SelectedItems.Count = 0 Then Return
                                              Dim en = DirectCast(lvEnv.SelectedItems(0).Tag, CorreoSalidaPos.EnvioCorreoDTO)
                                              ' An empty file name means nothing was kept for that
                                              ' send, so there's nothing to fetch.
                                              If en.Archivo = "" Then
                                                  MessageBox.Show(rf, "De este envío no quedó archivo guardado.",
                                                                  rf.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                  Return
                                              End If
                                              AbrirArchivo(ClienteApi.ObtenerArchivoEnvioCorreo(en.Id), en.Archivo,
                                                           "No se encontró el archivo del envío.")
                                          End Sub

            rf.Controls.AddRange({btnXml, lblUuid, lblImp, lvImp, lblEnv, lvEnv})
            rf.ShowDialog(Me)
        End Using
    End Sub

    ' El archivo sale a un temp y se abre con la app del usuario.
    Private Sub AbrirArchivo(bytes As Byte(), nombre As String, siNoHay As String)
        ' Nothing or zero bytes shows the caller's message and writes no file.
        If bytes Is Nothing OrElse bytes.Length = 0 Then
            MessageBox.Show(Me, siNoHay, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' The file goes to the temp folder under the caller's name, such as "CFDI-1234.xml";
        ' WriteAllBytes replaces an existing file with that name.
        Dim ruta = System.IO.Path.Combine(System.IO.Path.GetTempPath(), nombre)
        System.IO.File.WriteAllBytes(ruta, bytes)
        ' UseShellExecute hands the path to the shell, which opens it with the program associated
        ' with its extension.
        Process.Start(New ProcessStartInfo(ruta) With {.UseShellExecute = True})
    End Sub

    Private Sub CancelarCfdi()
        Dim f = Fila()
        ' The same check as the button's enabled state, repeated with a message here.
        If Clave(f) <> "TIMBRADO" Then
            MessageBox.Show(Me, "Esta factura no esta timbrada (o ya se cancelo): no hay CFDI vigente que cancelar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim id = IdDe(f)
        ' La cancelación no se deshace y el SAT la puede rechazar: va con autorización.
        If MessageBox.Show(Me, "¿Cancelar ante el SAT la factura " & Convert.ToString(f("folio")) & "?" & Environment.NewLine & Environment.NewLine & "Cliente: " & Convert.ToString(f("cliente")) & Environment.NewLine & "Total: $" & FormatoPos.Moneda(Convert.ToDecimal(f("total"))) & Environment.NewLine & "UUID: " & Convert.ToString(f("uuid")) & Environment.NewLine & Environment.NewLine & "Cancelar ante el SAT no se deshace.",
                  Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Using dlg As New CancelarCfdiForm()
            ' The reason and the replacement UUID come from this dialog.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim r As FacturacionElectronicaPos.ResultadoTimbradoDTO
            Try
                ' The cancellation call runs through AutorizacionDinero.ConFicha, which passes it
                ' `fc` as its last argument.
                r = AutorizacionDinero.ConFicha(Function(fc) ClienteApi.CancelarCfdi(id, dlg.Motivo, Sesion.UsuarioActualID, dlg.UuidSustitucion, fc))
            Catch ex As Exception
                MessageBox.Show(Me, "No se pudo cancelar: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try
            If r.Exitoso Then
                ' On success the status text comes back in MensajeError and is shown.
                MessageBox.Show(Me, "CFDI cancelado (estatus: " & r.MensajeError & ").", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                RecargarEn(id)
            Else
                MessageBox.Show(Me, "No se pudo cancelar: " & r.MensajeError, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Using
    End Sub

    ''' <summary>Factura errónea ya timbrada: la sustitución cancela la anterior y emite la
    ''' corregida. La corrección se arma en una previa editable, partida por partida.</summary>
    Private Sub SustituirCfdi()
        Dim f = Fila()
        If Clave(f) <> "TIMBRADO" Then
            MessageBox.Show(Me, "Esta factura no esta timbrada (o ya se cancelo): no hay CFDI vigente que corregir.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim id = IdDe(f)
        Dim previa As FacturacionElectronicaPos.PreviaCfdiDTO
        Try
            ' The editable preview is built on the server for this document.
            previa = ClienteApi.PreviaCfdi(id, True)
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo armar la previa: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        Dim correccion As FacturacionElectronicaPos.CorreccionCfdiDTO = Nothing
        ' Nothing means the dialog was closed without applying. Otherwise the line changes come
        ' back (possibly an empty list) and `correccion` may be set through ByRef.
        Dim observaciones = DialogoCorreccion(previa, "Corregir la factura " & Convert.ToString(f("folio")), id, correccion)
        If observaciones Is Nothing Then Return
        Dim r As FacturacionElectronicaPos.SustitucionCfdiResultadoDTO
        Try
            ' Runs through AutorizacionDinero.ConFicha like the cancellation, with the line
            ' changes and the total correction.
            r = AutorizacionDinero.ConFicha(Function(fc) ClienteApi.SustituirCfdi(id, fc, Nothing, observaciones, correccion))
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo corregir: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' Emitida: el mensaje sale completo y la rejilla se recarga.
        MessageBox.Show(Me, r.Mensaje, Text, MessageBoxButtons.OK,
                        If(r.Exitoso, MessageBoxIcon.Information, MessageBoxIcon.Warning))
        RecargarEn(id)
    End Sub

    ''' <summary>La previa editable de la corrección: el encabezado y cada partida traen su
    ''' observación. "Timbrar y cancelar la anterior" devuelve las observaciones cambiadas
    ''' de cada partida y la corrección de totales (o Nothing). Cerrar (X) = Nothing.</summary>
    Private Function DialogoCorreccion(previa As FacturacionElectronicaPos.PreviaCfdiDTO, titulo As String, documentoId As Long, ByRef correccionElegida As FacturacionElectronicaPos.CorreccionCfdiDTO) As List(Of FacturacionElectronicaPos.ObservacionPartidaDTO)
        Using dlg As New Form() With {.Text = titulo, .Width = 980, .Height = 760,
                                      .StartPosition = FormStartPosition.CenterParent, .MinimizeBox = False, .MaximizeBox = True}
            ' Lo que el SAT asentará: el papel ya desglosado, en Consolas para
            ' alinear, sólo lectura para que se mire exacto lo que se timbrará.
            Dim txtPapel As New TextBox() With {.Multiline = True, .ReadOnly = True,
                                                .ScrollBars = ScrollBars.Both, .WordWrap = False,
                                                .Dock = DockStyle.Fill, .Font = New Font("Consolas", 9.0!),
                                                .Text = NormalizarSaltos(previa.Texto)}
            ' Editables abajo: las observaciones de cada partida (salen en el PDF) y la
            ' remisión que ampara. Puras observaciones: no mueven el total.
            Dim gridObs As New DataGridView() With {.Dock = DockStyle.Bottom, .Height = 170,
                                                    .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
                                                    .RowHeadersVisible = False,
                                                    .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
            gridObs.Columns.Add("ren", "Partida")
            gridObs.Columns.Add("desc", "Descripcion")
            gridObs.Columns.Add("obs", "Observaciones (salen en el PDF)")
            gridObs.Columns.Add("rem", "Remision que ampara (folio; vacio = la misma)")
            gridObs.Columns(0).ReadOnly = True
            gridObs.Columns(1).ReadOnly = True
            gridObs.Columns(0).FillWeight = 10
            gridObs.Columns(1).FillWeight = 30
            gridObs.Columns(2).FillWeight = 60
            gridObs.Columns(3).FillWeight = 22
            Dim descActual As New Dictionary(Of Integer, String)()
            For Each pc In previa.Conceptos
                ' `descActual` keeps each line's original observations by line number, so only
                ' edited lines are sent later.
                gridObs.Rows.Add(pc.Renglon, pc.Descripcion, pc.Observaciones, "")
                descActual(pc.Renglon) = If(pc.Observaciones, "")
            Next
            ' A Nothing value counts as empty, so an untouched empty box doesn't count as a
            ' change.
            Dim obsDocOriginal = If(previa.ObservacionesDocumento, "")
            ' El arreglo de totales: las observaciones del documento y conservar el total.
            Dim barraTot As New TableLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 64, .ColumnCount = 2,
                                                         .Padding = New Padding(4)}
            barraTot.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 230))
            barraTot.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            Dim txtObsDoc As New TextBox() With {.Dock = DockStyle.Fill, .Text = obsDocOriginal}
            ' The checkbox is a field of this form, reused by every dialog; its start value is
            ' read from CasillasIniciales and defaults to False.
            Dim chkTotal = chkConservarTotal
            chkTotal.Checked = CasillasIniciales.EstadoInicial("ConsultaCfdiForm.chkConservarTotal", False)
            barraTot.Controls.Add(New Label() With {.Text = "Observaciones del documento (PDF):",
                                                    .AutoSize = True, .Padding = New Padding(0, 6, 0, 0)}, 0, 0)
            barraTot.Controls.Add(txtObsDoc, 1, 0)
            ' It goes in the second column, second row, under the document observations box.
            barraTot.Controls.Add(chkTotal, 1, 1)
            ' Al actualizar la previa va la corrección de totales tal como va.
            Dim leerCorreccion = Function() As FacturacionElectronicaPos.CorreccionCfdiDTO
                                     ' Returns Nothing unless "keep total" is checked or the
                                     ' document observations changed. Trimmed comparison means "x
                                     ' " against "x" is not a change.
                                     Dim corr As New FacturacionElectronicaPos.CorreccionCfdiDTO() With {
                                         .ConservarTotal = chkTotal.Checked}
                                     If txtObsDoc.Text.Trim() <> obsDocOriginal.Trim() Then
                                         corr.ObservacionesDocumento = txtObsDoc.Text.Trim()
                                     End If
                                     If Not corr.ConservarTotal AndAlso corr.ObservacionesDocumento Is Nothing Then Return Nothing
                                     Return corr
                                 End Function
            Dim leerObservaciones = Function() As List(Of FacturacionElectronicaPos.ObservacionPartidaDTO)
                                        ' Commits the cell being edited so text typed but not yet
                                        ' confirmed is read.
                                        gridObs.EndEdit()
                                        Dim lista As New List(Of FacturacionElectronicaPos.ObservacionPartidaDTO)()
                                        For Each row As DataGridViewRow In gridObs.Rows
                                            Dim ren = Convert.ToInt32(row.Cells(0).Value)
                                            Dim txt = Convert.ToString(row.Cells(2).Value).Trim()
                                            Dim remision = Convert.ToString(row.Cells(3).Value).Trim()
                                            Dim cambioObs = Not descActual.ContainsKey(ren) OrElse descActual(ren).Trim() <> txt
                                            If cambioObs OrElse remision <> "" Then
                                                lista.Add(New FacturacionElectronicaPos.ObservacionPartidaDTO() With {.Renglon = ren, .Texto = If(cambioObs, txt, CType(Nothing, String)), .RemisionFolio = remision})
                                            End If
                                        Next
                                        Return lista
                                    End Function
            ' Right-to-left flow puts the apply button, added first, at the far right.
            Dim acciones As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 46, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(6)}
            Dim btnAplicar As New Button() With {.Text = "Timbrar y cancelar la anterior", .Width = 240, .Height = 32, .Font = New Font(Me.Font, FontStyle.Bold)}
            Dim btnActualizar As New Button() With {.Text = "Actualizar previa", .Width = 150, .Height = 32}
            acciones.Controls.Add(btnAplicar) : acciones.Controls.Add(btnActualizar)
            acciones.Controls.Add(New Label() With {.Text = "No se deshace. Cerrar (X) = no hacer nada.", .AutoSize = True, .Padding = New Padding(0, 8, 0, 0), .ForeColor = Color.DimGray})
            Dim resultado As List(Of FacturacionElectronicaPos.ObservacionPartidaDTO) = Nothing
            Dim corrSeleccionada As FacturacionElectronicaPos.CorreccionCfdiDTO = Nothing
            ' Sends the current edits and redraws the preview text; the dialog stays open and
            ' nothing is stamped.
            AddHandler btnActualizar.Click, Sub()
                                                Try
                                                    txtPapel.Text = NormalizarSaltos(
                                                        ClienteApi.PreviaCfdi(documentoId, True, leerObservaciones(), leerCorreccion()).Texto)
                                                Catch ex As Exception
                                                    MessageBox.Show(dlg, "No se pudo actualizar la previa: " & ex.Message, titulo, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                                End Try
                                            End Sub
            ' The edits are read into locals before the dialog closes, while its controls are
            ' still alive.
            AddHandler btnAplicar.Click, Sub()
                                             resultado = leerObservaciones()
                                             corrSeleccionada = leerCorreccion()
                                             dlg.DialogResult = DialogResult.OK
                                         End Sub
            ' Bottom-docked controls added later are laid out first from the bottom up: actions,
            ' totals bar, then the line grid, and the text box fills what is left.
            dlg.Controls.Add(txtPapel)
            dlg.Controls.Add(gridObs)
            dlg.Controls.Add(barraTot)
            dlg.Controls.Add(acciones)
            TemaVisual.AplicarTema(dlg)
            Dim oc = dlg.ShowDialog(Me)
            ' La casilla es del formulario: se saca antes de que se deseche el diálogo.
            barraTot.Controls.Remove(chkTotal)
            ' Closing with X returns Nothing and leaves the ByRef correction unchanged.
            If oc <> DialogResult.OK Then Return Nothing
            ' The correction is Nothing when neither "keep total" nor the document observations
            ' changed.
            correccionElegida = corrSeleccionada
            Return resultado
        End Using
    End Function

    Private Shared Function NormalizarSaltos(s As String) As String
        ' Turning CRLF into LF first stops existing CRLF pairs from becoming CR CR LF: "a\r\nb\nc"
        ' ends with every break as CRLF. Nothing becomes "".
        Return (If(s, "")).Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
    End Function

    Private Sub VerificarEstatus()
        Dim f = Fila()
        ' Pending rows have nothing at the SAT to check.
        If f Is Nothing OrElse Clave(f) = "PENDIENTE" Then Return
        Dim id = IdDe(f)
        Dim r = ClienteApi.VerificarEstatusCancelacion(id)
        ' On success MensajeError holds the SAT status text; the reload shows any status change.
        If r.Exitoso Then
            MessageBox.Show(Me, "Estatus actual en el SAT: " & r.MensajeError, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            RecargarEn(id)
        Else
            MessageBox.Show(Me, "No se pudo verificar: " & r.MensajeError, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    ''' <summary>Columnas internas del panel: no se muestran ni se ofrecen.</summary>
    Private Shared ReadOnly Internas() As String = {"id", "cliente_id", "cfdi_estatus", "uso_cambiable", "documento_cancelado"}


End Class
