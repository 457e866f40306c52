' Client-side calls for the point-of-sale, cash-register, turn-queue and sales screens, each
' turning its arguments into a relative API route and handing it to the module's shared helpers
' (ObtenerJson, PostearJson, ApiTabla, ApiPost). Dates go into the query as yyyy-MM-dd, text
' parameters pass through Uri.EscapeDataString with Nothing sent as an empty value, and optional
' numeric filters are appended only when they have a value. Many getters replace a Nothing result
' with an empty list, 0, "" or False so screens can bind the result directly, but several return
' the helper's result untouched. Registering a sale builds its HTTP request by hand in
' PostearVenta so that one attempt id travels as a header and in the body and is routed through
' Contingencia first, and again when the send fails for lack of a server. Besides the shared _http
' client and _jsonOpciones, the only outside state read is Sesion.UsuarioActualID, which some
' calls send in place of a user parameter.
Imports System.Net.Http
Imports System.Text.Json
Imports TELTAREL.Offline
''' <summary>Las llamadas de las pantallas de punto de venta, cajas y ventas que no tenia ninguna pieza de ClienteApi.</summary>
Partial Public Module ClienteApi

    ''' <summary>Respuesta {"id": n} de los guardados.</summary>
    Private Class IdGuardadoDTO
        Public Property Id As Integer
    End Class

#Region "Surtidores"

    Public Function ObtenerCatalogoSurtidores() As List(Of SurtidorDTO)
        ' When ObtenerJson yields Nothing the screen gets a new empty list, so it can bind or
        ' iterate without a Nothing check.
        Return If(ObtenerJson(Of List(Of SurtidorDTO))("/api/surtidores/catalogo"), New List(Of SurtidorDTO))
    End Function

    ''' <summary>Guarda el surtidor y devuelve su id; cajaSesionId deja al cajero dar de alta uno desde la caja.</summary>
    Public Function GuardarSurtidor(surtidor As SurtidorDTO, cajaSesionId As Long?) As Integer
        ' The caller's SurtidorDTO is not posted as it is: its fields are copied into a
        ' GuardarSurtidorRequestDTO that also carries cajaSesionId, which may be Nothing when no
        ' register session applies.
        Dim req As New GuardarSurtidorRequestDTO With {
            .Id = surtidor.Id, .Codigo = surtidor.Codigo, .Nombre = surtidor.Nombre, .SucursalId = surtidor.SucursalId,
            .AccesoTodasSucursales = surtidor.AccesoTodasSucursales, .Activo = surtidor.Activo, .CajaSesionId = cajaSesionId}
        ' If the save returns no body, ?.Id gives Nothing and If turns it into 0, the same value
        ' the caller might pass in surtidor.Id for a new record.
        Return If(PostearJson(Of GuardarSurtidorRequestDTO, IdGuardadoDTO)("/api/surtidores/guardar", req)?.Id, 0)
    End Function

    Public Sub CambiarActivoSurtidor(id As Integer, activo As Boolean)
        ' The response is typed Object and thrown away; the only visible outcome of this call is
        ' whether PostearJson raises.
        PostearJson(Of CambiarActivoSurtidorRequestDTO, Object)("/api/surtidores/activo", New CambiarActivoSurtidorRequestDTO With {.Id = id, .Activo = activo})
    End Sub

#End Region

#Region "Caja general, arqueos y cajeros"

    Public Function ObtenerCajaGeneral(sucursalId As Integer) As CajaGeneralDTO
        ' No fallback here: whatever ObtenerJson yields, Nothing included, goes back to the
        ' caller.
        Return ObtenerJson(Of CajaGeneralDTO)($"/api/tesoreria/caja-general/{sucursalId}")
    End Function

    Public Function ObtenerEstadoCuenta(repositorioId As Integer, desde As Date, hasta As Date) As DataTable
        ' The :yyyy-MM-dd format sends only the calendar day, four-digit year and two-digit month
        ' and day, so any time part of desde or hasta is dropped from the query.
        Return ApiTabla($"/api/tesoreria/{repositorioId}/estado-cuenta?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}")
    End Function

    Public Function ObtenerSucursalesConAcceso() As DataTable
        Return ApiTabla("/api/catalogos/sucursales-con-acceso")
    End Function

    Public Function ObtenerCajerosSucursal(sucursalId As Integer) As List(Of CajeroResumenDTO)
        Return If(ObtenerJson(Of List(Of CajeroResumenDTO))($"/api/caja/cajeros-sucursal?sucursalId={sucursalId}"), New List(Of CajeroResumenDTO))
    End Function

    Public Function ObtenerArqueosCaja(sucursalId As Integer, cajaId As Integer, usuarioId As Integer, desde As Date, hasta As Date) As DataTable
        ' All five values go into the query on every call; nothing is optional here, so a caller
        ' who wants no filter on a register or user has to pass whatever value the endpoint
        ' accepts for that.
        Return ApiTabla($"/api/arqueos/caja?sucursalId={sucursalId}&cajaId={cajaId}&usuarioId={usuarioId}&desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}")
    End Function

    Public Function ObtenerArqueosTesoreria(repositorioId As Integer, desde As Date, hasta As Date) As DataTable
        Return ApiTabla($"/api/arqueos/tesoreria?repositorioId={repositorioId}&desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}")
    End Function

    Public Function ObtenerResumenArqueosPorCajero(sucursalId As Integer, desde As Date, hasta As Date) As DataTable
        Return ApiTabla($"/api/arqueos/resumen-cajeros?sucursalId={sucursalId}&desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}")
    End Function

    Public Function ObtenerRepositoriosArqueables() As List(Of RepositorioArqueableDTO)
        ' Empty-list fallback as in the other list getters.
        Return If(ObtenerJson(Of List(Of RepositorioArqueableDTO))("/api/arqueos/repositorios-arqueables"), New List(Of RepositorioArqueableDTO))
    End Function

    ''' <summary>Las denominaciones contadas en un arqueo; tipo es CAJA o TESORERIA.</summary>
    Public Function ObtenerDenominacionesArqueo(tipo As String, arqueoId As Long) As DataTable
        ' tipo is escaped because it becomes a path segment, not a query value; a plain word
        ' passes through unchanged, while a slash or space in it would be percent-encoded instead
        ' of splitting the route.
        Return ApiTabla($"/api/arqueos/{Uri.EscapeDataString(tipo)}/{arqueoId}/denominaciones")
    End Function

#End Region

#Region "Reportes de ventas y clientes"

    Public Function ObtenerClientesParaCombo() As DataTable
        Return ApiTabla("/api/cxc/clientes-para-combo")
    End Function

    ''' <summary>Antiguedad de saldos al corte; sin cliente, de todos.</summary>
    Public Function ObtenerReporteAntiguedadSaldosCliente(corte As Date, clienteId As Integer?) As DataTable
        ' The cutoff date is always sent; the client is appended only when clienteId has a value,
        ' so 17 gives "...corte=...&clienteId=17" and Nothing leaves the parameter out.
        Dim ruta = $"/api/ventas/reportes/antiguedad-saldos?corte={corte:yyyy-MM-dd}"
        If clienteId.HasValue Then ruta &= $"&clienteId={clienteId.Value}"
        Return ApiTabla(ruta)
    End Function

    Public Function ObtenerReporteVentasPorArticulo(desde As Date, hasta As Date, filtro As String) As DataTable
        ' filtro is always present in the query: Nothing becomes "filtro=" rather than dropping
        ' the parameter.
        Return ApiTabla($"/api/ventas/reportes/por-articulo?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&filtro={Uri.EscapeDataString(If(filtro, ""))}")
    End Function

#End Region

#Region "Validacion del cliente en el SAT"

    Public Function IniciarCaptchaSat(clienteId As Integer) As CaptchaSatDTO
        ' Starts the captcha exchange from a client id; the other two calls in this region
        ' identify the exchange only by a token string, posted inside a CaptchaSatRequestDTO.
        Return PostearJson(Of ValidarSatClienteRequestDTO, CaptchaSatDTO)("/api/clientes/validacion-sat/captcha", New ValidarSatClienteRequestDTO With {.ClienteId = clienteId})
    End Function

    Public Function OtroCaptchaSat(token As String) As CaptchaSatDTO
        ' Posts only the token, with Captcha left unset in the request.
        Return PostearJson(Of CaptchaSatRequestDTO, CaptchaSatDTO)("/api/clientes/validacion-sat/captcha/otro", New CaptchaSatRequestDTO With {.Token = token})
    End Function

    Public Function ResponderCaptchaSat(token As String, captcha As String) As ResultadoCaptchaSatDTO
        ' Posts the token together with the user's typed captcha text and returns a
        ' ResultadoCaptchaSatDTO instead of another captcha.
        Return PostearJson(Of CaptchaSatRequestDTO, ResultadoCaptchaSatDTO)("/api/clientes/validacion-sat/captcha/responder", New CaptchaSatRequestDTO With {.Token = token, .Captcha = captcha})
    End Function

#End Region

#Region "Ventas en contingencia"

    Public Function ObtenerRevisionesContingencia(soloPendientes As Boolean) As List(Of RevisionVentaDTO)
        ' Boolean.ToString gives "True" or "False", so ToLowerInvariant sends "true" or "false" in
        ' the query.
        Return If(ObtenerJson(Of List(Of RevisionVentaDTO))($"/api/pos/contingencia/revisiones?soloPendientes={soloPendientes.ToString().ToLowerInvariant()}"), New List(Of RevisionVentaDTO))
    End Function

    Public Function ObtenerConciliacionContingencia() As List(Of ConciliacionTerminalDTO)
        Return If(ObtenerJson(Of List(Of ConciliacionTerminalDTO))("/api/pos/contingencia/conciliacion"), New List(Of ConciliacionTerminalDTO))
    End Function

    ''' <summary>Da por atendidos los folios que faltan de una serie, con la nota obligatoria.</summary>
    Public Sub AtenderFaltantesContingencia(serie As String, folios As List(Of Long), nota As String)
        ' The folio list is posted as given; an empty or duplicated list is not checked here.
        PostearJson(Of AtenderFaltantesRequestDTO, Object)("/api/pos/contingencia/faltantes/atender", New AtenderFaltantesRequestDTO With {.Serie = serie, .Folios = folios, .Nota = nota})
    End Sub

    Public Sub MarcarRevisionContingencia(id As Long)
        ' The revision id travels only in the route; the body is Nothing.
        PostearJson(Of Object, Object)($"/api/pos/contingencia/revisiones/{id}/revisada", Nothing)
    End Sub

