' Answers cash-shift queries offline from the locally saved shift, the local key-value store,
' mirrored server responses and the pending queue. RespuestaTurnoLocal matches the path and hands
' off to the handlers. For a remote shift, EfectivoEsperado and FormasDePagoDelTurno start from a
' downloaded prefix (the ef: or fp: keys) that carries a seqBase. For a local shift they start
' from the opening fund or an empty list. Both then add the queue items after that seq, and
' MovimientosDeCola and LeerMapaInverso decide which of those items belong to the shift.
' TextoTurno builds a plain-text ticket and reuses EfectivoEsperado for the closing cut.
Imports System.Globalization
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions

Namespace Offline
Partial Public NotInheritable Class ContingenciaCliente

    ''' <summary> Suma de los movimientos del turno que todavia van en cola (no rechazados).
    ''' Un elemento de la cola es del turno si su CajaSesionId es el del turno o si mapea
    ''' a el. Suma el efectivo de los cobros en cola (segun el catalogo de formas), resta
    ''' los pagos a proveedor que no van contra un repositorio financiero, y aplica las
    ''' entradas y salidas de caja segun su naturaleza. </summary>
    Private Shared Function MovimientosDeCola(turnoId As Long, desdeSeq As Long) As Decimal
        Dim suma As Decimal = 0D
        ' The inverse map is read once per call and reused for every queued row.
        Dim inv = LeerMapaInverso()
        ' Only rows with seq greater than desdeSeq are read, so items already counted in a
        ' downloaded prefix are not added twice. For example, with seqBase 40 only rows 41 and up
        ' count.
        For Each f In OfflineStore.Filas(
            "SELECT cuerpo, tipo FROM cola WHERE tipo IN ('MOVIMIENTO','COBRO','PAGO_PROV') AND estado<>'RECHAZADA' AND seq>@s ORDER BY seq",
            ("@s", CType(desdeSeq, Object)))
            ' Any row that fails to parse or convert is skipped silently and adds nothing to the
            ' sum.
            Try
                Dim cuerpo = JsonNode.Parse(Convert.ToString(f(0)))
                Dim sesionCola As Long = Convert.ToInt64(Dec(Campo(cuerpo, "CajaSesionId")))
                Dim abiertoPor As Long
                ' A row counts if its session id equals turnoId, or if the map sends that id to
                ' turnoId. For example, a row with session -3 and a key map:-3 = 120 counts for
                ' shift 120.
                If sesionCola <> turnoId AndAlso (Not inv.TryGetValue(sesionCola, abiertoPor) OrElse abiertoPor <> turnoId) Then Continue For
                Select Case Convert.ToString(f(1))
                    Case "COBRO"
                        Dim conocidas = FormasConocidas()
                        Dim pagos = JsonSerializer.Deserialize(Of List(Of PagoDTO))(Campo(cuerpo, "Pagos").ToJsonString(), _json)
                        For Each pagoCola In If(pagos, New List(Of PagoDTO))
                            ' Only payments whose form the catalog marks as cash change the drawer
                            ' total. Other forms are ignored.
                            If EsEfectivo(conocidas, pagoCola.FormaPagoId) Then suma += pagoCola.Importe
                        Next
                    Case "PAGO_PROV"
                        ' Supplier payments charged to a financial repository do not touch drawer
                        ' cash. A zero or missing repository id means cash, so the payment is
                        ' subtracted.
                        If Convert.ToInt64(Dec(Campo(cuerpo, "RepositorioFinancieroId"))) > 0 Then Continue For
                        Dim aplicadoEf = JsonSerializer.Deserialize(Of List(Of AplicacionDTO))(Campo(cuerpo, "Aplicaciones").ToJsonString(), _json)
                        ' The sum of every application is subtracted. A null list contributes 0.
                        suma -= If(aplicadoEf, New List(Of AplicacionDTO)).Sum(Function(a) a.Importe)
                    Case Else
                        Dim importe As Decimal = Dec(Campo(cuerpo, "Importe"))
                        ' Only a Naturaleza of INGRESO (any case) adds. Anything else, including a
                        ' missing value, subtracts, so an amount of 50 marked EGRESO gives -50.
                        suma += If(String.Equals(Campo(cuerpo, "Naturaleza")?.ToString(), "INGRESO", StringComparison.OrdinalIgnoreCase), importe, -importe)
                End Select
            Catch
            End Try
        Next
        Return suma
    End Function

    ''' <summary> Lee las claves map: del almacen local (id de sesion en cola -> id de turno),
    ''' para reconocer como del turno a los movimientos creados contra otro id. </summary>
    Private Shared Function LeerMapaInverso() As Dictionary(Of Long, Long)
        Dim inv As New Dictionary(Of Long, Long)
        Try
            For Each f In OfflineStore.Filas("SELECT clave, valor FROM kv WHERE clave LIKE 'map:%'")
                ' The 4-character "map:" prefix is removed to get the queued session id. One
                ' unparsable key ends the whole read, but entries read before it are kept.
                Dim cajaKey As Long = Long.Parse(Convert.ToString(f(0)).Substring(4), _inv)
                ' If a session id appears twice, the later row overwrites the earlier one.
                inv(cajaKey) = Long.Parse(Convert.ToString(f(1)), _inv)
            Next
        Catch
        End Try
        Return inv
    End Function

    ''' <summary> Efectivo esperado del turno: el efectivo de partida mas el efectivo de las
    ''' ventas en cola y los movimientos del turno aun en la cola. </summary>
    Private Shared Function EfectivoEsperado(t As JsonObject) As String
        Dim id As Long = TLong(t, "id")
        Dim conocidas = FormasConocidas()
        Dim efectivoVentas As Decimal = 0D
        ' A local shift keeps seqBase 0, so every matching queue item counts.
        Dim seqBase As Long = 0
        Dim preEfectivo As Decimal = 0D
        ' Turno local: parte del fondo inicial, salvo que la caja este marcada oculta.
        If TBool(t, "local") Then
            ' A hidden cash box answers with a null value and oculto true instead of a figure.
            If OfflineStore.LeerValor("oculto:" & TLong(t, "cajaId").ToString(_inv)) = "1" Then
                Return "{""valor"":null,""oculto"":true}"
            End If
            preEfectivo = Dec(t("dto")?("fondoInicial"))
        Else
            Dim kvEf = OfflineStore.LeerValor("ef:" & id.ToString(_inv))
            If String.IsNullOrEmpty(kvEf) Then
                ' With no ef: prefix, the mirrored server response is returned unchanged. If there
                ' is no mirror either, the hidden answer is returned.
                Dim ef = OfflineStore.LeerEspejo("/api/caja/sesion/" & id.ToString(_inv) & "/efectivo-esperado")
                Return If(ef, "{""valor"":null,""oculto"":true}")
            End If
            Dim pref = JsonNode.Parse(kvEf)
            If Campo(pref, "oculto")?.ToString() = "true" Then Return "{""valor"":null,""oculto"":true}"
            preEfectivo = Dec(Campo(pref, "valor"))
            ' The seqBase stored with the prefix marks where the queue still has to be added.
            seqBase = Convert.ToInt64(Dec(Campo(pref, "seqBase")))
        End If
        For Each v In VentasDeCola(id, seqBase)
            For Each pg In v.Item2
                If EsEfectivo(conocidas, pg.FormaPagoId) Then efectivoVentas += pg.Importe
            Next
        Next
        ' For example, a prefix of 1000 plus 250 in cash sales plus -100 in movements gives a
        ' valor of 1150.
        Return "{""valor"":" & Num(preEfectivo + efectivoVentas + MovimientosDeCola(id, seqBase)) & ",""oculto"":false}"
    End Function

    Private Shared Function TBool(t As JsonObject, nombre As String) As Boolean
        Try
            ' A null object, a missing key or a non-boolean value all give False.
            Return t?(nombre) IsNot Nothing AndAlso t(nombre).GetValue(Of Boolean)()
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a JSON array of (forma, codigo, operaciones, total) entries for the shift and returns
    ''' it as text.
    ''' </summary>
    Private Shared Function FormasDePagoDelTurno(t As JsonObject) As String
        Dim id As Long = TLong(t, "id")
        Dim conocidas = FormasConocidas()
        ' (forma, codigo, operaciones, total). Local: arranca vacio. Remoto: arranca
        ' de lo descargado.
        Dim acum As New List(Of (Forma As String, Codigo As String, Ops As Integer, Importe As Decimal))
        Dim seqBase As Long = 0
        If Not TBool(t, "local") Then
            Dim kvFp = OfflineStore.LeerValor("fp:" & id.ToString(_inv))
            If String.IsNullOrEmpty(kvFp) Then
                Dim fp = OfflineStore.LeerEspejo("/api/caja/sesion/" & id.ToString(_inv) & "/formas-pago")
                ' If there is no mirror, the code goes on with an empty list and seqBase 0, so the
                ' whole queue is counted.
                If fp IsNot Nothing Then Return fp
            Else
                Dim pref = JsonNode.Parse(kvFp)
                For Each li In CType(Campo(pref, "lista"), JsonArray)
                    acum.Add((Campo(li, "forma")?.ToString(), Campo(li, "codigo")?.ToString(),
                              Convert.ToInt32(Dec(Campo(li, "operaciones"))), Dec(Campo(li, "total"))))
                Next
                seqBase = Convert.ToInt64(Dec(Campo(pref, "seqBase")))
            End If
        End If
        ' Se agrupa por el nombre de la forma; un total negativo marca la forma
        ' como oculta y ya no se acumula.
        For Each e In VentasDeCola(id, seqBase)
            For Each pg In e.Item2
                Dim fpInfo As (Naturaleza As String, Descripcion As String)
                ' An id missing from the catalog becomes "Forma <id>" and gets an empty code.
                Dim forma As String = If(conocidas.TryGetValue(pg.FormaPagoId, fpInfo), fpInfo.Descripcion, "Forma " & pg.FormaPagoId)
                Dim codigo As String = If(conocidas.TryGetValue(pg.FormaPagoId, fpInfo), fpInfo.Naturaleza, "")
                ' Entries are matched by exact description, so two ids with the same description
                ' merge into one entry.
                Dim idx As Integer = acum.FindIndex(Function(x) x.Forma.Equals(forma))
                If idx < 0 Then
                    acum.Add((forma, codigo, 1, pg.Importe))
                ElseIf acum(idx).Importe >= 0 Then
                    acum(idx) = (acum(idx).Forma, acum(idx).Codigo, acum(idx).Ops + 1, acum(idx).Importe + pg.Importe)
                End If
            Next
        Next
        Dim arr As New JsonArray
        For Each x In acum
            arr.Add(New JsonObject From {
                {"forma", CType(x.Forma, JsonNode)}, {"codigo", CType(x.Codigo, JsonNode)},
                {"operaciones", CType(x.Ops, JsonNode)}, {"total", CType(x.Importe, JsonNode)}})
        Next
        Return arr.ToJsonString()
    End Function

    ''' <summary> Responde una consulta de turno estando offline a partir del turno guardado
    ''' localmente. Devuelve Nothing si la ruta no se reconoce o no corresponde al turno. </summary>
    Friend Shared Function RespuestaTurnoLocal(ruta As String, camino As String, q As System.Collections.Specialized.NameValueCollection) As String
        Dim t = LeerTurno()
        If t Is Nothing Then Return Nothing
        Dim id As Long = TLong(t, "id")
        Dim mSub = _reTurno.Match(camino)
        If mSub.Success Then
            ' A shift id that differs from the stored shift gives Nothing.
            If Long.Parse(mSub.Groups(1).Value, _inv) <> id Then Return Nothing
            Select Case mSub.Groups(2).Value.ToLowerInvariant()
                Case "efectivo-esperado" : Return EfectivoEsperado(t)
                Case "formas-pago" : Return FormasDePagoDelTurno(t)
                Case "usuario-apertura" : Return "{""valor"":" & TLong(t, "usuarioId").ToString(_inv) & "}"
                Case "movimientos-manuales", "movimientos", "resumen-movimientos"
                    ' Turno provisional (id negativo): listas vacias.
                    If id < 0 Then Return "{""columnas"":[],""filas"":[]}"
                    Return Nothing
                Case Else : Return Nothing
            End Select
        End If
        Dim abierta As Boolean = TAbierta(t)
        Dim d = t("dto")
        Dim uid As Integer
        ' A missing or invalid usuarioId leaves uid at 0, which the checks below reject.
        Integer.TryParse(q("usuarioId"), uid)
        Select Case camino
            Case "/api/caja/sesion-abierta-usuario", "/api/caja/sesion-abierta-cobranza",
                 "/api/caja/sesion-abierta-pago-proveedores", "/api/caja/sesion-abierta-devolucion"
                If uid <= 0 OrElse uid <> TLong(t, "usuarioId") Then Return Nothing
                ' A known user with a closed shift gets an empty string, not Nothing.
                Return If(abierta, d.ToJsonString(), "")
            Case "/api/caja/sesion-abierta-remisiones"
                If uid <= 0 OrElse uid <> TLong(t, "usuarioId") OrElse
                   GrupoDeCaja(CInt(TLong(t, "cajaId"))) <> "REMISIONES" Then Return Nothing
                Return If(abierta, d.ToJsonString(), "")
            Case "/api/caja/sesion-abierta-cualquier-lado"
                If uid <= 0 OrElse uid <> TLong(t, "usuarioId") Then Return Nothing
                Return If(abierta, d.ToJsonString(), "")
            Case "/api/caja/sesion-abierta"
                Dim cKey As Integer
                Integer.TryParse(q("cajaId"), cKey)
                ' A missing or invalid cajaId stays 0 and matches any cash box.
                If cKey <> 0 AndAlso cKey <> TLong(t, "cajaId") Then Return Nothing
                Return If(abierta, d.ToJsonString(), "")
            Case "/api/caja/sesiones-abiertas"
                Return If(abierta, "[" & d.ToJsonString() & "]", "[]")
            Case "/api/caja/cajas-para-punto-venta"
                Return CajasConTurno(ruta, t)
            Case "/api/caja/turno-vigencia"
                Return "{""vencido"":false}"
            Case Else
                ' Ticket paths accept negative ids, so provisional shifts can print. The text is
                ' produced only when the id matches the stored shift.
                If Regex.IsMatch(camino, "^/api/tickets/(apertura|corte)/-?\d+$") Then
                    Dim m = Regex.Match(camino, "^/api/tickets/(apertura|corte)/(-?\d+)$")
                    If Long.Parse(m.Groups(2).Value, _inv) = id Then
                        Dim w As New JsonObject
                        w("texto") = TextoTurno(t, m.Groups(1).Value)
                        Return w.ToJsonString()
                    End If
                End If
                Return Nothing
        End Select
    End Function

    ''' <summary> Grupo de la caja desde el espejo del catalogo de cajas, vacio si no se
    ''' conoce. Solo lectura local. </summary>
    Private Shared Function GrupoDeCaja(cajaId As Integer) As String
        Try
            ' The catalog mirror is looked up by a path pattern that ends in %, not by an exact
            ' route.
            Dim fila = OfflineStore.LeerEspejoComo("/api/caja/cajas-para-punto-venta%")
            If fila Is Nothing Then Return ""
            For Each ln In CType(JsonNode.Parse(fila), JsonArray)
                ' A null grupo becomes "" through the string concatenation before it is put in
                ' upper case.
                If Convert.ToInt32(Dec(Campo(ln, "id"))) = cajaId Then Return (Campo(ln, "grupo")?.ToString() & "").ToUpperInvariant()
            Next
        Catch
        End Try
        Return ""
    End Function

    ''' <summary> Catalogo de cajas marcando la sesion abierta segun el estado local del
    ''' turno. Nothing si no hay espejo. </summary>
    Private Shared Function CajasConTurno(ruta As String, t As JsonObject) As String
        Dim fila = OfflineStore.LeerEspejo(ruta)
        ' The exact route's mirror is tried first. If it is missing, any catalog mirror that
        ' matches the pattern is used.
        If fila Is Nothing Then fila = OfflineStore.LeerEspejoComo("/api/caja/cajas-para-punto-venta%")
        If fila Is Nothing Then Return Nothing
        Dim arr = CType(JsonNode.Parse(fila), JsonArray)
        Dim cajaId As Integer = CInt(TLong(t, "cajaId"))
        Dim usuario As String = Sesion.NombreUsuarioActual
        For Each ln As JsonObject In arr
            ' Only the row of the shift's own cash box is changed. Every other row is returned as
            ' it was mirrored.
            If Convert.ToInt32(Dec(Campo(ln, "id"))) = cajaId Then
                If TAbierta(t) Then
                    ln("sesionAbiertaId") = TLong(t, "id")
                    ln("sesionAbiertaUsuario") = If(usuario, "")
                Else
                    ' A closed shift clears the open-session fields on that row.
                    ln("sesionAbiertaId") = 0
                    ln("sesionAbiertaUsuario") = Nothing
                End If
            End If
        Next
        Return arr.ToJsonString()
    End Function

    ''' <summary> Ticket de apertura o corte provisional generado localmente: es un
    ''' comprobante mientras no hay servidor. </summary>
    Private Shared Function TextoTurno(t As JsonObject, que As String) As String
        ' The width is clamped to the range 24 to 64 and defaults to 42 when no printer width is
        ' known, so a width of 80 becomes 64.
        Dim ancho As Integer = Math.Max(24, Math.Min(64, If(CatalogoLocal.Paquete?.Impresora?.Ancho, 42)))
        Dim sb As New StringBuilder
        Dim linea = Sub(s As String) sb.AppendLine(If(s, "").PadRight(ancho))
        Dim centrada = Sub(s As String) sb.AppendLine(If(s, "").Trim().PadLeft(
            (ancho + If(s, "").Trim().Length) \ 2).PadRight(ancho))
        Dim pesos = Function(d As Decimal) "$" & d.ToString("#,##0.00", _inv)
        Dim sep As String = New String("-"c, ancho)
        centrada(If(que = "apertura", "APERTURA DE TURNO", "CORTE DE CAJA"))
        centrada("(comprobante provisional, sin servidor)")
        sb.AppendLine(sep)
        linea("Caja: " & Campo(t("dto"), "cajaDescripcion")?.ToString())
        If Sesion.NombreUsuarioActual <> "" Then linea("Cajero: " & Sesion.NombreUsuarioActual)
        linea("Fondo inicial: " & pesos(Dec(Campo(t("dto"), "fondoInicial"))))
        Dim cj = TryCast(t("cierre"), JsonObject)
        ' Closing details print only for a cut whose shift has a cierre object. An opening ticket
        ' shows only the header and the fund.
        If que <> "apertura" AndAlso cj IsNot Nothing Then
            linea("Fecha: " & (cj("fecha")?.ToString() & "").Replace("T", " "))
            sb.AppendLine(sep)
            ResumenSinServidor(t, sb, ancho, pesos)
            sb.AppendLine(sep)
            linea("Efectivo contado: " & pesos(Dec(cj("contado"))))
            Dim esp = JsonNode.Parse(EfectivoEsperado(t))
            ' If the expected cash is hidden, the expected and difference lines are left out and
            ' only the counted cash is shown.
            If Campo(esp, "oculto")?.ToString() <> "true" Then
                Dim ve As Decimal = Dec(Campo(esp, "valor"))
                linea("Efectivo esperado: " & pesos(ve))
                linea("Diferencia: " & pesos(Dec(cj("contado")) - ve))
            End If
        End If
        sb.AppendLine(sep)
        centrada("El documento oficial se emite")
        centrada("al regresar la conexion.")
        Return sb.ToString()
    End Function

End Class
End Namespace
