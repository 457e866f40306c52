''' <summary>Las llamadas de pantallas sueltas del cliente (turno vencido, leyendas de copias, borradores,
''' cobro en terminal, forma de pago de un cobro, analisis de pedido, clave de tipo de documento, cajero de
''' prueba, respaldo en la nube, tickets con utilidad) sobre rutas que el servidor ya tiene.</summary>
Partial Public Module ClienteApi

    ''' <summary>
    ''' The session id is interpolated as a plain number, so it needs no URL escaping.
    ''' </summary>
    Public Function VigenciaTurno(sesionId As Long) As VigenciaTurnoDTO
        Return ApiGet(Of VigenciaTurnoDTO)($"/api/caja/turno-vigencia?sesionId={sesionId}")
    End Function

    Public Sub GuardarCopiasTicket(cajaId As Integer, copias As List(Of CopiaTicketDTO))
        ' The cash register id goes in the route and the whole list is the POST body. The response
        ' is read as Object and thrown away, so the caller gets no confirmation value.
        ApiPost(Of Object)($"/api/caja/{cajaId}/copias-ticket/guardar", copias)
    End Sub

    Public Function ListarBorradores(tipo As String) As List(Of BorradoresDocumentoPos.BorradorDTO)
        ' A Nothing tipo becomes an empty string before escaping, because Uri.EscapeDataString
        ' throws on Nothing. When the call yields Nothing, an empty list is returned instead, so
        ' callers can loop over the result without a null check.
        Return If(ApiGet(Of List(Of BorradoresDocumentoPos.BorradorDTO))("/api/borradores?tipo=" & Uri.EscapeDataString(If(tipo, ""))), New List(Of BorradoresDocumentoPos.BorradorDTO))
    End Function

    Public Sub DescartarBorrador(id As Long)
        ' The id travels inside a request object in the body, not in the route.
        ApiPost(Of Object)("/api/borradores/descartar", New BorradorAccionRequestDTO With {.Id = id})
    End Sub

    Public Function CobrarEnTerminal(terminalId As Integer, importe As Decimal, referencia As String, cajaSesionId As Long?, propina As Decimal) As CobroTerminalDTO
        ' UsuarioId is read from Sesion.UsuarioActualID at call time, not passed in. A Nothing
        ' referencia is sent as an empty string, while a Nothing cajaSesionId stays null in the
        ' body.
        Return ApiPost(Of CobroTerminalDTO)("/api/terminal/cobrar", New With {.TerminalId = terminalId, .Importe = importe, .Propina = propina,
                                            .Referencia = If(referencia, ""), .CajaSesionId = cajaSesionId, .UsuarioId = Sesion.UsuarioActualID})
    End Function

    Public Function ConsultarCobroTerminal(id As Long) As CobroTerminalDTO
        ' A charge is looked up by its id in the path, the same id CancelarCobroTerminal takes.
        Return ApiGet(Of CobroTerminalDTO)($"/api/terminal/cobro/{id}")
    End Function

    Public Function CancelarCobroTerminal(id As Long) As CobroTerminalDTO
        ' The POST has no body; the id in the route is the only input.
        Return ApiPost(Of CobroTerminalDTO)($"/api/terminal/cobro/{id}/cancelar", Nothing)
    End Function

    Public Function ObtenerDestinosCambioFormaPago(documentoId As Long) As List(Of DestinoPagoDTO)
        Return If(ApiGet(Of List(Of DestinoPagoDTO))($"/api/cxc/cobro/{documentoId}/destinos-forma-pago"), New List(Of DestinoPagoDTO))
    End Function

    ''' <summary>Cambia la forma de pago de un cobro; devuelve el mensaje del servidor (a donde quedo el dinero).</summary>
    Public Function CambiarFormaPagoCobro(documentoId As Long, formaPagoId As Integer, repositorioId As Integer, terminalId As Integer?, referencia As String, motivo As String) As String
        ' The ?. operator makes the function return Nothing when the response is Nothing, instead
        ' of throwing. Referencia and motivo are sent exactly as given, with no empty-string
        ' substitution.
        Return ApiPost(Of DocumentoIdResponseDTO)("/api/cxc/cobro/forma-pago", New With {.DocumentoId = documentoId, .UsuarioId = Sesion.UsuarioActualID,
            .FormaPagoId = formaPagoId, .RepositorioId = repositorioId, .TerminalId = terminalId, .Referencia = referencia, .Motivo = motivo})?.Mensaje
    End Function

    Public Function AnalisisPedidoProveedor(proveedorId As Integer, almacenId As Integer, excluidos As List(Of Integer)) As List(Of LineaAnalisisPedidoDTO)
        ' The exclusion list goes into the body as received and may be Nothing.
        Return If(ApiPost(Of List(Of LineaAnalisisPedidoDTO))("/api/compras/analisis-proveedor", New SugerenciaPedidoRequestDTO With {
            .ProveedorId = proveedorId, .AlmacenId = almacenId, .ArticulosExcluidos = excluidos}), New List(Of LineaAnalisisPedidoDTO))
    End Function

    Public Function SugerirClaveTipoDocumento(letraModulo As String, direccion As String, procesoNegocio As String) As TiposDocumentoPos.SugerenciaClaveDTO
        ' None of the three arguments is guarded, so each must be non-Nothing or
        ' Uri.EscapeDataString throws before any request is made.
        Return ApiGet(Of TiposDocumentoPos.SugerenciaClaveDTO)("/api/tipos-documento-admin/sugerir-clave?letraModulo=" & Uri.EscapeDataString(letraModulo) &
            "&direccion=" & Uri.EscapeDataString(direccion) & "&procesoNegocio=" & Uri.EscapeDataString(procesoNegocio))
    End Function

    Public Function ObtenerCajasParaCajeroDePrueba() As List(Of CajaPruebaOpcionDTO)
        Return If(ApiGet(Of List(Of CajaPruebaOpcionDTO))("/api/caja-prueba/cajas"), New List(Of CajaPruebaOpcionDTO))
    End Function

    Public Function PrepararCajeroDePrueba(cajaId As Integer) As CajaPruebaListaDTO
        ' The acting user comes from the session, like the other calls here that send UsuarioId.
        Return ApiPost(Of CajaPruebaListaDTO)("/api/caja-prueba/preparar", New PrepararCajaPruebaRequestDTO With {.CajaId = cajaId, .UsuarioId = Sesion.UsuarioActualID})
    End Function

    Public Function ObtenerConfigRespaldoNube() As RespaldoNubePos.RespaldoNubeConfigDTO
        Return ApiGet(Of RespaldoNubePos.RespaldoNubeConfigDTO)("/api/admin/respaldo-nube/config")
    End Function

    Public Sub GuardarConfigRespaldoNube(config As RespaldoNubePos.RespaldoNubeConfigDTO)
        ApiPost(Of Object)("/api/admin/respaldo-nube/config", config)
    End Sub

    Public Function ObtenerEstadoRespaldoNube() As RespaldoNubePos.RespaldoNubeEstadoDTO
        Return ApiGet(Of RespaldoNubePos.RespaldoNubeEstadoDTO)("/api/admin/respaldo-nube/estado")
    End Function

    Public Function ProbarConexionRespaldoNube(config As RespaldoNubePos.RespaldoNubeConfigDTO) As RespaldoNubePos.RespaldoNubeAccionResponseDTO
        ' The configuration to test is taken as an argument, not read from what was stored with
        ' GuardarConfigRespaldoNube.
        Return ApiPost(Of RespaldoNubePos.RespaldoNubeAccionResponseDTO)("/api/admin/respaldo-nube/probar", config)
    End Function

    Public Function EjecutarRespaldoNube() As RespaldoNubePos.RespaldoNubeAccionResponseDTO
        Return ApiPost(Of RespaldoNubePos.RespaldoNubeAccionResponseDTO)("/api/admin/respaldo-nube/ejecutar", Nothing)
    End Function

    Public Function ObtenerBitacoraRespaldo(desde As Date, hasta As Date) As DataTable
        ' Both bounds are formatted as yyyy-MM-dd, so any time of day on desde or hasta is dropped
        ' from the query.
        Return ApiTabla($"/api/admin/respaldo-nube/bitacora?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}")
    End Function

    ''' <summary>Los tickets de venta con su utilidad: de los ultimos dias, o de una fecha exacta; forma vacia = todas.</summary>
    Public Function ObtenerTableroTickets(dias As Integer, forma As String, fecha As Date?) As List(Of TableroPos.TicketUtilidadDTO)
        ' dias is always sent, even when a fecha is given. forma is added only when non-empty and
        ' is escaped, so "tarjeta credito" becomes "&forma=tarjeta%20credito". With forma empty
        ' and no fecha, the URL is just "/api/tablero/tickets?dias=7" for dias = 7.
        Return If(ApiGet(Of List(Of TableroPos.TicketUtilidadDTO))($"/api/tablero/tickets?dias={dias}" &
            If(String.IsNullOrEmpty(forma), "", "&forma=" & Uri.EscapeDataString(forma)) & If(fecha.HasValue, $"&fecha={fecha.Value:yyyy-MM-dd}", "")),
            New List(Of TableroPos.TicketUtilidadDTO))
    End Function

    Public Function ObtenerTableroTicket(documentoId As Long) As TableroPos.TicketDetalleUtilidadDTO
        Return ApiGet(Of TableroPos.TicketDetalleUtilidadDTO)($"/api/tablero/ticket/{documentoId}")
    End Function

End Module
