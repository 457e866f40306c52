Imports System.Text.Json
Imports Npgsql

Partial Public Module SincronizacionPos

    ''marca de identificacion en el historial del catalogo: MAX(fecha_modificacion)
    ''de los borrados que se incluyeron en el ultimo paquete al sitio

    'copia los precios de la sucursal origen a la sucursal destino,
    'solo si la destino todavia no tiene ningun precio propio
    Private Sub DuplicarPreciosSucursal(cn As NpgsqlConnection, tx As NpgsqlTransaction, origen As Integer, destino As Integer)
        ' If the destination already has even one price row, NOT EXISTS makes the whole copy
        ' insert nothing. An origin with no prices also inserts nothing.
        Using cmd As New NpgsqlCommand("INSERT INTO cat_articulo_precios_sucursal (articulo_id, sucursal_id, lista_precio_id, precio, activo)
             SELECT articulo_id, @destino, lista_precio_id, precio, activo
             FROM cat_articulo_precios_sucursal
             WHERE sucursal_id = @origen
               AND NOT EXISTS (SELECT 1 FROM cat_articulo_precios_sucursal d WHERE d.sucursal_id = @destino)
             ON CONFLICT (articulo_id, sucursal_id, lista_precio_id) DO NOTHING", cn, tx)
            cmd.Parameters.AddWithValue("@origen", origen)
            cmd.Parameters.AddWithValue("@destino", destino)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

#Region "Push: cola del servidor hacia otros sitios"

    ''encola (o re-encola si ya existe) un payload para empujarse a otro
    ''sitio. La llave natural (destino+tipo+uid) evita duplicados: reenviar
    ''es tan simple como volver a llamar con el mismo uid_doc
    Public Sub EncolarPush(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                            destinoSitioId As Integer, tipo As String,
                            uidDoc As String, payload As String)
        ' Re-enqueueing resets the row to PENDIENTE and clears ultimo_error and confirmado_en, so
        ' a CONFIRMADO or ERROR row becomes deliverable again. intentos is not reset, so the
        ' backoff continues from its previous count.
        Using cmd As New NpgsqlCommand("INSERT INTO sync_push_pendientes (destino_sitio_id, tipo, uid_doc, payload, estado, proximo_intento)
             VALUES (@d, @t, @u, @p, 'PENDIENTE', CURRENT_TIMESTAMP)
             ON CONFLICT (destino_sitio_id, tipo, uid_doc) DO UPDATE
               SET payload = EXCLUDED.payload, estado = 'PENDIENTE', proximo_intento = CURRENT_TIMESTAMP,
                   ultimo_error = NULL, confirmado_en = NULL", cn, tx)
            cmd.Parameters.AddWithValue("@d", destinoSitioId)
            cmd.Parameters.AddWithValue("@t", tipo)
            cmd.Parameters.AddWithValue("@u", uidDoc)
            cmd.Parameters.AddWithValue("@p", payload)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Uses its own connection and transaction. If the insert throws, disposing the transaction
    ''' rolls it back.
    ''' </summary>
    Public Sub EncolarPush(destinoSitioId As Integer, tipo As String, uidDoc As String, payload As String)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                EncolarPush(cn, tx, destinoSitioId, tipo, uidDoc, payload)
                tx.Commit()
            End Using
        End Using
    End Sub

    ''paquetes que el servidor debe entregar ahora a ESTE sitio (destino).
    ''dos modos segun la version que el sitio envio (versionSitio):
    ''  - sitio NUEVO (>= 3.717): incluye los 'PETICION' pendientes.
    ''  - sitio VIEJO (< 3.717) o sin version: envia TODO menos 'PETICION';
    ''    esas siguen en la cola del servidor hasta que el sitio se actualice.
    ''tambien marca los paquetes entregados como ENVIADO, sube sus intentos
    ''y aplaza el proximo intento
    Public Function MisPendientesPush(sitioId As Integer, Optional maximo As Integer = 50, Optional versionSitio As String = Nothing) As List(Of PushPendienteDTO)
        Dim res As New List(Of PushPendienteDTO)
        ''sitio nuevo (>= 3.717) acepta 'PETICION'; al viejo hay que
        ''filtrarsela para que no se la trague silenciosamente
        Dim sinPeticion As Boolean = String.IsNullOrWhiteSpace(versionSitio) OrElse
                                     ActualizacionPos.EsMasNueva("3.717", versionSitio)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' ENVIADO rows stay selectable, so a package with no confirmation is handed out again
            ' once proximo_intento passes. CONFIRMADO and ERROR rows are never handed out again.
            ' Oldest ids come first, capped at maximo.
            Using cmd As New NpgsqlCommand("SELECT id, destino_sitio_id, tipo, uid_doc, payload, estado, intentos, creado_en
                 FROM sync_push_pendientes
                 WHERE destino_sitio_id = @s AND estado NOT IN ('CONFIRMADO','ERROR') AND proximo_intento <= CURRENT_TIMESTAMP
                   AND (NOT @sinPet OR tipo <> @pet)
                 ORDER BY id LIMIT @m", cn)
                cmd.Parameters.AddWithValue("@s", sitioId)
                cmd.Parameters.AddWithValue("@m", maximo)
                cmd.Parameters.AddWithValue("@sinPet", sinPeticion)
                cmd.Parameters.AddWithValue("@pet", "PETICION")
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        res.Add(New PushPendienteDTO() With {
                            .Id = r.GetInt64(0), .DestinoSitioId = r.GetInt32(1), .Tipo = r.GetString(2),
                            .UidDoc = r.GetString(3), .Payload = r.GetString(4), .Estado = r.GetString(5),
                            .Intentos = r.GetInt32(6), .CreadoEn = r.GetDateTime(7)
                        })
                    End While
                End Using
            End Using
        End Using
        ''marcar los entregados en la ronda
        If res.Count > 0 Then
            ' The backoff uses the old intentos, because SET expressions see the row before the
            ' update. First delivery waits 30 seconds, the second 60, and from the sixth on it
            ' stays at 180 (LEAST caps the factor at 6).
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand("UPDATE sync_push_pendientes
                     SET estado = CASE WHEN estado='CONFIRMADO' THEN estado ELSE 'ENVIADO' END,
                         intentos = intentos + 1,
                         proximo_intento = CURRENT_TIMESTAMP + (LEAST(intentos + 1, 6) * INTERVAL '30 seconds')
                     WHERE id = ANY(@ids)", cn)
                    cmd.Parameters.AddWithValue("@ids", res.Select(Function(p) p.Id).ToArray())
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End If
        Return res
    End Function

    ''guarda la IP desde donde se conecta un sitio (la que ve el servidor
    ''al recibir su cabecera). Sirve para despertar sitios que no tienen
    ''url declarada
    Public Sub AnotarIpSitio(sitioId As Integer, ip As String)
        If String.IsNullOrWhiteSpace(ip) Then Exit Sub
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' IS DISTINCT FROM skips the write when the IP is unchanged and still writes over a
            ' NULL. The stored IP is cut to 60 characters.
            Using cmd As New NpgsqlCommand("UPDATE sync_sitios SET ultima_ip=@ip WHERE id=@s AND ultima_ip IS DISTINCT FROM @ip", cn)
                cmd.Parameters.AddWithValue("@ip", Left(ip, 60))
                cmd.Parameters.AddWithValue("@s", sitioId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''avisa inmediatamente al sitio que hay material pendiente. Es
    ''fire-and-forget: si el sitio esta caido no pasa nada porque el
    ''paquete ya quedo en la cola
    Public Sub DespertarSitio(sitioId As Integer)
        Dim urlBase As String = Nothing
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand("SELECT COALESCE(NULLIF(url_sitio,''), CASE WHEN COALESCE(ultima_ip,'')<>'' THEN 'http://' || ultima_ip || ':5080' END) FROM sync_sitios WHERE id=@s", cn)
                    cmd.Parameters.AddWithValue("@s", sitioId)
                    ' Both a NULL result and a missing site become an empty string here, which the
                    ' check below turns into an early exit.
                    urlBase = Convert.ToString(cmd.ExecuteScalar())
                End Using
            End Using
        Catch
            ' Any database error silently drops the wake-up. The queued package is unaffected.
            Exit Sub
        End Try
        If String.IsNullOrWhiteSpace(urlBase) Then Exit Sub
        ' Trimming the trailing slash keeps the path from getting a double slash.
        Dim url As String = urlBase.TrimEnd("/"c) & "/api/sync/despertar"
        ' Not awaited: the caller returns before the HTTP call runs.
        Task.Run(Sub() Notificacion.ReintentarHttpAsync(url, "", 2))
    End Sub

    ''despierta a todos los sitios remotos activos. Solo lo hace el sitio
    ''central; devuelve cuantos sitios se despertaron
    Public Function DespertarTodosLosSitios() As Integer
        Dim ids As New List(Of Integer)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim sitio As SitioSyncDTO = SitioLocal(cn)
            ' Returns 0 without waking anything when there is no local site or it is not central.
            If sitio Is Nothing OrElse Not sitio.EsCentral Then Return 0
            Using cmd As New NpgsqlCommand("SELECT id FROM sync_sitios WHERE NOT es_local AND activo", cn)
                Using r = cmd.ExecuteReader()
                    While r.Read() : ids.Add(r.GetInt32(0)) : End While
                End Using
            End Using
        End Using
        ' Wakes happen after the connection is closed, and each opens its own. The count returned
        ' is of sites attempted, not reached.
        For Each sid In ids
            DespertarSitio(sid)
        Next
        Return ids.Count
    End Function

    ''marca uno o varios pushes como fallidos (estado=ERROR); solo los del sitio
    ''que los rechaza (su destino)
    Public Sub RechazarPush(sitioId As Integer, errores As Dictionary(Of Long, String))
        If errores Is Nothing OrElse errores.Count = 0 Then Exit Sub
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            For Each kv In errores
                'al marcar leemos uid_doc + tipo: si es una orden
                'documental (CANCELAR/DEVOLUCION) marcamos tambien el
                'error en las ordenes de documento remotas
                Dim uidDoc As String = Nothing
                Dim tipo As String = Nothing
                ' A CONFIRMADO row is never downgraded. RETURNING yields no row for that case or
                ' for an unknown id or another site's, which leaves uidDoc empty and skips the
                ' follow-up.
                Using cmd As New NpgsqlCommand("UPDATE sync_push_pendientes SET estado='ERROR', ultimo_error=@e WHERE id=@i AND destino_sitio_id=@s AND estado<>'CONFIRMADO' RETURNING uid_doc, tipo", cn)
                    cmd.Parameters.AddWithValue("@i", kv.Key)
                    cmd.Parameters.AddWithValue("@s", sitioId)
                    ' A null message is stored as empty text and cut to LargoMaximoUltimoError
                    ' characters. The calls below receive the original value.
                    cmd.Parameters.AddWithValue("@e", Left(If(kv.Value, ""), LargoMaximoUltimoError))
                    Using r = cmd.ExecuteReader()
                        If r.Read() Then uidDoc = r.GetString(0) : tipo = r.GetString(1)
                    End Using
                End Using
                If String.IsNullOrEmpty(uidDoc) Then Continue For
                ' This call is not wrapped. If it throws, the loop stops, and the rows already
                ' marked keep their ERROR state because there is no transaction.
                OrdenesRemotasPos.MarcarError(cn, uidDoc, kv.Value)
                If EsOrdenDeDocumento(tipo) Then
                    ' Failures of the document-order mark are swallowed so the remaining errors
                    ' are still processed.
                    Try : OrdenesDocumentoRemotasPos.MarcarError(cn, uidDoc, kv.Value) : Catch : End Try
                End If
            Next
        End Using
    End Sub

    ''marca pushes como confirmados y guarda las respuestas que trajeron.
    ''mensajes: id del push -> JSON de respuesta. Solo cuentan los ids del
    ''sitio que confirma (su destino)
    Public Sub ConfirmarPush(sitioId As Integer, ids As List(Of Long), Optional mensajes As Dictionary(Of Long, String) = Nothing)
        If ids Is Nothing OrElse ids.Count = 0 Then Exit Sub
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ''los ids de otro sitio se descartan: ni se confirman ni se guarda su respuesta
            Using cmd As New NpgsqlCommand("SELECT id FROM sync_push_pendientes WHERE id = ANY(@ids) AND destino_sitio_id = @s", cn)
                cmd.Parameters.AddWithValue("@ids", ids.ToArray())
                cmd.Parameters.AddWithValue("@s", sitioId)
                ids = New List(Of Long)
                Using r = cmd.ExecuteReader()
                    While r.Read() : ids.Add(r.GetInt64(0)) : End While
                End Using
            End Using
            ''guardamos las respuestas de los ids que se confirman
            If mensajes IsNot Nothing AndAlso mensajes.Count > 0 Then
                Try
                    ' Only responses for ids actually being confirmed are stored. A failure here
                    ' does not stop the confirmation.
                    ReenvioSitioPos.GuardarRespuestas(cn, mensajes.Where(Function(kv) ids.Contains(kv.Key)).ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value))
                Catch
                End Try
            End If
            Dim uidsConfirmadosOrden As New List(Of String)
            '' mapa uid_doc -> payload del ack (solo para pushes de orden
            '' documental)
            Dim payloadsDoc As New Dictionary(Of String, String)
            ' No estado filter here, so an ERROR row is also turned into CONFIRMADO. Ids that do
            ' not exist return no row and are ignored.
            Using cmd As New NpgsqlCommand("UPDATE sync_push_pendientes SET estado='CONFIRMADO', confirmado_en=CURRENT_TIMESTAMP
                 WHERE id = ANY(@ids) RETURNING uid_doc, id, tipo", cn)
                cmd.Parameters.AddWithValue("@ids", ids.ToArray())
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        Dim uidDoc As String = r.GetString(0)
                        ' Every confirmed uid is collected, whatever its tipo.
                        uidsConfirmadosOrden.Add(uidDoc)
                        If EsOrdenDeDocumento(r.GetString(2)) Then
                            Dim pid As Long = r.GetInt64(1)
                            Dim payload As String = Nothing
                            If mensajes IsNot Nothing AndAlso mensajes.TryGetValue(pid, payload) Then
                                payloadsDoc(uidDoc) = payload
                            Else
                                ' A document order with no ack payload is still recorded, with
                                ' Nothing, so it is marked applied too. A repeated uid keeps the
                                ' last payload.
                                payloadsDoc(uidDoc) = Nothing
                            End If
                        End If
                    End While
                End Using
            End Using
            If uidsConfirmadosOrden.Count > 0 Then OrdenesRemotasPos.MarcarConfirmadas(cn, uidsConfirmadosOrden)
            If payloadsDoc.Count > 0 Then
                Try : OrdenesDocumentoRemotasPos.MarcarAplicadas(cn, payloadsDoc) : Catch : End Try
            End If
        End Using
    End Sub

    ''<summary>
    ''Indica si un tipo encolado es una orden documental
    ''(CANCELAR_DOCUMENTO / DEVOLUCION_DOCUMENTO).
    ''</summary>
    Private Function EsOrdenDeDocumento(tipo As String) As Boolean
        ' The match is case-insensitive. A null tipo returns False.
        Return String.Equals(tipo, "CANCELAR_DOCUMENTO", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(tipo, "DEVOLUCION_DOCUMENTO", StringComparison.OrdinalIgnoreCase)
    End Function

    ''empuja el catalogo de precios (cat_articulo_precios_sucursal) a un
    ''sitio. Toma TODAS las filas de las sucursales declaradas del sitio y
    ''las encola como un paquete 'PRECIO'. Devuelve el numero de filas
    ''empujadas (0 si no hay precios); sin sucursal declarada lanza error
    Public Function EmpujarPreciosASitio(sitioCodigo As String) As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim sitio As SitioSyncDTO = SitioPorCodigo(cn, sitioCodigo)
            If sitio Is Nothing Then Throw New InvalidOperationException("No existe el sitio '" & sitioCodigo & "'.")
            If sitio.EsLocal Then Throw New InvalidOperationException("El sitio local no recibe push; es esta misma base.")
            Dim sucs As New List(Of Integer)
            Using cmd As New NpgsqlCommand("SELECT sucursal_id FROM sync_sitio_sucursales WHERE sitio_id=@s", cn)
                cmd.Parameters.AddWithValue("@s", sitio.Id)
                Using r = cmd.ExecuteReader()
                    While r.Read() : sucs.Add(r.GetInt32(0)) : End While
                End Using
            End Using
            If sucs.Count = 0 Then Throw New InvalidOperationException("El sitio '" & sitioCodigo & "' no tiene sucursal declarada: no hay precios que empujar.")
            Dim paq As New PaqueteSyncDTO() With {.SitioCodigo = sitioCodigo}
            ' RepeatableRead makes the timestamp and the price rows come from one snapshot.
            Using tx = cn.BeginTransaction(Data.IsolationLevel.RepeatableRead)
                Using cmd As New NpgsqlCommand("SELECT CURRENT_TIMESTAMP", cn, tx)
                    paq.Generado = Convert.ToDateTime(cmd.ExecuteScalar())
                End Using
                'sin marca/checkpoint: se empuja TODO lo de las sucursales
                'declaradas (carga inicial o actualizacion completa)
                Dim wherePrecios As String = "sucursal_id IN (" & String.Join(",", sucs) & ")"
                Dim tb = LeerTabla(cn, tx, "cat_articulo_precios_sucursal", wherePrecios, 100000, ColumnasLectura.Todas, "id", 0L)
                If tb.Filas.Count > 0 Then
                    paq.Tablas.Add(tb)
                    paq.TotalFilas += tb.Filas.Count
                End If
                tx.Commit()
            End Using
            ' With no rows, nothing is queued and the site is not woken.
            If paq.TotalFilas = 0 Then Return 0
            Dim payload As String = JsonSerializer.Serialize(paq)
            ' The uid is fixed per site, for example code "s01" gives "PRECIOS-S01". A new push
            ' replaces any earlier price package still queued instead of adding another.
            EncolarPush(sitio.Id, "PRECIO", "PRECIOS-" & sitioCodigo.ToUpperInvariant(), payload)
            ' The wake-up is sent after the enqueue has committed, so the site finds the package.
            DespertarSitio(sitio.Id)
            Return paq.TotalFilas
        End Using
    End Function

    ''aplica el payload de un push recibido en el sitio aplicador.
    ''TRASPASO -> modo narrativas; cualquier otro tipo -> modo espejo.
    ''todo va en una transaccion con constraints diferidos
    Public Function AplicarPush(tipo As String, paquete As PaqueteSyncDTO) As Integer
        If paquete Is Nothing OrElse paquete.Tablas Is Nothing OrElse paquete.Tablas.Count = 0 Then Return 0
        ' TRASPASO is matched case-insensitively. Any other tipo, including null, uses mirror
        ' mode.
        Dim modo As ModoAplicacion = If(String.Equals(tipo, "TRASPASO", StringComparison.OrdinalIgnoreCase), ModoAplicacion.Narrativas, ModoAplicacion.Espejo)
        Dim total As Integer = 0
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            '' si el sitio local tiene empresa fija, se aplica a nombre de ella
            Dim empresaIdFija As Integer? = Nothing
            Dim sitioLoc = SitioLocal(cn)
            ' Only a positive EmpresaId is applied as the fixed company.
            If sitioLoc IsNot Nothing AndAlso sitioLoc.EmpresaId IsNot Nothing AndAlso sitioLoc.EmpresaId > 0 Then empresaIdFija = sitioLoc.EmpresaId
            Using tx = cn.BeginTransaction()
                ''las FKs se difieren a commit
                Using cmd As New NpgsqlCommand("SET CONSTRAINTS ALL DEFERRED", cn, tx) : cmd.ExecuteNonQuery() : End Using
                MarcarAterrizaje(cn, tx)
                For Each tb In paquete.Tablas
                    total += AplicarTabla(cn, tx, tb, modo, Nothing, empresaIdFija, Nothing, False)
                Next
                tx.Commit()
            End Using
        End Using
        Return total
    End Function
#End Region

#Region "Asistente de alta del servidor"

    ''<summary>
    ''Cuenta las empresas locales activas.
    ''Devuelve 1 si la tabla no existe o falla la consulta porque
    ''en ese caso la respuesta segura es la de empresa unica
    ''</summary>
    Public Function CuantasEmpresas() As Integer
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                ' Rows with NULL activo are counted as active.
                Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM tes_empresas WHERE COALESCE(activo,TRUE)", cn)
                    Return Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            End Using
        Catch
            Return 1
        End Try
    End Function

#End Region

#Region "Administracion de sitios (panel del servidor)"

    ''lista todos los sitios del directorio
    Public Function ObtenerSitios() As List(Of SitioSyncDTO)
        Dim res As New List(Of SitioSyncDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim codigos As New List(Of String)
            ' The local site is listed first, then the central one, then the rest by code.
            Using cmd As New NpgsqlCommand("SELECT codigo FROM sync_sitios ORDER BY es_local DESC, es_central DESC, codigo", cn)
                Using r = cmd.ExecuteReader()
                    While r.Read() : codigos.Add(r.GetString(0)) : End While
                End Using
            End Using
            For Each c In codigos
                Dim s = SitioPorCodigo(cn, c)
                ' A site removed between the two queries is skipped.
                If s IsNot Nothing Then res.Add(s)
            Next
        End Using
        Return res
    End Function

    ''borra un sitio del directorio junto con sus sucursales y marcas.
    ''El local no deja borrarse desde aqui: es la identidad del servidor
    Public Sub EliminarSitio(codigo As String)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim sitio = SitioPorCodigo(cn, codigo)
            ' An unknown code is a silent no-op.
            If sitio Is Nothing Then Exit Sub
            If sitio.EsLocal Then Throw New InvalidOperationException("No se puede borrar el sitio local: es la identidad de esta instalacion.")
            ' Child rows are deleted before the site row.
            Using cmd As New NpgsqlCommand("DELETE FROM sync_sitio_sucursales WHERE sitio_id=@s;
                                            DELETE FROM sync_marcas WHERE sitio_id=@s;
                                            DELETE FROM sync_sitios WHERE id=@s", cn)
                cmd.Parameters.AddWithValue("@s", sitio.Id)
                cmd.ExecuteNonQuery()
            End Using
            'se vuelve a asegurar el versionado tras el borrado
            Try : SincronizacionVersiones.Asegurar(cn) : Catch : End Try
        End Using
    End Sub

#End Region

#Region "Directorio de sitios: alta y autenticacion"

    ''los esquemas en los que hay que buscar los sitios: las bases de las
    ''empresas activas de la instalacion (global.sis_instalacion_empresas).
    ''Sin esa tabla o sin empresas, la instalacion es UNA empresa y el
    ''unico esquema es ""
    Public Function EsquemasDeLaInstalacion() As List(Of String)
        Dim res As New List(Of String)
        Try
            Sesion.Actual = New ContextoSesion()
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand("SELECT to_regclass('global.sis_instalacion_empresas') IS NOT NULL", cn)
                    ' Without the installation table there is a single schema, the empty one.
                    If Not Convert.ToBoolean(cmd.ExecuteScalar()) Then Return New List(Of String) From {""}
                End Using
                Using cmd As New NpgsqlCommand("SELECT esquema FROM global.sis_instalacion_empresas WHERE activo ORDER BY orden, esquema", cn)
                    Using r = cmd.ExecuteReader()
                        While r.Read()
                            If Not r.IsDBNull(0) Then res.Add(r.GetString(0))
                        End While
                    End Using
                End Using
            End Using
        Catch
        End Try
        ' An error or no active rows also falls back to the single empty schema.
        If res.Count = 0 Then res.Add("")
        Return res
    End Function

    ''valida token de un sitio recorriendo los esquemas posibles, que son
    ''las bases de las empresas que conviven en este servidor. Esquema en el
    ''que el sitio existe y activo se regresa por referencia
    Public Function AutenticarSitioEnAlgunEsquema(codigo As String, token As String, ByRef esquema As String) As SitioSyncDTO
        ' The first schema where the site authenticates wins, in the order the list returns.
        For Each e In EsquemasDeLaInstalacion()
            Sesion.EsquemaDeLaSesion = e
            ' An error in one schema is swallowed and the next schema is tried.
            Try
                Using cn = Conexion.ObtenerConexion()
                    cn.Open()
                    Dim sitio = AutenticarSitio(cn, codigo, token)
                    If sitio IsNot Nothing Then
                        esquema = e
                        Sesion.EsquemaDeLaSesion = e
                        Return sitio
                    End If
                End Using
            Catch
            End Try
        Next
        ' When nothing matches, esquema is empty, and Sesion.EsquemaDeLaSesion keeps the last
        ' schema tried.
        esquema = ""
        Return Nothing
    End Function

    'genera un token opaco (32 bytes base64url aprox). Solo se persiste el hash
    Private Function GenerarToken() As String
        ' 32 random bytes give 44 base64 characters. Dropping the single '=' leaves 43, and '/'
        ' and '+' are swapped for URL-safe characters.
        Dim b(31) As Byte
        Using rng = System.Security.Cryptography.RandomNumberGenerator.Create()
            rng.GetBytes(b)
        End Using
        Return Convert.ToBase64String(b).Replace("/", "_").Replace("+", "-").TrimEnd("="c)
    End Function

    'hash SHA256 del token, en base64. Sin sal (el token tiene alta entropia)
    Private Function HashToken(token As String) As String
        Using sha = System.Security.Cryptography.SHA256.Create()
            ' Stored hashes are in this exact format (base64 of SHA256 over the UTF-8 text).
            ' Changing the encoding makes every stored token fail.
            Dim h = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(token))
            Return Convert.ToBase64String(h)
        End Using
    End Function

    ''valida credenciales de un sitio (codigo + token) comparando el hash
    ''del token con el guardado. Devuelve el DTO del sitio si ok,
    ''Nothing si no
    Public Function AutenticarSitio(cn As NpgsqlConnection, codigo As String, token As String) As SitioSyncDTO
        If String.IsNullOrWhiteSpace(codigo) OrElse String.IsNullOrWhiteSpace(token) Then Return Nothing
        Dim hashDb As String = Nothing
        ' The citext cast matches the code case-insensitively. Inactive sites return no row.
        Using cmd As New NpgsqlCommand("SELECT COALESCE(token_hash,'') FROM sync_sitios WHERE codigo=@c::citext AND activo", cn)
            cmd.Parameters.AddWithValue("@c", codigo)
            Dim v = cmd.ExecuteScalar()
            ' No row means unknown or inactive. A NULL hash is coalesced to empty text and
            ' rejected below.
            If v Is Nothing Then Return Nothing
            hashDb = CStr(v)
        End Using
        If hashDb = "" Then Return Nothing
        Dim hashInput As String = HashToken(token)
        ''comparacion constant-time
        If Not Net48Compat.FixedTimeEquals(
            System.Text.Encoding.UTF8.GetBytes(hashInput),
            System.Text.Encoding.UTF8.GetBytes(hashDb)) Then Return Nothing
        Return SitioPorCodigo(cn, codigo)
    End Function
#End Region

#Region "Marcas"

    Public Function ObtenerMarca(cn As NpgsqlConnection, sitioId As Integer, tabla As String, direccion As String) As Long
        Using cmd As New NpgsqlCommand("SELECT ultimo_id FROM sync_marcas WHERE sitio_id=@s AND tabla=@t AND direccion=@d", cn)
            cmd.Parameters.AddWithValue("@s", sitioId)
            cmd.Parameters.AddWithValue("@t", tabla)
            cmd.Parameters.AddWithValue("@d", direccion)
            Dim o = cmd.ExecuteScalar()
            ' With no checkpoint, 0 is returned, meaning start from the beginning.
            Return If(o Is Nothing OrElse o Is DBNull.Value, 0L, Convert.ToInt64(o))
        End Using
    End Function

    Public Sub GuardarMarca(cn As NpgsqlConnection, sitioId As Integer, tabla As String, direccion As String, ultimoId As Long, filas As Integer)
        ' GREATEST keeps the checkpoint from moving backward. total accumulates, starting at filas
        ' on the first insert.
        Using cmd As New NpgsqlCommand("INSERT INTO sync_marcas (sitio_id,tabla,direccion,ultimo_id,ultima_fecha,total,actualizado_en)
             VALUES (@s,@t,@d,@u,CURRENT_TIMESTAMP,@f,CURRENT_TIMESTAMP)
             ON CONFLICT (sitio_id,tabla,direccion) DO UPDATE
               SET ultimo_id = GREATEST(sync_marcas.ultimo_id, EXCLUDED.ultimo_id),
                   ultima_fecha = CURRENT_TIMESTAMP,
                   total = sync_marcas.total + EXCLUDED.total,
                   actualizado_en = CURRENT_TIMESTAMP", cn)
            cmd.Parameters.AddWithValue("@s", sitioId)
            cmd.Parameters.AddWithValue("@t", tabla)
            cmd.Parameters.AddWithValue("@d", direccion)
            cmd.Parameters.AddWithValue("@u", ultimoId)
            cmd.Parameters.AddWithValue("@f", CLng(filas))
            cmd.ExecuteNonQuery()
        End Using
    End Sub

#End Region

    ''<summary>
    ''fecha limite del historial de catalogo que ya se incluyo en el
    ''ultimo paquete a este sitio (marca especial MarcaCatalogo)
    ''</summary>
    Public Function ObtenerFechaCatalogo(cn As NpgsqlConnection, sitioId As Integer) As DateTime?
        ' Reads ultima_fecha of the MarcaCatalogo row with direccion 'BAJA'. With no row it
        ' returns Nothing.
        Using cmd As New NpgsqlCommand("SELECT ultima_fecha FROM sync_marcas WHERE sitio_id=@s AND tabla=@t AND direccion='BAJA'", cn)
            cmd.Parameters.AddWithValue("@s", sitioId)
            cmd.Parameters.AddWithValue("@t", MarcaCatalogo)
            Dim o = cmd.ExecuteScalar()
            If o Is Nothing OrElse o Is DBNull.Value Then Return Nothing
            Return Convert.ToDateTime(o)
        End Using
    End Function

End Module
