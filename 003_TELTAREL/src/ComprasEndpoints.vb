' Registers the purchasing HTTP API on the given WebApplication: purchase registration,
' cancellation, cost correction, reorder and low-stock orders, supplier regeneration, lookups and
' reports. Most handlers follow one path: a permission gate first (PermisosApi.Denegado or this
' module's DenegadoCompra), then, for writes, a check that the request's user id matches the
' session user, then a single call into a Pos module whose result is wrapped in Results.Ok. Inside
' a Try, any exception becomes a 400 whose body carries the exception message. Some lookup and
' report routes skip the gates or the Try, so their failures reach the ASP.NET Core pipeline
' instead. Routes that read reorder data call PuntoReordenPos.RefrescarSiVencido first.
Option Strict On
Option Explicit On

Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
Public Module ComprasEndpoints

    ''' <summary>
    ''' Only adds route definitions to app. Each lambda below runs on its own request and reads the
    ''' shared Sesion state at that moment.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        ' Gate order matters here: the type-specific permission (which a cash-register turn may
        ' grant) is checked before the user match. Both must pass before anything is written.
        app.MapPost("/api/documentos/compra",
            Function(req As RegistrarCompraRequestDTO) As IResult
                Dim bloqueo As IResult = DenegadoCompra(req.TipoDocumentoCodigo, req.SucursalId, req.CajaSesionId)
                If bloqueo IsNot Nothing Then Return bloqueo
                ' A session user id of 0 is refused outright, so a request that also carries
                ' UsuarioId 0 cannot pass by matching it.
                If Sesion.UsuarioActualID = 0 OrElse req.UsuarioId <> Sesion.UsuarioActualID Then
                    Return Results.Json(
                        New ErrorResponseDTO With {.Mensaje = "El usuario de la operacion no coincide con el de la sesion."},
                        statusCode:=403)
                End If
                Try
                    ' Every request field is passed positionally. IntentoId and
                    ' ModificarDocumentoId go through unchanged, and the por-intento route below
                    ' looks documents up by an intento id.
                    Dim id As Long = ComprasPos.RegistrarCompra(
                        req.TipoDocumentoCodigo, req.ProveedorId, req.SucursalId, req.AlmacenId,
                        req.UsuarioId, req.FechaVencimiento, req.Lineas,
                        req.Observaciones, req.DocumentoReferenciaId, req.MonedaId,
                        req.FleteImporte, req.IntentoId, req.IndirectosImporte, req.ManiobrasImporte,
                        req.CapturaSinImpuestos,
                        req.ModificarDocumentoId)
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = id})
                Catch ex As Exception
                    ' The exception message is returned as the error body, so messages raised by
                    ' ComprasPos reach the client verbatim.
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Uses the same type gate as registration but skips the user check, since it only
        ' evaluates the lines and returns the result.
        app.MapPost("/api/compras/variacion-costo",
            Function(req As EvaluarVariacionCostoRequestDTO) As IResult
                Dim bloqueo As IResult = DenegadoCompra(req.TipoDocumentoCodigo, req.SucursalId, req.CajaSesionId)
                If bloqueo IsNot Nothing Then Return bloqueo
                Try
                    Return Results.Ok(ComprasPos.EvaluarVariacionCosto(req.SucursalId, req.Lineas))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Has no permission gate. A missing document gives 404, and otherwise the nullable id is
        ' unwrapped into the response.
        app.MapGet("/api/documentos/compra/por-intento/{intentoId}",
            Function(intentoId As String) As IResult
                Dim id As Long? = DocumentosPos.ObtenerDocumentoPorIntento(intentoId)
                If Not id.HasValue Then Return Results.NotFound()
                Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = CLng(id)})
            End Function)

        ' Uses a fixed permission rather than the per-type one, followed by the same user match as
        ' the other write routes.
        app.MapPost("/api/documentos/compra/cancelar",
            Function(req As CancelarCompraRequestDTO) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("cxpCancelarCompra")
                If bloqueo IsNot Nothing Then Return bloqueo
                ' When the body is missing, 0 is handed to UsuarioNoCoincide instead of
                ' dereferencing a null request.
                Dim bloqueoUsuario As IResult = PermisosApi.UsuarioNoCoincide(If(req Is Nothing, 0, req.UsuarioId))
                If bloqueoUsuario IsNot Nothing Then Return bloqueoUsuario
                Try
                    Dim id As Long = ComprasPos.CancelarCompra(req.DocumentoId, req.UsuarioId, req.Motivo)
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = id})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' The whole list of document ids goes to ComprasPos in one call, along with one user and
        ' one reason.
        app.MapPost("/api/compras/pedidos/saldar",
            Function(req As SaldarPedidosRequestDTO) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("cxpSaldarPedido")
                If bloqueo IsNot Nothing Then Return bloqueo
                Dim bloqueoUsuario As IResult = PermisosApi.UsuarioNoCoincide(If(req Is Nothing, 0, req.UsuarioId))
                If bloqueoUsuario IsNot Nothing Then Return bloqueoUsuario
                Try
                    Return Results.Ok(ComprasPos.SaldarPedidos(req.DocumentoIds, req.UsuarioId, req.Motivo))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Read-only view, but it is guarded by the same invAjusteCosto permission as the write
        ' route that follows.
        app.MapGet("/api/compras/{documentoId}/correccion-costos",
            Function(documentoId As Long) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("invAjusteCosto")
                If bloqueo IsNot Nothing Then Return bloqueo
                Try
                    Return Results.Ok(CorreccionCostoCompraPos.ObtenerVista(documentoId))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/compras/{documentoId}/corregir-costos",
            Function(documentoId As Long, req As CorregirCostosCompraRequestDTO) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("invAjusteCosto")
                If bloqueo IsNot Nothing Then Return bloqueo
                Dim bloqueoUsuario As IResult = PermisosApi.UsuarioNoCoincide(If(req Is Nothing, 0, req.UsuarioId))
                If bloqueoUsuario IsNot Nothing Then Return bloqueoUsuario
                Try
                    ' The route's document id overwrites whatever DocumentoId the body carried, so
                    ' the URL decides which document is corrected.
                    req.DocumentoId = documentoId
                    Return Results.Ok(CorreccionCostoCompraPos.Corregir(req))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' desde and hasta are non-nullable Date parameters, so minimal-API binding rejects a
        ' request that omits them. The nullable ids may be left out and reach ComprasPos as
        ' Nothing.
        app.MapGet("/api/compras/consulta",
            Function(proveedorId As Integer?, estatus As String, desde As Date, hasta As Date, folio As Long?, tipoCodigo As String, filtro As String) As IResult
                Return Results.Ok(DataTableJson.AJson(ComprasPos.ObtenerComprasParaConsulta(proveedorId, estatus, desde, hasta, folio, tipoCodigo, filtro)))
            End Function)

        app.MapGet("/api/compras/tipos-para-combo",
            Function() As IResult
                Return Results.Ok(DataTableJson.AJson(ComprasPos.ObtenerTiposCompraParaCombo()))
            End Function)

        ' Lives under /api/documentos and has no permission gate. The DataTable it gets back is
        ' passed through DataTableJson.AJson before being returned.
        app.MapGet("/api/documentos/{documentoId}/detalle-inventario",
            Function(documentoId As Long) As IResult
                Return Results.Ok(DataTableJson.AJson(InventarioPos.ObtenerDetalleDocumentoInventario(documentoId)))
            End Function)

        app.MapGet("/api/compras/proveedores-para-combo",
            Function() As IResult
                Return Results.Ok(DataTableJson.AJson(ComprasPos.ObtenerProveedoresParaComboCompra()))
            End Function)

        ' The Decimal is wrapped in DecimalResponseDTO, so the client gets an object with Valor
        ' rather than a bare number.
        app.MapGet("/api/compras/descuento-cascada/{proveedorId}",
            Function(proveedorId As Integer) As IResult
                Return Results.Ok(New DecimalResponseDTO With {.Valor = ComprasPos.CalcularDescuentoCascada(proveedorId)})
            End Function)

        app.MapGet("/api/compras/saldo-credito/{proveedorId}",
            Function(proveedorId As Integer) As IResult
                Return Results.Ok(New DecimalResponseDTO With {.Valor = ComprasPos.ObtenerSaldoProveedorCredito(proveedorId)})
            End Function)

        ' The request body is a bare JSON array of lines, not a wrapper DTO.
        app.MapPost("/api/compras/calcular-detalle-lote",
            Function(lineas As List(Of LineaCompraDTO)) As IResult
                Return Results.Ok(ComprasPos.CalcularDetalleCompraLote(lineas))
            End Function)

        app.MapGet("/api/compras/costo-sugerido/{articuloId}",
            Function(articuloId As Integer) As IResult
                Return Results.Ok(ComprasSinImpuestosPos.CostoSugerido(articuloId))
            End Function)

        app.MapGet("/api/compras/proveedor/{proveedorId}/captura-sin-impuestos",
            Function(proveedorId As Integer) As IResult
                Return Results.Ok(New BooleanResponseDTO With {.Valor = ComprasSinImpuestosPos.ProveedorCapturaSinImpuestos(proveedorId)})
            End Function)

        app.MapGet("/api/compras/lineas-disponibles/{documentoId}",
            Function(documentoId As Long) As IResult
                Try
                    Return Results.Ok(ComprasPos.ObtenerLineasDisponiblesParaJalar(documentoId))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' The count is converted with CDec so that it can reuse DecimalResponseDTO.
        app.MapGet("/api/compras/articulos-con-limites/{almacenId}",
            Function(almacenId As Integer) As IResult
                Return Results.Ok(New DecimalResponseDTO With {.Valor = CDec(ComprasPos.ContarArticulosConLimites(almacenId))})
            End Function)

        ' Reorder data is refreshed only when stale, before the suggestion reads it. With no Try
        ' here, an exception is not turned into a 400.
        app.MapPost("/api/compras/sugerencia-pedido",
            Function(req As SugerenciaPedidoRequestDTO) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("cxpDocPedido")
                If bloqueo IsNot Nothing Then Return bloqueo
                PuntoReordenPos.RefrescarSiVencido()
                Return Results.Ok(ComprasPos.GenerarSugerenciaPedido(req.ProveedorId, req.AlmacenId, req.ArticulosExcluidos, req.SoloDelProveedor))
            End Function)

        app.MapPost("/api/compras/analisis-proveedor",
            Function(req As SugerenciaPedidoRequestDTO) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("cxpDocPedido")
                If bloqueo IsNot Nothing Then Return bloqueo
                Try
                    PuntoReordenPos.RefrescarSiVencido()
                    ' Reuses the sugerencia request DTO but ignores SoloDelProveedor and always
                    ' passes 2D as the last argument.
                    Return Results.Ok(ComprasPos.AnalisisPedidoProveedor(req.ProveedorId, req.AlmacenId, req.ArticulosExcluidos, 2D))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/compras/bajo-stock",
            Function(almacenId As Integer?, proveedorId As Integer?, soloSinExistencia As Boolean?, diasCritico As Integer?) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("cxpPedidosBajoStock")
                If bloqueo IsNot Nothing Then Return bloqueo
                Try
                    ' Missing query values fall back to 0, 0, False and 3, and the last argument
                    ' is always True. For example, ?almacenId=4 becomes Listar(4, 0, False, 3,
                    ' True).
                    Return Results.Ok(PedidosBajoStockPos.Listar(almacenId.GetValueOrDefault(), proveedorId.GetValueOrDefault(),
                                                                 soloSinExistencia.GetValueOrDefault(), diasCritico.GetValueOrDefault(3), True))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Recalculates every reorder point unconditionally, unlike RefrescarSiVencido, and returns
        ' whatever RecalcularTodo reports.
        app.MapPost("/api/compras/bajo-stock/actualizar",
            Function() As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("cxpPedidosBajoStock")
                If bloqueo IsNot Nothing Then Return bloqueo
                Try
                    Return Results.Ok(PuntoReordenPos.RecalcularTodo())
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/compras/bajo-stock/generar",
            Function(req As GenerarPedidosBajoStockRequestDTO, ctx As HttpContext) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("cxpPedidosBajoStock")
                ' The second gate runs only if the first passes. Because cajaSesionId is Nothing,
                ' DenegadoCompra takes its first branch and simply checks the own permission for
                ' type CN0101.
                If bloqueo Is Nothing Then bloqueo = DenegadoCompra("CN0101", req.SucursalId, Nothing)
                If bloqueo IsNot Nothing Then Return bloqueo
                If Sesion.UsuarioActualID = 0 OrElse req.UsuarioId <> Sesion.UsuarioActualID Then
                    Return Results.Json(
                        New ErrorResponseDTO With {.Mensaje = "El usuario de la operacion no coincide con el de la sesion."},
                        statusCode:=403)
                End If
                Try
                    PuntoReordenPos.RefrescarSiVencido()
                    ' A missing header yields StringValues.Empty, whose ToString is an empty
                    ' string; the next call turns that into Nothing. Repeated header values arrive
                    ' joined with commas.
                    Dim intentoId As String = ctx.Request.Headers("X-TELTAREL-Intento").ToString()
                    Return Results.Ok(PedidosBajoStockPos.GenerarPedidos(req.Seleccion, req.SucursalId, req.AlmacenId,
                                                                         req.UsuarioId, If(intentoId = "", Nothing, intentoId)))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Vista previa and aplicar call the same Regenerar; only the final flag differs (False
        ' here, True on aplicar). A missing sucursalId becomes 0, while desde stays nullable.
        app.MapGet("/api/compras/proveedores-por-compra/vista-previa",
            Function(desde As Date?, sucursalId As Integer?) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("cxpRegenerarProveedores")
                If bloqueo IsNot Nothing Then Return bloqueo
                Try
                    Return Results.Ok(ProveedoresPorCompraPos.Regenerar(desde, sucursalId.GetValueOrDefault(), False))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/compras/proveedores-por-compra/aplicar",
            Function(req As AplicarRegeneracionProveedoresRequestDTO) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("cxpRegenerarProveedores")
                If bloqueo IsNot Nothing Then Return bloqueo
                Try
                    Return Results.Ok(ProveedoresPorCompraPos.Regenerar(req.Desde, req.SucursalId, True))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Has no permission gate, unlike the other document-level routes. Exceptions become a 400
        ' with the message.
        app.MapGet("/api/compras/seguimiento/{documentoId}",
            Function(documentoId As Long) As IResult
                Try
                    Return Results.Ok(ReportesComprasPos.ObtenerSeguimientoCadena(documentoId))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Has no permission gate, whereas the por-articulo report below requires
        ' cxpRepPorArticulo.
        app.MapGet("/api/compras/reportes/por-proveedor",
            Function(desde As Date, hasta As Date, proveedorId As Integer?) As IResult
                Return Results.Ok(DataTableJson.AJson(ReportesComprasPos.ObtenerComprasPorProveedor(desde, hasta, proveedorId)))
            End Function)

        app.MapGet("/api/compras/reportes/por-articulo",
            Function(desde As Date, hasta As Date, filtro As String) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("cxpRepPorArticulo")
                If bloqueo IsNot Nothing Then Return bloqueo
                Return Results.Ok(DataTableJson.AJson(ReportesComprasPos.ObtenerComprasPorArticulo(desde, hasta, filtro)))
            End Function)

        ' The :int constraint means a non-numeric articuloId does not match this route at all.
        ' tope defaults to 200 when absent.
        app.MapGet("/api/compras/articulo/{articuloId:int}/ultimas",
            Function(articuloId As Integer, tope As Integer?) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("cxpRepPorArticulo")
                If bloqueo IsNot Nothing Then Return bloqueo
                Try
                    Return Results.Ok(DataTableJson.AJson(ReportesComprasPos.ObtenerUltimasComprasArticulo(articuloId, tope.GetValueOrDefault(200))))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Has no permission gate. corte is a required Date, and proveedorId may be omitted.
        app.MapGet("/api/compras/reportes/antiguedad-saldos",
            Function(corte As Date, proveedorId As Integer?) As IResult
                Return Results.Ok(DataTableJson.AJson(ReportesComprasPos.ObtenerAntiguedadSaldosProveedor(corte, proveedorId)))
            End Function)

        ' modo is passed to ReportesComprasPos unchecked, and the route has no permission gate.
        app.MapGet("/api/compras/reportes/pendientes",
            Function(modo As String, proveedorId As Integer?) As IResult
                Return Results.Ok(DataTableJson.AJson(ReportesComprasPos.ObtenerPendientesCompra(modo, proveedorId)))
            End Function)

    End Sub

    ' Resuelve el permiso que ampara el tipo de documento de compra; si
    ' llega desde un turno sin el permiso propio y el tipo es el del turno,
    ' ese uso va por el turno; en otro caso exige el permiso propio.
    Private Function DenegadoCompra(tipoCodigo As String, sucursalId As Integer, cajaSesionId As Long?) As IResult
        ' Three outcomes. With no caja session, or when the user already holds the permission, the
        ' plain check decides. If the turn's purchase type differs from the requested one, the
        ' plain check also decides. Only a matching type defers to DenegadoSalvoCaja with the
        ' COMPRAS scope.
        Dim permiso As String = PermisosApi.PermisoCompra(tipoCodigo)
        ' Even when the user holds the permission, PermisosApi.Denegado is still called rather
        ' than returning Nothing, so PermisosApi alone decides the result.
        If Not cajaSesionId.HasValue OrElse Sesion.TienePermiso(permiso) Then
            Return PermisosApi.Denegado(permiso)
        End If
        ' The comparison is ordinal and ignores case, so "cn0101" from the client matches a turn
        ' type of "CN0101".
        If Not String.Equals(CajaPos.CompraTipoDelTurno(cajaSesionId.Value), tipoCodigo,
                             StringComparison.OrdinalIgnoreCase) Then
            Return PermisosApi.Denegado(permiso)
        End If
        ' The same permission name is passed twice, for both permission arguments that
        ' DenegadoSalvoCaja takes.
        Return PermisosApi.DenegadoSalvoCaja(sucursalId, cajaSesionId, "COMPRAS", permiso, permiso)
    End Function

End Module
End Namespace
