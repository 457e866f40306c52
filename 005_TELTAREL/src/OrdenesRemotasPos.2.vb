Imports System.Text.Json
Imports Npgsql

''' <summary>
''' Los MOVIMIENTOS de inventario y los SURTIDOS de traspaso contra un almacen que vive en otra
''' caja no se aplican aqui: se mandan como ORDENES REMOTAS por la cola de sync y la caja DUENA
''' las aplica en SU almacen. Asi el inventario solo lo mueve quien contiene la mercancia.
''' </summary>
Public Module OrdenesRemotasPos

    Public Const TipoMovimiento As String = "MOVIMIENTO"
    Public Const TipoTraspaso As String = "TRASPASO"
    ''' <summary>
    ''' Property names are matched case-insensitively when Aplicar reads incoming payloads.
    ''' </summary>
    Private ReadOnly _json As JsonSerializerOptions = New JsonSerializerOptions() With {.PropertyNameCaseInsensitive = True}

    ''' <summary>Caja duena de un almacen (sucursal del almacen -> sitio remoto, con central).</summary>
    Public Class SitioDueno
        Public Property Id As Integer
        Public Property Codigo As String = ""
        Public Property Nombre As String = ""
        Public Property Almacen As String = ""
    End Class

    ''' <summary>Si el almacen vive en una caja REMOTA, la caja duena; Nothing si el almacen es de aqui o
    ''' si esta caja no es la central (entonces se mueve normal en esta caja).</summary>
    Public Function SitioRemotoDeAlmacen(cn As NpgsqlConnection, tx As NpgsqlTransaction, almacenId As Integer) As SitioDueno
        ' A row is returned only when this box's local site is central and the warehouse's branch
        ' maps to a non-local site. If the branch maps to several sites, the lowest site id wins.
        Using cmd As New NpgsqlCommand("
SELECT s.id, s.codigo::text, COALESCE(NULLIF(s.nombre,''), s.codigo::text), COALESCE(a.nombre,'')
  FROM cat_almacenes a
  JOIN sync_sitio_sucursales ss ON ss.sucursal_id = a.sucursal_id
  JOIN sync_sitios s ON s.id = ss.sitio_id AND NOT s.es_local
 WHERE a.id = @a
   AND EXISTS (SELECT 1 FROM sync_sitios l WHERE l.es_local AND l.es_central)
 ORDER BY s.id LIMIT 1", cn, tx)
            cmd.Parameters.AddWithValue("@a", almacenId)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Return Nothing
                ' The name falls back to the site code when the name is empty.
                Return New SitioDueno() With {.Id = dr.GetInt32(0), .Codigo = dr.GetString(1), .Nombre = dr.GetString(2), .Almacen = dr.GetString(3)}
            End Using
        End Using
    End Function

    ''' <summary>
    ''' This overload opens its own connection and runs without a transaction.
    ''' </summary>
    Public Function SitioRemotoDeAlmacen(almacenId As Integer) As SitioDueno
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Return SitioRemotoDeAlmacen(cn, Nothing, almacenId)
        End Using
    End Function

    ''' <summary>Un almacen de otra caja no se mueve desde aqui. Quien lo intente recibe un mensaje
    ''' claro (Movimiento de inventario o Surtir traspaso lo envian como orden; o se captura en su caja).</summary>
    Public Sub ExigirAlmacenPropio(cn As NpgsqlConnection, tx As NpgsqlTransaction, almacenId As Integer)
        Dim dueno = SitioRemotoDeAlmacen(cn, tx, almacenId)
        If dueno IsNot Nothing Then
            Throw New InvalidOperationException("El almacen " & dueno.Almacen & " es de la caja " & dueno.Nombre &
                " (sitio " & dueno.Codigo & "): solo esa caja mueve su inventario. Desde aqui se le manda con Movimiento de inventario o Surtir traspaso, que la envian como orden; o capturalo en la caja.")
        End If
    End Sub

    ''' <summary>Si la sesion de caja pertenece a una sucursal de un sitio REMOTO (y esta caja es la
    ''' central), devuelve el nombre del sitio dueno; Nothing si se puede operar aqui. Misma cadena
    ''' sucursal -> sitio remoto que SitioRemotoDeAlmacen.</summary>
    Public Function SitioRemotoDeTurno(cn As NpgsqlConnection, tx As NpgsqlTransaction, cajaSesionId As Long) As String
        ' This is the same site rule as SitioRemotoDeAlmacen, but keyed on the cash session's
        ' branch.
        Using cmd As New NpgsqlCommand("
SELECT COALESCE(NULLIF(st.nombre,''), st.codigo::text)
  FROM ven_caja_sesiones s
  JOIN sync_sitio_sucursales ss ON ss.sucursal_id = s.sucursal_id
  JOIN sync_sitios st ON st.id = ss.sitio_id AND NOT st.es_local
 WHERE s.id = @s
   AND EXISTS (SELECT 1 FROM sync_sitios l WHERE l.es_local AND l.es_central)
 ORDER BY st.id LIMIT 1", cn, tx)
            cmd.Parameters.AddWithValue("@s", cajaSesionId)
            Dim v = cmd.ExecuteScalar()
            ' No row, or a NULL value, means the shift can be operated here.
            Return If(v Is Nothing OrElse IsDBNull(v), Nothing, CStr(v))
        End Using
    End Function

    ''' <summary>El cierre y el retiro de un turno que pertenece a una caja remota no se hacen desde
    ''' aqui: solo en su servidor. Coherente con ExigirAlmacenPropio.</summary>
    Public Sub ExigirTurnoPropio(cn As NpgsqlConnection, tx As NpgsqlTransaction, cajaSesionId As Long)
        Dim dueno = SitioRemotoDeTurno(cn, tx, cajaSesionId)
        If dueno IsNot Nothing Then
            Throw New InvalidOperationException("Este turno es de " & dueno & ": se abrio en su servidor y solo ahi se cierra o se le mueve dinero. Aqui solo se ve (es la copia que sube de " & dueno & "). Cierralo desde la caja de " & dueno & ".")
        End If
    End Sub

    ''' <summary>El identificador de intento (32 hex) solo se acepta si llega impecable; si no,
    ''' devuelve Nothing.</summary>
    Public Function NormalizarIntento(intentoId As String) As String
        ' Example: a GUID written with hyphens and uppercase letters becomes 32 lowercase hex
        ' characters. Null, empty strings and any other length give Nothing.
        Dim s As String = (If(intentoId, "")).Replace("-", "").Trim().ToLowerInvariant()
        If s.Length = 32 AndAlso s.All(Function(c) [Uri].IsHexDigit(c)) Then Return s
        Return Nothing
    End Function

    ''' <summary>Encola una orden remota YA ARMADA dentro de la transaccion recibida. Si la orden no
    ''' trae capturista, toma el nombre del usuario. Devuelve su Uid.</summary>
    Public Function Encolar(cn As NpgsqlConnection, tx As NpgsqlTransaction, sitio As SitioDueno,
                            orden As OrdenInventarioRemotaDTO, resumen As String, usuarioId As Integer,
                            Optional documentoOrigenId As Long? = Nothing) As String
        ' The "N" format gives 32 lowercase hex characters, the same shape NormalizarIntento
        ' accepts.
        If String.IsNullOrWhiteSpace(orden.Uid) Then orden.Uid = Guid.NewGuid().ToString("N")
        If orden.Lineas Is Nothing OrElse orden.Lineas.Count = 0 Then Throw New InvalidOperationException("La orden no tiene renglones.")
        If String.IsNullOrWhiteSpace(orden.Capturo) Then
            Using cmd As New NpgsqlCommand("SELECT COALESCE(nombre,'') FROM sis_usuarios WHERE id=@u", cn, tx)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                orden.Capturo = Convert.ToString(cmd.ExecuteScalar())
            End Using
        End If
        Using cmd As New NpgsqlCommand("
INSERT INTO sync_ordenes_remotas (uid, sitio_id, tipo, almacen_id, resumen, documento_origen_id, creado_por)
VALUES (@u, @s, @t, @a, @r, @o, @c)", cn, tx)
            cmd.Parameters.AddWithValue("@u", orden.Uid)
            cmd.Parameters.AddWithValue("@s", sitio.Id)
            cmd.Parameters.AddWithValue("@t", orden.Tipo)
            cmd.Parameters.AddWithValue("@a", orden.AlmacenId)
            cmd.Parameters.AddWithValue("@r", Left(resumen, 300))
            cmd.Parameters.Add(New NpgsqlParameter("@o", NpgsqlTypes.NpgsqlDbType.Bigint) With {.Value = If(documentoOrigenId.HasValue, CType(documentoOrigenId.Value, Object), DBNull.Value)})
            ' A user id of zero or less is stored as NULL.
            cmd.Parameters.Add(New NpgsqlParameter("@c", NpgsqlTypes.NpgsqlDbType.Integer) With {.Value = If(usuarioId > 0, CType(usuarioId, Object), DBNull.Value)})
            cmd.ExecuteNonQuery()
        End Using
        ' The push entry is queued in the same transaction as the order row, so either both commit
        ' or neither does.
        SincronizacionPos.EncolarPush(cn, tx, sitio.Id, orden.Tipo, orden.Uid, JsonSerializer.Serialize(orden))
        Return orden.Uid
    End Function

    ''' <summary>Arma y encola el MOVIMIENTO de inventario para el almacen remoto, en una transaccion
    ''' propia. No mueve nada local.</summary>
    Public Function EnviarMovimiento(sitio As SitioDueno, tipoDocumentoCodigo As String, almacenId As Integer,
                                     usuarioId As Integer, lineas As List(Of LineaMovimientoInventarioDTO),
                                     observaciones As String, Optional intentoId As String = Nothing) As String
        If lineas Is Nothing OrElse lineas.Count = 0 Then Throw New InvalidOperationException("El movimiento no tiene renglones.")
        ' An intent id that is missing or malformed becomes Nothing. Encolar then generates a
        ' fresh uid, so that submission gets no duplicate protection.
        Dim uid As String = NormalizarIntento(intentoId)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' If the same intent id was already queued, its uid is returned and no second order is
            ' created. This check runs outside the transaction below.
            If uid IsNot Nothing Then
                Using cmd As New NpgsqlCommand("SELECT uid FROM sync_ordenes_remotas WHERE uid=@u", cn)
                    cmd.Parameters.AddWithValue("@u", uid)
                    If cmd.ExecuteScalar() IsNot Nothing Then Return uid
                End Using
            End If
            Using tx = cn.BeginTransaction()
                Dim nombreTipo As String
                Using cmd As New NpgsqlCommand("SELECT naturaleza, nombre FROM ven_tipos_documento WHERE codigo=@c", cn, tx)
                    cmd.Parameters.AddWithValue("@c", tipoDocumentoCodigo)
                    Using dr = cmd.ExecuteReader()
                        If Not dr.Read() Then Throw New InvalidOperationException("No existe el tipo de movimiento " & tipoDocumentoCodigo & ".")
                        Dim naturaleza = dr.GetString(0) : nombreTipo = dr.GetString(1)
                    End Using
                End Using
                Dim orden As New OrdenInventarioRemotaDTO() With {.Uid = uid, .Tipo = TipoMovimiento, .TipoDocumentoCodigo = tipoDocumentoCodigo, .AlmacenId = almacenId, .Observaciones = If(observaciones, "")}
                Dim piezas As Decimal = 0D
                For Each dto In lineas
                    ' A single line with zero or negative quantity aborts the whole transaction
                    ' before anything is queued.
                    If dto.Cantidad <= 0D Then Throw New InvalidOperationException("Todos los renglones deben tener cantidad mayor a cero.")
                    Dim codigo As String
                    Using cmd As New NpgsqlCommand("SELECT codigo FROM cat_articulos WHERE id=@a", cn, tx)
                        cmd.Parameters.AddWithValue("@a", dto.ArticuloId)
                        codigo = Convert.ToString(cmd.ExecuteScalar())
                    End Using
                    ' Convert.ToString(Nothing) gives "", so an unknown article id ends up here.
                    If String.IsNullOrEmpty(codigo) Then Throw New InvalidOperationException("Articulo no encontrado: " & CStr(dto.ArticuloId))
                    orden.Lineas.Add(New LineaOrdenRemotaDTO() With {.ArticuloId = dto.ArticuloId, .Codigo = codigo, .Cantidad = dto.Cantidad, .CostoUnitario = dto.CostoUnitario})
                    piezas += dto.Cantidad
                Next
                ' Example summary: "<tipo name>: 2 renglon(es), 1,234.5 unidades. <observations>".
                ' Separators follow the current culture, and Encolar cuts the text to 300
                ' characters.
                Dim ord As String = Encolar(cn, tx, sitio, orden, nombreTipo & ": " & orden.Lineas.Count & " renglon(es), " & piezas.ToString("#,##0.##") & " unidades" & If(String.IsNullOrWhiteSpace(observaciones), "", ". " & observaciones.Trim()), usuarioId)
                ' The log entry and the wake-up happen only after the commit, so the site is never
                ' woken for an order that was rolled back.
                tx.Commit()
                Bitacora.RegistrarBitacora("ORDEN_REMOTA", "sync_ordenes_remotas", 0, nombreTipo & " para " & sitio.Codigo & " (" & sitio.Almacen & "), orden " & ord)
                SincronizacionPos.DespertarSitio(sitio.Id)
                Return ord
            End Using
        End Using
    End Function

    ''' <summary>LADO CAJA-DUENA: aplica una orden recibida a SU almacen como un movimiento local.
    ''' Idempotente por la huella (orden_remota_uid) en el documento; las lineas se resuelven a los
    ''' articulos de esta caja por id o por codigo.</summary>
    Public Function Aplicar(payload As String) As Long
        Dim orden = JsonSerializer.Deserialize(Of OrdenInventarioRemotaDTO)(payload, _json)
        ' A payload of "null" deserializes to Nothing and is rejected here.
        If orden Is Nothing OrElse String.IsNullOrWhiteSpace(orden.Uid) Then Throw New InvalidOperationException("Orden remota vacia.")
        Dim sucursalId As Integer, usuarioId As Integer, lineas As List(Of LineaMovimientoInventarioDTO), tipoDoc As String, descripcion As String
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The uid check runs before the warehouse and article lookups. A repeated order
            ' therefore returns its existing document even if its articles no longer resolve here.
            Using cmd As New NpgsqlCommand("SELECT id FROM ven_documentos WHERE orden_remota_uid=@u", cn)
                cmd.Parameters.AddWithValue("@u", orden.Uid)
                Dim o = cmd.ExecuteScalar()
                If o IsNot Nothing AndAlso Not IsDBNull(o) Then
                    ' Huella: ya se aplico. Se vuelve a asentar el consumo y se devuelve el documento existente.
                    SolicitudesTraspasoRemotasPos.AsentarConsumo(cn, orden.Lineas)
                    Return Convert.ToInt64(o)
                End If
            End Using
            Using cmd As New NpgsqlCommand("SELECT sucursal_id FROM cat_almacenes WHERE id=@a", cn)
                cmd.Parameters.AddWithValue("@a", orden.AlmacenId)
                Dim s = cmd.ExecuteScalar()
                If s Is Nothing OrElse IsDBNull(s) Then Throw New InvalidOperationException("El almacen " & CStr(orden.AlmacenId) & " no existe en esta caja.")
                sucursalId = Convert.ToInt32(s)
            End Using
            ' The movement is signed by the active user whose login is 'admin', or else by the
            ' active user with the lowest id. If there is no active user, Convert.ToInt32(Nothing)
            ' yields 0.
            Using cmd As New NpgsqlCommand("SELECT id FROM sis_usuarios WHERE COALESCE(activo,true) ORDER BY (lower(usuario)='admin') DESC, id LIMIT 1", cn)
                usuarioId = Convert.ToInt32(cmd.ExecuteScalar())
            End Using
            ' Resuelve cada renglon al articulo LOCAL (por id o, si no, por codigo); si no existe, falla.
            For Each l In orden.Lineas
                ' The id lookup and the code lookup are joined into one query, and the first row
                ' found is used. The line's ArticuloId is then replaced with the local id, so the
                ' later steps and AsentarConsumo both receive the local article.
                Using cmd As New NpgsqlCommand("SELECT id FROM cat_articulos WHERE id=@i UNION ALL SELECT id FROM cat_articulos WHERE codigo=@c LIMIT 1", cn)
                    cmd.Parameters.AddWithValue("@i", l.ArticuloId)
                    cmd.Parameters.AddWithValue("@c", If(l.Codigo, ""))
                    Dim a = cmd.ExecuteScalar()
                    If a Is Nothing OrElse IsDBNull(a) Then Throw New InvalidOperationException("El articulo " & l.Codigo & " no ha bajado a esta caja (catalogo).")
                    l.ArticuloId = Convert.ToInt32(a)
                End Using
            Next
        End Using
        lineas = orden.Lineas.Select(Function(l) New LineaMovimientoInventarioDTO() With {.ArticuloId = l.ArticuloId, .Cantidad = l.Cantidad, .CostoUnitario = l.CostoUnitario, .Descripcion = l.Codigo}).ToList()
        ' Un surtido de traspaso de la central es, en la duena, un IE0501.
        tipoDoc = If(orden.Tipo = TipoTraspaso, "IE0501", orden.TipoDocumentoCodigo)
        descripcion = If(orden.Tipo = TipoTraspaso, "Traspaso del central", "Orden del central") & If(String.IsNullOrWhiteSpace(orden.Capturo), "", " (capturo " & orden.Capturo & ")") & If(String.IsNullOrWhiteSpace(orden.Observaciones), "", ". " & orden.Observaciones.Trim())
        ' RegistrarMovimiento receives orden.Uid as the document's trace key. That key is what the
        ' check above finds the next time the same payload arrives.
        Dim idMovimiento As Long = InventarioPos.RegistrarMovimiento(tipoDoc, sucursalId, orden.AlmacenId, usuarioId, lineas, descripcion, True, orden.Uid, Nothing)
        ' Tras registrar el movimiento se asienta el consumo de las lineas.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            SolicitudesTraspasoRemotasPos.AsentarConsumo(cn, orden.Lineas)
        End Using
        Return idMovimiento
    End Function

    ''' <summary>LADO CENTRAL: las ordenes cuyos documentos ya llegaron aqui (por su huella) quedan
    ''' APLICADAS y los renglones del traspaso de origen quedan referenciados completos.
    ''' Devuelve cuantas confirmo.</summary>
    Public Function MarcarAplicadas(cn As NpgsqlConnection, documentos As List(Of Long)) As Integer
        ' An empty or missing list returns 0 without touching the database.
        If documentos Is Nothing OrElse documentos.Count = 0 Then Return 0
        Dim n As Integer
        Using cmd As New NpgsqlCommand("
UPDATE sync_ordenes_remotas o
   SET estado='APLICADA', error=NULL, documento_remoto_id=d.id, aplicado_en=COALESCE(o.aplicado_en, CURRENT_TIMESTAMP)
  FROM ven_documentos d
 WHERE d.orden_remota_uid = o.uid AND d.id = ANY(@docs) AND o.documento_remoto_id IS NULL", cn)
            cmd.Parameters.AddWithValue("@docs", documentos.ToArray())
            n = cmd.ExecuteNonQuery()
        End Using
        ' This marks every line of the origin transfer document as fully referenced. Lines already
        ' at their full quantity are skipped, so repeated calls are harmless.
        Using cmd As New NpgsqlCommand("
UPDATE ven_documentos_detalle dd SET cantidad_referenciada = dd.cantidad
  FROM sync_ordenes_remotas o
  JOIN ven_documentos d ON d.orden_remota_uid = o.uid
 WHERE o.tipo='TRASPASO' AND o.documento_origen_id = dd.documento_id AND d.id = ANY(@docs)
   AND dd.cantidad_referenciada < dd.cantidad", cn)
            cmd.Parameters.AddWithValue("@docs", documentos.ToArray())
            cmd.ExecuteNonQuery()
        End Using
        Return n
    End Function

    ''' <summary>LADO CENTRAL: la duena confirmo las ordenes.</summary>
    Public Sub MarcarConfirmadas(cn As NpgsqlConnection, uids As List(Of String))
        ' uids must not be Nothing. Orders already APLICADA are skipped, so their applied
        ' timestamp is never overwritten.
        Using cmd As New NpgsqlCommand("UPDATE sync_ordenes_remotas SET estado='APLICADA', error=NULL, aplicado_en=COALESCE(aplicado_en, CURRENT_TIMESTAMP) WHERE uid = ANY(@u) AND estado <> 'APLICADA'", cn)
            cmd.Parameters.AddWithValue("@u", uids.ToArray())
            cmd.ExecuteNonQuery()
        End Using
        ' Los renglones del traspaso de origen quedan referenciados completos (idempotente).
        Using cmd As New NpgsqlCommand("
UPDATE ven_documentos_detalle dd SET cantidad_referenciada = dd.cantidad
  FROM sync_ordenes_remotas o
 WHERE o.tipo='TRASPASO' AND o.uid = ANY(@u) AND o.documento_origen_id = dd.documento_id
   AND dd.cantidad_referenciada < dd.cantidad", cn)
            cmd.Parameters.AddWithValue("@u", uids.ToArray())
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>LADO CENTRAL: la duena la rechazo. Queda visible para reenviar tras corregir.</summary>
    Public Sub MarcarError(cn As NpgsqlConnection, uid As String, mensaje As String)
        ' An order that is already APLICADA is never moved back to ERROR. The message is cut to
        ' 500 characters.
        Using cmd As New NpgsqlCommand("UPDATE sync_ordenes_remotas SET estado='ERROR', error=@e WHERE uid=@u AND estado<>'APLICADA'", cn)
            cmd.Parameters.AddWithValue("@u", uid)
            cmd.Parameters.AddWithValue("@e", Left(If(mensaje, ""), 500))
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Reintenta una orden en error.</summary>
    Public Sub Reenviar(uid As String)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Dim n As Integer
                ' Only orders in ERROR can be resent. If nothing matched, the throw below rolls
                ' back before the push queue is touched.
                Using cmd As New NpgsqlCommand("UPDATE sync_ordenes_remotas SET estado='ENVIADA', error=NULL WHERE uid=@u AND estado='ERROR'", cn, tx)
                    cmd.Parameters.AddWithValue("@u", uid)
                    n = cmd.ExecuteNonQuery()
                End Using
                If n = 0 Then Throw New InvalidOperationException("Esa orden no esta en error.")
                ' The push row is matched by uid_doc. It is made due immediately so the next sync
                ' pass sends it again.
                Using cmd As New NpgsqlCommand("UPDATE sync_push_pendientes SET estado='PENDIENTE', ultimo_error=NULL, proximo_intento=CURRENT_TIMESTAMP WHERE uid_doc=@u", cn, tx)
                    cmd.Parameters.AddWithValue("@u", uid)
                    cmd.ExecuteNonQuery()
                End Using
                tx.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>Existencia de los articulos en el almacen para la captura. Si el almacen es de una
    ''' caja remota, marca Remota, la caja y la hora de su ultima subida.</summary>
    Public Function ExistenciaParaCaptura(articuloIds As List(Of Integer), almacenId As Integer) As ExistenciaCapturaDTO
        Dim r As New ExistenciaCapturaDTO()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim dueno = SitioRemotoDeAlmacen(cn, Nothing, almacenId)
            If dueno IsNot Nothing Then
                ' If the site has never uploaded, AlCorte keeps its default value.
                r.Remota = True : r.Caja = dueno.Nombre
                Using cmd As New NpgsqlCommand("SELECT ultima_subida FROM sync_sitios WHERE id=@s", cn)
                    cmd.Parameters.AddWithValue("@s", dueno.Id)
                    Dim u = cmd.ExecuteScalar()
                    If u IsNot Nothing AndAlso Not IsDBNull(u) Then r.AlCorte = Convert.ToDateTime(u)
                End Using
            End If
            ' Articles with no stock row in the warehouse are reported as 0. Results are keyed by
            ' the article id as a string, and an empty list gives an empty dictionary.
            Using cmd As New NpgsqlCommand("SELECT a.id, COALESCE(e.existencia,0) FROM unnest(@ids) a(id) LEFT JOIN cat_existencias_articulo e ON e.articulo_id=a.id AND e.almacen_id=@alm", cn)
                cmd.Parameters.AddWithValue("@ids", (If(articuloIds, New List(Of Integer)())).ToArray())
                cmd.Parameters.AddWithValue("@alm", almacenId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read() : r.Existencias(dr.GetInt32(0).ToString()) = dr.GetDecimal(1) : End While
                End Using
            End Using
        End Using
        Return r
    End Function

    ''' <summary>Lista las ultimas ordenes remotas (hasta 300) con su estado; opcionalmente solo las
    ''' que no estan aplicadas.</summary>
    Public Function Listar(Optional soloAbiertas As Boolean = False) As List(Of OrdenRemotaDTO)
        Dim l As New List(Of OrdenRemotaDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("
SELECT o.uid, COALESCE(NULLIF(s.nombre,''), s.codigo::text, ''), o.tipo, COALESCE(a.nombre,''), o.resumen, o.estado, COALESCE(o.error,''),
       o.creado_en, o.aplicado_en, COALESCE(u.nombre,''), o.documento_remoto_id
  FROM sync_ordenes_remotas o
  LEFT JOIN sync_sitios s ON s.id = o.sitio_id
  LEFT JOIN cat_almacenes a ON a.id = o.almacen_id
  LEFT JOIN sis_usuarios u ON u.id = o.creado_por
 WHERE (NOT @abiertas OR o.estado <> 'APLICADA')
 ORDER BY o.id DESC LIMIT 300", cn)
                ' False returns every state; true hides APLICADA orders.
                cmd.Parameters.AddWithValue("@abiertas", soloAbiertas)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        l.Add(New OrdenRemotaDTO() With {.Uid = dr.GetString(0), .Sitio = dr.GetString(1), .Tipo = dr.GetString(2), .Almacen = dr.GetString(3), .Resumen = dr.GetString(4), .Estado = dr.GetString(5), .Error = dr.GetString(6), .CreadoEn = dr.GetDateTime(7), .AplicadoEn = If(Not dr.IsDBNull(8), CType(dr.GetDateTime(8), Date?), Nothing), .Capturo = dr.GetString(9), .DocumentoRemotoId = If(Not dr.IsDBNull(10), CType(dr.GetInt64(10), Long?), Nothing)})
                    End While
                End Using
            End Using
        End Using
        Return l
    End Function

End Module
