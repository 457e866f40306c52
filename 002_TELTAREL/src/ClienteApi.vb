' Wraps the server's HTTP endpoints for promotions, articles, user columns and accesses, open
' tickets, caja sessions, inventory cost and unit corrections, tax assignment, and hermanas
' deposits and orders, with one method per endpoint. Every method builds a relative route,
' escaping free text with Uri.EscapeDataString, and hands it to ObtenerJson, ObtenerJsonOPcional
' or PostearJson, naming the request and response types as generic arguments. Tabular answers
' arrive as DataTableJsonDTO and are rebuilt into a DataTable by DataTableJson.DeJson. Scalar
' answers are unwrapped from small DTOs such as IdResponseDTO, FilasAfectadasResponseDTO or
' BooleanResponseDTO. Methods differ on a Nothing response: some fall back to 0 or an empty list,
' others read a property directly.
Partial Public Module ClienteApi


    ' ===== Promociones =====

    Public Function ObtenerPremiosPromocion(promocionId As Integer) As DataTable
        ' The promotion id goes into the path rather than the query. The prize rows come back as
        ' DataTableJsonDTO, and DataTableJson.DeJson turns them into the DataTable the caller
        ' binds.
        Dim json = ObtenerJson(Of DataTableJsonDTO)($"/api/promociones/{promocionId}/premios")
        Return DataTableJson.DeJson(json)
    End Function
    ''' <summary>
    ''' Posts the company id with the whole PromocionInfo in one DTO and returns the new or existing
    ''' id. When PostearJson yields Nothing, the method returns 0, so callers can read 0 as no id
    ''' returned.
    ''' </summary>
    Public Function GuardarPromocion(empresaId As Integer, promocion As PromocionInfo) As Integer
        Dim resp = PostearJson(Of GuardarPromocionRequestDTO, IdResponseDTO)("/api/promociones/guardar",
            New GuardarPromocionRequestDTO With {.EmpresaId = empresaId, .Promocion = promocion})
        Return If(resp IsNot Nothing, resp.Id, 0)
    End Function

    ''' <summary>
    ''' Sends an N-for-M promotion tied to a single articuloId, with lleva and paga passed through
    ''' unchanged as Decimal values. Like GuardarPromocion, a Nothing response gives 0 instead of
    ''' throwing.
    ''' </summary>
    Public Function CrearPromocionNxM(empresaId As Integer, promocion As PromocionInfo, articuloId As Integer, lleva As Decimal, paga As Decimal) As Integer
        Dim resp = PostearJson(Of CrearNxMRequestDTO, IdResponseDTO)("/api/promociones/nxm",
            New CrearNxMRequestDTO With {.EmpresaId = empresaId, .Promocion = promocion, .ArticuloId = articuloId, .Lleva = lleva, .Paga = paga})
        Return If(resp IsNot Nothing, resp.Id, 0)
    End Function
    ''' <summary>
    ''' The response type is Object and the result is discarded, so the caller gets no id for the
    ''' saved condition. Any outcome can only come back through PostearJson itself.
    ''' </summary>
    Public Sub GuardarCondicionPromocion(promocionId As Integer, condicion As CondicionPromocionInfo)
        PostearJson(Of GuardarCondicionPromocionRequestDTO, Object)("/api/promociones/condiciones/guardar",
            New GuardarCondicionPromocionRequestDTO With {.PromocionId = promocionId, .Condicion = condicion})
    End Sub

    Public Sub GuardarPremioPromocion(promocionId As Integer, premio As PremioPromocionInfo)
        PostearJson(Of GuardarPremioPromocionRequestDTO, Object)("/api/promociones/premios/guardar",
            New GuardarPremioPromocionRequestDTO With {.PromocionId = promocionId, .Premio = premio})
    End Sub

    ''' <summary>
    ''' Deletion is a POST to an id-specific route with a Nothing body. Condition and prize ids are
    ''' Long here, while promotion ids elsewhere in this module are Integer.
    ''' </summary>
    Public Sub EliminarCondicionPromocion(id As Long)
        PostearJson(Of Object, Object)($"/api/promociones/condiciones/{id}/eliminar", Nothing)
    End Sub

    Public Sub EliminarPremioPromocion(id As Long)
        PostearJson(Of Object, Object)($"/api/promociones/premios/{id}/eliminar", Nothing)
    End Sub

    ''' <summary>
    ''' Sends the company id, the context and every cart line in one request and gets back the
    ''' computed prizes. If(resp, ...) turns a Nothing response into an empty list, so callers can
    ''' loop without a null check.
    ''' </summary>
    Public Function EvaluarPromociones(empresaId As Integer, contexto As ContextoPromocionDTO, lineas As List(Of LineaCarritoPromoDTO)) As List(Of PremioCalculadoDTO)
        Dim resp = PostearJson(Of EvaluarPromocionesRequestDTO, List(Of PremioCalculadoDTO))("/api/promociones/evaluar",
            New EvaluarPromocionesRequestDTO With {.EmpresaId = empresaId, .Contexto = contexto, .Lineas = lineas})
        Return If(resp, New List(Of PremioCalculadoDTO)())
    End Function


    ' ===== Articulos =====

    Public Function BuscarArticulos(filtro As String, almacenId As Integer?, incluirInactivos As Boolean, ocultarSinExistencia As Boolean, Optional ambito As String = "", Optional paraCompra As Boolean = False) As DataTable
        ' extra collects the optional parameters. Each one starts with '&' because the fixed part
        ' of the route already opens the query with '?filtro='.
        Dim extra = ""
        If paraCompra Then extra &= "&paraCompra=true"
        If almacenId.HasValue Then extra &= $"&almacenId={almacenId.Value}"
        ' A whitespace-only ambito is left out because of IsNullOrWhiteSpace, unlike the
        ' IsNullOrEmpty checks in the other methods, which would send it.
        If Not String.IsNullOrWhiteSpace(ambito) Then extra &= $"&ambito={Uri.EscapeDataString(ambito)}"
        ' A Nothing filtro is sent as an empty value. The Boolean flags are interpolated through
        ' Boolean.ToString, so they appear as True or False. For example, filtro "coca cola",
        ' almacenId 2, ocultarSinExistencia True and the other flags False give
        ' ?filtro=coca%20cola&incluirInactivos=False&ocultarSinExistencia=True&almacenId=2.
        Dim json = ObtenerJson(Of DataTableJsonDTO)(
            $"/api/articulos/buscar?filtro={Uri.EscapeDataString(If(filtro, ""))}&incluirInactivos={incluirInactivos}&ocultarSinExistencia={ocultarSinExistencia}{extra}")
        Return DataTableJson.DeJson(json)
    End Function

    Public Function ObtenerUnidadPorCodigoBarras(articuloId As Integer, codigoBarras As String) As UnidadCodigoBarrasResponseDTO
        ' codigoBarras is escaped without a null fallback, so Nothing makes Uri.EscapeDataString
        ' throw ArgumentNullException before any request is made.
        Return ObtenerJson(Of UnidadCodigoBarrasResponseDTO)($"/api/articulos/{articuloId}/unidad-codigo-barras?codigoBarras={Uri.EscapeDataString(codigoBarras)}")
    End Function

    Public Function ObtenerResumenCostoArticulo(articuloId As Integer) As ArticuloResumenDTO
        Return ObtenerJson(Of ArticuloResumenDTO)($"/api/articulos/{articuloId}/resumen-costo")
    End Function

    Public Function ObtenerArticulosParaCombo(Optional tipoProducto As String = Nothing) As DataTable
        ' tipoProducto is the only parameter, so it opens the query with '?'. Nothing and an empty
        ' string both leave the query off entirely.
        Dim extra = If(String.IsNullOrEmpty(tipoProducto), "", $"?tipoProducto={Uri.EscapeDataString(tipoProducto)}")
        Dim json = ObtenerJson(Of DataTableJsonDTO)($"/api/articulos/para-combo{extra}")
        Return DataTableJson.DeJson(json)
    End Function

    Public Function MotivoNoFacturable(articuloIds As List(Of Integer), Optional clienteId As Integer? = Nothing, Optional sucursalId As Integer? = Nothing) As String
        ' .Texto is read straight from the response, so a Nothing response surfaces as
        ' NullReferenceException rather than an empty string. The optional ids go in the body,
        ' still nullable.
        Return PostearJson(Of MotivoNoFacturableRequestDTO, TextoTicketResponseDTO)("/api/articulos/motivo-no-facturable",
            New MotivoNoFacturableRequestDTO With {.ArticuloIds = articuloIds, .ClienteId = clienteId, .SucursalId = sucursalId}).Texto
    End Function

    Public Function ObtenerCatalogoGeneralArticulos(filtro As String, lineaId As Integer?, soloBascula As Boolean,
                                                    impuesto1Id As Integer?, impuesto2Id As Integer?, almacenId As Integer?, sucursalId As Integer?,
                                                    soloExistencia As Boolean, Optional tipoUnidad As String = Nothing,
                                                    Optional estado As String = Nothing,
                                                    Optional pagina As Integer = 1, Optional tamanoPagina As Integer = 0,
                                                    Optional soloBajoCosto As Boolean = False,
                                                    Optional soloNoListosFacturar As Boolean = False,
                                                    Optional soloListosFacturar As Boolean = False) As DataTable
        ' Each filter below is appended only when it is set. Nullable ids are checked with
        ' HasValue, and strings count as set only when non-empty.
        Dim extra = ""
        If soloBajoCosto Then extra &= "&soloBajoCosto=true"
        If soloNoListosFacturar Then extra &= "&soloNoListosFacturar=true"
        If soloListosFacturar Then extra &= "&soloListosFacturar=true"
        If Not String.IsNullOrEmpty(tipoUnidad) Then extra &= $"&tipoUnidad={Uri.EscapeDataString(tipoUnidad)}"
        If Not String.IsNullOrEmpty(estado) Then extra &= $"&estado={Uri.EscapeDataString(estado)}"
        If lineaId.HasValue Then extra &= $"&lineaId={lineaId.Value}"
        If impuesto1Id.HasValue Then extra &= $"&impuesto1Id={impuesto1Id.Value}"
        If impuesto2Id.HasValue Then extra &= $"&impuesto2Id={impuesto2Id.Value}"
        If almacenId.HasValue Then extra &= $"&almacenId={almacenId.Value}"
        If sucursalId.HasValue Then extra &= $"&sucursalId={sucursalId.Value}"
        ' Paging is sent only when tamanoPagina is positive, and then both values go together.
        ' With the default 0, the pagina argument is ignored. For example, pagina 3 and
        ' tamanoPagina 50 append &pagina=3&tamanoPagina=50.
        If tamanoPagina > 0 Then extra &= $"&pagina={pagina}&tamanoPagina={tamanoPagina}"
        ' filtro, soloBascula and soloExistencia are always in the query. A Nothing filtro becomes
        ' an empty value, and the two flags are sent as True or False.
        Dim json = ObtenerJson(Of DataTableJsonDTO)(
            $"/api/articulos/catalogo-general?filtro={Uri.EscapeDataString(If(filtro, ""))}&soloBascula={soloBascula}&soloExistencia={soloExistencia}{extra}")
        Return DataTableJson.DeJson(json)
    End Function

    ' ===== Usuario: columnas de catalogos =====
    Public Function ObtenerColumnasUsuario() As List(Of ColumnasUsuarioDTO)
        ' A Nothing response becomes an empty list, so a user with no saved columns still gets a
        ' list to iterate.
        Return If(ObtenerJson(Of List(Of ColumnasUsuarioDTO))("/api/usuario/columnas"), New List(Of ColumnasUsuarioDTO)())
    End Function

    Public Function ObtenerAccesosUsuario() As List(Of AccesosUsuarioDTO)
        Return If(ObtenerJson(Of List(Of AccesosUsuarioDTO))("/api/usuario/accesos"), New List(Of AccesosUsuarioDTO)())
    End Function

    Public Sub GuardarAccesosUsuario(dto As AccesosUsuarioDTO)
        ' The DTO returned by PostearJson is discarded, so the sub gives the caller no
        ' confirmation beyond completing without an exception.
        PostearJson(Of AccesosUsuarioDTO, AccesosUsuarioDTO)("/api/usuario/accesos", dto)
    End Sub

    Public Sub GuardarColumnasUsuario(dto As ColumnasUsuarioDTO)
        PostearJson(Of ColumnasUsuarioDTO, ColumnasUsuarioDTO)("/api/usuario/columnas", dto)
    End Sub

    ' ===== Tickets abiertos =====
    Public Function ListarTicketsAbiertos(sucursalId As Integer, cajaSesionId As Long) As List(Of TicketAbiertoDTO)
        ' Both ids are always sent in the query. A Nothing response becomes an empty list of open
        ' tickets.
        Return If(ObtenerJson(Of List(Of TicketAbiertoDTO))($"/api/tickets-abiertos?sucursalId={sucursalId}&cajaSesionId={cajaSesionId}"), New List(Of TicketAbiertoDTO)())
    End Function

    Public Function ConstruirTextoEnvio(ticketId As Long) As String
        ' .Texto is read directly, so the method relies on ObtenerJson returning an object for any
        ' ticket id it is given.
        Return ObtenerJson(Of TextoTicketResponseDTO)($"/api/tickets/envio/{ticketId}").Texto
    End Function

    Public Function GuardarTicketAbierto(req As GuardarTicketAbiertoRequestDTO) As TicketAbiertoDTO
        Return PostearJson(Of GuardarTicketAbiertoRequestDTO, TicketAbiertoDTO)("/api/tickets-abiertos", req)
    End Function

    Public Function RetomarTicketAbierto(id As Long, req As RetomarTicketRequestDTO) As TicketRetomadoDTO
        Return PostearJson(Of RetomarTicketRequestDTO, TicketRetomadoDTO)($"/api/tickets-abiertos/{id}/retomar", req)
    End Function

    ''' <summary>
    ''' accion becomes a path segment exactly as given, without escaping, so it must be a plain
    ''' segment name. The same request and response DTOs serve every action.
    ''' </summary>
    Public Function AccionTicketAbierto(id As Long, accion As String, req As TicketAccionRequestDTO) As TicketAccionRespuestaDTO
        Return PostearJson(Of TicketAccionRequestDTO, TicketAccionRespuestaDTO)($"/api/tickets-abiertos/{id}/{accion}", req)
    End Function

    Public Function ObtenerEquipoDelTurno(cajaSesionId As Long) As EquipoTurnoDTO
        Return ObtenerJson(Of EquipoTurnoDTO)($"/api/caja/sesion/{cajaSesionId}/equipo")
    End Function

    Public Function PasarTurnoAEsteEquipo(cajaSesionId As Long, usuarioId As Integer, ficha As String) As EquipoTurnoDTO
        ' The session id goes in the path, while usuarioId and ficha travel in the body. The
        ' updated EquipoTurnoDTO is returned as is.
        Return PostearJson(Of PasarTurnoEquipoRequestDTO, EquipoTurnoDTO)($"/api/caja/sesion/{cajaSesionId}/pasar-a-este-equipo",
            New PasarTurnoEquipoRequestDTO With {.UsuarioId = usuarioId, .Ficha = ficha})
    End Function

    Public Function CajasDestinoTicket(sucursalId As Integer, cajaSesionId As Long) As List(Of CajaDestinoTicketDTO)
        ' Uses the same sucursalId and cajaSesionId query as ListarTicketsAbiertos. A Nothing
        ' response becomes an empty list.
        Return If(ObtenerJson(Of List(Of CajaDestinoTicketDTO))($"/api/tickets-abiertos/cajas-destino?sucursalId={sucursalId}&cajaSesionId={cajaSesionId}"), New List(Of CajaDestinoTicketDTO)())
    End Function

    Public Function ObtenerConfiguracionImpuestosEmpresaArticulos(empresaId As Integer) As DataTable
        Dim json = ObtenerJson(Of DataTableJsonDTO)($"/api/articulos/config-impuestos-empresa/{empresaId}")
        Return DataTableJson.DeJson(json)
    End Function

    Public Function ObtenerIndicadoresImpuestoClaveSat(clave As String) As DataTable
        ' A Nothing clave is sent as an empty value instead of making EscapeDataString throw.
        Dim json = ObtenerJson(Of DataTableJsonDTO)($"/api/articulos/clave-sat-indicadores-impuesto?clave={Uri.EscapeDataString(If(clave, ""))}")
        Return DataTableJson.DeJson(json)
    End Function
    Public Function ActualizarCatalogoSatProdServ(Optional urlDirecta As String = Nothing) As ActualizarCatalogoSatResultado
        ' This is the only call in this module that gives PostearJson a third argument,
        ' _httpImportacionLarga. urlDirecta left as Nothing is carried unchanged in the request
        ' DTO.
        Return PostearJson(Of ActualizarCatalogoSatRequestDTO, ActualizarCatalogoSatResultado)(
        "/api/catalogos-sat/actualizar-prod-serv", New ActualizarCatalogoSatRequestDTO With {.UrlDirecta = urlDirecta}, _httpImportacionLarga)
    End Function

    Public Function ObtenerArticuloDetalle(articuloId As Integer) As DataTable
        Dim json = ObtenerJson(Of DataTableJsonDTO)($"/api/articulos/{articuloId}/detalle")
        Return DataTableJson.DeJson(json)
    End Function

    Public Sub ActualizarNombreCorto(articuloId As Integer, nombreCorto As String)
        PostearJson(Of NombreCortoRequestDTO, Object)($"/api/articulos/{articuloId}/nombre-corto", New NombreCortoRequestDTO With {.NombreCorto = nombreCorto})
    End Sub

    Public Function GuardarArticulo(dto As ArticuloGuardarDTO) As Integer
        ' .Id is read directly from the response, unlike GuardarPromocion, so there is no 0
        ' fallback here.
        Return PostearJson(Of ArticuloGuardarDTO, IdResponseDTO)("/api/articulos/guardar", dto).Id
    End Function

    Public Function ObtenerProveedoresDeArticulo(articuloId As Integer) As List(Of ArticuloProveedorDTO)
        ' There is no fallback here: whatever ObtenerJson returns, Nothing included, reaches the
        ' caller, unlike ObtenerPendientesArticulo below.
        Return ObtenerJson(Of List(Of ArticuloProveedorDTO))($"/api/articulos/{articuloId}/proveedores")
    End Function

    Public Function GuardarProveedoresDeArticulo(articuloId As Integer,
                                                 proveedores As IEnumerable(Of ArticuloProveedorDTO)) As List(Of ArticuloProveedorDTO)
        ' proveedores.ToList() materializes the sequence when the DTO is built. A lazy source is
        ' enumerated once at that point, and Nothing throws ArgumentNullException. The list
        ' returned by the server is passed back.
        Return PostearJson(Of ArticuloProveedoresGuardarDTO, List(Of ArticuloProveedorDTO))(
            $"/api/articulos/{articuloId}/proveedores",
            New ArticuloProveedoresGuardarDTO With {.Proveedores = proveedores.ToList()})
    End Function

    Public Function ObtenerPendientesArticulo(articuloId As Integer) As List(Of DiagnosticoImpuestosPos.ProblemaImpuestoDTO)
        ' A Nothing response becomes an empty list, so "no pendientes" and "no answer" look the
        ' same to the caller.
        Return If(ObtenerJson(Of List(Of DiagnosticoImpuestosPos.ProblemaImpuestoDTO))($"/api/articulos/{articuloId}/pendientes"),
                  New List(Of DiagnosticoImpuestosPos.ProblemaImpuestoDTO)())
    End Function

    Public Function ObtenerInfoParaRenglonCompra(articuloId As Integer) As ArticuloParaCompraDTO
        ' Uses ObtenerJsonOPcional, whose Nothing result BuscarArticuloExacto tests, so callers of
        ' this method need to handle Nothing too.
        Return ObtenerJsonOPcional(Of ArticuloParaCompraDTO)($"/api/articulos/{articuloId}/info-para-renglon-compra")
    End Function

    Public Function BuscarArticuloExacto(texto As String, Optional paraCompra As Boolean = False) As Integer?
        ' texto has no null fallback, so Nothing throws in EscapeDataString. paraCompra is
        ' appended only when True.
        Dim resp = ObtenerJsonOPcional(Of IdResponseDTO)($"/api/articulos/buscar-exacto?texto={Uri.EscapeDataString(texto)}" & If(paraCompra, "&paraCompra=true", ""))
        ' Both branches are Integer?, so an absent response becomes an empty Integer? and not 0.
        ' The explicit CType keeps the If typed as Integer? instead of Integer.
        Return If(resp IsNot Nothing, New Integer?(resp.Id), CType(Nothing, Integer?))
    End Function

    Public Function RequiereControlAuxiliar(articuloId As Integer) As Boolean
        ' .Valor is read directly from BooleanResponseDTO, with no default for a Nothing response.
        Return ObtenerJson(Of BooleanResponseDTO)($"/api/articulos/{articuloId}/requiere-control-auxiliar").Valor
    End Function

    Public Function ObtenerInfoParaRenglonVenta(articuloId As Integer) As ArticuloParaVentaDTO
        Return ObtenerJsonOPcional(Of ArticuloParaVentaDTO)($"/api/articulos/{articuloId}/info-para-renglon-venta")
    End Function

    Public Function ObtenerUnidadesMasUsadas() As DataTable
        Dim json = ObtenerJson(Of DataTableJsonDTO)("/api/articulos/unidades-mas-usadas")
        Return DataTableJson.DeJson(json)
    End Function

    Public Function ObtenerLineasParaVenta(Optional almacenId As Integer? = Nothing, Optional ocultarSinExistencia As Boolean = False) As DataTable
        ' ocultarSinExistencia is always sent, so it opens the query with '?', and the optional
        ' almacenId follows with '&'.
        Dim extra = $"?ocultarSinExistencia={ocultarSinExistencia}"
        If almacenId.HasValue Then extra &= $"&almacenId={almacenId.Value}"
        Dim json = ObtenerJson(Of DataTableJsonDTO)($"/api/articulos/lineas-para-venta{extra}")
        Return DataTableJson.DeJson(json)
    End Function

    Public Function ObtenerMasVendidosParaVentaTiles(almacenId As Integer?, ocultarSinExistencia As Boolean) As DataTable
        ' This method writes the flag as lowercase true or false explicitly, while the
        ' neighbouring methods interpolate the Boolean and send True or False.
        Dim extra = $"?ocultarSinExistencia={If(ocultarSinExistencia, "true", "false")}"
        If almacenId.HasValue Then extra &= $"&almacenId={almacenId.Value}"
        Dim json = ObtenerJson(Of DataTableJsonDTO)($"/api/articulos/mas-vendidos-tiles{extra}")
        Return DataTableJson.DeJson(json)
    End Function

    Public Function ObtenerProductosParaVentaTiles(lineaId As Integer?, almacenId As Integer?, ocultarSinExistencia As Boolean, Optional paraCompra As Boolean = False) As DataTable
        ' The order is fixed: ocultarSinExistencia opens the query, then paraCompra when True,
        ' then lineaId and almacenId only when they have values.
        Dim extra = $"?ocultarSinExistencia={ocultarSinExistencia}" & If(paraCompra, "&paraCompra=true", "")
        If lineaId.HasValue Then extra &= $"&lineaId={lineaId.Value}"
        If almacenId.HasValue Then extra &= $"&almacenId={almacenId.Value}"
        Dim json = ObtenerJson(Of DataTableJsonDTO)($"/api/articulos/productos-para-venta-tiles{extra}")
        Return DataTableJson.DeJson(json)
    End Function

    Public Function ObtenerMatrizDeLinea(lineaId As Integer) As DataTable
        Dim json = ObtenerJson(Of DataTableJsonDTO)($"/api/articulos/matriz-pos?lineaId={lineaId}")
        Return DataTableJson.DeJson(json)
    End Function

    Public Function MoverProductoEnMatriz(articuloId As Integer, desplazamiento As Integer) As Integer
        ' The offset travels in the query string with an empty body. The Id in the response is
        ' returned as an Integer and read without a null check.
        Dim resp = PostearJson(Of Object, IdResponseDTO)($"/api/articulos/{articuloId}/matriz-pos/mover?desplazamiento={desplazamiento}", Nothing)
        Return resp.Id
    End Function

    Public Function VolverMatrizAAutomatico(lineaId As Integer) As Integer
        ' Returns the Filas count reported by the server for the line whose matrix was reset.
        Dim resp = PostearJson(Of Object, FilasAfectadasResponseDTO)($"/api/articulos/matriz-pos/{lineaId}/automatico", Nothing)
        Return resp.Filas
    End Function

    Public Function ObtenerConfiguracionReorden() As ReordenConfiguracionDTO
        Return ObtenerJson(Of ReordenConfiguracionDTO)("/api/inventario/puntos-reorden/configuracion")
    End Function

    Public Function RecalcularPuntosReorden(diasCobertura As Integer, diasHistoria As Integer, Optional autoHora As Integer = -2) As ReordenResultadoDTO
        ' Both day counts are always sent, in the query string, with a Nothing body.
        Dim ruta = $"/api/inventario/puntos-reorden/recalcular?diasCobertura={diasCobertura}&diasHistoria={diasHistoria}"
        ' autoHora is sent only when it is -1 or greater. The default -2 leaves it out, so -1 and
        ' non-negative values reach the server while anything below -1 is dropped. For example,
        ' autoHora 6 appends &autoHora=6.
        If autoHora >= -1 Then ruta &= $"&autoHora={autoHora}"
        Return PostearJson(Of Object, ReordenResultadoDTO)(ruta, Nothing)
    End Function

    Public Function ObtenerArticulosSinVenta() As DataTable
        Dim json = ObtenerJson(Of DataTableJsonDTO)("/api/inventario/sin-venta")
        Return DataTableJson.DeJson(json)
    End Function

    Public Function ObtenerResumenSinVenta() As SinVentaResumenDTO
        Return ObtenerJson(Of SinVentaResumenDTO)("/api/inventario/sin-venta/resumen")
    End Function

    Public Function ObtenerCorreccionCosto(articuloId As Integer) As CorreccionCostoVistaDTO
        ' The id is joined with &, which converts the Integer to text in the path. There is no
        ' query string.
        Return ObtenerJson(Of CorreccionCostoVistaDTO)("/api/inventario/corregir-costo/" & articuloId)
    End Function

    Public Function CorregirCosto(req As CorregirCostoRequestDTO) As CorreccionCostoResultadoDTO
        ' Paired with ObtenerCorreccionCosto: the view is read with the id, and the correction is
        ' posted as a whole request DTO.
        Return PostearJson(Of CorregirCostoRequestDTO, CorreccionCostoResultadoDTO)("/api/inventario/corregir-costo", req)
    End Function

    Public Function RecalcularCostoVistaPrevia(req As RecalcularCostoRequestDTO) As RecalculoCostoResultadoDTO
        ' Uses the same RecalcularCostoRequestDTO as RecalcularCosto below. Only the route
        ' differs, so a preview and its apply call can share one request object.
        Return PostearJson(Of RecalcularCostoRequestDTO, RecalculoCostoResultadoDTO)("/api/inventario/recalcular-costo/vista-previa", req)
    End Function

    Public Function RecalcularCosto(req As RecalcularCostoRequestDTO) As RecalculoCostoResultadoDTO
        Return PostearJson(Of RecalcularCostoRequestDTO, RecalculoCostoResultadoDTO)("/api/inventario/recalcular-costo", req)
    End Function

    Public Function ObtenerHistorialRecalculosCosto() As DataTable
        Dim json = ObtenerJson(Of DataTableJsonDTO)("/api/inventario/recalculos-costo")
        Return DataTableJson.DeJson(json)
    End Function

    Public Function ObtenerComprasUnidadSospechosa(desde As Date, hasta As Date) As List(Of RenglonUnidadSospechosaDTO)
        ' Both dates are formatted yyyy-MM-dd with InvariantCulture, so only the calendar day is
        ' sent and the text does not depend on the user's culture. A time of day on desde or hasta
        ' is dropped.
        Return ObtenerJson(Of List(Of RenglonUnidadSospechosaDTO))(
        "/api/inventario/unidad-compra/sospechosos?desde=" & desde.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) &
        "&hasta=" & hasta.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture))
    End Function

    Public Function CorregirUnidadCompraVistaPrevia(req As CorregirUnidadCompraRequestDTO) As CorreccionUnidadResultadoDTO
        ' This preview and CorregirUnidadCompra take the same DTO and differ only in route, so one
        ' request object can be previewed and then applied.
        Return PostearJson(Of CorregirUnidadCompraRequestDTO, CorreccionUnidadResultadoDTO)("/api/inventario/unidad-compra/vista-previa", req)
    End Function

    Public Function CorregirUnidadCompra(req As CorregirUnidadCompraRequestDTO) As CorreccionUnidadResultadoDTO
        Return PostearJson(Of CorregirUnidadCompraRequestDTO, CorreccionUnidadResultadoDTO)("/api/inventario/unidad-compra/corregir", req)
    End Function

    Public Function ObtenerCorreccionCostosCompra(documentoId As Long) As CorreccionCostosVistaDTO
        Return ObtenerJson(Of CorreccionCostosVistaDTO)("/api/compras/" & documentoId & "/correccion-costos")
    End Function

    Public Function CorregirCostosCompra(req As CorregirCostosCompraRequestDTO) As CorreccionCostosResultadoDTO
        ' The document id in the route is taken from req.DocumentoId, and the same req is the
        ' body, so req must not be Nothing.
        Return PostearJson(Of CorregirCostosCompraRequestDTO, CorreccionCostosResultadoDTO)("/api/compras/" & req.DocumentoId & "/corregir-costos", req)
    End Function

    Public Function DesactivarSinVenta(ids As List(Of Integer)) As Integer
        ' The id list goes in the body, and the returned Filas count is what the server reports as
        ' deactivated.
        Return PostearJson(Of DesactivarSinVentaRequestDTO, FilasAfectadasResponseDTO)("/api/inventario/sin-venta/desactivar", New DesactivarSinVentaRequestDTO With {.Ids = ids}).Filas
    End Function

    Public Function ObtenerRevisionUnidades() As DataTable
        Dim json = ObtenerJson(Of DataTableJsonDTO)("/api/inventario/unidades/revision")
        Return DataTableJson.DeJson(json)
    End Function

    Public Function ObtenerResumenRevisionUnidades() As RevisionUnidadesResumenDTO
        Return ObtenerJson(Of RevisionUnidadesResumenDTO)("/api/inventario/unidades/resumen")
    End Function

    Public Function CorregirFactorUnidad(articuloId As Integer, presentacionId As Integer, opcion As String) As String
        ' Returns only the Mensaje text from the response. The opcion string is passed through
        ' unchanged.
        Return PostearJson(Of CorregirFactorUnidadRequestDTO, MensajeDTO)("/api/inventario/unidades/corregir-factor",
            New CorregirFactorUnidadRequestDTO With {.ArticuloId = articuloId, .PresentacionId = presentacionId, .Opcion = opcion}).Mensaje
    End Function

    Public Function CorregirUnidadDelProducto() As Integer
        Return PostearJson(Of Object, FilasAfectadasResponseDTO)("/api/inventario/unidades/corregir-producto", Nothing).Filas
    End Function

    Public Function VistaPreviaProveedoresPorCompra(desde As Date, sucursalId As Integer) As RegeneracionProveedoresDTO
        ' The {desde:yyyy-MM-dd} format keeps only the date part in the query. The apply method
        ' below sends desde as a Date inside its body instead.
        Return ObtenerJson(Of RegeneracionProveedoresDTO)($"/api/compras/proveedores-por-compra/vista-previa?desde={desde:yyyy-MM-dd}&sucursalId={sucursalId}")
    End Function

    Public Function AplicarProveedoresPorCompra(desde As Date, sucursalId As Integer) As RegeneracionProveedoresDTO
        ' Posts the same desde and sucursalId as the preview, but in a request DTO rather than the
        ' query string.
        Return PostearJson(Of AplicarRegeneracionProveedoresRequestDTO, RegeneracionProveedoresDTO)("/api/compras/proveedores-por-compra/aplicar", New AplicarRegeneracionProveedoresRequestDTO With {.Desde = desde, .SucursalId = sucursalId})
    End Function

    Public Function ObtenerImpuestosPorLinea() As DataTable
        Dim json = ObtenerJson(Of DataTableJsonDTO)("/api/articulos/impuestos-por-linea")
        Return DataTableJson.DeJson(json)
    End Function

    Public Function ObtenerDiagnosticoImpuestos() As DataTable
        Dim json = ObtenerJson(Of DataTableJsonDTO)("/api/articulos/diagnostico-impuestos")
        Return DataTableJson.DeJson(json)
    End Function

    Public Function DesactivarArticulosConImpuestosInvalidos() As Integer
        ' POST with a Nothing body; the Filas count of affected articles is the result.
        Return PostearJson(Of Object, FilasAfectadasResponseDTO)("/api/articulos/desactivar-impuestos-invalidos", Nothing).Filas
    End Function

    Public Function ObtenerImpuestosPorFamilia() As DataTable
        Dim json = ObtenerJson(Of DataTableJsonDTO)("/api/articulos/impuestos-por-familia")
        Return DataTableJson.DeJson(json)
    End Function

    ' Nombres cortos
    Public Function ObtenerVistaPreviaNombresCortos() As DataTable
        Dim json = ObtenerJson(Of DataTableJsonDTO)("/api/articulos/nombres-cortos/preview")
        Return DataTableJson.DeJson(json)
    End Function

    Public Function GenerarNombresCortos(soloVacios As Boolean) As (Escritos As Integer, SinCambio As Integer, Duplicados As Integer)
        ' The only input is the SoloVacios flag in the body. The three counters are read directly
        ' from the response.
        Dim resp = PostearJson(Of GenerarNombresCortosRequestDTO, NombresCortosResponseDTO)("/api/articulos/nombres-cortos/generar", New GenerarNombresCortosRequestDTO With {.SoloVacios = soloVacios})
        ' The counters are repacked into a named tuple, so callers write result.Escritos,
        ' result.SinCambio and result.Duplicados.
        Return (resp.Escritos, resp.SinCambio, resp.Duplicados)
    End Function

    Public Function SembrarSaldoInicialInventario() As Integer
        ' The result is the Id field of the response, read without a null check.
        Return PostearJson(Of Object, IdResponseDTO)("/api/inventario/saldo-inicial/sembrar", Nothing).Id
    End Function

    Public Function AplicarImpuestosPorFamilia(soloSinImpuesto As Boolean) As (Iva As Integer, Ieps As Integer, Desactivados As Integer, Reactivados As Integer)
        Dim resp = PostearJson(Of AplicarImpuestosFamiliaRequestDTO, ImpuestosFamiliaResponseDTO)("/api/articulos/aplicar-impuestos-por-familia", New AplicarImpuestosFamiliaRequestDTO With {.SoloSinImpuesto = soloSinImpuesto})
        ' The four counters from ImpuestosFamiliaResponseDTO are repacked into a named tuple in
        ' the same order: Iva, Ieps, Desactivados, Reactivados.
        Return (resp.Iva, resp.Ieps, resp.Desactivados, resp.Reactivados)
    End Function

    Public Function ReactivarArticulosImpuestosCorregidos() As Integer
        Return PostearJson(Of Object, FilasAfectadasResponseDTO)("/api/articulos/reactivar-impuestos-corregidos", Nothing).Filas
    End Function

    Public Function ContarArticulosReactivables() As Integer
        ' This is a GET, so Filas here is a count the server reports, not rows changed by this
        ' call.
        Return ObtenerJson(Of FilasAfectadasResponseDTO)("/api/articulos/contar-reactivables").Filas
    End Function

    Public Function ObtenerImpuestosIva() As DataTable
        Dim json = ObtenerJson(Of DataTableJsonDTO)("/api/articulos/impuestos-iva")
        Return DataTableJson.DeJson(json)
    End Function

    Public Function AsignarIvaPorLinea(lineaIds As List(Of Integer), impuestoId As Integer, soloSinIva As Boolean) As Integer
        ' The line ids, the tax id and the soloSinIva flag all go in the body. The Filas count
        ' comes back as the result.
        Return PostearJson(Of AsignarIvaPorLineaRequestDTO, FilasAfectadasResponseDTO)("/api/articulos/asignar-iva-por-linea", New AsignarIvaPorLineaRequestDTO With {.LineaIds = lineaIds, .ImpuestoId = impuestoId, .SoloSinIva = soloSinIva}).Filas
    End Function

    Public Function ObtenerExistenciaYEscalasParaVenta(articuloId As Integer, almacenId As Integer, sucursalId As Integer, listaPrecioId As Integer) As ExistenciaEscalasDTO
        ' All four ids are always sent in the query, and the response DTO is returned without a
        ' fallback.
        Return ObtenerJson(Of ExistenciaEscalasDTO)($"/api/documentos/existencia-escalas-venta?articuloId={articuloId}&almacenId={almacenId}&sucursalId={sucursalId}&listaPrecioId={listaPrecioId}")
    End Function

    Public Function ObtenerDatosParaAltaCarrito(articuloId As Integer, almacenId As Integer, cantidadCapturada As Decimal, unidadId As Integer?, lineasYaEnCarrito As List(Of LineaCarritoExistenteDTO)) As DatosAltaCarritoDTO
        ' The cart lines already present are sent with the new capture, and the nullable unidadId
        ' stays nullable in the DTO.
        Return PostearJson(Of DatosAltaCarritoRequestDTO, DatosAltaCarritoDTO)("/api/documentos/datos-alta-carrito",
            New DatosAltaCarritoRequestDTO With {.ArticuloId = articuloId,
                                                 .AlmacenId = almacenId,
                                                 .CantidadCapturada = cantidadCapturada,
                                                 .UnidadId = unidadId,
                                                 .LineasYaEnCarrito = lineasYaEnCarrito})
    End Function

    Public Function ObtenerPrecioParaCantidadEnUnidad(articuloId As Integer, sucursalId As Integer, listaPrecioId As Integer,
                                                      cantidad As Decimal, unidadId As Integer?, Optional clienteId As Integer? = Nothing) As Decimal
        ' The four required values always go in the query. cantidad is interpolated directly as a
        ' Decimal.
        Dim extra = $"?articuloId={articuloId}&sucursalId={sucursalId}&listaPrecioId={listaPrecioId}&cantidad={cantidad}"
        If unidadId.HasValue Then extra &= $"&unidadId={unidadId.Value}"
        ' clienteId is sent only when it has a value greater than 0, so 0 or negative ids behave
        ' like Nothing.
        If clienteId.HasValue AndAlso clienteId.Value > 0 Then extra &= $"&clienteId={clienteId.Value}"
        Return ObtenerJson(Of DecimalResponseDTO)($"/api/documentos/precio-para-cantidad-en-unidad{extra}").Valor
    End Function

    Public Function ObtenerHermanas() As List(Of HermanasAlCostoPos.HermanaCatalogoDTO)
        ' A Nothing response becomes an empty list of hermanas.
        Return If(ObtenerJson(Of List(Of HermanasAlCostoPos.HermanaCatalogoDTO))("/api/hermanas"), New List(Of HermanasAlCostoPos.HermanaCatalogoDTO)())
    End Function

    Public Function ObtenerDepositosPorRecibir() As List(Of DepositoHermanaDTO)
        Return If(ObtenerJson(Of List(Of DepositoHermanaDTO))("/api/hermanas/depositos-por-recibir"), New List(Of DepositoHermanaDTO)())
    End Function

    Public Function ObtenerDepositosRecibidosHoy() As List(Of DepositoHermanaDTO)
        ' Same empty-list fallback as the pending-deposits call, so callers handle both lists the
        ' same way.
        Return If(ObtenerJson(Of List(Of DepositoHermanaDTO))("/api/hermanas/depositos-recibidos-hoy"), New List(Of DepositoHermanaDTO)())
    End Function

    Public Function CrearPedidoHermana(req As HermanasPedidosPos.CrearPedidoHermanaDTO) As Long
        ' Returns the Long DocumentoId of the created pedido, read straight from the response.
        Return PostearJson(Of HermanasPedidosPos.CrearPedidoHermanaDTO, DocumentoIdResponseDTO)("/api/hermanas/pedido", req).DocumentoId
    End Function

    Public Function ObtenerPedidosHermana() As List(Of HermanasPedidosPos.PedidoHermanaDTO)
        ' A Nothing response becomes an empty list of pedidos.
        Return If(ObtenerJson(Of List(Of HermanasPedidosPos.PedidoHermanaDTO))("/api/hermanas/pedidos"), New List(Of HermanasPedidosPos.PedidoHermanaDTO)())
    End Function
End Module
