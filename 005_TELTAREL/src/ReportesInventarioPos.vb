' Builds read-only stock reports as DataTables: stock valued at average cost by branch or by
' warehouse, items at or below their reorder limit, and articles with an alternate unit. Each
' function opens its own connection and concatenates SQL with optional filters plus the fragments
' from Sesion.FragmentoFiltroAlmacenes and Sesion.FragmentoFiltroEmpresa, then fills the table
' through an NpgsqlDataAdapter. The shortage report reads its configuration from PuntoReordenPos
' on the same open connection and mixes local and imported sales to estimate daily demand. It then
' adds an observacion column computed in code for each row.
Imports Npgsql

''' <summary>Reportes de solo lectura del Punto de venta: existencia y costo por sede, faltantes por punto de reorden, articulos multi-unidad.</summary>
Public Module ReportesInventarioPos

    ''' <summary>Existencia valorada al costo promedio, agrupada por sede.</summary>
    Public Function ObtenerExistenciaCostoPorSucursal(Optional sucursalId As Integer? = Nothing) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' existencia <> 0 also keeps negative stock, whose valor_total then comes out
            ' negative; warehouses without a branch show '(sin sucursal)' through the LEFT JOIN.
            ' The @suc parameter is added only when the same HasValue test has appended its
            ' condition.
            Dim sql = "SELECT COALESCE(s.nombre,'(sin sucursal)') sucursal, al.nombre almacen, a.codigo, a.descripcion,
       e.existencia, a.costo_promedio, (e.existencia * a.costo_promedio) valor_total
FROM cat_existencias_articulo e
INNER JOIN cat_articulos a ON a.id = e.articulo_id
INNER JOIN cat_almacenes al ON al.id = e.almacen_id
LEFT JOIN sis_sucursales s ON s.id = al.sucursal_id
WHERE e.existencia <> 0" &
                    If(sucursalId.HasValue, " AND al.sucursal_id=@suc", "") &
                    Sesion.FragmentoFiltroAlmacenes("al.id") &
                    Sesion.FragmentoFiltroEmpresa("a.empresa_id", False) & "
ORDER BY sucursal, al.nombre, a.descripcion"

            Using da As New NpgsqlDataAdapter(sql, cn)
                If sucursalId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@suc", sucursalId.Value)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Existencia valorada al costo promedio, agrupada por almacen.</summary>
    Public Function ObtenerExistenciaCostoPorAlmacen(Optional almacenId As Integer? = Nothing) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Uses the same valuation as the branch report but has no branch join, so each row is
            ' labelled only by its warehouse name.
            Dim sql = "SELECT al.nombre almacen, a.codigo, a.descripcion,
       e.existencia, a.costo_promedio, (e.existencia * a.costo_promedio) valor_total
FROM cat_existencias_articulo e
INNER JOIN cat_articulos a ON a.id = e.articulo_id
INNER JOIN cat_almacenes al ON al.id = e.almacen_id
WHERE e.existencia <> 0" &
                    If(almacenId.HasValue, " AND e.almacen_id=@alm", "") &
                    Sesion.FragmentoFiltroAlmacenes("e.almacen_id") &
                    Sesion.FragmentoFiltroEmpresa("a.empresa_id", False) & "
