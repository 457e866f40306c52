' Registers the point-of-sale HTTP endpoints for sale documents and sales reports on a
' WebApplication. Most handlers are thin lambdas: they may check permissions and the session, call
' DocumentosPos, MotorDocumentosPos, ReportesVentasPos or a pricing module, and return the result
' as JSON. DataTable results go through DataTableJson.AJson before being returned. The sale POST
' does the most work. It picks its permissions from the document type through PermisosVenta and
' validates contingency data before registering. If the intent key hits a duplicate, it returns
' the document already recorded, so a repeated submission gets the original answer.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Npgsql

Namespace TELTAREL
''' <summary>
''' The only shared state is the read-only PermisosConsultaDocumento array, which the consulta
''' endpoint scans for any granted permission; PermisosVenta is private and used only by the sale
''' POST.
''' </summary>
Public Module DocumentosEndpoints

    ' Permisos de consulta de documentos que se asumen al llegar desde
    ' los reportes de ventas.
    Public ReadOnly PermisosConsultaDocumento() As String = {
        "posConsultaVentas", "posConsultaTodosMovimientosVenta",
        "posConsultaCotizaciones", "posConsultaPedidosVenta",
        "posConsultaRemisiones", "posConsultaFacturas",
        "fisConsultaCfdi", "fisFacturarCapturados",
        "cxpConsultaCompras", "cxpConsultaTodosMovimientos",
        "cxpConsultaPedidos", "cxpConsultaOrdenesEntrada",
        "cxpConsultaAplicaciones", "cxpSeguimiento",
        "venHistorialCliente", "venUltimosPreciosArticulo"}

    ''' <summary>
    ''' Only registers handlers; each handler reads Sesion when a request runs, not when the route
    ''' is mapped, so permission results reflect the caller of that request.
    ''' </summary>
    Public Sub Mapear(app As Microsoft.AspNetCore.Builder.WebApplication)

        app.MapPost("/api/documentos/venta",
            Function(req As RegistrarVentaRequestDTO) As IResult
                ' PermisosVenta turns the type code into a permission set, e.g. " vs0104" trims
                ' and upper-cases to VS0104 and yields fisFacturaDirecta plus posVenta; a
                ' non-Nothing result from Denegado is already the error response and is returned
                ' unchanged.
                Dim denegado = PermisosApi.Denegado(PermisosVenta(req.TipoDocumentoCodigo))
                If denegado IsNot Nothing Then Return denegado

                ' The user check is skipped when the body's UsuarioId equals the session user, or
                ' when the session is superadmin, profile administrator, or holds
                ' autorizaSupervisor or posTurnosAbiertos; only in the remaining case is
                ' UsuarioNoCoincide consulted.
                If req.UsuarioId <> Sesion.UsuarioActualID _
                AndAlso Not Sesion.EsSuperAdmin _
                AndAlso Not Sesion.EsAdministradorPerfil _
                AndAlso Not Sesion.TienePermiso("autorizaSupervisor") _
                AndAlso Not Sesion.TienePermiso("posTurnosAbiertos") Then
                    ' Only a non-Nothing value blocks the request, so UsuarioNoCoincide can still
                    ' let a mismatched user through.
                    Dim sessionDenegado = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                    If sessionDenegado IsNot Nothing Then Return sessionDenegado
                End If

                ' Contingency validation, registration, note saving and photo dispatch share this
                ' one Try, so an exception from any of them reaches the same two handlers below.
                Try
                    ' Validación de la contingencia antes del registro.
                    Dim contingencia As ContingenciaEntrada = Nothing
                    ' For an ordinary sale contingencia stays Nothing; validation runs only when
                    ' contingency data is present and receives the whole request serialized to
                    ' JSON together with the intent, cash session, pending-payment flag, lines and
                    ' payments.
                    If req.Contingencia IsNot Nothing Then
                        contingencia = ContingenciaVentaPos.Validar(
                            req.Contingencia, req.IntentoId, req.CajaSesionId,
                            req.DejarPendientePago, req.Lineas, req.Pagos,
                            System.Text.Json.JsonSerializer.Serialize(req))
                    End If

                    ' Arguments are positional and must match RegistrarDocumentoVenta's parameter
                    ' order exactly; two of them are the literal True, and the validated
                    ' contingencia, or Nothing, is passed instead of the raw request contingency.
                    ' The returned id feeds the note, the photos and the response.
                    Dim idDoc = DocumentosPos.RegistrarDocumentoVenta(
                        req.TipoDocumentoCodigo, req.SucursalId, req.AlmacenId,
                        req.ClienteId, req.UsuarioId, req.CajaSesionId,
                        req.MonedaId, req.Lineas, req.Pagos, req.Observaciones,
                        req.DocumentoReferenciaId, req.FechaVencimiento,
                        req.EnviaDomicilio, req.DireccionEntrega, req.FechaEnvio,
                        req.PesoTotal, req.DejarPendientePago, req.IntentoId,
                        req.CobrarDeContado, req.FichaBajoCosto, True,
                        req.TicketAbiertoId, req.FichaCambioPrecio, True,
                        req.GenPrecios, req.OrdenHermanaId, req.Apartar,
                        req.SurtidorId, req.UsoCfdi, contingencia, req.FichaCredito,
                        req.SinAfectarRepositorios, req.ModificarDocumentoId,
                        req.CorrigeDocumentoId)

                    ' Si trae nota de ticket, se guarda contra el documento
                    ' recién creado.
                    If Not String.IsNullOrWhiteSpace(req.NotaTicket) Then
                        ' Needs the id of the document just created, so it can only run after
                        ' registration; an exception here is handled by the generic Catch like any
                        ' registration error.
                        DocumentosPos.GuardarNotaTicket(idDoc, req.NotaTicket)
                    End If

                    ' Fotos de la venta en segundo plano; en contingencia
                    ' no se disparan aqui.
                    If req.Contingencia Is Nothing Then
                        ' Called only for non-contingency sales, keyed by the new document id and
                        ' the request's cash session.
                        VideoPos.FotosDeVentaEnSegundoPlano(idDoc, req.CajaSesionId)
                    End If

                    ' Success answers 200 carrying only the new document id.
                    Return Results.Ok(New RegistrarVentaResponseDTO With {.DocumentoId = idDoc})

                Catch ex As CreditoRestringidoException
                    ' Venta a Credito sobre el limite: devolvemos un
                    ' tipo de respuesta que el shell reconoce para
                    ' pedir autorizacion y reintentar.
                    Return New RespuestaReintentable(New ErrorResponseDTO() With {
                        .Mensaje = ex.Message, .Codigo = "CREDITO_AUTORIZABLE"})

                Catch exF As Exception
                    ' Reconciliación de idempotencia: si Postgres manda
                    ' un 23505 sobre el constraint del intento, traemos
                    ' el documento existente y lo devolvemos como éxito
                    ' (la venta SÍ se grabó).
                    Dim pgEx = TryCast(exF, PostgresException)
                    ' The PostgresException may arrive directly or wrapped one level deep, so both
                    ' the exception and its InnerException are inspected; deeper nesting is not
                    ' examined.
                    If pgEx Is Nothing Then pgEx = TryCast(exF.InnerException, PostgresException)
                    ' Reconciliation needs every condition: SQLSTATE 23505 (unique violation), the
                    ' uq_documentos_intento constraint compared case-insensitively, and a
                    ' non-blank IntentoId to look up. A unique violation on any other constraint
                    ' falls through to the 400 below.
                    If pgEx IsNot Nothing AndAlso pgEx.SqlState = "23505" _
                    AndAlso String.Equals(pgEx.ConstraintName, "uq_documentos_intento",
                                          StringComparison.OrdinalIgnoreCase) _
                    AndAlso Not String.IsNullOrWhiteSpace(req.IntentoId) Then
                        ' Finds the document that an earlier request with the same intent already
                        ' recorded.
                        Dim idDocExistente = DocumentosPos.ObtenerDocumentoPorIntento(req.IntentoId)
                        ' If no document is found for the intent, the original error is reported
                        ' as 400 below.
                        If idDocExistente.HasValue Then
                            ' Same response shape as a fresh success, so the client treats the
                            ' duplicate submission as the original sale.
                            Return Results.Ok(New RegistrarVentaResponseDTO With {
                                .DocumentoId = idDocExistente.Value})
                        End If
                    End If

                    ' Every other failure, including contingency validation errors, becomes 400
                    ' with the exception message.
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = exF.Message})
                End Try
            End Function)

        ' Resuelve el documento de venta a partir del UUID de intento.
        app.MapGet("/api/documentos/venta/por-intento/{intentoId}",
            Function(intentoId As String) As IResult
                ' No permission check; lets a client learn whether a given intent produced a
                ' document, answering 404 when none carries it and 200 with the id otherwise.
                Dim idDoc = DocumentosPos.ObtenerDocumentoPorIntento(intentoId)
                If Not idDoc.HasValue Then Return Results.NotFound()
                Return Results.Ok(New RegistrarVentaResponseDTO With {.DocumentoId = idDoc.Value})
            End Function)

        ' No permission check; exceptions from the lookup are reported as 400 with their message
        ' rather than as 404.
        app.MapGet("/api/documentos/tipo-documento/{codigo}",
            Function(codigo As String) As IResult
                Try
                    Return Results.Ok(MotorDocumentosPos.ObtenerTipoDocumento(codigo))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Variante por identificador.
        app.MapGet("/api/documentos/tipo-documento-por-id/{id}",
            Function(id As Integer) As IResult
                Try
                    ' Same contract as the code lookup, with the id bound from the route as an
                    ' integer.
                    Return Results.Ok(MotorDocumentosPos.ObtenerTipoDocumentoPorId(id))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Document manager listing guarded by posGestorDocumentos; sucursalId and tipoId are
        ' optional while desde and hasta are non-nullable dates, and the DataTable from
        ' ObtenerDocumentos is converted to JSON.
        app.MapGet("/api/documentos",
            Function(sucursalId As Integer?, tipoId As Integer?,
                     desde As DateTime, hasta As DateTime, filtro As String) As IResult
                Const permisoGestor = "posGestorDocumentos"
                Dim denegado = PermisosApi.Denegado(New String() {permisoGestor})
                If denegado IsNot Nothing Then Return denegado

                Return Results.Ok(DataTableJson.AJson(
                    DocumentosPos.ObtenerDocumentos(sucursalId, tipoId, desde, hasta, filtro)))
            End Function)

        ' Confirmation uses the same permission as the listing, plus a session check against the
        ' usuarioId query value.
        app.MapPost("/api/documentos/{documentoId}/confirmar",
            Function(documentoId As Long, usuarioId As Integer?) As IResult
                Const permisoGestor = "posGestorDocumentos"
                Dim denegado = PermisosApi.Denegado(New String() {permisoGestor})
                If denegado IsNot Nothing Then Return denegado

                ' A missing usuarioId is passed to UsuarioNoCoincide as 0, so how an absent user
                ' is treated depends on that check.
                Dim sessionDenegado = PermisosApi.UsuarioNoCoincide(If(usuarioId, 0))
                If sessionDenegado IsNot Nothing Then Return sessionDenegado

                Try
                    ' If usuarioId is Nothing here, .Value throws InvalidOperationException, which
                    ' the Catch turns into 400 with its message.
                    MotorDocumentosPos.ConfirmarDocumento(documentoId, usuarioId.Value)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' No permission check; the three optional Boolean flags become False when absent, while
        ' terceroId and restringirSucursalId are passed on as nullable values.
        app.MapGet("/api/documentos/buscar-cadena",
            Function(procesoNegocio As String, ordenProcesoMaximo As Integer,
                     columnaTercero As String, terceroId As Integer?,
                     ordenProcesoExacto As Boolean?,
                     filtrarAlmacenPropio As Boolean?, filtrarAlmacenViaReferencia As Boolean?,
                     restringirSucursalId As Integer?,
                     filtro As String) As IResult
                Return Results.Ok(DataTableJson.AJson(
                    DocumentosPos.BuscarDocumentoCadena(procesoNegocio, ordenProcesoMaximo,
                        columnaTercero, terceroId, ordenProcesoExacto.GetValueOrDefault, filtrarAlmacenPropio.GetValueOrDefault,
                        filtrarAlmacenViaReferencia.GetValueOrDefault, restringirSucursalId, filtro)))
            End Function)

        app.MapGet("/api/documentos/{documentoId}/ticket-pendiente",
            Function(documentoId As Long) As IResult
                ' Resumen del ticket pendiente de pago del documento.
                ' 404 significa que el documento no tiene ticket pendiente.
                Dim ticket = DocumentosPos.ObtenerTicketPendiente(documentoId)
                ' Nothing from ObtenerTicketPendiente is the only case mapped to 404.
                If ticket Is Nothing Then Return Results.NotFound()
                Return Results.Ok(ticket)
            End Function)

        app.MapGet("/api/documentos/{documentoId}/detalle-ticket",
            Function(documentoId As Long) As IResult
                ' Unlike ticket-pendiente, this endpoint answers 200 with the DataTable as JSON
                ' even when it has no rows.
                Return Results.Ok(DataTableJson.AJson(
                    DocumentosPos.ObtenerDetalleTicket(documentoId)))
            End Function)

        app.MapPost("/api/documentos/liquidar-ticket-pendiente",
            Function(req As LiquidarTicketPendienteRequestDTO) As IResult
                ' Se requiere el permiso posVenta y una sesion que
                ' coincida con el usuario recibido.
                Const permiso = "posVenta"
                Dim denegado = PermisosApi.Denegado(New String() {permiso})
                If denegado IsNot Nothing Then Return denegado

                ' Unlike the sale POST there is no elevated-role bypass: an anonymous session (id
                ' 0) or a body UsuarioId different from the session user is rejected with 400.
                If Sesion.UsuarioActualID = 0 OrElse req.UsuarioId <> Sesion.UsuarioActualID Then
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Sesion invalida."})
                End If

                Try
                    ' Settlement is fully delegated; any exception it raises is returned as 400
                    ' with its message.
                    DocumentosPos.LiquidarTicketPendiente(req.DocumentoId, req.CajaSesionId, req.Pagos, req.UsuarioId)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/documentos/buscar-por-folio/{folio}",
            Function(folio As Long) As IResult
                ' No permission check; folio is bound from the route as Long and the matching rows
                ' are returned as a table.
                Return Results.Ok(DataTableJson.AJson(DocumentosPos.BuscarPorFolio(folio)))
            End Function)

        app.MapGet("/api/documentos/{documentoId}/consulta",
            Function(documentoId As Long) As IResult
                ' Endpoint de solo lectura del documento para consulta.
                ' Se autoriza con cualquiera de los permisos de consulta.
                If Not PermisosConsultaDocumento.Any(Function(p) Sesion.TienePermiso(p)) Then
                    ' When no permission matches, the denial is built from posConsultaVentas
                    ' alone, so the response names that permission although any entry of
                    ' PermisosConsultaDocumento would have granted access.
                    Return PermisosApi.Denegado(New String() {"posConsultaVentas"})
                End If

                Try
                    ' Read errors are reported as 400 with the exception message.
                    Return Results.Ok(DocumentosPos.ObtenerDocumentoParaConsulta(documentoId))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/documentos/cancelar-venta",
            Function(req As CancelarVentaRequestDTO) As IResult
                ' Cancelacion de un documento de venta.
                '
                ' Validaciones:
                '   * Permiso 'posVentaCancelar'.
                '   * Sesion (UsuarioActualID igual al recibido).
                Const permiso = "posVentaCancelar"
                Dim denegado = PermisosApi.Denegado(New String() {permiso})
                If denegado IsNot Nothing Then Return denegado

                ' Same strict session rule as liquidation: session id 0 or a different UsuarioId
                ' answers 400.
                If Sesion.UsuarioActualID = 0 OrElse req.UsuarioId <> Sesion.UsuarioActualID Then
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Sesion invalida."})
                End If

                ' Checks the permission again directly against Sesion and answers 400 with a
                ' specific message instead of Denegado's response.
                If Not Sesion.TienePermiso(permiso) Then
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "No tienes permiso para cancelar documentos de venta."})
                End If

                Try
                    ' AjustarCorte from the request is the sixth argument, with Nothing as the
                    ' fifth and False as the seventh; the id CancelarVenta returns is sent back in
                    ' the same DTO the sale endpoint uses.
                    Dim idDoc = DocumentosPos.CancelarVenta(req.DocumentoId, req.UsuarioId, req.Motivo, req.CajaSesionId, Nothing, req.AjustarCorte, False)
                    Return Results.Ok(New RegistrarVentaResponseDTO With {.DocumentoId = idDoc})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' ── Consulta de ventas y reportes ──────────────

        app.MapGet("/api/ventas/consulta",
            Function(clienteId As Integer?, estatus As String, desde As Date, hasta As Date,
                     folio As Long?, tipoCodigo As String, filtro As String,
                     procesoNegocio As String, cajaId As Integer?,
                     formaPago As String, surtidorId As Integer?, sucursalId As Integer?) As IResult
                ' No permission check; every filter goes straight to ObtenerVentasParaConsulta,
                ' with desde and hasta required as non-nullable dates.
                Dim tabla = ReportesVentasPos.ObtenerVentasParaConsulta(
                    clienteId, estatus, desde, hasta, folio, tipoCodigo, filtro,
                    procesoNegocio, cajaId, formaPago, surtidorId, sucursalId)
                Return Results.Ok(DataTableJson.AJson(tabla))
            End Function)

        app.MapGet("/api/ventas/tipos-para-combo",
            Function() As IResult
                ' Returns the sale types as a table for filling a selection list.
                Return Results.Ok(DataTableJson.AJson(ReportesVentasPos.ObtenerTiposVentaParaCombo()))
            End Function)

        app.MapGet("/api/ventas/reportes/por-cliente",
            Function(desde As Date, hasta As Date, clienteId As Integer?) As IResult
                ' Dates are required; a missing clienteId is passed as Nothing.
                Return Results.Ok(DataTableJson.AJson(
                    ReportesVentasPos.ObtenerVentasPorCliente(desde, hasta, clienteId)))
            End Function)

        ' Ventas por artículo: obtiene los datos, agrega columnas de
        ' equivalencia de unidades, aplica filtros y, según la vista,
        ' agrupa o aplana. Todo en un solo round-trip.
        app.MapGet("/api/ventas/reportes/por-articulo",
            Function(desde As Date, hasta As Date, filtro As String, vista As String,
                     req As HttpRequest) As IResult
                ' The equivalence columns are added to the DataTable before the view is built, so
                ' both the filtered view and the grouped or flattened result include them.
                Dim dt = ReportesVentasPos.ObtenerVentasPorArticulo(desde, hasta, filtro)
                VentasPorArticuloDefinicion.AgregarEquivalencias(dt)

                Dim filtros = New Dictionary(Of String, String)
                ' Each filter name declared in VentasPorArticuloDefinicion.Filtros (its Item1) is
                ' read from the query string; an absent parameter gives an empty string from
                ' StringValues.ToString, so every declared key is present in the dictionary.
                For Each f In VentasPorArticuloDefinicion.Filtros
                    filtros(f.Item1) = req.Query(f.Item1).ToString()
                Next
                ' Filtrar returns a DataView over dt, so grouping and ToTable below see only the
                ' rows that pass the filters.
                Dim dv = VentasPorArticuloDefinicion.Filtrar(dt, filtros)

                ' vista ARTICULO in any letter case groups by article; any other value, including
                ' none, returns the filtered rows flat through DataView.ToTable.
                If String.Equals(vista, "ARTICULO", StringComparison.OrdinalIgnoreCase) Then
                    ' Only the exact value "1" turns this on; "true", "01" or a missing parameter
                    ' all give False.
                    Dim juntar = req.Query("juntar").ToString() = "1"
                    Return Results.Ok(DataTableJson.AJson(
                        VentasPorArticuloDefinicion.AgruparPorArticulo(dv, juntar)))
                End If
                Return Results.Ok(DataTableJson.AJson(dv.ToTable()))
            End Function)

        app.MapGet("/api/ventas/reportes/antiguedad-saldos",
            Function(corte As Date, clienteId As Integer?) As IResult
                ' The cut-off date is required; clienteId is optional and passed as nullable.
                Return Results.Ok(DataTableJson.AJson(
                    ReportesVentasPos.ObtenerAntiguedadSaldosCliente(corte, clienteId)))
            End Function)

        app.MapGet("/api/ventas/reportes/pendientes",
            Function(modo As String, clienteId As Integer?) As IResult
                ' modo and clienteId are passed through unchanged, both possibly Nothing.
                Return Results.Ok(DataTableJson.AJson(
                    ReportesVentasPos.ObtenerPendientesVenta(modo, clienteId)))
            End Function)

        app.MapGet("/api/documentos/cliente-info/{clienteId}",
            Function(clienteId As Integer, sucursalId As Integer?) As IResult
                ' A missing sucursalId becomes 0; a Nothing result from the lookup maps to 404.
                Dim info = DocumentosPos.ObtenerClienteInfoParaDocumento(clienteId, sucursalId.GetValueOrDefault)
                If info Is Nothing Then Return Results.NotFound()
                Return Results.Ok(info)
            End Function)

        app.MapGet("/api/documentos/precio-venta",
            Function(articuloId As Integer, sucursalId As Integer, listaPrecioId As Integer, cantidad As Decimal) As IResult
                ' All four query values are required; the last argument of ObtenerPrecio is
                ' Nothing and the decimal result is wrapped in DecimalResponseDTO.
                Return Results.Ok(New DecimalResponseDTO With {.Valor = PreciosPos.ObtenerPrecio(articuloId, sucursalId, listaPrecioId, cantidad, Nothing)})
            End Function)

        app.MapGet("/api/documentos/descuento-cascada-cliente/{clienteId}",
            Function(clienteId As Integer) As IResult
                ' Returns the customer's cascade discount as a single decimal, with no permission
                ' check.
                Return Results.Ok(New DecimalResponseDTO With {.Valor = DocumentosPos.CalcularDescuentoCascadaCliente(clienteId)})
            End Function)

        app.MapGet("/api/documentos/saldo-cliente-credito/{clienteId}",
            Function(clienteId As Integer) As IResult
                ' The second argument of ObtenerSaldoClienteCredito is Nothing; the balance is
                ' wrapped in DecimalResponseDTO.
                Return Results.Ok(New DecimalResponseDTO With {.Valor = DocumentosPos.ObtenerSaldoClienteCredito(clienteId, Nothing)})
            End Function)

        app.MapGet("/api/documentos/precio-por-margen",
            Function(articuloId As Integer, sucursalId As Integer, listaPrecioId As Integer, porcentaje As Decimal,
                     modo As String) As IResult
                Const permiso = "posPrecioMargen"
                Dim denegado = PermisosApi.Denegado(New String() {permiso})
                ' Only this pricing endpoint is guarded, by posPrecioMargen; precio-lista-costo
                ' returns the same cost and list price without a check.
                If denegado IsNot Nothing Then Return denegado

                Dim info = DocumentosPos.ObtenerPrecioListaYCostoVenta(articuloId, sucursalId, listaPrecioId)
                ' The mode comes from the query when given, else from the company configuration's
                ' MargenModo (the ?. yields Nothing if there is no configuration), else VENTA;
                ' e.g. modo blank and MargenModo blank resolves to VENTA.
                Dim modoResuelto = If(
                    String.IsNullOrWhiteSpace(modo),
                    EmpresaConfigPos.ObtenerConfiguracion()?.MargenModo,
                    modo)
                If String.IsNullOrWhiteSpace(modoResuelto) Then modoResuelto = "VENTA"

                ' Both figures use the same CostoPromedio and resolved mode: Precio is computed
                ' from the requested porcentaje, and MargenDelPrecioLista is the margin derived
                ' from the current list price.
                Return Results.Ok(New PrecioPorMargenDTO With {
                    .Costo = info.CostoPromedio,
                    .PrecioLista = info.PrecioLista,
                    .Modo = modoResuelto,
                    .Precio = AutorizacionCambiosPrecioPos.PrecioDesdeMargen(info.CostoPromedio, porcentaje, modoResuelto),
                    .MargenDelPrecioLista = AutorizacionCambiosPrecioPos.MargenDesdePrecio(info.CostoPromedio, info.PrecioLista, modoResuelto)
                })
            End Function)

        app.MapGet("/api/documentos/precio-lista-costo",
            Function(articuloId As Integer, sucursalId As Integer, listaPrecioId As Integer) As IResult
                ' Returns the raw cost and list-price record with no permission check.
                Return Results.Ok(DocumentosPos.ObtenerPrecioListaYCostoVenta(articuloId, sucursalId, listaPrecioId))
            End Function)

        ' corrige becomes 0 when absent; sucursalId and listaPrecioId are required query values.
        app.MapGet("/api/documentos/lineas-disponibles-venta/{documentoId}",
            Function(documentoId As Long, sucursalId As Integer, listaPrecioId As Integer, corrige As Long?) As IResult
                ' Lista las lineas del documento referencia disponibles
                ' para jalar a una venta.
                Return Results.Ok(DocumentosPos.ObtenerLineasDisponiblesParaJalarVenta(
                    documentoId, sucursalId, listaPrecioId, corrige.GetValueOrDefault))
            End Function)

        ' lineas is bound from the JSON body while sucursalId, tipo and clienteId come from the
        ' query string; a missing sucursalId is passed as 0.
        app.MapPost("/api/documentos/calcular-detalle-venta-lote",
            Function(lineas As List(Of LineaVentaDTO), sucursalId As Integer?, tipo As String,
                     clienteId As Integer?) As IResult
                ' Arma el detalle de una venta a partir de una lista de
                ' lineas en un solo round-trip.
                Return Results.Ok(DocumentosPos.CalcularDetalleVentaLote(lineas, sucursalId.GetValueOrDefault, tipo, clienteId))
            End Function)

        ' The article ids arrive as a JSON array in the body.
        app.MapPost("/api/documentos/pesos-unitarios",
            Function(articuloIds As List(Of Integer)) As IResult
                ' Devuelve los pesos unitarios de una lista de
                ' articulos en un solo round-trip.
                Return Results.Ok(DocumentosPos.ObtenerPesosUnitarios(articuloIds))
            End Function)

        app.MapGet("/api/documentos/existencia-escalas-venta",
            Function(articuloId As Integer, almacenId As Integer, sucursalId As Integer, listaPrecioId As Integer) As IResult
                ' All four ids are required query values and the result is returned as is.
                Return Results.Ok(DocumentosPos.ObtenerExistenciaYEscalasParaVenta(articuloId, almacenId, sucursalId, listaPrecioId))
            End Function)

        app.MapPost("/api/documentos/datos-alta-carrito",
            Function(req As DatosAltaCarritoRequestDTO) As IResult
                ' Datos para dar de alta un articulo en el carrito a
                ' partir de articulo, almacen, unidad, cantidad y las
                ' lineas que ya estan en el carrito.
                Return Results.Ok(DocumentosPos.ObtenerDatosParaAltaCarrito(
                    req.ArticuloId, req.AlmacenId, req.CantidadCapturada,
                    req.UnidadId, req.LineasYaEnCarrito))
            End Function)

        ' unidadId and clienteId are optional and passed on as nullable, so the lookup decides
        ' what a missing unit or customer means.
        app.MapGet("/api/documentos/precio-para-cantidad-en-unidad",
            Function(articuloId As Integer, sucursalId As Integer, listaPrecioId As Integer, cantidad As Decimal, unidadId As Integer?, clienteId As Integer?) As IResult
                ' Precio de la cantidad en la unidad solicitada.
                Return Results.Ok(New DecimalResponseDTO With {
                    .Valor = DocumentosPos.ObtenerPrecioParaCantidadEnUnidad(
                        articuloId, sucursalId, listaPrecioId, cantidad, unidadId, clienteId)})
            End Function)
    End Sub

    ''' <summary>
    ''' Permisos requeridos para registrar un documento de venta segun su
    ''' tipo.
    ''' </summary>
    Private Function PermisosVenta(tipoDocumentoCodigo As String) As String()
        ' A null code becomes an empty string and reaches Case Else; trimming and upper-casing let
        ' " vn0101" match VN0101. Every set returned includes posVenta, and unknown codes require
        ' only posVenta.
        Select Case (If(tipoDocumentoCodigo, "")).Trim().ToUpperInvariant()
            Case "VN0101"
                Return {"posDocCotizacion", "posVenta"}
            Case "VN0102"
                Return {"posDocPedido", "posVenta"}
            Case "VS0103"
                Return {"posDocRemision", "posVenta"}
            ' VS0104 and VS0106 share the same permission set.
            Case "VS0104", "VS0106"
                Return {"fisFacturaDirecta", "posVenta"}
            Case "VN0105"
                Return {"fisFacturaReferenciada", "posVenta"}
            Case Else
                Return {"posVenta"}
        End Select
    End Function

End Module

End Namespace