#End Region

#Region "Apertura y cierre de caja"

    ''' <summary>Las cajas de punto de venta de la sucursal; grupos ("" = todos) separados por coma.</summary>
    Public Function ObtenerCajasParaPuntoVenta(sucursalId As Integer, grupos As String) As List(Of CajaPuntoVentaDTO)
        ' grupos is escaped as one value, so a comma-separated list such as "A,B" is sent as
        ' "A%2CB"; Nothing becomes an empty value.
        Return If(ObtenerJson(Of List(Of CajaPuntoVentaDTO))($"/api/caja/cajas-para-punto-venta?sucursalId={sucursalId}&grupos={Uri.EscapeDataString(If(grupos, ""))}"), New List(Of CajaPuntoVentaDTO))
    End Function

    ''' <summary>Por que la sucursal no tiene cajas que abrir ("" si no hay explicacion).</summary>
    Public Function ExplicarSinCajas(sucursalId As Integer, grupos As String) As String
        ' Uses the same sucursalId and grupos query as ObtenerCajasParaPuntoVenta; a missing
        ' response or a missing Valor both become "".
        Return If(ObtenerJson(Of StringResponseDTO)($"/api/caja/por-que-sin-cajas?sucursalId={sucursalId}&grupos={Uri.EscapeDataString(If(grupos, ""))}")?.Valor, "")
    End Function

    Public Function EsSupervisorCaja(usuarioId As Integer, sucursalId As Integer) As Boolean
        ' ValorRespuestaDTO wraps the single {"valor"} field of the response.
        Dim r = ObtenerJson(Of ValorRespuestaDTO(Of Boolean))($"/api/caja/es-supervisor?usuarioId={usuarioId}&sucursalId={sucursalId}")
        ' A missing response counts as False rather than raising.
        Return r IsNot Nothing AndAlso r.Valor
    End Function

    ''' <summary>Quien opera en un kiosco no autoriza: lo que pide se da por autorizado.</summary>
    Public Function UsuarioOperaEnKiosco(usuarioId As Integer, Optional operacion As String = Nothing) As Boolean
        ' operacion is optional: when omitted the query still carries "operacion=" with an empty
        ' value.
        Dim r = ObtenerJson(Of ValorRespuestaDTO(Of Boolean))($"/api/caja/opera-en-kiosco?usuarioId={usuarioId}&operacion={Uri.EscapeDataString(If(operacion, ""))}")
        Return r IsNot Nothing AndAlso r.Valor
    End Function

    ''' <summary>La caja esta en modo kiosco (segun las cajas de punto de venta de su sucursal).</summary>
    Public Function CajaEsModoKiosco(sucursalId As Integer, cajaId As Integer?) As Boolean
        ' Without a register id the answer is False with no server call at all.
        If Not cajaId.HasValue Then Return False
        ' There is no dedicated endpoint: the whole register list is fetched with an empty group
        ' filter and searched by Id, so each call costs one full list request.
        Dim caja = ObtenerCajasParaPuntoVenta(sucursalId, "").FirstOrDefault(Function(c) c.Id = cajaId.Value)
        ' A register absent from that list is treated like one with ModoKiosco off.
        Return caja IsNot Nothing AndAlso caja.ModoKiosco
    End Function

    ''' <summary>El turno abierto del usuario en cualquier sucursal y equipo, o Nothing.</summary>
    Public Function ObtenerSesionAbiertaDeUsuarioEnCualquierLado(usuarioId As Integer) As CajaSesionDTO
        ' Returned as ObtenerJson yields it; Nothing reaches the caller unchanged.
        Return ObtenerJson(Of CajaSesionDTO)($"/api/caja/sesion-abierta-cualquier-lado?usuarioId={usuarioId}")
    End Function

    Public Function ObtenerAlmacenDeCaja(cajaId As Integer) As Integer?
        ' The result is Nothing both when the response is missing and when its Valor is null;
        ' callers cannot tell the two apart.
        Return ObtenerJson(Of ValorRespuestaDTO(Of Integer?))($"/api/caja/{cajaId}/almacen")?.Valor
    End Function

    Public Function UsuarioTieneAccesoAlmacen(usuarioId As Integer, almacenId As Integer) As Boolean
        Dim r = ObtenerJson(Of ValorRespuestaDTO(Of Boolean))($"/api/sesion/usuario-tiene-acceso-almacen?usuarioId={usuarioId}&almacenId={almacenId}")
        Return r IsNot Nothing AndAlso r.Valor
    End Function

    ''' <summary>Abre el turno de caja y devuelve el id de la sesion.</summary>
    Public Function AbrirCaja(sucursalId As Integer, usuarioId As Integer, fondo As Decimal, observaciones As String, cajaId As Integer?, ficha As String) As Long
        Dim req As New AbrirCajaRequestDTO With {.SucursalId = sucursalId, .UsuarioId = usuarioId, .FondoInicial = fondo, .Observaciones = observaciones, .CajaId = cajaId, .Ficha = ficha}
        ' The session id is read from DocumentoId of the response; a missing response gives 0L.
        Return If(PostearJson(Of AbrirCajaRequestDTO, DocumentoIdResponseDTO)("/api/caja/abrir", req)?.DocumentoId, 0L)
    End Function

    Public Function ObtenerAvisoFondo(cajaSesionId As Long) As AvisoFondoDTO
        Return ObtenerJson(Of AvisoFondoDTO)($"/api/caja/sesion/{cajaSesionId}/aviso-fondo")
    End Function

    Public Function ObtenerMonedaCodigoDeCaja(cajaId As Integer?) As String
        ' With cajaId 4 the route becomes "/api/caja/moneda-codigo?cajaId=4"; with Nothing it is
        ' the bare route.
        Dim ruta = "/api/caja/moneda-codigo" & If(cajaId.HasValue, $"?cajaId={cajaId.Value}", "")
        ' A missing response or Valor yields "" rather than Nothing.
        Return If(ObtenerJson(Of ValorRespuestaDTO(Of String))(ruta)?.Valor, "")
    End Function

    ''' <summary>El efectivo que debe haber en el cajon; Nothing si el usuario no puede verlo.</summary>
    Public Function CalcularEfectivoEsperado(cajaSesionId As Long) As Decimal?
        ' Nothing is returned both when the response is missing and when the server sends a null
        ' Valor, so callers cannot separate the two.
        Return ObtenerJson(Of ValorRespuestaDTO(Of Decimal?))($"/api/caja/sesion/{cajaSesionId}/efectivo-esperado")?.Valor
    End Function

    Public Function ObtenerVentasPorFormaPago(cajaSesionId As Long) As List(Of VentaFormaPagoDTO)
        ' Empty-list fallback when ObtenerJson yields Nothing.
        Return If(ObtenerJson(Of List(Of VentaFormaPagoDTO))($"/api/caja/sesion/{cajaSesionId}/formas-pago"), New List(Of VentaFormaPagoDTO))
    End Function

    Public Sub CerrarCaja(cajaSesionId As Long, usuarioId As Integer, efectivoContado As Decimal, observaciones As String,
                          denominaciones As List(Of DenominacionConteoDTO), fichaCajaAjena As String, fichaDiferencia As String,
                          desdeSupervision As Boolean, fichaCierre As String)
        ' Every argument maps one to one onto CerrarCajaRequestDTO, the counted denominations
        ' included; the response is discarded, so only a raised exception reports a failed close.
        PostearJson(Of CerrarCajaRequestDTO, Object)("/api/caja/cerrar", New CerrarCajaRequestDTO With {
            .CajaSesionId = cajaSesionId, .UsuarioId = usuarioId, .EfectivoContado = efectivoContado, .Observaciones = observaciones,
            .Denominaciones = denominaciones, .FichaCajaAjena = fichaCajaAjena, .FichaDiferencia = fichaDiferencia,
            .DesdeSupervision = desdeSupervision, .FichaCierre = fichaCierre})
    End Sub

    Public Function ObtenerCopiasTicket(cajaId As Integer) As List(Of CopiaTicketDTO)
        ' Empty-list fallback when ObtenerJson yields Nothing.
        Return If(ObtenerJson(Of List(Of CopiaTicketDTO))($"/api/caja/{cajaId}/copias-ticket"), New List(Of CopiaTicketDTO))
    End Function

    Public Function ObtenerTicketsPorDefecto(cajaId As Integer) As Integer
        ' Defaults to 1 when the response is missing; a Valor of 0 sent by the server is returned
        ' as 0.
        Return If(ObtenerJson(Of ValorRespuestaDTO(Of Integer))($"/api/caja/{cajaId}/tickets-por-default")?.Valor, 1)
    End Function

    ''' <summary>Imprime un ticket en la impresora del servidor (la de la caja del turno).</summary>
    Public Sub ImprimirTextoEnServidor(texto As String, codigoBarras As String, qr As String)
        ' The body is an anonymous object, so its property names (Texto, CodigoBarras, Qr) are the
        ' wire names after _jsonOpciones is applied.
        PostearJson(Of Object, Object)("/api/tickets/imprimir-texto", New With {.Texto = texto, .CodigoBarras = codigoBarras, .Qr = qr})
    End Sub

    ''' <summary>Imprime las paginas (PNG) de un reporte en la impresora de hojas del servidor.</summary>
    Public Sub ImprimirHojasEnServidor(titulo As String, paginas As List(Of Byte()))
        ' Each page becomes one Base64 string in the same order, so three PNG pages produce a
        ' three-element list; a Nothing title is sent as "".
        PostearJson(Of Object, Object)("/api/tickets/imprimir-hojas", New With {.Titulo = If(titulo, ""), .Paginas = paginas.Select(Function(b) Convert.ToBase64String(b)).ToList()})
    End Sub

#End Region

#Region "Autorizaciones de supervisor"

    Public Sub RegistrarAutorizacion(tipoDocumentoId As Integer?, tipoDocumentoCodigo As String, motivo As String, usuarioSolicitoId As Integer,
                                     usuarioAutorizoId As Integer, usuarioAutorizoNombre As String, entidad As String, entidadId As String,
                                     valorOriginal As String, valorNuevo As String, detalle As String, documentoId As Long?, cajaId As Integer?, ficha As String)
        ' Records an authorization already granted; the requester and the authorizer are sent as
        ' separate ids, with the authorizer's name alongside, and nothing is returned.
        PostearJson(Of Object, Object)("/api/auditoria/registrar-autorizacion", New With {
            .TipoDocumentoId = tipoDocumentoId, .TipoDocumentoCodigo = tipoDocumentoCodigo, .Motivo = motivo, .UsuarioSolicitoId = usuarioSolicitoId,
            .UsuarioAutorizoId = usuarioAutorizoId, .UsuarioAutorizoNombre = usuarioAutorizoNombre, .Entidad = entidad, .EntidadId = entidadId,
            .ValorOriginal = valorOriginal, .ValorNuevo = valorNuevo, .Detalle = detalle, .DocumentoId = documentoId, .CajaId = cajaId, .Ficha = ficha})
    End Sub

    ''' <summary>Pide la autorizacion a distancia; devuelve el id de la solicitud.</summary>
    Public Function CrearSolicitudAutorizacion(sucursalId As Integer, tipoOperacionCodigo As String, motivo As String, entidad As String, entidadId As String,
                                               valorOriginal As String, valorNuevo As String, detalle As String) As Integer
        Dim req As New CrearSolicitudRequestDTO With {.SucursalId = sucursalId, .TipoOperacionCodigo = tipoOperacionCodigo, .Motivo = motivo, .Entidad = entidad,
            .EntidadId = entidadId, .ValorOriginal = valorOriginal, .ValorNuevo = valorNuevo, .Detalle = detalle}
        ' The id comes back as Integer, 0 when there is no body; the status and consume calls
        ' below take it as Long, and Integer widens to Long without loss.
        Return If(PostearJson(Of CrearSolicitudRequestDTO, IdGuardadoDTO)("/api/solicitudes-autorizacion/crear", req)?.Id, 0)
    End Function

    Public Function ObtenerEstadoSolicitudAutorizacion(solicitudId As Long) As SolicitudEstadoDTO
        ' Returned as ObtenerJson yields it, without a fallback.
        Return ObtenerJson(Of SolicitudEstadoDTO)($"/api/solicitudes-autorizacion/{solicitudId}/estado")
    End Function

    Public Function ConsumirSolicitudAutorizacion(solicitudId As Long) As ConsumoSolicitudDTO
        ' A POST with no body; the request id travels only in the route.
        Return PostearJson(Of Object, ConsumoSolicitudDTO)($"/api/solicitudes-autorizacion/{solicitudId}/consumir", Nothing)
    End Function

    ''' <summary>Usuario y contrasena del supervisor; un rechazo sale como excepcion con el mensaje del servidor.</summary>
    Public Function AutorizarSupervisor(usuario As String, password As String, operacion As String, entidad As String, entidadId As String) As SupervisorAutorizadoDTO
        ' Credentials travel in the POST body, not in the query, unlike the four-digit key check
        ' below.
        Return PostearJson(Of AutorizarSupervisorRequestDTO, SupervisorAutorizadoDTO)("/api/sesion/autorizar-supervisor",
            New AutorizarSupervisorRequestDTO With {.Usuario = usuario, .Password = password, .Operacion = operacion, .Entidad = entidad, .EntidadId = entidadId})
    End Function

    ''' <summary>La clave de 4 digitos del supervisor, o Nothing si no vale (el servidor contesta 404).</summary>
    Public Function ValidarClaveAutorizacion(clave As String, operacion As String, entidad As String, entidadId As String) As SupervisorAutorizadoDTO
        ' Every part is escaped and Nothing becomes "", so a missing entidadId still yields
        ' "&entidadId=" and the route always has the same four parts.
        Dim ruta = $"/api/claves-autorizacion/validar/{Uri.EscapeDataString(If(clave, ""))}?operacion={Uri.EscapeDataString(If(operacion, ""))}&entidad={Uri.EscapeDataString(If(entidad, ""))}&entidadId={Uri.EscapeDataString(If(entidadId, ""))}"
        ' The response is handled here rather than through ObtenerJson so that one status code can
        ' be turned into a value instead of an error.
        Using resp = GetConMemoria(ruta)
            ' Checked before AsegurarExito, so a 404 returns Nothing while every other status
            ' still goes through AsegurarExito.
            If resp.StatusCode = System.Net.HttpStatusCode.NotFound Then Return Nothing
            AsegurarExito(resp)
            ' Deserialized with the module's _jsonOpciones so property naming matches the other
            ' calls.
            Return System.Text.Json.JsonSerializer.Deserialize(Of SupervisorAutorizadoDTO)(resp.Content.ReadAsStringAsync().GetAwaiter().GetResult(), _jsonOpciones)
        End Using
    End Function

