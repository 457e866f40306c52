' Keeps the local data that lets the register keep selling with no server, and reports the state
' of its offline queue back to the server. Credit data and supervisor keys are downloaded only
' while the server is reachable. They are saved in OfflineStore and kept in shared fields under
' _candadoTurno. After a restart, the readers rebuild those fields from the saved copy. Credit
' checks and local answers combine that snapshot with the credit amounts of sales still queued, so
' the figures match what the server will see. The shift record is kept in step with the server's
' open-session replies, and payment-form names come from a locally mirrored combo response.
Imports System.Collections.Specialized
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions

Namespace Offline
Partial Public NotInheritable Class ContingenciaCliente

#Region "créditos y supervisores en caché, y handlers locales de solo lectura"

    ' --------- reporte de estado al servidor ---------
    Private Shared Sub Reportar()
        ' Reporting is best effort: any failure, from parsing a queued body to the POST itself, is
        ' silently discarded.
        Try
            ' Nothing is sent until a register id and _llave exist.
            If _cajaId <= 0 OrElse _llave Is Nothing Then Return
            Dim enCola As New JsonArray
            For Each f In OfflineStore.Filas(
                "SELECT cuerpo, estado FROM cola WHERE tipo='VENTA' AND estado IN ('PENDIENTE','RECHAZADA') ORDER BY seq")
                ' Each queued body is parsed, and its Contingencia node supplies both the folio
                ' and the Canon string.
                Dim ctx = Campo(JsonNode.Parse(Convert.ToString(f(0))), "Contingencia")
                ' Canon is split on pipes and field index 7 is reported as the total, so a Canon
                ' of "a|b|c|d|e|f|g|150.00" reports 150.00.
                Dim cuerpoCobro = Campo(ctx, "Canon").ToString.Split("|"c)
                enCola.Add(New JsonObject From {
                    {"folio", CLng(Dec(Campo(ctx, "Folio")))},
                    {"total", Dec(JsonValue.Create(cuerpoCobro(7)))},
                    {"rechazada", Convert.ToString(f(1)) = "RECHAZADA"}})
            Next
            ' The last folio used comes from the store, and is 0 when none has been saved yet.
            Dim j = CLng(If(OfflineStore.LeerValor("folio"), "0"))
            Dim body = New JsonObject From {
                {"cajaId", _cajaId}, {"terminal", _terminal},
                {"ultimoFolio", j},
                {"enCola", enCola}}.ToJsonString()
            ' A fresh GUID is generated for each report and passed along with the body.
            ClienteApi.OffCrudoPost("/api/pos/contingencia/estado", body, Guid.NewGuid.ToString)
        Catch
        End Try
    End Sub

#End Region

