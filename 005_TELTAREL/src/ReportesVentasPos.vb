' Builds the point-of-sale sales reports as DataTables read from PostgreSQL. They cover a flat
' list of sales documents, the document types for its filter combo, totals per customer, sold
' lines per article, receivable aging at a cut-off date, and lines still to invoice or deliver.
' Each public function opens its own connection and grows one SQL string by appending conditions
' for the optional arguments it receives. It then adds the matching Npgsql parameters under the
' same tests and fills a new table. SQL text from FolioDocumento, PresentacionesPos, ImpuestosPos
' and Sesion is spliced in as-is.
Imports Npgsql
Imports System.Globalization

Public Module ReportesVentasPos

    ' Familia de ventas usada en los reportes de ventas: por PROCESO o por GENERO.
    Public Const FiltroFamiliaVentas As String = "(td.proceso_negocio IN ('VENTA_CICLO','VENTA_MOSTRADOR','DEVOLUCION_VENTA') OR td.genero IN ('VENTA','FACTURA_GLOBAL'))"

    ' Cantidad a la unidad BASE del articulo: dd.cantidad * factor.
    Private Const CantBaseRenglon As String =
        "dd.cantidad * COALESCE(NULLIF(dd.factor_conversion, 0), 1)"

    ' Lista plana (agenda) de ventas/mostrador para la consulta de ventas.
    Public Function ObtenerVentasParaConsulta(clienteId As Integer?, estatus As String,
            desde As Date, hasta As Date, Optional folio As Long? = Nothing,
            Optional tipoCodigo As String = Nothing,
            Optional filtro As String = Nothing,
            Optional procesoNegocio As String = Nothing,
            Optional cajaId As Integer? = Nothing,
            Optional formaPago As String = Nothing,
            Optional surtidorId As Integer? = Nothing,
            Optional sucursalId As Integer? = Nothing) As DataTable
        Dim dt As New DataTable()
        ' Filtro por forma de pago (combo): CREDITO = el documento queda por cobrar.
        Dim fpago = (If(formaPago, "")).Trim().ToUpperInvariant()
        ' The combo value is trimmed and upper-cased first. CREDITO in any case selects only
        ' underpaid documents. A positive integer such as " 3 " selects documents with a payment
        ' of method id 3. Empty, 0 or other text adds no payment filter at all, and CREDITO never
        ' also sets usarPago.
        Dim soloCredito = (fpago = "CREDITO")
        Dim fpagoId As Integer = 0
        Dim usarPago = (Not soloCredito AndAlso Integer.TryParse(fpago, fpagoId) AndAlso fpagoId > 0)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' The forma_pago column joins the distinct payment method names with 'Credito'.
            ' 'Credito' is added when payments plus 0.005 stay below the total. With a total of
            ' 100, payments of 99.99 give 99.995 < 100, which is Credito. Payments of 99.996 give
            ' 100.001, which counts as paid. CONCAT_WS skips NULLs, so a document with no payments
            ' shows just 'Credito'.
            Dim sql =
                "SELECT d.id, td.codigo tipo_codigo, td.nombre tipo, d.folio, d.serie, " & FolioDocumento.FragmentoSql("d") & " folio_texto, d.fecha, d.fecha_vencimiento,
       COALESCE(c.nombre,'Publico en general') cliente,
       CONCAT_WS(', ',
         (SELECT string_agg(DISTINCT fp.nombre, ', ') FROM ven_documentos_pagos p JOIN cat_formas_pago fp ON fp.id = p.forma_pago_id
           WHERE p.documento_id = d.id),
         CASE WHEN COALESCE((SELECT SUM(p.importe) FROM ven_documentos_pagos p WHERE p.documento_id = d.id), 0) + 0.005 < d.total
              THEN 'Credito' END) forma_pago,
       COALESCE(su.nombre,'') surtidor,
       COALESCE(cj.codigo::text,'') caja, COALESCE(uv.nombre,'') usuario, d.total, d.saldo, d.estatus, d.observaciones,
       COALESCE(d.cfdi_uuid,'') uuid