#End Region

#Region "Turnos de atencion (fila de clientes)"

    Public Function TurnosEstadoSucursal(sucursalId As Integer) As TurnosPantallaDTO
        ' Returned as ObtenerJson yields it; Nothing reaches the caller.
        Return ObtenerJson(Of TurnosPantallaDTO)($"/api/turnos/pantalla?sucursalId={sucursalId}")
    End Function

    Public Function TurnosServicios(sucursalId As Integer) As List(Of TurnoServicioDTO)
        ' The four turn catalogs below share the same pattern: one sucursalId query and an
        ' empty-list fallback.
        Return If(ObtenerJson(Of List(Of TurnoServicioDTO))($"/api/turnos/servicios?sucursalId={sucursalId}"), New List(Of TurnoServicioDTO))
    End Function

    Public Function TurnosPuestos(sucursalId As Integer) As List(Of TurnoPuestoDTO)
        Return If(ObtenerJson(Of List(Of TurnoPuestoDTO))($"/api/turnos/puestos?sucursalId={sucursalId}"), New List(Of TurnoPuestoDTO))
    End Function

    Public Function TurnosBotones(sucursalId As Integer) As List(Of TurnoBotonDTO)
        Return If(ObtenerJson(Of List(Of TurnoBotonDTO))($"/api/turnos/botones?sucursalId={sucursalId}"), New List(Of TurnoBotonDTO))
    End Function

    Public Function TurnosPublicidad(sucursalId As Integer) As List(Of TurnoPublicidadDTO)
        Return If(ObtenerJson(Of List(Of TurnoPublicidadDTO))($"/api/turnos/publicidad?sucursalId={sucursalId}"), New List(Of TurnoPublicidadDTO))
    End Function

    Public Function TurnosConfigurar(sucursalId As Integer, activo As Boolean, imprimeTicket As Boolean) As TurnosPantallaDTO
        ' Returns the screen state as the server leaves it after the change, so the caller can
        ' refresh from this result.
        Return PostearJson(Of Object, TurnosPantallaDTO)("/api/turnos/configurar", New With {.SucursalId = sucursalId, .Activo = activo, .ImprimeTicket = imprimeTicket})
    End Function

    Public Function TurnosGuardarServicio(servicio As TurnoServicioDTO) As Integer
        ' Posts the DTO as it is; new or existing is left to the server, and the returned id is 0
        ' when there is no body.
        Return If(PostearJson(Of TurnoServicioDTO, IdGuardadoDTO)("/api/turnos/servicios", servicio)?.Id, 0)
    End Function

    Public Function TurnosGuardarPuesto(puesto As TurnoPuestoDTO) As Integer
        Return If(PostearJson(Of TurnoPuestoDTO, IdGuardadoDTO)("/api/turnos/puestos", puesto)?.Id, 0)
    End Function

    Public Function TurnosGuardarBoton(boton As TurnoBotonDTO) As Integer
        Return If(PostearJson(Of TurnoBotonDTO, IdGuardadoDTO)("/api/turnos/botones", boton)?.Id, 0)
    End Function

    Public Sub TurnosGuardarPublicidad(anuncio As TurnoPublicidadDTO)
        ' The returned id is parsed but discarded.
        PostearJson(Of TurnoPublicidadDTO, IdGuardadoDTO)("/api/turnos/publicidad/guardar", anuncio)
    End Sub

    Public Sub TurnosQuitarPublicidad(id As Integer)
        ' Deletion is a POST to an eliminar route with no body.
        PostearJson(Of Object, IdGuardadoDTO)($"/api/turnos/publicidad/{id}/eliminar", Nothing)
    End Sub

    ''' <summary>Sube el archivo (imagen o video) tal cual en el cuerpo; devuelve su id.</summary>
    Public Function TurnosSubirPublicidad(sucursalId As Integer, rutaArchivo As String, titulo As String, segundos As Integer) As Integer
        ' Only the file name, not the local folder, goes to the server; title and seconds travel
        ' in the query because the body holds the raw file.
        Dim ruta = $"/api/turnos/publicidad/subir?sucursalId={sucursalId}&nombre={Uri.EscapeDataString(IO.Path.GetFileName(rutaArchivo))}&titulo={Uri.EscapeDataString(If(titulo, ""))}&segundos={segundos}"
        Using pet As New System.Net.Http.HttpRequestMessage(System.Net.Http.HttpMethod.Post, Absoluta(ruta))
            ' A fresh GUID in "N" format (32 hex digits, no hyphens) fills the same slot of
            ' PonerCabeceras that PostearVenta fills with the sale's IntentoId, so each upload
            ' gets its own value.
            PonerCabeceras(pet, Guid.NewGuid().ToString("N"), True)
            ' File.ReadAllBytes loads the whole file into memory, and a missing or locked file
            ' raises before any request is sent.
            pet.Content = New System.Net.Http.ByteArrayContent(IO.File.ReadAllBytes(rutaArchivo))
            Using resp = _http.SendAsync(pet).GetAwaiter().GetResult()
                AsegurarExito(resp)
                ' A missing body gives 0, as in the other save calls.
                Return If(System.Text.Json.JsonSerializer.Deserialize(Of IdGuardadoDTO)(resp.Content.ReadAsStringAsync().GetAwaiter().GetResult(), _jsonOpciones)?.Id, 0)
            End Using
        End Using
    End Function

#End Region

#Region "Cancelaciones, devoluciones, cortes y candados"

    Public Function ObtenerSesionAbierta(sucursalId As Integer, cajaId As Integer?) As CajaSesionDTO
        ' Without cajaId the query holds only the branch; with cajaId 3 it adds "&cajaId=3".
        Return ObtenerJson(Of CajaSesionDTO)($"/api/caja/sesion-abierta?sucursalId={sucursalId}" & If(cajaId.HasValue, $"&cajaId={cajaId.Value}", ""))
    End Function

    Public Function BuscarDocumentosPorFolio(folio As Long) As DataTable
        ' The folio is a Long placed in the route; the result is a table because several documents
        ' can share one folio.
        Return ApiTabla($"/api/documentos/buscar-por-folio/{folio}")
    End Function

    ''' <summary>
    ''' Cancela la venta. Si el servidor pide ajustar el corte (mensaje con [AJUSTAR_CORTE]) la
    ''' pantalla pregunta y repite con ajustarCorte.
    ''' </summary>
    Public Function CancelarVenta(documentoId As Long, usuarioId As Integer, motivo As String, cajaSesionId As Long?, ajustarCorte As Boolean) As Long
        ' The response is read as RegistrarVentaResponseDTO; only its DocumentoId is kept, 0L when
        ' there is no body.
        Return If(PostearJson(Of Object, RegistrarVentaResponseDTO)("/api/documentos/cancelar-venta", New With {
            .DocumentoId = documentoId, .UsuarioId = usuarioId, .Motivo = motivo, .CajaSesionId = cajaSesionId, .AjustarCorte = ajustarCorte})?.DocumentoId, 0L)
    End Function

    ''' <summary>Cancela una devolucion de venta; devuelve el id de la cancelacion.</summary>
    Public Function CancelarDevolucionVenta(documentoId As Long, motivo As String, cajaSesionId As Long?) As Long
        ' Unlike CancelarVenta, the user id is not a parameter: it is taken from
        ' Sesion.UsuarioActualID when the request is built.
        Return If(PostearJson(Of CancelarConMotivoRequestDTO, DocumentoIdResponseDTO)("/api/devoluciones/cancelar", New CancelarConMotivoRequestDTO With {
            .DocumentoId = documentoId, .UsuarioId = Sesion.UsuarioActualID, .Motivo = motivo, .CajaSesionId = cajaSesionId})?.DocumentoId, 0L)
    End Function

    Public Function ObtenerReporteVentasPorCliente(desde As Date, hasta As Date, clienteId As Integer?) As DataTable
        ' The client filter is appended only when present; dates always go as yyyy-MM-dd.
        Return ApiTabla($"/api/ventas/reportes/por-cliente?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}" & If(clienteId.HasValue, $"&clienteId={clienteId.Value}", ""))
    End Function

    ''' <summary>Ventas para consultar; cada filtro en Nothing no filtra.</summary>
    Public Function ObtenerVentasParaConsulta(clienteId As Integer?, estatus As String, desde As Date, hasta As Date, folio As Long?, tipoCodigo As String, filtro As String,
                                              procesoNegocio As String, cajaId As Integer?, formaPago As String, surtidorId As Integer?) As DataTable
        ' Text filters are always sent, empty when Nothing; the numeric filters are appended
        ' afterwards only when they have a value.
        Dim ruta = $"/api/ventas/consulta?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&estatus={Uri.EscapeDataString(If(estatus, ""))}&tipoCodigo={Uri.EscapeDataString(If(tipoCodigo, ""))}" &
                   $"&filtro={Uri.EscapeDataString(If(filtro, ""))}&procesoNegocio={Uri.EscapeDataString(If(procesoNegocio, ""))}&formaPago={Uri.EscapeDataString(If(formaPago, ""))}"
        ' With clienteId 42 and every other numeric filter Nothing, the route gains only
        ' "&clienteId=42".
        If clienteId.HasValue Then ruta &= $"&clienteId={clienteId.Value}"
        If folio.HasValue Then ruta &= $"&folio={folio.Value}"
        If cajaId.HasValue Then ruta &= $"&cajaId={cajaId.Value}"
        If surtidorId.HasValue Then ruta &= $"&surtidorId={surtidorId.Value}"
        Return ApiTabla(ruta)
    End Function

    ''' <summary>Compras para consultar; cada filtro en Nothing no filtra.</summary>
    Public Function ObtenerComprasParaConsulta(proveedorId As Integer?, estatus As String, desde As Date, hasta As Date, folio As Long?, tipoCodigo As String, filtro As String) As DataTable
        ' Same scheme as the sales query: text filters always present, proveedorId and folio added
        ' only when set.
        Dim ruta = $"/api/compras/consulta?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&estatus={Uri.EscapeDataString(If(estatus, ""))}&tipoCodigo={Uri.EscapeDataString(If(tipoCodigo, ""))}&filtro={Uri.EscapeDataString(If(filtro, ""))}"
        If proveedorId.HasValue Then ruta &= $"&proveedorId={proveedorId.Value}"
        If folio.HasValue Then ruta &= $"&folio={folio.Value}"
        Return ApiTabla(ruta)
    End Function

    Public Function ObtenerTiposVentaParaCombo() As DataTable
        Return ApiTabla("/api/ventas/tipos-para-combo")
    End Function

    Public Function ObtenerTiposCompraParaCombo() As DataTable
        Return ApiTabla("/api/compras/tipos-para-combo")
    End Function

    ''' <summary>La cadena de documentos (pedido, compra, venta...) de la que forma parte el documento.</summary>
    Public Function ObtenerSeguimientoCadenaCompra(documentoId As Long) As SeguimientoCompraDTO
        ' Returned as ObtenerJson yields it, without a fallback.
        Return ObtenerJson(Of SeguimientoCompraDTO)($"/api/compras/seguimiento/{documentoId}")
    End Function

    Public Function ObtenerCajasCatalogo() As DataTable
        Return ApiTabla("/api/caja/catalogo")
    End Function

    Public Function ObtenerMovimientosCaja(sucursalId As Integer?, tipo As String, naturaleza As String, desde As Date, hasta As Date, cajaId As Integer?) As DataTable
        ' tipo and naturaleza are always in the query, empty when Nothing; branch and register are
        ' appended only when they have a value.
        Dim ruta = $"/api/caja/movimientos?tipo={Uri.EscapeDataString(If(tipo, ""))}&naturaleza={Uri.EscapeDataString(If(naturaleza, ""))}&desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"
        If sucursalId.HasValue Then ruta &= $"&sucursalId={sucursalId.Value}"
        If cajaId.HasValue Then ruta &= $"&cajaId={cajaId.Value}"
        Return ApiTabla(ruta)
    End Function

    Public Function ObtenerCortesCaja(sucursalId As Integer, desde As Date, hasta As Date) As DataTable
        ' One row set for the branch over a whole date range, dates as yyyy-MM-dd.
        Return ApiTabla($"/api/caja/cortes?sucursalId={sucursalId}&desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}")
    End Function

    Public Function ObtenerMovimientosSesionCaja(cajaSesionId As Long) As DataTable
        Return ApiTabla($"/api/caja/sesion/{cajaSesionId}/movimientos")
    End Function

    Public Function ObtenerResumenMovimientosSesionCaja(cajaSesionId As Long) As DataTable
        Return ApiTabla($"/api/caja/sesion/{cajaSesionId}/resumen-movimientos")
    End Function

    Public Function ReabrirCorte(cajaSesionId As Long, motivo As String) As CorteReabiertoDTO
        ' The session id goes in the route and only the reason in the body; the next two corte
        ' calls follow the same pattern and add the counted cash.
        Return PostearJson(Of ReabrirCorteRequestDTO, CorteReabiertoDTO)($"/api/caja/cortes/{cajaSesionId}/reabrir", New ReabrirCorteRequestDTO With {.Motivo = motivo})
    End Function

    Public Function CorregirCorte(cajaSesionId As Long, efectivoContado As Decimal, motivo As String) As CorregirCorteResultadoDTO
        Return PostearJson(Of CorregirCorteRequestDTO, CorregirCorteResultadoDTO)($"/api/caja/cortes/{cajaSesionId}/corregir",
            New CorregirCorteRequestDTO With {.EfectivoContado = efectivoContado, .Motivo = motivo})
    End Function

    Public Function CerrarDeNuevoCorte(cajaSesionId As Long, efectivoContado As Decimal, motivo As String) As CerrarDeNuevoCorteResultadoDTO
        Return PostearJson(Of CerrarDeNuevoCorteRequestDTO, CerrarDeNuevoCorteResultadoDTO)($"/api/caja/cortes/{cajaSesionId}/cerrar-de-nuevo",
            New CerrarDeNuevoCorteRequestDTO With {.EfectivoContado = efectivoContado, .Motivo = motivo})
    End Function

    Public Function ObtenerCandados(sucursalId As Integer) As CandadosSucursalDTO
        ' Returned as ObtenerJson yields it; GuardarCandadoSucursal returns the same DTO type
        ' after a save.
        Return ObtenerJson(Of CandadosSucursalDTO)($"/api/candados/sucursal/{sucursalId}")
    End Function

    ''' <summary>Guarda los candados de la sucursal que no vengan en Nothing; devuelve como quedaron.</summary>
    Public Function GuardarCandadoSucursal(sucursalId As Integer, bloquearVentaBajoCosto As Boolean?, morosoAutomatico As Boolean?, morosoGraciaDias As Integer?,
                                           efectivoSoloConRepositorio As Boolean?, crucePideAutorizacion As Boolean?, saldoNegativoPermitido As Boolean?,
                                           facturarSoloClienteValidadoSat As Boolean?, consultasTodasLasCajas As Boolean?, creditoSiemprePideClave As Boolean?,
                                           creditoSinAutoautorizar As Boolean?, devolucionDeCajaVenta As Boolean?, kioscoPidePrecioCosto As Boolean?) As CandadosSucursalDTO
        ' The acting user comes from Sesion.UsuarioActualID, not a parameter, and each nullable
        ' flag is placed in the body as it is.
        Return PostearJson(Of Object, CandadosSucursalDTO)("/api/candados/sucursal", New With {
            .SucursalId = sucursalId, .BloquearVentaBajoCosto = bloquearVentaBajoCosto, .MorosoAutomatico = morosoAutomatico, .MorosoGraciaDias = morosoGraciaDias,
            .EfectivoSoloConRepositorio = efectivoSoloConRepositorio, .CrucePideAutorizacion = crucePideAutorizacion, .SaldoNegativoPermitido = saldoNegativoPermitido,
            .FacturarSoloClienteValidadoSat = facturarSoloClienteValidadoSat, .ConsultasTodasLasCajas = consultasTodasLasCajas, .CreditoSiemprePideClave = creditoSiemprePideClave,
            .CreditoSinAutoautorizar = creditoSinAutoautorizar, .DevolucionDeCajaVenta = devolucionDeCajaVenta, .KioscoPidePrecioCosto = kioscoPidePrecioCosto,
            .UsuarioId = Sesion.UsuarioActualID})
    End Function

    Public Sub GuardarCandadoCaja(cajaId As Integer, exigeAutorizacionCambioPrecio As Boolean?, exigeAutorizacionCancelarMovimiento As Boolean?, equipoTurno As String, arqueoOtroEquipo As Boolean?)
        ' Nullable flags and equipoTurno pass through unchanged; the user id again comes from the
        ' session, and the response is discarded.
        PostearJson(Of Object, Object)("/api/candados/caja", New With {
            .CajaId = cajaId, .ExigeAutorizacionCambioPrecio = exigeAutorizacionCambioPrecio, .ExigeAutorizacionCancelarMovimiento = exigeAutorizacionCancelarMovimiento,
            .EquipoTurno = equipoTurno, .ArqueoOtroEquipo = arqueoOtroEquipo, .UsuarioId = Sesion.UsuarioActualID})
    End Sub

