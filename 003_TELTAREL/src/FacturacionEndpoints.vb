Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Routing

Namespace TELTAREL
''' <summary>Endpoints REST de la facturacion electronica — propiedad de Facturacion.</summary>
Public Module FacturacionEndpoints

    ''' <summary>Operacion del mecanismo de autorizacion por ficha para cancelar
    ''' un CFDI ya timbrado ante el SAT (una vez cancelado, tratar de recuperarlo
    ''' es proceso).</summary>
    Public Const OperacionCancelarCfdi As String = "CANCELAR_CFDI"

    ''' <summary>
    ''' Registers every invoicing, integrity and CP catalogue route on the app. Most handlers follow
    ''' the same order: permission check, then the body's user id matched against the session, then
    ''' the work inside Try. Any exception in the Try becomes a 400 carrying only its message.
    ''' </summary>
    Public Sub Mapear(ByVal app As WebApplication)
        app.MapGet("/api/facturacion/aviso-sin-timbrar", Function()
            ' A session user id of 0 means no logged-in user. This route reads the user from the
            ' session, not from a body, so it has no UsuarioNoCoincide step.
            If Sesion.UsuarioActualID = 0 Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Sesion invalida: no hay usuario."})
            Try
                Return Results.Ok(FacturacionElectronicaPos.AvisoSinTimbrar(Sesion.UsuarioActualID))
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        app.MapPost("/api/facturacion/timbrar", Function(req As TimbrarDocumentoRequestDTO)
            ' The permission check runs before the user match, so a denied caller gets the
            ' permission error even when the user id would also fail. With no body, document 0 is
            ' checked.
            Dim denegado = PermisosApi.DenegadoFacturarDesdeCaja(If(req Is Nothing, 0L, req.DocumentoId), "fisFacturarCapturados")
            If denegado IsNot Nothing Then Return denegado
            ' Rejects a body whose UsuarioId is not the session user; otherwise a caller could
            ' stamp on another user's behalf.
            Dim noCoincide = PermisosApi.UsuarioNoCoincide(If(req Is Nothing, 0, req.UsuarioId))
            If noCoincide IsNot Nothing Then Return noCoincide
            Try
                ' El usuario puede cambiar el uso de CFDI, la forma y el metodo
                ' de pago de la factura antes de timbrarla: se guardan de un solo
                ' tiro en el documento antes de timbrar.
                If Not String.IsNullOrWhiteSpace(req.UsoCfdi) Then
                    ' Uso de CFDI, then forma/metodo de pago, are saved before TimbrarDocumento so
                    ' the stamped CFDI carries them. A blank field leaves the stored value as it
                    ' is.
                    FacturacionElectronicaPos.CambiarUsoCfdi(req.DocumentoId, req.UsoCfdi, req.UsuarioId)
                End If
                ' Either field being non-blank triggers the save; the other one is passed through
                ' even when blank.
                If Not String.IsNullOrWhiteSpace(req.FormaPago) OrElse
                   Not String.IsNullOrWhiteSpace(req.MetodoPago) Then
                    FacturacionElectronicaPos.CambiarFormaMetodoPago(
                        req.DocumentoId, req.FormaPago, req.MetodoPago, req.UsuarioId)
                End If
                ' TimbrarDocumento ya no trona excepcion por un rechazo del
                ' proveedor (un supervisor podria autorizarlo y reintentar), pero
                ' si por una falla tecnica; el endpoint los traduce: el rechazo
                ' sale 200 con su mensaje, la falla 400 para que el cliente
                ' ofrezca reintentar.
                Return Results.Ok(FacturacionElectronicaPos.TimbrarDocumento(req.DocumentoId, req.UsuarioId))
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' Cambia el uso de CFDI de un documento todavia sin timbrar.
        app.MapPost("/api/facturacion/{documentoId}/uso-cfdi", Function(ByVal documentoId As Long, req As CambiarUsoCfdiRequestDTO)
            ' Same pair of checks as timbrar: permission on this document first, then the body
            ' user against the session.
            Dim denegado = PermisosApi.DenegadoFacturarDesdeCaja(documentoId, "fisFacturarCapturados")
            If denegado IsNot Nothing Then Return denegado
            Dim noCoincide = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
            If noCoincide IsNot Nothing Then Return noCoincide
            Try
                ' Returns the uso as CambiarUsoCfdi gives it back, not the raw value from the
                ' request.
                Return Results.Ok(New CambiarUsoCfdiResponseDTO With {
                    .UsoCfdi = FacturacionElectronicaPos.CambiarUsoCfdi(documentoId, req.UsoCfdi, req.UsuarioId)})
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' Resumen de lo que va en el CFDI antes de timbrarlo: forma y metodo de
        ' pago, tipo de CFDI (ingreso/egreso), retenciones y si califica o ya fue
        ' agrupado con otros tickets del mismo dia.
        app.MapGet("/api/facturacion/{documentoId:long}/resumen-timbrado", Function(ByVal documentoId As Long)
            Dim denegado = PermisosApi.DenegadoFacturarDesdeCaja(documentoId, "fisFacturarCapturados")
            If denegado IsNot Nothing Then Return denegado
            Try
                ' Read-only summary, so there is no body and no user match; only the document
                ' permission is checked.
                Return Results.Ok(FacturacionElectronicaPos.ResumenAntesDeTimbrar(documentoId))
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' Handoff del POS: la retencion que se captura en la caja (su
        ' elemento detallistas) ya genera el XML; aqui solo se procesa y se
        ' imprime: construir, sellar, guardar e imprimir el CFDI de retencion.
        app.MapPost("/api/facturacion/retencion-captura", Function(req As FacturacionElectronicaPos.RetencionCapturaRequestDTO)
            ' Same permissions as the capture screen's other routes (usos-cfdi, faltantes-fiscales).
            ' The request carries no user id, so there is no UsuarioNoCoincide step.
            Dim errorAlcance As IResult = PermisosApi.Denegado("fisFacturarCapturados", "fisFacturaDirecta", _
                "fisFacturaReferenciada", "posDocRemision", "posDocPedido", "posDocCotizacion", "posVenta")
            If errorAlcance IsNot Nothing Then Return errorAlcance
            Try
                ' Takes the whole capture request as is.
                Return Results.Ok(FacturacionElectronicaPos.RetencionDeCaptura(req))
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' El usuario puede cambiar la forma y el metodo de pago de la factura
        ' antes de timbrarla; se guarda en el documento antes de timbrar.
        app.MapPost("/api/facturacion/{documentoId:long}/forma-pago", Function(ByVal documentoId As Long, req As CambiarFormaPagoCfdiRequestDTO)
            Dim denegado = PermisosApi.DenegadoFacturarDesdeCaja(documentoId, "fisFacturarCapturados")
            If denegado IsNot Nothing Then Return denegado
            ' With no body the user id checked is 0.
            Dim noCoincide = PermisosApi.UsuarioNoCoincide(If(req Is Nothing, 0, req.UsuarioId))
            If noCoincide IsNot Nothing Then Return noCoincide
            Try
                ' The change is saved before the summary is read, so the response already reflects
                ' the new forma/metodo de pago.
                FacturacionElectronicaPos.CambiarFormaMetodoPago(
                    documentoId, req.FormaPago, req.MetodoPago, req.UsuarioId)
                ' Devuelve el resumen actualizado: la captura de retencion depende
                ' de la forma de pago y el cliente debe poder refrescarla al cambiarla.
                Return Results.Ok(FacturacionElectronicaPos.ResumenAntesDeTimbrar(documentoId))
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' Handoff Facturacion->Servidor: el Servidor agrupa tickets en CFDI globales
        ' y en facturas por ticket; el POS delega esa logica y la ejecucion del
        ' timbrado para no replicarlas.
        app.MapPost("/api/facturacion/factura-tickets", Function(req As FacturaTicketsRequestDTO)
            ' An empty or missing ticket list is rejected before any permission or database work.
            If req Is Nothing OrElse req.TicketIds Is Nothing OrElse req.TicketIds.Count = 0 Then
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "No hay tickets que facturar."})
            End If
            ' Every ticket is checked on its own. The first denied ticket ends the request, so
            ' nothing is invoiced unless all of them pass.
            For Each tId In req.TicketIds
                Dim den = PermisosApi.DenegadoFacturarDesdeCaja(tId, "fisFacturarCapturados")
                If den IsNot Nothing Then Return den
            Next
            ' The user match runs only after all tickets pass their permission check.
            Dim noCoincide = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
            If noCoincide IsNot Nothing Then Return noCoincide
            Try
                ' The full list goes in one call, so the grouping into global and per-client
                ' invoices is decided there, not here.
                Return Results.Ok(FacturacionElectronicaPos.FacturarTicketsJuntos(req.TicketIds, req.UsuarioId))
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' Vista previa de la factura agrupada de una seleccion de tickets: como se
        ' dividiria en lotes (global + por cliente + por cliente y forma de pago).
        app.MapPost("/api/facturacion/plan-tickets-juntos", Function(req As FacturaTicketsRequestDTO)
            ' Same empty-list rule as factura-tickets, so the preview and the real invoicing
            ' reject the same input.
            If req Is Nothing OrElse req.TicketIds Is Nothing OrElse req.TicketIds.Count = 0 Then
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "No hay tickets que facturar."})
            End If
            For Each tId In req.TicketIds
                Dim den = PermisosApi.DenegadoFacturarDesdeCaja(tId, "fisFacturarCapturados")
                If den IsNot Nothing Then Return den
            Next
            ' The plan only previews the split and takes no user id, so there is no
            ' UsuarioNoCoincide here.
            Try
                Return Results.Ok(FacturacionElectronicaPos.PlanearFacturasDeTickets(req.TicketIds))
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' Facturacion de un ticket grande por partes: las formas de pago que
        ' cubren el total se facturan juntas (global + por cliente) y la forma
        ' mixta que completa el monto con el resto con al menos Art/Dep.
        app.MapGet("/api/facturacion/ticket/{id:long}/proponer-partes", Function(ByVal id As Long)
            Dim denegadoP = PermisosApi.DenegadoFacturarDesdeCaja(id, "fisFacturarCapturados")
            If denegadoP IsNot Nothing Then Return denegadoP
            Try
                ' Proposes the parts only; nothing is stamped. The stamping is done by
                ' facturar-en-partes.
                Return Results.Ok(FacturacionElectronicaPos.ProponerPartesTicket(id))
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' Limite de efectivo para facturar un ticket (parametro del servidor): sin
        ' limite se devuelve 0; una forma de pago en efectivo mayor obliga a
        ' facturarla en partes.
        app.MapGet("/api/facturacion/limite-efectivo", Function()
            ' Decimal.MaxValue from LimiteEfectivoFactura means no limit.
            Dim limit = FacturacionElectronicaPos.LimiteEfectivoFactura()
            ' The client receives 0 for "no limit", so a response of 0 must not be read as a limit
            ' of zero pesos.
            Return Results.Ok(New LimiteEfectivoFacturaDTO With {
                .Limite = If(limit = Decimal.MaxValue, 0D, limit)})
        End Function)

        app.MapPost("/api/facturacion/ticket/{id:long}/facturar-en-partes", Function(ByVal id As Long, req As FacturaTicketsRequestDTO)
            ' The ticket id comes from the route; the body is used only for the user id, which is
            ' 0 when there is no body.
            Dim denegadoR = PermisosApi.DenegadoFacturarDesdeCaja(id, "fisFacturarCapturados")
            If denegadoR IsNot Nothing Then Return denegadoR
            Dim noCoincide = PermisosApi.UsuarioNoCoincide(If(req Is Nothing, 0, req.UsuarioId))
            If noCoincide IsNot Nothing Then Return noCoincide
            Try
                Return Results.Ok(FacturacionElectronicaPos.FacturarTicketEnPartes(id, req.UsuarioId))
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' Handoff Facturacion->Caja: el POS consulta que tickets quedaron por
        ' facturar (la disponibilidad para pedir factura ya vive en el Servidor).
        app.MapPost("/api/facturacion/sin-facturar", Function(ids As List(Of Long))
            ' Either permission is enough to list unfactured tickets; the denial names
            ' fisFacturarCapturados.
            If Not Sesion.TienePermiso("fisFacturarCapturados") AndAlso Not Sesion.TienePermiso("posVenta") _
               Then Return PermisosApi.Denegado("fisFacturarCapturados")
            Try
                Return Results.Ok(DataTableJson.AJson(FacturacionElectronicaPos.SinFacturarDe(ids)))
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' Tickets preparados para el modulo de facturacion (sin cobros ni AR-BD): el
        ' POS los toma para facturar, individual o juntos, y tambien los de caja.
        ' Los de caja (facturar desde la caja, con alcance a la caja/sucursal) no
        ' llevan folio/fecha (los toma desde la caja hasta que cierra) ni forma de
        ' pago; en esos el cliente se fija por el proveedor asignado (prealcance
        ' hasta la caja) y la forma de pago por el alcance de la caja.
        app.MapGet("/api/facturacion/tickets", Function(sucursalId As Integer, desde As DateTime, hasta As DateTime, folio As Long?, facturadas As Boolean?, caja As String, clienteId As Integer?, monto As Decimal?, pendientes As Boolean?)
            Dim errorAlcance As IResult = Nothing
            ' The scope comes back as the return value and any denial through errorAlcance, so the
            ' error must be checked before maxima is used.
            Dim maxima = PermisosApi.AlcanceFacturarTickets(errorAlcance)
            If errorAlcance IsNot Nothing Then Return errorAlcance
            Try
                ' Missing filters fall back to neutral values: folio 0, caja "", cliente 0, monto
                ' 0, and both flags False.
                Return Results.Ok(DataTableJson.AJson(FacturacionElectronicaPos.BuscarTicketsParaFacturar(sucursalId, desde, hasta, If(folio, 0L), maxima, If(facturadas, False), If(caja, ""), If(clienteId, 0), If(monto, 0D), If(pendientes, False))))
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' Cambio del cliente de un documento por facturar (el que finalmente se
        ' facturara); el arrastre al resto de partidas va del lado del cliente.
        app.MapPost("/api/facturacion/{documentoId}/cliente", Function(ByVal documentoId As Long, req As CambiarClienteDocumentoRequestDTO)
            ' The document id comes from the route. Only this document's cliente changes; carrying
            ' the change to other lines is left to the caller.
            Dim denegado = PermisosApi.DenegadoFacturarDesdeCaja(documentoId, "fisFacturarCapturados")
            If denegado IsNot Nothing Then Return denegado
            Dim noCoincide = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
            If noCoincide IsNot Nothing Then Return noCoincide
            Try
                Return Results.Ok(New CambiarClienteDocumentoResponseDTO With {
                    .Cliente = FacturacionElectronicaPos.CambiarClienteDocumento(documentoId, req.ClienteId, req.UsuarioId)})
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' Verifica que un cliente pueda recibir las partidas seleccionadas en una
        ' factura conjunta: por cada clave SAT, la mas especifica entre las
        ' registradas por ese cliente para el articulo y sus categorias; falla si
        ' hay articulos sin clave fiscal o claves contradictorias. El cliente lo
        ' llama tambien para previsualizar la misma informacion sin bloquear.
        app.MapGet("/api/facturacion/faltantes-fiscales",
            Function(clienteId As Integer?, articulos As String)
                ' The permission check happens before any parsing, so a denied caller never
                ' reaches FaltantesFiscales.
                Dim errorAlcance As IResult = PermisosApi.Denegado("fisFacturarCapturados", "fisFacturaDirecta", _
                "fisFacturaReferenciada", "posDocRemision", "posDocPedido", "posDocCotizacion", "posVenta")
                If errorAlcance IsNot Nothing Then Return errorAlcance
                Try
                    Dim ids As New List(Of Integer)
                    ' A null articulos list parses to an empty list. Tokens that are not integers
                    ' are skipped without error, and duplicates are kept: "12, 7,,x,7" gives 12,
                    ' 7, 7.
                    For Each token In (If(articulos, "")).Split(","c)
                        Dim id As Integer
                        If Integer.TryParse(token.Trim, id) Then ids.Add(id)
                    Next
                    Return Results.Ok(FacturacionElectronicaPos.FaltantesFiscales(
                        clienteId.GetValueOrDefault, ids))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Usos de CFDI del catalogo SAT a mostrar: los ya usados por el cliente
        ' (o el de Publico en General) mas el que en su dia se considero
        ' pertinente. Columnas "clave" y "uso".
        app.MapGet("/api/facturacion/usos-cfdi", Function(clienteId As Integer?)
            Dim errorAlcance As IResult = PermisosApi.Denegado("fisFacturarCapturados", "fisFacturaDirecta", _
                "fisFacturaReferenciada", "posDocRemision", "posDocPedido", "posDocCotizacion", "posVenta")
            If errorAlcance IsNot Nothing Then Return errorAlcance
            Try
                ' The nullable clienteId is passed through unchanged; the no-client case is left
                ' to ObtenerUsosCfdi.
                Return Results.Ok(DataTableJson.AJson(FacturacionElectronicaPos.ObtenerUsosCfdi(clienteId)))
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' Documentos por facturar para el modulo de facturacion: remisiones y pedidos
        ' cerrados (no cobrados) sin CFDI emitido en un periodo. Permiso fisFacturarCapturados.
        app.MapGet("/api/facturacion/documentos-por-facturar", Function(sucursalId As Integer?, desde As DateTime, hasta As DateTime)
            Dim denegado = PermisosApi.Denegado("fisFacturarCapturados")
            If denegado IsNot Nothing Then Return denegado
            ' This route has no Try, so an exception here is not turned into a 400 with its
            ' message as it is elsewhere. The last argument is always Nothing from this route.
            Return Results.Ok(DataTableJson.AJson(FacturacionElectronicaPos.ObtenerDocumentosPorFacturar(sucursalId, desde, hasta, Nothing)))
        End Function)

        ' Historial fiscal de un documento (que se hizo con el y cuando): alimenta
        ' la columna de "integridad" del modulo de facturacion. Permiso fisConsultaCfdi.
        app.MapGet("/api/facturacion/historial/{id}", Function(id As Long)
            Dim denegado = PermisosApi.Denegado("fisConsultaCfdi")
            If denegado IsNot Nothing Then Return denegado
            Try
                ' The id is used as is to read the fiscal history; there is no per-document scope
                ' check, only fisConsultaCfdi.
                Return Results.Ok(DataTableJson.AJson(IntegridadModulosPos.ObtenerHistorialFiscal(id)))
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' Integridad del sistema: documentos con menos/mas de 25 caracteres en los
        ' campos del proceso (cliente, vendedor, etc.) y documentos mal timbrados con
        ' los modulos en que se hicieron; desglose por modulo del periodo. Permiso
        ' fisConsultaCfdi.
        app.MapGet("/api/integridad/verificar", Function(desde As DateTime, hasta As DateTime)
            Dim denegado = PermisosApi.Denegado("fisConsultaCfdi")
            If denegado IsNot Nothing Then Return denegado
            Try
                Return Results.Ok(DataTableJson.AJson(IntegridadModulosPos.Verificar(desde, hasta)))
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        app.MapGet("/api/integridad/resumen", Function(desde As DateTime, hasta As DateTime)
            Dim denegado = PermisosApi.Denegado("fisConsultaCfdi")
            If denegado IsNot Nothing Then Return denegado
            Try
                Return Results.Ok(DataTableJson.AJson(IntegridadModulosPos.ResumenPorModulo(desde, hasta)))
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' Anticipos no facturados, que aun no llevan CFDI, para el modulo de
        ' facturacion: estos si se disparan al guardar el anticipo. Permiso
        ' fisAnticipoCfdi.
        app.MapGet("/api/facturacion/anticipos-sin-cfdi", Function(desde As DateTime, hasta As DateTime)
            Dim denegado = PermisosApi.Denegado("fisAnticipoCfdi")
            If denegado IsNot Nothing Then Return denegado
            ' Also has no Try, so errors from ObtenerAnticiposSinCfdi do not come back as an
            ' ErrorResponseDTO.
            Return Results.Ok(DataTableJson.AJson(AnticipoFiscalPos.ObtenerAnticiposSinCfdi(desde, hasta)))
        End Function)

        ' CFDI por anticipo: emite el comprobante de ingreso por el anticipo
        ' todavia no facturado, individual o masivamente. Permiso fisAnticipoCfdi.
        app.MapPost("/api/facturacion/anticipo/cfdi", Function(req As TimbrarDocumentoRequestDTO)
            Dim denegado = PermisosApi.Denegado("fisAnticipoCfdi")
            If denegado IsNot Nothing Then Return denegado
            ' Anticipo CFDIs require the body user to be the session user, like every other
            ' stamping route.
            Dim noCoincide = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
            If noCoincide IsNot Nothing Then Return noCoincide
            Try
                ' The response carries the id of the new CFDI, not the anticipo's DocumentoId that
                ' was sent.
                Dim cfdiId = AnticipoFiscalPos.GenerarCfdiDeAnticipo(req.DocumentoId, req.UsuarioId)
                Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = cfdiId})
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' Egreso por la aplicacion de anticipos: emite de un jalon el CFDI de
        ' egreso que vincula los anticipos aplicados a la remision o pedido,
        ' y que resta su importe a lo que queda por facturar. Permiso fisAnticipoCfdi.
        app.MapPost("/api/facturacion/anticipo/egreso", Function(req As TimbrarDocumentoRequestDTO)
            Dim denegado = PermisosApi.Denegado("fisAnticipoCfdi")
            If denegado IsNot Nothing Then Return denegado
            Dim noCoincide = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
            If noCoincide IsNot Nothing Then Return noCoincide
            Try
                ' Same shape as anticipo/cfdi; the response carries the id of the egreso CFDI that
                ' was created.
                Dim cfdiId = AnticipoFiscalPos.GenerarEgresoDeAnticipoAplicado(req.DocumentoId, req.UsuarioId)
                Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = cfdiId})
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' Cobros por complementar con pago para el modulo de facturacion: los cobros
        ' (cont_doctos) que no han generado uno, agrupados por CFDI de origen. Solo
        ' se listan; el complemento de pago ya se emite desde el modulo de cobranza.
        ' Permiso fisComplementosPago.
        app.MapGet("/api/facturacion/cobros-por-complementar-pago", Function(sucursalId As Integer?, desde As DateTime, hasta As DateTime)
            Dim denegado = PermisosApi.Denegado("fisComplementosPago")
            If denegado IsNot Nothing Then Return denegado
            ' Listing only, with no Try; an exception is not converted to a 400.
            Return Results.Ok(DataTableJson.AJson(FacturacionElectronicaPos.ObtenerCobrosPorComplementarPago(sucursalId, desde, hasta)))
        End Function)

        ' Consulta de CFDI para el modulo de facturacion: documentos facturables del
        ' periodo con el estatus fiscal del CFDI. Permiso fisConsultaCfdi.
        app.MapGet("/api/facturacion/consulta-cfdi", Function(sucursalId As Integer?, estatus As String, desde As DateTime, hasta As DateTime)
            Dim denegado = PermisosApi.Denegado("fisConsultaCfdi")
            If denegado IsNot Nothing Then Return denegado
            Return Results.Ok(DataTableJson.AJson(FacturacionElectronicaPos.ObtenerConsultaCfdi(sucursalId, estatus, desde, hasta, Nothing)))
        End Function)

        ' Panel del modulo de facturacion: documentos por facturar, timbrados,
        ' cobros por complementar, anticipos por facturar y por aplicar, notas
        ' de credito por facturar y devoluciones, con el estado que les
        ' corresponde.
        ' Permisos fisConsultaCfdi / fisFacturarCapturados (abre el modulo).
        app.MapGet("/api/facturacion/panel", Function(sucursalId As Integer?, estado As String,
            desde As DateTime, hasta As DateTime, ticketsSinPedir As Boolean?,
            cajaId As Integer?, cobros As Boolean?)
            ' Quien solo puede facturar capturados (sin el alcance
            ' general de consulta) entra a su turno - documentos con la forma
            ' de pago alcanzable por la caja del turno; abre desde su forma de
            ' pago, su caja y su sucursal.
            Dim errorAlcance As IResult = PermisosApi.Denegado("fisConsultaCfdi", "fisFacturarCapturados")
            ' Both flags are read before the fallback below, because the fallback overwrites them.
            Dim puedeCapturados As Boolean = Sesion.TienePermiso("fisFacturarCapturados")
            Dim puedeTodos As Boolean = Sesion.TienePermiso("fisConsultaCfdi")
            Dim turno As CajaSesionDTO = Nothing
            ' Callers without the module permissions can still enter through their shift. They
            ' need posVenta, an open shift with a caja, and that caja must have FACTURAR assigned
            ' in the principal branch. Anything less returns the original denial.
            If errorAlcance IsNot Nothing Then
                ' TurnoDelUsuario is only asked for when the user has posVenta.
                turno = If(Sesion.TienePermiso("posVenta"), PermisosApi.TurnoDelUsuario(), Nothing)
                If turno Is Nothing OrElse Not turno.CajaId.HasValue OrElse
                   Not PermisosApi.CajaTieneAsignada(Sesion.SucursalPrincipalID, turno.Id, "FACTURAR") Then
                    Return errorAlcance
                End If
                ' The client's cajaId and sucursalId are overwritten with the shift's caja and the
                ' session's principal branch, so a shift user cannot look at another caja or
                ' branch.
                cajaId = turno.CajaId.Value
                sucursalId = Sesion.SucursalPrincipalID
                ' Both flags are forced True here, because in this path the scope is limited by
                ' caja and branch instead.
                puedeCapturados = True
                puedeTodos = True
            End If
            Try
                ' Missing ticketsSinPedir and cobros default to False.
                Return Results.Ok(DataTableJson.AJson(PanelFacturasPos.Obtener(sucursalId, estado, desde, hasta, puedeCapturados, puedeTodos, If(ticketsSinPedir, False), cajaId, If(cobros, False))))
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' Factura global desde el modulo de facturacion: agrupa los tickets de un
        ' periodo y los timbra como un unico CFDI (comprobante global). Permiso fisFacturaGlobal.
        app.MapPost("/api/facturacion/factura-global", Function(req As GenerarFacturaGlobalRequestDTO)
            Dim denegado = PermisosApi.Denegado("fisFacturaGlobal")
            If denegado IsNot Nothing Then Return denegado
            Dim noCoincide = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
            If noCoincide IsNot Nothing Then Return noCoincide
            Try
                ' The whole TicketIds list goes to GenerarFacturaGlobal; unlike factura-tickets,
                ' there is no per-ticket permission check or empty-list check here.
                Dim docId = FacturacionElectronicaPos.GenerarFacturaGlobal(req.TicketIds, req.UsuarioId)
                Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = docId})
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' Cancelar un CFDI ya timbrado ante el SAT — requiere autorizacion por
        ' ficha de un supervisor/administrador: una vez cancelado (y con el
        ' White List en SCF de por medio) recuperarlo es un proceso largo. Es la
        ' operacion CANCELAR_CFDI del mecanismo de autorizacion POS; el
        ' servidor valida la ficha antes de gastar el folio.
        app.MapPost("/api/facturacion/cancelar", Function(req As CancelarCfdiRequestDTO)
            Dim denegado = PermisosApi.Denegado("fisCancelarCfdi")
            If denegado IsNot Nothing Then Return denegado
            Dim noCoincide = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
            If noCoincide IsNot Nothing Then Return noCoincide
            ' Authorization is either a ficha in the request or a server token already in the
            ' session. With neither, the request stops here before anything is sent to the SAT.
            ' The message is prefixed with the operation and document id, for example
            ' "CANCELAR_CFDI[123]: ...".
            If String.IsNullOrWhiteSpace(req.Ficha) AndAlso String.IsNullOrEmpty(Sesion.Actual.TokenServidor) Then
                Return Results.BadRequest(New ErrorResponseDTO With
                {.Mensaje = OperacionCancelarCfdi & "[" & req.DocumentoId & "]: cancelar la factura ante el SAT necesita la autorizacion de un supervisor (el supervisor puede firmar la suya)."})
            End If
            Try
                ' The ficha is consumed for this user, operation, table ven_documentos and
                ' document id before the cancellation. If the call throws, CancelarCfdi is never
                ' reached.
                FichasAutorizacionPos.ConsumirOFallar(req.Ficha, req.UsuarioId, OperacionCancelarCfdi, "ven_documentos", req.DocumentoId.ToString)
                Return Results.Ok(FacturacionElectronicaPos.CancelarCfdi(req.DocumentoId, req.Motivo, req.UsuarioId, req.UuidSustitucion))
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' Cancelar el CFDI y sacar el documento de la caja, donde se borra, de
        ' un jalon: la pantalla "Facturas activas" se lo manda a posVentaCancelar
        ' (el listado del POS no filtra por el alcance "Facturadas"). Necesita
        ' autorizacion: entra por el mecanismo de fichas del POS; si no trae
        ' ficha, vale el token del servidor (un supervisor ya validado alla la
        ' respalda).
        app.MapPost("/api/facturacion/cancelar-ticket-y-factura", Function(req As CancelarCfdiRequestDTO)
            Dim denegado = PermisosApi.Denegado("fisCancelarCfdi")
            If denegado IsNot Nothing Then Return denegado
            ' Cancelling the ticket as well needs both fisCancelarCfdi and posVentaCancelar.
            denegado = PermisosApi.Denegado("posVentaCancelar")
            If denegado IsNot Nothing Then Return denegado
            Dim noCoincide = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
            If noCoincide IsNot Nothing Then Return noCoincide
            If String.IsNullOrWhiteSpace(req.Ficha) AndAlso String.IsNullOrEmpty(Sesion.Actual.TokenServidor) Then
                Return Results.BadRequest(New ErrorResponseDTO With
                {.Mensaje = OperacionCancelarCfdi & "[" & req.DocumentoId & "]: cancelar la factura y el ticket necesita la autorizacion de un supervisor (el supervisor puede firmar la suya)."})
            End If
            Try
                ' Same ficha binding as cancelar: operation CANCELAR_CFDI, table ven_documentos,
                ' and this document id.
                FichasAutorizacionPos.ConsumirOFallar(req.Ficha, req.UsuarioId, OperacionCancelarCfdi, "ven_documentos", req.DocumentoId.ToString)
                Return Results.Ok(FacturacionElectronicaPos.CancelarTicketYFactura(
                    req.DocumentoId, req.Motivo, req.UsuarioId, req.UuidSustitucion))
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' Sustituir un comprobante ya timbrado ante el SAT (operacion
        ' "sustitucion" del PAC): cancela el CFDI por sustituicion y queda listo
        ' para que el Servidor cree su reemplazo con las correcciones. Las
        ' observaciones por partida y la correccion de curso hacia el PAC solo
        ' se aceptan cuando se cancela un CFDI de origen. Requiere autorizacion
        ' por ficha del supervisor (misma logica de cancelar).
        app.MapPost("/api/facturacion/sustituir", Function(req As CancelarCfdiRequestDTO)
            Dim denegado = PermisosApi.Denegado("fisCancelarCfdi")
            If denegado IsNot Nothing Then Return denegado
            Dim noCoincide = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
            If noCoincide IsNot Nothing Then Return noCoincide
            ' Substitution uses the same ficha rule and the same CANCELAR_CFDI operation as
            ' cancelling, because it also cancels the previous CFDI.
            If String.IsNullOrWhiteSpace(req.Ficha) AndAlso String.IsNullOrEmpty(Sesion.Actual.TokenServidor) Then
                Return Results.BadRequest(New ErrorResponseDTO With
                {.Mensaje = OperacionCancelarCfdi & "[" & req.DocumentoId & "]: sustituir la factura cancela la anterior ante el SAT y necesita la autorizacion de un supervisor."})
            End If
            Try
                ' The ficha is consumed before either branch below, so both paths need a valid
                ' authorization.
                FichasAutorizacionPos.ConsumirOFallar(req.Ficha, req.UsuarioId, OperacionCancelarCfdi, "ven_documentos", req.DocumentoId.ToString)
                ' With no replacement UUID the substitution is prepared using the line
                ' observations and the correction. With a UUID, CancelarCfdiSustituido runs
                ' instead, and the observations and correction are not used.
                If String.IsNullOrWhiteSpace(req.UuidSustitucion) Then
                    Return Results.Ok(FacturacionElectronicaPos.SustituirCfdi(
                        req.DocumentoId, req.UsuarioId, req.ObservacionesPartidas, req.Correccion))
                End If
                Return Results.Ok(FacturacionElectronicaPos.CancelarCfdiSustituido(
                    req.DocumentoId, req.UuidSustitucion, req.UsuarioId))
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' Vista previa del CFDI antes de mandarlo timbrar: lo que viajaria
        ' resuelto (CP y regimen del emisor y receptor, uso, metodos) y el
        ' desglose de la captura, para curar los datos en el ERP si algo sale
        ' incorrecto. sustituir=true la construye para la sustitucion.
        app.MapGet("/api/facturacion/{documentoId}/previa-cfdi", Function(documentoId As Long, sustituir As Boolean?)
            ' The sustituir flag selects the permission: fisCancelarCfdi for a substitution
            ' preview, fisFacturarCapturados otherwise. A missing flag counts as False.
            Dim errorAlcance As IResult = PermisosApi.Denegado(If(sustituir.GetValueOrDefault, "fisCancelarCfdi", "fisFacturarCapturados"))
            If errorAlcance IsNot Nothing Then Return errorAlcance
            Try
                ' The GET preview never sends observations or corrections; only the POST form
                ' below carries them.
                Return Results.Ok(FacturacionElectronicaPos.PreviaCfdi(documentoId, Sesion.UsuarioActualID, sustituir.GetValueOrDefault, Nothing, Nothing))
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' Previa del CFDI de sustitucion con las correcciones a aplicar (de la
        ' pantalla de confirmacion de sustitucion): solo datos de la factura
        ' corregidos, a pedido del SAT; no toca la facturacion global.
        app.MapPost("/api/facturacion/{documentoId}/previa-cfdi",
            Function(documentoId As Long, req As PreviaCfdiRequestDTO)
                ' A missing body is treated as a normal preview with no substitution and no
                ' corrections.
                Dim sust As Boolean = req IsNot Nothing AndAlso req.Sustituir
                Dim errorAlcance As IResult = PermisosApi.Denegado(If(sust, "fisCancelarCfdi", "fisFacturarCapturados"))
                If errorAlcance IsNot Nothing Then Return errorAlcance
                Try
                    Return Results.Ok(FacturacionElectronicaPos.PreviaCfdi(documentoId, Sesion.UsuarioActualID, sust, If(req Is Nothing, Nothing, req.ObservacionesPartidas), If(req Is Nothing, Nothing, req.Correccion)))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Estatus de una cancelacion SAT en curso (Pendiente / Consentimiento /
        ' Cancelado / Rechazado): el POS abre el ticket y revisa (o refresca)
        ' si ya se cancelo, para sacarlo de la caja. Consultarlo al PAC le tarda
        ' al SAT hasta unos minutos; si sigue pendiente, el SAT toma una
        ' decision mas tarde.
        app.MapGet("/api/facturacion/{documentoId}/estatus-cancelacion", Function(documentoId As Long)
            Dim denegado = PermisosApi.Denegado("fisCancelarCfdi")
            If denegado IsNot Nothing Then Return denegado
            Try
                Return Results.Ok(FacturacionElectronicaPos.VerificarEstatusCancelacion(documentoId))
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' Carga un CSD directo a Facturama (sin pasar por SCF) y reporta si ya
        ' esta activo o si Facturama aun lo procesa; el cliente reintenta manualmente.
        app.MapPost("/api/facturacion/cargar-csd", Function(req As CargarCsdRequestDTO)
            Dim denegado = PermisosApi.Denegado("fisCertificadoSello")
            If denegado IsNot Nothing Then Return denegado
            ' No user match and no Try: the key password travels in the body, and an exception is
            ' not converted into an ErrorResponseDTO.
            Return Results.Ok(FacturacionElectronicaPos.CargarCsdFacturama(
                req.EmpresaId, req.CertificadoBase64, req.LlaveBase64, req.ContrasenaLlave))
        End Function)

        ' Generar la REP de un "cobro por complementar con pago" y timbrarla.
        app.MapPost("/api/facturacion/timbrar-complemento-pago", Function(req As TimbrarComplementoPagoRequestDTO)
            Dim denegado = PermisosApi.Denegado("fisComplementosPago")
            If denegado IsNot Nothing Then Return denegado
            Dim noCoincide = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
            If noCoincide IsNot Nothing Then Return noCoincide
            Try
                ' The cobro document id is the input; the REP is generated and stamped in the same
                ' call.
                Return Results.Ok(FacturacionElectronicaPos.TimbrarComplementoPago(req.DocumentoCobroId, req.UsuarioId))
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' Impresion del CFDI: descarga el PDF ya generado y formateado por el
        ' proveedor (requiere timbrado previo), o, en formato "TICKET", el PDF
        ' armado a la medida de la impresora de tickets (UI.ImpresionTicket) a
        ' partir del comprobante y la impresion de Especificaciones de Ventas.
        app.MapGet("/api/facturacion/{documentoId}/cfdi-pdf", Function(documentoId As Long, formato As String)
            ' Passes two permission names along with the document, unlike the stamping routes,
            ' which pass only fisFacturarCapturados.
            Dim denegado = PermisosApi.DenegadoFacturarDesdeCaja(documentoId, "fisConsultaCfdi", "fisFacturarCapturados")
            If denegado IsNot Nothing Then Return denegado
            ' Only the value returned by FormatoFacturaPos.Normalizar is compared against TICKET,
            ' so casing or spelling of the query string does not have to match exactly.
            If FormatoFacturaPos.Normalizar(formato) = "TICKET" Then
                Try
                    Dim pdfTicket = GenerarTicketCfdi.PdfParaDocumento(documentoId)
                    ' A null or empty PDF is reported as 404, not as an empty file.
                    If pdfTicket Is Nothing OrElse pdfTicket.Length = 0 Then Return Results.NotFound()
                    ' File name example: document 123 downloads as "CFDI-123-ticket.pdf".
                    Return Results.File(pdfTicket, "application/pdf", "CFDI-" & documentoId & "-ticket.pdf")
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "No se pudo armar el ticket de la factura: " & ex.Message})
                End Try
            End If
            ' The provider PDF path has no Try, so a failure here is not turned into a 400 with a
            ' message.
            Dim pdf = FacturacionElectronicaPos.ObtenerCfdiPdf(documentoId)
            If pdf Is Nothing OrElse pdf.Length = 0 Then Return Results.NotFound()
            Return Results.File(pdf, "application/pdf", "CFDI-" & documentoId & ".pdf")
        End Function)

        ' Formato de impresion sugerido para el CFDI (nombre + tamano); el
        ' cliente lo marca en la ventana de formatos (lo resalta en la fila
        ' del proveedor, lo selecciona por defecto o lo ofrece en la emision).
        ' La caja deja su tamano de hoja como preferencia local, no aqui.
        app.MapGet("/api/facturacion/{documentoId}/formato-impresion", Function(documentoId As Long, cajaId As Integer?)
            Dim denegado = PermisosApi.DenegadoFacturarDesdeCaja(documentoId, "fisConsultaCfdi", "fisFacturarCapturados")
            If denegado IsNot Nothing Then Return denegado
            Try
                ' cajaId is optional and is passed as it comes; the suggestion also depends on the
                ' session user.
                Return Results.Ok(FormatoFacturaPos.SugeridoParaDocumento(documentoId, cajaId, Sesion.UsuarioActualID))
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' Datos de la impresion del ticket de la factura: ese ticket va formateado
        ' por el proveedor y el servidor lo manda a la impresora de tickets como el
        ' resto de la casa (no al navegador). cajaId opcional enruta a esa caja; sin
        ' el parametro vale la impresora default de la sucursal.
        app.MapGet("/api/facturacion/{documentoId}/cfdi-ticket", Function(documentoId As Long)
            Dim denegado = PermisosApi.DenegadoFacturarDesdeCaja(documentoId, "fisConsultaCfdi", "fisFacturarCapturados")
            If denegado IsNot Nothing Then Return denegado
            Try
                Dim datos = GenerarTicketCfdi.TextoParaDocumento(documentoId)
                ' Nothing from TextoParaDocumento means there is nothing printable, and it maps to
                ' 404.
                If datos Is Nothing Then Return Results.NotFound()
                Return Results.Ok(datos)
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        app.MapPost("/api/facturacion/{documentoId}/imprimir-ticket", Function(documentoId As Long, cajaId As Integer?)
            Dim denegado = PermisosApi.DenegadoFacturarDesdeCaja(documentoId, "fisConsultaCfdi", "fisFacturarCapturados")
            If denegado IsNot Nothing Then Return denegado
            Try
                Dim datos = GenerarTicketCfdi.TextoParaDocumento(documentoId)
                If datos Is Nothing Then Return Results.NotFound()
                ' The ticket is printed first and the print is recorded afterwards. A failure
                ' while recording is swallowed, so a ticket that did print still reports success.
                ImpresionTicketServerPos.Imprimir(datos.Texto, cajaId, Nothing, datos.Qr, False, True)
                Try
                    ' The origin label records the caja when one was given, for example "servidor
                    ' (caja 4)", or just "servidor" otherwise.
                    ImpresionesCfdiPos.Registrar(documentoId, "TICKET", Sesion.UsuarioActualID, Sesion.LoginActual,
                        If(cajaId.HasValue, "servidor (caja " & cajaId.Value & ")", "servidor"))
                Catch
                End Try
                Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Factura enviada a la impresora de tickets."})
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' Imprime la factura (el PDF que arma el proveedor) en carta, por la
        ' impresora de hojas del lado del servidor. probar=true no imprime: solo
        ' reporta cuantas paginas tiene (que el tamano de papel coincida).
        app.MapPost("/api/facturacion/{documentoId}/imprimir-carta", Function(documentoId As Long, probar As Boolean?)
            Dim denegado = PermisosApi.DenegadoFacturarDesdeCaja(documentoId, "fisConsultaCfdi", "fisFacturarCapturados")
            If denegado IsNot Nothing Then Return denegado
            Try
                Dim pdf = FacturacionElectronicaPos.ObtenerCfdiPdf(documentoId)
                If pdf Is Nothing OrElse pdf.Length = 0 Then Return Results.NotFound()
                ' probar is passed through to ImprimirPdf, and a missing value counts as False.
                ' The page count comes back in both modes.
                Dim paginas As Integer = ImpresionHojasServerPos.ImprimirPdf("Factura " & documentoId, pdf, If(probar, False))
                ' Only a real print is recorded; a probar run leaves no print record.
                If Not probar.GetValueOrDefault Then
                    Try
                        ImpresionesCfdiPos.Registrar(documentoId, "CARTA", Sesion.UsuarioActualID, Sesion.LoginActual, "servidor (carta)")
                    Catch
                    End Try
                End If
                ' Example: with probar and a 2-page PDF the message reads "El PDF de la factura
                ' tiene 2 pagina(s)."
                Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True,
                    .Mensaje = If(probar.GetValueOrDefault,
                        "El PDF de la factura tiene " & paginas & " pagina(s).",
                        "Factura en carta enviada a la impresora de hojas del servidor (" & paginas & " pagina(s)).")})
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' Descarga del XML para que el contador lo meta en SCF y, de ahi, en el
        ' White List (regla de renglon de diseno). El nombre del archivo sigue la
        ' nomenclatura CFDI: RFC emisor _ RFC receptor _ Folio.
        app.MapGet("/api/facturacion/{documentoId}/cfdi-xml", Function(documentoId As Long)
            ' XML download requires fisConsultaCfdi only; there is no caja scope check as on the
            ' PDF routes.
            Dim denegado = PermisosApi.Denegado("fisConsultaCfdi")
            If denegado IsNot Nothing Then Return denegado
            Dim xml = FacturacionElectronicaPos.ObtenerCfdiXml(documentoId)
            ' Item1 holds the XML text. A blank value means there is no XML to give, and the route
            ' returns 404.
            If String.IsNullOrWhiteSpace(xml.Item1) Then Return Results.NotFound()
            ' The parts are joined in the order Item4, Item3, Item2, and empty ones are dropped.
            ' In VB a Nothing string equals "", so null parts are dropped too. With an empty folio
            ' the name comes out as "A_B.xml" instead of "A_B_.xml".
            Dim nombre = String.Join("_", New String() {xml.Item4, xml.Item3, xml.Item2}.Where(Function(x) x <> "")) & ".xml"
            ' Encoding.UTF8.GetBytes writes no byte order mark, so the file starts directly with
            ' the XML text.
            Return Results.File(System.Text.Encoding.UTF8.GetBytes(xml.Item1), "application/xml", nombre)
        End Function)

        ' Catalogo de codigos postales configurable: el POS consulta Estado y
        ' Municipio por CP al obtener los datos del cliente.
        app.MapGet("/api/catalogo-cp/{codigoPostal}", Function(codigoPostal As String)
            Return Results.Ok(DataTableJson.AJson(CatalogoCPPos.BuscarPorCP(codigoPostal)))
        End Function)
    End Sub
End Module
End Namespace
