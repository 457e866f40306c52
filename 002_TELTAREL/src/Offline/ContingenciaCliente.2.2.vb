Imports System.Collections.Specialized
Imports System.Globalization
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Namespace Offline
Partial Public NotInheritable Class ContingenciaCliente

    '===========================================================
    '  VENTA SIN SERVIDOR - Esta parte mete la venta y atiende
    '  a caja.
    '===========================================================

    ''' <summary>
    ''' Mete la venta en la cola. Devuelve un documento temporal
    ''' negativo para que la caja siga. Nothing = no lo toca (el caller
    ''' sigue por la via normal).
    ''' </summary>
    Private Shared Function Encolar(json As String, intento As String) As HttpResponseMessage
        ' Nothing is returned without a key or with offline sales disabled, so the caller goes to
        ' the server.
        If _llave Is Nothing OrElse Not ModoOffline.Habilitada Then Return Nothing

        Dim v = JsonNode.Parse(json)

        ' Lo que no cuadra sin servidor, responde claro y no entra a la cola.
        Dim tipo As String = If(Campo(v, "TipoDocumentoCodigo")?.ToString(), "")
        If tipo <> "VS0201" AndAlso tipo <> "VS0202" Then _
            Return Error400(NecesitaServidor())
        If Campo(v, "DejarPendientePago")?.ToString() = "true" Then _
            Return Error400("Un pedido pendiente de pago necesita el servidor.")

        ' El turno: solo un turno abierto.
        Dim sesionId As Long = Convert.ToInt64(Dec(Campo(v, "CajaSesionId")))
        If sesionId = 0 Then Return Error400("No hay un turno abierto en esta caja.")

        ' Un negativo es el ID pendiente que le dio el corte reciente: al
        ' entregar, la cola lo cambia por el real y arma la caja primero.
        If sesionId < 0 Then
            Dim real As Long = IdReal(sesionId)
            If real > 0 Then
                ' Ya entro la caja: usa el real.
                sesionId = real
                ' The entries are copied with ToList before any are rewritten. Every key matching
                ' CajaSesionId without regard to case gets the real ID.
                For Each kv In CType(v, JsonObject).ToList()
                    If String.Equals(kv.Key, "CajaSesionId", StringComparison.OrdinalIgnoreCase) Then _
                        CType(v, JsonObject)(kv.Key) = CLng(real)
                Next
            Else
                ' Otro caso: la caja todavia no llega, se arma en la entrega.
                Dim t = LeerTurno()
                ' Without a real ID yet, the pending ID is accepted only if it is the locally
                ' stored shift and that shift is still open.
                If t Is Nothing OrElse TLong(t, "id") <> sesionId OrElse Not TAbierta(t) Then _
                    Return Error400("Ese turno ya no esta abierto.")
            End If
        End If

        Dim lineas = JsonSerializer.Deserialize(Of List(Of LineaVentaDTO))(
            Campo(v, "Lineas").ToJsonString(), _json)
        Dim pagos = JsonSerializer.Deserialize(Of List(Of PagoDTO))(
            Campo(v, "Pagos").ToJsonString(), _json)
        If lineas Is Nothing OrElse lineas.Count = 0 Then _
            Return Error400("La venta no tiene renglones.")

        For Each l In lineas
            If l.PromocionId.HasValue OrElse l.KitArticuloId.HasValue Then _
                Return Error400("Las promociones y los kits necesitan el servidor.")
        Next
        Dim sucursalId As Integer = CInt(Dec(Campo(v, "SucursalId")))
        Dim detalle = CatalogoLocal.CalcularDetalleLote(lineas, sucursalId, tipo)
        ' The total is rounded to 4 decimals. Payments may fall short of it by up to 0.005: a
        ' total of 100.004 with payments of 100.00 passes, because 100.00 ≥ 99.999.
        Dim total As Decimal = Math.Round(detalle.Sum(Function(d) d.TotalLinea), 4)

        ' Sin servidor no queda saldo: los pagos tienen que cubrir todo.
        If pagos Is Nothing OrElse pagos.Count = 0 OrElse
           pagos.Sum(Function(p) p.Importe) < total - 0.005D Then _
            Return Error400("Una venta con saldo pendiente necesita el servidor.")

        ' Devolver el sobrante por vale lo rastrea el servidor con folio en sus
        ' tablas, y ahi todavia no hay; asi que ese cobro solo va con servidor.
        If pagos.Any(Function(p) p.DocumentoValeId.HasValue) Then _
            Return Error400("Pagar con vale de devolucion necesita el servidor; " &
                            "cobra con otra forma.")

        ' Un cobro fiado necesita cliente y quien lo autorice.
        Dim noFiar As String = NoSePuedeFiar(v, pagos)
        Dim autorizoId As Integer = CInt(Dec(Campo(v, "CreditoAutorizoId")))
        ' The client is checked before the authorizer. A missing client gets a plain 400, and a
        ' missing authorizer is answered through Error400Autorizable.
        If noFiar IsNot Nothing AndAlso CInt(Dec(Campo(v, "ClienteId"))) = 0 Then _
            Return Error400(noFiar)
        If noFiar IsNot Nothing AndAlso autorizoId = 0 Then Return Error400Autorizable(noFiar)

        Dim docId As Long = 0
        ' The local sale row and its queue row are written in the same Transaccion call on one
        ' connection.
        OfflineStore.Transaccion(Sub(con)
                                     docId = InsertarVentaLocal(con, v, intento, total, sucursalId)
                                     '  El folio y la hora son provisionales: los fija el servidor al sincronizar.
                                     Dim canon As String = ArmarCanon(intento, Sesion.TerminalActual,
                                         "OFF", -docId, ModoOffline.FechaActualISO(), sesionId, total, lineas, pagos)
                                     OfflineStore.Poner(con, TipoRenglon.Contingencia, "ALTA",
                                         "/api/documentos",
                                         New JsonObject From {
                                             {"Intento", intento},
                                             {"CajaEnSesionId", Convert.ToInt64(Dec(Campo(v, "CajaEnSesionId")))},
                                             {"Canon", canon},
                                             {"Cuerpo", JsonNode.Parse(json)}
                                         }.ToJsonString(_json),
                                         0, Nothing)
                                 End Sub)

        ' A failing handler is ignored because the sale is already stored and the caller still
        ' gets 200.
        Try : RaiseEvent ColaCambio() : Catch : End Try

        ' The caller receives the ID as a negative number, e.g. docId 7 becomes documentoId -7.
        ' TicketLocal reads that form back.
        Return Resp(200, "{""documentoId"":" & (-docId).ToString(_inv) & "}")
    End Function

    ' El canon para el intento va en el mismo orden que arma el servidor al
    ' fijar la venta, para que al llegar el mismo intento quede marcado como
    ' hecho.
    Private Shared Function ArmarCanon(intento As String, terminal As String,
            serie As String, folio As Long, fecha As String, turno As Long,
            total As Decimal, lineas As List(Of LineaVentaDTO), pagos As List(Of PagoDTO)) As String
        Dim detalles As String = String.Join(";", lineas.Select(Function(l) String.Join(",",
            l.ArticuloId.ToString(_inv),
            If(l.UnidadId.HasValue, l.UnidadId.Value.ToString(_inv), ""),
            Num(l.Cantidad), Num(l.PrecioUnitario), Num(l.DescuentoPct))))
        Dim cobro As String = String.Join(";", pagos.Select(Function(p) p.FormaPagoId.ToString(_inv) & "," & Num(p.Importe)))
        ' Field order is a contract. The server builds the same text to recognize a repeated
        ' attempt, and ListarRechazadas reads the total from index 7 (v1=0, intento=1, terminal=2,
        ' serie=3, folio=4, fecha=5, turno=6, total=7). Adding a field before the total breaks
        ' both.
        Return String.Join("|", "v1", intento, terminal, serie, folio.ToString(_inv), fecha,
                           turno.ToString(_inv), Num(total), detalles, cobro)
    End Function

    ' Lee el texto del ticket de una venta que sigue en la cola, asi que
    ' caja la puede imprimir mientras espera el servidor.
    Private Shared Function TicketLocal(camino As String, q As NameValueCollection) As String
        ' Only negative IDs match, so positive ones return Nothing and take the normal route.
        Dim m = Regex.Match(camino, "^/api/tickets/venta/(-\d+)(/textos|/es-a-credito)?$")
        If Not m.Success Then Return Nothing
        ' "-7" parses to -7 and is negated to 7, which is then looked up as the queue seq.
        Dim docId As Long = -Long.Parse(m.Groups(1).Value, _inv)
        Dim sufijo As String = m.Groups(2).Value
        If sufijo = "/es-a-credito" Then
            Return "{""valor"":" & If(VentaEsACredito(docId), "true", "false") & "}"
        End If
        Dim texto As String = TextoTicket(docId)
        If texto Is Nothing Then Return Nothing
        If sufijo = "/textos" Then
            Dim copias As Integer = 1
            ' A missing or unreadable copias leaves 0, which is raised to 1.
            Integer.TryParse(q("copias"), copias)
            If copias < 1 Then copias = 1
            Dim arr As New JsonArray
            For i As Integer = 1 To copias : arr.Add(texto) : Next
            Return New JsonObject From {{"textos", arr}, {"enlaceAutofactura", ""}}.ToJsonString()
        End If
        Return New JsonObject From {{"texto", texto}}.ToJsonString()
    End Function

    ' Arma el ticket provisional en texto: la foto de lo que se lleva la gente.
    Private Shared Function TextoTicket(seq As Long) As String
        Dim cuerpo = OfflineStore.Escalar(Of String)("SELECT cuerpo FROM cola WHERE seq=@s",
            ("@s", CObj(seq)))
        If cuerpo Is Nothing Then Return Nothing
        Dim v = JsonNode.Parse(cuerpo)
        Dim cont As JsonNode = Campo(v, "Contingencia")
        Dim lineas = JsonSerializer.Deserialize(Of List(Of LineaVentaDTO))(Campo(v, "Lineas").ToJsonString(), _json)
        Dim pagos = JsonSerializer.Deserialize(Of List(Of PagoDTO))(Campo(v, "Pagos").ToJsonString(), _json)
        Dim tipoCodigo As String = If(Campo(v, "TipoDocumentoCodigo")?.ToString(), "")
        Dim detalle = CatalogoLocal.CalcularDetalleLote(lineas, CInt(Dec(Campo(v, "SucursalId"))), tipoCodigo)
        Dim total As Decimal = detalle.Sum(Function(d) d.TotalLinea)

        ' El ancho cambia segun la cinta de la impresora (58 o 80 mm): usamos
        ' el de la impresora amarrada, con tope sano, y a la vista sigue
        ' siendo un ticket termico standard.
        Dim ancho As Integer = Math.Max(24, Math.Min(64, If(CatalogoLocal.Paquete?.Impresora?.Ancho, 42)))
        Dim t As New StringBuilder()
        Dim c2 As Action(Of String) = Sub(x) t.AppendLine(x)
        Dim col As Action(Of String, String) = Sub(a, b)
            ' The right text ends at column ancho. With ancho 42 and "$12.50", the left text is
            ' padded to 36.
            t.AppendLine(a.PadRight(ancho - b.Length) & b)
        End Sub
        Dim guiones As String = New String("-"c, ancho)
        Dim peso As Func(Of Decimal, String) = Function(n) "$" & n.ToString("#,##0.00", _inv)

        c2("VENTA SIN SERVIDOR")
        c2("(comprobante provisional)")
        t.AppendLine(guiones)
        t.AppendLine("Folio: " & Campo(cont, "Serie").ToString() & "-" & Campo(cont, "Folio").ToString())
        t.AppendLine("Fecha: " & Campo(cont, "FechaOriginal").ToString().Replace("T", " "))
        If Sesion.NombreUsuarioActual <> "" Then t.AppendLine("Cajero: " & Sesion.NombreUsuarioActual)
        t.AppendLine(guiones)
        For Each d In detalle
            Dim nom As String = If(d.DescripcionArticulo, "")
            ' Names longer than the width are cut so they stay on one line.
            t.AppendLine(If(nom.Length > ancho, nom.Substring(0, ancho), nom))
            col("  " & Num(d.Linea.Cantidad) & " x " & peso(d.Linea.PrecioUnitario), peso(d.TotalLinea))
        Next
        t.AppendLine(guiones)
        col("TOTAL", peso(total))
        '  A credito no se paga en caja: en el ticket se marca como fiado y el
        '  cambio sale solo de lo que si se pago.
        Dim recibido As Decimal = 0D
        Dim fiado As Decimal = 0D
        ' When Credito() gives nothing, the list is empty and every payment counts as paid at the
        ' till.
        Dim lineasC = Credito()?.FormasCredito, listaC As List(Of Integer) = If(lineasC, New List(Of Integer))
        For Each p In pagos
            If listaC.Contains(p.FormaPagoId) Then
                col("A CREDITO", peso(p.Importe))
                fiado += p.Importe
            Else
                col("Pago", peso(p.Importe))
                ' Recibido is used when it is above zero (the cash handed over); otherwise Importe
                ' is used.
                recibido += If(p.Recibido > 0, p.Recibido, p.Importe)
            End If
        Next
        ' Change is printed only when the amount received exceeds the part of the total not on
        ' credit by more than half a cent. For a total of 95.00 and 100.00 received, CAMBIO is $5.00.
        If recibido > total - fiado + 0.005D Then
            col("Recibido", peso(recibido))
            col("CAMBIO", peso(recibido - (total - fiado)))
        End If
        t.AppendLine()
        c2("El ticket fiscal se entrega al")
        c2("regresar la conexion.")
        Return t.ToString()
    End Function

    '===========================================================
    '  LO QUE VE EL DUENO EN ADMINISTRACIÓN
    '===========================================================

    ''' <summary>Ventas provisionales todavia sin entregar.</summary>
    Public Shared Function Pendientes() As Integer
        Try
            ' These counts give 0 when the store is closed or the query throws, so the admin
            ' screen still opens.
            If Not OfflineStore.Abierto Then Return 0
            Return OfflineStore.Escalar(Of Integer)("SELECT COUNT(*) FROM cola WHERE estado='PENDIENTE'")
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>Renglones rebotados por el servidor.</summary>
    Public Shared Function Rechazadas() As Integer
        Try
            If Not OfflineStore.Abierto Then Return 0
            Return OfflineStore.Escalar(Of Integer)("SELECT COUNT(*) FROM cola WHERE estado='RECHAZADA'")
        Catch
            Return 0
        End Try
    End Function

    '  Las rechazadas de los ultimos 2 dias.
    Public Shared Function RechazadasRecientes() As Integer
        Try
            If Not OfflineStore.Abierto Then Return 0
            ' The cutoff is compared as text against creado, so it only holds while creado uses
            ' this same UTC format.
            Dim corte As String = Date.UtcNow.AddDays(-2).ToString("yyyy-MM-ddTHH:mm:ss.fffZ", _inv)
            Return OfflineStore.Escalar(Of Integer)(
                "SELECT COUNT(*) FROM cola WHERE estado='RECHAZADA' AND creado>@d", ("@d", CObj(corte)))
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>La foto de una rechazada para armar la tarjeta del dueno.</summary>
    Public Class RechazadaLocal
        Public Property Seq As Long
        Public Property Tipo As String
        Public Property Folio As String
        Public Property Total As Decimal?
        Public Property Motivo As String
        Public Property Creado As String
    End Class

    '  Todas las rechazadas, de la mas nueva a la mas vieja. El folio y el
    '  total salen del canon que apunto cada documento.
    Public Shared Function ListarRechazadas() As List(Of RechazadaLocal)
        Dim res As New List(Of RechazadaLocal)
        Try
            If Not OfflineStore.Abierto Then Return res
            For Each f In OfflineStore.Filas(
                "SELECT seq, tipo, cuerpo, creado, COALESCE(nota,'') FROM cola WHERE estado='RECHAZADA' ORDER BY seq DESC")
                Dim r As New RechazadaLocal With {.Seq = Convert.ToInt64(f(0)),
                    .Tipo = Convert.ToString(f(1)), .Creado = Convert.ToString(f(3)),
                    .Motivo = Convert.ToString(f(4))}
                ' A body that fails to parse leaves Folio and Total empty, but the row is still
                ' listed.
                Try
                    Dim c As JsonNode = Campo(JsonNode.Parse(Convert.ToString(f(2))), "Contingencia")
                    If c IsNot Nothing Then
                        r.Folio = Convert.ToString(Campo(c, "Folio"))
                        Dim parts = Campo(c, "Canon")?.ToString().Split("|"c)
                        If parts IsNot Nothing AndAlso parts.Length > 7 Then _
                            r.Total = Dec(JsonValue.Create(parts(7)))
                    End If
                Catch
                End Try
                res.Add(r)
            Next
        Catch
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Regresa un renglon rechazado a pendiente para intentarlo de nuevo.
    ''' Se usa cuando lo corrigio en linea y ya puede entrar.
    ''' </summary>
    Public Shared Sub Reintentar(seq As Long)
        ' Only RECHAZADA rows change. Retries, next attempt and note are cleared so the row counts
        ' as new.
        OfflineStore.Transaccion(Sub(conx)
            OfflineStore.Ejecutar(conx,
                "UPDATE cola SET estado='PENDIENTE', reintentos=0, " &
                "proximo_intento=NULL, nota=NULL WHERE seq=@s AND estado='RECHAZADA'",
                ("@s", CObj(seq)))
        End Sub)
        Try : RaiseEvent ColaCambio() : Catch : End Try
        ' If a pass is already running, this call returns at once, and the running pass can pick
        ' the row up when it reads again.
        Task.Run(Sub() Entregar())
    End Sub

    ''' <summary>Marca un renglon como ya revisado.</summary>
    Public Shared Sub MarcarRevisada(seq As Long, quien As String)
        ' No estado filter is applied. A Nothing quien is stored as NULL.
        OfflineStore.Transaccion(Sub(conx)
            OfflineStore.Ejecutar(conx,
                "UPDATE cola SET revisada_en=@r, revisada_por=@p WHERE seq=@s",
                ("@r", CObj(ModoOffline.FechaActualISO())),
                ("@p", If(quien Is Nothing, CObj(DBNull.Value), CObj(quien))),
                ("@s", CObj(seq)))
        End Sub)
        Try : RaiseEvent ColaCambio() : Catch : End Try
    End Sub

    '  El "mensaje" de un error crudo va pelon; si no, uno genérico.
    Private Shared Function Mensaje(cuerpo As String, estado As Integer) As String
        Try
            Dim n = Campo(JsonNode.Parse(cuerpo), "mensaje")?.ToString()
            If Not String.IsNullOrWhiteSpace(n) Then Return n
        Catch
        End Try
        ' The fallback names the status, e.g. "El servidor la rechazo (422)."
        Return "El servidor la rechazo (" & estado & ")."
    End Function

    '===========================================================
    '  LA ENTREGA - uno por uno y en orden.
    '===========================================================

    Public Shared Sub Entregar()
        ' Nothing is delivered while offline mode is active or the store is closed.
        If Not OfflineStore.Abierto OrElse ModoOffline.Activo Then Return
        ' Only one delivery pass runs at a time. A second caller finds the flag already at 1 and
        ' returns at once. The Finally block puts it back to 0, even after an exception.
        If Threading.Interlocked.Exchange(_entregando, 1) = 1 Then Return
        Try
            ' Salir apenas se cae la red.
            Dim salirPorFalla As Boolean = False
            ' Pending rows are read again after each pass, so sales queued during delivery are
            ' also sent. The loop ends when nothing is pending or a pass stopped on a failure.
            Do
                Dim rows = OfflineStore.Filas(
                    "SELECT seq, tipo, ruta, intento, cuerpo FROM cola " &
                    "WHERE estado='PENDIENTE' ORDER BY seq")
                If rows.Count = 0 Then Exit Do
                For Each f In rows
                    If ModoOffline.Activo Then salirPorFalla = True : Exit For
                    Dim seq As Long = Convert.ToInt64(f(0))
                    Dim tipo As String = Convert.ToString(f(1))
                    Dim ruta As String = Convert.ToString(f(2))
                    Dim intento As String = Convert.ToString(f(3))
                    Dim cuerpo As String = Convert.ToString(f(4))

                    ' Lo rechazado sale de la cola pendiente y queda rojo con su motivo.
                    Dim rechazar = Sub(motivo As String)
                                       OfflineStore.Transaccion(Sub(conx)
                                           OfflineStore.Ejecutar(conx,
                                               "UPDATE cola SET estado='RECHAZADA', nota=@n WHERE seq=@s",
                                               ("@n", CObj(motivo)),
                                               ("@s", CObj(seq)))
                                       End Sub)
                                   End Sub

                    ' Cambia el pendiente del turno y trae el real.
                    If Not PrepararCuerpo(tipo, cuerpo) Then
                        rechazar("El turno donde se hizo no se pudo abrir en el servidor.")
                        Try : RaiseEvent ColaCambio() : Catch : End Try
                        Continue For
                    End If

                    Dim res As (Integer, String) = ClienteApi.OffCrudoPost(ruta, cuerpo, intento)
                    Dim reintentado As Boolean = False
                    ' Only one relogin and one retry are made. reintentado remembers that, so a second
                    ' 401/403 rejects the row instead of leaving it to wait forever.
                    If res.Item1 = 401 OrElse res.Item1 = 403 Then
                        If ClienteApi.OffRelogin() Then
                            reintentado = True
                            res = ClienteApi.OffCrudoPost(ruta, cuerpo, intento)
                        End If
                    End If

                    ' A 2xx marks the row HECHO and 0 means the network is gone. A 409, a 429, a
                    ' 5xx, or a 401/403 whose relogin failed stops the pass and leaves the row
                    ' pending, so later rows wait behind it and order is kept. Any other status,
                    ' such as 400 or 422, rejects the row and moves on, so a rejected sale never
                    ' blocks the rest.
                    If res.Item1 >= 200 AndAlso res.Item1 < 300 Then
                        OfflineStore.Transaccion(Sub(conx)
                            OfflineStore.Ejecutar(conx,
                                "UPDATE cola SET estado='HECHO' WHERE seq=@s",
                                ("@s", CObj(seq)))
                        End Sub)
                        ' For ABRIR rows the server reply is kept, so later sales that carry the
                        ' pending negative shift ID can be moved to the real one.
                        If tipo = "ABRIR" Then
                            GuardarMapa(seq, res.Item2)
                        End If
                    ElseIf res.Item1 = 0 Then
                        ' Ya no hay red: a modo sin servidor de una vez.
                        ModoOffline.EntrarPorFalla()
                        salirPorFalla = True
                        Exit For
                    ElseIf reintentado AndAlso (res.Item1 = 401 OrElse res.Item1 = 403) Then
                        ' Ya con sesion nueva y sigue sin permiso: se rechaza.
                        rechazar(Mensaje(res.Item2, res.Item1))
                    ElseIf res.Item1 = 401 OrElse res.Item1 = 403 OrElse res.Item1 = 409 _
                        OrElse res.Item1 = 429 OrElse res.Item1 >= 500 Then
                        ' Algo esta mal, no agues aqui: dejalo esperar a que se arregle.
                        salirPorFalla = True
                        Exit For
                    Else
                        ' El servidor dijo que no: lo que hay que ver, queda rojo.
                        rechazar(Mensaje(res.Item2, res.Item1))
                    End If
                    Try : RaiseEvent ColaCambio() : Catch : End Try
                Next
                If salirPorFalla Then Exit Do
            Loop
            ' Reportar runs both after a normal finish and after a failure exit. The fresh
            ' snapshot is only requested when the pass did not stop on a failure.
            Reportar()
            ' Al terminar, pedir una foto fresca en segundo plano.
            If Not salirPorFalla Then Task.Run(Sub() RefrescarInstantaneas())
        Catch
        Finally
            Threading.Volatile.Write(_entregando, 0)
        End Try
    End Sub
End Class
End Namespace