#End Region

#Region "Promociones y lo que concede el turno"

    Public Function ObtenerPromociones(empresaId As Integer, soloActivas As Boolean) As DataTable
        ' soloActivas is lowercased to "true" or "false" before it goes into the query.
        Return ApiTabla($"/api/promociones?empresaId={empresaId}&soloActivas={soloActivas.ToString().ToLowerInvariant()}")
    End Function

    ''' <summary>Las promociones que vencen en los proximos dias.</summary>
    Public Function ObtenerAvisosVigenciaPromociones(empresaId As Integer, dias As Integer) As DataTable
        ' dias is sent as given; no range check is made here.
        Return ApiTabla($"/api/promociones/avisos-vigencia?empresaId={empresaId}&dias={dias}")
    End Function

    Public Function ObtenerCondicionesPromocion(promocionId As Integer) As DataTable
        Return ApiTabla($"/api/promociones/{promocionId}/condiciones")
    End Function

    ''' <summary>Lo que el turno de caja abierto deja hacer sin permiso propio (COBRANZA, CREDITO_CLIENTES...).</summary>
    Public Function ObtenerLoQueConcedeElTurno() As Dictionary(Of String, Boolean)
        ' No fallback: the dictionary may be Nothing, so callers must check it before looking up a
        ' key.
        Return ObtenerJson(Of Dictionary(Of String, Boolean))("/api/caja/turno/concede")
    End Function

