' Builds the physical-inventory reports as DataTables. Each function opens its own connection from
' Conexion.ObtenerConexion, fills one parameterized query through an NpgsqlDataAdapter and returns
' the table. All of them read the marbete rows of inv_inventarios_fisicos_marbetes, take the
' counted quantity as cantidad_final when present and cantidad_contada otherwise, and compare it
' with existencia_teorica. Per-count reports filter by inventory id. The date-range reports
' compare only the date part, inclusive on both ends, and append the fragment from
' Sesion.FragmentoFiltroEmpresa. Where an optional warehouse condition is appended to the SQL, its
' parameter is added under the same HasValue test, so both must change together.
Imports Npgsql

''' <summary>Reportes del Inventario fisico del Punto de venta: diferencias, exactitud, avance,
''' desempeno de contadores y articulos reincidentes. Toda su data viene del flujo de marbetes.
''' Los reportes de fechas tambien aceptan un lapso desde/hasta.</summary>
Public Module ReportesInventarioFisicoPos

    ''' <summary>Diferencias de UN conteo: detalle de marbetes contados contra lo sistematico.
    ''' Por defecto solo los que tienen diferencia.</summary>
    Public Function ObtenerDiferencias(inventarioFisicoId As Long, Optional soloDiferencias As Boolean = True) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Each row's contada prefers cantidad_final over cantidad_contada; e.g. theoretical
            ' 10, counted 7, no final and average cost 12.5 give diferencia -3 and
            ' diferencia_importe -37.50. The conto column joins the distinct counter names from
            ' all captures of the marbete, using '(usuario)' for captures without a counter.
            ' ANULADO marbetes are excluded whether or not soloDiferencias is set.
            Dim sql = "SELECT m.numero_marbete, a.codigo, a.descripcion, COALESCE(l.descripcion,'') familia,
COALESCE(um.codigo,'') unidad, COALESCE(m.ubicacion,'') ubicacion,
m.existencia_teorica, COALESCE(m.cantidad_final, m.cantidad_contada) contada,
(COALESCE(m.cantidad_final, m.cantidad_contada) - m.existencia_teorica) diferencia,
ROUND(a.costo_promedio, 4) costo_promedio,
ROUND((COALESCE(m.cantidad_final, m.cantidad_contada) - m.existencia_teorica) * a.costo_promedio, 2) diferencia_importe,
m.estatus,
COALESCE((SELECT string_agg(DISTINCT COALESCE(ct.nombre,'(usuario)')::text, ', ') FROM inv_marbetes_conteos c LEFT JOIN inv_contadores ct ON ct.id=c.contador_id WHERE c.marbete_id=m.id),'') conto,
COALESCE(m.motivo_resolucion,'') motivo_resolucion
FROM inv_inventarios_fisicos_marbetes m
INNER JOIN inv_inventarios_fisicos f ON f.id=m.inventario_fisico_id
INNER JOIN cat_articulos a ON a.id=m.articulo_id
LEFT JOIN cat_lineas_articulo l ON l.id=a.linea_id
LEFT JOIN cat_unidades_medida um ON um.id=a.unidad_base_id
WHERE m.inventario_fisico_id=@inv AND m.estatus<>'ANULADO'"
            If soloDiferencias Then
                sql &= " AND COALESCE(m.cantidad_final, m.cantidad_contada) <> m.existencia_teorica"
            End If
            ' Sorting by the absolute amount puts the costliest gaps first regardless of sign, so
            ' a -37.50 shortage ranks above a +20.00 surplus.
            sql &= " ORDER BY ABS((COALESCE(m.cantidad_final, m.cantidad_contada) - m.existencia_teorica) * a.costo_promedio) DESC"

            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@inv", inventarioFisicoId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Porcentaje de exactitud por conteo (lapso) y almacen/sede.</summary>
    Public Function ObtenerExactitud(desde As Date, hasta As Date, Optional almacenId As Integer? = Nothing) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Returns one row per count started in the range; the LEFT JOIN to marbetes keeps
            ' counts with no marbetes, which get zero in every counter and NULL in exactitud_pct.
            ' exactitud_pct divides matches by non-ANULADO marbetes, e.g. 38 of 40 gives 95.00,
            ' and NULLIF turns a zero denominator into NULL instead of a division error. Shortages
            ' and surpluses are valued separately at average cost, so they do not cancel each
            ' other.
            Dim sql = "SELECT f.id, al.nombre almacen, s.nombre sucursal, f.tipo, COALESCE(f.filtro_descripcion,'') alcance,
f.fecha_inicio, f.fecha_cierre, f.estatus,
COUNT(m.id) renglones,
COUNT(*) FILTER (WHERE m.estatus='ANULADO') sin_contar,
COUNT(*) FILTER (WHERE m.estatus<>'ANULADO' AND COALESCE(m.cantidad_final,m.cantidad_contada) = m.existencia_teorica) cuadraron,
COUNT(*) FILTER (WHERE m.estatus<>'ANULADO' AND COALESCE(m.cantidad_final,m.cantidad_contada) <> m.existencia_teorica) difirieron,
ROUND(100.0 * COUNT(*) FILTER (WHERE m.estatus<>'ANULADO' AND COALESCE(m.cantidad_final,m.cantidad_contada) = m.existencia_teorica)
      / NULLIF(COUNT(*) FILTER (WHERE m.estatus<>'ANULADO'),0), 2) exactitud_pct,
ROUND(SUM(CASE WHEN m.estatus<>'ANULADO' AND COALESCE(m.cantidad_final,m.cantidad_contada) < m.existencia_teorica
          THEN (m.existencia_teorica - COALESCE(m.cantidad_final,m.cantidad_contada)) * a.costo_promedio ELSE 0 END), 2) faltante_importe,
ROUND(SUM(CASE WHEN m.estatus<>'ANULADO' AND COALESCE(m.cantidad_final,m.cantidad_contada) > m.existencia_teorica
          THEN (COALESCE(m.cantidad_final,m.cantidad_contada) - m.existencia_teorica) * a.costo_promedio ELSE 0 END), 2) sobrante_importe
FROM inv_inventarios_fisicos f
INNER JOIN cat_almacenes al ON al.id=f.almacen_id
LEFT JOIN sis_sucursales s ON s.id=f.sucursal_id
LEFT JOIN inv_inventarios_fisicos_marbetes m ON m.inventario_fisico_id=f.id
LEFT JOIN cat_articulos a ON a.id=m.articulo_id
WHERE DATE(f.fecha_inicio) BETWEEN @d1 AND @d2" & Sesion.FragmentoFiltroEmpresa("s.empresa_id", True)
            If almacenId.HasValue Then sql &= " AND f.almacen_id=@alm"
            ' Grouping by the count's own columns yields one row per inventory even though the
            ' joins produce one row per marbete.
            sql &= " GROUP BY f.id, al.nombre, s.nombre, f.tipo, f.filtro_descripcion, f.fecha_inicio, f.fecha_cierre, f.estatus
ORDER BY f.fecha_inicio DESC"

            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@d1", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@d2", hasta.Date)
                If almacenId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@alm", almacenId.Value)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Avance del conteo por familia de articulos: marbetes sin contar, por recontar,
    ''' en discrepancia y listos, con su porcentaje de avance.</summary>
    Public Function ObtenerAvance(inventarioFisicoId As Long) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' ANULADO marbetes are not filtered here, so they count in the marbetes total and in
            ' the avance_pct denominator while never being listos; e.g. 20 marbetes with 15
            ' RECONCILIADO gives 75.0. Articles without a line fall under '(sin familia)', and
            ' lines sharing one description merge into a single row because grouping is by
            ' description.
            Dim sql = "SELECT COALESCE(l.descripcion,'(sin familia)') familia,
