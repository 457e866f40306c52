' Registers the HTTP endpoints for tickets and for printing on the server, on an ASP.NET Core
' minimal-API WebApplication. Most handlers follow one path. First a PermisosApi check runs, and
' any non-Nothing result is returned as the response. Then a text is built by TicketServerPos,
' TicketsAbiertosPos or TicketTraspasosServerPos. That text is either returned in a DTO for the
' client PC to print, or handed to ImpresionTicketServerPos.Imprimir for the server's ticket
' printer. Page images and PDFs go to ImpresionHojasServerPos instead, and
' ImpresionTicketServerPos also lists, saves and clears printers and their queue. Most caught
' exceptions become a 400 carrying the exception message in ErrorResponseDTO.
Imports TELTAREL.Core.Modelos
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Routing
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
''' <summary>
''' Holds the route registrations and the two private helpers they share. Being a VB Module, its
''' members are shared and it declares no fields. Each request therefore works only from its bound
''' parameters and the services it calls.
''' </summary>
Public Module TicketEndpoints

    ''' <summary>
    ''' Maps every /api/tickets route onto app. Parameters named in the route template, such as
    ''' ticketId, are bound from the URL. Other simple parameters, such as cajaId, copias or
    ''' abrirCajon, are bound from the query string, and DTO parameters from the JSON body,
    ''' following minimal-API binding. Nullable query parameters arrive as Nothing when omitted, and
    ''' GetValueOrDefault turns an omitted Boolean into False. Every handler is a lambda returning
    ''' IResult, so each one picks Ok, BadRequest, NotFound, File or a plain-text status as it
    ''' needs.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        '==================== Copia de envio (cajero) ====================
        app.MapGet("/api/tickets/envio/{ticketId}", Function(ticketId As Long) As IResult
                                                        ' Building the cashier's shipping copy needs
                                                        ' posVenta. PermisosApi.Denegado returns Nothing to
                                                        ' let the call through; otherwise its result is
                                                        ' already the refusal and is returned unchanged. The
                                                        ' same pattern appears in most handlers below.
                                                        Dim denegado = PermisosApi.Denegado("posVenta")
                                                        If denegado IsNot Nothing Then Return denegado
                                                        ' Only the text building sits inside the Try. A
                                                        ' failure in ConstruirTextoEnvio, for an id it
                                                        ' cannot build, becomes a 400 with the exception
                                                        ' message instead of escaping the handler.
                                                        Try
                                                            Dim texto = TicketsAbiertosPos.ConstruirTextoEnvio(ticketId)
                                                            ' The text goes back inside TextoTicketResponseDTO
                                                            ' so the client PC can print it itself; nothing
                                                            ' reaches a printer on the server here.
                                                            Return Results.Ok(New TextoTicketResponseDTO With {.Texto = texto})
                                                        Catch ex As Exception
                                                            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                        End Try
                                                    End Function)

        ' Prints the same shipping copy as the GET above, this time on the server. cajaId is
        ' optional and goes to Imprimir as Nothing when the query string leaves it out.
        app.MapPost("/api/tickets/envio/{ticketId}/imprimir", Function(ticketId As Long, cajaId As Integer?) As IResult
                                                                  Dim denegado = PermisosApi.Denegado("posVenta")
                                                                  If denegado IsNot Nothing Then Return denegado
                                                                  Try
                                                                      ' Building and printing happen in one expression
                                                                      ' inside the Try, so an error from either step
                                                                      ' yields the same 400. The barcode and QR slots are
                                                                      ' Nothing and both trailing flags are False, which
                                                                      ' keeps the drawer flag off for this copy.
                                                                      ImpresionTicketServerPos.Imprimir(TicketsAbiertosPos.ConstruirTextoEnvio(ticketId), cajaId, Nothing, Nothing, False, False)
                                                                      ' Success here only means that both
                                                                      ' ConstruirTextoEnvio and Imprimir returned without
                                                                      ' throwing.
                                                                      Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Ticket de envio enviado a la impresora."})
                                                                  Catch ex As Exception
                                                                      Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                  End Try
                                                              End Function)

        '==================== Ticket de un documento de venta ====================
        app.MapGet("/api/tickets/venta/{documentoId}", Function(documentoId As Long, leyenda As String, marcarDevuelto As Boolean?) As IResult
                                                           ' marcarDevuelto becomes False when absent, and
                                                           ' leyenda is passed through as bound, Nothing when
                                                           ' absent. There is no Try here, so an exception from
                                                           ' ConstruirTextoTicket is not turned into a 400 by
                                                           ' this handler.
                                                           Dim texto = TicketServerPos.ConstruirTextoTicket(documentoId, leyenda, marcarDevuelto.GetValueOrDefault())
                                                           Return Results.Ok(New TextoTicketResponseDTO With {.Texto = texto})
                                                       End Function)

        '==================== Imprimir el ticket de una venta en la impresora del servidor ====================
        'El enlace de autofactura sale solo con el primer ticket.
        'El cajón solo se abre si se pidió y el documento realmente recibió efectivo, y solo con el primer ticket.
        app.MapPost("/api/tickets/venta/{documentoId}/imprimir", Function(documentoId As Long, cajaId As Integer?,
                                                                          copias As Integer?, abrirCajon As Boolean?) As IResult
                                                                     ' Printing a sale on the server needs posVenta, like
                                                                     ' the shipping copy.
                                                                     Dim denegado = PermisosApi.Denegado("posVenta")
                                                                     If denegado IsNot Nothing Then Return denegado
                                                                     Try
                                                                         ' The autofactura link is fetched once, before the
                                                                         ' loop. Only the first ticket receives it, in the
                                                                         ' argument position that the imprimir-texto handler
                                                                         ' fills with the caller's QR content.
                                                                         Dim enlace = TicketServerPos.EnlaceAutofacturaTicket(documentoId)
                                                                         ' Starts False, so an absent or False abrirCajon and
                                                                         ' a failed cash lookup all leave the drawer flag off
                                                                         ' for every ticket.
                                                                         Dim reciboEfectivo As Boolean = False
                                                                         If abrirCajon.GetValueOrDefault() Then
                                                                             ' Asked only when abrirCajon is True. Any exception
                                                                             ' from VentaRecibioEfectivo is swallowed and leaves
                                                                             ' reciboEfectivo False, so a failed lookup never
                                                                             ' stops the tickets from printing and never opens
                                                                             ' the drawer.
                                                                             Try
                                                                                 reciboEfectivo = TicketServerPos.VentaRecibioEfectivo(documentoId)
                                                                             Catch
                                                                             End Try
                                                                         End If
                                                                         ' Marks the first pass of the loop. Only that pass
                                                                         ' carries the link and may carry the drawer flag.
                                                                         Dim primero As Boolean = True
                                                                         ' ConstruirTicketsDeVenta returns one text per copy
                                                                         ' for this document and caja. copias is passed as
                                                                         ' bound, Nothing when absent, so that builder
                                                                         ' decides how many copies a missing value means.
                                                                         For Each t In TicketServerPos.ConstruirTicketsDeVenta(documentoId, cajaId, copias)
                                                                             ' The fifth argument, If(Not reciboEfectivo, False,
                                                                             ' primero), is False whenever no cash was received,
                                                                             ' and otherwise True on the first pass only.
                                                                             ' Example: abrirCajon=True, cash received, three
                                                                             ' copies. Ticket 1 gets the link and True, while
                                                                             ' tickets 2 and 3 get Nothing and False. Without
                                                                             ' cash, all three get False.
                                                                             ImpresionTicketServerPos.Imprimir(t, cajaId, Nothing, If(primero, enlace, Nothing), If(Not reciboEfectivo, False, primero), False)
                                                                             ' Cleared after the first Imprimir call. If any
                                                                             ' Imprimir throws, the loop stops, the remaining
                                                                             ' copies are not printed, and the outer Catch
                                                                             ' returns a 400 even though earlier copies may
                                                                             ' already have gone out.
                                                                             primero = False
                                                                         Next
                                                                         ' Reached only after every copy returned from
                                                                         ' Imprimir; an empty list from the builder also ends
                                                                         ' here, with nothing printed.
                                                                         Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Ticket enviado a la impresora."})
                                                                     Catch ex As Exception
                                                                         Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                     End Try
                                                                 End Function)

        '==================== Imprimir un texto arbitrario en la impresora del servidor ====================
        '(por ejemplo, el estado de cuenta de un corte): la PC cliente lo arma y lo manda para que salga
        'por la impresora de tickets conectada al servidor, junto con su código de barras o QR.
        'Es la impresora de respaldo de los tickets que imprimen las pantallas del cliente: lo imprime quien
        'trabaja en alguna (caja, ventas, facturas, cobranza, compras, inventarios, traspasos, gastos,
        'produccion, maquila, taller, embarques o prestamos).
        app.MapPost("/api/tickets/imprimir-texto", Function(req As ImprimirTextoServidorDTO) As IResult
                                                       ' The two checks are chained. The long permission
                                                       ' list on the next line is consulted only when the
                                                       ' cobranza receipt check refuses, so passing either
                                                       ' check admits the caller. When both refuse, the
                                                       ' response returned is the refusal from the second
                                                       ' check.
                                                       Dim denegado = DenegadoReciboCobranza()
                                                       If denegado IsNot Nothing Then denegado = PermisosApi.Denegado("posCaja", "posCortesCaja", "posCajaMovimiento", "posVentaCancelar", "posDocCotizacion", "posDocPedido", "posDocRemision", "fisFacturaDirecta", "fisFacturaReferenciada", "fisConsultaCfdi", "fisFacturarCapturados", "cxpConsultaCompras", "cxpConsultaPedidos", "cxpConsultaOrdenesEntrada", "cxpConsultaAplicaciones", "cxpConsultaTodosMovimientos", "cxpDevoluciones", "invConsultaMovimientos", "invMovimiento", "invMerma", "invMermaInversa", "invAjusteExistencia", "traMsConsulta", "traEaConsulta", "traMsSolicitud", "traMsSurtir", "traMsRecepcion", "traEaSurtir", "gtoAlta", "gtoConsulta", "proOrdenConsulta", "proProducirTactil", "maqRecepcion", "maqConsulta", "logOrdenTaller", "logEmbarqueConsulta", "nomPrestamos")
                                                       If denegado IsNot Nothing Then Return denegado
                                                       ' A missing body, or a text that is empty or only
                                                       ' whitespace, is rejected before any caja lookup or
                                                       ' printer work.
                                                       If req Is Nothing OrElse String.IsNullOrWhiteSpace(req.Texto) Then
                                                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "No hay nada que imprimir."})
                                                       End If
                                                       'Tope generoso para un ticket; evita que una llamada con el contenido enorme vacie la RAM del servidor.
                                                       If req.Texto.Length > 20000 Then
                                                           ' Length counts UTF-16 characters, so the cap is on
                                                           ' characters, not bytes. A 20000-character text
                                                           ' passes and 20001 characters are refused, before
                                                           ' anything reaches the printer.
                                                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "El texto es demasiado largo para un ticket."})
                                                       End If
                                                       ' Only the caja fallback and the printing sit inside
                                                       ' this Try; the validations above have already
                                                       ' returned when they fail.
                                                       Try
                                                           'Si no viene en qué caja estás, se usa la caja de tu propio turno (si tienes turno).
                                                           Dim cajaId = req.CajaId
                                                           If Not cajaId.HasValue Then
                                                               Try
                                                                   ' The inner Try swallows any error from
                                                                   ' TurnoDelUsuario, and ?. yields Nothing when the
                                                                   ' user has no turn. cajaId can therefore still be
                                                                   ' Nothing when Imprimir is called, and Imprimir then
                                                                   ' handles that case.
                                                                   cajaId = PermisosApi.TurnoDelUsuario()?.CajaId
                                                               Catch
                                                               End Try
                                                           End If
                                                           ' This is the only ticket handler that passes the
                                                           ' caller's barcode and QR contents through to
                                                           ' Imprimir; both trailing flags stay False, so the
                                                           ' drawer flag is never set from here.
                                                           ImpresionTicketServerPos.Imprimir(req.Texto, cajaId, req.CodigoBarras, req.Qr, False, False)
                                                           Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Ticket enviado a la impresora del servidor."})
                                                       Catch ex As Exception
                                                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                       End Try
                                                   End Function)

        '==================== Textos del ticket de una venta, para que la PC cliente los imprima ====================
        'Una pieza por cada copia.
        app.MapGet("/api/tickets/venta/{documentoId}/textos", Function(documentoId As Long, cajaId As Integer?, copias As Integer?) As IResult
                                                                  ' The texts and the link are built inside a single
                                                                  ' object initializer with no Try. Any exception from
                                                                  ' either TicketServerPos call therefore leaves the
                                                                  ' handler rather than becoming an ErrorResponseDTO.
                                                                  ' The link is returned once, beside the list of
                                                                  ' texts, rather than inside any of them.
                                                                  Return Results.Ok(New TextosTicketResponseDTO With {
                                                                      .Textos = TicketServerPos.ConstruirTicketsDeVenta(documentoId, cajaId, copias),
                                                                      .EnlaceAutofactura = TicketServerPos.EnlaceAutofacturaTicket(documentoId)})
                                                              End Function)

        '==================== Impresora del servidor ====================
        app.MapGet("/api/tickets/impresora-servidor", Function() As IResult
                                                          'Si no se pueden listar las impresoras de Windows, se contesta 503 con el motivo.
                                                          Dim disponibles As List(Of String)
                                                          ' Only listing the printers sits inside the Try. The
                                                          ' saved choices and the configuration path read
                                                          ' afterwards are outside it, so an error there
                                                          ' leaves the handler instead of becoming a 503.
                                                          Try
                                                              disponibles = ImpresionTicketServerPos.ListarImpresoras()
                                                          Catch ex As Exception
                                                              ' Results.Text with status 503 returns the exception
                                                              ' message as plain UTF-8 text, not as an
                                                              ' ErrorResponseDTO. A client of this module must
                                                              ' therefore accept both error body shapes.
                                                              Return Results.Text(ex.Message, "text/plain; charset=utf-8", Nothing, 503)
                                                          End Try
                                                          ' Returns the saved ticket printer (Elegida), the
                                                          ' saved sheet printer (ElegidaHojas), the printers
                                                          ' currently available and the configuration path. A
                                                          ' client can compare the saved choices against what
                                                          ' the server sees right now.
                                                          Return Results.Ok(New ImpresoraServidorDTO With {
                                                              .Elegida = ImpresionTicketServerPos.ImpresoraGuardada(),
                                                              .ElegidaHojas = ImpresionTicketServerPos.ImpresoraHojasGuardada(),
                                                              .Disponibles = disponibles,
                                                              .RutaConfiguracion = ImpresionTicketServerPos.RutaConfiguracion})
                                                      End Function)

        app.MapPost("/api/tickets/impresora-servidor/probar", Function(cajaId As Integer?) As IResult
                                                                  ' Printing a test ticket needs impresoraConfig, the
                                                                  ' same permission that guards reading and clearing
                                                                  ' the queue and saving the printers.
                                                                  Dim denegado = PermisosApi.Denegado("impresoraConfig")
                                                                  If denegado IsNot Nothing Then Return denegado
                                                                  Try
                                                                      ' The test text is built line by line, so every
                                                                      ' AppendLine ends with the platform's newline
                                                                      ' sequence before it reaches Imprimir.
                                                                      Dim texto As New System.Text.StringBuilder()
                                                                      texto.AppendLine("TELTAREL - TICKET DE PRUEBA")
                                                                      ' Stamped with the server's local time, formatted
                                                                      ' with FormatoPos.FormatoFechaHora, and with
                                                                      ' VersionPos.VersionMostrada on the next line, so
                                                                      ' each test printout shows when it was sent and
                                                                      ' which version sent it.
                                                                      texto.AppendLine(DateTime.Now.ToString(FormatoPos.FormatoFechaHora))
                                                                      texto.AppendLine("Version " & VersionPos.VersionMostrada)
                                                                      texto.AppendLine("")
                                                                      texto.AppendLine("Si lees esto completo y la regla de")
                                                                      texto.AppendLine("abajo NO sale cortada, la impresora")
                                                                      texto.AppendLine("esta bien puesta.")
                                                                      texto.AppendLine("")
                                                                      ' Forty digits above a forty-column ruler with a bar
                                                                      ' every fifth column. If the printable width is
                                                                      ' narrower, the right end of these lines is cut off,
                                                                      ' which is what the message above asks the reader to
                                                                      ' check.
                                                                      texto.AppendLine("1234567890123456789012345678901234567890")
                                                                      texto.AppendLine("....|....|....|....|....|....|....|....|")
                                                                      texto.AppendLine("")
                                                                      ' These lines only tell the reader why the drawer
                                                                      ' stays shut; the drawer flag itself is the fifth
                                                                      ' argument of the Imprimir call below.
                                                                      texto.AppendLine("El cajon NO se abre con esta prueba:")
                                                                      texto.AppendLine("solo se abre al cobrar en efectivo.")
                                                                      texto.AppendLine("")
                                                                      ' No barcode, no QR and both flags False, so this
                                                                      ' test never sets the drawer flag, matching the
                                                                      ' printed notice.
                                                                      ImpresionTicketServerPos.Imprimir(texto.ToString(), cajaId, Nothing, Nothing, False, False)
                                                                      Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Se mando el ticket de prueba. Si no sale papel, el destino esta mal puesto."})
                                                                  Catch ex As Exception
                                                                      ' A failure returns 200 with Exito False and the
                                                                      ' exception message, not a 400. The caller must read
                                                                      ' Exito to tell that the test did not go out.
                                                                      Return Results.Ok(New ResultadoSimpleDTO With {.Exito = False, .Mensaje = ex.Message})
                                                                  End Try
                                                              End Function)

        '==================== Cola de impresion del servidor ====================
        'Lo que va saliendo por la impresora de tickets, en orden. Pide el permiso de configurar la impresora.
        app.MapGet("/api/tickets/cola-impresion", Function() As IResult
                                                      ' Viewing the queue needs impresoraConfig, like the
                                                      ' other printer-configuration endpoints.
                                                      Dim denegado = PermisosApi.Denegado("impresoraConfig")
                                                      If denegado IsNot Nothing Then Return denegado
                                                      Try
                                                          ' The anonymous object serializes with the lowercase
                                                          ' names windows and trabajos. windows carries
                                                          ' OperatingSystem.IsWindows on the server, beside
                                                          ' the jobs that ColaDeImpresion returns in order.
                                                          Return Results.Ok(New With {
                                                              .windows = OperatingSystem.IsWindows(),
                                                              .trabajos = ImpresionTicketServerPos.ColaDeImpresion()})
                                                      Catch ex As Exception
                                                          ' The fixed prefix tells the reader which step
                                                          ' failed; the exception text follows it.
                                                          Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "No se pudo leer la cola de impresion: " & ex.Message})
                                                      End Try
                                                  End Function)

        'Borra de la cola lo que no haya salido (cola trabada por un papel atorado, una impresora apagada).
        app.MapPost("/api/tickets/cola-impresion/vaciar", Function(impresora As String) As IResult
                                                              ' Clearing the queue needs impresoraConfig, the same
                                                              ' permission as viewing it.
                                                              Dim denegado = PermisosApi.Denegado("impresoraConfig")
                                                              If denegado IsNot Nothing Then Return denegado
                                                              Try
                                                                  ' A missing impresora becomes "" and surrounding
                                                                  ' spaces are trimmed before the call. What an empty
                                                                  ' name selects is decided inside
                                                                  ' VaciarColaDeImpresion. Its returned count of
                                                                  ' removed jobs feeds both the log entry and the
                                                                  ' reply.
                                                                  Dim borrados = ImpresionTicketServerPos.VaciarColaDeImpresion((If(impresora, "")).Trim())
                                                                  ' Every successful clearing is logged, even when
                                                                  ' nothing was removed, against "sistema" with id 0.
                                                                  ' The log text uses the name as received, untrimmed,
                                                                  ' and adds " de " plus the name only when it is not
                                                                  ' blank. Example: three jobs removed with no name
                                                                  ' gives "Se borraron 3 trabajo(s) de la cola".
                                                                  Bitacora.RegistrarBitacora("VACIAR_COLA_IMPRESION", "sistema", 0,
                                                                                             "Se borraron " & borrados & " trabajo(s) de la cola" &
                                                                                             If(String.IsNullOrWhiteSpace(impresora), "", " de " & impresora))
                                                                  ' The reply separates zero removed ("La cola ya
                                                                  ' estaba vacia.") from any other count. Example: 2
                                                                  ' removed gives "Se borraron 2 trabajo(s) de la cola
                                                                  ' de impresion."
                                                                  Return Results.Ok(New ResultadoSimpleDTO With {
                                                                      .Exito = True,
                                                                      .Mensaje = If(borrados = 0, "La cola ya estaba vacia.",
                                                                                    "Se borraron " & borrados & " trabajo(s) de la cola de impresion.")})
                                                              Catch ex As Exception
                                                                  ' The fixed prefix tells the reader that the
                                                                  ' clearing failed. This also covers a failure of the
                                                                  ' log call, which runs after the queue was already
                                                                  ' touched.
                                                                  Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "No se pudo vaciar la cola: " & ex.Message})
                                                              End Try
                                                          End Function)

        app.MapPost("/api/tickets/impresora-servidor", Function(req As ImpresoraServidorDTO) As IResult
                                                           ' Saving the printers needs impresoraConfig.
                                                           Dim denegado = PermisosApi.Denegado("impresoraConfig")
                                                           If denegado IsNot Nothing Then Return denegado
                                                           Try
                                                               ' Each printer is saved only when its field is not
                                                               ' Nothing, so a client can change the ticket printer
                                                               ' or the sheet printer alone. An empty string is not
                                                               ' Nothing and is passed on to the save call.
                                                               If req.Elegida IsNot Nothing Then ImpresionTicketServerPos.GuardarImpresora(req.Elegida)
                                                               If req.ElegidaHojas IsNot Nothing Then ImpresionTicketServerPos.GuardarImpresoraHojas(req.ElegidaHojas)
                                                               ' The same success message is returned whether one
                                                               ' printer, both or neither were saved.
                                                               Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Impresora del servidor guardada."})
                                                           Catch ex As Exception
                                                               Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                           End Try
                                                       End Function)

        app.MapPost("/api/tickets/impresora-servidor/probar-hojas", Function() As IResult
                                                                        ' Sending the test sheet needs impresoraConfig, like
                                                                        ' the ticket test.
                                                                        Dim denegado = PermisosApi.Denegado("impresoraConfig")
                                                                        If denegado IsNot Nothing Then Return denegado
                                                                        Try
                                                                            ' ImprimirPrueba produces its own test page; this
                                                                            ' handler only reports the outcome.
                                                                            ImpresionHojasServerPos.ImprimirPrueba()
                                                                            Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Se mando la hoja de prueba. Si no sale papel, la impresora de reportes esta mal puesta."})
                                                                        Catch ex As Exception
                                                                            ' As with the ticket test, a failure is a 200 with
                                                                            ' Exito False rather than a 400.
                                                                            Return Results.Ok(New ResultadoSimpleDTO With {.Exito = False, .Mensaje = ex.Message})
                                                                        End Try
                                                                    End Function)

        '==================== Imprimir un reporte (hojas) en la impresora del servidor ====================
        'La lista de paginas (cada una como imagen PNG en base64) que generan los reportes a hoja
        'completa; el servidor las manda a la impresora de hojas.
        app.MapPost("/api/tickets/imprimir-hojas", Function(req As ImprimirHojasServidorDTO) As IResult
                                                       ' A missing body, a missing list and an empty list
                                                       ' all get the same "nothing to print" answer, before
                                                       ' any decoding starts.
                                                       If req Is Nothing OrElse req.Paginas Is Nothing OrElse req.Paginas.Count = 0 Then
                                                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "No hay nada que imprimir."})
                                                       End If
                                                       'Tope de paginas para que nadie mande un reporte gigantesco de un jalon.
                                                       If req.Paginas.Count > 60 Then
                                                           ' The cap counts base64 strings, not bytes. With 60
                                                           ' pages the request continues, and with 61 it is
                                                           ' refused before any page is decoded.
                                                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Son demasiadas paginas para mandarlas de una vez (maximo 60)."})
                                                       End If
                                                       Try
                                                           ' Pages are decoded one at a time into this list,
                                                           ' which becomes the only content passed to
                                                           ' ImprimirPaginas.
                                                           Dim paginasPng As New List(Of Byte())()
                                                           ' A running total of decoded bytes across all pages,
                                                           ' checked after each page, so an oversized report is
                                                           ' refused as soon as it crosses the cap.
                                                           Dim totalBytes As Long = 0
                                                           For Each paginaB64 In req.Paginas
                                                               ' A string that is not valid base64 throws
                                                               ' FormatException, which the outer Catch turns into
                                                               ' a 400. Pages decoded before it are discarded and
                                                               ' nothing is printed.
                                                               Dim bytes = Convert.FromBase64String(paginaB64)
                                                               totalBytes += bytes.Length
                                                               'Tope de tamaño del reporte: evita que una llamada con el contenido enorme vacie la RAM del servidor.
                                                               If totalBytes > 20 * 1024 * 1024 Then
                                                                   ' The cap is 20 × 1024 × 1024 = 20,971,520 decoded
                                                                   ' bytes, tested with a strict greater-than. Example:
                                                                   ' pages of 3 MiB each reach 18 MiB after six pages.
                                                                   ' The seventh brings the total to 21 MiB, so the
                                                                   ' request is refused there, before that page is
                                                                   ' added and before anything prints.
                                                                   Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "El reporte es demasiado pesado para imprimirlo desde el servidor."})
                                                               End If
                                                               paginasPng.Add(bytes)
                                                           Next
                                                           ' Titulo is passed as received and may be Nothing.
                                                           ' This line is reached only when every page decoded
                                                           ' within both caps.
                                                           ImpresionHojasServerPos.ImprimirPaginas(req.Titulo, paginasPng)
                                                           ' The count echoed back is the number of decoded
                                                           ' pages that were handed to ImprimirPaginas.
                                                           Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = $"Reporte enviado a la impresora del servidor ({paginasPng.Count} pagina(s))."})
                                                       Catch ex As Exception
                                                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                       End Try
                                                   End Function)

        'Lo imprime quien pudo pedir el PDF que manda el cliente: el de un documento, el de un recibo de
        'cobranza, el de una recepcion de maquila o el de una minuta.
        app.MapPost("/api/tickets/imprimir-pdf", Function(req As ImprimirPdfServidorDTO) As IResult
                                                     ' Uses the same two-step check as imprimir-texto.
                                                     ' The cobranza receipt permissions are tried first.
                                                     ' Only if they refuse are the document-consultation
                                                     ' permissions from DocumentosEndpoints consulted,
                                                     ' extended with maqConsulta and rhMinutas. Passing
                                                     ' either step admits the caller.
                                                     Dim denegado = DenegadoReciboCobranza()
                                                     If denegado IsNot Nothing Then denegado = PermisosApi.Denegado(DocumentosEndpoints.PermisosConsultaDocumento.Concat({"maqConsulta", "rhMinutas"}).ToArray())
                                                     If denegado IsNot Nothing Then Return denegado
                                                     ' IsNullOrEmpty is used here, not the whitespace
                                                     ' test used for text. A string of spaces therefore
                                                     ' reaches the decoder, where it fails and comes back
                                                     ' as a 400.
                                                     If req Is Nothing OrElse String.IsNullOrEmpty(req.PdfBase64) Then
                                                         Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "No hay nada que imprimir."})
                                                     End If
                                                     Try
                                                         ' The whole PDF is decoded before its size is
                                                         ' checked, so the 20 MiB cap applies to decoded
                                                         ' bytes, not to the base64 length.
                                                         Dim bytes = Convert.FromBase64String(req.PdfBase64)
                                                         If bytes.Length > 20 * 1024 * 1024 Then
                                                             Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "El PDF es demasiado pesado para imprimirlo desde el servidor."})
                                                         End If
                                                         ' A missing title becomes "Documento", and the third
                                                         ' argument is always False here. ImprimirPdf returns
                                                         ' a page count, which is echoed in the reply.
                                                         Dim paginas = ImpresionHojasServerPos.ImprimirPdf(If(req.Titulo, "Documento"), bytes, False)
                                                         Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = $"Documento enviado a la impresora de hojas del servidor ({paginas} pagina(s))."})
                                                     Catch ex As Exception
                                                         Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                     End Try
                                                 End Function)

        '==================== Pagare (constancia de cartera) de un documento de credito ====================
        'Es un documento firmado aparte del ticket.
        app.MapGet("/api/tickets/pagare/{documentoId}", Function(documentoId As Long, cajaId As Integer?) As IResult
                                                            ' The pagaré text is built with cajaId as given.
                                                            ' There is no Try, so a build exception is not
                                                            ' turned into a 400 by this handler.
                                                            Dim texto = TicketServerPos.ConstruirTextoPagare(documentoId, cajaId)
                                                            Return Results.Ok(New TextoTicketResponseDTO With {.Texto = texto})
                                                        End Function)

        '==================== Ticket de una apertura de caja ====================
        app.MapGet("/api/tickets/apertura/{cajaSesionId}", Function(cajaSesionId As Long) As IResult
                                                               ' Returns the opening ticket as text only; printing
                                                               ' it on the server goes through the apertura
                                                               ' imprimir route further down.
                                                               Dim texto = TicketServerPos.ConstruirTextoAperturaCaja(cajaSesionId)
                                                               Return Results.Ok(New TextoTicketResponseDTO With {.Texto = texto})
                                                           End Function)

        '==================== Ticket de un corte de caja ====================
        app.MapGet("/api/tickets/corte/{cajaSesionId}", Function(cajaSesionId As Long) As IResult
                                                            ' The names posCaja and posCortesCaja are passed to
                                                            ' Denegado before anything is built. There is no Try
                                                            ' below, so a build failure leaves the handler
                                                            ' rather than becoming a 400.
                                                            Dim denegado = PermisosApi.Denegado("posCaja", "posCortesCaja")
                                                            If denegado IsNot Nothing Then Return denegado
                                                            Dim texto = TicketServerPos.ConstruirTextoCorte(cajaSesionId)
                                                            Return Results.Ok(New TextoTicketResponseDTO With {.Texto = texto})
                                                        End Function)

        '==================== Pagaré del faltante o sobrante de un corte ====================
        'Es un documento firmado aparte del corte (similar al pagaré de los documentos de crédito):
        'constancia de que se registró un faltante o sobrante al cerrar el turno.
        app.MapGet("/api/tickets/pagare-faltante/{cajaSesionId}", Function(cajaSesionId As Long, cajaId As Integer?, soloSiHay As Boolean?) As IResult
                                                                      ' CorteConFaltante and the pagaré build both sit
                                                                      ' inside this Try, so a failure in either comes back
                                                                      ' as a 400 with its message.
                                                                      Try
                                                                          'Con soloSiHay, si el corte no trae ni faltante ni sobrante se regresa texto
                                                                          'vacío (sin el costo de armarlo).
                                                                          If soloSiHay.GetValueOrDefault() AndAlso Not TicketServerPos.CorteConFaltante(cajaSesionId) Then
                                                                              Return Results.Ok(New TextoTicketResponseDTO With {.Texto = ""})
                                                                          End If
                                                                          ' Reached when soloSiHay is absent or False, or when
                                                                          ' the corte does have a faltante or sobrante.
                                                                          ' Without soloSiHay the pagaré is built with no
                                                                          ' prior CorteConFaltante check.
                                                                          Dim texto = TicketServerPos.ConstruirTextoPagareFaltante(cajaSesionId, cajaId)
                                                                          Return Results.Ok(New TextoTicketResponseDTO With {.Texto = texto})
                                                                      Catch ex As Exception
                                                                          Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                      End Try
                                                                  End Function)

        '==================== Imprimir el ticket de un corte de caja ====================
        '(la PC cliente, al cerrar el turno, manda a imprimir el corte desde el servidor).
        'Una reimpresión queda en bitácora.
        'Si el corte trae faltante o sobrante, también se imprime su pagaré (documento firmado).
        app.MapPost("/api/tickets/corte/{cajaSesionId}/imprimir", Function(cajaSesionId As Long, cajaId As Integer?, reimpresion As Boolean?) As IResult
                                                                      ' Printing a corte needs posCaja only, a narrower
                                                                      ' list than the one for reading the corte text.
                                                                      Dim denegado = PermisosApi.Denegado("posCaja")
                                                                      If denegado IsNot Nothing Then Return denegado
                                                                      Try
                                                                          ' The corte prints first. If building or printing it
                                                                          ' fails, the outer Catch returns a 400, and neither
                                                                          ' the reprint log entry nor the pagaré is attempted.
                                                                          ImpresionTicketServerPos.Imprimir(TicketServerPos.ConstruirTextoCorte(cajaSesionId), cajaId, Nothing, Nothing, False, False)
                                                                          If reimpresion.GetValueOrDefault() Then
                                                                              ' Written only after the corte print returned, and
                                                                              ' only when reimpresion is True; absent means False.
                                                                              ' The entry names caja_sesiones and the session id.
                                                                              ' Example: session 57 gives "Reimpresion del corte
                                                                              ' del turno #57".
                                                                              Bitacora.RegistrarBitacora("REIMPRESION_CORTE", "caja_sesiones", cajaSesionId,
                                                                                                         "Reimpresion del corte del turno #" & cajaSesionId)
                                                                          End If
                                                                          'Si el corte trae faltante o sobrante, su pagare (documento firmado) sale tambien.
                                                                          Try
                                                                              ' The check and the pagaré print sit in their own
                                                                              ' Try. A failure in either is only logged as a
                                                                              ' warning, and the handler still reports the corte
                                                                              ' as sent.
                                                                              If TicketServerPos.CorteConFaltante(cajaSesionId) Then
                                                                                  ' The same cajaId goes to the pagaré builder and to
                                                                                  ' Imprimir, exactly as it did for the corte.
                                                                                  ImpresionTicketServerPos.Imprimir(TicketServerPos.ConstruirTextoPagareFaltante(cajaSesionId, cajaId), cajaId, Nothing, Nothing, False, False)
                                                                              End If
                                                                          Catch ex As Exception
                                                                              'El corte ya salio; el pagare es un extra, si falla no estorba.
                                                                              Serilog.Log.Warning(ex, "No se pudo imprimir el pagare del faltante del corte {Corte}", cajaSesionId)
                                                                          End Try
                                                                          ' Success covers the corte only; a pagaré that
                                                                          ' failed is visible only in the warning log.
                                                                          Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Corte enviado a la impresora."})
                                                                      Catch ex As Exception
                                                                          Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                      End Try
                                                                  End Function)

        '==================== Ticket de un movimiento de caja ====================
        app.MapGet("/api/tickets/movimiento-caja/{movimientoId}", Function(movimientoId As Long) As IResult
                                                                      ' Returns the cash-movement ticket as text with no
                                                                      ' Try, so a build exception leaves the handler.
                                                                      Dim texto = TicketServerPos.ConstruirTextoMovimientoCaja(movimientoId)
                                                                      Return Results.Ok(New TextoTicketResponseDTO With {.Texto = texto})
                                                                  End Function)

        '==================== Vale de préstamo de caja ====================
        'Permiso del turno en MOVIMIENTOS o en el movimiento de caja, o el del módulo de Préstamos.
        'Este ticket no se audita como reimpresión.
        app.MapGet("/api/tickets/vale-prestamo/{prestamoId}", Function(prestamoId As Integer) As IResult
                                                                  ' The same DenegadoSalvoTurno call guards both
                                                                  ' viewing and printing the vale, so the two
                                                                  ' endpoints admit the same callers.
                                                                  Dim denegado = PermisosApi.DenegadoSalvoTurno("MOVIMIENTOS", "posCajaMovimiento", "nomPrestamos")
                                                                  If denegado IsNot Nothing Then Return denegado
                                                                  Try
                                                                      ' A build failure, such as an id the builder
                                                                      ' rejects, becomes a 400 with the exception message.
                                                                      Dim texto = TicketServerPos.ConstruirTextoValePrestamo(prestamoId)
                                                                      Return Results.Ok(New TextoTicketResponseDTO With {.Texto = texto})
                                                                  Catch ex As Exception
                                                                      Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                  End Try
                                                              End Function)

        app.MapPost("/api/tickets/vale-prestamo/{prestamoId}/imprimir", Function(prestamoId As Integer, cajaId As Integer?) As IResult
                                                                            Dim denegado = PermisosApi.DenegadoSalvoTurno("MOVIMIENTOS", "posCajaMovimiento", "nomPrestamos")
                                                                            If denegado IsNot Nothing Then Return denegado
                                                                            Try
                                                                                ' Building and printing happen in one expression
                                                                                ' inside the Try, and nothing is written to
                                                                                ' Bitacora, unlike a corte reprint.
                                                                                ImpresionTicketServerPos.Imprimir(TicketServerPos.ConstruirTextoValePrestamo(prestamoId), cajaId, Nothing, Nothing, False, False)
                                                                                Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Vale enviado a la impresora."})
                                                                            Catch ex As Exception
                                                                                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                            End Try
                                                                        End Function)

        '==================== Recibo de cobranza (cobros / pagos a proveedor / anticipos / notas a crédito) ====================
        app.MapGet("/api/tickets/recibo-cobranza/{documentoId}", Function(documentoId As Long) As IResult
                                                                     ' The receipt text for every cobranza document type
                                                                     ' is guarded by the shared DenegadoReciboCobranza
                                                                     ' list.
                                                                     Dim denegado = DenegadoReciboCobranza()
                                                                     If denegado IsNot Nothing Then Return denegado
                                                                     Try
                                                                         Dim texto = TicketServerPos.ConstruirTextoReciboCobranza(documentoId)
                                                                         Return Results.Ok(New TextoTicketResponseDTO With {.Texto = texto})
                                                                     Catch ex As Exception
                                                                         Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                     End Try
                                                                 End Function)

        '==================== Recibo de cobranza en PDF ====================
        'El mismo recibo, en PDF para descargarlo. No deja rastro.
        app.MapGet("/api/tickets/recibo-cobranza/{documentoId}/pdf", Function(documentoId As Long) As IResult
                                                                         ' The PDF download uses the same permission list as
                                                                         ' the text receipt.
                                                                         Dim denegado = DenegadoReciboCobranza()
                                                                         If denegado IsNot Nothing Then Return denegado
                                                                         Try
                                                                             Dim pdf = FormatoImpresoPos.PdfReciboCobranza(documentoId)
                                                                             ' A Nothing or empty byte array from
                                                                             ' PdfReciboCobranza is treated as an unknown
                                                                             ' document and answered with 404 instead of an empty
                                                                             ' file.
                                                                             If pdf Is Nothing OrElse pdf.Length = 0 Then Return Results.NotFound(New ErrorResponseDTO With {.Mensaje = "No se encontró ese documento."})
                                                                             ' Sent as a download named after the id. Example:
                                                                             ' documentoId 1234 gives recibo-1234.pdf, served as
                                                                             ' application/pdf.
                                                                             Return Results.File(pdf, "application/pdf", "recibo-" & documentoId & ".pdf")
                                                                         Catch ex As Exception
                                                                             Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                         End Try
                                                                     End Function)

        '==================== Imprimir el recibo de cobranza en la impresora del servidor ====================
        '(la PC cliente lo manda a imprimir desde el servidor). A demanda no se registra rastro.
        app.MapPost("/api/tickets/recibo-cobranza/{documentoId}/imprimir", Function(documentoId As Long, cajaId As Integer?) As IResult
                                                                               ' Printing the receipt on the server uses the same
                                                                               ' permission list as viewing it.
                                                                               Dim denegado = DenegadoReciboCobranza()
                                                                               If denegado IsNot Nothing Then Return denegado
                                                                               Try
                                                                                   ' Built and printed in one expression with no
                                                                                   ' barcode, QR or drawer flag, and nothing is written
                                                                                   ' to Bitacora.
                                                                                   ImpresionTicketServerPos.Imprimir(TicketServerPos.ConstruirTextoReciboCobranza(documentoId), cajaId, Nothing, Nothing, False, False)
                                                                                   Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Recibo enviado a la impresora."})
                                                                               Catch ex As Exception
                                                                                   Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                               End Try
                                                                           End Function)

        '==================== Imprimir el ticket de un movimiento de caja en la impresora del servidor ====================
        '(la PC cliente lo manda a imprimir desde el servidor). Los imprimibles, como los demás
        'de movimientos, se reimprimen sin dejar rastro.
        'Permiso del turno en MOVIMIENTOS o en el movimiento de caja.
        app.MapPost("/api/tickets/movimiento-caja/{movimientoId}/imprimir", Function(movimientoId As Long, cajaId As Integer?) As IResult
                                                                                ' This list names MOVIMIENTOS and posCajaMovimiento
                                                                                ' only; nomPrestamos, which the loan vale accepts,
                                                                                ' is not in it.
                                                                                Dim denegado = PermisosApi.DenegadoSalvoTurno("MOVIMIENTOS", "posCajaMovimiento")
                                                                                If denegado IsNot Nothing Then Return denegado
                                                                                Try
                                                                                    ' Built and printed inside the Try, so a failure at
                                                                                    ' either step comes back as a 400.
                                                                                    ImpresionTicketServerPos.Imprimir(TicketServerPos.ConstruirTextoMovimientoCaja(movimientoId), cajaId, Nothing, Nothing, False, False)
                                                                                    Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Ticket enviado a la impresora."})
                                                                                Catch ex As Exception
                                                                                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                                End Try
                                                                            End Function)

        '==================== Imprimir el ticket de una apertura de caja en la impresora del servidor ====================
        '(la PC cliente lo manda a imprimir desde el servidor). No se registra rastro de esta acción.
        app.MapPost("/api/tickets/apertura/{cajaSesionId}/imprimir", Function(cajaSesionId As Long, cajaId As Integer?) As IResult
                                                                         ' Printing the opening ticket needs posCaja. The
                                                                         ' text is built inside ImprimirEnServidor, so a
                                                                         ' build failure is caught there as well.
                                                                         Dim denegado = PermisosApi.Denegado("posCaja")
                                                                         If denegado IsNot Nothing Then Return denegado
                                                                         Return ImprimirEnServidor(Function() TicketServerPos.ConstruirTextoAperturaCaja(cajaSesionId), cajaId)
                                                                     End Function)

        '==================== Imprimir el ticket de una devolución en la impresora del servidor ====================
        '(la PC cliente lo manda a imprimir desde el servidor).
        'Si la devolución tiene documento de referencia, el permiso se revisa contra la sucursal de ese
        'ticket y la caja del turno; si no, basta el permiso de procesar devoluciones.
        app.MapPost("/api/tickets/devolucion/{documentoId}/imprimir", Function(documentoId As Long, cajaId As Integer?, cajaSesionId As Long?) As IResult
                                                                          ' Declared outside the Try so that the reference
                                                                          ' found during the permission check can be reused
                                                                          ' below for the support ticket.
                                                                          Dim referencia As Long?
                                                                          Dim denegado As IResult
                                                                          Try
                                                                              ' DocumentoReferenciaDe returns a nullable id. With
                                                                              ' a value, the check uses SucursalDelTicket of that
                                                                              ' referenced ticket together with cajaSesionId.
                                                                              ' Without one, only posDevoluciones is checked. An
                                                                              ' error in the lookup or in either check returns a
                                                                              ' 400 before anything prints.
                                                                              referencia = TicketServerPos.DocumentoReferenciaDe(documentoId)
                                                                              denegado = If(referencia.HasValue,
                                                                                            PermisosApi.DenegadoSalvoCaja(DevolucionesPos.SucursalDelTicket(referencia.Value), cajaSesionId, "DEVOLUCIONES", "posDevoluciones", "posDevoluciones"),
                                                                                            PermisosApi.Denegado("posDevoluciones"))
                                                                              If denegado IsNot Nothing Then Return denegado
                                                                          Catch ex As Exception
                                                                              Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                          End Try
                                                                          ' The devolución prints with no leyenda and
                                                                          ' marcarDevuelto False. Its result is held in
                                                                          ' respuesta rather than returned, so the support
                                                                          ' ticket can still be attempted.
                                                                          Dim respuesta = ImprimirEnServidor(Function() TicketServerPos.ConstruirTextoTicket(documentoId, Nothing, False), cajaId)
                                                                          'El soporte del documento de referencia sale aparte; si falla, solo queda en el log:
                                                                          'no bloquea entregar lo que ya salió.
                                                                          If referencia.HasValue Then
                                                                              Try
                                                                                  ' The referenced sale is printed again with the
                                                                                  ' leyenda "Soporte de devolucion" and marcarDevuelto
                                                                                  ' True, using the same cajaId as the devolución.
                                                                                  ImpresionTicketServerPos.Imprimir(TicketServerPos.ConstruirTextoTicket(referencia.Value, "Soporte de devolucion", True), cajaId, Nothing, Nothing, False, False)
                                                                              Catch ex As Exception
                                                                                  Serilog.Log.Warning(ex, "No se pudo imprimir el soporte de la devolucion {Devolucion}", documentoId)
                                                                              End Try
                                                                          End If
                                                                          Return respuesta
                                                                      End Function)

        '==================== Imprimir el ticket de un arqueo de caja en la impresora del servidor ====================
        '(la PC cliente lo manda a imprimir desde el servidor). No se registra rastro de esta acción.
        app.MapPost("/api/tickets/arqueo-caja/{arqueoId}/imprimir", Function(arqueoId As Long, cajaId As Integer?) As IResult
                                                                        ' Printing an arqueo needs posArqueoCaja, the same
                                                                        ' permission as reading its text below.
                                                                        Dim denegado = PermisosApi.Denegado("posArqueoCaja")
                                                                        If denegado IsNot Nothing Then Return denegado
                                                                        ' The arqueo text is built inside
                                                                        ' ImprimirEnServidor's Try, so an unknown arqueoId
                                                                        ' comes back as a 400.
                                                                        Return ImprimirEnServidor(Function() TicketServerPos.ConstruirTextoArqueoCaja(arqueoId), cajaId)
                                                                    End Function)

        '==================== Imprimir el ticket de una cancelación de venta en la impresora del servidor ====================
        '(la PC cliente lo manda a imprimir desde el servidor). No se registra rastro de esta acción.
        app.MapPost("/api/tickets/cancelacion-venta/{documentoId}/imprimir", Function(documentoId As Long, cajaId As Integer?) As IResult
                                                                                 ' A cancellation is printed with the generic
                                                                                 ' document ticket, with no leyenda and
                                                                                 ' marcarDevuelto False; only the permission
                                                                                 ' posVentaCancelar sets it apart.
                                                                                 Dim denegado = PermisosApi.Denegado("posVentaCancelar")
                                                                                 If denegado IsNot Nothing Then Return denegado
                                                                                 Return ImprimirEnServidor(Function() TicketServerPos.ConstruirTextoTicket(documentoId, Nothing, False), cajaId)
                                                                             End Function)

        '==================== Imprimir el ticket de un documento de ajuste de existencia en la impresora del servidor ====================
        '(la PC cliente lo manda a imprimir desde el servidor). No se registra rastro de esta acción.
        app.MapPost("/api/tickets/ajuste-existencia/{documentoId}/imprimir", Function(documentoId As Long, cajaId As Integer?) As IResult
                                                                                 ' A stock-adjustment document also uses the generic
                                                                                 ' document ticket, guarded by invAjusteExistencia.
                                                                                 Dim denegado = PermisosApi.Denegado("invAjusteExistencia")
                                                                                 If denegado IsNot Nothing Then Return denegado
                                                                                 Return ImprimirEnServidor(Function() TicketServerPos.ConstruirTextoTicket(documentoId, Nothing, False), cajaId)
                                                                             End Function)

        '==================== Imprimir el ticket de una compra TELTAREL en la impresora del servidor ====================
        '(la PC cliente lo manda a imprimir desde el servidor). No se registra rastro de esta acción.
        'Permiso: por el turno cuando viene la sesión de caja; sin turno, el de Compras.
        app.MapPost("/api/tickets/compra/{documentoId}/imprimir", Function(documentoId As Long, cajaId As Integer?, cajaSesionId As Long?) As IResult
                                                                      ' The check used depends only on whether the query
                                                                      ' string carries cajaSesionId.
                                                                      Dim denegado As IResult
                                                                      If Not cajaSesionId.HasValue Then
                                                                          ' Without a session, the four Compras permission
                                                                          ' names are passed straight to Denegado, and no
                                                                          ' branch lookup happens.
                                                                          denegado = PermisosApi.Denegado("cxpCompra", "cxpDocOrdenEntrada", "cxpDocPedido", "cxpDocAplicacionOrden")
                                                                      Else
                                                                          Try
                                                                              ' With a session, the branch comes from
                                                                              ' DevolucionesPos.SucursalDelTicket applied to the
                                                                              ' purchase document itself. It is passed with
                                                                              ' cajaSesionId, the COMPRAS string and the same four
                                                                              ' names. A failed lookup returns a 400 before
                                                                              ' anything prints.
                                                                              denegado = PermisosApi.DenegadoSalvoCaja(DevolucionesPos.SucursalDelTicket(documentoId), cajaSesionId, "COMPRAS", "cxpCompra", "cxpDocOrdenEntrada", "cxpDocPedido", "cxpDocAplicacionOrden")
                                                                          Catch ex As Exception
                                                                              Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                          End Try
                                                                      End If
                                                                      If denegado IsNot Nothing Then Return denegado
                                                                      ' Once admitted by either check, the purchase prints
                                                                      ' through the same generic document ticket and
                                                                      ' helper.
                                                                      Return ImprimirEnServidor(Function() TicketServerPos.ConstruirTextoTicket(documentoId, Nothing, False), cajaId)
                                                                  End Function)

        '==================== Imprimir el ticket de un documento TELTAREL de inventario (merma) ====================
        '(la PC cliente lo manda a imprimir desde el servidor). No se registra rastro de esta acción.
        'Permiso de mermas o de merma inversa (por el turno o por la captura), o el de movimientos de inventario.
        app.MapPost("/api/tickets/movimiento-inventario/{documentoId}/imprimir", Function(documentoId As Long, cajaId As Integer?) As IResult
                                                                                     ' The first check covers mermas. The second, for
                                                                                     ' merma inversa, runs only when the first refuses,
                                                                                     ' so passing either admits the caller. When both
                                                                                     ' refuse, the second refusal is returned.
                                                                                     Dim denegado = PermisosApi.DenegadoSalvoTurno("MERMAS", "invMerma", "invMovimiento")
                                                                                     If denegado IsNot Nothing Then denegado = PermisosApi.DenegadoSalvoTurno("MERMA_INVERSA", "invMermaInversa", "invMovimiento")
                                                                                     If denegado IsNot Nothing Then Return denegado
                                                                                     ' The inventory document prints with the generic
                                                                                     ' ticket text, built inside the helper's Try.
                                                                                     Return ImprimirEnServidor(Function() TicketServerPos.ConstruirTextoTicket(documentoId, Nothing, False), cajaId)
                                                                                 End Function)

        '==================== Ticket de un arqueo de caja ====================
        app.MapGet("/api/tickets/arqueo-caja/{arqueoId}", Function(arqueoId As Long) As IResult
                                                              ' Reading the arqueo text needs posArqueoCaja. There
                                                              ' is no Try, so a build failure leaves the handler.
                                                              Dim denegado = PermisosApi.Denegado("posArqueoCaja")
                                                              If denegado IsNot Nothing Then Return denegado
                                                              Dim texto = TicketServerPos.ConstruirTextoArqueoCaja(arqueoId)
                                                              Return Results.Ok(New TextoTicketResponseDTO With {.Texto = texto})
                                                          End Function)

        '==================== Ticket de un arqueo de tesorería ====================
        app.MapGet("/api/tickets/arqueo-tesoreria/{arqueoId}", Function(arqueoId As Long) As IResult
                                                                   ' Returns the treasury arqueo as text; there is no
                                                                   ' Try, so build exceptions leave the handler.
                                                                   Dim texto = TicketServerPos.ConstruirTextoArqueoTesoreria(arqueoId)
                                                                   Return Results.Ok(New TextoTicketResponseDTO With {.Texto = texto})
                                                               End Function)

        '==================== Ticket de un movimiento de tesorería ====================
        app.MapGet("/api/tickets/movimiento-tesoreria/{movimientoId}", Function(movimientoId As Long) As IResult
                                                                           ' Returns the treasury movement as text, in the same
                                                                           ' DTO used for every single-ticket response.
                                                                           Dim texto = TicketServerPos.ConstruirTextoMovimientoTesoreria(movimientoId)
                                                                           Return Results.Ok(New TextoTicketResponseDTO With {.Texto = texto})
                                                                       End Function)

        '==================== Ticket de un gasto de caja ====================
        app.MapGet("/api/tickets/gasto/{documentoId}", Function(documentoId As Long) As IResult
                                                           ' Returns the cash expense ticket as text; nothing
                                                           ' is printed on the server by this route.
                                                           Dim texto = TicketServerPos.ConstruirTextoGasto(documentoId)
                                                           Return Results.Ok(New TextoTicketResponseDTO With {.Texto = texto})
                                                       End Function)

        '==================== Tickets de un documento obtenido desde su origen ====================
        app.MapGet("/api/tickets/origen/{origen}/{id}", Function(origen As String, id As Long) As IResult
                                                            ' Only ArgumentException and its subclasses are
                                                            ' caught. An origen or id that the builder rejects
                                                            ' that way gets its message back as a 400, while any
                                                            ' other exception leaves the handler.
                                                            Try
                                                                ' One origen and id can yield several ticket texts,
                                                                ' returned together in TextosTicketResponseDTO.
                                                                Dim textos = TicketServerPos.ConstruirTextosDeOrigen(origen, id)
                                                                Return Results.Ok(New TextosTicketResponseDTO With {.Textos = textos})
                                                            Catch ex As ArgumentException
                                                                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                            End Try
                                                        End Function)

        '==================== Consultas de ventas y traspasos ====================
        app.MapGet("/api/tickets/venta/{documentoId}/es-a-credito", Function(documentoId As Long) As IResult
                                                                        ' The answer comes back in the Valor field of
                                                                        ' BooleanResponseDTO.
                                                                        Dim esCredito = TicketServerPos.EsVentaACredito(documentoId)
                                                                        Return Results.Ok(New BooleanResponseDTO With {.Valor = esCredito})
                                                                    End Function)

        app.MapGet("/api/tickets/traspaso/{documentoId}/tipo-codigo", Function(documentoId As Long) As IResult
                                                                          ' The type code of the transfer document comes back
                                                                          ' in the Texto field, reusing the ticket-text DTO.
                                                                          Dim tipoCodigo = TicketTraspasosServerPos.ObtenerTipoCodigoDocumento(documentoId)
                                                                          Return Results.Ok(New TextoTicketResponseDTO With {.Texto = tipoCodigo})
                                                                      End Function)

        app.MapGet("/api/tickets/traspaso/{documentoId}", Function(documentoId As Long, copiaLeyenda As String, esReimpresion As Boolean?) As IResult
                                                              ' copiaLeyenda is passed as bound, Nothing when
                                                              ' absent, and esReimpresion becomes False when
                                                              ' absent.
                                                              Dim texto = TicketTraspasosServerPos.ConstruirTextoDocumentoTraspaso(documentoId, copiaLeyenda, esReimpresion.GetValueOrDefault())
                                                              Return Results.Ok(New TextoTicketResponseDTO With {.Texto = texto})
                                                          End Function)

        app.MapPost("/api/tickets/traspaso/{documentoId}/marcar-impreso", Function(documentoId As Long) As IResult
                                                                              ' Quien imprime el traspaso desde el cliente (consulta, panel o surtido) lo marca impreso.
                                                                              Dim denegado = PermisosApi.DenegadoSalvoTurno("TRASPASOS", "traMsConsulta", "traEaConsulta", "traMsSolicitud", "traMsSurtir", "traMsRecepcion", "traEaSurtir")
                                                                              If denegado IsNot Nothing Then Return denegado
                                                                              ' Marking the transfer as printed and answering
                                                                              ' whether it was a reprint happen in one call. The
                                                                              ' value returned is therefore whatever
                                                                              ' TicketTraspasosServerPos reports at the moment of
                                                                              ' marking.
                                                                              Dim esReimpresion = TicketTraspasosServerPos.MarcarImpresoYObtenerSiEsReimpresion(documentoId)
                                                                              Return Results.Ok(New BooleanResponseDTO With {.Valor = esReimpresion})
                                                                          End Function)

    End Sub

    ''' <summary>
    ''' Shared by the server-print handlers that need no extra steps. The text arrives as a Func, so
    ''' it is built inside the Try and a build failure returns a 400 just like a print failure.
    ''' Example: ConstruirTextoArqueoCaja throwing for an unknown id yields an ErrorResponseDTO
    ''' carrying its message.
    ''' </summary>
    Private Function ImprimirEnServidor(construirTexto As Func(Of String), cajaId As Integer?) As IResult
        Try
            ' The builder runs exactly once, right before printing. No barcode, QR or drawer flag
            ' is ever passed from this helper.
            ImpresionTicketServerPos.Imprimir(construirTexto(), cajaId, Nothing, Nothing, False, False)
            Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Ticket enviado a la impresora."})
        Catch ex As Exception
            ' Every failure comes back as a 400 with the raw exception message; there is no
            ' separate 404 for a missing document.
            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
        End Try
    End Function

    'Un solo ticket para todos los documentos de cobranza. El ticket expone montos y saldos, así que
    'quien lo vea debe tener permiso en la captura de cobranza, en alguno de los procesos que lo
    'imprimen o bien en el punto de venta.
    Private Function DenegadoReciboCobranza() As IResult
        ' Fifteen permission names covering cobranza capture, payables, anticipos, bonificaciones,
        ' cargos, returned cheques, account statements, the caja collection screens and posVenta.
        ' The result goes back to the caller unchanged, and imprimir-texto and imprimir-pdf use it
        ' as the first step of their chained checks.
        Return PermisosApi.Denegado("cxcCobranza", "cxpPago", "cxcAnticipo", "cxpAnticipo",
                                    "cxcBonificacion", "cxpBonificacion", "cxcCargo",
                                    "cxpCargo", "cxcChequeDevuelto", "cxpChequeDevuelto",
                                    "cxcEstadoCuenta", "cxpEstadoCuenta",
                                    "posCajaCobros", "posCajaPagoProveedores", "posVenta")
    End Function

End Module
End Namespace