#End Region

#Region "Movimientos de caja"

    ''' <summary>Respuesta {"proveedorId", "nombre"} del acreedor del turno.</summary>
    Public Class AcreedorDeSesionDTO
        Public Property ProveedorId As Integer
        Public Property Nombre As String
    End Class

    Public Function ObtenerCajaAceptaGastos(cajaId As Integer) As Boolean
        Dim r = ObtenerJson(Of ValorRespuestaDTO(Of Boolean))($"/api/caja/{cajaId}/acepta-gastos")
        ' False when the response is missing.
        Return r IsNot Nothing AndAlso r.Valor
    End Function

    Public Function ObtenerRepositoriosEfectivoDeSesion(cajaSesionId As Long) As List(Of RepositorioEfectivoDTO)
        ' Empty-list fallback; the next call uses the same fallback.
        Return If(ObtenerJson(Of List(Of RepositorioEfectivoDTO))($"/api/caja/sesion/{cajaSesionId}/repositorios-efectivo"), New List(Of RepositorioEfectivoDTO))
    End Function

    Public Function ObtenerNominasPorPagarDeSesion(cajaSesionId As Long) As List(Of NominaPorPagarDTO)
        Return If(ObtenerJson(Of List(Of NominaPorPagarDTO))($"/api/caja/sesion/{cajaSesionId}/nominas-por-pagar"), New List(Of NominaPorPagarDTO))
    End Function

    ''' <summary>El acreedor (proveedor) al que el turno entrega efectivo; Nombre "" si no tiene.</summary>
    Public Function ObtenerAcreedorDeSesion(cajaSesionId As Long) As AcreedorDeSesionDTO
        ' Returned as ObtenerJson yields it, so the caller must handle Nothing.
        Return ObtenerJson(Of AcreedorDeSesionDTO)($"/api/caja/sesion/{cajaSesionId}/acreedor")
    End Function

    ''' <summary>Entrega de efectivo al acreedor del turno; devuelve el id del recibo.</summary>
    Public Function RegistrarRetiroAlAcreedor(cajaSesionId As Long, importe As Decimal, usuarioId As Integer, ficha As String) As Long
        ' The receipt id is taken from DocumentoId; 0L when there is no body.
        Return If(PostearJson(Of Object, DocumentoIdResponseDTO)("/api/caja/retiro-acreedor", New With {
            .CajaSesionId = cajaSesionId, .Importe = importe, .UsuarioId = usuarioId, .Ficha = ficha})?.DocumentoId, 0L)
    End Function

    Public Function ObtenerConceptosGastoActivosParaCombo(paraCaja As Boolean) As DataTable
        ' paraCaja is sent lowercased.
        Return ApiTabla($"/api/gastos/conceptos-activos-para-combo?paraCaja={paraCaja.ToString().ToLowerInvariant()}")
    End Function

    ''' <summary>Si el concepto de gasto siempre pide autorizacion, y el monto maximo sin ella.</summary>
    Public Function ObtenerReglasAutorizacionConcepto(conceptoId As Integer) As (Boolean, Decimal?)
        ' The result is a tuple: the first item is False when the response is missing, the second
        ' Nothing.
        Dim r = ObtenerJson(Of ReglasAutorizacionConceptoDTO)($"/api/gastos/concepto/{conceptoId}/reglas-autorizacion")
        ' With r Nothing this yields (False, Nothing); with RequiereSiempre False and MontoMaximo
        ' 500 it yields (False, 500).
        Return (r IsNot Nothing AndAlso r.RequiereSiempre, r?.MontoMaximo)
    End Function