COUNT(*) marbetes,
COUNT(*) FILTER (WHERE m.estatus='PENDIENTE') sin_contar,
COUNT(*) FILTER (WHERE m.estatus='CONTADO') por_recontar,
COUNT(*) FILTER (WHERE m.estatus='DISCREPANCIA') en_discrepancia,
COUNT(*) FILTER (WHERE m.estatus='RECONCILIADO') listos,
ROUND(100.0 * COUNT(*) FILTER (WHERE m.estatus='RECONCILIADO') / NULLIF(COUNT(*),0), 1) avance_pct
FROM inv_inventarios_fisicos_marbetes m
INNER JOIN cat_articulos a ON a.id=m.articulo_id
LEFT JOIN cat_lineas_articulo l ON l.id=a.linea_id
WHERE m.inventario_fisico_id=@inv
GROUP BY l.descripcion
ORDER BY sin_contar DESC, familia"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@inv", inventarioFisicoId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Que tan bueno es cada contador: marbetes contados, capturas, conteos en que
    ''' participo, y el porcentaje de esos marbetes que terminaron en discrepancia (entre mas
    ''' bajo, mejor contador).</summary>
    Public Function ObtenerDesempenoContadores(desde As Date, hasta As Date, Optional almacenId As Integer? = Nothing) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Rows come from individual captures, so capturas counts every capture while marbetes
            ' and inventarios count distinct ones; e.g. 50 distinct marbetes of which 4 now have
            ' estatus DISCREPANCIA gives pct_discrepancia 8.0. The status tested is the marbete's
            ' current one, not its status at capture time. Captures without a counter group
            ' together under a NULL ct.id as '(sistema)' with an empty tipo. The range applies to
            ' the capture date, not the count's start date.
            Dim sql = "SELECT COALESCE(ct.codigo,'(sistema)') codigo, COALESCE(ct.nombre,'(usuario del sistema)') contador,
