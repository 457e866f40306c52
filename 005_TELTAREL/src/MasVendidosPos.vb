Imports Npgsql

''' <summary>
''' Motor de "mas vendidos" y la familia virtual Favoritos de la matriz (3d.3).
''' Calcula los N productos mas vendidos (salidas posteadas) por almacen con lazy
''' refresh cacheado, siembra su posicion en la matriz y arma la tile (producto +
''' existencia + punto de reorden + imagen). Patron de PuntoReorden.vb.
''' </summary>
Public Module MasVendidosPos

    ''' <summary>Linea sintetica "-1": la familia virtual Favoritos (mas vendidos).</summary>
    Public Const LineaMasVendidos As Integer = -1
    ''' <summary>Linea sintetica "-2": la familia virtual Todos.</summary>
    Public Const LineaTodos As Integer = -2
    ''' <summary>Nombre de la familia virtual de mas vendidos.</summary>
    Public Const NombreFamilia As String = "Favoritos"
    ''' <summary>Nombre de la familia virtual Todos.</summary>
    Public Const NombreFamiliaTodos As String = "Todos"
    ''' <summary>
    ''' A snapshot whose newest calculado_en is older than this many hours counts as stale and gets
    ''' recalculated in the background.
    ''' </summary>
    Private Const HorasVigencia As Integer = 12

    ''' <summary>
    ''' Holds the warehouse ids with a background recalculation in flight. Always read and written
    ''' under SyncLock on itself.
    ''' </summary>
    Private ReadOnly _recalculando As New HashSet(Of Integer)

#Region "Configuracion y datos"

    ''' <summary>Programado del almacen: (tope N, ventana dias). Por defecto 36 y 90.</summary>
    Public Function ObtenerConfiguracion(cn As NpgsqlConnection) As (tope As Integer, dias As Integer)
        Try
            ' Always reads the configuration row with id 1. Any error or a missing row falls back
            ' to 36 products over 90 days.
            Using cmd As New NpgsqlCommand("SELECT COALESCE(mas_vendidos_tope,36), COALESCE(mas_vendidos_dias,90) FROM sis_empresa_configuracion WHERE id=1", cn)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader
                    If dr.Read Then Return (dr.GetInt32(0), dr.GetInt32(1))
                End Using
            End Using
        Catch ex As Exception
            ' Defaults abajo.
        End Try
        Return (36, 90)
    End Function

    ''' <summary>Tiles del mas vendido con su existencia y su punto de reorden, desde la snapshot (lazy refresh). Vacio si no hay almacen o el tope es 0.</summary>
    Public Function ObtenerTiles(almacenId As Integer?, ocultarSinExistencia As Boolean) As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("codigo", GetType(String))
        dt.Columns.Add("descripcion", GetType(String))
        dt.Columns.Add("precio_venta1", GetType(Decimal))
        dt.Columns.Add("imagen_hash", GetType(String))

        If Not almacenId.HasValue Then Return dt

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim config = ObtenerConfiguracion(cn)
            If config.tope <= 0 Then Return dt

            ' Lazy refresh (determinista, igual que el punto de reorden).
            Dim tieneFilas As Boolean = False, caduca As Boolean = True
            ' With no rows, MAX is NULL and the COALESCE makes it stale. COUNT and staleness come
            ' back together in one round trip.
            Using cmd As New NpgsqlCommand("SELECT COUNT(*), COALESCE(MAX(calculado_en) < CURRENT_TIMESTAMP - make_interval(hours => @h), TRUE)
                 FROM ven_mas_vendidos WHERE almacen_id=@a", cn)
                cmd.Parameters.AddWithValue("@a", almacenId.Value)
                cmd.Parameters.AddWithValue("@h", HorasVigencia)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader
                    If dr.Read Then
                        tieneFilas = dr.GetInt64(0) > 0
                        caduca = dr.GetBoolean(1)
                    End If
                End Using
            End Using

            ' Only a warehouse with no rows at all waits for the calculation. A stale snapshot is
            ' still served as is while it refreshes in the background.
            If Not tieneFilas Then
                ' Sin baseline (ni importado ni calculado): el primer calculo se hace AQUI, de
                ' frente, para traer los productos completos. Es la unica carga que espera: una
                ' sola vez por almacen; de ahi en adelante caduca aparte.
                Recalcular(cn, almacenId.Value, config.tope, config.dias)
            ElseIf caduca Then
                ' Baseline vieja: recalculo aparte.
                RecalcularAparte(almacenId.Value)
            End If

            Dim sql As String =
                "SELECT a.id, a.codigo, a.descripcion, COALESCE(a.nombre_corto,'') nombre_corto, " _
                      & PreciosPos.SqlPrecioPublicoTile("a", "@alm") & " precio_venta1, COALESCE(a.imagen_hash,'') imagen_hash,
                   COALESCE((SELECT SUM(e2.existencia - e2.apartado) FROM cat_existencias_articulo e2
                              WHERE e2.articulo_id = a.id AND e2.almacen_id=@alm), 0) existencia,
                   COALESCE((SELECT e3.punto_reorden FROM cat_existencias_articulo e3
                              WHERE e3.articulo_id = a.id AND e3.almacen_id=@alm), 0) punto_reorden,
                   a.tipo_producto
FROM ven_mas_vendidos v
  JOIN cat_articulos a ON a.id = v.articulo_id
  LEFT JOIN cat_lineas_articulo l ON l.id = a.linea_id
WHERE v.almacen_id = @alm AND a.activo = true AND 'VENTA' = ANY(string_to_array(l.ambitos, ','))"
            If ocultarSinExistencia Then
                ' Services, non-inventory products, kits and manufactured products always show.
                ' Only stocked products need available stock (existencia minus apartado) above
                ' zero.
                sql &= " AND (a.tipo_producto IN ('SERVICIO','NO_INVENTARIABLE','KIT','FABRICACION') OR COALESCE((SELECT SUM(e.existencia - e.apartado) FROM cat_existencias_articulo e WHERE e.articulo_id = a.id AND e.almacen_id=@alm), 0) > 0)"
            End If
            ' Only the first five columns are declared. Fill adds the rest (nombre_corto,
            ' existencia, punto_reorden, tipo_producto) to the table.
            sql &= Sesion.FragmentoFiltroEmpresa("a.empresa_id") _
                   & " ORDER BY v.posicion LIMIT " & config.tope
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@alm", almacenId.Value)
                da.Fill(dt)
            End Using

            ' Favoritos siempre completo: si los vendidos no llegan al tope, completa con el
            ' catalogo. Si ya hay >= tope, no agrega nada.
            CompletarConCatalogo(cn, dt, almacenId.Value, config.tope, ocultarSinExistencia)
        End Using
        PuntoReordenPos.MarcarExistencia(dt)
        Return dt
    End Function

    ''' <summary>Rellena hasta <paramref name="tope"/> tiles con productos activos en ventas que aun no estan, para que Favoritos nunca quede corto.</summary>
    Private Sub CompletarConCatalogo(cn As NpgsqlConnection, dt As DataTable, almacenId As Integer, tope As Integer, ocultarSinExistencia As Boolean)
        ' Example: tope 36 with 30 tiles already read leaves 6 to fill. Zero or less means the
        ' table is already full.
        Dim faltan As Integer = tope - dt.Rows.Count
        If faltan <= 0 Then Return

        ' Ids already in the table are excluded, so no product shows twice.
        Dim yaIds As Integer() = dt.Rows.Cast(Of DataRow)() _
            .Select(Function(r) Convert.ToInt32(r("id"))) _
            .ToArray()

        Dim sql As String =
            "SELECT a.id, a.codigo, a.descripcion, COALESCE(a.nombre_corto,'') nombre_corto, " _
                  & PreciosPos.SqlPrecioPublicoTile("a", "@alm") & " precio_venta1, COALESCE(a.imagen_hash,'') imagen_hash,
               COALESCE((SELECT SUM(e2.existencia - e2.apartado) FROM cat_existencias_articulo e2
                          WHERE e2.articulo_id = a.id AND e2.almacen_id=@alm), 0) existencia,
               COALESCE((SELECT e3.punto_reorden FROM cat_existencias_articulo e3
                          WHERE e3.articulo_id = a.id AND e3.almacen_id=@alm), 0) punto_reorden,
               a.tipo_producto
FROM cat_articulos a
LEFT JOIN cat_lineas_articulo l ON l.id = a.linea_id
WHERE a.activo = true AND 'VENTA' = ANY(string_to_array(l.ambitos, ',')) AND NOT (a.id = ANY(@ya))"
        If ocultarSinExistencia Then
            sql &= " AND (a.tipo_producto IN ('SERVICIO','NO_INVENTARIABLE','KIT','FABRICACION') OR COALESCE((SELECT SUM(e.existencia - e.apartado) FROM cat_existencias_articulo e WHERE e.articulo_id = a.id AND e.almacen_id=@alm), 0) > 0)"
        End If
        ' El relleno sigue la posicion de vendidos del almacen; el resto va por descripcion.
        sql &= Sesion.FragmentoFiltroEmpresa("a.empresa_id") _
               & " ORDER BY COALESCE((SELECT v.posicion FROM ven_mas_vendidos v" & vbCrLf _
               & "                   WHERE v.articulo_id = a.id AND v.almacen_id = @alm), 2147483647), a.descripcion LIMIT " & faltan

        Using da As New NpgsqlDataAdapter(sql, cn)
            da.SelectCommand.Parameters.AddWithValue("@alm", almacenId)
            da.SelectCommand.Parameters.AddWithValue("@ya", yaIds)
            da.Fill(dt)
        End Using
    End Sub

#End Region

#Region "Motor (calculo, lazy refresh, baseline importado)"

    ''' <summary>Empresa migrada con historial previo (baseline IMPORTADO precargado).</summary>
    Public Function HayBaselineImportado(cn As NpgsqlConnection, almacenId As Integer) As Boolean
        ' A failed query counts as no imported baseline.
        Try
            Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM ven_mas_vendidos WHERE almacen_id=@a AND origen='IMPORTADO'", cn)
                cmd.Parameters.AddWithValue("@a", almacenId)
                Return Convert.ToInt64(cmd.ExecuteScalar) > 0
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>True si el historial local de salidas posteadas ya cubre toda la ventana (no hay que mezclar con el importado).</summary>
    Public Function HistoriaLocalCubreLaVentana(cn As NpgsqlConnection, almacenId As Integer, dias As Integer) As Boolean
        ' True when the oldest qualifying local sale is at least dias days old. With no sales, MIN
        ' is NULL and the result is False. Uses the same sale filter as Recalcular.
        Using cmd As New NpgsqlCommand("SELECT COALESCE(MIN(m.fecha) <= CURRENT_DATE - make_interval(days => @d), FALSE)
             FROM inv_movimientos_inventario m
               JOIN ven_documentos d ON d.id = m.documento_id
               JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id
             WHERE m.almacen_id = @a AND m.naturaleza = 'SALIDA'
               AND t.afecta_inventario AND (t.afecta_caja OR t.afecta_cxc_cxp)
               AND d.estatus <> 'CANCELADO'", cn)
            cmd.Parameters.AddWithValue("@a", almacenId)
            cmd.Parameters.AddWithValue("@d", dias)
            Dim v = cmd.ExecuteScalar
            Return v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso CBool(v)
        End Using
    End Function

    ''' <summary>
    ''' Recalcula la snapshot de mas vendidos. Empresa con baseline importado y ventana aun no
    ''' cubierta por lo local: NO mezcla (conteos incomparables); solo arranca la marca.
    ''' Devuelve los registros insertados (0 si no hubo ventas locales o no hubo que calcular).
    ''' </summary>
    Public Function Recalcular(cn As NpgsqlConnection, almacenId As Integer, tope As Integer, dias As Integer) As Integer
        If tope <= 0 Then Return 0

        ' With an imported baseline and less local history than the window, the imported counts
        ' would not compare with local ones. So only calculado_en moves forward, which keeps the
        ' lazy refresh from retrying for another HorasVigencia hours.
        If HayBaselineImportado(cn, almacenId) AndAlso Not HistoriaLocalCubreLaVentana(cn, almacenId, dias) Then
            Using cmd As New NpgsqlCommand("UPDATE ven_mas_vendidos SET calculado_en=CURRENT_TIMESTAMP WHERE almacen_id=@a", cn)
                cmd.Parameters.AddWithValue("@a", almacenId)
                cmd.ExecuteNonQuery()
            End Using
            Return 0
        End If

        ' Delete and insert commit together. Other PostgreSQL sessions keep seeing the old
        ' snapshot until commit, never an empty one.
        Using tx As NpgsqlTransaction = cn.BeginTransaction()
            Dim insertados As Integer
            Using cmd As New NpgsqlCommand("DELETE FROM ven_mas_vendidos WHERE almacen_id=@a", cn, tx)
                cmd.Parameters.AddWithValue("@a", almacenId)
                cmd.ExecuteNonQuery()
            End Using
            ' Sin tope: TODOS los productos vendidos en la ventana (el tope lo aplica la lectura).
            Using cmd As New NpgsqlCommand("INSERT INTO ven_mas_vendidos (almacen_id, articulo_id, veces, cantidad, ultima_venta, posicion, calculado_en, origen)
                 SELECT @a, x.articulo_id, x.veces, x.cantidad, x.ultima_venta,
                        ROW_NUMBER() OVER (ORDER BY x.veces DESC, x.ultima_venta DESC NULLS LAST, x.articulo_id),
                        CURRENT_TIMESTAMP, 'LOCAL'
                 FROM (
                   SELECT m.articulo_id,
                          COUNT(*)::int AS veces,
                          SUM(m.cantidad) AS cantidad,
                          MAX(m.fecha) AS ultima_venta
                   FROM inv_movimientos_inventario m
                     JOIN ven_documentos d ON d.id = m.documento_id
                     JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id
                   WHERE m.almacen_id = @a
                     AND m.naturaleza = 'SALIDA'
                     AND m.fecha >= CURRENT_DATE - make_interval(days => @d)
                     AND t.afecta_inventario
                     AND (t.afecta_caja OR t.afecta_cxc_cxp)
                     AND d.estatus <> 'CANCELADO'
                   GROUP BY m.articulo_id
                 ) x
                 ORDER BY x.veces DESC", cn, tx)
                cmd.Parameters.AddWithValue("@a", almacenId)
                cmd.Parameters.AddWithValue("@d", dias)
                ' Seconds. The aggregation scans every qualifying sale in the window.
                cmd.CommandTimeout = 300
                insertados = cmd.ExecuteNonQuery()
            End Using

            ' The marker row keeps COUNT(*) above zero, so the next read is not treated as having
            ' no baseline and does not recalculate synchronously again.
            If insertados = 0 Then
                ' Sin ventas locales: el marcador de baseline calculado evita reconsultar en cada request.
                Using cmd As New NpgsqlCommand("INSERT INTO ven_mas_vendidos (almacen_id, articulo_id, veces, posicion, calculado_en)
                     VALUES (@a, 0, 0, 0, CURRENT_TIMESTAMP) ON CONFLICT DO NOTHING", cn, tx)
                    cmd.Parameters.AddWithValue("@a", almacenId)
                    cmd.ExecuteNonQuery()
                End Using
            End If

            tx.Commit()
            Return insertados
        End Using
    End Function

    ''' <summary>Recalculo administrativo bajo demanda (abre su propia conexion).</summary>
    Public Function Recalcular(almacenId As Integer) As Integer
        Dim insertados As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim config = ObtenerConfiguracion(cn)
            insertados = Recalcular(cn, almacenId, config.tope, config.dias)
        End Using
        Return insertados
    End Function

    ''' <summary>Dispara el recalculo en background por almacen (un solo recalculo por almacen en vuelo).</summary>
    Private Sub RecalcularAparte(almacenId As Integer)
        ' Check and add happen in one lock, so two concurrent reads cannot start two
        ' recalculations for the same warehouse.
        SyncLock _recalculando
            If _recalculando.Contains(almacenId) Then Return
            _recalculando.Add(almacenId)
        End SyncLock
        ' Uses the overload that opens its own connection, because the caller's connection is
        ' disposed once ObtenerTiles returns.
        System.Threading.Tasks.Task.Run(Sub()
                                            Try
                                                Recalcular(almacenId)
                                            Catch
                                                ' La siguiente apertura lo reintenta.
                                            Finally
                                                ' Removed even when the recalculation fails, so a
                                                ' later stale read can start it again.
                                                SyncLock _recalculando
                                                    _recalculando.Remove(almacenId)
                                                End SyncLock
                                            End Try
                                        End Sub)
    End Sub

#End Region

End Module
