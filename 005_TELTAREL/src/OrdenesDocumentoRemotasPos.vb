' Lets the central site order a remote site to cancel or return one of its sales documents, and
' lets the remote site carry that order out. On the central side, Encolar checks the request and
' finds the owning site through SitioDeDocumento. It then writes a row in sync_ordenes_documento
' and queues the JSON order with SincronizacionPos.EncolarPush, both in one transaction, and wakes
' the site. On the remote side, Aplicar runs the cancellation or return and answers
' "docRes|mensaje". The central records that answer with MarcarAplicadas or a failure with
' MarcarError, and Reenviar moves an ERROR order and its push row back to pending. Every step
' matches orders by their uid.
Imports Npgsql
Imports System.Text.Json

''' <summary>
''' Cancelar y devolver DOCUMENTOS de un sitio remoto DESDE EL CENTRAL. La orden
''' de cancelacion/devolucion se encola de salida y el sitio la aplica a su
''' documento (DocumentosPos.CancelarVenta / DevolucionesPos.RegistrarDevolucion).
''' El sitio manda el resultado de vuelta y el central lo cruza por el uid de la orden.
''' </summary>
Public Module OrdenesDocumentoRemotasPos

    ''' <summary>
    ''' These two strings are also the push type given to EncolarPush, and Reenviar repeats them as
    ''' literals in its SQL, so changing one here means changing it there too.
    ''' </summary>
    Public Const TipoCancelar As String = "CANCELAR_DOCUMENTO"
    Public Const TipoDevolver As String = "DEVOLUCION_DOCUMENTO"

    ''' <summary>
    ''' Case-insensitive property matching lets Aplicar read the payload whatever casing the
    ''' central's serializer used for the names.
    ''' </summary>
    Private ReadOnly _json As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}

    ''' <summary>
    ''' The comparison ignores case, and a Nothing tipo gives False.
    ''' </summary>
    Public Function EsTipo(tipo As String) As Boolean
        Return String.Equals(tipo, TipoCancelar, StringComparison.OrdinalIgnoreCase) _
           OrElse String.Equals(tipo, TipoDevolver, StringComparison.OrdinalIgnoreCase)
    End Function

    ' =====================================================================
    '  CENTRAL: en que sitio remoto vive el documento.
    ' =====================================================================

    ''' <summary>
    ''' El sitio remoto dueno del documento (por la sucursal del documento).
    ''' Solo aplica si este sitio es el central. Nothing = el documento no es
    ''' de un sitio remoto.
    ''' </summary>
    Public Function SitioDeDocumento(cn As NpgsqlConnection, tx As NpgsqlTransaction, ByVal documentoId As Long) As OrdenesRemotasPos.SitioDueno
        ' A row comes back only when the local site is the central (the EXISTS test) and the
        ' document's branch is linked to a non-local site. If that branch is linked to several
        ' sites, the lowest site id wins, and a blank name falls back to the site code.
        Using cm As New NpgsqlCommand("
SELECT s.id, s.codigo::text, COALESCE(NULLIF(s.nombre,''), s.codigo::text)
  FROM ven_documentos d
  JOIN sync_sitio_sucursales ss ON ss.sucursal_id = d.sucursal_id
  JOIN sync_sitios s ON s.id = ss.sitio_id AND NOT s.es_local
 WHERE d.id = @d
   AND EXISTS (SELECT 1 FROM sync_sitios l WHERE l.es_local AND l.es_central)
 ORDER BY s.id LIMIT 1", cn, tx)
            cm.Parameters.AddWithValue("@d", documentoId)
            Using rd = cm.ExecuteReader()
                If rd.Read() Then
                    Return New OrdenesRemotasPos.SitioDueno() With {.Id = rd.GetInt32(0), .Codigo = rd.GetString(1), .Nombre = rd.GetString(2)}
                End If
            End Using
        End Using
        ' Reached when the document does not exist, its branch has no remote site, or this site is
        ' not the central.
        Return Nothing
    End Function

    ''' <summary>
    ''' El CENTRAL ordena cancelar / devolver el documento documentoId en su
    ''' sitio remoto: la orden se encola para el sitio. Lineas solo si es
    ''' devolucion. Devuelve el uid de la orden.
    ''' </summary>
    Public Function Encolar(ByVal tipo As String, ByVal documentoId As Long, lineas As List(Of LineaDevolucionDTO),
                            forma As String, motivo As String, ByVal usuarioId As Integer,
                            Optional intentoId As String = Nothing) As String
        ' All argument checks run before any connection is opened, so bad input never starts a
        ' transaction.
        If Not EsTipo(tipo) Then Throw New InvalidOperationException("Tipo de orden desconocido: " & tipo)
        If String.IsNullOrWhiteSpace(motivo) Then Throw New InvalidOperationException("Captura el motivo.")
        ' Uppercasing makes the stored tipo match the constants exactly, e.g.
        ' "devolucion_documento" becomes "DEVOLUCION_DOCUMENTO", which the ENVIADA check and the
        ' push type rely on.
        tipo = tipo.ToUpperInvariant()
        Dim esDevolver = (tipo = TipoDevolver)
        If esDevolver AndAlso (lineas Is Nothing OrElse lineas.Count = 0) Then
            Throw New InvalidOperationException("No hay renglones a devolver.")
        End If
        ' Reusing a caller's attempt id makes a repeated submit produce the same uid, which the ON
        ' CONFLICT below then ignores. Without one, a fresh GUID in "N" format (32 hex digits, no
        ' hyphens) is used.
        Dim uid = OrdenesRemotasPos.NormalizarIntento(intentoId)
        If uid Is Nothing Then uid = Guid.NewGuid().ToString("N")

        Dim sitio As OrdenesRemotasPos.SitioDueno
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    sitio = SitioDeDocumento(cn, tx, documentoId)
                    If sitio Is Nothing Then
                        Throw New InvalidOperationException("El documento " & documentoId & " no es de un sitio remoto: se cancela / devuelve con las pantallas normales.")
                    End If
                    ' Estado y folio actuales del documento.
                    Dim folio = "", estatus = ""
                    ' SitioDeDocumento already joined on this id, so the row exists here; missing
                    ' values come back as empty strings rather than nulls.
                    Using cm As New NpgsqlCommand("SELECT COALESCE(serie,'') || COALESCE(folio::text,''), COALESCE(estatus,'') FROM ven_documentos WHERE id=@d", cn, tx)
                        cm.Parameters.AddWithValue("@d", documentoId)
                        Using rd = cm.ExecuteReader()
                            If rd.Read() Then folio = rd.GetString(0) : estatus = rd.GetString(1)
                        End Using
                    End Using
                    If String.Equals(estatus, "CANCELADO", StringComparison.OrdinalIgnoreCase) Then
                        Throw New InvalidOperationException("El documento " & folio & " ya esta cancelado.")
                    End If
                    ' Solo UNA orden enviada por documento y tipo; una en ERROR
                    ' no bloquea (se reenvia).
                    Using cm As New NpgsqlCommand("SELECT 1 FROM sync_ordenes_documento WHERE documento_id=@d AND tipo=@t AND estado='ENVIADA' AND uid<>@u LIMIT 1", cn, tx)
                        cm.Parameters.AddWithValue("@d", documentoId)
                        cm.Parameters.AddWithValue("@t", tipo)
                        cm.Parameters.AddWithValue("@u", uid)
                        If cm.ExecuteScalar() IsNot Nothing Then
                            Throw New InvalidOperationException("Ya hay una orden enviada para el documento " & folio & " que el sitio no ha aplicado. Espera su resultado (o reenviala si quedo en error).")
                        End If
                    End Using
                    Dim nombreUsuario As String
                    Using cm As New NpgsqlCommand("SELECT COALESCE(nombre,'') FROM sis_usuarios WHERE id=@u", cn, tx)
                        cm.Parameters.AddWithValue("@u", usuarioId)
                        ' A missing user gives Nothing from ExecuteScalar, which Convert.ToString
                        ' turns into an empty string.
                        nombreUsuario = Convert.ToString(cm.ExecuteScalar())
                    End Using
                    ' Only a return carries lines; a cancellation is sent with an empty list. The
                    ' reason is trimmed and cut to 250 characters before it is stored or sent.
                    Dim dto As New OrdenDocumentoRemotaDTO() With {
                        .Uid = uid,
                        .Tipo = tipo,
                        .DocumentoId = documentoId,
                        .Motivo = Left(motivo.Trim(), 250),
                        .Forma = forma,
                        .Lineas = If(esDevolver, lineas, New List(Of LineaDevolucionDTO)()),
                        .CentralUsuarioId = usuarioId,
                        .CentralUsuarioNombre = nombreUsuario
                    }
                    ' For example, cancelling folio A120 of site Norte gives "Cancelar A120 en
                    ' Norte".
                    Dim resumen As String = If(esDevolver, "Devolucion de ", "Cancelar ") & folio & " en " & sitio.Nombre
                    Dim inserto As Boolean
                    Using cm As New NpgsqlCommand("
INSERT INTO sync_ordenes_documento (uid, sitio_id, tipo, documento_id, resumen, motivo, creado_por)
VALUES (@u, @s, @t, @d, @r, @m, @c) ON CONFLICT (uid) DO NOTHING", cn, tx)
                        cm.Parameters.AddWithValue("@u", uid)
                        cm.Parameters.AddWithValue("@s", sitio.Id)
                        cm.Parameters.AddWithValue("@t", tipo)
                        cm.Parameters.AddWithValue("@d", documentoId)
                        cm.Parameters.AddWithValue("@r", Left(resumen, 300))
                        cm.Parameters.AddWithValue("@m", Left(dto.Motivo, 300))
                        ' A user id of zero or less is stored as NULL.
                        cm.Parameters.Add(New NpgsqlParameter("@c", NpgsqlTypes.NpgsqlDbType.Integer) With {.Value = If(usuarioId > 0, CType(usuarioId, Object), DBNull.Value)})
                        ' Zero affected rows means this uid was already recorded by an earlier
                        ' submit.
                        inserto = cm.ExecuteNonQuery() > 0
                    End Using
                    ' The push is queued only for a newly inserted order, so a repeated submit
                    ' does not send the order twice. The transaction still commits and the same
                    ' uid is returned.
                    If inserto Then
                        ' Queuing inside the same transaction means the order row and its push
                        ' either both exist or neither does.
                        SincronizacionPos.EncolarPush(cn, tx, sitio.Id, tipo, uid, JsonSerializer.Serialize(dto))
                    End If
                    tx.Commit()
                Catch
                    ' Any failure undoes every write above before the exception is rethrown
                    ' unchanged.
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
        ' The site is woken only after the commit, so it can see the queued push; this line is
        ' never reached when the transaction failed.
        SincronizacionPos.DespertarSitio(sitio.Id)
        Return uid
    End Function

    ''' <summary>
    ''' Every filter is optional: an empty estado or missing date skips that test, and sitioId 0
    ''' means all sites. At most the 1000 newest orders are returned. The LEFT JOINs still list an
    ''' order whose document or creating user is gone, showing an empty folio or creator.
    ''' </summary>
    Public Function Listar(Optional ByVal estado As String = Nothing, Optional ByVal desde As Date? = Nothing, Optional ByVal hasta As Date? = Nothing, Optional ByVal sitioId As Integer = 0) As List(Of OrdenDocumentoFilaDTO)
        Dim lista As New List(Of OrdenDocumentoFilaDTO)()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cm As New NpgsqlCommand("
SELECT o.uid, o.tipo, COALESCE(NULLIF(s.nombre,''), s.codigo::text), o.documento_id,
       COALESCE(d.serie,'') || COALESCE(d.folio::text,''), o.resumen, o.motivo, o.estado, o.error, o.mensaje_dinero,
       o.documento_resultado_id, COALESCE(u.nombre,''), o.creado_en, o.aplicado_en
  FROM sync_ordenes_documento o
  JOIN sync_sitios s ON s.id = o.sitio_id
  LEFT JOIN ven_documentos d ON d.id = o.documento_id
  LEFT JOIN sis_usuarios u ON u.id = o.creado_por
 WHERE (@e IS NULL OR o.estado = @e)
   AND (@s = 0 OR o.sitio_id = @s)
   AND (@d IS NULL OR o.creado_en >= @d)
   AND (@h IS NULL OR o.creado_en < @h + INTERVAL '1 day')
 ORDER BY o.creado_en DESC, o.id DESC LIMIT 1000", cn)
                ' The status filter is uppercased, so "error" matches rows stored as ERROR.
                cm.Parameters.Add(New NpgsqlParameter("@e", NpgsqlTypes.NpgsqlDbType.Varchar) With {.Value = If(Not String.IsNullOrWhiteSpace(estado), CType(estado.ToUpperInvariant(), Object), DBNull.Value)})
                cm.Parameters.AddWithValue("@s", sitioId)
                ' Both bounds are cut to whole dates, and hasta counts its full day. With desde
                ' and hasta on the same date, rows run from that midnight up to, but not
                ' including, the next midnight.
                cm.Parameters.Add(New NpgsqlParameter("@d", NpgsqlTypes.NpgsqlDbType.Date) With {.Value = If(desde.HasValue, CType(desde.Value.Date, Object), DBNull.Value)})
                cm.Parameters.Add(New NpgsqlParameter("@h", NpgsqlTypes.NpgsqlDbType.Date) With {.Value = If(hasta.HasValue, CType(hasta.Value.Date, Object), DBNull.Value)})
                Using rd = cm.ExecuteReader()
                    While rd.Read()
                        lista.Add(New OrdenDocumentoFilaDTO() With {
                            .Uid = rd.GetString(0), .Tipo = rd.GetString(1), .Sitio = rd.GetString(2),
                            .DocumentoId = rd.GetInt64(3), .Folio = rd.GetString(4), .Resumen = rd.GetString(5),
                            .Motivo = rd.GetString(6), .Estado = rd.GetString(7),
                            .Detalle = If(rd.IsDBNull(8), Nothing, rd.GetString(8)),
                            .MensajeDinero = If(rd.IsDBNull(9), Nothing, rd.GetString(9)),
                            .DocumentoResultadoId = If(rd.IsDBNull(10), CType(Nothing, Long?), rd.GetInt64(10)),
                            .CreadoPor = rd.GetString(11), .CreadoEn = rd.GetDateTime(12),
                            .AplicadoEn = If(rd.IsDBNull(13), CType(Nothing, Date?), rd.GetDateTime(13))
                        })
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Both updates share one transaction. If the push row is missing, the exception leaves the
    ''' transaction uncommitted, so the order's return to ENVIADA is undone when it is disposed.
    ''' </summary>
    Public Sub Reenviar(ByVal uid As String)
        Dim sitioId As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Using cm As New NpgsqlCommand("UPDATE sync_ordenes_documento SET estado='ENVIADA', error=NULL WHERE uid=@u AND estado='ERROR' RETURNING sitio_id", cn, tx)
                    cm.Parameters.AddWithValue("@u", uid)
                    Dim v = cm.ExecuteScalar()
                    ' No row is returned when the uid does not exist or the order is not in ERROR,
                    ' so only failed orders can be resent.
                    If v Is Nothing OrElse IsDBNull(v) Then Throw New InvalidOperationException("Solo se reenvia una orden que quedo en error.")
                    sitioId = Convert.ToInt32(v)
                End Using
                ' Setting proximo_intento to now makes the push due again at once instead of
                ' waiting for its retry delay.
                Using cm As New NpgsqlCommand("UPDATE sync_push_pendientes SET estado='PENDIENTE', ultimo_error=NULL, proximo_intento=CURRENT_TIMESTAMP WHERE uid_doc=@u AND tipo IN ('CANCELAR_DOCUMENTO','DEVOLUCION_DOCUMENTO')", cn, tx)
                    cm.Parameters.AddWithValue("@u", uid)
                    If cm.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException("La orden ya no esta en la cola; capturala de nuevo.")
                End Using
                tx.Commit()
            End Using
        End Using
        SincronizacionPos.DespertarSitio(sitioId)
    End Sub

    ''' <summary>
    ''' The dictionary maps each order uid to the text returned by Aplicar. Each update runs on its
    ''' own on the given connection, and none checks the current state, so an order in ERROR also
    ''' becomes APLICADA.
    ''' </summary>
    Public Sub MarcarAplicadas(cn As NpgsqlConnection, mensajesPorUid As Dictionary(Of String, String))
        For Each par In mensajesPorUid
            ' El mensaje puede traer al inicio el id del documento resultante:
            ' "3824|No devolvio efectivo."
            Dim docRes As Long? = Nothing
            Dim msg = par.Value
            ' For example, "3824|No devolvio efectivo." gives docRes 3824 and the message "No
            ' devolvio efectivo.". Requiring sep > 0 means a leading "|" or a non-numeric prefix
            ' leaves the whole text as the message.
            Dim sep = If(msg Is Nothing, -1, msg.IndexOf("|"c))
            Dim ri As Long
            If sep > 0 AndAlso Long.TryParse(msg.Substring(0, sep), ri) Then
                docRes = ri
                msg = msg.Substring(sep + 1)
            End If
            ' COALESCE keeps any earlier money message and result id when this report brings none,
            ' so a bare duplicate report does not erase them.
            Using cm As New NpgsqlCommand("UPDATE sync_ordenes_documento SET estado='APLICADA', error=NULL, aplicado_en=CURRENT_TIMESTAMP, mensaje_dinero=COALESCE(@m, mensaje_dinero), documento_resultado_id=COALESCE(@r, documento_resultado_id) WHERE uid=@u", cn)
                cm.Parameters.AddWithValue("@u", par.Key)
                ' An empty message is stored as NULL so the COALESCE keeps the old value; longer
                ' text is cut to 600 characters.
                cm.Parameters.Add(New NpgsqlParameter("@m", NpgsqlTypes.NpgsqlDbType.Varchar) With {.Value = If(Not String.IsNullOrEmpty(msg), CType(Left(msg, 600), Object), DBNull.Value)})
                cm.Parameters.Add(New NpgsqlParameter("@r", NpgsqlTypes.NpgsqlDbType.Bigint) With {.Value = If(docRes.HasValue, CType(docRes.Value, Object), DBNull.Value)})
                cm.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>
    ''' The estado&lt;&gt;'APLICADA' guard keeps a late failure report from overturning an order
    ''' that already succeeded. The error text is cut to 500 characters, and Nothing becomes empty.
    ''' </summary>
    Public Sub MarcarError(cn As NpgsqlConnection, ByVal uid As String, ByVal motivo As String)
        Using cm As New NpgsqlCommand("UPDATE sync_ordenes_documento SET estado='ERROR', error=@e WHERE uid=@u AND estado<>'APLICADA'", cn)
            cm.Parameters.AddWithValue("@u", uid)
            cm.Parameters.AddWithValue("@e", Left(If(motivo, ""), 500))
            cm.ExecuteNonQuery()
        End Using
    End Sub

    ' =====================================================================
    '  SITIO REMOTO: aplica la orden sobre su documento.
    ' =====================================================================

    ''' <summary>
    ''' En el sitio remoto: cancela / devuelve el documento de la orden. Si la
    ''' orden ya se aplico (llegada duplicada) solo reporta el resultado.
    ''' "docRes|mensaje" = documento resultante y resumen del dinero.
    ''' </summary>
    Public Function Aplicar(ByVal payload As String) As String
        ' The payload is the JSON that Encolar serialized from OrdenDocumentoRemotaDTO.
        Dim o = JsonSerializer.Deserialize(Of OrdenDocumentoRemotaDTO)(payload, _json)
        If o Is Nothing OrElse String.IsNullOrWhiteSpace(o.Uid) Then
            Throw New InvalidOperationException("Orden de documento vacia.")
        End If
        Dim usuarioId As Integer
        Dim detalle As String
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Ya la aplico (llegada duplicada): solo se reporta el resultado.
            Using cm As New NpgsqlCommand("SELECT id FROM ven_documentos WHERE orden_remota_uid=@u", cn)
                cm.Parameters.AddWithValue("@u", o.Uid)
                Dim v = cm.ExecuteScalar()
                If v IsNot Nothing AndAlso Not IsDBNull(v) Then
                    Dim ya = Convert.ToInt64(v)
                    Return ya & "|" & DineroPara(ya)
                End If
            End Using
            ' The change is recorded under a local user, since the central's user id does not
            ' apply here. The choice is the active user with login 'admin' if there is one,
            ' otherwise the active user with the lowest id, and a NULL activo counts as active.
            ' With no match, Convert turns Nothing into 0.
            Using cm As New NpgsqlCommand("SELECT id FROM sis_usuarios WHERE COALESCE(activo,true) ORDER BY (lower(usuario)='admin') DESC, id LIMIT 1", cn)
                usuarioId = Convert.ToInt32(cm.ExecuteScalar())
            End Using
        End Using
        ' For example, an order with reason "Precio erroneo" gives "Ordenado desde el central por
        ' <name>: Precio erroneo", or "el supervisor" when the name is blank.
        detalle = "Ordenado desde el central por " & If(String.IsNullOrWhiteSpace(o.CentralUsuarioNombre), "el supervisor", o.CentralUsuarioNombre) & ": " & o.Motivo

        ' The type is compared ignoring case, just as EsTipo does on the central.
        If String.Equals(o.Tipo, TipoCancelar, StringComparison.OrdinalIgnoreCase) Then
            Dim docRes = DocumentosPos.CancelarVenta(o.DocumentoId, usuarioId, detalle, Nothing, o.Uid, False, False)
            Return docRes & "|" & DineroPara(docRes)
        ElseIf String.Equals(o.Tipo, TipoDevolver, StringComparison.OrdinalIgnoreCase) Then
            Dim r = DevolucionesPos.RegistrarDevolucion(o.DocumentoId, o.Lineas, usuarioId, Nothing, detalle, o.Forma, o.Uid)
            ' Both branches answer in the "docRes|mensaje" form that MarcarAplicadas splits on the
            ' central.
            Return r.DocumentoDevolucionId & "|" & DineroPara(r.DocumentoDevolucionId)
        End If
        ' An unknown type is rejected without touching any document.
        Throw New InvalidOperationException("Tipo de orden desconocido: " & o.Tipo)
    End Function

    ''' <summary>
    ''' Errors from TesoreriaPos are swallowed, so an order already applied is not reported as
    ''' failed just because its money summary could not be built.
    ''' </summary>
    Private Function DineroPara(ByVal documentoId As Long) As String
        Dim m As String = ""
        Try
            m = TesoreriaPos.DondeQuedoElDinero(documentoId)
        Catch
        End Try
        If Not String.IsNullOrWhiteSpace(m) Then
            ' Line breaks become spaces and "|" becomes "/", so the separator after the document
            ' id stays the only "|" in the answer.
            Return m.Replace(vbCr, " ").Replace(vbLf, " ").Replace("|", "/")
        End If
        Return "No movio dinero."
    End Function
End Module