#End Region

#Region "Tickets pendientes de pago"

    ''' <summary>El ticket pendiente de pago de un documento (404: no tiene).</summary>
    Public Function ObtenerTicketPendiente(documentoId As Long) As TicketPendienteDTO
        ' Returned as ObtenerJson yields it, with no Nothing fallback.
        Return ObtenerJson(Of TicketPendienteDTO)($"/api/documentos/{documentoId}/ticket-pendiente")
    End Function

    Public Function ObtenerDetalleTicket(documentoId As Long) As DataTable
        Return ApiTabla($"/api/documentos/{documentoId}/detalle-ticket")
    End Function

    Public Sub LiquidarTicketPendiente(documentoId As Long, cajaSesionId As Long, pagos As List(Of PagoDTO), usuarioId As Integer)
        ' Payments are posted as a list on the request DTO; the response is discarded.
        PostearJson(Of LiquidarTicketPendienteRequestDTO, Object)("/api/documentos/liquidar-ticket-pendiente", New LiquidarTicketPendienteRequestDTO With {
            .DocumentoId = documentoId, .CajaSesionId = cajaSesionId, .Pagos = pagos, .UsuarioId = usuarioId})
    End Sub

    ''' <summary>Pedidos de mostrador y ordenes de la hermana por surtir desde un almacen.</summary>
    Public Function ObtenerPedidosPorSurtir(almacenId As Integer) As List(Of PedidoCajaDTO)
        ' No empty-list fallback here, unlike the other list getters: Nothing reaches the caller.
        Return ObtenerJson(Of List(Of PedidoCajaDTO))($"/api/pos/pedidos-por-surtir?almacenId={almacenId}")
    End Function

#End Region