ORDER BY al.nombre, a.descripcion"

            Using da As New NpgsqlDataAdapter(sql, cn)
                If almacenId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@alm", almacenId.Value)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Articulos cuya existencia cayo a su punto de reorden (o menos) y conviene comprarlos, por sede.</summary>
    Public Function ObtenerFaltantesPorSucursal(Optional sucursalId As Integer? = Nothing) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The configuration is read after cn.Open() on the same connection; its DiasHistoria
            ' becomes @hist, the number of days of sales history used for demand.
            Dim cfg = PuntoReordenPos.ObtenerConfiguracion(cn)
            ' venta_base takes SALIDA movements from the last @hist days of non-cancelled
            ' documents whose type affects inventory and either cash or receivables/payables;
            ' venta_dias is the number of days since each warehouse's first such sale, at least 1.
            ' Imported sales fill only the part of the window that local history lacks: with @hist
            ' 90, 30 local days and 600 imported units over 120 days, LEAST(60,120)=60 days are
            ' taken, adding 600*60/120=300 units over 90 days. The FULL JOIN keeps articles found
            ' in only one source.
            Dim sql = "WITH venta_base AS (
    SELECT m.almacen_id, m.articulo_id, m.cantidad, m.fecha
      FROM inv_movimientos_inventario m
      JOIN ven_documentos d ON d.id = m.documento_id
      JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id
     WHERE m.naturaleza = 'SALIDA' AND m.fecha >= CURRENT_DATE - @hist
       AND t.afecta_inventario AND (t.afecta_caja OR t.afecta_cxc_cxp) AND d.estatus <> 'CANCELADO'),
 venta_dias AS (
    SELECT almacen_id, GREATEST(CURRENT_DATE - MIN(fecha)::date, 1) dias FROM venta_base GROUP BY almacen_id),
 venta_local AS (
    SELECT almacen_id, articulo_id, SUM(cantidad) cantidad FROM venta_base GROUP BY almacen_id, articulo_id),
 venta_imp AS (
    SELECT almacen_id, articulo_id, cantidad, dias FROM inv_venta_importada WHERE dias > 0 AND cantidad > 0),
 venta_mezcla AS (
    SELECT COALESCE(l.almacen_id, i.almacen_id) almacen_id, COALESCE(l.articulo_id, i.articulo_id) articulo_id,
           COALESCE(l.cantidad, 0) cant_local, i.cantidad cant_imp, i.dias dias_imp
      FROM venta_local l FULL JOIN venta_imp i ON i.almacen_id = l.almacen_id AND i.articulo_id = l.articulo_id),
 venta AS (
    SELECT m.almacen_id, m.articulo_id,
           m.cant_local + CASE WHEN m.dias_imp > 0
                               THEN m.cant_imp * LEAST(GREATEST(@hist - COALESCE(vd.dias, 0), 0), m.dias_imp)::numeric / m.dias_imp
                               ELSE 0 END cantidad,
           GREATEST(COALESCE(vd.dias, 0) + CASE WHEN m.dias_imp > 0
                                                THEN LEAST(GREATEST(@hist - COALESCE(vd.dias, 0), 0), m.dias_imp)
                                                ELSE 0 END, 1) dias
      FROM venta_mezcla m LEFT JOIN venta_dias vd ON vd.almacen_id = m.almacen_id), " & PuntoReordenPos.CteAgotado("") & "
SELECT COALESCE(s.nombre,'(sin sucursal)') sucursal, al.nombre almacen, a.codigo, a.descripcion,
       COALESCE(p.nombre,'(sin proveedor)') proveedor,
       e.existencia, e.minimo, e.punto_reorden, e.maximo,
       CASE WHEN e.punto_reorden>0 THEN 'Punto de reorden' ELSE CASE WHEN e.minimo>0 THEN 'Minimo' ELSE 'Maximo' END END limite_que_disparo,
       GREATEST(CASE WHEN e.maximo > e.existencia THEN e.maximo ELSE CASE WHEN e.punto_reorden>0 THEN e.punto_reorden ELSE e.minimo END END - e.existencia, 1) cantidad_sugerida,
       ROUND(COALESCE(v.cantidad / v.dias, 0), 4) venta_diaria,
       CASE WHEN COALESCE(v.cantidad,0) > 0 THEN ROUND(GREATEST(e.existencia,0) / (v.cantidad / v.dias), 1) END dias_alcanza,
       CASE WHEN e.existencia <= 0 THEN CURRENT_DATE - ag.desde::date END dias_sin_existencia,
       (e.existencia <= 0) sin_existencia
