' Keeps a register usable while the server is unreachable: it copies server responses into a local
' store and later answers requests from that store and from local catalogs. Iniciar opens the
' store, reloads the saved package and key, gives ModoOffline its probe and the callback for when
' the connection returns, and starts one background writer thread. Espejar runs while online and
' feeds a bounded queue that EscribirEspejo drains. RespuestaLocal and RespuestaPostLocal try
' local sources in a fixed order and return Nothing when none answers. All state is shared fields,
' with interlocked flags and locks guarding concurrent callers.
Imports System.Collections.Concurrent
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web
Imports Microsoft.Data.Sqlite

Namespace Offline

    ''' <summary>Modo contingencia del lado del cliente.</summary>
    Partial Public NotInheritable Class ContingenciaCliente

#Region "Estado"
        ''' <summary>
        ''' Key decoded from the base64 "llave" value saved with the package; Deshabilitar sets it
        ''' back to Nothing.
        ''' </summary>
        Private Shared _llave As Byte()
        ''' <summary>
        ''' Register whose package is loaded, 0 when none; CargarDeDisco resets it on every store
        ''' opened.
        ''' </summary>
        Private Shared _cajaId As Integer
        ''' <summary>
        ''' Flag that is 0 or 1: Preparar launches PrepararAhora only when swapping in 1 finds the
        ''' flag was not already 1, so at most one preparation starts at a time.
        ''' </summary>
        Private Shared _preparando As Integer
        Private Shared _entregando As Integer
        ''' <summary>
        ''' Holds at most 500 pending route/content pairs; it is created once in Iniciar and
        ''' consumed only by the EscribirEspejo thread.
        ''' </summary>
        Private Shared _cola As BlockingCollection(Of (ruta As String, contenido As String))
        ''' <summary>
        ''' Counts mirror writes; every 300th write also prunes the mirror table.
        ''' </summary>
        Private Shared _escrituras As Integer
        Private Const NotaTurnoSinAbrir As String = "El turno donde se hizo no se pudo abrir en el servidor."
        Private Shared _refrescando As Integer
        Private Shared _refrescarOtraVez As Integer
        Private Shared _reloj As System.Threading.Timer
        Private Const RutaComboFormas As String = "/api/cxc/formas-pago-contado-para-combo"
        Private Const RutaFormasCatalogo As String = "/api/catalogos/tabla/cat_formas_pago?soloActivos=True"
        Private Shared ReadOnly _json As New JsonSerializerOptions() With {.PropertyNameCaseInsensitive = True}
        Private Shared ReadOnly _inv As CultureInfo = CultureInfo.InvariantCulture
        Private Shared _serie As String = ""
        Private Shared _terminal As String = ""
        ''' <summary>
        ''' UTC time checked by Preparar: the same register is not prepared again within 5 minutes
        ''' of it.
        ''' </summary>
        Private Shared _ultimaPreparacion As DateTime = DateTime.MinValue

        ''' <summary>
        ''' Route to the hash of the content last queued for it, so a repeated identical response is
        ''' not written again; every access is under SyncLock on this dictionary.
        ''' </summary>
        Private Shared ReadOnly _huellas As New Dictionary(Of String, Integer)

        ''' <summary>
        ''' Matched as substrings of the lowercased route, so "/pdf" anywhere in a route keeps it
        ''' out of the mirror.
        ''' </summary>
        Private Shared ReadOnly Excluidas As String() = {
            "/pdf", "/foto", "/imagen", "/api/cache-imagenes", "/api/admin", "/api/reportes",
            "/api/documentos/venta/por-intento",
            "/api/pos/credito-contingencia", "/api/pos/claves-supervisor-contingencia",
            "/api/claves-autorizacion"}

        Private Shared _ultimoCredito As DateTime = DateTime.MinValue
        Private Shared _ultimoSupervisores As DateTime = DateTime.MinValue
        Private Shared ReadOnly _candadoTurno As New Object()
        ''' <summary>
        ''' Captures the session id, which may be negative, and the action segment after it.
        ''' </summary>
        Private Shared ReadOnly _reTurno As New Regex("^/api/caja/sesion/(-?\d+)/([a-z\-]+)$", RegexOptions.IgnoreCase)

#End Region

        Public Shared Event ColaCambio As ColaCambioEventHandler

#Region "Tiempo del cliente"

        Private Shared _credito As CreditoContingenciaDTO

        Private Shared _supervisores As List(Of (S As SupervisorContingenciaDTO, T As DateTime))

#End Region

        Private Sub New()
        End Sub

        ''' <summary>
        ''' If the store cannot be opened it returns before wiring anything, and any exception is
        ''' swallowed so the caller keeps running without contingency.
        ''' </summary>
        Public Shared Sub Iniciar(urlServidor As String, empresa As String, terminal As String)
            Try
                If Not OfflineStore.Abrir(urlServidor, If(empresa, ""), Nothing) Then
                    Return
                End If
                _terminal = terminal
                CargarDeDisco()
                ModoOffline.Sonda = AddressOf ClienteApi.OffSonda
                ModoOffline.AlVolver = AddressOf Entregar
                ModoOffline.Iniciar(5000)
                ' The queue and writer thread are created only on the first successful call; later
                ' calls reuse them for the newly opened store.
                If _cola Is Nothing Then
                    _cola = New BlockingCollection(Of (ruta As String, contenido As String))(New ConcurrentQueue(Of (ruta As String, contenido As String))(), 500)
                    Dim hilo As New Thread(AddressOf EscribirEspejo) With {.IsBackground = True, .Name = "TELTAREL-espejo"}
                    hilo.Start()
                End If
                IniciarReloj()
                ' Delivery runs on the thread pool so startup does not wait for the server.
                Task.Run(Sub() Entregar())
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Logs the request, then acts only with an open store, a positive register and no active
        ''' offline mode. Example: the same register asked again 3 minutes after the last
        ''' preparation is skipped, while 6 minutes or a different register launches a preparation.
        ''' </summary>
        Public Shared Sub Preparar(cajaId As Integer)
            Nota("preparar(" & CStr(cajaId) & ") abierto=" & CStr(OfflineStore.Abierto) & " activo=" & CStr(ModoOffline.Activo))
            If OfflineStore.Abierto AndAlso cajaId > 0 AndAlso Not ModoOffline.Activo Then
                If cajaId <> _cajaId OrElse Not ((Date.UtcNow - _ultimaPreparacion).TotalMinutes < 5) Then
                    ' Exchange returns the previous flag value; a 1 means a preparation is already
                    ' running.
                    If Threading.Interlocked.Exchange(_preparando, 1) <> 1 Then
                        Task.Run(Sub() PrepararAhora(cajaId))
                    End If
                End If
            End If
        End Sub

        Private Shared Sub CargarDeDisco()
            ' The register prepared belongs to the store just opened (another server or company has its own).
            _cajaId = 0
            Dim paquete As String = OfflineStore.LeerValor("paquete")
            Dim llave As String = OfflineStore.LeerValor("llave")
            ' The package is accepted only when both saved values are non-empty and CatalogoLocal
            ' loads it; otherwise the key and Habilitada are left as they were.
            If Not String.IsNullOrEmpty(paquete) AndAlso Not String.IsNullOrEmpty(llave) AndAlso CatalogoLocal.Cargar(paquete) Then
                _llave = Convert.FromBase64String(llave)
                _serie = If(OfflineStore.LeerValor("serie"), "")
                ' A missing or non-numeric cajaId leaves _cajaId at 0, because TryParse writes 0
                ' on failure.
                Integer.TryParse(OfflineStore.LeerValor("cajaId"), _cajaId)
                ModoOffline.Habilitada = True
            End If
        End Sub

        ''' <summary>
        ''' Appends a timestamped line to errores_offline.txt in the store's folder, using an
        ''' invariant-culture timestamp; failures are ignored, so logging never throws.
        ''' </summary>
        Friend Shared Sub Nota(mensaje As String)
            Try
                File.AppendAllText(Path.Combine(Path.GetDirectoryName(OfflineStore.Ruta), "errores_offline.txt"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", _inv) & "  " & mensaje & vbCrLf)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Clears the in-memory state first, then blanks the saved package and key, so the next
        ''' CargarDeDisco finds empty strings and does not re-enable contingency.
        ''' </summary>
        Private Shared Sub Deshabilitar()
            ModoOffline.Habilitada = False
            _llave = Nothing
            CatalogoLocal.Descartar()
            Try
                OfflineStore.GuardarValor("paquete", "")
                OfflineStore.GuardarValor("llave", "")
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Does nothing while offline mode is active, before Iniciar has created the queue, or for
        ''' content over 2,000,000 characters; a null body is stored as empty text. Every error is
        ''' swallowed so mirroring never disturbs the online request.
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
                Dim rutaMin As String = ruta.ToLowerInvariant()
                Dim huella As Integer
                For Each excluida As String In Excluidas
                    If rutaMin.Contains(excluida) Then
                        Return
                    End If
                Next
                ' The open-session response carries the register id, which starts preparation of
                ' that register's package; malformed JSON is ignored.
                If rutaMin.StartsWith("/api/caja/sesion-abierta-usuario") AndAlso contenido <> "" Then
                    Try
                        Dim nodo As JsonNode = JsonNode.Parse(contenido)
                        Dim caja As JsonNode = nodo?("cajaId")
                        If caja IsNot Nothing Then
                            Preparar(caja.GetValue(Of Integer)())
                        End If
                    Catch
                    End Try
                End If
                SincronizarTurno(rutaMin, ruta, contenido)
                ' A route whose content hashes the same as the last queued content for that route
                ' is dropped here.
                huella = contenido.GetHashCode()
                SyncLock _huellas
                    Dim previa As Integer
                    If _huellas.TryGetValue(ruta, previa) AndAlso previa = huella Then
                        Return
                    End If
                    _huellas(ruta) = huella
                End SyncLock
                ' TryAdd without a timeout fails at once when 500 items are pending. The stored
                ' hash is then removed only if it is still this one, so the next identical
                ' response can be queued again without erasing a newer hash from another thread.
                If Not _cola.TryAdd((ruta, contenido)) Then
                    SyncLock _huellas
                        Dim actual As Integer
                        If _huellas.TryGetValue(ruta, actual) AndAlso actual = huella Then
                            _huellas.Remove(ruta)
                        End If
                    End SyncLock
                End If
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Blocks on the queue for the life of the process and saves each item. On every 300th
        ''' write (300, 600, …) it opens its own shared-cache connection and deletes mirror rows
        ''' whose route is not among the 3000 most recent by ts. Per-item errors are swallowed so
        ''' the loop keeps running.
        ''' </summary>
        Private Shared Sub EscribirEspejo()
            For Each item As (ruta As String, contenido As String) In _cola.GetConsumingEnumerable()
                Try
                    OfflineStore.GuardarEspejo(item.ruta, item.contenido)
                    If Interlocked.Increment(_escrituras) Mod 300 = 0 Then
                        Using con As New SqliteConnection("Data Source=" & OfflineStore.Ruta & ";Cache=Shared")
                            con.Open()
                            OfflineStore.Ejecutar(con, "DELETE FROM espejo WHERE ruta NOT IN (SELECT ruta FROM espejo ORDER BY ts DESC LIMIT 3000)", New (String, Object)() {})
                        End Using
                    End If
                Catch
                End Try
            Next
        End Sub

        ''' <summary>
        ''' A null body becomes empty UTF-8 JSON content carrying the given status code.
        ''' </summary>
        Private Shared Function Resp(estado As Integer, cuerpo As String) As HttpResponseMessage
            Return New HttpResponseMessage(CType(estado, HttpStatusCode)) With {.Content = New StringContent(If(cuerpo, ""), Encoding.UTF8, "application/json")}
        End Function

        Private Shared Function Error400(mensaje As String) As HttpResponseMessage
            Return Resp(400, JsonSerializer.Serialize(New With {.mensaje = mensaje}))
        End Function

        ''' <summary>
        ''' Same 400 shape as Error400, plus a codigo field the caller can test.
        ''' </summary>
        Private Shared Function Error400Autorizable(mensaje As String) As HttpResponseMessage
            Return Resp(400, JsonSerializer.Serialize(New With {.mensaje = mensaje, .codigo = "CREDITO_AUTORIZABLE"}))
        End Function

        Public Shared Function NecesitaServidor() As String
            Return "En este momento no hay conexion con el servidor: puede estar actualizandose (tarda cerca de un minuto) o la red se corto." & Environment.NewLine & Environment.NewLine & "No se perdio nada de lo que ya estaba guardado. Espera un minuto y vuelve a intentarlo." & Environment.NewLine & Environment.NewLine & "Si despues de 5 minutos sigue sin conexion, reportalo a sistemas: ya no es una actualizacion."
        End Function

        ''' <summary>
        ''' Splits at the first '?': "/api/x?a=1" gives camino "/api/x" and a=1, and a route without
        ''' '?' gives an empty collection.
        ''' </summary>
        Private Shared Sub Partir(ruta As String, ByRef camino As String, ByRef q As NameValueCollection)
            Dim pos As Integer = ruta.IndexOf("?"c)
            camino = If(pos < 0, ruta, ruta.Substring(0, pos))
            q = HttpUtility.ParseQueryString(If(pos < 0, "", ruta.Substring(pos + 1)))
        End Sub

        ''' <summary>
        ''' Returns fixed harmless answers for routes that have no local data, or Nothing. For
        ''' "/api/tickets-abiertos" only GET gets "[]"; other methods leave the Select and then fail
        ''' the equipo pattern, so they return Nothing.
        ''' </summary>
        Private Shared Function Neutra(metodo As String, camino As String) As String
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
            If Regex.IsMatch(camino, "^/api/caja/sesion/-?\d+/equipo$") Then
                Return "{""esEsteEquipo"":true,""sinEquipo"":false}"
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Precedence is local ticket, turn, catalog, credit, authorization key, neutral answer,
        ''' lookup by attempt, mirror, then fixed defaults; the first source that answers wins.
        ''' InvalidOperationException becomes a 400 carrying its message, while other exceptions
        ''' propagate.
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
                    ' "<404>" is the catalog's marker for a known route with no record.
                    If catalogo = "<404>" Then
                        Return Resp(404, "")
                    End If
                    Return Resp(200, catalogo)
                End If
                Dim credito As String = CreditoLocal(camino)
                If credito IsNot Nothing Then
                    Return Resp(200, credito)
                End If
                Dim m As Match = Regex.Match(camino, "^/api/claves-autorizacion/validar/(.+)$")
                If m.Success Then
                    ' The key is unescaped before lookup; no local match gives 404.
                    Dim clave As String = ClaveLocal(Uri.UnescapeDataString(m.Groups(1).Value))
                    Return If(clave Is Nothing, Resp(404, ""), Resp(200, clave))
                End If
                Dim neutral As String = Neutra("GET", camino)
                If neutral IsNot Nothing Then
                    Return Resp(200, neutral)
                End If
                If camino.StartsWith("/api/documentos/venta/por-intento/") Then
                    Dim intento As String = Uri.UnescapeDataString(camino.Substring("/api/documentos/venta/por-intento/".Length))
                    ' A sale queued locally is reported with its queue sequence negated, so seq 12
                    ' answers documentoId -12; a seq not above zero gives 404.
                    Dim seq As Long = OfflineStore.Escalar(Of Long)("SELECT seq FROM cola WHERE intento=@i", New (String, Object)() {("@i", CObj(intento))})
                    If seq > 0L Then
                        Return Resp(200, "{""documentoId"":" & (0L - seq).ToString(_inv) & "}")
                    End If
                    Return Resp(404, "")
                End If
                Dim espejo As String = OfflineStore.LeerEspejo(ruta)
                ' Fallback for price lookups: the mirrored price route with the same article and
                ' branch, alone or followed by more parameters (the trailing '&%' is a pattern).
                If espejo Is Nothing AndAlso camino = "/api/precios/caja" AndAlso q("articuloId") IsNot Nothing AndAlso q("sucursalId") IsNot Nothing Then
                    Dim basePrecio As String = "/api/precios/caja?articuloId=" & q("articuloId") & "&sucursalId=" & q("sucursalId")
                    ' Exact base route first, then any mirrored route that starts with it plus
                    ' more parameters.
                    espejo = If(OfflineStore.LeerEspejo(basePrecio), OfflineStore.LeerEspejoComo(basePrecio & "&%"))
                End If
                If espejo IsNot Nothing Then
                    Return Resp(200, espejo)
                End If
                ' Defaults used only when nothing was mirrored: price changes require
                ' authorization, 1 ticket per sale and 10 seconds for change.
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
        ''' The url must be absolute for New Uri. Routes in the Select that produce no answer
        ''' continue to the catalog and neutral checks after it.
        ''' </summary>
        Public Shared Function RespuestaPostLocal(url As String, json As String, intento As String) As HttpResponseMessage
            Dim camino As String = Nothing
            Dim q As NameValueCollection = Nothing
            Partir(New Uri(url).PathAndQuery, camino, q)
            Try
                Select Case camino
                    Case "/api/documentos/venta"
                        Return Encolar(json, intento)
                    Case "/api/caja/abrir", "/api/caja/cerrar", "/api/caja/movimiento-manual", "/api/cxc/cobro",
                         "/api/cxp/pago", "/api/inventario/movimiento", "/api/precios/caja/guardar", "/api/documentos/compra"
                        Dim escritura As HttpResponseMessage = EscrituraDeTurno(camino, json, intento)
                        If escritura IsNot Nothing Then
                            Return escritura
                        End If
                    Case "/api/sesion/autorizar-supervisor"
                        Dim autorizacion As String = AutorizarSupervisorLocal(json)
                        If autorizacion IsNot Nothing Then
                            Return Resp(200, autorizacion)
                        End If
                        Return Error400("Usuario, contrasena o permiso de autorizacion incorrectos. Sin servidor solo autoriza un supervisor que ya haya autorizado o entrado en esta caja con servidor.")
                    Case "/api/auditoria/registrar-autorizacion"
                        Return Resp(200, "{""ok"":true}")
                    Case "/api/autorizacion-cambio-precio/evaluar"
                        ' Each row needs authorization when list and sale price differ by more
                        ' than 0.0001: 10.00 against 9.99 gives true, while a missing price counts
                        ' as 0 through Dec.
                        Dim raiz As JsonNode = JsonNode.Parse(json)
                        Dim requiere As New JsonArray()
                        For Each renglon As JsonNode In DirectCast(Campo(raiz, "Renglones"), JsonArray)
                            Dim precioLista As Decimal = Dec(Campo(renglon, "PrecioLista"))
                            Dim precioVenta As Decimal = Dec(Campo(renglon, "PrecioVenta"))
                            requiere.Add(Of Boolean)(Math.Abs(precioLista - precioVenta) > 0.0001D)
                        Next
                        Dim respuesta As New JsonObject() From {{"requiere", requiere}}
                        Return Resp(200, respuesta.ToJsonString())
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
        ''' Case-insensitive property lookup that returns the first match; a non-object node or a
        ''' missing name gives Nothing.
        ''' </summary>
        Private Shared Function Campo(o As JsonNode, nombre As String) As JsonNode
            Dim obj As JsonObject = TryCast(o, JsonObject)
            If obj Is Nothing Then
                Return Nothing
            End If
            For Each par As KeyValuePair(Of String, JsonNode) In obj
                If String.Equals(par.Key, nombre, StringComparison.OrdinalIgnoreCase) Then
                    Return par.Value
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Null gives 0. A node whose value is not a decimal, such as the string "12.5", is parsed
        ''' as invariant text, and text that cannot be parsed leaves 0.
        ''' </summary>
        Private Shared Function Dec(n As JsonNode) As Decimal
            If n Is Nothing Then
                Return 0D
            End If
            Dim valor As Decimal
            Try
                valor = n.GetValue(Of Decimal)()
            Catch
                Decimal.TryParse(n.ToString(), NumberStyles.Float, _inv, valor)
            End Try
            Return valor
        End Function

        ''' <summary>
        ''' Invariant text without trailing zeros, up to 20 decimals: 12.50 gives "12.5" and 3 gives
        ''' "3".
        ''' </summary>
        Private Shared Function Num(d As Decimal) As String
            Return d.ToString("0.####################", _inv)
        End Function

    End Class

End Namespace
