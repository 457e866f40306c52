' Builds provisional tickets from, and delivers, the local SQLite queue table "cola", where
' offline operations wait as JSON bodies moving between the states PENDIENTE, RECHAZADA and
' ENTREGADA. Entregar sweeps pending rows to the server in seq order and classifies each HTTP
' status as delivered, rejected, or a reason to stop the sweep. Reencolar puts a rejected row back
' to PENDIENTE, re-signing openings with the current key, so the next sweep sends it again. The
' _entregando flag keeps sweeps from overlapping. The ColaCambio event signals queue changes, and
' Reportar sends the server a summary of queued sales.
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Threading
Imports Microsoft.Data.Sqlite
Imports TELTAREL.Core

Namespace Offline
Partial Public NotInheritable Class ContingenciaCliente

    ''' <summary>
    ''' Returns Nothing when no row has this seq. Otherwise it prefers the server template and falls
    ''' back to a fixed generic layout when TextoConPlantilla yields an empty string.
    ''' </summary>
    Private Shared Function TextoTicket(seq As Long) As String
        Dim cuerpo As String = OfflineStore.Escalar(Of String)("SELECT cuerpo FROM cola WHERE seq=@s", ("@s", seq))
        If cuerpo Is Nothing Then Return Nothing
        Dim raiz As JsonNode = JsonNode.Parse(cuerpo)
        ' The "Contingencia" node supplies the Serie, Folio and FechaOriginal printed on the
        ' generic ticket.
        Dim caja = Campo(raiz, "Contingencia")
        Dim lineas = JsonSerializer.Deserialize(Of List(Of LineaVentaDTO))(
            Campo(raiz, "Lineas").ToJsonString(), _json)
        Dim pagos = JsonSerializer.Deserialize(Of List(Of PagoDTO))(
            Campo(raiz, "Pagos").ToJsonString(), _json)
        Dim tipoDoc As String = If(Campo(raiz, "TipoDocumentoCodigo")?.ToString(), "")
        ' Line totals are recalculated from the local catalog for the body's branch and document
        ' type, so the printed total is the sum of this detail and is not read from the body.
        Dim detalle = CatalogoLocal.CalcularDetalleLote(
            lineas, Convert.ToInt32(Dec(Campo(raiz, "SucursalId"))), tipoDoc)
        Dim totalVenta As Decimal = detalle.Sum(Function(d) d.TotalLinea)
        'La plantilla del servidor, si ya se bajo: asi el ticket impreso queda
        'identico al formato fiscal.
        Dim ficha As String = TextoConPlantilla(raiz, caja, detalle, pagos, totalVenta)
        If ficha <> "" Then Return ficha
        'Sin plantilla aun, generico.
        Dim ancho As Integer = Math.Max(24, Math.Min(64, (CatalogoLocal.Paquete?.Impresora?.Ancho).GetValueOrDefault(42)))
        Dim t As New StringBuilder()
        Dim linea = Sub(s As String) t.AppendLine(s)
        Dim fila = Sub(izq As String, der As String)
                       ' Right-aligns the amount with at least one space. With a width of 42, a
                       ' 10-character label and an 8-character amount get 24 spaces. Texts that
                       ' don't fit overflow the width instead of being cut.
                       Dim hueco = Math.Max(1, ancho - izq.Length - der.Length)
                       t.AppendLine(izq & New String(" "c, hueco) & der)
                   End Sub
        Dim monto = Function(d As Decimal) "$" & d.ToString("#,##0.00", _inv)
        Dim guiones As String = New String("-"c, ancho)
        linea("VENTA SIN SERVIDOR")
        linea("(comprobante provisional)")
        t.AppendLine(guiones)
        t.AppendLine("Folio: " & Campo(caja, "Serie").ToString() & "-" & Campo(caja, "Folio").ToString())
        t.AppendLine("Fecha: " & Campo(caja, "FechaOriginal").ToString().Replace("T", " "))
        If Sesion.NombreUsuarioActual <> "" Then t.AppendLine("Cajero: " & Sesion.NombreUsuarioActual)
        t.AppendLine(guiones)
        For Each det In detalle
            Dim nombre As String = If(det.DescripcionArticulo, "")
            ' Only the article name is cut to the width, and it goes on its own line above the
            ' quantity row.
            t.AppendLine(If(nombre.Length > ancho, nombre.Substring(0, ancho), nombre))
            fila("  " & Num(det.Linea.Cantidad) & " x " & monto(det.Linea.PrecioUnitario), monto(det.TotalLinea))
        Next
        t.AppendLine(guiones)
        fila("TOTAL", monto(totalVenta))
        Dim recibido As Decimal = 0D
        Dim fiado As Decimal = 0D
        ' Payments whose FormaPagoId is in this list count as credit. When Credito() or its list
        ' is Nothing, no payment counts as credit.
        Dim formasCredito = Credito()?.FormasCredito
        If formasCredito Is Nothing Then formasCredito = New List(Of Integer)()
        For Each pago In pagos
            If formasCredito.Contains(pago.FormaPagoId) Then
                fila("A CREDITO", monto(pago.Importe))
                fiado += pago.Importe
            Else
                fila("Pago", monto(pago.Importe))
                ' The tendered amount is used when it is positive, and the import otherwise. An
                ' import of 80 with 100 received adds 100.
                recibido += If(pago.Recibido > 0D, pago.Recibido, pago.Importe)
            End If
        Next
        ' Change is shown only when the part not on credit is overpaid by more than half a cent.
        ' With a total of 100.00 and nothing on credit, 100.004 received shows nothing.
        If recibido > totalVenta - fiado + 0.005D Then
            fila("Recibido", monto(recibido))
            ' Total 150, with 50 on credit and 120 received, prints a change of 120 − (150 − 50) =
            ' 20.
            fila("CAMBIO", monto(recibido - (totalVenta - fiado)))
        End If
        t.AppendLine()
        linea("El ticket fiscal se entrega al")
        linea("regresar la conexion.")
        Return t.ToString()
    End Function

    ''' <summary>
    ''' A closed store and a failed query both return 0, so 0 does not prove the queue is empty.
    ''' </summary>
    Public Shared Function Pendientes() As Integer
        Try
            If Not OfflineStore.Abierto Then Return 0
            Return OfflineStore.Escalar(Of Integer)("SELECT COUNT(*) FROM cola WHERE estado='PENDIENTE'")
        Catch
            Return 0
        End Try
    End Function
    Public Shared Function Rechazadas() As Integer
        Try
            If Not OfflineStore.Abierto Then Return 0
            Return OfflineStore.Escalar(Of Integer)("SELECT COUNT(*) FROM cola WHERE estado='RECHAZADA'")
        Catch
            Return 0
        End Try
    End Function

    'Las rechazadas recientes (ultimos 2 dias).
    Public Shared Function RechazadasRecientes() As Integer
        Try
            If Not OfflineStore.Abierto Then Return 0
            ' The comparison with creado is textual. It follows chronological order only while
            ' creado is stored in this same fixed-width UTC format.
            Dim desde As String =
                DateTime.UtcNow.AddDays(-2).ToString("yyyy-MM-ddTHH:mm:ss.fffZ", _inv)
            Return OfflineStore.Escalar(Of Integer)(
                "SELECT COUNT(*) FROM cola WHERE estado='RECHAZADA' AND creado>@d", ("@d", desde))
        Catch
            Return 0
        End Try
    End Function

    Public Shared Function ListarRechazadas() As List(Of RechazadaLocal)
        Dim lista As New List(Of RechazadaLocal)()
        Try
            If Not OfflineStore.Abierto Then Return lista
            ' Newest rejections come first. The fifth column is the note, with NULL turned into an
            ' empty string.
            For Each f In OfflineStore.Filas(
                "SELECT seq, tipo, cuerpo, creado, COALESCE(nota,'') FROM cola WHERE estado='RECHAZADA' ORDER BY seq DESC")
                Dim r As New RechazadaLocal() With {
                    .Seq = Convert.ToInt64(f(0)), .Tipo = Convert.ToString(f(1)),
                    .Creado = Convert.ToString(f(3)), .Motivo = Convert.ToString(f(4))
                }
                'El cuerpo de la cola trae el folio/serie y los totales propios:
                'nada de esperar al servidor para decirle de que venta se trata.
                Try
                    Dim caja = Campo(JsonNode.Parse(Convert.ToString(f(2))), "Contingencia")
                    If caja IsNot Nothing Then
                        r.Folio = Convert.ToString(Campo(caja, "Folio"))
                        ' Canon is a pipe-separated string whose eighth field (index 7) is read as
                        ' the sale total, as Reportar also does. With fewer than eight fields,
                        ' Total stays unset.
                        Dim canon = Campo(caja, "Canon")?.ToString().Split("|"c)
                        If canon IsNot Nothing AndAlso canon.Length > 7 Then r.Total = Dec(JsonValue.Create(canon(7)))
                    End If
                Catch
                End Try
                ' A body that fails to parse still adds the row, only without Folio and Total.
                lista.Add(r)
            Next
        Catch
        End Try
        ' A failure partway through returns the rows gathered so far.
        Return lista
    End Function

    'Reintenta una rechazada ya revisada: se vuelve a meter a la cola. Si era
    'un ABRIR se rehace con llave vigente (firma y IntentoId nuevos), por si lo
    'firmo cuando esa llave ya habia expirado.
    Public Shared Sub Reintentar(seq As Long)
        ' The reset is synchronous. The background Entregar returns at once if a sweep is already
        ' running or offline mode is active, and the row then waits for a later sweep.
        Reencolar(seq)
        Try
            RaiseEvent ColaCambio()
        Catch
        End Try
        Task.Run(Sub() Entregar())
    End Sub

    Private Shared Sub Reencolar(seq As Long)
        Dim filas = OfflineStore.Filas(
            "SELECT tipo, cuerpo FROM cola WHERE seq=@s AND estado='RECHAZADA'", ("@s", seq))
        ' Only rows still in RECHAZADA are touched. An unknown seq or a row already pending is
        ' silently ignored.
        If filas.Count = 0 Then Return
        Dim esApertura As Boolean = (Convert.ToString(filas(0)(0)) = "ABRIR")
        Dim cuerpo As String = Convert.ToString(filas(0)(1))
        Dim intentoId As String = Nothing
        ' Only openings are re-signed, and only while a key is loaded. Sales go back unchanged.
        If esApertura AndAlso _llave IsNot Nothing Then
            Try
                Dim raiz = TryCast(JsonNode.Parse(cuerpo), JsonObject)
                Dim caja = TryCast(Campo(raiz, "Contingencia"), JsonObject)
                ' Field 1 of the canon is replaced with a new GUID, which also becomes IntentoId.
                ' The canon is then signed again, so the server sees a new intent. Any failure
                ' here keeps the original body and intent, but the row is still requeued.
                Dim partes = Campo(caja, "Canon").ToString().Split("|"c)
                intentoId = Guid.NewGuid().ToString()
                partes(1) = intentoId
                Dim canon As String = String.Join("|", partes)
                caja("IntentoId") = intentoId
                caja("Canon") = canon
                caja("Firma") = ContingenciaVentaPos.FirmarCanon(_llave, canon)
                cuerpo = raiz.ToJsonString()
            Catch
                intentoId = Nothing
            End Try
        End If
        ' Both updates share one transaction, so a new body is never stored without the state
        ' reset. The reset zeroes intentos and clears siguiente and the rejection note.
        OfflineStore.Transaccion(
            Sub(cx)
                If intentoId IsNot Nothing Then
                    OfflineStore.Ejecutar(cx, "UPDATE cola SET intento=@i, cuerpo=@c WHERE seq=@s",
                        ("@s", seq), ("@i", intentoId), ("@c", cuerpo))
                End If
                OfflineStore.Ejecutar(cx,
                    "UPDATE cola SET estado='PENDIENTE', intentos=0, siguiente=NULL, nota=NULL WHERE seq=@s",
                    ("@s", seq))
            End Sub)
    End Sub

    'Una apertura rechazada porque ya habia una caja abierta se vuelve a meter
    'a la cola sola, una sola vez por apertura.
    Private Shared Sub ReintentarAperturasQueChocaron()
        Try
            ' Re-signing needs the key, so without one no opening is retried automatically.
            If Not OfflineStore.Abierto OrElse _llave Is Nothing Then Return
            'Como mucho 18 horas hacia atras.
            Dim desde As String =
                DateTime.UtcNow.AddHours(-18).ToString("yyyy-MM-ddTHH:mm:ss.fffZ", _inv)
            ' Only rows that match the server's "caja abierta" note prefix and were created in the
            ' last 18 hours qualify, oldest first.
            For Each f In OfflineStore.Filas(
                "SELECT seq FROM cola WHERE tipo='ABRIR' AND estado='RECHAZADA' " &
                "AND nota LIKE 'Ya existe una caja abierta%' AND creado>@d ORDER BY seq", ("@d", desde))
                Dim seq As Long = Convert.ToInt64(f(0))
                Dim marca As String = "autoReintento:" & seq.ToString(_inv)
                ' The marker is stored before requeueing, so each seq is retried automatically at
                ' most once, even if Reencolar then fails or the opening is rejected again.
                If OfflineStore.LeerValor(marca) = "1" Then Continue For
                OfflineStore.GuardarValor(marca, "1")
                Nota("apertura " & seq & " que choco con un turno abierto: se reintenta sola")
                Reencolar(seq)
            Next
        Catch ex As Exception
            ' Errors are only logged, so Entregar continues with its sweep.
            Nota("reintento automatico de aperturas: " & ex.Message)
        End Try
    End Sub

    Public Shared Sub MarcarRevisada(seq As Long, quien As String)
        OfflineStore.Transaccion(
            Sub(cx)
                ' When quien is blank, 'revisada por '||NULL is NULL and COALESCE keeps the old
                ' note. The row stays RECHAZADA either way.
                OfflineStore.Ejecutar(cx,
                    "UPDATE cola SET nota=COALESCE('revisada por '||@q, nota) WHERE seq=@s AND estado='RECHAZADA'",
                    ("@s", seq), ("@q", If(String.IsNullOrWhiteSpace(quien), DBNull.Value, CType(quien, Object))))
            End Sub)
        Try
            RaiseEvent ColaCambio()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Uses the server's "mensaje" field when present. A 422 with an unreadable body gives "El
    ''' servidor la rechazo (422).".
    ''' </summary>
    Private Shared Function Mensaje(cuerpo As String, estado As Integer) As String
        Try
            Dim raiz As JsonNode = JsonNode.Parse(cuerpo)
            Dim m As String = Campo(raiz, "mensaje")?.ToString()
            If Not String.IsNullOrWhiteSpace(m) Then Return m
        Catch
        End Try
        Return "El servidor la rechazo (" & estado & ")."
    End Function

    'Entrega al servidor todo lo pendiente de la cola, en orden. Un 401 o 403
    'renueva la autorizacion y se reintenta una vez. El barrido se detiene sin
    'conexion o ante un fallo pasajero (409, 429, 5xx, o sin poder renovar);
    'los demas rechazos pasan a rechazadas con su nota.
    Public Shared Sub Entregar()
        ' Interlocked.Exchange lets only one caller set the flag from 0 to 1, and the Finally
        ' block resets it. A second caller returns without waiting.
        If Not OfflineStore.Abierto OrElse ModoOffline.Activo OrElse
           Interlocked.Exchange(_entregando, 1) = 1 Then Return
        Try
            ReintentarAperturasQueChocaron()
            Dim detener As Boolean = False
            ' Pending rows are reread after each pass, so rows requeued during the pass are also
            ' sent. The loop ends when no rows remain or a stop condition is hit.
            Do
                Dim filas = OfflineStore.Filas(
                    "SELECT seq, tipo, ruta, intento, cuerpo FROM cola WHERE estado='PENDIENTE' ORDER BY seq")
                If filas.Count = 0 Then Exit Do
                For Each f In filas
                    ' Offline mode is checked before each row because another thread can switch it
                    ' on mid-sweep.
                    If ModoOffline.Activo Then
                        detener = True
                        Exit For
                    End If
                    Dim seq As Long = Convert.ToInt64(f(0))
                    Dim tipo As String = Convert.ToString(f(1))
                    Dim ruta As String = Convert.ToString(f(2))
                    Dim intentoId As String = Convert.ToString(f(3))
                    Dim cuerpo As String = Convert.ToString(f(4))
                    Dim rechazar = Sub(n As String)
                                       OfflineStore.Transaccion(
                                           Sub(cx)
                                               OfflineStore.Ejecutar(cx, "UPDATE cola SET estado='RECHAZADA', nota=@n WHERE seq=@s",
                                                             ("@s", seq), ("@n", n))
                                           End Sub)
                                   End Sub
                    'Si el turno donde se hizo no se abrio con su folio original, no
                    'hay manera de entregarla tal cual: se rechaza sin mandarla.
                    If Not PrepararCuerpo(tipo, cuerpo) Then
                        rechazar(NotaTurnoSinAbrir)
                        Try
                            RaiseEvent ColaCambio()
                        Catch
                        End Try
                        Continue For
                    End If
                    ' The tuple holds the status and response body. The same intentoId goes with
                    ' the retry, so the server can recognise a repeat.
                    Dim r = ClienteApi.OffCrudoPost(ruta, cuerpo, intentoId)
                    Dim reautorizo As Boolean = False
                    ' Relogin is attempted once per row. If it fails, the 401 or 403 falls through
                    ' to the stop branch and is not treated as a rejection.
                    If r.Item1 = 401 OrElse r.Item1 = 403 Then
                        If ClienteApi.OffRelogin() Then
                            reautorizo = True
                            r = ClienteApi.OffCrudoPost(ruta, cuerpo, intentoId)
                        End If
                    End If
                    If r.Item1 >= 200 AndAlso r.Item1 < 300 Then
                        OfflineStore.Transaccion(
                            Sub(cx)
                                OfflineStore.Ejecutar(cx, "UPDATE cola SET estado='ENTREGADA', resultado=@r WHERE seq=@s",
                                                  ("@s", seq), ("@r", r.Item2))
                            End Sub)
                        ' For a delivered opening, GuardarMapa is given the seq and the server's
                        ' response.
                        If tipo = "ABRIR" Then GuardarMapa(seq, r.Item2)
                    ElseIf r.Item1 = 0 Then
                        ' Status 0 is treated as no connection. Offline mode is entered and the
                        ' rest of the queue waits.
                        ModoOffline.EntrarPorFalla()
                        detener = True
                        Exit For
                    ElseIf reautorizo AndAlso (r.Item1 = 401 OrElse r.Item1 = 403) Then
                        ' A 401 or 403 that persists after a successful relogin rejects this row
                        ' and does not stop the sweep.
                        rechazar(Mensaje(r.Item2, r.Item1))
                    ElseIf r.Item1 = 401 OrElse r.Item1 = 403 OrElse
                           r.Item1 = 409 OrElse r.Item1 = 429 OrElse r.Item1 >= 500 Then
                        'Sin poder renovar la autorizacion, caja ocupada, demasiadas
                        'peticiones o el servidor se cayo: lo que va atras de esta
                        'pinta igual, no lo revolvemos.
                        detener = True
                        ' Stopping here keeps later rows behind this one, so delivery order is
                        ' preserved.
                        Exit For
                    Else
                        ' Any other status, such as 400 or 422, rejects the row with the server's
                        ' message. For a rejected opening, the pass then ends right after the
                        ' automatic retry, so the outer loop rereads the queue with that opening
                        ' back in seq order.
                        rechazar(Mensaje(r.Item2, r.Item1))
                        ' Una apertura que choco se reintenta en este mismo barrido, antes que lo que cuelga de ella.
                        If tipo = "ABRIR" Then ReintentarAperturasQueChocaron() : Exit For
                    End If
                    ' Listener errors are swallowed so they cannot interrupt the sweep.
                    Try
                        RaiseEvent ColaCambio()
                    Catch
                    End Try
                Next
            Loop While Not detener
            'Le avisa al servidor que trae en cola.
            Reportar()
            ' This runs whether or not the sweep stopped. Reportar swallows its own errors.
            MandarDiagnostico()
            'Si el barrido no se detuvo, se refrescan los datos locales en segundo plano.
            If Not detener Then Task.Run(Sub() RefrescarInstantaneas())
        Catch
        Finally
            ' The flag is freed even after an exception. The empty Catch above hides every sweep
            ' error from callers.
            Volatile.Write(_entregando, 0)
        End Try
    End Sub

    'Le avisa al servidor que trae esta caja en su cola: folio, total y si fue
    'rechazada cada venta, mas el ultimo folio usado.
    Private Shared Sub Reportar()
        Try
            ' Nothing is reported without a positive caja id and a loaded key.
            If _cajaId <= 0 OrElse _llave Is Nothing Then Return
            Dim enCola As New JsonArray()
            For Each f In OfflineStore.Filas(
                "SELECT cuerpo, estado FROM cola WHERE tipo='VENTA' AND estado IN ('PENDIENTE','RECHAZADA') ORDER BY seq")
                Dim raiz = Campo(JsonNode.Parse(Convert.ToString(f(0))), "Contingencia")
                Dim partes = Campo(raiz, "Canon").ToString().Split("|"c)
                enCola.Add(New JsonObject From {
                    {"folio", Convert.ToInt64(Dec(Campo(raiz, "Folio")))},
                    {"total", Dec(JsonValue.Create(partes(7)))},
                    {"rechazada", Convert.ToString(f(1)) = "RECHAZADA"}
                })
            Next
            ' The last folio comes from the "folio" value, or 0 when it is missing. A non-numeric
            ' value makes CLng throw, and then nothing is sent.
            Dim ultimo As Long = CLng(If(OfflineStore.LeerValor("folio"), "0"))
            Dim cuerpo As String = New JsonObject From {
                {"cajaId", _cajaId},
                {"terminal", _terminal},
                {"ultimoFolio", ultimo},
                {"enCola", enCola}
            }.ToJsonString()
            ' Each report uses a new GUID as its intent, and the response is ignored.
            ClienteApi.OffCrudoPost("/api/pos/contingencia/estado", cuerpo, Guid.NewGuid().ToString())
        Catch
        End Try
    End Sub

End Class
End Namespace
