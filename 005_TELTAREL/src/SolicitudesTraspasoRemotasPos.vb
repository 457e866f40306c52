' Moves transfer requests (RN0101 documents on branch MS) from a central site to remote sites
' through a push queue, and keeps each request line's cantidad_referenciada in step with the fills
' recorded against it. On the central, Replicar builds a payload with Armar and queues it for
' every non-local site. RecalcularConsumo sums fill lines of type RS0102, re-replicates the
' affected requests and then wakes the sites through Despertar. EmpujarRecepcion queues a fill's
' per-line quantities for the site that owns its warehouse. On remote sites, Aplicar and
' AplicarRecepcion deserialize those payloads and write them, and AsentarConsumo raises request
' lines from order lines. The updates in RecalcularConsumo, AplicarRecepcion and AsentarConsumo
' only raise cantidad_referenciada and cap it at the line quantity.
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports Npgsql

''' <summary>
''' Solicitudes de traspaso entre cajas (terminales virtuales). La solicitud viaja del central a los
''' sitios remotos, y lo surtido (la recepcion) viaja del central al sitio surtidor. Sin reservar
''' existencia: lo consumido de cada linea lo determinan los surtidos sumandolos.
''' </summary>
Public Module SolicitudesTraspasoRemotasPos

    ''' <summary>
    ''' Kind tags passed to SincronizacionPos.EncolarPush for request payloads and fill-result
    ''' payloads, paired with keys prefixed "sol-" and "rec-".
    ''' </summary>
    Public Const PushSolicitud As String = "SOLICITUD_TRASPASO"
    Public Const PushRecepcion As String = "RECEPCION_TRASPASO"

    ''' <summary>
    ''' Used only to deserialize incoming payloads, so property-name case does not have to match;
    ''' serialization uses the default options.
    ''' </summary>
    Private ReadOnly _json As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}

    ''' <summary>
    ''' True when sync_sitios has a row flagged both local and central; it runs on the caller's
    ''' connection and transaction, which may be Nothing.
    ''' </summary>
    Private Function EsCentral(cn As NpgsqlConnection, tx As NpgsqlTransaction) As Boolean
        Using cmd As New NpgsqlCommand("SELECT EXISTS (SELECT 1 FROM sync_sitios WHERE es_local AND es_central)", cn, tx)
            Return Convert.ToBoolean(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' CENTRAL: replica la solicitud hacia TODO sitio remoto (la caja surtidora decide). Idempotente por
    ''' uid. Devuelve los sitios atendidos para despertarlos fuera de la transaccion. En el surtidor es no-op.
    ''' </summary>
    Public Function Replicar(cn As NpgsqlConnection, tx As NpgsqlTransaction, documentoId As Long) As List(Of Integer)
        ' Starts empty, so a non-central site or a document that does not qualify returns a list
        ' with no sites to wake.
        Dim atendidos As New List(Of Integer)
        If Not EsCentral(cn, tx) Then Return atendidos
        ' Armar returns Nothing when the document is missing, is not type RN0101, or is not on
        ' branch MS.
        Dim dto = Armar(cn, tx, documentoId)
        If dto Is Nothing Then Return atendidos
        ' Every non-local site, in id order, receives the same request; the central does not pick
        ' which site will fill it.
        Using cmd As New NpgsqlCommand("SELECT id FROM sync_sitios WHERE NOT es_local ORDER BY id", cn, tx)
            Using r = cmd.ExecuteReader()
                While r.Read() : atendidos.Add(r.GetInt32(0)) : End While
            End Using
        End Using
        ' Serialized once, so each site's queued copy is identical.
        Dim payload As String = JsonSerializer.Serialize(dto)
        For Each sitioId In atendidos
            ' The key depends only on the document, so document 42 always queues as "sol-42"
            ' however often it is re-pushed.
            SincronizacionPos.EncolarPush(cn, tx, sitioId, PushSolicitud, "sol-" & documentoId, payload)
        Next
        Return atendidos
    End Function

    ''' <summary>
    ''' Recalcula el consumo (cantidad_referenciada) de las solicitudes tocadas por los surtidos dados y,
    ''' desde el central, empuja a TODO sitio remoto cada solicitud afectada, asi cada caja ve que ya esta
    ''' surtido. No comparte transaccion. Devuelve las lineas actualizadas.
    ''' </summary>
    Public Function RecalcularConsumo(cn As NpgsqlConnection, documentos As List(Of Long)) As Integer
        ' A null or empty list returns 0 without querying, replicating or waking anything.
        If documentos Is Nothing OrElse documentos.Count = 0 Then Return 0
        ' Distinct request document ids whose lines changed; these are what gets re-pushed.
        Dim afectadas As New List(Of Long)
        ' Counts updated request lines, one per RETURNING row, not documents.
        Dim total As Integer

        ' La suma es idempotente: solo agrega lo que falte, nunca revierte, asi que llamarlo despues de
        ' cada desenlace no estorba.
        Using cmd As New NpgsqlCommand("
WITH tocados AS (
  SELECT DISTINCT sd.detalle_referencia_id AS id
    FROM ven_documentos_detalle sd
    JOIN ven_documentos d ON d.id = sd.documento_id
    JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id
   WHERE d.id = ANY(@docs) AND t.codigo = @tipo AND sd.detalle_referencia_id IS NOT NULL
), suma AS (
  SELECT sd.detalle_referencia_id AS id,
         SUM(sd.cantidad * COALESCE(NULLIF(sd.factor_conversion,0),1)) AS base
    FROM ven_documentos_detalle sd
    JOIN ven_documentos d ON d.id = sd.documento_id
    JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id
   WHERE t.codigo = @tipo AND d.estatus <> 'CANCELADO'
     AND sd.detalle_referencia_id IN (SELECT id FROM tocados)
   GROUP BY sd.detalle_referencia_id
)
UPDATE ven_documentos_detalle sol
   SET cantidad_referenciada = LEAST(sol.cantidad, GREATEST(sol.cantidad_referenciada, ROUND(x.base / COALESCE(NULLIF(sol.factor_conversion,0),1), 6)))
  FROM suma x
 WHERE sol.id = x.id
   AND EXISTS (SELECT 1 FROM ven_documentos ds WHERE ds.id = sol.documento_id AND ds.traspaso_rama = @rama::citext)
   AND sol.cantidad_referenciada < LEAST(sol.cantidad, ROUND(x.base / COALESCE(NULLIF(sol.factor_conversion,0),1), 6))
RETURNING sol.documento_id", cn)
            ' The CTE finds request lines referenced by RS0102 lines of the given documents, then
            ' sums every non-cancelled RS0102 fill of those lines in base units (a null or zero
            ' factor counts as 1). It divides back by the request line's factor, rounds to 6
            ' decimals and writes only if the value grows, capped at cantidad. Example: cantidad
            ' 10, factor 12, referenciada 2; fills of 24 units at factor 1 and 2 at factor 12 give
            ' base 48, so 48/12 = 4 is stored. A later cancellation lowers the sum but never the
            ' stored value.
            cmd.Parameters.AddWithValue("@docs", documentos.ToArray())
            cmd.Parameters.AddWithValue("@tipo", "RS0102")
            ' Only requests whose header has traspaso_rama MS are touched; the comparison casts to
            ' citext, so case is ignored.
            cmd.Parameters.AddWithValue("@rama", "MS")
            Using r = cmd.ExecuteReader()
                While r.Read()
                    total += 1
                    Dim solId As Long = r.GetInt64(0)
                    ' A document with several updated lines is added once.
                    If Not afectadas.Contains(solId) Then afectadas.Add(solId)
                End While
            End Using
        End Using
        Dim sitios As New List(Of Integer)
        For Each solId In afectadas
            ' Replicar runs with no transaction, so its queries and enqueues stand alone. On a
            ' non-central site it returns nothing, so the recalculation is kept but nothing is
            ' pushed; on the central it re-reads the request with its new quantities.
            For Each sitioId In Replicar(cn, Nothing, solId)
                If Not sitios.Contains(sitioId) Then sitios.Add(sitioId)
            Next
        Next
        ' Sites are merged across all documents, so each one is woken once after the pushes are
        ' queued.
        Despertar(sitios)
        Return total
    End Function

    ''' <summary>
    ''' Builds the request payload from the header and then the lines, or returns Nothing when the
    ''' document does not qualify.
    ''' </summary>
    Private Function Armar(cn As NpgsqlConnection, tx As NpgsqlTransaction, documentoId As Long) As SolicitudTraspasoRemotaDTO
        Dim dto As SolicitudTraspasoRemotaDTO = Nothing
        Using cab As New NpgsqlCommand("
SELECT t.codigo::text, d.sucursal_id, COALESCE(s.nombre,''), COALESCE(d.almacen_id,0), COALESCE(a.nombre,''),
       COALESCE(d.serie::text,''), d.folio, d.fecha, d.estatus, COALESCE(d.traspaso_rama::text,''), COALESCE(d.observaciones,''), d.uid
  FROM ven_documentos d
  JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id
  LEFT JOIN sis_sucursales s ON s.id = d.sucursal_id
  LEFT JOIN cat_almacenes a ON a.id = d.almacen_id
 WHERE d.id = @d", cn, tx)
            cab.Parameters.AddWithValue("@d", documentoId)
            Using r = cab.ExecuteReader()
                ' Returning inside the Using blocks disposes the reader and the command before
                ' leaving.
                If Not r.Read() Then Return Nothing
                If Not String.Equals(r.GetString(0), "RN0101", StringComparison.OrdinalIgnoreCase) Then Return Nothing
                ' Column 9 is COALESCEd to an empty string, so a header with no branch fails this
                ' check.
                If Not String.Equals(r.GetString(9), "MS", StringComparison.OrdinalIgnoreCase) Then Return Nothing
                ' A missing warehouse arrives as 0, which Aplicar turns back into NULL; a null uid
                ' becomes an empty Guid?.
                dto = New SolicitudTraspasoRemotaDTO With {
                    .DocumentoId = documentoId, .DocumentoUid = If(r.IsDBNull(11), CType(Nothing, Guid?), r.GetGuid(11)),
                    .TipoDocumentoCodigo = r.GetString(0), .SucursalId = r.GetInt32(1), .SucursalNombre = r.GetString(2),
                    .AlmacenId = r.GetInt32(3), .AlmacenNombre = r.GetString(4), .Serie = r.GetString(5),
                    .Folio = r.GetInt64(6), .Fecha = r.GetDateTime(7), .Estatus = r.GetString(8),
                    .Rama = r.GetString(9), .Observaciones = r.GetString(10)}
            End Using
        End Using
        ' Lines come in renglon order with their own ids and uids, so the receiver upserts the
        ' same row ids.
        Using det As New NpgsqlCommand("
SELECT id, renglon, articulo_id, codigo_articulo, descripcion_articulo, unidad_id, factor_conversion, cantidad, cantidad_referenciada, uid
  FROM ven_documentos_detalle WHERE documento_id = @d ORDER BY renglon", cn, tx)
            det.Parameters.AddWithValue("@d", documentoId)
            Using r = det.ExecuteReader()
                While r.Read()
                    ' Unit, factor and uid keep their nulls through nullable fields; cantidad and
                    ' cantidad_referenciada carry the current consumption.
                    dto.Lineas.Add(New LineaSolicitudRemotaDTO With {
                        .DetalleId = r.GetInt64(0), .Renglon = r.GetInt32(1), .ArticuloId = r.GetInt32(2),
                        .Codigo = r.GetString(3), .Descripcion = r.GetString(4),
                        .UnidadId = If(r.IsDBNull(5), CType(Nothing, Integer?), r.GetInt32(5)),
                        .Factor = If(r.IsDBNull(6), CType(Nothing, Decimal?), r.GetDecimal(6)),
                        .Cantidad = r.GetDecimal(7), .Referenciada = r.GetDecimal(8),
                        .DetalleUid = If(r.IsDBNull(9), CType(Nothing, Guid?), r.GetGuid(9))})
                End While
            End Using
        End Using
        Return dto
    End Function

    ''' <summary>
    ''' Best effort: a null list is ignored, and an exception from any single wake is swallowed so
    ''' the remaining sites are still tried and the caller does not fail.
    ''' </summary>
    Public Sub Despertar(sitios As List(Of Integer))
        If sitios Is Nothing Then Return
        For Each sitioId In sitios
            Try : SincronizacionPos.DespertarSitio(sitioId) : Catch : End Try
        Next
    End Sub

    ''' <summary>
    ''' CENTRAL: empuja al sitio surtidor lo que surtio el traspaso (cantidad_referenciada por linea del
    ''' surtido) para que su interfaz lo vea. Lo arma aqui el central con la tx del surtido. No-op en el surtidor.
    ''' </summary>
    Public Function EmpujarRecepcion(cn As NpgsqlConnection, tx As NpgsqlTransaction, surtidoId As Long, recepcionId As Long) As Integer?
        ' Returns Nothing, meaning no site to wake, on a non-central site.
        If Not EsCentral(cn, tx) Then Return Nothing
        Dim almacenId As Integer
        Using cmd As New NpgsqlCommand("SELECT COALESCE(almacen_id,0) FROM ven_documentos WHERE id=@d", cn, tx)
            cmd.Parameters.AddWithValue("@d", surtidoId)
            ' A missing document makes ExecuteScalar return Nothing and a null warehouse is
            ' COALESCEd, so both become 0 and stop the push below.
            almacenId = Convert.ToInt32(If(cmd.ExecuteScalar(), 0))
        End Using
        If almacenId <= 0 Then Return Nothing
        ' When no remote site owns the warehouse, the fill stays local and nothing is queued.
        Dim sitio = OrdenesRemotasPos.SitioRemotoDeAlmacen(cn, tx, almacenId)
        If sitio Is Nothing Then Return Nothing
        Dim recep As New RecepcionSurtidoRemotaDTO With {.SurtidoId = surtidoId}
        ' Every line of the fill with its current cantidad_referenciada, identified by the fill's
        ' own line ids.
        Using det As New NpgsqlCommand("SELECT id, cantidad_referenciada FROM ven_documentos_detalle WHERE documento_id=@d", cn, tx)
            det.Parameters.AddWithValue("@d", surtidoId)
            Using r = det.ExecuteReader()
                While r.Read() : recep.Lineas.Add(New LineaRecepcionRemotaDTO With {.DetalleId = r.GetInt64(0), .Referenciada = r.GetDecimal(1)}) : End While
            End Using
        End Using
        ' Queued in the caller's transaction under "rec-<recepcionId>"; the returned site id lets
        ' the caller wake it later.
        SincronizacionPos.EncolarPush(cn, tx, sitio.Id, PushRecepcion, "rec-" & recepcionId, JsonSerializer.Serialize(recep))
        Return sitio.Id
    End Function

    ''' <summary>
    ''' SUCURSAL: aplica la recepcion de "que surtio el traspaso". Sube la cantidad_referenciada (nunca baja).
    ''' </summary>
    Public Sub AplicarRecepcion(payload As String)
        Dim recep = JsonSerializer.Deserialize(Of RecepcionSurtidoRemotaDTO)(payload, _json)
        ' A null payload or a non-positive fill id throws before any connection is opened.
        If recep Is Nothing OrElse recep.SurtidoId <= 0 Then Throw New InvalidOperationException("Recepcion de traspaso vacia.")
        ' Own connection with no transaction, so each line update stands alone; applying the same
        ' payload again changes nothing because values only rise.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            For Each ln In recep.Lineas
                ' Example with cantidad 10 and current 4: incoming 7 stores 7, 12 stores 10, 3
                ' keeps 4. Matching documento_id too means a line id from another document updates
                ' nothing.
                Using c As New NpgsqlCommand("UPDATE ven_documentos_detalle SET cantidad_referenciada = LEAST(cantidad, GREATEST(cantidad_referenciada, @r)) WHERE id=@i AND documento_id=@d", cn)
                    c.Parameters.AddWithValue("@r", ln.Referenciada)
                    c.Parameters.AddWithValue("@i", ln.DetalleId)
                    c.Parameters.AddWithValue("@d", recep.SurtidoId)
                    c.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' SUCURSAL SURTIDORA: aplica la solicitud exacta (mismo pactado y misma linea). Idempotente por id.
    ''' Sin limites ni reservas.
    ''' </summary>
    Public Sub Aplicar(payload As String)
        Dim dto = JsonSerializer.Deserialize(Of SolicitudTraspasoRemotaDTO)(payload, _json)
        If dto Is Nothing OrElse dto.DocumentoId <= 0 Then Throw New InvalidOperationException("Solicitud de traspaso vacia.")
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Checked before any write, so the central never stores a copy of its own request.
            If EsCentral(cn, Nothing) Then Throw New InvalidOperationException("El central no recibe solicitudes de si mismo.")
            ' Branch, warehouse, header and lines go in one transaction; any error rolls back
            ' everything and rethrows.
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    ' Sucursal y almacen traen su identidad del central en el JSON; si el registro aun no
                    ' existe, se anota inactivo con esa misma identidad.
                    Using m As New NpgsqlCommand("INSERT INTO sis_sucursales (id, nombre, codigo, activo) VALUES (@i, @n, @c, FALSE) ON CONFLICT (id) DO NOTHING", cn, tx)
                        m.Parameters.AddWithValue("@i", dto.SucursalId)
                        ' A blank name falls back to "Sucursal 7" for id 7, with code "MS-7"; an
                        ' existing row with that id is left untouched.
                        m.Parameters.AddWithValue("@n", If(String.IsNullOrWhiteSpace(dto.SucursalNombre), "Sucursal " & dto.SucursalId, dto.SucursalNombre))
                        m.Parameters.AddWithValue("@c", "MS-" & dto.SucursalId)
                        m.ExecuteNonQuery()
                    End Using
                    ' Warehouse 0 means none, so no placeholder is made; with no conflict target,
                    ' any unique conflict skips the insert.
                    If dto.AlmacenId > 0 Then
                        Using am As New NpgsqlCommand("INSERT INTO cat_almacenes (id, sucursal_id, codigo, nombre, activo) VALUES (@i, @s, @c, @n, FALSE) ON CONFLICT DO NOTHING", cn, tx)
                            am.Parameters.AddWithValue("@i", dto.AlmacenId)
                            am.Parameters.AddWithValue("@s", dto.SucursalId)
                            am.Parameters.AddWithValue("@c", "MS-ALM-" & dto.AlmacenId)
                            am.Parameters.AddWithValue("@n", If(String.IsNullOrWhiteSpace(dto.AlmacenNombre), "Almacen " & dto.AlmacenId, dto.AlmacenNombre))
                            am.ExecuteNonQuery()
                        End Using
                    End If
                    ' The document type is resolved locally by its code, not taken as an id from
                    ' the payload.
                    Dim tipoDocId = MotorDocumentosPos.ObtenerTipoDocumento(cn, dto.TipoDocumentoCodigo, tx).Id
                    Dim usuarioId As Integer
                    ' Picks the first active user, where a null activo counts as active,
                    ' preferring the login "admin" in any case and then the lowest id.
                    Using u As New NpgsqlCommand("SELECT id FROM sis_usuarios WHERE COALESCE(activo,true) ORDER BY (lower(usuario)='admin') DESC, id LIMIT 1", cn, tx)
                        usuarioId = Convert.ToInt32(u.ExecuteScalar())
                    End Using
                    Dim monedaId = CajaPos.ObtenerMonedaPredeterminadaId(cn, tx)

                    Using cab As New NpgsqlCommand("
INSERT INTO ven_documentos (id, uid, tipo_documento_id, sucursal_id, almacen_id, folio, serie, fecha, traspaso_rama, usuario_id, moneda_id, estatus, observaciones)
VALUES (@id, COALESCE(@uid, gen_random_uuid()), @t, @suc, @alm, @fol, @ser, @fec, @rama, @usr, @mon, @est, @obs)
ON CONFLICT (id) DO UPDATE SET estatus = EXCLUDED.estatus, observaciones = EXCLUDED.observaciones, uid = COALESCE(@uid, ven_documentos.uid), updated_at = CURRENT_TIMESTAMP", cn, tx)
                        ' A new header keeps the central's id. On conflict only estatus,
                        ' observaciones, uid (kept when the incoming one is null) and updated_at
                        ' change; folio, serie, fecha and the rest stay as first stored.
                        cab.Parameters.AddWithValue("@id", dto.DocumentoId)
                        ' Typed as Uuid so a DBNull still has a type for the COALESCE.
                        cab.Parameters.Add(New NpgsqlParameter("@uid", NpgsqlTypes.NpgsqlDbType.Uuid) With {.Value = If(dto.DocumentoUid.HasValue, CType(dto.DocumentoUid.Value, Object), DBNull.Value)})
                        cab.Parameters.AddWithValue("@t", tipoDocId)
                        cab.Parameters.AddWithValue("@suc", dto.SucursalId)
                        ' Warehouse 0 is stored as NULL, matching how Armar encoded it.
                        cab.Parameters.Add(New NpgsqlParameter("@alm", NpgsqlTypes.NpgsqlDbType.Integer) With {.Value = If(dto.AlmacenId > 0, CType(dto.AlmacenId, Object), DBNull.Value)})
                        cab.Parameters.AddWithValue("@fol", dto.Folio)
                        cab.Parameters.AddWithValue("@ser", dto.Serie)
                        cab.Parameters.AddWithValue("@fec", dto.Fecha)
                        cab.Parameters.AddWithValue("@rama", dto.Rama)
                        cab.Parameters.AddWithValue("@usr", usuarioId)
                        cab.Parameters.AddWithValue("@mon", monedaId)
                        cab.Parameters.AddWithValue("@est", dto.Estatus)
                        ' Blank observations are stored as NULL.
                        cab.Parameters.AddWithValue("@obs", If(String.IsNullOrWhiteSpace(dto.Observaciones), CType(DBNull.Value, Object), dto.Observaciones))
                        cab.ExecuteNonQuery()
                    End Using

                    For Each ln In dto.Lineas
                        Dim articuloId As Integer
                        ' The first branch matches the central article id and the second the code;
                        ' LIMIT 1 takes one row from the combined result.
                        Using cmdArticulo As New NpgsqlCommand("SELECT id FROM cat_articulos WHERE id=@i UNION ALL SELECT id FROM cat_articulos WHERE codigo=@c LIMIT 1", cn, tx)
                            cmdArticulo.Parameters.AddWithValue("@i", ln.ArticuloId)
                            cmdArticulo.Parameters.AddWithValue("@c", If(ln.Codigo, ""))
                            Dim v = cmdArticulo.ExecuteScalar()
                            ' A line whose article is missing aborts and rolls back the whole
                            ' request.
                            If v Is Nothing OrElse IsDBNull(v) Then Throw New InvalidOperationException("El articulo " & ln.Codigo & " no ha bajado a esta caja (catalogo).")
                            articuloId = Convert.ToInt32(v)
                        End Using
                        Using d As New NpgsqlCommand("
INSERT INTO ven_documentos_detalle (id, uid, documento_id, renglon, articulo_id, codigo_articulo, descripcion_articulo, almacen_id, unidad_id, factor_conversion, cantidad, cantidad_referenciada, precio_unitario, importe_neto, total_linea)
VALUES (@id, COALESCE(@uid, gen_random_uuid()), @doc, @ren, @art, @cod, @desc, @alm, @uni, @fac, @cant, @ref, 0, 0, 0)
ON CONFLICT (id) DO UPDATE SET cantidad = EXCLUDED.cantidad, uid = COALESCE(@uid, ven_documentos_detalle.uid),
       cantidad_referenciada = GREATEST(ven_documentos_detalle.cantidad_referenciada, EXCLUDED.cantidad_referenciada)", cn, tx)
                            ' Upsert by line id: a new line gets zero prices, while an existing
                            ' one takes the new cantidad and only raises cantidad_referenciada
                            ' (local 5 and incoming 3 keeps 5).
                            d.Parameters.AddWithValue("@id", ln.DetalleId)
                            d.Parameters.Add(New NpgsqlParameter("@uid", NpgsqlTypes.NpgsqlDbType.Uuid) With {.Value = If(ln.DetalleUid.HasValue, CType(ln.DetalleUid.Value, Object), DBNull.Value)})
                            d.Parameters.AddWithValue("@doc", dto.DocumentoId)
                            d.Parameters.AddWithValue("@ren", ln.Renglon)
                            d.Parameters.AddWithValue("@art", articuloId)
                            d.Parameters.AddWithValue("@cod", ln.Codigo)
                            d.Parameters.AddWithValue("@desc", ln.Descripcion)
                            ' Each line uses the header's warehouse, NULL when it is 0.
                            d.Parameters.Add(New NpgsqlParameter("@alm", NpgsqlTypes.NpgsqlDbType.Integer) With {.Value = If(dto.AlmacenId > 0, CType(dto.AlmacenId, Object), DBNull.Value)})
                            d.Parameters.Add(New NpgsqlParameter("@uni", NpgsqlTypes.NpgsqlDbType.Integer) With {.Value = If(ln.UnidadId.HasValue, CType(ln.UnidadId.Value, Object), DBNull.Value)})
                            ' Typed as Numeric so a null factor can be passed as DBNull.
                            d.Parameters.Add(New NpgsqlParameter("@fac", NpgsqlTypes.NpgsqlDbType.Numeric) With {.Value = If(ln.Factor.HasValue, CType(ln.Factor.Value, Object), DBNull.Value)})
                            d.Parameters.AddWithValue("@cant", ln.Cantidad)
                            d.Parameters.AddWithValue("@ref", ln.Referenciada)
                            d.ExecuteNonQuery()
                        End Using
                    Next
                    ' Commits only after every line is written.
                    tx.Commit()
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' SURTIDOR: sube en cada linea de la solicitud lo ya surtido por las ordenes derivadas
    ''' (cantidad_referenciada; nunca baja ni pasa de la cantidad).
    ''' </summary>
    Public Sub AsentarConsumo(cn As NpgsqlConnection, lineas As IEnumerable(Of LineaOrdenRemotaDTO))

        ' Runs on the caller's connection with no transaction; order lines not tied to a request
        ' line (id 0 or less) are skipped.
        For Each ln In lineas
            If ln.SolicitudDetalleId <= 0 Then Continue For

            ' Same raise-and-cap rule, matched by line id alone: cantidad 10 and current 6 with 8
            ' gives 8, with 15 gives 10, and with 4 keeps 6.
            Using s As New NpgsqlCommand("UPDATE ven_documentos_detalle SET cantidad_referenciada = LEAST(cantidad, GREATEST(cantidad_referenciada, @r)) WHERE id=@i", cn)
                s.Parameters.AddWithValue("@r", ln.SolicitudReferenciada)
                s.Parameters.AddWithValue("@i", ln.SolicitudDetalleId)
                s.ExecuteNonQuery()
            End Using
        Next

    End Sub
End Module
