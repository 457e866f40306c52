Imports System.Collections.Specialized
Imports System.Globalization
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions

Imports TELTAREL.Core

Namespace Offline
Partial Public NotInheritable Class ContingenciaCliente

    ' Se dispara cuando la caja cambia la cola sin conexion: la
    ' ventana que este abierta lo escucha y la repinta. Es un evento de
    ' interfaz puro: la cola local ya quedo actualizada antes de avisar.

#Region " Ventas contado "

    ' Intercepta el POST /api/ventas/crear: igual que la nube, pero en lugar de
    ' facturar el borrador en el servidor, graba UNA fila en la cola local y
    ' responde el id de transaccion negativo con el que la caja sigue (imprimir,
    ' pagare, cierre). El intento viaja junto con la venta a la cola local.
    Private Shared Function Encolar(json As String, intento As String) As HttpResponseMessage
        ' Nothing means this sale is not handled here and no queue row is written.
        If _llave Is Nothing OrElse Not ModoOffline.Habilitada Then Return Nothing

        Dim raiz As JsonNode = JsonNode.Parse(json)
        Dim tipo As String = If(Campo(raiz, "TipoDocumentoCodigo")?.ToString(), "")

        ' Only these two document types can be sold without the server. Every other type is
        ' refused.
        If tipo <> "VS0201" AndAlso tipo <> "VS0202" Then Return Error400(NecesitaServidor())
        If Campo(raiz, "DejarPendientePago")?.ToString() = "true" Then Return Error400("Un pedido pendiente de pago necesita el servidor.")

        Dim cajaSesion As Long = CLng(Dec(Campo(raiz, "CajaSesionId")))
        If cajaSesion = 0 Then Return Error400("No hay un turno abierto en esta caja.")

        ' Si el borrador fue hecho con el turno de contingencia (id negativo),
        ' se cobra con el id RAIZ: el turno de verdad que ya abrio la caja o
        ' que el servidor tiene en la cola (lo manda el ack de la apertura).
        If cajaSesion < 0 Then
            Dim real As Long = IdReal(cajaSesion)
            If real > 0 Then
                cajaSesion = real
                ' Iterate over a ToList snapshot, because assigning into the JsonObject while
                ' enumerating it directly would invalidate the enumerator. Keys are matched
                ' case-insensitively, so every spelling of CajaSesionId gets the real id before
                ' the sale is queued.
                For Each item In DirectCast(raiz, JsonObject).ToList()
                    If String.Equals(item.Key, "CajaSesionId", StringComparison.OrdinalIgnoreCase) Then
                        DirectCast(raiz, JsonObject)(item.Key) = real
                    End If
                Next
            Else
                ' Turno de contingencia sin raiz: todavia se puede vender
                ' (queda caminando hacia el servidor), pero si se cerro sin
                ' conexion hay que reabrir.
                Dim turno = LeerTurno()
                ' A contingency shift with no real id can only sell if it is the shift stored
                ' locally and that shift is still open.
                If turno Is Nothing OrElse TLong(turno, "id") <> cajaSesion OrElse Not TAbierta(turno) Then
                    Return Error400("Ese turno ya no esta abierto.")
                End If
            End If
        End If

        ' Se valida y desglosa igual que la nube: el lote se calcula como si
        ' fuera factura, no pasa por promociones ni kits y no se acepta fiarle al
        ' publico en general.
        Dim lineas = JsonSerializer.Deserialize(Of List(Of LineaVentaDTO))(Campo(raiz, "Lineas").ToJsonString(), _json)
        Dim pagos = JsonSerializer.Deserialize(Of List(Of PagoDTO))(Campo(raiz, "Pagos").ToJsonString(), _json)
        If lineas Is Nothing OrElse lineas.Count = 0 Then Return Error400("La venta no tiene renglones.")

        For Each li In lineas
            If li.PromocionId IsNot Nothing OrElse li.KitArticuloId IsNot Nothing _
            Then Return Error400("Las promociones y los kits necesitan el servidor.")
        Next

        Dim sucursal As Integer = CInt(Dec(Campo(raiz, "SucursalId")))
        Dim lote = CatalogoLocal.CalcularDetalleLote(lineas, sucursal, tipo)
        ' Rounded to 4 decimals so the comparison with payments and the canon see the same value.
        Dim total As Decimal = Math.Round(lote.Sum(Function(d) d.TotalLinea), 4)

        ' Payments may fall short of the total by less than half a cent. With a total of 100.004,
        ' payments of 100.00 pass, while 99.99 is rejected as an outstanding balance.
        If pagos Is Nothing OrElse pagos.Count = 0 OrElse pagos.Sum(Function(p) p.Importe) < total - 0.005D _
        Then Return Error400("Una venta con saldo pendiente necesita el servidor.")
        If pagos.Any(Function(p) p.DocumentoValeId IsNot Nothing) _
        Then Return Error400("Pagar con vale de devolucion necesita el servidor; cobra con otra forma.")

        Dim porFiar As String = NoSePuedeFiar(raiz, pagos)
        Dim creditoAutorizoId As Integer = CInt(Dec(Campo(raiz, "CreditoAutorizoId")))
        ' The client check comes before the authorization check, so the authorizable error is only
        ' offered when a client is already attached.
        If porFiar IsNot Nothing AndAlso CInt(Dec(Campo(raiz, "ClienteId"))) = 0 Then Return Error400(porFiar)
        If porFiar IsNot Nothing AndAlso creditoAutorizoId = 0 Then Return Error400Autorizable(porFiar)

        Dim idLocal As Long = 0
        OfflineStore.Transaccion(Sub(cx) ColaNueva(cx, intento, raiz, cajaSesion, lineas, pagos, total, porFiar, creditoAutorizoId, idLocal))

        ' Aviso sin riesgo: si alguien se suscribio y revienta, no mancha esta
        ' venta que ya quedo en la cola.
        Try : RaiseEvent ColaCambio() : Catch : End Try

        ' The id returned is the local queue id negated. Local id 37 is answered as documentoId
        ' -37.
        Return Resp(200, "{""documentoId"":" & (-idLocal).ToString(_inv) & "}")
    End Function

    ' Armado del canon:
    '   canon    = "v1|<intento>|<terminal>|<serie>|<folio>|<fecha>|<turno>|<total>|<lineas>|<pagos>"
    '   <lineas> = "<articulo>,<unidad>,<cantidad>,<precio>,<descuento>" unidos por ";"
    '   <pagos>  = "<forma>,<importe>" unidos por ";"
    Private Shared Function ArmarCanon(intento As String, terminal As String, serie As String, folio As Long,
                                       fecha As String, turno As Long, total As Decimal,
                                       lineas As List(Of LineaVentaDTO), pagos As List(Of PagoDTO)) As String
        ' The canon must be byte-stable for the same sale: invariant culture, a fixed field order,
        ' and an empty slot for a missing unit so the field count never shifts. Any layout change
        ' gives a different string, so it must not keep the "v1" prefix.
        Dim renglones As String = String.Join(";", lineas.Select(Function(l) String.Join(",", {
            l.ArticuloId.ToString(_inv),
            If(l.UnidadId.HasValue, l.UnidadId.Value.ToString(_inv), ""),
            Num(l.Cantidad), Num(l.PrecioUnitario), Num(l.DescuentoPct)})))
        Dim cobros As String = String.Join(";", pagos.Select(Function(p) p.FormaPagoId.ToString(_inv) & "," & Num(p.Importe)))
        Return String.Join("|", {"v1", intento, terminal, serie, folio.ToString(_inv), fecha, turno.ToString(_inv), Num(total), renglones, cobros})
    End Function

    ' Atiende las consultas de ticket de una venta local (id negativo):
    ' el texto, los textos por copia o si la venta fue a credito.
    Private Shared Function TicketLocal(camino As String, q As NameValueCollection) As String
        Dim m As Match = Regex.Match(camino, "^/api/tickets/venta/(-\d+)(/textos|/es-a-credito)?$")
        If Not m.Success Then Return Nothing

        ' The regex only admits negative ids, so negating gives back the positive local id: "-37"
        ' becomes 37.
        Dim id As Long = -Long.Parse(m.Groups(1).Value, _inv)
        If m.Groups(2).Value = "/es-a-credito" Then
            Return "{""valor"":" & If(VentaEsACredito(id), "true", "false") & "}"
        End If

        Dim texto As String = TextoTicket(id)
        If texto Is Nothing Then Return Nothing

        If m.Groups(2).Value = "/textos" Then
            Dim copias As Integer = 1
            ' A missing or non-numeric value makes TryParse leave 0, which the next line lifts to
            ' 1 copy.
            Integer.TryParse(q("copias"), copias)
            If copias < 1 Then copias = 1
            Dim textos As New JsonArray()
            For i As Integer = 1 To copias
                textos.Add(texto)
            Next
            Dim respuesta As New JsonObject From {{"textos", textos}, {"enlaceAutofactura", ""}}
            Return respuesta.ToJsonString()
        End If

        Dim unico As New JsonObject From {{"texto", texto}}
        Return unico.ToJsonString()
    End Function

    ' Nombre local del cliente de credito; vacio si no aplica.
    Private Shared Function NombreDeCliente(clienteId As Integer) As String
        ' Ids of zero or below, and any lookup failure, yield "", so the ticket falls back to
        ' "Publico en general" instead of failing.
        If clienteId <= 0 Then Return ""
        Try
            Return If(ClienteDeCredito(clienteId)?.Nombre, "").Trim()
        Catch
            Return ""
        End Try
    End Function

    ' Arma el ticket con la plantilla de PlantillaTicketPos cuando se cobra
    ' sin servidor.
    Private Shared Function TextoConPlantilla(venta As JsonNode, cont As JsonNode,
                                              detalle As List(Of DetalleVentaCalculado),
                                              pagos As List(Of PagoDTO), total As Decimal) As String
        Try
            Dim ticket = CatalogoLocal.Paquete?.Ticket
            If ticket Is Nothing OrElse String.IsNullOrWhiteSpace(ticket.Cuerpo) Then Return ""

            ' A negative setting is treated as 0. "N" adds group separators, so with 2 decimals
            ' 1234.5 prints as "1,234.50".
            Dim decimales As Integer = Math.Max(0, ticket.Decimales)
            Dim f As Func(Of Decimal, String) = Function(n) n.ToString("N" & decimales, _inv)

            Dim fechaOriginal As String = Campo(cont, "FechaOriginal").ToString()
            Dim fechaHora As DateTime
            ' If the date does not parse, it is printed as received and the time is left blank.
            Dim hayFecha As Boolean = DateTime.TryParse(fechaOriginal, _inv, DateTimeStyles.None, fechaHora)
            Dim clienteId As Integer = CInt(Dec(Campo(venta, "ClienteId")))
            Dim formasCredito As List(Of Integer) = If(Credito()?.FormasCredito, New List(Of Integer))
            Dim formasConcidas As Dictionary(Of Integer, (Codigo As String, Nombre As String)) = FormasConocidas()

            ' Total de pagos, display de caja (contado y cambio) y saldo a
            ' credito; el nombre de la forma lo sacamos del catalogo del
            ' servidor y, si no, de las conocidas por defecto de la base.
            Dim contadoPagado As Decimal = 0
            Dim recibido As Decimal = 0
            Dim deuda As Decimal = 0
            Dim listaPagos As New List(Of Dictionary(Of String, String))
            Dim nombresFormas As Dictionary(Of Integer, String) = If(Credito()?.NombresFormas, New Dictionary(Of Integer, String))
            For Each p In pagos
                Dim fiado As Boolean = formasCredito.Contains(p.FormaPagoId)
                If fiado Then deuda += p.Importe
                Dim info As (Codigo As String, Nombre As String) = Nothing
                Dim nombreForma As String = Nothing
                ' The name comes from server names first, then the known defaults, then a generic
                ' "Credito" or "Pago".
                If Not nombresFormas.TryGetValue(p.FormaPagoId, nombreForma) OrElse String.IsNullOrWhiteSpace(nombreForma) Then
                    nombreForma = If(formasConcidas.TryGetValue(p.FormaPagoId, info) AndAlso Not String.IsNullOrWhiteSpace(info.Nombre), info.Nombre, If(fiado, "Credito", "Pago"))
                End If
                contadoPagado += p.Importe
                ' A payment with no amount received counts as exact. For cash of 80 with 100
                ' received plus a card of 20 with 0 received, recibido is 120, cobrado is 100 and
                ' cambio is 20.
                recibido += Math.Max(p.Recibido, p.Importe)
                listaPagos.Add(New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                    {"formapago", nombreForma},
                    {"referencia", If(p.Referencia, "")},
                    {"importe", f(p.Importe)}
                })
            Next
            Dim hayPagos As Boolean = listaPagos.Count > 0

            ' Copies the template fields case-insensitively, so the writes below never alter the
            ' loaded package.
            Dim campos As New Dictionary(Of String, String)(If(ticket.Campos, New Dictionary(Of String, String)), StringComparer.OrdinalIgnoreCase)
            campos("logo") = If(modEncabezadoImpreso.LogoEmpresa() IsNot Nothing, "[[LOGO]]", "")
            ' The folio is padded to 8 digits: serie "A" with folio 42 prints "A-00000042".
            campos("folio") = $"{Campo(cont, "Serie").ToString()}-{CLng(Dec(Campo(cont, "Folio"))).ToString("00000000", _inv)}"
            Dim valor As String = Nothing
            ' Fills caja only when the template does not already define it.
            If Not campos.TryGetValue("caja", valor) OrElse String.IsNullOrWhiteSpace(valor) Then campos("caja") = CatalogoLocal.Paquete.CajaId.ToString(_inv)
            campos("usuario") = Sesion.NombreUsuarioActual
            Dim nombreTipo As String = Nothing
            If ticket.Tipos IsNot Nothing Then ticket.Tipos.TryGetValue(If(Campo(venta, "TipoDocumentoCodigo")?.ToString(), ""), nombreTipo)
            campos("tipo") = If(nombreTipo, "")
            campos("fecha") = If(hayFecha, fechaHora.ToString("dd/MM/yyyy", _inv), fechaOriginal)
            campos("hora") = If(hayFecha, fechaHora.ToString("HH:mm", _inv), "")
            Dim nombreCliente As String = NombreDeCliente(clienteId)
            campos("cliente_publico") = If(nombreCliente = "", "Publico en general", "")
            campos("cliente_registrado") = nombreCliente
            campos("cliente") = If(nombreCliente = "", "Publico en general", nombreCliente)
            campos("condicion") = If(deuda > 0, "CREDITO", "CONTADO")
            campos("total") = f(total)
            ' These are blanked first so template defaults never leak into a cash ticket. The
            ' credit block below refills only what applies.
            For Each deFiar In {"saldo", "saldo_total", "pagare_titulo", "pagare", "pagare_firma", "pagare_aceptacion", "pagare_fecha", "pagare_linea", "estatus", "leyenda", "factura", "surtidor", "proveedor", "ahorro"}
                campos(deFiar) = ""
            Next
            If deuda > 0 Then
                campos("saldo") = f(deuda)
                Dim cli = ClienteDeCredito(clienteId)
                ' The balance shown includes credit sold locally that has not yet reached the
                ' server.
                If cli IsNot Nothing Then campos("saldo_total") = f(cli.Saldo + FiadoSinEntregar(clienteId))
                ' The promissory note is only filled when the client has a name to print on it.
                If nombreCliente <> "" Then
                    Dim beneficiario As String = Nothing
                    campos.TryGetValue("pagare_beneficiario", beneficiario)
                    ' With no beneficiary configured, the company field is used instead.
                    If String.IsNullOrWhiteSpace(beneficiario) Then campos.TryGetValue("empresa", beneficiario)
                    TicketServerPos.LlenarTextoPagare(campos, If(beneficiario, ""), deuda, nombreCliente, If(hayFecha, fechaHora, DateTime.Now))
                End If
            End If

            ' If the package repeats an article id, the last entry wins.
            Dim artPorId As New Dictionary(Of Integer, ArticuloContingenciaDTO)
            For Each a In If(CatalogoLocal.Paquete.Articulos, New List(Of ArticuloContingenciaDTO))
                artPorId(a.Id) = a
            Next

            Dim kilos As Decimal = 0
            Dim listaPartidas As New List(Of Dictionary(Of String, String))
            For Each partida In detalle
                Dim unidad As String = ""
                Dim Art As ArticuloContingenciaDTO = Nothing
                If artPorId.TryGetValue(partida.Linea.ArticuloId, Art) Then
                    Dim enAlterna As Boolean = partida.Linea.UnidadId.HasValue AndAlso Art.UnidadAltId > 0 AndAlso partida.Linea.UnidadId.Value = Art.UnidadAltId
                    unidad = If(enAlterna, If(Art.UnidadAltCodigo, ""), If(Art.UnidadBaseCodigo, ""))

                    ' Only articles whose base unit starts with KG add to kilos. Alternate units
                    ' are converted by Factor, so 3 units at factor 2.5 add 7.5 kg.
                    If (If(Art.UnidadBaseCodigo, "")).StartsWith("KG", StringComparison.OrdinalIgnoreCase) Then
                        Dim factor As Decimal = If(enAlterna AndAlso Art.Factor > 0, Art.Factor, 1D)
                        kilos += partida.Linea.Cantidad * factor
                    End If
                End If

                listaPartidas.Add(New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                                  {"cantidad", f(partida.Linea.Cantidad)}, {"unidad", unidad}, {"descripcion", If(partida.DescripcionArticulo, "")},
                                  {"precio", f(partida.Linea.PrecioUnitario)}, {"importe", f(partida.TotalLinea)}, {"devuelto", ""}
                                  })
            Next

            Dim desc As Decimal = detalle.Sum(Function(d) d.DescuentoImporte)
            Dim impuestos As Decimal = detalle.Sum(Function(d) d.ImpuestoImporte + d.Impuesto2Importe + d.Impuesto3Importe + d.Impuesto4Importe + d.Impuesto5Importe)

            campos("subtotal") = f(detalle.Sum(Function(d) d.ImporteNeto))
            campos("descuento") = If(desc <> 0, f(desc), "")
            campos("impuestos") = f(impuestos)
            campos("cobrado") = If(hayPagos, f(contadoPagado), "")
            campos("recibido") = If(hayPagos, f(recibido), "")
            campos("cambio") = If(hayPagos, f(Math.Max(0D, recibido - contadoPagado)), "")

            ' Counts lines, not quantities.
            campos("piezas") = detalle.Count.ToString("N0", _inv)
            campos("kilos") = If(kilos > 0, f(kilos), "")
            campos("observaciones") = If(Campo(venta, "Observaciones")?.ToString(), "")

            Dim plantilla As New PlantillaTicketPos.PlantillaTicketDTO()
            plantilla.Cuerpo = ticket.Cuerpo
            plantilla.Ancho = ticket.Ancho
            plantilla.Negrita = ticket.Negrita
            plantilla.EscalaLetra = ticket.Escala
            plantilla.Fuente = ticket.Fuente
            plantilla.TamanoLetra = ticket.Tamano
            plantilla.Cursiva = ticket.Cursiva

            Dim listas As New Dictionary(Of String, List(Of Dictionary(Of String, String)))(StringComparer.OrdinalIgnoreCase) From {
                {"partidas", listaPartidas}, {"pagos", listaPagos}
            }

            Dim resultado As String = PlantillaTicketPos.Render(plantilla, campos, listas)
            If String.IsNullOrWhiteSpace(resultado) Then Return ""
            Dim nota As String = (If(Campo(venta, "NotaTicket")?.ToString(), "")).Trim()
            If nota <> "" Then
                ' The separator is at least 8 characters wide, even for narrow templates.
                resultado = resultado.TrimEnd() & Chr(10) & New String("-"c, Math.Max(8, ticket.Ancho)) & Chr(10) & "Observaciones:" & Chr(10) & nota & Chr(10)
            End If
            Return resultado.TrimEnd() & Chr(10) & "sc" & Chr(10)
        Catch ex As Exception
            Nota("ticket sin servidor con plantilla: " & ex.Message)
            Return ""
        End Try
    End Function

#End Region

End Class
End Namespace
