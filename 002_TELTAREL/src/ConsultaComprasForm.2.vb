''' <summary>
''' Consulta generica de documentos de compra por FECHA, en los cinco tipos que ya
''' existen: pedido (CN0101), orden de entrada (CE0102), aplicacion de orden (CS0103),
''' compra del dia (CE0104) y compra a credito (CP0105). Es la "Consulta de compras" del
''' apendice 4.8: filtra por fecha, por proveedor, por tipo y por estatus, y desde un mismo
''' documento se puede abrir la vista previa, el seguimiento, saldar / surtir el pedido,
''' cancelarlo o capturar uno nuevo.
'''
''' Se puede construir con un TIPO FIJO (tipoCodigo no nulo): entonces solo lista los
''' documentos de ese tipo. Es el caso de la compra del dia, que se entrego al cliente como
''' una pantalla propia pero no es otra tabla: es la misma consulta filtrada al tipo
''' CE0104. Su codigo viaja en el menu (ProgramaBase) para que el enlace caiga aqui.
''' </summary>
Public Class ConsultaComprasForm

    ' Tipo fijo de la vista (compra del dia). Nothing = consulta generica de todos los tipos.
    Private ReadOnly tipoCodigoFijo As String

    ' Id del proveedor cuando se filtra por uno; Nothing = todos (subseccion 14.1.8).
    Private proveedorFiltroId As Integer?

    Public Sub New()
        ' The parameterless form is the generic query over all types.
        Me.New(Nothing)
    End Sub

    Public Sub New(tipoCodigo As String)
        ' Blank or whitespace codes count as no fixed type. Everything below tests tipoCodigoFijo
        ' against Nothing.
        tipoCodigoFijo = If(String.IsNullOrWhiteSpace(tipoCodigo), Nothing, tipoCodigo)
        Text = "Consulta de compras"
        Width = 1560
        Height = 900
        MinimumSize = New Size(1480, 700)
        StartPosition = FormStartPosition.CenterScreen

        ' Columnas del grid: nombre, encabezado, ancho, visibilidad por omision.
        SelectorColumnasGrid.Declarar(grid, New SelectorColumnasGrid.ColumnaRejilla() {
            SelectorColumnasGrid.ColumnaVisible("folio_texto", "Folio", 170),
            SelectorColumnasGrid.ColumnaVisible("fecha", "Fecha", 130),
            SelectorColumnasGrid.ColumnaVisible("proveedor", "Proveedor", 200),
            SelectorColumnasGrid.ColumnaVisible("usuario", "Lo hizo", 120),
            SelectorColumnasGrid.ColumnaVisible("total", "Total", 100),
            SelectorColumnasGrid.ColumnaVisible("saldo", "Saldo", 100),
            SelectorColumnasGrid.ColumnaVisible("estatus", "Estatus", 90),
            SelectorColumnasGrid.ColumnaVisible("observaciones", "Observaciones", 220),
            SelectorColumnasGrid.ColumnaOpcional("fecha_vencimiento", "Vencimiento", 100)})

        Construir()

        ' Resumen de las filas del grid (Estatus/Total).
        PanelModulo.MostrarResumen(grid, "estatus", "total")
        CargarTipos()
        CargarProveedores()
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' --- Filtros ---
        grpFiltros.Text = "Filtros"
        ' The two groups share the width W: filters end at W - 380, actions start at W - 372 and
        ' end at W - 16. That leaves an 8 px gap between them and a 16 px right margin.
        grpFiltros.SetBounds(16, 12, ClientSize.Width - 396, 122)
        grpFiltros.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grpFiltros)

        grpAcciones.Text = "Acciones sobre el documento seleccionado"
        grpAcciones.SetBounds(ClientSize.Width - 372, 12, 356, 122)
        grpAcciones.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Controls.Add(grpAcciones)

        Dim y = 30
        UiHelpers.AgregarCampo(grpFiltros, "Folio", 16, y, txtFolio, 110, 24, 70, Nothing)
        ' Enter en folio = Buscar.
        AddHandler txtFolio.KeyDown, Sub(s, e)
                                         If e.KeyCode = Keys.Enter Then
                                             ' SuppressKeyPress stops the Enter from also reaching
                                             ' the text box.
                                             e.SuppressKeyPress = True
                                             Buscar()
                                         End If
                                     End Sub
        ' F9 / lupa junto al folio: busqueda amigable por concepto del documento (folio,
        ' proveedor, cliente, total o fecha) en vez de teclearlo de memoria.
        WirearBusquedaFolio()
        UiHelpers.AgregarCampo(grpFiltros, "Tipo", 260, y, cboTipo, 250, 24, 70, Nothing)
        ' DropDownList keeps the user from typing a value, so SelectedValue is always a row's
        ' code.
        cboTipo.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(grpFiltros, "Proveedor", 600, y, txtProveedor, 320, 24, 95, Nothing)
        txtProveedor.Text = "(todos)"
        ' Lupa junto al proveedor: al elegir uno se filtra por su id y se refresca la consulta;
        ' la X del lado lo deja en (todos) (subseccion 14.1.8).
        Dim btnLupaProv = CrearBotonBusqueda("Buscar proveedor (F9)")
        btnLupaProv.SetBounds(txtProveedor.Right + 4, txtProveedor.Top, 26, txtProveedor.Height)
        grpFiltros.Controls.Add(btnLupaProv)
        Dim buscarProveedor = Sub()
                                  Using bp As New BuscarProveedorForm(If(txtProveedor.Text = "(todos)", "", txtProveedor.Text),
                                                                      0, False, Nothing, False, False)
                                      ' Cancelling the dialog, or an id of 0 or less, leaves the
                                      ' previous provider filter untouched.
                                      If bp.ShowDialog(Me) = DialogResult.OK AndAlso bp.SelectedProveedorId > 0 Then
                                          proveedorFiltroId = bp.SelectedProveedorId
                                          txtProveedor.Text = bp.SelectedNombre
                                          Buscar()
                                      End If
                                  End Using
                              End Sub
        AddHandler btnLupaProv.Click, Sub(a, e) buscarProveedor()
        AddHandler txtProveedor.KeyDown, Sub(s, e)
                                             If e.KeyCode = Keys.F9 Then
                                                 e.SuppressKeyPress = True
                                                 buscarProveedor()
                                             End If
                                         End Sub
        Dim btnXProv As New Button With {.Text = "✕", .Width = 26, .Height = txtProveedor.Height,
                                         .Left = btnLupaProv.Right + 2, .Top = txtProveedor.Top}
        Dim tipX As New ToolTip
        tipX.SetToolTip(btnXProv, "Quitar el filtro: ver todos los proveedores")
        grpFiltros.Controls.Add(btnXProv)
        AddHandler btnXProv.Click, Sub(a, e)
                                       proveedorFiltroId = Nothing
                                       txtProveedor.Text = "(todos)"
                                       Buscar()
                                   End Sub
        y += 40
        UiHelpers.AgregarCampo(grpFiltros, "Desde", 16, y, dtpDesde, 130, 24, 70, Nothing)
        ' Por omision, desde el primer dia del mes anterior.
        Dim haceUnMes = DateTime.Today.AddMonths(-1)
        ' AddMonths rolls the year back too, so in January Desde starts on the first day of
        ' December of the previous year.
        dtpDesde.Value = New DateTime(haceUnMes.Year, haceUnMes.Month, 1)
        UiHelpers.AgregarCampo(grpFiltros, "Hasta", 260, y, dtpHasta, 130, 24, 70, Nothing)
        dtpHasta.Value = DateTime.Today
        UiHelpers.AgregarCampo(grpFiltros, "Estatus", 600, y, cboEstatus, 170, 24, 95, Nothing)
        cboEstatus.DropDownStyle = ComboBoxStyle.DropDownList
        cboEstatus.Items.AddRange(New Object() {"(todos)", "ABIERTO", "LIQUIDADO", "SALDADO", "CANCELADO"})
        cboEstatus.SelectedIndex = 0
        Dim btnBuscar As New Button With {.Text = "Buscar", .Width = 120, .Height = 28}
        ' The button is 120 wide, with a 17 px margin from the group's right edge, and anchored so
        ' it follows on resize.
        btnBuscar.Location = New Point(grpFiltros.Width - 137, y - 5)
        btnBuscar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnBuscar.Click, Sub(a, e) Buscar()
        grpFiltros.Controls.Add(btnBuscar)

        ' --- Acciones sobre el documento que se elija del grid ---
        ' + = capturar un documento nuevo del tipo fijo (compra del dia). Queda en la misma
        ' pantalla de consulta, filtrada al tipo, asi que es inmediato capturar varios.
        Dim permCaptura = PermisoDeCapturaDelTipo()
        ' An empty permission means no capture at all, so TienePermiso is never asked about "".
        Dim puedeCapturar = (permCaptura <> "" AndAlso Sesion.TienePermiso(permCaptura))
        If puedeCapturar Then
            Dim btnNvo As New Button With {.Text = "+", .Left = 16, .Top = 26,
                                           .Width = 34, .Height = 28,
                                           .Font = New Font(Font.FontFamily, 12, FontStyle.Bold)}
            Dim tipNvo As New ToolTip
            tipNvo.SetToolTip(btnNvo, "Capturar un documento nuevo de este tipo")
            AddHandler btnNvo.Click, Sub(a, e) NuevoDocumento()
            grpAcciones.Controls.Add(btnNvo)
        End If
        ' With the + button (34 wide at 16) the two view buttons shift 42 px and narrow to 140.
        ' Ver documento sits at 58 and Seguimiento at 204, ending at 344 inside the 356-wide
        ' group. Without it they are 155 wide at 16 and 183, lining up with Saldar and Cancelar
        ' below.
        Dim extra = If(puedeCapturar, 42, 0)
        Dim anchoBtn = If(puedeCapturar, 140, 155)
        Dim btnVisor As New Button With {.Text = "Ver documento", .Left = 16 + extra, .Top = 26, .Width = anchoBtn, .Height = 28}
        AddHandler btnVisor.Click, Sub(a, e) AbrirVisorSoloLectura()
        grpAcciones.Controls.Add(btnVisor)
        Dim btnSeg As New Button With {.Text = "Seguimiento", .Left = 16 + extra + anchoBtn + If(puedeCapturar, 6, 12), .Top = 26, .Width = anchoBtn, .Height = 28}
        AddHandler btnSeg.Click, AddressOf AbrirSeguimiento
        grpAcciones.Controls.Add(btnSeg)
        ' Saldar / surtir un pedido de compra (10.4.6): un clic deja en cero el pendiente y
        ' se cierra para que ya no salga como oportunidad en la salida de inventario. Va en la
        ' segunda fila, con su boton propio al lado de Cancelar.
        If Sesion.TienePermiso("cxpSaldarPedido") Then
            btnSaldar = New Button With {.Text = "Saldar pedido(s)", .Left = 16, .Top = 60,
                                         .Width = 155, .Height = 28}
            AddHandler btnSaldar.Click, AddressOf SaldarClick
            grpAcciones.Controls.Add(btnSaldar)
        End If
        If Sesion.TienePermiso("cxpCancelarCompra") Then
            btnCancelar = New Button With {.Text = "Cancelar documento", .Left = 183, .Top = 60,
                                           .Width = 155, .Height = 28}
            AddHandler btnCancelar.Click, AddressOf CancelarClick
            grpAcciones.Controls.Add(btnCancelar)
            UiHelpers.AgregarCampo(grpAcciones, "Motivo", 16, 96, txtMotivo, 215, 24, 70, Nothing)
            ' 134 leaves room for the Motivo row at 96 plus its 24 px height.
            grpAcciones.Height = 134
        End If
        ' Corregir costos de lo ya recibido (subseccion 10.6). Es un ajuste administrativo,
        ' por eso va con permiso invAjusteCosto, y se pone en su propia fila.
        If Sesion.TienePermiso("invAjusteCosto") Then
            ' Corregir costos takes the first free row. That is 132 when the Motivo box is present
            ' (its row is at 96), 96 below Saldar alone, and 60 when neither button exists. The
            ' group then grows to filaCorr + 38, e.g. 132 + 38 = 170. This relies on btnSaldar and
            ' btnCancelar staying Nothing when their permission is missing.
            Dim filaCorr = If(btnCancelar IsNot Nothing, 132, If(btnSaldar IsNot Nothing, 96, 60))
            Dim btnCorr As New Button With {.Text = "Corregir costos", .Left = 16, .Top = filaCorr, .Width = 155, .Height = 28}
            AddHandler btnCorr.Click, AddressOf CorregirCostosClick
            grpAcciones.Controls.Add(btnCorr)
            grpAcciones.Height = filaCorr + 38
        End If

        ' --- Resultados arriba, detalle abajo (layout de la 14.1.3: el dato
        ' consultado no queda oculto por el visor). Anchors para que el panel se
        ' ajuste al redimensionar, respetando la barra de resumen ---
        Dim altoDetalle = 230
        ' The grid starts at 146 with a short action group, or 12 px under a taller one. Example:
        ' with every button the group ends at 12 + 170 = 182, so the column filter row sits at 194
        ' and the grid at 226.
        Dim topGrid = Math.Max(146, grpAcciones.Bottom + 12)
        ' Fila de filtros sobre el grid (16.C): por omision solo "Lo hizo".
        FiltrosColumna.Agregar(Me, grid, 16, topGrid,
            New (String, String)() {("usuario", "Lo hizo")})
        topGrid += 32
        ' The height leaves 272 px at the bottom of the client area H. The label sits at H - 264
        ' (18 high) and the detail grid at H - 242 (230 high, ending 12 px above the edge).
        grid.SetBounds(16, topGrid, ClientSize.Width - 32, ClientSize.Height - topGrid - altoDetalle - 42)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        ' Only Saldar uses the multiple selection. View, follow-up, cost correction and cancel act
        ' on CurrentRow alone.
        grid.MultiSelect = True
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        AddHandler grid.SelectionChanged, AddressOf CargarDetalle
        AddHandler grid.CellDoubleClick, Sub(a, e) AbrirVisorSoloLectura()
        Controls.Add(grid)

        ' Detalle: rotulo + grid secundario, siempre visibles abajo (regla 5 del doc).
        lblTituloDetalle.Text = "Detalle del documento seleccionado (doble clic arriba abre el documento completo)"
        lblTituloDetalle.Font = New Font(Font.FontFamily, 9, FontStyle.Bold)
        lblTituloDetalle.SetBounds(16, ClientSize.Height - altoDetalle - 34, 700, 18)
        lblTituloDetalle.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Controls.Add(lblTituloDetalle)
        gridDetalle.SetBounds(16, ClientSize.Height - altoDetalle - 12, ClientSize.Width - 32, altoDetalle)
        gridDetalle.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        gridDetalle.ReadOnly = True
        gridDetalle.AllowUserToAddRows = False
        gridDetalle.RowHeadersVisible = False
        gridDetalle.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(gridDetalle)
    End Sub

    ' ===================== Carga de opciones =====================

    Private Sub CargarTipos()
        Dim dt = ClienteApi.ObtenerTiposCompraParaCombo()
        ' (todos) solo en la consulta generica; en la de tipo fijo no tiene caso.
        If tipoCodigoFijo Is Nothing Then
            Dim todos = dt.NewRow()
            ' Buscar reads this DBNull code as "no type filter".
            todos("codigo") = DBNull.Value
            todos("nombre") = "(todos)"
            dt.Rows.InsertAt(todos, 0)
        End If
        cboTipo.DisplayMember = "nombre"
        cboTipo.ValueMember = "codigo"
        cboTipo.DataSource = dt
        If tipoCodigoFijo IsNot Nothing Then
            cboTipo.SelectedValue = tipoCodigoFijo
            cboTipo.Enabled = False
            ' El titulo dice de que clase de documento es la consulta.
            Dim nombreTipo = If(cboTipo.SelectedIndex >= 0, cboTipo.Text, tipoCodigoFijo)
            Text = "Consulta de " & nombreTipo
        End If
    End Sub

    Private Sub CargarProveedores()
        ' El proveedor se elige con la lupa del filtro; no hay un combo que llenar.
    End Sub

    ' ===================== Consulta =====================

    Private Sub Buscar()
        Dim prov As Integer? = proveedorFiltroId
        Dim estatus = If(cboEstatus.Text = "(todos)", Nothing, cboEstatus.Text)
        ' En la consulta generica se respeta el tipo elegido; en la vista de tipo fijo, siempre el del fijo.
        Dim tipo = If(tipoCodigoFijo, If(cboTipo.SelectedValue Is Nothing OrElse IsDBNull(cboTipo.SelectedValue),
                                         Nothing, Convert.ToString(cboTipo.SelectedValue)))

        ' Folio opcional (consistente con la consulta de ventas): vacio = todos los del
        ' rango de fechas; con folio = buscar ese documento.
        Dim folio As Long? = Nothing
        If Not String.IsNullOrWhiteSpace(txtFolio.Text) Then
            Dim f As Long
            ' A non-numeric folio aborts before the server call, leaving the previous results in
            ' the grid.
            If Not Long.TryParse(txtFolio.Text.Trim(), f) Then
                MessageBox.Show("El folio debe ser un numero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtFolio.Focus() : Return
            End If
            folio = f
        End If

        Try
            Dim dt = ClienteApi.ObtenerComprasParaConsulta(prov, estatus, dtpDesde.Value.Date, dtpHasta.Value.Date,
                                                           folio, tipo, Nothing)
            grid.DataSource = dt
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' On a failed query the column setup below is skipped, and the grid keeps whatever it
            ' showed before.
            Return
        End Try

        ' Column settings are reapplied after every bind, since the columns come from the returned
        ' table.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        If grid.Columns.Contains("tipo_codigo") Then grid.Columns("tipo_codigo").Visible = False
        If grid.Columns.Contains("serie") Then grid.Columns("serie").Visible = False
        ' La columna de tipo se oculta cuando la consulta ya es de un solo tipo fijo.
        ConfigurarColumna(grid, "tipo", "Tipo", 170, visible:=tipoCodigoFijo Is Nothing)
        ' Folio compuesto: se oculta el numerico crudo.
        If grid.Columns.Contains("folio") Then grid.Columns("folio").Visible = False
        ConfigurarColumna(grid, "folio_texto", "Folio", 170)
        ConfigurarColumna(grid, "fecha", "Fecha", 130)
        ConfigurarColumna(grid, "fecha_vencimiento", "Vencimiento", 100)
        ConfigurarColumna(grid, "proveedor", "Proveedor", 200)
        ConfigurarColumna(grid, "total", "Total", 100)
        ConfigurarColumna(grid, "saldo", "Saldo", 100)
        ' Montos como moneda con separador de miles y 2 decimales (10.1.5).
        For Each col In {"total", "saldo"}
            If grid.Columns.Contains(col) Then
                grid.Columns(col).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
                grid.Columns(col).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next
        ConfigurarColumna(grid, "estatus", "Estatus", 90)
        ConfigurarColumna(grid, "observaciones", "Observaciones", 220)
        gridDetalle.DataSource = Nothing
        CargarDetalle(grid, EventArgs.Empty)

        If grid.Rows.Count = 0 Then
            ' With a folio the message names it, so the user sees that the folio, and not only the
            ' date range, ruled out every row.
            Dim txt = If(folio.HasValue, "No hay documentos con el folio " & folio.Value.ToString() &
                           " en los filtros elegidos.", "No hay documentos en el rango de fechas y filtros elegidos.")
            MessageBox.Show(txt, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' F9 / lupa junto al folio: busqueda amigable por concepto del documento (subseccion
    ''' 14.1.7). Llena el folio y lanza la consulta sobre el documento elegido.
    ''' </summary>
    Private Sub WirearBusquedaFolio()
        Dim abrirBusqueda = Sub()
                                Using busqueda As New BuscarDocumentoForm("COMPRA", txtFolio.Text, tipoCodigoFijo)
                                    If busqueda.ShowDialog(Me) = DialogResult.OK AndAlso busqueda.SelectedDocumentoId > 0 Then
                                        ' Buscar rebinds the grid, so SeleccionarPorId has to run
                                        ' after it. If no row carries the chosen id, nothing is
                                        ' selected by it.
                                        txtFolio.Text = busqueda.SelectedFolio.ToString()
                                        Buscar()
                                        SeleccionarPorId(busqueda.SelectedDocumentoId)
                                    End If
                                End Using
                            End Sub
        ' La lupa va en el mismo contenedor del folio, para que queden juntos.
        Dim btn = CrearBotonBusqueda("Buscar documento de compra (F9)")
        btn.Location = New Point(txtFolio.Right + 4, txtFolio.Top)
        btn.Size = New Size(26, txtFolio.Height)
        ' This relies on AgregarCampo having already given txtFolio a parent, so it must be called
        ' after the folio field is added.
        txtFolio.Parent.Controls.Add(btn)
        AddHandler btn.Click, Sub(s, e) abrirBusqueda()
        AddHandler txtFolio.KeyDown, Sub(s, e)
                                         If e.KeyCode = Keys.F9 Then
                                             e.SuppressKeyPress = True
                                             abrirBusqueda()
                                         End If
                                     End Sub
    End Sub

    ''' <summary>Selecciona en el grid el primer documento cuyo id coincide y lo hace la fila actual.</summary>
    Private Sub SeleccionarPorId(documentoId As Long)
        For Each fila As DataGridViewRow In grid.Rows
            If Convert.ToInt64(fila.Cells("id").Value) = documentoId Then
                fila.Selected = True
                ' The id column is hidden, and a hidden cell cannot become CurrentCell, so the
                ' current cell goes to the first visible column of the matching row instead.
                Dim colVisible = grid.Columns.GetFirstColumn(DataGridViewElementStates.Visible)
                If colVisible IsNot Nothing Then
                    grid.CurrentCell = fila.Cells(colVisible.Index)
                End If
                Return
            End If
        Next
    End Sub

    ' Detalle del documento seleccionado arriba (encabezados tambien fijos).
    Private Sub CargarDetalle(sender As Object, e As EventArgs)
        ' With no rows CurrentRow is Nothing, and the detail is left as it was.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        ' This runs on every selection change, so each move through the grid is a server call.
        Dim dt As Object
        Try
            dt = ClienteApi.ObtenerDetalleDocumentoInventario(Convert.ToInt64(grid.CurrentRow.Cells("id").Value))
        Catch ex As Exception
            gridDetalle.DataSource = Nothing
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        gridDetalle.DataSource = dt
        ConfigurarColumna(gridDetalle, "renglon", "#", 40)
        ConfigurarColumna(gridDetalle, "codigo_articulo", "Codigo", 110)
        ConfigurarColumna(gridDetalle, "descripcion_articulo", "Descripcion", 320)
        ConfigurarColumna(gridDetalle, "cantidad", "Cantidad", 100)
        ConfigurarColumna(gridDetalle, "costo_unitario", "Costo", 100)
        ConfigurarColumna(gridDetalle, "total_linea", "Importe", 100)
        ConfigurarColumna(gridDetalle, "unidad", "Unidad", 60)           ' la presentacion capturada
        ConfigurarColumna(gridDetalle, "cantidad_base", "Cantidad base", 100)   ' el aumento al stock
        ConfigurarColumna(gridDetalle, "unidad_base", "Un. base", 60)
        ConfigurarColumna(gridDetalle, "neto_por_unidad_base", "Neto por un. base", 110)  ' el costo de ese aumento
        For Each col In {"cantidad", "costo_unitario", "total_linea", "cantidad_base", "neto_por_unidad_base"}
            If gridDetalle.Columns.Contains(col) Then
                gridDetalle.Columns(col).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
                gridDetalle.Columns(col).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next
    End Sub

    Private Sub ConfigurarColumna(g As DataGridView, nombre As String, encabezado As String, ancho As Integer,
                                  Optional visible As Boolean = True)
        If Not g.Columns.Contains(nombre) Then Return
        g.Columns(nombre).HeaderText = encabezado
        g.Columns(nombre).Width = ancho
        g.Columns(nombre).Visible = visible
    End Sub

    ' Permiso de captura del tipo que se esta consultando; "" cuando la consulta es generica
    ' (no hay un solo tipo al que agregar) o el tipo no tiene captura asociada aun.
    Private Function PermisoDeCapturaDelTipo() As String
        ' Only the four capturable types map to a permission. CP0105 and any other code fall to ""
        ' and get no + button.
        If tipoCodigoFijo Is Nothing Then Return ""
        Select Case tipoCodigoFijo
            Case "CE0104" : Return "cxpCompra"
            Case "CN0101" : Return "cxpDocPedido"
            Case "CE0102" : Return "cxpDocOrdenEntrada"
            Case "CS0103" : Return "cxpDocAplicacionOrden"
            Case Else : Return ""
        End Select
    End Function

    ' Abre el formulario de captura del tipo fijo para capturar uno nuevo. La compra del dia
    ' usa su pantalla propia (CompraForm); los demas tipos, el formulario generico. Al
    ' cerrar se recarga el grid para que el documento recien capturado aparezca.
    Private Sub NuevoDocumento()
        If tipoCodigoFijo = "CE0104" Then
            Using f As New CompraForm()
                f.ShowDialog(Me)
            End Using
        Else
            Using f As New DocumentoCompraForm(tipoCodigoFijo)
                f.ShowDialog(Me)
            End Using
        End If
        ' Runs whatever the dialog returned, so a closed capture without saving still refreshes.
        Buscar()
    End Sub

    ''' <summary>
    ''' Abre el documento de vista previa (solo lectura) del comprobante seleccionado en
    ''' el grid. Esto es lo que evita abrir por error la orden de captura general desde
    ''' esta consulta: aqui de una compra del dia pagada no se puede modificar nada (el
    ''' documento se cancela y se captura de nuevo).
    ''' </summary>
    Private Sub AbrirVisorSoloLectura()
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona un documento.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim id = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
        ' A read-only viewer: this screen never opens the capture form for an existing document.
        Using v As New DocumentoVentaConsultaForm(id)       ' visor neutro de cabecera + detalle
            v.ShowDialog(Me)
        End Using
    End Sub

    ' Seguimiento del comprobante seleccionado (subseccion 10.6): separado de la
    ' vista previa, con el permiso cxpSeguimiento.
    Private Sub AbrirSeguimiento(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona un documento.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Saldar, Cancelar and Corregir buttons are left out without permission, but Seguimiento
        ' is always shown and checks its permission on click.
        If Not Sesion.TienePermiso("cxpSeguimiento") Then
            MessageBox.Show("No tienes permisos para acceder a: cxpSeguimiento", "Permisos",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim id = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
        Using s As New SeguimientoCompraForm(id)
            s.ShowDialog(Me)
        End Using
    End Sub

    ' =====================================================================
    ' Saldar pedido (10.4.6): un clic deja en cero el pendiente y cierra el
    ' pedido para que deje de aparecer como oportunidad en la salida.
    ' =====================================================================
    Private Sub SaldarClick(sender As Object, e As EventArgs)
        Dim ids = IdsSeleccionados()
        If ids.Count = 0 Then
            MessageBox.Show("Selecciona uno o varios pedidos (Ctrl o Shift para varios).",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Cuantos de los seleccionados ya estan cerrados (cancelados o saldados): esos se
        ' omiten, y se le dice al usuario antes de que confirme.
        Dim cerrados As Integer = 0
        ' Counted over the raw selection, while ids already skips closed rows. Example: five rows
        ' selected, two of them SALDADO, so the prompt asks for 3 and says 2 will be omitted. If
        ' every selected row is closed, ids is empty and the earlier warning fires instead.
        For Each r As DataGridViewRow In grid.SelectedRows
            Dim est = Convert.ToString(If(r.Cells("estatus").Value, ""))
            If est = "CANCELADO" OrElse est = "SALDADO" Then cerrados += 1
        Next
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("¿Saldar " & ids.Count & " pedido(s)?")
        sb.AppendLine()
        sb.AppendLine("Se cierran para que dejen de aparecer como pendientes de surtir")
        sb.AppendLine("y ya no se puedan jalar a una Orden de entrada.")
        sb.AppendLine()
        sb.AppendLine("Lo que YA se surtio no se toca: sigue registrado igual.")
        If cerrados > 0 Then
            sb.AppendLine()
            sb.AppendLine(cerrados & " de los seleccionados ya estan cancelados o saldados; esos se van a omitir.")
        End If
        If MessageBox.Show(sb.ToString(), "Confirmar saldado", MessageBoxButtons.YesNo,
                           MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If
        Try
            ' Without cxpCancelarCompra the Motivo box is never placed on the form, so its text is
            ' empty here.
            Dim res = ClienteApi.SaldarPedidos(ids, Sesion.UsuarioActualID, txtMotivo.Text.Trim())
            Dim msg As New System.Text.StringBuilder
            msg.AppendLine(res.Saldados & " pedido(s) saldado(s).")
            If res.ImportePendienteCerrado <> 0D Then
                msg.AppendLine("Pendiente que dejo de esperarse: $" & FormatoPos.Moneda(res.ImportePendienteCerrado))
            End If
            ' Partial success is possible: Saldados and Errores are reported together, and the
            ' icon is a warning only when nothing was settled.
            If res.Errores IsNot Nothing AndAlso res.Errores.Count > 0 Then
                msg.AppendLine()
                msg.AppendLine("No se pudieron saldar " & res.Errores.Count & ":")
                For Each linea In res.Errores
                    msg.AppendLine("  - " & linea)
                Next
            End If
            MessageBox.Show(msg.ToString(), Text, MessageBoxButtons.OK,
                            If(res.Saldados = 0, MessageBoxIcon.Warning, MessageBoxIcon.Information))
            ' Motivo is shared by Saldar and Cancelar, so it is cleared after either succeeds.
            txtMotivo.Clear()
            Buscar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>Ids de las filas seleccionadas; saldar re-valida cada una en el servidor,
    ''' asi que aqui basta con no mandar lo que ya es evidentemente inutil (cerrados).</summary>
    Private Function IdsSeleccionados() As List(Of Long)
        Dim res As New List(Of Long)
        For Each fila As DataGridViewRow In grid.SelectedRows
            If fila.IsNewRow Then Continue For
            Dim est = Convert.ToString(If(fila.Cells("estatus").Value, ""))
            If est = "CANCELADO" OrElse est = "SALDADO" Then Continue For
            res.Add(Convert.ToInt64(fila.Cells("id").Value))
        Next
        Return res
    End Function

    Private Sub CorregirCostosClick(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona un documento.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        ' Only CANCELADO is refused here; SALDADO and other statuses still open the correction
        ' form.
        If grid.CurrentRow.Cells("estatus").Value?.ToString() = "CANCELADO" Then
            MessageBox.Show("Ese documento esta cancelado: no hay costos que corregir.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Dim id = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
        Using f As New CorregirCostosCompraForm(id)
            f.ShowDialog(Me)
        End Using
        ' Refreshed after the form closes, whatever its result.
        Buscar()
    End Sub

    Private Sub CancelarClick(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona un documento.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If grid.CurrentRow.Cells("estatus").Value?.ToString() = "CANCELADO" Then
            MessageBox.Show("Ese documento ya esta cancelado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' A reason is required to cancel; Saldar sends the same box but accepts it empty.
        If String.IsNullOrWhiteSpace(txtMotivo.Text) Then
            MessageBox.Show("Captura el motivo de la cancelacion.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtMotivo.Focus()
            Return
        End If

        ' Se toman los datos del renglon para el cuadro de confirmacion.
        Dim tipo = Convert.ToString(If(grid.CurrentRow.Cells("tipo").Value, ""))
        Dim folio = Convert.ToString(If(grid.CurrentRow.Cells("folio_texto").Value, ""))
        Dim prov = Convert.ToString(If(grid.CurrentRow.Cells("proveedor").Value, ""))
        Dim total = Convert.ToDecimal(If(grid.CurrentRow.Cells("total").Value, 0D))
        ' Con detalle visible el documento movio existencia: se devuelve al cancelar.
        Dim tieneDetalle = gridDetalle.Rows.Count > 0

        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("¿Cancelar este documento?")
        sb.AppendLine()
        sb.AppendLine(tipo & "  folio " & folio)
        sb.AppendLine("Proveedor: " & prov)
        sb.AppendLine("Total: $" & FormatoPos.Moneda(total))
        sb.AppendLine()
        If tieneDetalle Then sb.AppendLine("Si el documento movio existencia, se revierte.")
        sb.AppendLine("Esta accion no se puede deshacer.")
        If MessageBox.Show(sb.ToString(), "Confirmar cancelacion", MessageBoxButtons.YesNo,
                           MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If
        Try
            Dim id = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
            ClienteApi.CancelarCompra(id, Sesion.UsuarioActualID, txtMotivo.Text.Trim())
            ' Al cancelar se intenta imprimir el comprobante del documento cancelado (10.6).
            Dim aviso = TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoTicket(id, Nothing, False))
            MessageBox.Show("Documento cancelado." & aviso, Text, MessageBoxButtons.OK,
                            If(aviso = "", MessageBoxIcon.Information, MessageBoxIcon.Warning))
            txtMotivo.Clear()
            Buscar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
