Imports System.Net
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports Microsoft.Data.Sqlite

Namespace Offline
Partial Public NotInheritable Class ContingenciaCliente

#Region " Pruebas de tickets de credito y pagos de crédito sin conexion "

    ''' <summary>Prueba el ticket de credito SIN conexion con el cliente real. Prepara la caja,
    ''' emite la venta sin servidor, la entrega y compara su ticket con el del servidor.</summary>
    ''' <param name="escribir">Recibe cada avance de la prueba a medida que ocurre.</param>
    ''' <param name="cajaId">Codigo de la caja que lo emite.</param>
    ''' <param name="sucursalId">Sucursal que abre el turno.</param>
    ''' <param name="usuarioId">Usuario del turno.</param>
    ''' <param name="clienteId">Cliente con credito al que se le vende.</param>
    ''' <param name="articuloId">Articulo que se vende (va en las lineas; nada mas).</param>
    ''' <param name="carpeta">Carpeta donde deja los tickets para revision.</param>
    ''' <param name="contado">Si emite el alta de contado del cliente (efectivo) -true- o la venta a
    ''' credito -false- (predeterminado).</param>
    Public Shared Function ProbarTicketCredito(escribir As Action(Of String),
                                               cajaId As Integer, sucursalId As Integer, usuarioId As Integer,
                                               clienteId As Integer, articuloId As Integer,
                                               carpeta As String,
                                               Optional contado As Boolean = False) As Integer

        Dim fallas = 0

        Dim Anotar = Sub(cierto As Boolean, letrero As String)
                         If Not cierto Then fallas += 1
                         If escribir IsNot Nothing Then escribir(If(cierto, "OK ", "MAL ") & letrero)
                     End Sub
        ' This polls every 150 ms and checks once more after the time is up, so a condition met at
        ' the last moment still counts.
        Dim Esperar = Function(condicion As Func(Of Boolean), segundos As Integer) As Boolean
                          Dim sw = Stopwatch.StartNew()
                          While sw.Elapsed.TotalSeconds < segundos
                              If condicion() Then Return True
                              Threading.Thread.Sleep(150)
                          End While
                          Return condicion()
                      End Function

        ' prepara la caja
        Preparar(cajaId)
        ' This waits up to 120 seconds for the register to be out of bridging and without
        ' connection.
        Anotar(Esperar(Function() Not _listoParaPuenteo AndAlso ModoOffline.EstadoActual = ModoOffline.Estado.SinConexion,
                       120), "la caja " & cajaId & " quedo preparada para trabajar sin servidor")
        ' Without the key nothing can be issued offline, so the test stops with one more failure.
        If _llave Is Nothing Then fallas += 1 : Return fallas

        Anotar(Esperar(Function() LlavePaquete IsNot Nothing, 120),
               "la caja bajo el paquete nuevo (con el beneficiario del pagare y el codigo de la caja)")
        RefrescarCredito(True)

        ' el cliente y el articulo a vender
        Dim cliente = ClienteDeCredito(clienteId)
        Anotar(Not cliente Is Nothing AndAlso cliente.Nombre <> "", "la caja se llevo el nombre del cliente con su credito (" & cliente?.Nombre & ")")
        Dim art = CatalogoLocal.Paquete.Articulos.FirstOrDefault(Function(a) a.Id = articuloId)
        Anotar(Not art Is Nothing, "el articulo " & articuloId & " viaja en el paquete de la caja")

        ' FirstOrDefault gives 0 when there is no credit payment method, and the check below stops
        ' the test on that.
        Dim formaCredito = If(Credito()?.FormasCredito, New List(Of Integer)).FirstOrDefault()
        Anotar(formaCredito > 0, "hay una forma de pago a credito")
        If cliente Is Nothing OrElse art Is Nothing OrElse formaCredito <= 0 Then Return fallas

        ' el precio que pinta el punto de venta: de la lista del cliente
        Dim precio = CatalogoLocal.PrecioParaCantidad(art, cliente.ListaPrecioId, Nothing, 2D)
        Anotar(precio.HasValue AndAlso precio.Value > 0,
               "el articulo tiene precio en la lista del cliente (" & If(precio IsNot Nothing, precio.Value.ToString(_inv), "sin precio") & ")")
        ' Only a missing price stops the test. A zero price is counted as a failure but the sale
        ' is still issued.
        If precio Is Nothing Then Return fallas

        ' espera a que ninguna otra entrega tenga tomada la caja y la toma
        If Not Esperar.Invoke(Function() Threading.Interlocked.CompareExchange(_entregando, 1, 0) = 0, 30) Then fallas += 1 : Return fallas
        Dim urlTicketDeServidor = ""
        Dim seqLocal As Long
        ' The Finally always turns forced offline mode off and writes _entregando back to 0. That
        ' includes the early Return taken when the sale was never queued.
        Try
            ModoOffline.Forzar(True)
            ' limpio lo que quedo de otras pruebas de credito en la cola (para que no se sume)
            OfflineStore.Transaccion(Sub(cn)
                                         ' Matching on the text "QA ticket a credito" retires
                                         ' entries left by earlier runs so they don't add up. This
                                         ' run's shift and sale carry the same text, so the next
                                         ' run retires them as well.
                                         OfflineStore.Ejecutar(cn, "UPDATE cola SET estado='REVISADA' " &
                                            "WHERE estado IN ('RECHAZADA','PENDIENTE') AND cuerpo LIKE '%QA ticket a credito%'")
                                     End Sub)
            ' Saving an empty value makes LeerTurno return Nothing, so the test starts with no
            ' saved shift.
            GuardarTurno(Nothing)
            Dim urlBase = ClienteApi.UrlBase

            ' abre turno sin servidor
            Dim uuidApertura = Guid.NewGuid().ToString()
            Dim apertura = RespuestaPostLocal(urlBase & "/api/caja/abrir",
                (New JsonObject From {
                    {"SucursalId", sucursalId}, {"UsuarioId", usuarioId},
                    {"FondoInicial", 0D}, {"CajaId", cajaId}, {"Observaciones", "QA ticket a credito"}
                }).ToJsonString(), uuidApertura)
            Anotar(Not apertura Is Nothing AndAlso apertura.StatusCode = HttpStatusCode.OK, "abre turno sin servidor")
            ' The local shift id is the queue sequence of its opening request with the sign
            ' flipped. A seq of 12 gives CajaSesionId -12, and the sale below is tied to the shift
            ' through that negative id.
            Dim turnoId = -OfflineStore.Escalar(Of Long)("SELECT seq FROM cola WHERE intento=@i", ("@i", CType(uuidApertura, Object)))

            ' la venta: si no era contado, le asigno el cliente y la forma de pago a credito
            ' (el total de la venta = 2 articulos x el precio que le dio el punto de venta);
            ' si era contado, le asigno la forma de pago en EFECTIVO y suelto al cliente
            Dim total = Math.Round(2D * precio.Value, 2)
            Dim ventaObjeto As JsonObject
            Dim uuidVenta = Guid.NewGuid().ToString()

            ' The payment amount is 2 times the price, rounded to 2 decimals. A price of 3.3333
            ' gives 6.6666, which is paid as 6.67.
            ventaObjeto = New JsonObject From {
                {"TipoDocumentoCodigo", "VS0201"}, {"SucursalId", sucursalId}, {"AlmacenId", CatalogoLocal.Paquete.AlmacenId},
                {"UsuarioId", usuarioId}, {"CajaSesionId", turnoId}, {"MonedaId", 1},
                {"ClienteId", clienteId}, {"IntentoId", uuidVenta}, {"Observaciones", "QA ticket a credito"},
                {"Lineas", New JsonArray From {New JsonObject From {
                    {"ArticuloId", articuloId}, {"AlmacenId", CatalogoLocal.Paquete.AlmacenId},
                    {"UnidadId", art.UnidadBaseId}, {"Cantidad", 2D}, {"PrecioUnitario", precio.Value}, {"DescuentoPct", 0D}
                }}},
                {"Pagos", New JsonArray From {New JsonObject From {
                    {"FormaPagoId", formaCredito}, {"Importe", total}
                }}}
            }

            ' si es contado: le asigno la forma de pago en EFECTIVO y suelto al cliente
            If contado Then
                Dim formasCombo = FormasConocidas()
                ' The cash method is the first id whose short code is "EFE", ignoring case, or 0
                ' when none is known.
                Dim efectivo = formasCombo.Where(Function(kv) String.Equals(kv.Value.Item1, "EFE", StringComparison.OrdinalIgnoreCase)) _
                    .Select(Function(kv) kv.Key).FirstOrDefault()
                Anotar(efectivo > 0, "la caja conoce la forma de pago en efectivo")

                ' Dropping ClienteId turns the sale into a plain cash sale with no client on it.
                ventaObjeto.Remove("ClienteId")
                ventaObjeto("Pagos") = New JsonArray From {New JsonObject From {
                    {"FormaPagoId", efectivo}, {"Importe", total},
                    {"Recibido", total + 70D}    ' da 70 de cambio
                }}
            End If

            Dim resp = RespuestaPostLocal(urlBase & "/api/documentos/venta", ventaObjeto.ToJsonString(), uuidVenta)
            Dim contenido = If(resp Is Nothing, "", resp.Content.ReadAsStringAsync().GetAwaiter().GetResult())
            Anotar(Not resp Is Nothing AndAlso resp.StatusCode = HttpStatusCode.OK,
                   "venta a credito sin servidor" & If(resp Is Nothing, " (no la atendio)", " (" & CInt(resp.StatusCode) & " " & contenido & ")"))
            seqLocal = OfflineStore.Escalar(Of Long)("SELECT seq FROM cola WHERE intento=@i", ("@i", CType(uuidVenta, Object)))
            ' Without a queue sequence there is nothing to deliver or compare, so the test stops
            ' with one more failure.
            If seqLocal <= 0 Then fallas += 1 : Return fallas

            ' el ticket emitido sin servidor
            urlTicketDeServidor = TextoTicket(seqLocal)
            If urlTicketDeServidor Is Nothing Then urlTicketDeServidor = ""
            If contado Then
                Anotar(Not urlTicketDeServidor.Contains("PAGARE"), "el ticket de contado no lleva pagare")
            Else
                Anotar(urlTicketDeServidor.Contains(cliente.Nombre), "el ticket sin servidor lleva el nombre del cliente")
                Anotar(urlTicketDeServidor.Contains("PAGARE") AndAlso urlTicketDeServidor.Contains("Debo y pagare"),
                       "el ticket sin servidor lleva el pagare")
            End If
            Anotar(Not urlTicketDeServidor.ToUpperInvariant().Contains("SIN CONEXION") AndAlso
                   Not urlTicketDeServidor.ToUpperInvariant().Contains("SIN SERVIDOR"), "no dice que se emitio sin servidor")
            Anotar(urlTicketDeServidor.TrimEnd().EndsWith("sc"), "solo lleva la marca sc al pie")
        Finally
            ModoOffline.Forzar(False)
            Threading.Volatile.Write(_entregando, 0)
        End Try

        ' lo llevo al servidor
        Entregar()
        ' The state and its note are joined with a space, so only the prefix is checked for
        ' ENTREGADA.
        Dim estado = OfflineStore.Escalar(Of String)("SELECT estado || ' ' || COALESCE(nota,'') FROM cola WHERE seq=@s", ("@s", CType(seqLocal, Object)))
        Anotar(estado.StartsWith("ENTREGADA"), "la venta entro al servidor (" & estado & ")")
        Dim documentoId As Long = 0
        ' documentoId comes from the result the delivery stored. With no result, '{}' is used, and
        ' any parse or conversion error leaves it at 0.
        Try : documentoId = Convert.ToInt64(Dec(Campo(JsonNode.Parse(OfflineStore.Escalar(Of String)("SELECT COALESCE(resultado,'{}') FROM cola WHERE seq=@s", ("@s", CType(seqLocal, Object)))), "documentoId")))
        Catch : End Try
        Anotar(documentoId > 0, "el servidor le dio documento (" & documentoId & ")")
        If documentoId <= 0 Then Return fallas

        ' el ticket del servidor (lo imprime pidiendo su texto)
        Dim ticketServidor = ClienteApi.OffCrudoGet("/api/tickets/venta/" & documentoId.ToString(_inv))
        Anotar(ticketServidor.Item1 = 200, "el servidor entrega el ticket de ese documento (" & ticketServidor.Item1 & ")")
        If ticketServidor.Item1 <> 200 Then Return fallas
        Dim textoServidor = If(Campo(JsonNode.Parse(ticketServidor.Item2), "texto")?.ToString(), "")

        ' Line endings and trailing spaces are ignored, and so are blank lines at the end. "A
        ' \r\nB\r\n\r\n" becomes ["A","B"].
        Dim NormalizarTicket As Func(Of String, List(Of String)) =
            Function(t As String)
                Dim renglones = t.Replace(vbCrLf, vbLf).Split(vbLf).Select(Function(x) x.TrimEnd()).ToList
                While renglones.Count > 0 AndAlso renglones(renglones.Count - 1) = ""
                    renglones.RemoveAt(renglones.Count - 1)
                End While
                Return renglones
            End Function

        Dim renglonesLocales = NormalizarTicket(urlTicketDeServidor)
        ' se le quita la marca sc al ticket emitido sin servidor para compararlo
        If renglonesLocales.Count > 0 AndAlso renglonesLocales(renglonesLocales.Count - 1) = "sc" Then renglonesLocales.RemoveAt(renglonesLocales.Count - 1)
        ' Blank lines left above the removed "sc" mark are dropped too, so the spacing before the
        ' mark is not counted as a difference.
        While renglonesLocales.Count > 0 AndAlso renglonesLocales(renglonesLocales.Count - 1) = ""
            renglonesLocales.RemoveAt(renglonesLocales.Count - 1)
        End While
        Dim renglonesServidor = NormalizarTicket(textoServidor)
        ' los llevo a carpetas para revisarlos a ojo
        If carpeta <> "" Then
            ' The contado- and credito- prefixes keep the files of both modes apart. Each run
            ' overwrites the files of its mode.
            IO.Directory.CreateDirectory(carpeta)
            Dim etiquetaTicket = If(contado, "contado-", "credito-")
            IO.File.WriteAllText(IO.Path.Combine(carpeta, etiquetaTicket & "ticket-sin-servidor.txt"), urlTicketDeServidor)
            IO.File.WriteAllText(IO.Path.Combine(carpeta, etiquetaTicket & "ticket-con-servidor.txt"), textoServidor)
        End If

        ' renglon por renglon: el ticket de la prueba sin servidor debe salir igual al del servidor
        Dim diferencias = New List(Of String)
        ' The loop runs up to the longer ticket, and a line missing on either side shows as
        ' "<falta>".
        For i = 0 To Math.Max(renglonesLocales.Count, renglonesServidor.Count) - 1
            Dim deLocales = If(i < renglonesLocales.Count, renglonesLocales(i), "<falta>")
            Dim deServidor = If(i < renglonesServidor.Count, renglonesServidor(i), "<falta>")
            If Not deLocales = deServidor Then
                diferencias.Add("    renglon " & (i + 1) & vbCrLf &
                                "      sin servidor: [" & deLocales & "]" & vbCrLf &
                                "      con servidor: [" & deServidor & "]")
            End If
        Next
        Anotar(diferencias.Count = 0, "el ticket sin servidor es IGUAL al del servidor, renglon por renglon (" &
               renglonesLocales.Count & " renglones; distintos: " & diferencias.Count & ")")
        ' Only the first 25 differences are written, while the count above includes all of them.
        For Each d In diferencias.Take(25) : escribir?.Invoke(d) : Next
        escribir?.Invoke("    documento " & documentoId & " turno local " & seqLocal)
        Return fallas
    End Function

    ' el turno guardado en la caja
    Private Shared Function LeerTurno() As JsonObject
        Try
            Dim t = OfflineStore.LeerValor("turno")
            If String.IsNullOrEmpty(t) Then Return Nothing
            Return TryCast(JsonNode.Parse(t), JsonObject)
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Sub GuardarTurno(t As JsonObject)
        OfflineStore.GuardarValor("turno", If(t Is Nothing, "", t.ToJsonString()))
    End Sub

    ''' <summary>
    ''' Returns 0 when the field is missing or cannot be converted.
    ''' </summary>
    Private Shared Function TLong(t As JsonObject, nombre As String) As Long
        Try
            Dim n = t?(nombre)
            If n Is Nothing Then Return 0
            Return Convert.ToInt64(Dec(n))
        Catch
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Returns False when the flag is missing or is not a boolean.
    ''' </summary>
    Private Shared Function TAbierta(t As JsonObject) As Boolean
        Try : Return Not t Is Nothing AndAlso Not t("abierta") Is Nothing AndAlso t("abierta").GetValue(Of Boolean)()
        Catch : Return False : End Try
    End Function
    ''' <summary>
    ''' Counts any open or close request still pending, and treats a query error as none pending.
    ''' </summary>
    Private Shared Function TurnoPendiente() As Boolean
        Try : Return OfflineStore.Escalar(Of Integer)("SELECT COUNT(*) FROM cola WHERE tipo IN ('ABRIR','CIERRE') AND estado='PENDIENTE'") > 0
        Catch : Return False : End Try
    End Function

    ' Con la respuesta de la consulta de turno abierto guarda el turno del servidor en la caja,
    ' o marca cerrado el turno del usuario si el servidor ya no le da ninguno.
    Friend Shared Sub SincronizarTurno(baja As String, ruta As String, contenido As String)
        ' Any failure is swallowed, and the saved shift is kept as it was last written.
        Try
            If Not baja.StartsWith("/api/caja/sesion-abierta-usuario?") AndAlso
               Not baja.StartsWith("/api/caja/sesion-abierta-cualquier-lado?") Then Return
            ' Los turnos pendientes (abrir/cerrar) mandan.
            If TurnoPendiente() Then Return
            Dim ruta1 As String = Nothing
            Dim query As System.Collections.Specialized.NameValueCollection = Nothing
            Partir(ruta, ruta1, query)
            Dim usuario As Integer
            ' A missing or non-numeric value leaves the user or branch at 0. A user of 0 never
            ' closes a shift, and a branch of 0 is not saved.
            Integer.TryParse(query("usuarioId"), usuario)
            Dim sucursal As Integer
            Integer.TryParse(query("sucursalId"), sucursal)

            ' Reading and rewriting the saved shift happen under one lock so two replies cannot
            ' interleave.
            SyncLock _candadoTurno
                Dim turnoGuardado As JsonObject = LeerTurno()
                ' Non-empty content means the server has an open shift, and it replaces the saved
                ' one. Otherwise the saved shift is closed only when it is open, a user came in
                ' the query, and it belongs to that user. In every other case it is left
                ' untouched.
                If Not String.IsNullOrWhiteSpace(contenido) Then
                    ' el servidor tiene un turno abierto
                    Dim desdeServidor = TryCast(JsonNode.Parse(contenido), JsonObject)
                    If desdeServidor Is Nothing Then Return
                    Dim desdeId = TLong(desdeServidor, "id")
                    ' A reply without a positive id is ignored and the saved shift is kept.
                    If desdeId <= 0 Then Return
                    ' me lo quedo con sus datos y el DTO completo
                    GuardarTurno(New JsonObject From {
                        {"id", desdeId}, {"local", False}, {"abierta", True},
                        {"usuarioId", CInt(TLong(desdeServidor, "usuarioAperturaId"))},
                        {"sucursalId", CInt(TLong(desdeServidor, "sucursalId"))},
                        {"cajaId", CInt(TLong(desdeServidor, "cajaId"))},
                        {"dto", JsonNode.Parse(contenido)}
                    })
                    ' y la sucursal de la consulta
                    If sucursal > 0 Then OfflineStore.GuardarValor("sucursalId", sucursal.ToString(_inv))
                ElseIf Not turnoGuardado Is Nothing AndAlso TAbierta(turnoGuardado) AndAlso usuario > 0 AndAlso TLong(turnoGuardado, "usuarioId") = usuario Then
                    ' el servidor ya no tiene turno abierto de este usuario: lo marco cerrado
                    turnoGuardado("abierta") = False
                    GuardarTurno(turnoGuardado)
                End If
            End SyncLock
        Catch
        End Try
    End Sub

    ' Del combo de formas de pago guardado en el espejo saca el codigo corto y el nombre de
    ' cada forma de pago que conoce esta caja.
    Private Shared Function FormasConocidas() As Dictionary(Of Integer, (String, String))
        ' Columns are found by name, ignoring case. Without an id column the map is empty. A
        ' missing code gives "", and a missing name gives "Forma " plus the id. A repeated id
        ' keeps its last row, and any error returns what was read up to that point.
        Dim mapa As New Dictionary(Of Integer, (String, String))
        Try
            Dim texto = OfflineStore.LeerEspejo(RutaComboFormas)
            If texto Is Nothing Then Return mapa
            Dim nodo = JsonNode.Parse(texto)
            Dim columnas = CType(Campo(nodo, "columnas"), JsonArray)
            Dim iId = -1, iCod = -1, iNom = -1
            For i = 0 To columnas.Count - 1
                Select Case Campo(columnas(i), "nombre")?.ToString().ToLowerInvariant()
                    Case "id" : iId = i
                    Case "codigo" : iCod = i
                    Case "nombre" : iNom = i
                End Select
            Next
            If iId < 0 Then Return mapa
            For Each fila As JsonArray In CType(Campo(nodo, "filas"), JsonArray)
                Dim id = Convert.ToInt32(Dec(fila(iId)))
                mapa(id) = (If(iCod >= 0, fila(iCod)?.ToString(), ""),
                            If(iNom >= 0, fila(iNom)?.ToString(), "Forma " & id))
            Next
        Catch
        End Try
        Return mapa
    End Function

    ''' <summary>
    ''' An id that the map does not know is not cash.
    ''' </summary>
    Private Shared Function EsEfectivo(formas As Dictionary(Of Integer, (String, String)), id As Integer) As Boolean
        Dim f As (String, String) = Nothing
        Return formas.TryGetValue(id, f) AndAlso String.Equals(f.Item1, "EFE", StringComparison.OrdinalIgnoreCase)
    End Function

    ' Recolecta los cobros (VENTAS) registrados sin servidor en un turno local, leyendo todo
    ' lo que quedo en la cola de ese turno y mas alla del punto de partida -desdeSeq-.
    Private Shared Function VentasDeCola(turnoId As Long, desdeSeq As Long) As List(Of (Long, List(Of PagoDTO)))
        Dim salida As New List(Of (Long, List(Of PagoDTO)))
        ' los pagos pueden quedar registrados contra otro turno; el mapa inverso permite
        ' reconocerlos como del turno actual.
        Dim inverso = LeerMapaInverso()
        ' Only non-rejected sales after desdeSeq are read, in queue order. An entry that fails to
        ' parse is skipped, and missing Pagos become an empty list.
        For Each f In OfflineStore.Filas("SELECT seq, cuerpo FROM cola WHERE tipo='VENTA' " & "AND estado<>'RECHAZADA' AND seq>@s ORDER BY seq", ("@s", CType(desdeSeq, Object)))
            Try
                Dim nodo = JsonNode.Parse(Convert.ToString(f(1)))
                Dim caja = Convert.ToInt64(Dec(Campo(nodo, "CajaSesionId")))
                Dim real As Long
                ' A sale belongs to the shift when its CajaSesionId is the shift id itself, or an
                ' id that the inverse map resolves to it.
                If caja = turnoId OrElse (inverso.TryGetValue(caja, real) AndAlso real = turnoId) Then
                    Dim pagos = JsonSerializer.Deserialize(Of List(Of PagoDTO))(Campo(nodo, "Pagos").ToJsonString(), _json)
                    salida.Add((Convert.ToInt64(f(0)), If(pagos, New List(Of PagoDTO)())))
                End If
            Catch
            End Try
        Next
        Return salida
    End Function

#End Region

End Class
End Namespace
