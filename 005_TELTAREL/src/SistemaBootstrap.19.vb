Imports Npgsql
Imports System.Text.Json

Partial Public Module SistemaBootstrap
End Module

#Region "Solicitudes de autorización (delivery en la siguiente sincronización)"

''' <summary>DTO del intercambio de solicitudes de autorización por la
''' sync-api: solo lleva lo que el otro lado necesita guardar. El Uid es la
''' clave, pues el id entero no sirve: varios sitios pueden tener el mismo.</summary>
Public Class SolicitudSubidaDTO
    ''' <summary>
    ''' The Uid matches the same request across sites. An empty Uid is rejected on the central.
    ''' </summary>
    Public Property Uid As String = ""
    Public Property SucursalId As Integer
    Public Property UsuarioSolicitoId As Integer
    Public Property UsuarioSolicitoNombre As String = ""
    Public Property TipoOperacionCodigo As String = ""
    Public Property Motivo As String = ""
    Public Property Entidad As String
    Public Property EntidadId As String
    Public Property ValorOriginal As String
    Public Property ValorNuevo As String
    Public Property Detalle As String
    Public Property Estado As String = "PENDIENTE"
    Public Property Clave As String
    ''' <summary>
    ''' Null while the request is still PENDIENTE; on the central an id unknown there is stored
    ''' as NULL.
    ''' </summary>
    Public Property UsuarioResolvioId As Integer?
End Class

