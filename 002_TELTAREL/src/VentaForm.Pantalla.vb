''' <summary>
''' Lo que el armado del punto de venta engancha y sus piezas llaman: el detalle del ticket y sus
''' totales, el cliente, las familias y la matriz de articulos, la seleccion de un articulo con sus
''' listas y unidades, los kits y promociones del renglon, los botones de la caja y el cobro.
''' </summary>
Partial Public Class VentaForm

    ' Lista del cliente elegido, con su id para no arrastrarla a otro cliente.
    Private listaPrecioClienteVigente As (clienteId As Integer, listaPrecioId As Integer)?
    ' El teclado de busqueda lo abrio el cajero: sigue abierto mientras Codigo tiene el foco.
    Private modoLocal As Boolean

#Region "Detalle y totales"

    ''' <summary>
    ''' Column types must be in place before the grid binds, because AutoGenerateColumns builds the
    ''' grid columns from this schema. The handler is attached before DataSource is set so that the
    ''' first DataBindingComplete already configures the cashier's columns.
    ''' </summary>
    Private Sub PrepararTablaDetalle()
        For Each c In {("articulo_id", GetType(Integer)), ("almacen_id", GetType(Integer)), ("unidad_id", GetType(Integer)),
                       ("codigo", GetType(String)), ("descripcion", GetType(String)), ("cantidad", GetType(Decimal)),
                       ("precio_unitario", GetType(Decimal)), ("precio_catalogo", GetType(Decimal)), ("precio_lista_base", GetType(Decimal)),
                       ("descuento_pct", GetType(Decimal)), ("costo_promedio", GetType(Decimal)), ("descuento_importe", GetType(Decimal)),
                       ("impuesto_importe", GetType(Decimal)), ("total_linea", GetType(Decimal)), ("margen_pct", GetType(Decimal)),
                       ("detalle_referencia_id", GetType(Long)), ("pedido_id", GetType(Long)), ("pendiente_pedido", GetType(Decimal)),
                       ("unidad_pedido", GetType(Integer)), ("orden_hermana_id", GetType(Long)), ("kit_articulo_id", GetType(Integer)),
                       ("kit_grupo", GetType(Integer)), ("kit_descuento", GetType(Decimal)), ("promocion_id", GetType(Integer)),
                       ("promocion_tomado", GetType(Decimal)), ("promocion_descuento", GetType(Decimal)), ("precio_guardado", GetType(Decimal)),
                       ("aviso_ticket", GetType(String))}
            detalle.Columns.Add(c.Item1, c.Item2)
        Next
        ' Rows built in code never set these computed money columns. The zero default keeps
        ' Convert.ToDecimal in RecalcularTotales, PintarBajoCosto and LineasDeVenta from meeting
        ' DBNull on a fresh row. Convert.ToDecimal(DBNull.Value) throws InvalidCastException.
        For Each cero In {"descuento_pct", "costo_promedio", "descuento_importe", "impuesto_importe", "total_linea", "margen_pct"}
            detalle.Columns(cero).DefaultValue = 0D
        Next
        ' La matriz de articulos: id, codigo, descripcion, precio, imagen y si esta en cero.
        productosFiltrados.Columns.Add("id", GetType(Integer))
        ' The order matters: CargarProductos fills this table with a positional Rows.Add (id,
        ' codigo, descripcion, precio_venta1, imagen_hash, en_cero). RecuadrarPanelProductos takes
        ' a non-zero column count as proof that this setup has run.
        productosFiltrados.Columns.Add("codigo", GetType(String))
        productosFiltrados.Columns.Add("descripcion", GetType(String))
        productosFiltrados.Columns.Add("precio_venta1", GetType(Decimal))
        productosFiltrados.Columns.Add("imagen_hash", GetType(String))
        productosFiltrados.Columns.Add("en_cero", GetType(Boolean))

        grid.AutoGenerateColumns = True
        ' Las columnas se generan al enlazar (con la ventana ya creada): ahi se dejan las del cajero.
        AddHandler grid.DataBindingComplete, Sub() ConfigurarColumnasDetalle()
        ' Setting DataSource generates the grid columns and raises DataBindingComplete. It can be
        ' raised again on later list resets, so ConfigurarColumnasDetalle has to tolerate repeated
        ' calls.
        grid.DataSource = detalle
    End Sub

    Private Sub ConfigurarColumnasDetalle()
        ' FillWeight 260 works as a done marker, set at the end of this method. A second
        ' DataBindingComplete returns here without redoing widths and headers. It also returns if
        ' binding has not produced the descripcion column yet.
        If Not grid.Columns.Contains("descripcion") OrElse grid.Columns("descripcion").FillWeight = 260 Then Return
        Dim visibles As New Dictionary(Of String, String) From {
            {"codigo", "Codigo"}, {"descripcion", "Articulo"}, {"cantidad", "Cantidad"}, {"precio_unitario", "Precio"},
            {"descuento_importe", "Desc."}, {"total_linea", "Importe"}, {"margen_pct", "Margen %"}}
        For Each col As DataGridViewColumn In grid.Columns
            ' Only the mapped columns show. Margen % also needs cajaAceptaPrecioMargen, which is
            ' the same rule AplicarVisibilidadCosto applies later.
            col.Visible = visibles.ContainsKey(col.Name) AndAlso (col.Name <> "margen_pct" OrElse cajaAceptaPrecioMargen)
            If visibles.ContainsKey(col.Name) Then col.HeaderText = visibles(col.Name)
            ' Only cantidad and precio_unitario start editable. The price column is narrowed again
            ' by permission at the end of the method.
            col.ReadOnly = col.Name <> "cantidad" AndAlso col.Name <> "precio_unitario"
            ' Quantities drop trailing zeros and keep up to three decimals (2.500 shows as "2.5",
            ' 3 as "3"). Every other decimal column shows two decimals with grouping.
            If col.ValueType Is GetType(Decimal) Then col.DefaultCellStyle.Format = If(col.Name = "cantidad", "0.###", "N2")
        Next
        ' Anchos fijos: el relleno automatico no reparte bien con tantas columnas ocultas.
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        ' Widths are in pixels. Each listed name comes from the detalle schema, so each column
        ' exists once binding has run.
        For Each ancho In {("codigo", 110), ("descripcion", 290), ("cantidad", 80), ("precio_unitario", 95), ("descuento_importe", 70), ("total_linea", 105), ("margen_pct", 80)}
            grid.Columns(ancho.Item1).Width = ancho.Item2
        Next
        ' This is set last, so the early-return check at the top only trips once everything above
        ' has been applied.
        grid.Columns("descripcion").FillWeight = 260
        ' Precio y cantidad se cambian con el teclado de la derecha; el precio a mano solo con permiso.
        grid.Columns("precio_unitario").ReadOnly = Not Sesion.TienePermiso("posCambiarPrecio")
    End Sub

    ''' <summary>
    ''' Rows deleted through the grid can stay in the table marked Deleted, and reading their fields
    ''' throws. Every scan, total and DTO in this class therefore goes through this filtered
    ''' snapshot.
    ''' </summary>
    Private Function FilasVivas() As List(Of DataRow)
        Return detalle.Rows.Cast(Of DataRow)().Where(Function(f) f.RowState <> DataRowState.Deleted).ToList()
    End Function

    Private Sub RecalcularTotales()
        Dim filas = FilasVivas()
        ' The subtotal is gross, cantidad × precio_unitario per row. The other three figures are
        ' sums of the per-row stored columns. Example: rows 2 × 10 and 1 × 5 give a subtotal of
        ' 25.
        Dim subtotal = filas.Sum(Function(f) Convert.ToDecimal(f("cantidad")) * Convert.ToDecimal(f("precio_unitario")))
        Dim descuento = filas.Sum(Function(f) Convert.ToDecimal(f("descuento_importe")))
        Dim impuestos = filas.Sum(Function(f) Convert.ToDecimal(f("impuesto_importe")))
        Dim total = filas.Sum(Function(f) Convert.ToDecimal(f("total_linea")))
        lblSubtotal.Text = FormatoPos.Moneda(subtotal)
        lblDescuento.Text = FormatoPos.Moneda(descuento)
        lblImpuestos.Text = FormatoPos.Moneda(impuestos)
        lblTotal.Text = FormatoPos.Moneda(total)
        lblPartidas.Text = filas.Count.ToString()
        ' Any change to the ticket leaves Facturar enabled only when no sale is in progress.
        ' Cobrar calls this with True after a sale is registered.
        AplicarBotonFacturarTicket(False)
        ' The ticket strip is told when the cart empties, for instance after the last row is
        ' removed.
        If filas.Count = 0 Then franjaTickets.CarritoQuedoVacio()
        PintarBajoCosto(filas)
    End Sub

    Private Function TotalVenta() As Decimal
        ' This is the same total_linea sum that RecalcularTotales shows, and it is the amount
        ' handed to PagoForm in Cobrar.
        Return FilasVivas().Sum(Function(f) Convert.ToDecimal(f("total_linea")))
    End Function

    ''' <summary>Pinta los renglones que se venden abajo del costo y los lista al pie del grid.</summary>
    Private Sub PintarBajoCosto(filas As List(Of DataRow))
        ' The label may not exist yet when totals are first recalculated. In that case nothing is
        ' painted.
        If lblBajoCosto Is Nothing Then Return
        Dim lineas As New List(Of String)
        ' Promotion rows are not evaluated. The order of this list matters because the server's
        ' Renglones are matched to it by position.
        Dim evaluables = filas.Where(Function(f) Not EsFilaDePromocion(f)).ToList()
        Dim eval As EvaluacionBajoCostoDTO = Nothing
        ' With no evaluable rows, or when the call fails, eval stays Nothing. Every row is then
        ' repainted normal and an empty list is shown.
        If evaluables.Count > 0 Then
            Try
                eval = ClienteApi.EvaluarBajoCosto(Sesion.SucursalPrincipalID, evaluables.Select(Function(f) New RenglonBajoCostoDTO With {
                    .ArticuloId = Convert.ToInt32(f("articulo_id")), .UnidadId = If(IsDBNull(f("unidad_id")), CType(Nothing, Integer?), Convert.ToInt32(f("unidad_id"))),
                    .Precio = PrecioEfectivo(f)}).ToList(), ClienteActualId())
            Catch
                ' Sin respuesta no se marca nada; el cobro lo vuelve a revisar.
            End Try
        End If
        For Each filaGrid As DataGridViewRow In grid.Rows
            ' Every grid row goes back to the grid's default colors first. A row that is no longer
            ' below cost then loses its old paint.
            filaGrid.DefaultCellStyle.BackColor = grid.DefaultCellStyle.BackColor
            filaGrid.DefaultCellStyle.ForeColor = grid.DefaultCellStyle.ForeColor
            Dim fila = TryCast(filaGrid.DataBoundItem, DataRowView)?.Row
            ' The position in evaluables, not the grid index, selects the server row. Promotion
            ' rows and unbound rows get -1 and are never painted. The bounds check covers a reply
            ' with fewer rows than were sent.
            Dim i = If(fila Is Nothing, -1, evaluables.IndexOf(fila))
            If eval IsNot Nothing AndAlso eval.Aplica AndAlso i >= 0 AndAlso i < eval.Renglones.Count AndAlso eval.Renglones(i).BajoCosto Then
                ' Each below-cost line is both painted on its grid row and collected for the
                ' footer label.
                Dim linea = AvisoBajoCosto.Linea(Convert.ToString(fila("descripcion")), eval.Renglones(i))
                AvisoBajoCosto.PintarFila(filaGrid, linea)
                lineas.Add(linea)
            End If
        Next
        AvisoBajoCosto.Mostrar(lblBajoCosto, lineas)
    End Sub

    Private Shared Function EsFilaDeKit(fila As DataRow) As Boolean
        ' A row belongs to a kit only when kit_articulo_id is non-null and positive. A zero counts
        ' as not a kit.
        Return Not IsDBNull(fila("kit_articulo_id")) AndAlso Convert.ToInt32(fila("kit_articulo_id")) > 0
    End Function

    Private Shared Function EsFilaDePromocion(fila As DataRow) As Boolean
        ' The same rule as EsFilaDeKit, applied to promocion_id.
        Return Not IsDBNull(fila("promocion_id")) AndAlso Convert.ToInt32(fila("promocion_id")) > 0
    End Function

    ''' <summary>Descuento en importe de la promocion o del kit del renglon; Nothing si no tiene.</summary>
    Private Shared Function DescuentoKitDeFila(fila As DataRow) As Decimal?
        ' A promotion's discount takes precedence. A promotion row with a null discount falls
        ' through to the kit check below.
        If EsFilaDePromocion(fila) AndAlso Not IsDBNull(fila("promocion_descuento")) Then Return Convert.ToDecimal(fila("promocion_descuento"))
        If Not EsFilaDeKit(fila) OrElse IsDBNull(fila("kit_descuento")) Then Return Nothing
        Return Convert.ToDecimal(fila("kit_descuento"))
    End Function

    ''' <summary>Precio real del renglon: en un kit, el importe menos su descuento entre la cantidad.</summary>
    Private Shared Function PrecioEfectivo(fila As DataRow) As Decimal
        ' Non-kit rows, promotion rows included, use their unit price unchanged.
        Dim precio = Convert.ToDecimal(fila("precio_unitario"))
        If Not EsFilaDeKit(fila) Then Return precio
        Dim cantidad = Convert.ToDecimal(fila("cantidad"))
        ' A zero quantity returns the list price instead of dividing by zero.
        If cantidad = 0D Then Return precio
        ' Example: 3 units at 10 with a kit discount of 6 give (30 − 6) / 3 = 8. The result is
        ' rounded to four decimals, and a missing discount counts as 0.
        Return Math.Round((cantidad * precio - DescuentoKitDeFila(fila).GetValueOrDefault()) / cantidad, 4)
    End Function

    Private Function SiguienteGrupoKit() As Integer
        ' Groups are numbered as max + 1 over the live rows, or 1 when there are none. After kits
        ' 1 and 2, removing kit 2 makes the next kit 2 again, which cannot collide because no live
        ' row holds it.
        Dim grupos = FilasVivas().Where(Function(f) Not IsDBNull(f("kit_grupo"))).Select(Function(f) Convert.ToInt32(f("kit_grupo"))).ToList()
        Return If(grupos.Count = 0, 1, grupos.Max() + 1)
    End Function

    ''' <summary>Quita los renglones de promocion y devuelve lo que tomaron a los renglones originales.</summary>
    Private Sub DeshacerPromociones()
        ' ToList snapshots the promotion rows because they are removed inside the loop.
        For Each promo In FilasVivas().Where(Function(f) EsFilaDePromocion(f)).ToList()
            Dim tomado = If(IsDBNull(promo("promocion_tomado")), 0D, Convert.ToDecimal(promo("promocion_tomado")))
            If tomado > 0D Then
                ' The taken quantity goes back to the first non-promotion row of the same article,
                ' whatever its unit. Example: an original left at 4 after a promotion took 2
                ' returns to 6.
                Dim original = FilasVivas().FirstOrDefault(Function(f) Not EsFilaDePromocion(f) AndAlso Convert.ToInt32(f("articulo_id")) = Convert.ToInt32(promo("articulo_id")))
                If original IsNot Nothing Then original("cantidad") = Convert.ToDecimal(original("cantidad")) + tomado
            End If
            ' The promotion row is removed whether or not it had taken quantity.
            detalle.Rows.Remove(promo)
        Next
    End Sub

    Private Sub QuitarRenglon(sender As Object, e As EventArgs)
        ' The row comes from the grid's current row through its DataRowView. An empty grid or a
        ' row with no binding yields Nothing.
        Dim fila = TryCast(grid.CurrentRow?.DataBoundItem, DataRowView)?.Row
        If fila Is Nothing Then
            MessageBox.Show(Me, "Toca el renglon que vas a quitar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Any open cell edit is cancelled before rows change under it.
        CancelarEdicionCeldaGrid()
        ' Un componente de kit se va con todo su kit.
        Dim quitar = If(EsFilaDeKit(fila),
                        FilasVivas().Where(Function(f) EsFilaDeKit(f) AndAlso Convert.ToInt32(f("kit_grupo")) = Convert.ToInt32(fila("kit_grupo"))).ToList(),
                        New List(Of DataRow) From {fila})
        ' En modo detalle los renglones que quedan del articulo vuelven al precio de su nueva suma.
        Dim articuloQuitado = If(modoDetalleCaja AndAlso Not IsDBNull(fila("articulo_id")), CType(Convert.ToInt32(fila("articulo_id")), Integer?), Nothing)
        ' Article and unit are read before the removal loop detaches the row.
        Dim unidadQuitada = If(IsDBNull(fila("unidad_id")), CType(Nothing, Integer?), Convert.ToInt32(fila("unidad_id")))
        For Each f In quitar
            detalle.Rows.Remove(f)
        Next
        ' In detail mode, the rows that remain for that article and unit are repriced at their new
        ' summed quantity, or at a hand price if one of them has one.
        If articuloQuitado.HasValue Then RepreciarDetalle(articuloQuitado.Value, unidadQuitada)
        RecalcularTotales()
        ' Focus returns to the quantity box for the next capture.
        txtCantidad.Focus()
    End Sub

    ''' <summary>
    ''' UserDeletingRow fires before the row leaves the table. BeginInvoke defers the totals until
    ''' the deletion has finished.
    ''' </summary>
    Private Sub GridUserDeletingRow(sender As Object, e As DataGridViewRowCancelEventArgs)
        ' El renglon se borra a mano (Supr): los totales se rehacen ya sin el.
        BeginInvoke(New MethodInvoker(Sub() RecalcularTotales()))
    End Sub

    Private Sub BtnNuevaVentaClick(sender As Object, e As EventArgs)
        ' A confirmation is asked only when a sale is in progress. An empty ticket is reset
        ' straight away.
        If TieneVentaEnCurso AndAlso Not PreguntaTouchForm.Confirmar(Me, "¿Limpiar el ticket actual sin cobrarlo?", Text, True) Then Return
        NuevaVenta()
    End Sub

    ''' <summary>Pone el precio de la lista vigente a todos los renglones que no son de kit ni promocion.</summary>
    Private Sub RecotizarConListaDelCliente()
        ' The list is read once, and then each row makes its own server call with its own quantity
        ' and unit. Kit and promotion rows keep their split prices.
        Dim lista = ObtenerListaPrecioActual()
        Dim filas = FilasVivas().Where(Function(f) Not EsFilaDeKit(f) AndAlso Not EsFilaDePromocion(f)).ToList()
        ' The flag stays raised while prices are written straight into the rows, and it is lowered
        ' before the batch recalculation.
        actualizandoGrid = True
        For Each f In filas
            Dim unidad = If(IsDBNull(f("unidad_id")), CType(Nothing, Integer?), Convert.ToInt32(f("unidad_id")))
            Dim precio = ClienteApi.ObtenerPrecioParaCantidadEnUnidad(Convert.ToInt32(f("articulo_id")), Sesion.SucursalPrincipalID, lista, Convert.ToDecimal(f("cantidad")), unidad, ClienteActualId())
            f("precio_unitario") = precio
            ' Writing the catalog price too makes both columns equal, so RepreciarDetalle no
            ' longer treats the row as hand priced.
            f("precio_catalogo") = precio
        Next
        actualizandoGrid = False
        RecalcularRenglonesLote(filas)
        RecalcularTotales()
    End Sub

    ''' <summary>Reprecia todos los renglones del articulo y unidad por su cantidad total (escalas
    ''' por volumen); con precio dado, ese precio va a todos.</summary>
    Private Sub RepreciarPorTotal(articuloId As Integer, unidadId As Integer?, precio As Decimal?)
        ' Rows match on article and on unit through Nullable.Equals, so a null unit matches only
        ' rows whose unit_id is null. Kit and promotion rows are left out.
        Dim filas = FilasVivas().Where(Function(f) Not EsFilaDeKit(f) AndAlso Not EsFilaDePromocion(f) AndAlso Convert.ToInt32(f("articulo_id")) = articuloId AndAlso
                                           Nullable.Equals(If(IsDBNull(f("unidad_id")), CType(Nothing, Integer?), Convert.ToInt32(f("unidad_id"))), unidadId)).ToList()
        ' Un renglon solo ya trae el precio de su cantidad, salvo en modo detalle (quedo solo al quitar otro).
        If filas.Count = 0 OrElse (filas.Count < 2 AndAlso Not precio.HasValue AndAlso Not modoDetalleCaja) Then Return
        ' Example: rows of 3 and 9 pieces ask for the price of 12, and that volume price goes to
        ' both rows. A given price skips the server call.
        Dim nuevo = If(precio, ClienteApi.ObtenerPrecioParaCantidadEnUnidad(articuloId, Sesion.SucursalPrincipalID, ObtenerListaPrecioActual(),
                                                                         filas.Sum(Function(f) Convert.ToDecimal(f("cantidad"))), unidadId, ClienteActualId()))
        actualizandoGrid = True
        For Each f In filas
            f("precio_unitario") = nuevo
            ' A given price leaves precio_catalogo untouched. The rows keep differing from the
            ' catalog, so they are still recognized as hand priced.
            If Not precio.HasValue Then f("precio_catalogo") = nuevo
        Next
        actualizandoGrid = False
        RecalcularRenglonesLote(filas)
    End Sub

    ''' <summary>Modo detalle: cada captura es su renglon, y los del articulo en esa unidad van al precio de la suma
    ''' de sus cantidades, o al que se le puso a mano a uno de ellos (el renglon que llega despues lo hereda).</summary>
    Private Sub RepreciarDetalle(articuloId As Integer, unidadId As Integer?)
        ' A row counts as hand priced when its unit price differs from its catalog price, and the
        ' first such row wins. Boxed Decimal.Equals compares values, so 10.0 equals 10.
        Dim aMano = FilasVivas().FirstOrDefault(Function(f) Not EsFilaDeKit(f) AndAlso Not EsFilaDePromocion(f) AndAlso Convert.ToInt32(f("articulo_id")) = articuloId AndAlso
                                                    Nullable.Equals(If(IsDBNull(f("unidad_id")), CType(Nothing, Integer?), Convert.ToInt32(f("unidad_id"))), unidadId) AndAlso
                                                    Not f("precio_unitario").Equals(f("precio_catalogo")))
        ' Without a hand-priced row, Nothing is passed and RepreciarPorTotal asks the server for
        ' the price of the summed quantity.
        RepreciarPorTotal(articuloId, unidadId, If(aMano Is Nothing, CType(Nothing, Decimal?), Convert.ToDecimal(aMano("precio_unitario"))))
    End Sub

