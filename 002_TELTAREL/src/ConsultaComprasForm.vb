''' <summary>
''' Consulta / recupera compras: muestra los documentos de compra (encabezado y su detalle) y
''' deja consultarlos o, en el caso del pedido, modificarlos.
''' Es la consulta de la familia Cuentas por pagar: pedidos, ordenes de entrada y compras
''' directas aparecen aqui igual que las cotizaciones aparecen en la consulta del modulo de
''' ventas. Por eso recibe el tipo de documento (ConsultaComprasForm / ConsultaComprasForm("CN0101")):
''' sin tipo muestra todos los documentos de la familia, con uno solo la consulta queda
''' fija en ese tipo (capturar + nuevo) y, si ese tipo tiene modificacion, incluye modificar.
''' </summary>
Partial Public Class ConsultaComprasForm
    Inherits Form

    ' Tipo de documento al que esta fijada la consulta: Nothing = la consulta muestra la
    ' familia "Compras" completa; un codigo la fija a ese tipo y deja capturar uno nuevo directo,
    ' e incluye modificar el documento si ese tipo tiene modificacion.
    Private ReadOnly tipoCodigoFijo As String

    Private proveedorFiltroId As Integer?

    Public Sub New()
        Me.New(Nothing)
    End Sub

    Public Sub New(tipoCodigo As String)
        ' Blank or whitespace is stored as Nothing, so every "whole family" check only needs to
        ' test for Nothing, and the code comparisons below never see an empty string.
        tipoCodigoFijo = If(String.IsNullOrWhiteSpace(tipoCodigo), Nothing, tipoCodigo)

        Text = "Consulta de compras"
        Width = 1560
        Height = 900
        MinimumSize = New Size(1480, 700)
        StartPosition = FormStartPosition.CenterScreen

        ' Columnas que el usuario puede mostrar u ocultar desde el selector de columnas del grid:
        ' el catalogo declara visibles las columnas predeterminadas y Vencimiento como opcional,
        ' oculta por defecto y disponible para mostrarse segun se necesite.
        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("folio_texto", "Folio", 170),
            SelectorColumnasGrid.ColumnaVisible("fecha", "Fecha", 130),
            SelectorColumnasGrid.ColumnaVisible("proveedor", "Proveedor", 200),
            SelectorColumnasGrid.ColumnaVisible("usuario", "Lo hizo", 120),                             ' quien lo hizo
            SelectorColumnasGrid.ColumnaVisible("total", "Total", 100),
            SelectorColumnasGrid.ColumnaVisible("saldo", "Saldo", 100),
            SelectorColumnasGrid.ColumnaVisible("estatus", "Estatus", 90),
            SelectorColumnasGrid.ColumnaVisible("observaciones", "Observaciones", 220),
            SelectorColumnasGrid.ColumnaOpcional("fecha_vencimiento", "Vencimiento", 100))

        ' Order matters here. Construir reads tipoCodigoFijo, which is already set. CargarTipos
        ' has to fill the type combo before Buscar reads its SelectedValue. Buscar runs last so
        ' the first load uses every default filter.
        Construir()
        PanelModulo.MostrarResumen(grid, "estatus", "total")
        CargarTipos()
        CargarProveedores()
        Buscar()

        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        grpFiltros.Text = "Filtros"
        ' The filters box runs from x=16 to ClientSize.Width-380. The actions box starts at
        ' ClientSize.Width-372, leaving an 8 px gap. Both keep a 16 px margin from the form edges.
        grpFiltros.SetBounds(16, 12, ClientSize.Width - 396, 122)
        grpFiltros.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grpFiltros)

        grpAcciones.Text = "Acciones sobre el documento seleccionado"
        grpAcciones.SetBounds(ClientSize.Width - 372, 12, 356, 122)
        grpAcciones.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Controls.Add(grpAcciones)

        Dim y = 30
        UiHelpers.AgregarCampo(grpFiltros, "Folio", 16, y, txtFolio, 110, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' Enter en el folio busca, como el buscar documento estilo Torvitia: teclear el folio y dar
        ' Enter no tiene por que obligar a usar el boton.
        AddHandler txtFolio.KeyDown, Sub(s, e)
                                         ' Enter searches straight from the folio box.
                                         ' SuppressKeyPress stops the key from also reaching the
                                         ' TextBox. WirearBusquedaFolio adds a second KeyDown
                                         ' handler for F9, and both handlers stay active.
                                         If e.KeyCode = Keys.Enter Then
                                             e.SuppressKeyPress = True
                                             Buscar()
                                         End If
                                     End Sub
        ' Y el folio tambien tiene boton: el lupa (F9), como el buscar documento estilo Torvitia,
        ' limitado al tipo de documento al que esta amarrada la consulta.
        WirearBusquedaFolio()
        UiHelpers.AgregarCampo(grpFiltros, "Tipo", 260, y, cboTipo, 250, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        cboTipo.DropDownStyle = ComboBoxStyle.DropDownList
        ' El proveedor se elige con el lupa (boton de busqueda rapida); una vez elegido se quita
        ' con la X para volver a ver todos.
        UiHelpers.AgregarCampo(grpFiltros, "Proveedor", 600, y, txtProveedor, 320, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        txtProveedor.Text = "(todos)"
        ' boton lupa de busqueda rapida (F9) para elegir el proveedor
        Dim btnBuscarProveedor = modBusquedaRapida.CrearBotonBusqueda("Buscar proveedor (F9)")
        ' Placed from txtProveedor.Right, so AgregarCampo must already have positioned the text
        ' box.
        btnBuscarProveedor.SetBounds(txtProveedor.Right + 4, txtProveedor.Top, 26, txtProveedor.Height)
        grpFiltros.Controls.Add(btnBuscarProveedor)
        Dim AbrirBusquedaProveedor = Sub()
                                         Using buscar As New BuscarProveedorForm(
                                             If(txtProveedor.Text = "(todos)", "", txtProveedor.Text), 0, False, Nothing, False, False)
                                             ' If the dialog is cancelled or returns an id of zero
                                             ' or less, the current supplier filter and its text
                                             ' stay as they were.
                                             If buscar.ShowDialog(Me) <> DialogResult.OK OrElse buscar.SelectedProveedorId <= 0 Then Exit Sub
                                             proveedorFiltroId = buscar.SelectedProveedorId
                                             txtProveedor.Text = buscar.SelectedNombre
                                             Me.Buscar()
                                         End Using
                                     End Sub
        AddHandler btnBuscarProveedor.Click, Sub() AbrirBusquedaProveedor()
        AddHandler txtProveedor.KeyDown, Sub(s, e)
                                             If e.KeyCode = Keys.F9 Then
                                                 e.SuppressKeyPress = True : AbrirBusquedaProveedor()
                                             End If
                                         End Sub
        ' boton para quitar el filtro del proveedor (ver todos); se alinea junto al lupa
        Dim btnQuitarProv As New Button With {
            .Text = "✕", .Width = 26, .Height = txtProveedor.Height,
            .Left = btnBuscarProveedor.Right + 2, .Top = txtProveedor.Top
        }
        Call New ToolTip().SetToolTip(btnQuitarProv, "Quitar el filtro: ver todos los proveedores")
        grpFiltros.Controls.Add(btnQuitarProv)
        AddHandler btnQuitarProv.Click, Sub()
                                            ' Clearing the filter sets the id back to Nothing, so
                                            ' Buscar stops filtering by supplier.
                                            proveedorFiltroId = Nothing
                                            txtProveedor.Text = "(todos)"
                                            Buscar()
                                        End Sub

        y += 40
        UiHelpers.AgregarCampo(grpFiltros, "Desde", 16, y, dtpDesde, 130, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' The default start is day 1 of the previous month. In month M the start is day 1 of M-1.
        ' In January, AddMonths(-1) rolls back to December 1 of the year before.
        Dim inicioMes = Date.Today.AddMonths(-1)
        dtpDesde.Value = New Date(inicioMes.Year, inicioMes.Month, 1)
        UiHelpers.AgregarCampo(grpFiltros, "Hasta", 260, y, dtpHasta, 130, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        dtpHasta.Value = Date.Today
        UiHelpers.AgregarCampo(grpFiltros, "Estatus", 600, y, cboEstatus, 170, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        cboEstatus.DropDownStyle = ComboBoxStyle.DropDownList
        ' These texts go to the server unchanged as the status filter. "CANCELADO" and "SALDADO"
        ' are also the exact values checked when saldar, cancel and cost correction skip closed
        ' documents.
        cboEstatus.Items.AddRange({"(todos)", "ABIERTO", "LIQUIDADO", "SALDADO", "CANCELADO"})
        cboEstatus.SelectedIndex = 0
        Dim btnBuscar As New Button With {.Text = "Buscar", .Width = 120, .Height = 28}
        btnBuscar.Location = New Point(grpFiltros.Width - 137, y - 5)
        btnBuscar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnBuscar.Click, Sub() Buscar()
        grpFiltros.Controls.Add(btnBuscar)

        ' ---- Acciones sobre el documento seleccionado ----
        ' Si el tipo fijo tiene captura propia y el usuario el permiso, la consulta captura uno
        ' nuevo directo; sin tipo fijo no aparece.
        Dim permisoCaptura = PermisoDeCapturaDelTipo()
        ' An empty permission means no capture for this consulta, and TienePermiso is not called
        ' with "".
        Dim capturaAutorizada = permisoCaptura <> "" AndAlso Sesion.TienePermiso(permisoCaptura)
        If capturaAutorizada Then
            Dim btnNuevo As New Button With {.Text = "+", .Left = 16, .Top = 26, .Width = 34, .Height = 28,
                                             .Font = New Font(Font.FontFamily, 12, FontStyle.Bold)}
            Call New ToolTip().SetToolTip(btnNuevo, "Capturar un documento nuevo de este tipo")
            AddHandler btnNuevo.Click, Sub() NuevoDocumento()
            grpAcciones.Controls.Add(btnNuevo)
        End If
        ' Ver abre encima el visor completo del documento (solo lectura).
        Dim dx = If(capturaAutorizada, 42, 0)
        Dim w = If(capturaAutorizada, 140, 155)
        Dim btnVer As New Button With {.Text = "Ver documento", .Left = 16 + dx, .Top = 26, .Width = w, .Height = 28}
        AddHandler btnVer.Click, Sub() AbrirVisorSoloLectura()
        grpAcciones.Controls.Add(btnVer)
        ' Pantalla de Seguimiento del documento seleccionado; requiere el permiso cxpSeguimiento.
        Dim btnSeg As New Button With {.Text = "Seguimiento", .Left = 16 + dx + w + If(capturaAutorizada, 6, 12), .Top = 26, .Width = w, .Height = 28}
        AddHandler btnSeg.Click, AddressOf AbrirSeguimiento
        grpAcciones.Controls.Add(btnSeg)

        ' Saldar pedido(s): cierra los pedidos para que dejen de estar pendientes de surtir y ya
        ' no se puedan jalar a una Orden de entrada. Lo ya surtido no se toca. Varios de golpe,
        ' en la segunda fila, con su propio permiso.
        If Sesion.TienePermiso("cxpSaldarPedido") Then
            ' btnSaldar and btnCancelar are assigned only when the user has the permission.
            ' Otherwise they stay Nothing, and filaCostos relies on that.
            btnSaldar = New Button With {.Text = "Saldar pedido(s)", .Left = 16, .Top = 60, .Width = 155, .Height = 28}
            AddHandler btnSaldar.Click, AddressOf SaldarClick
            grpAcciones.Controls.Add(btnSaldar)
        End If

        ' Motivo + Cancelar documento (segunda fila y la de abajo).
        If Sesion.TienePermiso("cxpCancelarCompra") Then
            btnCancelar = New Button With {.Text = "Cancelar documento", .Left = 183, .Top = 60, .Width = 155, .Height = 28}
            AddHandler btnCancelar.Click, AddressOf CancelarClick
            grpAcciones.Controls.Add(btnCancelar)
            ' txtMotivo is placed on the form only with the cancel permission. Without it the box
            ' stays empty, and SaldarClick sends an empty reason.
            UiHelpers.AgregarCampo(grpAcciones, "Motivo", 16, 96, txtMotivo, 215, 24, UiHelpers.AnchoLabelCompacto, Nothing)
            grpAcciones.Height = 134
        End If

        ' Corregir costos: fila propia, debajo de las que haya segun los permisos del usuario.
        Dim filaCostos = If(CObj(btnCancelar) IsNot Nothing, 132,
                            If(CObj(btnSaldar) IsNot Nothing, 96, 60))
        Dim cargoCorregirCostos = Sesion.TienePermiso("invAjusteCosto")
        If cargoCorregirCostos Then
            Dim btnCorregirCostos As New Button With {
                .Text = "Corregir costos", .Left = 16, .Top = filaCostos, .Width = 155, .Height = 28}
            AddHandler btnCorregirCostos.Click, AddressOf CorregirCostosClick
            grpAcciones.Controls.Add(btnCorregirCostos)
        End If
        ' Reimprimir ticket: reimprime cualquier documento sin importar el tipo; va debajo de la
        ' fila de costos si esta aparece.
        Dim filaTicket = If(cargoCorregirCostos, filaCostos + 32, filaCostos)
        Dim btnTicket As New Button With {.Text = "Reimprimir ticket", .Left = 16, .Top = filaTicket, .Width = 155, .Height = 28}
        AddHandler btnTicket.Click, AddressOf ReimprimirClick
        grpAcciones.Controls.Add(btnTicket)
        ' Reimprime la carta del documento, de cualquier tipo.
        Dim btnCarta As New Button With {.Text = "Reimprimir carta", .Left = 183, .Top = filaTicket, .Width = 155, .Height = 28}
        AddHandler btnCarta.Click, AddressOf ReimprimirCartaClick
        grpAcciones.Controls.Add(btnCarta)
        ' 28 px button plus 10 px margin. This replaces any earlier height, so the box always fits
        ' the last printed row.
        grpAcciones.Height = filaTicket + 38

        ' Modificar (pedido de compra): solo el Pedido tiene modificacion.
        If tipoCodigoFijo = "CN0101" AndAlso capturaAutorizada Then
            Dim btnModificar As New Button With {.Text = "Modificar pedido", .Left = 16, .Top = filaTicket + 34,
                                                 .Width = 155, .Height = 28}
            AddHandler btnModificar.Click, Sub() ModificarSeleccionado()
            grpAcciones.Controls.Add(btnModificar)
            ' el grupo crece para que quepa el boton
            grpAcciones.Height = btnModificar.Bottom + 10
        End If

        ' El grid y el detalle parten bajo el grupo de acciones, que crece con cada accion; arriba
        ' del grid va el filtro por la columna Lo hizo.
        Dim altoDetalle = 230
        ' The grid starts at least at 146, just under the 12+122 group plus 12. If the actions box
        ' grew, it starts 12 px under that box. The column filter takes the next 32 px.
        Dim topGrid = Math.Max(146, grpAcciones.Bottom + 12)
        FiltrosColumna.Agregar(Me, grid, 16, topGrid, ("usuario", "Lo hizo"))
        topGrid += 32
        ' The grid bottom is ClientSize.Height-272. The title label sits at Height-264 (18 high),
        ' and the detail grid runs from Height-242 to Height-12.
        grid.SetBounds(16, topGrid, ClientSize.Width - 32, ClientSize.Height - topGrid - altoDetalle - 42)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.MultiSelect = True ' para saldar varios pedidos de un jalon (Ctrl/Shift+clic); la
        ' cancelacion y el detalle toman el renglon en el cursor, que acompana al ultimo elegido.
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        ' Each selection change, including the one caused by replacing DataSource, reloads the
        ' detail for CurrentRow.
        AddHandler grid.SelectionChanged, AddressOf CargarDetalle
        ' Doble clic en un renglon del grid = consulta solo lectura (como en Torvitia)
        AddHandler grid.CellDoubleClick, Sub() AbrirVisorSoloLectura()
        Controls.Add(grid)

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

    Private Sub CargarTipos()
        Dim tabla = ClienteApi.ObtenerTiposCompraParaCombo()
        If tipoCodigoFijo Is Nothing Then
            ' La familia "Compras": opcion para traer todos sus tipos. Con tipo fijo la consulta
            ' lleva solo ese tipo.
            Dim todos = tabla.NewRow()
            todos("codigo") = DBNull.Value
            todos("nombre") = "(todos)"
            tabla.Rows.InsertAt(todos, 0)
        End If
        cboTipo.DisplayMember = "nombre"
        cboTipo.ValueMember = "codigo"
        cboTipo.DataSource = tabla
        If tipoCodigoFijo IsNot Nothing Then
            ' tipo fijo: el combo se muestra fijo (consultar y capturar jalan ese tipo en especifico)
            cboTipo.SelectedValue = tipoCodigoFijo
            cboTipo.Enabled = False
            Dim nombre = If(cboTipo.SelectedIndex >= 0, cboTipo.Text, tipoCodigoFijo)
            Text = "Consulta de " & nombre
        End If
    End Sub

    Private Sub CargarProveedores()
    End Sub

    Private Sub Buscar()
        Dim proveedorId = proveedorFiltroId
        Dim estatus As String = If(cboEstatus.Text = "(todos)", Nothing, cboEstatus.Text)
        ' A fixed type always wins over the combo, which is disabled in that mode anyway.
        Dim tipo As String = If(tipoCodigoFijo, If(cboTipo.SelectedValue Is Nothing OrElse IsDBNull(cboTipo.SelectedValue), Nothing, Convert.ToString(cboTipo.SelectedValue)))
        Dim folio As Long? = Nothing
        If Not String.IsNullOrWhiteSpace(txtFolio.Text) Then
            Dim folioLeido As Long
            ' A non-numeric folio stops the search before any server call, and the current results
            ' stay in the grid.
            If Long.TryParse(txtFolio.Text.Trim(), folioLeido) Then
                folio = folioLeido
            Else
                MessageBox.Show("El folio debe ser un numero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtFolio.Focus() : Return
            End If
        End If
        Try
            ' Only the date part of each picker is sent. The time of day is dropped.
            Dim tabla = ClienteApi.ObtenerComprasParaConsulta(proveedorId, estatus, dtpDesde.Value.Date, dtpHasta.Value.Date, folio, tipo, Nothing)
            grid.DataSource = tabla
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' On failure the previous rows and column settings stay in place.
            Return
        End Try
        ' Setting DataSource regenerates the columns, so headers, widths, hiding and formats must
        ' be reapplied after every search.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        If grid.Columns.Contains("tipo_codigo") Then grid.Columns("tipo_codigo").Visible = False  ' clave corta: interna, no para el usuario
        If grid.Columns.Contains("serie") Then grid.Columns("serie").Visible = False             ' la serie va unida en el folio_texto
        ' En la familia la columna Tipo trae el nombre del documento (Pedido, Aplicacion...); la
        ' consulta fija a un tipo no necesita repetirlo en cada renglon.
        ConfigurarColumna(grid, "tipo", "Tipo", 170, visible:=tipoCodigoFijo Is Nothing)
        If grid.Columns.Contains("folio") Then grid.Columns("folio").Visible = False             ' numero interno del bloque: todo en el folio_texto
        ConfigurarColumna(grid, "folio_texto", "Folio", 170)
        ConfigurarColumna(grid, "fecha", "Fecha", 130)
        ConfigurarColumna(grid, "fecha_vencimiento", "Vencimiento", 100)
        ConfigurarColumna(grid, "proveedor", "Proveedor", 200)
        ConfigurarColumna(grid, "total", "Total", 100)
        ConfigurarColumna(grid, "saldo", "Saldo", 100)
        For Each col In {"total", "saldo"}
            If grid.Columns.Contains(col) Then
                grid.Columns(col).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
                grid.Columns(col).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next
        ConfigurarColumna(grid, "estatus", "Estatus", 90)
        ConfigurarColumna(grid, "observaciones", "Observaciones", 220)
        If grid.CurrentRow Is Nothing Then gridDetalle.DataSource = Nothing
        ' With a folio the message names it, because the other filters (dates, status, supplier)
        ' can still hide that document.
        If grid.Rows.Count = 0 Then
            MessageBox.Show(If(folio.HasValue,
                               "No hay documentos con el folio " & folio.Value.ToString() & " en los filtros elegidos.",
                               "No hay documentos en el rango de fechas y filtros elegidos."),
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>Boton lupa junto al folio y F9: el buscar documento estilo Torvitia, amarrado al
    ''' tipo de documento al que esta la consulta; al elegir uno, se escribe el folio, se busca
    ''' y se selecciona el renglon.</summary>
    Private Sub WirearBusquedaFolio()
        Dim AbrirBusquedaFolio = Sub()
                                     Using buscar As New BuscarDocumentoForm("COMPRA", txtFolio.Text, tipoCodigoFijo)
                                         If buscar.ShowDialog(Me) <> DialogResult.OK OrElse buscar.SelectedDocumentoId <= 0 Then Exit Sub
                                         ' The chosen folio becomes the search filter, and then
                                         ' its row is selected. If the dates or status exclude the
                                         ' document, nothing gets selected.
                                         txtFolio.Text = buscar.SelectedFolio.ToString()
                                         Me.Buscar()
                                         SeleccionarPorId(buscar.SelectedDocumentoId)
                                     End Using
                                 End Sub
        Dim btnBuscarFolio = modBusquedaRapida.CrearBotonBusqueda("Buscar documento de compra (F9)")
        btnBuscarFolio.Location = New Point(txtFolio.Right + 4, txtFolio.Top)
        btnBuscarFolio.Size = New Size(26, txtFolio.Height)
        txtFolio.Parent.Controls.Add(btnBuscarFolio)
        AddHandler btnBuscarFolio.Click, Sub() AbrirBusquedaFolio()
        AddHandler txtFolio.KeyDown, Sub(s, e)
                                         If e.KeyCode = Keys.F9 Then
                                             e.SuppressKeyPress = True : AbrirBusquedaFolio()
                                         End If
                                     End Sub
    End Sub

    ''' <summary>Selecciona y muestra en el grid el renglon de un documento ya cargado por id (lo
    ''' trajo el buscar documento estilo Torvitia).</summary>
    Private Sub SeleccionarPorId(documentoId As Long)
        For Each row As DataGridViewRow In grid.Rows
            ' This needs the "id" column in the results. Compared as Int64 to match the Long ids
            ' used by every action.
            If Convert.ToInt64(row.Cells("id").Value) = documentoId Then
                row.Selected = True
                Dim primera = grid.Columns.GetFirstColumn(DataGridViewElementStates.Visible)
                ' CurrentCell has to be a visible cell, since setting it to one in a hidden column
                ' throws. Moving it also moves CurrentRow, which the detail and single-document
                ' actions read.
                If primera IsNot Nothing Then grid.CurrentCell = row.Cells(primera.Index)
                Exit For
            End If
        Next
    End Sub

    Private Sub CargarDetalle(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Exit Sub
        Dim docId = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
        Dim detalle As Object
        Try
            detalle = ClienteApi.ObtenerDetalleDocumentoInventario(docId)
        Catch ex As Exception
            gridDetalle.DataSource = Nothing
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        gridDetalle.DataSource = detalle
        ' encabezados en español y un orden mas natural para seguir renglon por renglon
        ConfigurarColumna(gridDetalle, "renglon", "#", 40)
        ConfigurarColumna(gridDetalle, "codigo_articulo", "Codigo", 110)
        ConfigurarColumna(gridDetalle, "descripcion_articulo", "Descripcion", 320)
        ConfigurarColumna(gridDetalle, "cantidad", "Cantidad", 100)
        ConfigurarColumna(gridDetalle, "costo_unitario", "Costo", 100)
        ConfigurarColumna(gridDetalle, "total_linea", "Importe", 100)
        ConfigurarColumna(gridDetalle, "unidad", "Unidad", 60)
        ConfigurarColumna(gridDetalle, "cantidad_base", "Cantidad base", 100)            ' para el inventario, en la unidad menor
        ConfigurarColumna(gridDetalle, "unidad_base", "Un. base", 60)
        ConfigurarColumna(gridDetalle, "neto_por_unidad_base", "Neto por un. base", 110) ' costo neto de UNA unidad menor
        For Each col In {"cantidad", "costo_unitario", "total_linea", "cantidad_base", "neto_por_unidad_base"}
            If gridDetalle.Columns.Contains(col) Then
                gridDetalle.Columns(col).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
                gridDetalle.Columns(col).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next
    End Sub

    ''' <summary>
    ''' Silently skipped when the results lack the column, so a missing column does not stop the
    ''' rest of the setup.
    ''' </summary>
    Private Sub ConfigurarColumna(g As DataGridView, nombre As String, encabezado As String, ancho As Integer, Optional visible As Boolean = True)
        If g.Columns.Contains(nombre) Then
            g.Columns(nombre).HeaderText = encabezado
            g.Columns(nombre).Width = ancho
            g.Columns(nombre).Visible = visible
        End If
    End Sub

    ''' <summary>Permiso que cubre la captura del tipo fijo; vacio si la consulta es la familia
    ''' completa o si el tipo no tiene captura desde aqui.</summary>
    Private Function PermisoDeCapturaDelTipo() As String
        ' Returning "" means no capture: no "+" button and no Modificar.
        If tipoCodigoFijo Is Nothing Then Return ""
        Select Case tipoCodigoFijo
            Case "CE0104" : Return "cxpCompra"
            Case "CN0101" : Return "cxpDocPedido"
            Case "CE0102" : Return "cxpDocOrdenEntrada"
            Case "CS0103" : Return "cxpDocAplicacionOrden"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>Abre la captura de un documento nuevo del tipo que tiene abierta la consulta.
    ''' "Capturar compra" (CE0104) corresponde a CompraForm, el documento compacto de compra
    ''' directa; el resto de los documentos abre su propio DocumentoCompraForm.</summary>
    Private Sub NuevoDocumento()
        If tipoCodigoFijo = "CE0104" Then
            ' Paridad Torvitia: "Capturar compra" (CE0104) es un formato aparte, simple y agil.
            Using forma As New CompraForm
                forma.ShowDialog(Me)
            End Using
        Else
            Using forma As New DocumentoCompraForm(tipoCodigoFijo)
                forma.ShowDialog(Me)
            End Using
        End If
        ' Refreshes whether the capture was saved or closed.
        Buscar()
    End Sub

    Private Sub ModificarSeleccionado()
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona un documento.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Opens the modify screen shared with DocumentoVentaConsultaForm. The list is refreshed
        ' only when it returns True.
        If DocumentoVentaConsultaForm.AbrirModificar(Me, Convert.ToInt64(grid.CurrentRow.Cells("id").Value), Nothing) Then Buscar()
    End Sub

    ''' <summary>Ver documento: visor encima, solo lectura y completo, estilo Torvitia.</summary>
    Private Sub AbrirVisorSoloLectura()
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona un documento.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim id = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
        Using visor As New DocumentoVentaConsultaForm(id)
            visor.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>Pantalla de Seguimiento: los documentos que se derivaron de este (el pedido da
    ''' paso a la entrada y al pago, como el pedido al cliente da paso a la remision y la venta).</summary>
    Private Sub AbrirSeguimiento(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona un documento.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Checked here because the button is created without looking at this permission.
        If Not Sesion.TienePermiso("cxpSeguimiento") Then
            MessageBox.Show("No tienes permisos para acceder a: cxpSeguimiento", "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim id = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
        Using ventana As New SeguimientoCompraForm(id)
            ventana.ShowDialog(Me)
        End Using
    End Sub

    Private Sub SaldarClick(sender As Object, e As EventArgs)
        Dim ids = IdsSeleccionados()
        ' This is zero when nothing is selected, and also when every selected row is already
        ' cancelled or settled.
        If ids.Count = 0 Then
            MessageBox.Show("Selecciona uno o varios pedidos (Ctrl o Shift para varios).",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim cerrados = 0
        ' Uses the same status test as IdsSeleccionados, but only to report how many rows are left
        ' out. Those rows are already excluded from ids.
        For Each fila As DataGridViewRow In grid.SelectedRows
            Dim est = Convert.ToString(If(fila.Cells("estatus").Value, ""))
            If est = "CANCELADO" OrElse est = "SALDADO" Then cerrados += 1
        Next
        Dim aviso As New System.Text.StringBuilder
        aviso.AppendLine("¿Saldar " & ids.Count & " pedido(s)?")
        aviso.AppendLine()
        aviso.AppendLine("Se cierran para que dejen de aparecer como pendientes de surtir")
        aviso.AppendLine("y ya no se puedan jalar a una Orden de entrada.")
        aviso.AppendLine()
        aviso.AppendLine("Lo que YA se surtio no se toca: sigue registrado igual.")
        If cerrados > 0 Then
            aviso.AppendLine()
            aviso.AppendLine(cerrados & " de los seleccionados ya estan cancelados o saldados; esos se van a omitir.")
        End If
        If MessageBox.Show(aviso.ToString(), "Confirmar saldado",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Exit Sub
        Try
            Dim resultado = ClienteApi.SaldarPedidos(ids, Sesion.UsuarioActualID, txtMotivo.Text.Trim())
            Dim mensaje As New System.Text.StringBuilder
            mensaje.AppendLine(resultado.Saldados & " pedido(s) saldado(s).")
            ' The pending amount line appears only when it is not zero.
            If resultado.ImportePendienteCerrado <> 0 Then
                mensaje.AppendLine("Pendiente que dejo de esperarse: $" & FormatoPos.Moneda(resultado.ImportePendienteCerrado))
            End If
            If resultado.Errores IsNot Nothing AndAlso resultado.Errores.Count > 0 Then
                mensaje.AppendLine()
                mensaje.AppendLine("No se pudieron saldar " & resultado.Errores.Count & ":")
                For Each err As String In resultado.Errores
                    mensaje.AppendLine("  - " & err)
                Next
            End If
            MessageBox.Show(mensaje.ToString(), Text, MessageBoxButtons.OK,
                            If(resultado.Saldados = 0, MessageBoxIcon.Warning, MessageBoxIcon.Information))
            ' The reason is cleared only after a successful call. On error it stays for a retry.
            txtMotivo.Clear()
            Buscar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>Los ids de los seleccionados (Ctrl/Shift+clic), descartando los ya
    ''' cancelados o saldados y el renglon "nuevo" del grid.</summary>
    Private Function IdsSeleccionados() As List(Of Long)
        Dim ids As New List(Of Long)
        For Each fila As DataGridViewRow In grid.SelectedRows
            If fila.IsNewRow Then Continue For
            Dim est = Convert.ToString(If(fila.Cells("estatus").Value, ""))
            If est = "CANCELADO" OrElse est = "SALDADO" Then Continue For
            ids.Add(Convert.ToInt64(fila.Cells("id").Value))
        Next
        Return ids
    End Function

    ''' <summary>Reimprime el ticket de cualquier documento sin importar el tipo.</summary>
    Private Sub ReimprimirClick(sender As Object, e As EventArgs)
        Dim docId As Long
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona el documento que quieres reimprimir.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        docId = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
        ' IntentarImprimir returns "" on success, and any other text is shown as the warning.
        Dim error_ = TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoTicket(docId, Nothing, False))
        If error_ <> "" Then MessageBox.Show(error_.Trim(), Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    ''' <summary>Reimprime la carta del documento elegido.</summary>
    Private Sub ReimprimirCartaClick(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona el documento que quieres reimprimir.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim doc = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
        Try
            ' The suggested file name uses the document id, for example "documento-125.pdf".
            Dim resultado = FormatosImpresosForm.ImprimirPdf(ClienteApi.PdfCartaDocumento(doc), "documento-" & doc & ".pdf")
            If resultado <> "" Then MessageBox.Show(resultado.Trim(), Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>Corrige costos: abre la correccion de costos del documento elegido, si no
    ''' esta cancelado.</summary>
    Private Sub CorregirCostosClick(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona un documento.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' A null status gives Nothing, which does not equal "CANCELADO", so that row goes on to
        ' the correction.
        If grid.CurrentRow.Cells("estatus").Value?.ToString() = "CANCELADO" Then
            MessageBox.Show("Ese documento esta cancelado: no hay costos que corregir.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Using forma As New CorregirCostosCompraForm(
            Convert.ToInt64(grid.CurrentRow.Cells("id").Value))
            forma.ShowDialog(Me)
        End Using
        ' el re-costeo puede haber recalculado el renglon: la consulta refleja el costo nuevo
        ' apenas vuelve, sin tener que buscar de nuevo a mano.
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
        If String.IsNullOrWhiteSpace(txtMotivo.Text) Then
            MessageBox.Show("Captura el motivo de la cancelacion.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtMotivo.Focus() : Return
        End If
        ' Read before confirming, so the message identifies the document. Null cells fall back to
        ' "" or 0.
        Dim elTipo = Convert.ToString(If(grid.CurrentRow.Cells("tipo").Value, ""))
        Dim elFolio = Convert.ToString(If(grid.CurrentRow.Cells("folio_texto").Value, ""))
        Dim elProveedor = Convert.ToString(If(grid.CurrentRow.Cells("proveedor").Value, ""))
        Dim elTotal = Convert.ToDecimal(If(grid.CurrentRow.Cells("total").Value, 0D))
        ' gridDetalle holds the lines of the current row loaded by CargarDetalle, so the
        ' stock-reversal note appears only when the document has lines.
        Dim traeDetalle As Boolean = gridDetalle.Rows.Count > 0
        Dim aviso As New System.Text.StringBuilder
        aviso.AppendLine("¿Cancelar este documento?")
        aviso.AppendLine()
        aviso.AppendLine(elTipo & "  folio " & elFolio)
        aviso.AppendLine("Proveedor: " & elProveedor)
        aviso.AppendLine("Total: $" & FormatoPos.Moneda(elTotal))
        aviso.AppendLine()
        If traeDetalle Then aviso.AppendLine("Si el documento movio existencia, se revierte.")
        aviso.AppendLine("Esta accion no se puede deshacer.")
        If MessageBox.Show(aviso.ToString(), "Confirmar cancelacion",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Exit Sub
        Try
            Dim id = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
            ClienteApi.CancelarCompra(id, Sesion.UsuarioActualID, txtMotivo.Text.Trim())
            ' se imprime el comprobante de la cancelacion; si falla, el aviso se agrega al mensaje.
            Dim error_ = TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoTicket(id, Nothing, False))
            ' The print error text is appended right after the confirmation. When it is empty the
            ' Information icon is kept.
            MessageBox.Show("Documento cancelado." & error_, Text, MessageBoxButtons.OK,
                            If(error_ = "", MessageBoxIcon.Information, MessageBoxIcon.Warning))
            txtMotivo.Clear()
            Buscar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
