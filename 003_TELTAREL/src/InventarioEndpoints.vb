' Registers the HTTP routes for inventory movements, warehouse transfers, stock adjustments,
' kardex and document queries, article limits and locations, presentation conversions and stock
' audits, and defines the request DTO for the stock adjustment. Each handler follows the same
' path. PermisosApi.Denegado returns Nothing when the call may proceed, or an IResult that is sent
' back unchanged. Handlers that take a body with UsuarioId also pass that id through
' PermisosApi.UsuarioNoCoincide. The work is then handed to InventarioPos, AjusteExistenciaPos,
' ConversionPos, ExistenciasGrupoPos or AuditoriaExistenciasPos. DataTable results go through
' DataTableJson.AJson, and exceptions inside Try blocks become a 400 response carrying
' ErrorResponseDTO.Mensaje.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
''' <summary>
''' Movimientos internos de inventario (entradas y salidas por tipo de documento) y traspasos
''' entre almacenes, con los DTOs de Inventario.vb.
''' </summary>
Public Module InventarioEndpoints

    ''' <summary>
    ''' Call this once on the built WebApplication before it starts serving. Minimal-API binding
    ''' supplies each lambda's parameters: names in braces come from the route, simple types from
    ''' the query string, and DTO types from the JSON body.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        app.MapPost("/api/inventario/movimiento",
            Function(req As RegistrarMovimientoRequestDTO) As IResult
                ' Every guarded handler runs this check first, so a denied call never reaches the
                ' service layer or the Try block.
                Dim bloqueo As IResult = PermisosApi.Denegado("invMovimiento")
                If bloqueo IsNot Nothing Then Return bloqueo
                ' A missing body binds req as Nothing, so 0 is passed here instead of
                ' dereferencing it. If that check lets the call through, the first req member
                ' access inside Try throws, and the Catch turns that into a 400.
                Dim bloqueoUsuario As IResult = PermisosApi.UsuarioNoCoincide(If(req Is Nothing, 0, req.UsuarioId))
                If bloqueoUsuario IsNot Nothing Then Return bloqueoUsuario
                Try
                    ' The new document's id is returned to the client inside
                    ' DocumentoIdResponseDTO; the request's IntentoId is forwarded by name as
                    ' intentoId.
                    Dim id As Long = InventarioPos.RegistrarMovimiento(req.TipoDocumentoCodigo, req.SucursalId, req.AlmacenId,
                        req.UsuarioId, req.Lineas, req.Observaciones, intentoId:=req.IntentoId)
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = id})
                Catch ex As Exception
                    ' Any exception from the service, whether a validation message or anything
                    ' else, is returned to the client as a 400 with only its Message text.
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/inventario/traspaso-almacen",
            Function(req As RegistrarTraspasoAlmacenRequestDTO) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("invTraspasoAlmacen")
                If bloqueo IsNot Nothing Then Return bloqueo
                Dim bloqueoUsuario As IResult = PermisosApi.UsuarioNoCoincide(If(req Is Nothing, 0, req.UsuarioId))
                If bloqueoUsuario IsNot Nothing Then Return bloqueoUsuario
                Try
                    Dim id As Long
                    ' The Lineas list decides which service call runs. For example, three lines go
                    ' to RegistrarTraspasoAlmacenLineas, and ArticuloId, Cantidad, EnKg and
                    ' UnidadId are ignored. A null or empty list falls back to the single-article
                    ' call that uses those fields.
                    If req.Lineas IsNot Nothing AndAlso req.Lineas.Count > 0 Then
                        id = InventarioPos.RegistrarTraspasoAlmacenLineas(req.AlmacenOrigenId, req.AlmacenDestinoId, req.UsuarioId, req.Concepto, req.Lineas)
                    Else
                        id = InventarioPos.RegistrarTraspasoAlmacen(req.ArticuloId, req.AlmacenOrigenId, req.AlmacenDestinoId,
                            req.Cantidad, req.UsuarioId, req.Concepto, req.EnKg, req.UnidadId)
                    End If
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = id})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Ajuste de existencia (levantamiento simple): lo contado contra el sistema; solo la diferencia mueve.
        app.MapGet("/api/inventario/ajuste-existencia/articulos",
            Function(almacenId As Integer, filtro As String) As IResult
                ' Both permission codes are passed in one call. The same pair guards the three
                ' stock-adjustment routes, so a change to one should be mirrored in the others.
                Dim bloqueo As IResult = PermisosApi.Denegado("invAjusteExistencia", "posVenta")
                If bloqueo IsNot Nothing Then Return bloqueo
                ' BuscarArticulos' result is serialized as returned, not through DataTableJson.
                ' There is no Try here, so an exception propagates to the ASP.NET pipeline instead
                ' of becoming an ErrorResponseDTO.
                Return Results.Ok(AjusteExistenciaPos.BuscarArticulos(almacenId, filtro))
            End Function)

        app.MapGet("/api/inventario/ajuste-existencia/unidades/{articuloId}",
            Function(articuloId As Integer) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("invAjusteExistencia", "posVenta")
                If bloqueo IsNot Nothing Then Return bloqueo
                ' articuloId comes from the route segment; the unit list is returned as the
                ' service builds it.
                Return Results.Ok(AjusteExistenciaPos.UnidadesDeArticulo(articuloId))
            End Function)

        app.MapPost("/api/inventario/ajuste-existencia",
            Function(req As AplicarAjusteExistenciaRequestDTO) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("invAjusteExistencia", "posVenta")
                If bloqueo IsNot Nothing Then Return bloqueo
                Dim bloqueoUsuario As IResult = PermisosApi.UsuarioNoCoincide(If(req Is Nothing, 0, req.UsuarioId))
                If bloqueoUsuario IsNot Nothing Then Return bloqueoUsuario
                Try
                    ' The renglones go to AjusteExistenciaPos.Aplicar unchanged, and whatever it
                    ' returns becomes the response body.
                    Return Results.Ok(AjusteExistenciaPos.Aplicar(req.AlmacenId, req.Renglones, req.Concepto, req.UsuarioId))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/inventario/kardex",
            Function(articuloId As Integer, almacenId As Integer?, desde As Date, hasta As Date) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("invKardex")
                If bloqueo IsNot Nothing Then Return bloqueo
                ' almacenId is nullable, so leaving it out of the query passes Nothing. desde and
                ' hasta are non-nullable Date query values, so the request fails binding when
                ' either is missing.
                Return Results.Ok(DataTableJson.AJson(InventarioPos.ObtenerKardex(articuloId, almacenId, desde, hasta)))
            End Function)

        app.MapGet("/api/inventario/documentos",
            Function(almacenId As Integer?, desde As Date, hasta As Date, estatus As String) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("invConsultaMovimientos")
                If bloqueo IsNot Nothing Then Return bloqueo
                ' estatus is passed as received; an absent query value binds as Nothing.
                Return Results.Ok(DataTableJson.AJson(InventarioPos.ObtenerDocumentosInventario(almacenId, desde, hasta, estatus)))
            End Function)

        app.MapGet("/api/inventario/documentos/{documentoId}/detalle",
            Function(documentoId As Long) As IResult
                ' This detail route accepts four permission codes because it is shared with
                ' screens beyond inventory movements.
                Dim bloqueo As IResult = PermisosApi.Denegado("invConsultaMovimientos", "cxpConsultaCompras", "traMsConsulta", "traEaConsulta")
                If bloqueo IsNot Nothing Then Return bloqueo
                Return Results.Ok(DataTableJson.AJson(InventarioPos.ObtenerDetalleDocumentoInventario(documentoId)))
            End Function)

        app.MapPost("/api/inventario/movimiento/cancelar",
            Function(req As CancelarMovimientoRequestDTO) As IResult
                ' Cancelling uses the consultation permission codes rather than a separate cancel
                ' code.
                Dim bloqueo As IResult = PermisosApi.Denegado("invConsultaMovimientos", "traMsConsulta", "traEaConsulta")
                If bloqueo IsNot Nothing Then Return bloqueo
                Dim bloqueoUsuario As IResult = PermisosApi.UsuarioNoCoincide(If(req Is Nothing, 0, req.UsuarioId))
                If bloqueoUsuario IsNot Nothing Then Return bloqueoUsuario
                Try
                    ' CancelarMovimiento takes DocumentoId before UsuarioId, which is the reverse
                    ' of CancelarMiMovimiento below. Keep this order when editing either call.
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = InventarioPos.CancelarMovimiento(req.DocumentoId, req.UsuarioId, req.Motivo)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Mis movimientos: solo lo que registro el usuario de la sesion.
        app.MapGet("/api/inventario/mis-movimientos",
            Function(desde As Date, hasta As Date) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("invMisMovimientos")
                If bloqueo IsNot Nothing Then Return bloqueo
                ' The user id comes from Sesion.UsuarioActualID, not from the request, so the list
                ' cannot be widened to another user's documents. For the same reason there is no
                ' UsuarioNoCoincide step.
                Return Results.Ok(DataTableJson.AJson(InventarioPos.ObtenerMisMovimientos(Sesion.UsuarioActualID, desde, hasta)))
            End Function)

        app.MapGet("/api/inventario/mis-movimientos/{documentoId}/detalle",
            Function(documentoId As Long) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("invMisMovimientos")
                If bloqueo IsNot Nothing Then Return bloqueo
                ' The detail lookup also receives the session user together with documentoId, so
                ' the service can tie the document to that user.
                Return Results.Ok(DataTableJson.AJson(InventarioPos.ObtenerDetalleMiMovimiento(Sesion.UsuarioActualID, documentoId)))
            End Function)

        app.MapPost("/api/inventario/mis-movimientos/cancelar",
            Function(req As CancelarMovimientoRequestDTO) As IResult
                ' Only the personal-movements permission is required here, unlike the general
                ' cancel route above.
                Dim bloqueo As IResult = PermisosApi.Denegado("invMisMovimientos")
                If bloqueo IsNot Nothing Then Return bloqueo
                Dim bloqueoUsuario As IResult = PermisosApi.UsuarioNoCoincide(If(req Is Nothing, 0, req.UsuarioId))
                If bloqueoUsuario IsNot Nothing Then Return bloqueoUsuario
                Try
                    ' req.UsuarioId has already passed UsuarioNoCoincide, so it is the id used for
                    ' the cancellation; note the UsuarioId-first argument order.
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = InventarioPos.CancelarMiMovimiento(req.UsuarioId, req.DocumentoId, req.Motivo)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)
        ' Existencias de un articulo en los almacenes del grupo (propios, empresas hermanas y, en un sitio, la matriz).
        app.MapGet("/api/inventario/existencias-grupo/{articuloId}",
            Function(articuloId As Integer) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("invExistenciasGrupo", "posVenta")
                If bloqueo IsNot Nothing Then Return bloqueo
                Try
                    ' This GET is wrapped in Try, unlike most read routes here, so a failure comes
                    ' back as a 400 with ErrorResponseDTO.
                    Return Results.Ok(DataTableJson.AJson(ExistenciasGrupoPos.ConsultarSinFiltro(articuloId)))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)
        ' La ficha de inventario del articulo: existencia por almacen, limites (minimo, reorden, maximo) y ubicaciones.
        app.MapGet("/api/inventario/existencia-por-almacen/{articuloId}",
            Function(articuloId As Integer) As IResult
                ' The stock-per-warehouse query goes straight to InventarioPos, and its DataTable
                ' is serialized through DataTableJson.
                Return Results.Ok(DataTableJson.AJson(InventarioPos.ObtenerExistenciaPorAlmacen(articuloId)))
            End Function)

        app.MapGet("/api/inventario/limites/{articuloId}",
            Function(articuloId As Integer, sucursalId As Integer) As IResult
                ' sucursalId is a non-nullable Integer query value, so binding rejects a request
                ' that omits it before the handler runs.
                Return Results.Ok(DataTableJson.AJson(InventarioPos.ObtenerLimitesInventario(articuloId, sucursalId)))
            End Function)

        app.MapPost("/api/inventario/limites",
            Function(req As GuardarLimitesInventarioRequestDTO) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("posArticulos")
                If bloqueo IsNot Nothing Then Return bloqueo
                Try
                    ' On success the response is a 200 with no body; the client gets no echo of
                    ' the saved limits.
                    InventarioPos.GuardarLimitesInventario(req.ArticuloId, req.Lineas)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/inventario/ubicaciones/{articuloId}",
            Function(articuloId As Integer, sucursalId As Integer) As IResult
                ' Same binding rule as the limits query: articuloId comes from the route and
                ' sucursalId is a required query value.
                Return Results.Ok(DataTableJson.AJson(InventarioPos.ObtenerUbicacionesPorSucursal(articuloId, sucursalId)))
            End Function)

        app.MapPost("/api/inventario/ubicaciones",
            Function(req As GuardarUbicacionesRequestDTO) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("posArticulos")
                If bloqueo IsNot Nothing Then Return bloqueo
                Try
                    ' Locations are saved for req.ArticuloId from req.Lineas, and success again
                    ' returns an empty 200.
                    InventarioPos.GuardarUbicaciones(req.ArticuloId, req.Lineas)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)
        ' Presentaciones: de que articulo fuente (el bulto) se surte un consumidor (el kilo), con su factor.
        app.MapGet("/api/conversiones/consumidor/{articuloId}",
            Function(articuloId As Integer) As IResult
                ' Lists the conversions where articuloId acts as the consumer; the next route
                ' looks the other way, from a source to its consumers.
                Return Results.Ok(DataTableJson.AJson(ConversionPos.ObtenerConversionesDeConsumidor(articuloId)))
            End Function)

        app.MapGet("/api/conversiones/fuente/{articuloId}/consumidores",
            Function(articuloId As Integer) As IResult
                Return Results.Ok(DataTableJson.AJson(ConversionPos.ObtenerConsumidoresDeFuente(articuloId)))
            End Function)

        app.MapPost("/api/conversiones/guardar",
            Function(req As GuardarConversionRequestDTO) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("posArticulos")
                If bloqueo IsNot Nothing Then Return bloqueo
                Try
                    ' GuardarConversion's Integer result is returned in IdResponseDTO.Id. All six
                    ' conversion fields come from the body as sent.
                    Return Results.Ok(New IdResponseDTO With {.Id = ConversionPos.GuardarConversion(req.ConsumidorArticuloId, req.FuenteArticuloId,
                        req.FactorNominal, req.OrdenSurtido, req.FactorExacto, req.Activo)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' The conversion id comes from the route segment, and this is mapped as a POST, not a
        ' DELETE.
        app.MapPost("/api/conversiones/{id}/eliminar",
            Function(id As Integer) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("posArticulos")
                If bloqueo IsNot Nothing Then Return bloqueo
                Try
                    ConversionPos.EliminarConversion(id)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/conversiones/validar-unidades",
            Function(consumidorArticuloId As Integer, fuenteArticuloId As Integer) As IResult
                ' Both article ids are required query values; the check's result is returned as a
                ' DataTable serialized by DataTableJson.
                Return Results.Ok(DataTableJson.AJson(ConversionPos.ValidarUnidadesPresentacion(consumidorArticuloId, fuenteArticuloId)))
            End Function)

        app.MapPost("/api/conversiones/{articuloId}/propagar-precios",
            Function(articuloId As Integer, soloVacias As Boolean?) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("posArticulos")
                If bloqueo IsNot Nothing Then Return bloqueo
                Try
                    ' When soloVacias is left out of the query, GetValueOrDefault(True) passes
                    ' True; only an explicit false passes False. The service's Integer result
                    ' travels in IdResponseDTO.Id.
                    Return Results.Ok(New IdResponseDTO With {.Id = ConversionPos.PropagarPreciosAPresentaciones(articuloId, soloVacias.GetValueOrDefault(True))})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/conversiones/{articuloId}/coherencia-fiscal",
            Function(articuloId As Integer) As IResult
                ' This read-only check reports on the article's group, while the POST below
                ' applies PropagarFiscalAlGrupo under the posArticulos permission.
                Return Results.Ok(DataTableJson.AJson(ConversionPos.ValidarCoherenciaFiscalGrupo(articuloId)))
            End Function)

        app.MapPost("/api/conversiones/{articuloId}/propagar-fiscal",
            Function(articuloId As Integer) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("posArticulos")
                If bloqueo IsNot Nothing Then Return bloqueo
                Try
                    ' As with the price propagation, the Integer from PropagarFiscalAlGrupo is
                    ' carried in IdResponseDTO.Id.
                    Return Results.Ok(New IdResponseDTO With {.Id = ConversionPos.PropagarFiscalAlGrupo(articuloId)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Convertir presentacion: abre bultos de la fuente y entran como su consumidor en el mismo almacen.
        app.MapGet("/api/conversiones/fuentes",
            Function(consumidorArticuloId As Integer, almacenId As Integer) As IResult
                ' The available sources are returned as ObtenerFuentesDisponibles builds them,
                ' without DataTableJson.
                Return Results.Ok(ConversionPos.ObtenerFuentesDisponibles(consumidorArticuloId, almacenId))
            End Function)

        app.MapPost("/api/conversiones/convertir",
            Function(req As ConvertirPresentacionRequestDTO) As IResult
                ' Converting needs invConvertir, which is separate from posArticulos, the
                ' permission that guards editing the conversion definitions.
                Dim bloqueo As IResult = PermisosApi.Denegado("invConvertir")
                If bloqueo IsNot Nothing Then Return bloqueo
                Dim bloqueoUsuario As IResult = PermisosApi.UsuarioNoCoincide(If(req Is Nothing, 0, req.UsuarioId))
                If bloqueoUsuario IsNot Nothing Then Return bloqueoUsuario
                Try
                    ' The body's UsuarioId, already matched to the session, is the user recorded
                    ' by ConversionPos.Convertir, and the service's result is the response body.
                    Return Results.Ok(ConversionPos.Convertir(req.FuenteArticuloId, req.AlmacenId, req.CantidadBultos, req.UsuarioId, req.Concepto))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)
        app.MapGet("/api/inventario/existencia-disponible",
            Function(articuloId As Integer, almacenId As Integer) As IResult
                ' Both ids are required query values; the service's value is returned directly.
                Return Results.Ok(InventarioPos.ObtenerExistenciaDisponible(articuloId, almacenId))
            End Function)
        app.MapGet("/api/inventario/almacenes-destino-traspaso",
            Function(sucursalId As Integer?) As IResult
                ' A missing sucursalId becomes 0 through GetValueOrDefault() before it reaches
                ' AlmacenesDestinoTraspaso.
                Return Results.Ok(DataTableJson.AJson(InventarioPos.AlmacenesDestinoTraspaso(sucursalId.GetValueOrDefault())))
            End Function)
        ' Auditoria de existencias: descuadres entre la existencia y su kardex, la evidencia de cada uno y su recomposicion.
        app.MapGet("/api/inventario/auditoria-existencias/inicio",
            Function() As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("invAuditoriaExistencias")
                If bloqueo IsNot Nothing Then Return bloqueo
                ' The date is wrapped in FechaOpcionalResponseDTO, so the client receives an
                ' object with a Fecha field rather than a bare value.
                Return Results.Ok(New FechaOpcionalResponseDTO With {.Fecha = AuditoriaExistenciasPos.ObtenerInicioAuditoria()})
            End Function)

        app.MapGet("/api/inventario/auditoria-existencias/descuadres",
            Function(almacenId As Integer?, incluirSinKardex As Boolean?) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("invAuditoriaExistencias")
                If bloqueo IsNot Nothing Then Return bloqueo
                ' almacenId may be absent and is passed as Nothing; incluirSinKardex defaults to
                ' False when it is left out.
                Return Results.Ok(DataTableJson.AJson(AuditoriaExistenciasPos.VerificarDescuadres(almacenId, incluirSinKardex.GetValueOrDefault())))
            End Function)

        app.MapGet("/api/inventario/auditoria-existencias/evidencia",
            Function(articuloId As Integer, almacenId As Integer) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("invAuditoriaExistencias")
                If bloqueo IsNot Nothing Then Return bloqueo
                Return Results.Ok(DataTableJson.AJson(AuditoriaExistenciasPos.ObtenerEvidencia(articuloId, almacenId)))
            End Function)

        app.MapPost("/api/inventario/auditoria-existencias/recomponer",
            Function(req As RecomponerExistenciaRequestDTO) As IResult
                ' Recomposing requires invAuditoriaRecomponer, separate from
                ' invAuditoriaExistencias, which guards the three read routes above.
                Dim bloqueo As IResult = PermisosApi.Denegado("invAuditoriaRecomponer")
                If bloqueo IsNot Nothing Then Return bloqueo
                Dim bloqueoUsuario As IResult = PermisosApi.UsuarioNoCoincide(If(req Is Nothing, 0, req.UsuarioId))
                If bloqueoUsuario IsNot Nothing Then Return bloqueoUsuario
                Try
                    ' The result of AuditoriaExistenciasPos.Recomponer is sent back as the
                    ' response body, and the body's Motivo is passed along with the matched user.
                    Return Results.Ok(AuditoriaExistenciasPos.Recomponer(req.ArticuloId, req.AlmacenId, req.UsuarioId, req.Motivo))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)
    End Sub

End Module

''' <summary>
''' Body of POST /api/inventario/ajuste-existencia. Its UsuarioId is checked against the session
''' before anything else is read.
''' </summary>
Public Class AplicarAjusteExistenciaRequestDTO
    Public Property AlmacenId As Integer
    ''' <summary>
    ''' Passed unchanged to AjusteExistenciaPos.Aplicar; a null list reaches the service as Nothing.
    ''' </summary>
    Public Property Renglones As List(Of AjusteRenglonDTO)
    Public Property Concepto As String
    Public Property UsuarioId As Integer
End Class
End Namespace
