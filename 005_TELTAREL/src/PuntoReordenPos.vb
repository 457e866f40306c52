Imports Npgsql

''' <summary>
''' El Motorcito que recalcula el punto de reorden de cada articulo en cada tienda, segun cuanto
''' lo vende en promedio. El punto de reorden ya existia y ya lo capturas a mano por cada almacen;
''' esto lo actualiza con lo que venden realmente.
''' Como se calcula: se toma la venta de los ultimos N dias en cada tienda (junto con la venta
''' importada, prorrateada a la ventana), se saca un promedio por dia y se multiplica por los dias
''' de cobertura; eso queda como el punto de reorden de ese articulo en esa tienda. No toca los
''' articulos servicio, no inventariables, kit ni fabricacion, que no llevan inventario. Guarda
''' cuando se corrio por ultima vez y se puede correr solo una vez al dia despues de la hora que elija.
''' </summary>
Public Module PuntoReordenPos

    ''' <summary>Dias de cobertura que se usan si todavia no se setean: una semana adelantada.</summary>
    Public Const DiasCoberturaDefault As Integer = 7
    ''' <summary>Ventana de venta que se analiza por default: 180 dias (seis meses).</summary>
    Public Const DiasHistoriaDefault As Integer = 180

    ''' <summary>
    ''' Pedazo de SQL con la venta por almacen y articulo en la ventana @hist: mezcla la venta local
    ''' con la venta importada prorrateada y deja los dias que cubre cada almacen.
    ''' </summary>
    Public Const CteVenta As String = "venta_base AS (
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
      FROM venta_mezcla m LEFT JOIN venta_dias vd ON vd.almacen_id = m.almacen_id)"

    ''' <summary>Tipos de articulo que no llevan existencia y se dejan sin reorden.</summary>
    Private ReadOnly TiposSinInventario As String() =
        {"SERVICIO", "NO_INVENTARIABLE", "KIT", "FABRICACION"}

    ''' <summary>
    ''' Pedazo de SQL con la fecha desde la que cada articulo esta agotado en cada almacen: el primer
    ''' movimiento despues del ultimo que dejo existencia positiva.
    ''' </summary>
    Public Function CteAgotado(Optional filtroAlmacen As String = "") As String
        ' filtroAlmacen is pasted into both CTEs as it stands. It must start with AND and name the
        ' column as bare almacen_id, because the second copy rewrites every almacen_id to
        ' m.almacen_id. An item whose latest movement left positive stock gets no row. One that
        ' was never positive dates from its first movement. (fecha, id) breaks same-date ties.
        Return "ult_positivo AS (
    SELECT DISTINCT ON (almacen_id, articulo_id) almacen_id, articulo_id, fecha, id
      FROM inv_movimientos_inventario
     WHERE existencia_posterior > 0" & filtroAlmacen & "
     ORDER BY almacen_id, articulo_id, fecha DESC, id DESC),
 agotado AS (
    SELECT m.almacen_id, m.articulo_id, MIN(m.fecha) desde
      FROM inv_movimientos_inventario m
      LEFT JOIN ult_positivo u ON u.almacen_id = m.almacen_id AND u.articulo_id = m.articulo_id
     WHERE (u.id IS NULL OR (m.fecha, m.id) > (u.fecha, u.id))" & filtroAlmacen.Replace("almacen_id", "m.almacen_id") & "
     GROUP BY m.almacen_id, m.articulo_id)"
    End Function

    ''' <summary>
    ''' Lee como esta configurado el motorcito con una conexion ya abierta; si no se puede leer,
    ''' regresa los dias por default.
    ''' </summary>
    Public Function ObtenerConfiguracion(cn As NpgsqlConnection) As ReordenConfiguracionDTO
        ' Any read error, or no row with id 1, falls through to the defaults below with
        ' CalculadoEn Nothing. Vencido then turns true, so RefrescarSiVencido will try a run.
        Try
            Return LeerConfiguracion(cn)
        Catch
        End Try
        Return New ReordenConfiguracionDTO With {.DiasCobertura = DiasCoberturaDefault, .DiasHistoria = DiasHistoriaDefault}
    End Function

    ''' <summary>Lee la configuracion; un error de lectura se propaga, sin renglon da los default.</summary>
    Private Function LeerConfiguracion(cn As NpgsqlConnection) As ReordenConfiguracionDTO
        Using cmd = New NpgsqlCommand(
            "SELECT COALESCE(reorden_dias_cobertura," & DiasCoberturaDefault & "), COALESCE(reorden_dias_historia," & DiasHistoriaDefault & "), COALESCE(reorden_auto_hora,19), reorden_calculado_en FROM sis_empresa_configuracion WHERE id=1", cn)
            Using r = cmd.ExecuteReader()
                If r.Read() Then
                    Return New ReordenConfiguracionDTO With {
                        .DiasCobertura = r.GetInt32(0),
                        .DiasHistoria = r.GetInt32(1),
                        .AutoHora = r.GetInt32(2),
                        .CalculadoEn = If(r.IsDBNull(3), CType(Nothing, DateTime?), r.GetDateTime(3))}
                End If
            End Using
        End Using
        Return New ReordenConfiguracionDTO With {.DiasCobertura = DiasCoberturaDefault, .DiasHistoria = DiasHistoriaDefault}
    End Function

    ''' <summary>Lee como esta configurado el motorcito hoy.</summary>
    Public Function ObtenerConfiguracion() As ReordenConfiguracionDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Return ObtenerConfiguracion(cn)
        End Using
    End Function

    ''' <summary>
    ''' Recalcula los puntos de reorden de toda la empresa: reparte la venta entre articulo y tienda,
    ''' reescribe cada punto de reorden que cambio, cuenta como quedaron y guarda cuando se hizo. Por
    ''' default corre con los dias que ya se guardaron. Si le pasas cobertura, historia o la hora los
    ''' guarda primero y entonces corre.
    ''' </summary>
    Public Function Recalcular(Optional diasCobertura As Integer? = Nothing,
                               Optional diasHistoria As Integer? = Nothing,
                               Optional autoHora As Integer? = Nothing) As ReordenResultadoDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()

            ' Each setting is written by its own statement with no transaction around them. A
            ' throw further down leaves the settings saved above it in place.
            If autoHora.HasValue Then
                If autoHora.Value < -1 OrElse autoHora.Value > 23 Then
                    Throw New InvalidOperationException("La hora va de 0 a 23, o -1 para no recalcular solo.")
                End If
                Using cmd = New NpgsqlCommand("UPDATE sis_empresa_configuracion SET reorden_auto_hora=@a WHERE id=1", cn)
                    cmd.Parameters.AddWithValue("@a", autoHora.Value)
                    cmd.ExecuteNonQuery()
                End Using
            End If

            If diasCobertura.HasValue OrElse diasHistoria.HasValue Then
                If diasCobertura.HasValue AndAlso (diasCobertura.Value < 1 OrElse diasCobertura.Value > 365) Then
                    Throw New InvalidOperationException("Los dias de cobertura van de 1 a 365.")
                End If
                If diasHistoria.HasValue AndAlso (diasHistoria.Value < 30 OrElse diasHistoria.Value > 730) Then
                    Throw New InvalidOperationException("La venta que se analiza va de 30 a 730 dias.")
                End If
                Using cmd = New NpgsqlCommand(
                    "UPDATE sis_empresa_configuracion SET reorden_dias_cobertura=COALESCE(@c, reorden_dias_cobertura), reorden_dias_historia=COALESCE(@h, reorden_dias_historia) WHERE id=1", cn)
                    ' Typed explicitly so a Nothing still reaches the server as an integer null,
                    ' and COALESCE then keeps the stored value.
                    cmd.Parameters.Add(New NpgsqlParameter("@c", NpgsqlTypes.NpgsqlDbType.Integer) With {.Value = If(diasCobertura.HasValue, CType(diasCobertura.Value, Object), DBNull.Value)})
                    cmd.Parameters.Add(New NpgsqlParameter("@h", NpgsqlTypes.NpgsqlDbType.Integer) With {.Value = If(diasHistoria.HasValue, CType(diasHistoria.Value, Object), DBNull.Value)})
                    cmd.ExecuteNonQuery()
                End Using
            End If

            ' Read back after the writes so the run uses the stored values, including those not
            ' passed in.
            Dim conf = LeerConfiguracion(cn)
            Dim res As New ReordenResultadoDTO With {.DiasCobertura = conf.DiasCobertura, .DiasHistoria = conf.DiasHistoria}

            ' Uno por tienda: la venta de la tienda en la ventana configurable, y el punto de
            ' reorden = esa venta por dia por los dias de cobertura. Se mezcla lo vendido en la
            ' tienda con lo importado si esta, mismo cte_venta que las sugerencias. Los articulos sin
            ' inventario (servicio, kit, fabricacion) y los que no se vendieron en la ventana se
            ' quedan en reorden 0.
            Using cmd = New NpgsqlCommand("WITH " & CteVenta & ",
 calc AS (
    SELECT e.articulo_id, e.almacen_id,
           CASE WHEN a.tipo_producto IN ('" & String.Join("','", TiposSinInventario) & "') OR COALESCE(v.cantidad,0) <= 0 THEN 0
                ELSE ROUND(v.cantidad / v.dias * @cob, 4) END nuevo
      FROM cat_existencias_articulo e
      JOIN cat_articulos a ON a.id = e.articulo_id
      LEFT JOIN venta v ON v.articulo_id = e.articulo_id AND v.almacen_id = e.almacen_id
     WHERE 1=1" & Sesion.FragmentoFiltroEmpresa("a.empresa_id", False) & ")
UPDATE cat_existencias_articulo e SET punto_reorden = c.nuevo, updated_at = CURRENT_TIMESTAMP
  FROM calc c
 WHERE e.articulo_id = c.articulo_id AND e.almacen_id = c.almacen_id AND e.punto_reorden <> c.nuevo", cn)
                ' CURRENT_DATE minus an integer is a date, so the window starts @hist days back.
                ' The day span is per store, from its first sale of any item. Imported sales fill
                ' only the days that local sales don't cover. Example: @hist 180, first local sale
                ' 120 days ago, 300 imported over 100 days: 60 days fill, adding 300*60/100 = 180
                ' units over 180 days.
                cmd.Parameters.AddWithValue("@hist", conf.DiasHistoria)
                ' Decimal keeps the product numeric for ROUND(…, 4). Example: 540 units over 180
                ' days at 7 days of cover gives 3 * 7 = 21.
                cmd.Parameters.AddWithValue("@cob", CDec(conf.DiasCobertura))
                ' One statement updates every item in every store of the company, so it gets five
                ' minutes.
                cmd.CommandTimeout = 300
                ' Because of the <> test, this counts only rows whose point actually changed.
                ' Unchanged rows are not rewritten and keep their updated_at.
                res.Actualizados = cmd.ExecuteNonQuery()
            End Using

            ' Counts only active items, while the update above also touched inactive ones.
            ' Available stock is existencia minus apartado, and out of stock and below reorder
            ' never overlap. Example: existencia 10, apartado 4, point 8 gives 6 available, which
            ' is below reorder.
            Using cmd = New NpgsqlCommand(
                "SELECT COUNT(DISTINCT e.almacen_id), COUNT(*) FILTER (WHERE e.punto_reorden > 0), COUNT(*) FILTER (WHERE e.punto_reorden > 0 AND e.existencia - e.apartado <= 0), COUNT(*) FILTER (WHERE e.punto_reorden > 0 AND e.existencia - e.apartado > 0 AND e.existencia - e.apartado <= e.punto_reorden) FROM cat_existencias_articulo e JOIN cat_articulos a ON a.id = e.articulo_id WHERE a.activo = true" & Sesion.FragmentoFiltroEmpresa("a.empresa_id", False), cn)
                Using lector = cmd.ExecuteReader()
                    If lector.Read() Then
                        res.Almacenes = CInt(lector.GetInt64(0))
                        res.ConReorden = CInt(lector.GetInt64(1))
                        res.SinExistencia = CInt(lector.GetInt64(2))
                        res.BajoReorden = CInt(lector.GetInt64(3))
                    End If
                End Using
            End Using

            ' Stamped only after the update and counts succeed, so a throw before here leaves the
            ' run stale and the next check retries. LOCALTIMESTAMP is the server's local time, and
            ' the app compares it with this machine's clock.
            Using cmd = New NpgsqlCommand("UPDATE sis_empresa_configuracion SET reorden_calculado_en=LOCALTIMESTAMP WHERE id=1", cn)
                cmd.ExecuteNonQuery()
            End Using

            Bitacora.RegistrarBitacora("CALCULAR_PUNTOS_REORDEN", "cat_existencias_articulo", 0,
                $"{conf.DiasCobertura} dias de cobertura sobre {conf.DiasHistoria} de venta: {res.ConReorden} con reorden, " &
                $"{res.SinExistencia} sin existencia, {res.BajoReorden} bajo reorden ({res.Actualizados} cambiaron)")

            Return res
        End Using
    End Function

    ''' <summary>
    ''' Recalcula los puntos de reorden con los dias que ya se habian guardado y luego la venta mas
    ''' vendida de cada tienda activa. Una tienda con error no detiene a las demas.
    ''' </summary>
    Public Function RecalcularTodo() As ReordenResultadoDTO
        ' An error here propagates, and no store ranking runs. Errors in one store's ranking are
        ' swallowed so the rest continue.
        Dim res = Recalcular()
        ' despues de los puntos de reorden, el motorcito de la venta mas vendido, tienda por tienda.
        ' Son dos motorcitos separados; uno no detiene al otro.
        Dim tiendas As New List(Of Integer)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd = New NpgsqlCommand("SELECT id FROM cat_almacenes WHERE activo = true ORDER BY id", cn)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        tiendas.Add(r.GetInt32(0))
                    End While
                End Using
            End Using
        End Using
        For Each almacenId In tiendas
            Try
                MasVendidosPos.Recalcular(almacenId)
            Catch
            End Try
        Next
        Return res
    End Function

    ''' <summary>
    ''' Lee cuando se recalculo por ultima vez y, si ya se vencio, lo corre solo. Un error en la
    ''' corrida no se propaga. Devuelve la configuracion como quedo al final.
    ''' </summary>
    Public Function RefrescarSiVencido() As ReordenConfiguracionDTO
        Dim conf = ObtenerConfiguracion()
        ' Checks Vencido, which goes by calendar day, not TocaCorrerSolo. The first call on a new
        ' day runs whatever the configured hour is.
        If conf.Vencido Then
            Try
                RecalcularTodo()
            Catch
            End Try
            ' Read again after the run. If the run failed, CalculadoEn is unchanged and the next
            ' call tries again.
            conf = ObtenerConfiguracion()
        End If
        Return conf
    End Function

    ''' <summary>
    ''' Le pone a cada renglon que tenga existencia las marcas para mostrar "Hay" o "Agotado". Llena
    ''' existencia_mostrar (si el articulo lleva inventario) y existencia_baja (que la existencia ya
    ''' llego a cero o a su punto de reorden). Agrega las dos columnas si no estan.
    ''' </summary>
    Public Sub MarcarExistencia(dt As DataTable)
        ' Without an existencia column the table is left as it is, and the two flag columns are
        ' not added.
        If dt Is Nothing OrElse Not dt.Columns.Contains("existencia") Then Exit Sub
        If Not dt.Columns.Contains("existencia_mostrar") Then dt.Columns.Add("existencia_mostrar", GetType(Boolean))
        If Not dt.Columns.Contains("existencia_baja") Then dt.Columns.Add("existencia_baja", GetType(Boolean))
        Dim tieneReorden = dt.Columns.Contains("punto_reorden")
        Dim tieneTipo = dt.Columns.Contains("tipo_producto")
        For Each r As DataRow In dt.Rows
            ' A missing or null type reads as empty and counts as inventoriable. The type is
            ' upper-cased before it is compared.
            Dim tipo As String = If(tieneTipo AndAlso Not IsDBNull(r("tipo_producto")), r("tipo_producto").ToString().ToUpperInvariant(), "")
            Dim esInventariable As Boolean = Not TiposSinInventario.Contains(tipo)
            Dim exist As Decimal = If(IsDBNull(r("existencia")), 0D, Convert.ToDecimal(r("existencia")))
            Dim reo As Decimal = If(tieneReorden AndAlso Not IsDBNull(r("punto_reorden")), Convert.ToDecimal(r("punto_reorden")), 0D)
            r("existencia_mostrar") = esInventariable
            ' Uses existencia alone, not minus apartado as the counts do. Example: 5 on hand with
            ' point 8 is low. With point 0, only stock of 0 or less is low.
            r("existencia_baja") = esInventariable AndAlso (exist <= 0 OrElse (reo > 0 AndAlso exist <= reo))
        Next
    End Sub

    ''' <summary>
    ''' Una linea del porque de un punto de reorden: cuanto alcanza la existencia, lo que se vende en
    ''' promedio y, si fuera el caso, los dias que lleva sin existencia, asi el usuario ve el dato.
    ''' </summary>
    Public Function Observacion(existencia As Decimal, ventaDiaria As Decimal, diasHistoria As Integer,
                                diasSinExistencia As Integer?) As String
        ' Only the daily figure rounded to 2 places is shown. A value of 0 or less is reported as
        ' no sales in the window.
        Dim ventaTxt As String = If(ventaDiaria > 0,
                                    "se vende " & FormatoPos.CantidadPrecisa(Math.Round(ventaDiaria, 2)) & " al día en promedio",
                                    "no se vendió en los últimos " & diasHistoria & " días")
        If existencia <= 0 Then
            Dim sinExistTxt As String = "Sin existencia"
            If diasSinExistencia.HasValue Then
                sinExistTxt = If(diasSinExistencia.Value <= 0,
                                 "Sin existencia desde hoy",
                                 "Sin existencia hace " & diasSinExistencia.Value & If(diasSinExistencia.Value = 1, " día", " días"))
            End If
            Return sinExistTxt & " · " & ventaTxt
        ElseIf ventaDiaria > 0 Then
            ' ventaDiaria is above 0 here, so there is no division by zero. Example: 30 on hand at
            ' 4 a day gives 7.5 days.
            Return "Alcanza para " & FormatoPos.CantidadPrecisa(Math.Round(existencia / ventaDiaria, 1)) & " días · " & ventaTxt
        End If
        ' Reached only with stock above 0 and no average sales.
        Return "Bajo su mínimo o máximo · " & ventaTxt
    End Function

End Module