FROM ven_documentos d
INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
INNER JOIN sis_sucursales s ON s.id = d.sucursal_id
LEFT JOIN cat_clientes c ON c.id = d.cliente_id
LEFT JOIN sis_usuarios uv ON uv.id = d.usuario_id
LEFT JOIN ven_caja_sesiones cs ON cs.id = d.caja_sesion_id
LEFT JOIN cat_cajas cj ON cj.id = cs.caja_id
LEFT JOIN cat_surtidores su ON su.id = d.surtidor_id
WHERE " & ReportesVentasPos.FiltroFamiliaVentas & " AND d.total >= 0"
            ' A folio takes precedence over the period: when it is given, desde and hasta are
            ' ignored and get no parameters. The period runs from desde at midnight up to, but not
            ' including, midnight after hasta, so every time on the last day is included.
            If folio.HasValue Then
                sql &= " AND d.folio = @folio"
            Else
                sql &= " AND d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')"
            End If
            ' The cast to citext makes the type code comparison case-insensitive.
            If Not String.IsNullOrEmpty(tipoCodigo) Then sql &= " AND td.codigo = @tipo::citext"
            ' The matching parameter is trimmed and upper-cased, so the caller may pass the
            ' process name in any case.
            If Not String.IsNullOrEmpty(procesoNegocio) Then sql &= " AND td.proceso_negocio = @proc"
            If cajaId.HasValue Then sql &= " AND cs.caja_id = @caja"
            ' The branch restriction applies only when Sesion.PuedeVerSucursal allows that branch;
            ' otherwise the argument is ignored and no branch condition is added. The Integer is
            ' written with the invariant culture, so it goes in as plain digits.
            If sucursalId.HasValue AndAlso Sesion.PuedeVerSucursal(sucursalId.Value) Then _
                sql &= " AND d.sucursal_id = " & sucursalId.Value.ToString(CultureInfo.InvariantCulture)
            ' This uses the same 0.005 tolerance as the forma_pago column, so every row returned
            ' by the CREDITO filter is also labelled 'Credito'.
            If soloCredito Then _
                sql &= " AND COALESCE((SELECT SUM(p.importe) FROM ven_documentos_pagos p WHERE p.documento_id = d.id), 0) + 0.005 < d.total"
            If usarPago Then _
                sql &= " AND EXISTS (SELECT 1 FROM ven_documentos_pagos p WHERE p.documento_id = d.id AND p.forma_pago_id = @fpago)"
            If surtidorId.HasValue Then sql &= " AND d.surtidor_id = @surt"
            If clienteId.HasValue Then sql &= " AND d.cliente_id = @cli"
            If Not String.IsNullOrEmpty(estatus) Then sql &= " AND d.estatus = @est"
            ' One search term is matched against the folio, the formatted folio, customer name,
            ' type name and CFDI UUID. Accents are stripped on both sides, so "Jose" finds "José".
            ' For documents without a customer, c.nombre is NULL; that branch yields NULL, and the
            ' OR still succeeds on the other fields.
            If Not String.IsNullOrWhiteSpace(filtro) Then
                sql &= " AND (sin_acentos(d.folio::text) ILIKE sin_acentos(@f) OR (" & FolioDocumento.FragmentoSql("d") & ") ILIKE @f OR sin_acentos(c.nombre::text) ILIKE sin_acentos(@f) OR sin_acentos(td.nombre::text) ILIKE sin_acentos(@f) OR sin_acentos(d.cfdi_uuid::text) ILIKE sin_acentos(@f))"
            End If
            ' The company fragment is appended straight after the last condition and before ORDER
            ' BY, with no connector of its own here. It must therefore supply its own leading
            ' operator or be empty.
            sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False) & " ORDER BY d.fecha DESC, d.folio DESC"
            Using da As New NpgsqlDataAdapter(sql, cn)
                ' Each parameter is added under the same test that added its placeholder, so every
                ' @name in the text gets exactly one value. Changing one side without the other
                ' leaves a placeholder without a value or a value without a placeholder.
                If folio.HasValue Then
                    da.SelectCommand.Parameters.AddWithValue("@folio", folio.Value)
                Else
                    da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                    da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                End If
                If Not String.IsNullOrEmpty(tipoCodigo) Then da.SelectCommand.Parameters.AddWithValue("@tipo", tipoCodigo)
                If Not String.IsNullOrEmpty(procesoNegocio) Then _
                    da.SelectCommand.Parameters.AddWithValue("@proc", procesoNegocio.Trim().ToUpperInvariant())
                If cajaId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@caja", cajaId.Value)
                If usarPago Then da.SelectCommand.Parameters.AddWithValue("@fpago", fpagoId)
                If surtidorId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@surt", surtidorId.Value)
                If clienteId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@cli", clienteId.Value)
                If Not String.IsNullOrEmpty(estatus) Then da.SelectCommand.Parameters.AddWithValue("@est", estatus)
                ' Wrapping the trimmed term in % turns ILIKE into a substring match, so "123" also
                ' finds folio 4123.
                If Not String.IsNullOrWhiteSpace(filtro) Then da.SelectCommand.Parameters.AddWithValue("@f", "%" & filtro.Trim() & "%")
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ' Tipos de venta y mostrador para el combo del consulta de ventas.
    Public Function ObtenerTiposVentaParaCombo() As DataTable
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Only active types of the same sales family are listed. Types without orden_proceso
            ' sort as 99, after the numbered ones, and are then ordered by name.
            Using da As New NpgsqlDataAdapter("SELECT td.codigo, td.nombre, td.afecta_apartados FROM ven_tipos_documento td WHERE (td.proceso_negocio IN ('VENTA_CICLO','VENTA_MOSTRADOR','DEVOLUCION_VENTA') OR td.genero IN ('VENTA','FACTURA_GLOBAL')) AND td.activo=true ORDER BY COALESCE(td.orden_proceso, 99), td.nombre", cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Total de ventas por cliente.</summary>
    Public Function ObtenerVentasPorCliente(desde As Date, hasta As Date, clienteId As Integer?) As DataTable
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Only types that affect receivables, or the type coded 'VS0202', are counted.
            ' COBRANZA and DEVOLUCION genres, cancelled documents and negative totals are
            ' excluded. Grouping by c.id puts all documents without a customer into one 'Publico
            ' en general' row. Two customers that share a name stay as separate rows.
            Dim sql =
                "SELECT COALESCE(c.nombre,'Publico en general') cliente, COUNT(*) documentos,
       SUM(d.subtotal) subtotal, SUM(d.descuento_total) descuento, SUM(d.impuesto_total) impuesto,
       SUM(d.total) total, SUM(d.saldo) saldo
FROM ven_documentos d
INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
INNER JOIN sis_sucursales s ON s.id = d.sucursal_id
LEFT JOIN cat_clientes c ON c.id = d.cliente_id
WHERE (td.afecta_cxc_cxp = true OR td.codigo = 'VS0202')
  AND td.genero NOT IN ('COBRANZA','DEVOLUCION')
  AND d.estatus <> 'CANCELADO' AND d.total >= 0
  AND d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')"
            ' The customer filter is optional; without it every customer in the period appears,
            ' sorted by total from highest to lowest.
            If clienteId.HasValue Then sql &= " AND d.cliente_id = @cli"
            sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False) & " GROUP BY c.id, c.nombre ORDER BY total DESC"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                If clienteId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@cli", clienteId.Value)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ' Costo neto del renglon: el costo unitario neto se evalua sobre una
    ' expresion y se multiplica por la cantidad.
    Private ReadOnly Property CostoNetoRenglon() As String
        Get
            ' The net unit cost is built by ImpuestosPos from the article alias a and the line's
            ' unit cost, then multiplied by the sold quantity. The expression only works inside a
            ' query that joins cat_articulos as a, which ObtenerVentasPorArticulo does.
            Return "(" & ImpuestosPos.SqlNetoDesdeBase("a", "dd.costo_unitario") & " * dd.cantidad)"
        End Get
    End Property

    ''' <summary>Ventas por articulo: detalle de renglones de venta del periodo.</summary>
    Public Function ObtenerVentasPorArticulo(desde As Date, hasta As Date, filtroArticulo As String) As DataTable
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' cantidad_base uses the line factor, treating a factor of 0 or NULL as 1: 3 boxes
            ' with factor 12 give 36 base units, and 3 with factor 0 give 3. Profit is
            ' importe_neto minus unit cost times quantity. The real and secondary unit prices and
            ' costs divide by quantities from PresentacionesPos wrapped in NULLIF, so a zero
            ' quantity yields NULL instead of a division error. When no product row matches,
            ' producto_id falls back to the negated article id.
            Dim sql =
                "SELECT dd.codigo_articulo codigo, dd.descripcion_articulo descripcion, d.fecha,
       td.nombre tipo, " & FolioDocumento.FragmentoSql("d") & " folio, COALESCE(c.nombre,'Publico en general') cliente,
       dd.cantidad, COALESCE(u.codigo, ub.codigo, '') unidad, dd.precio_unitario, dd.costo_unitario, dd.total_linea,
       ROUND(dd.importe_neto - (dd.costo_unitario * dd.cantidad), 2) utilidad,
       ROUND(dd.cantidad * COALESCE(NULLIF(dd.factor_conversion, 0), 1), 6) cantidad_base, COALESCE(ub.codigo,'') unidad_base,
       dd.importe_neto importe_base, ROUND(dd.costo_unitario * dd.cantidad, 2) costo_total,
       s.nombre sucursal, COALESCE(cj.codigo::text,'') caja, COALESCE(uv.nombre,'') usuario,
       COALESCE(l.descripcion,'') linea, COALESCE(g.descripcion,'') grupo,
       " & PresentacionesPos.SqlCantidadReal(CantBaseRenglon) & " cantidad_real, " & PresentacionesPos.SqlUnidadReal & " unidad_real,
       " & PresentacionesPos.SqlCantidadSecundaria(CantBaseRenglon) & " cantidad_secundaria, " & PresentacionesPos.SqlUnidadSecundaria & " unidad_secundaria,
       ROUND(dd.total_linea / NULLIF(" & PresentacionesPos.SqlCantidadReal(CantBaseRenglon) & ", 0), 4) precio_real,
       ROUND(" & ReportesVentasPos.CostoNetoRenglon & ", 2) costo_neto,
       ROUND(" & ReportesVentasPos.CostoNetoRenglon & " / NULLIF(" & PresentacionesPos.SqlCantidadReal(CantBaseRenglon) & ", 0), 4) costo_real,
       ROUND(dd.total_linea / NULLIF(" & PresentacionesPos.SqlCantidadSecundaria(CantBaseRenglon) & ", 0), 4) precio_secundaria,
       ROUND(" & ReportesVentasPos.CostoNetoRenglon & " / NULLIF(" & PresentacionesPos.SqlCantidadSecundaria(CantBaseRenglon) & ", 0), 4) costo_secundaria,
       COALESCE(pu_pb.id, -a.id) producto_id, COALESCE(pu_pb.descripcion, dd.descripcion_articulo) producto
FROM ven_documentos_detalle dd
INNER JOIN ven_documentos d ON d.id = dd.documento_id
INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
INNER JOIN cat_articulos a ON a.id = dd.articulo_id
INNER JOIN sis_sucursales s ON s.id = d.sucursal_id
LEFT JOIN cat_clientes c ON c.id = d.cliente_id
LEFT JOIN cat_unidades_medida u ON u.id = dd.unidad_id
LEFT JOIN cat_unidades_medida ub ON ub.id = a.unidad_base_id" & PresentacionesPos.SqlJoinsUnidades("a") & "
LEFT JOIN cat_lineas_articulo l ON l.id = a.linea_id
LEFT JOIN cat_grupos_articulo g ON g.id = a.grupo_id
LEFT JOIN sis_usuarios uv ON uv.id = d.usuario_id
LEFT JOIN ven_caja_sesiones cs ON cs.id = d.caja_sesion_id
LEFT JOIN cat_cajas cj ON cj.id = cs.caja_id
WHERE(td.proceso_negocio IN ('VENTA_CICLO','VENTA_MOSTRADOR','DEVOLUCION_VENTA') OR td.genero IN ('VENTA','FACTURA_GLOBAL')) AND td.afecta_inventario = true AND td.genero <> 'DEVOLUCION'
  AND d.estatus <> 'CANCELADO' AND d.total >= 0
  AND d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')"
            ' The article filter searches code and description as an accent-insensitive substring;
            ' an empty or blank filter adds nothing.
            If Not String.IsNullOrWhiteSpace(filtroArticulo) Then
                sql &= " AND (sin_acentos(dd.codigo_articulo::text) ILIKE sin_acentos(@filtro) OR sin_acentos(dd.descripcion_articulo::text) ILIKE sin_acentos(@filtro))"
            End If
            ' Rows come newest first, with each document's lines kept together in their original
            ' line order.
            sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False) & " ORDER BY d.fecha DESC, d.folio DESC, dd.renglon"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                If Not String.IsNullOrWhiteSpace(filtroArticulo) Then da.SelectCommand.Parameters.AddWithValue("@filtro", "%" & filtroArticulo.Trim() & "%")
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>CxC abierto por cliente cortado a la fecha, con antiguedad por buckets.</summary>
    Public Function ObtenerAntiguedadSaldosCliente(corte As Date, clienteId As Integer?) As DataTable
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Each document's balance at the cut-off is rebuilt by adding back applications dated
            ' after it. A current saldo of 0 with 500 applied the day after the cut-off gives 500
            ' at the cut-off. dias is the cut-off minus the due date, or minus the document date
            ' when there is no due date. For example, 10 days past due lands in d1_30, and a
            ' negative or zero value lands in por_vencer. Only documents with a positive rebuilt
            ' balance are kept.
            Dim sql =
                "SELECT c.nombre cliente, td.nombre tipo, " & FolioDocumento.FragmentoSql("d") & " folio, d.fecha, d.fecha_vencimiento,
       d.total, sc.saldo,
       ((@corte)::date - (COALESCE(d.fecha_vencimiento, d.fecha)::date)) dias,
       CASE WHEN ((@corte)::date - (COALESCE(d.fecha_vencimiento, d.fecha)::date)) <= 0 THEN sc.saldo ELSE 0 END por_vencer,
       CASE WHEN ((@corte)::date - (COALESCE(d.fecha_vencimiento, d.fecha)::date)) BETWEEN 1 AND 30 THEN sc.saldo ELSE 0 END d1_30,
       CASE WHEN ((@corte)::date - (COALESCE(d.fecha_vencimiento, d.fecha)::date)) BETWEEN 31 AND 60 THEN sc.saldo ELSE 0 END d31_60,
       CASE WHEN ((@corte)::date - (COALESCE(d.fecha_vencimiento, d.fecha)::date)) > 60 THEN sc.saldo ELSE 0 END d60_mas
FROM ven_documentos d
INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
INNER JOIN cat_clientes c ON c.id = d.cliente_id
INNER JOIN sis_sucursales s ON s.id = d.sucursal_id
CROSS JOIN LATERAL (SELECT d.saldo + COALESCE(SUM(ap.importe_aplicado), 0) saldo FROM cxc_documentos_aplicaciones ap
                    WHERE ap.documento_cargo_id = d.id AND ap.fecha >= (@corte + INTERVAL '1 DAY')) sc
WHERE d.cliente_id IS NOT NULL AND td.afecta_cxc_cxp = true
  AND d.estatus <> 'CANCELADO' AND sc.saldo > 0
  AND d.fecha < (@corte + INTERVAL '1 DAY')"
            ' Without a customer id, every customer with an open balance appears, grouped by name
            ' with the oldest documents first.
            If clienteId.HasValue Then sql &= " AND d.cliente_id = @cli"
            sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False) & " ORDER BY c.nombre, dias DESC"
            Using da As New NpgsqlDataAdapter(sql, cn)
                ' Only the date part of the cut-off is used, so documents dated at any time on
                ' that day are included.
                da.SelectCommand.Parameters.AddWithValue("@corte", corte.Date)
                If clienteId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@cli", clienteId.Value)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Documentos de venta pendientes. modo = "FACTURAR" (entregado, no facturado)
    ''' o "ENTREGAR" (surtido/facturado, no entregado). Antiguedad = dias desde el
    ''' documento.
    ''' </summary>
    Public Function ObtenerPendientesVenta(modo As String, clienteId As Integer?) As DataTable
        ' Only FACTURAR, in any case, selects the invoicing list; any other value, including
        ' Nothing, selects the delivery list.
        Dim facturar = String.Equals(modo, "FACTURAR", StringComparison.OrdinalIgnoreCase)
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' FACTURAR picks VENTA_CICLO types that move inventory and sit at process step 3.
            ' ENTREGAR picks VENTA_CICLO types that neither move inventory nor affect receivables.
            Dim cond = If(facturar,
                "td.proceso_negocio = 'VENTA_CICLO' AND td.afecta_inventario = true AND td.orden_proceso = 3",
                "td.proceso_negocio = 'VENTA_CICLO' AND td.afecta_inventario = false AND td.afecta_cxc_cxp = false")
            ' A line is pending while its quantity exceeds what later documents have referenced.
            ' With 10 requested and 4 referenced, 6 are pending, worth 6 times the unit price
            ' rounded to cents. dias counts from today, not from a cut-off. Cancelled documents
            ' and those in the status passed as @saldado are left out.
            Dim sql =
                "SELECT COALESCE(c.nombre,'Publico en general') cliente, td.nombre tipo, " & FolioDocumento.FragmentoSql("d") & " folio, d.fecha,
       ((CURRENT_DATE)::date - (DATE(d.fecha)::date)) dias,
       dd.codigo_articulo codigo, dd.descripcion_articulo descripcion, COALESCE(u.codigo,'') unidad,
       dd.cantidad solicitado, dd.cantidad_referenciada atendido,
       (dd.cantidad - dd.cantidad_referenciada) pendiente, dd.precio_unitario,
       ROUND((dd.cantidad - dd.cantidad_referenciada) * dd.precio_unitario, 2) importe_pendiente
FROM ven_documentos_detalle dd
INNER JOIN ven_documentos d ON d.id = dd.documento_id
INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
INNER JOIN sis_sucursales s ON s.id = d.sucursal_id
LEFT JOIN cat_clientes c ON c.id = d.cliente_id
LEFT JOIN cat_unidades_medida u ON u.id = dd.unidad_id
WHERE d.estatus NOT IN ('CANCELADO', @saldado) AND d.total >= 0
  AND dd.cantidad > dd.cantidad_referenciada
  AND " & cond

            If clienteId.HasValue Then sql &= " AND d.cliente_id = @cli"
            sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False) & " ORDER BY dias DESC, c.nombre, d.folio, dd.renglon"
            Using da As New NpgsqlDataAdapter(sql, cn)
                ' @saldado receives the literal 'SALDADO', which the query excludes alongside
                ' 'CANCELADO'.
                da.SelectCommand.Parameters.AddWithValue("@saldado", "SALDADO")
                If clienteId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@cli", clienteId.Value)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

End Module
