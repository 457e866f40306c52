' Lists the inventory articles whose stock falls short, for one warehouse or for all of them, and
' turns a user's selection into purchase documents, one per supplier. Listar reads the reorder
' configuration and runs one query that mixes local sales history with imported sales. It keeps
' only the rows with a positive shortage and passes them to LlenarProveedores, which builds each
' row's supplier options with tax-inclusive costs and picks the cheapest. GenerarPedidos calls
' LlenarProveedores again to price selected rows that arrive without a cost, then registers one
' document per supplier through ComprasPos.RegistrarCompra. Each step opens its own connection,
' and the module holds no state besides its two constants.
Imports Npgsql

''' <summary>
''' Pedidos automaticos de renglones con bajo stock. Usa el punto de reorden
''' del catalogo para sugerir cantidades y genera un pedido por proveedor.
''' </summary>
Public Module PedidosBajoStockPos
    ''' <summary>Tipo de documento que se genera (pedido de compra/reorden).</summary>
    Public Const TipoPedido As String = "CN0101"

    ''' <summary>Dias de cobertura para considerar un articulo "critico" cuando
    ''' no se indica otro valor; se destaca en color dentro de la pantalla.</summary>
    Public Const DiasCriticoDeFabrica As Integer = 3

    ''' <summary>Lista renglones del almacen con faltante contra su punto de reorden
    ''' y sugerencia de reposicion. La cantidad sugerida es el faltante y se basa en
    ''' la existencia y el historial de venta. <paramref name="proveedorId"/> e
    ''' <paramref name="soloSinExistencia"/> son filtros opcionales.</summary>
    Public Function Listar(almacenId As Integer,
                           proveedorId As Integer,
                           soloSinExistencia As Boolean,
                           diasCritico As Integer,
                           Optional refrescar As Boolean = True) As PedidosBajoStockDTO
        ' A negative value falls back to 3. Zero is kept, so a row is then critical only if it has
        ' no stock or its coverage rounds to 0.0 days.
        If diasCritico < 0 Then diasCritico = DiasCriticoDeFabrica

        ' Mantiene calculado el punto de reorden antes de leer (si esta vencido).
        If refrescar Then PuntoReordenPos.RefrescarSiVencido()

        Dim salida As New PedidosBajoStockDTO With {.DiasCritico = diasCritico}
        Dim lineas As New List(Of LineaBajoStockDTO)

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The configuration supplies DiasHistoria, which is bound as @hist for the sales
            ' window, and the CalculadoEn timestamp that is shown to the user.
            Dim cfg As ReordenConfiguracionDTO = PuntoReordenPos.ObtenerConfiguracion(cn)
            salida.CalculadoEn = cfg.CalculadoEn

            ' venta_base keeps sale exits inside the last @hist days from non-cancelled documents
            ' that affect inventory and cash or receivables. venta_dias is the days since each
            ' warehouse's first such sale, never less than 1. Imported sales only fill the days
            ' that local history does not cover. Example: @hist 90, local days 60, imported 300
            ' units over 100 days gives an uncovered span of min(max(90-60,0),100) = 30, which
            ' adds 300*30/100 = 90 units and brings the days to 90. The final select sums every
            ' warehouse when @almacen is 0 and derives the daily rate as total quantity divided by
            ' the combined per-warehouse days.
            Using cmd As New NpgsqlCommand(
                "WITH venta_base AS (" & vbLf &
                "    SELECT m.almacen_id, m.articulo_id, m.cantidad, m.fecha" & vbLf &
                "      FROM inv_movimientos_inventario m" & vbLf &
                "      JOIN ven_documentos d ON d.id = m.documento_id" & vbLf &
                "      JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id" & vbLf &
                "     WHERE m.naturaleza = 'SALIDA' AND m.fecha >= CURRENT_DATE - @hist" & vbLf &
                "       AND t.afecta_inventario AND (t.afecta_caja OR t.afecta_cxc_cxp) AND d.estatus <> 'CANCELADO')," & vbLf &
                " venta_dias AS (" & vbLf &
                "    SELECT almacen_id, GREATEST(CURRENT_DATE - MIN(fecha)::date, 1) dias FROM venta_base GROUP BY almacen_id)," & vbLf &
                " venta_local AS (" & vbLf &
                "    SELECT almacen_id, articulo_id, SUM(cantidad) cantidad FROM venta_base GROUP BY almacen_id, articulo_id)," & vbLf &
                " venta_imp AS (" & vbLf &
                "    SELECT almacen_id, articulo_id, cantidad, dias FROM inv_venta_importada WHERE dias > 0 AND cantidad > 0)," & vbLf &
                " venta_mezcla AS (" & vbLf &
                "    SELECT COALESCE(l.almacen_id, i.almacen_id) almacen_id, COALESCE(l.articulo_id, i.articulo_id) articulo_id," & vbLf &
                "           COALESCE(l.cantidad, 0) cant_local, i.cantidad cant_imp, i.dias dias_imp" & vbLf &
                "      FROM venta_local l FULL JOIN venta_imp i ON i.almacen_id = l.almacen_id AND i.articulo_id = l.articulo_id)," & vbLf &
                " venta AS (" & vbLf &
                "    SELECT m.almacen_id, m.articulo_id," & vbLf &
                "           m.cant_local + CASE WHEN m.dias_imp > 0" & vbLf &
                "                               THEN m.cant_imp * LEAST(GREATEST(@hist - COALESCE(vd.dias, 0), 0), m.dias_imp)::numeric / m.dias_imp" & vbLf &
                "                               ELSE 0 END cantidad," & vbLf &
                "           GREATEST(COALESCE(vd.dias, 0) + CASE WHEN m.dias_imp > 0" & vbLf &
                "                                                THEN LEAST(GREATEST(@hist - COALESCE(vd.dias, 0), 0), m.dias_imp)" & vbLf &
                "                                                ELSE 0 END, 1) dias" & vbLf &
                "      FROM venta_mezcla m LEFT JOIN venta_dias vd ON vd.almacen_id = m.almacen_id), " &
                PuntoReordenPos.CteAgotado(" AND (@almacen = 0 OR almacen_id = @almacen)") &
                " SELECT a.id, a.codigo, a.descripcion, COALESCE(a.costo_ultimo,0), COALESCE(e.minimo,0), COALESCE(e.punto_reorden,0), COALESCE(e.maximo,0), COALESCE(e.existencia,0), COALESCE(v.cantidad,0), ROUND(COALESCE(v.cantidad / v.dias, 0), 6), CASE WHEN COALESCE(e.existencia,0) <= 0 THEN CURRENT_DATE - ag.desde::date END, COALESCE(a.proveedor_principal_id,0) FROM cat_articulos a LEFT JOIN (SELECT articulo_id, SUM(minimo) minimo, SUM(punto_reorden) punto_reorden, SUM(maximo) maximo, SUM(existencia) existencia             FROM cat_existencias_articulo WHERE (@almacen = 0 OR almacen_id = @almacen) GROUP BY articulo_id) e ON e.articulo_id=a.id LEFT JOIN (SELECT articulo_id, SUM(cantidad) cantidad, SUM(cantidad) / NULLIF(SUM(cantidad / dias), 0) dias             FROM venta WHERE (@almacen = 0 OR almacen_id = @almacen) GROUP BY articulo_id) v ON v.articulo_id=a.id LEFT JOIN (SELECT articulo_id, MAX(desde) desde FROM agotado WHERE (@almacen = 0 OR almacen_id = @almacen) GROUP BY articulo_id) ag ON ag.articulo_id=a.id WHERE a.activo=true AND COALESCE(a.tipo_producto,'') NOT IN ('SERVICIO','NO_INVENTARIABLE','KIT','FABRICACION')" &
                " AND (COALESCE(v.cantidad,0) > 0 OR COALESCE(e.punto_reorden,0) > 0" &
                " OR COALESCE(e.minimo,0) > 0 OR COALESCE(e.maximo,0) > 0)" &
                Sesion.FragmentoFiltroEmpresa("a.empresa_id", False), cn)
                ' The limit is 120 seconds because the query scans every movement in the history
                ' window.
                cmd.CommandTimeout = 120
                ' A value of 0 disables every "@almacen = 0 OR almacen_id = @almacen" condition,
                ' so all warehouses are aggregated.
                cmd.Parameters.AddWithValue("@almacen", almacenId)
                cmd.Parameters.AddWithValue("@hist", cfg.DiasHistoria)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        ' The reader's ordinals follow the select list. Column 10, days without
                        ' stock, is null unless stock is zero or below and an agotado row exists.
                        Dim l As New LineaBajoStockDTO With {
                            .ArticuloId = dr.GetInt32(0),
                            .Codigo = dr.GetString(1),
                            .Descripcion = dr.GetString(2),
                            .CostoBase = dr.GetDecimal(3),
                            .Minimo = dr.GetDecimal(4),
                            .PuntoReorden = dr.GetDecimal(5),
                            .Maximo = dr.GetDecimal(6),
                            .Existencia = dr.GetDecimal(7),
                            .VentaPeriodo = dr.GetDecimal(8),
                            .VentaDiaria = dr.GetDecimal(9),
                            .DiasSinExistencia = If(dr.IsDBNull(10), CType(Nothing, Integer?), dr.GetInt32(10)),
                            .ProveedorId = dr.GetInt32(11)}
                        ' The row is classified against the configuration with the 2D argument.
                        ' Only rows whose Faltante then comes out positive continue.
                        ComprasPos.ClasificarFaltante(l, cfg, 2D)
                        If l.Faltante > 0 Then
                            l.CantidadSugerida = l.Faltante
                            l.SinExistencia = l.Existencia <= 0
                            ' Negative stock counts as zero. Example: stock 10 with daily sales of
                            ' 4 gives 2.5 days. The value stays null when there are no sales.
                            l.DiasQueAlcanza = If(l.VentaDiaria <= 0, CType(Nothing, Decimal?),
                                Math.Round(Math.Max(l.Existencia, 0D) / l.VentaDiaria, 1))
                            ' Only articles that sell can be critical. A row with no stock and no
                            ' sales is never flagged. Example: 2.5 days against a limit of 3 is
                            ' critical.
                            l.EsCritico = If(l.VentaDiaria > 0,
                                If(l.SinExistencia, True, l.DiasQueAlcanza.HasValue AndAlso l.DiasQueAlcanza.Value <= diasCritico), False)
                            ' This filter runs after the critical flags are computed and before
                            ' the observation is built. Skipped rows never reach the list.
                            If soloSinExistencia AndAlso Not l.SinExistencia Then Continue While
                            l.Observacion = PuntoReordenPos.Observacion(l.Existencia, l.VentaDiaria, cfg.DiasHistoria, l.DiasSinExistencia)
                            lineas.Add(l)
                        End If
                    End While
                End Using
            End Using
            ' The supplier lookup is skipped when there are no rows, so it never runs with an
            ' empty id array.
            If lineas.Count > 0 Then LlenarProveedores(cn, lineas)
            ' Establece unidad base y alterna, y factor para mostrar costos y
            ' cantidades en PZ o KG en el formulario.
            For Each ln As LineaBajoStockDTO In lineas
                ' This issues one unit lookup per row on the shared open connection.
                Dim info = ComprasPos.ObtenerInfoUnidadArticulo(cn, ln.ArticuloId)
                ln.UnidadBaseId = info.UnidadBaseId
                ln.UnidadBaseCodigo = info.UnidadBaseCodigo
                ln.UnidadAltId = info.UnidadAltId
                ln.UnidadAltCodigo = info.UnidadAltCodigo
                ln.FactorConversion = info.Factor
            Next
        End Using

        ' The supplier filter runs after LlenarProveedores. It therefore also matches rows whose
        ' supplier was filled in from the principal agreed supplier or from the first option.
        If proveedorId > 0 Then
            lineas = lineas.Where(Function(x) x.ProveedorId = proveedorId).ToList()
        End If
        ' The count is taken after filtering, so it is always 0 when a specific supplier was
        ' requested.
        salida.SinProveedor = lineas.Where(Function(x) x.ProveedorId = 0).Count()
        ' Critical rows without stock sort first (0), then other critical rows (1), then the rest
        ' (2). Within each group, rows with higher period sales come first and descriptions break
        ' ties.
        salida.Lineas = lineas.OrderBy(Function(x) If(x.EsCritico, If(x.SinExistencia, 0, 1), 2)).
            ThenByDescending(Function(x) x.VentaPeriodo).
            ThenBy(Function(x) x.Descripcion).ToList()
        Return salida
    End Function

    ''' <summary>Llena las opciones de proveedor de cada renglon con los costos
    ''' pactados y de ultimas compras, y marca la opcion mas barata.</summary>
    Private Sub LlenarProveedores(cn As NpgsqlConnection, lineas As List(Of LineaBajoStockDTO))
        ' This id array feeds the "= ANY(@ids)" condition in the query below.
        Dim ids = lineas.Select(Function(x) x.ArticuloId).ToArray()
        ' The inner dictionary is keyed by supplier, so each article-supplier pair keeps only one
        ' option, however many rows the query returns for it.
        Dim opcionesPorArticulo As New Dictionary(Of Integer, Dictionary(Of Integer, OpcionProveedorBajoStockDTO))
        Dim principalPorArticulo As New Dictionary(Of Integer, Integer)

        ' 1) Proveedores pactados activos y ultimas compras del año con su costo.
        Dim sqlPactados = "SELECT s.articulo_id, s.proveedor_id, p.nombre, s.costo, s.origen, s.es_principal FROM (" &
                          " SELECT ap.articulo_id, ap.proveedor_id, COALESCE(ap.costo_pactado,0) costo, 'pactado' origen, ap.es_principal" &
                          "    FROM cat_articulo_proveedores ap WHERE ap.activo=true AND ap.articulo_id = ANY(@ids)" &
                          "  UNION ALL" &
                          "  SELECT x.articulo_id, x.proveedor_id, x.costo, 'ultima compra', false FROM (" &
                          "  SELECT DISTINCT ON (d.articulo_id, doc.proveedor_id) d.articulo_id, doc.proveedor_id," &
                          "          d.importe_neto / NULLIF(COALESCE(d.cantidad_equivalente_real, d.cantidad),0) costo" &
                          "     FROM ven_documentos_detalle d" &
                          "     INNER JOIN ven_documentos doc ON doc.id=d.documento_id" &
                          "     INNER JOIN ven_tipos_documento t ON t.id=doc.tipo_documento_id" &
                          "    WHERE t.genero='COMPRA' AND t.afecta_inventario=true AND doc.estatus<>'CANCELADO'" &
                          "      AND doc.proveedor_id IS NOT NULL AND d.articulo_id = ANY(@ids) AND doc.fecha >= CURRENT_DATE - INTERVAL '365 days'" &
                          "    ORDER BY d.articulo_id, doc.proveedor_id, doc.fecha DESC, doc.id DESC) x WHERE x.costo>0" &
                          ") s INNER JOIN cat_proveedores p ON p.id=s.proveedor_id WHERE p.activo=true"
        ' The query unions active agreed suppliers with the latest purchase cost per article and
        ' supplier over the last 365 days. DISTINCT ON, with date then id descending, picks the
        ' newest purchase. Its cost is the net amount divided by the equivalent quantity, and
        ' zero-cost rows are dropped. Inactive suppliers are excluded from both sources. Rows
        ' arrive in no fixed order, so precedence between sources is settled while merging.
        Using cmd As New NpgsqlCommand(sqlPactados, cn)
            cmd.CommandTimeout = 120
            cmd.Parameters.AddWithValue("@ids", ids)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    Dim artId As Integer = dr.GetInt32(0)
                    Dim provId As Integer = dr.GetInt32(1)
                    Dim costoPact As Decimal = dr.GetDecimal(3)
                    Dim origenPact As String = dr.GetString(4)
                    ' The first row flagged as principal wins for its article, and later principal
                    ' rows for the same article are ignored.
                    If dr.GetBoolean(5) AndAlso Not principalPorArticulo.ContainsKey(artId) Then
                        principalPorArticulo(artId) = provId
                    End If
                    If Not opcionesPorArticulo.ContainsKey(artId) Then
                        opcionesPorArticulo(artId) = New Dictionary(Of Integer, OpcionProveedorBajoStockDTO)
                    End If
                    Dim mapa As Dictionary(Of Integer, OpcionProveedorBajoStockDTO) = opcionesPorArticulo(artId)
                    ' The first row creates the option, and its origin is blank when its cost is
                    ' 0. A later row replaces the cost only if the stored cost is not positive, or
                    ' if it is a positive agreed cost and the stored one is not agreed. Example: a
                    ' last purchase at 12 followed by an agreed 10 leaves 10 "pactado". A zero
                    ' agreed cost never overrides a positive purchase cost.
                    If Not mapa.ContainsKey(provId) Then
                        mapa(provId) = New OpcionProveedorBajoStockDTO With {
                            .ProveedorId = provId, .Nombre = dr.GetString(2),
                            .CostoBase = costoPact, .Origen = If(costoPact > 0, origenPact, "")}
                    ElseIf mapa(provId).CostoBase <= 0 AndAlso costoPact > 0 Then
                        mapa(provId).CostoBase = costoPact
                        mapa(provId).Origen = origenPact
                    ElseIf mapa(provId).Origen <> "pactado" AndAlso origenPact = "pactado" AndAlso costoPact > 0 Then
                        mapa(provId).CostoBase = costoPact
                        mapa(provId).Origen = origenPact
                    End If
                End While
            End Using
        End Using

        ' 2) Nombres de los proveedores asignados, como respaldo cuando no hay opciones.
        Dim nombres As New Dictionary(Of Integer, String)
        ' Only the rows' saved suppliers are looked up. Their names let such a supplier appear as
        ' an option even without agreed or purchase data.
        Dim provIds = lineas.Where(Function(x) x.ProveedorId > 0).Select(Function(x) x.ProveedorId).Distinct().ToArray()
        If provIds.Length > 0 Then
            Using cmd As New Npgsql.NpgsqlCommand("SELECT id, nombre FROM cat_proveedores WHERE id = ANY(@p)", cn)
                cmd.Parameters.AddWithValue("@p", provIds)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        nombres(dr.GetInt32(0)) = dr.GetString(1)
                    End While
                End Using
            End Using
        End If

        ' 3) Costos finales con impuestos y marcado del más barato.
        For Each l In lineas
            ' The tax factor is fetched per article, with Nothing as its second argument, and
            ' converts each base cost into the final unit cost.
            Dim factor = ImpuestosPos.FactorArticulo(cn, Nothing, l.ArticuloId)
            Dim mapa = If(opcionesPorArticulo.ContainsKey(l.ArticuloId), opcionesPorArticulo(l.ArticuloId), New Dictionary(Of Integer, OpcionProveedorBajoStockDTO))
            ' The fallback option is added only when the name was found, and it starts with no
            ' cost. The name query does not filter on activo.
            If l.ProveedorId > 0 AndAlso Not mapa.ContainsKey(l.ProveedorId) AndAlso nombres.ContainsKey(l.ProveedorId) Then
                mapa(l.ProveedorId) = New OpcionProveedorBajoStockDTO With {.ProveedorId = l.ProveedorId, .Nombre = nombres(l.ProveedorId)}
            End If
            For Each o In mapa.Values
                ' An option without a cost inherits the row's own CostoBase, which in Listar is
                ' the article's last cost, and is marked "ultimo costo".
                If o.CostoBase <= 0 AndAlso l.CostoBase > 0 Then
                    o.CostoBase = l.CostoBase
                    o.Origen = "ultimo costo"
                End If
                ' Options still without a base cost get a final cost of 0 rather than being passed
                ' through the tax factor.
                o.Costo = If(o.CostoBase > 0, factor.NetoUnitario(o.CostoBase), 0D)
            Next
            ' Priced options come first in ascending cost, unpriced ones last, and names break
            ' ties.
            l.Opciones = mapa.Values.OrderBy(Function(o) If(o.Costo <= 0, 1, 0)).ThenBy(Function(o) o.Costo).ThenBy(Function(o) o.Nombre).ToList()
            ' Only priced options with real supplier data compete, so costs copied from the
            ' article's last cost are left out.
            Dim opcionesMinimos = l.Opciones.Where(Function(o) o.Costo > 0 AndAlso o.Origen <> "ultimo costo").ToList()
            ' The cheapest option is flagged only when at least two options compete. A single
            ' option is never flagged and the Mejor* fields stay empty.
            If opcionesMinimos.Count > 1 Then
                Dim masBarato = opcionesMinimos.OrderBy(Function(o) o.Costo).First()
                masBarato.EsMasBarato = True
                l.MejorProveedorId = masBarato.ProveedorId
                l.MejorProveedorNombre = masBarato.Nombre
                l.MejorCosto = masBarato.Costo
                l.MejorCostoBase = masBarato.CostoBase
                l.MejorCostoOrigen = masBarato.Origen
            End If
            ' Respeta el proveedor guardado; si no hay, usa el principal pactado
            ' o la primera opcion disponible.
            If l.ProveedorId = 0 Then
                ' A saved supplier is kept. Otherwise the first principal agreed supplier is used,
                ' then the first (cheapest priced) option, then 0.
                l.ProveedorId = If(principalPorArticulo.ContainsKey(l.ArticuloId),
                    principalPorArticulo(l.ArticuloId), If(l.Opciones.Count > 0, l.Opciones(0).ProveedorId, 0))
            End If
            ' The lookup finds nothing when the chosen supplier has no option, and the name and
            ' costs below then fall back to blank and zero.
            Dim sel = l.Opciones.FirstOrDefault(Function(o) o.ProveedorId = l.ProveedorId)
            l.ProveedorNombre = If(sel Is Nothing, "", sel.Nombre)
            l.Costo = If(sel Is Nothing, 0D, sel.Costo)
            l.CostoBase = If(sel Is Nothing, 0D, sel.CostoBase)
            l.CostoOrigen = If(sel Is Nothing, "", sel.Origen)
            ' The saving is relative to the chosen supplier's cost. Example: chosen 120 against
            ' best 100 gives (120-100)/120*100 = 16.7.
            If l.MejorProveedorId.HasValue AndAlso sel IsNot Nothing AndAlso sel.Costo > 0 AndAlso l.MejorCosto < sel.Costo Then
                l.AhorroPct = Math.Round(((sel.Costo - l.MejorCosto) / sel.Costo) * 100, 1)
            End If
        Next
    End Sub

    ''' <summary>Genera un pedido independiente por proveedor. Los renglones sin
    ''' costo toman el costo de la opcion de ese proveedor.</summary>
    Public Function GenerarPedidos(seleccion As List(Of SeleccionBajoStockDTO),
                                   sucursalId As Integer,
                                   almacenId As Integer,
                                   usuarioId As Integer,
                                   Optional intentoId As String = Nothing) As ResumenPedidosBajoStockDTO
        Dim r As New ResumenPedidosBajoStockDTO
        ' A null or empty selection is rejected before any database work.
        If seleccion Is Nothing OrElse seleccion.Count = 0 Then
            Throw New InvalidOperationException("No hay renglones seleccionados.")
        End If
        ' Rows with a quantity of zero or less are dropped silently. The call fails only if none
        ' remain.
        Dim lineas = seleccion.Where(Function(s) s.Cantidad > 0).ToList()
        If lineas.Count = 0 Then Throw New InvalidOperationException("Ningun renglon tiene cantidad.")

        ' Articulos sin proveedor: se reportan y se omiten del pedido.
        Dim sinProv = lineas.Where(Function(s) s.ProveedorId <= 0).ToList()
        ' Rows without a supplier are reported and left out of every document. An article id that
        ' is not found in the catalogue is not reported.
        If sinProv.Count > 0 Then
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                For Each s In sinProv
                    Using cmd As New NpgsqlCommand("SELECT codigo, descripcion FROM cat_articulos WHERE id=@a", cn)
                        cmd.Parameters.AddWithValue("@a", s.ArticuloId)
                        Using dr = cmd.ExecuteReader()
                            If dr.Read() Then
                                r.SinProveedor.Add(New ArticuloSinProveedorDTO With {
                                    .ArticuloId = s.ArticuloId, .Codigo = dr.GetString(0), .Descripcion = dr.GetString(1)})
                            End If
                        End Using
                    End Using
                Next
            End Using
        End If

        ' Costos por proveedor para los renglones que llegan sin costo.
        Dim grupos = lineas.Where(Function(s) s.ProveedorId > 0 AndAlso s.CostoUnitario <= 0) _
                           .GroupBy(Function(s) s.ProveedorId)
        ' Costs are keyed as "supplier:article", the same key the order lines read back below.
        Dim costos As New Dictionary(Of String, Decimal)
        ' Each supplier group opens its own connection for pricing.
        For Each g In grupos
            Dim ids = g.Select(Function(s) s.ArticuloId).ToList()
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                ' These are minimal rows carrying only article and supplier, so LlenarProveedores
                ' can build their options.
                Dim lineasProv = ids.Select(Function(id) New LineaBajoStockDTO With {
                    .ArticuloId = id, .ProveedorId = g.Key}).ToList()
                For Each lp In lineasProv
                    lp.CostoBase = 0D
                    ' Loading the article's last cost here lets LlenarProveedores fall back to it
                    ' when the supplier has no agreed or purchase cost.
                    Using c2 As New NpgsqlCommand("SELECT COALESCE(costo_ultimo,0) FROM cat_articulos WHERE id=@a", cn)
                        c2.Parameters.AddWithValue("@a", lp.ArticuloId)
                        lp.CostoBase = Convert.ToDecimal(c2.ExecuteScalar())
                    End Using
                Next
                ' LlenarProveedores may replace ProveedorId on these rows, but they serve only to
                ' read back the options.
                LlenarProveedores(cn, lineasProv)
                For Each lp In lineasProv
                    ' The group's own supplier option is used whether or not it is the cheapest.
                    ' Its Costo is the value computed through NetoUnitario, or 0 when missing.
                    Dim mejor = lp.Opciones.FirstOrDefault(Function(o) o.ProveedorId = g.Key)
                    costos(g.Key.ToString() & ":" & lp.ArticuloId.ToString()) = If(mejor Is Nothing, 0D, mejor.Costo)
                Next
            End Using
        Next

        ' Suppliers are processed in ascending id order. The Try is per supplier, so one failure
        ' is recorded and the rest continue, and documents already registered are kept.
        For Each g In lineas.Where(Function(s) s.ProveedorId > 0).GroupBy(Function(s) s.ProveedorId).OrderBy(Function(x) x.Key)
            Try
                ' Repeated rows for the same article are merged with their quantities summed. The
                ' cost comes from the first such row, with the looked-up cost used when it is not
                ' positive.
                Dim lineasPedido As List(Of LineaCompraDTO) =
                    g.GroupBy(Function(l) l.ArticuloId).
                      Select(Function(a)
                                 ' If neither the row nor the lookup gives a positive cost, the
                                 ' cost stays at zero or below.
                                 Dim costo = a.First().CostoUnitario
                                 If costo <= 0 Then costos.TryGetValue(g.Key.ToString() & ":" & a.Key.ToString(), costo)
                                 Return New LineaCompraDTO With {
                                     .ArticuloId = a.Key,
                                     .Cantidad = a.Sum(Function(s) s.Cantidad),
                                     .CostoUnitario = costo}
                             End Function).ToList()
                ' Id determinista por proveedor: reintentos no duplican el pedido.
                ' Se usa MD5 (no String.GetHashCode) porque este si es estable.
                Dim idDoc As String = Nothing
                ' Without an attempt id, idDoc stays Nothing. MD5 yields exactly the 16 bytes a
                ' Guid takes.
                If Not String.IsNullOrEmpty(intentoId) Then
                    Using md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
                        idDoc = New Guid(md5.ComputeHash(
                            System.Text.Encoding.UTF8.GetBytes(intentoId & ":" & g.Key.ToString()))).ToString()
                    End Using
                End If
                ' The returned document id is used below to read back the folio and total.
                Dim docId = ComprasPos.RegistrarCompra(TipoPedido, g.Key, sucursalId, almacenId, usuarioId,
                                                      Nothing, lineasPedido, "Pedido con bajo stock",
                                                      Nothing, Nothing, 0D, idDoc, 0D, 0D, False, Nothing)
                Dim orden As New OrdenBajoStockDTO With {
                    .DocumentoId = docId, .ProveedorId = g.Key, .Renglones = lineasPedido.Count}
                ' The read-back uses a fresh connection. If no row is found, the order keeps only
                ' its id, supplier and line count.
                Using cn = Conexion.ObtenerConexion()
                    cn.Open()
                    Using cmd As New Npgsql.NpgsqlCommand(
                        "SELECT d.serie, d.folio, d.total, p.nombre FROM ven_documentos d" &
                        " LEFT JOIN cat_proveedores p ON p.id=d.proveedor_id WHERE d.id=@i", cn)
                        cmd.Parameters.AddWithValue("@i", docId)
                        Using dr = cmd.ExecuteReader()
                            If dr.Read() Then
                                ' The folio is the series text followed by the number. Example:
                                ' series "A" and number 15 give "A15", trimmed.
                                orden.Folio = (dr.GetString(0) & dr.GetInt64(1).ToString()).Trim()
                                orden.Total = dr.GetDecimal(2)
                                orden.Proveedor = If(dr.IsDBNull(3), "", dr.GetString(3))
                            End If
                        End Using
                    End Using
                End Using
                r.Ordenes.Add(orden)
            Catch ex As Exception
                ' Errors are prefixed with the supplier id, so the caller can tell which document
                ' failed.
                r.Errores.Add($"Proveedor {g.Key}: {ex.Message}")
            End Try
        Next
        ' The summary holds the created orders, the per-supplier errors and the articles left out
        ' for lacking a supplier.
        Return r
    End Function
End Module