CASE WHEN ct.id IS NULL THEN '' WHEN ct.es_temporal=true THEN 'Eventual' ELSE 'De casa' END tipo,
COUNT(DISTINCT c.marbete_id) marbetes,
COUNT(*) capturas,
COUNT(DISTINCT m.inventario_fisico_id) inventarios,
COUNT(DISTINCT c.marbete_id) FILTER (WHERE m.estatus='DISCREPANCIA') acabaron_en_discrepancia,
ROUND(100.0 * COUNT(DISTINCT c.marbete_id) FILTER (WHERE m.estatus='DISCREPANCIA') / NULLIF(COUNT(DISTINCT c.marbete_id),0), 1) pct_discrepancia,
MIN(c.fecha) primero, MAX(c.fecha) ultimo
FROM inv_marbetes_conteos c
INNER JOIN inv_inventarios_fisicos_marbetes m ON m.id=c.marbete_id
INNER JOIN inv_inventarios_fisicos f ON f.id=m.inventario_fisico_id
LEFT JOIN inv_contadores ct ON ct.id=c.contador_id
LEFT JOIN sis_sucursales s ON s.id=f.sucursal_id
WHERE DATE(c.fecha) BETWEEN @d1 AND @d2" & Sesion.FragmentoFiltroEmpresa("s.empresa_id", True)
            If almacenId.HasValue Then sql &= " AND f.almacen_id=@alm"
            sql &= " GROUP BY ct.id, ct.codigo, ct.nombre, ct.es_temporal
ORDER BY marbetes DESC"

            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@d1", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@d2", hasta.Date)
                If almacenId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@alm", almacenId.Value)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Articulos reincidentes con diferencia a lo largo de los conteos del lapso: los
    ''' que se cuentan y se cuentan y siguen con diferencia.</summary>
    Public Function ObtenerReincidentes(desde As Date, hasta As Date, Optional minimoVeces As Integer = 2,
                                        Optional almacenId As Integer? = Nothing) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Returns one row per article across all counts started in the range, without ANULADO
            ' marbetes. diferencia_acumulada and importe_acumulado net out signs while
            ' importe_absoluto does not: differences of +5 and -5 at cost 10 give 0, 0 and 100.
            Dim sql = "SELECT a.codigo, a.descripcion, COALESCE(l.descripcion,'') familia, COALESCE(um.codigo,'') unidad,
COUNT(*) veces_contado,
COUNT(*) FILTER (WHERE COALESCE(m.cantidad_final,m.cantidad_contada) <> m.existencia_teorica) veces_con_diferencia,
ROUND(SUM(COALESCE(m.cantidad_final,m.cantidad_contada) - m.existencia_teorica), 3) diferencia_acumulada,
ROUND(SUM((COALESCE(m.cantidad_final,m.cantidad_contada) - m.existencia_teorica) * a.costo_promedio), 2) importe_acumulado,
ROUND(SUM(ABS(COALESCE(m.cantidad_final,m.cantidad_contada) - m.existencia_teorica) * a.costo_promedio), 2) importe_absoluto,
MAX(f.fecha_inicio) ultimo_conteo
FROM inv_inventarios_fisicos_marbetes m
INNER JOIN inv_inventarios_fisicos f ON f.id=m.inventario_fisico_id
INNER JOIN cat_articulos a ON a.id=m.articulo_id
LEFT JOIN cat_lineas_articulo l ON l.id=a.linea_id
LEFT JOIN cat_unidades_medida um ON um.id=a.unidad_base_id
LEFT JOIN sis_sucursales s ON s.id=f.sucursal_id
WHERE m.estatus<>'ANULADO' AND DATE(f.fecha_inicio) BETWEEN @d1 AND @d2" & Sesion.FragmentoFiltroEmpresa("s.empresa_id", True)
            If almacenId.HasValue Then sql &= " AND f.almacen_id=@alm"
            ' HAVING keeps articles whose number of counts with a difference reaches @min, and
            ' LIMIT 300 keeps the largest absolute amounts after the ORDER BY.
            sql &= " GROUP BY a.id, a.codigo, a.descripcion, l.descripcion, um.codigo
HAVING COUNT(*) FILTER (WHERE COALESCE(m.cantidad_final,m.cantidad_contada) <> m.existencia_teorica) >= @min
ORDER BY importe_absoluto DESC
LIMIT 300"

            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@d1", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@d2", hasta.Date)
                ' Math.Max raises minimoVeces to at least 1, so passing 0 or a negative value
                ' still requires one count with a difference.
                da.SelectCommand.Parameters.AddWithValue("@min", Math.Max(1, minimoVeces))
                If almacenId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@alm", almacenId.Value)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

End Module