FROM cat_existencias_articulo e
INNER JOIN cat_articulos a ON a.id = e.articulo_id
INNER JOIN cat_almacenes al ON al.id = e.almacen_id
LEFT JOIN sis_sucursales s ON s.id = al.sucursal_id
LEFT JOIN cat_proveedores p ON p.id = a.proveedor_principal_id
LEFT JOIN venta v ON v.articulo_id = e.articulo_id AND v.almacen_id = e.almacen_id
LEFT JOIN agotado ag ON ag.articulo_id = e.articulo_id AND ag.almacen_id = e.almacen_id
WHERE a.activo=true
  AND (e.punto_reorden>0 OR e.minimo>0 OR e.maximo>0)
  AND e.existencia <= CASE WHEN e.punto_reorden>0 THEN e.punto_reorden ELSE CASE WHEN e.minimo>0 THEN e.minimo ELSE e.maximo END END" &
                If(sucursalId.HasValue, " AND al.sucursal_id=@suc", "") &
                Sesion.FragmentoFiltroAlmacenes("al.id") &
                Sesion.FragmentoFiltroEmpresa("a.empresa_id", False) & "
ORDER BY sucursal, al.nombre, CASE WHEN e.existencia <= 0 THEN 0 ELSE 1 END,
         CASE WHEN e.existencia <= 0 THEN 0 ELSE e.existencia / NULLIF(v.cantidad / v.dias, 0) END ASC NULLS LAST,
         COALESCE(v.cantidad / v.dias, 0) DESC, a.descripcion"

            ' Rows qualify when existencia is at or below the first positive value of
            ' punto_reorden, minimo and maximo, which limite_que_disparo reports.
            ' cantidad_sugerida refills to maximo when it exceeds stock, otherwise to that
            ' trigger, never below 1: stock 3, reorder point 5 and maximo 20 suggest 17.
            ' Out-of-stock rows sort first, then the fewest days of coverage with articles without
            ' sales last, then the highest daily sales. CteAgotado completes the WITH list, and
            ' the agotado relation supplies desde for dias_sin_existencia.
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@hist", cfg.DiasHistoria)
                If sucursalId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@suc", sucursalId.Value)
                da.Fill(dt)
            End Using
            ' observacion is added after Fill and set row by row through
            ' PuntoReordenPos.Observacion. venta_diaria comes COALESCEd to 0. A NULL
            ' dias_sin_existencia, which the query yields when stock is positive or no agotado row
            ' matches, is passed as Nothing.
            dt.Columns.Add("observacion", GetType(String))
            For Each row As DataRow In dt.Rows
                row("observacion") = PuntoReordenPos.Observacion(Convert.ToDecimal(row("existencia")),
                    Convert.ToDecimal(row("venta_diaria")), cfg.DiasHistoria,
                    If(IsDBNull(row("dias_sin_existencia")), CType(Nothing, Integer?), Convert.ToInt32(row("dias_sin_existencia"))))
            Next
        End Using
        Return dt
    End Function

    ''' <summary>Articulos que manejan mas de una unidad.</summary>
    Public Function ObtenerArticulosMultiUnidad() As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The inner joins to both unit rows mean an article appears only when its base and
            ' alternate units both exist in cat_unidades_medida, and inactive articles are left
            ' out.
            Dim sql = "SELECT a.codigo, a.descripcion, ub.codigo unidad_base, ua.codigo unidad_alterna, a.factor_conversion
FROM cat_articulos a
INNER JOIN cat_unidades_medida ub ON ub.id = a.unidad_base_id
INNER JOIN cat_unidades_medida ua ON ua.id = a.unidad_alterna_id
WHERE a.unidad_alterna_id IS NOT NULL AND a.activo = true" & Sesion.FragmentoFiltroEmpresa("a.empresa_id", False) & "
ORDER BY a.descripcion"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

End Module
