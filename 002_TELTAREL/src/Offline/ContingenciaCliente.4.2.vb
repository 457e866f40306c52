' Answers cash-register API routes for the locally held shift, building JSON from stored snapshots
' plus operations still in the local queue. RespuestaTurnoLocal is the entry point. It reads the
' shift, matches the route and either composes a response or returns Nothing, so that resolution
' falls back to the mirror. EfectivoEsperado and FormasDePagoDelTurno start from a stored value
' with a seqBase and add only queue rows after that seq. VentasDeCola and MovimientosDeCola tie a
' row to the shift by its own id or through the inverse map of temporary to real ids. Any row that
' fails to parse is skipped without error.
Imports System.Text
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions

Namespace Offline
Partial Public NotInheritable Class ContingenciaCliente

    ' Ventas de la cola (no rechazadas, posteriores a desdeSeq) del turno, con sus pagos. La
    ' CajaSesionId pasa tambien por el mapa inverso para contemplar el id real del servidor del
    ' turno reanudado, no solo el temporal.
    Private Shared Function VentasDeCola(turnoId As Long, desdeSeq As Long) As List(Of (seq As Long, pagos As List(Of PagoDTO)))
        Dim lista As New List(Of (seq As Long, pagos As List(Of PagoDTO)))
        ' The map is read once per call and reused for every row, so a temporary id that was
        ' already replaced by a server id still matches the shift.
        Dim mapaInv = LeerMapaInverso()
        ' Only rows with seq strictly greater than desdeSeq are read, in ascending order, so the
        ' list keeps queue order.
        For Each f As Object() In OfflineStore.Filas(
                "SELECT seq, cuerpo FROM cola WHERE tipo='VENTA' AND estado<>'RECHAZADA' AND seq>@s ORDER BY seq",
                ("@s", CObj(desdeSeq)))
            ' Any parse or conversion failure drops only the current row; the rest of the queue is
            ' still read.
            Try
                Dim cuerpo = JsonNode.Parse(Convert.ToString(f(1)))
                Dim cId = CLng(Dec(Campo(cuerpo, "CajaSesionId")))
                Dim delServidor As Long
                ' A row is kept if its id is the shift id, or if the map sends that id to the
                ' shift id; e.g. cId -5 with map:-5 = 812 is kept for turnoId 812.
                If cId <> turnoId AndAlso
                   Not (mapaInv.TryGetValue(cId, delServidor) AndAlso delServidor = turnoId) Then Continue For
                Dim pagos = System.Text.Json.JsonSerializer.Deserialize(Of List(Of PagoDTO))(
                    Campo(cuerpo, "Pagos").ToJsonString(), _json)
                ' A null deserialization becomes an empty list, so callers can iterate without a
                ' null check.
                lista.Add((Convert.ToInt64(f(0)), If(pagos, New List(Of PagoDTO))))
            Catch
            End Try
        Next
        Return lista
    End Function

    ' Suma, sobre la cola, el neto en efectivo de los cobros, pagos a proveedor y movimientos
    ' manuales del turno. El neto acrecienta el efectivo esperado en un ingreso y lo reduce en
    ' un egreso. Un cobro al credito (pagos vacios) no lleva efectivo y no se cuenta.
    Private Shared Function MovimientosDeCola(turnoId As Long, desdeSeq As Long) As Decimal
        Dim neto As Decimal = 0
        Dim mapaInv = LeerMapaInverso()
        For Each f As Object() In OfflineStore.Filas(
                "SELECT cuerpo, tipo FROM cola WHERE tipo IN ('MOVIMIENTO','COBRO','PAGO_PROV') AND " &
                "estado<>'RECHAZADA' AND seq>@s ORDER BY seq",
                ("@s", CObj(desdeSeq)))
            Try
                Dim cuerpo = JsonNode.Parse(Convert.ToString(f(0)))
                Dim cId = CLng(Dec(Campo(cuerpo, "CajaSesionId")))
                Dim delServidor As Long
                If cId <> turnoId AndAlso
                   Not (mapaInv.TryGetValue(cId, delServidor) AndAlso delServidor = turnoId) Then Continue For
                Dim tipo = Convert.ToString(f(1))
                ' Only payments whose form EsEfectivo accepts are added, so card payments and
                ' credit collections with empty Pagos add nothing.
                If tipo = "COBRO" Then
                    Dim formas = FormasConocidas()
                    Dim pagos = System.Text.Json.JsonSerializer.Deserialize(Of List(Of PagoDTO))(
                    Campo(cuerpo, "Pagos").ToJsonString(), _json)
                    For Each p As PagoDTO In If(pagos, New List(Of PagoDTO))
                        If EsEfectivo(formas, p.FormaPagoId) Then neto += p.Importe
                    Next
                ElseIf tipo = "PAGO_PROV" Then
                    ' Con un repositorio financiero propio (RepositorioFinancieroId>0) no toca el
                    ' efectivo del turno; si no, se resta lo aplicado.
                    If CLng(Dec(Campo(cuerpo, "RepositorioFinancieroId"))) > 0 Then Continue For
                    Dim aplicaciones = System.Text.Json.JsonSerializer.Deserialize(Of List(Of AplicacionDTO))(
                    Campo(cuerpo, "Aplicaciones").ToJsonString(), _json)
                    ' The applied amounts are summed and subtracted; e.g. applications of 100 and
                    ' 50 lower neto by 150.
                    neto -= If(aplicaciones, New List(Of AplicacionDTO)).Sum(Function(a) a.Importe)
                Else
                    ' For MOVIMIENTO rows, only a Naturaleza equal to INGRESO, ignoring case, adds
                    ' the amount; any other value, including a missing one, subtracts it (Importe
                    ' 200 with "egreso" gives -200).
                    Dim imp = Dec(Campo(cuerpo, "Importe"))
                    neto += If(String.Equals(Campo(cuerpo, "Naturaleza")?.ToString(), "INGRESO",
                    StringComparison.OrdinalIgnoreCase), imp, -imp)
                End If
            Catch
            End Try
        Next
        Return neto
    End Function

    ' Mapa de ids temporales a reales, leido de las claves map: del almacen local.
    Private Shared Function LeerMapaInverso() As Dictionary(Of Long, Long)
        Dim m As New Dictionary(Of Long, Long)
        Try
            For Each f As Object() In OfflineStore.Filas("SELECT clave, valor FROM kv WHERE clave LIKE 'map:%'")
                ' Substring(4) strips the "map:" prefix, so key "map:-5" with value "812" gives
                ' m(-5) = 812. A malformed row ends the loop through the outer Catch, which keeps
                ' the entries already read.
                Dim temp = Long.Parse(Convert.ToString(f(0)).Substring(4), _inv)
                m(temp) = Long.Parse(Convert.ToString(f(1)), _inv)
            Next
        Catch
        End Try
        Return m
    End Function

    ''' <summary>
    ''' A local shift starts from fondoInicial with seqBase 0, so all of its queued rows count. A
    ''' server shift starts from the "ef:" snapshot and adds rows after its seqBase; e.g. valor 1000
    ''' at seqBase 40, a later cash sale of 250 and an egreso of 100 give 1150.
    ''' </summary>
    Private Shared Function EfectivoEsperado(t As JsonObject) As String
        Dim turnoId = TLong(t, "id")
        Dim formas = FormasConocidas()
        Dim efectivoVentas As Decimal = 0
        Dim seqBase As Long = 0
        Dim fondo As Decimal

        If TBool(t, "local") Then
            ' Caja marcada como oculta: el efectivo no se muestra.
            If OfflineStore.LeerValor("oculto:" & TLong(t, "cajaId").ToString(_inv)) = "1" Then
                Return "{""valor"":null,""oculto"":true}"
            End If
            fondo = Dec(t("dto")?("fondoInicial"))
        Else
            ' Se arma el esperado sobre el ultimo valor conocido del servidor: seq base + neto
            ' posterior en efectivo (ventas, cobros y movimientos de la cola).
            Dim efo = OfflineStore.LeerValor("ef:" & turnoId.ToString(_inv))
            ' Without a snapshot, the mirrored response is returned unchanged, or the hidden
            ' marker if there is no mirror; no queue rows are added in that case.
            If String.IsNullOrEmpty(efo) Then
                Dim espejo = OfflineStore.LeerEspejo("/api/caja/sesion/" & turnoId.ToString(_inv) & "/efectivo-esperado")
                Return If(espejo, "{""valor"":null,""oculto"":true}")
            End If
            Dim nodo = JsonNode.Parse(efo)
            If Campo(nodo, "oculto")?.ToString() = "true" Then Return "{""valor"":null,""oculto"":true}"
            fondo = Dec(Campo(nodo, "valor"))
            seqBase = CLng(Dec(Campo(nodo, "seqBase")))
        End If
        For Each v In VentasDeCola(turnoId, seqBase)
            For Each p In v.pagos
                If EsEfectivo(formas, p.FormaPagoId) Then efectivoVentas += p.Importe
            Next
        Next
        ' The result is the base, plus cash from sales, plus the net of collections, supplier
        ' payments and manual movements, all taken after the same seqBase.
        Return "{""valor"":" & Num(fondo + efectivoVentas + MovimientosDeCola(turnoId, seqBase)) & ",""oculto"":false}"
    End Function

    ''' <summary>
    ''' This returns False when the object is null, the key is missing or the value is not a JSON
    ''' boolean, because GetValue throws and the Catch handles it.
    ''' </summary>
    Private Shared Function TBool(t As JsonObject, nombre As String) As Boolean
        Try
            Return t?(nombre) IsNot Nothing AndAlso t(nombre).GetValue(Of Boolean)()
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The result is an array of {forma, codigo, operaciones, total}. A server shift is seeded from
    ''' the "fp:" snapshot. Without that snapshot, a mirror is returned as it stands; with no
    ''' mirror, it falls through with an empty list and seqBase 0. A local shift starts empty.
    ''' </summary>
    Private Shared Function FormasDePagoDelTurno(t As JsonObject) As String
        Dim turnoId = TLong(t, "id")
        Dim formas = FormasConocidas()
        Dim mapa As New List(Of (String, String, Integer, Decimal))
        Dim seqBase As Long = 0
        If Not TBool(t, "local") Then
            Dim efo = OfflineStore.LeerValor("fp:" & turnoId.ToString(_inv))
            If String.IsNullOrEmpty(efo) Then
                Dim espejo = OfflineStore.LeerEspejo("/api/caja/sesion/" & turnoId.ToString(_inv) & "/formas-pago")
                If espejo IsNot Nothing Then Return espejo
            Else
                Dim nodo = JsonNode.Parse(efo)
                For Each it As JsonNode In CType(Campo(nodo, "lista"), JsonArray)
                    mapa.Add((Campo(it, "forma")?.ToString(), Campo(it, "codigo")?.ToString(),
                              Convert.ToInt32(Dec(Campo(it, "operaciones"))), Dec(Campo(it, "total"))))
                Next
                seqBase = CLng(Dec(Campo(nodo, "seqBase")))
            End If
        End If
        For Each v In VentasDeCola(turnoId, seqBase)
            For Each p In v.pagos
                Dim forma As (String, String) = Nothing
                ' An unknown payment form still gets its own entry, labelled "Forma <id>" with an
                ' empty code.
                Dim etiqueta = If(formas.TryGetValue(p.FormaPagoId, forma), forma.Item2, "Forma " & CStr(p.FormaPagoId))
                Dim codigo = If(formas.TryGetValue(p.FormaPagoId, forma), forma.Item1, "")
                ' Entries are merged by label, not by id, so two form ids with the same label
                ' share one entry.
                Dim idx = mapa.FindIndex(Function(x) x.Item1 = etiqueta)
                If idx < 0 Then
                    mapa.Add((etiqueta, codigo, 1, p.Importe))
                ElseIf mapa(idx).Item4 >= 0 Then
                    mapa(idx) = (mapa(idx).Item1, mapa(idx).Item2, mapa(idx).Item3 + 1, mapa(idx).Item4 + p.Importe)
                End If
            Next
        Next
        Dim arr As New JsonArray
        For Each x In mapa
            arr.Add(New JsonObject From {
                {"forma", x.Item1}, {"codigo", x.Item2}, {"operaciones", x.Item3}, {"total", x.Item4}})
        Next
        Return arr.ToJsonString()
    End Function

    ' Resuelve los endpoints de caja que dependen del turno local: Nothing para que la
    ' resolucion caiga al espejo.
    Friend Shared Function RespuestaTurnoLocal(ruta As String, camino As String,
                                               q As Specialized.NameValueCollection) As String
        ' Without a stored shift, every route falls back to the mirror.
        Dim t = LeerTurno()
        If t Is Nothing Then Return Nothing
        Dim turnoId = TLong(t, "id")
        ' Rutas sesion/<id>/<endpoint> del turno local; otro id cae al espejo.
        Dim m = _reTurno.Match(camino)
        If m.Success Then
            If Long.Parse(m.Groups(1).Value, _inv) <> turnoId Then Return Nothing
            ' An endpoint name not listed below returns Nothing.
            Select Case m.Groups(2).Value.ToLowerInvariant()
                Case "efectivo-esperado" : Return EfectivoEsperado(t)
                Case "formas-pago" : Return FormasDePagoDelTurno(t)
                Case "usuario-apertura" : Return "{""valor"":" & TLong(t, "usuarioId").ToString(_inv) & "}"
                Case "movimientos-manuales", "movimientos", "resumen-movimientos"
                    ' Turno provisional (id negativo): sin movimientos que listar.
                    Return If(turnoId < 0, "{""columnas"":[],""filas"":[]}", Nothing)
            End Select
            Return Nothing
        End If
        Dim abierta = TAbierta(t)
        Dim dto = t("dto")
        Dim uid As Integer
        ' A missing or non-numeric usuarioId leaves uid at 0, and the uid > 0 checks below then
        ' send the route to the mirror.
        Integer.TryParse(q("usuarioId"), uid)
        Select Case camino
            Case "/api/caja/sesion-abierta-usuario", "/api/caja/sesion-abierta-cobranza",
                 "/api/caja/sesion-abierta-pago-proveedores", "/api/caja/sesion-abierta-devolucion"
                ' There are three outcomes: Nothing when the user differs (the mirror decides), an
                ' empty string when the shift is closed, and the DTO JSON when it is open.
                Return If(uid > 0 AndAlso uid = TLong(t, "usuarioId"), If(abierta, dto.ToJsonString(), ""), Nothing)
            Case "/api/caja/sesion-abierta-remisiones"
                ' This route also requires the mirrored caja group to be REMISIONES.
                Return If(uid > 0 AndAlso uid = TLong(t, "usuarioId") AndAlso
         GrupoDeCaja(CInt(TLong(t, "cajaId"))) = "REMISIONES",
         If(abierta, dto.ToJsonString(), ""), Nothing)
            Case "/api/caja/sesion-abierta-cualquier-lado"
                Return If(uid > 0 AndAlso uid = TLong(t, "usuarioId"), If(abierta, dto.ToJsonString(), ""), Nothing)
            Case "/api/caja/sesion-abierta"
                Dim cajaId As Integer
                Integer.TryParse(q("cajaId"), cajaId)
                ' A missing or zero cajaId matches the local shift's caja.
                Return If(cajaId = 0 OrElse cajaId = TLong(t, "cajaId"), If(abierta, dto.ToJsonString(), ""), Nothing)
            Case "/api/caja/sesiones-abiertas"
                ' This route is always answered locally, with an array of zero or one session.
                Return If(abierta, "[" & dto.ToJsonString() & "]", "[]")
            Case "/api/caja/cajas-para-punto-venta"
                Return CajasConTurno(ruta, t)
            Case "/api/caja/turno-vigencia"
                Return "{""vencido"":false}"
        End Select
        ' Tickets de apertura y corte del turno (incluido el provisional negativo del reanudado).
        If Regex.IsMatch(camino, "^/api/tickets/(apertura|corte)/-?\d+$") Then
            Dim m2 = Regex.Match(camino, "^/api/tickets/(apertura|corte)/(-?\d+)$")
            If Long.Parse(m2.Groups(2).Value, _inv) = turnoId Then
                Return New JsonObject From {
                    {"texto", TextoTurno(t, m2.Groups(1).Value)}
                }.ToJsonString()
            End If
        End If
        Return Nothing
    End Function

    ' Grupo ("BOVEDA"/"REMISIONES"/"") de una caja del espejo de cajas-para-punto-venta, sin
    ' adivinar por el nombre. Con el espejo ausente o la caja fuera, vacio.
    Private Shared Function GrupoDeCaja(cajaId As Integer) As String
        Try
            Dim espejo = OfflineStore.LeerEspejoComo("/api/caja/cajas-para-punto-venta%")
            If espejo Is Nothing Then Return ""
            For Each c As JsonNode In CType(JsonNode.Parse(espejo), JsonArray)
                ' Concatenating "" turns a missing group into an empty string before uppercasing;
                ' the first caja with a matching id decides the result.
                If Convert.ToInt32(Dec(Campo(c, "id"))) = cajaId Then Return (Campo(c, "grupo")?.ToString() & "").ToUpperInvariant()
            Next
        Catch
        End Try
        Return ""
    End Function

    ' Cajas del espejo con la sesion del turno local: las demas quedan intactas.
    Private Shared Function CajasConTurno(ruta As String, t As JsonObject) As String
        Dim espejo = OfflineStore.LeerEspejo(ruta)
        ' When the exact route has no mirror, any mirror of the endpoint is used instead.
        If espejo Is Nothing Then espejo = OfflineStore.LeerEspejoComo("/api/caja/cajas-para-punto-venta%")
        If espejo Is Nothing Then Return Nothing
        Dim cajas = CType(JsonNode.Parse(espejo), JsonArray)
        Dim cajaId = CInt(TLong(t, "cajaId"))
        Dim usuario = Sesion.NombreUsuarioActual
        ' Only the shift's caja is changed, and only in the parsed copy; the stored mirror text
        ' stays as it was.
        For Each c As JsonObject In cajas
            If Convert.ToInt32(Dec(Campo(c, "id"))) = cajaId Then
                ' An open shift sets its id and the current user name; a closed one sets id 0 and
                ' a null user.
                If TAbierta(t) Then
                    c("sesionAbiertaId") = TLong(t, "id")
                    c("sesionAbiertaUsuario") = If(usuario, "")
                Else
                    c("sesionAbiertaId") = 0
                    c("sesionAbiertaUsuario") = Nothing
                End If
            End If
        Next
        Return cajas.ToJsonString()
    End Function

    ' Ticket provisional, solo interno y marcado. No es fiscal y no lleva folio.
    Private Shared Function TextoTurno(t As JsonObject, que As String) As String
        ' The width is clamped to 24..64 and defaults to 42; e.g. 80 becomes 64 and 10 becomes 24.
        Dim ancho = Math.Max(24, Math.Min(64, If(CatalogoLocal.Paquete?.Impresora?.Ancho, 42)))
        Dim o As New StringBuilder
        Dim lin = Sub(s As String) o.AppendLine(s)
        Dim lin0 = New String("-"c, ancho)
        ' Amounts are formatted invariantly with thousands separators, e.g. 1234.5 becomes
        ' "$1,234.50".
        Dim M = Function(v As Decimal) "$" & v.ToString("#,##0.00", _inv)
        lin(If(que = "apertura", "APERTURA DE TURNO", "CORTE DE CAJA"))
        lin("(comprobante provisional, sin servidor)")
        o.AppendLine(lin0)
        lin("Caja: " & Campo(t("dto"), "cajaDescripcion")?.ToString())
        If Sesion.NombreUsuarioActual <> "" Then lin("Cajero: " & Sesion.NombreUsuarioActual)
        lin("Fondo inicial: " & M(Dec(Campo(t("dto"), "fondoInicial"))))
        Dim cierre = TryCast(t("cierre"), JsonObject)
        ' Closing details appear only on a corte ticket with a "cierre" object; an apertura ticket
        ' shows only the header, caja, cashier and fondo.
        If que <> "apertura" AndAlso cierre IsNot Nothing Then
            lin("Fecha: " & (cierre("fecha")?.ToString() & "").Replace("T"c, " "c))
            ResumenSinServidor(t, o, ancho, M)
            lin("Efectivo contado: " & M(Dec(cierre("contado"))))
            ' EfectivoEsperado is reused so the ticket matches the endpoint; when the value is
            ' hidden, the expected and difference lines are left out.
            Dim esp = JsonNode.Parse(EfectivoEsperado(t))
            If Campo(esp, "oculto")?.ToString() <> "true" Then
                Dim espDec = Dec(Campo(esp, "valor"))
                lin("Efectivo esperado: " & M(espDec))
                ' The difference is counted minus expected; e.g. 1100 counted against 1150
                ' expected prints "$-50.00".
                lin("Diferencia: " & M(Dec(cierre("contado")) - espDec))
            End If
        End If
        o.AppendLine(lin0)
        lin("El documento oficial se emite")
        lin("al regresar la conexion.")
        Return o.ToString()
    End Function

End Class
End Namespace