''' <summary>Sobre con el que el sitio manda sus solicitudes a la sync-api</summary>
Public Class SobreSolicitudesDTO
    Public Property Codigo As String = ""
    Public Property Token As String = ""
    Public Property Version As String = ""
    Public Property Solicitudes As New List(Of SolicitudSubidaDTO)
End Class

''' <summary>Respuesta de la sync-api al mandar solicitudes:
''' cuáles quedaron en el central y por qué fallaron las demás</summary>
Public Class ResultadoSolicitudesDTO
    Public Property Aceptadas As New List(Of String)
    Public Property Errores As New Dictionary(Of String, String)
End Class

''' <summary>Resolución de una solicitud de autorización que baja del
''' central a la caja que la pidió; viaja en push (AUTORIZACION_RESUELTA)</summary>
Public Class ResolucionAutorizacionDTO
    Public Property Uid As String = ""
    Public Property Estado As String = ""
    Public Property Clave As String
    Public Property UsuarioResolvioId As Integer
    Public Property UsuarioResolvioNombre As String = ""
    Public Property Detalle As String
End Class

''' <summary>Operaciones de las solicitudes de autorización en el central
''' y su vuelta a casa.
''' Una caja pide la autorización (queda PENDIENTE local y una copia sube
''' al central por la sync-api); cuando se resuelve en el central, la
''' resolución se empuja de vuelta al sitio que la pidió vía push
''' AUTORIZACION_RESUELTA.</summary>
Public Module SolicitudesAlCentralPos

    ''' <summary>
    ''' The push type must be the same on the central that sends it and the store that handles
    ''' it.
    ''' </summary>
    Public Const PushResuelta As String = "AUTORIZACION_RESUELTA" ' resolución que viaja del central a la caja que pidió

    ' ====== CAJA ======

    ''' <summary>Solicitudes propias pendientes de subir al central:
    ''' no tienen sitio_origen_id (son nuestras, no espejos) y no han subido (con backoff)</summary>
    Public Function PendientesDeSubir(Optional maximo As Integer = 50) As List(Of SolicitudSubidaDTO)
        Dim lista As New List(Of SolicitudSubidaDTO)
        Using cx = Conexion.ObtenerConexion()
            cx.Open()
            ' Only rows created here (sitio_origen_id IS NULL) that have not been accepted yet
            ' and whose back-off has expired are sent. Rows older than 2 days are never sent,
            ' even if still unsent. The reader indices below must follow this column order.
            Using cmd As New NpgsqlCommand("SELECT s.uid, s.sucursal_id, s.usuario_solicito_id, COALESCE(s.usuario_solicito_nombre, us.nombre, ''),
       s.tipo_operacion_codigo, s.motivo, s.entidad, s.entidad_id, s.valor_original, s.valor_nuevo, s.detalle, s.estado, s.clave::text, s.usuario_resolvio_id
FROM sis_solicitudes_autorizacion s
LEFT JOIN sis_usuarios us ON us.id = s.usuario_solicito_id
WHERE s.uid IS NOT NULL AND s.sitio_origen_id IS NULL AND s.subida_en IS NULL
  AND (s.subida_proximo IS NULL OR s.subida_proximo <= NOW()) AND s.fecha_solicitud > NOW() - INTERVAL '2 days'
  AND s.estado IN ('PENDIENTE','APROBADA','RECHAZADA','USADA')
ORDER BY s.id LIMIT @m", cx)
                ' Ordering by id and capping at maximo sends the oldest first in batches, so a
                ' long backlog drains over several passes.
                cmd.Parameters.AddWithValue("@m", maximo)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        lista.Add(New SolicitudSubidaDTO With {
                        .Uid = rd.GetString(0),
                        .SucursalId = rd.GetInt32(1),
                        .UsuarioSolicitoId = rd.GetInt32(2),
                        .UsuarioSolicitoNombre = rd.GetString(3),
                        .TipoOperacionCodigo = rd.GetString(4),
                        .Motivo = rd.GetString(5),
                        .Entidad = If(rd.IsDBNull(6), Nothing, rd.GetString(6)),
                        .EntidadId = If(rd.IsDBNull(7), Nothing, rd.GetString(7)),
                        .ValorOriginal = If(rd.IsDBNull(8), Nothing, rd.GetString(8)),
                        .ValorNuevo = If(rd.IsDBNull(9), Nothing, rd.GetString(9)),
                        .Detalle = If(rd.IsDBNull(10), Nothing, rd.GetString(10)),
                        .Estado = rd.GetString(11),
                        .Clave = If(rd.IsDBNull(12), Nothing, rd.GetString(12)),
                        .UsuarioResolvioId = If(rd.IsDBNull(13), CType(Nothing, Integer?), rd.GetInt32(13))
                    })
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Las solicitudes entregadas al central no subieron:
    ''' las suelta para reintentar; el retraso se alarga con cada intento, así
    ''' una caja sin central no derrocha conexión.</summary>
    Public Sub MarcarFallo(uids As IEnumerable(Of String))
        ' If this update fails, subida_proximo stays as it was, so the rows can be picked
        ' again on the next pass without waiting.
        Try ' el backoff es cortesía para el central: si falla, no endurece el reintento
            Dim lista = uids.ToArray()
            If lista.Length = 0 Then Return
            Using cx = Conexion.ObtenerConexion()
                cx.Open()
                Using cmd As New NpgsqlCommand("UPDATE sis_solicitudes_autorizacion
SET subida_intentos = LEAST(subida_intentos + 1, 12),
    subida_proximo = NOW() + (INTERVAL '1 minute' * LEAST(POWER(2, LEAST(subida_intentos, 6))::int, 60))
WHERE uid = ANY(@u) AND subida_en IS NULL", cx)
                    cmd.Parameters.AddWithValue("@u", lista)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>Las solicitudes aceptadas por el central se marcan subidas
    ''' (subida_en) y se limpia el backoff (idempotente: solo toca las que
    ''' aún no estaban marcadas).</summary>
    Public Sub MarcarSubidas(uids As IEnumerable(Of String))
        ' The IN list is built once here. An empty list returns early and never opens a
        ' connection.
        Dim lista = uids.ToArray()
        If lista.Length = 0 Then Return
        Using cx = Conexion.ObtenerConexion()
            cx.Open()
            ' subida_en IS NULL keeps the first acceptance time when the same uid is confirmed
            ' twice, and clears the back-off so a later failure starts again from 1 minute.
            Using cmd As New NpgsqlCommand("UPDATE sis_solicitudes_autorizacion SET subida_en = NOW(), subida_intentos = 0, subida_proximo = NULL WHERE uid = ANY(@u) AND subida_en IS NULL", cx)
                cmd.Parameters.AddWithValue("@u", lista)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Aterriza en la caja la resolución que el central mandó
    ''' por push (AUTORIZACION_RESUELTA): marca la solicitud PENDIENTE como
    ''' APROBADA/RECHAZADA y avisa a la pantalla en vivo.
    ''' La solicitud y el supervisor deben existir ya aquí; si no, lanza
    ''' para reintentar.</summary>
    Public Sub AterrizarResolucion(payload As String)
        ' Case-insensitive names so the payload is read whatever casing the sender used. A
        ' missing or empty Uid is rejected below.
        Dim r = JsonSerializer.Deserialize(Of ResolucionAutorizacionDTO)(payload, New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
        ' Payload viene vacia, sin json, algo paso.
        If r Is Nothing OrElse String.IsNullOrEmpty(r.Uid) Then
            Throw New InvalidOperationException("La resolucion de autorizacion viene vacia.")
        End If
        If r.Estado <> "APROBADA" AndAlso r.Estado <> "RECHAZADA" Then
            Throw New InvalidOperationException("Estado de resolucion desconocido: " & r.Estado)
        End If

        Using cx = Conexion.ObtenerConexion()
            cx.Open()
            ' The signing supervisor must exist in this store's users before the update.
            ' Throwing lets the push be retried after users are synced. UsuarioResolvioId is 0
            ' when the payload omits it.
            Dim supervisorExiste As Boolean
            Using cs As New NpgsqlCommand("SELECT EXISTS(SELECT 1 FROM sis_usuarios WHERE id=@u)", cx)
                cs.Parameters.AddWithValue("@u", r.UsuarioResolvioId)
                supervisorExiste = Convert.ToBoolean(cs.ExecuteScalar())
            End Using
            If Not supervisorExiste Then
                Throw New InvalidOperationException("El supervisor " & r.UsuarioResolvioNombre & " (id " & CStr(r.UsuarioResolvioId) & ") no existe en esta caja: sincroniza los usuarios para que su autorizacion pueda firmarse.")
            End If

            ' Only the store's own row is resolved, never a copy that came from another site.
            ' Throwing when it is missing makes the push be retried.
            Dim esLocal As Boolean
            Using c0 As New NpgsqlCommand("SELECT EXISTS(SELECT 1 FROM sis_solicitudes_autorizacion WHERE uid=@uid AND sitio_origen_id IS NULL)", cx)
                c0.Parameters.AddWithValue("@uid", r.Uid)
                esLocal = Convert.ToBoolean(c0.ExecuteScalar())
            End Using
            If Not esLocal Then
                Throw New InvalidOperationException("La solicitud " & r.Uid & " no existe en esta caja.")
            End If

            ' subida_en is filled if still empty: the central already holds this request, so
            ' it is no longer sent. An update that matches no row, because the request is
            ' already resolved, is not an error.
            Using cmd As New NpgsqlCommand("UPDATE sis_solicitudes_autorizacion
SET estado=@e, clave=@c::citext, usuario_resolvio_id=@ur, fecha_resolucion=NOW(), detalle=COALESCE(@d, detalle), subida_en=COALESCE(subida_en, NOW())
WHERE uid=@uid AND sitio_origen_id IS NULL AND estado='PENDIENTE'", cx)

                ' El WHERE PENDIENTE hace la resolucion idempotente: un push repetido no toca una ya resuelta
                cmd.Parameters.AddWithValue("@e", r.Estado)
                ' An empty key is stored as NULL, not as an empty string.
                cmd.Parameters.AddWithValue("@c", If(Not String.IsNullOrEmpty(r.Clave), r.Clave, CObj(DBNull.Value)))
                cmd.Parameters.AddWithValue("@ur", r.UsuarioResolvioId)
                cmd.Parameters.AddWithValue("@d", If(Not String.IsNullOrEmpty(r.Detalle), r.Detalle, CObj(DBNull.Value)))
                cmd.Parameters.AddWithValue("@uid", r.Uid)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' Runs even when the update changed nothing, so the screen is refreshed for a repeated
        ' push too.
        SolicitudesAutorizacionPos.AvisarCambio()
    End Sub

    ' ====== CENTRAL ======

    ''' <summary>Inserta en el central una solicitud entregada por un sitio.
    ''' Si la sucursal no existe aquí o no es de ese sitio, lanza.
    ''' Idempotente por uid. Devuelve si la insertó.</summary>
    Public Function RecibirDelSitio(sitioId As Integer, s As SolicitudSubidaDTO) As Boolean
        If s Is Nothing OrElse String.IsNullOrEmpty(s.Uid) Then Throw New InvalidOperationException("Solicitud sin uid.")
        Dim insertada As Boolean
        Using cx = Conexion.ObtenerConexion()
            cx.Open()
            ' The insert below falls back to the lowest user id when the requesting user is
            ' unknown. With no users at all that fallback is NULL, so this check rejects it
            ' first. It runs outside the transaction.
            Using cf As New NpgsqlCommand("SELECT NOT EXISTS(SELECT 1 FROM sis_sucursales WHERE id=@su) OR NOT EXISTS(SELECT 1 FROM sis_usuarios)", cx)
                cf.Parameters.AddWithValue("@su", s.SucursalId)
                If Convert.ToBoolean(cf.ExecuteScalar()) Then _
                Throw New InvalidOperationException("La sucursal " & CStr(s.SucursalId) & " no existe en el central (o no hay usuarios): sincroniza el catalogo.")
            End Using

            ' Throwing before Commit leaves the transaction uncommitted, so nothing from this
            ' request is kept.
            Using tx = cx.BeginTransaction()
                ' Stops a site from filing requests under a branch linked to another site.
                Using cp As New NpgsqlCommand("SELECT EXISTS(SELECT 1 FROM sync_sitio_sucursales WHERE sitio_id=@si AND sucursal_id=@su)", cx, tx)
                    cp.Parameters.AddWithValue("@si", sitioId)
                    cp.Parameters.AddWithValue("@su", s.SucursalId)
                    If Not Convert.ToBoolean(cp.ExecuteScalar()) Then
                        Throw New InvalidOperationException("La sucursal " & CStr(s.SucursalId) & " no es de este sitio.")
                    End If
                End Using

                Dim estadoInicial As String = If(s.Estado = "PENDIENTE", "PENDIENTE", s.Estado)
                ' An unknown resolving user becomes NULL rather than failing the insert.
                ' fecha_resolucion is set only when the request arrives already resolved. ON
                ' CONFLICT must match a partial unique index on uid for this to compile.
                Using cmd As New NpgsqlCommand("INSERT INTO sis_solicitudes_autorizacion
(usuario_solicito_id, sucursal_id, tipo_operacion_codigo, motivo, entidad, entidad_id, valor_original, valor_nuevo, detalle,
 uid, sitio_origen_id, usuario_solicito_nombre, estado, clave, usuario_resolvio_id, fecha_resolucion, subida_en)
VALUES (COALESCE((SELECT id FROM sis_usuarios WHERE id=@us), (SELECT MIN(id) FROM sis_usuarios)), @suc, @tipo, @m, @e, @eid, @vo, @vn, @d,
        @uid, @si, @un, @est, @cl::citext, (SELECT id FROM sis_usuarios WHERE id=@ur), CASE WHEN @est='PENDIENTE' THEN NULL ELSE NOW() END, NOW())
ON CONFLICT (uid) WHERE uid IS NOT NULL DO NOTHING", cx, tx)
                    cmd.Parameters.AddWithValue("@us", s.UsuarioSolicitoId)
                    cmd.Parameters.AddWithValue("@suc", s.SucursalId)
                    cmd.Parameters.AddWithValue("@tipo", s.TipoOperacionCodigo)
                    cmd.Parameters.AddWithValue("@m", s.Motivo)
                    cmd.Parameters.AddWithValue("@e", If(Not String.IsNullOrEmpty(s.Entidad), s.Entidad, CObj(DBNull.Value)))
                    cmd.Parameters.AddWithValue("@eid", If(Not String.IsNullOrEmpty(s.EntidadId), s.EntidadId, CObj(DBNull.Value)))
                    cmd.Parameters.AddWithValue("@vo", If(Not String.IsNullOrEmpty(s.ValorOriginal), s.ValorOriginal, CObj(DBNull.Value)))
                    cmd.Parameters.AddWithValue("@vn", If(Not String.IsNullOrEmpty(s.ValorNuevo), s.ValorNuevo, CObj(DBNull.Value)))
                    cmd.Parameters.AddWithValue("@d", If(Not String.IsNullOrEmpty(s.Detalle), s.Detalle, CObj(DBNull.Value)))
                    cmd.Parameters.AddWithValue("@uid", s.Uid)
                    cmd.Parameters.AddWithValue("@si", sitioId)
                    cmd.Parameters.AddWithValue("@un", If(Not String.IsNullOrEmpty(s.UsuarioSolicitoNombre), s.UsuarioSolicitoNombre, CObj(DBNull.Value)))
                    cmd.Parameters.AddWithValue("@est", estadoInicial)
                    cmd.Parameters.AddWithValue("@cl", If(Not String.IsNullOrEmpty(s.Clave), s.Clave, CObj(DBNull.Value)))
                    cmd.Parameters.AddWithValue("@ur", If(s.UsuarioResolvioId.HasValue, CObj(s.UsuarioResolvioId.Value), CObj(DBNull.Value)))
                    ' False means the uid was already present, which the caller can still
                    ' treat as received.
                    insertada = (cmd.ExecuteNonQuery() > 0)
                End Using
                ' Ya existía y llega resuelta: se resuelve la copia que seguía PENDIENTE
                If Not insertada AndAlso s.Estado <> "PENDIENTE" Then
                    Using c2 As New NpgsqlCommand("UPDATE sis_solicitudes_autorizacion
SET estado=@est, clave=@cl::citext, usuario_resolvio_id=(SELECT id FROM sis_usuarios WHERE id=@ur), fecha_resolucion=NOW()
WHERE uid=@uid AND sitio_origen_id=@si AND estado='PENDIENTE'", cx, tx)
                        c2.Parameters.AddWithValue("@est", s.Estado)
                        c2.Parameters.AddWithValue("@cl", If(Not String.IsNullOrEmpty(s.Clave), s.Clave, CObj(DBNull.Value)))
                        c2.Parameters.AddWithValue("@ur", If(s.UsuarioResolvioId.HasValue, CObj(s.UsuarioResolvioId.Value), CObj(DBNull.Value)))
                        c2.Parameters.AddWithValue("@uid", s.Uid)
                        c2.Parameters.AddWithValue("@si", sitioId)
                        c2.ExecuteNonQuery()
                    End Using
                End If
                tx.Commit()
            End Using
        End Using
        ' Runs whether or not a row was inserted.
        SolicitudesAutorizacionPos.AvisarCambio()
        Return insertada
    End Function

    ''' <summary>Encola el push de la resolución hacia el sitio que originó
    ''' la solicitud y despierta su envío. Si la solicitud es local, no tiene
    ''' uid o no está resuelta, no hace nada.</summary>
    Public Sub EmpujarResolucion(solicitudId As Long)
        Dim sitioId As Integer = 0
        Dim dto As New ResolucionAutorizacionDTO
        Using cx = Conexion.ObtenerConexion()
            cx.Open()
            Using cmd As New NpgsqlCommand("SELECT s.sitio_origen_id, s.uid, s.estado, s.clave::text, COALESCE(s.usuario_resolvio_id,0), COALESCE(u.nombre,''), s.detalle
FROM sis_solicitudes_autorizacion s LEFT JOIN sis_usuarios u ON u.id = s.usuario_resolvio_id
WHERE s.id=@id AND s.sitio_origen_id IS NOT NULL AND s.uid IS NOT NULL AND s.estado IN ('APROBADA','RECHAZADA')", cx)
                cmd.Parameters.AddWithValue("@id", solicitudId)
                Using rd = cmd.ExecuteReader()
                    ' Leaving here disposes the reader, command and connection; nothing is
                    ' queued.
                    If Not rd.Read Then Exit Sub  ' local, espejo sin uid o no resuelta: no hay nada que mandar
                    sitioId = rd.GetInt32(0)
                    dto.Uid = rd.GetString(1)
                    dto.Estado = rd.GetString(2)
                    dto.Clave = If(rd.IsDBNull(3), Nothing, rd.GetString(3))
                    ' 0 when the row has no resolving user, because of the COALESCE in the
                    ' query.
                    dto.UsuarioResolvioId = rd.GetInt32(4)
                    dto.UsuarioResolvioNombre = rd.GetString(5)
                    dto.Detalle = If(rd.IsDBNull(6), Nothing, rd.GetString(6))
                End Using
            End Using
        End Using
        ' The push is queued before waking the site, so the wake-up finds it waiting.
        SincronizacionPos.EncolarPush(sitioId, PushResuelta, dto.Uid, JsonSerializer.Serialize(dto))
        ' Not awaited: the caller does not wait for delivery, and an exception inside it is
        ' not seen here.
        Task.Run(Sub() SincronizacionPos.DespertarSitio(sitioId))
    End Sub
End Module

#End Region