#Region "créditos accesibles localmente, y anotaciones de cobros recibidos del servidor"

    ' Mantiene vigente el cache de créditos para validar sin servidor.
    ' Se refresca con margen de tres minutos; los supervisores se
    ' refrescan menos por ser información muy estática.
    Friend Shared Sub RefrescarCredito(Optional forzar As Boolean = False)
        Try
            ' Refreshing only happens while connected: offline mode enabled but not active, a
            ' known register and an open store.
            If _cajaId <= 0 OrElse Not ModoOffline.Habilitada OrElse ModoOffline.Activo _
                    OrElse Not OfflineStore.Abierto Then Return
            ' Without forzar, calls within three minutes of the last success are skipped; for
            ' example, a call 2.5 minutes after the last refresh does nothing.
            If Not forzar AndAlso (DateTime.UtcNow - _ultimoCredito).TotalMinutes < 3 Then Return
            ' Nunca se recarga un estado nuevo mientras hay folios pendientes de enviar: se
            ' reemplaza solo cuando no hay remesa por resolver.
            If Pendientes() > 0 Then Return
            ' A non-200 reply or an empty deserialization leaves the previous cache in place.
            Dim r = ClienteApi.OffCrudoGet($"/api/pos/credito-contingencia?cajaId={_cajaId}")
            If r.Item1 <> 200 Then Return
            Dim dto = JsonSerializer.Deserialize(Of CreditoContingenciaDTO)(r.Item2, _json)
            If dto Is Nothing Then Return
            ' The raw reply is saved before the shared field is swapped, so Credito() can rebuild
            ' the same snapshot after a restart.
            OfflineStore.GuardarValor("credito", r.Item2)
            SyncLock _candadoTurno
                _credito = dto
            End SyncLock
            ' The timestamp moves only on success, so a failed attempt is retried on the next call
            ' rather than after three minutes.
            _ultimoCredito = DateTime.UtcNow
        Catch ex As Exception
            Nota("credito: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same gating as RefrescarCredito, but with a ten-minute throttle and no check for pending
    ''' sales.
    ''' </summary>
    Friend Shared Sub RefrescarSupervisores(Optional forzar As Boolean = False)
        Try
            If _cajaId <= 0 OrElse Not ModoOffline.Habilitada OrElse ModoOffline.Activo _
                    OrElse Not OfflineStore.Abierto Then Return
            If Not forzar AndAlso (DateTime.UtcNow - _ultimoSupervisores).TotalMinutes < 10 Then Return
            Dim r = ClienteApi.OffCrudoGet("/api/pos/claves-supervisor-contingencia")
            If r.Item1 <> 200 Then Return
            Dim lista = JsonSerializer.Deserialize(Of List(Of SupervisorContingenciaDTO))(r.Item2, _json)
            If lista Is Nothing Then Return
            ' One reference instant is used for every expiry; VenceEnSegundos 3600 read at 12:00
            ' UTC gives 13:00 UTC.
            Dim ref = DateTime.UtcNow
            Dim arr As New JsonArray
            Dim mem As New List(Of (Dto As SupervisorContingenciaDTO, Vence As DateTime))
            For Each s In lista
                Dim vence = ref.AddSeconds(s.VenceEnSegundos)
                mem.Add((s, vence))
                ' Short keys u, n, v and e are what Supervisores() parses back, and e is written
                ' in round-trip format.
                arr.Add(New JsonObject From {{"u", s.UsuarioId}, {"n", s.Nombre}, {"v", s.Verificador},
                                             {"e", vence.ToString("o", _inv)}})
            Next
            OfflineStore.GuardarValor("supervisores", arr.ToJsonString())
            SyncLock _candadoTurno
                _supervisores = mem
            End SyncLock
            ' The throttle clock uses the same instant the expiries were computed from.
            _ultimoSupervisores = ref
        Catch ex As Exception
            Nota("supervisores: " & ex.Message)
        End Try
    End Sub

    ' Lista de supervisores de contingencia del último refresco, o la guardada localmente.
    Private Shared Function Supervisores() As List(Of (Dto As SupervisorContingenciaDTO, Vence As DateTime))
        ' Lazy load: once the field holds a list, even an empty one, the stored copy is not read
        ' again until a refresh replaces it.
        SyncLock _candadoTurno
            If _supervisores Is Nothing Then
                _supervisores = New List(Of (Dto As SupervisorContingenciaDTO, Vence As DateTime))
                Try
                    Dim j = OfflineStore.LeerValor("supervisores")
                    If Not String.IsNullOrEmpty(j) Then
                        For Each nodo In DirectCast(JsonNode.Parse(j), JsonArray)
                            ' The JSON string text is stripped of quotes and parsed with
                            ' RoundtripKind, then converted to UTC so it compares directly with
                            ' DateTime.UtcNow.
                            Dim vence = DateTime.Parse(Campo(nodo, "e").ToString.Trim(""""c), _inv,
                                                       Globalization.DateTimeStyles.RoundtripKind).ToUniversalTime
                            _supervisores.Add((New SupervisorContingenciaDTO() With {
                                .UsuarioId = CInt(Dec(Campo(nodo, "u"))),
                                .Nombre = Campo(nodo, "n").ToString,
                                .Verificador = Campo(nodo, "v").ToString}, vence))
                        Next
                    End If
                Catch : End Try
            End If
            Return _supervisores
        End SyncLock
    End Function

    ' Valida la clave de supervisor de 4 caracteres contra el cache de supervisores vigentes;
    ' devuelve el primer supervisor cuyo verificador coincide.
    Private Shared Function ClaveLocal(clave As String) As String
        ' Only keys of exactly four characters after trimming are tried, so " 1234 " is accepted
        ' and "123" returns Nothing at once.
        If String.IsNullOrWhiteSpace(clave) OrElse clave.Trim.Length <> 4 Then Return Nothing
        Dim pin = Encoding.UTF8.GetBytes(clave.Trim)
        For Each s In Supervisores()
            ' Expired supervisors are skipped, so a cached key stops working at its expiry even
            ' without a new refresh.
            If s.Vence > DateTime.UtcNow Then
                ' The verifier has three colon-separated parts: iteration count, base64 salt and
                ' base64 hash, which is compared with a 32-byte PBKDF2-SHA256 of the key in fixed
                ' time.
                Dim partes = s.Dto.Verificador.Split(":"c)
                If partes.Length = 3 AndAlso Net48Compat.FixedTimeEquals(Net48Compat.Pbkdf2(pin,
                        Convert.FromBase64String(partes(1)), Integer.Parse(partes(0), _inv), HashAlgorithmName.SHA256, 32),
                        Convert.FromBase64String(partes(2))) Then
                    ' Returns the same JSON shape a server key check would, with an empty ficha;
                    ' the first matching supervisor wins.
                    Return New JsonObject From {{"usuarioId", s.Dto.UsuarioId}, {"usuarioNombre", s.Dto.Nombre},
                                                {"ficha", ""}}.ToJsonString
                End If
            End If
        Next
        ' Nothing means no valid, unexpired supervisor matched.
        Return Nothing
    End Function

    ' Información de créditos del último refresco, o la guardada localmente.
    Private Shared Function Credito() As CreditoContingenciaDTO
        ' If the saved copy is missing or unreadable the field stays Nothing, so the next call
        ' tries the store again.
        SyncLock _candadoTurno
            If _credito Is Nothing Then
                Try
                    Dim j = OfflineStore.LeerValor("credito")
                    If Not String.IsNullOrEmpty(j) Then _credito = JsonSerializer.Deserialize(Of CreditoContingenciaDTO)(j, _json)
                Catch : End Try
            End If
            Return _credito
        End SyncLock
    End Function

    ' Formas de pago que son a crédito.
    Private Shared Function CreditoIds() As HashSet(Of Integer)
        Try
            ' With no credit data FormasCredito is Nothing, the HashSet constructor throws, and
            ' the catch returns an empty set.
            Return New HashSet(Of Integer)(Credito()?.FormasCredito)
        Catch
            Return New HashSet(Of Integer)
        End Try
    End Function

    Private Shared Function ClienteDeCredito(clienteId As Integer) As ClienteCreditoContingenciaDTO
        Dim c = Credito()
        ' Returns the first cached client with that id, or Nothing when there is no credit
        ' snapshot or the client was not in it.
        Return If(c Is Nothing, Nothing, c.Clientes.FirstOrDefault(Function(x) x.ClienteId = clienteId))
    End Function

    ''' <summary>
    ''' Adds up credit already granted to the client in sales that are still PENDIENTE; rejected
    ''' sales are not counted.
    ''' </summary>
    Private Shared Function FiadoSinEntregar(clienteId As Integer) As Decimal
        Dim ids = Credito()?.FormasCredito
        ' With no credit forms known nothing can be owed, so the queue is not read.
        If ids Is Nothing OrElse ids.Count = 0 Then Return 0
        Dim total As Decimal = 0D
        For Each f In OfflineStore.Filas("SELECT cuerpo FROM cola WHERE tipo='VENTA' AND estado='PENDIENTE'")
            Dim v = JsonNode.Parse(CStr(f(0)))
            If CInt(Dec(Campo(v, "ClienteId"))) = clienteId Then total += MontoFiado(v)
        Next
        Return total
    End Function

    ''' <summary>
    ''' Sums only the payments whose FormaPagoId is a credit form: payments (1, 100) and (5, 40)
    ''' with credit forms {5} give 40.
    ''' </summary>
    Private Shared Function MontoFiado(venta As JsonNode) As Decimal
        Dim ids = Credito()?.FormasCredito
        Dim pagos = TryCast(Campo(venta, "Pagos"), JsonArray)
        ' A missing snapshot or a body without Pagos counts as nothing on credit.
        If ids Is Nothing OrElse pagos Is Nothing Then Return 0
        Dim total As Decimal = 0D
        For Each p In pagos
            If ids.Contains(CInt(Dec(Campo(p, "FormaPagoId")))) Then total += Dec(Campo(p, "Importe"))
        Next
        Return total
    End Function

    ''' <summary>
    ''' Returns Nothing when the sale may proceed, or the message explaining why it must be paid
    ''' another way.
    ''' </summary>
    Private Shared Function NoSePuedeFiar(o As JsonNode, pagos As List(Of PagoDTO)) As String
        ' Misma validación de la verificación real, sobre la información local descargada.
        Dim c = Credito()
        ' With no cached credit data the credit amount is 0, so the early return below also
        ' ensures c is set past this point.
        Dim importeCredito = If(c Is Nothing, 0D, pagos.Where(Function(p) c.FormasCredito.Contains(p.FormaPagoId)).Sum(Function(p) p.Importe))
        If importeCredito <= 0 Then Return Nothing
        If Not c.CajaVendeACredito Then Return "Esta caja no vende a credito (Catalogo de cajas): cobra con otra forma de pago."
        Dim clienteId = CInt(Dec(Campo(o, "ClienteId")))
        If clienteId = 0 Then Return "Un documento a credito requiere seleccionar un cliente."
        ' El cliente debió existir cuando hubo servidor para entrar al cache;
        ' uno dado de alta después no está disponible hasta volver a haber servidor.
        Dim cli = ClienteDeCredito(clienteId)
        If cli Is Nothing Then Return "De este cliente no se llevo el credito cuando habia servidor: cobra con otra forma de pago."
        If cli.Bloqueado Then Return "El cliente tiene bloqueada la venta a credito."
        ' Available credit subtracts pending queued credit from the cached limit and balance:
        ' limit 1000, balance 600 and 150 pending leave 250.
        Dim disponible = cli.Limite - cli.Saldo - FiadoSinEntregar(clienteId)
        ' A 0.005 tolerance absorbs rounding, so 250.004 against 250 passes while 250.01 is
        ' refused.
        If importeCredito > disponible + 0.005D Then Return $"El credito solicitado excede el limite disponible del cliente (disponible sin servidor: {disponible.ToString("#,##0.00", _inv)})."
        Return Nothing
    End Function

    ' Respuestas locales a las consultas de crédito de un cliente y de la caja.
    Private Shared Function CreditoLocal(camino As String) As String
        ' Answers two read-only server queries from the cache; Nothing means the call cannot be
        ' answered locally.
        Dim m = Regex.Match(camino, "^/api/documentos/cliente-info/(\d+)$")
        If m.Success Then
            Dim cli = ClienteDeCredito(Integer.Parse(m.Groups(1).Value, _inv))
            If cli Is Nothing Then Return Nothing
            ' Fields the cache does not hold are returned empty, zero or false, and the balance
            ' includes credit still in the queue.
            Return New JsonObject From {{"rfc", ""}, {"limiteCredito", cli.Limite}, {"plazoCreditoDias", 0}, {"telefono", ""}, {"email", ""}, {"direccion", ""}, {"lugarEntrega", ""}, {"bloqueaVenta", cli.Bloqueado}, {"saldo", cli.Saldo + FiadoSinEntregar(cli.ClienteId)}, {"listaPrecioId", cli.ListaPrecioId}, {"esEmpresaDelGrupo", False}}.ToJsonString
        End If
        If Regex.IsMatch(camino, "^/api/caja/\d+/vende-a-credito$") Then
            Dim c = Credito()
            ' Without a credit snapshot the register's credit flag is not answered locally.
            Return If(c Is Nothing, Nothing, New JsonObject From {{"valor", c.CajaVendeACredito}}.ToJsonString)
        End If
        Return Nothing
    End Function

    ' Indica si una venta encolada lleva alguna forma de pago a credito.
    Private Shared Function VentaEsACredito(seq As Long) As Boolean
        ' An unknown seq yields Nothing, so the sale counts as not on credit.
        Dim cuerpo = OfflineStore.Escalar(Of String)("SELECT cuerpo FROM cola WHERE seq=@s", ("@s", seq))
        Return cuerpo IsNot Nothing AndAlso MontoFiado(JsonNode.Parse(cuerpo)) > 0
    End Function

#End Region

#Region "turno de caja y formas de pago conocidas"

    ' Turno guardado localmente, o Nothing si no hay o no se puede leer.
    Private Shared Function LeerTurno() As JsonObject
        Try
            Dim j = OfflineStore.LeerValor("turno")
            If String.IsNullOrEmpty(j) Then Return Nothing
            ' A saved value that is not a JSON object is treated as no shift.
            Return TryCast(JsonNode.Parse(j), JsonObject)
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Sub GuardarTurno(t As JsonObject)
        ' Nothing is saved as an empty string, which LeerTurno reads back as no shift.
        OfflineStore.GuardarValor("turno", If(t Is Nothing, "", t.ToJsonString()))
    End Sub

    ''' <summary>
    ''' A missing or non-numeric field reads as 0 instead of throwing.
    ''' </summary>
    Private Shared Function TLong(t As JsonObject, nombre As String) As Long
        Try
            Dim v = t?(nombre)
            If v Is Nothing Then Return 0
            Return CLng(Dec(v))
        Catch
            Return 0
        End Try
    End Function

    Private Shared Function TAbierta(t As JsonObject) As Boolean
        Try
            ' Only an explicit true in abierta counts; a missing field or a value of another type
            ' gives False.
            Return t IsNot Nothing AndAlso t("abierta") IsNot Nothing AndAlso t("abierta").GetValue(Of Boolean)()
        Catch
            Return False
        End Try
    End Function

    ' Hay una apertura o un cierre de turno esperando a enviarse.
    Private Shared Function TurnoPendiente() As Boolean
        Try
            ' A failed query is treated as nothing pending.
            Return OfflineStore.Escalar(Of Integer)("SELECT COUNT(*) FROM cola WHERE tipo IN ('ABRIR','CIERRE') AND estado='PENDIENTE'") > 0
        Catch
            Return False
        End Try
    End Function

    ' Actualiza el turno guardado con la respuesta del servidor sobre la sesión abierta.
    Friend Shared Sub SincronizarTurno(baja As String, ruta As String, contenido As String)
        Try
            ' Only the two open-session queries update the shift; every other response is ignored.
            If Not baja.StartsWith("/api/caja/sesion-abierta-usuario?") AndAlso Not baja.StartsWith("/api/caja/sesion-abierta-cualquier-lado?") Then Return
            ' A queued open or close has not reached the server yet, so the server's view must not
            ' overwrite the local shift.
            If TurnoPendiente() Then Return
            Dim camino As String = Nothing
            Dim consulta As NameValueCollection = Nothing
            ' usuarioId and sucursalId come from the request's query, not from the response.
            Partir(ruta, camino, consulta)
            Dim usuarioId As Integer
            Integer.TryParse(consulta("usuarioId"), usuarioId)
            Dim sucursalId As Integer
            Integer.TryParse(consulta("sucursalId"), sucursalId)
            SyncLock _candadoTurno
                Dim t = LeerTurno()
                ' Non-empty content means the server reports an open session, which replaces the
                ' local shift as a non-local, open one.
                If Not String.IsNullOrWhiteSpace(contenido) Then
                    Dim sesion = TryCast(JsonNode.Parse(contenido), JsonObject)
                    If sesion Is Nothing Then Return
                    Dim id = TLong(sesion, "id")
                    ' A session without a positive id is ignored and the stored shift is left as
                    ' it was.
                    If id <= 0 Then Return
                    GuardarTurno(New JsonObject From {{"id", id}, {"local", False}, {"abierta", True},
                                                      {"usuarioId", CInt(TLong(sesion, "usuarioAperturaId"))},
                                                      {"sucursalId", CInt(TLong(sesion, "sucursalId"))},
                                                      {"cajaId", CInt(TLong(sesion, "cajaId"))},
                                                      {"dto", JsonNode.Parse(contenido)}})
                    If sucursalId > 0 Then OfflineStore.GuardarValor("sucursalId", sucursalId.ToString(_inv))
                ElseIf t IsNot Nothing AndAlso TAbierta(t) AndAlso usuarioId > 0 AndAlso TLong(t, "usuarioId") = usuarioId Then
                    t("abierta") = False
                    GuardarTurno(t)
                End If
            End SyncLock
        Catch
        End Try
    End Sub

    ' Formas de pago del combo guardado localmente: id -> (codigo, nombre).
    Private Shared Function FormasConocidas() As Dictionary(Of Integer, (String, String))
        ' Reads the mirrored combo as columns plus rows, finding columns by lower-case name; any
        ' parse failure returns what was collected so far.
        Dim formas As New Dictionary(Of Integer, (String, String))
        Try
            Dim j = OfflineStore.LeerEspejo(RutaComboFormas)
            If j Is Nothing Then Return formas
            Dim raiz = JsonNode.Parse(j)
            Dim columnas = DirectCast(Campo(raiz, "columnas"), JsonArray)
            Dim colId = -1
            Dim colCodigo = -1
            Dim colNombre = -1
            For i = 0 To columnas.Count - 1
                Dim nombre = Campo(columnas(i), "nombre")?.ToString.ToLowerInvariant
                If nombre = "id" Then colId = i
                If nombre = "codigo" Then colCodigo = i
                If nombre = "nombre" Then colNombre = i
            Next
            ' Without an id column no row can be keyed, so the result is empty.
            If colId < 0 Then Return formas
            For Each nodo In DirectCast(Campo(raiz, "filas"), JsonArray)
                Dim fila = DirectCast(nodo, JsonArray)
                Dim id = CInt(Dec(fila(colId)))
                ' A later row with the same id overwrites an earlier one; for columns id, codigo,
                ' nombre a row [3, "X1", "Vales"] gives 3 -> ("X1", "Vales").
                formas(id) = (If(colCodigo >= 0, fila(colCodigo)?.ToString, ""),
                              If(colNombre >= 0, fila(colNombre)?.ToString, "Forma " & CStr(id)))
            Next
        Catch
        End Try
        Return formas
    End Function

    Private Shared Function EsEfectivo(formas As Dictionary(Of Integer, (String, String)), id As Integer) As Boolean
        Dim forma As (String, String) = Nothing
        ' True only when the id is among the known forms and its code equals EFE, ignoring case.
        Return formas.TryGetValue(id, forma) AndAlso String.Equals(forma.Item1, "EFE", StringComparison.OrdinalIgnoreCase)
    End Function

#End Region

End Class
End Namespace