#Region "Clientes"

    ''' <summary>Respuesta de POST /api/clientes/guardar.</summary>
    Public Class ClienteGuardadoDTO
        Public Property Id As Integer
        Public Property Duplicado As Boolean
        Public Property Codigo As String
        Public Property Mensaje As String
    End Class

    ''' <summary>Alta (Id 0) o cambio de un cliente.</summary>
    Public Function GuardarCliente(cliente As ClienteGuardarDTO) As ClienteGuardadoDTO
        ' Posts the DTO as given and returns the parsed response object as it is.
        Return PostearJson(Of ClienteGuardarDTO, ClienteGuardadoDTO)("/api/clientes/guardar", cliente)
    End Function

    ''' <summary>Las listas de precios activas (id, codigo, nombre, es_default, orden).</summary>
    Public Function ObtenerListasPrecio() As DataTable
        ' Goes through the generic catalog helper with the table name instead of a dedicated
        ' route.
        Return ObtenerCatalogoGenerico("cat_listas_precios", True)
    End Function

    ''' <summary>Los archivos rfc|nombre|cp para el validador masivo del SAT.</summary>
    Public Function GenerarArchivosValidacionSat(soloPendientes As Boolean) As PaqueteValidacionSatDTO
        ' Here the Boolean is not lowercased, so the query carries "True" or "False".
        Return ObtenerJson(Of PaqueteValidacionSatDTO)($"/api/clientes/validacion-sat/archivos?soloPendientes={soloPendientes}")
    End Function

    ''' <summary>Aplica a los clientes el archivo de respuesta del validador masivo del SAT.</summary>
    Public Function AplicarRespuestaValidacionSat(contenido As String) As ResultadoRespuestaSatDTO
        ' Posts through ApiPost rather than PostearJson, with the file content wrapped in a
        ' Contenido property.
        Return ApiPost(Of ResultadoRespuestaSatDTO)("/api/clientes/validacion-sat/respuesta", New With {.Contenido = contenido})
    End Function

#End Region

#Region "Documentos de venta"

    ''' <summary>Respuesta {"valor": x} de las banderas de caja y configuracion.</summary>
    Private Class ValorVentaDTO(Of T)
        ''' <summary>
        ''' Private twin of the {"valor"} wrapper, used by ValorBooleano and ObtenerSegundosCambio.
        ''' </summary>
        Public Property Valor As T
    End Class

    ''' <summary>
    ''' Shared by the on/off flag reads below; a missing response counts as False.
    ''' </summary>
    Private Function ValorBooleano(ruta As String) As Boolean
        Dim r = ObtenerJson(Of ValorVentaDTO(Of Boolean))(ruta)
        Return r IsNot Nothing AndAlso r.Valor
    End Function

    ''' <summary>Registra un documento de venta (cotizacion, pedido, remision, ticket, factura) y devuelve su id.
    ''' Cada llamada lleva un IntentoId nuevo: la contingencia lo usa para no duplicar la venta.</summary>
    Public Function RegistrarDocumentoVenta(tipoDocumentoCodigo As String, sucursalId As Integer, almacenId As Integer, clienteId As Integer?,
                                            usuarioId As Integer, cajaSesionId As Long?, monedaId As Integer, lineas As List(Of LineaVentaDTO),
                                            pagos As List(Of PagoDTO), observaciones As String, dejarPendientePago As Boolean,
                                            documentoReferenciaId As Long?, fechaVencimiento As Date?, enviaDomicilio As Boolean,
                                            direccionEntrega As String, fechaEnvio As Date?, pesoTotal As Decimal, cobrarDeContado As Boolean?,
                                            fichaBajoCosto As String, ticketAbiertoId As Long?, fichaCambioPrecio As String, genPrecios As Long?,
                                            ordenHermanaId As Long?, apartar As Boolean?, surtidorId As Integer?, usoCfdi As String,
                                            fichaCredito As String, Optional sinAfectarRepositorios As Boolean = False,
                                            Optional modificarDocumentoId As Long? = Nothing, Optional corrigeDocumentoId As Long? = Nothing) As Long
        ' A Nothing payment list is replaced by an empty one, so the body always holds a list.
        Dim req As New RegistrarVentaRequestDTO With {
            .TipoDocumentoCodigo = tipoDocumentoCodigo, .SucursalId = sucursalId, .AlmacenId = almacenId, .ClienteId = clienteId,
            .UsuarioId = usuarioId, .CajaSesionId = cajaSesionId, .MonedaId = monedaId, .Lineas = lineas,
            .Pagos = If(pagos, New List(Of PagoDTO)()), .Observaciones = observaciones, .DejarPendientePago = dejarPendientePago,
            .DocumentoReferenciaId = documentoReferenciaId, .FechaVencimiento = fechaVencimiento, .EnviaDomicilio = enviaDomicilio,
            .DireccionEntrega = direccionEntrega, .FechaEnvio = fechaEnvio, .PesoTotal = pesoTotal, .CobrarDeContado = cobrarDeContado,
            .FichaBajoCosto = fichaBajoCosto, .TicketAbiertoId = ticketAbiertoId, .FichaCambioPrecio = fichaCambioPrecio,
            .GenPrecios = genPrecios, .OrdenHermanaId = ordenHermanaId, .Apartar = apartar, .SurtidorId = surtidorId,
            .UsoCfdi = usoCfdi, .FichaCredito = fichaCredito, .SinAfectarRepositorios = sinAfectarRepositorios,
            .ModificarDocumentoId = modificarDocumentoId, .CorrigeDocumentoId = corrigeDocumentoId,
            .IntentoId = Guid.NewGuid().ToString()}
        ' ServidorNoDisponibleException raised inside PostearVenta passes through unchanged to the
        ' caller.
        Return PostearVenta(req).DocumentoId
    End Function

    ''' <summary>El POST de la venta lleva su IntentoId como intento: sin servidor la contingencia firma
    ''' la venta con ese intento, y al entregarla el servidor lo compara con el del cuerpo.</summary>
    Private Function PostearVenta(req As RegistrarVentaRequestDTO) As RegistrarVentaResponseDTO
        Const ruta = "/api/documentos/venta"
        ' The body is serialized once and that same string is used on every path, so what
        ' Contingencia receives is byte for byte what is sent.
        Dim json = JsonSerializer.Serialize(req, _jsonOpciones)
        Dim url = Absoluta(ruta)
        Dim resp As HttpResponseMessage = Nothing
        ' First pass with False: Contingencia may supply a response itself, and then no HTTP
        ' request is sent at all.
        Contingencia("POST", url, json, req.IntentoId, False, resp)
        If resp Is Nothing Then
            Dim pet As New HttpRequestMessage(HttpMethod.Post, url) With {.Content = New StringContent(json, Encoding.UTF8, "application/json")}
            ' The attempt id from the body also fills the header slot of PonerCabeceras, so header
            ' and body carry the same value.
            PonerCabeceras(pet, req.IntentoId, True)
            Try
                resp = _http.SendAsync(pet).GetAwaiter().GetResult()
            Catch ex As Exception When ServidorNoDisponibleException.Es(ex)
                ' Second pass with True after the send failed; if Contingencia still leaves resp
                ' Nothing, the user gets MensajeSinServidor as a ServidorNoDisponibleException.
                Contingencia("POST", url, json, req.IntentoId, True, resp)
                If resp Is Nothing Then Throw New ServidorNoDisponibleException(MensajeSinServidor())
            End Try
        End If
        Using resp
            AsegurarExito(resp)
            ' Anotar runs only after AsegurarExito returns, so a save is noted only for a
            ' successful response, whether from the server or from Contingencia.
            ConfirmacionGuardado.Anotar(ruta)
            Return JsonSerializer.Deserialize(Of RegistrarVentaResponseDTO)(resp.Content.ReadAsStringAsync().GetAwaiter().GetResult(), _jsonOpciones)
        End Using
    End Function

    ''' <summary>Importes, descuentos e impuestos de los renglones, calculados por el servidor.</summary>
    Public Function CalcularDetalleVentaLote(lineas As List(Of LineaVentaDTO), sucursalId As Integer, tipoDocumentoCodigo As String, clienteId As Integer?) As List(Of DetalleVentaCalculado)
        ' clienteId is appended only when present; tipo is escaped, with Nothing sent as empty.
        Return PostearJson(Of List(Of LineaVentaDTO), List(Of DetalleVentaCalculado))(
            $"/api/documentos/calcular-detalle-venta-lote?sucursalId={sucursalId}&tipo={Uri.EscapeDataString(If(tipoDocumentoCodigo, ""))}" &
            If(clienteId.HasValue, "&clienteId=" & clienteId.Value, ""), lineas)
    End Function

    Public Function EvaluarBajoCosto(sucursalId As Integer, renglones As List(Of RenglonBajoCostoDTO), clienteId As Integer?) As EvaluacionBajoCostoDTO
        ' Branch, lines and client are wrapped in one request DTO; the evaluation comes back as a
        ' single object.
        Return PostearJson(Of EvaluarBajoCostoRequestDTO, EvaluacionBajoCostoDTO)("/api/ventas/bajo-costo/evaluar",
            New EvaluarBajoCostoRequestDTO With {.SucursalId = sucursalId, .Renglones = renglones, .ClienteId = clienteId})
    End Function

    ''' <summary>Por renglon, si su precio pide autorizacion de CAMBIO_PRECIO.</summary>
    Public Function EvaluarCambiosPrecio(renglones As List(Of RenglonPrecioDTO)) As List(Of Boolean)
        ' Only the Requiere list of the response is returned.
        Return PostearJson(Of EvaluarPreciosRequestDTO, EvaluacionPreciosDTO)("/api/autorizacion-cambio-precio/evaluar",
            New EvaluarPreciosRequestDTO With {.Renglones = renglones}).Requiere
    End Function

    Public Function ObtenerPrecioVenta(articuloId As Integer, sucursalId As Integer, listaPrecioId As Integer, cantidad As Decimal) As Decimal
        ' InvariantCulture keeps the decimal point, so 1.5 is sent as "1.5" even where the machine
        ' culture would write "1,5".
        Return ObtenerJson(Of DecimalResponseDTO)($"/api/documentos/precio-venta?articuloId={articuloId}&sucursalId={sucursalId}&listaPrecioId={listaPrecioId}&cantidad={cantidad.ToString(CultureInfo.InvariantCulture)}").Valor
    End Function

    ''' <summary>Modo del margen de la empresa: VENTA (sobre venta) o COSTO.</summary>
    Public Function ObtenerModoMargen() As String
        Dim r = ObtenerJson(Of MargenModoDTO)("/api/sistema/margen-modo")
        ' A missing response or a blank mode falls back to "VENTA".
        Return If(String.IsNullOrWhiteSpace(r?.Modo), "VENTA", r.Modo)
    End Function

    Public Function ObtenerFaltantesFiscales(clienteId As Integer, articulosIds As List(Of Integer)) As FacturacionElectronicaPos.FaltantesFiscalesDTO
        ' String.Join turns ids 5, 9 and 12 into "5,9,12", unescaped; an empty list sends
        ' "articulos=".
        Return ObtenerJson(Of FacturacionElectronicaPos.FaltantesFiscalesDTO)($"/api/facturacion/faltantes-fiscales?clienteId={clienteId}&articulos={String.Join(",", articulosIds)}")
    End Function

    Public Function ObtenerTiposPorProcesoNegocio(procesoNegocio As String) As DataTable
        ' The business process is escaped into the route as a path segment.
        Return ApiTabla($"/api/tipos-documento-admin/por-proceso/{Uri.EscapeDataString(procesoNegocio)}")
    End Function

    ''' <summary>Tipos de documento con que vende el punto de venta (solo el ticket de mostrador si la caja no cobra).</summary>
    Public Function ObtenerTiposParaVenta(soloTicketMostrador As Boolean) As DataTable
        ' The Boolean is interpolated as "True" or "False".
        Return ApiTabla($"/api/tipos-documento-admin/para-venta?soloTicketMostrador={soloTicketMostrador}")
    End Function

    Public Function ObtenerUsosCfdi(clienteId As Integer?) As DataTable
        ' With clienteId 8 the route gains "?clienteId=8"; without one it is the bare route.
        Return ApiTabla("/api/facturacion/usos-cfdi" & If(clienteId.HasValue, "?clienteId=" & clienteId.Value, ""))
    End Function

    ''' <summary>Lista de precios, credito, saldo y datos del cliente para el documento (Nothing si no existe).</summary>
    Public Function ObtenerClienteInfoParaDocumento(clienteId As Integer, sucursalId As Integer) As ClienteInfoDocumentoDTO
        ' Returned as ObtenerJson yields it.
        Return ObtenerJson(Of ClienteInfoDocumentoDTO)($"/api/documentos/cliente-info/{clienteId}?sucursalId={sucursalId}")
    End Function

    Public Function PermiteVenderSinExistencia(empresaId As Integer) As Boolean
        ' Goes through ValorBooleano, so a missing response means False.
        Return ValorBooleano($"/api/sistema/permite-vender-sin-existencia?empresaId={empresaId}")
    End Function

    Public Function CalcularDescuentoCascadaCliente(clienteId As Integer) As Decimal
        ' Only the Valor of the response is returned.
        Return ObtenerJson(Of DecimalResponseDTO)($"/api/documentos/descuento-cascada-cliente/{clienteId}").Valor
    End Function

    ''' <summary>Los componentes de un paquete con su precio repartido para la cantidad de paquetes.</summary>
    Public Function ExplotarKit(kitArticuloId As Integer, sucursalId As Integer, listaPrecioId As Integer, cantidadKits As Decimal) As ExplosionKitDTO
        ' The kit count goes out with InvariantCulture, like the price query, so 2.5 stays "2.5".
        Return ObtenerJson(Of ExplosionKitDTO)($"/api/kits/{kitArticuloId}/explotar?sucursalId={sucursalId}&listaPrecioId={listaPrecioId}&cantidad={cantidadKits.ToString(CultureInfo.InvariantCulture)}")
    End Function

    Public Function ObtenerDocumentoParaConsulta(documentoId As Long) As DocumentoConsultaDTO
        Return ObtenerJson(Of DocumentoConsultaDTO)($"/api/documentos/{documentoId}/consulta")
    End Function

    ''' <summary>Folio con serie del documento, como lo ve el usuario.</summary>
    Public Function FolioVisibleDeDocumento(documentoId As Long) As String
        ' Any exception from the lookup is swallowed here: this method never fails, it falls back.
        Try
            Dim d = ObtenerDocumentoParaConsulta(documentoId)
            If d IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(d.FolioTexto) Then Return d.FolioTexto
        Catch
        End Try
        ' When the lookup fails or FolioTexto is blank, the raw id is shown, so document 4512
        ' appears as "4512".
        Return documentoId.ToString()
    End Function

    ''' <summary>Renglones del documento anterior que aun se pueden jalar (pendientes), a precio de la lista dada.</summary>
    Public Function ObtenerLineasDisponiblesParaJalarVenta(documentoId As Long, sucursalId As Integer, listaPrecioId As Integer, corrigeDocumentoId As Long) As List(Of LineaVentaDisponibleDTO)
        ' The corrige parameter is added only when corrigeDocumentoId is greater than 0; 0 or a
        ' negative value leaves it out.
        Return ObtenerJson(Of List(Of LineaVentaDisponibleDTO))($"/api/documentos/lineas-disponibles-venta/{documentoId}?sucursalId={sucursalId}&listaPrecioId={listaPrecioId}" &
                                                              If(corrigeDocumentoId > 0, "&corrige=" & corrigeDocumentoId, ""))
    End Function

    Public Function ObtenerPesosUnitarios(articuloIds As List(Of Integer)) As List(Of PesoArticuloDTO)
        ' The id list goes in the POST body, so long lists do not lengthen the route.
        Return PostearJson(Of List(Of Integer), List(Of PesoArticuloDTO))("/api/documentos/pesos-unitarios", articuloIds)
    End Function

    ''' <summary>Partidas del documento cuyo precio de lista cambio desde que se emitio.</summary>
    Public Function ObtenerCambiosDesdeDocumento(documentoId As Long) As List(Of PartidaPrecioCambiadoDTO)
        Return ObtenerJson(Of List(Of PartidaPrecioCambiadoDTO))($"/api/precios/cambios-desde-documento/{documentoId}")
    End Function

    Public Function ExigeAutorizacionCambioPrecio(cajaId As Integer?) As Boolean
        ' Without cajaId the bare route is asked; a missing response means False.
        Return ValorBooleano("/api/caja/exige-autorizacion-cambio-precio" & If(cajaId.HasValue, "?cajaId=" & cajaId.Value, ""))
    End Function

    Public Function ObtenerMonedaPredeterminadaId() As Integer
        ' Only the Id of the response is returned.
        Return ObtenerJson(Of IdResponseDTO)("/api/caja/moneda-predeterminada-id").Id
    End Function

    ''' <summary>Forma y metodo de pago SAT de la factura; devuelve su resumen antes de timbrar.</summary>
    Public Function CambiarFormaPagoCfdi(documentoId As Long, formaPago As String, metodoPago As String) As FacturacionElectronicaPos.ResumenTimbradoDTO
        ' The acting user comes from Sesion.UsuarioActualID, not from a parameter.
        Return ApiPost(Of FacturacionElectronicaPos.ResumenTimbradoDTO)($"/api/facturacion/{documentoId}/forma-pago",
            New With {.FormaPago = formaPago, .MetodoPago = metodoPago, .UsuarioId = Sesion.UsuarioActualID})
    End Function

    ''' <summary>Timbra el documento; con uso, forma o metodo (el orden de TimbrarDocumentoRequestDTO) los cambia antes.</summary>
    Public Function TimbrarDocumento(documentoId As Long, usuarioId As Integer, usoCfdi As String,
                                     Optional formaPago As String = Nothing, Optional metodoPago As String = Nothing) As FacturacionElectronicaPos.ResultadoTimbradoDTO
        ' Omitted formaPago and metodoPago go in the body as Nothing next to usoCfdi.
        Return ApiPost(Of FacturacionElectronicaPos.ResultadoTimbradoDTO)("/api/facturacion/timbrar",
            New With {.DocumentoId = documentoId, .UsuarioId = usuarioId, .UsoCfdi = usoCfdi, .FormaPago = formaPago, .MetodoPago = metodoPago})
    End Function

    Public Function RetencionCaptura(req As FacturacionElectronicaPos.RetencionCapturaRequestDTO) As FacturacionElectronicaPos.RetencionCapturaDTO
        ' Posts the caller's request DTO as it is.
        Return PostearJson(Of FacturacionElectronicaPos.RetencionCapturaRequestDTO, FacturacionElectronicaPos.RetencionCapturaDTO)("/api/facturacion/retencion-captura", req)
    End Function

    ''' <summary>Imprime el ticket de la venta en la impresora de la caja (el servidor lo arma y lo manda).</summary>
    Public Sub ImprimirTicket(documentoId As Long, Optional cajaId As Integer? = Nothing)
        ' No body; cajaId is added to the query only when given, so without it the server picks
        ' the printer.
        PostearJson(Of Object, Object)($"/api/tickets/venta/{documentoId}/imprimir" & If(cajaId.HasValue, "?cajaId=" & cajaId.Value, ""), Nothing)
    End Sub

    ''' <summary>Texto del ticket de una factura (con su QR) para imprimirlo en esta maquina.</summary>
    Public Function ImprimirTicketFactura(documentoId As Long) As String
        ' Only fetches the ticket text from the response; printing it on this machine is left to
        ' the caller.
        Return ObtenerJson(Of GenerarTicketCfdi.TicketCfdiDTO)($"/api/facturacion/{documentoId}/cfdi-ticket").Texto
    End Function

    Public Function BuscarDocumentoCadena(procesoNegocio As String, ordenProcesoMaximo As Integer, columnaTercero As String, terceroId As Integer?,
                                          ordenProcesoExacto As Boolean, filtrarAlmacenPropio As Boolean, filtrarAlmacenViaReferencia As Boolean,
                                          restringirSucursalId As Integer?, filtro As String) As DataTable
        ' Booleans go as "True" or "False"; terceroId and restringirSucursalId are appended only
        ' when set, while filtro always closes the query, empty when Nothing.
        Return ApiTabla($"/api/documentos/buscar-cadena?procesoNegocio={Uri.EscapeDataString(If(procesoNegocio, ""))}&ordenProcesoMaximo={ordenProcesoMaximo}" &
                        $"&columnaTercero={Uri.EscapeDataString(If(columnaTercero, ""))}" & If(terceroId.HasValue, "&terceroId=" & terceroId.Value, "") &
                        $"&ordenProcesoExacto={ordenProcesoExacto}&filtrarAlmacenPropio={filtrarAlmacenPropio}&filtrarAlmacenViaReferencia={filtrarAlmacenViaReferencia}" &
                        If(restringirSucursalId.HasValue, "&restringirSucursalId=" & restringirSucursalId.Value, "") & "&filtro=" & Uri.EscapeDataString(If(filtro, "")))
    End Function

    ''' <summary>PDF carta del documento en su formato impreso.</summary>
    Public Function PdfCartaDocumento(documentoId As Long) As Byte()
        ' The second argument is the message ObtenerPdf receives for a failed generation.
        Return ObtenerPdf($"/api/documentos/{documentoId}/pdf", "No se pudo generar el PDF del documento.")
    End Function

    Public Function PdfCartaReciboCobranza(documentoId As Long) As Byte()
        ' Same as above for a collection receipt, with its own route and message.
        Return ObtenerPdf($"/api/tickets/recibo-cobranza/{documentoId}/pdf", "No se pudo generar el PDF del recibo.")
    End Function

