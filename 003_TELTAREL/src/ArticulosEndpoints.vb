' Exposes the article, tax and inventory-maintenance operations as HTTP routes in an ASP.NET Core
' minimal API, each route a lambda that forwards to a shared static helper and wraps its result in
' an IResult. Most guarded routes follow the same sequence: ask PermisosApi for a denial result,
' return it unchanged if one comes back, then run the helper inside a Try whose Catch turns the
' exception message into a 400 with ErrorResponseDTO. Several maintenance features come in
' preview/apply pairs that call one helper and differ only in the Aplicar flag they force on the
' request. The apply side also checks the request's user against the shared
' Sesion.UsuarioActualID.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Routing
Imports TELTAREL

Namespace TELTAREL
''' <summary>
''' Holds no state of its own; everything it does happens when Mapear adds routes to the
''' application.
''' </summary>
Public Module ArticulosEndpoints
    ''' <summary>
    ''' Registers every route on the given WebApplication; the routes exist only after this has run
    ''' on the app, so it has to be called during startup before the app begins serving requests.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)
        ' Every query parameter here is optional: missing booleans become False through
        ' GetValueOrDefault, a missing ambito becomes an empty string, and a missing almacenId
        ' reaches BuscarArticulos as Nothing rather than 0.
        app.MapGet("/api/articulos/buscar", Function(filtro As String, almacenId As Integer?, incluirInactivos As Boolean?, ocultarSinExistencia As Boolean?, ambito As String, paraCompra As Boolean?) Results.Ok(DataTableJson.AJson(ArticulosPos.BuscarArticulos(filtro, almacenId, incluirInactivos.GetValueOrDefault(), ocultarSinExistencia.GetValueOrDefault(), If(ambito, ""), paraCompra.GetValueOrDefault()))))

        ' articuloId is bound from the route and codigoBarras from the query string; no permission
        ' check or Try wraps this route, so any exception from the lookup propagates to the
        ' framework instead of becoming a 400.
        app.MapGet("/api/articulos/{articuloId}/unidad-codigo-barras", Function(articuloId As Integer, codigoBarras As String) As IResult
                                                                           ' The helper returns a two-item tuple; the first
                                                                           ' item is the unit id and the second the quantity
                                                                           ' expressed in the base unit, as mapped into the
                                                                           ' response below.
                                                                           Dim tupla = ArticulosPos.ObtenerUnidadPorCodigoBarras(articuloId, codigoBarras)
                                                                           ' Item1 and Item2 are copied by position, so
                                                                           ' swapping the tuple's order in
                                                                           ' ObtenerUnidadPorCodigoBarras would silently swap
                                                                           ' these two fields in the JSON.
                                                                           Return Results.Ok(New UnidadCodigoBarrasResponseDTO() With {.UnidadId = tupla.Item1, .CantidadUnidadBase = tupla.Item2})
                                                                       End Function)

        ' Returns whatever object ObtenerResumenCosto builds, serialized directly without the
        ' DataTableJson conversion used by the list routes.
        app.MapGet("/api/articulos/{articuloId}/resumen-costo", Function(articuloId As Integer) As IResult
                                                                     Return Results.Ok(ArticulosPos.ObtenerResumenCosto(articuloId))
                                                                 End Function)

        ' tipoProducto comes from the query string and is passed through unchanged, including
        ' Nothing when the caller omits it.
        app.MapGet("/api/articulos/para-combo", Function(tipoProducto As String) As IResult
                                                    Return Results.Ok(DataTableJson.AJson(ArticulosPos.ObtenerArticulosParaCombo(tipoProducto)))
                                                End Function)

        ' The catalog takes fifteen query filters; the nullable id filters reach
        ' ObtenerCatalogoGeneral as Nothing when absent, while the boolean and paging ones are
        ' collapsed to defaults below.
        app.MapGet("/api/articulos/catalogo-general", Function(filtro As String, lineaId As Integer?, soloBascula As Boolean?, impuesto1Id As Integer?, impuesto2Id As Integer?, almacenId As Integer?, sucursalId As Integer?, soloExistencia As Boolean?, tipoUnidad As String, estado As String, pagina As Integer?, tamanoPagina As Integer?, soloBajoCosto As Boolean?, soloNoListosFacturar As Boolean?, soloListosFacturar As Boolean?) As IResult
                                                                          ' PermisosApi.Denegado yields Nothing when the
                                                                          ' request may proceed and otherwise an IResult that
                                                                          ' is already the response to send; here it receives
                                                                          ' two permission names.
                                                                          Dim denegado = PermisosApi.Denegado("posCatalogoGeneral", "posArticulos")
                                                                          ' Returning the denial result directly keeps the
                                                                          ' helper from running at all for a rejected caller;
                                                                          ' every guarded route below repeats this early exit.
                                                                          If denegado IsNot Nothing Then Return denegado
                                                                          ' pagina defaults to 1 when absent, so a request
                                                                          ' without paging asks for the first page;
                                                                          ' tamanoPagina defaults to 0, and what a size of 0
                                                                          ' means is decided inside ObtenerCatalogoGeneral.
                                                                          Return Results.Ok(DataTableJson.AJson(ArticulosPos.ObtenerCatalogoGeneral(filtro, lineaId, soloBascula.GetValueOrDefault(), impuesto1Id, impuesto2Id, almacenId, sucursalId, soloExistencia.GetValueOrDefault(), tipoUnidad, estado, pagina.GetValueOrDefault(1), tamanoPagina.GetValueOrDefault(), soloBajoCosto.GetValueOrDefault(), soloNoListosFacturar.GetValueOrDefault(), soloListosFacturar.GetValueOrDefault())))
                                                                      End Function)

        ' The request body is bound to MotivoNoFacturableRequestDTO; a missing body leaves req as
        ' Nothing, which the null-conditional accesses below tolerate.
        app.MapPost("/api/articulos/motivo-no-facturable", Function(req As MotivoNoFacturableRequestDTO) As IResult
                                                               ' Any of the three permission names is handed to the
                                                               ' check; the result decides whether the caller
                                                               ' continues.
                                                               Dim denegado = PermisosApi.Denegado("posVenta", "posCatalogoGeneral", "posArticulos")
                                                               If denegado IsNot Nothing Then Return denegado
                                                               ' A missing body or missing id list becomes an empty
                                                               ' list, so MotivoNoFacturable always receives a
                                                               ' non-Nothing collection.
                                                               Dim ids = If(req?.ArticuloIds, New List(Of Integer)())
                                                               ' motivo holds the article-based reason text and may
                                                               ' be replaced below when a customer reason applies.
                                                               Dim motivo = ArticuloFiscalPos.MotivoNoFacturable(ids)
                                                               ' Si la sucursal solo factura a clientes validados ante el SAT, se suma
                                                               ' el motivo del cliente cuando no está validado.
                                                               If req IsNot Nothing AndAlso req.ClienteId.HasValue AndAlso req.SucursalId.HasValue Then
                                                                   ' Stays Nothing unless the branch lock is active and
                                                                   ' the customer helper returns a reason, which is
                                                                   ' what makes the concatenation below conditional.
                                                                   Dim motivoCliente As String = Nothing
                                                                   ' The connection is opened only when both ClienteId
                                                                   ' and SucursalId were sent, and the Using block
                                                                   ' disposes it before the response is built.
                                                                   Using con = Conexion.ObtenerConexion()
                                                                       ' Both helpers receive the open connection and
                                                                       ' Nothing as their second argument, so the
                                                                       ' connection has to be opened first.
                                                                       con.Open()
                                                                       ' The customer check runs only when this
                                                                       ' branch-level flag is True; otherwise motivoCliente
                                                                       ' stays Nothing and the article reason is returned
                                                                       ' unchanged.
                                                                       If CandadosPos.FacturarSoloClienteValidadoSatDe(con, Nothing, req.SucursalId.Value) Then
                                                                           ' A Nothing return means the customer passes,
                                                                           ' leaving motivo untouched.
                                                                           motivoCliente = ValidacionSatClientePos.MotivoClienteSinValidarSat(con, Nothing, req.ClienteId.Value)
                                                                       End If
                                                                   End Using
                                                                   ' Only a non-Nothing customer reason changes the
                                                                   ' result; an empty string would still enter here but
                                                                   ' Trim removes the extra space.
                                                                   If motivoCliente IsNot Nothing Then
                                                                       ' The customer reason goes first, separated by one
                                                                       ' space, and Trim drops the space when the article
                                                                       ' reason is empty: with "A" and "" the result is
                                                                       ' "A"; with "A" and "B" it is "A B".
                                                                       motivo = (motivoCliente & " " & motivo).Trim()
                                                                   End If
                                                               End If
                                                               ' The reason text, possibly empty, travels in the
                                                               ' Texto field of a ticket-text DTO; the caller reads
                                                               ' a non-empty value as a blocking reason.
                                                               Return Results.Ok(New TextoTicketResponseDTO() With {.Texto = motivo})
                                                           End Function)

        ' empresaId is a route value; a non-integer segment fails route binding before this lambda
        ' runs.
        app.MapGet("/api/articulos/config-impuestos-empresa/{empresaId}", Function(empresaId As Integer) As IResult
                                                                              Return Results.Ok(DataTableJson.AJson(ArticulosPos.ObtenerConfiguracionImpuestosEmpresa(empresaId)))
                                                                          End Function)

        ' Returns the article detail through DataTableJson.AJson; there is no not-found branch
        ' here, so an unknown id yields whatever ObtenerArticuloDetalle returns.
        app.MapGet("/api/articulos/{articuloId}/detalle", Function(articuloId As Integer) As IResult
                                                              Return Results.Ok(DataTableJson.AJson(ArticulosPos.ObtenerArticuloDetalle(articuloId)))
                                                          End Function)

        ' The SAT key arrives as a query string value and is passed on unvalidated to the
        ' tax-indicator lookup.
        app.MapGet("/api/articulos/clave-sat-indicadores-impuesto", Function(clave As String) As IResult
                                                                        Return Results.Ok(DataTableJson.AJson(ArticulosPos.ObtenerIndicadoresImpuestoClaveSat(clave)))
                                                                    End Function)

        ' Sugerencias del nombre corto (para el alta de un artículo nuevo, antes de guardarse).
        app.MapGet("/api/articulos/nombre-corto/sugerir", Function(descripcion As String, excluirArticuloId As Integer?) As IResult
                                                              ' Only the posArticulos permission is checked, and
                                                              ' it is checked before input validation, so a denied
                                                              ' caller gets the denial even with an empty
                                                              ' description.
                                                              Dim denegado = PermisosApi.Denegado("posArticulos")
                                                              If denegado IsNot Nothing Then Return denegado
                                                              ' Blank or whitespace-only descriptions are rejected
                                                              ' with 400 before the helper runs, so
                                                              ' SugerirParaAlta never sees an empty description.
                                                              If String.IsNullOrWhiteSpace(descripcion) Then
                                                                  Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = "Falta la descripcion."})
                                                              End If
                                                              ' Any exception from the suggestion helper becomes a
                                                              ' 400 whose message is the exception text, not a
                                                              ' 500.
                                                              Try
                                                                  ' A missing excluirArticuloId is passed as 0, which
                                                                  ' is the value used for a new article that has no id
                                                                  ' yet; the suggestion is returned inside
                                                                  ' NombreCortoRequestDTO, the same shape the save
                                                                  ' route accepts.
                                                                  Return Results.Ok(New NombreCortoRequestDTO() With {.NombreCorto = NombreCortoPos.SugerirParaAlta(descripcion, excluirArticuloId.GetValueOrDefault())})
                                                              Catch ex As Exception
                                                                  Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                              End Try
                                                          End Function)

        ' Guarda el nombre corto escrito por el usuario; cualquier rechazo se devuelve como 400.
        app.MapPost("/api/articulos/{articuloId}/nombre-corto", Function(articuloId As Integer, dto As NombreCortoRequestDTO) As IResult
                                                                    ' Same single-permission guard as the other
                                                                    ' article-editing routes.
                                                                    Dim denegado = PermisosApi.Denegado("posArticulos")
                                                                    If denegado IsNot Nothing Then Return denegado
                                                                    Try
                                                                        ' A missing body makes dto Nothing, and reading
                                                                        ' dto.NombreCorto then throws inside the Try, so the
                                                                        ' caller gets a 400 with the exception message
                                                                        ' instead of a crash.
                                                                        ArticulosPos.ActualizarNombreCorto(articuloId, dto.NombreCorto)
                                                                        ' Success returns an empty 200; the caller must
                                                                        ' reread the article if it needs the stored value.
                                                                        Return Results.Ok()
                                                                    Catch ex As Exception
                                                                        Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                    End Try
                                                                End Function)

        ' Asigna al artículo la clave SAT de producto/servicio y la de unidad. Los rechazos
        ' (InvalidOperationException) van a 400.
        app.MapPost("/api/articulos/{articuloId}/claves-sat", Function(articuloId As Integer, dto As ClavesSatArticuloDTO) As IResult
                                                                  ' Requires posArticulos before any SAT keys are
                                                                  ' touched.
                                                                  Dim denegado = PermisosApi.Denegado("posArticulos")
                                                                  If denegado IsNot Nothing Then Return denegado
                                                                  Try
                                                                      ' The null-conditional accesses let a missing body
                                                                      ' pass both keys as Nothing, leaving
                                                                      ' AsignarClavesSat to decide how to treat absent
                                                                      ' keys; its return value is sent back as the
                                                                      ' response.
                                                                      Return Results.Ok(ArticulosPos.AsignarClavesSat(articuloId, dto?.ClaveProdServSat, dto?.ClaveUnidadSat))
                                                                  Catch ex As InvalidOperationException
                                                                      Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                  End Try
                                                              End Function)

        ' Proveedores que surten el artículo.
        app.MapGet("/api/articulos/{articuloId}/proveedores", Function(articuloId As Integer) As IResult
                                                                  ' Reading the supplier list uses the same permission
                                                                  ' as editing it.
                                                                  Dim denegado = PermisosApi.Denegado("posArticulos")
                                                                  If denegado IsNot Nothing Then Return denegado
                                                                  Try
                                                                      ' Exceptions during the listing become a 400
                                                                      ' carrying the exception message.
                                                                      Return Results.Ok(ProveedoresDeArticuloPos.Listar(articuloId))
                                                                  Catch ex As Exception
                                                                      Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                  End Try
                                                              End Function)

        ' Saves the article's supplier list from the body and answers with the list as stored.
        app.MapPost("/api/articulos/{articuloId}/proveedores", Function(articuloId As Integer, dto As ArticuloProveedoresGuardarDTO) As IResult
                                                                   Dim denegado = PermisosApi.Denegado("posArticulos")
                                                                   If denegado IsNot Nothing Then Return denegado
                                                                   Try
                                                                       ' A missing body makes dto.Proveedores throw inside
                                                                       ' the Try, producing a 400 rather than saving
                                                                       ' anything.
                                                                       ProveedoresDeArticuloPos.Guardar(articuloId, dto.Proveedores)
                                                                       ' Listing again after Guardar returns the persisted
                                                                       ' state, so the caller sees whatever normalization
                                                                       ' the save applied instead of echoing its own input.
                                                                       Return Results.Ok(ProveedoresDeArticuloPos.Listar(articuloId))
                                                                   Catch ex As Exception
                                                                       Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                   End Try
                                                               End Function)


        ' One route serves both creating and editing; an Id of 0 in the body marks a new article.
        app.MapPost("/api/articulos/guardar", Function(dto As ArticuloGuardarDTO) As IResult
                                                  ' El alta de un artículo se permite también en turno de COMPRAS; editar pide posArticulos.
                                                  Dim denegado = If(dto IsNot Nothing AndAlso dto.Id = 0,
                                                                    PermisosApi.DenegadoSalvoTurno("COMPRAS", "posArticulos"),
                                                                    PermisosApi.Denegado("posArticulos"))
                                                  ' With a missing body dto is Nothing, so the edit
                                                  ' branch's posArticulos check applies before the
                                                  ' save is attempted.
                                                  If denegado IsNot Nothing Then Return denegado
                                                  Try
                                                      ' The second argument is always True at this route;
                                                      ' the new or existing id returned by GuardarArticulo
                                                      ' is sent back.
                                                      Dim id = ArticulosPos.GuardarArticulo(dto, True)
                                                      ' The id travels in
                                                      ' GuardarCatalogoSimpleResponseDTO.Id, the same
                                                      ' shape other simple catalog saves use.
                                                      Return Results.Ok(New GuardarCatalogoSimpleResponseDTO() With {.Id = id})
                                                  Catch ex As Exception
                                                      Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                  End Try
                                              End Function)

        ' Lists the article's pending tax issues from DiagnosticoImpuestosPos, the same helper
        ' family used by the diagnostic routes further down.
        app.MapGet("/api/articulos/{articuloId}/pendientes", Function(articuloId As Integer) As IResult
                                                                 Dim denegado = PermisosApi.Denegado("posArticulos")
                                                                 If denegado IsNot Nothing Then Return denegado
                                                                 ' The returned object is serialized directly,
                                                                 ' without DataTableJson.AJson.
                                                                 Return Results.Ok(DiagnosticoImpuestosPos.PendientesDeArticulo(articuloId))
                                                             End Function)

        ' Supplies the data a purchase line needs when the article is added to a purchase.
        app.MapGet("/api/articulos/{articuloId}/info-para-renglon-compra", Function(articuloId As Integer) As IResult
                                                                               Dim i = ArticulosPos.ObtenerInfoParaRenglonCompra(articuloId)
                                                                               ' A Nothing result from the helper is read as an
                                                                               ' unknown article and answered with 404 instead of a
                                                                               ' null body.
                                                                               If i Is Nothing Then Return Results.NotFound()
                                                                               Return Results.Ok(i)
                                                                           End Function)

        ' Busca un artículo por coincidencia exacta del texto; 404 si no hay ninguno.
        app.MapGet("/api/articulos/buscar-exacto", Function(texto As String, ambito As String, paraCompra As Boolean?) As IResult
                                                       ' A missing paraCompra flag becomes False; texto and
                                                       ' ambito pass through as given.
                                                       Dim articuloId = ArticulosPos.BuscarArticuloExacto(texto, ambito, paraCompra.GetValueOrDefault())
                                                       ' No match is answered with 404, so callers can
                                                       ' treat any 200 as a found article.
                                                       If Not articuloId.HasValue Then Return Results.NotFound()
                                                       ' The found id is reused in the Id field of
                                                       ' GuardarCatalogoSimpleResponseDTO.
                                                       Return Results.Ok(New GuardarCatalogoSimpleResponseDTO() With {.Id = articuloId.Value})
                                                   End Function)

        ' Answers whether the article needs auxiliary control, wrapped in
        ' BooleanResponseDTO.Valor.
        app.MapGet("/api/articulos/{articuloId}/requiere-control-auxiliar", Function(articuloId As Integer) As IResult
                                                                                Return Results.Ok(New BooleanResponseDTO() With {.Valor = ControlAuxiliarPos.RequiereControlAuxiliar(articuloId)})
                                                                            End Function)

        ' Counterpart of the purchase-line route above, built by ObtenerInfoParaRenglonVenta for a
        ' sale line.
        app.MapGet("/api/articulos/{articuloId}/info-para-renglon-venta", Function(articuloId As Integer) As IResult
                                                                              Dim i = ArticulosPos.ObtenerInfoParaRenglonVenta(articuloId)
                                                                              ' As with purchases, a Nothing result becomes 404.
                                                                              If i Is Nothing Then Return Results.NotFound()
                                                                              Return Results.Ok(i)
                                                                          End Function)

        ' sucursalId is passed as Nothing when absent, so PosOcultaSinExistencia has to handle a
        ' call with no branch.
        app.MapGet("/api/articulos/pos-oculta-sin-existencia", Function(sucursalId As Integer?) As IResult
                                                                   Return Results.Ok(New BooleanResponseDTO() With {.Valor = ArticulosPos.PosOcultaSinExistencia(sucursalId)})
                                                               End Function)

        ' Takes no parameters and returns the full code list through DataTableJson.AJson.
        app.MapGet("/api/articulos/codigos", Function() As IResult
                                                 Return Results.Ok(DataTableJson.AJson(ArticulosPos.ObtenerCodigos()))
                                             End Function)

        ' No parameters; the list and its ordering come entirely from ObtenerUnidadesMasUsadas.
        app.MapGet("/api/articulos/unidades-mas-usadas", Function() As IResult
                                                             Return Results.Ok(DataTableJson.AJson(ArticulosPos.ObtenerUnidadesMasUsadas()))
                                                         End Function)

        ' Lines offered on the sale screen; a missing ocultarSinExistencia becomes False, so lines
        ' are not filtered by stock unless asked.
        app.MapGet("/api/articulos/lineas-para-venta", Function(almacenId As Integer?, ocultarSinExistencia As Boolean?) As IResult
                                                           Return Results.Ok(DataTableJson.AJson(ArticulosPos.ObtenerLineasParaVenta(almacenId, ocultarSinExistencia.GetValueOrDefault())))
                                                       End Function)

        ' Tiles for one line; lineaId and almacenId stay Nothing when absent, while the two flags
        ' default to False.
        app.MapGet("/api/articulos/productos-para-venta-tiles", Function(lineaId As Integer?, almacenId As Integer?, ocultarSinExistencia As Boolean?, paraCompra As Boolean?) As IResult
                                                                    Return Results.Ok(DataTableJson.AJson(ArticulosPos.ObtenerProductosParaVentaTiles(lineaId, almacenId, ocultarSinExistencia.GetValueOrDefault(), paraCompra.GetValueOrDefault())))
                                                                End Function)

        ' Best-seller tiles, read from MasVendidosPos instead of ArticulosPos.
        app.MapGet("/api/articulos/mas-vendidos-tiles", Function(almacenId As Integer?, ocultarSinExistencia As Boolean?) As IResult
                                                            Return Results.Ok(DataTableJson.AJson(MasVendidosPos.ObtenerTiles(almacenId, ocultarSinExistencia.GetValueOrDefault())))
                                                        End Function)

        ' Recalculating best sellers shares the posAcomodarMatriz permission with the POS matrix
        ' routes.
        app.MapPost("/api/articulos/mas-vendidos/{almacenId}/recalcular", Function(almacenId As Integer) As IResult
                                                                              Dim denegado = PermisosApi.Denegado("posAcomodarMatriz")
                                                                              If denegado IsNot Nothing Then Return denegado
                                                                              Try
                                                                                  ' The integer returned by Recalcular is sent in the
                                                                                  ' Id field of GuardarCatalogoSimpleResponseDTO.
                                                                                  Return Results.Ok(New GuardarCatalogoSimpleResponseDTO() With {.Id = MasVendidosPos.Recalcular(almacenId)})
                                                                              Catch ex As Exception
                                                                                  Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                              End Try
                                                                          End Function)

        ' Per-line tax summary, guarded by the fisImpuestosPorLinea permission that also guards
        ' the IVA assignment route at the end.
        app.MapGet("/api/articulos/impuestos-por-linea", Function() As IResult
                                                             Dim denegado = PermisosApi.Denegado("fisImpuestosPorLinea")
                                                             If denegado IsNot Nothing Then Return denegado
                                                             Return Results.Ok(DataTableJson.AJson(ImpuestosPorLineaPos.ObtenerResumenPorLinea()))
                                                         End Function)

        ' Returns the tax diagnostic table; the routes below that deactivate, count and reactivate
        ' rows use the same fisDiagnosticoImpuestos permission.
        app.MapGet("/api/articulos/diagnostico-impuestos", Function() As IResult
                                                               Dim denegado = PermisosApi.Denegado("fisDiagnosticoImpuestos")
                                                               If denegado IsNot Nothing Then Return denegado
                                                               Return Results.Ok(DataTableJson.AJson(DiagnosticoImpuestosPos.ObtenerDiagnostico()))
                                                           End Function)

        ' Writes to the tax data, so the helper runs inside a Try that turns failures into a 400.
        app.MapPost("/api/articulos/desactivar-impuestos-invalidos", Function() As IResult
                                                                         Dim denegado = PermisosApi.Denegado("fisDiagnosticoImpuestos")
                                                                         If denegado IsNot Nothing Then Return denegado
                                                                         Try
                                                                             ' Nothing is passed as the only argument, and the
                                                                             ' returned count goes to
                                                                             ' FilasAfectadasResponseDTO.Filas.
                                                                             Return Results.Ok(New FilasAfectadasResponseDTO() With {.Filas = DiagnosticoImpuestosPos.DesactivarInvalidos(Nothing)})
                                                                         Catch ex As Exception
                                                                             Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                         End Try
                                                                     End Function)

        ' Vista previa de los nombres cortos que generaría (sin escribirlos).
        app.MapGet("/api/articulos/nombres-cortos/preview", Function() As IResult
                                                                ' The preview shares the invProcNombresCortos
                                                                ' permission with the generate route, so whoever may
                                                                ' see the preview may also run it.
                                                                Dim denegado = PermisosApi.Denegado("invProcNombresCortos")
                                                                If denegado IsNot Nothing Then Return denegado
                                                                Try
                                                                    ' The preview table goes through
                                                                    ' DataTableJson.AJson; errors from building it
                                                                    ' become a 400.
                                                                    Return Results.Ok(DataTableJson.AJson(NombreCortoPos.ObtenerVistaPrevia()))
                                                                Catch ex As Exception
                                                                    Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                End Try
                                                            End Function)

        ' Genera los nombres cortos (por defecto solo los vacíos).
        app.MapPost("/api/articulos/nombres-cortos/generar", Function(dto As GenerarNombresCortosRequestDTO) As IResult
                                                                 ' Generation requires the same permission as its
                                                                 ' preview.
                                                                 Dim denegado = PermisosApi.Denegado("invProcNombresCortos")
                                                                 If denegado IsNot Nothing Then Return denegado
                                                                 Try
                                                                     ' A missing body counts as SoloVacios = True, so the
                                                                     ' default run fills only empty short names and
                                                                     ' leaves existing ones alone.
                                                                     Dim resultado = NombreCortoPos.Generar(dto Is Nothing OrElse dto.SoloVacios)
                                                                     ' The three tuple items are mapped by position to
                                                                     ' written, unchanged and duplicate counts;
                                                                     ' reordering the tuple in Generar would mislabel
                                                                     ' these counts.
                                                                     Return Results.Ok(New NombresCortosResponseDTO() With {.Escritos = resultado.Item1, .SinCambio = resultado.Item2, .Duplicados = resultado.Item3})
                                                                 Catch ex As Exception
                                                                     Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                 End Try
                                                             End Function)

        ' lineaId is a non-nullable query parameter, so a request without it fails binding before
        ' the permission check runs.
        app.MapGet("/api/articulos/matriz-pos", Function(lineaId As Integer) As IResult
                                                    Dim denegado = PermisosApi.Denegado("posAcomodarMatriz")
                                                    If denegado IsNot Nothing Then Return denegado
                                                    ' Returns the line's products in their matrix order
                                                    ' as a DataTableJson result.
                                                    Return Results.Ok(DataTableJson.AJson(MatrizPos.ObtenerProductosDeLinea(lineaId)))
                                                End Function)

        ' id comes from the route and desplazamiento from the query string; the latter is nullable
        ' so that its absence can be answered with a specific message.
        app.MapPost("/api/articulos/{id}/matriz-pos/mover", Function(id As Integer, desplazamiento As Integer?) As IResult
                                                                Dim denegado = PermisosApi.Denegado("posAcomodarMatriz")
                                                                If denegado IsNot Nothing Then Return denegado
                                                                ' Rejects a missing offset with 400 before touching
                                                                ' the matrix; a value of 0 passes this check and is
                                                                ' left to MoverProducto.
                                                                If Not desplazamiento.HasValue Then Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = "Falta desplazamiento."})
                                                                Try
                                                                    ' The integer returned by MoverProducto is sent as
                                                                    ' IdResponseDTO.Id.
                                                                    Return Results.Ok(New IdResponseDTO() With {.Id = MatrizPos.MoverProducto(id, desplazamiento.Value)})
                                                                Catch ex As Exception
                                                                    Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                End Try
                                                            End Function)
        ' Returns the whole line's matrix to automatic placement under the same matrix permission.
        app.MapPost("/api/articulos/matriz-pos/{lineaId}/automatico", Function(lineaId As Integer) As IResult
                                                                          Dim denegado = PermisosApi.Denegado("posAcomodarMatriz")
                                                                          If denegado IsNot Nothing Then Return denegado
                                                                          Try
                                                                              ' The count returned by VolverAAutomatico is
                                                                              ' reported as affected rows.
                                                                              Return Results.Ok(New FilasAfectadasResponseDTO() With {.Filas = MatrizPos.VolverAAutomatico(lineaId)})
                                                                          Catch ex As Exception
                                                                              Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                          End Try
                                                                      End Function)

        ' Configuración de los puntos de reorden.
        app.MapGet("/api/inventario/puntos-reorden/configuracion", Function() As IResult
                                                                       ' Returns the current reorder-point configuration
                                                                       ' object as is.
                                                                       Dim denegado = PermisosApi.Denegado("invProcPuntosReorden")
                                                                       If denegado IsNot Nothing Then Return denegado
                                                                       Return Results.Ok(PuntoReordenPos.ObtenerConfiguracion())
                                                                   End Function)

        ' Recalcula los puntos de reorden.
        app.MapPost("/api/inventario/puntos-reorden/recalcular", Function(diasCobertura As Integer?, diasHistoria As Integer?, autoHora As Integer?) As IResult
                                                                     ' The recalculation needs the same permission as
                                                                     ' reading the configuration.
                                                                     Dim denegado = PermisosApi.Denegado("invProcPuntosReorden")
                                                                     If denegado IsNot Nothing Then Return denegado
                                                                     Try
                                                                         ' Unlike most routes, the three nullable values are
                                                                         ' forwarded as Nothing when absent instead of being
                                                                         ' collapsed with GetValueOrDefault, so Recalcular
                                                                         ' decides the fallback for each.
                                                                         Return Results.Ok(PuntoReordenPos.Recalcular(diasCobertura, diasHistoria, autoHora))
                                                                     Catch ex As Exception
                                                                         Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                     End Try
                                                                 End Function)

        ' Artículos sin venta.
        app.MapGet("/api/inventario/sin-venta", Function() As IResult
                                                    ' Lists articles without sales through
                                                    ' DataTableJson.AJson under invProcSinVenta.
                                                    Dim denegado = PermisosApi.Denegado("invProcSinVenta")
                                                    If denegado IsNot Nothing Then Return denegado
                                                    Return Results.Ok(DataTableJson.AJson(SinVentaPos.ObtenerArticulosSinVenta()))
                                                End Function)

        ' Resumen del proceso de artículos sin venta.
        app.MapGet("/api/inventario/sin-venta/resumen", Function() As IResult
                                                            ' Summary of the same process, returned as an object
                                                            ' rather than a table.
                                                            Dim denegado = PermisosApi.Denegado("invProcSinVenta")
                                                            If denegado IsNot Nothing Then Return denegado
                                                            Return Results.Ok(SinVentaPos.ObtenerResumen())
                                                        End Function)

        ' Desactiva los artículos indicados que no tienen venta ni existencia.
        app.MapPost("/api/inventario/sin-venta/desactivar", Function(req As DesactivarSinVentaRequestDTO) As IResult
                                                                ' Deactivation uses the same permission as the
                                                                ' listing that feeds it.
                                                                Dim denegado = PermisosApi.Denegado("invProcSinVenta")
                                                                If denegado IsNot Nothing Then Return denegado
                                                                Try
                                                                    ' A missing body or id list becomes an empty list;
                                                                    ' the helper name says it affects only articles with
                                                                    ' neither sales nor stock, and the count it returns
                                                                    ' is reported as affected rows.
                                                                    Return Results.Ok(New FilasAfectadasResponseDTO() With {.Filas = SinVentaPos.DesactivarSinVentaSinExistencia(If(req?.Ids, New List(Of Integer)))})
                                                                Catch ex As Exception
                                                                    Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                End Try
                                                            End Function)

        ' Revisión de los factores de unidad.
        app.MapGet("/api/inventario/unidades/revision", Function() As IResult
                                                            ' The unit-factor review table, under
                                                            ' invRevisarUnidades like the three unit routes that
                                                            ' follow.
                                                            Dim denegado = PermisosApi.Denegado("invRevisarUnidades")
                                                            If denegado IsNot Nothing Then Return denegado
                                                            Return Results.Ok(DataTableJson.AJson(RevisionUnidadesPos.ObtenerRevision()))
                                                        End Function)

        ' Resumen de la revisión de unidades.
        app.MapGet("/api/inventario/unidades/resumen", Function() As IResult
                                                           ' Summary counterpart of the review table.
                                                           Dim denegado = PermisosApi.Denegado("invRevisarUnidades")
                                                           If denegado IsNot Nothing Then Return denegado
                                                           Return Results.Ok(RevisionUnidadesPos.ObtenerResumen())
                                                       End Function)

        ' Corrige el factor de un renglón de la revisión según la opción elegida.
        app.MapPost("/api/inventario/unidades/corregir-factor", Function(req As CorregirFactorUnidadRequestDTO) As IResult
                                                                    ' Correcting a factor requires the same review
                                                                    ' permission.
                                                                    Dim denegado = PermisosApi.Denegado("invRevisarUnidades")
                                                                    If denegado IsNot Nothing Then Return denegado
                                                                    ' A missing body is rejected before CorregirFactor,
                                                                    ' since the article, presentation and option all
                                                                    ' come from it.
                                                                    If req Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = "Falta el artículo y la presentación."})
                                                                    Try
                                                                        ' On success the helper's text result is carried in
                                                                        ' ErrorResponseDTO.Mensaje with status 200, so
                                                                        ' callers have to look at the status code, not the
                                                                        ' DTO type, to tell success from failure.
                                                                        Return Results.Ok(New ErrorResponseDTO() With {.Mensaje = RevisionUnidadesPos.CorregirFactor(req.ArticuloId, req.PresentacionId, req.Opcion)})
                                                                    Catch ex As Exception
                                                                        Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                    End Try
                                                                End Function)

        ' Corrige la unidad de los productos.
        app.MapPost("/api/inventario/unidades/corregir-producto", Function() As IResult
                                                                      ' Takes no input and applies the product-unit
                                                                      ' correction across whatever
                                                                      ' CorregirUnidadDelProducto selects.
                                                                      Dim denegado = PermisosApi.Denegado("invRevisarUnidades")
                                                                      If denegado IsNot Nothing Then Return denegado
                                                                      Try
                                                                          ' The count returned by the helper is reported as
                                                                          ' affected rows.
                                                                          Return Results.Ok(New FilasAfectadasResponseDTO() With {.Filas = RevisionUnidadesPos.CorregirUnidadDelProducto()})
                                                                      Catch ex As Exception
                                                                          Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                      End Try
                                                                  End Function)

        ' Datos para la corrección de costo de un artículo.
        app.MapGet("/api/inventario/corregir-costo/{articuloId}", Function(articuloId As Integer) As IResult
                                                                      ' Loads the data for one article's cost correction
                                                                      ' under invAjusteCosto.
                                                                      Dim denegado = PermisosApi.Denegado("invAjusteCosto")
                                                                      If denegado IsNot Nothing Then Return denegado
                                                                      Try
                                                                          ' Lookup failures are reported as a 400 with the
                                                                          ' exception message.
                                                                          Return Results.Ok(CorreccionCostoPos.ObtenerVista(articuloId))
                                                                      Catch ex As Exception
                                                                          Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                      End Try
                                                                  End Function)

        ' Corrige el costo de un artículo; solo para el usuario de la sesión.
        app.MapPost("/api/inventario/corregir-costo", Function(req As CorregirCostoRequestDTO) As IResult
                                                          ' Same permission as the lookup route above.
                                                          Dim denegado = PermisosApi.Denegado("invAjusteCosto")
                                                          If denegado IsNot Nothing Then Return denegado
                                                          ' OrElse short-circuits, so req.UsuarioId is read
                                                          ' only when req exists; a session with no user (id
                                                          ' 0) or a body naming a different user is rejected
                                                          ' with 400 before any cost is changed.
                                                          If req Is Nothing OrElse Sesion.UsuarioActualID = 0 OrElse req.UsuarioId <> Sesion.UsuarioActualID Then
                                                              Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = "Sesion invalida: la operacion no corresponde al usuario de la sesion."})
                                                          End If
                                                          Try
                                                              ' The request object, user id included, is passed
                                                              ' whole to CorreccionCostoPos.Corregir, and its
                                                              ' result is returned as the response.
                                                              Return Results.Ok(CorreccionCostoPos.Corregir(req))
                                                          Catch ex As Exception
                                                              Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                          End Try
                                                      End Function)

        ' Vista previa del recalculo de costo masivo, sin aplicar nada.
        app.MapPost("/api/inventario/recalcular-costo/vista-previa", Function(req As RecalcularCostoRequestDTO) As IResult
                                                                         ' The preview needs the same invRecalcularCosto
                                                                         ' permission as the apply route.
                                                                         Dim denegado = PermisosApi.Denegado("invRecalcularCosto")
                                                                         If denegado IsNot Nothing Then Return denegado
                                                                         ' A missing body is rejected here, while the
                                                                         ' imported-sales preview further down substitutes an
                                                                         ' empty request instead.
                                                                         If req Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = "Falta la solicitud."})
                                                                         Try
                                                                             ' Aplicar is forced to False whatever the client
                                                                             ' sent, so the same Recalcular method computes the
                                                                             ' result without applying it; this route does not
                                                                             ' check the session user.
                                                                             req.Aplicar = False
                                                                             Return Results.Ok(RecalculoCostoPos.Recalcular(req))
                                                                         Catch ex As Exception
                                                                             Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                         End Try
                                                                     End Function)

        ' Aplica el recalculo de costo masivo; solo para el usuario de la sesión.
        app.MapPost("/api/inventario/recalcular-costo", Function(req As RecalcularCostoRequestDTO) As IResult
                                                            ' Applying the mass recalculation uses the same
                                                            ' permission as its preview.
                                                            Dim denegado = PermisosApi.Denegado("invRecalcularCosto")
                                                            If denegado IsNot Nothing Then Return denegado
                                                            ' Same session guard as the cost correction: an
                                                            ' existing body, a logged-in session user, and a
                                                            ' matching UsuarioId are all required.
                                                            If req Is Nothing OrElse Sesion.UsuarioActualID = 0 OrElse req.UsuarioId <> Sesion.UsuarioActualID Then
                                                                Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = "Sesion invalida: la operacion no corresponde al usuario de la sesion."})
                                                            End If
                                                            Try
                                                                ' Aplicar is forced to True, so a client cannot turn
                                                                ' this route into a preview by sending False.
                                                                req.Aplicar = True
                                                                Return Results.Ok(RecalculoCostoPos.Recalcular(req))
                                                            Catch ex As Exception
                                                                Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                            End Try
                                                        End Function)

        ' Vista previa de la corrección de costo de ventas importadas, sin aplicar nada.
        app.MapPost("/api/inventario/ventas-importadas/vista-previa", Function(req As CorregirVentasImportadasRequestDTO) As IResult
                                                                          ' Preview of the imported-sales cost correction
                                                                          ' under invRecalcularCosto.
                                                                          Dim denegado = PermisosApi.Denegado("invRecalcularCosto")
                                                                          If denegado IsNot Nothing Then Return denegado
                                                                          Try
                                                                              ' A missing body is replaced by a new default
                                                                              ' request instead of being rejected, so the preview
                                                                              ' runs with the DTO's default values.
                                                                              Dim r = If(req, New CorregirVentasImportadasRequestDTO())
                                                                              ' Forced to False so this route only reports what
                                                                              ' Corregir would change.
                                                                              r.Aplicar = False
                                                                              Return Results.Ok(CostoVentasImportadasPos.Corregir(r))
                                                                          Catch ex As Exception
                                                                              Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                          End Try
                                                                      End Function)

        ' Corrige el costo de las ventas importadas; solo para el usuario de la sesión.
        app.MapPost("/api/inventario/ventas-importadas/corregir", Function(req As CorregirVentasImportadasRequestDTO) As IResult
                                                                      ' Applying the correction has the same permission as
                                                                      ' its preview.
                                                                      Dim denegado = PermisosApi.Denegado("invRecalcularCosto")
                                                                      If denegado IsNot Nothing Then Return denegado
                                                                      ' The apply side requires a body, unlike its
                                                                      ' preview, because the user match needs
                                                                      ' req.UsuarioId.
                                                                      If req Is Nothing OrElse Sesion.UsuarioActualID = 0 OrElse req.UsuarioId <> Sesion.UsuarioActualID Then
                                                                          Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = "Sesion invalida: la operacion no corresponde al usuario de la sesion."})
                                                                      End If
                                                                      Try
                                                                          ' Set after the session guard, so Aplicar True is
                                                                          ' only ever reached for the session's own user.
                                                                          req.Aplicar = True
                                                                          Return Results.Ok(CostoVentasImportadasPos.Corregir(req))
                                                                      Catch ex As Exception
                                                                          Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                      End Try
                                                                  End Function)

        ' Historial de corridas de recalculo de costo.
        app.MapGet("/api/inventario/recalculos-costo", Function() As IResult
                                                           ' The run history is guarded with both
                                                           ' invRecalcularCosto and invCorregirUnidadCompra,
                                                           ' the permissions of the two features whose
                                                           ' corrections it lists.
                                                           Dim denegado = PermisosApi.Denegado("invRecalcularCosto", "invCorregirUnidadCompra")
                                                           If denegado IsNot Nothing Then Return denegado
                                                           Return Results.Ok(DataTableJson.AJson(RecalculoCostoPos.Historial()))
                                                       End Function)

        ' Renglones de compra con unidad sospechosa en el rango de fechas (consulta).
        app.MapGet("/api/inventario/unidad-compra/sospechosos", Function(desde As Date, hasta As Date) As IResult
                                                                    ' desde and hasta are non-nullable Date query
                                                                    ' parameters, so the framework rejects a request
                                                                    ' missing either before this lambda runs.
                                                                    Dim denegado = PermisosApi.Denegado("invCorregirUnidadCompra")
                                                                    If denegado IsNot Nothing Then Return denegado
                                                                    Try
                                                                        ' Detection only reads purchase lines; how the range
                                                                        ' bounds are treated is decided by Detectar.
                                                                        Return Results.Ok(CorreccionUnidadCompraPos.Detectar(desde, hasta))
                                                                    Catch ex As Exception
                                                                        Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                    End Try
                                                                End Function)

        ' Vista previa de la corrección de unidad en renglones de compra (sin escribir).
        app.MapPost("/api/inventario/unidad-compra/vista-previa", Function(req As CorregirUnidadCompraRequestDTO) As IResult
                                                                      ' Preview of the purchase-unit correction under
                                                                      ' invCorregirUnidadCompra.
                                                                      Dim denegado = PermisosApi.Denegado("invCorregirUnidadCompra")
                                                                      If denegado IsNot Nothing Then Return denegado
                                                                      ' A missing body is rejected with 400 before Aplicar
                                                                      ' is set.
                                                                      If req Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = "Falta la solicitud."})
                                                                      Try
                                                                          ' Forced to False so Corregir computes the changes
                                                                          ' without writing them.
                                                                          req.Aplicar = False
                                                                          Return Results.Ok(CorreccionUnidadCompraPos.Corregir(req))
                                                                      Catch ex As Exception
                                                                          Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                      End Try
                                                                  End Function)

        ' Corrige la unidad de compra de los renglones indicados; solo para el usuario de la sesión.
        app.MapPost("/api/inventario/unidad-compra/corregir", Function(req As CorregirUnidadCompraRequestDTO) As IResult
                                                                  ' Writing the correction requires the same
                                                                  ' permission as detecting and previewing it.
                                                                  Dim denegado = PermisosApi.Denegado("invCorregirUnidadCompra")
                                                                  If denegado IsNot Nothing Then Return denegado
                                                                  ' Identical session guard to the other apply routes
                                                                  ' in this file.
                                                                  If req Is Nothing OrElse Sesion.UsuarioActualID = 0 OrElse req.UsuarioId <> Sesion.UsuarioActualID Then
                                                                      Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = "Sesion invalida: la operacion no corresponde al usuario de la sesion."})
                                                                  End If
                                                                  Try
                                                                      ' Forced to True after the guard, matching the other
                                                                      ' apply routes.
                                                                      req.Aplicar = True
                                                                      Return Results.Ok(CorreccionUnidadCompraPos.Corregir(req))
                                                                  Catch ex As Exception
                                                                      Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                  End Try
                                                              End Function)

        ' Vista previa de los impuestos por familia.
        app.MapGet("/api/articulos/impuestos-por-familia", Function() As IResult
                                                               ' Returns the family-based tax preview table
                                                               ' directly through DataTableJson.AJson.
                                                               Return Results.Ok(DataTableJson.AJson(ProcesosInventarioPos.ObtenerVistaPreviaImpuestosPorFamilia()))
                                                           End Function)

        ' Aplica los impuestos según la familia de cada artículo.
        app.MapPost("/api/articulos/aplicar-impuestos-por-familia", Function(dto As AplicarImpuestosFamiliaRequestDTO) As IResult
                                                                        ' Applying family taxes requires
                                                                        ' invProcImpuestosFamilia.
                                                                        Dim denegado = PermisosApi.Denegado("invProcImpuestosFamilia")
                                                                        If denegado IsNot Nothing Then Return denegado
                                                                        Try
                                                                            ' A missing body makes dto.SoloSinImpuesto throw
                                                                            ' inside the Try, giving a 400; the second argument
                                                                            ' is always False at this route.
                                                                            Dim r = ProcesosInventarioPos.ActualizarImpuestosSegunFamilia(dto.SoloSinImpuesto, False)
                                                                            ' The four tuple items are mapped by position to
                                                                            ' IVA, IEPS, deactivated and reactivated counts.
                                                                            Return Results.Ok(New ImpuestosFamiliaResponseDTO() With {.Iva = r.Item1, .Ieps = r.Item2, .Desactivados = r.Item3, .Reactivados = r.Item4})
                                                                        Catch ex As Exception
                                                                            Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                        End Try
                                                                    End Function)

        ' Saldo inicial de inventario: vista previa y sembrado.
        app.MapGet("/api/inventario/saldo-inicial/preview", Function() As IResult
                                                                ' The preview accepts either of two permission names
                                                                ' as given to the check, while seeding below
                                                                ' requires invMovimiento alone.
                                                                Dim denegado = PermisosApi.Denegado("invAuditoriaExistencias", "invMovimiento")
                                                                If denegado IsNot Nothing Then Return denegado
                                                                ' Returns the opening-balance preview object without
                                                                ' writing anything.
                                                                Return Results.Ok(ProcesosInventarioPos.ObtenerVistaPreviaSaldoInicial())
                                                            End Function)

        ' Seeding writes an inventory movement and returns its id.
        app.MapPost("/api/inventario/saldo-inicial/sembrar", Function() As IResult
                                                                 Dim denegado = PermisosApi.Denegado("invMovimiento")
                                                                 If denegado IsNot Nothing Then Return denegado
                                                                 Try
                                                                     ' The current session user id is passed as is to
                                                                     ' SembrarSaldoInicial, which returns the id of the
                                                                     ' movement it created.
                                                                     Dim movimientoId = ProcesosInventarioPos.SembrarSaldoInicial(Sesion.UsuarioActualID)
                                                                     ' The new movement's id goes back in
                                                                     ' IdResponseDTO.Id.
                                                                     Return Results.Ok(New IdResponseDTO() With {.Id = movimientoId})
                                                                 Catch ex As Exception
                                                                     Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                 End Try
                                                             End Function)

        ' Reactiva los renglones de impuesto corregidos.
        app.MapPost("/api/articulos/reactivar-impuestos-corregidos", Function() As IResult
                                                                         ' Reactivates corrected tax rows under the same
                                                                         ' permission as the diagnostic and deactivation
                                                                         ' routes.
                                                                         Dim denegado = PermisosApi.Denegado("fisDiagnosticoImpuestos")
                                                                         If denegado IsNot Nothing Then Return denegado
                                                                         Try
                                                                             ' The reactivated count is reported as affected
                                                                             ' rows.
                                                                             Return Results.Ok(New FilasAfectadasResponseDTO() With {.Filas = DiagnosticoImpuestosPos.ReactivarCorregidos()})
                                                                         Catch ex As Exception
                                                                             Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                         End Try
                                                                     End Function)

        ' Cuántos renglones de impuesto quedarían reactivados (sin escribir).
        app.MapGet("/api/articulos/contar-reactivables", Function() As IResult
                                                             ' Read-only counterpart of the reactivation route:
                                                             ' same permission, and a count the caller can show
                                                             ' before confirming.
                                                             Dim denegado = PermisosApi.Denegado("fisDiagnosticoImpuestos")
                                                             If denegado IsNot Nothing Then Return denegado
                                                             ' The count reuses FilasAfectadasResponseDTO.Filas
                                                             ' even though nothing is written.
                                                             Return Results.Ok(New FilasAfectadasResponseDTO() With {.Filas = DiagnosticoImpuestosPos.ContarReactivables()})
                                                         End Function)

        ' Lista los impuestos tipo IVA disponibles.
        app.MapGet("/api/articulos/impuestos-iva", Function() As IResult
                                                       ' IVA tax list used to pick the tax for the per-line
                                                       ' assignment below.
                                                       Return Results.Ok(DataTableJson.AJson(ImpuestosPorLineaPos.ObtenerImpuestosIva()))
                                                   End Function)

        ' Asigna un impuesto IVA a los artículos de las líneas dadas.
        app.MapPost("/api/articulos/asignar-iva-por-linea", Function(dto As AsignarIvaPorLineaRequestDTO) As IResult
                                                                ' Same fisImpuestosPorLinea permission as the
                                                                ' per-line summary.
                                                                Dim denegado = PermisosApi.Denegado("fisImpuestosPorLinea")
                                                                If denegado IsNot Nothing Then Return denegado
                                                                Try
                                                                    ' A missing body makes the dto accesses throw inside
                                                                    ' the Try, giving a 400; the line ids, tax id and
                                                                    ' SoloSinIva flag are passed unchanged, and the
                                                                    ' count returned is reported as affected rows.
                                                                    Return Results.Ok(New FilasAfectadasResponseDTO() With {.Filas = ImpuestosPorLineaPos.AsignarIvaPorLinea(dto.LineaIds, dto.ImpuestoId, dto.SoloSinIva)})
                                                                Catch ex As Exception
                                                                    Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                End Try
                                                            End Function)
    End Sub
End Module
End Namespace
