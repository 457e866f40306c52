' Keeps the offline contingency side of the point of sale inspectable and able to decide credit
' without the server. It uploads a diagnostic snapshot of the local queue and store. It refreshes
' the credit summary and the supervisor key verifiers from the server and caches them. It answers
' credit questions from those caches. The refresh methods write the raw server data into the kv
' table and then swap the in-memory field under _candadoTurno, while Credito and Supervisores
' rebuild those fields from kv while they are still Nothing, so the caches survive a restart
' without network. The credit checks add the VENTA rows still PENDIENTE in cola to the cached
' balances, so offline credit sales count against limits until delivered.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions

Namespace Offline
Partial Public NotInheritable Class ContingenciaCliente

    ' =======================================================================
    '  DIAGNOSTICO DEL SERVIDOR (3.757)
    ' =======================================================================

    ''' <summary>Resume el avance local con verificacion de impacto bajo y sube
    ''' el snapshot a /api/pos/contingencia/diagnostico cada vez que cambia la
    ''' huella, para consultar el estado real sin pedirle el disco al
    ''' cliente. Best-effort.</summary>
    Private Shared Sub MandarDiagnostico()
        Try
            If Not OfflineStore.Abierto OrElse String.IsNullOrEmpty(_terminal) Then Return
            ' The cutoff is three days back, formatted as a UTC ISO string because the SQL filter
            ' compares it as text against creado.
            Dim limite0 = DateTime.UtcNow.AddDays(-3).ToString("yyyy-MM-ddTHH:mm:ss.fffZ", _inv)

            ' The fingerprint is built only from rejected rows and rows reviewed in the last three
            ' days, using each row's seq, state and note.
            Dim filas = OfflineStore.Filas(
                "SELECT seq, estado || ':' || COALESCE(nota,'') FROM cola " &
                "WHERE estado='RECHAZADA' OR (estado='REVISADA' AND creado>@d) ORDER BY seq",
                ("@d", CType(limite0, Object)))
            ' When no such rows exist nothing is sent at all, even if other parts of the snapshot
            ' have changed.
            If filas.Count = 0 Then Return
            Dim clave As String = String.Join(";", filas.Select(
                Function(fr) Convert.ToString(fr(0)) & "=" & Convert.ToString(fr(1))))
            ' Only the first 16 hex characters of the SHA-256 of the joined text are kept, which
            ' is enough to tell whether that set of rows changed.
            Dim huella = Net48Compat.ToHexString(
                Net48Compat.SHA256HashData(Encoding.UTF8.GetBytes(clave))).Substring(0, 16)
            ' If the fingerprint equals the one stored after the last accepted upload, the
            ' snapshot is skipped.
            If OfflineStore.LeerValor("diag:huella") = huella Then Return

            Dim limite = DateTime.UtcNow.AddDays(-3).ToString("yyyy-MM-ddTHH:mm:ss.fffZ", _inv)
            Dim cola = New JsonArray()
            Dim cuerpoBytes As Integer = 0
            ' Rows come newest first, capped at 400: every rejected, pending or reviewed row
            ' regardless of age, plus any row created in the last three days.
            For Each fr In OfflineStore.Filas(
                "SELECT seq, tipo, ruta, intento, estado, COALESCE(nota,''), creado, cuerpo, " &
                "COALESCE(resultado,''), COALESCE(turno_local,'') FROM cola " &
                "WHERE estado IN ('RECHAZADA','PENDIENTE','REVISADA') OR creado>@d " &
                "ORDER BY seq DESC LIMIT 400", ("@d", CType(limite, Object)))
                Dim cuerpo As String = Convert.ToString(fr(7))
                Dim est As String = Convert.ToString(fr(4))
                ' Delivered rows never carry their body, and bodies stop being sent once the
                ' running total passes 1,500,000 characters. The check runs before adding, so with
                ' 1,400,000 accumulated a 200,000 body is still included (total 1,600,000) and
                ' every later, older body is blanked.
                If est = "ENTREGADA" OrElse cuerpoBytes > 1500000 Then cuerpo = ""
                cuerpoBytes += cuerpo.Length
                cola.Add(New JsonObject From {
                    {"seq", Convert.ToInt64(fr(0))}, {"tipo", Convert.ToString(fr(1))}, {"ruta", Convert.ToString(fr(2))},
                    {"intento", Convert.ToString(fr(3))}, {"estado", est}, {"nota", Convert.ToString(fr(5))},
                    {"creado", Convert.ToString(fr(6))}, {"cuerpo", cuerpo}, {"resultado", Convert.ToString(fr(8))},
                    {"turnoLocal", Convert.ToString(fr(9))}
                })
            Next
            Dim kv = New JsonObject()
            ' Only the listed kv keys plus the map: and autoReintento: families are copied into
            ' the snapshot.
            For Each fr In OfflineStore.Filas(
                "SELECT clave, valor FROM kv WHERE clave IN " &
                "('turno','folio','serie','cajaId','sucursalId') " &
                "OR clave LIKE 'map:%' OR clave LIKE 'autoReintento:%'")
                kv(Convert.ToString(fr(0))) = Convert.ToString(fr(1))
            Next
            Dim usuarios = New JsonArray()
            For Each fr In OfflineStore.Filas("SELECT usuario, actualizado FROM usuarios " &
                                              "ORDER BY usuario")
                usuarios.Add(New JsonObject From {
                    {"usuario", Convert.ToString(fr(0))}, {"actualizado", Convert.ToString(fr(1))}})
            Next
            ' Inventario de las memorias locales para detectar el hueco del
            ' 3.750 (memorias de turnos ya entregados que se borraron por el
            ' error de aseo y no hay forma de reconstruir).
            Dim arch = New JsonArray()
            Dim errores As String = ""
            ' Any failure while listing files or reading the log is swallowed, so the snapshot is
            ' still sent with whatever was gathered.
            Try
                Dim carpeta = IO.Path.GetDirectoryName(OfflineStore.Ruta)
                ' Every caja-*.db file beside the open store is listed, and enUso marks the one
                ' that matches the open path, compared case-insensitively.
                For Each info In New IO.DirectoryInfo(carpeta).GetFiles("caja-*.db")
                    arch.Add(New JsonObject From {
                        {"archivo", info.Name}, {"bytes", info.Length},
                        {"modificado", info.LastWriteTime.ToString("yyyy-MM-dd HH:mm:ss", _inv)},
                        {"enUso", String.Equals(info.FullName, OfflineStore.Ruta,
                                                StringComparison.OrdinalIgnoreCase)}})
                Next
                ' Bitacora de errores ignorados del lado local, para verlos
                ' sin pedirle el archivo al cliente.
                Dim rutaErrores = IO.Path.Combine(carpeta, "errores_offline.txt")
                If IO.File.Exists(rutaErrores) Then
                    Dim renglones = IO.File.ReadAllLines(rutaErrores)
                    ' Only the tail of the log is sent: with 200 lines, Skip(50) keeps the last
                    ' 150 joined by line feeds.
                    errores = String.Join(vbLf,
                                          renglones.Skip(Math.Max(0, renglones.Length - 150)))
                End If
            Catch
            End Try

            Dim ultimoAcceso = ConfigCliente.LeerUltimoAcceso()
            Dim nodo = New JsonObject From {
                {"equipo", Environment.MachineName}, {"version", "3.760"},
                {"horaCaja", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", _inv)},
                {"usuario", Sesion.NombreUsuarioActual},
                {"ultimoAcceso", New JsonObject From {
                    {"modo", ultimoAcceso.Modo}, {"usuario", ultimoAcceso.Usuario}, {"esquema", ultimoAcceso.Esquema}}},
                {"memorias", arch}, {"kv", kv}, {"usuarios", usuarios},
                {"cola", cola}, {"errores", errores}}
            Dim nodoTxt = nodo.ToJsonString
            ' The snapshot is serialized first and placed in datos as a string, so it travels as
            ' JSON text nested inside the envelope.
            Dim sobre As String = New JsonObject From {
                {"cajaId", _cajaId}, {"terminal", _terminal}, {"datos", nodoTxt}}.ToJsonString
            Dim resp = ClienteApi.OffCrudoPost("/api/pos/contingencia/diagnostico", sobre,
                                               Guid.NewGuid().ToString())
            ' The fingerprint is saved only on a 2xx answer, so a failed upload is retried in full
            ' on the next call.
            If resp.Item1 >= 200 AndAlso resp.Item1 < 300 Then
                OfflineStore.GuardarValor("diag:huella", huella)
            Else
                Nota("diagnostico al servidor: respondio " & CStr(resp.Item1))
            End If
        Catch ex As Exception
            ' Every failure ends here as a note, so callers never see an exception from this
            ' method.
            Nota("diagnostico al servidor: " & ex.Message)
        End Try
    End Sub

    ' =======================================================================
    '  AUTOSTCONTROL DE CREDITO (3.744)
    ' =======================================================================

    ''' <summary>Refresca el resumen autostcontrol a credito si paso el TTL
    ''' (3 min). Best-effort: si el servidor no responde se conserva el ultimo
    ''' copiado a disco. Solo desde modo ESPERA, sin cola pendiente.</summary>
    Friend Shared Sub RefrescarCredito(Optional forzar As Boolean = False)
        Try
            ' A refresh only happens with a known caja, contingency enabled but not active, and
            ' the local store open.
            If _cajaId <= 0 OrElse Not ModoOffline.Habilitada OrElse ModoOffline.Activo _
               OrElse Not OfflineStore.Abierto Then Return
            ' The three-minute TTL can be bypassed with forzar.
            If Not forzar AndAlso (DateTime.UtcNow - _ultimoCredito).TotalMinutes < 3 Then Return
            ' No refresh happens while the queue still has pending rows.
            If Pendientes() > 0 Then Return
            Dim resp = ClienteApi.OffCrudoGet($"/api/pos/credito-contingencia?cajaId={_cajaId}")
            If resp.Item1 <> 200 Then Return
            Dim c = JsonSerializer.Deserialize(Of CreditoContingenciaDTO)(resp.Item2, _json)
            If c Is Nothing Then Return
            ' The raw response is persisted before the in-memory swap, and this same text is what
            ' Credito reloads after a restart.
            OfflineStore.GuardarValor("credito", resp.Item2)
            SyncLock _candadoTurno
                _credito = c
            End SyncLock
            ' The timestamp moves only on success, so a failed request is retried on the next call
            ' instead of waiting out the TTL.
            _ultimoCredito = DateTime.UtcNow
        Catch ex As Exception
            Nota("credito: " & ex.Message)
        End Try
    End Sub

    ''' <summary>Refresca la lista de claves de supervisor validas para
    ''' autorizar excesos de credito estando en contingencia (3.749). El
    ''' servidor pre-calcula el hash con sal; aqui solo se compara, tambien
    ''' sin servidor. Se persiste para sobrevivir al reinicio sin red.</summary>
    Friend Shared Sub RefrescarSupervisores(Optional forzar As Boolean = False)
        Try
            If _cajaId <= 0 OrElse Not ModoOffline.Habilitada OrElse ModoOffline.Activo _
               OrElse Not OfflineStore.Abierto Then Return
            ' Same guards as the credit refresh but with a ten-minute TTL and no pending-queue
            ' check.
            If Not forzar AndAlso (DateTime.UtcNow - _ultimoSupervisores).TotalMinutes < 10 Then Return
            Dim resp = ClienteApi.OffCrudoGet("/api/pos/claves-supervisor-contingencia")
            If resp.Item1 <> 200 Then Return
            Dim lista = JsonSerializer.Deserialize(Of List(Of SupervisorContingenciaDTO))(
                resp.Item2, _json)
            If lista Is Nothing Then Return
            Dim ahora = DateTime.UtcNow
            Dim arr = New JsonArray()
            Dim vigentes As New List(Of (Supervisor As SupervisorContingenciaDTO, Vence As DateTime))
            For Each s In lista
                ' The server sends a relative lifetime, turned here into an absolute UTC expiry
                ' from a single ahora. For example, 3600 seconds yields ahora plus one hour for
                ' that supervisor.
                Dim vence = ahora.AddSeconds(s.VenceEnSegundos)
                vigentes.Add((s, vence))
                arr.Add(New JsonObject From {
                    {"u", s.UsuarioId}, {"n", s.Nombre}, {"v", s.Verificador},
                    {"e", vence.ToString("o", _inv)}})
            Next
            ' An empty list from the server also replaces the cache, leaving no key able to
            ' authorize offline.
            OfflineStore.GuardarValor("supervisores", arr.ToJsonString)
            SyncLock _candadoTurno
                _supervisores = vigentes
            End SyncLock
            _ultimoSupervisores = ahora
        Catch ex As Exception
            Nota("supervisores: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the supervisor cache, loading it from kv the first time under _candadoTurno, and
    ''' hands back the shared list instance itself.
    ''' </summary>
    Private Shared Function Supervisores() As List(Of (Supervisor As SupervisorContingenciaDTO, Vence As DateTime))
        SyncLock _candadoTurno
            If _supervisores Is Nothing Then
                _supervisores = New List(Of (Supervisor As SupervisorContingenciaDTO, Vence As DateTime))
                ' A parse error stops loading but keeps the entries already added. Because the
                ' list is already non-null, kv is not read again until a refresh replaces it.
                Try
                    Dim txt = OfflineStore.LeerValor("supervisores")
                    If Not String.IsNullOrEmpty(txt) Then
                        For Each nodo In CType(JsonNode.Parse(txt), JsonArray)
                            ' Expiry was stored in round-trip format, so it parses back to the
                            ' same UTC instant; surrounding quotes are trimmed in case the value
                            ' text carries them.
                            Dim vence = DateTime.Parse(Campo(nodo, "e").ToString().Trim(""""c),
                                                       _inv, Globalization.DateTimeStyles.RoundtripKind).ToUniversalTime()
                            _supervisores.Add((New SupervisorContingenciaDTO With {
                                .UsuarioId = CInt(Dec(Campo(nodo, "u"))),
                                .Nombre = Campo(nodo, "n").ToString(),
                                .Verificador = Campo(nodo, "v").ToString()}, vence))
                        Next
                    End If
                Catch
                End Try
            End If
            Return _supervisores
        End SyncLock
    End Function

    ''' <summary>Si la clave tecleada coincide con alguna clave de supervisor
    ''' vigente en cache, devuelve supJson (con el usuarioId real) para que el
    ''' intento pase sin servidor. Null si no hay coincidencia vigente.</summary>
    Private Shared Function ClaveLocal(clave As String) As String
        ' The typed key must be exactly four characters after trimming: " 1234 " is tested as
        ' "1234", while "12345" returns Nothing without touching the cache.
        If String.IsNullOrWhiteSpace(clave) OrElse clave.Trim().Length <> 4 Then Return Nothing
        Dim bytesClave = Encoding.UTF8.GetBytes(clave.Trim())
        For Each s In Supervisores()
            ' Expired verifiers are skipped, so an old cache stops authorizing even without
            ' network.
            If s.Item2 <= DateTime.UtcNow Then Continue For
            ' A verifier is three colon-separated parts: iteration count, Base64 salt and Base64
            ' hash; any other shape is ignored.
            Dim partes = s.Item1.Verificador.Split(":"c)
            If partes.Length <> 3 Then Continue For
            ' PBKDF2 with SHA-256 derives 32 bytes from the typed key using the stored salt and
            ' iterations. The result is compared in fixed time, and the first matching supervisor
            ' wins.
            Dim candidata = Net48Compat.Pbkdf2(bytesClave, Convert.FromBase64String(partes(1)),
                                                      Integer.Parse(partes(0), _inv), HashAlgorithmName.SHA256, 32)
            If Net48Compat.FixedTimeEquals(candidata, Convert.FromBase64String(partes(2))) Then
                ' The answer carries the supervisor's real id and name with an empty ficha.
                Return New JsonObject From {
                    {"usuarioId", s.Item1.UsuarioId}, {"usuarioNombre", s.Item1.Nombre}, {"ficha", ""}}.ToJsonString
            End If
        Next
        Return Nothing
    End Function

    Private Shared Function Credito() As CreditoContingenciaDTO
        SyncLock _candadoTurno
            ' A missing or unparsable kv value leaves the field Nothing, so each later call tries
            ' kv again.
            If _credito Is Nothing Then
                Try
                    Dim txt = OfflineStore.LeerValor("credito")
                    If Not String.IsNullOrEmpty(txt) Then _credito = JsonSerializer.Deserialize(Of CreditoContingenciaDTO)(txt, _json)
                Catch
                End Try
            End If
            Return _credito
        End SyncLock
    End Function

    ''' <summary>FormasCredito del ultimo resumen copiado a disco. Es la fuente
    ''' segura para el arranque sin ConfigCliente: nunca persiste el negocio del
    ''' servidor, asi que siempre refleja lo ultimo sincronizado.</summary>
    Private Shared Function CreditoIds() As HashSet(Of Integer)
        Try
            ' Without a summary or without FormasCredito this yields an empty set.
            Return New HashSet(Of Integer)(If(Credito()?.FormasCredito, New List(Of Integer)()))
        Catch
            Return New HashSet(Of Integer)()
        End Try
    End Function

    Private Shared Function ClienteDeCredito(clienteId As Integer) As ClienteCreditoContingenciaDTO
        Dim c = Credito()
        ' Returns Nothing when there is no summary or the client is absent from it.
        Return If(c Is Nothing, Nothing, c.Clientes.FirstOrDefault(Function(x) x.ClienteId = clienteId))
    End Function

    ''' <summary>Credito que los documentos a credito de este cliente ya tienen
    ''' en la cola local PENDIENTE: se fiaron sin servidor y el resumen todavia
    ''' no los descuenta.</summary>
    Private Shared Function FiadoSinEntregar(clienteId As Integer) As Decimal
        Dim c = Credito()?.FormasCredito
        ' With no credit payment forms nothing can be fiado, so the queue is not read.
        If c Is Nothing OrElse c.Count = 0 Then Return 0D
        Dim total As Decimal = 0D
        ' Every pending VENTA body is parsed, and only those whose ClienteId matches add their
        ' credit amount.
        For Each fila In OfflineStore.Filas(
            "SELECT cuerpo FROM cola WHERE tipo='VENTA' AND estado='PENDIENTE'")
            Dim v = JsonNode.Parse(CStr(fila(0)))
            If CInt(Dec(Campo(v, "ClienteId"))) = clienteId Then
                total += MontoFiado(v)
            End If
        Next
        Return total
    End Function

    ''' <summary>
    ''' Sums only the payments whose FormaPagoId is a credit form. For example, payments of 100 with
    ''' form 3 and 50 with form 1, and FormasCredito {3}, give 100.
    ''' </summary>
    Private Shared Function MontoFiado(venta As JsonNode) As Decimal
        Dim c = Credito()?.FormasCredito
        Dim pagos = TryCast(Campo(venta, "Pagos"), JsonArray)
        If c Is Nothing OrElse pagos Is Nothing Then Return 0D
        Dim total As Decimal = 0D
        For Each p In pagos
            If c.Contains(CInt(Dec(Campo(p, "FormaPagoId")))) Then total += Dec(Campo(p, "Importe"))
        Next
        Return total
    End Function

    ''' <summary>Aplica la politica de credito mirando el ultimo resumen:
    ''' caja a credito, cliente y limite. Null: se fia; texto: la razon (igual
    ''' que el aviso del servidor). El tope descuenta tambien lo ya fiado al
    ''' cliente y no entregado en la cola local.</summary>
    Private Shared Function NoSePuedeFiar(o As JsonNode, pagos As List(Of PagoDTO)) As String
        Dim cred = Credito()
        ' Without a cached summary the credit amount is 0, and the document passes.
        Dim aFiar As Decimal = If(cred Is Nothing, 0D,
            pagos.Where(Function(p) cred.FormasCredito.Contains(p.FormaPagoId)).Sum(Function(p) p.Importe))
        ' A document with no credit portion is always accepted, whatever the client state.
        If aFiar <= 0 Then Return Nothing
        If cred Is Nothing OrElse Not cred.CajaVendeACredito Then
            Return "Esta caja no vende a credito (Catalogo de cajas): cobra con otra forma de pago."
        End If
        Dim cliId As Integer = CInt(Dec(Campo(o, "ClienteId")))
        If cliId = 0 Then Return "Un documento a credito requiere seleccionar un cliente."
        Dim cli = ClienteDeCredito(cliId)
        If cli Is Nothing Then
            Return "De este cliente no se llevo el credito cuando habia servidor: cobra con otra forma de pago."
        End If
        If cli.Bloqueado Then Return "El cliente tiene bloqueada la venta a credito."
        ' The available amount subtracts the known balance and the pending offline credit. Limit
        ' 10000, saldo 7000 and 2500 pending give a tope of 500: 500.004 passes within the 0.005
        ' tolerance, while 500.01 is refused with "disponible sin servidor: 500.00".
        Dim tope As Decimal = cli.Limite - cli.Saldo - FiadoSinEntregar(cliId)
        If aFiar > tope + 0.005D Then
            Return "El credito solicitado excede el limite disponible del cliente " &
                   "(disponible sin servidor: " & tope.ToString("#,##0.00", _inv) & ")."
        End If
        Return Nothing
    End Function

    ''' <summary>Resolvedor de credito leyendo los resumenes mas recientes en
    ''' disco. Null si no hay resumen guardado (entonces se pregunta al servidor).</summary>
    Private Shared Function CreditoLocal(camino As String) As String
        ' Client info is rebuilt from the cached summary. Fields it lacks come back blank or zero,
        ' and saldo includes the credit still pending in the queue.
        Dim m = Regex.Match(camino, "^/api/documentos/cliente-info/(\d+)$")
        If m.Success Then
            Dim c = ClienteDeCredito(Integer.Parse(m.Groups(1).Value, _inv))
            If c Is Nothing Then Return Nothing
            Return New JsonObject From {
                {"rfc", ""}, {"limiteCredito", c.Limite}, {"plazoCreditoDias", 0}, {"telefono", ""},
                {"email", ""}, {"direccion", ""}, {"lugarEntrega", ""}, {"bloqueaVenta", c.Bloqueado},
                {"saldo", c.Saldo + FiadoSinEntregar(c.ClienteId)}, {"listaPrecioId", c.ListaPrecioId},
                {"esEmpresaDelGrupo", False}}.ToJsonString
        End If
        ' The caja flag is answered from the summary, or left to the server when no summary
        ' exists.
        If Regex.IsMatch(camino, "^/api/caja/\d+/vende-a-credito$") Then
            Dim c = Credito()
            Return If(c Is Nothing, Nothing, New JsonObject From {{"valor", c.CajaVendeACredito}}.ToJsonString)
        End If
        Return Nothing
    End Function

    Private Shared Function VentaEsACredito(seq As Long) As Boolean
        ' A missing row yields False. Otherwise the sale is on credit when any of its payments
        ' uses a credit form with a positive total.
        Dim cuerpo = OfflineStore.Escalar(Of String)("SELECT cuerpo FROM cola WHERE seq=@s", ("@s", CType(seq, Object)))
        Return cuerpo IsNot Nothing AndAlso MontoFiado(JsonNode.Parse(cuerpo)) > 0
    End Function

End Class
End Namespace
