' Handles the purchasing side of a point-of-sale system on PostgreSQL through Npgsql: it previews
' cost changes, computes purchase lines, registers, cancels and manually closes purchase
' documents, and builds reorder suggestions and per-supplier order analyses. Most entry points
' open their own connection; CalcularDetalleCompra and ObtenerInfoUnidadArticulo instead take the
' caller's connection, so RegistrarCompra can compute lines inside its own transaction.
' RegistrarCompra and CancelarCompra each do their writes (header, detail, inventory, references,
' policy and ledgers) in one transaction that is rolled back and rethrown on error. SaldarPedidos
' uses one transaction per document and collects errors instead of throwing.
' GenerarSugerenciaPedido and AnalisisPedidoProveedor share the same sales-history CTE, which
' mixes local sales with imported history over the DiasHistoria window from PuntoReordenPos.
Imports Npgsql

Public Module ComprasPos

    Public Const CodigoProveedorSistema As String = "SINPROV"

    ' Estatus de un pedido saldado manualmente: el proveedor ya no va a surtir
    ' el pendiente, asi que se cierra a mano.
    Public Const EstatusSaldado As String = "SALDADO"

    ' --------- Variacion de costo vs. ultimo costo ---------
    ' Umbral (5%) para marcar una variacion como outlier a revisar. Fijo por software.
    Public Const UmbralVariacionCostoPct As Decimal = 5D

    ' Recorre las lineas capturadas en una compra y, por articulo, compara el costo de esta
    ' compra (con su descuento, sin impuestos) contra el "ultimo costo" que tiene el sistema
    ' del mismo articulo (se evalua ANTES de registrar la compra, para que el costo anterior
    ' siga ahi). Marca las que varian >= el umbral y, para cada una, muestra el precio de la
    ' primera lista de precios activa.
    ' Solo INFORMA: no cambia precios ni el costo. Devuelve las marcadas, de mayor a menor.
    Public Function EvaluarVariacionCosto(sucursalId As Integer,
                                          lineas As List(Of LineaCompraDTO)) As List(Of VariacionCostoDTO)
        ' An empty or Nothing list returns this empty result before any connection is opened.
        Dim resultado As New List(Of VariacionCostoDTO)
        If lineas Is Nothing OrElse lineas.Count = 0 Then Return resultado

        Using cn = Conexion.ObtenerConexion()
            cn.Open()

            ' Lista de precio a mostrar (la primera por orden). Sin lista => 0 y no se
            ' consulta precio.
            Dim listaId = 0 : Dim listaNombre = ""
            ' The price list shown is the first active one by orden, then id, with the session's
            ' company fragment appended to the filter. When no row comes back, listaId stays 0, no
            ' price lookup is made and PrecioLista is reported as 0.
            Using cmdL As New NpgsqlCommand("SELECT id, COALESCE(nombre::text,'') FROM cat_listas_precios WHERE activo=true" & Sesion.FragmentoFiltroEmpresa("empresa_id", False) & " ORDER BY orden, id LIMIT 1", cn)
                Using rd = cmdL.ExecuteReader()
                    ' In a single-line If, every statement after Then that is joined by a colon
                    ' belongs to the If, so both the id and the name are assigned only when a row
                    ' was read.
                    If rd.Read Then listaId = rd.GetInt32(0) : listaNombre = rd.GetString(1)
                End Using
            End Using

            ' Lines with zero or negative quantity are dropped, and lines of the same article are
            ' merged so the variation is measured on the weighted average of the whole purchase
            ' rather than line by line.
            For Each g In lineas.Where(Function(l) l.Cantidad > 0D).GroupBy(Function(l) l.ArticuloId)
                ' Ultimo costo del sistema (sin impuestos) + conversion, ANTES de registrar
                ' esta compra.
                Dim costoAnt As Decimal
                ' Stays Nothing when the article has no alternate unit; in that case every line of
                ' the group is counted with factor 1.
                Dim unidadAltId As Integer? = Nothing
                Dim factor As Decimal = 1D, codigo As String = "", descr As String = ""
                Using cmd As New NpgsqlCommand("SELECT COALESCE(costo_ultimo,0), unidad_alterna_id, COALESCE(factor_conversion,1), COALESCE(codigo::text,''), COALESCE(descripcion::text,'') FROM cat_articulos WHERE id=@a", cn)
                    cmd.Parameters.AddWithValue("@a", g.Key)
                    Using rd = cmd.ExecuteReader()
                        ' Continue For inside the Using blocks still disposes the reader and
                        ' command, so an article id that no longer exists is skipped without
                        ' leaking either.
                        If Not rd.Read Then Continue For
                        costoAnt = rd.GetDecimal(0)
                        If Not rd.IsDBNull(1) Then unidadAltId = rd.GetInt32(1)
                        ' A zero or negative stored factor is treated as 1, so a bad conversion
                        ' value can never turn a line's base quantity into zero.
                        factor = If(rd.GetDecimal(2) > 0D, rd.GetDecimal(2), 1D)
                        codigo = rd.GetString(3) : descr = rd.GetString(4)
                    End Using
                End Using
                If costoAnt <= 0D Then Continue For   ' sin costo previo no hay contra que comparar

                ' The article's tax factor serves two purposes: it brings each captured cost to
                ' its tax-free base through CostoCapturadoABase, and it turns the base costs into
                ' the displayed CostoAnterior and CostoNuevo through NetoUnitario.
                Dim imp = ImpuestosPos.FactorArticulo(cn, Nothing, g.Key)
                Dim cantBase As Decimal = 0D, importeBase As Decimal = 0D
                For Each l In g
                    ' The conversion factor applies only when the line was captured in exactly the
                    ' article's alternate unit. For example, with a box as alternate unit and
                    ' factor 12, a line of 3 boxes counts as 36 base units; any other unit counts
                    ' 1 to 1.
                    Dim cf = If(unidadAltId.HasValue AndAlso l.UnidadId.HasValue AndAlso l.UnidadId.Value = unidadAltId.Value, factor, 1D)
                    cantBase += l.Cantidad * cf
                    Dim netoBase = ComprasSinImpuestosPos.CostoCapturadoABase(imp, l.CostoUnitario, l.CapturaSinImpuestos)
                    ' The amount uses the captured quantity times the cost per captured unit, less
                    ' the line's percent discount, while the divisor later is in base units.
                    ' Example: 3 boxes at a base cost of 120 with a 10% discount give 3 × 120 ×
                    ' 0.9 = 324.
                    importeBase += (l.Cantidad * netoBase) * (1D - l.DescuentoPct / 100D)
                Next
                ' Guards the division below. A group can reach here with zero base quantity only
                ' if its factors make it so, since non-positive quantities were already filtered
                ' out.
                If cantBase <= 0D Then Continue For

                ' Costo promedio REAL de esta compra (incluye su descuento), sin impuestos.
                Dim costoNuevo As Decimal = Math.Round(importeBase / cantBase, 4)
                ' Signed percent change against the previous cost, rounded to 2 decimals. Example:
                ' previous 9.50 and new 9.00 give (9.00 − 9.50) / 9.50 × 100 = −5.26.
                Dim variacion As Decimal = Math.Round(((costoNuevo - costoAnt) / costoAnt) * 100D, 2)
                ' The threshold is compared with the absolute value, so both rises and drops are
                ' reported. A variation of exactly 5.00 is reported; −5.26 from the example is
                ' reported too.
                If Math.Abs(variacion) < UmbralVariacionCostoPct Then Continue For

                resultado.Add(New VariacionCostoDTO With {
                    .ArticuloId = g.Key, .Codigo = codigo, .Descripcion = descr,
                    .CostoAnterior = imp.NetoUnitario(costoAnt), .CostoNuevo = imp.NetoUnitario(costoNuevo),
                    .VariacionPct = variacion,
                    .Lista = listaNombre,
                    .PrecioLista = If(listaId > 0, PreciosPos.ObtenerPrecio(g.Key, sucursalId, listaId, 1D, cn), 0D)
                })
            Next
        End Using

        ' Sorting by absolute value puts a 12% drop ahead of an 8% rise; the sign stays in
        ' VariacionPct.
        Return resultado.OrderByDescending(Function(v) Math.Abs(v.VariacionPct)).ToList()
    End Function

    ' --------- Descuento en cascada del proveedor ---------
    Public Function CalcularDescuentoCascada(proveedorId As Integer) As Decimal
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT descuento1, descuento2, descuento3 FROM cat_proveedores WHERE id=@p", cn)
                cmd.Parameters.AddWithValue("@p", proveedorId)
                Using rd = cmd.ExecuteReader()
                    If Not rd.Read Then Return 0D
                    Dim d1 = rd.GetDecimal(0), d2 = rd.GetDecimal(1), d3 = rd.GetDecimal(2)
                    ' Example: 10%, 5% and 2% give 0.90 × 0.95 × 0.98 = 0.8379, so the equivalent
                    ' discount is (1 − 0.8379) × 100 = 16.21%, rounded to 4 decimals. It is not
                    ' 17%, because each discount applies to what the previous ones left.
                    Dim factor = (1D - d1 / 100D) * (1D - d2 / 100D) * (1D - d3 / 100D)
                    Return Math.Round((1D - factor) * 100D, 4)
                End Using
            End Using
        End Using
    End Function

    ' --------- Credito del proveedor ---------
    ' Adeudo actual (pasivo) de un proveedor. Su limite de credito vive en
    ' cat_proveedores.limite_credito y se verifica en RegistrarCompra.
    Public Function ObtenerSaldoProveedorCredito(proveedorId As Integer) As Decimal
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Adds the saldo of every ABIERTO document for the supplier, whatever its type.
            ' RegistrarCompra runs the same sum inside its transaction when it checks the credit
            ' limit.
            Using cmd As New NpgsqlCommand("SELECT COALESCE(SUM(saldo),0) FROM ven_documentos WHERE proveedor_id=@p AND estatus='ABIERTO'", cn)
                cmd.Parameters.AddWithValue("@p", proveedorId)
                Dim res = cmd.ExecuteScalar()
                ' COALESCE already turns an empty sum into 0; this check also covers a provider
                ' with no open documents if the scalar comes back empty.
                If res Is Nothing OrElse IsDBNull(res) Then Return 0D
                Return Convert.ToDecimal(res)
            End Using
        End Using
    End Function

    ' --------- Proveedores: lista para el ComboBox de Compras ---------
    ' Devuelve id, nombre, plazo_credito_dias, moneda_id y los datos de contacto y credito.
    Public Function ObtenerProveedoresParaComboCompra() As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Only active suppliers, ordered by name. Text contact fields are coalesced to empty
            ' strings so the combo's bindings do not see DBNull, while id-like and numeric columns
            ' such as plazo_credito_dias, moneda_id, rfc and limite_credito come back as stored.
            Using da As New NpgsqlDataAdapter(
                "SELECT id, nombre, plazo_credito_dias, moneda_id, rfc, limite_credito,
                       COALESCE(codigo,'') codigo, COALESCE(direccion1,'') direccion1, COALESCE(direccion2,'') direccion2,
                       COALESCE(poblacion,'') poblacion, COALESCE(estado,'') estado, COALESCE(codigo_postal,'') codigo_postal,
                       COALESCE(telefono,'') telefono, COALESCE(telefono2,'') telefono2, COALESCE(email,'') email,
                       COALESCE(agente,'') agente, COALESCE(lugar_entrega,'') lugar_entrega, bloquear_compra,
                       capturar_sin_impuestos
                     FROM cat_proveedores WHERE activo=true ORDER BY nombre", cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ' --------- Calculo de detalle en lote (sin transaccion) ---------
    Public Function CalcularDetalleCompraLote(lineas As List(Of LineaCompraDTO)) As List(Of DetalleCompraCalculado)
        Dim resultado As New List(Of DetalleCompraCalculado)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            For Each l In lineas
                resultado.Add(CalcularDetalleCompra(cn, Nothing, l))
            Next
        End Using
        Return resultado
    End Function

    ' Unidad base, unidad alterna y factor de conversion del articulo.
    Friend Function ObtenerInfoUnidadArticulo(cn As NpgsqlConnection, articuloId As Integer) As (UnidadBaseId As Integer, UnidadBaseCodigo As String, UnidadAltId As Integer, UnidadAltCodigo As String, Factor As Decimal)
        Dim unidadBaseId As Integer = 0
        Dim unidadAltId As Integer = 0
        Dim unidadBaseCodigo As String = ""
        Dim unidadAltCodigo As String = ""
        Dim factor As Decimal = 1D
        Using cmd As New NpgsqlCommand("SELECT ub.id, ub.codigo, COALESCE(ua.id,0), COALESCE(ua.codigo,''), COALESCE(a.factor_conversion,1) FROM cat_articulos a INNER JOIN cat_unidades_medida ub ON ub.id=a.unidad_base_id LEFT JOIN cat_unidades_medida ua ON ua.id=a.unidad_alterna_id WHERE a.id=@a", cn)
            cmd.Parameters.AddWithValue("@a", articuloId)
            Using rd = cmd.ExecuteReader()
                If rd.Read Then
                    unidadBaseId = rd.GetInt32(0)
                    unidadBaseCodigo = rd.GetString(1)
                    unidadAltId = rd.GetInt32(2)
                    unidadAltCodigo = rd.GetString(3)
                    factor = rd.GetDecimal(4)
                End If
            End Using
        End Using
        Return (unidadBaseId, unidadBaseCodigo, unidadAltId, unidadAltCodigo, factor)
    End Function

    ' --------- Lineas pendientes de un documento para jalarlas a otro ---------
    ' Jalar de otro documento falla si el origen esta cancelado o saldado (cerrado a mano
    ' porque ya no iba a surtir).
    Public Function ObtenerLineasDisponiblesParaJalar(documentoId As Long) As List(Of LineaDocumentoDisponibleDTO)
        Dim resultado As New List(Of LineaDocumentoDisponibleDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmdE As New NpgsqlCommand("SELECT estatus FROM ven_documentos WHERE id=@id", cn)
                cmdE.Parameters.AddWithValue("@id", documentoId)
                ' Convert.ToString turns a missing row into an empty string, so a document id that
                ' does not exist passes both status checks and simply yields no pending lines.
                Dim estatus = Convert.ToString(cmdE.ExecuteScalar())
                If estatus = "CANCELADO" Then
                    Throw New InvalidOperationException("Ese documento esta cancelado: no se puede jalar nada de el.")
                End If
                If estatus = EstatusSaldado Then
                    Throw New InvalidOperationException("Ese pedido esta SALDADO (se cerro a mano porque ya no iba a llegar): su pendiente ya no se surte.")
                End If
            End Using

            Dim pendientes As New List(Of (DetalleId As Long, ArticuloId As Integer, Codigo As String, Descripcion As String, Disponible As Decimal, Precio As Decimal, PrecioBase As Decimal, UnidadCodigo As String, DescuentoPct As Decimal))
            ' Only detail rows with something left to reference are read (cantidad minus
            ' cantidad_referenciada above zero), in renglon order. The unit code is resolved with
            ' a subquery so that it can be compared with the article's unit codes later.
            Using cmd As New NpgsqlCommand("SELECT id, articulo_id, codigo_articulo, descripcion_articulo, (cantidad - cantidad_referenciada) disponible, precio_unitario, cantidad, descuento_importe, importe_neto, total_linea, COALESCE((SELECT um.codigo FROM cat_unidades_medida um WHERE um.id = unidad_id), ''), COALESCE(descuento_pct, 0) FROM ven_documentos_detalle WHERE documento_id=@id AND (cantidad - cantidad_referenciada) > 0 ORDER BY renglon", cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                Using rd = cmd.ExecuteReader()
                    While rd.Read
                        Dim precio = rd.GetDecimal(5)
                        Dim cantidad = rd.GetDecimal(6)
                        Dim descuento = rd.GetDecimal(7)
                        Dim neto = rd.GetDecimal(8)
                        Dim totalLinea = rd.GetDecimal(9)
                        Dim precioConImp = precio
                        Dim precioBase = precio
                        ' Si el precio se capturo sin impuestos (cantidad*precio - descuento = neto),
                        ' el precio con impuestos se deduce del total; si no, el base se deduce del neto.
                        If neto > 0D AndAlso totalLinea > neto Then
                            ' Tests whether the stored price was tax-free: quantity × price −
                            ' discount matches the net amount within a cent. Example: 2 × 100 − 0
                            ' = 200 = neto with total 232, so the price with taxes becomes 100 ×
                            ' 232 / 200 = 116.
                            If Math.Abs(cantidad * precio - descuento - neto) < 0.01D Then
                                precioConImp = Math.Round(precio * totalLinea / neto, 4)
                            Else
                                ' Otherwise the stored price already included taxes and the base
                                ' price is scaled down by net over total. Example: price 116, neto
                                ' 200, total 232 give 116 × 200 / 232 = 100.
                                precioBase = Math.Round(precio * neto / totalLinea, 6)
                            End If
                        End If
                        pendientes.Add((rd.GetInt64(0), rd.GetInt32(1), rd.GetString(2), rd.GetString(3), rd.GetDecimal(4), precioConImp, precioBase, rd.GetString(10), rd.GetDecimal(11)))
                    End While
                End Using
            End Using

            ' Unit data is fetched only after the detail reader is closed, because an Npgsql
            ' connection cannot run a second command while a reader is still open on it; that is
            ' why the rows are first buffered in the pendientes tuple list.
            For Each p In pendientes
                Dim u = ObtenerInfoUnidadArticulo(cn, p.ArticuloId)
                ' UnidadCodigo reports the alternate unit only when the source line's unit code
                ' matches the article's alternate code, ignoring case; any other or empty code
                ' falls back to the base unit, so a line in a unit that has since been removed
                ' from the article shows as base.
                resultado.Add(New LineaDocumentoDisponibleDTO With {
                    .DetalleReferenciaId = p.DetalleId, .ArticuloId = p.ArticuloId, .Codigo = p.Codigo, .Descripcion = p.Descripcion,
                    .CantidadDisponible = p.Disponible, .PrecioUnitario = p.Precio, .PrecioUnitarioBase = p.PrecioBase,
                    .UnidadBaseId = u.UnidadBaseId, .UnidadBaseCodigo = u.UnidadBaseCodigo,
                    .UnidadAltId = u.UnidadAltId, .UnidadAltCodigo = u.UnidadAltCodigo,
                    .FactorConversion = u.Factor,
                    .UnidadCodigo = If(p.UnidadCodigo <> "" AndAlso String.Equals(p.UnidadCodigo, u.UnidadAltCodigo, StringComparison.OrdinalIgnoreCase), u.UnidadAltCodigo, u.UnidadBaseCodigo),
                    .DescuentoPct = p.DescuentoPct
                })
            Next
        End Using
        Return resultado
    End Function

    ' --------- Sugerencia de pedido por punto de reorden ---------
    ' Articulos del almacen en o por debajo de su limite (reorden, minimo o maximo), con su
    ' venta del periodo de historia y la cantidad que falta para llegar al maximo.
    Public Function GenerarSugerenciaPedido(proveedorId As Integer, almacenId As Integer,
                                            articulosExcluidos As List(Of Integer),
                                            Optional soloDelProveedor As Boolean = True) As List(Of LineaSugerenciaPedidoDTO)
        Dim resultado As New List(Of LineaSugerenciaPedidoDTO)
        ' A Nothing list is treated as empty. Exclusions are applied in memory while reading, not
        ' in the SQL, so excluded articles still take part in the query's ordering.
        Dim excluidos As New HashSet(Of Integer)(If(articulosExcluidos, New List(Of Integer)))
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim candidatos As New List(Of (ArticuloId As Integer, Codigo As String, Descripcion As String, CostoBase As Decimal, Sugerida As Decimal, Proveedor As String, EsDelProveedor As Boolean, Existencia As Decimal, VentaPeriodo As Decimal, VentaDiaria As Decimal, DiasSinExistencia As Integer?))
            ' DiasHistoria from this configuration sets the sales window (@hist) and is also
            ' passed to Observacion for each line.
            Dim cfg = PuntoReordenPos.ObtenerConfiguracion(cn)
            ' venta_base takes inventory exits from the last @hist days whose document type
            ' affects inventory and either cash or receivables/payables, excluding cancelled
            ' documents. venta_dias is how many days of local history each warehouse has, at least
            ' 1. The venta CTE adds imported sales prorated over the days local history does not
            ' cover. Example: @hist 90, 30 local days, 600 imported units over 120 days: fill =
            ' min(max(90 − 30, 0), 120) = 60 days, so it adds 600 × 60 / 120 = 300 units, and dias
            ' = 30 + 60 = 90.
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
                " SELECT a.id, a.codigo, a.descripcion, COALESCE(a.costo_ultimo,0) costo, e.punto_reorden, e.maximo, e.existencia, e.minimo, COALESCE(pr.nombre,'(sin proveedor)') proveedor," &
                " CASE WHEN " & ProveedoresDeArticuloPos.SqlEsDelProveedor("a", "@proveedor") & " THEN 1 ELSE 0 END es_del_proveedor," &
                " COALESCE(v.cantidad,0) venta_periodo, ROUND(COALESCE(v.cantidad / v.dias, 0), 6) venta_diaria," &
                " CASE WHEN e.existencia <= 0 THEN CURRENT_DATE - ag.desde::date END dias_sin_existencia" &
                " FROM cat_articulos a INNER JOIN cat_existencias_articulo e ON e.articulo_id=a.id AND e.almacen_id=@almacen" &
                " LEFT JOIN cat_proveedores pr ON pr.id=a.proveedor_principal_id" &
                " LEFT JOIN venta v ON v.articulo_id=a.id AND v.almacen_id=e.almacen_id" &
                " LEFT JOIN agotado ag ON ag.articulo_id=a.id AND ag.almacen_id=e.almacen_id" &
                " WHERE a.activo=true " &
                If(soloDelProveedor, "AND " & ProveedoresDeArticuloPos.SqlEsDelProveedor("a", "@proveedor") & " ", "") &
                "AND (e.punto_reorden>0 OR e.minimo>0 OR e.maximo>0)" &
                " AND e.existencia <= CASE WHEN e.punto_reorden>0 THEN e.punto_reorden ELSE CASE WHEN e.minimo>0 THEN e.minimo ELSE e.maximo END END" &
                Sesion.FragmentoFiltroEmpresa("a.empresa_id", False) &
                " ORDER BY es_del_proveedor DESC, CASE WHEN e.existencia <= 0 THEN 0 ELSE 1 END, CASE WHEN e.existencia <= 0 THEN 0 ELSE e.existencia / NULLIF(v.cantidad / v.dias, 0) END ASC NULLS LAST, COALESCE(v.cantidad / v.dias, 0) DESC, a.descripcion", cn)
                ' The main query keeps active articles of the warehouse that have some limit and
                ' whose stock is at or below it, with the limit chosen as punto_reorden, else
                ' minimo, else maximo. Rows come ordered with the supplier's own articles first,
                ' then out-of-stock ones, then by fewest days of coverage (stock divided by daily
                ' sales, no sales last), then by higher daily sales and description.
                cmd.Parameters.AddWithValue("@almacen", almacenId)
                cmd.Parameters.AddWithValue("@proveedor", proveedorId)
                ' @hist is also used in the date arithmetic CURRENT_DATE − @hist, so it must be a
                ' whole number of days.
                cmd.Parameters.AddWithValue("@hist", cfg.DiasHistoria)
                Using rd = cmd.ExecuteReader()
                    While rd.Read
                        Dim artId = rd.GetInt32(0)
                        ' Continue While skips the row without leaving the reader loop.
                        If excluidos.Contains(artId) Then Continue While
                        Dim reorden = rd.GetDecimal(4)
                        Dim maximo = rd.GetDecimal(5)
                        Dim existencia = rd.GetDecimal(6)
                        Dim minimo = rd.GetDecimal(7)
                        ' Same precedence as the SQL filter: punto_reorden if captured, else
                        ' minimo, else maximo.
                        Dim limite = If(reorden > 0D, reorden, If(minimo > 0D, minimo, maximo))
                        ' Fills up to the maximum when there is one, otherwise up to the chosen
                        ' limit, and never suggests less than 1. Example: reorden 10, maximo 50,
                        ' stock 8 give 42. With only minimo 5 and stock −3 it gives 8. Stock equal
                        ' to the maximum gives 0, which is raised to 1.
                        Dim sugerida = Math.Max(If(maximo > 0D, maximo, limite) - existencia, 1D)
                        ' DiasSinExistencia is null when stock is positive or when the agotado CTE
                        ' has no row for the article in this warehouse.
                        candidatos.Add((artId, rd.GetString(1), rd.GetString(2), rd.GetDecimal(3), sugerida, rd.GetString(8),
                                        rd.GetInt32(9) = 1, existencia, rd.GetDecimal(10), rd.GetDecimal(11),
                                        If(rd.IsDBNull(12), CType(Nothing, Integer?), rd.GetInt32(12))))
                    End While
                End Using
            End Using

            ' Unit data and the tax factor are looked up per candidate after the reader is closed,
            ' for the same reason the reader could not be shared in
            ' ObtenerLineasDisponiblesParaJalar.
            For Each q In candidatos
                Dim u = ObtenerInfoUnidadArticulo(cn, q.ArticuloId)
                ' Costo is the base cost passed through the article's tax factor. DiasQueAlcanza
                ' treats negative stock as 0 and is Nothing when there are no sales; example:
                ' stock 20 and daily sales 2.5 give 8.0 days.
                resultado.Add(New LineaSugerenciaPedidoDTO With {
                    .ArticuloId = q.ArticuloId, .Codigo = q.Codigo, .Descripcion = q.Descripcion,
                    .CantidadSugerida = q.Sugerida, .CostoBase = q.CostoBase,
                    .Costo = ImpuestosPos.FactorArticulo(cn, Nothing, q.ArticuloId).NetoUnitario(q.CostoBase),
                    .ProveedorNombre = q.Proveedor, .EsDelProveedor = q.EsDelProveedor,
                    .UnidadBaseId = u.UnidadBaseId, .UnidadBaseCodigo = u.UnidadBaseCodigo,
                    .UnidadAltId = u.UnidadAltId, .UnidadAltCodigo = u.UnidadAltCodigo,
                    .FactorConversion = u.Factor,
                    .Existencia = q.Existencia, .VentaPeriodo = q.VentaPeriodo, .VentaDiaria = q.VentaDiaria,
                    .DiasQueAlcanza = If(q.VentaDiaria <= 0D, CType(Nothing, Decimal?), Math.Round(Math.Max(q.Existencia, 0D) / q.VentaDiaria, 1)),
                    .SinExistencia = q.Existencia <= 0D,
                    .DiasSinExistencia = q.DiasSinExistencia,
                    .Observacion = PuntoReordenPos.Observacion(q.Existencia, q.VentaDiaria, cfg.DiasHistoria, q.DiasSinExistencia)
                })
            Next
        End Using
        Return resultado
    End Function

    ' Cuantos articulos activos del almacen tienen capturado algun limite (reorden, minimo o maximo).
    Public Function ContarArticulosConLimites(almacenId As Integer) As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Uses the same "has a limit" test as GenerarSugerenciaPedido, but counts articles
            ' whatever their stock and without any supplier filter.
            Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM cat_existencias_articulo e INNER JOIN cat_articulos a ON a.id=e.articulo_id WHERE e.almacen_id=@almacen AND a.activo=true AND (e.punto_reorden>0 OR e.minimo>0 OR e.maximo>0)" & Sesion.FragmentoFiltroEmpresa("a.empresa_id", False), cn)
                cmd.Parameters.AddWithValue("@almacen", almacenId)
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ' Clasifica una linea del analisis: limites sugeridos por la venta diaria, motivo y faltante.
    Public Sub ClasificarFaltante(l As LineaAnalisisPedidoDTO, cfg As ReordenConfiguracionDTO, multiplicadorMaximo As Decimal)
        ' Suggested limits come only from daily sales and configured coverage. Example: daily
        ' sales 3, DiasCobertura 15 and multiplier 2 give a suggested reorder of 45 and a
        ' suggested maximum of 90.
        l.ReordenSugerido = Math.Round(l.VentaDiaria * cfg.DiasCobertura, 2)
        l.MaximoSugerido = Math.Round(l.VentaDiaria * cfg.DiasCobertura * multiplicadorMaximo, 2)
        l.SinLimitesCapturados = l.Minimo <= 0D AndAlso l.PuntoReorden <= 0D AndAlso Not (l.Maximo > 0D)
        ' Captured limits take precedence (reorden, then minimo, then maximo); only when none is
        ' captured does the suggested reorder act as the limit.
        Dim limite = If(l.PuntoReorden > 0D, l.PuntoReorden, If(l.Minimo > 0D, l.Minimo, If(l.Maximo > 0D, l.Maximo, l.ReordenSugerido)))
        ' The fill target is the captured maximum; without one it is the larger of the suggested
        ' maximum and the limit, so it never falls below the limit.
        Dim tope = If(l.Maximo > 0D, l.Maximo, Math.Max(l.MaximoSugerido, limite))
        ' Order matters: no stock is checked first, so an article with no stock is never labelled
        ' below limit even though 0 is below any positive limit.
        If l.Existencia <= 0D Then
            l.Motivo = If(l.VentaDiaria > 0D, "SIN_EXISTENCIA", "SIN_EXISTENCIA_SIN_VENTA")
        ElseIf limite > 0D AndAlso l.Existencia <= limite Then
            l.Motivo = If(l.SinLimitesCapturados, "BAJO_SUGERIDO", "BAJO_LIMITE")
        ElseIf l.VentaDiaria <= 0D Then
            l.Motivo = "SIN_VENTA"
        Else
            l.Motivo = "OK"
        End If
        ' Only shortage motives produce a quantity, at least 1. Example: stock 20, no captured
        ' limits, suggested reorder 45 and maximum 90 give BAJO_SUGERIDO and a Faltante of 90 − 20
        ' = 70.
        l.Faltante = If(l.Motivo = "OK" OrElse l.Motivo = "SIN_VENTA" OrElse l.Motivo = "SIN_EXISTENCIA_SIN_VENTA", 0D, Math.Max(tope - l.Existencia, 1D))
    End Sub

    ' --------- Analisis de pedido por proveedor ---------
    ' Todos los articulos inventariables del proveedor con sus limites, venta, faltante y, si
    ' otro proveedor lo ofrece mas barato (costo pactado o ultima compra del ultimo año), el mejor.
    Public Function AnalisisPedidoProveedor(proveedorId As Integer, almacenId As Integer,
                                            articulosExcluidos As List(Of Integer),
                                            Optional multiplicadorMaximo As Decimal = 2D) As List(Of LineaAnalisisPedidoDTO)
        Dim lineasAnalisis As New List(Of LineaAnalisisPedidoDTO)
        Dim excluidos As New HashSet(Of Integer)(If(articulosExcluidos, New List(Of Integer)))
        ' A multiplier below 1 is raised to 1, so the suggested maximum never ends up below the
        ' suggested reorder.
        If multiplicadorMaximo < 1D Then multiplicadorMaximo = 1D

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim cfg = PuntoReordenPos.ObtenerConfiguracion(cn)
            ' Same sales CTE as GenerarSugerenciaPedido, but here every inventoriable article of
            ' the supplier is returned, whatever its stock. Services, non-inventory items, kits
            ' and manufactured items are left out. With @almacen 0, limits and stock are summed
            ' over all warehouses, and sales days are rebuilt as SUM(cantidad)/SUM(cantidad/dias),
            ' so cantidad/dias equals the sum of each warehouse's daily rate. agotado keeps the
            ' latest desde, and this supplier's pacted cost and key are joined when active.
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
                " SELECT a.id, a.codigo, a.descripcion, COALESCE(a.costo_ultimo,0) costo, COALESCE(e.minimo,0), COALESCE(e.punto_reorden,0), COALESCE(e.maximo,0), COALESCE(e.existencia,0)," &
                " COALESCE(v.cantidad,0) venta_periodo, ROUND(COALESCE(v.cantidad / v.dias, 0), 6) venta_diaria," &
                " CASE WHEN COALESCE(e.existencia,0) <= 0 THEN CURRENT_DATE - ag.desde::date END dias_sin," &
                " COALESCE(ap.costo_pactado,0) pactado, COALESCE(ap.clave_proveedor,'') clave_prov" &
                " FROM cat_articulos a" &
                " LEFT JOIN (SELECT articulo_id, SUM(minimo) minimo, SUM(punto_reorden) punto_reorden, SUM(maximo) maximo, SUM(existencia) existencia" &
                "             FROM cat_existencias_articulo WHERE (@almacen = 0 OR almacen_id = @almacen) GROUP BY articulo_id) e ON e.articulo_id=a.id" &
                " LEFT JOIN (SELECT articulo_id, SUM(cantidad) cantidad, SUM(cantidad) / NULLIF(SUM(cantidad / dias), 0) dias" &
                "             FROM venta WHERE (@almacen = 0 OR almacen_id = @almacen) GROUP BY articulo_id) v ON v.articulo_id=a.id" &
                " LEFT JOIN (SELECT articulo_id, MAX(desde) desde FROM agotado WHERE (@almacen = 0 OR almacen_id = @almacen) GROUP BY articulo_id) ag ON ag.articulo_id=a.id" &
                " LEFT JOIN cat_articulo_proveedores ap ON ap.articulo_id=a.id AND ap.proveedor_id=@proveedor AND ap.activo=true" &
                " WHERE a.activo=true AND " & ProveedoresDeArticuloPos.SqlEsDelProveedor("a", "@proveedor") &
                " AND COALESCE(a.tipo_producto,'') NOT IN ('SERVICIO','NO_INVENTARIABLE','KIT','FABRICACION')" &
                Sesion.FragmentoFiltroEmpresa("a.empresa_id", False) &
                " ORDER BY a.descripcion", cn)
                ' @almacen goes into every subquery, so 0 switches the whole analysis to all
                ' warehouses at once.
                cmd.Parameters.AddWithValue("@almacen", almacenId)
                cmd.Parameters.AddWithValue("@proveedor", proveedorId)
                cmd.Parameters.AddWithValue("@hist", cfg.DiasHistoria)
                Using rd = cmd.ExecuteReader()
                    While rd.Read
                        Dim artId = rd.GetInt32(0)
                        If excluidos.Contains(artId) Then Continue While
                        ' EsDelProveedor is set to True because the query already kept only
                        ' articles that belong to the supplier.
                        Dim linea As New LineaAnalisisPedidoDTO With {
                            .ArticuloId = artId, .Codigo = rd.GetString(1), .Descripcion = rd.GetString(2),
                            .CostoBase = rd.GetDecimal(3), .Minimo = rd.GetDecimal(4), .PuntoReorden = rd.GetDecimal(5),
                            .Maximo = rd.GetDecimal(6), .Existencia = rd.GetDecimal(7),
                            .VentaPeriodo = rd.GetDecimal(8), .VentaDiaria = rd.GetDecimal(9),
                            .DiasSinExistencia = If(rd.IsDBNull(10), CType(Nothing, Integer?), rd.GetInt32(10)),
                            .CostoPactadoBase = rd.GetDecimal(11), .ClaveProveedor = rd.GetString(12),
                            .EsDelProveedor = True
                        }
                        lineasAnalisis.Add(linea)
                    End While
                End Using
            End Using

            ' Returning here also avoids running the alternate-supplier query with an empty id
            ' array.
            If lineasAnalisis.Count = 0 Then Return lineasAnalisis

            ' Mejor costo de otros proveedores: pactado o ultima compra del ultimo año.
            Dim ids = lineasAnalisis.Select(Function(x) x.ArticuloId).ToArray()
            Dim mejores As New Dictionary(Of Integer, (ProveedorId As Integer, Nombre As String, Costo As Decimal, Origen As String))
            ' Two sources of alternate cost for other suppliers. The first is each active pacted
            ' cost above 0. The second is the most recent purchase in the last 365 days per
            ' article and supplier, where DISTINCT ON keeps the latest date then highest id, and
            ' the unit cost is importe_neto divided by cantidad_equivalente_real when present,
            ' otherwise by cantidad. Only purchase types that affect inventory and documents not
            ' cancelled count, and zero or null costs are dropped.
            Dim sqlAlternos As String =
                "SELECT articulo_id, proveedor_id, nombre, costo, origen FROM (" &
                " SELECT ap.articulo_id, ap.proveedor_id, p.nombre, ap.costo_pactado costo, 'pactado' origen" &
                "    FROM cat_articulo_proveedores ap INNER JOIN cat_proveedores p ON p.id=ap.proveedor_id" &
                "   WHERE ap.activo=true AND ap.costo_pactado>0 AND ap.proveedor_id<>@proveedor AND ap.articulo_id = ANY(@ids)" &
                "  UNION ALL " &
                " SELECT x.articulo_id, x.proveedor_id, x.nombre, x.costo, 'ultima compra' FROM (" &
                "  SELECT DISTINCT ON (d.articulo_id, doc.proveedor_id) d.articulo_id, doc.proveedor_id, p.nombre," &
                "          d.importe_neto / NULLIF(COALESCE(d.cantidad_equivalente_real, d.cantidad),0) costo" &
                "     FROM ven_documentos_detalle d" &
                "     INNER JOIN ven_documentos doc ON doc.id=d.documento_id" &
                "     INNER JOIN ven_tipos_documento t ON t.id=doc.tipo_documento_id" &
                "     INNER JOIN cat_proveedores p ON p.id=doc.proveedor_id" &
                "    WHERE t.genero='COMPRA' AND t.afecta_inventario=true AND doc.estatus<>'CANCELADO'" &
                "      AND doc.proveedor_id IS NOT NULL AND doc.proveedor_id<>@proveedor AND d.articulo_id = ANY(@ids)" &
                "      AND doc.fecha >= CURRENT_DATE - INTERVAL '365 days'" &
                "    ORDER BY d.articulo_id, doc.proveedor_id, doc.fecha DESC, doc.id DESC) x WHERE x.costo>0) u"
            Using cmdA As New NpgsqlCommand(sqlAlternos, cn)
                cmdA.Parameters.AddWithValue("@proveedor", proveedorId)
                cmdA.Parameters.AddWithValue("@ids", ids)
                Using rd = cmdA.ExecuteReader()
                    While rd.Read
                        Dim artId = rd.GetInt32(0)
                        Dim costo = rd.GetDecimal(3)
                        ' Keeps the single lowest cost per article across both sources and all
                        ' suppliers; on equal costs the first row read stays.
                        If Not mejores.ContainsKey(artId) OrElse costo < mejores(artId).Costo Then
                            mejores(artId) = (rd.GetInt32(1), rd.GetString(2), costo, rd.GetString(4))
                        End If
                    End While
                End Using
            End Using

            For Each s In lineasAnalisis
                Dim u = ObtenerInfoUnidadArticulo(cn, s.ArticuloId)
                Dim imp = ImpuestosPos.FactorArticulo(cn, Nothing, s.ArticuloId)
                s.UnidadBaseId = u.UnidadBaseId
                s.UnidadBaseCodigo = u.UnidadBaseCodigo
                s.UnidadAltId = u.UnidadAltId
                s.UnidadAltCodigo = u.UnidadAltCodigo
                s.FactorConversion = u.Factor
                ' The supplier's own pacted cost replaces the last system cost when it is above 0.
                ' CostoBase is overwritten so the saving comparison below and the display both use
                ' it.
                Dim costoBase = If(s.CostoPactadoBase > 0D, s.CostoPactadoBase, s.CostoBase)
                s.CostoBase = costoBase
                s.Costo = imp.NetoUnitario(costoBase)
                s.CostoOrigen = If(s.CostoPactadoBase > 0D, "pactado", "ultimo costo")
                s.DiasQueAlcanza = If(s.VentaDiaria <= 0D, CType(Nothing, Decimal?), Math.Round(Math.Max(s.Existencia, 0D) / s.VentaDiaria, 1))
                s.SinExistencia = s.Existencia <= 0D
                s.Observacion = PuntoReordenPos.Observacion(s.Existencia, s.VentaDiaria, cfg.DiasHistoria, s.DiasSinExistencia)
                ' Must run after DiasQueAlcanza and Observacion are set; it fills the suggested
                ' limits, Motivo and Faltante, and the suggested order quantity is just that
                ' Faltante.
                ClasificarFaltante(s, cfg, multiplicadorMaximo)
                s.CantidadSugerida = s.Faltante
                ' A better supplier is shown only when it is strictly cheaper and the current cost
                ' is above 0, which also guards the division. Example: current 100 and best 92
                ' give AhorroPct 8.0.
                If mejores.ContainsKey(s.ArticuloId) AndAlso costoBase > 0D AndAlso mejores(s.ArticuloId).Costo < costoBase Then
                    Dim mejor = mejores(s.ArticuloId)
                    s.MejorProveedorId = mejor.ProveedorId
                    s.MejorProveedorNombre = mejor.Nombre
                    s.MejorCostoBase = mejor.Costo
                    s.MejorCosto = imp.NetoUnitario(mejor.Costo)
                    s.MejorCostoOrigen = mejor.Origen
                    s.AhorroPct = Math.Round((costoBase - mejor.Costo) / costoBase * 100D, 1)
                End If
            Next
        End Using

        ' Groups: SIN_EXISTENCIA first, sorted by highest daily sales; then any other line with a
        ' shortage; then the rest. Within each group, fewest days of coverage come first, with no
        ' sales treated as 99999 days, then description. The daily-sales key is 0 outside the
        ' first group, so it does not reorder the others.
        Return lineasAnalisis.OrderBy(Function(x) If(x.Motivo = "SIN_EXISTENCIA", 0, If(x.Faltante > 0D, 1, 2))) _
                             .ThenByDescending(Function(x) If(x.Motivo = "SIN_EXISTENCIA", x.VentaDiaria, 0D)) _
                             .ThenBy(Function(x) If(x.DiasQueAlcanza, 99999D)) _
                             .ThenBy(Function(x) x.Descripcion).ToList()
    End Function

    ' --------- Calculo de detalle ---------
    ' Para cada linea: importe bruto, descuento, impuestos, neto, total.
    Public Function CalcularDetalleCompra(cn As NpgsqlConnection, tx As NpgsqlTransaction, linea As LineaCompraDTO) As DetalleCompraCalculado
        ' tx may be Nothing when called from CalcularDetalleCompraLote; the connection must
        ' already be open.
        Dim calc As New DetalleCompraCalculado With {.Linea = linea}

        ' 1. Carga del articulo (codigo, descripcion, unidad_base, impuestos)
        Using cmd As New NpgsqlCommand("SELECT codigo, descripcion, unidad_base_id, impuesto_id, impuesto2_id, impuesto3_id, impuesto4_id, impuesto5_id FROM cat_articulos WHERE id=@a", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@a", linea.ArticuloId)
            Using rd = cmd.ExecuteReader()
                ' An unknown article stops the calculation with an exception; inside
                ' RegistrarCompra this rolls back the whole purchase.
                If Not rd.Read Then Throw New InvalidOperationException("Articulo no encontrado: " & linea.ArticuloId)
                calc.CodigoArticulo = rd.GetString(0)
                calc.DescripcionArticulo = rd.GetString(1)
                ' The unit captured on the line wins; only when the line has none does it fall
                ' back to the article's base unit, and it stays Nothing if neither exists.
                calc.UnidadId = If(linea.UnidadId, If(rd.IsDBNull(2), CType(Nothing, Integer?), rd.GetInt32(2)))
                calc.ImpuestoId = If(rd.IsDBNull(3), CType(Nothing, Integer?), rd.GetInt32(3))
                calc.Impuesto2Id = If(rd.IsDBNull(4), CType(Nothing, Integer?), rd.GetInt32(4))
                calc.Impuesto3Id = If(rd.IsDBNull(5), CType(Nothing, Integer?), rd.GetInt32(5))
                calc.Impuesto4Id = If(rd.IsDBNull(6), CType(Nothing, Integer?), rd.GetInt32(6))
                calc.Impuesto5Id = If(rd.IsDBNull(7), CType(Nothing, Integer?), rd.GetInt32(7))
            End Using
        End Using

        ' 2. Importes
        calc.ImporteBruto = linea.Cantidad * linea.CostoUnitario
        ' Discount is a percent of the gross amount, rounded to 4 decimals. Example: 3 × 120.50 =
        ' 361.50 gross, and 10% gives 36.15.
        calc.DescuentoImporte = Math.Round(calc.ImporteBruto * linea.DescuentoPct / 100D, 4)

        ' 3. Impuestos: CapturaSinImpuestos lo maneja el helper CalcularImpuestosLinea,
        ' que tambien recibe la cantidad de la linea.
        Dim ids As Integer?() = {calc.ImpuestoId, calc.Impuesto2Id, calc.Impuesto3Id, calc.Impuesto4Id, calc.Impuesto5Id}
        Dim neto As Decimal
        ' The taxable base is gross minus discount. CalcularImpuestosLinea also receives the
        ' tax-free capture flag and the quantity, and calc.ImporteNeto takes the neto value it
        ' produces.
        Dim impLin = ImpuestosPos.CalcularImpuestosLinea(cn, tx, ids, calc.ImporteBruto - calc.DescuentoImporte, neto, linea.CapturaSinImpuestos, linea.Cantidad)
        calc.ImporteNeto = neto
        calc.ImpuestoImporte = impLin(0).Importe : calc.Impuesto2Importe = impLin(1).Importe
        calc.Impuesto3Importe = impLin(2).Importe : calc.Impuesto4Importe = impLin(3).Importe
        calc.Impuesto5Importe = impLin(4).Importe
        ' Tasas (% informativo) capturadas al registrar, para que las descargas/historico
        ' muestren el % aunque el impuesto se borre o cambie de tasa despues.
        calc.ImpuestoTasa = impLin(0).Tasa : calc.Impuesto2Tasa = impLin(1).Tasa
        calc.Impuesto3Tasa = impLin(2).Tasa : calc.Impuesto4Tasa = impLin(3).Tasa
        calc.Impuesto5Tasa = impLin(4).Tasa

        ' TotalLinea is the net plus all taxes of the line; RegistrarCompra adds these to get the
        ' document total.
        calc.TotalLinea = calc.ImporteNeto + ImpuestosPos.SumaImpuestos(impLin)

        Return calc
    End Function

    ' --------- Registro de la compra (motor maestro) ---------
    Public Function RegistrarCompra(tipoDocumentoCodigo As String,
                                     proveedorId As Integer,
                                     sucursalId As Integer,
                                     almacenId As Integer,
                                     usuarioId As Integer,
                                     fechaVencimiento As Date?,
                                     lineas As List(Of LineaCompraDTO),
                                     observaciones As String,
                                     Optional documentoReferenciaId As Long? = Nothing,
                                     Optional monedaId As Integer? = Nothing,
                                     Optional fleteImporte As Decimal = 0D,
                                     Optional intentoId As String = Nothing,
                                     Optional indirectosImporte As Decimal = 0D,
                                     Optional maniobrasImporte As Decimal = 0D,
                                     Optional capturaSinImpuestos As Boolean = False,
                                     Optional modificarDocumentoId As Long? = Nothing) As Long

        ' Rejected before any connection or transaction is opened.
        If lineas Is Nothing OrElse lineas.Count = 0 Then
            Throw New InvalidOperationException("La compra no tiene renglones.")
        End If

        ' El checkbox "captura sin impuestos" del screen de compras aplica a TODA la compra:
        ' se marca en todas las lineas antes de calcular impuestos.
        If capturaSinImpuestos Then
            ' This changes the caller's line objects, so after the call every line reports
            ' CapturaSinImpuestos as True.
            For Each l In lineas : l.CapturaSinImpuestos = True : Next
        End If

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    ' Retry idempotente por intento_id: si ya existe, devolver el existente.
                    If Not String.IsNullOrEmpty(intentoId) AndAlso Not modificarDocumentoId.HasValue Then
                        Using cmdI As New NpgsqlCommand("SELECT id FROM ven_documentos WHERE intento_id=@i", cn)
                            cmdI.Transaction = tx
                            cmdI.Parameters.AddWithValue("@i", intentoId)
                            Dim ex = cmdI.ExecuteScalar()
                            If ex IsNot Nothing AndAlso Not IsDBNull(ex) Then
                                tx.Commit() : Return Convert.ToInt64(ex)
                            End If
                        End Using
                    End If

                    ' 1. Tipo de documento
                    Dim tipoDoc = MotorDocumentosPos.ObtenerTipoDocumento(cn, tipoDocumentoCodigo, tx)
                    MotorDocumentosPos.ValidarDocumentoReferencia(tipoDoc, documentoReferenciaId)

                    ' 2. Modificar: prepara el documento original para reemplazar su contenido
                    '    conservando su folio y serie.
                    Dim ctxMod As MotorDocumentosPos.DocumentoAModificar = Nothing
                    If modificarDocumentoId.HasValue Then
                        ' When modifying, the original document's sucursal replaces the argument,
                        ' and so does its almacen when it has one, so numbering and detail rows
                        ' follow the original.
                        ctxMod = MotorDocumentosPos.PrepararModificacion(cn, tx, modificarDocumentoId.Value, tipoDoc)
                        sucursalId = ctxMod.SucursalId
                        If ctxMod.AlmacenId > 0 Then almacenId = ctxMod.AlmacenId
                    End If

                    ' 3. Moneda + tipo de cambio
                    Dim monedaPred = CajaPos.ObtenerMonedaPredeterminadaId(cn, tx)
                    Dim monedaEfectiva = If(monedaId.HasValue, monedaId.Value, monedaPred)
                    Dim tcActual As Decimal
                    Using cmdTc As New NpgsqlCommand("SELECT tipo_cambio FROM sis_monedas WHERE id=@m", cn)
                        cmdTc.Transaction = tx : cmdTc.Parameters.AddWithValue("@m", monedaEfectiva)
                        Dim rTc = cmdTc.ExecuteScalar()
                        If rTc Is Nothing OrElse IsDBNull(rTc) Then Throw New InvalidOperationException("Moneda no encontrada.")
                        tcActual = Convert.ToDecimal(rTc)
                    End Using

                    ' 4. Calcular detalles
                    Dim detalles = lineas.Select(Function(l) CalcularDetalleCompra(cn, tx, l)).ToList()
                    Dim total As Decimal = detalles.Sum(Function(d) d.TotalLinea)
                    Dim impuestoTotal As Decimal = detalles.Sum(Function(d) d.ImpuestoImporte + d.Impuesto2Importe + d.Impuesto3Importe + d.Impuesto4Importe + d.Impuesto5Importe)
                    Dim descuentoTotal As Decimal = detalles.Sum(Function(d) d.DescuentoImporte)
                    ' Subtotal is derived as total minus taxes, so it is the net after discounts
                    ' and excludes the header charges.
                    Dim subtotal = total - impuestoTotal

                    ' Total real de la compra = lineas + flete + indirectos + maniobras.
                    Dim totalCompra = total + fleteImporte + indirectosImporte + maniobrasImporte
                    ' The positive-total rule counts freight, indirect costs and handling, so a
                    ' purchase whose lines net to 0 still passes when it has header charges.
                    If totalCompra <= 0D Then Throw New InvalidOperationException("El total de la compra debe ser mayor a cero.")

                    ' Si el tipo activa CxC/CxP valida sus preferencias; si activa inventario, idem.
                    If tipoDoc.AfectaCxCCxP Then MotorDocumentosPos.ValidarEfectoCxCCxP(tipoDoc)
                    If tipoDoc.AfectaInventario Then MotorDocumentosPos.ValidarEfectoInventario(tipoDoc)

                    ' Estado y saldo:
                    ' - Si el tipo afecta CxP => queda ABIERTO con saldo igual al total.
                    ' - Si no afecta CxP ni inventario => queda ABIERTO con saldo 0.
                    ' - Si solo afecta inventario => queda LIQUIDADO con saldo 0.
                    Dim noGeneraAdeudo = (Not tipoDoc.AfectaInventario AndAlso Not tipoDoc.AfectaCxCCxP)
                    Dim estatusInicial = If(tipoDoc.AfectaCxCCxP OrElse noGeneraAdeudo, "ABIERTO", "LIQUIDADO")
                    Dim saldoInicial = If(tipoDoc.AfectaCxCCxP, totalCompra, 0D)

                    ' 5. Validar crédito si procede (genera saldo con el proveedor).
                    If saldoInicial > 0D Then
                        Dim bloquear As Boolean = False, limite As Decimal = 0D, provNombre As String = "el proveedor"
                        Dim empresaHermana As Boolean = False
                        ' FOR UPDATE locks the supplier row until commit, so two purchases for the
                        ' same supplier pass through the balance check one after the other.
                        Using cmdProv As New NpgsqlCommand("SELECT bloquear_compra, limite_credito, nombre, COALESCE(empresa_hermana_esquema,'') <> '' FROM cat_proveedores WHERE id=@p FOR UPDATE", cn)
                            cmdProv.Transaction = tx : cmdProv.Parameters.AddWithValue("@p", proveedorId)
                            Using rd = cmdProv.ExecuteReader()
                                If Not rd.Read Then Throw New InvalidOperationException("Proveedor no encontrado.")
                                bloquear = Convert.ToBoolean(rd.GetValue(0))
                                limite = rd.GetDecimal(1)
                                provNombre = rd.GetString(2)
                                empresaHermana = rd.GetBoolean(3)
                            End Using
                        End Using
                        Dim saldoActual As Decimal
                        Using cmdSaldo As New NpgsqlCommand("SELECT COALESCE(SUM(saldo),0) FROM ven_documentos WHERE proveedor_id=@p AND estatus='ABIERTO'", cn)
                            cmdSaldo.Transaction = tx : cmdSaldo.Parameters.AddWithValue("@p", proveedorId)
                            ' At this point a document being modified is still ABIERTO with its
                            ' previous saldo, so that amount is part of saldoActual.
                            saldoActual = Convert.ToDecimal(cmdSaldo.ExecuteScalar())
                        End Using
                        ' Proveedor de empresa hermana: sin tope de credito; el bloqueo si aplica.
                        If empresaHermana Then
                            If bloquear Then Throw New InvalidOperationException("Se bloqueo el credito para " & provNombre & ".")
                        Else
                            MotorDocumentosPos.ValidarLimiteCredito(bloquear, limite, saldoActual, saldoInicial, provNombre)
                        End If
                    End If

                    ' 6. Numeración del documento:
                    '    - reemplazo: folio y serie del original.
                    '    - nuevo: siguiente folio segun el almacen.
                    Dim folio As Long, serie As String
                    If ctxMod IsNot Nothing Then
                        folio = ctxMod.Folio : serie = ctxMod.Serie
                    Else
                        Dim numeracion = DocumentosPos.ObtenerSiguienteFolioPorAlmacen(cn, tx, sucursalId, tipoDoc.Id, almacenId)
                        folio = numeracion.Item2 : serie = numeracion.Item1
                    End If
                    ' Documents of types that require confirmation before being referenced start
                    ' unauthorized.
                    Dim autorizado As Boolean = Not tipoDoc.RequiereConfirmacionParaReferenciar

                    ' 7. Persistir encabezado: nuevo o UPDATE del original (mismo registro,
                    '    nuevo contenido).
                    Dim idDocumento As Long
                    If ctxMod IsNot Nothing Then
                        Using cmd As New NpgsqlCommand(
                            "UPDATE ven_documentos SET proveedor_id=@prov, moneda_id=@mon, tipo_cambio=@tc, documento_referencia_id=@docRef, fecha_vencimiento=@venc, subtotal=@sub, descuento_total=@desc, impuesto_total=@imp, flete_importe=@fle, indirectos_importe=@ind, maniobras_importe=@man, total=@tot, saldo=@saldo, estatus=@est, observaciones=@obs" & vbLf &
                            " WHERE id=@id AND estatus='ABIERTO'", cn, tx)
                            cmd.Parameters.AddWithValue("@id", modificarDocumentoId.Value)
                            cmd.Parameters.AddWithValue("@prov", proveedorId)
                            cmd.Parameters.AddWithValue("@mon", monedaEfectiva)
                            cmd.Parameters.AddWithValue("@tc", tcActual)
                            cmd.Parameters.AddWithValue("@docRef", If(documentoReferenciaId.HasValue, CType(documentoReferenciaId.Value, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@venc", If(fechaVencimiento.HasValue, CType(fechaVencimiento.Value.Date, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@sub", subtotal)
                            cmd.Parameters.AddWithValue("@desc", descuentoTotal)
                            cmd.Parameters.AddWithValue("@imp", impuestoTotal)
                            cmd.Parameters.AddWithValue("@fle", fleteImporte)
                            cmd.Parameters.AddWithValue("@ind", indirectosImporte)
                            cmd.Parameters.AddWithValue("@man", maniobrasImporte)
                            cmd.Parameters.AddWithValue("@tot", totalCompra)
                            cmd.Parameters.AddWithValue("@saldo", saldoInicial)
                            cmd.Parameters.AddWithValue("@est", estatusInicial)
                            cmd.Parameters.AddWithValue("@obs", If(String.IsNullOrWhiteSpace(observaciones), CType(DBNull.Value, Object), observaciones))
                            If cmd.ExecuteNonQuery() <> 1 Then
                                Throw New InvalidOperationException("No se pudo modificar el documento: ya no esta como se leyo.")
                            End If
                        End Using
                        idDocumento = modificarDocumentoId.Value
                    Else
                        Using cmd As New NpgsqlCommand(
                            "INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, almacen_id, folio, serie, intento_id, proveedor_id, usuario_id, moneda_id, tipo_cambio, documento_referencia_id, fecha_vencimiento, subtotal, descuento_total, impuesto_total, flete_importe, indirectos_importe, maniobras_importe, total, saldo, estatus, autorizado, observaciones)" & vbLf &
                            "VALUES (@tipo, @suc, @alm, @folio, @serie, @intento, @prov, @usr, @mon, @tc, @docRef, @venc, @sub, @desc, @imp, @fle, @ind, @man, @tot, @saldo, @est, @autorizado, @obs)", cn, tx)
                            cmd.Parameters.AddWithValue("@tipo", tipoDoc.Id)
                            cmd.Parameters.AddWithValue("@intento", If(Not String.IsNullOrEmpty(intentoId), CType(intentoId, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@suc", sucursalId)
                            cmd.Parameters.AddWithValue("@alm", almacenId)
                            cmd.Parameters.AddWithValue("@folio", folio)
                            cmd.Parameters.AddWithValue("@serie", serie)
                            cmd.Parameters.AddWithValue("@prov", proveedorId)
                            cmd.Parameters.AddWithValue("@usr", usuarioId)
                            cmd.Parameters.AddWithValue("@mon", monedaEfectiva)
                            cmd.Parameters.AddWithValue("@tc", tcActual)
                            cmd.Parameters.AddWithValue("@docRef", If(documentoReferenciaId.HasValue, CType(documentoReferenciaId.Value, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@venc", If(fechaVencimiento.HasValue, CType(fechaVencimiento.Value.Date, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@sub", subtotal)
                            cmd.Parameters.AddWithValue("@desc", descuentoTotal)
                            cmd.Parameters.AddWithValue("@imp", impuestoTotal)
                            cmd.Parameters.AddWithValue("@fle", fleteImporte)
                            cmd.Parameters.AddWithValue("@ind", indirectosImporte)
                            cmd.Parameters.AddWithValue("@man", maniobrasImporte)
                            cmd.Parameters.AddWithValue("@tot", totalCompra)
                            cmd.Parameters.AddWithValue("@saldo", saldoInicial)
                            cmd.Parameters.AddWithValue("@est", estatusInicial)
                            cmd.Parameters.AddWithValue("@autorizado", autorizado)
                            cmd.Parameters.AddWithValue("@obs", If(String.IsNullOrWhiteSpace(observaciones), CType(DBNull.Value, Object), observaciones))
                            cmd.ExecuteNonQuery()
                            idDocumento = CompatibilidadPg.LastInsertedId(cmd)
                        End Using
                    End If

                    ' 8. Detalle. Los cargos de encabezado (flete/indirectos/maniobras) se
                    '    reparten por peso del neto de cada renglon.
                    Dim bolsaDoc = fleteImporte + indirectosImporte + maniobrasImporte
                    Dim sumaNetoLineas As Decimal = detalles.Sum(Function(x) x.ImporteNeto)
                    Dim bolsaAcum As Decimal = 0D
                    Dim idxDet As Integer = 0
                    Dim costoTotalCompra As Decimal = 0D   ' costo real sumado de todas las lineas
                    For Each calc In detalles
                        Dim l = calc.Linea
                        idxDet += 1

                        ' Cargos de encabezado que le tocan a este renglon (el ultimo toma el resto).
                        Dim chOverhead As Decimal = 0D
                        If bolsaDoc <> 0D AndAlso sumaNetoLineas > 0D Then
                            chOverhead = If(idxDet = detalles.Count, bolsaDoc - bolsaAcum, Math.Round(bolsaDoc * calc.ImporteNeto / sumaNetoLineas, 4))
                            bolsaAcum += chOverhead
                        End If
                        ' Costo real unitario: neto + cargos de encabezado, en moneda local.
                        Dim costoUnit As Decimal = Math.Round(((calc.ImporteNeto + chOverhead) / l.Cantidad) * tcActual, 4)
                        ' Accumulates the real cost in local currency; it is posted as COSTO in
                        ' the policy.
                        costoTotalCompra += costoUnit * l.Cantidad

                        ' Factor for the line's unit, stored on the detail row and used to turn
                        ' the captured quantity into base units for inventory.
                        Dim factorUnidad = InventarioPos.ObtenerFactorConversionParaUnidad(cn, tx, l.ArticuloId, calc.UnidadId)
                        Dim idDet As Long
                        Using cmdD As New NpgsqlCommand(
                            "INSERT INTO ven_documentos_detalle (documento_id, renglon, articulo_id, codigo_articulo, descripcion_articulo, almacen_id, unidad_id, factor_conversion, cantidad, cantidad_equivalente_real, precio_unitario, descuento_pct, descuento_importe, impuesto_id, impuesto_importe, impuesto_tasa, impuesto2_id, impuesto2_importe, impuesto2_tasa, impuesto3_id, impuesto3_importe, impuesto3_tasa, impuesto4_id, impuesto4_importe, impuesto4_tasa, impuesto5_id, impuesto5_importe, impuesto5_tasa, importe_neto, total_linea, costo_unitario, detalle_referencia_id)" & vbLf &
                            "VALUES (@doc,@ren,@art,@cod,@desc,@alm,@uni,@factor,@cant,@pesoreal,@precio,@dpct,@dimp,@iid,@iimp,@itasa,@i2id,@i2imp,@i2tasa,@i3id,@i3imp,@i3tasa,@i4id,@i4imp,@i4tasa,@i5id,@i5imp,@i5tasa,@neto,@total,@costo,@detref)", cn, tx)
                            cmdD.Parameters.AddWithValue("@doc", idDocumento)
                            cmdD.Parameters.AddWithValue("@ren", idxDet)
                            cmdD.Parameters.AddWithValue("@art", l.ArticuloId)
                            cmdD.Parameters.AddWithValue("@cod", calc.CodigoArticulo)
                            cmdD.Parameters.AddWithValue("@desc", calc.DescripcionArticulo)
                            cmdD.Parameters.AddWithValue("@alm", almacenId)
                            cmdD.Parameters.AddWithValue("@uni", If(calc.UnidadId.HasValue, CType(calc.UnidadId.Value, Object), DBNull.Value))
                            cmdD.Parameters.AddWithValue("@factor", factorUnidad)
                            ' The supplier-reported real weight is stored in
                            ' cantidad_equivalente_real, which AnalisisPedidoProveedor prefers as
                            ' divisor when it computes last-purchase unit cost.
                            cmdD.Parameters.AddWithValue("@pesoreal", If(l.PesoRealEquivalente.HasValue, CType(l.PesoRealEquivalente.Value, Object), DBNull.Value))
                            cmdD.Parameters.AddWithValue("@cant", l.Cantidad)
                            cmdD.Parameters.AddWithValue("@detref", If(l.DetalleReferenciaId.HasValue, CType(l.DetalleReferenciaId.Value, Object), DBNull.Value))
                            cmdD.Parameters.AddWithValue("@precio", l.CostoUnitario)
                            cmdD.Parameters.AddWithValue("@dpct", l.DescuentoPct)
                            cmdD.Parameters.AddWithValue("@dimp", calc.DescuentoImporte)
                            cmdD.Parameters.AddWithValue("@iid", If(calc.ImpuestoId.HasValue, CType(calc.ImpuestoId.Value, Object), DBNull.Value))
                            cmdD.Parameters.AddWithValue("@iimp", calc.ImpuestoImporte)
                            cmdD.Parameters.AddWithValue("@itasa", If(calc.ImpuestoTasa.HasValue, CType(calc.ImpuestoTasa.Value, Object), DBNull.Value))
                            cmdD.Parameters.AddWithValue("@i2id", If(calc.Impuesto2Id.HasValue, CType(calc.Impuesto2Id.Value, Object), DBNull.Value))
                            cmdD.Parameters.AddWithValue("@i2imp", calc.Impuesto2Importe)
                            cmdD.Parameters.AddWithValue("@i2tasa", If(calc.Impuesto2Tasa.HasValue, CType(calc.Impuesto2Tasa.Value, Object), DBNull.Value))
                            cmdD.Parameters.AddWithValue("@i3id", If(calc.Impuesto3Id.HasValue, CType(calc.Impuesto3Id.Value, Object), DBNull.Value))
                            cmdD.Parameters.AddWithValue("@i3imp", calc.Impuesto3Importe)
                            cmdD.Parameters.AddWithValue("@i3tasa", If(calc.Impuesto3Tasa.HasValue, CType(calc.Impuesto3Tasa.Value, Object), DBNull.Value))
                            cmdD.Parameters.AddWithValue("@i4id", If(calc.Impuesto4Id.HasValue, CType(calc.Impuesto4Id.Value, Object), DBNull.Value))
                            cmdD.Parameters.AddWithValue("@i4imp", calc.Impuesto4Importe)
                            cmdD.Parameters.AddWithValue("@i4tasa", If(calc.Impuesto4Tasa.HasValue, CType(calc.Impuesto4Tasa.Value, Object), DBNull.Value))
                            cmdD.Parameters.AddWithValue("@i5id", If(calc.Impuesto5Id.HasValue, CType(calc.Impuesto5Id.Value, Object), DBNull.Value))
                            cmdD.Parameters.AddWithValue("@i5imp", calc.Impuesto5Importe)
                            cmdD.Parameters.AddWithValue("@i5tasa", If(calc.Impuesto5Tasa.HasValue, CType(calc.Impuesto5Tasa.Value, Object), DBNull.Value))
                            cmdD.Parameters.AddWithValue("@neto", calc.ImporteNeto)
                            cmdD.Parameters.AddWithValue("@total", calc.TotalLinea)
                            cmdD.Parameters.AddWithValue("@costo", costoUnit)
                            cmdD.ExecuteNonQuery()
                            ' The detail id is needed right away to attach lots or series to this
                            ' row.
                            idDet = CompatibilidadPg.LastInsertedId(cmdD)
                        End Using

                        ' Inventario: solo si el tipo afecta inventario. La entrada lleva el costo
                        ' real (incluye cargos de encabezado) por unidad base.
                        If tipoDoc.AfectaInventario Then
                            ' Inventory moves in base units. Example: 3 boxes with factor 12, net
                            ' plus charges 360 and rate 1 enter 36 units at 10.0000 each. A factor
                            ' of 0 leaves 0 units and falls back to the per-captured-unit cost.
                            Dim cantidadFinal As Decimal = l.Cantidad * factorUnidad
                            Dim costoFinal As Decimal = If(cantidadFinal <> 0D,
                                                           Math.Round((calc.ImporteNeto + chOverhead) * tcActual / cantidadFinal, 4),
                                                           costoUnit)
                            InventarioPos.RegistrarEntrada(cn, tx, l.ArticuloId, almacenId, cantidadFinal, costoFinal, "ENTRADA_COMPRA", idDocumento, Nothing,
                                                           tipoDoc.Nombre & " " & calc.CodigoArticulo, usuarioId, calc.UnidadId, l.Cantidad, False, Nothing)
                            ' Lotes/series capturadas en esta linea.
                            ControlAuxiliarPos.ValidarYAplicar(cn, tx, l.ArticuloId, almacenId, idDet, cantidadFinal, l.Desglose, True)
                            ' Factor real promedio con el peso real que informa el proveedor.
                            If l.PesoRealEquivalente.HasValue Then
                                ConversionPos.ActualizarFactorRealPromedio(cn, tx, l.ArticuloId, almacenId,
                                                                           l.Cantidad, l.PesoRealEquivalente.Value, l.PesoRealAutorizado)
                            End If
                        End If

                        ' Documento referenciado: incrementar cantidad_referenciada
                        If l.DetalleReferenciaId.HasValue Then
                            ' Each referenced source line gets its referenced quantity raised by
                            ' the captured quantity, which is what
                            ' ObtenerLineasDisponiblesParaJalar subtracts.
                            MotorDocumentosPos.ProcesarReferenciaLinea(cn, tx, l.DetalleReferenciaId.Value, l.Cantidad)
                        End If
                    Next

                    ' Si el documento origen quedó completamente referenciado (sin nada por surtir),
                    ' cerrarlo automáticamente.
                    If documentoReferenciaId.HasValue Then
                        ' Runs once, after all lines have been referenced, so the source is judged
                        ' with every line of this purchase counted.
                        MotorDocumentosPos.CerrarReferenciaSiYaNoFaltaNada(cn, tx, documentoReferenciaId.Value)
                    End If

                    ' Poliza del documento (motor maestro).
                    MotorDocumentosPos.AplicarEfectoPoliza(cn, tx, tipoDoc, idDocumento,
                        New Dictionary(Of String, Decimal) From {
                            {"TOTAL", totalCompra},
                            {"SUBTOTAL", subtotal},
                            {"COSTO", costoTotalCompra},   ' costo REAL (incluye cargos de encabezado)
                            {"DESCUENTO", descuentoTotal},
                            {"IMPUESTO", detalles.Sum(Function(d) d.ImpuestoImporte)},
                            {"IMPUESTO2", detalles.Sum(Function(d) d.Impuesto2Importe)},
                            {"FLETE", fleteImporte}
                        }, "COMPRAS", usuarioId, "DIARIO")

                    ' Ledger de cobranza: registra el adeudo al proveedor.
                    LedgerCobranzaPos.ReconstruirPorDocumento(cn, tx, idDocumento)

                    ' Ledger de compras por proveedor: registra la compra.
                    ProveedoresPorCompraPos.AlRegistrarCompra(cn, tx, idDocumento)

                    ' Logging and the link evaluation run after commit, outside the transaction. A
                    ' modification returns early, so EvaluarDocumento runs only for new documents.
                    tx.Commit()
                    If ctxMod IsNot Nothing Then
                        ' Modificacion: bitacora con el cambio de total.
                        Bitacora.RegistrarBitacora("MODIFICAR_" & tipoDocumentoCodigo, "documentos", idDocumento,
                            "Folio " & FolioDocumento.Formatear(serie, folio) & " modificado: total " &
                            ctxMod.TotalAnterior.ToString("N2") & " -> " & totalCompra.ToString("N2"))
                        Return idDocumento
                    End If
                    Bitacora.RegistrarBitacora(tipoDocumentoCodigo, "documentos", idDocumento,
                        "Folio " & FolioDocumento.Formatear(serie, folio) & " total " & totalCompra.ToString("N2"))
                    ' Revisar si el documento encadena una accion con otra empresa.
                    EnlacesEmpresaPos.EvaluarDocumento(idDocumento, usuarioId)
                    Return idDocumento

                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ' --------- Cancelacion de una compra (anula-inverso) ---------
    Public Function CancelarCompra(documentoId As Long, usuarioId As Integer, motivo As String) As Long
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    Dim sucursalId As Integer, almacenId As Integer, totalDoc As Decimal, estatus As String, tipoDocumentoId As Integer, tipoDocumentoCodigo As String
                    ' FOR UPDATE OF d locks only the document row, so a second cancellation of the
                    ' same document waits here and then sees CANCELADO.
                    Using cmd As New NpgsqlCommand("SELECT d.sucursal_id, COALESCE(d.almacen_id,0), d.total, d.estatus, d.tipo_documento_id, td.codigo FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id WHERE d.id=@id FOR UPDATE OF d", cn)
                        cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", documentoId)
                        Using rd = cmd.ExecuteReader()
                            If Not rd.Read Then Throw New InvalidOperationException("Documento no encontrado.")
                            sucursalId = rd.GetInt32(0) : almacenId = rd.GetInt32(1) : totalDoc = rd.GetDecimal(2)
                            estatus = rd.GetString(3) : tipoDocumentoId = rd.GetInt32(4) : tipoDocumentoCodigo = rd.GetString(5)
                        End Using
                    End Using
                    If estatus = "CANCELADO" Then Throw New InvalidOperationException("La compra ya estaba cancelada.")
                    ' Cancelar documentos de compra requiere su permiso especifico.
                    If Not Sesion.UsuarioTienePermiso(cn, usuarioId, "cxpCancelarCompra") Then
                        Throw New InvalidOperationException("No tienes permiso para cancelar documentos de compra.")
                    End If

                    ' 1. Verificaciones (anula-inverso)
                    Dim tipoDoc = MotorDocumentosPos.ObtenerTipoDocumento(cn, tipoDocumentoCodigo, tx)
                    ' Cancellation stops here if other live documents still depend on this one.
                    MotorDocumentosPos.ExigirSinDependientesVivos(cn, tx, documentoId)

                    ' 2. Cargar detalle (incluyendo unidad para revertir el factor de conversión)
                    Dim articulosARevertirSalida As New List(Of (ArticuloId As Integer, AlmacenId As Integer, Cantidad As Decimal, UnidadId As Integer?, UnidadCantidad As Decimal?, DetalleReferenciaId As Long?))
                    Using cmd As New NpgsqlCommand("SELECT articulo_id, almacen_id, cantidad, unidad_id, factor_conversion, detalle_referencia_id FROM ven_documentos_detalle WHERE documento_id=@id", cn)
                        cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", documentoId)
                        Using rd = cmd.ExecuteReader()
                            While rd.Read
                                ' A detail row without an almacen falls back to the header's
                                ' almacen (0 when that is null too). The stored unit and factor
                                ' are kept so the reversal uses the conversion that applied at
                                ' purchase time.
                                articulosARevertirSalida.Add((rd.GetInt32(0), If(rd.IsDBNull(1), almacenId, rd.GetInt32(1)), rd.GetDecimal(2),
                                    If(rd.IsDBNull(3), CType(Nothing, Integer?), rd.GetInt32(3)),
                                    If(rd.IsDBNull(4), CType(Nothing, Decimal?), rd.GetDecimal(4)),
                                    If(rd.IsDBNull(5), CType(Nothing, Long?), rd.GetInt64(5))))
                            End While
                        End Using
                    End Using

                    ' 3. Crear documento inverso (negativo)
                    Dim monedaId = CajaPos.ObtenerMonedaPredeterminadaId(cn, tx)
                    ' The inverse document uses the original's type and the next folio for its
                    ' sucursal and almacen.
                    Dim numeracionInv = DocumentosPos.ObtenerSiguienteFolioPorAlmacen(cn, tx, sucursalId, tipoDocumentoId, almacenId)
                    Dim folioInv = numeracionInv.Item2
                    Dim serieInv = numeracionInv.Item1
                    Dim idInverso As Long
                    ' The inverse copies the original header with a negative total, zero saldo,
                    ' LIQUIDADO status and a reference back to the original.
                    ' ObtenerComprasParaConsulta hides it through its total >= 0 condition.
                    Using cmd As New NpgsqlCommand(
                        "INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, almacen_id, folio, serie, proveedor_id, usuario_id, moneda_id, documento_referencia_id, total, saldo, estatus, observaciones)" & vbLf &
                        "SELECT tipo_documento_id, sucursal_id, almacen_id, @folio, @serie, proveedor_id, @usr, moneda_id, id, -total, 0, 'LIQUIDADO', @obs FROM ven_documentos WHERE id=@docOriginal", cn, tx)
                        cmd.Parameters.AddWithValue("@folio", folioInv)
                        cmd.Parameters.AddWithValue("@serie", serieInv)
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.Parameters.AddWithValue("@obs", "Cancelacion de compra. Motivo: " & motivo)
                        cmd.Parameters.AddWithValue("@docOriginal", documentoId)
                        cmd.ExecuteNonQuery()
                        idInverso = CompatibilidadPg.LastInsertedId(cmd)
                    End Using

                    ' Salidas inversas de inventario: sólo si el tipo afecta inventario.
                    If articulosARevertirSalida.Count > 0 AndAlso tipoDoc.AfectaInventario Then
                        MotorDocumentosPos.ValidarEfectoInventario(tipoDoc)
                        For Each a In articulosARevertirSalida
                            ' Convertir cantidad original a unidad base para la salida inversa
                            Dim cantBase = InventarioPos.ConvertirACantidadBaseHistorico(cn, tx, a.ArticuloId, a.Cantidad, a.UnidadId, a.UnidadCantidad)
                            InventarioPos.RegistrarSalida(cn, tx, a.ArticuloId, a.AlmacenId, cantBase, "SALIDA_CANCELACION_COMPRA", idInverso, Nothing, _
                                                    "Cancelacion compra. Motivo: " & motivo, usuarioId, a.UnidadId, a.Cantidad, False, Nothing, False)
                        Next
                    End If

                    ' Devolver lo referenciado al documento origen y reabrirlo si vuelve a faltar.
                    For Each a In articulosARevertirSalida
                        If a.DetalleReferenciaId.HasValue Then
                            MotorDocumentosPos.ReversarReferenciaLinea(cn, tx, a.DetalleReferenciaId.Value, a.Cantidad)
                            MotorDocumentosPos.ReabrirReferenciaSiVolvioAFaltar(cn, tx, a.DetalleReferenciaId.Value)
                        End If
                    Next

                    ' Liberar apartados del documento cancelado (el stock vuelve a ser disponible)
                    MotorDocumentosPos.LiberarApartadosDeDocumento(cn, tx, documentoId)

                    ' 4. Marcar original como CANCELADO
                    Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET estatus='CANCELADO' WHERE id=@id", cn)
                        cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", documentoId)
                        cmd.ExecuteNonQuery()
                    End Using

                    ' Ledger de cobranza: neutraliza el adeudo al proveedor.
                    LedgerCobranzaPos.ReconstruirPorDocumento(cn, tx, documentoId)

                    ' Ledger de compras por proveedor: neutraliza la compra.
                    ProveedoresPorCompraPos.AlCancelarCompra(cn, tx, documentoId)

                    tx.Commit()
                    Bitacora.RegistrarBitacora("CANCELAR_COMPRA", "documentos", documentoId,
                                               "Motivo: " & motivo)
                    ' Returns the id of the inverse document, not the cancelled one.
                    Return idInverso
                Catch
                    tx.Rollback() : Throw
                End Try
            End Using
        End Using
    End Function

    ' Cierra a mano pedidos que el proveedor ya no va a surtir: los deja SALDADO, libera
    ' sus apartados y cierra lo que aun tenian por surtir; no mueve inventario ni cuentas.
    Public Function SaldarPedidos(documentoIds As List(Of Long), usuarioId As Integer, motivo As String) As SaldarPedidosResultadoDTO
        ' Each document gets its own connection and transaction, so one failure does not undo the
        ' others; errors are collected in the result instead of thrown.
        Dim resultado As New SaldarPedidosResultadoDTO
        If documentoIds Is Nothing OrElse documentoIds.Count = 0 Then Return resultado

        For Each docId In documentoIds
            Try
                Using cn = Conexion.ObtenerConexion()
                    cn.Open()
                    ' Permission is checked per document, so a user without it gets one error
                    ' entry for every id passed.
                    If Not Sesion.UsuarioTienePermiso(cn, usuarioId, "cxpSaldarPedido") Then
                        Throw New InvalidOperationException("No tienes permiso para saldar pedidos.")
                    End If
                    Using tx = cn.BeginTransaction()
                        Try
                            ' Validaciones.
                            Dim estatus As String = Nothing, folio As Long, afectaInv As Boolean, afectaCx As Boolean, genero As String
                            Using cmd As New NpgsqlCommand(
                                "SELECT d.estatus, d.folio, td.afecta_inventario, td.afecta_cxc_cxp, td.genero" & vbLf &
                                "FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id WHERE d.id=@id", cn)
                                cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", docId)
                                Using rd = cmd.ExecuteReader()
                                    If Not rd.Read Then Throw New InvalidOperationException("Documento no encontrado.")
                                    estatus = rd.GetString(0) : folio = rd.GetInt64(1)
                                    afectaInv = Convert.ToBoolean(rd(2)) : afectaCx = Convert.ToBoolean(rd(3))
                                    genero = rd.GetString(4)
                                End Using
                            End Using
                            If estatus = "CANCELADO" Then Throw New InvalidOperationException("esta cancelado; un documento cancelado no se salda.")
                            If estatus = EstatusSaldado Then Throw New InvalidOperationException("ya estaba saldado.")
                            ' Only planning documents, whose type moves neither inventory nor
                            ' balances, can be closed this way; purchases and invoices are
                            ' rejected.
                            If afectaInv OrElse afectaCx Then
                                Throw New InvalidOperationException("solo se saldan documentos de planeacion (sin inventario ni saldo): cotizaciones y pedidos.")
                            End If

                            ' Lo que ya se habia surtido se queda en el documento; el pendiente
                            ' que se cierra es lo que aun le faltaba descargar.
                            Dim pendienteSoltado As Decimal
                            ' Value of what was still pending at its unit price. Example: a line
                            ' of 10 with 4 already referenced at price 25 adds 6 × 25 = 150.
                            Using cmdP As New NpgsqlCommand("SELECT COALESCE(SUM((cantidad - cantidad_referenciada) * precio_unitario),0) FROM ven_documentos_detalle WHERE documento_id=@id AND cantidad > cantidad_referenciada", cn)
                                cmdP.Transaction = tx : cmdP.Parameters.AddWithValue("@id", docId)
                                pendienteSoltado = Convert.ToDecimal(cmdP.ExecuteScalar())
                            End Using

                            ' Cerrar a mano: saldar y soltar los apartados.
                            MotorDocumentosPos.LiberarApartadosDeDocumento(cn, tx, docId)
                            ' The note is appended to the existing observations. TRIM drops the
                            ' leading space when there were none, so an empty field becomes "|
                            ' Saldado ..." with the local time and the trimmed reason.
                            Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET estatus=@est, observaciones=TRIM(CONCAT(COALESCE(observaciones,''), @nota)) WHERE id=@id", cn)
                                cmd.Transaction = tx
                                cmd.Parameters.AddWithValue("@est", EstatusSaldado)
                                cmd.Parameters.AddWithValue("@nota", " | Saldado " & DateTime.Now.ToString("yyyy-MM-dd HH:mm") & If(String.IsNullOrWhiteSpace(motivo), "", ". Motivo: " & motivo.Trim()))
                                cmd.Parameters.AddWithValue("@id", docId)
                                cmd.ExecuteNonQuery()
                            End Using

                            tx.Commit()
                            Bitacora.RegistrarBitacora("SALDAR_PEDIDO", "documentos", docId,
                                "Folio " & folio.ToString &
                                ", pendiente cerrado " & pendienteSoltado.ToString("N2") & If(String.IsNullOrWhiteSpace(motivo), "", ". Motivo: " & motivo.Trim()))
                            ' Counters are updated only after a successful commit, so failed
                            ' documents add nothing to the totals.
                            resultado.Saldados += 1 : resultado.ImportePendienteCerrado += pendienteSoltado
                        Catch
                            tx.Rollback() : Throw
                        End Try
                    End Using
                End Using
            Catch ex As Exception
                ' The message carries the internal id, since the folio may not have been read when
                ' the failure happened.
                resultado.Errores.Add("Folio interno " & docId.ToString & ": " & ex.Message)
            End Try
        Next

        Return resultado
    End Function

    ' --------- Consulta de compras registradas ---------
    ' Universo: documentos cuyo tipo tiene genero = 'COMPRA'. Trae proveedor y usuario
    ' que la capturó.
    Public Function ObtenerComprasParaConsulta(proveedorId As Integer?,
                                               estatus As String,
                                               desde As Date,
                                               hasta As Date,
                                               Optional folio As Long? = Nothing,
                                               Optional tipoCodigo As String = Nothing,
                                               Optional filtro As String = Nothing) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim sql As String =
                "SELECT d.id, td.codigo tipo_codigo, td.nombre tipo, d.folio, d.serie, " & FolioDocumento.FragmentoSql("d") & " folio_texto, d.fecha, d.fecha_vencimiento," & vbLf &
                "       p.nombre proveedor, COALESCE(uc.nombre,'') usuario, d.total, d.saldo, d.estatus, d.observaciones" & vbLf &
                "FROM ven_documentos d" & vbLf &
                "INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id" & vbLf &
                "INNER JOIN cat_proveedores p ON p.id = d.proveedor_id" & vbLf &
                "LEFT JOIN sis_usuarios uc ON uc.id = d.usuario_id" & vbLf &
                "WHERE td.genero = 'COMPRA' AND d.total >= 0"   ' total >= 0 excluye documentos negativos (contratransacciones)
            ' A folio search ignores the date range completely.
            If folio.HasValue Then
                sql &= " AND d.folio = @folio"
            Else
                ' The end date is made inclusive by comparing against the next day at midnight.
                ' Example: hasta 31 includes everything before day 32 at 00:00.
                sql &= " AND d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')"
            End If
            ' The cast to citext makes the type code comparison case-insensitive.
            If Not String.IsNullOrEmpty(tipoCodigo) Then sql &= " AND td.codigo = @tipo::citext"
            If proveedorId.HasValue Then sql &= " AND d.proveedor_id = @prov"
            If Not String.IsNullOrEmpty(estatus) Then sql &= " AND d.estatus = @est"
            If Not String.IsNullOrWhiteSpace(filtro) Then
                ' The free-text filter matches folio, formatted folio, supplier name or type name,
                ' ignoring case and, except on the formatted folio, accents.
                sql &= " AND (sin_acentos(d.folio::text) ILIKE sin_acentos(@f) OR (" & FolioDocumento.FragmentoSql("d") & ") ILIKE @f OR sin_acentos(p.nombre::text) ILIKE sin_acentos(@f) OR sin_acentos(td.nombre::text) ILIKE sin_acentos(@f))"
            End If
            sql &= " ORDER BY d.fecha DESC, d.folio DESC"

            Using da As New NpgsqlDataAdapter(sql, cn)
                If folio.HasValue Then
                    da.SelectCommand.Parameters.AddWithValue("@folio", folio.Value)
                Else
                    da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                    da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                End If
                If Not String.IsNullOrEmpty(tipoCodigo) Then da.SelectCommand.Parameters.AddWithValue("@tipo", tipoCodigo)
                If proveedorId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@prov", proveedorId.Value)
                If Not String.IsNullOrEmpty(estatus) Then da.SelectCommand.Parameters.AddWithValue("@est", estatus)
                ' The filter text is trimmed and wrapped in % so it matches anywhere inside the
                ' field.
                If Not String.IsNullOrWhiteSpace(filtro) Then da.SelectCommand.Parameters.AddWithValue("@f", "%" & filtro.Trim() & "%")
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ' --------- Tipos de documento de entrada (compra) ---------
    Public Function ObtenerTiposCompraParaCombo() As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Filtra por modulos contratados: si el modulo no esta en la licencia, no aparece.
            Dim mods = LicenciaPos.ModulosDisponibles(cn).ToArray
            ' Active purchase types are ordered by orden_proceso, with types that have none placed
            ' as if it were 99, then by name.
            Using da As New NpgsqlDataAdapter(
                "SELECT codigo, nombre FROM ven_tipos_documento WHERE genero='COMPRA' AND activo=true AND (modulo_codigo IS NULL OR modulo_codigo = ANY(@mods)) ORDER BY COALESCE(orden_proceso, 99), nombre", cn)
                da.SelectCommand.Parameters.AddWithValue("@mods", mods)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

End Module