#End Region

#Region "Cliente"

    Private Sub CargarCliente()
        ' The current selection is captured so it can be restored after the data source is
        ' replaced.
        Dim anterior = ObtenerClienteSeleccionado()
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("nombre", GetType(String))
        dt.Columns.Add("lista_precio_id", GetType(Integer))
        ' Id 0 with list 1 is always the first row and survives a server failure. FijaPrecio1
        ' relies on it being at index 0.
        dt.Rows.Add(0, "Publico en general", 1)
        Try
            ' Select("", "nombre") returns every catalog row sorted by name.
            For Each r As DataRow In ClienteApi.ObtenerCatalogoGenerico("cat_clientes", True).Select("", "nombre")
                ' A customer without a list falls back to list 1. The DirectCast gives both
                ' branches of If the type Object.
                dt.Rows.Add(r("id"), r("nombre"), If(IsDBNull(r("lista_precio_id")), DirectCast(1, Object), r("lista_precio_id")))
            Next
        Catch
            ' Sin servidor queda Publico en general.
        End Try
        cboCliente.DisplayMember = "nombre"
        cboCliente.ValueMember = "id"
        cboCliente.DataSource = dt
        ' The previous customer is set again only if there was one.
        If anterior.HasValue Then cboCliente.SelectedValue = anterior.Value
    End Sub

    Private Sub PintarSeleccionCliente(sender As Object, e As EventArgs)
        ' The touch button mirrors whatever the combo shows.
        btnClienteSel.Text = NombreElegido(cboCliente)
    End Sub

    Private Sub PintarSeleccionSurtidor(sender As Object, e As EventArgs)
        btnSurtidorSel.Text = NombreElegido(cboSurtidor)
    End Sub

    Private Sub AbrirSeleccionClienteBoton(sender As Object, e As EventArgs)
        ' The selection button and the search route both open the same touch customer search.
        BuscarClienteTactil()
    End Sub

    Private Sub AbrirBuscadorCliente(sender As Object, e As EventArgs)
        BuscarClienteTactil()
    End Sub

    Private Sub AbrirSeleccionSurtidorBoton(sender As Object, e As EventArgs)
        ' As with customers, both surveyor entry points share one touch search.
        BuscarSurtidorTactil()
    End Sub

    Private Sub AbrirBuscadorSurtidor(sender As Object, e As EventArgs)
        BuscarSurtidorTactil()
    End Sub

    ''' <summary>La venta arranca a Publico en general (lista 1).</summary>
    Private Sub FijaPrecio1(sender As Object, e As EventArgs)
        ' The sale resets to the general public only while no sale is in progress, so a ticket
        ' never changes customer or list under the cashier.
        If cboCliente.Items.Count > 0 AndAlso Not TieneVentaEnCurso Then cboCliente.SelectedIndex = 0
    End Sub

    ''' <summary>Ya a la vista, pinta el credito y la lista del cliente que quedo elegido, y lee el
    ''' tipo de documento con que vende la caja (asi lo tiene tambien si luego falta el servidor).</summary>
    Private Sub WireCambioCliente(sender As Object, e As EventArgs)
        ' ClienteCambio is run by hand with the combo as sender, so the credit and list shown
        ' match the selection that was restored.
        ClienteCambio(cboCliente, EventArgs.Empty)
        Try
            ' The document type is read now and its result discarded. If it fails, Cobrar asks for
            ' it again.
            ObtenerTipoDocumentoVenta()
        Catch
            ' Sin servidor se vuelve a pedir al cobrar.
        End Try
    End Sub

    Private Function NombreListaPrecio(listaId As Integer) As String
        ' The cache is filled once. If the server fails it stays an empty dictionary rather than
        ' Nothing, so later calls do not retry.
        If nombresListaPrecio Is Nothing Then
            nombresListaPrecio = New Dictionary(Of Integer, String)()
            Try
                For Each r As DataRow In ClienteApi.ObtenerListasPrecio().Rows
                    nombresListaPrecio(Convert.ToInt32(r("id"))) = Convert.ToString(r("nombre"))
                Next
            Catch
            End Try
        End If
        Dim nombre As String = Nothing
        ' An unknown id shows a generic name, for example "Lista 5".
        Return If(nombresListaPrecio.TryGetValue(listaId, nombre), nombre, "Lista " & listaId)
    End Function

    Private Function TurnoConcede(operacion As String) As Boolean
        Try
            Dim concede = ClienteApi.ObtenerLoQueConcedeElTurno()
            Dim valor As Boolean
            ' The answer is True only when the server's map holds the operation set to True. A
            ' null map, a missing key or any exception gives False.
            Return concede IsNot Nothing AndAlso concede.TryGetValue(operacion, valor) AndAlso valor
        Catch
            Return False
        End Try
    End Function

#End Region

#Region "Familias y matriz de articulos"

    Private Sub CargarLineas()
        ' The old buttons are cleared before rebuilding.
        UiHelpers.VaciarControles(panelLineas)
        Dim almacen = ObtenerAlmacenSeleccionado()
        ' -1 is the pseudo line for best sellers and always comes first. -2, added after the real
        ' lines, means all articles. A server failure leaves only these two.
        Dim lineas As New List(Of (Integer, String)) From {(-1, "Mas vendidos")}
        Try
            ' Hiding articles with no stock is asked for only when a warehouse is selected.
            For Each r As DataRow In ClienteApi.ObtenerLineasParaVenta(almacen, almacen.HasValue AndAlso ClienteApi.PosOcultaSinExistencia(Sesion.SucursalPrincipalID)).Rows
                lineas.Add((Convert.ToInt32(r("id")), Convert.ToString(r("descripcion"))))
            Next
        Catch
        End Try
        lineas.Add((-2, "Todos"))
        For Each l In lineas
            ' Width leaves room for a vertical scrollbar. AjustarHuecoScrollPanel refits it when
            ' the layout changes.
            Dim b As New Button With {.Text = l.Item2, .Tag = l.Item1, .Height = 56, .Width = panelLineas.ClientSize.Width - 24, .FlatStyle = FlatStyle.Flat,
                                      .UseMnemonic = False, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .Margin = New Padding(4)}
            AddHandler b.Click, AddressOf LineaClick
            tipsLineas.SetToolTip(b, l.Item2)
            panelLineas.Controls.Add(b)
        Next
        lineaSeleccionadaId = -1
        ' The selection resets to best sellers, and the first button (best sellers) becomes the
        ' active one without being tinted.
        botonLineaActivo = panelLineas.Controls.OfType(Of Button)().FirstOrDefault()
    End Sub

    Private Sub LineaClick(sender As Object, e As EventArgs)
        Dim b = DirectCast(sender, Button)
        ' The previously active line gets the system color back before the new one is tinted.
        If botonLineaActivo IsNot Nothing Then botonLineaActivo.BackColor = SystemColors.Control
        b.BackColor = Color.FromArgb(210, 230, 250)
        botonLineaActivo = b
        lineaSeleccionadaId = CInt(b.Tag)
        ' A line change always starts on page 0 and clears any typed search.
        paginaProductos = 0
        txtCodigo.Clear()
        CargarProductos()
    End Sub

    Private Sub panelLineas_RecalcularLayout(sender As Object, e As EventArgs)
        AntenaDatos.AjustarHuecoScrollPanel(panelLineas)
    End Sub

    Private Sub CargarProductos()
        ' The matrix is emptied first. Without a warehouse it stays empty, but paging still runs
        ' and shows an empty page.
        productosFiltrados.Rows.Clear()
        Dim almacen = ObtenerAlmacenSeleccionado()
        If almacen.HasValue Then
            Dim ocultar = ClienteApi.PosOcultaSinExistencia(Sesion.SucursalPrincipalID)
            Dim tabla As DataTable
            ' A Nothing or -1 line means best sellers.
            If lineaSeleccionadaId.GetValueOrDefault(-1) = -1 Then
                tabla = ClienteApi.ObtenerMasVendidosParaVentaTiles(almacen, ocultar)
                ' Sin mas vendidos todavia (tienda nueva) se ven todos.
                If tabla.Rows.Count = 0 AndAlso Not cayendoDeMasVendidos Then tabla = ClienteApi.ObtenerProductosParaVentaTiles(Nothing, almacen, ocultar)
            Else
                ' -2 becomes a null line filter, which asks for every article.
                tabla = ClienteApi.ObtenerProductosParaVentaTiles(If(lineaSeleccionadaId.Value = -2, CType(Nothing, Integer?), lineaSeleccionadaId), almacen, ocultar)
            End If
            For Each r As DataRow In tabla.Rows
                ' The stock column is optional. An article counts as at zero only when the column
                ' exists, is non-null and is ≤ 0.
                Dim enCero = tabla.Columns.Contains("existencia") AndAlso Not IsDBNull(r("existencia")) AndAlso Convert.ToDecimal(r("existencia")) <= 0D
                ' A missing image column stores "", which MostrarPaginaProductos reads as having
                ' no image.
                productosFiltrados.Rows.Add(r("id"), r("codigo"), r("descripcion"), r("precio_venta1"),
                                            If(tabla.Columns.Contains("imagen_hash"), r("imagen_hash"), ""), enCero)
            Next
        End If
        MostrarPaginaProductos()
    End Sub

    ''' <summary>La pagina actual de la matriz: hasta 36 articulos, con Anterior/Siguiente cuando hay mas.</summary>
    Private Sub MostrarPaginaProductos()
        Dim total = productosFiltrados.Rows.Count
        ' Two slots per page are kept for the navigation tiles. Example with ProductosPorPagina
        ' 12: 10 articles per page, and 25 articles give ceiling(2.5) = 3 pages. Max(1, …) gives
        ' an empty list one page.
        Dim paginas = Math.Max(1, CInt(Math.Ceiling(total / CDbl(ProductosPorPagina - 2))))
        ' The page is clamped, so a list that shrank, or a click past the end, cannot leave the
        ' page out of range.
        paginaProductos = Math.Max(0, Math.Min(paginaProductos, paginas - 1))
        ' Tile width splits the panel into ColumnasPorFila columns with 8 px of margin, and never
        ' goes below 80 px.
        Dim ancho = Math.Max(80, (panelProductos.ClientSize.Width - 8) \ ColumnasPorFila - 8)
        ' Rows per page are ProductosPorPagina \ ColumnasPorFila, and a tile is at least 70 px
        ' high.
        Dim alto = Math.Max(70, (panelProductos.ClientSize.Height - 8) \ (ProductosPorPagina \ ColumnasPorFila) - 8)
        panelProductos.SuspendLayout()
        ' Tooltips are dropped before the buttons that carry them are thrown away.
        tipsProductos.RemoveAll()
        UiHelpers.VaciarControles(panelProductos)
        If paginaProductos > 0 Then panelProductos.Controls.Add(TileNavegacion("◀ Anterior", -1, ancho, alto))
        ' In the 12-per-page example, page 2 starts at index 20 and shows items 20 to 24 of 25.
        Dim desde = paginaProductos * (ProductosPorPagina - 2)
        For i = desde To Math.Min(total, desde + ProductosPorPagina - 2) - 1
            Dim r = productosFiltrados.Rows(i)
            Dim enCero = Not IsDBNull(r("en_cero")) AndAlso CBool(r("en_cero"))
            Dim b As New Button With {.Size = New Size(ancho, alto), .Margin = New Padding(4), .FlatStyle = FlatStyle.Flat, .UseMnemonic = False,
                                      .Font = fuenteTile, .Tag = Convert.ToInt32(r("id")), .TextAlign = ContentAlignment.BottomCenter,
                                      .Text = Convert.ToString(r("descripcion")) & Environment.NewLine & FormatoPos.Moneda(Convert.ToDecimal(r("precio_venta1"))) & If(enCero, "  EN 0", ""),
                                      .ForeColor = If(enCero, Color.Firebrick, SystemColors.ControlText)}
            Dim hash = Convert.ToString(r("imagen_hash"))
            If hash <> "" Then
                ' The image height is whatever the tile leaves after the text area, with a minimum
                ' of 24 px.
                b.Image = CacheImagenesPos.ObtenerImagenArticuloCacheada(Convert.ToInt32(r("id")), hash, Math.Max(24, alto - AltoTextoTile))
                b.ImageAlign = ContentAlignment.TopCenter
            End If
            AddHandler b.Click, AddressOf ProductoClick
            tipsProductos.SetToolTip(b, Convert.ToString(r("codigo")) & "  " & Convert.ToString(r("descripcion")))
            panelProductos.Controls.Add(b)
        Next
        ' Siguiente appears only while articles remain after this page. In the example, 20 + 10 <
        ' 25 is false on page 2, so it is hidden.
        If desde + ProductosPorPagina - 2 < total Then panelProductos.Controls.Add(TileNavegacion("Siguiente ▶", 1, ancho, alto))
        panelProductos.ResumeLayout()
        ' The new tiles are moved clear of the search keyboard if it is open.
        DespejarMatrizBajoTeclado()
    End Sub

    Private Function TileNavegacion(texto As String, delta As Integer, ancho As Integer, alto As Integer) As Button
        Dim b As New Button With {.Text = texto, .Size = New Size(ancho, alto), .Margin = New Padding(4), .FlatStyle = FlatStyle.Flat, .Font = fuenteTile,
                                  .BackColor = Color.FromArgb(235, 235, 235)}
        ' Delta is -1 or +1. MostrarPaginaProductos clamps the result, so repeated clicks stay in
        ' range.
        AddHandler b.Click, Sub()
                                paginaProductos += delta
                                MostrarPaginaProductos()
                            End Sub
        Return b
    End Function

    Private Sub RecuadrarPanelProductos(sender As Object, e As EventArgs)
        ' Resize events can come before PrepararTablaDetalle has defined the matrix columns.
        ' Without them, reading en_cero would fail.
        If productosFiltrados.Columns.Count > 0 Then MostrarPaginaProductos()
    End Sub

    ''' <summary>Un articulo tocado en la matriz: en modo rapido entra al ticket; en normal queda elegido.</summary>
    Private Sub ProductoClick(sender As Object, e As EventArgs)
        Dim b = DirectCast(sender, Button)
        ' colorProductoActivo holds the clicked button's own color from before it was tinted, so
        ' the previous tile gets its real color back.
        If botonProductoActivo IsNot Nothing Then botonProductoActivo.BackColor = colorProductoActivo
        colorProductoActivo = b.BackColor
        b.BackColor = Color.FromArgb(210, 230, 250)
        botonProductoActivo = b
        If modoRapidoCaja Then
            ' In fast mode the article goes straight to the ticket and the selection is cleared.
            ' Otherwise it waits for a unit, amount or weight button.
            AgregarArticulo(CInt(b.Tag))
            LimpiarSeleccionArticulo()
        Else
            SeleccionarArticulo(CInt(b.Tag))
        End If
    End Sub

    Private Function NombreParaMostrar(fila As DataRow) As String
        ' A non-blank trimmed short name is preferred, but only when the row's table has that
        ' column.
        If fila.Table.Columns.Contains("nombre_corto") AndAlso Not IsDBNull(fila("nombre_corto")) AndAlso Convert.ToString(fila("nombre_corto")).Trim() <> "" Then Return Convert.ToString(fila("nombre_corto")).Trim()
        Return Convert.ToString(fila("descripcion"))
    End Function

    Private Sub BtnBuscarClick(sender As Object, e As EventArgs)
        ' The flag marks that the cashier opened the keyboard. With empty text, the keyboard is
        ' toggled instead of opening the search.
        modoLocal = True
        If txtCodigo.Text.Trim() = "" Then AlternarTecladoBusqueda() Else AbrirBuscador(txtCodigo.Text)
    End Sub

#End Region

#Region "Articulo elegido"

    Private Sub SeleccionarArticulo(articuloId As Integer)
        ' An unknown article does nothing, and the previous selection stays.
        Dim info = ClienteApi.ObtenerInfoParaRenglonVenta(articuloId)
        If info Is Nothing Then Return
        CancelarEdicionCeldaGrid()
        articuloSeleccionadoId = articuloId
        unidadBaseIdSeleccionada = info.UnidadBaseId
        ' The alternate unit counts only when both its id and its factor are positive. Otherwise
        ' the factor is 1.
        unidadAltIdSeleccionada = If(info.UnidadAltId > 0 AndAlso info.FactorConversion > 0D, info.UnidadAltId, CType(Nothing, Integer?))
        factorConversionSeleccionado = If(info.FactorConversion > 0D, info.FactorConversion, 1D)
        requiereBasculaSeleccionado = info.RequiereBascula
        PintarNombreArticulo(info.Descripcion)
        unidadListas = If(info.UnidadBaseCodigo, "")
        unidadBultoListas = If(info.UnidadAltCodigo, "")
        factorBultoListas = factorConversionSeleccionado
        btnUnidadBase.Text = "Por " & If(info.UnidadBaseCodigo, "pieza")
        btnUnidadBase.Visible = True
        btnUnidadAlterna.Text = "Por " & info.UnidadAltCodigo
        btnUnidadAlterna.Visible = unidadAltIdSeleccionada.HasValue
        ' Por importe ocupa el lugar de la unidad alterna cuando el articulo no tiene.
        btnImporte.Visible = Not unidadAltIdSeleccionada.HasValue AndAlso Not info.EsKit
        btnImporte.Text = "Por importe $"
        btnImporte.Left = btnUnidadAlterna.Left
        btnPesar.Visible = info.RequiereBascula AndAlso usaBasculaEstaCaja
        btnPesar.Text = "Pesar"
        lblFactorConversion.Visible = unidadAltIdSeleccionada.HasValue
        ' Example: a factor of 12 shows "1 <alt> = 12 <base>".
        lblFactorConversion.Text = If(unidadAltIdSeleccionada.HasValue, "1 " & info.UnidadAltCodigo & " = " & FormatoPos.Cantidad(factorConversionSeleccionado) & " " & info.UnidadBaseCodigo, "")
        listasArticulo = New List(Of ListaEscalaVentaDTO)()
        lblExistenciaSeleccionada.Text = ""
        Dim almacen = ObtenerAlmacenSeleccionado()
        If almacen.HasValue Then
            Try
                ' Stock, price lists and reorder data come in one call. A failure keeps the empty
                ' lists and the blank stock label set above.
                Dim ex = ClienteApi.ObtenerExistenciaYEscalasParaVenta(articuloId, almacen.Value, Sesion.SucursalPrincipalID, ObtenerListaPrecioActual())
                listasArticulo = If(ex.Listas, New List(Of ListaEscalaVentaDTO)())
                If muestraExistenciaCaja AndAlso ex.Disponible.HasValue Then lblExistenciaSeleccionada.Text = "Existencia: " & FormatoPos.CantidadPrecisa(ex.Disponible.Value) & " " & unidadListas
                reordenTitulos = {"Minimo", "Maximo", "Reorden", "Venta/dia", "Alcanza"}
                reordenValores = {Cantidad(ex.Minimo), Cantidad(ex.Maximo), Cantidad(ex.PuntoReorden), Cantidad(ex.VentaDiaria), If(ex.DiasAlcanza.HasValue, FormatoPos.Cantidad(ex.DiasAlcanza.Value) & " d", "-")}
                ' Low when the available stock is at or below the reorder point. DibujarReorden
                ' then paints the third value, Reorden, red.
                reordenBajo = ex.PuntoReorden.HasValue AndAlso ex.Disponible.HasValue AndAlso ex.Disponible.Value <= ex.PuntoReorden.Value
                pnlReorden.Visible = muestraReordenEstaCaja
                pnlReorden.Invalidate()
            Catch
            End Try
        End If
        pnlListas.Invalidate()
        AplicarBotonExistenciasGrupo(True)
        ' Focus goes to quantity so the cashier can type before choosing a unit.
        txtCantidad.Focus()
    End Sub

    Private Shared Function Cantidad(valor As Decimal?) As String
        ' A missing value shows as "-".
        Return If(valor.HasValue, FormatoPos.Cantidad(valor.Value), "-")
    End Function

    Private Sub LimpiarSeleccionArticulo()
        ' This undoes everything SeleccionarArticulo set, and also clears capturaPorImporte.
        articuloSeleccionadoId = Nothing
        unidadBaseIdSeleccionada = Nothing
        unidadAltIdSeleccionada = Nothing
        factorConversionSeleccionado = 1D
        requiereBasculaSeleccionado = False
        capturaPorImporte = False
        lblArticuloSeleccionado.Text = ""
        lblExistenciaSeleccionada.Text = ""
        lblFactorConversion.Visible = False
        btnUnidadBase.Visible = False
        btnUnidadAlterna.Visible = False
        btnImporte.Visible = False
        btnPesar.Visible = False
        listasArticulo = New List(Of ListaEscalaVentaDTO)()
        pnlListas.Invalidate()
        pnlReorden.Visible = False
        If botonProductoActivo IsNot Nothing Then botonProductoActivo.BackColor = colorProductoActivo
        botonProductoActivo = Nothing
        AplicarBotonExistenciasGrupo(False)
    End Sub

    Private Sub btnUnidadBase_Click(sender As Object, e As EventArgs)
        If Not articuloSeleccionadoId.HasValue Then Return
        ' The base unit goes through AgregarArticulo with the typed quantity, and the selection is
        ' cleared afterwards.
        AgregarArticulo(articuloSeleccionadoId.Value)
        LimpiarSeleccionArticulo()
    End Sub

    Private Sub btnUnidadAlterna_Click(sender As Object, e As EventArgs)
        ' It requires both a selected article and an alternate unit.
        If Not articuloSeleccionadoId.HasValue OrElse Not unidadAltIdSeleccionada.HasValue Then Return
        Dim cantidad = ObtenerCantidadCapturada()
        ' The factor is passed so the row's cost is scaled to the alternate unit.
        AgregarArticuloConUnidad(articuloSeleccionadoId.Value, cantidad, unidadAltIdSeleccionada.Value, factorConversionSeleccionado)
        txtCantidad.Clear()
        LimpiarSeleccionArticulo()
    End Sub

    ''' <summary>Lo tecleado es un importe: la cantidad es ese importe entre el precio del articulo.</summary>
    Private Sub ConfirmarPorImporte(sender As Object, e As EventArgs)
        If Not articuloSeleccionadoId.HasValue Then Return
        Dim importe As Decimal
        ' Only a decimal point is accepted, in the invariant culture, so signs and thousands
        ' separators fail. Amounts ≤ 0 are rejected too.
        If Not Decimal.TryParse(txtCantidad.Text, NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, importe) OrElse importe <= 0D Then
            MessageBox.Show(Me, "Teclea el importe a vender y vuelve a tocar " & btnImporte.Text & ".", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtCantidad.Focus()
            Return
        End If
        ' This is the price of one unit in the current list, so volume scales do not affect the
        ' conversion.
        Dim precio = ClienteApi.ObtenerPrecioVenta(articuloSeleccionadoId.Value, Sesion.SucursalPrincipalID, ObtenerListaPrecioActual(), 1D)
        If precio <= 0D Then
            MessageBox.Show(Me, "El articulo no tiene precio en la lista del cliente.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        capturaPorImporte = True
        ' Example: an amount of 50 at a price of 12 gives 4.167 units, rounded to three decimals.
        ' That quantity is written back to the box for AgregarArticulo to read.
        txtCantidad.Text = Math.Round(importe / precio, 3).ToString(CultureInfo.InvariantCulture)
        AgregarArticulo(articuloSeleccionadoId.Value)
        LimpiarSeleccionArticulo()
    End Sub

    Private Sub ConfirmarPorPeso(sender As Object, e As EventArgs)
        If Not articuloSeleccionadoId.HasValue Then Return
        ' AgregarArticulo pesa en la bascula los articulos que la piden.
        AgregarArticulo(articuloSeleccionadoId.Value)
        LimpiarSeleccionArticulo()
    End Sub

    Private Sub CantidadTextChanged(sender As Object, e As EventArgs)
        ' The label updates only for an article with an alternate unit, and not while a grid cell
        ' is being edited.
        If Not articuloSeleccionadoId.HasValue OrElse Not unidadAltIdSeleccionada.HasValue OrElse filaEnEdicionGrid IsNot Nothing Then Return
        Dim c = ObtenerCantidadCapturada()
        ' Example: typing 2 with factor 12 shows "2 <alt> = 24 <base>".
        lblFactorConversion.Text = FormatoPos.Cantidad(c) & " " & unidadBultoListas & " = " & FormatoPos.Cantidad(c * factorConversionSeleccionado) & " " & unidadListas
    End Sub

    ''' <summary>Agrega el articulo en la unidad dada (alterna: factor unidades base), al precio de esa unidad.</summary>
    Private Sub AgregarArticuloConUnidad(articuloId As Integer, cantidad As Decimal, unidadId As Integer, factor As Decimal)
        ' A quantity ≤ 0 is ignored without any message.
        If cantidad <= 0D Then Return
        Dim almacen = ObtenerAlmacenSeleccionado()
        If Not almacen.HasValue Then
            MessageBox.Show(Me, "Selecciona un almacen antes de agregar articulos.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim info = ClienteApi.ObtenerInfoParaRenglonVenta(articuloId)
        If info Is Nothing Then Return
        ' Only a plain row of the same article in the same, non-null unit can absorb the quantity.
        Dim existente = FilasVivas().FirstOrDefault(Function(f) Not EsFilaDeKit(f) AndAlso Not EsFilaDePromocion(f) AndAlso
                                                            Convert.ToInt32(f("articulo_id")) = articuloId AndAlso Not IsDBNull(f("unidad_id")) AndAlso Convert.ToInt32(f("unidad_id")) = unidadId)
        ' Outside detail mode, repeated captures add up on one row and are recalculated as a
        ' change of quantity. In detail mode each capture gets its own row.
        If existente IsNot Nothing AndAlso Not modoDetalleCaja Then
            existente("cantidad") = Convert.ToDecimal(existente("cantidad")) + cantidad
            AplicarCambioCantidadOPrecio(existente, "cantidad")
            DesplazarGridAlFinal()
            Return
        End If
        Dim lista = ObtenerListaPrecioActual()
        ' The price is for the captured quantity in this unit, so the first capture already gets
        ' its volume scale.
        Dim precio = ClienteApi.ObtenerPrecioParaCantidadEnUnidad(articuloId, Sesion.SucursalPrincipalID, lista, cantidad, unidadId, ClienteActualId())
        Dim nueva = detalle.NewRow()
        nueva("articulo_id") = articuloId
        nueva("almacen_id") = almacen.Value
        nueva("unidad_id") = unidadId
        nueva("codigo") = info.Codigo
        ' Rows in the alternate unit carry its code after the description.
        nueva("descripcion") = info.Descripcion & If(unidadId = info.UnidadAltId, " (" & info.UnidadAltCodigo & ")", "")
        nueva("cantidad") = cantidad
        nueva("precio_unitario") = precio
        nueva("precio_catalogo") = precio
        ' The base price is the price of one unit, whatever quantity was captured.
        nueva("precio_lista_base") = ClienteApi.ObtenerPrecioParaCantidadEnUnidad(articuloId, Sesion.SucursalPrincipalID, lista, 1D, unidadId, ClienteActualId())
        ' The cost is kept per base unit and scaled by the factor. Example: 3 per base unit × 12 =
        ' 36 per alternate unit.
        nueva("costo_promedio") = info.CostoPromedio * If(factor > 0D, factor, 1D)
        detalle.Rows.Add(nueva)
        RecalcularRenglon(nueva)
        ' In detail mode, the new row and its siblings are repriced right away at the summed
        ' quantity or at the inherited hand price.
        If modoDetalleCaja Then RepreciarDetalle(articuloId, unidadId)
        RecalcularTotales()
        DesplazarGridAlFinal()
    End Sub

    ''' <summary>Un paquete entra como sus componentes, con el precio repartido y su descuento.</summary>
    Private Sub AgregarKit(kitArticuloId As Integer, cantidadKits As Decimal, almacenId As Integer)
        Dim explosion As ExplosionKitDTO
        Try
            ' A failed explosion shows the server's message and adds nothing.
            explosion = ClienteApi.ExplotarKit(kitArticuloId, Sesion.SucursalPrincipalID, ObtenerListaPrecioActual(), cantidadKits)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' Every component of this kit shares one group number, so QuitarRenglon removes them
        ' together.
        Dim grupo = SiguienteGrupoKit()
        Dim nuevas As New List(Of DataRow)
        For Each r In explosion.Renglones
            Dim info = ClienteApi.ObtenerInfoParaRenglonVenta(r.ArticuloId)
            ' A component with no row info is left out of the kit.
            If info Is Nothing Then Continue For
            Dim fila = detalle.NewRow()
            fila("articulo_id") = r.ArticuloId
            fila("almacen_id") = almacenId
            fila("unidad_id") = If(r.UnidadId.HasValue, CObj(r.UnidadId.Value), DBNull.Value)
            fila("codigo") = r.Codigo
            fila("descripcion") = r.Descripcion & "  [" & explosion.KitCodigo & "]"
            fila("cantidad") = r.Cantidad
            fila("precio_unitario") = r.PrecioUnitario
            fila("precio_catalogo") = r.PrecioUnitario
            ' All three price columns get the same split price, so kit rows never look hand
            ' priced.
            fila("precio_lista_base") = r.PrecioUnitario
            fila("descuento_pct") = r.DescuentoPct
            fila("costo_promedio") = info.CostoPromedio
            fila("kit_articulo_id") = explosion.KitArticuloId
            fila("kit_grupo") = grupo
            ' The component's discount amount is stored for PrecioEfectivo and for the DTO in
            ' LineasDeVenta.
            fila("kit_descuento") = r.DescuentoImporte
            detalle.Rows.Add(fila)
            nuevas.Add(fila)
        Next
        RecalcularRenglonesLote(nuevas)
        RecalcularTotales()
        DesplazarGridAlFinal()
    End Sub

    ''' <summary>Las listas de precios del articulo elegido, con sus escalas por volumen.</summary>
    Private Sub PintarPanelListas(sender As Object, e As PaintEventArgs)
        Dim g = e.Graphics
        g.Clear(pnlListas.BackColor)
        ' With no lists the panel is only cleared.
        If listasArticulo Is Nothing OrElse listasArticulo.Count = 0 Then Return
        Dim actual = ObtenerListaPrecioActual()
        Dim y = 4
        Using fuente As New Font("Segoe UI", 11), negrita As New Font("Segoe UI", 11, FontStyle.Bold)
            For Each l In listasArticulo
                ' The list in use for the current customer is drawn in bold.
                Dim f = If(l.ListaId = actual, negrita, fuente)
                Dim precio = If(l.Precio.HasValue, FormatoPos.Moneda(l.Precio.Value), "-")
                g.DrawString(l.Nombre & If(unidadListas = "", "", " (" & unidadListas & ")"), f, Brushes.Black, 6, y)
                g.DrawString(precio, f, Brushes.Black, pnlListas.Width - 130, y)
                ' Each list takes 22 px and each of its scales 20 px.
                y += 22
                For Each esc In l.Escalones
                    g.DrawString("   desde " & FormatoPos.Cantidad(esc.Desde) & ": " & FormatoPos.Moneda(esc.Precio), fuente, Brushes.DimGray, 6, y)
                    y += 20
                Next
                ' The height is checked only after a whole list with its scales. The last list
                ' drawn may spill past the bottom edge.
                If y > pnlListas.Height - 20 Then Exit For
            Next
        End Using
    End Sub

    Private Sub DibujarReorden(sender As Object, e As PaintEventArgs)
        ' This also avoids dividing by zero in the width below.
        If reordenTitulos.Length = 0 Then Return
        ' The columns have equal width, with titles at y 6 and values at y 30.
        Dim ancho = pnlReorden.Width \ reordenTitulos.Length
        Using fuente As New Font("Segoe UI", 8), negrita As New Font("Segoe UI", 10, FontStyle.Bold)
            For i = 0 To reordenTitulos.Length - 1
                e.Graphics.DrawString(reordenTitulos(i), fuente, Brushes.DimGray, i * ancho + 2, 6)
                e.Graphics.DrawString(If(i < reordenValores.Length, reordenValores(i), ""), negrita,
                                      If(reordenBajo AndAlso i = 2, Brushes.Firebrick, Brushes.Black), i * ancho + 2, 30)
            Next
        End Using
    End Sub

    ''' <summary>Precio por utilidad del renglon elegido en el grid.</summary>
    Private Sub AbrirEditorPrecioMargen(sender As Object, e As EventArgs)
        ' The editor acts on the grid's current row.
        Dim fila = TryCast(grid.CurrentRow?.DataBoundItem, DataRowView)?.Row
        If fila Is Nothing Then
            MessageBox.Show(Me, "Toca el renglon al que le pones precio por utilidad.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Kit and promotion rows are refused because their price comes split from the package.
        If EsFilaDeKit(fila) OrElse EsFilaDePromocion(fila) Then
            MessageBox.Show(Me, "Ese renglon es de un paquete o promocion: su precio ya viene repartido.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim costo = Convert.ToDecimal(fila("costo_promedio"))
        If costo <= 0D Then
            MessageBox.Show(Me, "Este articulo no tiene costo promedio: no se puede calcular un precio por utilidad.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' The margin mode is fetched once per form, even if the call fails. After that, the mode
        ' chosen in the dialog is remembered.
        If Not modoMargenElegido Then
            Try
                modoMargen = ClienteApi.ObtenerModoMargen()
            Catch
            End Try
            modoMargenElegido = True
        End If
        Using dlg As New PrecioPorMargenForm(Convert.ToString(fila("codigo")), Convert.ToString(fila("descripcion")), costo, Convert.ToDecimal(fila("precio_unitario")),
                                             Convert.ToDecimal(fila("precio_catalogo")), modoMargen, Nothing, "", "", 0D, False)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            modoMargen = dlg.ModoElegido
            ' The price is written with the flag raised, and then applied through the same path a
            ' typed price takes.
            actualizandoGrid = True
            fila("precio_unitario") = dlg.PrecioResultante
            actualizandoGrid = False
            AplicarCambioCantidadOPrecio(fila, "precio_unitario")
        End Using
    End Sub

    ''' <summary>La columna de margen para quien ve el costo.</summary>
    Private Sub AplicarVisibilidadCosto()
        ' The same visibility rule as in ConfigurarColumnasDetalle.
        If grid.Columns.Contains("margen_pct") Then grid.Columns("margen_pct").Visible = cajaAceptaPrecioMargen
    End Sub

#End Region

#Region "Botones de la caja"

    Private Function ColumnaBoton(columna As Integer) As Integer
        ' Column 1 is at x 1360, and each further column adds one button width plus 6 px. Column 3
        ' is at 1360 + 2 × (BotonAncho + 6).
        Return 1360 + (columna - 1) * (BotonAncho + 6)
    End Function

    Private Sub ConfigurarBotonCuadrado(boton As Button, texto As String, x As Integer, y As Integer)
        boton.Text = texto
        ' The keyboard offset shifts buttons down by a quarter of dyTeclado, using integer
        ' division.
        boton.SetBounds(x, y + dyTeclado \ 4, BotonAncho, BotonAlto)
        boton.FlatStyle = FlatStyle.Flat
        boton.UseMnemonic = False
        boton.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        boton.TabStop = False
    End Sub

    ''' <summary>Todas las acciones caben en una pagina: la pagina 1 muestra las de cobro al frente.</summary>
    Private Sub MostrarPaginaBotones(pagina As Integer)
        ' Both paging buttons are hidden, and the charge buttons are brought to the front of any
        ' that overlap them.
        btnSiguienteBotones.Visible = False
        btnAtrasBotones.Visible = False
        For Each b In {btnCobrar, btnLimpiar, btnEliminarRenglon}
            b.BringToFront()
        Next
    End Sub

    Private Sub AplicarBotonInventarios(cajaAceptaMermas As Boolean)
        ' The invMovimiento permission grants both kinds of movement.
        invPuedeMermar = Sesion.TienePermiso("invMerma") OrElse Sesion.TienePermiso("invMovimiento")
        invPuedeInversa = Sesion.TienePermiso("invMermaInversa") OrElse Sesion.TienePermiso("invMovimiento")
        ' The button needs the cash box flag and at least one of the two permissions.
        btnMermas.Visible = cajaAceptaMermas AndAlso (invPuedeMermar OrElse invPuedeInversa)
    End Sub

    Private Sub AplicarBotonExistenciasGrupo(hayArticulo As Boolean)
        ' Visible by permission, and enabled only while an article is selected.
        puedeExistenciasGrupo = Sesion.TienePermiso("invExistenciasGrupo")
        btnExistenciasGrupo.Visible = puedeExistenciasGrupo
        btnExistenciasGrupo.Enabled = hayArticulo
    End Sub

    Private Sub AplicarBotonFacturarTicket(hayTicketCobrado As Boolean)
        puedeFacturarTicket = Sesion.TienePermiso("fisFacturarCapturados")
        btnFacturarTicket.Visible = puedeFacturarTicket
        ' Enabled right after a charge (True) or whenever the ticket is empty.
        btnFacturarTicket.Enabled = hayTicketCobrado OrElse Not TieneVentaEnCurso
    End Sub

    Private Function TurnoDeCaja() As CajaSesionDTO
        ' Nothing means the current user has no open cash session at this branch.
        Return ClienteApi.ObtenerSesionAbiertaDelUsuario(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
    End Function

    Private Sub AbrirDepositoRetiro(sender As Object, e As EventArgs)
        Dim turno = TurnoDeCaja()
        ' Cash movements need the user's open session.
        If turno Is Nothing Then
            MessageBox.Show(Me, "No tienes una caja abierta.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using f As New CajaMovimientoForm(turno)
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AbrirCobros(sender As Object, e As EventArgs)
        ' The session lookup is passed to the form as returned, without a check here.
        Using f As New CobrosForm(ClienteApi.ObtenerSesionAbiertaParaCobranza(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID), True)
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AbrirPagoProveedores(sender As Object, e As EventArgs)
        ' As with collections, the session is passed as returned.
        Using f As New PagoProveedorCajaForm(ClienteApi.ObtenerSesionAbiertaParaPagoProveedores(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID))
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AbrirDevolucion(sender As Object, e As EventArgs)
        ' The returns manager opens with True as its only argument.
        Using f As New GestorDevolucionesForm(True)
            f.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>Mermas y movimientos de inventario de la caja.</summary>
    Private Sub AbrirFacturaLibre()
        ' This uses the flags set by AplicarBotonInventarios, so that method must have run first.
        InventariosCajaForm.Abrir(Me, invPuedeMermar, invPuedeInversa, Sesion.TienePermiso("invTraspasoAlmacen"), InventariosCajaForm.PuedeFisico())
    End Sub

    Private Sub AbrirExistenciasGrupoDeSeleccion()
        ' It requires a selected article. An article with no row info gets an empty code.
        If Not articuloSeleccionadoId.HasValue Then Return
        Dim info = ClienteApi.ObtenerInfoParaRenglonVenta(articuloSeleccionadoId.Value)
        ExistenciasGrupoForm.AbrirDesdeCaja(Me, articuloSeleccionadoId.Value, If(info?.Codigo, ""))
    End Sub

    Private Sub AbrirFacturarTicket(sender As Object, e As EventArgs)
        Using f As New FacturarTicketForm(True)
            f.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>Precios del articulo elegido (o del que se busque) como los cobra la caja.</summary>
    Private Sub EntrarVentasPorPrecios(sender As Object, e As EventArgs)
        ' Without a selected article, the search is offered first. Cancelling it, or getting an id
        ' ≤ 0, stops here.
        Dim idArticulo = articuloSeleccionadoId.GetValueOrDefault()
        If idArticulo <= 0 Then
            Using buscador As New BuscarArticuloForm("", ObtenerAlmacenSeleccionado(), False, False, False, False)
                If buscador.ShowDialog(Me) <> DialogResult.OK OrElse buscador.SelectedArticuloId <= 0 Then Return
                idArticulo = buscador.SelectedArticuloId
            End Using
        End If
        Using f As New PreciosArticuloCajaForm(idArticulo, Sesion.SucursalPrincipalID)
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub EntrarVentasPorCompras(sender As Object, e As EventArgs)
        Dim turno = TurnoDeCaja()
        ' The session's cash box is looked up among the branch boxes. No session or no box leaves
        ' caja as Nothing.
        Dim caja = If(turno IsNot Nothing AndAlso turno.CajaId.HasValue,
                      ClienteApi.ObtenerCajasSucursal(Sesion.SucursalPrincipalID).FirstOrDefault(Function(x) x.Id = turno.CajaId.Value), Nothing)
        Dim aceptaCompras = caja IsNot Nothing AndAlso caja.AceptaCompras
        ' The purchase session and type come from the box only when it accepts purchases.
        ' Otherwise no session is passed and a fixed type code is used.
        Using f As New CompraTactilForm(If(aceptaCompras, CType(turno.Id, Long?), Nothing), If(aceptaCompras, caja.CompraTipo, "CE0104"), Nothing, Sesion.TienePermiso("posArticulos"))
            f.ShowDialog(Me)
        End Using
    End Sub

#End Region

#Region "Ventana"

    Private Sub FormKeyDown(sender As Object, e As KeyEventArgs)
        ' Keys handled here are marked handled and suppressed. Any other key reaches Return first
        ' and passes through untouched.
        Select Case e.KeyCode
            Case Keys.F9
                AbrirBuscador(txtCodigo.Text)
            Case Keys.F12
                ' F12 charges only when the Cobrar button is visible and enabled, the same as a
                ' click.
                If btnCobrar.Visible AndAlso btnCobrar.Enabled Then Cobrar(btnCobrar, EventArgs.Empty)
            Case Keys.F4
                franjaTickets.Guardar()
            Case Keys.F6
                If btnPrecioMargen.Visible Then AbrirEditorPrecioMargen(btnPrecioMargen, EventArgs.Empty)
            Case Keys.Escape
                ' Escape closes the search keyboard first. Only when it is already closed does it
                ' clear the selection.
                If tecladoBusqueda.Visible Then CerrarTecladoBusqueda() Else LimpiarSeleccionArticulo()
            Case Else
                Return
        End Select
        e.Handled = True
        e.SuppressKeyPress = True
    End Sub

    Private Sub ColocarFranjaSinServidor()
        If franjaSinServidor Is Nothing Then Return
        ' The warning sits 6 px to the left of the ticket strip, clamped at x 0.
        franjaSinServidor.Location = New Point(Math.Max(0, franjaTickets.Left - franjaSinServidor.Width - 6), 2)
        franjaSinServidor.Visible = hayAvisoSinServidor
        If hayAvisoSinServidor Then franjaSinServidor.BringToFront()
    End Sub

    Private Sub UbicarTeclado(sender As Object, e As EventArgs)
        ' The keyboard is moved only while it is visible, but the matrix is always cleared of it.
        If tecladoBusqueda.Visible Then ColocarTecladoBajoElCampo()
        DespejarMatrizBajoTeclado()
    End Sub

    Private Sub AjustarSuperficieGrid(sender As Object, e As EventArgs)
        ' The below-cost footer stays glued under the grid at the same width.
        If lblBajoCosto IsNot Nothing Then lblBajoCosto.SetBounds(grid.Left, grid.Bottom, grid.Width, lblBajoCosto.Height)
    End Sub

    Private Sub AlRedimensionarVenta(sender As Object, e As EventArgs)
        AjustarSuperficieGrid(sender, e)
        UbicarTeclado(sender, e)
    End Sub

    Private Sub RedondearCualquierSplitter(sp As SplitContainer)
        ' Example: width 800, Panel2MinSize 200 and SplitterWidth 4 cap the distance at 596, and
        ' Panel1MinSize sets the floor.
        sp.SplitterDistance = Math.Max(sp.Panel1MinSize, Math.Min(sp.SplitterDistance, sp.Width - sp.Panel2MinSize - sp.SplitterWidth))
    End Sub

    Partial Private NotInheritable Class ToqueFueraDe
        ''' <summary>Se engancha como filtro mientras el teclado esta a la vista.</summary>
        Public Sub Enganchar(sender As Object, e As EventArgs)
            ' The filter is added while the keyboard is visible and removed when it hides, so taps
            ' are watched only while it shows.
            If _teclado.Visible Then Application.AddMessageFilter(Me) Else Application.RemoveMessageFilter(Me)
        End Sub

        Public Sub Desenganchar()
            ' This removes the filter unconditionally, whether or not it was added.
            Application.RemoveMessageFilter(Me)
        End Sub
    End Class

#End Region

#Region "Cobro"

    Private Function LineasDeVenta() As List(Of LineaVentaDTO)
        ' There is one DTO per live row, in table order. Nullable columns become Nothing, and
        ' descuento_pct is never null because of its default.
        Return FilasVivas().Select(Function(f) New LineaVentaDTO With {
            .ArticuloId = Convert.ToInt32(f("articulo_id")),
            .AlmacenId = Convert.ToInt32(f("almacen_id")),
            .UnidadId = If(IsDBNull(f("unidad_id")), CType(Nothing, Integer?), Convert.ToInt32(f("unidad_id"))),
            .Cantidad = Convert.ToDecimal(f("cantidad")),
            .PrecioUnitario = Convert.ToDecimal(f("precio_unitario")),
            .PrecioListaBase = If(IsDBNull(f("precio_lista_base")), CType(Nothing, Decimal?), Convert.ToDecimal(f("precio_lista_base"))),
            .DescuentoPct = Convert.ToDecimal(f("descuento_pct")),
            .DescuentoImporteExplicito = DescuentoKitDeFila(f),
            .DetalleReferenciaId = ReferenciaDePedido(f),
            .KitArticuloId = If(EsFilaDeKit(f), Convert.ToInt32(f("kit_articulo_id")), CType(Nothing, Integer?)),
            .KitGrupo = If(IsDBNull(f("kit_grupo")), CType(Nothing, Integer?), Convert.ToInt32(f("kit_grupo"))),
            .PromocionId = If(EsFilaDePromocion(f), Convert.ToInt32(f("promocion_id")), CType(Nothing, Integer?)),
            .PromocionTomado = If(IsDBNull(f("promocion_tomado")), 0D, Convert.ToDecimal(f("promocion_tomado")))}).ToList()
    End Function

    ''' <summary>Renglones abajo del costo: se piden con autorizacion VENTA_BAJO_COSTO.</summary>
    Private Function ValidarVentaBajoCosto(tipo As TipoDocumentoInfo) As Boolean
        ' The previous authorization is cleared first so it cannot be reused for another ticket.
        fichaBajoCosto = Nothing
        ' Documents that do not affect inventory skip the check.
        If tipo Is Nothing OrElse Not tipo.AfectaInventario Then Return True
        Dim filas = FilasVivas().Where(Function(f) Not EsFilaDePromocion(f)).ToList()
        Dim eval As EvaluacionBajoCostoDTO
        Try
            eval = ClienteApi.EvaluarBajoCosto(Sesion.SucursalPrincipalID, filas.Select(Function(f) New RenglonBajoCostoDTO With {
                .ArticuloId = Convert.ToInt32(f("articulo_id")), .UnidadId = If(IsDBNull(f("unidad_id")), CType(Nothing, Integer?), Convert.ToInt32(f("unidad_id"))),
                .Precio = PrecioEfectivo(f)}).ToList(), ClienteActualId())
        Catch
            ' A failed evaluation lets the sale through. PintarBajoCosto treats a failure the same
            ' way.
            Return True
        End Try
        If eval Is Nothing OrElse Not eval.Aplica Then Return True
        ' Positions pair each server row with filas. Math.Min guards a reply with fewer rows.
        Dim bajos = Enumerable.Range(0, Math.Min(filas.Count, eval.Renglones.Count)).Where(Function(i) eval.Renglones(i).BajoCosto).ToList()
        If bajos.Count = 0 Then Return True
        Dim contexto = AvisoBajoCosto.Contexto(bajos.Select(Function(i) (Convert.ToString(filas(i)("descripcion")), eval.Renglones(i))).ToList())
        ' The authorization is requested with a context listing each below-cost row's description.
        Dim res = MotorAutorizacionesPos.SolicitarAutorizacion(True, "VENTA_BAJO_COSTO", contexto, tipo.Id, tipo.Codigo, Nothing, Nothing, Nothing, Nothing,
                                                               "VENTA_BAJO_COSTO", Sesion.SucursalPrincipalID, False)
        If Not res.Autorizado Then
            MessageBox.Show(Me, "No se autorizo vender abajo del costo. Quita esos renglones o cambia su precio.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        ' The authorization's ficha is sent with RegistrarDocumentoVenta.
        fichaBajoCosto = res.Ficha
        Return True
    End Function

    ''' <summary>Cobra el ticket: valida, toma los pagos (PagoForm) y registra la venta en el servidor
    ''' (o en la contingencia sin servidor); deja la pantalla lista para la siguiente.</summary>
    Private Sub Cobrar(sender As Object, e As EventArgs)
        ' The order of checks: open edit, empty ticket, warehouse, document type, below-cost, then
        ' pending price changes. Payment is taken only after all of them pass.
        CancelarEdicionCeldaGrid()
        If FilasVivas().Count = 0 Then
            MessageBox.Show(Me, "Agrega al menos un articulo al ticket.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtCodigo.Focus()
            Return
        End If
        Dim almacen = ObtenerAlmacenSeleccionado()
        If Not almacen.HasValue Then
            MessageBox.Show(Me, "Esta caja no tiene almacen: asignaselo en Catalogos > Cajas.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim tipo = ObtenerTipoDocumentoVenta()
        If tipo Is Nothing Then
            MessageBox.Show(Me, "No hay un tipo de documento de venta para esta caja. Revisalo en Catalogos.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If Not ValidarVentaBajoCosto(tipo) Then Return
        If Not ValidarCambiosPrecioPendientes(cajaDelTurnoId) Then Return

        Dim total = TotalVenta()
        Dim clienteId = ClienteActualId()
        ' Only a positive ticket session id is sent. Otherwise Nothing.
        Dim turnoId As Long? = If(cajaSesionTicketsId > 0, cajaSesionTicketsId, CType(Nothing, Long?))
        Dim monedaId = 1
        Try
            ' If the lookup fails, currency 1 is used.
            monedaId = ClienteApi.ObtenerMonedaPredeterminadaId()
        Catch
        End Try
        Dim pagos As List(Of PagoDTO) = Nothing
        Dim cambio As Decimal = 0D
        ' A box that does not charge leaves the ticket pending, with no payment form and pagos
        ' left as Nothing.
        Dim pendiente = Not cobraEstaCaja
        ' Payments are taken only when the box charges and the document affects cash. Cancelling
        ' the form ends the charge with the ticket intact.
        If Not pendiente AndAlso tipo.AfectaCaja Then
            Using pago As New PagoForm(total, clienteId, monedaId, cajaDelTurnoId, turnoId, vendeACreditoEstaCaja, NombreElegido(cboCliente), False,
                                       "Caja " & If(cajaDelTurnoId.HasValue, cajaDelTurnoId.Value.ToString(), ""), True, "Cobro del ticket", False)
                If pago.ShowDialog(Me) <> DialogResult.OK Then Return
                pagos = pago.Pagos
                cambio = pago.Cambio
            End Using
        End If

        Dim documentoId As Long
        Try
            Cursor = Cursors.WaitCursor
            ' The first live row with a sibling order id supplies it. On any error a message is
            ' shown and the ticket stays as it was.
            documentoId = ClienteApi.RegistrarDocumentoVenta(tipo.Codigo, Sesion.SucursalPrincipalID, almacen.Value, clienteId, Sesion.UsuarioActualID, turnoId, monedaId,
                                                             LineasDeVenta(), pagos, "Punto de venta", pendiente, Nothing, Nothing, False, Nothing, Nothing, 0D, Nothing,
                                                             fichaBajoCosto, franjaTickets.TicketParaCobro, fichaCambioPrecio, genCarrito,
                                                             FilasVivas().Where(Function(f) Not IsDBNull(f("orden_hermana_id"))).Select(Function(f) CType(Convert.ToInt64(f("orden_hermana_id")), Long?)).FirstOrDefault(),
                                                             Nothing, ObtenerSurtidorSeleccionado(), Nothing, Nothing)
        Catch ex As Exception
            MessageBox.Show(Me, "No se registro la venta: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        Finally
            Cursor = Cursors.Default
        End Try

        ' From here on the sale is registered. The price-change history and the ticket strip are
        ' updated next.
        RegistrarHistorialCambiosPrecio(documentoId, cajaDelTurnoId)
        franjaTickets.VentaCobrada()
        ' The print result comes back as text and is shown in the stock label.
        Dim avisoImpresion = TicketPos.IntentarAccion(Sub() ClienteApi.ImprimirTicket(documentoId, cajaDelTurnoId))
        ' The row texts are captured before NuevaVenta clears the table, because the change window
        ' lists them.
        Dim renglones = FilasVivas().Select(Function(f) FormatoPos.Cantidad(Convert.ToDecimal(f("cantidad"))) & "  " & Convert.ToString(f("descripcion"))).ToList()
        NuevaVenta()
        ' El cambio y el folio quedan a la vista hasta tocar el siguiente articulo.
        lblArticuloSeleccionado.Text = If(pendiente, "Ticket pendiente de pago", "Venta cobrada") & Environment.NewLine &
                                       If(cambio > 0D, "Cambio: " & FormatoPos.Moneda(cambio), "Folio " & ClienteApi.FolioVisibleDeDocumento(documentoId))
        lblExistenciaSeleccionada.Text = avisoImpresion.Trim()
        ' Con cambio, la ventana del cambio (se cierra sola) para que el cajero lo entregue.
        If cambio > 0D AndAlso pagos IsNot Nothing Then
            ' Payment method names come from the catalog. An unknown id shows as "Pago".
            Dim formas = ClienteApi.ObtenerCatalogoGenerico("cat_formas_pago", True).Rows.Cast(Of DataRow)().ToDictionary(Function(r) Convert.ToInt32(r("id")), Function(r) Convert.ToString(r("nombre")))
            Dim segundos = 10
            Try
                ' Ten seconds is used when the box is unknown or the lookup fails.
                If cajaDelTurnoId.HasValue Then segundos = ClienteApi.ObtenerSegundosCambio(cajaDelTurnoId.Value)
            Catch
            End Try
            ' Each payment shows the amount received when it is positive, otherwise its amount.
            Using f As New CambioVentaForm(total, cambio, pagos.Select(Function(p) (If(formas.ContainsKey(p.FormaPagoId), formas(p.FormaPagoId), "Pago"), If(p.Recibido > 0D, p.Recibido, p.Importe))), renglones, "", segundos)
                f.ShowDialog(Me)
            End Using
        End If
        ' Once the screen is reset, Facturar is enabled for the ticket just charged.
        AplicarBotonFacturarTicket(True)
    End Sub

#End Region

End Class

''' <summary>Ajustes de los paneles con desplazamiento del punto de venta.</summary>
Public NotInheritable Class AntenaDatos

    ''' <summary>Ajusta el ancho de los botones del panel al hueco que deja (o no) la barra vertical.</summary>
    Public Shared Sub AjustarHuecoScrollPanel(panel As Panel)
        ' 12 px is kept for the scrollbar gap. Example: a 300 px panel gives 288.
        Dim ancho = panel.ClientSize.Width - 12
        ' A panel not yet sized (20 px or less) is left alone.
        If ancho <= 20 Then Return
        For Each c As Control In panel.Controls
            ' Each control fills the width minus its own horizontal margin. With 4 px on each
            ' side, 288 becomes 280.
            c.Width = ancho - c.Margin.Horizontal
        Next
    End Sub

End Class
