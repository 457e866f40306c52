Imports Npgsql

''' <summary>
''' Artículos del catálogo sin ninguna venta en la ventana de historia (reusa la
''' misma base/mezcla/puente que el punto de reorden).
''' Objetivo: identificarlos para que los descarte el proveedor y no recarguen los
''' reportes ni afecten el rendimiento del sistema.
''' </summary>
Public Module SinVentaPos

    ' Alineado con el exclude_types del scheduler de reorden.
    Public Const TiposSinInventario As String = "'SERVICIO','NO_INVENTARIABLE','KIT','FABRICACION'"

    Public Function ObtenerArticulosSinVenta() As DataTable
        Using cn = ObtenerConexion()
            cn.Open()
            Return ObtenerArticulosSinVenta(cn)
        End Using
    End Function

    ''' <summary>
    ''' Takes the caller's connection so the summary and the deactivation read the configuration and
    ''' the list on one connection. A row qualifies when the item is active, has an inventoried type
    ''' and has no blended sale in the window. It is also kept out when its first movement (or
    ''' created_at, if it has no movements) falls inside the window and after the import cutoff plus
    ''' one day, or when there is no import at all.
    ''' </summary>
    Private Function ObtenerArticulosSinVenta(cn As NpgsqlConnection) As DataTable
        Dim cfg = PuntoReordenPos.ObtenerConfiguracion(cn)
        ' Imported sales only fill the days that local history does not cover. Example: with a
        ' 90-day window, 30 days of local sales and 60 units imported over 120 days, 60 days are
        ' taken, which adds 60*60/120 = 30 units over 90 days.
        Dim dt As New DataTable()

        ' Venta base local (misma ventana/criterio de tipo de documento que el reporte
        ' de Inventario para tener una sola definición de "se vendió"), mezclada con
        ' la venta importada con el mismo balanceo por días de existencia de
        ' PuntoReordenPos, para que un artículo con venta importada NO se considere
        ' "sin venta" (sería absurdo recomendar darlo de baja del catálogo).
        ' Sin venta usa el HISTORIAL DE MOVIMIENTOS como fuente de verdad de
        ' "este artículo alguna vez tuvo actividad". cat_articulos.created_at no
        ' sirve para esto: el reordenamiento de IDs de productos corre el campo
        ' creado_en (fecha del registro original en Factusol) a la fecha de
        ' importación (2026-06-17), así que el 100% de los productos actuales
        ' aparecen con la misma fecha, aunque realmente tengan 10-20 años en el
        ' inventario. Si el artículo tiene un primer movimiento de inventario
        ' antiguo (anterior al puente CSV), se conserva: tuvo historia de venta.
        ' Si no tiene movimientos o su primer movimiento es posterior a la venta
        ' importada, se considera tan inactivo como el resto del catálogo y queda
        ' marcado como candidato a baja.
        Dim sql = "WITH venta_base AS (" & vbLf &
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
                  "      FROM venta_mezcla m LEFT JOIN venta_dias vd ON vd.almacen_id = m.almacen_id)," & vbCrLf &
                  " vendidos AS (SELECT DISTINCT articulo_id FROM venta WHERE cantidad > 0)," & vbCrLf &
                  " puente AS (SELECT MAX(calculado_en) corte FROM inv_venta_importada)," & vbCrLf &
                  " ultima_local AS (" & vbCrLf &
                  "    SELECT m.articulo_id, MAX(m.fecha) ult" & vbCrLf &
                  "      FROM inv_movimientos_inventario m" & vbCrLf &
                  "      JOIN ven_documentos d ON d.id = m.documento_id" & vbCrLf &
                  "      JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id" & vbCrLf &
                  "     WHERE m.naturaleza = 'SALIDA' AND t.afecta_inventario AND (t.afecta_caja OR t.afecta_cxc_cxp) AND d.estatus <> 'CANCELADO'" & vbCrLf &
                  "     GROUP BY m.articulo_id)," & vbCrLf &
                  " ultima_importada AS (SELECT articulo_id, MAX(ultima_venta) ult FROM ven_mas_vendidos GROUP BY articulo_id)," & vbCrLf &
                  " primer_mov AS (SELECT articulo_id, MIN(fecha) primero FROM inv_movimientos_inventario GROUP BY articulo_id)," & vbCrLf &
                  " ex AS (SELECT articulo_id, SUM(existencia) existencia FROM cat_existencias_articulo GROUP BY articulo_id)" & vbCrLf &
                  "SELECT a.id, a.codigo, a.descripcion, COALESCE(l.descripcion, '') linea," & vbCrLf &
                  "       COALESCE(ex.existencia, 0) existencia," & vbCrLf &
                  "       ROUND(GREATEST(COALESCE(ex.existencia, 0), 0) * COALESCE(a.costo_promedio, 0), 2) valor," & vbCrLf &
                  "       COALESCE(ul.ult, ui.ult) ultima_venta," & vbCrLf &
                  "       (COALESCE(ex.existencia, 0) > 0) con_remanente" & vbCrLf &
                  "  FROM cat_articulos a" & vbCrLf &
                  "  LEFT JOIN cat_lineas_articulo l ON l.id = a.linea_id" & vbCrLf &
                  "  LEFT JOIN ex ON ex.articulo_id = a.id" & vbCrLf &
                  "  LEFT JOIN ultima_local ul ON ul.articulo_id = a.id" & vbCrLf &
                  "  LEFT JOIN ultima_importada ui ON ui.articulo_id = a.id" & vbCrLf &
                  "  LEFT JOIN primer_mov pm ON pm.articulo_id = a.id" & vbCrLf &
                  "  CROSS JOIN puente p" & vbCrLf &
                  " WHERE a.activo AND a.tipo_producto NOT IN ('SERVICIO','NO_INVENTARIABLE','KIT','FABRICACION')" & vbCrLf &
                  "   AND NOT EXISTS (SELECT 1 FROM vendidos v WHERE v.articulo_id = a.id)" & vbCrLf &
                  "   AND NOT (COALESCE(pm.primero, a.created_at) > CURRENT_DATE - @hist" & vbCrLf &
                  "            AND (p.corte IS NULL OR COALESCE(pm.primero, a.created_at) > p.corte + interval '1 day'))" &
                  Sesion.FragmentoFiltroEmpresa("a.empresa_id", False) & vbCrLf &
                  " ORDER BY (COALESCE(ex.existencia, 0) > 0), valor DESC, a.descripcion"

        Using cmd As New NpgsqlDataAdapter(sql, cn)
            ' The value is an integer number of days; date minus integer gives a date in
            ' PostgreSQL.
            cmd.SelectCommand.Parameters.AddWithValue("@hist", cfg.DiasHistoria)
            ' The query scans the whole catalogue and all movements, so it is given 300 seconds.
            cmd.SelectCommand.CommandTimeout = 300
            cmd.Fill(dt)
        End Using
        Return dt
    End Function

    Public Function ObtenerResumen() As SinVentaResumenDTO
        Using cn = ObtenerConexion()
            cn.Open()
            Dim dt = ObtenerArticulosSinVenta(cn)
            Dim resumen As New SinVentaResumenDTO() With {
                .DiasHistoria = PuntoReordenPos.ObtenerConfiguracion(cn).DiasHistoria,
                .Total = dt.Rows.Count
            }
            For Each r As DataRow In dt.Rows
                ' Flagged only when summed stock is above zero, so zero or negative stock counts
                ' as SinExistencia. The row's value already clamps negative stock to zero.
                If CBool(r("con_remanente")) Then
                    resumen.ConRemanente += 1
                    resumen.ValorRemanente += Convert.ToDecimal(r("valor"))
                Else
                    resumen.SinExistencia += 1
                End If
            Next
            Return resumen
        End Using
    End Function

    ''' <summary>
    ''' Da de baja (activo = false) artículos sin venta que no tengan existencia remanente.
    ''' Revalida en servidor cada id contra la fuente de verdad antes de desactivar.
    ''' </summary>
    Public Function DesactivarSinVentaSinExistencia(ids As List(Of Integer)) As Integer
        ' Returns before opening a connection, so nothing is updated or logged.
        If ids Is Nothing OrElse ids.Count = 0 Then Return 0

        Using cn = ObtenerConexion()
            cn.Open()

            ' Únicamente los elegibles segun la fuente de verdad (sin venta y sin
            ' existencia); cualquier id inventado o ya desactivado queda fuera.
            Dim elegibles = ObtenerArticulosSinVenta(cn).Rows.Cast(Of DataRow) _
                .Where(Function(f) Not CBool(f("con_remanente"))) _
                .Select(Function(f) Convert.ToInt32(f("id"))) _
                .ToHashSet()

            ' Distinct keeps repeated ids from appearing twice in the update and the log text.
            Dim aDesactivar = ids.Where(Function(i) elegibles.Contains(i)).Distinct().ToArray()
            ' Nothing eligible means no update and no log entry.
            If aDesactivar.Length = 0 Then Return 0

            Dim afectados As Integer
            ' The company filter is applied again, so afectados can be lower than the number of
            ' ids sent.
            Using cmd As New NpgsqlCommand("UPDATE cat_articulos SET activo = false, updated_at = CURRENT_TIMESTAMP WHERE id = ANY(@ids)" &
                                           Sesion.FragmentoFiltroEmpresa("empresa_id", False), cn)
                cmd.Parameters.AddWithValue("@ids", aDesactivar)
                afectados = cmd.ExecuteNonQuery()
            End Using

            ' Record id 0 because the action covers many rows. The text lists every id sent to the
            ' update, along with the affected count.
            RegistrarBitacora("DESACTIVAR_SIN_VENTA", "cat_articulos", 0,
                              $"{afectados} articulo(s) sin venta y sin existencia dados de baja: {String.Join(",", aDesactivar)}")
            Return afectados
        End Using
    End Function

End Module