#End Region

#Region "Caja del punto de venta"

    Public Function ObtenerCajaCobra(cajaId As Integer) As Boolean
        ' The register flags below all go through ValorBooleano, so a missing response reads as
        ' False.
        Return ValorBooleano($"/api/caja/{cajaId}/cobra")
    End Function

    Public Function ObtenerCajaVendeACredito(cajaId As Integer) As Boolean
        Return ValorBooleano($"/api/caja/{cajaId}/vende-a-credito")
    End Function

    Public Function ObtenerCajaModoRapido(cajaId As Integer) As Boolean
        Return ValorBooleano($"/api/caja/{cajaId}/modo-rapido")
    End Function

    Public Function ObtenerCajaMuestraReorden(cajaId As Integer) As Boolean
        Return ValorBooleano($"/api/caja/{cajaId}/muestra-reorden")
    End Function

    Public Sub GuardarCajaModoRapido(cajaId As Integer, rapido As Boolean)
        ' The flag travels as "True" or "False" in the query with no body; the next call uses the
        ' same scheme.
        PostearJson(Of Object, Object)($"/api/caja/{cajaId}/modo-rapido?rapido={rapido}", Nothing)
    End Sub

    Public Sub GuardarCajaModoDetalle(cajaId As Integer, detalle As Boolean)
        PostearJson(Of Object, Object)($"/api/caja/{cajaId}/modo-detalle?detalle={detalle}", Nothing)
    End Sub

    Public Function SucursalPermiteCobranzaCaja(sucursalId As Integer) As Boolean
        ' Branch-level flag, False when the response is missing.
        Return ValorBooleano($"/api/caja/sucursal-permite-cobranza-caja?sucursalId={sucursalId}")
    End Function

    Public Function SucursalPermitePagoProveedoresCaja(sucursalId As Integer) As Boolean
        Return ValorBooleano($"/api/caja/sucursal-permite-pago-proveedores-caja?sucursalId={sucursalId}")
    End Function

    ''' <summary>Surtidores activos de la sucursal.</summary>
    Public Function ObtenerSurtidores(sucursalId As Integer) As List(Of SurtidorDTO)
        ' No empty-list fallback here: Nothing reaches the caller.
        Return ObtenerJson(Of List(Of SurtidorDTO))($"/api/surtidores/para-sucursal/{sucursalId}")
    End Function

    ''' <summary>Almacen de la sucursal cuando la caja no tiene uno: el primero activo de la sucursal.</summary>
    Public Function ObtenerAlmacenPredeterminadoDeSucursal(sucursalId As Integer) As Integer?
        ' Reads the "id" column of every row the branch's warehouse table returns and converts
        ' each one to Integer.
        Dim ids = ObtenerAlmacenesPorSucursal(sucursalId).Rows.Cast(Of DataRow)().Select(Function(r) Convert.ToInt32(r("id"))).ToList()
        If ids.Count = 0 Then Return Nothing
        ' The smallest id is taken, not the first row, so ids 7, 3 and 12 give 3.
        Return ids.Min()
    End Function

    ''' <summary>Terminales (cuentas) de la caja para cobrar con la forma de pago tarjeta dada.</summary>
    Public Function ObtenerOpcionesTerminalCobro(cajaId As Integer, formaPagoId As Integer) As List(Of TerminalOpcionCobroDTO)
        ' Returned as ObtenerJson yields it, without an empty-list fallback.
        Return ObtenerJson(Of List(Of TerminalOpcionCobroDTO))($"/api/cajas/{cajaId}/terminales-cobro?formaPagoId={formaPagoId}")
    End Function

    ''' <summary>El panel de clientes: datos, saldo, y si les falta algo para facturar.</summary>
    Public Function ObtenerCatalogoClientes(filtro As String, soloNoListosFacturar As Boolean, soloListosFacturar As Boolean, soloPendientesValidar As Boolean) As DataTable
        ' The three Boolean filters go as "True" or "False"; filtro is always sent, empty when
        ' Nothing.
        Return ApiTabla($"/api/cxc/catalogo-clientes?filtro={Uri.EscapeDataString(If(filtro, ""))}&soloNoListosFacturar={soloNoListosFacturar}&soloListosFacturar={soloListosFacturar}&soloPendientesValidar={soloPendientesValidar}")
    End Function

    ''' <summary>Segundos que la ventana del cambio queda a la vista en la caja.</summary>
    Public Function ObtenerSegundosCambio(cajaId As Integer) As Integer
        Dim r = ObtenerJson(Of ValorVentaDTO(Of Integer))($"/api/caja/{cajaId}/segundos-cambio")
        ' A missing response or a value of 0 or less falls back to 10 seconds, so 0 gives 10 and
        ' 25 stays 25.
        Return If(r Is Nothing OrElse r.Valor <= 0, 10, r.Valor)
    End Function

#End Region

End Module
