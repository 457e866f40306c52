' Answers the point-of-sale client's API calls locally when the server cannot be reached, and
' keeps the local copy fed while it can. Iniciar opens the local store, reloads any saved package
' and key, hands a probe and a return callback to ModoOffline, and starts one background writer
' thread. While online, Espejar receives each GET reply, filters it, and queues it for
' EscribirEspejo to save. While offline, RespuestaLocal and RespuestaPostLocal try a fixed chain
' of local sources and return Nothing when none can answer. The queue, the per-route fingerprints
' and the key are shared between the request threads and the writer thread.
Imports System.Collections.Concurrent
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite
Imports System.Web

Namespace Offline
    Partial Public NotInheritable Class ContingenciaCliente

        ' Espejo: cada lectura GET exitosa se encola aqui y un hilo aparte la guarda en disco.
        ' La cola esta acotada; si se llena, la lectura nueva no se guarda.

        ' Cuando se preparo la caja por ultima vez: no se vuelve a preparar la misma caja
        ' antes de que pasen unos minutos.
        Private Shared _ultimaPreparacion As Date = Date.MinValue
        ' Ultima huella vista por cada ruta espejada: si un GET repite el MISMO cuerpo, no se vuelve a
        ' escribir.
        ' Rutas que NO se guardan en el espejo: evaluadores vivos, binarios, administracion,
        ' reportes y lo que ya tiene su propio manejo sin servidor.

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Every later step depends on the store opening, so a failed Abrir returns before any
        ''' hooks or the queue exist, and Espejar then returns at once. Exceptions are swallowed, so
        ''' contingency setup can never stop the caller from starting.
        ''' </summary>
        Public Shared Sub Iniciar(urlServidor As String, empresa As String, terminal As String)
            Try
                If Not OfflineStore.Abrir(urlServidor, If(empresa, ""), Nothing) Then
                    Return
                End If
                _terminal = terminal
                ' Loading from disk comes before ModoOffline.Iniciar, so Habilitada already
                ' reflects the saved package when the first probe runs.
                CargarDeDisco()
                ModoOffline.Sonda = AddressOf ClienteApi.OffSonda
                ModoOffline.AlVolver = AddressOf Entregar
                ModoOffline.Iniciar(5000)
                ' The queue and its writer thread are created only once. A second call to Iniciar
                ' reuses them instead of starting another consumer.
                If _cola Is Nothing Then
                    _cola = New BlockingCollection(Of (ruta As String, json As String))(New ConcurrentQueue(Of (ruta As String, json As String))(), 500)
                    Dim hilo As New Threading.Thread(AddressOf EscribirEspejo) With {.IsBackground = True, .Name = "TELTAREL-espejo"}
                    hilo.Start()
                End If
                IniciarReloj()
                ' Entregar runs once on a pool thread right away, besides being the AlVolver
                ' callback, so it does not wait for the next return to the server.
                Task.Run(Sub() Entregar())
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Contingency is enabled only when the package and the key are both non-empty and
        ''' CatalogoLocal accepts the package. The key is stored as Base64. If cajaId is missing or
        ''' not a number, TryParse leaves _cajaId at 0.
        ''' </summary>
        Private Shared Sub CargarDeDisco()
            Dim paquete As String = OfflineStore.LeerValor("paquete")
            Dim llave As String = OfflineStore.LeerValor("llave")
            If Not String.IsNullOrEmpty(paquete) AndAlso Not String.IsNullOrEmpty(llave) AndAlso CatalogoLocal.Cargar(paquete) Then
                _llave = Convert.FromBase64String(llave)
                _serie = If(OfflineStore.LeerValor("serie"), "")
                Integer.TryParse(OfflineStore.LeerValor("cajaId"), _cajaId)
                ModoOffline.Habilitada = True
            End If
        End Sub

        ' Lo que sucede con la contingencia se escribe en errores_offline.txt, junto al almacen local.
        Friend Shared Sub Nota(mensaje As String)
            ' Any failure while writing the log is ignored so that logging never breaks the
            ' caller. The timestamp is formatted with the _inv culture.
            Try
                File.AppendAllText(Path.Combine(Path.GetDirectoryName(OfflineStore.Ruta), "errores_offline.txt"), Date.Now.ToString("yyyy-MM-dd HH:mm:ss", _inv) & "  " & mensaje & vbCrLf)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' The in-memory state is cleared first, then the saved package and key are blanked. The
        ''' next CargarDeDisco therefore finds them empty and leaves contingency off. A storage
        ''' failure still leaves memory disabled.
        ''' </summary>
        Private Shared Sub Deshabilitar()
            ModoOffline.Habilitada = False
            _llave = Nothing
            CatalogoLocal.Descartar()
            Try
                OfflineStore.GuardarValor("paquete", "")
                OfflineStore.GuardarValor("llave", "")
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Nothing is mirrored while offline, so local answers are never stored back as server
        ''' data. Null content is stored as an empty string. Bodies longer than 2,000,000 characters
        ''' are dropped.
        ''' </summary>
        Public Shared Sub Espejar(ruta As String, contenido As String)
            Try
                If Not OfflineStore.Abierto OrElse _cola Is Nothing OrElse ModoOffline.Activo Then
                    Return
                End If
                If contenido Is Nothing Then
                    contenido = ""
                End If
                If contenido.Length > 2000000 Then
                    Return
                End If
                ' Exclusions are matched as substrings of the lowercased route, so an excluded
                ' fragment anywhere in the path or the query skips the reply.
                Dim minusculas As String = ruta.ToLowerInvariant()
                Dim huella As Integer
                For Each excluida As String In Excluidas
                    If minusculas.Contains(excluida) Then
                        Return
                    End If
                Next
                ' The open-session reply carries the cash register id, which is passed to
                ' Preparar. A parse failure here is ignored so that the reply is still mirrored.
                If minusculas.StartsWith("/api/caja/sesion-abierta-usuario") AndAlso contenido <> "" Then
                    Try
                        Dim nodo As JsonNode = JsonNode.Parse(contenido)
                        Dim caja As JsonNode = nodo?("cajaId")
                        If caja IsNot Nothing Then
                            Preparar(caja.GetValue(Of Integer)())
                        End If
                    Catch exCaja As Exception
                    End Try
                End If
                ' This runs before the fingerprint check, so SincronizarTurno sees repeated
                ' identical replies too.
                SincronizarTurno(minusculas, ruta, contenido)
                ' The fingerprint is the string hash of the body, kept per exact route. If a route
                ' is polled twice with the same body, the second call returns here without
                ' queueing anything.
                huella = contenido.GetHashCode()
                SyncLock _huellas
                    Dim previa As Integer
                    If _huellas.TryGetValue(ruta, previa) AndAlso previa = huella Then
                        Return
                    End If
                    ' The new fingerprint is recorded before enqueueing, so a concurrent identical
                    ' reply for the same route is filtered out while this one is still in flight.
                    _huellas(ruta) = huella
                End SyncLock
                ' The queue was created with a capacity of 500, so TryAdd returns at once without
                ' waiting; when the queue is full the reply is not stored and its fingerprint is
                ' taken back, so the same reply is queued again next time.
                If Not _cola.TryAdd((ruta, contenido)) Then
                    ' The fingerprint is removed only if it is still this reply's. A different
                    ' body recorded meanwhile by another thread is kept.
                    SyncLock _huellas
                        Dim actual As Integer
                        If _huellas.TryGetValue(ruta, actual) AndAlso actual = huella Then
                            _huellas.Remove(ruta)
                        End If
                    End SyncLock
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' This is the single consumer of the queue. It blocks until an item arrives, and a failed
        ''' write is skipped so the loop keeps running. On every 300th write (the 300th, the 600th,
        ''' and so on) it prunes the mirror to rows whose route appears among the 3000 newest by ts.
        ''' </summary>
        Private Shared Sub EscribirEspejo()
            For Each item As (ruta As String, json As String) In _cola.GetConsumingEnumerable()
                Try
                    OfflineStore.GuardarEspejo(item.ruta, item.json)
                    If Threading.Interlocked.Increment(_escrituras) Mod 300 = 0 Then
                        ' Pruning opens its own shared-cache connection on the store file instead
                        ' of going through the store's usual write path.
                        Using cn As New SqliteConnection("Data Source=" & OfflineStore.Ruta & ";Cache=Shared")
                            cn.Open()
                            OfflineStore.Ejecutar(cn, "DELETE FROM espejo WHERE ruta NOT IN (SELECT ruta FROM espejo ORDER BY ts DESC LIMIT 3000)")
                        End Using
                    End If
                Catch ex As Exception
                End Try
            Next
        End Sub

        ''' <summary>
        ''' A null body becomes an empty string. Every local reply is typed as UTF-8 JSON whatever
        ''' its status.
        ''' </summary>
        Private Shared Function Resp(estado As Integer, cuerpo As String) As HttpResponseMessage
            Return New HttpResponseMessage(CType(estado, HttpStatusCode)) With {.Content = New StringContent(If(cuerpo, ""), Encoding.UTF8, "application/json")}
        End Function

        Private Shared Function Error400(mensaje As String) As HttpResponseMessage
            ' The anonymous object serializes to a single property named mensaje.
            Return Resp(400, JsonSerializer.Serialize(New With {mensaje}))
        End Function

        Private Shared Function Error400Autorizable(mensaje As String) As HttpResponseMessage
            ' The extra codigo CREDITO_AUTORIZABLE lets the caller tell this credit rejection
            ' apart from a plain 400.
            Return Resp(400, JsonSerializer.Serialize(New With {mensaje, .codigo = "CREDITO_AUTORIZABLE"}))
        End Function

        Public Shared Function NecesitaServidor() As String
            Return "Esta operacion necesita el servidor y ahora no hay conexion. Cuando regrese, vuelve a intentarla."
        End Function

        ''' <summary>
        ''' The path is the text before the first '?', and the rest is parsed as the query. For
        ''' example, "/api/x?a=1" gives "/api/x" and a=1. With no '?', the query collection is
        ''' empty.
        ''' </summary>
        Private Shared Sub Partir(ruta As String, ByRef camino As String, ByRef q As NameValueCollection)
            Dim i As Integer = ruta.IndexOf("?"c)
            camino = If(i < 0, ruta, ruta.Substring(0, i))
            q = HttpUtility.ParseQueryString(If(i < 0, "", ruta.Substring(i + 1)))
        End Sub

        ' Respuestas neutras para evaluadores que sin servidor no deben frenar la venta.
        Private Shared Function Neutra(metodo As String, camino As String) As String
            ' Paths are matched exactly and case-sensitively. /api/tickets-abiertos gets an empty
            ' list only for GET, while other methods fall through to the regex and then to
            ' Nothing.
            Select Case camino
                Case "/api/caja/turno-vigencia"
                    Return "{""vencido"":false}"
                Case "/api/caja/evaluar-recordatorio-retiro"
                    Return "{""excede"":false,""restrictivo"":false,""mensaje"":""""}"
                Case "/api/terminal/para-cobro"
                    Return "{""integrada"":false}"
                Case "/api/precios/cambios"
                    Return "{""articulos"":[],""gen"":0}"
                Case "/api/promociones/evaluar"
                    Return "[]"
                Case "/api/ventas/bajo-costo/evaluar"
                    Return "{""aplica"":false,""renglones"":[]}"
                Case "/api/pos/pedidos-por-surtir", "/api/tickets-abiertos/cajas-destino"
                    Return "[]"
                Case "/api/tickets-abiertos"
                    If metodo = "GET" Then
                        Return "[]"
                    End If
            End Select
            ' The session id may be negative, so /api/caja/sesion/-3/equipo also reports this
            ' device as the session's device.
            If Regex.IsMatch(camino, "^/api/caja/sesion/-?\d+/equipo$") Then
                Return "{""esEsteEquipo"":true,""sinEquipo"":false}"
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Sources are tried in a fixed order and the first non-null answer wins: local tickets,
        ''' shift, catalog, credit, key validation, neutral replies, queued sales, the mirror, then
        ''' fixed defaults. Earlier sources therefore shadow mirrored data. An
        ''' InvalidOperationException becomes a 400 carrying its message, other exceptions reach the
        ''' caller, and Nothing means no local answer.
        ''' </summary>
        Public Shared Function RespuestaLocal(ruta As String) As HttpResponseMessage
            Dim camino As String = Nothing
            Dim q As NameValueCollection = Nothing
            Partir(ruta, camino, q)
            Try
                Dim ticket As String = TicketLocal(camino, q)
                If ticket IsNot Nothing Then
                    Return Resp(200, ticket)
                End If
                Dim turno As String = RespuestaTurnoLocal(ruta, camino, q)
                If turno IsNot Nothing Then
                    Return Resp(200, turno)
                End If
                Dim catalogo As String = CatalogoLocal.Atender("GET", camino, q, Nothing)
                If catalogo IsNot Nothing Then
                    ' The catalog signals "not found" with the "<404>" marker rather than with
                    ' Nothing, which would mean "not handled".
                    If catalogo = "<404>" Then
                        Return Resp(404, "")
                    End If
                    Return Resp(200, catalogo)
                End If
                Dim credito As String = CreditoLocal(camino)
                If credito IsNot Nothing Then
                    Return Resp(200, credito)
                End If
                Dim coincidencia As Match = Regex.Match(camino, "^/api/claves-autorizacion/validar/(.+)$")
                If coincidencia.Success Then
                    ' The key segment is unescaped before the lookup. A key with no local match
                    ' gives 404.
                    Dim clave As String = ClaveLocal(Uri.UnescapeDataString(coincidencia.Groups(1).Value))
                    Return If(clave Is Nothing, Resp(404, ""), Resp(200, clave))
                End If
                Dim neutral As String = Neutra("GET", camino)
                If neutral IsNot Nothing Then
                    Return Resp(200, neutral)
                End If
                If camino.StartsWith("/api/documentos/venta/por-intento/") Then
                    Dim intento As String = Uri.UnescapeDataString(camino.Substring("/api/documentos/venta/por-intento/".Length))
                    ' A sale queued under this attempt id is reported as the negative of its queue
                    ' sequence, so seq 17 gives documentoId -17. A sequence of 0 or less gives
                    ' 404.
                    Dim seq As Long = OfflineStore.Escalar(Of Long)("SELECT seq FROM cola WHERE intento=@i", ("@i", CObj(intento)))
                    If seq > 0 Then
                        Return Resp(200, "{""documentoId"":" & (-seq).ToString(_inv) & "}")
                    End If
                    Return Resp(404, "")
                End If
                ' The mirror is read by the full route, query included, as Espejar stored it.
                Dim espejo As String = OfflineStore.LeerEspejo(ruta)
                ' Falls back to the mirrored price route with the same article and branch
                ' parameters, alone or followed by further parameters.
                If espejo Is Nothing AndAlso camino = "/api/precios/caja" AndAlso q("articuloId") IsNot Nothing AndAlso q("sucursalId") IsNot Nothing Then
                    Dim basePrecio As String = "/api/precios/caja?articuloId=" & q("articuloId") & "&sucursalId=" & q("sucursalId")
                    espejo = If(OfflineStore.LeerEspejo(basePrecio), OfflineStore.LeerEspejoComo(basePrecio & "&%"))
                End If
                If espejo IsNot Nothing Then
                    Return Resp(200, espejo)
                End If
                ' These fixed defaults come after the mirror, so a mirrored server value for the
                ' same route takes precedence.
                If camino = "/api/caja/exige-autorizacion-cambio-precio" Then
                    Return Resp(200, "{""valor"":true}")
                End If
                If Regex.IsMatch(camino, "^/api/caja/\d+/tickets-por-default$") Then
                    Return Resp(200, "{""valor"":1}")
                End If
                If Regex.IsMatch(camino, "^/api/caja/\d+/segundos-cambio$") Then
                    Return Resp(200, "{""valor"":10}")
                End If
            Catch ex As InvalidOperationException
                Return Error400(ex.Message)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' The URL is parsed with Uri, so it must be absolute, and only its path and query are
        ''' used. If a case inside the Select does not return, the catalog and then the neutral
        ''' replies are tried. Returning Nothing means the POST cannot be served locally.
        ''' </summary>
        Public Shared Function RespuestaPostLocal(url As String, json As String, intento As String) As HttpResponseMessage
            Dim camino As String = Nothing
            Dim q As NameValueCollection = Nothing
            Partir(New Uri(url).PathAndQuery, camino, q)
            Try
                Select Case camino
                    Case "/api/documentos/venta"
                        Return Encolar(json, intento)
                    ' When EscrituraDeTurno returns Nothing, control leaves the Select and falls
                    ' through to the catalog.
                    Case "/api/caja/abrir", "/api/caja/cerrar", "/api/caja/movimiento-manual", "/api/cxc/cobro", "/api/cxp/pago", "/api/inventario/movimiento", "/api/precios/caja/guardar", "/api/documentos/compra"
                        Dim escritura As HttpResponseMessage = EscrituraDeTurno(camino, json, intento)
                        If escritura IsNot Nothing Then
                            Return escritura
                        End If
                    Case "/api/sesion/autorizar-supervisor"
                        Dim autorizado As String = AutorizarSupervisorLocal(json)
                        If autorizado IsNot Nothing Then
                            Return Resp(200, autorizado)
                        End If
                        Return Error400("Usuario, contrasena o permiso de autorizacion incorrectos. Sin servidor solo autoriza un supervisor que ya haya autorizado o entrado en esta caja con servidor.")
                    Case "/api/auditoria/registrar-autorizacion"
                        ' The audit record is acknowledged without being stored anywhere.
                        Return Resp(200, "{""ok"":true}")
                    Case "/api/autorizacion-cambio-precio/evaluar"
                        ' One boolean is produced per line, true when the list price and the sale
                        ' price differ by more than 0.0001. For example, 10 against 9.5 gives
                        ' true, while 10 against 10.00005 gives false. Field names are matched
                        ' case-insensitively through Campo.
                        Dim cuerpo As JsonNode = JsonNode.Parse(json)
                        Dim requiere As New JsonArray()
                        For Each renglon As JsonNode In CType(Campo(cuerpo, "Renglones"), JsonArray)
                            Dim lista As Decimal = Dec(Campo(renglon, "PrecioLista"))
                            Dim venta As Decimal = Dec(Campo(renglon, "PrecioVenta"))
                            requiere.Add(Math.Abs(lista - venta) > 0.0001D)
                        Next
                        Return Resp(200, (New JsonObject() From {{"requiere", requiere}}).ToJsonString())
                End Select
                Dim catalogo As String = CatalogoLocal.Atender("POST", camino, q, json)
                If catalogo IsNot Nothing Then
                    Return Resp(200, catalogo)
                End If
                Dim neutral As String = Neutra("POST", camino)
                If neutral IsNot Nothing Then
                    Return Resp(200, neutral)
                End If
            Catch ex As InvalidOperationException
                Return Error400(ex.Message)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Keys are matched ignoring case. A node that is not an object, or a missing key, gives
        ''' Nothing.
        ''' </summary>
        Private Shared Function Campo(o As JsonNode, nombre As String) As JsonNode
            Dim objeto As JsonObject = TryCast(o, JsonObject)
            If objeto Is Nothing Then
                Return Nothing
            Else
                For Each par As KeyValuePair(Of String, JsonNode) In objeto
                    If String.Equals(par.Key, nombre, StringComparison.OrdinalIgnoreCase) Then
                        Return par.Value
                    End If
                Next
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' A missing node gives 0. If the node does not hold a decimal directly, for example the
        ''' string "12.5", its text is parsed with the invariant culture. If that parse also fails,
        ''' the result is 0.
        ''' </summary>
        Private Shared Function Dec(n As JsonNode) As Decimal
            If n Is Nothing Then
                Return 0D
            End If
            Try
                Return n.GetValue(Of Decimal)()
            Catch ex As Exception
                Decimal.TryParse(n.ToString(), NumberStyles.Float, _inv, Dec)
            End Try
        End Function

        Private Shared Function Num(d As Decimal) As String
            ' The invariant culture is used with up to twenty decimals and no trailing zeros, so
            ' 12.50 gives "12.5" and 3.0 gives "3".
            Return d.ToString("0.####################", _inv)
        End Function
    End Class

End Namespace
